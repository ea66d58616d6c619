<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class PrisaliaMainForm
    Inherits System.Windows.Forms.Form

    'Form remplace la méthode Dispose pour nettoyer la liste des composants.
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

    'Requise par le Concepteur Windows Form
    Private components As System.ComponentModel.IContainer

    'REMARQUE : la procédure suivante est requise par le Concepteur Windows Form
    'Elle peut être modifiée à l'aide du Concepteur Windows Form.  
    'Ne la modifiez pas à l'aide de l'éditeur de code.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(PrisaliaMainForm))
        Me.StatusStrip1 = New System.Windows.Forms.StatusStrip()
        Me.ParametresMenuStrip1 = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.ParametresToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ParametresSIGToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.OuvrirDansUnNavigateurToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ParametreAffichageToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.AffichagePourPetiteResolutionToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.AideToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.AProposToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ImageList1 = New System.Windows.Forms.ImageList(Me.components)
        Me.FavoritesMenuStrip1 = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.GererToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.FavoritesButton = New System.Windows.Forms.Button()
        Me.OptionsButton = New System.Windows.Forms.Button()
        Me.ReloadButton = New System.Windows.Forms.Button()
        Me.MinimizeButton = New System.Windows.Forms.Button()
        Me.MaximizeButton = New System.Windows.Forms.Button()
        Me.CloseButton = New System.Windows.Forms.Button()
        Me.PanelBas = New System.Windows.Forms.FlowLayoutPanel()
        Me.PanelSurface = New System.Windows.Forms.Panel()
        Me.PanelBienvenue = New System.Windows.Forms.Panel()
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.LblBienvenue = New System.Windows.Forms.Label()
        Me.ParametresMenuStrip1.SuspendLayout()
        Me.FavoritesMenuStrip1.SuspendLayout()
        Me.PanelSurface.SuspendLayout()
        Me.PanelBienvenue.SuspendLayout()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'StatusStrip1
        '
        Me.StatusStrip1.ImageScalingSize = New System.Drawing.Size(24, 24)
        Me.StatusStrip1.Location = New System.Drawing.Point(0, 338)
        Me.StatusStrip1.Name = "StatusStrip1"
        Me.StatusStrip1.Size = New System.Drawing.Size(801, 22)
        Me.StatusStrip1.TabIndex = 0
        Me.StatusStrip1.Text = "StatusStrip1"
        Me.StatusStrip1.Visible = False
        '
        'ParametresMenuStrip1
        '
        Me.ParametresMenuStrip1.ImageScalingSize = New System.Drawing.Size(24, 24)
        Me.ParametresMenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ParametresToolStripMenuItem, Me.ParametresSIGToolStripMenuItem, Me.ParametreAffichageToolStripMenuItem, Me.AideToolStripMenuItem, Me.AProposToolStripMenuItem})
        Me.ParametresMenuStrip1.Name = "ParametresMenuStrip1"
        Me.ParametresMenuStrip1.ShowImageMargin = False
        Me.ParametresMenuStrip1.Size = New System.Drawing.Size(205, 114)
        '
        'ParametresToolStripMenuItem
        '
        Me.ParametresToolStripMenuItem.Name = "ParametresToolStripMenuItem"
        Me.ParametresToolStripMenuItem.Size = New System.Drawing.Size(204, 22)
        Me.ParametresToolStripMenuItem.Text = "&Informations sur l'application"
        '
        'ParametresSIGToolStripMenuItem
        '
        Me.ParametresSIGToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.OuvrirDansUnNavigateurToolStripMenuItem})
        Me.ParametresSIGToolStripMenuItem.Name = "ParametresSIGToolStripMenuItem"
        Me.ParametresSIGToolStripMenuItem.Size = New System.Drawing.Size(204, 22)
        Me.ParametresSIGToolStripMenuItem.Text = "Paramètre SIG"
        '
        'OuvrirDansUnNavigateurToolStripMenuItem
        '
        Me.OuvrirDansUnNavigateurToolStripMenuItem.Name = "OuvrirDansUnNavigateurToolStripMenuItem"
        Me.OuvrirDansUnNavigateurToolStripMenuItem.Size = New System.Drawing.Size(211, 22)
        Me.OuvrirDansUnNavigateurToolStripMenuItem.Text = "Ouvrir dans un navigateur"
        '
        'ParametreAffichageToolStripMenuItem
        '
        Me.ParametreAffichageToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.AffichagePourPetiteResolutionToolStripMenuItem})
        Me.ParametreAffichageToolStripMenuItem.Name = "ParametreAffichageToolStripMenuItem"
        Me.ParametreAffichageToolStripMenuItem.Size = New System.Drawing.Size(204, 22)
        Me.ParametreAffichageToolStripMenuItem.Text = "Paramètre d'affichage"
        '
        'AffichagePourPetiteResolutionToolStripMenuItem
        '
        Me.AffichagePourPetiteResolutionToolStripMenuItem.Name = "AffichagePourPetiteResolutionToolStripMenuItem"
        Me.AffichagePourPetiteResolutionToolStripMenuItem.Size = New System.Drawing.Size(242, 22)
        Me.AffichagePourPetiteResolutionToolStripMenuItem.Text = "Affichage pour petite résolution"
        '
        'AideToolStripMenuItem
        '
        Me.AideToolStripMenuItem.Name = "AideToolStripMenuItem"
        Me.AideToolStripMenuItem.ShortcutKeys = System.Windows.Forms.Keys.F1
        Me.AideToolStripMenuItem.Size = New System.Drawing.Size(204, 22)
        Me.AideToolStripMenuItem.Text = "Aide"
        Me.AideToolStripMenuItem.Visible = False
        '
        'AProposToolStripMenuItem
        '
        Me.AProposToolStripMenuItem.Name = "AProposToolStripMenuItem"
        Me.AProposToolStripMenuItem.Size = New System.Drawing.Size(204, 22)
        Me.AProposToolStripMenuItem.Text = "&A propos"
        '
        'ImageList1
        '
        Me.ImageList1.ImageStream = CType(resources.GetObject("ImageList1.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.ImageList1.TransparentColor = System.Drawing.Color.Transparent
        Me.ImageList1.Images.SetKeyName(0, "FAVORI_OFF")
        Me.ImageList1.Images.SetKeyName(1, "FAVORI_ON")
        Me.ImageList1.Images.SetKeyName(2, "PARAMETRE_OFF")
        Me.ImageList1.Images.SetKeyName(3, "PARAMETRE_ON")
        Me.ImageList1.Images.SetKeyName(4, "AGRANDIR_OFF")
        Me.ImageList1.Images.SetKeyName(5, "AGRANDIR_ON")
        Me.ImageList1.Images.SetKeyName(6, "RAFRAICHIR_OFF")
        Me.ImageList1.Images.SetKeyName(7, "RAFRAICHIR_ON")
        Me.ImageList1.Images.SetKeyName(8, "QUITTER_OFF")
        Me.ImageList1.Images.SetKeyName(9, "QUITTER_ON")
        Me.ImageList1.Images.SetKeyName(10, "MINIMISER_OFF")
        Me.ImageList1.Images.SetKeyName(11, "MINIMISER_ON")
        '
        'FavoritesMenuStrip1
        '
        Me.FavoritesMenuStrip1.ImageScalingSize = New System.Drawing.Size(24, 24)
        Me.FavoritesMenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.GererToolStripMenuItem, Me.ToolStripSeparator1})
        Me.FavoritesMenuStrip1.Name = "ParametresMenuStrip1"
        Me.FavoritesMenuStrip1.ShowImageMargin = False
        Me.FavoritesMenuStrip1.Size = New System.Drawing.Size(133, 32)
        '
        'GererToolStripMenuItem
        '
        Me.GererToolStripMenuItem.Name = "GererToolStripMenuItem"
        Me.GererToolStripMenuItem.Size = New System.Drawing.Size(132, 22)
        Me.GererToolStripMenuItem.Text = "Gérer les favoris"
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New System.Drawing.Size(129, 6)
        '
        'FavoritesButton
        '
        Me.FavoritesButton.ContextMenuStrip = Me.FavoritesMenuStrip1
        Me.FavoritesButton.FlatAppearance.BorderSize = 0
        Me.FavoritesButton.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent
        Me.FavoritesButton.FlatAppearance.MouseOverBackColor = System.Drawing.Color.Transparent
        Me.FavoritesButton.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.FavoritesButton.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FavoritesButton.ImageKey = "FAVORI_OFF"
        Me.FavoritesButton.ImageList = Me.ImageList1
        Me.FavoritesButton.Location = New System.Drawing.Point(305, 121)
        Me.FavoritesButton.Margin = New System.Windows.Forms.Padding(0)
        Me.FavoritesButton.Name = "FavoritesButton"
        Me.FavoritesButton.Size = New System.Drawing.Size(24, 21)
        Me.FavoritesButton.TabIndex = 35
        Me.ToolTip1.SetToolTip(Me.FavoritesButton, "Favoris")
        Me.FavoritesButton.UseVisualStyleBackColor = True
        '
        'OptionsButton
        '
        Me.OptionsButton.ContextMenuStrip = Me.ParametresMenuStrip1
        Me.OptionsButton.FlatAppearance.BorderSize = 0
        Me.OptionsButton.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent
        Me.OptionsButton.FlatAppearance.MouseOverBackColor = System.Drawing.Color.Transparent
        Me.OptionsButton.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.OptionsButton.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.OptionsButton.ImageKey = "PARAMETRE_OFF"
        Me.OptionsButton.ImageList = Me.ImageList1
        Me.OptionsButton.Location = New System.Drawing.Point(329, 121)
        Me.OptionsButton.Margin = New System.Windows.Forms.Padding(0)
        Me.OptionsButton.Name = "OptionsButton"
        Me.OptionsButton.Size = New System.Drawing.Size(24, 21)
        Me.OptionsButton.TabIndex = 33
        Me.ToolTip1.SetToolTip(Me.OptionsButton, "Paramètres")
        Me.OptionsButton.UseVisualStyleBackColor = True
        '
        'ReloadButton
        '
        Me.ReloadButton.FlatAppearance.BorderSize = 0
        Me.ReloadButton.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent
        Me.ReloadButton.FlatAppearance.MouseOverBackColor = System.Drawing.Color.Transparent
        Me.ReloadButton.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.ReloadButton.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ReloadButton.ImageKey = "RAFRAICHIR_OFF"
        Me.ReloadButton.ImageList = Me.ImageList1
        Me.ReloadButton.Location = New System.Drawing.Point(353, 121)
        Me.ReloadButton.Margin = New System.Windows.Forms.Padding(0)
        Me.ReloadButton.Name = "ReloadButton"
        Me.ReloadButton.Size = New System.Drawing.Size(24, 21)
        Me.ReloadButton.TabIndex = 32
        Me.ToolTip1.SetToolTip(Me.ReloadButton, "Relancer")
        Me.ReloadButton.UseVisualStyleBackColor = True
        Me.ReloadButton.Visible = False
        '
        'MinimizeButton
        '
        Me.MinimizeButton.FlatAppearance.BorderSize = 0
        Me.MinimizeButton.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent
        Me.MinimizeButton.FlatAppearance.MouseOverBackColor = System.Drawing.Color.Transparent
        Me.MinimizeButton.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.MinimizeButton.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.MinimizeButton.ImageKey = "MINIMISER_OFF"
        Me.MinimizeButton.ImageList = Me.ImageList1
        Me.MinimizeButton.Location = New System.Drawing.Point(377, 121)
        Me.MinimizeButton.Margin = New System.Windows.Forms.Padding(0)
        Me.MinimizeButton.Name = "MinimizeButton"
        Me.MinimizeButton.Size = New System.Drawing.Size(24, 21)
        Me.MinimizeButton.TabIndex = 31
        Me.ToolTip1.SetToolTip(Me.MinimizeButton, "Minimiser")
        Me.MinimizeButton.UseVisualStyleBackColor = True
        '
        'MaximizeButton
        '
        Me.MaximizeButton.FlatAppearance.BorderSize = 0
        Me.MaximizeButton.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent
        Me.MaximizeButton.FlatAppearance.MouseOverBackColor = System.Drawing.Color.Transparent
        Me.MaximizeButton.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.MaximizeButton.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.MaximizeButton.ImageKey = "AGRANDIR_OFF"
        Me.MaximizeButton.ImageList = Me.ImageList1
        Me.MaximizeButton.Location = New System.Drawing.Point(401, 121)
        Me.MaximizeButton.Margin = New System.Windows.Forms.Padding(0)
        Me.MaximizeButton.Name = "MaximizeButton"
        Me.MaximizeButton.Size = New System.Drawing.Size(24, 21)
        Me.MaximizeButton.TabIndex = 30
        Me.ToolTip1.SetToolTip(Me.MaximizeButton, "Agrandir/Minimiser")
        Me.MaximizeButton.UseVisualStyleBackColor = True
        '
        'CloseButton
        '
        Me.CloseButton.FlatAppearance.BorderSize = 0
        Me.CloseButton.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent
        Me.CloseButton.FlatAppearance.MouseOverBackColor = System.Drawing.Color.Transparent
        Me.CloseButton.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.CloseButton.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.CloseButton.ImageKey = "QUITTER_OFF"
        Me.CloseButton.ImageList = Me.ImageList1
        Me.CloseButton.Location = New System.Drawing.Point(425, 121)
        Me.CloseButton.Margin = New System.Windows.Forms.Padding(0)
        Me.CloseButton.Name = "CloseButton"
        Me.CloseButton.Size = New System.Drawing.Size(24, 21)
        Me.CloseButton.TabIndex = 29
        Me.ToolTip1.SetToolTip(Me.CloseButton, "Quitter")
        Me.CloseButton.UseVisualStyleBackColor = True
        '
        'PanelBas
        '
        Me.PanelBas.BackColor = System.Drawing.SystemColors.Control
        Me.PanelBas.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.PanelBas.FlowDirection = System.Windows.Forms.FlowDirection.RightToLeft
        Me.PanelBas.Location = New System.Drawing.Point(0, 336)
        Me.PanelBas.Name = "PanelBas"
        Me.PanelBas.Size = New System.Drawing.Size(801, 24)
        Me.PanelBas.TabIndex = 29
        '
        'PanelSurface
        '
        Me.PanelSurface.BackColor = System.Drawing.SystemColors.Control
        Me.PanelSurface.Controls.Add(Me.PanelBienvenue)
        Me.PanelSurface.Controls.Add(Me.FavoritesButton)
        Me.PanelSurface.Controls.Add(Me.OptionsButton)
        Me.PanelSurface.Controls.Add(Me.ReloadButton)
        Me.PanelSurface.Controls.Add(Me.MinimizeButton)
        Me.PanelSurface.Controls.Add(Me.MaximizeButton)
        Me.PanelSurface.Controls.Add(Me.CloseButton)
        Me.PanelSurface.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PanelSurface.Location = New System.Drawing.Point(0, 0)
        Me.PanelSurface.Name = "PanelSurface"
        Me.PanelSurface.Size = New System.Drawing.Size(801, 336)
        Me.PanelSurface.TabIndex = 30
        '
        'PanelBienvenue
        '
        Me.PanelBienvenue.AutoSize = True
        Me.PanelBienvenue.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.PanelBienvenue.Controls.Add(Me.PictureBox1)
        Me.PanelBienvenue.Controls.Add(Me.LblBienvenue)
        Me.PanelBienvenue.Location = New System.Drawing.Point(3, 3)
        Me.PanelBienvenue.Name = "PanelBienvenue"
        Me.PanelBienvenue.Size = New System.Drawing.Size(567, 115)
        Me.PanelBienvenue.TabIndex = 36
        '
        'PictureBox1
        '
        Me.PictureBox1.ErrorImage = Global.Prisalia.My.Resources.Resources.favicon
        Me.PictureBox1.Image = Global.Prisalia.My.Resources.Resources.prisaliapng
        Me.PictureBox1.Location = New System.Drawing.Point(91, 34)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(48, 48)
        Me.PictureBox1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.PictureBox1.TabIndex = 29
        Me.PictureBox1.TabStop = False
        '
        'LblBienvenue
        '
        Me.LblBienvenue.AutoSize = True
        Me.LblBienvenue.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.0!, System.Drawing.FontStyle.Italic, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LblBienvenue.Location = New System.Drawing.Point(145, 46)
        Me.LblBienvenue.Name = "LblBienvenue"
        Me.LblBienvenue.Size = New System.Drawing.Size(305, 24)
        Me.LblBienvenue.TabIndex = 28
        Me.LblBienvenue.Text = "Bienvenue sur le navigateur Torriria"
        '
        'PrisaliaMainForm
        '
        Me.AccessibleName = ""
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(801, 360)
        Me.ControlBox = False
        Me.Controls.Add(Me.PanelSurface)
        Me.Controls.Add(Me.PanelBas)
        Me.Controls.Add(Me.StatusStrip1)
        Me.DoubleBuffered = True
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.KeyPreview = True
        Me.Name = "PrisaliaMainForm"
        Me.ParametresMenuStrip1.ResumeLayout(False)
        Me.FavoritesMenuStrip1.ResumeLayout(False)
        Me.PanelSurface.ResumeLayout(False)
        Me.PanelSurface.PerformLayout()
        Me.PanelBienvenue.ResumeLayout(False)
        Me.PanelBienvenue.PerformLayout()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents StatusStrip1 As System.Windows.Forms.StatusStrip
    Friend WithEvents ParametresMenuStrip1 As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents AProposToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ParametresToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents AideToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents FavoritesMenuStrip1 As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents GererToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ImageList1 As System.Windows.Forms.ImageList
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents PanelBas As System.Windows.Forms.FlowLayoutPanel
    Friend WithEvents PanelSurface As System.Windows.Forms.Panel
    Friend WithEvents PanelBienvenue As System.Windows.Forms.Panel
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents LblBienvenue As System.Windows.Forms.Label
    Friend WithEvents FavoritesButton As System.Windows.Forms.Button
    Friend WithEvents OptionsButton As System.Windows.Forms.Button
    Friend WithEvents ReloadButton As System.Windows.Forms.Button
    Friend WithEvents MinimizeButton As System.Windows.Forms.Button
    Friend WithEvents MaximizeButton As System.Windows.Forms.Button
    Friend WithEvents CloseButton As System.Windows.Forms.Button
    Friend WithEvents ParametresSIGToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents OuvrirDansUnNavigateurToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ParametreAffichageToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents AffichagePourPetiteResolutionToolStripMenuItem As ToolStripMenuItem
End Class
