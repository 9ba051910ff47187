/*
 * Event data holding one integer hot spot id, stored unchanged from the constructor.
 */
namespace obsanor.STPadLibNet
{
	using System;

	public class SensorHotSpotPressedEventArgs : System.EventArgs
	{
		public int hotSpotId;

		public SensorHotSpotPressedEventArgs( int nHotSpotId )
		{
			hotSpotId = nHotSpotId;
		}
	}
}
