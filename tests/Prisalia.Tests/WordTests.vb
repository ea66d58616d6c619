Imports Prisalia

''' <summary>The connector's document functions with Word as the writer.</summary>
<Collection("UI")>
Public Class WordTests
    Implements IDisposable

    Public Sub Dispose() Implements IDisposable.Dispose
        StopMainWindow()
    End Sub

    ' The connector's movie chooses Word, opens a template, loads field and bookmark values and
    ' merges: the letter it gets back holds the values.
    <Fact>
    Public Sub MergeGivesALetterHoldingTheValues()
        Dim folder As String = Path.Combine(Path.GetTempPath(), "modeles-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Dim template As String = Path.Combine(folder, "lettre.dot")
        File.WriteAllText(template, "Bonjour <field code="" MERGEFIELD prenom "">«prenom»</field> <field code="" MERGEFIELD nom "">«nom»</field>," & vbLf &
                                    "de <bookmark name=""ville"">VILLE</bookmark>, le <bookmark name=""date"">DATE</bookmark>.")
        Dim o As Char = ChrW(&HF2)
        Dim movie As String = Harness.Movie("TorririaFlexConnect.swf",
            "<invoke name=""SetWriter"" returntype=""xml""><arguments><number>0</number></arguments></invoke>",
            Invoke("OpenDocFromPath", template),
            Invoke("LoadMultipleFieldsAndBookmarks", "prenom" & o & "TEXTE" & o & "Jeanne" & "ñ" & "nom" & o & "TEXTE" & o & "Dupont",
                                                      "ville" & o & "TEXTE" & o & "Paris" & "ñ" & "date" & o & "TEXTE" & o & "1er mai"),
            "<invoke name=""Mailmerge"" returntype=""xml""><arguments><false/><true/></arguments></invoke>")
        Favourites(Nothing, "Connecteur", "FlexConnectñ" & movie)

        StartMainWindow()

        Dim reply As String = WaitForLine("CallFunction: ", "name=""Mailmerge""", "<string>0</string>")
        Dim letter As String = reply.Split({"<string>"}, StringSplitOptions.None)(2).Split(","c)(0)
        Assert.EndsWith("lettre.doc", letter)
        Assert.Equal("Bonjour Jeanne Dupont," & Environment.NewLine & "de Paris, le 1er mai.", File.ReadAllText(letter).TrimEnd())
    End Sub

End Class
