''' <summary>
''' Fields in this module are shared by every form of the application. They hold Nothing, False or
''' zero until startup code assigns them.
''' </summary>
Module Mdl_Variables
    '************************************************************************************************************
    '*** Réutilisable pour les différents projets qui manipulent des infos communes
    '************************************************************************************************************
    '------------------------------------------------------------------------------------------------------------------------------------
    Public G_Courrier_RepertoireModele As String                 ' Répertoire des modeles Word ( *.dot)
    Public G_Courrier_RepCourriersAttente As String              ' Répertoire des courriers en attente
    Public G_Courrier_TypeEditeur As String

    Public G_Arrete_Fusion As String
    Public G_ApCourrier As ApCourrier                       ' Autoproxy courrier associé à la DB
    Public G_ApTableur As ApTableur                         ' Autoproxy tableau associé à la DB
    Public G_Courrier_ModeleMacro As String  ' Répertoire des modeles macros ( *.mac) pour E_Delta

    '------------------------------------------------------------------------------------------------------------------------------------
    ' Répertoire contenant les modeles pour les taxes
    Public G_Taxe_RepertoireModele As String

    '------------------------------------------------------------------------------------------------------------------------------------
    ' Autoproxy vers la base ORACLE
    Public G_ApOraSession As ApOraSession

    '------------------------------------------------------------------------------------------------------------------------------------
    Public G_Connexion_Base As String

    '------------------------------------------------------------------------------------------------------------------------------------
    ' Variable pour créer des documents liés dans SUIVI
    Public G_RepertoireDocumentPLU As String
    Public G_DateBasculeReforme As String

    '------------------------------------------------------------------------------------------------------------------------------------
    Public G_FicDDE As String
    ''' <summary>
    ''' Both flags are False unless something sets them.
    ''' </summary>
    Public G_DebugDDC As Boolean
    Public G_PerfDDC As Boolean
    Public G_FlashVars As String                                    ' Variable passée en flash

    '------------------------------------------------------------------------------------------------------------------------------------
    'Variables en rapport avec le mode d'ouverture des documents dans Prisalia
    Public G_DdeMode As String                                      ' Ecrase le mode d'ouverture des docs (interne)
    Public G_DdeExtensionFusion As String         ' Extension envoyée par WORD permettant la fusion dans Prisalia

    '------------------------------------------------------------------------------------------------------------------------------------
    ' Pour certains projets international: plusieurs adresse de connexion
    Public G_Url_Swif As String                     ' Adresse de Swif
    Public G_Url_Connect As String                  ' Adresse de connexion
    Public G_Url_SIG As String

    '------------------------------------------------------------------------------------------------------------------------------------
    ' Pour fusion DOC vers XLS
    Public G_SEPARATEUR1 As String          'chr(136)    'chr(213)
    Public G_SEPARATEUR2 As String          'chr(137)    'chr(214)
    Public G_SEPARATEUR3 As String          'chr(138)    'chr(215)

    '------------------------------------------------------------------------------------------------------------------------------------
    Public G_ApParametre As ApParametre         ' L'objet téléchargeant la ligne de l'appli

    '------------------------------------------------------------------------------------------------------------------------------------
    Public Const G_BIBLE_ARTICLE_ENTETE As String = "Code commune" & Chr(9) & "modèle" & Chr(9) & "Type" & Chr(9) & "Code" & Chr(9) & "Thême" & Chr(9) & "Titre" & Chr(9) & "Décision"
    ''' <summary>
    ''' Each header is seven fields joined by Chr(9), the tab character. The piece header puts two
    ''' identifiers before the commune code, so its columns sit two places to the right of the
    ''' article header's.
    ''' </summary>
    Public Const G_BIBLE_PIECE_ENTETE As String = "ID1" & Chr(9) & "ID2" & Chr(9) & "Code commune" & Chr(9) & "modèle" & Chr(9) & "Type" & Chr(9) & "Nom" & Chr(9) & "défaut"
    ''' <summary>
    ''' Each section has three distinct markers, and the braces are part of each one. No marker is
    ''' contained in another, so searching for one never stops on a different one.
    ''' </summary>
    Public Const G_BIBLE_ARTICLE_SAUT As String = "{DEBUT_ARRETE}"
    Public Const G_BIBLE_ARTICLE_DEBUT As String = "{DEBUT_BIBLE_ARRETE}"
    Public Const G_BIBLE_ARTICLE_FIN As String = "{FIN_BIBLE_ARRETE}"
    Public Const G_BIBLE_PIECE_SAUT As String = "{DEBUT_PIECE}"
    Public Const G_BIBLE_PIECE_DEBUT As String = "{DEBUT_BIBLE_PIECE}"
    Public Const G_BIBLE_PIECE_FIN As String = "{FIN_BIBLE_PIECE}"

    ''' <summary>
    ''' Declared without bounds, this is Nothing until ReDim or assignment. UBound on it throws
    ''' before that.
    ''' </summary>
    Public G_AttacheRepFic() As String    ' Répertoire des fichiers
    ''' <summary>
    ''' Held as a String, so it must be converted before any numeric comparison.
    ''' </summary>
    Public G_AttacheTailleFic As String
    Public G_AttacheCodeInstructeur As Boolean
    Public G_AttacheCompression As Boolean
    Public G_AttacheCryptage As Boolean

    Public G_AttacheAttFic As Boolean
    Public G_NBCouleur As Integer
    ''' <summary>
    ''' Declared as a 1 by 1 array, so it holds a single element until it is resized. ReDim without
    ''' Preserve clears whatever it held.
    ''' </summary>
    Public G_TabCouleur(0, 0) As Integer

    Public G_FinDemCol As Boolean
    Public G_colTheme As Collection
    Public G_Theme As Collection
End Module
