Imports System.Runtime.InteropServices
Imports System.Web.HttpUtility
Imports Microsoft.VisualBasic.Compatibility

Friend Class Excel
    Implements _Office

    ''' <summary>
    ''' Named constants for window states, collapse, field, move, view, selection, colour, cell,
    ''' export, page-break, header/footer and new-document codes. In this class only xlDown and the
    ''' CSV, sheet, column and type constants below are referenced by name.
    ''' </summary>
    Const wdWindowStateNormal As Short = 0
    Const wdWindowStateMaximize As Short = 1
    Const wdWindowStateMinimize As Short = 2

    Const wdCollapseStart As Short = 1

    Const wdFieldMergeField As Short = 59

    Const vwdFieldIncludeText As Short = 68

    '************* ======================================================= insertionTypeConstants

    Const wdCharacter As Short = 1
    Const wdLine As Short = 5
    Const wdStory As Short = 6

    '************* ======================================================= lettersAndCasesViewConstants

    Const wdPaneNone As Short = 0
    Const wdPrintView As Short = 3

    '************* ======================================================= selectConstants

    Const wdExtend As Short = 1

    Const wdColorRed As Short = 255

    Const wdToggle = 9999998

    Const wdCell As Short = 12

    Const wdExportFormatPDF As Short = 17
    Const wdFormatTemplate As Short = 1

    Const wdPageBreak As Short = 7

    Const wdSeekMainDocument As Short = 0
    Const wdSeekCurrentPageHeader As Short = 9
    Const wdSeekCurrentPageFooter As Short = 10

    Const wdNewBlankDocument As Short = 0

    ''' <summary>
    ''' Direction passed to Range.End in Office_InsertCSV. Starting from A2, it finds the last cell
    ''' of the contiguous filled block in column A, so that block becomes the named data range.
    ''' </summary>
    Const xlDown As Short = -4121

    '' CSV
    Private Const xlDelimited As Short = 1
    ''' <summary>
    ''' Column data-type codes for text imports. The values that Office_GetCSVTypes produces (1, 2
    ''' and 4) are the same as xlGeneralFormat, xlTextFormat and xlDMYFormat here.
    ''' </summary>
    Private Const xlDoubleQuote As Short = 1
    Private Const xlGeneralFormat As Short = 1
    Private Const xlTextFormat As Short = 2
    Private Const xlMDYFormat As Short = 3
    Private Const xlDMYFormat As Short = 4
    Private Const xlYMDFormat As Short = 5
    Private Const xlMYDFormat As Short = 6
    Private Const xlDYMFormat As Short = 7
    Private Const xlYDMFormat As Short = 8
    Private Const xlEMDFormat As Short = 9
    Private Const xlSkipColumn As Short = 10

    ''' <summary>
    ''' Office_InsertCSV looks up a worksheet by this exact name in the current workbook. If that
    ''' sheet is missing, the lookup fails and the error path returns "false".
    ''' </summary>
    Private Const NOM_ONGLET_TABLEUR_INSERTION_DONNEES As String = "DONNEES"
    ''' <summary>
    ''' Workbook-level name that Office_InsertCSV gives to the imported data cells below the header
    ''' row.
    ''' </summary>
    Private Const NOM_COLONNE_DONNEES As String = "OCOL1"

    ''' <summary>
    ''' Type names recognised in the comma-separated types list. Office_GetCSVTypes maps TypeDate
    ''' and TypeDateTime to 4 and TypeTexte to 2. Every other name, including TypeEntier, TypeReel
    ''' and TypeBooleen, maps to 1.
    ''' </summary>
    Private Const TYPE_ENTIER As String = "TypeEntier"
    Private Const TYPE_REEL As String = "TypeReel"
    Private Const TYPE_TEXTE As String = "TypeTexte"
    Private Const TYPE_BOOLEEN As String = "TypeBooleen"
    Private Const TYPE_DATE As String = "TypeDate"
    Private Const TYPE_DATETIME As String = "TypeDateTime"

    ''' <summary>
    ''' Backing field for Office_Visible. Run sets the Excel window's visibility from
    ''' myWriter.Visible, not from this field.
    ''' </summary>
    Private pVisible As Boolean

    ''' <summary>
    ''' Shared late-bound state: wExcel is the Excel Application and wDoc is the current Workbook.
    ''' Run and Office_OpenDocFromPath set them, Office_OpenCSVFromBase64 replaces wDoc, and
    ''' Office_CloseWriter clears both.
    ''' </summary>
    Dim wExcel, wDoc As Object

    Private Function Office_CloseDoc(Optional ByVal name As String = "") As Boolean Implements _Office.CloseDoc
        On Error GoTo Err_

        ' The argument 0 closes the workbook without saving changes. wDoc keeps its reference
        ' afterwards.
        wDoc.Close(0)

        Return True

Err_:
        WriteLog("Excel.Office_CloseDoc", Err.Number, Err.Description)
        Return False
    End Function

    Private Function Office_CloseWriter() As Boolean Implements _Office.CloseWriter
        On Error GoTo Err_

        If wExcel IsNot Nothing Then
            ' Quit(0) shuts down the Excel instance. Both references are then set to Nothing, so
            ' the next open has to go through Run and start or attach to Excel again.
            wExcel.Quit(0)
        End If

        wExcel = Nothing
        wDoc = Nothing

        Return True

Err_:
        WriteLog("Excel.Office_CloseWriter", Err.Number, Err.Description)
        Return False
    End Function

    Private Function Office_EditReport(ByVal breakBookmarks As Boolean, ByVal waitTime As Short, Optional ByVal saveReport As Boolean = False) As String Implements _Office.EditReport
        ' Unimplemented members log with code -1 and return the string "false". In members
        ' declared As Boolean, that string converts implicitly to False.
        WriteLog("Excel.Office_EditReport", -1, "Non implémentée.")
        Return "false"
    End Function

    Private Function Office_ExportDocToPdf(ByVal base64 As Boolean, ByVal openPdf As Boolean, Optional ByVal printer As String = "") As String Implements _Office.ExportDocToPdf
        WriteLog("Excel.Office_ExportDocToPdf", -1, "Non implémentée.")
        Return "false"
    End Function

    Private Function Office_GetBase64() As String Implements _Office.GetBase64
        On Error GoTo Err_
        Dim path, ext, t As String
        Dim i As Integer

        ' The workbook's Name, without its folder, is used both to take an extension and, below,
        ' to pick the same workbook in Office_SaveDoc.
        path = wDoc.name
        ext = ""
        If Not Vide(path) Then
            ' The extension starts at the first dot, so a name such as "a.b.xls" gives ".b.xls". A
            ' name without a dot falls back to ".xls".
            i = InStr(path, ".")
            If i > 0 Then
                ext = Mid(path, i)
            End If
        End If
        If Vide(ext) Then
            t = tempPath & CStr(CInt(1000000 * Rnd() + 1)) & ".xls"
        Else
            t = tempPath & CStr(CInt(1000000 * Rnd() + 1)) & ext
        End If
        If Not Vide(path) Then
            ' saveAs False makes Office_SaveDoc use SaveCopyAs. The open workbook keeps its own
            ' file and name while the temporary copy is written for encoding.
            Office_SaveDoc(t, False, path)
        Else
            Office_SaveDoc(t, False)
        End If

        ' The result is the Base64 text of the temporary copy as read by GetBase64File. Any error
        ' on the way returns "false" instead.
        Return GetBase64File(t)

Err_:
        WriteLog("Excel.Office_GetBase64", Err.Number, Err.Description)
        Return "false"
    End Function

    Private Function Office_GetBookmarks(Optional ByVal path As String = "") As String Implements _Office.GetBookmarks
        WriteLog("Excel.Office_GetBookmarks", -1, "Non implémentée.")
        Return "false"
    End Function

    Private Function Office_GetMergeFields(Optional ByVal path As String = "") As String Implements _Office.GetMergeFields
        WriteLog("Excel.Office_GetMergeFields", -1, "Non implémentée.")
        Return "false"
    End Function

    Private Function Office_GoToBookmark(ByVal name As String, Optional ByRef oStart As Object = Nothing) As String Implements _Office.GoToBookmark
        WriteLog("Excel.Office_GoToBookmark", -1, "Non implémentée.")
        Return "false"
    End Function

    Private Function Office_GoToMergeField(ByVal name As String) As String Implements _Office.GoToMergeField
        WriteLog("Excel.Office_GoToMergeField", -1, "Non implémentée.")
        Return "false"
    End Function

    Private Function Office_GoToText(ByVal Text As String) As String Implements _Office.GoToText
        WriteLog("Excel.Office_GoToText", -1, "Non implémentée.")
        Return "false"
    End Function

    Private Function Office_InsertBookmark(ByVal name As String, Optional ByVal columns As String = "") As Boolean Implements _Office.InsertBookmark
        WriteLog("Excel.Office_InsertBookmark", -1, "Non implémentée.")
        Return "false"
    End Function

    Private Function Office_InsertCSV(ByVal csv As String, ByVal types As String) As String Implements _Office.InsertCSV
        On Error GoTo Err_
        Dim path As String
        ' The CSV text is Base64-encoded and then written back out by Office_CreateDocFromBase64
        ' under tempPath with a .csv extension. The return value is that file path, or "false" on
        ' failure.
        path = Office_CreateDocFromBase64(Encode64(csv), "csv")
        Dim q, dble As Object
        ' Alerts and screen updates stay off during the import. Both the success path and the
        ' error handler switch them back on.
        wExcel.DisplayAlerts = False
        wExcel.ScreenUpdating = False
        Dim sheetDON As Object = wDoc.sheets(NOM_ONGLET_TABLEUR_INSERTION_DONNEES)

        On Error GoTo Err_
        ' Splitting on commas keeps only the part before any comma. For an ordinary temp path that
        ' part is the whole path, so csvs(0) is the file to import.
        Dim csvs() As String = Split(path, ",")
        Dim typesdefaut As String() = Split(types, ",")
        ' One type code per comma-separated entry of types. The order must match the CSV columns,
        ' because Excel applies the codes to the columns left to right.
        Dim dftcsv() As Short = Office_GetCSVTypes(types)

        ' The query table reads the text file into the DONNEES sheet starting at A1. With
        ' FieldNames True, the first CSV row becomes the header row.
        q = sheetDON.QueryTables.Add(Connection:="TEXT;" & csvs(0), destination:=sheetDON.range("A1"))
        With q
            .FieldNames = True
            .RowNumbers = False
            .FillAdjacentFormulas = False
            .PreserveFormatting = True
            .RefreshOnFileOpen = False
            .RefreshStyle = 1
            .SavePassword = False
            .SaveData = True
            .AdjustColumnWidth = True
            .RefreshPeriod = 0
            .TextFilePromptOnRefresh = False
            .TextFileStartRow = 1
            .TextFileParseType = 1
            .TextFileTextQualifier = 1
            .TextFileConsecutiveDelimiter = False
            .TextFileTabDelimiter = False
            ' Only the semicolon is a field separator here. Commas inside the data stay part of
            ' the cell text, unlike in Office_OpenCSVFromBase64.
            .TextFileSemicolonDelimiter = True
            .TextFileCommaDelimiter = False
            .TextFileSpaceDelimiter = False
            .TextFileColumnDataTypes = VB6.CopyArray(dftcsv)
            ' BackgroundQuery False makes Refresh finish the import before the next line runs. The
            ' range lookup below depends on the data already being in the sheet.
            .Refresh(BackgroundQuery:=False)
        End With

        ' Data rows run from A2 down to the first gap in column A. For example, a header plus 3
        ' rows with no blanks gives A2:A4.
        dble = sheetDON.range("A2", sheetDON.range("A2").End(xlDown))

        wDoc.Names.Add(name:=NOM_COLONNE_DONNEES, RefersTo:=dble)

        ' Once the query has refreshed with SaveData True, the temporary CSV file is removed.
        DeleteFiles(csvs(0))
        wExcel.DisplayAlerts = True
        wExcel.ScreenUpdating = True
        Return "true"

Err_:
        wExcel.DisplayAlerts = True
        wExcel.ScreenUpdating = True
        ' Deletes the temporary CSV written above if one was created, then reports "false".
        If Not Vide(path) Then DeleteFiles(path)
        WriteLog("Excel.Office_InsertCSV", Err.Number, Err.Description)
        Return "false"
    End Function

    Private Sub Office_InsertFile(ByRef path As String, Optional ByRef pos As Object = Nothing, Optional ByRef carriageReturn As Boolean = False) Implements _Office.InsertFile
        WriteLog("Excel.Office_InsertFile", -1, "Non implémentée.")
    End Sub

    Private Sub Office_InsertImageBase64(ByVal base64 As String, ByVal extension As String, Optional ByRef pos As Object = Nothing, Optional ByVal carriageReturn As Boolean = False) Implements _Office.InsertImageBase64
        WriteLog("Excel.Office_InsertImageBase64", -1, "Non implémentée.")
    End Sub

    Private Function Office_InsertMergeField(ByVal name As String) As Boolean Implements _Office.InsertMergeField
        WriteLog("Excel.Office_InsertMergeField", -1, "Non implémentée.")
        Return "false"
    End Function

    Private Function Office_InsertText(ByVal Text As String, Optional ByRef pos As Object = Nothing, Optional ByVal carriageReturn As Boolean = False) As Boolean Implements _Office.InsertText
        WriteLog("Excel.Office_InsertText", -1, "Non implémentée.")
        Return "false"
    End Function

    Private Sub Office_InsertTextHTML(ByRef Text As String, Optional ByRef oPos As Object = Nothing, Optional ByRef carriageReturn As Boolean = False) Implements _Office.InsertTextHTML
        WriteLog("Excel.Office_InsertTextHTML", -1, "Non implémentée.")
    End Sub

    Private Sub Office_InsertTextRTF(ByRef Text As String, Optional ByRef pos As Object = Nothing, Optional ByRef carriageReturn As Boolean = False) Implements _Office.InsertTextRTF
        WriteLog("Excel.Office_InsertTextRTF", -1, "Non implémentée.")
    End Sub

    Private Sub Office_InsertTextRTFBase64(ByRef base64 As String, Optional ByRef pos As Object = Nothing, Optional ByRef carriageReturn As Boolean = False) Implements _Office.InsertTextRTFBase64
        WriteLog("Excel.Office_InsertTextRTFBase64", -1, "Non implémentée.")
    End Sub

    Private Function Office_IsDocSaved() As String Implements _Office.IsDocSaved
        ' Always reports the document as not saved, without querying Excel.
        Return "false"
    End Function

    Private Function Office_Mailmerge(ByVal multiple As Boolean, Optional ByVal saveLetter As Boolean = False) As String Implements _Office.Mailmerge
        WriteLog("Excel.Office_Mailmerge", -1, "Non implémentée.")
        Return "false"
    End Function

    Private Function Office_MoveTo(Optional ByVal left_Renamed As Short = 0, Optional ByVal top As Short = 0) As Boolean Implements _Office.MoveTo
        WriteLog("Excel.Office_MoveTo", -1, "Non implémentée.")
        Return "false"
    End Function

    Private Function Office_MultipleMailMerge(ByVal waitTime As Short, Optional ByVal saveLetter As Boolean = False) As String Implements _Office.MultipleMailMerge
        WriteLog("Excel.Office_MultipleMailMerge", -1, "Non implémentée.")
        Return "false"
    End Function

    Private Function Office_OpenDocFromBase64(ByVal data As String, Optional ByVal pathOrType As String = "") As String Implements _Office.OpenDocFromBase64
        On Error GoTo ERR_Office_OpenDocFromBase64

        Dim path As String
        Dim tmp As Boolean

        tmp = False
        ' pathOrType chooses the file location. When it is empty, the file gets a random numbered
        ' .xls name under tempPath.
        If Vide(pathOrType) Then
            path = tempPath & CStr(CInt(1000000 * Rnd() + 1)) & ".xls"
        Else
            ' Padding with "000" keeps Mid valid for short values. Only a drive path such as
            ' "C:\x.xls", whose second and third characters are ":\", takes this branch. The data
            ' is written to that path, and tmp asks Office_OpenDocFromPath to reopen from a copy
            ' in tempPath.
            If Mid(Left(pathOrType & "000", 3), 2, 2) = ":\" Then
                tmp = True
                path = pathOrType
            ElseIf Left(pathOrType, 1) = "." Then
                path = tempPath & CStr(CInt(1000000 * Rnd() + 1)) & pathOrType
            Else
                ' A file name keeps its stem and last extension around the random number. For
                ' example, "rapport.xls" becomes tempPath & "rapport12345.xls", while "rapport"
                ' with no dot becomes "rapport12345.rapport".
                Dim t() As String = Split(pathOrType, ".")
                path = tempPath & t(0) & CStr(CInt(1000000 * Rnd() + 1)) & "." & t(UBound(t))
            End If
        End If

        ' Base64ToFile signals failure with the string "false". The jump then logs the target
        ' path, with whatever Err holds at that point.
        If Base64ToFile(path, data, "") = "false" Then GoTo ERR_Office_OpenDocFromBase64

        ' On success, this returns the "path,dir,name,ext" string from Office_OpenDocFromPath.
        Return Office_OpenDocFromPath(path, tmp)

ERR_Office_OpenDocFromBase64:
        WriteLog("Excel.Office_OpenDocFromBase64", Err.Number, Err.Description & " ; " & path)
        Return "false"
    End Function

    ''' <summary>
    ''' Writes Base64 data to a file and returns the file's path, without opening it.
    ''' Office_InsertCSV and Office_OpenCSVFromBase64 use it for their temporary CSV files.
    ''' </summary>
    Private Function Office_CreateDocFromBase64(ByVal data As String, Optional ByVal pathOrType As String = "") As String
        On Error GoTo ERR_Office_OpenDocFromBase64

        Dim path As String
        If Vide(pathOrType) Then
            path = tempPath & CStr(CInt(1000000 * Rnd() + 1)) & ".xls"
        Else
            If Mid(Left(pathOrType & "000", 3), 2, 2) = ":\" Then
                path = pathOrType
            ElseIf Left(pathOrType, 1) = "." Then
                path = tempPath & CStr(CInt(1000000 * Rnd() + 1)) & pathOrType
            Else
                ' Unlike Office_OpenDocFromBase64, a value with no leading dot is taken as a bare
                ' extension. For example, "csv" becomes tempPath & "12345.csv".
                path = tempPath & CStr(CInt(1000000 * Rnd() + 1)) & "." & pathOrType
            End If
        End If

        If Base64ToFile(path, data, "") = "false" Then GoTo ERR_Office_OpenDocFromBase64

        Return path

ERR_Office_OpenDocFromBase64:
        WriteLog("Excel.Err_Office_CreateDocFromBase64", Err.Number, Err.Description & " ; " & path)
        Return "false"
    End Function

    Private Function Office_GetCSVTypes(ByVal types As String) As Short()
        Dim typesCsv() As String = Split(types, ",")
        ' The array has one slot per entry, so it has the same length as the types list. For
        ' example, "TypeTexte,TypeDate,TypeEntier" gives {2, 4, 1}.
        Dim dftcsv(UBound(typesCsv)) As Short
        Dim i As Short
        For i = 0 To UBound(typesCsv)
            If typesCsv(i) = TYPE_DATE Or _
                typesCsv(i) = TYPE_DATETIME Then
                dftcsv(i) = 4
            ElseIf typesCsv(i) = TYPE_TEXTE Then
                dftcsv(i) = 2
            Else
                dftcsv(i) = 1
            End If
        Next

        Return VB6.CopyArray(dftcsv)
    End Function

    Private Function Office_OpenCSVFromBase64(ByVal data As String, ByVal types As String) As String Implements _Office.OpenCSVFromBase64
        On Error GoTo ERR_Office_OpenCSVFromBase64

        Dim dft As Short()
        Dim fileCSVPath As String
        Dim cPath As String
        Dim q As Object

        On Error GoTo ERR_Office_OpenCSVFromBase64

        dft = Office_GetCSVTypes(types)

        Const extCSV As String = "csv"

        ' An almost empty CSV file (one blank line) is created here to become the workbook Excel
        ' opens. The real data goes into a second temp file, cPath, and is imported into it.
        fileCSVPath = tempPath & CStr(CInt(1000000 * Rnd() + 1)) & "." & extCSV
        Dim i As Short = FreeFile()
        FileOpen(i, fileCSVPath, OpenMode.Output)
        PrintLine(i, "")
        FileClose(i)

        cPath = Office_CreateDocFromBase64(data, "csv")

        ' This call makes sure an Excel instance is running or attached before wExcel is used. The
        ' workbook is then opened again on the next line and that result is kept in wDoc.
        Office_OpenDocFromPath(fileCSVPath)

        wDoc = wExcel.Workbooks.open(fileName:=fileCSVPath, format:=2)
        Dim sheetDON As Object = wDoc.sheets(1)

        wExcel.DisplayAlerts = False
        wExcel.ScreenUpdating = False
        ' The data file is imported into the first sheet from A1, with its first row as field
        ' names and the per-column types from dft.
        q = sheetDON.QueryTables.Add(Connection:="TEXT;" & cPath, destination:=sheetDON.range("A1"))
        With q
            .FieldNames = True
            .RowNumbers = False
            .FillAdjacentFormulas = False
            .PreserveFormatting = True
            .RefreshOnFileOpen = False
            .RefreshStyle = 1
            .SavePassword = False
            .SaveData = True
            .AdjustColumnWidth = True
            .RefreshPeriod = 0
            .TextFilePromptOnRefresh = False
            .TextFileStartRow = 1
            .TextFileParseType = 1
            .TextFileTextQualifier = 1
            .TextFileConsecutiveDelimiter = False
            .TextFileTabDelimiter = False
            ' Semicolons and commas both split fields here, so either separator works in the
            ' incoming data.
            .TextFileSemicolonDelimiter = True
            .TextFileCommaDelimiter = True
            .TextFileSpaceDelimiter = False
            .TextFileColumnDataTypes = VB6.CopyArray(dft)
            .Refresh(BackgroundQuery:=False)
        End With
        wExcel.DisplayAlerts = True
        wExcel.ScreenUpdating = True

        ' Only the data file is deleted. fileCSVPath remains as the file behind the open workbook.
        DeleteFiles(cPath)

        Return "true"

ERR_Office_OpenCSVFromBase64:
        ' This check matters because the error may come before any Excel instance exists, and
        ' setting properties on Nothing would fail inside the handler.
        If wExcel IsNot Nothing Then
            wExcel.DisplayAlerts = True
            wExcel.ScreenUpdating = True
        End If
        If Not Vide(cPath) Then DeleteFiles(cPath)
        WriteLog("Excel.Err_OpenCSVFromBase64", Err.Number, Err.Description & " ; " & fileCSVPath)
        Return "false"
    End Function

    Private Function Office_OpenDocFromPath(ByVal path As String, Optional ByVal copie As Boolean = False) As String Implements _Office.OpenDocFromPath
        On Error GoTo ERR_Office_OpenDocFromPath

        Dim tab() As String
        Dim name, dir, ext, newName As String
        Dim tmp As Boolean = True

        ' Excel is started or attached only when needed. For an existing reference, reading Title
        ' tests whether the instance still answers. If that call fails, control goes to relancer,
        ' which runs Run again, and Resume clears the error state.
        If wExcel Is Nothing Then
            tmp = Run()
        Else
            On Error GoTo relancer
            Dim titre As String = wExcel.title
            GoTo suite
relancer:
            tmp = Run()
            Resume suite
suite:
            On Error GoTo ERR_Office_OpenDocFromPath
        End If

        If Not tmp Then
            Return "false"
        End If

        ' Opens the file as the current workbook. wDoc holds that workbook for later save, close
        ' and encode calls.
        wDoc = wExcel.Workbooks.open(fileName:=path, format:=5)

        If copie Then
            tab = Split(path, "\")
            ' With copie set, the workbook is saved under the same file name in tempPath, and the
            ' returned path points at that copy instead of the source.
            tmp = Office_SaveDoc(tempPath & tab(UBound(tab)), True)
            path = tempPath & tab(UBound(tab))
        Else
            tmp = True
        End If
        wDoc.Activate()

        If tmp Then

            ' Builds the result from the final path. For example, "C:\tmp\a.xls" gives
            ' "C:\tmp\a.xls,C:\tmp\,a.xls,xls".
            tab = Split(path, "\")
            name = tab(UBound(tab))
            ' dir is the path with every occurrence of the file name removed, which normally
            ' leaves the folder and its trailing backslash.
            dir = Replace(path, name, "", 1)
            tab = Split(name, ".")
            ext = tab(UBound(tab))

            Return path & "," & dir & "," & name & "," & ext
        Else
            Return "false"
        End If

ERR_Office_OpenDocFromPath:
        WriteLog("Excel.Office_OpenDocFromPath", Err.Number, Err.Description)
        Return "false"
    End Function

    Private Function Activate()
        On Error GoTo Err_
        ' GetObject with no path attaches to an Excel instance that is already running. When none
        ' is running, the call raises an error, which is logged before this returns Nothing.
        Return GetObject(, "Excel.Application")

Err_:
        WriteLog("Excel.Activate", Err.Number, Err.Description)
        Return Nothing
    End Function

    Private Function Run() As Boolean
        On Error GoTo Err_

        ' An instance that is already running is reused. A new one is created only when attaching
        ' fails, and in both cases its visibility follows myWriter.Visible.
        wExcel = Activate()
        If wExcel Is Nothing Then
            wExcel = CreateObject("Excel.Application")
            wExcel.visible = myWriter.Visible

            ' Brings the window of the newly created Excel instance to the foreground, using its
            ' caption.
            AppActivate(wExcel.Application.Caption)
        Else
            wExcel.visible = myWriter.Visible
        End If

        Return True

Err_:
        WriteLog("Excel.Run", Err.Number, Err.Description)
        Return False
    End Function

    Private Function Office_OpenDocFromUrl(ByVal url As String) As Boolean Implements _Office.OpenDocFromUrl
        On Error GoTo Err_

        Dim ext As String = Nothing
        Dim i As Short
        Dim c, ta As String

        Dim urlPath As String = Split(Split(url, "?")(0), "#")(0)
        For i = Len(urlPath) To 1 Step -1
            If Mid(urlPath, i, 1) = "/" Or Mid(urlPath, i, 1) = "\" Then Exit For
            If Mid(urlPath, i, 1) = "." Then
                ext = Mid(urlPath, i)
                Exit For
            End If
        Next

        c = tempPath & CStr(CInt(1000000 * Rnd() + 1)) & ext
        ' When Download returns False, execution falls through into the Err_ block, so a failed
        ' download is logged and the function returns False.
        If Download(url, c) Then
            Return Office_OpenDocFromPath(c) <> "false"
        End If

Err_:
        WriteLog("Excel.Office_OpenDocFromUrl", Err.Number, Err.Description)
        Return False
    End Function

    Private Function Office_PrintDoc(Optional ByVal nbCopie As Short = 1) As Boolean Implements _Office.PrintDoc
        WriteLog("Excel.Office_PrintDoc", -1, "Non implémentée.")
        Return "false"
    End Function

    Private Function Office_ReportWithBreak() As Boolean Implements _Office.ReportWithBreak
        WriteLog("Excel.Office_ReportWithBreak", -1, "Non implémentée.")
        Return "false"
    End Function

    Private Function Office_SaveDoc(Optional ByVal path As String = "", Optional ByVal saveAs As Boolean = True, Optional ByVal name As String = "") As Boolean Implements _Office.SaveDoc
        On Error GoTo Err_

        Dim tab As Object = Nothing
        Dim iworkbook As Short
        If Not Vide(name) Then
            ' When a workbook name is given, the first open workbook whose Name matches exactly is
            ' used. Otherwise, or with no match, the active workbook is used.
            For iworkbook = 1 To wExcel.Workbooks.Count
                If wExcel.Workbooks(iworkbook).name = name Then
                    tab = wExcel.Workbooks(iworkbook)
                    Exit For
                End If
            Next
        End If
        If tab Is Nothing Then
            tab = wExcel.ActiveWorkbook
        End If
        ' An empty path saves the workbook to its current file. With saveAs, the workbook is saved
        ' under the new path with format code 1 and is then tied to that file. Otherwise
        ' SaveCopyAs writes a copy and the workbook stays on its current file.
        If Vide(path) Then

            tab.save()

        ElseIf saveAs Then
            tab.saveAs(fileName:=path, FileFormat:=CShort(1))
        Else
            tab.SaveCopyAs(path)
        End If
        Return True

Err_:
        WriteLog("Excel.Office_SaveDoc", Err.Number, Err.Description)
        Return False
    End Function

    Private Property Office_Visible() As Boolean Implements _Office.Visible
        Get
            Return pVisible
        End Get

        Set(ByVal Value As Boolean)
            ' Only stores the value in pVisible. No window is shown or hidden by this setter.
            pVisible = Value
        End Set
    End Property

End Class
