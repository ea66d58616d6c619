' Part of the Word and the OpenOffice stand-ins (compiled into each): the text that an editor takes
' in from an RTF or an HTML file, each paragraph ending with the editor's paragraph mark.
Imports System.Text
Imports System.Text.RegularExpressions

Friend Module RichText

    ' An RTF text without its control words and the groups that hold no text (font and colour
    ' tables, styles, information); \par ends a paragraph and \'hh is a Windows-1252 character.
    Friend Function FromRtf(ByVal text As String, ByVal paragraph As String) As String
        text = Regex.Replace(text, "\\par[d]?\b ?", paragraph)
        text = Regex.Replace(text, "\\'([0-9a-fA-F]{2})", Function(m) Encoding.GetEncoding(1252).GetString({Convert.ToByte(m.Groups(1).Value, 16)}))
        Do
            Dim group As Match = Regex.Match(text, "\{\\(\*|fonttbl|colortbl|stylesheet|info)")
            If Not group.Success Then Exit Do
            Dim depth As Integer = 0, position As Integer = group.Index
            Do
                depth += If(text(position) = "{"c, 1, If(text(position) = "}"c, -1, 0))
                position += 1
            Loop Until depth = 0
            text = text.Remove(group.Index, position - group.Index)
        Loop
        Return Regex.Replace(text, "\\[a-z]+-?\d* ?|[{}]|\r?\n", "").Trim(" "c)
    End Function

    ' An HTML text without its tags; a line break or the end of a paragraph ends a paragraph.
    Friend Function FromHtml(ByVal text As String, ByVal paragraph As String) As String
        Return Net.WebUtility.HtmlDecode(Regex.Replace(Regex.Replace(text, "<br\s*/?>|</p>", paragraph, RegexOptions.IgnoreCase), "<[^>]*>|\r?\n", "")).Trim()
    End Function

End Module
