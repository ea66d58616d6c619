Imports Microsoft.VisualBasic.Compatibility.VB6

Module Mdl_TaxeExterne

    Private prevX As Integer
    Private prevY As Integer
    Private G_sFileDocumentTaxe As String

    '-----------------------------------------------------------------------------------------------------
    'Initialiser l'application Tableur et retourner la liste des champs du modèle
    '-----------------------------------------------------------------------------------------------------
    'Fonction utilisée: aucune
    'Fonction appelée par: index.html
    'Arguments: tParam
    '           tParam(0) = Chemin du fichier
    '-----------------------------------------------------------------------------------------------------
    Public Function DDC_TaxeInitialiser(ByRef tParam() As Object, ByRef oFlex As AxShockwaveFlashObjects.AxShockwaveFlash) ' As Object

        On Error GoTo DDC_TaxeInitialiserErr

        Dim tRetour(3) As String
        Dim sFile As String

        'Optimisation
        G_ApTableur.G_AccesDocument = True

        'S'il y a un paramètre
        If (tParam(0) <> "") Then

            sFile = tParam(0)

            G_ApTableur.OpenCalc()
            G_ApTableur.OpenDocument(sFile, DBNull.Value)
            G_ApTableur.MinimizeCalc()
            G_ApTableur.GotoSheetIndex(2)
            G_ApTableur.FindMergeFields(True)

            'Retourner la liste des champs du modèle
            tRetour(0) = "DDC_TaxeValeursChamps"
            tRetour(1) = Join(G_ApTableur.MergeFields, G_SEPARATEUR3)
            tRetour(2) = ""
            tRetour(3) = ""

            oFlex.SetReturnValue(Mdl_AppExterne.sSetReturnValueXML(tRetour))

        End If

        Exit Function
DDC_TaxeInitialiserErr:
        Call Erreur("DDC_TaxeInitialiser", Err.Number, Err.Description)

    End Function

    '-----------------------------------------------------------------------------------------------------
    'Charger le fichier dans l'application Tableur
    '-----------------------------------------------------------------------------------------------------
    'Fonction utilisée: aucune
    'Fonction appelée par: index.html
    'Arguments: tParam
    '           tParam(0) = Fichier en base64 du document original
    '-----------------------------------------------------------------------------------------------------
    Public Function DDC_TaxeCharger(ByRef tParam() As Object, ByRef oFlex As AxShockwaveFlashObjects.AxShockwaveFlash) ' As Object

        On Error GoTo DDC_TaxeChargerErr

        Dim tRetour(4) As String
        Dim sFileBase64 As String

        'Optimisation
        G_ApTableur.G_AccesDocument = True

        'S'il y a un paramètre
        If (tParam(0) <> "") Then

            'Retourner le nom local du fichier
            sFileBase64 = tParam(0)

            'Si ré-ouverture du fichier
            G_sFileDocumentTaxe = sCommunB64VersFichier(sFileBase64)
            If (G_sFileDocumentTaxe = "") Then
                Exit Function
            End If

            G_ApTableur.OpenCalc()
            G_ApTableur.OpenDocument(G_sFileDocumentTaxe, DBNull.Value)
            G_ApTableur.MaximizeCalc()

            'Retourner
            tRetour(0) = "DDC_TaxeCharger"
            tRetour(3) = ""
            tRetour(4) = ""
            oFlex.SetReturnValue(Mdl_AppExterne.sSetReturnValueXML(tRetour))

        End If

        Exit Function
DDC_TaxeChargerErr:
        Call Erreur("DDC_TaxeCharger", Err.Number, Err.Description)

    End Function

    '-----------------------------------------------------------------------------------------------------
    'Ouverture du document dans l'application Tableur puis remplissage du modèle
    '-----------------------------------------------------------------------------------------------------
    'Fonction utilisée: Aucune
    'Fonction appelée par: index.html
    'Arguments: p_sParam
    '           p_sParam(0) = Chemin du modèle
    '           p_sParam(1) = Valider obligatoire
    '           p_sParam(2) = Remplacer par la valeur donnée si champ non renseigné
    '           p_sParam(3) = Remplacer par la valeur donnée si champ optionnel non renseigné
    '           p_sParam(4) = Supprimer le champ non renseigné
    '           p_sParam(5) = Supprimer le paragraphe contenant un champ non renseigné
    '-----------------------------------------------------------------------------------------------------
    Public Function DDC_TaxeOuvrir(ByRef tParam() As Object, ByRef oFlex As AxShockwaveFlashObjects.AxShockwaveFlash) ' As Object

        On Error GoTo DDC_TaxeOuvrirErr

        Dim tArgs() As String
        Dim tRetour() As String
        Dim I As Integer

        'Préparer l'insertion dans le modèle
        tArgs = Split(tParam(6), G_SEPARATEUR3)
        G_ApTableur.MergeFieldsValues = tArgs
        G_ApTableur.MailMergeOpen(True)
        G_ApTableur.GotoSheetIndex(1)

        'Retourner
        ReDim tRetour(UBound(tParam) + 2)
        tRetour(0) = "DDC_TaxeOuvrir"
        For I = 1 To UBound(tParam)
            tRetour(I) = tParam(I - 1)
        Next
        tRetour(I) = ""
        tRetour(I + 1) = ""
        oFlex.SetReturnValue(Mdl_AppExterne.sSetReturnValueXML(tRetour))

        Exit Function
