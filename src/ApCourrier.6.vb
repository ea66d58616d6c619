Option Strict Off
Option Explicit On

Imports Microsoft.Office.Interop

Partial Friend Class ApCourrier


    'Books marks

    ''**********************************************************************
    'Nom       : WW_InsertBookMarksValues
    'Objet     : Par l'appel d'une procédure API remplit le contenu du signet par des valeurs
    'Arguments :
    'Retour    :
    'Commentaire :
    '   le reportageDB ne contient que text RTF, text, nombre
    '   V3.3.5.10 8/01/09
    '**********************************************************************
    Private Function WW_InsertBookMarksValues() As Boolean
        Const MODULE_NAME As String = "WW_InsertBookMarksValues"
        On Error GoTo Erreur

        Dim lBMRange As Object  'Range du signet
        Dim lItem As Integer

        Dim lEnd As Object      ' adresse fin de plage

        Dim tCommand() As String
        Dim lCommand As Integer

        Dim bOneRTF As Boolean
        Dim lOptionRange As Integer

        Dim sCommand As String
        Dim xArg1 As Object
        Dim bArg1 As Boolean

        bOneRTF = False
        ' Joining with a space is non-empty once there are two values, even if all of them are
        ' empty. The blank-only branch below is therefore reached only when there is at most one
        ' value and it is empty.
        If Join(G_tBookMarksValues, " ") <> "" Then
            If (UBound(G_tBookMarksValues) > -1) Then
                ' G_tBookMarks and G_tBookMarksValues are parallel arrays: value lItem belongs to
                ' bookmark lItem.
                For lItem = 0 To UBound(G_tBookMarks)
                    lBMRange = WW_JumpToBookMark((G_tBookMarks(lItem)))
                    ' A result of -1 or less means the bookmark is skipped and left untouched.
                    If lBMRange > -1 Then
                        ' Unit 5 is wdLine. The selection moves up one line and to that line's
                        ' start, so lBMRange becomes the start position of the line above the
                        ' bookmark. That position is where the highlight or table range below
                        ' begins.
                        WW_Word.Selection.MoveUp(5, 1)
                        WW_Word.Selection.HomeKey(5)
                        lBMRange = WW_Word.Selection.Start
                        ' Moving the selection lost the bookmark, so jump again; all insertions go
                        ' into this selection.
                        Call WW_JumpToBookMark((G_tBookMarks(lItem)))

                        ' Only a bookmark that was deleted is filled; otherwise it keeps its
                        ' content and, for S_RTF, bOneRTF stays unchanged.
                        If WW_DeleteBookMark((G_tBookMarks(lItem))) = True Then
                            'BookMark portait un RTF
                            If InStr(1, G_tBookMarks(lItem), "S_RTF") > 0 Then
                                bOneRTF = True
                                If lItem <= UBound(G_tBookMarksValues) Then
                                    ' A value without G_SEPARATEUR2 is not read as a command list
                                    ' and the bookmark gets a single space. Segments themselves
                                    ' are split on G_SEPARATEUR1.
                                    If InStr(1, G_tBookMarksValues(lItem), G_SEPARATEUR2) > 0 Then
                                        tCommand = Split(G_tBookMarksValues(lItem), G_SEPARATEUR1)    'Découper ldata
                                        If UBound(tCommand) >= 0 Then
                                            ' Segments are inserted in order, each at the current
                                            ' selection.
                                            For lCommand = 0 To UBound(tCommand)
                                                ' Under Option Strict Off the first character is
                                                ' converted to Integer. An empty or non-numeric
                                                ' segment raises an error, which leaves the
                                                ' remaining bookmarks unprocessed. Codes other than
                                                ' 0 to 3 insert nothing.
                                                lOptionRange = Left(tCommand(lCommand), 1)         'Cast en Integer, lit le premier caractère >1: texte avec mise en page,>2: texte, >3: RTF
                                                Select Case lOptionRange
                                                    Case 1      'Traitement du format texte avec mise en page

                                                        ' Drops the type digit and the character after it;
                                                        ' for example "2xBonjour" gives "Bonjour". A segment
                                                        ' shorter than three characters gives "".
                                                        sCommand = Mid(tCommand(lCommand), 3, Len(tCommand(lCommand)))
                                                        xArg1 = Nothing
                                                        bArg1 = True

                                                        Call InsertTextRTFb64(sCommand, xArg1, bArg1)

                                                    Case 2      'Traitement du format texte

                                                        sCommand = Mid(tCommand(lCommand), 3, Len(tCommand(lCommand)))
                                                        bArg1 = True
                                                        xArg1 = Nothing
                                                        Call InsertText(sCommand, bArg1, xArg1)

                                                    Case 3      'Traitement du format RTF
                                                        sCommand = Mid(tCommand(lCommand), 3, Len(tCommand(lCommand)))
                                                        xArg1 = Nothing
                                                        bArg1 = True

                                                        Call InsertTextRTF(sCommand, xArg1, bArg1)

                                                    Case 0
                                                        '0 = pas de type de reportageDB <>*1*2*3*
                                                        sCommand = " "
                                                        bArg1 = False
                                                        Call WW_InsertText(sCommand, bArg1)

                                                End Select

                                            Next
                                        Else
                                            sCommand = " "
                                            bArg1 = False
                                            Call WW_InsertText(sCommand, bArg1)
                                        End If
                                    Else
                                        sCommand = " "
                                        bArg1 = False
                                        Call WW_InsertText(sCommand, bArg1)
                                    End If
                                Else
                                    sCommand = " "
                                    bArg1 = False
                                    Call WW_InsertText(sCommand, bArg1)
                                End If

                            Else
                                '--------------------------------------------
                                ' BookMark portait un BookMark de type tableau
                                '--------------------------------------------
                                If InStr(1, G_tBookMarks(lItem), "S_TAB") > 0 And G_tBookMarksValues(lItem) = "" Then  'no 4, V3.2
                                    ' The highlighted range runs from the line above the bookmark
                                    ' to the end of the selection before "Néant" is written.
                                    lEnd = WW_Word.Selection.End
                                    Call WW_HighLightRange(lBMRange, lEnd)
                                    sCommand = "Néant"
                                    bArg1 = False
                                    Call WW_InsertText(sCommand, bArg1)
                                Else
                                    sCommand = IIf(G_tBookMarksValues(lItem) = "", " ", G_tBookMarksValues(lItem))
                                    bArg1 = False
                                    Call WW_InsertText(sCommand, bArg1)

                                    ' The table is built over the range from the line above the
                                    ' bookmark to the end of the text just inserted.
                                    If InStr(1, G_tBookMarks(lItem), "S_TAB") > 0 Then
                                        lEnd = WW_Word.Selection.End
                                        Call WW_InsertTableOnBookMark(lBMRange, lEnd)
                                    End If
                                End If
                            End If 'Fin BookMark Type TAB
                        End If 'Fin Supprimer le signet tout en laissant passer l'eventuel RTF
                    End If  'Fin JumpToSignet
                Next lItem
            End If  'Fin If (UBound(tValues) > -1) Then

        Else
            ' No values: table bookmarks get "Néant" and all others a single space; bOneRTF stays
            ' False here.
            For lItem = 0 To UBound(G_tBookMarks)

                'Positionnement du signet courant
                lBMRange = WW_JumpToBookMark((G_tBookMarks(lItem)))
                If lBMRange > -1 Then

                    Call WW_Word.Selection.MoveUp(5, 1)

                    WW_Word.Selection.HomeKey(5)
                    lBMRange = WW_Word.Selection.Start

                    'Positionnement du signet courant
                    Call WW_JumpToBookMark((G_tBookMarks(lItem)))

                    If WW_DeleteBookMark((G_tBookMarks(lItem))) = True Then

                        'Si c'est un BookMarkTABLE
                        If InStr(1, G_tBookMarks(lItem), "S_TAB") > 0 Then 'no 4, V3.2

                            lEnd = WW_Word.Selection.End
                            Call WW_HighLightRange(lBMRange, lEnd)

                            sCommand = "Néant"
                            bArg1 = False
                            Call WW_InsertText(sCommand, bArg1)

                        Else

                            sCommand = " "
                            bArg1 = False
                            Call WW_InsertText(sCommand, bArg1)

                        End If 'Fin BookMark Type TAB

                    End If 'Fin Supprimer le signet tout en laissant passer l'eventuel RTF
                End If

            Next lItem
        End If

        ' True when at least one S_RTF bookmark was deleted, even if it had no usable value. After
        ' an error the result is False.
        WW_InsertBookMarksValues = bOneRTF

