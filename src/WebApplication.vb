<System.Runtime.InteropServices.ComVisible(True)> _
<ComClass(InterfaceShadows:=False)> _
Public Class WebApplication
    Inherits AbstractWebApplication

    ''' <summary>
    ''' One-shot retry: armed with a 100 ms interval when the document refuses access, and the Tick
    ''' handler disables it before retrying.
    ''' </summary>
    Private WithEvents TPause As New Timer()

    ''' <summary>
    ''' WebApplication class contructor
    ''' </summary>
    ''' <param name="applicationName"></param>
    ''' <param name="applicationType"></param>
    ''' <param name="applicationUrl"></param>
    ''' <remarks></remarks>
    Public Sub New(applicationName As String,
                   applicationType As String,
                   applicationUrl As String,
                   Optional applicationTitle As String = Nothing)
        MyBase.New(applicationName, applicationType, applicationUrl, applicationTitle)

        ' Both container events are forwarded after the base constructor has created
        ' applicationContainer.
        AddHandler Me.applicationContainer.Navigated, Sub(sender, evt)
                                                          Me.DocumentNavigated()
                                                      End Sub
        AddHandler Me.applicationContainer.DocumentTitleChanged, Sub(sender, evt)
                                                                     Me.DocumentTitleChanged(evt)
                                                                 End Sub
    End Sub

    Public Overrides Sub RequestClose()
        Me.CloseApplication()
    End Sub

    ''' <summary>
    ''' Leaves the page for about:blank and pumps messages until the browser reports Complete,
    ''' because ReadyState only advances while messages on this thread are processed. Only then does
    ''' the base close run.
    ''' </summary>
    Public Overrides Sub CloseApplication()
        applicationContainer.RegisterAsBrowser = False
        Me.applicationContainer.Navigate("about:blank")
        While Me.applicationContainer.ReadyState <> WebBrowserReadyState.Complete
            Application.DoEvents()
            System.Threading.Thread.Sleep(100)
        End While
        MyBase.CloseApplication()
    End Sub

    ''' <summary>
    ''' Resize requests are ignored; the browser keeps the size its container gives it.
    ''' </summary>
    Protected Overrides Sub RequestResize(size As System.Drawing.Size)
        Return
    End Sub

    ''' <summary>
    ''' Calls the named page script with no arguments. Nothing happens while no document is loaded.
    ''' </summary>
    Public Overrides Sub CallFunction(ByRef scriptName As String)
        If Not Me.applicationContainer.Document Is Nothing Then
            Me.applicationContainer.Document.InvokeScript(scriptName, New Object() {})
        End If
    End Sub

    Public Overrides Sub RequestReload()
        Me.applicationContainer.Refresh()
    End Sub

    Protected Overrides Sub Navigating(Url As String, ByRef Cancel As Boolean)

        If Url.StartsWith("data:attachment/csv") Then
            ' Percent escapes are decoded and "+" is kept as is. Example: "data:attachment/csv,a%2Cb" decodes
            ' to "...,a,b", and "a,b" is written, the text after the first comma.
            Dim csvDecoded As String = Uri.UnescapeDataString(Url)
            ' Keeps drawing random names until one does not already exist, so an existing file is
            ' never opened for output.
            Dim fileName As String = tempPath & IO.Path.GetFileNameWithoutExtension(IO.Path.GetRandomFileName()) & ".csv"
            While IO.File.Exists(fileName)
                fileName = tempPath & IO.Path.GetFileNameWithoutExtension(IO.Path.GetRandomFileName()) & ".csv"
            End While
            Dim nFile As Integer = FreeFile()

            FileOpen(nFile, fileName, OpenMode.Output)
            ' Writes the text after the first comma. If there is no comma, IndexOf gives -1 and
            ' the + 1 makes it 0, so the whole decoded URL is written.
            Print(nFile, csvDecoded.Substring(csvDecoded.IndexOf(",") + 1))
            FileClose(nFile)

            OpenFileFromPath(fileName)
            Cancel = True
        ElseIf Url.ToLower.StartsWith("res://") And (Url.ToLower.EndsWith(".doc") Or Url.ToLower.EndsWith(".docx")) Then
            ' Ces extensions sont généralement interprétées par .Net et s'ouvrent dans une fenêtre IE.
            ' On traite le cas par le code permettant de gérer en externe les URLs
            Cancel = True
        End If
        ' A URL that matches a favourite is opened elsewhere by handleOxalisNavigation, and
        ' returning True cancels it here.
        If Not Cancel Then Cancel = handleOxalisNavigation(Url)
        If Cancel Then Me.CloseApplication()
    End Sub

    ''' <summary>
    ''' Runs the favourite check again on the URL actually loaded, then formats the page only when
    ''' this application stays open.
    ''' </summary>
    Protected Sub DocumentNavigated()
        If handleOxalisNavigation(Me.applicationContainer.Url.ToString) Then
            Me.CloseApplication()
        Else
            GererPage()
        End If
    End Sub

    ''' <summary>
    ''' Title changes can arrive before the document is readable; an access refusal arms the retry
    ''' timer instead of failing.
    ''' </summary>
    Protected Sub DocumentTitleChanged(evt As EventArgs)
        Try
            If Not Me.applicationContainer.Document Is Nothing Then
                GererPage()
            End If
        Catch e As UnauthorizedAccessException
            TPause.Interval = 100
            TPause.Enabled = True
        End Try
    End Sub

    ''' <summary>
    ''' Two independent Try blocks, so a failure while setting the title does not stop the image
    ''' resize. Errors in either are swallowed.
    ''' </summary>
    Private Sub GererPage()
        Try
            Try
                Me.desactivePointerEvents(Me.applicationContainer.Document)
            Catch e As UnauthorizedAccessException
                TPause.Interval = 100
                TPause.Enabled = True
            End Try
            Dim browserTitle As String = Me.applicationContainer.DocumentTitle
            ' Skips blank titles, "navigation annulée" and titles beginning with "erreur https".
            ' PadRight(12) lets Substring(0, 12) work on short titles. Example: "abc" is padded to
            ' 12 characters and compared without an exception.
            If Not browserTitle.Trim.Equals("") And Not browserTitle.Trim.ToLower.Equals("navigation annulée") And Not (browserTitle.Trim.PadRight(12).ToLower.Substring(0, 12).Equals("erreur https")) Then
                ' Exact type test, so only a parent of type FormTabParent itself gets the text
                ' directly; every other parent goes through ApplicationManager.
                If Me.ApplicationParent.GetType Is GetType(FormTabParent) Then
                    CType(Me.ApplicationParent(), FormTabParent).SetApplicationText(Me, browserTitle)
                Else
                    Me.ApplicationManager.SetApplicationText(Me, browserTitle)
                End If
            End If
        Catch exc As Exception
        End Try

        Try
            Dim url As String = Me.applicationContainer.Url.ToString
            ' Applies only to a bare image page: the URL has an image extension and the document
            ' holds exactly one image.
            If isImage(url) And Me.applicationContainer.Document.Images.Count = 1 Then
                ' taille du navigateur web
                Dim wWidth As Integer = Me.applicationContainer.Width - 10
                Dim wHeight As Integer = Me.applicationContainer.Height - 10
                ' taille de la photo (provisoirement à 0)
                Dim oWidth As Integer
                Dim oHeight As Integer
                ' coordonnées de la photo recadrée
                Dim cWidth As Integer
                Dim cHeight As Integer
                Dim xtag As System.Windows.Forms.HtmlElement
                xtag = Me.applicationContainer.Document.Images(0)
                ' CInt throws on a missing or non-numeric attribute, and the outer Catch then
                ' leaves the page unchanged.
                oWidth = CInt(xtag.GetAttribute("WIDTH"))
                oHeight = CInt(xtag.GetAttribute("HEIGHT"))
                ' Only images larger than the browser in some dimension are resized; smaller ones
                ' keep their size.
                If oHeight > wHeight Or oWidth > wWidth Then
                    ' on génère les nouvelles coordonnées de la photo redimensionnée
                    Dim coord As Integer() = Me.getImageSize(wWidth, wHeight, oWidth, oHeight)
                    cWidth = coord(0)
                    cHeight = coord(1)
                    ' on désactive les barres de scroll
                    Me.applicationContainer.Document.Body.SetAttribute("SCROLL", "NO")
                    ' on supprime les marges
                    Me.applicationContainer.Document.Body.SetAttribute("LEFTMARGIN", "5")
                    Me.applicationContainer.Document.Body.SetAttribute("RIGHTMARGIN", "5")
                    Me.applicationContainer.Document.Body.SetAttribute("TOPMARGIN", "5")
                    Me.applicationContainer.Document.Body.SetAttribute("BOTTOMMARGIN", "5")
                    ' on définit les nouvelles coordonnées
                    xtag.SetAttribute("WIDTH", cWidth)
                    xtag.SetAttribute("HEIGHT", cHeight)
                    xtag.SetAttribute("ALT", String.Format("Original size {0} x {1}, resized to {2} x {3}", oWidth, oHeight, cWidth, cHeight))
                End If
            End If
        Catch exc As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Disabled first so the retry happens once per arming; a second failure is ignored.
    ''' </summary>
    Private Sub TPause_Tick(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles TPause.Tick
        TPause.Enabled = False
        Try
            Me.desactivePointerEvents(Me.applicationContainer.Document)
        Catch exc As Exception
        End Try
    End Sub

    Public Function IsPrisalia()
        Return True
    End Function

    Protected Function handleOxalisNavigation(url As String)
        If Not url.Equals("about:blank") Then
            If url.LastIndexOf("?") > -1 Then
                url = url.Substring(0, url.LastIndexOf("?"))
            End If
            If url.EndsWith("/") Then
                url = url.Substring(0, url.Length - 1)
            End If
            Dim favori As Favori = LireFavorisRegistre().Find(Function(fav As Favori)
                                                                   Dim adresse As String = fav.Adresse
                                                                   If adresse.EndsWith("/") Then
                                                                       adresse = adresse.Substring(0, adresse.Length - 1)
                                                                   End If
                                                                   Return IIf(url.ToLower.Equals(adresse.ToLower()), fav.IsApplicationTorriria, False)
                                                               End Function)
            ' Find returns a default Favori when nothing matches. Its Adresse is Nothing, which
            ' VB's = treats as equal to "", so the no-match case returns False.
            If Not favori.Adresse = "" Then
                ' Passes the favourite in the registry data format with an empty sub-type: type,
                ' sub-type separator, address separator, address.
                Me.ApplicationManager.AddApplicationByNameUrl(favori.Nom, favori.TypeAppli & SEP_REGISTRY_TYPESOUSTYPE & SOUSTYPE_AUCUN & SEP_REGISTRY & favori.Adresse, Nothing, Nothing, True)
                Return True
            End If
        End If
        Return False
    End Function

    Private Function isImage(url As String) As Boolean
        ' Pure suffix test, case-insensitive. A URL with a query, such as "a.jpg?v=1", is not
        ' treated as an image.
        Return url.ToLower.EndsWith(".jpg") Or url.ToLower.EndsWith(".jpeg") Or url.ToLower.EndsWith(".png") Or url.ToLower.EndsWith(".bmp") Or url.ToLower.EndsWith(".gif")
    End Function

    ''' <summary>
    ''' Fits w x h into the browser area keeping the ratio, starting from the longer side and
    ''' clamping by the other. Example: area 790 x 590 with image 1600 x 900 gives coef 0.5625,
    ''' width 790 and height floor(444.375) = 444. If a conversion throws, the original size comes
    ''' back.
    ''' </summary>
    Private Function getImageSize(browserWidth As Integer, browserHeight As Integer, w As Integer, h As Integer) As Integer()

        Dim coord As Integer() = {w, h}
        Dim nHeight As Integer = h
        Dim nWidth As Integer = w

        Dim coef As Double = 0

        Try
            If w >= h Then
                nWidth = browserWidth

                coef = h / w
                nHeight = CInt(Math.Floor(browserWidth * coef))

                ' Second clamp. Example: area 790 x 400 with the same image gives 444 > 400, so
                ' height 400 and width floor(400 / 0.5625) = 711.
                If (nHeight > browserHeight) Then
                    nHeight = browserHeight
                    nWidth = CInt(Math.Floor(browserHeight / coef))
                End If
            Else
                nHeight = browserHeight
                coef = w / h
                nWidth = CInt(Math.Floor(browserHeight * coef))

                If (nWidth > browserWidth) Then
                    nWidth = browserWidth
                    nHeight = CInt(Math.Floor(browserWidth / coef))
                End If
            End If

            coord(0) = nWidth
            coord(1) = nHeight
        Catch exc As Exception
        End Try

        Return coord
    End Function


End Class
