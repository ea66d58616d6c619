Option Strict Off
Option Explicit On
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> Partial Class FrmFlash
#Region "Boilerplate"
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
	Public WithEvents TPause As System.Windows.Forms.Timer
	Public WithEvents Timer1 As System.Windows.Forms.Timer
	Public WithEvents DdeSend As System.Windows.Forms.TextBox
	Public WithEvents DdeGet As System.Windows.Forms.TextBox
	Public WithEvents _TxtDDE_0 As System.Windows.Forms.TextBox
	Public WithEvents TxtDDE As Microsoft.VisualBasic.Compatibility.VB6.TextBoxArray
	Public WithEvents mnu_Quitter As System.Windows.Forms.ToolStripMenuItem
	Public WithEvents mnu_Afficher As System.Windows.Forms.ToolStripMenuItem
	Public WithEvents mnu_Menu As System.Windows.Forms.ToolStripMenuItem
	Public WithEvents MainMenu1 As System.Windows.Forms.MenuStrip
	'NOTE: The following procedure is required by the Windows Form Designer
	'It can be modified using the Windows Form Designer.
	'Do not modify it using the code editor.
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
		Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(FrmFlash))
		Me.components = New System.ComponentModel.Container()
		Me.ToolTip1 = New System.Windows.Forms.ToolTip(components)
		Me.TPause = New System.Windows.Forms.Timer(components)
		Me.Timer1 = New System.Windows.Forms.Timer(components)
		Me.DdeSend = New System.Windows.Forms.TextBox
		Me.DdeGet = New System.Windows.Forms.TextBox
		Me._TxtDDE_0 = New System.Windows.Forms.TextBox
		Me.TxtDDE = New Microsoft.VisualBasic.Compatibility.VB6.TextBoxArray(components)
		Me.MainMenu1 = New System.Windows.Forms.MenuStrip()
		Me.mnu_Menu = New System.Windows.Forms.ToolStripMenuItem()
		Me.mnu_Quitter = New System.Windows.Forms.ToolStripMenuItem()
		Me.mnu_Afficher = New System.Windows.Forms.ToolStripMenuItem()
		Me.MainMenu1.SuspendLayout()
		Me.SuspendLayout()
		Me.ToolTip1.Active = True
		CType(Me.TxtDDE, System.ComponentModel.ISupportInitialize).BeginInit()
		Me.Text = "Test d'TorririaFlexConnect en mode local"
		Me.ClientSize = New System.Drawing.Size(859, 673)
		Me.Location = New System.Drawing.Point(8, 30)
		Me.Icon = CType(resources.GetObject("FrmFlash.Icon"), System.Drawing.Icon)
		Me.MaximizeBox = False
		Me.ShowInTaskbar = False
		Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
		Me.WindowState = System.Windows.Forms.FormWindowState.Minimized
		Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
		Me.BackColor = System.Drawing.SystemColors.Control
		Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.Sizable
		Me.ControlBox = True
		Me.Enabled = True
		Me.KeyPreview = False
		Me.MinimizeBox = True
		Me.Cursor = System.Windows.Forms.Cursors.Default
		Me.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.HelpButton = False
		Me.Name = "FrmFlash"
		Me.TPause.Enabled = False
		Me.TPause.Interval = 10000
		Me.Timer1.Enabled = False
		Me.Timer1.Interval = 1
		Me.DdeSend.AutoSize = False
		Me.DdeSend.Size = New System.Drawing.Size(89, 33)
		Me.DdeSend.Location = New System.Drawing.Point(216, 480)
		Me.DdeSend.TabIndex = 3
		Me.DdeSend.Visible = False
		Me.DdeSend.AcceptsReturn = True
		Me.DdeSend.TextAlign = System.Windows.Forms.HorizontalAlignment.Left
		Me.DdeSend.BackColor = System.Drawing.SystemColors.Window
		Me.DdeSend.CausesValidation = True
		Me.DdeSend.Enabled = True
		Me.DdeSend.ForeColor = System.Drawing.SystemColors.WindowText
		Me.DdeSend.HideSelection = True
		Me.DdeSend.ReadOnly = False
		Me.DdeSend.MaxLength = 0
		Me.DdeSend.Cursor = System.Windows.Forms.Cursors.IBeam
		Me.DdeSend.MultiLine = False
		Me.DdeSend.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.DdeSend.ScrollBars = System.Windows.Forms.ScrollBars.None
		Me.DdeSend.TabStop = True
		Me.DdeSend.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
		Me.DdeSend.Name = "DdeSend"
		Me.DdeGet.AutoSize = False
		Me.DdeGet.Size = New System.Drawing.Size(89, 33)
		Me.DdeGet.Location = New System.Drawing.Point(120, 480)
		Me.DdeGet.TabIndex = 2
		Me.DdeGet.Visible = False
		Me.DdeGet.AcceptsReturn = True
		Me.DdeGet.TextAlign = System.Windows.Forms.HorizontalAlignment.Left
		Me.DdeGet.BackColor = System.Drawing.SystemColors.Window
		Me.DdeGet.CausesValidation = True
		Me.DdeGet.Enabled = True
		Me.DdeGet.ForeColor = System.Drawing.SystemColors.WindowText
		Me.DdeGet.HideSelection = True
		Me.DdeGet.ReadOnly = False
		Me.DdeGet.MaxLength = 0
		Me.DdeGet.Cursor = System.Windows.Forms.Cursors.IBeam
		Me.DdeGet.MultiLine = False
		Me.DdeGet.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.DdeGet.ScrollBars = System.Windows.Forms.ScrollBars.None
		Me.DdeGet.TabStop = True
		Me.DdeGet.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
		Me.DdeGet.Name = "DdeGet"
		Me._TxtDDE_0.AutoSize = False
		Me._TxtDDE_0.Size = New System.Drawing.Size(105, 33)
		Me._TxtDDE_0.Location = New System.Drawing.Point(8, 480)
		Me._TxtDDE_0.TabIndex = 1
		Me._TxtDDE_0.Visible = False
		Me._TxtDDE_0.AcceptsReturn = True
		Me._TxtDDE_0.TextAlign = System.Windows.Forms.HorizontalAlignment.Left
		Me._TxtDDE_0.BackColor = System.Drawing.SystemColors.Window
		Me._TxtDDE_0.CausesValidation = True
		Me._TxtDDE_0.Enabled = True
		Me._TxtDDE_0.ForeColor = System.Drawing.SystemColors.WindowText
		Me._TxtDDE_0.HideSelection = True
		Me._TxtDDE_0.ReadOnly = False
		Me._TxtDDE_0.MaxLength = 0
		Me._TxtDDE_0.Cursor = System.Windows.Forms.Cursors.IBeam
		Me._TxtDDE_0.MultiLine = False
		Me._TxtDDE_0.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me._TxtDDE_0.ScrollBars = System.Windows.Forms.ScrollBars.None
		Me._TxtDDE_0.TabStop = True
		Me._TxtDDE_0.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
		Me._TxtDDE_0.Name = "_TxtDDE_0"
		Me.mnu_Menu.Name = "mnu_Menu"
		Me.mnu_Menu.Text = "Menu"
		Me.mnu_Menu.Visible = False
		Me.mnu_Menu.Checked = False
		Me.mnu_Menu.Enabled = True
		Me.mnu_Quitter.Name = "mnu_Quitter"
		Me.mnu_Quitter.Text = "Quitter"
		Me.mnu_Quitter.Checked = False
		Me.mnu_Quitter.Enabled = True
		Me.mnu_Quitter.Visible = True
		Me.mnu_Afficher.Name = "mnu_Afficher"
		Me.mnu_Afficher.Text = "Afficher"
		Me.mnu_Afficher.Checked = False
		Me.mnu_Afficher.Enabled = True
		Me.mnu_Afficher.Visible = True
		Me.Controls.Add(DdeSend)
		Me.Controls.Add(DdeGet)
		Me.Controls.Add(_TxtDDE_0)
		TxtDDE.SetIndex(_TxtDDE_0, CType(0, Short))
		CType(Me.TxtDDE, System.ComponentModel.ISupportInitialize).EndInit()
		Me.MainMenu1.Items.AddRange(New System.Windows.Forms.ToolStripItem(){Me.mnu_Menu})
		Me.mnu_Menu.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem(){Me.mnu_Quitter, Me.mnu_Afficher})
		Me.Controls.Add(MainMenu1)
		Me.MainMenu1.ResumeLayout(False)
		Me.ResumeLayout(False)
		Me.PerformLayout()
	End Sub
#End Region 
#End Region 
End Class
