Partial Friend Class Word

    ''' <summary>
    ''' Matches Word's wdSendToNewDocument: the merge goes to a new document, which becomes the
    ''' active one.
    ''' </summary>
    Private Const wdSendToNewDocument As Short = 0
    ''' <summary>
    ''' Matches Word's wdDoNotSaveChanges: Close discards edits without prompting.
    ''' </summary>
    Private Const wdDoNotSaveChanges As Short = 0

    ''' <summary>
    ''' Closes without saving either the held document or, given a name, the first open one whose
    ''' name contains it, so "Lettre" closes "Lettre1.doc"; on error it logs and returns False.
    ''' </summary>
    Private Function Office_CloseDoc(Optional ByVal name As String = "") As Boolean Implements _Office.CloseDoc
        On Error GoTo L1

        Dim document As Microsoft.Office.Interop.Word.Document

        If Not Vide(name) Then
            'Le premier document dont le nom contient name est fermé
            For Each document In wWord.Documents
                If InStr(document.Name, name) > 0 Then
                    document.Close(wdDoNotSaveChanges)
                    ' Clearing wDoc keeps Office_SaveDoc from using a closed document.
                    If document Is wDoc Then wDoc = Nothing
                    Exit For
                End If
            Next document
        Else
            wDoc.Close(wdDoNotSaveChanges)
            wDoc = Nothing
        End If

        Return True

L0:
        Exit Function
L1:
        WriteLog("Word.Office_CloseDoc", Err.Number, Err.Description)
        Office_CloseDoc = False
        Resume L0
    End Function

    ''' <summary>
    ''' Returns name once the bookmark is selected, or "false" without any log entry.
    ''' </summary>
    Private Function Office_GoToBookmark(ByVal name As String, Optional ByRef oStart As Object = Nothing) As String Implements _Office.GoToBookmark
        On Error GoTo L1

        'Un signet absent leve une erreur : la reponse est alors "false"
        wWord.ActiveDocument.Bookmarks(name).Select()
        ' Filled only when the caller passes a value; it gets the character position where the
        ' selection starts.
        If Not IsNothing(oStart) Then oStart = wWord.Selection.Start
        Return name

L0:
        Exit Function
L1:
        Office_GoToBookmark = "false"
        Resume L0
    End Function

    Private Function DeleteBookmark(ByVal name As String) As Boolean
        On Error GoTo L1

        wWord.ActiveDocument.Bookmarks(name).Delete()
        Return True

L0:
        Exit Function
