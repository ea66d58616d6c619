' Wraps two office editors behind one set of calls: a UNO-based Writer session held in the OO_
' fields and a Word session held in WW_Word, chosen by the TypeEditor property. Most public
' methods switch on pTypeEditor and forward to an OO_ or WW_ helper, so TypeEditor must be set and
' the matching session objects populated before they are called. Most routines route errors
' through On Error to Erreur with their own name and then resume at Epilogue, so a failure gives
' the function's default return (Nothing or False) rather than an exception. Template extensions,
' merge fields, bookmarks and their values are exchanged as string arrays copied in and out of the
' class.
Imports Microsoft.Office.Interop
Imports Microsoft.VisualBasic.Compatibility
Imports Microsoft.VisualBasic.PowerPacks.Printing.Compatibility.VB6

Partial Friend Class ApCourrier

    ''' <summary>
    ''' Public printer object from the VB6 printing compatibility layer; it is not used by the
    ''' routines shown here.
    ''' </summary>
    Public Printer As Printer
    ''' <summary>
    ''' Word session used by every WW_ helper; Word_Quit and CloseEditor only set it to Nothing.
    ''' </summary>
    Private WW_Word As Microsoft.Office.Interop.Word.Application
    Private WW_Document As Microsoft.Office.Interop.Word.Document
    ''' <summary>
    ''' UNO service manager, passed to OO_MakePropertyValue to build property values for dispatch
    ''' calls.
    ''' </summary>
    Private OO_ServiceManager As Object
    Private OO_Desktop As Object
    ''' <summary>
    ''' OO_Document supplies the page styles and OO_DocController the view cursor; both must point
    ''' at the open Writer document before the OO_ helpers run.
    ''' </summary>
    Private OO_Document As Object
    Private OO_DocController As Object
    ''' <summary>
    ''' Frame of the Writer document; dispatch calls target it, and MinimizeEditor reads its
    ''' container window.
    ''' </summary>
    Private OO_DocFrame As Object
    ''' <summary>
    ''' Dispatcher used by CreateTempPdf for the PDF export.
    ''' </summary>
    Private OO_Dispatcher As Object
    ''' <summary>
    ''' Directory and file name that TempFilePath joins with a backslash.
    ''' </summary>
    Private G_TempDirectory As String
    Private G_TempFile As String
    Public G_SaveDirectory As String
    Private G_tDatabaseFieldsObject As Object()
    Private G_tMergeFields As String()
    Private G_tBookMarks As String()
    Private G_tMergeFieldsValues As String()
    Private G_tBookMarksValues As String()
    Private pTypeEditor As AP_TypeEditor
    Private sExtension As String
    Private sExtensionListeModeles As String()
    ''' <summary>
    ''' Cleared to False by MinimizeEditor when error 462 or 1001 is raised.
    ''' </summary>
    Public G_MergeFieldIncludeText As Boolean
    Public G_AccesDocument As Boolean
    Private G_DocName As String

#Region " Enumérations "

    Private Const wdBorderLeft As Short = -2
    Private Const wdBorderRight As Short = -4
    Private Const wdBorderTop As Short = -1
    Private Const wdBorderBottom As Short = -3
    Private Const wdBorderDiagonalDown As Short = -7
    Private Const wdBorderDiagonalUp As Short = -8
    Private Const wdLineStyleNone As Short = 0

    Private Const TYPE_VIDE As Short = 0
    Private Const TYPE_RTF As Short = 3
    Private Const TYPE_TEXT As Short = 2
    Private Const TYPE_B64 As Short = 1

#End Region

