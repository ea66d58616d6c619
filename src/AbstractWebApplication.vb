' Hosts web content in the application framework through an OpWebBrowser, which extends the
' WinForms WebBrowser to catch Internet Explorer's NewWindow2 and NavigateError events. The
' application object is exposed to page script as window.external. The constructor wires the
' browser's Navigating, NewWindow2 and key events to overridable members. Navigate also fetches
' the site favicon on first use. Popups are classified from the browser status text: unknown ones
' are hosted in a new WebApplication, and known ones are opened by name through the
' ApplicationManager. SendMessageToContainer is how other code calls JavaScript functions in the
' loaded page.
Imports System.Web
Imports System.ComponentModel
Imports System.IO
Imports System.Net
Imports System.Runtime.InteropServices
Imports Prisalia.torriria.navigateur

Public MustInherit Class AbstractWebApplication

    Inherits AbstractApplication(Of OpWebBrowser)

#Region "Constructeurs et destructeur"
    Public Sub New(ByVal applicationName As String, ByVal applicationType As String, ByVal applicationUrl As String, Optional ByVal applicationTitle As String = Nothing)
        MyBase.New(applicationName, applicationType, applicationUrl, applicationTitle)
        ' Page script reaches this object as window.external, so public members of subclasses
        ' (close, callbackPret, and so on) become callable from JavaScript.
        Me.applicationContainer.ObjectForScripting = Me

        ' Gestion des NewWindow2 de la fenetre IE
        AddHandler applicationContainer.Navigating, Sub(sender, e)
                                                        ' The sender's parent is read late-bound. The type
                                                        ' test is exact, so a subclass of WebApplication
                                                        ' takes the Else branch and always reports the
                                                        ' navigation.
                                                        If sender.parent.GetType() Is GetType(WebApplication) Then
                                                            Dim url As String = CType(sender.parent, WebApplication).ApplicationUrl
                                                            Dim url2 As String = e.Url.ToString
                                                            ' Both URLs get a trailing slash so that "/app" and
                                                            ' "/app/" compare equal; a WebApplication reloading
                                                            ' its own start URL is then not reported to
                                                            ' Navigating.
                                                            url = IIf(url.EndsWith("/"), url, url + "/")
                                                            url2 = IIf(url2.EndsWith("/"), url2, url2 + "/")
                                                            If url <> url2 Then
                                                                ' Navigating may set e.Cancel through its ByRef
                                                                ' parameter, which cancels the browser navigation.
                                                                Me.Navigating(e.Url.ToString(), e.Cancel)
                                                            End If
                                                        Else
                                                            Me.Navigating(e.Url.ToString(), e.Cancel)
                                                        End If
                                                    End Sub

        AddHandler applicationContainer.NewWindow2, Sub(sender, e)
                                                        NewWindow2(e)
                                                    End Sub


        ' F5 reloads and stops there. F11 toggles full screen, either on the tab parent or on the
        ' main form.
        AddHandler Me.applicationContainer.PreviewKeyDown, Sub(sender, e)
                                                               If e.KeyCode = Keys.F5 Then
                                                                   Me.Refresh()
                                                                   Return
                                                               End If

                                                               If e.KeyCode = Keys.F11 Then
                                                                   ' Marking F11 as an input key lets the browser
                                                                   ' control receive the key instead of the form
                                                                   ' treating it as a command key.
                                                                   e.IsInputKey = True
                                                                   ' The exact type comparison means only a
                                                                   ' FormTabParent, not a subclass of it, gets its own
                                                                   ' full-screen switch; any other parent falls back to
                                                                   ' the main form.
                                                                   If ApplicationParent.GetType() Is GetType(FormTabParent) Then
                                                                       DirectCast(ApplicationParent, FormTabParent).SwitchPleinEcran()
                                                                   Else
                                                                       PrisaliaMainForm.SwitchPleinEcran()
                                                                   End If
                                                               End If
                                                           End Sub

    End Sub
#End Region

