Imports System.IO
Imports System.IO.Ports
Imports System.Text.RegularExpressions

''' <summary>
''' Form that streams G-code one line per "ok" reply. It polls "?" status reports to drive the
''' position readout and the tracking preview, and handles jog, zero, heater and stop commands.
''' </summary>
Public Class GcodeStreamer
    ' Serial port
    Private WithEvents serialCard As New SerialPort()
    Private gcodeLines As New List(Of String)
    ''' <summary>
    ''' Index into gcodeLines of the line last written and awaiting its "ok".
    ''' </summary>
    Private currentLineIndex As Integer = 0
    Private isStreaming As Boolean = False
    ''' <summary>
    ''' Index into calculatedPath (interpolated points), not gcodeLines. It only grows between
    ''' resets.
    ''' </summary>
    Private executedIndex As Integer = 0

    'btSTop
    Private stopClickTime As Date
    Private Const LONG_CLICK_THRESHOLD As Integer = 500 ' millisecconds

    ' Zoom 
    Private viewZoom As Single = 1.0F
    ''' <summary>
    ''' Screen pixels added to the panel centre.
    ''' </summary>
    Private viewOffset As New PointF(-200, -150)
    Private lastMousePos As Point
    Private isPanning As Boolean = False

    ' Toolpath
    Private wireLength As Double = 800
    Private wingLength As Double = 300
    Private zOffset As Double = 0
    Private stockW As Double = 0, stockH As Double = 0
    Private marginX As Double = 0, marginYBottom As Double = 0
    Private calculatedPath As New List(Of GCodeStep)
    Private currentMoveIndex As Integer = 0
    ''' <summary>
    ''' Accessed only on the UI thread.
    ''' </summary>
    Private serialBuffer As String = ""

    'axes coordinates
    Dim currentWCO_X As Double = 0
    Dim currentWCO_Y As Double = 0
    Dim currentWCO_Z As Double = 0
    Dim currentWCO_A As Double = 0

    'Jog 
    Dim isContinuous As Boolean = False
    Dim isJogging As Boolean = False
    Dim currentAxis As String = ""
    Dim currentDirection As Integer = 0
    Dim machineX As Double = 0.0
    Dim machineY As Double = 0.0
    Dim machineA As Double = 0.0
    Dim machineZ As Double = 0.0
    Dim currentWorkX As Double = 0
    Dim currentWorkY As Double = 0
    Dim currentWorkA As Double = 0
    Dim currentWorkZ As Double = 0

    Dim jogStep As Double = 10.0
    Dim feedRate As Double = 100.0

    '1/2 dihedral angle
    Dim verticalAngle As Double = 0

    'hotwire
    Dim isHeaterOn As Boolean = False
    ''' <summary>
    ''' Kept within 0..1000 by txtHotWire_TextChanged.
    ''' </summary>
    Private currentSValue As Integer = 0

#Region "Serial & Scan"

    Private Sub btScan_Click(sender As Object, e As EventArgs) Handles btScan.Click
        ' The list is cleared first, so a rescan never duplicates entries.
        cbPorts.Items.Clear()
        Try
            Dim portNames As String() = SerialPort.GetPortNames()
            If portNames.Length > 0 Then
                cbPorts.Items.AddRange(portNames)
                cbPorts.SelectedIndex = 0
            Else
                MessageBox.Show("Aucun port détecté.")
            End If
        Catch ex As Exception
            MessageBox.Show("Erreur scan : " & ex.Message)
        End Try
    End Sub

#End Region

