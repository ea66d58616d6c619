' Stand-in for the Flash Player ActiveX control (AxInterop.ShockwaveFlashObjects), a host program
' that can't be had here. It plays no movie: its Movie (a path, a file: or an http(s) address) is
' read as a text file of ExternalInterface requests, one
'   <invoke name="…" returntype="xml"><arguments>…</arguments></invoke>
' a line (a request ends at its </invoke>, so a string in it may hold line breaks). Once the
' control is shown it raises FlashCall for each request in order, on the UI
' thread. Every request given to CallFunction and every value given to SetReturnValue is written
' as one line on standard output, prefixed "CallFunction: " and "SetReturnValue: ".
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

Namespace AxShockwaveFlashObjects

    Public Class _IShockwaveFlashEvents_FlashCallEvent
        Public request As String

        Public Sub New(ByVal request As String)
            Me.request = request
        End Sub
    End Class

    Public Delegate Sub _IShockwaveFlashEvents_FlashCallEventHandler(ByVal sender As Object, ByVal e As _IShockwaveFlashEvents_FlashCallEvent)

    Public Class AxShockwaveFlash
        Inherits Control
        Implements ISupportInitialize

        Private movieAddress As String = ""
        Private played As Boolean

        Public Event FlashCall As _IShockwaveFlashEvents_FlashCallEventHandler

        Public Property FlashVars As String = ""

        Public Property OcxState As AxHost.State

        Public Property Movie As String
            Get
                Return movieAddress
            End Get
            Set(ByVal value As String)
                movieAddress = value
                played = False
                PlayWhenShown()
            End Set
        End Property

        Public Function CallFunction(ByVal request As String) As String
            Console.WriteLine("CallFunction: " & request)
            Return "<undefined/>"
        End Function

        Public Sub SetReturnValue(ByVal returnValue As String)
            Console.WriteLine("SetReturnValue: " & returnValue)
        End Sub

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub

        Protected Overrides Sub OnHandleCreated(ByVal e As EventArgs)
            MyBase.OnHandleCreated(e)
            PlayWhenShown()
        End Sub

        Protected Overrides Sub OnVisibleChanged(ByVal e As EventArgs)
            MyBase.OnVisibleChanged(e)
            PlayWhenShown()
        End Sub

        Private Sub PlayWhenShown()
            If played OrElse movieAddress = "" OrElse Not IsHandleCreated OrElse Not Visible Then Return
            played = True
            Dim address As String = movieAddress
            BeginInvoke(New Action(Sub() Play(address)))
        End Sub

        ' Raises FlashCall for each request line of the movie, in order.
        Private Sub Play(ByVal address As String)
            Dim content As String
            Try
                If address.StartsWith("http:", StringComparison.OrdinalIgnoreCase) OrElse address.StartsWith("https:", StringComparison.OrdinalIgnoreCase) Then
                    Using client As New Net.WebClient()
                        client.Encoding = System.Text.Encoding.UTF8
                        content = client.DownloadString(address)
                    End Using
                Else
                    If address.StartsWith("file:", StringComparison.OrdinalIgnoreCase) Then address = New Uri(address).LocalPath
                    content = IO.File.ReadAllText(address)
                End If
            Catch ex As Exception
                Console.Error.WriteLine("Flash stand-in: cannot read movie " & address & ": " & ex.Message)
                Return
            End Try
            For Each line As String In System.Text.RegularExpressions.Regex.Split(content, "(?<=</invoke>)\r?\n")
                If line.TrimStart().StartsWith("<invoke", StringComparison.Ordinal) Then
                    RaiseEvent FlashCall(Me, New _IShockwaveFlashEvents_FlashCallEvent(line.Trim()))
                End If
            Next
        End Sub
    End Class

End Namespace

Namespace ShockwaveFlashObjects
    ' The COM class that Global_Renamed.Main creates to learn whether Flash is installed.
    <ProgId("ShockwaveFlash.ShockwaveFlash")>
    Public Class ShockwaveFlash
    End Class
End Namespace
