/*
 * Drives NavyBattleForm's private handlers by reflection, as if TGGameClass had raised its events,
 * and then reads the form's private boards, player names and label. The boards are checked by cell
 * value: 1 for a placed ship, 2 for a miss and 3 for a hit. To detect firing, the form is given a
 * TGGameClass that is flagged as connected but has no sender, so any attempted send leaves a
 * recognisable error. Each test builds its own form and disposes it.
 */
using System;
using System.Collections;
using System.Reflection;
using System.Windows.Forms;
using EVDEFEN.Base;
using EVDEFEN.Base.SharedMemory;
using EVDEFEN.Game;
using Xunit;

namespace NavyBattle.Tests
{
	/// <summary>The client's side through NavyBattleForm's own handlers, fed what TGGameClass raises.</summary>
	public class ClientTests : IDisposable
	{
		private readonly NavyBattleForm m_Form = new NavyBattleForm();

		private object Field(string name)
		{
			return typeof(NavyBattleForm).GetField(name, BindingFlags.NonPublic | BindingFlags.Instance).GetValue(m_Form);
		}

		private void Call(string name, params object[] args)
		{
			typeof(NavyBattleForm).GetMethod(name, BindingFlags.NonPublic | BindingFlags.Instance).Invoke(m_Form, args);
		}

		private void Game(Hashtable message)
		{
			Call("GameEventHandler", this, new GameEventArgs(message));
		}

		private string Label { get { return ((Label)Field("ClientLabel")).Text; } }

		private void Ready(int me)
		{
			// Player names travel under the integer keys 0 and 1, and YourPlayerNum picks which of
			// the two this form plays.
			Game(new Hashtable { { "MsgType", "Ready" }, { "YourPlayerNum", me }, { 0, "ann" }, { 1, "bob" } });
		}

		private static Hashtable Update(int turn, int winner, int coords, bool hit)
		{
			return new Hashtable { { "MsgType", "Update" }, { "Turn", turn }, { "Winner", winner }, { "AttackCoordinates", coords }, { "Hit", hit } };
		}

		[Fact]
		public void ReadyAndUpdatesMarkTheRightBoardAndSayWhoseMoveItIs()
		{
			Ready(1);
			Assert.Equal(new[] { "ann", "bob" }, (string[])Field("m_PlayerNames"));
			Game(new Hashtable { { "MsgType", "Update" }, { "Turn", 0 }, { "Winner", -1 } });
			Assert.Equal("It's ann's move...", Label);

			// Turn 1 is now ours, so the shot at 7 was the opponent's and lands on our board: x =
			// 7 % 5 = 2, y = 7 / 5 = 1, a hit marked 3.
			Game(Update(1, -1, 7, true));
			Assert.Equal(3, ((int[,])Field("m_YourBoard"))[2, 1]);
			Assert.Equal("It's your move, click on an Enemy Grid location...", Label);

			// The turn passing back to player 0 means the shot at 13 was ours. Cell x = 3, y = 2
			// is marked 2, a miss, on the enemy board, and our own board keeps 0 there.
			Game(Update(0, -1, 13, false));
			Assert.Equal(2, ((int[,])Field("m_EnemyBoard"))[3, 2]);
			Assert.Equal(0, ((int[,])Field("m_YourBoard"))[3, 2]);
			Assert.Equal("It's ann's move...", Label);
		}

		[Fact]
		public void TheLastHitTellsTheWinnerAndShowsTheLoserTheWinnersShips()
		{
			Ready(0);
			Game(Update(1, 0, 4, true));
			Assert.Equal("You sunk your enemy's navy! You win!", Label);

			// The same form now plays player 1 losing to ann. The Placement sent with the final
			// update is drawn onto the enemy board, so the winner's ship at [1,3] shows as 3.
			Ready(1);
			int[,] winnersShips = new int[5, 5];
			winnersShips[1, 3] = 1;
			Hashtable loss = Update(1, 0, 4, true);
			loss["Placement"] = winnersShips;
			Game(loss);
			Assert.Equal("ann has won the game.", Label);
			Assert.Equal(3, ((int[,])Field("m_EnemyBoard"))[1, 3]);
			Assert.Equal(3, ((int[,])Field("m_YourBoard"))[4, 0]);
		}

