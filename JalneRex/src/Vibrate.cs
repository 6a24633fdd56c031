/*
 * Switches the LED device numbered 1 on for a set time through NLedSetDevice, blocking the calling
 * thread, and then switches it off. A static flag drops requests that arrive while one is still
 * running.
 */
using System;
using System.Runtime.InteropServices;
using System.Threading;
using System.Security.Cryptography;

namespace JalneRex
{
	public class Vibrate
	{
		private static bool vibrating = false;

		#region External Structures and Methods
		private const int NLED_SETTINGS_INFO_ID = 2;
		private struct NLED_SETTINGS_INFO 
		{
			public Int32 LedNum;		
			public Int32 OffOnBlink;	
			public Int32 TotalCycleTime; 
			public Int32 OnTime;		
			public Int32 OffTime;	
			public Int32 MetaCycleOn;	
			public Int32 MetaCycleOff;
		};

		[DllImport("Coredll",EntryPoint="NLedSetDevice")]
		private static extern bool NLedSetDevice(int deviceId, ref NLED_SETTINGS_INFO info);
		#endregion

		public static void VibratePhone(long DurationMS)
		{
			if(vibrating)
				return;
				
			vibrating = true;
			// A tick is 100 ns, so 500 ms puts the end time 5,000,000 ticks ahead.
			long endTime  = DateTime.Now.Ticks + DurationMS * TimeSpan.TicksPerMillisecond;

			NLED_SETTINGS_INFO Info = new NLED_SETTINGS_INFO();
			Info.LedNum=1;
			Info.OffOnBlink=1;

			NLedSetDevice(NLED_SETTINGS_INFO_ID, ref Info);

			// Polls the clock about every millisecond; the device stays on until this loop exits.
			while(DateTime.Now.Ticks <= endTime)
				Thread.Sleep(1);

			Info.LedNum=1;
			Info.OffOnBlink=0;

			NLedSetDevice(NLED_SETTINGS_INFO_ID, ref Info);
			vibrating = false;
		}	
	}
}
