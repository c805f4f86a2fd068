Imports System.Messaging

''' <summary>TGDaemonClass in production mode, the test playing the heartbeat and comm servers through their queues.</summary>
Public Class ProductionTests
    Implements IDisposable

    ''' <summary>
    ''' A fresh folder per test instance, deleted in Dispose.
    ''' </summary>
    Private ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "queues" & Guid.NewGuid().ToString("N"))

    ''' <summary>Shows the logging switch that ChangeSettings sets.</summary>
    Private Class ObservedDaemon
        Inherits TGDaemonClass

        ''' <summary>
        ''' Exposes the protected IsLogging switch to the test.
        ''' </summary>
        Public ReadOnly Property Logging As Boolean
            Get
                Return IsLogging
            End Get
        End Property
    End Class

    Public Sub New()
        ' Points MSMQ_STANDIN_ROOT at this instance's folder; Dispose clears it again.
        Environment.SetEnvironmentVariable("MSMQ_STANDIN_ROOT", Root)
    End Sub

    ''' <summary>
    ''' Messages travel as strings from GetStringFromMsg, which Receive turns back with
    ''' GetMsgFromString.
    ''' </summary>
    Private Shared Sub Post(ByVal queue As String, ByVal msg As TGMsgClass)
        Using q As New MessageQueue(".\Private$\" & queue)
            q.Send(msg.GetStringFromMsg())
        End Using
    End Sub

    ''' <summary>Takes messages from a queue until one is accepted; Nothing after 10 seconds.</summary>
    Private Shared Function Receive(ByVal queue As String, ByVal accept As Func(Of TGMsgClass, Boolean)) As TGMsgClass
        Dim until As DateTime = Now.AddSeconds(10)
        ' Each pass opens the queue afresh and waits for one asynchronous receive, at most for the
        ' time left; a message that fails accept is consumed and dropped, so earlier heartbeats do
        ' not block the search.
        While Now < until
            Dim got As TGMsgClass = Nothing
            Using q As New MessageQueue(".\Private$\" & queue), taken As New Threading.ManualResetEvent(False)
                AddHandler q.ReceiveCompleted, Sub(s, e)
                                                   ' Runs on the receive callback; taken wakes the
                                                   ' waiting test thread.
                                                   got = TGMsgClass.GetMsgFromString(CStr(q.EndReceive(e.AsyncResult).Body))
                                                   taken.Set()
                                               End Sub
                q.BeginReceive()
                taken.WaitOne(until - Now)
            End Using
            If got IsNot Nothing AndAlso accept(got) Then Return got
        End While
        Return Nothing
    End Function

    ''' <summary>
    ''' The header the test puts on every player message it posts as the comm server: the player's
    ''' id, the group id and the sending host.
    ''' </summary>
    Private Shared Function GameMsg(ByVal player As GamePerson, ByVal group As GameGroup, ByVal host As ServerInfo) As TGMsgClass
        Dim msg As New TGMsgClass(TGMsgClass.TGClientMsgs.GameMsg)
        msg.Add("GUIDp", player.Id)
        msg.Add("GroupGUID", group.Id)
        msg.Add("HostInfo", host)
        Return msg
    End Function

    Private Shared Function SubTypeIs(ByVal msg As TGMsgClass, ByVal subType As Object) As Boolean
        ' Compares as Integers so a subtype from any enum matches by number; a message without
        ' SubType never matches.
        Return msg.Contains("SubType") AndAlso CInt(msg("SubType")) = CInt(subType)
    End Function

    <Fact>
    Public Sub ProductionModeTalksToTheHeartbeatAndCommServers()
        Dim channel As String = "prod" & Guid.NewGuid().ToString("N").Substring(0, 8)
        Dim host As New ServerInfo("127.0.0.1", Net.Dns.GetHostName(), ServerInfo.ServerType.GameServer, New Hashtable(), New Hashtable(), 0)
        Dim daemon As New ObservedDaemon()
        Dim groups As New List(Of Guid), dead As New List(Of Guid)
        Dim fromPlayer As PlayerMsgEventArgs = Nothing, data As PlayerDataEventArgs = Nothing
        AddHandler daemon.NewGroupEvent, Sub(s, e) groups.Add(e.GroupId)
        AddHandler daemon.DeadGroupEvent, Sub(s, e) dead.Add(e.GroupId)
        AddHandler daemon.PlayerMsgEvent, Sub(s, e) fromPlayer = e
        AddHandler daemon.PlayerDataEvent, Sub(s, e) data = e
        Try
            ' No ini is written for this channel, so NumPlayers stays -1 and the daemon runs in
            ' production mode, with logging on by default.
            Assert.True(daemon.Startup(channel))
            Assert.False(daemon.IsTestHarnessMode)

            ' Heartbeats: Startup until acknowledged, then KeepAlive; ChangeSettings switches logging.
            Dim beat As TGMsgClass = Receive("tgheartbeatdata", Function(m) SubTypeIs(m, TGMsgClass.HeartbeatMsgSubtype.Startup))
            Assert.IsType(Of ServerInfo)(beat("HostInfo"))
            Dim ack As New TGMsgClass(TGMsgClass.TGClientMsgs.Heartbeat)
            ack.Add("SubType", TGMsgClass.HeartbeatMsgSubtype.Startup)
            ack.Add("HostInfo", host)
            ' Acknowledgements go to the queue named "tgheartbeat" plus the channel, while the
            ' daemon's heartbeats arrive on "tgheartbeatdata".
            Post("tgheartbeat" & channel, ack)
            Assert.NotNull(Receive("tgheartbeatdata", Function(m) SubTypeIs(m, TGMsgClass.HeartbeatMsgSubtype.KeepAlive)))
            Dim settings As New TGMsgClass(TGMsgClass.TGClientMsgs.Heartbeat)
            settings.Add("SubType", TGMsgClass.HeartbeatMsgSubtype.ChangeSettings)
            settings.Add("HostInfo", host)
            settings.Add("Logging", False)
            ' Logging starts on from the ini default, and the ChangeSettings message with Logging
            ' False must turn it off.
            Assert.True(daemon.Logging)
            Post("tgheartbeat" & channel, settings)
            Assert.True(DaemonTests.WaitFor(Function() Not daemon.Logging))

            ' The comm server hands over a group; its players connect.
            Dim group As New GameGroup(channel, host)
            group.Id = Guid.NewGuid()
            ' Two players, numbered 0 and 1.
            For i As Integer = 0 To 1
                group.PlayerAdd(New GamePerson(Guid.NewGuid(), "p" & i, "a" & i) With {.PlayerNumber = i})
            Next
            Dim p0 As GamePerson = CType(group.Players(0), GamePerson), p1 As GamePerson = CType(group.Players(1), GamePerson)
            Dim handoff As New TGMsgClass(TGMsgClass.TGClientMsgs.QComm)
            handoff.Add("SubType", TGMsgClass.QCommMsgSubtype.GroupHandoff)
            handoff.Add("Group", group)
            handoff.Add("HostInfo", host)
            ' The handoff goes first, so the group is in GameGroups when its players' messages
            ' arrive.
            Post("tggame" & channel, handoff)
            Post("tggame" & channel, GameMsg(p0, group, host))
            Post("tggame" & channel, GameMsg(p1, group, host))
            For i As Integer = 0 To 1
                ' The test does not rely on the order of the two AdminConnected replies, so each
                ' is matched to its player through PlayerNum.
                Dim connected As TGMsgClass = Receive("tgcommgamedata", Function(m) SubTypeIs(m, TGMsgClass.GameMsgSubtype.AdminConnected))
                Dim p As GamePerson = CType(group.Players(connected("PlayerNum")), GamePerson)
                Assert.Equal(p.Id, connected("GUIDp"))
                Assert.IsType(Of ServerInfo)(connected("HostInfo"))
            Next
            ' One handoff must raise exactly one NewGroupEvent.
            Assert.Equal(New List(Of Guid) From {group.Id}, groups)

            Dim move As TGMsgClass = GameMsg(p1, group, host)
            move.Add("Data", HarnessClient.Serialize(New Hashtable From {{"Move", 3}}))
            Post("tggame" & channel, move)
            Assert.True(DaemonTests.WaitFor(Function() fromPlayer IsNot Nothing))
            ' The move came from p1, so the event must carry player number 1.
            Assert.Equal(1, fromPlayer.PlayerNumber)
            Assert.Equal(3, fromPlayer.Msg("Move"))

            ' What the daemon sends goes out on the comm server's queue.
            daemon.MsgToPlayer(group.Id, 0, New Hashtable From {{"To", "p0"}})
            Dim toPlayer As TGMsgClass = Receive("tgcommgamedata", Function(m) SubTypeIs(m, TGMsgClass.GameMsgSubtype.Game))
            ' A message to one player carries that player's GUIDp; a message to the group carries
            ' the group id and no GUIDp.
            Assert.Equal(p0.Id, toPlayer("GUIDp"))
            Assert.Equal("p0", HarnessClient.DataOf(toPlayer)("To"))
            daemon.MsgToGroup(group.Id, New Hashtable From {{"To", "all"}})
            Dim toGroup As TGMsgClass = Receive("tgcommgamedata", Function(m) SubTypeIs(m, TGMsgClass.GameMsgSubtype.Game))
            Assert.Equal(group.Id, toGroup("GroupGUID"))
            Assert.False(toGroup.Contains("GUIDp"))

            ' The test plays the comm server here: the stored Data is echoed back as a
            ' CustomDataBlock, which must raise PlayerDataEvent for player 0 with the same
            ' contents.
            daemon.StoreDataBlock(group.Id, 0, New Hashtable From {{"Score", 5}})
            Dim store As TGMsgClass = Receive("tgcommgamedata", Function(m) SubTypeIs(m, TGMsgClass.GameMsgSubtype.StoreDataBlock))
            Assert.Equal(p0.Id, store("GUIDp"))
            daemon.RetrieveDataBlock(group.Id, 0)
            Assert.NotNull(Receive("tgcommgamedata", Function(m) SubTypeIs(m, TGMsgClass.GameMsgSubtype.RetrieveDataBlock)))
            Dim reply As TGMsgClass = GameMsg(p0, group, host)
            reply.Add("SubType", TGMsgClass.GameMsgSubtype.CustomDataBlock)
            reply.Add("Data", store("Data"))
            Post("tggame" & channel, reply)
            Assert.True(DaemonTests.WaitFor(Function() data IsNot Nothing))
            Assert.Equal(0, data.PlayerNumber)
            Assert.Equal(5, CType(data.CustomData, Hashtable)("Score"))

            ' The move count given, 12, must come back as the group's TotalMoves, a Long.
            daemon.GameOverForGroup(group.Id, 12, group.Players)
            Dim results As TGMsgClass = Receive("tgcommgamedata", Function(m) SubTypeIs(m, TGMsgClass.GameMsgSubtype.GameOverResults))
            Assert.Equal(12L, CType(results("GameGroup"), GameGroup).TotalMoves)

            Dim groupDead As New TGMsgClass(TGMsgClass.TGClientMsgs.QComm)
            groupDead.Add("SubType", TGMsgClass.QCommMsgSubtype.GroupDead)
            groupDead.Add("GroupID", group.Id)
            groupDead.Add("HostInfo", host)
            ' Follows the GroupDead branch of MessageHandlerQComm through to DeadGroupEvent.
            Post("tggame" & channel, groupDead)
            Assert.True(DaemonTests.WaitFor(Function() dead.Count > 0))
            Assert.Equal(New List(Of Guid) From {group.Id}, dead)
        Finally
            daemon.Shutdown()
            daemon.Dispose()
        End Try
        ' Checked after Shutdown and Dispose: a NodeServerShutdown heartbeat, as
        ' SendDisconnectMessage builds it, must reach the heartbeat queue.
        Assert.NotNull(Receive("tgheartbeatdata", Function(m) SubTypeIs(m, TGMsgClass.HeartbeatMsgSubtype.NodeServerShutdown)))
    End Sub

    <Fact>
    Public Sub AHeldQueueLosesRepeatsAndOverlapsNoMessage()
        Dim conn As New NodeConnection("nc" & Guid.NewGuid().ToString("N").Substring(0, 8), "localhost", NodeConnection.ConnectionType.GameServer)
        Dim got As New List(Of String)
        ' active counts handlers running at once and most keeps its peak, so most = 1 shows that
        ' handlers never overlap.
        Dim active As Integer, most As Integer
        AddHandler conn.MsgReceivedEvent,
            Sub(s, e)
                most = Math.Max(most, Threading.Interlocked.Increment(active))
                SyncLock got
                    got.Add(CStr(e.Msg("Text")))
                End SyncLock
                ' Holding and releasing from a handler, as HoldMyMessages does.
                If CStr(e.Msg("Text")) = "hold" Then
                    ' Disabling and enabling from inside a handler must neither lose nor repeat
                    ' the messages queued behind it.
                    conn.Disable()
                    conn.Enable()
                End If
                Threading.Thread.Sleep(30)
                Threading.Interlocked.Decrement(active)
            End Sub
        Dim Text As Func(Of String, TGMsgClass) = Function(t) New TGMsgClass(New Hashtable From {{"Text", t}})
        Try
            conn.Enable()
            ' A message posted while the connection is disabled must wait and be delivered once
            ' after Enable.
            conn.Disable()
            Post(conn.Name, Text("while held"))
            Threading.Thread.Sleep(300)
            conn.Enable()
            Assert.True(DaemonTests.WaitFor(Function() got.Count = 1))
            Using q As New MessageQueue(".\Private$\" & conn.Name)
                ' A body that is not a TGMsgClass string must be skipped: it adds no entry to got.
                q.Send("not a message")
            End Using
            Post(conn.Name, Text("hold"))
            For i As Integer = 1 To 5
                Post(conn.Name, Text("m" & i))
            Next
            Assert.True(DaemonTests.WaitFor(Function() got.Count = 7))
            ' The extra wait gives any repeated delivery time to show up before the exact list is
            ' compared.
            Threading.Thread.Sleep(300)
            Assert.Equal({"while held", "hold", "m1", "m2", "m3", "m4", "m5"}, got.ToArray())
            Assert.Equal(1, most)
        Finally
            ' Stops delivery before the connection is disposed.
            conn.Disable()
            conn.Dispose()
        End Try
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Clears the variable and removes the folder along with whatever the queues left in it.
        Environment.SetEnvironmentVariable("MSMQ_STANDIN_ROOT", Nothing)
        If Directory.Exists(Root) Then Directory.Delete(Root, True)
    End Sub
End Class
