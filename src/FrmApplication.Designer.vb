<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmApplication
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal Disposing As Boolean)
        If Disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(Disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Public ToolTip1 As System.Windows.Forms.ToolTip
    Public WithEvents FlashApplication As AxShockwaveFlashObjects.AxShockwaveFlash
    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FrmApplication))
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.FlashApplication = New AxShockwaveFlashObjects.AxShockwaveFlash()
        CType(Me.FlashApplication, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'FlashApplication
        '
        Me.FlashApplication.Dock = System.Windows.Forms.DockStyle.Fill
        Me.FlashApplication.Enabled = True
        Me.FlashApplication.Location = New System.Drawing.Point(0, 0)
        Me.FlashApplication.Name = "FlashApplication"
        Me.FlashApplication.OcxState = CType(resources.GetObject("FlashApplication.OcxState"), System.Windows.Forms.AxHost.State)
        Me.FlashApplication.Size = New System.Drawing.Size(587, 579)
        Me.FlashApplication.TabIndex = 0
        '
        'FrmApplication
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.ClientSize = New System.Drawing.Size(587, 579)
        Me.ControlBox = False
        Me.Controls.Add(Me.FlashApplication)
        Me.Cursor = System.Windows.Forms.Cursors.Default
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Location = New System.Drawing.Point(7, 29)
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "FrmApplication"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.ShowInTaskbar = False
        Me.Text = "Application"
        CType(Me.FlashApplication, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
End Class
