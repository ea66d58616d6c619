Imports Prisalia

''' <summary>The DDC HTML forms.</summary>
<Collection("UI")>
Public Class HtmlTests
    Implements IDisposable

    Public Sub Dispose() Implements IDisposable.Dispose
        StopMainWindow()
    End Sub

    ' A form template is opened: without a database session its lines come back, each ended by a
    ' line break.
    <Fact>
    Public Sub FormTemplateIsOpened()
        Dim template As String = Path.Combine(Path.GetTempPath(), "fiche-" & Guid.NewGuid().ToString("N") & ".html")
        File.WriteAllText(template, "<html>" & vbCrLf & "<body>Fiche [NOM]</body>" & vbCrLf & "</html>")
        Favourites("DDC", "DDC", "DDCñ" & Harness.Movie("DDCINSTR.swf", Invoke("DDC_FicheHtmlOuvrir", template, "MAJ01")))

        StartMainWindow()

        WaitFor(Function() Output.Contains("<string>DDC_FicheHtmlOuvrir</string></property><property id=""1""><string></string></property><property id=""2""><string>&lt;html&gt;" & vbCrLf & "&lt;body&gt;Fiche [NOM]&lt;/body&gt;" & vbCrLf & "&lt;/html&gt;" & vbCrLf & "</string>"), "DDC_FicheHtmlOuvrir")
    End Sub

End Class
