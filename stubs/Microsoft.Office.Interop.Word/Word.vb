' Stand-in for Word and its automation library (Microsoft.Office.Interop.Word), a host program
' that can't be had here: only the types and members that Prisalia calls. Its document is a plain
' model: a text (paragraphs end with vbCr) with named bookmarks, fields (a code, and a result that
' stands in the text) and pictures. Documents.Open/Add and SaveAs read and write it as a text file:
'   the text, line for paragraph, where
'   <bookmark name="NAME">text</bookmark>  marks a bookmark,
'   <field code=" MERGEFIELD NAME ">result</field>  a field (an INCLUDETEXT field the same way),
'   <picture file="PATH"/>  a picture,
'   <table>rows</table>  a table: its rows are paragraphs, its cells are separated by tabs (a
'   paragraph always follows it; in it a cell is a paragraph);
'   a file without these marks is plain text. Selection.InsertFile takes an RTF file's text
'   (with its fields and bookmarks) without its control words and groups, and an HTML file's
'   without its tags.
' Selection.Copy puts the selection on the system clipboard as text and as RTF.
' ExportAsFixedFormat writes the plain text alone; PrintOut writes it to "Word-PrintOut-<n>.txt" in
' TEMP, after a line naming the printer and the copies; the print dialog, shown, prints as PrintOut
' does with one copy. MailMerge.Execute makes a new document, one
' copy of the main one for each record of its data source (a header line of field names, then one
' line a record; fields separated by a tab, "|" or ";", values in optional double quotes), with each
' MERGEFIELD's result set to the record's value. Window, view and formatting members keep what
' they are given and do nothing else.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Text.RegularExpressions

