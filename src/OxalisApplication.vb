' Hosts a Flash movie and answers the calls it makes to the host. ProcessFlashCall matches each
' call by its upper-cased name and an exact argument count, then handles it here or hands unknown
' names to the base class. Most handlers either open or reactivate companion applications through
' OuvrirApplication and ActiverApplication, or look a companion up by name in the
' ApplicationManager and forward the arguments to it as a message. Three pieces of state link the
' calls. websocketNom, set by activerWebSocket, names the target of the ws calls. editeurHTML, set
' when ProcessEval opens the editor, receives the article and notice updates. geoxalis and
' iframeGeoxalis let later calls reactivate the TYPE_GEOXALIS companion instead of opening a new
' one.
Imports System.Net
Imports Microsoft.VisualBasic.Compatibility

Public Class OxalisApplication
    Inherits FlashApplication

    ''' <summary>
    ''' Becomes True once a TYPE_GEOXALIS companion has been opened, either through ActiverSIG or
    ''' through the "ifr.src= '" eval. It changes how ActiverSIG reacts to a later call and how the
    ''' PLANIS visibility eval chooses which companion to reactivate.
    ''' </summary>
    Private geoxalis As Boolean = False
    ''' <summary>
    ''' Companion URL captured only by the "ifr.src= '" eval; the PLANIS eval reopens the companion
    ''' from it when reactivation fails.
    ''' </summary>
    Private iframeGeoxalis As String
    ''' <summary>
    ''' Editor companion returned by OuvrirApplication in ProcessEval; until it is set, the article
    ''' and notice update calls are dropped without a message.
    ''' </summary>
    Private editeurHTML As IAbstractApplication
    ''' <summary>
    ''' Set by activerWebSocket to the URL it receives, which is also the name the companion is
    ''' registered under, so each ws call can find it with GetApplicationByName.
    ''' </summary>
    Private websocketNom As String

    Public Sub New(ByVal applicationName As String, ByVal applicationType As String, ByVal applicationUrl As String, Optional ByVal applicationTitle As String = Nothing)
        MyBase.New(applicationName, applicationType, applicationUrl, applicationTitle, True)
    End Sub

    ''' <summary>
    ''' The disconnect message is sent first, while the companion can still be found by
    ''' websocketNom, and only then is this application removed from the WebSocket list and closed
    ''' by the base class.
    ''' </summary>
    Public Overrides Sub CloseApplication()
        wsDeconnecter()
        MyBase.ApplicationManager.RemoveWebSocketConnect(Me)
        MyBase.CloseApplication()
    End Sub

    Protected Overrides Function JSCall(ByVal eventSender As Object, ByVal eventArgs As AxShockwaveFlashObjects._IShockwaveFlashEvents_FlashCallEvent, ByVal invokeName As String) As Boolean
        Dim result As Boolean = MyBase.JSCall(eventSender, eventArgs, invokeName)

        Return result
    End Function

    ''' <summary>
    ''' Names are compared case-insensitively through UCase. A known name with the wrong argument
    ''' count leaves the Select and returns False without reaching the base class; for example,
    ''' "eval" with two arguments returns False.
    ''' </summary>
    Protected Overrides Function ProcessFlashCall(ByVal invokeName As String, ByVal invokeArguments As System.Collections.Generic.List(Of String)) As Boolean
        Select Case UCase(invokeName)
            Case "EVAL"
                If invokeArguments.Count = 1 Then
                    ProcessEval(invokeArguments(0))
                    Return True
                End If
            Case "WINDOW.RETOURGETUSERINFO"
                If invokeArguments.Count = 7 Then
                    DemanderRetourGetUserInfo(invokeArguments)
                    Return True
                End If
            Case "WINDOW.GETIMAGE"
                If invokeArguments.Count = 7 Then
                    DemanderGetImage(invokeArguments)
                    Return True
                End If
            Case "ACTIVERSIG"
                If invokeArguments.Count = 2 Then
                    ActiverSIG(invokeArguments(0), invokeArguments(1))
                    Return True
                End If
            Case "ACTIVERWEBSOCKET"
                If invokeArguments.Count = 1 Then
                    activerWebSocket(invokeArguments(0))
                    Return True
                End If
            Case "WINDOW.WSDECONNECTER"
                If invokeArguments.Count = 0 Then
                    wsDeconnecter()
                    Return True
                End If
            Case "WINDOW.WSCONNECTER"
                If invokeArguments.Count = 4 Then
                    wsConnecter(invokeArguments)
                    Return True
                End If
            Case "WINDOW.WSENVOYER"
                If invokeArguments.Count = 1 Then
                    wsEnvoyer(invokeArguments)
                    Return True
                End If
            Case "WINDOW.UPDATEARTICLEBIBLE"
                If invokeArguments.Count = 2 Then
                    ' The first argument is rewritten as a JSON array of the entries parsed from
                    ' its XML, and the second is passed through unchanged.
                    Try
                        ' Format du message Flash
                        ' [  Rubrique  , typeAttribut , Attribut  , code , URLBase     ]
                        ' [    Valeur  ,              , Url      , code , URLInternet ]
                        ' [  Libelle   ,              , Infobulle             ]
                        Dim tTmp() As Object
                        Dim sJSON As String
                        Dim sXML As String = ExternalInterface.GetNode(invokeArguments(0), "<array>")
                        ' When the XML is empty or holds no property with id "0", tTmp stays
                        ' Nothing, tTmp.Length throws, and the Catch drops the update, so the
                        ' editor is sent nothing.
                        tTmp = XmlArray2tTableBible(sXML, tTmp)
                        sJSON = "["
                        ' Fragments are joined with a comma only between elements, so three
                        ' fragments a, b and c give [a,b,c].
                        For i As Integer = 0 To tTmp.Length - 1
                            If i > 0 Then
                                sJSON &= ","
                            End If
                            sJSON += tTmp(i)
                        Next
                        sJSON &= "]"
                        ' Each CR LF pair becomes the four literal characters \n\r, because Visual
                        ' Basic strings have no escapes; the JSON text therefore stays on one
                        ' line.
                        invokeArguments(0) = sJSON.Replace(vbCrLf, "\n\r")
                        DemanderUpdateArticleBible(invokeArguments)
                    Catch ex As Exception
                        ' Pas de message dans ce cas
                    End Try
                    ' True is returned even when an exception was swallowed, so Flash sees the
                    ' call as handled either way.
                    Return True
                End If
            Case "WINDOW.UPDATEAVISHTML"
                If invokeArguments.Count = 1 Then
                    DemanderUpdateAvisHTML(invokeArguments)
                    Return True
                End If
            Case Else
                Return MyBase.ProcessFlashCall(invokeName, invokeArguments)
        End Select
        Return False
    End Function

    ''' <summary>
    ''' Does nothing for a blank URL. Before opening, it records this application's URL on the main
    ''' form, as the other companion-opening paths also do.
    ''' </summary>
    Private Sub ActiverSIG(ByVal sigUrl As String, ByVal afficher As String)
        If Not sigUrl.Trim.Equals("") Then
            ' The match must be at index 1 or later; a URL that begins with "cadastre/geoxalis"
            ' gets index 0 and goes to ouvrirSIG.
            If sigUrl.IndexOf("cadastre/geoxalis") > 0 Then
                PrisaliaMainForm.urlOxalis = MyBase.ApplicationUrl
                Dim appExisting As Boolean
                OuvrirApplication(FavoriUtil.TYPE_GEOXALIS, FavoriUtil.TYPE_GEOXALIS & FavoriUtil.SEP_REGISTRY & sigUrl, False, appExisting)
                ' On the first call geoxalis is False, so the flag is set. On a later call that
                ' had to open a new companion, this container is sent "activerGeoxalis"; if the
                ' companion already existed, the flag is simply set again.
                If geoxalis And Not appExisting Then
                    Me.SendMessageToContainer("activerGeoxalis", Nothing)
                Else
                    geoxalis = True
                End If
            Else
                ouvrirSIG("SIG", sigUrl)
            End If
            ' The comparison is case-sensitive and exact: "non" asks for focus back for this
            ' application after the companion opens, while "Non" does not.
            If afficher.Equals("non") Then
                Me.RequestFocus()
            End If
        End If
    End Sub

    ''' <summary>
    ''' The same URL serves as the registry name and as the suffix of the WebSocket type key.
    ''' Calling this again with another URL retargets every ws call.
    ''' </summary>
    Private Sub activerWebSocket(ByVal url As String)
        If Not url.Trim.Equals("") Then
            PrisaliaMainForm.urlOxalis = MyBase.ApplicationUrl
            websocketNom = url
            Dim appExisting As Boolean
            OuvrirApplication(websocketNom, FavoriUtil.TYPE_WEBSOCKETCONNECT & FavoriUtil.SEP_REGISTRY & url, True, appExisting)
        End If
    End Sub

    ''' <summary>
    ''' Tests the evaluated script in this order: an exact "window.location.href", the urlPastille
    ''' assignment, a window.open with the window name marker, the editor frame, a "ifr.src= '"
    ''' assignment, the PLANIS visibility line, and finally any "ifr.src=". Each branch that acts
    ''' exits, and a script that matches none is ignored.
    ''' </summary>
    Private Sub ProcessEval(ByVal stringToEvaluate As String)
        Dim positionPastille As Integer = stringToEvaluate.IndexOf("var urlPastille=", StringComparison.CurrentCultureIgnoreCase)
        Dim urlPastille As String
        Dim positionWindow As Integer = stringToEvaluate.IndexOf("window.open", StringComparison.CurrentCultureIgnoreCase)
        Dim positionEditeurHTML As Integer = stringToEvaluate.IndexOf("ifr.src=", StringComparison.CurrentCultureIgnoreCase)
        Dim position As Integer
        ' This search is case-sensitive, unlike the three above it.
        Dim positionEditeurHTMLIdentifier As Integer = stringToEvaluate.IndexOf("ifr.id=")

        ' The whole script must equal this text, ignoring case; the answer is the application URL,
        ' wrapped as a one-element return value.
        If stringToEvaluate.ToLower().Equals("window.location.href") Then
            Dim valeurs(0) As String
            valeurs(0) = Me.ApplicationUrl
            Me.applicationContainer.SetReturnValue(sSetReturnValueXML(valeurs))
            Exit Sub
        End If

        If positionPastille > -1 Then
            ' Takes everything after the marker to the end of the script and removes every single
            ' quote, so "var urlPastille='x/p.swf'" gives x/p.swf, and a trailing ";" would stay
            ' in place.
            urlPastille = stringToEvaluate.Substring(positionPastille + "var urlPastille=".Length)
            urlPastille = urlPastille.Replace("'", "")
            If PrisaliaMainForm.isDebug Then
                My.Application.Log.WriteEntry("URL de la pastille transmise par le framework : " & urlPastille, TraceEventType.Information)
            End If
            Dim IsThereAnUrl As Boolean
            Try
                Dim wreq As WebRequest = WebRequest.Create(urlPastille)
                Dim proxy As IWebProxy
                ' When the request has a proxy, it is replaced by the system proxy carrying the
                ' default credentials of the current user.
                If Not wreq.Proxy Is Nothing Then
                    proxy = WebRequest.GetSystemWebProxy()
                    proxy.Credentials = CredentialCache.DefaultCredentials
                    wreq.Proxy = proxy
                End If
                ' The probe uses the platform's default time limit of 100 seconds, so this call
                ' returns when the server answers, the connection fails or the time runs out.
                wreq.Timeout = 100000
                ' GetResponse raises a WebException for HTTP error statuses, and a non-HTTP
                ' response fails the conversion to HttpWebResponse; in both cases the Catch sets
                ' the flag to False and the fallback URL is built.
                Dim wres As HttpWebResponse = wreq.GetResponse()
                IsThereAnUrl = (wres.StatusCode <> HttpStatusCode.NotFound) And (wres.StatusCode <> HttpStatusCode.Forbidden)
                wres.Close()
            Catch ex As Exception
                IsThereAnUrl = False
            End Try
            If Not IsThereAnUrl Then
                urlPastille = ""
                ' The fallback is the application URL without its last segment, plus the fixed
                ' path, minus the listed folders. Example: h/TorririaOffice/app.swf becomes
                ' h/TorririaFlexConnect/TorririaFlexConnect.swf. Without .swf in the URL, the
                ' result starts with "/".
                If ApplicationUrl.ToLower.IndexOf(".swf") > -1 Then
                    Dim tabUrlComposee() As String = ApplicationUrl.Split("/")
                    For cpt As Integer = 0 To tabUrlComposee.Length - 2
                        If Not urlPastille.Equals("") Then
                            urlPastille &= "/"
                        End If
                        urlPastille = urlPastille + tabUrlComposee(cpt)
                    Next
                End If
                If Not urlPastille.EndsWith("/") Then
                    urlPastille = urlPastille & "/"
                End If
                urlPastille = urlPastille & "TorririaFlexConnect/TorririaFlexConnect.swf"
                urlPastille = urlPastille.Replace("/TorririaAdmin", "")
                urlPastille = urlPastille.Replace("/TorririaOffice", "")
                urlPastille = urlPastille.Replace("/TorririaRequest", "")
                If PrisaliaMainForm.isDebug Then
                    My.Application.Log.WriteEntry("Cette URL ne répond pas", TraceEventType.Information)
                    My.Application.Log.WriteEntry("URL de la pastille construite à partir de l'URL de l'application : " & urlPastille, TraceEventType.Information)
                End If
            End If
            If PrisaliaMainForm.isDebug Then
                My.Application.Log.WriteEntry("Chargement de la pastille à partir de """ & urlPastille & """", TraceEventType.Information)
            End If
            ' Like every other companion key in this class, it is built as a type constant, the
            ' registry separator and a URL.
            ApplicationManager.AddFlexPlayerAuto(FavoriUtil.TYPE_FLEXCONNECT & FavoriUtil.SEP_REGISTRY & urlPastille)
            Exit Sub
        ElseIf stringToEvaluate.IndexOf("windowTorriria", StringComparison.CurrentCultureIgnoreCase) > -1 And positionWindow > -1 Then
            ' The ends are trimmed once each, in order. For example, "w=window.open('a/b.html');"
            ' gives a/b.html') then strips ";", ")" and "'" to leave a/b.html.
            Dim url As String = stringToEvaluate.Substring(positionWindow + "window.open('".Length).Trim
            If url.StartsWith("'") Then
                url = url.Substring(1)
            End If
            If url.StartsWith("""") Then
                url = url.Substring(1)
            End If
            If url.EndsWith(";") Then
                url = url.Substring(0, url.Length - 1)
            End If
            If url.EndsWith(")") Then
                url = url.Substring(0, url.Length - 1)
            End If
            If url.EndsWith("'") Then
                url = url.Substring(0, url.Length - 1)
            End If
            If url.EndsWith("""") Then
                url = url.Substring(0, url.Length - 1)
            End If
            Dim appExisting As Boolean
            OuvrirApplication(ApplicationName, FavoriUtil.TYPE_OXALIS & FavoriUtil.SEP_REGISTRY & url, True, appExisting)
            Exit Sub
        ElseIf stringToEvaluate.IndexOf("'FrameEditeurText'", StringComparison.CurrentCultureIgnoreCase) > -1 And positionEditeurHTML > -1 Then
            ' The text is cut at the first ";" and one quote is stripped from each end, so
            ' "ifr.src='e/ed.html';ifr.id='FrameEditeurText'" gives e/ed.html.
            Dim url As String = stringToEvaluate.Substring(positionEditeurHTML + "ifr.src=".Length).Trim
            If url.StartsWith("'") Then
                url = url.Substring(1)
            End If
            If url.StartsWith("""") Then
                url = url.Substring(1)
            End If
            Dim pos As Integer = url.IndexOf(";")
            If pos > -1 Then
                url = url.Substring(0, pos)
            End If
            If url.EndsWith("'") Then
                url = url.Substring(0, url.Length - 1)
            End If
            If url.EndsWith("""") Then
                url = url.Substring(0, url.Length - 1)
            End If
            Dim appExisting As Boolean
            editeurHTML = OuvrirApplication(ApplicationName & "_EditeurHTML", FavoriUtil.TYPE_EDITEURHTML & FavoriUtil.SEP_REGISTRY & url, False, appExisting)
            ' This centres a 1000 by 532 window on the main form. Example: a form at (100, 50) of
            ' size 1600 by 900 gives (100+800-500, 50+450-266) = (400, 234).
            editeurHTML.DetachApplication(True, False, FormWindowState.Normal, New Point(PrisaliaMainForm.Left + PrisaliaMainForm.Width / 2 - 1000 / 2, PrisaliaMainForm.Top + PrisaliaMainForm.Height / 2 - 532 / 2), New Size(1000, 532), True)
            Exit Sub
        Else

            ' This match is case-sensitive, needs exactly one space before the quote, and 10 is
            ' the length of the marker; a match at index 0 falls through to the generic branch
            ' below.
            position = stringToEvaluate.IndexOf("ifr.src= '")
            If position > 0 Then
                Dim endUrl As Integer = stringToEvaluate.IndexOf("';", position + 10)
                Dim url As String = stringToEvaluate.Substring(position + 10, endUrl - position - 10)

                If Not url.Trim.Equals("") Then
                    ' This records the URL and the flag before opening so that the PLANIS eval can
                    ' reopen the same companion later.
                    If url.IndexOf("cadastre/geoxalis") > 0 Then
                        PrisaliaMainForm.urlOxalis = MyBase.ApplicationUrl
                        iframeGeoxalis = url
                        geoxalis = True
                        Dim appExisting As Boolean
                        OuvrirApplication(FavoriUtil.TYPE_GEOXALIS, FavoriUtil.TYPE_GEOXALIS & FavoriUtil.SEP_REGISTRY & url, False, appExisting)
                        Me.RequestFocus()
                        Exit Sub
                    Else
                        Dim debsig As Integer
                        ' The version query is dropped while ".swf" is kept: s/map.swf?version=3
                        ' is opened as s/map.swf. Unlike the other paths, the raw URL is passed
                        ' here with no type prefix.
                        debsig = url.IndexOf(".swf?version=")
                        If debsig > 0 Then
                            Dim appExisting As Boolean
                            OuvrirApplication("SIG", url.Substring(0, debsig + 4), False, appExisting)
                        Else
                            Dim appExisting As Boolean
                            OuvrirApplication("SIG", url, False, appExisting)
                        End If
                        Exit Sub
                    End If
                End If
            ElseIf stringToEvaluate.IndexOf("('PLANIS').style.visibility= 'visible'") > 0 Then
                If geoxalis Then
                    If Not ActiverApplication(FavoriUtil.TYPE_GEOXALIS) Then
                        Dim appExisting As Boolean
                        OuvrirApplication(FavoriUtil.TYPE_GEOXALIS, FavoriUtil.TYPE_GEOXALIS & FavoriUtil.SEP_REGISTRY & iframeGeoxalis, False, appExisting)
                    End If
                Else
                    ActiverApplication("SIG")
                End If
                Exit Sub
            Else
                ' This generic path opens the bare URL, with no type prefix, under the name given
                ' by ifr.id, or under the URL itself when ifr.id is absent.
                positionEditeurHTML = stringToEvaluate.IndexOf("ifr.src=", StringComparison.CurrentCultureIgnoreCase)
                positionEditeurHTMLIdentifier = stringToEvaluate.IndexOf("ifr.id=")
                If positionEditeurHTML > -1 Then
                    Dim url As String = stringToEvaluate.Substring(positionEditeurHTML + "ifr.src=".Length).Trim
                    If url.StartsWith("'") Then
                        url = url.Substring(1)
                    End If
                    If url.StartsWith("""") Then
                        url = url.Substring(1)
                    End If
                    Dim pos As Integer = url.IndexOf(";")
                    If pos > -1 Then
                        url = url.Substring(0, pos)
                    End If
                    If url.EndsWith("'") Then
                        url = url.Substring(0, url.Length - 1)
                    End If
                    If url.EndsWith("""") Then
                        url = url.Substring(0, url.Length - 1)
                    End If
                    ' The identifier gets the same quote and semicolon trimming as the URL:
                    ' "ifr.src='p/a.html';ifr.id='c1';" opens p/a.html under the name c1.
                    If positionEditeurHTMLIdentifier > -1 Then
                        Dim identifier As String = stringToEvaluate.Substring(positionEditeurHTMLIdentifier + "ifr.id=".Length).Trim
                        If identifier.StartsWith("'") Then
                            identifier = identifier.Substring(1)
                        End If
                        If identifier.StartsWith("""") Then
                            identifier = identifier.Substring(1)
                        End If
                        pos = identifier.IndexOf(";")
                        If pos > -1 Then
                            identifier = identifier.Substring(0, pos)
                        End If
                        If identifier.EndsWith("'") Then
                            identifier = identifier.Substring(0, identifier.Length - 1)
                        End If
                        If identifier.EndsWith("""") Then
                            identifier = identifier.Substring(0, identifier.Length - 1)
                        End If
                        Dim appExisting As Boolean
                        OuvrirApplication(identifier, url, False, appExisting)
                    Else
                        Dim appExisting As Boolean
                        OuvrirApplication(url, url, False, appExisting)
                    End If
                    Exit Sub
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Forwards all seven arguments, in order, to the companion registered under TYPE_GEOXALIS; the
    ''' message for the image call below is built the same way.
    ''' </summary>
    Private Sub DemanderRetourGetUserInfo(ByVal invokeArguments As System.Collections.Generic.List(Of String))
        Me.ApplicationManager.GetApplicationByName(FavoriUtil.TYPE_GEOXALIS).SendMessageToContainer("retourGetUserInfo", _
            invokeArguments(0), invokeArguments(1), invokeArguments(2), invokeArguments(3), invokeArguments(4), invokeArguments(5), invokeArguments(6))
    End Sub

    Private Sub DemanderGetImage(ByVal invokeArguments As System.Collections.Generic.List(Of String))
        Me.ApplicationManager.GetApplicationByName(FavoriUtil.TYPE_GEOXALIS).SendMessageToContainer("getImage", _
           invokeArguments(0), invokeArguments(1), invokeArguments(2), invokeArguments(3), invokeArguments(4), invokeArguments(5), invokeArguments(6))
    End Sub

    ''' <summary>
    ''' Nothing is sent unless ProcessEval has opened the editor; a Nothing JSON argument is sent as
    ''' an empty string.
    ''' </summary>
    Private Sub DemanderUpdateArticleBible(ByVal invokeArguments As System.Collections.Generic.List(Of String))
        If Not editeurHTML Is Nothing Then
            editeurHTML.SendMessageToContainer("upDateArticleBible", _
                IIf(invokeArguments(0) Is Nothing, "", invokeArguments(0)), invokeArguments(1))
        End If
    End Sub

    Private Sub DemanderUpdateAvisHTML(ByVal invokeArguments As System.Collections.Generic.List(Of String))
        If Not editeurHTML Is Nothing Then
            editeurHTML.SendMessageToContainer("updateAvisHtml", _
                invokeArguments(0))
        End If
    End Sub

    ''' <summary>
    ''' The companion is looked up on each call instead of being cached, so one that has closed
    ''' since is skipped by the Nothing check.
    ''' </summary>
    Private Sub wsDeconnecter()
        Dim op As IAbstractApplication = Me.ApplicationManager.GetApplicationByName(websocketNom)
        If Not op Is Nothing Then
            op.SendMessageToContainer("wsDeconnecter", Nothing)
        End If
    End Sub

    Private Sub wsConnecter(ByVal invokeArguments As System.Collections.Generic.List(Of String))
        Dim op As IAbstractApplication = Me.ApplicationManager.GetApplicationByName(websocketNom)
        If Not op Is Nothing Then
            op.SendMessageToContainer("wsConnecter", _
                invokeArguments(0), invokeArguments(1), invokeArguments(2) _
                )
        End If
    End Sub

    Private Sub wsEnvoyer(ByVal invokeArguments As System.Collections.Generic.List(Of String))
        Dim op As IAbstractApplication = Me.ApplicationManager.GetApplicationByName(websocketNom)
        If Not op Is Nothing Then
            op.SendMessageToContainer("wsEnvoyer", _
                invokeArguments(0) _
                )
        End If
    End Sub

    Private Sub OxalisApplication_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
    End Sub

    ''' <summary>
    ''' Converts a serialized array into one entry per property, numbered from id "0". Object values
    ''' become JSON-like text, scalar values have their type tags stripped, and null or undefined
    ''' values become Nothing. The result is written into tTmp by reference and also returned as a
    ''' copy.
    ''' </summary>
    Private Function XmlArray2tTableBible(ByRef sXML As String, _
                                      ByRef tTmp() As Object) As Object
        'Ajoute à tTmp les données se trouvant dans sXML
        On Error GoTo erreur

        ' The function exits with no return value, so the caller receives Nothing.
        If Vide(sXML) Then Exit Function

        Dim i As Integer = 0
        ' Ids must be consecutive from 0, because the loop stops at the first missing one; ids 0,
        ' 1 and 3 yield two entries.
        Dim s As String = "<property id=""" & i & """>"
        Dim pos As Integer = InStr(1, sXML, s)
        Do While pos > 0
            If TVide(tTmp) Then ReDim tTmp(0)
            pos = pos + Len(s)
            Dim propTemp As String
            ' Only the text up to the first "</object>" is converted, so nested objects are cut
            ' short. Example: <object><property id="c"><string>X</string></property></object>
            ' becomes {"c":"X"}.
            If Mid(sXML, pos).StartsWith("<object>") Then
                propTemp = Mid(sXML, pos)
                Dim posfinObject As Integer = InStr(1, propTemp, "</object>")
                propTemp = Mid(propTemp, 1, posfinObject + "</object>".Length - 1)
                propTemp = propTemp.Replace("<object>", "{")
                propTemp = propTemp.Replace("</object>", "}")
                propTemp = propTemp.Replace("<property id=", "")
                propTemp = propTemp.Replace("><string>", ":""")
                propTemp = propTemp.Replace("</string>", """")
                propTemp = propTemp.Replace("</property>", ",")
                propTemp = propTemp.Replace(",}", "}")
                tTmp(UBound(tTmp, 1)) = propTemp
                ReDim Preserve tTmp(UBound(tTmp, 1) + 1)
            Else
                ' A scalar value is the raw text up to the next "</property>", including its type
                ' tags, which the loop below removes.
                Dim poslength As Integer = (InStr(pos, sXML, "</property>"))
                poslength = poslength - pos
                tTmp(UBound(tTmp, 1)) = Mid(sXML, pos, poslength)
                ReDim Preserve tTmp(UBound(tTmp, 1) + 1)
            End If
            i = i + 1
            s = "<property id=""" & i & """>"
            pos = InStr(pos, sXML, s)
        Loop

        ' Each write leaves one empty slot at the end for the next value; this drops it, so a
        ' single value leaves a one-element array.
        If UBound(tTmp, 1) > 0 Then ReDim Preserve tTmp(UBound(tTmp, 1) - 1)

        ' Entity decoding runs after the object conversion, so an escaped "&lt;" inside a value
        ' can never be read as a tag.
        For i = 0 To UBound(tTmp, 1)
            tTmp(i) = Replace(tTmp(i), "<string>", "")
            tTmp(i) = Replace(tTmp(i), "</string>", "")
            tTmp(i) = Replace(tTmp(i), "<number>", "")
            tTmp(i) = Replace(tTmp(i), "</number>", "")
            tTmp(i) = Replace(tTmp(i), "&lt;", "<")
            tTmp(i) = Replace(tTmp(i), "&gt;", ">")
            If tTmp(i) = "<null/>" Then tTmp(i) = Nothing
            If tTmp(i) = "<undefined/>" Then tTmp(i) = Nothing
        Next
        ' tTmp has already been modified in place through ByRef; the copy is what the caller
        ' assigns.
        XmlArray2tTableBible = VB6.CopyArray(tTmp)

sortie:
        Exit Function

' This logs under the function's name and returns what has been assigned so far, which is Nothing
' for any failure before the copy, including UBound on an array that was never filled.
erreur:
        Call WriteLog("OxalisApplication.XmlArray2tTableBible", Err.Number, Err.Description)
        Resume sortie

    End Function

End Class
