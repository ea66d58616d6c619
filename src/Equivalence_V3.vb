''' <summary>
''' Loads two semicolon-separated text files into keyed collections: variable equivalences into
''' VarEquiv and bookmark equivalences into SigEquiv. Each name is checked against a Catal_V3
''' catalogue, and every rejected or suspicious line is reported through ErreurTxt with its line
''' number. ChargerEquivalence_v3 runs both loads in order and derives the bookmark file's path from
''' the variable file's name. The field nbl is shared: whichever loader is running sets it, and the
''' Ajouter methods read it when they report a duplicate key. Each load replaces its collection, so
''' earlier entries are discarded.
''' </summary>
Friend Class Equivalence_V3
    Public VarEquiv As New Collection
    Public SigEquiv As New Collection
  Private VarAppFormatV3 As Short
  ''' <summary>
  ''' Current line number of the file being read, reset to 0 by each loader and included in every
  ''' error report.
  ''' </summary>
  Private nbl As Short

  Public Property AppFormatV3() As Short
    Get
      AppFormatV3 = VarAppFormatV3
    End Get
    Set(ByVal Value As Short)
      VarAppFormatV3 = Value
    End Set
  End Property

  Public Function ChargerEquivalence_v3(ByRef ficequiv As String, ByRef cv3 As Catal_V3, ByRef clserr As ErreurTxt) As Short
    On Error GoTo FINCHARGEMENT

    Dim j As Object
    Dim fic1 As Object
    Dim nomfic As Object
    Dim cr As String
    ' Both loads run only when the catalogue holds variables and bookmarks; otherwise nothing is
    ' read and the result stays 0.
    If cv3.CatV3.Count > 0 And cv3.SIGV3.Count > 0 Then
      j = ChargerVariableEquivalence_v3(ficequiv, cv3, clserr)
      ChargerEquivalence_v3 = j
      ' The part of the file name after "EQUIV" is appended to "SIG_", so a file named V3EQUIV.txt
      ' gives SIG_.txt in the same directory.
      cr = RecRepertoire(ficequiv) & "\SIG_" & Mid(RecNomFichier(ficequiv), InStr(RecNomFichier(ficequiv), "EQUIV") + 5)
      j = ChargerSignetEquivalence_v3(cr, cv3, clserr)
      ' A nonzero bookmark result overrides the variable result, so a 1 from either load survives.
      If j <> 0 Then ChargerEquivalence_v3 = j
    End If
CHARGEMENT_Ok____:
    Exit Function
FINCHARGEMENT:
    On Error Resume Next
    If fic1 > 0 Then
      FileClose()
    End If
    clserr.ErreurChargement(nbl & ";" & nomfic & ";;" & Err.Description)
    ChargerEquivalence_v3 = j
  End Function


  Public Function ChargerVariableEquivalence_v3(ByRef ficequiv As String, ByRef cv3 As Catal_V3, ByRef clserr As ErreurTxt) As Short
    On Error GoTo FINCHARGEMENT
    Dim LIGNEs As Object
    Dim cptnumligne As Integer
    Dim fic1 As Object
    Dim varEX As VariableEquiv_V3
    Dim i As Object
    Dim j As Object
    'index générique de variables
    Dim cle As String
    Dim chaine() As String
    Dim modeEX() As String
    Dim chaineapp() As String
    If cv3.CatV3.Count > 0 Then
      ReDim chaine(1)
      ' The line counter restarts here; the bookmark load resets it again for its own file.
      nbl = 0
      Me.VarEquiv = New Collection
      fic1 = FreeFile()
      FileOpen(fic1, ficequiv, OpenMode.Input)
      Do While Not EOF(fic1)
        LIGNEs = LineInput(fic1)
        nbl = nbl + 1

        chaineapp = Split(LIGNEs, ";")
        ' A valid line has at least three fields (name;equivalents;mode) with the first two
        ' non-empty.
        If UBound(chaineapp) > 1 AndAlso (chaineapp(0) <> "" And chaineapp(1) <> "") Then
          ' The optional fourth field holds space-separated codes, and a missing or empty field
          ' falls back to the single code "AA". For "X;A B;m;C1 C2", two entries are added with
          ' keys "X_C1" and "X_C2".
          If UBound(chaineapp) > 2 Then
            If chaineapp(3) <> "" Then
              chaine = Split(Trim(chaineapp(3)))
            Else
              chaine = New String() {"AA"}
            End If
          Else
            chaine = New String() {"AA"}
          End If

          For j = 0 To UBound(chaine)
            varEX = New VariableEquiv_V3
            varEX.nom = Trim(chaineapp(0))
            varEX.NomEquiv = Trim(chaineapp(1))
            varEX.Mode = LCase(Trim(chaineapp(2)))


            ' Several equivalents may be given, separated by spaces; each one missing from the
            ' catalogue is reported, but the entry is still added.
            modeEX = Split(varEX.NomEquiv)

            For i = 0 To UBound(modeEX)
              If cv3.Existe(modeEX(i)) = False Then
                cle = nbl & ";" & varEX.nom & ";" & modeEX(i) & ";n'est pas dans le catalogue V3"
                clserr.ErreurChargement(cle)
              End If
            Next

            ' The catalogue entry gets the name back only when there is exactly one equivalent.
            If UBound(modeEX) = 0 Then
              If cv3.Existe(modeEX(0)) = True Then
                cv3.CatV3(modeEX(0)).NomEX = varEX.nom
              End If
            End If

            varEX.Code = Trim(chaine(CInt(j)))

            If UBound(chaineapp) > 2 Then
              varEX.Mode = LCase(Trim(chaineapp(2)))
            End If

            cle = chaineapp(0) & "_" & chaine(CInt(j))
            ' A duplicate key is reported by AjouterEquivalence and skipped, and the load goes on.
            i = AjouterEquivalence(varEX, cle, clserr)
          Next
        Else
          cle = nbl & ";" & chaineapp(0) & ";; sans équivalence V3"
          clserr.ErreurChargement(cle)
          ' Only malformed lines set the result to 1; missing catalogue names and duplicates do
          ' not.
          cptnumligne = 1
        End If

      Loop
      FileClose(fic1)
      ChargerVariableEquivalence_v3 = cptnumligne
    Else
      ' Without catalogue variables the user is warned, the function returns 0, and VarEquiv keeps
      ' its old contents.
      MsgBox("il faut charger le catalogue", MsgBoxStyle.Critical)
    End If
CHARGEMENT_Ok____:
    Exit Function
FINCHARGEMENT:
    On Error Resume Next
    If fic1 > 0 Then
      FileClose()
    End If
    cle = nbl & ";" & chaineapp(0) & ";;" & Err.Description
    clserr.ErreurChargement(cle)
    ChargerVariableEquivalence_v3 = cptnumligne
  End Function

  Public Function ChargerSignetEquivalence_v3(ByRef ficequiv As String, ByRef cv3 As Catal_V3, ByRef clserr As ErreurTxt) As Short
    On Error GoTo FINCHARGEMENT
    Dim LIGNEs As Object
    Dim cptnumligne As Object
    Dim fic1 As Object
    Dim SigEX As SignetEquiv_V3
    Dim i As Object
    Dim cle As String
    Dim chaineapp() As String
    cptnumligne = 0
    If cv3.SIGV3.Count > 0 Then
      Dim chaine(1) As String
      nbl = 0
      Me.SigEquiv = New Collection
      fic1 = FreeFile()
      FileOpen(fic1, ficequiv, OpenMode.Input)
      Do While Not EOF(fic1)
        LIGNEs = LineInput(fic1)
        nbl = nbl + 1
        chaineapp = Split(LIGNEs, ";")
        ' A bookmark line needs at least two fields, name;V3 bookmark.
        If UBound(chaineapp) > 0 Then
          If chaineapp(0) <> "" And chaineapp(1) <> "" Then
            'la clé est le nom de la V2 ce que l'on cherche
            If cv3.ExisteSignet(Trim(chaineapp(1))) = True Then
              SigEX = New SignetEquiv_V3
              SigEX.nom = Trim(chaineapp(0))
              SigEX.NomEquiv = Trim(chaineapp(1))
              i = AjouterSignetEquivalence(SigEX, SigEX.nom, clserr)
            Else
              cle = nbl & ";" & chaineapp(0) & ";" & chaineapp(1) & "; n'est pas dans le catalogue des signets V3"
              clserr.ErreurChargement(cle)
              cptnumligne = 1
            End If
          Else
            cle = nbl & ";" & chaineapp(0) & ";; sans équivalence V3"
            clserr.ErreurChargement(cle)

            cptnumligne = 1
          End If
        Else
          ' A line without any semicolon is reported, but the result flag is not set.
          cle = nbl & ";" & chaineapp(0) & ";; sans équivalence V3"
          clserr.ErreurChargement(cle)
        End If
      Loop
      FileClose(fic1)
      ChargerSignetEquivalence_v3 = cptnumligne
    Else
      MsgBox("il faut charger le catalogue", MsgBoxStyle.Critical)
    End If

CHARGEMENT_Ok____:
    Exit Function
FINCHARGEMENT:
    On Error Resume Next
    If fic1 > 0 Then
      FileClose()
    End If
    cle = nbl & ";" & chaineapp(0) & ";;" & Err.Description
    clserr.ErreurChargement(cle)
    ChargerSignetEquivalence_v3 = cptnumligne
  End Function

  ''' <summary>
  ''' Collection.Add raises an error when the key already exists. The handler then reports the
  ''' duplicate and keeps the first entry. The result is never assigned, so callers always receive
  ''' 0.
  ''' </summary>
  Public Function AjouterEquivalence(ByVal vcou As VariableEquiv_V3, ByRef cle As String, ByRef clserr As ErreurTxt) As Short
    On Error GoTo FINERREUR
    VarEquiv.Add(vcou, cle)
    Exit Function

FINERREUR:
    On Error Resume Next
    clserr.ErreurChargement(nbl & ";" & vcou.nom & ";" & vcou.NomEquiv & ";équivalence en doublon")
  End Function

  Public Function AjouterSignetEquivalence(ByVal vcou As SignetEquiv_V3, ByRef cle As String, ByRef clserr As ErreurTxt) As Short
    On Error GoTo FINERREUR
    SigEquiv.Add(vcou, cle)
    Exit Function

FINERREUR:
    On Error Resume Next
    clserr.ErreurChargement(nbl & ";" & vcou.nom & ";" & vcou.NomEquiv & ";équivalence en doublon")
  End Function

End Class
