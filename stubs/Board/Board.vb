' Stand-in for a PIC24 board and its serial bootloader, a device these machines lack. It listens on
' 127.0.0.1, takes one connection after another and keeps its memory for its whole life; it prints
' one line per command it handles.
'
'   mono Board.exe [port 10001] [device code 1095] [firmware version 1.2] [program memory size AC00]
'
' The program memory size is in device addresses, in hex.
' Frame: STX (55) STX payload checksum ETX (04). STX, ETX and DLE (05) inside payload and checksum
' are sent as DLE followed by the byte. The checksum is the two's complement of the low byte of the
' payload's sum; a frame with a bad checksum gets no reply.
' Payload: [command][count][addrL][addrH][addrU][data...]. The reply echoes the request's header
' (its first 5 bytes at most), followed by the data for a read.
' Units: addresses are device addresses. Count is in units of 4 data bytes, that is 2 device
' addresses: one instruction of program memory (3 bytes and a phantom 00), or one Data EE word
' (low byte, high byte, 00, 00). Erase counts erase blocks of 1024 device addresses.
' Data EE is 256 words at device addresses 7FFE00 to 7FFFFF. The device ID is the instruction at
' FF0000: code low byte, code high byte, 00, 00.
' Commands: 0 read version (reply data: major, minor), 1 read flash, 2 write flash, 3 erase flash,
' 4 read EE data, 5 write EE data, 7 run mode (leaves boot mode for the user code at the address and
' closes the link), 8 verify ok. Program memory past its size is not stored and reads as 00.
Module Board
    Const STX As Byte = &H55
    Const ETX As Byte = &H4
    Const DLE As Byte = &H5
    Const EE_START As Integer = &H7FFE00
    Const ERASE_BLOCK As Integer = 1024

    Dim Flash() As Byte
    Dim EEData(1023) As Byte

    Sub Main(ByVal args() As String)
        Dim port As Integer = If(args.Length > 0, CInt(args(0)), 10001)
        Dim deviceCode As Integer = If(args.Length > 1, CInt(args(1)), 1095)
        Dim version() As String = If(args.Length > 2, args(2), "1.2").Split("."c)
        Dim memSize As Integer = If(args.Length > 3, CInt("&H" & args(3)), &HAC00)
        Dim listener As New TcpListener(IPAddress.Loopback, port)

        ReDim Flash(memSize * 2 - 1)
        Fill(Flash, 0, Flash.Length, {&HFF, &HFF, &HFF, 0})
        Fill(EEData, 0, EEData.Length, {&HFF, &HFF, 0, 0})
        listener.Start()
        Console.WriteLine("Board " & deviceCode & ", firmware " & Join(version, ".") & ", " & Hex(memSize) & " addresses, on port " & port)
        Do
            Using client = listener.AcceptTcpClient()
                Console.WriteLine("connected")
                Serve(client.GetStream(), deviceCode, version)
                Console.WriteLine("disconnected")
            End Using
        Loop
    End Sub

    Sub Serve(ByVal link As NetworkStream, ByVal deviceCode As Integer, ByVal version() As String)
        Dim request As New List(Of Byte)
        Dim reply As New List(Of Byte)
        Dim count, addr As Integer

        Do While ReadFrame(link, request)
            Dim field = Function(i As Integer) If(i < request.Count, CInt(request(i)), 0)
            Dim data = request.Skip(5).ToArray()
            count = field(1)
            addr = field(2) Or (field(3) << 8) Or (field(4) << 16)
            reply.Clear()
            reply.AddRange(request.Take(5))
            Select Case request(0)
                Case 0
                    Console.WriteLine("read version")
                    reply.AddRange({CByte(version(0)), CByte(version(1))})
                Case 1
                    Console.WriteLine("read flash " & Hex(addr) & ", " & count & " instructions")
                    If addr = &HFF0000 Then
                        reply.AddRange({CByte(deviceCode And &HFF), CByte(deviceCode >> 8), 0, 0})
                    Else
                        reply.AddRange(Read(Flash, addr * 2, count * 4))
                    End If
                Case 2
                    Console.WriteLine("write flash " & Hex(addr) & ", " & count & " instructions")
                    Store(Flash, addr * 2, data)
                Case 3
                    Console.WriteLine("erase flash " & Hex(addr) & ", " & count & " blocks")
                    Fill(Flash, addr * 2, count * ERASE_BLOCK * 2, {&HFF, &HFF, &HFF, 0})
                Case 4
                    Console.WriteLine("read EE data " & Hex(addr) & ", " & count & " words")
                    reply.AddRange(Read(EEData, (addr - EE_START) * 2, count * 4))
                Case 5
                    Console.WriteLine("write EE data " & Hex(addr) & ", " & count & " words")
                    Store(EEData, (addr - EE_START) * 2, data)
                Case 7
                    Console.WriteLine("run mode at " & Hex(addr))
                Case 8
                    Console.WriteLine("verify ok")
                Case Else
                    Console.WriteLine("unknown command " & request(0))
                    Continue Do
            End Select
            SendFrame(link, reply)
            If request(0) = 7 Then Exit Sub
        Loop
    End Sub

    ''' <summary>
    ''' Reads the next frame with a good checksum into payload; False when the link closes.
    ''' </summary>
    Function ReadFrame(ByVal link As NetworkStream, ByVal payload As List(Of Byte)) As Boolean
        Dim value As Integer
        Do
            payload.Clear()
            Do
                value = link.ReadByte()
                If value < 0 Then Return False
            Loop Until value = STX
            Do
                value = link.ReadByte()
                ' An escaped byte gets bit 8, so it is never taken for STX or ETX.
                If value = DLE Then value = link.ReadByte() Or &H100
                If value < 0 Then Return False
                If value = STX Then payload.Clear()
                If value <> STX And value <> ETX Then payload.Add(value And &HFF)
            Loop Until value = ETX
            If payload.Count > 1 AndAlso (payload.Sum(Function(b) CInt(b)) And &HFF) = 0 Then
                payload.RemoveAt(payload.Count - 1)
                Return True
            End If
            Console.WriteLine("bad checksum, no reply")
        Loop
    End Function

    Sub SendFrame(ByVal link As NetworkStream, ByVal payload As List(Of Byte))
        Dim frame As New List(Of Byte) From {STX, STX}
        payload.Add(CByte((256 - (payload.Sum(Function(b) CInt(b)) And &HFF)) And &HFF))
        For Each value In payload
            If value = STX Or value = ETX Or value = DLE Then frame.Add(DLE)
            frame.Add(value)
        Next
        frame.Add(ETX)
        link.Write(frame.ToArray(), 0, frame.Count)
    End Sub

    Function Read(ByVal memory() As Byte, ByVal offset As Integer, ByVal length As Integer) As Byte()
        Return Enumerable.Range(offset, length).Select(Function(i) If(i >= 0 And i < memory.Length, memory(i), CByte(0))).ToArray()
    End Function

    Sub Store(ByVal memory() As Byte, ByVal offset As Integer, ByVal data() As Byte)
        For i = 0 To data.Length - 1
            If offset + i >= 0 And offset + i < memory.Length Then memory(offset + i) = data(i)
        Next
    End Sub

    Sub Fill(ByVal memory() As Byte, ByVal offset As Integer, ByVal length As Integer, ByVal pattern() As Byte)
        For i = Math.Max(offset, 0) To Math.Min(offset + length, memory.Length) - 1
            memory(i) = pattern(i Mod 4)
        Next
    End Sub
End Module
