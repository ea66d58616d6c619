''' <summary>
''' Loads a semicolon-separated variable catalogue and a companion signet file into keyed
''' collections, and groups variable names by their screen and code columns. ChargerCatalogue_v3
''' runs ChargerVariableCatalogue_v3 and then ChargerSignetCatalogue_v3. The variable loader calls
''' ExtraireEntete first, because it sets the column-index fields that the row loop and
''' TraiterFormat read. Each variable row becomes a Variable_V3 keyed by its upper-cased name in
''' CatV3, and its name also goes into a CV3_Regroupement held in V3_Ecran and V3_CodeDossier.
''' Problems are appended to the shared ErreurTxt as "line;variable;message" text, and each loader
''' returns its ErrCode.
''' </summary>
Friend Class CV3_Regroupement
    Public Nom As String
    Public CFV3 As New Collection     'Contenant les index des champs ajoutés
    ''' <summary>
    ''' Stores the name as both item and key. Because errors are resumed, adding a name twice leaves
    ''' the first entry and gives no error. The function always returns 0.
    ''' </summary>
    Public Function AjouterVariable(ByRef champ As String) As Int16

        'Ajout de la variable des le catalogue
        On Error Resume Next
        CFV3.Add(champ, champ)

    End Function
    Public Function Existe(ByRef champ As String) As Boolean

        Dim _rep As Object
        On Error Resume Next
        ' A missing key raises an error here; the Err.Number test below turns that error into
        ' False.
        _rep = CFV3.Item(champ)
        If Err.Number = 0 Then
            Existe = True
        Else
            Existe = False
        End If

    End Function
End Class

Friend Class Catal_V3
    Public CatV3 As New Collection
    Public SIGV3 As New Collection

    Public V3_Ecran As New Collection       'Collection des CChampEcran
    Public V3_CodeDossier As New Collection

    Private IP_VAR As Short             'Variable
    Private IP_ECR As Short             'Ecran
    Private IP_COD As Short             'Code
    Private IP_TYP As Short             'Type de champ
    Private IP_LON As Short             'Longueur
    Private IP_UNI As Short             'Unite
    Private IP_DEC As Short             'Decimales
    Private IP_LIB As Short             'Libelle explicite

    Private nbl As Short

    'Types des champs
    Private Const TF_CHAINE As Short = 1
    Private Const TF_ENTIER As Short = 2
    Private Const TF_REEL As Short = 3
    Private Const TF_DATE As Short = 4

    ''' <summary>
    ''' Errors from both loaders build up in the same clserr, so the returned code covers the
    ''' variable file and the signet file together.
    ''' </summary>
    Public Function ChargerCatalogue_v3(ByRef ficcat As String, ByRef clserr As ErreurTxt) As Short

        'Charge le catalogue indique sous Ficcat dans la rapport RQ
        On Error GoTo NoConst
        Dim i As Integer

        'Chargement des variables
        ChargerVariableCatalogue_v3(ficcat, clserr)
        'Chargement des signets
        ChargerSignetCatalogue_v3(Mdl_Equivalence.RecRepertoire(ficcat) & "\SIG_" & Mid(Mdl_Equivalence.RecNomFichier(ficcat), 5), clserr)

        ChargerCatalogue_v3 = clserr.ErrCode
        Exit Function
