/*
 * Calls each public JalneRex helper once and prints the result. The icon calls read the file named
 * by the first argument, so with no argument the run fails there, after SoftReset has already run.
 */
using System;
using System.Drawing;
using JalneRex;

namespace JalneRexExample
{
	/// <summary>
	/// Calls JalneRex's public helpers and prints what comes back: mono out/JalneRexExample.exe file.ico
	/// </summary>
	class Program
	{
		static void Main(string[] args)
		{
			// Each CSIDL constant is found by its name through reflection, so every name must
			// match a public static int field of AYGSHELL exactly.
			foreach (string name in new string[] { "CSIDL_WINDOWS", "CSIDL_PROGRAMS", "CSIDL_PROGRAM_FILES", "CSIDL_MY_DOCUMENTS", "CSIDL_MY_PICTURES" })
				Console.WriteLine("AYGSHELL.GetSpecialFolder({0}): {1}", name, AYGSHELL.GetSpecialFolder((int)typeof(AYGSHELL).GetField(name).GetValue(null)));
			AYGSHELL.SoftReset();
			Console.WriteLine("AYGSHELL.GetIconImage: {0}", AYGSHELL.GetIconImage(args[0], AYGSHELL.IconSize.Large).Size);
			Console.WriteLine("AYGSHELL.GetFolderIconImage: {0}", AYGSHELL.GetFolderIconImage(Environment.CurrentDirectory, AYGSHELL.IconSize.Small).Size);

			Console.WriteLine("ImageAPI.GetActiveWindow: \"{0}\"", ImageAPI.GetActiveWindow());
			// The same 100x50 rectangle is shaped for a 480-wide and a 240-wide screen; the tests
			// expect the 480-wide screen to give more points and a deeper bevel.
			foreach (int width in new int[] { 480, 240 })
				Console.WriteLine("ImageAPI.RoundedRectangle(0,0,100x50) on {0}: {1}", width, string.Join(" ", Array.ConvertAll(ImageAPI.RoundedRectangle(new Rectangle(0, 0, 100, 50), new Rectangle(0, 0, width, 2 * width)), p => p.X + "," + p.Y)));

			Console.WriteLine("ShellIcon.GetSmallIcon: {0}", ShellIcon.GetSmallIcon(args[0]).Size);
			Console.WriteLine("ShellIcon.GetLargeIcon: {0}", ShellIcon.GetLargeIcon(args[0]).Size);
			// EnumResources fills the static iconNames list that the next line prints, so it must
			// run first.
			ShellIcon.EnumResources(args[0]);
			Console.WriteLine("ShellIcon.EnumResources: iconNames {0}", string.Join(" ", ShellIcon.iconNames.ToArray()));
			Console.WriteLine("ShellIcon.IS_INTRESOURCE(0xFFFF): {0}, (0x10000): {1}", ShellIcon.IS_INTRESOURCE((IntPtr)0xFFFF), ShellIcon.IS_INTRESOURCE((IntPtr)0x10000));
			Console.WriteLine("ShellIcon.GET_RESOURCE_ID(101): {0}", ShellIcon.GET_RESOURCE_ID((IntPtr)101));
			Console.WriteLine("ShellIcon.GET_RESOURCE_NAME(101): {0}", ShellIcon.GET_RESOURCE_NAME((IntPtr)101));

			Vibrate.VibratePhone(200);
			Console.WriteLine("Vibrate.VibratePhone(200): done");
		}
	}
}
