// ///////////////////////////////////////////////////////////////////////////
// NavyBattleGameDaemon
// GameDaemon.cs
// Code file for NavyBattle Daemon for the "Turn Based Gameroom".  This daemon 
// plays the NavyBattle game for the TG.  The class "GameDaemon" keeps one 
// "Game" per player group and passes messages between the TG and the games.
// -----------------------



using System;
using System.Collections;
using System.Runtime.InteropServices;
using EVDEFEN.Daemon;
namespace NavyBattleDaemon
{
	/// <summary>
	/// Keeps one Game per player group in m_games, turns TG group and message events into calls on
	/// that Game, and relays the Game's outgoing messages and state changes both to the TG and to
	/// this daemon's own events.
	/// </summary>
	internal class GameDaemon : IGameDaemon
	
	{

		#region declarations

		/// <summary>
		/// The TG connection: its NewGroupEvent and PlayerMsgEvent drive GameGroupAdd and
		/// MsgReceive, and Close shuts it down and disposes it.
		/// </summary>
		private TGDaemonClass m_myTgD = new TGDaemonClass();


		/// <summary>
		/// Stays false until Initialize runs; while false, GameGroupAdd reports failure and creates
		/// no game.
		/// </summary>
		private bool m_allowNewGames;

		/// <summary>
		/// Maps group Guid to Game; entries are added in GameGroupAdd and removed only in
		/// SignalGameOver.
		/// </summary>
		private Hashtable m_games = new Hashtable();

		private Guid m_id = Guid.NewGuid() ;
		#endregion

		#region IGameDaemon

		#region events

		public event
			IGameDaemon.PlayerLeftEventEventHandler PlayerLeftEvent;
		public event 
			IGameDaemon.PlayerJoinedEventEventHandler	PlayerJoinedEvent;
		public event
			IGameDaemon.MsgIntoDaemonEventEventHandler MsgIntoDaemonEvent ;
		public event
			IGameDaemon.MsgOutOfDaemonEventEventHandler MsgOutOfDaemonEvent ;
		public event
			IGameDaemon.DiagnosticMsgEventEventHandler DiagnosticMsgEvent;
		public event
			IGameDaemon.GameStartedEventEventHandler GameStartedEvent;
		public event
			IGameDaemon.GameEndedEventEventHandler GameEndedEvent;
		#endregion

		#region methods

		/// <summary>
		/// The TG handlers and the static error handler are attached before Startup, so they are
		/// already in place once the TG connection starts.
		/// </summary>
		void IGameDaemon.Initialize()
		{
			m_myTgD.NewGroupEvent += new TGDaemonClass.NewGroupEventHandler (this.GameGroupAdd);
			m_myTgD.PlayerMsgEvent += new TGDaemonClass.PlayerMsgEventHandler (this.MsgReceive);
			// PostErrorEvent is static, so errors posted by any Game reach every subscribed
			// daemon; Close detaches this one.
			Game.PostErrorEvent += new Game.PostErrorEventHandler(this.PostErrorHandler);
			m_allowNewGames = true;

			// we know we've been asked to start when this method is called
			// so tell the server we're ready
			if (m_myTgD.Startup ( this.Channel )) {
				if (DiagnosticMsgEvent != null) DiagnosticMsgEvent (this, new GameDaemonMsgEventArgs("TgDaemon Started: " + DateTime.Now.ToString() + "\n"));
			}
			else 
				if (DiagnosticMsgEvent != null) DiagnosticMsgEvent (this, new GameDaemonMsgEventArgs("TgDaemon ailed to Start.\n"));
		}
		#endregion

		#region properties

		public Guid                  Id           {get {return m_id;} }
		public string                Channel      { get {return "NavyBattle";} }

		public Hashtable Games { get { return m_games;} }

		public bool AllowNewGames { set { m_allowNewGames = value; } get {return m_allowNewGames;}   }
		#endregion
		#region callback
			


