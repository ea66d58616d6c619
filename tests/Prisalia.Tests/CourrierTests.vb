Imports Prisalia

''' <summary>The DDC letters, with Word as the editor (DDC.INI's TYPE_EDITEUR, 2 by default).</summary>
<Collection("UI")>
Public Class CourrierTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance for each test and disposes of it afterwards, so each test's main
    ''' window is stopped before the next test runs.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        StopMainWindow()
    End Sub

    ' A letter template gives its merge fields and bookmarks, then takes their values and opens
    ' merged; the reply gives back the request's parameters.
    <Fact>
    Public Sub LetterIsInitialisedThenMergedAndOpened()
        Dim fields As String = ChrW(&H160)
        ' A fresh name under the temporary folder keeps tests from sharing a template; the file
        ' holds the editor's markup as plain text, a field with its MERGEFIELD code and shown
        ' result, a bookmark with its name.
        Dim template As String = Path.Combine(Path.GetTempPath(), "courrier-" & Guid.NewGuid().ToString("N") & ".dot")
        File.WriteAllText(template, "Monsieur <field code="" MERGEFIELD NOM "">«NOM»</field>, <bookmark name=""ADRESSE"">ADRESSE</bookmark>.")
        ' As the later tests show, DDC_CourrierOuvrir takes the template, the request id, dossier,
        ' courrier, a count (the copies when printing), an empty argument, the field values, then
        ' the bookmark values.
        Favourites("DDC", "DDC", "DDCñ" & Harness.Movie("DDCINSTR.swf", Invoke("DDC_Parametres", ""), Invoke("DDC_CourrierInitialiser", template),
            Invoke("DDC_CourrierOuvrir", template, "PC0001", "dossier", "courrier", "0", "", "Dupont", "1 rue de Lyon")))

        StartMainWindow()

        ' The initialisation's reply is expected to name the template's field NOM, then its
        ' bookmark ADRESSE.
        WaitForLine("SetReturnValue: ", "<string>DDC_CourrierValeursChampsSignets</string>", "<string>NOM</string>", "<string>ADRESSE</string>")
        WaitForLine("SetReturnValue: ", "<string>DDC_CourrierOuvrir</string>", "<string>" & template & "</string>", "<string>PC0001</string>")
    End Sub

    ' The same with Writer as the editor (TYPE_EDITEUR 4): the letter holds the values, and its
    ' pictures' addresses the commune's INSEE code.
    <Fact>
    Public Sub LetterIsMergedWithWriter()
        Dim template As String = Path.Combine(Path.GetTempPath(), "courrier-" & Guid.NewGuid().ToString("N") & ".ott")
        ' The picture's file name holds the field name between underscores, so the merge turns
        ' plans/_COMMUNEINSEECODE_.png into plans/75056.png.
        File.WriteAllText(template, "Monsieur <field name=""NOM"">NOM</field>, <bookmark name=""ADRESSE"">ADRESSE</bookmark>." &
                                    "<picture file=""plans/_COMMUNEINSEECODE_.png""/><field name=""COMMUNEINSEECODE"">COMMUNEINSEECODE</field>")
        ' One setting in nine parts joined by U+00A0: section EDITION fifth, key TYPE_EDITEUR
        ' sixth, value 4 last, which selects Writer.
        Dim settings As String = String.Join(ChrW(&H160), {"0", "0", "0", "0", "EDITION", "TYPE_EDITEUR", "0", "0", "4"})
        ' Several field values share one argument joined by U+00A0, in the template's field order:
        ' Dupont for NOM, 75056 for COMMUNEINSEECODE.
        Favourites("DDC", "DDC", "DDCñ" & Harness.Movie("DDCINSTR.swf", Invoke("DDC_Parametres", settings), Invoke("DDC_CourrierInitialiser", template),
            Invoke("DDC_CourrierOuvrir", template, "PC0001", "dossier", "courrier", "0", "", "Dupont" & ChrW(&H160) & "75056", "1 rue de Lyon")))

        StartMainWindow()

        WaitForLine("SetReturnValue: ", "<string>DDC_CourrierValeursChampsSignets</string>", "<string>NOM" & ChrW(&H160) & "COMMUNEINSEECODE</string>", "<string>ADRESSE</string>")
        WaitForLine("SetReturnValue: ", "<string>DDC_CourrierOuvrir</string>", "<string>" & template & "</string>", "<string>PC0001</string>")
        Dim letter As Object = com.sun.star.Desktop.Current.CurrentComponent
        ' The picture adds no text, so the INSEE code field placed after it follows the final
        ' period directly.
        Assert.Equal("Monsieur Dupont, 1 rue de Lyon.75056", letter.Text.getString())
        ' The template has only one picture, so the first graphic object name is that picture's
        ' name.
        Assert.Equal("plans/75056.png", letter.getGraphicObjects().getByName(letter.getGraphicObjects().getElementNames()(0)).GraphicURL)
    End Sub

    ' A letter merged and printed twice, then merged and saved for deferred printing in the folder
    ' of letters waiting (EDITION/REP_COURRIERATTENTE), under a name made of the request's (the
    ' template's file name first).
    <Fact>
    Public Sub LetterIsPrintedAndSavedForLater()
        Dim template As String = Path.Combine(Path.GetTempPath(), "courrier-" & Guid.NewGuid().ToString("N") & ".dot")
        File.WriteAllText(template, "Monsieur <field code="" MERGEFIELD NOM "">«NOM»</field>.")
        ' This fresh, empty folder ensures that the saved letter checked below can only come from
        ' this test.
        Dim waiting As String = Path.Combine(Path.GetTempPath(), "attente-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(waiting)
        Dim settings As String = String.Join(ChrW(&H160), {"0", "0", "0", "0", "EDITION", "REP_COURRIERATTENTE", "0", "0", waiting & ""})
        ' The deferred request gets only the template's file name and follows a new
        ' initialisation; the count 2 asks for two copies of Martin's letter.
        Favourites("DDC", "DDC", "DDCñ" & Harness.Movie("DDCINSTR.swf", Invoke("DDC_Parametres", settings),
            Invoke("DDC_CourrierInitialiser", template), Invoke("DDC_CourrierImprimer", template, "PC0002", "dossier", "courrier", "2", "", "Martin", ""),
            Invoke("DDC_CourrierInitialiser", template), Invoke("DDC_CourrierImpressionDifferee", Path.GetFileName(template), "PC0002", "dossier", "courrier", "1", "", "Durand", "")))

        StartMainWindow()

        WaitForLine("SetReturnValue: ", "<string>DDC_CourrierImprimer</string>", "<string>PC0002</string>")
        Dim printed As String = Nothing
        ' Each print leaves a text file in the temporary folder; the poll picks the one holding
        ' this letter, because other prints can match the same pattern.
        WaitFor(Function()
                    printed = Directory.GetFiles(Path.GetTempPath(), "Word-PrintOut-*.txt").FirstOrDefault(Function(f) File.ReadAllText(f).Contains("Monsieur Martin."))
                    Return printed IsNot Nothing
                End Function, "Word-PrintOut")
        Assert.Contains("copies : 2", File.ReadAllText(printed))
        WaitForLine("SetReturnValue: ", "<string>DDC_CourrierImpressionDifferee</string>", "<string>PC0002</string>")
        ' The saved name joins the template's base name, dossier, the count 1, courrier and the
        ' request id with underscores, keeping the template's extension:
        ' courrier-<guid>_dossier_1_courrier_PC0002.dot.
        Dim saved As String = Path.Combine(waiting, Path.GetFileNameWithoutExtension(template) & "_dossier_1_courrier_PC0002.dot")
        Assert.Equal("Monsieur Durand.", File.ReadAllText(saved).Trim())
    End Sub

    ' With Writer, a letter saved for deferred printing lands merged in the folder of letters
    ' waiting, and a letter attached comes back in Base64.
    <Fact>
    Public Sub WriterLetterIsSavedForLaterAndAttached()
        Dim template As String = Path.Combine(Path.GetTempPath(), "courrier-" & Guid.NewGuid().ToString("N") & ".ott")
        File.WriteAllText(template, "Monsieur <field name=""NOM"">NOM</field>.")
        Dim waiting As String = Path.Combine(Path.GetTempPath(), "attente-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(waiting)
        ' Two settings rows are joined by U+2030, each in nine parts joined by U+00A0:
        ' TYPE_EDITEUR 4 selects Writer, and REP_COURRIERATTENTE names the waiting folder.
        Dim settings As String = String.Join(ChrW(&H2030), String.Join(ChrW(&H160), {"0", "0", "0", "0", "EDITION", "TYPE_EDITEUR", "0", "0", "4"}),
                                             String.Join(ChrW(&H160), {"0", "0", "0", "0", "EDITION", "REP_COURRIERATTENTE", "0", "0", waiting}))
        Favourites("DDC", "DDC", "DDCñ" & Harness.Movie("DDCINSTR.swf", Invoke("DDC_Parametres", settings),
            Invoke("DDC_CourrierInitialiser", template), Invoke("DDC_CourrierImpressionDifferee", Path.GetFileName(template), "PC0003", "dossier", "courrier", "1", "", "Durand", ""),
            Invoke("DDC_CourrierInitialiser", template), Invoke("DDC_CourrierAttacher", template, "PC0003", "dossier", "courrier", "0", "", "Petit", "")))

        StartMainWindow()

        WaitForLine("SetReturnValue: ", "<string>DDC_CourrierImpressionDifferee</string>", "<string>PC0003</string>")
        ' The letter's text, without the stand-in's marks.
        Dim plain As Func(Of String, String) = Function(saved) Text.RegularExpressions.Regex.Replace(saved, "<[^>]*>", "").Trim()
        Assert.Equal("Monsieur Durand.", plain(File.ReadAllText(Path.Combine(waiting, Path.GetFileNameWithoutExtension(template) & "_dossier_1_courrier_PC0003.ott"))))
        ' Splitting on <string> starts each piece with a string value; the Base64 letter is the
        ' third value from the end, cut at its closing tag.
        Dim reply As String() = WaitForLine("SetReturnValue: ", "<string>DDC_CourrierAttacher</string>", "<string>PC0003</string>").Split({"<string>"}, StringSplitOptions.None)
        ' Decoded as UTF-8 and stripped of its markup, the attached letter holds Petit as its
        ' merged name.
        Assert.Equal("Monsieur Petit.", plain(Text.Encoding.UTF8.GetString(Convert.FromBase64String(reply(reply.Length - 3).Split("<"c)(0)))))
    End Sub

End Class
