' Hosts a Flash movie in a window with a system tray icon and relays messages between the movie
' and the program. On load, LancementFeuille reads the command line into the movie path, Flash
' variables and debug flag, then loads the movie and registers the tray icon. The first call from
' the movie goes to Timer1, and calls that arrive while Timer1 is enabled are held in requestFIFO
' until Timer1_Tick processes them in order. Showing or minimizing the window sends SHOW or HIDE
' to the movie, and closing sends EXIT and waits five seconds before the process ends.
Option Strict Off
Option Explicit On
Imports Microsoft.VisualBasic.Compatibility
Friend Class FrmFlash
	Inherits System.Windows.Forms.Form
    Private Declare Sub ExitProcess Lib "kernel32" (ByVal uExitCode As Integer)
	
    Dim pathSwf As String
    Dim flashArgs As String
	
	'variables pour mettre en FIFO les requetes flashcall venant de flash player
    Dim requestFIFO() As String
    ''' <summary>
    ''' Count of queued requests; it stays equal to UBound(requestFIFO) + 1 while the queue holds
    ''' entries, and is 0 after Erase.
    ''' </summary>
    Dim requestFIFOSize As Short

    ''' <summary>
    ''' Declared As Object, so CallFunction, Movie and FlashVars on it are resolved at run time,
    ''' which Option Strict Off allows.
    ''' </summary>
    Public FlashLocalConnect As Object

    
	
    ''' <summary>
    ''' Builds a call named after message with an empty argument list and passes it to the movie
    ''' through CallFunction; the reply is not used.
    ''' </summary>
    Private Sub EnvoyerVisibilite(ByRef message As String)
        Dim args() As Object
        Dim retour As String

        ReDim args(-1)
        ExternalInterface.LoadResponse(args, New Object() {""})
        retour = FlashLocalConnect.CallFunction(ExternalInterface.SetFlashCall(message, "0", args))
    End Sub

    Private Sub InterpreterLigneCommande(ByVal ligneCommande As String)
        Dim args() As String
        Dim num_arg As Integer
        Dim joint_position As Integer

        ' Tokens are split on single spaces, so an option value cannot contain a space; for
        ' example "-path=%CD%\app.swf -debug" sets pathSwf to "%CD%\app.swf" and modeDebug to
        ' True.
        args = Split(ligneCommande, " ")

        'valeur par defaut du path
        pathSwf = "TorririaFlexConnect.swf"

        ' Options are matched case-insensitively by prefix, so "-pathX=a.swf" counts as -path, and
        ' a token without "=" leaves the previous value unchanged.
        For num_arg = 0 To UBound(args)
            If LCase(Trim(args(num_arg))) = "-debug" Then
                modeDebug = True
            ElseIf Strings.Left(LCase(Trim(args(num_arg))), 10) = "-flashargs" Then
                joint_position = InStr(1, args(num_arg), "=")
                If joint_position > 0 Then
                    flashArgs = Trim(Mid(args(num_arg), joint_position + 1))
                End If
            ElseIf Strings.Left(LCase(Trim(args(num_arg))), 5) = "-path" Then
                joint_position = InStr(1, args(num_arg), "=")
                If joint_position > 0 Then
                    pathSwf = Replace(Trim$(Mid(args(num_arg), joint_position + 1)), Chr(34), "")
                End If
            End If
        Next num_arg
    End Sub

    Private Sub LancementFeuille()
        Dim ptrCmdLine As Integer
        Dim cmdLine As String

        'Mise en place des variables globales
        SEP_RESPONSE = ","
        tempPath = API_GetLongFileName(Environ("TEMP"))
        ' A trailing backslash is ensured so file names can be appended directly to tempPath.
        If Strings.Right(tempPath, 1) <> "\" Then tempPath = tempPath & "\"


        'Initialisation des tableaux de caractères et des octets de codage
        maxCodage = initialiserTableauxHTML(tCodeHTML, tCodeAccents)

        nomApp = "TorririaLocalConnect-Flex Player"
        cmdLine = Command()

        If ptrCmdLine > 0 Then
            cmdLine = Trim(Strings.Left(cmdLine, ptrCmdLine - 1))
        End If

        InterpreterLigneCommande(cmdLine)

        'remplacement de la macro %CD% par le repertoire en cours
        pathSwf = Replace$(UCase$(pathSwf), "%CD%", My.Application.Info.DirectoryPath)


        ' The path was upper-cased before %CD% was replaced by the executable's folder; if Dir$
        ' finds no file, the error is logged and End stops the program before the window appears.
        If Vide(Dir$(pathSwf)) Then
            WriteLog("FrmFlash.LancementFeuille", 0, "Impossible de trouver le fichier " & pathSwf & ".")
            End
        Else
            ' The Flash variables are assigned before the movie is loaded through Movie below.
            If Not Vide(flashArgs) Then
                FlashLocalConnect.FlashVars = flashArgs
            End If

            If Mid(pathSwf, 2, 2) = ":\" Then
                'petit specifique pratique pour bien gerer le path de chargement du fichier de configuration des moteurs
                'recommander d'utiliser %CD% dans la ligne de commande
            End If
            FlashLocalConnect.Movie = pathSwf
        End If

        Me.Show()
        Me.Refresh()


        'icone dans le systray
        With nid
            ' Shell_NotifyIcon needs the structure size in cbSize, and the tip text is
            ' null-terminated.
            .cbSize = Len(nid)
            .hwnd = Me.Handle.ToInt32
            .uId = 1
            .uFlags = NIF_MESSAGE Or NIF_ICON Or NIF_TIP
            .szTip = "TORRIRIA Flex Player" & vbNullChar
            ' Tray mouse events reach this window as WM_MOUSEMOVE, so they are handled in
            ' FrmFlash_MouseMove.
            .uCallBackMessage = WM_MOUSEMOVE
            .hIcon = Me.Icon.Handle.ToInt32
        End With

        ' Code 0 adds the icon; FrmFlash_FormClosed removes it with code 2.
        Shell_NotifyIcon(0, nid)

        monApp.Show()
        monApp.Hide()

        ' In debug mode, loading blocks here and pumps messages until TPause_Tick disables the
        ' timer, then the window is restored and SHOW is sent.
        If modeDebug Then
            TPause.Enabled = True
            While TPause.Enabled
                System.Windows.Forms.Application.DoEvents()
            End While
            mnu_Afficher_Click(mnu_Afficher, New System.EventArgs())
        End If
    End Sub

    ''' <summary>
    ''' Requests are not handled inside the Flash event: the first goes into Timer1.Tag and is
    ''' processed 250 ms later, and requests arriving while the timer is enabled are appended. For
    ''' example, with requestFIFOSize 2 the array grows to indices 0..2, the request goes to index 2
    ''' and the size becomes 3.
    ''' </summary>
    Public Sub FlashLocalConnect_FlashCall(ByVal eventSender As Object, ByVal eventArgs As AxShockwaveFlashObjects._IShockwaveFlashEvents_FlashCallEvent)
        If Timer1.Enabled Then
            'mise en FIFO des flash call
            ReDim Preserve requestFIFO(requestFIFOSize)
            requestFIFO(UBound(requestFIFO)) = eventArgs.request
            requestFIFOSize = requestFIFOSize + 1
        Else
            Timer1.Tag = eventArgs.request
            Timer1.Interval = 250
            Timer1.Enabled = True
        End If

    End Sub