		public void GameGroupAdd (object sender, NewGroupEventArgs e)
		{
			Guid groupId = e.GroupId;
			// Success starts false so the early return and any exception before the end report
			// failure; it becomes true only after the whole start sequence finishes.
			e.Success = false;
			GameGroup group = (GameGroup)m_myTgD.GameGroups[groupId];
			if (!m_allowNewGames) {
				e.Success = false;
				return;
			}

			Game myGame = new Game (groupId, group);
			myGame.MsgToPlayerEvent += new Game.MsgToPlayerEventHandler (this.MsgToPlayerHandler);
			myGame.MsgToGroupEvent += new Game.MsgToGroupEventHandler( this.MsgToGroupHandler);
			myGame.GameOverEvent += new Game.GameOverEventHandler (this.SignalGameOver);
			myGame.PlayerLeftGameEvent += new Game.PlayerLeftGameEventHandler (this.PlayerLeftHandler);
			// Hashtable.Add throws if the group id is already present, so a group can hold only
			// one Game.
			m_games.Add (groupId, myGame);
			
			IDictionaryEnumerator idEnumer;
			GamePerson player;

			DiagnosticMsgEvent (this, new GameDaemonMsgEventArgs("Start New Game: " + DateTime.Now.ToString() + "\n"));

			// Start Server-Client Conversation
			// (1) Send a Ready message to any client players
			m_myTgD.HoldMyMessages(group.Id, true);
			// --- 
			Hashtable msgHash = new Hashtable();
			msgHash.Add("MsgType", "Ready");
			// A placeholder that is overwritten for each human recipient; the same table also gets
			// one entry per player, keyed by player number and holding the nick, e.g. players 0
			// "Ann" and 1 "Bo" add keys 0 and 1.
			msgHash.Add("YourPlayerNum", -1);
			idEnumer = group.Players.GetEnumerator();
			// enum all the players to build a player/nick hashtable
			// and make the players active in our list
			while (idEnumer.MoveNext())
			{
				player = (GamePerson)idEnumer.Value;
				msgHash.Add(player.PlayerNumber,player.Nick);
				string aiTag = "";
				if (player.AI)
				{
					aiTag = " (AI)";
				}

				DiagnosticMsgEvent (this, new GameDaemonMsgEventArgs("    add player: " + player.Nick + aiTag + "\n"));
				
				// Game's leave handling counts players with Connected status to decide whether the
				// game is over.
				player.PlayerStatus = GamePerson.UserStatus.Connected;
			}
			
			// broadcast the player list
			idEnumer.Reset();
			// Second pass over the same enumerator after Reset: only non-AI players get the Ready
			// message, each with YourPlayerNum set to its own number.
			while (idEnumer.MoveNext())
			{
				player = (GamePerson)idEnumer.Value; 
				if (player.AI == false)
				{
					msgHash["YourPlayerNum"] = player.PlayerNumber;
					DiagnosticMsgEvent (this, new GameDaemonMsgEventArgs("    send 'ready': player " + player.PlayerNumber + " is " + player.Nick + "\n"));
					m_myTgD.MsgToPlayer(group.Id, player.PlayerNumber, msgHash);
				}
			}
			myGame.StartFirstGame();

			DiagnosticMsgEvent (this, new GameDaemonMsgEventArgs("    game started.\n"));

			// Messages for the group, held since before the Ready broadcast, are released only
			// after StartFirstGame has run.
			m_myTgD.HoldMyMessages(group.Id, false);
			m_myTgD.GameStartedForGroup (group.Id);

			GameStartedEvent (this, new GameDaemonEventArgs (group.Id));

			idEnumer.Reset();
			while (idEnumer.MoveNext())
			{
				GamePerson p = ((GamePerson)idEnumer.Value);
				
				if (p.AI == false)
				{
					// The player's Guid comes from the group's number-to-Guid map, and joins are
					// reported only for human players.
					PlayerJoinedEvent (this, new GameDaemonEventArgs (groupId, (Guid)group.PlayerNumberToGuid[p.PlayerNumber], p.PlayerNumber, p.Nick));
				}
			}
			
			e.Success = true;
		}

		public void MsgReceive (object sender, PlayerMsgEventArgs e)
		{
			Guid groupId = e.GroupId;
			int playerNum = e.PlayerNumber;
			Hashtable msg = e.Msg;
			// Messages for groups without a Game, such as ones already ended, are only logged.
			if (m_games.Contains(groupId))
			{
				// Raised before the Game handles the message, so listeners see the incoming
				// message before any replies the Game sends.
				MsgIntoDaemonEvent(this, new GameDaemonMsgEventArgs(groupId,playerNum,msg));
				Game myGame = (Game)m_games[groupId];
				myGame.MsgReceive(playerNum,msg);
			}
			else 
			{
				DiagnosticMsgEvent (this, new GameDaemonMsgEventArgs("    Message to a group we don't have. (" + groupId.ToString() + ")\n"));		
			}
		}
		
		private void MsgToPlayerHandler (Guid groupId, int playerNumber, Hashtable msg)
		{		
			MsgOutOfDaemonEvent(this, new GameDaemonMsgEventArgs(groupId,playerNumber,msg));
			m_myTgD.MsgToPlayer (groupId, playerNumber, msg);
		}
		
		private void MsgToGroupHandler (Guid groupId, Hashtable msg)
		{
			// A group-wide message is reported with player number -1.
			MsgOutOfDaemonEvent(this, new GameDaemonMsgEventArgs(groupId,-1,msg));
			m_myTgD.MsgToGroup (groupId, msg);
		}
		
		private void SignalGameOver(Guid groupId)
		{
			// The Contains check makes repeated calls for the same group do nothing, so only the
			// first call notifies players and the TG.
			if (m_games.Contains(groupId))		
			{
				Game myGame = (Game)m_games[groupId];
				myGame.EndGame();
			
				m_myTgD.GameOverMsgToGroup(groupId);

				DiagnosticMsgEvent (this, new GameDaemonMsgEventArgs("    GameOver. (" + groupId.ToString() + ")\n"));
					
				GameEndedEvent (this, new GameDaemonEventArgs (groupId));

				// Removed last, after the players, the TG and the listeners have been told.
				m_games.Remove (groupId);
			}
		}

		private void PostErrorHandler (string text)		
		{		
			DiagnosticMsgEvent (this, new GameDaemonMsgEventArgs(text + "\n"));
		}						

		private void PlayerLeftHandler (Guid groupId, Guid playerGuid)
		{
			PlayerLeftEvent (this, new GameDaemonEventArgs (groupId, playerGuid));
		}

		public void EndGame(Guid groupId)
		{
			SignalGameOver (groupId);
		}

		public void EndAllGames ()
		{
			Guid groupId = Guid.Empty;
			// Takes the first key, then breaks out of the foreach before EndGame removes that
			// entry; changing the table during enumeration would invalidate the enumerator. Each
			// pass removes one game, so the loop ends.
			while (m_games.Count > 0)
			{
				foreach (DictionaryEntry entry in m_games)
				{
					groupId = (Guid)entry.Key;
					break;
				}
				EndGame (groupId);
			}
		}

		/// <summary>
		/// Ends every game while the TG connection is still open, so the game-over messages can go
		/// out before Shutdown.
		/// </summary>
		public void Close()
		{
			EndAllGames();
			// The static event would otherwise keep this closed daemon alive.
			Game.PostErrorEvent -= new Game.PostErrorEventHandler(this.PostErrorHandler);
			m_myTgD.Shutdown();
			m_myTgD.Dispose();
		}


		#endregion

		#endregion

	}
}
