''' <summary>
''' Takes commands that arrive over DDE carrying cadastral parcel references, coordinates or folder
''' names, and passes them to a mapping client. When G_DdeMode is "4", it fills a URL template and
''' opens it instead. Most handlers act only when tParam has exactly one element. They split each
''' EDIGEO reference with the two conversion functions at the end and build the parcel identifier
''' with Sig_ConstituerIdParcelleSIG, adding the INSEE code only when SIG_LGINSEE is positive. Then
''' they connect, execute, terminate and, on a result of 1, activate the client. Multi-parcel sends
''' follow an init, one add per parcel, finish sequence.
''' </summary>
Module DDEModule
    Public DdeNbParcelle As Integer
    Public DdeMaxParcelle As Integer
    Public DdeParcelle() As String
    Public DdeRapport As String
    Public DdeImprimante As String

    Public ListeResult() As String

    ' Rôle : Sélectionner des parcelles avec un dossier
    Public Sub DdeSelectParcelleDossier()


    End Sub

    ' Rôle : Initialiser DDE
    Public Sub Ddeinitialiser()


    End Sub
    ' Rôle : Execution des commandes DDE venant de 4D
    Public Sub DdeLinkExecute(ByRef cmdstr As String, ByRef cancel As Short)

        Dim strCommand As String    'Commande contenue dans cmdstr
   
    End Sub

    ' Rôle : analyse les commandes DDE venant d'une autre application
    Public Sub sub_DDEAnalyseReception(ByRef strCommand As String, ByRef intCancel As Short)
   
    End Sub

    Sub DDE_AppelVisDgi()

    End Sub
    Sub DDE_AppelSig(ByRef Index As Integer)

    End Sub
    Public Function DDE_ExecRequete(ByRef REQUETE As String) As Integer

    End Function
    Public Function VISU_ExecRequete(ByRef REQUETE As String) As Integer


    End Function

    Sub DDE_CadrerParcelle(ByRef tParam() As Object)
        ' UBound of 0 means exactly one element. An empty array (UBound -1) or extra parameters
        ' make the whole routine do nothing.
        If UBound(tParam) = 0 Then
            Dim StrIdParcelleSIG As String
            Dim CodeInsee As String
            Dim RefCad As String
            Dim Res As Integer

            CodeInsee = sRefCadEDI2CodeInsee(tParam(0))
            RefCad = sRefCadEDI2RefCadSimple(tParam(0))

            ' Mode "4" skips the SIG connection entirely and only builds and opens a URL from the
            ' SigCommande template.
            If G_DdeMode <> "4" Then
                If SIG_Connection = 1 Then
                    ' A positive SIG_LGINSEE makes the identifier carry the INSEE code. Otherwise
                    ' only the simple refcad is used.
                    If SIG_LGINSEE > 0 Then
                        StrIdParcelleSIG = Sig_ConstituerIdParcelleSIG(CodeInsee, RefCad)
                    Else
                        StrIdParcelleSIG = Sig_ConstituerIdParcelleSIG("", RefCad)
                    End If

                    ' SIG_Terminate runs whatever the result, so the link is closed before the
                    ' client window is activated on success (Res = 1).
                    Res = SIG_Execute(SIG_CommandeArgument2(SigCommande, StrIdParcelleSIG))
                    Call SIG_Terminate()
                    If Res = 1 Then
                        SIG_Active()
                    End If

                End If
            Else
                ' The #REFCAD# placeholder in SigCommande is replaced by the simple refcad only,
                ' without the INSEE code.
                RefCad = Replace(SigCommande, "#REFCAD#", RefCad)
                Call openURL(RefCad, 1)

            End If
            
        End If
    End Sub
  
    Sub DDE_CadrerMulParcelleVisDgi(ByRef tParam() As Object)
        If UBound(tParam) = 0 Then
            Dim Res As Integer
            Dim IdParcelle As String
            Dim Vec() As String
            Dim nbparcelle As Integer
            Dim i As Integer
            Dim LgInsee As Integer

            ' tParam(0) is a semicolon-separated list of EDIGEO references. An empty string still
            ' gives one empty element, whose identifier is then skipped below.
            Vec = Split(tParam(0), ";")

            If DDE_Connection(DDE_CONNECT_VISDGI) = 1 Then
                Dim CodeInsee As String
                Dim RefCad As String
                ' The init command must succeed before any parcel is added. If it fails, nothing
                ' else is sent, but the link is still terminated.
                Res = DDE_Execute("DDE_CadrerMulParcelleInit")
                If Res = 1 Then
                    For i = 0 To UBound(Vec)
                        CodeInsee = sRefCadEDI2CodeInsee(Vec(i))
                        RefCad = sRefCadEDI2RefCadSimple(Vec(i))
                        If SIG_LGINSEE > 0 Then
                            IdParcelle = Sig_ConstituerIdParcelleSIG(CodeInsee, RefCad)
                        Else
                            IdParcelle = Sig_ConstituerIdParcelleSIG("", RefCad)
                        End If
                        ' Empty identifiers are skipped. Res is overwritten by each add, so the
                        ' finish command depends only on the last add sent, or on the init result
                        ' if none was sent.
                        If (IdParcelle) <> "" Then
                            Res = DDE_Execute(SIG_CommandeArgument2("DDE_CadrerMulParcelleAjout(?)", IdParcelle))
                        End If
                    Next
                    If Res = 1 Then
                        Call DDE_Execute("DDE_CadrerMulParcelleFin")
                    End If

                End If

                ' DDE_Terminate runs whenever the connection succeeded, even if init failed.
                ' Activation then needs Res to still be 1.
                Call DDE_Terminate()

                If Res = 1 Then
                    SIG_Active()
                End If
            End If

        End If
    End Sub
    Sub DDE_CadrerMulParcelle(ByRef tParam() As Object)
        Dim Res As Integer
        Dim IdParcelle As String
        Dim Vec() As String
        Dim nbparcelle As Integer
        Dim i As Integer
        Dim LgInsee As Integer
        Dim Toid As String
        Toid = ""
        If UBound(tParam) = 0 Then
            Dim CodeInsee As String
            Dim RefCad As String

            Vec = Split(tParam(0), ";")

            If G_DdeMode <> "4" Then
                If SIG_Connection = 1 Then
                    ' SigDDEInit opens the multi-parcel sequence. The loop runs only if it
                    ' returned 1.
                    Res = SIG_Execute(SigDDEInit)
                    If Res = 1 Then
                        For i = 0 To UBound(Vec)
                            CodeInsee = sRefCadEDI2CodeInsee(Vec(i))
                            RefCad = sRefCadEDI2RefCadSimple(Vec(i))
                            If SIG_LGINSEE > 0 Then
                                IdParcelle = Sig_ConstituerIdParcelleSIG(CodeInsee, RefCad)
                            Else
                                IdParcelle = Sig_ConstituerIdParcelleSIG("", RefCad)
                            End If
                            ' Client type 4 takes all identifiers in one command. For example, ids
                            ' P1 and P2 give " P1 P2", trimmed to "P1 P2" and sent through
                            ' SigCommande, with no finish command. Other clients get one SigCAjout
                            ' per identifier.
                            If Sig_Courant <> 4 Then
                                If (IdParcelle) <> "" Then
                                    Res = SIG_Execute(SIG_CommandeArgument2(SigCAjout, IdParcelle))
                                End If
                            Else
                                Toid = Toid & " " & IdParcelle
                            End If
                        Next
                        If Sig_Courant = 4 Then
                            Toid = Trim(Toid)
                            Res = SIG_Execute(SIG_CommandeArgument2(SigCommande, Toid))
                        Else
                            ' Only the last add's result decides whether SigDDEFin is sent.
                            If Res = 1 Then
                                Call SIG_Execute(SigDDEFin)
                            End If
                        End If
                    End If

                    ' SIG_Terminate runs even when SigDDEInit failed, because it sits outside the
                    ' init check.
                    Call SIG_Terminate()
                    If Res = 1 Then SIG_Active()

                End If
            Else

                For i = 0 To UBound(Vec)
                    CodeInsee = sRefCadEDI2CodeInsee(Vec(i))
                    RefCad = sRefCadEDI2RefCadSimple(Vec(i))
                    If SIG_LGINSEE > 0 Then
                        IdParcelle = Sig_ConstituerIdParcelleSIG(CodeInsee, RefCad)
                    Else
                        IdParcelle = Sig_ConstituerIdParcelleSIG("", RefCad)
                    End If
                    ' Each identifier is followed by a semicolon, so P1 and P2 give "P1;P2;"
                    ' before it replaces #REFCAD#.
                    Toid = Toid & IdParcelle & ";"
                Next
                Toid = Replace(SigCommande, "#REFCAD#", Toid)
                Call openURL(Toid, 1)
            End If
        End If
    End Sub
    Sub DDE_CadrerCoordonneesXY(ByRef tParam() As Object)
        If UBound(tParam) = 0 Then
            Dim Res As Integer
            Dim StrIdParcelleSIG As String
            Dim ParamXY() As String
            Dim StrCmd As String

            ' tParam(0) is expected as "x,y". Without a comma, ParamXY(1) is out of range and the
            ' error is not handled here.
            ParamXY = Split(tParam(0), ",")

            If G_DdeMode <> "4" Then
                If SIG_Connection = 1 Then
                    ' Client type 4 takes the coordinates separated by a space. Other clients take
                    ' them separated by a comma.
                    If Sig_Courant <> 4 Then
                        StrCmd = SIG_CommandeArgument2(SigCadrerCoord, ParamXY(0) & "," & ParamXY(1))
                    Else
                        StrCmd = SIG_CommandeArgument2(SigCadrerCoord, ParamXY(0) & " " & ParamXY(1))
                    End If

                    Res = SIG_Execute(StrCmd)
                    Call SIG_Terminate()
                    If Res = 1 Then
                        SIG_Active()
                    End If
                End If
            Else
                ' In URL mode, the literal text "XY" in SigCadrerCoord is replaced by "x,y".
                StrCmd = Replace(SigCadrerCoord, "XY", ParamXY(0) & "," & ParamXY(1))
                Call openURL(StrCmd, 1)
            End If
        End If
    End Sub
    Sub DDE_CadrerDossierNom(ByRef tParam() As Object)
        If UBound(tParam) = 0 Then
            Dim StrCmd As String
            Dim Res As Integer

            If G_DdeMode <> "4" Then
                If SIG_Connection = 1 Then
                    ' The folder name is passed unchanged as the single argument of SigCadrerDoss.
                    Res = SIG_Execute(SIG_CommandeArgument2(SigCadrerDoss, CStr(tParam(0))))
                    Call SIG_Terminate()
                    If Res = 1 Then
                        SIG_Active()
                    End If
                End If
            Else
                ' In URL mode, the folder name fills the #DOSSIER# placeholder.
                StrCmd = Replace(SigCadrerDoss, "#DOSSIER#", CStr(tParam(0)))
                Call openURL(StrCmd, 1)
            End If
        End If
    End Sub

    Sub EnleveSeparateur(ByRef item As String)
        Dim pos As Integer

        ' Each match removes one character at pos, so with a one-character separator such as "|",
        ' "A|B|C" becomes "ABC". The loop rescans from the start after each removal until no
        ' separator remains.
        pos = InStr(item, SIG_SEPARATEUR)
        Do While pos > 0
            item = Left(item, pos - 1) & Mid(item, pos + 1)
            pos = InStr(item, SIG_SEPARATEUR)
        Loop
    End Sub

    ' Procédure pour envoi de REFCAD à VISU DGI
    Sub DDE_EnvoieRefCadVisDGI(ByRef NumeroINSEE As String, ByRef refcad As String)
        ' Res starts at 0, so if the connection fails, the finish command below is skipped.
        Dim Res As Integer

        If DDE_Connection(DDE_CONNECT_VISDGI) = 1 Then
            Res = DDE_Execute("DDE_CadrerMulParcelleInit")
            If Res = 1 Then
                If SIG_LGINSEE > 0 Then
                    ' refcad is ByRef, so the caller's variable receives the built identifier.
                    refcad = Sig_ConstituerIdParcelleSIG(NumeroINSEE, refcad)
                Else
                    refcad = Sig_ConstituerIdParcelleSIG("", refcad)
                End If
                If (refcad) <> "" Then
                    Res = DDE_Execute(SIG_CommandeArgument2("DDE_CadrerMulParcelleAjout(?)", refcad))
                End If
            End If
        End If
        ' The finish command is sent after the connection block, guarded only by Res. No
        ' DDE_Terminate is called in this routine.
        If Res = 1 Then Res = DDE_Execute("DDE_CadrerMulParcelleFin")
    End Sub

    ' Procédure pour envoi d'un individu à VISU DGI
    Sub DDE_EnvoieIndividuVisDGI(ByRef NumeroINSEE As String, ByRef nom As String)
        ' The INSEE code is prepended with no separator, and this changes the caller's variable
        ' because nom is ByRef. An empty name with a code present still becomes non-empty and is
        ' sent.
        If SIG_LGINSEE > 0 Then nom = NumeroINSEE & nom
        If nom <> "" Then
            Dim Res As Integer
            ' No connection or init command is issued here. The add command is sent directly.
            Res = DDE_Execute(SIG_CommandeArgument2("DDE_CadrerMulIndivAjout(?)", nom))
        End If
    End Sub

    ' Procédure pour envoi d'une voie à VISU DGI
    Sub DDE_EnvoieVoieVisDGI(ByRef NumeroINSEE As String, ByRef LibelleVoie As String)

        Dim Res As Integer
        ' As for individuals, the INSEE code is glued to the street label in the caller's
        ' variable.
        If SIG_LGINSEE > 0 Then LibelleVoie = NumeroINSEE & LibelleVoie
        If LibelleVoie <> "" Then
            Res = DDE_Execute(SIG_CommandeArgument2("DDE_CadrerMulVoieAjout(?)", LibelleVoie))
        End If
    End Sub

    Sub DDE_SelDossierProrietaire(ByRef strCodeCommune As String, ByRef NomProprio As String)

    End Sub

    Sub DDE_SelDossierParcelle(ByRef sRefCad As String)
        ' Any error is passed to Erreur with this routine's name instead of propagating to the
        ' caller.
        On Error GoTo L0
        Dim sTabId_dossier() As String
        Dim strJsonRet As String

        Dim sTabParamFlex(0) As String
        Dim sIdParcelleSIG As String

        ' This uses the DDC identifier form, built from the reference as a whole, not from the
        ' split INSEE code and refcad.
        sIdParcelleSIG = Sig_ConstituerIdParcelleDDC(sRefCad)

        sTabParamFlex(0) = sIdParcelleSIG
        ' The identifier goes as the single element of the parameter array. The returned string is
        ' forwarded as is to the Flex side.
        strJsonRet = sInvokeFlashXML("DDC_ListeDossierParParcelleAjouter", sTabParamFlex)

        Call DDC_EnvoyerChaineVersFlex(strJsonRet)

        Exit Sub
L0:
        Call Erreur("DDE_SelDossierParcelle", Err.Number, Err.Description)
    End Sub

    Sub DDE_CB_SelectionDossier(ByRef Id_dossier As Integer)


    End Sub
    Sub DDE_SelDossierVoie(ByRef strCodeCommune As String, ByRef LibelleVoie As String)


    End Sub

    Sub DDE_RetourneXYDossier(ByRef tParam() As Object)
        On Error Resume Next

        If UBound(tParam) = 0 Then
            Dim sXY() As String

            sXY = Split(tParam(0), ",")
        End If

    End Sub

    Sub DDE_ImplenterDossier(ByRef tParam() As Object)
        Dim IdParcelle As String
        Dim i As Integer
        Dim strCarto As String      'dossier, params à envoyer à Cartomagic
        Dim argv() As String        'tableau des parcelles sélectionnées par l'usager
        Dim strRequeteSQL As String
        Dim strCodeInsee, strRefCad As String
        Dim param As String = ""
        Dim Res As Integer

        'vérification si intégration ou mise à jour
        If UBound(tParam) > 0 Then
            ' tParam(1) exists only when two or more parameters are passed. In the Else branch,
            ' param takes the single parameter tParam(0) when one is passed.
            param = tParam(1)
            'construction de la commande Miriam
            If SIG_Connection() = 1 Then
                ' strCarto collects ",id" for each parcel. Then param is put in front and doubled
                ' commas are collapsed. For example, param D1 with ids P1 and P2 gives ",P1,P2",
                ' then "D1,,P1,P2", then "D1,P1,P2".
                strCarto = ""

                'récupérer la liste des parcelles associées au dossier
                argv = Split(tParam(0), ";")

                'envoi des parcelles associées au  dossier

                For i = 0 To (UBound(argv))
                    strCodeInsee = sRefCadEDI2CodeInsee(argv(i))
                    strRefCad = sRefCadEDI2RefCadSimple(argv(i))
                    If SIG_LGINSEE > 0 Then
                        IdParcelle = Sig_ConstituerIdParcelleSIG(strCodeInsee, strRefCad)
                    Else
                        IdParcelle = Sig_ConstituerIdParcelleSIG("", strRefCad)
                    End If
                    strCarto = strCarto & "," & IdParcelle
                Next

                strCarto = param & "," & strCarto
                strCarto = Replace(strCarto, ",,", ",")
               
                Res = SIG_Execute(SIG_CommandeArgument2(SigCreerDoss, strCarto))
                Call SIG_Terminate()
                If Res = 1 Then
                    SIG_Active()
                End If
            End If
        Else

            ' With an empty tParam, param stays "" and SigCreerDoss is still sent with an empty
            ' argument.
            If UBound(tParam) = 0 Then param = tParam(0)
            If SIG_Connection() = 1 Then
                strCarto = param

                Res = SIG_Execute(SIG_CommandeArgument2(SigCreerDoss, strCarto))
                Call SIG_Terminate()
                If Res = 1 Then
                    SIG_Active()
                End If
            End If

        End If


    End Sub
    '----------------------------------------------------------------------
    ' sRefCadEDI2CodeInsee
    '----------------------------------------------------------------------
    ' Cette fonction convertit la refcad standard EDIGEO en code Insee
    '----------------------------------------------------------------------
    ' Sorties - Code INSEE
    '----------------------------------------------------------------------
    Public Function sRefCadEDI2CodeInsee(ByRef sRefCad As String) As String
        On Error GoTo L0

        Dim sCodeInsee As String

        If sRefCad <> "" Then
            ' Mid is 1-based, so the code is characters 1–2 followed by 4–6, and character 3 is
            ' skipped. A reference starting "75-056" gives "75056".
            sCodeInsee = Mid(sRefCad, 1, 2) & Mid(sRefCad, 4, 3)
        Else
            sCodeInsee = ""
        End If

        sRefCadEDI2CodeInsee = sCodeInsee

        Exit Function
L0:
        Call Erreur("sRefCadEDI2CodeInsee", Err.Number, Err.Description)
    End Function

    '----------------------------------------------------------------------
    ' sRefCadEDI2RefCadSimple
    '----------------------------------------------------------------------
    ' Cette fonction convertit la refcad standard EDIGEO en refcad simple
    '----------------------------------------------------------------------
    ' Sorties - Refcad simple
    '----------------------------------------------------------------------
    Public Function sRefCadEDI2RefCadSimple(ByRef sRefCad As String) As String
        On Error GoTo L0

        Dim sRefCadSimple As String

        If sRefCad <> "" Then
            ' Characters 10 to 15 are taken and trimmed. Mid returns whatever is available on a
            ' shorter input, so no error is raised for length.
            sRefCadSimple = Trim(Mid(sRefCad, 10, 6))
        Else
            sRefCadSimple = ""
        End If

        sRefCadEDI2RefCadSimple = sRefCadSimple

        Exit Function
L0:
        Call Erreur("sRefCadEDI2RefCadSimple", Err.Number, Err.Description)
    End Function

End Module
