' Serves requests from an embedded Flash host to build, and later read back, a bible of articles
' and pieces in the G_ApCourrier editor. Most requests answer through oFlex.SetReturnValue with a
' string array: slot 0 names the request and the last two slots hold a status code and message.
' Writing runs as a sequence. An ...EditerDebut call writes a header table row and a start marker,
' each ...Editer call adds an item marker, a tab-separated table row and the item body, and
' ...EditerFin writes the end marker. Reading walks the same layout: ...Integrer starts at the
' start marker, each ...IntegrerSuivant(e) continues from where the editor cursor was left, and
' the reply is renamed DDC_IntegrerFin once no item marker remains. DDC_BibleEntrer and
' DDC_BibleSortir share prevX/prevY, so Entrer must run first for Sortir to restore the window's
' earlier position.
Imports AxShockwaveFlashObjects
Imports Microsoft.VisualBasic.Compatibility.VB6

Module Mdl_BibleExterne
    ''' <summary>
    ''' Form position saved by DDC_BibleEntrer and restored by DDC_BibleSortir; both stay 0 if
    ''' Entrer has not yet run.
    ''' </summary>
    Dim prevX As Integer
    Dim prevY As Integer

    ''' <summary>
    ''' Opens the editor on a document with an empty name and maximizes it; no reply is sent to
    ''' oFlex.
    ''' </summary>
    Public Function DDC_BibleInitialiser(ByRef tParam() As Object, _
                                   ByRef oFlex As AxShockwaveFlash) As Object

        ' Description : Cette fonction permet d'initialiser les données de la Bible associée au document ouvert dans ApCourrier.

        On Error GoTo ErrorHandler

        'Initialiser l'éditeur
        G_ApCourrier.OpenEditor()
        Call G_ApCourrier.OpenDocument("")
        Call G_ApCourrier.MaximizeEditor()

ExitFunction:
        Exit Function

ErrorHandler:

        ' On any error the handler reports through Erreur and sends no reply to oFlex, so the host
        ' gets no status array for a failed call.
        Call Erreur("DDC_BibleInitialiser", Err.Number, Err.Description)
    End Function

    Public Function DDC_ArticleEditerDebut(ByRef tParam() As Object, _
                                           ByRef oFlex As AxShockwaveFlash) As Object
        On Error GoTo ErrorHandler

        Dim iNbParam As Short
        ' tRes has two more slots than tParam has elements; with three parameters (UBound 2) it
        ' spans 0..4, with slot 0 for the name, slots 1-2 echoing parameters and slots 3-4 for
        ' status.
        Dim tRes(UBound(tParam) + 2) As String

        tRes(0) = "DDC_ArticleEditerDebut"

        'Initialiser l'éditeur
        G_ApCourrier.OpenEditor()

        ' Copies tParam(0..UBound-1) into tRes(1..UBound); with three parameters only the first
        ' two are echoed, and the last one is not.
        For iNbParam = 1 To UBound(tRes) - 2
            tRes(iNbParam) = tParam(iNbParam - 1)
        Next

        ' OpenEditor runs first, and this check then chooses between writing the header and
        ' reporting a closed editor.
        If G_ApCourrier.EditeurToujoursOuvert() Then
            G_ApCourrier.Orientation(ApCourrier.PrinterConstants.cdlPDPageNums)

            ' Header row of the article table; the start marker written next is what
            ' DDC_BibleArticlePieceIntegrer searches for when bDebut is True.
            G_ApCourrier.InsertTextToTable("Code commune" & vbTab & "modèle" & vbTab & "Type" & vbTab & "Code" & vbTab & "Thême" & vbTab & "Titre" & vbTab & "Décision")
            G_ApCourrier.InsertText("{DEBUT_BIBLE_ARRETE}", True, Nothing)

            ' An empty status code and message tell the host the call succeeded.
            For iNbParam = UBound(tRes) - 1 To UBound(tRes)
                tRes(iNbParam) = ""
            Next
        Else
            ' Because tRes is a String array, the -1 is stored as the text "-1".
            tRes(UBound(tRes) - 1) = -1
            tRes(UBound(tRes)) = "L'éditeur a été fermé, impossible de continuer"
        End If

        oFlex.SetReturnValue(sSetReturnValueXML(tRes))


