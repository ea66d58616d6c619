Option Explicit On

Imports System.IO
Imports System.Web
Imports System.Runtime.InteropServices

Module APIOffice

#Region "Publics"
    Public Enum WriterEnum
        WordWriter = 0
        OpenOfficeWriter = 1
        ExcelWriter = 2
        DefaultTextWriter = 3
        DefaultCalcWriter = 4
    End Enum

#End Region

#Region "Signets standard"
    Public Const SIGNET_DEBUT_RUPTURE = "RAPPORT_DEBUT_RUPTURE"
    Public Const SIGNET_FIN_RUPTURE = "RAPPORT_FIN_RUPTURE"
    Public Const SIGNET_DEBUT_RAPPORT = "RAPPORT_DEBUT_RAPPORT"
    Public Const SIGNET_FIN_RAPPORT = "RAPPORT_FIN_RAPPORT"
    Public Const SIGNET_TYPE_DOCUMENT = "DOCUMENT"
    Public Const SIGNET_TYPE_TABLEAU = "TABLEAU"
    Public Const SIGNET_TYPE_TEXTE = "TEXTE"
    Public Const SIGNET_TYPE_IMAGE = "IMAGE"


#End Region

#Region "Déclarations"
    Public Enum FileTypeEnum
        AP_RTF = 1
        AP_TXT = 2
        AP_HTML = 3
    End Enum

    ' Declare the API constant
    '-----------------------------------------------------------
    Private Const ERROR_FILE_NOT_FOUND As Short = 2&
    Private Const ERROR_PATH_NOT_FOUND As Short = 3&
    Private Const ERROR_BAD_FORMAT As Short = 11&
    Private Const SE_ERR_ACCESSDENIED As Short = 5 'permission denied
    Private Const SE_ERR_ASSOCINCOMPLETE As Short = 27
    Private Const SE_ERR_DDEBUSY As Short = 30
    Private Const SE_ERR_DDEFAIL As Short = 29
    Private Const SE_ERR_DDETIMEOUT As Short = 28
    Private Const SE_ERR_DLLNOTFOUND As Short = 32
    Private Const SE_ERR_FNF As Short = 2 'file not found
    Private Const SE_ERR_NOASSOC As Short = 31
    Private Const SE_ERR_PNF As Short = 3 'path not found
    Private Const SE_ERR_OOM As Short = 8 'out of memory
    Private Const SE_ERR_SHARE As Short = 26

    ''' <summary>
    ''' Active writer instance. SetWriter assigns it, and the Load* functions call its GetBookmarks,
    ''' so SetWriter must run before them.
    ''' </summary>
    Public myWriter As _Office
    'Séparateurs utilles pour la création d'ARB
    Public SEP_CHAMP As String
    Public SEP_ENREG As String
    Public SEP_TEXTE As String
    Public SEP_LISTE As String

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ''' ATTENTION CES SEPARATEURS NE DOIVENT PAS ETRE MODIFIES ICI '''
    ''' CES POINTEURS SONT GERES AUTOMATIQUEMENT PAR LE CODE      '''
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Public SEP_BOOKMARK_TAB_COL As String
    Public SEP_BOOKMARK_TAB_COL_SAISIE_CLIENT As String
    Public SEP_BOOKMARK_TAB_LINE As String
    Public SEP_BOOKMARK_TAB_LINE_SAISIE_CLIENT As String
    Public SEP_FIELDS_BOOKMARKS As String
    Public SEP_FIELDS_BOOKMARKS_SAISIE_CLIENT As String
    Public SEP_MULTIPLE As String
    Public SEP_MULTIPLE_SAISIE_CLIENT As String

    ''' <summary>
    ''' Filled by LoadAndBreakMultipleFieldsAndBookmarks with the number of consecutive
    ''' globalRecords entries in each segment, so its elements sum to the length of globalRecords.
    ''' For example, with entries whose break values are A, A, B, it holds {1,3,2,1} for 7 records.
    ''' </summary>
    Public recordsByBreak() As Integer
    ''' <summary>
    ''' One Record per loaded entry, each holding its own copy of the field and bookmark arrays. The
    ''' Load* functions reset it to Nothing before refilling it.
    ''' </summary>
    Public globalRecords() As Record
    ''' <summary>
    ''' Rebuilt from scratch by every LoadFieldsAndBookmarks call. It stays Nothing when the serial
    ''' holds no non-empty field item.
    ''' </summary>
    Public globalFields() As ChampFusion
    Public globalBookmarks() As Signet
#End Region

#Region "Fonctions et sous-routines"
    ''' <summary>
    ''' Returns True only for an absolute drive path such as "C:\x" (characters 2-3 are ":\") or a
    ''' UNC path starting with "\\". Relative paths, bare extensions and empty input return False,
    ''' which lets GetBase64File tell a path from an extension filter.
    ''' </summary>
    Public Function EstFichier(ByVal path As String) As Boolean
        On Error GoTo OnError

        If Not Vide(path) Then
            EstFichier = Mid(path, 2, 2) = ":\" Or Mid(path, 1, 2) = "\\"
        Else
            EstFichier = False
        End If

