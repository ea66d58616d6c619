Option Strict Off
Option Explicit On

Imports System.Drawing.Printing
Imports VB = Microsoft.VisualBasic
Imports VB6 = Microsoft.VisualBasic.Compatibility.VB6

Module Mdl_CourrierExterne

    ''' <summary>
    ''' Mode value passed to _lopen by tailleFichier so the file is opened for reading only.
    ''' </summary>
    Public Const OF_READ As Integer = 0
    Public Declare Function lOpen Lib "kernel32" Alias "_lopen" (ByVal lpPathName As String, ByVal iReadWrite As Integer) As Integer
    Public Declare Function lclose Lib "kernel32" Alias "_lclose" (ByVal hFile As Integer) As Integer

    ''' <summary>
    ''' GetFileSize returns the low 32 bits of the size and writes the high 32 bits into
    ''' lpFileSizeHigh; tailleFichier returns just the low part.
    ''' </summary>
    Public Declare Function GetFileSize Lib "kernel32" (ByVal hFile As Integer, ByRef lpFileSizeHigh As Integer) As Integer
    ''' <summary>
    ''' The ANSI entry point CreateFileA is declared, so the path string is marshalled as ANSI text.
    ''' </summary>
    Public Declare Function CreateFile Lib "kernel32" Alias "CreateFileA" (ByVal lpFileName As String, ByVal dwDesiredAccess As Integer, ByVal dwShareMode As Integer, ByVal lpSecurityAttributes As Integer, ByVal dwCreationDisposition As Integer, ByVal dwFlagsAndAttributes As Integer, ByVal hTemplateFile As Integer) As Integer
    ''' <summary>
    ''' Converts a FILETIME expressed in local time into UTC, the form in which Windows stores file
    ''' times.
    ''' </summary>
    Public Declare Function LocalFileTimeToFileTime Lib "kernel32" (ByRef lpLocalFileTime As FILETIME, ByRef lpFileTime As FILETIME) As Integer
    ''' <summary>
    ''' SetFileDateTime passes 0 for the two middle pointers, so creation and last-access times stay
    ''' unchanged and only the last-write time is set.
    ''' </summary>
    Public Declare Function SetFileTime Lib "kernel32" (ByVal hFile As Integer, ByVal MullP As Integer, ByVal NullP2 As Integer, ByRef lpLastWriteTime As FILETIME) As Integer
    Public Declare Function SystemTimeToFileTime Lib "kernel32" (ByRef lpSystemTime As SYSTEMTIME, ByRef lpFileTime As FILETIME) As Integer
    Public Declare Function CloseHandle Lib "kernel32" (ByVal hObject As Integer) As Integer

    ''' <summary>
    ''' These values are used by SetFileDateTime's CreateFile call: write access, open only a file
    ''' that already exists, and let other handles keep reading or writing it meanwhile.
    ''' </summary>
    Public Const GENERIC_WRITE As Integer = &H40000000
    Public Const OPEN_EXISTING As Short = 3
    Public Const FILE_SHARE_READ As Short = 1
    Public Const FILE_SHARE_WRITE As Short = 2

    ''' <summary>
    ''' Win32 layout of a 64-bit file time split into two 32-bit halves; the field order must match
    ''' because the structure is passed ByRef to the API.
    ''' </summary>
    Public Structure FILETIME
        Dim dwLowDate As Integer
        Dim dwHighDate As Integer
    End Structure

    ''' <summary>
    ''' Eight 16-bit fields in the exact Win32 order; reordering them would corrupt the data passed
    ''' to SystemTimeToFileTime.
    ''' </summary>
    Public Structure SYSTEMTIME
        Dim wYear As Short
        Dim wMonth As Short
        Dim wDayOfWeek As Short
        Dim wDay As Short
        Dim wHour As Short
        Dim wMinute As Short
        Dim wSecond As Short
        Dim wMillisecs As Short
    End Structure

    ''' <summary>
    ''' Converts each element of tParam to String (implicit conversion under Option Strict Off) and
    ''' hands a copy of the result to G_ApCourrier.BookMarksValues.
    ''' </summary>
    Sub DDC_CourrierValeursSignets(ByRef tParam() As Object)
        On Error GoTo gestion_erreur

        Dim t_sBookMark() As String, i As Integer

        ' ReDim to UBound(tParam) keeps the same element count, e.g. three parameters give indices
        ' 0 to 2.
        ReDim t_sBookMark(UBound(tParam))
        For i = 0 To UBound(t_sBookMark) Step 1
            t_sBookMark(i) = tParam(i)
        Next i

        G_ApCourrier.BookMarksValues = CType(VB6.CopyArray(t_sBookMark), String())

        Exit Sub

