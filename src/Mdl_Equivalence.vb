''' <summary>
''' Loads the V3 variable catalogue and the V2-to-V3 equivalence table from CSV files next to the
''' executable into shared module instances, then answers keyed lookups against them.
''' ChargerEquivalence must run before any lookup. The lookup functions trap a missing key with On
''' Error Resume Next and return an empty string or an empty array instead. Two helpers split a
''' backslash path into its folder and its file name.
''' </summary>
Module Mdl_Equivalence

    Public cv3 As New Catal_V3
    Public equ_v3 As New Equivalence_V3
    Public equ_V3V2 As Collection
    Public clserr As New ErreurTxt
    Public ClsErrEqui As New ErreurTxt
    Public ClsErrSubs As New ErreurTxt
    Public LancementCatPossible As Integer
    Public LancementEquPossible As Integer
    Public lst_nomv3 As Collection
    Private Const TF_CHAINE As Short = 1
    Private Const TF_ENTIER As Short = 2
    Private Const TF_REEL As Short = 3
    Private Const TF_DATE As Short = 4

    Public Sub ChargerEquivalence()
        'Chargement des equivalences
        ClsErrEqui = New ErreurTxt
        ' The catalogue is loaded first because the equivalence loader is given cv3. ClsErrEqui is
        ' recreated on each call, but clserr is not.
        LancementCatPossible = cv3.ChargerCatalogue_v3(My.Application.Info.DirectoryPath & "\Var_Catalogue_V3.csv", clserr)
        LancementEquPossible = equ_v3.ChargerEquivalence_v3(My.Application.Info.DirectoryPath & "\Var_Equiv_V2_V3.csv", cv3, ClsErrEqui)

    End Sub
    Public Function RechercherModeEquivalent(ByRef cle As String, ByRef equ_v3 As Equivalence_V3) As String
        On Error Resume Next
        RechercherModeEquivalent = equ_v3.VarEquiv(cle).Mode
        If Err.Number <> 0 Then
            RechercherModeEquivalent = ""
        End If
    End Function
    Public Function RechercherFormatAffichage(ByRef nom As String, ByRef cat_v3 As Catal_V3) As String
        On Error Resume Next
        Dim Result
        Result = cat_v3.CatV3(UCase(nom)).Fmt
        If Err.Number = 0 And Result <> "" Then
            RechercherFormatAffichage = Result
        Else
            RechercherFormatAffichage = ""
        End If
    End Function
    Public Function RechercherChampEquivalent(ByRef cle As String, ByRef equ_v3 As Equivalence_V3) As String()
        On Error Resume Next
        Dim Result
        Result = equ_v3.VarEquiv(cle).NomEquiv
        If Err.Number = 0 And Result <> "" Then
            RechercherChampEquivalent = Split(Result, " ")
        Else
            RechercherChampEquivalent = New String() {}
        End If
    End Function


    Public Function RechercherCleEquiv(ByRef nom As String, ByRef codemodele As String, ByRef equ_v3 As Equivalence_V3) As String
        On Error Resume Next
        ' Because nom is ByRef, a successful lookup replaces the caller's variable with the
        ' entry's stored name. A failed lookup leaves nom unchanged, so the "AA" fallback below
        ' still uses the original name. Example: nom "X" and codemodele "B2", with "X_B2" missing
        ' and "X_AA" present, returns "X_AA".
        nom = equ_v3.VarEquiv(nom & "_" & codemodele).nom
        If Err.Number = 0 Then
            RechercherCleEquiv = nom & "_" & codemodele
        Else
            If codemodele <> "AA" Then
                Err.Clear()
                nom = equ_v3.VarEquiv(nom & "_" & "AA").nom
                If Err.Number = 0 Then
                    RechercherCleEquiv = nom & "_" & "AA"
                Else
                    RechercherCleEquiv = ""
                End If

            Else
                RechercherCleEquiv = ""
            End If
        End If

    End Function
    Public Function RecRepertoire(ByRef nomcomplet As String) As String
        Dim Result As String = ""
        ' Scans from the end so the last backslash wins: "C:\a\b.txt" gives "C:\a", and a string
        ' with no backslash gives "".
        For i As Object = Len(nomcomplet) To 1 Step -1
            If Mid(nomcomplet, i, 1) = "\" Then
                Result = Left(nomcomplet, i - 1)
                Exit For
            End If
        Next
        RecRepertoire = Result
    End Function


    Public Function RecNomFichier(ByRef nomcomplet As String) As String
        Dim Result As String = nomcomplet
        ' Uses the same backward scan as RecRepertoire: "C:\a\b.txt" gives "b.txt", and without a
        ' backslash the whole input is returned.
        For i As Object = Len(nomcomplet) To 1 Step -1
            If Mid(nomcomplet, i, 1) = "\" Then
                Result = Right(nomcomplet, Len(nomcomplet) - i)
                Exit For
            End If
        Next
        RecNomFichier = Result
    End Function
End Module
