Imports System.Runtime.InteropServices
<System.Runtime.InteropServices.ComVisible(True)> _
<Microsoft.VisualBasic.ComClass()> _
Public Class EditeurHTMLApplication
    Inherits AbstractWebApplication

    ''' <summary>
    ''' Makes the script injection run once per load; RequestReload clears it so a refresh injects
    ''' again.
    ''' </summary>
    Dim loaded As Boolean = False

    Public Sub New(ByVal applicationName As String, ByVal applicationType As String, ByVal applicationUrl As String, Optional ByVal applicationTitle As String = Nothing)
        MyBase.New(applicationName, applicationType, applicationUrl, applicationTitle)

        ' The handler passes only the URL to DocumentCompleted, which ignores it.
        AddHandler applicationContainer.DocumentCompleted, Sub(sender As Object, e As WebBrowserDocumentCompletedEventArgs) DocumentCompleted(e.Url.ToString())
    End Sub

    Public Overrides Sub RequestClose()
        CloseApplication()
    End Sub

    ''' <summary>
    ''' Resize requests are ignored.
    ''' </summary>
    Protected Overrides Sub RequestResize(ByVal size As Size)
    End Sub

    ''' <summary>
    ''' Does nothing until a document exists; the script is called with no arguments.
    ''' </summary>
    Public Overrides Sub CallFunction(ByRef scriptName As String)
        If applicationContainer.Document IsNot Nothing Then
            applicationContainer.Document.InvokeScript(scriptName, New Object() {})
        End If
    End Sub

    Public Overrides Sub RequestReload()
        loaded = False
        applicationContainer.Refresh()
    End Sub

    Protected Overrides Sub Navigating(ByVal Url As String, ByRef Cancel As Boolean)
        ' Every navigation is allowed.
        Cancel = False
    End Sub

    Protected Sub DocumentCompleted(ByVal Url As String)
        If applicationContainer.Document IsNot Nothing Then
            If Not loaded Then
                loaded = True

                Try
                    ' Adds an object element with id TorririaDesktop to the head. Any error, such
                    ' as a page with no head element, is swallowed.
                    Dim head As HtmlElement = Me.applicationContainer.Document.GetElementsByTagName("head")(0)
                    Dim subScript As HtmlElement = applicationContainer.Document.CreateElement("object")
                    subScript.SetAttribute("name", "TorririaDesktop")
                    subScript.SetAttribute("id", "TorririaDesktop")
                    head.AppendChild(subScript)
                Catch ex As Exception
                End Try

                Dim functionAppChanger As String = ""

                functionAppChanger = ""
                ' Each eval defines a method on that element that forwards to the public Demander
                ' method of the same suffix through window.external, so the page can cancel,
                ' report loading, merge and save.
                functionAppChanger &= "var od = document.getElementById('TorririaDesktop');"
                functionAppChanger &= "od.RetourAnnuleEditeur = function() { window.external.DemanderRetourAnnuleEditeur(); }"
                applicationContainer.Document.InvokeScript("eval", New Object() {functionAppChanger})

                functionAppChanger = ""
                functionAppChanger &= "var od = document.getElementById('TorririaDesktop');"
                functionAppChanger &= "od.RetourChargementEditeur = function() { window.external.DemanderRetourChargementEditeur(); }"
                applicationContainer.Document.InvokeScript("eval", New Object() {functionAppChanger})

                functionAppChanger = ""
                functionAppChanger &= "var od = document.getElementById('TorririaDesktop');"
                functionAppChanger &= "od.RetourFusionEditeur = function(retour) { window.external.DemanderRetourFusionEditeur(retour); }"
                applicationContainer.Document.InvokeScript("eval", New Object() {functionAppChanger})

                functionAppChanger = ""
                functionAppChanger &= "var od = document.getElementById('TorririaDesktop');"
                functionAppChanger &= "od.RetourSauvegardeEditeur = function(retour, retour2) { window.external.DemanderRetourSauvegardeEditeur(retour, retour2); }"
                applicationContainer.Document.InvokeScript("eval", New Object() {functionAppChanger})

                ' Tells the opener that loading finished once the callbacks exist.
                DemanderRetourChargementEditeur()
            End If
        End If
    End Sub

    Public Sub DemanderRetourAnnuleEditeur()
        CloseApplication()
    End Sub

    Public Sub DemanderRetourChargementEditeur()
        ApplicationOpener.SendMessageToContainer("RetourChargementEditeur")
    End Sub

    Public Sub DemanderRetourFusionEditeur(ByVal retour As String)
        ApplicationOpener.SendMessageToContainer("RetourFusionEditeur", retour)
    End Sub

    Public Sub DemanderRetourSauvegardeEditeur(ByVal retour As String, ByVal retour2 As Boolean)
        ' A true flag is passed through; otherwise an empty string is sent in its place. In both
        ' cases the editor closes after saving.
        If retour2 = True Then
            ApplicationOpener.SendMessageToContainer("RetourSauvegardeEditeur", retour, retour2)
        Else
            ApplicationOpener.SendMessageToContainer("RetourSauvegardeEditeur", retour, "")
        End If

        CloseApplication()
    End Sub

    Public Function IsPrisalia()
        ' Always returns True; with no declared type the result is an Object.
        Return True
    End Function
End Class
