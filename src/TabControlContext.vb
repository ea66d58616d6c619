''' <summary>
''' Owner-drawn tab strip where every page must be a TabPageApplicationParent, since the loops and
''' casts below assume it. _mainForm is either a PrisaliaMainForm or a detached FormTabParent, and
''' the mouse handlers act differently for each.
''' </summary>
Public Class TabControlContext
    ''' <summary>
    ''' These offsets work together: DrawItem shifts each tab rectangle right by _rectOffset and
    ''' draws the close icon 22 px in from the shifted right edge, while the hit tests use the
    ''' unshifted rectangle plus _rectOffset. For a 16 px icon on a tab at X=0 that is 100 wide, the
    ''' icon is drawn at 20+100-16-22 = 82, and clicks count for 82 &lt; x &lt; 100.
    ''' </summary>
    Private _iconCloseOffsetX As Integer = -22
    Private _rectOffset As Integer = 20
    Private _rectPaddingX As Integer = 22
    Private _iconCloseBitmap As New Bitmap(My.Resources.icon_close)
    Private _iconCloseHoverBitmap As New Bitmap(My.Resources.icon_close_hover)
    Private _favicon As New Bitmap(My.Resources.icon_favicon)
    ''' <summary>
    ''' Index of the tab whose close icon is drawn in its hover form, or -1 for none. MouseMove sets
    ''' it, and MouseMove or MouseLeave clears it.
    ''' </summary>
    Private _drawCloseHoverBitmapForIndex As Integer = -1
    ''' <summary>
    ''' Rectangle last repainted for the hover icon, so that clearing the hover repaints that same
    ''' tab.
    ''' </summary>
    Private _oldInvalidatedRect As Rectangle
    Private _mainForm As Form

    ''' <summary>
    ''' Set by a left press on the tab strip of the main form and cleared on MouseUp or on a close
    ''' click. MouseMove follows the drag only while this is True.
    ''' </summary>
    Private _drag As Boolean
    Private _dragTabCursor
    ''' <summary>
    ''' Box of SystemInformation.DragSize centred on the press point. Drag feedback starts only once
    ''' the pointer leaves it, and MouseUp empties it after a detach.
    ''' </summary>
    Private _dragBoxFromMouseDown As Rectangle

    Public Event ApplicationChanged()
    Public Event ApplicationQueryReload(ByVal applicationName As String, ByVal applicationUrl As String)


    ''' <summary>
    ''' Owner drawing makes DrawItem paint every tab, and the horizontal padding of _rectPaddingX
    ''' widens each tab to leave room for the favicon and close icon.
    ''' </summary>
    Public Sub New(ByVal mainForm As Form)
        _dragTabCursor = New Cursor(New IO.MemoryStream(My.Resources.dragtab))
        _mainForm = mainForm
        Padding = New Size(_rectPaddingX, 5)
        DrawMode = TabDrawMode.OwnerDrawFixed
        SizeMode = TabSizeMode.Normal
        ShowToolTips = True
        Dock = DockStyle.Fill
    End Sub

    ''' <summary>
    ''' Shows the host form, wraps the application in a new tab page, then adds and selects that
    ''' page. OnAttachedApplication passes False, which skips subscribing to the application's
    ''' events, so handlers already added are not registered a second time.
    ''' </summary>
    Public Sub OpenApplication(ByVal application As IAbstractApplication, Optional ByVal AddHandlers As Boolean = True)
        _mainForm.Show()
        Dim tabPage = New TabPageApplicationParent(application)

        If AddHandlers Then
            AddHandler application.ApplicationClosed, AddressOf OnClosedApplication
            AddHandler application.ApplicationDetached, AddressOf OnDetachedApplication
            AddHandler application.ApplicationAttached, AddressOf OnAttachedApplication
            AddHandler application.ApplicationChanged, AddressOf OnChangeApplication
            AddHandler application.ApplicationRequestFocus, AddressOf OnRequestFocusApplication
        End If

        ' Adding the page raises ControlAdded, which hides the welcome panel when the host is the
        ' main form.
        TabPages.Add(tabPage)
        SelectTab(tabPage)
    End Sub

    ''' <summary>
    ''' Acts only when the application currently sits in a detached window. It closes that window,
    ''' brings the manager's main form forward and reopens the application as a tab without
    ''' subscribing again.
    ''' </summary>
    Private Sub OnAttachedApplication(ByVal application As IAbstractApplication)
        If TypeOf (application.ApplicationParent) Is FormTabParent Then
            DirectCast(application.ApplicationParent, FormTabParent).Close(True)
            application.ApplicationManager.MainForm.BringToFront()
            OpenApplication(application, False)
        End If
    End Sub

    Private Sub OnDetachedApplication(ByVal application As IAbstractApplication,
                                      ByVal e As ApplicationDetachEventArgs)
        ' Moves a tabbed application into its own FormTabParent window. The lambda is attached
        ' before Close(True), so the old page leaves TabPages in response to the parent's own
        ' close notification.
        If TypeOf (application.ApplicationParent) Is TabPageApplicationParent Then
            With DirectCast(application.ApplicationParent, TabPageApplicationParent)
                AddHandler .ApplicationClosed,
                    Sub(_tabPage As TabPageApplicationParent) TabPages.Remove(_tabPage)
                .Close(True)
            End With

            Dim form As New FormTabParent(application)

            form.TopMost = e.TopMost
            form.WindowState = e.WindowState
            ' An empty Location keeps the form's default start position, and an empty Size keeps
            ' its default size.
            If Not e.Location.IsEmpty Then
                form.StartPosition = FormStartPosition.Manual
                form.Location = e.Location
            End If
            If Not e.Size.IsEmpty Then
                form.Size = e.Size
            End If
            If e.HideOthers Then
                _mainForm.Hide()
            End If


            form.Show(Not e.Modal)
        End If
    End Sub

    ''' <summary>
    ''' Same close pattern as detaching: the removal handler is subscribed before Close(True) runs,
    ''' whatever kind of parent the application has.
    ''' </summary>
    Private Sub OnClosedApplication(ByVal application As IAbstractApplication)
        Dim appParent As IApplicationParent = application.ApplicationParent

        AddHandler appParent.ApplicationClosed,
          Sub(_tabPage As TabPageApplicationParent) TabPages.Remove(_tabPage)
        appParent.Close(True)
    End Sub

    Private Sub OnRequestFocusApplication(ByVal application As IAbstractApplication)
        Dim parent As IApplicationParent = application.ApplicationParent
        Dim index As Integer = GetApplicationIndex(application)

        ' Changes the selection only when the application has a tab (index is not -1) and that tab
        ' isn't already selected, so no needless SelectedIndexChanged is raised.
        If SelectedIndex <> index And index <> -1 Then
            SelectedIndex = index
        End If
    End Sub

    ''' <summary>
    ''' Linear scan that matches by reference and returns the first position found, or -1. The For
    ''' Each cast requires every page to be a TabPageApplicationParent.
    ''' </summary>
    Public Function GetApplicationIndex(ByVal application As IAbstractApplication) As Integer

        For Each tabPage As TabPageApplicationParent In TabPages
            If tabPage.Application Is application Then
                Return TabPages.IndexOf(tabPage)
            End If
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Updates every tab holding this exact application instance, changing both the visible label
    ''' and the application's stored tab text. With no match, nothing changes.
    ''' </summary>
    Public Sub SetApplicationText(ByVal application As IAbstractApplication, ByVal texte As String)
        For Each tabPage As TabPageApplicationParent In TabPages
            If tabPage.Application Is application Then
                tabPage.SetText(texte)
                tabPage.Application.ApplicationTabText = texte
            End If
        Next
    End Sub

    Private Sub OnChangeApplication(ByVal application As IAbstractApplication)

    End Sub

    ''' <summary>
    ''' Yields Nothing when there is no selection, because SelectedIndex -1 makes the indexer throw
    ''' and the exception is swallowed. It also yields Nothing when the page holds no application.
    ''' </summary>
    Public ReadOnly Property currentApplication() As IAbstractApplication
        Get
            Try
                With DirectCast(TabPages(SelectedIndex), TabPageApplicationParent)
                    If Not .Application Is Nothing Then
                        Return .Application
                    End If
                End With
            Catch ex As Exception

            End Try
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' On Yes this only raises ApplicationQueryReload with the name and URL; closing and
    ''' relaunching are left to the event's subscribers. Any exception is shown in a message box.
    ''' </summary>
    Public Sub reloadCurrent()
        Try
            Dim application As IAbstractApplication = currentApplication

            If Not application Is Nothing Then
                If MsgBox("Forcer la fermeture de l'application " & application.ApplicationName & " et la relancer ?" & vbNewLine &
                          "Vous risquez de perdre vos modifications en cours.",
                             MsgBoxStyle.YesNo + MsgBoxStyle.Critical) = MsgBoxResult.Yes Then
                    RaiseEvent ApplicationQueryReload(application.ApplicationName, application.ApplicationUrl)
                End If
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Toggles on the current Appearance. From Normal it switches to flat buttons with 1 px fixed
    ''' tabs, which hides the strip, hides the given controls and maximizes frm. Otherwise it
    ''' restores 22 px tabs and shows the controls, leaving frm's WindowState as it is.
    ''' </summary>
    Public Sub SwitchPleinEcran(ByVal frm As Form, ByVal ParamArray controls As Control())
        If Appearance = TabAppearance.Normal Then
            Appearance = TabAppearance.FlatButtons
            ItemSize = New Size(0, 1)
            SizeMode = TabSizeMode.Fixed
            For Each ctl As Control In controls
                ctl.Visible = False
            Next
            frm.WindowState = FormWindowState.Maximized
        Else
            Appearance = TabAppearance.Normal
            ItemSize = New Size(0, 22)
            SizeMode = TabSizeMode.Normal
            For Each ctl As Control In controls
                ctl.Visible = True
            Next
        End If
    End Sub

    Private Sub TabControlContext_DrawItem(sender As Object, e As System.Windows.Forms.DrawItemEventArgs) Handles Me.DrawItem
        Dim tabRect = GetTabRect(e.Index)
        Dim brush As System.Drawing.Brush = New SolidBrush(Color.Black)
        Dim pen As New Pen(brush)
        Dim text = TabPages(e.Index).Text
        Dim font = Me.Font
        Dim stringFormat = New StringFormat(StringFormatFlags.NoWrap)
        ' Shifting by (_rectOffset, 4) moves the text past the favicon slot and down into the tab.
        tabRect.Offset(_rectOffset, 4)


        If SelectedIndex = e.Index Then
            Dim fillRect = e.Bounds
            fillRect.Offset(2, 2)

            e.Graphics.FillRectangle(Brushes.White, fillRect)
        End If

        Dim tab = TabPages(e.Index)
        ' Implicit conversion that assumes every page is a TabPageApplicationParent.
        Dim iParent As TabPageApplicationParent = tab


        ' Because of the +20 shift, tabRect.X-22+6 puts a 16 px favicon 4 px right of the tab's
        ' real left edge. The fallback favicon is 18 px, starts 2 px earlier and 1 px higher, and
        ' fills about the same slot.
        If iParent.Application.Favicon IsNot Nothing Then
            e.Graphics.DrawImage(iParent.Application.Favicon, tabRect.X + _iconCloseOffsetX + 6, 3, 16, 16)
        Else
            e.Graphics.DrawImage(_favicon, tabRect.X + _iconCloseOffsetX + 4, 2, 18, 18)
        End If

        If (_drawCloseHoverBitmapForIndex = e.Index) Then
            ' Centred vertically with (Height+Y)/2 - iconHeight/2. For example, Y=6 and Height=18
            ' give 12-8 = 4 for a 16 px icon.
            e.Graphics.DrawImage(_iconCloseHoverBitmap, New Point(tabRect.X + tabRect.Width - _iconCloseHoverBitmap.Width + _iconCloseOffsetX,
                                                          (tabRect.Height + tabRect.Y) / 2 - _iconCloseHoverBitmap.Height / 2))
        Else
            e.Graphics.DrawImage(_iconCloseBitmap, New Point(tabRect.X + tabRect.Width - _iconCloseBitmap.Width + _iconCloseOffsetX,
                                                             (tabRect.Height + tabRect.Y) / 2 - _iconCloseBitmap.Height / 2))
        End If

        e.Graphics.DrawString(text, font, brush, CType(tabRect, RectangleF), stringFormat)
        ' Per-paint GDI objects are disposed at the end of each DrawItem call.
        stringFormat.Dispose()
        pen.Dispose()
        brush.Dispose()
    End Sub


    Private Sub TabControlContext_MouseDown(sender As Object, e As MouseEventArgs) Handles Me.MouseDown
        ' Tests against the selected tab's rectangle, with the same close zone as MouseMove. A
        ' middle click closes the selected tab wherever it lands.
        Dim labelRect As Rectangle = GetTabRect(SelectedIndex)

        If (e.Button = MouseButtons.Left And
            (e.X < labelRect.X + labelRect.Width And e.X > labelRect.X + labelRect.Width - _iconCloseBitmap.Width + _iconCloseOffsetX + _rectOffset)) Or e.Button = MouseButtons.Middle Then
            _drag = False
            ' In the main form, closing goes through the application's RequestClose. In a detached
            ' FormTabParent, the whole window is closed with False.
            If Me._mainForm.GetType = GetType(PrisaliaMainForm) Then
                DirectCast(SelectedTab, TabPageApplicationParent).Application.RequestClose()
            ElseIf Me._mainForm.GetType = GetType(FormTabParent) Then
                DirectCast(_mainForm, FormTabParent).Close(False)
            End If
        Else
            ' Drag-to-detach starts only in the main form, so detached windows never set _drag.
            If e.Button = System.Windows.Forms.MouseButtons.Left And Me._mainForm.GetType = GetType(PrisaliaMainForm) Then
                _drag = True
                Dim dragSize As Size = SystemInformation.DragSize
                ' Example: with a 4x4 DragSize and a press at (50,10), the box runs from (48,8)
                ' and is 4x4.
                _dragBoxFromMouseDown = New Rectangle(New Point((e.X - (dragSize.Width / 2)), (e.Y - (dragSize.Height / 2))), dragSize)
            End If
        End If
    End Sub

    Private Sub TabControlContext_MouseMove(sender As Object, e As MouseEventArgs) Handles Me.MouseMove
        ' Past the dead zone, the cursor shows No while the screen point is inside a band at the
        ' top of the main form, and shows the drag cursor elsewhere. MouseUp detaches only when
        ' the drag cursor is showing.
        If _drag And Not _dragBoxFromMouseDown.IsEmpty And Not _dragBoxFromMouseDown.Contains(e.X, e.Y) Then
            Dim currentPoint As Point = Me.PointToScreen(New Point(e.X, e.Y))
            Dim labelRect As Rectangle = GetTabRect(SelectedIndex)
            ' The band is as wide as the default PrisaliaMainForm instance and as tall as the tab
            ' height plus 20 px.
            Dim formRect As New Rectangle(New Point(PrisaliaMainForm.Left, PrisaliaMainForm.Top), New Size(PrisaliaMainForm.Width, labelRect.Height + 20))

            If currentPoint.X > formRect.X And currentPoint.X < formRect.X + formRect.Width And
                (currentPoint.Y > formRect.Y And currentPoint.Y < formRect.Y + formRect.Height) Then
                Me.Cursor = Cursors.No
            Else
                Me.Cursor = _dragTabCursor
            End If
        Else

            ' Without a drag, this tracks the hover. Entering the close zone of the tab under the
            ' pointer marks it and repaints only that tab, and moving elsewhere on a tab clears
            ' the mark and repaints the old rectangle.
            For Each tabtemp As System.Windows.Forms.TabPage In Me.TabPages
                Dim tabRect = GetTabRect(TabPages.IndexOf(tabtemp))

                If tabRect.Contains(e.X, e.Y) Then
                    If (e.X < tabRect.X + tabRect.Width And
                                       e.X > tabRect.X + tabRect.Width - _iconCloseBitmap.Width + _iconCloseOffsetX + _rectOffset) Then
                        _drawCloseHoverBitmapForIndex = TabPages.IndexOf(tabtemp)
                        _oldInvalidatedRect = tabRect
                        Invalidate(tabRect)
                    Else
                        If (_drawCloseHoverBitmapForIndex > -1) Then
                            _drawCloseHoverBitmapForIndex = -1
                            Invalidate(_oldInvalidatedRect)
                        End If
                    End If
                End If
            Next
        End If
    End Sub

    Private Sub TabControlContext_MouseUp(sender As Object, e As MouseEventArgs) Handles Me.MouseUp
        Dim currentPoint As Point = Me.PointToScreen(New Point(e.X, e.Y))

        ' Detaches only when released with the drag cursor, that is, outside the main form's top
        ' band. It passes the screen point of the release and an empty Size.
        If _drag And (Me.Cursor = CType(_dragTabCursor, Cursor)) Then
            _dragBoxFromMouseDown = Rectangle.Empty
            DirectCast(SelectedTab, TabPageApplicationParent).Application.DetachApplication(False, False, Windows.Forms.FormWindowState.Normal, New Point(currentPoint.X, currentPoint.Y), New Size(), False)
        End If
        ' The drag flag and cursor are reset on every release, whether or not a detach happened.
        _drag = False
        Me.Cursor = Nothing
    End Sub

    Private Sub TabControlContext_MouseLeave(sender As Object, e As EventArgs) Handles Me.MouseLeave
        ' Clears the hover close icon when the pointer leaves the control, since MouseMove no
        ' longer fires to clear it.
        If (_drawCloseHoverBitmapForIndex > -1) Then
            _drawCloseHoverBitmapForIndex = -1
            Invalidate(_oldInvalidatedRect)
        End If
    End Sub

    ''' <summary>
    ''' Raises ApplicationChanged only when the selected page holds an application. With
    ''' SelectedIndex -1, for example after the last tab goes, the indexer throws and the exception
    ''' is swallowed.
    ''' </summary>
    Private Sub TabControlContext_SelectedIndexChanged(sender As Object, e As EventArgs) Handles Me.SelectedIndexChanged
        Try
            Dim tab = TabPages(SelectedIndex)
            Dim iParent As TabPageApplicationParent = tab

            If iParent IsNot Nothing Then
                If iParent.Application IsNot Nothing Then
                    RaiseEvent ApplicationChanged()
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Any added control, tab pages included, hides the welcome panel of the main form.
    ''' </summary>
    Private Sub TabControlContext_ControlAdded(sender As Object, e As ControlEventArgs) Handles Me.ControlAdded
        If Me._mainForm.GetType = GetType(PrisaliaMainForm) Then
            DirectCast(Me._mainForm, PrisaliaMainForm).PanelBienvenue.Visible = False
        End If
    End Sub

    Private Sub TabControlContext_ControlRemoved(sender As Object, e As ControlEventArgs) Handles Me.ControlRemoved
        If Me._mainForm.GetType = GetType(PrisaliaMainForm) Then
            ' A count of 1 is taken to mean that the page being removed is the last one, so the
            ' welcome panel reappears only then.
            DirectCast(Me._mainForm, PrisaliaMainForm).PanelBienvenue.Visible = (TabPages.Count = 1)
        End If
    End Sub
End Class
