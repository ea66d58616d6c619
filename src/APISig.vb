Imports NDde
Imports NDde.Client
Imports NDde.Server

''' <summary>
''' Module permettant de gérer le lancement / la connexion / la communication entre Appia et d'autres application
''' </summary>
Module APISig

#Region "Conbnection / communication entre Appia et l'application SERCLURBA"

    ''' <summary>
    ''' Compared against Val of the DDE/MODE setting: 2 selects the mapping program and 3 the
    ''' permits program.
    ''' </summary>
    Public Const INTERFACE_DDE_APPIA As Short = 2
    Public Const INTERFACE_DDE_SERCLURBA As Short = 3

    ''' <summary>
    ''' Separates the fields of one parcel argument, both in what SIG_ParcelleAjouter receives and
    ''' in what APPIA_ReceptionDDE strips.
    ''' </summary>
    Private Const SEP_PARAM = "#"

    Private WithEvents ddeClient As Client.DdeClient
    Private WithEvents ddeClient2 As Client.DdeClient
    Private WithEvents ddeServer As NDde.Server.DdeServer

    Public modeDdeSig As String

    Public colServeurDde As Collection

#Region "Variable sercl"
    Public serclSigIsConnected As Boolean
    Public serclSigConnect As String
    Public serclSigTopic As String
    Public serclSigGet As String
    Public serclSigSend As String
    Public serclSigIsServer As Boolean
    Public serclSigPath As String
#End Region

    ''' <summary>
    ''' Permet de se connecter a Serclsig via DDE
    ''' </summary>
    Public Function DDE_SERCLURBA_CONNECTER() As Boolean
        ' Any failure while connecting or starting the advise loop returns False instead of
        ' raising.
        On Error GoTo MsgErr

        ' Earlier clients are disconnected before the field is replaced, so a reconnect does not
        ' leave an older conversation open through this module.
        If Not ddeClient Is Nothing Then
            If ddeClient.IsConnected Then
                ddeClient.Disconnect()
            End If
        End If

        If Not ddeClient2 Is Nothing Then
            If ddeClient2.IsConnected Then
                ddeClient2.Disconnect()
            End If
        End If

        ddeClient = New DdeClient(serclSigConnect, serclSigTopic)
        ddeClient.Connect()
        ' Format 1 is CF_TEXT. A hot advise delivers the value with each change, and the call
        ' waits up to 60000 ms.
        ddeClient.StartAdvise(serclSigGet, 1, True, 60000)
        ' The handler is attached to the client created just above, so each reconnect wires it to
        ' the new instance.
        AddHandler ddeClient.Advise, AddressOf OnAdvise
        serclSigIsConnected = True

        DDE_SERCLURBA_CONNECTER = True

Exit_:
        Exit Function

