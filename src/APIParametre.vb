Module APIParametre

    Public myAppParameters As New AppParametre

    ''' <summary>
    ''' Lecture des paramètres de l'application
    ''' </summary>
    ''' <param name="parameters">string de parametres</param>
    ''' <returns>True ; False si erreur</returns>
    Public Function SetParameters(ByVal parameters As String) As Boolean

        On Error GoTo Err_

        ' Must be set before Initialize, which reads DDE/MODE from it.
        myAppParameters.FlexString = parameters

        Initialize()

        ' Val("2") selects the mapping program and Val("3") the permits program. A blank or other
        ' mode sets up neither and still returns True.
        If Val(APISig.modeDdeSig) = INTERFACE_DDE_APPIA Then
            DDE_APPIA_Initialisation(mainApp, mainApp.TxtDDE)
        ElseIf Val(APISig.modeDdeSig) = INTERFACE_DDE_SERCLURBA Then
            DDE_SERCLURBA_Initialisation()
        End If

        SetParameters = True

Exit_:
        Exit Function
Err_:
        WriteLog("APIParametre", Err.Number, Err.Description)
        SetParameters = False
        Resume Exit_

    End Function

    ''' <summary>
    ''' Procedure pour récupérer la valeur du parametre dans myAppParameters (classe ClassLibraryPrisalia.AppParametre)
    ''' </summary>
    Private Sub Initialize()

        On Error GoTo Err_

        ' There is no default, so a missing mode reads as "" and Val gives 0.
        GetParameter("DDE", "MODE", APISig.modeDdeSig)

Exit_:
        Exit Sub
Err_:
        WriteLog("AppParametre.Initialize", Err.Number, Err.Description)
        Resume Exit_
    End Sub

    ''' <summary>
    ''' Fonctions contenant les informations des paramètres présent dans le fichier de configuration
    ''' </summary>
    ''' <param name="category">Categorie du parametre</param>
    ''' <param name="item">Identifiant du parametre</param>
    ''' <param name="Value">Valeur du parametre</param>
    ''' <param name="defaultValue">Valeur par défaut</param>
    Public Sub GetParameter(ByVal category As String, ByVal item As String, ByRef Value As String, Optional ByVal defaultValue As String = "")

        On Error GoTo Err_

        ' If reading fails, the error is logged and Value keeps what the caller passed.
        Value = myAppParameters.GetValue(category, item)

        ' A blank or whitespace-only value is replaced by the default, which is "" when none is
        ' given.
        If Trim(Value) = vbNullString Then Value = defaultValue

Exit_:
        Exit Sub
Err_:
        WriteLog("APIParametre.GetParameter", Err.Number, Err.Description)
        Resume Exit_
    End Sub

End Module
