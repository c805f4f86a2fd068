' Hosts game daemon DLLs either in a Windows Forms window or as a service. Startup picks a DLL
' file or folder from a startup parameter, the process command line or, as a service, the
' configuration. LoadAndStartGameDaemon then reflects each DLL for a single GameDaemon type,
' creates it and subscribes to its events. Each event handler either logs in service mode or hands
' off through TreeView1.Invoke to a UI method that keeps a tree of daemon, game and player nodes.
' Those nodes are found by Guid through the Find functions, and their tags accumulate the text
' shown in TextBox1 for the selected node. Failures go through the "Server Suite Policy" exception
' policy, and in service mode Shutdown writes DaemonFilePath back to configuration.
Imports System.Configuration.Install
Imports System.Security.Permissions
Imports System.ServiceProcess
Imports System.Threading

Imports EVDEFEN.Daemon
Imports EVDEFEN.Base
Imports EVDEFEN.Base.ErrorManagement
Imports EVDEFEN.Base.Board
Imports EVDEFEN.Base.NativeMethods
Imports EVDEFEN.Base.Globalization

Imports System.Globalization
Imports System.Reflection
Imports System.IO
Imports System.Text

Imports Microsoft.Practices.EnterpriseLibrary.Configuration
Imports Microsoft.Practices.EnterpriseLibrary.ExceptionHandling

''' <summary>
''' One harness serves one parent form; DaemonFilePath is the state shared by Startup,
''' LoadConfiguration and SaveConfiguration.
''' </summary>
<Description(1, "This class loads, starts and runs game daemon Dlls.")> _
Public NotInheritable Class TGDaemonHarness

#Region "private variables"

    'Constants
    Const GameDaemonName As String = "GameDaemon"

    'local Assembly vars
    Private DaemonAssembly As Assembly
    ''' <summary>
    ''' Every UI update goes through this form's TreeView1, TextBox1 and Label1, and Startup sets
    ''' TextBox1's tab stops unconditionally, so it is needed even in service mode.
    ''' </summary>
    Private Parent As Form1
    ''' <summary>
    ''' Either a .dll file or a folder; written by Startup or LoadConfiguration, given a trailing
    ''' separator when it names a folder, and persisted by SaveConfiguration at shutdown.
    ''' </summary>
    Private DaemonFilePath As String
    ''' <summary>
    ''' Only the two-argument constructor sets this; the one-argument constructor leaves it False,
    ''' which selects the UI path in every handler.
    ''' </summary>
    Private IsServiceMode As Boolean

#End Region

#Region "public properties"

    <Description(0, "Returns a string which contains the name of this node server when it's running as a service.")> _
    Public Shared ReadOnly Property ServiceName() As String
        Get
            Return "TGDaemonHarnessService"
        End Get
    End Property

    <Description(0, "Returns a form, set in the constructor, which is the parent to this class.")> _
    Public ReadOnly Property ParentForm() As Form1
        Get
            Return Parent
        End Get
    End Property

    <Description(0, "Returns True if the Daemon Harness is running as an XP service, False otherwise.")> _
    Public ReadOnly Property IsRunningAsService() As Boolean
        Get
            Return IsServiceMode
        End Get
    End Property

    <Description(0, "Returns a string with the name of this file, used in debug messages.")> _
    Public Shared ReadOnly Property FileName() As String
        Get
            ' Prefix for the TGWriteLine messages written by this class.
            Return "clsDaemonHarness.vb"
        End Get
    End Property
#End Region

#Region "Constructor"

    ''' <summary>
    ''' Interactive constructor: IsServiceMode stays False, so no configuration handler is attached
    ''' and daemon events update the tree.
    ''' </summary>
    Public Sub New(ByVal formParent As Form1)
        Parent = formParent
        SetHandlers()
    End Sub

    Public Sub New(ByVal formParent As Form1, ByVal runAsService As Boolean)
        Parent = formParent
        IsServiceMode = runAsService
        SetHandlers()
    End Sub

    ''' <summary>
    ''' The configuration subscription here is paired with its removal in Shutdown, and both are
    ''' guarded by the same service flag.
    ''' </summary>
    Private Sub SetHandlers()
        If IsRunningAsService Then
            AddHandler ConfigurationManager.ConfigurationChanged, AddressOf OnConfigurationChanged
        End If

        ' Add a handlers to catch unhandled exceptions
        AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf OnUnhandledException
        ' Application.ThreadException receives exceptions raised on the Windows Forms UI thread,
        ' while AppDomain.UnhandledException covers the other threads.
        AddHandler Application.ThreadException, AddressOf OnGuiUnhandledException
    End Sub

#End Region