NoConst:
        If CInt(i) > 0 Then
            FileClose()
        End If
        clserr.ErreurChargement(Err.Description)
        ChargerCatalogue_v3 = clserr.ErrCode


    End Function
    Public Function ChargerVariableCatalogue_v3(ByRef ficcat As String, ByRef clserr As ErreurTxt) As Short

        On Error GoTo NoConst
        ' CatV3 is rebuilt lazily by AjouterVariable, so it stays Nothing if no row is added.
        CatV3 = Nothing

        Dim ch As String
        Dim FicCourant As Integer
        Dim V3_Ajoute As Variable_V3
        Dim Tchamp() As String  'Table des champs (issu du file)
        Dim IP_Entete As Short  'Index d'entête

        FicCourant = FreeFile()
        'Lecture du fichier catalogue
        nbl = 1
        FileOpen(FicCourant, ficcat, OpenMode.Input)
        Tchamp = Split(LineInput(FicCourant), ";")
        ' The returned index is the highest column used by CHAMP, ECRAN, CODE or LIBELLE; a
        ' negative value means the header was rejected.
        IP_Entete = ExtraireEntete(Tchamp, clserr)
        If IP_Entete < 0 Then
            FileClose(FicCourant)
            Exit Function
        End If

        Do Until EOF(FicCourant)

            ch = LineInput(FicCourant)
            nbl = nbl + 1
            Tchamp = Split(ch, ";")
            ' A row must reach that highest index so the four key cells can be read; TYPE, LG,
            ' UNITE and DEC cells are not checked here and are handled inside TraiterFormat.
            If UBound(Tchamp) >= IP_Entete Then
                'On verifie le nom de la variable
                If Tchamp(IP_VAR) <> "" Then
                    'Instance de la variable courante
                    V3_Ajoute = New Variable_V3
                    V3_Ajoute.Nom = Trim(Tchamp(IP_VAR))
                    V3_Ajoute.Libelle = Trim(Tchamp(IP_LIB))
                    V3_Ajoute.Fmt = TraiterFormat(V3_Ajoute, Tchamp, nbl, clserr)
                    ' The key is the trimmed Nom in upper case.
                    AjouterVariable(V3_Ajoute, V3_Ajoute.Nom, clserr)
                    'Recherche si l'ecran existe creation de la collection associée si besoin
                    AjouterRegroupement(V3_Ecran, Tchamp(IP_ECR))
                    ' The group stores the raw cell, not trimmed or upper-cased, while the
                    ' catalogue key is trimmed and upper-cased; a name already in the group is
                    ' ignored.
                    V3_Ecran(Tchamp(IP_ECR)).AjouterVariable(Tchamp(IP_VAR))
                    AjouterRegroupement(V3_CodeDossier, Tchamp(IP_COD))
                    V3_CodeDossier(Tchamp(IP_COD)).AjouterVariable(Tchamp(IP_VAR))
                Else
                    clserr.ErreurChargement((nbl & ";;" & "erreur description variable"))
                End If
            Else
                clserr.ErreurChargement((nbl & ";;" & "erreur description variable"))
            End If
        Loop
        FileClose(FicCourant)

        ChargerVariableCatalogue_v3 = clserr.ErrCode
        Exit Function

NoConst:
        If CInt(FicCourant) > 0 Then
            ' FileClose with no argument closes every file opened with FileOpen, not only this
            ' one.
            FileClose()
        End If
        clserr.ErreurChargement((nbl & ";;" & Err.Description))
        ChargerVariableCatalogue_v3 = clserr.ErrCode


    End Function
    Public Function ChargerSignetCatalogue_v3(ByRef ficcat As String, ByRef clserr As ErreurTxt) As Short


        On Error GoTo NoConst
        SIGV3 = Nothing

        Dim ch As String
        Dim FicCourant

        Dim Tchamp() As String
        Dim SIG_Ajoute As Signet_V3
        FicCourant = FreeFile()
        'Lecture du fichier catalogue
        nbl = 1
        FileOpen(FicCourant, ficcat, OpenMode.Input)
        ' The first line is read as a header and discarded; only column 0 of each later line is
        ' used.
        Tchamp = Split(LineInput(FicCourant), ";")

        Do Until EOF(FicCourant)

            ch = LineInput(FicCourant)
            nbl = nbl + 1
            Tchamp = Split(ch, ";")
            If UBound(Tchamp) >= 0 Then
                'On verifie le code signet
                If Tchamp(0) <> "" Then
                    'Instance de SIG_Ajoute
                    SIG_Ajoute = New Signet_V3
                    SIG_Ajoute.Nom = Trim(Tchamp(0))

                    ' Signet names are upper-cased as keys, and a repeated name keeps the first
                    ' entry.
                    AjouterSignet(SIG_Ajoute, SIG_Ajoute.Nom, clserr)
                Else
                    clserr.ErreurChargement((nbl & ";;" & "erreur description signet"))
                End If
            Else
                clserr.ErreurChargement((nbl & ";;" & "erreur description signet"))
            End If
        Loop
        FileClose(FicCourant)

        ChargerSignetCatalogue_v3 = clserr.ErrCode
        Exit Function

