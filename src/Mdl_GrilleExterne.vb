''' <summary>
''' Exports grid data passed from Flex to the spreadsheet application. It writes a temporary text
''' file, opens it with the options from FormatExportedFile, maximizes the window, returns an empty
''' result to Flex, then detaches.
''' </summary>
Module Mdl_GrilleExterne

    Public Function DDC_GrilleExporterTableur(ByRef tParam() As Object, ByRef oFlex As AxShockwaveFlashObjects.AxShockwaveFlash)

        On Error GoTo ControleErreur

        Dim tResult(2) As String

        G_ApTableur.OpenCalc()
        ' The last argument is True only when the spreadsheet reports version "9.0".
        Dim cheminFichierTmp As String = G_ApTableur.ExportToTextFile(tParam, G_SEPARATEUR2, G_SEPARATEUR3, (G_ApTableur.getVersion() = "9.0"))
        Dim os As Object = G_ApTableur.FormatExportedFile(tParam, G_SEPARATEUR2, G_SEPARATEUR3)
        G_ApTableur.OpenDocument(cheminFichierTmp, os)
        G_ApTableur.MaximizeCalc()

        tResult(0) = "DDC_GrilleExporterTableur"
        tResult(1) = ""
        tResult(2) = ""
        oFlex.SetReturnValue(sSetReturnValueXML(tResult))

        G_ApTableur.DetacheCalc()
        Exit Function

ControleErreur:
        Erreur("DDC_GrilleExporterTableur", Err.Number, Err.Description)
    End Function

End Module