#Region "public methods"

    ''' <summary>
    ''' Resolution order: a non-empty parameters string wins, then a quoted DaemonFilePath token on
    ''' the process command line, then the configuration in service mode only. In interactive mode
    ''' with neither source, the method ends quietly with nothing loaded.
    ''' </summary>
    <Description(0, "This server will check the config file for a 'DaemonFilePath' setting. " & _
    "It will automatically load all of the game daemons DLLs that it finds in the " & _
    "specified folder.")> _
    Public Sub Startup(ByVal parameters As String)
        Dim sTemp As String
        sTemp = Nothing

        TGWriteLine(FileName & ": Starting server. . .")

        ' A single tab stop at 100 pixels lines up the key<TAB> = value lines written by Dump in
        ' the text box.
        Dim allTabs(0) As Integer
        allTabs(0) = 100
        Parent.TextBox1.SelectionTabs = allTabs

        'Note: Command line startup parameters take precedence over configuration settings.
        If Not parameters Is Nothing AndAlso parameters.Length > 0 Then
            TGWriteLine(FileName & ": Using service startup parameter")
            DaemonFilePath = parameters
        Else
            'Here we will see if the path is specified on the command line.  
            sTemp = GetPathFromCommandLine("DaemonFilePath", False, False)
            If sTemp Is Nothing Then
                ' not on the command line, then we can check the config
                ' file when we are running as a service.
                If IsRunningAsService Then
                    TGWriteLine(FileName & ": Using config file settings")
                    LoadConfiguration()
                End If
            Else
                TGWriteLine(FileName & ": Using command line parameter")
                DaemonFilePath = sTemp
            End If
        End If

        ' We now should know the path to the daemons directory, either from the command line, the 
        ' DaemonFilePath variable or the config file.
        If Not (DaemonFilePath Is Nothing) Then

            TGWriteLine(FileName & ": DaemonFilePath = '" & DaemonFilePath & "'")

            ' The user can load a single daemon file, or a directory.  
            If DaemonFilePath.ToLower(CultureInfo.InvariantCulture).EndsWith(".dll") Then
                ' It specified a file, make sure it exists
                If File.Exists(DaemonFilePath) Then
                    LoadAndStartGameDaemon(DaemonFilePath)
                Else
                    TGWriteLine(FileName & ": The file '" & DaemonFilePath & "' does not exist.")
                    MsgBox("Error: The folder '" & DaemonFilePath & "' does not exist.")
                End If
                ' A single-file path never falls through to folder scanning, whether or not the
                ' file loaded.
                Exit Sub
            End If
            ' Appending the separator changes the stored field, so C:\Games\D becomes C:\Games\D\,
            ' and that form is what SaveConfiguration later writes.
            If Not DaemonFilePath.EndsWith(Path.DirectorySeparatorChar) Then DaemonFilePath += Path.DirectorySeparatorChar
            If Directory.Exists(DaemonFilePath) Then
                Dim i As Integer
                Dim FileNames As String()
                Dim daemonFile As String

                ' find the relevant game daemons in the specified directory. 
                FileNames = Directory.GetFiles(DaemonFilePath)

                ' find all of the gameDaemons that have DLLs here
                For i = 0 To FileNames.Length - 1
                    daemonFile = FileNames(i)
                    ' In interactive mode a load exception is rethrown by LoadAndStartGameDaemon
                    ' and ends this loop; in service mode it is only logged and the loop moves on
                    ' to the next DLL.
                    If daemonFile.ToLower(CultureInfo.InvariantCulture).EndsWith(".dll") Then LoadAndStartGameDaemon(daemonFile)
                Next

            Else
                TGWriteLine(FileName & ": The folder '" & DaemonFilePath & "' does not exist.")
                MsgBox("Error: The folder '" & DaemonFilePath & "' does not exist.")
            End If

        Else
            ' Interactive mode with no path is not reported as an error; only the service shows a
            ' message.
            If IsRunningAsService Then
                TGWriteLine(FileName & ": Command line settings not found either, now there's a problem.")
                MsgBox("Error: You must specify a folder to load game daemons from.")
            End If
        End If

    End Sub

    <Description(0, "Automatically load a new or updated game daemon.")> _
    Private Sub AutoLoadDaemons(ByVal daemonPath As String)
        ' Create a new FileSystemWatcher and set its properties.
        Dim Watcher As New FileSystemWatcher(daemonPath, "*.dll")
        Watcher.NotifyFilter = (NotifyFilters.FileName Or NotifyFilters.LastWrite)

        ' Add event handlers.  
        AddHandler Watcher.Changed, AddressOf OnChanged
        AddHandler Watcher.Created, AddressOf OnChanged
        AddHandler Watcher.Deleted, AddressOf OnChanged
        AddHandler Watcher.Renamed, AddressOf OnRenamed

        ' Begin watching.
        Watcher.EnableRaisingEvents = True

    End Sub

    <Description(0, "Properly closes down the the daemon harness.")> _
    Public Sub Shutdown()
        TGWriteLine(FileName & ": Shutting down server. . .")
        If (IsRunningAsService) Then
            RemoveHandler ConfigurationManager.ConfigurationChanged, AddressOf OnConfigurationChanged
            SaveConfiguration()
        End If
        TGWriteLine(FileName & ": Server shutdown complete.")
    End Sub

    <Description(0, "Loads and starts up the specified game daemon.")> _
    Public Sub LoadAndStartGameDaemon(ByVal daemonFileName As String)
        TGWriteLine(FileName & ": Attempting to load '" & daemonFileName & "'")

        Try

            ' The field is overwritten on each call, so it holds only the most recently loaded
            ' assembly.
            DaemonAssembly = Assembly.LoadFrom(daemonFileName)

            Dim sb As New StringBuilder("Loaded modules: " & Environment.NewLine)
            Dim m As [Module]
            For Each m In DaemonAssembly.GetLoadedModules()
                sb.Append("    " & m.Name & Environment.NewLine)

                Dim types() As Type
                Dim t As Type
                Dim daemon As IGameDaemon
                Dim tmpGameDaemon As Object

                ' With FilterTypeNameIgnoreCase and no trailing asterisk the criteria is an exact,
                ' case-insensitive match on the simple type name, so a type of that name in any
                ' namespace counts.
                types = m.FindTypes([Module].FilterTypeNameIgnoreCase, GameDaemonName)
                If types.Length = 0 Then
                    sb.Append("        GameDaemon not found." & Environment.NewLine)
                    ' TextBox1 is replaced, not appended to, so after a folder load it shows only
                    ' the report of the last module processed.
                    Parent.TextBox1.Text = sb.ToString()
                    TGWriteLine(FileName & ": " & sb.ToString())
                ElseIf types.Length > 1 Then
                    sb.Append("        more than one instance of GameDaemon found." & Environment.NewLine)
                    Parent.TextBox1.Text = sb.ToString()
                    TGWriteLine(FileName & ": " & sb.ToString())
                Else
                    t = types(0)
                    sb.Append("        " & t.Name & " found." & Environment.NewLine)
                    Parent.TextBox1.Text = sb.ToString()
                    TGWriteLine(FileName & ": " & sb.ToString())

                    Try

                        ' Tricky stuff here since we are using INSTANCES of the 
                        ' IGameDaemon interface which has 2 or 3 shared properties, 
                        ' but these properties would not change between instances. 
                        ' So we have to create an instance to grab it's ID, and 
                        ' THEN we can grab it's channel.   
                        Dim ci As ConstructorInfo
                        ' GetConstructor returns Nothing when there is no public parameterless
                        ' constructor; the Invoke that follows then fails, and the outer handler
                        ' reports that failure.
                        ci = types(0).GetConstructor(Type.EmptyTypes)
                        tmpGameDaemon = ci.Invoke(Nothing)
                        ' The instance is needed to read Channel and Id, which label the tree node
                        ' and key every later lookup.
                        daemon = CType(tmpGameDaemon, IGameDaemon)
                    Catch e As InvalidCastException
                        sb.Append("The GameDaemon '" & daemonFileName & "' of type '" & tmpGameDaemon.GetType().ToString() & "' must implement the IGameDaemon interface.")
                    End Try

                    TGWriteLine(FileName & ": " & sb.ToString())

                    If Not (daemon Is Nothing) Then

                        ' The node text is the channel, a dash and the daemon Guid. The DaemonData
                        ' tag carries the report text and the Id that FindDaemonNode matches.
                        Dim DaemonNode As TreeNode = Parent.TreeView1.Nodes.Add( _
                        daemon.Channel + " - " + daemon.Id.ToString())
                        Dim DaemonData As New DaemonData(sb.ToString, daemon.Id, daemon)
                        DaemonNode.Tag = DaemonData

                        ' Setup the event handlers
                        AddHandler daemon.GameEndedEvent, AddressOf GameEndedHandler
                        AddHandler daemon.GameStartedEvent, AddressOf GameStartedHandler
                        AddHandler daemon.PlayerJoinedEvent, AddressOf PlayerJoinedHandler
                        AddHandler daemon.PlayerLeftEvent, AddressOf PlayerLeftHandler
                        AddHandler daemon.MsgIntoDaemonEvent, AddressOf MessageInHandler
                        AddHandler daemon.MsgOutOfDaemonEvent, AddressOf MessageOutHandler
                        AddHandler daemon.DiagnosticMsgEvent, AddressOf DiagnosticMessageHandler

                        ' The UI handlers refresh TextBox1 only for the selected node, so
                        ' selecting the new node makes this daemon's text updates visible at once.
                        Parent.TreeView1.SelectedNode = DaemonNode

                        'Determine if the Daemon is running in TestHarnessMode. If so, add it's status to the testbox.
                        daemon.Initialize()
                        ' Runs after Initialize and after the node is tagged, because it appends
                        ' its mode line to that node's text.
                        CheckForTestHarnessMode(daemon.Channel, daemon.Id)
                        Parent.Label1.Text = t.Module.Name & " [" & daemon.Channel & "]"
                    End If

                End If
            Next

        Catch e As Exception
            Dim Message As String = FileName & ": Exception LoadAndStartGameDaemon " & e.ToString

            TGWriteLine(Message)

            ' In service mode the exception is logged and not propagated, so Startup's folder loop
            ' continues; interactively it is shown in a message box and rethrown to the caller.
            If IsRunningAsService Then
                Dim rethrow As Boolean
                If rethrow Then
                    Throw
                End If
            Else
                MsgBox(Message)
                Throw
            End If
        End Try
    End Sub
#End Region

#Region "private methods"

    ''' <summary>
    ''' Only Changed events act: the path is lowercased and passed to LoadAndStartGameDaemon, which
    ''' adds another root node for the reloaded daemon. Created, renamed and deleted files produce
    ''' only the log line.
    ''' </summary>
    Private Sub OnChanged(ByVal source As Object, ByVal e As FileSystemEventArgs)
        ' Specify what is done when a file is changed, created, or deleted.
        TGWriteLine(FileName & ": " & "File '" & e.FullPath + "' changed type= " & e.ChangeType)

        Select Case e.ChangeType
            Case WatcherChangeTypes.Changed
                LoadAndStartGameDaemon(e.FullPath.ToLower(CultureInfo.InvariantCulture))
            Case WatcherChangeTypes.Created, WatcherChangeTypes.Renamed
            Case WatcherChangeTypes.Deleted
        End Select
    End Sub

    ''' <summary>
    ''' Logs the rename; the Renamed case itself performs no action.
    ''' </summary>
    Private Sub OnRenamed(ByVal source As Object, ByVal e As RenamedEventArgs)
        ' Specify what is done when a file is renamed.
        TGWriteLine(FileName & ": " & "File ", e.OldFullPath + " renamed to " + e.FullPath)

        Select Case e.ChangeType
            Case WatcherChangeTypes.Renamed
        End Select
    End Sub

    ''' <summary>
    ''' Reads the ServerSettings section into DaemonFilePath. On failure the field keeps its prior
    ''' value, Nothing on a first Startup, unless the exception policy asks for a rethrow.
    ''' </summary>
    Private Sub LoadConfiguration()

        Try
            ' Attempt to read the configuration. 
            Dim settings As ServerSettingsData
            settings = CType(ConfigurationManager.GetConfiguration("ServerSettings"), ServerSettingsData)
            TGWriteLine(FileName & ": " & settings.ToString())

            DaemonFilePath = settings.DaemonFilePath

        Catch ex As Exception
            ' If the config file is missing or corrupt we don't want to prevent 
            ' the harness or the services from running, so we will just use default 
            ' settings. The harness and service in the same folder will both be 
            ' looking to the same config file, so if this one is corrupted, the other
            ' one will also see it as corrupted.

            TGWriteLine(FileName & ": Config file or libraries not found, using default server settings." & Environment.NewLine & ex.Message)
            Dim rethrow As Boolean
            ' HandleException returns True when the named policy, defined in configuration, wants
            ' the caller to rethrow.
            rethrow = ExceptionPolicy.HandleException(ex, "Server Suite Policy")
            If rethrow Then
                Throw
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Writes DaemonFilePath, which may be Nothing, back as the ServerSettings section; only
    ''' Shutdown calls this, and only in service mode.
    ''' </summary>
    Private Sub SaveConfiguration()

        Try
            ' Write the current configuration 
            Dim settings As New ServerSettingsData(DaemonFilePath)
            ConfigurationManager.WriteConfiguration("ServerSettings", settings)

        Catch ex As Exception
            ' If servers can't write to the config file then that's a critical error.  
            ' At the very least, one of the servers will not be able to shut down cleanly. 
            TGWriteLine(FileName & ": Failed to save server settings." & Environment.NewLine & ex.Message)
            Dim rethrow As Boolean
            rethrow = ExceptionPolicy.HandleException(ex, "Server Suite Policy")
            If rethrow Then
                Throw
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Changes on disk have no effect on the running harness; the path is read only during Startup.
    ''' </summary>
    Private Sub OnConfigurationChanged(ByVal sender As Object, ByVal e As ConfigurationChangedEventArgs)
        ' The configuration has changed on disk.
    End Sub

    Private Shared Sub OnUnhandledException(ByVal sender As Object, ByVal e As UnhandledExceptionEventArgs)
        ' ExceptionObject is typed Object, and this conversion assumes the thrown object is an
        ' Exception.
        HandleUnhandledException(CType(e.ExceptionObject, Exception))
    End Sub

    Private Shared Sub OnGuiUnhandledException(ByVal sender As Object, ByVal e As ThreadExceptionEventArgs)
        HandleUnhandledException(e.Exception)
    End Sub

    ''' <summary>
    ''' The policy result decides whether the application exits. If the policy call itself fails,
    ''' the user sees a message box, Application.Exit is requested, and the policy's exception is
    ''' rethrown from this handler.
    ''' </summary>
    Private Shared Sub HandleUnhandledException(ByVal e As Exception)
        Try
            ' The HandleException call can throw an exception according
            ' to the current policy. To avoid a recursion we add a try 
            ' catch that displays an appropriate message to the user.

            TGWriteLine("clsTGDaemonHarness.vb: HandleUnhandledException " + e.Message _
                        + Environment.NewLine + e.StackTrace)
            Dim exitNow As Boolean = ExceptionPolicy.HandleException(e, "Server Suite Policy")
            If exitNow Then Application.Exit()

        Catch
            ' Zero selects no special MessageBoxOptions.
            Const options As MessageBoxOptions = 0
            Dim errorText As String = _
                 "An unexpected exception occurred while calling HandleException " + _
                 "with policy 'Server Suite Policy'. "
            errorText += "Please check the event log for details about the exception." _
                       + Environment.NewLine + Environment.NewLine
            MessageBox.Show(errorText, "PelraLin Error", _
                 MessageBoxButtons.OK, MessageBoxIcon.Error, _
                 MessageBoxDefaultButton.Button1, options)
            Application.Exit()
            Throw
        End Try
    End Sub

    ' Finds the DaemonNode of the daemon passed in
    Private Function FindDaemonNode(ByVal daemonId As Guid) As TreeNode
        For Each node As TreeNode In Parent.TreeView1.Nodes
            If Not node.Tag Is Nothing Then
                Dim DaemonNodeId As Guid = CType(node.Tag.id, Guid)
                If DaemonNodeId.Equals(daemonId) Then Return node
            End If
        Next
        Return Nothing
    End Function

    ' Finds the GameNode of the daemon passed in
    Private Shared Function FindGameNode(ByVal daemonNode As TreeNode, ByVal gameId As Guid) As TreeNode
        For Each node As TreeNode In daemonNode.Nodes
            If Not node.Tag Is Nothing Then
                Dim GameNodeId As Guid = CType(node.Tag.id, Guid)
                If GameNodeId.Equals(gameId) Then Return node
            End If
        Next
        Return Nothing
    End Function

    ' Finds the personNode of the daemon passed in
    Private Shared Function FindPersonNode(ByVal gameNode As TreeNode, ByVal personId As Guid) As TreeNode
        For Each node As TreeNode In gameNode.Nodes
            If Not node.Tag Is Nothing Then
                Dim PersonNodeId As Guid = CType(node.Tag.id, Guid)
                If PersonNodeId.Equals(personId) Then Return node
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' In service mode the text goes to the trace log; otherwise it is appended to the daemon node
    ''' through UIDiagnosticMessageHandler on the tree's UI thread.
    ''' </summary>
    Private Sub DiagnosticMessageHandler(ByVal sender As Object, ByVal e As GameDaemonMsgEventArgs)
        Dim daemon As IGameDaemon = CType(sender, IGameDaemon)

        Try
            If IsRunningAsService Then
                TGWriteLine(FileName & ": " & daemon.Channel + ": " & e.Text & " Id: " & daemon.Id.ToString())
            Else
                ' Invoke blocks the daemon's thread until the UI thread has run the update.
                Parent.TreeView1.Invoke( _
                New DiagnosticMessageDelegate(AddressOf UIDiagnosticMessageHandler), New Object() {daemon, e.Text})
            End If
        Catch exc As Exception
            ' This is the failure pattern shared by all the handlers. Service mode defers to the
            ' exception policy, while interactive mode shows the message and rethrows into the
            ' daemon code that raised the event.
            Dim Message As String = FileName & ": Exception DiagnosticMessageHandler " & exc.ToString
            TGWriteLine(Message)
            If IsRunningAsService Then
                Dim rethrow As Boolean
                rethrow = ExceptionPolicy.HandleException(exc, "Server Suite Policy")
                If rethrow Then
                    Throw
                End If
            Else
                MsgBox(Message)
                Throw
            End If
        End Try
    End Sub

    ''' <summary>
    ''' In service mode the start goes to the event log; interactively UIGameStartedHandler adds a
    ''' game node under the daemon's node.
    ''' </summary>
    Private Sub GameStartedHandler(ByVal sender As Object, ByVal e As GameDaemonEventArgs)
        Dim daemon As IGameDaemon = CType(sender, IGameDaemon)

        Try
            If IsRunningAsService Then
                Log.GameStatusToEventLog("A new game of " + daemon.Channel + " has started!", daemon.Id.ToString())
            Else
                Parent.TreeView1.Invoke( _
                 New GameDaemonEventDelegate(AddressOf UIGameStartedHandler), New Object() {sender, e})
            End If
        Catch exc As Exception
            Dim Message As String = FileName & ": Exception GameStartedHandler " & exc.ToString
            TGWriteLine(Message)
            If IsRunningAsService Then
                Dim rethrow As Boolean
                rethrow = ExceptionPolicy.HandleException(exc, "Server Suite Policy")
                If rethrow Then
                    Throw
                End If
            Else
                MsgBox(Message)
                Throw
            End If
        End Try
    End Sub

    Private Sub GameEndedHandler(ByVal sender As Object, ByVal e As GameDaemonEventArgs)
        Dim daemon As IGameDaemon = CType(sender, IGameDaemon)

        Try
            If IsRunningAsService Then
                Log.GameStatusToEventLog("The game of " + daemon.Channel + " has ended!", daemon.Id.ToString())
            Else
                Parent.TreeView1.Invoke(New GameDaemonEventDelegate(AddressOf UIGameEndedHandler), New Object() {sender, e})
            End If
        Catch exc As Exception
            Dim Message As String = FileName & ": Exception GameEndedHandler " & exc.ToString
            TGWriteLine(Message)
            If IsRunningAsService Then
                Dim rethrow As Boolean
                rethrow = ExceptionPolicy.HandleException(exc, "Server Suite Policy")
                If rethrow Then
                    Throw
                End If
            Else
                MsgBox(Message)
                Throw
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Interactively a player node is added under the game node, which must already exist from a
    ''' GameStarted event or the join is dropped.
    ''' </summary>
    Private Sub PlayerJoinedHandler(ByVal sender As Object, ByVal e As GameDaemonEventArgs)
        Dim daemon As IGameDaemon = CType(sender, IGameDaemon)
        Dim culture As CultureInfo = Thread.CurrentThread.CurrentUICulture

        Try
            If IsRunningAsService Then
                Log.GameStatusToEventLog("Player '" & e.PlayerNick & "' (" & e.PlayerNumber.ToString(culture) & ") has joined the game of " + daemon.Channel, daemon.Id.ToString())
            Else
                Parent.TreeView1.Invoke(New GameDaemonEventDelegate(AddressOf UIPlayerJoinedHandler), New Object() {sender, e})
            End If
        Catch exc As Exception
            Dim Message As String = FileName & ": Exception PlayerJoinedHandler " & exc.ToString
            TGWriteLine(Message)
            If IsRunningAsService Then
                Dim rethrow As Boolean
                rethrow = ExceptionPolicy.HandleException(exc, "Server Suite Policy")
                If rethrow Then
                    Throw
                End If
            Else
                MsgBox(Message)
                Throw
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Interactively the player's node, matched by PlayerGuid, is removed, and the leave is
    ''' recorded on the game node.
    ''' </summary>
    Private Sub PlayerLeftHandler(ByVal sender As Object, ByVal e As GameDaemonEventArgs)
        Dim daemon As IGameDaemon = CType(sender, IGameDaemon)
        Dim culture As CultureInfo = Thread.CurrentThread.CurrentUICulture

        Try
            If IsRunningAsService Then
                Log.GameStatusToEventLog("Player '" & e.PlayerNick & "' (" & e.PlayerNumber.ToString(culture) & ") has left the game of " + daemon.Channel, daemon.Id.ToString())
            Else
                Parent.TreeView1.Invoke(New GameDaemonEventDelegate(AddressOf UIPlayerLeftHandler), New Object() {sender, e})
            End If
        Catch exc As Exception
            Dim Message As String = FileName & ": Exception PlayerLeftHandler " & exc.ToString
            TGWriteLine(Message)
            If IsRunningAsService Then
                Dim rethrow As Boolean
                rethrow = ExceptionPolicy.HandleException(exc, "Server Suite Policy")
                If rethrow Then
                    Throw
                End If
            Else
                MsgBox(Message)
                Throw
            End If
        End Try
    End Sub

    Private Sub MessageInHandler(ByVal sender As Object, ByVal e As GameDaemonMsgEventArgs)
        ' In selects the to-daemon wording when UIMessageHandler indexes DirectionString.
        Const direction As MsgDirection = MsgDirection.In
        Dim daemon As IGameDaemon = CType(sender, IGameDaemon)
        Dim daemonId As Guid = daemon.Id
        Dim groupId As Guid = e.GroupId
        Dim message As Hashtable = e.Msg
        Dim player As Integer = e.PlayerNumber
        Dim culture As CultureInfo = Thread.CurrentThread.CurrentUICulture

        Try
            If IsRunningAsService Then
                ' The in-message service log records only the player number and channel, not the
                ' message contents.
                Log.GameMessageToEventLog(player.ToString(culture) & " --> " + daemon.Channel, daemonId.ToString())
            Else

                ' Make the UI thread do the UI update, otherwise when the DB connection 
                ' is synchronous that synchronous call will be waiting for the UI 
                ' to return, but the UI will be waiting for this method to return, 
                ' while we try to update the UI. 
                Parent.TreeView1.Invoke( _
                        New MessageHandlerDelegate(AddressOf UIMessageHandler), New Object() {daemonId, groupId, message, direction, player})

            End If
        Catch exc As Exception
            Dim errorMessage As String = FileName & ": Exception MessageInHandler " & exc.ToString
            TGWriteLine(errorMessage)
            If IsRunningAsService Then
                Dim rethrow As Boolean
                rethrow = ExceptionPolicy.HandleException(exc, "Server Suite Policy")
                If rethrow Then
                    Throw
                End If
            Else
                MsgBox(errorMessage)
                Throw
            End If
        End Try
    End Sub

    Private Sub MessageOutHandler(ByVal sender As Object, ByVal e As GameDaemonMsgEventArgs)
        Const direction As MsgDirection = MsgDirection.Out
        Dim daemon As IGameDaemon = CType(sender, IGameDaemon)
        Dim daemonId As Guid = CType(sender.Id, Guid)
        Dim groupId As Guid = e.GroupId
        Dim message As Hashtable = e.Msg
        Dim player As Integer = e.PlayerNumber
        Dim culture As CultureInfo = Thread.CurrentThread.CurrentUICulture

        Try
            If IsRunningAsService Then
                ' Unlike MessageInHandler, the service log here also receives the message
                ' Hashtable.
                Log.GameMessageToEventLog(player.ToString(culture) & " <-- " + daemon.Channel, daemonId.ToString(), message)
            Else
                Parent.TreeView1.Invoke( _
                        New MessageHandlerDelegate(AddressOf UIMessageHandler), New Object() {daemonId, groupId, message, direction, player})
            End If
        Catch exc As Exception
            Dim errorMessage As String = FileName & ": Exception MessageOutHandler " & exc.ToString
            TGWriteLine(errorMessage)
            If IsRunningAsService Then
                Dim rethrow As Boolean
                rethrow = ExceptionPolicy.HandleException(exc, "Server Suite Policy")
                If rethrow Then
                    Throw
                End If
            Else
                MsgBox(errorMessage)
                Throw
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Appends the text to the daemon node's tag with no separator or line break and refreshes
    ''' TextBox1 only when that node is selected. Text for a daemon with no node is dropped.
    ''' </summary>
    Private Sub UIDiagnosticMessageHandler(ByVal gameDaemon As IGameDaemon, ByVal text As String)
        Dim daemonNode As TreeNode = FindDaemonNode(gameDaemon.Id)
        If Not (daemonNode Is Nothing) Then
            ' There is a daemon tied to this node, so find it's NodeData 
            Dim nodeInfo As NodeData = CType(daemonNode.Tag, NodeData)
            nodeInfo.Text += text
            If Parent.TreeView1.SelectedNode Is daemonNode Then
                Parent.TextBox1.Text = nodeInfo.Text
                TGWriteLine(FileName & ": " & nodeInfo.Text)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Appends one Dump block to the game node's text, naming the player by searching the
    ''' PersonData tags for a matching PlayerNumber, then trims the text to at most 4000 characters.
    ''' Messages for an unknown daemon or game are dropped.
    ''' </summary>
    Private Sub UIMessageHandler(ByVal daemonId As Guid, ByVal groupId As Guid, ByVal msg As Hashtable, ByVal Direction As MsgDirection, ByVal player As Integer)
        Dim playerName As String

        Try
            ' Indexed by MsgDirection: In (0) gives the to-daemon wording and Out (1) the
            ' from-daemon wording.
            Dim DirectionString As String() = New String() {"Client --> Game Daemon from ", "Client <-- Game Daemon to "}

            Dim daemonNode As TreeNode = FindDaemonNode(daemonId)
            If Not (daemonNode Is Nothing) Then
                ' There is a daemon tied to this node, so find the Game node in it. 
                Dim gameNode As TreeNode = FindGameNode(daemonNode, groupId)
                If Not (gameNode Is Nothing) Then
                    ' get a person's name for this game
                    Dim nodeInfo As NodeData = CType(gameNode.Tag, NodeData)

                    ' retrieve the PlayerNick if we can
                    If player = -1 Then
                        playerName = "all Players"
                    Else
                        For Each PersonNode As TreeNode In gameNode.Nodes
                            Dim p As PersonData = CType(PersonNode.Tag, PersonData)
                            If Not (p Is Nothing) AndAlso p.PlayerNumber = player Then
                                playerName = p.PlayerNick
                                Exit For
                            End If
                        Next
                    End If

                    ' This is also reached when no child node has a matching PlayerNumber.
                    If playerName Is Nothing Then
                        playerName = "unknown player"
                    End If

                    nodeInfo.Text += Dump(msg, DirectionString(Direction), playerName) + Environment.NewLine

                    ' Limit the amount of text in the text box at any given time. With no further
                    ' "##", the newest entry alone is too long, and its end is kept.
                    While nodeInfo.Text.Length > 4000
                        nodeInfo.Text = nodeInfo.Text.Substring(2)
                        nodeInfo.Text = nodeInfo.Text.Substring(Math.Max(0, nodeInfo.Text.IndexOf("##")))
                    End While

                    If Parent.TreeView1.SelectedNode Is gameNode Then
                        ' Tag.text is late bound and reads the same NodeData text just updated.
                        Parent.TextBox1.Text = Parent.TreeView1.SelectedNode.Tag.text
                        TGWriteLine(FileName + ": " + Parent.TreeView1.SelectedNode.Tag.text)
                    End If
                End If
            End If
        Catch exc As Exception
            Dim Message As String = FileName & ": Exception UIMessageHandler " & exc.ToString
            TGWriteLine(Message)
            If IsRunningAsService Then
                Dim rethrow As Boolean
                rethrow = ExceptionPolicy.HandleException(exc, "Server Suite Policy")
                If rethrow Then
                    Throw
                End If
            Else
                MsgBox(Message)
                Throw
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Adds a child node labelled with the nick, whose PersonData holds a multi-line summary plus
    ''' the Guid, nick and number used in later lookups. The game node gets only a one-line join
    ''' note. A repeated join adds a second node for the same player.
    ''' </summary>
    Private Sub UIPlayerJoinedHandler(ByVal sender As Object, ByVal e As GameDaemonEventArgs)
        Dim daemon As IGameDaemon = CType(sender, IGameDaemon)
        Dim culture As CultureInfo = Thread.CurrentThread.CurrentUICulture
        Dim daemonNode As TreeNode = FindDaemonNode(daemon.Id)
        If Not (daemonNode Is Nothing) Then
            Dim gameNode As TreeNode = FindGameNode(daemonNode, e.GroupId)
            If Not (gameNode Is Nothing) Then
                Dim personNode As TreeNode = gameNode.Nodes.Add(e.PlayerNick)

                ' Create a new PersonData object with the person's information
                Dim personInfo As New PersonData(e.PlayerNick & " joined: " & Now.ToString(culture) & Environment.NewLine & "    Player number " & _
                 e.PlayerNumber.ToString(culture) & Environment.NewLine & "    Guid: " & _
                 e.PlayerGuid.ToString() & Environment.NewLine, e.PlayerGuid, e.PlayerNick, e.PlayerNumber)
                personNode.Tag = personInfo

                ' Write a log message for the game node 
                Dim gameNodeData As NodeData = CType(gameNode.Tag, NodeData)
                gameNodeData.Text += "Player Joined: " & e.PlayerGuid.ToString() & Environment.NewLine

                If Parent.TreeView1.SelectedNode Is gameNode Then
                    Parent.TextBox1.Text = Parent.TreeView1.SelectedNode.Tag.text
                    TGWriteLine(FileName + ": " + Parent.TreeView1.SelectedNode.Tag.text)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Only the first person node whose tag id matches PlayerGuid is removed; a missing node is
    ''' recorded in the text rather than raised.
    ''' </summary>
    Private Sub UIPlayerLeftHandler(ByVal sender As Object, ByVal e As GameDaemonEventArgs)
        Dim daemon As IGameDaemon = CType(sender, IGameDaemon)
        Dim culture As CultureInfo = Thread.CurrentThread.CurrentUICulture
        Dim daemonNode As TreeNode = FindDaemonNode(daemon.Id)
        If Not (daemonNode Is Nothing) Then
            Dim gameNode As TreeNode = FindGameNode(daemonNode, e.GroupId)
            If Not (gameNode Is Nothing) Then
                Dim personNode As TreeNode = FindPersonNode(gameNode, e.PlayerGuid)
                Dim nodeInfo As NodeData = CType(gameNode.Tag, NodeData)
                If Not (personNode Is Nothing) Then
                    personNode.Remove()
                    nodeInfo.Text += "Player Left: " & e.PlayerGuid.ToString() & Environment.NewLine
                Else
                    nodeInfo.Text += "Leaving Player could not be found: " & e.PlayerGuid.ToString() & Environment.NewLine
                End If
                If Parent.TreeView1.SelectedNode Is gameNode Then
                    Parent.TextBox1.Text = Parent.TreeView1.SelectedNode.Tag.text
                    TGWriteLine(FileName + ": " + Parent.TreeView1.SelectedNode.Tag.text)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Removing the game node also removes its player nodes. The daemon node records the end even
    ''' when no game node matched, so an unknown GroupId still leaves a line.
    ''' </summary>
    Private Sub UIGameEndedHandler(ByVal sender As Object, ByVal e As GameDaemonEventArgs)
        Dim daemon As IGameDaemon = CType(sender, IGameDaemon)
        Dim daemonNode As TreeNode = FindDaemonNode(daemon.Id)
        If Not (daemonNode Is Nothing) Then
            Dim gameNode As TreeNode = FindGameNode(daemonNode, e.GroupId)
            If Not (gameNode Is Nothing) Then
                gameNode.Remove()
            End If
            Dim nodeInfo As NodeData = CType(daemonNode.Tag, NodeData)
            Dim culture As CultureInfo = Thread.CurrentThread.CurrentUICulture
            nodeInfo.Text += "Game Ended: " & Now.ToString(culture) & Environment.NewLine

            If Parent.TreeView1.SelectedNode Is daemonNode Then
                Parent.TextBox1.Text = Parent.TreeView1.SelectedNode.Tag.text
                TGWriteLine(FileName + ": " + Parent.TreeView1.SelectedNode.Tag.text)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Creates a game node labelled with the GroupId text and tags it with a NodeData whose Id is
    ''' that GroupId, which is what FindGameNode matches. The start time is written to both the new
    ''' game node and the daemon node.
    ''' </summary>
    Private Sub UIGameStartedHandler(ByVal sender As Object, ByVal e As GameDaemonEventArgs)
        Dim daemon As IGameDaemon = CType(sender, IGameDaemon)
        Dim daemonNode As TreeNode = FindDaemonNode(daemon.Id)
        If Not (daemonNode Is Nothing) Then
            Dim groupTextId As String = e.GroupId.ToString()
            If groupTextId Is Nothing Then
                groupTextId = "Problem GroupID"
            End If
            Dim gameNode As TreeNode = daemonNode.Nodes.Add(groupTextId)
            Dim nodeInfo As New NodeData
            Dim culture As CultureInfo = Thread.CurrentThread.CurrentUICulture

            nodeInfo.Text = "Game Started: " & Now.ToString(culture) & Environment.NewLine
            nodeInfo.Id = e.GroupId
            gameNode.Tag = nodeInfo
            ' nodeInfo is reused to refer to the daemon node's tag; the game node keeps its own
            ' NodeData.
            nodeInfo = CType(daemonNode.Tag, NodeData)

            nodeInfo.Text = nodeInfo.Text & "Game Started: " & Now.ToString(culture) + Environment.NewLine

            If Parent.TreeView1.SelectedNode Is daemonNode Then
                Parent.TextBox1.Text = Parent.TreeView1.SelectedNode.Tag.text
                TGWriteLine(FileName + ": " + Parent.TreeView1.SelectedNode.Tag.text)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns the quoted value after Token (found without regard to case) in the whole command
    ''' line, as typed. Example: harness.exe DaemonFilePath="C:\Games\D" gives C:\Games\D. An
    ''' unquoted value shows an error, exits the application and returns Nothing.
    ''' </summary>
    Private Shared Function GetPathFromCommandLine(ByVal Token As String, ByVal bAllowDefault As Boolean, ByVal bPathOnly As Boolean) As String
        ' The token is lowercased and searched for in a lowercased copy of the command line. Only
        ' the first occurrence counts, wherever it appears, including inside the program's own
        ' path.
        Token = Token.ToLower(CultureInfo.InvariantCulture)
        Dim sTemp As String

        'See if path was part of command line
        If Environment.CommandLine.ToLower(CultureInfo.InvariantCulture).IndexOf(Token) >= 0 Then
            sTemp = Environment.CommandLine.ToLower(CultureInfo.InvariantCulture)
            ' The value is cut from the original command line, so the path keeps its case.
            ' Example: a tail of = "C:\Games\D" -x is trimmed, the equals sign and the first quote
            ' are removed, and the cut at the next quote leaves C:\Games\D.
            sTemp = Environment.CommandLine.Substring(sTemp.IndexOf(Token) + Token.Length)
            sTemp = sTemp.Trim
            ' now we have the path, or possibly "command line is"=C:\games or something
            If sTemp.StartsWith("=") Then
                sTemp = sTemp.Substring(1)
                sTemp = sTemp.Trim()
            End If
            If sTemp.StartsWith("""") Then
                sTemp = sTemp.Substring(1)
                sTemp = sTemp.Trim()
                ' now, we should have the path or something like"C:\games" games="here instead
                ' only take up to first double quote
                If sTemp.IndexOf("""") >= 0 Then
                    sTemp = sTemp.Substring(0, sTemp.IndexOf(""""))
                Else
                    MsgBox("Invalid " & Token & " path: Missing double quote ("") on end of path")
                    Application.Exit()
                    Return Nothing
                End If
            Else
                MsgBox("Invalid " & Token & " path: Path must be surrounded by double quotes ("")")
                Application.Exit()
                Return Nothing
            End If
        ElseIf bAllowDefault Then
            sTemp = Application.StartupPath.Trim
        Else
            Return Nothing
        End If
        ' With bPathOnly a trailing backslash is added, so C:\Games\D becomes C:\Games\D\;
        ' otherwise the value is returned as found.
        If sTemp.EndsWith("\") = False Then
            If bPathOnly Then sTemp += "\"
        End If
        TGWriteLine("clsDaemonHarness.vb: Returning command line path '" & sTemp & "'")
        Return sTemp
    End Function

    ''' <summary>
    ''' Reads NumPlayers from an .ini file named after the channel, first in the local user profile
    ''' folder and otherwise in the startup folder. A value of 0 or more means test-harness mode;
    ''' the default -1 means production.
    ''' </summary>
    Private Sub CheckForTestHarnessMode(ByVal ChannelName As String, ByVal DaemonId As Guid)
        Dim sPath As String
        Dim iniFile As FileInfo


        sPath = GetLocalUserProfilePath() & ChannelName & ".ini"
        iniFile = New FileInfo(sPath)

        ' if it's not there, look around
        If Not iniFile.Exists Then
            ' Look for it in the EXE path
            sPath = Application.StartupPath & "\" & ChannelName & ".ini"
        End If


        Dim sNumPlayers As String = Nothing
        GetPrivateProfileString("", "NumPlayers", "-1", sNumPlayers, sPath)
        ' Integer.Parse throws on non-numeric text, and that exception propagates to
        ' LoadAndStartGameDaemon's handler.
        Dim NumPlayers As Integer = Integer.Parse(sNumPlayers, TGCultureInfo.NumberFormat)
        ' Example: NumPlayers 4 gives TestHarness Mode (4 players); -1 gives Production Mode.
        Dim message As String = CStr(IIf(NumPlayers >= 0, "TestHarness Mode (" & NumPlayers & " players)", "Production Mode"))

        If IsRunningAsService Then
            TGWriteLine(FileName & ": " & ChannelName & ": " & message)
        Else
            Dim daemonNode As TreeNode = FindDaemonNode(DaemonId)

            If Not (daemonNode Is Nothing) Then
                Dim nodeInfo As NodeData = CType(daemonNode.Tag, NodeData)
                nodeInfo.Text += message & vbCrLf

                If Parent.TreeView1.SelectedNode Is daemonNode Then
                    Parent.TextBox1.Text = nodeInfo.Text
                    TGWriteLine(FileName & ": " & nodeInfo.Text)
                End If
            End If
        End If
    End Sub