Namespace Microsoft.Office.Interop.Word

    Public Enum WdWindowState
        wdWindowStateNormal = 0
        wdWindowStateMaximize = 1
        wdWindowStateMinimize = 2
    End Enum

    Public Enum WdUnits
        wdCharacter = 1
        wdParagraph = 4
        wdLine = 5
        wdStory = 6
        wdCell = 12
    End Enum

    Public Enum WdMovementType
        wdMove = 0
        wdExtend = 1
    End Enum

    Public Enum WdExportFormat
        wdExportFormatPDF = 17
    End Enum

    Public Enum WdExportOptimizeFor
        wdExportOptimizeForPrint = 0
    End Enum

    Public Enum WdExportRange
        wdExportAllDocument = 0
    End Enum

    Public Enum WdExportItem
        wdExportDocumentContent = 0
    End Enum

    Public Enum WdExportCreateBookmarks
        wdExportCreateNoBookmarks = 0
    End Enum

    Public Enum WdOrientation
        wdOrientPortrait = 0
        wdOrientLandscape = 1
    End Enum

    Public Enum WdPageFit
        wdPageFitNone = 0
        wdPageFitFullPage = 1
        wdPageFitBestFit = 2
    End Enum

    Public Enum WdColor
        wdColorRed = 255
    End Enum

    Public Enum WdMailMergeMainDocType
        wdNotAMergeDocument = -1
        wdFormLetters = 0
    End Enum

    Public Enum WdWordDialog
        wdDialogFilePrint = 88
    End Enum

    Public Enum WdFieldType
        wdFieldMergeField = 59
        wdFieldIncludeText = 68
    End Enum

    <ProgId("Word.Application")>
    Public Class Application
        Public ReadOnly Property Documents As New Documents(Me)
        Public Property Visible As Boolean
        Public Property WindowState As Integer
        Public Property ScreenUpdating As Boolean = True
        ''' <summary>
        ''' A fixed printer name that no call changes unless it is set, where Word reports the
        ''' printer currently chosen in the system.
        ''' </summary>
        Public Property ActivePrinter As String = "Imprimante"
        Public ReadOnly Property Caption As String = "Word"
        Public ReadOnly Property Version As String = "16.0"
        Public ReadOnly Property ActiveWindow As New Window()
        Public ReadOnly Property Dialogs As New Dialogs(Me)
        Friend activeDoc As Document

        Public ReadOnly Property Application As Application
            Get
                Return Me
            End Get
        End Property

        Public ReadOnly Property ActiveDocument As Document
            Get
                If activeDoc Is Nothing Then Throw New COMException("Aucun document n'est ouvert.")
                Return activeDoc
            End Get
        End Property

        Public ReadOnly Property Selection As Selection
            Get
                Return If(activeDoc Is Nothing, Nothing, activeDoc.selection)
            End Get
        End Property

        ''' <summary>
        ''' An empty body: Word's Activate brings its window to the front, but here nothing happens.
        ''' </summary>
        Public Sub Activate()
        End Sub

        ''' <summary>
        ''' An empty body: Word moves its window, but nothing changes here.
        ''' </summary>
        Public Sub Move(ByVal left As Integer, ByVal top As Integer)
        End Sub

        ''' <summary>
        ''' An empty body: Word resizes its window, but nothing changes here.
        ''' </summary>
        Public Sub Resize(ByVal width As Integer, ByVal height As Integer)
        End Sub

        ''' <summary>
        ''' Always converts at a fixed 96 pixels per inch and ignores fVertical, where Word uses the
        ''' screen's actual resolution for the chosen direction.
        ''' </summary>
        Public Function PixelsToPoints(ByVal pixels As Single, Optional ByVal fVertical As Object = Nothing) As Single
            Return pixels * 72.0F / 96.0F
        End Function

        Public Sub Quit(Optional ByVal SaveChanges As Object = Nothing)
            For Each d As Document In Documents.ToList()
                d.Close(SaveChanges)
            Next
        End Sub
    End Class

    Public Class Documents
        Inherits List(Of Document)
        Private ReadOnly word As Application

        Friend Sub New(ByVal word As Application)
            Me.word = word
        End Sub

        ' A document by its position from 1 or its name; a missing one raises index error 9.
        Default Public Overloads ReadOnly Property Item(ByVal Index As Object) As Document
            Get
                Dim found As Document = If(TypeOf Index Is String, Me.FirstOrDefault(Function(d) String.Equals(d.Name, CStr(Index), StringComparison.OrdinalIgnoreCase)), If(CInt(Index) >= 1 AndAlso CInt(Index) <= Count, MyBase.Item(CInt(Index) - 1), Nothing))
                ' This raises a .NET IndexOutOfRangeException, where Word's interop library raises
                ' a COMException for a document that is not open.
                If found Is Nothing Then Throw New IndexOutOfRangeException("Ce document n'existe pas.")
                Return found
            End Get
        End Property

        Public Function Open(ByVal FileName As Object, Optional ByVal ConfirmConversions As Object = Nothing, Optional ByVal [ReadOnly] As Object = Nothing) As Document
            ' ConfirmConversions and ReadOnly are ignored: the file is always read in the text
            ' form above, and the document is always writable, where Word opens it read-only on
            ' request.
            Dim d As New Document(word) With {.FullName = Path.GetFullPath(CStr(FileName))}
            d.Load(Document.ReadFile(d.FullName))
            d.Saved = True
            Return Register(d)
        End Function

        Public Overloads Function Add(Optional ByVal Template As Object = Nothing, Optional ByVal NewTemplate As Object = Nothing, Optional ByVal DocumentType As Object = Nothing, Optional ByVal Visible As Object = Nothing) As Document
            Dim d As New Document(word) With {.FullName = "Document" & (Count + 1)}
            If Template IsNot Nothing AndAlso CStr(Template) <> "" Then d.Load(Document.ReadFile(CStr(Template)))
            Return Register(d)
        End Function

        Friend Function Register(ByVal d As Document) As Document
            MyBase.Add(d)
            word.activeDoc = d
            Return d
        End Function
    End Class

    Public Class Window
        Public ReadOnly Property View As New View()
        Public ReadOnly Property ActivePane As New Pane()

        Public Function Panes(ByVal index As Integer) As Pane
            ' The index is ignored and every pane number gives the same active pane, where Word
            ' returns the pane by number and raises for one that does not exist.
            Return ActivePane
        End Function
    End Class

    Public Class Pane
        Public ReadOnly Property View As New View()
        Public Property VerticalPercentScrolled As Integer

        ''' <summary>
        ''' An empty body: Word closes the pane, but here the window is unchanged.
        ''' </summary>
        Public Sub Close()
        End Sub
    End Class

    Public Class View
        Public Property Type As Integer = 3
        Public Property SplitSpecial As Integer
        Public Property SeekView As Integer
        Public ReadOnly Property Zoom As New Zoom()
    End Class

    Public Class Zoom
        Public Property PageFit As Integer
    End Class

    Public Class Dialogs
        Private ReadOnly word As Application

        Friend Sub New(ByVal word As Application)
            Me.word = word
        End Sub

        Default Public ReadOnly Property Item(ByVal index As Object) As Dialog
            Get
                ' The index is ignored: every dialog number gives the print dialog that Show below
                ' answers.
                Return New Dialog(word)
            End Get
        End Property
    End Class

    ' The print dialog, answered as when its OK is pressed: the active document is printed with
    ' PrintOut's defaults (one copy).
    Public Class Dialog
        Private ReadOnly word As Application

        Friend Sub New(ByVal word As Application)
            Me.word = word
        End Sub

        Public Function Show(Optional ByVal TimeOut As Object = Nothing) As Integer
            ' Nothing is displayed and TimeOut is ignored: the document is always printed and -1
            ' is returned as if OK were pressed, where Word waits for the user and returns the
            ' button chosen.
            word.ActiveDocument.PrintOut()
            Return -1
        End Function
    End Class

    Public Class PageSetup
        Public Property Orientation As Integer
    End Class

    Public Class Font
        Public Property Color As Integer
    End Class

    Public Class ParagraphFormat
        Public Property KeepWithNext As Integer
    End Class

    Public Class HeaderFooter
        Public Property LinkToPrevious As Boolean = True
    End Class

    ' A bookmark, a field's result or a picture: a span of the document's text.
    Public MustInherit Class Span
        Friend doc As Document
        Friend spanStart As Integer
        Friend spanEnd As Integer

        Public Sub [Select]()
            doc.selection.SetRange(spanStart, spanEnd)
        End Sub
    End Class

    Public Class Bookmark
        Inherits Span
        Public Property Name As String

        Public ReadOnly Property Range As Range
            Get
                Return New Range(doc, spanStart, spanEnd)
            End Get
        End Property

        Public Sub Delete()
            doc.Edit(Sub() doc.bookmarkList.Remove(Me))
        End Sub
    End Class

    Public Class Field
        Inherits Span
        Friend codeText As String

        Public ReadOnly Property Type As Integer
            Get
                Dim keyword As String = codeText.Trim().Split(" "c)(0).ToUpperInvariant()
                Return If(keyword = "MERGEFIELD", WdFieldType.wdFieldMergeField, If(keyword = "INCLUDETEXT", WdFieldType.wdFieldIncludeText, 0))
            End Get
        End Property

        ' The code as a range whose text can be read and written.
        Public ReadOnly Property Code As FieldText
            Get
                Return New FieldText(Function() codeText, Sub(v) doc.Edit(Sub() codeText = v))
            End Get
        End Property

        Public ReadOnly Property Result As FieldText
            Get
                ' A new result leaves the field in place around it.
                Return New FieldText(Function() doc.body.ToString(spanStart, spanEnd - spanStart),
                                     Sub(v)
                                         Dim start As Integer = spanStart
                                         doc.Replace(spanStart, spanEnd, v)
                                         If Not doc.fieldList.Contains(Me) Then doc.fieldList.Add(Me)
                                         spanStart = start
                                         spanEnd = start + v.Length
                                     End Sub)
            End Get
        End Property

        Public Sub Delete()
            doc.Edit(Sub() doc.fieldList.Remove(Me))
            doc.Replace(spanStart, spanEnd, "")
        End Sub

        ' The field goes, its result stays as text.
        Public Sub Unlink()
            doc.Edit(Sub() doc.fieldList.Remove(Me))
        End Sub

        ''' <summary>
        ''' An empty body, so a field's result is never recomputed; an INCLUDETEXT field never pulls
        ''' in its file's text here, unlike Word.
        ''' </summary>
        Public Sub Update()
        End Sub
    End Class

    Public Class FieldText
        Private ReadOnly getter As Func(Of String)
        Private ReadOnly setter As Action(Of String)

        Friend Sub New(ByVal getter As Func(Of String), ByVal setter As Action(Of String))
            Me.getter = getter
            Me.setter = setter
        End Sub

        Public Property Text As String
            Get
                Return getter()
            End Get
            Set(ByVal value As String)
                setter(value)
            End Set
        End Property

        Public Overrides Function ToString() As String
            Return Text
        End Function
    End Class

    Public Class InlineShape
        Inherits Span
        Public Property FileName As String
    End Class

    Public Class Shape
        ''' <summary>
        ''' Every shape reports type 1 and a text frame whose HasText is False and whose
        ''' ContainingRange is Nothing, whatever the shape holds, where Word reports the shape's
        ''' real kind and text.
        ''' </summary>
        Public ReadOnly Property Type As Integer = 1
        Public ReadOnly Property TextFrame As New TextFrame()
    End Class

    Public Class TextFrame
        Public ReadOnly Property HasText As Boolean
        Public ReadOnly Property ContainingRange As Range
    End Class

    ' A table: its rows are the paragraphs of its span, its cells the tab-separated parts.
    Public Class Table
        Inherits Span

        Private Function Lines() As String()
            Return doc.body.ToString(spanStart, spanEnd - spanStart).TrimEnd(ControlChars.Cr).Split(ControlChars.Cr)
        End Function

        Public ReadOnly Property Rows As Counted
            Get
                Return New Counted(Lines().Length)
            End Get
        End Property

        Public ReadOnly Property Columns As Counted
            Get
                Return New Counted(Lines().Max(Function(l) l.Split(ControlChars.Tab).Length))
            End Get
        End Property

        Public Function Cell(ByVal Row As Integer, ByVal Column As Integer) As Cell
            Dim lines As String() = Me.Lines()
            Dim position As Integer = spanStart + lines.Take(Row - 1).Sum(Function(l) l.Length + 1)
            Dim cells As String() = lines(Row - 1).Split(ControlChars.Tab)
            position += cells.Take(Column - 1).Sum(Function(c) c.Length + 1)
            Return New Cell(New Range(doc, position, position + cells(Column - 1).Length))
        End Function
    End Class

    Public Class Cell
        Public ReadOnly Property Range As Range
        Public Property Width As Single
        Public Property Height As Single

        Friend Sub New(ByVal range As Range)
            Me.Range = range
        End Sub

        Public Sub [Select]()
            Range.Select()
        End Sub
    End Class

    Public Class Counted
        Public ReadOnly Property Count As Integer

        Friend Sub New(ByVal count As Integer)
            Me.Count = count
        End Sub
    End Class

    Public Class Bookmarks
        Implements IEnumerable
        Private ReadOnly doc As Document

        Friend Sub New(ByVal doc As Document)
            Me.doc = doc
        End Sub

        Public Function Add(ByVal Name As String, Optional ByVal Range As Object = Nothing) As Bookmark
            Dim r As Range = If(Range, doc.selection.Range)
            Dim b As New Bookmark With {.doc = doc, .Name = Name, .spanStart = r.Start, .spanEnd = r.End}
            doc.Edit(Sub()
                         doc.bookmarkList.RemoveAll(Function(x) String.Equals(x.Name, Name, StringComparison.OrdinalIgnoreCase))
                         doc.bookmarkList.Add(b)
                     End Sub)
            Return b
        End Function

        Public Function Exists(ByVal Name As String) As Boolean
            Return doc.bookmarkList.Any(Function(x) String.Equals(x.Name, Name, StringComparison.OrdinalIgnoreCase))
        End Function

        Default Public ReadOnly Property Item(ByVal Index As Object) As Bookmark
            Get
                If TypeOf Index Is String Then
                    Dim b As Bookmark = doc.bookmarkList.FirstOrDefault(Function(x) String.Equals(x.Name, CStr(Index), StringComparison.OrdinalIgnoreCase))
                    If b Is Nothing Then Throw New COMException("Ce signet n'existe pas.")
                    Return b
                End If
                Return doc.bookmarkList.OrderBy(Function(x) x.spanStart).ElementAt(CInt(Index) - 1)
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return doc.bookmarkList.Count
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return doc.bookmarkList.OrderBy(Function(x) x.spanStart).ToList().GetEnumerator()
        End Function
    End Class

    Public Class Fields
        Implements IEnumerable
        Private ReadOnly doc As Document
        Private ReadOnly rangeStart As Integer
        Private ReadOnly rangeEnd As Integer

        Friend Sub New(ByVal doc As Document, ByVal rangeStart As Integer, ByVal rangeEnd As Integer)
            Me.doc = doc
            Me.rangeStart = rangeStart
            Me.rangeEnd = rangeEnd
        End Sub

        Private Function Inside() As List(Of Field)
            Return doc.fieldList.Where(Function(f) f.spanStart >= rangeStart AndAlso f.spanEnd <= rangeEnd).OrderBy(Function(f) f.spanStart).ToList()
        End Function

        ' A merge field shows «NAME» until it is merged.
        Public Function Add(ByVal Range As Range, Optional ByVal Type As Object = Nothing, Optional ByVal Text As Object = Nothing, Optional ByVal PreserveFormatting As Object = Nothing) As Field
            Dim keyword As String = If(CInt(Type) = WdFieldType.wdFieldIncludeText, "INCLUDETEXT", "MERGEFIELD")
            Dim shown As String = If(keyword = "MERGEFIELD", "«" & CStr(Text) & "»", "")
            Dim f As New Field With {.doc = doc, .codeText = " " & keyword & " " & CStr(Text) & " "}
            doc.Replace(Range.Start, Range.End, shown, True)
            f.spanStart = Range.Start
            f.spanEnd = Range.Start + shown.Length
            doc.Edit(Sub() doc.fieldList.Add(f))
            doc.selection.SetRange(f.spanEnd, f.spanEnd)
            Return f
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Return Inside().Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal Index As Integer) As Field
            Get
                Return Inside()(Index - 1)
            End Get
        End Property

        ''' <summary>
        ''' An empty body: unlike Word, no field in the range has its result recomputed.
        ''' </summary>
        Public Sub Update()
        End Sub

        Public Sub Unlink()
            For Each f As Field In Inside()
                f.Unlink()
            Next
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Inside().GetEnumerator()
        End Function
    End Class

    Public Class InlineShapes
        Private ReadOnly doc As Document

        Friend Sub New(ByVal doc As Document)
            Me.doc = doc
        End Sub

        Public Function AddPicture(ByVal FileName As String, Optional ByVal LinkToFile As Object = Nothing, Optional ByVal SaveWithDocument As Object = Nothing, Optional ByVal Range As Object = Nothing) As InlineShape
            Dim at As Integer = doc.selection.Start
            doc.Replace(at, doc.selection.End, ChrW(&HFFFC), True)
            Dim picture As New InlineShape With {.doc = doc, .FileName = FileName, .spanStart = at, .spanEnd = at + 1}
            doc.Edit(Sub() doc.pictureList.Add(picture))
            Return picture
        End Function
    End Class

    Public Class Find
        Private ReadOnly doc As Document
        Public Property Text As String = ""
        Public Property Wrap As Integer
        Public Property Forward As Boolean = True
        Public Property MatchCase As Boolean

        Friend Sub New(ByVal doc As Document)
            Me.doc = doc
        End Sub

        Public Sub ClearFormatting()
        End Sub

        ' Selects the next occurrence after the selection (from the top again when Wrap is 1).
        Public Function Execute(Optional ByVal FindText As Object = Nothing) As Boolean
            If FindText IsNot Nothing Then Text = CStr(FindText)
            If Text = "" Then Return False
            Dim content As String = doc.body.ToString()
            Dim comparison As StringComparison = If(MatchCase, StringComparison.Ordinal, StringComparison.OrdinalIgnoreCase)
            ' Forward is ignored, so the search always runs toward the end of the text, where Word
            ' searches backward when Forward is False.
            Dim at As Integer = content.IndexOf(Text, doc.selection.End, comparison)
            If at < 0 AndAlso Wrap = 1 Then at = content.IndexOf(Text, comparison)
            If at < 0 Then Return False
            doc.selection.SetRange(at, at + Text.Length)
            Return True
        End Function
    End Class

    Public Class Range
        Friend ReadOnly doc As Document
        Public Property Start As Integer
        Public Property [End] As Integer

        Friend Sub New(ByVal doc As Document, ByVal rangeStart As Integer, ByVal rangeEnd As Integer)
            Me.doc = doc
            Start = rangeStart
            [End] = rangeEnd
        End Sub

        Public Property Text As String
            Get
                Return doc.body.ToString(Start, [End] - Start)
            End Get
            Set(ByVal value As String)
                doc.Replace(Start, [End], value)
                [End] = Start + value.Length
            End Set
        End Property

        Public ReadOnly Property Fields As Fields
            Get
                Return New Fields(doc, Start, [End])
            End Get
        End Property

        Public Sub [Select]()
            doc.selection.SetRange(Start, [End])
        End Sub

        ' Writes this part of the document to a file, the document itself unchanged.
        Public Sub ExportFragment(ByVal FileName As String, ByVal Format As Integer)
            ' Format is ignored: the fragment is always written in the text form above, where Word
            ' writes the format asked for.
            Document.WriteFile(FileName, doc.Fragment(Start, [End]).Serialize())
        End Sub

        Public Overrides Function ToString() As String
            Return Text
        End Function
    End Class

    Public Class Selection
        Inherits Range
        Public ReadOnly Property Font As New Font()
        Public ReadOnly Property ParagraphFormat As New ParagraphFormat()
        Public ReadOnly Property HeaderFooter As New HeaderFooter()
        Public ReadOnly Property Find As Find
        Public ReadOnly Property InlineShapes As InlineShapes

        Friend Sub New(ByVal doc As Document)
            MyBase.New(doc, 0, 0)
            Find = New Find(doc)
            InlineShapes = New InlineShapes(doc)
        End Sub

        Public ReadOnly Property Range As Range
            Get
                Return New Range(doc, Start, [End])
            End Get
        End Property

        Public Sub SetRange(ByVal Start As Integer, ByVal [End] As Integer)
            Dim length As Integer = doc.body.Length
            Me.Start = Math.Max(0, Math.Min(Start, length))
            Me.End = Math.Max(Me.Start, Math.Min([End], length))
        End Sub

        Public Sub Collapse(Optional ByVal Direction As Object = 1)
            If CInt(Direction) = 1 Then SetRange(Start, Start) Else SetRange([End], [End])
        End Sub

        ' A CR LF pair is one paragraph mark.
        Public Sub TypeText(ByVal Text As String)
            Text = Text.Replace(vbCrLf, vbCr)
            doc.Replace(Start, [End], Text, True)
            SetRange(Start + Text.Length, Start + Text.Length)
        End Sub

        Public Sub TypeParagraph()
            TypeText(vbCr)
        End Sub

        Public Sub InsertBreak(Optional ByVal Type As Object = 7)
            ' The break type is ignored: every break is one form-feed character, where Word
            ' inserts the kind of break requested, such as a section or column break.
            TypeText(vbFormFeed)
        End Sub

        Public Sub WholeStory()
            SetRange(0, doc.body.Length)
        End Sub

        ' The position a move by count units of that kind reaches from the position given.
        Private Function Moved(ByVal position As Integer, ByVal unit As Integer, ByVal count As Integer) As Integer
            Dim content As String = doc.body.ToString()
            For i As Integer = 1 To Math.Abs(count)
                Select Case unit
                    Case WdUnits.wdStory
                        position = If(count < 0, 0, content.Length)
                    Case WdUnits.wdLine, WdUnits.wdParagraph
                        Dim here As Integer = position
                        If unit = WdUnits.wdParagraph AndAlso count > 0 AndAlso doc.tableList.Any(Function(t) t.spanStart <= here AndAlso here <= t.spanEnd) Then
                            ' In a table a cell is a paragraph: to the cell's end.
                            Dim cellEnd As Integer = content.IndexOfAny({ControlChars.Tab, ControlChars.Cr}, position)
                            position = If(cellEnd < 0, content.Length, cellEnd)
                        ElseIf count < 0 Then
                            position = If(position = 0, 0, content.LastIndexOf(vbCr, Math.Max(0, position - 2)) + 1)
                        Else
                            Dim nextEnd As Integer = content.IndexOf(vbCr, position)
                            position = If(nextEnd < 0, content.Length, nextEnd + 1)
                        End If
                    Case WdUnits.wdCell
                        Dim nextCell As Integer = content.IndexOfAny({ControlChars.Tab, ControlChars.Cr}, position)
                        position = If(nextCell < 0, content.Length, nextCell + 1)
                    Case Else
                        position += Math.Sign(count)
                End Select
            Next
            Return Math.Max(0, Math.Min(position, content.Length))
        End Function

        Private Sub MoveTo(ByVal position As Integer, ByVal extend As Object)
            If extend IsNot Nothing AndAlso CInt(extend) = WdMovementType.wdExtend Then
                SetRange(Math.Min(Start, position), Math.Max(Start, position))
            Else
                SetRange(position, position)
            End If
        End Sub

        Public Function MoveLeft(Optional ByVal Unit As Object = 1, Optional ByVal Count As Object = 1, Optional ByVal Extend As Object = Nothing) As Integer
            MoveTo(Moved(Start, CInt(Unit), -CInt(Count)), Extend)
            ' The requested count is returned even when the move stopped early at the start or end
            ' of the text, where Word returns the number of units actually moved.
            Return CInt(Count)
        End Function

        Public Function MoveRight(Optional ByVal Unit As Object = 1, Optional ByVal Count As Object = 1, Optional ByVal Extend As Object = Nothing) As Integer
            Dim table As Table = doc.tableList.FirstOrDefault(Function(t) t.spanStart <= [End] AndAlso [End] <= t.spanEnd)
            If CInt(Unit) = WdUnits.wdCell AndAlso table IsNot Nothing Then
                ' The next cell's text is selected; from the last cell, a new row is added.
                For i As Integer = 1 To CInt(Count)
                    Dim nextCell As Integer = doc.body.ToString().IndexOfAny({ControlChars.Tab, ControlChars.Cr}, [End])
                    If nextCell < 0 OrElse nextCell >= table.spanEnd Then
                        nextCell = table.spanEnd
                        doc.Replace(nextCell, nextCell, vbCr & New String(ControlChars.Tab, table.Columns.Count - 1))
                    End If
                    Dim cellEnd As Integer = doc.body.ToString().IndexOfAny({ControlChars.Tab, ControlChars.Cr}, nextCell + 1)
                    SetRange(nextCell + 1, If(cellEnd < 0 OrElse cellEnd > table.spanEnd, table.spanEnd, cellEnd))
                Next
                Return CInt(Count)
            End If
            MoveTo(Moved([End], CInt(Unit), CInt(Count)), Extend)
            Return CInt(Count)
        End Function

        Public Function MoveUp(Optional ByVal Unit As Object = 5, Optional ByVal Count As Object = 1, Optional ByVal Extend As Object = Nothing) As Integer
            ' Unit is ignored and a line here is a whole paragraph, where Word moves by displayed
            ' lines.
            MoveTo(Moved(Start, WdUnits.wdLine, -CInt(Count)), Extend)
            Return CInt(Count)
        End Function

        Public Function MoveDown(Optional ByVal Unit As Object = 5, Optional ByVal Count As Object = 1, Optional ByVal Extend As Object = Nothing) As Integer
            MoveTo(Moved([End], CInt(Unit), CInt(Count)), Extend)
            Return CInt(Count)
        End Function

        Public Function HomeKey(Optional ByVal Unit As Object = 5, Optional ByVal Extend As Object = Nothing) As Integer
            Dim position As Integer = If(CInt(Unit) = WdUnits.wdStory, 0, Moved(Start + 1, WdUnits.wdLine, -1))
            If Extend IsNot Nothing AndAlso CInt(Extend) = WdMovementType.wdExtend Then SetRange(position, [End]) Else SetRange(position, position)
            Return 1
        End Function

        Public Function EndKey(Optional ByVal Unit As Object = 5, Optional ByVal Extend As Object = Nothing) As Integer
            Dim content As String = doc.body.ToString()
            Dim lineEnd As Integer = content.IndexOf(vbCr, [End])
            Dim position As Integer = If(CInt(Unit) = WdUnits.wdStory OrElse lineEnd < 0, content.Length, lineEnd)
            If Extend IsNot Nothing AndAlso CInt(Extend) = WdMovementType.wdExtend Then SetRange(Start, position) Else SetRange(position, position)
            Return 1
        End Function

        ' Deletes the selection, or count characters after it when it is empty.
        Public Function Delete(Optional ByVal Unit As Object = 1, Optional ByVal Count As Object = 1) As Integer
            ' Unit is ignored, so Count is always taken as a number of characters.
            If [End] = Start Then [End] = Math.Min(doc.body.Length, Start + CInt(Count))
            doc.Replace(Start, [End], "")
            SetRange(Start, Start)
            Return 1
        End Function

        Public Sub InsertFile(ByVal FileName As String, Optional ByVal Range As Object = Nothing, Optional ByVal ConfirmConversions As Object = Nothing, Optional ByVal Link As Object = Nothing, Optional ByVal Attachment As Object = Nothing)
            Dim text As String = File.ReadAllText(FileName)
            If text.StartsWith("{\rtf") Then
                ' Fields and bookmarks become the text form's marks.
                text = Regex.Replace(text, "\{\\field\{\\\*\\fldinst( [^}]*)\}\{\\fldrslt ?([^}]*)\}\}", "<field code=""$1"">$2</field>")
                text = Regex.Replace(Regex.Replace(text, "\{\\\*\\bkmkstart ([^}]*)\}", "<bookmark name=""$1"">"), "\{\\\*\\bkmkend [^}]*\}", "</bookmark>")
                text = RichText.FromRtf(text, vbCr)
            ElseIf {".htm", ".html"}.Contains(Path.GetExtension(FileName).ToLowerInvariant()) Then
                text = RichText.FromHtml(text, vbCr)
            End If
            Dim inserted As Document = doc.Parse(text)
            doc.Insert(Start, [End], inserted, True)
            SetRange(Start + inserted.body.Length, Start + inserted.body.Length)
        End Sub

        ' The selection goes to the system clipboard as text and as RTF.
        Public Sub Copy()
            Dim rtf As New StringBuilder("{\rtf1\ansi ")
            For Each c As Char In Text
                Select Case c
                    Case "\"c, "{"c, "}"c : rtf.Append("\" & c)
                    Case ControlChars.Cr : rtf.Append("\par ")
                    Case Else : rtf.Append(If(AscW(c) < 128, CStr(c), "\'" & Encoding.GetEncoding(1252).GetBytes({c})(0).ToString("x2")))
                End Select
            Next
            Dim data As New System.Windows.Forms.DataObject()
            data.SetText(Text.Replace(vbCr, vbCrLf), System.Windows.Forms.TextDataFormat.UnicodeText)
            data.SetText(rtf.Append("}").ToString(), System.Windows.Forms.TextDataFormat.Rtf)
            System.Windows.Forms.Clipboard.SetDataObject(data, True)
        End Sub

        ' True for wdWithInTable (12) when the selection starts inside a table.
        Public Function Information(ByVal Type As Integer) As Boolean
            ' Only type 12 is answered; every other type gives False, where Word returns the
            ' requested information, which need not be a Boolean.
            Return Type = 12 AndAlso doc.tableList.Any(Function(t) t.spanStart <= Start AndAlso Start < t.spanEnd)
        End Function

        Public Function Cells(ByVal Index As Integer) As Cell
            ' The index is ignored: the whole selection is returned as a single cell.
            Return New Cell(Range)
        End Function

        ' Cells go by tabs and rows by paragraphs: the selected text becomes the table, a paragraph
        ' following it.
        Public Function ConvertToTable(Optional ByVal Separator As Object = Nothing, Optional ByVal NumRows As Object = Nothing, Optional ByVal NumColumns As Object = Nothing, Optional ByVal InitialColumnWidth As Object = Nothing, Optional ByVal Format As Object = Nothing, Optional ByVal ApplyBorders As Object = Nothing, Optional ByVal ApplyShading As Object = Nothing, Optional ByVal ApplyFont As Object = Nothing, Optional ByVal ApplyColor As Object = Nothing, Optional ByVal ApplyHeadingRows As Object = Nothing, Optional ByVal ApplyLastRow As Object = Nothing, Optional ByVal ApplyFirstColumn As Object = Nothing, Optional ByVal ApplyLastColumn As Object = Nothing, Optional ByVal AutoFit As Object = Nothing) As Range
            ' Separator, the row and column counts, and all formatting arguments are ignored:
            ' cells always split at tabs and rows at paragraph marks.
            If [End] = doc.body.Length OrElse doc.body([End]) <> vbCr Then doc.Replace([End], [End], vbCr)
            doc.Edit(Sub() doc.tableList.Add(New Table With {.doc = doc, .spanStart = Start, .spanEnd = [End]}))
            Return Range
        End Function

        Public ReadOnly Property Fields As Fields
            Get
                Return New Fields(doc, Start, [End])
            End Get
        End Property
    End Class

    Public Class MailMerge
        Private ReadOnly doc As Document
        Private dataSource As String
        Public Property MainDocumentType As Integer = WdMailMergeMainDocType.wdNotAMergeDocument
        Public Property Destination As Integer
        Public Property SuppressBlankLines As Boolean

        Friend Sub New(ByVal doc As Document)
            Me.doc = doc
        End Sub

        Public Sub OpenDataSource(ByVal Name As String, ParamArray others() As Object)
            ' Every argument after the name is ignored, so connection, format and password
            ' settings have no effect.
            dataSource = Name
            MainDocumentType = WdMailMergeMainDocType.wdFormLetters
        End Sub

        ' One copy of the main document for each record, in a new active document.
        Public Sub Execute(Optional ByVal Pause As Object = Nothing)
            ' Pause is ignored and Destination and SuppressBlankLines are not read: the result is
            ' always a new document, where Word can also send the merge to a printer or to email
            ' and can drop blank lines.
            Dim lines As String() = File.ReadAllLines(dataSource, Encoding.Default).Where(Function(l) l <> "").ToArray()
            Dim separator As Char = If(lines(0).Contains(vbTab), ControlChars.Tab, If(lines(0).Contains("|"), "|"c, ";"c))
            Dim names As String() = lines(0).Split(separator)
            Dim merged As New Document(doc.word) With {.FullName = "Lettres types" & (doc.word.Documents.Count + 1)}
            For Each record As String In lines.Skip(1)
                Dim values As String() = record.Split(separator).Select(Function(v) v.Trim(""""c)).ToArray()
                Dim copy As Document = doc.Parse(doc.Serialize())
                For Each f As Field In copy.fieldList.Where(Function(x) x.Type = WdFieldType.wdFieldMergeField).ToList()
                    Dim index As Integer = Array.FindIndex(names, Function(n) String.Equals(n.Trim(""""c), f.codeText.Trim().Split(" "c)(1), StringComparison.OrdinalIgnoreCase))
                    f.Result.Text = If(index >= 0 AndAlso index < values.Length, values(index), "")
                Next
                If merged.body.Length > 0 Then merged.Insert(merged.body.Length, merged.body.Length, merged.Parse(vbFormFeed))
                merged.Insert(merged.body.Length, merged.body.Length, copy)
            Next
            merged.fieldList.Clear()
            doc.word.Documents.Register(merged)
        End Sub
    End Class

    Public Class StoryRanges
        Implements IEnumerable
        Private ReadOnly doc As Document

        Friend Sub New(ByVal doc As Document)
            Me.doc = doc
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return New Range() {doc.Content}.GetEnumerator()
        End Function
    End Class

    Public Class Document
        Friend ReadOnly word As Application
        Friend body As New StringBuilder()
        Friend bookmarkList As New List(Of Bookmark)
        Friend fieldList As New List(Of Field)
        Friend pictureList As New List(Of InlineShape)
        Friend tableList As New List(Of Table)
        Friend ReadOnly selection As Selection
        Private ReadOnly undoStack As New Stack(Of String)

        Public Property FullName As String
        Public Property Saved As Boolean
        Public ReadOnly Property PageSetup As New PageSetup()
        Public ReadOnly Property MailMerge As MailMerge
        Public ReadOnly Property Bookmarks As Bookmarks
        Public ReadOnly Property Shapes As New List(Of Shape)

        Friend Sub New(ByVal word As Application)
            Me.word = word
            selection = New Selection(Me)
            MailMerge = New MailMerge(Me)
            Bookmarks = New Bookmarks(Me)
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return Path.GetFileName(FullName)
            End Get
        End Property

        Public ReadOnly Property Content As Range
            Get
                Return New Range(Me, 0, body.Length)
            End Get
        End Property

        Public ReadOnly Property StoryRanges As StoryRanges
            Get
                Return New StoryRanges(Me)
            End Get
        End Property

        Public ReadOnly Property Fields As Fields
            Get
                Return New Fields(Me, 0, body.Length)
            End Get
        End Property

        Public ReadOnly Property Tables As List(Of Table)
            Get
                Return tableList.OrderBy(Function(t) t.spanStart).ToList()
            End Get
        End Property

        Public Function Range(Optional ByVal Start As Object = Nothing, Optional ByVal [End] As Object = Nothing) As Range
            Return New Range(Me, If(Start Is Nothing, 0, CInt(Start)), If([End] Is Nothing, body.Length, CInt([End])))
        End Function

        Public Sub Activate()
            word.activeDoc = Me
        End Sub

        Public Sub Save()
            WriteFile(FullName, Serialize())
            Saved = True
        End Sub

        ' A file ends with the document's final paragraph mark, which is not part of its text.
        Friend Shared Sub WriteFile(ByVal fileName As String, ByVal text As String)
            File.WriteAllText(fileName, text & Environment.NewLine)
        End Sub

        Friend Shared Function ReadFile(ByVal fileName As String) As String
            Return Regex.Replace(File.ReadAllText(fileName), "\r?\n$", "")
        End Function

        Public Sub SaveAs(ByVal FileName As Object, Optional ByVal FileFormat As Object = Nothing)
            ' FileFormat is ignored: the file is always written in the text form above, whatever
            ' format is asked for.
            FullName = Path.GetFullPath(CStr(FileName))
            Save()
        End Sub

        Public Sub ExportAsFixedFormat(ByVal OutputFileName As String, ByVal ExportFormat As Integer, Optional ByVal OpenAfterExport As Boolean = False, Optional ByVal OptimizeFor As Integer = 0, Optional ByVal Range As Integer = 0, Optional ByVal From As Integer = 1, Optional ByVal [To] As Integer = 1, Optional ByVal Item As Integer = 0, Optional ByVal IncludeDocProps As Boolean = True, Optional ByVal KeepIRM As Boolean = True, Optional ByVal CreateBookmarks As Integer = 0, Optional ByVal DocStructureTags As Boolean = True, Optional ByVal BitmapMissingFonts As Boolean = True, Optional ByVal UseISO19005_1 As Boolean = False)
            ' No PDF is produced; the file holds the plain text alone, and the format, range, page
            ' and bookmark options are ignored.
            File.WriteAllText(OutputFileName, PlainText())
        End Sub

        Private Shared printed As Integer

        Public Sub PrintOut(Optional ByVal Background As Object = Nothing, Optional ByVal Append As Object = Nothing, Optional ByVal Range As Object = Nothing, Optional ByVal OutputFileName As Object = Nothing, Optional ByVal From As Object = Nothing, Optional ByVal [To] As Object = Nothing, Optional ByVal Item As Object = Nothing, Optional ByVal Copies As Object = 1, Optional ByVal Pages As Object = Nothing, Optional ByVal PageType As Object = Nothing, Optional ByVal PrintToFile As Object = Nothing, Optional ByVal Collate As Object = Nothing, Optional ByVal FileName As Object = Nothing, Optional ByVal ActivePrinterMacGX As Object = Nothing, Optional ByVal ManualDuplexPrint As Object = Nothing, Optional ByVal PrintZoomColumn As Object = Nothing, Optional ByVal PrintZoomRow As Object = Nothing, Optional ByVal PrintZoomPaperWidth As Object = Nothing, Optional ByVal PrintZoomPaperHeight As Object = Nothing)
            printed += 1
            ' Nothing reaches a printer: a text file in TEMP is written instead. Background,
            ' Range, page and collation options are ignored, and Copies is only written in the
            ' header line.
            File.WriteAllText(Path.Combine(Path.GetTempPath(), "Word-PrintOut-" & printed & ".txt"),
                              "Imprimante : " & word.ActivePrinter & ", copies : " & CStr(If(Copies, 1)) & Environment.NewLine & PlainText())
        End Sub

        Public Sub Close(Optional ByVal SaveChanges As Object = Nothing)
            ' Only SaveChanges = -1 saves, and only when the file already exists; otherwise
            ' changes are dropped with no prompt, where Word asks the user about unsaved changes
            ' when SaveChanges is not given.
            If SaveChanges IsNot Nothing AndAlso CInt(SaveChanges) = -1 AndAlso File.Exists(FullName) Then Save()
            word.Documents.Remove(Me)
            If word.activeDoc Is Me Then word.activeDoc = word.Documents.LastOrDefault()
        End Sub

        Public Sub SendMail()
            ' No mail message is opened: the plain text is written to a file in TEMP named after
            ' the document.
            File.WriteAllText(Path.Combine(Path.GetTempPath(), "Word-SendMail-" & Name & ".txt"), PlainText())
        End Sub

        ' Each step undone selects the text it brings back.
        Public Sub Undo(Optional ByVal Times As Object = 1)
            For i As Integer = 1 To CInt(Times)
                If undoStack.Count = 0 Then Exit For
                Dim before As String = body.ToString()
                Load(undoStack.Pop())
                Dim after As String = body.ToString()
                Dim same As Integer = 0
                Do While same < Math.Min(before.Length, after.Length) AndAlso before(same) = after(same)
                    same += 1
                Loop
                Dim sameEnd As Integer = 0
                Do While sameEnd < Math.Min(before.Length, after.Length) - same AndAlso before(before.Length - 1 - sameEnd) = after(after.Length - 1 - sameEnd)
                    sameEnd += 1
                Loop
                selection.SetRange(same, Math.Max(same, after.Length - sameEnd))
            Next
        End Sub

        Friend Function PlainText() As String
            Return body.ToString().Replace(vbCr, Environment.NewLine)
        End Function

        ' Any change: one undo step, and the document is no longer saved.
        Friend Sub Edit(ByVal change As Action)
            undoStack.Push(Serialize())
            change()
            Saved = False
        End Sub

        ' Replaces the text between start and end, moving the spans that follow.
        ' Text typed at the insertion point goes after a span that ends there, as in Word; text put in
        ' a span's own range stays the span's.
        Friend Sub Replace(ByVal start As Integer, ByVal finish As Integer, ByVal text As String, Optional ByVal typed As Boolean = False)
            Edit(Sub()
                     body.Remove(start, finish - start).Insert(start, text)
                     Dim shift As Integer = text.Length - (finish - start)
                     ' A bookmark, field, picture or table whose whole text is replaced goes with it.
                     Dim gone As Predicate(Of Span) = Function(s) finish > start AndAlso s.spanStart >= start AndAlso s.spanEnd <= finish AndAlso (s.spanEnd > s.spanStart OrElse (start < s.spanStart AndAlso s.spanStart < finish))
                     bookmarkList.RemoveAll(gone)
                     fieldList.RemoveAll(gone)
                     pictureList.RemoveAll(gone)
                     tableList.RemoveAll(gone)
                     For Each s As Span In Spans()
                         If typed AndAlso start = finish AndAlso s.spanStart < start AndAlso s.spanEnd = start AndAlso Not TypeOf s Is Table Then Continue For
                         If s.spanStart >= finish AndAlso s.spanStart > start Then s.spanStart += shift Else If s.spanStart > start Then s.spanStart = start
                         If s.spanEnd >= finish Then s.spanEnd += shift Else If s.spanEnd > start Then s.spanEnd = start + text.Length
                     Next
                 End Sub)
        End Sub

        ' Puts another document's text and spans in place of the text between start and end.
        Friend Sub Insert(ByVal start As Integer, ByVal finish As Integer, ByVal other As Document, Optional ByVal typed As Boolean = False)
            Replace(start, finish, other.body.ToString(), typed)
            For Each b As Bookmark In other.bookmarkList
                bookmarkList.Add(New Bookmark With {.doc = Me, .Name = b.Name, .spanStart = b.spanStart + start, .spanEnd = b.spanEnd + start})
            Next
            For Each f As Field In other.fieldList
                fieldList.Add(New Field With {.doc = Me, .codeText = f.codeText, .spanStart = f.spanStart + start, .spanEnd = f.spanEnd + start})
            Next
            For Each p As InlineShape In other.pictureList
                pictureList.Add(New InlineShape With {.doc = Me, .FileName = p.FileName, .spanStart = p.spanStart + start, .spanEnd = p.spanEnd + start})
            Next
            For Each t As Table In other.tableList
                tableList.Add(New Table With {.doc = Me, .spanStart = t.spanStart + start, .spanEnd = t.spanEnd + start})
            Next
        End Sub

        ' A new document holding the text between start and end with the spans inside it.
        Friend Function Fragment(ByVal start As Integer, ByVal finish As Integer) As Document
            Dim part As Document = Parse(Serialize())
            part.body.Remove(finish, part.body.Length - finish).Remove(0, start)
            part.bookmarkList.RemoveAll(Function(b) b.spanStart < start OrElse b.spanEnd > finish)
            part.fieldList.RemoveAll(Function(f) f.spanStart < start OrElse f.spanEnd > finish)
            part.pictureList.RemoveAll(Function(p) p.spanStart < start OrElse p.spanEnd > finish)
            part.tableList.RemoveAll(Function(t) t.spanStart < start OrElse t.spanEnd > finish)
            For Each s As Span In part.Spans()
                s.spanStart -= start
                s.spanEnd -= start
            Next
            Return part
        End Function

        Private Function Spans() As IEnumerable(Of Span)
            Return bookmarkList.Cast(Of Span)().Concat(fieldList).Concat(pictureList).Concat(tableList)
        End Function

        ' The text form described at the top of this file.
        Friend Function Serialize() As String
            Dim marks As New List(Of Tuple(Of Integer, Integer, String))
            For Each b As Bookmark In bookmarkList
                marks.Add(Tuple.Create(b.spanStart, 1, "<bookmark name=""" & b.Name & """>"))
                marks.Add(Tuple.Create(b.spanEnd, 0, "</bookmark>"))
            Next
            For Each f As Field In fieldList
                marks.Add(Tuple.Create(f.spanStart, 2, "<field code=""" & f.codeText & """>"))
                marks.Add(Tuple.Create(f.spanEnd, -1, "</field>"))
            Next
            For Each t As Table In tableList
                marks.Add(Tuple.Create(t.spanStart, 0, "<table>"))
                marks.Add(Tuple.Create(t.spanEnd, 0, "</table>"))
            Next
            Dim text As New StringBuilder()
            Dim position As Integer = 0
            For Each mark In marks.OrderBy(Function(m) m.Item1).ThenBy(Function(m) m.Item2)
                text.Append(body.ToString(position, mark.Item1 - position)).Append(mark.Item3)
                position = mark.Item1
            Next
            text.Append(body.ToString(position, body.Length - position))
            Dim pictures As New Queue(Of InlineShape)(pictureList.OrderBy(Function(p) p.spanStart))
            Return Regex.Replace(text.ToString(), ChrW(&HFFFC), Function(m) If(pictures.Count = 0, m.Value, "<picture file=""" & pictures.Dequeue().FileName & """/>")).Replace(vbCr, Environment.NewLine)
        End Function

        Friend Sub Load(ByVal text As String)
            Dim parsed As Document = Parse(text)
            body = parsed.body
            bookmarkList = parsed.bookmarkList
            fieldList = parsed.fieldList
            pictureList = parsed.pictureList
            tableList = parsed.tableList
            For Each s As Span In Spans()
                s.doc = Me
            Next
        End Sub

        Friend Function Parse(ByVal text As String) As Document
            Dim parsed As New Document(word)
            Dim open As New Stack(Of Span)
            Dim position As Integer = 0
            text = text.Replace(vbCrLf, vbCr).Replace(vbLf, vbCr)
            For Each m As Match In Regex.Matches(text, "<bookmark name=""([^""]*)"">|</bookmark>|<field code=""([^""]*)"">|</field>|<picture file=""([^""]*)""/>|<table>|</table>")
                parsed.body.Append(text, position, m.Index - position)
                position = m.Index + m.Length
                Dim here As Integer = parsed.body.Length
                If m.Value.StartsWith("<bookmark") Then
                    open.Push(New Bookmark With {.doc = parsed, .Name = m.Groups(1).Value, .spanStart = here})
                ElseIf m.Value.StartsWith("<field") Then
                    open.Push(New Field With {.doc = parsed, .codeText = m.Groups(2).Value, .spanStart = here})
                ElseIf m.Value = "<table>" Then
                    open.Push(New Table With {.doc = parsed, .spanStart = here})
                ElseIf m.Value.StartsWith("<picture") Then
                    parsed.body.Append(ChrW(&HFFFC))
                    parsed.pictureList.Add(New InlineShape With {.doc = parsed, .FileName = m.Groups(3).Value, .spanStart = here, .spanEnd = here + 1})
                ElseIf open.Count > 0 Then
                    Dim s As Span = open.Pop()
                    s.spanEnd = here
                    If TypeOf s Is Bookmark Then parsed.bookmarkList.Add(CType(s, Bookmark))
                    If TypeOf s Is Field Then parsed.fieldList.Add(CType(s, Field))
                    If TypeOf s Is Table Then parsed.tableList.Add(CType(s, Table))
                End If
            Next
            parsed.body.Append(text, position, text.Length - position)
            Return parsed
        End Function
    End Class

End Namespace
