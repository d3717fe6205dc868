Imports System.IO
Imports System.IO.Ports
Imports System.Text
Imports System.Threading

''' <summary>
''' Stand-in for System.IO.Ports.SerialPort, compiled into the program only when it is not built on
''' Windows (see the .vbproj). Mono's SerialPort cannot open a pty (it sets DTR and RTS through
''' modem-line ioctls) and never raises DataReceived, so this one reads and writes the port's device
''' file as a stream and raises DataReceived from a reader thread whenever bytes arrive. Only the
''' members that GcodeStreamer uses are here.
''' </summary>
Public Class SerialPort
    Public Event DataReceived As SerialDataReceivedEventHandler

    Public Property PortName As String
    Public Property BaudRate As Integer
    Public Property DtrEnable As Boolean
    Public Property RtsEnable As Boolean

    Private port As FileStream
    ' Bytes read and not yet taken by ReadExisting.
    Private received As New StringBuilder()

    Public Shared Function GetPortNames() As String()
        Return System.IO.Ports.SerialPort.GetPortNames()
    End Function

    Public ReadOnly Property IsOpen As Boolean
        Get
            Return port IsNot Nothing
        End Get
    End Property

    Public Sub Open()
        ' A buffer size of 1 makes every write go out at once.
        port = New FileStream(PortName, FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite, 1)
        Dim reader As New Thread(AddressOf ReadLoop) With {.IsBackground = True}
        reader.Start(port)
    End Sub

    Public Sub Close()
        Dim p = port
        port = Nothing
        If p IsNot Nothing Then p.Close()
    End Sub

    Private Sub ReadLoop(state As Object)
        Dim stream = DirectCast(state, FileStream)
        Dim buffer(255) As Byte
        Try
            Do
                Dim count = stream.Read(buffer, 0, buffer.Length)
                ' After Close the next read fails and ends the loop.
                If count <= 0 OrElse Not IsOpen Then Exit Do
                SyncLock received
                    received.Append(Encoding.ASCII.GetString(buffer, 0, count))
                End SyncLock
                ' The event's arguments have no public constructor; GcodeStreamer does not read them.
                RaiseEvent DataReceived(Me, Nothing)
            Loop
        Catch ex As IOException
        Catch ex As ObjectDisposedException
        End Try
    End Sub

    Public Function ReadExisting() As String
        SyncLock received
            Dim text = received.ToString()
            received.Clear()
            Return text
        End SyncLock
    End Function

    Public Sub Write(text As String)
        Dim bytes = Encoding.ASCII.GetBytes(text)
        Write(bytes, 0, bytes.Length)
    End Sub

    Public Sub Write(buffer As Byte(), offset As Integer, count As Integer)
        port.Write(buffer, offset, count)
        port.Flush()
    End Sub

    Public Sub DiscardInBuffer()
        SyncLock received
            received.Clear()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Writes leave at once, so nothing waits to be discarded.
    ''' </summary>
    Public Sub DiscardOutBuffer()
    End Sub
End Class
