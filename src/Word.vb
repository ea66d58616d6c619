Imports Microsoft.VisualBasic.Compatibility.VB6

Partial Friend Class Word
    Implements _Office

    ''' <summary>
    ''' Local copies of Word and Office enumeration values, passed as plain numbers to the Word
    ''' interop object model, so each must equal the value Word itself uses for that name; the
    ''' window-state, seek-view, collapse, move-unit, break and find values below all go straight
    ''' into Word calls.
    ''' </summary>
    Private Const wdWindowStateNormal As Short = 0
    Private Const wdWindowStateMaximize As Short = 1
    Private Const wdWindowStateMinimize As Short = 2
    Private Const wdCollapseStart As Short = 1
    Private Const wdFieldMergeField As Short = 59
    Private Const vwdFieldIncludeText As Short = 68
    Private Const wdCharacter As Short = 1
    Private Const wdLine As Short = 5
    Private Const wdStory As Short = 6
    Private Const wdPaneNone As Short = 0
    Private Const wdNormalView As Short = 1
    Private Const wdOutlineView As Short = 2
    Private Const wdPrintView As Short = 3
    Private Const wdExtend As Short = 1
    Private Const wdColorRed As Short = 255
    Private Const wdToggle As Integer = 9999998
    Private Const wdCell As Short = 12
    Private Const wdExportFormatPDF As Short = 17
    Private Const wdFormatDocument As Short = 0
    Private Const wdFormatTemplate As Short = 1
    Private Const wdPageBreak As Short = 7
    Private Const wdSectionBreakNextPage As Short = 2
    Private Const wdSeekMainDocument As Short = 0
    Private Const wdSeekCurrentPageHeader As Short = 9
    Private Const wdSeekCurrentPageFooter As Short = 10
    Private Const wdNewBlankDocument As Short = 0
    Private Const wdFindContinue As Short = 1
    Private Const msoAutoShape As Short = 1
    Private Const msoTextBox As Short = 17
    ''' <summary>
    ''' Backing field of Office_Visible, which only stores and returns it; Run reads
    ''' APIOffice.myWriter.Visible instead when it sets the visibility of a Word instance it
    ''' creates.
    ''' </summary>
    Private pVisible As Boolean
    ''' <summary>
    ''' File names, without folder, of the temporary templates SliceReport saves under tempPath:
    ''' header, break segment, report body and footer. Each is a random number plus ".dot".
    ''' EditReport inserts them again for every record and deletes them once the report is built.
    ''' </summary>
    Private pHeaderPath As String
    Private pBreakPath As String
    Private pReportPath As String
    Private pFooterPath As String
    ''' <summary>
    ''' The Word application every method drives. Run sets it, either by attaching to a visible
    ''' running instance or by creating one. Office_CloseWriter clears it, so the next
    ''' Office_OpenDocFromPath starts Word again.
    ''' </summary>
    Private wWord As Microsoft.Office.Interop.Word.Application
    ''' <summary>
    ''' Set when Office_OpenDocFromPath opens a file, and set again from ActiveDocument by
    ''' Office_GetBase64. EditReport, Office_MultipleMailMerge and Office_ExportDocToPdf read its
    ''' Name to choose output names, and SliceReport calls Undo on it, so it must be the document
    ''' being edited.
    ''' </summary>
    Private wDoc As Microsoft.Office.Interop.Word.Document

    ''' <summary>
    ''' Fills every bookmark listed in APIOffice.globalBookmarks, trying each name in its idsMulti
    ''' array in turn. It moves to the bookmark through myWriter.GoToBookmark, looking in the page
    ''' header when the body has no match, and removes the bookmark with DeleteBookmark. It then
    ''' writes the content at the selection in the way TypeSignet chooses. Returns True after
    ''' putting the view back on the main document; any error is logged and gives False.
    ''' </summary>
    Private Function InsertBookMarksValues() As Boolean
        On Error GoTo L2

        'Signet
        Dim bookmarkId As Integer
        Dim bookmarkName As String
        Dim idsMulti() As String
        Dim multiId As Integer
        Dim lineId As Integer
        Dim colId As Integer
        Dim image As Int32
        ' Passed as the position argument of every GoToBookmark call; no content of its own is
        ' read here.
        Dim dataEmpty As Object = New Object()
        Dim bookmarkValue As String
        Dim bookmarkSaisieMulti As String
        Dim bookmarkType As String
        Dim listeValeur() As String
        Dim formatValeur As String
        Dim formatMulti As String
        Dim imageValue As String
        Dim rowValue() As String
        Dim positionImg As Int32

        'Insertion des signets
        If Not TVide(APIOffice.globalBookmarks) Then
            For bookmarkId = 0 To UBound(APIOffice.globalBookmarks)
                bookmarkName = APIOffice.globalBookmarks(bookmarkId).id
                bookmarkValue = APIOffice.globalBookmarks(bookmarkId).Contenu
                bookmarkType = APIOffice.globalBookmarks(bookmarkId).TypeSignet
                ' Works on a copy of the names, so the global record stays as it was while
                ' bookmarks are consumed one by one.
                idsMulti = CType(CopyArray(APIOffice.globalBookmarks(bookmarkId).idsMulti), String())
                For multiId = 0 To UBound(idsMulti)
                    ' When the body has no such bookmark, the code tries the current page header.
                    ' It closes a second split pane, switches Normal or Outline view to print
                    ' layout, then seeks the header. If the bookmark is found there,
                    ' LinkToPrevious is cleared so that text typed into this header does not also
                    ' change the linked header of earlier sections.
                    If APIOffice.myWriter.GoToBookmark(idsMulti(multiId), dataEmpty) = "false" Then
                        If wWord.ActiveWindow.View.SplitSpecial <> wdPaneNone Then
                            wWord.ActiveWindow.Panes(2).Close()
                        End If
                        If wWord.ActiveWindow.ActivePane.View.Type = wdNormalView Or wWord.ActiveWindow.ActivePane.View.Type = wdOutlineView Then
                            wWord.ActiveWindow.ActivePane.View.Type = wdPrintView
                        End If
                        wWord.ActiveWindow.ActivePane.View.SeekView = wdSeekCurrentPageHeader
                        If APIOffice.myWriter.GoToBookmark(idsMulti(multiId), dataEmpty) <> "false" Then
                            wWord.Selection.HeaderFooter.LinkToPrevious = False
                        Else
                            ' An id found neither in the body nor in the header is skipped. The
                            ' view stays on the header until the end of the method returns it to
                            ' the main document.
                            GoTo suivant
                        End If
                    End If
                    ' Nothing is written unless DeleteBookmark returns True. Text then goes in at
                    ' the selection that GoToBookmark left in place of the bookmark.
                    If DeleteBookmark(idsMulti(multiId)) Then
                        ' DOCUMENT value: lines separated by SEP_BOOKMARK_TAB_LINE. Each non-empty
                        ' line holds a one-digit kind in its first character and content from its
                        ' third character. For example "2;Hello" calls InsertText("Hello"). The
                        ' *_SAISIE_CLIENT markers are turned back into real separators only after
                        ' the split, so they can carry separator characters inside one line.
                        If bookmarkType = "DOCUMENT" And Not Vide(bookmarkValue) Then
                            rowValue = Split(bookmarkValue, APIOffice.SEP_BOOKMARK_TAB_LINE)
                            For lineId = 0 To UBound(rowValue)
                                If Not Vide(rowValue(lineId)) Then
                                    rowValue(lineId) = Replace(rowValue(lineId), APIOffice.SEP_BOOKMARK_TAB_COL_SAISIE_CLIENT, APIOffice.SEP_BOOKMARK_TAB_COL)
                                    rowValue(lineId) = Replace(rowValue(lineId), APIOffice.SEP_BOOKMARK_TAB_LINE_SAISIE_CLIENT, APIOffice.SEP_BOOKMARK_TAB_LINE)
                                    ' CInt on a first character that is not a digit raises an
                                    ' error and ends the method through L2 with False. The digits
                                    ' 1 to 4 choose RTF in base64, plain text, RTF, or HTML; any
                                    ' other digit writes nothing.
                                    Select Case CInt(Left(rowValue(lineId), 1))
                                        Case 1
                                            APIOffice.myWriter.InsertTextRTFBase64(Mid(rowValue(lineId), 3, Len(rowValue(lineId))), Nothing, True)
                                        Case 2
                                            APIOffice.myWriter.InsertText(Mid(rowValue(lineId), 3, Len(rowValue(lineId))), Nothing, True)
                                        Case 3
                                            APIOffice.myWriter.InsertTextRTF(Mid(rowValue(lineId), 3, Len(rowValue(lineId))), Nothing, True)
                                        Case 4
                                            APIOffice.myWriter.InsertTextHTML(Mid(rowValue(lineId), 3, Len(rowValue(lineId))), Nothing, True)
                                    End Select
                                End If
                                ' A paragraph mark goes between lines but not after the last one,
                                ' so n lines produce n-1 extra paragraphs.
                                If lineId <> UBound(rowValue) Then
                                    wWord.Selection.TypeParagraph()
                                End If
                            Next lineId
                        ElseIf bookmarkType = "TABLEAU" Then
                            rowValue = Split(bookmarkValue, APIOffice.SEP_BOOKMARK_TAB_LINE)
                            For lineId = 0 To UBound(rowValue)
                                listeValeur = Split(rowValue(lineId), APIOffice.SEP_BOOKMARK_TAB_COL)
                                For colId = 0 To UBound(listeValeur)
                                    'si premiere ligne et premiere colonne, la mettre en gras
                                    If lineId = 0 And colId = 0 Then
                                        ' Before the first cell, the cursor steps one character
                                        ' left and back, then makes one wdCell move per column of
                                        ' the first row. From the first cell of a three-column
                                        ' row, three moves pass over that row and reach the first
                                        ' cell of the next one.
                                        wWord.Selection.MoveLeft(Count:=1, Unit:=wdCharacter)
                                        wWord.Selection.MoveRight(Count:=1, Unit:=wdCharacter)
                                        For image = 0 To UBound(listeValeur)
                                            wWord.Selection.MoveRight(Unit:=wdCell)
                                        Next image
                                    End If
                                    'tester si c'est une image
                                    positionImg = InStr(listeValeur(colId), "__C_IMG_")
                                    If positionImg > 0 Then
                                        listeValeur(colId) = Mid(listeValeur(colId), positionImg + 8)
                                        positionImg = InStr(listeValeur(colId), "_")
                                        formatValeur = Left(listeValeur(colId), positionImg - 1)
                                        listeValeur(colId) = Mid(listeValeur(colId), positionImg + 1)
                                        positionImg = InStr(listeValeur(colId), "_")
                                        formatMulti = Left(listeValeur(colId), positionImg - 1)
                                        imageValue = Mid(listeValeur(colId), positionImg + 1)
                                        APIOffice.myWriter.InsertImageBase64(imageValue, formatValeur, Nothing, False)
                                    Else
                                        listeValeur(colId) = Replace(listeValeur(colId), APIOffice.SEP_BOOKMARK_TAB_COL_SAISIE_CLIENT, APIOffice.SEP_BOOKMARK_TAB_COL)
                                        listeValeur(colId) = Replace(listeValeur(colId), APIOffice.SEP_BOOKMARK_TAB_LINE_SAISIE_CLIENT, APIOffice.SEP_BOOKMARK_TAB_LINE)
                                        wWord.Selection.TypeText(listeValeur(colId))
                                    End If
                                    'Deplacer le curseur pour une nouvelle cellule
                                    'ne pas le faire si on est à la fin de la ligne et de la colonne
                                    On Error Resume Next
                                    If Not (lineId = UBound(rowValue) And colId = UBound(listeValeur)) Then
                                        wWord.Selection.MoveRight(Unit:=wdCell)
                                    End If
                                    On Error GoTo L2
                                Next colId
                            Next lineId
                        ElseIf bookmarkType = "IMAGE" And Not Vide(bookmarkValue) And Len(bookmarkValue) > 1 Then
                            positionImg = InStr(bookmarkValue, "__C_IMG_")
                            If positionImg > 0 Then
                                bookmarkValue = Mid(bookmarkValue, positionImg + 8)
                            End If
                            positionImg = InStr(bookmarkValue, "_")
                            formatValeur = Left(bookmarkValue, positionImg - 1)
                            bookmarkSaisieMulti = Mid(bookmarkValue, positionImg + 1)
                            positionImg = InStr(bookmarkSaisieMulti, "_")
                            If positionImg > 0 Then
                                formatMulti = Left(bookmarkSaisieMulti, positionImg - 1)
                                imageValue = Mid(bookmarkSaisieMulti, positionImg + 1)
                            Else
                                imageValue = bookmarkSaisieMulti
                            End If
                            Office_InsertImageBase64(imageValue, formatValeur, Nothing)
                        ElseIf bookmarkType = "TEXTE" And Not Vide(bookmarkValue) Then
                            rowValue = Split(bookmarkValue, APIOffice.SEP_BOOKMARK_TAB_LINE)
                            For lineId = 0 To UBound(rowValue)
                                If Vide(rowValue(lineId)) Then
                                    rowValue(lineId) = " "
                                End If
                                rowValue(lineId) = Replace(rowValue(lineId), APIOffice.SEP_BOOKMARK_TAB_COL_SAISIE_CLIENT, APIOffice.SEP_BOOKMARK_TAB_COL)
                                rowValue(lineId) = Replace(rowValue(lineId), APIOffice.SEP_BOOKMARK_TAB_LINE_SAISIE_CLIENT, APIOffice.SEP_BOOKMARK_TAB_LINE)
                                APIOffice.myWriter.InsertText(rowValue(lineId), Nothing, lineId < UBound(rowValue))
                            Next lineId
                        Else
                            'Insere un blanc, ca ne sert à rien d'écrire sa valeur du premier enregistrement sans le multi dans le texte
                            APIOffice.myWriter.InsertText(" ", Nothing)

                        End If
                    End If
