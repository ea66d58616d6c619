' Sends text commands to another Windows program over a DDE client conversation and, when that
' program cannot be reached, finds its window or launches its executable. Executer opens a new
' conversation on the service pNomAppli and topic pTopic for each command. Its error handler calls
' Connecter, which fills the shared window handle pHwndAppli, and ActiverApplication brings that
' window forward once the handle is known. The remaining properties only hold parcel reference
' parts, separators and flags for callers. Option Compare Text makes string comparisons in this
' file ignore case, StrComp included.
Option Compare Text
Option Explicit On

Imports Microsoft.VisualBasic.Compatibility
Friend Class ServeurDde
    Private pNomAppli As String 'VisuAppia ou Ydegeo blabla
    Private pNomExe As String 'Fichier exe programme appelle pour démarrer
    Private pTopic As String 'Topic du Serveur
    Private pTextBoxItem As System.Windows.Forms.TextBox
    ''' <summary>
    ''' Window handle of the target program, where 0 means not found yet. Connecter fills it lazily,
    ''' and ActiverApplication acts only when it is above zero.
    ''' </summary>
    Private pHwndAppli As Integer
    Private pDepartement As String 'Code du département
    Private pCommune As String 'Code de la commune
    Private pSepDepCom As String 'Séparateur du département et commune
    Private pSepComPref As String 'Séparateur commune préfixe
    Private pPrefixe As String 'Préfixe section
    Private pSepPrefSec As String 'Séparateur préfixe et section
    Private pSection As String 'Section de la commune
    Private pNumero As String 'Numéro de la parcelle
    Private pSepSecNum As String ' séparateur de la section et du numéro
    Private pTimeout As Integer 'Timeout pour annuler la commande DDE
    Private pAppelEnCours As Boolean 'La commande DDE est-elle en cours

    Public Property nomAppli() As String
        Get
            nomAppli = pNomAppli
        End Get
        Set(ByVal Value As String)
            pNomAppli = Value
        End Set
    End Property
    Public Property nomExe() As String
        Get
            nomExe = pNomExe
        End Get
        Set(ByVal Value As String)
            pNomExe = Value
        End Set
    End Property
    Public Property topic() As String
        Get
            topic = pTopic
        End Get
        Set(ByVal Value As String)
            pTopic = Value
        End Set
    End Property
    Public Property textboxItem() As System.Windows.Forms.TextBox
        Get
            textboxItem = pTextBoxItem
        End Get
        Set(ByVal Value As System.Windows.Forms.TextBox)
            pTextBoxItem = Value
        End Set
    End Property
    Public Property HwndAppli() As Integer
        Get
            HwndAppli = pHwndAppli
        End Get
        Set(ByVal Value As Integer)
            pHwndAppli = Value
        End Set
    End Property
    Public Property departement() As String
        Get
            departement = pDepartement
        End Get
        Set(ByVal Value As String)
            pDepartement = Value
        End Set
    End Property
    Public Property commune() As String
        Get
            commune = pCommune
        End Get
        Set(ByVal Value As String)
            pCommune = Value
        End Set
    End Property
    Public Property sepDepCom() As String
        Get
            sepDepCom = pSepDepCom
        End Get
        Set(ByVal Value As String)
            pSepDepCom = Value
        End Set
    End Property
    Public Property sepComPref() As String
        Get
            sepComPref = pSepComPref
        End Get
        Set(ByVal Value As String)
            pSepComPref = Value
        End Set
    End Property
    Public Property prefixe() As String
        Get
            prefixe = pPrefixe
        End Get
        Set(ByVal Value As String)
            pPrefixe = Value
        End Set
    End Property
    Public Property sepPrefSec() As String
        Get
            sepPrefSec = pSepPrefSec
        End Get
        Set(ByVal Value As String)
            pSepPrefSec = Value
        End Set
    End Property
    Public Property section() As String
        Get
            section = pSection
        End Get
        Set(ByVal Value As String)
            pSection = Value
        End Set
    End Property
    Public Property sepSecNum() As String
        Get
            sepSecNum = pSepSecNum
        End Get
        Set(ByVal Value As String)
            pSepSecNum = Value
        End Set
    End Property
    Public Property Timeout() As Integer
        Get
            Timeout = pTimeout
        End Get
        Set(ByVal Value As Integer)
            pTimeout = Value
        End Set
    End Property
    Public Property Numero() As String
        Get
            Numero = pNumero
        End Get
        Set(ByVal Value As String)
            pNumero = Value
        End Set
    End Property
    Public Property AppelEnCours() As Boolean
        Get
            AppelEnCours = pAppelEnCours
        End Get
        Set(ByVal Value As Boolean)
            pAppelEnCours = Value
        End Set
    End Property


    ''' <summary>
    ''' Returns True when the command executed, or when a timeout occurred with Timeout False and
    ''' avecActivation True. The Timeout argument shadows the Timeout property and decides whether
    ''' an expired command is logged and reported as failed. cmd goes through CStr, so any value
    ''' convertible to text can be sent.
    ''' </summary>
    Public Function Executer(ByRef cmd As Object, ByRef Timeout As Boolean, ByRef avecActivation As Boolean) As Boolean
        On Error GoTo erreurExecuter

        If avecActivation Then
            ActiverApplication()
        End If

        ' La commande part au programme par une conversation DDE sur son service et son sujet
        Dim conversation As New NDde.Client.DdeClient(pNomAppli, pTopic)
        conversation.Connect()
        ' The second argument is the wait in milliseconds, 6000 here, and does not use pTimeout.
        ' If Execute fails, Disconnect is not reached and control jumps to the handler instead.
        conversation.Execute(CStr(cmd), 6000)
        conversation.Disconnect()

        Executer = True
        Exit Function


