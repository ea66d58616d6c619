<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Frm_Perf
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
	Public WithEvents Cmd_Clear As System.Windows.Forms.Button
	Public WithEvents Txt_Perf As System.Windows.Forms.TextBox
	'NOTE: The following procedure is required by the Windows Form Designer
	'It can be modified using the Windows Form Designer.
	'Do not modify it using the code editor.
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(Frm_Perf))
		Me.components = New System.ComponentModel.Container
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(components)
        Me.Cmd_Clear = New System.Windows.Forms.Button
        Me.Txt_Perf = New System.Windows.Forms.TextBox
        Me.SuspendLayout()
        '
        'ToolTip1
        '
        Me.ToolTip1.Active = True
        '
        'Frm_Perf
        '
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.SizableToolWindow
        Me.Text = "Performances"
        Me.ClientSize = New System.Drawing.Size(514, 256)
        Me.Location = New System.Drawing.Point(4, 22)
        Me.Icon = CType(resources.GetObject("Frm_Perf.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.WindowsDefaultLocation
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.ControlBox = True
        Me.Enabled = True
        Me.KeyPreview = False
        Me.Cursor = System.Windows.Forms.Cursors.Default
        Me.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.HelpButton = False
        Me.WindowState = System.Windows.Forms.FormWindowState.Normal
        Me.Name = "Frm_Perf"
        '
        'Cmd_Clear
        '
        Me.Cmd_Clear.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.Cmd_Clear.Text = "Effacer"
        Me.Cmd_Clear.Size = New System.Drawing.Size(89, 33)
        Me.Cmd_Clear.Location = New System.Drawing.Point(8, 176)
        Me.Cmd_Clear.TabIndex = 1
        Me.Cmd_Clear.BackColor = System.Drawing.SystemColors.Control
        Me.Cmd_Clear.CausesValidation = True
        Me.Cmd_Clear.Enabled = True
        Me.Cmd_Clear.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Cmd_Clear.Cursor = System.Windows.Forms.Cursors.Default
        Me.Cmd_Clear.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Cmd_Clear.TabStop = True
        Me.Cmd_Clear.Name = "Cmd_Clear"
        '
        'Txt_Perf
        '
        Me.Txt_Perf.AutoSize = False
        Me.Txt_Perf.Size = New System.Drawing.Size(401, 169)
        Me.Txt_Perf.Location = New System.Drawing.Point(0, 0)
        Me.Txt_Perf.Multiline = True
        Me.Txt_Perf.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.Txt_Perf.WordWrap = False
        Me.Txt_Perf.TabIndex = 0
        Me.Txt_Perf.AcceptsReturn = True
        Me.Txt_Perf.TextAlign = System.Windows.Forms.HorizontalAlignment.Left
        Me.Txt_Perf.BackColor = System.Drawing.SystemColors.Window
        Me.Txt_Perf.CausesValidation = True
        Me.Txt_Perf.Enabled = True
        Me.Txt_Perf.ForeColor = System.Drawing.SystemColors.WindowText
        Me.Txt_Perf.HideSelection = True
        Me.Txt_Perf.ReadOnly = False
        Me.Txt_Perf.MaxLength = 0
        Me.Txt_Perf.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.Txt_Perf.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Txt_Perf.TabStop = True
        Me.Txt_Perf.Visible = True
        Me.Txt_Perf.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.Txt_Perf.Name = "Txt_Perf"
        Me.Controls.Add(Cmd_Clear)
        Me.Controls.Add(Txt_Perf)
        Me.ResumeLayout(False)
        Me.PerformLayout()
    End Sub
#End Region
End Class
