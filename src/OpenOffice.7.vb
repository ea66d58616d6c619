Imports Microsoft.VisualBasic.Compatibility.VB6

Partial Friend Class OpenOffice
    Implements _Office

    ''' <summary>
    ''' Insertion des valeurs de tous les bookmarks.
    ''' </summary>
    Private Function InsertBookMarksValues() As Boolean
        ' Any runtime error in the loops below jumps to err_, including an error raised inside a
        ' helper call. err_ logs it and makes the function return False, and values already
        ' inserted stay in the document.
        On Error GoTo err_

        Dim i, j, t, c, cpt, x As Integer, dumyArgs() As Object = New Object() {}, refSel As New Object, valueMulti() As String
        Dim value As String, TypeSignet As String, idsMulti() As String, tableau() As String, idCelulle As String
        Dim end_ As String, b64 As String
        Dim id As Object

        ' Nothing is inserted, and True is returned, when Global_Renamed.TVide reports
        ' globalBookmarks as empty.
        If Not Global_Renamed.TVide(APIOffice.globalBookmarks) Then
            For i = 0 To UBound(APIOffice.globalBookmarks)
                id = APIOffice.globalBookmarks(i).id


                value = APIOffice.globalBookmarks(i).Contenu
                TypeSignet = APIOffice.globalBookmarks(i).TypeSignet
                ' One entry may list several bookmark ids in idsMulti, and the same Contenu is
                ' written at each of them in array order.
                idsMulti = CopyArray(APIOffice.globalBookmarks(i).idsMulti)
                For t = 0 To UBound(idsMulti)
                    ' An id is processed only when Office_GoToBookmark returns that same id.
                    ' refSel then holds the position that the DOCUMENT branch passes to its insert
                    ' calls; the other branches write at the current cursor by passing Nothing.
                    If Office_GoToBookmark(idsMulti(t), refSel) = idsMulti(t) Then
                        ' The bookmark is removed through the dispatcher before anything is
                        ' written at its place.
                        DeleteBookmark(idsMulti(t))
                        'Saisie Texte WikiLike
                        If TypeSignet = "DOCUMENT" And Not Vide(value) Then
                            ' The client-entry separators are turned back into the plain column
                            ' and line separators only after this split, so restored line
                            ' separators stay inside a piece instead of splitting it.
                            valueMulti = Split(value, APIOffice.SEP_BOOKMARK_TAB_LINE)
                            For j = 0 To UBound(valueMulti)
                                valueMulti(j) = Replace(valueMulti(j), APIOffice.SEP_BOOKMARK_TAB_COL_SAISIE_CLIENT, APIOffice.SEP_BOOKMARK_TAB_COL)
                                valueMulti(j) = Replace(valueMulti(j), APIOffice.SEP_BOOKMARK_TAB_LINE_SAISIE_CLIENT, APIOffice.SEP_BOOKMARK_TAB_LINE)
                                ' Code 1 inserts base64 RTF, 2 plain text, 3 RTF and 4 HTML, each
                                ' at refSel. The text starts at the third character, so the piece
                                ' "2-Hello" inserts "Hello" as plain text. An empty piece maps to
                                ' 0 and inserts nothing, and a first character that is not a digit
                                ' makes CInt raise, which ends the whole function through err_.
                                Select Case If(Vide(valueMulti(j)), 0, CInt(Left(valueMulti(j), 1)))
                                    Case 1
                                        Office_InsertTextRTFBase64(Mid(valueMulti(j), 3, Len(valueMulti(j))), refSel, True)
                                    Case 2
                                        Office_InsertText(Mid(valueMulti(j), 3, Len(valueMulti(j))), refSel, True)
                                    Case 3
                                        Office_InsertTextRTF(Mid(valueMulti(j), 3, Len(valueMulti(j))), refSel, True)
                                    Case 4
                                        Office_InsertTextHTML(Mid(valueMulti(j), 3, Len(valueMulti(j))), refSel, True)
                                End Select
                                ' A paragraph break separates pieces, so n pieces give n-1 breaks
                                ' and none follows the last one.
                                If Not j = UBound(valueMulti) Then ooDispatcher.executeDispatch(ooDocFrame, ".uno:InsertPara", "", 0, New Object() {})
                            Next j
                            'Saisie Tableau
                        ElseIf TypeSignet = "TABLEAU" Then
                            valueMulti = Split(value, APIOffice.SEP_BOOKMARK_TAB_LINE)
                            For j = 0 To UBound(valueMulti)
                                ' Rows come from the line separator and cells from the column
                                ' separator, so two lines of three cells each give j from 0 to 1
                                ' and c from 0 to 2.
                                tableau = Split(valueMulti(j), APIOffice.SEP_BOOKMARK_TAB_COL)
                                For c = 0 To UBound(tableau)
                                    'Se Positionner sur la celulle à écrire
                                    If j = 0 And c = 0 Then
                                        ' Before the first cell is written, the cursor jumps
                                        ' forward once per cell of the first row, for example 3
                                        ' jumps for a 3-cell first row. Later rows rely only on
                                        ' the jump made after each cell.
                                        For x = 0 To UBound(tableau)
                                            ooDispatcher.executeDispatch(ooDocFrame, ".uno:JumpToNextCell", "", 0, dumyArgs)
                                        Next x
                                    End If
                                    'Ecriture de la celulle
                                    cpt = InStr(tableau(c), "__C_IMG_")
                                    ' An image cell holds "__C_IMG_" followed by three
                                    ' underscore-separated parts: for "__C_IMG_x_7_data", end_ is
                                    ' "x", idCelulle is "7" and b64 is "data". Text before the
                                    ' marker is dropped, and b64 takes everything after the second
                                    ' underscore, underscores included.
                                    If cpt > 0 Then
                                        tableau(c) = Mid(tableau(c), cpt + 8)
                                        cpt = InStr(tableau(c), "_")
                                        ' With no underscore after the marker, cpt is 0 and Left
                                        ' gets length -1, which raises and ends the function
                                        ' through err_.
                                        end_ = Left(tableau(c), cpt - 1)
                                        tableau(c) = Mid(tableau(c), cpt + 1)
                                        cpt = InStr(tableau(c), "_")
                                        idCelulle = Left(tableau(c), cpt - 1)
                                        b64 = Mid(tableau(c), cpt + 1)
                                        Office_InsertImageBase64(b64, end_, Nothing, False)
                                        ' Each image insert is followed by Wait(200) before the
                                        ' cursor jumps to the next cell.
                                        Wait(200)
                                    Else
                                        ' Ordinary cells get the client-entry separators turned
                                        ' back into plain separators and are written as plain text
                                        ' at the current cell.
                                        tableau(c) = Replace(tableau(c), APIOffice.SEP_BOOKMARK_TAB_COL_SAISIE_CLIENT, APIOffice.SEP_BOOKMARK_TAB_COL)
                                        tableau(c) = Replace(tableau(c), APIOffice.SEP_BOOKMARK_TAB_LINE_SAISIE_CLIENT, APIOffice.SEP_BOOKMARK_TAB_LINE)
                                        Office_InsertText(tableau(c), Nothing, False)
                                    End If
                                    'Se Positionner sur la celulle suivante
                                    If Not (j = UBound(valueMulti) And c = UBound(tableau)) Then ooDispatcher.executeDispatch(ooDocFrame, ".uno:JumpToNextCell", "", 0, dumyArgs)
                                Next
                            Next
                            ' After the table is filled, the view is paged down and then back up
                            ' through the dispatcher.
                            ooDispatcher.executeDispatch(ooDocFrame, ".uno:PageDown", "", 0, dumyArgs)
                            ooDispatcher.executeDispatch(ooDocFrame, ".uno:PageUp", "", 0, dumyArgs)
                            'Si Insertion d'image
                        ElseIf TypeSignet = "IMAGE" And Not Vide(value) And Len(value) > 1 Then
                            ' The marker is optional here; without it, the value must start
                            ' directly with the end_ part.
                            cpt = InStr(value, "__C_IMG_")
                            If cpt > 0 Then
                                value = Mid(value, cpt + 8)
                            End If
                            ' A value with no underscore gives cpt 0, and Left with length -1
                            ' raises, ending the function through err_.
                            cpt = InStr(value, "_")
                            end_ = Left(value, cpt - 1)
                            idCelulle = Mid(value, cpt + 1)
                            ' With a second underscore, the part between the two underscores
                            ' becomes idCelulle and the rest becomes b64, so "x_7_data" and
                            ' "x_data" both give end_ "x" and b64 "data".
                            cpt = InStr(idCelulle, "_")
                            If cpt > 0 Then
                                b64 = Mid(idCelulle, cpt + 1)
                                idCelulle = Left(idCelulle, cpt - 1)
                            Else
                                b64 = idCelulle
                            End If
                            Office_InsertImageBase64(b64, end_, Nothing, False)
                            'Insertion des autre types de texte
                        ElseIf TypeSignet = "TEXTE" And Not Vide(value) Then
                            valueMulti = Split(value, APIOffice.SEP_BOOKMARK_TAB_LINE)
                            For j = 0 To UBound(valueMulti)
                                ' Empty lines become a single space so that every line writes
                                ' something, and lines are joined by paragraph breaks as in the
                                ' DOCUMENT branch.
                                If Vide(valueMulti(j)) Then
                                    valueMulti(j) = " "
                                End If
                                'Si Saisie Text Wiki
                                valueMulti(j) = Replace(valueMulti(j), APIOffice.SEP_BOOKMARK_TAB_COL_SAISIE_CLIENT, APIOffice.SEP_BOOKMARK_TAB_COL)
                                valueMulti(j) = Replace(valueMulti(j), APIOffice.SEP_BOOKMARK_TAB_LINE_SAISIE_CLIENT, APIOffice.SEP_BOOKMARK_TAB_LINE)
                                Office_InsertText(valueMulti(j), Nothing, False)
                                If Not j = UBound(valueMulti) Then ooDispatcher.executeDispatch(ooDocFrame, ".uno:InsertPara", "", 0, New Object() {})
                            Next j
                        Else
                            ' Reached for any other TypeSignet, for DOCUMENT or TEXTE with an
                            ' empty value, and for a short IMAGE value, leaving one space where
                            ' the bookmark was.
                            Office_InsertText(" ", Nothing, False)
                        End If
                    End If
                Next
            Next
        End If
        Return True
exit_:
        Exit Function
err_:
        WriteLog("OpenOffice.InsertBookMarksValues", Err.Number, Err.Description)
        InsertBookMarksValues = False
        Resume exit_
    End Function

    ''' <summary>
    ''' Inserer un tableau @ la place d'un bookmark.
    ''' </summary>
    Private Sub InsertTableOnBookmark(name As String)
        On Error GoTo err_

        ' The selection is built first and then converted, because ConvertSelectionToTable acts on
        ' whatever is selected when it runs.
        HighlightBookmark(name)
        ConvertSelectionToTable()

