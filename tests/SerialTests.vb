''' <summary>
''' The serial-port jobs, over a pseudo-terminal that socat bridges to the stand-in board. Opening
''' it needs the modem-line stand-in (stubs/modemlines.c) preloaded, as the README's test command does.
''' </summary>
Public Class SerialTests
    ''' <summary>
    ''' Starts socat with a serial port of its own, /dev/ttyUSB and the board's port.
    ''' </summary>
    Private Shared Function StartBridge(ByVal port As Integer) As Process
        Dim bridge = Process.Start(New ProcessStartInfo("socat", "PTY,link=/dev/ttyUSB" & port & ",rawer,ignoreeof TCP:127.0.0.1:" & port & ",forever,interval=0.2") With {.UseShellExecute = False})
        Dim dead = Now.AddSeconds(10)
        Do Until File.Exists("/dev/ttyUSB" & port) Or Now > dead
            Thread.Sleep(50)
        Loop
        Return bridge
    End Function

    Private Shared Sub EndBridge(ByVal bridge As Process, ByVal port As Integer)
        Ui.CloseMainForms()
        bridge.Kill()
        bridge.WaitForExit()
        File.Delete("/dev/ttyUSB" & port)
    End Sub

    Private Shared Function ConnectSerial(ByVal port As Integer) As QuaraVia.Form1
        Dim f = Ui.NewMainForm()
        Assert.Contains("/dev/ttyUSB" & port, f.Serialports.Items.Cast(Of String))
        f.Serialports.SelectedItem = "/dev/ttyUSB" & port
        f.ButtonConnect.PerformClick()
        Return f
    End Function

    <Fact>
    Public Sub ConnectWriteAndRunModeOverTheSerialPort()
        Using board As New StandInBoard(1095, "1.2", "AC00")
            Dim bridge = StartBridge(board.Port)
            Try
                Ui.Run(Sub()
                           Dim f = ConnectSerial(board.Port)
                           Assert.Equal("Device found...", f.Status.Text)
                           BoardTests.OpenHexFile(f, "RFXtrx433E_serial.hex")
                           f.ButtonWrite.PerformClick()
                           Assert.Equal("Finished operation...", f.Status.Text)
                           ' Typing an IP address while connected leaves the serial link in use.
                           f.IPnumber.Text = "127.0.0.1"
                           Ui.Answering("Yes", Nothing, Sub() f.ButtonGo.PerformClick())
                           Assert.Equal("Run mode is set...", f.Status.Text)
                       End Sub)
                Assert.True(board.WaitFor("verify ok"))
                Assert.True(board.WaitFor("run mode at 1400"))
            Finally
                EndBridge(bridge, board.Port)
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub ConnectWithNoBoardBehindTheBridgeFails()
        Dim port = StandInBoard.FreePort()
        Dim bridge = StartBridge(port)
        Try
            Ui.Run(Sub() Assert.Equal("Unable to connect to device...", ConnectSerial(port).Status.Text))
        Finally
            EndBridge(bridge, port)
        End Try
    End Sub
End Class
