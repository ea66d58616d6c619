<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmNoFlash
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
	Public WithEvents hrefText As System.Windows.Forms.TextBox
	Public WithEvents Command1 As System.Windows.Forms.Button
	Public WithEvents Label2 As System.Windows.Forms.Label
	Public WithEvents Label1 As System.Windows.Forms.Label
	'NOTE: The following procedure is required by the Windows Form Designer
	'It can be modified using the Windows Form Designer.
	'Do not modify it using the code editor.
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
		Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(FrmNoFlash))
		Me.components = New System.ComponentModel.Container()
		Me.ToolTip1 = New System.Windows.Forms.ToolTip(components)
		Me.hrefText = New System.Windows.Forms.TextBox
		Me.Command1 = New System.Windows.Forms.Button
		Me.Label2 = New System.Windows.Forms.Label
		Me.Label1 = New System.Windows.Forms.Label
		Me.SuspendLayout()
		ToolTip1.Active = True
		Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
		Me.Text = "Flash player non installé"
		Me.ClientSize = New System.Drawing.Size(345, 140)
		Me.Location = New System.Drawing.Point(3, 29)
		Me.ControlBox = False
		Me.MaximizeBox = False
		Me.MinimizeBox = False
		Me.ShowInTaskbar = False
		Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
		Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
		Me.BackColor = System.Drawing.SystemColors.Control
		Me.Enabled = True
		Me.KeyPreview = False
		Me.Cursor = System.Windows.Forms.Cursors.Default
		Me.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.HelpButton = False
		Me.WindowState = System.Windows.Forms.FormWindowState.Normal
		Me.Name = "FrmNoFlash"
		hrefText.AutoSize = False
		hrefText.BackColor = System.Drawing.SystemColors.Control
		hrefText.ForeColor = System.Drawing.SystemColors.Highlight
		hrefText.Size = New System.Drawing.Size(177, 17)
		hrefText.Location = New System.Drawing.Point(88, 48)
		hrefText.ReadOnly = True
		hrefText.Cursor = System.Windows.Forms.Cursors.Arrow
		hrefText.TabIndex = 3
		hrefText.Text = "http://get.adobe.com/fr/flashplayer/"
		hrefText.AcceptsReturn = True
		hrefText.TextAlign = System.Windows.Forms.HorizontalAlignment.Left
		hrefText.CausesValidation = True
		hrefText.Enabled = True
		hrefText.HideSelection = True
		hrefText.MaxLength = 0
		hrefText.Multiline = False
		hrefText.RightToLeft = System.Windows.Forms.RightToLeft.No
		hrefText.ScrollBars = System.Windows.Forms.ScrollBars.None
		hrefText.TabStop = True
		hrefText.Visible = True
		hrefText.BorderStyle = System.Windows.Forms.BorderStyle.None
		hrefText.Name = "hrefText"
		Command1.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
		Command1.Text = "Fermer"
		Command1.Size = New System.Drawing.Size(105, 25)
		Command1.Location = New System.Drawing.Point(120, 104)
		Command1.TabIndex = 0
		Command1.BackColor = System.Drawing.SystemColors.Control
		Command1.CausesValidation = True
		Command1.Enabled = True
		Command1.ForeColor = System.Drawing.SystemColors.ControlText
		Command1.Cursor = System.Windows.Forms.Cursors.Default
		Command1.RightToLeft = System.Windows.Forms.RightToLeft.No
		Command1.TabStop = True
		Command1.Name = "Command1"
		Label2.Text = "(Attention à télécharger la version : Windows 32-bit , Français, MSIE)"
		Label2.ForeColor = System.Drawing.Color.Red
		Label2.Size = New System.Drawing.Size(329, 17)
		Label2.Location = New System.Drawing.Point(8, 80)
		Label2.TabIndex = 2
		Label2.TextAlign = System.Drawing.ContentAlignment.TopLeft
		Label2.BackColor = System.Drawing.SystemColors.Control
		Label2.Enabled = True
		Label2.Cursor = System.Windows.Forms.Cursors.Default
		Label2.RightToLeft = System.Windows.Forms.RightToLeft.No
		Label2.UseMnemonic = True
		Label2.Visible = True
		Label2.AutoSize = False
		Label2.BorderStyle = System.Windows.Forms.BorderStyle.None
		Label2.Name = "Label2"
		Label1.TextAlign = System.Drawing.ContentAlignment.TopCenter
		Label1.Text = "Erreur lors du chargement du fichier Flash, veuillez le télécharger à l'adresse " & _
		"suivante :"
		Label1.Size = New System.Drawing.Size(249, 33)
		Label1.Location = New System.Drawing.Point(48, 8)
		Label1.TabIndex = 1
		Label1.BackColor = System.Drawing.SystemColors.Control
		Label1.Enabled = True
		Label1.ForeColor = System.Drawing.SystemColors.ControlText
		Label1.Cursor = System.Windows.Forms.Cursors.Default
		Label1.RightToLeft = System.Windows.Forms.RightToLeft.No
		Label1.UseMnemonic = True
		Label1.Visible = True
		Label1.AutoSize = False
		Label1.BorderStyle = System.Windows.Forms.BorderStyle.None
		Label1.Name = "Label1"
		Me.Controls.Add(hrefText)
		Me.Controls.Add(Command1)
		Me.Controls.Add(Label2)
		Me.Controls.Add(Label1)
		Me.ResumeLayout(False)
		Me.PerformLayout()
	End Sub
#End Region 
End Class
