Imports System.IO
Imports System.Runtime.Serialization
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Threading
Imports EVDEFEN.Base
Imports EVDEFEN.Base.Globalization

Partial Public Class TGDaemonClass
    Inherits TGNodeServer

    ''' <summary>
    ''' Stem of the ini file name and of the per-player data block file names, and the channel
    ''' handed to MyServerInfo; it also prefixes log and error text.
    ''' </summary>
    Private ChannelName As String
    Private MyQ As NodeConnection
    ''' <summary>
    ''' Read from the NumPlayers ini key with -1 as the default; any value of zero or more switches
    ''' on test harness mode at the end of LoadConfiguration.
    ''' </summary>
    Private NumPlayers As Integer
    ''' <summary>
    ''' Read from the MilliSecsLatency ini key, defaulting to 0.
    ''' </summary>
    Private mSimulatedMqDelay As Integer
    Private mIsTestHarnessMode As Boolean  ' indicates whether or not we are in test mode
    Private HoldMessages As Boolean
    Private mPendingAdminConnectedMessages As Hashtable

#Region " Events raised to the GameDaemon "

    ''' <summary>
    ''' Handler signatures for the events this class raises; in this part,
    ''' DeserializeByteArrayToObject raises PostErrorEvent and MessageHandlerQComm raises
    ''' DeadGroupEvent.
    ''' </summary>
    Public Delegate Sub AdminMsgEventHandler(ByVal sender As Object, ByVal e As AdminMsgEventArgs)
    Public Delegate Sub DeadGroupEventHandler(ByVal sender As Object, ByVal e As DeadGroupEventArgs)
    Public Delegate Sub NewGroupEventHandler(ByVal sender As Object, ByVal e As NewGroupEventArgs)
    Public Delegate Sub PlayerDataEventHandler(ByVal sender As Object, ByVal e As PlayerDataEventArgs)
    Public Delegate Sub PlayerMsgEventHandler(ByVal sender As Object, ByVal e As PlayerMsgEventArgs)
    Public Delegate Sub PostErrorEventHandler(ByVal sender As Object, ByVal e As PostErrorEventArgs)

    ' these are to support incomming communications
    ' these are for new and dead objects...

#End Region

#Region " Properties "

#End Region

#Region " Constructor / Destructor etc. "

    ' there needs to be a default constructor
    ' if someone is making a real server, with remoting and all, they don't
    ' need to set any properties up, they can do it through remoting...
    ' if not, they do need to set up several things up...

#End Region

#Region " MessageQueue Management "

#End Region

#Region " Config Files Managment... "

    ''' <summary>
    ''' MyServerInfo is built from DNS before any ini value is read, so its address and host name
    ''' never come from the ini. Settings come from ChannelName.ini, looked for first under the
    ''' local user profile path and then beside the executable; each key falls back to the default
    ''' given in its own call when absent.
    ''' </summary>
    <EVDEFEN.Base.Description(1, "Loads application settings from the settings.config xml configuration file.")> _
    Protected Overrides Sub LoadConfiguration()
        ' normally loaded from config file, 
        'but we could peek at registry here if we wanted to 
        '(depending on our startup requirements)
        Dim myHostName As String = System.Net.Dns.GetHostName
        ' AddressList(0) takes the first address DNS returns; an empty list throws
        ' IndexOutOfRangeException here, and nothing in this method catches it.
        Dim myHostEntry As System.Net.IPHostEntry = System.Net.Dns.Resolve(myHostName)
        Dim myIP As String = myHostEntry.AddressList(0).ToString()
        ' This object is later sent as HostInfo in every heartbeat and disconnect message, and
        ' PopulateRemoteNodeTable adds to its NodeServers table.
        MyServerInfo = New ServerInfo(myIP, myHostName, ServerInfo.ServerType.GameServer, New Hashtable(), New Hashtable(), 0, ChannelName)

        ' First try to find the ini file in the user's platform-specific application 
        '   data directory (C:\Documents and Settings\<user>\Application Data\PelraLin).
        '   If that's not found, try to find it in the application's start-up directory
        '   (e.g. C:\Games).
        Dim iniFileAndPath As String = NativeMethods.GetLocalUserProfilePath() & ChannelName & ".ini"
        Dim ini As New FileInfo(iniFileAndPath)
        ' The fallback path is used without checking that it exists either, so a missing ini
        ' leaves every setting at its default.
        If Not ini.Exists Then
            iniFileAndPath = System.Windows.Forms.Application.StartupPath & "\" & ChannelName & ".ini"
        End If

        Dim sLatency As String
        Dim sNumPlayers As String
        NativeMethods.GetPrivateProfileString("", "NumPlayers", "-1", sNumPlayers, iniFileAndPath)
        ' Int32.Parse throws FormatException on a non-numeric value and nothing catches it, so a
        ' malformed NumPlayers stops LoadConfiguration before the later keys are read. For example
        ' "NumPlayers = 2" gives 2 and harness mode; no key gives -1 and production mode.
        NumPlayers = Int32.Parse(sNumPlayers, TGCultureInfo.NumberFormat)
        NativeMethods.GetPrivateProfileString("", "MilliSecsLatency", "0", sLatency, iniFileAndPath)
        mSimulatedMqDelay = Int32.Parse(sLatency, TGCultureInfo.NumberFormat)

        ' Load running configuration.
        NativeMethods.GetPrivateProfileString("", "QueueServer", myHostName, Me.BeatServer, iniFileAndPath)
        ' Logging defaults to the string form of True, so logging is on unless the ini or a
        ' ChangeSettings heartbeat turns it off.
        NativeMethods.GetPrivateProfileString("", "Logging", CStr(True), IsLogging, iniFileAndPath)
        ErrorManagement.TGWriteLine(Me.FileName & ": Loaded '" & iniFileAndPath & "' ")

        ' Zero counts as set. The flag is only ever set to True here, never cleared, so a later
        ' call with no NumPlayers key leaves an earlier harness mode in place.
        If NumPlayers >= 0 Then
            mIsTestHarnessMode = True
        End If
    End Sub

