''' <summary>
''' Serves Flex requests for HTML templates and merged HTML documents. The listing routines ask
''' sCommunListeModele for .html and .htm templates. The editing routines read a template file named
''' in tParam, then run an Oracle package procedure whose fic_res output holds merged HTML. That
''' HTML is written to a randomly named file in TEMP and opened. Every generated name is kept so
''' DDC_RapportHtmlNettoyer can delete the files later, and results go back as function name,
''' payload, error number and description.
''' </summary>
Module Mdl_HtmlExterne

    ''' <summary>
    ''' Holds the bare file names, relative to the TEMP folder, of files written by
    ''' EcrireContenuFichierHTMLTemporaire and not yet removed by the cleanup.
    ''' </summary>
    Private colFichiersTemporaires As New Collection

    Public Sub DDC_RapportHtmlLister(ByRef tParam As Object, ByRef oFlex As AxShockwaveFlashObjects.AxShockwaveFlash)

        On Error GoTo ControleErreur

        Dim tResult(3) As String
        Dim tExtension As String() = Split(".html;.htm", ";")
        Dim tListeModele As String()
        ' Lists RapportHTML templates with no application filter, and the first returned string is
        ' sent as the payload.
        tListeModele = Mdl_Commun.sCommunListeModele("RapportHTML", "", "", "", tExtension, "AA", False)

        tResult(0) = "DDC_RapportHtmlLister"
        tResult(1) = tListeModele(0)
        tResult(2) = ""
        tResult(3) = ""
        oFlex.SetReturnValue(sSetReturnValueXML(tResult))

        Exit Sub
' On failure the payload is empty and slots 2 and 3 carry the error number and description, so
' Flex gets an answer either way.
ControleErreur:
        tResult(0) = "DDC_RapportHtmlLister"
        tResult(1) = ""
        tResult(2) = CStr(Err.Number)
        tResult(3) = Err.Description
        oFlex.SetReturnValue(sSetReturnValueXML(tResult))
    End Sub


    Public Sub DDC_FicheHtmlLister(ByRef tParam As Object, ByRef oFlex As AxShockwaveFlashObjects.AxShockwaveFlash)

        On Error GoTo ControleErreur

        Dim tResult(3) As String
        Dim sTypeDocument As String = CStr(tParam(0))
        Dim sTypeApplication As String = CStr(tParam(1))
        ' tParam must hold at least four elements, and slots 1 to 3 filter the FicheHTML listing.
        Dim sCodeApplication As String = CStr(tParam(2))
        Dim sFiltreListe As String = CStr(tParam(3))

        Dim tExtension As String() = Split(".html;.htm", ";")
        Dim tListeModele As String()
        tListeModele = Mdl_Commun.sCommunListeModele("FicheHTML", sTypeApplication, sCodeApplication, sFiltreListe, tExtension, "AA", False)

        tResult(0) = "DDC_FicheHtmlLister"
        tResult(1) = tListeModele(0)
        tResult(2) = ""
        tResult(3) = ""
        oFlex.SetReturnValue(sSetReturnValueXML(tResult))

        Exit Sub
ControleErreur:
        tResult(0) = "DDC_FicheHtmlLister"
        tResult(1) = ""
        tResult(2) = CStr(Err.Number)
        tResult(3) = Err.Description
        oFlex.SetReturnValue(sSetReturnValueXML(tResult))
    End Sub


    Public Sub DDC_RapportHtmlEditer(ByRef tParam As Object, ByRef oFlex As AxShockwaveFlashObjects.AxShockwaveFlash)

        Dim hFicPlan As Int32

        On Error GoTo ControleErreur

        Dim tResult(3) As String

        ' Nothing is done, and no result is sent, when tParam is empty or its first slot is an
        ' empty path.
        If (UBound(tParam) > -1) Then
            If (tParam(0) <> "") Then

                Dim sPlan As String = CStr(tParam(0))
                hFicPlan = FreeFile()
                FileOpen(hFicPlan, sPlan, OpenMode.Input)

                Dim sTexte As String = ""
                Dim sRead As String = ""

                Do While Not EOF(hFicPlan)

                    sRead = LineInput(hFicPlan)

                    sTexte = sTexte & sRead

                Loop
                FileClose(hFicPlan)

                Dim sNomDoc As String = CStr(tParam(1))
                Dim sTypeApplication As String = CStr(tParam(2))
                Dim sCodeApplication As String = CStr(tParam(3))

                G_ApOraSession.bInitParameters("PK_RAPPORT.CreerRapportHTML")

                ' If the procedure reports failure, the routine returns without sending any result
                ' to Flex.
                If (G_ApOraSession.bExecuteSQL("PK_RAPPORT.CreerRapportHTML") = False) Then
                    Return
                End If

                Dim fic_res As String = CStr(G_ApOraSession.vParameterValue("fic_res"))

                Dim sFichierEdite As String = EcrireContenuFichierHTMLTemporaire(sfichierHtmlFusion:=fic_res)

                tResult(0) = "DDC_RapportHtmlEditer"
                ' The helper returns only the bare name, so the TEMP folder is prepended to form
                ' the path that is sent to Flex and opened.
                tResult(1) = Environ("TEMP") & "\" & sFichierEdite
                tResult(2) = ""
                tResult(3) = ""
                oFlex.SetReturnValue(sSetReturnValueXML(tResult))

                openURL(tResult(1), 1)
            End If
        End If

        Exit Sub
