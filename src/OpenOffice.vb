' Drives an OpenOffice desktop through late-bound UNO objects to implement _Office: it exports the
' current document to PDF, either directly or through a chosen printer, returns it as Base64
' through a temporary copy, lists its bookmarks and user field masters, closes documents or the
' whole application, and builds a column-type string for CSV import. The cached references
' ooServiceManager, ooDesktop, ooDoc, ooDocController, ooDocFrame and ooDispatcher are the shared
' state, so the document methods need ooDoc, and the dispatch calls need ooDispatcher and
' ooDocFrame, set before they run. Bookmark and field listing given a path open that document
' first and close it after reading. Methods with an error handler log through WriteLog and answer
' "false" or False instead of raising.
Partial Friend Class OpenOffice
    Implements _Office

#Region "Déclarations"

    Const NOM_ONGLET_TABLEUR_INSERTION_DONNEES As String = "DONNEES"
    Const NOM_COLONNE_DONNEES As String = "OCOL1"

    ''' <summary>
    ''' Type names read by Office_GetCSVTypes; only TYPE_DATE, TYPE_DATETIME and TYPE_TEXTE pick a
    ''' specific format, and every other name gets OO_STANDARD.
    ''' </summary>
    Const TYPE_ENTIER As String = "TypeEntier"
    Const TYPE_REEL As String = "TypeReel"
    Const TYPE_TEXTE As String = "TypeTexte"
    Const TYPE_BOOLEEN As String = "TypeBooleen"
    Const TYPE_DATE As String = "TypeDate"
    Const TYPE_DATETIME As String = "TypeDateTime"

    'constantes OpenOffice
    Const OO_STANDARD As String = "1"
    ''' <summary>
    ''' OO_STANDARD, OO_TEXTE and OO_DMYDATE are the format codes Office_GetCSVTypes pairs with
    ''' 1-based column numbers.
    ''' </summary>
    Const OO_TEXTE As String = "2"
    Const OO_DMYDATE As String = "4"
    Const OO_BREAKTYPE_NONE As String = "0"
    Const OO_BREAKTYPE_PAGEAFTER As String = "5"
    Const OO_CONTROLCHARACTER_PARAGRAPHBREAK As String = "0"

    Private pVisible As Boolean
    'parametres d'entree
    Private pHeaderPath As String
    Private pBreakPath As String
    Private pReportPath As String
    Private pFooterPath As String

    ''' <summary>
    ''' Shared UNO references: Office_CloseDoc clears the document trio when it closes ooDoc,
    ''' Office_CloseWriter clears all six, and Office_GetBase64 replaces ooDoc with the desktop's
    ''' current component.
    ''' </summary>
    Private ooServiceManager As Object
    Private ooDesktop As Object
    Private ooDoc As Object
    Private ooDocController As Object
    Private ooDocFrame As Object
    Private ooDispatcher As Object
#End Region


#Region "PDF"

#End Region

    ''' <summary>
    ''' Returns "fullpath,folder,file.pdf,pdf", with the first comma field of the Base64 result
    ''' appended when base64 is True, or "false" on error; with a printer it prints through it and
    ''' restores the previous OpenOffice printer afterwards.
    ''' </summary>
    Private Function Office_ExportDocToPdf(ByVal base64 As Boolean, ByVal openPdf As Boolean, Optional ByVal printer As String = "") As String Implements _Office.ExportDocToPdf
        On Error GoTo sortError
        Dim sReturn As String
        Dim sFullTitre As String
        Dim sTitre As String
        Dim sRenamedTitre As String

        Dim bPrint As Boolean

        Dim sBase64String As String
        Dim posPoint As Integer

        Dim sParams() As String
        Dim args() As Object
        Dim argsPrint() As Object

        'on reconnait que ça fonctionne avec PDFCreator
        Dim i, iAttempt As Integer

        Dim sValPrinterOO As String

        Dim ooPrinter() As Object

        'recup de l'imprimante courante de OO avant l'appel au PDFCreator
        sValPrinterOO = Nothing

        'recup du nom du doc pour connaitre le nom du pdf
        sFullTitre = ooDoc.title
        ' The PDF name is the title up to its first dot, so "rapport.odt" gives "rapport"; an
        ' empty title gets a random number from 1 to 1000001 instead.
        If Not Vide(sFullTitre) Then
            posPoint = InStr(sFullTitre, ".")
            If posPoint > 0 Then
                sTitre = Left(sFullTitre, posPoint - 1)
            Else
                sTitre = sFullTitre
            End If
        Else
            sTitre = CInt(Rnd() * 1000000 + 1)
        End If
        ' sRenamedTitre is a second candidate name, lower-cased with "sans nom " shortened to
        ' "sans nom", which the wait loop also accepts as the produced file.
        sRenamedTitre = LCase(sTitre)
        sRenamedTitre = Replace(sRenamedTitre, "sans nom ", "sans nom")

        ' Both candidate PDFs are deleted first so that the wait loop below cannot find a stale
        ' file from an earlier run.
        APIOffice.DeleteFiles(tempPath & sTitre & ".pdf")
        APIOffice.DeleteFiles(tempPath & sRenamedTitre & ".pdf")

        ReDim args(0 To 1)
        ReDim argsPrint(0)

        If Vide(printer) Then
            args(0) = SetOOProp("URL", "file:///" & Replace(tempPath, "\", "/") & sTitre & ".pdf")
            args(1) = SetOOProp("FilterName", "writer_pdf_Export")
            ooDispatcher.executeDispatch(ooDocFrame, ".uno:ExportDirectToPDF", "", 0, args)
        Else

            Dim printerList As Object

            printerList = ooDoc.getPrinter

            'récupération de la valeur courante de l'imprimante de OO
            For i = 0 To UBound(printerList, 1)
                If LCase(printerList(i).name) = "name" Then
                    sValPrinterOO = printerList(i).Value
                    Exit For
                End If
            Next

            argsPrint(0) = SetOOProp("Printer", printer)
            ooDispatcher.executeDispatch(ooDocFrame, ".uno:Printer", "", 0, argsPrint)


            'pour avoir la compatibilite avec pdfcreator
            bPrint = APIOffice.myWriter.PrintDoc(1)
            ' A failed print jumps to the error path, so the caller gets "false" and the printer
            ' is not switched back.
            If Not bPrint Then
                GoTo sortError
            End If

        End If

        If base64 = True Then
            sBase64String = APIOffice.GetBase64File(tempPath & sTitre & ".pdf")
            sParams = Split(sBase64String, ",")

            sReturn = tempPath & sTitre & ".pdf," & tempPath & "," & sTitre & ".pdf,pdf," & sParams(0)
        Else
            sReturn = tempPath & sTitre & ".pdf," & tempPath & "," & sTitre & ".pdf,pdf"
        End If

        If openPdf = True Then
            iAttempt = 1
            ' Polls until either candidate file exists; each pass waits while mainApp.TPause stays
            ' enabled, pumping messages, and after 15 passes the loop gives up.
            While Vide(Dir(tempPath & sTitre & ".pdf")) And Vide(Dir(tempPath & sRenamedTitre & ".pdf", vbNormal))
                'On rajoute un Timer pour attendre que le fichier soit créé, surtout pour VISTA
                mainApp.TPause.Interval = 1000
                mainApp.TPause.Enabled = True
                While mainApp.TPause.Enabled
                    Application.DoEvents()
                End While

                iAttempt += 1
                If iAttempt > 15 Then
                    Exit While
                End If
            End While

            ' When only the lower-cased file appeared, that one is opened and every occurrence of
            ' sTitre in the returned string is rewritten to sRenamedTitre.
            If Not Vide(Dir(tempPath & sTitre & ".pdf")) Then
                APIOffice.OpenFileFromPath(tempPath & sTitre & ".pdf")
            Else
                APIOffice.OpenFileFromPath(tempPath & sRenamedTitre & ".pdf")
                sReturn = Replace(sReturn, sTitre, sRenamedTitre)
            End If
        End If


        'remise en état de l'imprimante de OO
        On Error Resume Next
        ' Errors are ignored from here on, so a failure while restoring the printer does not turn
        ' a finished export into "false".
        ReDim ooPrinter(0)

        If Not Vide(printer) Then
            If Not Vide(sValPrinterOO) Then
                ooPrinter(0) = SetOOProp("Printer", sValPrinterOO)
                ooDispatcher.executeDispatch(ooDocFrame, ".uno:Printer", "", 0, ooPrinter)
            End If
        End If

        Office_ExportDocToPdf = sReturn

sortie:

        Exit Function

sortError:

        WriteLog("Word.Office_ExportDocToPdf", Err.Number, Err.Description)

        Office_ExportDocToPdf = "false"

        Resume sortie

    End Function

#Region "Base de données / Fichiers CSV"

#End Region

#Region "Fichier"

    ''' <summary>
    ''' With a name, closes the first desktop component whose frame Title contains it and returns
    ''' True even when nothing matches; without a name, closes ooDoc.
    ''' </summary>
    Private Function Office_CloseDoc(Optional ByVal name As String = "") As Boolean Implements _Office.CloseDoc

        On Error GoTo sortError

        Dim component As Object
        Dim ooEnum As Object
        Dim bCurrent As Boolean = Vide(name)

        If Not Vide(name) Then
            ooEnum = ooDesktop.getComponents.createEnumeration
            While ooEnum.hasMoreElements
                component = ooEnum.nextElement()
                If InStr(component.getCurrentController.getFrame.getPropertyValue("Title"), name) > 0 Then
                    ' bCurrent is recomputed so that closing some other document leaves ooDoc,
                    ' ooDocController and ooDocFrame in place.
                    bCurrent = component Is ooDoc
                    component.Close(True)
                    Exit While
                End If
            End While
        Else
            ooDoc.Close(True)
        End If

        ' The cached document references are cleared only when the current document was closed.
        If bCurrent Then
            ooDoc = Nothing
            ooDocController = Nothing
            ooDocFrame = Nothing
        End If

        Return True

sortie:
        Exit Function

sortError:

        WriteLog("OpenOffice.Office_CloseDoc", Err.Number, Err.Description)

        Office_CloseDoc = False

        Resume sortie

    End Function

    Private Function Office_CloseWriter() As Boolean Implements _Office.CloseWriter
        'fermeture d'OO

        On Error GoTo sortError


        If Not ooDoc Is Nothing Then
            If Not ooDesktop Is Nothing Then
                ooDoc.Close(True)
            End If
        End If

        ' OrElse keeps a Nothing ooDesktop from being dereferenced; the desktop is terminated only
        ' when no components remain open, so documents opened elsewhere keep the application
        ' alive.
        If Not (ooDesktop Is Nothing OrElse ooDesktop.getComponents.createEnumeration.hasMoreElements) Then
            ooDesktop.Terminate()
        End If

        ' All references are cleared even when the application was left running, so a new
        ' connection has to be set up before further calls.
        ooServiceManager = Nothing
        ooDesktop = Nothing
        ooDispatcher = Nothing
        ooDoc = Nothing
        ooDocController = Nothing
        ooDocFrame = Nothing

        Return True

sortie:
        Exit Function

sortError:

        WriteLog("OpenOffice.Office_CloseWriter", Err.Number, Err.Description)

        Office_CloseWriter = False

        Resume sortie

    End Function

    ''' <summary>
    ''' Saves the desktop's current document to a random temp file with the title's extension, or
    ''' ".ott" when there is none, and returns the Base64 of that file.
    ''' </summary>
    Private Function Office_GetBase64() As String Implements _Office.GetBase64
        On Error GoTo sortError

        ooDoc = ooDesktop.CurrentComponent 'On récupère le document en cours

        Dim titre As String = ooDoc.title
        Dim extension As String = ""

        If Not Vide(titre) Then
            Dim pos As Integer = InStr(titre, ".")

            If pos > 0 Then
                ' Mid from the first dot keeps the dot, so "lettre.odt" gives ".odt"; a title with
                ' several dots keeps everything after the first one.
                extension = Mid(titre, pos)
            End If
        End If

        Dim tmpFile As String

        If Vide(extension) Then
            tmpFile = tempPath & CInt(Rnd() * 1000000 + 1) & ".ott"
        Else
            tmpFile = tempPath & CInt(Rnd() * 1000000 + 1) & extension
        End If


        If Not Vide(titre) Then
            Office_SaveDoc(tmpFile, False, titre)
        Else
            Office_SaveDoc(tmpFile, False)
        End If

        Return APIOffice.GetBase64File(tmpFile)

sortie:
        Exit Function

sortError:

        WriteLog("OpenOffice.Office_GetBase64", Err.Number, Err.Description)

        Office_GetBase64 = "false"

        Resume sortie

    End Function

#End Region


    Private Function Office_GetBookmarks(Optional ByVal path As String = "") As String Implements _Office.GetBookmarks
        On Error GoTo sortError

        Dim bookmarksList As Object
        Dim returnText As String = ""

        If Not Vide(path) Then
            ' A failed open answers "false", so no other document is read or closed.
            If Office_OpenDocFromPath(path) = "false" Then
                Return "false"
            End If
        End If

        ' Bookmark names are joined with commas; an empty list gives an empty string, which a
        ' caller can tell apart from "false".
        bookmarksList = ooDoc.GetBookmarks.getElementNames
        Dim i As Integer

        For i = 0 To UBound(bookmarksList)
            If Not Vide(returnText) Then
                returnText += ","
            End If
            returnText += bookmarksList(i)
        Next

        Office_GetBookmarks = returnText

        If Vide(path) Then
            Application.DoEvents()
        Else
            ' Office_CloseDoc() with no name closes ooDoc and clears its cached references, since
            ' the document was opened just for this read.
            Office_CloseDoc()
        End If

sortie:
        Exit Function

sortError:

        WriteLog("OpenOffice.Office_GetBookmarks", Err.Number, Err.Description)

        Office_GetBookmarks = "false"

        Resume sortie

    End Function

    Private Function Office_GetMergeFields(Optional ByVal path As String = "") As String Implements _Office.GetMergeFields
        'ELEMENTS DE VARIABLE DEFINIES AVEC ELEMENTS EN TEXTE EN VALEUR = "OUI"
        On Error GoTo sortError

        Dim fieldsEnumeration As Object
        Dim currentElement As Object
        Dim textField As String
        Dim textFields As String

        textFields = ""

        If Not Vide(path) Then
            If Office_OpenDocFromPath(path) = "false" Then
                Return "false"
            End If
        End If

        fieldsEnumeration = ooDoc.getTextFields.createEnumeration
        While fieldsEnumeration.hasMoreElements
            'tant qu il reste des elements dans le set
            currentElement = fieldsEnumeration.nextElement
            ' Only user field masters are collected, and a name is skipped when it is already
            ' an entry of the list.
            If currentElement.supportsService("com.sun.star.text.TextField.User") Then
                textField = currentElement.getTextFieldMaster.name
                ' Wrapping both sides in commas matches whole entries only: with "Nom,Prenom"
                ' collected, "Nom" is found and skipped, while "No" is not found and is appended.
                If InStr("," & textFields & ",", "," & textField & ",") = 0 Then
                    If Not Vide(textFields) Then
                        textFields = textFields & ","
                    End If

                    textFields = textFields & textField
                End If

            End If
        End While

        Office_GetMergeFields = textFields

        If Vide(path) Then
            Application.DoEvents()
        Else
            Office_CloseDoc()
        End If

sortie:
        Exit Function

sortError:

        WriteLog("OpenOffice.Office_GetMergeFields", Err.Number, Err.Description)

        Office_GetMergeFields = "false"

        Resume sortie
    End Function

    ''' <summary>
    ''' Builds "column/format" pairs joined by "/", numbering columns from 1; for
    ''' "TypeTexte,TypeDate,TypeEntier" it gives "1/2/2/4/3/1".
    ''' </summary>
    Private Function Office_GetCSVTypes(ByVal types As String) As String
        Dim var As String
        Dim sTypes() As String
        Dim i As Int16

        sTypes = Split(types, ",")
        var = Nothing

        For i = 0 To UBound(sTypes)
            If i > 0 Then
                var += "/"
            End If

            ' Dates and date-times share OO_DMYDATE, text gets OO_TEXTE, and any unrecognized
            ' name, including misspelled ones, falls to OO_STANDARD.
            If sTypes(i) = TYPE_DATE Or sTypes(i) = TYPE_DATETIME Then
                var += (i + 1) & "/" & OO_DMYDATE
            ElseIf sTypes(i) = TYPE_TEXTE Then
                var += (i + 1) & "/" & OO_TEXTE
            Else
                var += (i + 1) & "/" & OO_STANDARD
            End If
        Next

        Office_GetCSVTypes = var

    End Function

End Class