erreurExecuter:
        ' Error 285, and any number not listed here, leaves the function with its default result
        ' False.
        Select Case Err.Number
            Case 285
            Case 293 'Erreur DDE execution
                If Connecter() Then 'Réactiver
                    Err.Clear()
                    ' Resume reruns the statement that raised the error, normally Execute on the
                    ' same conversation, once Connecter reports success.
                    Resume
                Else
                    Exit Function
                End If
            Case 286 'Timeout
                ' With Timeout True the expiry is logged and False is returned. Otherwise the
                ' program is activated and the call counts as succeeded, but only when
                ' avecActivation is set; without it the result stays False.
                If Timeout Then 'Timeout
                    WriteLog("ServeurDde.Executer", 0, "Délai de la commande " + cmd + " expiré.")
                    Exit Function
                Else
                    If avecActivation Then
                        ActiverApplication()
                        Executer = True
                        Exit Function
                    End If
                End If
        End Select
    End Function

    ''' <summary>
    ''' Returns True unless its error handler runs. On the normal path it looks up the window by
    ''' application name only when no handle is stored yet, and a result of 0 is stored as is.
    ''' </summary>
    Private Function Connecter() As Boolean
        On Error GoTo erreurconnexion

        Connecter = True
        If pHwndAppli = 0 Then
            pHwndAppli = API_ApplicationEstActive(pNomAppli)
        End If

finConnexion:
        Exit Function

erreurconnexion:

        ' Only error 282 gets any recovery. Every path ends with Connecter False through
        ' finConnexion, unless a launch succeeds and Resume retries the failed statement; a handle
        ' found by the lookup here still yields False.
        Select Case Err.Number
            Case 282 'Déja chargé
                pHwndAppli = API_ApplicationEstActive(pNomAppli)
                If pHwndAppli = 0 Then
                    ' Launching needs an executable name; without one the missing program is only
                    ' logged.
                    If Not Vide(pNomExe) Then
                        Dim ligneCommande As String
                        ' These three application names get a command line carrying a date-derived
                        ' key, and any other gets none.
                        If StrComp(pNomAppli, UCase("VisuAppia")) = 0 Or _
                            StrComp(UCase(pNomAppli), "DDCPLAN") = 0 Or _
                            StrComp(UCase(pNomAppli), "DDC_PLAN") = 0 Then
                            ' Str puts a leading space before a positive number and Trim removes
                            ' it, so the line reads cle= followed directly by the digits.
                            ligneCommande = "cle=" & Trim(Str(CryptageCleExecutionVisuAPPIA)) & ""
                        Else
                            ligneCommande = Nothing
                        End If
                        ' A non-zero result counts as launched, and Resume then reruns the
                        ' statement that raised the error.
                        If API_LancerApplication(pNomExe, ligneCommande) <> 0 Then
                            Resume
                        Else
                            WriteLog("ServeurDde.Connecter", 0, "L'application " & pNomAppli & " ne s'active pas.")
                        End If
                    Else
                        WriteLog("ServeurDde.Connecter", 0, "L'application " & pNomAppli & "  n'est pas active.")
                    End If
                End If
        End Select
        Connecter = False
        Resume finConnexion
    End Function

    ''' <summary>
    ''' Weighted sum of today's day, year and month, so the value stays the same within a day and
    ''' changes from one day to the next.
    ''' </summary>
    Private Function CryptageCleExecutionVisuAPPIA() As Integer
        CryptageCleExecutionVisuAPPIA = 11 * DateAndTime.Day(Today) + 23 * Year(Today) + 7 * Month(Today)
    End Function

    ''' <summary>
    ''' Does nothing until a handle has been found, so calling it before Connecter has no effect.
    ''' </summary>
    Private Sub ActiverApplication()
        If pHwndAppli > 0 Then
            Call API_ActiverApplication(pHwndAppli)
        End If
    End Sub


End Class
