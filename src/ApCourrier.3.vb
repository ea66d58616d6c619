' Routes text search, selection reading and merge-field lookups to Word (through WW_Word) or to
' OpenOffice Writer (through OO_DocFrame and OO_DocController), depending on pTypeEditor. The
' public methods switch on the editor type and call the matching WW_ or OO_ helper. Editor types
' not handled fall through and return the default value. Merge and database field results go into
' the shared arrays G_tMergeFields and G_tDatabaseFieldsObject. Most methods report failures
' through Erreur with their own name and then return their default value, while two Word helpers
' show a message box instead.
Imports System
Imports Outils
Imports Prisalia.General
Imports wwApp = Microsoft.Office.Interop.Word.Application
Imports Funk = Prisalia.Mdl_Fonctions
Imports AB = Prisalia.AP_Browse
Imports AU = Prisalia.Mdl_AccessUI
Imports Microsoft.Office.Interop
Imports System.Windows.Forms
Imports Microsoft.VisualBasic.Compatibility
Imports Microsoft.VisualBasic

Partial Friend Class ApCourrier

    Private Function OO_SearchWord(ByRef sWord As String) As Boolean
        On Error GoTo Err_Handler

        ' Nineteen property values (indices 0 to 18) describe one search run by the
        ' ".uno:ExecuteSearch" dispatch; only SearchString depends on the caller.
        Dim tOO_PropertyValue(18) As Object, oUnoDispatcher As Object
        Dim bOO_SearchWord As Boolean, oTextCursor As Object

        bOO_SearchWord = False

        tOO_PropertyValue(0) = Me.OO_MakePropertyValue("SearchItem.StyleFamily", 2, OO_ServiceManager)
        tOO_PropertyValue(1) = Me.OO_MakePropertyValue("SearchItem.CellType", 0, OO_ServiceManager)
        tOO_PropertyValue(2) = Me.OO_MakePropertyValue("SearchItem.RowDirection", True, OO_ServiceManager)
        tOO_PropertyValue(3) = Me.OO_MakePropertyValue("SearchItem.AllTables", False, OO_ServiceManager)
        tOO_PropertyValue(4) = Me.OO_MakePropertyValue("SearchItem.Backward", False, OO_ServiceManager)
        tOO_PropertyValue(5) = Me.OO_MakePropertyValue("SearchItem.Pattern", False, OO_ServiceManager)
        tOO_PropertyValue(6) = Me.OO_MakePropertyValue("SearchItem.Content", False, OO_ServiceManager)
        tOO_PropertyValue(7) = Me.OO_MakePropertyValue("SearchItem.AsianOptions", False, OO_ServiceManager)
        tOO_PropertyValue(8) = Me.OO_MakePropertyValue("SearchItem.AlgorithmType", 0, OO_ServiceManager)
        tOO_PropertyValue(9) = Me.OO_MakePropertyValue("SearchItem.SearchFlags", &H10000, OO_ServiceManager)
        tOO_PropertyValue(10) = Me.OO_MakePropertyValue("SearchItem.SearchString", sWord, OO_ServiceManager)
        tOO_PropertyValue(11) = Me.OO_MakePropertyValue("SearchItem.ReplaceString", "", OO_ServiceManager)
        tOO_PropertyValue(12) = Me.OO_MakePropertyValue("SearchItem.Locale", &HFF, OO_ServiceManager)
        tOO_PropertyValue(13) = Me.OO_MakePropertyValue("SearchItem.ChangedChars", 2, OO_ServiceManager)
        tOO_PropertyValue(14) = Me.OO_MakePropertyValue("SearchItem.DeletedChars", 2, OO_ServiceManager)
        tOO_PropertyValue(15) = Me.OO_MakePropertyValue("SearchItem.InsertedChars", 2, OO_ServiceManager)
        tOO_PropertyValue(16) = Me.OO_MakePropertyValue("SearchItem.TransliterateFlags", &H500, OO_ServiceManager)
        tOO_PropertyValue(17) = Me.OO_MakePropertyValue("SearchItem.Command", 0, OO_ServiceManager)
        tOO_PropertyValue(18) = Me.OO_MakePropertyValue("Quiet", True, OO_ServiceManager)

        '   Function executing
        oUnoDispatcher = Me.OO_CreateUnoService("com.sun.star.frame.DispatchHelper")

        ' The dispatch runs the search on OO_DocFrame, so a match moves the document's view
        ' selection to the found text.
        oUnoDispatcher.executeDispatch(OO_DocFrame, ".uno:ExecuteSearch", "", 0, tOO_PropertyValue)

        oTextCursor = OO_DocController.getViewCursor()

        ' Applies the controller's current selection again before its text is read back.
        Dim selection = OO_DocController.getSelection()
        OO_DocController.Select(selection)

        ' Success is judged only by the selected text being equal to sWord, so a failed search
        ' gives False unless the earlier selection already held that exact text.
        If OO_TextSelected() = sWord Then
            bOO_SearchWord = True
        Else
            bOO_SearchWord = False
        End If
        Return bOO_SearchWord
