' Drives a Writer instance of OpenOffice through UNO automation over COM to open, save, print and
' search documents for the _Office interface. Run creates the service manager, desktop and
' dispatch helper. Office_OpenDocFromPath, called directly or through Office_OpenDocFromUrl, sets
' ooDoc, ooDocController and ooDocFrame. Printing and navigation dispatch commands to that frame,
' so a document must be opened first. Each method logs errors through WriteLog and reports failure
' as "false" or False instead of raising.
Imports System.IO
Imports Microsoft.VisualBasic.Compatibility
Imports System.Math

Partial Class OpenOffice

    Implements _Office

#Region "Propriété"

#Region "Communes"

#End Region

#Region "Spécifiques"

    ''' <summary>
    ''' Returns "path,folder,name,extension" for the opened file, or "false". For example,
    ''' "C:\docs\a.odt" gives "C:\docs\a.odt,C:\docs\,a.odt,odt". With copie, the document is saved
    ''' under the same file name in tempPath, and that copy's path is what gets reported.
    ''' </summary>
    Private Function Office_OpenDocFromPath(ByVal path As String, Optional ByVal copie As Boolean = False) As String Implements _Office.OpenDocFromPath
        On Error GoTo erreur

        Dim reponse As String = "false"

        'On teste si l'instance OO et les objets ont été créés
        Dim ok As Boolean = True
        ' When a service manager already exists, calling getImplementationName on it tests whether
        ' the instance still answers; a failure jumps to pasOO, which restarts it through Run.
        If ooServiceManager Is Nothing Then
            ok = Run()
        Else
            On Error GoTo pasOO
            Dim nomImpl As String = ooServiceManager.getImplementationName()
            GoTo suite
pasOO:
            ok = Run()
            ' Resume suite clears the error state so that the handler can be switched back to
            ' erreur for the rest of the method.
            Resume suite
suite:
            On Error GoTo erreur
        End If

        If ok = False Then
            Return "false"
        End If

        Dim aProps(2) As Object

        aProps(0) = SetOOProp("Hidden", Not Visible)
        aProps(1) = SetOOProp("AsTemplate", False)
        aProps(2) = SetOOProp("MacroExecutionMode", If(Visible, 5, 6))

        'Ouverture
        ooDoc = ooDesktop.loadComponentFromURL("file:///" & Replace(path, "\", "/"), "_blank", 0, aProps)
        Dim tableau() As String

        If copie Then
            'Copie des modificationsModifs
            tableau = Split(path, "\")
            ' The empty name keeps Office_SaveDoc from searching open frames by title, and saveAs
            ' True stores the document at the new location.
            ok = Office_SaveDoc(tempPath & tableau(UBound(tableau)), True, "")
            'Path pour le retour
            path = tempPath & tableau(UBound(tableau))
        Else
            ok = True
        End If

        ' The controller and frame are kept for later dispatches and for view cursor moves.
        ooDocController = ooDoc.getCurrentController()
        ooDocFrame = ooDocController.getFrame()

        'Récupération du nom et de l'exetension
        If ok Then
            tableau = Split(path, "\")
            Dim nomDoc As String = tableau(UBound(tableau))
            Dim dossier As String = Replace(path, nomDoc, "")

            ' The extension is the text after the last dot; a name without a dot is returned whole
            ' as its own extension.
            tableau = Split(nomDoc, ".")
            Dim typeDoc As String = tableau(UBound(tableau))

            'Retour
            reponse = path & "," & dossier & "," & nomDoc & "," & typeDoc
        Else
            reponse = "false"
        End If

        Return reponse
fin:
        Exit Function

erreur:
        Call WriteLog("OpenOffice.Office_OpenDocFromPath", Err.Number, Err.Description)
        Office_OpenDocFromPath = "false"
        Resume fin
    End Function

    ''' <summary>
    ''' Creates the COM service manager and, from it, the Desktop, which loads and lists documents,
    ''' and the DispatchHelper, which runs ".uno:" commands. On failure it logs and returns False,
    ''' and fields assigned before the error keep their values.
    ''' </summary>
    Private Function Run() As Boolean
        On Error GoTo gestionErr

        ooServiceManager = CreateObject("com.sun.star.ServiceManager")
        ooDesktop = ooServiceManager.createInstance("com.sun.star.frame.Desktop")
        ooDispatcher = ooServiceManager.createInstance("com.sun.star.frame.DispatchHelper")

        Return True
fin:
        Exit Function

