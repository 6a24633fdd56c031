using System;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Threading;
using System.Windows.Forms;
using Microsoft.Win32;
using Xunit;

namespace Tests
{
	/// <summary>
	/// Run with http_proxy pointing at the weather stand-in, whose places.txt has Dallas, TX (id 1,
	/// Sunny, code 32, 75 F, low 58, high 79).
	/// </summary>
	public class HomeScreenTests
	{
		[DllImport("libc")] private static extern int dup(int fd);
		[DllImport("libc")] private static extern int dup2(int oldfd, int newfd);
		[DllImport("libc")] private static extern int open(string path, int flags, int mode);
		[DllImport("libc")] private static extern int close(int fd);

		// Each image of the test's resources has a colour of its own: digits red (left) and green
		// (right) by value, the weather icon blue.
		private readonly string resources = Path.Combine(Path.GetTempPath(), "homescreen-" + Guid.NewGuid().ToString("N")) + "/";

		public HomeScreenTests()
		{
			Directory.CreateDirectory(resources + "weather");
			Save("clockbg.png", Color.Gray);
			for (int i = 0; i < 14; i++)
				Save("clockl" + i + ".png", Color.FromArgb(10 + i * 15, 0, 0));
			for (int i = 0; i < 10; i++)
				Save("clockr" + i + ".png", Color.FromArgb(0, 10 + i * 20, 0));
			Save("weather/32.png", Color.Blue);
			Registry.LocalMachine.DeleteSubKeyTree(@"Software\CalleBex\Widgets\HomeScreen", false);
		}

		private void Save(string name, Color colour)
		{
			using (Bitmap bmp = new Bitmap(1, 1))
			{
				bmp.SetPixel(0, 0, colour);
				bmp.Save(resources + name, ImageFormat.Png);
			}
		}

		private HomeScreen.Main NewWidget()
		{
			HomeScreen.Main widget = new HomeScreen.Main();
			widget.QVGAScreen = new Rectangle(0, 0, 240, 320);
			widget.Init(resources, widget.QVGAScreen);
			return widget;
		}

		/// <summary>
		/// Draws widget through the home screen's own PaintWidget and returns what it shows.
		/// </summary>
		private static Bitmap Draw(HomeScreen.Main widget)
		{
			CalleBex.Main.PluginsLoaded = new object[] { widget };
			CalleBex.Main.PluginsControl = new Control[] { new PictureBox() };
			new CalleBex.frmMain().PaintWidget(0);
			return (Bitmap)((PictureBox)CalleBex.Main.PluginsControl[0]).Image;
		}

		private static object Field(HomeScreen.Main widget, string name)
		{
			return typeof(HomeScreen.Main).GetField(name, BindingFlags.NonPublic | BindingFlags.Instance).GetValue(widget);
		}

		private static void SetField(HomeScreen.Main widget, string name, object value)
		{
			typeof(HomeScreen.Main).GetField(name, BindingFlags.NonPublic | BindingFlags.Instance).SetValue(widget, value);
		}

		/// <summary>
		/// Runs a menu command, typing answer into the input box it opens.
		/// </summary>
		private static void Answering(string answer, Action command)
		{
			EventHandler handler = (sender, e) =>
			{
				foreach (Form f in Application.OpenForms.Cast<Form>().ToArray())
				{
					TextBox box = f.Controls.OfType<TextBox>().FirstOrDefault();
					if (box == null || !f.Visible)
						continue;
					box.Text = answer;
					f.Controls.OfType<Button>().First(b => b.Text.Replace("&", "") == "OK").PerformClick();
				}
			};
			Application.Idle += handler;
			try { command(); }
			finally { Application.Idle -= handler; }
		}

		[Fact]
		public void ShowsTheTimeAndTheDateWithNoLocation()
		{
			// A culture with a 24-hour clock, whose digits are the hour's own.
			Thread.CurrentThread.CurrentCulture = System.Globalization.CultureInfo.InvariantCulture;
			DateTime now = DateTime.Now;
			Bitmap shown = Draw(NewWidget());
			if (DateTime.Now.Minute != now.Minute)
				return;
			Assert.Equal(Color.FromArgb(10 + now.Hour / 10 * 15, 0, 0).ToArgb(), shown.GetPixel(23, 33).ToArgb());
			Assert.Equal(Color.FromArgb(0, 10 + now.Hour % 10 * 20, 0).ToArgb(), shown.GetPixel(55, 33).ToArgb());
			Assert.Equal(Color.FromArgb(10 + now.Minute / 10 * 15, 0, 0).ToArgb(), shown.GetPixel(93, 33).ToArgb());
			Assert.Equal(Color.FromArgb(0, 10 + now.Minute % 10 * 20, 0).ToArgb(), shown.GetPixel(125, 33).ToArgb());
			Assert.Contains(Enumerable.Range(8, 80).SelectMany(x => Enumerable.Range(62, 40).Select(y => shown.GetPixel(x, y).ToArgb())), c => c == Color.White.ToArgb());
			Assert.Equal(Color.Gray.ToArgb(), shown.GetPixel(196, 36).ToArgb());
		}

