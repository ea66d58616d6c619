Imports Prisalia

<Collection("UI")>
Public Class Base64Tests

    ' A file goes out as Base64 (Global_Renamed.FileToBase64, through Mdl_Utils.encodeBase64) and
    ' comes back byte for byte (Base64ToFile, through its own decoder and Mdl_Utils.decodeBase64).
    ' With a charset, Base64ToFile writes the decoded text in it, its last character included.
    ' FileToBase64 waits on the connector window's timer, so it runs on the UI thread.
    <Fact>
    Public Sub FileRoundTripsThroughBase64()
        Dim source As String = Path.GetTempFileName()
        Dim bytes As Byte() = Enumerable.Range(0, 300).Select(Function(i) CByte(i Mod 256)).ToArray()
        File.WriteAllBytes(source, bytes)

        Dim encoded As String = OnUi(Function() Global_Renamed.FileToBase64(source))
        Dim target As String = Path.GetTempFileName()

        Assert.Equal(target, Global_Renamed.Base64ToFile(target, encoded, ""))
        Assert.Equal(bytes, File.ReadAllBytes(target))
        Assert.Equal(bytes, Mdl_Utils.decodeBase64(encoded))

        Dim title As String = "Délibération n°12"
        Dim windows1252 As String = Convert.ToBase64String(Text.Encoding.GetEncoding(1252).GetBytes(title))
        Global_Renamed.Base64ToFile(target, windows1252, "utf-8")
        Assert.Equal(title, File.ReadAllText(target, Text.Encoding.UTF8))
    End Sub

End Class
