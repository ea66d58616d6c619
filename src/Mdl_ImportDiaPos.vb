Option Strict Off
Option Explicit On

Module Mdl_ImportDiaPos
    Private Const NbMaxcol As Short = 150, NbMaxFichiers As Short = 52 'Nb type de fichier pour chaque zone  DIA  et PARCOURS
    Private Const NbMaxFichiersDossier As Short = 14 ' nb type dossier
    Private Const Id_DDCSERVUPBDI As Short = 0
    Private Const Id_DDCSERVABDI As Short = 1
    Private Const Id_DDCPREEMPBDI As Short = 2
    Private Const Id_DDCLOTISBDI As Short = 3
    Private Const Id_DDCDISPOBDI As Short = 4
    Private Const Id_DDCZONEBDI As Short = 5
    Private Const Id_DDCOPEBDI As Short = 6
    Private Const Id_DDCSERVUPPARC As Short = 7
    Private Const Id_DDCSERVAPARC As Short = 8
    Private Const Id_DDCPREEMPARC As Short = 9
    Private Const Id_DDCLOTISPARC As Short = 10
    Private Const Id_DDCZONEPARC As Short = 11
    Private Const Id_DDCOPEPARC As Short = 12
    Private Const Id_DDCALIGNPARC As Short = 13
    Private FSO, DossierSource, fichier As Object
    ''' <summary>
    ''' Only entries 0 to 13 are filled by InitTableau, and the import loop stops at
    ''' NbMaxFichiersDossier - 1.
    ''' </summary>
    Public T_Import(NbMaxFichiers) As Type_Importation
    Private TabNomFichier(6) As String
    Private i, j, k, mo, NbMot As Short
    Private mot1 As String
    Private nomDossierDejaTraite() As String
    Private reglements() As String
    Private Const sep As String = "#"
    Private ImportEnErreur As Boolean
    Public Structure Type_Importation
        Dim fichier As String 'Nom du fichier
        Dim nbcol As Short ' Nb de colonnes dans le fichier
        <VBFixedArray(NbMaxcol)> Dim T_arg() As Short 'Tableau contenant l'ordre dans ligne du fichier
        Dim fonction As String 'nom de la fonction
        Dim suppression As String
        <VBFixedArray(NbMaxcol)> Dim T_PasRenseigne() As Boolean 'si la colonne est renseignée
        Public Sub Initialize()
            ReDim T_arg(NbMaxcol)
            ReDim T_PasRenseigne(NbMaxcol)
        End Sub
    End Structure

    Private Sub InitTableau()
        On Error GoTo Erreur

        ' Indices match the Id_ constants: 0 to 6 are the BDI files and 7 to 13 the PARC files.
        T_Import(0).fichier = "DDCSERVUPBDI.txt" ' Fichier Servitude défini en zone Urba
        T_Import(1).fichier = "DDCSERVABDI.txt" ' Fichier Servitude Affichée en zone Urba
        T_Import(2).fichier = "DDCPREEMPBDI.txt" ' Fichier Préemption
        T_Import(3).fichier = "DDCLOTISBDI.txt" ' Fichier Lotissement associé
        T_Import(5).fichier = "DDCZONEBDI.txt"
        T_Import(4).fichier = "DDCDISPOBDI.txt" ' Fichier Autre regle d'urba
        T_Import(6).fichier = "DDCOPEBDI.txt" ' Fichier Opération associée
        T_Import(7).fichier = "DDCSERVUPPARC.txt" ' Fichier Servitude définie en zone Urba
        T_Import(8).fichier = "DDCSERVAPARC.txt" ' Fichier Servitude Affichée en zone Urba
        T_Import(9).fichier = "DDCPREEMPARC.txt" ' Fichier Préemption
        T_Import(10).fichier = "DDCLOTISPARC.txt" ' Fichier Lotissement associé
        T_Import(11).fichier = "DDCZONEPARC.txt"
        T_Import(12).fichier = "DDCOPEPARC.txt" ' Fichier Opération associée
        T_Import(13).fichier = "DDCALIGNPARC.txt"

        ' nbcol sets how many fields are read per line: nbcol - 3 for most files.
        T_Import(0).nbcol = 9
        T_Import(1).nbcol = 9
        T_Import(2).nbcol = 10
        T_Import(3).nbcol = 28
        T_Import(4).nbcol = 13
        T_Import(5).nbcol = 18
        T_Import(6).nbcol = 9
        T_Import(7).nbcol = 6
        T_Import(8).nbcol = 6
        T_Import(9).nbcol = 6
        T_Import(10).nbcol = 6
        T_Import(11).nbcol = 7
        T_Import(12).nbcol = 6
        T_Import(13).nbcol = 7

        T_Import(0).fonction = "DOSSERVUP"
        T_Import(1).fonction = "DOSSERVA"
        T_Import(2).fonction = "DOSPREEMP"
        T_Import(3).fonction = "DOSREGLT"
        T_Import(4).fonction = "DOSDISURB"
        T_Import(5).fonction = "DOSZON"
        T_Import(6).fonction = "DOSOPE"
        T_Import(7).fonction = "DOSSERVUP"
        T_Import(8).fonction = "DOSSERVA"
        T_Import(9).fonction = "DOSPREEMP"
        T_Import(10).fonction = "DOSREGLT"
        T_Import(11).fonction = "DOSZON"
        T_Import(12).fonction = "DOSOPE"
        T_Import(13).fonction = "DOSALIGN"

        'premiere ligne du fichier DDCSERVUPBDI.txt
        '#ID REG_URBA#CODE REGLT#LIBELLE REGLT#COLLECTIVITE GESTION#URL FICH REF#CODE DEP#INSEE COM#DATE DEPOT#NOM DOSSIER

        'premiere ligne du fichier DDCSERVABDI.txt
        '#ID REG_URBA#COD SERVITUDE#LIBELLE SERVITUDE#NOM FICH CART#COD#TYP ASSIET#DATE DEPOT#NOM DOSSIER

        'premiere ligne du fichier DDCPREEMPBDI.txt
        '#ID REG_URBA#COD PREEMPTN#LIBELLE PREEMPTN#NOM FICH CART#COD#DATE DEPOT#NOM DOSSIER

        ReDim nomDossierDejaTraite(0)
        ' Each import starts with a single empty slot in both lists, the slot that later gets
        ' filled and grown.
        ReDim reglements(0)

        On Error GoTo 0
        Exit Sub

