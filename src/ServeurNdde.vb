''' <summary>
''' Acts as a DDE server that lets an external program exchange text with this application. Executes
''' are passed to APISig.APPIA_ReceptionDDE, pokes write into the DdeGet and DdeSend text boxes of
''' mainApp, and advises read those boxes back. Connection callbacks keep the shared flag
''' serclSigIsConnected in step with the conversation state. Register has to run before a client can
''' connect, and Unregister withdraws the service.
''' </summary>
Public Class ServeurNdde
    Inherits NDde.Server.DdeServer


    Public Sub New(ByVal service As String)
        MyBase.New(service)
    End Sub
    Public Overrides Sub Register()
        MyBase.Register()

    End Sub

    Public Overrides Sub Unregister()
        MyBase.Unregister()

    End Sub

    ''' <summary>
    ''' Every topic is accepted, so a client may connect under any topic name.
    ''' </summary>
    Protected Overrides Function OnBeforeConnect(ByVal topic As String) As Boolean
        Return True
    End Function

    Protected Overrides Sub OnAfterConnect(ByVal conversation As NDde.Server.DdeConversation)
        serclSigIsConnected = True
    End Sub

    Protected Overrides Sub OnDisconnect(ByVal conversation As NDde.Server.DdeConversation)
        serclSigIsConnected = False
        System.Console.WriteLine("OnDisconnect:".PadRight(16) + " Service='" + conversation.Service + "' Topic='" + conversation.Topic + "' Handle=" + conversation.Handle.ToString())

    End Sub

    ''' <summary>
    ''' Only format 1, the Windows plain text clipboard format, may start an advise link.
    ''' </summary>
    Protected Overrides Function OnStartAdvise(ByVal conversation As NDde.Server.DdeConversation, ByVal item As String, ByVal format As Integer) As Boolean
        Return format = 1
    End Function

    Protected Overrides Function OnAdvise(ByVal topic As String, ByVal item As String, ByVal format As Integer) As Byte()
        Dim data() As Byte = Nothing

        ' Text goes out as ASCII followed by a terminating zero byte. Items other than these two
        ' return Nothing.
        If item = "DDESEND" Then
            data = System.Text.Encoding.ASCII.GetBytes(mainApp.DdeSend.Text + System.Convert.ToChar(0))
        ElseIf item = "DDEGET" Then
            data = System.Text.Encoding.ASCII.GetBytes(mainApp.DdeGet.Text + System.Convert.ToChar(0))
        End If

        ' Any other item has no data.
        If data IsNot Nothing Then System.Console.WriteLine(System.Text.Encoding.ASCII.GetString(data))
        Return data
    End Function

    Protected Overrides Function OnExecute(ByVal conversation As NDde.Server.DdeConversation, ByVal command As String) As NDde.Server.DdeServer.ExecuteResult
        ' Les commandes recues du SIG vont a APPIA_ReceptionDDE, comme le faisait LinkExecute
        APISig.APPIA_ReceptionDDE(command)
        ' Processed is returned whatever the handler does with the command.
        Return NDde.Server.DdeServer.ExecuteResult.Processed
    End Function

    Protected Overrides Function OnPoke(ByVal conversation As NDde.Server.DdeConversation, _
    ByVal item As String, _
    ByVal data() As Byte, _
    ByVal format As Integer) As NDde.Server.DdeServer.PokeResult
        Dim strTexte As String
        ' Incoming bytes are decoded as UTF8, while advises send ASCII.
        strTexte = System.Text.Encoding.UTF8.GetString(data)
        'Enlève le zéro
        Dim strTexte2 As String
        ' Drops the last character, the terminating zero, so the bytes for ABC followed by a zero
        ' become ABC.
        strTexte2 = strTexte.Substring(0, strTexte.Length - 1)
        ' An empty value leaves both text boxes unchanged and an unknown item is ignored. In both
        ' cases the poke is still reported as Processed.
        If Not strTexte2.Equals("") Then
            If item = "DDEGET" Then
                mainApp.DdeGet.Text = strTexte2
            ElseIf item = "DDESEND" Then
                mainApp.DdeSend.Text = strTexte2
            End If

        End If
        Return NDde.Server.DdeServer.PokeResult.Processed
    End Function

    Protected Overrides Function OnRequest(ByVal conversation As NDde.Server.DdeConversation, _
    ByVal item As String, _
    ByVal format As Integer) As NDde.Server.DdeServer.RequestResult
        ' Whatever the item, a text request gets Time= followed by the current local date and time
        ' and a zero byte. Other formats are refused.
        If format = 1 Then
            Return New NDde.Server.DdeServer.RequestResult(System.Text.Encoding.ASCII.GetBytes("Time=" + System.DateTime.Now.ToString + System.Convert.ToChar(0)))
        End If
        Return NDde.Server.DdeServer.RequestResult.NotProcessed
    End Function
End Class