DDC_TaxeOuvrirErr:
        Call Erreur("DDC_TaxeOuvrir", Err.Number, Err.Description)

    End Function


    '-----------------------------------------------------------------------------------------------------
    'Ouverture du document dans l'application Tableur puis remplissage du modèle
    '-----------------------------------------------------------------------------------------------------
    'Fonction utilisée: Aucune
    'Fonction appelée par: index.html
    'Arguments: p_sParam
    '           p_sParam(0) = Chemin du modèle
    '           p_sParam(1) = Valider obligatoire
    '           p_sParam(2) = Remplacer par la valeur donnée si champ non renseigné
    '           p_sParam(3) = Remplacer par la valeur donnée si champ optionnel non renseigné
    '           p_sParam(4) = Supprimer le champ non renseigné
    '           p_sParam(5) = Supprimer le paragraphe contenant un champ non renseigné
    '-----------------------------------------------------------------------------------------------------
    Public Function DDC_TaxeOuvrirV2(ByRef tParam() As Object, ByRef oFlex As AxShockwaveFlashObjects.AxShockwaveFlash) ' As Object

        On Error GoTo DDC_TaxeOuvrirV2Err

        Dim tChamps() As String
        Dim tValeursChamps() As String
        Dim tRetour() As String
        Dim I As Integer

        '16.09.2005 passage à mailmergeopen mode checkchampvides = false
        'Préparer l'insertion dans le modèle
        tChamps = Split(tParam(2), G_SEPARATEUR3)
        tValeursChamps = Split(tParam(3), G_SEPARATEUR3)
        G_ApTableur.MergeFields = tChamps
        G_ApTableur.MergeFieldsValues = tValeursChamps
        G_ApTableur.MailMergeOpen(False)
        G_ApTableur.GotoSheetIndex(1)
        G_ApTableur.MailMergeOpen(True)

        'Retourner
        ReDim tRetour(UBound(tParam) + 2)
        tRetour(0) = "DDC_TaxeOuvrir"
        For I = 1 To UBound(tParam)
            tRetour(I) = tParam(I - 1)
        Next
        tRetour(I) = ""
        tRetour(I + 1) = ""
        oFlex.SetReturnValue(Mdl_AppExterne.sSetReturnValueXML(tRetour))

        Exit Function
DDC_TaxeOuvrirV2Err:
        Call Erreur("DDC_TaxeOuvrirV2", Err.Number, Err.Description)

    End Function

    '-----------------------------------------------------------------------------------------------------
    'Validation du document
    '-----------------------------------------------------------------------------------------------------
    'Fonction utilisée: Aucune
    'Fonction appelée par: index.html
    'Arguments: oFlex, tParam
    '-----------------------------------------------------------------------------------------------------
    Public Function DDC_TaxeValider(ByRef tParam() As Object, ByRef oFlex As AxShockwaveFlashObjects.AxShockwaveFlash) ' As Object

        On Error GoTo DDC_TaxeValiderErr

        Dim tFields() As String
        Dim tFieldsValues() As String
        Dim sFileBase64 As String
        Dim sName As String
        Dim tRetour(5) As String
        Dim sFilename As String

        G_ApTableur.UpdateActiveDocument()

        G_ApTableur.MinimizeCalc()

        If Not G_ApTableur.G_AccesDocument Then
            Call Erreur("Communication", 1, "Document fermé")
            Exit Function
        End If

        G_ApTableur.GotoSheetIndex(1)
        G_ApTableur.FindMergeFields(True)
        G_ApTableur.FindMergeFieldsValues()

        sFilename = G_ApTableur.SaveTemp
        G_ApTableur.SaveTemp()
        sFileBase64 = sCommunFichierVersB64(sFilename)
        Kill(sFilename)

        'Retourner la chaine: qui est là pour effectuer le remplacement
        tRetour(0) = "DDC_TaxeValider"

        'Liste des champs
        tRetour(1) = Join(G_ApTableur.MergeFields, G_SEPARATEUR3)

        'Valeurs des champs
        tRetour(2) = Join(G_ApTableur.MergeFieldsValues, G_SEPARATEUR3)

        'Fichier Base64
        tRetour(3) = sFileBase64

        tRetour(4) = ""
        tRetour(5) = ""
        oFlex.SetReturnValue(Mdl_AppExterne.sSetReturnValueXML(tRetour))

        Exit Function
