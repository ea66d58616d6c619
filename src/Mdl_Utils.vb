Option Explicit On

Module Mdl_Utils

    Private Const GWL_STYLE As Short = -16
    Private Const MF_BYCOMMAND As Integer = &H0
    Private Const MF_BYPOSITION As Short = &H400
    Private Const SC_MINIMIZE As Short = &HF020S
    Private Const SC_MAXIMIZE As Short = &HF030S
    Private Const SC_CLOSE As Short = 6
    Private Const WS_MAXIMIZEBOX As Integer = &H10000
    Private Const WS_MINIMIZEBOX As Integer = &H20000
    Private Const WS_SYSMENU As Integer = &H80000
    ''' <summary>
    ''' Holds the window style saved by the last EffacerBarreControle call so AfficherBarreControle
    ''' can put it back. It is one module-wide value, so hiding the bar on two windows keeps only
    ''' the second window's style, and restoring before any hide writes a style of 0.
    ''' </summary>
    Private lAncienStyle As Integer

    ''' <summary>
    ''' The ANSI profile function copies the value, or the default, into the caller's preallocated
    ''' string and returns how many characters it copied. The readers below use that count to cut
    ''' the text out of their space-filled buffer.
    ''' </summary>
    Public Declare Function OSGetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileStringA" (ByVal AppName As String, ByVal KeyName As String, ByVal keydefault As String, ByVal ReturnString As String, ByVal NumBytes As Short, ByVal Filename As String) As Short

    Public Declare Function OSWritePrivateProfileString Lib "kernel32" Alias "WritePrivateProfileStringA" (ByVal AppName As String, ByVal KeyName As String, ByVal keydefault As String, ByVal Filename As String) As Short
    Public Declare Function OSGetPrivateProfileSection Lib "kernel32" Alias "GetPrivateProfileSectionA" (ByVal lpAppName As String, ByVal lpReturnedString As String, ByVal nSize As Integer, ByVal lpFileName As String) As Short
    Public myDDC_MDI As AbstractFlashApplication
    Public Str_Cmd As String

    ''Déclaration permettant d'effacer la barre de controle (réduire ... fermer) 
    ''sur une forme FORM
    Private Declare Function DeleteMenu Lib "user32" (ByVal hMenu As Integer, ByVal nPosition As Integer, ByVal wFlags As Integer) As Integer

    Private Declare Function GetSystemMenu Lib "user32" (ByVal hWnd As Integer, ByVal bRevert As Integer) As Integer

    Private Declare Function GetWindowLong Lib "user32" Alias "GetWindowLongA" (ByVal hWnd As Integer, ByVal nIndex As Integer) As Integer

    Private Declare Function SetWindowLong Lib "user32" Alias "SetWindowLongA" (ByVal hWnd As Integer, ByVal nIndex As Integer, ByVal dwNewLong As Integer) As Integer

    Private Declare Function DrawMenuBar Lib "user32" (ByVal hWnd As Integer) As Integer

    ''' <summary>
    ''' Clears the WS_SYSMENU bit from the window style, which hides the system menu and the caption
    ''' buttons. DrawMenuBar then repaints the frame with the new style.
    ''' </summary>
    Public Sub EffacerBarreControle(ByRef hWnd As Integer)
        On Error GoTo GestError

        Dim LongRes As Integer

        LongRes = GetWindowLong(hWnd, GWL_STYLE)
        ' The full style is saved before the bit is cleared so AfficherBarreControle can restore
        ' it exactly.
        lAncienStyle = LongRes
        LongRes = LongRes And Not WS_SYSMENU

        Call SetWindowLong(hWnd, GWL_STYLE, LongRes)
        Call DrawMenuBar(hWnd)

Exit Sub

GestError:
        Erreur("EffacerBarreControle", Err.Number, Err.Description)
    End Sub

    Public Sub AfficherBarreControle(ByRef hWnd As Integer)
        On Error GoTo GestError

        ' Writes back the style saved by the last EffacerBarreControle rather than just setting
        ' WS_SYSMENU again, so any other style bits are restored as well.
        Call SetWindowLong(hWnd, GWL_STYLE, lAncienStyle)
        Call DrawMenuBar(hWnd)

