Module APIFlashApplication
    '#### Récupérations des variables ###################
    Public monApp As New FrmApplication


    ''' <summary>
    ''' Ouvre une application Flash dans une Fenetre
    ''' </summary>
    ''' <param name="swfPath">Chemin de l'application Flash</param>
    ''' <param name="swfVars">Variables FlashVars de l'appli Flash</param>
    ''' <param name="title"></param>
    ''' <param name="top"></param>
    ''' <param name="left_Renamed"></param>
    ''' <param name="width"></param>
    ''' <param name="height"></param>
    ''' <returns>sucess ou non</returns>
    ''' <remarks></remarks>
    Public Function OpenApplication(ByVal swfPath As String, Optional ByVal swfVars As String = "", Optional ByVal title As String = "Application", Optional ByVal top As String = "", Optional ByVal left_Renamed As String = "", Optional ByVal width As Short = 300, Optional ByVal height As Short = 720) As Boolean
        '#### Chargement de l'application Flash ##############
        '### PREPARATION DE LA FORM ##########################
        On Error GoTo Err

        monApp.Text = title
        monApp.Width = width
        monApp.Height = height

        If IsNumeric(top) Then
            monApp.Top = CShort(top)
        Else
            monApp.Top = (Screen.PrimaryScreen.Bounds.Height - monApp.Height) / 2
        End If
        If IsNumeric(left_Renamed) Then
            monApp.Left = CShort(left_Renamed)
        Else
            monApp.Left = (Screen.PrimaryScreen.Bounds.Width - monApp.Width) / 2
        End If
        If swfVars <> "" Then
            monApp.FlashApplication.FlashVars = swfVars
        End If

        TestDownload(swfPath)
        monApp.FlashApplication.Movie = swfPath
        monApp.Show()
        APIWindows.OnTop(monApp, True)
        Return True
Ok:     'automatically return a boolean error value
        Exit Function
Err:    WriteLog("APIFlashApplication.openApplication", Err.Number, Err.Description)
        openApplication = False
        Resume Ok
    End Function

    ''' <summary>
    ''' Ferme une application Flash dans une Fenetre
    ''' </summary>
    ''' <returns>sucess ou non</returns>
    ''' <remarks></remarks>
    Public Function CloseApplication() As Boolean
        monApp.Hide()
        monApp.FlashApplication.Movie = "vide.swf"
        CloseApplication = True
    End Function

    Public Function TestDownload(ByRef url As String) As Boolean
        On Error GoTo Err
        Dim ObjHttp As Object

        ObjHttp = CreateObject("WinHttp.WinHttpRequest.5.1")
        ObjHttp.Open("GET", url, False)
        ObjHttp.send
        ObjHttp = Nothing
        Return True
Ok:     'automatically return a boolean error value
        Exit Function
Err:    WriteLog("Global.TestDownload", Err.Number, Err.Description)
        ObjHttp = Nothing
        TestDownload = False
        Resume Ok
    End Function

End Module
