' Moves text between the program and the open word processor, which is either Word or Writer as
' chosen by pTypeEditor. It inserts a file into Writer, reads a file into one string, copies the
' current selection as RTF or plain text, and renames merge fields and bookmarks using the
' Equivalence_V3 tables. The Word routines work through the shared WW_Word object. The Writer
' routines need OO_DocFrame, OO_DocController and OO_ServiceManager to refer to an open document
' before they are called.
Option Strict Off
Option Explicit On

Imports Microsoft.Office.Interop

Partial Friend Class ApCourrier


    'Inserer un fichier à la position indiquée NB : le meilleur moyen est plutot provisoirement 
    'd'inserer le fichier en fin et de faire un couper, puis Edition|Collage special vers la position voulue
    '(au moins avec OpenOffice)
    Private Sub OO_InsertTextRTF(ByRef sFileRTF As String _
                                , ByRef oPos As Object _
                                , Optional ByRef bReturn As Boolean = False _
    )


        On Error GoTo L0

        Dim sExt As String

        Dim tArg(1) As Object

        Dim oUnoDispatcher As Object

        ' The extension is the last four characters, so "C:\tmp\lettre.rtf" gives ".rtf"; it picks
        ' the import filter below.
        sExt = Mid(sFileRTF, Len(sFileRTF) - 3)
        tArg(0) = OO_MakePropertyValue("Name", "file:///" & Replace(sFileRTF, "\", "/"), OO_ServiceManager)

        If sExt = ".dot" Or sExt = ".doc" Then
            tArg(1) = OO_MakePropertyValue("Filter", "Microsoft Word", OO_ServiceManager)
        Else
            If sExt = ".odt" Or sExt = ".ott" Then
                tArg(1) = OO_MakePropertyValue("Filter", "Open Office", OO_ServiceManager)
            Else
                If sExt = ".rtf" Then
                    tArg(1) = OO_MakePropertyValue("Filter", "Rich Text Format", OO_ServiceManager)
                Else
                    ' Any extension not matched above is imported with the plain Text filter.
                    tArg(1) = OO_MakePropertyValue("Filter", "Text", OO_ServiceManager)
                End If
            End If
        End If

        oUnoDispatcher = OO_CreateUnoService("com.sun.star.frame.DispatchHelper")

        ' With no position given, the document is inserted at the current selection in the view.
        If Not oPos Is Nothing Then
            OO_DocController.Select(oPos)
        End If

        oUnoDispatcher.executeDispatch(OO_DocFrame, ".uno:InsertDoc", "", 0, tArg)

        If bReturn Then
            ' When bReturn is set, a paragraph break is dispatched just after the inserted
            ' document.
            oUnoDispatcher.executeDispatch(OO_DocFrame, ".uno:InsertPara", "", 0, tArg)
        End If

        Exit Sub
L0:
        ' Errors 1001 and 462 are reported as a closed document; any other error is reported under
        ' this routine's name.
        If Err.Number = 1001 Or Err.Number = 462 Then
            Erreur("Communication", 1, "Document fermé")
        Else
            Erreur("OO_InsertTextRTF", Err.Number, Err.Description)
        End If

    End Sub


    'Lit le fichier ligne par ligne et retourne son contenu dans une chaine
    Private Function sFileRTFToText(ByRef sFileRTF As String) As String

        On Error GoTo L0

        Dim iFile As Object
        Dim sText As String
        Dim sLine As String
        Dim lLen As Integer
        Dim lPos As Integer
        Dim lSize As Integer

        iFile = FreeFile()
        FileOpen(iFile, sFileRTF, OpenMode.Input)
        lLen = 1
        lPos = 1
        ' The buffer starts as 32000 spaces and grows by 16000 whenever the next line would not
        ' fit; lSize tracks its length.
        sText = Space(32000)
        lSize = 32000
        While Not EOF(iFile)
            sLine = LineInput(iFile)
            lLen = Len(sLine) + 1
            If lLen + lPos >= lSize Then
                sText = sText & Space(16000)
                lSize = lSize + 16000
            End If
            ' The Mid statement writes only Len(sLine) characters into the lLen slot, so each line
            ' is followed by one space instead of a line break: lines "ab" and "c" give "ab c "
            ' followed by the rest of the padding.
            Mid(sText, lPos, lLen) = sLine
            lPos = lPos + lLen
        End While
        FileClose(iFile)
        ' The returned string keeps its unused padding spaces at the end.
        sFileRTFToText = sText

        Exit Function
L0:
        Erreur("sFileRTFToText", Err.Number, Err.Description)
    End Function


    Public Function SelectionToRTF() As String

        On Error GoTo L0

        SelectionToRTF = ""

        ' Only the Word and Writer editor types are handled; any other type returns "".
        Select Case pTypeEditor
            Case AP_TypeEditor.AP_Word97, AP_TypeEditor.AP_Word2000
                SelectionToRTF = WW_SelectionToText(TextDataFormat.Rtf)

            Case AP_TypeEditor.AP_Writer
                SelectionToRTF = OO_SelectionToText(TextDataFormat.Rtf)

        End Select
        Exit Function
L0:
        Erreur("SelectionToRTF", Err.Number, Err.Description)
        SelectionToRTF = ""
    End Function


    Public Function SelectionToText() As String

        On Error GoTo L0

        SelectionToText = ""

        Select Case pTypeEditor
            Case AP_TypeEditor.AP_Word97, AP_TypeEditor.AP_Word2000
                ' Unlike SelectionToRTF, this reads the plain text straight from the selection
                ' without using the clipboard.
                SelectionToText = WW_SelectionToText(Windows.Forms.TextDataFormat.UnicodeText)

            Case AP_TypeEditor.AP_Writer
                SelectionToText = OO_SelectionToText(TextDataFormat.UnicodeText)

        End Select
        Exit Function
L0:
        Erreur("SelectionToText", Err.Number, Err.Description)
        SelectionToText = ""
    End Function

    Private Function WW_SelectionToText(Optional ByRef vType As System.Windows.Forms.TextDataFormat = TextDataFormat.UnicodeText) As String
        'Retourne le texte de la selection courante WW_Word
        'Renvoyer du texte au lieu de fichier évite de devoir supprimer un fichier (Erase...)
        '              s'il ne faut pas la bonne extension alors que la copie reussit
        'Renvoyer du RTF au lieu de texte permet de conserver la mise en page (très apprécié)

        On Error GoTo L0

        Dim lTimer As Integer

        If vType = TextDataFormat.UnicodeText Then
            ' Plain text is read directly from the Word selection; only RTF goes through the
            ' clipboard.
            WW_SelectionToText = WW_Word.Selection.Text
        Else
            ' The clipboard is cleared first so that the polling loop below can tell when the
            ' copied data has arrived.
            My.Computer.Clipboard.Clear()
            WW_Word.Selection.Copy()
            WW_SelectionToText = My.Computer.Clipboard.GetText(vType)
            ' Timer is held in a whole-number variable, so the wait lasts roughly one second and
            ' is measured from a rounded start time.
            lTimer = DateAndTime.Timer
            ' Polls the clipboard while pumping window messages; if nothing arrives in time, the
            ' result stays "".
            While WW_SelectionToText = "" And DateAndTime.Timer - lTimer < 1
                WW_SelectionToText = My.Computer.Clipboard.GetText(vType)
                System.Windows.Forms.Application.DoEvents()
            End While
        End If

        Exit Function
L0:
        Erreur("WW_SelectionToText", Err.Number, Err.Description)
    End Function


    Private Function OO_SelectionToText(Optional ByRef vType As System.Windows.Forms.TextDataFormat = TextDataFormat.UnicodeText) As String
        'Retourne le texte de la selection courante OO_Writer
        'Renvoyer du texte au lieu de fichier évite de devoir supprimer un fichier (Erase...)
        '              s'il ne faut pas la bonne extension alors que la copie reussit

        On Error Resume Next

        ' An empty argument array, since .uno:Copy takes no parameters.
        Dim tArg(-1) As Object
        Dim oUnoDispatcher As Object
        Dim lTimer As Integer

        oUnoDispatcher = OO_CreateUnoService("com.sun.star.frame.DispatchHelper")
        My.Computer.Clipboard.Clear()


        oUnoDispatcher.executeDispatch(OO_DocFrame, ".uno:Copy", "", 0, tArg)

        ' This uses the same clipboard polling as the Word version: the clipboard is cleared
        ' first, then read for up to about a second.
        OO_SelectionToText = My.Computer.Clipboard.GetText(vType)
        lTimer = DateAndTime.Timer
        While OO_SelectionToText = "" And DateAndTime.Timer - lTimer < 1
            OO_SelectionToText = My.Computer.Clipboard.GetText(vType)
            System.Windows.Forms.Application.DoEvents()
        End While

    End Function

    '----------------------------------------------------------------------
    ' FONCTIONS POUR OBJET APCOURRIER
    '----------------------------------------------------------------------


    Private Sub Class_Terminate_Renamed()

        On Error GoTo L0

        ' The document is closed first; after that, errors are ignored so that a missing temporary
        ' file does not stop the cleanup.
        CloseDocument(True)

        'Supprimer les fichiers temp...
        On Error Resume Next
        Kill(TempFilePath)
        Exit Sub
L0:
        Erreur("Class_Terminate", Err.Number, Err.Description)
    End Sub

    Public Function WW_SubstituteMergeField(ByRef fi As Object, ByRef codemodele As String, ByRef cat_v3 As Catal_V3, ByRef equ_v3 As Equivalence_V3, ByRef clserr As ErreurTxt) As Short

        On Error GoTo L0

        Dim sCode As String
        Dim sCleEquiv, sChampEquiv() As String, sChampEquiv0 As String
        Dim sFormEquiv, sFormat As String
        Dim sCodeChamp As String
        Dim sDebut As String
        Dim ipos As Integer
        Dim i As Short

        Dim lBegin As Integer
        Dim lPosFormat As Integer

        ' The field result looks like «NAME», so results of two characters or fewer carry no name
        ' and are left untouched.
        If Len(fi.result.text) > 2 Then

            ' Strips the first and last characters (the chevrons) and uppercases the rest, e.g.
            ' "«el_Adresse client»" gives "EL_ADRESSE CLIENT".
            sCode = UCase(Mid(fi.result.text, 2, Len(fi.result.text) - 2))
            If Mid(sCode, 1, 3) = "EL_" Or Mid(sCode, 1, 3) = "XL_" Then

                'Ajouter automatiquement DS_ suivit de la formule en chemin complet
                '                        ET SANS ESPACES
                sChampEquiv0 = Left("DS_" & Replace(Mid(sCode, 4), " ", "_"), 30)
                ' The replacement searches for the name in its original case as shown in the
                ' result, not the uppercased sCode.
                fi.Code.text = Replace(fi.Code.text, Mid(fi.result.text, 2, Len(fi.result.text) - 2), sChampEquiv0)
                'Et afficher Eq_mettre a jour pour ou il n'en reste plus
                fi.result.text = "«" & sChampEquiv0 & "»"


            Else
                'Selectionner le champ de remplacement puis les données associées
                sCleEquiv = RechercherCleEquiv(sCode, codemodele, equ_v3)

                If sCleEquiv <> "" Then
                    sCodeChamp = Trim(fi.Code.text)
                    ' The first space separates the field keyword from its name; a code with no
                    ' space is left unchanged.
                    lBegin = InStr(1, sCodeChamp, " ")
                    If lBegin > 0 Then
                        sChampEquiv = RechercherChampEquivalent(sCleEquiv, equ_v3)
                        sFormEquiv = RechercherModeEquivalent(sCleEquiv, equ_v3)

                        ' Mode "c" turns the field into one merge field for each equivalent name,
                        ' mode "s" replaces it with bookmarked text, and mode "x" marks it in red.
                        If sFormEquiv = "c" Then
                            fi.Select()
                            For i = 0 To UBound(sChampEquiv)

                                sChampEquiv0 = sChampEquiv(i)
                                sDebut = Left(sCodeChamp, lBegin - 1)
                                ' When AppFormatV3 is 1, the format comes from the catalogue for
                                ' each name; otherwise the switches from the first backslash
                                ' onward in the existing code are kept.
                                If equ_v3.AppFormatV3 = 1 Then
                                    sFormat = RechercherFormatAffichage(UCase(sChampEquiv0), cat_v3)
                                Else
                                    lPosFormat = InStr(1, sCodeChamp, "\")

                                    If lPosFormat > 0 Then
                                        sFormat = " " & Mid(fi.Code.text, lPosFormat, 9999)
                                    Else
                                        sFormat = ""
                                    End If
                                End If


                                ' The first name reuses the existing field; e.g. "MERGEFIELD NOM
                                ' \* MERGEFORMAT" with equivalents NOM and PRENOM keeps
                                ' "MERGEFIELD NOM \* MERGEFORMAT", then a new field "PRENOM \*
                                ' MERGEFORMAT" is added after it.
                                If i = 0 Then
                                    fi.result.text = "«" & sChampEquiv0 & "»"
                                    fi.Code.text = sDebut & " " & sChampEquiv0 & sFormat
                                Else
                                    ' Collapses the selection to its end so that each added field
                                    ' follows the previous one.
                                    WW_Word.Selection.SetRange(WW_Word.Selection.Range.End, WW_Word.Selection.Range.End)
                                    WW_Word.Selection.Fields.Add(WW_Word.Selection.Range, 59, sChampEquiv0 & sFormat, False)
                                End If

                            Next i

                        ElseIf sFormEquiv = "s" Then

                            fi.Select()
                            ipos = WW_Word.Selection.Range.Start
                            ' Typing over the selected field replaces it with the first equivalent
                            ' name, then a bookmark of the same name is placed over exactly the
                            ' typed characters.
                            WW_Word.Selection.TypeText(sChampEquiv(0))
                            WW_Word.Selection.SetRange(ipos, ipos + Len(sChampEquiv(0)))
                            WW_Word.ActiveDocument.Bookmarks.Add(sChampEquiv(0), WW_Word.Selection.Range)

                        ElseIf sFormEquiv = "x" Then
                            'En rouge car PAS de BookMark de substitution
                            fi.Select()
                            WW_Word.Selection.Font.Color = Microsoft.Office.Interop.Word.WdColor.wdColorRed

                        End If
                    End If
                Else
                    'En Rouge car pas de champ défini.
                    fi.Select()
                    WW_Word.Selection.Font.Color = Microsoft.Office.Interop.Word.WdColor.wdColorRed
                End If
            End If
        End If

        ' The function returns 0 in every case; errors jump to L0 and are dropped, which also
        ' leaves the result at 0.
        WW_SubstituteMergeField = 0
        Exit Function
L0:

        On Error Resume Next
    End Function

    Public Function OO_SubstituteMergeField(ByRef fi As Object, ByRef codemodele As String, ByRef cat_v3 As Catal_V3, ByRef equ_v3 As Equivalence_V3, ByRef clserr As ErreurTxt) As Short

        On Error GoTo L0

        Dim sFormat As String = ""

        Dim sCleEquiv, sChampEquiv(), sChampEquiv0 As String
        Dim i As Short

        Dim oVC As Object
        'Cas uniquement des textFieldMaster...
        oVC = OO_DocController.getViewCursor
        ' Only the field master's name is used; names of two characters or fewer are skipped.
        If Len(fi.getTextFieldMaster.Name) > 2 Then
            ' XL_ and EL_ are replaced by DS_ wherever they appear in the name, not only at its
            ' start, before the equivalence key is looked up.
            sChampEquiv0 = Replace(fi.getTextFieldMaster.Name, "XL_", "DS_")
            sChampEquiv0 = Replace(sChampEquiv0, "EL_", "DS_")

            sCleEquiv = RechercherCleEquiv(sChampEquiv0, codemodele, equ_v3)
            If sCleEquiv <> "" Then

                sChampEquiv0 = Trim(fi.getTextFieldMaster.Name)
                sChampEquiv = RechercherChampEquivalent(sCleEquiv, equ_v3)
                For i = 0 To UBound(sChampEquiv)
                    sChampEquiv0 = sChampEquiv(i)
                    ' sFormat starts as "" and is set only from the catalogue, so when AppFormatV3
                    ' is not 1 every field is inserted without a format.
                    If equ_v3.AppFormatV3 = 1 Then
                        sFormat = RechercherFormatAffichage(UCase(sChampEquiv0), cat_v3)
                    End If
                    ' The field's anchor is reselected before each insertion, so every equivalent
                    ' is inserted at the original field's position.
                    OO_DocController.Select(fi.getAnchor)
                    OO_InsertMergeField(sChampEquiv0, sFormat)
                Next i
            Else
                ' A field with no equivalence key is highlighted rather than replaced.
                OO_HighLightMergeField(fi)
            End If
        End If
        OO_SubstituteMergeField = 0
        Exit Function

L0:

        On Error Resume Next
    End Function


    'Substitution les SigEqui aux booekMarks...
    Public Sub OO_SubstituteBookMarks(ByRef equ_v3 As Equivalence_V3, ByRef clserr As ErreurTxt)

        On Error Resume Next

        Dim i As Short

        Dim sCle As String
        Dim sNomEquiv As String

        ' The bookmark names are copied into G_tBookMarks first, and the loop walks this copy
        ' while bookmarks are deleted and added.
        G_tBookMarks = Compatibility.VB6.CopyArray(OO_BookMarks)

        For i = 0 To UBound(G_tBookMarks)
            sCle = Trim(G_tBookMarks(i))
            If sCle <> "" Then
                ' Because errors resume at the next line, resetting here means a failed SigEquiv
                ' lookup leaves "" and the bookmark is skipped, instead of reusing the previous
                ' name.
                sNomEquiv = ""
                sNomEquiv = equ_v3.SigEquiv(sCle).NomEquiv
                If sNomEquiv <> "" Then
                    ' Selects the bookmarked text, removes the old bookmark, and adds the
                    ' equivalent name over the same selection.
                    OO_JumpToBookMark(sCle, True)
                    OO_DeleteBookMark(sCle)
                    OO_InsertBookMark(sNomEquiv)
                End If
            End If
        Next i

    End Sub

End Class