Exit Sub

GestError:
        Erreur("AfficherBarreControle", Err.Number, Err.Description)
    End Sub

    Public Sub ActiverCroix(ByRef hWnd As Integer)
        On Error GoTo GestError

        Dim hMenu As Integer

        ' Passing True resets the system menu to its default copy, which brings back an entry
        ' removed by DesactiverCroix. The returned handle is not used.
        hMenu = GetSystemMenu(hWnd, True)
        Call DrawMenuBar(hWnd)

Exit Sub

GestError:
        Erreur("ActiverCroix", Err.Number, Err.Description)
    End Sub

    Public Sub DesactiverCroix(ByRef hWnd As Integer)
        On Error GoTo GestError

        ' Because MF_BYPOSITION is set, SC_CLOSE (6) is read as a zero-based position, not a
        ' command ID. The call removes the seventh entry of the window's current system menu.
        Call DeleteMenu(GetSystemMenu(hWnd, 0), SC_CLOSE, MF_BYPOSITION)
        Call DrawMenuBar(hWnd)

Exit Sub

GestError:
        Erreur("DesactiverCroix", Err.Number, Err.Description)
    End Sub

    ''' <summary>
    ''' Builds one trace line and passes it to Frm_Debug only while G_DebugDDC is on. When tParam is
    ''' an array, each element is added on its own tabbed line. For example, tParam = {5, DBNull}
    ''' adds "(0)=5" and "(1)=Null". The default "" is not an array, so only "function : message" is
    ''' sent.
    ''' </summary>
    Public Sub DebugDDC(ByRef sFonction As String, ByRef sMsg As String, Optional ByRef tParam As Object = "")
        On Error GoTo GestError
        Dim iBoucle As Integer
        Dim sMessage As String

        If Not G_DebugDDC Then Exit Sub

        sMessage = sFonction & " : " & sMsg
        If IsArray(tParam) Then
            For iBoucle = 0 To UBound(CType(tParam, Array))
                sMessage = sMessage & vbCrLf & vbTab & "(" & iBoucle & ")=" & IIf(IsDBNull(tParam(iBoucle)), "Null", tParam(iBoucle))
            Next iBoucle
        End If
        Frm_Debug.ajouterMessageDebug(sMessage & vbCrLf)

Exit Sub

