''' <summary>
''' Loads the HTML header fragments used for tax slips, choosing a template folder per commune and
''' falling back to a shared one. Both public readers ask sRepertoireBordereauEntete for the folder,
''' then read a fixed file name from it line by line into one string. No state is shared between
''' calls, and each read opens and closes its own file number. On an error, each routine reports
''' through Erreur and returns Nothing instead of raising.
''' </summary>
Module Mdl_BordereauTaxe


    '---------------------------------------------------------------------------------------
    ' Procedure : sRepertoireBordereauEntete
    ' DateTime  : 05/02/2013 12:24
    ' Purpose   : retourner le répertoire des fichiers de bordereau taxe - soit pour la commune donnée en argument, soit le générique
    '---------------------------------------------------------------------------------------
    '
    Private Function sRepertoireBordereauEntete(ByRef sCodeCommune As String) As String

        ' The handler reports the failure through Erreur, and because no value was assigned,
        ' callers then receive Nothing.
        On Error GoTo Err_sRepertoireBordereauEntete

        Dim sRepertoire As String

        sRepertoire = G_Courrier_RepertoireModele & "\" & sCodeCommune & "\Taxe\"

        ' Dir on a path ending in a backslash returns the first normal file in that folder. The
        ' commune folder is therefore chosen only when it exists and holds at least one file, and
        ' an empty or missing folder falls back to the shared Taxe folder. For example, commune
        ' 12345 uses <models>\12345\Taxe\ only if a file is found there.
        If Dir(sRepertoire, vbNormal) = "" Then
            sRepertoire = G_Courrier_RepertoireModele & "\Taxe\"
        End If

        sRepertoireBordereauEntete = sRepertoire

        Exit Function

Err_sRepertoireBordereauEntete:
        Erreur("sRepertoireBordereauEntete", Err.Number, Err.Description)

    End Function

    '---------------------------------------------------------------------------------------
    ' Procedure : sFichierBordereauEnteteTLE
    ' DateTime  : 20/11/2012 14:49
    ' Purpose   : retourner le code HTML d'entête pour le bordereau taxe local équipement
    '---------------------------------------------------------------------------------------
    '
    Public Function sFichierBordereauEnteteTLE(ByRef sCodeCommune As String) As String

        On Error GoTo Err_sFichierBordereauEnteteTLE

        Dim sRepertoire As String
        Dim ifile As Integer
        Dim sLigne As String
        Dim sFichier As String

        sRepertoire = sRepertoireBordereauEntete(sCodeCommune)
        ' FreeFile gives an unused file number so this read does not clash with other open files,
        ' and FileClose below releases it.
        ifile = FreeFile()
        sLigne = ""
        sFichier = ""
        FileOpen(ifile, sRepertoire & "EnTeteBordereauTLE.html", OpenMode.Input)
        Do While Not EOF(ifile)
            sLigne = LineInput(ifile)
            ' LineInput strips the line break, so vbCrLf is added back and a non-empty result
            ' always ends with CRLF. A missing template file raises an error that sends control to
            ' the handler.
            sFichier = sFichier & sLigne & vbCrLf
        Loop

        FileClose(ifile)
        sFichierBordereauEnteteTLE = sFichier


        Exit Function

Err_sFichierBordereauEnteteTLE:
        Erreur("sFichierBordereauEnteteTLE", Err.Number, Err.Description)

    End Function


    '---------------------------------------------------------------------------------------
    ' Procedure : sFichierBordereauEnteteRAP
    ' DateTime  : 20/11/2012 14:49
    ' Purpose   : retourner le code HTML d'entête pour le bordereau taxe animation prévôt
    '---------------------------------------------------------------------------------------
    '
    Public Function sFichierBordereauEnteteRAP(ByRef sCodeCommune As String) As String

        On Error GoTo Err_sFichierBordereauEnteteRAP

        Dim sRepertoire As String
        Dim ifile As Integer
        Dim sLigne As String
        Dim sFichier As String

        sRepertoire = sRepertoireBordereauEntete(sCodeCommune)
        ifile = FreeFile()
        sLigne = ""
        sFichier = ""
        ' Same reading as the TLE header, differing only in the file name read from the chosen
        ' folder.
        FileOpen(ifile, sRepertoire & "EnTeteBordereauRAP.html", OpenMode.Input)
        Do While Not EOF(ifile)
            sLigne = LineInput(ifile)
            sFichier = sFichier & sLigne & vbCrLf
        Loop

        FileClose(ifile)
        sFichierBordereauEnteteRAP = sFichier


        Exit Function

Err_sFichierBordereauEnteteRAP:
        Erreur("sFichierBordereauEnteteRAP", Err.Number, Err.Description)

    End Function

End Module
