''' <summary>
''' The stand-in board (stubs/Board) in a process of its own, on a free port; Dispose ends it.
''' </summary>
Public Class StandInBoard
    Implements IDisposable

    Public ReadOnly Port As Integer
    Private ReadOnly Board As Process
    Private ReadOnly Output As New List(Of String)

    Public Sub New(ByVal deviceCode As Integer, ByVal version As String, ByVal memorySize As String)
        Port = FreePort()
        Board = New Process With {.StartInfo = New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Board.exe") & """ " & Port & " " & deviceCode & " " & version & " " & memorySize) With {.UseShellExecute = False, .RedirectStandardOutput = True}}
        AddHandler Board.OutputDataReceived, Sub(sender, e)
                                                 SyncLock Output
                                                     Output.Add(e.Data)
                                                 End SyncLock
                                             End Sub
        Board.Start()
        Board.BeginOutputReadLine()
        WaitUntil(Function(line) line.StartsWith("Board "))
    End Sub

    ''' <summary>
    ''' A port on this machine that nothing listens on.
    ''' </summary>
    Public Shared Function FreePort() As Integer
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        FreePort = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
    End Function

    ''' <summary>
    ''' Waits up to 10 s for the board to print the line text; False when it did not. The board
    ''' prints before it replies, so a line can still be on its way when the program has its reply.
    ''' </summary>
    Public Function WaitFor(ByVal text As String) As Boolean
        Return WaitUntil(Function(line) line = text)
    End Function

    Private Function WaitUntil(ByVal found As Func(Of String, Boolean)) As Boolean
        Dim dead = Now.AddSeconds(10)
        Do
            SyncLock Output
                If Output.Any(Function(line) line IsNot Nothing AndAlso found(line)) Then Return True
            End SyncLock
            Thread.Sleep(50)
        Loop Until Now > dead
        Return False
    End Function

    Public Function Printed(ByVal text As String) As Boolean
        SyncLock Output
            Return Output.Contains(text)
        End SyncLock
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Ui.CloseMainForms()
        Board.Kill()
        Board.Dispose()
    End Sub
End Class
