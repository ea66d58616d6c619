''' <summary>
''' Routes runtime errors either to the Flex container or to a message box. Erreur picks the route
''' by error number. ErreurVersFlex packs the function name, number and description into a
''' DDC_ErreurContainer call. ErreurVersVB is the message-box fallback that each of the other two
''' uses when its own handler fires.
''' </summary>
Module Mdl_Erreur

    Public Sub Erreur(ByRef sNomFonction As String, ByRef sErrNumber As Integer, ByRef sErrDescription As String)

        On Error GoTo ControleErreur

        ' For -404, only the description is shown, with the function name as the title. Error 440
        ' is dropped with no report, and every other number goes to Flex.
        Select Case sErrNumber

            Case -404
                MsgBox(sErrDescription, MsgBoxStyle.Critical, sNomFonction)

            Case 440

            Case Else
                ErreurVersFlex(sNomFonction, sErrNumber, sErrDescription)

        End Select

        Exit Sub

ControleErreur:
        ErreurVersVB(sNomFonction, sErrNumber, sErrDescription)

    End Sub

    Public Sub ErreurVersFlex(ByRef sNomFonction As String, ByRef sErrNumber As Integer, ByRef sErrDescription As String)

        On Error GoTo ControleErreur

        Dim tParam(2), sChaine As String

        tParam(0) = sNomFonction
        tParam(1) = CStr(sErrNumber)
        tParam(2) = sErrDescription
        sChaine = sInvokeFlashXML("DDC_ErreurContainer", tParam)
        DDC_EnvoyerChaineVersFlex(sChaine)

        Exit Sub

ControleErreur:
        ErreurVersVB(sNomFonction, sErrNumber, sErrDescription)

    End Sub

    Public Sub ErreurVersVB(ByRef sNomFonction As String, ByRef sErrNumber As Integer, ByRef sErrDescription As String)

        On Error GoTo ControleErreur

        MsgBox("Fonction : " & sNomFonction & vbCrLf & "Erreur numéro : " & CStr(sErrNumber) & vbCrLf & "Libéllé : " & sErrDescription, MsgBoxStyle.Critical)

        Exit Sub
ControleErreur:
        MsgBox("Fonction : ErreurVersVB" & vbCrLf & "Erreur numéro : " & CStr(Err.Number) & vbCrLf & "Libéllé : " & Err.Description & " " & Err.Source, MsgBoxStyle.Critical)

    End Sub

End Module