' After an error, Erreur is called and execution falls off the end, so the function returns False.
Err_Handler:
        Erreur("OO_SearchWord", Err.Number, Err.Description)
    End Function

    '---------------------------------------------------------------------------------------
    ' Procedure : WW_SearchWord
    ' Description : Recherche d'un mot (en un seul bloc) dans une zone de texte
    ' Parametres : sWord
    ' Date : 01/04/2004 17:54


    '---------------------------------------------------------------------------------------


    Private Function WW_SearchWord(ByRef sWord As String) As Boolean
        On Error GoTo Err_Handler

        Dim bWW_SearchWord As Boolean

        bWW_SearchWord = False

        ' Find.Execute on the Selection moves the selection to the match when one is found, which
        ' the comparison below relies on.
        WW_Word.Selection.Find.Text = sWord
        WW_Word.Selection.Find.Execute()
        If WW_TextSelected() = sWord Then
            bWW_SearchWord = True
        Else
            bWW_SearchWord = False
        End If
        Return bWW_SearchWord
Err_Handler:
        Erreur("WW_SearchWord", Err.Number, Err.Description)
    End Function

    ''' <summary>
    ''' AP_Word97 and AP_Word2000 go to Word, AP_Writer to OpenOffice. Any other editor type
    ''' returns Nothing.
    ''' </summary>
    Public Function CellTextSelected() As String
        On Error GoTo Err_Handler

        Select Case pTypeEditor
            Case AP_TypeEditor.AP_Word97, AP_TypeEditor.AP_Word2000
                Return WW_CellTextSelected()
            Case AP_TypeEditor.AP_Writer
                Return OO_CellTextSelected()
        End Select

        Exit Function
Err_Handler:
        Erreur("CellTextSelected", Err.Number, Err.Description)
    End Function

    Private Function OO_CellTextSelected() As String
        On Error GoTo Err_Handler

        Dim obj As Object

        obj = OO_DocController.getViewCursor.Cell
        ' IIf evaluates both branches, so getString is called twice; if it raises an error, the
        ' handler returns Nothing.
        Return IIf(IsDBNull(obj.getString), "", obj.getString)
Err_Handler:
        Erreur("OO_CellTextSelected", Err.Number, Err.Description)
    End Function

    Private Function WW_CellTextSelected() As String
        On Error GoTo Err_Handler

        ' Removes every Chr(13) and Chr(7), including paragraph marks inside the cell: "Nom" &
        ' Chr(13) & Chr(7) gives "Nom", and "A" & Chr(13) & "B" & Chr(13) & Chr(7) gives "AB".
        Return Replace(Replace(WW_TextSelected(), Chr(13), ""), Chr(7), "")
Err_Handler:
        Erreur("WW_CellTextSelected", Err.Number, Err.Description)
    End Function

    Public Function TextSelected() As String
        On Error GoTo Err_Handler

        Select Case pTypeEditor
            Case AP_TypeEditor.AP_Word97, AP_TypeEditor.AP_Word2000
                Return WW_TextSelected()
            Case AP_TypeEditor.AP_Writer
                Return OO_TextSelected()
        End Select

        Exit Function
Err_Handler:
        Erreur("TextSelected", Err.Number, Err.Description)
    End Function

    Private Function OO_TextSelected() As String
        On Error GoTo Err_Handler

        Dim obj As Object

        obj = OO_DocController.getViewCursor
        Return IIf(IsDBNull(obj.getString), "", obj.getString)
Err_Handler:
        Erreur("OO_TextSelected", Err.Number, Err.Description)
    End Function

    Private Function WW_TextSelected() As String
        On Error GoTo Err_Handler

        ' Returns the raw selection text, with any cell-end characters still in it;
        ' CellTextSelected strips them for Word.
        Return WW_Word.Selection.Text
