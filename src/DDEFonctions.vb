''' <summary>
''' Holds public selection state that other code can read or set, and declares the DDE entry points,
''' none of which has any effect when called.
''' </summary>
Module DDEFonctions


#Region "Déclaration de variables"
    Public DDE_MaxItem As Integer
    Public DDE_ArraySelection() As String
    Public G_intItem As Integer
    Public G_StrRefCad, G_StrNomDos, G_StrDemandeur As Object
    Public G_StrAdresse As String
    'SQL pour obtenir le libelle du service ADS.
    Private SQL_SelectTypeADS As String
#End Region

    Public Sub DDC_DDEAjoutItemSelect(ByRef strItem As String)
    End Sub

    Sub DDC_DDESelDossierParcelle()
        On Error GoTo DDC_DDESelDossier_err
        ' Exit Sub comes before the label, so the handler below is never reached.
        Exit Sub
DDC_DDESelDossier_err:
        Erreur("DDC_DDESelDossierParcelle", Err.Number, Err.Description)
    End Sub

    Public Sub DDC_DDEAffectParcelleReglement(ByRef insee As String)
    End Sub

    Public Sub DDC_DDESelDossierNom(ByRef strNom As String)
    End Sub
    Public Sub DDC_DDESelDossierCritere(ByRef strCriteres As String)
    End Sub
    Public Sub DDC_DDEInitDossierParcelle()
    End Sub


    Public Sub DDC_DDESelectTypeADS(ByRef DDESelectTypeADS As String)
    End Sub

    Public Sub DDC_DDEDossierXY(ByRef X As String, ByRef Y As String)
    End Sub


End Module
