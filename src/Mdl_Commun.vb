Imports System.Math
Imports System.Web

Module Mdl_Commun

    ''' <summary>
    ''' Parallel lookup tables filled once by initialiserTableauxHTML: tCodeHTML(i) holds an entity
    ''' such as "&amp;eacute;" and tCodeAccents(i) holds the character that replaces it. Both keep
    ''' one empty slot at the end.
    ''' </summary>
    Public tCodeHTML() As String
    Public tCodeAccents() As String

    '---------------------------------------------------------------------------------------
    ' Procedure : sCommunListeModele
    ' DateTime  : 06/09/2006 17:30
    '---------------------------------------------------------------------------------------
    ' Modif       : 06/12/2010   changement source modele : usage rep modele familles de modele
    Public Function sCommunListeModele(ByRef sTypeEtape As String, ByRef sTypeAds As String, ByRef sCodeCommune As String,
                                       ByRef sDateDepot As String, ByRef sExt() As String, Optional ByVal sModeleCodeAff As String = "AA",
                                       Optional ByVal sTriStrict As Boolean = False) As String()
        ' Builds a one-element array whose single string lists matching model files as folder &
        ' G_SEPARATEUR2 & name, with entries joined by G_SEPARATEUR1. Errors go to Erreur, and the
        ' function then returns Nothing.
        On Error GoTo Err_sCommuListeModele

        Dim sFichierTemp As String
        Dim sFichier As String
        Dim sRep As String
        Dim tListe(0) As String

        sFichierTemp = ""

        ' The commune's own sTypeEtape folder is tried first. Dir returns an empty string when
        ' that folder is missing or holds no file, and the generic sTypeEtape folder is then used
        ' instead.
        sRep = G_Courrier_RepertoireModele & "\" & sCodeCommune & "\" & sTypeEtape & "\"
        ' Modif       : 06/12/2010   changement source modele : usage rep modele familles de modele

        If Dir(sRep, vbNormal) = "" Then
            sRep = G_Courrier_RepertoireModele & "\" & sTypeEtape & "\"
        End If
        ' Fin Modif       : 06/12/2010   changement source modele : usage rep modele familles de modele

        'Parcourt les fichiers avec 'Zero' balise
        sFichier = Dir(sRep, vbNormal)
        ' Dir(sRep) started the enumeration and Dir() continues it. Any other Dir call inside this
        ' loop would restart the shared enumeration.
        Do
            If sFichier = "" Then Exit Do

            ' With extensions given, the name must end with one of them, compared
            ' case-insensitively. A name ending in several listed extensions is appended once per
            ' match.
            If sExt(0) <> "" Then
                Dim SDEXTEMP() As String = sExt.Clone()
                For x As Integer = 0 To UBound(SDEXTEMP)
                    If Right(UCase(sFichier), Len(SDEXTEMP(x))) = UCase(SDEXTEMP(x)) Then
                        If sTypeAds <> "" Then
                            ' Accepted prefixes, compared in uppercase, are sTypeAds & "_" unless
                            ' sTriStrict is True, sModeleCodeAff & "_", and always "AA_". For
                            ' example, with sTypeAds "PC" and the default "AA", "pc_arrete.doc" is
                            ' kept when sTriStrict is False and dropped when it is True, while
                            ' "AA_note.doc" is always kept.
                            If ((InStr(1, UCase(sFichier), UCase(sTypeAds) & "_", CompareMethod.Binary) = 1 And Not sTriStrict) _
                            Or (InStr(1, UCase(sFichier), UCase(sModeleCodeAff) & "_", CompareMethod.Binary) = 1)) _
                        Or (InStr(1, UCase(sFichier), "AA" & "_", CompareMethod.Binary) = 1) Then
                                sFichierTemp = sFichierTemp & sRep & G_SEPARATEUR2 & sFichier & G_SEPARATEUR1
                            End If
                        Else
                            ' With no sTypeAds, every file with a matching extension is listed
                            ' regardless of prefix.
                            sFichierTemp = sFichierTemp & sRep & G_SEPARATEUR2 & sFichier & G_SEPARATEUR1
                        End If
                    End If
                Next

            Else
                ' Without extensions only the prefix test applies, and an empty sTypeAds turns the
                ' first test into a check for a leading "_".
                If (InStr(1, UCase(sFichier), UCase(sTypeAds) & "_", CompareMethod.Binary) = 1) Or
                   (InStr(1, UCase(sFichier), "AA" & "_", CompareMethod.Binary) = 1) Then
                    sFichierTemp = sFichierTemp & sRep & G_SEPARATEUR2 & sFichier & G_SEPARATEUR1

                End If
            End If
            sFichier = Dir()
        Loop

        If sFichierTemp <> "" Then
            ' Mid drops the last character, the trailing G_SEPARATEUR1, which assumes that
            ' separator is a single character.
            sFichierTemp = Mid(sFichierTemp, 1, Len(sFichierTemp) - 1)

        Else
            ' When nothing matched, the searched folder is still returned with G_SEPARATEUR2 and
            ' an empty name, so callers learn which folder was used.
            sFichierTemp = sRep & G_SEPARATEUR2
        End If

        tListe(0) = sFichierTemp
        ' Clone returns a new array, so the caller does not share tListe.
        sCommunListeModele = tListe.Clone
        Exit Function

Err_sCommuListeModele:
        Erreur("sCommunListeModele", Err.Number, Err.Description)

    End Function

    '---------------------------------------------------------------------------------------
    ' Procedure : sCommunListeFichier
    ' DateTime  : 08/01/2013 11:59
    ' Purpose   : Retourner la liste de fichiers avec leur chemin contenue dans le rep retourné
    '---------------------------------------------------------------------------------------
    '
    Public Function sCommunListeFichier(ByRef sDirectory As String, Optional ByRef sExt As String = "") As String()

        ' Uses the same list format as sCommunListeModele but over any folder. An empty folder
        ' yields one element holding an empty string.
        On Error GoTo Err_sCommunListeFichier

        Dim sFichierTemp As String
        Dim sFichier As String
        Dim sCommunsFichier(0) As String

        sFichierTemp = ""

        ' sDirectory is ByRef, so the caller's variable also gains the trailing backslash.
        If Right(sDirectory, 1) <> "\" Then
            sDirectory = sDirectory & "\"
        End If

        sFichier = Dir(sDirectory, vbNormal)
        Do
            If sFichier = "" Then Exit Do

            If sExt <> "" Then

                ' InStr must return more than 1, so sExt has to occur somewhere after the first
                ' character. ".PDF" matches "a.pdf" and also "a.pdf.bak", but not a name that
                ' starts with ".pdf".
                If (InStr(1, UCase(sFichier), UCase(sExt), 0) > 1) Then
                    sFichierTemp = sFichierTemp & sDirectory & G_SEPARATEUR2 & sFichier & G_SEPARATEUR1
                End If
            Else
                sFichierTemp = sFichierTemp & sDirectory & G_SEPARATEUR2 & sFichier & G_SEPARATEUR1
            End If

            sFichier = Dir()
        Loop

        If sFichierTemp <> "" Then
            sFichierTemp = Mid(sFichierTemp, 1, Len(sFichierTemp) - 1)
        End If

        sCommunsFichier(0) = sFichierTemp
        sCommunListeFichier = sCommunsFichier.Clone

        Exit Function

Err_sCommunListeFichier:
        Erreur("sCommunListeFichier", Err.Number, Err.Description)

    End Function

    '---------------------------------------------------------------------------------------
    ' Procedure : sCommunFichierVersB64
    ' DateTime  : 21/01/2014 11:33
    ' Purpose   : Retourner la chaine base64 compressée à partir d'un fichier
    '---------------------------------------------------------------------------------------
    '
    Public Function sCommunFichierVersB64(ByRef sFicSrc As String) As String

        ' Errors raised before the cleanup block go to Erreur, and the function then returns
        ' Nothing.
        On Error GoTo Err_sCommunFichierVersB64

        Dim tRepDest() As Byte
        Dim tRep() As Byte
        Dim tFichierSrc() As Byte
        Dim tFichierDest() As Byte
        Dim sFichierDest As String
        Dim iFicDest As Integer
        Dim sFichierVal As String
        Dim sRep As String
        Dim sDossier As String
        Dim aDossier() As String
        Dim sFichier As String

        ' The path is split at backslashes into folder and file name, so "C:\docs\plan.pdf" gives
        ' "C:\docs" and "plan.pdf". The external routine receives these as separate byte buffers.
        aDossier = Split(sFicSrc, "\")
        sFichier = aDossier(UBound(aDossier))

        ReDim Preserve aDossier(UBound(aDossier) - 1)
        sDossier = Join(aDossier, "\")

        sRep = Environ("TEMP")
        tRep = StringToByte(sDossier)
        tRepDest = StringToByte(sRep)
        tFichierSrc = StringToByte(sFichier)
        VBMath.Randomize(DateAndTime.Timer)
        ' Rnd is seeded from the timer and scaled to 1..1000001 by CInt rounding, so a draw of 0.5
        ' names the output 500001.b64 in TEMP.
        sFichierDest = sRep & "\" & CInt((1000000 * Rnd()) + 1) & ".b64"
        tFichierDest = StringToByte(sFichierDest)

        ' The first element of each buffer is passed. The routine writes the compressed base64
        ' text to sFichierDest, which is read back next.
        Call FichierVersBase64Compressee(tRep(0), tFichierSrc(0), tRepDest(0), tFichierDest(0))

        ' lire le fichier zip compressé base 64 pour le retourner
        iFicDest = FreeFile()
        FileOpen(iFicDest, sFichierDest, OpenMode.Binary)
        ' Space pre-sizes the string to the file length because FileGet on a String in binary mode
        ' reads as many characters as the string holds.
        sFichierVal = Space(LOF(iFicDest))
        FileGet(iFicDest, sFichierVal)
        FileClose(iFicDest)

        ' Effacer le fichier temporaire (via kill)
        On Error Resume Next
        ' Errors are ignored here so that a missing temp file does not discard the result. The
        ' second file removed is a zip in TEMP named after the source file.
        Kill(sFichierDest)
        Kill(sRep & "\" & sFichier & ".zip")

        sCommunFichierVersB64 = sFichierVal

        Exit Function
        Resume Next

Err_sCommunFichierVersB64:
        Erreur("sCommunFichierVersB64", Err.Number, Err.Description)

    End Function


    ''' <summary>
    ''' Decodes compressed base64 text into a file under TEMP. The external routine writes the
    ''' created file name into the 1025-byte tPath buffer, capped by the length 1024 passed to it,
    ''' and the full path is returned. On error, Erreur is called and Nothing is returned.
    ''' </summary>
    Public Function sCommunB64VersFichier(ByRef sB64 As String) As String

        On Error GoTo Err_sCommunB64VersFichier

        Dim tB64() As Byte
        Dim tRep() As Byte
        Dim tPath(1024) As Byte
        Dim sPath As String
        Dim sFichier As String

        sPath = Environ("TEMP")
        tB64 = StringToByte(sB64)
        tRep = StringToByte(sPath)
        Call Base64CompresseeVersFichier(tB64(0), tRep(0), tPath(0), 1024)
        sFichier = byteToString(tPath)

        Return sPath & "\" & sFichier ' repertoire+fichier


