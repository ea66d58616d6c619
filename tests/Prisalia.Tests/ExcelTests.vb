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

End Class