GestError:
        Erreur("DebugDDC", Err.Number, Err.Description)

    End Sub
    ''' <summary>
    ''' Does the same as DebugDDC, but is gated by G_PerfDDC and writes to Frm_Perf.
    ''' </summary>
    Public Sub PerfDDC(ByRef sFonction As String, ByRef sMsg As String, Optional ByRef tParam As Object = "")
        On Error GoTo GestError
        Dim iBoucle As Integer
        Dim sMessage As String

        If Not G_PerfDDC Then Exit Sub

        sMessage = sFonction & " : " & sMsg
        If IsArray(tParam) Then
            For iBoucle = 0 To UBound(CType(tParam, Array))
                sMessage = sMessage & vbCrLf & vbTab & "(" & iBoucle & ")=" & IIf(IsDBNull(tParam(iBoucle)), "Null", tParam(iBoucle))
            Next iBoucle
        End If

        Frm_Perf.ajouterMessagePerf(sMessage & vbCrLf)

Exit Sub

GestError:
        Erreur("PerfDDC", Err.Number, Err.Description)

    End Sub
    Public Sub GEN_LireVariableEnvDDC(ByRef Categorie As String, ByRef item As String, ByRef Valeur As String, ByRef defaut As String)

        Dim retour As Integer

        ' The 255-space buffer sets the longest value that can be read. The API cuts longer values
        ' to fit and returns only the count it copied.
        Dim classe As String = New String(" "c, 255)

        retour = Mdl_Utils.OSGetPrivateProfileString(Categorie, item, defaut, classe, CType(Len(classe), Short), My.Application.Info.DirectoryPath & "\DDC.INI")

        ' Keeps only the characters the API reported. For a stored value "ABC", retour is 3 and
        ' Valeur becomes "ABC" without the trailing spaces.
        Valeur = Mid(classe, 1, retour)

    End Sub

    Public Sub GEN_EcrireVariableEnvDDC(ByRef Categorie As String, ByRef item As String, ByRef Valeur As String)

        Dim retour As Short

        retour = Mdl_Utils.OSWritePrivateProfileString(Categorie, item, Valeur, My.Application.Info.DirectoryPath & "\DDC.INI")
    End Sub
    ''' <summary>
    ''' Loads the global settings from G_ApParametre through Gen_LireParametreDDC, then pushes the
    ''' editor settings into G_ApCourrier and G_ApTableur. The error handler resumes at the next
    ''' statement, so one failing read does not stop the rest.
    ''' </summary>
    Public Sub ReadInit()
        On Error GoTo ReadInit_Err

        Dim strTmp As String

        strTmp = ""
        Gen_LireParametreDDC("EDITION", "REP_MODELE", G_Courrier_RepertoireModele, "")
        Gen_LireParametreDDC("EDITION", "REP_TAXEDEFAUT", G_Taxe_RepertoireModele, "")
        Gen_LireParametreDDC("EDITION", "MACRO", G_Courrier_ModeleMacro, "")
        Gen_LireParametreDDC("EDITION", "REP_COURRIERATTENTE", G_Courrier_RepCourriersAttente, "")
        Gen_LireParametreDDC("EDITION", "TYPE_EDITEUR", G_Courrier_TypeEditeur, "2")
        Gen_LireParametreDDC("EDITION", "TYPE_FUSION_ARRETE", G_Arrete_Fusion, "0")
        Gen_LireParametreDDC("EDITION", "REP_FICREGLEMENT", G_RepertoireDocumentPLU, "")

        'lecture des parametres de la dde
        Gen_LireParametreDDC("DDE", "FicDDE", G_FicDDE, "")
        Gen_LireParametreDDC("DDE", "MODE", G_DdeMode, "")
        Gen_LireParametreDDC("DDE", "EXTENSION_FUSION_SIG", G_DdeExtensionFusion, ".bmp")

        'lecture des parametres de la gestion des fichiers 
        Gen_LireParametreDDC("ATTACHE_FICHIER", "REP_STOCKAGE", strTmp, "")
        ' REP_STOCKAGE may list several folders separated by ";". For example, "C:\a;D:\b" gives a
        ' two-element G_AttacheRepFic.
        G_AttacheRepFic = Split(strTmp, ";")
        Gen_LireParametreDDC("ATTACHE_FICHIER", "TAILLE_MAX", G_AttacheTailleFic, "")
        ' strTmp is reused for each flag. Each flag is turned into a Boolean before the next read
        ' overwrites it.
        Gen_LireParametreDDC("ATTACHE_FICHIER", "COMPRESSION", strTmp, "")
        G_AttacheCompression = Gen_UniformiserValeur(strTmp)
        Gen_LireParametreDDC("ATTACHE_FICHIER", "CRYPTAGE", strTmp, "")
        G_AttacheCryptage = Gen_UniformiserValeur(strTmp)
        Gen_LireParametreDDC("ATTACHE_FICHIER", "ACTIF", strTmp, "")
        G_AttacheAttFic = Gen_UniformiserValeur(strTmp)
        Gen_LireParametreDDC("ATTACHE_FICHIER", "CODE_INSTRUCTEUR", strTmp, "")
        G_AttacheCodeInstructeur = Gen_UniformiserValeur(strTmp)
        strTmp = ""

        G_ApCourrier.G_SaveDirectory = G_Courrier_RepCourriersAttente
        ' The same TYPE_EDITEUR text (default "2") is cast to both the mail editor enum and the
        ' spreadsheet enum. The EDITION reads must run before these assignments.
        G_ApCourrier.TypeEditor = CType(G_Courrier_TypeEditeur, ApCourrier.AP_TypeEditor)
        G_ApTableur.TypeCalc = CType(G_Courrier_TypeEditeur, ApTableur.AP_TypeCalc)

        'PARAM DDC DEPUIS DB
        Gen_InitFichierAttache()
        ' Adds a trailing backslash so file names can be appended directly. "C:\Taxes" becomes
        ' "C:\Taxes\", and an empty setting becomes "\".
        If Right(Mdl_Variables.G_Taxe_RepertoireModele, 1) <> "\" Then G_Taxe_RepertoireModele = G_Taxe_RepertoireModele & "\"