Erreur:
        Erreur("IntegrationReglementDDE", Err.Number, Err.Description)
    End Sub
    '
    Public Sub IntegrationReglementDDE(ByRef CheminDesFichiers As String) 'Gérer la ddc du reglement

        On Error GoTo Erreur

        ' Resets the lists so a second call does not resend earlier records.
        InitTableau()

        FSO = CreateObject("Scripting.FileSystemObject")

        DossierSource = FSO.GetFolder(BackSlashDossier(CheminDesFichiers))

        j = 0
        Do
            ' Each type pass scans the whole folder, so records come out grouped in T_Import
            ' order, not folder order.
            For Each fichier In DossierSource.Files 'Fichiers

                ' The name is split on "_". Parts 0 to 3 name the folder, and the type file name
                ' is part 4, or part 5 when there are six parts.
                DecomposeNomFichier(fichier.Name)

                ' An empty part 5 means a five-part name, so the type is compared on part 4.
                If TabNomFichier(5) = "" Then
                    If UCase(TabNomFichier(4)) = UCase(T_Import(j).fichier) Then
                        'Selon le type de fichier on importe dans la table associé
                        Traitement_Import(T_Import(j).fonction)
                        'fichier importé on detruit le fichier
                        If Not ImportEnErreur Then fichier.Delete()
                    End If
                Else
                    If UCase(TabNomFichier(5)) = UCase(T_Import(j).fichier) Then
                        'Selon le type de fichier on importe dans la table associé
                        Traitement_Import(T_Import(j).fonction)
                        'fichier importé on detruit le fichier
                        If Not ImportEnErreur Then fichier.Delete()
                    End If
                End If
            Next fichier

            j = j + 1
        Loop While j <= (NbMaxFichiersDossier - 1)

        On Error GoTo 0

        ' Drops the empty last slot that DossierPasDejaTraite always keeps.
        If UBound(nomDossierDejaTraite) > 0 Then
            ReDim Preserve nomDossierDejaTraite(UBound(nomDossierDejaTraite) - 1)
        End If

        ' Drops the empty last slot. With no record read, one empty entry stays and t(1) ends up
        ' "".
        If UBound(reglements) > 0 Then
            ReDim Preserve reglements(UBound(reglements) - 1)
        End If

        Dim t(3) As String

        t(0) = ""

        ' Entries are joined with G_SEPARATEUR1 between them and none after the last.
        For i = 0 To UBound(nomDossierDejaTraite)
            t(0) = t(0) & nomDossierDejaTraite(i)
            If i < UBound(nomDossierDejaTraite) Then
                t(0) = t(0) & G_SEPARATEUR1
            End If
        Next

        t(1) = ""

        For i = 0 To UBound(reglements)
            t(1) = t(1) & reglements(i)
            If i < UBound(reglements) Then
                t(1) = t(1) & G_SEPARATEUR1
            End If
        Next

        ' The Flash call takes four parameters; the last two are sent empty.
        t(2) = ""
        t(3) = ""

        Dim stemp As String
        Dim Chaine As String
        stemp = "DDC_IntegrationContrainteReglement"

        'Interface Flash
        ' paramètre de la méthode = une chaine contenant des séparateurs (SEPARATEUR1, SEPARATEUR2)
        Chaine = sInvokeFlashXML(stemp, t)
        DDC_EnvoyerChaineVersFlex(Chaine)

        Exit Sub

