''' <summary>
''' Wraps one DDE server program. Its service name, executable, topic and parcel-reference parts are
''' set through properties, and the DDESRV_* methods drive the calls. DDESRV_Executer first runs
''' DDESRV_Connecter, which caches an id from API_ApplicationEstActive in locIdAppli and, on error
''' 282, can launch the executable once. It then optionally brings the program forward and sends the
''' command over an NDde conversation, with DDEAppli as service and DDETopic as topic. Connecter,
''' Deconnecter and Executer return 1 on success and 0 on failure, and user messages go through
''' DDE_Client.DDE_MessageErreur.
''' </summary>
Friend Class Str_DDESRV
	
	'--------------------------------------------------------------
	' variables locales en rapport avec les propriétés
	'--------------------------------------------------------------
	Private locNomAppli As String
	Private locNomExe As String
	Private Topic As String
	Private locCtlDDE As System.Windows.Forms.TextBox
	''' <summary>
	''' 0 means not yet known: DDESRV_Connecter fills it only while it is 0, and
	''' DDESRV_ActiverApplication acts only when it is positive.
	''' </summary>
	Private locIdAppli As Integer
	Private locSrv_Dpt As String
	Private locSrv_Commune As String
	Private locSrv_SepDptCom As String
	Private locSrv_SepComPref As String
	Private locSrv_Prefix As String
	Private locSrv_SepPrefSec As String
	Private locSrv_Section As String
	Private locSrv_SepSecNum As String
	Private locSrv_Numero As String
	'mode de connection DDE : direct ou par l'ordonanceur SABL
	'avec une table de correspondance où les valeurs sont à déterminer
	Private locSrv_Direct As Boolean
	Private locAppelEnCours As Boolean
	'timout de la commande DDE
	Dim LocTimeOut As Integer
	
	Public Property DDEDirect() As String
		Get
			DDEDirect = locSrv_Direct
		End Get
		Set(ByVal Value As String)
			locSrv_Direct = Value
		End Set
	End Property
	Public Property DDENumero() As String
		Get
			DDENumero = locSrv_Numero
		End Get
		Set(ByVal Value As String)
			locSrv_Numero = Value
		End Set
	End Property
	Public Property DDESepSecNum() As String
		Get
			DDESepSecNum = locSrv_SepSecNum
		End Get
		Set(ByVal Value As String)
			locSrv_SepSecNum = Value
		End Set
	End Property
	Public Property DDESection() As String
		Get
			DDESection = locSrv_Section
		End Get
		Set(ByVal Value As String)
			locSrv_Section = Value
		End Set
	End Property
	Public Property DDESepPrefSec() As String
		Get
			DDESepPrefSec = locSrv_SepPrefSec
		End Get
		Set(ByVal Value As String)
			locSrv_SepPrefSec = Value
		End Set
	End Property
	Public Property DDEPrefixe() As String
		Get
			DDEPrefixe = locSrv_Prefix
		End Get
		Set(ByVal Value As String)
			locSrv_Prefix = Value
		End Set
	End Property
	Public Property DDESepComPref() As String
		Get
			DDESepComPref = locSrv_SepComPref
		End Get
		Set(ByVal Value As String)
			locSrv_SepComPref = Value
		End Set
	End Property
	Public Property DDESepDptCom() As String
		Get
			DDESepDptCom = locSrv_SepDptCom
		End Get
		Set(ByVal Value As String)
			locSrv_SepDptCom = Value
		End Set
	End Property
	Public Property DDECommune() As String
		Get
			DDECommune = locSrv_Commune
		End Get
		Set(ByVal Value As String)
			locSrv_Commune = Value
		End Set
	End Property
	Public Property DDEDpt() As String
		Get
			DDEDpt = locSrv_Dpt
		End Get
		Set(ByVal Value As String)
			locSrv_Dpt = Value
		End Set
	End Property
	Public Property DDEAppli() As String
		Get
			DDEAppli = locNomAppli
		End Get
		Set(ByVal Value As String)
			locNomAppli = Value
		End Set
	End Property
	Public Property DDEExe() As String
		Get
			DDEExe = locNomExe
		End Get
		Set(ByVal Value As String)
			locNomExe = Value
		End Set
	End Property
	Public Property DDETopic() As String
		Get
			DDETopic = Topic
		End Get
		Set(ByVal Value As String)
			Topic = Value
		End Set
	End Property
	
	Public Property DDEctl() As System.Windows.Forms.TextBox
		Get
			DDEctl = locCtlDDE
		End Get
		Set(ByVal Value As System.Windows.Forms.TextBox)
			locCtlDDE = Value
		End Set
	End Property
	Public Property DDEIdAppli() As Integer
		Get
			DDEIdAppli = locIdAppli
		End Get
		Set(ByVal Value As Integer)
			locIdAppli = Value
		End Set
	End Property
	
	Public Property DDETimeOut() As Integer
		Get
			DDETimeOut = LocTimeOut
		End Get
		Set(ByVal Value As Integer)
			LocTimeOut = Value
		End Set
	End Property
	
	Public Property DDEAppelEnCours() As Boolean
		Get
			DDEAppelEnCours = locAppelEnCours
		End Get
		Set(ByVal Value As Boolean)
			locAppelEnCours = Value
		End Set
	End Property

	''' <summary>
	''' Returns 1 when no error occurs, and looks up locIdAppli only while it is still 0; error 282
	''' goes through the recovery path below, and any other error returns 0.
	''' </summary>
	Public Function DDESRV_Connecter() As Integer
		Dim msgErreur As String
		Dim Arguments As String
		Dim Restart As Short
		
		On Error GoTo DDESRV_Connecteer
		
		' Restart is local to the call, so each call allows at most one launch attempt.
		Restart = 0
		
		DDESRV_Connecter = 1
		
		'enregistre id activation Appli si connection directe
		' Connection directe
		'éviter le recalcul si connexion active
		If locIdAppli = 0 Then
			locIdAppli = API_ApplicationEstActive(locNomAppli)
		End If
DDESRV_Connectesortir:

		Exit Function
		
DDESRV_Connecteer: 

		Select Case Err.Number
			'invalide time stamp
			Case 282
				' Looks the program up again. If it is still absent and DDEExe is set, the program
				' is launched once and Resume retries the failing statement. A second 282 in the
				' same call, a failed launch or an empty DDEExe shows a message. Every path that
				' reaches the end of this handler returns 0, even when the new lookup finds the
				' program.
				locIdAppli = API_ApplicationEstActive(locNomAppli)
				If locIdAppli = 0 Then
					If DDEExe <> "" Then
						' The name is compared case-insensitively with VisuAppia, DDCPLAN and
						' DDC_PLAN; only these programs get a "cle=" argument from
						' DDE_Client.CryptageCleExecutionVisuAPPIA.
						If StrComp(locNomAppli, UCase("VisuAppia"), CompareMethod.Text) = 0 Or StrComp(UCase(locNomAppli), "DDCPLAN", CompareMethod.Text) = 0 Or StrComp(UCase(locNomAppli), "DDC_PLAN", CompareMethod.Text) = 0 Then
							Arguments = "cle=" & DDE_Client.CryptageCleExecutionVisuAPPIA() & ""
						Else
							Arguments = Nothing
						End If
						
						Restart = Restart + 1
						If Restart = 1 Then
							If API_LancerApplication(locNomExe, Arguments) > 0 Then
								Resume 
							Else
								msgErreur = "DDESRV_Connecter : L'application " & locNomAppli & " ne s'active pas."
								DDE_Client.DDE_MessageErreur((msgErreur))
							End If
						Else
							msgErreur = "DDESRV_Connecter : L'application " & locNomAppli & " ne s'active pas."
							DDE_Client.DDE_MessageErreur((msgErreur))
						End If
						
					Else
						msgErreur = "DDESRV_Connecter : L'application " & locNomAppli & "  n'est pas active."
						DDE_Client.DDE_MessageErreur((msgErreur))
					End If
				End If
			Case Else
		End Select
		DDESRV_Connecter = 0
		
	End Function
	
	Public Function DDESRV_Deconnecter() As Integer
		
		On Error GoTo DDESRV_Deconnecteer
		
		DDESRV_Deconnecter = 1
		
DDESRV_Deconnecteretsortir: 

		Exit Function

DDESRV_Deconnecteer: 
		
		DDESRV_Deconnecter = 0
		
	End Function
	
	''' <summary>
	''' timeout only decides whether a timeout is reported to the user, since the wait is fixed at
	''' 6000 ms; avecactivation brings the program forward before sending and again after a silent
	''' timeout.
	''' </summary>
	Public Function DDESRV_Executer(ByRef cmd As Object, ByRef timeout As Boolean, ByRef avecactivation As Boolean) As Integer
		Dim msgErreur As String
		
		Call DebugDDC("DDESRV_Executer", CStr(cmd), "")
		On Error GoTo DDESSV_Executeer
		
		If timeout Then
		End If
		
		' The result is ignored, so the send is still attempted after a failed connect.
		Call DDESRV_Connecter()
		
		If avecactivation = True Then
			Call DDESRV_ActiverApplication()
		End If
		
		' La commande part au programme par une conversation DDE sur son service et son sujet
		Dim conversation As New NDde.Client.DdeClient(locNomAppli, Topic)
		conversation.Connect()
		conversation.Execute(CStr(cmd), 6000)
		conversation.Disconnect()
		
		DDESRV_Executer = 1
