Partial Friend Class ApCourrier

    Private Const wdFieldMergeField As Short = 59
    Private Const wdFieldIncludeText As Short = 68
    Private Const wdSendToNewDocument As Short = 0
    Private Const wdWithInTable As Short = 12

    ''' <summary>
    ''' Starts the editor that TYPE_EDITEUR names, or takes the one already started.
    ''' </summary>
    Public Sub OpenEditor()
        On Error GoTo Erreur

        Select Case pTypeEditor
            Case AP_TypeEditor.AP_Word97, AP_TypeEditor.AP_Word2000
                If WW_ActiveWord() Is Nothing Then WW_Word = CreateObject("Word.Application")

            Case AP_TypeEditor.AP_Writer
                ' The service manager and desktop must exist before any Writer document call.
                If OO_Desktop Is Nothing Then
                    OO_ServiceManager = CreateObject("com.sun.star.ServiceManager")
                    OO_Desktop = OO_ServiceManager.createInstance("com.sun.star.frame.Desktop")
                End If
        End Select

        Exit Sub
Erreur:
        Erreur("OpenEditor", Err.Number, Err.Description)
    End Sub

    Public Function UpdateActiveDocument() As Boolean
        On Error GoTo Erreur

        Select Case pTypeEditor
            Case AP_TypeEditor.AP_Word97, AP_TypeEditor.AP_Word2000
                WW_Document = WW_Word.Documents(G_DocName)
                WW_Document.Activate()

            Case AP_TypeEditor.AP_Writer

        End Select
        UpdateActiveDocument = True
        Exit Function
Erreur:
        ' Error 9 means no open document carries G_DocName, so the flag is cleared.
        If Err.Number = 9 Then G_AccesDocument = False
    End Function

    Public Function SelectionInTable() As Boolean
        On Error GoTo Erreur

        Select Case pTypeEditor
            Case AP_TypeEditor.AP_Word97, AP_TypeEditor.AP_Word2000
                Return WW_Word.Selection.Information(wdWithInTable)
            Case AP_TypeEditor.AP_Writer
                Return OO_SelectionInTable()
        End Select
        Return False
Erreur:
        Erreur("SelectionInTable", Err.Number, Err.Description)
    End Function

    ''' <summary>
    ''' The objects to merge from the GIS (cells marked VISUAPPIA); only Word holds them.
    ''' </summary>
    Public Function trouverFusionObject(ByRef sName() As String, ByRef sIdImage() As String, ByRef dWidth() As String, ByRef dHeight() As String, ByRef dScale() As String) As Boolean
        Select Case pTypeEditor
            Case AP_TypeEditor.AP_Word97, AP_TypeEditor.AP_Word2000
                Return WW_trouverFusionObject(sName, sIdImage, dWidth, dHeight, dScale, G_DdeExtensionFusion)
        End Select
        Return False
    End Function

    ''' <summary>
    ''' Puts in each cell that trouverFusionObject marked (VISUAPPIAFUSION), in order, the image
    ''' that the GIS made for it.
    ''' </summary>
    Public Function remplacerFusionObject(ByRef tChampsLibResult() As String, ByRef tIdGroupes() As String, ByRef tIdFusion() As String, ByRef tChampsValeur() As String, ByRef tChampsCommentaire() As String) As Boolean
        On Error GoTo Erreur

        Dim i As Integer
        Dim bReplaced As Boolean = False

        Select Case pTypeEditor
            Case AP_TypeEditor.AP_Word97, AP_TypeEditor.AP_Word2000
                For i = 0 To UBound(tIdFusion)
                    WW_Word.Selection.HomeKey(WdStory)
                    WW_Word.Selection.Find.Text = "VISUAPPIAFUSION"
                    If Not WW_Word.Selection.Find.Execute() Then Exit For
                    WW_Word.Selection.EndKey(WdLine, 1)
                    If i <= UBound(tChampsLibResult) AndAlso Dir$(tChampsLibResult(i)) <> "" Then
                        WW_Word.Selection.InlineShapes.AddPicture(tChampsLibResult(i), False, True)
                        bReplaced = True
                    End If
                Next i
        End Select
        Return bReplaced
