' Handles requests from an embedded Flash control to edit an order document through the shared
' G_ApCourrier editor object. Each public routine reads the caller's arguments from tParam and
' answers through oFlex.SetReturnValue with a string array serialized by sSetReturnValueXML, whose
' first slot names the answer. DDC_ArreteEntrer starts a session by placing the form.
' DDC_ArreteInitialiser, DDC_ArreteCharger or DDC_ArreteChargerRTF loads a document.
' DDC_ArreteImprimer, DDC_ArreteSauver and DDC_ArreteOuvrir then exchange merge-field and bookmark
' values, and DDC_ArreteSortir restores the form and deletes the temporary file. Module fields
' carry state between calls: the form position saved on entry, the path of the current temporary
' file, and a pending modified flag.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports VB6 = Microsoft.VisualBasic.Compatibility.VB6
Imports System.Web

Module Mdl_ArreteExterne
    ''' <summary>
    ''' Form position captured by DDC_ArreteEntrer and put back by DDC_ArreteSortir, so the exit
    ''' call restores a meaningful position only after an entry call has run.
    ''' </summary>
    Private prevX As Integer
    Private prevY As Integer
    ''' <summary>
    ''' Path of the temporary document file on disk. DDC_ArreteCharger sets it from decoded Base64
    ''' and DDC_ArreteSauver sets it from SaveTemp. It is cleared on entry and deleted on exit, or
    ''' when a save produces a different file.
    ''' </summary>
    Private G_sFileArrete As String
    ''' <summary>
    ''' Set after printing and cleared after a save. DDC_ArreteEstModifie reports it once, resets
    ''' it, and otherwise falls back to the editor's Saved state.
    ''' </summary>
    Private G_estModifie As Boolean

    ''' <summary>
    ''' Remembers the form's current position and moves it to a configured position when one exists.
    ''' When tParam holds exactly a width and a height it also resizes the form, then replies with
    ''' the resulting client area size.
    ''' </summary>
    Public Function DDC_ArreteEntrer(ByRef tParam As Object(), ByRef oForm As System.Windows.Forms.Form, ByRef oFlex As AxShockwaveFlashObjects.AxShockwaveFlash)
        On Error GoTo ErrorHandler

        Dim w As Integer
        Dim h As Integer
        Dim sNomDoc As String = ""
        Dim posX As Integer
        Dim posY As Integer

        ' Saved before anything is changed so that DDC_ArreteSortir can move the form back to
        ' where it was.
        prevX = oForm.Left
        prevY = oForm.Top

        ' init de X et Y avec les valeurs en cours
        posX = prevX
        posY = prevY

        Dim tReturnValueXML() As String

        ' lire le CR
        Gen_LireParametreDDC("EDITION", "POSITION_FENETRE_ARRETE", sNomDoc, "")

        ' The configured value is text such as "(100,200)": the parentheses are stripped, then the
        ' part before the comma gives X and the part after gives Y, here 100 and 200.
        If sNomDoc <> "" Then

            sNomDoc = Replace(sNomDoc, "(", "")
            sNomDoc = Replace(sNomDoc, ")", "")

            ' A malformed value, such as one with no comma or a non-numeric part, makes the
            ' failing assignment be skipped. The coordinate then stays at the form's current
            ' position instead of aborting the call.
            On Error Resume Next

            posX = Split(sNomDoc, ",")(0)
            posY = Split(sNomDoc, ",")(1)

        End If


        ' Restores normal error handling so that later failures reach Erreur instead of being
        ' silently skipped.
        On Error GoTo ErrorHandler

        ' UBound of 1 means exactly two parameters, width then height. Any other count leaves the
        ' form's position and size unchanged.
        If UBound(tParam) = 1 Then
            w = tParam(0)
            h = tParam(1)

            ' Forces the normal window state before position and size are applied, so that they
            ' take effect as the visible window bounds.
            oForm.WindowState = FormWindowState.Normal
            oForm.Left = posX
            oForm.Top = posY
            oForm.Height = h
            ' The width gets 30 units more than requested. DDC_ArreteSortir sets the width back
            ' without this margin.
            oForm.Width = w + 30

        End If

        ' Clears the recorded path so that a file from an earlier session is not deleted by this
        ' session's DDC_ArreteSortir.
        G_sFileArrete = ""

        ' Reply layout used throughout the module: slot 0 names the answer, middle slots carry
        ' data, and the last two hold an error code and message, left empty on success.
        ReDim tReturnValueXML(4)

        tReturnValueXML(0) = "DDC_ArreteEntrer"
        tReturnValueXML(1) = oForm.ClientRectangle.Width
        tReturnValueXML(2) = oForm.ClientRectangle.Height
        tReturnValueXML(3) = ""
        tReturnValueXML(4) = ""


        FormOnTop(myDDC_MDI.Handle.ToInt32, True)

        oFlex.SetReturnValue(sSetReturnValueXML(tReturnValueXML))

        Exit Function