ControleErreur:
        tResult(0) = "DDC_RapportHtmlEditer"
        tResult(1) = ""
        tResult(2) = CStr(Err.Number)
        tResult(3) = Err.Description
        oFlex.SetReturnValue(sSetReturnValueXML(tResult))
        ' The file may be already closed or never opened, so any error from closing it is ignored.
        On Error Resume Next
        FileClose(hFicPlan)
    End Sub


    Public Sub DDC_FicheHtmlOuvrir(ByRef tParam As Object, ByRef oFlex As AxShockwaveFlashObjects.AxShockwaveFlash)
        ' Both Ouvrir entry points share one routine and differ only in the name reported back in
        ' slot 0.
        Dim sTypeFusion As String = "DDC_FicheHtmlOuvrir"
        DDC_CommunHtmlOuvrir(sTypeFusion, tParam, oFlex)
    End Sub


    Public Sub DDC_CourrierHtmlOuvrir(ByRef tParam As Object, ByRef oFlex As AxShockwaveFlashObjects.AxShockwaveFlash)
        Dim sTypeFusion As String = "DDC_Courrier_Edite"
        DDC_CommunHtmlOuvrir(sTypeFusion, tParam, oFlex)
    End Sub


    Public Sub DDC_CommunHtmlOuvrir(ByRef typeFusionHTML As String, ByRef tParam As Object, ByRef oFlex As AxShockwaveFlashObjects.AxShockwaveFlash, Optional ByRef modeOuverture As Short = 1)

        Dim hFicPlan As Int32

        On Error GoTo ControleErreur

        Dim tResult(3) As String
        Dim sCodeMajApp As String

        If (UBound(tParam) > -1) Then
            If (tParam(0) <> "") Then

                Dim sPlanFiche As String = CStr(tParam(0))

                hFicPlan = FreeFile()
                FileOpen(hFicPlan, sPlanFiche, OpenMode.Input)

                Dim sTexte As String = ""
                Dim sRead As String = ""

                Do While Not EOF(hFicPlan)

                    sRead = LineInput(hFicPlan)

                    ' Lines are kept with CRLF separators because this text is returned as is when
                    ' there is no Oracle session.
                    sTexte = sTexte & sRead & vbCrLf

                Loop

                sCodeMajApp = CStr(tParam(1))

                ' Without an Oracle session no merge can run, so the raw template text goes back
                ' in slot 2 of a five-slot result.
                If (G_ApOraSession Is Nothing) Then
                    ReDim Preserve tResult(4)
                    tResult(0) = typeFusionHTML
                    tResult(1) = ""
                    tResult(2) = sTexte
                    tResult(3) = ""
                    tResult(4) = ""
                    oFlex.SetReturnValue(sSetReturnValueXML(tResult))
                Else

                    G_ApOraSession.bInitParameters("PK_RAP_HTML.FUSIONNERHTML")

                    If G_ApOraSession.bExecuteSQL("PK_RAP_HTML.FUSIONNERHTML") Then

                        Dim fic_res As String = CStr(G_ApOraSession.vParameterValue("fic_res"))
                        Dim sFichierEdite As String = EcrireContenuFichierHTMLTemporaire(sfichierHtmlFusion:=fic_res)
                        tResult(0) = typeFusionHTML
                        tResult(1) = Environ("TEMP") & "\" & sFichierEdite
                        tResult(2) = ""
                        tResult(3) = ""
                        oFlex.SetReturnValue(sSetReturnValueXML(tResult))

                        ' modeOuverture defaults to 1, the same value DDC_RapportHtmlEditer passes
                        ' to openURL.
                        openURL(tResult(1), modeOuverture)

                    End If
                End If
            End If
        End If

        ' This is the normal exit; closing ignores errors because the handle was never opened when
        ' tParam was empty.
        On Error Resume Next
        FileClose(hFicPlan)
        Exit Sub
        Resume Next
ControleErreur:
        tResult(0) = typeFusionHTML
        tResult(1) = ""
        tResult(2) = CStr(Err.Number)
        tResult(3) = Err.Description
        oFlex.SetReturnValue(sSetReturnValueXML(tResult))
        On Error Resume Next
        FileClose(hFicPlan)
    End Sub


    Public Function EcrireContenuFichierHTMLTemporaire(ByRef sFichierHtmlFusion As String) As String

        Randomize(DateAndTime.Timer)

        ' Rnd lies in [0,1), so the name is an integer from 1 to 1000001. For example, Rnd 0.25
        ' gives "250001.html".
        Dim sNomFichier As String = CStr(CInt(Rnd() * 1000000 + 1)) & ".html"

        Dim hFic As Object = FreeFile()
        FileOpen(hFic, Environ("TEMP") & "\" & sNomFichier, OpenMode.Output)

        PrintLine(hFic, sFichierHtmlFusion)

        FileClose(hFic)
        ' Recording the name lets DDC_RapportHtmlNettoyer delete the file later.
        colFichiersTemporaires.Add(sNomFichier)
        Return sNomFichier
    End Function

    Public Sub DDC_RapportHtmlNettoyer(ByRef tParam As Object, ByRef oFlex As AxShockwaveFlashObjects.AxShockwaveFlash)
        On Error GoTo sortie
        Dim i As Integer
        Dim sNomFichier As String
        ' Walking from the last index down keeps the remaining indices valid as items are removed.
        ' Each name is removed before Kill runs, and the first failing delete jumps to sortie,
        ' leaving the lower-indexed names in the collection.
        For i = colFichiersTemporaires.Count To 1 Step -1
            sNomFichier = CStr(colFichiersTemporaires.Item(i))
            colFichiersTemporaires.Remove(i)
            Kill(Environ("TEMP") & "\" & sNomFichier)
        Next
sortie:
    End Sub

End Module
