''' <summary>
''' Opening a file, its preview and the tracking that turns the preview red.
''' </summary>
Public Class PreviewTests
    ''' <summary>
    ''' Header comments set the wire and wing lengths, stock size and margins; of the body, only the
    ''' two G1 lines add path steps in the asserts below.
    ''' </summary>
    Private Const Wing As String = "(WIRE LENGTH: 812.5)" & vbLf & "(WING LENGTH: 250)" & vbLf &
        "(STOCK SIZE: 200 X 40)" & vbLf & "(MARGINS: X=10 Y_BOTTOM=5)" & vbLf &
        "G90" & vbLf & "G1 X3.5 Y0 A3.5 Z0" & vbLf & "G1 X3.5 Y2 A1 Z2" & vbLf & "M30"

    Private Shared Function Path(form As GcodeStreamer) As List(Of GcodeStreamer.GCodeStep)
        ' Reads the private interpolated path on the form's thread through Member.
        Return DirectCast(Member(form, "calculatedPath"), List(Of GcodeStreamer.GCodeStep))
    End Function

    <Fact>
    Public Sub OpeningAFileReadsItsHeaderListsItsLinesAndInterpolatesThePath()
        Dim form = NewForm()
        OpenFile(form, Wing)

        Assert.Equal(812.5, Member(form, "wireLength"))
        ' The form shows the parsed 812.5 with a decimal comma.
        Assert.Equal("812,5", OnUi(Function() form.txtWireLength.Text))
        Assert.Equal("250", OnUi(Function() form.txtWingLength.Text))
        ' The stock size line gives stockW and stockH, and the margins line gives marginX and
        ' marginYBottom.
        Assert.Equal({200.0, 40.0, 10.0, 5.0}, {"stockW", "stockH", "marginX", "marginYBottom"}.Select(Function(n) CDbl(Member(form, n))))
        Assert.Equal(Wing.Split(CChar(vbLf)), OnUi(Function() form.lbxGcode.Items.Cast(Of String)().ToArray()))

        ' 3.5 mm of X/Y travel gives four steps of 0.875 mm, the 2 mm move two of 1 mm.
        Dim steps = Path(form)
        Assert.Equal({1, 1, 1, 1, 2, 2}, steps.Select(Function(s) s.CommandIndex))
        Assert.Equal({0.875, 1.75, 2.625, 3.5, 3.5, 3.5}, steps.Select(Function(s) s.RealX))
        Assert.Equal({0.0, 0.0, 0.0, 0.0, 1.0, 2.0}, steps.Select(Function(s) s.RealY))
        ' From the fourth step on: the end of the first move at A = 3.5, then the second move
        ' takes A to 1 in two steps, 2.25 and 1.
        Assert.Equal({3.5, 2.25, 1.0}, steps.Skip(3).Select(Function(s) s.RealA))
    End Sub

    <Fact>
    Public Sub OpeningWithSwapExchangesXWithAAndYWithZAndStillReadsTheHeader()
        Dim form = NewForm()
        ' The swap changes only the G1 axis letters; the header line is kept as written.
        OpenFile(form, "(STOCK SIZE: 60 X 20)" & vbLf & "G1 X10 Y20 A30 Z40", swap:=True)

        Assert.Equal({"(STOCK SIZE: 60 X 20)", "G1 A10 Z20 X30 Y40"}, OnUi(Function() form.lbxGcode.Items.Cast(Of String)().ToArray()))
        Assert.Equal({60.0, 20.0}, {"stockW", "stockH"}.Select(Function(n) CDbl(Member(form, n))))
        Dim last = Path(form).Last()
        ' The last path point lies at the swapped values: X 30, Y 40, A 10, Z 20.
        Assert.Equal({30.0, 40.0, 10.0, 20.0}, {last.RealX, last.RealY, last.RealA, last.RealZ})
    End Sub

    <Fact>
    Public Sub EditingTheLengthsRecomputesThePreviewAndAnInvalidValueIsRefused()
        Dim form = NewForm()
        OpenFile(form, Wing)
        Dim before = Path(form).Last()

        OnUi(Sub() form.txtWireLength.Text = "1000")
        Dim afterWire = Path(form).Last()
        ' A new wire length changes zOffset and, with it, the right side of the last step.
        Assert.Equal(375.0, Member(form, "zOffset"))
        Assert.NotEqual(before.Right, afterWire.Right)

        OnUi(Sub() form.txtWingLength.Text = "600,5")
        Assert.Equal(600.5, Member(form, "wingLength"))
        Assert.NotEqual(afterWire.IntRight, Path(form).Last().IntRight)

        ' A negative length marks the box MistyRose and leaves the last valid length, 1000, in
        ' place.
        OnUi(Sub() form.txtWireLength.Text = "-3")
        Assert.Equal(Color.MistyRose, OnUi(Function() form.txtWireLength.BackColor))
        Assert.Equal(1000.0, Member(form, "wireLength"))
    End Sub

    Private Shared Function HasRed(form As GcodeStreamer) As Boolean
        Return OnUi(Function()
                        ' Renders the preview box into a bitmap and returns at the first pixel
                        ' whose red is above 200 with green and blue below 60.
                        Using picture As New Bitmap(form.pic3d.Width, form.pic3d.Height)
                            form.pic3d.DrawToBitmap(picture, New Rectangle(Point.Empty, picture.Size))
                            For x = 0 To picture.Width - 1
                                For y = 0 To picture.Height - 1
                                    Dim c = picture.GetPixel(x, y)
                                    If c.R > 200 AndAlso c.G < 60 AndAlso c.B < 60 Then Return True
                                Next
                            Next
                            Return False
                        End Using
                    End Function)
    End Function

    <Fact>
    Public Sub TrackingAdvancesOnlyToANearPointFurtherOnAndPaintsTheCutRed()
        Dim form = NewForm()
        OpenFile(form, "G1 X0 Y20 A0 Z20")
        Assert.False(HasRed(form))

        ' MPos lists X, Y, Z, A. Path point i lies at Y = Z = i + 1.
        Member(form, "ParseFluidNCStatus", "<Run|MPos:0.000,11.100,11.000,0.000|FS:100,0>")
        Assert.Equal(10, Member(form, "executedIndex"))
        ' Y = Z = 60 lies beyond the last point at 20, so no point is near and the index stays.
        Member(form, "ParseFluidNCStatus", "<Run|MPos:0.000,60.000,60.000,0.000|FS:100,0>")
        ' Y = Z = 7 lies near point 6, which is behind point 10, so tracking does not go back.
        Member(form, "ParseFluidNCStatus", "<Run|MPos:0.000,7.000,7.000,0.000|FS:100,0>")
        Assert.Equal(10, Member(form, "executedIndex"))
        ' The part traced up to point 10 is now drawn red.
        Assert.True(HasRed(form))
    End Sub
End Class
