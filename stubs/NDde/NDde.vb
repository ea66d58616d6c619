' Stand-in for the NDde library (DDE for .NET), which can't be had here: only the members that
' Prisalia calls, doing the real work between processes of this machine. A server registered under
' a service name listens on loopback and writes its port to "NDde-<service>.port" in TEMP, where
' its clients find it. Each message is one line of Base64 fields separated by tabs. Text goes as
' NDde sends it, ASCII with a trailing NUL. Server callbacks and client events are raised on the
' thread that registered the server or created the client (through its SynchronizationContext,
' the UI thread in a Windows Forms program).
Imports System.Collections.Concurrent
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Namespace NDde

    Friend Module Link
        Public Function PortFile(ByVal service As String) As String
            Return Path.Combine(Path.GetTempPath(), "NDde-" & service.ToLowerInvariant() & ".port")
        End Function

        Public Sub Send(ByVal writer As StreamWriter, ByVal ParamArray fields As Byte()())
            SyncLock writer
                writer.WriteLine(String.Join(vbTab, fields.Select(Function(f) Convert.ToBase64String(If(f, New Byte() {})))))
            End SyncLock
        End Sub

        Public Function Receive(ByVal reader As StreamReader) As Byte()()
            Dim line As String = reader.ReadLine()
            If line Is Nothing Then Return Nothing
            Return line.Split(ControlChars.Tab).Select(Function(f) Convert.FromBase64String(f)).ToArray()
        End Function

        Public Function Bytes(ByVal text As String) As Byte()
            Return Encoding.ASCII.GetBytes(text)
        End Function

        Public Function Text(ByVal data As Byte()) As String
            Return Encoding.ASCII.GetString(data)
        End Function

        ' Runs the call on the thread of the context, or here when there is none.
        Public Function OnThread(Of T)(ByVal context As SynchronizationContext, ByVal callback As Func(Of T)) As T
            If context Is Nothing Then Return callback()
            Dim result As T = Nothing
            Dim failure As Exception = Nothing
            context.Send(Sub()
                             Try
                                 result = callback()
                             Catch ex As Exception
                                 failure = ex
                             End Try
                         End Sub, Nothing)
            If failure IsNot Nothing Then Throw failure
            Return result
        End Function
    End Module

End Namespace