DDC_TaxeValiderErr:
        Call Erreur("DDC_TaxeValider", Err.Number, Err.Description)

    End Function

    '-----------------------------------------------------------------------------------------------------
    'Retourner la liste des modèles du dossier modèle
    '-----------------------------------------------------------------------------------------------------
    'Fonction utilisée: sCommunListeModele
    'Fonction appelée par: index.html
    'Arguments: tParam
    '           tParam(0) = type courrier envoyé du serveur
    '           tParam(1) = Architecture spécifique du modèle
    '-----------------------------------------------------------------------------------------------------
    Public Sub DDC_TaxeListeModele(ByRef tParam() As Object, ByRef oFlex As AxShockwaveFlashObjects.AxShockwaveFlash)

        On Error GoTo DDC_TaxeListeModeleErr

        Dim tRetourListeModele() As String
        Dim tRetour(3) As String

        If UBound(tParam) <= 0 Then
            Exit Sub
        End If

        'On retourne en premier paramètre de sCommunListeModele
        'les modèles avec la même architecture
        tRetourListeModele = sCommunListeModele("taxe\taxe", tParam(1), tParam(2), "", G_ApTableur.ExtensionListeModeles, "AA", False)

        tRetour(0) = "DDC_TaxeListeModele"
        tRetour(1) = tRetourListeModele(0)
        tRetour(2) = ""
        tRetour(3) = ""
        oFlex.SetReturnValue(Mdl_AppExterne.sSetReturnValueXML(tRetour))

        Exit Sub
DDC_TaxeListeModeleErr:
        Call Erreur("DDC_TaxeListeModele", Err.Number, Err.Description)

    End Sub


    '-----------------------------------------------------------------------------------------------------
    'Retourner la liste des modèles du dossier modèle
    '-----------------------------------------------------------------------------------------------------
    'Fonction utilisée: sCommunListeModele
    'Fonction appelée par: index.html
    'Arguments: tParam
    '           tParam(0) = type courrier envoyé du serveur
    '           tParam(1) = Architecture spécifique du modèle
    '-----------------------------------------------------------------------------------------------------
    Public Sub DDC_PartListeModele(ByRef tParam() As Object, ByRef oFlex As AxShockwaveFlashObjects.AxShockwaveFlash)

        On Error GoTo DDC_PartListeModeleErr

        Dim tRetourListeModele() As String
        Dim tRetour(3) As String

        If UBound(tParam) <= 0 Then
            Exit Sub
        End If

        'On retourne en premier paramètre de sCommunListeModele
        'les modèles avec la même architecture
        tRetourListeModele = sCommunListeModele("taxe\participation", tParam(1), tParam(2), "", G_ApTableur.ExtensionListeModeles, "AA", False)

        tRetour(0) = "DDC_PartListeModele"
        tRetour(1) = tRetourListeModele(0)
        tRetour(2) = ""
        tRetour(3) = ""
        oFlex.SetReturnValue(Mdl_AppExterne.sSetReturnValueXML(tRetour))

        Exit Sub
