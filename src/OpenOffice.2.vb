' Implements the shared office interface for OpenOffice.org through UNO objects and dispatcher
' commands, using the shared document state (ooDoc, ooDesktop, ooDispatcher, ooDocFrame,
' ooDocController) and tempPath. Content is first written to a temporary file under tempPath, then
' loaded or inserted by file URL, and the file is deleted afterwards. Results come back as strings
' ("true"/"false", "oui"/"non"), and errors go to WriteLog.
Partial Class OpenOffice
    Implements _Office

    'api OpenOffice.org

    Function Office_InsertCSV(csv As String, types As String) As String Implements _Office.InsertCSV
        ' Any failure jumps to errGestion, which logs, closes the temporary model if it was
        ' opened, deletes the temporary CSV and returns "false".
        On Error GoTo errGestion

        Dim ooSheet As Object, ooSelectionObj As Object
        Dim ooSelection As Object, ooCellule As Object, ooArgs() As Object
        Dim ooZone As Object, ooModel As Object, ooC8 As Object

        'création fichier
        Dim fichierCSV As String = tempPath & CInt((1000000 * Rnd()) + 1) & ".csv"
        ' The temporary name is tempPath plus a random integer from 1 to 1000001. The CSV text is
        ' base64-encoded so Base64ToFile can write it, and a result of "false" means the write
        ' failed.
        Dim resNom As String = Base64ToFile(fichierCSV, Encode64(csv), "")
        If resNom = "false" Then GoTo errGestion

        'colorisation des types de données
        Dim datatypes As String = Office_GetCSVTypes(types)

        'ouverture du csv
        ReDim ooArgs(2)
        ' The column types from Office_GetCSVTypes are appended to the filter options, and the
        ' document stays hidden unless Visible is set.
        ooArgs(0) = SetOOProp("FilterFlags", "59/9/44,34,ISO885915,1," & datatypes)
        ooArgs(1) = SetOOProp("FilterName", "Text - txt - csv (StarCalc)")
        ooArgs(2) = SetOOProp("Hidden", Not Visible)
        ' "_blank" opens the CSV as its own document, and backslashes become slashes to form the
        ' file URL.
        ooModel = ooDesktop.loadComponentFromURL("file:///" & Replace(fichierCSV, "\", "/"), "_blank", 0, ooArgs)

        'copier
        ooC8 = ooModel.getCurrentController().getFrame()

        'obtenir la feuille de calcul
        On Error GoTo its_new
        ' If the sheet is missing, GetByName raises and control goes to its_new, which creates the
        ' sheet and resumes at the next line.
        ooSheet = ooDoc.sheets.GetByName(NOM_ONGLET_TABLEUR_INSERTION_DONNEES)
        On Error GoTo errGestion

        ooDispatcher.executeDispatch(ooC8, ".uno:SelectData", "", 0, New Object() {})
        Dim i As Integer
        ' Waits ten times on mainApp.TPause for 100 ms each while pumping messages, so the
        ' SelectData dispatch has settled before the copy.
        For i = 1 To 10
            mainApp.TPause.Interval = 100
            mainApp.TPause.Enabled = True
            Do While mainApp.TPause.Enabled
                Application.DoEvents()
            Loop
        Next
        ' The data moves through the clipboard: copied from the temporary frame, then pasted into
        ' ooDocFrame at A1 of the insertion sheet.
        ooDispatcher.executeDispatch(ooC8, ".uno:Copy", "", 0, New Object() {})

        'aller à la feuille colonne A
        ReDim ooArgs(0)
        ' ToPoint takes the form "$<sheet>.$A$1".
        ooArgs(0) = SetOOProp("ToPoint", "$" & NOM_ONGLET_TABLEUR_INSERTION_DONNEES & ".$A$1")
        ooDispatcher.executeDispatch(ooDocFrame, ".uno:GoToCell", "", 0, ooArgs)

        'coller les valeurs sur la feuille
        ooDispatcher.executeDispatch(ooDocFrame, ".uno:Paste", "", 0, New Object() {})

        'fermer le document temporaire
        ooModel.Close(True)
        ooModel = Nothing
        ooC8 = Nothing

        'selectionner la colonne A
        ooCellule = ooSheet.columns.GetByName("A")

        'obtenir la plage de données (négative)
        ooSelectionObj = ooCellule.queryContentCells(23)

        'obtenir la plage positive
        ooSelection = ooSelectionObj.getByIndex(0)

        'supprimer la plage de la datasource
        ooZone = ooSheet.getCellRangeByName("A2")
        ' The old named range is removed first so it can be rebuilt for the new data. The new
        ' range runs from A2 to the last row of the first content block in column A, so row 1 is
        ' excluded. EndRow is zero-based, so EndRow 9 gives "$A$10".
        If ooDoc.namedRanges.hasByName(NOM_COLONNE_DONNEES) Then
            ooDoc.namedRanges.removeByName(NOM_COLONNE_DONNEES)
        End If

        'créer la datasource
        ooDoc.namedRanges.addNewByName(NOM_COLONNE_DONNEES, "DONNEES.$A$2" & ":$A$" & Trim(Str(ooSelection.RangeAddress.EndRow + 1)), ooZone.CellAddress, 0)

        'Efface le fichier temporaire .CSV
        DeleteFiles(fichierCSV)

        'sortir de la datasource
        'sélectionner le premier onglet du classeur
        ReDim ooArgs(0)
        ' Moves the user back to the first tab and cell A1, away from the data sheet.
        ooArgs(0) = SetOOProp("Nr", 1)
        ooDispatcher.executeDispatch(ooDocFrame, ".uno:JumpToTable", "", 0, ooArgs)

        'sélectionner A1
        ReDim ooArgs(0)
        ooArgs(0) = SetOOProp("ToPoint", "$A$1")
        ooDispatcher.executeDispatch(ooDocFrame, ".uno:GoToCell", "", 0, ooArgs)

        Return "true"
' Reached only when the sheet lookup above fails.
its_new:
        On Error GoTo errGestion
        'créer l'onglet s'il n'existe pas
        ooDoc.sheets.insertNewByName(NOM_ONGLET_TABLEUR_INSERTION_DONNEES, ooDoc.sheets.getCount())

        ooSheet = ooDoc.sheets.GetByName(NOM_ONGLET_TABLEUR_INSERTION_DONNEES)

        ' Returns to the statement after the failed GetByName, with ooSheet now set.
        Resume Next

errGestion:
        WriteLog("OpenOffice.Office_InsertCSV", Err.Number, Err.Description)
        ' Clears the active error so that Resume Next applies during cleanup, and cleanup errors
        ' are ignored.
        On Error GoTo -1
        On Error Resume Next
        If ooModel IsNot Nothing Then ooModel.Close(True)
        DeleteFiles(fichierCSV)
        Return "false"
    End Function

    ''' <summary>
    ''' Writes the HTML to a temporary file, inserts it through Office_InsertFile and then deletes
    ''' it. If no file name comes back, nothing is inserted.
    ''' </summary>
    Sub Office_InsertTextHTML(ByRef Text As String, Optional ByRef pos As Object = Nothing, Optional ByRef carriageReturn As Boolean = False) Implements _Office.InsertTextHTML
        On Error GoTo errGestion
        Dim fichier As String

        fichier = TextToFile(Text, APIOffice.FileTypeEnum.AP_HTML)
        If Vide(fichier) Then Exit Sub

        Office_InsertFile(fichier, pos, carriageReturn)

        'Efface le fichier temporaire .html
        DeleteFiles(fichier)
Exit Sub
errGestion:
        WriteLog("OpenOffice.Office_InsertTextHTML", Err.Number, Err.Description)
    End Sub

    Function Office_IsDocSaved() As String Implements _Office.IsDocSaved
        On Error GoTo errGestion
        ' Returns "non" when the document is modified and "oui" otherwise, including when an error
        ' occurs.
        If ooDoc.isModified Then Return "non"
        Return "oui"

errGestion:
        WriteLog("Word.Office_IsDocSaved", Err.Number, Err.Description)
        Return "oui"
    End Function

    Function Office_OpenCSVFromBase64(data As String, types As String) As String Implements _Office.OpenCSVFromBase64
        On Error GoTo errGestion
        On Error GoTo errGestion
        ' The data is already base64, so it is written unchanged to a random temporary CSV.
        Dim fData As String = tempPath & CInt((1000000 * Rnd()) + 1) & ".csv"
        Base64ToFile(fData, data, "")

        'création d'un fichier vierge temporaire
        Dim fTmp As String = tempPath & CInt((1000000 * Rnd()) + 1) & ".csv"
        ' Writes a blank CSV so there is a file to open as the host document.
        Dim f As Short = CShort(FreeFile())
        FileOpen(f, fTmp, OpenMode.Output)
        PrintLine(f, "")
        FileClose(f)

        'démarrer openoffice puis ajustes l'option CSV
        Office_OpenDocFromPath(fTmp, False)

        Dim datatypes As String = Office_GetCSVTypes(types)

        'charger le csv
        Dim sheet As Object
        ' The sheet is taken from ooDoc's current controller after the open. The data file is
        ' linked in with UTF8 options, and setLinkMode is called before that file is deleted.
        sheet = ooDoc.CurrentController.ActiveSheet
        sheet.Link("file:///" & Replace(fData, "\", "/"), "", "Text - txt - csv (StarCalc)", "59/9/44,34,UTF8,1," & datatypes, 1)
        sheet.setLinkMode(0)

        'Efface le fichier de données temporaire .CSV
        DeleteFiles(fData)

        Return "true"

errGestion:
        WriteLog("Excel.Err_OpenCSVFromBase64", Err.Number, Err.Description & " ; " & fData)
        Return "false"
    End Function

    Sub Office_InsertFile(ByRef path As String, Optional ByRef pos As Object = Nothing, Optional ByRef carriageReturn As Boolean = False) Implements _Office.InsertFile
        On Error GoTo errGestion

        Dim typef As String, ooArgs(1) As Object
        ' The import filter is chosen by extension: "ott"/"odt" use writer8_template, Word
        ' extensions use "Microsoft Word", "html"/"htm" use HTML, and anything else is read as
        ' RTF. For example, "a.docx" gives "Microsoft Word".
        typef = GetTypeFile(path)
        ooArgs(0) = SetOOProp("Name", "file:///" & Replace(path, "\", "/"))
        If typef = "ott" Or typef = "odt" Then
            ooArgs(1) = SetOOProp("Filter", "writer8_template")
        ElseIf typef = "dot" Or typef = "doc" Or typef = "dotx" Or typef = "docx" Then
            ooArgs(1) = SetOOProp("Filter", "Microsoft Word")
        ElseIf typef = "html" Or typef = "htm" Then
            ooArgs(1) = SetOOProp("Filter", "HTML (StarWriter)")
        Else
            ooArgs(1) = SetOOProp("Filter", "Rich Text Format")
        End If
        'Positionne le curseur à la position passée en paramètre
        If pos IsNot Nothing Then ooDocController.Select(pos)
        'insertion du document
        ooDispatcher.executeDispatch(ooDocFrame, ".uno:InsertDoc", "", 0, ooArgs)

        ' ooArgs is reused here, still holding the insert arguments.
        If carriageReturn Then ooDispatcher.executeDispatch(ooDocFrame, ".uno:InsertPara", "", 0, ooArgs)
Exit Sub
errGestion:
        WriteLog("OpenOffice.Office_InsertFile", Err.Number, Err.Description)
    End Sub

    Sub Office_InsertImageBase64(ByVal base64 As String, ByVal extension As String, Optional ByRef pos As Object = Nothing, Optional ByVal carriageReturn As Boolean = False) Implements _Office.InsertImageBase64
        On Error GoTo errGestion
        ' Empty data or an empty extension inserts a single space instead.
        If Vide(base64) Or Vide(extension) Then Office_InsertText(" ", Nothing, False) : Exit Sub

        Dim nomF As String, ooArgs() As Object, ipos As Integer
        'On enlève tout ce qui se trouve après l'extension
        ipos = base64.LastIndexOf(vbTab & extension)
        ' Cuts the data at the last tab followed by the extension. With extension "png",
        ' "AAAA\tpng…" becomes "AAAA".
        If ipos > -1 Then base64 = base64.Substring(0, ipos)

        ' "png" becomes ".png" so the temporary file gets a proper suffix.
        If Left(extension, 1) <> "." Then extension = "." & extension
        nomF = Base64ToFile(tempPath & CInt((1000000 * Rnd()) + 1) & extension, base64, "")
        ReDim ooArgs(1)
        If Not Vide(nomF) And nomF <> "false" Then
            ooArgs(0) = SetOOProp("FileName", "file:///" & Replace(nomF, "\", "/"))
            ooArgs(1) = SetOOProp("AsLink", "false")

            ' The graphic is embedded rather than linked, and Escape then leaves the image
            ' selection so typing continues after it.
            ooDispatcher.executeDispatch(ooDocFrame, ".uno:InsertGraphic", "", 0, ooArgs)

            'Positionne le curseur à la fin de l'image
            ooDispatcher.executeDispatch(ooDocFrame, ".uno:Escape", "", 0, New Object() {})

            If carriageReturn Then ooDispatcher.executeDispatch(ooDocFrame, ".uno:InsertPara", "", 0, ooArgs)

            ' Deletes the temporary file, which happens only when it was written successfully.
            DeleteFiles(nomF)
        End If
Exit Sub
errGestion:
        WriteLog("Word.Office_InsertImageBase64", Err.Number, Err.Description)
    End Sub
End Class
