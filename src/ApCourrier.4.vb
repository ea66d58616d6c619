' Routes cursor moves and text insertion to either the Word automation object WW_Word or the
' Writer frame OO_DocFrame, depending on pTypeEditor, and implements saving, printing and PDF
' export for them. The Writer side works by building property arrays and sending ".uno:" commands
' through a DispatchHelper created for each call. The constructor sets the temp directory and
' seeds the random generator, which OO_PublishPDF later relies on for its file name. Each routine
' traps errors with On Error and hands them to Erreur instead of raising them to the caller.
Option Strict Off
Option Explicit On

Imports Microsoft.VisualBasic.PowerPacks
Partial Class ApCourrier



    Private Function WW_SaveDocument(ByRef sFileName As String, Optional ByVal attachementAuto As Boolean = False)
        On Error GoTo ERR_WW_SaveDocument

        ' The version check needs getVersion() to start with a number; "12.0" gives 12, which
        ' passes. A non-numeric prefix makes CInt fail and lands in the error handler. Because And
        ' does not short-circuit, getVersion() is called even when attachementAuto is True.
        If CInt(Split(getVersion(), ".")(0)) > 11 And Not attachementAuto Then
            ' The last dot-separated piece picks the format: "report.doc" ends in "doc" and is
            ' saved with format 0, while "report.docx" or "REPORT.DOC" (the test is
            ' case-sensitive) falls through to format 12. A name with no dot is tested as a whole.
            Dim tpsStrings() As String = Split(sFileName, ".")
            If tpsStrings(UBound(tpsStrings)) = "doc" Then
                WW_Word.ActiveDocument.SaveAs(sFileName, FileFormat:=0)
                Exit Function
            End If
            WW_Word.ActiveDocument.SaveAs(sFileName, 12)
        Else
            ' Older versions, and automatic attachments, call SaveAs with no format, so the format
            ' choice is left to Word.
            WW_Word.ActiveDocument.SaveAs(sFileName)
        End If


        Exit Function

ERR_WW_SaveDocument:
        Call Erreur("WW_SaveDocument", Err.Number, Err.Description)
    End Function


    Private Function WW_Print(Optional ByRef nCopies As Integer = 1, Optional ByRef bShowDialog As Boolean = False)
        On Error GoTo ERR_WW_Print

        If bShowDialog = True Then
            ' The dialog path only shows Word's print dialog and returns; nCopies and the
            ' application's printer choice are not applied here.
            WW_Word.Dialogs(Microsoft.Office.Interop.Word.WdWordDialog.wdDialogFilePrint).Show()
            Exit Function
        End If

        ' Errors are ignored while copying the printer name, so a missing or rejected printer
        ' leaves Word's current printer in place rather than stopping the print.
        On Error Resume Next
        If myDDC_MDI.PrintDialog1 IsNot Nothing Then
            WW_Word.ActivePrinter = myDDC_MDI.PrintDialog1.PrinterSettings.PrinterName
        End If
        On Error GoTo ERR_WW_Print

        ' The first argument False asks Word to print in the foreground, so the call returns only
        ' after the job is spooled; nCopies is passed as the copy count.
        WW_Word.ActiveDocument.PrintOut(False, , , , , , , nCopies, "")

        Exit Function
ERR_WW_Print:

        Call Erreur("WW_Print", Err.Number, Err.Description)
    End Function

    Private Function OO_Print(ByRef nCopies As Integer, Optional ByRef bShowDialog As Boolean = False)
        On Error GoTo ERR_OO_Print

        Dim vParam(0) As Object
        Dim vArgs(1) As Object
        Dim oDisp As Object


        oDisp = OO_CreateUnoService("com.sun.star.frame.DispatchHelper")

        ' As in WW_Print, the printer switch is best-effort: it is dispatched before ".uno:Print"
        ' so the print goes to the selected printer, and any failure is skipped.
        On Error Resume Next
        If myDDC_MDI.PrintDialog1 IsNot Nothing Then
            vParam(0) = OO_MakePropertyValue("Printer", myDDC_MDI.PrintDialog1.PrinterSettings.PrinterName, OO_ServiceManager)
            oDisp.executeDispatch(OO_DocFrame, ".uno:Printer", "", 0, vParam)
        End If

        On Error GoTo ERR_OO_Print

        vArgs(0) = OO_MakePropertyValue("Copies", nCopies, OO_ServiceManager)
        vArgs(1) = OO_MakePropertyValue("Collate", 0, OO_ServiceManager)

        oDisp.executeDispatch(OO_DocFrame, ".uno:Print", "", 0, vArgs)

        Exit Function
