Imports Prisalia

''' <summary>
''' The Flash call protocol: requests of the connector's movie answered through CallFunction, and
''' the DDC movie's requests answered through SetReturnValue or pushed.
''' </summary>
<Collection("UI")>
Public Class ProtocolTests
    Implements IDisposable

    ' What a movie is handed through CallFunction.
    Public Class RecordingFlash
        Public ReadOnly Requests As New List(Of String)

        Public Function CallFunction(ByVal request As String) As String
            Requests.Add(request)
            Return "<undefined/>"
        End Function
    End Class

    Public Sub Dispose() Implements IDisposable.Dispose
        StopMainWindow()
    End Sub

    ' Typed arguments reach the API function by name, case aside, entities decoded and numbers
    ' converted; the result comes back as an invoke of the same name with the code "0".
    <Fact>
    Public Sub ApiRequestIsCalledWithTypedArgumentsAndAnswered()
        Dim flash As New RecordingFlash()

        ExternalInterface.GetFlashRequest("<invoke name=""texttofile"" returntype=""xml""><arguments><string>a &lt;b&gt; &amp; &eacute;t&eacute;</string><number>2</number></arguments></invoke>", flash)

        Dim reply As String = flash.Requests.Single()
        Assert.StartsWith("<invoke name=""texttofile"" returntype=""xml""><arguments><string>0</string><string>", reply)
        Dim written As String = reply.Split({"<string>"}, StringSplitOptions.None)(2).Split("<"c)(0)
        Assert.EndsWith(".txt", written)
        Assert.Equal("a <b> & été", File.ReadAllText(written, Text.Encoding.Default).TrimEnd())
    End Sub

    ' A null argument reaches the function as Nothing: Base64ToFile then writes the bytes as they are.
    <Fact>
    Public Sub NullArgumentIsNothing()
        Dim flash As New RecordingFlash()
        Dim target As String = Path.GetTempFileName()

        ExternalInterface.GetFlashRequest("<invoke name=""Base64ToFile"" returntype=""xml""><arguments><string>" & target & "</string><string>AAEC/w==</string><null/></arguments></invoke>", flash)

        Assert.Equal({0, 1, 2, 255}.Select(Function(b) CByte(b)), File.ReadAllBytes(target))
        Assert.Contains("<string>0</string><string>" & target & "</string>", flash.Requests.Single())
    End Sub

    ' A name no function has is answered with the code "1" and the reason.
    <Fact>
    Public Sub UnknownNameIsAnsweredWithAnError()
        Dim flash As New RecordingFlash()

        ExternalInterface.GetFlashRequest(Invoke("FonctionAbsente", "x"), flash)

        Assert.Equal("<invoke name=""FonctionAbsente"" returntype=""xml""><arguments><string>1</string><string>Fonction inconnue : FonctionAbsente</string></arguments></invoke>", flash.Requests.Single())
    End Sub

    ' The values of an array value, their XML escaped, for SetReturnValue; an invoke for a push.
    <Fact>
    Public Sub RepliesAndPushesAreXml()
        Assert.Equal("<array><property id=""0""><string>a&amp;b</string></property><property id=""1""><string></string></property></array>",
                     Mdl_AppExterne.sSetReturnValueXML("a&b", ""))
        Assert.Equal("<invoke name=""DDC_X"" returntype=""xml""><arguments><string>1</string><string>&lt;2&gt;</string></arguments></invoke>",
                     Mdl_AppExterne.sInvokeFlashXML("DDC_X", {"1", "<2>"}))
    End Sub

    ' The connector's movie, from the program's start: each request answered on a CallFunction line.
    <Fact>
    Public Sub ConnectorMovieRequestsAreAnswered()
        Dim file As String = Path.Combine(Path.GetTempPath(), "connecteur.txt")
        IO.File.WriteAllText(file, "Bonjour")
        Dim parameters As String = String.Join("ñ", {"0ð0ð0ð0ðDDEðMODEð0ð0ð0", "0ð0ð0ð0ðEDITIONðREP_MODELEð0ð0ð/tmp"})
        Dim movie As String = Harness.Movie("TorririaFlexConnect.swf",
            Invoke("GetTypeFile", "C:\Docs\Lettre.DOCX"), Invoke("SetParameters", parameters), Invoke("FileToBase64", file))
        Favourites(Nothing, "Connecteur", "FlexConnectñ" & movie)

        StartMainWindow()

        WaitForLine("CallFunction: ", "name=""GetTypeFile""", "<string>0</string><string>docx</string>")
        WaitForLine("CallFunction: ", "name=""SetParameters""", "<string>0</string><true/>")
        WaitForLine("CallFunction: ", "name=""FileToBase64""", "<string>0</string><string>Qm9uam91cg==</string>")
        Dim value As String = Nothing
        APIParametre.GetParameter("EDITION", "REP_MODELE", value)
        Assert.Equal("/tmp", value)
    End Sub

    ' The DDC movie, from the program's start: its requests reach the DDC functions, whose answers
    ' are computed from their input; an error inside one is pushed to the movie.
    <Fact>
    Public Sub DdcMovieRequestsAreAnsweredAndErrorsPushed()
        Dim plu As String = Path.Combine(Path.GetTempPath(), "plu-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(plu)
        File.WriteAllText(Path.Combine(plu, "reglement.pdf"), "")
        Dim note As String = Path.Combine(plu, "note.txt")
        File.WriteAllText(note, "Bonjour")
        Dim parameters As String = String.Join(ChrW(&H2030), {String.Join(ChrW(&H160), {"0", "0", "0", "0", "EDITION", "REP_FICREGLEMENT", "0", "0", plu})})
        Dim movie As String = Harness.Movie("DDCINSTR.swf",
            Invoke("DDC_Parametres", parameters), Invoke("DDC_ListeDocumentsReglement"),
            Invoke("ddc_fichierversbase64", note), Invoke("DDC_ArreteListeModele", "a", "b"))
        Favourites("DDC", "DDC", "DDCñ" & movie)

        StartMainWindow()

        WaitForLine("SetReturnValue: ", "<string>DDC_Parametres</string>")
        WaitForLine("SetReturnValue: ", "<string>DDC_ListeDocumentsReglement</string>", plu & "\" & ChrW(&H2030) & "reglement.pdf")
        WaitForLine("SetReturnValue: ", "<string>DDC_FichierVersBase64</string>", "<string>Qm9uam91cg==</string>")
        WaitForLine("CallFunction: ", "name=""DDC_ErreurContainer""", "<string>DDC_ArreteListeModele</string><string>9</string>")
    End Sub

    ' GetParameter answers what SetParameters stored, and its default when the item is absent.
    <Fact>
    Public Sub GetParameterAnswersTheStoredValue()
        Dim folder As String = "/tmp/modeles-" & Guid.NewGuid().ToString("N")
        Favourites(Nothing, "Connecteur", "FlexConnectñ" & Harness.Movie("TorririaFlexConnect.swf",
            Invoke("SetParameters", "0ð0ð0ð0ðEDITIONðREP_MODELEð0ð0ð" & folder),
            Invoke("GetParameter", "EDITION", "REP_MODELE", ""), Invoke("GetParameter", "EDITION", "ABSENT", "", folder & "-defaut")))

        StartMainWindow()

        WaitForLine("name=""GetParameter""", "<string>0</string><string>" & folder & "</string>")
        WaitForLine("name=""GetParameter""", "<string>0</string><string>" & folder & "-defaut</string>")
    End Sub

    ' OpenApplication shows the movie's window at the top and left given.
    <Fact>
    Public Sub OpenApplicationPlacesItsWindow()
        Favourites(Nothing, "Connecteur", "FlexConnectñ" & Harness.Movie("TorririaFlexConnect.swf",
            Invoke("OpenApplication", Harness.Movie("carnet.swf"), "", "Carnet", "100", "150", "420", "310")))

        StartMainWindow()

        Dim window As FrmApplication = WaitForWindow(Of FrmApplication)()
        WaitFor(Function() window.Visible, "the window shown")
        Assert.Equal(New Drawing.Point(150, 100), OnUi(Function() window.Location))
    End Sub

    ' DDC_TaxeEntrer sizes the DDC window in pixels and keeps its place; DDC_TaxeSortir puts it
    ' back there.
    <Fact>
    Public Sub TaxWindowIsSizedInPixelsAndPutBack()
        Favourites("DDC", "DDC", "DDCñ" & Harness.Movie("DDCINSTR.swf", Invoke("DDC_Parametres", ""), Invoke("DDC_TaxeEntrer", "800", "600"), Invoke("DDC_TaxeSortir")))
        Dim main As PrisaliaMainForm = OnUi(Function() Prisalia.My.MyProject.Forms.PrisaliaMainForm)
        OnUi(Sub()
                 main.StartPosition = FormStartPosition.Manual
                 main.Location = New Drawing.Point(40, 30)
             End Sub)

        StartMainWindow()

        Dim size As String() = WaitForLine("SetReturnValue: ", "<string>DDC_TaxeEntrer</string>").Split({"<string>"}, StringSplitOptions.None)
        Assert.InRange(CInt(size(2).Split("<"c)(0)), 780, 800)
        Assert.InRange(CInt(size(3).Split("<"c)(0)), 570, 600)
        WaitForLine("SetReturnValue: ", "<string>DDC_TaxeSortir</string>")
        Assert.Equal(New Drawing.Point(40, 30), OnUi(Function() main.Location))
    End Sub

End Class
