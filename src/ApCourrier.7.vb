Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports Microsoft.VisualBasic.Compatibility
Imports Microsoft.VisualBasic.PowerPacks

Partial Friend Class ApCourrier

    Private Function OO_MergeFieldsObject() As Object()
        ' PARAM:      Retourne un tableau des objets UNO pour chaque mergefield 
        '             (Insertion - Champs - Autres - Champs de texte - Champs Utilisateur)
        ' RETOUR:     le tableau des objets
        On Error GoTo Erreur_OO_MergeFieldsObject
        Dim vEnumTextFields As Object
        Dim aResultObject(0) As Object
        Dim oField As Object

        vEnumTextFields = OO_Document.getTextFields().createEnumeration()
        Do While vEnumTextFields.hasMoreElements()
            oField = vEnumTextFields.nextElement()
            If oField.supportsService("com.sun.star.text.TextField.User") Then
                ' The array always keeps one spare empty slot at its end: each match fills the
                ' last slot and then adds a new one.
                aResultObject(UBound(aResultObject)) = oField
                ReDim Preserve aResultObject(UBound(aResultObject) + 1)
            End If
        Loop
        ' The spare slot is dropped only when at least one field was found. For example, two
        ' fields grow the array to UBound 2, and trimming leaves UBound 1. With no fields the
        ' result is one empty slot, not an empty array.
        If UBound(aResultObject) > 0 Then
            ReDim Preserve aResultObject(UBound(aResultObject) - 1)
        End If
        OO_MergeFieldsObject = VB6.CopyArray(aResultObject)
        Exit Function
        '
Erreur_OO_MergeFieldsObject:
        Erreur("OO_MergeFieldsObject", Err.Number, Err.Description)
        ' On failure the caller gets whatever was gathered so far, which can still end with the
        ' spare empty slot.
        OO_MergeFieldsObject = VB6.CopyArray(aResultObject)
        Exit Function
    End Function

    Private Function OO_ReplaceDatabaseFieldByMergeField() As Boolean
        ' PARAM:      Remplace Pour chaque objet du tableau G_tDatabaseFieldsObject 
        '             et j'insère un mergefield 
        ' RETOUR:     True en cas de succès sinon false
        On Error GoTo Erreur_OO_ReplaceDatabaseFieldByMergeField
        Dim vCursor As Object
        Dim vDbColumn As Object ' tDatabaseFields
        Dim sDbColumnName As String
        Dim bChangeDone As Boolean

        bChangeDone = False

        ' sauvegarde du curseur
        ' première sauvegarde du curseur et des valeurs de view.
        vCursor = OO_DocController.getViewCursor

        ' je vais à l'objet
        ' je supprime le database field
        ' je colle
        ' je passe à la ligne suivante
        If UBound(G_tDatabaseFieldsObject) > 0 Then
            For Each vDbColumn In G_tDatabaseFieldsObject
                sDbColumnName = vDbColumn.getTextFieldMaster().Name
                ' goto start
                OO_DocController.Select(vDbColumn.getAnchor())
                OO_InsertMergeField(sDbColumnName, "")
                bChangeDone = True
            Next
        End If

        ' True only when at least one field went through the loop.
        OO_ReplaceDatabaseFieldByMergeField = bChangeDone
        Exit Function
Erreur_OO_ReplaceDatabaseFieldByMergeField:
        OO_ReplaceDatabaseFieldByMergeField = False
        Erreur("OO_ReplaceDatabaseFieldByMergeField", Err.Number, Err.Description)
        Exit Function
    End Function


    Private Function OO_JumpToBookMark(ByRef sBookMark As String, Optional ByRef bJump As Boolean = False)
        'Cherche BookMark par son nom et
        '  procède éventuellement au saut
        '  retourne un pointeur sur la position
        ' Tiré de:
        ' http://www.oooforum.org/forum/viewtopic.phtml?p=23719#23719
        ' PARAM:      nom du BookMark
        '             drapeau de saut
        ' RETOUR:     pointeur de position
        Dim oPos As Object
        On Error GoTo Erreur_OO_JumpToBookMark

        oPos = New Object

        ' Callers cannot rely on Is Nothing to mean failure. Only error 1001 (missing bookmark)
        ' returns Nothing and skips the error report. Other errors return the plain object created
        ' above.
        oPos = OO_Document.BookMarks.getByName(sBookMark).getAnchor
        If bJump Then
            OO_DocController.Select(oPos)
        End If
        OO_JumpToBookMark = oPos
        Exit Function

