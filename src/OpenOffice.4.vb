Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports Microsoft.VisualBasic.Compatibility
Partial Class OpenOffice
	Implements _Office
	
	'OpenOffice/ LibreOffice variables
	
	
	Public Function EditReport(ByVal breakBookmarks As Boolean, ByVal waitTime As Short, Optional ByVal saveReport As Boolean = False) As String Implements _Office.EditReport
        On Error GoTo ErrorCatch
        Dim z As Integer
        Dim croot As String = vbNullString
        Dim arg(-1) As Object
        Dim nomFinal As String

        Dim i, u, attente As Integer

        i = 0

        'recuperation du nom du document
        If ooDoc.hasLocation Then
            Dim chemin() As String
            chemin = VB.Split(ooDoc.getLocation(), "/")
            croot = chemin(UBound(chemin))
        End If

        SliceReport(breakBookmarks, waitTime)


        z = ooDoc.CharacterCount()

        ooDispatcher.executeDispatch(ooDocFrame, ".uno:SelectAll", "", 0, arg)

        ooDispatcher.executeDispatch(ooDocFrame, ".uno:Delete", "", 0, arg)

        'Insertion du header - avec wait pour eviter le plantage
        Office_InsertFile(tempPath & pHeaderPath, Nothing, False)

        ' With waitTime 0, this polls every 100 ms until the document has text, at most 100 times
        ' (about 10 s), since a part may hold none. The document was just emptied, so only this poll
        ' really waits; the later ones end at once when the header text is already there.
        If waitTime = 0 Then
            attente = 0
            Do While (ooDoc.CharacterCount() = 0) And attente < 100
                Wait(100)
                attente = attente + 1
            Loop
        Else
            Wait(waitTime)
        End If

        globalFields = VB6.CopyArray(globalRecords(i).champsFusion)
        globalBookmarks = VB6.CopyArray(globalRecords(i).signets)
        i = i + 1
        If Office_Mailmerge(True, False) = "false" Then GoTo ErrorCatch
        ooDispatcher.executeDispatch(ooDocFrame, ".uno:GoToEndOfDoc", "", 0, arg)

        Dim k As Integer
        ' Only entries 1 to UBound - 1 of recordsByBreak are walked; the first and last entries
        ' never add sections.
        For k = 1 To UBound(recordsByBreak) - 1
            For u = 0 To recordsByBreak(k) - 1
                'si c'est un saut de page, inserer le fichier de saut
                If u = 0 And breakBookmarks Then
                    Office_InsertFile(tempPath & pBreakPath, Nothing, False)
                    If waitTime = 0 Then
                        attente = 0
                        Do While (ooDoc.CharacterCount() = 0) And attente < 100
                            Wait(100)
                            attente = attente + 1
                        Loop
                    Else
                        Wait(waitTime)
                    End If

                    ooDispatcher.executeDispatch(ooDocFrame, ".uno:InsertPara", "", 0, arg)
                Else 'sinon, inserer un fichier report.html
                    Office_InsertFile(tempPath & pReportPath, Nothing, False)
                    If waitTime = 0 Then
                        attente = 0
                        Do While (ooDoc.CharacterCount() = 0) And attente < 100
                            Wait(100)
                            attente = attente + 1
                        Loop
                    Else
                        Wait(waitTime)
                    End If

                    ' The last record of a group gets a closing paragraph so the next inserted
                    ' file starts on its own line.
                    If u = recordsByBreak(k) - 1 Then
                        ooDispatcher.executeDispatch(ooDocFrame, ".uno:InsertPara", "", 0, arg)
                    End If
                End If


                globalFields = VB6.CopyArray(globalRecords(i).champsFusion)
                globalBookmarks = VB6.CopyArray(globalRecords(i).signets)
                i = i + 1
                If Office_Mailmerge(True, False) = "false" Then GoTo ErrorCatch
                ooDispatcher.executeDispatch(ooDocFrame, ".uno:GoToEndOfDoc", "", 0, arg)

            Next


        Next

        'Insertion du footer - avec wait pour eviter le plantage
        Office_InsertFile(tempPath & pFooterPath, Nothing, False)
        If waitTime = 0 Then
            attente = 0
            Do While (ooDoc.CharacterCount() = 0) And attente < 100
                Wait(100)
                attente = attente + 1
            Loop
        Else
            Wait(waitTime)
        End If

        globalFields = VB6.CopyArray(globalRecords(i).champsFusion)
        globalBookmarks = VB6.CopyArray(globalRecords(i).signets)
        If Office_Mailmerge(True, False) = "false" Then GoTo ErrorCatch
        ooDispatcher.executeDispatch(ooDocFrame, ".uno:GoToStartOfDoc", "", 0, arg)

        ' Each file insert consumes exactly one record: the header takes index 0, every loop pass
        ' one more, and the footer the last. With records 0 to 5, i must end at 5, otherwise the
        ' run counts as failed.
        If i <> UBound(globalRecords) Then GoTo ErrorCatch
        'supprimer les fichiers docx
        DeleteFiles(tempPath & pHeaderPath)
        If breakBookmarks Then DeleteFiles(tempPath & pBreakPath)
        DeleteFiles(tempPath & pReportPath)
        DeleteFiles(tempPath & pFooterPath)


        'si l'utilisateur ne veut pas sauvegarder : fin
        If Not saveReport Then
            ooDoc.setModified(False) 'permettra d'éviter le message de fermeture du document
            EditReport = "true"
            Exit Function
        End If


        'si le document sauvegardé existe déja, le remplacer. Sinon, en générer un au hasard.
        If Not Vide(croot) Then
            nomFinal = croot
        Else
            ' Rnd in [0, 1) gives names from 1 to 1000001; Rnd = 0.5 gives 500001.odt.
            nomFinal = CInt(Rnd() * 1000000 + 1) & ".odt"
        End If
        If Not Office_SaveDoc(tempPath & nomFinal, True, "") Then GoTo ErrorCatch
        ' Returns full path, folder, file name and extension, separated by commas.
        EditReport = tempPath & nomFinal & "," & tempPath & "," & nomFinal & ",odt"


        Exit Function

EndFunction:
        Exit Function

ErrorCatch:
        WriteLog("OpenOffice.Office_EditReport", Err.Number, Err.Description)
        EditReport = "false"
        Resume EndFunction

    End Function

End Class