ErrorHandler:
        sNomDoc = "DDC_ArreteEntrer"
        Erreur(sNomDoc, Err.Number, Err.Description)
    End Function

    ''' <summary>
    ''' Puts the form back at the position saved by DDC_ArreteEntrer. When given a width and height
    ''' it also resizes the form, closes the active document if UpdateActiveDocument reports one,
    ''' and deletes the temporary file. It then replies with the client size.
    ''' </summary>
    Public Function DDC_ArreteSortir(ByRef tParam As Object(), ByRef oForm As System.Windows.Forms.Form, ByRef oFlex As AxShockwaveFlashObjects.AxShockwaveFlash)
        On Error GoTo ErrorHandler

        Dim w As Integer
        Dim h As Integer

        ' Position is restored even without size parameters; inside the size branch it is set
        ' again after resizing.
        oForm.Left = prevX
        oForm.Top = prevY

        If UBound(tParam) = 1 Then
            w = tParam(0)
            h = tParam(1)
            oForm.Height = h
            oForm.Width = w
            oForm.Left = prevX
            oForm.Top = prevY

            ' The result of UpdateActiveDocument decides whether there is a document to close;
            ' DDC_ArreteSupprimer uses the same check.
            If G_ApCourrier.UpdateActiveDocument Then
                G_ApCourrier.CloseDocument(False)
            End If

            ' Deletes only a file that was recorded and still exists, so a repeated exit call or a
            ' path cleared on entry does not make Kill raise an error.
            If G_sFileArrete <> "" AndAlso Dir(G_sFileArrete) <> "" Then
                Kill(G_sFileArrete)
            End If
        End If

        Dim tReturnValueXML(4) As String

        tReturnValueXML(0) = "DDC_ArreteSortir"
        tReturnValueXML(1) = oForm.ClientRectangle.Width
        tReturnValueXML(2) = oForm.ClientRectangle.Height
        tReturnValueXML(3) = ""
        tReturnValueXML(4) = ""

        oFlex.SetReturnValue(sSetReturnValueXML(tReturnValueXML))
        Exit Function
ErrorHandler:
        Erreur("DDC_ArreteSortir", Err.Number, Err.Description)
    End Function

    ''' <summary>
    ''' Inserts the RTF text in tParam(0) into the open document. With anything other than one
    ''' non-empty parameter it does nothing, and it never sends a reply.
    ''' </summary>
    Public Function DDC_ArreteInsererRTF(ByRef tParam As Object(), ByRef oFlex As AxShockwaveFlashObjects.AxShockwaveFlash)
        On Error GoTo ErrorHandler
        Dim sNomFonction As String
        Dim iRet As Integer
        Dim sTexteRTF As String

        ' When the editor reports that the document is not accessible, Erreur is called with code
        ' 1 under the name Communication and nothing is inserted. The other insert, update and
        ' save routines use the same guard.
        If G_ApCourrier.G_AccesDocument = False Then
            sNomFonction = "Communication"
            iRet = 1
            sTexteRTF = "Document fermé"
            Erreur(sNomFonction, iRet, sTexteRTF)
            Exit Function
        End If

        ' AndAlso keeps tParam(0) from being read unless the array has exactly one element; an
        ' empty array has UBound -1.
        If (UBound(tParam) = 0 AndAlso tParam(0) <> "") Then
            G_ApCourrier.InsertTextRTF(CStr(tParam(0)), Nothing, False)
        End If

        Exit Function
ErrorHandler:
        sTexteRTF = "DDC_ArreteInsererRTF"
        Erreur(sTexteRTF, Err.Number, Err.Description)

    End Function

    ''' <summary>
    ''' Inserts a whole document sent as Base64. tParam(0) is decoded into a file by
    ''' sCommunB64VersFichier, and that file's path is passed to InsertFileRTF.
    ''' </summary>
    Public Function DDC_ArreteInsererArrete(ByRef tParam As Object(), ByRef oFlex As AxShockwaveFlashObjects.AxShockwaveFlash)
        On Error GoTo ErrorHandler
        Dim sNomFonction As String
        Dim iRet As Integer
        Dim sTexteCom As String

        If G_ApCourrier.G_AccesDocument = False Then
            sNomFonction = "Communication"
            iRet = 1
            sTexteCom = "Document fermé"
            Erreur(sNomFonction, iRet, sTexteCom)
            Exit Function
        End If

        If (UBound(tParam) = 0 AndAlso tParam(0) <> "") Then
            Dim sInput As String
            Dim sFileName As String
            sInput = tParam(0)
            sFileName = sCommunB64VersFichier(sInput)
            G_ApCourrier.InsertFileRTF(sFileName)
        End If

        Exit Function
ErrorHandler:
        sTexteCom = "DDC_ArreteInsererArrete"
        Erreur(sTexteCom, Err.Number, Err.Description)
    End Function

    ''' <summary>
    ''' Inserts tParam(0) as plain text, with the same open-document and single-parameter checks as
    ''' the RTF insertion.
    ''' </summary>
    Public Function DDC_ArreteInsererTexte(ByRef tParam As Object(), ByRef oFlex As AxShockwaveFlashObjects.AxShockwaveFlash)
        On Error GoTo ErrorHandler
        Dim sNomFonction As String
        Dim iRet As Integer
        Dim sTexteCom As String

        If G_ApCourrier.G_AccesDocument = False Then
            sNomFonction = "Communication"
            iRet = 1
            sTexteCom = "Document fermé"
            Erreur(sNomFonction, iRet, sTexteCom)
            Exit Function
        End If

        If (UBound(tParam) = 0 AndAlso tParam(0) <> "") Then
            G_ApCourrier.InsertText(CStr(tParam(0)), False, Nothing)
        End If

        Exit Function
ErrorHandler:
        sTexteCom = "DDC_ArreteInsererTexte"
        Erreur(sTexteCom, Err.Number, Err.Description)

    End Function

    ''' <summary>
    ''' Converts the current selection to RTF and pushes it to the Flash side as an invoked call
    ''' built by sInvokeFlashXML rather than through SetReturnValue. Unlike the insert routines, it
    ''' has no open-document check.
    ''' </summary>
    Public Function DDC_ArreteRecupererTexte(ByRef tParam As Object(), ByRef oFlex As AxShockwaveFlashObjects.AxShockwaveFlash)
        On Error GoTo ErrorHandler
        Dim tSend(0) As String
        Dim sResultXML As String
        Dim sTexteRTF As String = G_ApCourrier.SelectionToRTF()

        tSend(0) = sTexteRTF
        sResultXML = sInvokeFlashXML("DDC_ArreteRecupererTexte", tSend)

        DDC_EnvoyerChaineVersFlex(sResultXML)

        Exit Function
