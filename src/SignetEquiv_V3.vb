''' <summary>
''' Pairs a bookmark name with the name of its equivalent catalogue bookmark.
''' </summary>
Friend Class SignetEquiv_V3
  Public nom As String
  Public NomEquiv As String
  Public Sub New()
  End Sub

End Class
