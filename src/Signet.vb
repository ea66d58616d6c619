' Holds a record made of an id, a type, a text content and an array of several ids, and rebuilds
' one from a string whose fields are separated by ò. Deserialisation is called on an existing
' instance but returns a new object, leaving the caller unchanged. It returns Nothing for empty
' input and after logging any error.
Imports Microsoft.VisualBasic.Compatibility
Class Signet
    Private pId As String
    Private pTypeSignet As String
    Private pContenu As String
    Private pIdsMulti() As String

    Public Property id() As String
        Get
            id = pId
        End Get
        Set(ByVal value As String)
            pId = value
        End Set
    End Property
    Public Property TypeSignet() As String
        Get
            TypeSignet = pTypeSignet
        End Get
        Set(ByVal value As String)
            pTypeSignet = value
        End Set
    End Property
    Public Property Contenu() As String
        Get
            Contenu = pContenu
        End Get
        Set(ByVal value As String)
            pContenu = value
        End Set
    End Property
    ''' <summary>
    ''' Both accessors go through VB6.CopyArray, so callers receive and hand over copies and never
    ''' share the stored array.
    ''' </summary>
    Public Property idsMulti() As String()
        Get
            idsMulti = VB6.CopyArray(pIdsMulti)
        End Get
        Set(ByVal value() As String)
            pIdsMulti = VB6.CopyArray(value)
        End Set
    End Property

    Public Function Deserialisation(ByVal chaine As String) As Signet
        On Error GoTo erreurDeserialisation
        Deserialisation = Nothing
        If Vide(chaine) Then Exit Function
        ' Fields after the third are ignored, and a missing type or content stays Nothing.
        Dim tableau() As String = Split(chaine, "ò")
        If TVide(tableau) Then Exit Function
        Deserialisation = New Signet()
        Deserialisation.id = tableau(0)
        If UBound(tableau) > 0 Then
            Deserialisation.TypeSignet = tableau(1)
            If UBound(tableau) > 1 Then
                ' A literal ò inside the content travels as this placeholder, so
                ' 12òAòx{OPERISFRAMEWORK_O_GRAVE}y gives id 12, type A and content xòy.
                Deserialisation.Contenu = Replace(tableau(2), "{OPERISFRAMEWORK_O_GRAVE}", "ò")
            End If
        End If
        Exit Function
erreurDeserialisation:
        WriteLog("Signet.Deserialisation", Err.Number, Err.Description)
        Deserialisation = Nothing
    End Function

End Class
