''' <summary>
''' Holds one variable's nom, format, label, TypeFmt and NomEX fields.
''' </summary>
Friend Class Variable_V3
	Public nom As String
	Public Fmt As String
	Public Libelle As String
	Public TypeFmt As Short
	Public NomEX As String
End Class
