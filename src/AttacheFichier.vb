''' <summary>
''' Builds an XML parameter string for file attachment from the G_Attache settings and a dossier
''' identifier. The string is then used to count attached files, open the attachment view or attach
''' a new file, and each result is reported to a Flash control. parametresXMLFichierAttacher and
''' DDC_AttFicCompter build the same XML, and both can shorten the caller's dossier string through
''' ByRef. Attaching runs AttacheLigneCommande.exe from the application folder with a single
''' comma-separated argument. Two further helpers pass strings through 1025-byte buffers to encrypt
''' and decrypt them.
''' </summary>
Module AttacheFichier

    Declare Function GetProcAddress Lib "kernel32" (ByVal hModule As Int32, ByVal lpProcName As String) As Int32
    Declare Function LoadLibrary Lib "kernel32" Alias "LoadLibraryA" (ByVal lpLibFileName As String) As Int32
    Declare Function WaitForSingleObject Lib "kernel32" (ByVal hHandle As Int32, ByVal dwMilliseconds As Int32) As Int32
    Declare Function GetExitCodeThread Lib "kernel32" (ByVal hThread As Int32, ByRef lpExitCode As Int32) As Int32
    Declare Sub ExitThread Lib "kernel32" (ByVal dwExitCode As Int32)
    Declare Function CloseHandle Lib "kernel32" (ByVal hObject As Int32) As Int32
    Declare Function FreeLibrary Lib "kernel32" (ByVal hLibModule As Int32) As Int32
    Declare Function SetCurrentDirectory Lib "kernel32" Alias "SetCurrentDirectoryA" (ByVal lpPathName As String) As Int32

    Public varDLL As Int32
    Public Const pwdLogin As String = "abcdefghi0123456789"
    Public Const pwdMdp As String = "lmnopqrst9876543210"

    ''' <summary>
    ''' Tries the application folder first, then the bare name on the normal search path. It returns
    ''' the module handle, not the address found by GetProcAddress, and gives 0 if both loads fail
    ''' or an error occurs.
    ''' </summary>
    Public Function loadProcInDLL(ByRef fichier As String, ByRef proc As String) As Int32
        On Error GoTo Err_LoadProc

        Dim strFichier As String
        Dim hWnd As Int32
        Dim ret As Int32

        strFichier = My.Application.Info.DirectoryPath & "\" & fichier

        hWnd = LoadLibrary(strFichier)

        If hWnd = 0 Then hWnd = LoadLibrary(fichier)

        ret = GetProcAddress(hWnd, proc)
        loadProcInDLL = hWnd

        Exit Function
