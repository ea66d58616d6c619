' Hosts the GeOxalis cadastre map in the embedded browser inherited from AbstractWebApplication.
' Navigate stores the requested address, builds the address of a Planis/GeOxalis.html host page
' from PrisaliaMainForm.urlOxalis and opens that page instead. On the first completed document,
' DocumentCompleted injects script that wires two TorririaDesktop callbacks to window.external and
' loads the stored address into the PLANIS iframe, so Navigate must run first.
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

<ComVisible(True)>
<ComClass(InterfaceShadows:=False)>
Public Class GeOxalisApplication
    Inherits AbstractWebApplication

    ''' <summary>
    ''' Last address given to Navigate, later used as the iframe source and to decide whether the
    ''' host page switches to https.
    ''' </summary>
    Dim geoxalisUrl As String
    ''' <summary>
    ''' Makes the script injection happen once per instance, since DocumentCompleted can fire again,
    ''' for example for frames.
    ''' </summary>
    Private loaded As Boolean = False

    Public Sub New(ByVal applicationName As String, ByVal applicationType As String, ByVal applicationUrl As String, Optional ByVal applicationTitle As String = Nothing)
        MyBase.New(applicationName, applicationType, applicationUrl, applicationTitle)
        AddHandler Me.applicationContainer.DocumentCompleted, _
        New System.Windows.Forms.WebBrowserDocumentCompletedEventHandler( _
        Sub(sender As Object, e As System.Windows.Forms.WebBrowserDocumentCompletedEventArgs) DocumentCompleted(e.Url.ToString()))
        AddHandler Me.applicationContainer.Navigated, _
        New System.Windows.Forms.WebBrowserNavigatedEventHandler( _
        AddressOf Me.DocumentNavigated)
    End Sub

    Public Overrides Sub Navigate(url As String)
        geoxalisUrl = url
        ' Any other address is stored but opens nothing.
        If (url.IndexOf("cadastre/geoxalis") > 0) Then
            Dim baseURL As String = ""
            If (PrisaliaMainForm.urlOxalis.ToLower.IndexOf(".swf") > -1) Then
                Dim elems As Array = PrisaliaMainForm.urlOxalis.Split("/")
                Dim indice As Integer
                For indice = 0 To elems.Length - 2
                    If Not baseURL.Equals("") Then
                        baseURL += "/"
                    End If
                    baseURL += elems(indice)
                Next
            End If
            If Not baseURL.EndsWith("/") Then
                baseURL += "/"
            End If
            baseURL += "Planis/GeOxalis.html"
            ' Product segments are removed wherever they occur, so the page is looked up above
            ' them.
            baseURL = baseURL.Replace("/TorririaAdmin", "")
            baseURL = baseURL.Replace("/TorririaOffice", "")
            baseURL = baseURL.Replace("/TorririaRequest", "")
            ' Only http is raised to https, following the requested address; an https urlOxalis is
            ' never lowered.
            If (geoxalisUrl.StartsWith("https")) Then
                baseURL = baseURL.Replace("http:", "https:")
            End If
            applicationContainer.Navigate(baseURL)
        End If

    End Sub

    Public Overrides Sub RequestClose()
        Dim closeScript As String
        ' The exit call reaches TorririaDesktop inside the PLANIS iframe and is sent before
        ' CloseApplication.
        closeScript = "document.getElementById('PLANIS').contentDocument.getElementById('TorririaDesktop').AppelFonction('EXIT', null);"
        SendMessageToContainer("eval", closeScript)
        CloseApplication()
    End Sub

    Protected Overrides Sub RequestResize(size As System.Drawing.Size)

    End Sub

    Public Overrides Sub CallFunction(ByRef scriptName As String)
        ' Without a document the call is dropped; the script gets no arguments.
        If (applicationContainer.document IsNot Nothing) Then
            applicationContainer.Document.InvokeScript(scriptName, New Object() {})
        End If

    End Sub

    Public Overrides Sub RequestReload()
        applicationContainer.Refresh()
    End Sub

    Protected Overrides Sub Navigating(Url As String, ByRef Cancel As Boolean)
        Cancel = False
    End Sub

    Protected Sub DocumentCompleted(Url As String)
        If (applicationContainer.document IsNot Nothing) Then
            If Not loaded Then
                loaded = True
                Dim loadingScript As String = ""

                'Chargement de l'url Geoxalis
                loadingScript = ""
                ' The next two scripts replace getUserInfo and retourGetImage on TorririaDesktop
                ' with calls to window.external, matching DemanderGetUserInfo and
                ' DemanderRetourGetImage below, which forward to the container through
                ' ApplicationOpener.
                loadingScript += "var od = document.getElementById('TorririaDesktop');"
                loadingScript += "od.getUserInfo = function() { window.external.DemanderGetUserInfo() }"
                applicationContainer.Document.InvokeScript("eval", New Object() {loadingScript})

                loadingScript = ""
                loadingScript += "var od = document.getElementById('TorririaDesktop');"
                loadingScript += "od.retourGetImage = function(retour) { window.external.DemanderRetourGetImage(retour) }"
                applicationContainer.Document.InvokeScript("eval", New Object() {loadingScript})

                loadingScript = ""
                ' The iframe gets its address only after both callbacks exist.
                loadingScript += "var ifr = document.getElementById('PLANIS');"
                ' The address is inserted between single quotes, so any single quote or backslash
                ' in it is escaped.
                loadingScript += "ifr.src = '" & geoxalisUrl.Replace("\", "\\").Replace("'", "\'") & "';"
                applicationContainer.Document.InvokeScript("eval", New Object() {loadingScript})
            End If
        End If

    End Sub

    Protected Sub DocumentNavigated()
        If (applicationContainer.document IsNot Nothing) Then
            Try
                Dim doc As HtmlDocument
                Dim docframe As HtmlDocument

                doc = applicationContainer.Document
                ' Only the first frame goes to desactivePointerEvents; any exception is swallowed
                ' so this handler never raises.
                If (doc.Window.Frames.Count > 0) Then
                    docframe = doc.Window.Frames(0).Document
                    desactivePointerEvents(docframe)
                End If

            Catch ex As Exception
            End Try
        End If
    End Sub

    Public Sub DemanderGetUserInfo()
        ApplicationOpener.SendMessageToContainer("getUserInfo")
    End Sub

    Public Sub DemanderRetourGetImage(retour As String)
        ApplicationOpener.SendMessageToContainer("retourGetImage", retour)
    End Sub

    Public Function IsPrisalia() As Object
        Return True
    End Function

End Class
