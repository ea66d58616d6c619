''' <summary>
''' Holds only a bookmark name, with an empty constructor.
''' </summary>
Friend Class Signet_V3
  Public nom As String
  Public Sub New()
  End Sub

End Class