MsgErr:
        DDE_SERCLURBA_CONNECTER = False
        Resume Exit_
    End Function

    ''' <summary>
    ''' procedure déclenché lors de "l'envoi" de serclsig, il recupère la valeur dans la réception de l'interface DDE
    ''' </summary>
    Private Sub OnAdvise(sender As Object, e As NDde.Client.DdeAdviseEventArgs)
        ' The last character of each advised value is dropped before it is stored. SERCL_Recevoir
        ' reads the result from DdeGet.
        mainApp.DdeGet.Text = e.Text.Substring(0, e.Text.Length - 1)
    End Sub

    Public Sub DDE_SERCLURBA_Initialisation()

        ' The default applies when SIG_CONNECT is blank or whitespace, and that default selects
        ' server mode below.
        GetParameter("DDE_SERCLURBA", "SIG_CONNECT", serclSigConnect, "Torriria Connect")
        GetParameter("DDE_SERCLURBA", "SIG_TOPIC", serclSigTopic)
        GetParameter("DDE_SERCLURBA", "SIG_GET", serclSigGet)
        GetParameter("DDE_SERCLURBA", "SIG_SEND", serclSigSend)
        GetParameter("DDE_SERCLURBA", "SIG_PATH", serclSigPath)

        ' Replace is case-sensitive, so only the exact lowercase spelling is rewritten.
        serclSigPath = serclSigPath.Replace("planprov.exe", "PlanProV.exe")

        ' The name is compared without case. In this mode the tool registers its own DDE server
        ' and waits for the permits program. Otherwise it connects as a client to the named
        ' service.
        If LCase(serclSigConnect) = "torriria connect" Then
            ' The server is registered once, and running the initialisation again reuses it.
            If ddeServer Is Nothing Then
                ddeServer = New ServeurNdde(serclSigConnect)
                ddeServer.Register()
            End If
            serclSigIsServer = False
            serclSigIsConnected = False
        Else
            ' serclSigIsServer True means the permits program is the server and this tool is the
            ' client.
            serclSigIsServer = True
            serclSigIsConnected = DDE_SERCLURBA_CONNECTER()
        End If

    End Sub


    ''' <summary>
    ''' Procedure qui créer un objet de référence cadastral 3D et utilise la methode pour Appia pour l'affichage
    ''' </summary>
    ''' <param name="parcelle">parcelle = Section + Numero de la parcelle</param>
    ''' <returns>bouleen si ok ou non </returns>
    Public Function APPIA_ParcelleUniqueCadrer(ByVal parcelle As String) As Boolean
        Dim ref3D As String

        On Error GoTo MsgErr

        ' An empty parcel sends nothing and returns False.
        If Vide(parcelle) = False Then
            ref3D = CreerReferenceCadastraleAutonome(colServeurDde("NEW"), colServeurDde("DDCV3"), parcelle)
            APPIA_ParcelleUniqueCadrer = colServeurDde("NEW").Executer("SIG_ParcelleUniqueCadrer(" & Trim(ref3D) & ")", False, True)
        End If

Exit_:
        Exit Function

MsgErr:
        WriteLog("APISig.APPIA_ParcelleUniqueCadrer", Err.Number, Err.Description)
        APPIA_ParcelleUniqueCadrer = False
        Resume Exit_
    End Function

    ''' <summary>
    ''' Récupère le text de l'objet "ddeSend" de la  forme principal de l'application Prisalia 
    ''' pour l'envoyer en string à l'interface DDE de SERCLSIG
    ''' </summary>
    ''' <returns>bouleen $ok si aucune erreur</returns>
    Public Function SERCL_Envoyer(ByVal elements As String) As Boolean
        Dim ok As Boolean

        On Error GoTo MsgErr
        If serclSigIsConnected Then
            ok = True
        Else
            ' The permits program is started only when no connection exists yet.
            If API_Process.API_LancerApplication(serclSigPath, "") Then
                If serclSigIsServer Then
                    ok = DDE_SERCLURBA_CONNECTER()
                Else
                    'Attend la connexion
                    mainApp.TPause.Interval = 6000
                    mainApp.TPause.Enabled = True

                    ' DoEvents lets DDE messages and timer ticks run while waiting. The loop ends
                    ' only once TPause is disabled, and it disables TPause itself as soon as the
                    ' connection flag turns True.
                    Do While mainApp.TPause.Enabled
                        Application.DoEvents()

                        If serclSigIsConnected Then mainApp.TPause.Enabled = False
                    Loop

                    ok = serclSigIsConnected
                End If
            End If
        End If
        ' An empty text sends nothing and returns False in both branches. The text is poked when this
        ' program is the client (serclSigIsServer), and advised when it is the server.
        If ok And serclSigIsServer Then
            If Not Vide(elements) Then
                ' Sends the text to the SIG_SEND item with a 6000 ms timeout.
                ddeClient.Poke(serclSigSend, elements, 6000)

                SERCL_Envoyer = True
            End If
        Else
            If Not Vide(elements) Then
                ' Clearing first makes the next assignment a real change even when the same text
                ' is sent twice.
                mainApp.DdeSend.Text = ""
                mainApp.DdeSend.Text = elements
                ' Notifies clients advising on the SIG_TOPIC topic and SIG_SEND item that the
                ' value changed.
                ddeServer.Advise(serclSigTopic, serclSigSend)
                SERCL_Envoyer = True
            End If
        End If

Exit_:
        Exit Function

MsgErr:
        WriteLog("APISig.SERCL_Envoyer", Err.Number, Err.Description)
        SERCL_Envoyer = False
        Resume Exit_
    End Function

    ''' <summary>
    ''' Fonction permettant de recupérer la valeur depuis SERCLSIG
    ''' </summary>
    Public Function SERCL_Recevoir() As String
        Dim ok As Boolean

        On Error GoTo MsgErr
        If serclSigIsConnected Then
            ok = True
        Else
            If API_Process.API_LancerApplication(serclSigPath, "") Then
                If serclSigIsServer Then
                    ok = DDE_SERCLURBA_CONNECTER()
                Else
                    'Attend la connexion
                    mainApp.TPause.Interval = 10000
                    mainApp.TPause.Enabled = True

                    Do While mainApp.TPause.Enabled
                        Application.DoEvents()

                        If serclSigIsConnected Then mainApp.TPause.Enabled = False
                    Loop

                    ok = serclSigIsConnected
                End If
            End If
        End If
        ' The last value stored by OnAdvise is returned whether or not the connection succeeded.
        ' Nothing is requested from the permits program here.
        If ok Then
            Return mainApp.DdeGet.Text
        Else
            Return mainApp.DdeGet.Text
        End If