Erreur_OO_JumpToBookMark:

        Select Case Err.Number
            Case 1001
                ' le bookmark n'existe pas donc je retourne nothing
                OO_JumpToBookMark = Nothing
                Exit Function
        End Select

        Erreur("OO_JumpToBookMark", Err.Number, Err.Description)
        OO_JumpToBookMark = oPos
        Exit Function
    End Function


    Private Function OO_DeleteBookMark(ByRef sName As String)
        ' supprime un BookMark par son nom
        ' Tiré de:
        ' http://documentation.openoffice.org/BOOKS1/OOoBASIC/BOOKOOoBASIC03.htm#_Toc13936886
        On Error GoTo Erreur_OO_DeleteBookMark
        Dim args(0) As Object
        Dim oDispatcher As Object
        '
        oDispatcher = OO_CreateUnoService("com.sun.star.frame.DispatchHelper")
        args(0) = OO_MakePropertyValue("Bookmark", sName, OO_ServiceManager)
        ' The dispatch acts on OO_DocFrame, so it works on whichever document that frame shows.
        oDispatcher.executeDispatch(OO_DocFrame, ".uno:DeleteBookmark", "", 0, args)
        '
        Exit Function
Erreur_OO_DeleteBookMark:
        Erreur("OO_DeleteBookMark", Err.Number, Err.Description)
        Exit Function
    End Function

    Private Sub OO_InsertText(ByRef sText As String, ByRef oPos As Object, Optional ByRef bReturn As Boolean = False)
        On Error GoTo Erreur_OO_InsertText
        Dim vArgs(0) As Object
        Dim oDispatch As Object
        Dim oText As Object

        ' on sélectionne le document
        oText = OO_Document.Text

        ' on référence le dispatcher
        oDispatch = OO_CreateUnoService("com.sun.star.frame.DispatchHelper")
        vArgs(0) = OO_MakePropertyValue("Text", sText, OO_ServiceManager)

        ' si le pointeur de position est renseigné je l'utilise.
        ' sinon je prend la position du curseur.
        If oPos Is Nothing = False Then
            OO_DocController.Select(oPos)
        End If

        ' j'insère le texte et ensuite je crée un nouveau
        ' paragraphe si besoin.
        oDispatch.executeDispatch(OO_DocFrame, ".uno:InsertText", "", 0, vArgs)
        If bReturn Then
            ' The same argument array is passed again here.
            oDispatch.executeDispatch(OO_DocFrame, ".uno:InsertPara", "", 0, vArgs)
        End If
        Exit Sub

Erreur_OO_InsertText:
        Erreur("OO_InsertText", Err.Number, Err.Description)
    End Sub

    ''' <summary>
    ''' Every dispatch below targets the current selection in OO_DocFrame, so callers must place the
    ''' selection first.
    ''' </summary>
    Private Function OO_InsertMergeField(ByRef sName As String, ByRef sFormat As String)
        ' Voir la documentation de OpenOffice.org 3 au chapitre 18.12
        ' http://documentation.openoffice.org/manuals/oooauthors3/0300_OOoAuthors3_Chap_Reference.pdf
        ' Page 121.
        On Error GoTo Erreur_OO_InsertMergeField
        Dim args(5) As Object
        Dim oDispatcher As Object

        oDispatcher = OO_CreateUnoService("com.sun.star.frame.DispatchHelper")
        args(0) = OO_MakePropertyValue("Type", 20, OO_ServiceManager)
        args(1) = OO_MakePropertyValue("SubType", 1, OO_ServiceManager)
        args(2) = OO_MakePropertyValue("Name", sName, OO_ServiceManager)
        ' Content equals the name, so the field shows its own name until it is filled.
        args(3) = OO_MakePropertyValue("Content", sName, OO_ServiceManager)
        args(4) = OO_MakePropertyValue("Format", -1, OO_ServiceManager)
        args(5) = OO_MakePropertyValue("Separator", " ", OO_ServiceManager)
        '
        oDispatcher.executeDispatch(OO_DocFrame, ".uno:InsertField", "", 0, args)
        Exit Function
