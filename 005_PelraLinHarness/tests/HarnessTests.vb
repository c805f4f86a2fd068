''' <summary>The harness as App1 joins it: Form1 shown, with a TGDaemonHarness working on its tree.</summary>
Public Class HarnessTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit makes a new instance for each test, so each test gets its own form, folder and ini
    ''' file, and Dispose removes them.
    ''' </summary>
    Private ReadOnly Form As New Form1()
    Private ReadOnly Harness As TGDaemonHarness
    Private ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "daemons" & Guid.NewGuid().ToString("N"))
    Private ReadOnly Ini As String = NativeMethods.GetLocalUserProfilePath() & "NavyBattle.ini"

    Public Sub New()
        ' The form is shown and pumped before the harness is made, so its controls exist when the
        ' harness starts using them.
        Form.Show()
        Application.DoEvents()
        Harness = New TGDaemonHarness(Form)
        Directory.CreateDirectory(Folder)
        Dim here As String = Path.GetDirectoryName(GetType(HarnessTests).Assembly.Location)
        ' The daemon's dll and the base dll are copied into the folder so Startup finds them
        ' there.
        File.Copy(Path.Combine(here, "NavyBattleDaemon.dll"), Path.Combine(Folder, "NavyBattleDaemon.dll"))
        File.Copy(Path.Combine(here, "EVDEFEN.Base.dll"), Path.Combine(Folder, "EVDEFEN.Base.dll"))
        ' The daemon's test-harness settings, where the harness and the daemon look first.
        File.Copy(Path.Combine(here, "NavyBattle.ini"), Ini, True)
    End Sub

    ''' <summary>
    ''' Find with True also searches nested controls. The first match is taken, and a name with no
    ''' match throws.
    ''' </summary>
    Private Function Control(Of T As Control)(ByVal name As String) As T
        Return CType(Form.Controls.Find(name, True)(0), T)
    End Function

    Private ReadOnly Property Tree As TreeView
        Get
            Return Control(Of TreeView)("TreeView1")
        End Get
    End Property

    Private Function Daemon(ByVal node As TreeNode) As IGameDaemon
        ' Each daemon node's Tag holds a DaemonData that carries the loaded daemon.
        Return CType(node.Tag, DaemonData).GameDaemon
    End Function

    ''' <summary>
    ''' Polls for up to 10 seconds and pumps messages between checks, so updates posted to the form
    ''' can run. The condition is evaluated once more for the result.
    ''' </summary>
    Private Shared Function WaitFor(ByVal condition As Func(Of Boolean)) As Boolean
        Dim until As DateTime = Now.AddSeconds(10)
        While Not condition() AndAlso Now < until
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        End While
        Return condition()
    End Function

    <Fact>
    Public Sub AFolderLoadsEveryGameDaemonInItWithItsMode()
        Assert.Equal(0, Tree.Nodes.Count)
        Harness.Startup(Folder)
        Assert.Equal(1, Tree.Nodes.Count)
        Dim node As TreeNode = Tree.Nodes(0)
        Assert.StartsWith("NavyBattle - ", node.Text)
        ' Label1 shows the file name followed by the game name in brackets.
        Assert.Equal("NavyBattleDaemon.dll [NavyBattle]", Control(Of Label)("Label1").Text)
        Dim text As String = CType(node.Tag, DaemonData).Text
        Assert.Contains("GameDaemon found.", text)
        Assert.Contains("TestHarness Mode (2 players)", text)
        ' Each test closes its daemon so it does not outlive the test.
        Daemon(node).Close()
    End Sub

    <Fact>
    Public Sub AFileLoadsItsDaemonAndAnotherDllIsReported()
        ' A dll with no game daemon adds no node and reports "GameDaemon not found." in the text
        ' box.
        Harness.LoadAndStartGameDaemon(Path.Combine(Folder, "EVDEFEN.Base.dll"))
        Assert.Equal(0, Tree.Nodes.Count)
        Assert.Contains("GameDaemon not found.", Control(Of RichTextBox)("TextBox1").Text)
        Harness.Startup(Path.Combine(Folder, "NavyBattleDaemon.dll"))
        Assert.Equal(1, Tree.Nodes.Count)
        Daemon(Tree.Nodes(0)).Close()
    End Sub

    <Fact>
    Public Sub TheButtonsActOnTheSelectedNodeAndTheTreeFollowsTheGames()
        Harness.Startup(Folder)
        Dim daemonNode As TreeNode = Tree.Nodes(0)
        Dim gameDaemon As IGameDaemon = Daemon(daemonNode)
        Try
            ' Nothing selected: the daemon buttons do nothing.
            Tree.SelectedNode = Nothing
            Control(Of Button)("btnNoNewGames").PerformClick()
            ' With no node selected, the click leaves AllowNewGames True.
            Assert.True(gameDaemon.AllowNewGames)

            Tree.SelectedNode = daemonNode
            Control(Of Button)("btnNoNewGames").PerformClick()
            Assert.False(gameDaemon.AllowNewGames)
            Using a As New HarnessClient(), b As New HarnessClient()
                ' Each client joins by sending Nothing. Both get a reply, but with new games off,
                ' no game node appears even after pumping for 300 ms.
                a.Send(Nothing)
                b.Send(Nothing)
                Assert.NotNull(a.Receive())
                Assert.NotNull(b.Receive())
                Application.DoEvents()
                Threading.Thread.Sleep(300)
                Application.DoEvents()
                Assert.Equal(0, daemonNode.Nodes.Count)
            End Using

            Control(Of Button)("btnAllowNewGames").PerformClick()
            Assert.True(gameDaemon.AllowNewGames)
            Using a As New HarnessClient(), b As New HarnessClient()
                a.Send(Nothing)
                b.Send(Nothing)
                ' With new games allowed, two joins make a single game node with two child nodes.
                Assert.True(WaitFor(Function() daemonNode.Nodes.Count = 1 AndAlso daemonNode.Nodes(0).Nodes.Count = 2))
                Dim gameNode As TreeNode = daemonNode.Nodes(0)
                ' The game node's text is the Guid key of the daemon's only game.
                Assert.Equal(gameDaemon.Games.Keys.Cast(Of Guid)().Single().ToString(), gameNode.Text)

                ' A message in shows in the game's text once its node is selected.
                a.Send(New Hashtable From {{"MsgType", "Chat"}})
                ' The incoming message is logged with Dump's header in the game node's text.
                ' Selecting the node shows that text in TextBox1.
                Assert.True(WaitFor(Function() CType(gameNode.Tag, NodeData).Text.Contains("## Client --> Game Daemon from ")))
                Tree.SelectedNode = gameNode
                Assert.Contains("Player Joined: ", Control(Of RichTextBox)("TextBox1").Text)
                ' One message whose entry is longer than the text kept: the entry's end stays.
                Dim large As New Hashtable()
                ' Keys 10000 to 10250 make 251 entries, so this one entry is longer than the 4000
                ' characters kept. Its end stays, and the earlier "Player Joined" text is pushed
                ' out.
                For key As Integer = 10000 To 10250
                    large.Add(key, Nothing)
                Next
                a.Send(large)
                Assert.True(WaitFor(Function() Not Control(Of RichTextBox)("TextBox1").Text.Contains("Player Joined: ")))
                Assert.Contains(" = <nothing>", CType(gameNode.Tag, NodeData).Text)
                Assert.True(CType(gameNode.Tag, NodeData).Text.Length <= 4000)

                ' The daemon buttons do nothing while a game node is selected.
                Control(Of Button)("btnEndAllGames").PerformClick()
                Assert.Equal(1, gameDaemon.Games.Count)
                ' btnKillGame ends the selected game, and its node leaves the tree.
                Control(Of Button)("btnKillGame").PerformClick()
                Assert.Equal(0, gameDaemon.Games.Count)
                Assert.True(WaitFor(Function() daemonNode.Nodes.Count = 0))
            End Using

            Using a As New HarnessClient(), b As New HarnessClient()
                a.Send(Nothing)
                b.Send(Nothing)
                Assert.True(WaitFor(Function() daemonNode.Nodes.Count = 1))
                Tree.SelectedNode = daemonNode
                ' With the daemon node selected, btnEndAllGames ends every game.
                Control(Of Button)("btnEndAllGames").PerformClick()
                Assert.Equal(0, gameDaemon.Games.Count)
                Assert.True(WaitFor(Function() daemonNode.Nodes.Count = 0))
            End Using
        Finally
            Tree.SelectedNode = daemonNode
            ' The daemon is stopped in the Finally block, so a failed assertion does not leave it
            ' running.
            Control(Of Button)("btnStopGameDaemon").PerformClick()
        End Try
    End Sub

    <Fact>
    Public Sub DumpWritesAHeaderAndOneLinePerEntry()
        Dim text As String = TGDaemonHarness.Dump(New Hashtable From {{"Turn", 1}}, "Client --> Game Daemon from ", "ann")
        Dim lines() As String = text.Split(New String() {Environment.NewLine}, StringSplitOptions.None)
        Assert.StartsWith("## Client --> Game Daemon from ann at ", lines(0))
        ' Each entry is one line of key, tab, " = " and value, and a blank line ends the dump. A
        ' table of Nothing throws ArgumentNullException.
        Assert.Equal("Turn" & vbTab & " = 1", lines(1))
        Assert.Equal("", lines(2))
        Assert.Throws(Of ArgumentNullException)(Function() TGDaemonHarness.Dump(Nothing, "x", "y"))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Form.Dispose()
        ' Deletes the copied dlls and the ini after each test.
        Directory.Delete(Folder, True)
        File.Delete(Ini)
    End Sub
End Class
