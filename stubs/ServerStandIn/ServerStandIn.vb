' A plain stand-in for the servers a game daemon works with in production, none of which are part
' of this project: the heartbeat server, the comm server, and the client-side launcher that starts
' game clients and relays their shared-memory messages. It serves one channel and forms one group
' of N players:
'     mono ServerStandIn.exe <channel> <players> [<game client .exe>]
' It answers the daemon's heartbeats, hands the group to the daemon, starts (or prints the command
' for) each player's client (GGD=<guid> Q=<this program's queue>), relays the clients' messages to
' the daemon and the daemon's messages to the clients, keeps StoreDataBlock blocks per player and
' answers RetrieveDataBlock from them.
Imports System.Threading

Public Module ServerStandIn
    Private Const ClientQueue As String = "ServerStandInQ"
    Private Channel As String
    Private ReadOnly Self As New ServerInfo("127.0.0.1", Net.Dns.GetHostName(), ServerInfo.ServerType.CommServer, New Hashtable(), New Hashtable(), 0, "ServerStandIn")
    Private Group As GameGroup
    Private ReadOnly ClientOfPlayer As New Hashtable()   ' player Guid -> client address (its GGD)
    Private ReadOnly PlayerOfClient As New Hashtable()   ' client address -> player Guid
    Private ReadOnly DataBlocks As New Hashtable()       ' player Guid -> stored block
    Private Listener As SharedMemClass

    Public Function Main(ByVal args() As String) As Integer
        If args.Length < 2 Then
            Console.WriteLine("usage: ServerStandIn.exe <channel> <players> [<game client .exe>]")
            Return 2
        End If
        Channel = args(0)
        Dim players As Integer = CInt(args(1))

        Listen("tgheartbeatdata", AddressOf OnHeartbeat)
        Listen("tgcommgamedata", AddressOf OnFromDaemon)
        Dim err As MemClass.ExpectedErrorTypes
        Listener = SharedMemClass.MakeListener(8192, ClientQueue, err)
        If Listener Is Nothing Then
            Console.WriteLine("Could not listen on " & ClientQueue & ": " & err.ToString())
            Return 1
        End If
        AddHandler Listener.DataReceived, AddressOf OnFromClient

        ' One group of players, handed to the daemon.
        Group = New GameGroup(Channel, Self)
        Group.Id = Guid.NewGuid()
        For i As Integer = 0 To players - 1
            Group.PlayerAdd(New GamePerson(Guid.NewGuid(), "Player" & i, "Account" & i) With {.PlayerNumber = i})
        Next
        Dim handoff As New TGMsgClass(TGMsgClass.TGClientMsgs.QComm)
        handoff.Add("SubType", TGMsgClass.QCommMsgSubtype.GroupHandoff)
        handoff.Add("Group", Group)
        ToDaemon("tggame" & Channel, handoff)
        Console.WriteLine("Handed group " & Group.Id.ToString() & " of " & players & " players to " & Channel)

        ' One client per player, each with a GGD of its own.
        For i As Integer = 0 To players - 1
            Dim arguments As String = "GGD=" & Guid.NewGuid().ToString() & " Q=" & ClientQueue
            If args.Length > 2 Then
                Process.Start(New ProcessStartInfo("mono", """" & args(2) & """ " & arguments) With {.UseShellExecute = False})
                Console.WriteLine("Started client: " & arguments)
            Else
                Console.WriteLine("Start a client: mono <client .exe> " & arguments)
            End If
        Next
        Thread.Sleep(Timeout.Infinite)
        Return 0
    End Function

    ''' <summary>Receives every message that reaches one of this program's queues.</summary>
    Private Sub Listen(ByVal queue As String, ByVal handler As Action(Of TGMsgClass))
        Dim q As New MessageQueue(".\Private$\" & queue)
        q.Purge()
        AddHandler q.ReceiveCompleted, Sub(sender, e)
                                           Dim msg As TGMsgClass = TGMsgClass.GetMsgFromString(CStr(q.EndReceive(e.AsyncResult).Body))
                                           SyncLock Group
                                               handler(msg)
                                           End SyncLock
                                           q.BeginReceive()
                                       End Sub
        q.BeginReceive()
    End Sub

    Private Sub ToDaemon(ByVal queue As String, ByVal msg As TGMsgClass)
        If Not msg.Contains("HostInfo") Then msg.Add("HostInfo", Self)
        Using q As New MessageQueue(".\Private$\" & queue)
            q.Send(msg.GetStringFromMsg())
        End Using
    End Sub

    Private Sub OnHeartbeat(ByVal msg As TGMsgClass)
        Dim subType As TGMsgClass.HeartbeatMsgSubtype = CType(msg("SubType"), TGMsgClass.HeartbeatMsgSubtype)
        Console.WriteLine("Heartbeat: " & subType.ToString())
        If subType = TGMsgClass.HeartbeatMsgSubtype.Startup Then
            Dim ack As New TGMsgClass(TGMsgClass.TGClientMsgs.Heartbeat)
            ack.Add("SubType", TGMsgClass.HeartbeatMsgSubtype.Startup)
            ToDaemon("tgheartbeat" & Channel, ack)
        End If
    End Sub

    ''' <summary>A client's message: its first links the client to the next free player.</summary>
    Private Sub OnFromClient()
        Dim data As Hashtable = Nothing
        Dim more As Boolean
        Do
            more = Listener.ReceiveQueueData(data)
            If data Is Nothing Then Exit Do
            SyncLock Group
                Dim msg As New TGMsgClass(data)
                Dim address As String = CStr(msg("ClientAppAddress"))
                If Not PlayerOfClient.Contains(address) Then
                    For i As Integer = 0 To Group.Players.Count - 1
                        Dim player As GamePerson = CType(Group.Players(i), GamePerson)
                        If Not ClientOfPlayer.Contains(player.Id) Then
                            ClientOfPlayer(player.Id) = address
                            PlayerOfClient(address) = player.Id
                            Console.WriteLine("Client " & address & " is " & player.Nick)
                            Exit For
                        End If
                    Next
                End If
                If PlayerOfClient.Contains(address) Then
                    msg.Remove("ClientAppAddress")
                    msg("GroupGUID") = Group.Id
                    msg.Add("GUIDp", PlayerOfClient(address))
                    ToDaemon("tggame" & Channel, msg)
                End If
            End SyncLock
        Loop While more
    End Sub

    ''' <summary>What the daemon sends to the comm server: to one player's client, to the group's, or kept.</summary>
    Private Sub OnFromDaemon(ByVal msg As TGMsgClass)
        If msg.Type = TGMsgClass.TGClientMsgs.GameMsg AndAlso msg.Contains("SubType") Then
            Select Case CType(msg("SubType"), TGMsgClass.GameMsgSubtype)
                Case TGMsgClass.GameMsgSubtype.StoreDataBlock
                    DataBlocks(msg("GUIDp")) = msg("Data")
                    Console.WriteLine("Stored a data block for " & msg("GUIDp").ToString())
                    Return
                Case TGMsgClass.GameMsgSubtype.RetrieveDataBlock
                    Dim reply As New TGMsgClass(TGMsgClass.TGClientMsgs.GameMsg)
                    reply.Add("SubType", TGMsgClass.GameMsgSubtype.CustomDataBlock)
                    reply.Add("GUIDp", msg("GUIDp"))
                    reply.Add("GroupGUID", msg("GroupGUID"))
                    If DataBlocks.Contains(msg("GUIDp")) Then reply.Add("Data", DataBlocks(msg("GUIDp")))
                    ToDaemon("tggame" & Channel, reply)
                    Return
                Case TGMsgClass.GameMsgSubtype.GameOverResults
                    Console.WriteLine("Game over: " & CType(msg("GameGroup"), GameGroup).ToStringVerbose())
                    Return
            End Select
        End If
        msg.Remove("HostInfo")
        If msg.Contains("GUIDp") Then
            ToClient(CStr(ClientOfPlayer(msg("GUIDp"))), msg)
        Else
            For Each address As String In ClientOfPlayer.Values
                ToClient(address, msg)
            Next
        End If
    End Sub

    Private Sub ToClient(ByVal address As String, ByVal msg As TGMsgClass)
        If address Is Nothing Then Return
        Dim err As MemClass.ExpectedErrorTypes
        Dim sender As SharedMemClass = SharedMemClass.MakeSender(address, err)
        If sender Is Nothing Then
            Console.WriteLine("Client " & address & " has gone: " & err.ToString())
            Return
        End If
        sender.Send(msg.Hash)
        sender.Dispose()
    End Sub
End Module
