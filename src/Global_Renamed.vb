' Shared helpers for the application: Main checks for a COM control before running a window, and
' the remaining functions move data between base64 strings and files, fetch URLs through WinINet,
' write text to temporary files and build HTML entity tables. Base64 is decoded either through an
' MSXML element or through System.Convert, and encoded back from file bytes by encodeBase64. Most
' helpers trap errors with On Error, pass them to WriteLog and return a sentinel instead of
' raising: "false", "", or False. Module state is shared by all of them: logPath is set by Main or
' lazily by WriteLog, and tempPath, which TextToFile prefixes to its file names, is never assigned
' in this module.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports System.Activator
Imports System.Web.HttpUtility

Module Global_Renamed

    Public nomApp As String

    Public mainApp As New FrmFlash   'fenetre pricipale
    Public modeDebug As Boolean

    Public maxCodage As Integer

    Public logPath, tempPath As String
#Region "Déclarations API"
    Private Declare Sub Sleep Lib "kernel32" (ByVal lngMilliSeconds As Integer)
#End Region

    ''' <summary>
    ''' Characters are removed rather than replaced, and the dot goes too, so any extension is
    ''' merged into the name: "a.b:c?.txt" becomes "abctxt". The binary comparison matches each
    ''' character exactly.
    ''' </summary>
    Public Function PurgeNomFichier(ByVal nomFichier As String) As String

        'nettoyage chemin complet
        nomFichier = VB.Replace(nomFichier, ".", "",,, CompareMethod.Binary)
        nomFichier = VB.Replace(nomFichier, "<", "",,, CompareMethod.Binary)
        nomFichier = VB.Replace(nomFichier, ">", "",,, CompareMethod.Binary)
        nomFichier = VB.Replace(nomFichier, ":", "",,, CompareMethod.Binary)
        nomFichier = VB.Replace(nomFichier, Chr(34), "",,, CompareMethod.Binary) ' 34=" en ASCII
        nomFichier = VB.Replace(nomFichier, "/", "",,, CompareMethod.Binary)
        nomFichier = VB.Replace(nomFichier, "\", "",,, CompareMethod.Binary)
        nomFichier = VB.Replace(nomFichier, "|", "",,, CompareMethod.Binary)
        nomFichier = VB.Replace(nomFichier, "?", "",,, CompareMethod.Binary)
        nomFichier = VB.Replace(nomFichier, "*", "",,, CompareMethod.Binary)
        nomFichier = VB.Replace(nomFichier, ",", "",,, CompareMethod.Binary)

        PurgeNomFichier = nomFichier

    End Function

    ''' <summary>
    ''' logPath is set before anything else so that later failures are logged to rapport.log under
    ''' the long form of the TEMP folder.
    ''' </summary>
    Public Sub Main()

        logPath = API_GetLongFileName(Environ("TEMP"))
        ' A backslash is added only when TEMP does not already end with one, which avoids a
        ' doubled separator.
        If Right(logPath, 1) <> "\" Then logPath = logPath & "\"
        logPath += "rapport.log"

        ' Without the Flash control only FrmNoFlash is shown and the main window never opens.
        ' CreateObject raises an error when no class has the ProgId.
        Dim flash As Object = Nothing
        Try : flash = CreateObject("ShockwaveFlash.ShockwaveFlash") : Catch : End Try
        If flash Is Nothing Then
            Dim uiError As New FrmNoFlash

            Application.Run(uiError)

            Exit Sub
        End If

        Application.Run(PrisaliaMainForm)

    End Sub

    ''' <summary>
    ''' Blocks the calling thread for the given time, then pumps pending window messages once; any
    ''' error is ignored.
    ''' </summary>
    Public Sub Wait(ByRef milliseconds As Short)
        On Error Resume Next
        Sleep(milliseconds)
        System.Windows.Forms.Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Returns the path on success and the literal string "false" on any error. With no encoding,
    ''' or "ANSI" in any letter case, the decoded bytes are written exactly as they are. Otherwise
    ''' they are turned into a string by byteToString and saved as text in the given character set
    ''' through an ADODB.Stream.
    ''' </summary>
    Public Function Base64ToFile(ByVal path As String, ByVal data As String, Optional ByVal encoding As String = "") As String
        On Error GoTo SubError

        Dim binaries() As Byte
        binaries = DecodeBase64(data)

        ' The old file is removed first because writing in binary mode would leave stale bytes
        ' beyond a shorter new content.
        DeleteFiles(path)

        If Vide(encoding) Or UCase(encoding) = "ANSI" Then
            Dim numFichier As Integer
            numFichier = FreeFile()
            FileOpen(numFichier, path, OpenMode.Binary, OpenAccess.Write)
            FilePut(numFichier, binaries)
            FileClose(numFichier)
        Else
            Dim fichier
            fichier = VB.CreateObject("ADODB.Stream")
            fichier.Open()

            ' The Charset is set on the freshly opened, empty stream at position 0, before any
            ' text is written into it.
            fichier.Charset = encoding
            fichier.position = 0

            fichier.WriteText(byteToString(binaries))

            fichier.SaveToFile(path)
        End If

        Base64ToFile = path
        Exit Function

SubError:
        WriteLog("Global.Base64ToFile", Err.Number, Err.Description)
        Base64ToFile = "false"
    End Function

    ''' <summary>
    ''' Scans backwards to the last dot and returns the lowercased text after it: "Photo.JPG" gives
    ''' "jpg", and a name with no dot gives "". The dot may sit in a folder name: "C:\a.b\file"
    ''' gives "b\file".
    ''' </summary>
    Public Function GetTypeFile(ByVal path As String) As String
        On Error GoTo SubError

        Dim i As Short
        Dim extension As String = ""
        For i = Len(path) To 1 Step -1
            If (Mid(path, i, 1) = ".") Then
                extension = Mid(path, i + 1)
                Exit For
            End If
        Next
        GetTypeFile = LCase(extension)

        Exit Function

