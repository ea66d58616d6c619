Imports System
Imports System.Runtime.InteropServices

''' <summary>
''' Optional defaults are copied into each call site at compile time, so changing a default here
''' reaches a caller only once that caller is recompiled.
''' </summary>
Friend Interface _Office

    ''' <summary>
    ''' <para>Insère du texte HTML à une position ou à la place du signet en mode document, ou à la position du curseur en mode éditeur</para>
    ''' </summary>
    ''' <param name="Text">Texte à insérer</param>
    ''' <param name="pos">Paramètres optionnels : vide pour insérer à la place du signet ou du curseur, string pour le nom du signet, integer pour la position où insérer</param>
    ''' <param name="carriageReturn">Paramètre optionel, vrai pour insérer un retour à la ligne avant l'insertion, faux sinon. Par défaut faux</param>
    Sub InsertTextHTML(ByRef Text As String, Optional ByRef pos As Object = Nothing, Optional ByRef carriageReturn As Boolean = False)

    ''' <summary>
    ''' <para>Cette méthode permet de modifier un document depuis l'éditeur. Lorsque le document est modifié, si la méthode EditReport a été appelée depuis un code, la valeur de retour contiendra le document sous la forme d'une chaine de caractères en Base64</para>
    ''' </summary>
    ''' <param name="breakBookmarks">Paramètre optionnel. Booléen, dictant si les signets doivent être marqués avec des balises ou non. La valeur par défaut est vrai, marqué par des balises</param>
    ''' <param name="waitTime">Paramètre optionnel. Entier. Temps max en dixièmes de secondes pendant lequel on attend que le document soit modifié dans l'éditeur. ATTENTION : une fois ce temps écoulé, la méthode retournera le document sans attendre qu'il soit modifié. La valeur par défaut est égale à 6000 (soit 10 min)</param>
    ''' <param name="saveReport">Paramètre optionnel dont la valeur par défaut est faux. Indique si le document modifié dans l'éditeur peut être sauvé ou non lors de la fermeture du fenêtre d'edition sans attendre cette action. Si faux, la méthode attendra que l'utilisateur sauve le document modifié, c'est à dire disparition de la fenêtre d'edition</param>
    ''' <returns>Vide. En cas d'erreur, la valeur de retour commencera par "ERROR|" suivi du descriptif de l'erreur</returns>
    Function EditReport(ByVal breakBookmarks As Boolean, ByVal waitTime As Short, Optional ByVal saveReport As Boolean = False) As String

    '''<summary>
    'EXPERIMENTAL
    'Commence une édition d'un document en mode WRITER
    'Cette méthode permet de modifier un document depuis l'éditeur. Lorque la valeur de retour = true, le user a modifié le document et terminé en soumettant.
    ' La procedure stockée doit lancer cette méthode lorsqu'elle a besoin de récupérer le document depuis un workflow.
    ' La méthode StartWriterEvent() sera automatiquement déclenchée
    '</summary>
    '<returns> vrai si le report a été modifié et retourné par l'utilisateur, faux si le user a quitté sans sauver</returns>
    Function ReportWithBreak() As Boolean

    ''' <summary>
    ''' <para>Convertit un document en fichier PDF et le retourne en Base64. Le document doit être ouvert dans WRITER</para>
    ''' </summary>
    ''' <param name="base64">True, si on veut le PDF encodé en Base64. False pour l'avoir sur le disque</param>
    ''' <returns>Vide si erreur, valeur de retour commençant par "ERROR|" suivie de la valeur de l'erreur</returns>
    Function ExportDocToPdf(ByVal base64 As Boolean, ByVal openPdf As Boolean, Optional ByVal printer As String = "") As String

    ''' <summary>
    ''' <para>Liste les signets d'un document sous forme d'une chaine de caractères</para>
    ''' </summary>
    ''' <param name="path">Paramètre optionnel, vide si on souhaite lister les signets du document en cours dans WRITER, le path si on veut lister les signets d'un document sur le disque</param>
    ''' <returns>Un recordSet d'une colonne "Name", une ligne par signet contenant le nom du signet</returns>
    Function GetBookmarks(Optional path As String = "") As String


    ''' <summary>
    ''' <para>Liste les champs de fusion d'un document sous forme d'une chaine de caractères</para>
    ''' </summary>
    ''' <param name="path">Paramètre optionnel, vide si on souhaite lister les champs de fusion du document en cours dans WRITER, le path si on veut lister les champs de fusions d'un document sur le disque</param>
    ''' <returns>Un recordSet d'une colonne "Name", une ligne par champ de fusion contenant le nom du champ de fusion</returns>
    Function GetMergeFields(Optional path As String = "") As String

    ''' <summary>
    ''' <para>Ferme WRITER</para>
    ''' </summary>
    ''' <returns>vrai si la fermeture a réussi, faux sinon</returns>
    Function CloseWriter() As Boolean


    ''' <summary>
    ''' <para>Ferme un document, dans le cas ou WRITER est visible et contient plusieurs documents ouverts</para>
    ''' </summary>
    ''' <param name="name">Nom du document à fermer</param>
    ''' <returns>Vrai si la fermeture a réussi, faux sinon</returns>
    Function CloseDoc(Optional ByVal name As String = "") As Boolean


    ''' <summary>
    ''' <para>Retourne le document contenu dans WRITER sous forme de chaine de caractères en Base64</para>
    ''' </summary>
    ''' <returns>Vide en cas d'erreur, la chaine de caractères en Base64 sinon</returns>
    Function GetBase64() As String


    ''' <summary>
    ''' <para>Insère un fichier à une position ou à la place du signet en mode document, ou à la position du curseur en mode éditeur</para>
    ''' </summary>
    ''' <param name="path">Chemin d'accès au fichier</param>
    ''' <param name="pos">Paramètres optionnels : vide pour insérer à la place du signet ou du curseur, string pour le nom du signet, integer pour la position où insérer</param>
    ''' <param name="carriageReturn">Paramètre optionel, vrai pour insérer un retour à la ligne avant l'insertion, faux sinon. Par défaut faux</param>
    Sub InsertFile(ByRef path As String, Optional ByRef pos As Object = Nothing, Optional ByRef carriageReturn As Boolean = False)


    ''' <summary>
    ''' <para>Insère un champ de fusion dans un document à la position du curseur</para>
    ''' </summary>
    ''' <param name="name">Chaine de caractères, nom du champ de fusion</param>
    ''' <returns>Vrai si l'insertion a marché, faux sinion</returns>
    Function InsertMergeField(ByVal name As String) As Boolean


    ''' <summary>
    ''' <para>Insère un signet à la position du curseur</para>
    ''' </summary>
    ''' <param name="name">Nom du signet</param>
    ''' <param name="columns">Colonnes liées au signet qui peuvent être réutilisées pour un signet de formule. Uniquement utilisé lorsque le signet sert de formule pour générer une facture. Vide tant que ce n'est pas utilisé ! non traité ici. Valeur par défaut : vide</param>
    ''' <returns>vrai si l'insertion a marché, faux sinon</returns>
    Function InsertBookmark(ByVal name As String, Optional ByVal columns As String = "") As Boolean


    ''' <summary>
    ''' <para>Déplace le curseur sur un signet</para>
    ''' <para>UTILISEZ CETTE IMPLEMENTATION POUR ETRE SUR DE NE PAS DEFINIR DE CLASS DEPENDANTE</para>
    ''' </summary>
    ''' <param name="name">Nom du signet</param>
    ''' <param name="oStart">ReadOnly, ne pas utiliser</param>
    ''' <returns>vide si le signet n'existe pas, la valeur à l'emplacement du signet sinon</returns>
    Function GoToBookmark(ByVal name As String, Optional ByRef oStart As Object = Nothing) As String


    '''<Summary>
    'InsertTextRtf() insert du texte rtf à une position en mode document ou editeur
    'si position vide -> @bookmark ou current curseur
    'si integer -> position
    'si string -> @bookmark
    '</Summary>
    Sub InsertTextRTF(ByRef Text As String, Optional ByRef pos As Object = Nothing, Optional ByRef carriageReturn As Boolean = False)


    '''<Summary>
    'Insertion de rtf passé en base64
    'à la position sioopsBookmark -> @bookmark, sinon current curseur
    'base64 = contenu du fichier rtf encodé en base64
    'pos  -> @bookmark ou current curseur
    Sub InsertTextRTFBase64(ByRef base64 As String, Optional ByRef pos As Object = Nothing, Optional ByRef carriageReturn As Boolean = False)


    ''' <summary>
    ''' <para>Insère une image contenue dans une chaine de caractères encodée en base64, à une position donnée</para>
    ''' </summary>
    ''' <param name="base64">Chaine de caractères en base64 correspondant à l'image</param>
    ''' <param name="extension">Extension du fichier. (jpg, gif....)</param>
    ''' <param name="pos">Paramètres optionnels : vide pour insérer à la place du signet ou du curseur, string pour le nom du signet, integer pour la position où insérer</param>
    ''' <param name="carriageReturn">Paramètre optionel, vrai pour insérer un retour à la ligne avant l'insertion, faux sinon. Par défaut faux</param>
    Sub InsertImageBase64(ByVal base64 As String, ByVal extension As String, Optional ByRef pos As Object = Nothing, Optional ByVal carriageReturn As Boolean = False)


    ''' <summary>
    ''' <para>Insère du Texte à une position ou à la place du signet en mode document, ou à la position du curseur en mode editor</para>
    ''' </summary>
    ''' <param name="Text">Texte à insérer</param>
    ''' <param name="pos">Paramètres optionnels : vide pour insérer à la place du signet ou du curseur, string pour le nom du signet, integer pour la position où insérer</param>
    ''' <param name="carriageReturn">Paramètre optionel, vrai pour insérer un retour à la ligne avant l'insertion, faux sinon. Par défaut faux</param>
    ''' <returns>Retourne vrai si l'insertion a marché, faux sinon</returns>
    Function InsertText(ByVal Text As String, Optional ByRef pos As Object = Nothing, Optional ByVal carriageReturn As Boolean = False) As Boolean

    ''' <summary>
    ''' <para>Déplace la fenêtre Writer sur l'écran</para>
    ''' </summary>
    ''' <param name="left">Le nombre de pixel de déplacement vers la droite : 0 = pas de déplacement, 2 = 2 pixels à droite...</param>
    ''' <param name="top">LE nombre de pixel de déplacement vers le bas : 0 = pas de déplacement, 2 = 2 pixels vers le bas...</param>
    ''' <returns>Vrai si le déplacement a marché, faux sinon</returns>
    Function MoveTo(Optional ByVal left As Short = 0, Optional ByVal top As Short = 0) As Boolean

    ''' <summary>
    ''' <para>Effectue un publipostage multiple : plusieurs documents sont créés, sauvés</para>
    ''' </summary>
    ''' <param name="waitTime">Paramètre optionnel. Entier. Temps max en dixième de secondes pendant lequel on attend que chaque document soit crée. ATTENTION : une fois ce temps écoulé,  le document sera abandonné, on passera directement au suivant</param>
    ''' <param name="saveLetter">Paramètre optionnel dont la valeur par défaut est faux. Indique si le documents générés doivent être conservés ou s'ils seront enregistrer dans le dossier temporaire. Si vrai, ils seront sauvés dans Document</param>
    ''' <returns>Une chaine de caractères de type POPM(nomDocument;jsonDataSource;template;idLetter*)</returns>
    ''' <remarks>Une fois cette méthode lancée, le document en cours dans WRITER sera le premier élement de la première ligne du jsonDataSource, puis la deuxième ligne etc.. jusqu'à la fin</remarks>
    Function MultipleMailMerge(ByVal waitTime As Short, Optional ByVal saveLetter As Boolean = False) As String

    ''' <summary>
    ''' <para>Effectue un publipostage. Le résulat est un document WRITER contenant toutes les pages remplies par les données</para>
    ''' </summary>
    ''' <return>POPM(nomDocument;;;*)</return>
    Function Mailmerge(ByVal multiple As Boolean, Optional ByVal saveLetter As Boolean = False) As String

    ''' <summary>
    ''' <para>Lit une chaine de caractères en Base64 et l'affiche comme un fichier WRITER</para>
    ''' </summary>
    ''' <param name="data">Chaine de caractères en Base64 correspondant à un document WRITER</param>
    ''' <param name="path">Paramètre optionnel correspondant au path où la fichier envoyé doit être sauvé. Path en dur dans la procédure stockée</param>
    ''' <returns>OPEN(nomDoc;path;*) si le fichier n'a pas été sauvé sur le disque, OPEN(nomDoc;path;0) si le fichier a été sauvé sur le disque</returns>
    Function OpenDocFromBase64(ByVal data As String, Optional ByVal path As String = "") As String


    ''' <summary>
    ''' Lit une chaine de caractères en base 64 et l'affiche comme un doc de type CSV
    ''' </summary>
    ''' <param name="data">Contenu du CSV en base 64</param>
    ''' <param name="types">Types de chaque colonnes : S, N ou D séparés par un signe + (S+S+D+S...). Obligatoire.</param>
    ''' <returns>OPEN(nomDoc;path;*) si le fichier n'a pas été sauvé sur le disque, OPEN(nomDoc;path;0) si le fichier a été sauvé sur le disque</returns>
    ''' <remarks>si une variable contient le séparateur +, elle sera encadré de double quote ". Les types de fusion S N D sont indépendants des types S, N, et D VB.
    ''' </remarks>
    Function OpenCSVFromBase64(ByVal data As String, ByVal types As String) As String

    ''' <summary>
    ''' Affiche un document WRITER dans la fenêtre. Le document doit être disponible sur le disque
    ''' </summary>
    ''' <param name="path">Path du doc, précisé obligatoirement où doit être sauvé la fichier affiché</param>
    ''' <param name="copie">Booléen, indique si la copie doit être ouverte ou la version originale. False par défaut</param>
    ''' <returns>OPEN(nomDoc;path;*)</returns>
    Function OpenDocFromPath(ByVal path As String, Optional ByVal copie As Boolean = False) As String

    ''' <summary>
    ''' Ouvre un document à partir d'une URL
    ''' </summary>
    ''' <param name="url">Chemin d'accès au fichier à ouvrir</param>
    ''' <returns>Vrai si l'ouverture a marché, faux sinon</returns>
    ''' <remarks>Si le fichier n'existe pas ou si le fichier est absent, une erreur est renvoyée</remarks>
    Function OpenDocFromUrl(ByVal url As String) As Boolean

    ''' <summary>
    ''' <para>Imprimer un document</para>
    ''' </summary>
    ''' <param name="nbCopie">Nombre de copie</param>
    ''' <returns>Vrai si l'impression a marché, faux sinon</returns>
    Function PrintDoc(Optional ByVal nbCopie As Short = 1) As Boolean

    ''' <summary>
    ''' Déplace le curseur à la position d'un champ de fusion dans un document
    ''' </summary>
    ''' <param name="name">Nom du Champ de fusion à atteindre</param>
    ''' <returns>Vide si n'a pas trouvé le champ de fusion, valeur de retour ERROR|..., valeur du buffer du champ de fusion</returns>
    Function GoToMergeField(ByVal name As String) As String

    ''' <summary>
    ''' Déplace le curseur à la position d'un champ de fusion dans un document. Effectue une recherche complexe
    ''' </summary>
    ''' <param name="Text">Texte à retrouver</param>
    ''' <returns>Si trouvé le paragraphe et le partagraph en cours ("4-5"), vide si pas trouvé</returns>
    Function GoToText(ByVal Text As String) As String

    ''' <summary>
    ''' Indique si un document en traitement dans WRITER a été modifié depuis son ouverture
    ''' </summary>
    ''' <returns>ERROR|... en cas d'erreur, SAVED si le document n'a pas été modifié, NO SAVED sinon</returns>
    Function IsDocSaved() As String

    ''' <summary>
    ''' Sauvegarder un document
    ''' </summary>
    ''' <param name="path">Paramètre optionnel. Chemin de sauvegarde du document. Par défaut, il va à la place d'origine et s'appelle comme le document original</param>
    ''' <param name="saveAs">Paramètre optionnel, par défaut vrai : choix du chemin de sauvegarde dans une boite de dialogue seulement si path vide et SaveAs vrai</param>
    ''' <param name="name">Paramètre optionnel : Nom a donner au document. Par défaut il est le même que l'original</param>
    ''' <returns>Faux, si la sauvegarde a échouée, vrai sinon</returns>
    ''' <remarks>Cette méthode marche si le document a été ouvert depuis WRITER, depuis un code, depuis un workflow. Elle ne marche pas dans le cas édition LIVE</remarks>
    Function SaveDoc(Optional ByVal path As String = "", Optional ByVal saveAs As Boolean = True, Optional ByVal name As String = "") As Boolean

    '''<Summary>
    '''  Insère un CSV à partir de la position du curseur dans le document.
    '''</Summary>
    '''<returns>Vrai si l'insertion a marché, faux sinon
    '''</returns>
    Function InsertCSV(ByVal csv As String, ByVal types As String) As String


    ''' <summary>
    ''' Read-write, so every implementation must provide both a getter and a setter.
    ''' </summary>
    Property Visible() As Boolean

End Interface
