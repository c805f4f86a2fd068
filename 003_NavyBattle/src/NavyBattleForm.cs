// NavyBattle.cs - Navy Battle game
using System;
using System.Reflection;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.IO;
using System.Collections;
using System.ComponentModel;
using System.Windows.Forms;
using System.Threading;
using EVDEFEN.Game;

namespace NavyBattle 
{
	public partial class NavyBattleForm : System.Windows.Forms.Form{
#region Form's Controls
		private System.Windows.Forms.Panel panel1;
		private System.Windows.Forms.Panel panel2;
		private System.Windows.Forms.Label label1;
		private System.Windows.Forms.Label label2;
		private System.Windows.Forms.Label ClientLabel;
		private bool m_IsInitialPlacement = true;
		private bool m_RevealPlacement    = false;
		/// <summary>
		/// Cell codes are 0 for empty water, 1 for a ship, 2 for a miss and 3 for a hit. Painting
		/// tests bit 0 for a ship, so a hit cell also draws as a ship.
		/// </summary>
		private int[,] m_YourBoard        = new int[BoardXSize,BoardYSize];
		private int[,] m_EnemyBoard       = new int[BoardXSize,BoardYSize];
		private System.Drawing.Image[] m_ShipImage = new System.Drawing.Image[2];
		private System.Drawing.Point m_LastMouseDownPosition;
		private int m_LocalPlayerIndex;
		private const int BoardXSize  = 5;
		private const int BoardYSize  = 5;
		private const int ShipsCount  = 5;
		private EVDEFEN.Game.TGGameClass m_TgGame = new EVDEFEN.Game.TGGameClass();
		private System.Threading.AutoResetEvent m_NewData = new System.Threading.AutoResetEvent(false);
		private System.Windows.Forms.Timer m_Timer = new System.Windows.Forms.Timer();
		
		private int m_WhoStarts = 0;
		private int m_WhosTurn = -1;
		private string[] m_PlayerNames = new string[2];

		private System.ComponentModel.Container components = null;
		public static string m_GameName = "NavyBattle";
#endregion
#region Constructor and Destructor
		public NavyBattleForm() {
			InitializeComponent();
		}
#endregion
		private void OnClose(bool needsClose)
		{
			// Send UserLeavingGame message
			Hashtable msg = new Hashtable();			
			msg["MsgType"] = "UserLeavingGame";
			msg["Player"] = m_LocalPlayerIndex;
			// The server is told about the leave before the client is disposed, because sending
			// after Dispose would fail.
			m_TgGame.SendToServer(msg);
			m_TgGame.Dispose();				
			// On a form close this runs from Closing, so it passes false to avoid calling Close
			// again. GameClosing passes true to close the form.
			if (needsClose == true)
			{
				// The leave is already sent: closing must not run OnClose again from Closing.
				this.Closing -= new System.ComponentModel.CancelEventHandler(this.NavyBattleForm_Closing);
				this.Close();
			}    
		}

		private void CheckForCompleteInitialPlacement()
		{
			// Are all ships placed yet?
			int ships = 0;
			for (int x=0; x<BoardXSize; x++)
				for (int y=0; y<BoardYSize; y++)
					if (m_YourBoard[x,y] == 1)
						++ships;

			// Placement can end only here, and only when exactly ShipsCount cells hold a ship.
			// After that m_IsInitialPlacement stays false, so later clicks on panel1 are ignored.
			if (ships == ShipsCount)
			{
				// When all ships are placed, the player has selected their 5 ships, so permit the game to begin.
				// (Send ready.)
				m_IsInitialPlacement = false;
				panel2.Visible = true;
				ClientLabel.Text = "Waiting for your opponent...";
				Hashtable msg = new Hashtable();			
				msg["MsgType"] = "InitialPlacement";
				msg["Player"] = m_LocalPlayerIndex;
				// The board array is put straight into the message, and the server gets only ship
				// cells (value 1) at this point.
				msg["Placement"] = m_YourBoard;
				m_TgGame.SendToServer(msg);
			}
		}

		private void ProcessReadyMessage(Hashtable data)
		{
			// Which player are we? (YourPlayerNum should be 0 or 1.)
			m_LocalPlayerIndex = (int)data["YourPlayerNum"];
			// The player names come under the integer keys 0 and 1 of the message.
			for (int i=0; i<2; ++i)
			{		
				// Who are the players?
				m_PlayerNames[i] = (string)data[i];
			}
			// m_WhoStarts is never set, so player 0 always moves first until an Update message
			// sets the turn.
			m_WhosTurn = m_WhoStarts;
		}

