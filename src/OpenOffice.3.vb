' Drives an OpenOffice Writer document through the UNO dispatcher to carry out the _Office
' insertion operations: merge fields, bookmarks, plain text, RTF content, plus a check for a pair
' of bookmarks. Most methods build PropertyValue arguments with SetOOProp and pass them to
' ooDispatcher.executeDispatch on ooDocFrame, so they act at the current view selection. The
' shared ooDoc, ooDocController, ooDispatcher and ooDocFrame must already be set. Bookmark
' insertion chains InsertText, GoToBookmark and DeleteBookmark, so that order matters. Errors go
' to WriteLog and become False, "false" or a quiet exit.
Partial Friend Class OpenOffice
    Implements _Office

    Private Function Office_InsertMergeField(ByVal name As String) As Boolean Implements _Office.InsertMergeField
        On Error GoTo HErr
        Dim oArgs(5) As Object
        oArgs(0) = SetOOProp("Type", 20)
        oArgs(1) = SetOOProp("SubType", 1)
        oArgs(2) = SetOOProp("Name", name)
        oArgs(3) = SetOOProp("Content", name)
        oArgs(4) = SetOOProp("Format", -1)
        oArgs(5) = SetOOProp("Separator", " ")
        ' The field is inserted at the current selection, because no position is passed.
        ooDispatcher.executeDispatch(ooDocFrame, ".uno:InsertField", "", 0, oArgs)
        Return True
ExitF:
        Exit Function
HErr:
        WriteLog("OpenOffice.Office_InsertMergeField", Err.Number, Err.Description)
        Office_InsertMergeField = False
        Resume ExitF
    End Function
    ''' <summary>
    ''' A temporary bookmark marks the start point. The text is typed, the cursor goes back to the
    ''' mark, and the cursor is extended over the typed length so the final bookmark spans the
    ''' inserted content.
    ''' </summary>
    Private Function Office_InsertBookmark(ByVal name As String, Optional ByVal columns As String = "") As Boolean Implements _Office.InsertBookmark
        On Error GoTo HErr
        Dim oCurs As Object
        oCurs = ooDocController.getViewCursor
        Dim stBookmark As Object
        stBookmark = New Object
        Dim oArgs(0) As Object
        oArgs(0) = SetOOProp("Bookmark", name & "_temp")
        If Vide(columns) Then
            ooDispatcher.executeDispatch(ooDocFrame, ".uno:InsertBookmark", "", 0, oArgs)

            Office_InsertText(name)
            ' Selecting the temporary bookmark's anchor puts the view cursor back at the start of
            ' the inserted text. The bookmark is then deleted so only the real name remains.
            Office_GoToBookmark(name & "_temp", stBookmark)
            DeleteBookmark(name & "_temp")

            ' For name "Client", this extends the selection 6 characters right, covering exactly
            ' the text just inserted.
            oCurs.goRight(Len(name), True)
            oArgs(0) = SetOOProp("Bookmark", name)
            ooDispatcher.executeDispatch(ooDocFrame, ".uno:InsertBookmark", "", 0, oArgs)
        Else
            ooDispatcher.executeDispatch(ooDocFrame, ".uno:InsertBookmark", "", 0, oArgs)

            Office_InsertText(columns)
            Office_GoToBookmark(name & "_temp", stBookmark)
            DeleteBookmark(name & "_temp")

            ' The selection covers the columns string. ConvertSelectionToTable then turns it into
            ' a table before the bookmark is placed on it.
            oCurs.goRight(Len(columns), True)
            ConvertSelectionToTable()
            oArgs(0) = SetOOProp("Bookmark", name)
            ooDispatcher.executeDispatch(ooDocFrame, ".uno:InsertBookmark", "", 0, oArgs)
        End If
        Return True
ExitF:
        Exit Function
HErr:
        WriteLog("OpenOffice.Office_InsertBookmark", Err.Number, Err.Description)
        Office_InsertBookmark = False
        Resume ExitF
    End Function

    Private Function Office_InsertText(ByVal Text As String, Optional ByRef pos As Object = Nothing, Optional ByVal carriageReturn As Boolean = False) As Boolean Implements _Office.InsertText
        On Error GoTo HErr
        ' Selecting pos first makes the dispatch act at that range rather than at the current
        ' cursor.
        If Not pos Is Nothing Then
            ooDocController.Select(pos)
        End If
        Dim args(0) As Object
        args(0) = SetOOProp("Text", Text)
        ooDispatcher.executeDispatch(ooDocFrame, ".uno:InsertText", "", 0, args)
        If carriageReturn Then
            ' InsertPara reuses the same args array, which still holds the Text property.
            ooDispatcher.executeDispatch(ooDocFrame, ".uno:InsertPara", "", 0, args)
        End If
        Return True
ExitF:
        Exit Function
HErr:
        WriteLog("OpenOffice.Office_InsertText", Err.Number, Err.Description)
        Office_InsertText = False
        Resume ExitF
    End Function
    Private Function SetOOProp(ByRef name As Object, ByRef Value As Object) As Object
        On Error GoTo HErr
        Dim r As Object
        ' Each call asks the UNO service manager for a fresh com.sun.star.beans.PropertyValue
        ' struct. On failure the result is Nothing.
        r = CreateObject("com.sun.star.ServiceManager", "").Bridge_GetStruct("com.sun.star.beans.PropertyValue")
        r.name = name
        r.Value = Value
        Return r
ExitF:
        Exit Function
HErr:
        WriteLog("OpenOffice.SetOOProp", Err.Number, Err.Description)
        SetOOProp = Nothing
        Resume ExitF
    End Function

    ''' <summary>
    ''' Returns name when the bookmark exists, "" when it does not, and "false" if an error occurs.
    ''' </summary>
    Private Function Office_GoToBookmark(ByVal name As String, Optional ByRef oStart As Object = Nothing) As String Implements _Office.GoToBookmark
        On Error GoTo HErr
        Dim oCurrent As Object = New Object()
        If ooDoc.bookmarks.hasByName(name) Then
            oCurrent = ooDoc.bookmarks.GetByName(name).getAnchor
            ooDocController.Select(oCurrent)
            ' oStart is only updated when the caller passed a non-Nothing object. The default
            ' Nothing leaves the found anchor unreturned.
            If Not IsNothing(oStart) Then oStart = oCurrent
            Return name
        Else
            Return ""
        End If