suivant:
                Next multiId
            Next bookmarkId
        End If

        ' Returns the window to print layout on the main document. A header search above may have
        ' left SeekView on the header, and later typing by the caller would otherwise land there.
        If wWord.ActiveWindow.View.SplitSpecial <> wdPaneNone Then
            wWord.ActiveWindow.Panes(2).Close()
        End If
        If wWord.ActiveWindow.ActivePane.View.Type = wdNormalView Or wWord.ActiveWindow.ActivePane.View.Type = wdOutlineView Then
            wWord.ActiveWindow.ActivePane.View.Type = wdPrintView
        End If
        wWord.ActiveWindow.ActivePane.View.SeekView = wdSeekMainDocument

        InsertBookMarksValues = True
L1:
        Exit Function

' Logs the error and returns False; Resume L1 clears the error state before the function exits.
L2:
        WriteLog("Word.InsertBookMarksValues", Err.Number, Err.Description)
        InsertBookMarksValues = False
        Resume L1

    End Function

    ''' <summary>
    ''' Selects the range between the two positions, then turns that selection into a table with
    ''' ConvertSelectionToTable. Errors in either step are logged there or here and are not raised
    ''' to the caller.
    ''' </summary>
    Private Sub InsertTableOnBookmark(ByRef oStart As Object, ByRef oEnd As Object)
        On Error GoTo L1

        HighlightRange(oStart, oEnd)
        ConvertSelectionToTable()

L0:
        Exit Sub

L1:
        WriteLog("Word.InsertTableOnBookmark", Err.Number, Err.Description)
        Resume L0

    End Sub

    ''' <summary>
    ''' Replaces every INCLUDETEXT field in every story range (body, headers, footers and others)
    ''' with the contents of the file it names. Fields are updated first. Each include field is
    ''' selected so that myWriter.InsertFile puts the file where the field was, once the field is
    ''' deleted.
    ''' </summary>
    Private Sub InsertIncludeText()
        On Error GoTo L1

        Dim varField As Object
        Dim insertField As Object
        Dim strPath As String
        Dim intPosition As Integer

        For Each varField In wWord.ActiveDocument.StoryRanges
            varField.Fields.Update()
            For Each insertField In varField.Fields
                If insertField.Type = vwdFieldIncludeText Then
                    insertField.Select()
                    strPath = insertField.Code.Text
                    ' The path is the text between the first two double quotes of the field code.
                    ' For example, INCLUDETEXT "C:\a.rtf" \* MERGEFORMAT gives C:\a.rtf. A code
                    ' without quotes gives Mid a negative length, which raises an error and ends
                    ' the method through L1.
                    intPosition = InStr(strPath, Chr(34))
                    strPath = Mid(strPath, intPosition + 1, InStr(intPosition + 1, strPath, Chr(34)) - intPosition - 1)
                    insertField.Delete()
                    APIOffice.myWriter.InsertFile(strPath)
                End If
            Next insertField
        Next varField
        ' Closes the pane that selecting fields in other stories may have opened, sets print
        ' layout on the pane or the window depending on whether a split is left, and scrolls back
        ' to the top.
        wWord.ActiveWindow.ActivePane.Close()
        If wWord.ActiveWindow.View.SplitSpecial = wdPaneNone Then
            'est necessaire avec le multisection
            wWord.ActiveWindow.ActivePane.View.Type = wdPrintView
        Else
            wWord.ActiveWindow.View.Type = wdPrintView
        End If
        wWord.ActiveWindow.ActivePane.VerticalPercentScrolled = 0

L0:
        Exit Sub
L1:
        WriteLog("Word.InsertIncludeText", Err.Number, Err.Description)
        Resume L0
    End Sub

    ''' <summary>
    ''' Selects ActiveDocument.Range(oStart, oEnd). A failure is logged and leaves the selection as
    ''' it was.
    ''' </summary>
    Private Sub HighlightRange(ByRef oStart As Object, ByRef oEnd As Object)
        On Error GoTo L1

        wWord.ActiveDocument.Range(oStart, oEnd).Select()
L0:
        Exit Sub
L1:
        WriteLog("Word.HighlightRange", Err.Number, Err.Description)
        Resume L0
    End Sub

    ''' <summary>
    ''' Converts the selected text into a table with borders, heading-row and first-column
    ''' formatting, and no autofit. It then sets KeepWithNext on the selection's paragraphs. Errors
    ''' are logged and not raised.
    ''' </summary>
    Private Sub ConvertSelectionToTable(Optional ByVal tableName As String = "")

        On Error GoTo L1

        wWord.Selection.ConvertToTable(Separator:=1, Format:=16, _
                   ApplyBorders:=True, ApplyShading:=False, ApplyFont:=True, _
                   ApplyColor:=True, ApplyHeadingRows:=True, ApplyLastRow:=False, _
                   ApplyFirstColumn:=True, ApplyLastColumn:=False, AutoFit:=False)
        ' Keeps each paragraph of the selection on the same page as the one after it.
        wWord.Selection.ParagraphFormat.KeepWithNext = True

