Imports System.IO
Imports System.Net
Imports System.Security.Cryptography.X509Certificates
Imports System.Net.Security
Imports System.Runtime.InteropServices
Imports Microsoft.Win32

Public Class PrisaliaMainForm

    ''' <summary>
    ''' Created in the constructor with this form as owner; its ApplicationAdded, ApplicationChanged
    ''' and ApplicationClosed events all lead to replacerComposants, so the title-bar buttons follow
    ''' the tab strip.
    ''' </summary>
    Private WithEvents applicationManager As ApplicationManager
    ''' <summary>
    ''' Drag state for moving the window by its panels. drag is True between MouseDown and MouseUp,
    ''' and mousex/mousey hold the cursor's offset from the form's top-left corner taken at
    ''' MouseDown.
    ''' </summary>
    Private drag As Boolean
    Private mousex As Integer
    Private mousey As Integer

    'déclaration des types d'applications : appli, imprimer, ...
    Public Structure TypeApplication
        ''' <summary>
        ''' Type name taken from the FavoriUtil type constants.
        ''' </summary>
        Property Nom As String
        ''' <summary>
        ''' File name tied to the type: a .swf name, or an empty string for the last two types added
        ''' in setTypesApplication.
        ''' </summary>
        Property Complement As String
    End Structure

    'déclaration des sous types d'applications : aucun, portail
    Public Structure SousTypeApplication
        Property Nom As String
    End Structure

    ''' <summary>
    ''' Both lists are filled once in the constructor and are public, so other code reads them from
    ''' this form instance.
    ''' </summary>
    Public typesApplication As New ComponentModel.BindingList(Of TypeApplication)
    Public sousTypesApplication As New ComponentModel.BindingList(Of SousTypeApplication)

    Public urlOxalis As String = ""

    ''' <summary>
    ''' Ends with a backslash once resolved. It stays empty if resolving TEMP failed, and an empty
    ''' value makes GetRepository return an empty repository, which switches off both update checks.
    ''' </summary>
    Private tempPath As String = ""
    ''' <summary>
    ''' Local target of the download in progress, shared by both update flows. One field is enough
    ''' because the flash player check only runs when the application download was not started or
    ''' has failed.
    ''' </summary>
    Private majPath As String
    ''' <summary>
    ''' Set by the /updated switch. In Load it replaces the version check with an "updated" notice.
    ''' </summary>
    Private isUpdate As Boolean = False
    ''' <summary>
    ''' Derived in Load from the executable name and read by GetRepository, so it must be set before
    ''' that call. It selects the beta registry value and the "Beta" installer name.
    ''' </summary>
    Private isVersionBeta As Boolean = False

    Public isDebug As Boolean = False
    ''' <summary>
    ''' Base address for update files, set in Load only when automatic updates are allowed;
    ''' otherwise it stays Nothing, so the methods that call Trim on it may only run in the allowed
    ''' case.
    ''' </summary>
    Private repository As String

    ''' <summary>
    ''' WM_COPYDATA carries a favourite name that WndProc hands to openNewTab; for the &amp;H84
    ''' message WndProc rewrites an HTCLIENT result to HTCAPTION.
    ''' </summary>
    Private Const WM_COPYDATA As Integer = &H4A
    Private Const WM_RESIZEWINDOW As Integer = &H84
    Private Const HTCLIENT As Integer = 1
    Private Const HTCAPTION As Integer = 2

    ''' <summary>
    ''' Created at the end of the constructor. isMajAuthorised and the version checks write to it,
    ''' so they can only run from Load onwards.
    ''' </summary>
    Public logger As Logger

 
    ''' <summary>
    ''' The order matters: the type lists and temp path are ready before the application manager
    ''' exists, and the command line is parsed before Load reads isUpdate.
    ''' </summary>
    Public Sub New()

        ' Cet appel est requis par le concepteur.
        InitializeComponent()

        ' Ajoutez une initialisation quelconque après l'appel InitializeComponent().
        setTypesApplication()
        setSousTypesApplication()

        ' Définition de la clé du registre pour affichage des contenus swf avec IE9
        SetIEVersioneKeyforWebBrowserControl()

        ' Any exception while resolving TEMP through API_GetLongFileName leaves tempPath empty
        ' instead of stopping construction.
        Try
            tempPath = API_GetLongFileName(Environ("TEMP"))

            ' The trailing backslash lets file names be appended directly, e.g. "...\Temp" becomes
            ' "...\Temp\".
            If Not tempPath.EndsWith("\") Then
                tempPath = tempPath + "\"
            End If
        Catch e As Exception
            tempPath = ""
            'Do Nothing
        End Try


        applicationManager = New ApplicationManager(Me)

        AnalyseLigneDeCommande()

        ' The log folder lies under the user's local application data folder.
        logger = New Logger(System.Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) + "\Programs\Torriria\Prisalia\")
        Me.Text = "Prisalia"

    End Sub


    ''' <summary>
    ''' Setting Normal first makes the simulated click on MaximizeButton take its maximize branch,
    ''' so the window opens with the custom MaximizedBounds computed there.
    ''' </summary>
    Private Sub LanceurPrisalia_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        Me.WindowState = FormWindowState.Normal

        MaximizeButton.PerformClick()
    End Sub

    ''' <summary>
    ''' Scans the process arguments for the /updated and /debug switches, compared
    ''' case-insensitively, and configures the default file log writer.
    ''' </summary>
    Private Sub AnalyseLigneDeCommande()
        Dim args As String() = Environment.GetCommandLineArgs()

        ' Pour chaque argument de la ligne de commande de la classe Application, y compris .vshost.
        For i As Integer = 1 To args.Length - 1
            ' The loop starts at 1 and so skips index 0, the executable path. "/UPDATED" matches
            ' as well as "/updated".
            If args(i).ToLower.Equals("/updated") Then
                isUpdate = True
            End If
            If args(i).ToLower.Equals("/debug") Then
                isDebug = True

                MessageBox.Show("Le mode debug est activé. Les traces seront écrites dans le fichier " + My.Application.Log.DefaultFileLogWriter.FullLogFileName, "Prisalia", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
        Next i

        ' Flushing every write keeps the log complete even if the process ends abruptly. Each
        ' entry is stamped with its time.
        My.Application.Log.DefaultFileLogWriter.AutoFlush = True

        My.Application.Log.DefaultFileLogWriter.TraceOutputOptions = TraceOptions.DateTime

    End Sub

    ''' <summary>
    ''' Startup sequence: TLS setup, beta detection, update permission, repository and release-notes
    ''' lookup, then either the "updated" notice or the application version check, and finally the
    ''' suite and the preferences.
    ''' </summary>
    Private Sub PrisaliaMainForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' These flags apply process-wide to every later WebRequest and WebClient, including the
        ' repository probe and both downloads.
        ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls Or SecurityProtocolType.Tls11 Or SecurityProtocolType.Tls12

        ' Ajout d'une vérification de certificat auto-signé
        ServicePointManager.ServerCertificateValidationCallback = Function(se As Object, cert As X509Certificate, chain As X509Chain, sslerror As SslPolicyErrors) True

        ' Only an executable named PrisaliaBeta, in any letter case and with any extension, counts
        ' as the beta build.
        isVersionBeta = Path.GetFileNameWithoutExtension(Application.ExecutablePath).ToLower.Equals("prisaliabeta")

        If (isVersionBeta) Then
            LblBienvenue.Text = LblBienvenue.Text + " - Version bêta"
        End If

        Dim majVerifiee As Boolean = False
        ' isMajAuthorised has no declared return type, so it returns an Object holding a Boolean;
        ' CBool unwraps it below.
        Dim majAuthorised As Object = isMajAuthorised()
        Dim majLogUrl As String = ""
        ' The repository and the release-notes URL are looked up only when updates are allowed.
        ' Otherwise repository stays Nothing and majLogUrl stays empty.
        If CBool(majAuthorised) = True Then
            repository = GetRepository()
            majLogUrl = getMajLogUrl()
        End If

        If isUpdate Then
            ' With no release-notes URL only the version is shown. Otherwise the overload taking a
            ' help file path receives majLogUrl, which backs the Help button that the message
            ' mentions.
            If (majLogUrl.Equals("")) Then
                MessageBox.Show("Prisalia vient d'être mis à jour à la version " + My.Application.Info.Version.Major.ToString + "." + My.Application.Info.Version.Minor.ToString + "." + My.Application.Info.Version.Build.ToString + "." + My.Application.Info.Version.Revision.ToString & IIf(isVersionBeta, " bêta", ""), "Prisalia", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Else
                MessageBox.Show("Prisalia vient d'être mis à jour à la version " + My.Application.Info.Version.Major.ToString + "." + My.Application.Info.Version.Minor.ToString + "." + My.Application.Info.Version.Build.ToString + "." + My.Application.Info.Version.Revision.ToString & IIf(isVersionBeta, " bêta", "") & vbNewLine & "Cliquez sur le bouton Aide pour voir les nouveautés de la version", "Prisalia", MessageBoxButtons.OK, MessageBoxIcon.Information, MessageBoxDefaultButton.Button1, CType(0, MessageBoxOptions), majLogUrl)
            End If
        ElseIf CBool(majAuthorised) = True Then
            ' Returns True only when a newer installer download has started; the suite is then not
            ' loaded here, and FinTelechargementPrisalia takes over.
            majVerifiee = VerifierVersionPrisalia()
        End If

        ' The favourites key must exist before the first-run wizard of LoadSuite saves into it.
        FavoriUtil.initialiserFavoris()

        ' While a download runs, LoadSuite is deferred. FinTelechargementPrisalia closes the form
        ' after launching the installer, or calls LoadSuite itself if a step fails.
        If Not majVerifiee Then
            LoadSuite(CBool(majAuthorised))
        End If

        ' Reached in both branches, even while an update download is in progress.
        LoadPreferences()
    End Sub

    ''' <summary>
    ''' Checks for a newer flash player when updates are allowed. If a download starts,
    ''' FinTelechargementHarman later loads the player and the favourites; otherwise they are loaded
    ''' here at once.
    ''' </summary>
    Private Sub LoadSuite(majAuthorised As Boolean)
        Dim majVerifiee As Boolean
        If (majAuthorised) Then
            ' Keeps its default False when updates are not allowed, so the player loads
            ' immediately.
            majVerifiee = VerifierVersionHarman()
        End If

        If Not majVerifiee Then
            HarmanUtil.LoadFlashPlayer()
            VerifierFavoris()
        End If
    End Sub

    ''' <summary>
    ''' Retourne <see cref="True"/> si les mises à jour automatiques sont autorisées ou <see cref="False"/> sinon
    ''' </summary>
    Private Function isMajAuthorised()
        ' Reads bloquerMajAuto from the 64-bit HKLM view only. A missing key or value counts as
        ' "".
        Dim resultat As Boolean = False
        Dim majAutoBloquee = ""
        Dim reg64 As RegistryKey = RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, RegistryView.Registry64)
        Dim key As RegistryKey = reg64.OpenSubKey("Software\TORRIRIA\Prisalia")

        If Not key Is Nothing Then
            majAutoBloquee = key.GetValue("bloquerMajAuto", "").ToString
            key.Close()
        End If
        reg64.Close()
        ' Only an empty value or "0" allows updates; any other text, such as "1", blocks them.
        If majAutoBloquee = "" Or majAutoBloquee = "0" Then
            resultat = True
        End If
        logger.AppendLog("bloquerMajAuto" + " : " + majAutoBloquee)
        Return resultat
    End Function

    ''' <summary>
    ''' Chooses the update base address. It tries the registry repository value (machine first, then
    ''' user) and probes it by fetching repository.txt; non-beta builds fall back to a favourite's
    ''' address. Returns "" when nothing usable is found.
    ''' </summary>
    Private Function GetRepository() As String
        Dim repo As String = ""

        ' Any exception here is swallowed and leaves repo as "", e.g. when neither HKLM nor HKCU
        ' has the key and key is Nothing.
        Try
            Dim reg64 As RegistryKey = RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, RegistryView.Registry64)
            Dim key As RegistryKey = reg64.OpenSubKey("Software\TORRIRIA\Prisalia")
            ' Falls back to HKCU when the 64-bit HKLM view lacks the key.
            If key Is Nothing Then
                key = Registry.CurrentUser.OpenSubKey("Software\TORRIRIA\Prisalia")
            End If

            ' Beta builds read repositoryBeta and others read repository. If the first key lacks
            ' that value, it is closed and the value is read from HKCU instead.
            If (isVersionBeta) Then
                If (key.GetValue("repositoryBeta") Is Nothing) Then
                    key.Close()
                    key = Registry.CurrentUser.OpenSubKey("Software\TORRIRIA\Prisalia")
                End If
                repo = key.GetValue("repositoryBeta")
            Else
                If (key.GetValue("repository") Is Nothing) Then
                    key.Close()
                    key = Registry.CurrentUser.OpenSubKey("Software\TORRIRIA\Prisalia")
                End If
                repo = key.GetValue("repository")
            End If

            key.Close()
            reg64.Close()
            ' A missing value reads back as Nothing. It is turned into "" so that the Trim below
            ' cannot fail.
            If repo Is Nothing Then
                repo = ""
            End If
        Catch e As Exception
            'Do Nothing
        End Try

        ' Without a temp folder there is nowhere to download to, so an unusable temp path disables
        ' updates just like an empty repository.
        If tempPath.Equals("") Or repo.Trim.Equals("") Then
            Return ""
        End If
        
        Try
            ' A value without a trailing backslash gets one, so the probe below asks for
            ' repository.txt directly under it.
            If Not repo.EndsWith("\") Then
                repo = repo + "\"
            End If

            'Je teste si l'on peut accéder au dossier repository
            Dim requestTestEtat As WebRequest
            Dim responseTestEtat As HttpWebResponse = Nothing
            Dim connectionImpossible As Boolean = False
            ' Whenever the request has a proxy, it is replaced by the system proxy carrying the
            ' logged-on user's default credentials.
            Try
                requestTestEtat = WebRequest.Create(repo + "repository.txt")
                If (requestTestEtat.Proxy IsNot Nothing) Then
                    Dim proxy As IWebProxy = WebRequest.GetSystemWebProxy()
                    proxy.Credentials = CredentialCache.DefaultCredentials
                    requestTestEtat.Proxy = proxy
                End If
                ' A response that is not an HttpWebResponse fails the cast, and GetResponse raises
                ' WebException for HTTP error statuses. Both cases land in the Catch and mark the
                ' repository as unreachable.
                responseTestEtat = CType(requestTestEtat.GetResponse(), HttpWebResponse)
            Catch ex As Exception
                My.Application.Log.WriteEntry(ex.ToString, TraceEventType.Warning)
                connectionImpossible = True
            End Try

            ' Covers a response that arrives without an exception: 404 and 403 still count as
            ' unreachable.
            If Not connectionImpossible And Not responseTestEtat Is Nothing Then
                connectionImpossible = responseTestEtat.StatusCode = HttpStatusCode.NotFound Or responseTestEtat.StatusCode = HttpStatusCode.Forbidden
                responseTestEtat.Close()
            End If

            ' Beta builds keep their configured repository even when it is unreachable; only
            ' non-beta builds fall back to a favourite.
            If connectionImpossible And Not isVersionBeta Then

                'si on n'arrive  pas a acceder au repo, on selectionne le favori selectionner comme favori par defaut ou le premier favori OXALIS ou tulipe
                repo = ""
                ' The fallback replaces repo with "<favourite address>/Prisalia/" without probing
                ' it again. If no favourite qualifies, repo ends as "".
                Dim favoris = FavoriUtil.LireFavorisRegistre()
                If favoris.Count > 0 Then
                    Dim favoriParDefaut = FavoriUtil.lireFavoriParDefautRegistre()
                    ' The default favourite is the first choice, but only if its type is one of
                    ' the five types tested below. A default of any other type leaves repo empty
                    ' for the scan that follows.
                    If Not favoriParDefaut.Equals("") Then
                        For Each fav In favoris
                            If fav.Nom.Equals(favoriParDefaut) Then
                                If Not (fav.TypeAppli = FavoriUtil.TYPE_OXALIS Or fav.TypeAppli = FavoriUtil.TYPE_TULIPE Or fav.TypeAppli = FavoriUtil.TYPE_OPERISADMIN Or fav.TypeAppli = FavoriUtil.TYPE_OPERISOFFICE Or fav.TypeAppli = FavoriUtil.TYPE_OPERISREQUEST) Then
                                    Exit For
                                Else
                                    repo = fav.Adresse
                                    ' Example: an address ending in "/app" becomes
                                    ' ".../app/Prisalia/"; one already ending in "/" just gets
                                    ' "Prisalia/" added.
                                    If Not repo.EndsWith("/") Then repo += "/"
                                    repo += "Prisalia" + "/"
                                    Exit For
                                End If

                            End If
                        Next
                    End If

                    ' Second choice: the first favourite, in the order returned by
                    ' LireFavorisRegistre, whose type is among the same five types.
                    If repo.Trim.Equals("") Then
                        For Each fav In favoris
                            If fav.TypeAppli = FavoriUtil.TYPE_OXALIS Or fav.TypeAppli = FavoriUtil.TYPE_TULIPE Or fav.TypeAppli = FavoriUtil.TYPE_OPERISADMIN Or fav.TypeAppli = FavoriUtil.TYPE_OPERISOFFICE Or fav.TypeAppli = FavoriUtil.TYPE_OPERISREQUEST Then
                                repo = fav.Adresse
                                If Not repo.EndsWith("/") Then repo += "/"
                                repo += "Prisalia" + "/"
                                Exit For
                            End If
                        Next
                    End If


                End If
            End If

        Catch e As Exception
            'Do Nothing
        End Try

        ' An empty result makes VerifierVersionPrisalia and VerifierVersionHarman return False at
        ' once.
        Return repo
    End Function

    ''' <summary>
    ''' Returns the URL of the "informations-maj" page under the repository when a request to it
    ''' succeeds, otherwise "".
    ''' </summary>
    Private Function getMajLogUrl() As String
        Dim res = ""
        ' Requires repository to be set, which Load does only when updates are allowed.
        If repository.Trim.Equals("") Then
            Return res
        End If
        Dim repo = repository
        If Not repo.EndsWith("/") Then
            repo += "/"
        End If
        ' A "/" is added if the repository lacks one, then the page name, e.g. ".../Prisalia/"
        ' gives ".../Prisalia/informations-maj".
        repo += "informations-maj"
        Dim request As WebRequest = WebRequest.Create(repo)
        If (request.Proxy IsNot Nothing) Then
            Dim proxy As IWebProxy = WebRequest.GetSystemWebProxy()
            proxy.Credentials = CredentialCache.DefaultCredentials
            request.Proxy = proxy
        End If

        ' Only reachability matters, so the response is closed unread. A WebException, which
        ' includes HTTP error statuses, yields "".
        Try
            request.GetResponse.Close()
            res = repo
        Catch ex As WebException
            'Do Nothing
        End Try

        Return res
    End Function

    ''' <summary>
    ''' Reads the published versions from repository.txt and picks the highest four-part one. It
    ''' compares that with the running assembly's version and, with the user's consent, starts
    ''' downloading the matching installer. True means a download was started.
    ''' </summary>
    Private Function VerifierVersionPrisalia() As Boolean

        Dim response As HttpWebResponse = Nothing
        Dim lstMaj As New List(Of String)

        If repository.Trim.Equals("") Then
            Return False
        End If

        ' An unreachable repository is logged to both logs and treated as "no update", so startup
        ' continues with LoadSuite.
        Try
            Dim request As WebRequest = WebRequest.Create(repository + "repository.txt")
            If (request.Proxy IsNot Nothing) Then
                Dim proxy As IWebProxy = WebRequest.GetSystemWebProxy()
                proxy.Credentials = CredentialCache.DefaultCredentials
                request.Proxy = proxy
            End If
            response = CType(request.GetResponse(), HttpWebResponse)

        Catch e As Exception
            Dim msg As String = repository + " est injoignable, impossible de vérifier les mises à jour de Prisalia."
            logger.AppendLog(msg)
            My.Application.Log.WriteEntry(e.ToString, TraceEventType.Error)
            Return False
        End Try

        ' Le fichier contenant la liste des maj est trouvé
        If Not response.StatusCode = HttpStatusCode.NotFound And Not response.StatusCode = HttpStatusCode.Forbidden Then

            ' The whole file is read as UTF-8 in chunks of up to 256 characters and joined
            ' together.
            Dim sDocument As String = ""
            Dim Receive As Stream = response.GetResponseStream
            Dim encode As Text.Encoding = System.Text.Encoding.GetEncoding("utf-8")
            Dim readStream As New StreamReader(Receive, encode)
            ' VB array bounds are inclusive, so read(256) has 257 slots, of which each read uses
            ' the first 256.
            Dim read(256) As [Char]
            Dim count As Integer = readStream.Read(read, 0, 256)
            While count > 0
                sDocument += New [String](read, 0, count)
                count = readStream.Read(read, 0, 256)
            End While
            ' Releases the resources of the Stream
            readStream.Close()
            Receive.Close()
            response.Close()

            ' Lower-casing does not affect the version numbers, which are made of digits and dots.
            sDocument = sDocument.ToLower
            Dim pos1 As Integer = sDocument.IndexOf("""")
            While (pos1 <> -1)
                sDocument = sDocument.Substring(pos1 + 1)
                pos1 = sDocument.IndexOf("""")
                If pos1 <> -1 Then
                    lstMaj.Add(sDocument.Substring(0, pos1))
                    sDocument = sDocument.Substring(pos1 + 1)
                End If
                pos1 = sDocument.IndexOf("""")
            End While

            ' On récupère le numéro de version le plus récent
            Dim recentVersion As String = ""
            For Each maj As String In lstMaj

                Dim arrayMaj As String() = maj.Split(".")

                ' Entries without exactly four dot-separated parts are skipped. A part that is not
                ' an integer makes CInt throw.
                If arrayMaj.Length = 4 Then

                    If (recentVersion.Equals("")) Then
                        recentVersion = maj
                    Else
                        Dim arrayVersion As String() = recentVersion.Split(".")
                        If CInt(arrayMaj(0)) > CInt(arrayVersion(0)) Then
                            recentVersion = maj
                        ElseIf (CInt(arrayMaj(0)) = CInt(arrayVersion(0))) Then
                            If CInt(arrayMaj(1)) > CInt(arrayVersion(1)) Then
                                recentVersion = maj
                            ElseIf (CInt(arrayMaj(1)) = CInt(arrayVersion(1))) Then
                                If CInt(arrayMaj(2)) > CInt(arrayVersion(2)) Then
                                    recentVersion = maj
                                ElseIf (CInt(arrayMaj(2)) = CInt(arrayVersion(2))) Then
                                    If CInt(arrayMaj(3)) > CInt(arrayVersion(3)) Then
                                        recentVersion = maj
                                    End If
                                End If
                            End If
                        End If
                    End If

                End If
            Next

            ' Without any valid four-part entry there is nothing to compare, so there is no
            ' update.
            If recentVersion.Equals("") Then
                Return False
            End If

            Dim arrayRecentVersion As String() = recentVersion.Split(".")
            Dim majMajeur As Integer = CInt(arrayRecentVersion(0))
            Dim majMineur As Integer = CInt(arrayRecentVersion(1))
            Dim majBuild As Integer = CInt(arrayRecentVersion(2))
            Dim majRevision As Integer = CInt(arrayRecentVersion(3))
            Dim doUpdate = False

            If majMajeur > My.Application.Info.Version.Major Then
                doUpdate = MessageBox.Show("Une mise à jour majeure est disponible. Souhaitez-vous l'installer dès maintenant ?" + vbCrLf +
                             "Nous vous recommandons fortement de mettre Prisalia à jour." + vbCrLf +
                             "Si vous acceptez, Prisalia sera fermé et la mise à jour téléchargée puis exécutée. " +
                             "A la fin de la mise à jour, Prisalia sera relancé et vous pourrez reprendre votre travail.", "Prisalia", MessageBoxButtons.YesNo, MessageBoxIcon.Information) = DialogResult.Yes
            ElseIf majMajeur = My.Application.Info.Version.Major Then
                If majMineur > My.Application.Info.Version.Minor Then
                    doUpdate = True
                ElseIf majMineur = My.Application.Info.Version.Minor Then
                    If majBuild > My.Application.Info.Version.Build Then
                        doUpdate = True
                    ElseIf majBuild = My.Application.Info.Version.Build Then
                        If majRevision > My.Application.Info.Version.Revision Then
                            doUpdate = True
                        End If
                    End If
                End If

                ' So far doUpdate only means "newer"; the user's answer now decides.
                If doUpdate Then
                    doUpdate = MessageBox.Show("Une mise à jour est disponible. Souhaitez-vous l'installer dès maintenant ?" + vbCrLf + vbCrLf +
                                               "Si vous répondez Oui, Prisalia sera fermé et la mise à jour téléchargée puis exécutée. " +
                                               "A la fin de la mise à jour, Prisalia sera relancé et vous pourrez reprendre votre travail.", "Prisalia", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes
                End If
            End If

            If (doUpdate) Then
                Me.UseWaitCursor = True

                ' The download runs asynchronously. The method returns True right away, so Load
                ' skips LoadSuite until FinTelechargementPrisalia runs.
                Dim client As New WebClient()
                AddHandler client.DownloadFileCompleted, AddressOf FinTelechargementPrisalia

                ' Converting Now to String uses the current culture's format. Removing "/", ":"
                ' and spaces gives a stamp usable in a file name, so successive downloads get
                ' distinct names.
                Dim temp As String = Now
                temp = temp.Replace("/", "")
                temp = temp.Replace(":", "")
                temp = temp.Replace(" ", "")
                ' The local file is "InstallPrisalia[Beta]-V<version>_<stamp>.exe" in the temp
                ' folder, kept in majPath for the completion handler.
                majPath = tempPath + "InstallPrisalia" & IIf(isVersionBeta, "Beta", "") & "-V" + recentVersion + "_" + temp + ".exe"
                ' The remote name is the same without the stamp, directly under the repository.
                client.DownloadFileAsync(New Uri(repository + "InstallPrisalia" & IIf(isVersionBeta, "Beta", "") & "-V" + recentVersion + ".exe"), majPath)

                Return True
            End If

        End If

        Return False
    End Function

    ''' <summary>
    ''' Completion of the installer download. On success it starts the installer and closes the
    ''' form; on failure it reports the problem and falls back to loading the suite.
    ''' </summary>
    Private Sub FinTelechargementPrisalia(sender As Object, e As System.ComponentModel.AsyncCompletedEventArgs)
        If Not e.Cancelled And e.Error Is Nothing Then
            Try
                ' The installer gets the arguments /update /start /S, and the form closes right
                ' after starting it without waiting.
                Process.Start(majPath, " /update /start /S")
                Me.Close()
            Catch ex As Exception
                MessageBox.Show("Impossible de lancer " + majPath + " /update /start", "Prisalia", MessageBoxButtons.OK, MessageBoxIcon.Error)
                ' The registry flag is read again, because the permission value used in Load was
                ' local to that method.
                LoadSuite(CBool(isMajAuthorised()))
            End Try
        Else
            MessageBox.Show("Impossible de télécharger la mise à jour : " + e.Error.Message, "Prisalia", MessageBoxButtons.OK, MessageBoxIcon.Error)
            LoadSuite(CBool(isMajAuthorised()))
        End If

        ' Restores the cursor set before the download started.
        Me.UseWaitCursor = False
    End Sub

    ''' <summary>
    ''' Parses a repository.txt in the flash player folder the same way as VerifierVersionPrisalia,
    ''' but with two-part "A.B" entries. Only entries whose A equals the running application's minor
    ''' version count, and the highest B wins. True means a player download started.
    ''' </summary>
    Private Function VerifierVersionHarman() As Boolean

        Dim response As HttpWebResponse = Nothing
        Dim lstMaj As New List(Of String)

        If repository.Trim.Equals("") Then
            Return False
        End If

        Try
            Dim request As WebRequest = WebRequest.Create(repository + "Harman/repository.txt")
            If (request.Proxy IsNot Nothing) Then
                Dim proxy As IWebProxy = WebRequest.GetSystemWebProxy()
                proxy.Credentials = CredentialCache.DefaultCredentials
                request.Proxy = proxy
            End If
            response = CType(request.GetResponse(), HttpWebResponse)

        Catch e As Exception
            Dim msg As String = repository + "est injoignable, impossible de vérifier les mises à jour du flash player."
            logger.AppendLog(msg)
            My.Application.Log.WriteEntry(e.ToString, TraceEventType.Error)
            Return False
        End Try

        ' Le fichier contenant la liste des maj est trouvé
        If Not response.StatusCode = HttpStatusCode.NotFound And Not response.StatusCode = HttpStatusCode.Forbidden Then

            Dim sDocument As String = ""
            Dim Receive As Stream = response.GetResponseStream
            Dim encode As Text.Encoding = System.Text.Encoding.GetEncoding("utf-8")
            Dim readStream As New StreamReader(Receive, encode)
            Dim read(256) As [Char]
            Dim count As Integer = readStream.Read(read, 0, 256)
            While count > 0
                sDocument += New [String](read, 0, count)
                count = readStream.Read(read, 0, 256)
            End While
            ' Releases the resources of the Stream
            readStream.Close()
            Receive.Close()
            response.Close()

            sDocument = sDocument.ToLower
            Dim pos1 As Integer = sDocument.IndexOf("""")
            While (pos1 <> -1)
                sDocument = sDocument.Substring(pos1 + 1)
                pos1 = sDocument.IndexOf("""")
                If pos1 <> -1 Then
                    lstMaj.Add(sDocument.Substring(0, pos1))
                    sDocument = sDocument.Substring(pos1 + 1)
                End If
                pos1 = sDocument.IndexOf("""")
            End While

            ' On récupère le numéro de version le plus récent
            Dim recentVersion As String = ""
            For Each maj As String In lstMaj

                Dim arrayMaj As String() = maj.Split(".")

                ' Example: with application minor version 3, the entries "3.9", "3.10" and "4.1"
                ' give "3.10"; "4.1" is ignored because its first part differs.
                If arrayMaj.Length = 2 Then

                    If (CInt(arrayMaj(0)) = My.Application.Info.Version.Minor) Then

                        If (recentVersion.Equals("")) Then
                            recentVersion = maj
                        Else
                            Dim arrayVersion As String() = recentVersion.Split(".")
                            If (CInt(arrayMaj(0)) = CInt(arrayVersion(0))) Then
                                If CInt(arrayMaj(1)) > CInt(arrayVersion(1)) Then
                                    recentVersion = maj
                                End If
                            End If
                        End If
                    End If

                End If
            Next

            If recentVersion.Equals("") Then
                Return False
            End If

            ' The installed version is read as a two-element array. Index 0 is compared with the
            ' published first part and index 1 with the second.
            Dim hcsfpVersionInstalle = HarmanUtil.GetVersionHarman(HarmanUtil.GetOcxHarman)
            Dim hcsfpMineurVersionInstalle As Integer = hcsfpVersionInstalle(0)
            Dim hcsfpMajeurVersionInstalle As Integer = hcsfpVersionInstalle(1)

            Dim arrayRecentVersion As String() = recentVersion.Split(".")
            Dim hcsfpMineurVersionRecente As Integer = CInt(arrayRecentVersion(0))
            Dim hcsfpMajeurVersionRecente As Integer = CInt(arrayRecentVersion(1))
            Dim doUpdate = False

            ' A higher first part forces the update after a notice. An equal first part with a
            ' higher second part asks the user. Anything else means no update.
            If hcsfpMineurVersionRecente > hcsfpMineurVersionInstalle Then
                doUpdate = True
                MessageBox.Show("Une mise à jour majeure du flash player est disponible. Elle va être téléchargée puis installée.", "Prisalia", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Else
                ' majMineur = versionMineureInstallée et majMajeur > versionMajeureInstallée
                If hcsfpMineurVersionRecente = hcsfpMineurVersionInstalle AndAlso hcsfpMajeurVersionRecente > hcsfpMajeurVersionInstalle Then
                    doUpdate = MessageBox.Show("Une mise à jour du flash player est disponible. Souhaitez-vous l'installer dès maintenant ?", "Prisalia", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes
                End If
            End If

            If (doUpdate) Then
                Me.UseWaitCursor = True

                Dim client As New WebClient()
                AddHandler client.DownloadFileCompleted, AddressOf FinTelechargementHarman

                Dim temp As String = Now
                temp = temp.Replace("/", "")
                temp = temp.Replace(":", "")
                temp = temp.Replace(" ", "")
                ' The local file is "HCSFP-V<version>_<stamp>.ocx" in the temp folder; the
                ' completion handler strips the stamp again.
                majPath = tempPath + "HCSFP-V" + recentVersion + "_" + temp + ".ocx"
                client.DownloadFileAsync(New Uri(repository + "Harman/HCSFP-V" + recentVersion + ".ocx"), majPath)

                Return True
            End If
        End If

        Return False
    End Function

    ''' <summary>
    ''' Completion of the player download. It empties the application's ocx folder and moves the new
    ''' file into it, then loads the player and the favourites in both the success and the failure
    ''' branch.
    ''' </summary>
    Private Sub FinTelechargementHarman(sender As Object, e As System.ComponentModel.AsyncCompletedEventArgs)
        If Not e.Cancelled And e.Error Is Nothing Then
            Try
                ' Every file in <startup path>\ocx is deleted first. Errors here, such as a
                ' missing folder or a locked file, are ignored, and the assignment in the Catch
                ' changes nothing.
                Dim ocxFiles = My.Computer.FileSystem.GetFiles(Application.StartupPath + "\ocx")
                For Each file As String In ocxFiles
                    My.Computer.FileSystem.DeleteFile(file)
                Next
            Catch ex As Exception
                majPath = majPath
            End Try

            Try
                ' The stamp is removed from the last path segment, so "HCSFP-V3.10_<stamp>.ocx"
                ' becomes "HCSFP-V3.10.ocx". The move overwrites an existing file of that name.
                Dim temp As String() = majPath.Split("\")
                My.Computer.FileSystem.MoveFile(majPath, Application.StartupPath + "\ocx\" + temp(temp.Length - 1).Split("_")(0) + ".ocx", True)
            Catch ex As Exception
                MessageBox.Show("Impossible de copier le fichier " + majPath + " dans le répertoire ocx de l'application.", "Prisalia", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        Else
            MessageBox.Show("Impossible de télécharger la mise à jour du flash player : " + e.Error.Message, "Prisalia", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End If

        Me.UseWaitCursor = False

        ' Reached after both the success and the failure branch, so startup continues either way.
        HarmanUtil.LoadFlashPlayer()
        VerifierFavoris()
    End Sub

    ''' <summary>
    ''' Opens the default favourite as a tab. If there are no favourites at all and FavoriUtil.HKLM
    ''' is False, it asks the user for one through SaisieFavoriForm. Then it calls AddFlexPlayerAuto
    ''' in every case.
    ''' </summary>
    Private Sub VerifierFavoris()
        Dim libelleFavoriParDefaut = FavoriUtil.lireFavoriParDefautRegistre()

        Dim adresseFavoriParDefaut = FavoriUtil.lireFavoriAdresseRegistre(libelleFavoriParDefaut)

        ' An empty address means there is no usable default favourite.
        If adresseFavoriParDefaut <> "" Then
            applicationManager.AddApplicationByNameUrl(libelleFavoriParDefaut, adresseFavoriParDefaut, Nothing, Nothing, False)
        ElseIf FavoriUtil.LireFavorisRegistre().Count = 0 And Not FavoriUtil.HKLM Then
            Dim favoriForm = New SaisieFavoriForm
            favoriForm.StartPosition = FormStartPosition.CenterParent
            favoriForm.ShowDialog(Me)
        End If

        applicationManager.AddFlexPlayerAuto()

    End Sub

    ''' <summary>
    ''' All layout goes through replacerComposants, triggered by resizing and by the manager's tab
    ''' events.
    ''' </summary>
    Private Sub PrisaliaMainForm_Resize(sender As Object, e As EventArgs) Handles MyBase.Resize
        replacerComposants()
    End Sub

    Private Sub applicationManager_ApplicationClosed(applicationName As String) Handles applicationManager.ApplicationClosed
        replacerComposants()
    End Sub

    Private Sub applicationManager_ApplicationAdded() Handles applicationManager.ApplicationAdded
        replacerComposants()
    End Sub

    Private Sub applicationManager_ApplicationChanged() Handles applicationManager.ApplicationChanged
        replacerComposants()

    End Sub

    Private Sub CloseButton_Click(sender As Object, e As EventArgs) Handles CloseButton.Click
        Me.Close()
    End Sub

    Private Sub MaximizeButton_Click(sender As Object, e As EventArgs) Handles MaximizeButton.Click
        If Not Me.WindowState = FormWindowState.Maximized Then
            ' The maximized rectangle reaches 6 pixels past both the left and the right edge of
            ' the primary screen's width. It is 6 pixels taller than the working area of the
            ' screen holding the form. MaximizedBounds is set before WindowState so that it
            ' applies.
            Me.MaximizedBounds = New Rectangle(-6, 0, Screen.PrimaryScreen.Bounds.Width + 12, System.Windows.Forms.Screen.FromHandle(Me.Handle).WorkingArea.Height + 6)
            Me.WindowState = FormWindowState.Maximized
        Else
            Me.WindowState = FormWindowState.Normal
        End If
    End Sub

    Private Sub MinimizeButton_Click(sender As Object, e As EventArgs) Handles MinimizeButton.Click
        Me.WindowState = FormWindowState.Minimized
    End Sub

    Private Sub ReloadButton_Click(sender As Object, e As EventArgs) Handles ReloadButton.Click
        applicationManager.reloadCurrent()
    End Sub

    Private Sub OptionsButton_Click(sender As Object, e As EventArgs) Handles OptionsButton.Click
        montrerMenuContextuel(ParametresMenuStrip1, OptionsButton)
    End Sub

    Private Sub FavoritesButton_Click(sender As Object, e As EventArgs) Handles FavoritesButton.Click
        ' Removes items from the last one down to index 2 and keeps the first two fixed items.
        ' With 5 items, indices 4, 3 and 2 go; with fewer than 3 items, nothing is removed.
        For iItem As Integer = FavoritesMenuStrip1.Items.Count To 3 Step -1
            FavoritesMenuStrip1.Items.RemoveAt(iItem - 1)
        Next

        ' The list is rebuilt each time the menu opens, so registry changes show up without a
        ' restart.
        Dim favoris = FavoriUtil.LireFavorisRegistre()

        For Each fav As FavoriUtil.Favori In favoris
            Dim fMenuItem As New ToolStripMenuItem
            fMenuItem.Text = fav.Nom
            fMenuItem.Name = fav.Nom
            ' Tag joins type, subtype and address with the FavoriUtil separators; favoris_Clicked
            ' passes it as-is to AddApplicationByNameUrl.
            fMenuItem.Tag = fav.TypeAppli + FavoriUtil.SEP_REGISTRY_TYPESOUSTYPE + fav.SousTypeAppli + FavoriUtil.SEP_REGISTRY + fav.Adresse
            With fMenuItem
                AddHandler .Click, AddressOf favoris_Clicked
            End With
            FavoritesMenuStrip1.Items.Add(fMenuItem)
        Next
        montrerMenuContextuel(FavoritesMenuStrip1, FavoritesButton)
    End Sub

    Private Sub favoris_Clicked(sender As Object, e As EventArgs)
        Dim itemSelected As ToolStripMenuItem = TryCast(sender, ToolStripMenuItem)
        If itemSelected IsNot Nothing Then
            ' The item's Name, which is the favourite's name, becomes the tab name.
            applicationManager.AddApplicationByNameUrl(itemSelected.Name, CStr(itemSelected.Tag), Nothing, Nothing, True)
        End If
    End Sub

    ''' <summary>
    ''' Places the title-bar buttons on the row given by the application manager and centres the
    ''' welcome panel. On Error Resume Next makes any failing step, e.g. when currentApplication is
    ''' Nothing, continue with the next one.
    ''' </summary>
    Protected Sub replacerComposants()
        On Error Resume Next
        Dim YApplicationName, hApplicationName As Long
        ' Before the manager exists, during construction, the buttons get height 0 and stay at
        ' their designer offset.
        If applicationManager Is Nothing Then
            YApplicationName = 0
            hApplicationName = 0

        Else
            YApplicationName = applicationManager.getYForResize()
            hApplicationName = applicationManager.getHForResize() + 2 'changer le 2 pour la bonne hauteur de la barre des évènements

            Dim WApplicationName As Long = applicationManager.getAllTabWidth()
            Dim XApplicationName As Long = applicationManager.getXForResize()
            applicationManager.currentApplication.InitialPaint()

        End If

        ' The new row is the manager's Y added to CloseButton's Top as it stands at this call;
        ' every button then takes that value.
        YApplicationName = YApplicationName + CloseButton.Top


        CloseButton.Height = hApplicationName
        MaximizeButton.Height = hApplicationName
        MinimizeButton.Height = hApplicationName
        ReloadButton.Height = hApplicationName
        OptionsButton.Height = hApplicationName
        FavoritesButton.Height = hApplicationName

        CloseButton.Top = YApplicationName
        MaximizeButton.Top = YApplicationName
        MinimizeButton.Top = YApplicationName
        OptionsButton.Top = YApplicationName
        FavoritesButton.Top = YApplicationName

        ' Buttons are chained leftwards from the right edge with a 2-pixel gap, each placed by the
        ' left side of its neighbour: Close, Maximize, Minimize, Options, then Favorites.
        CloseButton.Left = ClientRectangle.Width - CloseButton.Width - Me.ClientRectangle.Left - 2
        MaximizeButton.Left = CloseButton.Left - MaximizeButton.Width - Me.ClientRectangle.Left - 2
        MinimizeButton.Left = MaximizeButton.Left - MinimizeButton.Width - Me.ClientRectangle.Left - 2
        OptionsButton.Left = MinimizeButton.Left - OptionsButton.Width - Me.ClientRectangle.Left - 2
        FavoritesButton.Left = OptionsButton.Left - FavoritesButton.Width - Me.ClientRectangle.Left - 2

        ' Centres the welcome panel in the whole form using its outer size. "/" gives a Double,
        ' which is converted on assignment to Top and Left.
        PanelBienvenue.Top = Me.Height / 2 - PanelBienvenue.Height / 2
        PanelBienvenue.Left = Me.Width / 2 - PanelBienvenue.Width / 2

    End Sub


    ''' <summary>
    ''' Full-screen toggle, also bound to F11. It sets MaximizedBounds to the current screen's
    ''' working area minus one pixel in height, and passes the bottom panel and the title-bar
    ''' buttons to the manager.
    ''' </summary>
    Public Sub SwitchPleinEcran()
        Dim workingRectangle = System.Windows.Forms.Screen.FromHandle(Me.Handle).WorkingArea
        Me.MaximizedBounds = New Rectangle(0, 0, workingRectangle.Width, workingRectangle.Height - 1)
        applicationManager.SwitchPleinEcran(Me, New Control() {PanelBas, FavoritesButton, OptionsButton, MinimizeButton, MaximizeButton, CloseButton})
        replacerComposants()
    End Sub

    Private Sub ParametresToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ParametresToolStripMenuItem.Click
        If applicationManager.currentApplication IsNot Nothing Then
            MessageBox.Show(applicationManager.currentApplication.ApplicationInformations, "Prisalia", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Else
            MessageBox.Show("Aucune application n'est sélectionnée.", "Prisalia", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If
    End Sub

    ''' <summary>
    ''' Shows company, product, assembly name, four-part version, the beta marker and the assembly
    ''' description labelled as the patch.
    ''' </summary>
    Private Sub AProposToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles AProposToolStripMenuItem.Click
        MsgBox(My.Application.Info.CompanyName + vbNewLine + My.Application.Info.ProductName + vbNewLine + My.Application.Info.AssemblyName + vbNewLine & My.Application.Info.Version.Major & "." & My.Application.Info.Version.Minor & "." & My.Application.Info.Version.Build & "." & My.Application.Info.Version.Revision & IIf(isVersionBeta, " - Version bêta", "") & vbNewLine & "Patch: " & My.Application.Info.Description, MsgBoxStyle.Information, "A propos")
    End Sub

    Private Sub AideToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles AideToolStripMenuItem.Click
        MessageBox.Show("TODO")
    End Sub

    Private Sub GererToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles GererToolStripMenuItem.Click
        Dim fForm = New FavoritesForm
        fForm.StartPosition = FormStartPosition.CenterParent
        fForm.ShowDialog(Me)
    End Sub

    ''' <summary>
    ''' Opens the menu just under the control with its right edge aligned to the control's right
    ''' edge: the X offset is the control's width minus the menu's width.
    ''' </summary>
    Private Sub montrerMenuContextuel(menuContextuel As ContextMenuStrip, controlReference As Control)
        menuContextuel.Show(controlReference, -menuContextuel.Width + controlReference.Width, controlReference.Height)
    End Sub

    Private Sub FavoritesButton_MouseEnter(sender As Object, e As EventArgs) Handles FavoritesButton.MouseEnter
        ' Each title-bar button swaps between its "_ON" and "_OFF" images from ImageList1 on mouse
        ' enter and leave.
        DirectCast(sender, Button).Image = ImageList1.Images("FAVORI_ON")
    End Sub

    Private Sub FavoritesButton_MouseLeave(sender As Object, e As EventArgs) Handles FavoritesButton.MouseLeave
        DirectCast(sender, Button).Image = ImageList1.Images("FAVORI_OFF")
    End Sub

    Private Sub OptionsButton_MouseEnter(sender As Object, e As EventArgs) Handles OptionsButton.MouseEnter
        DirectCast(sender, Button).Image = ImageList1.Images("PARAMETRE_ON")
    End Sub

    Private Sub OptionsButton_MouseLeave(sender As Object, e As EventArgs) Handles OptionsButton.MouseLeave
        DirectCast(sender, Button).Image = ImageList1.Images("PARAMETRE_OFF")
    End Sub

    Private Sub MaximizeButton_MouseEnter(sender As Object, e As EventArgs) Handles MaximizeButton.MouseEnter
        DirectCast(sender, Button).Image = ImageList1.Images("AGRANDIR_ON")
    End Sub

    Private Sub MaximizeButton_MouseLeave(sender As Object, e As EventArgs) Handles MaximizeButton.MouseLeave
        DirectCast(sender, Button).Image = ImageList1.Images("AGRANDIR_OFF")
    End Sub

    Private Sub MinimizeButton_MouseEnter(sender As Object, e As EventArgs) Handles MinimizeButton.MouseEnter
        DirectCast(sender, Button).Image = ImageList1.Images("MINIMISER_ON")
    End Sub

    Private Sub MinimizeButton_MouseLeave(sender As Object, e As EventArgs) Handles MinimizeButton.MouseLeave
        DirectCast(sender, Button).Image = ImageList1.Images("MINIMISER_OFF")
    End Sub

    Private Sub ReloadButton_MouseEnter(sender As Object, e As EventArgs) Handles ReloadButton.MouseEnter
        DirectCast(sender, Button).Image = ImageList1.Images("RAFRAICHIR_ON")
    End Sub
    Private Sub ReloadButton_MouseLeave(sender As Object, e As EventArgs) Handles ReloadButton.MouseLeave
        DirectCast(sender, Button).Image = ImageList1.Images("RAFRAICHIR_OFF")
    End Sub

    Private Sub CloseButton_MouseEnter(sender As Object, e As EventArgs) Handles CloseButton.MouseEnter
        DirectCast(sender, Button).Image = ImageList1.Images("QUITTER_ON")
    End Sub

    Private Sub CloseButton_MouseLeave(sender As Object, e As EventArgs) Handles CloseButton.MouseLeave
        DirectCast(sender, Button).Image = ImageList1.Images("QUITTER_OFF")
    End Sub

    ''' <summary>
    ''' Dragging works from both PanelSurface and PanelBienvenue. The offset between cursor and form
    ''' corner is kept so the window does not jump.
    ''' </summary>
    Private Sub PanelSurface_MouseDown(sender As System.Object, e As System.Windows.Forms.MouseEventArgs) Handles PanelSurface.MouseDown, PanelBienvenue.MouseDown
        drag = True
        ' Screen coordinates are used instead of e.X/e.Y so the offset stays valid once the form
        ' starts moving.
        mousex = Windows.Forms.Cursor.Position.X - Me.Left
        mousey = Windows.Forms.Cursor.Position.Y - Me.Top
    End Sub

    Private Sub PanelSurface_MouseMove(sender As System.Object, e As System.Windows.Forms.MouseEventArgs) Handles PanelSurface.MouseMove, PanelBienvenue.MouseMove
        If drag Then
            Me.Top = Windows.Forms.Cursor.Position.Y - mousey
            Me.Left = Windows.Forms.Cursor.Position.X - mousex
        End If
    End Sub

    Private Sub PanelSurface_MouseUp(sender As System.Object, e As System.Windows.Forms.MouseEventArgs) Handles PanelSurface.MouseUp, PanelBienvenue.MouseUp, PanelBienvenue.MouseUp
        drag = False
    End Sub


    ''' <summary>
    ''' The order of the Add calls sets the order of the list and of anything bound to it.
    ''' </summary>
    Private Sub setTypesApplication()
        typesApplication.Add(New TypeApplication With {.Nom = FavoriUtil.TYPE_OXALIS, .Complement = "TorririaDesktop.swf"})
        typesApplication.Add(New TypeApplication With {.Nom = FavoriUtil.TYPE_TULIPE, .Complement = "TorririaDesktop.swf"})
        typesApplication.Add(New TypeApplication With {.Nom = FavoriUtil.TYPE_DDC, .Complement = "DDCINSTR.swf"})
        typesApplication.Add(New TypeApplication With {.Nom = FavoriUtil.TYPE_OPERISADMIN, .Complement = "TorririaAdmin.swf"})
        typesApplication.Add(New TypeApplication With {.Nom = FavoriUtil.TYPE_OPERISOFFICE, .Complement = "TorririaOffice.swf"})
        typesApplication.Add(New TypeApplication With {.Nom = FavoriUtil.TYPE_OPERISREQUEST, .Complement = "TorririaRequest.swf"})
        typesApplication.Add(New TypeApplication With {.Nom = FavoriUtil.TYPE_FLEXCONNECT, .Complement = ""})
        typesApplication.Add(New TypeApplication With {.Nom = FavoriUtil.TYPE_AUTRE, .Complement = ""})
    End Sub


    Private Sub setSousTypesApplication()
        sousTypesApplication.Add(New SousTypeApplication With {.Nom = FavoriUtil.SOUSTYPE_AUCUN})
        sousTypesApplication.Add(New SousTypeApplication With {.Nom = FavoriUtil.SOUSTYPE_PORTAIL})
    End Sub

    ''' <summary>
    ''' Traitement des touches pour Prisalia, aucune touche n'est activable lors d'un changement de mode restreint/complet
    ''' </summary>
    Private Sub PrisaliaMainForm_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        ' F5 reloads the current application and F11 toggles full screen; other keys are not
        ' handled here.
        If (e.KeyCode = Keys.F5) Then
            applicationManager.reloadCurrent()
        ElseIf (e.KeyCode = Keys.F11) Then
            SwitchPleinEcran()
        End If
    End Sub

    ''' <summary>
    ''' Opens a path as a tab of the "other" type. The name is the path itself, and the string
    ''' passed is type, separator and path, without the subtype part that a favourite's Tag has.
    ''' </summary>
    Public Sub NaviguerVers(chemin As String)
        applicationManager.AddApplicationByNameUrl(chemin, FavoriUtil.TYPE_AUTRE + FavoriUtil.SEP_REGISTRY + chemin, Nothing, Nothing, True)
    End Sub

    Private Sub PrisaliaMainForm_HandleCreated(sender As Object, e As EventArgs) Handles MyBase.HandleCreated

    End Sub

    ''' <summary>
    ''' Creates the preference and SIG registry entries if needed and shows the browser preference
    ''' as a check mark. It locks the two SIG menu items when a machine-wide preferences key exists.
    ''' </summary>
    Private Sub LoadPreferences()
        PreferenceUtil.CreatePreferences()
        PreferenceUtil.CreateSIGKey()
        OuvrirDansUnNavigateurToolStripMenuItem.Checked = PreferenceUtil.SIG_BROWSER
        ' IIf returns the CheckState as an Object; assigned to the Boolean Checked, Checked (1)
        ' becomes True and Unchecked (0) becomes False.
        OuvrirDansUnNavigateurToolStripMenuItem.Checked = IIf(PreferenceUtil.SIG_BROWSER, CheckState.Checked, CheckState.Unchecked)

        Dim reg64 As RegistryKey = RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, RegistryView.Registry64)
        Dim preferenceMachineKey As RegistryKey = reg64.OpenSubKey(String.Format("Software\TORRIRIA\Prisalia\Preferences"), False)
        ' A Preferences key under HKLM (64-bit view) disables both menu items; without it they are
        ' enabled.
        If preferenceMachineKey IsNot Nothing Then
            OuvrirDansUnNavigateurToolStripMenuItem.Enabled = False
            ParametresSIGToolStripMenuItem.Enabled = False
            preferenceMachineKey.Close()
        Else
            OuvrirDansUnNavigateurToolStripMenuItem.Enabled = True
            ParametresSIGToolStripMenuItem.Enabled = True
        End If
        reg64.Close()
    End Sub

    Private Sub OuvrirDansUnNavigateurToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles OuvrirDansUnNavigateurToolStripMenuItem.Click
        ' Writes the inverted value, then reads SIG_BROWSER back to refresh the check mark.
        PreferenceUtil.SetSigBrowserRegistryValue(Not PreferenceUtil.SIG_BROWSER)
        OuvrirDansUnNavigateurToolStripMenuItem.Checked = PreferenceUtil.SIG_BROWSER
        OuvrirDansUnNavigateurToolStripMenuItem.Checked = IIf(PreferenceUtil.SIG_BROWSER, CheckState.Checked, CheckState.Unchecked)
    End Sub

    ''' <summary>
    ''' Flips the small-resolution preference and pushes the new value to the parent of every open
    ''' application, so they all switch together.
    ''' </summary>
    Private Sub AffichagePourPetiteResolutionToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles AffichagePourPetiteResolutionToolStripMenuItem.Click
        Dim oldvalue = PreferenceUtil.AFFICHAGE_PETITERESOLUTION
        PreferenceUtil.AFFICHAGE_PETITERESOLUTION = Not oldvalue
        For Each key As KeyValuePair(Of String, IAbstractApplication) In applicationManager.applications
            applicationManager.GetApplicationByName(key.Key).ApplicationParent.setAffichagePetiteResolution(PreferenceUtil.AFFICHAGE_PETITERESOLUTION)
        Next
        AffichagePourPetiteResolutionToolStripMenuItem.Checked = IIf(PreferenceUtil.AFFICHAGE_PETITERESOLUTION, CheckState.Checked, CheckState.Unchecked)
    End Sub

    ''' <summary>
    ''' A double-click on the title panel toggles maximize through the same button handler.
    ''' </summary>
    Private Sub PanelSurface_MouseDoubleClick(sender As Object, e As MouseEventArgs) Handles PanelSurface.MouseDoubleClick
        MaximizeButton.PerformClick()
    End Sub


#Region "windowProc pour traiter les DDE (Favoris)"

    ''' <summary>
    ''' Layout of the data block sent with WM_COPYDATA. LPStr marshals lpData as a pointer to an
    ''' ANSI, null-terminated string.
    ''' </summary>
    Public Structure CopyDataStruct
        Public dwData As IntPtr
        Public cbData As Integer
        <MarshalAs(UnmanagedType.LPStr)> Public lpData As String
    End Structure

    ''' <summary>
    ''' Redéfinition de la fonction windowProc pour traiter les messages envoyés hors de l'application.
    ''' </summary>
    Protected Overrides Sub WndProc(ByRef e As Message)
        If e.Msg = WM_COPYDATA Then
            ' Copies the structure that LParam points to into a managed CopyDataStruct; lpData
            ' becomes the favourite name.
            Dim data = CType(e.GetLParam(GetType(CopyDataStruct)), CopyDataStruct)
            ' The message is still passed to the base class afterwards, by the Else branch below.
            openNewTab(data.lpData.ToString)
        End If
        ' For the &H84 message the base processing runs first. An HTCLIENT result is then reported
        ' as HTCAPTION, so Windows handles a press on the client area like one on the title bar.
        If e.Msg = WM_RESIZEWINDOW Then
            MyBase.WndProc(e)
            If e.Result = HTCLIENT Then
                e.Result = HTCAPTION
            End If
        Else
            MyBase.WndProc(e)
        End If
    End Sub

    ''' <summary>
    ''' Fonction permettant l'ouverture d'un nouveau favoris ('LOAD' en DDE)
    ''' </summary>
    ''' <param name="applicationName">Le nom du favoris</param>
    Protected Sub openNewTab(applicationName As String)
        ' Looks the name up in the favoris key, in the HKLM 64-bit view first and otherwise in
        ' HKCU. An unknown name or an empty value opens nothing.
        Dim reg64 As RegistryKey = RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, RegistryView.Registry64)
        Dim key As RegistryKey = reg64.OpenSubKey("Software\TORRIRIA\Prisalia\favoris")
        If key Is Nothing Then
            key = Registry.CurrentUser.OpenSubKey("Software\TORRIRIA\Prisalia\favoris")
        End If
        If Not key Is Nothing Then
            ' The stored value goes to the manager unchanged, and the name is passed both as the
            ' tab name and as the fourth argument.
            Dim valeur As String = CStr(key.GetValue(applicationName))
            key.Close()
            If Not String.IsNullOrEmpty(valeur) Then
                ' The stored value keeps its type, which chooses the application's class.
                applicationManager.AddApplicationByNameUrl(applicationName, valeur, Nothing, applicationName, True)
            End If
        End If
        reg64.Close()
    End Sub

#End Region

#Region "Empêcher le bouclage de la barre des tâches"

    ''' <summary>
    ''' Empêcher le bouclage de la barre des tâches
    ''' </summary>
    Protected Overrides ReadOnly Property CreateParams() As System.Windows.Forms.CreateParams
        Get
            ' Runs each time the window handle is created. The bit &H40000 is ORed into the base
            ' style, and every other parameter is kept.
            Dim cp = MyBase.CreateParams
            cp.Style = cp.Style Or &H40000
            Return cp
        End Get
    End Property

#End Region


End Class
