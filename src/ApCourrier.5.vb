' Drives an external word processor, either Word through Office interop or Writer through UNO
' calls, to turn inserted text into tables, run mail merges, print, and save documents or
' templates. Each public entry point switches on pTypeEditor and passes the work to a WW_ or OO_
' routine, so an editor type not listed in a Select does nothing. The Word merge path first writes
' a temporary semicolon-separated file from G_tMergeFields and G_tMergeFieldsValues, then merges,
' then deletes that file; the Writer path merges without it. Errors are caught in each routine and
' passed to Erreur with the routine's name, except error 462 in WW_InsertTextToTable.
Partial Friend Class ApCourrier

    'INTEROP OFFICE

    'VARIABLES GLOBALES

    Public Sub InsertTextToTable(ByRef sText As String)
        On Error GoTo ErrorHandler
        ' Word97 and Word2000 share one path; any other editor type leaves the document untouched.
        Select Case pTypeEditor
            Case AP_TypeEditor.AP_Word97, AP_TypeEditor.AP_Word2000
                WW_InsertTextToTable(sText)
            Case AP_TypeEditor.AP_Writer
                OO_InsertTextToTable(sText)
        End Select
        Exit Sub
ErrorHandler:
        Erreur("InsertTextToTable", Err.Number, Err.Description)
    End Sub

    Public Sub WW_InsertTextToTable(ByRef sText As String)
        Dim oStart As Object

        On Error GoTo ErrorHandler

        If Not WW_Word.Selection Is Nothing Then

            ' The selection end before insertion marks where the new text will begin, since the
            ' text is typed at the cursor.
            oStart = WW_Word.Selection.End

            WW_InsertText(sText, False)

            ' Selects exactly the text just inserted, from the saved position to the new selection
            ' end, so only that text becomes the table.
            WW_Word.ActiveDocument.Range(oStart, WW_Word.Selection.End).Select()

            WW_ConvertSelectionToTable()

            ' Moves two lines down, Word's default unit, to put the cursor past the new table.
            WW_Word.Selection.MoveDown(Count:=2)

        End If
        Exit Sub
        Resume Next

ErrorHandler:
        ' Errors numbered 462 are dropped silently; all other errors are reported.
        If Err.Number <> 462 Then
            Erreur("WW_InsertTextToTable", Err.Number, Err.Description)
        End If
    End Sub

    Public Sub OO_InsertTextToTable(ByRef sText As String)
        Dim oArgs() As Object
        Dim oStart As Object
        Dim oService As Object
        Dim oEnd As Object
        On Error GoTo ErrorHandler
        ' ReDim to upper bound 1 gives the two slots filled below.
        ReDim oArgs(1)
        oService = OO_CreateUnoService("com.sun.star.frame.DispatchHelper")
        ' The view cursor's start before insertion is kept so the inserted block can be selected
        ' afterwards.
        oStart = OO_DocController.getViewCursor().getstart()
        OO_InsertText(sText, Nothing, False)
        ' Read again after insertion, the cursor start gives the end of the inserted text, and
        ' OO_SetRange selects from the old position to that point.
        oEnd = OO_DocController.getViewCursor().getstart()
        OO_SetRange(oStart, oEnd)
        OO_ConvertSelectionToTable()
        oArgs(0) = OO_MakePropertyValue("Count", "1", OO_ServiceManager)
        oArgs(1) = OO_MakePropertyValue("Select", False, OO_ServiceManager)
        ' The GoDown dispatch with Count 1 and Select False moves the cursor one line without
        ' extending the selection, leaving the table.
        Call oService.executeDispatch(OO_DocFrame, ".uno:GoDown", "", 0, oArgs)
        Exit Sub
ErrorHandler:
        Erreur("OO_InsertTextToTable", Err.Number, Err.Description)
    End Sub

    Private Sub WW_InsertTableOnBookMark(ByRef oStart As Object, ByRef oEnd As Object)
        On Error GoTo ErrorHandler
        WW_HighLightRange(oStart, oEnd)
        WW_ConvertSelectionToTable()
        Exit Sub
