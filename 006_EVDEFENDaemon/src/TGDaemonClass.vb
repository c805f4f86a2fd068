Imports System
Imports System.Collections
Imports System.Globalization
Imports System.IO
Imports System.Runtime.Serialization
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Windows.Forms
Imports EVDEFEN.Base
Imports EVDEFEN.Base.ErrorManagement
Imports EVDEFEN.Base.Globalization
Imports EVDEFEN.Base.SharedMemory

''' <summary>Interface to the PelraLin system for a game server. Handles the underlying communication and managesgroups of games. Also detects when a new game groups clients are all connected and raises events to notify of gamestate (start, over, etc.). This object is also responsible for sending and receiving messages to game players.</summary>
<Description(1, "Interface to the PelraLin system for a game server. Handles the underlying communication and managesgroups of games. Also detects when a new game groups clients are all connected and raises events to notify of gamestate (start, over, etc.). This object is also responsible for sending and receiving messages to game players.")> _
Partial Public Class TGDaemonClass

    Inherits TGNodeServer

    ' Events
    <Description(0, "A message from the PelraLin server system has arrived.")> _
    Public Event AdminMsgEvent As AdminMsgEventHandler
    <Description(0, "A DataBlock from a player has arrived.")> _
    Public Event PlayerDataEvent As PlayerDataEventHandler
    <Description(0, "Group is dead or stalled, daemon should clean up any related resources.")> _
    Public Event DeadGroupEvent As DeadGroupEventHandler
    <Description(0, "An error has occurred which we want to post back to the GameDaemon. This can in-turn cause a diagnostic message to be sent to the DaemonHarness.")> _
    Public Event PostErrorEvent As PostErrorEventHandler
    <Description(0, "A new group has attached to our game server.")> _
    Public Event NewGroupEvent As NewGroupEventHandler
    <Description(0, "A message from a player has arrived.")> _
    Public Event PlayerMsgEvent As PlayerMsgEventHandler

    ' Definitions
    Public Shared ReadOnly Property MaxDataBlockSize() As Integer
        Get
            Return 128000
        End Get
    End Property

    ' The Game Server name.
    Private Shared ReadOnly internalFileName As String = "TGDaemonClass"

    ' ===== DaemonHarness Data ======
    ' A table of currently running game groups.
    Private GameGroupsList As New Hashtable()
    Private internalMessageQueue As New Hashtable()
    ' Timer that allows us to fake the server network latencies when connecting via a custom TestHarness.
    Private internalFakeServerTimer As System.Threading.Timer

    Private internalKeys As New ArrayList()

    ' Private variables to handle Messageing
    Private ClientToPlayerGuid As New Hashtable()
    Private PlayerGuidToSender As New Hashtable()
    Private PlayerGuidToSenderShared As New Hashtable()
    Private MySharedRecvQ As SharedMemClass
    Private internalAreMessagesPending As Boolean

    ' Test harness variables
    Private iTestHarGrp As GameGroup
    Private iTestHarGrpPlayers As Integer

    ' =========== Methods =============
    ''' <summary>Gets or sets a hashtable containing group objects. Indexed on Group GUID</summary>
    <Description(0, "Gets or sets a hashtable containing group objects. Indexed on Group GUID")> _
    Public ReadOnly Property GameGroups() As Hashtable
        Get
            Return GameGroupsList
        End Get
    End Property

    ''' <summary>Returns a boolean indicating whether the Daemon Harness is in test mode or not.</summary>
    <Description(0, "Returns a boolean indicating whether the Daemon Harness is in test mode or not.")> _
    Public ReadOnly Property IsTestHarnessMode() As Boolean
        Get
            Return mIsTestHarnessMode
        End Get
    End Property

    ''' <summary>Returnes a ServerInfo object which contains detailed information about the Daemon Harness server.</summary>
    <Description(0, "Returnes a ServerInfo object which contains detailed information about the Daemon Harness server.")> _
    Public Overrides ReadOnly Property Info() As ServerInfo
        Get
            Return MyServerInfo
        End Get
    End Property

    ''' <summary>Returnes the name of this node server.</summary>
    <Description(0, "Returnes a string which contains the name of this node server.")> _
    Public Overrides ReadOnly Property ServerName() As String
        Get
            Return ("TGDataHarness")
        End Get
    End Property

    ''' <summary>The Game Server name.</summary>
    Protected Overrides ReadOnly Property FileName() As String
        Get
            Return ChannelName
        End Get
    End Property

    ''' <summary>The class constructor, initializes the server.</summary>
    <Description(0, "The class constructor, initializes the server.")> _
    Public Sub New()
    End Sub

    ''' <summary>Properly disposes of system and unmanaged resources.</summary>
    ''' <param name="disposing">Indicates whether we're disposing of managed resources or not.</param>
    ''' <remarks>Do not call directly, but from Dispose(), or let the object's destructor handle the disposal.</remarks>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If Not Me.IsDisposed Then

                ' ========== Start of main destructor ===========

                ' Clean up resources.
                If disposing Then

                    ' If the queues are open, close them.
                    If (MyQ IsNot Nothing) Then
                        ' Dispose of the main message queue.
                        MyQ.Dispose()
                        GC.SuppressFinalize(MyQ)
                    End If

                    ' Stop listening for shared memory messages (Test Harness Only).
                    If (Not MySharedRecvQ Is Nothing) Then
                        MySharedRecvQ.Dispose()
                        GC.SuppressFinalize(MySharedRecvQ)
                        TGWriteLine(FileName & ": DaemonHarness Server- Listener Stopped")
                        TGWriteLine(FileName & ": Disposed managed resources.")
                    End If

                    ' Stop faking the network latency.
                    If internalFakeServerTimer IsNot Nothing Then
                        internalFakeServerTimer.Dispose()
                        internalFakeServerTimer = Nothing
                    End If
                End If

                ' ========== End of main destructor ===========
            End If

        Catch e As Exception
            LogMessage("Exception: " & internalFileName & " Dispose " & e.Message)
            Throw
        Finally
            MyBase.Dispose(disposing) 'base.Dispose() - also required for object inheritance
        End Try

    End Sub