#Region "drawing"
    ''' <summary>
    ''' Draws the stock as a box from (0, 0) to (stockW, stockH) at depths zF and zB. Without a
    ''' STOCK SIZE header both sizes are 0 and the box collapses.
    ''' </summary>
    Private Sub DrawBlock(g As Graphics, p As Pen, zF As Double, zB As Double)
        Dim p1 As PointF = Project3D(0, 0, zF)
        Dim p2 As PointF = Project3D(stockW, 0, zF)
        Dim p3 As PointF = Project3D(stockW, stockH, zF)
        Dim p4 As PointF = Project3D(0, stockH, zF)
        Dim p5 As PointF = Project3D(0, 0, zB)
        Dim p6 As PointF = Project3D(stockW, 0, zB)
        Dim p7 As PointF = Project3D(stockW, stockH, zB)
        Dim p8 As PointF = Project3D(0, stockH, zB)

        g.DrawPolygon(p, {p1, p2, p3, p4})
        g.DrawPolygon(p, {p5, p6, p7, p8})
        g.DrawLine(p, p1, p5) : g.DrawLine(p, p2, p6)
        g.DrawLine(p, p3, p7) : g.DrawLine(p, p4, p8)
    End Sub

    ''' <summary>
    ''' Reads settings from the first 31 lines (indices 0 to 30), matching keys after upper-casing.
    ''' An empty file skips the loop.
    ''' </summary>
    Private Sub ParseGCodeHeader()
        Dim linesToCheck As Integer = Math.Min(gcodeLines.Count - 1, 30)
        For i As Integer = 0 To linesToCheck
            Dim line As String = gcodeLines(i).ToUpper()

            If line.Contains("WIRE LENGTH:") Then
                wireLength = ExtractNumericValue(line, "WIRE LENGTH:")
                ' Setting the text box raises txtWireLength_TextChanged, which reruns
                ' PrecomputePath with the new length.
                txtWireLength.Text = wireLength
            End If
            If line.Contains("WING LENGTH:") Then
                wingLength = ExtractNumericValue(line, "WING LENGTH:")
                txtWingLength.Text = wingLength
            End If

            If line.Contains("STOCK SIZE:") Then
                ' Text after the first ":" is split on "X"; the first part gives stockW and the
                ' second gives stockH.
                Dim parts = line.Split(":"c)(1).Split("X"c)
                stockW = ExtractNumericValue(parts(0), "")
                stockH = ExtractNumericValue(parts(1), "")
            End If

            If line.Contains("MARGINS:") Then
                marginX = ExtractNumericValue(line, "X=")
                marginYBottom = ExtractNumericValue(line, "Y_BOTTOM=")
            End If
        Next
        ' Centres the wing on the wire: wire 800 and wing 300 leave 250 mm at each end.
        zOffset = (wireLength - wingLength) / 2
    End Sub

    ''' <summary>
    ''' Reads the number after the first occurrence of axis, accepting "-" and either "." or "," as
    ''' the decimal mark. Returns lastVal when the letter is absent or nothing parseable follows it,
    ''' as with "X" followed by a space.
    ''' </summary>
    Private Function GetCoord(line As String, axis As String, lastVal As Double) As Double
        If Not line.Contains(axis) Then Return lastVal
        Try
            Dim startIdx As Integer = line.IndexOf(axis) + 1
            Dim endIdx As Integer = startIdx
            While endIdx < line.Length AndAlso (Char.IsDigit(line(endIdx)) OrElse line(endIdx) = "-"c OrElse line(endIdx) = "."c OrElse line(endIdx) = ","c)
                endIdx += 1
            End While
            Dim valStr As String = line.Substring(startIdx, endIdx - startIdx).Replace(",", ".")
            Return Double.Parse(valStr, Globalization.CultureInfo.InvariantCulture)
        Catch : Return lastVal : End Try
    End Function

    ''' <summary>
    ''' Collects the first run of digits, ".", "-" or "," from the start index; an empty target
    ''' starts at 0. Returns 0 when parsing fails.
    ''' </summary>
    Private Function ExtractNumericValue(line As String, target As String) As Double
        Try
            Dim startIdx As Integer = If(target = "", 0, line.IndexOf(target) + target.Length)
            Dim numStr As String = ""
            For i As Integer = startIdx To line.Length - 1
                Dim c As Char = line(i)
                If Char.IsDigit(c) OrElse c = "."c OrElse c = "-"c OrElse c = ","c Then
                    numStr &= c
                ElseIf numStr.Length > 0 Then
                    Exit For
                End If
            Next
            Return Double.Parse(numStr.Replace(",", "."), System.Globalization.CultureInfo.InvariantCulture)
        Catch
            Return 0
        End Try
    End Function
#End Region

#Region "Zoom & drawing"
    Private Sub pic3d_MouseWheel(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles pic3d.MouseWheel
        ' Each notch scales by 1.1, with no lower or upper bound.
        If e.Delta > 0 Then
            viewZoom *= 1.1F
        Else
            viewZoom /= 1.1F
        End If
        pic3d.Invalidate()
    End Sub

    Private Sub pic3d_MouseDown(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles pic3d.MouseDown
        If e.Button = MouseButtons.Left Or e.Button = MouseButtons.Middle Then
            isPanning = True
            lastMousePos = e.Location
        End If
    End Sub

    Private Sub pic3d_MouseMove(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles pic3d.MouseMove
        If isPanning Then
            viewOffset.X += (e.X - lastMousePos.X)
            viewOffset.Y += (e.Y - lastMousePos.Y)
            lastMousePos = e.Location
            pic3d.Invalidate()
        End If
    End Sub

    Private Sub pic3d_MouseUp(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles pic3d.MouseUp
        isPanning = False
    End Sub

    Private Sub lbxGcode_DrawItem(sender As Object, e As DrawItemEventArgs) Handles lbxGcode.DrawItem
        ' Index is -1 when the list is empty. The row at currentLineIndex is highlighted, and
        ' lines starting with "(" are drawn gray.
        If e.Index < 0 Then Return

        Dim backColor As Color = Color.FromArgb(30, 30, 30) ' Fond sombre idéal
        If e.Index = currentLineIndex Then
            backColor = Color.DarkSlateBlue ' Bleu indigo pour la ligne active
        End If

        Using bgBrush As New SolidBrush(backColor)
            e.Graphics.FillRectangle(bgBrush, e.Bounds)
        End Using

        Dim text As String = lbxGcode.Items(e.Index).ToString()
        Dim foreColor As Color = Color.White
        If text.Trim().StartsWith("(") Then
            foreColor = Color.Gray
        End If

        Using textBrush As New SolidBrush(foreColor)
            e.Graphics.DrawString(text, e.Font, textBrush, e.Bounds.X + 2, e.Bounds.Y + 2)
        End Using

        e.DrawFocusRectangle()
    End Sub

#End Region

#Region "Tracking"
    ''' <summary>
    ''' Parses a status report of the form "&lt;State|MPos:x,y,z,a|...|WCO:x,y,z,a&gt;". Each
    ''' position field needs four comma-separated values, and any parse failure drops the whole
    ''' report through the empty Catch. Reports without a WCO field reuse the offset kept in
    ''' currentWCO_* from an earlier report.
    ''' </summary>
    Private Sub ParseFluidNCStatus(data As String)
        Try
            Dim cleanData = data.Trim("<"c, ">"c)
            Dim parts = cleanData.Split("|"c)

            Dim rawX As Double, rawY As Double, rawZ As Double, rawA As Double
            Dim foundPos As Boolean = False
            Dim posIsMPos As Boolean = False

            For Each part In parts
                If part.StartsWith("MPos:") OrElse part.StartsWith("WPos:") Then
                    posIsMPos = part.StartsWith("MPos:")
                    Dim coords = part.Substring(5).Split(","c)
                    rawX = Double.Parse(coords(0), System.Globalization.CultureInfo.InvariantCulture)
                    rawY = Double.Parse(coords(1), System.Globalization.CultureInfo.InvariantCulture)
                    rawZ = Double.Parse(coords(2), System.Globalization.CultureInfo.InvariantCulture)
                    rawA = Double.Parse(coords(3), System.Globalization.CultureInfo.InvariantCulture)
                    foundPos = True
                ElseIf part.StartsWith("WCO:") Then
                    Dim wco = part.Substring(4).Split(","c)
                    ' La CNC nous donne l'offset ! (Ex: WCO:Z:34.186...)
                    currentWCO_X = Double.Parse(wco(0), System.Globalization.CultureInfo.InvariantCulture)
                    currentWCO_Y = Double.Parse(wco(1), System.Globalization.CultureInfo.InvariantCulture)
                    currentWCO_Z = Double.Parse(wco(2), System.Globalization.CultureInfo.InvariantCulture)
                    currentWCO_A = Double.Parse(wco(3), System.Globalization.CultureInfo.InvariantCulture)
                End If
            Next

            ' The subtraction runs after the loop, so a WCO field that follows MPos in the same
            ' report is already applied.
            If foundPos Then
                Dim finalX As Double, finalY As Double, finalZ As Double, finalA As Double
                ' Si la CNC nous a envoyé la position Machine (déjà convertie par Grbl_Esp32)
                If posIsMPos Then
                    ' Calcul de la Work Position (soustraction de l'offset CNC)
                    finalX = rawX - currentWCO_X
                    finalY = rawY - currentWCO_Y
                    finalZ = rawZ - currentWCO_Z
                    finalA = rawA - currentWCO_A

                Else
                    ' Si la CNC nous a envoyé la position Work, on la prend telle quelle
                    finalX = rawX
                    finalY = rawY
                    finalZ = rawZ
                    finalA = rawA
                End If

                currentWorkX = finalX
                currentWorkY = finalY
                currentWorkA = finalA
                currentWorkZ = finalZ

                ' GUI
                Me.Invoke(
                    Sub()
                        txtDroX.Text = "X = " & finalX.ToString("F2", System.Globalization.CultureInfo.InvariantCulture)
                        txtDroY.Text = "Y = " & finalY.ToString("F2", System.Globalization.CultureInfo.InvariantCulture)
                        txtDroA.Text = "A = " & finalA.ToString("F2", System.Globalization.CultureInfo.InvariantCulture)
                        txtDroZ.Text = "Z = " & finalZ.ToString("F2", System.Globalization.CultureInfo.InvariantCulture)
                    End Sub)

                SyncDisplayWithCoords(finalX, finalY, finalA, finalZ)
            End If
        Catch ex As Exception
        End Try
    End Sub

#End Region

#Region "Streaming & dri"
    Private Sub btRun_Click(sender As Object, e As EventArgs) Handles btRun.Click

        serialBuffer = ""

        If gcodeLines.Count = 0 Then
            MessageBox.Show("Veuillez d'abord charger un fichier G-Code.")
            Return
        End If

        If Not serialCard.IsOpen Then
            MessageBox.Show("Veuillez vous connecter au port COM.")
            Return
        End If

        isStreaming = True
        currentLineIndex = 0
        currentMoveIndex = 0

        ' On augmente le polling status juste pour être bien alerte avant de lancer le brulage, puisque des coordonnées absolus sont utilisées 
        tmrStatus.Interval = 100
        tmrStatus.Start()

        rtbConsole.Clear()
        rtbConsole.AppendText("--- Début du streaming ---" & vbCrLf)

        Dim initialBatchSize As Integer = 10
        If gcodeLines.Count < initialBatchSize Then initialBatchSize = gcodeLines.Count

        For i As Integer = 1 To initialBatchSize
            If isStreaming Then
                ' Each line of the batch after the first moves on from the line sent before it.
                If i > 1 Then currentLineIndex += 1
                SendNextLine()
            End If
        Next

    End Sub

    ''' <summary>
    ''' Oblique projection. Depth z shifts a point right by z·cos(35°)·0.4 and down by
    ''' z·sin(35°)·0.4, while Y is negated so that positive Y draws upward. At z = 800 the shift is
    ''' about 262.1 and 183.5 units.
    ''' </summary>
    Private Function Project3D(x As Double, y As Double, z As Double) As PointF
        Dim angle As Double = 35 * Math.PI / 180.0
        Dim projX As Double = x + (z * Math.Cos(angle) * 0.4)
        Dim projY As Double = -y + (z * Math.Sin(angle) * 0.4)
        Return New PointF(CSng(projX), CSng(projY))
    End Function

    Private Sub PrecomputePath()
        calculatedPath.Clear()
        zOffset = (wireLength - wingLength) / 2.0

        ' Mémoire d'état pour le streaming (Modal GCode)
        Dim lX As Double = 0.0
        Dim lY As Double = 0.0
        Dim lZ As Double = 0.0
        Dim lA As Double = 0.0

        Dim iCnt As Integer = 0
        Dim maxLen As Double = 1.0 ' Résolution (1 mm pour un bon équilibre CPU/Rendu)

        For Each l As String In gcodeLines
            Dim u As String = l.ToUpper().Trim()
            ' On ignore les commentaires et les lignes vides
            If u.StartsWith("(") OrElse String.IsNullOrWhiteSpace(u) Then Continue For

            ' Si la ligne contient au moins un axe
            If u.Contains("X") Or u.Contains("Y") Or u.Contains("Z") Or u.Contains("A") Then
                ' iCnt counts only lines containing one of the letters X, Y, Z or A. CommandIndex
                ' is therefore a 1-based index among those lines, not an index into gcodeLines. An
                ' absent or unparsable axis keeps its previous value, and every axis starts from
                ' 0.
                iCnt += 1

                ' Extraction absolue ou on conserve la dernière valeur connue
                Dim cX As Double = GetCoord(u, "X", lX)
                Dim cY As Double = GetCoord(u, "Y", lY)
                Dim cZ As Double = GetCoord(u, "Z", lZ)
                Dim cA As Double = GetCoord(u, "A", lA)

                ' Subdivision pour les longs mouvements dans l'espace 2D pour que le pont reste droit
                Dim dX As Double = cX - lX
                Dim dY As Double = cY - lY
                Dim len As Double = Math.Sqrt(dX * dX + dY * dY)
                Dim steps As Integer = 1

                ' Only X/Y travel sets the step count, so a move that changes just A or Z stays
                ' one step. A 3.5 mm X/Y move gives Ceiling(3.5) = 4 steps of 0.875 mm.
                If len > maxLen Then steps = CInt(Math.Ceiling(len / maxLen))

                For s As Integer = 1 To steps
                    Dim ratio As Double = s / steps

                    Dim s_step As New GCodeStep()
                    s_step.RealX = lX + (cX - lX) * ratio
                    s_step.RealY = lY + (cY - lY) * ratio
                    s_step.RealA = lA + (cA - lA) * ratio
                    s_step.RealZ = lZ + (cZ - lZ) * ratio

                    ' 2. On calcule l'affichage 3D isolément pour ce pas
                    s_step.Left = Project3D(s_step.RealX, s_step.RealY, 0)
                    s_step.Right = Project3D(s_step.RealA, s_step.RealZ, wireLength)

                    ' The wire runs from depth 0 (the X/Y end) to depth wireLength (the A/Z end),
                    ' and the block is centred on it. These ratios place the two block faces along
                    ' the wire. With wireLength 800 and wingLength 300, zOffset is 250, giving
                    ' 0.3125 and 0.6875.
                    Dim ratioInt1 As Double = zOffset / wireLength
                    Dim ratioInt2 As Double = (zOffset + wingLength) / wireLength

                    ' Linear interpolation between the two wire ends gives the point where the
                    ' wire crosses the near face. The i2 values give the far face.
                    Dim i1X As Double = s_step.RealX + (s_step.RealA - s_step.RealX) * ratioInt1
                    Dim i1Y As Double = s_step.RealY + (s_step.RealZ - s_step.RealY) * ratioInt1
                    Dim i2X As Double = s_step.RealX + (s_step.RealA - s_step.RealX) * ratioInt2
                    Dim i2Y As Double = s_step.RealY + (s_step.RealZ - s_step.RealY) * ratioInt2

                    s_step.IntLeft = Project3D(i1X, i1Y, zOffset)
                    s_step.IntRight = Project3D(i2X, i2Y, zOffset + wingLength)

                    ' 4. Liaison avec le GCode
                    s_step.CommandIndex = iCnt

                    ' Ajout à la liste
                    calculatedPath.Add(s_step)
                Next

                ' On met à jour la mémoire vive pour la prochaine ligne
                lX = cX
                lY = cY
                lZ = cZ
                lA = cA
            End If
        Next
    End Sub

    Private Sub tmrStatus_Tick(sender As Object, e As EventArgs) Handles tmrStatus.Tick
        If serialCard.IsOpen Then
            ' "?" is a real-time status query answered with a "<...>" report and needs no line
            ' ending.
            serialCard.Write("?")
        End If
    End Sub

    ''' <summary>
    ''' Finds the calculatedPath point nearest the reported position, using X, Y, A and Z together.
    ''' Only indices executedIndex-5 to executedIndex+100 are searched. executedIndex moves only
    ''' forward, and only when the match lies within 2 mm. With executedIndex 40, indices 35..140
    ''' are searched, and a best match at 38 changes nothing.
    ''' </summary>
    Private Sub SyncDisplayWithCoords(mX As Double, mY As Double, mA As Double, mZ As Double)
        If calculatedPath Is Nothing OrElse calculatedPath.Count = 0 Then Return

        Dim bestIdx As Integer = -1
        Dim minDistance As Double = Double.MaxValue

        ' On ne regarde que le voisinage immédiat pour plus de vitesse et assez de recherche
        Dim searchStart As Integer = Math.Max(0, executedIndex - 5)
        Dim searchEnd As Integer = Math.Min(calculatedPath.Count - 1, executedIndex + 100)

        For i As Integer = searchStart To searchEnd
            ' On utilise les valeurs REELLES du path pour comparer avec le DRO
            Dim s As GCodeStep = calculatedPath(i)

            ' Calcul de la distance
            Dim dist As Double = Math.Sqrt((mX - s.RealX) ^ 2 + (mY - s.RealY) ^ 2 + (mA - s.RealA) ^ 2 + (mZ - s.RealZ) ^ 2)

            If dist < minDistance Then
                minDistance = dist
                bestIdx = i
            End If
        Next

        ' Mise à jour si on a avancé et que c'est proche
        If bestIdx > executedIndex AndAlso minDistance < 2.0 Then
            executedIndex = bestIdx
        End If

        ' Rafraichissement de la vue 3D
        pic3d.Invalidate()

    End Sub

    Private Sub pic3d_Paint(sender As Object, e As System.Windows.Forms.PaintEventArgs) Handles pic3d.Paint

        If calculatedPath Is Nothing OrElse calculatedPath.Count < 2 Then Return

        Dim g As Graphics = e.Graphics
        g.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.AntiAlias
        g.Clear(Color.FromArgb(20, 20, 20))

        ' 1. Mise au point de la scène (Zoom et Pan)
        g.TranslateTransform(CSng(pic3d.Width / 2 + viewOffset.X), CSng(pic3d.Height / 2 + viewOffset.Y))
        ' Translation is applied before scaling, so viewOffset stays in screen pixels while the
        ' zoom scales the scene around the panel centre plus that offset.
        g.ScaleTransform(viewZoom, viewZoom)

        ' Calcul de l'épaisseur de trait constante à l'écran
        Dim thinPenWidth As Single = 1.0F / viewZoom
        ' Pens are scaled with the scene, so widths are divided by viewZoom. At zoom 2, a width of
        ' 0.5 draws as 1 pixel.
        Dim thickPenWidth As Single = 1.8F / viewZoom
        Dim textPenWidth As Single = 1.5F / viewZoom

        ' Configuration des stylos Look-Around
        Using penRail As New Pen(Color.FromArgb(60, Color.Gray), thinPenWidth)
            Using penWingRef As New Pen(Color.FromArgb(80, Color.LightYellow), thinPenWidth)
                Using penFutureInt As New Pen(Color.FromArgb(160, Color.DeepSkyBlue), 1.2F / viewZoom)
                    Using penCutInt As New Pen(Color.Red, thickPenWidth)
                        Using penText As New Pen(Color.White, textPenWidth)
                            Using penSweep As New Pen(Color.FromArgb(25, Color.White), 0.5F / viewZoom)

                                ' 2. Dessin du bloc de polystyrène (Limites Z)
                                DrawBlock(g, penWingRef, zOffset, zOffset + wingLength)

                                ' 3. Dessin du treillis (Rails + Toiles internes)
                                For i As Integer = 1 To calculatedPath.Count - 1
                                    Dim p_curr As GCodeStep = calculatedPath(i - 1)
                                    Dim p_next As GCodeStep = calculatedPath(i)

                                    ' Rails gris continus (utilisent les coords Real)
                                    g.DrawLine(penRail, p_curr.Left, p_next.Left)
                                    g.DrawLine(penRail, p_curr.Right, p_next.Right)

                                    ' Segment i is drawn as cut once executedIndex has reached it.
                                    If i <= executedIndex Then
                                        ' Le passé : Toile rouge solide
                                        g.DrawLine(penCutInt, p_curr.IntLeft, p_next.IntLeft)
                                        g.DrawLine(penCutInt, p_curr.IntRight, p_next.IntRight)
                                        ' Balayage historique de fibres behind
                                        g.DrawLine(penSweep, p_next.IntLeft, p_next.IntRight)
                                    Else
                                        ' Le futur : Toile bleue transparente Look-Ahead
                                        g.DrawLine(penFutureInt, p_curr.IntLeft, p_next.IntLeft)
                                        g.DrawLine(penFutureInt, p_curr.IntRight, p_next.IntRight)
                                    End If
                                Next

                                ' 4. Dessin de la toile blanche sur le segment actif
                                Dim pLeftAct As PointF = Project3D(currentWorkX, currentWorkY, 0)
                                Dim pRightAct As PointF = Project3D(currentWorkA, currentWorkZ, wireLength)
                                ' The white wire comes from the last reported position rather than
                                ' calculatedPath, so it also shows between path points.
                                g.DrawLine(penText, pLeftAct, pRightAct)
                            End Using
                        End Using
                    End Using
                End Using
            End Using
        End Using

    End Sub

    Private Function GetSpeedColor(dG As Double, dD As Double) As Color
        Dim alpha As Integer = 40 ' Transparence (0-255) / increase alpha if the magnituty is very small

        If (dG + dD) < 0.001 Then Return Color.FromArgb(30, Color.White)

        Dim maxD = Math.Max(dG, dD)
        Dim minD = Math.Min(dG, dD)
        Dim ratioZigzag As Double = 0
        If maxD > 0 Then ratioZigzag = (maxD - minD) / maxD
        Dim r = CInt(255 * ratioZigzag)
        Dim b = CInt(255 * (1 - ratioZigzag))
        Dim g = 100

        Return Color.FromArgb(alpha, r, g, b)
    End Function

    ' --- RESET MANUEL ---

    Private Sub btSetZero_Click(sender As Object, e As EventArgs) Handles btSetZero.Click
        ' Soft-resets the controller, then makes the current position zero on all four axes in the
        ' first work coordinate system through G10 L20 P1. The 50 ms sleep blocks the UI thread.
        If serialCard.IsOpen Then
            ' 1. Soft Reset Grbl
            serialCard.Write(Chr(24))

            ' 2. Pause de 50ms le temps que Grbl_Esp32 redémarre proprement
            System.Threading.Thread.Sleep(50)

            ' 3. Set toute les valeurs a zero de la WCS
            serialCard.Write("G10 L20 P1 X0 Y0 Z0 A0" & vbLf)

            rtbConsole.AppendText("G10 L20 P1 X0 Y0 Z0 A0" & vbLf)

            ' 4. Reset des variables de mémoire
            currentWorkX = 0
            currentWorkY = 0
            currentWorkA = 0
            currentWorkZ = 0
            ' Zeroing executedIndex puts the tracking search window back at the start of
            ' calculatedPath.
            executedIndex = 0

            ' 5. On force une première interrogation
            serialCard.Write("?")

            ' 5. RESET DU DÉBUT DU BURN (Pour pouvoir relancer le job)
            executedIndex = 0

            ' 6. Rafraîchissement visuel immédiat
            rtbConsole.AppendText("Soft reset done" & vbCrLf)
            pic3d.Invalidate()
        End If
    End Sub

    Private Sub tmrJog_Tick(sender As Object, e As EventArgs) Handles tmrJog.Tick
        tmrJog.Stop()
        isContinuous = True
        ' A 500 mm relative jog stands in for "until released"; EndJog halts it.
        SendJog(currentAxis, 500 * currentDirection, CInt(feedRate))
    End Sub

    ''' <summary>
    ''' Builds a "$J=" jog command. G91 makes the distance relative and G21 sets millimetres. Errors
    ''' are swallowed, and nothing is sent when the port is closed.
    ''' </summary>
    Private Sub SendJog(axis As String, distance As Double, speed As Integer)
        Try
            Dim culture = System.Globalization.CultureInfo.InvariantCulture
            Dim axisData As String = ""
            If axis = "YZ" Then
                ' Le mouvement incliné est simulé par Y = Z = d et X = A = d * Tan(Angle)
                Dim rad As Double = verticalAngle * (Math.PI / 180.0)
                ' At verticalAngle 10°, a 10 mm jog gives Y10.000 Z10.000 X1.763 A1.763.
                ' txtVerticalAngle_TextChanged keeps the angle within ±45°, where tan reaches 1.
                Dim dXA As Double = distance * Math.Tan(rad)
                axisData = String.Format(culture, "Y{0:F3} Z{0:F3} X{1:F3} A{1:F3}", distance, dXA)

            ElseIf axis = "XA" Then
                ' Le mouvement XA est simulé par X = distance et A = distance
                axisData = String.Format(culture, "X{0:F3} A{0:F3}", distance)
            Else
                ' Mouvement standard (X, Y, A, Z)
                axisData = String.Format(culture, "{0}{1:F3}", axis, distance)
            End If

            ' "G91" : Force le mode relatif
            Dim command As String = String.Format(culture, "$J=G91 G21 {0} F{1}", axisData, speed)

            If serialCard.IsOpen Then
                serialCard.Write(command & vbLf)
                rtbConsole.AppendText("Jog: " & command & vbCrLf)
            End If
        Catch ex As Exception
        End Try
    End Sub

    Private Sub btSend_Click(sender As Object, e As EventArgs) Handles btSend.Click
        ' 1. Vérification de la connexion
        If Not serialCard.IsOpen Then
            MessageBox.Show("Veuillez d'abord vous connecter au port COM.")
            Return
        End If

        ' 2. Récupération et nettoyage de la commande
        Dim commandToSend As String = txtCommand.Text.Trim()

        If Not String.IsNullOrEmpty(commandToSend) Then
            Try
                ' 3. Envoi avec sécurité virgule -> point comme dans SendJog, et avec un \n
                serialCard.Write(commandToSend.Replace(",", ".") & vbLf)

                ' 4. Feedback visuel dans la console
                rtbConsole.AppendText("-> " & commandToSend & vbCrLf)

                ' 5. Reset du champ texte
                txtCommand.Clear()
                txtCommand.Focus()

            Catch ex As Exception
                MessageBox.Show("Erreur lors de l'envoi : " & ex.Message)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Pressing starts a 600 ms timer. Releasing before it fires sends one jogStep move on MouseUp;
    ''' holding longer starts a continuous jog from tmrJog_Tick. isJogging ignores further presses
    ''' until EndJog runs.
    ''' </summary>
    Private Sub StartJog(axis As String, direction As Integer)
        If Not isJogging Then
            isJogging = True
            currentAxis = axis
            currentDirection = direction
            isContinuous = False
            tmrJog.Interval = 600
            tmrJog.Start()
            If serialCard.IsOpen Then
                tmrStatus.Start()
            End If
        End If
    End Sub

    Private Sub EndJog()
        tmrJog.Stop()
        If isContinuous Then
            If serialCard.IsOpen Then
                ' The continuous jog is halted with the real-time feed-hold character, which needs
                ' no line ending.
                serialCard.Write("!")
                System.Threading.Thread.Sleep(20)
            End If
        Else
            ' A short click moves only now, on release, by jogStep in the pressed direction.
            SendJog(currentAxis, jogStep * currentDirection, CInt(feedRate))
        End If
        isContinuous = False
        isJogging = False
    End Sub

    Private Sub btXplus_MouseDown(sender As Object, e As MouseEventArgs) Handles btXplus.MouseDown
        StartJog("X", 1)
    End Sub
    Private Sub btXminus_MouseDown(sender As Object, e As MouseEventArgs) Handles btXminus.MouseDown
        StartJog("X", -1)
    End Sub
    Private Sub btXplus_MouseUp(sender As Object, e As MouseEventArgs) Handles btXplus.MouseUp
        EndJog()
    End Sub
    Private Sub btXminus_MouseUp(sender As Object, e As MouseEventArgs) Handles btXminus.MouseUp
        EndJog()
    End Sub

    Private Sub btYplus_MouseDown(sender As Object, e As MouseEventArgs) Handles btYplus.MouseDown
        StartJog("Y", 1)
    End Sub
    Private Sub btYminus_MouseDown(sender As Object, e As MouseEventArgs) Handles btYminus.MouseDown
        StartJog("Y", -1)
    End Sub
    Private Sub btYplus_MouseUp(sender As Object, e As MouseEventArgs) Handles btYplus.MouseUp
        EndJog()
    End Sub
    Private Sub btYminus_MouseUp(sender As Object, e As MouseEventArgs) Handles btYminus.MouseUp
        EndJog()
    End Sub

    Private Sub btAplus_MouseDown(sender As Object, e As MouseEventArgs) Handles btAplus.MouseDown
        StartJog("A", 1)
    End Sub
    Private Sub btAminus_MouseDown(sender As Object, e As MouseEventArgs) Handles btAminus.MouseDown
        StartJog("A", -1)
    End Sub
    Private Sub btAplus_MouseUp(sender As Object, e As MouseEventArgs) Handles btAplus.MouseUp
        EndJog()
    End Sub
    Private Sub btAminus_MouseUp(sender As Object, e As MouseEventArgs) Handles btAminus.MouseUp
        EndJog()
    End Sub

    Private Sub btZplus_MouseDown(sender As Object, e As MouseEventArgs) Handles btZplus.MouseDown
        StartJog("Z", 1)
    End Sub
    Private Sub btZminus_MouseDown(sender As Object, e As MouseEventArgs) Handles btZminus.MouseDown
        StartJog("Z", -1)
    End Sub
    Private Sub btZplus_MouseUp(sender As Object, e As MouseEventArgs) Handles btZplus.MouseUp
        EndJog()
    End Sub
    Private Sub btZminus_MouseUp(sender As Object, e As MouseEventArgs) Handles btZminus.MouseUp
        EndJog()
    End Sub

    Private Sub btXAplus_MouseDown(sender As Object, e As MouseEventArgs) Handles btXAplus.MouseDown
        StartJog("XA", 1)
    End Sub
    Private Sub btXAplus_MouseUp(sender As Object, e As MouseEventArgs) Handles btXAplus.MouseUp
        EndJog()
    End Sub
    Private Sub btXAminus_MouseDown(sender As Object, e As MouseEventArgs) Handles btXAminus.MouseDown
        StartJog("XA", -1)
    End Sub
    Private Sub btXAminus_MouseUp(sender As Object, e As MouseEventArgs) Handles btXAminus.MouseUp
        EndJog()
    End Sub

    Private Sub btYZplus_MouseDown(sender As Object, e As MouseEventArgs) Handles btYZplus.MouseDown
        StartJog("YZ", 1)
    End Sub
    Private Sub btYZplus_MouseUp(sender As Object, e As MouseEventArgs) Handles btYZplus.MouseUp
        EndJog()
    End Sub
    Private Sub btYZminus_MouseDown(sender As Object, e As MouseEventArgs) Handles btYZminus.MouseDown
        StartJog("YZ", -1)
    End Sub
    Private Sub btYZminus_MouseUp(sender As Object, e As MouseEventArgs) Handles btYZminus.MouseUp
        EndJog()
    End Sub

    Private Sub txtDistance_TextChanged(sender As Object, e As EventArgs) Handles txtDistance.TextChanged
        Dim val As Double
        If Double.TryParse(txtDistance.Text.Replace(",", "."), Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture, val) Then
            ' Negative or unparsable text leaves jogStep unchanged; zero is accepted.
            If val >= 0 Then jogStep = val
        End If
    End Sub

    Private Sub txtFeedrate_TextChanged(sender As Object, e As EventArgs) Handles txtFeedrate.TextChanged
        feedRate = ParseInput(txtFeedrate.Text)
        ' Unparsable, zero or negative text falls back to 100 mm/min.
        If feedRate <= 0 Then feedRate = 100
    End Sub

    Private Sub btGotoZero_Click(sender As Object, e As EventArgs) Handles btGotoZero.Click
        If serialCard.IsOpen Then
            Dim f As Integer = 1500

            ' 1. Récupération de la vitesse pour le retour
            Int32.TryParse(txtFeedrate.Text, f)
            ' Only whole numbers parse. For "150.5", TryParse leaves f at 0 and the 1500 default
            ' applies.
            If f <= 0 Then f = 1500

            Try

                ' 2. Envoi de la commande de retour au Home absolu 
                ' G90 passe en absolu, G1 x0 y0 z0 a0 va aller sur la position 0 du job
                Dim cmd As String = String.Format(System.Globalization.CultureInfo.InvariantCulture, "G90 G1 X0 Y0 Z0 A0 F{0}", f)
                ' Targets the zero of the active work coordinate system on all four axes in one
                ' move at feed f.
                serialCard.Write(cmd & vbLf)

                ' 3. retour en mode relatif (G91)
                ' je repasse en mode relatif qui permet de faire les jog avec les boutons sans trop réfléchir
                serialCard.Write("G91" & vbLf)

                ' Envoi du retour automatique vers 0 avec vitesse préalablement renseignée
                rtbConsole.AppendText("goto Stock (X0 Y0 Z0 A0)" & vbCrLf)

            Catch ex As Exception
                ' En cas d'erreur de communication ou autre ce sera marqué, dans la console
                rtbConsole.AppendText("Erreur GotoZero : " & ex.Message & vbCrLf)
            End Try
        End If
    End Sub

    Private Sub txtHotWire_TextChanged(sender As Object, e As EventArgs) Handles txtHotWire.TextChanged

        Dim val As Integer
        ' We simply UI and memory
        If Integer.TryParse(txtHotWire.Text, val) Then
            ' Clamped to 0..1000, so 1500 becomes 1000 and -5 becomes 0. The new S is written only
            ' while the heater is on; otherwise it is only stored.
            currentSValue = Math.Max(0, Math.Min(val, 1000))
            If isHeaterOn AndAlso serialCard.IsOpen Then
                serialCard.Write("S" & currentSValue & vbLf)
            End If
        End If

    End Sub

    Private Sub btHotWire_Click(sender As Object, e As EventArgs) Handles btHotWire.Click
        If serialCard.IsOpen Then
            If Not isHeaterOn Then
                serialCard.Write("M3 S" & currentSValue & vbLf)
                rtbConsole.AppendText("heater on M3 S" & currentSValue & vbLf)
                Me.btHotWire.Text = "STOP HEATER"
                Me.btHotWire.BackColor = Color.Red
                isHeaterOn = True
            Else
                serialCard.Write("M5" & vbLf)
                rtbConsole.AppendText("heater off M5" & vbLf)
                Me.btHotWire.Text = "START HEATER"
                Me.btHotWire.BackColor = SystemColors.Control
                isHeaterOn = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' Callable from any thread; it re-enters itself on the UI thread through Invoke.
    ''' </summary>
    Private Sub UpdateHeaterUI(isHeated As Boolean, Optional sValue As String = "")
        If Me.InvokeRequired Then
            Me.Invoke(Sub() UpdateHeaterUI(isHeated, sValue))
            Return
        End If

        ' Mise à jour de l'état interne
        isHeaterOn = isHeated

        If isHeated Then
            Me.btHotWire.Text = "STOP HEATER"
            Me.btHotWire.BackColor = Color.OrangeRed
            ' isHeaterOn is already True here, so assigning txtHotWire.Text raises
            ' txtHotWire_TextChanged. That handler also writes the S value to the port when the
            ' port is open.
            If Not String.IsNullOrEmpty(sValue) Then
                ' Synchronisation de la Textbox et de la variable mémoire avec la valeur réelle du G-Code
                Me.txtHotWire.Text = sValue
                Integer.TryParse(sValue, currentSValue)
            End If
        Else
            Me.btHotWire.Text = "START HEATER"
            Me.btHotWire.BackColor = SystemColors.Control
        End If
    End Sub

    ''' <summary>
    ''' Writes gcodeLines(currentLineIndex) without advancing the index; the "ok" handler advances
    ''' it. Blank lines and lines starting with "(" or "%" are skipped by recursion, one level per
    ''' consecutive skipped line.
    ''' </summary>
    Private Sub SendNextLine()
        If Not isStreaming OrElse currentLineIndex >= gcodeLines.Count Then
            isStreaming = False
            Return
        End If

        Dim rawLine As String = gcodeLines(currentLineIndex).Trim()
        Dim line As String = rawLine.ToUpper()

        ' 1. GESTION D'ÉTAT : Ignorer strictement les commentaires ET les fins de programme
        If String.IsNullOrEmpty(rawLine) OrElse rawLine.StartsWith("(") OrElse rawLine.StartsWith("%") Then
            currentLineIndex += 1
            SendNextLine()
            Return
        End If

        ' --- Lecture de la vitesse Feed (F) depuis le GCode ---
        Dim fMatch As Match = Regex.Match(line, "F([0-9.]+)")
        If fMatch.Success Then
            Dim gcodeFeed As String = fMatch.Groups(1).Value
            ' Shown with a decimal comma; GetSafeDouble (textbox txtFeed) reads "," or ".".
            txtFeed.Text = gcodeFeed.Replace(".", ",")
        End If

        Dim currentFeed As Double = GetSafeDouble(txtFeed)
        ' ----------------------------------------------------------------

        ' --- Injection de la Feedrate dans les mouvements de découpe ---
        ' On sécurise : on n'injecte que pour les vrais mouvements linéaires (G1) ou d'axes (sans modale G0)
        If line.Contains("G1") OrElse (line.IndexOfAny(New Char() {"X"c, "Y"c, "A"c, "Z"c}) >= 0 AndAlso Not Regex.IsMatch(line, "G0+(?!\d)")) Then
            If currentFeed > 0 Then
                ' On retire l'ancienne vitesse GCode (si présente) et on injecte la nouvelle
                rawLine = Regex.Replace(rawLine, "F[0-9.]+", "").Trim()
                rawLine = rawLine & " F" & currentFeed.ToString(System.Globalization.CultureInfo.InvariantCulture)
            End If
        End If
        ' -------------------------------------------------------------------------

        ' 2. SÉCURITÉ MATÉRIELLE : Détection de l'activation du Fil Chaud
        ' Intercepte M3, M4 ou les commandes S isolées pour sync l'UI
        If Regex.IsMatch(line, "M[34](?!\d)") Then
            ' M3 or M4 marks the heater on, and an S word on that line is copied into txtHotWire.
            Dim sMatch As Match = Regex.Match(line, "S(\d+)")
            UpdateHeaterUI(True, If(sMatch.Success, sMatch.Groups(1).Value, ""))
        ElseIf line.Contains("S") AndAlso Not line.Contains("G") Then
            ' An S word on a line without G also marks the heater on.
            Dim sMatch As Match = Regex.Match(line, "S(\d+)")
            If sMatch.Success Then UpdateHeaterUI(True, sMatch.Groups(1).Value)
        ElseIf Not line.Contains("M5") AndAlso line.Contains("M30") Then
            isStreaming = False ' Arrêt automatique à la fin du job
        End If

        ' Compte uniquement les lignes qui génèrent du mouvement physique pour la simulation
        If line.IndexOfAny(New Char() {"X"c, "Y"c, "A"c, "Z"c}) >= 0 Then
            currentMoveIndex += 1
        End If

        If serialCard.IsOpen Then
            ' On focus le gcode actuel
            lbxGcode.SelectedIndex = currentLineIndex
            ' Commas become dots, so coordinates written with a decimal comma reach the controller
            ' in the dotted form.
            serialCard.Write(rawLine.Replace(",", ".") & vbLf)
        End If
    End Sub


    ''' <summary>
    ''' DataReceived fires on a thread-pool thread. Only ReadExisting runs there; all buffer and
    ''' streaming handling is marshalled to the UI thread, so serialBuffer and the line indices are
    ''' touched from one thread.
    ''' </summary>
    Private Sub serialCard_DataReceived(sender As Object, e As System.IO.Ports.SerialDataReceivedEventArgs) Handles serialCard.DataReceived
        Try
            Dim incomingData As String = serialCard.ReadExisting()
            ' BeginInvoke, not Invoke: Close on the UI thread must not wait on a receive thread
            ' that waits on the UI thread.
            Me.BeginInvoke(
                Sub()
                    serialBuffer &= incomingData

                    ' Traitement des statuts <...>
                    While serialBuffer.Contains("<") AndAlso serialBuffer.Contains(">")
                        ' Each complete "<...>" frame is cut out and parsed. A frame whose ">" has
                        ' not arrived yet stays in the buffer for the next chunk.
                        Dim startIdx As Integer = serialBuffer.IndexOf("<")
                        Dim endIdx As Integer = serialBuffer.IndexOf(">")
                        Dim statusData As String = serialBuffer.Substring(startIdx, endIdx - startIdx + 1)

                        ParseFluidNCStatus(statusData)

                        ' Extinction de l'état HOT Wire en fin de Job
                        If statusData.Contains("Idle") AndAlso Not isStreaming AndAlso isHeaterOn AndAlso currentLineIndex > 0 Then
                            ' End of job is taken as an Idle report arriving after streaming
                            ' stopped, with the heater flagged on and a run started.
                            ' UpdateHeaterUI only changes the button and the flag; no M5 is
                            ' written here.
                            UpdateHeaterUI(False, "")
                            rtbConsole.AppendText(vbCrLf & "--- End ---" & vbCrLf)
                            currentLineIndex = 0

                            rtbConsole.SelectionStart = rtbConsole.TextLength
                            rtbConsole.ScrollToCaret()
                        End If

                        serialBuffer = serialBuffer.Remove(startIdx, endIdx - startIdx + 1)
                    End While

                    ' Remaining text is handled only once no "<" is left in the buffer, and then
                    ' the buffer is cleared whole.
                    If Not String.IsNullOrWhiteSpace(serialBuffer) AndAlso Not serialBuffer.Contains("<") Then
                        Dim reponse As String = serialBuffer.Trim()

                        If reponse.Length > 0 Then
                            ' Each "ok" in the reply counts as one acknowledgement and releases
                            ' one more line. A reply of three characters or fewer that
                            ' contains "ok" is not echoed.
                            Dim isOk As Boolean = reponse.ToLower().Contains("ok")
                            If Not isOk OrElse reponse.Length > 3 Then rtbConsole.AppendText(reponse & vbCrLf)

                            ' While isStreaming is false (paused or stopped), an "ok" does not
                            ' advance currentLineIndex.
                            If isStreaming AndAlso isOk Then
                                For Each ack As Match In Regex.Matches(reponse.ToLower(), "ok")
                                    If isStreaming Then currentLineIndex += 1 : SendNextLine()
                                Next
                            End If
                        End If

                        rtbConsole.SelectionStart = rtbConsole.TextLength
                        rtbConsole.ScrollToCaret()

                        serialBuffer = ""
                    End If
                End Sub)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' A press lasting at least LONG_CLICK_THRESHOLD (500 ms) is an emergency stop. A shorter press
    ''' pauses, resumes or clears an alarm. The start time comes from btStop_MouseDown.
    ''' </summary>
    Private Sub btStop_MouseUp(sender As Object, e As MouseEventArgs) Handles btStop.MouseUp
        Dim duration As TimeSpan = Date.Now - stopClickTime

        If duration.TotalMilliseconds >= LONG_CLICK_THRESHOLD Then
            ExecuteEmergencyStop()
        Else
            ExecutePauseOrClear()
        End If
    End Sub

    Private Sub ExecuteEmergencyStop()
        ' ACTION : OFF + RESET (Ctrl+X)
        ' ça arrive quand l'arrêt est intempestif et arrive très vite après le relachement de reset, si le job reprend c'est là que ça coince
        ' j'ai codé les pauses courtes avec ! pour eviter ce problème (si pause - play - pause - arrêt)
        isStreaming = False
        ' isStreaming is cleared first, so an "ok" arriving during the reset sends nothing more.
        ' Stopping tmrStatus also creates the alarm-recovery state that ExecutePauseOrClear tests
        ' for.
        tmrStatus.Stop()
        If serialCard.IsOpen Then
            Try
                ' 1. Envoi du Soft Reset brut (Ctrl+X = Chr(24))
                Dim hbytes As Byte() = {24}
                ' Lines still queued for transmission are purged first, so the purge cannot drop
                ' the reset byte.
                serialCard.DiscardOutBuffer()
                ' Ctrl-X goes out as a single raw byte through the byte overload, with no line
                ' ending.
                serialCard.Write(hbytes, 0, 1)

                ' 2. Purge des buffers Wifi/USB
                serialCard.DiscardInBuffer()

                ' coupure drastique du fil chaud (Double sécurité M5)
                serialCard.Write("M5" & vbLf)
                UpdateHeaterUI(False, "")
            Catch : End Try
        End If

        Me.btStop.Text = "Pause/Stop"
        rtbConsole.AppendText(vbCrLf & "!!! MANUAL STOP (RESET) !!!" & vbCrLf)

        lbxGcode.Invalidate()
        pic3d.Invalidate()
    End Sub

    Private Sub ExecutePauseOrClear()
        ' ACTION : Toggle Alarm Clear ($X) / Pause (!) / Resume (~)
        If serialCard.IsOpen Then
            ' Cas 1 : Mode recovery après alarme (timer arrêté par le soft limit avec ctrl+x)
            If Not tmrStatus.Enabled AndAlso Not isStreaming Then
                ' $X clears the alarm lock. tmrStatus is restarted, so the next short press takes
                ' the pause or resume branch instead.
                serialCard.Write("$X" & vbLf)
                rtbConsole.AppendText("--- Clear Alarm ($X) ---" & vbCrLf)
                Me.btStop.Text = "Pause/Stop"
                tmrStatus.Start()

            ElseIf isStreaming Then
                ' Cas 2 : Mise en pause courte (!) avec play/pause
                serialCard.Write("!")
                ' "!" and "~" are real-time characters and need no line ending. Clearing
                ' isStreaming stops the "ok" handler from sending further lines while on hold.
                isStreaming = False
                rtbConsole.AppendText("|| PAUSE" & vbCrLf)
                Me.btStop.Text = "Resume"
            Else
                ' Cas 3 : Reprise après Play (~) avec play/pause
                serialCard.Write("~")
                isStreaming = True
                rtbConsole.AppendText(">> RESUME" & vbCrLf)
                ' After a pause the line at currentLineIndex has been sent already, so the next one goes.
                If Me.btStop.Text = "Resume" Then currentLineIndex += 1
                Me.btStop.Text = "Pause/Stop"

                If Not tmrStatus.Enabled Then tmrStatus.Start()

                SendNextLine()
            End If
        End If
    End Sub

    Private Sub btStop_MouseDown(sender As Object, e As MouseEventArgs) Handles btStop.MouseDown
        stopClickTime = Date.Now
    End Sub

