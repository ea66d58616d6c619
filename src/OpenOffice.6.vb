' Mail merge for an OpenOffice document, working from shared state (ooDoc, ooDocController,
' globalRecords, globalFields, globalBookmarks, tempPath). Office_Mailmerge calls
' InsertBookMarksValues, fills user field masters from globalFields and turns each user field into
' plain text. Office_MultipleMailMerge first saves the unfilled document as a template in
' tempPath. For each record after the first, it appends a break and the template, then copies that
' record into the globals and runs Office_Mailmerge on the whole document. Both return "false" on
' error, "true" when not saving, or a comma-separated path string.
Option Strict Off
Option Explicit On

imports System.Text
imports Microsoft.VisualBasic.Compatibility

Partial Class OpenOffice
	Implements _Office

	   		
	Private Function Office_MultipleMailMerge(waitTime As Short, Optional saveLetter As Boolean = False) As String Implements _Office.MultipleMailMerge
		On Error GoTo erreur
		
		Dim tbZZ(0) As Object
        Dim resultat As Integer
		Dim i, attente As Integer
		Dim ourl As String
		Dim lcFile As String
		
		lcFile = Nothing
		' The last segment of the document URL with its extension swapped, e.g. ".../Lettre.ott"
		' gives "Lettre.odt", is used as the saved letter's name.
		If ooDoc.hasLocation Then
			Dim temp() As String
			
			temp = Split(ooDoc.getLocation, "/")
			lcFile = temp(UBound(temp))
			lcFile = Left(lcFile, InStrRev(lcFile, ".")) & "odt"
		End If
		
		' The random numeric name runs from 1 to 1000001, since CInt rounds.
		ourl = CStr(CInt(1000000 * Rnd() + 1)) & ".ott"
		
		' The copy is saved before any record fills the fields, so each reinsertion brings back
		' unfilled fields for the next record.
		If Not Office_SaveDoc(tempPath & ourl, False, "") Then GoTo erreur
		
		resultat = ooDoc.CharacterCount
        For i = 0 To UBound(globalRecords)
            If i > 0 Then
                With ooDocController.getViewCursor
                    .gotoEnd(False)
                    .gotoEnd(False)
                    .gotoEnd(False)
                    ' A break type is set on the cursor and a control character inserted at its
                    ' end, then the break type is reset so later text does not carry it.
                    .BreakType = "5"
                    ooDoc.GetText.insertControlCharacter(.End, "0", False)
                    .BreakType = "0"
                    ' The count is taken after the break, so the wait below detects growth caused
                    ' by the insert alone.
                    resultat = ooDoc.CharacterCount
                    Office_InsertFile(tempPath & ourl, Nothing, False)
                    ' A waitTime of zero means polling every 100 ms until the document grows, at
                    ' most 100 times (about 10 s), since an insert may add nothing. Otherwise it
                    ' waits the fixed time.
                    If waitTime = 0 Then
                        attente = 0
                        Do
                            Wait((100))
                            attente = attente + 1
                        Loop Until ooDoc.CharacterCount > resultat Or attente >= 100
                    Else
                        Wait((waitTime))
                    End If
                End With
            End If

            ' Each pass replaces the shared arrays with copies of this record's data.
            ' Office_Mailmerge reads globalFields from here.
            globalFields = VB6.CopyArray(globalRecords(i).champsFusion)
            globalBookmarks = VB6.CopyArray(globalRecords(i).signets)


            ' The merge runs over the whole document. Fields from earlier records are already
            ' plain text, so only the new copy's fields change. saveLetter is left False, so the
            ' call returns "true" without saving.
            If Office_Mailmerge(True, False) = "false" Then GoTo erreur
        Next
        DeleteFiles(tempPath & ourl)



        If Not saveLetter Then
            ooDoc.setModified(False)
            Office_MultipleMailMerge = "true"
        Else
            If Not Vide(lcFile) Then
                ourl = lcFile
            Else
                ourl = CStr(CInt(1000000 * Rnd() + 1)) & ".odt"
            End If

            If Not Office_SaveDoc(tempPath & ourl, True, "") Then GoTo erreur
            ' The result is the full path, the folder, the file name and the extension, e.g.
            ' "<tempPath>123.odt,<tempPath>,123.odt,odt".
            Office_MultipleMailMerge = tempPath & ourl & "," & tempPath & "," & ourl & ",odt"
        End If

sortie:
        Exit Function