ErrorHandler:
        Erreur("DDC_ArreteRecupererTexte", Err.Number, Err.Description)
    End Function

    ''' <summary>
    ''' Lists available templates. tParam(0) to tParam(2) give a path, a directory and an extension,
    ''' and tParam(5) gives a type, so at least six parameters are read. These go to
    ''' sCommunListeModele with the editor's ExtensionListeModeles, and only the first element of
    ''' the resulting array is sent back.
    ''' </summary>
    Public Sub DDC_ArreteListeModele(ByRef tParam As Object(), ByRef oFlex As AxShockwaveFlashObjects.AxShockwaveFlash)
        On Error GoTo ErrorHandler
        Dim sNomFonction As String
        Dim sPath As String
        Dim sFireDir As String
        Dim tListeModele() As String
        Dim sextension As String
        Dim sType As String
        Dim tReturnValue(3) As String

        If UBound(tParam) > 0 Then
            sPath = CStr(tParam(0))
            sFireDir = tParam(1)
            sextension = tParam(2)

            sType = CStr(tParam(5))
            sType = CStr(tParam(5))

            tListeModele = sCommunListeModele(sPath, sFireDir, sextension, "", G_ApCourrier.ExtensionListeModeles, sType, False)

            tReturnValue(0) = "DDC_ArreteListeModele"
            tReturnValue(1) = tListeModele(0)
            tReturnValue(2) = ""
            tReturnValue(3) = ""

            oFlex.SetReturnValue(sSetReturnValueXML(tReturnValue))

        End If

        Exit Sub
