''' <summary>
''' An application hosted in a Flash control: the movie's ExternalInterface calls reach
''' ProcessFlashCall, and what it does not take goes to the legacy DDC functions.
''' </summary>
Public Class FlashApplication
    Inherits AbstractFlashApplication

    Public Sub New(ByVal applicationName As String, ByVal applicationType As String, ByVal applicationUrl As String, ByVal applicationTitle As String, ByVal moduleFramework As Boolean)
        MyBase.New(applicationName, applicationType, applicationUrl, applicationTitle, moduleFramework)
        AddHandler applicationContainer.FlashCall, AddressOf applicationContainer_FlashCall
        ' The movie covers the whole application, which may then never paint: its own first paint
        ' loads it too.
        AddHandler applicationContainer.Paint, Sub(sender, e) InitialPaint()
    End Sub

    Private Sub applicationContainer_FlashCall(ByVal eventSender As Object, ByVal eventArgs As AxShockwaveFlashObjects._IShockwaveFlashEvents_FlashCallEvent)
        Dim arguments() As Object = Nothing
        Dim invokeName As String = ExternalInterface.ReadInvoke(eventArgs.request, arguments)
        If Not JSCall(eventSender, eventArgs, invokeName) Then legacyFlashCall(eventSender, eventArgs)
    End Sub

    ''' <summary>
    ''' Hands the call to ProcessFlashCall with its arguments as text: a string or a number as it
    ''' is, true or false, an array or an object as its XML, null or undefined as Nothing.
    ''' </summary>
    Protected Overridable Function JSCall(ByVal eventSender As Object, ByVal eventArgs As AxShockwaveFlashObjects._IShockwaveFlashEvents_FlashCallEvent, ByVal invokeName As String) As Boolean
        Dim arguments() As Object = Nothing
        Dim argumentsXML As New List(Of String)
        ExternalInterface.ReadInvoke(eventArgs.request, arguments, argumentsXML)
        Dim invokeArguments As New List(Of String)
        For i As Integer = 0 To arguments.Length - 1
            If TypeOf arguments(i) Is String Then
                invokeArguments.Add(CStr(arguments(i)))
            ElseIf TypeOf arguments(i) Is Boolean Then
                invokeArguments.Add(LCase(CStr(arguments(i))))
            ElseIf IsDBNull(arguments(i)) Then
                invokeArguments.Add(Nothing)
            ElseIf TypeOf arguments(i) Is Double Then
                invokeArguments.Add(CDbl(arguments(i)).ToString(Globalization.CultureInfo.InvariantCulture))
            Else
                invokeArguments.Add(argumentsXML(i))
            End If
        Next
        Return ProcessFlashCall(invokeName, invokeArguments)
    End Function

    ''' <summary>
    ''' Handles the calls common to every Flash application; False for those it does not take.
    ''' </summary>
    Protected Overridable Function ProcessFlashCall(ByVal invokeName As String, ByVal invokeArguments As List(Of String)) As Boolean
        Return False
    End Function

    ''' <summary>
    ''' The calls no handler took: the DDC functions of that name.
    ''' </summary>
    Protected Overridable Function legacyFlashCall(ByVal eventSender As Object, ByVal eventArgs As AxShockwaveFlashObjects._IShockwaveFlashEvents_FlashCallEvent) As Boolean
        Return Mdl_AppExterne.DDC_Appeler(eventArgs.request, applicationContainer)
    End Function

    Public Overrides Sub Navigate(ByVal url As String)
        applicationContainer.Movie = url
    End Sub

    Public Overrides Sub RequestReload()
        Navigate(ApplicationUrl)
    End Sub

    Protected Overrides Sub RequestResize(ByVal size As Size)
    End Sub

    ''' <summary>
    ''' Calls the movie's function with the arguments; True when the movie answers true, False when it
    ''' answers false, undefined or null, or could not be reached.
    ''' </summary>
    Protected Overrides Function SendMessageToContainer(ByVal scriptName As String, ByVal args() As Object) As Boolean
        Try
            Return applicationContainer.CallFunction(ExternalInterface.InvokeXML(scriptName, If(args, New Object() {}))) = "<true/>"
        Catch ex As Exception
            Return False
        End Try
    End Function

End Class
