using Microsoft.Win32;

namespace JalneRex
{
	public enum CallLogFilter
	{
		AllCalls,
		Missed,
		Incoming,
		Outgoing
	}

	public enum CallerIDType
	{
		Unavailable,
		Blocked,
		Available
	}

	/// <summary>
	/// These values are 2 and 4 rather than 0 and 1, so pass them as defined.
	/// </summary>
	public enum CallLogSeek
	{
		Beginning = 2,
		End = 4
	}


	/// <summary>
	/// Values start at 0 and differ from CallLogFilter, so convert explicitly between the two.
	/// </summary>
	public enum Iom
	{
		Missed = 0,    // Missed call

		Incoming = 1,    // Incoming call

		Outgoing = 2    // Outgoing call
	}

}//namespace JalneRex
