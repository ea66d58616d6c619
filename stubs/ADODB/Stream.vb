' Stand-in for the Windows COM component ADODB.Stream, created by ProgId: only what Prisalia
' calls, a text stream written to a file in the chosen Charset.
Imports System.Runtime.InteropServices

Namespace ADODB

    <ProgId("ADODB.Stream")>
    Public Class Stream
        Private ReadOnly buffer As New Text.StringBuilder()

        Public Property Charset As String = "Unicode"
        Public Property Position As Integer

        Public Sub Open()
            buffer.Clear()
        End Sub

        Public Sub WriteText(ByVal data As String)
            buffer.Append(data)
        End Sub

        ' Writes the text in the Charset; ADODB puts a byte-order mark before Unicode texts.
        Public Sub SaveToFile(ByVal fileName As String)
            Dim encoding As Text.Encoding = Text.Encoding.GetEncoding(Charset)
            Dim bytes As Byte() = encoding.GetBytes(buffer.ToString())
            Using output As New IO.FileStream(fileName, IO.FileMode.Create)
                Dim preamble As Byte() = encoding.GetPreamble()
                output.Write(preamble, 0, preamble.Length)
                output.Write(bytes, 0, bytes.Length)
            End Using
        End Sub
    End Class

End Namespace
