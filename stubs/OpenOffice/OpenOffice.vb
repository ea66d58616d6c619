' Stand-in for OpenOffice reached through its automation bridge (ProgId com.sun.star.ServiceManager),
' a host program that can't be had here: only the late-bound members that Prisalia calls. One office
' (Desktop.Current) holds the documents loaded, whichever service manager loads them.
' A text document is a plain model: a text (paragraphs end with vbLf, a page break is ChrW(12)) with
' named bookmarks and user fields (a field shows its master's Content). It is read and written as
' a text file:
'   <bookmark name="NAME">text</bookmark>  marks a bookmark,
'   <field name="NAME">text</field>  a user field whose master is NAME,
'   <picture file="URL"/>  a picture (a graphic object);
'   a file without these marks is plain text; .uno:InsertDoc takes an RTF file's text without its
'   control words and groups, and an HTML file's without its tags.
' A spreadsheet is sheets of cells and named ranges, in the text form of the Excel stand-in:
'   [Feuille NAME]  then one line a row, its cells separated by tabs,
'   [Noms]          then one line a name: NAME=CONTENT.
' A .csv file (or the filter "Text - txt - csv (StarCalc)") is read with its FilterFlags: the
' separators' codes, the text delimiter's, the character set, the first line.
' .uno:SaveAs writes the document in its text form to its URL, as storeAsURL does.
' .uno:ExportDirectToPDF writes the plain text alone to its URL; .uno:Print writes it to
' "Writer-PrintOut-<n>.txt" in TEMP, after a line naming the printer and the copies. .uno:Undo
' undoes the last change to the text and selects what it brings back. Dispatch
' commands and properties with no effect on the model keep what they are given (Given) and do
' nothing else.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Text.RegularExpressions

