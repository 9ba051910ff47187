/*
 * Event data for one received sample: x and y position, pressure and timestamp, each an integer
 * copied as given from the constructor.
 */
namespace obsanor.STPadLibNet
{
	using System;

	public class SignatureDataReceivedEventArgs : System.EventArgs
	{
		public int xPos;
		public int yPos;
		public int pressure;
		public int timestamp;

		public SignatureDataReceivedEventArgs( int nXPos, int nYPos, int nPressure, int nTimestamp )
		{
			xPos = nXPos;
			yPos = nYPos;
			pressure = nPressure;
			timestamp = nTimestamp;
		}
	}
}
