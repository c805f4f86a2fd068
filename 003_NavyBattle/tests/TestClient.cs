using System;
using System.Collections;
using System.IO;
using System.Runtime.Serialization.Formatters.Binary;
using System.Threading;
using EVDEFEN.Base;
using EVDEFEN.Base.SharedMemory;
using Xunit;

namespace NavyBattle.Tests
{
	/// <summary>
	/// Plays a game client of the test harness as TGGameClass does: a listener of its own and a
	/// sender to "TestHarnessSvrQ"; game data travels serialized in a GameMsg's Data.
	/// </summary>
	internal sealed class TestClient : IDisposable
	{
		private readonly string m_Address = "c" + Guid.NewGuid().ToString("N");
		private SharedMemClass m_Listener;
		private readonly SharedMemClass m_Sender;

		public TestClient()
		{
			MemClass.ExpectedErrorTypes err = MemClass.ExpectedErrorTypes.None;
			m_Listener = SharedMemClass.MakeListener(8192, m_Address, ref err);
			m_Sender = SharedMemClass.MakeSender("TestHarnessSvrQ", ref err);
			Assert.Equal(MemClass.ExpectedErrorTypes.None, err);
			Send(null);
		}

		public void Send(Hashtable data)
		{
			TGMsgClass msg = new TGMsgClass(TGMsgClass.TGClientMsgs.GameMsg);
			msg.Add("GroupGUID", Guid.Empty);
			msg.Add("ClientAppAddress", m_Address);
			if (data != null)
			{
				MemoryStream ms = new MemoryStream();
				new BinaryFormatter().Serialize(ms, data);
				msg.Add("Data", ms.ToArray());
			}
			Assert.True(m_Sender.Send(msg.Hash));
		}

		/// <summary>Waits up to 10 seconds for a condition that another thread makes true.</summary>
		public static bool WaitFor(Func<bool> condition)
		{
			DateTime until = DateTime.Now.AddSeconds(10);
			while (!condition() && DateTime.Now < until)
				Thread.Sleep(20);
			return condition();
		}

		/// <summary>Waits for the daemon's AdminConnected and returns the player number it gives.</summary>
		public int WaitConnected()
		{
			DateTime until = DateTime.Now.AddSeconds(10);
			while (DateTime.Now < until)
			{
				Hashtable data = null;
				m_Listener.ReceiveQueueData(ref data);
				if (data != null && (TGMsgClass.GameMsgSubtype)data["SubType"] == TGMsgClass.GameMsgSubtype.AdminConnected)
					return (int)data["PlayerNum"];
				if (data == null)
					Thread.Sleep(20);
			}
			return -1;
		}

		/// <summary>The Data of the next game message that arrives, or null after 10 seconds.</summary>
		public Hashtable Receive()
		{
			DateTime until = DateTime.Now.AddSeconds(10);
			while (DateTime.Now < until)
			{
				Hashtable data = null;
				m_Listener.ReceiveQueueData(ref data);
				if (data != null && data.Contains("Data"))
					return (Hashtable)new BinaryFormatter().Deserialize(new MemoryStream((byte[])data["Data"]));
				if (data == null)
					Thread.Sleep(20);
			}
			return null;
		}

		public void Dispose()
		{
			m_Listener.Dispose();
			m_Sender.Dispose();
		}
	}
}