Exit_:
        Exit Function
MsgErr:
        WriteLog("APISig.SERCL_Recevoir", Err.Number, Err.Description)
        SERCL_Recevoir = ""
        Resume Exit_
    End Function

#Region "Envoi d'information à Appia via DDE"

    ''' <summary>
    ''' Demande l'affichage du dossier spécifié et son implantation
    ''' </summary>
    ''' <param name="dossier">code du dossier</param>
    ''' <returns>True si ok, False sinon</returns>
    Public Function APPIA_NomDossierCadrer(ByVal dossier As String) As Boolean
        On Error GoTo MsgErr

        If Vide(dossier) = False Then
            ' The file code is inserted as given, without quoting.
            APPIA_NomDossierCadrer = colServeurDde("NEW").Executer("SIG_NomDossierCadrer(" & dossier & ")", False, True)
        End If

Exit_:
        Exit Function
MsgErr:
        WriteLog("APISig.APPIA_NomDossierCadrer", Err.Number, Err.Description)
        APPIA_NomDossierCadrer = False
        Resume Exit_
    End Function

    ''' <summary>
    ''' Demande le cadrage via les coordonnées de l'emplacement du dossier
    ''' </summary>
    ''' <param name="x">Coordonné de l'axe X</param>
    ''' <param name="y">Coordonné de l'axe Y</param>
    ''' <returns>True si ok, False sinon</returns>
    Public Function APPIA_CoordonneesCadrer(ByVal x As String, ByVal y As String) As Boolean
        On Error GoTo MsgErr

        ' Both coordinates are required. They are passed through as text, so their format is
        ' whatever the caller supplies.
        If Vide(x) = False And Vide(y) = False Then
            APPIA_CoordonneesCadrer = colServeurDde("NEW").Executer("SIG_CoordonneesCadrer(" & x & "," & y & ")", False, True)
        End If

Exit_:
        Exit Function
MsgErr:
        WriteLog("APISig.APPIA_CoordonneesCadrer", Err.Number, Err.Description)
        APPIA_CoordonneesCadrer = False
        Resume Exit_
    End Function

    ''' <summary>
    ''' Demande le cadrage via le dossier the le code du consultant
    ''' </summary>
    ''' <param name="dossier">code du dossier</param>
    ''' <param name="lstParcelle">liste de la 3D REF de Cite's</param>
    ''' <returns>True si ok, False sinon</returns>
    Public Function APPIA_ImplanterDossier(ByVal dossier As String, ByVal lstParcelle As String) As Boolean
        Dim id As Integer
        Dim lstSection As String = Nothing
        Dim val As String
        Dim tabParcelle() As String

        On Error GoTo MsgErr

        If Vide(dossier) = False And Vide(lstParcelle) = False Then
            ' For example, file D with "A;B" sends "DDE_ImplenterDossier(D,refA;refB)", where each
            ' ref comes from CreerReferenceCadastraleAutonome. A trailing ";" yields an empty last
            ' item that is still converted.
            tabParcelle = Split(lstParcelle, ";")
            For id = 0 To UBound(tabParcelle)
                val = CreerReferenceCadastraleAutonome(colServeurDde("NEW"), colServeurDde("DDCV3"), tabParcelle(id))

                ' The separator is added only after a non-empty result, so an empty reference at
                ' the start leaves no leading ";".
                If Vide(lstSection) = False Then
                    lstSection = lstSection & ";"
                End If
                lstSection = lstSection & val
            Next id
            APPIA_ImplanterDossier = colServeurDde("NEW").Executer("DDE_ImplenterDossier(" & dossier & "," & lstSection & ")", False, True)
        Else
            APPIA_ImplanterDossier = False
        End If

Exit_:
        Exit Function
MsgErr:
        WriteLog("APISig.APPIA_ImplanterDossier", Err.Number, Err.Description)
        APPIA_ImplanterDossier = False
        Resume Exit_

    End Function

    ''' <summary>
    ''' Demande le cadrage sur une liste de parcelle
    ''' </summary>
    ''' <param name="lstParcelle">liste de ref de parcelle</param>
    ''' <returns>True si ok, False sinon</returns>
    Public Function APPIA_ParcelleMultipleCadrer(ByVal lstParcelle As String) As Boolean
        Dim ret As Boolean
        Dim id As Integer
        Dim ret3D As String
        Dim tabParcelle() As String

        On Error GoTo MsgErr

        If Vide(lstParcelle) = False Then
            ' Order matters: the list is reset, filled parcel by parcel, then framed. Only a
            ' failed reset skips the rest.
            ret = colServeurDde("NEW").Executer("SIG_ParcelleInitialiser", True, False)
            If ret Then
                tabParcelle = Split(lstParcelle, ";")
                For id = 0 To UBound(tabParcelle)
                    ret3D = CreerReferenceCadastraleAutonome(colServeurDde("NEW"), colServeurDde("DDCV3"), tabParcelle(id))
                    ' Prefixes the reference with characters 1-2 and 4-6 of the raw entry, then
                    ' "#". For example, "ABCDEFG" gives "ABDEF#" followed by the reference.
                    ' Shorter entries give a shorter prefix without error.
                    ret3D = Left(tabParcelle(id), 2) + Mid(tabParcelle(id), 4, 3) & SEP_PARAM & ret3D
                    ret = colServeurDde("NEW").Executer("SIG_ParcelleAjouter(" & Trim(ret3D) & ")", True, False)
                Next id
                ' The results of the additions are discarded, and the function returns what the
                ' framing step returns.
                ret = colServeurDde("NEW").Executer("SIG_ParcelleCadrer", False, True)
            End If
            APPIA_ParcelleMultipleCadrer = ret
        Else
            APPIA_ParcelleMultipleCadrer = False
        End If