#Region "DDE pipo"

    ''' <summary>
    ''' serclSigIsConnected is True between LinkOpen and LinkClose.
    ''' </summary>
    Private Sub Form_LinkClose()
        serclSigIsConnected = False
    End Sub

    Private Sub Form_LinkExecute(ByRef CmdStr As String, ByRef Cancel As Short)
        APPIA_ReceptionDDE(CmdStr)
    End Sub

    Private Sub Form_LinkOpen(ByRef Cancel As Short)
        serclSigIsConnected = True
    End Sub


#End Region


    Private Sub FrmFlash_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        LancementFeuille()
    End Sub

    Private Sub FrmFlash_MouseMove(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseMove
        Dim Button As Short = eventArgs.Button \ &H100000
        Dim Shift As Short = System.Windows.Forms.Control.ModifierKeys \ &H10000
        Dim X As Single = eventArgs.X
        Dim Y As Single = eventArgs.Y

        ' The tray icon callback is WM_MOUSEMOVE, so the icon's mouse message code arrives here in
        ' X, in pixels.
        Select Case CInt(X)
            ' A double click restores the window like the Afficher menu, while right-button
            ' release only brings it to the foreground.
            Case WM_LBUTTONDBLCLK
                mnu_Afficher_Click(mnu_Afficher, New System.EventArgs())
            Case WM_RBUTTONUP
                SetForegroundWindow(Me.Handle.ToInt32)
            Case Else
        End Select
    End Sub

    Private Sub FrmFlash_FormClosing(ByVal eventSender As Object, ByVal eventArgs As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
        Dim Cancel As Boolean = eventArgs.Cancel
        Dim UnloadMode As System.Windows.Forms.CloseReason = eventArgs.CloseReason

        'si la fenetre principale se ferme, on envoi EXIT a flex en mode local
        'pour qu il sache qu on va fermer l application

        Dim args() As Object
        Dim retour As String
        ReDim args(-1)
        ExternalInterface.LoadResponse(args, New Object() {""})
        retour = FlashLocalConnect.CallFunction(ExternalInterface.SetFlashCall("EXIT", "0", args))

        'on donne 5 sec à flex pour prendre en compte le message de close
        TPause.Interval = 5000
        ' Closing is held for five seconds by pumping messages until TPause_Tick disables the
        ' timer, then the original Cancel value is written back so the close goes ahead unless it
        ' was already cancelled.
        TPause.Enabled = True
        While TPause.Enabled
            System.Windows.Forms.Application.DoEvents()
        End While
        eventArgs.Cancel = Cancel
    End Sub

    Private Sub FrmFlash_Resize(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Resize
        'si la fenetre principale se cache le mode local doit passer en mode hide
        On Error Resume Next
        ' Minimizing hides the window entirely, leaving only the tray icon, and sends HIDE; On
        ' Error Resume Next lets the sizing below run even if a step fails.
        If WindowState = System.Windows.Forms.FormWindowState.Minimized Then
            Me.Hide()
            EnvoyerVisibilite("HIDE")

        End If
        FlashLocalConnect.Width = Me.ClientRectangle.Width
        FlashLocalConnect.Height = Me.ClientRectangle.Height
    End Sub

    Private Sub FrmFlash_FormClosed(ByVal eventSender As Object, ByVal eventArgs As System.Windows.Forms.FormClosedEventArgs) Handles MyBase.FormClosed
        'Remove the icon

        Shell_NotifyIcon(2, nid)

        'terminate the program
        On Error Resume Next
        ' Ends the process immediately with exit code 0, once the tray icon has been removed.
        ExitProcess(0)
    End Sub


    ''' <summary>
    ''' Also used by the tray double click and by debug start-up.
    ''' </summary>
    Public Sub mnu_Afficher_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnu_Afficher.Click
        Me.WindowState = System.Windows.Forms.FormWindowState.Normal
        Me.Show()
        SetForegroundWindow(Me.Handle.ToInt32)
        EnvoyerVisibilite("SHOW")
    End Sub

    Public Sub mnu_Quitter_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnu_Quitter.Click
        ' Closing goes through FrmFlash_FormClosing, so quitting also sends EXIT and waits.
        Me.Close()
    End Sub

    Private Sub Timer1_Tick(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Timer1.Tick
        On Error GoTo Err_Renamed
        Dim request As String
        Dim i As Short
        Dim tab_tmp() As String
        ' Each pass takes the request from Tag, disables the timer, hands the request and the
        ' Flash control to GetFlashRequest, then moves the head of the queue into Tag; the loop
        ' stops when Tag stays empty.
        Do While Timer1.Tag <> ""
            request = CStr(Timer1.Tag)
            Timer1.Tag = ""
            Timer1.Enabled = False

            ExternalInterface.GetFlashRequest(request, FlashLocalConnect)

            If requestFIFOSize > 0 Then
                'des fifo dans ma mare
                Timer1.Tag = requestFIFO(0)
                requestFIFOSize = requestFIFOSize - 1

                If requestFIFOSize = 0 Then
                    'on vide le tableau
                    Erase requestFIFO
                Else
                    ' Shifts the queue left by one through a temporary array; with three entries,
                    ' element 0 has gone to Tag, elements 1 and 2 become 0 and 1, and the size is
                    ' 2.
                    ReDim tab_tmp(UBound(requestFIFO) - 1)
                    For i = LBound(tab_tmp) To UBound(tab_tmp)
                        tab_tmp(i) = requestFIFO(i + 1)
                    Next i
                    ReDim requestFIFO(UBound(tab_tmp))
                    For i = LBound(tab_tmp) To UBound(tab_tmp)
                        requestFIFO(i) = tab_tmp(i)
                    Next i
                End If
            End If

        Loop
Sortie:
        Exit Sub
' Errors are logged with their number and description, then the sub exits through Sortie.
Err_Renamed:
        WriteLog("FrmFlash.Timer1_Timer", Err.Number, Err.Description)
        Resume Sortie
    End Sub

    Private Sub TPause_Tick(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles TPause.Tick
        ' Disabling the timer on its first tick ends the DoEvents wait loops in LancementFeuille
        ' and FrmFlash_FormClosing.
        TPause.Enabled = False
    End Sub
End Class
