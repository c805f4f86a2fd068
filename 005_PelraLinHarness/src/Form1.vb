Imports System.ComponentModel
Imports System.Reflection

Imports EVDEFEN.Daemon

Partial Public Class Form1

#Region "Purely illustrative main form of this harness program which shows how to work with the various framework components"

    Private Harness As TGDaemonHarness
    Private ofd As New OpenFileDialog()

    Public Shared Sub Main()
        Application.Run(New Form1())
    End Sub

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    ' FORM LOAD:
    Private Sub frmMain_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' The name must match the embedded resource exactly. Otherwise GetManifestResourceStream
        ' returns Nothing and building the Icon fails.
        Dim myAssembly As Assembly = GetType(Form1).Assembly
        Icon = New Icon(myAssembly.GetManifestResourceStream("PelraLin.Harness.Daemon.ico"))
        Harness = New TGDaemonHarness(Me)
        Harness.Startup(Nothing)
    End Sub

    ' FORM CLOSE:
    Private Sub frmMain_Closing(ByVal sender As System.Object, ByVal e As CancelEventArgs) Handles MyBase.Closing
        ' We may not want to shutdown all game daemons when we close the harness for the user. 
        ' We may also consider perhaps asking the user about saving the state of each daemon in a seperate state
        ' Furthermore, you will need to consider the Game Daemon's Closing event, which you should handle and either cancel or not.
        ' Closing a game daemon will result in any associated games ending, as well as Users exiting their appropriate game.
        ' Make careful note of what you are closing, as invalid actions may lead to exceptions in our quest for bug free clients.

        Dim daemonData As DaemonData
        ' Every root node's Tag is assumed to be DaemonData. Any other Tag stops the loop with a
        ' cast error before Harness.Shutdown is reached.
        Dim treeNode As TreeNode
        For Each treeNode In TreeView1.Nodes
            daemonData = DirectCast(treeNode.Tag, DaemonData)
            daemonData.GameDaemon.Close()
        Next
        ' Reached only after every daemon listed in the tree has been asked to close.
        Harness.Shutdown()
    End Sub


    ' LOAD GAME DAEMONS
    Private Sub btnLoadGDClick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnLoadGD.Click
        ofd.Filter = "DLL files (*.dll)|*.dll"
        ofd.FilterIndex = 1
        ofd.Multiselect = True

        If ofd.ShowDialog() = DialogResult.OK Then
            Dim file As String
            ' Each selected file is loaded in turn, and cancelling the dialog loads nothing.
            For Each file In ofd.FileNames
                Harness.LoadAndStartGameDaemon(file)
            Next
        End If
    End Sub

    ' KILL GAME
    Private Sub btnKillGameClick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnKillGame.Click
        ' Matches only nodes exactly one level below a root. Roots are daemons and their children
        ' are games.
        If Not TreeView1.SelectedNode Is Nothing AndAlso Not TreeView1.SelectedNode.Parent Is Nothing AndAlso TreeView1.SelectedNode.Parent.Parent Is Nothing Then
            Dim daemonData As DaemonData = DirectCast(TreeView1.SelectedNode.Parent.Tag, DaemonData)
            ' Late-bound lookup, so the Tag must expose an Id convertible to Guid. VB name lookup
            ' ignores case, so id finds Id.
            Dim gameId As System.Guid = CType(TreeView1.SelectedNode.Tag.id, System.Guid)
            daemonData.GameDaemon.EndGame(gameId)
        End If
    End Sub

    ' PROHIBIT NEW GAMES
    Private Sub btnNoNewGamesClick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnNoNewGames.Click
        ' Acts only on a root (daemon) node. With a game node or no node selected, nothing
        ' happens.
        If Not TreeView1.SelectedNode Is Nothing AndAlso TreeView1.SelectedNode.Parent Is Nothing Then
            Dim daemonData As DaemonData = DirectCast(TreeView1.SelectedNode.Tag, DaemonData)
            daemonData.GameDaemon.AllowNewGames = False
        End If
    End Sub

    ' ALLOW NEW GAMES
    Private Sub btnAllowNewGamesClick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAllowNewGames.Click
        ' Same root-only rule as prohibiting new games.
        If Not TreeView1.SelectedNode Is Nothing AndAlso TreeView1.SelectedNode.Parent Is Nothing Then
            Dim daemonData As DaemonData = DirectCast(TreeView1.SelectedNode.Tag, DaemonData)
            daemonData.GameDaemon.AllowNewGames = True
        End If
    End Sub

    ' END ALL GAMES
    Private Sub btnEndAllGamesClick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnEndAllGames.Click
        If Not TreeView1.SelectedNode Is Nothing AndAlso TreeView1.SelectedNode.Parent Is Nothing Then
            Dim daemonData As DaemonData = DirectCast(TreeView1.SelectedNode.Tag, DaemonData)
            daemonData.GameDaemon.EndAllGames()
        End If
    End Sub

    ' CLOSE SELECTED GAME DAEMON
    Private Sub btnStopGameDaemonClick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnStopGameDaemon.Click
        ' Closes just the selected daemon, while the form's closing handler closes all of them.
        If Not TreeView1.SelectedNode Is Nothing AndAlso TreeView1.SelectedNode.Parent Is Nothing Then
            Dim daemonData As DaemonData = DirectCast(TreeView1.SelectedNode.Tag, DaemonData)
            daemonData.GameDaemon.Close()
        End If
    End Sub

    ' CLOSE PROGRAM
    Private Sub btnQuitClick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnQuit.Click
        Me.Close()
    End Sub

    ' SHOW TREEVIEW NODE DATA
    Private Sub TreeView1AfterSelect(ByVal sender As System.Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles TreeView1.AfterSelect
        If Not TreeView1.SelectedNode Is Nothing Then
            ' Late-bound read of the Tag's Text, so a node without a Tag makes this throw.
            Me.TextBox1.Text = CType(TreeView1.SelectedNode.Tag.text, String)
        End If
    End Sub

#End Region
End Class
