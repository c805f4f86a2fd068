using System;
using System.Collections;
using System.Runtime.CompilerServices;
using EVDEFEN.Daemon;


namespace VCTicTacToeDaemon
{
	/// <summary>
	/// Holds one 3×3 board for one game group and reports outward only through the events below.
	/// </summary>
	public class Game
	{
		//In the case of VC++, these methods need to be public otherwise it does not work.
		public delegate void PostErrorEventHandler(String text);
		public delegate void MsgToGroupEventHandler(Guid id, Hashtable msg);
		public delegate void MsgToPlayerEventHandler(Guid id, int PlayerNumber, Hashtable msg);
		public delegate void GameOverEventHandler(Guid id);
		public delegate void PlayerLeftGameEventHandler(Guid id, Guid playerGuid);

		private Guid m_id;			// The id of the Tic Tac Toe object.
		private GameGroup m_group;	// Group in which this object is contained.
		/// <summary>
		/// A byte per square; StartNewGame fills every square with 255 before play.
		/// </summary>
		private byte[,] m_gameBoard =  new byte[3, 3];

		private int m_turn;				// Number of the player whose turn it is.

		/// <summary>
		/// The board holds no 255 values until StartFirstGame or StartNewGame runs, so call one of
		/// them before reading squares.
		/// </summary>
		public Game(Guid groupId, GameGroup group)
		{
			// Initialize the game board to empty.
			m_gameBoard.Initialize();
			
			m_id = groupId;
			m_group = group;
		}

		// This function will be called for any game that's created.
		public void StartFirstGame()
		{
			StartNewGame();
		}

		/// <summary>
		/// Resets all nine squares to 255, so one Game object can be reused for another round in
		/// the same group.
		/// </summary>
		public void StartNewGame()
		{
			// Initialize each element in the array.
			for(int i = 0; i < 3; i++)
				for(int j = 0; j < 3; j++)
					m_gameBoard[i, j] = 255;
		}

		// Events for daemon in/out
		public event MsgToGroupEventHandler MsgToGroupEvent;
		public event MsgToPlayerEventHandler MsgToPlayerEvent;
		public event GameOverEventHandler GameOverEvent;
		public event PlayerLeftGameEventHandler PlayerLeftGameEvent;
		/// <summary>
		/// Synchronized locks this instance, so the handlers run while the lock is held, and one
		/// handler that calls back in from another thread can deadlock.
		/// </summary>
		[MethodImpl(MethodImplOptions.Synchronized)]
		protected void RaiseMsgToGroupEvent(Guid id, Hashtable msg)
		{
			// Testing for null avoids an exception when nothing has subscribed.
			if (MsgToGroupEvent != null)
				MsgToGroupEvent(id, msg);
		}
		[MethodImpl(MethodImplOptions.Synchronized)]
		protected void RaiseMsgToPlayerEvent(Guid id, int PlayerNumber, Hashtable msg)
		{
			if (MsgToPlayerEvent != null)
				MsgToPlayerEvent(id, PlayerNumber, msg);
		}
		[MethodImpl(MethodImplOptions.Synchronized)]
		protected void RaiseGameOverEvent(Guid id)
		{
			if (GameOverEvent != null)
				GameOverEvent(id);
		}
		[MethodImpl(MethodImplOptions.Synchronized)]
		protected void RaisePlayerLeftGameEvent(Guid id, Guid playerGuid)
		{
			if (PlayerLeftGameEvent != null)
				PlayerLeftGameEvent(id, playerGuid);
		}

		// Events for user.
		public static event PostErrorEventHandler PostErrorEvent;
		/// <summary>
		/// On a static method, Synchronized locks the type, so every Game shares this one lock.
		/// </summary>
		[MethodImpl(MethodImplOptions.Synchronized)]
		protected static void RaisePostErrorEvent(String text)
		{
			if (PostErrorEvent != null)
				PostErrorEvent(text);
		}
	}

}
