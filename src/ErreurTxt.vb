Friend Class ErreurTxt

    'Variables  :
    '************

    Public ErrLib As String
    ' msg d'aide supplémentaire
    Public ErrCode As Integer
    ' code erreur = 0 --> pas d'erreur
    Private ErrLg As Integer
    ' nombre de caractere de ErrorMsg
    Public ErrPos As Integer
    ' position du curseur dans la chaine en cours
    Public NbErr As Integer
    ' nombre d'erreur


    'Procédures : 
    ' *************

    Public Function ErreurChargement(ByRef liberr As String) As Short

        On Error Resume Next

        ErrCode = 1

        ' Mid assignment never lengthens ErrLib, so it is padded with 10000 spaces before a
        ' message that would not fit.
        If Len(liberr) + ErrPos > ErrLg Then
            ErrLib = ErrLib & Space(10000)
            ErrLg = ErrLg + 10000 - 2
        End If

        Mid(ErrLib, ErrPos) = liberr & vbCrLf

        ' Skips the message and its CrLf, e.g. a 3-character message at 1 moves ErrPos to 6.
        ErrPos = Len(liberr) + ErrPos + 2
        NbErr = NbErr + 1

        ErreurChargement = 0
    End Function

    Private Sub Class_Initialize_Renamed()
        ErrCode = 0
        ErrLg = 1
        ErrPos = 1
        ErrLib = " "
        NbErr = 0
    End Sub

    Public Sub New()
        MyBase.New()
        Class_Initialize_Renamed()
    End Sub

End Class