ExitFunction:
        Exit Function

ErrorHandler:

        Call Erreur("DDC_ArticleEditerDebut", Err.Number, Err.Description)
    End Function

    Public Function DDC_ArticleEditerFin(ByRef tParam() As Object, _
                                        ByRef oFlex As AxShockwaveFlash) As Object
        On Error GoTo ErrorHandler
        Dim iNbParam As Short
        Dim tRes(UBound(tParam) + 2) As String

        tRes(0) = "DDC_ArticleEditerFin"

        For iNbParam = 1 To UBound(tRes) - 2
            tRes(iNbParam) = tParam(iNbParam - 1)
        Next

        'Terminer l'éditeur
        G_ApCourrier.InsertText("{FIN_BIBLE_ARRETE}", False, Nothing)
        ' The end marker written above bounds the last article's body when
        ' DDC_BibleArticlePieceIntegrer finds no further item marker.
        G_ApCourrier.ZoomToPage()
        G_ApCourrier.MaximizeEditor()

        For iNbParam = UBound(tRes) - 1 To UBound(tRes)
            tRes(iNbParam) = ""
        Next

        oFlex.SetReturnValue(sSetReturnValueXML(tRes))

ExitFunction:
        Exit Function

ErrorHandler:

        Call Erreur("DDC_ArticleEditerFin", Err.Number, Err.Description)
    End Function

    Public Function DDC_ArticleEditer(ByRef tParam() As Object, _
                                       ByRef oFlex As AxShockwaveFlash) As Object
        On Error GoTo ErrorHandler
        Dim iNbParam As Short
        Dim tRes(UBound(tParam) + 2) As String

        tRes(0) = "DDC_ArticleEditer"

        For iNbParam = 1 To UBound(tRes) - 2
            tRes(iNbParam) = tParam(iNbParam - 1)
        Next

        If G_ApCourrier.EditeurToujoursOuvert() Then
            ' tParam is passed whole, so the helper uses its last element as the RTF body and the
            ' others as row cells.
            Call DDC_BibleArticlePieceEditer(tParam, oFlex, "{DEBUT_ARRETE}", TextDataFormat.Rtf)
            For iNbParam = UBound(tRes) - 1 To UBound(tRes)
                tRes(iNbParam) = ""
            Next
        Else
            tRes(UBound(tRes) - 1) = -1
            tRes(UBound(tRes)) = "L'éditeur a été fermé, impossible de continuer"
        End If

        oFlex.SetReturnValue(sSetReturnValueXML(tRes))

ExitFunction:
        Exit Function

ErrorHandler:

        Call Erreur("DDC_ArticleEditer", Err.Number, Err.Description)
    End Function

    Public Function DDC_ArticleIntegrer(ByRef tParam() As Object, _
                                       ByRef oFlex As AxShockwaveFlash) As Object
        On Error GoTo ErrorHandler

        ' Articles use a reply bounded at 12 and RTF bodies; True rewinds to the bible start
        ' marker, so this call begins the iteration that DDC_ArticleIntegrerSuivant continues.
        Call DDC_BibleArticlePieceIntegrer(tParam, oFlex, "DDC_ArticleIntegrer", _
                                           12, "{DEBUT_ARRETE}", True, TextDataFormat.Rtf, _
                                            "{DEBUT_BIBLE_ARRETE}", "{FIN_BIBLE_ARRETE}")

ExitFunction:
        Exit Function

ErrorHandler:

        Call Erreur("DDC_ArticleIntegrer", Err.Number, Err.Description)
    End Function

    Public Function DDC_ArticleIntegrerSuivant(ByRef tParam() As Object, _
                                               ByRef oFlex As AxShockwaveFlash) As Object
        On Error GoTo ErrorHandler

        ' False leaves the cursor where the previous call put it, so this must follow
        ' DDC_ArticleIntegrer or an earlier Suivant call.
        Call DDC_BibleArticlePieceIntegrer(tParam, oFlex, "DDC_ArticleIntegrerSuivant", _
                                           12, "{DEBUT_ARRETE}", False, TextDataFormat.Rtf, _
                                            "{DEBUT_BIBLE_ARRETE}", "{FIN_BIBLE_ARRETE}")