#End Region

#Region "calculate job"

    Private Sub txtWireLength_TextChanged(sender As Object, e As EventArgs) Handles txtWireLength.TextChanged

        ' Read by ParseInput, so "," or "." marks the decimals. Invalid or non-positive values tint
        ' the box and keep the previous length.
        Dim val As Double = ParseInput(txtWireLength.Text)
        If val > 0 Then
            wireLength = val
            txtWireLength.BackColor = Color.White
            ' The preview is rebuilt only once a file is loaded.
            If gcodeLines.Count > 0 Then
                PrecomputePath()
                pic3d.Invalidate()
            End If
        Else
            txtWireLength.BackColor = Color.MistyRose
        End If
    End Sub

    Private Sub txtWingLength_TextChanged(sender As Object, e As EventArgs) Handles txtWingLength.TextChanged
        Dim val As Double = ParseInput(txtWingLength.Text)
        If val > 0 Then
            wingLength = val
            txtWingLength.BackColor = Color.White
            If gcodeLines.Count > 0 Then
                PrecomputePath()
                pic3d.Invalidate()
            End If
        Else
            txtWingLength.BackColor = Color.MistyRose
        End If
    End Sub

    ' just passing mm text to double 
    Private Function GetSafeDouble(txt As TextBox) As Double
        ' Read by ParseInput, so "," or "." marks the decimals, and 0 when parsing fails.
        Return ParseInput(txt.Text)
    End Function

    Private Sub txtVerticalAngle_TextChanged(sender As Object, e As EventArgs) Handles txtVerticalAngle.TextChanged

        ' Unparsable text reads as 0.
        Dim val As Double = ParseInput(txtVerticalAngle.Text)

        ' Security bandas si valeurs aberrantes (plus/moins 45)
        If val < -45 OrElse val > 45 Then
            ' Outside ±45° the angle resets to 0, so YZ jogs fall back to plain Y and Z moves
            ' until a valid value is entered.
            txtVerticalAngle.BackColor = Color.Orange
            verticalAngle = 0
            Exit Sub
        End If

        ' visual feedback
        If Math.Abs(val) > 0.0001 Then
            ' Tinted MistyRose while a non-zero angle makes YZ jogs also move X and A.
            txtVerticalAngle.BackColor = Color.MistyRose
        Else
            txtVerticalAngle.BackColor = Color.White
        End If

        verticalAngle = val
    End Sub

    ' Small helper for calculate all input texts values
    Private Function ParseInput(txt As String) As Double
        ' Comma becomes dot and parsing is culture-invariant, so "1,5" and "1.5" both give 1.5.
        ' Failure returns 0.
        Dim res As Double = 0
        If Double.TryParse(txt.Replace(",", ".").Trim(), Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture, res) Then
            Return res
        End If
        Return 0
    End Function

    Private Function SwapGCodeAxes(lines As List(Of String)) As List(Of String)
        Dim linesSwapped As New List(Of String)
        For Each line As String In lines
            ' Comment lines pass through as read, so the header keys are read as in a plain open.
            If line.Trim().StartsWith("(") Then linesSwapped.Add(line) : Continue For
            Dim l = line.ToUpper()
            ' Apply real swap A-X, and Y-Z
            l = l.Replace("X", "T_X").Replace("A", "X").Replace("T_X", "A")
            ' Same three-step exchange for Y and Z, through the token T_Y.
            l = l.Replace("Y", "T_Y").Replace("Z", "Y").Replace("T_Y", "Z")
            linesSwapped.Add(l)
        Next
        Return linesSwapped
    End Function

    Private Sub menuOpen_Click(sender As Object, e As EventArgs) Handles menuOpen.Click
        LoadGcodeProcess(False)
    End Sub

    Private Sub menuOpenSwap_Click(sender As Object, e As EventArgs) Handles menuOpenSwap.Click
        LoadGcodeProcess(True)
    End Sub

    ''' <summary>
    ''' Order matters here. The header sets wireLength and wingLength before PrecomputePath uses
    ''' them, and executedIndex returns to 0 so tracking restarts at the first path point.
    ''' </summary>
    Private Sub LoadGcodeProcess(doSwap As Boolean)
        Dim o As New OpenFileDialog() With {.Filter = "GCode|*.nc;*.gcode"}
        If o.ShowDialog() = DialogResult.OK Then
            Dim linesRaw = File.ReadAllLines(o.FileName).ToList()

            If doSwap Then
                gcodeLines = SwapGCodeAxes(linesRaw)
                rtbConsole.AppendText("Loaded with Swap XY <-> AZ" & vbCrLf)
            Else
                gcodeLines = linesRaw
                rtbConsole.AppendText("Loaded standard Gcode" & vbCrLf)
            End If

            ParseGCodeHeader()
            PrecomputePath()
            executedIndex = 0

            lbxGcode.BeginUpdate()
            lbxGcode.Items.Clear()
            lbxGcode.Items.AddRange(gcodeLines.ToArray())
            lbxGcode.EndUpdate()

            currentLineIndex = 0
            currentMoveIndex = 0
            pic3d.Invalidate()
        End If
    End Sub
    Private Sub btOpenFile_Click(sender As Object, e As EventArgs)
        LoadGcodeProcess(False)
    End Sub

