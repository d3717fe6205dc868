Imports System.Text

''' <summary>
''' A socat pty pair: the form connects to Port, and the test plays the controller on the other end.
''' </summary>
Public Class Link
    Implements IDisposable

    Public ReadOnly Port As String
    Private ReadOnly socat As Process
    Private ReadOnly peer As FileStream
    ' What the form wrote and the test has not taken yet.
    Private ReadOnly received As New StringBuilder()

    Public Sub New(Optional portName As String = Nothing)
        Dim name = IO.Path.Combine(IO.Path.GetTempPath(), "hotwire-" & Guid.NewGuid().ToString("N"))
        Port = If(portName, name)
        socat = Process.Start("socat", $"pty,raw,echo=0,link={Port} pty,raw,echo=0,link={name}-peer")
        Dim deadline = Date.Now.AddSeconds(5)
        Do Until File.Exists(Port) AndAlso File.Exists(name & "-peer")
            If Date.Now > deadline Then Throw New TimeoutException("socat made no pty pair")
            Thread.Sleep(20)
        Loop
        peer = New FileStream(name & "-peer", FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite, 1)
        Dim reader As New Thread(AddressOf ReadLoop) With {.IsBackground = True}
        reader.Start()
    End Sub

    Private Sub ReadLoop()
        Dim buffer(255) As Byte
        Try
            Do
                Dim count = peer.Read(buffer, 0, buffer.Length)
                If count <= 0 Then Exit Do
                SyncLock received
                    received.Append(Encoding.ASCII.GetString(buffer, 0, count))
                End SyncLock
            Loop
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is ObjectDisposedException
        End Try
    End Sub

    ''' <summary>
    ''' Asserts that the form's next write, "?" polls aside, is text, waiting up to 12 s for it.
    ''' </summary>
    Public Sub Expect(text As String)
        Dim deadline = Date.Now.AddSeconds(12)
        Do
            SyncLock received
                Dim skip = 0
                While text <> "?" AndAlso skip < received.Length AndAlso received(skip) = "?"c
                    skip += 1
                End While
                If received.Length - skip >= text.Length OrElse Date.Now > deadline Then
                    Dim seen = received.ToString(skip, Math.Min(text.Length, received.Length - skip))
                    received.Remove(0, skip + seen.Length)
                    Assert.Equal(text, seen)
                    Return
                End If
            End SyncLock
            Thread.Sleep(20)
        Loop
    End Sub

    ''' <summary>
    ''' Takes what the form writes within 300 ms, "?" polls left out.
    ''' </summary>
    Public Function Rest() As String
        Thread.Sleep(300)
        SyncLock received
            Dim text = received.ToString().Replace("?", "")
            received.Clear()
            Return text
        End SyncLock
    End Function

    Public Sub Send(text As String)
        Dim bytes = Encoding.ASCII.GetBytes(text)
        peer.Write(bytes, 0, bytes.Length)
        peer.Flush()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' SIGTERM, not Kill: socat removes its links only when it exits on its own.
        Process.Start("kill", socat.Id.ToString()).WaitForExit()
        socat.WaitForExit()
        peer.Dispose()
    End Sub
End Class