Fin:
        Exit Function
OnError:
        WriteLog("APIOffice.EstFichier", Err.Number, Err.Description)
        EstFichier = False
        Resume Fin
    End Function

    ''' <summary>
    ''' ShellExecute returns a value above 32 on success and 32 or less on failure. On success the
    ''' result is "path,folder,name,extension"; for example, "C:\docs\a.b.txt" gives folder
    ''' "C:\docs\", name "a.b.txt" and extension "txt". Every failure ends in OnError, so callers
    ''' never see an exception, only "false".
    ''' </summary>
    Public Function OpenFileFromPath(ByVal path As String) As String
        On Error GoTo OnError

        Dim FileNumber As Integer
        Dim retval As Integer

        Dim tempArray As String()
        Dim i As Integer
        Dim lErr As Integer
        Dim msg As String
        Dim nomFichier As String
        Dim chemin As String
        Dim extension As String

        retval = ShellExecute(mainApp.Handle.ToInt32, "open", path, "", My.Application.Info.DirectoryPath, 1)
        ' Si aucune application n'est assciée à l'extension, on ouvre quand même avec l'explorer
        If retval = SE_ERR_NOASSOC Then
            retval = -1
            retval = Shell("explorer """ & path & """", AppWinStyle.MinimizedFocus, False, -1)
        End If
        ' A negative value or one above 32 counts as success; 0 through 32 are ShellExecute
        ' failure codes.
        If retval < 0 Or retval > 32 Then
            tempArray = Split(path, "\")
            nomFichier = tempArray(UBound(tempArray))
            chemin = Replace(path, nomFichier, "")
            tempArray = Split(nomFichier, ".")
            extension = tempArray(UBound(tempArray))
            OpenFileFromPath = path + "," + chemin + "," + nomFichier + "," + extension
        Else
            'Traitement de l'erreur
            lErr = -2147220456 + retval
            Select Case retval
                Case 0
                    lErr = 7
                    msg = "Out of memory"
                Case ERROR_FILE_NOT_FOUND
                    lErr = 53
                    msg = "File not found"
                Case ERROR_PATH_NOT_FOUND
                    lErr = 76
                    msg = "Path not found"
                Case ERROR_BAD_FORMAT
                    msg = "The executable file is invalid or corrupt"
                Case SE_ERR_ACCESSDENIED
                    lErr = 75
                    msg = "Path/file access error"
                Case SE_ERR_ASSOCINCOMPLETE
                    msg = "This file type does not have a valid file association."
                Case SE_ERR_DDEBUSY
                    lErr = 285
                    msg = "The file could not be opened because the target application is busy. Please try again in a moment."
                Case SE_ERR_DDEFAIL
                    lErr = 285
                    msg = "The file could not be opened because the DDE transaction failed. Please try again in a moment."
                Case SE_ERR_DDETIMEOUT
                    lErr = 286
                    msg = "The file could not be opened due to time out. Please try again in a moment."
                Case SE_ERR_DLLNOTFOUND
                    lErr = 48
                    msg = "The specified dynamic-link library was not found."
                Case SE_ERR_NOASSOC
                    msg = "No application is associated with this file type."
                Case SE_ERR_OOM
                    lErr = 7
                    msg = "Out of memory"
                Case SE_ERR_SHARE
                    lErr = 75
                    msg = "A sharing violation occurred."
                Case Else
                    msg = "An error occurred occurred whilst trying to open or print the selected file."
            End Select
            ' Raising here jumps to OnError in this same function, which logs the message and
            ' returns "false".
            Err.Raise(lErr, , msg)
        End If

Fin:
        Exit Function
OnError:
        WriteLog("APIOffice.OpenFileFromPath", Err.Number, Err.Description)
        OpenFileFromPath = "false"
        Resume Fin
    End Function

    ''' <summary>
    ''' The second argument is either a full path, an extension with a leading dot such as ".pdf",
    ''' or a bare extension such as "pdf". The data is written with Base64ToFile. The file is then
    ''' either opened through OpenFileFromPath, whose string becomes the result, or shown through
    ''' NaviguerVers, in which case the result is what Base64ToFile returned.
    ''' </summary>
    Public Function OpenFileFromBase64(ByVal data As String, ByVal pathOrType As String, Optional ByVal ouvrirDansPrisalia As Boolean = False) As String
        On Error GoTo OnError

        Dim path As String

        ' Padding with "000" guarantees at least three characters, so Mid can test characters 2-3
        ' for ":\" even on short input. Only drive-letter paths are recognized here, not UNC
        ' paths.
        If Mid(Left(pathOrType & "000", 3), 2, 2) = ":\" Then
            path = pathOrType
        ElseIf Left(pathOrType, 1) = "." Then
            ' The file name is a random integer from 1 to 1000001 placed under tempPath. "pdf" and
            ' ".pdf" both yield a name like tempPath & "123457.pdf"; the branch below adds the dot
            ' when it is missing.
            path = tempPath & CInt(1000000 * Rnd() + 1) & pathOrType
        Else
            path = tempPath & CInt(1000000 * Rnd() + 1) & "." & pathOrType
        End If
        OpenFileFromBase64 = Base64ToFile(path, data, "")
        ' Base64ToFile signals failure with the string "false", which is passed straight back to
        ' the caller.
        If OpenFileFromBase64 = "false" Then
            Exit Function
        End If
        If ouvrirDansPrisalia Then
            PrisaliaMainForm.NaviguerVers(path)
        Else
            Return OpenFileFromPath(path)
        End If
Fin:
        Exit Function
OnError:
        WriteLog("APIOffice.OpenFileFromBase64", Err.Number, Err.Description)
        OpenFileFromBase64 = "false"
        Resume Fin
    End Function

    ''' <summary>
    ''' Lists the files of a folder as a comma-separated string of full paths, optionally filtered
    ''' by a case-insensitive suffix. With no path, the user is asked to pick a folder. A cancelled
    ''' or empty pick returns "", and any error returns "false".
    ''' </summary>
    Public Function GetFiles(Optional ByVal path As String = "", Optional ByVal extension As String = "") As String
        On Error GoTo OnError

        If Vide(path) Then
            path = SelectFolder()
        End If
        ' SelectFolder reports its own failure as the string "false". Jumping to OnError turns
        ' that into a "false" result for this function too.
        If path = "false" Then GoTo OnError
        Dim curFile As String
        Dim listFiles As String

        If Not Vide(path) Then
            ' A trailing backslash is added because Dir and the returned entries both concatenate
            ' the folder and the file name directly.
            If Right(path, 1) <> "\" Then path = path & "\"
            listFiles = ""
            curFile = Dir(path, FileAttribute.Normal)
            Do While Not Vide(curFile)
                If Not Vide(extension) Then
                    ' The name must be strictly longer than the suffix. With extension ".docx",
                    ' "a.DOCX" matches, but a file named exactly ".docx" does not.
                    If Len(curFile) > Len(extension) AndAlso UCase(Right(curFile, Len(extension))) = UCase(extension) Then
                        If Not Vide(listFiles) Then listFiles = listFiles & ","
                        listFiles = listFiles & path & curFile
                    End If
                Else
                    If Not Vide(listFiles) Then listFiles = listFiles & ","
                    listFiles = listFiles & path & curFile
                End If
                ' Dir() with no arguments continues the enumeration started above and returns ""
                ' after the last file, which ends the loop.
                curFile = Dir()
            Loop
            GetFiles = listFiles
        Else
            GetFiles = ""
        End If
Fin:
        Exit Function
OnError:
        WriteLog("APIOffice.GetFiles", Err.Number, Err.Description)
        GetFiles = "false"
        Resume Fin

    End Function

    ''' <summary>
    ''' Reports "oui" or "non" as strings. The file is opened for read-write with an exclusive lock.
    ''' Any failure, whether from a lock held by another process or from access rights, is reported
    ''' as "oui", and a missing file as "non".
    ''' </summary>
    Public Function IsFileOpened(ByVal path As String) As String
        On Error GoTo Ouv
        Dim Num As Integer
        If Not File.Exists(path) Then Return "non"
        Num = FreeFile()
        FileOpen(Num, path, OpenMode.Binary, OpenAccess.ReadWrite, OpenShare.LockReadWrite)
        ' The handle is closed immediately so that the check itself leaves no lock behind.
        FileClose(Num)
        IsFileOpened = "non"
Fin:
        Exit Function
Ouv:
        IsFileOpened = "oui"
        Resume Fin
    End Function

    ''' <summary>
    ''' The list is split on Chr(241), the same character as SEP_FIELDS_BOOKMARKS. Names that Dir
    ''' cannot find are skipped. The first Kill that raises stops the loop, so the remaining files
    ''' are kept and False is returned without a log entry.
    ''' </summary>
    Public Function DeleteFiles(ByRef files As String) As Boolean
        On Error GoTo OnError
        Dim tabFiles As String()
        tabFiles = Split(files, Chr(241))
        Dim i As Integer
        For i = 0 To UBound(tabFiles)
            If Not Vide(Dir(tabFiles(i), FileAttribute.Normal)) Then
                Kill(tabFiles(i))
            End If
        Next
        DeleteFiles = True
Fin:
        Exit Function
OnError:
        DeleteFiles = False
        Resume Fin
    End Function

    ''' <summary>
    ''' An argument that EstFichier accepts is used as the path. Anything else, including "",
    ''' becomes the filter passed to SelectFile. The result is "base64,path,folder,file,extension";
    ''' it is "" when nothing is picked or the content is empty, and "false" on error.
    ''' </summary>
    Public Function GetBase64File(Optional ByVal pathOrExtension As String = "") As String
        On Error GoTo OnError
        Dim path As String
        Dim contenu As String
        Dim file As String
        Dim chemin As String
        Dim nom As String
        Dim extension As String
        Dim tempArray As String()

        path = ""
        extension = ""
        If EstFichier(pathOrExtension) Then
            path = pathOrExtension
        Else
            extension = pathOrExtension
        End If
        If Vide(path) Then
            path = SelectFile(extension)
            ' SelectFile returns "path,folder,name,extension,size", so only the text before the
            ' first comma is kept as the path.
            If InStr(1, path, ",") > 0 Then
                path = Mid(path, 1, InStr(1, path, ",") - 1)
            End If
        End If
        If path = "false" Then GoTo OnError
        If Not Vide(path) Then
            contenu = FileToBase64(path)
            If Not Vide(contenu) Then
                tempArray = Split(path, "\")
                file = tempArray(UBound(tempArray))
                ' The folder is taken by length rather than by Replace, so it is exactly the
                ' prefix before the file name, backslash included.
                chemin = Left(path, Len(path) - Len(file))
                tempArray = Split(file, ".")
                extension = tempArray(UBound(tempArray))
                GetBase64File = contenu & "," & path & "," & chemin & "," & file & "," & extension
            Else
                GetBase64File = ""
            End If
        Else
            GetBase64File = ""
        End If
Fin:
        Exit Function
OnError:
        WriteLog("APIOffice.GetBase64File", Err.Number, Err.Description)
        GetBase64File = "false"
        Resume Fin
    End Function

    ''' <summary>
    ''' Returns whatever API_SelectFolder gives back, unchanged. The string "false" is returned only
    ''' when the call raises.
    ''' </summary>
    Public Function SelectFolder() As String
        On Error GoTo OnError

        Return API_SelectFolder(mainApp.Handle.ToInt32, "Sélection d'un répertoire")

Fin:
        Exit Function
OnError:
        WriteLog("APIOffice.SelectPath", Err.Number, Err.Description)
        SelectFolder = "false"
        Resume Fin
    End Function

    ''' <summary>
    ''' The picker returns the full path. The result adds the folder, name, extension and byte size,
    ''' comma-separated, or "" when nothing is chosen.
    ''' </summary>
    Public Function SelectFile(Optional ByVal Filtre As String = "") As String
        On Error GoTo OnError
        Dim path As String
        Dim fichier As String
        Dim chemin As String
        Dim nom As String
        Dim extension As String
        Dim taille As Integer
        Dim tempArray As String()

        path = API_SelectFile(mainApp.Handle.ToInt32, "Sélection d'un fichier", RetourFichier.CHEMIN_PLUS_NOM, Filtre, "")
        If Not Vide(path) Then
            tempArray = Split(path, "\")
            nom = tempArray(UBound(tempArray))
            chemin = Replace(path, nom, "")
            tempArray = Split(nom, ".")
            extension = tempArray(UBound(tempArray))
            'Check de la présence sur le pc
            taille = FileLen(path)
            SelectFile = path + "," + chemin + "," + nom + "," + extension + "," + CStr(taille)
        Else
            SelectFile = ""
        End If
        ' This exits before the Fin label so that a successful result is not overwritten.
        Exit Function

Fin:
        Exit Function
OnError:
        WriteLog("APIOffice.SelectFile", Err.Number, Err.Description)
        SelectFile = "false"
        Resume Fin
    End Function

    ''' <summary>
    ''' Sets every separator global and then creates the concrete writer in myWriter, so it must run
    ''' before any Load* function. DefaultTextWriter and DefaultCalcWriter are first resolved to an
    ''' installed application. The return value is True on success and False after logging any
    ''' error.
    ''' </summary>
    Public Function SetWriter(ByVal writer As WriterEnum, Optional ByVal Visible As Boolean = True) As Boolean
        On Error GoTo onError
        'Met en place le pointeur de la bonne application
        'et fait toutes les initialisation nécessaires
        'Cette fonction est appelée à l'initialisation de l'ActiveX

        'Paramètres constants
        SEP_BOOKMARK_TAB_COL = Chr(9)
        SEP_BOOKMARK_TAB_COL_SAISIE_CLIENT = "{OPERISFRAMEWORK_TAB}"
        SEP_BOOKMARK_TAB_LINE = Chr(10)
        SEP_BOOKMARK_TAB_LINE_SAISIE_CLIENT = "{OPERISFRAMEWORK_CRLF}"
        SEP_FIELDS_BOOKMARKS = Chr(241)
        SEP_FIELDS_BOOKMARKS_SAISIE_CLIENT = "{OPERISFRAMEWORK_N_TILDE}"
        'Séparateur spécial permettant de définir plusieurs champs
        'commme champs fusion et plusieurs signets comme signets
        SEP_MULTIPLE = Chr(248)
        SEP_MULTIPLE_SAISIE_CLIENT = "{OPERISFRAMEWORK_O_BARRE}"


        'Instanciation de l'application. Ecriture un peu particulière
        'pour prendre en compte l'appel d'une erreur
        Dim oApplication As Object

        ' Resume Next makes a failed CreateObject leave oApplication as Nothing instead of
        ' raising. The writer is set to Word provisionally, before availability is known.
        If writer = WriterEnum.DefaultTextWriter Then
            'Test de la disponibilité de Word
            On Error Resume Next
            oApplication = CreateObject("Word.Application")
            writer = WriterEnum.WordWriter
            On Error GoTo onError
            ' The OpenOffice ServiceManager is created under the normal handler. If it is missing
            ' too, the function logs the error and returns False without assigning myWriter.
            If oApplication Is Nothing Then
                'Test de la disponibilité d'OpenOffice
                oApplication = CreateObject("com.sun.star.ServiceManager")
                writer = WriterEnum.OpenOfficeWriter
            Else
                On Error Resume Next
                ' The probe instance exists only to test availability. It is quit and released so
                ' that no extra process remains; the writer class creates its own instance below.
                oApplication.Quit()
                Marshal.ReleaseComObject(oApplication)
                On Error GoTo onError
            End If
            oApplication = Nothing
        ElseIf writer = WriterEnum.DefaultCalcWriter Then
            'Test de la disponibilité de Excel
            On Error Resume Next
            oApplication = CreateObject("Excel.Application")
            writer = WriterEnum.ExcelWriter
            On Error GoTo onError
            ' The same fallback as for text: if "Excel.Application" cannot be created, the
            ' OpenOffice ServiceManager is tried and the writer becomes OpenOfficeWriter.
            If oApplication Is Nothing Then
                'Test de la disponibilité d'OpenOffice
                oApplication = CreateObject("com.sun.star.ServiceManager")
                writer = WriterEnum.OpenOfficeWriter
            Else
                On Error Resume Next
                oApplication.Quit()
                Marshal.ReleaseComObject(oApplication)
                On Error GoTo onError
            End If
            oApplication = Nothing
        End If
        ' For a writer value outside these three cases, no branch runs and myWriter keeps its
        ' previous instance, or stays Nothing, before Visible is set.
        If writer = WriterEnum.WordWriter Then
            myWriter = New Word
            SEP_CHAMP = vbTab
            SEP_ENREG = vbCrLf
            SEP_LISTE = Chr(11)
            SEP_TEXTE = Chr(34)
        ElseIf writer = WriterEnum.OpenOfficeWriter Then
            myWriter = New OpenOffice
            SEP_CHAMP = "|"
            SEP_ENREG = vbLf
            SEP_LISTE = "&&"
            SEP_TEXTE = Chr(34)
        ElseIf writer = WriterEnum.ExcelWriter Then
            myWriter = New Excel
            SEP_CHAMP = vbTab
            SEP_ENREG = vbCrLf
            SEP_LISTE = Chr(11)
            SEP_TEXTE = Chr(34)
        End If

        myWriter.Visible = Visible
        SetWriter = True

Fin:
        Exit Function
onError:
        WriteLog("APIOffice.SetWriter", Err.Number, Err.Description)
        SetWriter = False
        Resume Fin
    End Function

    '======================
    ' Procedure traitant les informations complexes
    ' Cette procedure traite un document qui doit etre reparti
    ' Un document donne pourra generer plusieurs documents
    '======================
    Public Function LoadAndBreakMultipleFieldsAndBookmarks(ByVal fieldsSerial As String, ByVal bookmarksSerial As String, Optional ByVal breakBookmarks As Boolean = False, Optional ByVal breakField As String = "") As Boolean
        ' Builds globalRecords from several serialized entries separated by SEP_MULTIPLE, with one
        ' field serial and one bookmark serial per entry. It also records in recordsByBreak how
        ' many records fall in each segment. A lead record always comes first and a trailing
        ' record last. With breaking enabled, an extra record opens each group of equal
        ' break-field values.
        On Error GoTo onError

        Dim i As Integer
        Dim tabTempFields() As String
        Dim tabTempSign() As String
        Dim tabDocBookmarks() As String
        Dim compteur1 As Integer
        Dim compteur2 As Integer
        Dim tabT As String()
        Dim tFieldIndex As Integer
        Dim indexRupture As Integer

        compteur1 = 0                       'Compteur d'enregistrement au total
        compteur2 = 0                       'compteur de lignes pour le traitement des tableaux en LOT
        recordsByBreak = Nothing            'Utile lors d'une rupture
        indexRupture = 0                    'Index de la rupture en cours dans recordsByBreak
        tFieldIndex = 0                     'Index du champ de rupture
        globalRecords = Nothing             'Global record
        Dim rupField As String = Nothing    'Rupture en cours
        'Découpe du serial
        tabTempFields = Split(fieldsSerial, SEP_MULTIPLE)
        tabTempSign = Split(bookmarksSerial, SEP_MULTIPLE)
        ' The document's bookmark names are read once and reused for every entry when multi-column
        ' bookmarks are expanded.
        tabDocBookmarks = Split(myWriter.GetBookmarks(""), ",")

        ' Field and bookmark serials must have the same number of entries, or the whole load
        ' fails.
        If UBound(tabTempFields) <> UBound(tabTempSign) Then GoTo onError
        ' The position of the break field is looked up in the first entry only. Every later entry
        ' must hold the same field id at that position, which the check inside the loop enforces.
        If breakBookmarks And breakField <> "" Then
            Dim tabTempFieldsCarac() As String
            tabTempFieldsCarac = Split(tabTempFields(0), SEP_FIELDS_BOOKMARKS)
            For i = 0 To UBound(tabTempFieldsCarac)
                Dim chT As New ChampFusion
                chT = chT.Deserialisation(tabTempFieldsCarac(i))
                If chT.id = breakField Then
                    tFieldIndex = i
                    Exit For
                End If
            Next
        End If
        'Parcours
        For i = 0 To UBound(tabTempFields)
            'Chargement des champs et des signets du document principal
            If Not LoadFieldsAndBookmarks(tabTempFields(i), tabTempSign(i), tabDocBookmarks) OrElse (breakBookmarks AndAlso breakField <> "" AndAlso globalFields(tFieldIndex).id <> breakField) Then GoTo onError
            ' The first entry also produces a lead record, alone in segment 0
            ' (recordsByBreak(0)=1). With breaking, it also produces the first break record, which
            ' opens segment 1 and stores the starting break value.
            If i = 0 Then
                compteur1 = compteur1 + 1
                compteur2 = compteur2 + 1
                ReDim Preserve globalRecords(compteur1 - 1)
                globalRecords(compteur1 - 1) = New Record()
                globalRecords(compteur1 - 1).champsFusion = Microsoft.VisualBasic.Compatibility.VB6.Support.CopyArray(globalFields)
                globalRecords(compteur1 - 1).signets = Microsoft.VisualBasic.Compatibility.VB6.Support.CopyArray(globalBookmarks)
                ReDim Preserve recordsByBreak(indexRupture)
                recordsByBreak(indexRupture) = compteur2
                indexRupture = indexRupture + 1
                compteur2 = 0
                If breakBookmarks Then
                    'Cas spécial : on crée un début de document supplémentaire qui aura pour pure fonction de contenir la valeur de la rupture
                    compteur1 = compteur1 + 1
                    compteur2 = compteur2 + 1
                    ReDim Preserve globalRecords(compteur1 - 1)
                    globalRecords(compteur1 - 1) = New Record()
                    globalRecords(compteur1 - 1).champsFusion = Microsoft.VisualBasic.Compatibility.VB6.Support.CopyArray(globalFields)
                    globalRecords(compteur1 - 1).signets = Microsoft.VisualBasic.Compatibility.VB6.Support.CopyArray(globalBookmarks)
                    rupField = globalFields(tFieldIndex).valeur
                End If
            End If
            'Gestion des documents en rupture
            If i <> 0 AndAlso breakBookmarks AndAlso breakField <> "" AndAlso globalFields(tFieldIndex).valeur <> rupField Then
                ReDim Preserve recordsByBreak(indexRupture)
                recordsByBreak(indexRupture) = compteur2
                indexRupture = indexRupture + 1
                compteur2 = 0
                'On crée l'élément de rupture
                'C'est le début de l'enregistrement suivant (nouvelle rupture)
                compteur1 = compteur1 + 1
                compteur2 = compteur2 + 1
                ReDim Preserve globalRecords(compteur1 - 1)
                globalRecords(compteur1 - 1) = New Record()
                globalRecords(compteur1 - 1).champsFusion = Microsoft.VisualBasic.Compatibility.VB6.Support.CopyArray(globalFields)
                globalRecords(compteur1 - 1).signets = Microsoft.VisualBasic.Compatibility.VB6.Support.CopyArray(globalBookmarks)
                rupField = globalFields(tFieldIndex).valeur
            End If
            'Si on rentre ici, c'est que l'on est dans le même document en rupture ou dans la même boucle de lecture
            'Soit le compteur de base.
            'Ce record existant on RAJOUTE une ligne
            compteur1 = compteur1 + 1
            compteur2 = compteur2 + 1
            ReDim Preserve globalRecords(compteur1 - 1)
            globalRecords(compteur1 - 1) = New Record()
            globalRecords(compteur1 - 1).champsFusion = Microsoft.VisualBasic.Compatibility.VB6.Support.CopyArray(globalFields)
            globalRecords(compteur1 - 1).signets = Microsoft.VisualBasic.Compatibility.VB6.Support.CopyArray(globalBookmarks)
            ' The last entry closes the current segment and appends a trailing record as a final
            ' segment of 1. For example, three entries without breaking give 5 records and
            ' recordsByBreak {1,3,1}.
            If i = UBound(tabTempFields) Then
                ReDim Preserve recordsByBreak(indexRupture)
                recordsByBreak(indexRupture) = compteur2
                indexRupture = indexRupture + 1
                compteur2 = 0
                'On crée l'élément de rupture
                'C'est le début de l'enregistrement suivant (nouvelle rupture)
                compteur1 = compteur1 + 1
                compteur2 = compteur2 + 1
                ReDim Preserve globalRecords(compteur1 - 1)
                globalRecords(compteur1 - 1) = New Record()
                globalRecords(compteur1 - 1).champsFusion = Microsoft.VisualBasic.Compatibility.VB6.Support.CopyArray(globalFields)
                globalRecords(compteur1 - 1).signets = Microsoft.VisualBasic.Compatibility.VB6.Support.CopyArray(globalBookmarks)
                ReDim Preserve recordsByBreak(indexRupture)
                recordsByBreak(indexRupture) = compteur2
            End If
        Next

        LoadAndBreakMultipleFieldsAndBookmarks = True
Fin:
        Exit Function
onError:
        WriteLog("APIOffice.LoadAndBreakMultipleFieldsAndBookmarks", Err.Number, Err.Description)
        LoadAndBreakMultipleFieldsAndBookmarks = False
        Resume Fin

    End Function

    ''' <remarks>Procedure traitant les informations complexes
    ''' Procedure permettant de construire un tableau de champs fusion
    ''' a partir d'un tableau de signets.
    ''' Chaque rapport enfant créerait 1 ligne de tableau des champs fusion
    '''
    ''' Cas pratique : Soit un rapport de Compte clients avec pour chaque client 4 CA par an et n-1
    ''' Le rapport enfant contient le CA n1, le CA n, le CA n1plus5 et le CA nplus5 dans le champs fusion Tableau_CA
    ''' Le document principal est donc le template multicolonne de champs fusion tableau_CA_template
    ''' Ce document accepte donc jusqu'a 5 lignes puisqu'on a 5 CA par client.
    ''' </remarks>
    Public Function LoadMultipleFieldsAndBookmarks(ByVal fieldsSerial As String, ByVal bookmarksSerial As String) As Boolean
        On Error GoTo onError

        Dim i As Integer
        Dim tabTempFields() As String
        Dim tabTempSign() As String
        Dim tabDocBookmarks() As String
        Dim compteur1 As Integer        'nb de documents lus
        compteur1 = 0
        globalRecords = Nothing

        'Découpe du serial
        tabTempFields = Split(fieldsSerial, SEP_MULTIPLE)
        tabTempSign = Split(bookmarksSerial, SEP_MULTIPLE)
        tabDocBookmarks = Split(myWriter.GetBookmarks(""), ",")

        If UBound(tabTempFields) <> UBound(tabTempSign) Then GoTo onError
        'Parcours
        For i = 0 To UBound(tabTempFields)
            'Chargement des champs et des signets du document principal
            If Not LoadFieldsAndBookmarks(tabTempFields(i), tabTempSign(i), tabDocBookmarks) Then GoTo onError

            'A CE NIVEAU NOUS POUVONS IMPORTER SITUER LES DIFFERENTES VALEURS DANS LA PAGE QUI DOIT RECUPERER CE TABLEAU
            'LA VARIABLE DOIT ETRE GLOBALE POUR POUVOIR SE LE REMEMORER DE FORMULAIRE A FORMULAIRE
            compteur1 = compteur1 + 1
            'le globalField devrait contenir le champ avec les 4 infos du client. Ce gestionnaire n'est responsable que d'une seule ligne de tableau
            'on aurait donc un tableau de globalfield
            ReDim Preserve globalRecords(compteur1 - 1)
            globalRecords(compteur1 - 1) = New Record()
            ' The arrays are copied because the next LoadFieldsAndBookmarks call resets and
            ' rebuilds the globals.
            globalRecords(compteur1 - 1).champsFusion = Microsoft.VisualBasic.Compatibility.VB6.Support.CopyArray(globalFields)
            globalRecords(compteur1 - 1).signets = Microsoft.VisualBasic.Compatibility.VB6.Support.CopyArray(globalBookmarks)

        Next

        LoadMultipleFieldsAndBookmarks = True
Fin:
        Exit Function
onError:
        WriteLog("APIOffice.LoadMultipleFieldsAndBookmarks", Err.Number, Err.Description)
        LoadMultipleFieldsAndBookmarks = False
        Resume Fin

    End Function

    ''' <summary>
    ''' Rebuilds globalFields and globalBookmarks from one entry, with items separated by
    ''' SEP_FIELDS_BOOKMARKS. Empty items are skipped, and the client tokens are turned back into
    ''' their separator characters before deserializing. Each bookmark also receives its list of
    ''' matching multi-column bookmark names from documentBookmarks.
    ''' </summary>
    Public Function LoadFieldsAndBookmarks(ByVal fieldsSerial As String, ByVal bookmarksSerial As String, ByRef documentBookmarks() As String) As Boolean
        On Error GoTo onError
        Dim tempS As String
        Dim i As Integer
        Dim j As Integer
        Dim tabFields() As String
        Dim tabSignets() As String
        Dim compteurChampFusion As Integer
        Dim compteurSignet As Integer
        Dim tempTableau() As String
        Dim index As Integer

        compteurChampFusion = 0
        compteurSignet = 0
        globalFields = Nothing
        globalBookmarks = Nothing
        tabFields = Split(fieldsSerial, SEP_FIELDS_BOOKMARKS)
        tabSignets = Split(bookmarksSerial, SEP_FIELDS_BOOKMARKS)
        Dim tabTempCa As ChampFusion
        Dim tabTempSi As Signet
        For i = 0 To UBound(tabFields)
            If Not tabFields(i).Equals("") Then
                ' The tokens are replaced only after splitting, so a separator entered as a token
                ' stays inside its item rather than splitting it.
                tabFields(i) = Replace(tabFields(i), SEP_MULTIPLE_SAISIE_CLIENT, SEP_MULTIPLE)
                tabFields(i) = Replace(tabFields(i), SEP_FIELDS_BOOKMARKS_SAISIE_CLIENT, SEP_FIELDS_BOOKMARKS)
                tempS = tabFields(i)
                tabTempCa = New ChampFusion
                tabTempCa = tabTempCa.Deserialisation(tempS)
                compteurChampFusion = compteurChampFusion + 1
                ReDim Preserve globalFields(compteurChampFusion - 1)
                globalFields(compteurChampFusion - 1) = tabTempCa
            End If
        Next
        For i = 0 To UBound(tabSignets)
            If Not tabSignets(i).Equals("") Then
                tabSignets(i) = Replace(tabSignets(i), SEP_MULTIPLE_SAISIE_CLIENT, SEP_MULTIPLE)
                tabSignets(i) = Replace(tabSignets(i), SEP_FIELDS_BOOKMARKS_SAISIE_CLIENT, SEP_FIELDS_BOOKMARKS)
                tempS = tabSignets(i)
                tabTempSi = New Signet
                tabTempSi = tabTempSi.Deserialisation(tempS)
                'Cas spécial pour les champs multicolonne :
                'Récupération de tous les ids avec marquage en multi
                'ie testSpecial__id_detence
                index = 0
                index = index + 1
                ' Preserve keeps nothing here beyond element 0, because index restarts at 1 for
                ' each bookmark.
                ReDim Preserve tempTableau(index - 1)
                tempTableau(index - 1) = tabTempSi.id
                For j = 0 To UBound(documentBookmarks)
                    Dim j1 As Short
                    j1 = InStr(documentBookmarks(j), "__")
                    ' Document bookmarks without "__" never match, so a plain bookmark that equals
                    ' the id is not added a second time.
                    If j1 > 0 AndAlso Mid(documentBookmarks(j), 1, j1 - 1) = tabTempSi.id Then
                        index = index + 1
                        ReDim Preserve tempTableau(index - 1)
                        tempTableau(index - 1) = documentBookmarks(j)
                    End If
                Next
                tabTempSi.idsMulti = Microsoft.VisualBasic.Compatibility.VB6.Support.CopyArray(tempTableau)
                compteurSignet = compteurSignet + 1
                ReDim Preserve globalBookmarks(compteurSignet - 1)
                globalBookmarks(compteurSignet - 1) = tabTempSi
            End If
        Next
        LoadFieldsAndBookmarks = True
Fin:
        Exit Function
onError:
        WriteLog("APIOffice.LoadFieldsAndBookmarks", Err.Number, Err.Description)
        LoadFieldsAndBookmarks = False
        Resume Fin
    End Function

#End Region

End Module