#Region " Propriétés "

    ''' <summary>
    ''' Default template extension; the TypeEditor setter overwrites it for Writer and Word.
    ''' </summary>
    Public Property Extension() As String
        Get
            Extension = sExtension
        End Get
        Set(ByVal Value As String)
            sExtension = Value
        End Set
    End Property

    ''' <summary>
    ''' The getter and setter both go through VB6.CopyArray, so a caller that changes the returned
    ''' or supplied array does not change the stored list.
    ''' </summary>
    Public Property ExtensionListeModeles() As String()
        Get
            ExtensionListeModeles = CType(VB6.CopyArray(sExtensionListeModeles), String())
        End Get
        Set(ByVal Value As String())
            sExtensionListeModeles = CType(VB6.CopyArray(Value), String())
        End Set
    End Property

    Public ReadOnly Property DocName() As String
        Get
            DocName = G_DocName
        End Get
    End Property

    ''' <summary>
    ''' Builds the path without checking either part, so if both are empty the result is a lone
    ''' backslash.
    ''' </summary>
    Public ReadOnly Property TempFilePath() As String
        Get
            TempFilePath = G_TempDirectory & "\" & G_TempFile
        End Get
    End Property

    ''' <summary>
    ''' Changing the editor type also resets the default extension and template list for Writer and
    ''' Word, so set it before reading Extension or ExtensionListeModeles.
    ''' </summary>
    Public Property TypeEditor() As AP_TypeEditor
        Get
            TypeEditor = pTypeEditor
        End Get
        Set(ByVal Value As AP_TypeEditor)
            Dim _Array As String()

            pTypeEditor = Value

            ' AP_Word2000 shares AP_Word97's extensions. Any other editor type changes pTypeEditor
            ' but keeps the previous Extension and template list.
            Select Case pTypeEditor
                Case AP_TypeEditor.AP_Writer
                    Extension = ".ott"
                    ' Split gives a three-entry array (".ott", ".html", ".htm"); the Word case
                    ' below gives four, led by ".dot" and ".dotx".
                    _Array = Split(".ott;.html;.htm", ";")
                    ExtensionListeModeles = CType(VB6.CopyArray(_Array), String())
                Case AP_TypeEditor.AP_Word97, AP_TypeEditor.AP_Word2000
                    Extension = ".dot"
                    _Array = Split(".dot;.dotx;.html;.htm", ";")
                    ExtensionListeModeles = CType(VB6.CopyArray(_Array), String())
            End Select

        End Set
    End Property

    ''' <summary>
    ''' Bookmark names and their values sit in separate arrays; callers keep them aligned by index,
    ''' and each accessor copies the whole array.
    ''' </summary>
    Public Property BookMarks() As String()
        Get
            BookMarks = CType(VB6.CopyArray(G_tBookMarks), String())
        End Get
        Set(ByVal Value As String())
            G_tBookMarks = CType(VB6.CopyArray(Value), String())
        End Set
    End Property

    Public Property MergeFields() As String()
        Get
            MergeFields = CType(VB6.CopyArray(G_tMergeFields), String())
        End Get
        Set(ByVal Value As String())
            G_tMergeFields = CType(VB6.CopyArray(Value), String())
        End Set
    End Property

    Public Property BookMarksValues() As String()
        Get
            BookMarksValues = CType(VB6.CopyArray(G_tBookMarksValues), String())
        End Get
        Set(ByVal Value As String())
            G_tBookMarksValues = CType(VB6.CopyArray(Value), String())
        End Set
    End Property

    Public Property MergeFieldsValues() As String()
        Get
            MergeFieldsValues = CType(VB6.CopyArray(G_tMergeFieldsValues), String())
        End Get
        Set(ByVal Value As String())
            G_tMergeFieldsValues = CType(VB6.CopyArray(Value), String())
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Drops the references to Word and its document, then forces a garbage collection so the
    ''' runtime releases its COM wrappers.
    ''' </summary>
    Public Sub Word_Quit()
        WW_Word = Nothing
        WW_Document = Nothing
        GC.Collect()
    End Sub

    ''' <summary>
    ''' Exports the active document to a randomly named PDF in %TEMP%, reads it back, Base64-encodes
    ''' it and deletes the file. It returns a six-slot array: slot 0 holds a fixed key, slot 1 the
    ''' Base64 content, slot 2 "1" and slot 3 the file name, while slots 4 and 5 stay Nothing. Any
    ''' other editor type, or any error, returns Nothing.
    ''' </summary>
    Public Function CreateTempPdf() As String()
        On Error GoTo GestError

        Dim TempPath As String
        Dim Rand As Integer
        Dim TmpNomPdf As String
        Dim TmpCheminPdf As String
        Dim TmpURLPdf As String
        Dim tPdf(5) As String
        Dim TmpContenuPdf As String
        Dim tContenuPdf() As Byte

        ' Récup temp path
        TempPath = Environ("TEMP")

        ' Générer le PDF dans le répertoire temporaire
        Select Case pTypeEditor
            Case AP_TypeEditor.AP_Writer
                Randomize()
                ' Rnd is in [0,1), so Rand runs from 1 to 9999; for example Rnd = 0.5 gives
                ' Int(4999.5 + 1) = 5000 and the name expPdf5000.pdf. Two exports can draw the
                ' same number and reuse a name.
                Rand = CInt(Int((9999 * Rnd()) + 1))

                TmpNomPdf = "expPdf" & Rand & ".pdf"

                TmpCheminPdf = TempPath & "\" & TmpNomPdf
                TmpURLPdf = "file:///" & Replace(TempPath & "\" & TmpNomPdf, "\", "/")

                Dim args1(1) As Object
                args1(0) = OO_MakePropertyValue("URL", TmpURLPdf, OO_ServiceManager)
                args1(1) = OO_MakePropertyValue("FilterName", "writer_pdf_Export", OO_ServiceManager)

                ' Export is run through the dispatcher on the document frame, with the URL and the
                ' writer_pdf_Export filter as its arguments.
                OO_Dispatcher.executeDispatch(OO_DocFrame, ".uno:ExportDirectToPDF", "", 0, args1)

                tContenuPdf = GetFileData(TmpCheminPdf)
                TmpContenuPdf = encodeBase64(tContenuPdf)
                ' The temporary PDF is deleted only after its bytes are encoded; if reading or
                ' encoding fails, execution jumps to GestError and the file remains.
                Kill(TmpCheminPdf)

                ' Remplir le contenu du tableau
                tPdf(0) = "DDC_ExportPdfAttFic"
                tPdf(1) = TmpContenuPdf
                tPdf(2) = "1"
                tPdf(3) = TmpNomPdf

                CreateTempPdf = tPdf
            Case AP_TypeEditor.AP_Word97, AP_TypeEditor.AP_Word2000
                Dim version As Double

                ' Vérif version d'offce
                version = Replace(WW_ActiveWord.version, ".", ",")

                Randomize()
                Rand = CInt(Int((9999 * Rnd()) + 1))

                TmpNomPdf = "expPdf" & Rand & ".pdf"

                TmpCheminPdf = TempPath & "\" & TmpNomPdf

                ' Exports the whole document, optimised for print, with structure tags and no
                ' bookmarks; From and To are given but the range chosen is the entire document.
                WW_Word.ActiveDocument.ExportAsFixedFormat(OutputFileName:=TmpCheminPdf,
                                                           ExportFormat:=Microsoft.Office.Interop.Word.WdExportFormat.wdExportFormatPDF,
                                                           OpenAfterExport:=False,
                                                           OptimizeFor:=Microsoft.Office.Interop.Word.WdExportOptimizeFor.wdExportOptimizeForPrint,
                                                           Range:=Microsoft.Office.Interop.Word.WdExportRange.wdExportAllDocument,
                                                           From:=1, To:=1,
                                                           Item:=Microsoft.Office.Interop.Word.WdExportItem.wdExportDocumentContent,
                                                           IncludeDocProps:=False,
                                                           KeepIRM:=True,
                                                           CreateBookmarks:=Microsoft.Office.Interop.Word.WdExportCreateBookmarks.wdExportCreateNoBookmarks,
                                                           DocStructureTags:=True,
                                                           BitmapMissingFonts:=True,
                                                           UseISO19005_1:=False)

                tContenuPdf = GetFileData(TmpCheminPdf)
                TmpContenuPdf = encodeBase64(tContenuPdf)
                Kill(TmpCheminPdf)

                ' Remplir le contenu du tableau
                tPdf(0) = "DDC_ExportPdfAttFic"
                tPdf(1) = TmpContenuPdf
                tPdf(2) = "1"
                tPdf(3) = TmpNomPdf

                CreateTempPdf = tPdf
        End Select

Epilogue:
        Exit Function
GestError:
        Erreur("CreateTempPdf", Err.Number, Err.Description)
        Resume Epilogue

    End Function

    ''' <summary>
    ''' Only clears references to the editor session: the Writer branch drops the service manager
    ''' and desktop but leaves the document, controller, frame and dispatcher fields set.
    ''' </summary>
    Public Sub CloseEditor()
        On Error GoTo GestError

        Select Case pTypeEditor
            Case AP_TypeEditor.AP_Writer
                OO_ServiceManager = Nothing
                OO_Desktop = Nothing
            Case AP_TypeEditor.AP_Word97, AP_TypeEditor.AP_Word2000
                WW_Word = Nothing
        End Select

Epilogue:
        Exit Sub
GestError:
        Erreur("CloseEditor", Err.Number, Err.Description)
        Resume Epilogue
    End Sub

    ''' <summary>
    ''' The value is compared against two printer-dialog constants: cdlPDPageNums selects landscape
    ''' and cdlPDSelection portrait; any other value does nothing.
    ''' </summary>
    Public Sub Orientation(ByRef oOrientation As Object)
        On Error GoTo GestError

        Select Case pTypeEditor
            Case AP_TypeEditor.AP_Writer
                OO_Orientation(oOrientation)
            Case AP_TypeEditor.AP_Word97, AP_TypeEditor.AP_Word2000
                WW_Orientation(oOrientation)
        End Select

Epilogue:
        Exit Sub
GestError:
        Erreur("Orientation", Err.Number, Err.Description)
        Resume Epilogue
    End Sub

    ''' <summary>
    ''' Start and end values must come from the same editor type, as produced by GetCursorPos: text
    ''' ranges for Writer, character offsets for Word.
    ''' </summary>
    Public Sub SetRange(ByRef lStart As Object, ByRef lEnd As Object)
        On Error GoTo GestError

        Select Case pTypeEditor
            Case AP_TypeEditor.AP_Writer
                OO_SetRange(lStart, lEnd)
            Case AP_TypeEditor.AP_Word97, AP_TypeEditor.AP_Word2000
                WW_SetRange(lStart, lEnd)
        End Select

Epilogue:
        Exit Sub
GestError:
        Erreur("SetRange", Err.Number, Err.Description)
        Resume Epilogue
    End Sub

    Private Sub OO_SetRange(ByRef lStart As Object, ByRef lEnd As Object)
        On Error GoTo GestError

        Dim oCursor As Object

        ' The first gotoRange with False collapses the view cursor onto lStart; the second with
        ' True extends it to lEnd, which selects the span between them.
        oCursor = OO_DocController.getViewCursor
        oCursor.gotorange(lStart, False)
        oCursor.gotorange(lEnd, True)

Epilogue:
        Exit Sub

GestError:
        Erreur("OO_SetRange", Err.Number, Err.Description)
        Resume Epilogue
    End Sub

    Private Sub WW_SetRange(ByRef lStart As Object, ByRef lEnd As Object)
        On Error GoTo GestError

        ' Word takes numeric character positions, so Selection.SetRange selects from lStart up to
        ' lEnd.
        WW_Word.Selection.SetRange(lStart, lEnd)

Epilogue:
        Exit Sub
GestError:
        Erreur("WW_SetRange", Err.Number, Err.Description)
        Resume Epilogue
    End Sub

    ''' <summary>
    ''' Return value is never assigned, so it is always Nothing; callers get only the side effect on
    ''' the zoom.
    ''' </summary>
    Public Function ZoomToPage() As Object
        On Error GoTo GestError

        Select Case pTypeEditor
            Case AP_TypeEditor.AP_Writer
                OO_ZoomToPage()
            Case AP_TypeEditor.AP_Word97, AP_TypeEditor.AP_Word2000
                WW_ZoomToPage()
        End Select

Epilogue:
        Exit Function
GestError:
        Erreur("ZoomToPage", Err.Number, Err.Description)
        Resume Epilogue

    End Function

    Private Function WW_ZoomToPage() As Object
        On Error GoTo GestError

        ' Sets full-page fit first and then best fit, so best fit is the mode left active.
        WW_Word.ActiveWindow.ActivePane.View.Zoom.PageFit = Microsoft.Office.Interop.Word.WdPageFit.wdPageFitFullPage
        WW_Word.ActiveWindow.ActivePane.View.Zoom.PageFit = Microsoft.Office.Interop.Word.WdPageFit.wdPageFitBestFit

Epilogue:
        Exit Function
GestError:
        ' Error 462 ends the routine silently with no report; any other error is passed to Erreur.
        If Err.Number = 462 Then
            Resume Epilogue
        Else
            Erreur("WW_ZoomToPage", Err.Number, Err.Description)
            Resume Epilogue
        End If
    End Function

    Private Function OO_ZoomToPage() As Object
        On Error GoTo GestError

        Dim tNewPropertyValue(2) As Object
        Dim oDispatchHelper As Object

        ' Builds the three Zoom.* property values the .uno:Zoom command reads; the numbers are
        ' passed to the dispatch exactly as written.
        tNewPropertyValue(0) = OO_MakePropertyValue("Zoom.Value", 0, OO_ServiceManager)
        tNewPropertyValue(1) = OO_MakePropertyValue("Zoom.ValueSet", 28703, OO_ServiceManager)
        tNewPropertyValue(2) = OO_MakePropertyValue("Zoom.Type", 3, OO_ServiceManager)

        ' Creates a fresh DispatchHelper for this call instead of reusing OO_Dispatcher.
        oDispatchHelper = OO_CreateUnoService("com.sun.star.frame.DispatchHelper")

        oDispatchHelper.executeDispatch(OO_DocFrame, ".uno:Zoom", "", 0, tNewPropertyValue)

Epilogue:
        Exit Function
GestError:
        Erreur("OO_ZoomToPage", Err.Number, Err.Description)
        Resume Epilogue
    End Function

    ''' <summary>
    ''' Wraps the position in a one-element array so both editors return the same shape; element 0
    ''' is a Writer text range from getStart or a Word character offset from Selection.Start. Any
    ''' other editor type leaves element 0 as Nothing.
    ''' </summary>
    Public Function GetCursorPos() As Object()
        On Error GoTo GestError

        Dim tArgument(0) As Object

        Select Case pTypeEditor
            Case AP_TypeEditor.AP_Writer
                tArgument(0) = OO_GetCursorPos()
            Case AP_TypeEditor.AP_Word97, AP_TypeEditor.AP_Word2000
                tArgument(0) = WW_GetCursorPos()
        End Select

        GetCursorPos = CType(VB6.CopyArray(tArgument), Object())

