Public Interface IApplicationParent

    ReadOnly Property Application() As IAbstractApplication 'Logiciel hébergé
    Sub Close(Optional ByVal force As Boolean = False) 'Ferme le parent
    Sub setAffichagePetiteResolution(ByVal choix As Boolean) 'affiche le parent en petite resolution

    ''' <summary>
    ''' These events pass the parent itself, whereas the application's events pass the application.
    ''' </summary>
    Event ApplicationClosed (ByVal sender As IApplicationParent) 'Le parent a été fermé
    Event ApplicationChanged (ByVal sender As IApplicationParent) 'Le parent a changé

End Interface
