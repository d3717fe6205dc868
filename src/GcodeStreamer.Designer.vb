<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class GcodeStreamer
    Inherits System.Windows.Forms.Form

    'Form remplace la méthode Dispose pour nettoyer la liste des composants.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Requise par le Concepteur Windows Form
    Private components As System.ComponentModel.IContainer

    'REMARQUE : la procédure suivante est requise par le Concepteur Windows Form
    'Elle peut être modifiée à l'aide du Concepteur Windows Form.  
    'Ne la modifiez pas à l'aide de l'éditeur de code.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
        btScan = New Button()
        cbPorts = New ComboBox()
        btConnect = New Button()
        rtbConsole = New RichTextBox()
        btSend = New Button()
        txtCommand = New TextBox()
        lbxGcode = New ListBox()
        btRun = New Button()
        btStop = New Button()
        pic3d = New PictureBox()
        lbWireLength = New Label()
        lbWingLength = New Label()
        tmrStatus = New Timer(components)
        btSetZero = New Button()
        btXminus = New Button()
        btXplus = New Button()
        btYplus = New Button()
        btYminus = New Button()
        tmrJog = New Timer(components)
        txtDroX = New TextBox()
        txtDroY = New TextBox()
        txtDroZ = New TextBox()
        txtDroA = New TextBox()
        TextBox1 = New TextBox()
        Panel1 = New Panel()
        btYZminus = New Button()
        btYZplus = New Button()
        btXAplus = New Button()
        btXAminus = New Button()
        btZminus = New Button()
        btZplus = New Button()
        btAplus = New Button()
        btAminus = New Button()
        Label1 = New Label()
        txtFeedrate = New TextBox()
        txtDistance = New TextBox()
        Label2 = New Label()
        btGotoZero = New Button()
        btHotWire = New Button()
        txtHotWire = New TextBox()
        Label3 = New Label()
        Label4 = New Label()
        Panel2 = New Panel()
        Panel3 = New Panel()
        txtVerticalAngle = New TextBox()
        Label9 = New Label()
        Label5 = New Label()
        Panel4 = New Panel()
        Label6 = New Label()
        Panel5 = New Panel()
        Label7 = New Label()
        Panel6 = New Panel()
        Label8 = New Label()
        txtWireLength = New TextBox()
        txtWingLength = New TextBox()
        Label10 = New Label()
        Panel7 = New Panel()
        txtFeed = New TextBox()
        menu = New MenuStrip()
        ToolStripMenuItem1 = New ToolStripMenuItem()
        menuOpen = New ToolStripMenuItem()
        menuOpenSwap = New ToolStripMenuItem()
        ToolStripMenuItem2 = New ToolStripMenuItem()
        CType(pic3d, ComponentModel.ISupportInitialize).BeginInit()
        Panel1.SuspendLayout()
        Panel2.SuspendLayout()
        Panel3.SuspendLayout()
        Panel4.SuspendLayout()
        Panel5.SuspendLayout()
        Panel6.SuspendLayout()
        Panel7.SuspendLayout()
        menu.SuspendLayout()
        SuspendLayout()
        ' 
        ' btScan
        ' 
        btScan.Location = New Point(61, 17)
        btScan.Margin = New Padding(2)
        btScan.Name = "btScan"
        btScan.Size = New Size(65, 26)
        btScan.TabIndex = 0
        btScan.Text = "Scan"
        btScan.UseVisualStyleBackColor = True
        ' 
        ' cbPorts
        ' 
        cbPorts.FormattingEnabled = True
        cbPorts.Location = New Point(130, 19)
        cbPorts.Margin = New Padding(2)
        cbPorts.Name = "cbPorts"
        cbPorts.Size = New Size(67, 23)
        cbPorts.TabIndex = 1
        ' 
        ' btConnect
        ' 
        btConnect.Location = New Point(201, 15)
        btConnect.Margin = New Padding(2)
        btConnect.Name = "btConnect"
        btConnect.Size = New Size(80, 31)
        btConnect.TabIndex = 2
        btConnect.Text = "Connect"
        btConnect.UseVisualStyleBackColor = True
        ' 
        ' rtbConsole
        ' 
        rtbConsole.Location = New Point(316, 101)
        rtbConsole.Margin = New Padding(2)
        rtbConsole.Name = "rtbConsole"
        rtbConsole.Size = New Size(234, 151)
        rtbConsole.TabIndex = 3
        rtbConsole.Text = ""
        ' 
        ' btSend
        ' 
        btSend.Location = New Point(120, 3)
        btSend.Margin = New Padding(2)
        btSend.Name = "btSend"
        btSend.Size = New Size(61, 28)
        btSend.TabIndex = 4
        btSend.Text = "Send"
        btSend.UseVisualStyleBackColor = True
        ' 
        ' txtCommand
        ' 
        txtCommand.Location = New Point(2, 32)
        txtCommand.Margin = New Padding(2)
        txtCommand.Name = "txtCommand"
        txtCommand.Size = New Size(234, 23)
        txtCommand.TabIndex = 5
        ' 
        ' lbxGcode
        ' 
        lbxGcode.DrawMode = DrawMode.OwnerDrawFixed
        lbxGcode.FormattingEnabled = True
        lbxGcode.Location = New Point(3, 51)
        lbxGcode.Margin = New Padding(2)
        lbxGcode.Name = "lbxGcode"
        lbxGcode.Size = New Size(280, 308)
        lbxGcode.TabIndex = 6
        ' 
        ' btRun
        ' 
        btRun.Location = New Point(61, 19)
        btRun.Margin = New Padding(2)
        btRun.Name = "btRun"
        btRun.Size = New Size(65, 24)
        btRun.TabIndex = 9
        btRun.Text = "Run"
        btRun.UseVisualStyleBackColor = True
        ' 
        ' btStop
        ' 
        btStop.ForeColor = Color.Crimson
        btStop.Location = New Point(130, 20)
        btStop.Margin = New Padding(2)
        btStop.Name = "btStop"
        btStop.Size = New Size(151, 22)
        btStop.TabIndex = 10
        btStop.Text = "Pause/Stop"
        btStop.UseVisualStyleBackColor = True
        ' 
        ' pic3d
        ' 
        pic3d.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        pic3d.Location = New Point(559, 81)
        pic3d.Name = "pic3d"
        pic3d.Size = New Size(523, 617)
        pic3d.TabIndex = 11
        pic3d.TabStop = False
        ' 
        ' lbWireLength
        ' 
        lbWireLength.AutoSize = True
        lbWireLength.Location = New Point(559, 52)
        lbWireLength.Name = "lbWireLength"
        lbWireLength.Size = New Size(104, 15)
        lbWireLength.TabIndex = 12
        lbWireLength.Text = "Wire Length (mm)"
        ' 
        ' lbWingLength
        ' 
        lbWingLength.AutoSize = True
        lbWingLength.Location = New Point(731, 52)
        lbWingLength.Name = "lbWingLength"
        lbWingLength.Size = New Size(108, 15)
        lbWingLength.TabIndex = 13
        lbWingLength.Text = "Wing Length (mm)"
        ' 
        ' btSetZero
        ' 
        btSetZero.Location = New Point(16, 82)
        btSetZero.Name = "btSetZero"
        btSetZero.Size = New Size(72, 39)
        btSetZero.TabIndex = 14
        btSetZero.Text = "Zero XYAZ"
        btSetZero.UseVisualStyleBackColor = True
        ' 
        ' btXminus
        ' 
        btXminus.Location = New Point(48, 86)
        btXminus.Name = "btXminus"
        btXminus.Size = New Size(40, 40)
        btXminus.TabIndex = 15
        btXminus.Text = "X-"
        btXminus.UseVisualStyleBackColor = True
        ' 
        ' btXplus
        ' 
        btXplus.Location = New Point(125, 87)
        btXplus.Name = "btXplus"
        btXplus.Size = New Size(40, 40)
        btXplus.TabIndex = 16
        btXplus.Text = "X+"
        btXplus.UseVisualStyleBackColor = True
        ' 
        ' btYplus
        ' 
        btYplus.Location = New Point(87, 49)
        btYplus.Name = "btYplus"
        btYplus.Size = New Size(40, 40)
        btYplus.TabIndex = 17
        btYplus.Text = "Y+"
        btYplus.UseVisualStyleBackColor = True
        ' 
        ' btYminus
        ' 
        btYminus.Location = New Point(86, 125)
        btYminus.Name = "btYminus"
        btYminus.Size = New Size(40, 40)
        btYminus.TabIndex = 18
        btYminus.Text = "Y-"
        btYminus.UseVisualStyleBackColor = True
        ' 
        ' txtDroX
        ' 
        txtDroX.Font = New Font("Segoe UI", 16F)
        txtDroX.Location = New Point(110, 3)
        txtDroX.Name = "txtDroX"
        txtDroX.Size = New Size(121, 36)
        txtDroX.TabIndex = 19
        ' 
        ' txtDroY
        ' 
        txtDroY.Font = New Font("Segoe UI", 16F)
        txtDroY.Location = New Point(110, 43)
        txtDroY.Name = "txtDroY"
        txtDroY.Size = New Size(121, 36)
        txtDroY.TabIndex = 20
        ' 
        ' txtDroZ
        ' 
        txtDroZ.Font = New Font("Segoe UI", 16F)
        txtDroZ.Location = New Point(110, 127)
        txtDroZ.Name = "txtDroZ"
        txtDroZ.Size = New Size(121, 36)
        txtDroZ.TabIndex = 22
        ' 
        ' txtDroA
        ' 
        txtDroA.Font = New Font("Segoe UI", 16F)
        txtDroA.Location = New Point(110, 85)
        txtDroA.Name = "txtDroA"
        txtDroA.Size = New Size(121, 36)
        txtDroA.TabIndex = 21
        ' 
        ' TextBox1
        ' 
        TextBox1.BorderStyle = BorderStyle.None
        TextBox1.Font = New Font("Segoe UI", 20F)
        TextBox1.Location = New Point(16, 25)
        TextBox1.Multiline = True
        TextBox1.Name = "TextBox1"
        TextBox1.ReadOnly = True
        TextBox1.Size = New Size(81, 40)
        TextBox1.TabIndex = 23
        TextBox1.Text = "DRO"
        ' 
        ' Panel1
        ' 
        Panel1.BorderStyle = BorderStyle.FixedSingle
        Panel1.Controls.Add(btSetZero)
        Panel1.Controls.Add(TextBox1)
        Panel1.Controls.Add(txtDroZ)
        Panel1.Controls.Add(txtDroA)
        Panel1.Controls.Add(txtDroY)
        Panel1.Controls.Add(txtDroX)
        Panel1.Location = New Point(313, 257)
        Panel1.Name = "Panel1"
        Panel1.Size = New Size(240, 174)
        Panel1.TabIndex = 24
        ' 
        ' btYZminus
        ' 
        btYZminus.Location = New Point(264, 126)
        btYZminus.Name = "btYZminus"
        btYZminus.Size = New Size(40, 40)
        btYZminus.TabIndex = 28
        btYZminus.Text = "YZ-"
        btYZminus.UseVisualStyleBackColor = True
        ' 
        ' btYZplus
        ' 
        btYZplus.Location = New Point(264, 48)
        btYZplus.Name = "btYZplus"
        btYZplus.Size = New Size(40, 40)
        btYZplus.TabIndex = 27
        btYZplus.Text = "YZ+"
        btYZplus.UseVisualStyleBackColor = True
        ' 
        ' btXAplus
        ' 
        btXAplus.Location = New Point(303, 86)
        btXAplus.Name = "btXAplus"
        btXAplus.Size = New Size(40, 40)
        btXAplus.TabIndex = 26
        btXAplus.Text = "XA+"
        btXAplus.UseVisualStyleBackColor = True
        ' 
        ' btXAminus
        ' 
        btXAminus.Location = New Point(225, 86)
        btXAminus.Name = "btXAminus"
        btXAminus.Size = New Size(40, 40)
        btXAminus.TabIndex = 25
        btXAminus.Text = "XA-"
        btXAminus.UseVisualStyleBackColor = True
        ' 
        ' btZminus
        ' 
        btZminus.Location = New Point(425, 125)
        btZminus.Name = "btZminus"
        btZminus.Size = New Size(40, 40)
        btZminus.TabIndex = 32
        btZminus.Text = "Z-"
        btZminus.UseVisualStyleBackColor = True
        ' 
        ' btZplus
        ' 
        btZplus.Location = New Point(426, 49)
        btZplus.Name = "btZplus"
        btZplus.Size = New Size(40, 40)
        btZplus.TabIndex = 31
        btZplus.Text = "Z+"
        btZplus.UseVisualStyleBackColor = True
        ' 
        ' btAplus
        ' 
        btAplus.Location = New Point(463, 87)
        btAplus.Name = "btAplus"
        btAplus.Size = New Size(40, 40)
        btAplus.TabIndex = 30
        btAplus.Text = "A+"
        btAplus.UseVisualStyleBackColor = True
        ' 
        ' btAminus
        ' 
        btAminus.Location = New Point(387, 86)
        btAminus.Name = "btAminus"
        btAminus.Size = New Size(40, 40)
        btAminus.TabIndex = 29
        btAminus.Text = "A-"
        btAminus.UseVisualStyleBackColor = True
        ' 
        ' Label1
        ' 
        Label1.AutoSize = True
        Label1.Location = New Point(225, 5)
        Label1.Name = "Label1"
        Label1.Size = New Size(98, 15)
        Label1.TabIndex = 33
        Label1.Text = "Speed (mm/min)"
        ' 
        ' txtFeedrate
        ' 
        txtFeedrate.Location = New Point(322, 2)
        txtFeedrate.Name = "txtFeedrate"
        txtFeedrate.Size = New Size(43, 23)
        txtFeedrate.TabIndex = 34
        txtFeedrate.Text = "100"
        ' 
        ' txtDistance
        ' 
        txtDistance.Location = New Point(149, 2)
        txtDistance.Name = "txtDistance"
        txtDistance.Size = New Size(43, 23)
        txtDistance.TabIndex = 36
        txtDistance.Text = "10"
        ' 
        ' Label2
        ' 
        Label2.AutoSize = True
        Label2.Location = New Point(61, 5)
        Label2.Name = "Label2"
        Label2.Size = New Size(85, 15)
        Label2.TabIndex = 35
        Label2.Text = "Distance (mm)"
        ' 
        ' btGotoZero
        ' 
        btGotoZero.Location = New Point(264, 87)
        btGotoZero.Name = "btGotoZero"
        btGotoZero.Size = New Size(40, 40)
        btGotoZero.TabIndex = 37
        btGotoZero.Text = "0"
        btGotoZero.UseVisualStyleBackColor = True
        ' 
        ' btHotWire
        ' 
        btHotWire.Location = New Point(58, 4)
        btHotWire.Name = "btHotWire"
        btHotWire.Size = New Size(118, 38)
        btHotWire.TabIndex = 38
        btHotWire.Text = "START HEATER"
        btHotWire.UseVisualStyleBackColor = True
        ' 
        ' txtHotWire
        ' 
        txtHotWire.Location = New Point(299, 13)
        txtHotWire.Name = "txtHotWire"
        txtHotWire.Size = New Size(43, 23)
        txtHotWire.TabIndex = 40
        txtHotWire.Text = "140"
        ' 
        ' Label3
        ' 
        Label3.AutoSize = True
        Label3.Location = New Point(198, 16)
        Label3.Name = "Label3"
        Label3.Size = New Size(95, 15)
        Label3.TabIndex = 39
        Label3.Text = "hotWire (0-1000)"
        ' 
        ' Label4
        ' 
        Label4.AutoSize = True
        Label4.Location = New Point(16, 10)
        Label4.Name = "Label4"
        Label4.Size = New Size(50, 15)
        Label4.TabIndex = 41
        Label4.Text = "Console"
        ' 
        ' Panel2
        ' 
        Panel2.BorderStyle = BorderStyle.FixedSingle
        Panel2.Controls.Add(Label4)
        Panel2.Controls.Add(txtCommand)
        Panel2.Controls.Add(btSend)
        Panel2.Location = New Point(313, 41)
        Panel2.Name = "Panel2"
        Panel2.Size = New Size(240, 246)
        Panel2.TabIndex = 42
        ' 
        ' Panel3
        ' 
        Panel3.BorderStyle = BorderStyle.FixedSingle
        Panel3.Controls.Add(txtVerticalAngle)
        Panel3.Controls.Add(Label9)
        Panel3.Controls.Add(Label5)
        Panel3.Controls.Add(btGotoZero)
        Panel3.Controls.Add(txtDistance)
        Panel3.Controls.Add(Label2)
        Panel3.Controls.Add(txtFeedrate)
        Panel3.Controls.Add(Label1)
        Panel3.Controls.Add(btZminus)
        Panel3.Controls.Add(btZplus)
        Panel3.Controls.Add(btAplus)
        Panel3.Controls.Add(btAminus)
        Panel3.Controls.Add(btYZminus)
        Panel3.Controls.Add(btYZplus)
        Panel3.Controls.Add(btXAplus)
        Panel3.Controls.Add(btXAminus)
        Panel3.Controls.Add(btYminus)
        Panel3.Controls.Add(btYplus)
        Panel3.Controls.Add(btXplus)
        Panel3.Controls.Add(btXminus)
        Panel3.Location = New Point(7, 470)
        Panel3.Name = "Panel3"
        Panel3.Size = New Size(546, 172)
        Panel3.TabIndex = 43
        ' 
        ' txtVerticalAngle
        ' 
        txtVerticalAngle.Location = New Point(493, 3)
        txtVerticalAngle.Name = "txtVerticalAngle"
        txtVerticalAngle.Size = New Size(40, 23)
        txtVerticalAngle.TabIndex = 40
        txtVerticalAngle.Text = "0"
        ' 
        ' Label9
        ' 
        Label9.AutoSize = True
        Label9.Location = New Point(385, 5)
        Label9.Name = "Label9"
        Label9.Size = New Size(102, 15)
        Label9.TabIndex = 39
        Label9.Text = "1/2 dihedral angle"
        ' 
        ' Label5
        ' 
        Label5.AutoSize = True
        Label5.Location = New Point(5, 5)
        Label5.Name = "Label5"
        Label5.Size = New Size(25, 15)
        Label5.TabIndex = 38
        Label5.Text = "Jog"
        ' 
        ' Panel4
        ' 
        Panel4.BorderStyle = BorderStyle.FixedSingle
        Panel4.Controls.Add(Label6)
        Panel4.Controls.Add(txtHotWire)
        Panel4.Controls.Add(Label3)
        Panel4.Controls.Add(btHotWire)
        Panel4.Location = New Point(7, 645)
        Panel4.Name = "Panel4"
        Panel4.Size = New Size(400, 50)
        Panel4.TabIndex = 44
        ' 
        ' Label6
        ' 
        Label6.AutoSize = True
        Label6.Location = New Point(3, 16)
        Label6.Name = "Label6"
        Label6.Size = New Size(42, 15)
        Label6.TabIndex = 39
        Label6.Text = "Heater"
        ' 
        ' Panel5
        ' 
        Panel5.BorderStyle = BorderStyle.FixedSingle
        Panel5.Controls.Add(Label7)
        Panel5.Controls.Add(btStop)
        Panel5.Controls.Add(btRun)
        Panel5.Controls.Add(lbxGcode)
        Panel5.Location = New Point(7, 101)
        Panel5.Name = "Panel5"
        Panel5.Size = New Size(287, 363)
        Panel5.TabIndex = 45
        ' 
        ' Label7
        ' 
        Label7.AutoSize = True
        Label7.Location = New Point(6, 24)
        Label7.Name = "Label7"
        Label7.Size = New Size(41, 15)
        Label7.TabIndex = 11
        Label7.Text = "Gcode"
        ' 
        ' Panel6
        ' 
        Panel6.BorderStyle = BorderStyle.FixedSingle
        Panel6.Controls.Add(Label8)
        Panel6.Controls.Add(btConnect)
        Panel6.Controls.Add(cbPorts)
        Panel6.Controls.Add(btScan)
        Panel6.Location = New Point(7, 41)
        Panel6.Name = "Panel6"
        Panel6.Size = New Size(287, 54)
        Panel6.TabIndex = 46
        ' 
        ' Label8
        ' 
        Label8.AutoSize = True
        Label8.Location = New Point(6, 23)
        Label8.Name = "Label8"
        Label8.Size = New Size(50, 15)
        Label8.TabIndex = 12
        Label8.Text = "FluidNC"
        ' 
        ' txtWireLength
        ' 
        txtWireLength.Location = New Point(669, 49)
        txtWireLength.Name = "txtWireLength"
        txtWireLength.Size = New Size(50, 23)
        txtWireLength.TabIndex = 47
        txtWireLength.Text = "800"
        ' 
        ' txtWingLength
        ' 
        txtWingLength.Location = New Point(845, 48)
        txtWingLength.Name = "txtWingLength"
        txtWingLength.Size = New Size(74, 23)
        txtWingLength.TabIndex = 48
        txtWingLength.Text = "400"
        ' 
        ' Label10
        ' 
        Label10.AutoSize = True
        Label10.Location = New Point(10, 16)
        Label10.Name = "Label10"
        Label10.Size = New Size(55, 15)
        Label10.TabIndex = 41
        Label10.Text = "FeedRate"
        ' 
        ' Panel7
        ' 
        Panel7.BorderStyle = BorderStyle.FixedSingle
        Panel7.Controls.Add(txtFeed)
        Panel7.Controls.Add(Label10)
        Panel7.Location = New Point(413, 645)
        Panel7.Name = "Panel7"
        Panel7.Size = New Size(140, 50)
        Panel7.TabIndex = 49
        ' 
        ' txtFeed
        ' 
        txtFeed.Location = New Point(69, 13)
        txtFeed.Name = "txtFeed"
        txtFeed.Size = New Size(62, 23)
        txtFeed.TabIndex = 42
        txtFeed.Text = "100"
        ' 
        ' menu
        ' 
        menu.Items.AddRange(New ToolStripItem() {ToolStripMenuItem1})
        menu.Location = New Point(0, 0)
        menu.Name = "menu"
        menu.Size = New Size(1094, 24)
        menu.TabIndex = 50
        menu.Text = "menu"
        ' 
        ' ToolStripMenuItem1
        ' 
        ToolStripMenuItem1.DropDownItems.AddRange(New ToolStripItem() {menuOpen, menuOpenSwap})
        ToolStripMenuItem1.Name = "ToolStripMenuItem1"
        ToolStripMenuItem1.Size = New Size(37, 20)
        ToolStripMenuItem1.Text = "File"
        ' 
        ' menuOpen
        ' 
        menuOpen.Name = "menuOpen"
        menuOpen.Size = New Size(235, 22)
        menuOpen.Text = "Open Gcode File"
        ' 
        ' menuOpenSwap
        ' 
        menuOpenSwap.Name = "menuOpenSwap"
        menuOpenSwap.Size = New Size(235, 22)
        menuOpenSwap.Text = "Open Gcode and Swap motors"
        ' 
        ' ToolStripMenuItem2
        ' 
        ToolStripMenuItem2.Name = "ToolStripMenuItem2"
        ToolStripMenuItem2.Size = New Size(32, 19)
        ' 
        ' GcodeStreamer
        ' 
        AutoScaleDimensions = New SizeF(7F, 15F)
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(1094, 700)
        Controls.Add(Panel7)
        Controls.Add(txtWingLength)
        Controls.Add(txtWireLength)
        Controls.Add(Panel6)
        Controls.Add(Panel3)
        Controls.Add(Panel1)
        Controls.Add(lbWingLength)
        Controls.Add(lbWireLength)
        Controls.Add(pic3d)
        Controls.Add(rtbConsole)
        Controls.Add(Panel4)
        Controls.Add(Panel2)
        Controls.Add(Panel5)
        Controls.Add(menu)
        Margin = New Padding(2)
        Name = "GcodeStreamer"
        Text = "hoWiGS"
        CType(pic3d, ComponentModel.ISupportInitialize).EndInit()
        Panel1.ResumeLayout(False)
        Panel1.PerformLayout()
        Panel2.ResumeLayout(False)
        Panel2.PerformLayout()
        Panel3.ResumeLayout(False)
        Panel3.PerformLayout()
        Panel4.ResumeLayout(False)
        Panel4.PerformLayout()
        Panel5.ResumeLayout(False)
        Panel5.PerformLayout()
        Panel6.ResumeLayout(False)
        Panel6.PerformLayout()
        Panel7.ResumeLayout(False)
        Panel7.PerformLayout()
        menu.ResumeLayout(False)
        menu.PerformLayout()
        ResumeLayout(False)
        PerformLayout()
    End Sub

    Friend WithEvents btScan As Button
    Friend WithEvents cbPorts As ComboBox
    Friend WithEvents btConnect As Button
    Friend WithEvents rtbConsole As RichTextBox
    Friend WithEvents btSend As Button
    Friend WithEvents txtCommand As TextBox
    Friend WithEvents lbxGcode As ListBox
    Friend WithEvents btRun As Button
    Friend WithEvents btStop As Button
    Friend WithEvents pic3d As PictureBox
    Friend WithEvents lbWireLength As Label
    Friend WithEvents lbWingLength As Label
    Friend WithEvents tmrStatus As Timer
    Friend WithEvents btSetZero As Button
    Friend WithEvents btXminus As Button
    Friend WithEvents btXplus As Button
    Friend WithEvents btYplus As Button
    Friend WithEvents btYminus As Button
    Friend WithEvents tmrJog As Timer
    Friend WithEvents txtDroX As TextBox
    Friend WithEvents txtDroY As TextBox
    Friend WithEvents txtDroZ As TextBox
    Friend WithEvents txtDroA As TextBox
    Friend WithEvents TextBox1 As TextBox
    Friend WithEvents Panel1 As Panel
    Friend WithEvents btYZminus As Button
    Friend WithEvents btYZplus As Button
    Friend WithEvents btXAplus As Button
    Friend WithEvents btXAminus As Button
    Friend WithEvents btZminus As Button
    Friend WithEvents btZplus As Button
    Friend WithEvents btAplus As Button
    Friend WithEvents btAminus As Button
    Friend WithEvents Label1 As Label
    Friend WithEvents txtFeedrate As TextBox
    Friend WithEvents txtDistance As TextBox
    Friend WithEvents Label2 As Label
    Friend WithEvents btGotoZero As Button
    Friend WithEvents btHotWire As Button
    Friend WithEvents txtHotWire As TextBox
    Friend WithEvents Label3 As Label
    Friend WithEvents Label4 As Label
    Friend WithEvents Panel2 As Panel
    Friend WithEvents Panel3 As Panel
    Friend WithEvents Label5 As Label
    Friend WithEvents Panel4 As Panel
    Friend WithEvents Label6 As Label
    Friend WithEvents Panel5 As Panel
    Friend WithEvents Label7 As Label
    Friend WithEvents Panel6 As Panel
    Friend WithEvents Label8 As Label
    Friend WithEvents txtWireLength As TextBox
    Friend WithEvents txtWingLength As TextBox
    Friend WithEvents txtVerticalAngle As TextBox
    Friend WithEvents Label9 As Label
    Friend WithEvents Label10 As Label
    Friend WithEvents Panel7 As Panel
    Friend WithEvents txtFeed As TextBox
    Friend WithEvents menu As MenuStrip
    Friend WithEvents ToolStripMenuItem1 As ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem2 As ToolStripMenuItem
    Friend WithEvents menuOpen As ToolStripMenuItem
    Friend WithEvents menuOpenSwap As ToolStripMenuItem

End Class
