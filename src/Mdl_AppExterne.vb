''' <summary>
''' What the DDC_* functions answer the DDC movie with: the value given to SetReturnValue, and the
''' invokes pushed to it through CallFunction.
''' </summary>
Module Mdl_AppExterne

    ''' <summary>
    ''' The values as one array value for SetReturnValue.
    ''' </summary>
    Public Function sSetReturnValueXML(ByVal ParamArray values() As Object) As String
        Dim xml As New System.Text.StringBuilder("<array>")
        For i As Integer = 0 To values.Length - 1
            xml.Append("<property id=""" & i & """>" & ExternalInterface.ValueXML(values(i)) & "</property>")
        Next
        Return xml.Append("</array>").ToString()
    End Function

    ''' <summary>
    ''' The invoke that calls the movie's function name with the arguments.
    ''' </summary>
    Public Function sInvokeFlashXML(ByVal name As String, ByVal args() As String) As String
        Return ExternalInterface.InvokeXML(name, args)
    End Function

    ''' <summary>
    ''' Sends an invoke to the DDC application's movie.
    ''' </summary>
    Public Sub DDC_EnvoyerChaineVersFlex(ByVal xml As String)
        myDDC_MDI.applicationContainer.CallFunction(xml)
    End Sub

    ''' <summary>
    ''' Empties every slot of a reply before it is filled.
    ''' </summary>
    Public Sub initXMLParam(ByRef aXMLParam() As String)
        For i As Integer = 0 To UBound(aXMLParam)
            aXMLParam(i) = ""
        Next
    End Sub

    ' The prefixes of the functions that the DDC movie calls by name.
    Private ReadOnly prefixesDDC As String() = {"DDC_", "SIG_", "VisDGI_", "Retour_SIG_"}

    ''' <summary>
    ''' Calls the DDC function that the request names, case aside, in the form its signature asks:
    ''' the request's arguments as tParam, the movie as oFlex, the DDC application's window as
    ''' oForm and its PrintDialog1, and single values taken from tParam in order.
    ''' DDC_CourrierAttacher is DDC_CourrierOuvrir closing the letter to attach it. False when no
    ''' function has that name.
    ''' </summary>
    Public Function DDC_Appeler(ByVal request As String, ByVal oFlex As AxShockwaveFlashObjects.AxShockwaveFlash) As Boolean
        Dim tParam() As Object = Nothing
        Dim name As String = ExternalInterface.ReadInvoke(request, tParam)
        Dim attacher As Boolean = String.Equals(name, "DDC_CourrierAttacher", StringComparison.OrdinalIgnoreCase)
        If attacher Then name = "DDC_CourrierOuvrir"
        If Not prefixesDDC.Any(Function(prefix) name.StartsWith(prefix, StringComparison.OrdinalIgnoreCase)) Then Return False
        Dim method As Reflection.MethodInfo = GetType(Mdl_AppExterne).Assembly.GetTypes() _
            .Where(Function(t) t.IsDefined(GetType(CompilerServices.StandardModuleAttribute), False)) _
            .SelectMany(Function(t) t.GetMethods(Reflection.BindingFlags.Public Or Reflection.BindingFlags.Static)) _
            .FirstOrDefault(Function(m) String.Equals(m.Name, name, StringComparison.OrdinalIgnoreCase))
        If method Is Nothing Then Return False

        Dim parameters As Reflection.ParameterInfo() = method.GetParameters()
        Dim values(parameters.Length - 1) As Object
        Dim nextValue As Integer = 0
        For i As Integer = 0 To parameters.Length - 1
            Dim parameterType As Type = parameters(i).ParameterType
            If parameterType.IsByRef Then parameterType = parameterType.GetElementType()
            If parameterType Is GetType(AxShockwaveFlashObjects.AxShockwaveFlash) Then
                values(i) = oFlex
            ElseIf parameterType Is GetType(Form) Then
                values(i) = myDDC_MDI.FindForm()
            ElseIf parameterType Is GetType(PrintDialog) Then
                values(i) = myDDC_MDI.PrintDialog1
            ElseIf parameterType.IsArray OrElse parameters(i).Name = "tParam" Then
                values(i) = tParam
            ElseIf parameters(i).IsOptional Then
                values(i) = If(attacher AndAlso parameterType Is GetType(Boolean), True, parameters(i).DefaultValue)
            Else
                values(i) = If(nextValue < tParam.Length AndAlso Not IsDBNull(tParam(nextValue)), CTypeDynamic(tParam(nextValue), parameterType), Nothing)
                nextValue += 1
            End If
        Next
        Try
            method.Invoke(Nothing, values)
        Catch ex As Reflection.TargetInvocationException
            Erreur(method.Name, Err.Number, ex.InnerException.Message)
        End Try
        Return True
    End Function

End Module
