Imports Prisalia

''' <summary>The DDC arrêtés (decrees), with Word as the editor.</summary>
<Collection("UI")>
Public Class ArreteTests
    Implements IDisposable

    Public Sub Dispose() Implements IDisposable.Dispose
        StopMainWindow()
    End Sub

    ' An arrêté is initialised (its fields and bookmarks answered), filled and opened; its PDF for
    ' an attachment holds the values.
    <Fact>
    Public Sub ArreteIsInitialisedFilledAndExported()
        Dim template As String = Path.Combine(Path.GetTempPath(), "arrete-" & Guid.NewGuid().ToString("N") & ".dot")
        File.WriteAllText(template, "Arrêté pour <field code="" MERGEFIELD NOM "">«NOM»</field>, <bookmark name=""ADRESSE"">ADRESSE</bookmark>.")
        Favourites("DDC", "DDC", "DDCñ" & Harness.Movie("DDCINSTR.swf", Invoke("DDC_Parametres", ""), Invoke("DDC_ArreteInitialiser", template),
            Invoke("DDC_ArreteOuvrir", "Dupont", "1 rue de Lyon", "x"), Invoke("DDC_ExportPdfAttFic")))

        StartMainWindow()

        WaitForLine("SetReturnValue: ", "<string>DDC_ArreteValeursChampsSignets</string>", "<string>NOM</string>", "<string>ADRESSE</string>")
        WaitForLine("SetReturnValue: ", "<string>DDC_ArreteOuvrir</string>", "<string>Dupont</string>", "<string>1 rue de Lyon</string>")
        Dim pdf As String = WaitForLine("SetReturnValue: ", "<string>DDC_ExportPdfAttFic</string>").Split({"<string>"}, StringSplitOptions.None)(2).Split("<"c)(0)
        Assert.Equal("Arrêté pour Dupont, 1 rue de Lyon.", Text.Encoding.UTF8.GetString(Convert.FromBase64String(pdf)).Trim())
    End Sub

    ' With Writer (TYPE_EDITEUR 4), an arrêté merged holds each bookmark's value once, in place.
    <Fact>
    Public Sub WriterArreteHoldsEachValueOnce()
        Dim template As String = Path.Combine(Path.GetTempPath(), "arrete-" & Guid.NewGuid().ToString("N") & ".ott")
        File.WriteAllText(template, "Arrêté pour <field name=""NOM"">NOM</field>, <bookmark name=""ADRESSE"">ADRESSE</bookmark> à <bookmark name=""VILLE"">VILLE</bookmark>.")
        Dim settings As String = String.Join(ChrW(&H160), {"0", "0", "0", "0", "EDITION", "TYPE_EDITEUR", "0", "0", "4"})
        Favourites("DDC", "DDC", "DDCñ" & Harness.Movie("DDCINSTR.swf", Invoke("DDC_Parametres", settings), Invoke("DDC_ArreteInitialiser", template),
            Invoke("DDC_ArreteOuvrir", "Martin", "2 rue de Paris" & ChrW(&H160) & "Lyon", "x")))

        StartMainWindow()

        WaitForLine("SetReturnValue: ", "<string>DDC_ArreteOuvrir</string>", "<string>Martin</string>")
        Assert.Equal("Arrêté pour Martin, 2 rue de Paris à Lyon.", OnUi(Function() CStr(com.sun.star.Desktop.Current.CurrentComponent.Text.getString())))
    End Sub

    ' An arrêté given as RTF with V2 merge fields and bookmark: with the V3 catalogue and the
    ' equivalences beside the program, its fields and bookmark take their V3 names (an EL_ field
    ' becomes DS_ and the rest of its name); a bookmark without equivalence keeps its name.
    <Fact>
    Public Sub V2ArreteIsConvertedToV3()
        Dim folder As String = My.Application.Info.DirectoryPath
        Dim files As New Dictionary(Of String, String) From {
            {"Var_Catalogue_V3.csv", "CHAMP;ECRAN;CODE;LIBELLE;TYPE;LG;UNITE;DEC" & vbCrLf & "NOM_DEMANDEUR;E1;C1;Nom du demandeur;VARCHAR2;30;;0"},
            {"SIG_Catalogue_V3.csv", "SIGNET" & vbCrLf & "ADRESSE_V3"},
            {"Var_Equiv_V2_V3.csv", "NOM;NOM_DEMANDEUR;c"},
            {"SIG_Equiv_V2_V3.csv", "ADRESSE;ADRESSE_V3"}}
        For Each f As KeyValuePair(Of String, String) In files
            File.WriteAllText(Path.Combine(folder, f.Key), f.Value)
        Next
        ' The errors of earlier loads in this process are forgotten, as at a program's start.
        clserr = New ErreurTxt
        Dim field = Function(name As String) "{\field{\*\fldinst MERGEFIELD " & name & " }{\fldrslt \'ab" & name & "\'bb}}"
        Dim rtf As String = "{\rtf1\ansi Arr\'eat\'e9 pour " & field("NOM") & ", " & field("EL_SURFACE") & ", {\*\bkmkstart ADRESSE}ADRESSE{\*\bkmkend ADRESSE}, {\*\bkmkstart VILLE}VILLE{\*\bkmkend VILLE}.\par}"
        Favourites("DDC", "DDC", "DDCñ" & Harness.Movie("DDCINSTR.swf", Invoke("DDC_Parametres", ""), Invoke("DDC_ArreteChargerRTF", rtf, "modele")))
        Try
            StartMainWindow()

            WaitForLine("SetReturnValue: ", "<string>DDC_ArreteValeursChampsSignets</string>", "<string>NOM_DEMANDEUR" & ChrW(&H160) & "DS_SURFACE</string>", "<string>ADRESSE_V3" & ChrW(&H160) & "VILLE</string>")
        Finally
            For Each f As String In files.Keys
                File.Delete(Path.Combine(folder, f))
            Next
        End Try
    End Sub

End Class