#Region "Server Configuration and Shutdown"

    ''' <summary>Listen for shared memory messages in test mode.</summary>
    Private Sub StartDaemonQTestListener()
        PlayerGuidToSender.Clear()
        PlayerGuidToSenderShared.Clear()
        ClientToPlayerGuid.Clear()

        Dim lastErr As MemClass.ExpectedErrorTypes
        If (MySharedRecvQ Is Nothing) Then
            ' The shared memory segment is roughly the size of the largest data message
            ' you expect to send.
            MySharedRecvQ = SharedMemClass.MakeListener(4096, "TestHarnessSvrQ", lastErr)
            If (MySharedRecvQ Is Nothing) OrElse (lastErr <> MemClass.ExpectedErrorTypes.None) Then
                Throw New TGException(FileName & ": StartDaemonQTestListener Exception Could not create Listener. LastErr=" & lastErr.ToString())
            Else
                AddHandler MySharedRecvQ.DataReceived, _
                 New MemClass.DataReceivedEventHandler(AddressOf SharedMemQDataReceived)
                TGWriteLine(FileName & ": DaemonHarness Server- Listener Started")
            End If
        End If
    End Sub

    ''' <summary>Starts the server for a channel: loads the channel's configuration and, in test-harness mode, listens for game clients on "TestHarnessSvrQ"; in production mode connects to the heartbeat and comm servers' queues.</summary>
    <Description(0, "Starts the server for the given channel.")> _
    Public Overrides Function Startup(ByVal startParameters As String) As Boolean
        ChannelName = startParameters
        MyBase.Startup(startParameters)
        LoadConfiguration()
        If IsTestHarnessMode Then
            StartDaemonQTestListener()
        Else
            ' Production: the channel's game queue (from the comm server) and heartbeat queue,
            ' and the heartbeat that announces this server to the BeatServer machine.
            MyQ = New NodeConnection(ChannelName, MyServerInfo.MachineName, NodeConnection.ConnectionType.GameServer)
            AddHandler MyQ.MsgReceivedEvent, New NodeConnection.MsgReceivedEventHandler(AddressOf OnTGMsg)
            MyQ.Enable()
            MyBeatQ = New NodeConnection(ChannelName, BeatServer, NodeConnection.ConnectionType.BeatServer)
            AddHandler MyBeatQ.MsgReceivedEvent, New NodeConnection.MsgReceivedEventHandler(AddressOf OnTGBeatMsg)
            MyBeatQ.Enable()
            MyTimer = New System.Threading.Timer(AddressOf HeartbeatUpdate, Nothing, 0, CInt(HeartbeatTimeout) * 1000)
        End If
        Return True
    End Function

    ''' <summary>Properly closes down the server connections, disposing of resources as necessary.</summary>
    <Description(0, "Properly closes down the server connections, disposing of resources as necessary.")> _
    Public Overrides Sub Shutdown()
        LogMessage("Server shutting down. . .")

        If Not IsTestHarnessMode Then ' If we're in test mode, we don't need this.
            ' Message the Heart to stop sending beats (one last beat first).
            If (MyQ IsNot Nothing) Then
                MsgLastWordToHeartbeat()
            End If

            ' If we're running a heartbeat, stop it.
            If (Not MyTimer Is Nothing) Then
                MyTimer.Dispose()
                MyTimer = Nothing
            End If

            ' If the queues are open (they should be), close them. Abort returns immediately
            ' and doesn't wait for pending messages to arrive to leave the objects untouched.
            ' See Dispose() for a safer approach.
            If (Not MyBeatQ Is Nothing) Then

                ' Tell NodeQueues object to stop processing incomming messages.
                MyBeatQ.Disable()
                ' Remove the event handler so that when MyBeatQ.Dispose() is
                '  called, we won't get a memory leak. We won't get invoked
                '  by MyBeatQ any more, but this object won't get cleaned up
                '  either.
                RemoveHandler MyBeatQ.MsgReceivedEvent, New NodeConnection.MsgReceivedEventHandler(AddressOf OnTGBeatMsg)
                MyBeatQ.Disconnect()
            End If
            If (Not MyQ Is Nothing) Then

                ' Tell NodeQueues object to stop processing incomming messages.
                MyQ.Disable()

                ' Remove the event handler so that when MyQ.Dispose() is
                '  called, we won't get a memory leak. We won't get invoked
                '  by MyQ any more, but this object won't get cleaned up
                '  either.
                RemoveHandler MyQ.MsgReceivedEvent, New NodeConnection.MsgReceivedEventHandler(AddressOf OnTGMsg)

                MyQ.Disconnect()
            End If
        End If

    End Sub

    ''' <summary>Saves application settings to the settings.config xml configuration file.</summary>
    <Description(1, "Saves application settings to the settings.config xml configuration file.")> _
    Protected Overrides Sub SaveConfiguration()
        ' A dedicated server application has no need for this.
    End Sub