		private void ProcessUpdateMessage(Hashtable data)
		{
			// Who won or who's turn is it next?
			int turn = (int)data["Turn"];
			int winner = (int)data["Winner"];
			m_WhosTurn = turn;

			// Is this update due to a firing (not just a "ready" signal)?
			if (data.Contains("AttackCoordinates"))
			{
				// Coords are x + y*BoardXSize:
				int coords = (int)data["AttackCoordinates"];
				// Decodes the flat index x + y*BoardXSize; with BoardXSize 5, coords 17 gives xPos
				// 2 and yPos 3.
				int xPos = coords % BoardXSize;
				int yPos = (coords - xPos) / BoardXSize;

				// Hit or missed?
				bool hit = (bool)data["Hit"];

				// Are we firing or has the opponent fired?
				int[,] board;
				// The player whose turn is next was the one fired upon, so if the next turn is
				// ours the opponent's shot landed on our board.
				if (turn == m_LocalPlayerIndex)
					board = m_YourBoard;
				else
					board = m_EnemyBoard;

				// Record the result of the shot:
				board[xPos,yPos] = (hit) ? 3 : 2;

				// Redraw the appropriate 40x40 pixel square:
				if (turn == m_LocalPlayerIndex)
					panel1.Invalidate(new Rectangle(xPos*40+1, yPos*40+1, 39, 39));
				else
					panel2.Invalidate(new Rectangle(xPos*40+1, yPos*40+1, 39, 39));
			}
			
			// Did the game end?
			if ((winner == 0) || (winner == 1))
			{
				// A winner that is neither 0 nor 1 means the game is still running.
				if (winner == m_LocalPlayerIndex)
					ClientLabel.Text = "You sunk your enemy's navy! You win!";
				else
				{
					ClientLabel.Text = m_PlayerNames[winner] + " has won the game.";
					// Set before the repaint so panel2_Paint draws revealed ships without the red
					// hit marker stacked over them.
					m_RevealPlacement = true;
					// The winner's placement is sent only when the game ends. Bit 0 of a cell
					// marks a ship.
					int[,] theirPlacement = (int[,])data["Placement"];
					for (int i=0; i<BoardXSize; ++i)
					{
						for (int j=0; j<BoardYSize; ++j)
						{
							// Cells with bit 0 set become 3, which has bit 0 set, so panel2_Paint
							// draws them as ships.
							if ((theirPlacement[i,j] & 0x01) > 0)
								m_EnemyBoard[i, j] = 3;
						}
					}
					panel2.Invalidate();
				}
			}

			// Is it my turn or are we still waiting on the other player?
			else
			{			
				if (m_WhosTurn == m_LocalPlayerIndex)
					ClientLabel.Text = "It's your move, click on an Enemy Grid location...";
				else
					ClientLabel.Text = "It's " + m_PlayerNames[m_WhosTurn] + "'s move...";
			}
		}

