Imports Prisalia

''' <summary>The connector's spreadsheet functions with Excel as the writer.</summary>
<Collection("UI")>
Public Class ExcelTests
    Implements IDisposable

    Public Sub Dispose() Implements IDisposable.Dispose
        StopMainWindow()
    End Sub

    ' A CSV given in Base64 goes into a sheet; the workbook saved under a path holds its rows.
    <Fact>
    Public Sub CsvFromBase64GoesIntoASheet()
        Dim csv As String = Convert.ToBase64String(Text.Encoding.GetEncoding(1252).GetBytes("nom;ville" & vbLf & "Dupont;Paris" & vbLf & "Martin;Lyon" & vbLf))
        Dim saved As String = Path.Combine(Path.GetTempPath(), "classeur-" & Guid.NewGuid().ToString("N") & ".xls")
        Dim movie As String = Harness.Movie("TorririaFlexConnect.swf",
            "<invoke name=""SetWriter"" returntype=""xml""><arguments><number>2</number></arguments></invoke>",
            Invoke("OpenCSVFromBase64", csv, "TypeTexte,TypeTexte"),
            "<invoke name=""SaveDoc"" returntype=""xml""><arguments><string>" & saved & "</string><true/></arguments></invoke>")
        Favourites(Nothing, "Connecteur", "FlexConnectñ" & movie)

        StartMainWindow()

        WaitForLine("name=""OpenCSVFromBase64""", "<string>0</string><string>true</string>")
        WaitForLine("name=""SaveDoc""", "<string>0</string><true/>")
        Dim rows As String() = File.ReadAllLines(saved)
        Assert.Equal({"nom" & vbTab & "ville", "Dupont" & vbTab & "Paris", "Martin" & vbTab & "Lyon"}, rows.Skip(1).Take(3))
    End Sub

    ' Excel opens a template that has a DONNEES sheet (the first open starting Excel); a CSV
    ' inserted goes into that sheet, its first column's rows named OCOL1. Its copy in Base64 leaves
    ' the workbook where it was.
    <Fact>
    Public Sub CsvIsInsertedIntoDonnees()
        Dim template As String = Path.Combine(Path.GetTempPath(), "modele-" & Guid.NewGuid().ToString("N") & ".xlt")
        File.WriteAllText(template, "[Feuille Synthese]" & vbLf & "total" & vbLf & "[Feuille DONNEES]" & vbLf)
        Microsoft.Office.Interop.Excel.Application.Running.Clear()
        Favourites(Nothing, "Connecteur", "FlexConnectñ" & Harness.Movie("TorririaFlexConnect.swf",
            "<invoke name=""SetWriter"" returntype=""xml""><arguments><number>2</number></arguments></invoke>", Invoke("OpenDocFromPath", template),
            Invoke("InsertCSV", "code;quantite" & vbLf & "A;1" & vbLf & "B;2", "TypeTexte,TypeEntier"), Invoke("GetBase64")))
        Dim inserted As Integer = CountLines("name=""InsertCSV""", "<string>0</string><string>true</string>")
        ' APIOffice.EstFichier takes the copy's path only when TEMP is written the Windows way.
        Dim temp As String = Environ("TEMP")
        Environment.SetEnvironmentVariable("TEMP", "\" & temp.Replace("/", "\"))
        Try
            StartMainWindow()

            Assert.EndsWith(",xlt</string></arguments></invoke>", WaitForLine("name=""OpenDocFromPath""", Path.GetFileName(template)))
            WaitFor(Function() CountLines("name=""InsertCSV""", "<string>0</string><string>true</string>") > inserted, "InsertCSV")
            Dim book As Microsoft.Office.Interop.Excel.Workbook = Microsoft.Office.Interop.Excel.Application.Running.Single().ActiveWorkbook
            Assert.Equal({"code|quantite", "A|1", "B|2"}, Rows(book.Sheets("DONNEES")))
            Assert.Equal("DONNEES!R2C1:R3C1", book.Names.Item("OCOL1").RefersTo)
            ' The reply ends with the copy's folder, name and extension.
            Dim copy As Text.RegularExpressions.Match = Nothing
            WaitFor(Function()
                        copy = Text.RegularExpressions.Regex.Match(Output, ",(\d+\.xlt),xlt</string>")
                        Return copy.Success
                    End Function, "GetBase64")
            Assert.DoesNotContain(copy.Groups(1).Value, book.FullName)
        Finally
            Environment.SetEnvironmentVariable("TEMP", temp)
        End Try
    End Sub

    Private Shared ReadOnly Records As String = ChrW(&H2030)
    Private Shared ReadOnly Fields As String = ChrW(&H160)

    ' A grid's column descriptor: label in field 1, type in field 5, format in field 16 ("0" hides it).
    Private Shared Function Column(ByVal label As String, ByVal type As String, Optional ByVal format As String = "1") As String
        Dim descriptor(16) As String
        descriptor(1) = label
        descriptor(5) = type
        descriptor(16) = format
        Return String.Join(Fields, descriptor)
    End Function

    ' The sheet's rows as the Excel left open by the program shows them.
    Private Shared Function Rows(ByVal sheet As Microsoft.Office.Interop.Excel.Worksheet) As String()
        Return Enumerable.Range(1, sheet.UsedRange.Rows.Count).Select(Function(r) String.Join("|", Enumerable.Range(1, sheet.UsedRange.Columns.Count).Select(Function(c) sheet.Cells(r, c).Value))).ToArray()
    End Function

    ' A DDC grid of two rows goes to a new workbook, its hidden column left out and numbers
    ' written with a decimal comma.
    <Fact>
    Public Sub DdcGridIsExportedToAWorkbook()
        Dim header As String = String.Join(Records, "", Column("Nom", "VARCHAR2"), Column("Code", "VARCHAR2", "0"), Column("Surface", "NUMBER"))
        Dim data As String = String.Join(Records, String.Join(Fields, "Dupont", "D1", "12.5"), String.Join(Fields, "Martin", "M2", "7"))
        Favourites("DDC", "DDC", "DDCñ" & Harness.Movie("DDCINSTR.swf", Invoke("DDC_Parametres", ""), Invoke("DDC_GrilleExporterTableur", header, data)))
        Dim started As Integer = Microsoft.Office.Interop.Excel.Application.Running.Count

        StartMainWindow()

        WaitForLine("SetReturnValue: ", "<string>DDC_GrilleExporterTableur</string>")
        Dim excel As Microsoft.Office.Interop.Excel.Application = Microsoft.Office.Interop.Excel.Application.Running.Skip(started).Single()
        Assert.Equal({" Nom|Surface", "Dupont|12,5", "Martin|7"}, Rows(excel.ActiveWorkbook.Sheets(1)))
    End Sub

    ' A tax template's input fields (those of its second sheet) are listed and filled. (Validating
    ' gives the workbook back through AttacheFichier's compressed Base64, missing here.)
    <Fact>
    Public Sub DdcTaxWorkbookIsFilled()
        Dim template As String = Path.Combine(Path.GetTempPath(), "taxe-" & Guid.NewGuid().ToString("N") & ".xlt")
        File.WriteAllText(template, String.Join(vbLf, "[Feuille Taxe]", "Commune" & vbTab & "Lyon", "[Feuille Saisie]", "Surface", "Taux",
                                                "[Noms]", "COMMUNE=Taxe!R1C2:R1C2", "SURFACE=Saisie!R1C2:R1C2", "TAUX=Saisie!R2C2:R2C2"))
        Favourites("DDC", "DDC", "DDCñ" & Harness.Movie("DDCINSTR.swf", Invoke("DDC_Parametres", ""), Invoke("DDC_TaxeInitialiser", template),
            Invoke("DDC_TaxeOuvrir", template, "", "", "", "", "", "120" & Fields & "3")))
        Dim started As Integer = Microsoft.Office.Interop.Excel.Application.Running.Count

        StartMainWindow()

        WaitForLine("SetReturnValue: ", "<string>DDC_TaxeValeursChamps</string>", "<string>SURFACE" & Fields & "TAUX</string>")
        WaitForLine("SetReturnValue: ", "<string>DDC_TaxeOuvrir</string>", "<string>" & template & "</string>")
        Dim book As Microsoft.Office.Interop.Excel.Workbook = Microsoft.Office.Interop.Excel.Application.Running.Skip(started).Single().ActiveWorkbook
        Assert.Equal({"Surface|120", "Taux|3"}, Rows(book.Sheets("Saisie")))
        Assert.Equal("Taxe", book.ActiveSheet.Name)
    End Sub

    ' A query-tool template opens with the data in sheet Donnees (columns named COL1…), the
    ' parameters in sheet Parametres, and each FORMULE cell filled down over the data's rows.
    <Fact>
    Public Sub DdcQueryToolOpensWithItsData()
        Dim template As String = Path.Combine(Path.GetTempPath(), "requete-" & Guid.NewGuid().ToString("N") & ".xlt")
        File.WriteAllText(template, String.Join(vbLf, "[Feuille Listing 1]", "Nom", "=Donnees!R[0]C1", "[Feuille Donnees]", "[Feuille Parametres]",
                                                "[Noms]", "FORMULE=Listing 1!R2C1:R2C1"))
        Dim data As String = String.Join(Records, String.Join(Fields, "Dupont", "12"), String.Join(Fields, "Martin", "7"), String.Join(Fields, "Durand", "3"))
        Dim parameters As String = String.Join(Fields, "Commune", "=", "Lyon", "1")
        Favourites("DDC", "DDC", "DDCñ" & Harness.Movie("DDCINSTR.swf", Invoke("DDC_Parametres", ""),
            Invoke("DDC_RequeteurOuvrir", template, String.Join(Records, "", Column("Nom", "VARCHAR2"), Column("Surface", "NUMBER")), data,
                   String.Join(Records, "", Column("Libellé", "VARCHAR2"), Column("Opérateur", "VARCHAR2"), Column("Valeur", "VARCHAR2"), Column("Actif", "VARCHAR2")), parameters, template)))
        Dim started As Integer = Microsoft.Office.Interop.Excel.Application.Running.Count

        StartMainWindow()

        WaitForLine("SetReturnValue: ", "<string>DDC_RequeteurOuvrir</string>")
        Dim book As Microsoft.Office.Interop.Excel.Workbook = Microsoft.Office.Interop.Excel.Application.Running.Skip(started).Single().ActiveWorkbook
        Assert.Equal({" Nom|Surface", "Dupont|12", "Martin|7", "Durand|3"}, Rows(book.Sheets("Donnees")))
        Assert.Equal("Donnees!R2C1:R5C1", book.Names.Item("COL1").RefersTo)
        Assert.Equal({" Libellé|Opérateur|Valeur|Actif", "Commune|=|Lyon|1"}, Rows(book.Sheets("Parametres")))
        Assert.Equal({"Nom", "=Donnees!R[0]C1", "=Donnees!R[0]C1", "=Donnees!R[0]C1"}, Rows(book.Sheets("Listing 1")))
    End Sub

    ' The query-tool and tax template lists hold the spreadsheet templates of their folders; the
    ' tax list keeps those of the given kind of application.
    <Fact>
    Public Sub DdcTemplateListsHoldTheSpreadsheetTemplates()
        Dim models As String = Path.Combine(Path.GetTempPath(), "modeles-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Path.Combine(models, "Requeteur"))
        Directory.CreateDirectory(Path.Combine(models, "taxe", "taxe"))
        For Each name As String In {"Requeteur/ventes.xlt", "Requeteur/notes.txt", "taxe/taxe/PC_taxe.xlt", "taxe/taxe/DP_taxe.xlt"}
            File.WriteAllText(Path.Combine(models, name), "")
        Next
        Dim parameters As String = String.Join(Fields, "0", "0", "0", "0", "EDITION", "REP_MODELE", "0", "0", models)
        Favourites("DDC", "DDC", "DDCñ" & Harness.Movie("DDCINSTR.swf", Invoke("DDC_Parametres", parameters),
            Invoke("DDC_RequeteurListeModele", "", ""), Invoke("DDC_TaxeListeModele", "", "PC", "")))

        StartMainWindow()

        WaitForLine("SetReturnValue: ", "<string>DDC_RequeteurListeModele</string>", "Requeteur\" & Records & "ventes.xlt</string>")
        WaitForLine("SetReturnValue: ", "<string>DDC_TaxeListeModele</string>", "taxe\taxe\" & Records & "PC_taxe.xlt</string>")
    End Sub

End Class