#End Region ' Server Configuration

    ''' <summary>Logs a message together with the known node servers.</summary>
    Public Overloads Sub LogMessage(ByVal [message] As String)
        LogMessage([message], MyServerInfo.NodeServers)
    End Sub

    ''' <summary>Receives and processes shared memory messages in Test mode.</summary>
    Private Sub SharedMemQDataReceived()
        Dim rMsg As Hashtable
        If HoldMessages Then
            internalAreMessagesPending = True
            Return
        End If
        internalAreMessagesPending = False
        ' Check if we have anything to process on the receive queue.
        Dim msgReceived As Boolean
        Do
            msgReceived = MySharedRecvQ.ReceiveQueueData(rMsg)

            ' If we got something then a message was processed.
            If (Not rMsg Is Nothing) Then
                ' Make sure we've got our faking network latency timer going.
                If internalFakeServerTimer Is Nothing Then
                    internalFakeServerTimer = New System.Threading.Timer(New System.Threading.TimerCallback(AddressOf OnFakeServerTimer), Nothing, 100, 100)
                End If

                ' Queue the message for the message handler.
                ' Ideally your processing would have been done to process this message in
                '  a different thread and return it in rMsg to help unload the recevier
                '  thread, but technically our message is already in a different thread.
                Dim tMsgTime As DateTime = Now.AddMilliseconds(mSimulatedMqDelay)
                Dim key As Long = tMsgTime.Ticks
                SyncLock internalMessageQueue
                    If internalMessageQueue.Count > 0 Then
                        Do While internalMessageQueue.ContainsKey(key)
                            key += 1
                        Loop
                    End If
                    Dim sMsg As New TGMsgClass(rMsg)
                    TGWriteLine(sMsg.Dump())
                    internalMessageQueue.Add(key, sMsg)
                    internalKeys.Add(key)
                End SyncLock
            End If
        Loop While msgReceived
    End Sub

    ''' <summary>Processes waiting incomming messages from the gameserver heartbeat.</summary>
    ''' <param name="sender">The object sending the message.</param>
    ''' <param name="e">A MsgReceivedEventArgs, containing the TGMsgClass encoded message. A NodeServerException is thrown if the message is unhandled or invalid.</param>
    ''' <remarks>Disposing of the resources however does block until all pending messages are processed, 
    ''' and pending messages arrive though apparently.</remarks>
    Protected Overrides Sub OnTGMsg(ByVal sender As Object, ByVal e As MsgReceivedEventArgs)
        Try
            ' As it is very fast, we can process quick messages like heartbeats and
            '  supervisory messages in the notification event thread. Lengthy tasks
            '  would be best to spawn another thread to handle (ie: offline, log file
            '  import, other less real-time tasks).
            Dim lMsg As TGMsgClass = e.Msg

            Dim hostInfo As ServerInfo = lMsg.Item("HostInfo")
            LogMessage("MSMQ: GameQ --> S [" & Len(e.RawMsg) & "] (" & internalFileName & ")" & _
                       Environment.NewLine & lMsg.Dump() & Environment.NewLine, lMsg.Hash)
            'This is a good measure just in case we are not synced with the Heartbeat Server.
            AddServerToMyServers(hostInfo)
            ' Branch out and handle the various types of messages.
            Select Case lMsg.Type
                Case TGMsgClass.TGClientMsgs.GameMsg
                    ' Player group specific messages are sent to the GameDaemon
                    '  using a dedicated queue from the CommServer.
                    ' Messages being sent to the Daemon Harness across the network are
                    '  also marked as GameMsg type.
                    MessageHandlerGame(lMsg)
                Case TGMsgClass.TGClientMsgs.QComm
                    MessageHandlerQComm(lMsg)
            End Select

        Catch ex As Exception

            ' Log the error we got.
            LogMessage("Exception: " & internalFileName & " OnTGMsg " & ex.Message)
            Throw
        End Try
    End Sub

    ''' <summary>Processes waiting incomming messages from the server.</summary>
    ''' <param name="sender">The object sending the message.</param>
    ''' <param name="e">A MsgReceivedEventArgs, containing the TGMsgClass encoded message. A NodeServerException is thrown if the message is unhandled or invalid.</param>
    Protected Overrides Sub OnTGBeatMsg(ByVal sender As Object, ByVal e As MsgReceivedEventArgs)
        Try
            ' As it is very fast, we can process quick messages like heartbeats and
            '  supervisory messages in the notification event thread. Lengthy tasks
            '  would be best to spawn another thread to handle (ie: offline, log file
            '  import, other less real-time tasks).
            Dim msg As TGMsgClass = e.Msg
            TGWriteLine(FileName & ": MSMQ: BeatQ --> S [" & Len(msg.GetStringFromMsg()) & "]" & Environment.NewLine & msg.Dump() & Environment.NewLine)
            Select Case msg.Type
                Case TGMsgClass.TGClientMsgs.Heartbeat
                    MessageHandlerHeartbeat(msg)
                Case Else
                    LogMessage(internalFileName & ": Unhandled TGMsg type ' " & msg.Type.ToString & "' received via MSMQ!")
            End Select

        Catch ex As Exception

            ' Log the error we got.
            LogMessage("Exception: " & internalFileName & " OnTGBeatMsg " & ex.Message)
            Throw
        End Try
    End Sub

    ''' <summary>Send a message to a particular player within a group.</summary>
    ''' <remarks>Throws TGException</remarks>
    <Remarks("Throws TGException"), Description(1, "Send a message to a particular player within a group.")> _
    Public Sub InternalMsgToPlayer(ByVal groupId As Guid, ByVal playerNumber As Integer, ByVal messageData As Hashtable, ByVal autoStart As Boolean)
        If (messageData Is Nothing) Then
            Throw New ArgumentNullException("messageData")
        End If

        Dim sBytes As Byte()
        Dim localGameGroup As GameGroup = GroupIdToGameGroup(groupId)

        ' Validate the player number.
        If (Not localGameGroup.Players.Contains(playerNumber)) Then
            Throw New TGException(String.Concat(FileName, " : MsgToPlayer Exception Failed because the player with PlayerNumber=", _
                                                playerNumber.ToString(System.Threading.Thread.CurrentThread.CurrentUICulture), " could not be found in the group."))
        End If

        localGameGroup.LastTraffic = Now
        Dim lMsg As TGMsgClass
        Dim tPlayer As GamePerson
        localGameGroup.TotalMessages += 1
        tPlayer = localGameGroup.Players(playerNumber)

        ' Construct the message to send.
        sBytes = SerializeObjectToByteArray(messageData)
        lMsg = New TGMsgClass(TGMsgClass.TGClientMsgs.GameMsg)

        With lMsg
            .Add("SubType", TGMsgClass.GameMsgSubtype.Game)
            .Add("Data", sBytes)
            .Add("GUIDp", tPlayer.Id)

            ' Add/update parameters for auto starting new client.
            If (autoStart = True) Then
                .Add("AutoStart", True)
                .Add("GameName", internalFileName)
            End If

            localGameGroup.TotalBytes += .ToString.Length

            ' Send the message if we can.
            If (Me.IsTestHarnessMode) Then
                SendMsgToPlayer(groupId, tPlayer.Id, lMsg)
            Else
                SendMsgToPlayerOnComm(groupId, tPlayer.Id, lMsg)
            End If
        End With
    End Sub

    ''' <summary>Send a message to all players within a group.</summary>
    ''' <remarks>Throws TGException</remarks>
    <Description(1, "Send a message to all players within a group."), Remarks("Throws TGException")> _
    Private Sub InternalMsgToGroup(ByVal groupId As Guid, ByVal messageData As Hashtable, ByVal autoStart As Boolean)
        If (messageData Is Nothing) Then
            Throw New ArgumentNullException("messageData")
        End If

        Dim sBytes As Byte()
        Dim localGameGroup As GameGroup = GroupIdToGameGroup(groupId)
        localGameGroup.LastTraffic = Now
        Dim lMsg As TGMsgClass
        localGameGroup.TotalMessages += 1

        ' Construct the message to send.
        sBytes = SerializeObjectToByteArray(messageData)
        lMsg = New TGMsgClass(TGMsgClass.TGClientMsgs.GameMsg)

        With lMsg
            .Add("SubType", TGMsgClass.GameMsgSubtype.Game)
            .Add("Data", sBytes)
            .Add("GroupGUID", groupId)

            ' Add/update parameters for auto starting new client.
            If (autoStart = True) Then
                .Add("AutoStart", True)
                .Add("GameName", internalFileName)
            End If

            localGameGroup.TotalBytes += .ToString.Length

            ' Send the message if we can.
            If (Me.IsTestHarnessMode) Then
                SendMsgToGroupShared(lMsg)
            Else
                SendMsgToGroup(lMsg)
            End If
        End With
    End Sub

    ''' <summary>Send a message to a particular player within a group.</summary>
    ''' <remarks>Throws TGException</remarks>
    <Description(1, "Send a message to a particular player within a group. The message may cause a launch-on-demand game to be run, when the message is recieved by the client."), Remarks("Throws TGException")> _
    Public Sub AutoStartMsgToPlayer(ByVal groupId As Guid, ByVal playerNumber As Integer, ByVal messageData As Hashtable)
        InternalMsgToPlayer(groupId, playerNumber, messageData, True)
    End Sub

    ''' <summary>Send a message to a particular player within a group.</summary>
    ''' <remarks>Throws TGException</remarks>
    <Remarks("Throws TGException"), Description(1, "Send a message to a particular player within a group.")> _
    Public Sub MsgToPlayer(ByVal groupId As Guid, ByVal playerNumber As Integer, ByVal messageData As Hashtable)
        InternalMsgToPlayer(groupId, playerNumber, messageData, False)
    End Sub

    ''' <summary>Send a message to all players within a group.</summary>
    ''' <remarks>Throws TGException</remarks>
    <Remarks("Throws TGException"), Description(1, "Send an message to all players within a group. The message may cause a launch-on-demand game to be run, when the message is recieved by the client.")> _
    Public Sub AutoStartMsgToGroup(ByVal groupId As Guid, ByVal messageData As Hashtable)
        InternalMsgToGroup(groupId, messageData, True)
    End Sub

    ''' <summary>Send a message to all players within a group.</summary>
    ''' <remarks>Throws TGException</remarks>
    <Description(1, "Send a message to all players within a group."), Remarks("Throws TGException")> _
    Public Sub MsgToGroup(ByVal groupId As Guid, ByVal messageData As Hashtable)
        InternalMsgToGroup(groupId, messageData, False)
    End Sub

    ''' <summary>Notify that a group of players has started playing.</summary>
    ''' <remarks>Throws TGException</remarks>
    <Remarks("Throws TGException"), Description(1, "Mark the time the game started on the game group object, important for saving accurate game results.")> _
    Public Sub GameStartedForGroup(ByVal groupId As Guid)
        ' Save the time and date the game was started (for various reasons like rematching, etc)
        Dim localGameGroup As GameGroup = GroupIdToGameGroup(groupId)
        localGameGroup.StartTime = Now
    End Sub

    ''' <summary>Notify that a group of players has completed playing.</summary>
    <Description(1, "Mark the time the game ended and the total moves on the game group object, saves the game results.")> _
    Public Sub GameOverForGroup(ByVal groupId As Guid, ByVal totalMoves As Long, ByVal players As Hashtable)
        If players Is Nothing Then
            Throw New ArgumentNullException("players")
        End If

        Dim localGameGroup As GameGroup = GroupIdToGameGroup(groupId)
        localGameGroup.EndTime = Now
        localGameGroup.TotalMoves = totalMoves

        ' Only trigger PersistGameOverResults(localGameGroup) on the live Daemon.
        If Not Me.IsTestHarnessMode Then
            PersistGameOverResults(localGameGroup)
        End If
    End Sub

    ''' <summary>Requests that a data block is persisted to the database as a ByteArray</summary>
    ''' <remarks>Throws TGException</remarks>
    <Remarks("Throws TGException"), Description(1, "For a particular player, write a custom data object, that implements ISerializable, to a persistent data store. The custom data object may not be greater than 128kb.")> _
    Public Sub StoreDataBlock(ByVal groupId As Guid, ByVal playerNumber As Integer, ByVal customData As ISerializable)
        If (customData Is Nothing) Then
            ' We assume you want the Server stuff
            customData = MyServerInfo
        End If

        Dim tData As Byte()
        Dim localGameGroup As GameGroup = GroupIdToGameGroup(groupId)
        ' Validate the player number.
        If (Not localGameGroup.Players.Contains(playerNumber)) Then
            Throw New TGException(String.Concat(FileName, ": StoreDataBlock Exception Failed because the player with PlayerNumber=", _
                                                playerNumber.ToString(System.Threading.Thread.CurrentThread.CurrentUICulture), " could not be found in the group."))
        End If

        ' Get the proper player.
        Dim tPlayer As GamePerson = localGameGroup.Players(playerNumber)

        ' Serialize the ISerializable object into a stream.
        tData = SerializeObjectToByteArray(customData)

        ' Validate data stream.
        If (tData.Length > MaxDataBlockSize) Then
            Throw New TGException(String.Concat(FileName, ": StoreDataBlock Exception Failed to store player data because it's too large (", _
                                                CStr(tData.Length), " bytes) to be stored."))
        End If

        Dim tMyString As String
        Dim cInfo As CultureInfo
        Dim tMsg As TGMsgClass
        If (Me.IsTestHarnessMode) Then
            ' Temporary test/demo code (save player data to a disk file)
            WriteByteArrayToStream(playerNumber, tData)

            cInfo = System.Threading.Thread.CurrentThread.CurrentUICulture
            tMyString = TripleDES.ByteArrayToString(tData)
            TGWriteLine(String.Concat(FileName, ": Stored ", tData.Length.ToString(cInfo), " byte data block for player ", _
                                    tPlayer.PlayerNumber.ToString(cInfo), ": ", tMyString))

        Else
            TGWriteLine(String.Concat(FileName, ": Sending GameDaemon store data request to comm server."))
            ' Create and send database request message to CommServer.
            tMsg = New TGMsgClass(TGMsgClass.TGClientMsgs.GameMsg)
            tMsg.Add("SubType", TGMsgClass.GameMsgSubtype.StoreDataBlock)
            tMsg.Add("HostInfo", MyServerInfo)
            tMsg.Add("Channel", internalFileName)
            tMsg.Add("GUIDp", tPlayer.Id)
            tMsg.Add("GroupGUID", groupId)
            tMsg.Add("Data", tData)
            SendServerMessage(NodeConnection.ConnectionType.CommServer, tMsg)
        End If

    End Sub

    ''' <summary>Requests that a data block is retrieved from the database as a ByteArray</summary>
    ''' <remarks>Throws TGException</remarks>
    <Remarks("Throws TGException"), Description(1, "For a particular player, read a custom block of data from a persistent data store. Your object will be returned via the PlayerDataEventArgs object in the PlayerData property, on the PlayerDataEvent event.")> _
    Public Sub RetrieveDataBlock(ByVal groupId As Guid, ByVal playerNumber As Integer)
        Dim localGameGroup As GameGroup = GroupIdToGameGroup(groupId)

        ' Validate the player number.
        If (Not localGameGroup.Players.Contains(playerNumber)) Then
            Throw New TGException(String.Concat(FileName, ": RetrieveDataBlock Exception Failed because the player with PlayerNumber=", _
                                                playerNumber.ToString(System.Threading.Thread.CurrentThread.CurrentUICulture), " could not be found in the group."))
        End If

        ' Get the proper player.
        Dim tPlayer As GamePerson = localGameGroup.Players(playerNumber)

        Dim tMsg As TGMsgClass
        If (Me.IsTestHarnessMode) Then
            ' Temporary test/demo code (read the data block from a disk file)

            Dim readDataBlock As Byte()
            Dim numBytesRead As Long = ReadByteArrayFromStream(playerNumber, readDataBlock)

            tMsg = New TGMsgClass(TGMsgClass.TGClientMsgs.GameMsg)

            'CAUTION:
            'The "Harness" GameDaemon is plugged directly into this GameServer
            ' as if it were an overloaded host on the CommServer. Thus if we
            ' send a request or a stream message directly, we have to call the
            ' GameDaemon's message receive handler directly to see the result.
            With tMsg
                .Add("SubType", TGMsgClass.GameMsgSubtype.CustomDataBlock)
                .Add("HostInfo", MyServerInfo)
                .Add("Channel", internalFileName)
                .Add("GUIDp", tPlayer.Id)
                .Add("GroupGUID", groupId)
                If readDataBlock IsNot Nothing AndAlso numBytesRead >= 0 Then
                    Dim cInfo As CultureInfo = System.Threading.Thread.CurrentThread.CurrentUICulture
                    Dim tMyString As String = TripleDES.ByteArrayToString(readDataBlock)
                    TGWriteLine(String.Concat(FileName, ": Retrieved ", readDataBlock.Length.ToString(cInfo), " byte data block for player ", _
                                            tPlayer.PlayerNumber.ToString(cInfo), ": ", tMyString))
                    .Add("Data", readDataBlock)
                End If

                'resend it on into the GameDaemon as if it's come in from inside a GameServer.
                OnTGMsg(Me, New MsgReceivedEventArgs(tMsg))
            End With

        Else
            TGWriteLine(String.Concat(FileName, ": Sending GameDaemon retrieve data request to comm server."))
            tMsg = New TGMsgClass(TGMsgClass.TGClientMsgs.GameMsg)
            tMsg.Add("SubType", TGMsgClass.GameMsgSubtype.RetrieveDataBlock)
            ' Create and send database request message to CommServer.
            tMsg.Add("HostInfo", MyServerInfo)
            tMsg.Add("Channel", internalFileName)
            tMsg.Add("GUIDp", tPlayer.Id)
            tMsg.Add("GroupGUID", groupId)
            SendServerMessage(NodeConnection.ConnectionType.CommServer, tMsg)

        End If
    End Sub

    ''' <summary>Call this method from the harness when it wants to pause processing of messages.</summary>
    <Description(1, "For a particular group, turn on/off receiving of messages.")> _
    Public Sub HoldMyMessages(ByVal groupId As Guid, ByVal hold As Boolean)
        HoldMessages = hold
        If Me.IsTestHarnessMode Then
            If Not HoldMessages AndAlso internalAreMessagesPending Then
                SharedMemQDataReceived()
            End If
        Else
            If hold Then
                MyQ.Disable()
            Else
                MyQ.Enable()
            End If
        End If
    End Sub

    ''' <summary>The Daemon Harness triggers the end of a game.</summary>
    ''' <remarks>Throws TGException</remarks>
    <Description(1, "Send a 'Game Over' message to all players within a group and store game results."), Remarks("Throws TGException")> _
    Public Sub GameOverMsgToGroup(ByVal groupId As Guid)
        ' Send the Game Over message to the group.
        Dim tMsg As New TGMsgClass(TGMsgClass.TGClientMsgs.Group)
        tMsg.Add("SubType", TGMsgClass.GroupMsgSubtype.GameOver)
        tMsg.Add("GroupGUID", groupId)
        If (Me.IsTestHarnessMode) Then
            SendMsgToGroupShared(tMsg)
        Else
            SendMsgToGroup(tMsg)
        End If
    End Sub

