''' <summary>
''' Plain field holders: one ties commune code, strRefCad and strProp to a theme name, and the other
''' gives a theme a colour id, R, G and B values and a visibility flag.
''' </summary>
Friend Class classParcelleTheme

    Public strCodeCommune As String
    Public strRefCad As String
    Public strProp As String
    Public strNomTheme As String
End Class

Friend Class classTheme

    Public strNomTheme As String
    Public intIdCouleur As Integer
    Public intR As Integer
    Public intG As Integer
    Public intB As Integer
    Public blnVisible As Boolean

End Class
