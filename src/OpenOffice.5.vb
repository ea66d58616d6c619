' Cuts the open Writer document into separate template files at marker bookmarks, sending commands
' through the UNO dispatcher on the document frame. Each piece is made the same way: go to a
' bookmark, delete the bookmark and everything on one side of it, save what is left as a randomly
' named .ott file under tempPath, then undo the deletions and restore the bookmarks so the next
' cut starts again from the full document. The cuts run in a fixed order: header, optional break
' section, report body, footer. Each cut relies on bookmarks put back by the one before it. The
' saved file names are kept in the fields pHeaderPath, pBreakPath, pReportPath and pFooterPath.
Partial Friend Class OpenOffice
    Implements _Office
#Region " Private "
    ''' <summary>
    ''' When breakBookmarks is True, the header ends at the break start marker and a break section
    ''' is saved as well; otherwise the header ends at the report start marker.
    ''' </summary>
    Private Sub SliceReport(ByVal breakBookmarks As Boolean, _
                            ByVal waitTime As Short)
        Dim bookmark As String
        Dim args(0) As Object


        ' The header is everything before the first marker, which is the break start marker when
        ' break sections are used.
        If breakBookmarks Then
            bookmark = "RAPPORT_DEBUT_RUPTURE"
        Else
            bookmark = "RAPPORT_DEBUT_RAPPORT"
        End If

        Office_GoToBookmark(bookmark, Nothing)
        DeleteBookmark(bookmark)

        ' Deletes at the bookmark position, then selects from the cursor to the end of the
        ' document and deletes that, so only the text before the marker remains.
        ooDispatcher.executeDispatch(ooDocFrame, ".uno:Delete", "", 0, New Object() {})
        ooDispatcher.executeDispatch(ooDocFrame, ".uno:EndOfDocumentSel", "", 0, New Object() {})
        ooDispatcher.executeDispatch(ooDocFrame, ".uno:Delete", "", 0, New Object() {})

        ' Rnd is in [0,1), so the name is a whole number from 1 up to about one million; for
        ' example, Rnd 0.25 gives 250001 and the file "250001.ott". Only the file name is stored,
        ' and tempPath is put in front of it when saving.
        pHeaderPath = CStr(CInt(Rnd() * 1000000 + 1)) & ".ott"
        ' If any save returns False, its undo steps are skipped and control reaches the log label,
        ' so the document keeps the cuts made up to that point.
        If Office_SaveDoc(tempPath & pHeaderPath, False, "") Then

            ' Two undos, one for each Delete, bring back the removed text; the bookmark is then
            ' inserted again at the cursor.
            ooDispatcher.executeDispatch(ooDocFrame, ".uno:Undo", "", 0, New Object() {})
            ooDispatcher.executeDispatch(ooDocFrame, ".uno:Undo", "", 0, New Object() {})

            args(0) = SetOOProp("Bookmark", bookmark)
            ooDispatcher.executeDispatch(ooDocFrame, ".uno:InsertBookmark", "", 0, args)

            If breakBookmarks Then
                Office_GoToBookmark("RAPPORT_DEBUT_RUPTURE", Nothing)
                DeleteBookmark("RAPPORT_DEBUT_RUPTURE")

                ' Removes the text before the break start marker here, and the text after the
                ' break end marker below, so only the break section is kept.
                ooDispatcher.executeDispatch(ooDocFrame, ".uno:Delete", "", 0, New Object() {})
                ooDispatcher.executeDispatch(ooDocFrame, ".uno:StartOfDocumentSel", "", 0, New Object() {})
                ooDispatcher.executeDispatch(ooDocFrame, ".uno:Delete", "", 0, New Object() {})

                Office_GoToBookmark("RAPPORT_FIN_RUPTURE", Nothing)
                DeleteBookmark("RAPPORT_FIN_RUPTURE")

                ooDispatcher.executeDispatch(ooDocFrame, ".uno:Delete", "", 0, New Object() {})
                ooDispatcher.executeDispatch(ooDocFrame, ".uno:EndOfDocumentSel", "", 0, New Object() {})
                ooDispatcher.executeDispatch(ooDocFrame, ".uno:Delete", "", 0, New Object() {})

                pBreakPath = CStr(CInt(Rnd() * 1000000 + 1)) & ".ott"
                If Not Office_SaveDoc(tempPath & pBreakPath, False, "") Then
                    GoTo Err_SliceReport
                End If

                ' These four undos match the four Deletes above. The break bookmarks are then
                ' rebuilt by searching for their names as text from the start of the document, so
                ' each marker's text must appear in the body for the cursor to land there.
                ooDispatcher.executeDispatch(ooDocFrame, ".uno:Undo", "", 0, New Object() {})
                ooDispatcher.executeDispatch(ooDocFrame, ".uno:Undo", "", 0, New Object() {})
                ooDispatcher.executeDispatch(ooDocFrame, ".uno:Undo", "", 0, New Object() {})
                ooDispatcher.executeDispatch(ooDocFrame, ".uno:Undo", "", 0, New Object() {})
                ooDispatcher.executeDispatch(ooDocFrame, ".uno:GoToStartOfDoc", "", 0, New Object() {})

                args(0) = SetOOProp("SearchItem.SearchString", "RAPPORT_DEBUT_RUPTURE")
                ooDispatcher.executeDispatch(ooDocFrame, ".uno:ExecuteSearch", "", 0, args)
                args(0) = SetOOProp("Bookmark", "RAPPORT_DEBUT_RUPTURE")
                ooDispatcher.executeDispatch(ooDocFrame, ".uno:InsertBookmark", "", 0, args)
                args(0) = SetOOProp("SearchItem.SearchString", "RAPPORT_FIN_RUPTURE")
                ooDispatcher.executeDispatch(ooDocFrame, ".uno:ExecuteSearch", "", 0, args)
                args(0) = SetOOProp("Bookmark", "RAPPORT_FIN_RUPTURE")
                ooDispatcher.executeDispatch(ooDocFrame, ".uno:InsertBookmark", "", 0, args)
            End If

            ' Same trimming as for the break section, this time keeping only the text between the
            ' report start and end markers.
            Office_GoToBookmark("RAPPORT_DEBUT_RAPPORT", Nothing)
            DeleteBookmark("RAPPORT_DEBUT_RAPPORT")

            ooDispatcher.executeDispatch(ooDocFrame, ".uno:Delete", "", 0, New Object() {})
            ooDispatcher.executeDispatch(ooDocFrame, ".uno:StartOfDocumentSel", "", 0, New Object() {})
            ooDispatcher.executeDispatch(ooDocFrame, ".uno:Delete", "", 0, New Object() {})

            Office_GoToBookmark("RAPPORT_FIN_RAPPORT", Nothing)
            DeleteBookmark("RAPPORT_FIN_RAPPORT")

            ooDispatcher.executeDispatch(ooDocFrame, ".uno:Delete", "", 0, New Object() {})
            ooDispatcher.executeDispatch(ooDocFrame, ".uno:EndOfDocumentSel", "", 0, New Object() {})
            ooDispatcher.executeDispatch(ooDocFrame, ".uno:Delete", "", 0, New Object() {})

            pReportPath = CStr(CInt(Rnd() * 1000000 + 1)) & ".ott"
            If Office_SaveDoc(tempPath & pReportPath, False, "") Then

                ' Four undos restore the document, and both report bookmarks are rebuilt by text
                ' search; the end bookmark is needed by the footer cut below.
                ooDispatcher.executeDispatch(ooDocFrame, ".uno:Undo", "", 0, New Object() {})
                ooDispatcher.executeDispatch(ooDocFrame, ".uno:Undo", "", 0, New Object() {})
                ooDispatcher.executeDispatch(ooDocFrame, ".uno:Undo", "", 0, New Object() {})
                ooDispatcher.executeDispatch(ooDocFrame, ".uno:Undo", "", 0, New Object() {})
                ooDispatcher.executeDispatch(ooDocFrame, ".uno:GoToStartOfDoc", "", 0, New Object() {})

                args(0) = SetOOProp("SearchItem.SearchString", "RAPPORT_DEBUT_RAPPORT")
                ooDispatcher.executeDispatch(ooDocFrame, ".uno:ExecuteSearch", "", 0, args)
                args(0) = SetOOProp("Bookmark", "RAPPORT_DEBUT_RAPPORT")
                ooDispatcher.executeDispatch(ooDocFrame, ".uno:InsertBookmark", "", 0, args)
                args(0) = SetOOProp("SearchItem.SearchString", "RAPPORT_FIN_RAPPORT")
                ooDispatcher.executeDispatch(ooDocFrame, ".uno:ExecuteSearch", "", 0, args)
                args(0) = SetOOProp("Bookmark", "RAPPORT_FIN_RAPPORT")
                ooDispatcher.executeDispatch(ooDocFrame, ".uno:InsertBookmark", "", 0, args)

                ' The footer is everything after the report end marker, so the text from that
                ' marker back to the start of the document is deleted.
                Office_GoToBookmark("RAPPORT_FIN_RAPPORT", Nothing)
                DeleteBookmark("RAPPORT_FIN_RAPPORT")

                ooDispatcher.executeDispatch(ooDocFrame, ".uno:Delete", "", 0, New Object() {})
                ooDispatcher.executeDispatch(ooDocFrame, ".uno:StartOfDocumentSel", "", 0, New Object() {})
                ooDispatcher.executeDispatch(ooDocFrame, ".uno:Delete", "", 0, New Object() {})

                pFooterPath = CStr(CInt(Rnd() * 1000000 + 1)) & ".ott"
                If Office_SaveDoc(tempPath & pFooterPath, False, "") Then

                    ' Two undos reverse the footer cut, and the end bookmark is added again; the
                    ' cursor then returns to the document start before the only successful exit.
                    ooDispatcher.executeDispatch(ooDocFrame, ".uno:Undo", "", 0, New Object() {})
                    ooDispatcher.executeDispatch(ooDocFrame, ".uno:Undo", "", 0, New Object() {})

                    args(0) = SetOOProp("Bookmark", "RAPPORT_FIN_RAPPORT")
                    ooDispatcher.executeDispatch(ooDocFrame, ".uno:InsertBookmark", "", 0, args)

                    ooDispatcher.executeDispatch(ooDocFrame, ".uno:GoToStartOfDoc", "", 0, New Object() {})
                    Exit Sub
                End If
            End If

        End If

' Reached only when a save fails; the error number and description are written to the log before
' the method leaves.
Err_SliceReport:
        WriteLog("OpenOffice.SliceReport", Err.Number, Err.Description)
        GoTo Exit_SliceReport
Exit_SliceReport:

    End Sub


#End Region

End Class
