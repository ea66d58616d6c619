' Holds the shared settings for calling the mapping program and turns cadastral references into
' identifiers for it. The settings cover which program is current, its launch command, command
' templates and the identifier format, and they live in public module fields. SIG_SauveContexte
' writes these fields to the INI file, and the formatting functions read them, so they must be set
' before identifiers are built. SIG_Connection starts the program through Shell. SIG_Execute,
' SIG_Terminate and the DDE_* functions only return status codes: 1 for success and 2 for failure.
Option Strict Off
Option Explicit On

Imports Microsoft.VisualBasic
Imports Microsoft.VisualBasic.PowerPacks.Printing.Compatibility.VB6
Imports Microsoft.VisualBasic.Compatibility.VB6
Imports VB6 = Microsoft.VisualBasic.Compatibility.VB6
Imports System.Web
Imports System.Web.HttpUtility
Imports AxShockwaveFlashObjects

Module SIG_DDE

    ''' <summary>
    ''' Selects the current mapping program and holds one of the SIG* constants below, where SIGVIDE
    ''' (0) means none; SIG_Execute decides its result from this value.
    ''' </summary>
    Public Sig_Courant As Integer
    Public Const SIGAPPIA As Short = 1
    Public Const SIGAPIC As Short = 2
    Public Const SIGARCVIEW As Short = 3
    Public Const SIGSTARGIS As Short = 4

    Public Const SIGVIDE As Short = 0
    Public Const SIGFICINI As String = "ddcsig.ini"
    ''' <summary>
    ''' Win32 ANSI GetPrivateProfileStringA: ReturnString must be a preallocated buffer of NumBytes
    ''' characters, and the returned Short is the number of characters copied into it.
    ''' </summary>
    Public Declare Function OSGetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileStringA" (ByVal AppName As String, ByVal KeyName As String, ByVal keydefault As String, ByVal ReturnString As String, ByVal NumBytes As Short, ByVal fileName As String) As Short

    Public SigTopic As String
    Public SigConnect As String
    Public SigAppli As String
    Public SigCreerDoss As String
    Public SigDossXY As String
    Public SigCommande As String
    Public SigCadrerCoord As String
    Public SigCadrerDoss As String
    Public ARCIMS_SEP As String
    Public SigCAjout As String
    Public SigEXE As String
    Public SigRepApp As String
    Public SigDDEInit As String
    Public SigDDEFin As String
    Public SigFicIniComplet As String
    Public SIG_ControlDDE As System.Windows.Forms.TextBox
    Public SIG_CODEINSEE As String
    Public SIG_LGINSEE As Integer
    Public SIG_CAR_NBNUM As Integer
    Public SIG_DDC_NBNUM As Integer
    Public SIG_SEPARATEUR As String
    Public DDE_CONNECT_VISDGI As String
    Public DDE_Fonction As String
    Public OLDDDE_CODE_COMMUNE As String
    Public SIG_COMPOSANT As String
    Public SIG_ATRIBUT As String

	Public Sub SIG_AffecterControl(ByRef txt As System.Windows.Forms.TextBox)
		SIG_ControlDDE = txt
	End Sub
	''' <summary>
	''' Sends the init command, then closes; On Error Resume Next hides any error, and both return
	''' codes are discarded.
	''' </summary>
	Public Sub SIG_AppelApresConnexion()
		On Error Resume Next
		SIG_Execute(SigDDEInit)
		SIG_Terminate()
	End Sub
	
	''' <summary>
	''' Returns 1 once SigEXE has been started by Shell, and 2 when no command is configured or
	''' Shell raises an error; Shell does not wait for the program to be ready.
	''' </summary>
	Public Function SIG_Connection() As Integer
		On Error GoTo SIG_Connectioner
		
		If SigEXE = "" Then
			MsgBox("Il n'y a pas de commande enregistrée pour l'appel du module cartographique.")
			SIG_Connection = 2
			Exit Function
		End If
		
			
		'execute le fichier
		Shell(SigEXE, AppWinStyle.NormalFocus)
		
SIG_Connectionsortir: 
		
		SIG_Connection = 1
		Exit Function

SIG_Connectioner: 
		
		Call Erreur("SIG_Connection", Err.Number, _
		"Votre SIG n'est pas correctement configuré." & vbCrLf & "Impossible de réaliser le cadrage." & vbCrLf & "Merci de contacter votre administrateur.")
		SIG_Connection = 2
		
	End Function

	''' <summary>
	''' Returns 1 only when Sig_Courant is SIGAPPIA, SIGAPIC or SIGARCVIEW, and 2 for any other
	''' value, including SIGSTARGIS and SIGVIDE; cmd appears only in the error message.
	''' </summary>
	Public Function SIG_Execute( ByRef cmd As Object) As Integer
		On Error GoTo SIG_Executeer
		
		If Sig_Courant = SIGAPPIA Or Sig_Courant = SIGARCVIEW Or Sig_Courant = SIGAPIC Then
			SIG_Execute = 1
		Else
			SIG_Execute = 2
		End If
		