Erreur:
        Erreur("IntegrationReglementDDE", Err.Number, Err.Description)
    End Sub
    '----------------------------------------------------------------------------
    '   Retourne Chemin folder
    '----------------------------------------------------------------------------
    Private Function BackSlashDossier(ByVal TstDossier As String) As String
        On Error GoTo Erreur

        ' Example: "C:\Import" becomes "C:\Import\", and a path that already ends in "\" is kept.
        If Right(TstDossier, 1) <> "\" Then TstDossier = TstDossier & "\"
        BackSlashDossier = TstDossier
        On Error GoTo 0
        Exit Function
Erreur:
        Erreur("BackSlashDossier", Err.Number, Err.Description)
    End Function
    '----------------------------------------------------------------------------
    '   handeling files
    '----------------------------------------------------------------------------
    Private Sub DecomposeNomFichier(ByRef NomFichier As String)
        Dim TmpChainNomFichier() As String
        On Error GoTo Erreur

        For k = 0 To UBound(TabNomFichier)
            TabNomFichier(k) = ""
        Next
        ' TabNomFichier has 7 slots, so a name with more than seven parts raises an error here.
        TmpChainNomFichier = Split(NomFichier, "_", -1)
        For k = 0 To UBound(TmpChainNomFichier)
            TabNomFichier(k) = TmpChainNomFichier(k)
        Next
        On Error GoTo 0
        Exit Sub
Erreur:
        Erreur("DecomposeNomFichier", Err.Number, Err.Description)
    End Sub

    ''' <summary>
    ''' Returns the next field of lig before the separator sep and removes it and its separator from
    ''' lig. saut is how many separators to skip first, and NbMot grows by saut + 1. Example: lig
    ''' "A#B#C", saut 0 gives mot "A" and lig "B#C". The result is True (-1) for a non-empty field
    ''' and 0 for an empty field, so callers read mot and lig rather than the result.
    ''' </summary>
    Public Function LireMotSuivant(ByRef lig As String, ByRef mot As String, ByRef sep As String, ByRef saut As Short, ByRef NbMot As Short) As Short

        Dim D As Short
        Dim i, sep1 As Short

        On Error GoTo Erreur

        LireMotSuivant = 0
        mot = ""
        If lig = "" Then Exit Function

        sep1 = 0 'position du séparateur

        ' Each pass starts just after the previous separator, so with saut 1 on "A#B#C" D ends at
        ' 3 and mot is "B".
        For i = 0 To saut
            D = sep1 + 1  'début du mot
            sep1 = InStr(D, lig, sep) 'position du séparateur
        Next

        If IsDBNull(sep1) Then
            LireMotSuivant = 0
        Else
            Select Case sep1
                Case 0 ' pas de séparateur : dernier mot de la ligne
                    mot = Mid(lig, D)
                    lig = ""
                    LireMotSuivant = True
                    NbMot = NbMot + saut + 1
                ' A leading separator means an empty field, as in "#B". The separator is still
                ' consumed so the next call reads "B".
                Case D 'séparateur situé au début
                    mot = ""
                    lig = Mid(lig, sep1 + 1)
                    LireMotSuivant = 0
                    NbMot = NbMot + saut + 1
                Case Else ' cas usuel
                    mot = Mid(lig, D, sep1 - D)
                    lig = Mid(lig, sep1 + 1)
                    LireMotSuivant = True
                    NbMot = NbMot + saut + 1
            End Select
        End If
        On Error GoTo 0
        Exit Function

