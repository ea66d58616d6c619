Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports Microsoft.VisualBasic.Compatibility.VB6

''' <summary>
''' Wrappers around ANSI Win32 calls for the file and folder dialogs, long path names and window
''' placement; pointers and handles are held as 32-bit Integer.
''' </summary>
Module APIWindows

	' constantes
	Private Const SW_RESTORE As Short = 9
	Private Const INFINITE As Short = -1
	Private Const NORMAL_PRIORITY_CLASS As Short = &H20s
	Private Const GWL_EXSTYLE As Short = -20
	Private Const WS_EX_APPWINDOW As Integer = &H40000
	Private Const BIF_RETURNONLYFSDIRS As Short = &H1s
	Private Const BIF_DONTGOBELOWDOMAIN As Short = &H2s
	Private Const OFN_HIDEREADONLY As Short = &H4s


	' NOTIFYICONDATA
	Public nid As NOTIFYICONDATA
	Public Const NIM_ADD As Short = &H0s
	Public Const NIM_MODIFY As Short = &H1s
	Public Const NIM_DELETE As Short = &H2s
	Public Const NIF_MESSAGE As Short = &H1s
	Public Const NIF_ICON As Short = &H2s
	Public Const NIF_TIP As Short = &H4s
	Public Const WM_MOUSEMOVE As Short = &H200s
	Public Const WM_LBUTTONDOWN As Short = &H201s
	Public Const WM_LBUTTONUP As Short = &H202s
	Public Const WM_LBUTTONDBLCLK As Short = &H203s
	Public Const WM_RBUTTONDOWN As Short = &H204s
	Public Const WM_RBUTTONUP As Short = &H205s
	Public Const WM_RBUTTONDBLCLK As Short = &H206s

	'shell32
	Private Declare Function SHGetPathFromIDList Lib "shell32" (ByVal pidList As Integer, ByVal lpBuffer As String) As Integer
	Public Declare Function Shell_NotifyIcon Lib "shell32" Alias "Shell_NotifyIconA" (ByVal dwMessage As Integer, ByRef pnid As NOTIFYICONDATA) As Boolean
	Private Declare Function SHBrowseForFolder Lib "shell32" (ByRef lpbi As BrowseInfo) As Integer

	'user32
	Private Declare Function GetOpenFileName Lib "comdlg32.dll" Alias "GetOpenFileNameA" (ByRef pOpenfilename As OPENFILENAME) As Integer
	Private Declare Function GetForegroundWindow Lib "user32" () As Integer
	Private Declare Function GetWindowLong Lib "user32" Alias "GetWindowLongA" (ByVal hwnd As Integer, ByVal nIndex As Integer) As Integer
	Private Declare Function FindWindow Lib "user32" Alias "FindWindowA" (ByVal lpClassName As String, ByVal lpWindowName As String) As Integer
	Public Declare Function SetForegroundWindow Lib "user32" (ByVal hwnd As Integer) As Integer
	Private Declare Function SetWindowLong Lib "user32" Alias "SetWindowLongA" (ByVal hwnd As Integer, ByVal nIndex As Integer, ByVal dwNewLong As Integer) As Integer
	Private Declare Function SetWindowPos Lib "user32" (ByVal hwnd As Integer, ByVal hWndInsertAfter As Integer, ByVal x As Integer, ByVal y As Integer, ByVal cx As Integer, ByVal cy As Integer, ByVal wFlags As Integer) As Integer
	Private Declare Function ShowWindowAsync Lib "user32" (ByVal hwnd As Integer, ByVal nCmdShow As Integer) As Integer
	Private Declare Function WaitForInputIdle Lib "user32" (ByVal hProcess As Integer, ByVal dwMilliseconds As Integer) As Integer

	'kernel32
	Private Declare Function CloseHandle Lib "kernel32" (ByVal hObject As Integer) As Integer
	Private Declare Function GetLongPathName Lib "kernel32" Alias "GetLongPathNameA" (ByVal lpszShortPath As String, ByVal lpszLongPath As String, ByVal cchBuffer As Integer) As Integer
	Private Declare Function lstrcat Lib "kernel32" Alias "lstrcatA" (ByVal lpString1 As String, ByVal lpString2 As String) As Integer
	Public Declare Function MultiByteToWideChar Lib "kernel32" (ByVal CodePage As Integer, ByVal dwFlags As Integer, ByVal lpMultiByteStr As String, ByVal cchMultiByte As Integer, ByVal lpWideCharStr As Integer, ByVal cchWideChar As Integer) As Integer
	Public Declare Function WideCharToMultiByte Lib "kernel32" (ByVal CodePage As Integer, ByVal dwFlags As Integer, ByVal lpWideCharStr As Integer, ByVal cchWideChar As Integer, ByVal lpMultiByteStr As String, ByVal cchMultiByte As Integer, ByVal lpDefaultChar As Integer, ByVal lpUsedDefaultChar As Integer) As Integer
	Public Const CP_UTF8 As Integer = 65001

	Public Declare Sub PutMem4 Lib "msvbvm60" (ByRef Destination As Long, ByRef Value As Long)
	Public Declare Function SysAllocStringLen Lib "oleaut32" (ByVal OleStr As Integer, ByVal bLen As Integer) As Integer
	Public Declare Function SysAllocStringByteLen Lib "oleaut32" (ByVal OleStr As Integer, ByVal bLen As Integer) As Integer

	'	**** API Net HTTP ****
	'	***********************

	Public Declare Function InternetOpen Lib "wininet.dll" Alias "InternetOpenA" (ByVal sAgent As String, ByVal lAccessType As Integer, ByVal sProxyName As String, ByVal sProxyBypass As String, ByVal lFlags As Integer) As Integer
	Public Declare Function InternetOpenUrl Lib "wininet.dll" Alias "InternetOpenUrlA" (ByVal hOpen As Integer, ByVal sUrl As String, ByVal sHeaders As String, ByVal lLength As Integer, ByVal lFlags As Integer, ByVal lContext As Integer) As Integer
	Public Declare Function InternetReadFile Lib "wininet.dll" (ByVal hFile As Integer, ByVal sBuffer As String, ByVal lNumBytesToRead As Integer, ByRef lNumberOfBytesRead As Integer) As Short
	Public Declare Function InternetCloseHandle Lib "wininet.dll" (ByVal hInet As Integer) As Short


	''' <summary>
	''' Retourne le nom du fichier sous forme longue avec majuscules/minuscules correctes.
	''' </summary>
	''' <param name="FullPath"></param>
	''' <returns></returns>
	''' <remarks>En cas d'erreur, retourne le nom initial.</remarks>
	Public Function API_GetLongFileName(ByVal FullPath As String) As String
		On Error GoTo ErrorHandler
		Dim NbChr As Integer
		Dim LongPath As String
		LongPath = New String(Chr(0), 260)
		' The 260-character buffer is padded with nulls; the count returned excludes the
		' terminator, so Left$ keeps only the name that was written.
		NbChr = GetLongPathName(FullPath, LongPath, Len(LongPath))
		If NbChr > 0 AndAlso NbChr < Len(LongPath) Then
			Return Left$(LongPath, NbChr)
		End If
		API_GetLongFileName = FullPath
