Imports Prisalia

''' <summary>
''' What FlashApplication does with a movie's call: the invoke's name and its arguments as text
''' for ProcessFlashCall, and what that does not take handed on to legacyFlashCall.
''' </summary>
<Collection("UI")>
Public Class FlashCallTests
    Implements IDisposable

    ''' <summary>
    ''' Records what FlashApplication hands to ProcessFlashCall and to legacyFlashCall, so the test
    ''' can see how a movie's calls are split between the two.
    ''' </summary>
    Private Class RecordingApplication
        Inherits FlashApplication
        ''' <summary>
        ''' Each ProcessFlashCall call as its invoke name and argument texts, in the order they
        ''' arrive.
        ''' </summary>
        Public ReadOnly Calls As New List(Of Tuple(Of String, List(Of String)))
        Public ReadOnly Legacy As New List(Of String)

        Public Sub New(ByVal url As String)
            MyBase.New("Module", "Autre", url, Nothing, False)
        End Sub

        Protected Overrides Function ProcessFlashCall(ByVal invokeName As String, ByVal invokeArguments As List(Of String)) As Boolean
            Calls.Add(Tuple.Create(invokeName, invokeArguments))
            ' False only for "Autre", so that call alone is the one expected to reach
            ' legacyFlashCall.
            Return invokeName <> "Autre"
        End Function

        Protected Overrides Function legacyFlashCall(ByVal eventSender As Object, ByVal eventArgs As AxShockwaveFlashObjects._IShockwaveFlashEvents_FlashCallEvent) As Boolean
            ' Keeps the raw request XML, so the test can check which invoke was handed on.
            Legacy.Add(eventArgs.request)
            Return True
        End Function
    End Class

    Public Sub Dispose() Implements IDisposable.Dispose
        StopMainWindow()
    End Sub

    <Fact>
    Public Sub NameAndArgumentsReachProcessFlashCallAndTheRestGoesToLegacy()
        ' Array argument kept as raw XML; the assertion below expects it back unchanged.
        Dim array As String = "<array><property id=""0""><string>x</string></property></array>"
        ' The first invoke carries one argument of each kind: escaped string, number, boolean,
        ' null and array.
        Dim movie As String = Harness.Movie("module.swf",
            "<invoke name=""Appel"" returntype=""xml""><arguments><string>a &amp; b</string><number>2.5</number><true/><null/>" & array & "</arguments></invoke>",
            Invoke("Autre", "y"))
        Favourites(Nothing, "Vide", "Autreñ" & Harness.Movie("vide.swf"))
        Dim manager As ApplicationManager = StartMainWindow()
        Dim application As RecordingApplication = OnUi(Function()
                                                           Dim a As New RecordingApplication(movie)
                                                           manager.AddApplication(a, Nothing)
                                                           Return a
                                                       End Function)

        ' Legacy gets an entry only once the movie's second invoke has been handled, so Calls
        ' should hold both by then.
        WaitFor(Function() application.Legacy.Count = 1, "the call ProcessFlashCall did not take")

        Dim first As Tuple(Of String, List(Of String)) = application.Calls(0)
        Assert.Equal("Appel", first.Item1)
        ' Entities are decoded, 2.5 stays as written, true becomes "true", null becomes Nothing.
        Assert.Equal({"a & b", "2.5", "true", Nothing, array}, first.Item2)
        Assert.Equal("Autre", application.Calls(1).Item1)
        Assert.Contains("name=""Autre""", application.Legacy.Single())
    End Sub

End Class