SubError:
        WriteLog("Global.GetTypeFile", Err.Number, Err.Description)
        GetTypeFile = ""
    End Function

    ''' <summary>
    ''' Setting an element's dataType to bin.base64 makes MSXML parse its Text as base64, and
    ''' nodeTypedValue then yields the decoded bytes. The ProgIds are tried from the newest version
    ''' down, and a message box is shown if none gives an object.
    ''' </summary>
    Private Function DecodeBase64(ByVal strData As String) As Byte()
        Dim objXML
        Dim objNode

        objXML = VB.CreateObject("MSXML2.DOMDocument.6.0")
        If objXML Is Nothing Then
            objXML = VB.CreateObject("MSXML2.DOMDocument.5.0")
            If objXML Is Nothing Then
                objXML = VB.CreateObject("MSXML2.DOMDocument.4.0")
                If objXML Is Nothing Then
                    objXML = VB.CreateObject("MSXML2.DOMDocument.2.0")
                    If objXML Is Nothing Then
                        objXML = VB.CreateObject("MSXML2.DOMDocument")
                        If objXML Is Nothing Then
                            VB.MsgBox("Erreur impossible de créer MSXML2.DOMDocument", , _
                              "Erreur decodeBase64")
                            DecodeBase64 = Nothing
                            Exit Function
                        End If
                    End If
                End If
            End If
        End If

        objNode = objXML.createElement("b64")

        objNode.dataType = "bin.base64"
        objNode.Text = strData
        DecodeBase64 = objNode.nodeTypedValue

        objNode = Nothing
        objXML = Nothing
    End Function

    ''' <summary>
    ''' There is no error trap here, so invalid base64 reaches the caller as a FormatException.
    ''' </summary>
    Public Function Decode64(ByVal lpConvString As String) As Byte()
        Decode64 = System.Convert.FromBase64String(lpConvString)
    End Function

    ''' <summary>
    ''' The text is encoded in the system default ANSI code page, so it must be decoded with that
    ''' same code page to get the original text back.
    ''' </summary>
    Public Function Encode64(ByVal lpConvString As String) As String
        Encode64 = System.Convert.ToBase64String(System.Text.Encoding.Default.GetBytes(lpConvString))
    End Function

    ''' <summary>
    ''' A zero-length array has an upper bound of -1 and returns True. An unallocated array or a
    ''' non-array value makes UBound fail, which the handler also turns into True.
    ''' </summary>
    Public Function TVide(ByRef tableau As Object) As Boolean
        On Error GoTo SubError
        TVide = (UBound(tableau) = -1)
SubExit:
        Exit Function