ErrorHandler:
        sNomFonction = "DDC_ArreteListeModele"
        Erreur(sNomFonction, Err.Number, Err.Description)
    End Sub

    ''' <summary>
    ''' Opens the existing file whose path is in tParam(0) and replies with its merge-field and
    ''' bookmark names. If the file is missing, it replies with error code 1 and a message in the
    ''' last two slots instead. An empty path gets no reply.
    ''' </summary>
    Public Sub DDC_ArreteInitialiser(ByRef tParam As Object(), ByRef oFlex As AxShockwaveFlashObjects.AxShockwaveFlash)
        On Error GoTo ErrorHandler
        Dim tReturnValue(4) As String
        Dim sFichier As String

        ' Réinitialisation du lien avec Word...
        G_ApCourrier.G_AccesDocument = True

        If tParam(0) <> "" Then
            sFichier = tParam(0)

            ' Si arrete non vide
            If Dir(sFichier) <> "" Then

                ' Lancement Editeur et ouverture du fichier
                G_ApCourrier.OpenEditor()
                G_ApCourrier.OpenDocument(sFichier)

                G_ApCourrier.MinimizeEditor()

                ' FindMergeFields(True) is tried first and its result is kept in
                ' G_MergeFieldIncludeText. Only when it returns False is FindMergeFields(False)
                ' run. That flag later sends DDC_ArreteImprimer, DDC_ArreteSauver and
                ' DDC_ArreteOuvrir down their rescan branch.
                G_ApCourrier.G_MergeFieldIncludeText = G_ApCourrier.FindMergeFields(True)
                If Not G_ApCourrier.G_MergeFieldIncludeText Then G_ApCourrier.FindMergeFields(False)

                G_ApCourrier.FindBookMarks()

                tReturnValue(0) = "DDC_ArreteValeursChampsSignets"
                ' Names are joined with G_SEPARATEUR3, the same separator used to split the value
                ' lists the Flash side sends back.
                tReturnValue(1) = Join(G_ApCourrier.MergeFields, G_SEPARATEUR3)
                tReturnValue(2) = Join(G_ApCourrier.BookMarks, G_SEPARATEUR3)
                tReturnValue(3) = ""
                tReturnValue(4) = ""
            Else
                tReturnValue(0) = "DDC_ArreteValeursChampsSignets"
                tReturnValue(1) = ""
                tReturnValue(2) = ""
                tReturnValue(3) = "1"
                tReturnValue(4) = "Le fichier " & sFichier & " n'existe pas"
            End If

            oFlex.SetReturnValue(sSetReturnValueXML(tReturnValue))
        End If

        Exit Sub
ErrorHandler:
        Dim sNomFonction As String = "DDC_ArreteInitialiser"
        Erreur(sNomFonction, Err.Number, Err.Description)

    End Sub

    ''' <summary>
    ''' Logs the document length and refreshes the active document through UpdateActiveDocument. It
    ''' then rescans merge fields and bookmarks the same way a load does and replies with their
    ''' names.
    ''' </summary>
    Public Sub DDC_ArreteRelancerFusion(ByRef tParam As Object(), ByRef oFlex As AxShockwaveFlashObjects.AxShockwaveFlash)
        On Error GoTo ErrorHandler
        Dim tReturnValue(4) As String

        DebugDDC("DDC_ArreteRelancerFusion (taille document)", CStr(G_ApCourrier.OpenedDocumentLength()), "")

        G_ApCourrier.UpdateActiveDocument()
        G_ApCourrier.MinimizeEditor()

        ' Checked only after UpdateActiveDocument and MinimizeEditor have run. If the document is
        ' closed, nothing is rescanned and no reply is sent.
        If G_ApCourrier.G_AccesDocument = False Then
            Dim sNomFonction As String = "Communication"
            Dim iRet As Integer = 1
            Dim sTexteCom As String = "Document fermé"
            Erreur(sNomFonction, iRet, sTexteCom)
            Exit Sub
        End If

        ' Lancement Editeur et ouverture du fichier
        G_ApCourrier.G_MergeFieldIncludeText = G_ApCourrier.FindMergeFields(True)
        If Not G_ApCourrier.G_MergeFieldIncludeText Then
            G_ApCourrier.FindMergeFields(False)
        End If
        G_ApCourrier.FindBookMarks()

        tReturnValue(0) = "DDC_ArreteValeursChampsSignets"
        tReturnValue(1) = Join(G_ApCourrier.MergeFields, G_SEPARATEUR3)
        tReturnValue(2) = Join(G_ApCourrier.BookMarks, G_SEPARATEUR3)
        tReturnValue(3) = ""
        tReturnValue(4) = ""

        oFlex.SetReturnValue(sSetReturnValueXML(tReturnValue))

        Exit Sub