ExitFunction:
        Exit Function

ErrorHandler:

        Call Erreur("DDC_ArticleIntegrerSuivant", Err.Number, Err.Description)
    End Function

    Public Function DDC_PieceEditerDebut(ByRef tParam() As Object, _
                                   ByRef oFlex As AxShockwaveFlash) As Object

        On Error GoTo ErrorHandler

        Dim iNbParam As Short
        Dim tRes(UBound(tParam) + 2) As String

        tRes(0) = "DDC_PieceEditerDebut"

        For iNbParam = 1 To UBound(tRes) - 2
            tRes(iNbParam) = tParam(iNbParam - 1)
        Next

        If G_ApCourrier.EditeurToujoursOuvert() Then

            ' The editor stays minimized while pieces are written, and DDC_PieceEditerFin
            ' maximizes it again.
            G_ApCourrier.MinimizeEditor()
            G_ApCourrier.Orientation(ApCourrier.PrinterConstants.cdlPDPageNums)
            ' Header row of the piece table, followed by the piece start marker that
            ' DDC_PieceIntegrer searches for.
            G_ApCourrier.InsertTextToTable("ID1" & vbTab & "ID2" & vbTab & "Code commune" & vbTab & "modèle" & vbTab & "Type" & vbTab & "Nom" & vbTab & "défaut")
            G_ApCourrier.InsertText("{DEBUT_BIBLE_PIECE}", True, Nothing)
            For iNbParam = UBound(tRes) - 1 To UBound(tRes)
                tRes(iNbParam) = ""
            Next
        Else
            tRes(UBound(tRes) - 1) = -1
            tRes(UBound(tRes)) = "L'éditeur a été fermé, impossible de continuer"
        End If

        oFlex.SetReturnValue(sSetReturnValueXML(tRes))

ExitFunction:
        Exit Function

ErrorHandler:

        Call Erreur("DDC_PieceEditerDebut", Err.Number, Err.Description)
    End Function

    Public Function DDC_PieceEditerFin(ByRef tParam() As Object, _
                                        ByRef oFlex As AxShockwaveFlash) As Object
        On Error GoTo ErrorHandler
        Dim iNbParam As Short
        Dim tRes(UBound(tParam) + 2) As String

        tRes(0) = "DDC_PieceEditerFin"

        For iNbParam = 1 To UBound(tRes) - 2
            tRes(iNbParam) = tParam(iNbParam - 1)
        Next

        'Terminer l'éditeur
        G_ApCourrier.InsertText("{FIN_BIBLE_PIECE}", False, Nothing)
        G_ApCourrier.ZoomToPage()
        G_ApCourrier.MaximizeEditor()

        For iNbParam = UBound(tRes) - 1 To UBound(tRes)
            tRes(iNbParam) = ""
        Next

        oFlex.SetReturnValue(sSetReturnValueXML(tRes))

ExitFunction:
        Exit Function

ErrorHandler:

        Call Erreur("DDC_PieceEditerFin", Err.Number, Err.Description)
    End Function

    Public Function DDC_PieceEditer(ByRef tParam() As Object, _
                                    ByRef oFlex As AxShockwaveFlash) As Object
        On Error GoTo ErrorHandler
        Dim iNbParam As Short
        Dim tRes(UBound(tParam) + 2) As String

        tRes(0) = "DDC_PieceEditer"

        For iNbParam = 1 To UBound(tRes) - 2
            tRes(iNbParam) = tParam(iNbParam - 1)
        Next

        If G_ApCourrier.EditeurToujoursOuvert() Then
            ' Pieces have plain-text bodies, so the helper inserts the last parameter with
            ' InsertText instead of InsertTextRTF.
            Call DDC_BibleArticlePieceEditer(tParam, oFlex, "{DEBUT_PIECE}", TextDataFormat.UnicodeText)

            For iNbParam = UBound(tRes) - 1 To UBound(tRes)
                tRes(iNbParam) = ""
            Next
        Else
            tRes(UBound(tRes) - 1) = -1
            tRes(UBound(tRes)) = "L'éditeur a été fermé, impossible de continuer"
        End If

        oFlex.SetReturnValue(sSetReturnValueXML(tRes))