SubError:
        TVide = True
        GoTo SubExit
    End Function

    Private Const base64 As String = "ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz0123456789+/"
    Private Const Base64_EOF As String = "="
    Private Const EOL_SIZE As Integer = 2
    Private Const LINE_SIZE As Integer = 42

    ''' <summary>
    ''' The file is opened with shared read access so that another process can still be writing to
    ''' it. There is first a fixed pause of about 2 seconds (20 × 100 ms), then a poll of up to
    ''' about 10 seconds (100 × 100 ms) until the file is no longer empty. A file that stays empty
    ''' gives a zero-length buffer.
    ''' </summary>
    Public Function FileToBase64(ByVal path As String) As String
        On Error GoTo SubError

        Dim fichier As Integer
        fichier = FreeFile()
        FileOpen(fichier, path, OpenMode.Binary, OpenAccess.Read, OpenShare.Shared)

        Dim binaries() As Byte
        Dim i As Integer

        For i = 1 To 20

            With mainApp
                .TPause.Interval = 100

                .TPause.Enabled = True
                ' Messages keep being pumped while TPause is enabled, so the loop ends only once
                ' the timer has been switched off.
                While (.TPause.Enabled)
                    System.Windows.Forms.Application.DoEvents()
                End While

            End With
        Next i

        For i = 1 To 100

            If LOF(fichier) > 0 Then Exit For

            With mainApp
                .TPause.Interval = 100

                .TPause.Enabled = True
                While (.TPause.Enabled)
                    System.Windows.Forms.Application.DoEvents()
                End While

            End With
        Next i

        ReDim binaries(0 To (LOF(fichier) - 1))

        FileGet(fichier, binaries)
        FileClose(fichier)

        FileToBase64 = encodeBase64(binaries)
        Exit Function

SubError:
        WriteLog("Global.FileToBase64", Err.Number, Err.Description)
        FileToBase64 = ""

    End Function

    ''' <summary>
    ''' The extension comes from fileType, and any other value falls back to ".txt". The name is a
    ''' random number from 1 to 1000001, seeded from the timer: Rnd() = 0.25 gives 250001.txt.
    ''' Output mode replaces any existing file of the same name, and PrintLine adds a line ending
    ''' after the text.
    ''' </summary>
    Public Function TextToFile(ByRef Text As String, ByRef fileType As FileTypeEnum) As String
        On Error GoTo SubError

        'utilisable pour envoyer un email en format texte ou html
        Dim cAdrFichier As String
        Dim cNomTemp As String
        Dim cExtension As String
        Dim fichier As Integer

        Select Case fileType

            Case FileTypeEnum.AP_RTF
                cExtension = ".rtf"
            Case FileTypeEnum.AP_TXT
                cExtension = ".txt"
            Case FileTypeEnum.AP_HTML
                cExtension = ".htm"
            Case Else
                cExtension = ".txt"
        End Select

        Dim AleaNom As Integer
        Randomize(DateAndTime.Timer)
        AleaNom = CInt(Rnd() * 1000000 + 1)

        cNomTemp = AleaNom & cExtension
        cAdrFichier = tempPath & cNomTemp
        fichier = FreeFile()
        FileOpen(fichier, cAdrFichier, OpenMode.Output)
        PrintLine(fichier, Text)
        FileClose(fichier)

        TextToFile = cAdrFichier

        Exit Function

