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

End Class