ErrorHandler:
        Erreur("DDC_ArreteRelancerFusion", Err.Number, Err.Description)
    End Sub

    ''' <summary>
    ''' Applies the value lists sent back for merge fields (tParam(0)) and bookmarks (tParam(1)). It
    ''' then either rescans and returns new names, or prints the merge.
    ''' </summary>
    Public Sub DDC_ArreteImprimer(ByRef tParam As Object(), ByRef oFlex As AxShockwaveFlashObjects.AxShockwaveFlash)
        On Error GoTo ErrorHandler
        Dim tPFValues() As String
        Dim tBMValues() As String
        Dim tReturnValue(4) As String

        ReDim tPFValues(0)
        tPFValues(0) = ""
        ReDim tBMValues(0)
        tBMValues(0) = ""

        ' Split replaces the one-element arrays prepared above; for example, three values joined
        ' by G_SEPARATEUR3 become a three-element array.
        tPFValues = Split(CStr(tParam(0)), G_SEPARATEUR3)
        tBMValues = Split(CStr(tParam(1)), G_SEPARATEUR3)

        G_ApCourrier.MergeFieldsValues = VB6.CopyArray(tPFValues)
        G_ApCourrier.BookMarksValues = VB6.CopyArray(tBMValues)

        ' VB Or evaluates both sides, so InsertBookMarksValues always runs and fills bookmarks
        ' even when the include-text flag is already set. Either condition means the document
        ' changed, so the reply lists fresh names instead of printing.
        If G_ApCourrier.G_MergeFieldIncludeText Or G_ApCourrier.InsertBookMarksValues() Then
            ' un champ include text a été accepté ou un signet a été substitué
            G_ApCourrier.UnlinkIncludeText()

            ' recalcul des champs et signets
            G_ApCourrier.FindMergeFields(False)
            G_ApCourrier.FindBookMarks()

            tReturnValue(0) = "DDC_ArreteValeursChampsSignets"
            tReturnValue(1) = Join(G_ApCourrier.MergeFields, G_SEPARATEUR3)
            tReturnValue(2) = Join(G_ApCourrier.BookMarks, G_SEPARATEUR3)
            tReturnValue(3) = ""
            tReturnValue(4) = ""

            ' Cleared so that the next call with values does not re-enter this branch for the same
            ' include-text fields and can reach the print or save path.
            G_ApCourrier.G_MergeFieldIncludeText = False

            oFlex.SetReturnValue(sSetReturnValueXML(tReturnValue))
        Else
            ' Prints the merge with MailMergePrint(1, False, True, False). It then reopens the
            ' merge source using G_Arrete_Fusion, or 0 when that is empty.
            G_ApCourrier.MailMergePrint(1, False, True, False)

            ' reouvrir le source pour une éventuelle modif de PC (nouveau document)
            G_ApCourrier.MailMergeOpen(IIf(G_Arrete_Fusion = "", 0, G_Arrete_Fusion), False)

            ' The reply on this path is the unfilled five-slot array.
            oFlex.SetReturnValue(sSetReturnValueXML(tReturnValue))
        End If

        ' Set after either branch, so the next DDC_ArreteEstModifie reports a change once.
        G_estModifie = True

        Exit Sub
ErrorHandler:
        Dim sNomFonction As String = "DDC_ArreteImprimer"
        Erreur(sNomFonction, Err.Number, Err.Description)
    End Sub

    ''' <summary>
    ''' Replies 1 or 0 in slot 1 for whether the document has changes. A pending G_estModifie is
    ''' reported and consumed, so a second call right after falls back to the editor's Saved state.
    ''' </summary>
    Public Sub DDC_ArreteEstModifie(ByRef tParam As Object(), ByRef oFlex As AxShockwaveFlashObjects.AxShockwaveFlash)
        On Error GoTo ErrorHandler
        Dim tReturnValue(3) As String
        Dim test As Boolean
        If G_estModifie Then
            test = G_estModifie
            G_estModifie = False
        Else
            test = G_ApCourrier.Saved = False
        End If
        tReturnValue(0) = "DDC_ArreteEstModifie"
        tReturnValue(1) = IIf(test, 1, 0)
        tReturnValue(2) = ""
        tReturnValue(3) = ""

        oFlex.SetReturnValue(sSetReturnValueXML(tReturnValue))

        Exit Sub