Exit Sub
        Resume Next

ReadInit_Err:
        Erreur("ReadInit", Err.Number, Err.Description)
        Resume Next
    End Sub

    Sub Gen_InitFichierAttache()
        On Error GoTo GestError

        If G_AttacheAttFic Then
            ' Adding the application folder to Path and making it the current directory lets
            ' Windows find AttacheFichier.dll and the libraries it loads there.
            Call API_Process.SetEnvVar("Path", API_Process.GetEnvVar("Path") & ";" & My.Application.Info.DirectoryPath)
            SetCurrentDirectory(My.Application.Info.DirectoryPath)
            ' The procedure is loaded into varDLL first, and AppiaDLL is called only after that.
            varDLL = loadProcInDLL("AttacheFichier.dll", "AppiaDLL")
            AppiaDLL()
        End If

Exit Sub

GestError:
        Erreur("Gen_InitFichierAttache", Err.Number, Err.Description)

    End Sub

    Public Sub GEN_EcrireFicIni(ByRef fichier As String, ByRef Categorie As String, ByRef item As String, ByRef Valeur As String)

        Dim retour As Short

        retour = OSWritePrivateProfileString(Categorie, item, Valeur, fichier)

    End Sub

    Public Sub GEN_LireFicIni(ByRef fichier As String, ByRef Categorie As String, ByRef item As String, ByRef Valeur As String, ByRef defaut As String)

        Dim retour As Integer
        Dim mClasse As String = New String(" "c, 255)

        retour = OSGetPrivateProfileString(Categorie, item, defaut, mClasse, CType(Len(mClasse), Short), fichier)

        ' Works like GEN_LireVariableEnvDDC, but the caller names the INI file instead of using
        ' DDC.INI in the application folder.
        Valeur = Mid(mClasse, 1, retour)
    End Sub

    Public Function GEN_LireFicIniNum(ByRef fichier As String, ByRef Categorie As String, ByRef item As String, ByRef defaut As String) As Object

        Dim retour As Integer
        Dim mClasse As String = New String(" "c, 255)
        retour = OSGetPrivateProfileString(Categorie, item, defaut, mClasse, CType(Len(mClasse), Short), fichier)

        ' Val reads only the leading number, so "12abc" gives 12 and non-numeric text gives 0.
        GEN_LireFicIniNum = Val(Mid(mClasse, 1, retour))

    End Function

    ''' <summary>
    ''' These two fields hold the tokenizer's state between calls: the line being split and the
    ''' 1-based position where the next search starts.
    ''' </summary>
    Private mPosLigne As Short
    Private mLigne As String

    ''' <summary>
    ''' Returns one field per call. A non-empty lig starts a new line, and "" continues the previous
    ''' one. Leading Sep1 characters and then tabs are skipped, and the field runs up to the next
    ''' sep2 character. For example, with ";a;b" and ";" as both separators, the calls give "a",
    ''' then "b", then an empty result once the line is used up.
    ''' </summary>
    Public Function GEN_DecomposerLigne(ByRef lig As String, ByRef Sep1 As String, ByRef sep2 As String) As String
        On Error GoTo GestError

        Dim debut As Integer
        Dim fin As Integer

        If lig <> "" Then
            mPosLigne = 1
            mLigne = lig
        End If

        debut = mPosLigne

        Do While debut <= Len(mLigne) And InStr(Sep1, Mid(mLigne, debut, 1)) <> 0
            debut = debut + 1
        Loop

        Do While debut <= Len(mLigne) And InStr(vbTab, Mid(mLigne, debut, 1)) <> 0
            debut = debut + 1
        Loop

        ' Nothing is left to read, so the function returns without setting a value and the caller
        ' gets an empty result.
        If debut > Len(mLigne) Then Exit Function
        fin = debut

        Do While fin <= Len(mLigne) And InStr(sep2, Mid(mLigne, fin, 1)) = 0
            fin = fin + 1
        Loop

        ' Moves past the separator that ended the field, so the next call starts just after it.
        mPosLigne = CType(fin + 1, Short)

        GEN_DecomposerLigne = Mid(mLigne, debut, fin - debut)

