Imports System.Globalization
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading

''' <summary>
''' Stand-in for the FluidNC controller of the four-axis hot-wire cutter: a device, so only what
''' the streamer sends and reads. It runs on one end of a pty pair (the path is its argument) and
''' answers each line with "ok" once taken, the real-time "?" with a status report, "!" and "~"
''' with hold and resume, and Ctrl-X with a reset. Moves run in real time at the feed rate, all
''' four axes together in a straight line, and the next line is taken once a move is done.
''' </summary>
Module Controller
    Private ReadOnly Invariant As CultureInfo = CultureInfo.InvariantCulture
    Private port As FileStream
    ' Everything below is guarded by gate; writes to the port are too.
    Private ReadOnly gate As New Object()
    Private ReadOnly waiting As New Queue(Of String)()
    ' Machine position and work offset, in the report's order X, Y, Z, A.
    Private ReadOnly position(3) As Double
    Private ReadOnly offset(3) As Double
    Private absolute As Boolean = True
    Private feed As Double = 300 ' mm/min until a line sets F
    Private moveFeed As Double
    Private moving, jogging, held, alarm As Boolean
    ' Counts resets, so that a move under way sees one and ends.
    Private resets As Integer

    Sub Main(args As String())
        port = New FileStream(args(0), FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite, 1)
        Dim runner As New Thread(AddressOf RunLines) With {.IsBackground = True}
        runner.Start()
        Dim line As New StringBuilder()
        Dim buffer(255) As Byte
        Do
            Dim count = port.Read(buffer, 0, buffer.Length)
            If count <= 0 Then Exit Do
            SyncLock gate
                For i = 0 To count - 1
                    Select Case ChrW(buffer(i))
                        Case "?"c
                            Reply(Report())
                        Case "!"c
                            ' A hold cancels a jog; any other motion waits for "~".
                            If jogging Then jogging = False Else held = True
                        Case "~"c
                            held = False
                        Case ChrW(24)
                            If moving Then alarm = True
                            moving = False
                            jogging = False
                            held = False
                            resets += 1
                            waiting.Clear()
                            line.Clear()
                        Case ChrW(10)
                            waiting.Enqueue(line.ToString().Trim().ToUpperInvariant())
                            line.Clear()
                            Monitor.PulseAll(gate)
                        Case ChrW(13)
                        Case Else
                            line.Append(ChrW(buffer(i)))
                    End Select
                Next
            End SyncLock
        Loop
    End Sub

    Private Sub Reply(text As String)
        Dim bytes = Encoding.ASCII.GetBytes(text & vbCrLf)
        port.Write(bytes, 0, bytes.Length)
        port.Flush()
    End Sub

    Private Function Report() As String
        Dim state = If(alarm, "Alarm", If(held, "Hold", If(moving, "Run", "Idle")))
        Return String.Format(Invariant, "<{0}|MPos:{1:F3},{2:F3},{3:F3},{4:F3}|FS:{5:F0},0|WCO:{6:F3},{7:F3},{8:F3},{9:F3}>",
                             state, position(0), position(1), position(2), position(3),
                             If(moving AndAlso Not held, moveFeed, 0), offset(0), offset(1), offset(2), offset(3))
    End Function

    ''' <summary>
    ''' Takes the waiting lines one at a time, answering each, and runs its move before the next.
    ''' </summary>
    Private Sub RunLines()
        Do
            Dim target As Double() = Nothing
            Dim rate As Double
            Dim isJog As Boolean
            SyncLock gate
                While waiting.Count = 0
                    Monitor.Wait(gate)
                End While
                Dim text = waiting.Dequeue()
                If text = "" Then Continue Do
                If alarm AndAlso text <> "$X" Then
                    Reply("error:9")
                    Continue Do
                End If
                Reply("ok")
                If text = "$X" Then alarm = False
                isJog = text.StartsWith("$J=")
                target = Parse(If(isJog, text.Substring(3), text), isJog, rate)
            End SyncLock
            If target IsNot Nothing Then Move(target, rate, isJog)
        Loop
    End Sub

    ''' <summary>
    ''' Applies a line's modal words and work offset, and returns the machine position that its
    ''' move ends at, or Nothing when it has no axis word. A jog's G90/G91 holds for the jog alone.
    ''' </summary>
    Private Function Parse(text As String, isJog As Boolean, ByRef rate As Double) As Double()
        Dim words = Regex.Matches(text, "([A-Z])\s*(-?[0-9]*\.?[0-9]+)")
        Dim lineAbsolute = absolute
        Dim setOffset As Boolean = False
        Dim values(3) As Double?
        rate = feed
        For Each word As Match In words
            Dim value = Double.Parse(word.Groups(2).Value, Invariant)
            Select Case word.Groups(1).Value
                Case "G"
                    If value = 90 Then lineAbsolute = True
                    If value = 91 Then lineAbsolute = False
                    If value = 10 Then setOffset = True
                Case "F"
                    rate = value
                Case "X", "Y", "Z", "A"
                    values("XYZA".IndexOf(word.Groups(1).Value)) = value
            End Select
        Next
        If Not isJog Then
            absolute = lineAbsolute
            feed = rate
        End If
        If values.All(Function(v) Not v.HasValue) Then Return Nothing
        If setOffset Then
            ' G10 L20: the current position reads as the given values from now on.
            For i = 0 To 3
                If values(i).HasValue Then offset(i) = position(i) - values(i).Value
            Next
            Return Nothing
        End If
        Dim target(3) As Double
        For i = 0 To 3
            target(i) = If(Not values(i).HasValue, position(i),
                           If(lineAbsolute, values(i).Value + offset(i), position(i) + values(i).Value))
        Next
        Return target
    End Function

    ''' <summary>
    ''' Moves in 20 ms steps while not held, until the target, a reset or a cancelled jog.
    ''' </summary>
    Private Sub Move(target As Double(), rate As Double, isJog As Boolean)
        Dim start As Double(), run As Integer
        SyncLock gate
            start = CType(position.Clone(), Double())
            run = resets
            moving = True
            jogging = isJog
            moveFeed = rate
        End SyncLock
        Dim length = Math.Sqrt(Enumerable.Range(0, 4).Sum(Function(i) (target(i) - start(i)) ^ 2))
        Dim done As Double = 0
        Do While done < length
            Thread.Sleep(20)
            SyncLock gate
                If resets <> run OrElse (isJog AndAlso Not jogging) Then Exit Do
                If Not held Then
                    done = Math.Min(length, done + rate / 60 * 0.02)
                    For i = 0 To 3
                        position(i) = start(i) + (target(i) - start(i)) * done / length
                    Next
                End If
            End SyncLock
        Loop
        SyncLock gate
            moving = False
            jogging = False
        End SyncLock
    End Sub
End Module