exit_:
        Exit Sub
err_:
        WriteLog("OpenOffice.InsertTableOnBookmark", Err.Number, Err.Description)
        Resume exit_
    End Sub

    Private Sub HighlightBookmark(name As String)
        On Error GoTo err_
        Dim oCursor, oTextCursor As Object, oBookmark As New Object

        'Déclaration des variables / objets OOo
        oCursor = ooDocController.getViewCursor
        ' The text cursor records the view cursor's start before anything moves, and later marks
        ' the far end of the selection.
        oTextCursor = ooDoc.Text.createTextCursor
        oTextCursor.gotoRange(oCursor.getstart, False)

        ' The view cursor goes to the bookmark, then one line up without selecting, then is
        ' stretched back to the recorded position. The selection therefore runs from the line
        ' above the bookmark to where the cursor was when the method was called.
        Office_GoToBookmark(name, oBookmark)
        ooDocController.Select(oBookmark)

        oCursor.GoUp(1, False)   'nb up, select
        oCursor.gotoRange(oTextCursor, True)

exit_:
        Exit Sub
err_:
        WriteLog("OpenOffice.HighlightBookmark", Err.Number, Err.Description)
        Resume exit_
    End Sub

    Private Sub ConvertSelectionToTable()
        On Error GoTo err_
        Dim dumyArgs(4)

        ' Tabs in the selected text become column boundaries, and the table gets borders and no
        ' header row.
        dumyArgs(0) = SetOOProp("Delimiter", ControlChars.Tab)
        dumyArgs(1) = SetOOProp("WithHeader", False)
        dumyArgs(2) = SetOOProp("RepeatHeaderLines", 0)
        dumyArgs(3) = SetOOProp("WithBorder", True)
        dumyArgs(4) = SetOOProp("DontSplitTable", False)
        ooDispatcher.executeDispatch(ooDocFrame, ".uno:ConvertTextToTable", "", 0, dumyArgs)

