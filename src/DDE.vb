' Keeps a module-wide collection of DDE server descriptions keyed by server name, and converts
' cadastral references from one server's layout to another's. LectureFichierIni rebuilds that
' collection from configuration sections through AjouterServeurDDE, creates one textbox per
' server, and returns the module's collection itself. CreerReferenceCadastraleAutonome walks the
' source reference with a single cursor and writes out department, commune, prefix, section and
' number in the destination's widths and separators. DecomposerLigneReceptionDDE is a separate
' tokenizer whose line and position persist between calls.
Imports Microsoft.VisualBasic.Compatibility

Module DDE
    Private colServeur As New Collection

    ''' <summary>
    ''' Copies the settings into a new ServeurDde with AppelEnCours cleared and files it under
    ''' nomServeur. Collection.Add raises an error when that key already exists, so server names
    ''' must be unique within one load.
    ''' </summary>
    Public Sub AjouterServeurDDE(ByRef nomServeur As String, ByRef nomAppli As String, ByRef nomExe As String, ByRef topic As String, _
                                ByRef textboxItem As TextBox, ByRef Timeout As Integer, ByRef departement As String, ByRef sepDepCom As String, _
                                ByRef commune As String, ByRef sepComPref As String, ByRef prefixe As String, ByRef sepPrefSec As String, _
                                ByRef section As String, ByRef sepSecNum As String, ByRef Numero As String)
        Dim pDDE As New ServeurDde

        pDDE.nomAppli = nomAppli
        pDDE.nomExe = nomExe
        pDDE.textboxItem = textboxItem
        pDDE.topic = topic
        pDDE.Timeout = Timeout
        pDDE.departement = departement
        pDDE.sepDepCom = sepDepCom
        pDDE.commune = commune
        pDDE.sepComPref = sepComPref
        pDDE.prefixe = prefixe
        pDDE.sepPrefSec = sepPrefSec
        pDDE.section = section
        pDDE.sepSecNum = sepSecNum
        pDDE.Numero = Numero
        pDDE.AppelEnCours = False
        colServeur.Add(pDDE, nomServeur)
    End Sub

    Public Function LectureFichierIni(ByRef ctltxt As Object) As Collection
        Dim fichier As String
        Dim tableau() As String

        Dim nomAppli As String = Nothing
        Dim topic As String = Nothing
        Dim exe As String = Nothing
        Dim delai As String = Nothing
        Dim departement As String = Nothing
        Dim commune As String = Nothing
        Dim sepDepCom As String = Nothing
        Dim communeRef As String = Nothing
        Dim sepComRef As String = Nothing
        Dim prefixe As String = Nothing
        Dim sepPrefSec As String = Nothing
        Dim section As String = Nothing
        Dim sepSecNum As String = Nothing
        Dim Numero As String = Nothing
        Dim i, nbr As Integer
        Dim MonTextBox As TextBox = Nothing

        nbr = colServeur.Count()
        For i = 1 To nbr
        Next
        ' A fresh collection, so a reload drops every server registered before.
        colServeur = New Collection

        'renvoie un string qui contient les infos sur le programme à appeler
        fichier = "NEW;"
        If Not Vide(fichier) Then
            tableau = Split(fichier, ";")
            For i = 0 To UBound(tableau) - 1

                Dim Section1 As String = "DDE_" & tableau(i)
                GetParameter(Section1, "SIG_NOMAPPLI", nomAppli, "")
                GetParameter(Section1, "SIG_TOPIC", topic, "")
                GetParameter(Section1, "SIG_NOMEXE", exe, "")
                GetParameter(Section1, "SIG_DELAI", delai, "")
                GetParameter(Section1, "SIG_REF_DPT", departement, "")
                GetParameter(Section1, "SIG_REF_COMMUNE", commune, "")
                GetParameter(Section1, "SIG_REF_PREFIX", prefixe, "")
                GetParameter(Section1, "SIG_REF_SECTION", section, "")
                GetParameter(Section1, "SIG_REF_NUMERO", Numero, "")
                GetParameter(Section1, "SIG_REF_SEPDPTCOM", sepDepCom, "")
                GetParameter(Section1, "SIG_REF_SEPPREFSEC", sepPrefSec, "")
                GetParameter(Section1, "SIG_REF_SEPSECNUM", sepSecNum, "")
                GetParameter(Section1, "SIG_REF_SEPCOMPREF", sepComRef, "")
                ' ctltxt is late-bound and must support Load and indexing like a control array.
                ' Element i + 1 is created and handed to the new server, so servers map to
                ' elements starting at 1.
                ctltxt.Load((i + 1))
                MonTextBox = ctltxt((i + 1))
                Call AjouterServeurDDE(tableau(i), nomAppli, exe, topic, MonTextBox, Val(delai), departement, sepDepCom, commune, sepComRef, prefixe, sepPrefSec, section, sepSecNum, Numero)
            Next
        End If
        LectureFichierIni = colServeur
    End Function
    ''' <summary>
    ''' Cursor (1-based) and stored line shared by successive DecomposerLigneReceptionDDE calls.
    ''' </summary>
    Private positionLecture As Short
    Private ligneLecture As String
    ''' <summary>
    ''' A non-empty lig restarts the cursor at 1, while an empty lig continues the stored line.
    ''' Characters found in Sep1, then tabs, are skipped, and the token ends before the next
    ''' character found in sep2, with the cursor moving past it. For "a;b" with both separators ";",
    ''' the first call gives "a" (cursor 3), a call with "" gives "b" (cursor 5), and the next gives
    ''' "" since 5 exceeds length 3.
    ''' </summary>
    Public Function DecomposerLigneReceptionDDE(ByVal lig As String, ByVal Sep1 As String, ByVal sep2 As String) As String
        Dim k, l As Integer

        On Error GoTo L1
        If lig <> "" Then
            positionLecture = 1
            ligneLecture = lig
        End If

        l = Len(ligneLecture)
        'Recherche premier caractère différent du séparateur 1 hors tabulation
        k = positionLecture
        While k <= l And InStr(Sep1, Mid$(ligneLecture, k, 1)) <> 0
            k = k + 1
        End While

        ' Tabs are skipped only after the Sep1 run, so a Sep1 character that follows a tab becomes
        ' the token start.
        While k <= l And InStr(vbTab, Mid$(ligneLecture, k, 1)) <> 0
            k = k + 1
        End While

        If k > l Then
            DecomposerLigneReceptionDDE = ""
            Exit Function
        End If

        'Recherche séparateur suivant de même type
        Dim j As Integer
        j = k
        While j <= l And InStr(sep2, Mid$(ligneLecture, j, 1)) = 0
            j = j + 1
        End While
        ' When no sep2 character is found, j is l + 1, so the token is the rest of the line and
        ' the next call returns "".
        positionLecture = j + 1
        DecomposerLigneReceptionDDE = Mid$(ligneLecture, k, j - k)
        Exit Function
L0:
        Exit Function

L1:
        WriteLog("DDE.DecomposerLigneReceptionDDE", Err().Number, Err().Description)
        DecomposerLigneReceptionDDE = ""
        Resume L0
    End Function

    ''' <summary>
    ''' Each ServeurDde field is a pattern whose length gives the field width, and an empty pattern
    ''' means the layout has no such field. position is the 1-based cursor in refcad, and it passes
    ''' every source field even when the destination drops it. Under On Error Resume Next, a failing
    ''' statement, such as Mid with a negative length when a separator is missing, is skipped and
    ''' the variables keep their earlier values.
    ''' </summary>
    Public Function CreerReferenceCadastraleAutonome(ByRef strDdeDest As ServeurDde, ByRef strDdeSource As ServeurDde, ByRef refcad As Object) As String
        Dim chaine1 As String, chaine2 As String, diff As Integer
        Dim i As Integer, j As Integer, champ As String
        Dim cp As Short
        Dim position As Integer

        On Error Resume Next
        position = 1
        champ = ""
        chaine1 = ""
        cp = 1
        'CODE DEPARTEMENT
        If strDdeDest.departement <> "" Then
            If strDdeSource.departement <> "" Then
                If strDdeSource.sepDepCom <> "" Then
                    ' An "X" in sepDepCom marks a fixed-width separator. For department "99" and
                    ' separator "X", j = 3, so the department is characters 1-2 and position
                    ' becomes 4. Otherwise the real separator is searched for after the department
                    ' width.
                    If InStr(1, strDdeSource.sepDepCom, "X") > 0 Then
                        j = Len(strDdeSource.departement) + Len(strDdeSource.sepDepCom)
                    Else
                        j = InStr(Len(strDdeSource.departement) + 1, refcad, strDdeSource.sepDepCom)
                    End If
                    champ = Mid$(refcad, position, j - position)
                    position = j + 1
                Else
                    champ = Mid$(refcad, position, Len(strDdeSource.departement))
                    position = position + Len(strDdeSource.departement)
                End If

                ' Shorter fields are zero-padded to the destination width through
                ' CompleterParZero. Longer or equal ones are copied unchanged.
                If Len(champ) < Len(strDdeDest.departement) Then
                    diff = Len(strDdeDest.departement)
                    chaine1 = CompleterParZero(champ, diff)
                Else
                    chaine1 = champ
                End If
            Else
                ' With no department in the source, the destination pattern text itself is
                ' emitted.
                chaine1 = strDdeDest.departement
            End If
        Else
            If strDdeSource.departement <> "" Then
                If strDdeSource.sepDepCom <> "" Then
                    If InStr(1, strDdeSource.sepDepCom, "X") > 0 Then
                        position = position + Len(strDdeSource.departement) + Len(strDdeSource.sepDepCom)
                    Else
                        position = InStr(position, refcad, strDdeSource.sepDepCom) + 1
                    End If
                Else
                    position = position + Len(strDdeSource.departement)
                End If
            End If
        End If

        'CODE commune
        If strDdeDest.sepDepCom <> "" Then
            If strDdeSource.sepDepCom <> "" Then
                ' With a fixed-width source separator, Len(strDdeDest.sepDepCom) characters
                ' actually present in refcad are copied instead of the destination's literal
                ' separator.
                If InStr(1, strDdeSource.sepDepCom, "X") > 0 Then
                    chaine1 = chaine1 & Mid(refcad, Len(strDdeSource.departement) + 1, Len(strDdeDest.sepDepCom))
                Else
                    chaine1 = chaine1 & strDdeDest.sepDepCom
                End If
            Else
                chaine1 = chaine1 & strDdeDest.sepDepCom
            End If
        End If

        If strDdeDest.commune <> "" Then
            If strDdeSource.commune <> "" Then
                If strDdeSource.sepComPref <> "" Then
                    j = InStr(position, refcad, strDdeSource.sepComPref)
                    champ = Mid$(refcad, position, j - position)
                    position = 1 + j
                Else
                    champ = Mid$(refcad, position, Len(strDdeSource.commune))
                    position = position + Len(strDdeSource.commune)
                End If

                If Len(champ) < Len(strDdeDest.commune) Then
                    diff = Len(strDdeDest.commune)
                    chaine1 = chaine1 & CompleterParZero(champ, diff)
                Else
                    chaine1 = chaine1 & champ
                End If
            Else
                chaine1 = chaine1 & strDdeDest.commune
            End If
        Else
            If strDdeSource.commune <> "" Then
                If strDdeSource.sepComPref <> "" Then
                    position = InStr(position, refcad, strDdeSource.sepComPref) + 1
                Else
                    position = position + Len(strDdeSource.commune)
                End If
            End If
        End If

        If strDdeDest.sepComPref <> "" Then
            chaine1 = chaine1 & strDdeDest.sepComPref
        End If

        'préfixe
        If strDdeSource.prefixe <> "" Then
            If strDdeSource.sepPrefSec <> "" Then
                ' A source prefix "XXX" with a space separator is optional. It is read only when
                ' refcad contains a space and has at least 11 characters. Otherwise the cursor
                ' stays put and the prefix is empty, or three spaces when the destination prefix
                ' is "BBB".
                If strDdeSource.sepPrefSec = " " And strDdeSource.prefixe = "XXX" Then
                    If InStr(1, refcad, " ") > 0 And Len(refcad) >= 11 Then
                        j = InStr(position, refcad, strDdeSource.sepPrefSec)
                        champ = Mid$(refcad, position, j - position)
                        position = 1 + j
                    Else
                        If strDdeDest.prefixe = "BBB" Then
                            champ = ("   ")
                        Else
                            champ = ("")
                        End If
                    End If

                Else
                    j = InStr(position, refcad, strDdeSource.sepPrefSec)
                    champ = Mid$(refcad, position, j - position)
                    position = 1 + j
                End If

            Else
                champ = Mid$(refcad, position, Len(strDdeSource.prefixe))
                position = position + Len(strDdeSource.prefixe)
            End If

            ' A destination without a prefix gets nothing here, since neither branch applies when
            ' its pattern is empty.
            If Len(champ) < Len(strDdeDest.prefixe) Then
                diff = Len(strDdeDest.prefixe)
                chaine1 = chaine1 & CompleterParZero(champ, diff)
            ElseIf strDdeDest.prefixe <> "" Then
                chaine1 = chaine1 & champ
            End If
        Else
            chaine1 = chaine1 & (strDdeDest.prefixe)
        End If

        'section
        If strDdeDest.sepPrefSec <> "" Then
            chaine1 = chaine1 & strDdeDest.sepPrefSec
        End If

        If strDdeSource.sepSecNum <> "" Then
            j = InStr(position, refcad, strDdeSource.sepSecNum)
            chaine1 = chaine1 & Mid(refcad, position, j - position)
            position = 1 + j
        Else
            ' Without a section/number separator, the section is inferred. One leading space is
            ' skipped, and a leading digit takes two characters. A non-digit followed by a digit
            ' is a one-letter section, preceded by a space for destination "BB". Anything else
            ' takes two characters. For example, "A123" yields section "A" and leaves the cursor
            ' on "123".
            If Mid(refcad, position, 1) = " " Then
                position = position + 1
            End If

            If IsNumeric(Mid(refcad, position, 1)) Then
                chaine1 = chaine1 & Mid(refcad, position, 2)
                position = position + 2
            ElseIf IsNumeric(Mid(refcad, position + 1, 1)) Then
                If strDdeDest.section = "BB" Then
                    chaine1 = chaine1 & " " & Mid(refcad, position, 1)
                    position = position + 1
                Else
                    chaine1 = chaine1 & Mid(refcad, position, 1)
                    position = position + 1
                End If
            Else
                chaine1 = chaine1 & Mid(refcad, position, 2)
                position = position + 2
            End If
        End If

        If strDdeDest.sepSecNum <> "" Then
            chaine1 = chaine1 & strDdeDest.sepSecNum
        End If

        'numéro
        i = Val(Mid(refcad, position))
        diff = Len(strDdeDest.Numero)

        Select Case diff
            Case 0
                chaine1 = chaine1 & (VB6.Format(i, ("#")))
            Case 1
                chaine1 = chaine1 & (VB6.Format((i), ("#")))
            Case 2
                chaine1 = chaine1 & (VB6.Format((i), ("0#")))
            Case 3
                chaine1 = chaine1 & (VB6.Format((i), ("0##")))
            Case 4
                chaine1 = chaine1 & (VB6.Format((i), ("0###")))
            Case 5
                chaine1 = chaine1 & (VB6.Format((i), ("0####")))
            Case Else
                chaine1 = chaine1 & Mid(refcad, position)
        End Select
        CreerReferenceCadastraleAutonome = chaine1
    End Function

    ''' <summary>
    ''' Reparses valeur with Val, so leading zeros and any text after the digits are lost ("A12"
    ''' gives 0). A pattern is then applied for widths 2 to 5. Widths 0 and 1 use "#", and any other
    ''' width returns valeur unchanged.
    ''' </summary>
    Private Function CompleterParZero(ByRef valeur As String, ByRef nbZero As Integer) As Object
        Dim k As Integer

        k = Val(valeur)

        Select Case nbZero
            Case 0
                CompleterParZero = (VB6.Format(Val(valeur), ("#")))
            Case 1
                CompleterParZero = (VB6.Format(Val(valeur), ("#")))
            Case 2
                CompleterParZero = (VB6.Format(Val(valeur), ("0#")))
            Case 3
                CompleterParZero = (VB6.Format(Val(valeur), ("0##")))
            Case 4
                CompleterParZero = (VB6.Format(Val(valeur), ("0###")))
            Case 5
                CompleterParZero = (VB6.Format(Val(valeur), ("0####")))
            Case Else
                CompleterParZero = valeur
        End Select
    End Function

End Module
