Partial Public MustInherit Class AbstractApplication(Of T As {New, Control})

    ''' <summary>
    ''' Tells the hosted application the new size of its container.
    ''' </summary>
    Protected MustOverride Sub RequestResize(ByVal size As System.Drawing.Size)

    ''' <summary>
    ''' Calls a function of the hosted application. False when it could not be reached.
    ''' </summary>
    Protected MustOverride Function SendMessageToContainer(ByVal scriptName As String, ByVal args() As Object) As Boolean

    Protected Function SendMessageToContainer(ByVal scriptName As String) As Boolean
        Return SendMessageToContainer(scriptName, Nothing)
    End Function

    Protected Function SendMessageToContainer(ByVal scriptName As String, ByVal arg0 As Object, ByVal ParamArray rest() As Object) As Boolean
        Return SendMessageToContainer(scriptName, New Object() {arg0}.Concat(rest).ToArray())
    End Function

    Private Function IAbstractApplication_SendMessageToContainer(ByVal scriptName As String, ByVal ParamArray args() As Object) As Boolean Implements IAbstractApplication.SendMessageToContainer
        Return SendMessageToContainer(scriptName, args)
    End Function

End Class
