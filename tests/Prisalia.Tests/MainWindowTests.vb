Imports System.Net
Imports System.Runtime.InteropServices
Imports Microsoft.Win32
Imports Prisalia

''' <summary>The main window's own jobs, from the program's start.</summary>
<Collection("UI")>
Public Class MainWindowTests
    Implements IDisposable

    ''' <summary>
    ''' Holds the current test's listener so Dispose can close it. It stays Nothing in tests that
    ''' never call Serve.
    ''' </summary>
    Private server As HttpListener

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Windows are disposed on the UI thread through the harness first. The server check that
        ' follows skips tests that served nothing.
        StopMainWindow()
        If server IsNot Nothing Then server.Close()
    End Sub

    ' A local web server that answers every address with the text; its root address.
    Private Function Serve(ByVal text As String) As String
        ' Port 0 makes the system pick a free loopback port. The probe only reads that number and
        ' stops, so HttpListener can register a prefix on the same port.
        Dim probe As New Sockets.TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim port As Integer = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        server = New HttpListener()
        ' HttpListener prefixes must end with a slash. This one covers every path under the root,
        ' so any address below it gets the same text.
        server.Prefixes.Add("http://127.0.0.1:" & port & "/")
        server.Start()
        ' The callback uses this local rather than the field, so each chain of callbacks stays
        ' bound to the listener it started on.
        Dim listener As HttpListener = server
        ' Each request is answered from a callback, so no thread waits on the listener when it
        ' closes.
        Dim answer As AsyncCallback = Nothing
        ' answer is declared as Nothing first so the lambda can pass itself to BeginGetContext
        ' when it queues the next wait.
        answer = Sub(pending)
                     Try
                         Dim context As HttpListenerContext = listener.EndGetContext(pending)
                         ' The next wait is queued before the body is written, so the listener
                         ' keeps accepting during this response. Once Dispose closes the listener,
                         ' EndGetContext throws and the empty Catch ends the chain.
                         listener.BeginGetContext(answer, Nothing)
                         ' The body is the UTF-8 bytes of the text, sent with no explicit content
                         ' type. Close completes the response.
                         Dim body As Byte() = System.Text.Encoding.UTF8.GetBytes(text)
                         context.Response.OutputStream.Write(body, 0, body.Length)
                         context.Response.Close()
                     Catch ex As Exception
                     End Try
                 End Sub
        ' Starts the first wait; from then on, each answered request queues the next.
        listener.BeginGetContext(answer, Nothing)
        Return "http://127.0.0.1:" & port & "/"
    End Function

    Private Function Form() As PrisaliaMainForm
        ' Reads the default instance at each call, so after StopMainWindow disposes the form, the
        ' next test reaches the new one.
        Return Prisalia.My.MyProject.Forms.PrisaliaMainForm
    End Function

    ' On a first run the wizard asks the application's address, checks it and saves the
    ' favourites it derives, with the default one.
    <Fact>
    Public Sub FirstRunWizardSavesTheFavourites()
        ' With Nothing and no pairs, Favourites only empties the values of the Prisalia key, of
        ' favoris and of Preferences. The start therefore finds no favourite.
        Favourites(Nothing)
        ' The server answers "ok" to every path, so whatever check the wizard makes on the address
        ' gets that answer.
        Dim address As String = Serve("ok") & "TorririaAdmin"

        ' Show is posted rather than called inside OnUi, because the modal wizard opened at start
        ' would keep OnUi from returning.
        ShowMainWindowLater()
        Dim wizard As SaisieFavoriForm = WaitForWindow(Of SaisieFavoriForm)()
        ' This call runs while the wizard's modal loop owns the UI thread; that loop still
        ' processes the BeginInvoke message that OnUi sends.
        OnUi(Sub()
                 wizard.TxtUrl.Text = address
                 wizard.ValiderButton.PerformClick()
             End Sub)

        ' The preferences are read last, once the start that opened the wizard is over.
        WaitFor(Function() Registry.CurrentUser.OpenSubKey("Software\TORRIRIA\Prisalia\Preferences").GetValue("OpenSIGInWebBrowser") IsNot Nothing, "the start to end")
        Dim key As RegistryKey = Registry.CurrentUser.OpenSubKey("Software\TORRIRIA\Prisalia\favoris")
        Assert.Equal("TorririaAdminñ" & address, key.GetValue("TorririaAdmin"))
        ' The second favourite's address comes from swapping Admin for Office: .../TorririaAdmin
        ' becomes .../TorririaOffice.
        Assert.Equal("TorririaOfficeñ" & address.Replace("Admin", "Office"), key.GetValue("TorririaOffice"))
        Assert.Equal("TorririaAdmin", Registry.CurrentUser.OpenSubKey("Software\TORRIRIA\Prisalia").GetValue("defaut"))
    End Sub

    ' A favourite chosen in the Favourites menu opens in a new tab, named after it.
    <Fact>
    Public Sub FavouritesMenuOpensAFavouriteInATab()
        Dim movie As String = Harness.Movie("TorririaDesktop.swf", Invoke("EVAL", "window.location.href"))
        ' No default favourite is set, so the menu click is what opens Bureau here.
        Favourites(Nothing, "Bureau", "Oxalisñ" & movie)
        Dim manager As ApplicationManager = StartMainWindow()

        OnUi(Sub()
                 Form().FavoritesButton.PerformClick()
                 ' Menu items are looked up by key, the favourite's name.
                 Form().FavoritesMenuStrip1.Items("Bureau").PerformClick()
             End Sub)

        ' The Oxalis type stored before ñ decides the class. GetApplicationByName looks up by the
        ' favourite's name, not by its type.
        Assert.IsType(Of OxalisApplication)(OnUi(Function() manager.GetApplicationByName("Bureau")))
        WaitForLine("SetReturnValue: ", movie)
    End Sub

    ' The favourites window adds, deletes and changes the default favourite in the registry.
    <Fact>
    Public Sub ManagingFavouritesSavesThemToTheRegistry()
        ' Un is the default; the grid edits below delete it, add Trois and make Deux the default.
        Favourites("Un", "Un", "Autreñhttp://un.example/", "Deux", "Autreñhttp://deux.example/")
        StartMainWindow()
        Dim later As Action = AddressOf Form().GererToolStripMenuItem.PerformClick
        ' The click is posted to the UI thread's synchronization context, so OnUi returns before
        ' the modal favourites window opens and holds the thread.
        OnUi(Sub() Threading.SynchronizationContext.Current.Post(Sub(state) later(), Nothing))
        Dim window As FavoritesForm = WaitForWindow(Of FavoritesForm)()

        OnUi(Sub()
                 Dim grid As DataGridView = window.DataGridView1
                 ' AjouterButton appends a row, and the last row is taken as the new one.
                 window.AjouterButton.PerformClick()
                 Dim added As DataGridViewRow = grid.Rows(grid.Rows.Count - 1)
                 ' Going by the asserts, cells 1, 2 and 4 hold the name, type and address, and
                 ' cell 0 of the second row marks Deux as default.
                 added.Cells(1).Value = "Trois"
                 added.Cells(2).Value = "DDC"
                 added.Cells(4).Value = "http://trois.example/"
                 grid.Rows(1).Cells(0).Value = True
                 ' Selection is cleared first, so Un in row 0 is the only selected row when
                 ' SupprimerButton runs.
                 grid.ClearSelection()
                 grid.Rows(0).Selected = True
                 window.SupprimerButton.PerformClick()
                 ' The asserts read the registry right after this call, on the test thread, so the
                 ' write must happen during EnregistrerButton's click.
                 window.EnregistrerButton.PerformClick()
             End Sub)

        Dim key As RegistryKey = Registry.CurrentUser.OpenSubKey("Software\TORRIRIA\Prisalia\favoris")
        ' Names are sorted before comparing, so the order the registry returns them in does not
        ' matter.
        Assert.Equal({"Deux", "Trois"}, key.GetValueNames().OrderBy(Function(n) n))
        Assert.Equal("DDCñhttp://trois.example/", key.GetValue("Trois"))
        Assert.Equal("Deux", Registry.CurrentUser.OpenSubKey("Software\TORRIRIA\Prisalia").GetValue("defaut"))
    End Sub

    ' Another program sends a favourite's name (WM_COPYDATA): it opens in a new tab as its type.
    <Fact>
    Public Sub CopyDataOpensTheNamedFavouriteAsItsType()
        Dim movie As String = Harness.Movie("TorririaDesktop.swf", Invoke("EVAL", "window.location.href"))
        Favourites(Nothing, "Bureau", "Oxalisñ" & movie)
        Dim manager As ApplicationManager = StartMainWindow()

        ' cbData is 7, one more than the six characters of "Bureau".
        Dim data As New PrisaliaMainForm.CopyDataStruct With {.lpData = "Bureau", .cbData = 7}
        ' The struct is marshalled to unmanaged memory, because the message's lParam must point to
        ' it as it would from another process.
        Dim pointer As IntPtr = Marshal.AllocHGlobal(Marshal.SizeOf(data))
        Marshal.StructureToPtr(data, pointer, False)
        OnUi(Sub()
                 ' &H4A is WM_COPYDATA, with wParam zero. WndProc is protected, so reflection
                 ' calls it to hand the message straight to the form on the UI thread.
                 Dim message As Message = Message.Create(Form().Handle, &H4A, IntPtr.Zero, pointer)
                 GetType(PrisaliaMainForm).GetMethod("WndProc", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(Form(), {message})
             End Sub)

        Assert.IsType(Of OxalisApplication)(OnUi(Function() manager.GetApplicationByName("Bureau")))
        WaitForLine("SetReturnValue: ", movie)
    End Sub

    ' F5, once confirmed, closes the current application and opens it again as the same type.
    <Fact>
    Public Sub ReloadOpensTheApplicationAgainAsItsType()
        Dim movie As String = Harness.Movie("TorririaDesktop.swf", Invoke("EVAL", "window.location.href"))
        ' Bureau is the default here, so the start opens it and F5 has a current application to
        ' reload.
        Favourites("Bureau", "Bureau", "Oxalisñ" & movie)
        Dim manager As ApplicationManager = StartMainWindow()
        ' The old instance is kept so the wait can tell, by reference, when a new one has replaced
        ' it.
        Dim before As Object = OnUi(Function() manager.GetApplicationByName("Bureau"))

        ' The private KeyDown handler is called directly, with the form as sender.
        OnUi(Sub() GetType(PrisaliaMainForm).GetMethod("PrisaliaMainForm_KeyDown", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(Form(), {Form(), New KeyEventArgs(Keys.F5)}))

        ' The wait runs until the registered instance differs from the old one, so the reload may
        ' end after the handler returns.
        WaitFor(Function() manager.GetApplicationByName("Bureau") IsNot before, "the reload")
        Assert.IsType(Of OxalisApplication)(OnUi(Function() manager.GetApplicationByName("Bureau")))
        ' The confirmation is a message box: the harness answers it with its first button and
        ' records its text.
        Assert.Contains(Messages, Function(m) m.StartsWith("Forcer la fermeture de l'application Bureau"))
    End Sub

    ' F11 switches to full screen: the bottom bar and the window buttons go, and come back.
    <Fact>
    Public Sub F11SwitchesFullScreen()
        ' A movie with no requests is enough to give Bureau a tab.
        Favourites("Bureau", "Bureau", "Oxalisñ" & Harness.Movie("TorririaDesktop.swf"))
        StartMainWindow()
        ' The same handler is invoked for both presses, since F11 toggles.
        Dim press As Action = Sub() GetType(PrisaliaMainForm).GetMethod("PrisaliaMainForm_KeyDown", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(Form(), {Form(), New KeyEventArgs(Keys.F11)})

        OnUi(press)
        ' Or does not short-circuit, so this is False only when both the bar and the close button
        ' are hidden.
        Assert.False(OnUi(Function() Form().PanelBas.Visible Or Form().CloseButton.Visible))

        OnUi(press)
        ' And requires both to be visible again after the second press.
        Assert.True(OnUi(Function() Form().PanelBas.Visible And Form().CloseButton.Visible))
    End Sub

    ' Options: opening the SIG in a browser is kept in the user's preferences.
    <Fact>
    Public Sub SigInBrowserOptionIsSaved()
        Favourites("Bureau", "Bureau", "Oxalisñ" & Harness.Movie("TorririaDesktop.swf"))
        StartMainWindow()

        OnUi(Sub() Form().OuvrirDansUnNavigateurToolStripMenuItem.PerformClick())

        Assert.True(OnUi(Function() Form().OuvrirDansUnNavigateurToolStripMenuItem.Checked))
        ' The preference is stored as the text "True" under Preferences.
        Assert.Equal("True", CStr(Registry.CurrentUser.OpenSubKey("Software\TORRIRIA\Prisalia\Preferences").GetValue("OpenSIGInWebBrowser")))
    End Sub

    ' At start the repository's list of versions offers a newer Prisalia.
    <Fact>
    Public Sub StartOffersANewerVersion()
        Favourites("Bureau", "Bureau", "Oxalisñ" & Harness.Movie("TorririaDesktop.swf"))
        Registry.CurrentUser.CreateSubKey("Software\TORRIRIA\Prisalia").SetValue("repository", Serve("""1.0.0.0"" ""99.0.0.0"""))
        ' With AcceptMessages off, the offer is closed rather than answered with its first button.
        AcceptMessages = False

        StartMainWindow()

        ' The text is recorded even though the box was closed.
        Assert.Contains(Messages, Function(m) m.StartsWith("Une mise à jour majeure est disponible."))
    End Sub

    ' Options: the current application's information, the small-screen display, About.
    <Fact>
    Public Sub OptionsShowInformationSmallScreenAndAbout()
        Dim movie As String = Harness.Movie("TorririaDesktop.swf")
        Favourites("Bureau", "Bureau", "Oxalisñ" & movie)
        Dim manager As ApplicationManager = StartMainWindow()

        ' Each click shows a message box. The harness timer answers it inside that box's modal
        ' loop, so all three clicks run in one UI call.
        OnUi(Sub()
                 Form().ParametresToolStripMenuItem.PerformClick()
                 Form().AffichagePourPetiteResolutionToolStripMenuItem.PerformClick()
                 Form().AProposToolStripMenuItem.PerformClick()
             End Sub)

        ' The information box names the type and holds the movie's path.
        Assert.Contains(Messages, Function(m) m.StartsWith("Type d'application : Oxalis") AndAlso m.Contains(movie))
        ' The small-screen display reparents the application's control, so its parent's name shows
        ' which panel holds it.
        Dim page As Control = OnUi(Function() CType(manager.GetApplicationByName("Bureau"), Control).Parent)
        Assert.Equal("PanelPetiteResolution", OnUi(Function() page.Name))
        Dim version As Version = Prisalia.My.MyProject.Application.Info.Version
        ' The About text holds the four version parts joined by dots, a line break, then "Patch:
        ' ".
        Assert.Contains(Messages, Function(m) m.Contains(version.Major & "." & version.Minor & "." & version.Build & "." & version.Revision & vbNewLine & "Patch: "))
    End Sub

    ' A movie that does not answer true to Quitter lets its tab close: a click on the tab's close
    ' zone closes that tab, and closing the main window closes every application (EXIT to the
    ' connector) and then the window.
    <Fact>
    Public Sub QuitterAnswerDecidesTheClose()
        ' Three favourites of three types, with Bureau as the default; Tulipe is opened from the
        ' menu below.
        Favourites("Bureau", "Bureau", "Oxalisñ" & Harness.Movie("TorririaDesktop.swf"), "Tulipe", "Tulipeñ" & Harness.Movie("Tulipe.swf"), "Connecteur", "FlexConnectñ" & Harness.Movie("TorririaFlexConnect.swf"))
        Dim manager As ApplicationManager = StartMainWindow()
        OnUi(Sub()
                 Form().FavoritesButton.PerformClick()
                 Form().FavoritesMenuStrip1.Items("Tulipe").PerformClick()
             End Sub)
        ' Counts printed lines that start with a CallFunction of that invoke name, i.e. requests
        ' the program sent to a movie. Empty lines kept by None never match.
        Dim asked As Func(Of String, Integer) = Function(name) Output.Split({vbLf}, StringSplitOptions.None).Count(Function(l) l.StartsWith("CallFunction: <invoke name=""" & name & """"))
        ' Counts are taken first, so calls made during the start are not counted as part of the
        ' close.
        Dim before As Integer = asked("Quitter"), exits As Integer = asked("EXIT")

        OnUi(Sub()
                 Dim page As Control = CType(manager.GetApplicationByName("Tulipe"), Control)
                 ' Climbs parents from the application's control to its TabPage; the page's parent
                 ' is the TabControlContext.
                 While Not TypeOf page Is TabPage
                     page = page.Parent
                 End While
                 Dim tabs As TabControlContext = CType(page.Parent, TabControlContext)
                 tabs.SelectedTab = CType(page, TabPage)
                 Dim zone As Drawing.Rectangle = tabs.GetTabRect(tabs.SelectedIndex)
                 ' OnMouseDown is protected on Control. The click lands 2 pixels left of the
                 ' selected tab's right edge and 5 pixels below its top, inside the close zone.
                 GetType(Control).GetMethod("OnMouseDown", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(tabs, {New MouseEventArgs(MouseButtons.Left, 1, zone.Right - 2, zone.Top + 5, 0)})
             End Sub)
        ' Exactly one Quitter is sent, to Tulipe, and its answer lets the tab close.
        Assert.Equal(before + 1, asked("Quitter"))
        Assert.Null(OnUi(Function() manager.GetApplicationByName("Tulipe")))
        Assert.NotNull(OnUi(Function() manager.GetApplicationByName("Bureau")))

        Dim main As PrisaliaMainForm = OnUi(Function() Form())
        OnUi(Sub() main.Close())
        ' Closing the window sends two more Quitter calls for the remaining applications, so the
        ' count ends 3 above the start, and one EXIT to the connector.
        Assert.Equal(before + 3, asked("Quitter"))
        Assert.Equal(exits + 1, asked("EXIT"))
        Assert.True(OnUi(Function() main.IsDisposed))
    End Sub

End Class