#Region "Public function and sub"
    ''' <summary>
    ''' Navigation starts first; the favicon is fetched only while Favicon is still Nothing. Any
    ''' exception in the fetch is swallowed and leaves Favicon Nothing, so a later Navigate call
    ''' tries again.
    ''' </summary>
    Public Overrides Sub Navigate(ByVal url As String)
        applicationContainer.Navigate(url)
        '  premier chargement on met l'icone du site
        If Me.Favicon Is Nothing Then

            Try
                Dim uri = New Uri(url)
                Dim StrUrl = uri.Scheme & "://" & uri.Host
                Dim urlFavicon = StrUrl + (IIf(uri.Port.ToString.Trim = "", "", ":" & uri.Port.ToString)) + "/favicon.ico"


                Dim wrFR As WebRequest
                wrFR = WebRequest.Create(urlFavicon)
                ' When the request carries a proxy, it is replaced by the system proxy with the
                ' current user's default credentials, so that authenticating proxies accept the
                ' request.
                If wrFR.Proxy IsNot Nothing Then
                    Dim p As IWebProxy = WebRequest.GetSystemWebProxy()
                    p.Credentials = CredentialCache.DefaultCredentials

                    wrFR.Proxy = p
                End If


                ' GetResponse is synchronous, so the calling thread waits for the favicon download
                ' before Navigate returns.
                Dim webResponse As HttpWebResponse = wrFR.GetResponse
                Try
                    Dim stream As Stream = webResponse.GetResponseStream
                    Dim oImage As Image = Image.FromStream(stream)
                    ' Favicon is assigned only when this test passes; the Bitmap copy keeps the
                    ' image usable after the response stream is closed in Finally.
                    If stream.WriteTimeout Then
                        Favicon = New Bitmap(oImage)
                    End If



                Finally
                    ' The response is closed even when image decoding throws; the outer Catch then
                    ' discards that error.
                    webResponse.Close()
                End Try
            Catch ex As Exception
            End Try


        End If
    End Sub

    ''' <summary>
    ''' Returns False without calling anything when no document is loaded. A Nothing args uses the
    ''' parameterless InvokeScript overload. The script's return value is discarded.
    ''' </summary>
    Protected Overrides Function SendMessageToContainer(ByVal scriptName As String, ByVal args() As Object) As Boolean

        If Not Me.applicationContainer.Document Is Nothing Then
            If args Is Nothing Then
                Me.applicationContainer.Document.InvokeScript(scriptName)
            Else
                Me.applicationContainer.Document.InvokeScript(scriptName, args)
            End If

            Return True
        Else
            Return False
        End If
    End Function

#End Region

#Region "Private function AND sub"

    ''' <summary>
    ''' By default every navigation is allowed; subclasses override this to veto URLs.
    ''' </summary>
    Protected Overrides Sub Navigating(Url As String, ByRef Cancel As Boolean)
        Cancel = False
    End Sub

    ''' <summary>
    ''' Works out a title and a type for a popup the page is opening, then decides who hosts it. The
    ''' title comes from the focused IFRAME or A element and falls back to the status text. The type
    ''' comes from the status text, which is matched against a fixed list of substrings.
    ''' </summary>
    Protected Sub NewWindow2(ByVal e As WebBrowserNewWindow2EventArgs)

        Dim l_strNavigatePluginName As String = applicationContainer.StatusText
        Dim l_strTitrePopup As String = ""
        Try
            ' Any failure here is swallowed and simply leaves the title empty, for example when
            ' there is no document or no focused element.
            Dim oElement = DirectCast(applicationContainer.Document.ActiveElement, HtmlElement)
            If oElement.TagName.ToUpper().Equals("IFRAME") Then

                ' InnerText is preferred over InnerHtml. Because each test is only for Nothing, an
                ' empty InnerText still wins and the status-text fallback below then applies.
                If Not oElement.InnerText Is Nothing Then
                    l_strTitrePopup = oElement.InnerText
                ElseIf Not oElement.InnerHtml Is Nothing Then
                    l_strTitrePopup = oElement.InnerHtml
                End If

            ElseIf oElement.TagName.ToUpper().Equals("A") Then

                If Not oElement.InnerText Is Nothing Then
                    l_strTitrePopup = oElement.InnerText
                ElseIf Not oElement.InnerHtml Is Nothing Then
                    l_strTitrePopup = oElement.InnerHtml
                End If
            End If
        Catch ex As Exception
        End Try

        If l_strTitrePopup.Trim().Equals("") Then
            l_strTitrePopup = l_strNavigatePluginName
        End If

        ' construction du type : 
        If l_strNavigatePluginName.ToLower.IndexOf("ddcinstr.swf") > -1 Then
            l_strNavigatePluginName = FavoriUtil.TYPE_DDC & FavoriUtil.SEP_REGISTRY & l_strNavigatePluginName
        ElseIf l_strNavigatePluginName.ToLower.IndexOf("operisadmin") > -1 Then
            l_strNavigatePluginName = FavoriUtil.TYPE_OPERISADMIN & FavoriUtil.SEP_REGISTRY & l_strNavigatePluginName
        ElseIf l_strNavigatePluginName.ToLower.IndexOf("operisoffice") > -1 Then
            l_strNavigatePluginName = FavoriUtil.TYPE_OPERISOFFICE & FavoriUtil.SEP_REGISTRY & l_strNavigatePluginName
        ElseIf l_strNavigatePluginName.ToLower.IndexOf("operisrequest") > -1 Then
            l_strNavigatePluginName = FavoriUtil.TYPE_OPERISREQUEST & FavoriUtil.SEP_REGISTRY & l_strNavigatePluginName
        ElseIf (l_strNavigatePluginName.ToLower.IndexOf("oxalis") > -1 And l_strNavigatePluginName.ToLower.IndexOf("getdescriptifparcelle") = -1) Then
            l_strNavigatePluginName = FavoriUtil.TYPE_OXALIS & FavoriUtil.SEP_REGISTRY & l_strNavigatePluginName
        ElseIf l_strNavigatePluginName.ToLower.IndexOf("tulipe") > -1 Then
            l_strNavigatePluginName = FavoriUtil.TYPE_TULIPE & FavoriUtil.SEP_REGISTRY & l_strNavigatePluginName
        Else
            l_strNavigatePluginName = FavoriUtil.TYPE_AUTRE & FavoriUtil.SEP_REGISTRY & l_strNavigatePluginName
        End If

        ' An unrecognised popup is hosted in a new WebApplication. Giving its ActiveX Application
        ' object to IE through ppDisp makes IE load the popup into that browser instead of a
        ' separate window.
        If l_strNavigatePluginName.StartsWith(FavoriUtil.TYPE_AUTRE) Then
            ' Si l'application ouverte est de type Autre : ouverture dans un IE normal
            Dim app As New WebApplication(applicationContainer.DocumentTitle + New Random().Next().ToString(), "Autre", applicationContainer.Url.ToString(), Nothing)
            e.ppDisp = app.applicationContainer.Application
            ' Registering the new browser as a top-level browser lets IE use it as the target of
            ' this popup.
            app.applicationContainer.RegisterAsBrowser = True
            Me.ApplicationManager.AddApplication(app, Me)
        Else
            ' A recognised popup is opened by the ApplicationManager under its typed name, which
            ' is used as both name and URL. Cancelling the event stops IE from opening its own
            ' window.
            Me.ApplicationManager.AddApplicationByNameUrl(l_strNavigatePluginName, l_strNavigatePluginName, Me, l_strTitrePopup, False)
            e.Cancel = True
        End If
    End Sub

    ' Certaines pages nous envoient des evements movuvus lancés via le svg
    ' comme on a bidouillie le IWEbbrowser on récupere les events
    ' mais sous IE11 IWebbrowser supporte les events mouvus ce qui est génant 
    ' pour gerer les events on supprime PointerEvents de l'objet window pour avoir le meme pointerevent que sous IE9
    Protected Sub desactivePointerEvents(ByVal doc As HtmlDocument)
        ' The script is added as the last child of the first head element. With no head element
        ' the indexing throws, the Catch swallows it, and nothing is injected.
        Try
            If Not doc Is Nothing Then
                Try
                    Dim head As HtmlElement = doc.GetElementsByTagName("head")(0)
                    Dim scriptEl As HtmlElement = doc.CreateElement("script")
                    scriptEl.SetAttribute("text", "if (window.navigator.msPointerEnabled == false){delete window.PointerEvent;}")
                    head.AppendChild(scriptEl)

                Catch ex As Exception
                End Try
            End If
        Catch ex As Exception

        End Try
    End Sub

#End Region
End Class

Namespace torriria.navigateur

    ''' <summary>
    ''' Adds to WebBrowser a DWebBrowserEvents2 connection-point sink, which raises NewWindow2 and
    ''' NavigateError as .NET events, and late-bound access to IE's Application and
    ''' RegisterAsBrowser properties.
    ''' </summary>
    <System.Security.Permissions.PermissionSet(System.Security.Permissions.SecurityAction.LinkDemand, Name:="FullTrust"), _
    System.Security.Permissions.PermissionSet(System.Security.Permissions.SecurityAction.InheritanceDemand, Name:="FullTrust"), _
    System.Security.Permissions.PermissionSet(System.Security.Permissions.SecurityAction.Assert, Name:="FullTrust")> _
    Public Class OpWebBrowser

        Inherits WebBrowser

        ' /// Méthime déclare l'interface ConnectionPoint associée à  la classe webbrowser pour les event Navigate2, NewWindow2
        ' ******************************************************'
        ' hack Common
        ' ******************************************************'

        Private cookie As AxHost.ConnectionPointCookie
        ''' <summary>
        ''' Receives the COM events. The cookie keeps the connection alive and is used to disconnect
        ''' it again.
        ''' </summary>
        Private helper As WebBrowser2EventHelper
        Public Event NewWindow2 As WebBrowserNewWindow2EventHandler
        Public Event NavigateError As WebBrowserNavigateErrorEventHandler

        Public Sub New()
            ' Script errors in hosted pages are suppressed instead of showing IE error dialogs.
            Me.ScriptErrorsSuppressed = True
        End Sub


        Protected Overridable Sub OnNewWindow2(ByVal e As WebBrowserNewWindow2EventArgs)
            RaiseEvent NewWindow2(Me, e)
        End Sub
        Protected Overridable Sub OnNavigateError(ByVal e As WebBrowserNavigateErrorEventArgs)
            RaiseEvent NavigateError(Me, e)
        End Sub

        <System.Security.Permissions.PermissionSet(System.Security.Permissions.SecurityAction.LinkDemand, Name:="FullTrust")> _
        Protected Overrides Sub CreateSink()
            ' The base sink is created first; the extra connection point is then attached to the
            ' same ActiveX instance so that its NewWindow2 and NavigateError reach the helper.
            MyBase.CreateSink()
            ' Sinks the NewWindow2 event.
            helper = New WebBrowser2EventHelper(Me)
            cookie = New AxHost.ConnectionPointCookie(Me.ActiveXInstance, helper, GetType(DWebBrowserEvents2))
        End Sub

        <System.Security.Permissions.PermissionSet(System.Security.Permissions.SecurityAction.LinkDemand, Name:="FullTrust")> _
        Protected Overrides Sub DetachSink()
            ' The connection point is disconnected before the base sink is detached. Setting
            ' cookie to Nothing makes a later Dispose skip a second disconnect.
            If Not (cookie Is Nothing) Then
                cookie.Disconnect()
                cookie = Nothing
            End If
            MyBase.DetachSink()
        End Sub

        <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden), _
        DispId(200)> _
        Public Overloads ReadOnly Property Application() As Object
            Get
                ' Throws InvalidActiveXStateException while no ActiveX instance exists, for
                ' example before the control's handle is created. Otherwise the value is read
                ' late-bound through CallByName.
                If IsNothing(Me.ActiveXInstance) Then Throw New AxHost.InvalidActiveXStateException("Application", AxHost.ActiveXInvokeKind.PropertyGet)
                Return CallByName(Me.ActiveXInstance, "Application", CallType.Get)
            End Get
        End Property

        <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden), _
        DispId(552)> _
        Public Property RegisterAsBrowser() As Boolean
            Get
                If IsNothing(Me.ActiveXInstance) Then Throw New AxHost.InvalidActiveXStateException("RegisterAsBrowser", AxHost.ActiveXInvokeKind.PropertyGet)
                Dim value As Boolean = False
                ' The COM value is converted through its text; anything Boolean.TryParse rejects
                ' reads as False.
                If Boolean.TryParse(CallByName(Me.ActiveXInstance, "RegisterAsBrowser", CallType.Get).ToString, value) = False Then value = False
                Return value
            End Get
            Set(ByVal value As Boolean)
                If IsNothing(Me.ActiveXInstance) Then Throw New AxHost.InvalidActiveXStateException("RegisterAsBrowser", AxHost.ActiveXInvokeKind.PropertySet)
                CallByName(Me.ActiveXInstance, "RegisterAsBrowser", CallType.Let, value)
            End Set
        End Property

        ''' <summary>
        ''' Disposing releases the connection point and the helper before the base control is
        ''' disposed. A full garbage collection is then forced.
        ''' </summary>
        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            If disposing Then
                If Not (cookie Is Nothing) Then
                    cookie.Disconnect()
                    cookie = Nothing
                End If
                helper = Nothing
                GC.Collect()
            End If
            MyBase.Dispose(disposing)
        End Sub

        Delegate Sub WebBrowserNavigateErrorEventHandler(ByVal sender As Object, ByVal e As WebBrowserNavigateErrorEventArgs)
        Delegate Sub WebBrowserNewWindow2EventHandler(ByVal sender As Object, ByVal e As WebBrowserNewWindow2EventArgs)

        ' Handles the message pump delivery of the NewWindow2 Event.
        Private Class WebBrowser2EventHelper
            Inherits System.Runtime.InteropServices.StandardOleMarshalObject
            Implements DWebBrowserEvents2

            ' WebBrowser control whose events we are sinking.
            Private parent As OpWebBrowser


            ''' <summary>
            ''' Keeps the owning browser so that COM callbacks can be turned into that browser's
            ''' .NET events.
            ''' </summary>
            Public Sub New(ByVal parent As OpWebBrowser)
                MyBase.new()
                Me.parent = parent
            End Sub

            ''' <summary>
            ''' After the handlers run, ppDisp and Cancel are copied back to the ByRef COM
            ''' parameters, so a handler can redirect the popup into another browser or cancel it.
            ''' </summary>
            Public Sub NewWindow2(ByRef ppDisp As Object, ByRef cancel As Boolean) Implements DWebBrowserEvents2.NewWindow2
                Dim e As New WebBrowserNewWindow2EventArgs(ppDisp)
                Me.parent.OnNewWindow2(e)
                ppDisp = e.ppDisp
                cancel = e.Cancel
            End Sub


            Public Sub NavigateError(ByVal pDisp As Object, ByRef URL As Object, ByRef frame As Object, ByRef statusCode As Object, ByRef cancel As Boolean) Implements DWebBrowserEvents2.NavigateError
                ' The URL, frame and status code arrive as COM Objects and are converted
                ' implicitly to String and Integer. Only Cancel is copied back, so a handler's
                ' changes to the other properties do not reach IE.
                Dim e As New WebBrowserNavigateErrorEventArgs(URL, frame, statusCode, cancel)
                Me.parent.OnNavigateError(e)
                cancel = e.Cancel
            End Sub

        End Class

    End Class

    ''' <summary>
    ''' Carries the IDispatch that IE should load the new window into, plus Cancel, which
    ''' CancelEventArgs starts at False.
    ''' </summary>
    Public Class WebBrowserNewWindow2EventArgs : Inherits System.ComponentModel.CancelEventArgs

        Private ppDispValue As Object

        Public Sub New(ByVal ppDisp As Object)
            Me.ppDispValue = ppDisp
        End Sub
        Public Property ppDisp() As Object
            Get
                Return Me.ppDispValue
            End Get
            Set(ByVal Value As Object)
                Me.ppDispValue = Value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' A mutable holder for one navigation failure; Cancel is the only value the helper sends back
    ''' to IE.
    ''' </summary>
    Public Class WebBrowserNavigateErrorEventArgs : Inherits System.EventArgs

        Private urlValue As String
        Private frameValue As String
        Private statusCodeValue As Integer
        Private cancelValue As Boolean

        Public Sub New(ByVal url As String, ByVal frame As String, ByVal statusCode As Integer, ByVal cancel As Boolean)
            Me.urlValue = url
            Me.frameValue = frame
            Me.statusCodeValue = statusCode
            Me.cancelValue = cancel
        End Sub

        Public Property Url() As String
            Get
                Return Me.urlValue
            End Get
            Set(ByVal Value As String)
                Me.urlValue = Value
            End Set
        End Property

        Public Property Frame() As String
            Get
                Return Me.frameValue
            End Get
            Set(ByVal Value As String)
                Me.frameValue = Value
            End Set
        End Property

        Public Property StatusCode() As Integer
            Get
                Return Me.statusCodeValue
            End Get
            Set(ByVal Value As Integer)
                Me.statusCodeValue = Value
            End Set
        End Property

        Public Property Cancel() As Boolean
            Get
                Return Me.cancelValue
            End Get
            Set(ByVal Value As Boolean)
                Me.cancelValue = Value
            End Set
        End Property


    End Class

End Namespace
