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

        Dim reply As String = WaitForLine("CallFunction: ", "name=""Mailmerge""", "<string>0</string>", "lettre.doc")
        Dim letter As String = reply.Split({"<string>"}, StringSplitOptions.None)(2).Split(","c)(0)
        Assert.EndsWith("lettre.doc", letter)
        Assert.Equal("Bonjour Jeanne Dupont," & Environment.NewLine & "de Paris, le 1er mai.", File.ReadAllText(letter).TrimEnd())
    End Sub

    Private Shared ReadOnly o As Char = ChrW(&HF2)

    ' A template made for the test; the movie's requests after SetWriter 0 and opening it.
    Private template As String

    Private Function WordMovie(ByVal ParamArray requests() As String) As String
        Dim folder As String = Path.Combine(Path.GetTempPath(), "modeles-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        template = "modele" & Guid.NewGuid().ToString("N") & ".dot"
        template = Path.Combine(folder, template)
        File.WriteAllText(template, "Bonjour <field code="" MERGEFIELD nom "">«nom»</field>, de <bookmark name=""ville"">VILLE</bookmark>.")
        Return Harness.Movie("TorririaFlexConnect.swf",
            {"<invoke name=""SetWriter"" returntype=""xml""><arguments><number>0</number></arguments></invoke>", Invoke("OpenDocFromPath", template)}.Concat(requests).ToArray())
    End Function

    ' The path given back by the reply to that request.
    Private Function ReplyPath(ByVal request As String, ByVal ParamArray parts() As String) As String
        Dim reply As String = WaitForLine({"CallFunction: ", "name=""" & request & """", "<string>0</string>"}.Concat(parts).ToArray())
        Return reply.Split({"<string>"}, StringSplitOptions.None)(2).Split(","c)(0)
    End Function

    ' Records separated by ø: one copy of the template for each.
    <Fact>
    Public Sub MultipleMergeGivesOneCopyPerRecord()
        Favourites(Nothing, "Connecteur", "FlexConnectñ" & WordMovie(
            Invoke("LoadMultipleFieldsAndBookmarks", "nom" & o & "TEXTE" & o & "Dupont" & ChrW(&HF8) & "nom" & o & "TEXTE" & o & "Martin",
                                                      "ville" & o & "TEXTE" & o & "Paris" & ChrW(&HF8) & "ville" & o & "TEXTE" & o & "Lyon"),
            "<invoke name=""MultipleMailMerge"" returntype=""xml""><arguments><number>0</number><true/></arguments></invoke>"))

        StartMainWindow()

        Dim copies As String() = File.ReadAllText(ReplyPath("MultipleMailMerge", Path.GetFileNameWithoutExtension(template))).Trim().Split(ChrW(12))
        Assert.Equal({"Bonjour Dupont, de Paris.", "Bonjour Martin, de Lyon."}, copies.Select(Function(c) c.Trim()))
    End Sub

    ' Bookmarks and merge fields are inserted, reached and listed.
    <Fact>
    Public Sub BookmarksAndMergeFieldsAreInsertedReachedAndListed()
        Favourites(Nothing, "Connecteur", "FlexConnectñ" & WordMovie(
            Invoke("InsertBookmark", "signet2"), Invoke("GoToBookmark", "signet2"), Invoke("GoToBookmark", "absent"),
            Invoke("InsertMergeField", "champ2"), Invoke("GoToMergeField", "champ2"),
            Invoke("GetBookmarks"), Invoke("GetMergeFields")))

        StartMainWindow()

        WaitForLine("name=""GoToBookmark""", "<string>0</string><string>signet2</string>")
        WaitForLine("name=""GoToBookmark""", "<string>0</string><string>false</string>")
        WaitForLine("name=""GoToMergeField""", "<string>0</string><string>champ2</string>")
        Dim bookmarks As String = WaitForLine("name=""GetBookmarks""", "<string>0</string>", "signet2").Split({"<string>"}, StringSplitOptions.None)(2).Split("<"c)(0)
        Assert.Equal({"signet2", "ville"}, bookmarks.Split(","c).OrderBy(Function(b) b))
        Dim fields As String = WaitForLine("name=""GetMergeFields""", "<string>0</string>", "champ2").Split({"<string>"}, StringSplitOptions.None)(2).Split("<"c)(0)
        Assert.Equal({"champ2", "nom"}, fields.Split(","c).OrderBy(Function(f) f))
    End Sub

    ' The document exported to PDF, saved under a path and printed (here to a file in TEMP) holds
    ' the merged text.
    <Fact>
    Public Sub PdfSaveAndPrintHoldTheDocument()
        Dim saved As String = Path.Combine(Path.GetTempPath(), "copie-" & Guid.NewGuid().ToString("N") & ".doc")
        Favourites(Nothing, "Connecteur", "FlexConnectñ" & WordMovie(
            Invoke("LoadMultipleFieldsAndBookmarks", "nom" & o & "TEXTE" & o & "Dupont", "ville" & o & "TEXTE" & o & "Paris"),
            "<invoke name=""Mailmerge"" returntype=""xml""><arguments><false/><false/></arguments></invoke>",
            "<invoke name=""ExportDocToPdf"" returntype=""xml""><arguments><false/><false/></arguments></invoke>",
            "<invoke name=""SaveDoc"" returntype=""xml""><arguments><string>" & saved & "</string><true/></arguments></invoke>",
            "<invoke name=""PrintDoc"" returntype=""xml""><arguments><number>2</number></arguments></invoke>"))

        StartMainWindow()

        ' The merged letter is a new document, which the PDF is named after.
        Assert.Equal("Bonjour Dupont, de Paris.", File.ReadAllText(ReplyPath("ExportDocToPdf", ".pdf")).Trim())
        WaitForLine("name=""SaveDoc""", "<string>0</string><true/>")
        Assert.Equal("Bonjour Dupont, de Paris.", File.ReadAllText(saved).Trim())
        WaitForLine("name=""PrintDoc""", "<string>0</string><true/>")
        Dim printed As String = Directory.GetFiles(Path.GetTempPath(), "Word-PrintOut-*.txt").OrderBy(Function(f) File.GetLastWriteTime(f)).Last()
        Assert.Equal("Imprimante : Imprimante, copies : 2" & Environment.NewLine & "Bonjour Dupont, de Paris.", File.ReadAllText(printed).Trim())
    End Sub

End Class
