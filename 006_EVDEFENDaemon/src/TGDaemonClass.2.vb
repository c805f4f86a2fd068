Imports System.IO
Imports System.Runtime.Serialization
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Threading
Imports EVDEFEN.Base
Imports EVDEFEN.Base.Globalization

<EVDEFEN.Base.Description(1, "Interface to the PelraLin system for a game server. Handles the underlying communication and manages" & _
"groups of games. Also detects when a new game groups clients are all connected and raises " & _
"events to notify of gamestate (start, over, etc.). This object is also responsible for sending and " & _
"receiving messages to game players.")> _
Public Class TGDaemonClass
    Inherits TGNodeServer

    Private m_GameGroups As New Hashtable
    Private ChannelName As String
    Private CommConnection As NodeConnection
    Private LastGroup As GameGroup
    Private NumPlayers As Integer
    Private tmr As System.Threading.Timer
    Private mSimulatedMqDelay As Integer
    Private HeldMessagesList As New Hashtable
    Private mTestMsgCount As Integer
    Private mIsTestHarnessMode As Boolean  ' indicates whether or not we are in test mode
    Private HoldMessages As Boolean
    Private HeldMessages As Boolean
    Private Listener As SharedMemory.SharedMemClass
    Private ClientToPlayerGuid As New Hashtable
    Private PlayerGuidToClient As New Hashtable
    Private PlayerGuidToSender As New Hashtable
    Private mPendingAdminConnectedMessages As Hashtable

#Region " Events raised to the GameDaemon "

    Public Delegate Sub AdminMsgEventHandler(ByVal sender As Object, ByVal e As AdminMsgEventArgs)
    Public Delegate Sub DeadGroupEventHandler(ByVal sender As Object, ByVal e As DeadGroupEventArgs)
    Public Delegate Sub NewGroupEventHandler(ByVal sender As Object, ByVal e As NewGroupEventArgs)
    Public Delegate Sub PlayerDataEventHandler(ByVal sender As Object, ByVal e As PlayerDataEventArgs)
    Public Delegate Sub PlayerMsgEventHandler(ByVal sender As Object, ByVal e As PlayerMsgEventArgs)
    Public Delegate Sub PostErrorEventHandler(ByVal sender As Object, ByVal e As PostErrorEventArgs)

    ' these are to support incomming communications
    <EVDEFEN.Base.Description(0, "A message from the PelraLin server system has arrived.")> _
    Public Event AdminMsgEvent As AdminMsgEventHandler
    <EVDEFEN.Base.Description(0, "An error has occurred which we want to post back to the GameDaemon. This can in-turn cause a " & _
        "diagnostic message to be sent to the DaemonHarness.")> _
    Public Event PostErrorEvent As PostErrorEventHandler
    <EVDEFEN.Base.Description(0, "A DataBlock from a player has arrived.")> _
    Public Event PlayerDataEvent As PlayerDataEventHandler
    <EVDEFEN.Base.Description(0, "A message from a player has arrived.")> _
    Public Event PlayerMsgEvent As PlayerMsgEventHandler
    ' these are for new and dead objects...
    <EVDEFEN.Base.Description(0, "Group is dead or stalled, daemon should clean up any related resources.")> _
    Public Event DeadGroupEvent As NewGroupEventHandler
    <EVDEFEN.Base.Description(0, "A new group has attached to our game server.")> _
    Public Event NewGroupEvent As NewGroupEventHandler

#End Region

#Region " Properties "

    Public Shared ReadOnly Property MaxDataBlockSize() As Integer
        Get
            Return 128000 ' 128 kb
        End Get
    End Property

    <EVDEFEN.Base.Description(0, "Gets or sets a hashtable containing group objects. Indexed on Group GUID")> _
    Public ReadOnly Property GameGroups() As Hashtable
        Get
            Return m_GameGroups
        End Get
    End Property

    <EVDEFEN.Base.Description(0, "Returns a boolean indicating whether the Daemon Harness is in test mode or not.")> _
    Public ReadOnly Property IsTestHarnessMode() As Boolean
        Get
            Return mIsTestHarnessMode
        End Get
    End Property

    <EVDEFEN.Base.Description(0, "Returnes a ServerInfo object which contains detailed information about the Daemon Harness server.")> _
    Public Overrides ReadOnly Property Info() As ServerInfo
        Get
            Return MyServerInfo
        End Get
    End Property

    <EVDEFEN.Base.Description(0, "Returnes a string which contains the name of this node server.")> _
    Public Overrides ReadOnly Property ServerName() As String
        Get
            Return "TGDataHarness"
        End Get
    End Property

    Protected Overrides ReadOnly Property FileName() As String
        Get
            Return ChannelName
        End Get
    End Property

#End Region

#Region " Constructor / Destructor etc. "

    ' there needs to be a default constructor
    ' if someone is making a real server, with remoting and all, they don't
    ' need to set any properties up, they can do it through remoting...
    ' if not, they do need to set up several things up...
    <EVDEFEN.Base.Description(0, "The class constructor, initializes the server.")> _
    Public Sub New()
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If Not Me.IsDisposed Then
                If disposing Then
                    ' cleanup here...
                    If Not CommConnection Is Nothing Then
                        CommConnection.Dispose()
                        GC.SuppressFinalize(CommConnection)
                    End If
                    If Not Me.Listener Is Nothing Then
                        CType(Me.Listener, SharedMemory.MemClass).Dispose()
                        GC.SuppressFinalize(Me.Listener)
                        ErrorManagement.TGWriteLine(Me.FileName & ": DaemonHarness Server- Listener Stopped")
                        ErrorManagement.TGWriteLine(Me.FileName & ": Disposed managed resources.")
                    End If
                    If Not tmr Is Nothing Then
                        tmr.Dispose()
                        tmr = Nothing
                    End If
                End If
            End If
        Catch ex As Exception
            LogMessage("Exception: " & ChannelName & " Dispose " & ex.Message)
            Throw
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    <EVDEFEN.Base.Description(0, "Properly closes down the server connections, disposing of resources as necessary.")> _
    Public Overrides Sub Shutdown()
        'Stop the server

        Me.LogMessage("Server shutting down. . .")
        If Me.IsTestHarnessMode Then
            Return
        End If
        If Not CommConnection Is Nothing Then
            SendDisconnectMessage()
        End If
        If Not (Me.MyTimer Is Nothing) Then
            Me.MyTimer.Dispose()
            Me.MyTimer = Nothing
        End If
        If Not (Me.MyBeatQ Is Nothing) Then
            ' we connected to the beat server
            Me.MyBeatQ.Disable()
            RemoveHandler CommConnection.MsgReceivedEvent, AddressOf Me.OnTGBeatMsg
            Me.MyBeatQ.Disconnect()
        End If
        If Not (CommConnection Is Nothing) Then
            CommConnection.Disable()
            RemoveHandler CommConnection.MsgReceivedEvent, AddressOf Me.OnTGMsg
            CommConnection.Disconnect()
        End If
    End Sub

