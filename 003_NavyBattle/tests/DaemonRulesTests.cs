/*
 * Runs the daemon's Game for a two-player group with both players connected, and records every
 * message it sends to the group. Player 0's ships sit on cells 0 and 1, which are [0,0] and [1,0];
 * player 1's sit on cells 12 and 13, which are [2,2] and [3,2]. A rejected move sends nothing, and
 * Fire reports that as null.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using EVDEFEN.Daemon;
using NavyBattleDaemon;
using Xunit;

namespace NavyBattle.Tests
{
	/// <summary>The game's rules through Game, wired to its events as GameDaemon wires them.</summary>
	public class DaemonRulesTests
	{
		private readonly List<Hashtable> m_ToGroup = new List<Hashtable>();
		private readonly Game m_Game;
		private readonly int[,] m_Ships0 = Ships(0, 1);
		private readonly int[,] m_Ships1 = Ships(12, 13);

		public DaemonRulesTests()
		{
			GameGroup group = new GameGroup("NavyBattle", new ServerInfo());
			for (int i = 0; i < 2; i++)
				group.PlayerAdd(new GamePerson(Guid.NewGuid(), "p" + i, "a" + i) { PlayerNumber = i, PlayerStatus = GamePerson.UserStatus.Connected });
			m_Game = new Game(Guid.NewGuid(), group);
			m_Game.MsgToGroupEvent += (id, msg) => m_ToGroup.Add(msg);
			m_Game.StartFirstGame();
		}

		/// <summary>A board with ships on the given cells (x + y*5).</summary>
		private static int[,] Ships(params int[] cells)
		{
			int[,] board = new int[5, 5];
			foreach (int c in cells)
				board[c % 5, c / 5] = 1;
			return board;
		}

		private void Place(int player, int[,] board)
		{
			m_Game.MsgReceive(player, new Hashtable { { "MsgType", "InitialPlacement" }, { "Placement", board } });
		}

		/// <summary>Fires and returns the Update the group got, or null when the move changed nothing.</summary>
		private Hashtable Fire(int player, int coords)
		{
			int before = m_ToGroup.Count;
			m_Game.MsgReceive(player, new Hashtable { { "MsgType", "Move" }, { "AttackCoordinates", coords } });
			return m_ToGroup.Count > before ? m_ToGroup[m_ToGroup.Count - 1] : null;
		}

		[Fact]
		public void BothPlacementsStartTheGameWithPlayerZerosTurn()
		{
			Place(0, m_Ships0);
			Assert.Empty(m_ToGroup);
			// A move made before both placements are in is ignored.
			Assert.Null(Fire(0, 12));
			Place(1, m_Ships1);
			Hashtable update = Assert.Single(m_ToGroup);
			Assert.Equal("Update", update["MsgType"]);
			Assert.Equal(0, update["Turn"]);
			Assert.Equal(-1, update["Winner"]);
			// The opening update names only the first mover and carries no shot.
			Assert.False(update.Contains("AttackCoordinates"));
		}

		[Fact]
		public void ShotsHitOrMissAndPassTheTurn()
		{
			Place(0, m_Ships0);
			Place(1, m_Ships1);
			Assert.Null(Fire(1, 0));

			// Cell 12 hits one of player 1's two ship cells; 13 is still afloat, so there is no
			// winner and no Placement.
			Hashtable hit = Fire(0, 12);
			Assert.Equal(1, hit["Turn"]);
			Assert.Equal(-1, hit["Winner"]);
			Assert.Equal(12, hit["AttackCoordinates"]);
			Assert.True((bool)hit["Hit"]);
			Assert.False(hit.Contains("Placement"));

			Assert.Null(Fire(0, 13));
			// Cell 24 is [4,4] on player 0's board, which is empty, so this is a miss that gives
			// the turn back to player 0.
			Hashtable miss = Fire(1, 24);
			Assert.Equal(0, miss["Turn"]);
			Assert.False((bool)miss["Hit"]);

			// A cell already fired at is refused, but the turn stays with player 0, so a fresh
			// cell still goes through.
			Assert.Null(Fire(0, 12));
			Assert.NotNull(Fire(0, 11));
		}

		[Fact]
		public void SinkingTheLastShipWinsAndRevealsTheWinnersShips()
		{
			Place(0, m_Ships0);
			Place(1, m_Ships1);
			Fire(0, 12);
			Fire(1, 20);
			// Cell 13 was player 1's last unhit ship cell, so player 0 wins; the turn still moves
			// to the target, and player 0's own ships are revealed.
			Hashtable win = Fire(0, 13);
			Assert.Equal(0, win["Winner"]);
			Assert.Equal(1, win["Turn"]);
			Assert.True((bool)win["Hit"]);
			Assert.Equal(m_Ships0, (int[,])win["Placement"]);
			Assert.Null(Fire(1, 0));
		}
	}
}
