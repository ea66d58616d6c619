''' <summary>
''' Opens a file or URL on request from the Flash front end and sends a reply back to it.
''' DDC_OuvrirCourrier reads the path and an optional opening mode, calls openURL, then returns an
''' XML answer through the Flash control. openURL either opens the path in the shell, loads it into
''' the G_ApCourrier editor, or sends it to print.
''' </summary>
Module Mdl_UrlExterne


    '-----------------------------------------------------------------------------------------------------
    'Ouvrir un courrier
    '-----------------------------------------------------------------------------------------------------
    'Fonction utilisée: openURL, sSetReturnValueXML
    'Fonction appelée par: index.html
    'Arguments: tParam
    '           tParam(0) = Fichier à ouvrir
    '           tParam(3) = Mode d'ouverture
    '-----------------------------------------------------------------------------------------------------
    Public Function DDC_OuvrirCourrier(ByRef tParam() As Object, ByRef oFlex As AxShockwaveFlashObjects.AxShockwaveFlash) ' As Object

        ' Errors raised here, or thrown by openURL, jump to the label below and are reported
        ' through Erreur, so Flash then receives no reply.
        On Error GoTo DDC_OuvrirCourrierErr

        Dim tRetour(3) As String
        Dim cFile As String
        Dim cMode As Short

        ' An empty path skips all work, and no reply is sent to Flash.
        If tParam(0) <> "" Then

            ' The reply holds four strings, the function name, the path and two empty fields,
            ' which sSetReturnValueXML serializes.
            tRetour(0) = "DDC_OuvrirCourrier"
            tRetour(1) = tParam(0)
            tRetour(2) = ""
            tRetour(3) = ""

            'Selectionner le mode d'ouverture
            If UBound(tParam) > 2 Then
                ' Four or more parameters supply the mode in tParam(3); for example "3" becomes 3
                ' and prints the file.
                cFile = CStr(tParam(0))
                cMode = CShort(tParam(3))
                'Ouvrir le document
                openURL(cFile, cMode)
            Else
                'Ouvrir le document
                cFile = CStr(tParam(0))
                ' Fewer parameters default to mode 1, the browser open.
                cMode = CShort(1)
                openURL(cFile, cMode)
            End If

            'Retourner
            oFlex.SetReturnValue(Mdl_AppExterne.sSetReturnValueXML(tRetour))

        End If

        Exit Function
        Resume Next
DDC_OuvrirCourrierErr:
        Call Erreur("DDC_OuvrirCourrier", Err.Number, Err.Description)

    End Function

    '-----------------------------------------------------------------------------------------------------
    'Ouvrir les URL associées
    ' cible de DDC
    '-----------------------------------------------------------------------------------------------------
    Public Sub openURL(ByRef url As String, Optional ByRef modeOuverture As Short = 1)

        ' Turns off error trapping here so each failure reaches the caller's handler.
        On Error GoTo 0

        Select Case modeOuverture
            Case 1 'Navigateur
                ' ShellExecute returns 32 or less on failure, which is turned into an exception.
                If ShellExecute(myDDC_MDI.Handle.ToInt32, "open", url, vbNullString, vbNullString, SW_SHOWNORMAL) <= 32 Then
                    Throw New InvalidOperationException("Impossible d'ouvrir : " & url)
                End If
            Case 2 'Writer
                ' Mode 2 starts the editor before loading the document, then maximizes it.
                G_ApCourrier.OpenEditor()
                G_ApCourrier.OpenDocument(url)
                G_ApCourrier.MaximizeEditor()
            Case 3 'Impression
                If ShellExecute(myDDC_MDI.Handle.ToInt32, "print", url, vbNullString, vbNullString, SW_SHOWNORMAL) <= 32 Then
                    Throw New InvalidOperationException("Impossible d'imprimer : " & url)
                End If
            ' Any other mode value, such as 0 or 4, behaves like mode 1.
            Case Else 'Comportement par défaut
                If ShellExecute(myDDC_MDI.Handle.ToInt32, "open", url, vbNullString, vbNullString, SW_SHOWNORMAL) <= 32 Then
                    Throw New InvalidOperationException("Impossible d'ouvrir : " & url)
                End If
        End Select
    End Sub
End Module
