''' <summary>
''' Plain record with public fields; Mode and Code are untyped Objects.
''' </summary>
Friend Class VariableEquiv_V3
	'Champs de la variable
	Public nom As String
	Public NomEquiv As String
	Public Mode As Object
	Public Code As Object
End Class
