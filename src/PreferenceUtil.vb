''' <summary>
''' Holds user preferences in a Preferences registry key and mirrors the web-browser choice in the
''' SIG_BROWSER flag. CreatePreferences creates the key; CreateSIGKey expects it to exist and loads
''' the flag from it; SetSigBrowserRegistryValue writes a new choice and updates the flag together.
''' </summary>
Module PreferenceUtil
    Public SIG_BROWSER As Boolean = False
    Public AFFICHAGE_PETITERESOLUTION As Boolean = False
    Public AFFICHAGE_PETITERESOLUTION_HAUTEUR As Integer = 1024

    ''' <summary>
    ''' Precondition: the Preferences key must already exist, since CreatePreferences is what
    ''' creates it; otherwise key is Nothing and the calls below throw. An empty value is
    ''' initialised to "False". Any text other than "True" leaves SIG_BROWSER unchanged.
    ''' </summary>
    Public Sub CreateSIGKey()
        Dim key As Microsoft.Win32.RegistryKey
        key = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\TORRIRIA\Prisalia\Preferences", True)
        Dim value As String = key.GetValue("OpenSIGInWebBrowser", "").ToString()
        If value.Equals("") Then
            key.SetValue("OpenSIGInWebBrowser", "False")
        ElseIf value.Equals("True") Then
            key.SetValue("OpenSIGInWebBrowser", "True")
            SIG_BROWSER = True
        End If
        key.Close()
    End Sub

    Public Sub CreatePreferences()
        Dim prefKey As Microsoft.Win32.RegistryKey
        prefKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\TORRIRIA\Prisalia\Preferences", True)
        If (prefKey Is Nothing) Then
            ' CreateSubKey also creates any missing parent keys on the way.
            prefKey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software\TORRIRIA\Prisalia\Preferences")
        End If
        If Not prefKey Is Nothing Then
            prefKey.Close()
        End If
    End Sub
    ''' <summary>
    ''' Writes to the machine Preferences key when it exists, otherwise to the user's. SIG_BROWSER
    ''' changes only if one of them could be opened, so the flag and the stored value stay in step.
    ''' </summary>
    Public Sub SetSigBrowserRegistryValue(newValue As Boolean)
        Dim baseKey As Microsoft.Win32.RegistryKey
        baseKey = Microsoft.Win32.RegistryKey.OpenBaseKey(Microsoft.Win32.RegistryHive.LocalMachine, Microsoft.Win32.RegistryView.Registry64)

        Dim key As Microsoft.Win32.RegistryKey
        key = baseKey.OpenSubKey("Software\TORRIRIA\Prisalia\Preferences", True)
        If key Is Nothing Then
            key = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\TORRIRIA\Prisalia\Preferences", True)
        End If
        If Not key Is Nothing Then
            key.SetValue("OpenSIGInWebBrowser", newValue.ToString())
            SIG_BROWSER = newValue
            key.Close()
        End If
        baseKey.Close()
    End Sub

End Module
