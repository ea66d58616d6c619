''' <summary>
''' Hosts the DDC Flash application. The constructor registers this instance in the global
''' myDDC_MDI, sets the list separators and creates the shared courrier, tableur, parametre and
''' theme globals. ProcessFlashCall intercepts calls from the movie: it detaches or reattaches the
''' window around Bible and arrêté editing, rewrites URL-open requests for the tax and Planis
''' applications, opens help documents relative to the application URL and answers
''' window.location.href. WebSocket traffic goes through a companion application that
''' activerWebSocket opens under a generated name, and the ws* calls reach it by that name, so
''' activation must come first.
''' </summary>
Public Class DdCApplication
    Inherits FlashApplication

    ''' <summary>
    ''' Name under which the companion websocket application is registered, built by
    ''' activerWebSocket and used for every lookup in the ws* methods and CloseApplication.
    ''' </summary>
    Private websocketNom As String

    Public Sub New(ByVal applicationName As String, ByVal applicationType As String, applicationUrl As String, Optional applicationTitle As String = Nothing)
        MyBase.New(applicationName, applicationType, applicationUrl, applicationTitle, True)
        myDDC_MDI = Me
        ' Separators of the DDC lists: between entries, records and fields
        G_SEPARATEUR1 = Chr(136)
        G_SEPARATEUR2 = Chr(137)
        G_SEPARATEUR3 = Chr(138)
        G_ApCourrier = New ApCourrier
        G_ApTableur = New ApTableur
        G_ApParametre = New ApParametre
        G_colTheme = New Collection
        G_Theme = New Collection
        ' The V3 catalogue and the V2 to V3 equivalences used to convert arrêté templates.
        ChargerEquivalence()

    End Sub

    ''' <summary>
    ''' Asks the companion application to disconnect and removes this instance from the manager's
    ''' websocket registrations before the base close runs.
    ''' </summary>
    Public Overrides Sub CloseApplication()
        'fermer si c'est une websocket
        wsDeconnecter()
        ApplicationManager.RemoveWebSocketConnect(Me)
        MyBase.CloseApplication()
    End Sub

    Public Overrides Function DemanderQuitter() As Boolean
        ' The answer depends on whatever the container returns for the DDC_Quitter message.
        DemanderQuitter = SendMessageToContainer("DDC_Quitter")
    End Function

    Protected Overrides Function ProcessFlashCall(invokeName As String, invokeArguments As List(Of String)) As Boolean
        ' Reassigned on every call so the global points at the DDC instance currently handling a
        ' movie call, even when several instances exist.
        myDDC_MDI = Me

        Select Case UCase(invokeName)
            Case UCase("DDC_BibleEntrer"), UCase("DDC_ArreteEntrer")
                DetachApplication()
                Return False
            Case UCase("DDC_BibleSortir"), UCase("DDC_ArreteSortir")
                AttachApplication()
                Return False

            Case "ACTIVERWEBSOCKET"
                ' Each websocket case checks its exact argument count; on a mismatch Exit Select
                ' falls through to the final Return False instead of the base handler.
                If invokeArguments.Count <> 1 Then Exit Select
                activerWebSocket(invokeArguments.ElementAt(0))
                Return True
            Case "WINDOW.WSDECONNECTER", "WSDECONNECTER"
                If invokeArguments.Count <> 0 Then Exit Select
                wsDeconnecter()
                Return True
            Case "WINDOW.WSCONNECTER", "WSCONNECTER"
                If invokeArguments.Count <> 3 Then Exit Select
                wsConnecter(invokeArguments)
                Return True
            Case "WINDOW.WSENVOYER", "WSENVOYER"
                If invokeArguments.Count <> 1 Then Exit Select
                wsEnvoyer(invokeArguments)
                Return True

            Case UCase("NAV_OPENURLREQUEST")
                ' The first 18 characters of the argument are dropped, and a trailing GET is
                ' stripped, so "x/appGET" becomes "x/app".
                Dim url As String = invokeArguments(0).Substring(18)
                Dim nomApp As String = url
                If url.Substring(url.Length - 3) = "GET" Then url = url.Substring(0, url.Length - 3)
                If url.ToLower.IndexOf("operistaxe") > -1 And url.ToLower.IndexOf("planis") = -1 Then
                    If url.ToLower.IndexOf(".swf") = -1 Then
                        If Not url.EndsWith("/") Then url &= "/"
                        url &= "Application/Oxalis_BureauTaxe.swf"
                    End If
                    If url.ToLower.IndexOf("interfacelc") = -1 Then
                        url &= "?NOM_APPLICATION=TorririaTaxe&interfaceLC=true"
                    End If
                    nomApp = "TorririaTaxe"
                End If
                If url.ToLower.IndexOf("planis.html") > -1 Or url.ToLower.IndexOf("planis.swf") > -1 Then
                    url = System.Text.RegularExpressions.Regex.Replace(url, "Planis\.html", "Planis.swf", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
                    ' The login parameters are joined with & when the swf URL already has a query
                    ' string, otherwise they start one with ?.
                    If url.IndexOf("Planis.swf?", StringComparison.OrdinalIgnoreCase) > -1 Then
                        url &= "&"
                    Else
                        url &= "?"
                    End If
                    url &= "identifiant=utilisateurExemple&motDePasse=<MOT_DE_PASSE>"
                    url = FavoriUtil.TYPE_DDC & FavoriUtil.SEP_REGISTRY & url
                    nomApp = "Planis"
                End If

                ' The check is case-sensitive and runs after the Planis rewrite, so a Planis page
                ' never reaches ouvrirSIG.
                If url.IndexOf(".html") > -1 Then
                    nomApp = "SIG"
                    ouvrirSIG(nomApp, url)
                Else
                    OuvrirApplication(nomApp, url, False, False)
                End If
                Return True

            Case "DDC_OUVRIRCOURRIER"
                If invokeArguments(0).ToLower.StartsWith("http") Then Exit Select
                Dim url As String = ApplicationUrl
                Dim tab() As String = url.Split("/")
                Dim url2 As String = tab(tab.Length - 2) & "/" & tab(tab.Length - 1)
                url = url.Replace(url2, "")
                invokeArguments(0) = invokeArguments(0).Replace("../", "")
                invokeArguments(0) = invokeArguments(0).Replace("./", "")
                OuvrirApplication("aide", url & invokeArguments(0), False, False)
                Return True

            Case "EVAL"
                ' Only an eval of window.location.href is answered, with ApplicationUrl wrapped by
                ' sSetReturnValueXML; other expressions return False.
                If invokeArguments.Count <> 1 OrElse invokeArguments.ElementAt(0).ToLower.Equals("window.location.href") = False Then Exit Select
                applicationContainer.SetReturnValue(sSetReturnValueXML({Me.ApplicationUrl}))
                Return True

            Case Else
                Return MyBase.ProcessFlashCall(invokeName, invokeArguments)
        End Select

        ' Reached only when a case exits the Select because its arguments did not match.
        Return False
    End Function

#Region "Appli websocket"
    Private Sub activerWebSocket(ByVal url As String)
        If url.Trim.Equals("") Then Exit Sub
        websocketNom = url
        If ApplicationName IsNot Nothing Then websocketNom &= "_" & ApplicationName
        websocketNom &= "_" & Handle.ToString
        OuvrirApplication(websocketNom, FavoriUtil.TYPE_WEBSOCKETCONNECTDDC & FavoriUtil.SEP_REGISTRY & url, True, False)
    End Sub
    Private Sub wsDeconnecter()
        Dim socketConnect As IAbstractApplication = ApplicationManager.GetApplicationByName(websocketNom)
        ' When no application is registered under the name, the message is silently dropped; the
        ' same applies to wsConnecter and wsEnvoyer.
        If socketConnect IsNot Nothing Then socketConnect.SendMessageToContainer("wsDeconnecter")
    End Sub
    Private Sub wsConnecter(ByVal invokeArguments As List(Of String))
        Dim socketConnect As IAbstractApplication = ApplicationManager.GetApplicationByName(websocketNom)
        If socketConnect IsNot Nothing Then socketConnect.SendMessageToContainer("wsConnecter", invokeArguments(0), invokeArguments(1), invokeArguments(2))
    End Sub
    Private Sub wsEnvoyer(ByVal invokeArguments As List(Of String))
        Dim socketConnect As IAbstractApplication = ApplicationManager.GetApplicationByName(websocketNom)
        If socketConnect IsNot Nothing Then socketConnect.SendMessageToContainer("wsEnvoyer", invokeArguments(0))
    End Sub
#End Region
End Class