Erreur:
        Erreur("remplacerFusionObject", Err.Number, Err.Description)
    End Function

    Private Const WdLine As Short = 5
    Private Const WdStory As Short = 6

    ''' <summary>
    ''' Selects the bookmark; its start, or -1 when the document has none of that name.
    ''' </summary>
    Private Function WW_JumpToBookMark(ByRef sBookMark As String) As Integer
        On Error GoTo Erreur

        If Not WW_Word.ActiveDocument.Bookmarks.Exists(sBookMark) Then Return -1
        WW_Word.ActiveDocument.Bookmarks(sBookMark).Select()
        Return WW_Word.Selection.Start
Erreur:
        Erreur("WW_JumpToBookMark", Err.Number, Err.Description)
        Return -1
    End Function

    Private Function WW_DeleteBookMark(ByRef sName As String) As Boolean
        On Error GoTo Erreur

        WW_Word.ActiveDocument.Bookmarks(sName).Delete()
        Return True
Erreur:
        Erreur("WW_DeleteBookMark", Err.Number, Err.Description)
        Return False
    End Function

    ''' <summary>
    ''' Merges the temp file of CreateTempFileMerge into a new document, which takes the place of
    ''' the template; with attachementAuto it is saved in the temp folder under G_DocName.
    ''' </summary>
    Private Function WW_MailMerge(Optional ByRef attachementAuto As Boolean = False) As String
        On Error GoTo Erreur

        Dim mainDocument As Microsoft.Office.Interop.Word.Document = WW_Document

        mainDocument.MailMerge.OpenDataSource(TempFilePath)
        mainDocument.MailMerge.Destination = wdSendToNewDocument
        mainDocument.MailMerge.Execute()
        WW_Document = WW_Word.ActiveDocument
        mainDocument.Close(0)
        WW_Document.Saved = True
        If attachementAuto Then
            WW_MailMerge = G_DocName
            WW_SaveDocument(G_TempDirectory & "\" & G_DocName, True)
        End If
        Exit Function
Erreur:
        Erreur("WW_MailMerge", Err.Number, Err.Description)
    End Function

    ''' <summary>
    ''' Puts the values in the merge fields of the document itself, the fields staying; bSaved marks
    ''' it as saved so that it closes without a prompt.
    ''' </summary>
    Private Function WW_MailMergeShowFields(ByVal bSaved As Boolean, Optional ByRef attachementAuto As Boolean = False) As String
        On Error GoTo Erreur

        Dim oField As Object
        Dim i As Integer

        For Each oStoryRange As Object In WW_Word.ActiveDocument.StoryRanges
            For Each oField In oStoryRange.Fields
                If oField.Type = wdFieldMergeField Then
                    For i = 0 To UBound(G_tMergeFields)
                        If UCase(WW_RecupNomMergeFields(oField.Code.Text)) = UCase(G_tMergeFields(i)) And i <= UBound(G_tMergeFieldsValues) Then
                            oField.Result.Text = G_tMergeFieldsValues(i)
                            Exit For
                        End If
                    Next i
                End If
            Next oField
        Next oStoryRange
        If bSaved Then WW_Word.ActiveDocument.Saved = True
        If attachementAuto Then
            WW_MailMergeShowFields = G_DocName
            WW_SaveDocument(G_TempDirectory & "\" & G_DocName, True)
        End If
        Exit Function
Erreur:
        Erreur("WW_MailMergeShowFields", Err.Number, Err.Description)
    End Function

    ' The merge fields of the document, or those inside an included text only.
    Private Function WW_MergeFieldsList(ByVal bOnlyInIncludeText As Boolean) As List(Of Object)
        Dim fields As New List(Of Object)
        Dim includes As New List(Of Object)
        Dim oField As Object

        For Each oStoryRange As Object In WW_Word.ActiveDocument.StoryRanges
            For Each oField In oStoryRange.Fields
                If oField.Type = wdFieldIncludeText Then includes.Add(oField.Result)
            Next oField
            For Each oField In oStoryRange.Fields
                If oField.Type = wdFieldMergeField Then
                    Dim oResult As Object = oField.Result
                    If Not bOnlyInIncludeText OrElse includes.Exists(Function(inc) inc.Start <= oResult.Start And oResult.End <= inc.End) Then fields.Add(oField)
                End If
            Next oField
        Next oStoryRange
        Return fields
    End Function

    ''' <summary>
    ''' The names of the merge fields, in upper case, each once.
    ''' </summary>
    Private Function WW_MergeFields(ByRef bOnlyInIncludeText As Boolean) As String()
        On Error GoTo Erreur

        Dim tMergeFields(1000) As String
        Dim nbFields As Integer = 0

        For Each oField As Object In WW_MergeFieldsList(bOnlyInIncludeText)
            tMergeFields = WW_ListingMergeFields(tMergeFields, WW_RecupNomMergeFields(oField.Code.Text), nbFields)
        Next
        ReDim Preserve tMergeFields(nbFields - 1)
        Return tMergeFields
Erreur:
        Erreur("WW_MergeFields", Err.Number, Err.Description)
        Return New String() {}
    End Function

    Private Function WW_MergeFieldsCount(ByRef bOnlyInIncludeText As Boolean) As Integer
        On Error GoTo Erreur

        Return WW_MergeFieldsList(bOnlyInIncludeText).Count
Erreur:
        Erreur("WW_MergeFieldsCount", Err.Number, Err.Description)
    End Function

    ''' <summary>
    ''' Turns the included texts into plain text of the document, their merge fields staying.
    ''' </summary>
    Private Sub WW_UnlinkIncludeText()
        On Error GoTo Erreur

        Dim oField As Object
        For Each oStoryRange As Object In WW_Word.ActiveDocument.StoryRanges
            For Each oField In oStoryRange.Fields
                If oField.Type = wdFieldIncludeText Then oField.Unlink()
            Next oField
        Next oStoryRange
        Exit Sub
Erreur:
        Erreur("WW_UnlinkIncludeText", Err.Number, Err.Description)
    End Sub

    Private Function OO_SaveDocument(ByRef sFileName As String)
        On Error GoTo Erreur

        Dim tPropVal(1)
        tPropVal(0) = OO_MakePropertyValue("URL", "file:///" & Replace(sFileName, "\", "/"), OO_ServiceManager)
        tPropVal(1) = OO_MakePropertyValue("FilterName", "writer8", OO_ServiceManager)

        OO_CreateUnoService("com.sun.star.frame.DispatchHelper").executeDispatch(OO_DocFrame, ".uno:SaveAs", "", 0, tPropVal)
        Exit Function
Erreur:
        Erreur("OO_SaveDocument", Err.Number, Err.Description)
    End Function

End Class