#End Region

#Region " Sending Messages "

#End Region

#Region " Receiving Messages "

#End Region

#Region " Sending / Receiving / Serializing Messages and Data "




    ''' <summary>
    ''' Serializes with BinaryFormatter into memory and returns the buffer. A SerializationException
    ''' is logged and rethrown, so callers get the exception rather than a Nothing result; the
    ''' stream is closed on both paths.
    ''' </summary>
    Private Function SerializeObjectToByteArray(ByVal data As ISerializable) As Byte()
        Dim result() As Byte = Nothing
        Dim ms As New MemoryStream
        Try
            Dim bf As New BinaryFormatter
            bf.Serialize(ms, data)
            result = ms.ToArray()
        Catch ex As SerializationException
            LogMessage("Exception: " & ChannelName & " SerializeObjectToByteArray " & ex.Message)
            Throw
        Finally
            If Not ms Is Nothing Then
                ms.Close()
            End If
        End Try
        Return result
    End Function

    ''' <summary>
    ''' The reverse of SerializeObjectToByteArray, but a SerializationException does not escape: it
    ''' is logged, reported through PostErrorEvent and turned into a Nothing return, so callers must
    ''' check for Nothing. Other exceptions, such as InvalidCastException when the graph is not
    ''' ISerializable, still propagate.
    ''' </summary>
    Private Function DeserializeByteArrayToObject(ByVal data As Byte()) As ISerializable
        Dim result As ISerializable = Nothing
        Dim ms As New MemoryStream
        Try
            Dim bf As New BinaryFormatter
            ' The binder is set before Deserialize so every type named in the stream is resolved
            ' through TGSerializationBinder.
            bf.Binder = New TGSerializationBinder()
            ms.Write(data, 0, data.Length)
            ' Writing leaves the position at the end of the stream; without rewinding, Deserialize
            ' would find no bytes to read.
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

    ''' <summary>
    ''' Writes the whole array to a file in the current directory named from ChannelName and the
    ''' player number, e.g. channel "Chess" and player 3 give "Chess-Player-3-DataBlock.dat".
    ''' FileMode.Create replaces an earlier block for that player. Returns the array length, or -1
    ''' after a logged IOException.
    ''' </summary>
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

    ''' <summary>
    ''' Reads back the file WriteByteArrayToStream wrote for the same ChannelName and player number.
    ''' A missing file returns -1 and leaves dataArray as the caller passed it; on success dataArray
    ''' is replaced by a new array sized to the file and the file length is returned.
    ''' </summary>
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
                ' One Read call fills the array, and the value returned is the array length rather
                ' than the count Read reports.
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

    Private Sub MessageHandlerQComm(ByVal msg As TGMsgClass)
        ' SubType is stored as an Object and converted to Integer to match the enum cases; a
        ' subtype matching no case is ignored.
        Select Case CType(msg("SubType"), Integer)
            Case TGMsgClass.QCommMsgSubtype.GroupHandoff
                Try
                    Dim newGroup As GameGroup = msg("Group")
                    ' Catch clauses are tried in order, so an ArgumentNullException is swallowed
                    ' by the first empty clause even though it derives from ArgumentException, and
                    ' a NotSupportedException is swallowed too; only other ArgumentExceptions
                    ' reach the log line.
                    GameGroups.Add(newGroup.Id, newGroup)
                Catch ex As ArgumentNullException
                Catch ex As NotSupportedException
                Catch ex As ArgumentException
                    LogMessage("Exception: " & ChannelName & " MessageHandlerQComm " & ex.Message)
                End Try
            Case TGMsgClass.QCommMsgSubtype.GroupDead
                ' The group id from the message is passed straight to the game through
                ' DeadGroupEvent.
                RaiseEvent DeadGroupEvent(Me, New DeadGroupEventArgs(msg("GroupID")))
            Case TGMsgClass.QCommMsgSubtype.GameOver
        End Select
    End Sub

    ''' <summary>
    ''' StartupReplyReceived is the state shared with HeartbeatUpdate: while it is False each tick
    ''' sends Startup, once True each tick sends KeepAlive.
    ''' </summary>
    Protected Overrides Sub MessageHandlerHeartbeat(ByVal msg As TGMsgClass)
        Select Case (msg("SubType"))
            Case TGMsgClass.HeartbeatMsgSubtype.Startup
                StartupReplyReceived = True
                LogMessage(Me.ChannelName & " received acknowledgement of our Startup message from Heartbeat server.")
            Case TGMsgClass.HeartbeatMsgSubtype.SendStartup '  heartbeat server lost our start message
                ' Rather than waiting for the next timer tick, Startup is resent at once; the flag
                ' is cleared first so later ticks keep sending Startup until a new acknowledgement
                ' arrives.
                StartupReplyReceived = False
                Dim myMsg As New TGMsgClass(TGMsgClass.TGClientMsgs.Heartbeat)
                myMsg.Add("SubType", TGMsgClass.HeartbeatMsgSubtype.Startup)
                myMsg.Add("HostInfo", Me.MyServerInfo)
                LogMessage(Me.ChannelName & " replying to request for a startup message from Heartbeat server.")
                Me.SendServerMessage(NodeConnection.ConnectionType.BeatServer, myMsg)
            Case TGMsgClass.HeartbeatMsgSubtype.ChangeSettings '  look and see if they have logging
                ' Each setting is applied only when its key is present, so one message may change
                ' logging alone, the interval alone, or both.
                If msg.Contains("Logging") Then
                    IsLogging = CType(msg("Logging"), Boolean)
                End If
                If msg.Contains("UpdateInterval") Then
                    Dim interval As Integer = CInt(msg("UpdateInterval"))
                    ' TimeSpan(0, interval, 0) reads UpdateInterval as minutes; the zero due time
                    ' makes the timer fire at once, then every interval, e.g. 5 fires now and then
                    ' every five minutes.
                    Dim success As Boolean = Me.MyTimer.Change(New System.TimeSpan(0), New System.TimeSpan(0, interval, 0))
                    If Not success Then
                        ErrorManagement.TGWriteLine(Me.FileName & ": Failed to update heartbeat timer.")
                    End If
                End If
            Case TGMsgClass.HeartbeatMsgSubtype.HeartbeatServerShutdown ' heartbeat is shutting down
                ' Clearing the flag makes the next heartbeat a Startup again, so the node
                ' registers afresh when the heartbeat server comes back.
                StartupReplyReceived = False
                LogMessage(Me.ChannelName & ": Heartbeat server is shutting down.")
        End Select
    End Sub