#End Region

#Region " MessageQueue Management "

    Private Sub SetupTestMessageQueueManagement()
        PlayerGuidToClient.Clear()
        PlayerGuidToSender.Clear()
        ClientToPlayerGuid.Clear()
        Dim LastError As SharedMemory.MemClass.ExpectedErrorTypes
        If Me.Listener Is Nothing Then
            Me.Listener = SharedMemory.SharedMemClass.MakeListener(2000, "TestHarnessSvrQ", LastError)
            If Me.Listener Is Nothing OrElse LastError <> SharedMemory.MemClass.ExpectedErrorTypes.AllOK Then
                Throw New EVDEFEN.Base.TGException(Me.FileName & ": StartDaemonQTestListener Exception Could not create Listener. LastErr=" & LastError.ToString())
            End If
            AddHandler CType(Me.Listener, SharedMemory.MemClass).DataReceived, AddressOf Me.OnMsgReceivedTest
            ErrorManagement.TGWriteLine(Me.FileName & ": DaemonHarness Server- Listener Started")
        End If
    End Sub

#End Region

#Region " Config Files Managment... "

    <EVDEFEN.Base.Description(1, "Loads application settings from the settings.config xml configuration file.")> _
    Protected Overrides Sub LoadConfiguration()
        ' normally loaded from config file, 
        'but we could peek at registry here if we wanted to 
        '(depending on our startup requirements)
        Dim myHostName As String = System.Net.Dns.GetHostName
        Dim myHostEntry As System.Net.IPHostEntry = System.Net.Dns.Resolve(myHostName)
        Dim myIP As String = myHostEntry.AddressList(0).ToString()
        MyServerInfo = New ServerInfo(myIP, myHostName, ServerInfo.ServerType.GameServer, New Hashtable(), New Hashtable(), 0, ChannelName)

        ' First try to find the ini file in the user's platform-specific application 
        '   data directory (C:\Documents and Settings\<user>\Application Data\PelraLin).
        '   If that's not found, try to find it in the application's start-up directory
        '   (e.g. C:\Games).
        Dim iniFileAndPath As String = NativeMethods.GetLocalUserProfilePath() & ChannelName & ".ini"
        Dim ini As New FileInfo(iniFileAndPath)
        If Not ini.Exists Then
            iniFileAndPath = System.Windows.Forms.Application.StartupPath & "\" & ChannelName & ".ini"
        End If

        Dim ls2 As String
        Dim ls As String
        NativeMethods.GetPrivateProfileString("", "NumPlayers", CStr(CInt("-1")), ls, iniFileAndPath)
        NumPlayers = Int32.Parse(ls, TGCultureInfo.NumberFormat)
        NativeMethods.GetPrivateProfileString("", "MilliSecsLatency", CStr(CInt("0")), ls2, iniFileAndPath)
        mSimulatedMqDelay = Int32.Parse(ls2, TGCultureInfo.NumberFormat)

        ' Load running configuration.
        NativeMethods.GetPrivateProfileString("", "QueueServer", myHostName, Me.BeatServer, iniFileAndPath)
        NativeMethods.GetPrivateProfileString("", "Logging", CStr(True), IsLogging, iniFileAndPath)
        ErrorManagement.TGWriteLine(Me.FileName & ": Loaded '" & iniFileAndPath & "' ")

        If NumPlayers >= 0 Then
            mIsTestHarnessMode = True
        End If
    End Sub

    <EVDEFEN.Base.Description(1, "Saves application settings to the settings.config xml configuration file.")> _
    Protected Overrides Sub SaveConfiguration()

    End Sub

#End Region

#Region " Sending Messages "

    Public Overloads Sub LogMessage(ByVal message As String)
        LogMessage(message, Me.MyServerInfo.NodeServers)
    End Sub

#End Region

#Region " Receiving Messages "

    Private Sub OnMsgReceivedTest()
        Dim ci As System.Globalization.CultureInfo = Thread.CurrentThread.CurrentUICulture
        Dim TestMsg As Hashtable
        If HoldMessages Then
            HeldMessages = True
        Else
            HeldMessages = False
            Dim Result As Boolean
            Do
                Result = Listener.ReceiveQueueData(TestMsg)
                If Not TestMsg Is Nothing Then
                    If tmr Is Nothing Then
                        tmr = New System.Threading.Timer(New TimerCallback(AddressOf Me.DequeueHeldTestMsg), Nothing, 100, 100)
                    End If
                    Dim endTicks As Long
                    Dim TestMsgClass As EVDEFEN.Base.TGMsgClass
                    Dim endTime As Date = Now.AddMilliseconds(mSimulatedMqDelay)
                    endTicks = endTime.Ticks
                    SyncLock HeldMessagesList
                        If HeldMessagesList.Count > 0 Then
                            While HeldMessagesList.ContainsKey(endTicks.ToString(ci))
                                endTicks += 1
                            End While
                        End If
                        TestMsgClass = New EVDEFEN.Base.TGMsgClass(TestMsg)
                        ErrorManagement.TGWriteLine(TestMsgClass.Dump)
                        HeldMessagesList.Add(endTicks.ToString(ci), TestMsgClass)
                    End SyncLock
                End If
            Loop While Result
        End If
    End Sub

    Protected Overrides Sub OnTGMsg(ByVal sender As Object, ByVal e As MsgReceivedEventArgs)
        Try
            Dim cm As EVDEFEN.Base.TGMsgClass = e.Msg
            Dim rh As ServerInfo = cm.Item("HostInfo")
            LogMessage("MSMQ: GameQ --> S [" & Len(e.RawMsg) & "] (" & ChannelName & ")" & System.Environment.NewLine & cm.Dump & System.Environment.NewLine, cm.Hash)

            PopulateRemoteNodeTable(rh)
            Select Case cm.Type
                Case EVDEFEN.Base.TGMsgClass.TGClientMsgs.GameMsg
                    MessageHandlerGame(cm)
                Case EVDEFEN.Base.TGMsgClass.TGClientMsgs.CommMsg
                    MessageHandlerQComm(cm)
            End Select
        Catch ex As Exception
            LogMessage("Exception: " & ChannelName & " OnTGMsg " & ex.Message)
            Throw
        End Try
    End Sub

    Protected Overrides Sub OnTGBeatMsg(ByVal sender As Object, ByVal e As MsgReceivedEventArgs)
        Try
            Dim mTGMsg As EVDEFEN.Base.TGMsgClass = e.Msg
            ErrorManagement.TGWriteLine(Me.FileName & ": MSMQ: BeatQ --> S [" & Len(mTGMsg.GetStringFromMsg) & "]" & System.Environment.NewLine & mTGMsg.Dump & System.Environment.NewLine)
            Select Case mTGMsg.Type
                Case EVDEFEN.Base.TGMsgClass.TGClientMsgs.HeartbeatMsg
                    MessageHandlerHeartbeat(mTGMsg)
                Case Else
                    LogMessage(Me.ChannelName & ": Unhandled TGMsg type ' " & mTGMsg.Type.ToString & "' received via MSMQ!")
            End Select
        Catch ex As Exception
            LogMessage("Exception: " & ChannelName & " OnTGBeatMsg " & ex.Message)
            Throw
        End Try
    End Sub