#Region "Test Harness"
    ''' <summary>When in the Test Harness (debug mode) all communications are directly connected via MessageHandlers. There are no queues involved. Simply pass the message.</summary>
    ''' <param name="lMsg">A TGMsgClass encoded message.</param>
    ''' <remarks>Throws TGException</remarks>
    Private Sub MessageHandlerTest(ByVal lMsg As TGMsgClass)
        Dim gPlayer As GamePerson
        Dim freePlayerId As Guid
        Dim iNewGrp As GameGroup
        Dim lastErr As MemClass.ExpectedErrorTypes
        Dim mySender As SharedMemClass
        Dim sAppAddress As String
        Try
            If lMsg.Type <> TGMsgClass.TGClientMsgs.GameMsg Then
                Throw New TGException(String.Concat(FileName, ": MessageHandlerTest Exception Message type is not TGMsgClass.TGClientMsgs.GameMsg"))
            End If

            If (lMsg.Contains("Data")) Then
                ' Look for partial CustomDataBlock messages first.
                If (Not lMsg.Contains("ClientAppAddress")) Then
                    Throw New TGException(String.Concat(FileName, ": MessageHandlerTest Exception ClientAppAddress doesn't exist in message."))
                End If
            Else
                ' Must be a start of group message. Generate an ID for a local game group.
                iTestHarGrpPlayers += 1
                If (iTestHarGrpPlayers > NumPlayers) Then
                    ' Start a new group - reset the number of players to NumPlayers
                    iTestHarGrpPlayers = 1
                End If

                ' Find a group for the player (svr will create if it doesn't exist.
                If iTestHarGrpPlayers = 1 Then
                    ' We need to create a new group.
                    iNewGrp = CreateGroup(internalFileName)
                    GameGroups.Add(iNewGrp.Id, iNewGrp)

                    iTestHarGrp = iNewGrp

                    If iNewGrp.Players.Count = 0 Then
                        ReadyToPlay(iNewGrp)
                    End If
                End If

                ' Set the player guid.
                If (Not lMsg.Contains("ClientAppAddress")) Then
                    Throw New TGException(String.Concat(FileName, ": MessageHandlerTest Exception ClientAppAddress doesn't exist in message."))
                End If
                gPlayer = Nothing
                ' We need to add the player to the group. Find a player element to add.
                If (iTestHarGrp.Players.Count = 0) Then
                    Throw New TGException(String.Concat(FileName, ": MessageHandlerTest Exception Players.Count = 0"))
                End If
                For i As Integer = 0 To iTestHarGrp.Players.Count - 1
                    gPlayer = DirectCast(iTestHarGrp.Players(i), GamePerson)
                    If gPlayer Is Nothing Then
                        Throw New TGException(String.Concat(FileName, ": MessageHandlerTest Exception Player not found for specified player number = ", CStr(i)))
                    End If
                    If Not PlayerGuidToSender.Contains(gPlayer.Id) Then
                        freePlayerId = gPlayer.Id
                        Exit For
                    End If
                Next
                If freePlayerId.Equals(gPlayer.Id) Then
                    ClientToPlayerGuid.Add(lMsg("ClientAppAddress"), freePlayerId)
                    PlayerGuidToSender.Add(freePlayerId, lMsg("ClientAppAddress"))
                    ' Copy and open the sender.
                    sAppAddress = CStr(lMsg("ClientAppAddress"))
                    mySender = SharedMemClass.MakeSender(sAppAddress, lastErr)
                    If (mySender Is Nothing) OrElse (lastErr <> MemClass.ExpectedErrorTypes.None) Then
                        Throw New TGException(String.Concat(FileName, ": MessageHandlerTest Exception Could not create sender object. LastErr=", lastErr.ToString()))
                    End If
                    PlayerGuidToSenderShared.Add(freePlayerId, mySender)
                Else
                    Throw New TGException(String.Concat(FileName, ": MessageHandlerTest Exception Could not find free GameGroup player to link to."))
                End If
            End If

            ' Swap in the GamePerson Guid.
            lMsg.Add("GUIDp", ClientToPlayerGuid(lMsg("ClientAppAddress")))
            lMsg.Remove("ClientAppAddress")

            ' pass the Group/gameIdent
            If lMsg.Contains("GroupGUID") Then
                lMsg.Item("GroupGUID") = iTestHarGrp.Id
            Else
                lMsg.Add("GroupGUID", iTestHarGrp.Id)
            End If

            ' pass the host info
            If lMsg.Contains("HostInfo") Then
                lMsg.Item("HostInfo") = iTestHarGrp.Server
            Else
                lMsg.Add("HostInfo", iTestHarGrp.Server)
            End If

            ' echo the result
            OnTGMsg(Me, New MsgReceivedEventArgs(lMsg))

        Catch exp As TGException
            LogMessage("Exception: " & internalFileName & " MessageHandlerTest " & exp.Message)
            If internalFakeServerTimer IsNot Nothing Then
                internalFakeServerTimer.Dispose()
                internalFakeServerTimer = Nothing
            End If
        End Try
    End Sub
#End Region

    ' Handlers
    ''' <summary>Processes waiting incomming Game messages from the gameserver via the queues.</summary>
    ''' <param name="lMsg">A TGMsgClass encoded message. A TGException is thrown if the message is unhandled or invalid.</param>
    ''' <remarks>Throws TGException</remarks>
    Private Sub MessageHandlerGame(ByVal lMsg As TGMsgClass)
        Dim clientPlayerId As Guid = DirectCast(lMsg.Item("GUIDp"), Guid)
        Dim clientGroupId As Guid = DirectCast(lMsg.Item("GroupGUID"), Guid)

        Dim localGameGroup As GameGroup = GroupIdToGameGroup(clientGroupId)
        localGameGroup.LastTraffic = Now
        Dim customData As ISerializable
        Dim tData As Byte()
        Dim customMsg As Hashtable
        localGameGroup.TotalMessages += 1
        localGameGroup.TotalBytes += lMsg.ToString().Length

        If Not lMsg.Contains("SubType") Then
            lMsg.Add("SubType", TGMsgClass.GameMsgSubtype.Game)
        End If

        Select Case CType(lMsg.Item("SubType"), TGMsgClass.GameMsgSubtype)

            Case TGMsgClass.GameMsgSubtype.StoreDataBlock ' Store the player's state (in response to a StoreData message over the CommServer.)
                ' Do nothing (OnStoreDataCB triggered by the CommServer on disk flush.)
                Exit Select
            Case TGMsgClass.GameMsgSubtype.RetrieveDataBlock    ' Retrieve the player's state (in response to a RetrieveData message over the CommServer.)
                ' Do nothing (SendDataCB triggered to send us the data, which triggers a 
                ' data message back to us.)
                Exit Select
            Case TGMsgClass.GameMsgSubtype.GameOverResults
                ' Do nothing.
                Exit Select
            Case TGMsgClass.GameMsgSubtype.CustomDataBlock
                ' Data block for a player received from the data store.
                If IsTestHarnessMode Then
                    TGWriteLine(String.Concat(FileName, ": Received GameDaemon custom data message from Test Harness."))
                Else
                    TGWriteLine(String.Concat(FileName, ": Received GameDaemon custom data reply from comm server."))
                End If

                If lMsg.Contains("Data") Then
                    tData = CType(lMsg.Item("Data"), Byte())
                    If tData Is Nothing Then
                        Throw New TGException(String.Concat(FileName, ": MessageHandlerGame Exception CustomDataBlock message missing 'Data'."))
                    End If
                    customData = DeserializeByteArrayToObject(CType(lMsg.Item("Data"), Byte()))
                Else
                    customData = Nothing
                End If

                RaiseEvent PlayerDataEvent(Me, New PlayerDataEventArgs(clientGroupId, localGameGroup.PlayerGuidToNumber.Item(clientPlayerId), customData))

            Case Else
                ' Pass game message to Game Daemon for parsing.
                If (lMsg.Contains("Data")) Then
                    customMsg = CType(DeserializeByteArrayToObject(CType(lMsg.Item("Data"), Byte())), Hashtable)

                    RaiseEvent PlayerMsgEvent(Me, New PlayerMsgEventArgs(clientGroupId, localGameGroup.PlayerGuidToNumber.Item(clientPlayerId), customMsg))

                Else
                    ' Player connected, check to see if everyone is connected.
                    If Not localGameGroup.Connected.ContainsKey(clientPlayerId) Then
                        localGameGroup.Connected.Add(clientPlayerId, clientPlayerId)
                    End If

                    ' A message was received, see if we have all clients in the group.
                    If localGameGroup.Connected.Count = localGameGroup.Players.Count Then
                        ReadyToPlay(localGameGroup)
                    End If
                End If

        End Select
    End Sub

