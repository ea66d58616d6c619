' A form that ends the whole program from one button and hands the text of hrefText to the Windows
' shell when the mouse is released over it.
Option Strict Off
Option Explicit On
Friend Class FrmNoFlash
	Inherits System.Windows.Forms.Form
	Private Declare Function ShellExecute Lib "shell32.dll"  Alias "ShellExecuteA"(ByVal hwnd As Integer, ByVal lpOperation As String, ByVal lpFile As String, ByVal lpParameters As String, ByVal lpDirectory As String, ByVal nShowCmd As Integer) As Integer
	
	Private Sub Command1_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Command1.Click
		
		
		End
		
	End Sub
	
	
	Private Sub hrefText_MouseUp(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.MouseEventArgs) Handles hrefText.MouseUp
		Dim Button As Short = eventArgs.Button \ &H100000
		Dim Shift As Short = System.Windows.Forms.Control.ModifierKeys \ &H10000
		Dim X As Single = Compatibility.VB6.PixelsToTwipsX(eventArgs.X)
		Dim Y As Single = Compatibility.VB6.PixelsToTwipsY(eventArgs.Y)
		
		Dim retour As Integer
		With hrefText
			' The "OPEN" verb opens the text with its default handler, and show command 3 asks for
			' a maximized window.
			retour = ShellExecute(Me.Handle.ToInt32, "OPEN", .Text, "", "", 3)
		End With
	End Sub
End Class