#End Region

#Region " Sending / Receiving / Serializing Messages and Data "

    <EVDEFEN.Base.Description(1, "Send a message to a particular player within a group.")> _
    <EVDEFEN.Base.Remarks("Throws TGException")> _
    Public Sub InternalMsgToPlayer(ByVal groupId As Guid, ByVal playerNumber As Integer, ByVal messageData As Hashtable, ByVal autoStart As Boolean)
        If messageData Is Nothing Then
            Throw New ArgumentNullException("messageData")
        End If

        ' Find the group on the server...
        Dim serializedMessage() As Byte
        Dim findGroup As GameGroup = GroupIdToGameGroup(groupId)
        If Not findGroup.Players.Contains(playerNumber) Then
            Throw New TGException(Me.FileName & " : MsgToPlayer Exception Failed because the player with PlayerNumber=" & playerNumber.ToString(Thread.CurrentThread.CurrentUICulture) & " could not be found in the group.")
        End If
        findGroup.LastTraffic = Now()
        findGroup.TotalMessages += 1
        Dim player As GamePerson = CType(findGroup.Players(playerNumber), GamePerson)

        ' payload can be any Hashtable
        serializedMessage = SerializeObjectToByteArray(messageData)
        Dim myTGMsg As New TGMsgClass(TGMsgClass.TGClientMsgs.GameMsg)
        myTGMsg.Add("SubType", TGMsgClass.GameMsgSubtype.UserMsg)
        myTGMsg.Add("Data", serializedMessage)
        myTGMsg.Add("GUIDp", player.Id)
        If autoStart Then
            myTGMsg.Add("AutoStart", True)
            myTGMsg.Add("GameName", ChannelName)
        End If

        findGroup.TotalBytes += myTGMsg.ToString.Length
        If IsTestHarnessMode Then
            TestMsgToPlayer(groupId, player.Id, myTGMsg)
        Else
            SendMsgToPlayer(groupId, player.Id, myTGMsg)
        End If
    End Sub

    <EVDEFEN.Base.Description(1, "Send a message to all players within a group.")> _
    <EVDEFEN.Base.Remarks("Throws TGException")> _
    Private Sub InternalMsgToGroup(ByVal groupId As Guid, ByVal messageData As Hashtable, ByVal autoStart As Boolean)
        If messageData Is Nothing Then
            Throw New ArgumentNullException("messageData")
        End If

        ' Find the group on the server...
        Dim serializedMessage() As Byte
        Dim findGroup As GameGroup = GroupIdToGameGroup(groupId)
        findGroup.LastTraffic = Now()
        findGroup.TotalMessages += 1

        ' payload can be any Hashtable
        serializedMessage = SerializeObjectToByteArray(messageData)
        Dim myTGMsg As New TGMsgClass(TGMsgClass.TGClientMsgs.GameMsg)
        myTGMsg.Add("SubType", TGMsgClass.GameMsgSubtype.UserMsg)
        myTGMsg.Add("Data", serializedMessage)
        myTGMsg.Add("GroupGUID", groupId)
        If autoStart Then
            myTGMsg.Add("AutoStart", True)
            myTGMsg.Add("GameName", ChannelName)
        End If

        findGroup.TotalBytes += myTGMsg.ToString.Length
        If IsTestHarnessMode Then
            TestMsgToGroup(myTGMsg)
        Else
            SendMsgToGroup(myTGMsg)
        End If
    End Sub

    <EVDEFEN.Base.Description(1, "Send a message to a particular player within a group. The message may cause a launch-on-demand game " & _
    "to be run, when the message is recieved by the client.")> _
    <EVDEFEN.Base.Remarks("Throws TGException")> _
    Public Sub AutoStartMsgToPlayer(ByVal groupId As Guid, ByVal playerNumber As Integer, ByVal messageData As Hashtable)
        InternalMsgToPlayer(groupId, playerNumber, messageData, True)
    End Sub
    <EVDEFEN.Base.Description(1, "Send a message to a particular player within a group.")> _
    <EVDEFEN.Base.Remarks("Throws TGException")> _
    Public Sub MsgToPlayer(ByVal groupId As Guid, ByVal playerNumber As Integer, ByVal messageData As Hashtable)
        InternalMsgToPlayer(groupId, playerNumber, messageData, False)
    End Sub

    <EVDEFEN.Base.Description(1, "Send an message to all players within a group. The message may cause a launch-on-demand game " & _
    "to be run, when the message is recieved by the client.")> _
    <EVDEFEN.Base.Remarks("Throws TGException")> _
    Public Sub AutoStartMsgToGroup(ByVal groupId As Guid, ByVal messageData As Hashtable)
        InternalMsgToGroup(groupId, messageData, True)
    End Sub
    <EVDEFEN.Base.Description(1, "Send a message to all players within a group.")> _
    <EVDEFEN.Base.Remarks("Throws TGException")> _
    Public Sub MsgToGroup(ByVal groupId As Guid, ByVal messageData As Hashtable)
        InternalMsgToGroup(groupId, messageData, False)
    End Sub


    <EVDEFEN.Base.Description(1, "Mark the time the game started on the game group object, important for saving accurate game" & _
    " results.")> _
    <EVDEFEN.Base.Remarks("Throws TGException")> _
    Public Sub GameStartedForGroup(ByVal groupId As Guid)
        Dim group As GameGroup = GroupIdToGameGroup(groupId)
        group.StartTime = Now()
    End Sub

    <EVDEFEN.Base.Description(1, "Mark the time the game ended and the total moves on the game group object, " & _
    "saves the game results.")> _
    Public Sub GameOverForGroup(ByVal groupId As Guid, ByVal totalMoves As Long, ByVal players As Hashtable)
        If players Is Nothing Then
            Throw New ArgumentNullException("players")
        End If
        Dim group As GameGroup = GroupIdToGameGroup(groupId)
        group.EndTime = Now()
        group.TotalMoves = totalMoves
        ' persist game over results.
        If Not IsTestHarnessMode Then
            PersistGameOverResults(group)
        End If
    End Sub

    <EVDEFEN.Base.Description(1, "For a particular player, write a custom data object, that implements ISerializable, to a " & _
        "persistent data store. The custom data object may not be greater than 128kb.")> _
    <EVDEFEN.Base.Remarks("Throws TGException")> _
    Public Sub StoreDataBlock(ByVal groupId As Guid, ByVal playerNumber As Integer, ByVal customData As ISerializable)
        If customData Is Nothing Then
            customData = Me.MyServerInfo
        End If
        Dim group As GameGroup = GroupIdToGameGroup(groupId)
        If Not group.Players.Contains(playerNumber) Then
            Throw New EVDEFEN.Base.TGException(Me.FileName & ": StoreDataBlock Exception Failed because the player with PlayerNumber=" & playerNumber.ToString(Thread.CurrentThread.CurrentUICulture) & " could not be found in the group.")
        End If

        ' set up message class for Comm server
        Dim player As GamePerson = CType(group.Players(playerNumber), GamePerson)
        Dim serializedDataBlock() As Byte = SerializeObjectToByteArray(customData)
        If serializedDataBlock.Length > MaxDataBlockSize Then
            Throw New EVDEFEN.Base.TGException(Me.FileName & ": StoreDataBlock Exception Failed to store player data because it's too large (" & serializedDataBlock.Length & " bytes) to be stored.")
        End If
        If IsTestHarnessMode Then
            WriteByteArrayToStream(playerNumber, serializedDataBlock)
            Dim ci As System.Globalization.CultureInfo = Thread.CurrentThread.CurrentUICulture
            Dim sData As String = TripleDES.ByteArrayToString(serializedDataBlock)
            ErrorManagement.TGWriteLine(Me.FileName & ": Stored " & serializedDataBlock.Length.ToString(ci) & " byte data block for player " & player.PlayerNumber.ToString(ci) & ": " & sData)
        Else
            ErrorManagement.TGWriteLine(Me.FileName & ": Sending GameDaemon store data request to comm server.")
            Dim myTGMsg As New TGMsgClass(TGMsgClass.TGClientMsgs.GameMsg)
            myTGMsg.Add("SubType", TGMsgClass.GameMsgSubtype.StoreDataBlock)
            myTGMsg.Add("HostInfo", Me.MyServerInfo)
            myTGMsg.Add("Channel", ChannelName)
            myTGMsg.Add("GUIDp", player.Id)
            myTGMsg.Add("GroupGUID", groupId)
            myTGMsg.Add("Data", serializedDataBlock)
            SendServerMessage(NodeConnection.ConnectionType.CommServer, myTGMsg)
        End If
    End Sub

    <EVDEFEN.Base.Description(1, "For a particular player, read a custom block of data from a persistent data store." & _
     " Your object will be returned via the PlayerDataEventArgs object in the PlayerData property, on the " & _
     "PlayerDataEvent event.")> _
    <EVDEFEN.Base.Remarks("Throws TGException")> _
    Public Sub RetrieveDataBlock(ByVal groupId As Guid, ByVal playerNumber As Integer)
        ' set up message class for comm server
        Dim group As GameGroup = GroupIdToGameGroup(groupId)
        If Not group.Players.Contains(playerNumber) Then
            Throw New EVDEFEN.Base.TGException(Me.FileName & ": RetrieveDataBlock Exception Failed because the player with PlayerNumber=" & playerNumber.ToString(Thread.CurrentThread.CurrentUICulture) & " could not be found in the group.")
        End If
        Dim player As GamePerson = CType(group.Players(playerNumber), GamePerson)
        If IsTestHarnessMode Then
            Dim sData As String
            Dim byteData As Byte()
            Dim lengthBytes As Long = ReadByteArrayFromStream(playerNumber, byteData)
            Dim reply As New TGMsgClass(TGMsgClass.TGClientMsgs.GameMsg)
            reply.Add("SubType", TGMsgClass.GameMsgSubtype.RetrieveDataBlockReply)
            reply.Add("HostInfo", Me.MyServerInfo)
            reply.Add("Channel", ChannelName)
            reply.Add("GUIDp", player.Id)
            reply.Add("GroupGUID", groupId)
            If Not (byteData Is Nothing) AndAlso (lengthBytes >= 0) Then
                Dim ci As System.Globalization.CultureInfo = Thread.CurrentThread.CurrentUICulture
                sData = TripleDES.ByteArrayToString(byteData)
                ErrorManagement.TGWriteLine(Me.FileName & ": Retrieved " & byteData.Length.ToString(ci) & " byte data block for player " & player.PlayerNumber.ToString(ci) & ": " & sData)
                reply.Add("Data", byteData)
            End If
            OnTGMsg(Me, New MsgReceivedEventArgs(reply))
        Else
            ErrorManagement.TGWriteLine(Me.FileName & ": Sending GameDaemon retrieve data request to comm server.")
            Dim myTGMsg As New TGMsgClass(TGMsgClass.TGClientMsgs.GameMsg)
            myTGMsg.Add("SubType", TGMsgClass.GameMsgSubtype.RetrieveDataBlock)
            myTGMsg.Add("HostInfo", Me.MyServerInfo)
            myTGMsg.Add("Channel", ChannelName)
            myTGMsg.Add("GUIDp", player.Id)
            myTGMsg.Add("GroupGUID", groupId)
            SendServerMessage(NodeConnection.ConnectionType.CommServer, myTGMsg)
        End If
    End Sub

    <EVDEFEN.Base.Description(1, "For a particular group, turn on/off receiving of messages.")> _
    Public Sub HoldMyMessages(ByVal groupId As Guid, ByVal hold As Boolean)
        HoldMessages = hold
        If IsTestHarnessMode Then
            If Not HoldMessages AndAlso HeldMessages Then
                OnMsgReceivedTest()
            End If
        ElseIf hold Then
            Me.CommConnection.Disable()
        Else
            Me.CommConnection.Enable()
        End If
    End Sub

    <EVDEFEN.Base.Description(1, "Send a 'Game Over' message to all players within a group and store game results.")> _
    <EVDEFEN.Base.Remarks("Throws TGException")> _
    Public Sub GameOverMsgToGroup(ByVal groupId As Guid)
        Dim myTGMsg As New EVDEFEN.Base.TGMsgClass(EVDEFEN.Base.TGMsgClass.TGClientMsgs.GroupMsg)
        myTGMsg.Add("SubType", EVDEFEN.Base.TGMsgClass.GroupMsgSubtype.ForceGameOver)
        myTGMsg.Add("GroupGUID", groupId)
        If IsTestHarnessMode Then
            TestMsgToGroup(myTGMsg)
        Else
            SendMsgToGroup(myTGMsg)
        End If
    End Sub

    Private Function SerializeObjectToByteArray(ByVal data As ISerializable) As Byte()
        Dim result() As Byte = Nothing
        Dim ms As New MemoryStream
        Try
            Dim bf As New BinaryFormatter
            bf.Serialize(ms, data)
            result = ms.ToArray()
        Catch ex As SerializationException
            LogMessage("Exception: " & ChannelName & " SerializeObjectToByteArray " & ex.Message)
        Finally
            If Not ms Is Nothing Then
                ms.Close()
            End If
        End Try
        Return result
    End Function

    Private Function DeserializeByteArrayToObject(ByVal data As Byte()) As ISerializable
        Dim result As ISerializable = Nothing
        Dim ms As New MemoryStream
        Try
            Dim bf As New BinaryFormatter
            ms.Write(data, 0, data.Length)
            ms.Position = 0
            result = CType(bf.Deserialize(ms), ISerializable)
        Catch ex As SerializationException
            LogMessage("Exception: " & ChannelName & " DeserializeByteArrayToObject " & ex.Message)
            RaiseEvent PostErrorEvent(Me, New PostErrorEventArgs("An error occurred while Deserializing a " & ChannelName & " message: " & vbCrLf & ex.Message & _
                vbCrLf & "Please check the types you are passing in at message creation time, " & vbCrLf & _
                "and make sure they exist on the server as well, and with exactly the same fully specified type name."))
        Finally
            If Not ms Is Nothing Then
                ms.Close()
            End If
        End Try
        Return result
    End Function

    Private Function WriteByteArrayToStream(ByVal playerNumber As Integer, ByVal dataArray As Byte()) As Long
        Dim fs As FileStream = Nothing
        Dim bytesWritten As Long
        Dim ci As System.Globalization.CultureInfo = Thread.CurrentThread.CurrentUICulture
        bytesWritten = -1
        Try
            fs = New FileStream(ChannelName & "-Player-" & playerNumber.ToString(ci) & "-DataBlock.dat", FileMode.Create)
            fs.Write(dataArray, 0, dataArray.Length)
            bytesWritten = dataArray.Length
        Catch ex As IOException
            LogMessage("Exception: " & ChannelName & " WriteByteArrayToStream " & ex.Message)
        Finally
            If Not fs Is Nothing Then
                fs.Close()
            End If
        End Try
        Return bytesWritten
    End Function

    Private Function ReadByteArrayFromStream(ByVal playerNumber As Integer, ByRef dataArray As Byte()) As Long
        Dim fs As FileStream = Nothing
        Dim bytesRead As Long
        Dim ci As System.Globalization.CultureInfo = Thread.CurrentThread.CurrentUICulture
        bytesRead = -1
        Try
            Dim dataFileName As String = ChannelName & "-Player-" & playerNumber.ToString(ci) & "-DataBlock.dat"
            Dim fi As New FileInfo(dataFileName)
            If fi.Exists Then
                dataArray = New Byte(CInt(fi.Length) - 1) {}
                fs = New FileStream(dataFileName, FileMode.Open, FileAccess.Read)
                fs.Read(dataArray, 0, CInt(fi.Length))
                bytesRead = dataArray.Length
            End If
        Catch ex As IOException
            LogMessage("Exception: " & ChannelName & " ReadByteArrayFromStream " & ex.Message)
        Finally
            If Not fs Is Nothing Then
                fs.Close()
            End If
        End Try
        Return bytesRead
    End Function

