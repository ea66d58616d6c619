''' <summary>
''' Hosts one IAbstractApplication in the bottom panel of a PrisaliaMainForm, next to a 16-pixel
''' icon. The icon's context menu toggles the width of the hosting area or detaches the application.
''' OpenApplication places the application in the inner panel and subscribes to its closed, detached
''' and attached events. On detach the application moves into a new FormApplicationParent window and
''' the menu items are disabled. On reattach that window is closed and OpenApplication runs again
''' without adding the handlers a second time.
''' </summary>
Public Class FlexPlayerContext
    Inherits FlowLayoutPanel
    Implements IApplicationParent

    ''' <summary>
    ''' Nothing until OpenApplication runs, and the detach menu and event handlers dereference it.
    ''' </summary>
    Private _application As IAbstractApplication
    Private _mainForm As Form
    Private _panelFlexPlayer As Panel
    Private _pastilleFlexPlayer As PictureBox

    Public Event ApplicationClosed As IApplicationParent.ApplicationClosedEventHandler Implements IApplicationParent.ApplicationClosed
    Public Event ApplicationChanged As IApplicationParent.ApplicationChangedEventHandler Implements IApplicationParent.ApplicationChanged

    Public ReadOnly Property Application() As IAbstractApplication Implements IApplicationParent.Application
        Get
            Return _application
        End Get
    End Property

    Public Sub New(mainForm As Form)
        _mainForm = mainForm
        'ON ADAPTE LE FLOWLAYOUT
        FlowDirection = FlowDirection.LeftToRight
        ' 30 is the collapsed width; pastilleMenuAffichage_Click switches between 30 and 170.
        Width = 30

        'On place une zone où le flexplayer s'affichera
        _panelFlexPlayer = New Panel()
        ' A 1-pixel width hides the hosting area while keeping it first in flow order, ahead of
        ' the icon.
        _panelFlexPlayer.Width = 1
        Me.Controls.Add(_panelFlexPlayer)

        'On place le picturebox en position 2
        _pastilleFlexPlayer = New PictureBox
        _pastilleFlexPlayer.Image = My.Resources.pastille
        _pastilleFlexPlayer.Width = 16
        _pastilleFlexPlayer.Height = 16
        Dim tfp As ToolTip = New ToolTip()
        tfp.SetToolTip(_pastilleFlexPlayer, "Connecteur local")
        Me.Controls.Add(_pastilleFlexPlayer)

        'On ajoute un menu contextuel détachable au pictureBox
        Dim menuContextuel As ContextMenuStrip = New ContextMenuStrip()
        Dim afficher As New ToolStripMenuItem()
        afficher.Text = "Afficher l'interface"
        afficher.Name = "pastilleMenuAffichage"
        ' The Tag carries the toggle state that pastilleMenuAffichage_Click reads and flips
        ' between "Afficher" and "Masquer".
        afficher.Tag = "Afficher"
        AddHandler afficher.Click, AddressOf pastilleMenuAffichage_Click
        menuContextuel.Items.Add(afficher)
        Dim detacher As New ToolStripMenuItem()
        detacher.Text = "Détacher"
        detacher.Name = "pastilleMenuDetachement"
        AddHandler detacher.Click, AddressOf pastilleMenuDetachement_Click
        menuContextuel.Items.Add(detacher)
        _pastilleFlexPlayer.ContextMenuStrip = menuContextuel
        AddHandler _pastilleFlexPlayer.MouseClick, AddressOf pastille_MouseClick

    End Sub

    Private Sub pastille_MouseClick(sender As Object, e As MouseEventArgs) Handles Me.MouseClick
        ' The sender type check limits this to the icon, because the method also handles clicks on
        ' the panel itself. The menu opens above the icon with their right edges aligned: a 150×50
        ' menu next to the 16-pixel icon is shown at (-134, -54).
        If e.Button = MouseButtons.Right And sender.GetType() Is GetType(PictureBox) Then
            CType(sender, PictureBox).ContextMenuStrip.Show(sender, (0 - CType(sender, PictureBox).ContextMenuStrip.Width + sender.width), 0 - CType(sender, PictureBox).ContextMenuStrip.Height - 4)
        End If
    End Sub

    Private Sub pastilleMenuAffichage_Click(sender As Object, e As EventArgs)
        Dim mis = TryCast(sender, ToolStripMenuItem)
        If mis IsNot Nothing Then
            ' Showing widens the inner panel to 140 and the container to 170; hiding restores 1
            ' and 30. Any other Tag value leaves everything unchanged.
            If mis.Tag = "Afficher" Then
                _panelFlexPlayer.Width = 140
                Me.Width = 170
                mis.Tag = "Masquer"
                mis.Text = "Masquer l'interface"
            ElseIf mis.Tag = "Masquer" Then
                _panelFlexPlayer.Width = 1
                Me.Width = 30
                mis.Tag = "Afficher"
                mis.Text = "Afficher l'interface"
            End If
        End If
    End Sub
    Private Sub pastilleMenuDetachement_Click(sender As Object, e As EventArgs)
        ' The empty Point and Size match the IsEmpty checks in OnDetachedApplication, so the new
        ' window keeps its default position and size.
        _application.DetachApplication(False, False, FormWindowState.Normal, New Point(), New Size(), False)
    End Sub

    Public Sub OpenApplication(application As IAbstractApplication, Optional AddHandlers As Boolean = True)
        ' Reshows the main form in case a detach with HideOthers hid it.
        _mainForm.Show()
        _application = application
        _application.ApplicationParent = Nothing 'on retire l'application de son support pour attacher la nouvelle

        ' Re-enables both menu items that OnDetachedApplication disabled.
        _pastilleFlexPlayer.ContextMenuStrip.Items(0).Enabled = True
        _pastilleFlexPlayer.ContextMenuStrip.Items(1).Enabled = True
        ' OnAttachedApplication passes False so the handlers are not subscribed twice, which would
        ' run each one twice per event.
        If AddHandlers Then
            AddHandler application.ApplicationClosed, AddressOf OnClosedApplication
            AddHandler application.ApplicationDetached, AddressOf OnDetachedApplication
            AddHandler application.ApplicationAttached, AddressOf OnAttachedApplication
        End If
        application.ApplicationParent = Me
        _panelFlexPlayer.Controls.Add(application)
        ' The main form must be a PrisaliaMainForm, otherwise DirectCast throws.
        DirectCast(_mainForm, PrisaliaMainForm).PanelBas.Controls.Add(Me)
    End Sub

    Private Sub OnDetachedApplication(application As IAbstractApplication, e As ApplicationDetachEventArgs)
        'si l'app possede cette fenetre comme parent
        If _application.ApplicationParent Is Me Then
            Dim appForm As FormApplicationParent = New FormApplicationParent(application)
            appForm.TopMost = e.TopMost
            appForm.WindowState = e.WindowState

            ' An empty location keeps the form's default start position; only a real location
            ' switches to manual placement.
            If Not e.Location.IsEmpty Then
                appForm.StartPosition = FormStartPosition.Manual

                appForm.Location = e.Location
            End If
            If Not e.Size.IsEmpty Then
                appForm.Size = e.Size
            End If

            ' The hidden main form is shown again by OpenApplication when the application is
            ' reattached.
            If e.HideOthers = True Then
                _mainForm.Hide()
            End If

            appForm.Show()
            ' Both menu items stay disabled while the application lives in its own window.
            _pastilleFlexPlayer.ContextMenuStrip.Items(0).Enabled = False
            _pastilleFlexPlayer.ContextMenuStrip.Items(1).Enabled = False
        End If
    End Sub

    Private Sub OnAttachedApplication(application As IAbstractApplication)
        ' Reattaching only acts when the application currently sits in a detached window. That
        ' window is closed first, then the application is hosted here again.
        If TypeOf (application.ApplicationParent) Is FormApplicationParent Then
            DirectCast(application.ApplicationParent, FormApplicationParent).Close(True)
            application.ApplicationManager.MainForm.BringToFront()
            OpenApplication(application, False)
        End If

    End Sub

    Private Sub OnClosedApplication(application As IAbstractApplication)
        ' Whatever currently holds the application is closed; if that is this panel, Close does
        ' nothing.
        Dim appParent = application.ApplicationParent
        If appParent IsNot Nothing Then
            appParent.Close(True)
        End If

        ' Removing the panel from the bottom area happens even when the application had no parent.
        DirectCast(_mainForm, PrisaliaMainForm).PanelBas.Controls.Remove(Me)

    End Sub

    ''' <summary>
    ''' Left empty, so closing through this parent leaves the panel and the hosted application in
    ''' place.
    ''' </summary>
    Public Sub Close(Optional force As Boolean = False) Implements IApplicationParent.Close

    End Sub

    Public Sub AfficheErreurChargement()
        Dim lblErr As Label = New Label()
        lblErr.Font = New Font("Microsoft Sans Serif", 8, FontStyle.Italic)

        lblErr.TextAlign = ContentAlignment.MiddleCenter
        lblErr.AutoSize = True
        lblErr.Text = "Erreur de chargement de l'url"
        ' The error label replaces the hosted application inside the inner panel.
        _panelFlexPlayer.Controls.Remove(_application)
        _panelFlexPlayer.Controls.Add(lblErr)
    End Sub

    Public Sub setAffichagePetiteResolution(choix As Boolean) Implements IApplicationParent.setAffichagePetiteResolution

    End Sub

End Class