Namespace com.sun.star

    <ProgId("com.sun.star.ServiceManager")>
    Public Class ServiceManager
        Public Function createInstance(ByVal name As String) As Object
            Select Case name
                ' Only these two services can be created and every other name throws. OpenOffice's
                ' service manager offers many more services.
                Case "com.sun.star.frame.Desktop" : Return Desktop.Current
                Case "com.sun.star.frame.DispatchHelper" : Return New DispatchHelper
            End Select
            Throw New COMException("Service inconnu : " & name)
        End Function

        Public Function getImplementationName() As String
            Return "com.sun.star.comp.stoc.OServiceManagerWrapper"
        End Function

        Public Function Bridge_GetStruct(ByVal name As String) As Object
            ' Only these two struct names are known here. The OpenOffice automation bridge builds
            ' any UNO struct by its name.
            Select Case name
                Case "com.sun.star.beans.PropertyValue" : Return New PropertyValue
                Case "com.sun.star.table.CellAddress" : Return New CellAddress
            End Select
            Throw New COMException("Structure inconnue : " & name)
        End Function
    End Class

    Public Class PropertyValue
        Public Property Name As String
        Public Property Value As Object
    End Class

    Public Class CellAddress
        Public Property Sheet As Integer
        Public Property Column As Integer
        Public Property Row As Integer
    End Class

    Public Class RangeAddress
        Public Property Sheet As Integer
        Public Property StartColumn As Integer
        Public Property StartRow As Integer
        Public Property EndColumn As Integer
        Public Property EndRow As Integer
    End Class

    Public Class Enumeration
        Private ReadOnly items As Queue(Of Object)

        Friend Sub New(ByVal items As IEnumerable)
            Me.items = New Queue(Of Object)(items.Cast(Of Object)())
        End Sub

        Public Function hasMoreElements() As Boolean
            Return items.Count > 0
        End Function

        Public Function nextElement() As Object
            ' On an empty enumeration, Queue.Dequeue throws InvalidOperationException. OpenOffice
            ' throws NoSuchElementException in that case.
            Return items.Dequeue()
        End Function
    End Class

    ' A list that is enumerated and read by position.
    Public Class Container
        Private ReadOnly items As IList

        Friend Sub New(ByVal items As IList)
            Me.items = items
        End Sub

        Public Function createEnumeration() As Enumeration
            Return New Enumeration(items)
        End Function

        Public Function getByIndex(ByVal index As Integer) As Object
            ' An index out of range gives ArgumentOutOfRangeException from the list. OpenOffice
            ' throws IndexOutOfBoundsException.
            Return items(index)
        End Function

        Public Function getCount() As Integer
            Return items.Count
        End Function
    End Class

    Public Class Desktop
        Public Shared ReadOnly Current As New Desktop
        ' The documents loaded and not closed, the last one current.
        Public ReadOnly Components As New List(Of Component)
        Friend Clipboard As List(Of List(Of String))
        Private untitled As Integer

        ''' <summary>
        ''' The target and flags arguments are ignored, so each call opens a new document.
        ''' OpenOffice uses them to choose or reuse a frame. Of the properties, only AsTemplate,
        ''' FilterName and FilterFlags are read, so Hidden leaves the window visible here.
        ''' </summary>
        Public Function loadComponentFromURL(ByVal url As String, ByVal target As String, ByVal flags As Integer, ByVal props As Object) As Object
            Dim asTemplate As Boolean = CBool(If(Component.Arg(props, "AsTemplate"), False))
            Dim filter As String = CStr(If(Component.Arg(props, "FilterName"), ""))
            Dim doc As Component
            If url.StartsWith("private:factory/") Then
                doc = If(url.EndsWith("scalc"), New SpreadsheetDocument(), CType(New TextDocument(), Component))
            Else
                Dim file As String = Component.PathOf(url)
                If Not IO.File.Exists(file) Then Throw New COMException("Fichier introuvable : " & url)
                Dim ext As String = Path.GetExtension(file).ToLowerInvariant()
                If filter.Contains("StarCalc") OrElse filter.StartsWith("calc") OrElse {".ods", ".ots", ".csv", ".xls", ".xlt", ".xlsx"}.Contains(ext) Then
                    Dim book As New SpreadsheetDocument()
                    book.Read(file, filter, CStr(If(Component.Arg(props, "FilterFlags"), "59/9/44,34,UTF8,1")))
                    doc = book
                Else
                    doc = New TextDocument()
                    doc.Read(file, filter, Nothing)
                End If
                If Not asTemplate Then doc.Location = "file:///" & file.Replace("\", "/").TrimStart("/"c) : doc.title = Path.GetFileName(file)
            End If
            If doc.title Is Nothing Then untitled += 1 : doc.title = "Sans nom " & untitled
            Components.Add(doc)
            Return doc
        End Function

        Public ReadOnly Property CurrentComponent As Object
            Get
                Return Components.LastOrDefault()
            End Get
        End Property

        Public Function getComponents() As Container
            Return New Container(Components.ToList())
        End Function

        Public Function getFrames() As Container
            Return New Container(Components.Select(Function(c) c.Frame).Reverse().ToList())
        End Function

        ''' <summary>
        ''' This only forgets the loaded documents and returns nothing. OpenOffice's terminate shuts
        ''' the office down and returns whether a listener vetoed that.
        ''' </summary>
        Public Sub Terminate()
            Components.Clear()
        End Sub
    End Class

    Public Class DispatchHelper
        ''' <summary>
        ''' The target and flags arguments are ignored and the result is always Nothing. OpenOffice
        ''' returns the result of the dispatch.
        ''' </summary>
        Public Function executeDispatch(ByVal frame As Frame, ByVal command As String, ByVal target As String, ByVal flags As Integer, ByVal props As Object) As Object
            Dim doc As Component = frame.Controller.Model
            Dim name As String = command.Replace(".uno:", "")
            doc.Given(name) = props
            If name = "SaveAs" Then doc.storeAsURL(CStr(Component.Arg(props, "URL")), props) Else doc.Dispatch(name, props)
            Return Nothing
        End Function
    End Class

    Public Class Frame
        Public ReadOnly Property Controller As Controller
        Public ReadOnly Property ContainerWindow As New Window

        Friend Sub New(ByVal controller As Controller)
            Me.Controller = controller
        End Sub

        Public ReadOnly Property Title As String
            Get
                Return Controller.Model.title & If(TypeOf Controller.Model Is SpreadsheetDocument, " - OpenOffice.org Calc", " - OpenOffice.org Writer")
            End Get
        End Property

        Public Function getPropertyValue(ByVal name As String) As Object
            Return CallByName(Me, name, CallType.Get)
        End Function

        Public Function getContainerWindow() As Window
            Return ContainerWindow
        End Function
    End Class

    Public Class Window
        Public Property Visible As Boolean = True
        Public Property PosSize As Integer()

        Public Sub setVisible(ByVal visible As Boolean)
            Me.Visible = visible
        End Sub

        ''' <summary>
        ''' The flags argument is ignored and all four values are kept. OpenOffice applies only the
        ''' parts that the PosSize flags name.
        ''' </summary>
        Public Sub setPosSize(ByVal x As Integer, ByVal y As Integer, ByVal width As Integer, ByVal height As Integer, ByVal flags As Integer)
            PosSize = {x, y, width, height}
        End Sub

        ''' <summary>
        ''' This always returns 0. OpenOffice returns the frame's native window handle for the
        ''' system type asked.
        ''' </summary>
        Public Function getWindowHandle(ByVal processId As Object, ByVal systemType As Integer) As Integer
            Return 0
        End Function
    End Class

    Public Class Controller
        Public ReadOnly Property Model As Component
        Public ReadOnly Property Frame As Frame
        Public ReadOnly Property ViewCursor As Cursor

        Friend Sub New(ByVal model As Component)
            Me.Model = model
            Frame = New Frame(Me)
            If TypeOf model Is TextDocument Then ViewCursor = New Cursor(DirectCast(model, TextDocument))
        End Sub

        Public Function getFrame() As Frame
            Return Frame
        End Function

        Public Function getViewCursor() As Cursor
            Return ViewCursor
        End Function

        ' A text range (or cursor) selects its span; a cell range becomes the spreadsheet selection.
        Public Sub [Select](ByVal what As Object)
            If TypeOf what Is TextRange Then
                Dim range As TextRange = DirectCast(what, TextRange)
                ViewCursor.SetSpan(range.StartPos, range.EndPos)
            ElseIf TypeOf what Is CellRange Then
                DirectCast(Model, SpreadsheetDocument).Selection = DirectCast(what, CellRange)
            End If
        End Sub

        Public Function getSelection() As Object
            If ViewCursor IsNot Nothing Then Return New TextRange(ViewCursor.doc, ViewCursor.StartPos, ViewCursor.EndPos)
            Return getCurrentSelection()
        End Function

        Public Function getCurrentSelection() As Object
            Return DirectCast(Model, SpreadsheetDocument).Selection
        End Function

        Public ReadOnly Property CurrentSelection As Object
            Get
                Return getCurrentSelection()
            End Get
        End Property

        Public Property ActiveSheet As Object
            Get
                Return DirectCast(Model, SpreadsheetDocument).Active
            End Get
            Set(ByVal value As Object)
                DirectCast(Model, SpreadsheetDocument).Active = value
            End Set
        End Property

        Public Sub setActiveSheet(ByVal sheet As Object)
            ActiveSheet = sheet
        End Sub
    End Class

    ' A loaded document: its place, its title, its changed flag and its view.
    Public MustInherit Class Component
        Public Property title As String
        Friend Location As String
        Private modified As Boolean
        Protected viewController As Controller
        ' What the dispatch commands were last given, by command.
        Public ReadOnly Given As New Dictionary(Of String, Object)
        Friend Printer As String = "Imprimante par défaut"

        Public ReadOnly Property CurrentController As Controller
            Get
                If viewController Is Nothing Then viewController = New Controller(Me)
                Return viewController
            End Get
        End Property

        Friend MustOverride Sub Read(ByVal file As String, ByVal filter As String, ByVal flags As String)
        Friend MustOverride Function Serialize() As String
        Friend MustOverride Sub Dispatch(ByVal command As String, ByVal props As Object)

        Friend ReadOnly Property Frame As Frame
            Get
                Return CurrentController.Frame
            End Get
        End Property

        ' The value of the property NAME in a sequence of PropertyValue.
        Friend Shared Function Arg(ByVal props As Object, ByVal name As String) As Object
            If props Is Nothing Then Return Nothing
            For Each p As Object In DirectCast(props, IEnumerable)
                If TypeOf p Is PropertyValue AndAlso String.Equals(DirectCast(p, PropertyValue).Name, name, StringComparison.OrdinalIgnoreCase) Then Return DirectCast(p, PropertyValue).Value
            Next
            Return Nothing
        End Function

        Friend Shared Function PathOf(ByVal url As String) As String
            Dim file As String = Uri.UnescapeDataString(Regex.Replace(url, "^file:/*", "", RegexOptions.IgnoreCase))
            Return If(Regex.IsMatch(file, "^[A-Za-z]:"), file, "/" & file)
        End Function

        Public Function getCurrentController() As Controller
            Return CurrentController
        End Function

        Public Function hasLocation() As Boolean
            Return Location IsNot Nothing
        End Function

        Public Function getLocation() As String
            Return If(Location, "")
        End Function

        Public Function isModified() As Boolean
            Return modified
        End Function

        Public Sub setModified(ByVal value As Boolean)
            modified = value
        End Sub

        Friend Sub Changed()
            modified = True
        End Sub

        Public Sub storeAsURL(ByVal url As String, ByVal props As Object)
            storeToURL(url, props)
            Location = "file:///" & PathOf(url).TrimStart("/"c)
            title = Path.GetFileName(PathOf(url))
        End Sub

        ''' <summary>
        ''' The props argument, FilterName included, is ignored, and the text form is always
        ''' written. OpenOffice stores the document in the format of the filter it is given.
        ''' </summary>
        Public Sub storeToURL(ByVal url As String, ByVal props As Object)
            File.WriteAllText(PathOf(url), Serialize())
            modified = False
        End Sub

        Public Sub store()
            If Location Is Nothing Then Throw New COMException("Le document n'a pas d'emplacement")
            storeToURL(Location, Nothing)
        End Sub

        ''' <summary>
        ''' Only a Name property comes back, a fixed default until the Printer command changes it.
        ''' OpenOffice also returns the paper, orientation and state properties of the printer.
        ''' </summary>
        Public Function getPrinter() As Object()
            Return {New PropertyValue With {.Name = "Name", .Value = Printer}}
        End Function

        ''' <summary>
        ''' The deliverOwnership argument is ignored and the document goes at once. In OpenOffice a
        ''' close listener can veto closing, and close then throws CloseVetoException.
        ''' </summary>
        Public Sub Close(ByVal deliverOwnership As Boolean)
            Desktop.Current.Components.Remove(Me)
        End Sub
    End Class

    ' A bookmark or a user field over a span of the text, or a picture at a place of it.
    Public Class Mark
        Friend doc As TextDocument
        Friend Name As String
        Friend Master As FieldMaster
        Friend StartPos, EndPos As Integer
        Public Property GraphicURL As String

        Friend ReadOnly Property Kind As String
            Get
                Return If(Master IsNot Nothing, "field", If(GraphicURL IsNot Nothing, "picture", "bookmark"))
            End Get
        End Property

        Public Sub setPropertyValue(ByVal name As String, ByVal value As Object)
            CallByName(Me, name, CallType.Let, CStr(value))
        End Sub

        Public Function getPropertyValue(ByVal name As String) As Object
            Return CallByName(Me, name, CallType.Get)
        End Function

        Public ReadOnly Property Anchor As TextRange
            Get
                Return New TextRange(doc, StartPos, EndPos)
            End Get
        End Property

        Public Function getAnchor() As TextRange
            Return Anchor
        End Function

        Public Function supportsService(ByVal service As String) As Boolean
            Return Master IsNot Nothing AndAlso service = "com.sun.star.text.TextField.User"
        End Function

        Public Function getTextFieldMaster() As FieldMaster
            Return Master
        End Function
    End Class

    Public Class FieldMaster
        Friend doc As TextDocument
        Public Property Name As String
        Private value As String

        Public Property Content As String
            Get
                Return value
            End Get
            Set(ByVal text As String)
                value = If(text, "")
                For Each field As Mark In doc.marks.Where(Function(m) m.Master Is Me).ToList()
                    doc.Show(field, value)
                Next
            End Set
        End Property

        Public Sub setPropertyValue(ByVal name As String, ByVal value As Object)
            CallByName(Me, name, CallType.Let, CStr(value))
        End Sub

        Public Function getPropertyValue(ByVal name As String) As Object
            Return CallByName(Me, name, CallType.Get)
        End Function
    End Class

    ' The bookmarks or the pictures of a text document, or its field masters, by name.
    Public Class NamedMarks
        Private ReadOnly doc As TextDocument
        Private ReadOnly kind As String
        Private Const Prefix As String = "com.sun.star.text.fieldmaster.User."

        Friend Sub New(ByVal doc As TextDocument, ByVal kind As String)
            Me.doc = doc
            Me.kind = kind
        End Sub

        Private Function Find(ByVal name As String) As Object
            If kind = "master" Then
                If Not name.StartsWith(Prefix, StringComparison.OrdinalIgnoreCase) Then Return Nothing
                Return doc.masters.FirstOrDefault(Function(m) m.Name = name.Substring(Prefix.Length))
            End If
            Return doc.marks.FirstOrDefault(Function(m) m.Kind = kind AndAlso m.Name = name)
        End Function

        Public Function hasByName(ByVal name As String) As Boolean
            Return Find(name) IsNot Nothing
        End Function

        Public Function getByName(ByVal name As String) As Object
            Dim found As Object = Find(name)
            ' The bridge's error 1001 (FACILITY_CONTROL) for an element that is not there.
            If found Is Nothing Then Throw New COMException("Aucun élément " & name, &H800A03E9)
            Return found
        End Function

        Public Function getElementNames() As String()
            If kind = "master" Then Return doc.masters.Select(Function(m) Prefix & m.Name).ToArray()
            Return doc.marks.Where(Function(m) m.Kind = kind).OrderBy(Function(m) m.StartPos).Select(Function(m) m.Name).ToArray()
        End Function
    End Class

    Public Class TextFields
        Private ReadOnly doc As TextDocument

        Friend Sub New(ByVal doc As TextDocument)
            Me.doc = doc
        End Sub

        Public Function createEnumeration() As Enumeration
            Return New Enumeration(doc.marks.Where(Function(m) m.Master IsNot Nothing).OrderBy(Function(m) m.StartPos).ToList())
        End Function

        Public Sub Refresh()
            For Each field As Mark In doc.marks.Where(Function(m) m.Master IsNot Nothing).ToList()
                doc.Show(field, field.Master.Content)
            Next
        End Sub
    End Class

    ' A span of a text document.
    Public Class TextRange
        Friend ReadOnly doc As TextDocument
        Friend StartPos, EndPos As Integer

        Friend Sub New(ByVal doc As TextDocument, ByVal startPos As Integer, ByVal endPos As Integer)
            Me.doc = doc
            Me.StartPos = Math.Max(0, Math.Min(startPos, doc.body.Length))
            Me.EndPos = Math.Max(Me.StartPos, Math.Min(endPos, doc.body.Length))
        End Sub

        Public Property [String] As String
            Get
                Dim first As Integer = Math.Min(StartPos, doc.body.Length)
                Return doc.body.Substring(first, Math.Min(EndPos, doc.body.Length) - first)
            End Get
            Set(ByVal value As String)
                doc.Edit(StartPos, EndPos, value)
                EndPos = StartPos + If(value, "").Length
            End Set
        End Property

        Public Function getString() As String
            Return [String]
        End Function

        Public Sub setString(ByVal value As String)
            [String] = value
        End Sub

        Public ReadOnly Property Start As TextRange
            Get
                Return New TextRange(doc, StartPos, StartPos)
            End Get
        End Property

        Public ReadOnly Property [End] As TextRange
            Get
                Return New TextRange(doc, EndPos, EndPos)
            End Get
        End Property

        Public Function getStart() As TextRange
            Return Start
        End Function
    End Class

    ' A text cursor or the view cursor: a selection from Anchor to Position.
    Public Class Cursor
        Inherits TextRange
        Private anchorPos, position As Integer
        Public Property BreakType As Object = "0"
        Public Property PageStyleName As String = "Standard"

        Friend Sub New(ByVal doc As TextDocument)
            MyBase.New(doc, 0, 0)
        End Sub

        Friend Sub SetSpan(ByVal fromPos As Integer, ByVal toPos As Integer)
            anchorPos = Math.Max(0, Math.Min(fromPos, doc.body.Length))
            position = Math.Max(0, Math.Min(toPos, doc.body.Length))
            StartPos = Math.Min(anchorPos, position)
            EndPos = Math.Max(anchorPos, position)
        End Sub

        ' Follows an edit that replaced startPos to endPos with length characters: text put at
        ' the cursor goes before it.
        Friend Sub Follow(ByVal startPos As Integer, ByVal endPos As Integer, ByVal length As Integer)
            Dim map = Function(p As Integer) If(p < startPos, p, If(p >= endPos AndAlso (p > startPos OrElse startPos = endPos), p + length - (endPos - startPos), startPos + length))
            SetSpan(map(anchorPos), map(position))
        End Sub

        Private Sub MoveTo(ByVal pos As Integer, ByVal expand As Boolean)
            SetSpan(If(expand, anchorPos, pos), pos)
        End Sub

        Public Sub gotoRange(ByVal range As TextRange, ByVal expand As Boolean)
            If expand Then MoveTo(If(range.EndPos > anchorPos, range.EndPos, range.StartPos), True) Else SetSpan(range.StartPos, range.EndPos)
        End Sub

        Public Function goRight(ByVal count As Integer, ByVal expand As Boolean) As Boolean
            MoveTo(position + count, expand)
            Return True
        End Function

        ' A line is a paragraph here.
        Public Function goUp(ByVal count As Integer, ByVal expand As Boolean) As Boolean
            Dim pos As Integer = position
            For i As Integer = 1 To count
                pos = If(pos = 0, 0, doc.body.LastIndexOf(vbLf, Math.Max(0, doc.body.LastIndexOf(vbLf, pos - 1) - 1)) + 1)
            Next
            MoveTo(pos, expand)
            Return True
        End Function

        Public Sub gotoEnd(ByVal expand As Boolean)
            MoveTo(doc.body.Length, expand)
        End Sub

        Public Sub gotoStart(ByVal expand As Boolean)
            MoveTo(0, expand)
        End Sub

        ' The table cell the cursor is in; the model has no tables.
        Public ReadOnly Property Cell As Object
            Get
                Throw New COMException("Le curseur n'est pas dans un tableau")
            End Get
        End Property
    End Class

    Public Class DocumentText
        Private ReadOnly doc As TextDocument

        Friend Sub New(ByVal doc As TextDocument)
            Me.doc = doc
        End Sub

        Public Function createTextCursor() As Cursor
            Return New Cursor(doc)
        End Function

        Public Function createTextCursorByRange(ByVal range As TextRange) As Cursor
            Dim c As New Cursor(doc)
            c.SetSpan(range.StartPos, range.EndPos)
            Return c
        End Function

        Public Sub insertString(ByVal range As TextRange, ByVal text As String, ByVal absorb As Boolean)
            doc.Edit(range.StartPos, If(absorb, range.EndPos, range.StartPos), text)
        End Sub

        ' A paragraph break (0), or a page break when the view cursor's paragraph breaks after (5).
        Public Sub insertControlCharacter(ByVal range As TextRange, ByVal character As Object, ByVal absorb As Boolean)
            ' The character argument is never read, so a line break or any other control character
            ' code still gives vbLf or the page break. OpenOffice inserts the control character
            ' its code names.
            insertString(range, If(CStr(doc.CurrentController.ViewCursor.BreakType) = "5", ChrW(12), vbLf), absorb)
        End Sub

        Public Function getString() As String
            Return doc.body
        End Function
    End Class

    Public Class TextDocument
        Inherits Component
        Friend body As String = ""
        Friend ReadOnly marks As New List(Of Mark)
        Friend ReadOnly masters As New List(Of FieldMaster)
        Private Shared printed As Integer
        ' The text form before each change, for .uno:Undo.
        Private ReadOnly undoStack As New Stack(Of String)
        Private restoring As Boolean

        Private ReadOnly Property View As Cursor
            Get
                Return CurrentController.ViewCursor
            End Get
        End Property

        Public ReadOnly Property CharacterCount As Integer
            Get
                Return body.Replace(vbLf, "").Length
            End Get
        End Property

        Public ReadOnly Property Text As DocumentText
            Get
                Return New DocumentText(Me)
            End Get
        End Property

        Public Function getText() As DocumentText
            Return Text
        End Function

        Public ReadOnly Property Bookmarks As NamedMarks
            Get
                Return New NamedMarks(Me, "bookmark")
            End Get
        End Property

        Public Function getBookmarks() As NamedMarks
            Return Bookmarks
        End Function

        Public Function getTextFields() As TextFields
            Return New TextFields(Me)
        End Function

        Public Function getTextFieldMasters() As NamedMarks
            Return New NamedMarks(Me, "master")
        End Function

        Public Function getGraphicObjects() As NamedMarks
            Return New NamedMarks(Me, "picture")
        End Function

        ' Replaces the span from startPos to endPos with text. Marks after it move; a mark wholly
        ' in a replaced span goes with it; a mark that starts or ends inside it keeps the new text.
        Friend Sub Edit(ByVal startPos As Integer, ByVal endPos As Integer, ByVal text As String)
            text = If(text, "")
            If startPos = endPos AndAlso text = "" Then Return
            If Not restoring Then undoStack.Push(Serialize())
            body = body.Substring(0, startPos) & text & body.Substring(endPos)
            marks.RemoveAll(Function(m) startPos < endPos AndAlso m.StartPos >= startPos AndAlso m.EndPos <= endPos AndAlso (m.StartPos < m.EndPos OrElse m.StartPos > startPos))
            If viewController IsNot Nothing Then View.Follow(startPos, endPos, text.Length)
            Dim delta As Integer = text.Length - (endPos - startPos)
            For Each m As Mark In marks
                Dim collapsed As Boolean = m.StartPos = m.EndPos
                If m.StartPos > startPos OrElse (m.StartPos = startPos AndAlso startPos = endPos AndAlso Not collapsed) Then m.StartPos = If(m.StartPos >= endPos, m.StartPos + delta, startPos)
                If m.EndPos > startPos AndAlso Not collapsed Then m.EndPos = If(m.EndPos >= endPos, m.EndPos + delta, startPos + text.Length)
                If collapsed Then m.EndPos = m.StartPos
            Next
            Changed()
        End Sub

        ' Writes a field's text, the field staying over it.
        Friend Sub Show(ByVal field As Mark, ByVal text As String)
            marks.Remove(field)
            Edit(field.StartPos, field.EndPos, text)
            field.EndPos = field.StartPos + text.Length
            marks.Add(field)
        End Sub

        ' Replaces the view cursor's selection with text and leaves the cursor after it.
        Private Sub TypeText(ByVal text As String)
            Dim at As Integer = View.StartPos
            Edit(at, View.EndPos, text)
            View.SetSpan(at + text.Length, at + text.Length)
        End Sub

        Friend Function PlainText() As String
            Return body
        End Function

        Friend Overrides Sub Read(ByVal file As String, ByVal filter As String, ByVal flags As String)
            Dim text As String = IO.File.ReadAllText(file, Encoding.UTF8)
            If filter = "Rich Text Format" OrElse text.StartsWith("{\rtf") Then
                text = RichText.FromRtf(text, vbLf).Trim()
            ElseIf filter = "HTML (StarWriter)" OrElse {".htm", ".html"}.Contains(Path.GetExtension(file).ToLowerInvariant()) Then
                text = RichText.FromHtml(text, vbLf)
            End If
            Parse(text.Replace(vbCrLf, vbLf), 0)
        End Sub

        ' Puts the text form's text and marks at position at; returns the length of text put.
        Private Function Parse(ByVal text As String, ByVal at As Integer) As Integer
            Dim plain As New StringBuilder()
            Dim open As New Stack(Of Mark), added As New List(Of Mark)
            For Each token As Match In Regex.Matches(text, "<(bookmark|field) name=""([^""]*)"">|</(bookmark|field)>|<picture file=""([^""]*)""/>|[^<]+|<")
                If token.Groups(4).Success Then
                    added.Add(New Mark With {.doc = Me, .Name = "Image" & (marks.Count + added.Count + 1), .GraphicURL = token.Groups(4).Value, .StartPos = at + plain.Length, .EndPos = at + plain.Length})
                ElseIf token.Groups(1).Success Then
                    Dim m As New Mark With {.doc = Me, .Name = token.Groups(2).Value, .StartPos = at + plain.Length}
                    If token.Groups(1).Value = "field" Then
                        m.Master = masters.FirstOrDefault(Function(f) f.Name = m.Name)
                        If m.Master Is Nothing Then m.Master = New FieldMaster With {.doc = Me, .Name = m.Name} : masters.Add(m.Master)
                    End If
                    open.Push(m)
                ElseIf token.Groups(3).Success Then
                    Dim m As Mark = open.Pop()
                    m.EndPos = at + plain.Length
                    added.Add(m)
                Else
                    plain.Append(token.Value)
                End If
            Next
            Edit(at, at, plain.ToString())
            marks.AddRange(added)
            For Each m As Mark In added.Where(Function(x) x.Master IsNot Nothing AndAlso x.Master.Content Is Nothing)
                m.Master.Content = body.Substring(m.StartPos, m.EndPos - m.StartPos)
            Next
            Return plain.Length
        End Function

        Friend Overrides Function Serialize() As String
            Dim tag = Function(m As Mark) m.Kind
            Dim result As New StringBuilder()
            For pos As Integer = 0 To body.Length
                ' At each place: the marks that end, the empty ones, then the marks that start, the
                ' longest first.
                For Each m As Mark In marks.Where(Function(x) x.EndPos = pos AndAlso x.StartPos < pos).OrderByDescending(Function(x) x.StartPos)
                    result.Append("</" & tag(m) & ">")
                Next
                For Each m As Mark In marks.Where(Function(x) x.StartPos = pos).OrderBy(Function(x) If(x.EndPos = pos, 0, 1)).ThenByDescending(Function(x) x.EndPos)
                    If m.Kind = "picture" Then result.Append("<picture file=""" & m.GraphicURL & """/>") : Continue For
                    result.Append("<" & tag(m) & " name=""" & If(m.Master Is Nothing, m.Name, m.Master.Name) & """>" & If(m.EndPos = pos, "</" & tag(m) & ">", ""))
                Next
                If pos < body.Length Then result.Append(body(pos))
            Next
            Return result.ToString()
        End Function

        Friend Overrides Sub Dispatch(ByVal command As String, ByVal props As Object)
            Select Case command
                Case "InsertText" : TypeText(CStr(Arg(props, "Text")))
                Case "InsertPara" : TypeText(vbLf)
                Case "Delete"
                    If View.StartPos = View.EndPos Then View.SetSpan(View.StartPos, View.StartPos + 1)
                    TypeText("")
                Case "InsertBookmark"
                    Dim name As String = CStr(Arg(props, "Bookmark"))
                    marks.RemoveAll(Function(m) m.Kind = "bookmark" AndAlso m.Name = name)
                    marks.Add(New Mark With {.doc = Me, .Name = name, .StartPos = View.StartPos, .EndPos = View.EndPos})
                Case "DeleteBookmark"
                    marks.RemoveAll(Function(m) m.Kind = "bookmark" AndAlso m.Name = CStr(Arg(props, "Bookmark")))
                Case "InsertGraphic"
                    Dim at As Integer = View.StartPos
                    TypeText("")
                    marks.Add(New Mark With {.doc = Me, .Name = "Image" & (marks.Count + 1), .GraphicURL = CStr(Arg(props, "FileName")), .StartPos = at, .EndPos = at})
                Case "Undo"
                    ' The last change undone; what it brings back is selected.
                    If undoStack.Count = 0 Then Return
                    Dim before As String = body
                    restoring = True
                    marks.Clear()
                    masters.Clear()
                    body = ""
                    Parse(undoStack.Pop(), 0)
                    restoring = False
                    Dim same As Integer = 0, sameEnd As Integer = 0
                    Do While same < Math.Min(before.Length, body.Length) AndAlso before(same) = body(same)
                        same += 1
                    Loop
                    Do While sameEnd < Math.Min(before.Length, body.Length) - same AndAlso before(before.Length - 1 - sameEnd) = body(body.Length - 1 - sameEnd)
                        sameEnd += 1
                    Loop
                    View.SetSpan(same, body.Length - sameEnd)
                Case "SelectAll" : View.SetSpan(0, body.Length)
                Case "GoToStartOfDoc" : View.SetSpan(0, 0)
                Case "GoToEndOfDoc" : View.SetSpan(body.Length, body.Length)
                Case "StartOfDocumentSel" : View.gotoStart(True)
                Case "EndOfDocumentSel" : View.gotoEnd(True)
                Case "ExecuteSearch"
                    Dim wanted As String = CStr(Arg(props, "SearchItem.SearchString"))
                    ' Only SearchItem.SearchString is read: the search always runs forward from
                    ' the end of the selection, ignores case and does not wrap. OpenOffice honours
                    ' the other SearchItem properties, such as direction and case sensitivity.
                    Dim found As Integer = If(String.IsNullOrEmpty(wanted), -1, body.IndexOf(wanted, View.EndPos, StringComparison.OrdinalIgnoreCase))
                    If found >= 0 Then View.SetSpan(found, found + wanted.Length)
                Case "InsertDoc"
                    Dim inserted As New TextDocument()
                    inserted.Read(PathOf(CStr(Arg(props, "Name"))), CStr(Arg(props, "Filter")), Nothing)
                    Dim at As Integer = View.StartPos
                    Edit(at, View.EndPos, "")
                    Dim length As Integer = Parse(inserted.Serialize(), at)
                    View.SetSpan(at + length, at + length)
                Case "InsertField"
                    Dim name As String = CStr(Arg(props, "Name"))
                    Dim master As FieldMaster = masters.FirstOrDefault(Function(f) f.Name = name)
                    If master Is Nothing Then master = New FieldMaster With {.doc = Me, .Name = name} : masters.Add(master)
                    Dim content As String = CStr(If(Arg(props, "Content"), name))
                    Dim at As Integer = View.StartPos
                    TypeText(content)
                    marks.Add(New Mark With {.doc = Me, .Name = name, .Master = master, .StartPos = at, .EndPos = at + content.Length})
                    If master.Content Is Nothing Then master.Content = content
                Case "ExportDirectToPDF", "ExportToPDF"
                    ' Both commands write the plain text here, not a PDF file as OpenOffice does.
                    File.WriteAllText(PathOf(CStr(Arg(props, "URL"))), PlainText())
                Case "Printer" : Printer = CStr(Arg(props, "Printer"))
                Case "Print"
                    printed += 1
                    File.WriteAllText(Path.Combine(Path.GetTempPath(), "Writer-PrintOut-" & printed & ".txt"),
                                      "Imprimante : " & Printer & ", copies : " & CStr(If(Arg(props, "Copies"), 1)) & Environment.NewLine & PlainText())
            End Select
        End Sub
    End Class

    ' A cell, a column or a block of cells of a sheet.
    Public Class CellRange
        Friend ReadOnly sheet As Sheet
        Friend ReadOnly Address As RangeAddress

        Friend Sub New(ByVal sheet As Sheet, ByVal left As Integer, ByVal top As Integer, ByVal right As Integer, ByVal bottom As Integer)
            Me.sheet = sheet
            Address = New RangeAddress With {.Sheet = sheet.Index, .StartColumn = left, .StartRow = top, .EndColumn = right, .EndRow = bottom}
        End Sub

        Public ReadOnly Property RangeAddress As RangeAddress
            Get
                Return Address
            End Get
        End Property

        Public ReadOnly Property CellAddress As CellAddress
            Get
                Return New CellAddress With {.Sheet = Address.Sheet, .Column = Address.StartColumn, .Row = Address.StartRow}
            End Get
        End Property

        Public Property [String] As String
            Get
                Return sheet.Item(Address.StartRow, Address.StartColumn)
            End Get
            Set(ByVal value As String)
                sheet.Item(Address.StartRow, Address.StartColumn) = value
            End Set
        End Property

        Public Property Value As Object
            Get
                Dim number As Double
                Return If(Double.TryParse([String], Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, number), number, CObj(0))
            End Get
            Set(ByVal v As Object)
                [String] = Convert.ToString(v, Globalization.CultureInfo.InvariantCulture)
            End Set
        End Property

        Public Function getString() As String
            Return [String]
        End Function

        Public Sub setString(ByVal value As String)
            [String] = value
        End Sub

        Public ReadOnly Property AbsoluteName As String
            Get
                Return "$" & If(sheet.Name.Contains(" "), "'" & sheet.Name & "'", sheet.Name) & "." & Sheet.CellName(Address.StartRow, Address.StartColumn) &
                    If(Address.EndRow = Address.StartRow AndAlso Address.EndColumn = Address.StartColumn, "", ":" & Sheet.CellName(Address.EndRow, Address.EndColumn))
            End Get
        End Property

        ' The filled cells (flags ignored): one range from the first to the last filled row.
        Public Function queryContentCells(ByVal flags As Integer) As Container
            ' The rows are taken from keys with non-empty text, so a cell set to an empty string
            ' counts as unfilled here.
            Dim rows As List(Of Integer) = sheet.cells.Keys.Where(Function(k) k.Item2 >= Address.StartColumn AndAlso k.Item2 <= Address.EndColumn AndAlso sheet.cells(k) <> "").Select(Function(k) k.Item1).ToList()
            If rows.Count = 0 Then Return New Container(New List(Of CellRange))
            Return New Container(New List(Of CellRange) From {New CellRange(sheet, Address.StartColumn, rows.Min(), Address.EndColumn, rows.Max())})
        End Function

        Public Function getByName(ByVal column As String) As CellRange
            Dim index As Integer = Sheet.ColumnIndex(column)
            Return New CellRange(sheet, index, 0, index, 1048575)
        End Function
    End Class

    Public Class Sheet
        Public Property Name As String
        Friend book As SpreadsheetDocument
        Friend ReadOnly cells As New Dictionary(Of Tuple(Of Integer, Integer), String)
        Public Property LinkMode As Integer

        Friend ReadOnly Property Index As Integer
            Get
                Return book.sheetList.IndexOf(Me)
            End Get
        End Property

        Friend Property Item(ByVal row As Integer, ByVal column As Integer) As String
            Get
                Dim value As String = Nothing
                Return If(cells.TryGetValue(Tuple.Create(row, column), value), value, "")
            End Get
            Set(ByVal value As String)
                cells(Tuple.Create(row, column)) = value
                book.Changed()
            End Set
        End Property

        Friend Shared Function ColumnIndex(ByVal letters As String) As Integer
            Dim index As Integer = 0
            For Each c As Char In letters.ToUpperInvariant()
                index = index * 26 + (AscW(c) - AscW("A"c) + 1)
            Next
            Return index - 1
        End Function

        Friend Shared Function CellName(ByVal row As Integer, ByVal column As Integer) As String
            Dim letters As String = ""
            column += 1
            Do While column > 0
                letters = ChrW(AscW("A"c) + (column - 1) Mod 26) & letters
                column = (column - 1) \ 26
            Loop
            Return "$" & letters & "$" & (row + 1)
        End Function

        Public ReadOnly Property Columns As CellRange
            Get
                Return New CellRange(Me, 0, 0, 1023, 1048575)
            End Get
        End Property

        ' The rows of the used area, from A1, each an array of its cells' texts.
        Public ReadOnly Property Data As Object()
            Get
                Dim used As List(Of Tuple(Of Integer, Integer)) = cells.Keys.Where(Function(k) cells(k) <> "").ToList()
                If used.Count = 0 Then Return New Object() {}
                Return Enumerable.Range(0, used.Max(Function(k) k.Item1) + 1).Select(
                    Function(r) CObj(Enumerable.Range(0, used.Max(Function(k) k.Item2) + 1).Select(Function(c) CObj(Item(r, c))).ToArray())).ToArray()
            End Get
        End Property

        Public Function getCellByPosition(ByVal column As Integer, ByVal row As Integer) As CellRange
            Return New CellRange(Me, column, row, column, row)
        End Function

        Public Function getCellRangeByPosition(ByVal left As Integer, ByVal top As Integer, ByVal right As Integer, ByVal bottom As Integer) As CellRange
            Return New CellRange(Me, left, top, right, bottom)
        End Function

        ' A reference such as A2 or A2:C5, or the name of a range of this sheet.
        Public Function getCellRangeByName(ByVal reference As String) As CellRange
            If Not Regex.IsMatch(reference.Replace("$", ""), "^[A-Za-z]{1,3}\d+(:[A-Za-z]{1,3}\d+)?$") Then
                Dim content As String = Nothing
                If Not book.names.TryGetValue(reference, content) Then Throw New COMException("Référence inconnue : " & reference)
                Dim named As Match = Regex.Match(content, "^\$?(?:'([^']*)'|([^.]*))\.(.*)$")
                If named.Groups(1).Value & named.Groups(2).Value <> Name Then Throw New COMException("Le nom " & reference & " n'est pas sur la feuille " & Name)
                reference = named.Groups(3).Value
            End If
            Dim parts As MatchCollection = Regex.Matches(reference.Replace("$", ""), "([A-Za-z]+)(\d+)")
            Dim first As Match = parts(0), last As Match = parts(parts.Count - 1)
            Return New CellRange(Me, ColumnIndex(first.Groups(1).Value), CInt(first.Groups(2).Value) - 1, ColumnIndex(last.Groups(1).Value), CInt(last.Groups(2).Value) - 1)
        End Function

        ' Fills the sheet with the rows of a delimited text file.
        Public Sub link(ByVal url As String, ByVal sheetName As String, ByVal filter As String, ByVal options As String, ByVal mode As Integer)
            cells.Clear()
            Load(Component.PathOf(url), options)
            LinkMode = mode
        End Sub

        Public Sub setLinkMode(ByVal mode As Integer)
            LinkMode = mode
        End Sub

        ' Reads a delimited text file with CSV filter flags: separators' codes, delimiter, character set, first line.
        Friend Sub Load(ByVal file As String, ByVal flags As String)
            Dim tokens As String() = (flags & ",,,").Split(","c)
            Dim separators As Char() = tokens(0).Split("/"c).Where(Function(t) t <> "").Select(Function(t) ChrW(CInt(t))).ToArray()
            Dim quote As Char = If(tokens(1) = "", """"c, ChrW(CInt(tokens(1))))
            ' Any character-set token other than the literal UTF8 reads as code page 28591
            ' (ISO-8859-1). OpenOffice uses the character set that the token names.
            Dim encoding As Encoding = If(tokens(2) = "UTF8", Encoding.UTF8, Encoding.GetEncoding(28591))
            Dim first As Integer = If(tokens(3) = "", 1, CInt(tokens(3)))
            Dim lines As String() = IO.File.ReadAllLines(file, encoding)
            For row As Integer = first - 1 To lines.Length - 1
                Dim column As Integer = 0, value As New StringBuilder(), quoted As Boolean = False
                For Each c As Char In lines(row) & separators(0)
                    If c = quote Then
                        quoted = Not quoted
                    ElseIf Not quoted AndAlso separators.Contains(c) Then
                        If value.Length > 0 Then Item(row - first + 1, column) = value.ToString()
                        value.Clear()
                        column += 1
                    Else
                        value.Append(c)
                    End If
                Next
            Next
        End Sub
    End Class

    Public Class Sheets
        Private ReadOnly book As SpreadsheetDocument

        Friend Sub New(ByVal book As SpreadsheetDocument)
            Me.book = book
        End Sub

        Public Function hasByName(ByVal name As String) As Boolean
            Return book.sheetList.Any(Function(s) s.Name = name)
        End Function

        Public Function getByName(ByVal name As String) As Sheet
            Dim found As Sheet = book.sheetList.FirstOrDefault(Function(s) s.Name = name)
            If found Is Nothing Then Throw New COMException("Aucune feuille " & name)
            Return found
        End Function

        Public Function getByIndex(ByVal index As Integer) As Sheet
            Return book.sheetList(index)
        End Function

        Public Function getCount() As Integer
            Return book.sheetList.Count
        End Function

        Public Sub insertNewByName(ByVal name As String, ByVal position As Integer)
            book.sheetList.Insert(position, New Sheet With {.Name = name, .book = book})
        End Sub
    End Class

    Public Class NamedRange
        Public Property Name As String
        Public Property Content As String
    End Class

    Public Class NamedRanges
        Private ReadOnly book As SpreadsheetDocument

        Friend Sub New(ByVal book As SpreadsheetDocument)
            Me.book = book
        End Sub

        Public Function hasByName(ByVal name As String) As Boolean
            Return book.names.ContainsKey(name)
        End Function

        Public Sub removeByName(ByVal name As String)
            book.names.Remove(name)
        End Sub

        ''' <summary>
        ''' The position and type arguments are ignored. OpenOffice resolves relative references in
        ''' the content from position.
        ''' </summary>
        Public Sub addNewByName(ByVal name As String, ByVal content As String, ByVal position As CellAddress, ByVal type As Integer)
            If book.names.ContainsKey(name) Then Throw New COMException("Le nom existe déjà : " & name)
            book.names(name) = content
        End Sub

        Public Function getElementNames() As String()
            Return book.names.Keys.ToArray()
        End Function

        Public Function getByName(ByVal name As String) As NamedRange
            ' An unknown name throws KeyNotFoundException from the dictionary. OpenOffice throws
            ' NoSuchElementException.
            Return New NamedRange With {.Name = name, .Content = book.names(name)}
        End Function
    End Class

    Public Class SpreadsheetDocument
        Inherits Component
        Friend ReadOnly sheetList As New List(Of Sheet)
        Friend ReadOnly names As New Dictionary(Of String, String)
        Friend Active As Sheet
        Friend Selection As CellRange

        Public Sub New()
            sheetList.Add(New Sheet With {.Name = "Feuille1", .book = Me})
            Active = sheetList(0)
            Selection = Active.getCellByPosition(0, 0)
        End Sub

        Public ReadOnly Property Sheets As Sheets
            Get
                Return New Sheets(Me)
            End Get
        End Property

        Public ReadOnly Property CurrentSelection As CellRange
            Get
                Return Selection
            End Get
        End Property

        Public Function getCurrentSelection() As CellRange
            Return Selection
        End Function

        Public ReadOnly Property NamedRanges As NamedRanges
            Get
                Return New NamedRanges(Me)
            End Get
        End Property

        Friend Overrides Sub Read(ByVal file As String, ByVal filter As String, ByVal flags As String)
            Dim lines As String() = IO.File.ReadAllLines(file, Encoding.UTF8)
            If lines.Length = 0 OrElse Not lines(0).StartsWith("[Feuille ") Then
                Active.Name = Path.GetFileNameWithoutExtension(file)
                Active.Load(file, flags)
                Return
            End If
            sheetList.Clear()
            Dim sheet As Sheet = Nothing, row As Integer = 0, inNames As Boolean = False
            For Each line As String In lines
                If line.StartsWith("[Feuille ") Then
                    sheet = New Sheet With {.Name = line.Substring(9).TrimEnd("]"c), .book = Me}
                    sheetList.Add(sheet)
                    row = 0
                ElseIf line = "[Noms]" Then
                    inNames = True
                ElseIf inNames Then
                    If line.Contains("=") Then names(line.Substring(0, line.IndexOf("="c))) = line.Substring(line.IndexOf("="c) + 1)
                Else
                    Dim values As String() = line.Split(ControlChars.Tab)
                    For column As Integer = 0 To values.Length - 1
                        If values(column) <> "" Then sheet.Item(row, column) = values(column)
                    Next
                    row += 1
                End If
            Next
            Active = sheetList(0)
        End Sub

        Friend Overrides Function Serialize() As String
            Dim text As New StringBuilder()
            For Each sheet As Sheet In sheetList
                text.AppendLine("[Feuille " & sheet.Name & "]")
                If sheet.cells.Count = 0 Then Continue For
                For row As Integer = 0 To sheet.cells.Keys.Max(Function(k) k.Item1)
                    Dim last As Integer = sheet.cells.Keys.Max(Function(k) k.Item2)
                    text.AppendLine(String.Join(vbTab, Enumerable.Range(0, last + 1).Select(Function(c) sheet.Item(row, c))).TrimEnd(ControlChars.Tab))
                Next
            Next
            text.AppendLine("[Noms]")
            For Each name As KeyValuePair(Of String, String) In names
                text.AppendLine(name.Key & "=" & name.Value)
            Next
            Return text.ToString()
        End Function

        Friend Overrides Sub Dispatch(ByVal command As String, ByVal props As Object)
            Select Case command
                Case "SelectData", "SelectAll"
                    ' Both commands select from A1 to the largest row and column among all keys of
                    ' the active sheet, empty-text cells included. In OpenOffice, SelectAll takes
                    ' the whole sheet and SelectData takes the data area around the cursor.
                    If Active.cells.Count > 0 Then Selection = New CellRange(Active, 0, 0, Active.cells.Keys.Max(Function(k) k.Item2), Active.cells.Keys.Max(Function(k) k.Item1))
                Case "Copy"
                    ' The copied cell texts are kept in the Desktop, shared by all documents, and
                    ' never reach the system clipboard as they would in OpenOffice.
                    Desktop.Current.Clipboard = Enumerable.Range(Selection.Address.StartRow, Selection.Address.EndRow - Selection.Address.StartRow + 1).Select(
                        Function(r) Enumerable.Range(Selection.Address.StartColumn, Selection.Address.EndColumn - Selection.Address.StartColumn + 1).Select(Function(c) Selection.sheet.Item(r, c)).ToList()).ToList()
                Case "Paste"
                    If Desktop.Current.Clipboard Is Nothing Then Return
                    For r As Integer = 0 To Desktop.Current.Clipboard.Count - 1
                        For c As Integer = 0 To Desktop.Current.Clipboard(r).Count - 1
                            Selection.sheet.Item(Selection.Address.StartRow + r, Selection.Address.StartColumn + c) = Desktop.Current.Clipboard(r)(c)
                        Next
                    Next
                Case "GoToCell"
                    ' $SHEET.$A$1 or $A$1
                    Dim point As String = CStr(Arg(props, "ToPoint")).Replace("$", "")
                    If point.Contains(".") Then Active = Sheets.getByName(point.Substring(0, point.LastIndexOf("."c))) : point = point.Substring(point.LastIndexOf("."c) + 1)
                    Selection = Active.getCellRangeByName(point)
                Case "GoDown"
                    Selection = Active.getCellByPosition(Selection.Address.StartColumn, Selection.Address.StartRow + CInt(If(Arg(props, "By"), 1)))
                Case "InsertRows"
                    ' Empty rows in place of the selected ones, those below moving down.
                    Dim sheet As Sheet = Selection.sheet, first As Integer = Selection.Address.StartRow, count As Integer = Selection.Address.EndRow - first + 1
                    For Each key As Tuple(Of Integer, Integer) In sheet.cells.Keys.Where(Function(k) k.Item1 >= first).OrderByDescending(Function(k) k.Item1).ToList()
                        sheet.cells(Tuple.Create(key.Item1 + count, key.Item2)) = sheet.cells(key)
                        sheet.cells.Remove(key)
                    Next
                Case "AutoFill"
                    ' The selection's first row copied down to EndCell's row, its relative row references following.
                    Dim last As CellRange = Selection.sheet.getCellRangeByName(CStr(Arg(props, "EndCell")))
                    For column As Integer = Selection.Address.StartColumn To Selection.Address.EndColumn
                        Dim source As String = Selection.sheet.Item(Selection.Address.StartRow, column)
                        For row As Integer = Selection.Address.StartRow + 1 To last.Address.EndRow
                            Dim offset As Integer = row - Selection.Address.StartRow
                            Selection.sheet.Item(row, column) = If(source.StartsWith("="), Regex.Replace(source, "(?<![A-Za-z$])(\$?[A-Za-z]{1,3})(\d+)\b", Function(m) m.Groups(1).Value & (CInt(m.Groups(2).Value) + offset)), source)
                        Next
                    Next
                Case "JumpToTable"
                    Active = sheetList(CInt(Arg(props, "Nr")) - 1)
                    Selection = Active.getCellByPosition(0, 0)
            End Select
        End Sub
    End Class

End Namespace
