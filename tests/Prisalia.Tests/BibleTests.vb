Imports Prisalia

''' <summary>The DDC "bible" of articles, written into and read back from a Word document.</summary>
<Collection("UI")>
Public Class BibleTests
    Implements IDisposable

    Public Sub Dispose() Implements IDisposable.Dispose
        StopMainWindow()
    End Sub

    ' An article written between DDC_ArticleEditerDebut and DDC_ArticleEditerFin is read back by
    ' DDC_ArticleIntegrer: its nine cells, then its body.
    <Fact>
    Public Sub ArticleWrittenIsReadBack()
        Dim cells As String() = {"75056", "M1", "A", "C12", "Voirie", "Alignement", "Accordé", "x", "y"}
        Favourites("DDC", "DDC", "DDCñ" & Harness.Movie("DDCINSTR.swf", Invoke("DDC_Parametres", ""), Invoke("DDC_BibleInitialiser"),
            Invoke("DDC_ArticleEditerDebut", ""), Invoke("DDC_ArticleEditer", cells.Concat({"{\rtf1 Article premier.\par}"}).ToArray()),
            Invoke("DDC_ArticleEditerFin", ""), Invoke("DDC_ArticleIntegrer")))

        StartMainWindow()

        Dim reply As String = WaitForLine("SetReturnValue: ", "<string>DDC_ArticleIntegrer</string>")
        Assert.Contains(String.Concat(cells.Select(Function(c, i) "<property id=""" & (i + 1) & """><string>" & c & "</string></property>")), reply)
        Assert.Contains("<property id=""10""><string>{\rtf1\ansi Article premier.}</string>", reply)
    End Sub

End Class