Epilogue:
        Exit Function
GestError:
        Erreur("GetCursorPos", Err.Number, Err.Description)
        Resume Epilogue
    End Function

    Private Function OO_GetCursorPos() As Object
        On Error GoTo GestError

        OO_GetCursorPos = OO_DocController.getViewCursor.getstart

Epilogue:
        Exit Function
GestError:
        Erreur("OO_GetCursorPos", Err.Number, Err.Description)
        Resume Epilogue
    End Function

    Private Function WW_GetCursorPos() As Object
        On Error GoTo GestError

        WW_GetCursorPos = WW_Word.Selection.Start

Epilogue:
        Exit Function
GestError:
        Erreur("WW_GetCursorPos", Err.Number, Err.Description)
        Resume Epilogue
    End Function

    Private Sub OO_Orientation(ByRef oOrientation As Object)
        On Error GoTo GestError

        Dim oDocStyle As Object
        Dim oStyleName As String
        Dim oPageStyle As Object

        ' Récup le nom du style de page utilisé par la page
        oStyleName = OO_DocController.getViewCursor.PageStyleName
        ' Récup les styles de page du document
        oDocStyle = OO_Document.StyleFamilies.getByName("PageStyles")
        ' Activer le style de page
        oPageStyle = oDocStyle.getByName(oStyleName)

        Select Case oOrientation
            Case PrinterConstants.cdlPDPageNums
                oPageStyle.IsLandscape = True
                ' UNO page sizes are in hundredths of a millimetre: 29700 × 21000 is 297 × 210 mm,
                ' and width and height swap together with IsLandscape.
                oPageStyle.Width = 29700
                oPageStyle.Height = 21000
            Case PrinterConstants.cdlPDSelection
                oPageStyle.IsLandscape = False
                oPageStyle.Width = 21000
                oPageStyle.Height = 29700

        End Select

