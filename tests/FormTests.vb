<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class FormTests
    ''' <summary>
    ''' Two instructions of program memory at 0, a row at &amp;H2800, two Data EE words and a
    ''' configuration word, with the extended addresses that place them.
    ''' </summary>
    Public Shared ReadOnly Program As Integer()() = {
        New Integer() {4, 0, 0, 0},
        New Integer() {0, 0, &H0, &H14, &H4, &H0, &H0, &H0, &H0, &H0},
        New Integer() {0, &H2800, &H11, &H22, &H33, &H0, &H44, &H55, &H66, &H0, &H77, &H88, &H99, &H0, &HAA, &HBB, &HCC, &H0},
        New Integer() {4, 0, 0, &HFF},
        New Integer() {0, &HFC00, &H12, &H34, 0, 0, &H56, &H78, 0, 0, &HFF, &HFF, 0, 0, &HFF, &HFF, 0, 0},
        New Integer() {4, 0, 1, &HF0},
        New Integer() {0, 0, &HCF, &H3F, 0, 0},
        New Integer() {1, 0}}

    <Fact>
    Public Sub StartListsDevicesAndNotConnected()
        Ui.Run(Sub()
                   Dim f = Ui.NewMainForm()
                   Assert.Equal("Not connected...", f.Status.Text)
                   Assert.Equal({"Auto Detect Device", "RFXlan", "RFXtrx", "RFXtrxX", "RFXmtr"}, f.Cm_DevList.Items.Cast(Of String).ToArray())
               End Sub)
    End Sub

    <Fact>
    Public Sub ImportWritesTheThreeDataFiles()
        Ui.Run(Sub()
                   Ui.NewMainForm()
                   Dim hexFile = Ui.WriteHexFile("import.hex", Program)
                   Assert.Equal(1S, QuaraVia.FileAccess.ImportP24HEXFile(hexFile))
                   Dim progmem = File.ReadAllLines(Ui.DataFile("progmem.txt"))
                   Assert.Equal(32, progmem.Length)
                   Assert.Equal("000000 00 14 04 00 00 00 00 00 FF FF FF 00 FF FF FF 00 ", progmem(0))
                   Assert.Equal("002800 11 22 33 00 44 55 66 00 77 88 99 00 AA BB CC 00 ", progmem(16))
                   Assert.Equal({"FFFC00 12 34 00 00 56 78 00 00 FF FF 00 00 FF FF 00 00 "}, File.ReadAllLines(Ui.DataFile("eedata.txt")))
                   Assert.Equal({"1F00000 CF 3F 00 00 "}, File.ReadAllLines(Ui.DataFile("config.txt")))
                   ' Lines that end in LF alone give the same data.
                   File.WriteAllText(hexFile, File.ReadAllText(hexFile).Replace(vbCrLf, vbLf))
                   Assert.Equal(1S, QuaraVia.FileAccess.ImportP24HEXFile(hexFile))
                   Assert.Equal(progmem, File.ReadAllLines(Ui.DataFile("progmem.txt")))
                   ' A record that runs past its 256-byte block goes on at the start of the next
                   ' block, also when no record of that block follows.
                   Dim row = Program(2).Skip(2)
                   Assert.Equal(1S, QuaraVia.FileAccess.ImportP24HEXFile(Ui.WriteHexFile("cross.hex", {0, &H28F8}.Concat(row).ToArray(), {0, &H2AF8}.Concat(row).ToArray(), {1, 0})))
                   Assert.Equal({"0028F0 FF FF FF 00 FF FF FF 00 11 22 33 00 44 55 66 00 ", "002900 77 88 99 00 AA BB CC 00 FF FF FF 00 FF FF FF 00 ",
                                 "002AF0 FF FF FF 00 FF FF FF 00 11 22 33 00 44 55 66 00 ", "002B00 77 88 99 00 AA BB CC 00 FF FF FF 00 FF FF FF 00 "},
                                File.ReadAllLines(Ui.DataFile("progmem.txt")).Where(Function(line) Not line.EndsWith(" FF FF FF 00 FF FF FF 00 FF FF FF 00 FF FF FF 00 ")))
               End Sub)
    End Sub

    <Fact>
    Public Sub InvalidHexFilesAreRefused()
        Ui.Run(Sub()
                   Dim badChecksum = Ui.WriteHexFile("bad.hex", Program)
                   File.WriteAllText(badChecksum, File.ReadAllText(badChecksum).Replace(":10280000", ":10280001"))
                   Dim noEndRecord = Ui.WriteHexFile("noend.hex", Program.Take(Program.Length - 1).ToArray())
                   Ui.NewMainForm()
                   Assert.Equal({"-3"}, Ui.Answering("OK", Nothing, Sub() Assert.Equal(-3S, QuaraVia.FileAccess.ImportP24HEXFile(badChecksum))))
                   ' The refused file is closed, so it can be mended and imported.
                   Assert.Equal(1S, QuaraVia.FileAccess.ImportP24HEXFile(Ui.WriteHexFile("bad.hex", Program)))
                   Assert.Equal({"-5"}, Ui.Answering("OK", Nothing, Sub() Assert.Equal(-5S, QuaraVia.FileAccess.ImportP24HEXFile(noEndRecord))))
               End Sub)
    End Sub

    <Fact>
    Public Sub SaveExportsTheImportedDataAsAValidHexFile()
        Ui.Run(Sub()
                   Dim f = Ui.NewMainForm()
                   Dim hexFile = Ui.WriteHexFile("save.hex", Program)
                   Dim saved = Path.Combine(Path.GetTempPath(), "saved.hex")
                   File.Delete(saved)
                   QuaraVia.FileAccess.ImportP24HEXFile(hexFile)
                   Ui.Answering("OK", saved, Sub() f.ButtonSaveHexFile.PerformClick())
                   Assert.Equal("HEX file exported...", f.Status.Text)
                   ' The 8-byte record at 0 is saved padded to 16 bytes; every other record stays as it was.
                   Assert.Subset(New HashSet(Of String)(File.ReadAllLines(saved)), New HashSet(Of String)(File.ReadAllLines(hexFile).Where(Function(line) Not line.StartsWith(":08"))))
                   Assert.Equal(1S, QuaraVia.FileAccess.ValidateHEXFile(saved))
               End Sub)
    End Sub

    <Fact>
    Public Sub ClearMemoryEmptiesTheDataFiles()
        Ui.Run(Sub()
                   Dim f = Ui.NewMainForm()
                   QuaraVia.FileAccess.ImportP24HEXFile(Ui.WriteHexFile("clear.hex", Program))
                   f.ButtonClearMem.PerformClick()
                   For Each name In {"progmem.txt", "eedata.txt", "config.txt"}
                       Assert.Equal(0, New FileInfo(Ui.DataFile(name)).Length)
                   Next
               End Sub)
    End Sub

    <Fact>
    Public Sub ClearEmptiesTheMessageBox()
        Ui.Run(Sub()
                   Dim f = Ui.NewMainForm()
                   f.btnClear.PerformClick()
                   Assert.Equal("", f.txtBox.Text)
               End Sub)
    End Sub

    <Fact>
    Public Sub TypingAnIPSelectsTCP()
        Ui.Run(Sub()
                   Dim f = Ui.NewMainForm()
                   f.IPnumber.Text = "127.0.0.1"
                   Assert.True(f.RadioButtonTCP.Checked)
               End Sub)
    End Sub
End Class