#End Region

#Region " Message Handlers "

    Private Sub MessageHandlerTest(ByVal msg As TGMsgClass)
        Dim result As Guid
        Try
            If msg.Type <> TGMsgClass.TGClientMsgs.GameMsg Then
                Throw New EVDEFEN.Base.TGException(Me.FileName & ": MessageHandlerTest Exception Message type is not TGMsgClass.TGClientMsgs.GameMsg")
            End If
            If msg.Contains("Data") Then
                If Not msg.Contains("ClientAppAddress") Then
                    Throw New EVDEFEN.Base.TGException(Me.FileName & ": MessageHandlerTest Exception ClientAppAddress doesn't exist in message.")
                End If
            Else
                mTestMsgCount += 1
                If mTestMsgCount > Me.NumPlayers Then
                    mTestMsgCount = 1
                End If
                If mTestMsgCount = 1 Then
                    Dim group As GameGroup = MakeGameGroupFromTestFile(Me.ChannelName)
                    GameGroups.Add(group.Id, group)
                    LastGroup = group
                    If group.Players.Count = 0 Then
                        ReadyToPlay(group)
                    End If
                End If
                If Not msg.Contains("ClientAppAddress") Then
                    Throw New EVDEFEN.Base.TGException(Me.FileName & ": MessageHandlerTest Exception ClientAppAddress doesn't exist in message.")
                End If
                Dim player As GamePerson = Nothing
                If LastGroup.Players.Count = 0 Then
                    Throw New EVDEFEN.Base.TGException(Me.FileName & ": MessageHandlerTest Exception Players.Count = 0")
                End If
                For i As Integer = 0 To LastGroup.Players.Count - 1
                    player = CType(LastGroup.Players(i), GamePerson)
                    If player Is Nothing Then
                        Throw New EVDEFEN.Base.TGException(Me.FileName & ": MessageHandlerTest Exception Player not found for specified player number = " & i)
                    End If
                    If Not PlayerGuidToClient.Contains(player.Id) Then
                        result = player.Id
                        Exit For
                    End If
                Next
                If result.Equals(player.Id) Then
                    ClientToPlayerGuid.Add(msg("ClientAppAddress"), result)
                    PlayerGuidToClient.Add(result, msg("ClientAppAddress"))
                    Dim ia As String = CType(msg("ClientAppAddress"), String)
                    Dim LastError As SharedMemory.MemClass.ExpectedErrorTypes
                    Dim sender As SharedMemory.SharedMemClass = SharedMemory.SharedMemClass.MakeSender(ia, LastError)
                    If sender Is Nothing OrElse LastError <> SharedMemory.MemClass.ExpectedErrorTypes.AllOK Then
                        Throw New EVDEFEN.Base.TGException(Me.FileName & ": MessageHandlerTest Exception Could not create sender object. LastErr=" & LastError.ToString())
                    End If
                    PlayerGuidToSender.Add(result, sender)
                Else
                    Throw New EVDEFEN.Base.TGException(Me.FileName & ": MessageHandlerTest Exception Could not find free GameGroup player to link to.")
                End If
            End If

            msg.Add("GUIDp", ClientToPlayerGuid(msg("ClientAppAddress")))
            msg.Remove("ClientAppAddress")

            If msg.Contains("GroupGUID") Then
                msg("GroupGUID") = Me.LastGroup.Id
            Else
                msg.Add("GroupGUID", Me.LastGroup.Id)
            End If
            If msg.Contains("HostInfo") Then
                msg("HostInfo") = Me.LastGroup.Server
            Else
                msg.Add("HostInfo", Me.LastGroup.Server)
            End If
            OnTGMsg(Me, New MsgReceivedEventArgs(msg))
        Catch ex As EVDEFEN.Base.TGException
            LogMessage("Exception: " & ChannelName & " MessageHandlerTest " & ex.Message)
            If Not tmr Is Nothing Then
                'stop the DequeueHeldTestMsg timer
                tmr.Dispose()
                tmr = Nothing
            End If
        End Try
    End Sub

    Private Sub MessageHandlerGame(ByVal msg As TGMsgClass)
        Dim playerGuid As Guid = msg("GUIDp")
        Dim groupId As Guid = msg("GroupGUID")
        Dim group As GameGroup = GroupIdToGameGroup(groupId)
        group.LastTraffic = Now()
        group.TotalMessages += 1
        group.TotalBytes += msg.ToString.Length
        If Not (msg.Contains("SubType")) Then
            msg.Add("SubType", TGMsgClass.GameMsgSubtype.UserMsg)
        End If
        Select Case CType(msg("SubType"), Integer)
            Case TGMsgClass.GameMsgSubtype.StoreDataBlock, _
                 TGMsgClass.GameMsgSubtype.RetrieveDataBlock, _
                 TGMsgClass.GameMsgSubtype.WriteGameResults
                'this section is handled by the child class 
                Return
            Case TGMsgClass.GameMsgSubtype.RetrieveDataBlockReply
                If Me.IsTestHarnessMode Then
                    EVDEFEN.Base.ErrorManagement.TGWriteLine(Me.FileName & ": Received GameDaemon custom data message from Test Harness.")
                Else
                    EVDEFEN.Base.ErrorManagement.TGWriteLine(Me.FileName & ": Received GameDaemon custom data reply from comm server.")
                End If

                ' construct customData object
                ' payload can be any serializable object
                Dim serializedObject() As Byte
                Dim customData As ISerializable
                If msg.Contains("Data") Then
                    serializedObject = msg("Data")
                    If serializedObject Is Nothing Then
                        Throw New EVDEFEN.Base.TGException(Me.FileName & ": MessageHandlerGame Exception CustomDataBlock message missing 'Data'.")
                    End If
                    customData = DeserializeByteArrayToObject(CType(msg("Data"), Byte()))
                Else
                    customData = Nothing
                End If

                ' we should raise the event telling the game daemon that the data object
                ' has arrived
                RaiseEvent PlayerDataEvent(Me, New PlayerDataEventArgs(groupId, CInt(group.PlayerGuidToNumber(playerGuid)), customData))

            Case Else

                If msg.Contains("Data") Then

                    ' construct custom message object
                    ' payload can be any Hashtable
                    Dim customMessage As System.Collections.Hashtable = CType(DeserializeByteArrayToObject(msg("Data")), Hashtable)

                    ' raise the event telling the game daemon that the message
                    ' has arrived
                    RaiseEvent PlayerMsgEvent(Me, New PlayerMsgEventArgs(groupId, CInt(group.PlayerGuidToNumber(playerGuid)), customMessage))
                Else
                    If Not group.Connected.ContainsKey(playerGuid) Then
                        group.Connected.Add(playerGuid, playerGuid)
                    End If
                    If group.Connected.Count = group.Players.Count Then
                        ReadyToPlay(group)
                    End If
                End If
        End Select
    End Sub

    Private Sub MessageHandlerQComm(ByVal msg As TGMsgClass)
        Select Case CType(msg("SubType"), Integer)
            Case TGMsgClass.CommMsgSubtype.NewGroup
                Try
                    Dim newGroup As GameGroup = msg("Group")
                    GameGroups.Add(newGroup.Id, newGroup)
                Catch ex As ArgumentNullException
                Catch ex As NotSupportedException
                Catch ex As ArgumentException
                    LogMessage("Exception: " & ChannelName & " MessageHandlerQComm " & ex.Message)
                End Try
            Case TGMsgClass.CommMsgSubtype.DeadGroup
                RaiseEvent DeadGroupEvent(Me, New DeadGroupEventArgs(msg("GroupID")))
            Case TGMsgClass.CommMsgSubtype.StartGame
            Case TGMsgClass.CommMsgSubtype.GameOver
        End Select
    End Sub

    Protected Overrides Sub MessageHandlerHeartbeat(ByVal msg As TGMsgClass)
        Select Case (msg("SubType"))
            Case TGMsgClass.HeartbeatMsgSubtype.Startup
                StartupReplyReceived = True
                LogMessage(Me.ChannelName & " received acknowledgement of our Startup message from Heartbeat server.")
            Case TGMsgClass.HeartbeatMsgSubtype.RprStarted '  heartbeat server lost our start message
                StartupReplyReceived = False
                Dim myMsg As New TGMsgClass(TGMsgClass.TGClientMsgs.HeartbeatMsg)
                myMsg.Add("SubType", TGMsgClass.HeartbeatMsgSubtype.Startup)
                myMsg.Add("HostInfo", Me.MyServerInfo)
                LogMessage(Me.ChannelName & " replying to request for a startup message from Heartbeat server.")
                Me.SendServerMessage(NodeConnection.ConnectionType.BeatServer, myMsg)
            Case TGMsgClass.HeartbeatMsgSubtype.ReqStatus ' we are always running...
                ' this is handled automatically by the sendserver message...
            Case TGMsgClass.HeartbeatMsgSubtype.ReqInfo '  look and see if they have logging
                If msg.Contains("Logging") Then
                    IsLogging = CType(msg("Logging"), Boolean)
                End If
                If msg.Contains("UpdateInterval") Then
                    Dim interval As Integer = CInt(msg("UpdateInterval"))
                    Dim success As Boolean = Me.MyTimer.Change(New System.TimeSpan(0), New System.TimeSpan(0, interval, 0))
                    If Not success Then
                        ErrorManagement.TGWriteLine(Me.FileName & ": Failed to update heartbeat timer.")
                    End If
                End If
            Case TGMsgClass.HeartbeatMsgSubtype.ServerShutdown ' heartbeat is shutting down
                StartupReplyReceived = False
                LogMessage(Me.ChannelName & ": Heartbeat server is shutting down.")
        End Select
    End Sub