SubError:
        WriteLog("Global.TextToFile", Err.Number, Err.Description)
        TextToFile = ""

    End Function


    'FONCTION DE TELECHARGEMENT DE FICHIER

    Private Const INTERNET_OPEN_TYPE_PRECONFIG As Short = 0
    Private Const INTERNET_FLAG_RELOAD As Integer = &H80000000
    Private Const scUserAgent As String = "VB OpenUrl"

    ''' <summary>
    ''' The session uses the preconfigured proxy settings, and INTERNET_FLAG_RELOAD forces a fresh
    ''' download rather than a cached copy. The result is True only when the URL opened and every
    ''' read succeeded.
    ''' </summary>
    Public Function Download(ByRef url As String, ByRef saveAs As String) As Boolean
        On Error GoTo SubError

        Dim i As Integer
        Dim hInternet As Integer
        Dim hURLFile As Integer

        Dim BytesRead As Integer

        Dim sBuffer As VB.Compatibility.VB6.FixedLengthString = New VB.Compatibility.VB6.FixedLengthString(2048)
        Dim sHTML As String
        sHTML = Nothing

        hInternet = APIWindows.InternetOpen(scUserAgent, INTERNET_OPEN_TYPE_PRECONFIG, Nothing, Nothing, 0)
        hURLFile = APIWindows.InternetOpenUrl(hInternet, url, Nothing, 0, INTERNET_FLAG_RELOAD, 0)
        ' Download also serves as the loop condition, so a URL that fails to open skips the read
        ' loop entirely.
        Download = Not hURLFile = 0

        ' Reads 2048-character chunks until BytesRead is zero or a read fails.
        Do While Download
            sBuffer.Value = Nothing

            ' A failed read ends the loop on the next check, though whatever BytesRead reports is
            ' still appended first.
            If APIWindows.InternetReadFile(hURLFile, sBuffer.Value, Len(sBuffer.Value), BytesRead) = 0 Then
                Download = False
            End If

            sHTML = sHTML & VB.Left(sBuffer.Value, BytesRead)
            If BytesRead = 0 Then Exit Do
        Loop

        ' A URL that cannot be opened or read writes no file. Binary mode does not shorten an
        ' existing file, so the old one is removed first.
        If Download Then
            DeleteFiles(saveAs)
            i = FreeFile()
            FileOpen(i, saveAs, OpenMode.Binary, OpenAccess.Write)
            FilePut(i, sHTML)
            FileClose(i)
        End If

        ' Each handle is closed only if it was obtained, the URL handle before the session handle.
        If Not hURLFile = 0 Then
            APIWindows.InternetCloseHandle(hURLFile)
        End If

        If Not hInternet = 0 Then
            APIWindows.InternetCloseHandle(hInternet)
        End If

        Exit Function

SubError:
        WriteLog("Global.Download", Err.Number, Err.Description)
        Download = False

    End Function

    ''' <summary>
    ''' A Nothing or whitespace-only string trims to empty and counts as empty. So does an unfilled
    ''' date mask such as "__/__/____ 00:00", compared after trimming.
    ''' </summary>
    Public Function Vide(ByVal Texte As String) As Boolean
        Texte = Trim(Texte)
        If Len(Texte) > 0 Then
            If Texte = "__/__/____" Or Texte = "__/__/____ 00:00" Then
                Vide = True
            Else
                Vide = False
            End If
        Else
            Vide = True
        End If
    End Function

    'fonctions de conversion au codage html

    Public Function InitialiserTableauxHTML2(ByRef tHTML() As String, ByRef tAccents() As String) As Integer

        ReDim Preserve tHTML(0)
        ReDim Preserve tAccents(0)

        AjouterCodageHTML("&quot;", tHTML, """", tAccents)
        AjouterCodageHTML("&amp;", tHTML, "&", tAccents)
        AjouterCodageHTML("&apos;", tHTML, "'", tAccents)
        AjouterCodageHTML("&lt;", tHTML, "<", tAccents)
        AjouterCodageHTML("&gt;", tHTML, ">", tAccents)

        AjouterCodageHTML("&nbsp;", tHTML, ChrW(160), tAccents)
        AjouterCodageHTML("&copy;", tHTML, "©", tAccents)
        ' &laquo;, &raquo; and &quot; all map to the same plain double quote, so a reverse lookup
        ' from that character finds more than one entity.
        AjouterCodageHTML("&laquo;", tHTML, """", tAccents)
        AjouterCodageHTML("&deg;", tHTML, "°", tAccents)
        AjouterCodageHTML("&acute;", tHTML, "´", tAccents)
        AjouterCodageHTML("&raquo;", tHTML, """", tAccents)
        AjouterCodageHTML("&Agrave;", tHTML, "À", tAccents)
        AjouterCodageHTML("&Acirc;", tHTML, "Â", tAccents)
        AjouterCodageHTML("&AElig;", tHTML, "Æ", tAccents)
        AjouterCodageHTML("&Ccedil;", tHTML, "Ç", tAccents)
        AjouterCodageHTML("&Egrave;", tHTML, "È", tAccents)
        AjouterCodageHTML("&Eacute;", tHTML, "É", tAccents)
        AjouterCodageHTML("&Ecirc;", tHTML, "Ê", tAccents)
        AjouterCodageHTML("&Euml;", tHTML, "Ë", tAccents)
        AjouterCodageHTML("&Icirc;", tHTML, "Î", tAccents)
        AjouterCodageHTML("&Iuml;", tHTML, "Ï", tAccents)
        AjouterCodageHTML("&Ocirc;", tHTML, "Ô", tAccents)
        AjouterCodageHTML("&Ouml;", tHTML, "Ö", tAccents)
        AjouterCodageHTML("&Ugrave;", tHTML, "Ù", tAccents)
        AjouterCodageHTML("&Ucirc;", tHTML, "Û", tAccents)
        AjouterCodageHTML("&Uuml;", tHTML, "Ü", tAccents)
        AjouterCodageHTML("&agrave;", tHTML, "à", tAccents)
        AjouterCodageHTML("&acirc;", tHTML, "â", tAccents)
        AjouterCodageHTML("&aelig;", tHTML, "æ", tAccents)
        AjouterCodageHTML("&ccedil;", tHTML, "ç", tAccents)
        AjouterCodageHTML("&egrave;", tHTML, "è", tAccents)
        AjouterCodageHTML("&eacute;", tHTML, "é", tAccents)
        AjouterCodageHTML("&ecirc;", tHTML, "ê", tAccents)
        AjouterCodageHTML("&euml;", tHTML, "ë", tAccents)
        AjouterCodageHTML("&icirc;", tHTML, "î", tAccents)
        AjouterCodageHTML("&iuml;", tHTML, "ï", tAccents)
        AjouterCodageHTML("&ocirc;", tHTML, "ô", tAccents)
        AjouterCodageHTML("&ouml;", tHTML, "ö", tAccents)
        AjouterCodageHTML("&ugrave;", tHTML, "ù", tAccents)
        AjouterCodageHTML("&ucirc;", tHTML, "û", tAccents)
        AjouterCodageHTML("&uuml;", tHTML, "ü", tAccents)
        AjouterCodageHTML("&OElig;", tHTML, "Œ", tAccents)
        AjouterCodageHTML("&oelig;", tHTML, "œ", tAccents)
        AjouterCodageHTML("&ndash;", tHTML, "–", tAccents)
        AjouterCodageHTML("&mdash;", tHTML, "—", tAccents)
        AjouterCodageHTML("&rsquo;", tHTML, "’", tAccents)
        AjouterCodageHTML("&hellip;", tHTML, "…", tAccents)
        AjouterCodageHTML("&euro;", tHTML, "€", tAccents)

        InitialiserTableauxHTML2 = UBound(tHTML)

    End Function

    ''' <summary>
    ''' The value is written into the spare last slot and the array is then grown by one. This keeps
    ''' an empty slot at the end of each array, so UBound always equals the number of entries
    ''' stored.
    ''' </summary>
    Private Sub AjouterCodageHTML(ByRef cHTML As String, _
           ByRef tHTML() As String, _
           ByRef cAccent As String, _
           ByRef tAccents() As String)

        tHTML(UBound(tHTML)) = cHTML
        ReDim Preserve tHTML(UBound(tHTML) + 1)
        tAccents(UBound(tAccents)) = cAccent
        ReDim Preserve tAccents(UBound(tAccents) + 1)

    End Sub

    Public Sub WriteLog(ByVal methodName As String, ByVal number As Integer, ByVal description As String)

        ' Builds the path from TEMP so that errors can be logged even before Main has run; not
        ' through API_GetLongFileName, which logs its own failures here.
        If logPath Is Nothing Then
            logPath = Environ("TEMP")
            If Right(logPath, 1) <> "\" Then logPath = logPath & "\"
            logPath += "rapport.log"
        End If

        Dim numeroAppel As Integer
        numeroAppel = FreeFile()
        ' Append mode creates the log file if it is missing. Each call adds a block holding a date
        ' and time line, the method and error number, the description, and then blank lines from
        ' vbNewLine.
        FileOpen(numeroAppel, logPath, OpenMode.Append)

        PrintLine(numeroAppel, DateString & " - " & TimeString)
        PrintLine(numeroAppel, methodName & " a retourné l'erreur N° " & Trim(Str(number)) & " :")
        PrintLine(numeroAppel, description)
        PrintLine(numeroAppel, vbNewLine)

        FileClose(numeroAppel)
    End Sub

End Module