Err_sCommunB64VersFichier:
        Erreur("sCommunB64VersFichier", Err.Number, Err.Description)

    End Function

    ''' <summary>
    ''' Writes decoded base64 text to repResult\NomFichier after loading chaineBase64VersFichier
    ''' from AttacheFichier.dll. The returned path is built from the arguments, not from the call's
    ''' outcome, and errors are reported under the label sCommunB64VersFichier.
    ''' </summary>
    Public Function sCommunB64NonCompresseVersFichier(ByRef NomFichier As String, ByRef repResult As String, ByRef sB64 As String) As String
        On Error GoTo Err_sCommunB64NonCompresseVersFichier

        Dim tB64() As Byte
        Dim tRep() As Byte
        Dim tFich() As Byte
        Dim sPath As String
        Dim sFich As String

        '/// creer le fichier resultant
        sFich = repResult
        tB64 = StringToByte(sB64)
        sPath = repResult & "\" & NomFichier
        tFich = StringToByte(sPath)
        tRep = StringToByte(sFich)

        'on charge la dll dans dll_attachefichier
        AttacheFichier.loadProcInDLL("AttacheFichier.dll", "chaineBase64VersFichier")

        'on appel la dll et on créé le fichier

        chaineBase64VersFichier(tB64(0), tFich(0), 1024)

        Return repResult & "\" & NomFichier ' repertoire+fichier


Err_sCommunB64NonCompresseVersFichier:
        Erreur("sCommunB64VersFichier", Err.Number, Err.Description)
    End Function


    '---------------------------------------------------------------------------------------
    ' Procedure : RemplacerCodeHtmlXml
    ' DateTime  : 22/02/2011 12:24
    ' Purpose   : Retourner la chaine passée en argument où ont été remplacés tous les codes
    '             HTML connus
    '---------------------------------------------------------------------------------------
    '
    Public Function RemplacerCodeHtmlXml(ByRef sChaine As String) As String

        Dim nIndice As Integer

        On Error GoTo Err_RemplacerCodeHtmlXml

        Dim sRetour As String
        Dim i As Integer
        Dim nNbSub As Integer

        ' The tables are built on the first call only, and nNbSub is their entry count.
        nNbSub = initialiserTableauxHTML(tCodeHTML, tCodeAccents)
        i = InStr(sChaine, "&")
        sRetour = sChaine
        ' Each pass replaces one table entry everywhere in the string. The loop stops once no "&"
        ' remains at or after the last found position, or once every entry has been tried. For
        ' example, "&eacute;t&eacute;" becomes "été", and "&amp;lt;" becomes "&lt;", not "<",
        ' because "&amp;" is handled last.
        Do While (i > 0) And (nIndice < nNbSub)
            sRetour = Replace(sRetour, tCodeHTML(nIndice), tCodeAccents(nIndice))
            nIndice += 1
            i = InStr(i, sRetour, "&")
        Loop

        RemplacerCodeHtmlXml = sRetour

        Exit Function

Err_RemplacerCodeHtmlXml:
        ' On error the untouched input is returned.
        RemplacerCodeHtmlXml = sChaine
        Erreur("RemplacerCodeHtmlXml", Err.Number, Err.Description)

    End Function

    '---------------------------------------------------------------------------------------
    ' Procedure : initialiserTableauxHTML
    ' DateTime  : 22/02/2011 16:36
    ' Purpose   : Remplir les tableaux de correspondances HTML - Accentués
    '---------------------------------------------------------------------------------------
    '
    Public Function initialiserTableauxHTML(ByRef tHTML() As String, ByRef tAccents() As String) As Integer

        ' When tHTML is Nothing, UBound raises and the handler label doubles as the initialisation
        ' entry point, so the first call fills the tables.
        On Error GoTo Init_TableauxHTML

        initialiserTableauxHTML = UBound(tHTML)
        ' A non-zero bound means the tables were already filled, and the count is returned
        ' unchanged.
        If initialiserTableauxHTML <> 0 Then
            Exit Function
        End If

Init_TableauxHTML:
        ' ReDim Preserve on an unset array creates a single empty slot for ajouterCodageHTML to
        ' fill.
        ReDim Preserve tHTML(0)
        ReDim Preserve tAccents(0)

        ajouterCodageHTML("&quot;", tHTML, Chr(34), tAccents)

        ajouterCodageHTML("&apos;", tHTML, Chr(39), tAccents)

        ajouterCodageHTML("&lt;", tHTML, Chr(60), tAccents)

        ajouterCodageHTML("&gt;", tHTML, Chr(62), tAccents)

        ajouterCodageHTML("&nbsp;", tHTML, ChrW(160), tAccents)

        ajouterCodageHTML("&copy;", tHTML, ChrW(169), tAccents)

        ' Both &laquo; and &raquo; map to a straight double quote, not to guillemets.
        ajouterCodageHTML("&laquo;", tHTML, Chr(34), tAccents)

        ajouterCodageHTML("&deg;", tHTML, ChrW(176), tAccents)

        ajouterCodageHTML("&acute;", tHTML, ChrW(180), tAccents)

        ajouterCodageHTML("&raquo;", tHTML, Chr(34), tAccents)

        ajouterCodageHTML("&Agrave;", tHTML, ChrW(192), tAccents)

        ajouterCodageHTML("&Acirc;", tHTML, ChrW(194), tAccents)

        ajouterCodageHTML("&AElig;", tHTML, ChrW(198), tAccents)

        ajouterCodageHTML("&Ccedil;", tHTML, ChrW(199), tAccents)

        ajouterCodageHTML("&Egrave;", tHTML, ChrW(200), tAccents)

        ajouterCodageHTML("&Eacute;", tHTML, ChrW(201), tAccents)

        ajouterCodageHTML("&Ecirc;", tHTML, ChrW(202), tAccents)

        ajouterCodageHTML("&Euml;", tHTML, ChrW(203), tAccents)

        ajouterCodageHTML("&Icirc;", tHTML, ChrW(206), tAccents)

        ajouterCodageHTML("&Iuml;", tHTML, ChrW(207), tAccents)

        ajouterCodageHTML("&Ocirc;", tHTML, ChrW(212), tAccents)

        ajouterCodageHTML("&Ouml;", tHTML, ChrW(214), tAccents)

        ajouterCodageHTML("&Ugrave;", tHTML, ChrW(217), tAccents)

        ajouterCodageHTML("&Ucirc;", tHTML, ChrW(219), tAccents)

        ajouterCodageHTML("&Uuml;", tHTML, ChrW(220), tAccents)

        ajouterCodageHTML("&agrave;", tHTML, ChrW(224), tAccents)

        ajouterCodageHTML("&acirc;", tHTML, ChrW(226), tAccents)

        ajouterCodageHTML("&aelig;", tHTML, ChrW(230), tAccents)

        ajouterCodageHTML("&ccedil;", tHTML, ChrW(231), tAccents)

        ajouterCodageHTML("&egrave;", tHTML, ChrW(232), tAccents)

        ajouterCodageHTML("&eacute;", tHTML, ChrW(233), tAccents)

        ajouterCodageHTML("&ecirc;", tHTML, ChrW(234), tAccents)

        ajouterCodageHTML("&euml;", tHTML, ChrW(235), tAccents)

        ajouterCodageHTML("&icirc;", tHTML, ChrW(238), tAccents)

        ajouterCodageHTML("&iuml;", tHTML, ChrW(239), tAccents)

        ajouterCodageHTML("&ocirc;", tHTML, ChrW(244), tAccents)

        ajouterCodageHTML("&ouml;", tHTML, ChrW(246), tAccents)

        ajouterCodageHTML("&ugrave;", tHTML, ChrW(249), tAccents)

        ajouterCodageHTML("&ucirc;", tHTML, ChrW(251), tAccents)

        ajouterCodageHTML("&uuml;", tHTML, ChrW(252), tAccents)

        ajouterCodageHTML("&OElig;", tHTML, ChrW(338), tAccents)

        ajouterCodageHTML("&oelig;", tHTML, ChrW(339), tAccents)

        ajouterCodageHTML("&ndash;", tHTML, ChrW(8211), tAccents)

        ajouterCodageHTML("&mdash;", tHTML, ChrW(8212), tAccents)

        ajouterCodageHTML("&rsquo;", tHTML, ChrW(8217), tAccents)

        ajouterCodageHTML("&ellips;", tHTML, ChrW(8230), tAccents)

        ajouterCodageHTML("&euro;", tHTML, ChrW(8364), tAccents)

        ' &amp; must stay last. Replacing it earlier would create new "&" sequences that later
        ' entries would then decode a second time.
        ajouterCodageHTML("&amp;", tHTML, Chr(38), tAccents)


        ' After the 48 pairs added above, UBound is 48, because the spare last slot is not counted
        ' as an entry.
        Return UBound(tHTML)

    End Function

    ''' <summary>
    ''' Writes into the spare last slot, then grows both arrays by one. UBound therefore always
    ''' equals the number of pairs stored, and the two arrays stay aligned.
    ''' </summary>
    Private Sub ajouterCodageHTML(ByRef cHTML As String, ByRef tHTML() As String, ByRef cAccent As String, ByRef tAccents() As String)

        tHTML(UBound(tHTML)) = cHTML
        ReDim Preserve tHTML(UBound(tHTML) + 1)

        tAccents(UBound(tAccents)) = cAccent
        ReDim Preserve tAccents(UBound(tAccents) + 1)
    End Sub

    '---------------------------------------------------------------------------------------
    ' Procedure : DDC_RelancerDDC
    ' DateTime  : 10/02/2016 11:23
    ' Purpose   : Permet d'appeler le DDC (arrêt du Nav et relancement du DDC)
    '---------------------------------------------------------------------------------------
    '
    Public Function DDC_RelancerDDC(ByRef tParam() As Object, ByRef oFlex As AxShockwaveFlashObjects.AxShockwaveFlash) As Object

        ' tParam needs at least four elements, read in the order sIDSession_RD, sRefSession_RD,
        ' sDossier_RD, sEcran_RD.
        On Error GoTo Err_DDC_RelancerDDC

        Dim sIDSession_RD As String
        Dim sRefSession_RD As String
        Dim sDossier_RD As String
        Dim sEcran_RD As String

        sIDSession_RD = tParam(0)
        sRefSession_RD = tParam(1)
        sDossier_RD = tParam(2)
        sEcran_RD = tParam(3)

        ' Starts a new instance of this same executable, with the values joined into an -ARGS
        ' string. Shell returns the process id, and only when it is positive are the shared
        ' G_ApOraSession, G_ApCourrier and G_ApTableur references released. No return value is
        ' assigned, so callers receive Nothing.
        If Shell(My.Application.Info.DirectoryPath & "\" & My.Application.Info.AssemblyName & ".exe -ARGS identifiant=" & sIDSession_RD & "&motDePasse=" & sRefSession_RD & "&dossierEnCours=" & sDossier_RD & "&ecranEnCours=" & sEcran_RD, AppWinStyle.NormalFocus) > 0 Then ' lancement de DDC
            G_ApOraSession = Nothing
            G_ApCourrier = Nothing
            G_ApTableur = Nothing
        End If


        Exit Function

Err_DDC_RelancerDDC:
        ' Errors, including a failed Shell, are reported through Erreur.
        Erreur("DDC_RelancerDDC", Err.Number, Err.Description)
    End Function


End Module