DDC_PartListeModeleErr:
        Call Erreur("DDC_PartListeModele", Err.Number, Err.Description)

    End Sub

    '-----------------------------------------------------------------------------------------------------
    'Chargement du modèle selectionné
    '-----------------------------------------------------------------------------------------------------
    'Fonction utilisée: Aucune
    'Fonction appelée par: index.html
    'Arguments: tParam
    '           tParam(0) = Type de dossier/dossier
    '-----------------------------------------------------------------------------------------------------
    Public Sub DDC_TaxeChoixModele(ByRef tParam() As Object, ByRef oFlex As AxShockwaveFlashObjects.AxShockwaveFlash)

        On Error GoTo DDC_TaxeChoixModeleErr

        Dim sFilename As String
        Dim tFilename() As String
        Dim sFile As String
        Dim tRetour(2) As String
        Dim sArchitecture As String
        Dim Folder As String
        Dim cRetour As String

        'OBLIGATOIRE POUR L'IDENTIFICATION DES BLOCS --------------------------------------------------
        sArchitecture = tParam(0)

        'Le lecteur local
        Folder = G_Courrier_RepertoireModele & "\" & sArchitecture & "\Taxe\Taxe\"

        If (Dir$(Folder) = "") Then
            Folder = G_Courrier_RepertoireModele & "\Taxe\Taxe\"
        End If

        sFilename = G_ApTableur.ChoiceFile(Folder)

        If sFilename <> "" Then

            tFilename = Split(sFilename, "\")
            sFile = tFilename(UBound(tFilename))
            sFilename = Mid(sFilename, 1, Len(sFilename) - Len(sFile))

            'Le fichier lu dans le répertoire
            tRetour(0) = sFilename & G_SEPARATEUR2 & sFile
            tRetour(1) = ""
            tRetour(2) = ""
            cRetour = sInvokeFlashXML("DDC_TaxeChoixModele", tRetour)
            Call DDC_EnvoyerChaineVersFlex(cRetour)
        End If

        Exit Sub
DDC_TaxeChoixModeleErr:
        'Le répertoire a été changé
        If Left$(G_Courrier_RepertoireModele, 4) = "http" Then
            'Replacer dans le bon répertoire
            G_Courrier_RepertoireModele = My.Application.Info.DirectoryPath
            Resume Next
        End If
        Call Erreur("DDC_TaxeChoixModele", Err.Number, Err.Description)

    End Sub

    '-----------------------------------------------------------------------------------------------------
    'Initialiser l'application Tableur et retourner la liste des champs du modèle
    '-----------------------------------------------------------------------------------------------------
    'Fonction utilisée: Gen_LireParametreDDC, EffacerBarreControle, FormOnTop
    'Fonction appelée par: index.html
    'Arguments: tParam, Width, Height
    '-----------------------------------------------------------------------------------------------------
    Public Function DDC_TaxeEntrer(ByRef tParam() As Object, ByRef oForm As Form, ByRef oFlex As AxShockwaveFlashObjects.AxShockwaveFlash) ' As Object

        On Error GoTo DDC_TaxeEntrerErr

        Dim iWidth As Integer
        Dim iHeight As Integer
        Dim I As Integer
        Dim J As Integer
        Dim cParamAlig As String = ""
        Dim tRetour(4) As String

        prevX = oForm.Left
        prevY = oForm.Top

        I = prevX
        J = prevY

        Call Gen_LireParametreDDC("EDITION", "POSITION_FENETRE_ARRETE", cParamAlig, "")

        If cParamAlig <> "" Then
            cParamAlig = Replace(cParamAlig, "(", "")
            cParamAlig = Replace(cParamAlig, ")", "")
            On Error Resume Next
            I = Split(cParamAlig, ",")(0)
            J = Split(cParamAlig, ",")(1)
        End If
        On Error GoTo DDC_TaxeEntrerErr

        If UBound(tParam) = 1 Then

            iWidth = CInt(tParam(0))
            iHeight = CInt(tParam(1))

            oForm.WindowState = FormWindowState.Normal
            oForm.Left = I
            oForm.Top = J

            Call EffacerBarreControle(oForm.Handle.ToInt32)
            oForm.Height = iHeight
            oForm.Width = iWidth
            Call FormOnTop(myDDC_MDI.Handle.ToInt32, True)

        End If

        'Retourner la liste des champs du modèle
        tRetour(0) = "DDC_TaxeEntrer"
        tRetour(1) = CStr(oForm.ClientRectangle.Width)
        tRetour(2) = CStr(oForm.ClientRectangle.Height)
        tRetour(3) = ""
        tRetour(4) = ""
        oFlex.SetReturnValue(Mdl_AppExterne.sSetReturnValueXML(tRetour))

        Exit Function
DDC_TaxeEntrerErr:
        Call Erreur("DDC_TaxeEntrer", Err.Number, Err.Description)

    End Function

    '-----------------------------------------------------------------------------------------------------
    'Terminer l'aplication Tableur utilisée dans la répartition de documents
    '-----------------------------------------------------------------------------------------------------
    'Fonction utilisée: FormOnTop, AfficherBarreControle
    'Fonction appelée par: index.html
    'Arguments: oFlex, tParam
    '-----------------------------------------------------------------------------------------------------
    Public Function DDC_TaxeSortir(ByRef tParam() As Object, ByRef oForm As Form, ByRef oFlex As AxShockwaveFlashObjects.AxShockwaveFlash) ' As Object

        On Error GoTo DDC_TaxeSortirErr

        Dim tRetour(4) As String

        oForm.Left = prevX
        oForm.Top = prevY
        Call FormOnTop(myDDC_MDI.Handle.ToInt32, False)

        oForm.WindowState = FormWindowState.Maximized
        Call AfficherBarreControle(oForm.Handle.ToInt32)

        If G_ApTableur.UpdateActiveDocument Then
            G_ApTableur.CloseDocument()
        End If

        'Retourner
        tRetour(0) = "DDC_TaxeSortir"
        tRetour(1) = CStr(oForm.ClientRectangle.Width)
        tRetour(2) = CStr(oForm.ClientRectangle.Height)
        tRetour(3) = ""
        tRetour(4) = ""
        oFlex.SetReturnValue(Mdl_AppExterne.sSetReturnValueXML(tRetour))

        Exit Function
DDC_TaxeSortirErr:
        Call Erreur("DDC_TaxeSortir", Err.Number, Err.Description)

    End Function

End Module