#Region "Send messages to managed objects"
    ''' <summary>Send a message to a player within a group (over MSMQ).</summary>
    ''' <param name="groupId">The id of the group to send the message to.</param>
    ''' <param name="playerId">The playerId to send the message to.</param>
    ''' <param name="msg">The message to send to the player.</param>
    ''' <remarks>Throws TGException</remarks>
    Private Sub SendMsgToPlayerOnComm(ByVal groupId As Guid, ByVal playerId As Guid, ByVal msg As TGMsgClass)
        If Not msg.Contains("GUIDp") Then
            msg.Add("GUIDp", playerId)
        Else
            msg.Item("GUIDp") = playerId
        End If

        If Not msg.Contains("GroupGUID") Then
            msg.Add("GroupGUID", groupId)
        Else
            msg.Item("GroupGUID") = groupId
        End If

        If Not msg.Contains("HostInfo") Then
            Dim localGameGroup As GameGroup = GroupIdToGameGroup(groupId)
            msg.Add("HostInfo", localGameGroup.Server)
        End If

        SendServerMessage(NodeConnection.ConnectionType.CommServer, msg)
    End Sub

    ''' <summary>Send a message to a player within a group (via shared memory).</summary>
    ''' <param name="playerId">The playerId to send the message to.</param>
    ''' <param name="msg">The message to send to the player.</param>
    ''' <remarks></remarks>
    Private Sub SendMsgToPlayer(ByVal groupId As Guid, ByVal playerId As Guid, ByVal msg As TGMsgClass)
        Dim sendAddress As String = PlayerGuidToSender.Item(playerId)
        If sendAddress Is Nothing Then
            Exit Sub
        End If

        ' Test Harness Mode, send message to a client user in the form of
        ' a shared memory segment.
        If PlayerGuidToSenderShared.Contains(playerId) Then
            ' TGP2PServer uses a ClientAppAddress as a destination key for security purposes.
            msg.Add("ClientAppAddress", sendAddress)
            Dim tMySender As SharedMemClass = DirectCast(PlayerGuidToSenderShared.Item(playerId), SharedMemClass)
            If Not tMySender.Send(msg.Hash) Then
                ' Resend the message one more time if the queue was full.
                If tMySender.LastError = MemClass.ExpectedErrorTypes.InsufficientFreeMemoryForOperation Then
                    ' Sleep for the scheduler, to let the listener side get a chance to empty the buffer
                    ' without stealing any of its CPU time.
                    System.Threading.Thread.Sleep(0)
                    If Not tMySender.Send(msg.Hash) Then
                        Throw New TGException(String.Concat(FileName, ": SendMsgToPlayer Exception Could not send message. LastErr=", tMySender.LastError.ToString()))
                    End If
                ElseIf tMySender.LastError = MemClass.ExpectedErrorTypes.Disposed Then
                    If msg.Contains("AutoStart") AndAlso (msg.Item("AutoStart") = True) Then
                    End If
                Else
                    Throw New TGException(String.Concat(FileName, ": SendMsgToPlayer() Exception Could not send message. LastErr=", tMySender.LastError.ToString()))
                End If
            End If

            ' Remove the extra "ClientAppAddress" parameter.
            msg.Remove("ClientAppAddress")
        Else
            Throw New TGException(String.Concat(FileName, ": SendMsgToPlayer Exception PlayerGuidToSender didn't contains GUIDp"))
        End If
    End Sub

    ''' <summary>Send a message to all players within this group (via shared memory).</summary>
    ''' <remarks>Throws TGException</remarks>
    Private Sub SendMsgToGroupShared(ByVal msg As TGMsgClass)
        ' Add a ClientAppAddress to make the message look well-formed 
        ' TGP2PClient needs to parse this in the same way as it would have done had it come from a ComServer
        msg.Add("ClientAppAddress", "")
        Dim clientAddress As String
        Dim kvp As DictionaryEntry
        Dim tPlayerId As Guid
        Dim tMySender As SharedMemClass
        Dim tGroup As GameGroup = GroupIdToGameGroup(CType(msg.Item("GroupGUID"), Guid))
        For Each kvp In PlayerGuidToSender

            ' Check to see if we have a matching sender.
            tPlayerId = CType(kvp.Key, Guid)
            ' Only the players of the message's group.
            If Not tGroup.PlayerGuidToNumber.Contains(tPlayerId) Then Continue For
            clientAddress = CType(kvp.Value, String)

            If PlayerGuidToSenderShared.Contains(tPlayerId) Then
                ' Send the message to a client user in the form of a shared memory segment.
                msg.Item("ClientAppAddress") = clientAddress

                ' Do it!
                tMySender = DirectCast(PlayerGuidToSenderShared.Item(tPlayerId), SharedMemClass)
                If Not tMySender.Send(msg.Hash) Then
                    ' Resend the message one more time if the queue was full.
                    If tMySender.LastError = MemClass.ExpectedErrorTypes.InsufficientFreeMemoryForOperation Then
                        ' Sleep for the scheduler, to let the listener side get a chance to empty the buffer
                        ' without stealing any of its CPU time.
                        System.Threading.Thread.Sleep(0)
                        If Not tMySender.Send(msg.Hash) Then
                            Throw New TGException(String.Concat(FileName, ": SendMsgToPlayer Exception Could not send message. LastErr=", tMySender.LastError.ToString()))
                        End If
                    ElseIf tMySender.LastError = MemClass.ExpectedErrorTypes.Disposed Then
                        If msg.Contains("AutoStart") AndAlso (msg.Item("AutoStart") = True) Then
                        End If
                    Else
                        Throw New TGException(String.Concat(FileName, ": SendMsgToPlayer Exception Could not send message. LastErr=", tMySender.LastError.ToString()))
                    End If
                End If

            Else
                Throw New TGException(String.Concat(FileName, ": SendMsgToPlayer Exception PlayerGuidToSender didn't contains GUIDp"))
            End If
        Next

        ' Remove the extra "ClientAppAddress" parameter.
        msg.Remove("ClientAppAddress")
    End Sub
#End Region ' Send messages to managed objects.

#Region "Send messages to other servers"
    ''' <summary>Send a message back to players within a group.</summary>
    ''' <param name="rMsg">The MSMQ message to add and send to this player, AppAddress is added automatically.</param>
    ''' <exception cref="TGException">Throws TGException</exception>
    Private Sub SendMsgToGroup(ByVal rMsg As TGMsgClass)
        If Not rMsg.Contains("HostInfo") Then
            Dim localGameGroup As GameGroup = GroupIdToGameGroup(CType(rMsg.Item("GroupGUID"), Guid))
            rMsg.Add("HostInfo", localGameGroup.Server)
        End If

        SendServerMessage(NodeConnection.ConnectionType.CommServer, rMsg)
    End Sub

    ''' <summary>Send a message to one of the notification servers.</summary>
    ''' <param name="type">The type of server to send the message to.</param>
    ''' <param name="msg">The MSMQ message to add and send to this player, AppAddress is added automatically.</param>
    ''' <remarks>Throws TGException</remarks>
    Protected Overrides Sub SendServerMessage(ByVal type As NodeConnection.ConnectionType, ByVal msg As TGMsgClass)
        If Not (msg.Contains("HostInfo")) Then
            ' Failed to provide a hostinfo, a big no no!
            LogMessage("MSMQ: Invalid MSMQ Message (" & internalFileName & ") [" & Len(msg.GetStringFromMsg()) & "]" & Environment.NewLine & msg.Dump() & Environment.NewLine)
            LogMessage("ERROR: Failed to send an MSMQ (invalid) message.")
        End If
        Dim h As ServerInfo = DirectCast(msg.Item("HostInfo"), ServerInfo)

        Select Case type
            Case NodeConnection.ConnectionType.CommServer
                MyQ.Send(h.MachineName, type, "gamedata", msg)
                LogMessage("MSMQ: CommQ <== S (" & internalFileName & ") [" & Len(msg.GetStringFromMsg()) & "]" & Environment.NewLine & msg.Dump() & Environment.NewLine)
            Case NodeConnection.ConnectionType.BeatServer
                MyBeatQ.Send(type, "data", msg)
                TGWriteLine("MSMQ: BeatQ <== S (" & internalFileName & ") [" & Len(msg.GetStringFromMsg()) & "]" & Environment.NewLine & msg.Dump() & Environment.NewLine)

        End Select
    End Sub

    ''' <summary>Send message to heartbeat of imminent shutdown.</summary>
    Private Sub MsgLastWordToHeartbeat()
        ' Send our last word to the Heart.
        Dim tMsg As New TGMsgClass(TGMsgClass.TGClientMsgs.Heartbeat)
        tMsg.Add("SubType", TGMsgClass.HeartbeatMsgSubtype.NodeServerShutdown)
        tMsg.Add("HostInfo", MyServerInfo)
        SendServerMessage(NodeConnection.ConnectionType.BeatServer, tMsg)
    End Sub
#End Region ' Send messages to other servers

    '    ' ========== Handle Timer messages -- CAUTION -- in Separate Thread
    ''' <summary>Adds the sending server's info to the list of servers. The next update will pick up this change.</summary>
    Private Sub AddServerToMyServers(ByVal hostInfo As ServerInfo)
        ' Add server to our list of NodeServers.
        Dim tHash As Hashtable = MyServerInfo.NodeServers  ' Alias just for convenience.
        If Not tHash.Contains(hostInfo.Id) Then
            tHash.Add(hostInfo.Id, hostInfo)
        End If
    End Sub

    Private Sub OnFakeServerTimer(ByVal e As Object)
        SyncLock internalMessageQueue
            Dim tMsgList As Collection = New Collection()
            Dim tTicks As Long = Now.Ticks
            Do While (internalKeys.Count > 0) AndAlso (internalKeys(0) < tTicks)
                If internalMessageQueue.Contains(internalKeys(0)) Then
                    Dim tTgMsgClass As TGMsgClass = DirectCast(internalMessageQueue(internalKeys(0)), TGMsgClass)
                    If Not (tTgMsgClass Is Nothing) Then
                        ' Whatever one message raises is logged here, so the timer goes on with
                        ' the next one.
                        Try
                            MessageHandlerTest(tTgMsgClass)
                        Catch exp As Exception
                            LogMessage("Exception: " & internalFileName & " OnFakeServerTimer " & exp.Message)
                        End Try
                    End If
                    internalMessageQueue.Remove(internalKeys(0))
                End If
                internalKeys.RemoveAt(0)
            Loop
        End SyncLock
    End Sub

    Private Sub ReadyToPlay(ByVal group As GameGroup)
        Dim tMsg As New TGMsgClass(TGMsgClass.TGClientMsgs.GameMsg)
        tMsg.Add("SubType", TGMsgClass.GameMsgSubtype.AdminConnected)
        tMsg.Add("PlayerNum", 0)

        ' Add the players array for everyone to get (a particular player will replace the player num when
        ' receiving his message.
        Dim tPlayerData As New Hashtable()
        For Each tPlayer As GamePerson In group.Players.Values
            Dim tPlayerInfo As New Hashtable()
            tPlayerInfo.Add("Nick", tPlayer.Nick)
            tPlayerInfo.Add("Rank", tPlayer.Rank)
            tPlayerInfo.Add("TimesPlayed", tPlayer.TimesPlayed)
            tPlayerInfo.Add("HasBoughtGameLevel", CType(tPlayer.BoughtGameLevel, Integer))

            tPlayerData.Add(tPlayer.PlayerNumber, tPlayerInfo)
            TGWriteLine(String.Concat(FileName, ": Player: ", CStr(tPlayer.PlayerNumber), "  ", tPlayer.Nick))
        Next
        tMsg.Add("PlayerData", tPlayerData)

        ' Send a message to all the players in the group.
        For Each tPlayer As GamePerson In group.Players.Values
            tMsg.Item("PlayerNum") = tPlayer.PlayerNumber
            If IsTestHarnessMode Then
                SendMsgToPlayer(group.Id, tPlayer.Id, tMsg)
            Else
                SendMsgToPlayerOnComm(group.Id, tPlayer.Id, tMsg)
            End If
            TGWriteLine(String.Concat(FileName, ": ReadyToPlay: Sent player ", CStr(tPlayer.PlayerNumber), " AdminConnected messsge"))
        Next

        Dim eventArgs As New NewGroupEventArgs(group.Id)
        RaiseEvent NewGroupEvent(Me, eventArgs)

        If eventArgs.Success Then

        Else

        End If
    End Sub

    Private Sub PersistGameOverResults(ByVal group As GameGroup)

        TGWriteLine(String.Concat(FileName, ": Sending GameDaemon results data request to comm server."))

        ' Create and send database request message to CommServer.
        Dim tMsg As New TGMsgClass(TGMsgClass.TGClientMsgs.GameMsg)
        tMsg.Add("SubType", TGMsgClass.GameMsgSubtype.GameOverResults)
        tMsg.Add("HostInfo", MyServerInfo)
        tMsg.Add("Channel", internalFileName)
        tMsg.Add("GroupGUID", group.Id)

        ' pass the fully completed game group. let the other end worry about what to do with that data.
        tMsg.Add("GameGroup", group)
        SendServerMessage(NodeConnection.ConnectionType.CommServer, tMsg)
    End Sub

