Option Strict Off
Option Explicit On
Imports Microsoft.VisualBasic.Compatibility
Module Mdl_MSS
	
	' ------------------------------------------------------------------------------------------
	Public Const SYNCHRONIZE As Integer = &H100000
	''' <summary>
	''' Passed as the timeout to WaitForSingleObject, so the wait has no time limit.
	''' </summary>
	Public Const INFINITE As Short = -1
	Declare Function OpenProcess Lib "kernel32" (ByVal dwDesiredAccess As Integer, ByVal bInheritHandle As Integer, ByVal dwProcessId As Integer) As Integer
	
    ''' <summary>
    ''' Writes the request XML, runs appelMSS.bat with the cleaned dossier name and a yymmdd date,
    ''' and blocks until the batch ends. It then reads "&lt;tParam(0)&gt;.xml" and sends its content
    ''' to Flex through sInvokeFlashXML and DDC_EnvoyerChaineVersFlex. Any error goes to Erreur, and
    ''' no reply is sent.
    ''' </summary>
    Function DDC_appelScanMSS(ByRef tParam() As Object, ByRef oFlex As AxShockwaveFlashObjects.AxShockwaveFlash) As Object
        On Error GoTo DDC_appelScanMSS_Error
        Const PROCEDURE As String = "DDC_appelScanMSS"
        '
        Dim sRetStr As String
        Dim idBat As Integer
        Dim hBat As Integer
        Dim spamDateDepot As String
        Dim pathNumDoss As String
        Dim aXMLParam(4) As String
        '
        spamDateDepot = VB6.Format(Microsoft.VisualBasic.DateAndTime.Day(Now), "00") & "/" & VB6.Format(Microsoft.VisualBasic.DateAndTime.Month(Now), "00") & "/" & VB6.Format(Right(Year(Now), 2), "00")
        ' Gives the same date in yymmdd order, passed as the batch's second argument.
        pathNumDoss = Right(Year(Now), 2) & VB6.Format(Microsoft.VisualBasic.DateAndTime.Month(Now), "00") & VB6.Format(Microsoft.VisualBasic.DateAndTime.Day(Now), "00")
        '
        'Ecriture du fichier XML pour scan MSS
        ecrireXMLPourMSS(tParam(0), spamDateDepot)
        ' lancement du fichier bat
        Dim sDossierBat As String
        ' Spaces become hyphens, so the dossier name stays a single space-separated argument on
        ' the command line.
        sDossierBat = Replace(tParam(0), " ", "-")
        ' Removes characters that the command interpreter reads as operators, quotes or variable
        ' markers, plus line breaks, so they do not reach the batch command line.
        For Each sCarInterdit As String In New String() {"&", "|", "<", ">", "^", """", "%", vbCr, vbLf}
            sDossierBat = Replace(sDossierBat, sCarInterdit, "")
        Next
        ' Shell returns the process ID, not a handle; style 1 shows the window normally with
        ' focus.
        idBat = Shell(My.Application.Info.DirectoryPath & "\appelMSS.bat " & sDossierBat & " " & pathNumDoss, 1)
        ' If OpenProcess returns 0, the wait is skipped and the code goes straight on to read the
        ' result file, possibly before the batch has written it.
        hBat = OpenProcess(SYNCHRONIZE, 0, idBat)
        If hBat <> 0 Then
            ' Blocks the calling thread, user interface included, until the batch process exits.
            Call mapDLL.WaitForSingleObject(hBat, INFINITE)
            Call mapDLL.CloseHandle(hBat)
        End If
        '
        Call initXMLParam(aXMLParam)
        aXMLParam(0) = "DDC_appelScanMSS"
        aXMLParam(1) = tParam(0)
        ' Uses the uncleaned tParam(0) for the result file name; unless it is a full path, it
        ' resolves against the current directory.
        aXMLParam(2) = readFileBuffered(tParam(0) & ".xml")
        aXMLParam(3) = ""
        aXMLParam(4) = ""
        sRetStr = sInvokeFlashXML(PROCEDURE, aXMLParam)
        Call DDC_EnvoyerChaineVersFlex(sRetStr)
        '
        Exit Function
        '
DDC_appelScanMSS_Error:
        Call Erreur(PROCEDURE & "_Error", Err.Number, Err.Description)
        '
    End Function


    ''' <summary>
    ''' Rewrites Torriria.xml in the application folder on every call. Only the dossier name is
    ''' XML-escaped; the date comes from fixed numeric formatting.
    ''' </summary>
    Public Sub ecrireXMLPourMSS(ByVal dossierNom As String, ByRef dateDepot As String)
        ' ecrit le fichier temporaire XML, qui sera envoye au serveur MSS pour le scan
        Dim numFichier As Integer
        Dim nomFichier As String
        '
        numFichier = FreeFile
        nomFichier = My.Application.Info.DirectoryPath & "\Torriria.xml"
        FileOpen(numFichier, nomFichier, OpenMode.Output)
        PrintLine(numFichier, "<ROOT>")
        PrintLine(numFichier, "<TYPE_DOC>" & "PDC" & "</TYPE_DOC>")
        PrintLine(numFichier, "<NUM_DOSS>" & System.Security.SecurityElement.Escape(dossierNom) & "</NUM_DOSS>")
        PrintLine(numFichier, "<DATE_DOSS>" & dateDepot & "</DATE_DOSS>")
        PrintLine(numFichier, "</ROOT>")
        FileClose(numFichier)
    End Sub

    ''' <summary>
    ''' Reads a whole text file line by line into a preallocated space buffer. Every line, including
    ''' the last, ends with CRLF in the result, whatever the file used.
    ''' </summary>
    Public Function readFileBuffered(ByRef fileName As String) As String
        Dim NumFichier As Integer
        Dim strInput As String
        Dim lonOffset As Integer
        Dim strBuffer As String
        Dim lonPtr As Integer
        Dim idxBuffer As Integer
        '
        NumFichier = FreeFile()
        FileOpen(NumFichier, fileName, OpenMode.Input)
        lonOffset = 1
        ' Initial capacity of 32000 characters; the buffer grows in 16000-character steps when
        ' needed.
        strBuffer = Space(32000)
        lonPtr = 1
        idxBuffer = 32000
        Do While Not EOF(NumFichier)
            strInput = LineInput(NumFichier)
            ' Line length plus 2 for the CRLF appended below.
            lonOffset = Len(strInput) + 2
            ' Grows until the write fits: lonPtr 31990 with a 20-character line gives 22 + 31990 =
            ' 32012 ≥ 32000, so capacity becomes 48000.
            Do While (lonOffset + lonPtr) >= (idxBuffer)
                strBuffer = strBuffer & Space(16000)
                idxBuffer = idxBuffer + 16000
            Loop
            ' Mid assignment overwrites in place, avoiding a new concatenated string for every
            ' line.
            Mid(strBuffer, lonPtr, lonOffset) = strInput & vbCrLf
            lonPtr = lonPtr + lonOffset
        Loop
        FileClose(NumFichier)
        ' lonPtr points one past the last written character, so an empty file returns "".
        readFileBuffered = Left(strBuffer, lonPtr - 1)
    End Function
End Module