Exit Function

GestError:
        Erreur("GEN_DecomposerLigne", Err.Number, Err.Description)
    End Function

    Public Function Gen_UniformiserValeur(ByRef sValeur As String) As Boolean
        On Error GoTo GestError

        Dim sTmp As String

        Gen_UniformiserValeur = False

        ' The check is case-insensitive but does not trim spaces, so " oui" is False. Any text
        ' that is not a recognised true word gives False.
        sTmp = UCase(sValeur)

        Select Case sTmp
            Case "1", "VRAI", "TRUE", "OUI"
                Gen_UniformiserValeur = True
            Case "0", "FAUX", "FALSE", "NON"
                Gen_UniformiserValeur = False
            Case Else
                Gen_UniformiserValeur = False
        End Select


    Exit Function

GestError:
        Erreur("Gen_UniformiserValeur", Err.Number, Err.Description)
    End Function

    ''' <summary>
    ''' Reads from the G_ApParametre store, not from the INI file. An empty value or a failed read
    ''' both leave Valeur set to defaut.
    ''' </summary>
    Public Function Gen_LireParametreDDC(ByRef Categorie As String, ByRef item As String, ByRef Valeur As String, ByRef defaut As String)
        On Error GoTo GestError

        Valeur = G_ApParametre.value(Categorie, item)
        If Valeur = "" Then Valeur = defaut

    Exit Function

GestError:
        Erreur("Gen_LireParametreDDC", Err.Number, Err.Description)
        Valeur = defaut
    End Function

    Public Function DDC_FichierVersBase64(ByRef sFile As String, ByRef oFlex As AxShockwaveFlashObjects.AxShockwaveFlash)
        On Error GoTo GestError

        ' Reads the whole file, Base64-encodes it, wraps it with sSetReturnValueXML, and hands the
        ' result to the Flash control as the return value of the current call. File errors from
        ' GetFileData land in the handler here.
        oFlex.SetReturnValue(sSetReturnValueXML("DDC_FichierVersBase64", sFile, encodeBase64(GetFileData(sFile)), "", ""))


    Exit Function

GestError:

        Erreur("DDC_FichierVersBase64", Err.Number, Err.Description)

    End Function

    Public Function encodeBase64(ByRef arrData() As Byte) As String
        ' Resume Next lets each failed CreateObject leave objXML as Nothing, so the chain falls
        ' back to older MSXML versions in turn.
        On Error Resume Next

        Dim objXML As Object = CreateObject("MSXML2.DOMDocument.6.0")
        If objXML Is Nothing Then
            objXML = CreateObject("MSXML2.DOMDocument.5.0")
            If objXML Is Nothing Then
                objXML = CreateObject("MSXML2.DOMDocument.4.0")
                If objXML Is Nothing Then
                    objXML = CreateObject("MSXML2.DOMDocument.2.0")
                    If objXML Is Nothing Then
                        objXML = CreateObject("MSXML2.DOMDocument")
                        If objXML Is Nothing Then
                            MsgBox("Erreur impossible de créer MSXML2.DOMDocument", , "Erreur encodeBase64")
                            Exit Function
                        End If
                    End If
                End If
            End If
        End If

        ' Once a DOM object exists, errors go to the handler, which shows a message and returns an
        ' empty result.
        On Error GoTo GestError

        Dim objNode As Object = objXML.createElement("b64")
        ' On a node typed as bin.base64, setting nodeTypedValue to bytes makes Text return their
        ' Base64 form. decodeBase64 uses the same mechanism in reverse.
        objNode.DataType = "bin.base64"
        objNode.nodeTypedValue = arrData
        encodeBase64 = objNode.Text

        objNode = Nothing
        objXML = Nothing

        Exit Function