Epilogue:
        Exit Sub
GestError:
        Erreur("OO_Orientation", Err.Number, Err.Description)
        Resume Epilogue
    End Sub

    Private Sub WW_Orientation(ByRef oOrientation As Object)
        On Error GoTo GestError

        Select Case oOrientation
            Case PrinterConstants.cdlPDPageNums
                ' Word swaps page width and height itself when Orientation changes, so no sizes
                ' are set here.
                WW_Word.ActiveDocument.PageSetup.Orientation = Microsoft.Office.Interop.Word.WdOrientation.wdOrientLandscape
            Case PrinterConstants.cdlPDSelection
                WW_Word.ActiveDocument.PageSetup.Orientation = Microsoft.Office.Interop.Word.WdOrientation.wdOrientPortrait
        End Select

Epilogue:
        Exit Sub
GestError:
        Erreur("WW_Orientation", Err.Number, Err.Description)
        Resume Epilogue
    End Sub

    ''' <summary>
    ''' Returns the Word session as a late-bound Object, so CreateTempPdf can read its version
    ''' through late binding; on error it returns Nothing.
    ''' </summary>
    Private Function WW_ActiveWord() As Object
        On Error GoTo GestError

        WW_ActiveWord = WW_Word

Epilogue:
        Exit Function
GestError:
        WW_ActiveWord = Nothing
        Resume Epilogue
    End Function

    ''' <summary>
    ''' Returns True once the editor window has been shown and minimised and False after an error;
    ''' for an editor type that is neither Writer nor Word it returns True without doing anything.
    ''' </summary>
    Public Function MinimizeEditor() As Object
        On Error GoTo GestError

        Dim iFrame As Object
        Dim WindowHandle As Object

        Select Case pTypeEditor
            Case AP_TypeEditor.AP_Writer
                iFrame = OO_DocFrame.getContainerWindow
                ' Asks the container window for its native handle, passing an empty process-id
                ' array and the system-type argument 1, and then hands the handle to FormMinimize.
                WindowHandle = iFrame.getWindowHandle(New Object() {}, 1)
                ' The window is made visible before it is minimised; Word follows the same order
                ' below.
                iFrame.SetVisible(True)
                FormMinimize(CInt(WindowHandle))
            Case AP_TypeEditor.AP_Word97, AP_TypeEditor.AP_Word2000
                WW_Word.Visible = True
                WW_Word.WindowState = Microsoft.Office.Interop.Word.WdWindowState.wdWindowStateMinimize
        End Select

        MinimizeEditor = True

Epilogue:
        Exit Function
GestError:
        Select Case Err.Number
            ' These two error numbers are treated as the document being unreachable:
            ' G_AccesDocument is cleared and nothing is reported.
            Case 462, 1001
                G_AccesDocument = False
            Case Else
                Erreur("MinimizeEditor", Err.Number, Err.Description)
        End Select

        MinimizeEditor = False
        Resume Epilogue
    End Function

End Class
