''' <summary>
''' Shows an application as a small connector in the main form's bottom panel rather than as a
''' window or tab. The application control sits in a 1-pixel-wide panel beside a 16x16 icon.
''' OpenApplication shows the main form, subscribes to the application's close, detach and attach
''' events, and adds this strip to PanelBas. Detaching moves the application into a new
''' FormApplicationParent window and disables the icon's "Détacher" item. Attaching closes that
''' window with force and calls OpenApplication again without subscribing. Closing force-closes the
''' current parent and removes the strip.
''' </summary>
Public Class WebSocketConnectContext
    Inherits FlowLayoutPanel
    Implements IApplicationParent

    Private _application As IAbstractApplication
    Private _mainForm As Form
    Private _panelWebSocket As Panel
    Private _webSocketConnect As PictureBox
    Public Event ApplicationClosed(ByVal sender As IApplicationParent) Implements IApplicationParent.ApplicationClosed
    Public Event ApplicationChanged(ByVal sender As IApplicationParent) Implements IApplicationParent.ApplicationChanged

    Public ReadOnly Property Application As IAbstractApplication Implements IApplicationParent.Application
        Get
            Return _application
        End Get
    End Property

    Public Sub New(mainForm As Form, applicationName As String)
        Me._mainForm = mainForm
        Me.FlowDirection = Windows.Forms.FlowDirection.LeftToRight
        Me.Width = 30

        Me._panelWebSocket = New Panel
        Me._panelWebSocket.Width = 1
        Me.Controls.Add(Me._panelWebSocket)

        Me._webSocketConnect = New PictureBox
        Me._webSocketConnect.Image = My.Resources.websocket
        Me._webSocketConnect.Width = 16
        Me._webSocketConnect.Height = 16

        Dim toolTipConnecteur As New ToolTip()
        toolTipConnecteur.SetToolTip(Me._webSocketConnect, "Connecteur websocket " + applicationName)

        Me.Controls.Add(Me._webSocketConnect)

        Dim menuContextuel As New ContextMenuStrip()
        Dim itemDetacher As New ToolStripMenuItem() With {.Text = "Détacher", .Name = "websocketMenuDetachement"}
        AddHandler itemDetacher.Click, AddressOf websocketMenuDetachement_Click
        menuContextuel.Items.Add(itemDetacher)
        Me._webSocketConnect.ContextMenuStrip = menuContextuel

        AddHandler Me._webSocketConnect.MouseClick, AddressOf websocket_MouseClick
    End Sub

    Private Sub websocket_MouseClick(sender As Object, e As MouseEventArgs) Handles MyBase.MouseClick
        If e.Button = Windows.Forms.MouseButtons.Right And sender.GetType Is GetType(PictureBox) Then
            ' Opens the menu above the icon with the right edges aligned. For a 16-pixel icon and
            ' a 100x30 menu the offset is (16 - 100, -30 - 4) = (-84, -34). Only clicks whose
            ' sender is a PictureBox act.
            CType(sender, PictureBox).ContextMenuStrip.Show(sender, (0 - CType(sender, PictureBox).ContextMenuStrip.Width) + sender.width, (0 - CType(sender, PictureBox).ContextMenuStrip.Height) - 4)
        End If
    End Sub

    Private Sub websocketMenuDetachement_Click(sender As Object, e As System.EventArgs)
        Me._application.DetachApplication(False, False, FormWindowState.Normal, Nothing, Nothing, False)
    End Sub

    Public Sub OpenApplication(ByVal app As IAbstractApplication, Optional ByVal AddHandlers As Boolean = True)
        Me._mainForm.Show()
        Me._application = app
        Me._application.ApplicationParent = Nothing 'On supprime le parent
        Me._webSocketConnect.ContextMenuStrip.Items(0).Enabled = True 'On autorise la détachement
        ' The attach path passes False because the handlers from the first call are still
        ' attached; adding them again would run each handler twice per event.
        If AddHandlers Then
            AddHandler app.ApplicationClosed, AddressOf Me.OnClosedApplication
            AddHandler app.ApplicationDetached, AddressOf Me.OnDetachedApplication
            AddHandler app.ApplicationAttached, AddressOf Me.OnAttachedApplication
        End If
        app.ApplicationParent = Me
        Me._panelWebSocket.Controls.Add(app)
        DirectCast(Me._mainForm, PrisaliaMainForm).PanelBas.Controls.Add(Me)
    End Sub

    Private Sub OnDetachedApplication(ByVal app As IAbstractApplication, ByVal e As ApplicationDetachEventArgs)
        ' Acts only while this strip is the application's parent; otherwise nothing happens.
        If Me._application.ApplicationParent Is Me Then
            Dim newParent As New FormApplicationParent(app)
            newParent.TopMost = e.TopMost
            newParent.WindowState = e.WindowState
            ' An empty location or size leaves the window's default start position or size.
            If Not e.Location.IsEmpty Then
                newParent.StartPosition = FormStartPosition.Manual
                newParent.Location = e.Location
            End If
            If Not e.Size.IsEmpty Then
                newParent.Size = e.Size
            End If
            If e.HideOthers Then
                ' OnClosedApplication shows the main form again when a detached window's
                ' application closes.
                Me._mainForm.Hide()
            End If

            newParent.Show()
            Me._webSocketConnect.ContextMenuStrip.Items(0).Enabled = False 'On interdit la détachement
        End If
    End Sub

    Private Sub OnAttachedApplication(ByVal app As IAbstractApplication)
        ' Only a window parent is handled, and Close(True) bypasses the window's RequestClose
        ' cancellation.
        If TypeOf app.ApplicationParent Is FormApplicationParent Then
            DirectCast(app.ApplicationParent, FormApplicationParent).Close(True)
            app.ApplicationManager.MainForm.BringToFront()
            Me.OpenApplication(app, False)
        End If
    End Sub

    Private Sub OnClosedApplication(ByVal app As IAbstractApplication)
        Dim parent As IApplicationParent = app.ApplicationParent
        If parent IsNot Nothing Then
            ' When the parent is this strip, Close does nothing and the strip is removed below.
            parent.Close(True)
            ' A detach with HideOthers may have hidden the main form.
            If TypeOf parent Is FormApplicationParent AndAlso Not Me._mainForm.Visible Then
                Me._mainForm.Show()
            End If
        End If
        DirectCast(Me._mainForm, PrisaliaMainForm).PanelBas.Controls.Remove(Me)
    End Sub

    ''' <summary>
    ''' This does nothing; the strip leaves PanelBas in OnClosedApplication instead.
    ''' </summary>
    Public Sub Close(Optional ByVal force As Boolean = False) Implements IApplicationParent.Close
    End Sub

    Public Sub AfficheErreurChargement()
        Dim labelErreur As New Label
        labelErreur.Font = New Font("Microsoft Sans Serif", 8, FontStyle.Italic)
        labelErreur.TextAlign = ContentAlignment.MiddleCenter
        labelErreur.AutoSize = True
        labelErreur.Text = "Erreur de chargement de l'url"

        ' The application control is swapped for a small error label inside the same 1-pixel
        ' panel.
        Me._panelWebSocket.Controls.Remove(Me._application)
        Me._panelWebSocket.Controls.Add(labelErreur)
    End Sub

    Public Sub setAffichagePetiteResolution(choix As Boolean) Implements IApplicationParent.setAffichagePetiteResolution
    End Sub
End Class
