' Describes the supported editors, file types and print-dialog flags, and sends document queries
' to Word or Writer according to pTypeEditor. Each method traps its own errors with On Error GoTo
' and either returns a fallback value or passes its name, Err.Number and Err.Description to
' Erreur. The Word paths read WW_Word, while the Writer paths work through OO_DocController and
' OO_Document.
Imports System
Imports System.Runtime.InteropServices.Marshal
Imports System.Runtime.InteropServices 'Pour le prototype GetActiveObject
Imports Microsoft.Win32
Imports System.Security.AccessControl
Imports VB = Microsoft.VisualBasic
Imports Microsoft.VisualBasic
Imports Microsoft.Office.Interop.Word
Imports System.Math

Partial Friend Class ApCourrier

#Region "Enumerate Type"
    ''' <summary>
    ''' Values count up from 2, so AP_Word2000 is 3, AP_Writer is 4 and AP_HTML is 5.
    ''' </summary>
    Public Enum AP_TypeEditor
        AP_Word97 = 2
        AP_Word2000
        AP_Writer
        AP_HTML
    End Enum

    Public Enum AP_TypeFile
        AP_RTF = 1
        AP_TXT = 2
    End Enum

    ''' <summary>
    ''' The print flags are powers of two meant to be OR'ed, e.g. cdlPDCollate (16) with
    ''' cdlPDNoSelection (4) gives 20. cdlPortrait and cdlLandScape reuse 1 and 2, the values of
    ''' cdlPDSelection and cdlPDPageNums.
    ''' </summary>
    Public Enum PrinterConstants
        cdlPDAllPages = 0
        cdlPDCollate = 16
        cdlPDDisablePrintToFile = 524288
        cdlPDHidePrintToFile = 1048576
        cdlPDNoPageNums = 8
        cdlPDNoSelection = 4
        cdlPDNoWarning = 128
        cdlPDPageNums = 2
        cdlPDPrintSetup = 64
        cdlPDPrintToFile = 32
        cdlPDReturnDC = 256
        cdlPDReturnDefault = 1024
        cdlPDReturnIC = 512
        cdlPDSelection = 1
        cdlPDHelpButton = 2048
        cdlPDUseDevModeCopies = 262144
        cdlPortrait = 1
        cdlLandScape = 2
    End Enum

#End Region

#Region "Declarations"
    ''I Word

    '' OpenOffice
    
    ''Interface de publipostage
    '--------------------------

    Private Function OO_SelectionInTable() As Boolean

        ' Cell() on the view cursor raises an error when the cursor is outside a table, so the
        ' error handler is what yields False.
        On Error GoTo OO_SelectionInTable_Error

        OO_DocController.getViewCursor.Cell()
        Return True

OO_SelectionInTable_Error:
        Return False

    End Function

#End Region

#Region "GetVersion"
    'Récupère le numéro de version de MS Word
    Public Function getVersion() As String

        On Error GoTo getVersion_Error

        ' AP_HTML matches no case, so the function returns its default Nothing rather than a
        ' version string.
        Select Case Me.pTypeEditor
            Case AP_TypeEditor.AP_Word97, AP_TypeEditor.AP_Word2000
                getVersion = WW_Word.Version
            Case AP_TypeEditor.AP_Writer
                getVersion = "OO"
        End Select

        Exit Function

getVersion_Error:

        ' Any failure, such as WW_Word not being set, returns an empty string without reporting
        ' through Erreur.
        getVersion = ""

    End Function

#End Region


#Region "OpenedDocumentLength"
    Public Function OpenedDocumentLength() As Integer

        On Error GoTo OpenedDocumentLength_Error

        ' AP_HTML and any trapped error both leave the default result of 0; errors are also
        ' reported through Erreur.
        Select Case pTypeEditor
            Case AP_TypeEditor.AP_Word97, AP_TypeEditor.AP_Word2000
                OpenedDocumentLength = WW_OpenedDocumentLength()
            Case AP_TypeEditor.AP_Writer
                OpenedDocumentLength = OO_OpenedDocumentLength()
        End Select

        Exit Function

OpenedDocumentLength_Error:

        Erreur("OpenedDocumentLength", Err.Number, Err.Description)

    End Function

    Public Function WW_OpenedDocumentLength() As Integer

        On Error GoTo WW_OpenedDocumentLength_Error

        ' Fails when no document is active, in which case the error is reported and 0 is returned.
        WW_OpenedDocumentLength = WW_Word.ActiveDocument.Content.Text.Length

        Exit Function

WW_OpenedDocumentLength_Error:

        Erreur("WW_OpenedDocumentLength", Err.Number, Err.Description)

    End Function

    Public Function OO_OpenedDocumentLength() As Integer

        On Error GoTo OO_OpenedDocumentLength_Error

        ' Writer documents report 1 whatever their content.
        OO_OpenedDocumentLength = 1

        Exit Function

OO_OpenedDocumentLength_Error:

        Erreur("OO_OpenedDocumentLength", Err.Number, Err.Description)

    End Function
#End Region

    'Cette procedure permet de recuperer les images correspondantes a un convright via l URL
    'uniquemnt pour les dessins Draw
    'Si uneprocedure d insert de dessin equivalent est cree dans ApCourrierdevra etre ajoute
    Public Function OO_Link_Picture_CodeInsee()

        On Error GoTo OO_Link_Picture_CodeInsee_Error

        Dim sCommuneInseeCode As String
        Dim GraphicObject As Object
        Dim GraphicObjects As Object
        Dim l As Integer

        sCommuneInseeCode = ""
        ' The loop doesn't stop at a match, so if COMMUNEINSEECODE appears twice the last value
        ' wins; with no match the marker is replaced by an empty string.
        For l = 0 To UBound(Me.G_tMergeFields)

            If Me.G_tMergeFields(l) = "COMMUNEINSEECODE" Then
                sCommuneInseeCode = Me.G_tMergeFieldsValues(l)
            End If

        Next l

        ' Names are read once, and each object is then looked up by name so that its GraphicURL
        ' can be rewritten in place.
        GraphicObjects = OO_Document.getGraphicObjects.getElementNames

        For l = LBound(GraphicObjects) To UBound(GraphicObjects)
            GraphicObject = OO_Document.getGraphicObjects.getByName( _
            GraphicObjects(l))
            ' For example, a URL ending in _COMMUNEINSEECODE_.png with code 12345 becomes one
            ' ending in 12345.png; URLs without the marker are written back unchanged.
            GraphicObject.setpropertyvalue("GraphicURL", _
             Replace(GraphicObject.getpropertyvalue("GraphicURL") _
            , "_COMMUNEINSEECODE_", sCommuneInseeCode))
        Next

        ' Clears the modified flag so that the URL rewrites alone don't make the document count as
        ' changed.
        OO_Document.setModified(False)

        Exit Function

OO_Link_Picture_CodeInsee_Error:

        Erreur("OO_Link_Picture_CodeInsee", Err.Number, Err.Description)

    End Function

End Class