exit_:
        Exit Sub
err_:
        WriteLog("OpenOffice.ConvertSelectionToTable", Err.Number, Err.Description)
        Resume exit_
    End Sub

    Private Function DeleteBookmark(name As String) As Boolean
        On Error GoTo err_
        Dim dumyArgs(0)

        dumyArgs(0) = SetOOProp("Bookmark", name)
        ' True means only that the dispatch call did not raise.
        ooDispatcher.executeDispatch(ooDocFrame, ".uno:DeleteBookmark", "", 0, dumyArgs)

        Return True
exit_:
        Exit Function
err_:
        WriteLog("OpenOffice.DeleteBookmark", Err.Number, Err.Description)
        DeleteBookmark = False
        Resume exit_
    End Function

    Private Function MoveTo(Optional ByVal left_Renamed As Short = 0, Optional ByVal top As Short = 0) As Boolean Implements _Office.MoveTo
        On Error GoTo err_

        ' Places the first desktop frame's window 20 units right of and below the given offsets.
        ' Width and height convert the screen size to twips and back through TwipsPerPixel, then
        ' subtract the same offset so the window reaches the screen's right and bottom edges. For
        ' example, a 1920-wide screen with left 0 gives x 20 and width 1900.
        ooDesktop.getFrames.getByIndex(0).getContainerWindow.setPosSize(left_Renamed + 20, top + 20, (PixelsToTwipsX(Screen.PrimaryScreen.Bounds.Width) / TwipsPerPixelX) - (left_Renamed + 20), (PixelsToTwipsY(Screen.PrimaryScreen.Bounds.Height) / TwipsPerPixelY) - (top + 20), 15)

        Return True