ErrorHandler:
        Dim sNomFonction As String = "DDC_ArreteEstModifie"
        Erreur(sNomFonction, Err.Number, Err.Description)
    End Sub

    ''' <summary>
    ''' Applies values as DDC_ArreteImprimer does. When nothing triggers a rescan, it saves the
    ''' document to a new temporary file, returns that file as Base64 and reopens it for further
    ''' editing. Failures, including an empty path from SaveTemp, reply with the code and message in
    ''' slots 2 and 3 instead of calling Erreur.
    ''' </summary>
    Public Sub DDC_ArreteSauver(ByRef tParam As Object(), ByRef oFlex As AxShockwaveFlashObjects.AxShockwaveFlash)
        On Error GoTo ErrorHandler
        Dim sFichier As String
        Dim tPFValues() As String
        Dim tBMValues() As String
        Dim tReturnValue(4) As String
        Dim tSendValue() As String

        G_ApCourrier.UpdateActiveDocument()

        If G_ApCourrier.G_AccesDocument = False Then
            Dim sNomFonction As String = "Communication"
            Dim iRet As Integer = 1
            Dim sTexteCom As String = "Document fermé"
            Erreur(sNomFonction, iRet, sTexteCom)
            Exit Sub
        End If

        ReDim tPFValues(0)
        tPFValues(0) = ""
        ReDim tBMValues(0)
        tBMValues(0) = ""

        tPFValues = Split(CStr(tParam(0)), G_SEPARATEUR3)
        tBMValues = Split(CStr(tParam(1)), G_SEPARATEUR3)

        G_ApCourrier.MergeFieldsValues = VB6.CopyArray(tPFValues)
        G_ApCourrier.BookMarksValues = VB6.CopyArray(tBMValues)

        If G_ApCourrier.G_MergeFieldIncludeText Or G_ApCourrier.InsertBookMarksValues() Then
            ' un champ include text a été accepté ou un signet a été substitué
            G_ApCourrier.UnlinkIncludeText()

            ' recalcul des champs et signets
            G_ApCourrier.FindMergeFields(False)
            G_ApCourrier.FindBookMarks()

            tReturnValue(0) = "DDC_ArreteValeursChampsSignets"
            tReturnValue(1) = Join(G_ApCourrier.MergeFields, G_SEPARATEUR3)
            tReturnValue(2) = Join(G_ApCourrier.BookMarks, G_SEPARATEUR3)
            tReturnValue(3) = ""
            tReturnValue(4) = ""

            G_ApCourrier.G_MergeFieldIncludeText = False

            oFlex.SetReturnValue(sSetReturnValueXML(tReturnValue))
        Else
            ' sauvegarde
            ' reouvrir le source pour une éventuelle modif de PC (nouveau document)
            G_ApCourrier.MailMergeOpen(IIf(G_Arrete_Fusion = "", 0, G_Arrete_Fusion), False)


            ' The previous temporary file is kept so that it can be deleted once the new one
            ' exists. If SaveTemp returns the same path, that file is kept.
            Dim sFichierPrecedent As String = G_sFileArrete
            G_sFileArrete = G_ApCourrier.SaveTemp()


            ' An empty path from SaveTemp leads to the same error reply used for raised errors.
            If G_sFileArrete <> "" Then

                ' reouvrir le source pour une éventuelle modif de PC (nouveau document)
                G_ApCourrier.CloseDocument(False)
                If sFichierPrecedent <> "" AndAlso sFichierPrecedent <> G_sFileArrete AndAlso Dir(sFichierPrecedent) <> "" Then
                    Kill(sFichierPrecedent)
                End If
                sFichier = sCommunFichierVersB64(G_sFileArrete)

                ReDim tSendValue(3)
                tSendValue(0) = "DDC_ArreteSauver"
                tSendValue(1) = sFichier
                tSendValue(2) = ""
                tSendValue(3) = ""


                G_ApCourrier.OpenDocument(G_sFileArrete)

                ' on active en mode "Source" pour avoir la mise en gras des champs de fusion
                G_ApCourrier.MailMergeOpen(False, False)
                oFlex.SetReturnValue(sSetReturnValueXML(tSendValue))
            Else
                GoTo ErrorHandler
            End If
        End If
        ' Reached after either branch, so a rescan reply also clears the pending modified flag.
        G_estModifie = False
        Exit Sub
ErrorHandler:
        tReturnValue(0) = "DDC_ArreteSauver"
        tReturnValue(1) = ""
        tReturnValue(2) = Err.Number
        tReturnValue(3) = Err.Description
        oFlex.SetReturnValue(sSetReturnValueXML(tReturnValue))
    End Sub

    ''' <summary>
    ''' Loads a document sent as Base64 in tParam(0) by decoding it to a temporary file whose path
    ''' becomes G_sFileArrete, so that DDC_ArreteSortir later deletes it. It then opens the file and
    ''' replies with field and bookmark names. Nothing is sent when the parameter is empty or
    ''' decoding yields no path.
    ''' </summary>
    Public Sub DDC_ArreteCharger(ByRef tParam As Object(), ByRef oFlex As AxShockwaveFlashObjects.AxShockwaveFlash)
        On Error GoTo ErrorHandler
        Dim sFichier As String
        Dim tReturnValue(4) As String

        ' Réinitialisation du lien avec Word...
        G_ApCourrier.G_AccesDocument = True

        If tParam(0) <> "" Then
            sFichier = tParam(0)

            G_sFileArrete = sCommunB64VersFichier(sFichier)

            If G_sFileArrete <> "" Then
                ' Lancement Editeur et ouverture du fichier
                G_ApCourrier.OpenEditor()
                G_ApCourrier.OpenDocument(G_sFileArrete)

                G_ApCourrier.MinimizeEditor()
                G_ApCourrier.G_MergeFieldIncludeText = G_ApCourrier.FindMergeFields(True)
                If Not G_ApCourrier.G_MergeFieldIncludeText Then
                    G_ApCourrier.FindMergeFields(False)
                End If
                G_ApCourrier.FindBookMarks()

                tReturnValue(0) = "DDC_ArreteValeursChampsSignets"
                tReturnValue(1) = Join(G_ApCourrier.MergeFields, G_SEPARATEUR3)
                tReturnValue(2) = Join(G_ApCourrier.BookMarks, G_SEPARATEUR3)
                tReturnValue(3) = ""
                tReturnValue(4) = ""

                oFlex.SetReturnValue(sSetReturnValueXML(tReturnValue))
            End If
        End If

        Exit Sub