Exit_:
        Exit Function
MsgErr:
        WriteLog("APISig.APPIA_ParcelleMultipleCadrer", Err.Number, Err.Description)
        APPIA_ParcelleMultipleCadrer = False
        Resume Exit_
    End Function
#End Region

#Region "SIG APPIA DDE"

    ''' <summary>
    ''' Initialisation de la connexion DDE
    ''' </summary>
    ''' <param name="Frm">Formulaire appelant</param>
    ''' <param name="ctl">Objet texte pour le DDE</param>
    Public Sub DDE_APPIA_Initialisation(ByRef Frm As System.Windows.Forms.Form, ByRef ctl As Object)
        ' ctl is late-bound, so Load and Count are resolved at run time.
        colServeurDde = LectureFichierIni(ctl)

        ' Loads a new element at index Count, one past the last. With 3 elements it becomes
        ' ctl(3), which ctl(ctl.Count - 1) then selects.
        ctl.Load(ctl.Count)

        ' DDCV3 is the same key the parcel functions look up in colServeurDde.
        AjouterServeurDDE("DDCV3", "Droits de Cités", "", "", ctl(ctl.Count - 1), 0, "XX", "X", "XXX", "", "   ", "", "BB", "", "XXXX")
    End Sub

    ' Gestion des reception de requete via le DDE d'Appia

    'Liste des dossiers par parcelle
    Public CLI_Reception As String

    Private Const CLI_SEP_RECEPTION As String = ";"

    ''' <summary>
    ''' Initialisation de la liste
    ''' </summary>
    Public Sub APPIA_ListeDossierParParcelleInitialiser()
        On Error GoTo MsgErr

        CLI_Reception = ""