#End Region

#Region "public shared functions"

    ''' <summary>
    ''' Formats a message Hashtable as a header line beginning with ##, which UIMessageHandler's
    ''' trimming relies on, then one key&lt;TAB&gt; = value line per entry in the table's
    ''' enumeration order. A Nothing argument throws ArgumentNullException.
    ''' </summary>
    Public Shared Function Dump(ByVal msg As Hashtable, ByVal direction As String, ByVal playerName As String) As String
        If msg Is Nothing Then Throw New ArgumentNullException("msg")
        If direction Is Nothing Then Throw New ArgumentNullException("direction")
        If playerName Is Nothing Then Throw New ArgumentNullException("playerName")

        Dim culture As CultureInfo = Thread.CurrentThread.CurrentUICulture
        ' Example: direction "Client <-- Game Daemon to " with player "all Players" gives ##
        ' Client <-- Game Daemon to all Players at the current time in the UI culture.
        Dim messageBuilder As String = "## " + direction + playerName + " at " + Now.ToString(culture) + Environment.NewLine
        For Each entry As DictionaryEntry In msg
            Dim KeyString As String
            Dim ValueString As String
            If entry.Key Is Nothing Then
                KeyString = "<nothing>"
            ElseIf entry.Key.GetType().IsPrimitive Then
                KeyString = CType(entry.Key, String)
            Else
                KeyString = entry.Key.ToString()
            End If

            If entry.Value Is Nothing Then
                ValueString = "<nothing>"
            ElseIf entry.Value.GetType().IsPrimitive Then
                ValueString = CType(entry.Value, String)
            Else
                ValueString = entry.Value.ToString()
            End If
            messageBuilder += KeyString + vbTab & " = " + ValueString + Environment.NewLine
        Next

        Return messageBuilder
    End Function
#End Region

#Region "private types"
    Private Delegate Function AddGameNodeDelegate(ByVal parentNode As TreeNode, ByVal newNodeName As String) As TreeNode
    Private Delegate Sub DiagnosticMessageDelegate(ByVal gameDaemon As IGameDaemon, ByVal text As String)
    ''' <summary>
    ''' The signature matches the Game and Player event handlers, so the original sender and
    ''' arguments pass through Invoke unchanged.
    ''' </summary>
    Private Delegate Sub GameDaemonEventDelegate(ByVal sender As Object, ByVal e As GameDaemonEventArgs)
    Private Delegate Sub MessageHandlerDelegate(ByVal daemonId As Guid, ByVal groupID As Guid, ByVal msg As Hashtable, ByVal Direction As MsgDirection, ByVal player As Integer)

    ''' <summary>
    ''' The order of the values matters because they index DirectionString in UIMessageHandler.
    ''' </summary>
    Private Enum MsgDirection
        [In]
        Out
    End Enum

#End Region


End Class