Namespace NDde.Server

    Public Class DdeConversation
        Private Shared lastHandle As Integer

        Friend ReadOnly writer As StreamWriter
        Friend ReadOnly advised As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        Public ReadOnly Property Service As String
        Public ReadOnly Property Topic As String
        Public ReadOnly Property Handle As IntPtr

        Friend Sub New(ByVal service As String, ByVal topic As String, ByVal writer As StreamWriter)
            Me.Service = service
            Me.Topic = topic
            Me.writer = writer
            ' The handle is a counter that starts at 1 and is shared by all servers of the
            ' process. In NDde, the handle is the operating system's DDE conversation handle.
            Handle = New IntPtr(Interlocked.Increment(lastHandle))
        End Sub
    End Class

    Public MustInherit Class DdeServer
        Private ReadOnly serviceName As String
        Private listener As TcpListener
        Private context As SynchronizationContext
        Private ReadOnly conversations As New List(Of DdeConversation)

        Public Structure ExecuteResult
            Friend done As Boolean
            Public Shared ReadOnly Processed As New ExecuteResult With {.done = True}
            Public Shared ReadOnly NotProcessed As New ExecuteResult With {.done = False}
        End Structure

        Public Structure PokeResult
            Friend done As Boolean
            Public Shared ReadOnly Processed As New PokeResult With {.done = True}
            Public Shared ReadOnly NotProcessed As New PokeResult With {.done = False}
        End Structure

        Public Structure RequestResult
            Friend data As Byte()
            Public Sub New(ByVal data As Byte())
                Me.data = data
            End Sub
            Public Shared ReadOnly NotProcessed As New RequestResult(Nothing)
        End Structure

        Protected Sub New(ByVal service As String)
            serviceName = service
        End Sub

        ' Listens on loopback and publishes the port under the service name.
        Public Overridable Sub Register()
            context = SynchronizationContext.Current
            listener = New TcpListener(IPAddress.Loopback, 0)
            listener.Start()
            File.WriteAllText(PortFile(serviceName), CType(listener.LocalEndpoint, IPEndPoint).Port.ToString())
            Dim accepting As New Thread(AddressOf Accept) With {.IsBackground = True}
            accepting.Start()
        End Sub

        Public Overridable Sub Unregister()
            File.Delete(PortFile(serviceName))
            listener.Stop()
        End Sub

        ' Sends the item's new value to every conversation on that topic that advises it.
        Public Sub Advise(ByVal topic As String, ByVal item As String)
            ' OnAdvise is called once, always with format 1, and its bytes go to every advising
            ' conversation. NDde calls OnAdvise for the format each client asked for in
            ' StartAdvise.
            Dim data As Byte() = OnAdvise(topic, item, 1)
            SyncLock conversations
                For Each conversation In conversations.Where(Function(c) String.Equals(c.Topic, topic, StringComparison.OrdinalIgnoreCase) AndAlso c.advised.Contains(item))
                    Send(conversation.writer, Bytes("ADVISE"), Bytes(item), data)
                Next
            End SyncLock
        End Sub

        Protected Overridable Function OnBeforeConnect(ByVal topic As String) As Boolean
            Return True
        End Function

        Protected Overridable Sub OnAfterConnect(ByVal conversation As DdeConversation)
        End Sub

        Protected Overridable Sub OnDisconnect(ByVal conversation As DdeConversation)
        End Sub

        Protected Overridable Function OnStartAdvise(ByVal conversation As DdeConversation, ByVal item As String, ByVal format As Integer) As Boolean
            Return False
        End Function

        Protected Overridable Function OnAdvise(ByVal topic As String, ByVal item As String, ByVal format As Integer) As Byte()
            Return Nothing
        End Function

        Protected Overridable Function OnExecute(ByVal conversation As DdeConversation, ByVal command As String) As ExecuteResult
            Return ExecuteResult.NotProcessed
        End Function

        Protected Overridable Function OnPoke(ByVal conversation As DdeConversation, ByVal item As String, ByVal data As Byte(), ByVal format As Integer) As PokeResult
            Return PokeResult.NotProcessed
        End Function

        Protected Overridable Function OnRequest(ByVal conversation As DdeConversation, ByVal item As String, ByVal format As Integer) As RequestResult
            Return RequestResult.NotProcessed
        End Function

        Private Sub Accept()
            Try
                Do
                    Dim client As TcpClient = listener.AcceptTcpClient()
                    Dim serving As New Thread(Sub() Serve(client)) With {.IsBackground = True}
                    serving.Start()
                Loop
            Catch ex As SocketException
                ' The listener was stopped.
            End Try
        End Sub

        ' One client's conversation: a connect on a topic, then its requests, each answered.
        Private Sub Serve(ByVal client As TcpClient)
            Dim conversation As DdeConversation = Nothing
            Using client
                Dim stream As NetworkStream = client.GetStream()
                Dim reader As New StreamReader(stream, Encoding.ASCII)
                Dim writer As New StreamWriter(stream, Encoding.ASCII) With {.AutoFlush = True}
                Try
                    Do
                        Dim message As Byte()() = Receive(reader)
                        If message Is Nothing Then Exit Do
                        Dim kind As String = Text(message(0))
                        Dim answer As Byte() = Nothing
                        Dim ok As Boolean
                        If kind = "CONNECT" Then
                            Dim topic As String = Text(message(1))
                            ok = OnThread(context, Function() OnBeforeConnect(topic))
                            If ok Then
                                conversation = New DdeConversation(serviceName, topic, writer)
                                SyncLock conversations
                                    conversations.Add(conversation)
                                End SyncLock
                                OnThread(context, Function()
                                                      OnAfterConnect(conversation)
                                                      Return True
                                                  End Function)
                            End If
                        Else
                            Dim item As String = Text(message(1))
                            Select Case kind
                                Case "EXECUTE"
                                    ok = OnThread(context, Function() OnExecute(conversation, item)).done
                                Case "POKE"
                                    ok = OnThread(context, Function() OnPoke(conversation, item, message(2), 1)).done
                                Case "REQUEST"
                                    answer = OnThread(context, Function() OnRequest(conversation, item, 1)).data
                                    ok = answer IsNot Nothing
                                Case "STARTADVISE"
                                    ok = OnThread(context, Function() OnStartAdvise(conversation, item, 1))
                                    If ok Then conversation.advised.Add(item)
                            End Select
                        End If
                        Send(writer, Bytes(If(ok, "OK", "FAIL")), answer)
                    Loop
                Catch ex As IOException
                    ' The client went away.
                End Try
            End Using
            If conversation IsNot Nothing Then
                SyncLock conversations
                    conversations.Remove(conversation)
                End SyncLock
                OnThread(context, Function()
                                      OnDisconnect(conversation)
                                      Return True
                                  End Function)
            End If
        End Sub
    End Class

End Namespace