' Any error is logged and turned into the "false" result. Resume sortie clears the error state.
erreur: 
		
		WriteLog("OpenOffice.Office_MultipleMailmerge", Err.Number, Err.Description)
		Office_MultipleMailMerge = "false"
		Resume sortie
	End Function
	
	Private Function Office_Mailmerge(multiple As Boolean, Optional saveLetter As Boolean = False) As String Implements _Office.Mailmerge
		On Error GoTo erreur
		
		Dim tbZZ(0) As Object
		
		Dim result As Boolean
        Dim TextFields As Object
		Dim TextFieldMaster As Object
		Dim TextField As Object
		Dim myToken As Object
		Dim lcFile As String
		
		Dim rep As String
		Dim i As Integer
		Dim tempLetter As String
		Dim AnchorText As Object
        Dim listF() As String
        Dim anchorString As Object
		
		lcFile = Nothing
		If ooDoc.hasLocation Then
			Dim temp() As String
			
			temp = Split(ooDoc.getLocation, "/")
			lcFile = temp(UBound(temp))
			' Only the last dot-separated part is replaced, so inner dots survive, e.g. "a.b.ott"
			' becomes "a.b.odt".
			temp = Split(lcFile, ".")
			temp(UBound(temp)) = "odt"
			lcFile = temp(0)
			For i = 1 To UBound(temp)
				lcFile = lcFile & "." & temp(i)
			Next 
		End If
		
		
		result = InsertBookMarksValues()
        If Not result Then GoTo erreur

        If Not TVide(globalFields) Then
            For i = 0 To UBound(globalFields)
                If Not Vide(globalFields(i).id) Then
                    TextFieldMaster = ooDoc.getTextFieldMasters
                    ' A field is applied only when a user field master of that id exists. A
                    ' Nothing value becomes "". The master is renamed "id_value", e.g. id "nom"
                    ' with value "Dupont" gives "nom_Dupont".
                    If TextFieldMaster.hasByName("com.sun.star.text.fieldmaster.User." & globalFields(i).id) Then

                        If globalFields(i).valeur Is Nothing Then globalFields(i).valeur = ""
                        TextField = TextFieldMaster.GetByName("com.sun.star.text.fieldmaster.User." & globalFields(i).id)
                        TextField.setPropertyValue("Name", globalFields(i).id & "_" & globalFields(i).valeur)
                        TextField.setPropertyValue("Content", globalFields(i).valeur)
                    End If
                End If
            Next
        End If
        TextFields = ooDoc.getTextFields

        ' Refresh makes the fields show their new master content before they are read below.
        TextFields.Refresh()

        myToken = TextFields.createEnumeration

        While myToken.hasMoreElements
            TextField = myToken.nextElement
            If TextField.supportsService("com.sun.star.text.TextField.User") Then
                AnchorText = TextField.Anchor
                ' Writing the displayed string back over the anchor range replaces the field with
                ' plain text. Errors on one field are ignored, then the handler is restored.
                On Error Resume Next
                anchorString = AnchorText.getString
                AnchorText.setString(anchorString)
                On Error GoTo erreur
            End If
        End While

        If Not saveLetter Then
            ooDoc.setModified(False)
            Office_Mailmerge = "true"
        Else
            rep = ""
            If Not multiple Then
                If ooDoc.hasLocation Then
                    rep = ooDoc.getLocation
                    rep = Replace(LCase(rep), "file:///", "")
                    rep = Replace(rep, "/", "\")
                    listF = Split(rep, "\")
                    rep = ""
                    For i = 0 To UBound(listF) - 1
                        rep = rep & listF(i) & "\"
                    Next
                    rep = API_GetLongFileName(rep)
                End If
            End If
            If Not Vide(lcFile) Then
                tempLetter = lcFile
            Else
                tempLetter = CStr(CInt(1000000 * Rnd() + 1)) & ".odt"
            End If

            result = Office_SaveDoc(tempPath & tempLetter, True, "")
            If Not result Then GoTo erreur
            
            ' listF is only read here when rep is non-empty, which means it was filled above. If
            ' the source sits in tempPath under a different name than the saved letter, the source
            ' file is deleted.
            If Not Vide(rep) And LCase(rep) = LCase(tempPath) Then
                If LCase(listF(UBound(listF))) <> LCase(tempLetter) Then DeleteFiles(rep & listF(UBound(listF)))
            End If
            Office_Mailmerge = tempPath & tempLetter & "," & tempPath & "," & tempLetter & ",odt"
        End If

sortie:
        Exit Function
erreur: 
		
		WriteLog("OpenOffice.Office_Mailmerge", Err.Number, Err.Description)
        Office_Mailmerge = "false"
        Resume sortie
        Resume Next
        
    End Function
End Class
