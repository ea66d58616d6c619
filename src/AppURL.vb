' Carries one application's launch data: URL, SWF flag, icon URL and optional Flash or browser
' host controls.
Imports System
Imports VB = Microsoft.VisualBasic
Imports Microsoft.VisualBasic
Imports AxShockwaveFlashObjects


Public Class AppURL

    'Pour le lancement d'une application
    Public URL As String
    Public isSwf As Boolean
    Public iconURL As String
    Public Flex As AxShockwaveFlash = Nothing
    Public WebBrowser As System.Windows.Forms.WebBrowser = Nothing

End Class
