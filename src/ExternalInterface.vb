Imports System.Reflection
Imports System.Text

''' <summary>
''' The ExternalInterface protocol of the Flash movies: the invoke requests they send, the values
''' they carry, and the invokes that answer them through CallFunction.
''' </summary>
Module ExternalInterface

    ' Joins the items of an array value into one response string.
    Public SEP_RESPONSE As String = ","

    ' The modules whose public functions a request may call by name.
    Private ReadOnly apiModules As Type() = {GetType(APIOffice), GetType(APIParametre), GetType(APIFlashApplication), GetType(APISig), GetType(Global_Renamed)}

    ''' <summary>
    ''' Adds values at the end of a response.
    ''' </summary>
    Public Sub LoadResponse(ByRef response() As Object, ByVal values() As Object)
        Dim start As Integer = If(response Is Nothing, 0, response.Length)
        ReDim Preserve response(start + values.Length - 1)
        Array.Copy(values, 0, response, start, values.Length)
    End Sub

    ''' <summary>
    ''' The invoke that calls the movie's function name with the code and the response values.
    ''' </summary>
    Public Function SetFlashCall(ByVal name As String, ByVal code As String, ByVal response() As Object) As String
        Return InvokeXML(name, New Object() {code}.Concat(response))
    End Function

    Friend Function InvokeXML(ByVal name As String, ByVal values As IEnumerable(Of Object)) As String
        Dim xml As New StringBuilder("<invoke name=""" & name & """ returntype=""xml""><arguments>")
        For Each value As Object In values
            xml.Append(ValueXML(value))
        Next
        Return xml.Append("</arguments></invoke>").ToString()
    End Function

    ''' <summary>
    ''' A value as ExternalInterface writes it. An array's items are joined with SEP_RESPONSE.
    ''' </summary>
    Friend Function ValueXML(ByVal value As Object) As String
        If value Is Nothing OrElse IsDBNull(value) Then Return "<null/>"
        If TypeOf value Is Boolean Then Return If(CBool(value), "<true/>", "<false/>")
        If TypeOf value Is String Then Return "<string>" & EncodeXML(CStr(value)) & "</string>"
        If TypeOf value Is Array Then Return ValueXML(String.Join(SEP_RESPONSE, CType(value, Array).Cast(Of Object)().Select(Function(item) CStr(item))))
        If IsNumeric(value) Then Return "<number>" & CDbl(value).ToString(Globalization.CultureInfo.InvariantCulture) & "</number>"
        Return ValueXML(CStr(value))
    End Function

    Friend Function EncodeXML(ByVal text As String) As String
        Return text.Replace("&", "&amp;").Replace("<", "&lt;").Replace(">", "&gt;").Replace("""", "&quot;").Replace("'", "&apos;")
    End Function

    ''' <summary>
    ''' Replaces each entity of the text by its character, as the tables of initialiserTableauxHTML
    ''' give them; an entity they don't hold stays as it is.
    ''' </summary>
    Friend Function DecodeEntities(ByVal text As String) As String
        If tCodeHTML Is Nothing Then maxCodage = initialiserTableauxHTML(tCodeHTML, tCodeAccents)
        Dim decoded As New StringBuilder()
        Dim position As Integer = 0
        Do
            Dim start As Integer = text.IndexOf("&"c, position)
            Dim finish As Integer = If(start < 0, -1, text.IndexOf(";"c, start))
            If finish < 0 Then Exit Do
            Dim index As Integer = Array.IndexOf(tCodeHTML, text.Substring(start, finish - start + 1), 0, maxCodage)
            decoded.Append(text, position, start - position)
            decoded.Append(If(index < 0, text.Substring(start, finish - start + 1), tCodeAccents(index)))
            position = finish + 1
        Loop
        Return decoded.Append(text.Substring(position)).ToString()
    End Function

    ''' <summary>
    ''' The first node of xml that starts with openTag, through its matching closing tag; "" when
    ''' there is none.
    ''' </summary>
    Public Function GetNode(ByVal xml As String, ByVal openTag As String) As String
        Dim start As Integer = xml.IndexOf(openTag, StringComparison.Ordinal)
        If start < 0 Then Return ""
        Dim tagName As String = openTag.Trim("<"c, ">"c, "/"c).Split(" "c)(0)
        Dim depth As Integer = 0
        Dim position As Integer = start
        Do
            Dim nextOpen As Integer = xml.IndexOf("<" & tagName, position, StringComparison.Ordinal)
            Dim nextClose As Integer = xml.IndexOf("</" & tagName & ">", position, StringComparison.Ordinal)
            If nextClose < 0 Then Return ""
            If nextOpen >= 0 AndAlso nextOpen < nextClose Then
                depth += 1
                position = nextOpen + tagName.Length + 1
            Else
                depth -= 1
                position = nextClose + tagName.Length + 3
                If depth = 0 Then Return xml.Substring(start, position - start)
            End If
        Loop
    End Function

    ''' <summary>
    ''' Reads the invoke's name and its typed arguments: a string, a number (Double), true or
    ''' false, null or undefined (DBNull.Value), an array (Object()) or an object (a dictionary of
    ''' its properties); argumentsXML, when given, receives each argument as its XML.
    ''' </summary>
    Public Function ReadInvoke(ByVal request As String, ByRef arguments() As Object, Optional ByVal argumentsXML As List(Of String) = Nothing) As String
        Dim nameStart As Integer = request.IndexOf("name=""", StringComparison.Ordinal) + 6
        Dim name As String = request.Substring(nameStart, request.IndexOf(""""c, nameStart) - nameStart)
        Dim values As New List(Of Object)
        Dim position As Integer = request.IndexOf("<arguments>", StringComparison.Ordinal)
        If position >= 0 Then
            position += "<arguments>".Length
            While request.Substring(position).TrimStart().StartsWith("<") AndAlso Not request.Substring(position).TrimStart().StartsWith("</arguments>")
                Dim start As Integer = position
                values.Add(ReadValue(request, position))
                If argumentsXML IsNot Nothing Then argumentsXML.Add(request.Substring(start, position - start).Trim())
            End While
        End If
        arguments = values.ToArray()
        Return name
    End Function

    ' Reads the value that starts at position and moves position past it.
    Private Function ReadValue(ByVal xml As String, ByRef position As Integer) As Object
        position = xml.IndexOf("<"c, position)
        Dim tagEnd As Integer = xml.IndexOf(">"c, position)
        Dim tag As String = xml.Substring(position + 1, tagEnd - position - 1)
        position = tagEnd + 1
        If tag.EndsWith("/") Then
            Select Case tag.TrimEnd("/"c).Trim()
                Case "true" : Return True
                Case "false" : Return False
                Case "string" : Return ""
                Case "array" : Return New Object() {}
                Case "object" : Return New Dictionary(Of String, Object)
                Case Else : Return DBNull.Value
            End Select
        End If
        Select Case tag
            Case "string", "number"
                Dim closing As Integer = xml.IndexOf("</" & tag & ">", position, StringComparison.Ordinal)
                Dim text As String = xml.Substring(position, closing - position)
                position = closing + tag.Length + 3
                If tag = "number" Then Return Double.Parse(text, Globalization.CultureInfo.InvariantCulture)
                Return DecodeEntities(text)
            Case "array", "object"
                Dim properties As New Dictionary(Of String, Object)
                Do
                    Dim nextTag As Integer = xml.IndexOf("<"c, position)
                    If xml.Substring(nextTag).StartsWith("</" & tag & ">") Then
                        position = nextTag + tag.Length + 3
                        Exit Do
                    End If
                    Dim idStart As Integer = xml.IndexOf("id=""", nextTag, StringComparison.Ordinal) + 4
                    Dim id As String = xml.Substring(idStart, xml.IndexOf(""""c, idStart) - idStart)
                    position = xml.IndexOf(">"c, idStart) + 1
                    properties(DecodeEntities(id)) = ReadValue(xml, position)
                    position = xml.IndexOf("</property>", position, StringComparison.Ordinal) + "</property>".Length
                Loop
                If tag = "object" Then Return properties
                Return properties.OrderBy(Function(p) CInt(p.Key)).Select(Function(p) p.Value).ToArray()
            Case Else
                Return DBNull.Value
        End Select
    End Function

    ''' <summary>
    ''' Calls the API function that the request names with its arguments, and sends its result to
    ''' the movie: this runs after the FlashCall event has returned, so the answer is an invoke of
    ''' the same name given to CallFunction, with the code "0", or "1" and the error when the call
    ''' fails.
    ''' </summary>
    Public Sub GetFlashRequest(ByVal request As String, ByVal flash As Object)
        Dim arguments() As Object = Nothing
        Dim name As String = ReadInvoke(request, arguments)
        Dim response() As Object = {}
        Dim code As String = "0"
        Try
            LoadResponse(response, New Object() {CallApi(name, arguments)})
        Catch ex As Exception
            If TypeOf ex Is TargetInvocationException Then ex = ex.InnerException
            WriteLog("ExternalInterface.GetFlashRequest " & name, Err.Number, ex.Message)
            code = "1"
            LoadResponse(response, New Object() {ex.Message})
        End Try
        flash.CallFunction(SetFlashCall(name, code, response))
    End Sub

    ' Calls the public function of that name (case aside) whose parameters take the arguments,
    ' each converted to its parameter's type; missing optional ones take their default. The
    ' document functions are those of the chosen writer (APIOffice.SetWriter).
    Private Function CallApi(ByVal name As String, ByVal arguments() As Object) As Object
        Dim targets As New List(Of Tuple(Of Object, MethodInfo()))
        For Each apiModule As Type In apiModules
            targets.Add(Tuple.Create(Of Object, MethodInfo())(Nothing, apiModule.GetMethods(BindingFlags.Public Or BindingFlags.Static)))
        Next
        If APIOffice.myWriter IsNot Nothing Then targets.Add(Tuple.Create(Of Object, MethodInfo())(APIOffice.myWriter, GetType(_Office).GetMethods()))
        For Each target As Tuple(Of Object, MethodInfo()) In targets
            For Each method As MethodInfo In target.Item2
                Dim parameters As ParameterInfo() = method.GetParameters()
                If Not String.Equals(method.Name, name, StringComparison.OrdinalIgnoreCase) OrElse arguments.Length > parameters.Length _
                    OrElse parameters.Skip(arguments.Length).Any(Function(p) Not p.IsOptional) Then Continue For
                Dim values(parameters.Length - 1) As Object
                For i As Integer = 0 To parameters.Length - 1
                    Dim parameterType As Type = parameters(i).ParameterType
                    If parameterType.IsByRef Then parameterType = parameterType.GetElementType()
                    If i >= arguments.Length Then
                        values(i) = parameters(i).DefaultValue
                    ElseIf IsDBNull(arguments(i)) OrElse parameterType Is GetType(Object) Then
                        values(i) = If(IsDBNull(arguments(i)) AndAlso parameterType IsNot GetType(Object), Nothing, arguments(i))
                    Else
                        values(i) = CTypeDynamic(arguments(i), parameterType)
                    End If
                Next
                Dim result As Object = method.Invoke(target.Item1, values)
                ' A Sub of the API modules (GetParameter) gives its value through its ByRef String.
                Dim given As ParameterInfo = parameters.FirstOrDefault(Function(p) p.ParameterType Is GetType(String).MakeByRefType())
                If method.ReturnType Is GetType(Void) AndAlso target.Item1 Is Nothing AndAlso given IsNot Nothing Then Return values(given.Position)
                Return result
            Next
        Next
        Throw New MissingMethodException("Fonction inconnue : " & name)
    End Function

End Module
