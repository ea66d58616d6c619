<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Frm_Debug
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
	Public WithEvents Txt_Debug As System.Windows.Forms.TextBox
	'NOTE: The following procedure is required by the Windows Form Designer
	'It can be modified using the Windows Form Designer.
	'Do not modify it using the code editor.
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
		Me.components = New System.ComponentModel.Container
		Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Frm_Debug))
		Me.ToolTip1 = New System.Windows.Forms.ToolTip(components)
		Me.Cmd_Clear = New System.Windows.Forms.Button
		Me.Txt_Debug = New System.Windows.Forms.TextBox
		Me.SuspendLayout()
		Me.Cmd_Clear.BackColor = System.Drawing.SystemColors.Control
		Me.Cmd_Clear.Cursor = System.Windows.Forms.Cursors.Default
		Me.Cmd_Clear.ForeColor = System.Drawing.SystemColors.ControlText
		Me.Cmd_Clear.Location = New System.Drawing.Point(12, 211)
		Me.Cmd_Clear.Name = "Cmd_Clear"
		Me.Cmd_Clear.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Cmd_Clear.Size = New System.Drawing.Size(89, 33)
		Me.Cmd_Clear.TabIndex = 1
		Me.Cmd_Clear.Text = "Effacer"
		Me.Cmd_Clear.UseVisualStyleBackColor = False
		Me.Txt_Debug.AcceptsReturn = True
		Me.Txt_Debug.BackColor = System.Drawing.SystemColors.Window
		Me.Txt_Debug.Cursor = System.Windows.Forms.Cursors.IBeam
		Me.Txt_Debug.ForeColor = System.Drawing.SystemColors.WindowText
		Me.Txt_Debug.Location = New System.Drawing.Point(0, 0)
		Me.Txt_Debug.MaxLength = 0
		Me.Txt_Debug.Multiline = True
		Me.Txt_Debug.Name = "Txt_Debug"
		Me.Txt_Debug.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Txt_Debug.ScrollBars = System.Windows.Forms.ScrollBars.Both
		Me.Txt_Debug.Size = New System.Drawing.Size(502, 205)
		Me.Txt_Debug.TabIndex = 0
		Me.Txt_Debug.WordWrap = False
		Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
		Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
		Me.BackColor = System.Drawing.SystemColors.Control
		Me.ClientSize = New System.Drawing.Size(514, 256)
		Me.Controls.Add(Me.Cmd_Clear)
		Me.Controls.Add(Me.Txt_Debug)
		Me.Cursor = System.Windows.Forms.Cursors.Default
		Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.SizableToolWindow
		Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
		Me.Location = New System.Drawing.Point(4, 22)
		Me.MaximizeBox = False
		Me.MinimizeBox = False
		Me.Name = "Frm_Debug"
		Me.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.ShowInTaskbar = False
		Me.Text = "Debug"
		Me.ResumeLayout(False)

	End Sub
#End Region 
End Class
