/*
 * Event data holding one integer points count, stored unchanged from the constructor.
 */
namespace obsanor.STPadLibNet
{
	using System;

	public class SensorTimeoutOccuredEventArgs : System.EventArgs
	{
		public int pointsCount;

		public SensorTimeoutOccuredEventArgs( int nPointsCount )
		{
			pointsCount = nPointsCount;
		}
	}
}