Namespace NDde.Client

    Public Class DdeAdviseEventArgs
        Inherits EventArgs

        Public ReadOnly Property Item As String
        Public ReadOnly Property Data As Byte()

        Public Sub New(ByVal item As String, ByVal data As Byte())
            Me.Item = item
            Me.Data = data
        End Sub

        ' All the bytes as text, the trailing NUL included.
        Public ReadOnly Property Text As String
            Get
                Return NDde.Link.Text(Data)
            End Get
        End Property
    End Class

    Public Class DdeClient
        Private ReadOnly serviceName As String
        Private ReadOnly topicName As String
        Private ReadOnly context As SynchronizationContext = SynchronizationContext.Current
        Private connection As TcpClient
        Private writer As StreamWriter
        Private ReadOnly answers As New BlockingCollection(Of Byte()())

        Public Event Advise As EventHandler(Of DdeAdviseEventArgs)

        Public Sub New(ByVal service As String, ByVal topic As String)
            serviceName = service
            topicName = topic
        End Sub

        Public ReadOnly Property IsConnected As Boolean
            Get
                Return connection IsNot Nothing AndAlso connection.Connected
            End Get
        End Property

        ' Throws when no server of that service answers on that topic.
        Public Sub Connect()
            ' Every failure here throws InvalidOperationException. NDde throws DdeException when a
            ' client cannot connect.
            If Not File.Exists(PortFile(serviceName)) Then Throw New InvalidOperationException("The client failed to connect to " & serviceName & "|" & topicName & ".")
            connection = New TcpClient()
            connection.Connect(IPAddress.Loopback, CInt(File.ReadAllText(PortFile(serviceName))))
            Dim stream As NetworkStream = connection.GetStream()
            writer = New StreamWriter(stream, Encoding.ASCII) With {.AutoFlush = True}
            Dim reader As New StreamReader(stream, Encoding.ASCII)
            Dim reading As New Thread(Sub() Listen(reader)) With {.IsBackground = True}
            reading.Start()
            If Call_("CONNECT", topicName, Nothing, 5000) Is Nothing Then
                Disconnect()
                Throw New InvalidOperationException("The client failed to connect to " & serviceName & "|" & topicName & ".")
            End If
        End Sub

        Public Sub Disconnect()
            If connection IsNot Nothing Then connection.Close()
            connection = Nothing
        End Sub

        ''' <summary>
        ''' The format and hot arguments are ignored, so every advise carries the item's data. In
        ''' NDde, hot set to False asks for notices that come without the data.
        ''' </summary>
        Public Sub StartAdvise(ByVal item As String, ByVal format As Integer, ByVal hot As Boolean, ByVal timeout As Integer)
            Check(Call_("STARTADVISE", item, Nothing, timeout), "advise")
        End Sub

        Public Sub Poke(ByVal item As String, ByVal data As String, ByVal timeout As Integer)
            Check(Call_("POKE", item, Bytes(data & ControlChars.NullChar), timeout), "poke")
        End Sub

        Public Sub Execute(ByVal command As String, ByVal timeout As Integer)
            Check(Call_("EXECUTE", command, Nothing, timeout), "execute")
        End Sub

        Public Function Request(ByVal item As String, ByVal timeout As Integer) As String
            Dim answer As Byte()() = Call_("REQUEST", item, Nothing, timeout)
            Check(answer, "request")
            Return Text(answer(1))
        End Function

        Private Sub Check(ByVal answer As Byte()(), ByVal what As String)
            ' A refused or timed-out request raises InvalidOperationException here. NDde raises
            ' DdeException for a failed transaction.
            If answer Is Nothing Then Throw New InvalidOperationException("The server did not process the " & what & ".")
        End Sub

        ' Sends a request and waits for its answer; Nothing when it was refused or timed out.
        Private Function Call_(ByVal kind As String, ByVal item As String, ByVal data As Byte(), ByVal timeout As Integer) As Byte()()
            If Not IsConnected Then Throw New InvalidOperationException("The client is not connected.")
            Send(writer, Bytes(kind), Bytes(item), data)
            Dim answer As Byte()() = Nothing
            If Not answers.TryTake(answer, timeout) OrElse Text(answer(0)) <> "OK" Then Return Nothing
            Return answer
        End Function

        Private Sub Listen(ByVal reader As StreamReader)
            Try
                Do
                    Dim message As Byte()() = Receive(reader)
                    If message Is Nothing Then Exit Do
                    If Text(message(0)) = "ADVISE" Then
                        Dim e As New DdeAdviseEventArgs(Text(message(1)), message(2))
                        If context Is Nothing Then
                            RaiseEvent Advise(Me, e)
                        Else
                            context.Post(Sub() RaiseEvent Advise(Me, e), Nothing)
                        End If
                    Else
                        answers.Add(message)
                    End If
                Loop
            Catch ex As IOException
            Catch ex As ObjectDisposedException
            End Try
        End Sub
    End Class

End Namespace