L0:
        Exit Sub
L1:
        WriteLog("Word.ConvertSelectionToTable", Err.Number, Err.Description)
        Resume L0

    End Sub

    ''' <summary>
    ''' GetObject with an empty path attaches to a running Word instance. A hidden instance counts
    ''' as none, so Run creates a new, separate one. When no instance runs, GetObject raises an
    ''' error; L1 logs it and returns Nothing.
    ''' </summary>
    Private Function Activate() As Object
        On Error GoTo L1

        Dim myReturn As Object

        myReturn = GetObject(, "Word.Application")
        If myReturn.Visible = False Then myReturn = Nothing

        Return myReturn

L0:
        Exit Function

L1:
        WriteLog("Word.Activate", Err.Number, Err.Description)
        Activate = Nothing
        Resume L0

    End Function

    ''' <summary>
    ''' Reuses a visible running Word or creates one whose visibility follows myWriter.Visible, and
    ''' brings it to the front when it is visible. Returns False only if creation fails; a failure
    ''' of AppActivate is ignored under Resume Next.
    ''' </summary>
    Private Function Run() As Boolean
        On Error GoTo L1


        wWord = Activate()

        If wWord Is Nothing Then
            wWord = CreateObject("Word.Application", "")
            wWord.Visible = APIOffice.myWriter.Visible
            If wWord.Visible Then
                wWord.Activate()
                On Error Resume Next
                AppActivate(wWord.Application.Caption)
            End If
        End If

        Run = True
L0:
        Exit Function


L1:
        WriteLog("Word.Run", Err.Number, Err.Description)
        Run = False
        Resume L0

    End Function

    ''' <summary>
    ''' Closes the current document without saving. Word is quit only when no documents remain, so
    ''' an attached instance still holding other documents stays open. Both references are cleared,
    ''' which makes the next Office_OpenDocFromPath call Run.
    ''' </summary>
    Private Function Office_CloseWriter() As Boolean Implements _Office.CloseWriter
        On Error GoTo L1

        If Not wDoc Is Nothing Then
            wDoc.Close(wdDoNotSaveChanges)
        End If
        If Not wWord Is Nothing AndAlso wWord.Documents.Count = 0 Then wWord.Quit(SaveChanges:=wdDoNotSaveChanges)
        wWord = Nothing
        wDoc = Nothing

        Return True

L0:
        Exit Function
L1:
        WriteLog("Word.Office_CloseWriter", Err.Number, Err.Description)
        Office_CloseWriter = False
        Resume L0
    End Function

    ''' <summary>
    ''' Produces a PDF of wDoc in tempPath and returns "path,folder,name,pdf", plus base64 data when
    ''' asked. Without a printer, Word exports the PDF itself and openPdf is its open-after-export
    ''' flag. With a printer, that printer becomes Word's active printer, the document is printed,
    ''' and the method polls for the file.
    ''' </summary>
    Private Function Office_ExportDocToPdf(ByVal base64 As Boolean, ByVal openPdf As Boolean, Optional ByVal printer As String = "") As String Implements _Office.ExportDocToPdf

        Dim previousPrinter As String = Nothing
        Dim pdfName As String
        Dim path As String
        Dim i As Integer
        Dim position As Integer
        Dim returnValue As String
        Dim listValues() As String

        On Error GoTo L2

        pdfName = wDoc.Name

        If Not Vide(pdfName) Then
            ' The name is cut at its first dot, so "Lettre.v2.docx" becomes "Lettre" and the file
            ' is tempPath & "Lettre.pdf".
            position = InStr(pdfName, ".")
            If position > 0 Then
                pdfName = Left(pdfName, position - 1)
            End If
        Else
            ' Rnd returns values from 0 up to but not including 1, so the expression lies between
            ' 1 and just under 1000001, and CType rounds it to an Integer; the same random-name
            ' pattern is used wherever a temporary file is named in this class.
            pdfName = CType(1000000 * Rnd() + 1, Integer).ToString
        End If


        path = tempPath & pdfName & ".pdf"
        ' An existing file with the same name is deleted first, so the later Dir check cannot find
        ' an old PDF.
        DeleteFiles(path)

        If Vide(printer) Then

            wDoc.ExportAsFixedFormat(tempPath & pdfName & ".pdf", wdExportFormatPDF, openPdf)

        Else
            previousPrinter = wWord.ActivePrinter
            wWord.ActivePrinter = printer

            ' If PrintDoc fails, the code jumps to L2, which puts back the previous printer and
            ' returns "false".
            If Not APIOffice.myWriter.PrintDoc() Then GoTo L2
            If base64 Or openPdf Then
                'Boucle pour vérifier que le pdf a été crée.
                For i = 1 To 45
                    'Si le PDF est crée on sort de la boucle sinon on attent 1s.
                    If Not Vide(Dir(tempPath & pdfName & ".pdf")) Then Exit For
                    ' Waits up to 45 rounds of about one second. Each round arms mainApp.TPause
                    ' and pumps messages with DoEvents until the timer turns Enabled off again,
                    ' leaving the loop early as soon as Dir sees the PDF.
                    mainApp.TPause.Interval = 1000
                    mainApp.TPause.Enabled = True
                    While mainApp.TPause.Enabled
                        Application.DoEvents()
                    End While
                Next i
            End If
        End If

        ' With tempPath "C:\T\" and name "Lettre", the result is
        ' "C:\T\Lettre.pdf,C:\T\,Lettre.pdf,pdf". In base64 mode the first comma-separated field
        ' of GetBase64File's result is appended.
        If base64 Then
            returnValue = GetBase64File(tempPath & pdfName & ".pdf")
            listValues = Split(returnValue, ",")
            returnValue = tempPath & pdfName & ".pdf," & tempPath & "," & pdfName & ".pdf,pdf," & listValues(0)
        Else
            returnValue = tempPath & pdfName & ".pdf," & tempPath & "," & pdfName & ".pdf,pdf"
        End If
        ' Only the printer path changed ActivePrinter, so only it puts the old value back. It also
        ' opens the PDF through OpenFileFromPath, because ExportAsFixedFormat already opened it on
        ' the other path.
        If Not Vide(printer) Then
            If Not Vide(previousPrinter) Then
                wWord.ActivePrinter = previousPrinter
            End If
            If openPdf Then
                APIOffice.OpenFileFromPath(tempPath & pdfName & ".pdf")
            End If
        End If

        Return returnValue

L0:
        Exit Function
' On any error, the printer is restored if it had been switched, and the method returns "false".
L2:
        WriteLog("Word.Office_ExportDocToPdf", Err.Number, Err.Description)
        If Not Vide(printer) And Not Vide(previousPrinter) Then wWord.ActivePrinter = previousPrinter
        Office_ExportDocToPdf = "false"
        Resume L0

    End Function

    ''' <summary>
    ''' Saves a copy of the active document under a random name in tempPath and returns that file as
    ''' base64, or "false" on error. The extension is kept from the first dot of the name, so
    ''' "a.docx" gives ".docx"; a name without an extension gives ".dot". wDoc is rebound to the
    ''' active document first.
    ''' </summary>
    Private Function Office_GetBase64() As String Implements _Office.GetBase64

        On Error GoTo L1

        wDoc = wWord.ActiveDocument

        Dim nameSource As String = wDoc.Name
        Dim extension As String = ""
        Dim pos As Integer
        Dim nameDest As String

        If Not Vide(nameSource) Then
            pos = InStr(nameSource, ".")
            If pos > 0 Then
                extension = Mid(nameSource, pos)
            End If
        End If

        If Vide(extension) Then
            nameDest = tempPath & CType(1000000 * Rnd() + 1, Integer).ToString & ".dot"
        Else
            nameDest = tempPath & CType(1000000 * Rnd() + 1, Integer).ToString & extension
        End If

        If Not Vide(nameSource) Then
            Office_SaveDoc(nameDest, False, nameSource)
        Else
            Office_SaveDoc(nameDest, False, "")
        End If

        Return GetBase64File(nameDest)

L0:
        Exit Function
L1:
        WriteLog("Word.Office_GetBase64", Err.Number, Err.Description)
        Office_GetBase64 = "false"
        Resume L0

    End Function

    ''' <summary>
    ''' Returns the bookmark names of the active document joined by commas, in collection order, or
    ''' "" when it has none. When a path is given, that file is opened first and closed after, and
    ''' "false" comes back if it cannot be opened.
    ''' </summary>
    Private Function Office_GetBookmarks(Optional ByVal path As String = "") As String Implements _Office.GetBookmarks

        On Error GoTo L1

        Dim bookmarkObj As Object
        Dim bookmarks As String = ""

        If Not Vide(path) Then
            If Office_OpenDocFromPath(path) = "false" Then
                Office_GetBookmarks = "false"
                Exit Function

            End If
        End If

        For Each bookmarkObj In wWord.ActiveDocument.Bookmarks
            If Not Vide(bookmarks) Then bookmarks = bookmarks & ","
            bookmarks = bookmarks + bookmarkObj.name
        Next bookmarkObj

        Office_GetBookmarks = bookmarks
        If Not Vide(path) Then
            'On ferme le document et non pas lwWord.
            Office_CloseDoc("")
        End If

