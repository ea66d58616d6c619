''' <summary>
''' Implements the _Office interface with members whose bodies hold no statements, so each call
''' returns at once without reading its arguments or changing the caller's variables. Every String
''' function returns Nothing and every Boolean function returns False, the Visual Basic default for
''' a function that never assigns its result. The class has no fields or shared state, so the
''' members can be called in any order.
''' </summary>
Friend Class Office
    Implements _Office

    Public Function MultipleMailMerge(waitTime As Short, Optional saveLetter As Boolean = False) As String Implements _Office.MultipleMailMerge

    End Function

    ''' <summary>
    ''' Get returns False because nothing is assigned, and Set discards value, so setting True and
    ''' then reading still gives False.
    ''' </summary>
    Public Property Visible As Boolean Implements _Office.Visible
        Get

        End Get
        Set(value As Boolean)

        End Set
    End Property

    ''' <summary>
    ''' Text, pos and carriageReturn are ByRef but never assigned, so the caller's variables keep
    ''' the values they had before the call.
    ''' </summary>
    Public Sub InsertTextHTML(ByRef Text As String, Optional ByRef pos As Object = Nothing, Optional ByRef carriageReturn As Boolean = False) Implements _Office.InsertTextHTML

    End Sub

    Public Function EditReport(breakBookmarks As Boolean, waitTime As Short, Optional saveReport As Boolean = False) As String Implements _Office.EditReport

    End Function

    Public Function ReportWithBreak() As Boolean Implements _Office.ReportWithBreak

    End Function

    ''' <summary>
    ''' Returns Nothing for any base64, openPdf or printer value; under the VB = operator, Nothing =
    ''' "" is True, so an empty-string check in the caller treats the result as empty.
    ''' </summary>
    Public Function ExportDocToPdf(base64 As Boolean, openPdf As Boolean, Optional printer As String = "") As String Implements _Office.ExportDocToPdf

    End Function

    Public Function Mailmerge(multiple As Boolean, Optional saveLetter As Boolean = False) As String Implements _Office.Mailmerge

    End Function

    Public Function GetBookmarks(Optional path As String = "") As String Implements _Office.GetBookmarks

    End Function

    Public Function GetMergeFields(Optional path As String = "") As String Implements _Office.GetMergeFields

    End Function

    ''' <summary>
    ''' The result is False on every call, so a caller that branches on it always takes the False
    ''' path.
    ''' </summary>
    Public Function CloseWriter() As Boolean Implements _Office.CloseWriter

    End Function

    Public Function CloseDoc(Optional name As String = "") As Boolean Implements _Office.CloseDoc

    End Function

    Public Function GetBase64() As String Implements _Office.GetBase64

    End Function

    Public Sub InsertFile(ByRef path As String, Optional ByRef pos As Object = Nothing, Optional ByRef carriageReturn As Boolean = False) Implements _Office.InsertFile

    End Sub

    Public Function InsertMergeField(name As String) As Boolean Implements _Office.InsertMergeField

    End Function

    Public Function InsertBookmark(name As String, Optional columns As String = "") As Boolean Implements _Office.InsertBookmark

    End Function

    ''' <summary>
    ''' oStart is ByRef but never assigned, so it stays Nothing when omitted and otherwise keeps
    ''' whatever the caller passed.
    ''' </summary>
    Public Function GoToBookmark(name As String, Optional ByRef oStart As Object = Nothing) As String Implements _Office.GoToBookmark

    End Function

    Public Sub InsertTextRTF(ByRef Text As String, Optional ByRef pos As Object = Nothing, Optional ByRef carriageReturn As Boolean = False) Implements _Office.InsertTextRTF

    End Sub

    Public Sub InsertTextRTFBase64(ByRef base64 As String, Optional ByRef pos As Object = Nothing, Optional ByRef carriageReturn As Boolean = False) Implements _Office.InsertTextRTFBase64

    End Sub

    Public Sub InsertImageBase64(base64 As String, extension As String, Optional ByRef pos As Object = Nothing, Optional carriageReturn As Boolean = False) Implements _Office.InsertImageBase64

    End Sub

    Public Function InsertText(Text As String, Optional ByRef pos As Object = Nothing, Optional carriageReturn As Boolean = False) As Boolean Implements _Office.InsertText

    End Function

    ''' <summary>
    ''' left_Renamed and top default to 0 and are not read; the result is False for any coordinates.
    ''' </summary>
    Public Function MoveTo(Optional left_Renamed As Short = 0, Optional top As Short = 0) As Boolean Implements _Office.MoveTo

    End Function

    Public Function OpenDocFromBase64(data As String, Optional path As String = "") As String Implements _Office.OpenDocFromBase64

    End Function

    Public Function OpenCSVFromBase64(data As String, types As String) As String Implements _Office.OpenCSVFromBase64

    End Function

    Public Function OpenDocFromPath(path As String, Optional copie As Boolean = False) As String Implements _Office.OpenDocFromPath

    End Function

    Public Function OpenDocFromUrl(url As String) As Boolean Implements _Office.OpenDocFromUrl

    End Function

    ''' <summary>
    ''' nbCopie defaults to 1 but is not read, and the result is False whatever count is passed.
    ''' </summary>
    Public Function PrintDoc(Optional nbCopie As Short = 1) As Boolean Implements _Office.PrintDoc

    End Function

    Public Function GoToMergeField(name As String) As String Implements _Office.GoToMergeField

    End Function

    Public Function GoToText(Text As String) As String Implements _Office.GoToText

    End Function

    Public Function IsDocSaved() As String Implements _Office.IsDocSaved

    End Function

    ''' <summary>
    ''' Returns False for any combination of path, saveAs and name, including the defaults "" and
    ''' True.
    ''' </summary>
    Public Function SaveDoc(Optional path As String = "", Optional saveAs As Boolean = True, Optional name As String = "") As Boolean Implements _Office.SaveDoc

    End Function

    Public Function InsertCSV(csv As String, types As String) As String Implements _Office.InsertCSV

    End Function

End Class
