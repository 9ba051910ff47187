/*
 * Event data holding an x and y position, each stored unchanged from the constructor.
 */
namespace obsanor.STPadLibNet
{
	using System;

	public class DisplayScrollPosChangedEventArgs : System.EventArgs
	{
		public int xPos;
		public int yPos;

		public DisplayScrollPosChangedEventArgs( int nXPos, int nYPos )
		{
			xPos = nXPos;
			yPos = nYPos;
		}
	}
}