gestionErr:
        Call WriteLog("OpenOffice.Run", Err.Number, Err.Description)
        Run = False
        Resume fin
    End Function

    ''' <summary>
    ''' Example: ".../report.odt?id=3" has its query cut off, gives typeDoc ".odt" and is downloaded
    ''' to tempPath plus a random number plus ".odt". The downloaded file is then opened in place,
    ''' with no copy.
    ''' </summary>
    Private Function Office_OpenDocFromUrl(ByVal url As String) As Boolean Implements _Office.OpenDocFromUrl
        On Error GoTo erreur

        'Formate du document
        Dim typeDoc As String = Nothing
        Dim i As Int16
        ' Scans backwards for the last dot so typeDoc keeps the dot, e.g. ".odt"; it stays Nothing
        ' when the last segment of the URL, without query string, has none.
        Dim nomUrl As String = Split(Split(url, "?")(0), "#")(0)
        For i = Len(nomUrl) To 1 Step -1
            If Mid(nomUrl, i, 1) = "/" Then Exit For
            If Mid(nomUrl, i, 1) = "." Then
                typeDoc = Mid(nomUrl, i)
                Exit For
            End If
        Next

        'Download
        Dim chemin As String = tempPath & CInt(1000000 * Rnd() + 1) & typeDoc
        ' Rnd lies in [0,1), so after CInt rounding the file number ranges from 1 to 1000001; a
        ' failed download jumps to erreur, which logs and returns False.
        If Download(url, chemin) = False Then GoTo erreur

        'Ouverture
        Return (Office_OpenDocFromPath(chemin, False) <> "false")

fin:
        Exit Function
erreur:
        Call WriteLog("OpenOffice.Office_OpenDocFromUrl", Err.Number, Err.Description)
        Office_OpenDocFromUrl = False
        Resume fin
    End Function

    ''' <summary>
    ''' Sends ".uno:Print" to the frame of the last opened document with the requested copy count
    ''' and Collate set to 0.
    ''' </summary>
    Private Function Office_PrintDoc(Optional ByVal nbCopie As Int16 = 1) As Boolean Implements _Office.PrintDoc
        On Error GoTo erreur
        Dim aProps(1) As Object

        aProps(0) = SetOOProp("Copies", nbCopie)
        aProps(1) = SetOOProp("Collate", 0)

        ooDispatcher.executeDispatch(ooDocFrame, ".uno:Print", "", 0, aProps)

        Return True
fin:
        Exit Function

erreur:
        Call WriteLog("OpenOffice.Office_PrintDoc", Err.Number, Err.Description)
        Office_PrintDoc = False
        Resume fin
    End Function

    ''' <summary>
    ''' Starts at the top of the document and moves the view cursor to the first user field whose
    ''' master name matches, ignoring case. Returns the name, "" when nothing matches, or "false" on
    ''' error.
    ''' </summary>
    Private Function Office_GoToMergeField(ByVal name As String) As String Implements _Office.GoToMergeField
        On Error GoTo erreur

        ' A bound of -1 makes an empty argument array, so the command is dispatched with no
        ' parameters.
        Dim aVide(-1) As Object
        ooDispatcher.executeDispatch(ooDocFrame, ".uno:GoToStartOfDoc", "", 0, aVide)

        Dim champs As Object = ooDoc.getTextFields.createEnumeration
        Dim champ As Object
        Do While champs.hasMoreElements
            champ = champs.nextElement
            If champ.supportsService("com.sun.star.text.TextField.User") AndAlso _
                LCase(champ.getTextFieldMaster.name) = LCase(name) Then
                ooDocController.getViewCursor.gotoRange(champ.Anchor, False)
                Return name
            End If
        Loop

        Return ""

fin:
        Exit Function

