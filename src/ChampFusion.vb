''' <summary>
''' Holds one merge field as three strings and rebuilds it from a text record split on "ò".
''' Deserialisation does not use the instance it is called on: it returns a new ChampFusion, or
''' Nothing when the input or its split is empty.
''' </summary>
Class ChampFusion
    Private pId As String
    Private pTypeChamp As String
    Private pValeur As String

    Public Function Deserialisation(ByVal chaine As String) As ChampFusion
        Dim monNouveauChamp As ChampFusion = Nothing
        Dim MyArray() As String = Nothing
        On Error GoTo L1

        If Vide(chaine) Then Return Nothing

        MyArray = Split(chaine, "ò")

        If TVide(MyArray) Then Return Nothing

        monNouveauChamp = New ChampFusion

        monNouveauChamp.id = MyArray(0)
        ' Missing parts stay Nothing: "A1òTexte" sets only id and TypeChamp. Parts beyond the
        ' third are ignored.
        If UBound(MyArray) > 0 Then
            monNouveauChamp.TypeChamp = MyArray(1)
            If UBound(MyArray) > 1 Then
                ' Only valeur has the escape token turned back into "ò", because a real "ò" in the
                ' record would have split it.
                monNouveauChamp.valeur = Replace(MyArray(2), "{OPERISFRAMEWORK_O_GRAVE}", "ò")
            End If
        End If
        Return monNouveauChamp
L0:
        Return Deserialisation
L1:
        WriteLog("ChampFusion.Deserialisation", Err.Number, Err.Description)
        Deserialisation = Nothing
        Resume L0
    End Function
    Public Property id() As String

        Get
            Return pId
        End Get
        Set(ByVal Value As String)
            pId = Value
        End Set
    End Property
    Public Property TypeChamp() As String
        Get
            Return pTypeChamp
        End Get
        Set(ByVal Value As String)
            pTypeChamp = Value
        End Set
    End Property
    Public Property valeur() As String
        Get
            Return pValeur
        End Get
        Set(ByVal Value As String)
            pValeur = Value
        End Set
    End Property
End Class
