<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form1
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Form1))
        Me.ToolStrip1 = New System.Windows.Forms.ToolStrip
        Me.ButtonAbort = New System.Windows.Forms.ToolStripButton
        Me.ToolStripSeparator3 = New System.Windows.Forms.ToolStripSeparator
        Me.ButtonConnect = New System.Windows.Forms.ToolStripButton
        Me.ButtonOpenHexFile = New System.Windows.Forms.ToolStripButton
        Me.ButtonSaveHexFile = New System.Windows.Forms.ToolStripButton
        Me.ButtonClearMem = New System.Windows.Forms.ToolStripButton
        Me.ButtonWrite = New System.Windows.Forms.ToolStripButton
        Me.ToolStripSeparator4 = New System.Windows.Forms.ToolStripSeparator
        Me.ButtonGo = New System.Windows.Forms.ToolStripButton
        Me.cbxDataEE = New System.Windows.Forms.CheckBox
        Me.StatusStrip1 = New System.Windows.Forms.StatusStrip
        Me.Status = New System.Windows.Forms.ToolStripStatusLabel
        Me.FWversion = New System.Windows.Forms.ToolStripStatusLabel
        Me.Version = New System.Windows.Forms.ToolStripStatusLabel
        Me.Cm_DevList = New System.Windows.Forms.ComboBox
        Me.Label2 = New System.Windows.Forms.Label
        Me.txtBox = New System.Windows.Forms.TextBox
        Me.cbxLog = New System.Windows.Forms.CheckBox
        Me.btnClear = New System.Windows.Forms.Button
        Me.RadioButtonUSB = New System.Windows.Forms.RadioButton
        Me.RadioButtonTCP = New System.Windows.Forms.RadioButton
        Me.Label3 = New System.Windows.Forms.Label
        Me.Label4 = New System.Windows.Forms.Label
        Me.IPport = New System.Windows.Forms.TextBox
        Me.IPnumber = New System.Windows.Forms.TextBox
        Me.Serialports = New System.Windows.Forms.ComboBox
        Me.ToolStrip1.SuspendLayout()
        Me.StatusStrip1.SuspendLayout()
        Me.SuspendLayout()
        '
        'ToolStrip1
        '
        Me.ToolStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ButtonAbort, Me.ToolStripSeparator3, Me.ButtonConnect, Me.ButtonOpenHexFile, Me.ButtonSaveHexFile, Me.ButtonClearMem, Me.ButtonWrite, Me.ToolStripSeparator4, Me.ButtonGo})
        Me.ToolStrip1.Location = New System.Drawing.Point(0, 0)
        Me.ToolStrip1.Name = "ToolStrip1"
        Me.ToolStrip1.Size = New System.Drawing.Size(537, 29)
        Me.ToolStrip1.Stretch = True
        Me.ToolStrip1.TabIndex = 0
        Me.ToolStrip1.Text = "ToolStrip1"
        '
        'ButtonAbort
        '
        Me.ButtonAbort.AutoSize = False
        Me.ButtonAbort.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.ButtonAbort.Image = CType(resources.GetObject("ButtonAbort.Image"), System.Drawing.Image)
        Me.ButtonAbort.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.ButtonAbort.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.ButtonAbort.Name = "ButtonAbort"
        Me.ButtonAbort.Size = New System.Drawing.Size(28, 26)
        Me.ButtonAbort.ToolTipText = "Abort Operation"
        '
        'ToolStripSeparator3
        '
        Me.ToolStripSeparator3.Name = "ToolStripSeparator3"
        Me.ToolStripSeparator3.Size = New System.Drawing.Size(6, 29)
        '
        'ButtonConnect
        '
        Me.ButtonConnect.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.ButtonConnect.Image = CType(resources.GetObject("ButtonConnect.Image"), System.Drawing.Image)
        Me.ButtonConnect.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.ButtonConnect.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.ButtonConnect.Name = "ButtonConnect"
        Me.ButtonConnect.Size = New System.Drawing.Size(28, 26)
        Me.ButtonConnect.ToolTipText = "Connect to Device"
        '
        'ButtonOpenHexFile
        '
        Me.ButtonOpenHexFile.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.ButtonOpenHexFile.Image = CType(resources.GetObject("ButtonOpenHexFile.Image"), System.Drawing.Image)
        Me.ButtonOpenHexFile.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.ButtonOpenHexFile.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.ButtonOpenHexFile.Name = "ButtonOpenHexFile"
        Me.ButtonOpenHexFile.Size = New System.Drawing.Size(28, 26)
        Me.ButtonOpenHexFile.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText
        Me.ButtonOpenHexFile.ToolTipText = "Open HEX file"
        '
        'ButtonSaveHexFile
        '
        Me.ButtonSaveHexFile.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.ButtonSaveHexFile.Image = CType(resources.GetObject("ButtonSaveHexFile.Image"), System.Drawing.Image)
        Me.ButtonSaveHexFile.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.ButtonSaveHexFile.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.ButtonSaveHexFile.Name = "ButtonSaveHexFile"
        Me.ButtonSaveHexFile.Size = New System.Drawing.Size(28, 26)
        Me.ButtonSaveHexFile.ToolTipText = "Save HEX file"
        '
        'ButtonClearMem
        '
        Me.ButtonClearMem.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.ButtonClearMem.Image = CType(resources.GetObject("ButtonClearMem.Image"), System.Drawing.Image)
        Me.ButtonClearMem.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.ButtonClearMem.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.ButtonClearMem.Name = "ButtonClearMem"
        Me.ButtonClearMem.Size = New System.Drawing.Size(28, 26)
        Me.ButtonClearMem.ToolTipText = "Clear memory"
        '
        'ButtonWrite
        '
        Me.ButtonWrite.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.ButtonWrite.Enabled = False
        Me.ButtonWrite.Image = CType(resources.GetObject("ButtonWrite.Image"), System.Drawing.Image)
        Me.ButtonWrite.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.ButtonWrite.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.ButtonWrite.Name = "ButtonWrite"
        Me.ButtonWrite.Size = New System.Drawing.Size(28, 26)
        Me.ButtonWrite.ToolTipText = "Write Device"
        '
        'ToolStripSeparator4
        '
        Me.ToolStripSeparator4.Name = "ToolStripSeparator4"
        Me.ToolStripSeparator4.Size = New System.Drawing.Size(6, 29)
        '
        'ButtonGo
        '
        Me.ButtonGo.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.ButtonGo.Image = CType(resources.GetObject("ButtonGo.Image"), System.Drawing.Image)
        Me.ButtonGo.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.ButtonGo.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.ButtonGo.Name = "ButtonGo"
        Me.ButtonGo.Size = New System.Drawing.Size(28, 26)
        Me.ButtonGo.ToolTipText = "Normal Execution Mode"
        '
        'cbxDataEE
        '
        Me.cbxDataEE.AutoSize = True
        Me.cbxDataEE.Location = New System.Drawing.Point(309, 153)
        Me.cbxDataEE.Name = "cbxDataEE"
        Me.cbxDataEE.Size = New System.Drawing.Size(66, 17)
        Me.cbxDataEE.TabIndex = 3
        Me.cbxDataEE.Text = "Data EE"
        Me.cbxDataEE.UseVisualStyleBackColor = True
        Me.cbxDataEE.Visible = False
        '
        'StatusStrip1
        '
        Me.StatusStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.Status, Me.FWversion, Me.Version})
        Me.StatusStrip1.Location = New System.Drawing.Point(0, 436)
        Me.StatusStrip1.Name = "StatusStrip1"
        Me.StatusStrip1.Size = New System.Drawing.Size(537, 24)
        Me.StatusStrip1.TabIndex = 5
        '
        'Status
        '
        Me.Status.BorderSides = CType((((System.Windows.Forms.ToolStripStatusLabelBorderSides.Left Or System.Windows.Forms.ToolStripStatusLabelBorderSides.Top) _
                    Or System.Windows.Forms.ToolStripStatusLabelBorderSides.Right) _
                    Or System.Windows.Forms.ToolStripStatusLabelBorderSides.Bottom), System.Windows.Forms.ToolStripStatusLabelBorderSides)
        Me.Status.BorderStyle = System.Windows.Forms.Border3DStyle.SunkenOuter
        Me.Status.Name = "Status"
        Me.Status.Size = New System.Drawing.Size(445, 19)
        Me.Status.Spring = True
        Me.Status.Text = "Status"
        Me.Status.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'FWversion
        '
        Me.FWversion.BorderSides = CType((((System.Windows.Forms.ToolStripStatusLabelBorderSides.Left Or System.Windows.Forms.ToolStripStatusLabelBorderSides.Top) _
                    Or System.Windows.Forms.ToolStripStatusLabelBorderSides.Right) _
                    Or System.Windows.Forms.ToolStripStatusLabelBorderSides.Bottom), System.Windows.Forms.ToolStripStatusLabelBorderSides)
        Me.FWversion.BorderStyle = System.Windows.Forms.Border3DStyle.SunkenOuter
        Me.FWversion.Name = "FWversion"
        Me.FWversion.Size = New System.Drawing.Size(28, 19)
        Me.FWversion.Text = "NA"
        '
        'Version
        '
        Me.Version.BorderSides = CType((((System.Windows.Forms.ToolStripStatusLabelBorderSides.Left Or System.Windows.Forms.ToolStripStatusLabelBorderSides.Top) _
                    Or System.Windows.Forms.ToolStripStatusLabelBorderSides.Right) _
                    Or System.Windows.Forms.ToolStripStatusLabelBorderSides.Bottom), System.Windows.Forms.ToolStripStatusLabelBorderSides)
        Me.Version.BorderStyle = System.Windows.Forms.Border3DStyle.SunkenOuter
        Me.Version.Name = "Version"
        Me.Version.Size = New System.Drawing.Size(49, 19)
        Me.Version.Text = "version"
        '
        'Cm_DevList
        '
        Me.Cm_DevList.Enabled = False
        Me.Cm_DevList.FormattingEnabled = True
        Me.Cm_DevList.Location = New System.Drawing.Point(116, 154)
        Me.Cm_DevList.Name = "Cm_DevList"
        Me.Cm_DevList.Size = New System.Drawing.Size(150, 21)
        Me.Cm_DevList.TabIndex = 8
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(14, 157)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(87, 13)
        Me.Label2.TabIndex = 9
        Me.Label2.Text = "BELBEREX device"
        '
        'txtBox
        '
        Me.txtBox.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtBox.BackColor = System.Drawing.Color.Yellow
        Me.txtBox.Location = New System.Drawing.Point(0, 230)
        Me.txtBox.Multiline = True
        Me.txtBox.Name = "txtBox"
        Me.txtBox.ReadOnly = True
        Me.txtBox.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.txtBox.Size = New System.Drawing.Size(537, 203)
        Me.txtBox.TabIndex = 17
        '
        'cbxLog
        '
        Me.cbxLog.AutoSize = True
        Me.cbxLog.Location = New System.Drawing.Point(309, 198)
        Me.cbxLog.Name = "cbxLog"
        Me.cbxLog.Size = New System.Drawing.Size(170, 17)
        Me.cbxLog.TabIndex = 18
        Me.cbxLog.Text = "Enable communication logging"
        Me.cbxLog.UseVisualStyleBackColor = True
        Me.cbxLog.Visible = False
        '
        'btnClear
        '
        Me.btnClear.Location = New System.Drawing.Point(14, 194)
        Me.btnClear.Name = "btnClear"
        Me.btnClear.Size = New System.Drawing.Size(143, 23)
        Me.btnClear.TabIndex = 19
        Me.btnClear.Text = "Clear yellow message box"
        Me.btnClear.UseVisualStyleBackColor = True
        '
        'RadioButtonUSB
        '
        Me.RadioButtonUSB.AutoSize = True
        Me.RadioButtonUSB.Checked = True
        Me.RadioButtonUSB.Location = New System.Drawing.Point(11, 50)
        Me.RadioButtonUSB.Name = "RadioButtonUSB"
        Me.RadioButtonUSB.Size = New System.Drawing.Size(47, 17)
        Me.RadioButtonUSB.TabIndex = 39
        Me.RadioButtonUSB.TabStop = True
        Me.RadioButtonUSB.Text = "USB"
        Me.RadioButtonUSB.UseVisualStyleBackColor = True
        '
        'RadioButtonTCP
        '
        Me.RadioButtonTCP.AutoSize = True
        Me.RadioButtonTCP.Location = New System.Drawing.Point(11, 84)
        Me.RadioButtonTCP.Name = "RadioButtonTCP"
        Me.RadioButtonTCP.Size = New System.Drawing.Size(61, 17)
        Me.RadioButtonTCP.TabIndex = 38
        Me.RadioButtonTCP.TabStop = True
        Me.RadioButtonTCP.Text = "TCP/IP"
        Me.RadioButtonTCP.UseVisualStyleBackColor = True
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(80, 111)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(29, 13)
        Me.Label3.TabIndex = 37
        Me.Label3.Text = "&Port:"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(80, 87)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(20, 13)
        Me.Label4.TabIndex = 36
        Me.Label4.Text = "&IP:"
        '
        'IPport
        '
        Me.IPport.Location = New System.Drawing.Point(142, 108)
        Me.IPport.Name = "IPport"
        Me.IPport.Size = New System.Drawing.Size(43, 20)
        Me.IPport.TabIndex = 35
        Me.IPport.Text = "10001"
        '
        'IPnumber
        '
        Me.IPnumber.Location = New System.Drawing.Point(142, 84)
        Me.IPnumber.Name = "IPnumber"
        Me.IPnumber.Size = New System.Drawing.Size(94, 20)
        Me.IPnumber.TabIndex = 34
        Me.IPnumber.Text = "192.168.1."
        '
        'Serialports
        '
        Me.Serialports.FormattingEnabled = True
        Me.Serialports.Location = New System.Drawing.Point(84, 47)
        Me.Serialports.Name = "Serialports"
        Me.Serialports.Size = New System.Drawing.Size(153, 21)
        Me.Serialports.TabIndex = 33
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.AutoSize = True
        Me.ClientSize = New System.Drawing.Size(537, 460)
        Me.Controls.Add(Me.RadioButtonUSB)
        Me.Controls.Add(Me.RadioButtonTCP)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.IPport)
        Me.Controls.Add(Me.IPnumber)
        Me.Controls.Add(Me.Serialports)
        Me.Controls.Add(Me.btnClear)
        Me.Controls.Add(Me.cbxLog)
        Me.Controls.Add(Me.txtBox)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Cm_DevList)
        Me.Controls.Add(Me.StatusStrip1)
        Me.Controls.Add(Me.cbxDataEE)
        Me.Controls.Add(Me.ToolStrip1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "Form1"
        Me.Text = "BELBEREX Flash Programmer"
        Me.ToolStrip1.ResumeLayout(False)
        Me.ToolStrip1.PerformLayout()
        Me.StatusStrip1.ResumeLayout(False)
        Me.StatusStrip1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents ToolStrip1 As System.Windows.Forms.ToolStrip
    Friend WithEvents ButtonOpenHexFile As System.Windows.Forms.ToolStripButton
    Friend WithEvents ButtonSaveHexFile As System.Windows.Forms.ToolStripButton
    Friend WithEvents ButtonClearMem As System.Windows.Forms.ToolStripButton
    Friend WithEvents ButtonAbort As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripSeparator3 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ButtonConnect As System.Windows.Forms.ToolStripButton
    Friend WithEvents ButtonWrite As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripSeparator4 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ButtonGo As System.Windows.Forms.ToolStripButton
    Friend WithEvents cbxDataEE As System.Windows.Forms.CheckBox
    Friend WithEvents StatusStrip1 As System.Windows.Forms.StatusStrip
    Friend WithEvents FWversion As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents Version As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents Status As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents Cm_DevList As System.Windows.Forms.ComboBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents txtBox As System.Windows.Forms.TextBox
    Friend WithEvents cbxLog As System.Windows.Forms.CheckBox
    Friend WithEvents btnClear As System.Windows.Forms.Button
    Friend WithEvents RadioButtonUSB As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButtonTCP As System.Windows.Forms.RadioButton
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents IPport As System.Windows.Forms.TextBox
    Friend WithEvents IPnumber As System.Windows.Forms.TextBox
    Friend WithEvents Serialports As System.Windows.Forms.ComboBox

End Class
