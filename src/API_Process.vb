''' <summary>
''' Wraps kernel32 and user32 calls for starting programs, finding and showing windows, reading or
''' setting environment variables, loading images and using the clipboard. The structures and
''' constants use 32-bit integers for handles so the Declare statements can pass them straight
''' through. The public helpers sit on top of these declarations. API_LancerApplication starts a
''' program only when no process with the same base name is running. API_ApplicationEstActive
''' returns a window handle that API_ActiverApplication can bring back, and GetEnvVar and SetEnvVar
''' work on this process's environment.
''' </summary>
Module API_Process
#Region "Déclaration des structures apour l'API"
    Public Structure PROCESS_INFORMATION
        Dim hProcess As Int32
        Dim hThread As Int32
        Dim dwProcessId As Int32
        Dim dwThreadId As Int32
    End Structure

    ''' <summary>
    ''' Before CreateProcessBynum is called, cb must hold the structure size, and fields such as
    ''' wShowWindow count only when the matching bit is set in dwFlags.
    ''' </summary>
    Public Structure STARTUPINFO
        Dim cb As Int32
        Dim lpReserved As String
        Dim lpDesktop As String
        Dim lpTitle As String
        Dim dwX As Int32
        Dim dwY As Int32
        Dim dwXSize As Int32
        Dim dwYSize As Int32
        Dim dwXCountChars As Int32
        Dim dwYCountChars As Int32
        Dim dwFillAttribute As Int32
        Dim dwFlags As Int32
        Dim wShowWindow As Int16
        Dim cbReserved2 As Int16
        Dim lpReserved2 As Int32
        Dim hStdInput As Int32
        Dim hStdOutput As Int32
        Dim hStdError As Int32
    End Structure
#End Region
#Region "Déclaration des constantes"
    ''' <summary>
    ''' As a 32-bit value, -1 has every bit set, which the wait functions read as no timeout.
    ''' </summary>
    Const INFINITE As Short = -1
    Const SYNCHRONIZE As Integer = &H100000
    Const NORMAL_PRIORITY_CLASS As Short = &H20
    '
    Public Const SW_HIDE As Short = 0
    ''' <summary>
    ''' Values for the nCmdShow argument of ShowWindow and ShowWindowAsync, continuing from SW_HIDE.
    ''' </summary>
    Public Const SW_SHOWNORMAL As Short = 1
    Public Const SW_SHOWMINIMIZED As Short = 2
    Public Const SW_SHOWMAXIMIZED As Short = 3
    Public Const SW_SHOWNOACTIVATE As Short = 4
    Public Const SW_SHOW As Short = 5
    Public Const SW_MINIMIZE As Short = 6
    Public Const SW_SHOWMINNOACTIVE As Short = 7
    Public Const SW_SHOWNA As Short = 8
    Public Const SW_RESTORE As Short = 9
    Public Const SW_SHOWDEFAULT As Short = 10
    '
    Const LR_LOADFROMFILE As Short = &H10
    ''' <summary>
    ''' Image kinds for LoadImage; with LR_LOADFROMFILE, lpsz is a file path rather than a resource
    ''' name.
    ''' </summary>
    Const IMAGE_BITMAP As Short = 0
    Const IMAGE_ICON As Short = 1
    Const IMAGE_CURSOR As Short = 2
    Const IMAGE_ENHMETAFILE As Short = 3
    '
    Const CF_BITMAP As Short = 2
    Const CF_TEXT As Short = 1
#End Region
#Region "déclaration API"
    ''' <summary>
    ''' The A alias uses ANSI strings. The security attributes are typed Int32 so that 0 can be
    ''' passed for the defaults. The result is nonzero on success.
    ''' </summary>
    Public Declare Function CreateProcessBynum Lib "kernel32" Alias "CreateProcessA" (ByVal lpApplicationName As String, ByVal lpCommandLine As String, ByVal lpProcessAttributes As Int32, ByVal lpThreadAttributes As Int32, ByVal bInheritHandles As Int32, ByVal dwCreationFlags As Int32, ByRef lpEnvironment As String, ByVal lpCurrentDirectory As String, ByRef lpStartupInfo As STARTUPINFO, ByRef lpProcessInformation As PROCESS_INFORMATION) As Int32
    Public Declare Function CloseHandle Lib "kernel32" (ByVal hObject As Int32) As Int32
    Public Declare Function WaitForInputIdle Lib "User32" (ByVal hProcess As Int32, ByVal dwMilliseconds As Int32) As Int32
    Public Declare Function FindWindow Lib "user32" Alias "FindWindowA" (ByVal lpClassName As String, ByVal lpWindowName As String) As Int32
    Public Declare Function ShowWindow Lib "user32" (ByVal hWnd As Int32, ByVal nCmdShow As Int32) As Int32
    Public Declare Function ShowWindowAsync Lib "user32" (ByVal hWnd As Int32, ByVal nCmdShow As Int32) As Int32
    Public Declare Function GetEnvironmentVariable Lib "kernel32" Alias "GetEnvironmentVariableA" (ByVal lpName As String, ByVal lpBuffer As String, ByVal nSize As Int32) As Int32
    Public Declare Function SetEnvironmentVariable Lib "kernel32" Alias "SetEnvironmentVariableA" (ByVal lpName As String, ByVal lpBuffer As String) As Int32

    Public Declare Function LoadImage Lib "user32" Alias "LoadImageA" (ByVal hInst As Int32, ByVal lpsz As String, ByVal dwImageType As Int32, ByVal dwDesiredWidth As Int32, ByVal dwDesiredHeight As Int32, ByVal dwFlags As Int32) As Int32
    Public Declare Function CloseClipboard Lib "user32" () As Int32
    Public Declare Function OpenClipboard Lib "user32" (ByVal hWnd As Int32) As Int32
    Public Declare Function EmptyClipboard Lib "user32" () As Int32
    Public Declare Function SetClipboardData Lib "user32" (ByVal wFormat As Int32, ByVal hMem As Int32) As Int32
    Public Declare Function IsClipboardFormatAvailable Lib "user32" (ByVal wFormat As Int32) As Int32
    Public Declare Function GetClipboardData Lib "user32" (ByVal wFormat As Int32) As Int32
    Public Declare Function GetTickCount Lib "kernel32" () As Int32
#End Region

#Region "déclaration fonctions"

    '**************************************************
    ' Date création        : 06/09/2004
    ' Rôle                 : Renvoi le handle de la fenêtre de l'application si elle est active
    '**************************************************
    Public Function API_ApplicationEstActive(ByRef nomAppli As String) As Integer
        ' A Nothing class name matches any class, so the lookup uses the exact top-level window
        ' title; the result is 0 when no window has that title.
        Return FindWindow(Nothing, nomAppli)
    End Function

    '**************************************************
    ' Date création        : 03/09/2004
    ' Rôle                 : lancer une application
    '**************************************************
    Public Function API_LancerApplication(ByRef nomexe As String, ByRef LgnCommand As String) As Integer
        Dim tabChaineNomExe() As String
        Dim NomExeSans As String
        ' The base name is the last backslash-separated segment with .exe removed. For example,
        ' C:\Outils\Carto.exe gives Carto, the form GetProcessesByName expects.
        tabChaineNomExe = nomexe.Split("\"c)
        NomExeSans = tabChaineNomExe(tabChaineNomExe.Length - 1).Replace(".exe", "")
        ' The result is 1 when Start succeeds and 0 when a process with that name already exists.
        ' It is also 0 when Start throws, because the return value is then never assigned.
        If (Process.GetProcessesByName(NomExeSans).Count() <= 0) Then
            Try
                Process.Start(nomexe, LgnCommand)
                API_LancerApplication = 1
            Catch ex As Exception
                Console.WriteLine(ex.Message)
            End Try 'erreur avec le processus
        Else
            API_LancerApplication = 0
        End If
    End Function

    '**************************************************
    ' Date création        : 03/09/2004
    ' Rôle                 : activer une application
    '                    en remontant la première activée
    '**************************************************
    Public Function API_ActiverApplication(ByRef IdAppli As Integer) As Integer
        ' Hiding and then restoring makes the window reappear in its normal, non-minimised state.
        ' The async call posts the change without waiting for the owning thread.
        ShowWindowAsync(IdAppli, SW_HIDE)
        ShowWindowAsync(IdAppli, SW_RESTORE)
    End Function

    '**************************************************
    ' Date création        : 06/09/2004
    ' Rôle                 : Renvoi la valeur d'une variable d'Evironnement (ex. %CSDOSSIER%)
    '**************************************************
    Public Function GetEnvVar(ByVal VarName As String) As String
        Dim l As Integer, s As String

        'Allocation de mémoire pour la variable d'environnement
        l = 2048
        s = New String(vbNullChar, l)

        'Récupère la variable d'environnement
        l = GetEnvironmentVariable(VarName, s, l)
        ' The first call returns the characters copied, 0 when the variable is missing, or the
        ' size needed including the terminator when the buffer is too small. For example, a
        ' 3000-character value first returns 3001; the buffer is regrown to 3001 and the second
        ' call returns 3000 for Left$.
        If l > Len(s) Then
            s = New String(vbNullChar, l)
            l = GetEnvironmentVariable(VarName, s, l)
        End If

        'Récupère la valeur de la variable d'environnement
        GetEnvVar = Left$(s, l)
    End Function

    '**************************************************
    ' Date création        : 04/10/2004
    ' Rôle                 : Change la valeur d'une variable d'Evironnement (ex. %CSDOSSIER%)
    '**************************************************
    Public Function SetEnvVar(ByVal VarName As String, ByRef val_Renamed As String) As Integer
        ' Returns nonzero on success; the change applies to this process and is inherited by
        ' processes started afterwards.
        SetEnvVar = SetEnvironmentVariable(VarName, val_Renamed)
    End Function

#End Region

End Module
