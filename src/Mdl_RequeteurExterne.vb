Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports System.Windows.Forms
Imports Microsoft.VisualBasic.PowerPacks
Imports Microsoft.VisualBasic.Compatibility
Imports System.Math
Module Mdl_RequeteurExterne
	
    ''' <summary>
    ''' Lists the templates with the spreadsheet extension in the Requeteur subfolder and returns
    ''' element 0 of that list to Flex.
    ''' </summary>
    Public Sub DDC_RequeteurListeModele(ByRef tParam() As Object, ByRef oFlex As AxShockwaveFlashObjects.AxShockwaveFlash)
        On Error GoTo DDC_RequeteurListeModele_Error
        '
        Const PROCEDURE As String = "DDC_RequeteurListeModele"
        Dim aLst() As String
        Dim aXMLParam(3) As String
        '
        If UBound(tParam) <= 0 Then Exit Sub
        aLst = sCommunListeFichier(G_Courrier_RepertoireModele & "\Requeteur\", G_ApTableur.Extension)
        Call initXMLParam(aXMLParam)
        aXMLParam(0) = PROCEDURE
        aXMLParam(1) = aLst(0)
        aXMLParam(2) = ""
        aXMLParam(3) = ""
        Call oFlex.SetReturnValue(sSetReturnValueXML(aXMLParam))
        Exit Sub
        '
DDC_RequeteurListeModele_Error:
        '
        Call Erreur(PROCEDURE & "_Error", Err.Number, Err.Description)
        '
    End Sub
    ''' <summary>
    ''' Fills a spreadsheet template with exported data and parameters, names ranges over both, and
    ''' extends formula merge fields over the data rows. It then shows the sheet and returns the
    ''' opened path to Flex.
    ''' </summary>
    Function DDC_RequeteurOuvrir(ByRef tParam() As Object, ByRef oFlex As AxShockwaveFlashObjects.AxShockwaveFlash) As Object
        On Error GoTo DDC_RequeteurOuvrir_Error
        Const PROCEDURE As String = "DDC_RequeteurOuvrir"
        '
        Dim sheets(1) As Object
        Dim sheetsName(1) As Object
        '
        Dim pathFile As String
        Dim Champs As Object
        Dim lstFiche As String
        Dim sheetName As String
        '
        Dim X As Integer
        Dim lon As Integer
        Dim col As Integer
        Dim row As Integer
        Dim MergeField As Object
        '
        Dim aXMLParam(3) As String
        '
        Dim sFirstSheet As String
        '
        sFirstSheet = ""
        ' An empty path skips all work and sends no reply.
        If tParam(0) <> "" Then
            pathFile = CStr(tParam(0))
            ' Doubled backslashes are collapsed; the next line then restores a leading pair, so
            ' "\\srv\dir" becomes "\srv\dir" and then "\\srv\dir" again.
            pathFile = Replace(pathFile, "\\", "\")
            If Left(pathFile, 1) = "\" Then pathFile = "\" & pathFile
            'Export des champs pour fusion
            sheets(0) = tParam(1)
            sheets(1) = tParam(2)
            sheetsName(0) = tParam(3)
            sheetsName(1) = tParam(4)
            ' Falls back to tParam(5) when the given template is missing; the fallback path itself
            ' is not checked.
            If Not CreateObject("Scripting.FileSystemObject").FileExists(pathFile) Then
                pathFile = CStr(tParam(5))
            End If
            ' Data sheets are exported before Calc opens the template, and lstFiche is reused for
            ' the parameter export later.
            lstFiche = G_ApTableur.ExportToTextFile(sheets, G_SEPARATEUR2, G_SEPARATEUR3, False)
            Call G_ApTableur.OpenCalc()
            
            Call G_ApTableur.OpenDocument(pathFile, Nothing)
            Call G_ApTableur.MinimizeCalc()
            ' Fills G_ApTableur.MergeFields, which the formula loop further down reads.
            Call G_ApTableur.FindMergeFields(False)
            '' ouverture de la feuille champs
            ''
            Call G_ApTableur.GotoSheetName("Donnees")
            Call G_ApTableur.GotoCell(1, 1)
            ' insertion des champs
            Champs = G_ApTableur.FormatExportedFile(sheets, G_SEPARATEUR2, G_SEPARATEUR3)
            Dim xItem() As Long
            ' Element 1 of each Champs entry becomes a Long per column for InsertTextFile; a
            ' non-array result passes Nothing.
            If IsArray(Champs) Then
                ReDim xItem(UBound(Champs))
                For lon = 0 To UBound(Champs)
                    xItem(lon) = CLng(Champs(lon)(1))
                Next lon
            Else
                xItem = Nothing
            End If
            G_ApTableur.InsertTextFile(lstFiche, xItem)
            Dim rowContent As Integer
            ' Taken right after the data insert, before the parameter insert, because rowContent
            ' later sizes the formula expansion to the data rows.
            rowContent = G_ApTableur.RowCount
            ' Each data column is named COLn from row 2 down, leaving the header row out.
            For col = 1 To G_ApTableur.ColCount
                Call G_ApTableur.GotoCell(2, col)
                Call G_ApTableur.SelectEndOfCol()
                Call G_ApTableur.SetSelectionName("COL" & col)
            Next col
            ''
            ' ouverture de la feuille paramètres
            On Error GoTo ExecutionRequeteur
            lstFiche = G_ApTableur.ExportToTextFile(sheetsName, G_SEPARATEUR2, G_SEPARATEUR3, False)
            Call G_ApTableur.GotoSheetName("Parametres")
            Call G_ApTableur.GotoCell(1, 1)
            ' insertion des paramètres
            Call G_ApTableur.InsertTextFile(lstFiche, Nothing)
            Dim rowLimit As Integer
            rowLimit = G_ApTableur.RowCount
            ' Parameter n sits in sheet row n+1; its four columns get the names PARAMn,
            ' PARAM_FONCn, PARAM_VALn and PARAM_EXECn.
            For row = 1 To rowLimit
                Call G_ApTableur.GotoCell(row + 1, 1)
                Call G_ApTableur.SetSelectionName("PARAM" & row)
                Call G_ApTableur.GotoCell(row + 1, 2)
                Call G_ApTableur.SetSelectionName("PARAM_FONC" & row)
                Call G_ApTableur.GotoCell(row + 1, 3)
                Call G_ApTableur.SetSelectionName("PARAM_VAL" & row)
                Call G_ApTableur.GotoCell(row + 1, 4)
                Call G_ApTableur.SetSelectionName("PARAM_EXEC" & row)
            Next row
            ''
ExecutionRequeteur:
            ' Also reached by normal fall-through, where Err.Number is 0 and nothing is reported.
            If Err.Number <> 0 Then Call Erreur(PROCEDURE & "_Error", Err.Number, Err.Description)
            ' Clears the active exception so the ordinary handler can be set again for the rest of
            ' the function.
            On Error GoTo -1
            On Error GoTo DDC_RequeteurOuvrir_Error
            Dim tabMergeField() As String ' tableau des merge field
            tabMergeField = CType(VB6.CopyArray(G_ApTableur.MergeFields), String())

            For X = 0 To UBound(tabMergeField)
                MergeField = tabMergeField(X)
                ' Only merge fields containing FORMULE are expanded.
                If InStr(1, MergeField, "FORMULE") > 0 Then
                    '' Gestion du MergeField référencant une formule
                    '
                    If InStr(1, MergeField, "_") > 0 Then
                        ' The sheet suffix is the text after the last underscore: "FORMULE_3"
                        ' targets "Listing 3".
                        sheetName = "Listing " + Split(MergeField, "_")(UBound(Split(MergeField, "_")))
                    Else
                        sheetName = "Listing 1"
                    End If
                    If sFirstSheet = "" Then sFirstSheet = sheetName
                    Call G_ApTableur.GotoSheetName(sheetName)
                    Call G_ApTableur.GotoCellName(CStr(MergeField))
                    Call G_ApTableur.GotoNextRow()
                    ' For rowContent 10, inserts 7 empty rows below the field, then autofills from
                    ' the field cell over 8 rows.
                    Call G_ApTableur.InsertEmptyRow(rowContent - 3)
                    Call G_ApTableur.GotoCellName(CStr(MergeField))
                    Call G_ApTableur.AutoFill(rowContent - 2)
                End If
            Next X
            ' Returns to the first Listing sheet that was expanded, if any.
            If sFirstSheet <> "" Then Call G_ApTableur.GotoSheetName(sFirstSheet)
            Call G_ApTableur.MaximizeCalc()
            G_ApTableur.Saved = True
            Call initXMLParam(aXMLParam)
            aXMLParam(0) = "DDC_RequeteurOuvrir"
            ' Reports the path actually opened, which is tParam(5) when the given template did not
            ' exist.
            aXMLParam(1) = pathFile
            aXMLParam(2) = ""
            aXMLParam(3) = ""
            Call oFlex.SetReturnValue(sSetReturnValueXML(aXMLParam))
        End If
        Exit Function
        '
DDC_RequeteurOuvrir_Error:
        '
        Call Erreur(PROCEDURE & "_Error", Err.Number, Err.Description)
        '
    End Function
End Module
