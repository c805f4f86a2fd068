// ///////////////////////////////////////////////////////////////////////////
// NavyBattleGameDaemon
// GameRules.cs
// The rules of a move: the player whose turn it is fires at a cell of the
// opponent's 5x5 board; the group is told where the shot fell, whether it hit,
// who moves next and, once a navy is sunk, who won.
// -----------------------

using System;
using System.Collections;

namespace NavyBattleDaemon
{
	internal partial class Game
	{
		private const int BoardSize = 5;

		/// <summary>
		/// The cells already fired at on each player's board, indexed by the board owner's number.
		/// </summary>
		private bool[][,] m_Shots = { new bool[BoardSize, BoardSize], new bool[BoardSize, BoardSize] };

		private int m_Winner = -1;

		/// <summary>
		/// AttackCoordinates is x + y*5 on the opponent's board. A move out of turn, before both
		/// placements are in, after the game is won, or on a cell already fired at changes nothing.
		/// </summary>
		private void ProcessMove(Hashtable msg)
		{
			int playerNum = (int)msg["Player"];
			if (m_Placement[0] == null || m_Placement[1] == null || m_Winner != -1 || playerNum != m_turn)
				return;

			int coords = Convert.ToInt32(msg["AttackCoordinates"]);
			int x = coords % BoardSize;
			int y = coords / BoardSize;
			int target = (playerNum + 1) % NumPlayers;
			if (coords < 0 || y >= BoardSize || m_Shots[target][x, y])
				return;

			m_Shots[target][x, y] = true;
			int[,] targetPlacement = m_Placement[target];
			bool hit = (targetPlacement[x, y] & 0x01) > 0;

			// The navy is sunk when every ship cell of the target board has been fired at.
			bool sunk = true;
			for (int i = 0; i < BoardSize; i++)
				for (int j = 0; j < BoardSize; j++)
					if ((targetPlacement[i, j] & 0x01) > 0 && !m_Shots[target][i, j])
						sunk = false;
			if (sunk)
				m_Winner = playerNum;

			// The player fired upon moves next.
			m_turn = target;

			Hashtable sendHash = new Hashtable();
			sendHash.Add("MsgType", "Update");
			sendHash.Add("Turn", m_turn);
			sendHash.Add("Winner", m_Winner);
			sendHash.Add("AttackCoordinates", coords);
			sendHash.Add("Hit", hit);
			// The loser's client reveals the winner's ships.
			if (sunk)
				sendHash.Add("Placement", m_Placement[playerNum]);

			MsgToGroupEvent(m_id, sendHash);
		}
	}
}