#End Region

#Region " Transport Message Handlers "

    Private Sub TestMsgToPlayer(ByVal groupId As Guid, ByVal playerGuid As Guid, ByVal msg As TGMsgClass)
        Dim clientAddress As String = CStr(PlayerGuidToClient(playerGuid))
        If Not clientAddress Is Nothing Then
            If PlayerGuidToSender.Contains(playerGuid) Then
                msg.Add("ClientAppAddress", clientAddress)
                Dim sender As SharedMemory.SharedMemClass = CType(PlayerGuidToSender(playerGuid), SharedMemory.SharedMemClass)
                If Not sender.Send(msg.Hash) Then
                    If sender.LastError = SharedMemory.MemClass.ExpectedErrorTypes.ReceiverBusy Then
                        Thread.Sleep(0)
                        If Not sender.Send(msg.Hash) Then
                            Throw New EVDEFEN.Base.TGException(Me.FileName & ": SendMsgToPlayer Exception Could not send message. LastErr=" & sender.LastError.ToString())
                        End If
                    ElseIf sender.LastError = SharedMemory.MemClass.ExpectedErrorTypes.ReceiverNotFound Then
                    Else
                        Throw New EVDEFEN.Base.TGException(Me.FileName & ": SendMsgToPlayer() Exception Could not send message. LastErr=" & sender.LastError.ToString())
                    End If
                End If
                msg.Remove("ClientAppAddress")
            Else
                Throw New EVDEFEN.Base.TGException(Me.FileName & ": SendMsgToPlayer Exception PlayerGuidToSender didn't contains GUIDp")
            End If
        End If
    End Sub

    Private Sub TestMsgToGroup(ByVal msg As TGMsgClass)
        msg.Add("ClientAppAddress", "")
        Dim clientAddress As String
        Dim playerGuid As Guid
        Dim sender As SharedMemory.SharedMemClass
        For Each entry As DictionaryEntry In PlayerGuidToClient
            playerGuid = CType(entry.Key, Guid)
            clientAddress = CStr(entry.Value)
            If PlayerGuidToSender.Contains(playerGuid) Then
                msg("ClientAppAddress") = clientAddress
                sender = CType(PlayerGuidToSender(playerGuid), SharedMemory.SharedMemClass)
                If Not sender.Send(msg.Hash) Then
                    If sender.LastError = SharedMemory.MemClass.ExpectedErrorTypes.ReceiverBusy Then
                        Thread.Sleep(0)
                        If Not sender.Send(msg.Hash) Then
                            Throw New EVDEFEN.Base.TGException(Me.FileName & ": SendMsgToPlayer Exception Could not send message. LastErr=" & sender.LastError.ToString())
                        End If
                    ElseIf sender.LastError = SharedMemory.MemClass.ExpectedErrorTypes.ReceiverNotFound Then
                    Else
                        Throw New EVDEFEN.Base.TGException(Me.FileName & ": SendMsgToPlayer Exception Could not send message. LastErr=" & sender.LastError.ToString())
                    End If
                End If
            Else
                Throw New EVDEFEN.Base.TGException(Me.FileName & ": SendMsgToPlayer Exception PlayerGuidToSender didn't contains GUIDp")
            End If
        Next
        msg.Remove("ClientAppAddress")
    End Sub

    Private Sub SendMsgToPlayer(ByVal groupId As Guid, _
                        ByVal playerGuid As Guid, _
                        ByVal rMsg As TGMsgClass)
        If Not rMsg.Contains("GUIDp") Then
            rMsg.Add("GUIDp", playerGuid)
        Else
            rMsg("GUIDp") = playerGuid
        End If
        If Not rMsg.Contains("GroupGUID") Then
            rMsg.Add("GroupGUID", groupId)
        Else
            rMsg("GroupGUID") = groupId
        End If
        If Not rMsg.Contains("HostInfo") Then
            Dim group As GameGroup = GroupIdToGameGroup(groupId)
            rMsg.Add("HostInfo", group.Server)
        End If
        SendServerMessage(NodeConnection.ConnectionType.CommServer, rMsg)
    End Sub

    Private Sub SendMsgToGroup(ByVal rMsg As TGMsgClass)
        If Not rMsg.Contains("HostInfo") Then
            Dim group As GameGroup = GroupIdToGameGroup(CType(rMsg.Item("GroupGUID"), Guid))
            rMsg.Add("HostInfo", group.Server)
        End If
        SendServerMessage(NodeConnection.ConnectionType.CommServer, rMsg)
    End Sub

    Protected Overrides Sub SendServerMessage(ByVal type As NodeConnection.ConnectionType, ByVal msg As EVDEFEN.Base.TGMsgClass)
        If Not msg.Contains("HostInfo") Then
            LogMessage("MSMQ: Invalid MSMQ Message (" & ChannelName & ") [" & Len(msg.GetStringFromMsg) & "]" & System.Environment.NewLine & msg.Dump & System.Environment.NewLine)
            LogMessage("ERROR: Failed to send an MSMQ (invalid) message.")
        End If

        Dim ri As ServerInfo = msg.Item("HostInfo")
        Select Case type
            Case NodeConnection.ConnectionType.CommServer
                CommConnection.Send(ri.MachineName, type, "gamedata", msg)
                LogMessage("MSMQ: CommQ <== S (" & ChannelName & ") [" & Len(msg.GetStringFromMsg) & "]" & System.Environment.NewLine & msg.Dump & System.Environment.NewLine)
            Case NodeConnection.ConnectionType.BeatServer
                MyBeatQ.Send(type, "data", msg)
                ErrorManagement.TGWriteLine("MSMQ: BeatQ <== S (" & ChannelName & ") [" & Len(msg.GetStringFromMsg) & "]" & System.Environment.NewLine & msg.Dump & System.Environment.NewLine)
        End Select
    End Sub

    Private Sub SendDisconnectMessage()
        Dim myMsg As New TGMsgClass(TGMsgClass.TGClientMsgs.HeartbeatMsg)
        myMsg.Add("SubType", TGMsgClass.HeartbeatMsgSubtype.Shutdown)
        myMsg.Add("HostInfo", Me.MyServerInfo)
        SendServerMessage(NodeConnection.ConnectionType.BeatServer, myMsg)
    End Sub

