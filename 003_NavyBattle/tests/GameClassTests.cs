/*
 * Starts a TGDaemonClass on a fresh channel, then launches this test assembly under mono so that
 * ClientPeer.Main runs as a client with no command line. It checks the round trip: the client
 * learns it is player 0, gets the daemon's Hello, and its reply reaches the daemon. The peer
 * reports what it sees on standard output and through its exit code.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Threading;
using System.Windows.Forms;
using EVDEFEN.Base;
using EVDEFEN.Daemon;
using EVDEFEN.Game;
using Xunit;

namespace NavyBattle.Tests
{
	/// <summary>
	/// A game client process with no command line, as a game starts it: its TGGameClass runs in
	/// test-harness mode, prints what it is told, and answers the daemon's first message.
	/// </summary>
	public static class ClientPeer
	{
		public static int Main()
		{
			TGGameClass client = new TGGameClass();
			bool done = false;
			client.AdminEvent += (s, e) => Console.WriteLine("Admin " + e.Type + " " + e.Data["PlayerNum"]);
			client.GameEvent += (s, e) =>
			{
				Console.WriteLine("Game " + e.Value["Hello"]);
				Console.WriteLine("Sent " + client.SendToServer(new Hashtable { { "Reply", 2 } }));
				done = true;
			};
			client.Start(8000, false);
			DateTime until = DateTime.Now.AddSeconds(20);
			// The message loop is pumped every 20 ms until the game message arrives or 20 seconds
			// pass.
			while (!done && DateTime.Now < until)
			{
				Application.DoEvents();
				Thread.Sleep(20);
			}
			Thread.Sleep(500);
			client.Dispose();
			// Exit code 1 tells the test that no game message came.
			return done ? 0 : 1;
		}
	}

	public class GameClassTests
	{
		[Fact]
		public void AClientWithNoCommandLineConnectsToTheTestHarnessDaemon()
		{
			string channel = "Peer" + Guid.NewGuid().ToString("N").Substring(0, 8);
			// The ini is named after the channel; with NumPlayers 1, the lone peer is enough for
			// the daemon to raise NewGroupEvent.
			string ini = NativeMethods.GetLocalUserProfilePath() + channel + ".ini";
			File.WriteAllText(ini, "NumPlayers = 1\r\n");
			TGDaemonClass daemon = new TGDaemonClass();
			List<Hashtable> fromPlayer = new List<Hashtable>();
			daemon.NewGroupEvent += (s, e) => daemon.MsgToPlayer(e.GroupId, 0, new Hashtable { { "Hello", 1 } });
			daemon.PlayerMsgEvent += (s, e) => fromPlayer.Add(e.Msg);
			try
			{
				Assert.True(daemon.Startup(channel));
				ProcessStartInfo start = new ProcessStartInfo("mono", "\"" + typeof(ClientPeer).Assembly.Location + "\"")
				{
					UseShellExecute = false,
					RedirectStandardOutput = true
				};
				using (Process peer = Process.Start(start))
				{
					// Standard output is read to its end before waiting, so a full pipe cannot
					// stall the peer.
					string output = peer.StandardOutput.ReadToEnd();
					Assert.True(peer.WaitForExit(30000));
					Assert.Equal(0, peer.ExitCode);
					string[] lines = output.Split(new[] { '\n' }, StringSplitOptions.RemoveEmptyEntries);
					// Trim removes any carriage return left before each newline the split cuts on.
					Assert.Equal(new[] { "Admin Connected 0", "Game 1", "Sent True" }, Array.ConvertAll(lines, l => l.Trim()));
				}
				Assert.True(TestClient.WaitFor(() => fromPlayer.Count > 0));
				Hashtable reply = Assert.Single(fromPlayer);
				Assert.Equal(2, reply["Reply"]);
			}
			finally
			{
				daemon.Shutdown();
				daemon.Dispose();
				File.Delete(ini);
			}
		}
	}
}
