Imports System.Runtime.InteropServices

''' <summary>
''' Loads the .ocx chosen by GetOcxHarman and calls its DllLocalRegister export.
''' </summary>
Module HarmanUtil

    ' les 2 fonctions suivantes (LoadFlashPlayer() et GetOcxHarman()) servent à charger
    ' programmatiquement la dernière version d'Harman présente dans le dossier du client

    Public Function LoadFlashPlayer() As Boolean
        Dim dllHandle As IntPtr
        Dim bRet As Boolean = False

        ' load the latest FlashPlayer version (from ocx folder); where kernel32 itself is missing
        ' nothing can be loaded, as when the file is missing
        Try
            dllHandle = mapDLL.LoadLibrary("./ocx/" & GetOcxHarman())
        Catch ex As DllNotFoundException
        End Try

        ' The relative path resolves against the working directory, while the file name comes from
        ' a scan of Application.StartupPath\ocx. When no file matches, the name is "" and loading
        ' fails here.
        If (dllHandle = IntPtr.Zero) Then
            Dim nError As Integer
            nError = Marshal.GetLastWin32Error()
            Console.WriteLine("The last Win32 Error was: " & nError)
            MessageBox.Show("Impossible de charger Flash Player (erreur " & nError & ")", "Prisalia", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Else
            ' now get the function ptr
            Dim funcPtr As IntPtr
            funcPtr = mapDLL.GetProcAddress(dllHandle, "DllLocalRegister")

            Dim dllLocalRegister As DllLocalRegisterDelegate = Nothing
            If (funcPtr <> IntPtr.Zero) Then
                dllLocalRegister = Marshal.GetDelegateForFunctionPointer(funcPtr,
                    GetType(DllLocalRegisterDelegate))
            End If

            If (dllLocalRegister IsNot Nothing) Then
                ' Nothing is passed as the URL argument, which marshals as a null wide string.
                Dim res As UInt32 = dllLocalRegister(Nothing)
                Console.WriteLine("DllLocalRegister returned: " & res)
                ' Any nonzero return counts as success.
                bRet = res > 0
            Else
                MessageBox.Show("Impossible de charger Flash Player (méthode DllLocalRegister non trouvée)", "Prisalia", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
        End If

        Return bRet
    End Function

    ''' <summary>
    ''' Picks the .ocx whose major part equals the application's Minor version and whose minor part
    ''' is highest. Example: application 1.32, files hcsfp-v32.1.ocx and hcsfp-v32.4.ocx, picks the
    ''' 32.4 file. Returns "" when none match.
    ''' </summary>
    Public Function GetOcxHarman() As String
        Dim bestVersion As String = ""
        Dim majHarman As Integer = My.Application.Info.Version.Minor

        ' s'il n'y a pas de dossier ocx(harman), le créé
        If My.Computer.FileSystem.DirectoryExists(Application.StartupPath & "\ocx") = False Then
            My.Computer.FileSystem.CreateDirectory(Application.StartupPath & "\ocx")
        End If

        ' on parcourt le dossier des composants flash player (harman)
        Dim fileList As Collections.ObjectModel.ReadOnlyCollection(Of String)
        fileList = My.Computer.FileSystem.GetFiles(Application.StartupPath & "\ocx", FileIO.SearchOption.SearchTopLevelOnly, "*.ocx")
        For Each item As String In fileList

            Dim ocxInfo As IO.FileInfo
            Dim version As List(Of Integer)
            Dim ocxMajor, ocxMinor As Integer

            ocxInfo = My.Computer.FileSystem.GetFileInfo(item)

            ' on récupère la version trouvée
            version = GetVersionHarman(ocxInfo.Name)
            ocxMajor = version(0)
            ocxMinor = version(1)

            ' si la version est compatible, on vérifie si elle est plus récente que celles déjà trouvées
            If ocxMajor = majHarman Then
                If bestVersion.Trim = "" Then
                    bestVersion = ocxInfo.Name
                Else
                    ' On equal minor parts the first file found is kept.
                    Dim bestMinor As Integer = GetVersionHarman(bestVersion)(1)
                    If ocxMinor > bestMinor Then
                        bestVersion = ocxInfo.Name
                    End If
                End If
            End If
        Next

        Return bestVersion
    End Function

    ''' <summary>
    ''' Example: "hcsfp-v32.4.ocx" becomes "32.4" and gives {32, 4}. Any other dot count gives {0,
    ''' 0}. Non-numeric parts make the implicit Integer conversion throw.
    ''' </summary>
    Public Function GetVersionHarman(filename As String) As List(Of Integer)
        Dim result As New List(Of Integer)
        Dim major As Integer = 0
        Dim minor As Integer = 0

        filename = filename.ToUpper
        filename = filename.Replace("HCSFP-V", "")
        filename = filename.Replace(".OCX", "")
        Dim tTemp As String() = filename.Split(".")
        If tTemp.Length = 2 Then
            major = tTemp(0)
            minor = tTemp(1)
        End If

        result.Add(major)
        result.Add(minor)

        Return result
    End Function

    ''' <summary>
    ''' This signature sets the call: one wide-string argument, cdecl, unsigned 32-bit result.
    ''' </summary>
    <UnmanagedFunctionPointer(CallingConvention.Cdecl, CharSet:=CharSet.Unicode)>
    Public Delegate Function DllLocalRegisterDelegate(<MarshalAs(UnmanagedType.LPWStr)> ByVal strURL As String) As UInt32
End Module