ErrorHandler:
        Erreur("WW_InsertTableOnBookMark", Err.Number, Err.Description)
    End Sub

    Private Sub WW_ConvertSelectionToTable()
        On Error GoTo ErrorHandler
        '/// Insertion et convertion en tableau à l'emplacement du curseur.
        WW_Word.Selection.ConvertToTable(1, , , , 16, True, False, True, True, True, False, True, False, False)
        ' -1 is Word's true value, so the converted paragraphs are kept on the same page as the
        ' next paragraph.
        WW_Word.Selection.ParagraphFormat.KeepWithNext = -1
        Exit Sub
ErrorHandler:
        Erreur("WW_ConvertSelectionToTable", Err.Number, Err.Description)
    End Sub

    Private Sub WW_HighLightRange(ByRef oStart As Object, ByRef oEnd As Object)
        On Error GoTo ErrorHandler
        ' Selects the span between the two positions so that WW_ConvertSelectionToTable works on
        ' it.
        Me.WW_Word.ActiveDocument.Range(oStart, oEnd).Select()
        Exit Sub
ErrorHandler:
        Erreur("WW_HighLightRange", Err.Number, Err.Description)
    End Sub

    Public Function MailMergeOpen(Optional ByRef bWithoutFields As Boolean = True, Optional ByRef attachementAuto As Boolean = False) As String
        On Error GoTo ErrorHandler
        ' The default True runs a plain merge; False inserts bookmark values first through
        ' MailMergeShowFields.
        If bWithoutFields Then
            MailMergeOpen = MailMerge(attachementAuto)
        Else
            MailMergeOpen = MailMergeShowFields(attachementAuto)
        End If
        ' After the merge the editor is minimized, moved to the top of the document, then
        ' maximized again, in that order.
        MinimizeEditor()
        GotoStartOfDoc()
        MaximizeEditor()
        Exit Function
ErrorHandler:
        Erreur("MailMergeOpen", Err.Number, Err.Description)
    End Function

    Public Function MailMergeMail(Optional ByRef bWithoutFields As Boolean = True, Optional ByRef attachementAuto As Boolean = False) As String
        On Error GoTo ErrorHandler
        If bWithoutFields Then
            MailMerge(attachementAuto)
        Else
            MailMergeShowFields(attachementAuto)
        End If
        ' The merged document is sent by mail under G_DocName, whatever merge branch ran.
        SendMail("", G_DocName)
        Exit Function
ErrorHandler:
        Erreur("MailMergeMail", Err.Number, Err.Description)
    End Function

    Public Function MailMergePrint(Optional ByRef nCopies As Integer = 1, Optional ByRef bClose As Boolean = True, Optional ByRef bShowDialog As Boolean = False, Optional ByRef attachementAuto As Boolean = False) As String
        On Error GoTo ErrorHandler
        MaximizeEditor()
        Select Case pTypeEditor
            Case AP_TypeEditor.AP_Word97, AP_TypeEditor.AP_Word2000
                'Suppression des champs dans le doc publier
                CreateTempFileMerge()
                ' bClose picks a plain merge; when the document stays open, WW_MailMergeShowFields
                ' is called with True.
                If bClose Then
                    MailMergePrint = WW_MailMerge(attachementAuto)
                Else
                    MailMergePrint = WW_MailMergeShowFields(True, attachementAuto)
                End If
                WW_Print(nCopies, bShowDialog)
                ' Resetting the main document type detaches the printed document from the merge
                ' before the temp file is deleted.
                WW_Document.MailMerge.MainDocumentType = Microsoft.Office.Interop.Word.WdMailMergeMainDocType.wdNotAMergeDocument
                Kill(TempFilePath)
                If bClose Then
                    WW_CloseDocument(True)
                End If
            Case AP_TypeEditor.AP_Writer
                'complete les doc et imprime sans les déclarer
                MailMergePrint = OO_MailMerge(attachementAuto)
                OO_Link_Picture_CodeInsee()
                OO_Print(nCopies, bShowDialog)
                If bClose Then OO_CloseDocument(False)
        End Select
        Exit Function
