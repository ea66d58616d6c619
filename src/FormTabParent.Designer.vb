<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FormTabParent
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FormTabParent))
        Me.ImageList1 = New System.Windows.Forms.ImageList(Me.components)
        Me.PanelSurface = New System.Windows.Forms.Panel()
        Me.AttachButton = New System.Windows.Forms.Button()
        Me.MinimizeButton = New System.Windows.Forms.Button()
        Me.MaximizeButton = New System.Windows.Forms.Button()
        Me.CloseButton = New System.Windows.Forms.Button()
        Me.PanelSurface.SuspendLayout()
        Me.SuspendLayout()
        '
        'ImageList1
        '
        Me.ImageList1.ImageStream = CType(resources.GetObject("ImageList1.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.ImageList1.TransparentColor = System.Drawing.Color.Transparent
        Me.ImageList1.Images.SetKeyName(0, "AGRANDIR_OFF")
        Me.ImageList1.Images.SetKeyName(1, "AGRANDIR_ON")
        Me.ImageList1.Images.SetKeyName(2, "QUITTER_OFF")
        Me.ImageList1.Images.SetKeyName(3, "QUITTER_ON")
        Me.ImageList1.Images.SetKeyName(4, "MINIMISER_OFF")
        Me.ImageList1.Images.SetKeyName(5, "MINIMISER_ON")
        Me.ImageList1.Images.SetKeyName(6, "HOME_OFF")
        Me.ImageList1.Images.SetKeyName(7, "HOME_ON")
        '
        'PanelSurface
        '
        Me.PanelSurface.Controls.Add(Me.AttachButton)
        Me.PanelSurface.Controls.Add(Me.MinimizeButton)
        Me.PanelSurface.Controls.Add(Me.MaximizeButton)
        Me.PanelSurface.Controls.Add(Me.CloseButton)
        Me.PanelSurface.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PanelSurface.Location = New System.Drawing.Point(0, 0)
        Me.PanelSurface.Name = "PanelSurface"
        Me.PanelSurface.Size = New System.Drawing.Size(800, 450)
        Me.PanelSurface.TabIndex = 0
        '
        'AttachButton
        '
        Me.AttachButton.FlatAppearance.BorderSize = 0
        Me.AttachButton.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent
        Me.AttachButton.FlatAppearance.MouseOverBackColor = System.Drawing.Color.Transparent
        Me.AttachButton.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.AttachButton.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.AttachButton.ImageKey = "HOME_OFF"
        Me.AttachButton.ImageList = Me.ImageList1
        Me.AttachButton.Location = New System.Drawing.Point(352, 215)
        Me.AttachButton.Margin = New System.Windows.Forms.Padding(0)
        Me.AttachButton.Name = "AttachButton"
        Me.AttachButton.Size = New System.Drawing.Size(24, 21)
        Me.AttachButton.TabIndex = 36
        Me.AttachButton.UseVisualStyleBackColor = True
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
        Me.MinimizeButton.Location = New System.Drawing.Point(376, 215)
        Me.MinimizeButton.Margin = New System.Windows.Forms.Padding(0)
        Me.MinimizeButton.Name = "MinimizeButton"
        Me.MinimizeButton.Size = New System.Drawing.Size(24, 21)
        Me.MinimizeButton.TabIndex = 35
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
        Me.MaximizeButton.Location = New System.Drawing.Point(400, 215)
        Me.MaximizeButton.Margin = New System.Windows.Forms.Padding(0)
        Me.MaximizeButton.Name = "MaximizeButton"
        Me.MaximizeButton.Size = New System.Drawing.Size(24, 21)
        Me.MaximizeButton.TabIndex = 34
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
        Me.CloseButton.Location = New System.Drawing.Point(424, 215)
        Me.CloseButton.Margin = New System.Windows.Forms.Padding(0)
        Me.CloseButton.Name = "CloseButton"
        Me.CloseButton.Size = New System.Drawing.Size(24, 21)
        Me.CloseButton.TabIndex = 33
        Me.CloseButton.UseVisualStyleBackColor = True
        '
        'FormTabParent
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(800, 450)
        Me.ControlBox = False
        Me.Controls.Add(Me.PanelSurface)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.KeyPreview = True
        Me.Name = "FormTabParent"
        Me.PanelSurface.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents ImageList1 As System.Windows.Forms.ImageList
    Friend WithEvents PanelSurface As System.Windows.Forms.Panel
    Friend WithEvents AttachButton As System.Windows.Forms.Button
    Friend WithEvents MinimizeButton As System.Windows.Forms.Button
    Friend WithEvents MaximizeButton As System.Windows.Forms.Button
    Friend WithEvents CloseButton As System.Windows.Forms.Button
End Class