#End Region

#Region " Populate Lists "

    Private Sub PopulateRemoteNodeTable(ByVal newServerInfo As ServerInfo)
        Dim hash As Hashtable = Me.MyServerInfo.NodeServers
        If Not hash.Contains(newServerInfo.Id) Then
            hash.Add(newServerInfo.Id, newServerInfo)
        End If
    End Sub

#End Region

#Region " Heart Beat Related "

    Protected Overrides Sub HeartbeatUpdate(ByVal state As Object)
        Dim myMsg As New TGMsgClass(TGMsgClass.TGClientMsgs.HeartbeatMsg)
        If Not StartupReplyReceived Then
            myMsg.Add("SubType", TGMsgClass.HeartbeatMsgSubtype.Startup)
        Else
            myMsg.Add("SubType", TGMsgClass.HeartbeatMsgSubtype.Heartbeat)
        End If
        myMsg.Add("HostInfo", CType(Me.MyServerInfo, ServerInfo))
        SendServerMessage(NodeConnection.ConnectionType.BeatServer, myMsg)
    End Sub


    Private Sub DequeueHeldTestMsg(ByVal tObj As Object)
        Dim item As Object
        Dim key As Object
        Dim toRemove As New Collection
        Dim NewMsg As TGMsgClass
        SyncLock HeldMessagesList
            'loop through HeldMessageList
            For Each DicEn As DictionaryEntry In HeldMessagesList
                ' if the message's due time has passed then send the test message
                ' and mark it for removal from the held messages list
                key = DicEn.Key
                If CType(key, Long) < Now.Ticks Then
                    item = DicEn.Value
                    If Not (item Is Nothing) Then
                        NewMsg = CType(item, TGMsgClass)
                        MessageHandlerTest(NewMsg)
                        toRemove.Add(key)
                    End If
                End If
            Next
            'for each message added to the remove list
            For Each key In toRemove
                ' remove from the list of held messages
                Dim sKey As String = CType(key, String)
                HeldMessagesList.Remove(sKey)
            Next
        End SyncLock
    End Sub

    Private Sub ReadyToPlay(ByVal Group As GameGroup)
        'Send message to players that group is ready and first player can play
        Dim myTGMsg As New EVDEFEN.Base.TGMsgClass(EVDEFEN.Base.TGMsgClass.TGClientMsgs.GameMsg)
        myTGMsg.Add("SubType", TGMsgClass.GameMsgSubtype.AdminConnected)
        myTGMsg.Add("PlayerNum", 0)
        Dim PlayerData As New Hashtable
        For Each Player As GamePerson In Group.Players.Values
            Dim PlayerInfo As New Hashtable
            PlayerInfo.Add("Nick", Player.Nick)
            PlayerInfo.Add("Rank", Player.Rank)
            PlayerInfo.Add("TimesPlayed", Player.TimesPlayed)
            PlayerInfo.Add("HasBoughtGameLevel", CInt(Player.BoughtGameLevel))
            PlayerData.Add(Player.PlayerNumber, PlayerInfo)
            ErrorManagement.TGWriteLine(Me.FileName & ": Player: " & Player.PlayerNumber & "  " & Player.Nick)
        Next
        myTGMsg.Add("PlayerData", PlayerData)
        For Each player As GamePerson In Group.Players.Values
            myTGMsg("PlayerNum") = player.PlayerNumber
            If IsTestHarnessMode Then
                TestMsgToPlayer(Group.Id, player.Id, myTGMsg)
            Else
                SendMsgToPlayer(Group.Id, player.Id, myTGMsg)
            End If
            ErrorManagement.TGWriteLine(Me.FileName & ": ReadyToPlay: Sent player " & player.PlayerNumber & " AdminConnected messsge")
        Next
        Dim e As New NewGroupEventArgs(Group.Id)
        RaiseEvent NewGroupEvent(Me, e)
    End Sub