ErrorHandler:
        Erreur("MailMergePrint", Err.Number, Err.Description)
    End Function

    Public Function MailMergePublishPDF(Optional ByRef bClose As Boolean = True)
        On Error GoTo ErrorHandler
        Select Case pTypeEditor
            ' Only Writer can publish to PDF here; for Word the call returns without doing
            ' anything.
            Case AP_TypeEditor.AP_Writer
                Call MailMerge(False)
                OO_PublishPDF()
                If bClose Then OO_CloseDocument(False)
        End Select
        Exit Function

ErrorHandler:
        Erreur("MailMergePublishPDF", Err.Number, Err.Description)
    End Function

    Public Function MailMergeSave(ByRef sFileName As String, Optional ByRef attachementAuto As Boolean = False) As String
        On Error GoTo ErrorHandler
        ' The merge always runs first, so the saved file holds merged content; the file lands in
        ' G_SaveDirectory under sFileName.
        Call MailMerge(False)
        Select Case pTypeEditor
            Case AP_TypeEditor.AP_Word97, AP_TypeEditor.AP_Word2000
                Call WW_SaveDocument(G_SaveDirectory & "\" & sFileName, attachementAuto)
                Call WW_CloseDocument(True)
            Case AP_TypeEditor.AP_Writer
                Call OO_SaveDocument(G_SaveDirectory & "\" & sFileName)
                Call OO_CloseDocument(False)
        End Select
        Exit Function
ErrorHandler:
        Erreur("MailMergeSave", Err.Number, Err.Description)
    End Function
    ''' <summary>
    ''' Un document sauvegarder dans le temp sert a la fonction GetValueInDocument.
    ''' </summary>
    ''' <remarks></remarks>
    Public Function SaveTemp() As String
        On Error GoTo ErrorHandler
        Dim sFile As String = ""
        'sortie aleatoire si erreur lors de la creation d'un fichier temporaire
        Randomize(DateAndTime.Timer)
        Select Case pTypeEditor
            Case AP_TypeEditor.AP_Word97, AP_TypeEditor.AP_Word2000
                ' Rnd lies in [0, 1), so 1000000 * Rnd() + 1 rounds through CInt to a name number
                ' between 1 and 1000001, for example 0.25 gives 250001.dot.
                sFile = G_TempDirectory & "\" & CStr(CInt(1000000 * Rnd() + 1)) & ".dot"
                WW_SaveDocument(sFile, False)
            Case AP_TypeEditor.AP_Writer
                sFile = G_TempDirectory & "\" & CStr(CInt(1000000 * Rnd() + 1)) & ".ott"
                OO_SaveDocument(sFile)
        End Select

        ' An editor type outside both cases returns the empty initial name.
        Return sFile
ErrorHandler:
        ' Any failure returns an empty name before the error is reported.
        SaveTemp = ""
        Erreur("SaveTemp", Err.Number, Err.Description)
    End Function

    Public Function SaveDocumentTemplate(ByRef sFile As String)
        On Error GoTo ErrorHandler
        Select Case pTypeEditor
            Case AP_TypeEditor.AP_Word97, AP_TypeEditor.AP_Word2000
                Call WW_SaveDocument(sFile, False)
            Case AP_TypeEditor.AP_Writer
                Call OO_SaveDocument(sFile)
        End Select
        Exit Function
ErrorHandler:
        Erreur("SaveDocumentTemplate", Err.Number, Err.Description)
    End Function
#Region "Mailmerge base"
    Private Function MailMerge(Optional ByRef attachementAuto As Boolean = False) As String
        On Error GoTo ErrorHandler

        Select Case pTypeEditor
            Case AP_TypeEditor.AP_Word97, AP_TypeEditor.AP_Word2000
                ' The temp merge file is written just before WW_MailMerge and deleted just after
                ' it.
                CreateTempFileMerge()
                MailMerge = WW_MailMerge(attachementAuto)
                Kill(TempFilePath)
            Case AP_TypeEditor.AP_Writer
                MailMerge = OO_MailMerge(attachementAuto)
                ' The Writer path needs no temp file; OO_Link_Picture_CodeInsee runs after every
                ' Writer merge in this document.
                OO_Link_Picture_CodeInsee()
        End Select

        Exit Function
ErrorHandler:
        Erreur("MailMerge", Err.Number, Err.Description)
    End Function

    Public Function InsertBookMarksValues() As Boolean
        On Error GoTo ErrorHandler
        Select Case pTypeEditor
            Case AP_TypeEditor.AP_Word97, AP_TypeEditor.AP_Word2000
                ' The result stays False when the editor type matches neither case or an error
                ' occurs.
                InsertBookMarksValues = WW_InsertBookMarksValues()
            Case AP_TypeEditor.AP_Writer
                InsertBookMarksValues = OO_InsertBookMarksValues()
        End Select
        Exit Function
ErrorHandler:
        Erreur("InsertBookMarksValues", Err.Number, Err.Description)
    End Function

    Private Function MailMergeShowFields(Optional ByRef attachementAuto As Boolean = False) As String
        On Error GoTo ErrorHandler
        Select Case pTypeEditor
            Case AP_TypeEditor.AP_Word97, AP_TypeEditor.AP_Word2000
                ' Bookmark values go into the document before merging, on both editor paths.
                Call WW_InsertBookMarksValues()
                CreateTempFileMerge()
                MailMergeShowFields = WW_MailMergeShowFields(False, attachementAuto)
                Kill(TempFilePath)
            Case AP_TypeEditor.AP_Writer
                Call OO_InsertBookMarksValues()
                'permet de ne pas avoir deux doc à fusionner
                MailMergeShowFields = OO_MailMerge(attachementAuto)
                OO_Link_Picture_CodeInsee()
        End Select

        Exit Function
ErrorHandler:
        Erreur("MailMergeShowFields", Err.Number, Err.Description)
    End Function

    'Crée le fichier temp qui est utilisé comme source de FM
    Private Function CreateTempFileMerge()
        Dim sTitles As String
        Dim sValues As String
        Dim i As Integer
        On Error GoTo ErrorHandler
        'Créer un fichier tempo d'entete
        G_TempFile = CStr(CInt(1000000 * Rnd() + 1)) & ".txt"
        Dim iFileNum As Object = FreeFile()
        FileOpen(iFileNum, TempFilePath, OpenMode.Output)
        'Entêtes
        sTitles = Join(G_tMergeFields, ";") & ";"
        PrintLine(iFileNum, sTitles)
        'valeurs
        sValues = ""
        ' Join with a space is empty only when the values array joins to nothing, such as a single
        ' empty value; two empty values join to a space and take the first branch.
        If Join(G_tMergeFieldsValues, " ") <> "" Then
            For i = 0 To UBound(G_tMergeFieldsValues)
                ' Each value is quoted with inner double quotes doubled, so the values ab and x"y
                ' become "ab";"x""y";.
                sValues = sValues & Chr(34) & Replace(G_tMergeFieldsValues(i), Chr(34), Chr(34) & Chr(34)) & Chr(34) & ";"
            Next i
        Else
            ' With no values, one semicolon is written per field name, so three fields give ;;;.
            For i = 0 To UBound(G_tMergeFields)
                sValues = sValues & ";"
            Next i
        End If
        PrintLine(iFileNum, sValues)
        FileClose(iFileNum)
        Exit Function
        Resume Next
ErrorHandler:
        Erreur("CreateTempFileMerge", Err.Number, Err.Description)
    End Function

    Private Function WW_InsertBookMark(ByRef sName As String)
        On Error GoTo ErrorHandler
        ' The cursor start is kept to select the typed name afterwards.
        Dim oStart As Object = Me.WW_Word.Selection.Start
        WW_Word.Selection.TypeText(sName)
        ' Selects exactly the typed characters: a start of 10 and the name Nom give positions 10
        ' to 13.
        WW_Word.Selection.SetRange(oStart, oStart + Len(sName))
        ' The bookmark takes the same name as the text it covers.
        WW_Word.ActiveDocument.Bookmarks.Add(sName, WW_Word.Selection.Range)
        Exit Function
ErrorHandler:
        Erreur("WW_InsertBookMark", Err.Number, Err.Description)
    End Function
#End Region

End Class
