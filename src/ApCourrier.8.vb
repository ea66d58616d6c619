Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports Word = Microsoft.Office.Interop.Word

Partial Friend Class ApCourrier
    '=== WORD ===========
    '=== OPEN OFFICE ====

    '============================================================
    'Définition des propriétés internes de la classe
    '============================================================
    
    Public Sub CloseDocument(Optional ByRef bCloseDocumentOpened As Boolean = False)
        On Error GoTo Erreur
        ' Any other editor type closes nothing.
        Select Case pTypeEditor
            Case AP_TypeEditor.AP_Word97, AP_TypeEditor.AP_Word2000
                WW_CloseDocument(bCloseDocumentOpened)
            Case AP_TypeEditor.AP_Writer
                OO_CloseDocument(bCloseDocumentOpened)
        End Select
        Exit Sub
Erreur:
        Erreur("CloseDocument", Err.Number, Err.Description)
    End Sub

#Region "MergeField et ValueMerge"
    Private Function OO_HighLightMergeField(ByRef fi As Object)
        On Error GoTo Erreur
        Dim loArgs(0) As Object
        ' The dispatch acts on the current selection, so the field's anchor is selected first. It
        ' stays selected afterwards.
        OO_DocController.Select(fi.getAnchor)
        loArgs(0) = OO_MakePropertyValue("BackColor", &HFF0000, OO_ServiceManager)
        OO_CreateUnoService("com.sun.star.frame.DispatchHelper").executeDispatch(OO_DocFrame, ".uno:BackColor", "", 0, loArgs)
        Exit Function