#Region "Utility Functions"

    ''' <summary>Looks up a GameGroup object by GUID.</summary>
    Private Function GroupIdToGameGroup(ByVal groupId As Guid) As GameGroup
        Dim localGameGroup As GameGroup = DirectCast(GameGroups.Item(groupId), GameGroup)
        If localGameGroup Is Nothing Then
            Throw New TGException(String.Concat(FileName, " : GroupIdToGameGroup Exception Failed because group '", _
                                                groupId.ToString(), _
                                                "' does not exist."))
        End If
        Return localGameGroup
    End Function
#End Region ' Utility Functions

    ' **************** Convert from client to frontend

#Region "TEST CONSTANTS AND CORRESPONDING FUNCTIONS --- OVERRIDEN BY SERVERS"

    Private Function CreateGroup(ByVal sGame As String) As GameGroup
        Dim iGrp As New GameGroup(sGame, MyServerInfo)
        iGrp.Id = Guid.NewGuid()
        For i As Integer = 0 To NumPlayers - 1
            Dim tmpP As New GamePerson(Guid.NewGuid, CreateNick(i), CreateLoginName(i))
            tmpP.PlayerNumber = i
            iGrp.PlayerAdd(tmpP)
        Next
        Return iGrp
    End Function

    Private Shared Function CreateNick(ByVal i As Integer) As String
        Dim sName() As String = {"TestZero", "TestOne", "TestTwo", "TestThree", _
                                 "TestFour", "TestFive", "TestSix", "TestSeven", _
                                 "TestEight", "TestNine", "TestTen"}
        If i <= 10 Then
            Return (sName(i))
        Else
            Return "Test_" & CStr(i)
        End If
    End Function

    Private Shared Function CreateLoginName(ByVal i As Integer) As String
        Dim sName() As String = {"AccountZero", "AccountOne", "AccountTwo", "AccountThree", _
                                 "AccountFour", "AccountFive", "AccountSix", "AccountSeven", _
                                 "AccountEight", "AccountNine", "AccountTen"}
        If i <= 10 Then
            Return (sName(i))
        Else
            Return "Account_" & CStr(i)
        End If
    End Function
#End Region

    Protected Overrides Function CanSendServerMessage() As Boolean
        Return True
    End Function  ' Allow sending all messages.
    Protected Overrides Function CanHandleOnTGBeatMsg() As Boolean
        Return True
    End Function  ' Allow all messages for now

End Class 'TGDaemonClass
