' Drives a Windows Forms front end for a bootloader reached over a serial port or TCP. It reads
' settings from an INI file, connects to a device over the chosen transport and identifies it,
' loads a HEX image, erases and writes program memory and optional data EEPROM, and can switch the
' device to run mode. Serial traffic goes through the oCP wrapper, while TCP bytes arrive on a
' background read callback, are marshalled one at a time onto the UI thread into a ring buffer,
' and are drained by ReadByteTCP with a timeout. Settings and device parameters live in the shared
' PicBootS structure, which LoadParameters fills first and ConnectToPIC overwrites for each
' device. SetDisplayMode keeps button states and the boolConnected flag in step with each stage.
Imports QuaraVia.PicComms
Imports QuaraVia.FileAccess
Imports System.IO

Public Class Form1
    'System status
    Private Const STATUS_NOT_CON = "Not connected..."
    Private Const STATUS_CONNECTING = "Connecting..."
    Private Const STATUS_DEVICE_FOUND = " detected..."
    Private Const STATUS_DATA_FILE_NOT_FOUND = "Data file not found..."
    Private Const STATUS_FAILED_TO_OPEN_PORT = "Failed to open port..."
    Private Const STATUS_WRONG_PORT = "Selected COM port or Baudrate not OK..."
    Private Const STATUS_NO_VERSION_INFO = "No firmware version available..."
    Private Const STATUS_FOUND_DEVICE = "Device found..."
    Private Const STATUS_NO_DEVICE = "Unable to connect to device..."
    Private Const STATUS_READ_FAILURE = "Failed to read device..."
    Private Const STATUS_WRITE_FAILURE = "Failed to write device..."
    Private Const STATUS_ABORT = "Operation aborted..."
    Private Const ERASE_FINISHED = "Erase step finished..."
    Private Const STATUS_FINISHED = "Finished operation..."
    Private Const STATUS_VERIFY_ERROR = "Verify error received..."
    Private Const STATUS_RUNMODE_SET = "Run mode is set..."
    Private Const STATUS_HEX_FORMAT = "HEX file not padded properly..."
    Private Const STATUS_HEX_IMPORT = "Loading HEX file: "
    Private Const STATUS_HEX_IMPORT2 = " , please wait..."
    Private Const STATUS_HEX_IMPORTED = "HEX file imported..."
    Private Const STATUS_INVALID_HEX = "Invalid HEX file..."
    Private Const STATUS_HEX_EXPORTED = "HEX file exported..."
    Private Const STATUS_HEX_FAILURE = "Failed to export HEX file..."
    Private Const STATUS_VERIFYOK_ERROR = "Verify Ok command failed..."
    Private Const STATUS_UNKNOWN_DEVICE = "Device unknown..."

    'Display Mode
    Private Const MODE_NOT_CONNECTED As Short = 0
    Private Const MODE_CONNECTED_IDLE As Short = 1
    Private Const MODE_WORKING As Short = 2
    Private Const MODE_DONE As Short = 3

    'DeviceType
    Private Const DeviceTypeUnknown As Short = 0
    Private Const DeviceTypePIC24F As Short = 1
    Private Const DeviceTypePIC24FJ As Short = 2

    ''' <summary>
    ''' Serial link wrapper; Form1_Load uses it to probe ports, and ConnectToPIC opens it when the
    ''' serial transport is selected.
    ''' </summary>
    Public oCP As New clsRS232

    'Flags
    Public boolConnected As Boolean = False
    Public boolConfigChanged As Boolean = False
    ''' <summary>
    ''' Set only when the serial port is already open at the moment Connect is pressed.
    ''' </summary>
    Private gRecSerialPortEnabled As Boolean = False

    'TCP vars
    Private client As System.Net.Sockets.TcpClient
    Public stream As System.Net.Sockets.NetworkStream
    ''' <summary>
    ''' TCPData has indexes 0 to RecBufSize, so BeginRead with RecBufSize bytes stays inside it.
    ''' </summary>
    Private TCPData(RecBufSize) As Byte
    ''' <summary>
    ''' Wrap point for both ring indexes and the byte count requested by each TCP read.
    ''' </summary>
    Const RecBufSize As Integer = 1024
    ''' <summary>
    ''' Ring buffer of received TCP bytes, written by ProcessReceivedChar and read by ReadByteTCP,
    ''' both on the UI thread; equal indexes mean there is nothing to read.
    ''' </summary>
    Dim Recbuf(RecBufSize) As Object
    Dim RecInPtr As Integer = 0
    Dim RecOutPtr As Integer = 0
    ''' <summary>
    ''' Milliseconds ReadByteTCP waits for a byte; ConnectToPIC sets 200 for flushing, 500 for the
    ''' device ID read and then the INI commtimeout.
    ''' </summary>
    Dim TimeOut As Integer

    ''' <summary>
    ''' Signature used with Me.Invoke so bytes read on the socket's callback thread are stored on
    ''' the UI thread.
    ''' </summary>
    Private Delegate Sub ProcessInvoker(ByVal sComChar As Byte)

    ''' <summary>
    ''' Prepares the form: loads defaults and INI settings, shows the application version, and lists
    ''' only the serial ports that can actually be opened.
    ''' </summary>
    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim ComPort As String
        Dim port As String
        Try
            LoadDefaultXML()
            Call SetDisplayMode(MODE_NOT_CONNECTED)
            Version.Text = "QuaraVia version: " & My.Application.Info.Version.Major.ToString & "." & My.Application.Info.Version.Minor.ToString & "." & My.Application.Info.Version.Build.ToString & "." & My.Application.Info.Version.Revision.ToString
            Call LoadParameters()
            Status.Text = STATUS_NOT_CON
            txtBox.AppendText("Not connected..." & vbCrLf)
            'To avoid for innumerable trial of connecting to the devices thru the serial port
            ComPort = ""
            'Now instead of searching the port, we pickup the available serial ports
            'from the system
            Serialports.Items.Clear()

            ' Each port is opened and closed once at 38400 baud; ports that throw or fail to open
            ' are left out of the list.
            For Each port In My.Computer.Ports.SerialPortNames
                Try
                    oCP.Init(port, 38400, 1)
                    If oCP.Open() Then
                        ComPort = "COM port found"
                        Serialports.Items.Add(port)
                        oCP.Close()
                    End If
                Catch
                    'Do nothing
                End Try
            Next

            ' The placeholder entry keeps SelectedIndex 0 valid when no port opened; if it stays
            ' selected, its text is later passed on as the port name.
            If ComPort = "" Then
                Serialports.Items.Add("No COM port found")
            End If
            ' Set the index to the first entry of the combo box.
            Serialports.SelectedIndex = 0
            ' Serial transport is the default; typing an IP address switches to TCP.
            RadioButtonUSB.Checked = True
            RadioButtonTCP.Checked = False
        Catch ex As Exception
            Status.Text = "Form1_Load error:  " & ex.Message
            txtBox.AppendText("Form1_Load error:  " & ex.Message & vbCrLf)
        End Try
    End Sub

    ''' <summary>
    ''' On close, a connected device is first told to leave the bootloader, and only then is the
    ''' link closed, because the run-mode command needs the open link.
    ''' </summary>
    Private Sub Form1_UnLoad(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.FormClosing
        If boolConnected = True Then
            Call GotoRunMode()
            Call DisconnectDev()
        End If
    End Sub

    ''' <summary>
    ''' Copies [PIC24FBOOT] INI values into PicBootS; missing or non-numeric values fall back to
    ''' zero, to TX mode, or to the placeholder ranges at the end.
    ''' </summary>
    Private Sub LoadParameters()
        Dim strTemp As String

        PicBootS.ProgMemFile = GETINISetting("PIC24FBOOT", "progmem")
        PicBootS.EEDataFile = GETINISetting("PIC24FBOOT", "eedata")
        PicBootS.ConfigFile = GETINISetting("PIC24FBOOT", "config")
        PicBootS.ErrorLogFile = GETINISetting("PIC24FBOOT", "errorlog")
        strTemp = GETINISetting("PIC24FBOOT", "commtimeout")
        ' A missing or non-numeric commtimeout gives 0, which ConnectToPIC later uses as the read
        ' timeout after the device ID is found.
        If IsNumeric(strTemp) Then
            PicBootS.CommTimeOut = CInt(strTemp)
        Else
            PicBootS.CommTimeOut = 0
        End If
        'Debug level
        If LCase(GETINISetting("PIC24FBOOT", "debug")) = "true" Then
            PicBootS.DebugLevel = 1
            cbxLog.Checked = True
        Else
            PicBootS.DebugLevel = 0
            cbxLog.Checked = False
        End If
        'Get device mode from the ini file, covers previous version naming used in firmware version 3.1 or higher
        'different from the new naming topic used for the new (*.ini) file version 3.3 or higher
        'changed default value from 1 (RX mode) to 0 (TX mode)
        strTemp = GETINISetting("PIC24FBOOT", "devicemode")
        ' Only "1" or "false" select RX mode; an empty or any other value gives TX mode, and only
        ' TX mode reads the device ID during connect.
        If strTemp = "1" Or LCase(strTemp) = "false" Then
            PicBootS.DeviceMode = 1 'RX
        Else
            PicBootS.DeviceMode = 0 'TX
        End If

        'Max retry
        strTemp = GETINISetting("PIC24FBOOT", "maxretry")
        If IsNumeric(strTemp) Then
            ' IsNumeric guards the conversion, so an absent or non-numeric key gives 0 retries.
            PicBootS.MaxRetry = CShort(strTemp)
        Else
            PicBootS.MaxRetry = 0
        End If
        'Editor
        PicBootS.EditorFile = GETINISetting("PIC24FBOOT", "editor")
        ' The leading "0" makes an empty INI value parse as 0; for example "1A0" becomes "01A0",
        ' which HEXstr2Int turns into 416.
        PicBootS.UserResetVector = HEXstr2Int("0" & GETINISetting("PIC24FBOOT", "userresetvector"))
        PicBootS.BootDelayAddr = HEXstr2Int("0" & GETINISetting("PIC24FBOOT", "bootdelay"))
        'AES encryption enable
        strTemp = GETINISetting("PIC24FBOOT", "AESEnable")
        If strTemp = "1" Or LCase(strTemp) = "true" Then
            PicBootS.AESEnable = True
        Else
            PicBootS.AESEnable = False
        End If
        'Only get boot start/end addresses if it's AES code
        If (PicBootS.AESEnable = True) Then
            PicBootS.BootLoadAddrH = HEXstr2Int("0" & GETINISetting("PIC24FBOOT", "bootaddrhi"))
            PicBootS.BootLoadAddrL = HEXstr2Int("0" & GETINISetting("PIC24FBOOT", "bootaddrlo"))
        End If
        'Get device list
        GetDeviceList()
        ' GetDeviceList must run first so the saved device name can match an entry in the freshly
        ' filled list.
        Cm_DevList.SelectedItem = GETINISetting("PIC24FBOOT", "selectdevwin")
        'Set program memory & eeprom to sensitive range to insure they are user specific
        'Users must over write if they need to Erase/write to these locations
        PicBootS.ProgMemAddrH = &H200
        PicBootS.ProgMemAddrL = &H200
        PicBootS.EEDataAddrH = &H0
        PicBootS.EEDataAddrL = &H0
        PicBootS.ConfigAddrH = &H300000
        PicBootS.ConfigAddrL = &H300000
    End Sub

    ''' <summary>
    ''' Returns the next byte from the TCP ring buffer as 0 to 255, -2 if none arrives within
    ''' TimeOut milliseconds, or -1 on an exception. Application.DoEvents is needed because bytes
    ''' reach the buffer through Me.Invoke, which runs only when the UI thread pumps messages;
    ''' without it the loop would spin until the deadline while received bytes wait.
    ''' </summary>
    Function ReadByteTCP() As Integer
        Dim dead As DateTime
        Dim getbyte As Byte
        Dim TCPByteReceived As Boolean = False
        Try
            dead = Now().AddMilliseconds(TimeOut)
            Do
                Application.DoEvents()
                If RecOutPtr <> RecInPtr Then
                    getbyte = CByte(Recbuf(RecOutPtr))
                    RecOutPtr += 1
                    ' The read index wraps at RecBufSize, so after slot 1023 the next read is slot
                    ' 0, matching the writer.
                    If RecOutPtr = RecBufSize Then RecOutPtr = 0
                    TCPByteReceived = True
                Else
                    If Now >= dead Then
                        Return -2
                    End If
                End If
            Loop Until TCPByteReceived = True
            ' With logging on, each byte is logged as two hex digits, e.g. 10 prints as 0A.
            If cbxLog.Checked Then
                txtBox.AppendText(Strings.Right("0" & Hex(getbyte), 2) & " ")
            End If
            Return getbyte
        Catch ex As Exception
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Completion callback for BeginRead, running off the UI thread. It hands each received byte to
    ''' ProcessReceivedChar through Me.Invoke, which waits until the UI thread has stored it, and
    ''' then starts the next read into the same buffer. Any exception, such as the one raised when
    ''' the client is closed, ends this chain of reads without a message.
    ''' </summary>
    Private Sub TCPDataReceived(ByVal ar As IAsyncResult)
        'Disconnect/reconnect leads to this exception:
        '0x800080ac Interop+Kernel32+SocketException: A blocking operation was interrupted by a call to WSACancelBlockingCall
        Try
            Dim numbytes As Integer
            numbytes = client.GetStream.EndRead(ar)
            Dim i As Integer
            ' Bytes are passed one at a time so the ring buffer indexes are only touched on the UI
            ' thread.
            For i = 0 To numbytes - 1
                Me.Invoke(New ProcessInvoker(AddressOf ProcessReceivedChar), TCPData(i))
            Next
            client.GetStream.BeginRead(TCPData, 0, RecBufSize, AddressOf TCPDataReceived, Nothing)
        Catch ex As Exception
            'Do nothing...
        End Try
    End Sub

    ''' <summary>
    ''' Marshals Bytes(offset) through Bytes(offset + count - 1) onto the UI thread one byte at a
    ''' time, the same way the read callback does.
    ''' </summary>
    Private Sub ProcessNewTCPData(ByVal Bytes As Byte(), ByVal offset As Integer, ByVal count As Integer)
        Dim i As Integer
        For i = offset To offset + count - 1
            Me.Invoke(New ProcessInvoker(AddressOf ProcessReceivedChar), Bytes(i))
        Next
    End Sub


    ''' <summary>
    ''' Stores one byte at the write index and advances the index, wrapping at RecBufSize like the
    ''' reader does. If the advanced index lands on the read index, the buffer has filled up and a
    ''' warning is written to the log.
    ''' </summary>
    Private Sub ProcessReceivedChar(ByVal sComChar As Byte)
        'Add one char at a time, supposed to be thread safe
        Recbuf(RecInPtr) = sComChar
        RecInPtr += 1
        If RecInPtr = RecBufSize Then RecInPtr = 0
        If RecInPtr = RecOutPtr Then txtBox.AppendText(vbCrLf & "TCP receive buffer overflow!!" & vbCrLf)
    End Sub

    ''' <summary>
    ''' Chooses a file-name filter from the detected device name and firmware version, imports the
    ''' selected HEX file, and enables Write only when the import reports success.
    ''' </summary>
    Private Sub ButtonOpenHexFile_Click(ByVal sender As Object, ByVal eInput As System.EventArgs) Handles ButtonOpenHexFile.Click
        Dim OpenFileDialog1 As New OpenFileDialog 'Declare the Input File Dialog box.
        Dim shortStatus As Short
        Dim currentFW As String

        ' Write is turned off first, so only a successful import in this call turns it back on.
        ButtonWrite.Enabled = False
        OpenFileDialog1.Title = "Open HEX File"
        OpenFileDialog1.ShowReadOnly = False
        ' Takes the last three characters of the version text, so a version ending in 1.2 gives
        ' "1.2"; after DisconnectDev the text is a single space.
        currentFW = Strings.Right(FWversion.Text, 3)
        ' Device names are compared in lower case, and an unrecognised name stops before any
        ' dialog is shown. For the first name, a version outside the listed ones leaves the
        ' dialog's default filter.
        Select Case LCase(PicBootS.DeviceName)
            Case "rfxtrx"
                If currentFW = "0.0" Or currentFW = "1.0" Or currentFW = "1.1" Then
                    OpenFileDialog1.Filter = "INHEX32 Files (RFXtrx433_*.hex;RFXtrxMCZ_*.hex;RFXtrx315_*.hex;RFXrec433_*.hex)|RFXtrx433_*.hex;RFXtrxMCZ_*.hex;RFXtrx315_*.hex;RFXrec433_*.hex"
                ElseIf currentFW = "1.2" Or currentFW = "1.3" Then
                    OpenFileDialog1.Filter = "INHEX32 Files (RFXtrx433E_*.hex;RFXtrx433_*.hex;RFXtrxMCZ_*.hex;RFXtrx315_*.hex)|RFXtrx433E_*.hex;RFXtrx433_*.hex;RFXtrxMCZ_*.hex;RFXtrx315_*.hex"
                End If
            Case "rfxtrxx"
                If currentFW = "2.0" Then
                    OpenFileDialog1.Filter = "INHEX32 Files (RFXtrx868X_*.hex)|RFXtrx868X_*.hex"
                ElseIf currentFW = "2.1" Then
                    OpenFileDialog1.Filter = "INHEX32 Files (RFXtrx868XL_*.hex)|RFXtrx868XL_*.hex"
                ElseIf currentFW = "3.0" Or currentFW = "3.1" Then
                    OpenFileDialog1.Filter = "INHEX32 Files (RFXtrx433XL_*.hex)|RFXtrx433XL_*.hex"
                Else
                    OpenFileDialog1.Filter = "INHEX32 Files (RFXtrx*.hex)|RFXtrx*.hex"
                End If
            Case "rfxlan"
                OpenFileDialog1.Filter = "INHEX32 Files (RFXLAN*.hex;RFXxPL*.hex)|RFXLAN*.hex;RFXxPL*.hex"
            Case "rfxmtr"
                OpenFileDialog1.Filter = "INHEX32 Files (RFXmtr*.hex)|RFXmtr*.hex"
            Case Else
                Status.Text = STATUS_UNKNOWN_DEVICE
                txtBox.AppendText("Device unknown..." & vbCrLf)
                Exit Sub
        End Select

        If OpenFileDialog1.ShowDialog() = DialogResult.OK Then 'Show the dialog.
            'See if user input a name.
            If Len(OpenFileDialog1.FileName) = 0 Then
                Exit Sub
            End If
            PicBootS.InFileName = OpenFileDialog1.FileName
            txtBox.AppendText(STATUS_HEX_IMPORT & PicBootS.InFileName & " , please wait..." & vbCrLf)
            ' A status of -2 means the file is not padded properly, any positive value means
            ' success, and anything else means an invalid file.
            shortStatus = ImportP24HEXFile(PicBootS.InFileName)
            If shortStatus = -2 Then
                Status.Text = STATUS_HEX_FORMAT
                txtBox.AppendText("HEX file not padded properly..." & vbCrLf)
            ElseIf shortStatus > 0 Then
                Status.Text = STATUS_HEX_IMPORTED
                txtBox.AppendText("HEX file imported..." & vbCrLf)
                ButtonWrite.Enabled = True
            Else
                Status.Text = STATUS_INVALID_HEX
                txtBox.AppendText("Invalid HEX file..." & vbCrLf)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Writes the current image to the chosen file through ExportP24HEXFile, then closes the
    ''' writer.
    ''' </summary>
    Private Sub ButtonSaveHexFile_Click(ByVal sender As System.Object, ByVal eInput As System.EventArgs) Handles ButtonSaveHexFile.Click
        Dim SaveFileDialog1 As New SaveFileDialog 'Declare the Input File Dialog box.
        Dim myFile As StreamWriter 'Declare an output file.

        SaveFileDialog1.Title = "Save HEX File"
        SaveFileDialog1.Filter = "INHEX32 Files (*.HEX)|*.HEX|All Files (*.*)|*.*"
        If SaveFileDialog1.ShowDialog() = DialogResult.OK Then
            myFile = New StreamWriter(SaveFileDialog1.FileName)
            If Not (myFile Is Nothing) Then
                Call ExportP24HEXFile(myFile)
                myFile.Close()
                Status.Text = STATUS_HEX_EXPORTED
                txtBox.AppendText("HEX file exported..." & vbCrLf)
                Exit Sub
            End If
            Status.Text = STATUS_HEX_FAILURE
            txtBox.AppendText("Failed to export HEX file..." & vbCrLf)
        End If
    End Sub

    ''' <summary>
    ''' Opening each file for Output and closing it at once truncates it to zero length. File number
    ''' 1 can be reused because it is closed before the next open, and all three paths are relative
    ''' to the application directory.
    ''' </summary>
    Private Sub ButtonClearMem_Click(ByVal sender As System.Object, ByVal eInput As System.EventArgs) Handles ButtonClearMem.Click
        Dim MyFile As String

        'Clear program memory 
        MyFile = My.Application.Info.DirectoryPath & "\" & PicBootS.ProgMemFile
        FileOpen(1, MyFile, OpenMode.Output)
        FileClose(1)

        'Clear eeprom
        MyFile = My.Application.Info.DirectoryPath & "\" & PicBootS.EEDataFile
        FileOpen(1, MyFile, OpenMode.Output)
        FileClose(1)

        'Clear config file
        MyFile = My.Application.Info.DirectoryPath & "\" & PicBootS.ConfigFile
        FileOpen(1, MyFile, OpenMode.Output)
        FileClose(1)

    End Sub


    ''' <summary>
    ''' Sets the shared AbortFlag to 0, the same value DisconnectDev sets before it closes the link.
    ''' </summary>
    Private Sub ButtonAbort_Click(ByVal sender As System.Object, ByVal eInput As System.EventArgs) Handles ButtonAbort.Click
        AbortFlag = 0
    End Sub

    ''' <summary>
    ''' Toggles the link. When connected it disconnects; otherwise it prepares the selected
    ''' transport and runs the common ConnectToPIC handshake.
    ''' </summary>
    Private Sub ButtonConnect_Click(ByVal sender As System.Object, ByVal eInput As System.EventArgs) Handles ButtonConnect.Click
        If boolConnected Then
            DisconnectDev()
            ButtonConnect.ToolTipText = "Connect to Device"
        Else
            If RadioButtonTCP.Checked Then
                Dim ip As String
                Dim port As Integer
                ip = IPnumber.Text
                ' Val bounds the port to 0..65535 before the text is assigned to the Integer, so a
                ' value such as 70000 is rejected here.
                If IsNumeric(IPport.Text) AndAlso Val(IPport.Text) >= 0 AndAlso Val(IPport.Text) <= 65535 Then
                    port = IPport.Text
                Else
                    MessageBox.Show("Enter a valid Port number", "Input Error")
                    Exit Sub
                End If
                If ip = "" Then
                    MessageBox.Show("Enter a valid IP address", "Input Error")
                    Exit Sub
                End If
                Try
                    ' The TcpClient constructor connects at once. The first BeginRead is posted
                    ' before any request is sent, so replies flow through TCPDataReceived into the
                    ' ring buffer from the start.
                    client = New System.Net.Sockets.TcpClient(ip, port)
                    client.GetStream.BeginRead(TCPData, 0, RecBufSize, AddressOf TCPDataReceived, Nothing)
                    stream = client.GetStream
                    txtBox.AppendText("IP: " & ip & "  Port: " & port & vbCrLf)
                Catch Ex As ArgumentNullException
                    txtBox.AppendText("ArgumentNullException: " & Ex.Message & vbCrLf)
                    Exit Sub
                Catch E As System.Net.Sockets.SocketException
                    txtBox.AppendText("SocketException:" & E.ErrorCode & " " & E.Message & vbCrLf)
                    Exit Sub
                End Try
            Else
                ' For serial, only the port name and settings are recorded here; ConnectToPIC
                ' opens the port with the INI baud rate if it is not already open.
                PicBootS.CommPort = Serialports.SelectedItem
                txtBox.AppendText(Serialports.SelectedItem & "= 38400-8-N-1" & vbCrLf)
                oCP.Init(Serialports.SelectedItem, 38400, 1)
                If oCP.IsOpen Then gRecSerialPortEnabled = True
            End If
            ConnectToPIC()
            If boolConnected = True Then
                ButtonConnect.ToolTipText = "Disconnect from Device"
            End If
        End If
    End Sub

    ''' <summary>
    ''' Runs the programming sequence: erase the program memory range, reconnect over serial, write
    ''' program memory, optionally write data EEPROM, and finally send the command 8 packet when the
    ''' last write step reported completion. A True result from CheckWriteStatus means the caller
    ''' should stop.
    ''' </summary>
    Private Sub ButtonWrite_Click(ByVal sender As System.Object, ByVal eInput As System.EventArgs) Handles ButtonWrite.Click
        Dim shortStatus As Short
        Dim pkt(0 To 255) As Byte
        Dim bolFinished As Boolean

        ButtonWrite.Enabled = False
        Cursor = Cursors.AppStarting
        SetDisplayMode(MODE_WORKING)
        ' Erases from the low to the high program memory address that ConnectToPIC read from the
        ' device's INI section.
        shortStatus = EraseRangeDevMem(PicBootS.ProgMemAddrL, PicBootS.ProgMemAddrH)
        ' CheckWriteStatus has already shown the message; this branch only restores the display
        ' and the cursor.
        If CheckWriteStatus(shortStatus) Then
            SetDisplayMode(MODE_DONE)
            Cursor = Cursors.Default
            Exit Sub
        End If
        ' RadioButtonUSB is the serial option; after the erase, the port is closed and the whole
        ' handshake is repeated before writing.
        If RadioButtonUSB.Checked = True Then
            'disconnect and reconnect device
            DisconnectDev()
            ConnectToPIC()
        End If
        Status.Text = STATUS_FINISHED
        txtBox.AppendText("Erase step finished..." & vbCrLf)
        If RadioButtonTCP.Checked = False Then
            'Discard data which may have been received during the erase phase
            oCP.DiscardInBuffer()
        End If
        'Write program memory
        bolFinished = False
        txtBox.AppendText("Start Writing Program memory" & vbCrLf)
        ' Arguments are the device write block, bytes per address, the value 2 and the program
        ' memory file; the EEPROM call below passes 2, bytes per address, 5 and the EEPROM file.
        shortStatus = WriteRangeDevMem(PicBootS.DeviceWrtBlock, PicBootS.DevBytesPerAddr, 2, PicBootS.ProgMemFile)
        'if we returned a value of 1 then we are finished with program memory, the device
        'had zero program memory locations programmed with non-FF values
        bolFinished = CheckWriteStatus(shortStatus)
        ' For -100 and -101, CheckWriteStatus has already restored the display and cursor, so
        ' returning here skips every remaining step.
        If shortStatus = -100 Or shortStatus = -101 Then
            Exit Sub
        End If
        ' Other failure codes do not stop the sequence: the EEPROM step still runs when its box is
        ' checked, and its status then decides the final step.
        If cbxDataEE.Checked = True Then
            txtBox.AppendText("Start Writing EEData" & vbCrLf)
            shortStatus = WriteRangeDevMem(2, PicBootS.DevBytesPerAddr, 5, PicBootS.EEDataFile)
            bolFinished = CheckWriteStatus(shortStatus)
            If shortStatus = -100 Or shortStatus = -101 Then
                Exit Sub
            End If
        End If

        ' bolFinished is False only when the last write status was 1, because CheckWriteStatus
        ' returns False for no other value; only then is the one-byte command 8 packet sent.
        If bolFinished = False Then
            pkt(0) = &H8
            shortStatus = SendGetPacket(pkt, 1, 5, 5)
            If shortStatus < 0 Then
                Status.Text = STATUS_VERIFYOK_ERROR
                txtBox.AppendText("Verify Ok command failed..." & vbCrLf)
            End If
        End If
        SetDisplayMode(MODE_DONE)
        Cursor = Cursors.Default
    End Sub

    ''' <summary>
    ''' After the user confirms, tells the device to leave the bootloader and closes the link.
    ''' </summary>
    Private Sub ButtonGo_Click(ByVal sender As Object, ByVal eInput As System.EventArgs) Handles ButtonGo.Click
        Dim reply As DialogResult

        reply = MessageBox.Show("Exit the bootloader and start normal mode?" & vbCrLf & vbCrLf & "Do you want to continue?", "Disable & Exit Bootloader...", MessageBoxButtons.YesNo)
        If reply = DialogResult.No Then Exit Sub

        GotoRunMode()
        DisconnectDev()
        Status.Text = STATUS_RUNMODE_SET
        txtBox.AppendText("Run mode is set..." & vbCrLf)

    End Sub

    ''' <summary>
    ''' Reports a read status. It returns True only for -100 (abort, display restored); 1 reports
    ''' completion and any other value reports a read failure, and both of those return False.
    ''' </summary>
    Private Function CheckReadStatus(ByVal shortStatus As Short) As Boolean
        Select Case shortStatus
            Case Is = -100
                Status.Text = STATUS_ABORT
                txtBox.AppendText("Operation aborted..." & vbCrLf)
                SetDisplayMode(MODE_DONE)
                Cursor = Cursors.Default
                Return True
            Case Is = 1
                Status.Text = STATUS_FINISHED
                txtBox.AppendText("Finished operation..." & vbCrLf)
                Return False
        End Select
        Status.Text = STATUS_READ_FAILURE
        txtBox.AppendText("Failed to read device..." & vbCrLf)
        Return False
    End Function

    ''' <summary>
    ''' Maps a write status to a message and a stop flag. -101 (verify error) and -100 (abort)
    ''' restore the display and return True; 1 reports completion and returns False; every other
    ''' value reports a write failure and returns True. For -101 on Windows platforms, the error log
    ''' in the application directory is opened with the INI editor through Shell.
    ''' </summary>
    Private Function CheckWriteStatus(ByVal shortStatus As Short) As Boolean
        Dim platform As PlatformID

        Select Case shortStatus
            Case Is = -101
                Status.Text = STATUS_VERIFY_ERROR
                txtBox.AppendText("Verify error received..." & vbCrLf)
                SetDisplayMode(MODE_DONE)
                Cursor = Cursors.Default
                'Open file using system editor
                platform = Environment.OSVersion.Platform
                If platform = PlatformID.Win32NT Or platform = PlatformID.Win32S Or platform = PlatformID.Win32Windows Or platform = PlatformID.WinCE Then
                    Shell(PicBootS.EditorFile & " " & My.Application.Info.DirectoryPath & "\" & PicBootS.ErrorLogFile, AppWinStyle.NormalFocus)
                Else
                    txtBox.AppendText("Check the ERROR.TXT file for the error list!" & vbCrLf)
                End If
                Return True
            Case Is = -100
                Status.Text = STATUS_ABORT
                txtBox.AppendText("Operation aborted..." & vbCrLf)
                SetDisplayMode(MODE_DONE)
                Cursor = Cursors.Default
                Return True
            Case Is = 1
                Status.Text = STATUS_FINISHED
                txtBox.AppendText("Finished operation..." & vbCrLf)
                Return False
        End Select

        Status.Text = STATUS_WRITE_FAILURE
        txtBox.AppendText("Failed to write device..." & vbCrLf)
        Return True
    End Function

    ''' <summary>
    ''' Rebuilds the device list with the auto-detect entry at index 0, followed by every non-empty
    ''' [DEVICELIST] value for the numeric keys 1024 through 19538. Device codes outside that range
    ''' never appear in the list.
    ''' </summary>
    Private Sub GetDeviceList()
        'Read ini file and get supported device list
        Dim strTemp As String
        Dim idx As Integer

        Application.DoEvents()
        Cm_DevList.Items.Clear()
        'Auto detect device is always the first device in the list
        'It queries the device id's from the device during connection
        Cm_DevList.Items.Add("Auto Detect Device")
        For idx = 1024 To 19538
            strTemp = GETINISetting("DEVICELIST", idx)
            ' StrComp returns 0, treated as False, only when the value is empty, so only non-empty
            ' entries are added.
            If StrComp(strTemp, "") Then
                Cm_DevList.Items.Add(strTemp)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Sets button states and boolConnected for one display mode: modes 1 to 3 mark the link as
    ''' connected, while mode 0 and any other value mark it as disconnected. On connect, the data
    ''' EEPROM option is shown and checked only for device type 1, and in the done state it is
    ''' re-enabled only for that type.
    ''' </summary>
    Private Sub SetDisplayMode(ByRef DspMode As Short)
        Select Case DspMode
            Case MODE_CONNECTED_IDLE
                ButtonOpenHexFile.Enabled = True
                ButtonGo.Enabled = True
                ButtonConnect.Enabled = True
                boolConnected = True
                If PicBootS.DeviceType = DeviceTypeUnknown Then
                    cbxDataEE.Visible = False
                    cbxDataEE.Enabled = False
                    cbxDataEE.Checked = False
                ElseIf PicBootS.DeviceType = DeviceTypePIC24F Then
                    cbxDataEE.Visible = True
                    cbxDataEE.Enabled = True
                    cbxDataEE.Checked = True
                ElseIf PicBootS.DeviceType = DeviceTypePIC24FJ Then
                    cbxDataEE.Visible = False
                    cbxDataEE.Enabled = False
                    cbxDataEE.Checked = False
                End If
            ' While working, Open, Go and the EEPROM option are locked and Abort stays available.
            Case MODE_WORKING
                ButtonAbort.Enabled = True
                ButtonOpenHexFile.Enabled = False
                ButtonGo.Enabled = False
                boolConnected = True
                cbxDataEE.Enabled = False
            Case MODE_DONE
                ButtonAbort.Enabled = True
                ButtonOpenHexFile.Enabled = True
                ButtonConnect.Enabled = True
                ButtonGo.Enabled = True
                boolConnected = True
                If PicBootS.DeviceType = DeviceTypeUnknown Then
                    cbxDataEE.Enabled = False
                ElseIf PicBootS.DeviceType = DeviceTypePIC24F Then
                    cbxDataEE.Enabled = True
                ElseIf PicBootS.DeviceType = DeviceTypePIC24FJ Then
                    cbxDataEE.Enabled = False
                End If
            Case MODE_NOT_CONNECTED
                ButtonOpenHexFile.Enabled = False
                ButtonGo.Enabled = False
                ButtonConnect.Enabled = True
                boolConnected = False
                cbxDataEE.Checked = False
                cbxDataEE.Enabled = False
            Case Else
                ButtonOpenHexFile.Enabled = False
                ButtonAbort.Enabled = False
                ButtonConnect.Enabled = True
                ButtonWrite.Enabled = False
                ButtonGo.Enabled = False
                boolConnected = False
                cbxDataEE.Enabled = True

        End Select
    End Sub

    ''' <summary>
    ''' Performs the handshake over whichever transport is selected. It opens the serial port if
    ''' needed, flushes stale TCP bytes, reads the device ID in TX mode to pick the device section,
    ''' reads the firmware version, loads memory ranges and block sizes from that section, and reads
    ''' the bootloader reset vector when AES is off. boolConnected becomes True only at the end, and
    ''' any exception leaves it False.
    ''' </summary>
    Private Sub ConnectToPIC()
        Dim idx As Integer
        Dim shortStatus As Short
        Dim pkt(0 To 21) As Byte

        Try
            boolConnected = False

            If RadioButtonUSB.Checked Then
                If Not oCP.IsOpen Then
                    ' The baud rate comes from the INI file and must be numeric; the port name is
                    ' the one stored by ButtonConnect_Click.
                    PicBootS.BaudRate = Val(GETINISetting("PIC24FBOOT", "baudrate"))
                    If IsNumeric(GETINISetting("PIC24FBOOT", "baudrate")) Then
                        If Not oCP.Init(PicBootS.CommPort, PicBootS.BaudRate, 500) Then
                            Status.Text = STATUS_FAILED_TO_OPEN_PORT
                            txtBox.AppendText("Failed to open port..." & vbCrLf)
                            Exit Sub
                        End If
                        'Open communication, do not terminate program or the port will be left open
                        If Not oCP.Open() Then
                            Status.Text = STATUS_FAILED_TO_OPEN_PORT
                            txtBox.AppendText("Failed to open port..." & vbCrLf)
                            Exit Sub
                        End If
                    Else
                        Status.Text = STATUS_WRONG_PORT
                        txtBox.AppendText("Selected COM port or Baudrate not OK..." & vbCrLf)
                        Exit Sub
                    End If
                End If
            End If

            Status.Text = STATUS_CONNECTING
            txtBox.AppendText("Connecting..." & vbCrLf)

            ' Reading until -2 drops every byte that arrives before a 200 ms gap, so old replies
            ' do not mix with the ID read.
            If RadioButtonTCP.Checked Then
                'Flush TCP buffer
                TimeOut = 200
                idx = 0
                'Flush buffer
                Do Until idx = -2
                    idx = ReadByteTCP()
                Loop
            End If

            'Only read the device code if in tx mode
            If PicBootS.DeviceMode = 0 Then
                ' The ID read uses a fixed 500 ms timeout; the INI commtimeout applies only once a
                ' device has answered.
                If RadioButtonTCP.Checked Then
                    TimeOut = 500
                Else
                    oCP.ReadTO(500)
                End If

                If cbxLog.Checked Then txtBox.AppendText("Read DeviceID: ")
                PicBootS.DeviceCode = ReadDeviceID()
                ' A device code of 0 means no device answered; TCP then fully disconnects, while
                ' serial only resets the display and leaves the port open.
                If PicBootS.DeviceCode = 0 Then
                    If RadioButtonTCP.Checked Then
                        DisconnectDev()
                    Else
                        Status.Text = STATUS_NO_DEVICE
                        txtBox.AppendText(vbCrLf & "Unable to connect to device..." & vbCrLf)
                        SetDisplayMode(MODE_NOT_CONNECTED)
                    End If
                    Exit Sub
                Else
                    If RadioButtonTCP.Checked Then
                        TimeOut = PicBootS.CommTimeOut

                    Else
                        oCP.ReadTO(PicBootS.CommTimeOut)
                    End If

                    PicBootS.DeviceName = GETINISetting("DEVICELIST", PicBootS.DeviceCode)

                    ' An unknown code falls back to DEVICELIST key 0; a known code also selects
                    ' that entry in the combo box.
                    If PicBootS.DeviceName = "" Then
                        'Take the auto detect one (default device)
                        PicBootS.DeviceName = GETINISetting("DEVICELIST", 0)
                    Else
                        Cm_DevList.SelectedItem = PicBootS.DeviceName
                    End If

                End If
            End If
            If cbxLog.Checked Then txtBox.AppendText(vbCrLf & "Read Version: ")
            FWversion.Text = ReadVersion()

            If IsNothing(FWversion.Text) Then
                Status.Text = STATUS_NO_VERSION_INFO
                txtBox.AppendText("No firmware version available..." & vbCrLf)
            End If

            ' Each range uses the "0" prefix, so a key missing from the device section gives 0; in
            ' RX mode no ID is read, so DeviceName keeps its previous value.
            PicBootS.ProgMemAddrL = HEXstr2Int("0" & GETINISetting(PicBootS.DeviceName, "pmrangelow"))
            PicBootS.ProgMemAddrH = HEXstr2Int("0" & GETINISetting(PicBootS.DeviceName, "pmrangehigh"))
            PicBootS.EEDataAddrL = HEXstr2Int("0" & GETINISetting(PicBootS.DeviceName, "eerangelow"))
            PicBootS.EEDataAddrH = HEXstr2Int("0" & GETINISetting(PicBootS.DeviceName, "eerangehigh"))
            PicBootS.ConfigAddrL = HEXstr2Int("0" & GETINISetting(PicBootS.DeviceName, "cfgrangelow"))
            PicBootS.ConfigAddrH = HEXstr2Int("0" & GETINISetting(PicBootS.DeviceName, "cfgrangehigh"))

            ' These two override the [PIC24FBOOT] values only when the device section has its own
            ' entry.
            If Not (GETINISetting(PicBootS.DeviceName, "userresetvector") = "") Then
                PicBootS.UserResetVector = HEXstr2Int("0" & GETINISetting(PicBootS.DeviceName, "userresetvector"))
            End If
            If Not (GETINISetting(PicBootS.DeviceName, "bootdelay") = "") Then
                PicBootS.BootDelayAddr = HEXstr2Int("0" & GETINISetting(PicBootS.DeviceName, "bootdelay"))
            End If

            ' Val returns 0 for a missing key, so absent sizes and types become 0, and type 0
            ' matches the unknown device type.
            PicBootS.DevBytesPerAddr = CByte(Val(GETINISetting(PicBootS.DeviceName, "bytesperaddr")))
            PicBootS.MaxPacketSize = CShort(Val(GETINISetting(PicBootS.DeviceName, "maxpacketsize")))
            PicBootS.DeviceErsBlock = CShort(Val(GETINISetting(PicBootS.DeviceName, "eraseblock")))
            PicBootS.DeviceRdBlock = CShort(Val(GETINISetting(PicBootS.DeviceName, "readblock")))
            PicBootS.DeviceWrtBlock = CShort(Val(GETINISetting(PicBootS.DeviceName, "writeblock")))
            PicBootS.DeviceType = CByte(Val(GETINISetting(PicBootS.DeviceName, "devicetype")))

            If Not (PicBootS.AESEnable) Then

                ' read bootloader reset vector
                pkt(0) = 1
                pkt(1) = 2
                pkt(2) = 0
                pkt(3) = 0
                pkt(4) = 0
                If cbxLog.Checked Then txtBox.AppendText(vbCrLf & "Read bootloader reset vector: ")
                shortStatus = SendGetPacket(pkt, 5, 21, 5)
                If shortStatus < 0 Then
                    Status.Text = "Reset Vector not read"
                    txtBox.AppendText("Reset Vector not read" & vbCrLf)
                Else
                    PicBootS.ResetVector = ""
                    ' Reply bytes 5 to 12 are passed to Dec2Hex with width 2, and each result is
                    ' followed by a space.
                    For idx = 0 To 7
                        PicBootS.ResetVector = PicBootS.ResetVector & Dec2Hex(pkt(idx + 5), 2) & " "
                    Next
                End If
            End If

            ' Reached whenever no step threw, so a failed version or reset vector read still
            ' counts as connected.
            boolConnected = True
            Status.Text = STATUS_FOUND_DEVICE
            txtBox.AppendText(vbCrLf & "Device found..." & vbCrLf)

            Call SetDisplayMode(MODE_CONNECTED_IDLE)
            Exit Sub
        Catch ex As Exception
            boolConnected = False
            Status.Text = "ConnectToPIC error:  " & ex.Message
            txtBox.AppendText(vbCrLf & "ConnectToPIC error:  " & ex.Message & vbCrLf)
        End Try
    End Sub

    ''' <summary>
    ''' Closes the transport chosen by the radio buttons, clears the firmware version text and
    ''' returns the form to the not-connected display. Before that, it resets AbortFlag and
    ''' processes pending UI messages.
    ''' </summary>
    Private Sub DisconnectDev()
        AbortFlag = 0
        Application.DoEvents()
        If RadioButtonTCP.Checked Then
            client.Close()
        Else
            If oCP.IsOpen Then
                oCP.Close()
            End If
        End If
        boolConnected = False
        Status.Text = STATUS_NOT_CON
        txtBox.AppendText("Not connected..." & vbCrLf)
        ' A single space makes the three-character version check in ButtonOpenHexFile match none
        ' of the listed versions.
        FWversion.Text = " "
        Call SetDisplayMode(MODE_NOT_CONNECTED)
        Exit Sub

    End Sub

    Private Sub btnClear_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClear.Click
        txtBox.Clear()
    End Sub

    ''' <summary>
    ''' Parses an upper-case hexadecimal string from its last character backwards, adding each digit
    ''' shifted left by four bits per position. For example, "01A" gives 10 at position 0 and 1
    ''' &lt;&lt; 4 = 16 at position 1, a total of 26. Any other character, including lower-case a to
    ''' f, resets the result to 0 and stops; an empty string also gives 0.
    ''' </summary>
    Function HEXstr2Int(ByVal StrVal As String) As UInt32
        Dim myChar As Char
        Dim myValue As Integer
        Dim position As Integer

        StrVal = Trim(StrVal)
        For position = 0 To StrVal.Length - 1
            myChar = CChar(Mid(StrVal, StrVal.Length - position, 1))
            If IsNumeric(myChar) Then
                HEXstr2Int += Val(myChar) << (4 * position)
            Else
                ' AscW minus 55 maps A to F (65 to 70) onto 10 to 15; every other character falls
                ' outside that range.
                myValue = AscW(myChar) - 55
                If (myValue > 9) And (myValue < 16) Then
                    HEXstr2Int += myValue << (4 * position)
                Else
                    HEXstr2Int = 0
                    Exit For 'Not a HEX string
                End If
            End If
        Next
    End Function

    ''' <summary>
    ''' Typing an IP address selects the TCP transport, unless a device is connected: its link keeps
    ''' its transport until it is disconnected.
    ''' </summary>
    Private Sub IPnumber_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles IPnumber.TextChanged
        If RadioButtonTCP.Checked = False And boolConnected = False Then RadioButtonTCP.Checked = True
    End Sub

End Class
