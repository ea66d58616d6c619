Imports Prisalia

''' <summary>The DDC HTML forms.</summary>
<Collection("UI")>
Public Class HtmlTests
    Implements IDisposable

    Public Sub Dispose() Implements IDisposable.Dispose
        StopMainWindow()
    End Sub

    ' A form template is opened: without a database session its lines come back joined.
    <Fact>
    Public Sub FormTemplateIsOpened()
        Dim template As String = Path.Combine(Path.GetTempPath(), "fiche-" & Guid.NewGuid().ToString("N") & ".html")
        File.WriteAllText(template, "<html>" & vbCrLf & "<body>Fiche [NOM]</body>" & vbCrLf & "</html>")
        Favourites("DDC", "DDC", "DDCñ" & Harness.Movie("DDCINSTR.swf", Invoke("DDC_FicheHtmlOuvrir", template, "MAJ01")))

        StartMainWindow()

        WaitForLine("SetReturnValue: ", "<string>DDC_FicheHtmlOuvrir</string>", "<string>&lt;html&gt;&lt;body&gt;Fiche [NOM]&lt;/body&gt;&lt;/html&gt;</string>")
    End Sub

End Class
