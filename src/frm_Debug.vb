' Form that collects debug messages in a text box spanning the client area, with a Clear button
' below it that empties the box. Each call appends one line, keeps only the trailing 65535
' characters and places the caret after the last one.
Imports VB6 = Microsoft.VisualBasic.Compatibility.VB6.Support

Friend Class Frm_Debug
	Inherits System.Windows.Forms.Form

	Private Sub Cmd_Clear_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Cmd_Clear.Click
		Txt_Debug.Text = ""
	End Sub

	Private Sub Frm_Debug_Resize(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Resize
		On Error Resume Next
		Txt_Debug.Top = VB6.TwipsToPixelsY(0)
		Txt_Debug.Left = VB6.TwipsToPixelsX(0)
		Txt_Debug.Width = Me.ClientRectangle.Width
		Cmd_Clear.Top = VB6.TwipsToPixelsY((VB6.PixelsToTwipsY(Me.ClientRectangle.Height) - VB6.PixelsToTwipsY(Cmd_Clear.Height)) - 100)
		Cmd_Clear.Left = VB6.TwipsToPixelsX((VB6.PixelsToTwipsX(Me.ClientRectangle.Width) - VB6.PixelsToTwipsX(Cmd_Clear.Width)) - 100)
		Txt_Debug.Height = VB6.TwipsToPixelsY((VB6.PixelsToTwipsY(Me.ClientRectangle.Height) - VB6.PixelsToTwipsY(Cmd_Clear.Height)) - 200)
	End Sub

	Public Sub ajouterMessageDebug(ByRef CmdStr As String)
		Dim nouvelleDebug As New String(Chr(0), 65536)

		' Strings.Right trims from the start, so once the limit is passed the oldest text is
		' dropped first.
		nouvelleDebug = Strings.Right(Txt_Debug.Text & CmdStr & vbCrLf, 65535)
		Txt_Debug.Text = nouvelleDebug
		Txt_Debug.SelectionStart = Len(Txt_Debug.Text)
	End Sub
End Class
