' Stand-in for the Windows COM component MSXML2.DOMDocument (msxml), created by ProgId: only what
' Prisalia calls, an element whose dataType "bin.base64" turns its text into bytes and back.
Imports System.Runtime.InteropServices

Namespace MSXML2

    <ProgId("MSXML2.DOMDocument")>
    Public Class DOMDocument
        Public Function createElement(ByVal tagName As String) As IXMLDOMElement
            Return New IXMLDOMElement(tagName)
        End Function
    End Class

    <ProgId("MSXML2.DOMDocument.6.0")>
    Public Class DOMDocument60
        Inherits DOMDocument
    End Class

    <ProgId("MSXML2.DOMDocument.5.0")>
    Public Class DOMDocument50
        Inherits DOMDocument
    End Class

    <ProgId("MSXML2.DOMDocument.4.0")>
    Public Class DOMDocument40
        Inherits DOMDocument
    End Class

    <ProgId("MSXML2.DOMDocument.2.0")>
    Public Class DOMDocument20
        Inherits DOMDocument
    End Class

    Public Class IXMLDOMElement
        Public ReadOnly nodeName As String
        Public Property dataType As String
        Public Property Text As String = ""

        Public Sub New(ByVal tagName As String)
            nodeName = tagName
        End Sub

        ' The value as its data type gives it: bytes for bin.base64, else the text.
        Public Property nodeTypedValue As Object
            Get
                If dataType = "bin.base64" Then Return Convert.FromBase64String(Text)
                Return Text
            End Get
            Set(ByVal value As Object)
                If dataType = "bin.base64" Then
                    ' MSXML breaks the encoded text into lines of 72 characters.
                    Dim encoded As String = Convert.ToBase64String(CType(value, Byte()))
                    Dim lines As New Text.StringBuilder()
                    For i As Integer = 0 To encoded.Length - 1 Step 72
                        If i > 0 Then lines.Append(vbLf)
                        lines.Append(encoded.Substring(i, Math.Min(72, encoded.Length - i)))
                    Next
                    Text = lines.ToString()
                Else
                    Text = CStr(value)
                End If
            End Set
        End Property
    End Class

End Namespace
