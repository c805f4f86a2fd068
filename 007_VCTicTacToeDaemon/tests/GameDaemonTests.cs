/*
 * Checks the TicTacToe GameDaemon against real test-harness clients. Groups that form while
 * AllowNewGames is false get no game and raise nothing, and an allowed group raises one start plus
 * a join for each player. Player messages reach MsgIntoDaemonEvent, and each game ends once,
 * whether ended singly or all together. Group returns only after each client's AdminConnected, so
 * the group already exists when it returns.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Threading;
using EVDEFEN.Base;
using EVDEFEN.Daemon;
using NavyBattle.Tests;
using Xunit;

namespace VCTicTacToeDaemon.Tests
{
	/// <summary>The TicTacToe daemon as the harness joins it, with test-harness clients.</summary>
	public class GameDaemonTests
	{
		/// <summary>Two clients connect and form a group; returns them once both are linked to players.</summary>
		private static TestClient[] Group()
		{
			TestClient[] clients = { new TestClient(), new TestClient() };
			// Players are numbered in the order the clients connect.
			Assert.Equal(0, clients[0].WaitConnected());
			Assert.Equal(1, clients[1].WaitConnected());
			return clients;
		}

		[Fact]
		public void NewGroupsGetGamesWhileAllowedAndEachGameEndsOnce()
		{
			string ini = NativeMethods.GetLocalUserProfilePath() + "VCTicTacToe.ini";
			File.WriteAllText(ini, "NumPlayers = 2\r\n");
			GameDaemon daemon = new GameDaemon();
			List<string> events = new List<string>();
			daemon.GameStartedEvent += (s, e) => events.Add("started");
			daemon.PlayerJoinedEvent += (s, e) => events.Add("joined " + e.PlayerNumber + " " + e.PlayerNick);
			daemon.GameEndedEvent += (s, e) => events.Add("ended");
			daemon.MsgIntoDaemonEvent += (s, e) => events.Add("in " + e.PlayerNumber + " " + e.Msg["Square"]);
			List<TestClient> clients = new List<TestClient>();
			try
			{
				daemon.Initialize();
				Assert.Equal("VCTicTacToe", daemon.Channel);

				daemon.AllowNewGames = false;
				clients.AddRange(Group());
				// No event is expected here, so a short wait gives any stray one the chance to
				// arrive before the checks.
				Thread.Sleep(300);
				Assert.Empty(daemon.Games);
				Assert.Empty(events);

				daemon.AllowNewGames = true;
				TestClient[] players = Group();
				clients.AddRange(players);
				Assert.True(TestClient.WaitFor(() => events.Count == 3));
				Assert.Equal("started", events[0]);
				Assert.Contains("joined 0 TestZero", events);
				Assert.Contains("joined 1 TestOne", events);
				Guid first = (Guid)new ArrayList(daemon.Games.Keys)[0];

				players[1].Send(new Hashtable { { "Square", 4 } });
				Assert.True(TestClient.WaitFor(() => events.Contains("in 1 4")));

				daemon.EndGame(first);
				// The second call finds the game already gone and must not raise a second ended.
				daemon.EndGame(first);
				Assert.Single(events.FindAll(e => e == "ended"));
				Assert.Empty(daemon.Games);

				clients.AddRange(Group());
				clients.AddRange(Group());
				Assert.True(TestClient.WaitFor(() => daemon.Games.Count == 2));
				daemon.EndAllGames();
				Assert.Empty(daemon.Games);
				// One ended comes from the first game and one from each of the two games ended
				// together.
				Assert.Equal(3, events.FindAll(e => e == "ended").Count);
			}
			finally
			{
				daemon.Close();
				clients.ForEach(c => c.Dispose());
				File.Delete(ini);
			}
		}
	}
}
