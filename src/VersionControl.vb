''' <summary>
''' Checks whether the installed files are at the required version by calling VersionCheck in
''' VersionControl.dll. When they are not, it asks the user whether to launch an updater.
''' </summary>
Friend Module VersionControl

	Private Declare Function VersionCheckDDC Lib "VersionControl.dll" Alias "VersionCheck" () As Integer

	Public Function verificationVersion() As Boolean
		On Error GoTo Erreur
		' The result is True when the DLL is absent or any error occurs, so only a nonzero
		' VersionCheck return yields False.
		verificationVersion = True
		'Si le fichier de vérification existe
		If Dir(My.Application.Info.DirectoryPath & "\VersionControl.dll") <> "" Then
			'On vérifie la validité de la version
			If VersionCheckDDC() = 0 Then
				verificationVersion = True
			Else
				'Si la version n'est pas la bonne
				Dim up_msgBox As MsgBoxResult
				up_msgBox = MsgBox("Vos fichiers nécessitent une mise à niveau." & ControlChars.CrLf & "Souhaitez-vous lancer cette mise à jour ?" & ControlChars.CrLf & "Vous devrez relancer manuellement l'application suite au téléchargemenet des fichiers.Cliquez sur non pour fermer l'application.Vous ne pourrez accéder à l'application que si vous effectuez cette mise à jour.", vbQuestion + vbYesNo, "Mise à jour nécessaire")

				' False holds whether or not the user accepts; Update_Oper.exe is tried before
				' Update_OperHttps.exe, and Shell does not wait for the updater to finish.
				verificationVersion = False
				If up_msgBox = MsgBoxResult.Yes Then
					If Dir(My.Application.Info.DirectoryPath & "\Update_Oper.exe") <> "" Then
						Shell(My.Application.Info.DirectoryPath & "\Update_Oper.exe", AppWinStyle.NormalFocus)
					ElseIf Dir(My.Application.Info.DirectoryPath & "\Update_OperHttps.exe") <> "" Then
						Shell(My.Application.Info.DirectoryPath & "\Update_OperHttps.exe", AppWinStyle.NormalFocus)
					Else
						MsgBox("Module de mise à jour introuvable !", vbCritical, "Erreur de mise à niveau")
					End If
				Else
					MsgBox("Fermeture de l'application, mise à jour annulée par l'utilisateur.", vbCritical, "Fermeture requise")
				End If
			End If
		Else
			verificationVersion = True
			Exit Function
		End If
		Exit Function
Erreur:
		verificationVersion = True
		Exit Function
	End Function

End Module
