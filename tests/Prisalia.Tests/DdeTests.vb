Imports Prisalia

''' <summary>DDE with the GIS: the SERCLURBA text link, the GIS commands and what the GIS sends.</summary>
<Collection("UI")>
Public Class DdeTests
    Implements IDisposable

    ''' <summary>The GIS stand-in (stubs/GisStandIn), run as its own process.</summary>
    Private Class Gis
        Implements IDisposable
        Private ReadOnly program As Process
        Private ReadOnly lines As New List(Of String)

        Public Sub New(ByVal service As String)
            Dim exe As String = Path.Combine(Path.GetDirectoryName(GetType(Gis).Assembly.Location), "GisStandIn.exe")
            program = New Process With {.StartInfo = New ProcessStartInfo("mono", """" & exe & """ """ & service & """") With {.UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True}}
            AddHandler program.OutputDataReceived, Sub(sender, e)
                                                       If e.Data Is Nothing Then Return
                                                       SyncLock lines
                                                           lines.Add(e.Data)
                                                       End SyncLock
                                                   End Sub
            program.Start()
            program.BeginOutputReadLine()
            WaitForLine("READY " & service)
        End Sub

        ''' <summary>Has the GIS do something (fields as its standard input takes them).</summary>
        Public Sub Tell(ByVal ParamArray fields() As String)
            program.StandardInput.WriteLine(String.Join(vbTab, fields))
            Dim answer As String = WaitForLine("DONE " & String.Join(vbTab, fields), "FAILED " & String.Join(vbTab, fields))
            Assert.True(answer.StartsWith("DONE"), answer)
        End Sub

        ''' <summary>The first line the GIS printed that starts with one of these.</summary>
        Public Function WaitForLine(ByVal ParamArray starts() As String) As String
            Dim limit As Date = Date.Now.AddSeconds(20)
            Do
                SyncLock lines
                    Dim line As String = lines.FirstOrDefault(Function(l) starts.Any(Function(s) l.StartsWith(s)))
                    If line IsNot Nothing Then Return line
                    If Date.Now > limit Then Throw New TimeoutException("The GIS printed no " & starts(0) & ":" & vbLf & String.Join(vbLf, lines))
                End SyncLock
                Threading.Thread.Sleep(100)
            Loop
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            program.StandardInput.Close()
            If Not program.WaitForExit(5000) Then program.Kill()
        End Sub
    End Class

    Private gisProgram As Gis

    Public Sub Dispose() Implements IDisposable.Dispose
        StopMainWindow()
        If gisProgram IsNot Nothing Then gisProgram.Dispose()
    End Sub

    ' Parameters: category, item and value in fields 4, 5 and 8 of each row.
    Private Shared Function Parameters(ByVal rows As String, ByVal fields As String, ByVal settings() As String) As String
        Return String.Join(rows, Enumerable.Range(0, settings.Length \ 3).Select(Function(i) String.Join(fields, "0", "0", "0", "0", settings(3 * i), settings(3 * i + 1), "0", "0", settings(3 * i + 2))))
    End Function

    ' The connector's parameters: rows ñ, fields ð.
    Private Shared Function ApiParameters(ByVal ParamArray settings() As String) As String
        Return Parameters("ñ", "ð", settings)
    End Function

    ' A request of the movie, as the program's Flash call handler hands it on; the reply.
    Private Shared Function Request(ByVal name As String, ByVal ParamArray arguments() As String) As String
        Dim flash As New ProtocolTests.RecordingFlash()
        ExternalInterface.GetFlashRequest(Invoke(name, arguments), flash)
        Return flash.Requests.Single()
    End Function

    ' Server mode: the GIS advises the program's item DDESEND and pokes its item DDEGET; once it
    ' is connected, the permits program (SIG_PATH) is not started again.
    <Fact>
    Public Sub SerclTextGoesBothWaysWhenTheProgramServes()
        Dim started As String = Path.Combine(Path.GetTempPath(), "serclurba-" & Guid.NewGuid().ToString("N"))
        Dim program As String = started & ".sh"
        File.WriteAllText(program, "#!/bin/sh" & vbLf & "touch " & started & vbLf)
        Process.Start("chmod", "+x " & program).WaitForExit()
        Favourites(Nothing, "Connecteur", "FlexConnectñ" & Harness.Movie("TorririaFlexConnect.swf",
            Invoke("SetParameters", ApiParameters("DDE", "MODE", "3", "DDE_SERCLURBA", "SIG_CONNECT", "Torriria Connect", "DDE_SERCLURBA", "SIG_TOPIC", "SERCL", "DDE_SERCLURBA", "SIG_SEND", "DDESEND",
                                                  "DDE_SERCLURBA", "SIG_GET", "DDEGET", "DDE_SERCLURBA", "SIG_PATH", program))))
        Dim before As Integer = CountLines("name=""SetParameters""")
        StartMainWindow()
        WaitFor(Function() CountLines("name=""SetParameters""") > before, "SetParameters")
        gisProgram = New Gis("SerclClient")

        gisProgram.Tell("listen", "Torriria Connect", "SERCL", "DDESEND")
        Assert.Contains("<true/>", OnUi(Function() Request("SERCL_Envoyer", "bonjour")))
        gisProgram.WaitForLine("ADVISE DDESEND bonjour")
        gisProgram.Tell("poke", "Torriria Connect", "SERCL", "DDEGET", "retour")
        Assert.Contains("<string>0</string><string>retour</string>", OnUi(Function() Request("SERCL_Recevoir")))
        Threading.Thread.Sleep(500)
        Assert.False(File.Exists(started))
    End Sub

    ' Client mode: the program pokes the GIS's item SIG_SEND and advises its item SIG_GET.
    <Fact>
    Public Sub SerclTextGoesBothWaysWhenTheGisServes()
        gisProgram = New Gis("SerclServeur")
        Favourites(Nothing, "Connecteur", "FlexConnectñ" & Harness.Movie("TorririaFlexConnect.swf",
            Invoke("SetParameters", ApiParameters("DDE", "MODE", "3", "DDE_SERCLURBA", "SIG_CONNECT", "SerclServeur", "DDE_SERCLURBA", "SIG_TOPIC", "SERCL",
                                                  "DDE_SERCLURBA", "SIG_SEND", "ENTREE", "DDE_SERCLURBA", "SIG_GET", "SORTIE")),
            Invoke("SERCL_Envoyer", "bonjour")))
        StartMainWindow()

        gisProgram.WaitForLine("POKE SERCL ENTREE bonjour")
        gisProgram.Tell("advise", "SERCL", "SORTIE", "retour")
        WaitFor(Function() Request("SERCL_Recevoir").Contains("<string>0</string><string>retour</string>"), "SERCL_Recevoir")
    End Sub

    ' The DDC movie frames the GIS map on one parcel, then on several; the GIS's list of folders
    ' by parcel reaches the DDC movie, pushed command by command.
    <Fact>
    Public Sub DdcMovieFramesTheGisOnParcels()
        gisProgram = New Gis("GeoCarto")
        Dim settings As String() = {"DDE", "MODE", "2", "DDE_NEW", "SIG_NOMAPPLI", "GeoCarto", "DDE_NEW", "SIG_TOPIC", "CARTO",
                                    "DDE_NEW", "SIG_REF_DPT", "XX", "DDE_NEW", "SIG_REF_COMMUNE", "XXX", "DDE_NEW", "SIG_REF_SEPCOMPREF", "-",
                                    "DDE_NEW", "SIG_REF_PREFIX", "XXX", "DDE_NEW", "SIG_REF_SEPPREFSEC", "-", "DDE_NEW", "SIG_REF_SECTION", "BB",
                                    "DDE_NEW", "SIG_REF_SEPSECNUM", "-", "DDE_NEW", "SIG_REF_NUMERO", "XXXX"}
        ' The DDC parameters: rows ‰, fields Š.
        Favourites("DDC", "DDC", "DDCñ" & Harness.Movie("DDCINSTR.swf", Invoke("DDC_Parametres", Parameters(ChrW(&H2030), ChrW(&H160), settings)),
            Invoke("SIG_ParcelleUniqueCadrer", "751056000AB0012"), Invoke("SIG_ParcelleMultipleCadrer", "751056000AB0012;751056000CD0345")))
        StartMainWindow()

        Assert.Equal("EXECUTE CARTO SIG_ParcelleUniqueCadrer(75056-000-AB-0012)", gisProgram.WaitForLine("EXECUTE CARTO SIG_ParcelleUnique"))
        gisProgram.WaitForLine("EXECUTE CARTO SIG_ParcelleAjouter(75056#75056-000-CD-0345)")
        gisProgram.Tell("execute", "DDCV3", "CARTO", "DDC_ListeDossierParParcelleInitialiser")
        gisProgram.Tell("execute", "DDCV3", "CARTO", "DDC_ListeDossierParParcelleAjouter(75056#75056-000-AB-0012)")
        gisProgram.Tell("execute", "DDCV3", "CARTO", "DDC_ListeDossierParParcelleAjouter(69123#69123-000-BC-0045)")
        gisProgram.Tell("execute", "DDCV3", "CARTO", "DDC_ListeDossierParParcelleSelectionner")
        Assert.Equal({Invoke("DDC_ListeDossierParParcelleInitialiser"), Invoke("DDC_ListeDossierParParcelleAjouter", "75056-000-AB-0012"),
                      Invoke("DDC_ListeDossierParParcelleAjouter", "69123-000-BC-0045"), Invoke("DDC_ListeDossierParParcelleSelectionner")},
                     Output.Split({vbLf}, StringSplitOptions.None).Where(Function(l) l.StartsWith("CallFunction: <invoke name=""DDC_ListeDossier")).Select(Function(l) l.Substring(14).TrimEnd()))
    End Sub

    ' A partner's parcel reference template: department, separator, commune, separator, prefix,
    ' separator, section, separator, number.
    Private Shared Function Template(ByVal ParamArray parts() As String) As Str_DDESRV
        Return New Str_DDESRV With {.DDEDpt = parts(0), .DDESepDptCom = parts(1), .DDECommune = parts(2), .DDESepComPref = parts(3), .DDEPrefixe = parts(4),
                                    .DDESepPrefSec = parts(5), .DDESection = parts(6), .DDESepSecNum = parts(7), .DDENumero = parts(8)}
    End Function

    ' References rewritten from one partner's template to another's: fields cut by width or by
    ' separator, a one-letter section completed as the destination writes it, numbers padded to
    ' its width; the INSEE code and the short reference read from a 15-character reference.
    <Fact>
    Public Sub ParcelReferencesAreRewrittenBetweenTemplates()
        Dim ddc As Str_DDESRV = Template("XX", "X", "XXX", "", "   ", "", "BB", "", "XXXX")
        Dim dashed As Str_DDESRV = Template("XX", "", "XXX", "-", "XXX", "-", "BB", "-", "XXXX")
        Dim zeros As Str_DDESRV = Template("XX", "", "XXX", "", "XXX", "", "00", "", "XXXXX")

        Assert.Equal("75056-000-AB-0012", DDE_Client.DDE_CreerReferenceCadastraleAutonome(dashed, ddc, "751056000AB0012"))
        Assert.Equal("75056-000- B-0012", DDE_Client.DDE_CreerReferenceCadastraleAutonome(dashed, ddc, "751056000 B0012"))
        Assert.Equal("750560000B00012", DDE_Client.DDE_CreerReferenceCadastraleAutonome(zeros, ddc, "751056000 B0012"))
        Assert.Equal("75056000AB00012", DDE_Client.DDE_CreerReferenceCadastraleAutonome(zeros, dashed, "75056-0-AB-12"))
        Assert.Equal("75056", DDEModule.sRefCadEDI2CodeInsee("751056000AB0012"))
        Assert.Equal("AB0012", DDEModule.sRefCadEDI2RefCadSimple("751056000AB0012"))
    End Sub

End Class
