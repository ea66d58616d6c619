' Stand-in for the GIS program that Prisalia talks to over DDE, which can't be had here: a console
' program on the NDde stand-in. It registers the DDE service given first on its command line and
' accepts any topic; it prints each execute ("EXECUTE topic command") and poke ("POKE topic item
' text") it receives, and each value advised to it ("ADVISE item text"). Each line read on its
' standard input, its fields separated by tabs, tells it what to do back:
'   execute SERVICE TOPIC COMMAND      execute a command on another program's DDE server
'   poke SERVICE TOPIC ITEM TEXT       poke a text there
'   listen SERVICE TOPIC ITEM          hold a hot advise loop there on that item
'   advise TOPIC ITEM TEXT             give its own item that text, for the programs advising it
Imports System.Collections.Generic
Imports System.Text
Imports NDde.Client
Imports NDde.Server

Module GisStandIn

    Private ReadOnly values As New Dictionary(Of String, String)
    ' Its conversations with other programs, one a service and topic, held open as a GIS holds its
    ' links.
    Private ReadOnly clients As New Dictionary(Of String, DdeClient)

    Private Class GisServer
        Inherits DdeServer

        Public Sub New(ByVal service As String)
            MyBase.New(service)
        End Sub

        Protected Overrides Function OnBeforeConnect(ByVal topic As String) As Boolean
            Return True
        End Function

        Protected Overrides Function OnStartAdvise(ByVal conversation As DdeConversation, ByVal item As String, ByVal format As Integer) As Boolean
            Return True
        End Function

        Protected Overrides Function OnAdvise(ByVal topic As String, ByVal item As String, ByVal format As Integer) As Byte()
            Dim text As String = ""
            SyncLock values
                values.TryGetValue(item, text)
            End SyncLock
            Return Encoding.ASCII.GetBytes(text & ControlChars.NullChar)
        End Function

        Protected Overrides Function OnExecute(ByVal conversation As DdeConversation, ByVal command As String) As ExecuteResult
            Say("EXECUTE " & conversation.Topic & " " & command)
            Return ExecuteResult.Processed
        End Function

        Protected Overrides Function OnPoke(ByVal conversation As DdeConversation, ByVal item As String, ByVal data As Byte(), ByVal format As Integer) As PokeResult
            Say("POKE " & conversation.Topic & " " & item & " " & Encoding.ASCII.GetString(data).TrimEnd(ControlChars.NullChar))
            Return PokeResult.Processed
        End Function
    End Class

    Private Sub Say(ByVal line As String)
        SyncLock clients
            Console.WriteLine(line)
            Console.Out.Flush()
        End SyncLock
    End Sub

    Sub Main(ByVal args As String())
        If args.Length < 1 Then
            Console.Error.WriteLine("GisStandIn SERVICE")
            Environment.Exit(2)
        End If
        Dim server As New GisServer(args(0))
        server.Register()
        Say("READY " & args(0))
        Do
            Dim line As String = Console.ReadLine()
            If line Is Nothing Then Exit Do
            Dim words As String() = line.Split(ControlChars.Tab)
            Try
                Select Case words(0)
                    Case "execute", "poke", "listen"
                        Dim conversation As String = words(1) & vbTab & words(2)
                        Dim client As DdeClient = Nothing
                        If Not clients.TryGetValue(conversation, client) Then
                            client = New DdeClient(words(1), words(2))
                            client.Connect()
                            AddHandler client.Advise, Sub(sender, e) Say("ADVISE " & e.Item & " " & e.Text.TrimEnd(ControlChars.NullChar))
                            clients.Add(conversation, client)
                        End If
                        If words(0) = "execute" Then
                            client.Execute(words(3), 6000)
                        ElseIf words(0) = "poke" Then
                            client.Poke(words(3), words(4), 6000)
                        Else
                            client.StartAdvise(words(3), 1, True, 6000)
                        End If
                    Case "advise"
                        SyncLock values
                            values(words(2)) = words(3)
                        End SyncLock
                        server.Advise(words(1), words(2))
                End Select
                Say("DONE " & line)
            Catch ex As Exception
                Say("FAILED " & line & ": " & ex.Message)
            End Try
        Loop
        server.Unregister()
    End Sub

End Module
