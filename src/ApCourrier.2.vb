' Wraps a running word processor, either Word through COM automation or Writer through UNO, behind
' one set of editor-neutral operations: showing the window, checking it is still open, opening a
' file, reading bookmarks, moving the cursor and searching. Each public method branches on
' pTypeEditor and calls a private WW_ or OO_ helper. Those helpers rely on WW_Word or OO_DocFrame
' already pointing at a live editor. Errors are caught in place with On Error and passed to ERREUR
' with the routine's name instead of reaching the caller, and results also land in shared globals
' such as G_AccesDocument, G_DocName and G_tBookMarks.
Option Strict Off
Option Explicit On

Imports Microsoft.Office.Interop
Imports System.Runtime.InteropServices
Imports Microsoft.VisualBasic.Compatibility
Partial Friend Class ApCourrier

    ''' <summary>
    ''' Returns True once the window is shown, or False after an error. Error number 462 is skipped
    ''' silently and every other error is reported. Editor types matched by no case still return
    ''' True.
    ''' </summary>
    Public Function MaximizeEditor() As Object
        On Error GoTo Erreur
        Select Case pTypeEditor
            Case AP_TypeEditor.AP_Word97, AP_TypeEditor.AP_Word2000
                WW_Word.Visible = True
                WW_Word.WindowState = Microsoft.Office.Interop.Word.WdWindowState.wdWindowStateMaximize
            Case AP_TypeEditor.AP_Writer
                Dim oWin As Object
                Dim hWnd As Object

                ' Writer gives no Word-style WindowState, so the native handle of the frame's
                ' container window is fetched and handed to the FormOnTop and FormMaximize
                ' helpers. FormOnTop is called with True before and after the maximize and then
                ' with False.
                oWin = OO_DocFrame.getContainerWindow
                hWnd = oWin.getWindowHandle(New Object() {}, 1)
                oWin.SetVisible(True)
                FormOnTop(CInt(hWnd), True)
                FormMaximize(CInt(hWnd))
                FormOnTop(CInt(hWnd), True)
                FormOnTop(CInt(hWnd), False)

        End Select
        Return True
Erreur:
        If Err.Number <> 462 Then ERREUR("MaximizeEditor", Err.Number, Err.Description)
        Return False
    End Function

    ''' <summary>
    ''' Starts from True and clears the result and G_AccesDocument together whenever the editor
    ''' cannot be reached. Editor types matched by no case keep both True.
    ''' </summary>
    Public Function EditeurToujoursOuvert() As Boolean
        EditeurToujoursOuvert = True
        G_AccesDocument = True
        Dim oWin As Object
        Dim hWnd As Object

        On Error GoTo Erreur

        Select Case pTypeEditor
            Case AP_TypeEditor.AP_Word97, AP_TypeEditor.AP_Word2000
                ' Or does not short-circuit, so getVersion is still called when WW_Word is
                ' Nothing. Any error it raises goes to the handler below, which sets both values
                ' to False as well.
                If WW_Word Is Nothing Or getVersion() = "" Then
                    EditeurToujoursOuvert = False
                    G_AccesDocument = False
                    Exit Function
                End If
            Case AP_TypeEditor.AP_Writer
                oWin = OO_DocFrame.getContainerWindow
                hWnd = oWin.getWindowHandle(New Object() {}, 1)
                ' A zero window handle counts as a closed editor. Any error while getting the
                ' handle ends up False through the handler.
                If CInt(hWnd) <> 0 Then

                Else
                    EditeurToujoursOuvert = False
                    G_AccesDocument = False
                    Exit Function
                End If
            Case Else
        End Select
        Exit Function
Erreur:
        G_AccesDocument = False
        EditeurToujoursOuvert = False
    End Function

    ''' <summary>
    ''' Opens the file in the active editor, then derives the display name stored in G_DocName. An
    ''' empty path is still passed to the open helper, but G_DocName is left unchanged. If the open
    ''' raises an error, the handler runs before the name is computed.
    ''' </summary>
    Public Sub OpenDocument(Optional ByRef sFile As String = "")
        On Error GoTo Err_OpenDocument
        Dim sName As String
        Dim sExtension As String

        ' An extension counts only when the last dot comes after the last slash or backslash.
        ' "C:\docs\lettre.rtf" gives ".rtf". "C:\a.b\lettre" gives "", because its dot is at
        ' position 5 and its backslash at 7.
        If InStrRev(sFile, ".") > InStrRev(Replace(sFile, "/", "\"), "\") Then
            sExtension = "." & Split(sFile, ".")(UBound(Split(sFile, ".")))
        Else
            sExtension = ""
        End If

        Select Case pTypeEditor
            Case AP_TypeEditor.AP_Word97, AP_TypeEditor.AP_Word2000
                WW_OpenDocument(sFile)
                ' A path ending in the class's Extension value is renamed to the editor's native
                ' extension, and the same value followed by "x" becomes ".docx". For Word, a path
                ' that matches neither keeps its own extension.
                If sExtension = Extension Then
                    sExtension = ".doc"
                ElseIf sExtension = Extension & "x" Then
                    sExtension = ".docx"
                End If
            Case AP_TypeEditor.AP_Writer
                OO_OpenDocument(sFile)
                If sExtension = Extension Then
                    sExtension = ".odt"
                End If
            Case Else
        End Select

        If sFile = "" Then Exit Sub

        sName = Replace(sFile, "\/", "\")
        sName = Replace(sFile, "/", "\")
        ' The last path segment becomes the name. Then as many characters as the final sExtension
        ' holds are cut off, and that extension is appended. "C:\docs\lettre.rtf" under Word
        ' yields "lettre.rtf".
        G_DocName = Split(sName, "\")(UBound(Split(sName, "\")))
        G_DocName = Left(G_DocName, Len(G_DocName) - Len(sExtension)) & sExtension

        Exit Sub
Err_OpenDocument:
        ERREUR("OpenDocument", Err.Number, Err.Description)
    End Sub

    ''' <summary>
    ''' Copies the bookmark array of the active editor into G_tBookMarks. For any other editor type
    ''' the global is left as it was.
    ''' </summary>
    Public Function FindBookMarks()
        On Error GoTo Erreur
        Select Case pTypeEditor
            Case AP_TypeEditor.AP_Word97, AP_TypeEditor.AP_Word2000
                G_tBookMarks = VB6.CopyArray(WW_BookMarks)
            Case AP_TypeEditor.AP_Writer
                G_tBookMarks = VB6.CopyArray(OO_BookMarks)
        End Select

        Exit Function
Erreur:
        ERREUR("FindBookMarks", Err.Number, Err.Description)
    End Function

    Sub GotoEndOfLine()
        On Error GoTo Erreur
        Select Case pTypeEditor
            Case AP_TypeEditor.AP_Word97, AP_TypeEditor.AP_Word2000
                WW_GotoEndOfLine()
            Case AP_TypeEditor.AP_Writer
                OO_GotoEndOfLine()
        End Select

        Exit Sub
Erreur:
        ERREUR("GotoEndOfLine", Err.Number, Err.Description)
    End Sub


    Private Sub OO_GotoEndOfLine()
        On Error GoTo Erreur
        ' Writer cursor moves are sent as UNO dispatch commands to the document frame, with empty
        ' target and no arguments, just as a menu action would be.
        OO_CreateUnoService("com.sun.star.frame.DispatchHelper").executeDispatch(OO_DocFrame, ".uno:GoToEndOfLine", "", 0, New Object() {})
        Exit Sub
Erreur:
        ERREUR("OO_GotoEndOfLine", Err.Number, Err.Description)
    End Sub

    Private Sub WW_GotoEndOfLine()
        On Error GoTo Erreur
        ' Moves the Word selection to the end of the current line, collapsing any extended
        ' selection.
        WW_Word.Selection.EndKey(Unit:=Microsoft.Office.Interop.Word.WdUnits.wdLine)
        Exit Sub
Erreur:
        ERREUR("WW_GotoEndOfLine", Err.Number, Err.Description)
    End Sub

    Sub GotoStartOfLine()
        On Error GoTo Erreur
        Select Case pTypeEditor
            Case AP_TypeEditor.AP_Word97, AP_TypeEditor.AP_Word2000
                WW_GotoStartOfLine()
            Case AP_TypeEditor.AP_Writer
                OO_GotoStartOfLine()
        End Select

        Exit Sub
Erreur:
        ERREUR("GotoStartOfLine", Err.Number, Err.Description)
    End Sub

    Private Sub OO_GotoStartOfLine()
        On Error GoTo Erreur
        OO_CreateUnoService("com.sun.star.frame.DispatchHelper").executeDispatch(OO_DocFrame, ".uno:GoToStartOfLine", "", 0, New Object() {})
        Exit Sub
Erreur:
        ERREUR("OO_GotoStartOfLine", Err.Number, Err.Description)
    End Sub

    Private Sub WW_GotoStartOfLine()
        On Error GoTo Erreur
        WW_Word.Selection.HomeKey(Unit:=Microsoft.Office.Interop.Word.WdUnits.wdLine)
        Exit Sub
Erreur:
        ERREUR("WW_GotoStartOfLine", Err.Number, Err.Description)
    End Sub

    Sub GoUp()
        On Error GoTo Erreur

        Select Case pTypeEditor
            Case AP_TypeEditor.AP_Word97, AP_TypeEditor.AP_Word2000
                WW_GoUp()
            Case AP_TypeEditor.AP_Writer
                OO_GoUp()
        End Select

        Exit Sub
Erreur:
        ERREUR("GoUp", Err.Number, Err.Description)
    End Sub

    Private Sub OO_GoUp()
        On Error GoTo Erreur
        OO_CreateUnoService("com.sun.star.frame.DispatchHelper").executeDispatch(OO_DocFrame, ".uno:GoUp", "", 0, New Object() {})
        Exit Sub
Erreur:
        ERREUR("OO_GoUp", Err.Number, Err.Description)
    End Sub

    Private Sub WW_GoUp()
        On Error GoTo Erreur
        ' With no arguments, moves the Word selection up one line.
        WW_Word.Selection.MoveUp()
        Exit Sub
Erreur:
        ERREUR("WW_GoUp", Err.Number, Err.Description)
    End Sub

    Sub GoDown()
        On Error GoTo Erreur

        Select Case pTypeEditor
            Case AP_TypeEditor.AP_Word97, AP_TypeEditor.AP_Word2000
                WW_GoDown()
            Case AP_TypeEditor.AP_Writer
                OO_GoDown()
        End Select

        Exit Sub
Erreur:
        ERREUR("GoDown", Err.Number, Err.Description)
    End Sub

    Private Sub OO_GoDown()
        On Error GoTo Erreur
        OO_CreateUnoService("com.sun.star.frame.DispatchHelper").executeDispatch(OO_DocFrame, ".uno:GoDown", "", 0, New Object() {})
        Exit Sub
Erreur:
        ERREUR("OO_GoDown", Err.Number, Err.Description)
    End Sub

    Private Sub WW_GoDown()
        On Error GoTo Erreur
        ' With no arguments, moves the Word selection down one line.
        WW_Word.Selection.MoveDown()
        Exit Sub
Erreur:
        ERREUR("WW_GoDown", Err.Number, Err.Description)
    End Sub


    Sub GotoNextCell()
        On Error GoTo Erreur

        Select Case pTypeEditor
            Case AP_TypeEditor.AP_Word97, AP_TypeEditor.AP_Word2000
                WW_GoNextCell()
            Case AP_TypeEditor.AP_Writer
                OO_GoNextCell()
        End Select

        Exit Sub
Erreur:
        ERREUR("GotoNextCell", Err.Number, Err.Description)
    End Sub

    Private Sub OO_GoNextCell()
        On Error GoTo Erreur
        OO_CreateUnoService("com.sun.star.frame.DispatchHelper").executeDispatch(OO_DocFrame, ".uno:JumpToNextCell", "", 0, New Object() {})
        Exit Sub
Erreur:
        ERREUR("OO_GoNextCell", Err.Number, Err.Description)
    End Sub


    Private Sub WW_GoNextCell()
        On Error GoTo Erreur
        ' Moving right by wdCell steps into the next table cell, and Word selects that cell's
        ' contents.
        WW_Word.Selection.MoveRight(Unit:=Microsoft.Office.Interop.Word.WdUnits.wdCell)
        Exit Sub
Erreur:
        ERREUR("WW_GoNextCell", Err.Number, Err.Description)
    End Sub

    Sub GoRight()
        On Error GoTo Erreur

        Select Case pTypeEditor
            Case AP_TypeEditor.AP_Word97, AP_TypeEditor.AP_Word2000
                WW_GoRight()
            Case AP_TypeEditor.AP_Writer
                OO_GoRight()
        End Select

        Exit Sub
Erreur:
        ERREUR("GoRight", Err.Number, Err.Description)
    End Sub

    Private Sub OO_GoRight()
        On Error GoTo Erreur
        OO_CreateUnoService("com.sun.star.frame.DispatchHelper").executeDispatch(OO_DocFrame, ".uno:GoRight", "", 0, New Object() {})
        Exit Sub
Erreur:
        ERREUR("OO_GoRight", Err.Number, Err.Description)
    End Sub

    Private Sub WW_GoRight()
        On Error GoTo Erreur
        ' Unit 1 is wdCharacter in Word's WdUnits, so this moves the selection one character to
        ' the right.
        WW_Word.Selection.MoveRight(1, 1)
        Exit Sub
Erreur:
        ERREUR("WW_GoRight", Err.Number, Err.Description)
    End Sub


    ''' <summary>
    ''' Only Word editors act here. For Writer the call returns without doing anything.
    ''' </summary>
    Sub SelectCell()
        On Error GoTo Erreur

        Select Case pTypeEditor
            Case AP_TypeEditor.AP_Word97, AP_TypeEditor.AP_Word2000
                WW_SelectCell()
            Case AP_TypeEditor.AP_Writer
        End Select

        Exit Sub
Erreur:
        ERREUR("SelectCell", Err.Number, Err.Description)
    End Sub

    Private Sub OO_SelectCell()
        On Error GoTo Erreur
        ' Dispatches the UNO command that extends the selection to the end of the document.
        OO_CreateUnoService("com.sun.star.frame.DispatchHelper").executeDispatch(OO_DocFrame, ".uno:EndOfDocumentSel", "", 0, New Object() {})
        Exit Sub
Erreur:
        ERREUR("OO_SelectCell", Err.Number, Err.Description)
    End Sub

    Private Sub WW_SelectCell()
        On Error GoTo Erreur
        ' wdExtend grows the current selection down by one paragraph instead of moving the
        ' insertion point.
        WW_Word.Selection.MoveDown(Unit:=Microsoft.Office.Interop.Word.WdUnits.wdParagraph, Count:=1, Extend:=Microsoft.Office.Interop.Word.WdMovementType.wdExtend)
        Exit Sub
Erreur:
        ERREUR("WW_SelectCell", Err.Number, Err.Description)
    End Sub


    ''' <summary>
    ''' Returns the helper's result for the active editor, or False for any other editor type. On an
    ''' error the handler reports it and the function returns its default value, False.
    ''' </summary>
    Public Function SearchWord(ByRef sWord As String) As Boolean
        On Error GoTo Erreur
        Dim bExist As Boolean
        bExist = False

        Select Case pTypeEditor
            Case AP_TypeEditor.AP_Word97, AP_TypeEditor.AP_Word2000
                bExist = WW_SearchWord(sWord)
            Case AP_TypeEditor.AP_Writer
                bExist = OO_SearchWord(sWord)
        End Select
        Return bExist
Erreur:
        ERREUR("SearchWord", Err.Number, Err.Description)
    End Function


End Class