gestion_erreur:
        Erreur("DDC_CourrierMajSignets", Err.Number, Err.Description)

    End Sub

    ''' <summary>
    ''' Only tParam(1) is read: it is split into merge-field values, while the bookmark values are
    ''' set to a copy of the bookmark names themselves.
    ''' </summary>
    Sub DDC_CourrierValeursChamps(ByRef tParam() As Object)
        On Error GoTo gestion_erreur

        ' E.g. "a" & G_SEPARATEUR3 & "b" yields {"a", "b"}; an empty string yields a single empty
        ' element.
        Dim tMergeFieldsValues() As String = Split(CStr(tParam(1)), G_SEPARATEUR3)

        G_ApCourrier.MergeFieldsValues = CType(VB6.CopyArray(tMergeFieldsValues), String())
        G_ApCourrier.BookMarksValues = CType(VB6.CopyArray(G_ApCourrier.BookMarks), String())

        Exit Sub

gestion_erreur:
        Erreur("DDC_CourrierMajValeursChamps", Err.Number, Err.Description)

    End Sub

    ''' <summary>
    ''' Reads directory, mask, subdirectory, extension and extension list from tParam indices 0, 1,
    ''' 2, 3 and 5, builds the template list through sCommunListeModele and returns its first
    ''' element to Flash.
    ''' </summary>
    Sub DDC_CourrierListeModele(ByRef tParam() As Object, ByRef oFlex As AxShockwaveFlashObjects.AxShockwaveFlash)
        On Error GoTo gestion_erreur

        Dim flashVars As String
        Dim sRepertoire As String
        Dim sMasque As String
        Dim sSousRep As String
        Dim sExt As String
        Dim sExtensions As String
        Dim tListeModeles() As String
        Dim sListeModeles() As String
        Dim _tReturn(3) As String

        ' With one element or none, the sub returns without replying; fewer than six elements make
        ' tParam(5) fail, and the handler reports it.
        If UBound(tParam) <= 0 Then Exit Sub

        sRepertoire = tParam(0)
        sMasque = tParam(1)
        sSousRep = tParam(2)
        sExt = tParam(3)
        sExtensions = tParam(5)

        tListeModeles = sCommunListeModele(sRepertoire, sMasque, sSousRep, sExt, G_ApCourrier.ExtensionListeModeles, sExtensions, False)

        sListeModeles = tListeModeles

        _tReturn(0) = "DDC_CourrierListeModele"
        ' Only element 0 of the list goes back; slots 2 and 3 are empty in both branches.
        _tReturn(1) = sListeModeles(0)

        If sListeModeles(0) <> "" Then
            _tReturn(2) = ""
            _tReturn(3) = ""
        Else
            _tReturn(2) = ""
            _tReturn(3) = ""
        End If

        oFlex.SetReturnValue(sSetReturnValueXML(_tReturn))

        Exit Sub

gestion_erreur:
        Erreur("DDC_CourrierListeModele", Err.Number, Err.Description)

    End Sub

    ''' <summary>
    ''' Opens the template in the editor, scans its merge fields and bookmarks and returns their
    ''' names, plus any fusion-object data, to Flash; HTML files are handed to
    ''' DDC_CourrierHtmlOuvrir instead.
    ''' </summary>
    Sub DDC_CourrierInitialiser(ByRef tParam() As Object, ByRef oFlex As AxShockwaveFlashObjects.AxShockwaveFlash)
        On Error GoTo gestion_erreur

        Dim sFichier As String
        Dim tReturn() As String
        Dim tChampsValeurs(-1) As String, tChampsCommentaires(-1) As String, tChampsTexteInfo(-1) As String
        Dim tIdFusions(-1) As String, tIdGroupes(-1) As String

        'Courrier A Fusionner
        If tParam(0) <> "" Then
            sFichier = tParam(0)

            ' The extension test is case-insensitive, so "LETTRE.HTML" and "a.htm" both take the
            ' HTML path and skip everything below.
            If LCase(Right(sFichier, 5)) = ".html" Or LCase(Right(sFichier, 4)) = ".htm" Then
                DDC_CourrierHtmlOuvrir(tParam, oFlex)
                Exit Sub
            End If


            ' The editor is opened before the document is loaded into it, then minimized once
            ' loading is done.
            G_ApCourrier.OpenEditor()
            G_ApCourrier.OpenDocument(sFichier)
            G_ApCourrier.MinimizeEditor()

            ' The result of the True scan is kept in G_MergeFieldIncludeText, which
            ' DDC_CourrierCommun reads later to decide whether to unlink and rescan before
            ' merging; a second scan with False runs only when it is False.
            G_ApCourrier.G_MergeFieldIncludeText = G_ApCourrier.FindMergeFields(True)
            If G_ApCourrier.G_MergeFieldIncludeText = False Then
                G_ApCourrier.FindMergeFields(False)
            End If
            G_ApCourrier.FindBookMarks()

            ' Ten slots (0 to 9); slot 9 stays Nothing unless trouverFusionObject returns True.
            ReDim tReturn(9)

            tReturn(0) = "DDC_CourrierValeursChampsSignets"
            tReturn(1) = Join(G_ApCourrier.MergeFields, G_SEPARATEUR3)
            tReturn(2) = Join(G_ApCourrier.BookMarks, G_SEPARATEUR3)
            tReturn(3) = ""
            tReturn(4) = ""
            tReturn(5) = ""
            tReturn(6) = ""
            tReturn(7) = ""
            tReturn(8) = ""

            ' The five arrays start empty; when the call returns True their contents are joined
            ' with ";" into slots 3 to 7.
            If G_ApCourrier.trouverFusionObject(tIdGroupes, tIdFusions, tChampsValeurs, tChampsCommentaires, tChampsTexteInfo) Then
                tReturn(3) = Join(tIdGroupes, ";")
                tReturn(3) = Join(tIdFusions, ";")
                tReturn(4) = Join(tIdGroupes, ";")
                tReturn(5) = Join(tChampsValeurs, ";")
                tReturn(6) = Join(tChampsCommentaires, ";")
                tReturn(7) = Join(tChampsTexteInfo, ";")
                tReturn(8) = ""
                tReturn(9) = ""
            End If

            ' A reply is sent only when tParam(0) names a file; an empty name ends the call with
            ' no reply.
            oFlex.SetReturnValue(sSetReturnValueXML(tReturn))
        End If

        Exit Sub