exit_:
        Exit Function
err_:
        WriteLog("OpenOffice.Office_MoveTo", Err.Number, Err.Description)
        MoveTo = False
        Resume exit_
    End Function

    ''' <summary>
    ''' Ouvrir un document reçu en Base64
    ''' </summary>
    ''' <param name="data">Données d'un fichier @ ouvrir, codé en base64</param>
    Private Function OpenDocFromBase64(data As String, Optional pathOrType As String = "") As String Implements _Office.OpenDocFromBase64
        On Error GoTo err_
        Dim path As String, folders As String()

        'Déterminer le nom de fichier
        If Vide(pathOrType) Then
            ' With no name given, the file is a random number from 1 to 1000001 in the temp
            ' folder, with ".ott" appended.
            path = Global_Renamed.tempPath & CStr(CInt(1000000 * Rnd() + 1)) & ".ott"
        ElseIf Mid(Left((pathOrType & "000"), 3), 2, 2) = ":\" Then
            path = pathOrType
        ElseIf Left(pathOrType, 1) = "." Then
            ' A value starting with "." is a bare extension, so ".odt" gives tempPath & number &
            ' ".odt".
            path = Global_Renamed.tempPath & CStr(CInt(1000000 * Rnd() + 1)) & pathOrType
        Else
            folders = Split(pathOrType, ".")
            ' Otherwise the name is the text before the first dot, passed through PurgeNomFichier,
            ' then a random number, then the text after the last dot: "report.v2.odt" gives
            ' "report" & number & ".odt". A value without a dot repeats itself as the extension,
            ' giving "memo" & number & ".memo".
            path = Global_Renamed.tempPath & Global_Renamed.PurgeNomFichier(folders(0)) & CStr(CInt(1000000 * Rnd() + 1)) & "." & folders(UBound(folders))
        End If

        'Copier le fichier
        If Not Global_Renamed.Base64ToFile(path, data, "") = "false" Then
            Return Office_OpenDocFromPath(path, False)
        End If

' Control reaches this point both when an error is raised and when Base64ToFile returns "false",
' because execution falls through. Either way the call is logged and "false" is returned.
err_:
        WriteLog("OpenOffice.Office_OpenDocFromBase64", Err.Number, Err.Description)
        OpenDocFromBase64 = "false"
        Resume exit_
exit_:
    End Function
End Class
