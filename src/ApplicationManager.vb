''' <summary>
''' Keeps every open application in a dictionary keyed by name and every FlexConnect "pastille" in a
''' second dictionary keyed by URL, and builds each of them from a name and an encoded URL.
''' AddApplicationByNameUrl splits the URL into type, subtype and address, picks a concrete class,
''' then hands it to AddFlexPlayer, AddWebSocketConnect or AddApplication, which register it and
''' open it in a display context. Each entry is removed from its dictionary only through its own
''' ApplicationClosed event, handled by onApplicationClosed or onPastilleClosed. Closing the main
''' form asks every entry to close and cancels the close while any remain. The form passed to the
''' constructor must be a PrisaliaMainForm, because it is cast to one in the constructor and in two
''' add methods.
''' </summary>
Public Class ApplicationManager

    ''' <summary>
    ''' Held as an Object and combined with a Boolean at the end of AddApplicationByNameUrl; while
    ''' it is False, RequestIsOkPrisalia is not called there.
    ''' </summary>
    Private _validateIsOkPrisalia As Object = False

    ''' <summary>
    ''' Names are kept unique because every Add goes through a GetApplicationByName check first; a
    ''' second application with a taken name is dropped, not replaced.
    ''' </summary>
    Public applications As New Dictionary(Of String, IAbstractApplication)
    ''' <summary>
    ''' Filled only by AddFlexPlayer and emptied by onPastilleClosed; it is keyed by ApplicationUrl
    ''' rather than by name.
    ''' </summary>
    Private pastilles As New Dictionary(Of String, IAbstractApplication)

    Private _mainForm As Form

    ''' <summary>
    ''' Declared WithEvents so that the Handles clauses at the end of the class can forward its
    ''' ApplicationChanged and ApplicationQueryReload events.
    ''' </summary>
    Private WithEvents _tabControlContext As TabControlContext

    Public Event ApplicationAdded()
    Public Event ApplicationClosed(applicationName As String)
    Public Event ApplicationChanged()

    Public ReadOnly Property ApplicationCount() As Integer
        Get
            Return applications.Count
        End Get
    End Property

    Public ReadOnly Property MainForm() As Form
        Get
            Return _mainForm
        End Get
    End Property

    Public Sub New(mainForm As Form)

        _tabControlContext = New TabControlContext(mainForm)

        _mainForm = mainForm

        ' mainForm must be a PrisaliaMainForm, otherwise this cast throws.
        CType(_mainForm, PrisaliaMainForm).PanelSurface.Controls.Add(_tabControlContext)

        AddHandler _mainForm.FormClosing, AddressOf FormClosingEventHandler
    End Sub

    Public Function getYForResize() As Integer
        If _tabControlContext Is Nothing Then
            Return 0
        End If
        Return _tabControlContext.Top
    End Function

    Public Function getXForResize() As Integer
        If _tabControlContext Is Nothing Then
            Return 0
        End If
        Return _tabControlContext.Left
    End Function

    ''' <summary>
    ''' With no tabs this falls back to 18; otherwise it returns the height of the first tab's
    ''' rectangle.
    ''' </summary>
    Public Function getHForResize() As Integer
        If _tabControlContext Is Nothing Or _tabControlContext.TabCount = 0 Then
            Return 18
        End If
        Return _tabControlContext.GetTabRect(0).Height
    End Function

    ''' <summary>
    ''' The widths are summed in a Long and converted with CInt, which throws OverflowException
    ''' beyond the Integer range; for example, tabs 80, 95 and 120 wide give 295.
    ''' </summary>
    Public Function getAllTabWidth() As Integer
        Dim l As Long = 0
        For i As Integer = 0 To _tabControlContext.TabCount - 1
            l = l + _tabControlContext.GetTabRect(i).Width
        Next
        Return CInt(l)
    End Function

    Public ReadOnly Property currentApplication() As IAbstractApplication
        Get
            Return _tabControlContext.currentApplication
        End Get
    End Property

    Public Function reloadCurrent() As Object
        _tabControlContext.reloadCurrent()
        Return Nothing
    End Function

    Public Sub SetApplicationText(ByVal application As IAbstractApplication, texte As String)
        _tabControlContext.SetApplicationText(application, texte)
    End Sub

    ''' <summary>
    ''' Names and URLs are copied into lists first because RequestClose can raise ApplicationClosed,
    ''' whose handler removes the entry, and changing a Dictionary while enumerating its Values
    ''' throws; each entry is then looked up again in case an earlier close already removed it.
    ''' </summary>
    Public Sub FormClosingEventHandler(sender As Object, e As FormClosingEventArgs)
        Dim tousLesNomsApplications As New List(Of String)
        For Each appl In applications.Values
            tousLesNomsApplications.Add(appl.ApplicationName)
        Next
        For Each n In tousLesNomsApplications
            Dim app As IAbstractApplication = GetApplicationByName(n)
            If Not IsNothing(app) Then
                app.RequestClose()
            End If
        Next

        Dim tousLesUrlsPastilles As New List(Of String)
        For Each pastille In pastilles.Values
            tousLesUrlsPastilles.Add(pastille.ApplicationUrl)
        Next
        For Each n In tousLesUrlsPastilles
            Dim app As IAbstractApplication = GetPastilleByUrl(n)
            If Not IsNothing(app) Then
                app.RequestClose()
            End If
        Next
        ' Any entry that did not remove itself keeps the form open; for example, if two
        ' applications were asked and only one closed, Count is 1 and the close is cancelled.
        If (applications.Count > 0 Or pastilles.Count > 0) Then
            e.Cancel = True
        End If
    End Sub

    ''' <summary>
    ''' The opener is assigned even when the name is already taken; in that case nothing is
    ''' registered, opened or raised.
    ''' </summary>
    Public Sub AddApplication(application As IAbstractApplication, applicationOpener As IAbstractApplication)
        application.ApplicationOpener = applicationOpener
        If (GetApplicationByName(application.ApplicationName) Is Nothing) Then
            application.ApplicationManager = Me

            applications.Add(application.ApplicationName, application)

            AddHandler application.ApplicationClosed, AddressOf onApplicationClosed

            Me._tabControlContext.OpenApplication(application, True)

            RaiseEvent ApplicationAdded()
        End If
    End Sub

    ''' <summary>
    ''' Uses the opener's name to build its context, so applicationOpener must not be Nothing here;
    ''' the context is not stored after OpenApplication.
    ''' </summary>
    Private Sub AddWebSocketConnect(application As IAbstractApplication, applicationOpener As IAbstractApplication)
        application.ApplicationOpener = applicationOpener

        If (GetApplicationByName(application.ApplicationName) Is Nothing) Then
            application.ApplicationManager = Me
            applications.Add(application.ApplicationName, application)

            AddHandler application.ApplicationClosed, AddressOf onApplicationClosed

            Dim wscc As WebSocketConnectContext = New WebSocketConnectContext(CType(_mainForm, PrisaliaMainForm), application.ApplicationOpener.ApplicationName)
            wscc.OpenApplication(application, True)

            RaiseEvent ApplicationAdded()
        End If
    End Sub

    ''' <summary>
    ''' Pastilles are deduplicated by URL and close through onPastilleClosed, which does not raise
    ''' ApplicationClosed.
    ''' </summary>
    Private Sub AddFlexPlayer(application As IAbstractApplication, applicationOpener As IAbstractApplication)

        application.ApplicationOpener = applicationOpener

        If (GetPastilleByUrl(application.ApplicationUrl) Is Nothing) Then
            application.ApplicationManager = Me
            pastilles.Add(application.ApplicationUrl, application)

            AddHandler application.ApplicationClosed, AddressOf onPastilleClosed

            Dim wscc As FlexPlayerContext = New FlexPlayerContext(CType(_mainForm, PrisaliaMainForm))
            wscc.OpenApplication(application, True)

            RaiseEvent ApplicationAdded()
        End If
    End Sub

    ''' <summary>
    ''' Uses the first registry favorite of type FLEXCONNECT and rebuilds its encoded URL as type,
    ''' subtype separator, subtype, registry separator, address; if none exists the URL stays empty
    ''' and nothing opens.
    ''' </summary>
    Public Sub AddFlexPlayerAuto()
        Dim ListFav As List(Of FavoriUtil.Favori) = FavoriUtil.LireFavorisRegistre
        Dim nomApplication As String = "FlexConnect"
        Dim url As String = ""
        For Each f In ListFav
            If f.TypeAppli = FavoriUtil.TYPE_FLEXCONNECT Then
                nomApplication = f.Nom
                url = f.TypeAppli & FavoriUtil.SEP_REGISTRY_TYPESOUSTYPE & f.SousTypeAppli & FavoriUtil.SEP_REGISTRY & f.Adresse
                Exit For
            End If
        Next
        If Not url.Trim.Equals("") Then
            Me.AddApplicationByNameUrl(nomApplication, url, Nothing)
        End If
    End Sub

    Public Sub AddFlexPlayerAuto(url As String)
        Me.AddApplicationByNameUrl("FlexConnect", url, Nothing)
    End Sub

    ''' <summary>
    ''' Removal happens before the event so that handlers of ApplicationClosed already see the
    ''' application gone.
    ''' </summary>
    Private Sub onApplicationClosed(application As IAbstractApplication)
        Dim applicationName As String = application.ApplicationName
        applications.Remove(applicationName)
        RaiseEvent ApplicationClosed(applicationName)


        _mainForm.Show()
    End Sub

    Private Sub onPastilleClosed(application As IAbstractApplication)
        Dim applicationName As String = application.ApplicationUrl
        pastilles.Remove(applicationName)

        _mainForm.Show()
    End Sub

    ''' <summary>
    ''' A missing key, or a Nothing key, throws inside the indexer and is turned into Nothing here.
    ''' </summary>
    Public Function GetApplicationByName(applicationName As String) As IAbstractApplication
        Try
            Return applications(applicationName)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Function GetPastilleByUrl(pastilleUrl As String) As IAbstractApplication
        Try
            Return pastilles(pastilleUrl)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns False when the destination name is not registered; a KeyNotFoundException thrown
    ''' from inside ReceiveExternalMessage also yields False, while other exceptions propagate.
    ''' </summary>
    Public Function SendMessageTo(source As IAbstractApplication, destination As String, scriptName As String, args As Object()) As Boolean
        Try
            applications(destination).ReceiveExternalMessage(source.ApplicationName, scriptName, args)
        Catch ex As KeyNotFoundException
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' The URL may carry "type[subtype-separator subtype]registry-separator address"; without the
    ''' registry separator the type defaults to TYPE_AUTRE and the subtype to SOUSTYPE_AUCUN, and
    ''' the +1 offsets skip exactly one character for each separator.
    ''' </summary>
    Public Function AddApplicationByNameUrl(name As String, url As String, applicationOpener As IAbstractApplication, Optional titre As String = Nothing, Optional forcerOuverture As Boolean = False) As IAbstractApplication

        Dim indexSepRegistry As Integer = url.IndexOf(FavoriUtil.SEP_REGISTRY)
        Dim nomApplication As String = FavoriUtil.TYPE_AUTRE
        Dim nomSousTypeApplication As String = FavoriUtil.SOUSTYPE_AUCUN
        If (indexSepRegistry > -1) Then
            nomApplication = url.Substring(0, indexSepRegistry)
            url = url.Substring(indexSepRegistry + 1)
            indexSepRegistry = nomApplication.IndexOf(FavoriUtil.SEP_REGISTRY_TYPESOUSTYPE)
            If (indexSepRegistry > -1) Then
                nomSousTypeApplication = nomApplication.Substring(indexSepRegistry + 1)
                nomApplication = nomApplication.Substring(0, indexSepRegistry)
            End If
        End If

        For Each a As PrisaliaMainForm.TypeApplication In PrisaliaMainForm.typesApplication
            If (a.Nom.Equals(nomApplication) And nomSousTypeApplication.Equals(FavoriUtil.SOUSTYPE_AUCUN)) Then
                If (Not a.Complement.Trim.Equals("") And url.ToLower.IndexOf(".swf") = -1) Then
                    If (Not url.EndsWith("/")) Then
                        url = url & "/"
                    End If
                    url = url & a.Complement
                End If
                Exit For
            End If
        Next

        Dim autreApplication As IAbstractApplication
        ' Forcing an open picks a free name by appending a counter: with "Doc" and "Doc1" taken,
        ' the new application is named "Doc2", while the title defaults to the requested "Doc".
        If forcerOuverture = True Then
            Dim maxTry As Integer = 0
            Dim nomTrouve As String = name
            While Not (GetApplicationByName(nomTrouve) Is Nothing)
                maxTry += 1
                nomTrouve = name & maxTry.ToString
            End While

            If titre Is Nothing Then
                titre = name
            End If

            name = nomTrouve
        End If

        If (nomSousTypeApplication.Equals(FavoriUtil.SOUSTYPE_AUCUN)) Then
            Select Case nomApplication
                Case FavoriUtil.TYPE_DDC
                    autreApplication = New DdCApplication(name, nomApplication, url, titre)
                Case FavoriUtil.TYPE_OXALIS, FavoriUtil.TYPE_TULIPE, FavoriUtil.TYPE_OPERISADMIN, FavoriUtil.TYPE_OPERISOFFICE, FavoriUtil.TYPE_OPERISREQUEST
                    autreApplication = New OxalisApplication(name, nomApplication, url, titre)
                Case FavoriUtil.TYPE_GEOXALIS
                    autreApplication = New GeOxalisApplication(name, nomApplication, url, titre)
                Case FavoriUtil.TYPE_WEBSOCKETCONNECT
                    autreApplication = New WebSocketConnectApplication(name, nomApplication, url, titre, Nothing)
                Case FavoriUtil.TYPE_WEBSOCKETCONNECTDDC
                    ' This case reads the URL of the current application, so one must be selected
                    ' in the tab control.
                    autreApplication = New WebSocketConnectApplication(name, nomApplication, url, titre, Me.currentApplication.ApplicationUrl)
                Case FavoriUtil.TYPE_FLEXCONNECT
                    autreApplication = New FlexConnectApplication(name, nomApplication, url, titre)
                Case FavoriUtil.TYPE_EDITEURHTML
                    autreApplication = New EditeurHTMLApplication(name, nomApplication, url, titre)
                Case Else
                    If url.ToLower.IndexOf(".swf") > -1 Then
                        autreApplication = New FlashApplication(name, nomApplication, url, titre, False)
                    Else
                        autreApplication = New WebApplication(name, nomApplication, url, titre)
                    End If
            End Select
        Else
            ' Any URL with a subtype becomes a plain WebApplication, and an anticache parameter
            ' with a random number from 1 to about a million is appended with "?" or "&" depending
            ' on whether a query string already exists.
            If (url.IndexOf("?") = -1) Then
                url = url & "?anticache="
            Else
                url = url & "&anticache="
            End If
            Randomize()
            url = url & CStr(CInt(1000000 * Rnd() + 1))

            autreApplication = New WebApplication(name, FavoriUtil.TYPE_AUTRE, url, titre)
        End If
        ' Exact type comparison sends only these two classes to their special paths; any other
        ' class goes to the tab control.
        If autreApplication.GetType Is GetType(FlexConnectApplication) Then
            AddFlexPlayer(autreApplication, applicationOpener)
        ElseIf autreApplication.GetType Is GetType(WebSocketConnectApplication) Then
            AddWebSocketConnect(autreApplication, applicationOpener)
        Else
            AddApplication(autreApplication, applicationOpener)
        End If

        ' Only applications opened without an opener are asked for this check.
        If _validateIsOkPrisalia And applicationOpener Is Nothing Then
            autreApplication.RequestIsOkPrisalia()
        End If

        ' The new instance is returned even when a duplicate name or URL meant it was never
        ' registered or shown.
        Return autreApplication
    End Function

    ''' <summary>
    ''' The WebSocketConnect entry is closed only after the loop ends, because closing removes it
    ''' from the dictionary being enumerated; only the first match for the opener is closed.
    ''' </summary>
    Public Sub RemoveWebSocketConnect(applicationOpener As IAbstractApplication)
        Dim wsca As WebSocketConnectApplication = Nothing
        For Each a In applications.Values
            If a.GetType() Is GetType(WebSocketConnectApplication) And a.ApplicationOpener Is applicationOpener Then
                wsca = CType(a, WebSocketConnectApplication)
                Exit For
            End If
        Next
        If Not (wsca Is Nothing) Then
            wsca.CloseApplication()
        End If
    End Sub

    Private Sub _tabControlContext_ApplicationChanged() Handles _tabControlContext.ApplicationChanged
        RaiseEvent ApplicationChanged()
    End Sub

    ''' <summary>
    ''' Closing first removes the old entry, which lets the re-add under the same name succeed
    ''' instead of being dropped as a duplicate; the URL is rebuilt with the old type and no
    ''' subtype.
    ''' </summary>
    Private Sub _tabControlContext_ApplicationQueryReload(applicationName As String, applicationUrl As String) Handles _tabControlContext.ApplicationQueryReload
        Dim a As IAbstractApplication = Me.GetApplicationByName(applicationName)
        If Not (a Is Nothing) Then
            a.CloseApplication()
            Me.AddApplicationByNameUrl(applicationName, a.ApplicationType & FavoriUtil.SEP_REGISTRY & applicationUrl, Nothing)
        End If
    End Sub
    Public Sub SwitchPleinEcran(frm As Form, ParamArray controls() As Control)
        _tabControlContext.SwitchPleinEcran(frm, controls)
    End Sub


End Class
