''' <summary>
''' Lifecycle events carry GameDaemonEventArgs, and message traffic events carry
''' GameDaemonMsgEventArgs.
''' </summary>
Public Interface IGameDaemon

   ''' <summary>
   ''' Id of the game.
   ''' </summary>
   ReadOnly Property Id() As System.Guid

   ''' <summary>
   ''' Games on the daemon
   ''' </summary>
   ReadOnly Property Games() As Hashtable

   ''' <summary>
   ''' The channel this .Net remoting is being conducted over (mostlikely the user machine name.)
   ''' </summary>
   ReadOnly Property Channel() As String

   ''' <summary>
   ''' This is the only writable member, so callers can toggle whether new games may start.
   ''' </summary>
   Property AllowNewGames() As Boolean

   Event GameStartedEvent(ByVal sender As Object, ByVal e As GameDaemonEventArgs)
   Event PlayerJoinedEvent(ByVal sender As Object, ByVal e As GameDaemonEventArgs)
   Event PlayerLeftEvent(ByVal sender As Object, ByVal e As GameDaemonEventArgs)
   Event GameEndedEvent(ByVal sender As Object, ByVal e As GameDaemonEventArgs)

   Event MsgIntoDaemonEvent(ByVal sender As Object, ByVal e As GameDaemonMsgEventArgs)
   Event MsgOutOfDaemonEvent(ByVal sender As Object, ByVal e As GameDaemonMsgEventArgs)
   Event DiagnosticMsgEvent(ByVal sender As Object, ByVal e As GameDaemonMsgEventArgs)

   Sub Initialize()
   Sub Close()
   ''' <summary>
   ''' A single game is ended by its group Guid. EndAllGames ends every game at once.
   ''' </summary>
   Sub EndGame(ByVal groupId As System.Guid)
   Sub EndAllGames()

End Interface
