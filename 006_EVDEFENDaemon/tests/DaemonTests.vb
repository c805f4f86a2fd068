Imports System.Runtime.Serialization.Formatters.Binary

Public Class DaemonTests
    ''' <summary>
    ''' Polls the condition every 20 ms for up to 10 seconds and returns its value at the end, so
    ''' events raised on the daemon's own threads can be awaited; a condition still false at the
    ''' deadline returns False for the caller's Assert.True to fail.
    ''' </summary>
    Friend Shared Function WaitFor(ByVal condition As Func(Of Boolean)) As Boolean
        Dim until As DateTime = Now.AddSeconds(10)
        While Not condition() AndAlso Now < until
            Threading.Thread.Sleep(20)
        End While
        Return condition()
    End Function

    <Fact>
    Public Sub TestHarnessModeLinksTwoClientsAndCarriesTheirMessages()
        ' A fresh eight-hex-digit suffix keeps the ini file, channel and data block files of each
        ' run apart from other runs.
        Dim channel As String = "DaemonTest" & Guid.NewGuid().ToString("N").Substring(0, 8)
        Dim ini As String = NativeMethods.GetLocalUserProfilePath() & channel & ".ini"
        ' Written where LoadConfiguration looks first; a NumPlayers of zero or more puts the
        ' daemon in test harness mode, and with 2 the two clients below are expected to make up
        ' one group.
        File.WriteAllText(ini, "NumPlayers = 2" & vbCrLf)
        Dim daemon As New TGDaemonClass()
        Dim groups As New List(Of Guid)
        Dim playerMsgs As New List(Of PlayerMsgEventArgs)
        Dim playerData As PlayerDataEventArgs = Nothing
        Dim errors As New List(Of PostErrorEventArgs)
        AddHandler daemon.PostErrorEvent, Sub(s, e) errors.Add(e)
        AddHandler daemon.NewGroupEvent, Sub(s, e) groups.Add(e.GroupId)
        AddHandler daemon.PlayerMsgEvent, Sub(s, e) playerMsgs.Add(e)
        AddHandler daemon.PlayerDataEvent, Sub(s, e) playerData = e
        Try
            Assert.True(daemon.Startup(channel))
            Assert.True(daemon.IsTestHarnessMode)
            Using a As New HarnessClient(), b As New HarnessClient()
                ' A message without Data is how a harness client joins; each client gets an
                ' AdminConnected reply numbering players in joining order, 0 then 1.
                a.Send(Nothing)
                b.Send(Nothing)
                Dim readyA As TGMsgClass = a.Receive(), readyB As TGMsgClass = b.Receive()
                Assert.Equal(TGMsgClass.GameMsgSubtype.AdminConnected, CType(readyA("SubType"), TGMsgClass.GameMsgSubtype))
                Assert.Equal(TGMsgClass.GameMsgSubtype.AdminConnected, CType(readyB("SubType"), TGMsgClass.GameMsgSubtype))
                Assert.Equal(0, readyA("PlayerNum"))
                Assert.Equal(1, readyB("PlayerNum"))
                ' The second client to join sees both players' data, with nicknames the daemon
                ' supplies in harness mode.
                Dim players As Hashtable = CType(readyB("PlayerData"), Hashtable)
                Assert.Equal("TestZero", CType(players(0), Hashtable)("Nick"))
                Assert.Equal("TestOne", CType(players(1), Hashtable)("Nick"))
                ' NewGroupEvent is raised off the test thread, so it is awaited rather than
                ' checked at once.
                Assert.True(WaitFor(Function() groups.Count = 1))
                Dim groupId As Guid = groups(0)

                ' The daemon must tag the move with the sender's player number and group id before
                ' raising PlayerMsgEvent.
                b.Send(New Hashtable From {{"Move", 7}})
                Assert.True(WaitFor(Function() playerMsgs.Count = 1))
                Assert.Equal(1, playerMsgs(0).PlayerNumber)
                Assert.Equal(groupId, playerMsgs(0).GroupId)
                Assert.Equal(7, playerMsgs(0).Msg("Move"))

                ' Data that is not plain data is refused, not built.
                b.Send(New Hashtable From {{"Move", New Version(1, 2)}})
                ' The Version value must be refused during deserialization with exactly one
                ' PostErrorEvent; the check allows a player message with no Msg at all, but none
                ' may carry the Version.
                Assert.True(WaitFor(Function() errors.Count = 1))
                Assert.True(playerMsgs.All(Function(m) m.Msg Is Nothing OrElse TypeOf m.Msg("Move") Is Integer))

                daemon.MsgToPlayer(groupId, 1, New Hashtable From {{"To", "b"}})
                daemon.MsgToGroup(groupId, New Hashtable From {{"To", "all"}})
                ' Player 1 gets its direct message before the group message, in sending order;
                ' player 0 gets only the group message.
                Dim first As TGMsgClass = b.Receive()
                Assert.Equal(TGMsgClass.GameMsgSubtype.Game, CType(first("SubType"), TGMsgClass.GameMsgSubtype))
                Assert.Equal("b", HarnessClient.DataOf(first)("To"))
                Assert.Equal("all", HarnessClient.DataOf(b.Receive())("To"))
                Assert.Equal("all", HarnessClient.DataOf(a.Receive())("To"))

                daemon.StoreDataBlock(groupId, 0, New Hashtable From {{"Score", 12}})
                daemon.RetrieveDataBlock(groupId, 0)
                ' Asserted without waiting, so in harness mode RetrieveDataBlock must raise
                ' PlayerDataEvent before it returns.
                Assert.NotNull(playerData)
                Assert.Equal(0, playerData.PlayerNumber)
                Assert.Equal(12, CType(playerData.CustomData, Hashtable)("Score"))

                daemon.GameOverMsgToGroup(groupId)
                ' Game over reaches every client as a Group message with the GameOver subtype, not
                ' as a GameMsg.
                For Each c As HarnessClient In {a, b}
                    Dim over As TGMsgClass = c.Receive()
                    Assert.Equal(TGMsgClass.TGClientMsgs.Group, over.Type)
                    Assert.Equal(TGMsgClass.GroupMsgSubtype.GameOver, CType(over("SubType"), TGMsgClass.GroupMsgSubtype))
                Next

                ' A client that has gone: its messages are dropped and the daemon goes on.
                a.Listener.Dispose()
                a.Listener = Nothing
                ' Delivery to the vanished client must fail quietly: the next group message still
                ' reaches b, and no new group is made.
                daemon.MsgToPlayer(groupId, 0, New Hashtable From {{"To", "gone"}})
                daemon.MsgToGroup(groupId, New Hashtable From {{"To", "rest"}})
                Assert.Equal("rest", HarnessClient.DataOf(b.Receive())("To"))
                Assert.Single(groups)
            End Using
        Finally
            ' Runs even after a failed assertion, so the daemon stops and the ini cannot linger
            ' into a later run.
            daemon.Shutdown()
            daemon.Dispose()
            File.Delete(ini)
        End Try
    End Sub

    <Fact>
    Public Sub EachTestGroupGetsItsOwnMessagesAndAClientJoiningTwiceStopsNothing()
        Dim channel As String = "DaemonTest" & Guid.NewGuid().ToString("N").Substring(0, 8)
        Dim ini As String = NativeMethods.GetLocalUserProfilePath() & channel & ".ini"
        ' With one player per group, each joining client is expected to get a group of its own.
        File.WriteAllText(ini, "NumPlayers = 1" & vbCrLf)
        Dim daemon As New TGDaemonClass()
        Dim groups As New List(Of Guid)
        Dim playerMsgs As New List(Of PlayerMsgEventArgs)
        AddHandler daemon.NewGroupEvent, Sub(s, e) groups.Add(e.GroupId)
        AddHandler daemon.PlayerMsgEvent, Sub(s, e) playerMsgs.Add(e)
        Try
            Assert.True(daemon.Startup(channel))
            Using a As New HarnessClient(), b As New HarnessClient()
                a.Send(Nothing)
                Assert.NotNull(a.Receive())
                b.Send(Nothing)
                Assert.NotNull(b.Receive())
                ' groups(0) belongs to a, which joined and was answered first, so each group
                ' message must reach only its own client.
                Assert.True(WaitFor(Function() groups.Count = 2))
                daemon.MsgToGroup(groups(0), New Hashtable From {{"To", "first"}})
                Assert.Equal("first", HarnessClient.DataOf(a.Receive())("To"))
                daemon.MsgToGroup(groups(1), New Hashtable From {{"To", "second"}})
                Assert.Equal("second", HarnessClient.DataOf(b.Receive())("To"))

                ' A second join from a client already in a group must not stop its next move from
                ' arriving as a player message.
                a.Send(Nothing)
                a.Send(New Hashtable From {{"Move", 4}})
                Assert.True(WaitFor(Function() playerMsgs.Count = 1))
                Assert.Equal(4, playerMsgs(0).Msg("Move"))
            End Using
        Finally
            daemon.Shutdown()
            daemon.Dispose()
            File.Delete(ini)
        End Try
    End Sub

    ''' <summary>
    ''' Round-trips a group holding one player through BinaryFormatter to check that both player
    ''' lookups, the settings table and the person fields survive serialization; TotalMoves is
    ''' compared as a Long.
    ''' </summary>
    <Fact>
    Public Sub GroupAndPersonSerializationRoundTrip()
        Dim host As New ServerInfo()
        Dim group As New GameGroup("Chess", host)
        group.Id = Guid.NewGuid()
        Dim p As New GamePerson(Guid.NewGuid(), "ann", "acct", GamePerson.PurchaseLevel.Gold)
        p.PlayerNumber = 1
        p.Rank = 3
        group.PlayerAdd(p)
        group.TotalMoves = 9
        group.Settings("Board") = 5
        Dim ms As New MemoryStream(HarnessClient.Serialize(group))
        Dim back As GameGroup = CType(New BinaryFormatter().Deserialize(ms), GameGroup)
        Assert.Equal(group.Id, back.Id)
        Assert.Equal("Chess", back.GameName)
        Assert.Equal(9L, back.TotalMoves)
        Assert.Equal(5, back.Settings("Board"))
        Assert.Equal(p.Id, back.PlayerNumberToGuid(1))
        Assert.Equal(1, back.PlayerGuidToNumber(p.Id))
        Dim q As GamePerson = CType(back.Players(1), GamePerson)
        Assert.Equal("ann", q.Nick)
        Assert.Equal(3, q.Rank)
        Assert.Equal(GamePerson.PurchaseLevel.Gold, q.BoughtGameLevel)
    End Sub

    ''' <summary>
    ''' Both writes must go to a single text file named from the folder, six digits and two digits;
    ''' a multi-line entry keeps its later lines indented by two spaces.
    ''' </summary>
    <Fact>
    Public Sub LogWritesItsHourlyFile()
        Dim folder As String = "log" & Guid.NewGuid().ToString("N").Substring(0, 8)
        Dim log As New Log(folder)
        log.Write("first line")
        log.Write("two" & vbCrLf & "lines")
        Dim files() As String = Directory.GetFiles(folder, "*.txt", SearchOption.AllDirectories)
        Assert.Single(files)
        Assert.Matches(folder & "-\d{6}-\d{2}\.txt$", files(0))
        Dim text As String = File.ReadAllText(files(0))
        Assert.Contains("Start Log", text)
        Assert.Matches("\d\d:\d\d  first line", text)
        Assert.Contains("[", text)
        Assert.Contains("  lines", text)

        ' Each binary save is added after the last.
        log.SaveToBinaryFormat(New TGMsgClass(New Hashtable From {{"N", 1}}))
        log.SaveToBinaryFormat(New TGMsgClass(New Hashtable From {{"N", 22}}))
        ' Both binary saves must land in one .dat file, each appended after the last, so two
        ' Deserialize calls on one stream read them back in order.
        Using saved As FileStream = File.OpenRead(Directory.GetFiles(folder, "*.dat", SearchOption.AllDirectories).Single())
            Dim bf As New BinaryFormatter()
            Assert.Equal(1, CType(bf.Deserialize(saved), Hashtable)("N"))
            Assert.Equal(22, CType(bf.Deserialize(saved), Hashtable)("N"))
        End Using
        Directory.Delete(folder, True)
    End Sub

    <Fact>
    Public Sub LogsGivenAPathWriteTogetherUnderAnyCulture()
        Dim ui As System.Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentUICulture
        Dim culture As System.Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        Dim folders As New List(Of String)
        Try
            ' Month first for the text, day first for reading it back.
            Threading.Thread.CurrentThread.CurrentUICulture = New System.Globalization.CultureInfo("en-US")
            Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo("en-GB")
            Dim logs As New List(Of Log)
            ' Two logs, each in its own temporary folder.
            For i As Integer = 1 To 2
                folders.Add(Path.Combine(Path.GetTempPath(), "log" & Guid.NewGuid().ToString("N").Substring(0, 8)))
                logs.Add(New Log(folders.Last()))
            Next
            Dim writers As New List(Of Threading.Thread)
            ' Four threads, i Mod 2 giving two writers per log, each writing 50 lines: every file
            ' must end up with exactly 100 such lines, none lost to the concurrent writes.
            For i As Integer = 0 To 3
                ' Declared inside the loop, so each lambda captures its own iteration's Log rather
                ' than the last one.
                Dim log As Log = logs(i Mod 2)
                writers.Add(New Threading.Thread(Sub()
                                                     For n As Integer = 1 To 50
                                                         log.Write("line")
                                                     Next
                                                 End Sub))
            Next
            writers.ForEach(Sub(t) t.Start())
            writers.ForEach(Sub(t) t.Join())
            For Each folder As String In folders
                Dim file As String = Directory.GetFiles(folder, "*.txt", SearchOption.AllDirectories).Single()
                ' Under these cultures the file must sit in a subfolder named by yyMMdd and its
                ' name must start with the folder name and that same date.
                Assert.Equal(Path.Combine(folder, Now.ToString("yyMMdd")), Path.GetDirectoryName(file))
                Assert.StartsWith(Path.GetFileName(folder) & "-" & Now.ToString("yyMMdd"), Path.GetFileName(file))
                Assert.Equal(100, System.IO.File.ReadAllLines(file).Count(Function(l) l.EndsWith("  line")))
            Next
        Finally
            ' Restores the thread's cultures so later tests on this thread are unaffected.
            Threading.Thread.CurrentThread.CurrentUICulture = ui
            Threading.Thread.CurrentThread.CurrentCulture = culture
            folders.ForEach(Sub(f) Directory.Delete(f, True))
        End Try
    End Sub

    ''' <summary>Settings of a program of its own, as LocalSettingsData's description asks.</summary>
    Private Class NodeSettings
        Inherits LocalSettingsData
        Public Speed As Double
        Public Title As String
    End Class

    <Fact>
    Public Sub DerivedSettingsAreSavedAndLoadedUnderAnyCulture()
        Dim ui As System.Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentUICulture
        Dim culture As System.Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        ' The file this test deletes afterwards: local application data plus the name of the
        ' application's config file.
        Dim file As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
            Path.GetFileName(AppDomain.CurrentDomain.SetupInformation.ConfigurationFile))
        Try
            ' de-DE writes 1.5 as 1,5, so a value saved and read under mismatched cultures would
            ' not come back as 1.5.
            Threading.Thread.CurrentThread.CurrentUICulture = New System.Globalization.CultureInfo("de-DE")
            Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo("en-US")
            ' Call lets Save run on a temporary object that is never named.
            Call New NodeSettings With {.Speed = 1.5, .Title = "node"}.Save()
            Dim back As New NodeSettings()
            back.Load()
            Assert.Equal(1.5, back.Speed)
            Assert.Equal("node", back.Title)
        Finally
            Threading.Thread.CurrentThread.CurrentUICulture = ui
            Threading.Thread.CurrentThread.CurrentCulture = culture
            System.IO.File.Delete(file)
        End Try
    End Sub
End Class