ExitHere:
		Exit Function
ErrorHandler:
		Call WriteLog("APIWindows.API_GetLongFileName", Err.Number, Err.Description)
		API_GetLongFileName = FullPath
		Resume ExitHere
	End Function

	''' <summary>
	''' Boite de dialogue standard de choix de fichier
	''' </summary>
	''' <param name="Handle">Handle de fenêtre propriétaire (optionnel, préférer la fenêtre principale s'il y a lieu)</param>
	''' <param name="Titre">Titre pour la boite de dialogue.</param>
	''' <param name="Filtre">Filtre à utiliser, sous la forme "xxx|*.xxx|yyy|*.yyy|...", se terminant par un |</param>
	''' <param name="RepParDefaut">Répertoire par défaut lors de l'ouverture de la boite de dialogue (optionnel)</param>
	''' <returns>le chemin complet du fichier sélectionné, ou "false" en cas d'erreur.</returns>
	''' <remarks></remarks>
	Public Function API_SelectFile(ByRef Handle As Integer, ByRef Titre As String, ByRef TypeRetour As RetourFichier, Optional ByRef Filtre As String = "", Optional ByRef RepParDefaut As String = "") As String
		On Error GoTo ErrorHandler

		' remplacer les | par des NULL
		Filtre = Replace(Filtre, "|", ControlChars.NullChar) & ControlChars.NullChar & ControlChars.NullChar

		' récupèration du foreground window
		Dim hWndOwner As Integer = GetForegroundWindow
		OnTop(mainApp, True)

		'	From the SDK help file
		'	------------------------------------------
		Dim OFN As OPENFILENAME
		' The dialog checks lStructSize to know which layout of the structure it was given.
		OFN.lStructSize = Len(OFN)
		If hWndOwner > 0 Then OFN.hwndOwner = hWndOwner
		OFN.lpstrFilter = Filtre
		' The buffer length and nMaxFile must agree; a selected path longer than the buffer makes
		' GetOpenFileName return zero.
		OFN.lpstrFile = New String(ControlChars.NullChar, 254)
		OFN.nMaxFile = 254
		OFN.lpstrFileTitle = New String(ControlChars.NullChar, 254)
		OFN.nMaxFileTitle = 254
		OFN.lpstrTitle = Titre
		' Hides the read-only check box in the dialog.
		OFN.flags = OFN_HIDEREADONLY
		If Not Vide(RepParDefaut) Then
			OFN.lpstrInitialDir = RepParDefaut
		Else
			' Without a default folder, the dialog opens in the application folder.
			OFN.lpstrInitialDir = My.Application.Info.DirectoryPath
		End If
		' affichage de la boite de dialogue
		If GetOpenFileName(OFN) > 0 Then
			' A TypeRetour outside the two members leaves the result unassigned.
			Select Case TypeRetour
				Case RetourFichier.CHEMIN_PLUS_NOM
					' The dialog writes a null-terminated string into the padded buffer, so
					' "C:\a.txt\0\0..." is cut to "C:\a.txt".
					If InStr(1, OFN.lpstrFile, ControlChars.NullChar) > 0 Then
						API_SelectFile = Trim$(Left$(OFN.lpstrFile, InStr(1, OFN.lpstrFile, ControlChars.NullChar) - 1))
					Else
						API_SelectFile = Trim$(OFN.lpstrFile)
					End If
				Case RetourFichier.SEULEMENT_NOM
					' lpstrFileTitle holds only the name and extension, without the folder.
					If InStr(1, OFN.lpstrFileTitle, ControlChars.NullChar) > 0 Then
						API_SelectFile = Trim$(Left$(OFN.lpstrFileTitle, InStr(1, OFN.lpstrFileTitle, ControlChars.NullChar) - 1))
					Else
						API_SelectFile = Trim$(OFN.lpstrFileTitle)
					End If
			End Select
		End If
		OnTop(mainApp, False)
ExitHere:
		Exit Function
ErrorHandler:
		Call WriteLog("APIWindows.API_SelectFile", Err.Number, Err.Description)
		' Errors return the text "false", not an empty string, so callers must test for both.
		API_SelectFile = "false"
		Resume ExitHere
	End Function

	''' <summary>
	''' Met une fenêtre Form de VB au premier plan.
	''' </summary>
	''' <param name="Frm">Form à passer au premier plan.</param>
	''' <param name="OnTop">True = au premier plan ; False = au second plan.</param>
	Public Sub OnTop(ByVal Frm As Form, ByVal OnTop As Boolean)

		If Frm.Visible Then
			If OnTop Then
				' Pixels are turned into twips and divided back by twips per pixel, so the current
				' position and size pass through unchanged. Hidden forms are left alone.
				SetWindowPos(Frm.Handle.ToInt32, HWND_TOPMOST, PixelsToTwipsX(Frm.Left) / TwipsPerPixelX, PixelsToTwipsY(Frm.Top) / TwipsPerPixelY, PixelsToTwipsX(Frm.Width) / TwipsPerPixelX, PixelsToTwipsY(Frm.Height) / TwipsPerPixelY, 0)
			Else
				SetWindowPos(Frm.Handle.ToInt32, HWND_NOTOPMOST, PixelsToTwipsX(Frm.Left) / TwipsPerPixelX, PixelsToTwipsY(Frm.Top) / TwipsPerPixelY, PixelsToTwipsX(Frm.Width) / TwipsPerPixelX, PixelsToTwipsY(Frm.Height) / TwipsPerPixelY, 0)
			End If
		End If

	End Sub

	''' <summary>
	''' Boite de dialogue de sélection d'un répertoire.
	''' </summary>
	''' <param name="Handle">Handle de fenêtre propriétaire (optionnel, préférer la fenêtre principale s'il y a lieu)</param>
	''' <param name="Titre">Titre pour la boite de dialogue.</param>
	''' <returns>le chemin du répertoire sélectionné, ou une chaine vide en cas d'annulation de la boite de dialogue.</returns>
	''' <remarks></remarks>
	Public Function API_SelectFolder(ByRef Handle As Integer, ByRef Titre As String) As String
		On Error GoTo ErrorHandler

		' récupèration du foreground window
		Dim hWndOwner As Integer = GetForegroundWindow
		OnTop(mainApp, True)

		Dim ID As Integer
		Dim schPath As String
		Dim bi As BrowseInfo
		' avoir un titre
		Dim TitreBoite As String = Titre
		If hWndOwner > 0 Then
			bi.hwndOwner = hWndOwner
		End If
		' The title is copied into unmanaged memory that stays valid while the dialog is shown,
		' which puts a text pointer into the Integer field lpszTitle.
		Dim pTitre As IntPtr = Marshal.StringToHGlobalAnsi(TitreBoite)
		bi.lpszTitle = pTitre.ToInt32
		' The flags are separate bits (1 and 2), so adding them equals combining them: only
		' file-system folders, and no browsing below the domain.
		bi.ulFlags = BIF_RETURNONLYFSDIRS + BIF_DONTGOBELOWDOMAIN
		' afficher la boite de dialogue standard windows
		' on reçoit en retour un ID
		ID = SHBrowseForFolder(bi)
		Marshal.FreeHGlobal(pTitre)
		' ID is the item list returned by the dialog; zero means the dialog was cancelled.
		If ID Then
			' avec l'ID obtenu, rechercher le répertoire
			schPath = New String(Chr(0), 260)
			SHGetPathFromIDList(ID, schPath)
			Marshal.FreeCoTaskMem(New IntPtr(ID))
			' The path is cut at the first null of the 260-character buffer.
			API_SelectFolder = Left$(schPath, InStr(schPath, Chr(0)) - 1)
		Else
			' Cancel gives an empty string, while an error gives "false".
			API_SelectFolder = ""
		End If
		OnTop(mainApp, False)
ExitHere:
		Exit Function
ErrorHandler:
		Call WriteLog("APIWindows.API_SelectFolder", Err.Number, Err.Description)
		API_SelectFolder = "false"
		Resume ExitHere
	End Function

	''' <summary>
	''' Forcer l'affichage dans la barre des tâches d'une fenêtre inactive.
	''' </summary>
	''' <param name="hwnd">Handle de la fenêtre à traiter</param>
	Public Sub API_ShowInTaskbar(ByVal hwnd As Integer)
		Call WriteLog("coucou...", Nothing, "petit coucou")
		' OR keeps the existing extended styles and only adds WS_EX_APPWINDOW, which requests a
		' taskbar button for the window.
		SetWindowLong(hwnd, GWL_EXSTYLE, GetWindowLong(hwnd, GWL_EXSTYLE) Or WS_EX_APPWINDOW)
	End Sub

	''' <summary>
	''' Field order must match the shell's BROWSEINFO; every pointer is a 32-bit Integer, so this
	''' layout fits a 32-bit process only.
	''' </summary>
	Public Structure BrowseInfo
		Public hwndOwner As Integer
		Public pIDLRoot As Integer
		Public pszDisplayName As Integer
		Public lpszTitle As Integer
		Public ulFlags As Integer
		Public lpfnCallback As Integer
		Public lParam As Integer
		Public iImage As Integer
	End Structure

	Public Structure NOTIFYICONDATA
		Public cbSize As Integer
		Public hwnd As Integer
		Public uId As Integer
		Public uFlags As Integer
		Public uCallBackMessage As Integer
		Public hIcon As Integer
		''' <summary>
		''' The tip is a fixed 64-character array, as the ANSI notify-icon structure expects.
		''' </summary>
		<MarshalAs(UnmanagedType.ByValArray, SizeConst:=64), VBFixedString(64)> Public szTip() As Char
	End Structure

	''' <summary>
	''' Field order and types must match the ANSI OPENFILENAME read by GetOpenFileNameA.
	''' </summary>
	Public Structure OPENFILENAME
		Public lStructSize As Integer
		Public hwndOwner As Integer
		Public hInstance As Integer
		Public lpstrFilter As String
		Public lpstrCustomFilter As String
		Public nMaxCustFilter As Integer
		Public nFilterIndex As Integer
		Public lpstrFile As String
		Public nMaxFile As Integer
		Public lpstrFileTitle As String
		Public nMaxFileTitle As Integer
		Public lpstrInitialDir As String
		Public lpstrTitle As String
		Public flags As Integer
		Public nFileOffset As Short
		Public nFileExtension As Short
		Public lpstrDefExt As String
		Public lCustData As Integer
		Public lpfnHook As Integer
		Public lpTemplateName As String
	End Structure

	''' <summary>
	''' Chooses whether API_SelectFile returns the full path or only the file name.
	''' </summary>
	Public Enum RetourFichier As Integer
		CHEMIN_PLUS_NOM = 1
		SEULEMENT_NOM = 2
	End Enum
End Module
