Imports System
Imports System.Configuration.Install
Imports System.ComponentModel
Imports System.Net.Sockets
Imports System.Net
Imports Microsoft.VisualBasic
Imports System.Messaging
Imports EVDEFEN.Base
Imports System.Threading

''' <summary>
''' Each Can function returns False, and its matching operation throws NotImplementedException.
''' Subclasses should override both members of a pair together.
''' </summary>
<EVDEFEN.Base.Description(0, "A base class that provides common members and methods for a node server." & _
"A node server should inherit from this class to ease implementation the INodeServer interface.")> _
Public MustInherit Class TGNodeServer
   Implements INodeServer
   Implements IDisposable

   Public Event StatusMsgEvent As INodeServer.StatusMsgEventEventHandler Implements INodeServer.StatusMsgEvent
#Region " Vars and Properties "

   ''' <summary>
   ''' Detailed information about this node server.
   ''' </summary>
   Public MustOverride ReadOnly Property Info() As ServerInfo

   ''' <summary>
   ''' The name of this node server.
   ''' </summary>
   Public MustOverride ReadOnly Property ServerName() As String

   ''' <summary>
   ''' The name this server writes its log lines and files under.
   ''' </summary>
   Protected MustOverride ReadOnly Property FileName() As String

   Protected MustOverride Sub LoadConfiguration()
   Protected MustOverride Sub SaveConfiguration()

   ''' <summary>
   ''' Handles a message that arrives on this server's own queue.
   ''' </summary>
   Protected MustOverride Sub OnTGMsg(ByVal sender As Object, ByVal e As MsgReceivedEventArgs)
   Protected MustOverride Sub MessageHandlerHeartbeat(ByVal msg As TGMsgClass)

   ''' <summary>
   ''' Called by MyTimer to send this server's heartbeat.
   ''' </summary>
   Protected MustOverride Sub HeartbeatUpdate(ByVal state As Object)

   ''' <summary>
   ''' HeartbeatTimeout returns this value, in seconds, and no member can change it.
   ''' </summary>
   Private Const DEFAULT_HEARTBEATTIMEOUT As Integer = 2
   Private Const DEFAULT_BROADCASTINTERVAL As Integer = 5
   Private m_beatServer As String
   Private m_myBeatQ As NodeConnection

#Region " Disposable Interface Variables and Implementation "

   Private InternalDisposed As Boolean
   Protected Property IsDisposed() As Boolean
      Get
         Return InternalDisposed
      End Get
      Set(ByVal Value As Boolean)
         InternalDisposed = Value
      End Set
   End Property

#End Region

   Private InternalLogging As Boolean
   Protected Property IsLogging() As Boolean
      Get
         Return InternalLogging
      End Get
      Set(ByVal Value As Boolean)
         InternalLogging = Value
      End Set
   End Property

   Private InternalStartupReplyReceived As Boolean
   Protected Property StartupReplyReceived() As Boolean
      Get
         Return InternalStartupReplyReceived
      End Get
      Set(ByVal Value As Boolean)
         InternalStartupReplyReceived = Value
      End Set
   End Property


#Region " variable for number of times a server can miss a heartbeat before this server declares it dead "
   'We'll store the number of times the server should miss a message before it is declared dead.
   Private InternalDeclareDead As Integer
   Protected Property DeclareDead() As Integer
      Get
         Return InternalDeclareDead
      End Get
      Set(ByVal Value As Integer)
         InternalDeclareDead = Value
      End Set
   End Property

#End Region

   ''' <summary>
   ''' This stays at DateTime.MinValue until Startup runs, so Uptime read earlier is measured
   ''' from year 1.
   ''' </summary>
   Private InternalStartTime As DateTime
   ''' <summary>
   ''' Gets a value that represents the amount of elapsed time since this node server has started.
   ''' </summary>
   Public ReadOnly Property Uptime() As TimeSpan
      Get
         Dim elapsed As New TimeSpan
         ' Compute the time that has elapsed since the server was started
         elapsed = Now.Subtract(InternalStartTime)
         Return elapsed
      End Get
   End Property

   ''' <summary>
   ''' A Single holds whole numbers exactly only up to 16,777,216, so larger millisecond counts
   ''' are rounded.
   ''' </summary>
   Private InternalStartMS As Single
   ''' <summary>
   ''' From when was the server started
   ''' </summary>
   Protected Property StartMS() As Single
      Get
         Return InternalStartMS
      End Get
      Set(ByVal Value As Single)
         InternalStartMS = Value
      End Set
   End Property