Err_Handler:
        Erreur("WW_TextSelected", Err.Number, Err.Description)
    End Function

    '---------------------------------------------------------------------------------------
    ' Procedure : FindMergeFields
    ' Description : Recherche des merge fields
    ' Parametres : bOnlyInIncludeText
    ' Date : 06/04/2004 21:34


    '---------------------------------------------------------------------------------------


    Public Function FindMergeFields(Optional ByRef bOnlyInIncludeText As Boolean = False) As Boolean
        On Error GoTo Err_Handler

        Dim bFindMergeFields As Boolean
        bFindMergeFields = False

        Select Case pTypeEditor
            Case AP_TypeEditor.AP_Word97, AP_TypeEditor.AP_Word2000
                ' On Word the result is True when the names, joined with spaces, are not empty:
                ' {"NOM","VILLE"} gives "NOM VILLE" and True, while {""} gives False.
                G_tMergeFields = WW_MergeFields(bOnlyInIncludeText)
                If Join(G_tMergeFields, " ") <> "" Then bFindMergeFields = True
            Case AP_TypeEditor.AP_Writer
                ' The Writer branch fills G_tMergeFields but leaves the flag unchanged, so the
                ' function returns False there.
                G_tMergeFields = VB6.CopyArray(OO_MergeFields())
        End Select

        Return bFindMergeFields
Err_Handler:
        Erreur("FindMergeFields", Err.Number, Err.Description)
    End Function

    Public Function MergeFieldsCount(Optional ByRef bOnlyInIncludeText As Boolean = False) As Integer
        On Error GoTo Err_Handler

        Dim iMergeFieldsCount As Integer

        Select Case pTypeEditor
            Case AP_TypeEditor.AP_Word97, AP_TypeEditor.AP_Word2000
                iMergeFieldsCount = WW_MergeFieldsCount(bOnlyInIncludeText)
            Case AP_TypeEditor.AP_Writer
                iMergeFieldsCount = OO_MergeFieldsCount()
        End Select

        ' Editor types other than Word and Writer return 0.
        Return iMergeFieldsCount

Err_Handler:
        Erreur("MergeFieldsCount", Err.Number, Err.Description)
    End Function

    Public Function UnlinkIncludeText()
        On Error GoTo Err_Handler

        Select Case pTypeEditor
            Case AP_TypeEditor.AP_Word97, AP_TypeEditor.AP_Word2000
                ' Only Word takes an action here; the Writer case does nothing.
                Call WW_UnlinkIncludeText()
            Case AP_TypeEditor.AP_Writer
        End Select

        Exit Function
Err_Handler:
        Erreur("UnlinkIncludeText", Err.Number, Err.Description)
    End Function

    Public Function FindDatabaseFields()
        On Error GoTo Err_Handler

        Select Case pTypeEditor
            Case AP_TypeEditor.AP_Word97, AP_TypeEditor.AP_Word2000
            Case AP_TypeEditor.AP_Writer
                ' Only Writer fills G_tDatabaseFieldsObject; for Word the shared array is left as
                ' it was.
                G_tDatabaseFieldsObject = VB6.CopyArray(OO_DatabaseFieldsObject())
        End Select
        Exit Function
Err_Handler:
        Erreur("FindDatabaseFields", Err.Number, Err.Description)
    End Function

    Public Function ReplaceDatabaseFieldByMergeField() As Boolean
        On Error GoTo Err_Handler

        Select Case pTypeEditor
            Case AP_TypeEditor.AP_Word97, AP_TypeEditor.AP_Word2000
            Case AP_TypeEditor.AP_Writer
                ' On Word, and on any other editor type, the function returns its default value of
                ' False.
                Return OO_ReplaceDatabaseFieldByMergeField()
        End Select
        Exit Function
Err_Handler:
        Erreur("ReplaceDatabaseFieldByMergeField", Err.Number, Err.Description)
    End Function

    Private Function WW_BookMarks() As String()
        On Error GoTo Err_Handler

        Dim tWW_BookMarks() As String, oBookMark As Object, iCpt As Integer

        iCpt = 0
        ' Starts with slots 0 to 1000 and adds 1000 more each time the count reaches the upper
        ' bound, for example after the 1000th name.
        ReDim tWW_BookMarks(1000)
        For Each oBookMark In WW_Word.ActiveDocument.Bookmarks
            tWW_BookMarks(iCpt) = oBookMark.Name
            iCpt = iCpt + 1
            If iCpt = UBound(tWW_BookMarks) Then
                ReDim Preserve tWW_BookMarks(iCpt + 1000)
            End If
        Next
        ' Trims to the exact count: 3 bookmarks give iCpt 3 and indices 0 to 2. With no bookmarks,
        ' the result is a one-slot array holding Nothing.
        If iCpt > 0 Then
            ReDim Preserve tWW_BookMarks(iCpt - 1)
        ElseIf iCpt = 0 Then
            ReDim Preserve tWW_BookMarks(0)
        End If
        WW_BookMarks = VB6.CopyArray(tWW_BookMarks)
        Exit Function
