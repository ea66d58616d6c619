Option Strict Off
Option Explicit On

Imports AxShockwaveFlashObjects
Imports NDde
Imports NDde.Server
Imports VB = Microsoft.VisualBasic

''' <summary>
''' Relays commands from the permit software to the map viewers and to the Flash interface. Viewer
''' links are looked up in ColDDEServeur by string key ("VISDGI", "NEW", "DDCV3"). A missing key
''' makes the Collection throw, and routines without an error handler pass that exception to their
''' caller.
''' </summary>
Module DDE_DDC


    ' ---------------------------------------------------------------------------
    ' 20_DDE/DDE_DDC.bas
    ' Module qui traite toutes les communications DDE produites par DDC et les
    '   autres logiciels si nécessaire
    ' ---------------------------------------------------------------------------

    Public ColDDEServeur As Collection              ' Serveurs DDE
    Private strCommuneCourante As String                ' Commune courante de selection
    ''' <summary>
    ''' Set to DDE_MaxParc by DDE_Initialisation, and 0 before it runs.
    ''' </summary>
    Private DDE_NbParc As Integer



    ' --------- Variables pour la manipulation par DDE dans le tableau des parcelles sélectionnés

    Public DDE_MaxParc As Integer                   ' Nb max de parcelles gérés dans la collection ColParc
    ''' <summary>
    ''' Sized by DDE_Initialisation and Nothing until then, so indexing it earlier throws.
    ''' </summary>
    Private DDE_TabSelection() As String
    Private DDE_TypeADS As String
    Private DDE_Result() As String


    ' ----------------------------------------------------------------- VB6 ----
    ' DDE_Initialisation
    ' Procéde d'initialisation des communications DDE
    ' -------------------------------------------------------------------------

    Private WithEvents ddeServer As NDde.Server.DdeServer

    ''' <summary>
    ''' Must run before the other routines here, because it fills ColDDEServeur and sizes the
    ''' selection arrays. Calling it again replaces the collection and the arrays but keeps the DDE
    ''' server already registered.
    ''' </summary>
    Public Sub DDE_Initialisation(ByRef Frm As Form, ByRef ctl As Object)


        ' Chargement des serveurs DDE depuis la fiche d'initialisation
        ColDDEServeur = DDE_LectureFichierIni(G_FicDDE, ctl)

        ' ---- Parametrage DDE XYZ->DDCv3 ------------------------------------------------------
        ' Ajout des 3 serveurs XYZ automatique, XYZ client & XYZ serveur
        Call DDE_AjouterServeurDDE("DDCV3", "Droits de Cités", "", "", Nothing, 0, "XX", "X", "XXX", "", "   ", "", "BB", "", "XXXX")


        ' ---- Parametrage DDE XYZ->DDCv2 ------------------------------------------------------
        ' Ajout du serveurs XYZ automatique XYZ client & XYZ serveur
        Call DDE_AjouterServeurDDE("DDCV2", "Droits de Cités", "", "", Nothing, 0, "XX", CLI_SepDptCom, "XXX", "#", CLI_Prefix, CLI_SepPrefSec, CLI_Section, CLI_SepSecNum, CLI_Numero)

        ' ------------ Variables pour l'isolation des dossiers -------

        ' Définition de variables pour la manipulation du tableau des parc.
        DDE_MaxParc = 1000 'MAxP
        ' ReDim takes an upper bound, so 1000 gives the arrays below 1001 entries, indices 0 to
        ' 1000.
        DDE_NbParc = DDE_MaxParc
        ReDim DDE_TabSelection(DDE_MaxParc)
        ReDim DDE_Result(DDE_MaxParc)

        ' The guard keeps a single server registered under the DDCV3 service name when
        ' initialisation runs more than once.
        If ddeServer Is Nothing Then
            ddeServer = New ServeurNdde("DDCV3")
            ddeServer.Register()
        End If
    End Sub


    ' ---------------------------------------------------------- VB6 ----
    ' DDC_ExecRequete
    ' Envoie une requete d'interrogationt et lit le resultat
    ' -------------------------------------------------------------------

    Public Function DDC_ExecRequete(ByRef REQUETE As String) As Integer

    End Function

    ' ---------------------------------------------------------- VB6 ----
    ' DDC_ListeDossierParRequeteAjouter
    ' Ajoute à la liste des dossiers les résultats d'une requête SQL spécifique
    ' -------------------------------------------------------------------

    Public Sub DDC_ListeDossierParRequeteAjouter(ByRef REQUETE As String)

    End Sub

    ' ---------------------------------------------------------- VB6 ----
    ' DDC_ListeDossierParNomAjouter
    ' Ajoute les dossiers correspondant au nom passé en paramètre
    ' -------------------------------------------------------------------

    Public Sub DDC_ListeDossierParNomAjouter(ByRef strNom As String)
        ' Every Flash relay below follows this pattern. The named function is invoked in the movie
        ' with the given arguments, and its XML result is forwarded unchanged to the DDC movie. Any
        ' error is reported through Erreur under this routine's name and does not reach the
        ' caller.
        On Error GoTo L0

        Dim ResultatRequete As String

        ResultatRequete = sInvokeFlashXML("DDC_ListeDossierParNomAjouter", New String() {strNom})

        Call DDC_EnvoyerChaineVersFlex(ResultatRequete)

        ' Exit Sub stops the success path from falling into the handler.
        Exit Sub
L0:

        Erreur("DDC_ListeDossierParNomAjouter", Err.Number, Err.Description)
    End Sub

    ' ---------------------------------------------------------- VB6 ----
    ' ChargerFormModalise
    ' Charge la fiche passée en argument en modal ou non-modale pour la 
    '   tenir au dessus
    ' -------------------------------------------------------------------

    Public Sub ChargerFormModalise(ByRef Frm As Form, ByRef Modalise As Boolean)
        ' A failure in Hide, Show or ShowDialog is ignored, and the caller gets no signal of it.
        On Error Resume Next

        If Modalise = True Then
            ' Hiding first is needed because WinForms' ShowDialog throws on a form that is already
            ' visible. ShowDialog then blocks until the form closes.
            Frm.Hide()
            Frm.ShowDialog()
        Else
            Frm.Hide()
            Frm.Show()
        End If
    End Sub

    ' ---------------------------------------------------------- VB6 ----
    ' DDC_DossierParDemandeurRechercher
    ' Recupération des dossiers associé au nom du demandeurs 
    ' -------------------------------------------------------------------

    Public Sub DDC_DossierParDemandeurRechercher(ByRef strCodeCommune As String, ByRef NomDemandeur As String)


    End Sub
    ' ---------------------------------------------------------- VB6 ----
    ' DDC_DossierParVoieRechercher
    ' Recupération des dossiers associé au code commune et au libéllé de voie 
    ' -------------------------------------------------------------------

    ' EDI183
    Public Sub DDC_DossierParVoieRechercher(ByRef strCodeCommune As String, ByRef LibelleVoie As String)


    End Sub

    ' ---------------------------------------------------------- VB6 ----
    ' DDC_DossierParParcelleRechercher
    ' Récupére les dossiers associés à une parcelle unique
    ' -------------------------------------------------------------------

    Public Sub DDC_DossierParParcelleRechercher(ByRef sRefCad As String)
        On Error GoTo L0
        Dim ResultatRequete As String
        ' The Flash function called here is DDC_ParcelleSelectionRapide, not one named after this
        ' routine.
        ResultatRequete = sInvokeFlashXML("DDC_ParcelleSelectionRapide", New String() {sRefCad})
        Call DDC_EnvoyerChaineVersFlex(ResultatRequete)


        Exit Sub
L0:
        Erreur("DDC_DossierParParcelleRechercher", Err.Number, Err.Description)
    End Sub


    ' ---------------------------------------------------------- VB6 ----
    ' DDC_DossierSelectionRapide
    ' Demande les informations concernant un dossier 
    ' -------------------------------------------------------------------
    Public Sub DDC_DossierSelectionRapide(ByRef Id_dossier As String)
        On Error GoTo L0
        Dim ResultatRequete As String
        ResultatRequete = sInvokeFlashXML("DDC_DossierSelectionRapide", New String() {Id_dossier})
        Call DDC_EnvoyerChaineVersFlex(ResultatRequete)

        Exit Sub
L0:
        Erreur("DDC_DossierSelectionRapide", Err.Number, Err.Description)
    End Sub


    ' ---------------------------------------------------------- VB6 ----
    ' DDC_ListeDossierParParcelleInitialiser
    ' Initialise la collection des dossiers correspondant à une liste de parcelles
    ' -------------------------------------------------------------------

    Public Sub DDC_ListeDossierParParcelleInitialiser()
        On Error GoTo L0
        Dim ResultatRequete As String
        ResultatRequete = sInvokeFlashXML("DDC_ListeDossierParParcelleInitialiser", New String() {})
        Call DDC_EnvoyerChaineVersFlex(ResultatRequete)

        Exit Sub
L0:
        Erreur("DDC_ListeDossierParParcelleInitialiser", Err.Number, Err.Description)

    End Sub


    ' ---------------------------------------------------------- VB6 ----
    ' DDC_ListeDossierParParcelleAjouter
    ' Ajoute à la Liste de Dossiers ceux concernant une parcelle
    ' -------------------------------------------------------------------

    Public Sub DDC_ListeDossierParParcelleAjouter(ByRef sRefCad As String)
        On Error GoTo L0
        Dim ResultatRequete As String
        ResultatRequete = sInvokeFlashXML("DDC_ListeDossierParParcelleAjouter", New String() {sRefCad})
        Call DDC_EnvoyerChaineVersFlex(ResultatRequete)
        Exit Sub
L0:
        Erreur("DDC_ListeDossierParParcelleAjouter", Err.Number, Err.Description)
    End Sub

    ' ---------------------------------------------------------- VB6 ----
    ' DDC_ListeDossierParParcelleAjouter_Old
    ' Ajoute à la Liste de Dossiers ceux concernant une parcelle
    ' -------------------------------------------------------------------

    Public Sub DDC_ListeDossierParParcelleAjouter_Old(ByRef sRefCad As String)
        On Error GoTo L0

        Dim ResultatRequete As String
        Dim Id_Parcelle As String

        ' DDC_ListeDossierParParcelleAjouter passes sRefCad unchanged, whereas this routine first
        ' converts it with Sig_ConstituerIdParcelleDDC.
        Id_Parcelle = Sig_ConstituerIdParcelleDDC(sRefCad)

        ResultatRequete = sInvokeFlashXML("DDC_ListeDossierParParcelleAjouter", New String() {Id_Parcelle})

        Call DDC_EnvoyerChaineVersFlex(ResultatRequete)

        Exit Sub
L0:
        Erreur("DDC_ListeDossierParParcelleAjouter_Old", Err.Number, Err.Description)

    End Sub

    ' ---------------------------------------------------------- VB6 ----
    ' DDC_ListeDossierParParcelleSelectionner
    ' Sélectionne un dossier de la liste
    ' -------------------------------------------------------------------

    Public Sub DDC_ListeDossierParParcelleSelectionner()
        On Error GoTo L0
        Dim ResultatRequete As String
        ResultatRequete = sInvokeFlashXML("DDC_ListeDossierParParcelleSelectionner", New String() {})
        Call DDC_EnvoyerChaineVersFlex(ResultatRequete)
        Exit Sub
L0:
        Erreur("DDC_ListeDossierParParcelleSelectionner", Err.Number, Err.Description)
    End Sub

    ' ---------------------------------------------------------- VB6 ----
    ' DDC_ListeDossierParCritereAjouter
    ' Ajout à la liste de dossier ceux correspondant à un critère de recherche
    ' Le résultat est directement obtenu depuis la base de données
    ' -------------------------------------------------------------------

    Public Sub DDC_ListeDossierParCritereAjouter(ByRef Commune As String, ByRef NomDoss As String, ByRef refcad As String, ByRef Demandeur As String, ByRef Adresse As String)

    End Sub

    ' ---------------------------------------------------------- VB6 ----
    ' VisDGI_ParcelleMultipleCadrer
    ' Cadre la carto sur un ensemble de parcelles
    ' -------------------------------------------------------------------

    Public Sub VisDGI_ParcelleMultipleCadrer(ByRef tParam() As Object)
        Dim iParc As Integer
        Dim sParcelle As String
        Dim sParcelleSig As String


        ' Acts only when exactly one parameter is passed; any other count does nothing and raises
        ' no error. tParam(0) is a ';'-separated list of parcel references.
        If UBound(tParam) = 0 Then
            ' Cadrer sur les parcelles correspondants aux dossiers
            ' ---------------------------------------------------
            ' On sélectionne l'option de cadr
            If ColDDEServeur("VISDGI").DDESRV_Executer("VisDGI_ParcelleInitialiser", True) Then

                ' The loop bound is computed once. An empty list still gives one pass with an
                ' empty entry, because Split returns a single empty string for empty input.
                For iParc = 0 To Split(tParam(0), ";").Length - 1
                    sParcelleSig = sRefCadEDI2CodeInsee(Split(tParam(0), ";")(iParc))
                    sParcelle = DDE_CreerReferenceCadastraleAutonome(ColDDEServeur("VISDGI"), ColDDEServeur("DDCV3"), Split(tParam(0), ";")(iParc))
                    ' Each parcel is sent as "<sParcelleSig>#<converted reference>". The first
                    ' refused add ends the loop, but the framing request below still runs on the
                    ' parcels already added.
                    If ColDDEServeur("VISDGI").DDESRV_Executer("VisDGI_ParcelleAjouter(" & sParcelleSig & "#" & Trim(sParcelle) & ")", True) = False Then
                        Exit For
                    End If
                Next


                ' Et on cadre sur les parcelles
                ColDDEServeur("VISDGI").DDESRV_Executer("VisDGI_ParcelleRechercher", False, True)

            End If
        End If

    End Sub


    ' ---------------------------------------------------------- VB6 ----
    ' VisDGI_ParcelleMultipleCadrerBDI
    ' Cadre la carto sur un ensemble de parcelles
    ' -------------------------------------------------------------------

    Public Sub VisDGI_ParcelleMultipleCadrerBDI(ByRef REF As String, ByRef insee As String)
        Dim sParcelle As String


        ' An empty REF sends nothing to the viewer.
        If REF <> "" Then

            ' Cadrer sur les parcelles correspondants aux dossiers
            ' ---------------------------------------------------
            ' On sélectionne l'option de cadr
            If ColDDEServeur("VISDGI").DDESRV_Executer("VisDGI_ParcelleInitialiser", True, False) Then

                ' insee and REF are joined before conversion, while the add command below carries
                ' insee separately, as "insee#reference".
                sParcelle = DDE_CreerReferenceCadastraleAutonome(ColDDEServeur("VISDGI"), ColDDEServeur("DDCV3"), insee & REF)

                ' Framing is requested only when the add succeeds.
                If ColDDEServeur("VISDGI").DDESRV_Executer("VisDGI_ParcelleAjouter(" & insee & "#" & sParcelle & ")", True, False) Then


                    ' Et on cadre sur les parcelles
                    ColDDEServeur("VISDGI").DDESRV_Executer("VisDGI_ParcelleRechercher", False, True)

                End If
            End If
        End If

    End Sub


    ' ---------------------------------------------------------- VB6 ----
    ' DDC_CadrerParcelleSIG (routine appelée par l'utilisateur pour obtenir le
    '     cadrage de la parcelle d'indice Index dans la carto
    ' ---------------------------------------------------------------------

    Public Sub DDC_CadrerParcelleSIG(ByRef Index As Integer)


    End Sub

    ' ---------------------------------------------------------- VB6 ----
    ' SIG_NomDossierCadrer
    ' Cadre la carto sur un dossier
    ' -------------------------------------------------------------------

    Public Sub SIG_NomDossierCadrer(ByRef tParam() As Object)

        ' Only a single parameter is forwarded, as-is. Other counts do nothing.
        If UBound(tParam) = 0 Then
            ' Cadrer sur les parcelles correspondants au dossier
            ' --------------------------------------------------

            ' Et on cadre sur les parcelles
            ColDDEServeur("NEW").DDESRV_Executer("SIG_NomDossierCadrer(" & tParam(0) & ")", False, True)

        End If

    End Sub

    ' ---------------------------------------------------------- VB6 ----
    ' SIG_ImplanterDossier
    ' Implente sous une seule reference pour l'integration carto
    ' -------------------------------------------------------------------

    Public Sub SIG_ImplanterDossier(ByRef tParam() As Object)
        Dim tPartieRef() As String
        Dim sRefCad As String
        Dim i As Integer

        ' Needs at least nine parameters. tParam(8) holds the ';'-separated references, and
        ' tParam(0) is not used. There is no handler here, so a shorter array throws to the
        ' caller.
        tPartieRef = Split(tParam(8), ";")

        For i = 0 To tPartieRef.Length - 1

            tPartieRef(i) = DDE_CreerReferenceCadastraleAutonome(ColDDEServeur("NEW"), ColDDEServeur("DDCV3"), tPartieRef(i))
        Next
        ' References are rejoined with ',' because ';' separates the fields of the command below.
        ' Joined with ';', they would read as extra fields.
        sRefCad = Join(tPartieRef, ",")

        ' Example: with tParam(1..7) = a..g and two references, the command is
        ' "DDE_ImplenterDossier(a;b;c;d;e;f;g;R1,R2)", where R1 and R2 are the converted
        ' references.
        ColDDEServeur("NEW").DDESRV_Executer("DDE_ImplenterDossier(" & tParam(1) & ";" & tParam(2) & ";" & tParam(3) &
                  ";" & tParam(4) & ";" & tParam(5) & ";" & tParam(6) & ";" & tParam(7) & ";" & sRefCad & ")", False, True)

    End Sub

    ' ---------------------------------------------------------- VB6 ----
    ' SIG_CoordonneesCadrer
    ' Cadre la carto sur une s'une adresse.tParam(0) est la voie,tParam(1) est le numero
    ' -------------------------------------------------------------------
    Public Sub SIG_CoordonneesCadrer(ByRef tParam() As Object)

        'Param(0) est la varibla NUMERO_VOIE, Param(1) est la variable CODE_EDI_VOIE
        If UBound(tParam) = 0 Then
            ' Cadrer sur le numero de voie
            ColDDEServeur("NEW").DDESRV_Executer("SIG_CoordonneesCadrer(" & tParam(0) & ")", False, True)

        End If

    End Sub

    ' EDI003<
    Public Sub SIG_ParcelleUniqueCadrer(ByRef tParam() As Object)
        Dim sRefCad As String

        ' Single parameter only. The converted reference is trimmed before sending.
        If UBound(tParam) = 0 Then

            'Passage par reference autonome(avec code_insee)
            sRefCad = DDE_CreerReferenceCadastraleAutonome(ColDDEServeur("NEW"), ColDDEServeur("DDCV3"), tParam(0))

            ColDDEServeur("NEW").DDESRV_Executer("SIG_ParcelleUniqueCadrer(" & Trim(sRefCad) & ")", False, True)

        End If

    End Sub

    ' EDI003>


    ' ---------------------------------------------------------- VB6 ----
    ' SIG_FusionCartoParcelle
    ' Ramene les parcelles necessaires au cadrage pour la visu 
    ' -------------------------------------------------------------------
    Public Sub SIG_FusionCartoParcelle(ByRef tParam() As Object, ByRef oFlex As AxShockwaveFlash)
        Dim tPartieRef() As String
        Dim tCommuneParc() As String
        Dim tCodeINSEEParc() As String
        Dim tSectionParc() As String
        Dim tMatriculeParc() As String
        Dim tRefcad() As String
        Dim CoucheActive As String
        Dim sRefCad As String
        Dim SigScenario As String


        On Error GoTo L1

        Dim i As Integer

        sRefCad = ""
        ' Needs at least six parameters. Otherwise nothing is sent and no return value is set on
        ' oFlex.
        If UBound(tParam) >= 5 Then
            ' EDI003<
            ' Recup des references
            tPartieRef = Split(tParam(5), ";")

            For i = 0 To tPartieRef.Length - 1
                ' Builds the converted list without a leading separator: "A;B" becomes "a;b",
                ' where a and b are the converted forms.
                If sRefCad <> "" Then
                    sRefCad = sRefCad & ";" & DDE_CreerReferenceCadastraleAutonome(ColDDEServeur("NEW"), ColDDEServeur("DDCV3"), tPartieRef(i))
                Else
                    sRefCad = DDE_CreerReferenceCadastraleAutonome(ColDDEServeur("NEW"), ColDDEServeur("DDCV3"), tPartieRef(i))
                End If
            Next


            ' EDI003>
            ' Cadrage carto

            tCommuneParc = Split(tParam(0), ";")
            tCodeINSEEParc = Split(tParam(1), ";")
            tSectionParc = Split(tParam(2), ";")
            tMatriculeParc = Split(tParam(3), ";")
            tRefcad = Split(tParam(4), ";")


            ' The loop runs over tCommuneParc, so tSectionParc, tMatriculeParc and tRefcad must
            ' have at least as many entries. A shorter one raises an error that jumps to L1,
            ' skipping the remaining commands and the return value.
            For i = 0 To UBound(tCommuneParc)

                ' Each command carries one parcel, then '|' and the whole converted list, so n
                ' parcels send that list n times.
                ColDDEServeur("NEW").DDESRV_Executer("SIG_FusionCartoParcelle(" & tCommuneParc(i) & ";" & tSectionParc(i) & ";" & tMatriculeParc(i) & ";" & tRefcad(i) & "|" & sRefCad & ")", True, False)

            Next

            ' Upper bound 8 gives nine slots: the function name, the six parameters echoed back,
            ' and two empty ones.
            Dim oTabRetAppExt(8) As String
            oTabRetAppExt(0) = "SIG_FusionCartoParcelle"
            oTabRetAppExt(1) = tParam(0)
            oTabRetAppExt(2) = tParam(1)
            oTabRetAppExt(3) = tParam(2)
            oTabRetAppExt(4) = tParam(3)
            oTabRetAppExt(5) = tParam(4)
            oTabRetAppExt(6) = tParam(5)
            oTabRetAppExt(7) = ""
            oTabRetAppExt(8) = ""
            ' The reply goes back to Flash as the return value of the external call currently
            ' being handled.
            oFlex.SetReturnValue(sSetReturnValueXML(oTabRetAppExt))


        End If

        Exit Sub
        Resume Next
L1:
        Erreur("SIG_FusionCartoParcelle", Err.Number, Err.Description)

    End Sub

    ' ---------------------------------------------------------- VB6 ----
    ' SIG_ParcelleMultipleCadrer
    ' Cadre la carto sur un ensemble de parcelles
    ' -------------------------------------------------------------------

    Public Sub SIG_ParcelleMultipleCadrer(ByRef tParam() As Object)
        Dim iParc As Integer
        Dim sParcelle As String


        If UBound(tParam) = 0 Then
            ' Cadrer sur les parcelles correspondants aux dossiers
            ' ---------------------------------------------------
            ' On sélectionne l'option de cadr
            If ColDDEServeur("NEW").DDESRV_Executer("SIG_ParcelleInitialiser", True, True) Then

                ' No error handler here: a failing conversion or a missing "NEW" entry throws to
                ' the caller.
                For iParc = 0 To Split(tParam(0), ";").Length - 1

                    'Passage par reference autonome
                    sParcelle = DDE_CreerReferenceCadastraleAutonome(ColDDEServeur("NEW"), ColDDEServeur("DDCV3"), Split(tParam(0), ";")(iParc))


                    ' The prefix is characters 1-2 and 4-6 of the raw reference, so character 3 is
                    ' dropped. Example: a raw "ABCDEFG…" gives "ABDEF#" followed by the converted
                    ' reference. Left and Mid return shorter strings, without error, when the
                    ' reference is short.
                    sParcelle = Left(Split(tParam(0), ";")(iParc), 2) & Mid(Split(tParam(0), ";")(iParc), 4, 3) & "#" & sParcelle


                    ColDDEServeur("NEW").DDESRV_Executer("SIG_ParcelleAjouter(" & Trim(sParcelle) & ")", True, True)

                    ' Clearing first makes the next assignment a change even when two parcels
                    ' yield the same string.
                    Global_Renamed.mainApp.DdeSend.Text = ""
                    Global_Renamed.mainApp.DdeSend.Text = sParcelle

                    ' Notifies DDE clients holding an advise loop on topic DDCV3, item DDESEND
                    ' (the item of DdeSend), once per parcel.
                    ddeServer.Advise("DDCV3", "DDESEND")

                Next

            End If
        End If


    End Sub
    ' EDI003>
    ' ---------------------------------------------------------- VB6 ----
    ' VisDGI_ParcelleAjouter
    ' Ajoute une parcelle à la sélection ViSDGI
    ' -------------------------------------------------------------------
    Public Sub VisDGI_ParcelleAjouter(ByRef sParcelle As String)
        On Error GoTo L0
        Dim ResultatRequete As String
        ResultatRequete = sInvokeFlashXML("VisDGI_ParcelleAjouter", New String() {sParcelle})
        Call DDC_EnvoyerChaineVersFlex(ResultatRequete)
        Exit Sub
L0:
        Erreur("VisDGI_ParcelleAjouter", Err.Number, Err.Description)
    End Sub
    ' ---------------------------------------------------------- VB6 ----
    ' VisDGI_ParcelleUniqueRechercher
    ' Centre la carto VisDGI sur une parcelle
    ' -------------------------------------------------------------------

    Public Sub VisDGI_ParcelleUniqueRechercher(ByRef sParcelle As String)
        On Error GoTo L0
        Dim ResultatRequete As String
        ResultatRequete = sInvokeFlashXML("VisDGI_ParcelleUniqueRechercher", New String() {sParcelle})
        Call DDC_EnvoyerChaineVersFlex(ResultatRequete)
        Exit Sub
L0:
        Erreur("VisDGI_ParcelleUniqueRechercher", Err.Number, Err.Description)
    End Sub

    ' ---------------------------------------------------------- VB6 ----
    ' VisDGI_ParcIndividuParParcRechercher
    ' Ajoute une parcelle à la sélection ViSDGI et lance la centrage de la carto
    ' -------------------------------------------------------------------
    Public Sub VisDGI_ParcIndividuParParcRechercher(ByRef sParcelle As String)
        On Error GoTo L0
        Dim ResultatRequete As String
        ResultatRequete = sInvokeFlashXML("VisDGI_ParcIndividuParParcRechercher", New String() {sParcelle})
        Call DDC_EnvoyerChaineVersFlex(ResultatRequete)
        Exit Sub
L0:
        Erreur("VisDGI_ParcIndividuParParcRechercher", Err.Number, Err.Description)
    End Sub

    ' ---------------------------------------------------------- VB6 ----
    ' VisDGI_ParcelleRechercher
    ' Centre la carto VisDGI sur une sélection de parcelles
    ' -------------------------------------------------------------------
    Public Sub VisDGI_ParcelleRechercher()
        On Error GoTo L0
        Dim ResultatRequete As String
        ResultatRequete = sInvokeFlashXML("VisDGI_ParcelleRechercher", New String() {})
        Call DDC_EnvoyerChaineVersFlex(ResultatRequete)
        Exit Sub
L0:
        Erreur("VisDGI_ParcelleRechercher", Err.Number, Err.Description)
    End Sub


    ' ---------------------------------------------------------- VB6 ----
    ' VisDGI_ParcelleInitialiser
    ' Initialise la sélection de parcelle ViSDGI
    ' -------------------------------------------------------------------
    Public Sub VisDGI_ParcelleInitialiser()
        On Error GoTo L0
        Dim ResultatRequete As String
        ResultatRequete = sInvokeFlashXML("VisDGI_ParcelleInitialiser", New String() {})
        Call DDC_EnvoyerChaineVersFlex(ResultatRequete)
        Exit Sub
L0:
        Erreur("VisDGI_ParcelleInitialiser", Err.Number, Err.Description)
    End Sub

    ' ---------------------------------------------------------- VB6 ----
    ' VisDGI_VoieLibelleRechercher
    ' Centre la carto VisDGI sur une sélection de voie
    ' -------------------------------------------------------------------
    Public Sub VisDGI_VoieLibelleRechercher()
        On Error GoTo L0
        Dim ResultatRequete As String
        ResultatRequete = sInvokeFlashXML("VisDGI_VoieLibelleRechercher", New String() {})
        Call DDC_EnvoyerChaineVersFlex(ResultatRequete)
        Exit Sub
L0:
        Erreur("VisDGI_VoieLibelleRechercher", Err.Number, Err.Description)
    End Sub

    ' ---------------------------------------------------------- VB6 ----
    ' VisDGI_VoieLibelleInitialiser
    ' Initialise la sélection de voie ViSDGI
    ' -------------------------------------------------------------------
    Public Sub VisDGI_VoieLibelleInitialiser()
        On Error GoTo L0
        Dim ResultatRequete As String
        ResultatRequete = sInvokeFlashXML("VisDGI_VoieLibelleInitialiser", New String() {})
        Call DDC_EnvoyerChaineVersFlex(ResultatRequete)
        Exit Sub
L0:
        Erreur("VisDGI_VoieLibelleInitialiser", Err.Number, Err.Description)
    End Sub

    ' ---------------------------------------------------------- VB6 ----
    ' VisDGI_VoieLibelleAjouter
    ' Ajoute une voie à la sélection ViSDGI
    ' -------------------------------------------------------------------
    Public Sub VisDGI_VoieLibelleAjouter(ByRef sVoie As String)
        On Error GoTo L0
        Dim ResultatRequete As String
        ResultatRequete = sInvokeFlashXML("VisDGI_VoieLibelleAjouter", New String() {sVoie})
        Call DDC_EnvoyerChaineVersFlex(ResultatRequete)
        Exit Sub
L0:
        Erreur("VisDGI_VoieLibelleAjouter", Err.Number, Err.Description)
    End Sub

    ' ---------------------------------------------------------- VB6 ----
    ' VisDGI_ApplicationActiver
    ' Passe la fenetre VisDGI au prendre et garde le Vidage en arrière plan
    ' -------------------------------------------------------------------

    Public Sub VisDGI_ApplicationActiver()
        On Error GoTo L0

        ' The window is set on top and the setting is cleared right after. Keep this order:
        ' reversed, the setting would remain on.
        Call FormOnTop(myDDC_MDI.Handle.ToInt32, True)

        Call FormOnTop(myDDC_MDI.Handle.ToInt32, False)

        Exit Sub
L0:
        Erreur("VisDGI_ApplicationActiver", Err.Number, Err.Description)
    End Sub

    ' ******************************* COMMANDE VERS LE SIG *********************************************

    ' ---------------------------------------------------------- VB6 ----
    ' SIG_DemanderCouleur
    ' Demande le pas de couleur qui servira à déterminer l'indice passé dans
    '  SIG_CreerCollection
    ' -------------------------------------------------------------------


    Public Sub SIG_DemanderCouleur()
        On Error GoTo L0

        ColDDEServeur("NEW").DDESRV_Executer("SIG_DemanderCouleur()", False, True)

        Exit Sub
L0:
        Erreur("SIG_DemanderCouleur", Err.Number, Err.Description)
    End Sub


    ' ---------------------------------------------------------- VB6 ----
    ' SIG_CreerCollection
    ' Créer l'automation Collection avec l'identifiant, le libellé à afficher
    ' dans le gestionnaire de couche, l'indice le SIG
    ' -------------------------------------------------------------------

    Public Sub SIG_CreerCollection(ByRef tParam() As Object)

        On Error GoTo L0

        ' Values are inserted between the commas as they are, so none may contain a comma or ')'.
        ' Otherwise the command splits into different fields.
        ColDDEServeur("NEW").DDESRV_Executer("DDE_CreerTheme(" & tParam(0) & "," & tParam(1) & "," & tParam(2) & ")", False, True)

        Exit Sub
L0:
        Erreur("SIG_CreerCollection", Err.Number, Err.Description)

    End Sub

    ' ---------------------------------------------------------- VB6 ----
    ' SIG_ParcelleInitialiser
    ' Remet à zéro la la liste des parcelles à transmettre au SQG
    ' -------------------------------------------------------------------

    Public Sub SIG_ParcelleInitialiser()
        On Error GoTo L0

        ColDDEServeur("NEW").DDESRV_Executer("SIG_ParcelleInitialiser()", False, True)

        Exit Sub
L0:
        Erreur("SIG_ParcelleInitialiser", Err.Number, Err.Description)
    End Sub

    ' ---------------------------------------------------------- VB6 ----
    ' SIG_ParcelleAjouter
    ' Ajoute une parcelle aux listes à fournir au SIG
    ' -------------------------------------------------------------------

    Public Sub SIG_ParcelleAjouter(ByRef tParam() As Object)
        Dim sRefCad As String


        On Error GoTo L0

        ' Single parameter only; other counts send nothing.
        If UBound(tParam) = 0 Then
            'Passage par reference autonome
            sRefCad = DDE_CreerReferenceCadastraleAutonome(ColDDEServeur("NEW"), ColDDEServeur("DDCV3"), tParam(0))

            ColDDEServeur("NEW").DDESRV_Executer("SIG_ParcelleAjouter(" & Trim(sRefCad) & ")", False, True)

        End If

        Exit Sub
L0:
        Erreur("SIG_ParcelleAjouter", Err.Number, Err.Description)
    End Sub

    ' ---------------------------------------------------------- VB6 ----
    ' SIG_ParcelleCadrer
    ' Lance le cadrage de la visu cartographique sur les parcelles
    ' -------------------------------------------------------------------

    Public Sub SIG_ParcelleCadrer()
        On Error GoTo L0

        ColDDEServeur("NEW").DDESRV_Executer("SIG_ParcelleCadrer()", False, True)

        Exit Sub
L0:
        Erreur("SIG_ParcelleCadrer", Err.Number, Err.Description)
    End Sub

    ' ---------------------------------------------------------- VB6 ----
    ' SIG_SupprimerTheme
    ' Supprime le thème passé en argument de la visu cartographique
    ' -------------------------------------------------------------------

    Public Sub SIG_SupprimerTheme(ByRef tParam() As Object)
        On Error GoTo L0

        ' tParam(0) is inserted unescaped, so it must not contain ')'.
        ColDDEServeur("NEW").DDESRV_Executer("DDE_SupprimerTheme(" & tParam(0) & ")", False, True)

        Exit Sub
L0:
        Erreur("SIG_SupprimerTheme", Err.Number, Err.Description)

    End Sub

    ' ---------------------------------------------------------- VB6 ----
    ' SIG_AfficherTheme
    ' Affiche le thème passé en argument
    ' -------------------------------------------------------------------


    Public Sub SIG_AfficherTheme(ByRef tParam() As Object)
        On Error GoTo L0

        ' tParam(0) names the theme, and tParam(1) is passed as a second comma-separated field.
        ColDDEServeur("NEW").DDESRV_Executer("DDE_AfficherTheme(" & tParam(0) & "," & tParam(1) & ")", False, True)

        Exit Sub
L0:
        Erreur("SIG_AfficherTheme", Err.Number, Err.Description)
    End Sub

    ' ---------------------------------------------------------- VB6 ----
    ' SIG_MasquerTheme
    ' Masque le thème passé en argument
    ' -------------------------------------------------------------------

    Public Sub SIG_MasquerTheme(ByRef tParam() As Object)
        On Error GoTo L0

        ColDDEServeur("NEW").DDESRV_Executer("DDE_MasquerTheme(" & tParam(0) & ")", False, True)

        Exit Sub
L0:
        Erreur("SIG_MasquerTheme", Err.Number, Err.Description)
    End Sub
End Module