ERR_OO_Print:

        Call Erreur("OO_Print", Err.Number, Err.Description)
    End Function

    Private Function OO_PublishPDF()

        On Error GoTo ERR_OO_PublishPDF

        Dim vParam(3) As Object
        Dim sFichier As String
        Dim oDisp As Object

        ' Rnd() returns a value below 1, so names run from "1.pdf" to "1000001.pdf"; for example
        ' Rnd 0.5 gives CInt(500001), that is "500001.pdf". The sequence depends on the Randomize
        ' call in Class_Initialize_Renamed.
        sFichier = G_TempDirectory & "\" &
                CStr(CInt((1000000 * Rnd()) + 1)) & ".pdf"

        vParam(0) = OO_MakePropertyValue("URL", "file:///" & Replace(sFichier, "\", "/"), OO_ServiceManager)
        vParam(1) = OO_MakePropertyValue("FilterName", "writer_pdf_Export", OO_ServiceManager)

        ' Each inner array gives a setting name first and its value in the third slot, with 0 in
        ' the other two.
        vParam(2) = OO_MakePropertyValue("FilterData", New Object() {New Object() {"UseLosslessCompression", 0, False, 0},
        New Object() {"Quality", 0, 90, 0},
        New Object() {"ReduceImageResolution", 0, False, 0},
        New Object() {"MaxImageResolution", 0, 300, 0},
        New Object() {"UseTaggedPDF", 0, False, 0},
        New Object() {"ExportNotes", 0, False, 0},
        New Object() {"ExportBookmarks", 0, True, 0},
        New Object() {"OpenBookmarkLevels", 0, -1, 0},
        New Object() {"UseTransitionEffects", 0, True, 0},
        New Object() {"IsSkipEmptyPages", 0, False, 0},
        New Object() {"IsAddStream", 0, False, 0},
        New Object() {"FormsType", 0, 0, 0},
        New Object() {"ExportFormFields", 0, True, 0},
        New Object() {"HideViewerToolbar", 0, False, 0},
        New Object() {"HideViewerMenubar", 0, False, 0},
        New Object() {"HideViewerWindowControls", 0, False, 0},
        New Object() {"ResizeWindowToInitialPage", 0, False, 0},
        New Object() {"CenterWindow", 0, False, 0},
        New Object() {"OpenInFullScreenMode", 0, False, 0},
        New Object() {"DisplayPDFDocumentTitle", 0, True, 0},
        New Object() {"InitialView", 0, 0, 0},
        New Object() {"Magnification", 0, 0, 0},
        New Object() {"Zoom", 0, 100, 0},
        New Object() {"PageLayout", 0, 0, 0},
        New Object() {"FirstPageOnLeft", 0, False, 0},
        New Object() {"InitialPage", 0, 1, 0},
        New Object() {"Printing", 0, 2, 0},
        New Object() {"Changes", 0, 4, 0},
        New Object() {"EnableCopyingOfContent", 0, True, 0},
        New Object() {"EnableTextAccessForAccessibilityTools", 0, True, 0},
        New Object() {"_OkButtonString", 0, "", 0},
        New Object() {"EncryptFile", 0, False, 0},
        New Object() {"DocumentOpenPassword", 0, "", 0},
        New Object() {"RestrictPermissions", 0, False, 0},
        New Object() {"PermissionPassword", 0, "", 0},
        New Object() {"", 0, "", 0}
        }, OO_ServiceManager)

        ' With SelectionOnly set, only the current selection is exported rather than the whole
        ' document.
        vParam(3) = OO_MakePropertyValue("SelectionOnly", True, OO_ServiceManager)

        oDisp = OO_CreateUnoService("com.sun.star.frame.DispatchHelper")
        oDisp.executeDispatch(OO_DocFrame, ".uno:ExportToPDF", "", 0, vParam)

        ' Explorer is handed the finished file, which opens it with whatever program is associated
        ' with PDF files.
        Shell("explorer.exe """ & sFichier & """", AppWinStyle.NormalFocus)

        Exit Function

ERR_OO_PublishPDF:
        Call Erreur("OO_PublishPDF", Err.Number, Err.Description)
    End Function


    Private Sub Class_Initialize_Renamed()
        ' The temp directory and temp file name are fixed once per instance, so every later use of
        ' G_TempDirectory shares this folder.
        G_TempDirectory = Environ("TEMP")
        ' Seeding from the timer makes the random names differ between runs; without it Rnd would
        ' give the same sequence each time.
        Randomize(DateAndTime.Timer)
        G_TempFile = CStr(CInt((1000000 * Rnd()) + 1)) & ".txt"

        G_AccesDocument = True
    End Sub
    Public Sub New()
        MyBase.New()
        Class_Initialize_Renamed()
    End Sub

#Disable Warning IDE1006 ' Naming Styles
    Private Sub WW_InsertText(ByRef sText As String, Optional ByRef bReturn As Boolean = False)
#Enable Warning IDE1006 ' Naming Styles
        On Error GoTo ERR_WW_InsertText

        ' With no selection there is no insertion point, so the call does nothing.
        If WW_Word.Selection Is Nothing Then Exit Sub

        ' When bReturn is True a CR LF pair follows the text, for example "Hello" becomes "Hello"
        ' followed by a new paragraph.
        WW_Word.Selection.TypeText(sText & IIf(bReturn, vbCr & vbLf, ""))

        Exit Sub
ERR_WW_InsertText:
        ' Error 462 leaves silently without calling Erreur; every other error is reported.
        If Err.Number = 462 Then Exit Sub
        Call Erreur("WW_InsertText", Err.Number, Err.Description)
    End Sub

#Disable Warning IDE1006 ' Naming Styles
    Public Sub InsertText(ByRef sText As String, ByRef bReturn As Boolean, ByRef oPos As Object)
#Enable Warning IDE1006 ' Naming Styles
        On Error GoTo ERR_InsertText

        ' AP_Word97 and AP_Word2000 take the Word path. oPos is used only on the OpenOffice path.
        ' Any other editor type does nothing, and the same routing applies to the cursor moves
        ' below.
        Select Case pTypeEditor
            Case AP_TypeEditor.AP_Word97, AP_TypeEditor.AP_Word2000
                WW_InsertText(sText, bReturn)
            Case AP_TypeEditor.AP_Writer
                OO_InsertText(sText, oPos, bReturn)
        End Select

        Exit Sub
ERR_InsertText:
        Call Erreur("InsertText", Err.Number, Err.Description)
    End Sub

#Disable Warning IDE1006 ' Naming Styles
    Public Sub GotoStartOfDoc()
#Enable Warning IDE1006 ' Naming Styles
        On Error GoTo ERR_GotoStartOfDoc

        Select Case pTypeEditor
            Case AP_TypeEditor.AP_Word97, AP_TypeEditor.AP_Word2000
                WW_GotoStartOfDoc()
            Case AP_TypeEditor.AP_Writer
                OO_GotoStartOfDoc()
        End Select

        Exit Sub
ERR_GotoStartOfDoc:
        Call Erreur("GotoStartOfDoc", Err.Number, Err.Description)
    End Sub

#Disable Warning IDE1006 ' Naming Styles
    Public Sub GotoEndOfDoc()
#Enable Warning IDE1006 ' Naming Styles
        On Error GoTo ERR_GotoEndOfDoc

        Select Case pTypeEditor
            Case AP_TypeEditor.AP_Word97, AP_TypeEditor.AP_Word2000
                WW_GotoEndOfDoc()
            Case AP_TypeEditor.AP_Writer
                OO_GotoEndOfDoc()
        End Select

        Exit Sub
ERR_GotoEndOfDoc:
        Call Erreur("GotoEndOfDoc", Err.Number, Err.Description)
    End Sub


#Disable Warning IDE1006 ' Naming Styles
    Private Function OO_GotoEndOfDoc()
#Enable Warning IDE1006 ' Naming Styles
        On Error GoTo ERR_OO_GotoEndOfDoc

        Dim oDisp As Object

        oDisp = OO_CreateUnoService("com.sun.star.frame.DispatchHelper")
        ' An empty argument array is passed because this command takes no properties.
        oDisp.executeDispatch(OO_DocFrame, ".uno:GoToEndOfDoc", "", 0, New Object() {})

        Exit Function
ERR_OO_GotoEndOfDoc:
        Call Erreur("OO_GotoEndOfDoc", Err.Number, Err.Description)
    End Function

#Disable Warning IDE1006 ' Naming Styles
    Private Function WW_GotoEndOfDoc()
#Enable Warning IDE1006 ' Naming Styles
        On Error GoTo ERR_WW_GotoEndOfDoc

        ' wdStory moves the cursor to the very end of the whole main text, not just the current
        ' line.
        WW_Word.Selection.EndKey(Microsoft.Office.Interop.Word.WdUnits.wdStory)

        Exit Function
ERR_WW_GotoEndOfDoc:
        Call Erreur("WW_GotoEndOfDoc", Err.Number, Err.Description)
    End Function


    Private Function WW_GotoStartOfDoc()
        On Error GoTo ERR_WW_GotoStartOfDoc

        WW_Word.Selection.HomeKey(Microsoft.Office.Interop.Word.WdUnits.wdStory)

        ' Returns True when the move succeeds; GotoStartOfDoc ignores this result.
        Return True
ERR_WW_GotoStartOfDoc:
        ' Error 462 returns False without reporting, as in WW_InsertText; other errors are
        ' reported first and then also return False.
        If Err.Number = 462 Then Return False

        Call Erreur("WW_GotoStartOfDoc", Err.Number, Err.Description)
        Return False
    End Function
    Private Sub OO_GotoStartOfDoc()
        On Error GoTo ERR_OO_GotoStartOfDoc

        Dim oDisp As Object

        oDisp = OO_CreateUnoService("com.sun.star.frame.DispatchHelper")
        oDisp.executeDispatch(OO_DocFrame, ".uno:GoToStartOfDoc", "", 0, New Object() {})

        Exit Sub
ERR_OO_GotoStartOfDoc:
        Call Erreur("OO_GotoStartOfDoc", Err.Number, Err.Description)
    End Sub
End Class
