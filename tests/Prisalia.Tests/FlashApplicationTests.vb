Imports Prisalia

''' <summary>
''' Flash favourites open from the program's start; their movies' requests reach the
''' application; tabs detach, attach and close.
''' </summary>
<Collection("UI")>
Public Class FlashApplicationTests
    Implements IDisposable

    Public Sub Dispose() Implements IDisposable.Dispose
        StopMainWindow()
    End Sub

    ' The default favourite opens in a tab at start: its EVAL of window.location.href reaches
    ' OxalisApplication.ProcessFlashCall, which answers with the application's address.
    <Fact>
    Public Sub DefaultOxalisFavouriteAnswersItsAddress()
        Dim movie As String = Harness.Movie("TorririaDesktop.swf", Invoke("EVAL", "window.location.href"))
        Favourites("Oxalis", "Oxalis", "Oxalisñ" & movie)

        Dim manager As ApplicationManager = StartMainWindow()

        WaitForLine("SetReturnValue: ", "<string>" & movie & "</string>")
        Assert.IsType(Of OxalisApplication)(OnUi(Function() manager.GetApplicationByName("Oxalis")))
    End Sub

    ' The first FlexConnect favourite starts as the bottom-bar pastille: its requests go to the
    ' connector's queue and are answered through CallFunction.
    <Fact>
    Public Sub FlexConnectPastilleAnswersThroughTheConnector()
        Dim movie As String = Harness.Movie("TorririaFlexConnect.swf", Invoke("GetTypeFile", "C:\Docs\Lettre.DOCX"))
        Favourites(Nothing, "Connecteur", "FlexConnectñ" & movie)

        StartMainWindow()

        WaitForLine("CallFunction: ", "name=""GetTypeFile""", "<string>docx</string>")
    End Sub

    ' A favourite of every other Flash type opens in a tab, of the class its type chooses, and its
    ' movie plays.
    <Theory>
    <InlineData("Tulipe", GetType(OxalisApplication))>
    <InlineData("TorririaAdmin", GetType(OxalisApplication))>
    <InlineData("TorririaOffice", GetType(OxalisApplication))>
    <InlineData("TorririaRequest", GetType(OxalisApplication))>
    <InlineData("DDC", GetType(DdCApplication))>
    <InlineData("Autre", GetType(FlashApplication))>
    Public Sub FavouriteOpensInATabOfItsClass(ByVal type As String, ByVal expected As Type)
        Dim movie As String = Harness.Movie("module.swf", Invoke("EVAL", "window.location.href"))
        Favourites(type, type, type & "ñ" & movie)

        Dim manager As ApplicationManager = StartMainWindow()

        Dim application As Object = OnUi(Function() manager.GetApplicationByName(type))
        Assert.IsType(expected, application)
        If expected IsNot GetType(FlashApplication) Then WaitForLine("SetReturnValue: ", movie)
    End Sub

    ' A Flash tab detaches into its own window and comes back; closing it asks the movie to quit.
    <Fact>
    Public Sub TabDetachesAttachesAndAsksToQuit()
        Dim movie As String = Harness.Movie("TorririaDesktop.swf", Invoke("EVAL", "window.location.href"))
        Favourites("Oxalis", "Oxalis", "Oxalisñ" & movie)
        Dim manager As ApplicationManager = StartMainWindow()
        Dim application As IAbstractApplication = OnUi(Function() manager.GetApplicationByName("Oxalis"))

        OnUi(Sub() application.DetachApplication())
        Assert.IsType(Of FormTabParent)(OnUi(Function() CType(application, Control).FindForm()))

        OnUi(Sub() application.AttachApplication())
        Assert.IsType(Of PrisaliaMainForm)(OnUi(Function() CType(application, Control).FindForm()))

        OnUi(Sub() application.RequestClose())
        WaitForLine("CallFunction: ", "name=""Quitter""")
    End Sub

End Class
