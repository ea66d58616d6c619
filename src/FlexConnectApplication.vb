''' <summary>
''' Hosts a Flash local-connect player. The constructor points the log file at rapport.log in the
''' long form of the TEMP folder and keeps that folder, with a trailing backslash, as the temp path;
''' it also fills the HTML code and accent tables and sets the ExternalInterface response separator
''' to a comma. Legacy calls from the movie go to FrmFlash's FlashLocalConnect handler after it is
''' pointed at this container. Navigation always passes requestType=locale, and closing first sends
''' an EXIT call to the movie, ignoring any error.
''' </summary>
Public Class FlexConnectApplication
    Inherits FlashApplication

    Public Sub New(ByVal applicationName As String, ByVal applicationType As String, ByVal applicationUrl As String, Optional ByVal applicationTitle As String = Nothing)
        MyBase.New(applicationName, applicationType, applicationUrl, applicationTitle, False)

        logPath = APIWindows.API_GetLongFileName(Environ("TEMP"))
        If Strings.Right(logPath, 1) <> "\" Then logPath = logPath & "\"
        logPath = logPath & "rapport.log"

        tempPath = APIWindows.API_GetLongFileName(Environ("TEMP"))
        If Strings.Right(tempPath, 1) <> "\" Then tempPath = tempPath & "\"

        maxCodage = initialiserTableauxHTML(tCodeHTML, tCodeAccents)
        nomApp = "TorririaLocalConnect-Flex Player"
        ExternalInterface.SEP_RESPONSE = ","
    End Sub

    Protected Overrides Function legacyFlashCall(ByVal eventSender As Object, ByVal eventArgs As AxShockwaveFlashObjects._IShockwaveFlashEvents_FlashCallEvent) As Boolean
        FrmFlash.FlashLocalConnect = applicationContainer
        FrmFlash.FlashLocalConnect_FlashCall(eventSender, eventArgs)

        Return True
    End Function

    Public Overrides Sub Navigate(ByVal url As String)
        applicationContainer.FlashVars = "requestType=locale"

        MyBase.Navigate(url)
    End Sub

    Public Overrides Sub CloseApplication()
        Dim tab() As Object = {}
        ExternalInterface.LoadResponse(tab, New Object() {""})
        FrmFlash.FlashLocalConnect = applicationContainer
        Try
            FrmFlash.FlashLocalConnect.CallFunction(ExternalInterface.SetFlashCall("EXIT", "0", tab))
        Catch ex As Exception
        End Try

        MyBase.CloseApplication()
    End Sub
End Class
