using System;
using System.Text;
using System.Runtime.InteropServices;
using System.Drawing;

namespace JalneRex
{
	public static class ImageAPI
	{
		#region COREDLL
		[DllImport("coredll.dll")]
		public static extern int AlphaBlend(IntPtr hdcDest, int xDest, int yDest, int cxDest, int cyDest, IntPtr hdcSrc, int xSrc, int ySrc, int cxSrc, int cySrc, BlendFunction blendFunction);

		[DllImport("aygshell.dll", SetLastError = true)]
		public static extern bool SHFullScreen(IntPtr hwndRequester, int dwState);

		/// DLLImport for retrieving the focused window's handler.
		[DllImport("coredll.dll", SetLastError = true)]
		public static extern int GetForegroundWindow();

		/// DLLImport for getting the window capture.
		[DllImport("coredll.dll")]
		public static extern IntPtr GetCapture();

		/// DLLImport for getting the window title.
		[DllImport("coredll.dll")]
		public static extern int GetWindowText(int hWnd, StringBuilder text, int count);

		/// DLLImport for setting a window to the front.
		[DllImport("coredll.dll", SetLastError = true)]
		public static extern int SetForegroundWindow(int hWnd);

		/// DLLImport for determining whether the specified window is visible.
		[DllImport("coredll.dll", SetLastError = true)]
		public static extern bool IsWindowVisible(int hWnd);

		/// DLLImport for finding a window.
		[DllImport("coredll.dll", SetLastError = true)]
		public static extern IntPtr FindWindow(string lpClassName, string lpWindowName);

		/// DLLImport for creating a rectangular region
		[DllImport("coredll.dll", SetLastError = true)]
		public static extern int CreateRectRgn(int nLeftRect, int nTopRect, int nRightRect, int nBottomRect);

		/// <summary>
		/// Sets the window region of a window.
		/// The window region determines the area within the window where the
		/// operating system permits drawing. The operating system does not
		/// display any portion of a window that lies outside of the window region.
		/// </summary>
		[DllImport("coredll.dll", SetLastError = true)]
		public static extern int SetWindowRgn(int hWnd, int hRgn, bool Redraw);

		/// <summary>
		/// Obtains a copy of the window region of the window.
		/// The window region of a window (see SetWindowRgn) determines the
		/// specific area of the monitor display within the window where
		/// the operating system permits drawing. The system does not display
		/// any portion of a window that applications draw that lies outside
		/// the window's window region.
		/// </summary>
		[DllImport("coredll.dll", SetLastError = true)]
		public static extern int GetWindowRgn(int hWnd, int hRgn);

		/// <summary>
		/// Destroys the specified window.
		/// The function sends WM_DESTROY and WM_NCDESTROY messages
		/// to the window to deactivate it and remove the keyboard focus
		/// from it. The function also destroys the window's menu, flushes
		/// the thread message queue, destroys timers, removes clipboard
		/// ownership, and breaks the clipboard viewer chain (if the window
		/// is at the top of the viewer chain).
		/// </summary>
		[DllImport("coredll.dll", SetLastError = true)]
		public static extern bool DestroyWindow(int hWnd);
		#endregion

		#region SHELL FUNCTIONS
		/// <summary>
		/// Retrieve the caption text of the form.
		/// </summary>
		/// <returns>如果程式沒有視窗則回傳空字串</returns>
		public static string GetActiveWindow()
		{
			// Window handles are held as int throughout this class, so these imports only fit
			// where a handle value fits in 32 bits.
			int ThisWindowHandler = 0;
			// The 256 passed to GetWindowText must match this capacity; longer captions come back
			// cut off, never overflowing the buffer.
			StringBuilder Caption = new StringBuilder(256); //有上限為256個字元

			ThisWindowHandler = GetForegroundWindow();
			// A return of zero covers both a window with no caption and a failed call, so either
			// case yields an empty string.
			if (GetWindowText(ThisWindowHandler, Caption, 256) > 0)
			{
				return Caption.ToString();
			}
			else
			{
				return "";
			}

		}//GetActiveWindow()

