Imports Prisalia

''' <summary>The connector's document functions with Word as the writer.</summary>
<Collection("UI")>
Public Class WordTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit disposes the class after each test, so every test here that called StartMainWindow has
    ''' StopMainWindow run once it ends, whether it passed or failed.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        StopMainWindow()
    End Sub

    ' The connector's movie chooses Word, opens a template, loads field and bookmark values and
    ' merges: the letter it gets back holds the values.
    <Fact>
    Public Sub MergeGivesALetterHoldingTheValues()
        ' A GUID-named folder lets the template keep the fixed name lettre.dot in every run
        ' without meeting files left by an earlier run.
        Dim folder As String = Path.Combine(Path.GetTempPath(), "modeles-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Dim template As String = Path.Combine(folder, "lettre.dot")
        ' The template is plain text in which a MERGEFIELD field and a named bookmark mark what
        ' the merge fills; the vbLf between its two lines is read back as Environment.NewLine in
        ' the assert below.
        File.WriteAllText(template, "Bonjour <field code="" MERGEFIELD prenom "">«prenom»</field> <field code="" MERGEFIELD nom "">«nom»</field>," & vbLf &
                                    "de <bookmark name=""ville"">VILLE</bookmark>, le <bookmark name=""date"">DATE</bookmark>.")
        ' Inside one value, ò (U+00F2) separates name, kind and value, and ñ separates one item
        ' from the next.
        Dim o As Char = ChrW(&HF2)
        ' Requests run in this order: SetWriter 0, the template, the values, then Mailmerge; the
        ' first LoadMultipleFieldsAndBookmarks argument carries the merge fields prenom and nom,
        ' and the second the bookmarks ville and date.
        Dim movie As String = Harness.Movie("TorririaFlexConnect.swf",
            "<invoke name=""SetWriter"" returntype=""xml""><arguments><number>0</number></arguments></invoke>",
            Invoke("OpenDocFromPath", template),
            Invoke("LoadMultipleFieldsAndBookmarks", "prenom" & o & "TEXTE" & o & "Jeanne" & "ñ" & "nom" & o & "TEXTE" & o & "Dupont",
                                                      "ville" & o & "TEXTE" & o & "Paris" & "ñ" & "date" & o & "TEXTE" & o & "1er mai"),
            "<invoke name=""Mailmerge"" returntype=""xml""><arguments><false/><true/></arguments></invoke>")
        ' Registered before StartMainWindow, because the movie's requests come from the program's
        ' start.
        Favourites(Nothing, "Connecteur", "FlexConnectñ" & movie)

        StartMainWindow()

        ' The reply sought carries the Mailmerge name, the success code "0" and the letter's file
        ' name.
        Dim reply As String = WaitForLine("CallFunction: ", "name=""Mailmerge""", "<string>0</string>", "lettre.doc")
        ' Splitting on "<string>" gives the text before the first tag, then "0</string>…", then
        ' the path; a comma follows the path in the reply, so cutting at the first comma leaves
        ' only the path.
        Dim letter As String = reply.Split({"<string>"}, StringSplitOptions.None)(2).Split(","c)(0)
        Assert.EndsWith("lettre.doc", letter)
        ' Both fields and bookmarks are replaced by their values and their markup is gone; TrimEnd
        ' drops any trailing line end.
        Assert.Equal("Bonjour Jeanne Dupont," & Environment.NewLine & "de Paris, le 1er mai.", File.ReadAllText(letter).TrimEnd())
    End Sub

    ''' <summary>
    ''' The ò separator for the tests below; the first test declares its own local with the same
    ''' value.
    ''' </summary>
    Private Shared ReadOnly o As Char = ChrW(&HF2)

    ' A template made for the test; the movie's requests after SetWriter 0 and opening it.
    Private template As String

    ''' <summary>
    ''' Writes a fresh template holding one field, nom, and one bookmark, ville, then puts SetWriter
    ''' 0 and OpenDocFromPath ahead of the given requests. It sets the template field, which callers
    ''' read after Favourites, so it must run before ReplyPath is given the template's name.
    ''' </summary>
    Private Function WordMovie(ByVal ParamArray requests() As String) As String
        Dim folder As String = Path.Combine(Path.GetTempPath(), "modeles-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        ' The file name carries its own GUID, so a test can pick its reply out by the template's
        ' name alone.
        template = "modele" & Guid.NewGuid().ToString("N") & ".dot"
        template = Path.Combine(folder, template)
        File.WriteAllText(template, "Bonjour <field code="" MERGEFIELD nom "">«nom»</field>, de <bookmark name=""ville"">VILLE</bookmark>.")
        ' The two setup requests stay first, and the caller's requests follow in their given
        ' order, all passed as one array.
        Return Harness.Movie("TorririaFlexConnect.swf",
            {"<invoke name=""SetWriter"" returntype=""xml""><arguments><number>0</number></arguments></invoke>", Invoke("OpenDocFromPath", template)}.Concat(requests).ToArray())
    End Function

    ' The path given back by the reply to that request.
    Private Function ReplyPath(ByVal request As String, ByVal ParamArray parts() As String) As String
        ' Waits on a CallFunction reply naming the request with code "0" that also holds each
        ' extra part; for example, ReplyPath("Mailmerge", "regles.doc") needs that file name in
        ' the reply.
        Dim reply As String = WaitForLine({"CallFunction: ", "name=""" & request & """", "<string>0</string>"}.Concat(parts).ToArray())
        ' Same cut as in the first test: the third piece after "<string>", up to the first comma.
        Return reply.Split({"<string>"}, StringSplitOptions.None)(2).Split(","c)(0)
    End Function

    ' Records separated by ø: one copy of the template for each.
    <Fact>
    Public Sub MultipleMergeGivesOneCopyPerRecord()
        ' ø (U+00F8) separates records, so Dupont goes with Paris and Martin with Lyon, the fields
        ' and the bookmarks paired record by record.
        Favourites(Nothing, "Connecteur", "FlexConnectñ" & WordMovie(
            Invoke("LoadMultipleFieldsAndBookmarks", "nom" & o & "TEXTE" & o & "Dupont" & ChrW(&HF8) & "nom" & o & "TEXTE" & o & "Martin",
                                                      "ville" & o & "TEXTE" & o & "Paris" & ChrW(&HF8) & "ville" & o & "TEXTE" & o & "Lyon"),
            "<invoke name=""MultipleMailMerge"" returntype=""xml""><arguments><number>0</number><true/></arguments></invoke>"))

        StartMainWindow()

        ' The result file holds one copy per record, separated by form feeds (ChrW(12)); the outer
        ' Trim drops line ends before the first copy and after the last.
        Dim copies As String() = File.ReadAllText(ReplyPath("MultipleMailMerge", Path.GetFileNameWithoutExtension(template))).Trim().Split(ChrW(12))
        ' Each copy is trimmed before the compare, so line ends next to the separators do not
        ' count.
        Assert.Equal({"Bonjour Dupont, de Paris.", "Bonjour Martin, de Lyon."}, copies.Select(Function(c) c.Trim()))
    End Sub

    ' Bookmarks and merge fields are inserted, reached and listed; a file that cannot be opened has
    ' none to list and leaves the document open.
    <Fact>
    Public Sub BookmarksAndMergeFieldsAreInsertedReachedAndListed()
        ' The order matters: signet2 and champ2 are inserted before they are reached, "absent" is
        ' never inserted, and GetBookmarks on a missing file comes before GetBookmarks on the open
        ' document.
        Favourites(Nothing, "Connecteur", "FlexConnectñ" & WordMovie(
            Invoke("InsertBookmark", "signet2"), Invoke("GoToBookmark", "signet2"), Invoke("GoToBookmark", "absent"),
            Invoke("InsertMergeField", "champ2"), Invoke("GoToMergeField", "champ2"),
            Invoke("GetBookmarks", Path.Combine(Path.GetTempPath(), "absent.dot")), Invoke("GetBookmarks"), Invoke("GetMergeFields")))

        StartMainWindow()

        ' A bookmark that is found comes back by name with code "0".
        WaitForLine("name=""GoToBookmark""", "<string>0</string><string>signet2</string>")
        ' A missing bookmark is still code "0", but answered "false".
        WaitForLine("name=""GoToBookmark""", "<string>0</string><string>false</string>")
        WaitForLine("name=""GoToMergeField""", "<string>0</string><string>champ2</string>")
        ' The missing file is answered "false"; the next two requests still list the open
        ' document.
        WaitForLine("name=""GetBookmarks""", "<string>0</string><string>false</string>")
        ' This list is cut at "<" rather than at a comma, because the names inside it are
        ' comma-separated; it holds the template's ville and the inserted signet2.
        Dim bookmarks As String = WaitForLine("name=""GetBookmarks""", "<string>0</string>", "signet2").Split({"<string>"}, StringSplitOptions.None)(2).Split("<"c)(0)
        ' The names are sorted, so only the set is checked, not the reply's order.
        Assert.Equal({"signet2", "ville"}, bookmarks.Split(","c).OrderBy(Function(b) b))
        Dim fields As String = WaitForLine("name=""GetMergeFields""", "<string>0</string>", "champ2").Split({"<string>"}, StringSplitOptions.None)(2).Split("<"c)(0)
        Assert.Equal({"champ2", "nom"}, fields.Split(","c).OrderBy(Function(f) f))
    End Sub

    ' The document exported to PDF, saved under a path and printed (here to a file in TEMP) holds
    ' the merged text.
    <Fact>
    Public Sub PdfSaveAndPrintHoldTheDocument()
        ' The SaveDoc target in TEMP, made unique by a GUID.
        Dim saved As String = Path.Combine(Path.GetTempPath(), "copie-" & Guid.NewGuid().ToString("N") & ".doc")
        Favourites(Nothing, "Connecteur", "FlexConnectñ" & WordMovie(
            Invoke("LoadMultipleFieldsAndBookmarks", "nom" & o & "TEXTE" & o & "Dupont", "ville" & o & "TEXTE" & o & "Paris"),
            "<invoke name=""Mailmerge"" returntype=""xml""><arguments><false/><false/></arguments></invoke>",
            "<invoke name=""ExportDocToPdf"" returntype=""xml""><arguments><false/><false/></arguments></invoke>",
            "<invoke name=""SaveDoc"" returntype=""xml""><arguments><string>" & saved & "</string><true/></arguments></invoke>",
            "<invoke name=""PrintDoc"" returntype=""xml""><arguments><number>2</number></arguments></invoke>"))

        StartMainWindow()

        ' The merged letter is a new document, which the PDF is named after.
        Assert.Equal("Bonjour Dupont, de Paris.", File.ReadAllText(ReplyPath("ExportDocToPdf", "Lettres types")).Trim())
        ' SaveDoc answers with code "0" and then <true/>.
        WaitForLine("name=""SaveDoc""", "<string>0</string><true/>")
        Assert.Equal("Bonjour Dupont, de Paris.", File.ReadAllText(saved).Trim())
        WaitForLine("name=""PrintDoc""", "<string>0</string><true/>")
        ' The printout's name is not in the reply, so it is taken as the newest
        ' Word-PrintOut-*.txt in TEMP by write time.
        Dim printed As String = Directory.GetFiles(Path.GetTempPath(), "Word-PrintOut-*.txt").OrderBy(Function(f) File.GetLastWriteTime(f)).Last()
        ' The first line gives the printer and the copy count, 2 as PrintDoc asked.
        Assert.Equal("Imprimante : Imprimante, copies : 2" & Environment.NewLine & "Bonjour Dupont, de Paris.", File.ReadAllText(printed).Trim())
    End Sub

    ' The merge rules: escape tokens in values, a bookmark value going to every "<id>__suffix"
    ' bookmark, lines of text, a table's rows, an image and a document line of HTML.
    <Fact>
    Public Sub MergeRulesFillEveryKindOfBookmark()
        Dim folder As String = Path.Combine(Path.GetTempPath(), "modeles-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        template = Path.Combine(folder, "regles.dot")
        ' ville and ville__bis both take the value for ville; liste opens a table row, and plan
        ' and annexe share one line separated by "|".
        File.WriteAllText(template, "<field code="" MERGEFIELD nom "">«nom»</field> habite <bookmark name=""ville"">VILLE</bookmark> (<bookmark name=""ville__bis"">VILLE</bookmark>)." & vbLf &
                                    "<bookmark name=""note"">NOTE</bookmark>" & vbLf &
                                    "<table><bookmark name=""liste"">Nom</bookmark>" & vbTab & "Ville</table>" & vbLf &
                                    "<bookmark name=""plan"">PLAN</bookmark>|<bookmark name=""annexe"">ANNEXE</bookmark>")
        ' Only the .png picture reference is checked, so a few bytes stand in for the image.
        Dim image As String = Convert.ToBase64String({137, 80, 78, 71})
        ' Each item is name ò kind ò value: TEXTE with escape tokens and line breaks, TABLEAU with
        ' rows split by vbLf and columns by tab, IMAGE as "png_" plus Base64, and DOCUMENT as "4?"
        ' followed by HTML.
        Dim bookmarks As String = String.Join("ñ", "villeòTEXTEòParis", "noteòTEXTEòa{OPERISFRAMEWORK_O_GRAVE}b{OPERISFRAMEWORK_CRLF}c" & vbLf & "d",
                                              "listeòTABLEAUòDupont" & vbTab & "Paris" & vbLf & "Martin" & vbTab & "Lyon", "planòIMAGEòpng_" & image,
                                              "annexeòDOCUMENTò4?<p>Texte <b>gras</b></p>")
        Favourites(Nothing, "Connecteur", "FlexConnectñ" & Harness.Movie("TorririaFlexConnect.swf",
            "<invoke name=""SetWriter"" returntype=""xml""><arguments><number>0</number></arguments></invoke>", Invoke("OpenDocFromPath", template),
            Invoke("LoadMultipleFieldsAndBookmarks", "nomòTEXTEòDupont{OPERISFRAMEWORK_N_TILDE}fils", bookmarks),
            "<invoke name=""Mailmerge"" returntype=""xml""><arguments><false/><true/></arguments></invoke>"))

        StartMainWindow()

        Dim letter As String() = File.ReadAllText(ReplyPath("Mailmerge", "regles.doc")).Split({Environment.NewLine}, StringSplitOptions.None)
        ' {OPERISFRAMEWORK_N_TILDE} in the field value comes out as ñ, and the ville value fills
        ' ville__bis as well.
        Assert.Equal("Dupontñfils habite Paris (Paris).", letter(0))
        ' {OPERISFRAMEWORK_O_GRAVE} becomes ò, and both {OPERISFRAMEWORK_CRLF} and a plain vbLf
        ' start a new line: "aòb", "c", "d".
        Assert.Equal({"aòb", "c", "d"}, letter.Skip(1).Take(3))
        ' The header row stays as it was, and one row per table line follows it inside the table.
        Assert.Equal({"<table>Nom" & vbTab & "Ville", "Dupont" & vbTab & "Paris", "Martin" & vbTab & "Lyon</table>"}, letter.Skip(4).Take(3))
        ' The image becomes a picture element pointing at a .png file; after "|", the HTML comes
        ' out as text with its tags dropped.
        Assert.Matches("^<picture file=""[^""]*\.png""/>\|Texte gras", letter(7))
    End Sub

    ' Opened from Base64, the document comes back in Base64 with what was inserted; a path is
    ' taken as a file in Windows forms alone (X:\ or \\), so TEMP is given as \\tmp\….
    <Fact>
    Public Sub OpenedFromBase64ComesBackInBase64()
        ' The real TEMP is kept so it can be put back in Finally.
        Dim temp As String = Environ("TEMP")
        ' For example, "/tmp" becomes "\\tmp": forward slashes turn into backslashes and one more
        ' leading backslash is added.
        Environment.SetEnvironmentVariable("TEMP", "\" & temp.Replace("/", "\"))
        Try
            Dim content As String = Convert.ToBase64String(Text.Encoding.UTF8.GetBytes("Bonjour <bookmark name=""nom"">NOM</bookmark>."))
            Favourites(Nothing, "Connecteur", "FlexConnectñ" & Harness.Movie("TorririaFlexConnect.swf",
                "<invoke name=""SetWriter"" returntype=""xml""><arguments><number>0</number></arguments></invoke>",
                Invoke("OpenDocFromBase64", content, "courrier.dot"), Invoke("InsertText", "Madame, "), Invoke("GetBase64")))

            StartMainWindow()

            ' The opened copy is the new TEMP, then "\courrier", then digits, then ".dot";
            ' Regex.Escape keeps the backslashes literal.
            Assert.Matches("^" & Text.RegularExpressions.Regex.Escape("\" & temp.Replace("/", "\") & "\courrier") & "\d+\.dot$", ReplyPath("OpenDocFromBase64", "courrier", ".dot"))
            Dim reply As String = WaitForLine("name=""GetBase64""", "<string>0</string>", ".dot")
            Dim base64 As String = reply.Split({"<string>"}, StringSplitOptions.None)(2).Split(","c)(0)
            ' InsertText put "Madame, " at the cursor, which is the start of the opened document.
            Assert.Equal("Madame, Bonjour <bookmark name=""nom"">NOM</bookmark>.", Text.Encoding.UTF8.GetString(Convert.FromBase64String(base64)).Trim())
        Finally
            ' Restored even when an assert fails, so later tests see the real TEMP.
            Environment.SetEnvironmentVariable("TEMP", temp)
        End Try
    End Sub

    ' Text, RTF (plain and in Base64), HTML, a file and an image are inserted where the cursor is.
    <Fact>
    Public Sub TextRtfHtmlFileAndImageAreInserted()
        Dim saved As String = Path.Combine(Path.GetTempPath(), "insertions-" & Guid.NewGuid().ToString("N") & ".doc")
        Dim included As String = Path.Combine(Path.GetTempPath(), "inclus-" & Guid.NewGuid().ToString("N") & ".txt")
        File.WriteAllText(included, "[fichier]")
        ' The \'e9 escapes are expected to come out as é in the saved text.
        Dim rtf As String = "{\rtf1\ansi{\fonttbl{\f0 Arial;}}\f0 [rtf \'e9t\'e9]}"
        Favourites(Nothing, "Connecteur", "FlexConnectñ" & WordMovie(
            Invoke("InsertText", "[texte]"), Invoke("InsertTextRTF", rtf),
            Invoke("InsertTextRTFBase64", "rtf_" & Convert.ToBase64String(Text.Encoding.ASCII.GetBytes("{\rtf1 [base64]}"))),
            Invoke("InsertTextHTML", "<p>[html &amp; <i>gras</i>]</p>"), Invoke("InsertFile", included),
            Invoke("InsertImageBase64", Convert.ToBase64String({71, 73, 70}), "gif"),
            "<invoke name=""SaveDoc"" returntype=""xml""><arguments><string>" & saved & "</string><true/></arguments></invoke>"))

        StartMainWindow()

        ' The SaveDoc reply is not awaited, so the test waits for the file to appear.
        WaitFor(Function() File.Exists(saved), saved)
        ' The insertions appear in request order, all before the template's "Bonjour", with the
        ' GIF as a picture element.
        Assert.Matches("^\[texte\]\[rtf été\]\[base64\]\[html & gras\]\[fichier\]<picture file=""[^""]*\.gif""/>Bonjour ", File.ReadAllText(saved))
    End Sub

    ' A report with breaks: the header, then for each value of the break field its break part and
    ' a body line for each of its records, then the footer.
    <Fact>
    Public Sub ReportWithBreaksGroupsTheRecords()
        Dim folder As String = Path.Combine(Path.GetTempPath(), "modeles-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        template = Path.Combine(folder, "rapport.dot")
        ' The bookmarks cut the template into parts: the header comes before
        ' RAPPORT_DEBUT_RUPTURE, the break part sits between the RUPTURE pair, the body line
        ' between the RAPPORT pair, and the footer after RAPPORT_FIN_RAPPORT.
        File.WriteAllText(template, "Rapport <field code="" MERGEFIELD titre "">«titre»</field>" & vbLf &
                                    "<bookmark name=""RAPPORT_DEBUT_RUPTURE"">RAPPORT_DEBUT_RUPTURE</bookmark>Ville <field code="" MERGEFIELD ville "">«ville»</field>" & vbLf &
                                    "<bookmark name=""RAPPORT_FIN_RUPTURE"">RAPPORT_FIN_RUPTURE</bookmark><bookmark name=""RAPPORT_DEBUT_RAPPORT"">RAPPORT_DEBUT_RAPPORT</bookmark>- <field code="" MERGEFIELD nom "">«nom»</field>" & vbLf &
                                    "<bookmark name=""RAPPORT_FIN_RAPPORT"">RAPPORT_FIN_RAPPORT</bookmark>Fin <field code="" MERGEFIELD titre "">«titre»</field>")
        ' Builds one record's ñ-joined items; titre stays the same while ville and nom vary.
        Dim record = Function(ville As String, nom As String) String.Join("ñ", "titreòTEXTEòCourriers", "villeòTEXTEò" & ville, "nomòTEXTEò" & nom)
        ' Three records joined by ø, with ville as the break field: Paris twice and then Lyon, so
        ' two break parts are expected.
        Favourites(Nothing, "Connecteur", "FlexConnectñ" & Harness.Movie("TorririaFlexConnect.swf",
            "<invoke name=""SetWriter"" returntype=""xml""><arguments><number>0</number></arguments></invoke>", Invoke("OpenDocFromPath", template),
            "<invoke name=""LoadAndBreakMultipleFieldsAndBookmarks"" returntype=""xml""><arguments><string>" &
                String.Join("ø", record("Paris", "Dupont"), record("Paris", "Martin"), record("Lyon", "Durand")) & "</string><string>øø</string><true/><string>ville</string></arguments></invoke>",
            "<invoke name=""EditReport"" returntype=""xml""><arguments><true/><number>0</number><true/></arguments></invoke>"))

        StartMainWindow()

        Dim report As String() = File.ReadAllLines(ReplyPath("EditReport", "rapport.dot"))
        ' With blank lines dropped, "Ville Paris" appears once above Dupont and Martin, "Ville
        ' Lyon" above Durand, and the header and footer each appear once.
        Assert.Equal({"Rapport Courriers", "Ville Paris", "- Dupont", "- Martin", "Ville Lyon", "- Durand", "Fin Courriers"}, report.Where(Function(l) l <> ""))
    End Sub

End Class
