' A test application that loads a fixed HTML page instead of navigating, so the script bridge can
' be exercised. Page buttons call the public members through window.external, and RequestClose and
' RequestResize call back into the page's close and resize functions through
' SendMessageToContainer.
Imports System.Runtime.InteropServices
#Region "Classes de test"
''' <summary>
''' ComClass exposes the public members to page script as window.external.
''' </summary>
<ComClass()> _
Public Class TestWebApplication
    Inherits AbstractWebApplication

    Public Sub New(ByVal applicationName As String, ByVal applicationType As String, ByVal applicationUrl As String, Optional ByVal applicationTitle As String = Nothing)
        MyBase.New(applicationName, applicationType, applicationUrl, applicationTitle)
    End Sub
    ''' <summary>
    ''' The url argument is ignored; the browser always shows this inline page.
    ''' </summary>
    Public Overrides Sub Navigate(ByVal url As String)

        MyBase.applicationContainer.DocumentText = "<html><head>" & _
"<script>" & _
"function resize(height, width) { " & _
    "var p = window.document.getElementById('taille'); " & _
    "p.innerHTML = height + 'px ' + width + 'px'; " & _
"}" & _
"function test(message) { " & _
    "alert(message); " & _
"}" & _
"function close() { " & _
    "if(confirm('Voulez vous quitter l\'application ?')) " & _
        "window.external.close() " & _
"}" & _
"</script>" & _
"</head>" & _
"<body>" & _
"<h1>HTML</h1>" & _
"<p>Taille : <span id='taille'></span></p>" & _
"<button onclick=""window.external.close()"" >Forcer la fermeture de l'application</button>" & _
"<button onclick=""window.external.clone(Date.now())"" >Cloner l'application</button>" & _
"<button onclick=""window.external.openGoogle()"" >Ouvrir google</button>" & _
"<button onclick=""window.external.openDDC()"" >Ouvrir DDC</button>" & _
"<button onclick=""window.external.detach()"" >Détacher</button>" & _
"<button onclick=""window.external.attach()"" >Attacher</button>" & _
"<button onclick=""window.print()"" >Imprimer</button>" & _
"</body>" & _
"</html>"

    End Sub

    Public Overrides Sub RequestClose()
        ' Runs the page's close function, which asks for confirmation and then calls back into
        ' close() below, which actually closes the application.
        MyBase.SendMessageToContainer("close", Nothing)
    End Sub

    Public Sub clone(ByVal name As String)
        ' The page passes Date.now(), so each clone gets a distinct name such as App1700000000000.
        Dim str = "App" & name
        Dim app As New TestWebApplication(str, FavoriUtil.TYPE_AUTRE, "https://www.google.fr", Nothing)
        MyBase.ApplicationManager.AddApplication(app, Me)
    End Sub

    Public Sub openGoogle()
        Dim str = "Google"
        Dim app As New WebApplication(str, FavoriUtil.TYPE_AUTRE, "https://www.google.fr", Nothing)
        MyBase.ApplicationManager.AddApplication(app, Me)
    End Sub

    Public Sub openDDC()
        Dim str = "Oxalis"
        Dim app As New FlashApplication(str, FavoriUtil.TYPE_OXALIS, " https://demo.example/Oxalis/TorririaDesktop.swf?version=4.11.4.0.201603300950", Nothing, False)
        MyBase.ApplicationManager.AddApplication(app, Me)
    End Sub

    Public Sub close()
        MyBase.CloseApplication()
    End Sub
    Public Sub detach()
        MyBase.DetachApplication()
    End Sub
    Public Sub attach()
        MyBase.AttachApplication()
    End Sub

    Protected Overrides Sub RequestResize(ByVal size As System.Drawing.Size)
        ' Height comes first and width second, matching resize(height, width) in the page; the
        ' page shows them as "Hpx Wpx".
        MyBase.SendMessageToContainer("resize", New Object() {size.Height.ToString, size.Width.ToString})
    End Sub

    Public Overrides Sub RequestReload()
        MyBase.applicationContainer.Refresh()
    End Sub

    ''' <summary>
    ''' Leaves Cancel as it was passed in, so every navigation proceeds.
    ''' </summary>
    Protected Overrides Sub Navigating(Url As String, ByRef Cancel As Boolean)
        ' does nothing
    End Sub


End Class
#End Region
