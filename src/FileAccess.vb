Imports System.Xml
Imports System.Collections.Specialized
Imports System.IO


Module FileAccess

    ''' <summary>
    ''' One data record with its full address; data holds the bytes as hex text, two characters per
    ''' byte.
    ''' </summary>
    Public Structure HEXDATA  'declare global variable to hold one HEX file record
        Dim address As Integer
        Dim datLen As Int16  'number of bytes in data write*******8 bit
        Dim data As String
    End Structure

    Public Const LOWER_BYTE_MASK As Short = &HFFS
    Public Const LOWER_WORD_MASK As UInteger = &HFFFFUI
    Public Const FULL_ADDRESS_MASK As UInteger = &H1FFFFFFUI
    Public Const UPPER_BYTE_MASK As UInteger = &HFF0000UI
    Public Const ROW_START_MASK As UInteger = &HFFFF00UI
    Public Const HEX_LINE_MASK As UInteger = &HFFFFF0UI
    Public Const UPPER_ADDRESS_MASK As UInteger = &H1FF0000UI

    Private m_IniFilename As String
    Public IniFilename As String = My.Application.Info.DirectoryPath & "\" & My.Application.Info.AssemblyName & ".xml"
    Private m_XmlDoc As XmlDocument = New XmlDocument
    Private sections As StringCollection = New StringCollection

    Public Sub LoadDefaultXML()
        Call LoadXMLstring()
        m_XmlDoc.LoadXml(strXML)
        UpdateSections()

    End Sub

    Public Function GETINISetting(ByVal section As String, ByVal Keyname As String) As String
        Dim iniItem As XmlNode = GetItem(section, Keyname)
        If Not IsNothing(iniItem) Then
            ' An item without a value attribute throws here, because GetNamedItem returns Nothing.
            GETINISetting = iniItem.Attributes.GetNamedItem("value").Value
        Else
            GETINISetting = ""
        End If
    End Function

    ''' <summary>
    ''' keyName Nothing deletes the section, and newValue Nothing deletes the key. A new key is
    ''' added only with a non-empty key and a value.
    ''' </summary>
    Public Function SETINIValue(ByVal sectionName As String, ByVal keyName As String, ByVal newValue As String) As Boolean
        ' Retrieve the section node, returns Nothing if it cannot be found
        Dim sectionNode As XmlElement = GetSection(sectionName)
        If sectionNode Is Nothing Then

            ' Create the section if it could not be found
            If CreateSection(sectionName) Then
                ' Retrieve the created section
                sectionNode = GetSection(sectionName)
                ' A newly created section with no key returns here, before the delete-section
                ' check further down.
                If keyName Is Nothing OrElse keyName = "" Then

                    ' If no key is given then return
                    Return True
                End If
            Else
                Return False
            End If
        End If

        ' Check if the section should be removed
        If keyName Is Nothing Then
            Return DeleteSection(sectionName)
        End If

        ' Retrieve the key node in the specified section
        Dim keyNode As XmlElement = GetItem(sectionName, keyName)
        If keyNode IsNot Nothing Then

            ' Remove the specified key if no new value is given
            If newValue Is Nothing Then
                Return DeleteItem(sectionName, keyName)
            End If

            ' Set the value
            keyNode.SetAttribute("value", newValue)
            Return True

        ElseIf keyName <> "" AndAlso newValue IsNot Nothing Then

            ' Create the key and set its value
            keyNode = m_XmlDoc.CreateElement("item")
            keyNode.SetAttribute("key", keyName)
            keyNode.SetAttribute("value", newValue)
            sectionNode.AppendChild(keyNode)
            Return True
        Else
            Return False
        End If
    End Function

    Public Sub SaveINIFile()
        Dim xmlFile As FileInfo = New FileInfo(IniFilename)
        ' The old file is deleted before saving, so if Save fails no settings file remains.
        If xmlFile.Exists Then
            xmlFile.Delete()

        End If
        m_XmlDoc.Save(IniFilename)
    End Sub

    ''' <summary>
    ''' Adds names without clearing the collection first, so names already present are added again.
    ''' </summary>
    Private Sub UpdateSections()
        Dim section As XmlElement
        ' Only sections directly under a root named "sections" are listed, while GetSection
        ' searches the whole document.
        For Each section In m_XmlDoc.SelectNodes("sections/section")
            sections.Add(section.GetAttribute("name"))
        Next
    End Sub

    Private Function GetSection(ByVal sectionName As String) As XmlElement
        If sectionName <> Nothing AndAlso sectionName <> "" Then
            ' The name is placed inside quotes in the XPath text, so a name containing an
            ' apostrophe makes the expression invalid and the call throws.
            Return DirectCast(m_XmlDoc.SelectSingleNode("//section[@name='" + sectionName + "']"), XmlElement)
        Else
            Return Nothing
        End If

    End Function

    Private Function GetItem(ByVal sectionName As String, ByVal keyName As String) As XmlElement



        If keyName IsNot Nothing AndAlso keyName <> "" Then
            Dim section As XmlElement = GetSection(sectionName)
            If section IsNot Nothing Then
                ' Same quoting rule as GetSection applies to the key name.
                Return DirectCast(section.SelectSingleNode("item[@key='" + keyName + "']"), XmlElement)
            End If
        End If
        Return Nothing
    End Function

    Private Function CreateSection(ByVal sectionName As String) As Boolean
        If sectionName IsNot Nothing AndAlso sectionName <> "" Then
            Try
                Dim section As XmlElement = m_XmlDoc.CreateElement("section")
                Dim nameAttr As XmlAttribute = m_XmlDoc.CreateAttribute("name")
                nameAttr.Value = sectionName
                section.Attributes.SetNamedItem(nameAttr)
                ' With no document loaded DocumentElement is Nothing; the exception is shown and
                ' False is returned.
                m_XmlDoc.DocumentElement.AppendChild(section)
                sections.Add(nameAttr.Value)
                Return True
            Catch ex As Exception
                MessageBox.Show(ex.Message)
                Return False

            End Try
        End If
        Return False
    End Function

    Private Function DeleteSection(ByVal sectionName As String) As Boolean
        Dim section As XmlElement = GetSection(sectionName)
        If section IsNot Nothing Then
            section.ParentNode.RemoveChild(DirectCast(section, XmlNode))
            UpdateSections()
            Return True
        Else
            Return False
        End If
    End Function

    Private Function DeleteItem(ByVal sectionName As String, ByVal keyName As String) As Boolean
        Dim item As XmlElement = GetItem(sectionName, keyName)
        If item IsNot Nothing Then
            item.ParentNode.RemoveChild(DirectCast(item, XmlNode))
            Return True

        Else
            Return False
        End If
    End Function

    Public Function ExportP24HEXFile(ByRef OutFile As StreamWriter) As Int16  'Export pic24/dspic33 hex file from Pic24Boot.dat files
        Dim ConfigFile As StreamReader = New StreamReader(My.Application.Info.DirectoryPath & "\" & PicComms.PicBootS.ConfigFile)  'read configuration HEX data
        Dim EEdataFile As StreamReader = New StreamReader(My.Application.Info.DirectoryPath & "\" & PicComms.PicBootS.EEDataFile)  'read eeprom HEX data
        Dim PMfile As StreamReader = New StreamReader(My.Application.Info.DirectoryPath & "\" & PicComms.PicBootS.ProgMemFile)  'read program memory HEX data
        Dim hexCksum, Address, PrevAddress As UInt32
        Dim hexline As String
        Dim I As Integer
        Dim Temp As String
        ' Starting from FFFFFF means the first record emits an extended-address record unless its
        ' own upper byte is also FF.
        Address = &HFFFFFFUI
        Do Until PMfile.EndOfStream
            hexline = PMfile.ReadLine
            PrevAddress = Address
            Address = CUInt(Form1.HEXstr2Int(Mid(hexline, 1, 6))) And FULL_ADDRESS_MASK
            If (Address And UPPER_BYTE_MASK) <> (PrevAddress And UPPER_BYTE_MASK) Then  'write extended address upper byte
                Temp = ":0200000400" & UCase(Dec2Hex(CInt((Address And UPPER_BYTE_MASK) \ &H10000UI), 2))
                hexCksum = 0
                For I = 0 To 5
                    hexCksum = hexCksum + CUInt(Form1.HEXstr2Int(Mid(Temp, (I * 2) + 2, 2)))
                Next
                ' Intel HEX checksum is the two's complement of the low byte of the byte sum. For
                ' example, 02 00 00 04 00 01 sums to 07, Not gives F8, and +1 gives F9.
                Temp = Temp & Dec2Hex(CShort((Not hexCksum And &HFFUI) + 1S) And &HFFS, 2)
                OutFile.WriteLine(Temp)
            End If

            'write data line 
            Temp = ":10" & UCase(Dec2Hex(CInt(Address And LOWER_WORD_MASK), 4) & "00")
            For I = 0 To 15
                Temp = Temp & UCase(Mid(hexline, (I * 3) + 8, 2))
            Next
            hexCksum = 0
            ' The sum covers 20 bytes: the count, two address bytes, the type and 16 data bytes.
            For I = 0 To 19
                hexCksum = hexCksum + CUInt(Form1.HEXstr2Int(Mid(Temp, (I * 2) + 2, 2)))
            Next
            Temp = Temp & UCase(Dec2Hex(CShort((Not hexCksum And &HFFUI) + 1S) And &HFFS, 2))
            OutFile.WriteLine(Temp)

        Loop

        'export EE data

        Do Until EEdataFile.EndOfStream
            hexline = EEdataFile.ReadLine
            PrevAddress = Address
            Address = CUInt(Form1.HEXstr2Int(Mid(hexline, 1, 6))) And FULL_ADDRESS_MASK
            If (Address And UPPER_BYTE_MASK) <> (PrevAddress And UPPER_BYTE_MASK) Then  'write extended address upper byte
                Temp = ":0200000400" & Dec2Hex(CInt((Address And UPPER_BYTE_MASK) \ &H10000UI), 2)
                hexCksum = 0
                For I = 0 To 5
                    hexCksum = hexCksum + CUInt(Form1.HEXstr2Int(Mid(Temp, (I * 2) + 2, 2)))
                Next
                Temp = Temp & Dec2Hex(CShort((Not hexCksum And &HFFUI) + 1S) And &HFFS, 2)
                OutFile.WriteLine(Temp)
            End If

            'write data line 
            Temp = ":10" & Dec2Hex(CInt(Address And LOWER_WORD_MASK), 4) & "00"
            For I = 0 To 15  'write 16 eeprom data bytes
                Temp = Temp & Mid(hexline, (I * 3) + 8, 2)
            Next
            hexCksum = 0
            For I = 0 To 19
                hexCksum = hexCksum + CUInt(Form1.HEXstr2Int(Mid(Temp, (I * 2) + 2, 2)))
            Next
            Temp = Temp & Dec2Hex(CShort((Not hexCksum And &HFFUI) + 1S) And &HFFS, 2)
            OutFile.WriteLine(Temp)

        Loop

        'export configuration bits data
        Do Until ConfigFile.EndOfStream
            hexline = ConfigFile.ReadLine
            PrevAddress = Address
            ' Configuration lines carry a 7-digit address, so their bytes start one column later,
            ' at 9 + 3*I.
            Address = CUInt(Form1.HEXstr2Int(Mid(hexline, 1, 7))) And FULL_ADDRESS_MASK
            If (Address And UPPER_ADDRESS_MASK) <> (PrevAddress And UPPER_ADDRESS_MASK) Then  'write extended address upper byte
                ' Configuration addresses go above 24 bits, so the wider mask and four digits are
                ' used. For example, address 1F00000 gives the upper value 01F0.
                Temp = ":02000004" & Dec2Hex(CInt((Address And UPPER_ADDRESS_MASK) \ &H10000UI), 4)
                hexCksum = 0
                For I = 0 To 5
                    hexCksum = hexCksum + CUInt(Form1.HEXstr2Int(Mid(Temp, (I * 2) + 2, 2)))
                Next
                Temp = Temp & Dec2Hex(CShort((Not hexCksum And &HFFUI) + 1S) And &HFFS, 2)
                OutFile.WriteLine(Temp)
            End If

            'write data line
            If PicBootS.AESEnable = True Then
                Temp = ":10" & Dec2Hex(CInt(Address And LOWER_WORD_MASK), 4) & "00"   '16 data bytes
            Else
                Temp = ":04" & Dec2Hex(CInt(Address And LOWER_WORD_MASK), 4) & "00"   '4 data bytes
            End If
            For I = 0 To 15
                Temp = Temp & Mid(hexline, (I * 3) + 9, 2)
            Next
            hexCksum = 0
            For I = 0 To 19
                hexCksum = hexCksum + CUInt(Form1.HEXstr2Int(Mid(Temp, (I * 2) + 2, 2)))
            Next
            Temp = Temp & Dec2Hex(CShort((Not hexCksum And &HFFUI) + 1S) And &HFFS, 2)
            OutFile.WriteLine(Temp)

        Loop
        ' Intel HEX end-of-file record.
        OutFile.WriteLine(":00000001FF")
        OutFile.Close()
        PMfile.Close()
        EEdataFile.Close()
        ConfigFile.Close()


    End Function

    Public Function ValidateHEXFile(ByRef InHEXFile As String) As Int16 'validate hex file format and checksums
        ' The reader is opened before the Try, so a missing or locked file throws to the caller
        ' instead of returning -6.
        Dim hexfile As StreamReader = New StreamReader(InHEXFile)
        Dim I, J As Integer
        Dim hexline As String
        Dim recType, datLen, HexCksum As Int16
        Dim firstChar As Int16
        Try

            ChDir(My.Application.Info.DirectoryPath)  'change directory to current execution directory
            ' Return codes: -1 empty file, -3 checksum error, -4 bad first character, -5 no end
            ' record, -6 exception, 1 valid.
            If hexfile.EndOfStream Then    'invalid hex file
                ValidateHEXFile = -1S
                hexfile.Close()
                Exit Function
            End If

            Do Until hexfile.EndOfStream

                hexline = hexfile.ReadLine 'read line of hex file
                recType = 0S
                ' An empty line is treated like a space and skipped.
                If Mid(hexline, 1, 1) = "" Then
                    firstChar = 32
                Else
                    firstChar = Asc(Mid(hexline, 1, 1))
                End If

                Select Case firstChar
                    Case 58  'ascii character ":" found, valid start to hex record
                        recType = Form1.HEXstr2Int(Mid(hexline, 8, 2))
                        datLen = CShort(Form1.HEXstr2Int(Mid(hexline, 2, 2)))  'calculate record data length
                        J = CInt(Form1.HEXstr2Int(Mid(hexline, 4, 4)) And LOWER_WORD_MASK) 'calculate record address

                        HexCksum = 0
                        ' Sums count, address, type, data and the checksum byte, which is datLen +
                        ' 5 bytes, so a valid record totals 0 modulo 256. A sum above 32767
                        ' overflows Int16 and ends in the Catch with -6.
                        For I = 0 To datLen + 4  'calculate record checksum
                            HexCksum = HexCksum + CUInt(Form1.HEXstr2Int(Mid(hexline, ((2 * I) + 2), 2)))

                        Next
                        If (HexCksum And &HFFS) <> 0 Then
                            ValidateHEXFile = -3S 'header record checksum error.  Return error and exit
                            hexfile.Close()
                            Exit Function
                        End If

                    Case 9, 10, 13, 32 'if carriage return, line feed, tab, space - do nothing
                    Case Else 'invalid character at beginning of line, return error message
                        ValidateHEXFile = -4S
                        hexfile.Close()
                        Exit Function
                End Select

                ' Type 1 is the end-of-file record.
                If recType = 1 Then Exit Do  'found last line of hex file
                If hexfile.EndOfStream Then  'read all data without last hex line, return error message
                    ValidateHEXFile = -5S
                    hexfile.Close()
                    Exit Function
                End If

            Loop
            If ValidateHEXFile <> -2 Then
                ValidateHEXFile = 1S
            End If
            hexfile.Close()

        Catch ex As Exception
            ValidateHEXFile = -6S
            hexfile.Close()
            Form1.Status.Text = "ValidateHEXFile error:  " & ex.Message
            Form1.txtBox.AppendText("ValidateHEXFile error:  " & ex.Message & vbCrLf)
        End Try

    End Function

    Public Function ConvertHEX(ByRef InHEXFile As String, ByRef OutHEXFile As String) As Int16
        ' Creating the writer creates or empties OutHEXFile before the input is read.
        Dim OutFile As StreamWriter = New StreamWriter(OutHEXFile)
        Dim InFile As StreamReader = New StreamReader(InHEXFile)
        Dim hexline, hexdata As String
        Dim I As Integer
        Dim recType, datLen As Int16
        Dim addr As Integer
        Dim AddrUpper As Integer
        Dim data(256) As Byte
        ChDir(My.Application.Info.DirectoryPath)  'change directory to current execution directory

        Do Until InFile.EndOfStream
            hexline = InFile.ReadLine 'read line of hex file
            If Mid(hexline, 1, 1) = ":" Then
                datLen = CShort(Form1.HEXstr2Int(Mid(hexline, 2, 2)))  'calculate record data length
                recType = CShort(Form1.HEXstr2Int(Mid(hexline, 8, 2)))  'get record type
                addr = CInt(Form1.HEXstr2Int(Mid(hexline, 4, 4)) And LOWER_WORD_MASK) 'calculate record address
                hexdata = Mid(hexline, 10, datLen * 2)  'extract data from line

                Select Case recType

                    Case 0  'read data bytes of the record
                        For I = 0 To datLen - 1
                            data(I) = CByte(Form1.HEXstr2Int(Mid(hexdata, (I * 2) + 1, 2)))
                        Next

                    Case 4  'change base address
                        AddrUpper = Form1.HEXstr2Int(hexdata)
                    Case 1  'end of file, exit loop
                        Exit Do

                End Select
            End If
        Loop
        InFile.Close()
        OutFile.Close()

    End Function


    ''' <summary>
    ''' inLow and inHi are ByRef but never assigned here, so the recursion does not change the
    ''' caller's tmpLow or tmpHi.
    ''' </summary>
    Public Sub QuickSortHex(ByRef hexArray() As HEXDATA, ByRef inLow As Integer, ByRef inHi As Integer)

        Dim pivot As Integer
        Dim tmpSwap As HEXDATA
        Dim tmpLow As Integer
        Dim tmpHi As Integer
        tmpLow = inLow
        tmpHi = inHi

        pivot = hexArray((inLow + inHi) \ 2).address


        Do While tmpLow <= tmpHi
            ' Search the low end of the array, searching
            ' up until a value higher than the pivot is found

            Do While ((hexArray(tmpLow).address < pivot) And (tmpLow < inHi))
                tmpLow += 1
            Loop

            ' Search the high end of the array, searching
            ' down until a value lower than the pivot is found
            Do While ((pivot < hexArray(tmpHi).address) And (tmpHi > inLow))
                tmpHi -= 1
            Loop

            ' Swap the two values if the current low is less than
            ' the current high
            If (tmpLow <= tmpHi) Then
                tmpSwap = hexArray(tmpLow)
                hexArray(tmpLow) = hexArray(tmpHi)
                hexArray(tmpHi) = tmpSwap
                tmpLow += 1
                tmpHi -= 1
            End If
        Loop

        ' Do the recursive calls, if necessary
        If inLow < tmpHi Then QuickSortHex(hexArray, inLow, tmpHi)
        If tmpLow < inHi Then QuickSortHex(hexArray, tmpLow, inHi)

    End Sub


    Public Function ImportP24HEXFile(ByRef InHEXFile As String) As Int16  'import HEX file to pic24boot data files
        Dim AddrUpper As Integer
        Dim extAddr As Byte
        ' These writers empty the three data files before validation runs, so a rejected HEX file
        ' still leaves them empty.
        Dim ConfigFile As StreamWriter = New StreamWriter(My.Application.Info.DirectoryPath & "\" & PicBootS.ConfigFile)
        Dim EEDataFile As StreamWriter = New StreamWriter(My.Application.Info.DirectoryPath & "\" & PicBootS.EEDataFile)  'create eedata dic file
        Dim ProgMemFile As StreamWriter = New StreamWriter(My.Application.Info.DirectoryPath & "\" & PicBootS.ProgMemFile)  'create program memory .dic file

        Dim HEXfileStream As StreamReader = New StreamReader(InHEXFile)  'open HEX file
        Dim datLen As Byte
        Dim AddrLine As Integer  'address of current line
        Dim recType As Byte
        Dim hexline As String()
        Dim HEXfileData() As HEXDATA
        Dim hexBuffer(255) As Byte
        Dim Address, Counter, Counter2 As Int16
        Dim PrevAddress As Integer
        Dim RetVal As Int16
        Dim writeBuffer As Boolean
        Dim tmpString As String = ""
        Dim dataByte As String
        Dim extBuffer(16) As Byte

        RetVal = ValidateHEXFile(InHEXFile)  'validate hex file format before importing
        If RetVal < 0 Then
            MsgBox(RetVal)
            HEXfileStream.Close()

        Else
            Dim hexbuf As String = HEXfileStream.ReadToEnd

            ' Drops the last character, the LF that ends the file, and splits into lines at LF with
            ' every CR removed, so lines may end in CR LF or in LF alone.
            hexline = Split(Replace(Left(hexbuf, Len(hexbuf) - 1), vbCr, ""), vbLf)  'read file and break into lines of text (hex lines)
            HEXfileStream.Close()

            ' One slot per text line is the most data records the file can hold; it is trimmed
            ' after the loop.
            ReDim HEXfileData(UBound(hexline))   'resize array to maximum possible hex file size
            Address = 0
            For Counter = 0 To UBound(hexline)
                Application.DoEvents()
                datLen = Form1.HEXstr2Int(Mid(hexline(Counter), 2, 2))  'convert and store data length
                AddrLine = Form1.HEXstr2Int(Mid(hexline(Counter), 4, 4)) And LOWER_WORD_MASK  'convert address bytes to integer
                recType = Form1.HEXstr2Int(Mid(hexline(Counter), 8, 2))  'convert record type into byte
                tmpString = Mid(hexline(Counter), 10, datLen * 2)
                Select Case recType

                    Case 0  'store address and data of this record
                        ' Full address is the last type-04 value times &H10000 plus the record
                        ' offset. For example, 0001 then 2340 gives &H12340.
                        HEXfileData(Address).address = AddrUpper * &H10000 + (AddrLine And LOWER_WORD_MASK)  'store this data line
                        HEXfileData(Address).data = Mid(hexline(Counter), 10, datLen * 2)
                        HEXfileData(Address).datLen = datLen
                        Address = Address + 1  'increment record count

                    Case 1  'end of file, exit loop
                        Exit For

                    Case 2  'extended segment address (not used on PIC)
                    Case 3  'start segment address (not used on PC or PIC)

                    Case 4  'change base address
                        AddrUpper = Form1.HEXstr2Int(Mid(hexline(Counter), 10, 4)) And LOWER_WORD_MASK  'store high 16 bits of address

                End Select
            Next  'for each hex record


            ReDim Preserve HEXfileData(Address - 1)  'resize to actual number of hex records

            QuickSortHex(HEXfileData, LBound(HEXfileData), UBound(HEXfileData))  'sort hex data to numerical order

            ' Blank pattern for one 256-byte block: every fourth byte (3, 7, 11, ...) is 00 and
            ' the rest are FF. writeBuffer stays True while every other byte is still FF, and a
            ' block that stays True is not written to ProgMemFile.
            For Counter = 0 To 255
                If (Counter + 1) Mod 4 = 0 Then  'check if config or eeprom data - if so, fill data with zeros (valid), else write invalid data
                    hexBuffer(Counter) = &H0
                Else
                    hexBuffer(Counter) = &HFF
                End If
            Next

            'Begin combining words and writing Hex file blocks
            Counter = 0
            PrevAddress = HEXfileData(0).address And ROW_START_MASK
            writeBuffer = True

            Do While Counter < UBound(HEXfileData) + 1

                Application.DoEvents()  'allow other functions to execute
                ' Bits 16 to 24 of the address select the target file: 0 to 253 go to program
                ' memory, 254 to 255 to EEPROM, and &H1F0 to configuration. Records with any other
                ' value are written to no file.
                AddrUpper = (HEXfileData(Counter).address And UPPER_ADDRESS_MASK) \ &H10000UI  'extract extended address byte
                If AddrUpper >= 0 And AddrUpper <= 253 Then  'data contains program memory data
                    If HEXfileData(Counter).address - PrevAddress > 255 Then  'if address over 255 of current address, write data buffer and start new buffer
                        'write old data buffer to disk

                        AddrLine = PrevAddress
                        Address = 0
                        If writeBuffer = False Then
                            ' Writes the 256-byte block as 16 lines of 16 bytes, each prefixed
                            ' with its 6-digit address.
                            Do While Address < 256
                                If Address Mod 16 = 0 Then
                                    tmpString = Dec2Hex(AddrLine, 6) & " "
                                End If
                                tmpString = tmpString & Dec2Hex(hexBuffer(Address), 2) & " "
                                AddrLine = AddrLine + 1
                                Address = Address + 1
                                If (Address Mod 16 = 0) And (Address <> 0) Then  'write line data to file when 16 data bytes stored
                                    ProgMemFile.WriteLine(tmpString)
                                End If
                            Loop
                            writeBuffer = True
                        End If

                        PrevAddress = HEXfileData(Counter).address And ROW_START_MASK
                        For Address = 0 To 255
                            If (Address + 1) Mod 4 = 0 Then
                                hexBuffer(Address) = &H0
                            Else
                                hexBuffer(Address) = &HFF
                            End If
                        Next
                        ' Bytes carried over from a record that overflowed the last block are
                        ' placed at offset 0 of this new block. A carried byte other than FF at a
                        ' non-fourth position marks the block for writing.
                        For Address = 0 To extAddr - 1   'fill first bytes with extension data from previous block
                            hexBuffer(Address) = extBuffer(Address)
                            If (Address + 1) Mod 4 <> 0 Then  'if not a data spacing byte
                                If extBuffer(Address) <> &HFFS Then  'invalid flash memory write
                                    writeBuffer = False
                                End If
                            End If
                        Next
                        extAddr = 0

                    End If


                    ' A record that runs past the 256-byte block is cut here. For example, low
                    ' byte F8 (248) with 16 bytes gives 248 + 16 - 256 = 8, so 8 bytes stay in
                    ' this block and the last 8 go to extBuffer for the next one. extBuffer holds
                    ' at most 17 carried bytes.
                    If HEXfileData(Counter).address + HEXfileData(Counter).datLen - PrevAddress > 255 Then 'address too high, writing bytes past end of buffer - need to store these for saving later

                        extAddr = (HEXfileData(Counter).address And LOWER_BYTE_MASK) + HEXfileData(Counter).datLen - 256S
                        HEXfileData(Counter).datLen = HEXfileData(Counter).datLen - extAddr
                        For Address = 0 To extAddr - 1
                            extBuffer(Address) = Form1.HEXstr2Int(Mid(HEXfileData(Counter).data, (Address * 2) + 1 + (HEXfileData(Counter).datLen * 2), 2))
                        Next
                        ' An empty record at the start of the next block follows this one, so the
                        ' carried bytes go to that block even when no record of it comes next.
                        If extAddr > 0 Then
                            ReDim Preserve HEXfileData(UBound(HEXfileData) + 1)
                            Array.Copy(HEXfileData, Counter + 1, HEXfileData, Counter + 2, UBound(HEXfileData) - Counter - 1)
                            HEXfileData(Counter + 1) = New HEXDATA With {.address = PrevAddress + 256, .data = ""}
                        End If

                    End If

                    ' The record's offset in the current block is its low address byte, because
                    ' PrevAddress is always a multiple of 256.
                    Address = HEXfileData(Counter).address And LOWER_BYTE_MASK
                    For Counter2 = 0 To HEXfileData(Counter).datLen - 1  'write data to buffer
                        hexBuffer(Address) = Form1.HEXstr2Int(Mid(HEXfileData(Counter).data, (Counter2 * 2) + 1, 2))
                        Address = Address + 1 'increment array pointer by 1

                        'check if skip address occurs within hex file
                        If ((Counter2 + 1) Mod 4 <> 0) Then
                            If Form1.HEXstr2Int(Mid(HEXfileData(Counter).data, (Counter2 * 2) + 1, 2)) <> &HFFUL Then
                                writeBuffer = False

                            End If
                        End If
                    Next

                ElseIf AddrUpper >= 254 And AddrUpper <= 255 Then  'write EE data to disk
                    ' Writes every byte of the record, however many. ExportP24HEXFile reads back
                    ' exactly 16 per line, so EEPROM records are expected to hold 16 bytes.
                    tmpString = Dec2Hex(HEXfileData(Counter).address, 6) & " "
                    Counter2 = 1
                    dataByte = Mid(HEXfileData(Counter).data, Counter2, 2)
                    Do While dataByte <> ""
                        tmpString = tmpString & dataByte & " "
                        dataByte = Mid(HEXfileData(Counter).data, (Counter2 * 2) + 1, 2)
                        Counter2 = Counter2 + 1
                    Loop
                    EEDataFile.WriteLine(tmpString)
                ElseIf AddrUpper = &H1F0 Then  'configuration bits
                    ' A 7-digit address is needed because configuration addresses exceed FFFFFF.
                    ' This matches the Mid(hexline, 1, 7) read in ExportP24HEXFile.
                    tmpString = Dec2Hex(HEXfileData(Counter).address, 7) & " "
                    Counter2 = 1
                    dataByte = Mid(HEXfileData(Counter).data, Counter2, 2)
                    Do While dataByte <> ""
                        tmpString = tmpString & dataByte & " "
                        dataByte = Mid(HEXfileData(Counter).data, (Counter2 * 2) + 1, 2)
                        Counter2 = Counter2 + 1
                    Loop
                    ConfigFile.WriteLine(tmpString)

                End If
                Counter = Counter + 1
            Loop

            'make last line of file
            AddrLine = PrevAddress
            Address = 0
            If writeBuffer = False Then
                Do While Address < 256
                    If Address Mod 16 = 0 Then
                        tmpString = Dec2Hex(AddrLine, 6) & " "
                    End If
                    tmpString = tmpString & Dec2Hex(hexBuffer(Address), 2) & " "
                    AddrLine = AddrLine + 1
                    Address = Address + 1
                    If (Address Mod 16 = 0) And (Address <> 0) Then  'write line data to file when 16 data bytes stored
                        ProgMemFile.WriteLine(tmpString)
                    End If
                Loop
            End If

        End If
        ProgMemFile.Close()
        EEDataFile.Close()
        ConfigFile.Close()

        ' RetVal is the ValidateHEXFile result: 1 after a successful import, or the negative code
        ' that was shown.
        Return RetVal
    End Function

End Module