Erreur:
        Erreur("LireMotSuivant", Err.Number, Err.Description)

    End Function

    ''' <summary>
    ''' Reads the current fichier, using module-level j to pick the type in T_Import, and appends
    ''' one record per non-blank line to reglements.
    ''' </summary>
    Private Sub Traitement_Import(ByRef NomFonction As String)
        Dim f, ligne, NomDossier, ChainReglement, ChainLigne As String
        Dim ptf1 As Integer
        NomDossier = ""
        ChainReglement = ""
        ligne = ""
        Dim NbReglementsDebut As Integer
        NbReglementsDebut = UBound(reglements)
        ImportEnErreur = False

        On Error GoTo Erreurf

        If j < Id_DDCSERVUPPARC Then
            NomDossier = ""
            If TabNomFichier(5) = "" Then
                NomDossier = TabNomFichier(0) & " " & TabNomFichier(1) & " " & TabNomFichier(2) & " " & TabNomFichier(3)
            Else
                NomDossier = TabNomFichier(0) & " " & TabNomFichier(1) & " " & TabNomFichier(2) & " " & TabNomFichier(3) & " " & TabNomFichier(4)
            End If
            If DossierPasDejaTraite(NomDossier) Then
                If NomDossier <> "" Then
                End If
            End If
        End If

        f = fichier.Path
        ' Ouverture du fichier à importer
        If Not FichierLireEcrire(f, ptf1, True, True) Then ImportEnErreur = True : Exit Sub

        ' Without a sixth name part, the folder name and function are joined by G_SEPARATEUR2;
        ' with one, they are joined by G_SEPARATEUR3.
        If j < Id_DDCSERVUPPARC Then
            If TabNomFichier(5) = "" Then
                ChainReglement = NomDossier & G_SEPARATEUR2 & NomFonction & G_SEPARATEUR3
            Else
                ChainReglement = NomDossier & G_SEPARATEUR3 & NomFonction & G_SEPARATEUR3
            End If
        End If
        ' Boucle de lecture
        While LireLigneSuivante(ptf1, ligne)

            ' Every record of the file starts with the same folder and function prefix.
            ChainLigne = ChainReglement

            If j < Id_DDCSERVUPPARC Then
                ' Reads nbcol - 3 fields. Example: nbcol 9 runs i from 0 to 5, so six fields.
                For i = 0 To T_Import(j).nbcol - 4 ' pour le calcul du nb de colonne de la boucle i va jusqu'à 4 de moins
                    NbMot = 1

                    mo = LireMotSuivant(ligne, mot1, sep, 0, NbMot)

                    If mot1 = "" Then
                        ChainLigne = ChainLigne & G_SEPARATEUR2
                    Else
                        ChainLigne = ChainLigne & G_SEPARATEUR2 & mot1
                    End If

                    If ligne = "" Then


                        ' If the line runs out one field before the end, one more pass adds an
                        ' empty trailing field. Records that stop earlier are cut short.
                        If i <> (T_Import(j).nbcol - 5) Then
                            Exit For
                        End If

                    End If

                Next i

            Else
                ' Reads nbcol - 2 fields. Example: nbcol 6 runs i from 0 to 3.
                For i = 0 To T_Import(j).nbcol - 3 ' pour le calcul du nb de colonne de la boucle i va jusqu'à 3 de moins
                    NbMot = 1

                    mo = LireMotSuivant(ligne, mot1, sep, 0, NbMot)

                    If mot1 = "" Then
                        ChainLigne = ChainLigne & G_SEPARATEUR2
                    Else
                        ChainLigne = ChainLigne & G_SEPARATEUR2 & mot1
                    End If

                    If ligne = "" Then

                        If i <> (T_Import(j).nbcol - 4) Then
                            Exit For
                        End If
                    End If

                Next i
            End If

            ' reglements always keeps one empty last slot. The current record fills it and a new
            ' empty slot is added.
            reglements(UBound(reglements)) = ChainLigne
            ReDim Preserve reglements(UBound(reglements) + 1)

        End While

        FileClose(ptf1)
        On Error GoTo 0
        Exit Sub