L1:
        WriteLog("Word.DeleteBookmark", Err.Number, Err.Description)
        DeleteBookmark = False
        Resume L0
    End Function

    Private Function Office_GoToMergeField(ByVal name As String) As String Implements _Office.GoToMergeField
        On Error GoTo L1

        Dim wdField As Object
        Dim result As String
        Dim listFields() As String

        'Le premier champ de fusion de ce nom, sans tenir compte de la casse
        For Each wdField In wWord.ActiveDocument.Fields
            If wdField.Type = wdFieldMergeField Then
                ' A code such as " MERGEFIELD Nom \* MERGEFORMAT " becomes "Nom \* MERGEFORMAT",
                ' and the text before the first backslash, trimmed, is taken as the field name.
                result = Trim(Replace(wdField.Code.Text, "MERGEFIELD", ""))
                listFields = Split(result, "\")
                If LCase(Trim(listFields(0))) = LCase(name) Then
                    wdField.Select()
                    Return name
                End If
            End If
        Next wdField

        ' The caller sees name when a field is found, "" when none matches and "false" on error.
        Return ""

L0:
        Exit Function
L1:
        WriteLog("Word.Office_GoToMergeField", Err.Number, Err.Description)
        Office_GoToMergeField = "false"
        Resume L0
    End Function

    Private Function Office_Mailmerge(ByVal multiple As Boolean, Optional ByVal saveLetter As Boolean = False) As String Implements _Office.Mailmerge
        On Error GoTo L2

        Dim mainDoc As Microsoft.Office.Interop.Word.Document
        Dim dataSourceFile As String
        Dim nameLetter As String
        Dim pos As Integer

        mainDoc = wWord.ActiveDocument
        ' Rnd() lies in [0, 1), so the file name is a number from 1 to 1000001, for example
        ' 500001.txt for 0.5.
        dataSourceFile = tempPath & CType(1000000 * Rnd() + 1, Integer).ToString & ".txt"

        '1) Les signets, 2) la source de donnees des champs, 3) la fusion dans un nouveau document
        If Not InsertBookMarksValues() Then GoTo L2
        If Not CreateDataSource(dataSourceFile) Then GoTo L2
        mainDoc.MailMerge.OpenDataSource(dataSourceFile)
        mainDoc.MailMerge.Destination = wdSendToNewDocument
        mainDoc.MailMerge.Execute()
        ' The merge opened a new document that is now active; it is kept in wDoc before the
        ' template is closed unsaved.
        wDoc = wWord.ActiveDocument
        mainDoc.Close(wdDoNotSaveChanges)
        DeleteFiles(dataSourceFile)

        If Not saveLetter Then
            ' Lets the merged letter be closed later without Word asking to save it.
            wDoc.Saved = True
            Return "true"
        End If

        'La lettre prend le nom du modele avec l'extension doc
        nameLetter = mainDoc.Name
        ' For "Modele.dot", pos is 7 and the name becomes "Modele.doc"; a name without a dot gets
        ' a random number instead.
        pos = InStrRev(nameLetter, ".")
        If pos > 0 Then
            nameLetter = Left(nameLetter, pos) & "doc"
        Else
            nameLetter = CType(1000000 * Rnd() + 1, Integer).ToString & ".doc"
        End If
        ' The empty name makes Office_SaveDoc save wDoc, the merged letter.
        If Not Office_SaveDoc(tempPath & nameLetter, True, "") Then GoTo L2
        ' For tempPath "X\" this gives "X\Modele.doc,X\,Modele.doc,doc": full path, folder, file
        ' name and extension.
        Return tempPath & nameLetter & "," & tempPath & "," & nameLetter & ",doc"

L0:
        Exit Function
L2:
        WriteLog("Word.Office_Mailmerge", Err.Number, Err.Description)
        Office_Mailmerge = "false"
        Resume L0
    End Function

    ''' <summary>
    ''' Saves the first document whose name contains name, else wDoc, else the active document,
    ''' which is then kept in wDoc.
    ''' </summary>
    Private Function Office_SaveDoc(Optional ByVal path As String = "", Optional ByVal saveAs As Boolean = True, Optional ByVal name As String = "") As Boolean Implements _Office.SaveDoc
        On Error GoTo L1

        Dim document As Microsoft.Office.Interop.Word.Document

        'Si vous voulez enregistrer un document précis, vous devez inclure son nom
        If Not Vide(name) Then
            For Each document In wWord.Documents
                If InStr(document.Name, name) > 0 Then
                    wDoc = document
                    Exit For
                End If
            Next document
        End If
        If wDoc Is Nothing Then wDoc = wWord.ActiveDocument

        ' An empty path saves the document in place, under its current file.
        If Vide(path) Then
            wDoc.Save()
        ElseIf saveAs Then
            'Sauvegarde sous : le document prend ce chemin
            wDoc.SaveAs(path, wdFormatDocument)
        Else
            'Sauvegarde dans : une copie, le document garde son chemin et son historique d'annulation
            wDoc.Content.ExportFragment(path, wdFormatDocument)
        End If

        Return True

L0:
        Exit Function
L1:
        WriteLog("Word.Office_SaveDoc", Err.Number, Err.Description)
        Office_SaveDoc = False
        Resume L0
    End Function

End Class
