Imports Prisalia

''' <summary>The connector's document functions with OpenOffice as the writer (SetWriter 1).</summary>
<Collection("UI")>
Public Class OpenOfficeTests
    Implements IDisposable

    Public Sub Dispose() Implements IDisposable.Dispose
        StopMainWindow()
    End Sub

    ''' <summary>
    ''' This character, written as ò in the report test, separates a value's name, type and value.
    ''' </summary>
    Private Shared ReadOnly o As Char = ChrW(&HF2)

    ' A movie that chooses OpenOffice and opens a template made for the test, then sends requests.
    Private Function WriterMovie(ByRef template As String, ByVal ParamArray requests() As String) As String
        ' Each call gets a fresh folder, so the template can always be named lettre.ott and
        ' replies can be matched on lettre.odt or lettre.pdf.
        Dim folder As String = Path.Combine(Path.GetTempPath(), "modeles-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        ' ByRef hands the template's path back to the caller.
        template = Path.Combine(folder, "lettre.ott")
        ' The template is plain text holding markers for two fields and one bookmark; the expected
        ' letters show each marker replaced by its value.
        File.WriteAllText(template, "Bonjour <field name=""prenom"">prenom</field> <field name=""nom"">nom</field>," & vbLf &
                                    "de <bookmark name=""ville"">VILLE</bookmark>.")
        ' The movie always starts with SetWriter 1 and the opening of the template; the test's own
        ' requests follow.
        Return Harness.Movie("TorririaFlexConnect.swf",
            {"<invoke name=""SetWriter"" returntype=""xml""><arguments><number>1</number></arguments></invoke>", Invoke("OpenDocFromPath", template)}.Concat(requests).ToArray())
    End Function

    ' The path given back by the reply to that request.
    Private Function ReplyPath(ByVal request As String, ByVal ParamArray parts() As String) As String
        ' Waits for the reply line whose first string is "0", plus any extra parts such as the
        ' expected file name.
        Dim reply As String = WaitForLine({"CallFunction: ", "name=""" & request & """", "<string>0</string>"}.Concat(parts).ToArray())
        ' Splitting on "<string>" puts the text before the first string in piece 0 and the "0"
        ' status in piece 1. Piece 2 holds the result, which is cut at its first comma.
        Return reply.Split({"<string>"}, StringSplitOptions.None)(2).Split(","c)(0)
    End Function

    ' Field and bookmark values loaded, then merged: the letter given back holds them. A file that
    ' cannot be opened has no bookmarks to list and leaves the letter open.
    <Fact>
    Public Sub MergeGivesALetterHoldingTheValues()
        Dim template As String = Nothing
        ' absent.ott is never created, so the first GetBookmarks cannot open it. The second,
        ' without a path, lists the open letter.
        Favourites(Nothing, "Connecteur", "FlexConnectñ" & WriterMovie(template,
            Invoke("GetMergeFields"), Invoke("GetBookmarks", Path.Combine(Path.GetTempPath(), "absent.ott")), Invoke("GetBookmarks"),
            Invoke("LoadMultipleFieldsAndBookmarks", "prenom" & o & "TEXTE" & o & "Jeanne" & "ñ" & "nom" & o & "TEXTE" & o & "Dupont",
                                                      "ville" & o & "TEXTE" & o & "Paris"),
            "<invoke name=""Mailmerge"" returntype=""xml""><arguments><false/><true/></arguments></invoke>"))

        StartMainWindow()

        ' Merge fields come back joined by commas, in template order.
        WaitForLine("CallFunction: ", "name=""GetMergeFields""", "<string>prenom,nom</string>")
        WaitForLine("CallFunction: ", "name=""GetBookmarks""", "<string>false</string>")
        WaitForLine("CallFunction: ", "name=""GetBookmarks""", "<string>ville</string>")
        ' The merged letter's reply names a file lettre.odt, which is read back.
        Dim letter As String = ReplyPath("Mailmerge", "lettre.odt")
        ' Jeanne and Dupont replace the two field markers and Paris the bookmark; the line break
        ' is kept.
        Assert.Equal("Bonjour Jeanne Dupont," & vbLf & "de Paris.", File.ReadAllText(letter))
    End Sub

    ' Text, RTF, HTML, a file and an image inserted where the cursor is, then a merge field and a
    ' bookmark: each is reached and listed, and the saved document holds them.
    <Fact>
    Public Sub InsertionsBookmarksAndFieldsAreKept()
        Dim template As String = Nothing
        ' GUIDs keep each run's files apart in TEMP.
        Dim saved As String = Path.Combine(Path.GetTempPath(), "insertions-" & Guid.NewGuid().ToString("N") & ".odt")
        Dim included As String = Path.Combine(Path.GetTempPath(), "inclus-" & Guid.NewGuid().ToString("N") & ".txt")
        File.WriteAllText(included, "[fichier]")
        ' The image is three bytes sent as Base64, with gif given as its type.
        Favourites(Nothing, "Connecteur", "FlexConnectñ" & WriterMovie(template,
            Invoke("InsertText", "[texte]"), Invoke("InsertTextRTF", "{\rtf1\ansi{\fonttbl{\f0 Arial;}}\f0 [rtf \'e9t\'e9]}"),
            Invoke("InsertTextHTML", "<p>[html &amp; <i>gras</i>]</p>"), Invoke("InsertFile", included),
            Invoke("InsertImageBase64", Convert.ToBase64String({71, 73, 70}), "gif"),
            Invoke("InsertMergeField", "champ3"), Invoke("InsertBookmark", "signet3"),
            Invoke("GoToBookmark", "signet3"), Invoke("GoToBookmark", "absent"), Invoke("GoToMergeField", "champ3"),
            Invoke("GetBookmarks"), Invoke("GetMergeFields"),
            "<invoke name=""SaveDoc"" returntype=""xml""><arguments><string>" & saved & "</string><true/></arguments></invoke>"))

        StartMainWindow()

        WaitForLine("name=""GoToBookmark""", "<string>0</string><string>signet3</string>")
        ' A GoToBookmark for a missing bookmark still answers status 0, with an empty name.
        WaitForLine("name=""GoToBookmark""", "<string>0</string><string></string>")
        WaitForLine("name=""GoToMergeField""", "<string>0</string><string>champ3</string>")
        WaitForLine("name=""GetBookmarks""", "<string>0</string><string>signet3,ville</string>")
        ' The inserted field comes before the template's fields, as in the saved text, where
        ' insertions precede "Bonjour".
        WaitForLine("name=""GetMergeFields""", "<string>0</string><string>champ3,prenom,nom</string>")
        WaitFor(Function() File.Exists(saved), saved)
        ' Anchored at the start: insertions appear in request order before the template's text.
        ' The RTF escapes become é, and the HTML gives its text with &amp; as &. Any file name
        ' ending in .gif is accepted for the picture.
        Assert.Matches("^\[texte\]\[rtf été\]\[html & gras\]\[fichier\]<picture file=""[^""]*\.gif""/><field name=""champ3"">champ3</field><bookmark name=""signet3"">signet3</bookmark>Bonjour ", File.ReadAllText(saved))
    End Sub

    ' Opened from Base64, the document comes back in Base64 with what was inserted (TEMP given as
    ' \\tmp\…, see the Word test).
    <Fact>
    Public Sub OpenedFromBase64ComesBackInBase64()
        ' TEMP is rewritten with a leading backslash and slashes turned into backslashes, e.g.
        ' "/tmp" becomes "\\tmp". Finally restores it for the later tests.
        Dim temp As String = Environ("TEMP")
        Environment.SetEnvironmentVariable("TEMP", "\" & temp.Replace("/", "\"))
        Try
            ' The document is sent as Base64 of its UTF-8 text, with courrier.ott as its name.
            Dim content As String = Convert.ToBase64String(Text.Encoding.UTF8.GetBytes("Bonjour <bookmark name=""nom"">NOM</bookmark>."))
            Favourites(Nothing, "Connecteur", "FlexConnectñ" & Harness.Movie("TorririaFlexConnect.swf",
                "<invoke name=""SetWriter"" returntype=""xml""><arguments><number>1</number></arguments></invoke>",
                Invoke("OpenDocFromBase64", content, "courrier.ott"), Invoke("InsertText", "Madame, "), Invoke("GetBase64")))

            StartMainWindow()

            ' The GetBase64 reply is picked out by status 0 and ".ott" on the same line; piece 2
            ' up to its first comma is the Base64 document.
            Dim base64 As String = WaitForLine("name=""GetBase64""", "<string>0</string>", ".ott").Split({"<string>"}, StringSplitOptions.None)(2).Split(","c)(0)
            ' InsertText goes in at the start, before the opened text.
            Assert.Equal("Madame, Bonjour <bookmark name=""nom"">NOM</bookmark>.", Text.Encoding.UTF8.GetString(Convert.FromBase64String(base64)))
        Finally
            Environment.SetEnvironmentVariable("TEMP", temp)
        End Try
    End Sub

    ' A DDC grid exported with Calc as the spreadsheet (TYPE_EDITEUR 4): its hidden column left out,
    ' numbers written with a decimal comma.
    <Fact>
    Public Sub DdcGridIsExportedToCalc()
        ' The two characters serve as the record and field separators. column builds 17 fields:
        ' label at index 1, SQL type at 5, format at 16, and the rest empty.
        Dim records As String = ChrW(&H2030), fields As String = ChrW(&H160)
        Dim column = Function(label As String, type As String, format As String) String.Join(fields, Enumerable.Range(0, 17).Select(Function(i) If(i = 1, label, If(i = 5, type, If(i = 16, format, "")))))
        ' Joining with an empty first element starts the header with a record separator. Code has
        ' format "0", the column the test expects to be left out.
        Dim header As String = String.Join(records, "", column("Nom", "VARCHAR2", "1"), column("Code", "VARCHAR2", "0"), column("Surface", "NUMBER", "1"))
        Dim data As String = String.Join(records, String.Join(fields, "Dupont", "D1", "12.5"), String.Join(fields, "Martin", "M2", "7"))
        ' Nine fields, where TYPE_EDITEUR at index 5 is paired with "4" at index 8; the test's
        ' comment calls that Calc.
        Dim settings As String = String.Join(fields, {"0", "0", "0", "0", "EDITION", "TYPE_EDITEUR", "0", "0", "4"})
        Favourites("DDC", "DDC", "DDCñ" & Harness.Movie("DDCINSTR.swf", Invoke("DDC_Parametres", settings), Invoke("DDC_GrilleExporterTableur", header, data)))

        StartMainWindow()

        WaitForLine("SetReturnValue: ", "<string>DDC_GrilleExporterTableur</string>")
        ' The sheet is read by late binding through an Object, so its calls resolve at run time.
        Dim sheet As Object = com.sun.star.Desktop.Current.CurrentComponent.Sheets.getByIndex(0)
        ' Cells are read row by row across two columns: i Mod 2 is the column and i \ 2 the row.
        ' So i = 3 reads column 1, row 1, expected "12,5".
        Assert.Equal({" Nom", "Surface", "Dupont", "12,5", "Martin", "7"}, Enumerable.Range(0, 6).Select(Function(i) CStr(sheet.getCellByPosition(i Mod 2, i \ 2).String)))
    End Sub

    ' The query tool with Calc: a template with its data in Donnees (COLn names), its parameters in
    ' Parametres and its FORMULE line filled down, one row a record.
    <Fact>
    Public Sub DdcQueryToolOpensWithItsDataInCalc()
        Dim records As String = ChrW(&H2030), fields As String = ChrW(&H160)
        ' Format "1" for every column, so none is left out.
        Dim column = Function(label As String, type As String) String.Join(fields, Enumerable.Range(0, 17).Select(Function(i) If(i = 1, label, If(i = 5, type, If(i = 16, "1", "")))))
        Dim template As String = Path.Combine(Path.GetTempPath(), "requete-" & Guid.NewGuid().ToString("N") & ".ots")
        ' The template is text with sheet sections: Listing 1 has the label Nom above a formula
        ' pointing at Donnees.A2, and [Noms] defines FORMULE as Listing 1's A2.
        File.WriteAllText(template, String.Join(vbLf, "[Feuille Listing 1]", "Nom", "=$Donnees.A2", "[Feuille Donnees]", "[Feuille Parametres]",
                                                "[Noms]", "FORMULE=$'Listing 1'.$A$2"))
        Dim data As String = String.Join(records, String.Join(fields, "Dupont", "12"), String.Join(fields, "Martin", "7"), String.Join(fields, "Durand", "3"))
        ' One parameter record: label, operator, value and active flag.
        Dim parameters As String = String.Join(fields, "Commune", "=", "Lyon", "1")
        Dim settings As String = String.Join(fields, {"0", "0", "0", "0", "EDITION", "TYPE_EDITEUR", "0", "0", "4"})
        ' The requests pass, in order: the template, the data header, the data, the parameter
        ' header, the parameters, and the template again.
        Favourites("DDC", "DDC", "DDCñ" & Harness.Movie("DDCINSTR.swf", Invoke("DDC_Parametres", settings),
            Invoke("DDC_RequeteurOuvrir", template, String.Join(records, "", column("Nom", "VARCHAR2"), column("Surface", "NUMBER")), data,
                   String.Join(records, "", column("Libelle", "VARCHAR2"), column("Operateur", "VARCHAR2"), column("Valeur", "VARCHAR2"), column("Actif", "VARCHAR2")), parameters, template)))

        StartMainWindow()

        WaitForLine("SetReturnValue: ", "<string>DDC_RequeteurOuvrir</string>")
        Dim book As Object = com.sun.star.Desktop.Current.CurrentComponent
        ' rows turns a sheet's Data array into strings, one per row, with cells joined by "|".
        Dim rows = Function(sheet As String) CType(book.Sheets.getByName(sheet).Data, Object()).Select(Function(r) String.Join("|", CType(r, Object()))).ToArray()
        Assert.Equal({" Nom|Surface", "Dupont|12", "Martin|7", "Durand|3"}, rows("Donnees"))
        ' COL1 covers column A from row 2 to row 4, one row for each of the three records.
        Assert.Equal("$Donnees.$A$2:$A$4", book.NamedRanges.getByName("COL1").Content)
        Assert.Equal({" Libelle|Operateur|Valeur|Actif", "Commune|=|Lyon|1"}, rows("Parametres"))
        ' The formula line is filled down one row per record, its reference following the row: A2,
        ' A3, A4.
        Assert.Equal({"Nom", "=$Donnees.A2", "=$Donnees.A3", "=$Donnees.A4"}, rows("Listing 1"))
    End Sub

    ' Records separated by ø: one copy of the template for each, a page break between. A template
    ' that shows no text before it is filled, polled with a wait time of 0, is merged too.
    <Fact>
    Public Sub MultipleMergeGivesOneCopyPerRecord()
        Dim template As String = Nothing
        Dim blank As String = Path.Combine(Path.GetTempPath(), "vide-" & Guid.NewGuid().ToString("N") & ".ott")
        ' The blank template holds only an empty bookmark, so it shows no text before it is
        ' filled.
        File.WriteAllText(blank, "<bookmark name=""ville""></bookmark>")
        ' MultipleMailMerge gets 0, the wait time, and true; the same request is sent twice, once
        ' for each template.
        Dim merge As String = "<invoke name=""MultipleMailMerge"" returntype=""xml""><arguments><number>0</number><true/></arguments></invoke>"
        Favourites(Nothing, "Connecteur", "FlexConnectñ" & WriterMovie(template,
            Invoke("LoadMultipleFieldsAndBookmarks", "nom" & o & "TEXTE" & o & "Dupont" & ChrW(&HF8) & "nom" & o & "TEXTE" & o & "Martin",
                                                      "ville" & o & "TEXTE" & o & "Paris" & ChrW(&HF8) & "ville" & o & "TEXTE" & o & "Lyon"),
            merge, Invoke("OpenDocFromPath", blank), merge))

        StartMainWindow()

        ' ChrW(12) is the form feed, the page break the copies are split on.
        Dim copies As String() = File.ReadAllText(ReplyPath("MultipleMailMerge", "lettre.odt")).Split(ChrW(12))
        ' prenom gets no value, so it is left showing its name.
        Assert.Equal({"Bonjour prenom Dupont," & vbLf & "de Paris.", "Bonjour prenom Martin," & vbLf & "de Lyon."}, copies)
        ' The blank template gives only the bookmark's value in each copy.
        Assert.Equal({"Paris", "Lyon"}, File.ReadAllText(ReplyPath("MultipleMailMerge", Path.GetFileNameWithoutExtension(blank) & ".odt")).Split(ChrW(12)))
    End Sub

    ' A report with breaks: the header, then for each value of the break field its break part and
    ' a body line for each of its records, then the footer. Records of bookmarks alone load too.
    ' A template whose header holds no text, polled with a wait time of 0, still gives its report.
    <Fact>
    Public Sub ReportWithBreaksGroupsTheRecords()
        Dim template As String = Path.Combine(Path.GetTempPath(), "rapport-" & Guid.NewGuid().ToString("N") & ".ott")
        ' Header line, a break part between RAPPORT_DEBUT_RUPTURE and RAPPORT_FIN_RUPTURE, a body
        ' between RAPPORT_DEBUT_RAPPORT and RAPPORT_FIN_RAPPORT, then the footer.
        File.WriteAllText(template, "Rapport <field name=""titre"">titre</field>" & vbLf &
                                    "<bookmark name=""RAPPORT_DEBUT_RUPTURE"">RAPPORT_DEBUT_RUPTURE</bookmark>Ville <field name=""ville"">ville</field>" & vbLf &
                                    "<bookmark name=""RAPPORT_FIN_RUPTURE"">RAPPORT_FIN_RUPTURE</bookmark><bookmark name=""RAPPORT_DEBUT_RAPPORT"">RAPPORT_DEBUT_RAPPORT</bookmark>- <field name=""nom"">nom</field>" & vbLf &
                                    "<bookmark name=""RAPPORT_FIN_RAPPORT"">RAPPORT_FIN_RAPPORT</bookmark>Fin <field name=""titre"">titre</field>")
        Dim headless As String = Path.Combine(Path.GetTempPath(), "rapport-" & Guid.NewGuid().ToString("N") & ".ott")
        Dim text As String = File.ReadAllText(template)
        ' The text is kept from the first bookmark on, after a line break, so the headless copy
        ' lacks the "Rapport" line.
        File.WriteAllText(headless, vbLf & text.Substring(text.IndexOf("<bookmark")))
        ' EditReport is sent with true, a wait time of 0, and true; the same request is used for
        ' both templates.
        Dim editReport As String = "<invoke name=""EditReport"" returntype=""xml""><arguments><true/><number>0</number><true/></arguments></invoke>"
        ' A record is three name-type-value triples joined by ñ, with titre always Courriers.
        Dim record = Function(ville As String, nom As String) String.Join("ñ", "titreòTEXTEòCourriers", "villeòTEXTEò" & ville, "nomòTEXTEò" & nom)
        Favourites(Nothing, "Connecteur", "FlexConnectñ" & Harness.Movie("TorririaFlexConnect.swf",
            "<invoke name=""SetWriter"" returntype=""xml""><arguments><number>1</number></arguments></invoke>", Invoke("OpenDocFromPath", template),
            "<invoke name=""LoadAndBreakMultipleFieldsAndBookmarks"" returntype=""xml""><arguments><string>" &
                String.Join("ø", record("Paris", "Dupont"), record("Paris", "Martin"), record("Lyon", "Durand")) & "</string><string>øø</string><true/><string>ville</string></arguments></invoke>",
            editReport,
            Invoke("LoadAndBreakMultipleFieldsAndBookmarks", "", "villeòTEXTEòParis"), Invoke("OpenDocFromPath", headless),
            "<invoke name=""LoadAndBreakMultipleFieldsAndBookmarks"" returntype=""xml""><arguments><string>" &
                String.Join("ø", record("Paris", "Dupont"), record("Lyon", "Durand")) & "</string><string>ø</string><true/><string>ville</string></arguments></invoke>",
            editReport))
        ' The count is taken before the start, so output printed earlier is not counted.
        Dim loaded As Integer = CountLines("name=""LoadAndBreakMultipleFieldsAndBookmarks""", "<true/>")

        StartMainWindow()

        ' Splitting on line breaks and form feeds, with empties removed, compares lines regardless
        ' of the page breaks between parts.
        Dim report As String() = File.ReadAllText(ReplyPath("EditReport", Path.GetFileName(template))).Split({vbLf, ChrW(12)}, StringSplitOptions.RemoveEmptyEntries)
        ' The two Paris records share one break part; Lyon gets its own.
        Assert.Equal({"Rapport Courriers", "Ville Paris", "- Dupont", "- Martin", "Ville Lyon", "- Durand", "Fin Courriers"}, report)
        ' Waits until three more matching load lines are printed, so the second report's data is
        ' in before that report is read.
        WaitFor(Function() CountLines("name=""LoadAndBreakMultipleFieldsAndBookmarks""", "<true/>") = loaded + 3, "LoadAndBreakMultipleFieldsAndBookmarks")
        report = File.ReadAllText(ReplyPath("EditReport", Path.GetFileName(headless))).Split({vbLf, ChrW(12)}, StringSplitOptions.RemoveEmptyEntries)
        ' Without the header line, the report starts at the first break part; the footer still
        ' ends it.
        Assert.Equal({"Ville Paris", "- Dupont", "Ville Lyon", "- Durand", "Fin Courriers"}, report)
    End Sub

    ' The merged letter exported to PDF, saved under a path and printed twice.
    <Fact>
    Public Sub PdfSaveAndPrintAnswerWithWhatWasProduced()
        Dim template As String = Nothing
        Dim saved As String = Path.Combine(Path.GetTempPath(), "enregistre-" & Guid.NewGuid().ToString("N") & ".odt")
        Favourites(Nothing, "Connecteur", "FlexConnectñ" & WriterMovie(template,
            Invoke("LoadMultipleFieldsAndBookmarks", "nom" & o & "TEXTE" & o & "Dupont", "ville" & o & "TEXTE" & o & "Paris"),
            "<invoke name=""Mailmerge"" returntype=""xml""><arguments><false/><false/></arguments></invoke>",
            "<invoke name=""ExportDocToPdf"" returntype=""xml""><arguments><false/><false/></arguments></invoke>",
            "<invoke name=""SaveDoc"" returntype=""xml""><arguments><string>" & saved & "</string><true/></arguments></invoke>",
            "<invoke name=""PrintDoc"" returntype=""xml""><arguments><number>2</number></arguments></invoke>"))

        StartMainWindow()

        ' The merge leaves every field as plain text, one without a value showing its name.
        Dim letter As String = "Bonjour prenom Dupont," & vbLf & "de Paris."
        ' The PDF's reply names lettre.pdf, whose content is compared as text.
        Assert.Equal(letter, File.ReadAllText(ReplyPath("ExportDocToPdf", "lettre.pdf")))
        WaitFor(Function() File.Exists(saved), saved)
        Assert.Equal(letter, File.ReadAllText(saved))
        Dim printed As String = Nothing
        WaitFor(Function()
                    ' Print output goes to TEMP as Writer-PrintOut-*.txt; the file ending with the
                    ' letter is this test's.
                    printed = Directory.GetFiles(Path.GetTempPath(), "Writer-PrintOut-*.txt").FirstOrDefault(Function(f) File.ReadAllText(f).EndsWith(letter))
                    Return printed IsNot Nothing
                End Function, "Writer-PrintOut")
        ' PrintDoc's number 2 appears as the copies count.
        Assert.StartsWith("Imprimante : Imprimante par défaut, copies : 2", File.ReadAllText(printed))
    End Sub

    ' A CSV given in Base64 fills the sheet of a new spreadsheet; one inserted goes into the sheet
    ' DONNEES, its first column named OCOL1.
    <Fact>
    Public Sub CsvGoesIntoASheetAndIntoDonnees()
        Dim csv As String = "nom;ville" & vbLf & "Dupont;Paris" & vbLf & "Martin;Lyon" & vbLf
        ' The CSV uses semicolons, with a header row and two records; the second argument gives
        ' one type per column.
        Favourites(Nothing, "Connecteur", "FlexConnectñ" & Harness.Movie("TorririaFlexConnect.swf",
            "<invoke name=""SetWriter"" returntype=""xml""><arguments><number>1</number></arguments></invoke>",
            Invoke("OpenCSVFromBase64", Convert.ToBase64String(Text.Encoding.UTF8.GetBytes(csv)), "TypeTexte,TypeTexte"),
            Invoke("InsertCSV", "code;quantite" & vbLf & "A;1" & vbLf & "B;2", "TypeTexte,TypeEntier")))
        ' InsertCSV replies with status 0 and "true" are counted before the start, so the wait
        ' below needs a new one.
        Dim inserted As Integer = CountLines("name=""InsertCSV""", "<string>0</string><string>true</string>")

        StartMainWindow()

        WaitFor(Function() CountLines("name=""InsertCSV""", "<string>0</string><string>true</string>") > inserted, "InsertCSV")
        Dim book As Object = com.sun.star.Desktop.Current.CurrentComponent
        Dim first As Object = book.Sheets.getByIndex(0)
        ' Row 0 holds the header and row 2 the second record, Martin.
        Assert.Equal({"nom", "ville", "Martin", "Lyon"}, {first.getCellByPosition(0, 0).String, first.getCellByPosition(1, 0).String, first.getCellByPosition(0, 2).String, first.getCellByPosition(1, 2).String})
        Dim donnees As Object = book.Sheets.getByName("DONNEES")
        ' Row 2 of DONNEES holds the second inserted record, B and 2.
        Assert.Equal({"code", "quantite", "B", "2"}, {donnees.getCellByPosition(0, 0).String, donnees.getCellByPosition(1, 0).String, donnees.getCellByPosition(0, 2).String, donnees.getCellByPosition(1, 2).String})
        ' OCOL1 covers column A over the two data rows, 2 and 3.
        Assert.Equal("DONNEES.$A$2:$A$3", book.NamedRanges.getByName("OCOL1").Content)
    End Sub

End Class