		/// <summary>Clicks a board square as a user does: the press, then the release, in its middle.</summary>
		private void Click(string panel, int x, int y)
		{
			// Squares are 40 pixels wide, so the middle of square (3,3) is (140,140), which the
			// handlers divide back to 3 for both press and release.
			MouseEventArgs e = new MouseEventArgs(MouseButtons.Left, 1, x * 40 + 20, y * 40 + 20, 0);
			Call(panel + "_MouseDown", this, e);
			Call(panel + "_MouseUp", this, e);
		}

		/// <summary>Whether a click on the enemy board sent a message: the client here is connected to no daemon.</summary>
		private bool Fired(int x, int y)
		{
			TGGameClass client = new TGGameClass();
			typeof(TGGameClass).GetField("mConnected", BindingFlags.NonPublic | BindingFlags.Instance).SetValue(client, true);
			typeof(NavyBattleForm).GetField("m_TgGame", BindingFlags.NonPublic | BindingFlags.Instance).SetValue(m_Form, client);
			Click("panel2", x, y);
			// With no sender, an attempted send sets NoAvailableSender; any other value means the
			// click sent nothing.
			return client.TGGameSendErr == TGGameSendError.NoAvailableSender;
		}

		[Fact]
		public void PlacingFiveShipsThenFiringOnlyOnOurTurnAtNewSquares()
		{
			Ready(0);
			Assert.False(Fired(0, 0));
			for (int i = 0; i < 5; i++)
			{
				Click("panel1", i, 2);
				Click("panel1", i, 2);
			}
			Assert.Equal("Waiting for your opponent...", Label);
			Assert.Equal(1, ((int[,])Field("m_YourBoard"))[4, 2]);

			Game(new Hashtable { { "MsgType", "Update" }, { "Turn", 0 }, { "Winner", -1 } });
			Assert.True(Fired(3, 3));
			// Cell 3 + 3 * 5 = 18 is our own miss at (3,3), and the turn goes to player 1, so the
			// next click is out of turn.
			Game(Update(1, -1, 3 + 3 * 5, false));
			Assert.False(Fired(1, 1));
			Game(Update(0, -1, 0, false));
			// (3,3) is already marked on the enemy board, so clicking it again sends nothing,
			// while (1,1) is still free.
			Assert.False(Fired(3, 3));
			Assert.True(Fired(1, 1));
		}

		[Fact]
		public void AShutdownFromTheServerSendsTheLeaveOnceAndClosesTheWindow()
		{
			string server = "q" + Guid.NewGuid().ToString("N");
			MemClass.ExpectedErrorTypes err = MemClass.ExpectedErrorTypes.None;
			// The listener's unique queue name receives whatever the client sends, so the leave
			// message can be read back.
			using (SharedMemClass listener = SharedMemClass.MakeListener(8192, server, ref err))
			{
				TGGameClass client = new TGGameClass();
				typeof(TGGameClass).GetField("mConnected", BindingFlags.NonPublic | BindingFlags.Instance).SetValue(client, true);
				typeof(TGGameClass).GetField("mSender", BindingFlags.NonPublic | BindingFlags.Instance).SetValue(client, SharedMemClass.MakeSender(server, ref err));
				typeof(NavyBattleForm).GetField("m_TgGame", BindingFlags.NonPublic | BindingFlags.Instance).SetValue(m_Form, client);
				// The window without its Load, which would start the client it already has.
				MethodInfo load = typeof(NavyBattleForm).GetMethod("NavyBattleForm_Load", BindingFlags.NonPublic | BindingFlags.Instance);
				m_Form.Load -= (EventHandler)Delegate.CreateDelegate(typeof(EventHandler), m_Form, load);
				m_Form.Show();
				Application.DoEvents();

				m_Form.AdminEventHandler(this, new AdminEventArgs(AdminEventType.Shutdown, null));
				Application.DoEvents();
				Assert.False(m_Form.Visible);
				Assert.Equal(TGGameSendError.NoError, client.TGGameSendErr);
				Hashtable leave = null;
				listener.ReceiveQueueData(ref leave);
				Assert.NotNull(leave);
				Assert.Contains("UserLeavingGame", new TGMsgClass(leave).Dump());
			}
		}

		public void Dispose()
		{
			m_Form.Dispose();
		}
	}
}