ExitF:
        Exit Function
HErr:
        WriteLog("OpenOffice.Office_GoToBookmark", Err.Number, Err.Description)
        Office_GoToBookmark = "false"
        Resume ExitF
    End Function

    Private Sub Office_InsertTextRTF(ByRef Text As String, Optional ByRef pos As Object = Nothing, Optional ByRef carriageReturn As Boolean = False) Implements _Office.InsertTextRTF
        On Error GoTo HErr
        Dim args(1) As Object
        Dim tmp As String
        ' The RTF text is written to a temporary file. An empty path means nothing is inserted.
        tmp = TextToFile(Text, APIOffice.FileTypeEnum.AP_RTF)
        If Vide(tmp) Then Exit Sub
        Office_InsertFile(tmp, pos, carriageReturn)
        ' The temporary file is removed after insertion.
        APIOffice.DeleteFiles(tmp)
ExitF:
        Exit Sub
HErr:
        WriteLog("OpenOffice.Office_InsertTextRTF", Err.Number, Err.Description)
        Resume ExitF
    End Sub

    ''' <summary>
    ''' Expects the input as extension, underscore, payload. For "rtf_..." InStr returns 4, so Left
    ''' gives "rtf" and the payload starts at character 5. Input without "_" leaves tmp Nothing and
    ''' inserts nothing.
    ''' </summary>
    Private Sub Office_InsertTextRTFBase64(ByRef base64 As String, Optional ByRef pos As Object = Nothing, Optional ByRef carriageReturn As Boolean = False) Implements _Office.InsertTextRTFBase64
        On Error GoTo HErr
        Dim tmp As String = Nothing
        Dim args(1) As Object
        Dim pos1 As Integer
        pos1 = InStr(base64, "_")
        If pos1 > 0 Then
            ' The file name is tempPath, a random number from 1 to about 1000001, then the
            ' extension.
            tmp = Base64ToFile(tempPath & CInt(1000000 * Rnd() + 1) & "." & Left(base64, pos1 - 1), Mid(base64, pos1 + 1), "")
        End If
        If Vide(tmp) = False And tmp <> "false" Then
            ' This is the last four characters of the path. For "x.dot" it is ".dot", which
            ' selects the Microsoft Word filter; any other extension is loaded as Rich Text
            ' Format.
            Dim ext As String = Mid(tmp, Len(tmp) - 3)
            args(0) = SetOOProp("Name", "file:///" & Replace(tmp, "\", "/"))
            If ext = ".dot" Then
                args(1) = SetOOProp("Filter", "Microsoft Word")
            Else
                args(1) = SetOOProp("Filter", "Rich Text Format")
            End If
            If Not pos Is Nothing Then
                ooDocController.Select(pos)
            End If
            ooDispatcher.executeDispatch(ooDocFrame, ".uno:InsertDoc", "", 0, args)
            If carriageReturn Then
                ooDispatcher.executeDispatch(ooDocFrame, ".uno:InsertPara", "", 0, args)
            End If
            APIOffice.DeleteFiles(tmp)
        End If
ExitF:
        Exit Sub
HErr:
        WriteLog("OpenOffice.Office_InsertTextRTFBase64", Err.Number, Err.Description)
        Resume ExitF
    End Sub

    Public Function ReportWithBreak() As Boolean Implements _Office.ReportWithBreak
        ' True only when both bookmarks are present; either one alone gives False.
        If ooDoc.bookmarks.hasByName("RAPPORT_DEBUT_RUPTURE") And ooDoc.bookmarks.hasByName("RAPPORT_FIN_RUPTURE") Then
            ReportWithBreak = True
        Else
            ReportWithBreak = False
        End If
    End Function
End Class
