' Hosts a connector page that relays WebSocket events from an iframe to the application that
' opened it. Navigate stores the requested URL, but loads a connector page whose location depends
' on the application type. The first DocumentCompleted installs JavaScript callbacks on the
' connector element and then points the iframe at the stored URL. Each callback comes back through
' window.external and is forwarded unchanged to the opener's page script. RequestReload clears the
' loaded flag so that the wiring runs again.
Imports Prisalia.torriria.navigateur
Imports System.Runtime.InteropServices
<ComClass()> _
Public Class WebSocketConnectApplication
    Inherits AbstractWebApplication

    ''' <summary>
    ''' The WebSocket URL received by Navigate; it is kept for the iframe and for reloads, not
    ''' loaded directly.
    ''' </summary>
    Private websocketUrl As String
    Private loaded As Boolean = False
    ''' <summary>
    ''' The URL of the application that opened this one; the connector page for the second type is
    ''' looked up in its folder.
    ''' </summary>
    Private applicationMereUrl As String

    Public Sub New(ByVal applicationName As String, ByVal applicationType As String, ByVal applicationUrl As String, Optional ByVal applicationTitle As String = Nothing, Optional ByVal applicationMereUrl As String = Nothing)
        MyBase.New(applicationName, applicationType, applicationUrl, applicationTitle)
        Me.applicationMereUrl = applicationMereUrl

        AddHandler Me.applicationContainer.DocumentCompleted, Sub(sender, e)
                                                                  DocumentCompleted(e.Url.ToString())
                                                              End Sub


    End Sub

    ''' <summary>
    ''' For the first type, the folder of the main form's urlOxalis is used, then
    ''' "Planis/websocket/connecteurWebsocket.html" is appended. For example "a/b/c.swf" gives
    ''' "a/b/Planis/websocket/connecteurWebsocket.html". For the second type, the opener's folder
    ''' gets connecteurWebsocket.html. Any other type navigates to an empty string.
    ''' </summary>
    Public Overrides Sub Navigate(ByVal url As String)
        websocketUrl = url

        Dim newurl As String = ""
        If ApplicationType = FavoriUtil.TYPE_WEBSOCKETCONNECT Then
            If PrisaliaMainForm.urlOxalis.ToLower.IndexOf(".swf") > -1 Then
                Dim tab As Array = PrisaliaMainForm.urlOxalis.Split("/")
                ' Rejoining every segment except the last drops the file name. When urlOxalis has
                ' no ".swf", newurl stays empty and the result starts with "/Planis/".
                For i = 0 To tab.Length - 2
                    If Not newurl.Equals("") Then
                        newurl += "/"
                    End If
                    newurl += tab(i)
                Next

            End If

            'MODIF URL
            If Not newurl.EndsWith("/") Then
                newurl &= "/"
            End If
            newurl &= "Planis/"
            newurl &= "websocket/connecteurWebsocket.html"

            ' These three path segments are removed wherever they appear in the built URL.
            newurl = newurl.Replace("/TorririaAdmin", "")
            newurl = newurl.Replace("/TorririaOffice", "")
            newurl = newurl.Replace("/TorririaRequest", "")

        ElseIf ApplicationType = FavoriUtil.TYPE_WEBSOCKETCONNECTDDC Then
            ' Keeps everything up to and including the last "/". For example "x/y/app.html"
            ' becomes "x/y/connecteurWebsocket.html".
            newurl = applicationMereUrl.Substring(0, applicationMereUrl.LastIndexOf("/") + 1) & "connecteurWebsocket.html"
        End If

        applicationContainer.Navigate(newurl)
    End Sub

    Public Overrides Sub RequestClose()
        MyBase.CloseApplication()
    End Sub

    Protected Overrides Sub RequestResize(ByVal size As System.Drawing.Size)
        ' does nothing
    End Sub

    Public Overrides Sub CallFunction(ByRef scriptName As String)
        If Not Me.applicationContainer.Document Is Nothing Then
            ' Unlike SendMessageToContainer, this passes an empty argument array and reports
            ' nothing when no document is loaded.
            Me.applicationContainer.Document.InvokeScript(scriptName, New Object() {})
        End If
    End Sub

    Public Overrides Sub RequestReload()
        ' The flag is cleared first so that the DocumentCompleted of the reloaded connector
        ' installs the callbacks again.
        loaded = False
        Navigate(websocketUrl)
    End Sub

    Protected Overrides Sub Navigating(Url As String, ByRef Cancel As Boolean)
        ' does nothing
        Cancel = False
    End Sub

    Protected Sub DocumentCompleted(ByVal Url As String)
        ' The loaded flag limits wiring to the first completed document; later documents are left
        ' alone until RequestReload clears it.
        If Not Me.applicationContainer.Document Is Nothing AndAlso Me.loaded = False Then


            loaded = True

            Dim code As String = ""

            Dim IdAppli As String = ""

            ' The id of the element that receives the callbacks depends on the application type;
            ' any other type leaves it empty.
            If ApplicationType = FavoriUtil.TYPE_WEBSOCKETCONNECT Then
                IdAppli = "TorririaDesktop"
            ElseIf ApplicationType = FavoriUtil.TYPE_WEBSOCKETCONNECTDDC Then
                IdAppli = "DDC"
            End If

            code = ""

            ' Each snippet is evaluated separately and attaches one callback that forwards to the
            ' window.external method of the same name on this object.
            code += "var od = document.getElementById('" & IdAppli & "');"
            code += "od.callbackPret = function() { window.external.callbackPret() }"
            applicationContainer.Document.InvokeScript("eval", New Object() {code})

            code = ""

            code += "var od = document.getElementById('" & IdAppli & "');"
            code += "od.callbackOnOpen = function() { window.external.callbackOnOpen() }"
            applicationContainer.Document.InvokeScript("eval", New Object() {code})

            code = ""

            code += "var od = document.getElementById('" & IdAppli & "');"
            code += "od.callbackOnConnectionFail = function(event) { window.external.callbackOnConnectionFail(event) }"
            applicationContainer.Document.InvokeScript("eval", New Object() {code})

            code = ""

            code += "var od = document.getElementById('" & IdAppli & "');"
            code += "od.callbackOnClose = function() { window.external.callbackOnClose() }"
            applicationContainer.Document.InvokeScript("eval", New Object() {code})

            code = ""

            code += "var od = document.getElementById('" & IdAppli & "');"
            code += "od.callbackOnAbnormalClose = function(event) { window.external.callbackOnAbnormalClose(event) }"
            applicationContainer.Document.InvokeScript("eval", New Object() {code})

            code = ""

            code += "var od = document.getElementById('" & IdAppli & "');"
            code += "od.callbackOnError = function(event) { window.external.callbackOnError(event) }"
            applicationContainer.Document.InvokeScript("eval", New Object() {code})

            code = ""

            code += "var od = document.getElementById('" & IdAppli & "');"
            code += "od.callbackOnMessage = function(message) { window.external.callbackOnMessage(message) }"
            applicationContainer.Document.InvokeScript("eval", New Object() {code})

            'on itialise l'iframe avec le bon ws
            Dim ifr As HtmlElement = applicationContainer.Document.GetElementById("WEBSOCKET")
            If ifr IsNot Nothing Then
                ifr.SetAttribute("src", websocketUrl)
            End If

        End If
    End Sub


    Public Sub callbackPret()
        ' Each callback relays under the same script name to the opener's page; event data arrives
        ' from script as a single string and is passed on as the only argument.
        ApplicationOpener.SendMessageToContainer("callbackPret", Nothing)
    End Sub

    Public Sub callbackOnOpen()
        ApplicationOpener.SendMessageToContainer("callbackOnOpen", Nothing)
    End Sub

    Public Sub callbackOnConnectionFail(ByVal evt As String)
        ApplicationOpener.SendMessageToContainer("callbackOnConnectionFail", New Object() {evt})
    End Sub

    Public Sub callbackOnClose()
        ApplicationOpener.SendMessageToContainer("callbackOnClose", Nothing)
    End Sub

    Public Sub callbackOnAbnormalClose(ByVal evt As String)
        ApplicationOpener.SendMessageToContainer("callbackOnAbnormalClose", New Object() {evt})
    End Sub

    Public Sub callbackOnError(ByVal evt As String)
        ApplicationOpener.SendMessageToContainer("callbackOnError", New Object() {evt})
    End Sub

    Public Sub callbackOnMessage(ByVal message As String)
        ApplicationOpener.SendMessageToContainer("callbackOnMessage", New Object() {message})
    End Sub


End Class