gestion_erreur:
        Erreur("DDC_CourrierInitialiser", Err.Number, Err.Description)

    End Sub

    ''' <summary>
    ''' Splits the five ";"-separated lists from the map side, passes them to remplacerFusionObject
    ''' to update the document, then echoes the five raw strings back to Flash.
    ''' </summary>
    Sub Retour_SIG_FusionCartoParcelle(ByRef tParam() As Object, ByRef oFlex As AxShockwaveFlashObjects.AxShockwaveFlash)
        On Error GoTo gestion_erreur

        Dim tValue() As String
        Dim tChampsLibResult() As String
        Dim tIdFusion() As String
        Dim tIdGroupes() As String
        Dim tChampsValeur() As String
        Dim tChampsCommentaire() As String
        Dim tChampsTexteInfo() As String
        Dim i As Integer

        If tParam(0) <> "" Then

            'Retour carto
            tChampsLibResult = Split(tParam(0), ";")
            ' Splitting on ";" means a value that itself contains ";" becomes two entries.
            tIdGroupes = Split(tParam(1), ";")
            tIdFusion = Split(tParam(2), ";")
            tChampsValeur = Split(tParam(3), ";")
            tChampsCommentaire = Split(tParam(4), ";")


            ' ReDim Preserve on an unallocated array simply allocates eight slots (0 to 7).
            ReDim Preserve tValue(7)

            tValue(0) = "Retour_SIG_FusionCartoParcelle"
            tValue(1) = tParam(0)
            tValue(2) = tParam(1)
            tValue(3) = tParam(2)
            tValue(4) = tParam(3)
            tValue(5) = tParam(4)
            tValue(6) = ""
            tValue(7) = ""

            ' The document is updated before the reply is sent, so Flash receives the echo only
            ' after the replacement has run.
            Call G_ApCourrier.remplacerFusionObject(tChampsLibResult, tIdGroupes, tIdFusion, tChampsValeur, tChampsCommentaire)

            oFlex.SetReturnValue(sSetReturnValueXML(tValue))

        End If

        Exit Sub

        Resume Next

