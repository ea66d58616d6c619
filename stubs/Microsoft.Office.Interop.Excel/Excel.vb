' Stand-in for Excel and its automation library (Microsoft.Office.Interop.Excel), a host program
' that can't be had here: only the types and members that Prisalia calls. Its workbook is a plain
' model, sheets of cells (a value or an R1C1 formula each) and named ranges, read and written by
' Workbooks.Open/Add and SaveAs as a text file:
'   [Feuille NAME]          then one line a row, its cells separated by tabs,
'   [Noms]                  then one line a name: NAME=SHEET!R1C1:R2C2.
' Any other file opens as delimited text (";" by default, or the delimiter given), as OpenText,
' QueryTables and TextToColumns read it. While Visible is True the application shows a window
' titled with its Caption; other window members keep what they are given.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Text.RegularExpressions

Namespace Microsoft.Office.Interop.Excel

    Public Enum XlTextQualifier
        xlTextQualifierDoubleQuote = 1
        xlTextQualifierNone = -4142
    End Enum

    Public Enum XlTextParsingType
        xlDelimited = 1
    End Enum

    Public Enum XlWindowState
        xlMaximized = -4137
        xlMinimized = -4140
        xlNormal = -4143
    End Enum

    <ProgId("Excel.Application")>
    Public Class Application
        Public ReadOnly Property Workbooks As New Workbooks(Me)
        Public Property WindowState As Integer
        Public Property ScreenUpdating As Boolean = True
        Public Property DisplayAlerts As Boolean = True
        Public ReadOnly Property Version As String = "16.0"
        ''' <summary>
        ''' Read-only and fixed in this stub, while Excel lets Caption be set to change its title
        ''' bar.
        ''' </summary>
        Public ReadOnly Property Caption As String = "Excel"
        Public Property Title As String
        Friend activeBook As Workbook

        ' The Excel instances started, as the running object table would show them to another
        ' program (GetObject); a user's view of what the code left open.
        Public Shared ReadOnly Running As New List(Of Application)

        Public Sub New()
            Running.Add(Me)
        End Sub

        ' Excel's window, titled with its Caption, shown while Visible is True.
        Private window As Windows.Forms.Form

        Public Property Visible As Boolean
            Get
                Return window IsNot Nothing AndAlso Not window.IsDisposed AndAlso window.Visible
            End Get
            Set(ByVal value As Boolean)
                If value AndAlso (window Is Nothing OrElse window.IsDisposed) Then window = New Windows.Forms.Form With {.Text = Caption, .ShowInTaskbar = False}
                If window IsNot Nothing AndAlso Not window.IsDisposed Then window.Visible = value
            End Set
        End Property

        Public ReadOnly Property Application As Application
            Get
                Return Me
            End Get
        End Property

        Public ReadOnly Property ActiveWorkbook As Workbook
            Get
                Return activeBook
            End Get
        End Property

        Public ReadOnly Property ActiveSheet As Worksheet
            Get
                ' With no workbook open this stub throws a NullReferenceException, unlike Excel,
                ' whose ActiveSheet then gives Nothing.
                Return activeBook.ActiveSheet
            End Get
        End Property

        Public ReadOnly Property Sheets As Sheets
            Get
                Return activeBook.Sheets
            End Get
        End Property

        Public ReadOnly Property Names As Names
            Get
                Return activeBook.Names
            End Get
        End Property

        Public ReadOnly Property Selection As Range
            Get
                Return ActiveSheet.selected
            End Get
        End Property

        Public ReadOnly Property ActiveCell As Range
            Get
                Dim s As Range = ActiveSheet.selected
                Return New Range(s.sheet, s.Row, s.Column, s.Row, s.Column)
            End Get
        End Property

        Public Function Range(ByVal Cell1 As Object, Optional ByVal Cell2 As Object = Nothing) As Range
            Return ActiveSheet.Range(Cell1, Cell2)
        End Function

        Public Function Cells(ByVal RowIndex As Integer, ByVal ColumnIndex As Integer) As Range
            Return ActiveSheet.Cells(RowIndex, ColumnIndex)
        End Function

        ''' <summary>
        ''' Quit here only drops the workbooks, with no prompt, and the instance stays in Running;
        ''' Excel ends itself, prompting for unsaved books while DisplayAlerts is True.
        ''' </summary>
        Public Sub Quit()
            Workbooks.Clear()
            activeBook = Nothing
        End Sub
    End Class

    <ProgId("excel.application")>
    Public Class LowerCaseApplication
        Inherits Application
    End Class

    Public Class Workbooks
        Inherits List(Of Workbook)
        Private ReadOnly excel As Application

        Friend Sub New(ByVal excel As Application)
            Me.excel = excel
        End Sub

        Default Public Shadows ReadOnly Property Item(ByVal Index As Object) As Workbook
            Get
                If TypeOf Index Is String Then Return Me.First(Function(b) String.Equals(b.Name, CStr(Index), StringComparison.OrdinalIgnoreCase))
                Return MyBase.Item(CInt(Index) - 1)
            End Get
        End Property

        Public Overloads Function Add(Optional ByVal Template As Object = Nothing) As Workbook
            Dim book As New Workbook(excel)
            If Template IsNot Nothing AndAlso CStr(Template) <> "" Then
                book.Load(CStr(Template), ";")
                book.FullName = Path.GetFileNameWithoutExtension(CStr(Template)) & "1"
            Else
                book.Sheets.Add("Feuil1")
                book.FullName = "Classeur" & (Count + 1)
            End If
            Return Register(book)
        End Function

        Public Function Open(ByVal Filename As String, Optional ByVal UpdateLinks As Object = Nothing, Optional ByVal [ReadOnly] As Object = Nothing, Optional ByVal Format As Object = Nothing, Optional ByVal Password As Object = Nothing, Optional ByVal WriteResPassword As Object = Nothing, Optional ByVal IgnoreReadOnlyRecommended As Object = Nothing, Optional ByVal Origin As Object = Nothing, Optional ByVal Delimiter As Object = Nothing) As Workbook
            Dim book As New Workbook(excel) With {.FullName = Path.GetFullPath(Filename)}
            ' Only Format 2 (commas) is told apart, any other giving semicolons, and a Delimiter
            ' wins over Format; in Excel, Delimiter counts only with Format 6. ReadOnly and
            ' Password are ignored here.
            book.Load(Filename, If(Delimiter Is Nothing, If(CInt(If(Format, 0)) = 2, ",", ";"), CStr(Delimiter)))
            book.Saved = True
            Return Register(book)
        End Function

        Public Sub OpenText(ByVal Filename As String, Optional ByVal Origin As Object = Nothing, Optional ByVal StartRow As Object = Nothing, Optional ByVal DataType As Object = Nothing, Optional ByVal TextQualifier As Object = Nothing, Optional ByVal ConsecutiveDelimiter As Object = Nothing, Optional ByVal Tab As Object = Nothing, Optional ByVal Semicolon As Object = Nothing, Optional ByVal Comma As Object = Nothing, Optional ByVal Space As Object = Nothing, Optional ByVal Other As Object = Nothing, Optional ByVal OtherChar As Object = Nothing, Optional ByVal FieldInfo As Object = Nothing, Optional ByVal TextVisualLayout As Object = Nothing, Optional ByVal DecimalSeparator As Object = Nothing, Optional ByVal ThousandsSeparator As Object = Nothing, Optional ByVal TrailingMinusNumbers As Object = Nothing)
            Dim book As New Workbook(excel) With {.FullName = Path.GetFullPath(Filename)}
            book.Sheets.Add(Path.GetFileNameWithoutExtension(Filename))
            ' Origin, StartRow, DataType and TextQualifier are ignored: every line is read and
            ' double quotes always group text, whereas Excel starts at StartRow and honours the
            ' qualifier.
            book.ActiveSheet.PutText(File.ReadAllText(Filename, Encoding.Default), 1, 1, Delimiters(Tab, Semicolon, Comma, Space, If(Other IsNot Nothing AndAlso CBool(Other), OtherChar, Nothing)))
            Register(book)
        End Sub

        Friend Function Register(ByVal book As Workbook) As Workbook
            MyBase.Add(book)
            excel.activeBook = book
            Return book
        End Function
    End Class

    Friend Module Text
        Public Function Delimiters(ByVal tab As Object, ByVal semicolon As Object, ByVal comma As Object, ByVal space As Object, ByVal other As Object) As String
            Dim result As String = ""
            If tab IsNot Nothing AndAlso CBool(tab) Then result &= vbTab
            If semicolon IsNot Nothing AndAlso CBool(semicolon) Then result &= ";"
            If comma IsNot Nothing AndAlso CBool(comma) Then result &= ","
            If space IsNot Nothing AndAlso CBool(space) Then result &= " "
            If other IsNot Nothing Then result &= CStr(other)
            Return result
        End Function

        ' Splits a line on the delimiters, keeping what stands between double quotes together.
        Public Function SplitLine(ByVal line As String, ByVal delimiters As String) As List(Of String)
            Dim cells As New List(Of String)
            Dim cell As New StringBuilder()
            Dim quoted As Boolean
            For Each c As Char In line
                If c = """"c Then
                    quoted = Not quoted
                ElseIf Not quoted AndAlso delimiters.IndexOf(c) >= 0 Then
                    cells.Add(cell.ToString())
                    cell.Clear()
                Else
                    cell.Append(c)
                End If
            Next
            cells.Add(cell.ToString())
            Return cells
        End Function

        ' "A1" or "$B$12" as a row and a column.
        Public Function Address(ByVal reference As String, ByRef row As Integer, ByRef column As Integer) As Boolean
            Dim m As Match = Regex.Match(reference.Replace("$", ""), "^([A-Za-z]{1,3})(\d*)$")
            If Not m.Success Then Return False
            column = 0
            For Each c As Char In m.Groups(1).Value.ToUpperInvariant()
                column = column * 26 + (AscW(c) - 64)
            Next
            row = If(m.Groups(2).Value = "", 0, CInt(m.Groups(2).Value))
            Return True
        End Function
    End Module

    Public Class Workbook
        Friend ReadOnly excel As Application
        Public ReadOnly Property Sheets As New Sheets(Me)
        Public ReadOnly Property Names As New Names(Me)
        Public Property FullName As String
        Public Property Saved As Boolean
        Friend activeSheetIndex As Integer

        Friend Sub New(ByVal excel As Application)
            Me.excel = excel
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return Path.GetFileName(FullName)
            End Get
        End Property

        Public ReadOnly Property ActiveSheet As Worksheet
            Get
                Return Sheets.list(activeSheetIndex)
            End Get
        End Property

        Public Sub Activate()
            excel.activeBook = Me
        End Sub

        Public Sub Save()
            File.WriteAllText(FullName, Serialize())
            Saved = True
        End Sub

        Public Sub SaveAs(ByVal Filename As Object, Optional ByVal FileFormat As Object = Nothing)
            FullName = Path.GetFullPath(CStr(Filename))
            Save()
        End Sub

        Public Sub SaveCopyAs(ByVal Filename As Object)
            File.WriteAllText(Path.GetFullPath(CStr(Filename)), Serialize())
        End Sub

        Public Sub Close(Optional ByVal SaveChanges As Object = Nothing)
            ' Without SaveChanges this stub closes an unsaved book with no prompt, and True saves
            ' only a book that already has a file; Excel prompts while DisplayAlerts is True and
            ' asks for a name for a book never saved.
            If SaveChanges IsNot Nothing AndAlso CBool(SaveChanges) AndAlso File.Exists(FullName) Then Save()
            excel.Workbooks.Remove(Me)
            If excel.activeBook Is Me Then excel.activeBook = excel.Workbooks.LastOrDefault()
        End Sub

        ' The text form described at the top of this file.
        Friend Function Serialize() As String
            Dim text As New StringBuilder()
            For Each sheet As Worksheet In Sheets.list
                text.AppendLine("[Feuille " & sheet.Name & "]")
                For row As Integer = 1 To sheet.LastRow
                    text.AppendLine(String.Join(vbTab, Enumerable.Range(1, sheet.LastColumn).Select(Function(column) sheet.Cell(row, column))))
                Next
            Next
            text.AppendLine("[Noms]")
            For Each n As Name In Names.list
                text.AppendLine(n.Name & "=" & n.RefersTo)
            Next
            Return text.ToString()
        End Function

        Friend Sub Load(ByVal fileName As String, ByVal delimiter As String)
            Dim content As String = File.ReadAllText(fileName, Encoding.Default)
            If Not content.StartsWith("[Feuille ") Then
                Sheets.Add(Path.GetFileNameWithoutExtension(fileName))
                Sheets.list(0).PutText(content, 1, 1, delimiter)
                Return
            End If
            Dim sheet As Worksheet = Nothing
            Dim row As Integer
            Dim inNames As Boolean
            For Each line As String In content.Replace(vbCrLf, vbLf).Split(ControlChars.Lf)
                If line.StartsWith("[Feuille ") AndAlso line.EndsWith("]") Then
                    sheet = Sheets.Add(line.Substring(9, line.Length - 10))
                    row = 0
                ElseIf line = "[Noms]" Then
                    inNames = True
                ElseIf inNames AndAlso line.Contains("=") Then
                    Names.Add(line.Substring(0, line.IndexOf("="c)), line.Substring(line.IndexOf("="c) + 1))
                ElseIf Not inNames AndAlso sheet IsNot Nothing Then
                    row += 1
                    Dim cells As String() = line.Split(ControlChars.Tab)
                    For column As Integer = 1 To cells.Length
                        sheet.Cell(row, column) = cells(column - 1)
                    Next
                End If
            Next
            activeSheetIndex = 0
        End Sub
    End Class

    Public Class Sheets
        Implements IEnumerable
        Private ReadOnly book As Workbook
        Friend ReadOnly list As New List(Of Worksheet)

        Friend Sub New(ByVal book As Workbook)
            Me.book = book
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return list.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal Index As Object) As Worksheet
            Get
                If TypeOf Index Is String Then Return list.First(Function(s) String.Equals(s.Name, CStr(Index), StringComparison.OrdinalIgnoreCase))
                Return list(CInt(Index) - 1)
            End Get
        End Property

        Public Function Add(Optional ByVal name As String = Nothing) As Worksheet
            ' Takes a name and appends the sheet without activating it; Excel's Add takes Before
            ' and After, inserts before the active sheet by default and activates the new one.
            Dim sheet As New Worksheet(book) With {.Name = If(name, "Feuil" & (list.Count + 1))}
            list.Add(sheet)
            Return sheet
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return list.GetEnumerator()
        End Function
    End Class

    Public Class Worksheet
        Friend ReadOnly book As Workbook
        Friend ReadOnly cellValues As New Dictionary(Of Tuple(Of Integer, Integer), String)
        Friend selected As Range
        Public Property Name As String
        Public ReadOnly Property QueryTables As QueryTables

        Friend Sub New(ByVal book As Workbook)
            Me.book = book
            QueryTables = New QueryTables(Me)
            selected = New Range(Me, 1, 1, 1, 1)
        End Sub

        Friend Property Cell(ByVal row As Integer, ByVal column As Integer) As String
            Get
                Dim value As String = Nothing
                cellValues.TryGetValue(Tuple.Create(row, column), value)
                Return If(value, "")
            End Get
            Set(ByVal value As String)
                Dim key = Tuple.Create(row, column)
                If String.IsNullOrEmpty(value) Then cellValues.Remove(key) Else cellValues(key) = value
                book.Saved = False
            End Set
        End Property

        Friend ReadOnly Property LastRow As Integer
            Get
                Return If(cellValues.Count = 0, 0, cellValues.Keys.Max(Function(k) k.Item1))
            End Get
        End Property

        Friend ReadOnly Property LastColumn As Integer
            Get
                Return If(cellValues.Count = 0, 0, cellValues.Keys.Max(Function(k) k.Item2))
            End Get
        End Property

        ' Puts delimited text in the cells, a line a row, from the given cell on.
        Friend Sub PutText(ByVal content As String, ByVal firstRow As Integer, ByVal firstColumn As Integer, ByVal delimiters As String)
            Dim row As Integer = firstRow
            For Each line As String In content.Replace(vbCrLf, vbLf).Split(ControlChars.Lf)
                If line = "" Then Continue For
                Dim cells As List(Of String) = SplitLine(line, delimiters)
                For i As Integer = 0 To cells.Count - 1
                    Cell(row, firstColumn + i) = cells(i)
                Next
                row += 1
            Next
        End Sub

        Public Sub [Select]()
            book.activeSheetIndex = book.Sheets.list.IndexOf(Me)
            book.excel.activeBook = book
        End Sub

        Public Sub Activate()
            [Select]()
        End Sub

        Public Function Cells(ByVal RowIndex As Integer, ByVal ColumnIndex As Integer) As Range
            Return New Range(Me, RowIndex, ColumnIndex, RowIndex, ColumnIndex)
        End Function

        ' A1 references, "A:A" columns, "A1:C3" areas, or the name of a range.
        Public Function Range(ByVal Cell1 As Object, Optional ByVal Cell2 As Object = Nothing) As Range
            If TypeOf Cell1 Is Range OrElse TypeOf Cell2 Is Range Then
                Dim first As Range = If(TypeOf Cell1 Is Range, CType(Cell1, Range), Range(Cell1))
                Dim last As Range = If(Cell2 Is Nothing, first, If(TypeOf Cell2 Is Range, CType(Cell2, Range), Range(Cell2)))
                Return New Range(Me, first.Row, first.Column, last.Row + last.Rows.Count - 1, last.Column + last.Columns.Count - 1)
            End If
            Dim reference As String = CStr(Cell1)
            If Cell2 IsNot Nothing Then reference &= ":" & CStr(Cell2)
            Dim parts As String() = reference.Split(":"c)
            Dim r1, c1, r2, c2 As Integer
            ' A reference without a row number is a column only in the "A:A" form.
            If (parts.Length > 1 OrElse Regex.IsMatch(reference, "\d")) AndAlso Address(parts(0), r1, c1) AndAlso Address(parts(parts.Length - 1), r2, c2) Then
                If r1 = 0 Then r1 = 1
                ' A whole column reaches only down to the sheet's last used row here, at least row
                ' 1, where Excel's "A:A" spans every row of the sheet.
                If r2 = 0 Then r2 = Math.Max(1, LastRow)
                Return New Range(Me, r1, c1, r2, c2)
            End If
            ' As in Excel, a name is reached from the sheet it refers to only.
            Dim named As Range = book.Names.Item(reference).RefersToRange
            If named.sheet IsNot Me Then Throw New COMException("La méthode Range de l'objet _Global a échoué")
            Return named
        End Function

        Public ReadOnly Property UsedRange As Range
            Get
                ' Always starts at A1 in this stub; Excel's UsedRange starts at the first used row
                ' and column.
                Return New Range(Me, 1, 1, Math.Max(1, LastRow), Math.Max(1, LastColumn))
            End Get
        End Property

        Public Function Columns(ByVal reference As String) As Range
            Return Range(reference)
        End Function
    End Class

    Public Class Range
        Friend ReadOnly sheet As Worksheet
        Public ReadOnly Property Row As Integer
        Public ReadOnly Property Column As Integer
        Private ReadOnly lastRowIndex As Integer
        Private ReadOnly lastColumnIndex As Integer

        Friend Sub New(ByVal sheet As Worksheet, ByVal row As Integer, ByVal column As Integer, ByVal lastRow As Integer, ByVal lastColumn As Integer)
            Me.sheet = sheet
            Me.Row = row
            Me.Column = column
            lastRowIndex = lastRow
            lastColumnIndex = lastColumn
        End Sub

        Public ReadOnly Property Rows As Counted
            Get
                Return New Counted(lastRowIndex - Row + 1)
            End Get
        End Property

        Public ReadOnly Property Columns As Counted
            Get
                Return New Counted(lastColumnIndex - Column + 1)
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return Rows.Count * Columns.Count
            End Get
        End Property

        Public ReadOnly Property Address As String
            Get
                Return "R" & Row & "C" & Column & ":R" & lastRowIndex & "C" & lastColumnIndex
            End Get
        End Property

        Public Property Value As Object
            Get
                ' Gives the top-left cell's text only, always a String; Excel gives a
                ' two-dimensional array for a multi-cell range and numbers as Double.
                Return sheet.Cell(Row, Column)
            End Get
            Set(ByVal v As Object)
                For r As Integer = Row To lastRowIndex
                    For c As Integer = Column To lastColumnIndex
                        sheet.Cell(r, c) = If(v Is Nothing, "", CStr(v))
                    Next
                Next
            End Set
        End Property

        Public Property FormulaR1C1 As Object
            Get
                ' Formulas are stored and returned as plain text and never calculated, so Value
                ' shows the formula too; in Excel, Value gives the calculated result.
                Return Value
            End Get
            Set(ByVal v As Object)
                Value = v
            End Set
        End Property

        Public Property Formula As Object
            Get
                Return Value
            End Get
            Set(ByVal v As Object)
                Value = v
            End Set
        End Property

        Public Function Cells(ByVal RowIndex As Integer, ByVal ColumnIndex As Integer) As Range
            Return sheet.Cells(Row + RowIndex - 1, Column + ColumnIndex - 1)
        End Function

        Public Sub [Select]()
            sheet.Select()
            sheet.selected = Me
        End Sub

        Public Sub Activate()
            [Select]()
        End Sub

        Public Sub Copy(Optional ByVal Destination As Object = Nothing)
            clipboard = Me
        End Sub

        Friend Shared clipboard As Range

        ' The last filled cell going down (-4121) from this one.
        Public Function [End](ByVal Direction As Integer) As Range
            Dim r As Integer = Row
            ' Direction is ignored. When the next cell down is empty this returns the cell itself,
            ' while Excel's xlDown skips the gap to the next filled cell, or to the sheet's last
            ' row.
            While sheet.Cell(r + 1, Column) <> ""
                r += 1
            End While
            Return sheet.Cells(r, Column)
        End Function

        ' Inserts empty rows where this range stands, shifting the cells below down.
        Public Sub Insert(Optional ByVal Shift As Object = Nothing, Optional ByVal CopyOrigin As Object = Nothing)
            Dim height As Integer = lastRowIndex - Row + 1
            ' Shift is ignored and cells in every column move down, not only the range's columns
            ' as in Excel when the range is narrower than whole rows.
            For Each key In sheet.cellValues.Keys.Where(Function(k) k.Item1 >= Row).OrderByDescending(Function(k) k.Item1).ToList()
                Dim v As String = sheet.cellValues(key)
                sheet.cellValues.Remove(key)
                sheet.cellValues(Tuple.Create(key.Item1 + height, key.Item2)) = v
            Next
            If clipboard IsNot Nothing AndAlso clipboard.sheet Is sheet Then
                For r As Integer = 0 To height - 1
                    For c As Integer = clipboard.Column To clipboard.lastColumnIndex
                        sheet.Cell(Row + r, c) = sheet.Cell(clipboard.Row + If(clipboard.Row >= Row, height, 0) + r, c)
                    Next
                Next
            End If
        End Sub

        Public ReadOnly Property EntireRow As Range
            Get
                Return New Range(sheet, Row, 1, lastRowIndex, Math.Max(1, sheet.LastColumn))
            End Get
        End Property

        ' Copies this range's cells down over the destination.
        Public Function AutoFill(ByVal Destination As Range, Optional ByVal Type As Object = Nothing) As Boolean
            For r As Integer = Destination.Row To Destination.lastRowIndex
                For c As Integer = Column To lastColumnIndex
                    ' Cells are copied as text, repeating the source rows; Excel's default fill
                    ' extends series such as 1, 2 to 3, 4 and shifts relative formulas.
                    sheet.Cell(r, c) = sheet.Cell(Row + (r - Destination.Row) Mod (lastRowIndex - Row + 1), c)
                Next
            Next
            Return True
        End Function

        ' Splits the first column's text on the delimiters into the cells from the destination on.
        Public Function TextToColumns(Optional ByVal Destination As Object = Nothing, Optional ByVal DataType As Object = Nothing, Optional ByVal TextQualifier As Object = Nothing, Optional ByVal ConsecutiveDelimiter As Object = Nothing, Optional ByVal Tab As Object = Nothing, Optional ByVal Semicolon As Object = Nothing, Optional ByVal Comma As Object = Nothing, Optional ByVal Space As Object = Nothing, Optional ByVal Other As Object = Nothing, Optional ByVal OtherChar As Object = Nothing, Optional ByVal FieldInfo As Object = Nothing) As Boolean
            Dim target As Range = If(CType(Destination, Range), Me)
            Dim lines As New List(Of String)
            ' Reads down to the sheet's last used row, past the end of this range; Excel splits
            ' only the range's own cells.
            For r As Integer = Row To Math.Max(Row, sheet.LastRow)
                lines.Add(sheet.Cell(r, Column))
            Next
            For r As Integer = 0 To lines.Count - 1
                sheet.Cell(target.Row + r, target.Column) = ""
            Next
            sheet.PutText(String.Join(vbLf, lines), target.Row, target.Column, Delimiters(Tab, Semicolon, Comma, Space, If(Other IsNot Nothing AndAlso CBool(Other), OtherChar, Nothing)))
            Return True
        End Function
    End Class

    Public Class Counted
        Public ReadOnly Property Count As Integer

        Friend Sub New(ByVal count As Integer)
            Me.Count = count
        End Sub
    End Class

    Public Class Name
        Friend book As Workbook
        Public Property Name As String
        Public Property RefersTo As String

        Public ReadOnly Property RefersToRange As Range
            Get
                Dim m As Match = Regex.Match(RefersTo, "^=?'?([^'!]*)'?!R(\d+)C(\d+)(?::R(\d+)C(\d+))?$")
                Dim sheet As Worksheet = book.Sheets(m.Groups(1).Value)
                Dim r1 As Integer = CInt(m.Groups(2).Value), c1 As Integer = CInt(m.Groups(3).Value)
                Return New Range(sheet, r1, c1, If(m.Groups(4).Success, CInt(m.Groups(4).Value), r1), If(m.Groups(5).Success, CInt(m.Groups(5).Value), c1))
            End Get
        End Property
    End Class

    Public Class Names
        Implements IEnumerable
        Private ReadOnly book As Workbook
        Friend ReadOnly list As New List(Of Name)

        Friend Sub New(ByVal book As Workbook)
            Me.book = book
        End Sub

        ' RefersTo is a range, or its address as SHEET!R1C1:R2C2.
        Public Function Add(Optional ByVal Name As String = Nothing, Optional ByVal RefersTo As Object = Nothing) As Name
            Dim reference As String
            If TypeOf RefersTo Is Range Then
                Dim r As Range = CType(RefersTo, Range)
                reference = r.sheet.Name & "!" & r.Address
            Else
                ' Kept without its leading "=", and Load and Serialize use R1C1; Excel's RefersTo
                ' reads back with "=" and in A1 style.
                reference = CStr(RefersTo).TrimStart("="c)
            End If
            list.RemoveAll(Function(n) String.Equals(n.Name, Name, StringComparison.OrdinalIgnoreCase))
            Dim added As New Name With {.book = book, .Name = Name, .RefersTo = reference}
            list.Add(added)
            Return added
        End Function

        Default Public ReadOnly Property Item(ByVal Index As Object) As Name
            Get
                If TypeOf Index Is String Then Return list.First(Function(n) String.Equals(n.Name, CStr(Index), StringComparison.OrdinalIgnoreCase))
                Return list(CInt(Index) - 1)
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return list.Count
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return list.GetEnumerator()
        End Function
    End Class

    Public Class QueryTables
        Private ReadOnly sheet As Worksheet

        Friend Sub New(ByVal sheet As Worksheet)
            Me.sheet = sheet
        End Sub

        Public Function Add(ByVal Connection As Object, ByVal Destination As Range, Optional ByVal Sql As Object = Nothing) As QueryTable
            ' The query table is not kept in the sheet's QueryTables and Sql is ignored; Excel
            ' adds it to the collection.
            Return New QueryTable With {.Connection = CStr(Connection), .Destination = Destination}
        End Function
    End Class

    ' A text file put in the sheet by Refresh; the other properties are kept and do nothing.
    Public Class QueryTable
        Public Property Connection As String
        Public Property Destination As Range
        Public Property FieldNames As Boolean
        Public Property RowNumbers As Boolean
        Public Property FillAdjacentFormulas As Boolean
        Public Property PreserveFormatting As Boolean
        Public Property RefreshOnFileOpen As Boolean
        Public Property RefreshStyle As Integer
        Public Property SavePassword As Boolean
        Public Property SaveData As Boolean
        Public Property AdjustColumnWidth As Boolean
        Public Property RefreshPeriod As Integer
        Public Property TextFilePromptOnRefresh As Boolean
        Public Property TextFileStartRow As Integer = 1
        Public Property TextFileParseType As Integer
        Public Property TextFileTextQualifier As Integer
        Public Property TextFileConsecutiveDelimiter As Boolean
        Public Property TextFileTabDelimiter As Boolean
        Public Property TextFileSemicolonDelimiter As Boolean
        Public Property TextFileCommaDelimiter As Boolean
        Public Property TextFileSpaceDelimiter As Boolean
        Public Property TextFileColumnDataTypes As Object
        Public Property TextFilePlatform As Integer
        Public Property TextFileTrailingMinusNumbers As Boolean
        Public Property Name As String

        Public Function Refresh(Optional ByVal BackgroundQuery As Object = Nothing) As Boolean
            ' Reads the path after the first ";" of the connection; the qualifier,
            ' consecutive-delimiter and parse-type settings that Excel applies are ignored, and
            ' quotes always group text.
            Dim lines As String() = File.ReadAllLines(Connection.Substring(Connection.IndexOf(";"c) + 1), Encoding.Default)
            Destination.sheet.PutText(String.Join(vbLf, lines.Skip(TextFileStartRow - 1)), Destination.Row, Destination.Column,
                                      Delimiters(TextFileTabDelimiter, TextFileSemicolonDelimiter, TextFileCommaDelimiter, TextFileSpaceDelimiter, Nothing))
            Return True
        End Function
    End Class

End Namespace
