''' <summary>
''' Hosts an application control inside a tab page. The constructor picks the tab caption from the
''' tab text, then the title, then the name, taking the first that is not Nothing. It then registers
''' itself as the application's parent, adds the application and applies the small-resolution
''' preference. Close(True) empties the page and raises ApplicationClosed; otherwise the
''' application's RequestClose decides. The first child control holds the page's layout state: the
''' application itself, a "PanelPetiteResolution" wrapper or a "PanelErreur" panel. The Resize
''' handler and setAffichagePetiteResolution read that control's type and name to pick their case.
''' </summary>
Public Class TabPageApplicationParent
    Inherits TabPage
    Implements IApplicationParent

    Private _application As IAbstractApplication
    Public Event ApplicationClosed(ByVal sender As IApplicationParent) Implements IApplicationParent.ApplicationClosed
    Public Event ApplicationChanged(ByVal sender As IApplicationParent) Implements IApplicationParent.ApplicationChanged

    Public ReadOnly Property Application As IAbstractApplication Implements IApplicationParent.Application
        Get
            Return _application
        End Get
    End Property

    Public Sub New(app As IAbstractApplication)
        Me.BackColor = Color.White
        _application = app
        If _application.ApplicationTabText IsNot Nothing Then
            Me.SetText(_application.ApplicationTabText)
        Else
            If _application.ApplicationTitle IsNot Nothing Then
                Me.SetText(_application.ApplicationTitle)
            Else
                Me.SetText(_application.ApplicationName)
            End If

        End If

        _application.ApplicationParent = Me
        Me.Controls.Add(_application)

        ' This runs after the application is added because the method does nothing while the page
        ' has no controls.
        setAffichagePetiteResolution(PreferenceUtil.AFFICHAGE_PETITERESOLUTION)
    End Sub

    Public Sub Close(Optional ByVal force As Boolean = False) Implements IApplicationParent.Close
        If force Then
            Me.Controls.Clear()
            RaiseEvent ApplicationClosed(Me)
        Else
            _application.RequestClose()
        End If
    End Sub

    Private Sub TabPageApplicationParent_TabIndexChanged(sender As Object, e As EventArgs) Handles MyBase.TabIndexChanged
        RaiseEvent ApplicationChanged(Me)
    End Sub

    Public Sub AfficheErreurChargement()
        Dim panelErreur As New Panel
        panelErreur.Name = "PanelErreur"
        panelErreur.Width = 320
        panelErreur.Height = 50
        ' Centres the panel in the page. For an 800x600 page, Top = 300 - 25 = 275 and Left = 400
        ' - 160 = 240; the Resize handler repeats this on each resize.
        panelErreur.Top = (Me.Height / 2) - (panelErreur.Height / 2)
        panelErreur.Left = (Me.Width / 2) - (panelErreur.Width / 2)

        Dim picture As New PictureBox
        picture.Image = My.Resources.exclamation
        picture.Width = 48
        picture.Height = 48
        panelErreur.Controls.Add(picture)


        Dim labelErreur As New Label
        labelErreur.Font = New Font("Microsoft Sans Serif", 14, FontStyle.Italic)
        labelErreur.TextAlign = ContentAlignment.MiddleCenter
        labelErreur.AutoSize = True

        labelErreur.Left = picture.Width + 10
        labelErreur.Top = 15
        labelErreur.Text = "Erreur de chargement de l'url"

        panelErreur.Controls.Add(labelErreur)

        Me.Controls.Remove(_application)
        ' If the application sits inside a wrapper such as the small-resolution panel, that
        ' wrapper is removed as well, which leaves the error panel as the page's content.
        If CType(_application, Control).Parent IsNot Nothing Then Me.Controls.Remove(CType(_application, Control).Parent)
        Me.Controls.Add(panelErreur)
    End Sub

    ''' <summary>
    ''' The full text always goes into the tooltip. The caption is cut one character at a time from
    ''' the end until the text plus "..." measures at most 100 in the tab font. Text that already
    ''' measures 100 or less is used unchanged.
    ''' </summary>
    Public Sub SetText(texte As String)
        Me.ToolTipText = texte
        Dim g As Graphics = Me.CreateGraphics()
        If g.MeasureString(texte, Me.Font).Width > 100 Then
            Do While g.MeasureString(texte & "...", Me.Font).Width > 100
                texte = texte.Substring(0, texte.Length - 1)
            Loop
            texte &= "..."
        End If
        g.Dispose()
        Me.Text = texte
    End Sub

    Private Sub TabPageApplicationParent_Resize(sender As Object, e As EventArgs) Handles MyBase.Resize
        ' Only the first child is inspected. An error panel is kept centred, and the
        ' small-resolution wrapper follows the page width. A framework Flash application's
        ' container is centred horizontally: a page of 800 with a container of 600 gives Left 100.
        ' A container at least as wide as the page is pinned at 0.
        If Not Me.Controls.Count = 0 Then
            If (Me.Controls(0).GetType Is GetType(Panel) And Me.Controls(0).Name = "PanelErreur") Then
                CType(Me.Controls(0), Panel).Top = (Me.Height / 2) - (CType(Me.Controls(0), Panel).Height / 2)
                CType(Me.Controls(0), Panel).Left = (Me.Width / 2) - (CType(Me.Controls(0), Panel).Width / 2)
            ElseIf (Me.Controls(0).GetType Is GetType(Panel) And Me.Controls(0).Name = "PanelPetiteResolution") Then
                CType(Me.Controls(0), Panel).Width = Me.Width
            ElseIf GetType(AbstractFlashApplication).IsAssignableFrom(Me.Controls(0).GetType) AndAlso CType(Me.Controls(0), AbstractFlashApplication).isModuleFramework(Nothing) Then
                If Me.Width > CType(Me.Controls(0), AbstractFlashApplication).applicationContainer.Width Then
                    CType(Me.Controls(0), AbstractFlashApplication).applicationContainer.Left = (Me.Width - CType(Me.Controls(0), AbstractFlashApplication).applicationContainer.Width) / 2
                Else
                    CType(Me.Controls(0), AbstractFlashApplication).applicationContainer.Left = 0
                End If
            End If
        End If
    End Sub

    Public Sub setAffichagePetiteResolution(ByVal choix As Boolean) Implements IApplicationParent.setAffichagePetiteResolution
        ' Nothing changes unless the screen showing this page has a working area no taller than
        ' the configured threshold.
        If Screen.FromHandle(Me.Handle).WorkingArea.Height <= PreferenceUtil.AFFICHAGE_PETITERESOLUTION_HAUTEUR Then
            If Not Me.Controls.Count = 0 Then
                If choix Then 'on décide de gérer les petites résolutions
                    ' Wraps the application in a panel of the threshold height and turns on
                    ' AutoScroll, so the page scrolls. An existing panel, whether wrapper or
                    ' error, is left as it is.
                    If Me.Controls(0).GetType IsNot GetType(Panel) Then
                        Me.AutoScroll = True
                        Me.Controls.Remove(_application)
                        Dim panelPetiteResolution As New Panel
                        panelPetiteResolution.Name = "PanelPetiteResolution"
                        panelPetiteResolution.Left = 0
                        panelPetiteResolution.Top = 0
                        panelPetiteResolution.Width = Me.Width
                        panelPetiteResolution.Height = PreferenceUtil.AFFICHAGE_PETITERESOLUTION_HAUTEUR
                        panelPetiteResolution.Controls.Add(_application)
                        Me.Controls.Add(panelPetiteResolution)
                    End If
                Else 'on décide de ne plus gérer les petites résolutions
                    ' Unwrapping skips the error panel, so an error display is never replaced by
                    ' the application here.
                    If Me.Controls(0).GetType Is GetType(Panel) And Not Me.Controls(0).Name.Equals("PanelErreur") Then
                        Me.AutoScroll = False
                        Me.Controls.RemoveAt(0)
                        Me.Controls.Add(_application)
                    End If
                End If
            End If
        End If
    End Sub
End Class