gestion_erreur:
        Erreur("Retour_SIG_FusionCartoParcelle", Err.Number, Err.Description)

    End Sub


    ''' <summary>
    ''' Shared body for open, attach, mail, print and deferred print. tParam(6) and tParam(7) carry
    ''' field and bookmark values, tParam(4) a number, and tParam(5) an optional follow-up action.
    ''' If include text or bookmark insertion changes the document, the refreshed names are returned
    ''' and no merge runs; otherwise the merge named by typeFusionCourrier runs and its result may
    ''' be moved to TEMP and attached in base64.
    ''' </summary>
    Sub DDC_CourrierCommun(ByRef typeFusionCourrier As String, ByRef tParam() As Object, ByRef oFlex As AxShockwaveFlashObjects.AxShockwaveFlash, Optional ByRef fermerPourAttacher As Boolean = False)
        On Error GoTo gestion_erreur


        Dim flashVars As String
        Dim tChampsValeurs() As String
        Dim tSignetsValeurs() As String
        Dim tReturn(4) As String
        Dim sFichier As String = ""
        Dim sTempFileName As String
        Dim sNewDest As String
        Dim sTempFullName As String
        Dim i As Integer

        ' Uses the same separator DDC_CourrierInitialiser used to join the names, so the values
        ' follow the order of MergeFields and BookMarks.
        tChampsValeurs = Split(CStr(tParam(6)), G_SEPARATEUR3)
        tSignetsValeurs = Split(CStr(tParam(7)), G_SEPARATEUR3)

        ' Clone gives the properties their own arrays, separate from these locals.
        G_ApCourrier.MergeFieldsValues = tChampsValeurs.Clone()
        G_ApCourrier.BookMarksValues = tSignetsValeurs.Clone()

        ' Implicit conversion: a non-numeric tParam(4) raises an error here, which the handler
        ' reports under typeFusionCourrier.
        Dim fusionTexteInfo As Integer = tParam(4)

        ' Or evaluates both operands, so InsertBookMarksValues runs even when
        ' G_MergeFieldIncludeText is already True.
        If G_ApCourrier.G_MergeFieldIncludeText Or G_ApCourrier.InsertBookMarksValues() Then

            ' After unlinking, the document content has changed, so fields and bookmarks are
            ' rescanned and their new names are sent instead of merging; clearing the flag lets
            ' the next call reach the merge unless bookmark insertion again returns True.
            G_ApCourrier.UnlinkIncludeText()

            Call G_ApCourrier.FindMergeFields(False)

            G_ApCourrier.FindBookMarks()

            tReturn(0) = "DDC_CourrierValeursChampsSignets"
            tReturn(1) = Join(G_ApCourrier.MergeFields, G_SEPARATEUR3)
            tReturn(2) = Join(G_ApCourrier.BookMarks, G_SEPARATEUR3)
            tReturn(3) = ""
            tReturn(4) = ""

            G_ApCourrier.G_MergeFieldIncludeText = False

            oFlex.SetReturnValue(sSetReturnValueXML(tReturn))
            Exit Sub
        End If

        Dim fermerCourrier As Boolean

        ' tParam(5) is read only when there are at least six elements; "DDC_AttFicAttacher" there,
        ' or the attach flag, makes the merged document close and move to TEMP.
        If UBound(tParam) > 4 Then
            If tParam(5) = "DDC_AttFicAttacher" Or fermerPourAttacher = True Then
                fermerCourrier = True
            End If
        End If

        ' Any other type name runs no merge and leaves sFichier as "".
        Select Case typeFusionCourrier

            Case "DDC_CourrierOuvrir", "DDC_CourrierAttacher"
                sFichier = G_ApCourrier.MailMergeOpen(True, fermerCourrier Or fermerPourAttacher)

            Case "DDC_CourrierMail"
                sFichier = G_ApCourrier.MailMergeMail(True, fermerCourrier Or fermerPourAttacher)

            Case "DDC_CourrierImprimer"
                ' tParam(4) is converted to Integer as the first argument; the editor is closed
                ' right after printing.
                sFichier = G_ApCourrier.MailMergePrint(CInt(tParam(4)), True, False, fermerCourrier Or fermerPourAttacher)
                G_ApCourrier.CloseEditor()

            Case "DDC_CourrierImpressionDifferee"
                ' E.g. tParam(0)="lettre.docx", 1="A", 2="B", 3="C", 4="2" gives
                ' "lettre_B_2_C_A.docx"; only the first two dot-separated parts of tParam(0) are
                ' used.
                sFichier = G_ApCourrier.MailMergeSave(Split(CStr(tParam(0)), ".")(0) & "_" & tParam(2) & "_" & tParam(4) & "_" & tParam(3) & "_" & tParam(1) & "." & Split(CStr(tParam(0)), ".")(1), fermerCourrier Or fermerPourAttacher)

        End Select

        Dim tFirstParam() As String

        ' Closing path: builds a timestamped name, closes the document, renames the merged file
        ' inside TEMP and appends its name, full path and base64 content to tParam.
        If fermerCourrier Or fermerPourAttacher Then
            'Pour basculer le courrier final dans le repertoire TEMP de WINDOWS
            Dim TypeCourrier As String = tParam(3)
            Dim Numdossier As String = tParam(7)
            ' Removes the extension and appends "-date-time" with "/" and ":" replaced by "-", so
            ' names built from culture-dependent date and time text stay valid file names.
            sTempFileName = Replace(sFichier, "." & Split(sFichier, ".")(UBound(Split(sFichier, "."))), "") & "-" & Replace(CStr(Today()), "/", "-") & "-" & Replace(CStr(TimeOfDay()), ":", "-")
            ' The document is closed first so the editor releases the file before Rename.
            Call G_ApCourrier.CloseDocument(True)
            ' The merged file is taken from TEMP under the name the merge call returned.
            sTempFullName = Environ("TEMP") & "\" & sFichier
            ' A leftover file with the target name is deleted with errors ignored (it is usually
            ' absent); the handler is restored so a failing Rename is still reported.
            On Error Resume Next
            Kill(Environ("TEMP") & "\" & sTempFileName & "." & Split(sFichier, ".")(UBound(Split(sFichier, "."))))
            On Error GoTo gestion_erreur
            Rename(sTempFullName, Environ("TEMP") & "\" & sTempFileName & "." & Split(sFichier, ".")(UBound(Split(sFichier, "."))))
            ' Writes go to UBound-3 to UBound-1: for an eight-element tParam (UBound 7) the name,
            ' path and content land at indices 7, 8 and 9, and index 10 stays Nothing.
            ReDim Preserve tParam(UBound(tParam) + 3)
            tParam(UBound(tParam) - 3) = sTempFileName & "." & Split(sFichier, ".")(UBound(Split(sFichier, ".")))
            tParam(UBound(tParam) - 2) = Environ("TEMP") & "\" & sTempFileName & "." & Split(sFichier, ".")(UBound(Split(sFichier, ".")))
            ' The content of the renamed file, encoded by encodeBase64, travels back to Flash
            ' inside the reply.
            tParam(UBound(tParam) - 1) = encodeBase64(GetFileData(tParam(UBound(tParam) - 2)))
        Else
            ReDim Preserve tParam(UBound(tParam) + 3)
            tParam(UBound(tParam) - 3) = ""
            tParam(UBound(tParam) - 2) = ""
            tParam(UBound(tParam) - 1) = ""
        End If

        ' Slot 0 holds the type name and slots 1 to UBound hold tParam(0) to tParam(UBound-1);
        ' e.g. UBound 10 gives slots 0 to 12, with 11 and 12 set to "" and tParam(10) not copied.
        ReDim tFirstParam(UBound(tParam) + 2)
        tFirstParam(0) = typeFusionCourrier
        For i = 1 To UBound(tParam)
            tFirstParam(i) = tParam(i - 1)
        Next
        tFirstParam(i) = ""
        tFirstParam(i + 1) = ""
        oFlex.SetReturnValue(sSetReturnValueXML(tFirstParam))

        Exit Sub


        Resume Next
gestion_erreur:
        Erreur(typeFusionCourrier, Err.Number, Err.Description)

    End Sub

    ''' <summary>
    ''' The flag only selects the name "DDC_CourrierAttacher"; both names run MailMergeOpen, and the
    ''' flag also forces closing and transfer to TEMP.
    ''' </summary>
    Sub DDC_CourrierOuvrir(ByRef tParam() As Object, ByRef oFlex As AxShockwaveFlashObjects.AxShockwaveFlash, Optional ByRef fermerPourAttacher As Boolean = False)
        If Not fermerPourAttacher Then
            DDC_CourrierCommun("DDC_CourrierOuvrir", tParam, oFlex, fermerPourAttacher)
        Else
            DDC_CourrierCommun("DDC_CourrierAttacher", tParam, oFlex, fermerPourAttacher)
        End If
    End Sub

    ''' <summary>
    ''' The name passed is used for the merge selection, the reply header and the error label.
    ''' </summary>
    Sub DDC_CourrierMail(ByRef tParam() As Object, ByRef oFlex As AxShockwaveFlashObjects.AxShockwaveFlash)
        DDC_CourrierCommun("DDC_CourrierMail", tParam, oFlex)
    End Sub

    Sub DDC_CourrierImprimer(ByRef tParam() As Object, ByRef oFlex As AxShockwaveFlashObjects.AxShockwaveFlash)
        DDC_CourrierCommun("DDC_CourrierImprimer", tParam, oFlex)
    End Sub

    Sub DDC_CourrierImpressionDifferee(ByRef tParam() As Object, ByRef oFlex As AxShockwaveFlashObjects.AxShockwaveFlash)
        DDC_CourrierCommun("DDC_CourrierImpressionDifferee", tParam, oFlex)
    End Sub

    ''' <summary>
    ''' tParam is ignored; the dialog is passed to ChoicePrint.
    ''' </summary>
    Sub DDC_ChoixImprimante(ByRef tParam() As Object, ByRef oCommonDialog As PrintDialog)
        On Error GoTo gestion_erreur

        Call G_ApCourrier.ChoicePrint(oCommonDialog)
        Exit Sub

gestion_erreur:
        Erreur("DDC_ChoixImprimante", Err.Number, Err.Description)

    End Sub

    ''' <summary>
    ''' Lets the user pick a template and pushes "directory" &amp; G_SEPARATEUR2 &amp; "name" to
    ''' Flash through DDC_EnvoyerChaineVersFlex rather than through a return value.
    ''' </summary>
    Sub DDC_CourrierChoixModele(ByRef tParam() As Object, ByRef oFlex As AxShockwaveFlashObjects.AxShockwaveFlash)
        On Error GoTo gestion_erreur

        Dim tFile() As String
        Dim sFile As String
        Dim sFichier As String
        Dim tReturn(2) As String
        Dim fullFileName As String
        Dim flashVars As String
        Dim sFunctionName As String

        fullFileName = G_ApCourrier.ChoiceFile()

        If fullFileName <> "" Then
            tFile = Split(fullFileName, "\")
            sFichier = tFile(UBound(tFile))
            ' Mid keeps everything before the file name, trailing backslash included:
            ' "C:\modeles\a.doc" gives "C:\modeles\" and "a.doc".
            sFile = Mid(fullFileName, 1, Len(fullFileName) - Len(sFichier))

            tReturn(0) = sFile & G_SEPARATEUR2 & sFichier
            tReturn(1) = ""
            tReturn(2) = ""

            sFunctionName = "DDC_CourrierChoixModele"
            flashVars = sInvokeFlashXML(sFunctionName, tReturn)
            DDC_EnvoyerChaineVersFlex(flashVars)
        End If

        Exit Sub

gestion_erreur:

        'Si on est en mode web, il faut enlever la http de la ligne suivante
        If Left(G_Courrier_RepertoireModele, 4) = "http" Then
            G_Courrier_RepertoireModele = My.Application.Info.DirectoryPath
            Resume Next
        End If

        Erreur("DDC_CourrierChoixModele", Err.Number, Err.Description)

    End Sub
    ''' <summary>
    ''' Echoes tParam shifted by one with the name in slot 0; e.g. three parameters give slots 0 to
    ''' 4, slots 1 and 2 copied from tParam(0) and tParam(1), slots 3 and 4 "", and tParam(2) not
    ''' copied.
    ''' </summary>
    Sub DDC_CourrierAttenteLister(ByRef tParam() As Object, ByRef oFlex As AxShockwaveFlashObjects.AxShockwaveFlash)
        On Error GoTo gestion_erreur

        Dim tReturn() As String
        Dim i As Integer

        ReDim tReturn(UBound(tParam) + 2)
        tReturn(0) = "DDC_CourrierAttenteLister"

        For i = 1 To UBound(tParam)
            tReturn(i) = tParam(i - 1)
        Next
        tReturn(i) = ""
        tReturn(i + 1) = ""

        oFlex.SetReturnValue(sSetReturnValueXML(tReturn))

        Exit Sub

