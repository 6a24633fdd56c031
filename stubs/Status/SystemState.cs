// Stand-in for the phone's Microsoft.WindowsMobile.Status: only the rotation state, taken from the
// screen's shape.
using System.Windows.Forms;

namespace Microsoft.WindowsMobile.Status
{
	public class SystemState
	{
		/// <summary>
		/// 0 where the screen is taller than it is wide, else 90.
		/// </summary>
		public static int DisplayRotation
		{
			get { return Screen.PrimaryScreen.Bounds.Height > Screen.PrimaryScreen.Bounds.Width ? 0 : 90; }
		}
	}
}
