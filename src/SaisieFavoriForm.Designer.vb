<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class SaisieFavoriForm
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
        Me.Label1 = New System.Windows.Forms.Label()
        Me.TxtUrl = New System.Windows.Forms.TextBox()
        Me.FlowLayoutPanel1 = New System.Windows.Forms.FlowLayoutPanel()
        Me.IgnorerButton = New System.Windows.Forms.Button()
        Me.ValiderButton = New System.Windows.Forms.Button()
        Me.FlowLayoutPanel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(12, 9)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(615, 39)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Aucun favori n'a encore été défini. Afin que Prisalia puisse créer les  favoris l" & _
    "iés à votre application habituelle, veuillez en saisir l'adresse :"
        '
        'TxtUrl
        '
        Me.TxtUrl.Location = New System.Drawing.Point(15, 63)
        Me.TxtUrl.Name = "TxtUrl"
        Me.TxtUrl.Size = New System.Drawing.Size(629, 20)
        Me.TxtUrl.TabIndex = 1
        Me.TxtUrl.Text = "http://"
        '
        'FlowLayoutPanel1
        '
        Me.FlowLayoutPanel1.Controls.Add(Me.IgnorerButton)
        Me.FlowLayoutPanel1.Controls.Add(Me.ValiderButton)
        Me.FlowLayoutPanel1.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.FlowLayoutPanel1.FlowDirection = System.Windows.Forms.FlowDirection.RightToLeft
        Me.FlowLayoutPanel1.Location = New System.Drawing.Point(0, 102)
        Me.FlowLayoutPanel1.Name = "FlowLayoutPanel1"
        Me.FlowLayoutPanel1.Padding = New System.Windows.Forms.Padding(0, 0, 10, 0)
        Me.FlowLayoutPanel1.Size = New System.Drawing.Size(659, 29)
        Me.FlowLayoutPanel1.TabIndex = 2
        '
        'IgnorerButton
        '
        Me.IgnorerButton.Location = New System.Drawing.Point(571, 3)
        Me.IgnorerButton.Name = "IgnorerButton"
        Me.IgnorerButton.Size = New System.Drawing.Size(75, 23)
        Me.IgnorerButton.TabIndex = 0
        Me.IgnorerButton.Text = "Ignorer"
        Me.IgnorerButton.UseVisualStyleBackColor = True
        '
        'ValiderButton
        '
        Me.ValiderButton.Location = New System.Drawing.Point(490, 3)
        Me.ValiderButton.Name = "ValiderButton"
        Me.ValiderButton.Size = New System.Drawing.Size(75, 23)
        Me.ValiderButton.TabIndex = 1
        Me.ValiderButton.Text = "Valider"
        Me.ValiderButton.UseVisualStyleBackColor = True
        '
        'SaisieFavoriForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(659, 131)
        Me.Controls.Add(Me.FlowLayoutPanel1)
        Me.Controls.Add(Me.TxtUrl)
        Me.Controls.Add(Me.Label1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "SaisieFavoriForm"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.Text = "Saisie de l'adresse de votre application"
        Me.FlowLayoutPanel1.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents TxtUrl As System.Windows.Forms.TextBox
    Friend WithEvents FlowLayoutPanel1 As System.Windows.Forms.FlowLayoutPanel
    Friend WithEvents IgnorerButton As System.Windows.Forms.Button
    Friend WithEvents ValiderButton As System.Windows.Forms.Button
End Class