L0:
        Exit Function
L1:
        WriteLog("Word.Office_GetBookmarks", Err.Number, Err.Description)
        Office_GetBookmarks = "false"
        Resume L0

    End Function

    ''' <summary>
    ''' Collects the distinct MERGEFIELD names of the document: from every story, and from the text
    ''' of auto shapes and text boxes. They come back as "A,B,C", "" when there are none, or "false"
    ''' on error. The Saved flag is read first and written back at the end, because updating fields
    ''' can mark the document as changed.
    ''' </summary>
    Private Function Office_GetMergeFields(Optional ByVal path As String = "") As String Implements _Office.GetMergeFields

        Dim shapeAct As Object
        Dim wdField As Object
        Dim Document As Object
        Dim result As String = Nothing
        ' The list starts and ends with a comma, so testing for "," & name & "," only matches
        ' whole names. ",Nom,Prenom," contains ",Nom," but does not match "No".
        Dim strListFields As String = ","
        Dim docOpened As Boolean
        Dim returnSaved As Boolean
        Dim listFields() As String

        On Error GoTo L1

        If Not Vide(path) Then
            docOpened = Office_OpenDocFromPath(path) <> "false"
        Else
            docOpened = True
        End If

        If docOpened Then
            returnSaved = wWord.ActiveDocument.Saved

            'PARTIE CORPS
            For Each Document In wWord.ActiveDocument.StoryRanges
                Document.fields.Update()
                For Each wdField In Document.Fields
                    If wdField.Type = wdFieldMergeField Then
                        'Champs presents visibles
                        result = Nothing
                        ' The name comes from the field code. " MERGEFIELD Nom \* MERGEFORMAT "
                        ' loses the keyword and is trimmed, then is split at "\", leaving "Nom". A
                        ' code with no switch keeps its whole trimmed text.
                        If Not Vide(wdField.Code.Text) Then
                            result = wdField.Code.Text()
                            'Enleve les suffixes \b \* MERGEFORMAT \f ...
                            result = Trim(Replace(result, "MERGEFIELD", ""))
                            listFields = Split(result, "\")
                            If UBound(listFields) > 0 Then result = Trim(listFields(0))
                        End If
                        'Champs non retournés (en general ceux récupéré depuis to des pdf scannés)
                        If Vide(result) And Not Vide(wdField.Result.Text) Then
                            result = Mid(wdField.Result.Text, 2, Len(wdField.Result.Text) - 2)
                        End If
                        If Not Vide(result) Then
                            If InStr(strListFields, "," & result & ",") = 0 Then
                                strListFields = strListFields & result & ","
                            End If
                        End If
                    End If
                Next wdField
            Next Document

            ' Shapes keep their own text ranges outside StoryRanges, so they are scanned on their
            ' own. Only the displayed result is read, and it must be longer than two characters
            ' before its outer characters are removed.
            For Each shapeAct In wWord.ActiveDocument.Shapes
                If shapeAct.Type = msoAutoShape Or shapeAct.Type = msoTextBox Then
                    If shapeAct.TextFrame.HasText Then
                        Document = shapeAct.TextFrame.ContainingRange
                        For Each wdField In Document.Fields
                            If wdField.Type = wdFieldMergeField Then
                                If Len(wdField.Result.Text) > 2 Then
                                    result = Mid(wdField.Result.Text, 2, Len(wdField.Result.Text) - 2)
                                    If InStr(strListFields, "," & result & ",") = 0 Then
                                        strListFields = strListFields & result & ","
                                    End If
                                End If
                            End If
                        Next wdField
                    End If
                End If
            Next shapeAct
            wWord.ActiveDocument.Saved = returnSaved
        End If

        If strListFields = "," Then
            Office_GetMergeFields = ""
        Else
            ' Removes the leading and trailing commas: ",A,B," becomes "A,B".
            Office_GetMergeFields = Mid(strListFields, 2, Len(strListFields) - 2)
        End If
        ' The document is closed only when this call opened it from a path, so a document the
        ' caller already had open stays open.
        If Not Vide(path) And docOpened Then
            docOpened = Office_CloseDoc("")
        End If

        Exit Function
        Resume Next
L1:
        ' Returns "false" after logging; Resume L3 clears the error and ends the function.
        WriteLog("Word.Office_GetMergeFields", Err.Number, Err.Description)
        Office_GetMergeFields = "false"
        Resume L3
L3:

    End Function

    Private Function Office_InsertCSV(ByVal csv As String, ByVal types As String) As String Implements _Office.InsertCSV
        ' CSV insertion is not supported for Word: the call is logged with code -1 and answers
        ' "false".
        WriteLog("Word.Office_InsertCSV", -1, "Non implémentée.")
        Return "false"
    End Function

    ''' <summary>
    ''' Inserts the whole file at the selection: no bookmark range, no conversion prompt, not linked
    ''' and not as an attachment. pos is not used. A CRLF is typed after it when carriageReturn is
    ''' set.
    ''' </summary>
    Private Sub Office_InsertFile(ByRef path As String, Optional ByRef pos As Object = Nothing, Optional ByRef carriageReturn As Boolean = False) Implements _Office.InsertFile

        On Error GoTo L1

        wWord.Selection.InsertFile(path, "", False, False, False)
        If carriageReturn Then
            wWord.Selection.TypeText(vbCrLf)
        End If

L0:
        Exit Sub
L1:
        WriteLog("Word.Office_InsertFile", Err.Number, Err.Description)
        Resume L0

    End Sub


    ''' <summary>
    ''' Writes the base64 image to a temporary file, adds it inline at the selection with LinkToFile
    ''' False and SaveWithDocument True, then deletes the file. Empty data or an empty extension
    ''' types a single space instead, so the insertion point still receives content.
    ''' </summary>
    Private Sub Office_InsertImageBase64(ByVal base64 As String, ByVal extension As String, Optional ByRef pos As Object = Nothing, Optional ByVal carriageReturn As Boolean = False) Implements _Office.InsertImageBase64

        On Error GoTo L1

        Dim cheminImage As String
        Dim position As Integer

        If Vide(base64) Or Vide(extension) Then
            Office_InsertText(" ", Nothing)
            Exit Sub
        End If
        ' Drops a trailing tab plus the extension when present: "DATA" & vbTab & "png" with
        ' extension "png" leaves "DATA".
        position = base64.LastIndexOf(vbTab & extension)
        If position > -1 Then
            base64 = base64.Substring(0, position)
        End If

        ' A dot is added when missing, so "png" and ".png" both name the file "<random>.png".
        If Left(extension, 1) <> "." Then
            extension = "." & extension
        End If
        cheminImage = Base64ToFile(tempPath & CType(1000000 * Rnd() + 1, Integer).ToString & extension, base64, "")
        If Not Vide(cheminImage) And cheminImage <> "false" Then
            wWord.Selection.InlineShapes.AddPicture(cheminImage, False, True)
            If carriageReturn Then
                wWord.Selection.TypeText(vbCrLf)
            End If
            DeleteFiles(cheminImage)
        End If

L0:
        Exit Sub
L1:
        WriteLog("OpenOffice.Office_InsertImageBase64", Err.Number, Err.Description)
        Resume L0
    End Sub

    ''' <summary>
    ''' Collapsing to the start means the field goes in at the cursor and does not replace selected
    ''' text. The field is a MERGEFIELD whose text is name, added with PreserveFormatting False.
    ''' </summary>
    Private Function Office_InsertMergeField(ByVal name As String) As Boolean Implements _Office.InsertMergeField

        On Error GoTo L1

        wWord.Selection.Collapse(wdCollapseStart)
        wWord.Selection.Fields.Add(wWord.Selection.Range, wdFieldMergeField, name, False)
        Return True

L0:
        Exit Function
L1:
        WriteLog("Word.Office_InsertMergeField", Err.Number, Err.Description)
        Office_InsertMergeField = False
        Resume L0

    End Function

    ''' <summary>
    ''' Types the name, or the columns text when given, then selects the typed span from the
    ''' recorded start and bookmarks it under name. With the cursor at 100 and name "CLIENT", the
    ''' bookmark covers 100 to 106. In table mode the span is also turned into a table. A final
    ''' one-character move takes the cursor off the selected span.
    ''' </summary>
    Private Function Office_InsertBookmark(ByVal name As String, Optional ByVal columns As String = "") As Boolean Implements _Office.InsertBookmark

        On Error GoTo L1

        Dim maPosition As Object
        maPosition = wWord.Selection.Start
        If Vide(columns) Then
            Office_InsertText(name)
            wWord.Selection.SetRange(maPosition, maPosition + Len(name))
            wWord.ActiveDocument.Bookmarks.Add(name, wWord.Selection.Range())
        Else
            Office_InsertText(columns)
            wWord.Selection.SetRange(maPosition, maPosition + Len(columns))
            wWord.ActiveDocument.Bookmarks.Add(name, wWord.Selection.Range())
            ConvertSelectionToTable()
        End If
        wWord.Selection.MoveRight(wdCharacter, 1)

        Return True

L0:
        Exit Function
L1:
        WriteLog("Word.Office_InsertBookmark", Err.Number, Err.Description)
        Office_InsertBookmark = False
        Resume L0

    End Function

    ''' <summary>
    ''' Types the text at the selection, adding CRLF when carriageReturn is set. pos is not used.
    ''' Returns False after logging an error.
    ''' </summary>
    Private Function Office_InsertText(ByVal Texte As String, Optional ByRef pos As Object = Nothing, Optional ByVal carriageReturn As Boolean = False) As Boolean Implements _Office.InsertText

        On Error GoTo L1

        wWord.Selection.TypeText(Texte + IIf(carriageReturn, vbCrLf, ""))
        Return True

L0:
        Exit Function
L1:
        WriteLog("Word.Office_InsertText", Err.Number, Err.Description)
        Office_InsertText = False
        Resume L0

    End Function

    ''' <summary>
    ''' Writes the HTML to a temporary file through TextToFile and inserts that file, so Word
    ''' converts the markup. The file is deleted afterwards, and an empty file name means nothing is
    ''' inserted.
    ''' </summary>
    Private Sub Office_InsertTextHTML(ByRef Text As String, Optional ByRef pos As Object = Nothing, Optional ByRef carriageReturn As Boolean = False) Implements _Office.InsertTextHTML

        On Error GoTo L1

        Dim namefile As String = TextToFile(Text, APIOffice.FileTypeEnum.AP_HTML)

        If Vide(namefile) Then Exit Sub
        Office_InsertFile(namefile, pos, carriageReturn)
        DeleteFiles(namefile)

L0:
        Exit Sub
L1:
        WriteLog("Word.Office_InsertTextHTML", Err.Number, Err.Description)
        Resume L0

    End Sub

    Private Sub Office_InsertTextRTF(ByRef Text As String, Optional ByRef oPos As Object = Nothing, Optional ByRef carriageReturn As Boolean = False) Implements _Office.InsertTextRTF

        On Error GoTo L1

        ' Same steps as the HTML variant, with the text stored as an RTF file before insertion.
        Dim namefile As String = TextToFile(Text, APIOffice.FileTypeEnum.AP_RTF)

        If Vide(namefile) Then Exit Sub
        Office_InsertFile(namefile, oPos, carriageReturn)
        DeleteFiles(namefile)

L0:
        Exit Sub
L1:
        WriteLog("Word.Office_InsertTextRTF", Err.Number, Err.Description)
        Resume L0

    End Sub

    ''' <summary>
    ''' Input is "extension_base64". "rtf_DATA" writes "DATA" to "&lt;random&gt;.rtf" in tempPath,
    ''' which is then inserted at the selection and deleted. A CRLF follows when carriageReturn is
    ''' set.
    ''' </summary>
    Private Sub Office_InsertTextRTFBase64(ByRef base64 As String, Optional ByRef pos As Object = Nothing, Optional ByRef carriageReturn As Boolean = False) Implements _Office.InsertTextRTFBase64

        On Error GoTo L1

        Dim namefile As String = Nothing
        Dim pos2 As Integer

        pos2 = InStr(base64, "_")
        If pos2 > -1 Then
            namefile = Base64ToFile(tempPath & CType(1000000 * Rnd() + 1, Integer).ToString & "." & Left(base64, pos2 - 1), Mid(base64, pos2 + 1), "")
        End If

        If Not Vide(namefile) And namefile <> "false" Then
            wWord.Selection.InsertFile(namefile, "", False, False, False)
            If carriageReturn Then
                wWord.Selection.TypeText(vbCrLf)
            End If
            DeleteFiles(namefile)
        End If

L0:
        Exit Sub
L1:
        WriteLog("Word.Office_InsertTextRTFBase64", Err.Number, Err.Description)
        Resume L0

    End Sub

    ''' <summary>
    ''' Answers "oui" when the active document has no unsaved changes and "non" otherwise. An error
    ''' also answers "oui".
    ''' </summary>
    Private Function Office_IsDocSaved() As String Implements _Office.IsDocSaved

        On Error GoTo L1

        If wWord.ActiveDocument.Saved Then
            Office_IsDocSaved = "oui"
        Else
            Office_IsDocSaved = "non"
        End If

L0:
        Exit Function
L1:
        WriteLog("Word.Office_IsDocSaved", Err.Number, Err.Description)
        Office_IsDocSaved = "oui"
        Resume L0

    End Function

    ''' <summary>
    ''' Writes a merge data source of two records: a header of field names ending in SEP_ENREG, then
    ''' one row of values, each wrapped in SEP_TEXTE and separated by SEP_CHAMP. Print adds no line
    ''' break, so SEP_ENREG alone divides the two records. If GetMergeFields returns "false", the
    ''' method jumps to L2 and returns False.
    ''' </summary>
    Private Function CreateDataSource(ByVal dataSourceFile As String) As Boolean
        On Error GoTo L2

        Dim listChamps() As String
        Dim handleFile As Int32
        Dim recordLine As String
        Dim recordLine2 As String
        Dim j As Int32
        listChamps = Split(APIOffice.myWriter.GetMergeFields(), ",")
        If Not TVide(listChamps) AndAlso listChamps(0) = "false" Then GoTo L2
        handleFile = FreeFile()
        FileOpen(handleFile, dataSourceFile, OpenMode.Output)
        'On commence la source de données par 2 champs bidons pour eviter une erreur de word lors de la fusion
        recordLine = "ChampBidon1" & SEP_CHAMP & "ChampBidon2"
        recordLine2 = SEP_TEXTE & "bidon1" & SEP_TEXTE & SEP_CHAMP & SEP_TEXTE & "bidon2" & SEP_TEXTE

        If Not TVide(APIOffice.globalFields) Then

            'On met les champs de globalFields
            For j = 0 To UBound(APIOffice.globalFields)
                If Not Vide(recordLine) Then recordLine = recordLine & SEP_CHAMP
                recordLine = recordLine & APIOffice.globalFields(j).id
                If Not Vide(recordLine2) Then recordLine2 = recordLine2 & SEP_CHAMP
                ' DoubleSepTexte doubles any SEP_TEXTE inside the value, so the value cannot close
                ' its own quoting early.
                recordLine2 = recordLine2 & SEP_TEXTE & DoubleSepTexte(APIOffice.globalFields(j).valeur) & SEP_TEXTE
            Next j
            'S'il existe des champs non présents dans globalFields, on les rajoute (ils auront des valeurs vides comme ca)
            For j = 0 To UBound(listChamps)
                ' Wrapping both the header and the name in SEP_CHAMP makes the test match whole
                ' names only. A merge field already supplied by globalFields is not added twice.
                If Not Vide(listChamps(j)) And InStr(SEP_CHAMP & recordLine & SEP_CHAMP, SEP_CHAMP & listChamps(j) & SEP_CHAMP) = 0 Then
                    If Not Vide(recordLine) Then recordLine = recordLine & SEP_CHAMP
                    recordLine = recordLine & listChamps(j)

                    If Not Vide(recordLine2) Then recordLine2 = recordLine2 & SEP_CHAMP
                    recordLine2 = recordLine2 & SEP_TEXTE & SEP_TEXTE
                End If
            Next j

            Print(handleFile, StrConv(recordLine & SEP_ENREG, VbStrConv.None))
            Print(handleFile, StrConv(recordLine2, VbStrConv.None))
        Else

            ' With no globalFields, every merge field name joins the header. The row gets one
            ' SEP_CHAMP per name, which gives each of those columns an empty value after the two
            ' placeholder values.
            If Not Vide(Join(listChamps, SEP_CHAMP)) Then recordLine = recordLine & SEP_CHAMP
            recordLine = recordLine & Join(listChamps, SEP_CHAMP) & SEP_ENREG

            Print(handleFile, StrConv(recordLine, VbStrConv.None))
            For j = 0 To UBound(listChamps) : recordLine2 = recordLine2 & SEP_CHAMP : Next j
            Print(handleFile, StrConv(recordLine2, VbStrConv.None))
        End If

        FileClose(handleFile)

        Return True

L0:
        Exit Function
L2:
        WriteLog("Word.CreateDataSource", Err.Number, Err.Description)
        CreateDataSource = False
        Resume L0

    End Function

    ''' <summary>
    ''' Normal window state comes first so that Move and Resize take effect. Left and top are pixel
    ''' offsets turned into points. The size runs to the right and bottom edges of the primary
    ''' screen: on a 1920-pixel-wide screen with left 100, the width is 1820 pixels, converted to
    ''' points.
    ''' </summary>
    Private Function Office_MoveTo(Optional ByVal left As Short = 0, Optional ByVal top As Short = 0) As Boolean Implements _Office.MoveTo

        On Error GoTo L1

        wWord.WindowState = wdWindowStateNormal
        wWord.Move(wWord.PixelsToPoints(left), wWord.PixelsToPoints(top))
        wWord.Resize(wWord.PixelsToPoints(PixelsToTwipsX(Screen.PrimaryScreen.Bounds.Width) / TwipsPerPixelX - left) _
          , wWord.PixelsToPoints(PixelsToTwipsY(Screen.PrimaryScreen.Bounds.Height) / TwipsPerPixelY - top))
        Return True

L0:
        Exit Function
L1:
        WriteLog("Word.Office_MoveTo", Err.Number, Err.Description)
        Office_MoveTo = False
        Resume L0

    End Function

    Private Function Office_OpenCSVFromBase64(ByVal data As String, ByVal types As String) As String Implements _Office.OpenCSVFromBase64
        WriteLog("Word.Office_OpenCSVFromBase64", -1, "Non implémentée.")
        Return "false"
    End Function

    ''' <summary>
    ''' True only when the active document has both the RAPPORT_DEBUT_RUPTURE and
    ''' RAPPORT_FIN_RUPTURE bookmarks; either one alone, or neither, gives False.
    ''' </summary>
    Public Function ReportWithBreak() As Boolean Implements _Office.ReportWithBreak
        Dim bookmarkName As Object
        Dim debutPresent As Boolean
        Dim finPresent As Boolean
        For Each bookmarkName In wWord.ActiveDocument.Bookmarks
            If bookmarkName.name = "RAPPORT_DEBUT_RUPTURE" Then
                debutPresent = True
            ElseIf bookmarkName.name = "RAPPORT_FIN_RUPTURE" Then
                finPresent = True
            End If
        Next bookmarkName
        If debutPresent And finPresent Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Builds a report from the template in wDoc. SliceReport first saves its header, optional
    ''' break segment, body and footer as temporary templates. The document is then emptied and
    ''' rebuilt by inserting one segment at a time and merging it with the next entry of
    ''' globalRecords. Each merge uses the globalFields and globalBookmarks copied just before it.
    ''' Returns "true", the saved file's "path,folder,name,doc", or "false".
    ''' </summary>
    Public Function EditReport(ByVal breakBookmarks As Boolean, ByVal waitTime As Short, Optional ByVal saveReport As Boolean = False) As String Implements _Office.EditReport

        On Error GoTo L2

        Dim nameReport As String = Nothing
        Dim i As Integer
        Dim j As Integer
        Dim path As String
        Dim recordId As Int32 = 0

        path = wDoc.Name
        wWord.ScreenUpdating = False
        ' Screen updating is off and the window minimized while the report is rebuilt. The
        ' minimized state is set again after every merge, and both are restored at the end or in
        ' L2.
        wWord.WindowState = wdWindowStateMinimize

        SliceReport(breakBookmarks, waitTime)
        'Suppression du document d'origine
        wWord.Selection.WholeStory()
        wWord.Selection.Delete(wdCharacter, 1)

        '2) Insertion de l'entete
        Office_InsertFile(tempPath & pHeaderPath, Nothing, False)
        Wait(waitTime)

        ' Record 0 feeds the header. recordId then walks through globalRecords in the order the
        ' segments are inserted.
        globalFields = CType(CopyArray(globalRecords(recordId).champsFusion), ChampFusion())
        globalBookmarks = CType(CopyArray(globalRecords(recordId).signets), Signet())
        recordId = recordId + 1
        If Office_Mailmerge(True, False) = "false" Then
            GoTo L2
        End If

        wWord.WindowState = wdWindowStateMinimize
        wWord.Selection.EndKey(wdStory)
        ' After each merge the character just before the end of the story is deleted, so the next
        ' segment follows straight on.
        wWord.Selection.MoveLeft(wdCharacter, 1)
        wWord.Selection.Delete(wdCharacter, 1)

        '3) Insertion du contenu
        For i = 1 To UBound(recordsByBreak) - 1
            For j = 0 To recordsByBreak(i) - 1
                'premiere boucle ou j=0 et premier enregistrement donc insertion du debut de rupture
                If j = 0 And breakBookmarks Then
                    Office_InsertFile(tempPath & pBreakPath, Nothing, False)
                    Wait(waitTime)
                    wWord.Selection.TypeParagraph()
                Else
                    Office_InsertFile(tempPath & pReportPath, Nothing, False)
                    Wait(waitTime)
                    'en fin de boucle sur le nb enreg, ajouter une ligne car sauf la derniere rupture
                    If j = recordsByBreak(i) - 1 Then
                        wWord.Selection.TypeParagraph()
                    End If
                End If

                globalFields = CType(CopyArray(globalRecords(recordId).champsFusion), ChampFusion())
                globalBookmarks = CType(CopyArray(globalRecords(recordId).signets), Signet())
                recordId = recordId + 1
                If Office_Mailmerge(True, False) = "false" Then GoTo L2

                wWord.WindowState = wdWindowStateMinimize
                'Ne pas supprimer le saut de page qui est ajouté automatiquement dans "ReportDebutRuptureFrance.odt"
                wWord.Selection.EndKey(wdStory)
                wWord.Selection.MoveLeft(wdCharacter, 1)
                wWord.Selection.Delete(wdCharacter, 1)

            Next j
        Next i

        'insertion du pied de page global
        Office_InsertFile(tempPath & pFooterPath, Nothing, False)
        Wait(waitTime)
        ' The footer is merged with the record at the current recordId without moving past it, so
        ' that record must be the last one.
        globalFields = CType(CopyArray(globalRecords(recordId).champsFusion), ChampFusion())
        globalBookmarks = CType(CopyArray(globalRecords(recordId).signets), Signet())

        If Office_Mailmerge(True, False) = "false" Then
            GoTo L2
        End If
        wWord.WindowState = wdWindowStateMinimize
        wWord.Selection.EndKey(wdStory)
        wWord.Selection.MoveLeft(wdCharacter, 1)
        wWord.Selection.Delete(wdCharacter, 1)

        'Déplacer le curseur à l'entete
        wWord.Selection.HomeKey(wdStory)

        ' The counts must match: 1 for the header, plus the sum of the group sizes, must equal
        ' UBound(globalRecords). For example, header 1 plus groups of 2 and 3 gives 6, so
        ' globalRecords needs indices 0 to 6. Any other total ends in "false".
        If recordId <> UBound(globalRecords) Then GoTo L2

        wWord.ScreenUpdating = True
        wWord.WindowState = wdWindowStateMaximize

        'Sauvegarde du rapport
        DeleteFiles(tempPath & nameReport)
        ' The temporary segment templates are removed; the break template exists only when
        ' breakBookmarks was set.
        DeleteFiles(tempPath & pHeaderPath)
        If breakBookmarks Then DeleteFiles(tempPath & pBreakPath)
        DeleteFiles(tempPath & pReportPath)
        DeleteFiles(tempPath & pFooterPath)

        ' When no file is wanted, Saved is set so that closing does not prompt. Otherwise the
        ' report is saved in tempPath under wDoc's name, or under a random ".doc" name when it has
        ' none.
        If Not saveReport Then
            wWord.ActiveDocument.Saved = True
            Return "true"
        Else
            If Not Vide(path) Then
                nameReport = path
            Else
                nameReport = CType(1000000 * Rnd() + 1, Integer).ToString & ".doc"
            End If
            If Not Office_SaveDoc(tempPath & nameReport, True, "") Then GoTo L2
            Return tempPath & nameReport & "," & tempPath & "," & nameReport & ",doc"
        End If

L0:
        Exit Function

L2:
        ' Turns screen updating back on before logging, so a failed build does not leave Word
        ' without redraw.
        wWord.ScreenUpdating = True
        WriteLog("OpenOffice.Office_EditReport", Err.Number, Err.Description)
        EditReport = "false"
        Resume L0

    End Function

    ''' <summary>
    ''' Cuts the template into up to four files by deleting around bookmarks, saving what is left,
    ''' and undoing the deletions to get the full template back for the next cut. The header is
    ''' everything before the start bookmark. The break segment lies between RAPPORT_DEBUT_RUPTURE
    ''' and RAPPORT_FIN_RUPTURE, the body between RAPPORT_DEBUT_RAPPORT and RAPPORT_FIN_RAPPORT, and
    ''' the footer after RAPPORT_FIN_RAPPORT. The segments are cut in that order.
    ''' </summary>
    Private Sub SliceReport(ByVal breakBookmarks As Boolean, ByVal waitTime As Short)

        Dim bookmarkStart As String

        ' With break bookmarks, the header ends at the break start; otherwise it ends at the
        ' report start.
        If breakBookmarks Then
            bookmarkStart = "RAPPORT_DEBUT_RUPTURE"
        Else
            bookmarkStart = "RAPPORT_DEBUT_RAPPORT"
        End If

        '1) Decouper le modele
        'Placer le curseur à la fin de l'entete pour la copier
        Office_GoToBookmark(bookmarkStart, Nothing)
        ' Deletes the character at the bookmark, extends the selection to the end of the story and
        ' deletes it, leaving only the header for the save.
        wWord.Selection.Delete(wdCharacter, 1)
        wWord.Selection.EndKey(wdStory, wdExtend)
        wWord.Selection.Delete(wdCharacter, 1)
        'copie entete
        pHeaderPath = CType(1000000 * Rnd() + 1, Integer).ToString & ".dot"
        If Office_SaveDoc(tempPath & pHeaderPath, False, "") Then
            'Le 1er Undo correspond au changement quelconque et le 2eme a la sauvegarde du doc
            wDoc.Undo()
            wDoc.Undo()
            wWord.ActiveDocument.Bookmarks.Add(bookmarkStart, wWord.Selection.Range())

            'Rajout du Signet RAPPORT_DEBUT_RUPTURE avant le saut de page
            If breakBookmarks Then
                'Supprimer celui reporté quand on a fait le undo à la sauvegarde
                Office_GoToBookmark("RAPPORT_DEBUT_RUPTURE", Nothing)
                wWord.Selection.Delete(wdCharacter, 1)
                wWord.Selection.HomeKey(wdStory, wdExtend)
                wWord.Selection.Delete(wdCharacter, 1)
                'Supprimer la partie fin de rupture
                Office_GoToBookmark("RAPPORT_FIN_RUPTURE", Nothing)
                wWord.Selection.Delete(wdCharacter, 1)
                wWord.Selection.EndKey(wdStory, wdExtend)
                wWord.Selection.Delete(wdCharacter, 1)
                pBreakPath = CType(1000000 * Rnd() + 1, Integer).ToString & ".dot"
                If Office_SaveDoc(tempPath & pBreakPath, False, "") Then
                    'Le 1er Undo correspond au changement quelconque et le 2eme a la sauvegarde du doc
                    wDoc.Undo()
                    wDoc.Undo()
                    wDoc.Undo()
                    wDoc.Undo()
                    ' Both break bookmarks are rebuilt by searching for their own names as literal
                    ' text, with Wrap set to continue, and bookmarking what Find selects. The
                    ' template must therefore show each bookmark's name at its place. When Find
                    ' matches nothing, the bookmark lands on the current selection.
                    wWord.Selection.Find.ClearFormatting()
                    With wWord.Selection.Find
                        .Text = "RAPPORT_DEBUT_RUPTURE"
                        .Wrap = wdFindContinue
                    End With
                    wWord.Selection.Find.Execute()
                    wWord.ActiveDocument.Bookmarks.Add("RAPPORT_DEBUT_RUPTURE", wWord.Selection.Range())

                    wWord.Selection.Find.ClearFormatting()
                    With wWord.Selection.Find
                        .Text = "RAPPORT_FIN_RUPTURE"
                        .Wrap = wdFindContinue
                    End With
                    wWord.Selection.Find.Execute()
                    wWord.ActiveDocument.Bookmarks.Add("RAPPORT_FIN_RUPTURE", wWord.Selection.Range())
                Else
                    GoTo L0
                End If
            End If

            'Deplacer le Signet RAPPORT_DEBUT_RAPPORT avant la fin du corps
            'Supprimer celui reporté quand on a fait le undo à la sauvegarde
            Office_GoToBookmark("RAPPORT_DEBUT_RAPPORT", Nothing)
            wWord.Selection.Delete(wdCharacter, 1)
            wWord.Selection.HomeKey(wdStory, wdExtend)
            wWord.Selection.Delete(wdCharacter, 1)
            'Supprimer la partie pied global
            Office_GoToBookmark("RAPPORT_FIN_RAPPORT", Nothing)
            wWord.Selection.Delete(wdCharacter, 1)
            wWord.Selection.EndKey(wdStory, wdExtend)
            wWord.Selection.Delete(wdCharacter, 1)
            pReportPath = CType(1000000 * Rnd() + 1, Integer).ToString & ".dot"
            If Office_SaveDoc(tempPath & pReportPath, False, "") Then
                'Le 1er Undo correspond au changement quelconque et le 2eme a la sauvegarde du doc
                wDoc.Undo()
                wDoc.Undo()
                wDoc.Undo()
                wDoc.Undo()
                wWord.Selection.Find.ClearFormatting()
                With wWord.Selection.Find
                    .Text = "RAPPORT_DEBUT_RAPPORT"
                    .Wrap = wdFindContinue
                End With
                wWord.Selection.Find.Execute()
                wWord.ActiveDocument.Bookmarks.Add("RAPPORT_DEBUT_RAPPORT", wWord.Selection.Range())

                wWord.Selection.Find.ClearFormatting()
                With wWord.Selection.Find
                    .Text = "RAPPORT_FIN_RAPPORT"
                    .Wrap = wdFindContinue
                End With
                wWord.Selection.Find.Execute()
                wWord.ActiveDocument.Bookmarks.Add("RAPPORT_FIN_RAPPORT", wWord.Selection.Range())
            Else
                GoTo L0
            End If

            'copie pied de rapport
            Office_GoToBookmark("RAPPORT_FIN_RAPPORT", Nothing)
            wWord.Selection.Delete(wdCharacter, 1)
            wWord.Selection.HomeKey(wdStory, wdExtend)
            wWord.Selection.Delete(wdCharacter, 1)
            pFooterPath = CType(1000000 * Rnd() + 1, Integer).ToString & ".dot"
            If Office_SaveDoc(tempPath & pFooterPath, False, "") Then
                wDoc.Undo()
                wDoc.Undo()
                'Le 1er Undo correspond au changement quelconque et le 2eme a la sauvegarde du doc
                wWord.ActiveDocument.Bookmarks.Add("RAPPORT_FIN_RAPPORT", wWord.Selection.Range())
                wWord.Selection.HomeKey(wdStory)
                Exit Sub
            Else
                GoTo L0
            End If
        Else
            GoTo L0
        End If

' Reached only when a save fails or the first bookmark step does not succeed. The method has no On
' Error handler of its own, so runtime errors raised above go to the caller's handler, not here.
L0:
        WriteLog("OpenOffice.SliceReport", Err.Number, Err.Description)
        Resume L2
L2:

    End Sub

    ''' <summary>
    ''' Makes one section per entry of globalRecords. The unmerged document is first saved as a
    ''' temporary template. Record 0 is merged into the document as it stands; each later record
    ''' adds a next-page section break at the end, inserts the template again and merges. Three
    ''' records give three sections. Returns "true", the saved file's "path,folder,name,doc", or
    ''' "false".
    ''' </summary>
    Private Function Office_MultipleMailMerge(ByVal waitTime As Short, Optional ByVal saveLetter As Boolean = False) As String Implements _Office.MultipleMailMerge

        On Error GoTo L2

        Dim document As String
        Dim nameLetter As String = Nothing
        Dim i As Integer
        Dim sectionFile As String

        document = wDoc.Name
        wWord.ScreenUpdating = False
        'On sauvegarde le fichier ainsi on garde l'origine
        sectionFile = CType(1000000 * Rnd() + 1, Integer).ToString & ".dot"
        If Office_SaveDoc(tempPath & sectionFile, False, "") Then
            For i = 0 To UBound(globalRecords)
                '2) Inserer la section
                If i > 0 Then
                    wWord.Selection.EndKey(wdStory)
                    wWord.Selection.InsertBreak(Type:=wdSectionBreakNextPage)
                    Office_InsertFile(tempPath & sectionFile, Nothing, False)
                    Wait(waitTime)
                End If

                ' Office_Mailmerge reads these shared globals, so they must be set from record i
                ' before each merge.
                globalFields = CType(CopyArray(globalRecords(i).champsFusion), ChampFusion())
                globalBookmarks = CType(CopyArray(globalRecords(i).signets), Signet())

                If Office_Mailmerge(True, False) = "false" Then
                    GoTo L2
                End If
            Next i
            DeleteFiles(tempPath & sectionFile)

            If Not saveLetter Then
                wDoc.Saved = True
                Office_MultipleMailMerge = "true"
            Else
                'Si le document est nomme alors on le sauvegarde sous ce meme nom
                If Not Vide(document) Then
                    nameLetter = document
                Else
                    'si pas de nom dans les parameters, on l'appelle par un numero
                    nameLetter = CType(1000000 * Rnd() + 1, Integer).ToString & ".doc"
                End If
                'Sauvegarde du doc
                If Not Office_SaveDoc(tempPath & nameLetter, True, "") Then
                    GoTo L2
                Else
                    Office_MultipleMailMerge = tempPath & nameLetter & "," & tempPath & "," & nameLetter & ",doc"
                End If
            End If
        Else
            GoTo L2
        End If
        wWord.ScreenUpdating = True
        'Ne fait rien mais enleve l'affichage de l'erreur du Mailmerge
        wWord.WindowState = wdWindowStateMinimize
        wWord.WindowState = wdWindowStateNormal

L0:
        Exit Function

L2:
        ' Turns screen updating back on before returning "false", because the failure may have
        ' come after it was switched off.
        wWord.ScreenUpdating = True
        WriteLog("Word.Office_MultipleMailmerge", Err.Number, Err.Description)
        Office_MultipleMailMerge = "false"
        Resume L0

    End Function

    ''' <summary>
    ''' Writes the base64 data to a file and opens it. An empty pathOrType gives a random ".dot" in
    ''' tempPath. A drive path is used as given and opened with a copy made in tempPath. A bare
    ''' ".ext" gives a random name with that extension. Any other name keeps its first part, passed
    ''' through PurgeNomFichier, and its last extension around a random number: "Contrat.final.docx"
    ''' becomes tempPath + purged "Contrat" + number + ".docx".
    ''' </summary>
    Private Function Office_OpenDocFromBase64(ByVal data As String, Optional ByVal pathOrType As String = "") As String Implements _Office.OpenDocFromBase64

        On Error GoTo L2

        Dim path As String = Nothing
        Dim estLocal As Boolean = False

        If Vide(pathOrType) Then
            path = tempPath & CType(1000000 * Rnd() + 1, Integer).ToString & ".dot"
        ElseIf Mid(Left(pathOrType & "000", 3), 2, 2) = ":\" Then
            estLocal = True
            path = pathOrType
        ElseIf Left(pathOrType, 1) = "." Then
            path = tempPath & CType(1000000 * Rnd() + 1, Integer).ToString & pathOrType
        Else
            Dim listElements() As String = Split(pathOrType, ".")
            path = tempPath & PurgeNomFichier(listElements(0)) & CType(1000000 * Rnd() + 1, Integer).ToString & "." & listElements(UBound(listElements))
        End If

        If Base64ToFile(path, data, "") = "false" Then GoTo L2

        Return Office_OpenDocFromPath(path, estLocal)
L0:
        Exit Function
L2:
        WriteLog("Word.Office_OpenDocFromBase64", Err.Number, Err.Description & " ; " & path)
        Office_OpenDocFromBase64 = "false"
        Resume L0

    End Function

    ''' <summary>
    ''' Makes sure Word is running, opens the file, expands INCLUDETEXT fields, and returns
    ''' "path,folder,name,extension". For example "C:\T\a.doc" gives "C:\T\a.doc,C:\T\,a.doc,doc".
    ''' With copie set, the file is saved again in tempPath under the same name, and the result
    ''' describes that copy.
    ''' </summary>
    Private Function Office_OpenDocFromPath(ByVal path As String, Optional ByVal copie As Boolean = False) As String Implements _Office.OpenDocFromPath

        Dim estbase As Boolean = True
        Dim listElements() As String
        Dim name As String
        Dim directory As String
        Dim extension As String

        On Error GoTo L4

        If wWord Is Nothing Then
            estbase = Run()
        Else
            ' Reading Caption checks that the held Word instance still answers. If the call fails,
            ' the local handler runs Run again, and the normal L4 handler is put back afterwards.
            On Error GoTo L0
            Dim nom As String = wWord.Application.Caption
            GoTo L2
L0:
            estbase = Run()
            Resume L2
L2:
            On Error GoTo L4
        End If

        If Not estbase Then Return "false"

        wDoc = wWord.Documents.Open(path)
        ' The include fields are expanded before Saved is set to True, so the document does not
        ' report that content as unsaved changes.
        InsertIncludeText()

        If copie Then
            listElements = Split(path, "\")
            estbase = Office_SaveDoc(tempPath & listElements(UBound(listElements)), True, "")
            path = tempPath & listElements(UBound(listElements))
        Else
            estbase = True
        End If

        wDoc.Activate()

        If estbase Then
            wWord.ActiveDocument.Saved = True
            listElements = Split(path, "\")
            name = listElements(UBound(listElements))
            directory = Replace(path, name, "")
            listElements = Split(name, ".")
            extension = listElements(UBound(listElements))
            Return path & "," & directory & "," & name & "," & extension
        Else
            Return "false"
        End If

L3:
        Exit Function
L4:
        WriteLog("Word.Office_OpenDocFromPath", Err.Number, Err.Description)
        Office_OpenDocFromPath = "false"
        Resume L3

    End Function

    ''' <summary>
    ''' Downloads the URL into tempPath under a random name that keeps its extension, then opens it.
    ''' Returns True only if the download succeeds and the file opens.
    ''' </summary>
    Private Function Office_OpenDocFromUrl(ByVal url As String) As Boolean Implements _Office.OpenDocFromUrl

        On Error GoTo L2

        Dim filepath As String = Nothing
        Dim i As Short
        Dim path As String

        Dim urlPath As String = Split(Split(url, "?")(0), "#")(0)
        For i = Len(urlPath) To 1 Step -1
            If Mid(urlPath, i, 1) = "/" Or Mid(urlPath, i, 1) = "\" Then Exit For
            If Mid(urlPath, i, 1) = "." Then
                filepath = Mid(urlPath, i)
                Exit For
            End If
        Next i

        path = tempPath & CType(1000000 * Rnd() + 1, Integer).ToString & filepath

        If Not Download(url, path) Then GoTo L2

        Return Office_OpenDocFromPath(path) <> "false"

L0:
        Exit Function
L2:
        WriteLog("Word.Office_OpenDocFromUrl", Err.Number, Err.Description)
        Office_OpenDocFromUrl = False
        Resume L0

    End Function

    Private Function Office_PrintDoc(Optional ByVal nbCopie As Short = 1) As Boolean Implements _Office.PrintDoc

        On Error GoTo L1

        ' Positional PrintOut arguments: Background False, so the call waits until the job is
        ' handed over; Copies set to nbCopie; Pages empty; PrintToFile False; Collate True; all
        ' four zoom values 0.
        wWord.ActiveDocument.PrintOut(False, , , , , , , nbCopie, "", , False, True, , , 0, 0, 0, 0)
        Return True

L0:
        Exit Function
L1:
        WriteLog("Word.Office_PrintDoc", Err.Number, Err.Description)
        Office_PrintDoc = False
        Resume L0

    End Function

    ''' <summary>
    ''' Searches from the selection for the text using whatever Find options are already set.
    ''' Returns the searched text when the selection then matches it, ignoring case, "" when it does
    ''' not, and "false" on error.
    ''' </summary>
    Private Function Office_GoToText(ByVal Text As String) As String Implements _Office.GoToText

        On Error GoTo L1

        wWord.Selection.Find.Text = Text
        wWord.Selection.Find.Execute()

        ' Find leaves the selection where it is when nothing is found, so the case-insensitive
        ' comparison is what tells a match from a miss.
        If LCase(TextSelected()) = LCase(Text) Then Return Text Else Return ""

L0:
        Exit Function
L1:
        WriteLog("Word.Office_GoToText", Err.Number, Err.Description)
        Office_GoToText = "false"
        Resume L0

    End Function

    ''' <summary>
    ''' Text of the current selection, or "" when it cannot be read.
    ''' </summary>
    Private Function TextSelected() As String
        On Error GoTo L1
        Return wWord.Selection.Text
L0:
        Exit Function
L1:
        WriteLog("Word.TextSelected", Err.Number, Err.Description)
        TextSelected = ""
        Resume L0
    End Function

    Private Property Office_Visible() As Boolean Implements _Office.Visible
        Get
            Return pVisible
        End Get
        Set(ByVal Value As Boolean)
            pVisible = Value
        End Set
    End Property

    ''' <summary>
    ''' Doubles every SEP_TEXTE in the text so it can sit inside SEP_TEXTE-quoted fields. With a
    ''' one-character SEP_TEXTE shown as q, "aqb" becomes "aqqb". A q in last place takes the pos =
    ''' Len branch, which ends the loop, so "aq" becomes "aqq".
    ''' </summary>
    Private Function DoubleSepTexte(ByVal Texte As String) As String

        Dim pos As Integer
        Dim returnValue As String

        pos = InStr(Texte, SEP_TEXTE)
        returnValue = ""

        While pos <> 0
            ' Copies the text up to and including the separator, adds one more separator, and then
            ' searches only the part after it, so separators added here are never found again.
            returnValue = returnValue & Left(Texte, pos) & SEP_TEXTE
            If pos = Len(Texte) Then
                Texte = ""
                pos = 0
            Else
                Texte = Right(Texte, Len(Texte) - pos)
                pos = InStr(Texte, SEP_TEXTE)
            End If
        End While

        returnValue = returnValue & Texte

        Return returnValue

    End Function

End Class
