' Wraps two spreadsheet back ends behind one set of public methods: Excel, driven through COM
' interop, and OpenOffice Calc, driven through the UNO service manager. Most public methods branch
' on pTypeCalc and forward to a WW_ (Excel) or OO_ (Calc) twin. A caller sets TypeCalc, then calls
' OpenCalc to get the application, then OpenDocument to load a template, text or CSV file. The
' navigation, cell read/write, naming, copy/paste and row methods then act on the document held in
' WW_Excel, or in OO_Document and OO_DocFrame. Merge fields are named cells: FindMergeFields and
' FindMergeFieldsValues fill the parallel arrays G_tMergeFields and G_tMergeFieldsValues, and
' MailMergeOpen writes the values back into the cells with those names. ExportToTextFile and
' FormatExportedFile turn one header description into a semicolon text file and a per-column
' format that OpenDocument or InsertTextFile can take when loading it.
Option Explicit On
Imports Microsoft.Office.Interop
Imports Microsoft.VisualBasic.Compatibility

''' <summary>
''' Every public operation picks its back end from pTypeCalc each time it runs. Changing TypeCalc
''' mid-session therefore sends later calls to the other application's objects, which may never have
''' been created.
''' </summary>
Friend Class ApTableur

    ''' <summary>
    ''' Excel97 and Excel2000 are handled identically, because every Select Case lists them together
    ''' in one Case. No Select Case in the class has an AP_HTML branch.
    ''' </summary>
    Enum AP_TypeCalc
        AP_Excel97 = 2
        AP_Excel2000 = 3
        AP_Calc = 4
        AP_HTML = 5  'l'export html est traité spécifiquement via DDC (excel)
    End Enum

''' <summary>
''' Excel application set by OpenCalc and released by DetacheCalc. Every WW_ method dereferences it,
''' so for Excel types OpenCalc must run first.
''' </summary>
Dim WW_Excel As Microsoft.Office.Interop.Excel.Application

    'Objets OO
    Dim OO_Calc
    ''' <summary>
    ''' OO_Calc, above, holds the UNO service manager from OpenCalc and is passed to every
    ''' OO_MakePropertyValue and OO_CreateUnoService call. OO_Desktop is created from it and loads
    ''' every Calc document.
    ''' </summary>
    Dim OO_Desktop
    ''' <summary>
    ''' OO_Document is the component loaded by OO_OpenDocument. The OO_ reading, navigation and
    ''' naming methods act on it, and OO_CloseDocument closes it.
    ''' </summary>
    Dim OO_Document
    ''' <summary>
    ''' Set only by OO_OpenDocument, and the target of every dispatch here; the temporary document
    ''' in OO_InsertTextFile uses its own frame instead.
    ''' </summary>
    Dim OO_DocFrame

    'Globales
    Dim G_DocName As String, G_TempDirectory As String, G_TempFile As String
    ''' <summary>
    ''' Parallel arrays: entry i of the values belongs to the name in entry i of the fields, and
    ''' MailMergeOpen writes them in that pairing.
    ''' </summary>
    Dim G_tMergeFields() As String, G_tMergeFieldsValues() As String

    'Propriétés
    Dim pTypeCalc As AP_TypeCalc
    ''' <summary>
    ''' Only the TypeCalc setter and the public properties assign these; no other member of this
    ''' class reads them, and ChoiceFile uses its own fixed filters.
    ''' </summary>
    Dim sExtension As String
    Dim sExtensionListeModeles() As String

    ''' <summary>
    ''' True from construction. MinimizeCalc and UpdateActiveDocument set it False on specific
    ''' errors, and nothing else in this class sets it back.
    ''' </summary>
    Public G_AccesDocument As Boolean  'Flag pour savoir si l'utilisateur a cliqué sur modifier,
    ' si le document est hors ecran (minimized), retourne faux sur SetText...

    Private Sub Class_Initialize_Renamed()
        ' The temp name is CInt(1000000 * Rnd() + 1) with Rnd in [0, 1), so it runs from 1 to
        ' 1000001; for example, Rnd 0.25 gives 250001.txt. The generator is reseeded from Timer
        ' first.
        G_TempDirectory = Environ("TEMP")
        Randomize(DateAndTime.Timer)
        G_TempFile = CInt(1000000 * Rnd() + 1) & ".txt"

        G_AccesDocument = True
    End Sub

    Public Sub New()
        MyBase.New()
        Class_Initialize_Renamed()
    End Sub

    Public Property Extension As String
        Get
            Extension = sExtension
        End Get
        Set(ByVal Value As String)
            sExtension = Value
        End Set
    End Property
    Public Property ExtensionListeModeles As String()
        Get
            ExtensionListeModeles = VB6.CopyArray(sExtensionListeModeles)
        End Get
        Set(ByVal Value As String())
            sExtensionListeModeles = VB6.CopyArray(Value)
        End Set
    End Property

    Public ReadOnly Property DocName As String
        Get
            DocName = G_DocName
        End Get
    End Property
    Public ReadOnly Property TempFilePath As String
        Get
            TempFilePath = G_TempDirectory & "\" & G_TempFile
        End Get
    End Property
    Public Property TypeCalc() As AP_TypeCalc
        Get
            TypeCalc = pTypeCalc
        End Get
        Set(ByVal value As AP_TypeCalc)
            ' Also fixes the template extensions. Excel types give Extension ".xlt" and the list
            ' {".xlt", ".xltx"}, and Calc gives ".ots" alone. AP_HTML matches no case and leaves
            ' both as they were.
            pTypeCalc = value
            Select Case pTypeCalc

                Case AP_TypeCalc.AP_Excel97, AP_TypeCalc.AP_Excel2000
                    Dim tExtensionModele() As String
                    Extension = ".xlt"
                    tExtensionModele = Split(".xlt;.xltx", ";")
                    ExtensionListeModeles = VB6.CopyArray(tExtensionModele)

                Case AP_TypeCalc.AP_Calc
                    Dim tExtensionModele() As String
                    Extension = ".ots"
                    tExtensionModele = Split(".ots", ";")
                    ExtensionListeModeles = VB6.CopyArray(tExtensionModele)

            End Select
        End Set
    End Property

    Public Property MergeFields() As String()
        Get
            MergeFields = VB6.CopyArray(G_tMergeFields)
        End Get
        Set(value As String())
            G_tMergeFields = VB6.CopyArray(value)
        End Set
    End Property
    Public Property MergeFieldsValues() As String()
        Get
            MergeFieldsValues = VB6.CopyArray(G_tMergeFieldsValues)
        End Get
        Set(value As String())
            G_tMergeFieldsValues = VB6.CopyArray(value)
        End Set
    End Property

    ''' <summary>
    ''' Meaningful only for Excel, where it maps to the active workbook's Saved flag. For Calc the
    ''' getter leaves the result False and the setter does nothing.
    ''' </summary>
    Public Property Saved() As Boolean
        Get

            On Error GoTo Erreur

            Select Case pTypeCalc
                Case AP_TypeCalc.AP_Excel97, AP_TypeCalc.AP_Excel2000
                    ' Goes through WW_ActiveExcel, a new GetObject lookup of the running Excel,
                    ' not through WW_Excel.
                    Saved = WW_ActiveExcel.ActiveWorkbook.Saved

                Case AP_TypeCalc.AP_Calc
                    'rien

            End Select

            Exit Property
Erreur:
            Erreur("Saved", Err.Number, Err.Description)
        End Get
        Set(value As Boolean)


            On Error GoTo Erreur

            Select Case pTypeCalc
                Case AP_TypeCalc.AP_Excel97, AP_TypeCalc.AP_Excel2000
                    ' WW_OpenDocument sets this to True after reparsing a CSV, so the reparse
                    ' itself leaves the workbook flagged as having no unsaved changes.
                    WW_ActiveExcel.ActiveWorkbook.Saved = value

                Case AP_TypeCalc.AP_Calc
                    'rien

            End Select

            Exit Property
Erreur:
            Erreur("Saved", Err.Number, Err.Description)
        End Set
    End Property

    ''' <summary>
    ''' Must run after TypeCalc is set and before OpenDocument, since opening and every later
    ''' WW_/OO_ call dereference the objects created here.
    ''' </summary>
    Public Sub OpenCalc()
        On Error GoTo Erreur

        Select Case pTypeCalc
            Case AP_TypeCalc.AP_Excel97, AP_TypeCalc.AP_Excel2000
                ' Reuses a running Excel when WW_ActiveExcel finds one. That function returns
                ' Nothing when none is running, which triggers the CreateObject on the next line.
                WW_Excel = CType(WW_ActiveExcel(), Microsoft.Office.Interop.Excel.Application)
                If WW_Excel Is Nothing Then WW_Excel = CreateObject("excel.application")

            Case AP_TypeCalc.AP_Calc
                ' Calc always gets a new service manager and desktop; no running instance is
                ' looked up.
                OO_Calc = CreateObject("com.sun.star.ServiceManager")
                OO_Desktop = OO_Calc.createInstance("com.sun.star.frame.Desktop")

        End Select

        Exit Sub
Erreur:
        Erreur("OpenCalc", Err.Number, Err.Description)
    End Sub
    ''' <summary>
    ''' Only releases this object's references. No document is closed and neither application is
    ''' told to quit, so documents and applications are left as they are.
    ''' </summary>
    Public Sub DetacheCalc()
        On Error GoTo Erreur

        Select Case pTypeCalc
            Case AP_TypeCalc.AP_Excel97, AP_TypeCalc.AP_Excel2000
                WW_Excel = Nothing

            Case AP_TypeCalc.AP_Calc
                OO_Document = Nothing
                OO_Desktop = Nothing
                OO_Calc = Nothing

        End Select

        Exit Sub
