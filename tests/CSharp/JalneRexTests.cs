/*
 * Checks JalneRex helpers against exact expected outputs. Each test gets its input from small
 * temporary files, a shown form, a second thread, or standard error captured through
 * HomeScreenTests.StandardError, and compares point lists, paths, sizes, colours or timings.
 */
using System;
using System.Diagnostics;
using System.Drawing;
using System.IO;
using System.Runtime.InteropServices;
using System.Threading;
using System.Windows.Forms;
using JalneRex;
using Xunit;

// The tests share the display, the registry and the standard error: one at a time.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace Tests
{
	public class JalneRexTests
	{
		[Fact]
		public void RoundedRectangleBevelsOnlyA480WideScreenDeeper()
		{
			Rectangle rc = new Rectangle(0, 0, 100, 50);
			// For a 480-wide screen the rectangle gets 24 points and its top edge runs from x 6 to
			// 94, six in from each side. For the 800-wide screen it gets 12 points and an inset of
			// 2.
			Point[] wide = ImageAPI.RoundedRectangle(rc, new Rectangle(0, 0, 480, 640));
			Point[] other = ImageAPI.RoundedRectangle(rc, new Rectangle(0, 0, 800, 480));
			Assert.Equal(24, wide.Length);
			Assert.Equal(new Point[] { new Point(6, 0), new Point(94, 0) }, new Point[] { wide[5], wide[6] });
			Assert.Equal(12, other.Length);
			Assert.Equal(new Point[] { new Point(2, 0), new Point(98, 0) }, new Point[] { other[2], other[3] });
		}

		[Fact]
		public void GetSpecialFolderTrimsThePathAndEndsItWithASeparator()
		{
			// A known folder comes back with a trailing separator; for 99 the result is only the
			// separator.
			Assert.Equal(@"\My Documents\My Pictures\", AYGSHELL.GetSpecialFolder(AYGSHELL.CSIDL_MY_PICTURES));
			Assert.Equal(@"\", AYGSHELL.GetSpecialFolder(99));
		}

		[Fact]
		public void ResourceIdsAreValuesUpTo0xFFFFAndNamesArePointers()
		{
			// 0xFFFF is the largest value still taken as an id and 0x10000 the first taken as a
			// pointer. A real pointer to a string gives its text as the name, and asking it for an
			// id throws.
			Assert.True(ShellIcon.IS_INTRESOURCE((IntPtr)0xFFFF));
			Assert.False(ShellIcon.IS_INTRESOURCE((IntPtr)0x10000));
			Assert.Equal(101u, ShellIcon.GET_RESOURCE_ID((IntPtr)101));
			Assert.Equal("101", ShellIcon.GET_RESOURCE_NAME((IntPtr)101));
			IntPtr name = Marshal.StringToHGlobalUni("ICON_MAIN");
			Assert.Equal("ICON_MAIN", ShellIcon.GET_RESOURCE_NAME(name));
			Assert.Throws<NotSupportedException>(() => ShellIcon.GET_RESOURCE_ID(name));
			Marshal.FreeHGlobal(name);
		}

		[Fact]
		public void EnumResourcesListsTheIconsOfAnIcoFile()
		{
			string ico = Path.GetTempFileName();
			// The test expects this six-byte file to give icon names 1 to 3, and the text file to
			// leave the list empty. Each call therefore replaces the list rather than adding to
			// it.
			File.WriteAllBytes(ico, new byte[] { 0, 0, 1, 0, 3, 0 });
			ShellIcon.EnumResources(ico);
			Assert.Equal(new object[] { "1", "2", "3" }, ShellIcon.iconNames.ToArray());
			File.WriteAllText(ico, "not an icon");
			ShellIcon.EnumResources(ico);
			Assert.Empty(ShellIcon.iconNames);
		}

		[Fact]
		public void VibratePhoneIgnoresASecondCallWhileOneRuns()
		{
			// The first call holds the vibration for 600 ms. The second call, made 100 ms later,
			// must return within 200 ms, so a call made while one runs is skipped. After the join,
			// a 300 ms call must block at least that long and print the LED turning on and then
			// off.
			Thread first = new Thread(() => Vibrate.VibratePhone(600));
			first.Start();
			Thread.Sleep(100);
			Stopwatch second = Stopwatch.StartNew();
			Vibrate.VibratePhone(600);
			Assert.InRange(second.ElapsedMilliseconds, 0, 200);
			first.Join();
			second.Restart();
			string printed = HomeScreenTests.StandardError(() => Vibrate.VibratePhone(300), "LED 1 off");
			Assert.InRange(second.ElapsedMilliseconds, 300, 2000);
			Assert.Matches("LED 1 on\\s+NLedSetDevice: LED 1 off", printed);
		}

		[Fact]
		public void GetIconImageGivesTheFilesIconAtTheSizeAsked()
		{
			string picture = Path.GetTempFileName() + ".png";
			using (Bitmap bmp = new Bitmap(48, 48))
			{
				using (Graphics g = Graphics.FromImage(bmp))
					g.Clear(Color.Red);
				bmp.Save(picture, System.Drawing.Imaging.ImageFormat.Png);
			}
			// A 48x48 red picture gives a Large icon of the same size with a red middle pixel, and
			// a Small one of 16x16.
			Icon large = AYGSHELL.GetIconImage(picture, AYGSHELL.IconSize.Large);
			Assert.Equal(new Size(48, 48), large.Size);
			Assert.Equal(Color.Red.ToArgb(), large.ToBitmap().GetPixel(24, 24).ToArgb());
			Assert.Equal(new Size(16, 16), AYGSHELL.GetIconImage(picture, AYGSHELL.IconSize.Small).Size);
		}

		[Fact]
		public void FindChildWindowSearchesBelowTheChildrenOnlyWhenAsked()
		{
			using (Form form = new Form())
			{
				form.Text = "Parent Test";
				form.Controls.Add(new Button() { Text = "Child Test" });
				form.Show();
				// Lets the form create and show its windows before the search.
				Application.DoEvents();
				IntPtr parent = ImageAPI.FindWindow(null, "Parent Test");
				Assert.NotEqual(IntPtr.Zero, parent);
				// With the same empty class name, only the recursive search finds the button, so
				// it lies below a direct child of the window that FindWindow returns.
				Assert.Equal(IntPtr.Zero, Processapi.FindChildWindow("", "Child Test", parent, false));
				Assert.NotEqual(IntPtr.Zero, Processapi.FindChildWindow("", "Child Test", parent, true));
				Assert.Equal(IntPtr.Zero, Processapi.FindChildWindow("", "No Such Window", parent, true));
			}
		}
	}
}
