using System;
using System.Collections;
using EVDEFEN.Daemon;

namespace VCTicTacToeDaemon
{
	/// <summary>
	/// The other half of GameDaemon: its channel, its start, and the games it keeps for the groups
	/// that the daemon library hands it.
	/// </summary>
	public partial class GameDaemon
	{
		public virtual string Channel
		{
			get
			{
				return "VCTicTacToe";
			}
		}

		/// <summary>
		/// Handlers are attached before Startup, so no group or message can arrive before a handler
		/// exists. PostErrorEvent is static, so every Game reports through this daemon.
		/// </summary>
		public virtual void Initialize()
		{
			m_myTgD.NewGroupEvent += new TGDaemonClass.NewGroupEventHandler(this.GameGroupAdd);
			m_myTgD.PlayerMsgEvent += new TGDaemonClass.PlayerMsgEventHandler(this.MsgReceive);
			Game.PostErrorEvent += new Game.PostErrorEventHandler(this.PostErrorHandler);
			m_bAllowNewGames = true;

			if (m_myTgD.Startup(this.Channel))
				RaiseDiagnosticMsgEvent(this, new GameDaemonMsgEventArgs("TgDaemon Started: " + DateTime.Now.ToString() + "\n"));
			else
				RaiseDiagnosticMsgEvent(this, new GameDaemonMsgEventArgs("TgDaemon failed to start.\n"));
		}

		/// <summary>
		/// A new group gets a game only while new games are allowed; Success says whether it got one.
		/// </summary>
		public void GameGroupAdd(object sender, NewGroupEventArgs e)
		{
			e.Success = false;
			if (!m_bAllowNewGames)
				return;

			Guid groupId = e.GroupId;
			GameGroup group = (GameGroup)m_myTgD.GameGroups[groupId];
			Game game = new Game(groupId, group);
			game.MsgToPlayerEvent += new Game.MsgToPlayerEventHandler(this.MsgToPlayerHandler);
			game.MsgToGroupEvent += new Game.MsgToGroupEventHandler(this.MsgToGroupHandler);
			game.GameOverEvent += new Game.GameOverEventHandler(this.SignalGameOver);
			game.PlayerLeftGameEvent += new Game.PlayerLeftGameEventHandler(this.PlayerLeftHandler);
			m_hshGames.Add(groupId, game);

			RaiseDiagnosticMsgEvent(this, new GameDaemonMsgEventArgs("Start New Game: " + DateTime.Now.ToString() + "\n"));
			game.StartFirstGame();
			m_myTgD.GameStartedForGroup(groupId);
			RaiseGameStartedEvent(this, new GameDaemonEventArgs(groupId));

			foreach (GamePerson player in group.Players.Values)
			{
				if (!player.AI)
					RaisePlayerJoinedEvent(this, new GameDaemonEventArgs(groupId, player.Id, player.PlayerNumber, player.Nick));
			}
			e.Success = true;
		}

		/// <summary>
		/// Messages for groups that have no game here are only reported.
		/// </summary>
		public void MsgReceive(object sender, PlayerMsgEventArgs e)
		{
			if (m_hshGames.Contains(e.GroupId))
				RaiseMsgIntoDaemonEvent(this, new GameDaemonMsgEventArgs(e.GroupId, e.PlayerNumber, e.Msg));
			else
				RaiseDiagnosticMsgEvent(this, new GameDaemonMsgEventArgs("    Message to a group we don't have. (" + e.GroupId.ToString() + ")\n"));
		}

		/// <summary>
		/// Ends a group's game once: a later call for the same group finds nothing and does nothing.
		/// </summary>
		public void SignalGameOver(Guid groupId)
		{
			if (!m_hshGames.Contains(groupId))
				return;

			m_myTgD.GameOverMsgToGroup(groupId);
			RaiseDiagnosticMsgEvent(this, new GameDaemonMsgEventArgs("    GameOver. (" + groupId.ToString() + ")\n"));
			RaiseGameEndedEvent(this, new GameDaemonEventArgs(groupId));
			m_hshGames.Remove(groupId);
		}

		public virtual void EndAllGames()
		{
			// The keys are copied first, because each ended game leaves the table.
			foreach (Guid groupId in new ArrayList(m_hshGames.Keys))
				EndGame(groupId);
		}

		private void PostErrorHandler(string text)
		{
			RaiseDiagnosticMsgEvent(this, new GameDaemonMsgEventArgs(text + "\n"));
		}
	}
}
