''' <summary>
''' Writes text to a randomly named file in the TEMP folder, then asks the DDE server stored as
''' "NEW" to load that file through DDE_LireThematiqueFichier. In parcel mode, each "VAL=" line has
''' its 15-character reference converted through DDE_Client before it is written, and empty lines
''' are dropped.
''' </summary>
Module DDE_Requeteur

    Public Sub DDE_Fichier(ByRef nomTheme As String, ByRef contenuFichier As String, Optional ByRef modeParcelle As Boolean = False)

        On Error GoTo L1

        Dim f As Integer
        Dim path As String
        Dim nom As String
        Dim c As Integer
        Dim resultat As Short
        Dim parcelle As String
        Dim parcelle_Ancien As String

        path = Environ("TEMP")
        Randomize(DateAndTime.Timer)
        ' Rnd lies in [0,1), so the name runs from 1.txt to 1000001.txt; for example, Rnd 0.25
        ' gives 250001.txt.
        nom = CStr(CInt(((1000000) * Rnd()) + 1)) & ".txt"
        If Right(path, 1) <> "\" Then
            path = path & "\" & nom
        Else
            path = path & nom
        End If

        f = FreeFile()

        FileOpen(f, path, OpenMode.Output)

        If modeParcelle = False Then
            PrintLine(f, contenuFichier)
        Else
            Dim tab() As String
            tab = Split(contenuFichier, vbCrLf)
            For c = 0 To UBound(tab)
                If Left(tab(c), 4) = "VAL=" Then
                    ' Takes characters 6 to 20; a line shorter than 20 characters yields fewer
                    ' than 15, and that line is commented out with ";" instead of converted.
                    parcelle = Mid(tab(c), 6, 15)
                    If Len(parcelle) <> 15 Then
                        tab(c) = ";" & tab(c)
                    Else
                        ' Passage au DLL
                        parcelle_Ancien = DDE_Client.DDE_CreerReferenceCadastraleAutonome(ColDDEServeur.Item("NEW"), ColDDEServeur.Item("DDCV3"), parcelle)
                        tab(c) = Replace(tab(c), parcelle, parcelle_Ancien)
                    End If
                End If
                ' fin modeparcelle
                If tab(c) <> "" Then PrintLine(f, tab(c))
            Next
        End If

        ' The file is closed before the server is asked to read it.
        FileClose(f)
        resultat = ColDDEServeur.Item("NEW").DDESRV_Executer("DDE_LireThematiqueFichier(" & path & ")", False, True)
        Exit Sub
        Resume Next
L1:
        MsgBox("Erreur DDE_Fichier " & Err.Description)
        FileClose(f)
        Exit Sub
        Resume Next
    End Sub

End Module