Err_Handler:
        Erreur("WW_BookMarks", Err.Number, Err.Description)
        ' On error, the partly filled buffer is returned untrimmed, so the array may end in unused
        ' slots.
        WW_BookMarks = VB6.CopyArray(tWW_BookMarks)
    End Function

    Private Function WW_MergeFieldsObject() As Object()
        On Error GoTo Err_Handler

        Dim tWW_MergeFieldsObject() As Object, oMergeField As Object, iCpt As Short

        iCpt = 0
        ReDim tWW_MergeFieldsObject(100)
        ' Walks the fields of every story range of the active document, not only its main text.
        For Each oStoryRange As Object In WW_Word.ActiveDocument.StoryRanges
            For Each oMergeField In oStoryRange.Fields
                ' Keeps fields whose Type is 59 and whose result text is longer than two
                ' characters.
                If oMergeField.Type = 59 _
                    AndAlso Len(oMergeField.result.Text) > 2 Then
                    Call Mid(oMergeField.result.Text, 2, Len(oMergeField.result.Text) - 2)
                    ' The counter goes up before the slot is stored, so index 0 stays empty and
                    ' the first match lands at index 1.
                    iCpt = iCpt + 1
                    tWW_MergeFieldsObject(iCpt) = oMergeField
                    ' Adds 100 slots when the counter reaches the upper bound; iCpt is a Short, so
                    ' more than 32767 matches raise an overflow that the handler catches.
                    If UBound(tWW_MergeFieldsObject) = iCpt Then
                        ReDim Preserve tWW_MergeFieldsObject(UBound(tWW_MergeFieldsObject) + 100)
                    End If
                End If
            Next
        Next
        ' The upper bound is at least 100 here, so the array is always trimmed to iCpt: two
        ' matches give slots 0 to 2 with 1 and 2 filled, and no matches give a single empty slot.
        If UBound(tWW_MergeFieldsObject) > 0 Then ReDim Preserve tWW_MergeFieldsObject(iCpt)
        WW_MergeFieldsObject = VB6.CopyArray(tWW_MergeFieldsObject)
        Exit Function
Err_Handler:
        Erreur("WW_MergeFieldsObject", Err.Number, Err.Description)
        WW_MergeFieldsObject = VB6.CopyArray(tWW_MergeFieldsObject)
    End Function

    Private Function WW_RecupNomMergeFields(ByRef sMergeField As String) As String
        On Error GoTo Err_Handler

        Dim sWW_RecupNomMergeFields As String

        ' Drops the first word of the field code: " MERGEFIELD Nom \* MERGEFORMAT " becomes "Nom
        ' \* MERGEFORMAT". If there is no space, InStr returns 0, Mid raises an error for start 0,
        ' and the handler shows a message box and returns Nothing.
        sWW_RecupNomMergeFields = Trim(Mid(Trim(sMergeField), InStr(1, Trim(sMergeField), " ")))
        ' Cuts the text at the first switch, so "Nom \* MERGEFORMAT" becomes "Nom".
        If InStr(1, sWW_RecupNomMergeFields, "\") Then
            sWW_RecupNomMergeFields = Trim(Mid(sWW_RecupNomMergeFields, 1, InStr(1, sWW_RecupNomMergeFields, "\") - 1))
        End If

        WW_RecupNomMergeFields = sWW_RecupNomMergeFields
        On Error GoTo 0
        Exit Function
Err_Handler:
        MsgBox("Error " & Err.Number & " (" & Err.Description & ") in procedure WW_RecupNomMergeFields of Module de classe ApCourrier")
    End Function

    Private Function WW_ListingMergeFields(ByRef tMergeFields() As String, ByRef sMergeField As String, ByRef nbFields As Integer) As String()
        On Error GoTo Err_Handler

        Dim cpt As Integer

        ' Linear scan from 0 to nbFields, which reads index nbFields; the array therefore needs at
        ' least nbFields + 1 slots.
        For cpt = 0 To nbFields
            If tMergeFields(cpt) = UCase(sMergeField) Then Exit For
        Next
        ' The loop ran to nbFields + 1 only when no slot matched. For example, with {"NOM",""},
        ' nbFields 1 and "ville", "VILLE" is stored at index 1 and nbFields becomes 2. A repeated
        ' "nom" matches index 0, so nothing is added.
        If cpt = nbFields + 1 Then
            tMergeFields(nbFields) = UCase(sMergeField)
            nbFields = nbFields + 1
            ' Grows the caller's array by 1000 slots when the count reaches its upper bound,
            ' keeping a free slot for the next scan.
            If nbFields = UBound(tMergeFields) Then ReDim Preserve tMergeFields(nbFields + 1000)
        End If

        ' Both tMergeFields and nbFields are updated through ByRef, and a copy of the array is
        ' returned as well.
        WW_ListingMergeFields = VB6.CopyArray(tMergeFields)
        On Error GoTo 0
        Exit Function
Err_Handler:
        MsgBox("Error " & Err.Number & " (" & Err.Description & ") in procedure WW_ListingMergeFields of Module de classe ApCourrier")
    End Function

End Class
