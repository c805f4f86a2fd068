/*
 * Loads NavyBattle's GameDaemon through IGameDaemon with a two-player ini and connects two
 * TestClients. It then checks that when player 1 sends UserLeavingGame, player 0 is told, the game
 * ends, and the leaving player's Guid is reported. Daemon events come from another thread, so the
 * test polls with TestClient.WaitFor instead of asserting at once.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Threading;
using EVDEFEN.Base;
using EVDEFEN.Daemon;
using Xunit;

namespace NavyBattle.Tests
{
	/// <summary>The NavyBattle daemon as the harness loads it, with two test-harness clients.</summary>
	public class GameDaemonTests
	{
		[Fact]
		public void APlayerLeavingTellsTheOtherAndEndsTheGame()
		{
			string ini = NativeMethods.GetLocalUserProfilePath() + "NavyBattle.ini";
			File.WriteAllText(ini, "NumPlayers = 2\r\n");
			IGameDaemon daemon = new NavyBattleDaemon.GameDaemon();
			List<string> events = new List<string>();
			Guid left = Guid.Empty, joinedOne = Guid.Empty;
			daemon.GameStartedEvent += (s, e) => events.Add("started");
			daemon.PlayerJoinedEvent += (s, e) => { events.Add("joined " + e.PlayerNick); if (e.PlayerNumber == 1) joinedOne = e.PlayerGuid; };
			daemon.PlayerLeftEvent += (s, e) => left = e.PlayerGuid;
			daemon.GameEndedEvent += (s, e) => events.Add("ended");
			daemon.MsgIntoDaemonEvent += (s, e) => events.Add("in " + e.Msg["MsgType"]);
			daemon.MsgOutOfDaemonEvent += (s, e) => { };
			daemon.DiagnosticMsgEvent += (s, e) => { };
			try
			{
				daemon.Initialize();
				using (TestClient a = new TestClient())
				using (TestClient b = new TestClient())
				{
					// Each client's first game message is Ready; player numbers follow connection
					// order, and the nicks sit under the numeric keys.
					Hashtable readyA = a.Receive(), readyB = b.Receive();
					Assert.Equal("Ready", readyA["MsgType"]);
					Assert.Equal(0, readyA["YourPlayerNum"]);
					Assert.Equal(1, readyB["YourPlayerNum"]);
					Assert.Equal("TestOne", readyA[1]);
					Assert.True(TestClient.WaitFor(() => events.Contains("joined TestOne")));
					Assert.Equal("started", events[0]);
					Assert.Single(daemon.Games);

					b.Send(new Hashtable { { "MsgType", "UserLeavingGame" } });
					Hashtable told = a.Receive();
					Assert.Equal("UserLeavingGame", told["MsgType"]);
					Assert.Equal(1, told["Player"]);
					Assert.True(TestClient.WaitFor(() => events.Contains("ended")));
					// The Guid reported as leaving must be the one PlayerJoinedEvent gave for
					// player 1.
					Assert.NotEqual(Guid.Empty, left);
					Assert.Equal(joinedOne, left);
					Assert.Empty(daemon.Games);
					Assert.Contains("in UserLeavingGame", events);
				}
			}
			finally
			{
				daemon.Close();
				File.Delete(ini);
			}
		}
	}
}