		/// <summary>
		/// A place in the data shows its weather; the unit switches between F and C; the settings
		/// come back after a restart.
		/// </summary>
		[Fact]
		public void ALocationShowsItsWeatherInTheUnitAsked()
		{
			HomeScreen.Main widget = NewWidget();
			Assert.True(widget.TestWeatherLoc("dallas,  TX"));
			Assert.Equal(Color.Blue.ToArgb(), Draw(widget).GetPixel(196, 36).ToArgb());
			Assert.Equal("75º", Field(widget, "TrayTemperatureTxt"));
			Assert.Equal("Hi 79\r\nLo 58", Field(widget, "TrayHiLoTxt"));

			Answering("c", widget.SetWeatherFC);
			Assert.Equal("24º", Field(widget, "TrayTemperatureTxt"));
			Answering("kelvin", widget.SetWeatherFC);
			Assert.Equal("75º", Field(widget, "TrayTemperatureTxt"));
			Answering("C", widget.SetWeatherFC);
			Draw(widget);

			HomeScreen.Main restarted = NewWidget();
			Assert.Equal("C", Field(restarted, "TempUnit"));
			Assert.Equal("1", Field(restarted, "WeatherZip"));
			Draw(restarted);
			Assert.Equal("Hi 26\r\nLo 14", Field(restarted, "TrayHiLoTxt"));
		}

		[Fact]
		public void APlaceNotInTheDataOrNoAnswerSetsNoLocation()
		{
			HomeScreen.Main widget = NewWidget();
			Assert.True(widget.TestWeatherLoc("75201"));
			Assert.False(widget.TestWeatherLoc("Atlantis, XX"));
			Assert.Equal("", Field(widget, "WeatherZip"));
			Assert.False(widget.TestWeatherLoc(""));
			Assert.Equal("", Field(widget, "WeatherZip"));
		}

		[Fact]
		public void SetWeatherIntervalTakesMinutesAndElse15()
		{
			HomeScreen.Main widget = NewWidget();
			Answering("30", widget.SetWeatherInterval);
			Assert.Equal(30, Field(widget, "WeatherInterval"));
			Answering("often", widget.SetWeatherInterval);
			Assert.Equal(15, Field(widget, "WeatherInterval"));
		}

		[Fact]
		public void ARedrawFetchesTheWeatherOnlyWhenTheIntervalIsDue()
		{
			HomeScreen.Main widget = NewWidget();
			Assert.True(widget.TestWeatherLoc("Dallas, TX"));
			Draw(widget);
			SetField(widget, "TrayTemperatureTxt", "stale");
			Draw(widget);
			Assert.Equal("stale", Field(widget, "TrayTemperatureTxt"));
			SetField(widget, "UpdateTimeNext", DateTime.Now);
			Draw(widget);
			Assert.Equal("75º", Field(widget, "TrayTemperatureTxt"));
		}

		[Fact]
		public void ATapOnTheWeatherRefreshesItAndOnADigitStartsTheClock()
		{
			HomeScreen.Main widget = NewWidget();
			Assert.True(widget.TestWeatherLoc("Dallas, TX"));
			SetField(widget, "TrayTemperatureTxt", "stale");
			widget.MouseUp(196, 36);
			Assert.Equal("75º", Field(widget, "TrayTemperatureTxt"));

			Assert.Contains("clock.exe", StandardError(() => widget.MouseUp(23, 33), "clock.exe"));
		}

		/// <summary>
		/// Runs action with file descriptor 2 going to a file, waits up to five seconds for expected
		/// to appear there, and returns what was written.
		/// </summary>
		internal static string StandardError(Action action, string expected)
		{
			string file = Path.GetTempFileName();
			int saved = dup(2);
			int fd = open(file, 0x401, 0); // O_WRONLY | O_APPEND
			dup2(fd, 2);
			close(fd);
			try
			{
				action();
				for (int i = 0; i < 100 && !File.ReadAllText(file).Contains(expected); i++)
					Thread.Sleep(50);
			}
			finally
			{
				dup2(saved, 2);
				close(saved);
			}
			return File.ReadAllText(file);
		}
	}
}