		protected override void Dispose( bool disposing ) {
			if( disposing ) {
				if (components != null) {
					components.Dispose();
				}
			}
			base.Dispose( disposing );
		}
		#region Windows Form Designer generated code
		private void InitializeComponent() {
			this.panel1 = new System.Windows.Forms.Panel();
			this.panel2 = new System.Windows.Forms.Panel();
			this.label1 = new System.Windows.Forms.Label();
			this.label2 = new System.Windows.Forms.Label();
			this.ClientLabel = new System.Windows.Forms.Label();
			this.SuspendLayout();
			// 
			// panel1
			// 
			this.panel1.Location = new System.Drawing.Point(8, 48);
			this.panel1.Name = "panel1";
			this.panel1.Size = new System.Drawing.Size(201, 201);
			this.panel1.TabIndex = 3;
			this.panel1.MouseUp += new System.Windows.Forms.MouseEventHandler(this.panel1_MouseUp);
			this.panel1.Paint += new System.Windows.Forms.PaintEventHandler(this.panel1_Paint);
			this.panel1.MouseDown += new System.Windows.Forms.MouseEventHandler(this.panel1_MouseDown);
			// 
			// panel2
			// 
			this.panel2.Location = new System.Drawing.Point(216, 48);
			this.panel2.Name = "panel2";
			this.panel2.Size = new System.Drawing.Size(201, 201);
			this.panel2.TabIndex = 4;
			this.panel2.MouseUp += new System.Windows.Forms.MouseEventHandler(this.panel2_MouseUp);
			this.panel2.Paint += new System.Windows.Forms.PaintEventHandler(this.panel2_Paint);
			this.panel2.MouseDown += new System.Windows.Forms.MouseEventHandler(this.panel2_MouseDown);
			// 
			// label1
			// 
			this.label1.Location = new System.Drawing.Point(16, 32);
			this.label1.Name = "label1";
			this.label1.Size = new System.Drawing.Size(184, 16);
			this.label1.TabIndex = 5;
			this.label1.Text = "Your ships and enemy shots";
			this.label1.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
			// 
			// label2
			// 
			this.label2.Location = new System.Drawing.Point(224, 32);
			this.label2.Name = "label2";
			this.label2.Size = new System.Drawing.Size(184, 16);
			this.label2.TabIndex = 6;
			this.label2.Text = "Your shots at the enemy";
			this.label2.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
			// 
			// ClientLabel
			// 
			this.ClientLabel.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right)));
			this.ClientLabel.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D;
			this.ClientLabel.Location = new System.Drawing.Point(8, 8);
			this.ClientLabel.Name = "ClientLabel";
			this.ClientLabel.Size = new System.Drawing.Size(408, 16);
			this.ClientLabel.TabIndex = 2;
			// 
			// NavyBattleForm
			// 
			this.AutoScaleBaseSize = new System.Drawing.Size(5, 13);
			this.ClientSize = new System.Drawing.Size(424, 254);
			this.Controls.Add(this.label2);
			this.Controls.Add(this.label1);
			this.Controls.Add(this.panel2);
			this.Controls.Add(this.panel1);
			this.Controls.Add(this.ClientLabel);
			this.Name = "NavyBattleForm";
			this.Text = "Navy Battle";
			this.Closing += new System.ComponentModel.CancelEventHandler(this.NavyBattleForm_Closing);
			this.Load += new System.EventHandler(this.NavyBattleForm_Load);
			this.ResumeLayout(false);

		}
		#endregion
		[STAThread]
		static void Main() {
			Application.Run(new NavyBattleForm());
		}

		private void TimerTickEventHandler(object sender, System.EventArgs e) {
			// Retreive new messages if there are, only when we are not waiting
			if(m_NewData.WaitOne(0, false) == true)
				m_TgGame.RetrieveMessages();
		}

		private void GameEventHandler(object sender, GameEventArgs e) {
			Hashtable message = e.Value;
			// Based on the keys in the message we act accordingly
			if(message.Contains("MsgType")){
				string type = (string)message["MsgType"];
				switch(type){
				case "Ready":
					ProcessReadyMessage(message);
					break ;
				case "Update":
					ProcessUpdateMessage(message);
					break ;
				default:
					break ;
				}
			}
		}

		public void DataEventHandler(object sender, System.EventArgs e ) {
			m_NewData.Set();
		}

		public void AdminEventHandler(object sender, AdminEventArgs e) {
			switch(e.Type){
			case AdminEventType.Connected:
				int numOfPlayers = (int)e.Data["PlayerNum"];
				Hashtable playerData = (Hashtable)e.Data["PlayerData"];
				foreach (DictionaryEntry entry in playerData){
					int playerNum = (int)entry.Key;
					Hashtable values = (Hashtable)entry.Value;
					string nick = (string)values["Nick"];
					int rank = (int)values["Rank"];
					int timesPlayed = (int)values["TimesPlayed"];
					int hasBoughtGameLevel = (int)values["HasBoughtGameLevel"];
				}
				break ;
			case AdminEventType.Shutdown:
				OnClose(true);
				break ;
			default:
				break ;
			}
		}

		private void NavyBattleForm_Load(object sender, System.EventArgs e){
			// Subscribe the needed events
			m_TgGame.GameEvent += new EVDEFEN.Game.TGGameClass.TGGameEventHandler(GameEventHandler);
			m_TgGame.AdminEvent += new EVDEFEN.Game.TGGameClass.TGAdminEventHandler(AdminEventHandler);
			m_TgGame.DataEvent += new System.EventHandler(DataEventHandler);
			// Optimize the timer for lag-free usage
			m_Timer.Interval = 200;
			m_Timer.Tick += new System.EventHandler(TimerTickEventHandler);
			m_Timer.Start();
			// Start to communicate with the engine
			m_TgGame.Start(8000, true);
			
			// Set icon
			Assembly me = this.GetType().Assembly;
			Icon icon = new Icon(me.GetManifestResourceStream("NavyBattle.App.ico"));
			this.Icon = icon ;

			ClientLabel.Text = "Enter 5 ship coordinates by clicking on 5 of the grid squares below.";

			// Hide the right board until the left is finished:
			this.panel2.Visible = false;

			// Get the bitmaps of the ship
			Stream s = this.GetType().Assembly.GetManifestResourceStream("NavyBattle.Ship0.bmp");
			m_ShipImage[0] = new Bitmap(s);
			s = this.GetType().Assembly.GetManifestResourceStream("NavyBattle.Ship1.bmp");
			m_ShipImage[1] = new Bitmap(s);
		}

		protected void NavyBattleForm_Closing(object sender, CancelEventArgs e) {
			OnClose(false);
		}

		#region Client Drawing

		void PaintSea(Graphics g)
		{
			g.Clear(Color.SlateBlue);
			// Paint the grids
			for (int x=0; x<=BoardXSize; x++)
			{
				for (int y=0; y<=BoardYSize; y++)
				{
					// Each grid line is 40 pixels apart, and six lines span 0 to 200. The inner
					// loop draws every line several times, which gives the same picture.
					g.DrawLine(Pens.DarkBlue, x*40, 0, x*40, 200);
					g.DrawLine(Pens.DarkBlue, 0, y*40, 200, y*40);
				}
			}
		}

		private void panel1_Paint(object sender, System.Windows.Forms.PaintEventArgs e)
		{
			// Repaint this panel based on this.m_YourBoard
			PaintSea(e.Graphics);
			for (int x=0; x<BoardXSize; x++)
			{
				for (int y=0; y<BoardYSize; y++)
				{
					// Draw a ship if one is there:
					if ((m_YourBoard[x, y] & 0x01) > 0)
					{
						// The fill is inset by 1 pixel and is 39 wide so the grid lines stay
						// visible, and the later Invalidate calls use the same rectangle.
						e.Graphics.FillRectangle(Brushes.White, x*40+1, y*40+1, 39, 39);
						// m_LocalPlayerIndex selects one of the two ship images, so it must be 0
						// or 1.
						e.Graphics.DrawImage(m_ShipImage[m_LocalPlayerIndex], x*40+4, y*40+4);
					}
					// Draw a shot if one is there:
					e.Graphics.SmoothingMode = SmoothingMode.AntiAlias;
					if (m_YourBoard[x,y] == 2)
						e.Graphics.FillEllipse(Brushes.White, x*40+15, y*40+15, 10, 10);
					else if (m_YourBoard[x,y] == 3)
						e.Graphics.FillEllipse(Brushes.Red, x*40+15, y*40+15, 10, 10);
				}
			}
		}

		
		private void panel2_Paint(object sender, System.Windows.Forms.PaintEventArgs e)
		{
			// Repaint this panel based on this.m_EnemyBoard
			PaintSea(e.Graphics);
			for (int x=0; x<BoardXSize; x++)
			{
				for (int y=0; y<BoardYSize; y++)
				{
					// Draw a ship if one is there:
					if ((m_EnemyBoard[x, y] & 0x01) > 0)
					{
						e.Graphics.FillRectangle(Brushes.White, x*40+1, y*40+1, 39, 39);
						// The enemy always uses the other of the two ship images. With a local
						// index of 0 this picks image 1.
						e.Graphics.DrawImage(m_ShipImage[(m_LocalPlayerIndex+1)%2], x*40+4, y*40+4);
					}
					// Draw a shot if one is there:
					e.Graphics.SmoothingMode = SmoothingMode.AntiAlias;
					if (m_EnemyBoard[x,y] == 2)
						e.Graphics.FillEllipse(Brushes.White, x*40+15, y*40+15, 10, 10);
					else if ((m_EnemyBoard[x,y] == 3) && !m_RevealPlacement)
						e.Graphics.FillEllipse(Brushes.Red, x*40+15, y*40+15, 10, 10);
				}
			}
		}
		#endregion

		private void panel1_MouseUp(object sender, System.Windows.Forms.MouseEventArgs e)
		{
			// Place a ship where the mouse was pressed and released on the same square, during
			// initial ship placement. Selecting the same spot again adds no extra ship.
			int oldX = m_LastMouseDownPosition.X / 40;
			int oldY = m_LastMouseDownPosition.Y / 40;
			int xPos = e.X / 40;
			int yPos = e.Y / 40;
			// A placement counts only when the press and the release fall in the same 40-pixel
			// square inside the 5x5 grid. The panel is 201 pixels wide, so a release at 200 would
			// give index 5 without this check.
			if ((oldX == xPos) && (oldY == yPos) && (xPos >= 0) && (xPos < BoardXSize) && (yPos >= 0) && (yPos < BoardYSize))
			{
				if (m_IsInitialPlacement)
				{
					// A second click on the same square sets the cell to 1 again, so the ship
					// count from CheckForCompleteInitialPlacement does not change.
					m_YourBoard[xPos, yPos] = 1;
					CheckForCompleteInitialPlacement();
					panel1.Invalidate(new Rectangle(xPos*40+1, yPos*40+1, 39, 39));
				}
			}
		}
	}
}
