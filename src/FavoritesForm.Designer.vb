<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FavoritesForm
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
        Me.DataGridView1 = New System.Windows.Forms.DataGridView()
        Me.FlowLayoutPanel1 = New System.Windows.Forms.FlowLayoutPanel()
        Me.AnnulerButton = New System.Windows.Forms.Button()
        Me.EnregistrerButton = New System.Windows.Forms.Button()
        Me.SupprimerButton = New System.Windows.Forms.Button()
        Me.AjouterButton = New System.Windows.Forms.Button()
        Me.ParDefautColumn = New System.Windows.Forms.DataGridViewCheckBoxColumn()
        Me.NomColumn = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.TypeAppliColumn = New System.Windows.Forms.DataGridViewComboBoxColumn()
        Me.SousTypeColumn = New System.Windows.Forms.DataGridViewComboBoxColumn()
        Me.AdresseColumn = New System.Windows.Forms.DataGridViewTextBoxColumn()
        CType(Me.DataGridView1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.FlowLayoutPanel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'DataGridView1
        '
        Me.DataGridView1.AllowUserToAddRows = False
        Me.DataGridView1.AllowUserToDeleteRows = False
        Me.DataGridView1.AllowUserToResizeRows = False
        Me.DataGridView1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.DataGridView1.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        Me.DataGridView1.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.ParDefautColumn, Me.NomColumn, Me.TypeAppliColumn, Me.SousTypeColumn, Me.AdresseColumn})
        Me.DataGridView1.Location = New System.Drawing.Point(8, 8)
        Me.DataGridView1.Margin = New System.Windows.Forms.Padding(2)
        Me.DataGridView1.Name = "DataGridView1"
        Me.DataGridView1.RowTemplate.Height = 24
        Me.DataGridView1.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.DataGridView1.Size = New System.Drawing.Size(817, 214)
        Me.DataGridView1.TabIndex = 5
        '
        'FlowLayoutPanel1
        '
        Me.FlowLayoutPanel1.AutoSize = True
        Me.FlowLayoutPanel1.Controls.Add(Me.AnnulerButton)
        Me.FlowLayoutPanel1.Controls.Add(Me.EnregistrerButton)
        Me.FlowLayoutPanel1.Controls.Add(Me.SupprimerButton)
        Me.FlowLayoutPanel1.Controls.Add(Me.AjouterButton)
        Me.FlowLayoutPanel1.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.FlowLayoutPanel1.FlowDirection = System.Windows.Forms.FlowDirection.RightToLeft
        Me.FlowLayoutPanel1.Location = New System.Drawing.Point(0, 227)
        Me.FlowLayoutPanel1.Name = "FlowLayoutPanel1"
        Me.FlowLayoutPanel1.Padding = New System.Windows.Forms.Padding(0, 0, 5, 0)
        Me.FlowLayoutPanel1.Size = New System.Drawing.Size(833, 29)
        Me.FlowLayoutPanel1.TabIndex = 10
        '
        'AnnulerButton
        '
        Me.AnnulerButton.Location = New System.Drawing.Point(759, 2)
        Me.AnnulerButton.Margin = New System.Windows.Forms.Padding(2)
        Me.AnnulerButton.Name = "AnnulerButton"
        Me.AnnulerButton.Size = New System.Drawing.Size(67, 23)
        Me.AnnulerButton.TabIndex = 7
        Me.AnnulerButton.Text = "Annuler"
        Me.AnnulerButton.UseVisualStyleBackColor = True
        '
        'EnregistrerButton
        '
        Me.EnregistrerButton.Location = New System.Drawing.Point(688, 2)
        Me.EnregistrerButton.Margin = New System.Windows.Forms.Padding(2)
        Me.EnregistrerButton.Name = "EnregistrerButton"
        Me.EnregistrerButton.Size = New System.Drawing.Size(67, 23)
        Me.EnregistrerButton.TabIndex = 8
        Me.EnregistrerButton.Text = "Enregistrer"
        Me.EnregistrerButton.UseVisualStyleBackColor = True
        '
        'SupprimerButton
        '
        Me.SupprimerButton.Location = New System.Drawing.Point(608, 3)
        Me.SupprimerButton.Name = "SupprimerButton"
        Me.SupprimerButton.Size = New System.Drawing.Size(75, 23)
        Me.SupprimerButton.TabIndex = 10
        Me.SupprimerButton.Text = "Supprimer"
        Me.SupprimerButton.UseVisualStyleBackColor = True
        '
        'AjouterButton
        '
        Me.AjouterButton.Location = New System.Drawing.Point(536, 2)
        Me.AjouterButton.Margin = New System.Windows.Forms.Padding(2)
        Me.AjouterButton.Name = "AjouterButton"
        Me.AjouterButton.Size = New System.Drawing.Size(67, 23)
        Me.AjouterButton.TabIndex = 9
        Me.AjouterButton.Text = "Ajouter"
        Me.AjouterButton.UseVisualStyleBackColor = True
        '
        'ParDefautColumn
        '
        Me.ParDefautColumn.HeaderText = "Par défaut"
        Me.ParDefautColumn.Name = "ParDefautColumn"
        Me.ParDefautColumn.Width = 80
        '
        'NomColumn
        '
        Me.NomColumn.HeaderText = "Nom"
        Me.NomColumn.Name = "NomColumn"
        Me.NomColumn.Width = 130
        '
        'TypeAppliColumn
        '
        Me.TypeAppliColumn.DisplayStyle = System.Windows.Forms.DataGridViewComboBoxDisplayStyle.ComboBox
        Me.TypeAppliColumn.HeaderText = "Type d'application"
        Me.TypeAppliColumn.Name = "TypeAppliColumn"
        '
        'SousTypeColumn
        '
        Me.SousTypeColumn.DisplayStyle = System.Windows.Forms.DataGridViewComboBoxDisplayStyle.ComboBox
        Me.SousTypeColumn.HeaderText = "Sous-Type"
        Me.SousTypeColumn.Name = "SousTypeColumn"
        '
        'AdresseColumn
        '
        Me.AdresseColumn.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.AdresseColumn.HeaderText = "Adresse"
        Me.AdresseColumn.Name = "AdresseColumn"
        '
        'FavoritesForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(833, 256)
        Me.Controls.Add(Me.FlowLayoutPanel1)
        Me.Controls.Add(Me.DataGridView1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.Margin = New System.Windows.Forms.Padding(2)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "FavoritesForm"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.Text = "Gestion des favoris"
        CType(Me.DataGridView1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.FlowLayoutPanel1.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents DataGridView1 As System.Windows.Forms.DataGridView
    Friend WithEvents FlowLayoutPanel1 As System.Windows.Forms.FlowLayoutPanel
    Friend WithEvents AnnulerButton As System.Windows.Forms.Button
    Friend WithEvents EnregistrerButton As System.Windows.Forms.Button
    Friend WithEvents AjouterButton As System.Windows.Forms.Button
    Friend WithEvents SupprimerButton As System.Windows.Forms.Button
    Friend WithEvents ParDefautColumn As System.Windows.Forms.DataGridViewCheckBoxColumn
    Friend WithEvents NomColumn As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents TypeAppliColumn As System.Windows.Forms.DataGridViewComboBoxColumn
    Friend WithEvents SousTypeColumn As System.Windows.Forms.DataGridViewComboBoxColumn
    Friend WithEvents AdresseColumn As System.Windows.Forms.DataGridViewTextBoxColumn
End Class