Erreur_OO_InsertMergeField:
        Erreur("OO_InsertMergeField", Err.Number, Err.Description)
        Exit Function
    End Function

    Private Sub OO_InsertText_OLD(ByRef sText As String, ByRef oPos As Object)
        On Error GoTo Erreur_OO_InsertText
        Dim oText As Object
        Dim oDispatch As Object
        Dim oViewCursor As Object

        ' on sélectionne le document :
        oText = OO_Document.Text

        ' Avec l'utilisation du Clipboard, il y a moyen de conserver
        ' une partie de la mise en page du texte oritinal.
        ' et de conserver les Sauts de lignes.
        My.Computer.Clipboard.Clear()
        My.Computer.Clipboard.SetText(sText)

        ' on référence le dispatche
        oDispatch = OO_CreateUnoService("com.sun.star.frame.DispatchHelper")

        ' ajout d'une chaîne d'argument convenable
        ' si le pointeur de position est renseigné je l'utilise.
        ' sinon je prend la position du curseur.
        If oPos Is Nothing = True Then
            ' j'utilise la position du curseur
            oViewCursor = OO_DocController.ViewCursor
            oDispatch.executeDispatch(OO_DocFrame, ".uno:Paste", "", 0, New Object() {})
        Else
            ' je lance le coller à la bonne position.
            OO_DocController.Select(oPos)
            oDispatch.executeDispatch(OO_DocFrame, ".uno:Paste", "", 0, New Object() {})
        End If

        Exit Sub

Erreur_OO_InsertText:
        Erreur("OO_InsertText", Err.Number, Err.Description)
    End Sub

    Private Sub OO_InsertTableOnBookMark(ByRef sBookMark As String)
        ' Affiche temporairement le BookMark pour ensuite convertir
        ' le texte inclus en tableau
        ' Le type de séparateur utilisé sera une tabulation
        On Error GoTo Erreur_OO_InsertTableOnBookMark
        Dim sSelection As String
        Dim oPos As Object

        ' sélectionne le bookmark.
        OO_HighLightBookMark(sBookMark)

        ' conversion de la sélection en tableau
        OO_ConvertSelectionToTable()
        Exit Sub

Erreur_OO_InsertTableOnBookMark:
        Erreur("OO_InsertTableOnBookMark", Err.Number, Err.Description)
    End Sub

    Private Sub OO_ConvertSelectionToTable()
        ' Tiré de:
        ' http://www.oooforum.org/forum/viewtopic.phtml?p=21646#21646
        ' Convertit le bookmark en tableau
        On Error GoTo Erreur_OO_ConvertSelectionToTable
        Dim args(4) As Object
        Dim oDispatcher As Object

        ' on selectionne le texte
        oDispatcher = OO_CreateUnoService("com.sun.star.frame.DispatchHelper")
        ' Each paragraph of the selection becomes a row, and each tab starts a new cell. For
        ' example, "Nom<tab>Ville" gives one row of two cells.
        args(0) = OO_MakePropertyValue("Delimiter", ControlChars.Tab, OO_ServiceManager)
        ' No header row, so RepeatHeaderLines stays 0. Borders are drawn.
        args(1) = OO_MakePropertyValue("WithHeader", False, OO_ServiceManager)
        args(2) = OO_MakePropertyValue("RepeatHeaderLines", 0, OO_ServiceManager)
        args(3) = OO_MakePropertyValue("WithBorder", True, OO_ServiceManager)
        args(4) = OO_MakePropertyValue("DontSplitTable", False, OO_ServiceManager)
        oDispatcher.executeDispatch(OO_DocFrame, ".uno:ConvertTextToTable", "", 0, args)
        Exit Sub

Erreur_OO_ConvertSelectionToTable:
        Erreur("OO_ConvertSelectionToTable", Err.Number, Err.Description)
    End Sub

    Private Sub OO_HighLightBookMark(ByRef sBookMark As String)
        ' Met en surbrillance le bookmark
        ' Associe et compare aussi
        ' La position du pointeur avec celle du bookmark 
        ' afin de déterminer le positionnement des 
        ' resultats sous forme de tableau.
        ' Tiré de:
        ' http://www.oooforum.org/forum/viewtopic.phtml?p=23719#23719
        On Error GoTo Erreur_OO_HighLightBookMark
        Dim vTempCur As Object
        Dim oTextCur As Object
        Dim oBookMark As Object

        oBookMark = New Object

        ' Match the cursor with a text cursor
        vTempCur = OO_DocController.getViewCursor()
        ' Select moves the view cursor, so this text cursor keeps the position the view cursor had
        ' before the jump.
        oTextCur = OO_Document.Text.createTextCursorByRange(vTempCur)

        ' Select the bookmark on the text cursor
        oTextCur.gotoRange(vTempCur, False)
        oBookMark = OO_JumpToBookMark(sBookMark)
        OO_DocController.Select(oBookMark)

        ' Back to original position of text cursor
        vTempCur.GoUp(1, False)
        ' With True the view cursor keeps its anchor where GoUp left it and extends to the saved
        ' position. The selection left behind is that span, and the table conversion then uses it.
        vTempCur.gotoRange(oTextCur, True)
        Exit Sub

Erreur_OO_HighLightBookMark:
        Erreur("OO_HighLightBookMark", Err.Number, Err.Description)
    End Sub

End Class
