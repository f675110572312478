''' <summary>
''' The serial port link to the bootloader, on System.IO.Ports.SerialPort. ReadByte returns 0-255,
''' -2 on a timeout and -1 on any other failure, as Form1.ReadByteTCP does.
''' </summary>
Public Class clsRS232
    Private m_Port As New SerialPort

    ''' <summary>
    ''' An open port keeps its name; only the baudrate and read timeout (ms) are set then.
    ''' </summary>
    Public Function Init(ByVal PortName As String, ByVal BaudRate As Integer, ByVal TimeOut As Integer) As Boolean
        Try
            If Not m_Port.IsOpen Then m_Port.PortName = PortName
            m_Port.BaudRate = BaudRate
            m_Port.ReadTimeout = TimeOut
            Return True
        Catch
            Return False
        End Try
    End Function

    Public Function Open() As Boolean
        Try
            m_Port.Open()
            Return True
        Catch
            Return False
        End Try
    End Function

    Public Sub Close()
        m_Port.Close()
    End Sub

    Public ReadOnly Property IsOpen() As Boolean
        Get
            Return m_Port.IsOpen
        End Get
    End Property

    Public Sub DiscardInBuffer()
        m_Port.DiscardInBuffer()
    End Sub

    Public Sub ReadTO(ByVal TimeOut As Integer)
        m_Port.ReadTimeout = TimeOut
    End Sub

    Public Function ReadByte() As Integer
        Try
            Return m_Port.ReadByte()
        Catch ex As TimeoutException
            Return -2
        Catch
            Return -1
        End Try
    End Function

    Public Sub Write(ByVal Buffer() As Byte, ByVal Count As Integer)
        m_Port.Write(Buffer, 0, Count)
    End Sub
End Class
