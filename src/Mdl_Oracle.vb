Option Strict Off
Option Explicit On

Module Mdl_Oracle

	''' <summary>
	''' Error details held in the module-wide GOracleErr.
	''' </summary>
	Structure TOracleErr
		Dim ErrNumber As Integer
		Dim ErrDescription As String
		Dim vParameterErr As Boolean
		Dim ErrInfoSupp As String
	End Structure
	
	Public USER_FIXE As String
	Public MDP_FIXE As String
	Public USER As String
	
	Public GOracleErr As TOracleErr
	
	''' <summary>
	''' Writes the text at tArgumentRet(idxTxt) to a TEMP file, stores that file's full path at
	''' idxFileName and empties the text slot. Returns only the bare file name.
	''' </summary>
	Public Function ExportContenuSitadel(ByRef tArgumentRet() As String, ByRef idxTxt As Integer, ByRef idxFileName As Integer) As String
		
		Dim xmlSitadel As String
		Dim fileNameSitadel As String
		Dim idFileSitadel

        xmlSitadel = tArgumentRet(idxTxt)
        Randomize(Microsoft.VisualBasic.DateAndTime.Timer)
		' The name comes from the 12 characters starting at position 20 of the text; GetFileName
		' keeps only the part after the last path separator. Text shorter than 20 characters gives
		' ".txt".
		fileNameSitadel = System.IO.Path.GetFileName(Mid(xmlSitadel, 20, 12) & ".txt")
		idFileSitadel = FreeFile
		FileOpen(idFileSitadel, Environ$("TEMP") & "\" & fileNameSitadel, OpenMode.Output)
		PrintLine(idFileSitadel, xmlSitadel)
		FileClose((idFileSitadel))
		tArgumentRet(idxFileName) = Environ$("TEMP") & "\" & fileNameSitadel
		tArgumentRet(idxTxt) = ""
		ExportContenuSitadel = fileNameSitadel
	End Function
	
	''' <summary>
	''' Does nothing for empty HTML; otherwise it swaps the HTML slot for TEMP plus the name
	''' returned by EcrireContenuFichierHTMLTemporaire.
	''' </summary>
	Private Sub ExportContenuHTML(ByRef tArgumentRet() As String, ByRef idxHtml As Integer, ByRef idxFileName As Integer)
		
		Dim htmlContent As String
		Dim FileName As String
		
		htmlContent = tArgumentRet(idxHtml)
		
		If Len(htmlContent) > 0 Then
			
			FileName = EcrireContenuFichierHTMLTemporaire(htmlContent)
			
			tArgumentRet(idxFileName) = Environ$("TEMP") & "\" & FileName
			tArgumentRet(idxHtml) = ""
			
		End If
		
	End Sub

End Module