		/// <summary>
		/// Returns the corners of rc as a polygon with clipped corners, walking clockwise from the
		/// top-left; the shape depends only on the form factor width.
		/// </summary>
		public static System.Drawing.Point[] RoundedRectangle(System.Drawing.Rectangle rc, System.Drawing.Rectangle FormFactor)
		{
			Point[] p = null;

			// Only a width of exactly 480 gets the larger bevel; every other width, including
			// wider screens, falls through to the small one.
			if (FormFactor.Width == 480)
			{
				// Six points per corner, cutting about 5 to 6 pixels in each direction; for a
				// rectangle at (0,0) sized 100x50, the top edge runs from (6,0) to (94,0).
				p = new Point[24];

				p[0].X = rc.Left;     p[0].Y = rc.Top + 5;
				p[1].X = rc.Left + 1; p[1].Y = rc.Top + 4;
				p[2].X = rc.Left + 2; p[2].Y = rc.Top + 3;
				p[3].X = rc.Left + 3; p[3].Y = rc.Top + 2;
				p[4].X = rc.Left + 4; p[4].Y = rc.Top + 1;
				// The step from x+4 to x+6 makes the curve flatten where it meets the straight top
				// edge instead of staying a 45 degree diagonal.
				p[5].X = rc.Left + 6; p[5].Y = rc.Top + 0;

				p[6].X = rc.Right - 6; p[6].Y = rc.Top; //top
				p[7].X = rc.Right - 4; p[7].Y = rc.Top + 1;
				p[8].X = rc.Right - 3; p[8].Y = rc.Top + 2;
				p[9].X = rc.Right - 2; p[9].Y = rc.Top + 3;
				p[10].X = rc.Right - 1; p[10].Y = rc.Top + 4;
				p[11].X = rc.Right - 0; p[11].Y = rc.Top + 5;

				// Consecutive points close each side, so the array stays in drawing order and can
				// be passed straight to a polygon draw or fill.
				p[12].X = rc.Right; p[12].Y = rc.Bottom - 5;
				p[13].X = rc.Right - 1; p[13].Y = rc.Bottom - 4;
				p[14].X = rc.Right - 2; p[14].Y = rc.Bottom - 3;
				p[15].X = rc.Right - 3; p[15].Y = rc.Bottom - 2;
				p[16].X = rc.Right - 4; p[16].Y = rc.Bottom - 1;
				p[17].X = rc.Right - 6; p[17].Y = rc.Bottom - 0;

				p[18].X = rc.Left + 6; p[18].Y = rc.Bottom;
				p[19].X = rc.Left + 4; p[19].Y = rc.Bottom - 1;
				p[20].X = rc.Left + 3; p[20].Y = rc.Bottom - 2;
				p[21].X = rc.Left + 2; p[21].Y = rc.Bottom - 3;
				p[22].X = rc.Left + 1; p[22].Y = rc.Bottom - 4;
				p[23].X = rc.Left + 0; p[23].Y = rc.Bottom - 5;

				return p;
			}
			else
			{
				// Three points per corner, cutting 2 pixels each way; for a rectangle at (0,0)
				// sized 100x50, the top edge runs from (2,0) to (98,0).
				p = new Point[12];

				p[0].X = rc.Left;     p[0].Y = rc.Top + 2;
				p[1].X = rc.Left + 1; p[1].Y = rc.Top + 1;
				p[2].X = rc.Left + 2; p[2].Y = rc.Top + 0;

				p[3].X = rc.Right - 2; p[3].Y = rc.Top; //top
				p[4].X = rc.Right - 1; p[4].Y = rc.Top + 1;
				p[5].X = rc.Right; p[5].Y = rc.Top + 2;

				p[6].X = rc.Right; p[6].Y = rc.Bottom - 2;
				p[7].X = rc.Right - 1; p[7].Y = rc.Bottom - 1;
				p[8].X = rc.Right - 2; p[8].Y = rc.Bottom - 0;

				p[9].X = rc.Left + 2; p[9].Y = rc.Bottom;
				p[10].X = rc.Left + 1; p[10].Y = rc.Bottom - 1;
				p[11].X = rc.Left + 0; p[11].Y = rc.Bottom - 2;

				return p;
			}
		}
		#endregion
	}
}