#End Region

#Region " Dictionary Related Managment "

    Private Sub PersistGameOverResults(ByVal group As GameGroup)
        ErrorManagement.TGWriteLine(Me.FileName & ": Sending GameDaemon results data request to comm server.")
        Dim myTGMsg As New TGMsgClass(TGMsgClass.TGClientMsgs.GameMsg)
        myTGMsg.Add("SubType", TGMsgClass.GameMsgSubtype.WriteGameResults)
        myTGMsg.Add("HostInfo", Me.MyServerInfo)
        myTGMsg.Add("Channel", Me.ChannelName)
        myTGMsg.Add("GroupGUID", group.Id)
        myTGMsg.Add("GameGroup", group)
        SendServerMessage(NodeConnection.ConnectionType.CommServer, myTGMsg)
    End Sub

#End Region

#Region " Utility Methods "

    ''' <summary>
    ''' Retrieves the game group entry that matches the supplied group GUID.
    ''' </summary>
    ''' <example>GroupIdToGameGroup(myGroup.Id)</example>
    ''' <param name="gid">The group GUID for a game group.</param>
    ''' <returns>The GameGroup object with the matching group Id. Throws TGException if the group is not found.</returns>
    Private Function GroupIdToGameGroup(ByVal gid As Guid) As GameGroup
        Dim group As GameGroup = CType(GameGroups(gid), GameGroup)
        If group Is Nothing Then
            Throw New EVDEFEN.Base.TGException(Me.FileName & " : GroupIdToGameGroup Exception Failed because group '" & gid.ToString & "' does not exist.")
        End If
        Return group
    End Function

    Private Function MakeGameGroupFromTestFile(ByVal Channel As String) As GameGroup
        Dim group As New GameGroup(Channel, MyServerInfo)
        group.Id = Guid.NewGuid()
        For i As Integer = 0 To NumPlayers - 1
            Dim player As New GamePerson(Guid.NewGuid(), GetFakeNick(i), GetFakeAccount(i))
            player.PlayerNumber = i
            group.PlayerAdd(player)
        Next
        Return group
    End Function

    Private Shared Function GetFakeNick(ByVal i As Integer) As String
        Dim names() As String = {"TestZero", "TestOne", "TestTwo", "TestThree", "TestFour", "TestFive", _
            "TestSix", "TestSeven", "TestEight", "TestNine", "TestTen"}
        If i <= 10 Then
            Return names(i)
        End If
        Return "Test_" & i
    End Function

    Private Shared Function GetFakeAccount(ByVal i As Integer) As String
        Dim accounts() As String = {"AccountZero", "AccountOne", "AccountTwo", "AccountThree", "AccountFour", "AccountFive", _
            "AccountSix", "AccountSeven", "AccountEight", "AccountNine", "AccountTen"}
        If i <= 10 Then
            Return accounts(i)
        End If
        Return "Account_" & i
    End Function

#End Region

    Protected Shared Function BypassCreationValidation() As Boolean
        Return True
    End Function

    Protected Shared Function CanHandleOnTGBeatMsg() As Boolean
        Return True
    End Function

End Class