gestion_erreur:
        Erreur("DDC_CourrierAttenteLister", Err.Number, Err.Description)

    End Sub

    Sub DDC_CourrierAttenteImprimer(ByRef tParam() As Object, ByRef oFlex As AxShockwaveFlashObjects.AxShockwaveFlash)
        On Error GoTo gestion_erreur

        Exit Sub

gestion_erreur:
        Erreur("DDC_CourrierAttenteImprimer", Err.Number, Err.Description)

    End Sub

    ''' <summary>
    ''' Writes a file into the cache folder courriers\tParam(1) under the application directory
    ''' through sCommunB64NonCompresseVersFichier, stamps it with the date in tParam(3) and replies
    ''' with the cache paths.
    ''' </summary>
    Sub DDC_CourrierCacher(ByRef tParam() As Object, ByRef oFlex As AxShockwaveFlashObjects.AxShockwaveFlash)
        'copie du fichier dans un répertoire pour sa mise en cache
        'création du répertoire s'il n'existe pas
        Dim sRepDest As String = My.Application.Info.DirectoryPath & "\" & nettoyerNomRepertoire(myDDC_MDI.ApplicationName) & "\courriers"
        On Error Resume Next
        ' Removes the env_prod folder recursively; errors such as an absent folder are ignored
        ' under Resume Next.
        System.IO.Directory.Delete(My.Application.Info.DirectoryPath & "\env_prod", True)
        MkDir(sRepDest)
        Dim sDirectoryName As String
        sDirectoryName = sRepDest & "\" & tParam(1)
        ' The subfolder is created only if tParam(1) and tParam(0) together resolve inside
        ' sRepDest, so a value such as "..\x" is refused.
        Dim bCheminValide As Boolean = bCheminDansRepertoire(sDirectoryName & "\" & CStr(tParam(0)), sRepDest)
        If bCheminValide Then MkDir(sDirectoryName)
        On Error GoTo gestion_erreur
        ' Raising after the handler is restored sends a refused path to the error report before
        ' any file is written.
        If Not bCheminValide Then Err.Raise(75)
        Dim sLocalRepN As String
        Dim sLocalName As String = tParam(2)
        Dim sNewDest As String = tParam(0)
        sLocalRepN = sCommunB64NonCompresseVersFichier(sNewDest, sDirectoryName, sLocalName)

        ' The stored date is what DDC_CourrierCacheComparer later reads back through dateFichier
        ' to decide whether the cache is current.
        SetFileDateTime(sLocalRepN, tParam(3))

        Dim tReturn(5) As String
        tReturn(0) = "DDC_CourrierCacher"
        tReturn(1) = tParam(0)
        tReturn(2) = sDirectoryName
        tReturn(3) = sLocalRepN
        tReturn(4) = ""
        tReturn(5) = ""
        oFlex.SetReturnValue(sSetReturnValueXML(tReturn))

        Exit Sub

gestion_erreur:
        Erreur("DDC_CourrierCacher", Err.Number, Err.Description)
    End Sub

    ''' <summary>
    ''' Slot 5 returns the cache folder only when the cached file exists and matches both the size
    ''' in tParam(3) and the date text in tParam(2); otherwise it stays "".
    ''' </summary>
    Sub DDC_CourrierCacheComparer(ByRef tParam() As Object, ByRef oFlex As AxShockwaveFlashObjects.AxShockwaveFlash)
        Dim sRepDest As String = My.Application.Info.DirectoryPath & "\" & nettoyerNomRepertoire(myDDC_MDI.ApplicationName) & "\courriers\"
        ' Resume Next covers the rest of the sub, so a failing check continues with the next
        ' statement instead of stopping the reply.
        On Error Resume Next

        ' Si le fichier a changé de taille ou de date, il faut le recopier en cache
        Dim tReturn(8) As String
        tReturn(0) = "DDC_CourrierCacheComparer"
        tReturn(1) = tParam(0)
        tReturn(2) = tParam(1)
        tReturn(3) = tParam(2)
        tReturn(4) = tParam(3)
        tReturn(5) = ""
        tReturn(6) = ""
        tReturn(7) = ""
        Dim flashVars As String
        Dim sChemin As String = sRepDest & tParam(1) & "\" & tParam(0)
        ' Dir returns "" when no normal file exists at that path.
        If Dir(sChemin, vbNormal) = "" Then
            tReturn(5) = ""
        Else
            Dim iTailleFichier As Integer = tailleFichier(sChemin)
            Dim sDateFichier As String = dateFichier(sChemin)
            ' Under Option Strict Off the size is compared numerically, while the dates are
            ' compared as text, so tParam(2) must use the same format and precision that
            ' dateFichier produces.
            If iTailleFichier <> tParam(3) Or sDateFichier <> tParam(2) Then
                tReturn(5) = ""
            Else
                tReturn(5) = sRepDest & tParam(1)
            End If
        End If

        oFlex.SetReturnValue(sSetReturnValueXML(tReturn))

        Exit Sub

gestion_erreur:
        Erreur("DDC_CourrierCacheComparer", Err.Number, Err.Description)
    End Sub

    ''' <summary>
    ''' GetFullPath resolves "..", and the base gets exactly one trailing "\", so for base
    ''' "C:\a\courriers" the path "C:\a\courriers2\f" is rejected; the comparison ignores case.
    ''' </summary>
    Private Function bCheminDansRepertoire(ByVal sChemin As String, ByVal sBase As String) As Boolean
        Dim sBaseComplet As String = System.IO.Path.GetFullPath(sBase).TrimEnd("\"c) & "\"
        Dim sComplet As String = System.IO.Path.GetFullPath(sChemin)
        Return sComplet.StartsWith(sBaseComplet, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Opens the file with _lopen, reads the low 32 bits of its size with GetFileSize, then closes
    ''' the handle.
    ''' </summary>
    Function tailleFichier(ByRef FilePath As String) As Integer
        Dim myHandle As Integer = lOpen(FilePath, OF_READ)
        Dim lFileSizeHigh As Integer
        Dim hFileSize As Integer = GetFileSize(myHandle, lFileSizeHigh)
        lclose(myHandle)
        tailleFichier = hFileSize
    End Function

    ''' <summary>
    ''' Late-bound Scripting.FileSystemObject call; DateLastModified is turned into String by
    ''' implicit conversion in the current culture's format.
    ''' </summary>
    Function dateFichier(ByRef FilePath As String) As String
        Dim FSO As Object
        Dim oFile As Object
        Dim sFileDate As String

        FSO = CreateObject("Scripting.FileSystemObject")
        oFile = FSO.GetFile(FilePath)
        sFileDate = oFile.DateLastModified
        dateFichier = sFileDate
    End Function

    ''' <summary>
    ''' Returns True only when SetFileTime succeeds; a missing file or an unparsable TheDate leaves
    ''' the default False.
    ''' </summary>
    Function SetFileDateTime(ByVal fileName As String, ByVal TheDate As String) As Boolean
        'Create time from DateTime.
        Dim Hand As Integer
        Dim NewTime As FILETIME
        Dim LocNewTime As FILETIME
        Dim SysTime As SYSTEMTIME

        If Dir(fileName, vbNormal) <> "" Then
            If IsDate(TheDate) Then
                ' Each field is read from TheDate as parsed in the current culture; wMillisecs
                ' stays 0.
                SysTime.wYear = Year(TheDate)
                SysTime.wMonth = Month(TheDate)
                SysTime.wDay = DateAndTime.Day(TheDate)
                ' Weekday with vbSunday gives 1 to 7 starting on Sunday; subtracting 1 gives the 0
                ' to 6 range SYSTEMTIME uses, Sunday being 0.
                SysTime.wDayOfWeek = Weekday(TheDate, vbSunday) - 1
                SysTime.wHour = Hour(TheDate)
                SysTime.wMinute = Minute(TheDate)
                SysTime.wSecond = Second(TheDate)

            Else
                Exit Function
            End If

            'FileEx you want to open for modification.  Note that a file HANDLE
            'is the "Operating System" way to deal with files, and will be very
            'quicker than open / put / close in VB.
            SystemTimeToFileTime(SysTime, LocNewTime)
            ' SysTime holds local time, so the FILETIME above is still local; this call shifts it
            ' to UTC before it is written.
            LocalFileTimeToFileTime(LocNewTime, NewTime)
            'You will need more error handling, and other types of checks.
            'Note that the file cannot be opened by any other application, or
            'this API call will fail.


            Hand = CreateFile(fileName, GENERIC_WRITE, FILE_SHARE_READ + FILE_SHARE_WRITE, 0, OPEN_EXISTING, 0&, 0&)

            ' Only the last-write time is passed; a nonzero r means success.
            Dim r As Integer = SetFileTime(Hand, 0, 0, NewTime)
            ' The handle is closed whatever SetFileTime returned.
            CloseHandle(Hand)
            SetFileDateTime = (r > 0)
        End If
    End Function

End Module
