' Hosts a control of type T as a docked child and exposes it through IAbstractApplication, so an
' ApplicationManager can open, focus, detach, validate and close it. The constructor builds and
' docks the container, and the first Paint calls Navigate with the stored URL once. Closing clears
' the child controls at once, raises Closed, and disposes the container on a 500 ms timer tick. A
' validation handshake runs on three timers that ask the container for "IsOkPrisalia" and close
' the tab if IsOkPrisalia is not called in time. Close requests are counted, and after several
' rapid requests the user is asked whether to force the close.
Imports System.ComponentModel
Imports System.Web

Partial Public MustInherit Class AbstractApplication(Of T As {New, Control})
    Inherits Control
    Implements IAbstractApplication

    ''' <summary>
    ''' Created in the constructor and set to Nothing by TimerDispose_Tick, so code that runs after
    ''' a close has completed sees Nothing here.
    ''' </summary>
    Public applicationContainer As T
    Private _applicationManager As ApplicationManager
    Private _applicationOpener As IAbstractApplication
    ''' <summary>
    ''' Set only after Navigate returns, so if Navigate throws, the next Paint tries again.
    ''' </summary>
    Private _isLoaded As Boolean = False
    ''' <summary>
    ''' Set only by IsOkPrisalia and never reset, so after one validation every later response tick
    ''' stops without closing.
    ''' </summary>
    Private _isOkPrisalia As Boolean = False

    Private _applicationName As String
    Private _applicationTabText As String
    Private _applicationTitle As String
    Private _applicationUrl As String
    Private _applicationType As String
    Private _applicationParent As IApplicationParent

    Protected _favicon As Image

    Public ReadOnly Property ApplicationName As String Implements IAbstractApplication.ApplicationName
        Get
            Return _applicationName
        End Get
    End Property

    Public Property ApplicationTabText As String Implements IAbstractApplication.ApplicationTabText
        Get
            Return _applicationTabText
        End Get
        Set(value As String)
            _applicationTabText = value
        End Set
    End Property


    Public ReadOnly Property ApplicationTitle As String Implements IAbstractApplication.ApplicationTitle
        Get
            Return _applicationTitle
        End Get
    End Property

    Public ReadOnly Property ApplicationUrl As String Implements IAbstractApplication.ApplicationUrl
        Get
            Return _applicationUrl
        End Get
    End Property

    Public ReadOnly Property ApplicationType As String Implements IAbstractApplication.ApplicationType
        Get
            Return _applicationType
        End Get
    End Property

    Public Property ApplicationParent As IApplicationParent Implements IAbstractApplication.ApplicationParent
        Get
            Return _applicationParent
        End Get
        Set(value As IApplicationParent)
            _applicationParent = value

        End Set
    End Property

    Public Property ApplicationManager As ApplicationManager Implements IAbstractApplication.ApplicationManager
        Get
            Return _applicationManager
        End Get

        Set(value As ApplicationManager)

            _applicationManager = value
        End Set

    End Property

    ''' <summary>
    ''' Uses GetType.Name, so a subclass reports its own runtime class name, not
    ''' AbstractApplication.
    ''' </summary>
    Public ReadOnly Property ApplicationInformations As String Implements IAbstractApplication.ApplicationInformations
        Get
            Return "Type d'application : " & ApplicationType & vbCr & vbCr &
                "Classe d'application : " & Me.GetType.Name & vbCr & vbCr &
                "Adresse :  : " & ApplicationUrl
        End Get
    End Property

    Public Property ApplicationOpener As IAbstractApplication Implements IAbstractApplication.ApplicationOpener
        Get
            Return _applicationOpener
        End Get
        Set(ByVal value As IAbstractApplication)
            _applicationOpener = value
        End Set
    End Property

#Region "UI Events"

    Private Event IAbstractApplication_FaviconLoaded As IAbstractApplication.ApplicationFaviconLoadedEventHandler Implements IAbstractApplication.ApplicationFaviconLoaded

    Public Property Favicon As Image Implements IAbstractApplication.Favicon
        Get
            Return _favicon
        End Get
        Set(value As Image)
            _favicon = value
            ' Raised on every assignment, including Nothing or the same image.
            RaiseEvent IAbstractApplication_FaviconLoaded(Me)
        End Set
    End Property

#End Region

    ''' <summary>
    ''' The title stays Nothing when omitted. No URL is loaded here; loading waits for the first
    ''' Paint through InitialPaint.
    ''' </summary>
    Sub New(applicationName As String, applicationType As String, applicationUrl As String, Optional applicationTitle As String = Nothing)
        _applicationName = applicationName
        _applicationTitle = applicationTitle
        _applicationUrl = applicationUrl
        _applicationType = applicationType

        applicationContainer = New T()
        Me.Dock = System.Windows.Forms.DockStyle.Fill
        applicationContainer.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Controls.Add(applicationContainer)
        applicationContainer.CreateControl()
        ' Each container resize passes the container's new size to RequestResize.
        AddHandler applicationContainer.Resize, AddressOf OnApplicationContainerResize
    End Sub

    Private Sub OnApplicationContainerResize(sender As Object, e As EventArgs)
        RequestResize(applicationContainer.Size)
    End Sub

    Private Sub AbstractApplication_Paint(sender As Object, e As PaintEventArgs) Handles Me.Paint
        InitialPaint()
    End Sub

    Public Overridable Sub InitialPaint() Implements IAbstractApplication.InitialPaint
        ' Paint fires often, so this flag keeps Navigate to a single call.
        If Not _isLoaded Then
            Navigate(_applicationUrl)
            _isLoaded = True
        End If
    End Sub


#Region "Events"

    Private Event IAbstractApplication_Closed As IAbstractApplication.ApplicationClosedEventHandler Implements IAbstractApplication.ApplicationClosed

    Private Event IAbstractApplication_Attached As IAbstractApplication.ApplicationAttachedEventHandler Implements IAbstractApplication.ApplicationAttached

    Private Event IAbstractApplication_Detached As IAbstractApplication.ApplicationDetachedEventHandler Implements IAbstractApplication.ApplicationDetached

    Private Event IAbstractApplication_RequestFocus As IAbstractApplication.ApplicationRequestFocusEventHandler Implements IAbstractApplication.ApplicationRequestFocus

    Private Event IAbstractApplication_Changed As IAbstractApplication.ApplicationChangedEventHandler Implements IAbstractApplication.ApplicationChanged

#End Region


    Public MustOverride Sub Navigate(url As String) Implements IAbstractApplication.Navigate

    Public MustOverride Sub RequestReload() Implements IAbstractApplication.RequestReload

    ''' <summary>
    ''' The base version throws NotImplementedException, so only subclasses that override it can
    ''' receive messages.
    ''' </summary>
    Public Overridable Sub ReceiveExternalMessage(source As String, scriptName As String, args() As Object) Implements IAbstractApplication.ReceiveExternalMessage
        Throw New NotImplementedException()
    End Sub

    Public Overridable Sub CloseApplication() Implements IAbstractApplication.CloseApplication
        ' The container leaves the UI at once, but its disposal waits for TimerDispose. Closed is
        ' raised before that tick, so handlers still see a live applicationContainer.
        Controls.Clear()

        TimerDispose.Interval = 500
        TimerDispose.Start()

        RaiseEvent IAbstractApplication_Closed(Me)
    End Sub

#Region "Event call raiser"

    Public Sub AttachApplication() Implements IAbstractApplication.AttachApplication

        RaiseEvent IAbstractApplication_Attached(Me)

    End Sub


    Public Sub DetachApplication(Optional TopMost As Boolean = False, Optional HideOthers As Boolean = False, Optional WindowState As FormWindowState = FormWindowState.Normal, Optional Location As Point = Nothing, Optional Size As Size = Nothing, Optional Modal As Boolean = False) Implements IAbstractApplication.DetachApplication

        ' Location and Size default to Nothing, which VB turns into Point.Empty and Size.Empty for
        ' these structures.
        RaiseEvent IAbstractApplication_Detached(Me, New ApplicationDetachEventArgs(TopMost, HideOthers, WindowState, Location, Size, Modal))

    End Sub

#End Region

    ''' <summary>
    ''' The base version throws NotImplementedException.
    ''' </summary>
    Public Overridable Sub CallFunction(ByRef sChaine As String) Implements IAbstractApplication.CallFunction
        Throw New NotImplementedException()
    End Sub

    Public Overridable Sub RequestFocus() Implements IAbstractApplication.RequestFocus
        RaiseEvent IAbstractApplication_RequestFocus(Me)
    End Sub

    ''' <summary>
    ''' Declared as Object so it can start as Nothing. After the first request it holds the
    ''' TimeOfDay value of the last request.
    ''' </summary>
    Protected lastTimeQueryUnload As Object
    Protected numberOfQueryUnload As Integer

    Public Overridable Sub RequestClose() Implements IAbstractApplication.RequestClose

        ' Counts rapid close requests. On the first call lastTimeQueryUnload is Nothing, and CDate
        ' turns that into Date.MinValue. The gap between the TimeOfDay readings is compared as an
        ' OLE Automation day count against 5 seconds.
        If Date.FromOADate(TimeOfDay.ToOADate() - CDate(lastTimeQueryUnload).ToOADate()) < Date.FromOADate(5 / 86400) Then
            numberOfQueryUnload += 1
        Else
            numberOfQueryUnload = 0
        End If

        lastTimeQueryUnload = TimeOfDay


        ' Each request is compared with the one before it. Example: requests at 10:00:00, :02,
        ' :04, :06, :08 and :10 give counts 0, 1, 2, 3, 4 and 5. The sixth request reaches 5 and
        ' goes to the force prompt.
        If numberOfQueryUnload < 5 Then
            Dim ok As Boolean = DemanderQuitter()
            ' A False reply from the container closes the tab here. A True reply leaves it open.
            If (Not ok) Then
                CloseApplication()
            End If
        Else
            ' If the user declines, the quit message is sent again and the counter resets, so the
            ' normal path takes the next requests. If the user agrees, the tab closes without
            ' asking the container.
            If (MsgBoxResult.Yes <> MsgBox("L'application semble ne pas répondre, forcer la fermeture ?" & vbCrLf & "Vous risquez de perdre vos modifications en cours.", MsgBoxStyle.YesNo + MsgBoxStyle.Critical)) Then
                DemanderQuitter()
                numberOfQueryUnload = 0
                Return
            End If
            numberOfQueryUnload = 0
            CloseApplication()
        End If

    End Sub

    Protected delay As Integer = 500 ' ms
    Protected intervalDemande As Integer = 1000  ' in milliseconds
    Protected intervalReponse As Integer = 1000  ' in milliseconds
    Protected maxIntervalDemande As Integer = 3
    Protected maxIntervalReponse As Integer = 5
    Protected countIntervalDemande As Integer = 0
    Protected countIntervalReponse As Integer = 0
    ''' <summary>
    ''' Validation handshake. After delay (500 ms) the page is asked once, then re-asked every
    ''' intervalDemande up to maxIntervalDemande times. TimerReponseValidApp closes the tab if
    ''' IsOkPrisalia has not been called within maxIntervalReponse ticks of intervalReponse (5 ×
    ''' 1000 ms). Neither count is reset here, so they keep their values across calls.
    ''' </summary>
    Public Overridable Sub RequestIsOkPrisalia() Implements IAbstractApplication.RequestIsOkPrisalia
        ' The delay timer fires once and the response timer starts at the same moment. The whole
        ' response window of 5 × 1000 ms therefore includes the 500 ms delay.
        Me.TimerDelaiValidApp.Interval = delay
        Me.TimerDelaiValidApp.Start()

        Me.TimerReponseValidApp.Interval = intervalReponse
        Me.TimerReponseValidApp.Start()
    End Sub


    Protected WithEvents TimerDispose As New Timer
    Private Sub TimerDispose_Tick(sender As Object, e As EventArgs) Handles TimerDispose.Tick
        ' Stopping first makes this tick run only once per CloseApplication.
        Me.TimerDispose.Stop()

        applicationContainer.Dispose()
        applicationContainer = Nothing
    End Sub

    Protected WithEvents TimerDelaiValidApp As New Timer
    Private Sub TimerDelaiValidApp_Tick(sender As Object, e As EventArgs) Handles TimerDelaiValidApp.Tick
        Me.TimerDelaiValidApp.Stop()
        ' With And, both operands are evaluated, so the container is asked even when
        ' maxIntervalDemande is 0. Re-asking starts only when this first reply is False.
        If Not DemanderIsOkPrisalia() And maxIntervalDemande > 0 Then
            Me.TimerDemandeValidApp.Interval = intervalDemande
            Me.TimerDemandeValidApp.Start()
        End If
    End Sub

    Protected WithEvents TimerDemandeValidApp As New Timer
    Private Sub TimerDemandeValidApp_Tick(sender As Object, e As EventArgs) Handles TimerDemandeValidApp.Tick
        ' The count rises before each ask. With the default of 3 and no True reply, the timer
        ' stops on the third tick, for four asks in all. Because the count is kept, a later
        ' handshake stops after a single re-ask.
        countIntervalDemande += 1
        If DemanderIsOkPrisalia() Or countIntervalDemande >= maxIntervalDemande Then
            Me.TimerDemandeValidApp.Stop()
        End If
    End Sub

    Protected WithEvents TimerReponseValidApp As New Timer
    Private Sub TimerReponseValidApp_Tick(sender As Object, e As EventArgs) Handles TimerReponseValidApp.Tick
        ' With the defaults, ticks come at about 1 s through 5 s after the request. The fifth tick
        ' without validation triggers the close below.
        countIntervalReponse += 1
        If _isOkPrisalia Or countIntervalReponse >= maxIntervalReponse Then
            Me.TimerReponseValidApp.Stop()
        End If


        ' The timer is already stopped, so no further tick fires while this modal message box is
        ' open.
        If Not _isOkPrisalia And countIntervalReponse >= maxIntervalReponse Then
            MsgBox("L'application ne s'est pas validée auprès du navigateur.", MsgBoxStyle.Critical)
            CloseApplication()
        End If

    End Sub

    Public Overridable Sub IsOkPrisalia() Implements IAbstractApplication.IsOkPrisalia
        ' Only the re-ask and response timers are stopped. If this runs within the first 500 ms,
        ' the one-shot delay timer still fires its ask.
        Me.TimerDemandeValidApp.Stop()
        Me.TimerReponseValidApp.Stop()
        _isOkPrisalia = True
    End Sub

    ''' <summary>
    ''' Unless forcerOuverture is True, an open application with this name gets the focus and dejaLa
    ''' becomes True. Otherwise the manager adds a new one, with Me passed as the third argument.
    ''' dejaLa is never set to False here, so its value comes from the caller.
    ''' </summary>
    Public Function OuvrirApplication(ByRef name As String, url As String, Optional forcerOuverture As Boolean = False, Optional ByRef dejaLa As Boolean = False) As IAbstractApplication
        Dim appOuverte As IAbstractApplication = Nothing
        If (Not forcerOuverture) Then
            appOuverte = ApplicationManager.GetApplicationByName(name)
        End If

        If (appOuverte IsNot Nothing) Then
            appOuverte.RequestFocus()
            dejaLa = True
        Else
            appOuverte = ApplicationManager.AddApplicationByNameUrl(name, url, Me, Nothing, forcerOuverture)
        End If
        Return appOuverte
    End Function

    'Dans l'idéal, pas de SIG avec IAbstractApplication, mais besoin de conserver le nom de la fenêtre SIG ouverte ainsi que de quoi lui donner le focus.
    Protected Sub ouvrirSIG(name, url)
        ' When this preference is on, the URL opens outside the application and no tab is created.
        If PreferenceUtil.SIG_BROWSER Then
            ouvrirURLDansNavigateur(url)
            Return
        End If
        Dim temp As Boolean = False

        ' Nothing in the Boolean forcerOuverture slot becomes False, so an open application with
        ' this name is focused, not reopened.
        OuvrirApplication(name, url, Nothing, temp)

    End Sub

    Private sigOpened As Boolean = False
    Protected Function ouvrirURLDansNavigateur(url As String)
        ' Only the first call on this instance launches the URL. Later calls launch nothing but
        ' still return True.
        If Not sigOpened Then
            runProcessUrl(url)
            sigOpened = True
        End If

        Return True
    End Function

    Protected Sub runProcessUrl(url As String)
        Process.Start(url)
    End Sub

    Protected Function ActiverApplication(name As String) As Boolean

        ' Returns True after focusing an application found by name, and False when the manager has
        ' none.
        If ApplicationManager.GetApplicationByName(name) IsNot Nothing Then
            ApplicationManager.GetApplicationByName(name).RequestFocus()
            Return True
        End If

        Return False
    End Function


    Public Overridable Function DemanderQuitter() As Boolean
        Dim maccord As Boolean
        ' Sends "Quitter" with no arguments. RequestClose closes the tab only when this returns
        ' False.
        maccord = SendMessageToContainer("Quitter", Nothing)
        Return maccord
    End Function

    Public Overridable Function DemanderIsOkPrisalia() As Boolean
        Dim maccord As Boolean
        ' A True reply stops the re-ask loop in the timer ticks. It does not set _isOkPrisalia;
        ' only IsOkPrisalia does.
        maccord = SendMessageToContainer("IsOkPrisalia", Nothing)
        Return maccord
    End Function

    ''' <summary>
    ''' The base version throws NotImplementedException.
    ''' </summary>
    Protected Overridable Sub Navigating(Url As String, ByRef Cancel As Boolean) Implements IAbstractApplication.Navigating
        Throw New NotImplementedException()
    End Sub

End Class
