''' <summary>
''' Answers the Flex call DDC_ListeDocumentsReglement with the first string returned by
''' sCommunListeFichier for G_RepertoireDocumentPLU, leaving slots 2 and 3 empty. Any runtime error
''' is reported through Erreur, and then no return value is sent.
''' </summary>
Module Mdl_DocumentPLUExterne

    Public Function DDC_ListeDocumentsReglement(ByRef tParam() As Object, ByRef oFlex As AxShockwaveFlashObjects.AxShockwaveFlash)

        On Error GoTo ControleErreur

        Dim tListe As String() = Nothing
        Dim tResult(3) As String
        tListe = sCommunListeFichier(G_RepertoireDocumentPLU, "")

        tResult(0) = "DDC_ListeDocumentsReglement"
        tResult(1) = tListe(0)
        tResult(2) = ""
        tResult(3) = ""
        oFlex.SetReturnValue(sSetReturnValueXML(tResult))

        Exit Function

ControleErreur:
        Erreur("DDC_ListeDocumentsReglement", Err.Number, Err.Description)
    End Function

End Module
