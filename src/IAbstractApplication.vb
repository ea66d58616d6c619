Imports System.Drawing

''' <summary>
''' Every event of this contract passes the application itself as its first argument.
''' </summary>
Public Interface IAbstractApplication

    'Propriétés
    ReadOnly Property ApplicationName() As String 'Nom du logiciel
    ReadOnly Property ApplicationTitle() As String 'Titre de dans la barre de titre
    ReadOnly Property ApplicationUrl() As String 'Url du logiciel
    ReadOnly Property ApplicationType() As String 'Type de logiciel / En évolution
    Property ApplicationTabText() As String 'Titre de dans l'onglet
    Property Favicon() As Image 'Favicon du logiciel
    Property ApplicationParent() As IApplicationParent 'Parent du logiciel
    Property ApplicationManager() As ApplicationManager 'Manager du logiciel
    Property ApplicationOpener() As IAbstractApplication 'Logiciel qui à ouvert le logiciel (peut être Nothing si le logiciel est le premier du groupe)
    ReadOnly Property ApplicationInformations() As String 'Informations sur le logiciel
    
    'Méthodes
    Sub Navigate(ByVal url As String) 'Navigation vers une nouvelle URL
    ''' <summary>
    ''' Cancel is ByRef, so whatever the implementer assigns is what the caller reads back after the
    ''' call.
    ''' </summary>
    Sub Navigating(ByVal Url As String, ByRef Cancel As Boolean) 'Une navigation est demandée
    Sub ReceiveExternalMessage(ByVal source As String, ByVal scriptName As String, ByVal args() As Object) 'Reception d'un message Script
    ''' <summary>
    ''' sChaine is ByRef, so the implementer may replace the string the caller passed in.
    ''' </summary>
    Sub CallFunction(ByRef sChaine As String) 'Appel d'une fonction
    Sub RequestClose() 'Requete de fermeture
    Sub RequestReload() 'Requete de rechargement
    Sub RequestFocus() 'Requete de focus
    Sub RequestIsOkPrisalia() 'Requete si le logiciel est OK pour Prisalia
    Sub IsOkPrisalia() 'Indique au logiciel s'il est OK pour Prisalia
    Sub CloseApplication() 'Ferme le logiciel sans toucher à son parent
    ''' <summary>
    ''' Location and Size default to Nothing, meaning 0,0 and 0x0 here, so an explicit zero looks
    ''' the same as an omitted argument.
    ''' </summary>
    Sub DetachApplication(Optional ByVal TopMost As Boolean = False, Optional ByVal HideOthers As Boolean = False, Optional ByVal WindowState As FormWindowState = FormWindowState.Normal, Optional ByVal Location As Point = Nothing, Optional ByVal Size As Size = Nothing, Optional ByVal Modal As Boolean = False) 'Detache le logiciel
    Sub AttachApplication() 'Raccroche le logiciel
    Sub InitialPaint()
    Function SendMessageToContainer(ByVal scriptName As String, ByVal ParamArray args() As Object) As Boolean 'Appel d'une fonction du logiciel hébergé

    'Evénements
    Event ApplicationClosed (ByVal application As IAbstractApplication) 'Le logiciel courant est fermé
    Event ApplicationChanged (ByVal application As IAbstractApplication) 'Le logiciel courant a changé
    Event ApplicationDetached (ByVal application As IAbstractApplication, ByVal e As ApplicationDetachEventArgs) 'Le logiciel courant est détaché
    Event ApplicationAttached (ByVal application As IAbstractApplication) 'Le logiciel courant est raccroché
    Event ApplicationRequestFocus (ByVal application As IAbstractApplication) 'le logiciel demande le focus
    Event ApplicationFaviconLoaded (ByVal application As IAbstractApplication) 'Le favicon a été chargé

    
End Interface