Erreurf:
        FileClose(ptf1)
        Erreur("Traitement_Import", Err.Number, Err.Description)
        ReDim Preserve reglements(NbReglementsDebut)
        reglements(NbReglementsDebut) = ""
        ImportEnErreur = True

    End Sub

    '----------------------------------------------------------------------------
    ' vérifie si le dossique a déjà été importé
    '----------------------------------------------------------------------------
    Private Function DossierPasDejaTraite(ByRef nomDossier As String)
        Dim i As Short

        On Error GoTo Erreur

        For i = 0 To UBound(nomDossierDejaTraite)
            If nomDossierDejaTraite(i) = nomDossier Then
                DossierPasDejaTraite = False
                Exit For
            End If
        Next

        ' i reaches UBound + 1 only when the loop ran to the end without a match, because Exit For
        ' leaves i on the matching index.
        If i = UBound(nomDossierDejaTraite) + 1 Then
            ReDim Preserve nomDossierDejaTraite(UBound(nomDossierDejaTraite) + 1)
            ' The name goes into the slot before the new one, which keeps one empty last slot, the
            ' same as reglements.
            nomDossierDejaTraite(UBound(nomDossierDejaTraite) - 1) = nomDossier
            DossierPasDejaTraite = True
        End If

        On Error GoTo 0
        Exit Function
Erreur:
        Erreur("DossierPasDejaTraite", Err.Number, Err.Description)
    End Function
    '----------------------------------------------------------------------------
    'Ouverture et lecture ECRITURE du fichier (ssi le fichier source existe)
    '----------------------------------------------------------------------------
    Public Function FichierLireEcrire(ByRef nom As String, ByRef numero As Integer, ByRef Lecture As Boolean, ByRef test As Boolean) As Short

        On Error GoTo Anomalie

        FichierLireEcrire = True

        ' Returns True (-1) or False as a Short. In read mode a missing file shows a message and
        ' returns False without opening anything.
        If Lecture Then
            ' fichier à lire : test si existance
            If Dir(nom) = "" Then
                MsgBox("Le fichier " & nom & " n'existe pas")
                FichierLireEcrire = False
                Exit Function
            End If
            numero = FreeFile()
            FileOpen(numero, nom, OpenMode.Input, OpenAccess.Read)
        Else
            ' In write mode an existing file is appended to, and a missing one is created.
            If Dir(nom) <> "" Then 'fichier existant : APPEND
                numero = FreeFile()
                FileOpen(numero, nom, OpenMode.Append, OpenAccess.Default, OpenShare.Shared)
            Else
                numero = FreeFile()
                FileOpen(numero, nom, OpenMode.Output, OpenAccess.Default, OpenShare.Shared)
            End If
        End If

        Exit Function

Anomalie:

        Select Case Err.Number
            Case 70 'Permission refusée
                Erreur("FichierLireEcrire", Err.Number, "Permission refusée pour ouvrir le fichier " & nom)
            Case 76 'Chemin d'accès incorrect
                Erreur("FichierLireEcrire", Err.Number, "Erreur sur le Répertoire ou le nom du fichier : " & nom)
            Case Else
                Erreur("FichierLireEcrire", Err.Number, Err.Description)
        End Select
        FichierLireEcrire = False
    End Function

    ''' <summary>
    ''' Returns False at the end of the file and sets lig to "EOF" when nothing is left.
    ''' </summary>
    Public Function LireLigneSuivante(ByRef ptf As Integer, ByRef lig As String) As Short
        ' si le fichier a été ouvert en écriture, il faut vérifier que la dernière ligne
        'n'est pas nulle (pas de retour chariot pour la compatibilité avec les fonctions externes)
        If EOF(ptf) Then
            LireLigneSuivante = False
            lig = "EOF"
        Else
            lig = LineInput(ptf)
            ' Blank or whitespace-only lines are skipped.
            While Trim(lig) = "" And Not EOF(ptf)
                lig = LineInput(ptf)
            End While

            ' A blank last line, or a line that is exactly "EOF", ends the reading as if the file
            ' were finished.
            If lig = "EOF" Or Trim(lig) = "" And EOF(ptf) Then
                LireLigneSuivante = False
            Else
                LireLigneSuivante = True
            End If
        End If
    End Function
End Module
