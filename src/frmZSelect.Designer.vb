<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmZSelect
#Region "Windows Form Designer generated code "
	<System.Diagnostics.DebuggerNonUserCode()> Public Sub New()
		MyBase.New()
		'This call is required by the Windows Form Designer.
		InitializeComponent()
	End Sub
	'Form overrides dispose to clean up the component list.
	<System.Diagnostics.DebuggerNonUserCode()> Protected Overloads Overrides Sub Dispose(ByVal Disposing As Boolean)
		If Disposing Then
			If Not components Is Nothing Then
				components.Dispose()
			End If
		End If
		MyBase.Dispose(Disposing)
	End Sub
	'Required by the Windows Form Designer
	Private components As System.ComponentModel.IContainer
	Public ToolTip1 As System.Windows.Forms.ToolTip
	Public WithEvents btnGeo As System.Windows.Forms.Button
	Public WithEvents chkApplyMMCOU As System.Windows.Forms.CheckBox
	Public WithEvents Command1 As System.Windows.Forms.Button
	Public WithEvents chkExplode As System.Windows.Forms.CheckBox
	Public WithEvents chkAll As System.Windows.Forms.CheckBox
	Public WithEvents chkClear As System.Windows.Forms.CheckBox
	Public WithEvents chkInteractive As System.Windows.Forms.CheckBox
	Public WithEvents Frame1 As System.Windows.Forms.GroupBox
	Public WithEvents lstFiles As System.Windows.Forms.ListBox
	Public WithEvents txtStyling As System.Windows.Forms.TextBox
	Public WithEvents btnStyleSerach As System.Windows.Forms.Button
	Public CommonDialogOpen As System.Windows.Forms.OpenFileDialog
	Public CommonDialogSave As System.Windows.Forms.SaveFileDialog
	Public WithEvents btnBrowseSave As System.Windows.Forms.Button
	Public WithEvents btnBrowseSelect As System.Windows.Forms.Button
	Public WithEvents btnGo As System.Windows.Forms.Button
	Public WithEvents txttarget As System.Windows.Forms.TextBox
	Public WithEvents txtSource As System.Windows.Forms.TextBox
	Public WithEvents Label3 As System.Windows.Forms.Label
	Public WithEvents Label2 As System.Windows.Forms.Label
	Public WithEvents Label1 As System.Windows.Forms.Label
	'NOTE: The following procedure is required by the Windows Form Designer
	'It can be modified using the Windows Form Designer.
	'Do not modify it using the code editor.
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
		Me.components = New System.ComponentModel.Container
		Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmZSelect))
		Me.ToolTip1 = New System.Windows.Forms.ToolTip(components)
		Me.btnGeo = New System.Windows.Forms.Button
		Me.Frame1 = New System.Windows.Forms.GroupBox
		Me.chkApplyMMCOU = New System.Windows.Forms.CheckBox
		Me.Command1 = New System.Windows.Forms.Button
		Me.chkExplode = New System.Windows.Forms.CheckBox
		Me.chkAll = New System.Windows.Forms.CheckBox
		Me.chkClear = New System.Windows.Forms.CheckBox
		Me.chkInteractive = New System.Windows.Forms.CheckBox
		Me.lstFiles = New System.Windows.Forms.ListBox
		Me.txtStyling = New System.Windows.Forms.TextBox
		Me.btnStyleSerach = New System.Windows.Forms.Button
		Me.CommonDialogOpen = New System.Windows.Forms.OpenFileDialog
		Me.CommonDialogSave = New System.Windows.Forms.SaveFileDialog
		Me.btnBrowseSave = New System.Windows.Forms.Button
		Me.btnBrowseSelect = New System.Windows.Forms.Button
		Me.btnGo = New System.Windows.Forms.Button
		Me.txttarget = New System.Windows.Forms.TextBox
		Me.txtSource = New System.Windows.Forms.TextBox
		Me.Label3 = New System.Windows.Forms.Label
		Me.Label2 = New System.Windows.Forms.Label
		Me.Label1 = New System.Windows.Forms.Label
		Me.tstLog = New System.Windows.Forms.Button
		Me.Frame1.SuspendLayout()
		Me.SuspendLayout()
		'
		'btnGeo
		'
		Me.btnGeo.BackColor = System.Drawing.SystemColors.Control
		Me.btnGeo.Cursor = System.Windows.Forms.Cursors.Default
		Me.btnGeo.ForeColor = System.Drawing.SystemColors.ControlText
		Me.btnGeo.Location = New System.Drawing.Point(312, 52)
		Me.btnGeo.Name = "btnGeo"
		Me.btnGeo.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.btnGeo.Size = New System.Drawing.Size(145, 17)
		Me.btnGeo.TabIndex = 17
		Me.btnGeo.Text = "Georeference Image"
		Me.btnGeo.UseVisualStyleBackColor = False
		Me.btnGeo.Visible = False
		'
		'Frame1
		'
		Me.Frame1.BackColor = System.Drawing.SystemColors.Control
		Me.Frame1.Controls.Add(Me.chkApplyMMCOU)
		Me.Frame1.Controls.Add(Me.Command1)
		Me.Frame1.Controls.Add(Me.chkExplode)
		Me.Frame1.Controls.Add(Me.chkAll)
		Me.Frame1.Controls.Add(Me.chkClear)
		Me.Frame1.Controls.Add(Me.chkInteractive)
		Me.Frame1.ForeColor = System.Drawing.SystemColors.ControlText
		Me.Frame1.Location = New System.Drawing.Point(12, 160)
		Me.Frame1.Name = "Frame1"
		Me.Frame1.Padding = New System.Windows.Forms.Padding(0)
		Me.Frame1.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Frame1.Size = New System.Drawing.Size(469, 81)
		Me.Frame1.TabIndex = 11
		Me.Frame1.TabStop = False
		Me.Frame1.Text = "Conversion Options"
		'
		'chkApplyMMCOU
		'
		Me.chkApplyMMCOU.BackColor = System.Drawing.SystemColors.Control
		Me.chkApplyMMCOU.Cursor = System.Windows.Forms.Cursors.Default
		Me.chkApplyMMCOU.ForeColor = System.Drawing.Color.Red
		Me.chkApplyMMCOU.Location = New System.Drawing.Point(16, 48)
		Me.chkApplyMMCOU.Name = "chkApplyMMCOU"
		Me.chkApplyMMCOU.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.chkApplyMMCOU.Size = New System.Drawing.Size(313, 17)
		Me.chkApplyMMCOU.TabIndex = 18
		Me.chkApplyMMCOU.Text = "Apply OS MasterMap Change Only Updates"
		Me.chkApplyMMCOU.UseVisualStyleBackColor = False
		Me.chkApplyMMCOU.Visible = False
		'
		'Command1
		'
		Me.Command1.BackColor = System.Drawing.SystemColors.Control
		Me.Command1.Cursor = System.Windows.Forms.Cursors.Default
		Me.Command1.ForeColor = System.Drawing.SystemColors.ControlText
		Me.Command1.Location = New System.Drawing.Point(336, 52)
		Me.Command1.Name = "Command1"
		Me.Command1.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Command1.Size = New System.Drawing.Size(129, 25)
		Me.Command1.TabIndex = 16
		Me.Command1.Text = "Advanced options"
		Me.Command1.UseVisualStyleBackColor = False
		'
		'chkExplode
		'
		Me.chkExplode.BackColor = System.Drawing.SystemColors.Control
		Me.chkExplode.Cursor = System.Windows.Forms.Cursors.Default
		Me.chkExplode.ForeColor = System.Drawing.SystemColors.ControlText
		Me.chkExplode.Location = New System.Drawing.Point(16, 32)
		Me.chkExplode.Name = "chkExplode"
		Me.chkExplode.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.chkExplode.Size = New System.Drawing.Size(201, 17)
		Me.chkExplode.TabIndex = 15
		Me.chkExplode.Text = "Explode CAD Symbology"
		Me.chkExplode.UseVisualStyleBackColor = False
		'
		'chkAll
		'
		Me.chkAll.BackColor = System.Drawing.SystemColors.Control
		Me.chkAll.Cursor = System.Windows.Forms.Cursors.Default
		Me.chkAll.ForeColor = System.Drawing.SystemColors.ControlText
		Me.chkAll.Location = New System.Drawing.Point(16, 16)
		Me.chkAll.Name = "chkAll"
		Me.chkAll.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.chkAll.Size = New System.Drawing.Size(201, 17)
		Me.chkAll.TabIndex = 14
		Me.chkAll.Text = "Convert All Files in Folder"
		Me.chkAll.UseVisualStyleBackColor = False
		'
		'chkClear
		'
		Me.chkClear.BackColor = System.Drawing.SystemColors.Control
		Me.chkClear.Cursor = System.Windows.Forms.Cursors.Default
		Me.chkClear.ForeColor = System.Drawing.SystemColors.ControlText
		Me.chkClear.Location = New System.Drawing.Point(244, 16)
		Me.chkClear.Name = "chkClear"
		Me.chkClear.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.chkClear.Size = New System.Drawing.Size(213, 17)
		Me.chkClear.TabIndex = 13
		Me.chkClear.Text = "Clear Background Folder"
		Me.chkClear.UseVisualStyleBackColor = False
		'
		'chkInteractive
		'
		Me.chkInteractive.BackColor = System.Drawing.SystemColors.Control
		Me.chkInteractive.Cursor = System.Windows.Forms.Cursors.Default
		Me.chkInteractive.ForeColor = System.Drawing.SystemColors.ControlText
		Me.chkInteractive.Location = New System.Drawing.Point(244, 32)
		Me.chkInteractive.Name = "chkInteractive"
		Me.chkInteractive.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.chkInteractive.Size = New System.Drawing.Size(209, 17)
		Me.chkInteractive.TabIndex = 12
		Me.chkInteractive.Text = "Display conversion progress"
		Me.chkInteractive.UseVisualStyleBackColor = False
		'
		'lstFiles
		'
		Me.lstFiles.BackColor = System.Drawing.SystemColors.Window
		Me.lstFiles.Cursor = System.Windows.Forms.Cursors.Default
		Me.lstFiles.ForeColor = System.Drawing.SystemColors.WindowText
		Me.lstFiles.Location = New System.Drawing.Point(512, 28)
		Me.lstFiles.Name = "lstFiles"
		Me.lstFiles.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.lstFiles.Size = New System.Drawing.Size(145, 251)
		Me.lstFiles.TabIndex = 10
		'
		'txtStyling
		'
		Me.txtStyling.AcceptsReturn = True
		Me.txtStyling.BackColor = System.Drawing.SystemColors.Window
		Me.txtStyling.Cursor = System.Windows.Forms.Cursors.IBeam
		Me.txtStyling.ForeColor = System.Drawing.SystemColors.WindowText
		Me.txtStyling.Location = New System.Drawing.Point(8, 132)
		Me.txtStyling.MaxLength = 0
		Me.txtStyling.Name = "txtStyling"
		Me.txtStyling.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.txtStyling.Size = New System.Drawing.Size(449, 23)
		Me.txtStyling.TabIndex = 8
		Me.txtStyling.Text = "Text1"
		'
		'btnStyleSerach
		'
		Me.btnStyleSerach.BackColor = System.Drawing.SystemColors.Control
		Me.btnStyleSerach.Cursor = System.Windows.Forms.Cursors.Default
		Me.btnStyleSerach.ForeColor = System.Drawing.SystemColors.ControlText
		Me.btnStyleSerach.Location = New System.Drawing.Point(460, 132)
		Me.btnStyleSerach.Name = "btnStyleSerach"
		Me.btnStyleSerach.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.btnStyleSerach.Size = New System.Drawing.Size(29, 25)
		Me.btnStyleSerach.TabIndex = 7
		Me.btnStyleSerach.Text = ".."
		Me.btnStyleSerach.UseVisualStyleBackColor = False
		'
		'btnBrowseSave
		'
		Me.btnBrowseSave.BackColor = System.Drawing.SystemColors.Control
		Me.btnBrowseSave.Cursor = System.Windows.Forms.Cursors.Default
		Me.btnBrowseSave.ForeColor = System.Drawing.SystemColors.ControlText
		Me.btnBrowseSave.Location = New System.Drawing.Point(460, 80)
		Me.btnBrowseSave.Name = "btnBrowseSave"
		Me.btnBrowseSave.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.btnBrowseSave.Size = New System.Drawing.Size(29, 25)
		Me.btnBrowseSave.TabIndex = 6
		Me.btnBrowseSave.Text = ".."
		Me.btnBrowseSave.UseVisualStyleBackColor = False
		'
		'btnBrowseSelect
		'
		Me.btnBrowseSelect.BackColor = System.Drawing.SystemColors.Control
		Me.btnBrowseSelect.Cursor = System.Windows.Forms.Cursors.Default
		Me.btnBrowseSelect.ForeColor = System.Drawing.SystemColors.ControlText
		Me.btnBrowseSelect.Location = New System.Drawing.Point(460, 28)
		Me.btnBrowseSelect.Name = "btnBrowseSelect"
		Me.btnBrowseSelect.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.btnBrowseSelect.Size = New System.Drawing.Size(29, 25)
		Me.btnBrowseSelect.TabIndex = 5
		Me.btnBrowseSelect.Text = ".."
		Me.btnBrowseSelect.UseVisualStyleBackColor = False
		'
		'btnGo
		'
		Me.btnGo.BackColor = System.Drawing.SystemColors.Control
		Me.btnGo.Cursor = System.Windows.Forms.Cursors.Default
		Me.btnGo.ForeColor = System.Drawing.SystemColors.ControlText
		Me.btnGo.Location = New System.Drawing.Point(8, 252)
		Me.btnGo.Name = "btnGo"
		Me.btnGo.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.btnGo.Size = New System.Drawing.Size(481, 29)
		Me.btnGo.TabIndex = 4
		Me.btnGo.Text = "Convert"
		Me.btnGo.UseVisualStyleBackColor = False
		'
		'txttarget
		'
		Me.txttarget.AcceptsReturn = True
		Me.txttarget.BackColor = System.Drawing.SystemColors.Window
		Me.txttarget.Cursor = System.Windows.Forms.Cursors.IBeam
		Me.txttarget.ForeColor = System.Drawing.SystemColors.WindowText
		Me.txttarget.Location = New System.Drawing.Point(8, 80)
		Me.txttarget.MaxLength = 0
		Me.txttarget.Name = "txttarget"
		Me.txttarget.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.txttarget.Size = New System.Drawing.Size(449, 23)
		Me.txttarget.TabIndex = 3
		Me.txttarget.Text = "Text1"
		'
		'txtSource
		'
		Me.txtSource.AcceptsReturn = True
		Me.txtSource.BackColor = System.Drawing.SystemColors.Window
		Me.txtSource.Cursor = System.Windows.Forms.Cursors.IBeam
		Me.txtSource.ForeColor = System.Drawing.SystemColors.WindowText
		Me.txtSource.Location = New System.Drawing.Point(8, 28)
		Me.txtSource.MaxLength = 0
		Me.txtSource.Name = "txtSource"
		Me.txtSource.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.txtSource.Size = New System.Drawing.Size(449, 23)
		Me.txtSource.TabIndex = 1
		Me.txtSource.Text = "Text1"
		'
		'Label3
		'
		Me.Label3.BackColor = System.Drawing.SystemColors.Control
		Me.Label3.Cursor = System.Windows.Forms.Cursors.Default
		Me.Label3.ForeColor = System.Drawing.SystemColors.ControlText
		Me.Label3.Location = New System.Drawing.Point(8, 112)
		Me.Label3.Name = "Label3"
		Me.Label3.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Label3.Size = New System.Drawing.Size(137, 17)
		Me.Label3.TabIndex = 9
		Me.Label3.Text = "Styling"
		'
		'Label2
		'
		Me.Label2.BackColor = System.Drawing.SystemColors.Control
		Me.Label2.Cursor = System.Windows.Forms.Cursors.Default
		Me.Label2.ForeColor = System.Drawing.SystemColors.ControlText
		Me.Label2.Location = New System.Drawing.Point(4, 60)
		Me.Label2.Name = "Label2"
		Me.Label2.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Label2.Size = New System.Drawing.Size(137, 17)
		Me.Label2.TabIndex = 2
		Me.Label2.Text = "Saveas Background"
		'
		'Label1
		'
		Me.Label1.BackColor = System.Drawing.SystemColors.Control
		Me.Label1.Cursor = System.Windows.Forms.Cursors.Default
		Me.Label1.ForeColor = System.Drawing.SystemColors.ControlText
		Me.Label1.Location = New System.Drawing.Point(4, 8)
		Me.Label1.Name = "Label1"
		Me.Label1.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Label1.Size = New System.Drawing.Size(137, 17)
		Me.Label1.TabIndex = 0
		Me.Label1.Text = "Select Source Files"
		'
		'tstLog
		'
		Me.tstLog.BackColor = System.Drawing.SystemColors.Control
		Me.tstLog.Cursor = System.Windows.Forms.Cursors.Default
		Me.tstLog.ForeColor = System.Drawing.SystemColors.ControlText
		Me.tstLog.Location = New System.Drawing.Point(112, 2)
		Me.tstLog.Name = "tstLog"
		Me.tstLog.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.tstLog.Size = New System.Drawing.Size(29, 25)
		Me.tstLog.TabIndex = 18
		Me.tstLog.Text = ".."
		Me.tstLog.UseVisualStyleBackColor = False
		'
		'frmZSelect
		'
		Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
		Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
		Me.BackColor = System.Drawing.SystemColors.Control
		Me.ClientSize = New System.Drawing.Size(893, 298)
		Me.Controls.Add(Me.tstLog)
		Me.Controls.Add(Me.btnGeo)
		Me.Controls.Add(Me.Frame1)
		Me.Controls.Add(Me.lstFiles)
		Me.Controls.Add(Me.txtStyling)
		Me.Controls.Add(Me.btnStyleSerach)
		Me.Controls.Add(Me.btnBrowseSave)
		Me.Controls.Add(Me.btnBrowseSelect)
		Me.Controls.Add(Me.btnGo)
		Me.Controls.Add(Me.txttarget)
		Me.Controls.Add(Me.txtSource)
		Me.Controls.Add(Me.Label3)
		Me.Controls.Add(Me.Label2)
		Me.Controls.Add(Me.Label1)
		Me.Cursor = System.Windows.Forms.Cursors.Default
		Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
		Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
		Me.Location = New System.Drawing.Point(3, 19)
		Me.MaximizeBox = False
		Me.MinimizeBox = False
		Me.Name = "frmZSelect"
		Me.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Text = "Background Selection"
		Me.Frame1.ResumeLayout(False)
		Me.ResumeLayout(False)

	End Sub
    Public WithEvents tstLog As System.Windows.Forms.Button
#End Region 
End Class
