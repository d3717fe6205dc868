''' <summary>
''' The jobs that talk to the controller, with the test playing the controller's side of the link.
''' </summary>
Public Class ControllerTests
    Implements IDisposable

    ' Eleven lines to send, one more than Run's first batch.
    Private ReadOnly Job As String = "(WIRE LENGTH: 800)" & vbLf & "G21 G90" & vbLf & "M3 S200" & vbLf &
        "G1 X1,5 Y1 F120.5" & vbLf & "G0 X0" & vbLf & String.Concat(Enumerable.Repeat("G1 X2" & vbLf, 6)) & "M5"

    Private link As Link
    Private form As GcodeStreamer

    ''' <summary>
    ''' Opens a form and connects it through Connect to a new link, past its wait and the line it
    ''' then sends.
    ''' </summary>
    Private Sub Connect()
        link = New Link()
        form = NewForm()
        OnUi(Sub()
                 form.cbPorts.Items.Add(link.Port)
                 form.cbPorts.SelectedIndex = 0
                 form.btConnect.PerformClick()
             End Sub)
        link.Expect(vbLf & "G91 G21 G94" & vbLf)
    End Sub

    ''' <summary>
    ''' Loads the job, runs it and takes the ten lines that Run writes at once, each once, with the
    ''' job's feed rate in its cutting moves. M3 S200 copies 200 into the power field, which writes it
    ''' while the heater is on.
    ''' </summary>
    Private Sub Run()
        OpenFile(form, Job)
        OnUi(AddressOf form.btRun.PerformClick)
        link.Expect("G21 G90" & vbLf & "S200" & vbLf & "M3 S200" & vbLf & "G1 X1.5 Y1 F120.5" & vbLf & "G0 X0" & vbLf &
                    String.Concat(Enumerable.Repeat("G1 X2 F120.5" & vbLf, 6)))
        Assert.Equal("", link.Rest())
    End Sub

    ''' <summary>
    ''' Closes the form before its link goes, so that its polls never meet a closed port.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If form IsNot Nothing Then OnUi(AddressOf form.Close)
        link?.Dispose()
    End Sub

    <Fact>
    Public Sub ScanListsThePort()
        link = New Link("/dev/ttyUSB37")
        form = NewForm()
        OnUi(AddressOf form.btScan.PerformClick)
        Assert.Contains("/dev/ttyUSB37", OnUi(Function() form.cbPorts.Items.Cast(Of String)().ToList()))
    End Sub

    <Fact>
    Public Sub ConnectWaitsThenSetsTheModesAndPollsAndDisconnectCloses()
        Dim started = Date.Now
        Connect()
        Assert.InRange((Date.Now - started).TotalSeconds, 7.9, 20)
        link.Expect("?")
        link.Expect("?")

        OnUi(AddressOf form.btConnect.PerformClick)
        Assert.Equal("Connect", OnUi(Function() form.btConnect.Text))
        Assert.True(OnUi(Function() form.cbPorts.Enabled))
        Assert.Equal("", link.Rest())
    End Sub

    <Fact>
    Public Sub AStatusReportFillsTheDro()
        Connect()
        Dim dro = Function() OnUi(Function() String.Join(" ", form.txtDroX.Text, form.txtDroY.Text, form.txtDroA.Text, form.txtDroZ.Text))

        ' MPos less WCO, with the report cut in two chunks.
        link.Send("<Idle|MPos:10.000,20.000,30.000,40.000|FS:0,0|WC")
        Thread.Sleep(200)
        link.Send("O:1.000,2.000,3.000,4.000>" & vbCrLf)
        WaitFor(Function() form.txtDroX.Text = "X = 9.00")
        Assert.Equal("X = 9.00 Y = 18.00 A = 36.00 Z = 27.00", dro())

        ' Without WCO the last offset stays; WPos is shown as it is.
        link.Send("<Idle|MPos:5.000,5.000,5.000,5.000|FS:0,0>" & vbCrLf)
        WaitFor(Function() form.txtDroX.Text = "X = 4.00")
        Assert.Equal("X = 4.00 Y = 3.00 A = 1.00 Z = 2.00", dro())
        link.Send("<Idle|WPos:1.500,2.500,3.500,4.500|FS:0,0>" & vbCrLf)
        WaitFor(Function() form.txtDroX.Text = "X = 1.50")
        Assert.Equal("X = 1.50 Y = 2.50 A = 4.50 Z = 3.50", dro())
    End Sub

    <Fact>
    Public Sub SendWritesTheTypedLineWithDotsAndNothingWhenEmpty()
        Connect()
        OnUi(Sub()
                 form.txtCommand.Text = "G1 X1,5"
                 form.btSend.PerformClick()
             End Sub)
        link.Expect("G1 X1.5" & vbLf)
        Assert.Equal("", OnUi(Function() form.txtCommand.Text))

        OnUi(AddressOf form.btSend.PerformClick)
        Assert.Equal("", link.Rest())
    End Sub

    <Fact>
    Public Sub RunStreamsOneLinePerOkWithTheFeedRateAndMarksTheHeaterOn()
        Connect()
        ' Under a culture with a decimal point, unlike the program's own; the calls to the form's
        ' thread take the test thread's culture with them.
        Dim culture = Thread.CurrentThread.CurrentCulture
        Thread.CurrentThread.CurrentCulture = Globalization.CultureInfo.GetCultureInfo("en-US")
        Try
            Run()
        Finally
            Thread.CurrentThread.CurrentCulture = culture
        End Try
        Assert.Equal("STOP HEATER 200", OnUi(Function() form.btHotWire.Text & " " & form.txtHotWire.Text))

        link.Send("ok" & vbCrLf)
        link.Expect("M5" & vbLf)
        link.Send("ok" & vbCrLf)
        Assert.Equal("", link.Rest())
    End Sub

    <Fact>
    Public Sub AShortPressOnPauseStopHoldsTheJobAndTheNextResumesIt()
        Connect()
        Run()

        Click(form.btStop)
        link.Expect("!")
        Assert.Equal("Resume", OnUi(Function() form.btStop.Text))
        link.Send("ok" & vbCrLf)
        Assert.Equal("", link.Rest())

        ' The resume goes on with the line after the last one sent.
        Click(form.btStop)
        link.Expect("~")
        link.Expect("M5" & vbLf)
        Assert.Equal("Pause/Stop", OnUi(Function() form.btStop.Text))
    End Sub

    <Fact>
    Public Sub ALongPressOnPauseStopResetsAndCutsTheHeaterAndTheNextShortPressClearsTheAlarm()
        Connect()
        Click(form.btStop, 600)
        link.Expect(ChrW(24))
        link.Expect("M5" & vbLf)

        Click(form.btStop)
        link.Expect("$X" & vbLf)
    End Sub

    <Fact>
    Public Sub JogsWriteRelativeMoves()
        Connect()
        Click(form.btXplus)
        link.Expect("$J=G91 G21 X10.000 F100" & vbLf)

        OnUi(Sub() form.txtVerticalAngle.Text = "10")
        Click(form.btYZplus)
        link.Expect("$J=G91 G21 Y10.000 Z10.000 X1.763 A1.763 F100" & vbLf)

        ' Held past 600 ms, a jog runs on until released, which halts it.
        Click(form.btAminus, 900)
        link.Expect("$J=G91 G21 A-500.000 F100" & vbLf)
        link.Expect("!")
    End Sub

    <Fact>
    Public Sub ZeroResetsAndMakesThePositionZero()
        Connect()
        OnUi(AddressOf form.tmrStatus.Stop)
        link.Rest()

        OnUi(AddressOf form.btSetZero.PerformClick)
        link.Expect(ChrW(24) & "G10 L20 P1 X0 Y0 Z0 A0" & vbLf & "?")
    End Sub

    <Fact>
    Public Sub GoToZeroMovesToTheWorkZeroThenBackToRelative()
        Connect()
        OnUi(AddressOf form.btGotoZero.PerformClick)
        link.Expect("G90 G1 X0 Y0 Z0 A0 F100" & vbLf)
        link.Expect("G91" & vbLf)
    End Sub

    <Fact>
    Public Sub TheHeaterButtonSwitchesAtTheClampedPower()
        Connect()
        OnUi(AddressOf form.btHotWire.PerformClick)
        link.Expect("M3 S140" & vbLf)
        OnUi(Sub() form.txtHotWire.Text = "1500")
        link.Expect("S1000" & vbLf)

        OnUi(AddressOf form.btHotWire.PerformClick)
        link.Expect("M5" & vbLf)
        OnUi(Sub() form.txtHotWire.Text = "1500")
        Assert.Equal("", link.Rest())
        OnUi(AddressOf form.btHotWire.PerformClick)
        link.Expect("M3 S1000" & vbLf)
    End Sub
End Class