#End Region

   Protected Sub New()
      ' StartMS is captured at construction, while Uptime counts from Startup, so the two
      ' measure from different moments.
      StartMS = PerformanceClass.QueryPerformanceMilliseconds
      BeatServer = System.Net.Dns.GetHostName
      IsLogging = True
      ' This defaults to 5 missed heartbeats. Subclasses can change it through the protected
      ' setter.
      DeclareDead = DEFAULT_BROADCASTINTERVAL
   End Sub

   ''' <summary>
   '''  Disposes of the resources used by this object
   '''  </summary>
   Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
      'Implementation of the Dispose pattern according to Microsoft
      SyncLock Me
         If Not IsDisposed Then
            ' When called from the finalizer, disposing is False and the timer and queue are
            ' skipped, because they may already have been finalized.
            If disposing Then
               If Not Me.MyTimer Is Nothing Then
                  MyTimer.Dispose()
                  GC.SuppressFinalize(Me.MyTimer)
               End If
               If Not Me.MyBeatQ Is Nothing Then
                  MyBeatQ.Dispose()
                  GC.SuppressFinalize(Me.MyBeatQ)
               End If
            End If
         End If
         ' This is set on every path, so after any call, later calls release nothing.
         IsDisposed = True
      End SyncLock
   End Sub

   Public Overloads Sub Dispose() Implements INodeServer.Dispose, System.IDisposable.Dispose
      Dispose(True)
      ' Dispose(True) has already released resources, so the finalizer must not run again.
      GC.SuppressFinalize(Me)
   End Sub

   Protected Overrides Sub Finalize()
      Try
         ' An exception here is written out and then rethrown on the finalizer thread, where
         ' nothing catches it.
         Dispose(False)
      Catch exc As Exception
         ErrorManagement.TGWriteLine(FileName & ": " & exc.Message)
         Throw
      End Try
   End Sub

   ''' <summary>
   ''' The number of seconds which we will use in interval event to see if this server exceeds the timeout.
   ''' If it is exceeded then this server times out
   ''' </summary>
   Protected ReadOnly Property HeartbeatTimeout()
      Get
         Return DEFAULT_HEARTBEATTIMEOUT
      End Get
   End Property

   Public Property BeatServer() As String
      Get
         Return m_beatServer
      End Get
      Set(ByVal Value As String)
         m_beatServer = Value
      End Set
   End Property

   ''' <summary>
   ''' MyBeatQ to the beat server
   ''' </summary>
   Protected Property MyBeatQ() As NodeConnection
      Get
         Return m_myBeatQ
      End Get
      Set(ByVal Value As NodeConnection)
         m_myBeatQ = Value
      End Set
   End Property

   ''' <summary>
   ''' MyServerInfo is to handle its own server
   ''' </summary>
   Protected Property MyServerInfo() As ServerInfo
      Get
         Return InternalServerInfo
      End Get
      Set(ByVal Value As ServerInfo)
         InternalServerInfo = Value
      End Set
   End Property
   'Keep a reference to the server info
   Private InternalServerInfo As ServerInfo

   ''' <summary>
   ''' The timer object for this server
   ''' </summary>
   Protected Property MyTimer() As System.Threading.Timer
      Get
         Return InternalTimer
      End Get
      Set(ByVal Value As System.Threading.Timer)
         InternalTimer = Value
      End Set
   End Property
   Private InternalTimer As System.Threading.Timer

   ''' <summary>
   ''' Logs a message to the event log and console output.
   ''' </summary>
   Protected Overridable Sub LogMessage(ByVal message As String, ByVal itemToSave As System.Collections.IDictionary)
      ' The console line is always written, even when IsLogging is False.
      ErrorManagement.TGWriteLine(FileName & ": " & message)
      RaiseEvent StatusMsgEvent(Me, New StatusMsgEventArgs(message))
      If IsLogging Then
         Try
            ' MyServerInfo must be set before logging while IsLogging is True; otherwise Id
            ' throws, and that error is written and rethrown. Shutdown logs through this
            ' method, so it has the same requirement.
            Log.WriteToEventLog(message, MyServerInfo.Id.ToString, itemToSave)
         Catch exc As Exception
            ErrorManagement.TGWriteLine(FileName & ": " & exc.Message)
            Throw
         End Try
      End If
   End Sub

   ''' <summary>
   ''' The private interface members forward to the protected overridable ones, so a subclass
   ''' override is also what interface callers reach.
   ''' </summary>
   Private Sub INodeServer_LogMessage(ByVal message As String, ByVal itemToSave As System.Collections.IDictionary) Implements INodeServer.LogMessage
      LogMessage(message, itemToSave)
   End Sub

   ''' <summary>
   ''' Overrides must call MyBase.Startup, because InternalStartTime is private and only set
   ''' here.
   ''' </summary>
   Public Overridable Function Startup(ByVal startParameters As String) As Boolean Implements INodeServer.Startup
      InternalStartTime = Now
      Return True
   End Function

   Public Overridable Sub Shutdown() Implements INodeServer.Shutdown
      ' Duration takes the absolute value, so a negative span after a clock change still prints
      ' as positive.
      LogMessage("Server shutdown complete. Uptime of " & Uptime.Duration.ToString, Nothing)
   End Sub

   Public Overridable Sub AllowNewConnections(ByVal allowNew As Boolean) Implements INodeServer.AllowNewConnections
      Throw New NotImplementedException()
   End Sub

   Public Overridable Sub BroadcastShutdown() Implements INodeServer.BroadcastShutdown
      Throw New NotImplementedException()
   End Sub

   Protected Overridable Sub SendServerMessage(ByVal type As NodeConnection.ConnectionType, ByVal msg As TGMsgClass)
      Throw New NotImplementedException()
   End Sub

   Private Sub INodeServer_SendServerMessage(ByVal type As NodeConnection.ConnectionType, ByVal msg As EVDEFEN.Base.TGMsgClass) Implements INodeServer.SendServerMessage
      SendServerMessage(type, msg)
   End Sub

   Protected Overridable Sub OnTGBeatMsg(ByVal sender As Object, ByVal e As MsgReceivedEventArgs)
      Throw New NotImplementedException()
   End Sub

   Private Sub INodeServer_OnTGBeatMsg(ByVal sender As Object, ByVal e As MsgReceivedEventArgs) Implements INodeServer.OnTGBeatMsg
      OnTGBeatMsg(sender, e)
   End Sub

   ''' <summary>
   ''' This default pairs with SendServerMessage, AllowNewConnections and OnTGBeatMsg, which
   ''' throw until overridden.
   ''' </summary>
   Protected Overridable Function CanAllowNewConnections() As Boolean
      Return False
   End Function

   Private Function INodeServer_CanAllowNewConnections() As Boolean Implements INodeServer.CanAllowNewConnections
      Return CanAllowNewConnections()
   End Function

   Protected Overridable Function CanBroadcastShutdown() As Boolean
      Return False
   End Function

   Private Function INodeServer_CanBroadcastShutdown() As Boolean Implements INodeServer.CanBroadcastShutdown
      Return CanBroadcastShutdown()
   End Function

   Protected Overridable Function CanSendServerMessage() As Boolean
      Return False
   End Function

   Private Function INodeServer_CanSendServerMessage() As Boolean Implements INodeServer.CanSendServerMessage
      Return CanSendServerMessage()
   End Function

   Protected Overridable Function CanHandleOnTGBeatMsg() As Boolean
      Return False
   End Function

   Private Function INodeServer_CanHandleOnTGBeatMsg() As Boolean Implements INodeServer.CanHandleOnTGBeatMsg
      Return CanHandleOnTGBeatMsg()
   End Function

End Class