NoConst:
        If FicCourant > 0 Then FileClose()
        clserr.ErreurChargement((nbl & ";;" & Err.Description))
        ChargerSignetCatalogue_v3 = clserr.ErrCode


    End Function
    Public Function ExtraireEntete(ByRef tb() As String, ByRef clserr As ErreurTxt) As Short

        Dim i
        Dim Chaine$
        'Recuperation des different indexs de champs issus de l'entete
        IP_VAR = -1
        IP_ECR = -1
        IP_COD = -1
        IP_TYP = -1
        IP_LON = -1
        IP_UNI = -1
        IP_DEC = -1
        IP_LIB = -1
        Dim lettete As Object = 0
        ' Names are matched trimmed and case-insensitively; if a name appears twice, the later
        ' column wins.
        For i = 0 To UBound(tb)

            Chaine = UCase(Trim(tb(i)))
            Select Case Chaine
                Case "CHAMP"
                    IP_VAR = i
                    ' Columns are scanned in ascending order, so lettete ends as the largest index
                    ' among the four key columns. With header
                    ' CHAMP;TYPE;LIBELLE;ECRAN;CODE;LG;UNITE;DEC, it is 4, and data rows need at
                    ' least five cells.
                    lettete = i

                Case "ECRAN"
                    IP_ECR = i
                    lettete = i


                Case "CODE"
                    IP_COD = i
                    lettete = i

                Case "LIBELLE"
                    IP_LIB = i
                    lettete = i

                Case "TYPE"
                    IP_TYP = i

                Case "LG"
                    IP_LON = i

                Case "UNITE"
                    IP_UNI = i

                Case "DEC"
                    IP_DEC = i
            End Select

        Next
        If IP_VAR = -1 Then clserr.ErreurChargement(("1;;" & "CHAMP ne figure pas dans l'entete"))
        If IP_LIB = -1 Then clserr.ErreurChargement(("1;;" & "LIBELLE ne figure pas dans l'entete"))
        If IP_ECR = -1 Then clserr.ErreurChargement(("1;;" & "ECRAN ne figure pas dans l'entete"))
        If IP_COD = -1 Then clserr.ErreurChargement(("1;;" & "CODE ne figure pas dans l'entete"))
        If IP_TYP = -1 Then clserr.ErreurChargement(("1;;" & "TYPE ne figure pas dans l'entete"))
        If IP_LON = -1 Then clserr.ErreurChargement(("1;;" & "LG ne figure pas dans l'entete"))
        If IP_UNI = -1 Then clserr.ErreurChargement(("1;;" & "UNITE ne figure pas dans l'entete"))
        If IP_DEC = -1 Then clserr.ErreurChargement(("1;;" & "DEC ne figure pas dans l'entete"))

        ' The test is on clserr.NbErr as a whole, so any error already held in clserr also makes
        ' this return -1.
        If clserr.NbErr = 0 Then
            ExtraireEntete = lettete
        Else
            ExtraireEntete = -1
        End If

    End Function

    Public Function TraiterFormat(ByRef varcou As Variable_V3, ByRef tb() As String, ByRef nbl As Short, ByRef clserr As ErreurTxt) As String


        Dim ch, lg, dec, unite

        On Error Resume Next
        ' Errors are resumed, so a missing or non-numeric LG, DEC or UNITE cell does not stop
        ' loading. A missing or empty TYPE cell returns no format and leaves TypeFmt unchanged.
        If UBound(tb) < IP_TYP Then Exit Function
        ch = UCase(Trim(tb(IP_TYP)))
        If ch = "" Then Exit Function

        Select Case ch
            Case "NUMBER"
                lg = Int(tb(IP_LON))
                dec = Int(tb(IP_DEC))
                unite = Trim(tb(IP_UNI))
                ' Example: LG 10, DEC 2 and UNITE "kg" give \# "##0,00 kg" and TypeFmt 3. LG 3 and
                ' UNITE "m" give \f " m" and TypeFmt 2, and with no unit that branch returns no
                ' format.
                If lg > 3 Then

                    ch = "\# ""##0"
                    If dec > 0 Then
                        ch = ch & ",00"
                        varcou.TypeFmt = 3      'Reel
                    Else
                        varcou.TypeFmt = 2      'Entier
                    End If
                    If unite <> "" Then
                        TraiterFormat = ch & " " & unite & """"
                    Else
                        TraiterFormat = ch & """"
                    End If
                Else
                    If unite <> "" Then
                        TraiterFormat = "\f "" " & unite & """"
                    End If
                    varcou.TypeFmt = 2      'Entier
                End If

            ' TypeFmt values 1 to 4 match the TF_ constants above. VARCHAR2 sets no format string.
            Case "VARCHAR2"
                varcou.TypeFmt = 1              'Chaine
            Case "DATE"
                varcou.TypeFmt = 4              'Date
                TraiterFormat = "\@ ""dd/MM/yyyy"""

            Case Else
                varcou.TypeFmt = 0
                ' An unknown type is reported with its line number and variable name, and the
                ' variable is still added with TypeFmt 0.
                clserr.ErreurChargement(((nbl & ";" & tb(IP_VAR) & ";" & "type inconnu " & ch)))
        End Select
    End Function
    Public Function AjouterRegroupement(ByRef collregroup As Collection, ByRef nomregroup As String) As Short

        'Ajout du champ dans l'ecran
        On Error Resume Next
        ' A group is created only on first sight of its name, so later rows with the same screen
        ' or code reuse it.
        If Not ExisteDansCol(collregroup, nomregroup) Then
            'Ajout du champ dans la collection
            Dim ch As Object = New CV3_Regroupement
            ch.Nom = nomregroup
            collregroup.Add(ch, nomregroup)
        End If

    End Function
    Public Function AjouterVariable(ByVal vcou As Variable_V3, ByRef cle As String, ByRef clserr As ErreurTxt) As Short
        On Error Resume Next
        If CatV3 Is Nothing Then CatV3 = New Collection
        ' Keys are upper-cased, so the same name in different case is a duplicate; the Add error
        ' is resumed and the first variable stays.
        CatV3.Add(vcou, UCase(cle))

    End Function
    Public Function AjouterSignet(ByVal vcou As Signet_V3, ByRef cle As String, ByRef clserr As ErreurTxt) As Short
        On Error Resume Next
        If SIGV3 Is Nothing Then SIGV3 = New Collection
        SIGV3.Add(vcou, UCase(cle))

    End Function
    Public Function Existe(ByRef Nom As String) As Boolean

        Dim _rep As Object
        On Error Resume Next
        ' Creating an empty collection here lets a lookup before any load return False.
        If CatV3 Is Nothing Then CatV3 = New Collection
        _rep = CatV3.Item(Nom).Nom
        If Err.Number = 0 Then
            Existe = True
        Else
            Existe = False
        End If

    End Function
    Public Function ExisteSignet(ByRef Nom As String) As Boolean

        Dim _rep As Object
        On Error Resume Next
        ' If SIGV3 is Nothing, the error is resumed and the result is False.
        _rep = SIGV3.Item(Nom).Nom
        If Err.Number = 0 Then
            ExisteSignet = True
        Else
            ExisteSignet = False
        End If

    End Function
    Public Function ExisteDansCol(ByRef coll As Collection, ByRef Nom As String) As Boolean

        Dim _rep As Object
        On Error Resume Next
        ' A hit needs an item with a Nom member; a missing key or an item without Nom both give
        ' False.
        _rep = coll.Item(Nom).Nom
        If Err.Number = 0 Then
            ExisteDansCol = True
        Else
            ExisteDansCol = False
        End If

    End Function
End Class
