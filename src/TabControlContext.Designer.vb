Partial Class TabControlContext
    Inherits System.Windows.Forms.TabControl

    Friend WithEvents RechargerToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents FermerToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents DétacherToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem

    Private Sub InitializeComponent()
        Me.RechargerToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.FermerToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.DétacherToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.SuspendLayout()
        '
        'RechargerToolStripMenuItem
        '
        Me.RechargerToolStripMenuItem.Name = "RechargerToolStripMenuItem"
        Me.RechargerToolStripMenuItem.ShortcutKeys = System.Windows.Forms.Keys.F5
        Me.RechargerToolStripMenuItem.Size = New System.Drawing.Size(218, 22)
        Me.RechargerToolStripMenuItem.Text = "&Recharger"
        '
        'FermerToolStripMenuItem
        '
        Me.FermerToolStripMenuItem.Name = "FermerToolStripMenuItem"
        Me.FermerToolStripMenuItem.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.F4), System.Windows.Forms.Keys)
        Me.FermerToolStripMenuItem.Size = New System.Drawing.Size(218, 22)
        Me.FermerToolStripMenuItem.Text = "&Fermer"
        '
        'DétacherToolStripMenuItem
        '
        Me.DétacherToolStripMenuItem.Name = "DétacherToolStripMenuItem"
        Me.DétacherToolStripMenuItem.ShortcutKeys = CType((System.Windows.Forms.Keys.Shift Or System.Windows.Forms.Keys.F4), System.Windows.Forms.Keys)
        Me.DétacherToolStripMenuItem.Size = New System.Drawing.Size(218, 22)
        Me.DétacherToolStripMenuItem.Text = "Attacher/&Détacher"
        '
        'TabControlContext
        '
        Me.DrawMode = System.Windows.Forms.TabDrawMode.OwnerDrawFixed
        Me.ResumeLayout(False)

    End Sub
End Class