Erreur:
        Erreur("DetacheCalc", Err.Number, Err.Description)
    End Sub
    ''' <summary>
    ''' Writes a temporary semicolon-separated file from two packed strings and returns its path.
    ''' tParam(0) is a header whose records, split on sSepHeader, are read from index 1. Each
    ''' record, split on sSepData, gives the label in field 1, the type in field 5 and an include
    ''' flag in field 16. tParam(1) holds the data rows, split the same two ways but read from index
    ''' 0. With csvExt the name ends in .csv, which WW_OpenDocument reopens through its semicolon
    ''' CSV reparse; otherwise it ends in .txt.
    ''' </summary>
    Public Function ExportToTextFile(ByRef tParam() As Object, _
                                     ByRef sSepHeader As String, _
                                     ByRef sSepData As String, _
                                     Optional ByRef csvExt As Boolean = False _
                                     ) As String
        On Error GoTo Erreur

        'Appelé par UsrDlgFormatDate.btnValidation_Click pour permettre l'export dans le modèle
        'selon différents formats (dates et nombres)
        'ou DdeChannelPortail2.ProcessCalcul pour les exports utilisateur des données du portail
        'dans le calc (vieux modèles)
        '
        'sSepHeader utilisé pour split de la tParam(0)
        'sSepData utilisé pour split de la tParam(1)
        'si Csv alors format des cellules numériques depuis la langue
        '

        Dim iFreeFile As Integer
        Dim sFileName As String, sLine As String

        ' The name is 1 to 1000001 plus the extension, placed under TEMP and reseeded from Timer
        ' on each call. OpenMode.Output overwrites an existing file of the same name.
        Randomize(DateAndTime.Timer)
        If csvExt Then
            sFileName = Environ("TEMP") & "\" & CInt(1000000 * Rnd() + 1) & ".csv"
        Else
            sFileName = Environ("TEMP") & "\" & CInt(1000000 * Rnd() + 1) & ".txt"
        End If
        iFreeFile = FreeFile()
        FileOpen(iFreeFile, sFileName, OpenMode.Output)

        Dim tLine() As String, tHeader() As String, tCell() As Boolean, tCell2() As String, tCellType() As String
        Dim i As Integer, k As Integer
        tHeader = Split(tParam(0), sSepHeader)
        ' The header line starts with a space and collects each kept label followed by ";". Kept
        ' labels Nom and Age give " Nom;Age;", which the PrintLine below trims to " Nom;Age";
        ' labels are written unquoted.
        sLine = " "
        ' Both arrays are indexed by header record number, 1 to UBound(tHeader). Slot 0 stays
        ' False and empty because record 0 is skipped.
        ReDim tCell(UBound(tHeader))
        ReDim tCellType(UBound(tHeader))
        'récupération du nombre de cellules
        For i = 1 To UBound(tHeader)
            tCell2 = Split(tHeader(i), sSepData)
            ' A field 16 of "0" drops the column from both the header line and every data row; any
            ' other text keeps it.
            If tCell2(16) <> "0" Then     'format (16)
                sLine = sLine & tCell2(1) & ";"     'sprintf (1)
                tCell(i) = True
            Else
                tCell(i) = False
            End If
            'mise en forme des cellules
            tCellType(i) = tCell2(5)                'TypeData (5)
        Next i
        PrintLine(iFreeFile, Microsoft.VisualBasic.Left(sLine, Len(sLine) - 1))



        'select de la table  tabmodele,  on teste si la feuille  doit etre traitée
        tLine = Split(tParam(1), sSepHeader)
        ' Data column k is matched to header record k + 1 through tCell and tCellType, since
        ' header records start at 1 while data cells start at 0.
        For i = 0 To UBound(tLine)
            tCell2 = Split(tLine(i), sSepData)
            ' Each row starts with an opening quote, and every kept value appends value, quote,
            ' semicolon, quote. Values a and b build "a";"b";" and the PrintLine below cuts the
            ' last two characters to give "a";"b".
            sLine = """"
            For k = 0 To UBound(tCell2)
                If tCell(k + 1) Then
                    'correction numérique
                    If tCellType(k + 1) = "NUMBER" Then
                        ' NUMBER values have "." replaced by ",", so 12.5 is written as 12,5,
                        ' which WW_GetTextActiveCell turns back when reading. This check is
                        ' case-sensitive, whereas FormatExportedFile upper-cases the type.
                        tCell2(k) = Replace(tCell2(k), ".", ",")
                    End If
                    'remplacement des caracteres doublecote par double doublecote
                    sLine = sLine & Replace(tCell2(k), """", """""") & """;"""
                End If
            Next k
            ' Line breaks are flattened after the row is built, so a value containing CR, LF or
            ' CRLF cannot split a record. CRLF is replaced first, so it becomes one space rather
            ' than two.
            sLine = Replace(sLine, vbCrLf, " ")
            sLine = Replace(sLine, vbCr, " ")
            sLine = Replace(sLine, vbLf, " ")
            PrintLine(iFreeFile, Microsoft.VisualBasic.Left(sLine, Len(sLine) - 2))
        Next i
        ' Assigned before FileClose; this is the path that OpenDocument or InsertTextFile accepts.
        ExportToTextFile = sFileName
        FileClose(iFreeFile)

        Exit Function
Erreur:
        Erreur("ExportToTextFile", Err.Number, Err.Description)
    End Function
    ''' <summary>
    ''' Returns the running Excel found by GetObject. When none is running it returns Nothing,
    ''' because the error label falls straight to End Function without reporting. Each call does a
    ''' fresh lookup; OpenCalc, Saved and WW_InsertEmptyRow use it.
    ''' </summary>
    Private Function WW_ActiveExcel() As Object
        On Error GoTo Erreur

        WW_ActiveExcel = GetObject(, "excel.application")

        Exit Function
Erreur:
    End Function

    ''' <summary>
    ''' sFile is ByRef, so the caller's variable receives the normalised path.
    ''' </summary>
    Public Sub OpenDocument(ByRef sFile As String, ByRef oFormat As Object)
        On Error GoTo Erreur

        ' Collapses "\/" first and then turns any remaining "/" into "\", so "C:\a\/b/c.xlt"
        ' becomes "C:\a\b\c.xlt".
        sFile = Replace(sFile, "\/", "\")   'corriger les incohérences de chemin
        sFile = Replace(sFile, "/", "\")    'corriger les incohérences de chemin


        Select Case pTypeCalc
            Case AP_TypeCalc.AP_Excel97, AP_TypeCalc.AP_Excel2000
                WW_OpenDocument(sFile, oFormat)

            Case AP_TypeCalc.AP_Calc
                OO_OpenDocument(sFile, oFormat)
        End Select

        Exit Sub
Erreur:
        Erreur("OpenDocument", Err.Number, "Fichier " & sFile & vbCrLf & Err.Description)
    End Sub

    ''' <summary>
    ''' Chooses how to open by the text after the last ".", compared upper-cased. A path with no dot
    ''' takes its whole text as the extension and falls to the plain Open branch.
    ''' </summary>
    Private Sub WW_OpenDocument(ByRef sFile As String, ByRef oFormat As Object)
        On Error GoTo Erreur
        Dim tsExt() As String, sExt As String

        If sFile <> "" Then
            tsExt = Split(sFile, ".")
            sExt = tsExt(UBound(tsExt))
            If UCase(sExt) = "TXT" Then
                ' Callers pass DBNull to mean no column format. Otherwise oFormat goes into the
                ' OpenText FieldInfo position, for example the pair array from
                ' WW_FormatExportedFile. Semicolon is True in both calls.
                If IsDBNull(oFormat) Then
                    WW_Excel.Workbooks.OpenText(sFile, 2, 1, 1, _
                    Microsoft.Office.Interop.Excel.XlTextQualifier.xlTextQualifierDoubleQuote, , _
                    , True, , , , , , , , , True)
                Else
                    WW_Excel.Workbooks.OpenText(sFile, 2, 1, 1, _
                    Microsoft.Office.Interop.Excel.XlTextQualifier.xlTextQualifierDoubleQuote, , _
                    , True, , , , , oFormat, , , , True)
                End If
            ElseIf UCase(sExt) = "CSV" Then
                WW_Excel.Workbooks.Open(sFile)
                'Column data format of the column(s) to be parsed, where the column data type is one of the following Microsoft Excel constants:  XlColumnDataType
                'L'execution de code ci-dessous se fait dans 99% des cas, sur des fichiers csv generes par prisalia.
                'dans ce cas, on enleve les doubles quotes ajoutees par prisalia en debut et fin de valeur,
                'pour eviter que les virgules ajoutes par langue anglais entrainent une modification accidentelle du csv lors de l'application par excel de la regle csv.
                '
                'details technique:
                'on tombe sur une regle csv et le reglage des separateurs :
                '- seule la virgule est coche,
                '- l'option separatrateur successif considere qu'il n'y a pas de separateur
                'changement du reglage par ajout du separateur ; et enlevement du separateur de virgule
                '
                'ici, en dure defini le comportement attendu par prisalia.
                'il ne doit pas y avoir de confusion sur la virgule separateur decimal et separateur de valeur car prisalia exporte :
                '1/ tous les separateurs decimaux comme etant le "."
                '2/ toutes les valeurs entre double quotes.
                Dim WW_defautTypeFichierVellerio As Object
                ' Column A is reparsed with the semicolon as the only delimiter and the double
                ' quote as the qualifier, using oFormat as FieldInfo. This splits rows written by
                ' ExportToTextFile with csvExt into their columns.
                WW_defautTypeFichierVellerio = WW_Excel.ActiveWorkbook.ActiveSheet
                WW_defautTypeFichierVellerio.Columns("A:A").Select()
                WW_Excel.Selection.TextToColumns(Destination:=WW_defautTypeFichierVellerio.Range("A1"), DataType:=Microsoft.Office.Interop.Excel.XlTextParsingType.xlDelimited, _
                                                 TextQualifier:=Microsoft.Office.Interop.Excel.XlTextQualifier.xlTextQualifierDoubleQuote, ConsecutiveDelimiter:=False, Tab:=False, _
                                                 Semicolon:=True, Comma:=False, Space:=False, Other:=False, FieldInfo:=oFormat)
                Saved = True

            ElseIf UCase(sExt) = "XLT" Then
                ' Workbooks.Add with a template path creates a new workbook from it rather than
                ' opening the template. The code takes the last workbook in the collection as that
                ' new one and keeps its name in G_DocName for UpdateActiveDocument.
                WW_Excel.Workbooks.Add(sFile)
                G_DocName = WW_Excel.Workbooks.Item(WW_Excel.Workbooks.Count).Name
            Else
                WW_Excel.Workbooks.Open(sFile)
            End If
        Else
            ' An empty path opens a new blank workbook and leaves G_DocName unchanged.
            WW_Excel.Workbooks.Add()
        End If
        Exit Sub
' Any failure above is retried once by opening the file with explicit arguments, including ";" as
' the Delimiter, without calling Erreur. If that retry also fails, the error rises to
' OpenDocument's handler, which reports it with the file path.
Erreur:
        WW_Excel.Workbooks.Open(sFile, , , 6, , , , , ";")
    End Sub
    ''Fonctions génériques OO
    Public Function OO_MakePropertyValue(ByRef cName As String, _
                                         ByRef uValue As Object, _
                                         ByRef OO_Service As Object) As Object
        ' Builds a UNO PropertyValue struct from the given service manager and sets its Name and
        ' value late-bound. This is the argument form that loadComponentFromURL and
        ' executeDispatch take. Every caller here passes OO_Calc, so OpenCalc must have run in
        ' Calc mode first.
        On Error GoTo Erreur

        OO_MakePropertyValue = OO_Service.Bridge_GetStruct("com.sun.star.beans.PropertyValue")
        OO_MakePropertyValue.Name = cName
        OO_MakePropertyValue.value = uValue

        Exit Function
Erreur:
        Erreur("OO_MakePropertyValue", Err.Number, Err.Description)
    End Function

    ''' <summary>
    ''' Converts the path to a file URL and loads it in a new frame, using a filter chosen by
    ''' extension. It then records the frame and a document name for the other OO_ methods.
    ''' </summary>
    Private Sub OO_OpenDocument(ByRef sFile As String, ByRef oFormat As Object)
        On Error GoTo Erreur

        Dim tsExt() As String, sExt As String
        Dim sFileURL As String, tArray() As Object, cItem As String, cValue As Object
        If sFile <> "" Then
            tsExt = Split(sFile, ".")
            sExt = tsExt(UBound(tsExt))
            If UCase(sExt) = "TXT" Then
                sFileURL = "file:///" & Replace(Replace(sFile, "\/", "\"), "\", "/")

                ReDim tArray(1)
                If IsDBNull(oFormat) Then

                    cItem = "FilterFlags" : cValue = "59/9/44,34,FIX,1"
                    tArray(0) = OO_MakePropertyValue(cItem, cValue, OO_Calc)

                Else

                    ' When oFormat is given it is appended after a comma to the fixed flags, for
                    ' example the "1/4/2/2" string built by OO_FormatExportedFile.
                    cItem = "FilterFlags" : cValue = "59/9/44,34,FIX,1," & oFormat
                    tArray(0) = OO_MakePropertyValue(cItem, cValue, OO_Calc)

                End If

                cItem = "FilterName" : cValue = "Text - txt - csv (StarCalc)"
                tArray(1) = OO_MakePropertyValue(cItem, cValue, OO_Calc)

            Else
                ReDim tArray(0)
                ' Other files use a filter name made from the raw extension, so "modele.ots" asks
                ' for "ots (StarCalc)"; the extension keeps its original case here.
                cItem = "FilterName" : cValue = sExt & " (StarCalc)"
                tArray(0) = OO_MakePropertyValue(cItem, cValue, OO_Calc)

                sFileURL = "file:///" & Replace(Replace(sFile, "\/", "\"), "\", "/")
            End If
            OO_Document = OO_Desktop.loadComponentFromURL(sFileURL, "_blank", 0, tArray)

        Else
            ' An empty path opens a new, empty Calc document from the factory URL with no load
            ' properties.
            sFileURL = "private:factory/scalc"
            OO_Document = OO_Desktop.loadComponentFromURL(sFileURL, "_blank", 0, New Object() {})
        End If

        ' OO_DocFrame is set here for all three branches, and every later dispatch targets it.
        OO_DocFrame = OO_Document.CurrentController.Frame
        ' Drops as many trailing characters as " - OpenOffice.org Calc" has (22) without checking
        ' that the title ends with it, so "Modele1 - OpenOffice.org Calc" gives "Modele1".
        G_DocName = Left(OO_DocFrame.Title, Len(OO_DocFrame.Title) - Len(" - OpenOffice.org Calc"))


        Exit Sub
Erreur:
        Erreur("OO_OpenDocument", Err.Number, "Fichier " & sFile & vbCrLf & Err.Description)
    End Sub
    '''''''''''''''''''''''''''''''Gestion Fenetres

    Public Sub MaximizeCalc()
        ' For Excel, shows the application and maximises its window; for Calc, only makes the
        ' container window visible, with no maximise. MailMergeOpen calls this unless bMaximize is
        ' False.
        On Error GoTo Erreur

        Select Case pTypeCalc
            Case AP_TypeCalc.AP_Excel97, AP_TypeCalc.AP_Excel2000
                WW_Excel.Visible = True
                WW_Excel.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized

            Case AP_TypeCalc.AP_Calc
                OO_DocFrame.ContainerWindow.Visible = True

        End Select

        Exit Sub
Erreur:
        Erreur("MaximizeCalc", Err.Number, Err.Description)
    End Sub
    ''' <summary>
    ''' Excel stays visible but is minimised, while Calc's window is hidden outright.
    ''' </summary>
    Public Sub MinimizeCalc()
        On Error GoTo Erreur

        Select Case pTypeCalc
            Case AP_TypeCalc.AP_Excel97, AP_TypeCalc.AP_Excel2000
                WW_Excel.Visible = True
                WW_Excel.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMinimized

            Case AP_TypeCalc.AP_Calc
                OO_DocFrame.ContainerWindow.Visible = False

        End Select

        Exit Sub
Erreur:
        ' Error 438 is not reported; it only clears G_AccesDocument. Every other error goes to
        ' Erreur.
        Select Case Err.Number
            Case 438
                G_AccesDocument = False
            Case Else
                Erreur("MinimizeCalc", Err.Number, Err.Description)
        End Select
    End Sub


    ''' <summary>
    ''' Brings the workbook named G_DocName to the front in Excel and returns True; for Calc nothing
    ''' is done and True is still returned. On any error the result stays False, nothing is
    ''' reported, and error 9 also clears G_AccesDocument.
    ''' </summary>
    Public Function UpdateActiveDocument() As Boolean
        On Error GoTo Erreur

        Select Case pTypeCalc
            Case AP_TypeCalc.AP_Excel97, AP_TypeCalc.AP_Excel2000
                WW_Excel.Workbooks(G_DocName).Activate()

            Case AP_TypeCalc.AP_Calc

        End Select
        UpdateActiveDocument = True
        Exit Function
Erreur:
        If Err.Number = 9 Then G_AccesDocument = False
    End Function

    Public Sub CloseDocument()
        On Error GoTo Erreur

        Select Case pTypeCalc
            Case AP_TypeCalc.AP_Excel97, AP_TypeCalc.AP_Excel2000
                WW_CloseDocument()
            Case AP_TypeCalc.AP_Calc
                OO_CloseDocument()
        End Select

        Exit Sub
Erreur:
        Erreur("CloseDocument", Err.Number, Err.Description)
    End Sub

    ''' <summary>
    ''' The error label is the next line, so success and failure both fall through to End Sub and
    ''' close errors go unreported.
    ''' </summary>
    Private Sub OO_CloseDocument()
        On Error GoTo Erreur

        OO_Document.Close(True)

Erreur:
    End Sub

    ''' <summary>
    ''' Closes only the active workbook, passing 0 as the first argument of Close. The empty handler
    ''' swallows any error.
    ''' </summary>
    Private Sub WW_CloseDocument()
        On Error GoTo Erreur

        WW_Excel.ActiveWorkbook.Close(0)

Erreur:
    End Sub

    ''' <summary>
    ''' lRow and lCol are 1-based. The Excel path passes them straight to Cells, while the Calc path
    ''' converts them to 0-based, column-first positions.
    ''' </summary>
    Public Sub GotoCell(ByRef lRow As Integer, ByRef lCol As Integer)
        On Error GoTo Erreur

        Select Case pTypeCalc
            Case AP_TypeCalc.AP_Excel97, AP_TypeCalc.AP_Excel2000
                WW_GotoCell(lRow, lCol)
            Case AP_TypeCalc.AP_Calc
                OO_GotoCell(lRow, lCol)
        End Select

        Exit Sub
Erreur:
        Erreur("GotoCell", Err.Number, Err.Description)
    End Sub

    Public Sub GotoCellName(ByRef sName As String)
        On Error GoTo Erreur

        Select Case pTypeCalc
            Case AP_TypeCalc.AP_Excel97, AP_TypeCalc.AP_Excel2000
                WW_GotoCellName(sName)
            Case AP_TypeCalc.AP_Calc
                OO_GotoCellName(sName)
        End Select

        Exit Sub
Erreur:
        Erreur("GotoCellName", Err.Number, Err.Description)
    End Sub

    ''' <summary>
    ''' iIndex is forwarded unchanged: Excel selects Sheets(iIndex), and Calc dispatches JumpToTable
    ''' with it as Nr.
    ''' </summary>
    Public Sub GotoSheetIndex(ByRef iIndex As Short)
        On Error GoTo Erreur

        Select Case pTypeCalc
            Case AP_TypeCalc.AP_Excel97, AP_TypeCalc.AP_Excel2000
                WW_GotoSheetIndex(iIndex)
            Case AP_TypeCalc.AP_Calc
                OO_GotoSheetIndex(iIndex)
        End Select

        Exit Sub
Erreur:
        Erreur("GotoSheetIndex", Err.Number, Err.Description)
    End Sub

    Public Sub GotoSheetName(ByRef sName As String)
        On Error GoTo Erreur

        Select Case pTypeCalc
            Case AP_TypeCalc.AP_Excel97, AP_TypeCalc.AP_Excel2000
                WW_GotoSheetName(sName)
            Case AP_TypeCalc.AP_Calc
                OO_GotoSheetName(sName)
        End Select

        Exit Sub
Erreur:
        Erreur("GotoSheetName", Err.Number, Err.Description)
    End Sub

    Private Sub OO_GotoSheetIndex(ByRef iIndex As Short)
        On Error GoTo Erreur

        Dim tArray(0) As Object

        tArray(0) = OO_MakePropertyValue("Nr", iIndex, OO_Calc)
        OO_CreateUnoService("com.sun.star.frame.DispatchHelper").executeDispatch(OO_DocFrame, ".uno:JumpToTable", "", 0, tArray)

        Exit Sub

Erreur:
        Erreur("OO_GotoSheetIndex", Err.Number, Err.Description)
    End Sub

    Private Sub OO_GotoSheetName(ByRef sName As String)
        On Error GoTo Erreur
        Dim oSheet

        ' A name that does not exist is ignored without error here, whereas WW_GotoSheetName
        ' reports a missing sheet, with its name, through Erreur.
        If OO_Document.sheets.hasByName(sName) Then
            oSheet = OO_Document.sheets.getByName(sName)
            OO_Document.CurrentController.setActiveSheet(oSheet)
        End If

        Exit Sub
Erreur:
        Erreur("OO_GotoSheetName", Err.Number, Err.Description)
    End Sub

    Private Sub WW_GotoSheetIndex(ByRef iIndex As Short)
        On Error GoTo Erreur

        ' Selects only when the workbook has sheets and iIndex does not exceed their count; with 3
        ' sheets, index 4 is skipped silently.
        If WW_Excel.Sheets.Count > 0 And WW_Excel.Sheets.Count >= iIndex Then
            WW_Excel.Sheets(iIndex).Select()
        End If

        Exit Sub
Erreur:
        Erreur("WW_GotoSheetIndex", Err.Number, Err.Description)
    End Sub

    Private Sub WW_GotoSheetName(ByRef sName As String)
        On Error GoTo Erreur

        WW_Excel.Sheets(sName).Select()

        Exit Sub
Erreur:
        Erreur("WW_GotoSheetName Feuille " & sName, Err.Number, Err.Description)
    End Sub

    Private Sub WW_GotoCell(ByRef lRow As Integer, ByRef lCol As Integer)
        On Error GoTo Erreur

        WW_Excel.ActiveSheet.cells(lRow, lCol).Select()

        Exit Sub
Erreur:
        Erreur("WW_GotoCell", Err.Number, Err.Description)
    End Sub

    ''' <summary>
    ''' Returns False instead of reporting when the name cannot be selected. The merge field methods
    ''' rely on this to skip such names, and GotoCellName discards the result.
    ''' </summary>
    Private Function WW_GotoCellName(ByRef sName As String) As Boolean
        On Error GoTo Erreur

        WW_Excel.Range(sName).Select()
        WW_GotoCellName = True
        Exit Function
Erreur:
        WW_GotoCellName = False
    End Function

    Private Sub OO_GotoCell(ByRef lRow As Integer, ByRef lCol As Integer)
        On Error GoTo Erreur

        Dim oCellAddress
        ' getCellByPosition takes the column first, then the row, both 0-based, so GotoCell(3, 2)
        ' selects B3.
        oCellAddress = OO_Document.CurrentController.activeSheet.getCellByPosition(lCol - 1, lRow - 1)
        OO_Document.CurrentController.Select(oCellAddress)

        Exit Sub
Erreur:
        Erreur("OO_GotoCell", Err.Number, Err.Description)
    End Sub

    Private Function OO_GotoCellName(ByRef sName As String) As Boolean
        On Error GoTo Erreur

        Dim oCellAddress
        ' The name is resolved through the active sheet's getCellRangeByName. A failure returns
        ' False without reporting, which the OO_ merge field methods use as a filter.
        oCellAddress = OO_Document.CurrentController.activeSheet.getCellRangeByName(sName)
        OO_Document.CurrentController.Select(oCellAddress)
        OO_GotoCellName = True

        Exit Function
Erreur:
        OO_GotoCellName = False
    End Function

    Public Sub SetTextActiveCell(ByRef sText As String)
        On Error GoTo Erreur

        Select Case pTypeCalc
            Case AP_TypeCalc.AP_Excel97, AP_TypeCalc.AP_Excel2000
                WW_SetTextActiveCell(sText)
            Case AP_TypeCalc.AP_Calc
                OO_SetTextActiveCell(sText)
        End Select

        Exit Sub
Erreur:
        Erreur("SetTextActiveCell", Err.Number, Err.Description)
    End Sub

    Private Sub WW_SetTextActiveCell(ByRef sText As String)
        On Error GoTo Erreur

        ' Text that IsDate accepts and that contains "/" is converted with DateValue, so Excel
        ' stores a date value. Other text, including dates written with "-", goes in unchanged
        ' through FormulaR1C1, so a leading "=" is taken as an R1C1 formula.
        If IsDate(sText) And InStr(sText, "/", CompareMethod.Binary) > 0 Then
            WW_Excel.ActiveCell.FormulaR1C1 = DateValue(sText)
        Else
            WW_Excel.ActiveCell.FormulaR1C1 = sText
        End If

        Exit Sub
Erreur:
        Erreur("WW_SetTextActiveCell", Err.Number, Err.Description)
    End Sub

    Private Sub OO_SetTextActiveCell(ByRef sText As String)
        On Error GoTo Erreur

        Dim oCell
        ' Writes through .value first. If that assignment raises an error, the handler retries
        ' with .String so the text is stored as plain text; a failure of the retry rises to
        ' SetTextActiveCell.
        oCell = OO_Document.getCurrentSelection
        oCell.value = sText

        Exit Sub
Erreur:
        oCell.String = sText
    End Sub

    ''' <summary>
    ''' Returns "" for AP_HTML; for the other types it returns the back end's text with "," turned
    ''' into ".".
    ''' </summary>
    Public Function GetTextActiveCell() As String
        On Error GoTo Erreur
        Dim sOutput As String
        sOutput = ""
        Select Case pTypeCalc
            Case AP_TypeCalc.AP_Excel97, AP_TypeCalc.AP_Excel2000
                sOutput = WW_GetTextActiveCell()
            Case AP_TypeCalc.AP_Calc
                sOutput = OO_GetTextActiveCell()
        End Select
        Return sOutput
Erreur:
        Erreur("GetTextActiveCell", Err.Number, Err.Description)
    End Function
    Private Function WW_GetTextActiveCell() As String
        On Error GoTo Erreur
        ' Every "," becomes ".", so 12,5 reads back as 12.5, reversing ExportToTextFile's NUMBER
        ' conversion; commas inside ordinary text change too.
        WW_GetTextActiveCell = Replace(WW_Excel.ActiveCell.Value, ",", ".")
        Exit Function
Erreur:
        Erreur("WW_GetTextActiveCell", Err.Number, Err.Description)
    End Function
    Private Function OO_GetTextActiveCell() As String
        On Error GoTo Erreur
        Dim oCell
        Dim sOutput As String
        sOutput = ""
        oCell = OO_Document.getCurrentSelection
        sOutput = Replace(oCell.value, ",", ".")
        OO_GetTextActiveCell = sOutput
        Exit Function
Erreur:
        ' Errors 424 and 438 resume at the next statement. If the selection cannot be read,
        ' sOutput stays "" and "" is returned; other errors are reported.
        If Err.Number = 424 Or Err.Number = 438 Then Resume Next

        Erreur("OO_GetTextActiveCell", Err.Number, Err.Description)
    End Function
    Private Function OO_GetDateActiveCell() As String
        On Error GoTo Erreur
        Dim oCell
        Dim sOutput As String
        sOutput = ""
        oCell = OO_Document.getCurrentSelection
        ' Reads .String, the cell's displayed text, so a formatted date comes back as shown; a
        ' cell showing "0" is returned as "".
        sOutput = oCell.String
        If sOutput = "0" Then
            sOutput = ""
        End If
        OO_GetDateActiveCell = sOutput
        Exit Function
Erreur:
        If Err.Number = 424 Then Resume Next

        Erreur("OO_GetDateActiveCell", Err.Number, Err.Description)

    End Function

    ''' <summary>
    ''' Both back-end bodies are empty, so this call has no effect on either application.
    ''' </summary>
    Public Sub SetColFormat(ByRef sFormat As String)
        On Error GoTo Erreur

        Select Case pTypeCalc
            Case AP_TypeCalc.AP_Excel97, AP_TypeCalc.AP_Excel2000
                WW_SetColFormat(sFormat)
            Case AP_TypeCalc.AP_Calc
                OO_SetColFormat(sFormat)
        End Select

        Exit Sub
Erreur:
        Erreur("SetColFormat", Err.Number, Err.Description)
    End Sub

    Private Sub WW_SetColFormat(ByRef sFormat As String)
        On Error GoTo Erreur

        'SetColFormat inutile dans WW (traité via cellules)

        Exit Sub
Erreur:
        Erreur("WW_SetColFormat", Err.Number, Err.Description)
    End Sub

    Private Sub OO_SetColFormat(ByRef sFormat As String)
        On Error GoTo Erreur

        Exit Sub
Erreur:
        Erreur("OO_SetColFormat", Err.Number, Err.Description)
    End Sub

    ''' <summary>
    ''' Deletes the file at TempFilePath. Because of On Error Resume Next, a missing or locked file
    ''' is ignored and the Erreur label is never reached by errors.
    ''' </summary>
    Private Sub Class_Terminate_Renamed()
        On Error Resume Next
        Kill(TempFilePath)
        Exit Sub
Erreur:
        Erreur("Class_Terminate", Err.Number, Err.Description)
    End Sub

    'functions mergeFields
    Public Function FindMergeFields(Optional ByRef onActiveSheet As Boolean = True)
        ' Replaces G_tMergeFields with the names defined in the workbook or document. With
        ' onActiveSheet (default True), a name is kept only if selecting it succeeds, so the
        ' selection moves as a side effect; with False, every name is kept.
        On Error GoTo Erreur

        Select Case pTypeCalc
            Case AP_TypeCalc.AP_Excel97, AP_TypeCalc.AP_Excel2000
                G_tMergeFields = WW_MergeFields(onActiveSheet)
            Case AP_TypeCalc.AP_Calc
                G_tMergeFields = OO_MergeFields(onActiveSheet)
        End Select

        Exit Function
Erreur:
        Erreur("FindMergeFields", Err.Number, Err.Description)
    End Function

    ''' <summary>
    ''' Replaces G_tMergeFieldsValues with the values of names that can be selected, in collection
    ''' order. It lines up with G_tMergeFields index by index only when FindMergeFields ran with
    ''' onActiveSheet True and the names have not changed since, because both walk the same names
    ''' with the same filter.
    ''' </summary>
    Public Function FindMergeFieldsValues()
        On Error GoTo Erreur

        Select Case pTypeCalc
            Case AP_TypeCalc.AP_Excel97, AP_TypeCalc.AP_Excel2000
                G_tMergeFieldsValues = VB6.CopyArray(WW_MergeFieldsValues())
            Case AP_TypeCalc.AP_Calc
                G_tMergeFieldsValues = VB6.CopyArray(OO_MergeFieldsValues())
        End Select

        Exit Function
Erreur:
        Erreur("FindMergeFieldsValues", Err.Number, Err.Description)
    End Function

    Private Function OO_MergeFieldsValues() As String()
        On Error GoTo Erreur

        ' tValues starts with 1001 slots (0 to 1000), and i counts the kept entries. When i
        ' reaches 1000 the array grows by 1000, and at the end it is cut to exactly i entries.
        Dim tItems() As Object = VB6.CopyArray(OO_Document.NamedRanges.getElementNames())
        Dim sItem As Object
        Dim i As Integer = 0
        Dim tValues(1000) As String
        For Each sItem In tItems
            If OO_GotoCellName(sItem) Then
                ' Names containing DATE or LIBELLEBORDEREAU, in any case, are read as displayed
                ' text through OO_GetDateActiveCell. All others go through OO_GetTextActiveCell,
                ' which turns commas into points.
                If InStr(1, UCase(sItem), "DATE") Or InStr(1, UCase(sItem), "LIBELLEBORDEREAU") Then
                    tValues(i) = OO_GetDateActiveCell()
                Else
                    tValues(i) = OO_GetTextActiveCell()
                End If

                i += 1
                If i = UBound(tValues) Then ReDim Preserve tValues(i + 1000)
            End If
        Next
        ' Finding no match still yields a one-element array whose only entry was never assigned,
        ' rather than an empty array.
        If i > 0 Then
            ReDim Preserve tValues(i - 1)
        ElseIf i = 0 Then
            ReDim Preserve tValues(0)
        End If
        OO_MergeFieldsValues = VB6.CopyArray(tValues)
        Exit Function
Erreur:
        Erreur("OO_MergeFieldsValues", Err.Number, Err.Description)
    End Function

    Private Function WW_MergeFieldsValues() As String()
        On Error GoTo Erreur

        Dim sCell As Object
        Dim i As Integer = 0
        Dim tValues(1000) As String
        ' Walks every entry in WW_Excel.Names. Values come from WW_GetTextActiveCell, so unlike
        ' the Calc version there is no date special case.
        For Each sCell In WW_Excel.Names
            If WW_GotoCellName(sCell.Name) Then
                tValues(i) = WW_GetTextActiveCell()
                i += 1
                If i = UBound(tValues) Then ReDim Preserve tValues(i + 1000)
            End If
        Next
        If i > 0 Then
            ReDim Preserve tValues(i - 1)
        ElseIf i = 0 Then
            ReDim Preserve tValues(0)
        End If
        WW_MergeFieldsValues = VB6.CopyArray(tValues)
        Exit Function
Erreur:
        Erreur("WW_MergeFieldsValues", Err.Number, Err.Description)
    End Function

    Private Function OO_MergeFields(ByRef onActiveSheet As Boolean) As String()
        On Error GoTo Erreur

        Dim tItems() As Object = VB6.CopyArray(OO_Document.NamedRanges.getElementNames())
        Dim sItem As Object
        Dim i As Integer = 0
        Dim tValues(1000) As String
        For Each sItem In tItems
            ' With onActiveSheet True, a name is kept only when OO_GotoCellName selects it. With
            ' False, all names are kept without touching the selection.
            If onActiveSheet Then
                If OO_GotoCellName(sItem) Then
                    tValues(i) = sItem
                    i += 1
                End If
            Else
                tValues(i) = sItem
                i += 1
            End If
            If i = UBound(tValues) Then ReDim Preserve tValues(i + 1000)
        Next
        If i > 0 Then
            ReDim Preserve tValues(i - 1)
        ElseIf i = 0 Then
            ReDim Preserve tValues(0)
        End If
        OO_MergeFields = VB6.CopyArray(tValues)
        Exit Function
' After reporting, the partly filled buffer is returned as it stands, untrimmed.
Erreur:
        Erreur("OO_MergeFields", Err.Number, Err.Description)
        OO_MergeFields = VB6.CopyArray(tValues)
    End Function

    Private Function WW_MergeFields(ByRef onActiveSheet As Boolean) As String()
        On Error GoTo Erreur

        Dim sCell As Object
        Dim i As Integer = 0
        Dim tValues(1000) As String
        For Each sCell In WW_Excel.Names
            If onActiveSheet Then
                If WW_GotoCellName(sCell.Name) Then
                    tValues(i) = sCell.Name
                    i += 1
                End If
            Else
                tValues(i) = sCell.Name
                i += 1
            End If
            If i = UBound(tValues) Then ReDim Preserve tValues(i + 1000)
        Next
        If i > 0 Then
            ReDim Preserve tValues(i - 1)
        ElseIf i = 0 Then
            ReDim Preserve tValues(0)
        End If
        WW_MergeFields = VB6.CopyArray(tValues)
        Exit Function
Erreur:
        Erreur("WW_MergeFields", Err.Number, Err.Description)
        WW_MergeFields = VB6.CopyArray(tValues)
    End Function

    ''' <summary>
    ''' Writes each G_tMergeFieldsValues(i) into the cell named G_tMergeFields(i), then maximises
    ''' unless bMaximize is False. Both arrays must already be set, either through the properties or
    ''' through FindMergeFields and FindMergeFieldsValues.
    ''' </summary>
    Public Function MailMergeOpen(Optional ByRef bMaximize As Boolean = True)
        On Error GoTo Erreur

        Select Case pTypeCalc
            Case AP_TypeCalc.AP_Excel97, AP_TypeCalc.AP_Excel2000
                WW_MailMergeOpen()
            Case AP_TypeCalc.AP_Calc
                OO_MailMergeOpen()
        End Select
        If bMaximize Then MaximizeCalc()

        Exit Function
Erreur:
        Erreur("MailMergeOpen", Err.Number, Err.Description)
    End Function

    Private Sub OO_MailMergeOpen()
        On Error GoTo Erreur

        Dim sCell As String
        Dim i As Short
        ' Names that no longer resolve are skipped. Any other error stops the loop and is
        ' reported, unlike the Excel version, which carries on.
        For i = 0 To UBound(G_tMergeFields)
            sCell = G_tMergeFields(i)
            If OO_GotoCellName(sCell) Then OO_SetTextActiveCell(G_tMergeFieldsValues(i))
        Next

        Exit Sub

Erreur:
        Erreur("OO_MailMergeOpen", Err.Number, Err.Description)
    End Sub

    Private Sub WW_MailMergeOpen()
        On Error GoTo Erreur
        Dim bSetText As Boolean
        Dim i As Short
        Dim sCell As String

        'on parcourt alors les champs pour voir si il sont bien dans les cellules
        '(si pas de champs : par exemple pb de copie du format)
        For i = 0 To UBound(G_tMergeFields)
            sCell = G_tMergeFields(i)
            bSetText = WW_GotoCellName(sCell)
            If bSetText Then WW_SetTextActiveCell(G_tMergeFieldsValues(i))
        Next
        Exit Sub
Erreur:
        ' Resume Next continues after the failing statement, so a bad cell, or a values array
        ' shorter than the names, does not stop the remaining writes, and nothing is reported.
        Resume Next
    End Sub
     
    ''GESTION FICHIERS
    '
    ' la fonction retourne le chemin du fichier temp généré
    '
    Public Function SaveTemp() As String
        ' Both save helpers have empty error handlers, so the generated path is returned whether
        ' or not the save succeeded; for AP_HTML the result is "".
        On Error GoTo Erreur

        Dim sFileName As String = ""
        Randomize(DateAndTime.Timer)

        Select Case pTypeCalc

            Case AP_TypeCalc.AP_Calc
                ' The random name is 1 to 1000001 under G_TempDirectory with the back end's
                ' template extension, for example 523411.ots or 523411.xlt.
                sFileName = G_TempDirectory & "\" & CInt(1000000 * Rnd() + 1) & ".ots"
                OO_SaveDocument(sFileName)
            Case AP_TypeCalc.AP_Excel97, AP_TypeCalc.AP_Excel2000
                sFileName = G_TempDirectory & "\" & CInt(1000000 * Rnd() + 1) & ".xlt"
                WW_SaveDocument(sFileName)
        End Select

        Return sFileName

Erreur:
        SaveTemp = ""
        Erreur("SaveTemp", Err.Number, Err.Description)
    End Function

    ''' <summary>
    ''' Saves through the SaveAs dispatch, giving the target as a file URL with filter calc8 and
    ''' SelectionOnly True.
    ''' </summary>
    Private Function OO_SaveDocument(ByRef sFileName As String)
        On Error GoTo Erreur

        Dim tPropVal(2)
        tPropVal(0) = OO_MakePropertyValue("URL", "file:///" & Replace(sFileName, "\", "/"), OO_Calc)
        tPropVal(1) = OO_MakePropertyValue("FilterName", "calc8", OO_Calc)
        tPropVal(2) = OO_MakePropertyValue("SelectionOnly", True, OO_Calc)

        OO_CreateUnoService("com.sun.star.frame.DispatchHelper").executeDispatch(OO_DocFrame, ".uno:SaveAs", "", 0, tPropVal)

Erreur:
    End Function

    Private Function WW_SaveDocument(ByRef sFileName As String)
        On Error GoTo Erreur

        ' Takes the major version from getVersion. "14.0" gives 14, which is above 11, so the file
        ' is saved with format 56; "11.0" gives 11 and uses SaveAs with the default format.
        If CType(Split(getVersion, ".")(0), Integer) > 11 Then
            'Migration vers EXCEL 2003
            WW_Excel.ActiveWorkbook.SaveAs(sFileName, 56)
        Else
            WW_Excel.ActiveWorkbook.SaveAs(sFileName)
        End If
        ' G_DocName follows the saved name so that UpdateActiveDocument can still find the
        ' workbook after SaveAs renames it.
        G_DocName = WW_Excel.ActiveWorkbook.Name

Erreur:
    End Function

    ''' <summary>
    ''' Creates a UNO service from OO_Calc. Every dispatch here uses it to get a DispatchHelper, so
    ''' it needs OpenCalc to have run in Calc mode.
    ''' </summary>
    Public Function OO_CreateUnoService(ByRef sServiceName As String)
        On Error GoTo Erreur

        OO_CreateUnoService = OO_Calc.createInstance(sServiceName)

        Exit Function
Erreur:
        Erreur("OO_CreateUnoService", Err.Number, Err.Description)
    End Function

    ''' <summary>
    ''' Shows a single-file open dialog filtered to the back end's template types and returns the
    ''' chosen path. Cancelling leaves the result unassigned, and AP_HTML gets an empty filter.
    ''' </summary>
    Public Function ChoiceFile(Optional ByRef sDirectory As String = "") As String
        On Error GoTo Erreur

        Dim FileFilters As String = "", objFileDlg As OpenFileDialog

        Select Case pTypeCalc
            Case AP_TypeCalc.AP_Excel97, AP_TypeCalc.AP_Excel2000
                FileFilters = "Modèles Excel (*.xlt, *.xltx)|*.xlt;*.xltx"
            Case AP_TypeCalc.AP_Calc
                FileFilters = "Modèles OpenOffice (*.ots)|*.ots"
        End Select

        objFileDlg = New OpenFileDialog
        objFileDlg.Multiselect = False

        If sDirectory <> "" Then
            objFileDlg.InitialDirectory = sDirectory

        Else
            ' With no sDirectory, a G_Courrier_RepertoireModele starting with "http" is replaced
            ' by a local courriers folder under the application directory, named through
            ' nettoyerNomRepertoire(myDDC_MDI.ApplicationName). Any other value is used as the
            ' folder as it is.
            If Left$(G_Courrier_RepertoireModele, 4) = "http" Then
                objFileDlg.InitialDirectory = My.Application.Info.DirectoryPath & "\" & nettoyerNomRepertoire(myDDC_MDI.ApplicationName) & "\courriers"
            Else
                objFileDlg.InitialDirectory = G_Courrier_RepertoireModele
            End If
        End If

        objFileDlg.Filter = FileFilters
        objFileDlg.RestoreDirectory = True


        If objFileDlg.ShowDialog = Windows.Forms.DialogResult.OK Then ChoiceFile = objFileDlg.FileName


Erreur:
    End Function

    ''' <summary>
    ''' formatCells is used only by the Excel path; Calc imports with fixed filter flags.
    ''' </summary>
    Public Function InsertTextFile(ByRef sFile As String, Optional formatCells As Object = Nothing)
        On Error GoTo Erreur

        Select Case pTypeCalc
            Case AP_TypeCalc.AP_Excel97, AP_TypeCalc.AP_Excel2000
                WW_InsertTextFile(sFile, formatCells)
            Case AP_TypeCalc.AP_Calc
                OO_InsertTextFile(sFile)
        End Select

        Exit Function
Erreur:
        Erreur("InsertTextFile", Err.Number, Err.Description)
    End Function

    ''' <summary>
    ''' Loads the text file into a separate hidden Calc document and copies all of it through the
    ''' clipboard. It then pastes into the main document at its current selection and closes the
    ''' temporary document. The clipboard contents are replaced as a side effect.
    ''' </summary>
    Private Function OO_InsertTextFile(ByRef sFile As String)
        On Error GoTo Erreur

        Dim tPropVal(2), tArray(0), oOffice, oDoc, oFrame
        Dim sFileURL As String

        sFileURL = "file:///" & Replace(Replace(sFile, "\/", "\"), "\", "/")
        ReDim tArray(1)
        tArray(0) = OO_MakePropertyValue("FilterFlags", "59/9/44,34,ISO885915,1,1/1/1/1/1/1/1/1", OO_Calc)
        tArray(1) = OO_MakePropertyValue("FilterName", "Text - txt - csv (StarCalc)", OO_Calc)
        oDoc = OO_Desktop.loadComponentFromURL(sFileURL, "_blank", 0, tArray)

        oFrame = oDoc.CurrentController.Frame
        oFrame.ContainerWindow.Visible = False
        oOffice = OO_CreateUnoService("com.sun.star.frame.DispatchHelper")
        oOffice.executeDispatch(oFrame, ".uno:SelectAll", "", 0, New Object() {})
        oOffice.executeDispatch(oFrame, ".uno:Copy", "", 0, New Object() {})
        oOffice.executeDispatch(OO_DocFrame, ".uno:Paste", "", 0, New Object() {})

        oDoc.Close(True)

        Exit Function
Erreur:
        Erreur("OO_InsertTextFile", Err.Number, Err.Description)
    End Function

    ''' <summary>
    ''' Imports the file into the active sheet at A1 as a query table, with the semicolon as the
    ''' only delimiter. The two branches set identical options, except that the second also sets
    ''' TextFileColumnDataTypes from formatCells.
    ''' </summary>
    Private Function WW_InsertTextFile(ByRef sFile As String, Optional ByVal formatCells As Object = Nothing)
        On Error GoTo Erreur
        Dim QueryTable As Object

        If formatCells Is Nothing Then
            QueryTable = WW_Excel.ActiveSheet.QueryTables.add(Connection:="TEXT;" & sFile, Destination:=WW_Excel.Range("A1"))

            QueryTable.FieldNames = True
            QueryTable.RowNumbers = False
            QueryTable.FillAdjacentFormulas = False
            QueryTable.PreserveFormatting = True
            QueryTable.RefreshOnFileOpen = False
            QueryTable.RefreshStyle = 1
            QueryTable.SavePassword = False
            QueryTable.SaveData = True
            QueryTable.AdjustColumnWidth = True
            QueryTable.RefreshPeriod = 0
            QueryTable.TextFilePromptOnRefresh = False
            QueryTable.TextFileStartRow = 1
            QueryTable.TextFileParseType = 1
            QueryTable.TextFileTextQualifier = 1

            QueryTable.TextFileConsecutiveDelimiter = False
            QueryTable.TextFileTabDelimiter = False
            QueryTable.TextFileSemicolonDelimiter = True
            QueryTable.TextFileCommaDelimiter = False
            QueryTable.TextFileSpaceDelimiter = False

            ' Refreshing with BackgroundQuery False waits for the import to finish, so the cells
            ' are filled when the method returns.
            QueryTable.Refresh(BackgroundQuery:=False)

            QueryTable = Nothing
            Exit Function

        End If

        QueryTable = WW_Excel.ActiveSheet.QueryTables.add(Connection:="TEXT;" & sFile, Destination:=WW_Excel.Range("A1"))

        'This array determines the data type of each column as it is parsed. The array must contain values from the Microsoft Excel XlColumnDataType constant.
        QueryTable.TextFileColumnDataTypes = formatCells


        QueryTable.FieldNames = True
        QueryTable.RowNumbers = False
        QueryTable.FillAdjacentFormulas = False
        QueryTable.PreserveFormatting = True
        QueryTable.RefreshOnFileOpen = False
        QueryTable.RefreshStyle = 1
        QueryTable.SavePassword = False
        QueryTable.SaveData = True
        QueryTable.AdjustColumnWidth = True
        QueryTable.RefreshPeriod = 0
        QueryTable.TextFilePromptOnRefresh = False
        QueryTable.TextFileStartRow = 1
        QueryTable.TextFileParseType = 1
        QueryTable.TextFileTextQualifier = 1

        QueryTable.TextFileConsecutiveDelimiter = False
        QueryTable.TextFileTabDelimiter = False
        QueryTable.TextFileSemicolonDelimiter = True
        QueryTable.TextFileCommaDelimiter = False
        QueryTable.TextFileSpaceDelimiter = False

        QueryTable.Refresh(BackgroundQuery:=False)

        QueryTable = Nothing
        Exit Function

Erreur:
        Erreur("WW_InsertTextFile", Err.Number, Err.Description)
    End Function
    '
    '   GESTION DES CELLULES COPIER/COLLER
    '
    Public Function SelectionCopy()
        ' Copies the current selection to the clipboard in either application, ready for
        ' InsertSelectionCopy.
        On Error GoTo Erreur

        Select Case pTypeCalc
            Case AP_TypeCalc.AP_Excel97, AP_TypeCalc.AP_Excel2000
                WW_SelectionCopy()
            Case AP_TypeCalc.AP_Calc
                OO_SelectionCopy()
        End Select

        Exit Function
Erreur:
        Erreur("SelectionCopy", Err.Number, Err.Description)
    End Function

    Private Function WW_SelectionCopy()
        On Error GoTo Erreur

        WW_Excel.Selection.Copy()

        Exit Function
Erreur:
        Erreur("WW_SelectionCopy", Err.Number, Err.Description)
    End Function

    Private Function OO_SelectionCopy()
        On Error GoTo Erreur

        OO_CreateUnoService("com.sun.star.frame.DispatchHelper").executeDispatch(OO_DocFrame, ".uno:Copy", "", 0, New Object() {})

        Exit Function
Erreur:
        Erreur("OO_SelectionCopy", Err.Number, Err.Description)
    End Function

    ''' <summary>
    ''' Inserts the clipboard cells at the selection. Excel uses Selection.Insert, and Calc uses the
    ''' InsertContents dispatch with the fixed options set in OO_InsertSelectionCopy.
    ''' </summary>
    Public Function InsertSelectionCopy()
        On Error GoTo Erreur

        Select Case pTypeCalc
            Case AP_TypeCalc.AP_Excel97, AP_TypeCalc.AP_Excel2000
                WW_InsertSelectionCopy()
            Case AP_TypeCalc.AP_Calc
                OO_InsertSelectionCopy()
        End Select

        Exit Function
Erreur:
        Erreur("InsertSelectionCopy", Err.Number, Err.Description)
    End Function

    Private Function WW_InsertSelectionCopy()
        On Error GoTo Erreur

        WW_Excel.Selection.Insert(Shift:=-4121)

        Exit Function
Erreur:
        Erreur("WW_InsertSelectionCopy", Err.Number, Err.Description)
    End Function

    Private Function OO_InsertSelectionCopy()
        'InsertSelectionCopy sans delimiteurs

        On Error GoTo Erreur
        Dim tPropVal(5)

        tPropVal(0) = OO_MakePropertyValue("Flags", "A", OO_Calc)
        tPropVal(1) = OO_MakePropertyValue("FormulaCommand", 0, OO_Calc)
        tPropVal(2) = OO_MakePropertyValue("SkipEmptyCells", False, OO_Calc)
        tPropVal(3) = OO_MakePropertyValue("Transpose", False, OO_Calc)
        tPropVal(4) = OO_MakePropertyValue("AsLink", False, OO_Calc)
        tPropVal(5) = OO_MakePropertyValue("MoveMode", 0, OO_Calc)

        OO_CreateUnoService("com.sun.star.frame.DispatchHelper").executeDispatch(OO_DocFrame, ".uno:InsertContents", "", 0, tPropVal)

        Exit Function
Erreur:
        Erreur("OO_InsertSelectionCopy", Err.Number, Err.Description)
    End Function

    Public Function SelectEndOfCol()
        On Error GoTo Erreur

        Select Case pTypeCalc
            Case AP_TypeCalc.AP_Excel97, AP_TypeCalc.AP_Excel2000
                WW_SelectEndOfCol()
            Case AP_TypeCalc.AP_Calc
                OO_SelectEndOfCol()
        End Select

        Exit Function
Erreur:
        Erreur("SelectEndOfCol", Err.Number, Err.Description)
    End Function

    Private Function WW_SelectEndOfCol()
        On Error GoTo Erreur

        ' Selects from the active cell down as many rows as the used range has; active row 5 with
        ' 10 used rows selects rows 5 to 14 of the same column.
        WW_Excel.Range(WW_Excel.ActiveCell, WW_Excel.Cells(WW_Excel.ActiveCell.Row + WW_RowCount() - 1, WW_Excel.ActiveCell.Column)).Select()
        Exit Function
        
Erreur:
        Erreur("WW_SelectEndOfCol", Err.Number, Err.Description)
    End Function

    Private Function OO_SelectEndOfCol()
        On Error GoTo Erreur

        Dim oCurrentCell, oRange
        Dim iCol As Integer, iRow As Integer, iLastRow As Integer

        ' Unlike the Excel version, the bottom index does not depend on the starting row.
        oCurrentCell = OO_Document.CurrentSelection.cellAddress
        iLastRow = OO_RowCount()
        iCol = oCurrentCell.Column
        iRow = oCurrentCell.row


        ' Positions are 0-based as left, top, right, bottom. The bottom index is the last data
        ' row, the row count minus one, so 10 rows from index 4 gives bottom index 9.
        oRange = OO_Document.CurrentController.activeSheet.getCellRangeByPosition(iCol, iRow, iCol, iLastRow - 1)
        OO_Document.CurrentController.Select(oRange)

        Exit Function
Erreur:
        Erreur("OO_SelectEndOfCol", Err.Number, Err.Description)
    End Function

    Public Function SetSelectionName(ByRef sName As String)
        On Error GoTo Erreur

        Select Case pTypeCalc
            Case AP_TypeCalc.AP_Excel97, AP_TypeCalc.AP_Excel2000
                WW_SetSelectionName(sName)
            Case AP_TypeCalc.AP_Calc
                OO_SetSelectionName(sName)
        End Select

        Exit Function
Erreur:
        Erreur("SetSelectionName", Err.Number, Err.Description)
    End Function

    Private Function WW_SetSelectionName(ByRef sName As String)
        On Error GoTo Erreur

        WW_Excel.ActiveWorkbook.Names.Add(sName, WW_Excel.Selection)

        Exit Function
Erreur:
        Erreur("WW_SetSelectionName", Err.Number, Err.Description)
    End Function

    ''' <summary>
    ''' Names the current selection, first removing any range already called sName so that
    ''' addNewByName does not meet a duplicate. The name refers to the selection's AbsoluteName,
    ''' with the reference position at column 0, row 0 of the selection's sheet.
    ''' </summary>
    Private Function OO_SetSelectionName(ByRef sName As String)
        On Error GoTo Erreur

        Dim oCell, oCellAddress, tPropVal(0)

        oCellAddress = OO_Calc.Bridge_GetStruct("com.sun.star.table.CellAddress")

        If OO_Document.NamedRanges.hasByName(sName) Then
            OO_Document.NamedRanges.getByName(sName)
            OO_Document.NamedRanges.removeByName(sName)
        End If
        oCell = OO_Document.CurrentSelection
        oCellAddress.Sheet = oCell.RangeAddress.Sheet
        OO_Document.NamedRanges.addNewByName(sName, oCell.AbsoluteName, oCellAddress, 0)

        Exit Function
Erreur:
        Erreur("OO_SetSelectionName", Err.Number, Err.Description)
    End Function

    ''' <summary>
    ''' Returns 0, the function's default, for AP_HTML.
    ''' </summary>
    Public Function RowCount() As Integer
        On Error GoTo Erreur
        Select Case pTypeCalc

            Case AP_TypeCalc.AP_Excel97, AP_TypeCalc.AP_Excel2000
                Return WW_RowCount()

            Case AP_TypeCalc.AP_Calc
                Return OO_RowCount()

        End Select
        Exit Function
Erreur:
        Erreur("RowCount", Err.Number, Err.Description)
    End Function

    Private Function WW_RowCount() As Integer
        On Error GoTo Erreur
        ' Counts the rows of the used range, which starts at the first used row rather than at row
        ' 1.
        WW_RowCount = WW_Excel.ActiveSheet.usedrange.Rows.Count
        Exit Function
Erreur:
        Erreur("WW_RowCount", Err.Number, Err.Description)
    End Function

    Private Function OO_RowCount() As Integer
        On Error GoTo Erreur
        OO_RowCount = UBound(OO_Document.CurrentController.activeSheet.Data, 1) + 1
        Exit Function
Erreur:
        Erreur("OO_RowCount", Err.Number, Err.Description)
    End Function

    Public Function ColCount() As Integer
        On Error GoTo Erreur
        Select Case pTypeCalc

            Case AP_TypeCalc.AP_Excel97, AP_TypeCalc.AP_Excel2000
                Return WW_ColCount()

            Case AP_TypeCalc.AP_Calc
                Return OO_ColCount()

        End Select
        Exit Function
Erreur:
        Erreur("ColCount", Err.Number, Err.Description)
    End Function

    Private Function WW_ColCount() As Integer
        On Error GoTo Erreur
        WW_ColCount = WW_Excel.ActiveSheet.usedrange.Columns.Count
        Exit Function
Erreur:
        Erreur("WW_ColCount", Err.Number, Err.Description)
    End Function

    Private Function OO_ColCount() As Integer
        On Error GoTo Erreur
        OO_ColCount = UBound(OO_Document.CurrentController.activeSheet.Data(0), 1) + 1
        Exit Function
Erreur:
        Erreur("OO_ColCount", Err.Number, Err.Description)
    End Function
    Public Function GotoNextRow()
        On Error GoTo Erreur

        Select Case pTypeCalc
            Case AP_TypeCalc.AP_Excel97, AP_TypeCalc.AP_Excel2000
                WW_GotoNextRow()
            Case AP_TypeCalc.AP_Calc
                OO_GotoNextRow()
        End Select

        Exit Function
Erreur:
        Erreur("GotoNextRow", Err.Number, Err.Description)
    End Function

    Private Function WW_GotoNextRow()
        On Error GoTo Erreur

        ' Moves one row down in the same column by reselecting through WW_GotoCell.
        WW_GotoCell(WW_Excel.ActiveCell.Row + 1, WW_Excel.ActiveCell.Column)

        Exit Function
Erreur:
        Erreur("WW_GotoNextRow", Err.Number, Err.Description)
    End Function

    Private Function OO_GotoNextRow()
        On Error GoTo Erreur
        Dim tPropVal(1)

        ' Calc uses the GoDown dispatch with By "1" and Sel False, so the cursor moves rather than
        ' extending the selection.
        tPropVal(0) = OO_MakePropertyValue("By", "1", OO_Calc)
        tPropVal(1) = OO_MakePropertyValue("Sel", False, OO_Calc)

        OO_CreateUnoService("com.sun.star.frame.DispatchHelper").executeDispatch(OO_DocFrame, ".uno:GoDown", "", 0, tPropVal)

        Exit Function
Erreur:
        Erreur("OO_GotoNextRow", Err.Number, Err.Description)
    End Function
    Public Function AutoFill(ByRef lRow As Integer)
        On Error GoTo Erreur

        Select Case pTypeCalc
            Case AP_TypeCalc.AP_Excel97, AP_TypeCalc.AP_Excel2000
                WW_AutoFill(lRow)
            Case AP_TypeCalc.AP_Calc
                OO_AutoFill(lRow)
        End Select

        Exit Function
Erreur:
        Erreur("AutoFill", Err.Number, Err.Description)
    End Function
    Private Function WW_AutoFill(ByRef lRow As Integer)

        'NE PAS CONFONDRE AVEC RECOPIER VERS LE BAS
        On Error GoTo Erreur
        ' A zero or negative lRow does nothing in Excel; OO_AutoFill has no such check.
        If lRow <= 0 Then Exit Function

        ' Fills from the active cell to lRow rows below the selection's first row, across as many
        ' columns as Selection.Count; with selection A2:C2 and lRow 5, it fills A2:C7.
        WW_Excel.Selection.AutoFill(Destination:=WW_Excel.Range(WW_Excel.ActiveCell, WW_Excel.Cells(WW_Excel.Selection.row + lRow, WW_Excel.Selection.Column + WW_Excel.Selection.Count - 1)), Type:=0)

        Exit Function
Erreur:
        Erreur("WW_AutoFill", Err.Number, Err.Description)
    End Function

    Private Function OO_AutoFill(ByRef lRow As Integer)
        On Error GoTo Erreur

        Dim oCell, oCellAddress, oListAddresses, tArray(0)
        Dim iCol As Integer, iRow As Integer, iLastCol As Integer
        Dim CurrentSel, buildStr

        oListAddresses = OO_Calc.Bridge_GetStruct("com.sun.star.table.CellAddress")

        CurrentSel = OO_Document.CurrentSelection().RangeAddress()
        iLastCol = CurrentSel.endColumn
        iRow = CurrentSel.startRow

        ' The end cell is the selection's last column at startRow + lRow. The sheet part is cut
        ' from its AbsoluteName, so "$Feuille1.$C$7" gives "$C$7", which becomes the EndCell
        ' argument of the AutoFill dispatch.
        oCellAddress = OO_Document.CurrentController.activeSheet.getCellByPosition(iLastCol, iRow + lRow)
        tArray(0) = OO_MakePropertyValue("EndCell", Split(oCellAddress.AbsoluteName, ".")(UBound(Split(oCellAddress.AbsoluteName, "."))), OO_Calc)
        OO_CreateUnoService("com.sun.star.frame.DispatchHelper").executeDispatch(OO_DocFrame, ".uno:AutoFill", "", 0, tArray)

        Exit Function
Erreur:
        Erreur("OO_AutoFill", Err.Number, Err.Description)
    End Function

    Public Function InsertEmptyRow(ByRef lRow As Integer)
        On Error GoTo Erreur

        Select Case pTypeCalc
            Case AP_TypeCalc.AP_Excel97, AP_TypeCalc.AP_Excel2000
                WW_InsertEmptyRow(lRow)
            Case AP_TypeCalc.AP_Calc
                OO_InsertEmptyRow(lRow)
        End Select

        Exit Function
Erreur:
        Erreur("InsertEmptyRow", Err.Number, Err.Description)
    End Function

    Private Function OO_InsertEmptyRow(ByRef lRow As Integer)
        On Error GoTo Erreur

        Dim oServ As Object, i As Integer
        oServ = OO_CreateUnoService("com.sun.star.frame.DispatchHelper")
        ' Both back ends loop from 0 to lRow, so lRow + 1 rows are inserted at the selection: 2
        ' inserts 3 rows, and a negative lRow inserts none.
        For i = 0 To lRow
            oServ.executeDispatch(OO_DocFrame, ".uno:InsertRows", "", 0, New Object() {})
        Next

        Exit Function
Erreur:
        Erreur("OO_InsertEmptyRow", Err.Number, Err.Description)
    End Function

    Private Function WW_InsertEmptyRow(ByRef lRow As Integer) As Object
        On Error GoTo Erreur

        Dim i As Integer
        ' Screen updating is turned off only around the Excel loop, and the inserts go through
        ' WW_ActiveExcel's selection rather than WW_Excel.
        WW_Excel.ScreenUpdating = False
        For i = 0 To lRow
            WW_ActiveExcel.Selection.EntireRow.Insert()
        Next

        WW_Excel.ScreenUpdating = True

        Exit Function

Erreur:
        Erreur("WW_InsertEmptyRow", Err.Number, Err.Description)
    End Function

    ''' <summary>
    ''' Builds the per-column import format from the same header description as ExportToTextFile.
    ''' For Calc it is a string, passed as oFormat to OpenDocument's text branch; for Excel it is an
    ''' array of pairs. Returns "" for AP_HTML.
    ''' </summary>
    Public Function FormatExportedFile(ByRef tParam() As Object, ByRef sSepHeader As String, ByRef sSepData As String)
        On Error GoTo Erreur

        Dim output As Object

        output = ""
        Select Case pTypeCalc
            Case AP_TypeCalc.AP_Excel97, AP_TypeCalc.AP_Excel2000
                output = WW_FormatExportedFile(tParam, sSepHeader, sSepData)
            Case AP_TypeCalc.AP_Calc
                output = OO_FormatExportedFile(tParam, sSepHeader, sSepData)
        End Select

        Return output

Erreur:
        Erreur("FormatExportedFile", Err.Number, Err.Description)
    End Function

    Private Function OO_FormatExportedFile(ByRef tParam() As Object, ByRef sSepHeader As String, ByRef sSepData As String)
        On Error GoTo Erreur

        Dim tLine() As String, tCell() As String
        Dim i As Integer, k As Integer
        Dim sOutput As String
        sOutput = ""
        k = 0
        tLine = Split(tParam(0), sSepHeader)
        ' k numbers only the kept columns, starting from 1. With header records DATE (kept),
        ' NUMBER (flag "0") and VARCHAR2 (kept), the string becomes "1/4/2/2/" before trimming.
        For i = 1 To UBound(tLine)
            tCell = Split(tLine(i), sSepData)
            If tCell(16) <> "0" Then     'format (16)
                k = k + 1
                ' The type is compared upper-cased, and any type other than DATE or VARCHAR2 gets
                ' code 1.
                Select Case UCase(tCell(5))                'type (5)
                    Case "DATE"
                        sOutput = sOutput & CStr(k) & "/4/"
                    Case "VARCHAR2"
                        sOutput = sOutput & CStr(k) & "/2/"
                    Case Else   'NUMBER
                        sOutput = sOutput & CStr(k) & "/1/"
                End Select
            End If
        Next i
        ' Removes the trailing "/", so the example above gives "1/4/2/2".
        sOutput = Left(sOutput, Len(sOutput) - 1)

        Return sOutput
Erreur:
        Erreur("OO_FormatExportedFile", Err.Number, Err.Description)
    End Function

    Private Function WW_FormatExportedFile(ByRef tParam() As Object, ByRef sSepHeader As String, ByRef sSepData As String)
        On Error GoTo Erreur

        Dim tLine() As String, tCell() As String
        Dim i As Integer, k As Integer
        Dim tFormat() As Object
        tLine = Split(tParam(0), sSepHeader)
        k = 0
        ' tFormat is sized for every header record, filled from slot 0 in kept-column order, then
        ' cut to k entries; the same example gives {{1,4},{2,2}}.
        ReDim tFormat(UBound(tLine))
        For i = 1 To UBound(tLine)
            tCell = Split(tLine(i), sSepData)
            If tCell(16) <> "0" Then     'format (16)
                k = k + 1
                Select Case UCase(tCell(5))                'type (5)
                    Case "DATE"
                        tFormat(k - 1) = New Object() {k, 4}    'XlColumnDataType 4 Date
                    Case "VARCHAR2"
                        tFormat(k - 1) = New Object() {k, 2}    'XlColumnDataType 2 String
                    Case Else   'NUMBER
                        tFormat(k - 1) = New Object() {k, 1}    'XlColumnDataType 1 General
                End Select
            End If
        Next i
        ReDim Preserve tFormat(k - 1)
        Return VB6.CopyArray(tFormat)

Erreur:
        Erreur("WW_FormatExportedFile", Err.Number, Err.Description)
    End Function


    ''' <summary>
    ''' Excel returns the application's Version string, Calc returns the fixed "OO", and any error
    ''' returns "". WW_SaveDocument parses the part before the first ".".
    ''' </summary>
    Public Function getVersion() As String
        On Error GoTo Erreur
        Select Case pTypeCalc
            Case AP_TypeCalc.AP_Excel97, AP_TypeCalc.AP_Excel2000
                getVersion = WW_Excel.Version
            Case AP_TypeCalc.AP_Calc
                getVersion = "OO"
        End Select
        Exit Function
Erreur:
        getVersion = ""
    End Function
End Class