ExitFunction:
        Exit Function

ErrorHandler:

        Call Erreur("DDC_PieceEditer", Err.Number, Err.Description)
    End Function

    Public Function DDC_PieceIntegrerSuivante(ByRef tParam() As Object, _
                                              ByRef oFlex As AxShockwaveFlash) As Object
        On Error GoTo ErrorHandler

        ' A bound of 10 gives 11 slots: cells in 1..7, the body in 8, status in 9 and 10.
        Call DDC_BibleArticlePieceIntegrer(tParam, oFlex, "DDC_PieceIntegrerSuivante", _
                                           10, "{DEBUT_PIECE}", False, TextDataFormat.UnicodeText, _
                                            "{DEBUT_BIBLE_PIECE}", "{FIN_BIBLE_PIECE}")

ExitFunction:
        Exit Function

ErrorHandler:

        Call Erreur("DDC_PieceIntegrerSuivante", Err.Number, Err.Description)
    End Function

    Public Function DDC_PieceIntegrer(ByRef tParam() As Object, _
                                       ByRef oFlex As AxShockwaveFlash) As Object
        On Error GoTo ErrorHandler

        Call DDC_BibleArticlePieceIntegrer(tParam, oFlex, "DDC_PieceIntegrer", _
                                           10, "{DEBUT_PIECE}", True, TextDataFormat.UnicodeText, _
                                           "{DEBUT_BIBLE_PIECE}", "{FIN_BIBLE_PIECE}")

ExitFunction:
        Exit Function