#End Region

#Region "Principal Connect Fct"
    ''' <summary>
    ''' Async, so the 8 s wait after opening does not freeze the form.
    ''' </summary>
    Private Async Sub btConnect_Click(sender As Object, e As EventArgs) Handles btConnect.Click
        Try
            If serialCard.IsOpen Then
                ' --- DISCONECT PROCEDURE ---
                tmrStatus.Stop()
                serialCard.Close()
                btConnect.Text = "Connect"
                cbPorts.Enabled = True
            Else
                ' --- CONNECT PROCEDURE ---
                If cbPorts.SelectedIndex = -1 Then Return

                serialCard.PortName = cbPorts.SelectedItem.ToString()
                serialCard.BaudRate = 115200
                serialCard.DtrEnable = True
                serialCard.RtsEnable = True
                serialCard.Open()

                btConnect.Text = "Disconnect"
                cbPorts.Enabled = False

                rtbConsole.AppendText("Connexion établie. Attente du firmware..." & vbCrLf)

                ' ON GÈRE L'ATTENTE MANUELLEMENT 
                ' Plus de blocage de l'interface utilisateur lors de la connexion
                Await Task.Delay(8000)

                ' IsOpen is checked again because the port may have been closed during the wait.
                If serialCard.IsOpen Then
                    ' The leading line feed ends any partial line in the controller's input. G91
                    ' selects relative moves, G21 millimetres and G94 feed per minute.
                    serialCard.Write(vbLf & "G91 G21 G94" & vbLf)
                    rtbConsole.AppendText("G91 G21 G94" & vbLf)

                    ' Activation du statut temps réel
                    tmrStatus.Interval = 150
                    tmrStatus.Start()
                    rtbConsole.AppendText("-> Machine prête et DRO active." & vbCrLf)
                End If
            End If

        Catch ex As Exception
            MessageBox.Show("Erreur : " & ex.Message)
        End Try
    End Sub

#End Region

    ' Helper Structure for my simulations
    Public Structure GCodeStep
        Public Left As PointF   ' Projection côté X/Y (profondeur 0)
        Public Right As PointF  ' Projection côté A/Z (profondeur wireLength)
        ''' <summary>
        ''' Projected points where the wire crosses the near and far faces of the block.
        ''' </summary>
        Public IntLeft As PointF
        Public IntRight As PointF
        Public RealX As Double ' coordonnée réelle X
        Public RealY As Double ' coordonnée réelle Y
        Public RealA As Double ' coordonnée réelle A
        Public RealZ As Double ' coordonnée réelle Z
        ''' <summary>
        ''' 1-based count of lines containing an axis letter, up to and including the line that
        ''' produced this point.
        ''' </summary>
        Public CommandIndex As Integer
    End Structure

End Class