GestError:
        MsgBox("Erreur n°" & Err.Number & vbCrLf & Err.Description, vbCritical, "Erreur encodeBase64")


    End Function


    Public Function decodeBase64(ByVal strData As String) As Byte()
        On Error Resume Next


        Dim objXML As Object = CreateObject("MSXML2.DOMDocument.6.0")
        If objXML Is Nothing Then
            objXML = CreateObject("MSXML2.DOMDocument.5.0")
            If objXML Is Nothing Then
                objXML = CreateObject("MSXML2.DOMDocument.4.0")
                If objXML Is Nothing Then
                    objXML = CreateObject("MSXML2.DOMDocument.2.0")
                    If objXML Is Nothing Then
                        objXML = CreateObject("MSXML2.DOMDocument")
                        If objXML Is Nothing Then
                            MsgBox("Erreur impossible de créer MSXML2.DOMDocument", , "Erreur encodeBase64")
                            ' If no MSXML version can be created, the caller receives Nothing
                            ' instead of an array.
                            Return Nothing
                        End If
                    End If
                End If
            End If

        End If

        On Error GoTo GestError


        Dim objNode As Object = objXML.createElement("b64")
        objNode.DataType = "bin.base64"
        objNode.Text = strData
        decodeBase64 = objNode.nodeTypedValue

        objNode = Nothing
        objXML = Nothing

        Exit Function

