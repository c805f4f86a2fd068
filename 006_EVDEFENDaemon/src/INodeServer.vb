''' <summary>
''' Interface for a node server as implemented in vb.net.  Node servers should implement this interface to ease future growth.
''' </summary>
Public Interface INodeServer
   ''' <summary>
   ''' Each Can function reports whether the matching operation may be called. TGNodeServer
   ''' returns False for each, and its matching operation throws NotImplementedException.
   ''' </summary>
   Function CanAllowNewConnections() As Boolean
   Function CanBroadcastShutdown() As Boolean
   Function CanSendServerMessage() As Boolean
   Function CanHandleOnTGBeatMsg() As Boolean

   ''' <summary>
   ''' Initialize everything required by the node server.  This probably includes installing the event log and starting the heart beat with the thingy server.
   ''' </summary>
   Function Startup(ByVal startParameters As String) As Boolean

   ''' <summary>
   ''' Takes necessary actions to shutdown the node server.  Closes all connections and sets properties to nothing.
   ''' </summary>
   Sub Shutdown()

   ''' <summary>
   ''' Allows the node server to open up sockets and start listening for incoming connections
   ''' </summary>
   ''' 
   ''' <param name="allowNew">True means allow new connections.  False means close listening sockets</param>
   Sub AllowNewConnections(ByVal allowNew As Boolean)
   ''' <summary>
   ''' itemToSave may be Nothing, because TGNodeServer.Shutdown passes Nothing.
   ''' </summary>
   Sub LogMessage(ByVal message As String, ByVal itemToSave As System.Collections.IDictionary)
   ''' <summary>
   ''' The handler signature lets this be wired directly to a message-received event.
   ''' </summary>
   Sub OnTGBeatMsg(ByVal sender As Object, ByVal e As MsgReceivedEventArgs)
   Sub SendServerMessage(ByVal type As NodeConnection.ConnectionType, ByVal msg As EVDEFEN.Base.TGMsgClass)

   ''' <summary>
   ''' In the event the node server must go down, sends a message to all servers connected to it that it is shutting down
   ''' </summary>
   Sub BroadcastShutdown()

   ''' <summary>
   ''' Disposes of the node server.
   ''' </summary>
   Sub Dispose()

   ''' <summary>
   ''' Raised with each status line the server logs.
   ''' </summary>
   Event StatusMsgEvent As StatusMsgEventEventHandler

   ''' <summary>
   ''' TGNodeServer.StatusMsgEvent is declared with this nested delegate type.
   ''' </summary>
   Delegate Sub StatusMsgEventEventHandler(ByVal sender As Object, ByVal e As StatusMsgEventArgs)
End Interface
