<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> Partial Class frmGRP
	Inherits System.Windows.Forms.Form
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
	Public WithEvents lstOptimisedXprops As System.Windows.Forms.CheckedListBox
	Public WithEvents lstAnnotationFields As System.Windows.Forms.CheckedListBox
	Public WithEvents VD As AxVDProLib5.AxVDPro
	Public WithEvents lblTotal As System.Windows.Forms.Label
	Public WithEvents lblCell As System.Windows.Forms.Label
	Public WithEvents Label5 As System.Windows.Forms.Label
	Public WithEvents lblRemain As System.Windows.Forms.Label
	Public WithEvents Label4 As System.Windows.Forms.Label
	Public WithEvents lblCnt As System.Windows.Forms.Label
	Public WithEvents Label3 As System.Windows.Forms.Label
	Public WithEvents Label1 As System.Windows.Forms.Label
	Public WithEvents Label2 As System.Windows.Forms.Label
	Public WithEvents lblFeature As System.Windows.Forms.Label
	'NOTE: The following procedure is required by the Windows Form Designer
	'It can be modified using the Windows Form Designer.
	'Do not modify it using the code editor.
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(frmGRP))
        Me.components = New System.ComponentModel.Container()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.lstOptimisedXprops = New System.Windows.Forms.CheckedListBox()
        Me.lstAnnotationFields = New System.Windows.Forms.CheckedListBox()
        Me.VD = New AxVDProLib5.AxVDPro()
        Me.lblTotal = New System.Windows.Forms.Label()
        Me.lblCell = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.lblRemain = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.lblCnt = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.lblFeature = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'ToolTip1
        '
        Me.ToolTip1.Active = True
        CType(Me.VD, System.ComponentModel.ISupportInitialize).BeginInit()
        '
        'frmGRP
        '
        Me.Text = "GIS Exporter"
        Me.ClientSize = New System.Drawing.Size(618, 675)
        Me.Location = New System.Drawing.Point(4, 23)
        Me.StartPosition = System.Windows.Forms.FormStartPosition.WindowsDefaultLocation
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.Sizable
        Me.ControlBox = True
        Me.Enabled = True
        Me.KeyPreview = False
        Me.MaximizeBox = True
        Me.MinimizeBox = True
        Me.Cursor = System.Windows.Forms.Cursors.Default
        Me.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.ShowInTaskbar = True
        Me.HelpButton = False
        Me.WindowState = System.Windows.Forms.FormWindowState.Normal
        Me.Name = "frmGRP"
        '
        'lstOptimisedXprops
        '
        Me.lstOptimisedXprops.BackColor = System.Drawing.Color.White
        Me.lstOptimisedXprops.ForeColor = System.Drawing.Color.Black
        Me.lstOptimisedXprops.Size = New System.Drawing.Size(345, 124)
        Me.lstOptimisedXprops.Location = New System.Drawing.Point(8, 384)
        Me.lstOptimisedXprops.TabIndex = 12
        Me.lstOptimisedXprops.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lstOptimisedXprops.CausesValidation = True
        Me.lstOptimisedXprops.Enabled = True
        Me.lstOptimisedXprops.IntegralHeight = True
        Me.lstOptimisedXprops.Cursor = System.Windows.Forms.Cursors.Default
        Me.lstOptimisedXprops.SelectionMode = System.Windows.Forms.SelectionMode.One
        Me.lstOptimisedXprops.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lstOptimisedXprops.Sorted = False
        Me.lstOptimisedXprops.TabStop = True
        Me.lstOptimisedXprops.Visible = True
        Me.lstOptimisedXprops.MultiColumn = False
        Me.lstOptimisedXprops.Name = "lstOptimisedXprops"
        '
        'lstAnnotationFields
        '
        Me.lstAnnotationFields.BackColor = System.Drawing.Color.White
        Me.lstAnnotationFields.ForeColor = System.Drawing.Color.Black
        Me.lstAnnotationFields.Size = New System.Drawing.Size(345, 124)
        Me.lstAnnotationFields.Location = New System.Drawing.Point(8, 512)
        Me.lstAnnotationFields.TabIndex = 11
        Me.lstAnnotationFields.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lstAnnotationFields.CausesValidation = True
        Me.lstAnnotationFields.Enabled = True
        Me.lstAnnotationFields.IntegralHeight = True
        Me.lstAnnotationFields.Cursor = System.Windows.Forms.Cursors.Default
        Me.lstAnnotationFields.SelectionMode = System.Windows.Forms.SelectionMode.One
        Me.lstAnnotationFields.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lstAnnotationFields.Sorted = False
        Me.lstAnnotationFields.TabStop = True
        Me.lstAnnotationFields.Visible = True
        Me.lstAnnotationFields.MultiColumn = False
        Me.lstAnnotationFields.Name = "lstAnnotationFields"
        '
        'VD
        '
        Me.VD.OcxState = CType(resources.GetObject("VD.OcxState"), System.Windows.Forms.AxHost.State)
        Me.VD.Size = New System.Drawing.Size(200, 200)
        Me.VD.Location = New System.Drawing.Point(4, 4)
        Me.VD.TabIndex = 0
        Me.VD.Name = "VD"
        '
        'lblTotal
        '
        Me.lblTotal.Text = "/99999"
        Me.lblTotal.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblTotal.ForeColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.lblTotal.Size = New System.Drawing.Size(45, 25)
        Me.lblTotal.Location = New System.Drawing.Point(356, 100)
        Me.lblTotal.TabIndex = 13
        Me.lblTotal.TextAlign = System.Drawing.ContentAlignment.TopLeft
        Me.lblTotal.BackColor = System.Drawing.Color.Transparent
        Me.lblTotal.Enabled = True
        Me.lblTotal.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblTotal.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblTotal.UseMnemonic = True
        Me.lblTotal.Visible = True
        Me.lblTotal.AutoSize = False
        Me.lblTotal.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.lblTotal.Name = "lblTotal"
        '
        'lblCell
        '
        Me.lblCell.Text = "<250>"
        Me.lblCell.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblCell.ForeColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.lblCell.Size = New System.Drawing.Size(149, 25)
        Me.lblCell.Location = New System.Drawing.Point(316, 40)
        Me.lblCell.TabIndex = 9
        Me.lblCell.TextAlign = System.Drawing.ContentAlignment.TopLeft
        Me.lblCell.BackColor = System.Drawing.Color.Transparent
        Me.lblCell.Enabled = True
        Me.lblCell.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblCell.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblCell.UseMnemonic = True
        Me.lblCell.Visible = True
        Me.lblCell.AutoSize = False
        Me.lblCell.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.lblCell.Name = "lblCell"
        '
        'Label5
        '
        Me.Label5.Text = "Cell Size"
        Me.Label5.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label5.ForeColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.Label5.Size = New System.Drawing.Size(105, 25)
        Me.Label5.Location = New System.Drawing.Point(212, 40)
        Me.Label5.TabIndex = 8
        Me.Label5.TextAlign = System.Drawing.ContentAlignment.TopLeft
        Me.Label5.BackColor = System.Drawing.Color.Transparent
        Me.Label5.Enabled = True
        Me.Label5.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label5.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label5.UseMnemonic = True
        Me.Label5.Visible = True
        Me.Label5.AutoSize = False
        Me.Label5.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.Label5.Name = "Label5"
        '
        'lblRemain
        '
        Me.lblRemain.Text = "0"
        Me.lblRemain.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblRemain.ForeColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.lblRemain.Size = New System.Drawing.Size(37, 25)
        Me.lblRemain.Location = New System.Drawing.Point(316, 100)
        Me.lblRemain.TabIndex = 7
        Me.lblRemain.TextAlign = System.Drawing.ContentAlignment.TopLeft
        Me.lblRemain.BackColor = System.Drawing.Color.Transparent
        Me.lblRemain.Enabled = True
        Me.lblRemain.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblRemain.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblRemain.UseMnemonic = True
        Me.lblRemain.Visible = True
        Me.lblRemain.AutoSize = False
        Me.lblRemain.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.lblRemain.Name = "lblRemain"
        '
        'Label4
        '
        Me.Label4.Text = "Processing :"
        Me.Label4.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label4.ForeColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.Label4.Size = New System.Drawing.Size(109, 25)
        Me.Label4.Location = New System.Drawing.Point(212, 100)
        Me.Label4.TabIndex = 6
        Me.Label4.TextAlign = System.Drawing.ContentAlignment.TopLeft
        Me.Label4.BackColor = System.Drawing.Color.Transparent
        Me.Label4.Enabled = True
        Me.Label4.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label4.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label4.UseMnemonic = True
        Me.Label4.Visible = True
        Me.Label4.AutoSize = False
        Me.Label4.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.Label4.Name = "Label4"
        '
        'lblCnt
        '
        Me.lblCnt.Text = "0"
        Me.lblCnt.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblCnt.ForeColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.lblCnt.Size = New System.Drawing.Size(149, 25)
        Me.lblCnt.Location = New System.Drawing.Point(316, 80)
        Me.lblCnt.TabIndex = 5
        Me.lblCnt.TextAlign = System.Drawing.ContentAlignment.TopLeft
        Me.lblCnt.BackColor = System.Drawing.Color.Transparent
        Me.lblCnt.Enabled = True
        Me.lblCnt.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblCnt.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblCnt.UseMnemonic = True
        Me.lblCnt.Visible = True
        Me.lblCnt.AutoSize = False
        Me.lblCnt.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.lblCnt.Name = "lblCnt"
        '
        'Label3
        '
        Me.Label3.Text = "Current Feature:"
        Me.Label3.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label3.ForeColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.Label3.Size = New System.Drawing.Size(97, 25)
        Me.Label3.Location = New System.Drawing.Point(212, 80)
        Me.Label3.TabIndex = 4
        Me.Label3.TextAlign = System.Drawing.ContentAlignment.TopLeft
        Me.Label3.BackColor = System.Drawing.Color.Transparent
        Me.Label3.Enabled = True
        Me.Label3.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label3.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label3.UseMnemonic = True
        Me.Label3.Visible = True
        Me.Label3.AutoSize = False
        Me.Label3.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.Label3.Name = "Label3"
        '
        'Label1
        '
        Me.Label1.Text = "Background Map Engine"
        Me.Label1.Font = New System.Drawing.Font("Arial", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.ForeColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.Label1.Size = New System.Drawing.Size(221, 25)
        Me.Label1.Location = New System.Drawing.Point(212, 8)
        Me.Label1.TabIndex = 3
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.TopLeft
        Me.Label1.BackColor = System.Drawing.Color.Transparent
        Me.Label1.Enabled = True
        Me.Label1.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label1.UseMnemonic = True
        Me.Label1.Visible = True
        Me.Label1.AutoSize = False
        Me.Label1.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.Label1.Name = "Label1"
        '
        'Label2
        '
        Me.Label2.Text = "Exporting Layer:"
        Me.Label2.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.ForeColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.Label2.Size = New System.Drawing.Size(105, 25)
        Me.Label2.Location = New System.Drawing.Point(212, 60)
        Me.Label2.TabIndex = 2
        Me.Label2.TextAlign = System.Drawing.ContentAlignment.TopLeft
        Me.Label2.BackColor = System.Drawing.Color.Transparent
        Me.Label2.Enabled = True
        Me.Label2.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label2.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label2.UseMnemonic = True
        Me.Label2.Visible = True
        Me.Label2.AutoSize = False
        Me.Label2.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.Label2.Name = "Label2"
        '
        'lblFeature
        '
        Me.lblFeature.Text = "Feature"
        Me.lblFeature.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblFeature.ForeColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.lblFeature.Size = New System.Drawing.Size(149, 25)
        Me.lblFeature.Location = New System.Drawing.Point(316, 60)
        Me.lblFeature.TabIndex = 1
        Me.lblFeature.TextAlign = System.Drawing.ContentAlignment.TopLeft
        Me.lblFeature.BackColor = System.Drawing.Color.Transparent
        Me.lblFeature.Enabled = True
        Me.lblFeature.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblFeature.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblFeature.UseMnemonic = True
        Me.lblFeature.Visible = True
        Me.lblFeature.AutoSize = False
        Me.lblFeature.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.lblFeature.Name = "lblFeature"
        '
        'frmGRP
        '
        Me.Controls.Add(lstOptimisedXprops)
        Me.Controls.Add(lstAnnotationFields)
        Me.Controls.Add(VD)
        Me.Controls.Add(lblTotal)
        Me.Controls.Add(lblCell)
        Me.Controls.Add(Label5)
        Me.Controls.Add(lblRemain)
        Me.Controls.Add(Label4)
        Me.Controls.Add(lblCnt)
        Me.Controls.Add(Label3)
        Me.Controls.Add(Label1)
        Me.Controls.Add(Label2)
        Me.Controls.Add(lblFeature)
        CType(Me.VD, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
#End Region
End Class