Sortie:
        Exit Function
Erreur:
        Call Erreur(MODULE_NAME, Err.Number, Err.Description)
    End Function

    'Nom       : OO_OpenDocument
    'Objet     : Ouvrir un document
    'Arguments : sFile=le nom du fichier
    'Retour    : OO_Document
    'Commentaire : V4.6.2.3, utilisation de la syntaxe java file:/// pour html et htm
    '              car la syntaxe VB6 file:// ne reconnaît pas les références au serveur
    '              de type file:///C:/Test.htm nécessaires ex en cas de références relatives
    '              ce qui ce produit dans le cas d'une URL contenant des caractéres /
    '************************************************************************************************************
    Private Sub OO_OpenDocument(ByRef sFile As String)
        Const MODULE_NAME As String = "OO_OpenDocument"
        On Error GoTo Erreur

        Dim sURL As String
        Dim tArgs(0) As Object
        Dim sProperty As String
        Dim vValue As Object

        'Open an OO writer document based on an existing msword file
        If sFile <> "" Then

            'URL 
            If InStr(1, sFile, "http://") > 0 Or InStr(1, sFile, "https://") > 0 Then
                sURL = sFile
                sProperty = "AsTemplate" : vValue = False : tArgs(0) = OO_MakePropertyValue(sProperty, vValue, OO_ServiceManager)
            Else
                'File Locaux
                'NOTE 4.6.2.3
                If UCase(Right(sFile, 5)) = ".HTML" Or UCase(Right(sFile, 4)) = ".HTM" Then
                    sURL = "file:///" & Replace(Replace(sFile, "\/", "\"), "\", "/")
                    sProperty = "AsTemplate" : vValue = False : tArgs(0) = OO_MakePropertyValue(sProperty, vValue, OO_ServiceManager)
                Else
                    sURL = "file:///" & Replace(Replace(sFile, "\/", "\"), "\", "/")
                    ' Other local files open with AsTemplate True, so they load as a new untitled
                    ' document based on the file.
                    sProperty = "AsTemplate" : vValue = True : tArgs(0) = OO_MakePropertyValue(sProperty, vValue, OO_ServiceManager)
                End If
            End If
            'ouvrir le document
            OO_Document = OO_Desktop.loadComponentFromURL(sURL, "_blank", 0, tArgs)

        Else
            'ouvrir le document
            sURL = "private:factory/swriter"
            ' An empty name opens a new blank Writer document.
            OO_Document = OO_Desktop.loadComponentFromURL(sURL, "_blank", 0, New Object() {})

        End If
        ' If loading failed, OO_Document is Nothing and this call raises the error reported with
        ' the file name.
        OO_DocController = OO_Document.getCurrentController
        OO_DocFrame = OO_DocController.getFrame
        'GetDispatcher
        OO_Dispatcher = OO_ServiceManager.createInstance("com.sun.star.frame.DispatchHelper")

Sortie:
        Exit Sub
Erreur:
        Call Erreur(MODULE_NAME, Err.Number, "Fichier " & sFile & vbCrLf & Err.Description)
    End Sub

    'Nom       : WW_OpenDocument
    'Objet     : Permettre l'utilisation d'un document NORMAL à defaut de Template ou d'un Template non modifiable
    'Arguments : &sFile nom du Template ou du Modele
    'Retour    : MS_Word.Document La nouvelle feuille
    'Commentaire : V1.2
    '************************************************************************************
    Private Function WW_OpenDocument(ByRef sFile As String) As Object
        Const MODULE_NAME As String = "WW_OpenDocument"
        On Error GoTo Erreur
        Dim iMod As Integer = 0

        If sFile <> "" Then
            ' Fichier sFile en mode NORMAL, on est peut etre en mode include
            WW_Document = WW_Word.Documents.Open(sFile, , False)
        Else
            ' Fichier sFile n'existe pas, on créer une feuille en memoire
            WW_Document = WW_Word.Documents.Add(, , iMod)
        End If
        ' The document is also kept in WW_Document; after an error the function returns Nothing.
        WW_OpenDocument = WW_Document


Sortie:
        Exit Function
Erreur:
        Call Erreur(MODULE_NAME, Err.Number, "Fichier " & sFile & vbCrLf & Err.Description)
    End Function

    '**********************************************************************
    'Nom       : OO_CreateUnoService
    'Objet     : Créer un objet Universal Network Object (UNO)
    'Arguments : sServiceName (nom de l'objet)
    '            Par exemple, pour créer un insatance UNO disposant de l'interface de service
    '            de composant UNO.
    '            oInterface=oServiceManager.createInstance("com.sun.star.frame.Desktop")
    '            dispatcher = oServiceManager.createInstance("com.sun.star.frame.DispatchHelper")
    'Retour    : l'instance de l'objet
    'Commentaire : L'interface ServiceManager permet de créer des instances de composants UNO.
    '**********************************************************************

    Public Function OO_CreateUnoService(ByRef sServiceName As String) As Object
        Const MODULE_NAME As String = "OO_CreateUnoService"
        On Error GoTo Erreur

        Dim object1 As Object

        ' After an error the function returns Nothing.
        object1 = OO_ServiceManager.createInstance(sServiceName)

        OO_CreateUnoService = object1

Sortie:
        Exit Function
Erreur:
        Call Erreur(MODULE_NAME, Err.Number, Err.Description)
    End Function

    ''**********************************************************************
    'Nom       : OO_BookMarks
    'Objet     : Retourne un tableau contenant les signets
    'Arguments :
    'Retour    : tablau de noms des signets
    'Commentaire :
    'V1.2
    '**********************************************************************
    Private Function OO_BookMarks() As String()
        Const MODULE_NAME As String = "OO_BookMarks"
        On Error GoTo Erreur

        Dim tBookMarks() As String   'tableau de nom de signets
        Dim oBookMarks As Object
        Dim lCount As Integer

        oBookMarks = OO_Document.getBookmarks.getElementNames
        ' With no bookmarks the result is a single-element array holding Nothing, so UBound is 0
        ' whether there are no bookmarks or one. After an early error the result can be Nothing.
        If UBound(oBookMarks) > -1 Then
            ReDim tBookMarks(UBound(oBookMarks))
            For lCount = 0 To UBound(tBookMarks)
                tBookMarks(lCount) = oBookMarks(lCount)
            Next lCount
        Else
            ReDim tBookMarks(0)
        End If

        OO_BookMarks = tBookMarks

Sortie:
        Exit Function
Erreur:
        Call Erreur(MODULE_NAME, Err.Number, Err.Description)
        OO_BookMarks = tBookMarks
    End Function
    ''**********************************************************************
    'Nom       : OO_MergeFields
    'Objet     : Lister les champs
    'Arguments :
    'Retour    : Liste à puces du contenu des champs
    'Commentaire :
    'stocke les informations dans un tableau
    '**********************************************************************
    Private Function OO_MergeFields() As String()
        Const MODULE_NAME As String = "OO_MergeFields"
        On Error GoTo Erreur

        Dim I As Integer
        ' The array always keeps one spare slot at the end for the next name.
        Dim tsRetour(0) As String
        Dim oFields As Object
        Dim oField As Object

        'Version avec getTextFieldMasters
        'V4.4 redemarrage des compteurs à chaque section
        oFields = OO_Document.getTextFieldMasters.getElementNames

        ' lister les champs
        For I = LBound(oFields) To UBound(oFields)
            'Traiter que les champs de type User
            If LCase(Left(oFields(I), 34)) = LCase("com.sun.star.text.FieldMaster.User") Then
                oField = OO_Document.getTextFieldMasters.getByName(oFields(I))

                ' Names are returned in upper case.
                tsRetour(UBound(tsRetour)) = UCase(oField.Name)
                ReDim Preserve tsRetour(UBound(tsRetour) + 1)
            End If        'Traiter que les champs de type User
        Next I

        ' Removes the spare slot; for example, two matches leave UBound 2, trimmed to 1. With no
        ' match, a single element holding Nothing is returned.
        If UBound(tsRetour) > 0 Then ReDim Preserve tsRetour(UBound(tsRetour) - 1)

        OO_MergeFields = tsRetour

Sortie:
        Exit Function
Erreur:
        Call Erreur(MODULE_NAME, Err.Number, Err.Description)
        OO_MergeFields = tsRetour
    End Function

    ''**********************************************************************
    'Nom       : OO_MergeFieldsCount
    'Objet     : Compter le nombre de champs a inserer
    'Arguments :
    'Retour    :
    'Commentaire :
    'lComptChamps = Compteur de champs
    '**********************************************************************
    Private Function OO_MergeFieldsCount() As Integer
        Const MODULE_NAME As String = "OO_MergeFields"
        On Error GoTo Erreur

        Dim lCount As Integer       'Compteur incremental des boucles
        Dim oFields As Object
        Dim lComptChamps As Integer = 0       'Compteur de champs

        'Version avec getTextFieldMasters
        'V4.4 redemarrage des compteurs à chaque section
        oFields = OO_Document.getTextFieldMasters.getElementNames

        ' lister les champs
        For lCount = LBound(oFields) To UBound(oFields)
            'Traiter que les champs de type User
            If LCase(Left(oFields(lCount), 34)) = LCase("com.sun.star.text.FieldMaster.User") Then
                lComptChamps += 1

            End If
        Next lCount

Sortie:
        Return lComptChamps
Erreur:
        Call Erreur(MODULE_NAME, Err.Number, Err.Description)
        Return lComptChamps
    End Function

    ''**********************************************************************
    'Nom       : OO_DatabaseFieldsObject
    'Objet     : Retourne une tableau contenant les objets oField Database
    'Arguments :
    'Retour    : sDatabaseField() : tableau d'objets de champs type "com.sun.star.text.TextField.Database"
    'Commentaire : oField.Content Commence par DatabaseField.ColumnName
    '            Pour TextFields.supportsService("com.sun.star.text.TextField.TableFormula")
    'Cas Autres Base que Adabas "DatabaseField.nnn"
    '**********************************************************************
    Private Function OO_DatabaseFieldsObject() As Object()
        Const MODULE_NAME As String = "OO_DatabaseFieldsObject"
        On Error GoTo Erreur

        Dim oEnum As Object
        Dim oField As Object
        ' Same spare-slot pattern as OO_MergeFields; with no database field, a single element
        ' holding Nothing is returned.
        Dim oDatabaseFields(0) As Object

        ' Every text field in the document is enumerated; only those supporting the Database
        ' service are kept.
        oEnum = OO_Document.getTextFields.createEnumeration
        Do While oEnum.hasMoreElements
            oField = oEnum.nextElement
            If oField.supportsService("com.sun.star.text.TextField.Database") Then
                oDatabaseFields(UBound(oDatabaseFields)) = oField
                ReDim Preserve oDatabaseFields(UBound(oDatabaseFields) + 1)
            End If
        Loop

        If UBound(oDatabaseFields) > 0 Then ReDim Preserve oDatabaseFields(UBound(oDatabaseFields) - 1)
        OO_DatabaseFieldsObject = oDatabaseFields

Sortie:
        Exit Function
Erreur:
        Call Erreur(MODULE_NAME, Err.Number, Err.Description)
        OO_DatabaseFieldsObject = oDatabaseFields

    End Function
End Class