erreur:
        Call WriteLog("OpenOffice.Office_GoToMergeField", Err.Number, Err.Description)
        Office_GoToMergeField = "false"
        Resume fin
    End Function

    ''' <summary>
    ''' Runs a forward, non-pattern search from the start of the document with Quiet set. Success is
    ''' judged from the selection left afterwards rather than from the dispatch result: Text when
    ''' the selected string matches it ignoring case, "" otherwise, and "false" on error.
    ''' </summary>
    Private Function Office_GoToText(ByVal Text As String) As String Implements _Office.GoToText
        On Error GoTo erreur

        Dim aVide(-1) As Object
        ooDispatcher.executeDispatch(ooDocFrame, ".uno:GoToStartOfDoc", "", 0, aVide)

        Dim aDescriptor(18) As Object
        aDescriptor(0) = SetOOProp("SearchItem.StyleFamily", 2)
        aDescriptor(1) = SetOOProp("SearchItem.CellType", 0)
        aDescriptor(2) = SetOOProp("SearchItem.RowDirection", True)
        aDescriptor(3) = SetOOProp("SearchItem.AllTables", False)
        aDescriptor(4) = SetOOProp("SearchItem.Backward", False)
        aDescriptor(5) = SetOOProp("SearchItem.Pattern", False)
        aDescriptor(6) = SetOOProp("SearchItem.Content", False)
        aDescriptor(7) = SetOOProp("SearchItem.AsianOptions", False)
        aDescriptor(8) = SetOOProp("SearchItem.AlgorithmType", 0)
        aDescriptor(9) = SetOOProp("SearchItem.SearchFlags", 65536)
        aDescriptor(10) = SetOOProp("SearchItem.SearchString", Text)
        aDescriptor(11) = SetOOProp("SearchItem.ReplaceString", "")
        aDescriptor(12) = SetOOProp("SearchItem.Locale", 255)
        aDescriptor(13) = SetOOProp("SearchItem.ChangedChars", 2)
        aDescriptor(14) = SetOOProp("SearchItem.DeletedChars", 2)
        aDescriptor(15) = SetOOProp("SearchItem.InsertedChars", 2)
        aDescriptor(16) = SetOOProp("SearchItem.TransliterateFlags", 1280)
        aDescriptor(17) = SetOOProp("SearchItem.Command", 0)
        aDescriptor(18) = SetOOProp("Quiet", True)

        ooDispatcher.executeDispatch(ooDocFrame, ".uno:ExecuteSearch", "", 0, aDescriptor)

        Dim myCursor As Object = ooDocController.getViewCursor

        Dim oRangeToSelect As Object = ooDocController.getSelection

        ooDocController.Select(oRangeToSelect)

        ' A successful search selects the match, so the view cursor's string equals the searched
        ' text.
        If LCase(TextSelected()) = LCase(Text) Then
            Return Text
        Else
            Return ""
        End If
fin:
        Exit Function

erreur:
        Call WriteLog("OpenOffice.Office_GoToText", Err.Number, Err.Description)
        Office_GoToText = "false"
        Resume fin
    End Function

    ''' <summary>
    ''' Returns the view cursor's string, which is the current selection; DBNull and errors both
    ''' become "".
    ''' </summary>
    Private Function TextSelected() As String
        On Error GoTo erreur
        Dim cursor As Object = ooDocController.getViewCursor
        Return IIf(IsDBNull(cursor.getString), "", cursor.getString)
fin:
        Exit Function

erreur:
        Call WriteLog("OpenOffice.TextSelected", Err.Number, Err.Description)
        TextSelected = ""
        Resume fin
    End Function

    ''' <summary>
    ''' When name is given, the first open component whose frame title contains name becomes ooDoc,
    ''' and ooDocFrame is updated to its frame. With a path, storeAsURL rebinds the document to the
    ''' new file, while storeToURL writes a copy and leaves it bound where it was. With no path,
    ''' store() writes the document back to its own location.
    ''' </summary>
    Private Function Office_SaveDoc(Optional ByVal path As String = "", Optional ByVal saveAs As Boolean = True, Optional ByVal name As String = "") As Boolean Implements _Office.SaveDoc
        On Error GoTo erreur

        'Si vous voulez enregistrer un document précis, vous devez inclure son nom
        Dim doc As Object = Nothing
        If Not Vide(name) Then

            Dim documents As Object = ooDesktop.getComponents.createEnumeration
            Do While documents.hasMoreElements
                doc = documents.nextElement
                If InStr(doc.getCurrentController.getFrame.getPropertyValue("Title"), name) > 0 Then
                    ooDoc = doc
                    ooDocFrame = ooDoc.getCurrentController.getFrame()
                    Exit Do
                End If
            Loop
        End If

        'Si aucun document n'est spécifié ou qu'un document ne correspond pas au nom, on sauvegarde le document courant (en mode caché, le dernier document ouvert)
        If (IsDBNull(doc) Or doc Is Nothing) And (Visible Or ooDoc Is Nothing) Then
            ooDoc = ooDesktop.CurrentComponent
        End If

        Dim aSaveProps(0) As Object
        If Not Vide(path) Then
            aSaveProps(0) = SetOOProp("FilterName", "writer8_template")
            If saveAs Then
                'Sauvegarde sous
                ooDoc.storeAsURL("file:///" & Replace(path, "\", "/"), aSaveProps)
            Else
                'Sauvegarde dans
                ooDoc.storeToURL("file:///" & Replace(path, "\", "/"), aSaveProps)
            End If

            ' Marks the document unmodified once it has been written to the given path.
            ooDoc.setModified(False)
        Else
            ooDoc.store()
        End If

        Return True

fin:
        Exit Function
erreur:
        Call WriteLog("OpenOffice.Office_SaveDoc", Err.Number, Err.Description)
        Office_SaveDoc = False
        Resume fin
    End Function

    ''' <summary>
    ''' Backed by pVisible. Office_OpenDocFromPath reads it to choose Hidden and the macro mode, and
    ''' Office_SaveDoc reads it to decide whether to fall back to the current component.
    ''' </summary>
    Private Property Visible() As Boolean Implements _Office.Visible
        Get
            Return pVisible
        End Get
        Set(ByVal value As Boolean)
            pVisible = value
        End Set
    End Property

#End Region

#End Region

End Class