ErrorHandler:
        Dim sNomFonction As String = "DDC_ArreteCharger"
        Erreur(sNomFonction, Err.Number, Err.Description)
    End Sub

    ''' <summary>
    ''' Builds a temporary PDF through CreateTempPdf and returns the array it gives unchanged. Its
    ''' parameters are passed ByVal, and tParam is not read.
    ''' </summary>
    Public Sub DDC_ExportPdfAttFic(ByVal tParam As Object(), ByVal oFlex As AxShockwaveFlashObjects.AxShockwaveFlash)
        On Error GoTo ErrorHandler
        Dim tPdf() As String = G_ApCourrier.CreateTempPdf()
        oFlex.SetReturnValue(sSetReturnValueXML(tPdf))
        Exit Sub
ErrorHandler:
        Dim sNomFonction As String = "DDC_ExportPdfAttFic"
        Erreur(sNomFonction, Err.Number, Err.Description)
    End Sub

    ''' <summary>
    ''' Starts a document from the RTF text in tParam(0), with an optional document name in
    ''' tParam(1). When LancementCatPossible and LancementEquPossible are both 0, it substitutes
    ''' merge fields and bookmarks using cv3, equ_v3 and clserr. It then replies with the remaining
    ''' field and bookmark names.
    ''' </summary>
    Public Sub DDC_ArreteChargerRTF(ByRef tParam As Object(), ByRef oFlex As AxShockwaveFlashObjects.AxShockwaveFlash)
        On Error GoTo ErrorHandler
        Dim sTexteRTF As String
        Dim sNomDoc As String
        Dim tReturnValue(4) As String

        If tParam(0) <> "" Then
            sTexteRTF = tParam(0)
            If UBound(tParam) > 0 Then
                sNomDoc = tParam(1)
            Else
                sNomDoc = ""
            End If

            ' Lancement Editeur et ouverture du document

            G_ApCourrier.OpenEditor()
            G_ApCourrier.OpenDocument("")

            G_ApCourrier.InsertTextRTF(sTexteRTF, Nothing, False)
            G_ApCourrier.MinimizeEditor()

            ' The VB And here evaluates both comparisons, and the document name is upper-cased
            ' before being passed to the substitution.
            If LancementCatPossible = 0 And LancementEquPossible = 0 Then
                G_ApCourrier.SubstituteMergeFieldsDocument(UCase(sNomDoc), cv3, equ_v3, clserr)
                G_ApCourrier.SubstituteBookMarks(equ_v3, clserr)
            End If

            G_ApCourrier.G_MergeFieldIncludeText = G_ApCourrier.FindMergeFields(True)
            If Not G_ApCourrier.G_MergeFieldIncludeText Then
                G_ApCourrier.FindMergeFields(False)
            End If
            G_ApCourrier.FindBookMarks()

            tReturnValue(0) = "DDC_ArreteValeursChampsSignets"
            tReturnValue(1) = Join(G_ApCourrier.MergeFields, G_SEPARATEUR3)
            tReturnValue(2) = Join(G_ApCourrier.BookMarks, G_SEPARATEUR3)
            tReturnValue(3) = ""
            tReturnValue(4) = ""

            oFlex.SetReturnValue(sSetReturnValueXML(tReturnValue))
        End If

        Exit Sub
ErrorHandler:
        sNomDoc = "DDC_ArreteChargerRTF"
        Erreur(sNomDoc, Err.Number, Err.Description)
    End Sub

    ''' <summary>
    ''' Closes the active document when UpdateActiveDocument reports one, then always replies.
    ''' G_sFileArrete and its file are left in place.
    ''' </summary>
    Public Sub DDC_ArreteSupprimer(ByRef tParam As Object(), ByRef oFlex As AxShockwaveFlashObjects.AxShockwaveFlash)
        On Error GoTo ErrorHandler

        Dim tReturnValue(2) As String

        If G_ApCourrier.UpdateActiveDocument() Then
            G_ApCourrier.CloseDocument(False)
        End If

        tReturnValue(0) = "DDC_ArreteSupprimer"
        tReturnValue(1) = ""
        tReturnValue(2) = ""

        oFlex.SetReturnValue(sSetReturnValueXML(tReturnValue))

        Exit Sub