ErrorHandler:

        Call Erreur("DDC_PieceIntegrer", Err.Number, Err.Description)
    End Function

    ''' <summary>
    ''' Writes one item in the layout that DDC_BibleArticlePieceIntegrer reads back: a marker line,
    ''' then one table row built from all but the last parameter, then the last parameter as the
    ''' body.
    ''' </summary>
    Private Function DDC_BibleArticlePieceEditer(ByRef tParam() As Object, _
                                               ByRef oFlex As AxShockwaveFlash, _
                                               ByRef sSaut As String, _
                                               ByRef vType As TextDataFormat) As Object

        On Error GoTo ErrorHandler

        Dim sLigne As String = ""

        'On rajoute une ligne dans l'arrêté
        Dim iNbParam As Short
        ' Joins the parameters with tabs and treats DBNull as empty text; {"A", DBNull, "C", body}
        ' gives "A<tab><tab>C", with no trailing tab because no separator is added after index
        ' UBound-1.
        For iNbParam = 0 To UBound(tParam) - 1
            sLigne = IIf(IsDBNull(tParam(iNbParam)), sLigne & "", sLigne & tParam(iNbParam))
            If iNbParam <> (UBound(tParam) - 1) Then
                sLigne = sLigne & vbTab
            End If
        Next

        ' The row text is built before this check, but nothing is written once the editor is
        ' closed.
        If Not G_ApCourrier.EditeurToujoursOuvert() Then Exit Function

        'Rajouter le modèle qui correspond
        G_ApCourrier.InsertText(sSaut, True, Nothing)
        G_ApCourrier.InsertTextToTable(sLigne)

        'Insérer le texte dans l'arrêté
        If vType = TextDataFormat.Rtf Then
            G_ApCourrier.InsertTextRTF(tParam(UBound(tParam)), Nothing, False)
        Else
            G_ApCourrier.InsertText(tParam(UBound(tParam)), True, Nothing)
        End If

ExitFunction:
        Exit Function

ErrorHandler:

        Call Erreur("DDC_BibleArticlePieceEditer", Err.Number, Err.Description)
    End Function

    ''' <summary>
    ''' Reads the next item after the cursor into a reply bounded at iNbParam. The cells fill slots
    ''' 1..iNbParam-3, the body fills iNbParam-2, and the last two slots are empty status.
    ''' </summary>
    Private Function DDC_BibleArticlePieceIntegrer(ByRef tParam() As Object, _
                                           ByRef oFlex As AxShockwaveFlash, _
                                               ByRef sFonction As String, _
                                               ByRef iNbParam As Short, _
                                               ByRef sSaut As String, _
                                               ByRef bDebut As Boolean, _
                                               ByRef vType As TextDataFormat, _
                                               ByRef sDebutBible As String, _
                                               ByRef sFinBible As String) As Object

        On Error GoTo ErrorHandler

        ' With iNbParam 12 the slots run 0..12: nine cells in 1..9, the body in 10, status in 11
        ' and 12.
        Dim tRes(0 To iNbParam) As String

        tRes(0) = sFonction

        ' Only the first call of an iteration rewinds to the document start and moves past the
        ' bible start marker; later calls continue from the current cursor.
        If bDebut Then
            G_ApCourrier.UpdateActiveDocument()
            G_ApCourrier.GotoStartOfDoc()
            G_ApCourrier.GotoStartOfDoc()
            G_ApCourrier.GotoStartOfDoc()
            G_ApCourrier.SearchWord(sDebutBible)
            G_ApCourrier.GotoEndOfLine()
        End If

        G_ApCourrier.GotoEndOfLine()

        Dim iCpt As Short
        ' The search for the next item marker starts from the end of the current line; if none is
        ' found, the else branch ends the iteration.
        If G_ApCourrier.SearchWord(sSaut) Then
            ' The row is the line below the marker. Cells are read left to right, and after the
            ' last one the cursor moves down to the start of the line where the body begins.
            G_ApCourrier.GotoStartOfLine()
            G_ApCourrier.GoDown()

            For iCpt = 1 To UBound(tRes) - 3
                G_ApCourrier.SelectCell()
                tRes(iCpt) = G_ApCourrier.CellTextSelected()

                If iCpt = UBound(tRes) - 3 Then
                    G_ApCourrier.GoDown()
                    G_ApCourrier.GotoStartOfLine()
                Else
                    G_ApCourrier.GotoNextCell()
                End If
            Next

            ' The body starts here; the first element of the cursor position becomes an Integer
            ' when it is numeric and is otherwise kept as is for SetRange.
            Dim tCursor() As Object = CopyArray(G_ApCourrier.GetCursorPos())

            Dim vDebut, vFin As Object

            If IsNumeric(tCursor(0)) Then
                vDebut = CType(tCursor(0), Integer)
            Else
                vDebut = tCursor(0)
            End If


            ' The body ends at the end of the line above the next item marker, or above the bible
            ' end marker for the last item.
            If G_ApCourrier.SearchWord(sSaut) Then
                G_ApCourrier.GotoStartOfLine()
                G_ApCourrier.GoUp()
                G_ApCourrier.GotoEndOfLine()

                tCursor = CopyArray(G_ApCourrier.GetCursorPos())

                If IsNumeric(tCursor(0)) Then
                    vFin = CType(tCursor(0), Integer)
                Else
                    vFin = tCursor(0)
                End If

            Else
                G_ApCourrier.SearchWord(sFinBible)
                G_ApCourrier.GoUp()
                G_ApCourrier.GotoEndOfLine()

                tCursor = CopyArray(G_ApCourrier.GetCursorPos())

                If IsNumeric(tCursor(0)) Then
                    vFin = CType(tCursor(0), Integer)
                Else
                    vFin = tCursor(0)
                End If
            End If

            ' When the cursor is still inside a table, no body text is selected and the body slot
            ' is left empty.
            If Not G_ApCourrier.SelectionInTable() Then
                G_ApCourrier.SetRange(vDebut, vFin)

                If vType = TextDataFormat.Rtf Then
                    tRes(UBound(tRes) - 2) = G_ApCourrier.SelectionToRTF()
                Else
                    tRes(UBound(tRes) - 2) = G_ApCourrier.SelectionToText()
                End If

            Else
                tRes(UBound(tRes) - 2) = ""
            End If

            ' iNbParam-1 and iNbParam are the two status slots.
            For iCpt = iNbParam - 1 To iNbParam
                tRes(iCpt) = ""
            Next

            oFlex.SetReturnValue(sSetReturnValueXML(tRes))

        Else
            ' With no item left, only the name changes to DDC_IntegrerFin, which tells the host to
            ' stop calling Suivant; the other slots are never assigned.
            tRes(0) = "DDC_IntegrerFin"
            oFlex.SetReturnValue(sSetReturnValueXML(tRes))
        End If

        On Error Resume Next

ExitFunction:
        Exit Function

ErrorHandler:

        Call Erreur("DDC_BibleArticlePieceIntegrer", Err.Number, Err.Description)
    End Function

    Public Function DDC_BibleSortir(ByRef tParam() As Object, _
                            ByRef oForm As Form, _
                            ByRef oFlex As AxShockwaveFlash) As Object


        On Error GoTo ErrorHandler

        Dim iHeight As Integer
        Dim iWidth As Integer
        Dim tRes(4) As String

        ' Size, position and document closing apply only when tParam holds exactly two values
        ' (width, height); FormOnTop and the reply run in every case.
        If UBound(tParam) = 1 Then
            iWidth = tParam(0)
            iHeight = tParam(1)

            oForm.Height = iHeight
            oForm.Width = iWidth

            oForm.Left = prevX
            oForm.Top = prevY

            G_ApCourrier.CloseDocument(True)
        End If

        FormOnTop(myDDC_MDI.Handle.ToInt32, False)

        tRes(0) = "DDC_BibleSortir"
        ' Slots 1 and 2 report the client area size, and slots 3-4 are the empty status.
        tRes(1) = oForm.ClientRectangle.Width
        tRes(2) = oForm.ClientRectangle.Height
        tRes(3) = ""
        tRes(4) = ""

        oFlex.SetReturnValue(sSetReturnValueXML(tRes))

ExitFunction:
        Exit Function

ErrorHandler:
        Call Erreur("DDC_BibleSortir", Err.Number, Err.Description)
    End Function

    Public Function DDC_BibleEntrer(ByRef tParam() As Object, _
                                            ByRef oForm As Form, _
                                            ByRef oFlex As AxShockwaveFlash) As Object


        On Error GoTo ErrorHandler

        Dim iHeight As Integer
        Dim iWidth As Integer
        Dim tRes(4) As String
        Dim sPosition As String = ""

        ' Saved before anything changes so that DDC_BibleSortir can put the form back.
        prevX = oForm.Left
        prevY = oForm.Top

        Dim myX As Integer = prevX
        Dim myY As Integer = prevY

        ' The setting is expected as "(x,y)"; "(100,50)" becomes "100,50" and gives myX 100 and
        ' myY 50, and an empty setting keeps the saved position.
        Call Gen_LireParametreDDC("EDITION", "POSITION_FENETRE_ARRETE", sPosition, "")

        If sPosition <> "" Then

            sPosition = Replace(sPosition, "(", "")
            sPosition = Replace(sPosition, ")", "")
            ' Resume Next lets a missing or non-numeric part keep the saved value; "(100)" sets
            ' myX to 100 and leaves myY at prevY.
            On Error Resume Next
            myX = Split(sPosition, ",")(0)
            myY = Split(sPosition, ",")(1)

        End If

        On Error GoTo ErrorHandler

        If UBound(tParam) = 1 Then
            iWidth = tParam(0)
            iHeight = tParam(1)

            ' The form is put in normal state first so that the size and position below apply to a
            ' restored window.
            oForm.WindowState = System.Windows.Forms.FormWindowState.Normal
            oForm.Height = iHeight
            oForm.Width = iWidth
            oForm.Left = myX
            oForm.Top = myY
            FormOnTop(myDDC_MDI.Handle.ToInt32, True)
        End If

        tRes(0) = "DDC_BibleEntrer"
        ' The reported client size is 5 smaller than the actual size in each dimension.
        tRes(1) = oForm.ClientRectangle.Width - 5
        tRes(2) = oForm.ClientRectangle.Height - 5
        tRes(3) = ""
        tRes(4) = ""

        oFlex.SetReturnValue(sSetReturnValueXML(tRes))

ExitFunction:
        Exit Function

ErrorHandler:
        Console.WriteLine(Err.Description)
        Call Erreur("DDC_BibleEntrer", Err.Number, Err.Description)
    End Function

    Public Function DDC_Dimensionner(ByRef tParam() As Object, _
                                        ByRef oForm As Form, _
                                        ByRef oFlex As AxShockwaveFlash) As Object


        On Error GoTo ErrorHandler

        Dim iHeight As Integer
        Dim iWidth As Integer
        Dim tRes(4) As String

        If UBound(tParam) = 1 Then
            iWidth = tParam(0)
            iHeight = tParam(1)

            oForm.Height = iHeight
            ' Width gets 5 extra; tParam {800, 600} sets a width of 805 and a height of 600.
            oForm.Width = iWidth + 5
        End If

        tRes(0) = "DDC_Dimensionner"
        tRes(1) = oForm.ClientRectangle.Width
        tRes(2) = oForm.ClientRectangle.Height
        tRes(3) = ""
        tRes(4) = ""

        ' This keeps oForm itself on top, while DDC_BibleEntrer and DDC_BibleSortir act on
        ' myDDC_MDI's handle.
        FormOnTop(oForm.Handle.ToInt32, True)

        oFlex.SetReturnValue(sSetReturnValueXML(tRes))

ExitFunction:
        Exit Function

ErrorHandler:
        Call Erreur("DDC_Dimensionner", Err.Number, Err.Description)
    End Function

    Public Function DDC_BibleInsererRTF(ByRef tParam() As Object, _
                                       ByRef oFlex As AxShockwaveFlash) As Object

        On Error GoTo ErrorHandler

        ' Only exactly one non-empty parameter is inserted; any other input returns with no reply
        ' to oFlex.
        If UBound(tParam) <> 0 Then Exit Function
        If tParam(0) = "" Then Exit Function


        G_ApCourrier.InsertTextRTF(tParam(0), Nothing, False)

ExitFunction:
        Exit Function

ErrorHandler:

        Call Erreur("DDC_BibleInsererRTF", Err.Number, Err.Description)
    End Function

    Public Function DDC_BibleRecupererRTF(ByRef tParam() As Object, _
                                           ByRef oFlex As AxShockwaveFlash) As Object

        On Error GoTo ErrorHandler

        ' The current editor selection is returned as RTF in slot 1, with slots 2 and 3 as empty
        ' status.
        Dim sRTF As String = G_ApCourrier.SelectionToRTF()
        Dim tRes(0 To 3) As String

        tRes(0) = "DDC_BibleRecupererRTF"
        tRes(1) = sRTF
        tRes(2) = ""
        tRes(3) = ""

        oFlex.SetReturnValue(sSetReturnValueXML(tRes))

ExitFunction:
        Exit Function

ErrorHandler:

        Call Erreur("DDC_BibleRecupererRTF", Err.Number, Err.Description)
    End Function

    Public Function DDC_BibleInsererTexte(ByRef tParam() As Object, _
                                           ByRef oFlex As AxShockwaveFlash) As Object

        On Error GoTo ErrorHandler

        ' Same guard as DDC_BibleInsererRTF, but the text is inserted as plain text.
        If UBound(tParam) <> 0 Then Exit Function
        If tParam(0) = "" Then Exit Function


        G_ApCourrier.InsertText(tParam(0), False, Nothing)

ExitFunction:
        Exit Function

ErrorHandler:

        Call Erreur("DDC_BibleInsererTexte", Err.Number, Err.Description)
    End Function

    Public Function DDC_BibleRecupererTexte(ByRef tParam() As Object, _
                                               ByRef oFlex As AxShockwaveFlash) As Object

        On Error GoTo ErrorHandler

        ' Same four-slot reply as DDC_BibleRecupererRTF, carrying the selection as plain text.
        Dim sTexte As String = G_ApCourrier.SelectionToText()
        Dim tRes(0 To 3) As String

        tRes(0) = "DDC_BibleRecupererTexte"
        tRes(1) = sTexte
        tRes(2) = ""
        tRes(3) = ""

        oFlex.SetReturnValue(sSetReturnValueXML(tRes))

ExitFunction:
        Exit Function

ErrorHandler:

        Call Erreur("DDC_BibleRecupererTexte", Err.Number, Err.Description)
    End Function

End Module
