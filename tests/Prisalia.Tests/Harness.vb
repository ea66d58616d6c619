Imports System.Threading
Imports System.Windows.Forms
Imports Microsoft.Win32

''' <summary>
''' Runs the program's windows on one UI thread, as Main does, with the favourites a test writes
''' in the registry and movies (text files of ExternalInterface requests) it writes in TEMP, and
''' reads the lines the Flash stand-in prints. At each start the program says it cannot load the
''' Flash Player OCX, which this machine lacks: the harness closes that message box.
''' </summary>
<CollectionDefinition("UI")>
Public Class UiCollection
    Implements ICollectionFixture(Of UiThreadEnd)
End Class

''' <summary>Ends the UI thread after the last test of the collection.</summary>
Public Class UiThreadEnd
    Implements IDisposable

    Public Sub Dispose() Implements IDisposable.Dispose
        Harness.Shutdown()
    End Sub
End Class

Friend Module Harness

    ' Writes to the runner's output and to what the tests read.
    Private Class Tee
        Inherits IO.TextWriter
        Private ReadOnly first, second As IO.TextWriter

        Public Sub New(ByVal first As IO.TextWriter, ByVal second As IO.TextWriter)
            Me.first = first
            Me.second = second
        End Sub

        Public Overrides ReadOnly Property Encoding As Text.Encoding
            Get
                Return first.Encoding
            End Get
        End Property

        Public Overrides Sub Write(ByVal value As Char)
            first.Write(value)
            second.Write(value)
        End Sub

        Public Overrides Sub Write(ByVal value As String)
            first.Write(value)
            second.Write(value)
        End Sub
    End Class

    Private ui As Control
    Private uiThread As Thread

    ''' <summary>Ends the UI thread's message loop, once the tests are over.</summary>
    Public Sub Shutdown()
        If Not started Then Return
        ui.BeginInvoke(New Action(AddressOf Application.ExitThread))
        uiThread.Join(TimeSpan.FromSeconds(10))
    End Sub
    Private ReadOnly printed As New IO.StringWriter()
    Private started As Boolean

    Private Sub Start()
        If started Then Return
        started = True
        Console.SetOut(IO.TextWriter.Synchronized(New Tee(Console.Out, printed)))
        Dim ready As New ManualResetEventSlim()
        Dim thread As New Thread(
            Sub()
                ui = New Control()
                ui.CreateControl()
                Dim dismiss As New Windows.Forms.Timer With {.Interval = 200}
                AddHandler dismiss.Tick, Sub()
                                             For Each f As Form In Application.OpenForms.Cast(Of Form)().ToList()
                                                 If f.GetType().Name = "MessageBoxForm" Then Answer(f)
                                             Next
                                         End Sub
                dismiss.Start()
                ready.Set()
                Application.Run()
            End Sub)
        uiThread = thread
        thread.IsBackground = True
        thread.SetApartmentState(ApartmentState.STA)
        thread.Start()
        ready.Wait()
    End Sub

    ''' <summary>Whether message boxes are answered with their first button (OK, Yes) or closed.</summary>
    Public AcceptMessages As Boolean = True

    ''' <summary>The texts of the message boxes the program showed.</summary>
    Public ReadOnly Messages As New List(Of String)

    Private Sub Answer(ByVal box As Form)
        Dim flags As Reflection.BindingFlags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance
        SyncLock Messages
            Messages.Add(CStr(box.GetType().GetField("msgbox_text", flags).GetValue(box)))
        End SyncLock
        Dim buttons As Button() = CType(box.GetType().GetField("buttons", flags).GetValue(box), Button())
        If AcceptMessages AndAlso buttons IsNot Nothing AndAlso buttons(0) IsNot Nothing Then buttons(0).PerformClick() Else box.Close()
    End Sub

    ''' <summary>Runs the action on the UI thread; fails when a dialog keeps it busy.</summary>
    Public Function OnUi(Of T)(ByVal action As Func(Of T)) As T
        Start()
        Dim pending As IAsyncResult = ui.BeginInvoke(action)
        If Not pending.AsyncWaitHandle.WaitOne(TimeSpan.FromSeconds(60)) Then Throw New TimeoutException("The UI thread is busy: " & String.Join(", ", Application.OpenForms.Cast(Of Form)().Select(Function(f) f.GetType().Name & " " & f.Text)))
        Return CType(ui.EndInvoke(pending), T)
    End Function

    Public Sub OnUi(ByVal action As Action)
        OnUi(Function()
                 action()
                 Return True
             End Function)
    End Sub

    ''' <summary>What the Flash stand-in printed so far.</summary>
    Public ReadOnly Property Output As String
        Get
            Return printed.ToString()
        End Get
    End Property

    ''' <summary>Waits until the condition holds, or fails after the timeout.</summary>
    Public Sub WaitFor(ByVal condition As Func(Of Boolean), ByVal what As String, Optional ByVal seconds As Integer = 20)
        Dim limit As Date = Date.Now.AddSeconds(seconds)
        While Not OnUi(condition)
            If Date.Now > limit Then Throw New TimeoutException("Waited for " & what & ". Output:" & vbLf & Output)
            Thread.Sleep(100)
        End While
    End Sub

    ''' <summary>Waits for a line the stand-in printed that contains all the parts.</summary>
    Public Function WaitForLine(ByVal ParamArray parts() As String) As String
        Dim line As String = Nothing
        WaitFor(Function()
                    line = Output.Split({vbLf}, StringSplitOptions.RemoveEmptyEntries).FirstOrDefault(Function(l) parts.All(Function(p) l.Contains(p)))
                    Return line IsNot Nothing
                End Function, String.Join(" ", parts))
        Return line
    End Function

    ''' <summary>How many lines the stand-in printed so far contain all the parts.</summary>
    Public Function CountLines(ByVal ParamArray parts() As String) As Integer
        Return Output.Split({vbLf}, StringSplitOptions.RemoveEmptyEntries).Count(Function(l) parts.All(Function(p) l.Contains(p)))
    End Function

    ''' <summary>A movie: a text file of requests, one invoke a line.</summary>
    Public Function Movie(ByVal name As String, ByVal ParamArray requests() As String) As String
        Dim folder As String = Path.Combine(Path.GetTempPath(), "movies", Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Dim file As String = Path.Combine(folder, name)
        IO.File.WriteAllText(file, String.Join(vbLf, requests) & vbLf)
        Return file
    End Function

    ''' <summary>An invoke of that name with string arguments.</summary>
    Public Function Invoke(ByVal name As String, ByVal ParamArray arguments() As String) As String
        Return "<invoke name=""" & name & """ returntype=""xml""><arguments>" &
            String.Concat(arguments.Select(Function(a) "<string>" & Security.SecurityElement.Escape(a) & "</string>")) & "</arguments></invoke>"
    End Function

    ''' <summary>
    ''' Sets the user's favourites (name, then "Type" & "ñ" & address) and the default one, with no
    ''' machine-wide favourites.
    ''' </summary>
    Public Sub Favourites(ByVal defaut As String, ByVal ParamArray favourites() As String)
        Dim prisalia As RegistryKey = Registry.CurrentUser.CreateSubKey("Software\TORRIRIA\Prisalia")
        For Each path As String In {"", "favoris", "Preferences"}
            Dim emptied As RegistryKey = If(path = "", prisalia, prisalia.CreateSubKey(path))
            For Each name As String In emptied.GetValueNames()
                emptied.DeleteValue(name)
            Next
        Next
        Dim key As RegistryKey = prisalia.CreateSubKey("favoris")
        For i As Integer = 0 To favourites.Length - 1 Step 2
            key.SetValue(favourites(i), favourites(i + 1))
        Next
        If defaut IsNot Nothing Then Registry.CurrentUser.CreateSubKey("Software\TORRIRIA\Prisalia").SetValue("defaut", defaut)
    End Sub

    ''' <summary>
    ''' Starts the main window as Main does (a new one when a test closed the last), and returns its
    ''' application manager.
    ''' </summary>
    Public Function StartMainWindow() As ApplicationManager
        Return OnUi(Function()
                        Dim form As PrisaliaMainForm = Prisalia.My.MyProject.Forms.PrisaliaMainForm
                        form.Show()
                        Return CType(GetType(PrisaliaMainForm).GetField("_applicationManager", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(form), ApplicationManager)
                    End Function)
    End Function

    ''' <summary>The main window, shown later (a dialog it opens at start keeps the UI thread).</summary>
    Public Function ShowMainWindowLater() As PrisaliaMainForm
        Return OnUi(Function()
                        Dim form As PrisaliaMainForm = Prisalia.My.MyProject.Forms.PrisaliaMainForm
                        ui.BeginInvoke(New Action(AddressOf form.Show))
                        Return form
                    End Function)
    End Function

    ''' <summary>The open window of that type, once there is one.</summary>
    Public Function WaitForWindow(Of T As Form)() As T
        Dim window As T = Nothing
        WaitFor(Function()
                    window = Application.OpenForms.OfType(Of T)().FirstOrDefault()
                    Return window IsNot Nothing
                End Function, GetType(T).Name)
        Return window
    End Function

    ''' <summary>Closes the main window and every application, as quitting does after they agreed.</summary>
    Public Sub StopMainWindow()
        AcceptMessages = True
        OnUi(Sub()
                 For Each f As Form In Application.OpenForms.Cast(Of Form)().ToList()
                     f.Dispose()
                 Next
             End Sub)
    End Sub

End Module