ErrorHandler:
        ' The three-slot array grows to four while keeping its contents, so the code and message
        ' land in slots 2 and 3, as in the error reply of DDC_ArreteSauver.
        ReDim Preserve tReturnValue(3)
        tReturnValue(0) = "DDC_ArreteSupprimer"
        tReturnValue(2) = Err.Number
        tReturnValue(3) = Err.Description
        oFlex.SetReturnValue(sSetReturnValueXML(tReturnValue))
    End Sub

    ''' <summary>
    ''' Applies values as DDC_ArreteImprimer does. Without a rescan, it reopens the merge source and
    ''' echoes the parameters back, then brings the main window to the front.
    ''' </summary>
    Public Sub DDC_ArreteOuvrir(ByRef tParam As Object(), ByRef oFlex As AxShockwaveFlashObjects.AxShockwaveFlash)
        On Error GoTo ErrorHandler
        Dim i As Integer
        Dim tPFValues() As String
        Dim tBMValues() As String
        Dim tReturnValue(4) As String

        ReDim tPFValues(0)
        tPFValues(0) = ""
        ReDim tBMValues(0)
        tBMValues(0) = ""

        tPFValues = Split(CStr(tParam(0)), G_SEPARATEUR3)
        tBMValues = Split(CStr(tParam(1)), G_SEPARATEUR3)

        G_ApCourrier.MergeFieldsValues = VB6.CopyArray(tPFValues)
        G_ApCourrier.BookMarksValues = VB6.CopyArray(tBMValues)

        If G_ApCourrier.G_MergeFieldIncludeText Or G_ApCourrier.InsertBookMarksValues() Then
            ' un champ include text a été accepté OU un signet a été substitué
            G_ApCourrier.UnlinkIncludeText()

            ' recalcul des champs et signets
            G_ApCourrier.FindMergeFields(False)
            G_ApCourrier.FindBookMarks()

            tReturnValue(0) = "DDC_ArreteValeursChampsSignets"
            tReturnValue(1) = Join(G_ApCourrier.MergeFields, G_SEPARATEUR3)
            tReturnValue(2) = Join(G_ApCourrier.BookMarks, G_SEPARATEUR3)
            tReturnValue(3) = ""
            tReturnValue(4) = ""


            G_ApCourrier.G_MergeFieldIncludeText = False

            oFlex.SetReturnValue(sSetReturnValueXML(tReturnValue))
        Else
            ' reouvrir le source pour une éventuelle modif de PC (nouveau document)
            G_ApCourrier.MailMergeOpen(IIf(G_Arrete_Fusion = "", 0, G_Arrete_Fusion), False)

            ' With three parameters, UBound is 2 and the array has slots 0 to 4. The loop copies
            ' tParam(0) and tParam(1) into slots 1 and 2 and ends with i at 3, so slots 3 and 4
            ' become empty and tParam(2) is not copied.
            Dim tSendValue(UBound(tParam) + 2) As String

            tSendValue(0) = "DDC_ArreteOuvrir"

            For i = 1 To UBound(tParam)
                ' Database nulls from the caller become empty strings so that the reply holds only
                ' text.
                If IsDBNull(tParam(i - 1)) Then
                    tSendValue(i) = ""
                Else
                    tSendValue(i) = tParam(i - 1)
                End If
            Next i
            ' After the loop, i is one past UBound(tParam), so these two writes fill the last two
            ' slots.
            tSendValue(i) = ""
            tSendValue(i + 1) = ""

            oFlex.SetReturnValue(sSetReturnValueXML(tSendValue))
        End If

        DebugDDC("DDC_ArreteOuvrir (taille document)", CStr(G_ApCourrier.OpenedDocumentLength()), "")


        'force la fenetre d'Arrete devant le DDCMDI!!
        myDDC_MDI.FindForm().TopMost = True
        myDDC_MDI.FindForm().Focus()
        myDDC_MDI.FindForm().BringToFront()
        myDDC_MDI.FindForm().TopMost = False
        Exit Sub

        Resume Next
ErrorHandler:
        Dim sNomFonction As String = "DDC_ArreteOuvrir"
        Erreur(sNomFonction, Err.Number, Err.Description)

    End Sub

    Public Sub DDC_ArreteValeursChampsSignets(ByRef oFlex As AxShockwaveFlashObjects.AxShockwaveFlash)
        On Error GoTo ErrorHandler

        Exit Sub
ErrorHandler:
        Dim sNomFonction As String = "DDC_ArreteValeursChampsSignets"
        Erreur(sNomFonction, Err.Number, Err.Description)
    End Sub

End Module
