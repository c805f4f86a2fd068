// ///////////////////////////////////////////////////////////////////////////
// NavyBattleGameDaemon
// Game.cs
// Code file for NavyBattle Daemon for the "Turn Based Gameroom".  This daemon 
// plays the NavyBattle game for the TG.  The class "Game" implements 
// one game of a player group.
// (A game contains the game rules and interfaces to the TG)
// -----------------------



using System;
using System.Collections;
using EVDEFEN.Daemon;

namespace NavyBattleDaemon
{
	// We use Events to send messages back to the daemon (which then passes
	// them on to the players)
	/// <summary>
	/// Generic Game Class
	/// </summary>
	internal partial class Game
	{
		#region declarations
		// the game needs to send messages to single players.
		public delegate void MsgToPlayerEventHandler(Guid id, int PlayerNumber, Hashtable msg);
		public event MsgToPlayerEventHandler MsgToPlayerEvent;

		
		// ths game engine needs to send messages back to TG groups.
		// (again I'm doing this with events.)
		public delegate void MsgToGroupEventHandler (Guid id, Hashtable msg);
		public event MsgToGroupEventHandler MsgToGroupEvent;

		public delegate void GameOverEventHandler (Guid id);
		public event GameOverEventHandler GameOverEvent;

		public delegate void PlayerLeftGameEventHandler (Guid id, Guid playerGuid);
		public event PlayerLeftGameEventHandler PlayerLeftGameEvent;

		public delegate	void PostErrorEventHandler (string text);
		public static event PostErrorEventHandler PostErrorEvent;

		// private data members

		private Guid m_id;

		private GameGroup m_group;

		private const int NumPlayers = 2;

		/// <summary>
		/// One placement grid per player, indexed by player number 0 or 1. A null entry means that
		/// player has not placed yet.
		/// </summary>
		int[][,] m_Placement = new int[NumPlayers][,];


		private int m_turn;
		#endregion
		#region constructors 
		public Game (Guid groupId, GameGroup group)	//  constructor
		{
			m_id = groupId;
			m_group = group;
		}
		#endregion

		#region game engine
		public void StartFirstGame()
		{
			StartNewGame();
		}

		public void StartNewGame()
		{
			
		}
		/// <summary>
		/// Each player is told that the other one left: player 1 gets Player 0, and player 0 gets
		/// Player 1. The same table is changed after the first send, so a handler that keeps the
		/// table will see the later value.
		/// </summary>
		public void EndGame()
		{
			Hashtable tempmsg = new Hashtable();
			tempmsg.Add ("MsgType","UserLeavingGame");
			tempmsg.Add ("Player", 0);
			MsgToPlayerEvent(m_id,1,tempmsg);
			tempmsg["Player"] = 1;
			MsgToPlayerEvent(m_id,0,tempmsg);
		}
		public void MsgReceive (int playerNum, Hashtable msg)
		{
			if (msg.Contains("MsgType"))
			{
				// the player number always comes from the TG, not from the message body
				msg["Player"] = playerNum;
				switch ((string)msg["MsgType"])
				{
						// a message that is passed in has a type, and the recipient
						// handles it based on the type.
					case "InitialPlacement":
						ProcessInitialPlacement(msg);
						break;
					case "Move" :
						ProcessMove (msg);
						break;
					case "UserLeavingGame":	
						ProcessUserLeavingGame(msg);
						break;
				}
			}
		}

		/// <summary>
		/// A player number outside 0 or 1 throws an exception. A second placement replaces the
		/// first. The Update with Turn 0 goes out again each time both grids are present.
		/// </summary>
		private void ProcessInitialPlacement ( Hashtable msg)
		{
    			int PlayerNum = (int)msg["Player"];
    			int[,] myPlacement = (int[,])msg["Placement"];

			m_Placement[PlayerNum] = myPlacement;

			if (m_Placement[0] != null && m_Placement[1] != null) {
				Hashtable sendHash = new Hashtable ();

				sendHash.Add ("MsgType","Update");
				sendHash.Add ("Winner", -1);
				sendHash.Add ("Turn", 0);

				MsgToGroupEvent (m_id,sendHash);
			}

    		}

		private void ProcessUserLeavingGame (Hashtable msg)
		{
    			int playerNum = Convert.ToInt32 (msg["Player"]);
			// Gives the other seat for two players: 0 becomes 1 and 1 becomes 0.
			int opponentNum = (playerNum + 1) % NumPlayers;
			MsgToPlayerEvent (m_id, opponentNum, msg);
			GamePerson player = (GamePerson)m_group.Players[playerNum];
			player.PlayerStatus = GamePerson.UserStatus.Dropped;
			
    			// count active players
    			int numActive = 0;
    			IDictionaryEnumerator idEnumer = m_group.Players.GetEnumerator();
    			while (idEnumer.MoveNext())
    			{		
      				player = (GamePerson)idEnumer.Value; 
      				if (player.PlayerStatus == GamePerson.UserStatus.Connected)
					numActive++;
    			}

			PlayerLeftGameEvent (m_id, (Guid)m_group.PlayerNumberToGuid[playerNum]);

			// any active player left?
    			if (numActive < NumPlayers)
      					GameOverEvent (m_id);

		}


		#endregion
	}
}