Erreur:
        Erreur("OO_HighLightMergeField", Err.Number, Err.Description)
    End Function

    Private Function OO_MailMerge(Optional ByRef attachementAuto As Boolean = False) As String
        On Error GoTo Erreur
        Dim loArgs(0) As Object
        Dim i As Integer
        Dim OO_Dispatcher As Object
        OO_Dispatcher = OO_CreateUnoService("com.sun.star.frame.DispatchHelper")
        If UBound(G_tMergeFieldsValues) > -1 Then
            For i = 0 To UBound(G_tMergeFields)
                ' Only user fields that already exist in the template are filled; a name with no
                ' matching field master is skipped. Field i takes value i, so the values array
                ' must be at least as long as the names array.
                If CBool(CStr(OO_Document.getTextFieldMasters().hasByName(("com.sun.star.text.FieldMaster.User." & G_tMergeFields(i))))) Then   ' boolean to String
                    OO_Document.getTextFieldMasters().getByName("com.sun.star.text.FieldMaster.User." & G_tMergeFields(i)).content = G_tMergeFieldsValues(i)
                End If
            Next
        End If
        OO_Dispatcher.executeDispatch(OO_DocFrame, ".uno:UpdateFields", "", 0, New Object() {})
        loArgs(0) = OO_MakePropertyValue("Fieldnames", True, OO_ServiceManager)
        ' Sent twice with no arguments, so the field-name view is switched and then switched back.
        OO_Dispatcher.executeDispatch(OO_DocFrame, ".uno:Fieldnames", "", 0, New Object() {})
        loArgs(0) = OO_MakePropertyValue("Fieldnames", False, OO_ServiceManager)
        OO_Dispatcher.executeDispatch(OO_DocFrame, ".uno:Fieldnames", "", 0, New Object() {})
        ' Marking the document unmodified lets it be closed later without a save prompt.
        OO_Document.setModified(False)
        If attachementAuto Then
            ' The name is returned only for an automatic attachment; otherwise the result stays
            ' Nothing.
            OO_MailMerge = G_DocName
            OO_SaveDocument(G_TempDirectory & "\" & G_DocName)
        End If
        Exit Function
Erreur:
        Erreur("OO_MailMerge", Err.Number, Err.Description)
    End Function

    Public Function OO_MakePropertyValue(ByRef cName As String, ByRef uValue As Object, ByRef OO_Service As Object) As Object
        On Error GoTo Erreur
        Dim oStruct As Object
        oStruct = OO_Service.Bridge_GetStruct("com.sun.star.beans.PropertyValue")
        oStruct.Name = cName
        oStruct.value = uValue
        OO_MakePropertyValue = oStruct
        Exit Function
Erreur:
        Erreur("OO_MakePropertyValue", Err.Number, Err.Description)
    End Function

    Private Function OO_InsertBookMark(ByRef sName As String)
        On Error GoTo Erreur
        Dim loArgs(0) As Object
        Dim OO_Dispatcher As Object
        OO_Dispatcher = OO_CreateUnoService("com.sun.star.frame.DispatchHelper")
        loArgs(0) = OO_MakePropertyValue("Bookmark", sName, OO_ServiceManager)
        OO_Dispatcher.executeDispatch(OO_DocFrame, ".uno:InsertBookmark", "", 0, loArgs)
        Exit Function
Erreur:
        Erreur("OO_InsertBookMark", Err.Number, Err.Description)
    End Function

    Private Function OO_InsertBookMarksValues() As Boolean
        On Error GoTo Erreur
        Dim i As Integer
        Dim cursor As Object = New System.Object
        Dim j As Integer
        Dim tmp() As String
        Dim bFirst As Boolean = False
        ' Joining with a space gives "" only when there are no values or one empty value. In that
        ' case every bookmark is blanked or marked "Néant".
        If VB.Join(G_tBookMarksValues, " ") <> "" Then
            If UBound(G_tBookMarksValues) > -1 Then
                ' Bookmark i takes value i. A shorter values array ends in the error handler, and
                ' the remaining bookmarks are left untouched.
                For i = 0 To UBound(G_tBookMarks)
                    cursor = OO_JumpToBookMark(G_tBookMarks(i), False)
                    If Not cursor Is Nothing Then
                        ' Bookmarks named with S_RTF take a list of segments split on
                        ' G_SEPARATEUR1. The first character of each segment is its type (1 Base64
                        ' RTF, 2 plain, 3 RTF), and the text starts at the third character. For
                        ' example "2xBonjour" inserts "Bonjour". A segment that does not start
                        ' with a digit raises an error, which stops all remaining bookmarks.
                        If InStr(1, G_tBookMarks(i), "S_RTF") > 0 Then
                            OO_InsertText(" ", cursor, False)
                            OO_DeleteBookMark(G_tBookMarks(i))
                            ' The return value reports that at least one S_RTF bookmark was
                            ' processed.
                            bFirst = True
                            If InStr(1, G_tBookMarksValues(i), G_SEPARATEUR2) > 0 Then
                                tmp = VB.Split(G_tBookMarksValues(i), G_SEPARATEUR1)
                                If UBound(tmp) >= 0 Then
                                    For j = 0 To UBound(tmp)
                                        Select Case CInt(VB.Left(tmp(j), 1))
                                            Case 1
                                                InsertTextRTFb64(Mid(tmp(j), 3, Len(tmp(j))), cursor, True)
                                            Case 2
                                                InsertText(Mid(tmp(j), 3, Len(tmp(j))), True, cursor)
                                            Case 3
                                                InsertTextRTF(Mid(tmp(j), 3, Len(tmp(j))), cursor, True)
                                        End Select
                                        ' After the first segment, the following segments go in at
                                        ' the current position, right after the previous one.
                                        cursor = Nothing
                                    Next
                                End If
                            End If
                        Else
                            ' The first line goes in at the bookmark. It is followed by a line
                            ' break only when more lines come, and those lines are appended one by
                            ' one.
                            tmp = VB.Split(G_tBookMarksValues(i), vbCrLf)
                            If UBound(tmp) > -1 Then
                                If UBound(tmp) > 0 Then
                                    OO_InsertText(tmp(0), cursor, True)
                                Else
                                    ' An empty value still writes a space so the bookmark's place
                                    ' is replaced.
                                    If tmp(0).Equals("") Then
                                        OO_InsertText(" ", cursor, False)
                                    Else
                                        OO_InsertText(tmp(0), cursor, False)
                                    End If
                                End If
                                For j = 1 To UBound(tmp)
                                    OO_InsertText(tmp(j), Nothing, True)
                                Next
                                ' The table is built only after all of its text has been inserted.
                                If InStr(1, G_tBookMarks(i), "S_TAB") > 0 Then
                                    OO_InsertTableOnBookMark(G_tBookMarks(i))
                                End If
                            Else
                                If InStr(1, G_tBookMarks(i), "S_TAB") > 0 Then
                                    OO_InsertText("Néant", cursor, False)
                                    OO_HighLightBookMark(G_tBookMarks(i))
                                    OO_InsertText("Néant", Nothing, False)
                                Else
                                    OO_InsertText(" ", cursor, False)
                                End If
                            End If
                            OO_DeleteBookMark(G_tBookMarks(i))
                        End If
                    End If
                Next
            End If
        Else
            For i = 0 To UBound(G_tBookMarks)
                cursor = OO_JumpToBookMark(G_tBookMarks(i), True)
                If Not cursor Is Nothing Then
                    If InStr(1, G_tBookMarks(i), "S_TAB") > 0 Then
                        OO_InsertText("Néant", cursor, False)
                        OO_HighLightBookMark(G_tBookMarks(i))
                        OO_InsertText("Néant", Nothing, False)
                    Else
                        OO_InsertText(" ", cursor, False)
                    End If
                    OO_DeleteBookMark(G_tBookMarks(i))
                End If
            Next
        End If
        Return bFirst
Erreur:
        Erreur("OO_InsertBookMarksValues", Err.Number, Err.Description)
    End Function
#End Region

#Region "Choix des fichiers (Choice) et impression (Print)"
    Public Function ChoicePrint(ByRef oCommon As PrintDialog)
        On Error GoTo Erreur
        ' The dialog result is ignored; the caller reads the chosen settings from oCommon. Errors
        ' are silently dropped.
        oCommon.ShowDialog()
Erreur:
    End Function

    Public Function ChoiceFile() As String
        On Error GoTo Erreur
        Dim choixFichier As String
        choixFichier = ""
        Select Case pTypeEditor
            Case AP_TypeEditor.AP_Word97, AP_TypeEditor.AP_Word2000
                choixFichier = "Modèles Word (*.dot,*.dotx)|*.dot;*.dotx"
            Case AP_TypeEditor.AP_Writer
                choixFichier = "Modèles OpenOffice (*.ott)|*.ott"
        End Select
        Dim open_dialog As OpenFileDialog
        open_dialog = New OpenFileDialog()
        open_dialog.Multiselect = False
        ' A template directory given as an http address cannot be browsed, so the dialog starts in
        ' the local courriers folder under the application.
        If VB.Left(G_Courrier_RepertoireModele, 4) = "http" Then
            open_dialog.InitialDirectory = My.Application.Info.DirectoryPath & "\" & nettoyerNomRepertoire(myDDC_MDI.ApplicationName) & "\courriers"
        Else
            open_dialog.InitialDirectory = G_Courrier_RepertoireModele
        End If
        open_dialog.Filter = choixFichier
        open_dialog.RestoreDirectory = True
        ' On cancel or error the result is Nothing, not an empty string.
        If open_dialog.ShowDialog() = DialogResult.OK Then
            ChoiceFile = open_dialog.FileName
        End If
Erreur:
    End Function

    Private Sub OO_CloseDocument(Optional ByRef bCloseDocumentOpened As Boolean = False)
        On Error GoTo Erreur
        If bCloseDocumentOpened Then
            OO_Document.Close(True)
        Else
            OO_Document.Close(True)
        End If
Erreur:
    End Sub

    Private Sub WW_CloseDocument(Optional ByRef bCloseDocumentOpened As Boolean = True)
        On Error GoTo Erreur
        If bCloseDocumentOpened Then
            WW_Document.Close(0)  ' wdDoNotSaveChanges = 0, wdPromptToSaveChanges = -2 ou wdSaveChanges = -1
        Else
            ' Without the flag, whichever document is active in Word is closed, not necessarily
            ' WW_Document.
            WW_Word.ActiveDocument.Close(0)
        End If
Erreur:
    End Sub

#End Region

#Region "Fonctions textes"
    Private Function sTextToFile(ByRef sText As String, ByRef sFileType As AP_TypeFile) As String
        On Error GoTo Erreur
        Dim iFile As Short
        Dim sName As String
        Dim sFile As String
        Dim sExt As String
        Select Case sFileType
            Case AP_TypeFile.AP_RTF
                sExt = ".rtf"
            Case AP_TypeFile.AP_TXT
                sExt = ".txt"
            Case Else
                sExt = ".txt"
        End Select
        Randomize(DateAndTime.Timer)
        ' Gives names from 1 to 1000001; for example Rnd() = 0.25 gives "250001.rtf".
        sName = CStr(CInt((1000000 * Rnd()) + 1)) & sExt
        sFile = G_TempDirectory & "\" & sName
        iFile = FreeFile()
        FileOpen(iFile, sFile, OpenMode.Output)
        ' PrintLine adds a line terminator after the text.
        PrintLine(iFile, sText)
        FileClose(iFile)
        Return sFile
Erreur:
        Erreur("sTextToFile", Err.Number, Err.Description)
        ' Callers treat "" as "nothing to insert".
        sTextToFile = ""
    End Function

    Public Sub InsertTextRTF(ByRef sText As String, ByRef oPos As Object, Optional ByRef bReturn As Boolean = False)
        On Error GoTo Erreur
        If sText = "" Then
            Exit Sub
        End If
        ' Only text starting with {\rtf goes through a temporary RTF file; anything else is
        ' inserted as plain text.
        If VB.Left(sText, Len("{\rtf")) = "{\rtf" Then
            Dim sRTF As String
            sRTF = sTextToFile(sText, AP_TypeFile.AP_RTF)
            If sRTF = "" Then
                Exit Sub
            End If
            Select Case pTypeEditor
                Case AP_TypeEditor.AP_Word97, AP_TypeEditor.AP_Word2000
                    WW_InsertTextRTF(sRTF)

                Case AP_TypeEditor.AP_Writer
                    OO_InsertTextRTF(sRTF, oPos, bReturn)
            End Select
            ' The temporary file is removed once its content is in the document.
            Kill(sRTF)
        Else
            InsertText(sText, bReturn, oPos)
        End If
        Exit Sub
Erreur:
        Erreur("InsertTextRTF", Err.Number, Err.Description)
    End Sub

    Public Sub InsertTextRTFb64(ByRef sText As String, ByRef oPos As Object, Optional ByRef bReturn As Boolean = False)
        On Error GoTo Erreur
        Dim sRTF As String
        sRTF = sCommunB64VersFichier(sText)
        ' An empty path means the Base64 text produced no file.
        If sRTF = "" Then
            Exit Sub
        End If
        Select Case pTypeEditor
            Case AP_TypeEditor.AP_Word97, AP_TypeEditor.AP_Word2000
                WW_InsertTextRTF(sRTF, bReturn)
            Case AP_TypeEditor.AP_Writer
                OO_InsertTextRTF(sRTF, oPos, bReturn)
        End Select
        Kill(sRTF)
        Exit Sub
Erreur:
        Erreur("InsertTextRTFb64", Err.Number, Err.Description)
    End Sub

    Public Sub InsertFileRTF(ByRef sFileRTF As String)
        On Error GoTo Erreur
        If sFileRTF = "" Then
            Exit Sub
        End If
        Select Case pTypeEditor
            Case AP_TypeEditor.AP_Word97, AP_TypeEditor.AP_Word2000
                WW_InsertTextRTF(sFileRTF)

            Case AP_TypeEditor.AP_Writer
                OO_InsertTextRTF(sFileRTF, Nothing, False)
        End Select
        ' This deletes the caller's file after inserting it, so callers must pass a file they no
        ' longer need.
        Kill(sFileRTF)
        Exit Sub
Erreur:
        Erreur("InsertFileRTF", Err.Number, Err.Description)
    End Sub

    Private Sub WW_InsertTextRTF(ByRef sFileRTF As String, Optional ByRef bReturn As Boolean = False)
        ' With Resume Next, a failed insertion still lets the line break be typed.
        On Error Resume Next
        WW_Word.Selection.InsertFile(Trim(sFileRTF), "", False, False, False)
        If bReturn Then WW_Word.Selection.TypeText(Chr(13) & Chr(10))
Erreur:
    End Sub

#End Region

End Class
