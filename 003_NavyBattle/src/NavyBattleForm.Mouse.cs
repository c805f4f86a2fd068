// NavyBattleForm.Mouse.cs - the mouse presses on both boards and the firing click
using System;
using System.Collections;
using System.Drawing;
using System.Windows.Forms;

namespace NavyBattle
{
	public partial class NavyBattleForm
	{
		private void panel1_MouseDown(object sender, System.Windows.Forms.MouseEventArgs e)
		{
			// Remember where the press was; the release must fall in the same square.
			m_LastMouseDownPosition = new Point(e.X, e.Y);
		}

		private void panel2_MouseDown(object sender, System.Windows.Forms.MouseEventArgs e)
		{
			m_LastMouseDownPosition = new Point(e.X, e.Y);
		}

		private void panel2_MouseUp(object sender, System.Windows.Forms.MouseEventArgs e)
		{
			// Fire at the enemy square where the mouse was pressed and released, on our turn, after
			// placement, at a square not yet fired at.
			int oldX = m_LastMouseDownPosition.X / 40;
			int oldY = m_LastMouseDownPosition.Y / 40;
			int xPos = e.X / 40;
			int yPos = e.Y / 40;
			if ((oldX == xPos) && (oldY == yPos) && (xPos >= 0) && (xPos < BoardXSize) && (yPos >= 0) && (yPos < BoardYSize))
			{
				if (!m_IsInitialPlacement && (m_WhosTurn == m_LocalPlayerIndex) && (m_EnemyBoard[xPos, yPos] == 0))
				{
					Hashtable msg = new Hashtable();
					msg["MsgType"] = "Move";
					msg["Player"] = m_LocalPlayerIndex;
					msg["AttackCoordinates"] = xPos + yPos * BoardXSize;
					m_TgGame.SendToServer(msg);
				}
			}
		}
	}
}