Exit_:
        Exit Sub
MsgErr:
        WriteLog("APISig.APPIA_ListeDossierParParcelleInitialiser", Err.Number, Err.Description)
        Resume Exit_
    End Sub

    ''' <summary>
    '''  ajout d'un élément
    ''' </summary>
    Public Sub APPIA_ListeDossierParParcelleAjouter(ByVal refcad As String)
        On Error GoTo MsgErr

        ' The separator goes only between items, so adding "a" then "b" gives "a;b".
        If Vide(CLI_Reception) = False Then CLI_Reception = CLI_Reception & CLI_SEP_RECEPTION

        CLI_Reception = CLI_Reception & refcad

Exit_:
        Exit Sub
MsgErr:
        WriteLog("APISig.APPIA_ListeDossierParParcelleAjouter", Err.Number, Err.Description)
        Resume Exit_
    End Sub


    ''' <summary>
    ''' Affichage de la liste
    ''' </summary>
    Public Sub APPIA_ListeDossierParParcelleSelectionner()
        On Error GoTo MsgErr

        CLI_Reception = CLI_Reception
Exit_:
        Exit Sub
MsgErr:
        WriteLog("APISig.APPIA_ListeDossierParParcelleSelectionner", Err.Number, Err.Description)
        Resume Exit_
    End Sub

    'Dispatch la réception DDE
    Public Sub APPIA_ReceptionDDE(ByVal cmd As String)
        Dim val As String

        Dim command As String

        On Error GoTo MsgErr

        ' The name is upper-cased, so command names match without regard to case. Unknown commands
        ' are ignored.
        command = UCase(DDE.DecomposerLigneReceptionDDE(cmd, "(", "("))

        'DDC_ListeDossierParParcelleInitialiser
        If command = UCase("DDC_ListeDossierParParcelleInitialiser") Then
            APPIA_ListeDossierParParcelleInitialiser()
            DDC_ListeDossierParParcelleInitialiser()
        ElseIf command = UCase("DDC_ListeDossierParParcelleAjouter") Then
            ' Read after the command name, taking the argument up to the closing ")".
            val = DDE.DecomposerLigneReceptionDDE("", ")", ")")
            ' Only the field after the first "#" is kept: "X#Y" gives "Y", and "X#Y#Z" also gives
            ' "Y".
            If InStr(1, val, SEP_PARAM) > 0 Then val = Split(val, SEP_PARAM)(1)
            APPIA_ListeDossierParParcelleAjouter(val)
            DDC_ListeDossierParParcelleAjouter(val)
        ElseIf command = UCase("DDC_ListeDossierParParcelleSelectionner") Then
            APPIA_ListeDossierParParcelleSelectionner()
            DDC_ListeDossierParParcelleSelectionner()
        End If
Exit_:
        Exit Sub
MsgErr:
        WriteLog("APISig.APPIA_ReceptionDDE", Err.Number, Err.Description)
        Resume Exit_
    End Sub

#End Region

#End Region

End Module
