''' <summary>
''' The host side of the PIC24 serial bootloader protocol, over Form1.oCP or, when RadioButtonTCP is
''' checked, over Form1.stream and Form1.ReadByteTCP.
''' Frame: STX STX payload checksum ETX; inside payload and checksum an STX, ETX or DLE byte is sent
''' as DLE followed by the byte. The checksum is the two's complement of the low byte of the
''' payload's sum. Payload: [command][count][addrL][addrH][addrU][data...], addresses are device
''' addresses (data-file address / DevBytesPerAddr) and count is in units of 4 data bytes (one
''' instruction, or one Data EE word with its two padding bytes). A reply echoes the request's
''' header, followed by the data for a read.
''' Commands: 0 read version, 1 read flash, 2 write flash, 3 erase flash (count erase blocks),
''' 4 read EE data, 5 write EE data, 7 run mode (address = user reset vector), 8 verify ok.
''' </summary>
Module PicComms

    Public Structure PIC24BOOT
        Dim ProgMemFile As String
        Dim EEDataFile As String
        Dim ConfigFile As String
        Dim ErrorLogFile As String
        Dim EditorFile As String
        Dim InFileName As String
        Dim CommPort As String
        Dim BaudRate As Integer
        Dim CommTimeOut As Integer
        Dim DebugLevel As Short
        Dim DeviceMode As Short
        Dim MaxRetry As Short
        Dim AESEnable As Boolean
        Dim UserResetVector As Integer
        Dim BootDelayAddr As Integer
        Dim BootLoadAddrH As Integer
        Dim BootLoadAddrL As Integer
        Dim ProgMemAddrH As Integer
        Dim ProgMemAddrL As Integer
        Dim EEDataAddrH As Integer
        Dim EEDataAddrL As Integer
        Dim ConfigAddrH As Integer
        Dim ConfigAddrL As Integer
        Dim DeviceCode As Integer
        Dim DeviceName As String
        Dim DeviceType As Byte
        Dim DevBytesPerAddr As Byte
        Dim MaxPacketSize As Short
        Dim DeviceErsBlock As Short
        Dim DeviceRdBlock As Short
        Dim DeviceWrtBlock As Short
        Dim ResetVector As String
    End Structure

    Public PicBootS As PIC24BOOT
    ''' <summary>
    ''' Set to 1 when an erase or write starts; 0 (ButtonAbort_Click, DisconnectDev) stops it.
    ''' </summary>
    Public AbortFlag As Short

    Private Const STX As Byte = &H55
    Private Const ETX As Byte = &H4
    Private Const DLE As Byte = &H5

    Public Function Dec2Hex(ByVal Value As Long, ByVal Digits As Integer) As String
        Return Hex(Value).PadLeft(Digits, "0"c)
    End Function

    ''' <summary>
    ''' Sends pkt(0 .. SendLen - 1) as one frame and waits for the reply frame, Retries times at
    ''' most. The reply's payload is put back into pkt from index 0 (RecvMax bytes at most) and its
    ''' length returned; -1 when no valid reply came.
    ''' </summary>
    Public Function SendGetPacket(ByRef pkt() As Byte, ByVal SendLen As Integer, ByVal RecvMax As Integer, ByVal Retries As Integer) As Short
        Dim frame As New List(Of Byte)
        Dim reply As New List(Of Byte)
        Dim idx, checksum, tries As Integer
        Dim dataByte As Byte

        checksum = 0
        For idx = 0 To SendLen - 1
            checksum += pkt(idx)
        Next
        frame.Add(STX)
        frame.Add(STX)
        For idx = 0 To SendLen
            If idx < SendLen Then dataByte = pkt(idx) Else dataByte = (256 - (checksum And &HFF)) And &HFF
            If dataByte = STX Or dataByte = ETX Or dataByte = DLE Then frame.Add(DLE)
            frame.Add(dataByte)
        Next
        frame.Add(ETX)

        Do
            tries += 1
            If Form1.RadioButtonTCP.Checked Then
                Form1.stream.Write(frame.ToArray, 0, frame.Count)
            Else
                Form1.oCP.Write(frame.ToArray, frame.Count)
            End If
            If GetFrame(reply) Then
                For idx = 0 To Math.Min(reply.Count, Math.Min(RecvMax, pkt.Length)) - 1
                    pkt(idx) = reply(idx)
                Next
                Return reply.Count
            End If
        Loop While tries < Retries
        Return -1
    End Function

    ''' <summary>
    ''' Reads one frame into Payload (checksum removed). False on a timeout or a bad checksum.
    ''' </summary>
    Private Function GetFrame(ByVal Payload As List(Of Byte)) As Boolean
        Dim intByte, checksum As Integer

        Payload.Clear()
        Do
            intByte = GetByte()
            If intByte < 0 Then Return False
        Loop Until intByte = STX
        Do
            intByte = GetByte()
            If intByte < 0 Then Return False
            Select Case intByte
                Case STX 'start of frame again
                    Payload.Clear()
                Case ETX
                    Exit Do
                Case DLE
                    intByte = GetByte()
                    If intByte < 0 Then Return False
                    Payload.Add(intByte)
                Case Else
                    Payload.Add(intByte)
            End Select
        Loop
        checksum = 0
        For Each intByte In Payload
            checksum += intByte
        Next
        If Payload.Count < 2 Or (checksum And &HFF) <> 0 Then Return False
        Payload.RemoveAt(Payload.Count - 1)
        Return True
    End Function

    Private Function GetByte() As Integer
        Dim intByte As Integer

        If Form1.RadioButtonTCP.Checked Then
            Return Form1.ReadByteTCP()
        End If
        intByte = Form1.oCP.ReadByte()
        If intByte >= 0 And Form1.cbxLog.Checked Then
            Form1.txtBox.AppendText(Dec2Hex(intByte, 2) & " ")
        End If
        Return intByte
    End Function

    Private Sub SetHeader(ByRef pkt() As Byte, ByVal Cmd As Byte, ByVal Count As Integer, ByVal Addr As Integer)
        pkt(0) = Cmd
        pkt(1) = Count
        pkt(2) = Addr And &HFF
        pkt(3) = (Addr >> 8) And &HFF
        pkt(4) = (Addr >> 16) And &HFF
    End Sub

    ''' <summary>
    ''' Reads the device ID word at &amp;HFF0000; 0 when the device does not answer.
    ''' </summary>
    Public Function ReadDeviceID() As Integer
        Dim pkt(0 To 8) As Byte

        SetHeader(pkt, 1, 1, &HFF0000)
        If SendGetPacket(pkt, 5, 9, PicBootS.MaxRetry) < 9 Then Return 0
        Return pkt(5) + pkt(6) * 256
    End Function

    ''' <summary>
    ''' Returns the firmware version as "FW major.minor", or Nothing when the device does not answer.
    ''' </summary>
    Public Function ReadVersion() As String
        Dim pkt(0 To 6) As Byte

        SetHeader(pkt, 0, 2, 0)
        If SendGetPacket(pkt, 5, 7, PicBootS.MaxRetry) < 7 Then Return Nothing
        Return "FW " & pkt(5) & "." & pkt(6)
    End Function

    ''' <summary>
    ''' Erases program memory from StartAddr to EndAddr (device addresses), one erase block of
    ''' DeviceErsBlock addresses a packet. Returns 1 when done, -100 on abort, -1 when the device
    ''' does not answer.
    ''' </summary>
    Public Function EraseRangeDevMem(ByVal StartAddr As Integer, ByVal EndAddr As Integer) As Short
        Dim pkt(0 To 4) As Byte
        Dim addr As Integer

        AbortFlag = 1
        For addr = StartAddr To EndAddr Step PicBootS.DeviceErsBlock
            Application.DoEvents()
            If AbortFlag = 0 Then Return -100
            SetHeader(pkt, 3, 1, addr)
            If SendGetPacket(pkt, 5, 5, PicBootS.MaxRetry) < 0 Then Return -1
        Next
        Return 1
    End Function

    ''' <summary>
    ''' Writes a data file (lines "AAAAAA b0 b1 ... ", data-file addresses) with Cmd (2 flash, 5 EE
    ''' data) and reads every packet back with Cmd - 1. A packet holds whole write blocks of
    ''' WrtBlock device addresses, as many as MaxPacketSize takes. Returns 1 when done, -100 on
    ''' abort, -101 after a read-back mismatch (listed in the error log file), -1 when the device
    ''' does not answer.
    ''' </summary>
    Public Function WriteRangeDevMem(ByVal WrtBlock As Short, ByVal BytesPerAddr As Byte, ByVal Cmd As Byte, ByVal DataFile As String) As Short
        Dim lines() As String
        Dim fields() As String = {}
        Dim data As New List(Of Byte)
        Dim errors As New List(Of String)
        Dim idx, field, lineAddr, startAddr, maxData As Integer
        Dim shortStatus As Short

        maxData = ((PicBootS.MaxPacketSize - 5) \ (WrtBlock * BytesPerAddr)) * WrtBlock * BytesPerAddr
        lines = File.ReadAllLines(My.Application.Info.DirectoryPath & "\" & DataFile)
        AbortFlag = 1
        ' One pass past the last line sends what is left.
        For idx = 0 To lines.Length
            If idx < lines.Length Then
                fields = Split(Trim(lines(idx)), " ")
                lineAddr = Form1.HEXstr2Int(fields(0))
            End If
            If data.Count > 0 AndAlso (idx = lines.Length OrElse lineAddr <> startAddr + data.Count OrElse data.Count + fields.Length - 1 > maxData) Then
                Application.DoEvents()
                If AbortFlag = 0 Then Return -100
                shortStatus = WriteVerifyPacket(Cmd, startAddr, BytesPerAddr, data.ToArray, errors)
                If shortStatus < 0 Then Return shortStatus
                data.Clear()
            End If
            If idx < lines.Length Then
                If data.Count = 0 Then startAddr = lineAddr
                For field = 1 To fields.Length - 1
                    data.Add(CByte(Form1.HEXstr2Int(fields(field))))
                Next
            End If
        Next
        If errors.Count > 0 Then
            File.WriteAllLines(My.Application.Info.DirectoryPath & "\" & PicBootS.ErrorLogFile, errors)
            Return -101
        End If
        Return 1
    End Function

    Private Function WriteVerifyPacket(ByVal Cmd As Byte, ByVal FileAddr As Integer, ByVal BytesPerAddr As Byte, ByVal Data() As Byte, ByVal Errors As List(Of String)) As Short
        Dim pkt(0 To Data.Length + 4) As Byte
        Dim idx As Integer

        SetHeader(pkt, Cmd, Data.Length \ 4, FileAddr \ BytesPerAddr)
        Data.CopyTo(pkt, 5)
        If SendGetPacket(pkt, pkt.Length, 5, PicBootS.MaxRetry) < 0 Then Return -1
        SetHeader(pkt, Cmd - 1, Data.Length \ 4, FileAddr \ BytesPerAddr)
        If SendGetPacket(pkt, 5, pkt.Length, PicBootS.MaxRetry) < pkt.Length Then Return -1
        For idx = 0 To Data.Length - 1
            If pkt(idx + 5) <> Data(idx) Then
                Errors.Add("Verify error at address " & Dec2Hex(FileAddr + idx, 6) & ": written " & Dec2Hex(Data(idx), 2) & ", read " & Dec2Hex(pkt(idx + 5), 2))
            End If
        Next
        Return 1
    End Function

    ''' <summary>
    ''' The bootloader leaves boot mode and starts the user code at the user reset vector.
    ''' </summary>
    Public Sub GotoRunMode()
        Dim pkt(0 To 4) As Byte

        SetHeader(pkt, 7, 0, PicBootS.UserResetVector)
        SendGetPacket(pkt, 5, 5, 1)
    End Sub
End Module