GestError:
        MsgBox("Erreur n°" & Err.Number & vbCrLf & Err.Description, vbCritical, "Erreur decodeBase64")


    End Function


    Public Function GetFileData(ByVal Filename As String) As Byte()
        Dim i As Integer

        'Grab a file handle
        i = FreeFile()

        ' Opens the file in binary read-only mode on a free file number. This function has no
        ' error handler, so a missing file raises an error to the caller.
        FileOpen(i, Filename, OpenMode.Binary, OpenAccess.Read)
        'Filename having the path and the file name
        ReDim GetFileData(LOF(i) - 1)
        'reading file contents to byte array
        FileGet(i, GetFileData)

        FileClose(i)
    End Function


    ''' <summary>
    ''' Turns a string of '0' and '1' characters into bytes, least significant first. The text is
    ''' left-padded with zeros to a multiple of 8 and then read 8 characters at a time from the
    ''' right. For example, "100000001" becomes "0000000100000001", giving tab(0)=1 and tab(1)=1.
    ''' </summary>
    Function bin2Byte(ByVal s As String) As Byte()
        On Error GoTo GestError

        Dim nbs As Integer            ' nombre de bits par octet
        Dim i As Integer
        Dim j As Integer
        Dim temp As String
        Dim tab() As Byte

        nbs = 8

        If (Len(s) Mod nbs) <> 0 Then
            For i = 1 To (nbs - (Len(s) Mod nbs))
                s = "0" & s
            Next
        End If

        i = Len(s)

        ' Starting with one slot means an empty input still returns a single zero byte.
        ReDim tab(0)
        j = -1
        Do While Len(s) > 0
            j = j + 1
            ReDim Preserve tab(j)

            temp = Mid(s, Len(s) - nbs + 1)

            For i = 0 To 7
                ' Each character is converted to a number and weighted by its bit, counting from
                ' the right end of the group. A character that is not a digit raises an error and
                ' goes to the handler.
                tab(j) = tab(j) + (Mid(temp, 8 - i, 1) * 2 ^ i)
            Next
            s = Mid(s, 1, Len(s) - nbs)
        Loop

        bin2Byte = tab

Exit Function

GestError:
        MsgBox("Erreur n°" & Err.Number & vbCrLf & Err.Description, vbCritical, "Erreur bin2Byte")

    End Function

    ''' <summary>
    ''' Does the reverse of bin2Byte. Each byte becomes 8 characters, with spaces standing for zero
    ''' bits, and each new byte is prepended so the last array element ends up on the left.
    ''' </summary>
    Public Function byte2Bin(ByRef bytes() As Byte) As String
        On Error GoTo GestError
        Dim i As Integer
        Dim j As Integer
        Dim tmp As String

        byte2Bin = ""
        For j = 0 To UBound(bytes)
            tmp = Space(8)
            For i = 0 To 7
                If bytes(j) And (2 ^ i) Then
                    Mid(tmp, 8 - i, 1) = "1"
                End If
            Next
            byte2Bin = tmp & byte2Bin
        Next

        ' LTrim drops the leading zero bits before the spaces are turned into "0". For example,
        ' {1, 1} gives "100000001", and all-zero input gives "".
        byte2Bin = LTrim(byte2Bin)
        byte2Bin = Replace(byte2Bin, " ", "0")

Exit Function

GestError:
        MsgBox("Erreur n°" & Err.Number & vbCrLf & Err.Description, vbCritical, "Erreur byte2Bin")

    End Function

    Public Sub tester()
        Dim result As Boolean
        Dim str As String
        Dim byt() As Byte

        ' The test text goes through bin2Byte, a Base64 encode and decode, and byte2Bin, and the
        ' message box shows whether the result equals the starting text.
        str = "AAABBBBBBBBCCCCCCCCCCCC" & vbCrLf & vbTab & Chr(253)
        byt = bin2Byte(str)

        byt = decodeBase64(encodeBase64(byt))
        result = (byte2Bin(byt) = str)
        MsgBox(result)
    End Sub


    Public Sub SetIEVersioneKeyforWebBrowserControl()

        ' The registry value name is this process's executable name in lower case, because the
        ' feature-control keys are set per executable.
        Dim browser_pn As String = LCase(System.Diagnostics.Process.GetCurrentProcess().ProcessName & ".exe")
        Dim ie_ver As Integer = 11001


        Dim reg As Microsoft.Win32.RegistryKey = Nothing
        Dim regchk As Object

        Try
            reg = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("SOFTWARE\Microsoft\Internet Explorer\Main\FeatureControl\FEATURE_BROWSER_EMULATION")
            If reg IsNot Nothing Then
                regchk = reg.GetValue(browser_pn)
                ' The value is compared as text and written only when it differs from ie_ver.
                If Not Convert.ToString(regchk).Equals(Convert.ToString(ie_ver)) Then
                    reg.SetValue(browser_pn, ie_ver, Microsoft.Win32.RegistryValueKind.DWord)
                End If
                reg.Close()
                ' The first key is closed before reg is reused. The Finally block then closes
                ' whichever key is open last.
                reg = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("SOFTWARE\Microsoft\Internet Explorer\Main\FeatureControl\FEATURE_NINPUT_LEGACYMODE")
                If reg IsNot Nothing Then
                    reg.SetValue(browser_pn, 0, Microsoft.Win32.RegistryValueKind.DWord)
                End If
            End If
        Catch ex As Exception
        Finally
            If reg IsNot Nothing Then reg.Close()
        End Try

        reg = Nothing

        Dim iTLS12 As Integer = &H800
        Try
            reg = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion\Internet Settings")
            Dim val As Integer
            If reg IsNot Nothing Then

                val = Convert.ToInt32(reg.GetValue("SecureProtocols"))
                ' &H800 is added only when the current value is below it. For example, &HA0
                ' becomes &H8A0, while any value of &H800 or more is left unchanged.
                If val < iTLS12 Then
                    reg.SetValue("SecureProtocols", val + iTLS12, Microsoft.Win32.RegistryValueKind.DWord)
                End If

            End If
        Catch ex As Exception
        Finally
            If reg IsNot Nothing Then reg.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Removes every character that is not allowed in a file name, including path separators. For
    ''' example, "a:b?c" becomes "abc" and "x\y" becomes "xy", so the result is always a single
    ''' folder name.
    ''' </summary>
    Public Function nettoyerNomRepertoire(ByVal nom As String) As String
        Dim oInvalidChars As Char() = IO.Path.GetInvalidFileNameChars()
        For Each c As Char In oInvalidChars
            nom = nom.Replace(c.ToString(), "")
        Next
        Return nom
    End Function
End Module
