' Stand-in for the Windows COM component WinHttp.WinHttpRequest.5.1, created by ProgId: only what
' Prisalia calls, a synchronous request through .NET's HttpWebRequest (file: addresses too).
Imports System.Runtime.InteropServices

Namespace WinHttp

    <ProgId("WinHttp.WinHttpRequest.5.1")>
    Public Class WinHttpRequest
        Private request As Net.WebRequest

        Public Property Status As Integer
        Public Property ResponseText As String

        Public Sub Open(ByVal method As String, ByVal url As String, Optional ByVal async As Boolean = False)
            request = Net.WebRequest.Create(url)
            request.Method = method
        End Sub

        ' Raises an error when the address can't be reached, as the component does.
        Public Sub Send(Optional ByVal body As Object = Nothing)
            Try
                Using response As Net.WebResponse = request.GetResponse()
                    Dim http As Net.HttpWebResponse = TryCast(response, Net.HttpWebResponse)
                    Status = If(http Is Nothing, 200, CInt(http.StatusCode))
                    Using reader As New IO.StreamReader(response.GetResponseStream())
                        ResponseText = reader.ReadToEnd()
                    End Using
                End Using
            Catch ex As Net.WebException When TypeOf ex.Response Is Net.HttpWebResponse
                Status = CInt(CType(ex.Response, Net.HttpWebResponse).StatusCode)
            End Try
        End Sub
    End Class

End Namespace
