''' <summary>
''' Hosts one application inside a TabControlContext placed on PanelSurface, and registers itself as
''' that application's parent during construction. It draws its own caption buttons (attach,
''' minimize, maximize, close), lays them out at the top right on every resize and swaps their hover
''' images from ImageList1. Dragging on PanelSurface moves the window, and F11 toggles full screen
''' through the tab context. Closing takes two steps: an ordinary close is cancelled and handed to
''' the application's RequestClose, and only Close(True) lets the form actually close.
''' </summary>
Public Class FormTabParent
    Implements IApplicationParent

    Private _application As IAbstractApplication
    ' Effet déplaçable
    Private drag As Boolean
    ''' <summary>
    ''' Offset of the cursor from the form's top-left corner, in screen coordinates, taken on mouse
    ''' down. For example, a cursor at X 500 over a form at Left 300 gives 200, so each move keeps
    ''' the form 200 pixels left of the cursor.
    ''' </summary>
    Private mousex As Integer
    Private mousey As Integer
    Private WithEvents _tabControlContext As TabControlContext
    ''' <summary>
    ''' Stays False by default, so the close button and system closes go through the application's
    ''' confirmation instead of closing directly.
    ''' </summary>
    Private _forceClosing As Boolean = False

    Private Event ApplicationClosed As IApplicationParent.ApplicationClosedEventHandler Implements IApplicationParent.ApplicationClosed
    Public Event ApplicationChanged As IApplicationParent.ApplicationChangedEventHandler Implements IApplicationParent.ApplicationChanged

    Public ReadOnly Property Application As IAbstractApplication Implements IApplicationParent.Application
        Get
            Return _application
        End Get
    End Property

    Public Sub New(application As IAbstractApplication)
        InitializeComponent()
        ' InitializeComponent must run first, because PanelSurface only exists after it.
        _tabControlContext = New TabControlContext(Me)
        PanelSurface.Controls.Add(_tabControlContext)
        _application = application
        ' The tab must be opened before its text can be set below, and ApplicationParent is
        ' assigned only once the tab is in place.
        _tabControlContext.OpenApplication(_application, True)
        ' The tab text is only overridden when the application supplies one.
        If application.ApplicationTabText IsNot Nothing Then
            _tabControlContext.SetApplicationText(application, application.ApplicationTabText)
        End If
        _application.ApplicationParent = Me

    End Sub

    Public Overloads Sub Close(Optional ByVal force As Boolean = False) Implements IApplicationParent.Close
        ' The flag is kept in a field because the Closing handler has no other way to learn
        ' whether the close was forced.
        _forceClosing = force
        MyBase.Close()
    End Sub


    Public Sub setAffichagePetiteResolution(ByVal choix As Boolean) Implements IApplicationParent.setAffichagePetiteResolution
        ' The setting is forwarded only to the first tab page, and nothing happens when there are
        ' no pages.
        If _tabControlContext.TabPages.Count > 0 Then
            CType(CObj(_tabControlContext.TabPages(0)), IApplicationParent).setAffichagePetiteResolution(choix)
        End If
    End Sub

    Public Overloads Sub Show(Optional showAttachButton As Boolean = True)
        ' Attach and minimize are always shown or hidden together.
        Me.AttachButton.Visible = showAttachButton
        Me.MinimizeButton.Visible = showAttachButton
        ' The low-resolution preference is applied before the form becomes visible.
        setAffichagePetiteResolution(PreferenceUtil.AFFICHAGE_PETITERESOLUTION)
        MyBase.Show()
    End Sub

    Private Sub FormTabControl_Closing(sender As Object, e As Global.System.ComponentModel.CancelEventArgs) Handles Me.Closing
        ' L'absence de force permet d'obliger l'utilisateur à confirmer la fermeture
        If _forceClosing = False Then
            ' The form stays open, and it closes only when something later calls Close(True).
            e.Cancel = True
            _application.RequestClose()
        Else
            ' A forced close removes every child control, including the tab context, before the
            ' form goes away.
            Controls.Clear()
        End If
    End Sub


    Protected Sub replacerComposants()
        ' Any failing assignment is skipped, and the remaining positioning still runs.
        On Error Resume Next

        Dim haut As Long = 0
        Dim hauteur As Long = 20
        CloseButton.Height = hauteur
        MaximizeButton.Height = hauteur
        MinimizeButton.Height = hauteur

        AttachButton.Height = hauteur

        CloseButton.Top = haut
        MaximizeButton.Top = haut
        MinimizeButton.Top = haut

        AttachButton.Top = haut

        ' Buttons are chained from the right edge with 2-pixel gaps. With a client width of 800
        ' and 30-pixel buttons, close sits at 768 and maximize at 736.
        CloseButton.Left = Me.ClientRectangle.Width - CloseButton.Width - Me.ClientRectangle.Left - 2
        MaximizeButton.Left = CloseButton.Left - MaximizeButton.Width - Me.ClientRectangle.Left - 2
        MinimizeButton.Left = MaximizeButton.Left - MinimizeButton.Width - Me.ClientRectangle.Left - 2

        AttachButton.Left = MinimizeButton.Left - AttachButton.Width - Me.ClientRectangle.Left - 2


        ' The buttons are raised above PanelSurface and the tab context, which would otherwise
        ' cover them.
        CloseButton.BringToFront()
        MaximizeButton.BringToFront()
        MinimizeButton.BringToFront()
        AttachButton.BringToFront()


    End Sub

    Public Sub SetApplicationText(application As IAbstractApplication, texte As String)
        _tabControlContext.SetApplicationText(application, texte)
    End Sub

    Public Sub SwitchPleinEcran()
        ' The four caption buttons are passed so the tab context can handle them while switching
        ' to or from full screen.
        _tabControlContext.SwitchPleinEcran(Me, New Control() {AttachButton, MinimizeButton, MaximizeButton, CloseButton})
    End Sub

    Private Sub FormTabControl_Resize(sender As Object, e As EventArgs) Handles Me.Resize
        replacerComposants()
    End Sub

    Private Sub PanelSurface_MouseDown(sender As Object, e As MouseEventArgs) Handles PanelSurface.MouseDown
        drag = True

        mousex = Cursor.Position.X - Me.Left
        mousey = Cursor.Position.Y - Me.Top
    End Sub

    Private Sub PanelSurface_MouseMove(sender As Object, e As MouseEventArgs) Handles PanelSurface.MouseMove
        If drag = True Then
            Me.Top = Cursor.Position.Y - mousey
            Me.Left = Cursor.Position.X - mousex
        End If
    End Sub

    Private Sub PanelSurface_MouseUp(sender As Object, e As MouseEventArgs) Handles PanelSurface.MouseUp
        drag = False
    End Sub


    Private Sub MaximizeButton_MouseEnter(sender As System.Object, e As System.EventArgs) Handles MaximizeButton.MouseEnter
        ' If the key is not in ImageList1, the button shows no image.
        CType(sender, Button).Image = Me.ImageList1.Images.Item("AGRANDIR_ON")
    End Sub

    Private Sub MaximizeButton_MouseLeave(sender As System.Object, e As System.EventArgs) Handles MaximizeButton.MouseLeave
        CType(sender, Button).Image = Me.ImageList1.Images.Item("AGRANDIR_OFF")
    End Sub

    Private Sub MinimizeButton_MouseEnter(sender As System.Object, e As System.EventArgs) Handles MinimizeButton.MouseEnter
        CType(sender, Button).Image = Me.ImageList1.Images.Item("MINIMISER_ON")
    End Sub

    Private Sub MinimizeButton_MouseLeave(sender As System.Object, e As System.EventArgs) Handles MinimizeButton.MouseLeave
        CType(sender, Button).Image = Me.ImageList1.Images.Item("MINIMISER_OFF")
    End Sub

    Private Sub AttachButton_MouseEnter(sender As System.Object, e As System.EventArgs) Handles AttachButton.MouseEnter
        CType(sender, Button).Image = Me.ImageList1.Images.Item("HOME_ON")
    End Sub

    Private Sub AttachButton_MouseLeave(sender As System.Object, e As System.EventArgs) Handles AttachButton.MouseLeave
        CType(sender, Button).Image = Me.ImageList1.Images.Item("HOME_OFF")
    End Sub

    Private Sub CloseButton_MouseEnter(sender As System.Object, e As System.EventArgs) Handles CloseButton.MouseEnter
        CType(sender, Button).Image = Me.ImageList1.Images.Item("QUITTER_ON")
    End Sub

    Private Sub CloseButton_MouseLeave(sender As System.Object, e As System.EventArgs) Handles CloseButton.MouseLeave
        CType(sender, Button).Image = Me.ImageList1.Images.Item("QUITTER_OFF")
    End Sub

    Private Sub CloseButton_Click(sender As System.Object, e As System.EventArgs) Handles CloseButton.Click
        ' Passing False sends the click through the confirmation path in the Closing handler.
        Close(False)
    End Sub

    Private Sub AttachButton_Click(sender As System.Object, e As System.EventArgs) Handles AttachButton.Click
        _application.AttachApplication()
    End Sub

    Private Sub MaximizeButton_Click(sender As System.Object, e As System.EventArgs) Handles MaximizeButton.Click
        If Me.WindowState <> FormWindowState.Maximized Then
            ' The working area comes from the screen the window is on. A 1920×1040 area gives
            ' maximized bounds of 1920×1039.
            Dim zone As Rectangle = Screen.FromHandle(Me.Handle).WorkingArea
            Me.MaximizedBounds = New Rectangle(0, 0, zone.Width, (zone.Height - 1))
            Me.WindowState = FormWindowState.Maximized
        Else
            Me.WindowState = FormWindowState.Normal
        End If
    End Sub

    Private Sub MinimizeButton_Click(sender As System.Object, e As System.EventArgs) Handles MinimizeButton.Click
        Me.WindowState = FormWindowState.Minimized
    End Sub

    Private Sub FormTabParent_KeyDown(sender As System.Object, e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        If e.KeyCode = Keys.F11 Then
            Me.SwitchPleinEcran()
        End If
    End Sub
End Class