#End Region

#Region " Transport Message Handlers "

    ''' <summary>
    ''' Sends NodeServerShutdown with the same MyServerInfo the heartbeats carry, on the heartbeat
    ''' server connection.
    ''' </summary>
    Private Sub SendDisconnectMessage()
        Dim myMsg As New TGMsgClass(TGMsgClass.TGClientMsgs.Heartbeat)
        myMsg.Add("SubType", TGMsgClass.HeartbeatMsgSubtype.NodeServerShutdown)
        myMsg.Add("HostInfo", Me.MyServerInfo)
        SendServerMessage(NodeConnection.ConnectionType.BeatServer, myMsg)
    End Sub

#End Region

#Region " Populate Lists "

    ''' <summary>
    ''' Keyed by the server's Id; an Id already present keeps its first entry, so a repeated
    ''' announcement neither replaces nor duplicates it.
    ''' </summary>
    Private Sub PopulateRemoteNodeTable(ByVal newServerInfo As ServerInfo)
        Dim hash As Hashtable = Me.MyServerInfo.NodeServers
        If Not hash.Contains(newServerInfo.Id) Then
            hash.Add(newServerInfo.Id, newServerInfo)
        End If
    End Sub

#End Region

#Region " Heart Beat Related "

    ''' <summary>
    ''' The state argument is ignored; each tick sends one Heartbeat message whose subtype follows
    ''' StartupReplyReceived, always with HostInfo attached.
    ''' </summary>
    Protected Overrides Sub HeartbeatUpdate(ByVal state As Object)
        Dim myMsg As New TGMsgClass(TGMsgClass.TGClientMsgs.Heartbeat)
        If Not StartupReplyReceived Then
            myMsg.Add("SubType", TGMsgClass.HeartbeatMsgSubtype.Startup)
        Else
            myMsg.Add("SubType", TGMsgClass.HeartbeatMsgSubtype.KeepAlive)
        End If
        myMsg.Add("HostInfo", Me.MyServerInfo)
        SendServerMessage(NodeConnection.ConnectionType.BeatServer, myMsg)
    End Sub


#End Region

#Region " Dictionary Related Managment "

#End Region

#Region " Utility Methods "

#End Region

    Protected Shared Function BypassCreationValidation() As Boolean
        Return True
    End Function

End Class
