using System;
using System.Text;
using System.Runtime.InteropServices;

namespace JalneRex
{
	public class Processapi
	{
		private const uint GW_HWNDNEXT = 2;
		private const uint GW_CHILD = 5;

		[DllImport("coredll.dll")]
		private static extern IntPtr GetWindow(IntPtr hWnd, uint uCmd);

		[DllImport("coredll.dll")]
		private static extern int GetClassName(IntPtr hWnd, StringBuilder lpClassName, int nMaxCount);

		[DllImport("coredll.dll")]
		private static extern int GetWindowText(IntPtr hWnd, StringBuilder lpString, int nMaxCount);

		/// <summary>
		/// Walks the child windows of parent and returns the first whose class name and window text
		/// match; with recursive set, the children's own children are searched too. Zero when none
		/// matches.
		/// </summary>
		public static IntPtr FindChildWindow(string className, string windowName, IntPtr parent, bool recursive)
		{
			IntPtr child = GetWindow(parent, GW_CHILD);
			while (child != IntPtr.Zero)
			{
				StringBuilder cls = new StringBuilder(256);
				StringBuilder text = new StringBuilder(256);
				GetClassName(child, cls, 256);
				GetWindowText(child, text, 256);
				if (cls.ToString() == className && text.ToString() == windowName)
					return child;
				if (recursive)
				{
					IntPtr found = FindChildWindow(className, windowName, child, true);
					if (found != IntPtr.Zero)
						return found;
				}
				child = GetWindow(child, GW_HWNDNEXT);
			}
			return IntPtr.Zero;
		}
	}
}