Err_LoadProc:
        Erreur("loadProcInDLL", Err.Number, Err.Description)
        Exit Function
    End Function

    ''' <summary>
    ''' Does nothing, and sends no reply to the Flash control, unless G_AttacheAttFic is set.
    ''' </summary>
    Public Sub DDC_AttFicCompter(ByRef sNomDossier As String, ByRef sHabil As String, ByRef oFlex As AxShockwaveFlashObjects.AxShockwaveFlash)
        On Error GoTo Err_Att
        Dim sRep As String = ""

        Dim i As Int16
        Dim sCompression, sCryptage, sLecture As String
        Dim iNbFichiers As Int16

        Dim sTabRetour(5) As String
        Dim SR As String

        If G_AttacheAttFic Then
            Select Case sHabil
                Case "0"
                    sLecture = "Rien"
                Case "1"
                    sLecture = "Lecture"
                Case "2"
                    sLecture = "Ecriture"
                Case Else
                    sLecture = "Ecriture"
            End Select

            For i = 0 To UBound(G_AttacheRepFic)
                ' The trailing backslash is added in place in the shared array, so later calls see
                ' already normalised paths.
                If Right(G_AttacheRepFic(i), 1) <> "\" Then G_AttacheRepFic(i) = G_AttacheRepFic(i) & "\"
                sRep = sRep & "<Repertoire>" & G_AttacheRepFic(i) & "</Repertoire>"
            Next i

            If G_AttacheCryptage = True Then
                sCryptage = "oui"
            Else
                sCryptage = "non"
            End If
            If G_AttacheCompression = True Then
                sCompression = "oui"
            Else
                sCompression = "non"
            End If

            ' When instructor codes are off, a fourth word of exactly five characters is cut to
            ' its last four. For example, 'PC 075 012 12345' becomes 'PC 075 012 2345'. Replace
            ' acts on every occurrence in the string, and the caller's variable changes too.
            If G_AttacheCodeInstructeur = False And sNomDossier <> "" Then
                Dim tabNumeroDossier() As String = Split(sNomDossier, " ")
                If UBound(tabNumeroDossier) >= 3 Then
                    If Len(tabNumeroDossier(3)) = 5 Then
                        sNomDossier = Replace(sNomDossier, tabNumeroDossier(3), Right(tabNumeroDossier(3), 4))
                    End If
                End If
            End If
            SR = "<?xml version=""1.0"" encoding=""ISO-8859-1"" standalone=""no"" ?>" & _
            "<AttacheFichier>" & _
            "<Application>" & _
            "<NomAppli>DROITS DE CITES</NomAppli>" & _
            "</Application>" & _
            "<Identifiant>" & sNomDossier & "</Identifiant>" & _
            "<Habilitation>" & sLecture & "</Habilitation>" & _
            sRep & _
            "<Compression Niveau=" & """" & "1" & """" & " Password=" & """" & sNomDossier & """" & ">" & sCompression & "</Compression>" & _
            "<Cryptage Type=" & """" & "1" & """" & " Password=" & """" & sNomDossier & """" & ">" & sCryptage & "</Cryptage>" & _
            "<Taille>" & G_AttacheTailleFic & "</Taille>" & _
            "</AttacheFichier>"

            iNbFichiers = CompterFichiersAttaches(SR)

            ' A count of -1 is reported as 0; any other value is sent as returned.
            If iNbFichiers = -1 Then iNbFichiers = 0

            ' The six-slot reply holds the call name, the dossier (possibly shortened above), the
            ' rights code, the file count and two empty strings.
            sTabRetour(0) = "DDC_AttFicCompter"
            sTabRetour(1) = sNomDossier
            sTabRetour(2) = sHabil
            sTabRetour(3) = CStr(iNbFichiers)
            sTabRetour(4) = ""
            sTabRetour(5) = ""

            oFlex.SetReturnValue(sSetReturnValueXML(sTabRetour))
        End If
        Exit Sub

Err_Att:

        Erreur("DDC_AttFicCompter", Err.Number, Err.Description)
        Exit Sub
    End Sub

    Public Function CompterFichiersAttaches(ByRef xml As String) As Int32
        CompterFichiersAttaches = ModAttache.CountAtt(xml, False)
    End Function

    Public Function AppelAttacherFichier(ByRef xml As String, ByRef dossierAtt As String, ByRef fileName As String, ByRef FileTitle As String, ByRef FileCat As String, ByRef FileComment As String) As Int32
        ' Commas become semicolons because every value is joined into one comma-separated
        ' argument, and CR/LF are stripped so the XML stays on one line. All parameters are ByRef,
        ' so callers keep these edits.
        xml = Replace(xml, ",", ";")
        xml = Replace(xml, vbLf, "")
        xml = Replace(xml, vbCr, "")

        dossierAtt = Replace(dossierAtt, ",", ";")
        fileName = Replace(fileName, ",", ";")
        FileTitle = Replace(FileTitle, ",", ";")
        FileCat = Replace(FileCat, ",", ";")
        FileComment = Replace(FileComment, ",", ";")

Retry:
        ' While the executable is missing, the user gets Retry/Cancel, and Cancel returns -1.
        ' Otherwise the arguments go in the order dossier, file, title, category, comment, XML.
        ' The result is ShellExecute's, which is above 32 on success.
        If Dir$(My.Application.Info.DirectoryPath & "\" & "AttacheLigneCommande.exe") = "" Then
            If MsgBox("Impossible de trouver AttacheLigneCommande.exe dans " & My.Application.Info.DirectoryPath, MsgBoxStyle.RetryCancel, "Attachement impossible") = MsgBoxResult.Retry Then GoTo Retry
            AppelAttacherFichier = -1
        Else
            'On est dans le cas ou on attache par l'exe . Ici on centralise l'attachement du fichier
            AppelAttacherFichier = ShellExecute(myDDC_MDI.Handle.ToInt32, "open", My.Application.Info.DirectoryPath & "\AttacheLigneCommande.exe", dossierAtt & "," & fileName & "," & FileTitle & "," & FileCat & "," & FileComment & "," & xml, My.Application.Info.DirectoryPath, 1)
        End If
    End Function

    Public Sub AppelAttachement(ByRef xml As String)
        ModAttache.Attachement(xml, 0)
    End Sub

    ''' <summary>
    ''' Opens the attachment view, then recounts the files and sends the count through a
    ''' DDC_AttFicMasquer invocation.
    ''' </summary>
    Public Sub DDC_AttFicAfficher(ByRef sNomDossier As String, ByRef sHabil As String, ByRef oFlex As AxShockwaveFlashObjects.AxShockwaveFlash)
        On Error GoTo Error_Affiche
        Dim xml As String
        Dim NbreFichiers As Int32
        Dim sTabRetour(4) As String
        Dim sXMLRetour As String

        If G_AttacheAttFic Then
            xml = parametresXMLFichierAttacher(sNomDossier, sHabil)

            ' Errors from AppelAttachement are ignored, so the count below is still taken after it
            ' returns.
            On Error Resume Next
            AppelAttachement(xml)

            On Error GoTo Error_Affiche
            NbreFichiers = CompterFichiersAttaches(xml)

            sTabRetour(0) = sNomDossier
            sTabRetour(1) = sHabil
            sTabRetour(2) = CStr(NbreFichiers)
            sTabRetour(3) = ""
            sTabRetour(4) = ""

            sXMLRetour = sInvokeFlashXML("DDC_AttFicMasquer", sTabRetour)
            DDC_EnvoyerChaineVersFlex(sXMLRetour)
        End If
        Exit Sub
Error_Affiche:
        Erreur("DDC_AttFicAfficher", Err.Number, Err.Description)
        Exit Sub
    End Sub

    Public Sub DDC_AttFicAttacher(ByRef sNomDossier As String, ByRef sHabil As String, ByRef fileName As String, ByRef FileTitle As String, ByRef FileCat As String, ByRef FileComment As String, ByRef oFlex As AxShockwaveFlashObjects.AxShockwaveFlash)
        On Error GoTo Erreur_Attach
        Dim xml As String
        Dim sTab(4) As String
        sTab(0) = sNomDossier
        sTab(1) = sHabil
        sTab(2) = ""
        sTab(3) = ""
        sTab(4) = ""

        ' A missing file or a rights code below 2 goes to Erreur and exits before SetReturnValue.
        ' A non-numeric sHabil makes CDbl raise and lands in the handler.
        If Dir(fileName) = "" Then
            Erreur("DDC_AttFicAttacher", 0, "Le fichier" & vbCrLf & fileName & vbCrLf & " n'existe pas.")
            Exit Sub
        End If

        If CDbl(sHabil) < 2 Then
            Erreur("DDC_AttFicAttacher", 0, "Habilitations insuffisantes, veuillez contacter votre administrateur.")
            Exit Sub
        End If

        ' sTab(2) receives AppelAttacherFichier's result. It stays empty when attachment is
        ' disabled or the call raises, since errors are resumed past here.
        If G_AttacheAttFic Then
            xml = parametresXMLFichierAttacher(sNomDossier, sHabil)
            On Error Resume Next
            sTab(2) = CStr(AppelAttacherFichier(xml, sNomDossier, fileName, FileTitle, FileCat, FileComment))
        End If

        oFlex.SetReturnValue(sSetReturnValueXML(sTab))
        Exit Sub

Erreur_Attach:

        Erreur("DDC_AttFicAttacher", Err.Number, Err.Description)
        Exit Sub
    End Sub

    ''' <summary>
    ''' Rights 0, 1 and anything else map to Rien, Lecture and Ecriture. Each G_AttacheRepFic entry
    ''' becomes a Repertoire element, and the Cryptage and Compression flags become oui or non. The
    ''' dossier identifier fills both Password attributes.
    ''' </summary>
    Public Function parametresXMLFichierAttacher(ByRef sNomDossier As String, ByRef sHabil As String) As String
        Dim xml As String
        Dim sRep As String = ""
        Dim sCompression, sCryptage, sLecture As String
        Dim i As Int32

        Select Case sHabil
            Case "0"
                sLecture = "Rien"
            Case "1"
                sLecture = "Lecture"
            Case "2"
                sLecture = "Ecriture"
            Case Else
                sLecture = "Ecriture"
        End Select

        For i = 0 To UBound(G_AttacheRepFic)
            If Right$(G_AttacheRepFic(i), 1) <> "\" Then G_AttacheRepFic(i) = G_AttacheRepFic(i) & "\"
            sRep = sRep & "<Repertoire>" & G_AttacheRepFic(i) & "</Repertoire>"
        Next i

        If G_AttacheCryptage = True Then
            sCryptage = "oui"
        Else
            sCryptage = "non"
        End If
        If G_AttacheCompression = True Then
            sCompression = "oui"
        Else
            sCompression = "non"
        End If

        If G_AttacheCodeInstructeur = False And sNomDossier <> "" Then
            Dim tabNumeroDossier() As String = Split(sNomDossier, " ")
            If UBound(tabNumeroDossier) >= 3 Then
                If Len(tabNumeroDossier(3)) = 5 Then
                    sNomDossier = Replace(sNomDossier, tabNumeroDossier(3), Right$(tabNumeroDossier(3), 4))
                End If
            End If
        End If
        xml = "<?xml version=""1.0"" encoding=""ISO-8859-1"" standalone=""no"" ?>" & _
        "<AttacheFichier>" & _
        "<Application>" & _
        "<NomAppli>DROITS DE CITES</NomAppli>" & _
        "</Application>" & _
        "<Identifiant>" & sNomDossier & "</Identifiant>" & _
        "<Habilitation>" & sLecture & "</Habilitation>" & _
        sRep & _
        "<Compression Niveau=" & """" & "1" & """" & " Password=" & """" & sNomDossier & """" & ">" & sCompression & "</Compression>" & _
        "<Cryptage Type=" & """" & "1" & """" & " Password=" & """" & sNomDossier & """" & ">" & sCryptage & "</Cryptage>" & _
        "<Taille>" & G_AttacheTailleFic & "</Taille>" & _
        "</AttacheFichier>"

        parametresXMLFichierAttacher = xml

    End Function

    '*****************************************************************
    '* Fonction : crypterB64
    '* Date de création : 16/05/2012
    '* Description : Cette fonction permet de crypter une chaine
    '*****************************************************************
    Public Function crypterB64(ByRef chaineACrypter As String, ByRef mdp As String) As String
        ' The output array has indices 0 to 1024 while 1024 is passed as its size; the first
        ' element of each byte array is what is handed to chaineversBase64Crypte.
        Dim myByteCrypte(1024) As Byte
        Dim myByteMDP() As Byte
        Dim sCrypte As String
        Dim myByte() As Byte
        myByte = StringToByte(chaineACrypter)
        myByteMDP = StringToByte(mdp)

        chaineversBase64Crypte(myByte(0), myByteMDP(0), myByteCrypte(0), 1024)

        sCrypte = byteToString(myByteCrypte)
        Return sCrypte
    End Function

    '*****************************************************************
    '* Fonction : decrypterB64
    '* Date de création : 04/11/2010
    '* Description : Cette fonction permet de décrypter une chaine
    '*****************************************************************
    Public Function decrypterB64(ByRef chaineADecrypter As String, ByRef mdp As String) As String
        Dim btCrypte() As Byte
        Dim myByteCrypte(1024) As Byte
        Dim myByteMDP() As Byte
        Dim sCA As String

        btCrypte = StringToByte(chaineADecrypter)
        myByteMDP = StringToByte(mdp)

        ' Uses the same buffer scheme as crypterB64: a 1025-byte output with 1024 given as its
        ' size.
        decrypteChaineBase64(btCrypte(0), myByteMDP(0), myByteCrypte(0), 1024)

        sCA = byteToString(myByteCrypte)

        Return sCA
    End Function


End Module
