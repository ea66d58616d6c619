' Declares entry points of the native AttacheFichier library and of user32 and shell32, and adds
' small helpers around them. loadDLL looks for a library beside the executable before falling back
' to the normal search, so a copy shipped with the program is found first. FormOnTop, FormMaximize
' and FormMinimize act on a window through its handle, and MouseCursor replaces the system arrow
' cursor. StringToByte and byteToString convert between strings and zero-terminated byte arrays,
' matching the ByRef Byte parameters of several native declarations.
Imports Microsoft.VisualBasic.Compatibility.VB6
Module ModAttache
#Region "DES"
    Declare Function CountAtt Lib "AttacheFichier.dll" Alias "Count" (ByVal s As String, ByVal f As Boolean) As Integer
    Declare Sub AppiaDLL Lib "AttacheFichier.dll" ()
#End Region
    Public Declare Sub ReleaseAttacheFichier Lib "AttacheFichier" Alias "Release" ()
    Public Declare Function ShellExecute Lib "shell32.dll" Alias "ShellExecuteA" (ByVal hWnd As Integer, ByVal lpOperation As String, ByVal lpFile As String, ByVal lpParameters As String, ByVal lpDirectory As String, ByVal nShowCmd As Integer) As Integer
    Public Declare Function AttachementMDI Lib "AttacheFichier" (ByVal s As String, ByVal f As Integer, ByVal pParent As Integer) As Integer
    Public Declare Function AttacherFichier Lib "AttacheFichier" (ByVal s As String, ByVal fileName As String, ByVal fileLib As String, ByVal FileCat As String, ByVal FileComment As String, ByVal f As Integer) As Integer
    Public Declare Function ExtraireFichierLib Lib "AttacheFichier" (ByRef s As Byte, ByRef fileLib As Byte, ByRef fileTemp As Byte, ByVal f As Integer) As Integer
    Public Declare Function ExtraireFichierNum Lib "AttacheFichier" (ByVal s As String, ByVal fileNumber As Integer, ByVal seekBefore As Integer, ByVal seekAfter As Integer, ByRef fileTemp As Byte, ByVal f As Integer) As Integer
    Public Declare Function Schematique Lib "AttacheFichier" Alias "AttachementMDIetOuvrir" (ByVal s As String, ByVal hWnd As Integer, ByVal fileName As String, ByVal fileLib As String, ByVal FileCat As String, ByVal FileComment As String, ByVal f As Integer) As Integer
    Public Declare Sub Attachement Lib "AttacheFichier" (ByVal s As String, ByVal f As Integer)
    Public Declare Function m_Path_ExtractFicArchive Lib "AttacheFichier" (ByVal cheminArch As String, ByVal nomArch As String, ByVal nomFic_aExtraire As String, ByVal cheminSortie As String, ByVal nomFicSortie As String, ByVal pwd As String) As Integer
    Public Declare Function m_ExtractFicArchive Lib "AttacheFichier" (ByVal cheminArch As String, ByVal nomFic_aExtraire As String, ByVal cheminSortie As String, ByVal nomFicSortie As String, ByVal pwd As String) As Integer
    Public Declare Function Base64CompresseeVersFichier Lib "AttacheFichier" (ByRef base64 As Byte, ByRef repExtraction As Byte, ByRef fichierRetour As Byte, ByVal buffLen As Integer) As Integer
    Public Declare Function chaineBase64VersFichier Lib "AttacheFichier" (ByRef base64 As Byte, ByRef fichierRetour As Byte, ByVal buffLen As Integer) As Integer
    Public Declare Function FichierVersBase64Compressee Lib "AttacheFichier" (ByRef pathFic As Byte, ByRef nomFic As Byte, ByRef repCompression As Byte, ByRef fichierRetour As Byte) As Integer
    Public Declare Function chaineversBase64Crypte Lib "AttacheFichier" (ByRef chaine As Byte, ByRef motDePasse As Byte, ByRef buffRetour As Byte, ByVal buffLen As Integer) As Integer
    Public Declare Function decrypteChaineBase64 Lib "AttacheFichier" (ByRef chaine As Byte, ByRef motDePasse As Byte, ByRef buffRetour As Byte, ByVal buffLen As Integer) As Integer
    Public Declare Function m_CompFic Lib "AttacheFichier" (ByVal cheminArch As String, ByVal nomFic As String, ByVal pwd As String, ByVal compLevel As Integer, ByVal fullPath As Byte) As Byte
    Public Declare Function m_Path_CompFic Lib "AttacheFichier" (ByVal cheminArch As String, ByVal nomArch As String, ByVal cheminFic As String, ByVal nomFic As String, ByVal pwd As String, ByVal compLevel As Integer, ByVal fullPath As Byte) As Byte
    Public Declare Function AfficherBusy Lib "AttacheFichier" () As Integer
    Public Declare Function MasquerBusy Lib "AttacheFichier" () As Integer
    'GESTION DES FINEN TETE (FORMAT)
    Public Declare Function SetWindowPos Lib "user32" (ByVal hWnd As Integer, ByVal hWndInsertAfter As Integer, ByVal X As Integer, ByVal Y As Integer, ByVal cx As Integer, ByVal cy As Integer, ByVal wFlags As Integer) As Integer
    Public Declare Function ShowWindow Lib "user32" (ByVal hWnd As Integer, ByVal nCmdShow As Integer) As Integer
    Private Declare Function SetSystemCursor Lib "user32" (ByVal hcur As Integer, ByVal id As Integer) As Integer
    ' appelle la fonction d'API pour charger l'image du curseur
    Private Declare Function LoadCursor Lib "user32" Alias "LoadCursorA" (ByVal hInstance As Integer, ByVal lpCursorName As Integer) As Integer
    Private Declare Function DestroyCursor Lib "user32" (ByVal hCursor As Integer) As Integer
    ''' <summary>
    ''' With a single As clause in VB.NET, all five names are typed String, not just the last one.
    ''' </summary>
    Public Cryptage_opt, Compression_opt, cheminStockage, nomAppli, nomSchema As String
    ''' <summary>
    ''' FormOnTop combines the SWP flags. The two HWND values are the special insert-after handles
    ''' that move a window into or out of the topmost band.
    ''' </summary>
    Public Const SWP_NOMOVE As Short = 2
    Public Const SWP_NOSIZE As Short = 1
    Public Const SWP_SHOWWINDOW As Short = &H40
    Public Const SWP_NOACTIVATE As Short = &H10
    Public Const HWND_TOPMOST As Short = -1
    Public Const HWND_NOTOPMOST As Short = -2
    ''' <summary>
    ''' These two values are passed to ShowWindow as show commands, where 2 shows the window
    ''' minimized and 3 shows it maximized.
    ''' </summary>
    Public Const WS_MINIMIZEBOX As Short = 2
    Public Const WS_MAXIMIZEBOX As Short = 3
    ''' <summary>
    ''' OCR_NORMAL identifies the standard arrow for SetSystemCursor, and IDC_WAIT is a stock cursor
    ''' id that can be passed to MouseCursor.
    ''' </summary>
    Public Const OCR_NORMAL As Short = 32512
    Public Const IDC_WAIT As Short = 32514

    '-----------------------------------------------------------------------------------------------------------------
    Public Function loadDLL(ByRef fichier As String) As Integer
        Dim hDll As Integer
        ' Tries the full path in the application folder first. LoadLibrary returns 0 when that
        ' file is missing or cannot be loaded.
        hDll = mapDLL.LoadLibrary(My.Application.Info.DirectoryPath & "\" & fichier)
        If hDll = 0 Then
            ' Retries with the bare name, which lets Windows search its usual directories. If both
            ' attempts fail, 0 is returned as is, so callers must test for 0 before using the
            ' handle.
            hDll = mapDLL.LoadLibrary(fichier)
        End If
        loadDLL = hDll
    End Function

    '-----------------------------------------------------------------------------------------------------------------
    Public Sub FormOnTop(ByRef handle As Integer, ByRef OnTop As Boolean)
        Dim uFlags As Integer
        Dim uOnTop As Integer
        ' NOMOVE and NOSIZE make SetWindowPos ignore the zero position and size passed below, so
        ' only the z-order changes. The combined value is 2 Or 1 Or 64 Or 16 = 83, and NOACTIVATE
        ' leaves the focus where it is.
        uFlags = SWP_NOMOVE Or SWP_NOSIZE Or SWP_SHOWWINDOW Or SWP_NOACTIVATE
        Select Case OnTop
            Case True
                ' -1 lifts the window above every non-topmost window, and -2 returns it to the
                ' normal band.
                uOnTop = HWND_TOPMOST
            Case False
                uOnTop = HWND_NOTOPMOST
        End Select
        Call SetWindowPos(handle, uOnTop, 0, 0, 0, 0, uFlags)
    End Sub

    '-----------------------------------------------------------------------------------------------------------------
    Public Sub FormMaximize(ByRef handle As Integer)
        ' ShowWindow's return value, which reports whether the window was visible before, is
        ' discarded.
        Call ShowWindow(handle, WS_MAXIMIZEBOX)
    End Sub

    '-----------------------------------------------------------------------------------------------------------------
    Public Sub FormMinimize(ByRef handle As Integer)
        Call ShowWindow(handle, WS_MINIMIZEBOX)
    End Sub
    '-----------------------------------------------------------------------------------------------------------------
    Public Function byteToString(ByRef buff() As Byte) As String
        ' Copies bytes up to the first zero byte or to the end of the array, its last element
        ' included. For example, {65, 66, 0} and {65, 66} both give "AB".
        Dim i, j As Integer
        Dim Res As String
        i = 0
        Res = ""
        j = UBound(buff)
        ' AndAlso reads buff(i) only while i is within the array.
        Do While i <= j AndAlso buff(i) <> 0
            Res = Res & Chr(buff(i))
            i = i + 1
        Loop
        byteToString = Res
    End Function
    '-----------------------------------------------------------------------------------------------------------------
    Public Function StringToByte(ByRef buff As String) As Byte()
        Dim i As Integer
        Dim lBuffer() As Byte
        i = 0
        Erase lBuffer
        Dim t As Integer
        ' Using Len(buff) as the upper bound gives one more element than there are characters.
        ' That last element stays 0, so the result is zero-terminated: "AB" gives {65, 66, 0}, and
        ' an empty string gives {0}.
        ReDim Preserve lBuffer(Len(buff))
        For t = 1 To Len(buff)
            ' Asc gives the character's code in the system ANSI code page, the reverse of the Chr
            ' used by byteToString.
            lBuffer(t - 1) = Asc(Mid$(buff, t, 1))
        Next t
        StringToByte = CopyArray(lBuffer)
    End Function

    '-----------------------------------------------------------------------------------------------------------------
    Public Sub MouseCursor(ByRef CursorType As Integer)
        Dim loHCursor As Integer
        ' With hInstance 0, LoadCursor reads CursorType as the id of a stock system cursor, for
        ' example IDC_WAIT (32514) for the wait cursor.
        loHCursor = LoadCursor(0, CursorType)
        ' SetSystemCursor replaces the standard arrow for the whole system, not only for this
        ' program's windows, until it is set again.
        Call SetSystemCursor(loHCursor, OCR_NORMAL)
        Call DestroyCursor(loHCursor)
    End Sub

End Module