SIG_Executesortir: 
		Exit Function

SIG_Executeer: 
		MsgBox("Err commande DDE " & cmd)
		SIG_Execute = 2
		Exit Function

	End Function
	Public Function SIG_Terminate() As Integer
		On Error GoTo SIG_Terminateer
		
		SIG_Terminate = 1
		
		
SIG_Terminatesortir: 
		
		Exit Function
SIG_Terminateer: 
		MsgBox("ERR fin connexion DDE " & Err.Description)
		SIG_Terminate = 2
		Exit Function
	End Function
	''' <summary>
	''' Writes the current settings into the INI, CMD and FORMAT sections of SigFicIniComplet; a
	''' later load must read back these same key names.
	''' </summary>
	Public Sub SIG_SauveContexte()
		' Str adds a leading space for non-negative numbers, so SIGAPIC is stored as " 2".
		Call GEN_EcrireFicIni(SigFicIniComplet, "INI", "SIG", Str(Sig_Courant))
		
		Call GEN_EcrireFicIni(SigFicIniComplet, "CMD", "SIGEXE", SigEXE)
		
		Call GEN_EcrireFicIni(SigFicIniComplet, "CMD", "SIGCNT", SigConnect)
		
		Call GEN_EcrireFicIni(SigFicIniComplet, "CMD", "SIGAPP", SigAppli)
		
		Call GEN_EcrireFicIni(SigFicIniComplet, "CMD", "SIGCMD", SigCommande)
		
		Call GEN_EcrireFicIni(SigFicIniComplet, "CMD", "SIGDEEInit", SigDDEInit)
		
		Call GEN_EcrireFicIni(SigFicIniComplet, "CMD", "SIGDDEFin", SigDDEFin)
		
		Call GEN_EcrireFicIni(SigFicIniComplet, "CMD", "SIGCMDA", SigCAjout)
		
		Call GEN_EcrireFicIni(SigFicIniComplet, "CMD", "SIGCADRERCOORD", SigCadrerCoord)
		
		Call GEN_EcrireFicIni(SigFicIniComplet, "CMD", "SIGCADRERDOSS", SigCadrerDoss)
		
		Call GEN_EcrireFicIni(SigFicIniComplet, "FORMAT", "CODEINSEE", SIG_CODEINSEE)
		
		Call GEN_EcrireFicIni(SigFicIniComplet, "FORMAT", "CAR_NBNUM", SIG_CAR_NBNUM)
		
		Call GEN_EcrireFicIni(SigFicIniComplet, "FORMAT", "DDC_NBNUM", SIG_DDC_NBNUM)
		
		Call GEN_EcrireFicIni(SigFicIniComplet, "CMD", "SIGTOPIC", SigTopic)

	End Sub

	''' <summary>
	''' Replaces only the first "?" in cmd with Arg, e.g. "CADRER ?" with Arg "A12" gives "CADRER
	''' A12"; a command without "?" comes back unchanged.
	''' </summary>
	Public Function SIG_CommandeArgument2(ByRef cmd As Object, ByRef Arg As String) As String
		SIG_CommandeArgument2 = ""
		
		Dim pos As Integer
		pos = InStr(1, cmd, "?")
		If pos > 0 Then
			SIG_CommandeArgument2 = Left(cmd, pos - 1) & Arg & Mid(cmd, pos + 1)
		Else
			SIG_CommandeArgument2 = cmd
		End If
		
	End Function
	''' <summary>
	''' Brings the window whose title matches SigAppli to the front; On Error Resume Next turns a
	''' missing window into a silent no-op.
	''' </summary>
	Public Sub SIG_Active()
		On Error Resume Next
		AppActivate((SigAppli))
	End Sub
	''' <summary>
	''' Joins a commune part, the alphabetic prefix and a padded number with SIG_SEPARATEUR.
	''' Example: SIG_CODEINSEE has no "_", SIG_LGINSEE is 3, SIG_CAR_NBNUM is 4 and the separator is
	''' "-", so CodeInsee "75056" with refcad "AB12" gives "056-AB-0012".
	''' </summary>
	Public Function Sig_ConstituerIdParcelleSIG(ByRef CodeInsee As String, ByRef refcad As String) As String
		Dim Resultat As String
		Dim pos As Integer
		Dim ipos As Integer
		Resultat = ""
		pos = 1
		
		' Scans from the right so pos ends on the last non-digit, and the digits after it form the
		' number; an all-digit or empty refcad leaves pos at 0.
		pos = Len(refcad)
		Do While pos >= 1
			If IsNumeric(Mid(refcad, pos, 1)) = False Then Exit Do
			pos = pos - 1
		Loop 
		
		If pos > 0 Then
			'tester s'il ya des caracteres separateurs
			ipos = InStr((SIG_CODEINSEE), "_")
			If ipos > 0 Then
				Resultat = Mid(CodeInsee, ipos + 1) & SIG_SEPARATEUR
			Else
				' Lengths 1 to 5 keep that many right-hand characters. A length of 6 or more pads
				' a numeric code to six digits, e.g. "75056" becomes "075056". A length of 0 or
				' below adds no commune part.
				If SIG_LGINSEE < 6 Then
					If SIG_LGINSEE > 0 Then
						Resultat = Right(CodeInsee, SIG_LGINSEE) & SIG_SEPARATEUR
					End If
				Else
					Resultat = VB6.Format(CodeInsee, "0#####") & SIG_SEPARATEUR
				End If
			End If
			Resultat = Resultat & Mid(refcad, 1, pos) & SIG_SEPARATEUR
		Else
			' With no prefix, the commune code is used as-is and the number is appended to it
			' without any separator.
			Resultat = CodeInsee
		End If
		
		If pos < Len(refcad) Then
			' SIG_CAR_NBNUM sets the number width: 0 or 1 drops leading zeros through Val, 2 to 4
			' pad to that many digits, and larger values also pad to four.
			Select Case SIG_CAR_NBNUM
				Case 0, 1
					Resultat = Resultat & Val(Mid(refcad, pos + 1))
				Case 2
					Resultat = Resultat & VB6.Format(Mid(refcad, pos + 1), "0#")
				Case 3
					Resultat = Resultat & VB6.Format(Mid(refcad, pos + 1), "0##")
				Case 4
					Resultat = Resultat & VB6.Format(Mid(refcad, pos + 1), "0###")
				Case Else
					Resultat = Resultat & VB6.Format(Mid(refcad, pos + 1), "0###")
			End Select
		End If
		Sig_ConstituerIdParcelleSIG = Resultat
	End Function

	''' <summary>
	''' refcad is ByRef, so the commune-prefixed form built below is also visible to the caller.
	''' </summary>
	Public Function Sig_ConstituerIdParcelleDDC(ByRef refcad As String) As String
		Dim Resultat As String
		Dim pos As Integer
		pos = 1
		' When SIG_LGINSEE is 0 and a commune code is known, refcad becomes that code, three
		' spaces, and refcad right-aligned in six characters, then trimmed; Trim removes only
		' outer spaces, so the inner ones stay in the prefix.
		If ((SIG_LGINSEE = 0) And (OLDDDE_CODE_COMMUNE <> "")) Then
			refcad = Trim(OLDDDE_CODE_COMMUNE & "   " & Space(6 - Len(refcad)) & refcad)
		End If
		
		pos = Len(refcad)
		Do While pos >= 1
			If IsNumeric(Mid(refcad, pos, 1)) = False Then Exit Do
			pos = pos - 1
		Loop 
		
		If pos > 0 Then
			Resultat = Mid(refcad, 1, pos)
		Else
			Resultat = ""
		End If
		
		If pos < Len(refcad) Then
			' The selector is the constant 4, so the trailing number is always padded to four
			' digits, e.g. "AB12" becomes "AB0012" and "12" becomes "0012".
			Select Case 4
				Case 0, 1
					Resultat = Resultat & Val(Mid(refcad, pos + 1))
				Case 2
					Resultat = Resultat & VB6.Format(Mid(refcad, pos + 1), "0#")
				Case 3
					Resultat = Resultat & VB6.Format(Mid(refcad, pos + 1), "0##")
				Case 4
					Resultat = Resultat & VB6.Format(Mid(refcad, pos + 1), "0###")
				Case Else
					Resultat = Resultat & VB6.Format(Mid(refcad, pos + 1), "0###")
			End Select
		End If
		Sig_ConstituerIdParcelleDDC = Resultat
	End Function


	''' <summary>
	''' Like DDE_Execute and DDE_Terminate, returns 1 unless an error is raised; in that case it
	''' shows a message box and returns 2.
	''' </summary>
	Public Function DDE_Connection( ByRef DdeConnect As String) As Integer
		On Error GoTo Lerr
		
		DDE_Connection = 1
		
Lsortir: 
		
		Exit Function
Lerr: 
		MsgBox(CStr(Err.Number) & "   29 " & Err.Description)
		DDE_Connection = 2
		Exit Function
	End Function
	Public Function DDE_Execute( ByRef cmd As Object) As Integer
		On Error GoTo DDE_Executeer

		DDE_Execute = 1
		


DDE_Executesortir: 
		Exit Function

DDE_Executeer: 
		MsgBox("Err commande DDE " & cmd)
		DDE_Execute = 2
		Exit Function

	End Function
	Public Function DDE_Terminate() As Integer
		On Error GoTo DDE_Terminateer

		DDE_Terminate = 1


DDE_Terminatesortir: 

		Exit Function
DDE_Terminateer: 
		MsgBox("ERR fin connexion DDE " & Err.Description)
		DDE_Terminate = 2
		Exit Function
	End Function
End Module
