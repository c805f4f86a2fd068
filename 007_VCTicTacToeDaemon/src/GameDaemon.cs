/*
 * Bridges game objects and the TGDaemonClass instance held in m_myTgD, and reports traffic to
 * listeners through events. Game objects call the handler methods directly. Each outgoing message
 * is first raised as MsgOutOfDaemonEvent and then forwarded to m_myTgD, either to one player or to
 * a whole group. Close ends every game before shutting down and disposing m_myTgD. All event
 * raisers share one instance lock.
 */
using System;
using System.Collections;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using EVDEFEN.Daemon;

namespace VCTicTacToeDaemon
{
	public partial class GameDaemon : IGameDaemon
	{
		private TGDaemonClass m_myTgD;
		/// <summary>
		/// The Games property hands out this same table rather than a copy, so callers see and can
		/// change its contents.
		/// </summary>
		private Hashtable m_hshGames;
		private bool m_bAllowNewGames;

		//[VC] Need to have a wrapper for ID because VC doesn't expose get/set in ICP.
		public virtual System.Guid Id 
		{ 
			get 
			{
				return m_id;
			} 
		}
		/// <summary>
		/// Set once in the constructor from Guid.NewGuid and exposed read-only through Id.
		/// </summary>
		private System.Guid m_id;
		public virtual Hashtable Games 
		{ 
			get 
			{
				return m_hshGames;
			} 
		}
		public virtual bool AllowNewGames 
		{ 
			get 
			{
				return m_bAllowNewGames; 
			} 
			set 
			{
				m_bAllowNewGames = value; 
			} 
		}

		public GameDaemon()
		{
			m_myTgD = new TGDaemonClass();
			m_hshGames = new Hashtable();

			// Create an identifier for this daemon.
			m_id = System.Guid.NewGuid();
		}

		// Direct calls from game object
		public void MsgToPlayerHandler(Guid groupId, int playerNumber, Hashtable msg)
		{
			// The event fires before the message is passed to m_myTgD, so listeners see it even if
			// the send then throws.
			RaiseMsgOutOfDaemonEvent(this, new GameDaemonMsgEventArgs(groupId, playerNumber, msg));
			m_myTgD.MsgToPlayer(groupId, playerNumber, msg);
		}
		public void MsgToGroupHandler(Guid groupId, Hashtable msg)
		{
			// -1 fills the player-number slot because a group message has no single recipient.
			RaiseMsgOutOfDaemonEvent(this, new GameDaemonMsgEventArgs(groupId, -1, msg));
			m_myTgD.MsgToGroup(groupId, msg);
		}
		public virtual void EndGame(Guid groupId)
		{
			// Signal the end of the game.
			SignalGameOver(groupId);
		}
		/// <summary>
		/// Unlike the message handlers, this only raises the event and makes no call on m_myTgD.
		/// </summary>
		public void PlayerLeftHandler(Guid groupId, Guid playerGuid)
		{
			RaisePlayerLeftEvent(this, new GameDaemonEventArgs(groupId, playerGuid));
		}
		
		public virtual void Close()
		{
			// Games are ended first, while m_myTgD is not yet shut down or disposed.
			EndAllGames();
			m_myTgD.Shutdown();
			m_myTgD.Dispose();
		}

		public virtual event IGameDaemon.PlayerLeftEventEventHandler PlayerLeftEvent;	

		/// <summary>
		/// Synchronized on an instance method locks this daemon, so these raisers run one at a time
		/// per daemon, with the null check and invoke under that lock.
		/// </summary>
		[MethodImpl(MethodImplOptions.Synchronized)]
		protected void RaisePlayerLeftEvent(Object sender, GameDaemonEventArgs e)
		{
			if (PlayerLeftEvent != null)
				PlayerLeftEvent(sender,e);
		}

		public virtual event IGameDaemon.PlayerJoinedEventEventHandler PlayerJoinedEvent;	

		[MethodImpl(MethodImplOptions.Synchronized)]
		protected void RaisePlayerJoinedEvent(Object sender, GameDaemonEventArgs e)
		{
			if (PlayerJoinedEvent != null)
				PlayerJoinedEvent(sender,e);
		}

		public virtual event IGameDaemon.MsgIntoDaemonEventEventHandler MsgIntoDaemonEvent;	

		[MethodImpl(MethodImplOptions.Synchronized)]
		protected void RaiseMsgIntoDaemonEvent(Object sender, GameDaemonMsgEventArgs e)
		{
			if (MsgIntoDaemonEvent != null)
				MsgIntoDaemonEvent(sender,e);
		}

		public virtual event IGameDaemon.MsgOutOfDaemonEventEventHandler MsgOutOfDaemonEvent;	

		[MethodImpl(MethodImplOptions.Synchronized)]
		protected void RaiseMsgOutOfDaemonEvent(Object sender, GameDaemonMsgEventArgs e)
		{
			if (MsgOutOfDaemonEvent != null)
				MsgOutOfDaemonEvent(sender,e);
		}

		public virtual event IGameDaemon.DiagnosticMsgEventEventHandler DiagnosticMsgEvent;	

		[MethodImpl(MethodImplOptions.Synchronized)]
		protected void RaiseDiagnosticMsgEvent(Object sender, GameDaemonMsgEventArgs e)
		{
			if (DiagnosticMsgEvent != null)
				DiagnosticMsgEvent(sender,e);
		}

		public virtual event IGameDaemon.GameStartedEventEventHandler GameStartedEvent;	

		[MethodImpl(MethodImplOptions.Synchronized)]
		protected void RaiseGameStartedEvent(Object sender, GameDaemonEventArgs e)
		{
			if (GameStartedEvent != null)
				GameStartedEvent(sender,e);
		}

		public virtual event IGameDaemon.GameEndedEventEventHandler GameEndedEvent;	

		[MethodImpl(MethodImplOptions.Synchronized)]
		protected void RaiseGameEndedEvent(Object sender, GameDaemonEventArgs e)
		{
			if (GameEndedEvent != null)
				GameEndedEvent(sender,e);
		}
	}
}
