/*
 * Event data holding one integer index, stored exactly as passed to the constructor.
 */
namespace obsanor.STPadLibNet
{
	using System;

	public class DeviceDisconnectedEventArgs : System.EventArgs
	{
		public int index;

		public DeviceDisconnectedEventArgs( int nIndex )
		{
			index = nIndex;
		}
	}
}