DDESRV_Executertsortir: 
		Exit Function
DDESSV_Executeer: 
			
		' 285 and any unlisted error return 0. 286 either reports the timeout or reactivates the
		' program, then exits with the default 0. 293 reconnects and retries once under the second
		' handler, and that handler never resumes, so a repeat failure cannot loop.
		Select Case Err.Number
			'Destination not available
			Case 285
			Case 286 'Timed out
				If timeout Then
					msgErreur = "DDESRV_Executer : délai de la commande " & cmd & " expiré."
					DDE_Client.DDE_MessageErreur((msgErreur))
				Else
					If avecactivation = True Then
						Call DDESRV_ActiverApplication()
					End If
				End If
				
				Exit Function
			Case 293 'Messge Queue Full - tentative d'activation
				If DDESRV_Connecter() <> 0 Then
					Err.Clear()
					On Error GoTo DDESSV_Executeer_1
					Resume 
				Else
					Exit Function
				End If
			Case Else
		End Select
		DDESRV_Executer = 0
		
		On Error GoTo 0
		
		Exit Function
DDESSV_Executeer_1: 
		
		'sur timeout on envoi le message d'erreur
		'et le message est géré par dde_client
        Select Case Err.Number
            Case 286
                If timeout Then
                    msgErreur = "DDESRV_Executer : délai de la commande " & cmd & " expiré."
                    DDE_Client.DDE_MessageErreur((msgErreur))
                End If
            Case 285
            Case 293
        End Select
		DDESRV_Executer = 0
		
	End Function

	''' <summary>
	''' No return value is assigned, so callers always get 0.
	''' </summary>
	Public Function DDESRV_ActiverApplication() As Integer
		If locIdAppli > 0 Then
			Call API_ActiverApplication(locIdAppli)
		End If
	End Function
End Class
