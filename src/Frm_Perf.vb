' Form that shows performance messages in a text box filling the window above a Clear button that
' empties it. Each message is appended as one line, only the last 65535 characters are kept, and
' the caret is moved to the end.
Imports VB6 = Microsoft.VisualBasic.Compatibility.VB6.Support

Friend Class Frm_Perf
	Inherits System.Windows.Forms.Form

	Private Sub Cmd_Clear_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Cmd_Clear.Click
		Txt_Perf.Text = ""
	End Sub

	Private Sub Frm_Perf_Resize(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Resize
		On Error Resume Next
		Txt_Perf.Top = VB6.TwipsToPixelsY(0)
		Txt_Perf.Left = VB6.TwipsToPixelsX(0)
		Txt_Perf.Width = Me.ClientRectangle.Width
		' The button sits 100 twips in from the bottom and right edges, and the text box stops 200
		' twips above the bottom to leave room for it.
		Cmd_Clear.Top = VB6.TwipsToPixelsY((VB6.PixelsToTwipsY(Me.ClientRectangle.Height) - VB6.PixelsToTwipsY(Cmd_Clear.Height)) - 100)
		Cmd_Clear.Left = VB6.TwipsToPixelsX((VB6.PixelsToTwipsX(Me.ClientRectangle.Width) - VB6.PixelsToTwipsX(Cmd_Clear.Width)) - 100)
		Txt_Perf.Height = VB6.TwipsToPixelsY((VB6.PixelsToTwipsY(Me.ClientRectangle.Height) - VB6.PixelsToTwipsY(Cmd_Clear.Height)) - 200)
	End Sub

	Public Sub ajouterMessagePerf(ByRef cmdstr As String)
		Dim nouvelleperf As New String(Chr(0), 65536)

		nouvelleperf = Strings.Right(Txt_Perf.Text & cmdstr & vbCrLf, 65535)
		Txt_Perf.Text = nouvelleperf
		Txt_Perf.SelectionStart = Len(Txt_Perf.Text)
	End Sub
End Class
