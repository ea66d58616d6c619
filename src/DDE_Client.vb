' Loads DDE server descriptions and the client's own cadastral reference layout from settings,
' then rewrites a reference string from one layout into another. DDE_LectureFichierIni fills the
' CLI_ globals, rebuilds the module collection through DDE_AjouterServeurDDE and returns it. The
' two reference builders then read those layouts: a template field's length gives a width, and a
' separator field marks a delimiter. Both builders walk the input left to right with one cursor,
' so each part depends on where the previous one stopped. Smaller routines handle zero padding,
' error display, a day-based key and command-line parsing.
Option Strict Off
Option Explicit On

Imports VB6 = Microsoft.VisualBasic.Compatibility.VB6

Module DDE_Client
    Public Const SEP_PARAM = "#"

    ''' <summary>
    ''' Layout of references as the client supplies them, filled by DDE_LectureFichierIni and read
    ''' by DDE_CreerReferenceCadastrale as the source format. REF_ fields are templates whose length
    ''' sets a field width, Sep fields are delimiters, and an empty separator means the neighbouring
    ''' part is read by width instead.
    ''' </summary>
    Public CLI_NomAPPLI As String
    Public CLI_Topic As String
    Public CLI_NomExe As String
    Public CLI_Dpt As String
    Public CLI_Commune As String
    Public CLI_SepDptCom As String
    Public CLI_SepComPref As String
    Public CLI_Prefix As String
    Public CLI_SepPrefSec As String
    Public CLI_Section As String
    Public CLI_SepSecNum As String
    Public CLI_Numero As String
    Public CLI_delai As String
    ''' <summary>
    ''' When True, DDE_MessageErreur stays silent; it is set only through
    ''' DDE_MessageErreurDansFichier.
    ''' </summary>
    Dim ErrDansFichier As Boolean

    ''' <summary>
    ''' Server descriptions keyed by server name. DDE_LectureFichierIni discards this object and
    ''' builds a new one on each call, so a collection a caller received earlier is left as it was.
    ''' </summary>
    Dim colsrv As New Collection

    ''' <summary>
    ''' Packs one server's application, executable, topic, timeout and reference layout into a
    ''' Str_DDESRV and stores it under nomsrv. Collection.Add throws if nomsrv is already a key, so
    ''' each server name can be added only once between reloads.
    ''' </summary>
    Public Sub DDE_AjouterServeurDDE(ByRef nomsrv As String,
                ByRef nom As String,
                ByRef nomexe As String,
                ByRef Topic As String,
                ByRef ctltxt As System.Windows.Forms.TextBox,
                ByRef timeout As Integer,
                ByRef dpt As String,
                ByRef sepdptcom As String,
                ByRef Commune As String,
                ByRef sepcompref As String,
                ByRef prefix As String,
                ByRef sepprefsec As String,
                ByRef section As String,
                ByRef sepsecnum As String,
                ByRef numero As String)
        Dim str_dde As New Str_DDESRV

        str_dde.DDEAppli = nom
        str_dde.DDEExe = nomexe
        str_dde.DDETopic = Topic
        str_dde.DDETimeOut = timeout
        str_dde.DDEDpt = dpt
        str_dde.DDESepDptCom = sepdptcom
        str_dde.DDECommune = Commune
        str_dde.DDESepComPref = sepcompref
        str_dde.DDEPrefixe = prefix
        str_dde.DDESepPrefSec = sepprefsec
        str_dde.DDESection = section
        str_dde.DDESepSecNum = sepsecnum
        str_dde.DDENumero = numero
        ' New entries start with no call in progress.
        str_dde.DDEAppelEnCours = False

        ' Needed because DDE_LectureFichierIni sets colsrv to Nothing before re-adding servers.
        If colsrv Is Nothing Then
            colsrv = New Collection
        End If
        colsrv.Add(str_dde, nomsrv)

    End Sub

    ''' <summary>
    ''' Reads client and server settings and returns the rebuilt server collection. Order matters:
    ''' colsrv is cleared before any server is added, so the result holds only the servers named in
    ''' Param.
    ''' </summary>
    Public Function DDE_LectureFichierIni(ByRef rep As String, ByRef ctltxt As Object) As Collection
        Dim Param As String
        Dim tabparam() As String
        Dim nomapp As String = ""
        Dim topic As String = ""
        Dim nomexe As String = ""
        Dim Delai As String = ""
        Dim dpt As String = ""
        Dim commune As String = ""
        Dim prefix As String = ""
        Dim section As String = ""
        Dim numero As String = ""
        Dim SepDptCom As String = ""
        Dim SepPrefSec As String = ""
        Dim SepSecNum As String = ""
        Dim SepComPref As String = ""
        Dim nbsrv As Integer
        Dim i As Integer
        Dim ClesrvBase As String = ""
        Dim txtctl As System.Windows.Forms.TextBox
        'Nombre de serveur

        nbsrv = colsrv.Count

        For i = 1 To nbsrv
        Next i

        ' Drops previously registered servers; the first DDE_AjouterServeurDDE call recreates the
        ' collection.
        colsrv = Nothing


        ' Fills the CLI_ globals that DDE_CreerReferenceCadastrale later uses as the incoming
        ' layout; the topic is taken from the DDE_NEW group, the rest from DDE_CLIENT.
        Mdl_Utils.Gen_LireParametreDDC("DDE_CLIENT", "NOMAPPLI", CLI_NomAPPLI, "Droits de Cités")
        Mdl_Utils.Gen_LireParametreDDC("DDE_NEW", "DDC_TOPIC", CLI_Topic, "MDIDGI")
        Mdl_Utils.Gen_LireParametreDDC("DDE_CLIENT", "NOMEXE", CLI_NomExe, "")
        Mdl_Utils.Gen_LireParametreDDC("DDE_CLIENT", "DELAI", CLI_delai, "200")
        Mdl_Utils.Gen_LireParametreDDC("DDE_CLIENT", "REF_DPT", CLI_Dpt, "")
        Mdl_Utils.Gen_LireParametreDDC("DDE_CLIENT", "REF_COMMUNE", CLI_Commune, "")
        Mdl_Utils.Gen_LireParametreDDC("DDE_CLIENT", "REF_PREFIX", CLI_Prefix, "")
        Mdl_Utils.Gen_LireParametreDDC("DDE_CLIENT", "REF_SECTION", CLI_Section, "")
        Mdl_Utils.Gen_LireParametreDDC("DDE_CLIENT", "REF_NUMERO", CLI_Numero, "")
        Mdl_Utils.Gen_LireParametreDDC("DDE_CLIENT", "REF_SEPDPTCOM", CLI_SepDptCom, "")
        Mdl_Utils.Gen_LireParametreDDC("DDE_CLIENT", "REF_SEPPREFSEC", CLI_SepPrefSec, "")
        Mdl_Utils.Gen_LireParametreDDC("DDE_CLIENT", "REF_SEPSECNUM", CLI_SepSecNum, "")
        Mdl_Utils.Gen_LireParametreDDC("DDE_CLIENT", "REF_SEPCOMPREF", CLI_SepComPref, "")


        ' The server list is semicolon-terminated: Split("NEW;", ";") gives "NEW" and an empty
        ' piece, and the loop stops at UBound - 1. The empty piece is skipped, and one server
        ' keyed "NEW" is read from the group DDE_NEW.
        Param = "NEW;"

        If Param <> "" Then 'On controle si l'entree DDE_SERVEUR existe
            tabparam = Split(Param, ";")
            For i = 0 To UBound(tabparam) - 1
                ClesrvBase = "DDE_" & tabparam(i)
                Mdl_Utils.Gen_LireParametreDDC(ClesrvBase, "SIG_NOMAPPLI", nomapp, "")
                Mdl_Utils.Gen_LireParametreDDC(ClesrvBase, "SIG_TOPIC", topic, "")
                Mdl_Utils.Gen_LireParametreDDC(ClesrvBase, "SIG_NOMEXE", nomexe, "")
                Mdl_Utils.Gen_LireParametreDDC(ClesrvBase, "SIG_DELAI", Delai, "")
                Mdl_Utils.Gen_LireParametreDDC(ClesrvBase, "SIG_REF_DPT", dpt, "")
                Mdl_Utils.Gen_LireParametreDDC(ClesrvBase, "SIG_REF_COMMUNE", commune, "")
                Mdl_Utils.Gen_LireParametreDDC(ClesrvBase, "SIG_REF_PREFIX", prefix, "")
                Mdl_Utils.Gen_LireParametreDDC(ClesrvBase, "SIG_REF_SECTION", section, "")
                Mdl_Utils.Gen_LireParametreDDC(ClesrvBase, "SIG_REF_NUMERO", numero, "")
                Mdl_Utils.Gen_LireParametreDDC(ClesrvBase, "SIG_REF_SEPDPTCOM", SepDptCom, "")
                Mdl_Utils.Gen_LireParametreDDC(ClesrvBase, "SIG_REF_SEPPREFSEC", SepPrefSec, "")
                Mdl_Utils.Gen_LireParametreDDC(ClesrvBase, "SIG_REF_SEPSECNUM", SepSecNum, "")
                Mdl_Utils.Gen_LireParametreDDC(ClesrvBase, "SIG_REF_SEPCOMPREF", SepComPref, "")
                ' Val turns the delay text into the timeout: empty or non-numeric text gives 0,
                ' and Val stops at the first character it cannot read, so "250ms" gives 250.
                DDE_AjouterServeurDDE(tabparam(i), nomapp, nomexe, topic, txtctl, Val(Delai), dpt, SepDptCom, commune, SepComPref, prefix, SepPrefSec, section, SepSecNum, numero)
            Next
        End If
        ' Returns the module's own collection object, so later registrations through
        ' DDE_AjouterServeurDDE also appear in it until the next reload.
        DDE_LectureFichierIni = colsrv
    End Function

    Public Sub DDE_MessageErreurDansFichier(ByRef dansfic As Boolean)
        ErrDansFichier = dansfic
    End Sub
    ''' <summary>
    ''' Shows txterr in a critical message box titled for the DDE link, unless suppression was
    ''' switched on.
    ''' </summary>
    Public Sub DDE_MessageErreur(ByRef txterr As String)
        If ErrDansFichier Then Exit Sub

        MsgBox(txterr, MsgBoxStyle.Critical, "Erreur lien DDE")

    End Sub

    'Permet de déduire uniquement la reference cadastrale
    Public Function DDE_CreerReferenceCadastraleAutonome(ByRef strDdeDest As Str_DDESRV,
                                               ByRef strDdeSource As Str_DDESRV,
                                               ByRef refcad As String) As String

        ' Both layouts come from Str_DDESRV entries rather than the CLI_ globals. The destination
        ' template decides what is written and the source template decides how refcad is read. A
        ' part the source lacks but the destination has is filled with the destination template
        ' text itself.
        Dim IndItem As Integer
        Dim Item As String
        Dim taille As Integer
        'Création du departement
        Dim pos As Integer
        Dim nb As Integer
        Dim RefCadLocale As String = ""

        ' Runtime errors are skipped so a malformed refcad does not stop the conversion. If a
        ' separator is not found, InStr returns 0 and the Mid length becomes negative. That
        ' statement then fails, and the variables keep their previous values.
        On Error Resume Next
        ' IndItem is the 1-based cursor into refcad, shared by every part below. Each part moves
        ' it past what it consumed, even when the destination drops that part.
        IndItem = 1
        'Reference departement
        If strDdeDest.DDEDpt <> "" Then
            If strDdeSource.DDEDpt <> "" Then
                If strDdeSource.DDESepDptCom <> "" Then
                    ' A separator template containing X marks a fixed-width gap rather than a
                    ' literal. For example, source Dpt "XX" with separator "X" gives pos = 3 and
                    ' Item = characters 1–2. Reading resumes at 4, whatever character sits at 3.
                    If InStr(1, strDdeSource.DDESepDptCom, "X") > 0 Then
                        pos = Len(strDdeSource.DDEDpt) + Len(strDdeSource.DDESepDptCom)
                    Else
                        ' Otherwise the literal separator is searched from just after the
                        ' department width, so a matching character inside the department itself
                        ' is not taken as the separator.
                        pos = InStr(Len(strDdeSource.DDEDpt) + 1, refcad, strDdeSource.DDESepDptCom)
                    End If
                    Item = Mid(refcad, IndItem, pos - IndItem)
                    IndItem = pos + 1
                Else

                    Item = Mid(refcad, IndItem, Len(strDdeSource.DDEDpt))
                    IndItem = IndItem + Len(strDdeSource.DDEDpt)

                End If

                ' Shorter items are zero-padded to the destination width, so "75" with destination
                ' template "000" becomes "075". Longer ones are kept whole.
                If Len(Item) < Len(strDdeDest.DDEDpt) Then
                    taille = Len(strDdeDest.DDEDpt)
                    RefCadLocale = DDE_CompleterParZero(Item, taille)
                Else
                    RefCadLocale = Item
                End If
            Else
                ' The source has no department, so the destination template text is written as it
                ' stands.
                RefCadLocale = strDdeDest.DDEDpt
            End If
        Else
            ' The destination wants no department, but the cursor must still skip the source's
            ' department and its separator.
            If strDdeSource.DDEDpt <> "" Then
                If strDdeSource.DDESepDptCom <> "" Then
                    If InStr(1, strDdeSource.DDESepDptCom, "X") > 0 Then

                        IndItem = IndItem + Len(strDdeSource.DDEDpt) + Len(strDdeSource.DDESepDptCom)

                    Else
                        IndItem = InStr(IndItem, refcad, strDdeSource.DDESepDptCom) + 1
                    End If
                Else
                    IndItem = IndItem + Len(strDdeSource.DDEDpt)
                End If
            End If
        End If

        'Reference commune

        If strDdeDest.DDESepDptCom <> "" Then

            ' With an X-mask source separator, the characters actually found at that gap in refcad
            ' are copied, as many as the destination separator is long. Otherwise the destination
            ' separator text is written.
            If strDdeSource.DDESepDptCom <> "" Then
                If InStr(1, strDdeSource.DDESepDptCom, "X") > 0 Then
                    RefCadLocale = RefCadLocale + Mid(refcad, Len(strDdeSource.DDEDpt) + 1, Len(strDdeDest.DDESepDptCom))
                Else
                    RefCadLocale = RefCadLocale + strDdeDest.DDESepDptCom
                End If


            Else

                RefCadLocale = RefCadLocale + strDdeDest.DDESepDptCom
            End If
        End If
        If strDdeDest.DDECommune <> "" Then

            If strDdeSource.DDECommune <> "" Then
                ' The commune ends at the commune/prefix separator when there is one, otherwise
                ' after the template width; it follows the same padding rule as the department.
                If strDdeSource.DDESepComPref <> "" Then
                    pos = InStr(IndItem, refcad, strDdeSource.DDESepComPref)
                    Item = Mid(refcad, IndItem, pos - IndItem)
                    IndItem = pos + 1
                Else
                    Item = Mid(refcad, IndItem, Len(strDdeSource.DDECommune))
                    IndItem = IndItem + Len(strDdeSource.DDECommune)
                End If
                If Len(Item) < Len(strDdeDest.DDECommune) Then
                    RefCadLocale = RefCadLocale + DDE_CompleterParZero(Item, Len(strDdeDest.DDECommune))
                Else
                    RefCadLocale = RefCadLocale + Item
                End If
            Else

                RefCadLocale = RefCadLocale + strDdeDest.DDECommune
            End If
        Else
            If strDdeSource.DDECommune <> "" Then

                If strDdeSource.DDESepComPref <> "" Then
                    IndItem = InStr(IndItem, refcad, strDdeSource.DDESepComPref) + 1
                Else
                    IndItem = IndItem + Len(strDdeSource.DDECommune)
                End If
            End If

        End If

        'Creation du prefixe

        If strDdeDest.DDESepComPref <> "" Then
            ' The destination separator before the prefix is written whether or not the source has
            ' one.
            RefCadLocale = RefCadLocale + strDdeDest.DDESepComPref
        End If

        If strDdeSource.DDEPrefixe <> "" Then
            If strDdeSource.DDESepPrefSec <> "" Then
                ' Special case for a space-separated three-character source prefix. The prefix is
                ' read only when refcad contains a space and has at least 11 characters. Otherwise
                ' nothing is consumed, and a placeholder is chosen from the destination template:
                ' three spaces for "BBB", "000" for "000", else nothing.
                If strDdeSource.DDESepPrefSec = " " And strDdeSource.DDEPrefixe = "XXX" Then
                    If InStr(1, refcad, " ") > 0 And Len(refcad) >= 11 Then
                        pos = InStr(IndItem, refcad, strDdeSource.DDESepPrefSec)
                        Item = Mid(refcad, IndItem, pos - IndItem)
                        IndItem = pos + 1
                    Else
                        If strDdeDest.DDEPrefixe = "BBB" Then
                            Item = "   "
                        ElseIf strDdeDest.DDEPrefixe = "000" Then
                            Item = "000"
                        Else
                            Item = ""
                        End If
                    End If
                Else
                    pos = InStr(IndItem, refcad, strDdeSource.DDESepPrefSec)
                    Item = Mid(refcad, IndItem, pos - IndItem)
                    IndItem = pos + 1
                End If
            Else
                Item = Mid(refcad, IndItem, Len(strDdeSource.DDEPrefixe))
                IndItem = IndItem + Len(strDdeSource.DDEPrefixe)

            End If
            ' A three-space placeholder is as long as "BBB", so it is appended unpadded. When the
            ' destination has no prefix template, the prefix read from the source is dropped.
            If Len(Item) < Len(strDdeDest.DDEPrefixe) Then
                RefCadLocale = RefCadLocale + DDE_CompleterParZero(Item, Len(strDdeDest.DDEPrefixe))
            ElseIf strDdeDest.DDEPrefixe <> "" Then
                RefCadLocale = RefCadLocale + Item
            End If
        Else
            ' The source has no prefix, so the destination template is written and the cursor does
            ' not move.
            RefCadLocale = RefCadLocale + strDdeDest.DDEPrefixe

        End If

        'Creation du separateur

        If strDdeDest.DDESepPrefSec <> "" Then
            RefCadLocale = RefCadLocale + strDdeDest.DDESepPrefSec
        End If

        'Recherche de la section
        If strDdeSource.DDESepSecNum <> "" Then
            pos = InStr(IndItem, refcad, strDdeSource.DDESepSecNum)
            RefCadLocale = RefCadLocale + Mid(refcad, IndItem, pos - IndItem)
            IndItem = pos + 1
        Else
            If Mid(refcad, IndItem, 1) = " " Then
                IndItem = IndItem + 1
            End If
            If IsNumeric(Mid(refcad, IndItem, 1)) Then
                RefCadLocale = RefCadLocale + Mid(refcad, IndItem, 2)
                IndItem = IndItem + 2
            Else
                If IsNumeric(Mid(refcad, IndItem + 1, 1)) Then
                    If strDdeDest.DDESection = "BB" Then
                        RefCadLocale = RefCadLocale + " " + Mid(refcad, IndItem, 1)
                        IndItem = IndItem + 1
                    ElseIf strDdeDest.DDESection = "00" Then
                        RefCadLocale = RefCadLocale + "0" + Mid(refcad, IndItem, 1)
                        IndItem = IndItem + 1
                    Else
                        RefCadLocale = RefCadLocale + Mid(refcad, IndItem, 1)
                        IndItem = IndItem + 1
                    End If
                Else
                    RefCadLocale = RefCadLocale + Mid(refcad, IndItem, 2)
                    IndItem = IndItem + 2
                End If
            End If
        End If
        If strDdeDest.DDESepSecNum <> "" Then
            RefCadLocale = RefCadLocale + strDdeDest.DDESepSecNum
        End If
        'Pour le numéro
        taille = Val(Mid(refcad, IndItem))
        nb = Len(strDdeDest.DDENumero)

        ' Widths 0 and 1 add no padding, and widths 2 to 5 pad with leading zeros. Wider templates
        ' copy the raw remainder of refcad unchanged.
        Select Case nb
            Case 0
                RefCadLocale = RefCadLocale + VB6.Format(taille, "#")
            Case 1
                RefCadLocale = RefCadLocale + VB6.Format(taille, "#")
            Case 2
                RefCadLocale = RefCadLocale + VB6.Format(taille, "0#")
            Case 3
                RefCadLocale = RefCadLocale + VB6.Format(taille, "0##")
            Case 4
                RefCadLocale = RefCadLocale + VB6.Format(taille, "0###")
            Case 5
                RefCadLocale = RefCadLocale + VB6.Format(taille, "0####")
            Case Else
                RefCadLocale = RefCadLocale + Mid(refcad, IndItem)
        End Select

        DDE_CreerReferenceCadastraleAutonome = RefCadLocale

    End Function

    ''' <summary>
    ''' Same conversion as DDE_CreerReferenceCadastraleAutonome, but the source layout is the CLI_
    ''' globals loaded by DDE_LectureFichierIni. That loader must run first, or every source field
    ''' is empty and no parts of refcad are skipped. Differences: there are no X-mask separators,
    ''' and the destination dept/commune separator is written unconditionally. The prefix
    ''' placeholder has no "000" option, and the section has no "00" padding.
    ''' </summary>
    Public Function DDE_CreerReferenceCadastrale(ByRef strcol As Str_DDESRV,
                                               ByRef refcad As String) As String

        Dim IndItem As Integer
        Dim Item As String
        Dim taille As Integer
        'Création du departement
        Dim pos As Integer
        Dim nb As Integer
        Dim RefCadLocale As String = ""

        ' As in the other builder, errors are skipped, so a missing separator leaves earlier
        ' values in place instead of stopping the conversion.
        On Error Resume Next
        IndItem = 1
        'Reference departement
        If strcol.DDEDpt <> "" Then
            If CLI_Dpt <> "" Then
                If CLI_SepDptCom <> "" Then
                    ' CLI_SepDptCom is searched from the cursor as a literal; there is no X-mask
                    ' form here, so an X is matched as a character.
                    pos = InStr(IndItem, refcad, CLI_SepDptCom)
                    Item = Mid(refcad, IndItem, pos - IndItem)
                    IndItem = pos + 1
                Else
                    Item = Mid(refcad, IndItem, Len(CLI_Dpt))
                    IndItem = IndItem + Len(CLI_Dpt)
                End If
                If Len(Item) < Len(strcol.DDEDpt) Then
                    taille = Len(strcol.DDEDpt)
                    RefCadLocale = DDE_CompleterParZero(Item, taille)
                Else
                    RefCadLocale = Item
                End If
            Else
                RefCadLocale = strcol.DDEDpt
            End If
        Else
            If CLI_Dpt <> "" Then
                If CLI_SepDptCom <> "" Then
                    IndItem = InStr(IndItem, refcad, CLI_SepDptCom) + 1
                Else
                    IndItem = IndItem + Len(CLI_Dpt)
                End If
            End If
        End If

        'Reference commune

        If strcol.DDESepDptCom <> "" Then
            RefCadLocale = RefCadLocale + strcol.DDESepDptCom
        End If
        If strcol.DDECommune <> "" Then
            If CLI_Commune <> "" Then
                If CLI_SepComPref <> "" Then
                    pos = InStr(IndItem, refcad, CLI_SepComPref)
                    Item = Mid(refcad, IndItem, pos - IndItem)
                    IndItem = pos + 1
                Else
                    Item = Mid(refcad, IndItem, Len(CLI_Commune))
                    IndItem = IndItem + Len(CLI_Commune)
                End If
                If Len(Item) < Len(strcol.DDECommune) Then
                    RefCadLocale = RefCadLocale + DDE_CompleterParZero(Item, Len(strcol.DDECommune))
                Else
                    RefCadLocale = RefCadLocale + Item
                End If
            Else
                RefCadLocale = RefCadLocale + strcol.DDECommune
            End If
        Else
            If CLI_Commune <> "" Then
                If CLI_SepComPref <> "" Then
                    IndItem = InStr(IndItem, refcad, CLI_SepComPref) + 1
                Else
                    IndItem = IndItem + Len(CLI_Commune)
                End If
            End If
        End If

        'Creation du prefixe

        If strcol.DDESepComPref <> "" Then
            RefCadLocale = RefCadLocale + strcol.DDESepComPref
        End If
        If CLI_Prefix <> "" Then
            If CLI_SepPrefSec <> "" Then
                ' Without a space in refcad, or with fewer than 11 characters, no prefix is
                ' consumed. "BBB" then yields three spaces and any other destination template an
                ' empty item, which goes to the padding step when shorter than the template.
                If CLI_SepPrefSec = " " And CLI_Prefix = "XXX" Then
                    If InStr(1, refcad, " ") > 0 And Len(refcad) >= 11 Then
                        pos = InStr(IndItem, refcad, CLI_SepPrefSec)
                        Item = Mid(refcad, IndItem, pos - IndItem)
                        IndItem = pos + 1
                    Else
                        If strcol.DDEPrefixe = "BBB" Then
                            Item = "   "
                        Else
                            Item = ""
                        End If
                    End If
                Else
                    pos = InStr(IndItem, refcad, CLI_SepPrefSec)
                    Item = Mid(refcad, IndItem, pos - IndItem)
                    IndItem = pos + 1
                End If
            Else
                Item = Mid(refcad, IndItem, Len(CLI_Prefix))
                IndItem = IndItem + Len(CLI_Prefix)
            End If
            ' Unlike the other builder, the item is appended even when strcol has no prefix
            ' template.
            If Len(Item) < Len(strcol.DDEPrefixe) Then
                RefCadLocale = RefCadLocale + DDE_CompleterParZero(Item, Len(strcol.DDEPrefixe))
            Else
                RefCadLocale = RefCadLocale + Item
            End If
        Else
            RefCadLocale = RefCadLocale + strcol.DDEPrefixe

        End If

        'Creation du separateur

        If strcol.DDESepPrefSec <> "" Then
            RefCadLocale = RefCadLocale + strcol.DDESepPrefSec
        End If

        'Recherche de la section
        If CLI_SepSecNum <> "" Then
            pos = InStr(IndItem, refcad, CLI_SepSecNum)
            RefCadLocale = RefCadLocale + Mid(refcad, IndItem, pos - IndItem)
            IndItem = pos + 1
        Else
            If Mid(refcad, IndItem, 1) = " " Then
                IndItem = IndItem + 1
            End If
            If IsNumeric(Mid(refcad, IndItem, 1)) Then
                RefCadLocale = RefCadLocale + Mid(refcad, IndItem, 2)
                IndItem = IndItem + 2
            Else
                ' A letter followed by a digit is a one-letter section; only "BB" pads it, with a
                ' leading space.
                If IsNumeric(Mid(refcad, IndItem + 1, 1)) Then
                    If strcol.DDESection = "BB" Then
                        RefCadLocale = RefCadLocale + " " + Mid(refcad, IndItem, 1)
                        IndItem = IndItem + 1
                    Else
                        RefCadLocale = RefCadLocale + Mid(refcad, IndItem, 1)
                        IndItem = IndItem + 1
                    End If
                Else
                    RefCadLocale = RefCadLocale + Mid(refcad, IndItem, 2)
                    IndItem = IndItem + 2
                End If
            End If
        End If
        If strcol.DDESepSecNum <> "" Then
            RefCadLocale = RefCadLocale + strcol.DDESepSecNum
        End If
        'Pour le numéro
        taille = Val(Mid(refcad, IndItem))
        nb = Len(strcol.DDENumero)

        Select Case nb
            Case 0
                RefCadLocale = RefCadLocale + VB6.Format(taille, "#")
            Case 1
                RefCadLocale = RefCadLocale + VB6.Format(taille, "#")
            Case 2
                RefCadLocale = RefCadLocale + VB6.Format(taille, "0#")
            Case 3
                RefCadLocale = RefCadLocale + VB6.Format(taille, "0##")
            Case 4
                RefCadLocale = RefCadLocale + VB6.Format(taille, "0###")
            Case 5
                RefCadLocale = RefCadLocale + VB6.Format(taille, "0####")
            Case Else
                RefCadLocale = RefCadLocale + Mid(refcad, IndItem)
        End Select

        DDE_CreerReferenceCadastrale = RefCadLocale

    End Function

    ''' <summary>
    ''' Pads a numeric string with leading zeros to nbzero digits using VB6.Format masks. Because
    ''' Val reads it first, text after the digits is dropped and a non-numeric value becomes 0.
    ''' Widths above 5 return Valeur untouched. Example: "7" with width 2 gives "07".
    ''' </summary>
    Public Function DDE_CompleterParZero(ByRef Valeur As String, ByRef nbzero As Integer)
        Dim taille As Integer
        taille = Val(Valeur)
        Select Case nbzero
            Case 0
                DDE_CompleterParZero = VB6.Format(Val(Valeur), "#")
            Case 1
                DDE_CompleterParZero = VB6.Format(Val(Valeur), "#")
            Case 2
                DDE_CompleterParZero = VB6.Format(Val(Valeur), "0#")
            Case 3
                DDE_CompleterParZero = VB6.Format(Val(Valeur), "0##")
            Case 4
                DDE_CompleterParZero = VB6.Format(Val(Valeur), "0###")
            Case 5
                DDE_CompleterParZero = VB6.Format(Val(Valeur), "0####")
            Case Else
                DDE_CompleterParZero = Valeur
        End Select
    End Function

    ''' <summary>
    ''' Derives a key from today's day, month and year as 11·day + 23·year + 7·month, so every call
    ''' on the same day gives the same value.
    ''' </summary>
    Public Function CryptageCleExecutionVisuAPPIA() As Integer
        'On cherche a encrypter la date du jour
        CryptageCleExecutionVisuAPPIA = 11 * DateAndTime.Day(Today) + 23 * Year(Today) + 7 * Month(Today)

    End Function

    ''' <summary>
    ''' Splits the program's arguments into name/value pairs, where blanks, tabs and "=" separate
    ''' words. Each name word becomes the key and the next word its value, so "/a=1 b 2" gives
    ''' Col("/a") = "1" and Col("b") = "2". A final name without a value is not added, and a
    ''' repeated name makes Collection.Add throw.
    ''' </summary>
    Public Function GetCommandLine() As Collection


        ' Ajoute les mots et paramètres de la ligne de commande à une
        ' collection. Conserve les chaînes entre guillemets intactes.
        Dim Col As New Collection, strParam, lng
        Dim c, Car, Temp, InString, InMain

        InMain = New Object  ' True si l'argument est le nom du programme.
        InString = New Object   ' Déclare la chaîne Mot.
        Car = 0
        ' Temp is the parser state: 0 between pairs, 1 inside a name, 2 in separators after a
        ' name, 3 inside a value.
        Temp = 0   ' Initialise à l'état de séparateur.
        ' Récupère toute la ligne de commande.

        strParam = Microsoft.VisualBasic.Command()
        lng = Len(strParam)

        For c = 1 To lng   ' Traite un caractère à la fois.
            Car = Mid(strParam, c, 1)
            Select Case Car   ' Teste le caractère actuel.
                ' Cas d'un séparateur : blanc, tabulation ou signe égal.
                Case " ", vbTab, "="
                    If Temp = 1 Then    ' Un séparateur suit le mot.
                        Temp = 2    ' Prépare pour le mot suivant.
                    ElseIf Temp = 2 Then ' Ignore les séparateurs en trop.
                    ElseIf Temp = 3 Then ' Dans une chaîne
                        ' A separator ends the value, stores the pair and returns to state 0, so
                        ' the next word starts a new name.
                        Col.Add(InString, CStr(InMain)) ' Ajoute une Chaîne
                        Temp = 0        ' Revient dans l'état séparateur.
                    End If
                Case Else
                    ' Traitement d'un caractère ne séparant pas.
                    If Temp = 0 Then   ' Dans un séparateur.
                        Temp = 1  ' Prépare pour un nouveau mot.
                        InMain = Car
                        ' Procure le nom du programme à InMain.
                    ElseIf Temp = 1 Then ' Dans un premier mot.
                        InMain = InMain & Car
                    ElseIf Temp = 2 Then ' Commence le premier mot.
                        Temp = 3   ' Prépare pour mots dans la chaîne.
                        InString = Car   ' Procure le mot à InString.
                    ElseIf Temp = 2 Or Temp = 3 Then ' Le mot suivant.
                        InString = InString & Car
                    End If
            End Select
        Next
        ' Stores the last value when the line ends without a trailing separator.
        If Temp = 3 Then Col.Add(InString, CStr(InMain))
        GetCommandLine = Col
    End Function


End Module
