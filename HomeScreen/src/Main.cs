/*
 * Draws a home screen widget with a four-digit clock, the date and the current weather, and lets
 * the user change its weather settings. Init must run first: it scales the layout from a 240 pixel
 * wide design to the form factor, loads the clock images and reads the weather settings from the
 * registry. The host then calls Update to draw. Update writes the settings back to the registry on
 * every call, picks the digit images for the current time, refetches weather when UpdateTimeNext
 * has passed, and then draws the text and the weather icon. TestWeatherLoc and GetWeatherInfo both
 * parse the forecast XML as plain text into the shared fields that Update draws, and the
 * gettingweather flag keeps them from running at the same time.
 */
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using System;
using System.Drawing;
using System.Globalization;
using System.IO;
using System.Net;
using System.Xml;
using JalneRex;

namespace HomeScreen
{
    public class Main
    {
        public string WidgetName;
        public string WidgetType;
        public Rectangle WidgetRect;
        public Rectangle FormFactor;
        public bool AutoUpdate;
        public int AutoUpdateMinutes;
        public string ResPath;
        public IntPtr hdc;
        /// <summary>
        /// Holds 14 images loaded from clockl0 to clockl13 and indexed by tmpHourL and tmpMinuteL.
        /// Indices 0 to 5 serve as tens digits, and 10 to 13 are used only by the 12-hour hour
        /// mapping in Update.
        /// </summary>
        private IImage[] clockImgL;
        /// <summary>
        /// Holds 10 images loaded from clockr0 to clockr9 and indexed by the units digit, tmpHourR
        /// or tmpMinuteR.
        /// </summary>
        private IImage[] clockImgR;
        private IImage clockBG;
        private int tmpHourL;
        private int tmpHourR;
        private int tmpMinuteL;
        private int tmpMinuteR;
        private int offsetleft;
        private int offsettop;
        private int tmpScreenNum;
        /// <summary>
        /// Index 0 is the background, 1 to 4 are the hour-tens, hour-units, minute-tens and
        /// minute-units slots, and 5 is the weather icon. MouseUp hit-tests the same entries.
        /// </summary>
        private Rectangle[] SysIcnsRect;
        private XmlDocument ywDoc;
        private string curTemp;
        private string curWeather;
        private string TrayTemperatureTxt;
        private string WeatherNode;
        private string wImgUrl;
        private string tmpHi;
        private string tmpLow;
        private string TempUnit;
        private string TrayHiLoTxt;
        private string WeatherZip;
        /// <summary>
        /// Holds minutes between fetches. Above zero, Update refetches on schedule. At zero, only a
        /// tap on the icon refetches. Below zero, neither happens.
        /// </summary>
        private int WeatherInterval;
        private IImage WImg;
        private int TempX;
        private int TempY;
        private int HiLoX;
        private int HiLoY;
        private int DateStringX;
        private int DateStringY;
        /// <summary>
        /// Update fetches weather once the clock reaches this time, and then moves it forward by
        /// WeatherInterval.
        /// </summary>
        private DateTime UpdateTimeNext;
        private int Font1Size;
        private int Font2Size;
        private int Font3Size;
        /// <summary>
        /// Set while a fetch is running. Both fetch methods return at once if it is already set,
        /// and every path out of a fetch clears it.
        /// </summary>
        private bool gettingweather;
        public Rectangle WVGAScreen;
        public Rectangle VGAScreen;
        public Rectangle HVGAScreen;
        public Rectangle QVGAScreen;
        public Rectangle WQVGAScreen;
        public Rectangle SquareScreen;
        public int MenuCount;
        public string[] MenuTitles;
        public string[] MenuCommands;
        private IImagingFactory factory;

        /// <summary>
        /// Lays the widget out for the form factor from its 240 wide layout, loads its images and
        /// reads back the weather settings that Update writes.
        /// </summary>
        public void Init(string ResourcePath, Rectangle FFactor)
        {
            // Any other form factor returns before fields and images are set up, so later Update
            // calls throw inside their catch blocks and draw nothing.
            if (!(FFactor == QVGAScreen | FFactor == WQVGAScreen | FFactor == SquareScreen | FFactor == HVGAScreen | FFactor == VGAScreen | FFactor == WVGAScreen))
                return;
            FormFactor = FFactor;
            ResPath = ResourcePath;
            // Sets the widget height to 110 design pixels. On a 480 wide screen, Scaled(110) =
            // 110*480/240 = 220.
            WidgetRect = new Rectangle(0, 0, FFactor.Width, Scaled(110));
            // The images are drawn through IImage.Draw, so these are in RECT form: the clock
            // background, the hour and minute digits, and the weather icon.
            SysIcnsRect = new Rectangle[] {
                new Rectangle(0, 0, WidgetRect.Width, WidgetRect.Height),
                new Rectangle(Scaled(8), Scaled(8), Scaled(38), Scaled(58)),
                new Rectangle(Scaled(40), Scaled(8), Scaled(70), Scaled(58)),
                new Rectangle(Scaled(78), Scaled(8), Scaled(108), Scaled(58)),
                new Rectangle(Scaled(110), Scaled(8), Scaled(140), Scaled(58)),
                new Rectangle(Scaled(164), Scaled(4), Scaled(228), Scaled(68)) };
            DateStringX = Scaled(8);
            DateStringY = Scaled(62);
            TempX = Scaled(150);
            TempY = Scaled(72);
            HiLoX = Scaled(196);
            HiLoY = Scaled(72);
            Font1Size = Scaled(8);
            Font2Size = Scaled(14);
            Font3Size = Scaled(10);
            // The array sizes must match the loop bounds below and the highest index Update uses:
            // 13 for L and 9 for R.
            clockImgL = new IImage[14];
            clockImgR = new IImage[10];
            // A single try wraps every load, so the first missing file stops the loop and leaves
            // the remaining images null.
            try
            {
                factory = (IImagingFactory)Interaction.CreateObject("Imaging.ImagingFactory", "");
                factory.CreateImageFromFile(ResourcePath + "clockbg.png", out clockBG);
                for (int i = 0; i < 14; i++)
                    factory.CreateImageFromFile(ResourcePath + "clockl" + i + ".png", out clockImgL[i]);
                for (int i = 0; i < 10; i++)
                    factory.CreateImageFromFile(ResourcePath + "clockr" + i + ".png", out clockImgR[i]);
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                ProjectData.ClearProjectError();
            }
            // CreateSubKey opens the key, or creates it if it does not exist. The defaults are a
            // 15 minute interval, no location and Fahrenheit. Update writes the same three values
            // back.
            Microsoft.Win32.RegistryKey registryKey = Microsoft.Win32.Registry.LocalMachine.CreateSubKey("Software\\CalleBex\\Widgets\\HomeScreen");
            WeatherInterval = Conversions.ToInteger(registryKey.GetValue("WeatherInterval", 15));
            WeatherZip = Conversions.ToString(registryKey.GetValue("WeatherZip", ""));
            TempUnit = Conversions.ToString(registryKey.GetValue("TempUnit", "F"));
            // Setting this to now makes the first Update with a positive interval fetch weather at
            // once.
            UpdateTimeNext = DateTime.Now;
            // MenuTitles and MenuCommands are parallel by index. Each command string is the name
            // of one of the public setting methods below, and MenuCount matches the array length.
            MenuCount = 3;
            MenuTitles = new string[] { "Set Weather Location", "Set Weather Interval", "Set Temperature Unit" };
            MenuCommands = new string[] { "SetWeatherZip", "SetWeatherInterval", "SetWeatherFC" };
            AutoUpdate = true;
            AutoUpdateMinutes = 1;
        }

        /// <summary>
        /// Uses integer arithmetic, so the result truncates. With a width of 320, Scaled(110) =
        /// 35200/240 = 146.
        /// </summary>
        private int Scaled(int value)
        {
            return value * FormFactor.Width / 240;
        }

        public void SetWeatherZip()
        {
            // Refuses while a fetch is running, because TestWeatherLoc would return false at once
            // and the user would be asked to retry for no reason.
            if (gettingweather)
                Interaction.MsgBox("The Weather Widget is currently retrieving the weather at the moment, please wait and try again in a moment.", MsgBoxStyle.OkOnly, null);
            else
            {
                // Gives the user two tries. If both lookups fail, WeatherZip stays empty, and
                // Update saves that empty value to the registry.
                if (!TestWeatherLoc(Interaction.InputBox("Enter U.S. Postal Code, or City, State/Country (Dallas, TX / Paris, FR)", "Weather Settings", "", -1, -1)))
                {
                    if (!TestWeatherLoc(Interaction.InputBox("Please Try Again, Enter U.S. Postal Code, or City, State/Country (Dallas, TX / Paris, FR)", "Weather Settings", "", -1, -1)))
                    {
                    }
                }
            }
        }

        public bool TestWeatherLoc(string Loc)
        {
            bool result;
            WebResponse response = null;
            try
            {
                // This early return happens before the flag is set, so the finally-free exit
                // leaves the running fetch's flag untouched.
                if (this.gettingweather)
                {
                    return false;
                }
                this.gettingweather = true;
                // Cleared first so that a lookup that yields no id makes the result false below.
                this.WeatherZip = "";
                // The location is inserted into the query URL escaped. The place id is read as
                // the first text under the first child of the root element.
                HttpWebRequest httpWebRequest = (HttpWebRequest)WebRequest.Create("http://where.yahooapis.com/v1/places.q('" + Uri.EscapeDataString(Loc) + "')?appid=YOUR_YAHOO_APP_ID");
                httpWebRequest.Method = "GET";
                httpWebRequest.ContentLength = 0L;
                httpWebRequest.KeepAlive = false;
                response = httpWebRequest.GetResponse();
                StreamReader streamReader = new StreamReader(response.GetResponseStream());
                this.ywDoc = new XmlDocument();
                this.ywDoc.LoadXml(streamReader.ReadToEnd());
                response.Close();
                httpWebRequest = null;
                streamReader = null;
                response = null;
                this.WeatherNode = "";
                // Reads the place id as the inner text of root/first child/first child.
                // ChildNodes[1] skips the node before the root element. WeatherZip now holds this
                // id, not what the user typed.
                this.WeatherZip = this.ywDoc.ChildNodes[1].ChildNodes[0].ChildNodes[0].InnerText;
                this.ywDoc = null;
                // From here on, the steps match GetWeatherInfo, so a good location also fills the
                // temperature, the hi/lo text and the icon at once.
                httpWebRequest = (HttpWebRequest)WebRequest.Create("http://weather.yahooapis.com/forecastrss?w=" + this.WeatherZip + "&u=" + this.TempUnit.ToLower());
                httpWebRequest.Method = "GET";
                httpWebRequest.ContentLength = 0L;
                httpWebRequest.KeepAlive = false;
                response = httpWebRequest.GetResponse();
                streamReader = new StreamReader(response.GetResponseStream());
                this.ywDoc = new XmlDocument();
                this.ywDoc.LoadXml(streamReader.ReadToEnd());
                response.Close();
                httpWebRequest = null;
                streamReader = null;
                response = null;
                this.WeatherNode = this.ywDoc.ChildNodes[1].ChildNodes[0].InnerXml;
                // Cuts out the condition element, from its start tag through the first following
                // "/>".
                this.WeatherNode = this.WeatherNode.Substring(this.WeatherNode.IndexOf("<yweather:cond"));
                this.WeatherNode = this.WeatherNode.Substring(0, this.WeatherNode.IndexOf("/>") + 2);
                // Splitting a="A" b="B" c="C" on quotes gives [..a=, A, b=, B, c=, C, ...]. So
                // index 1 is the first attribute value, 5 the third and 7 the fourth.
                this.curWeather = this.WeatherNode.Split(new char[]
				{
				'"'
				})[1];
                this.curTemp = this.WeatherNode.Split(new char[]
				{
				'"'
				})[5];
                this.TrayTemperatureTxt = this.curTemp + "º";
                this.WeatherNode = this.ywDoc.ChildNodes[1].ChildNodes[0].InnerXml;
                // The + 10 skips the length of the matched text <img src=", so the string starts
                // at the URL.
                this.WeatherNode = this.WeatherNode.Substring(this.WeatherNode.IndexOf("<img src=\"") + 10);
                this.wImgUrl = this.WeatherNode.Substring(0, this.WeatherNode.IndexOf("\""));
                // Keeps the file name after the last slash and drops ".gif". For example,
                // ".../a/32.gif" becomes "32", which names the local icon file.
                this.wImgUrl = this.wImgUrl.Substring(this.wImgUrl.LastIndexOf("/") + 1);
                this.wImgUrl = this.wImgUrl.Replace(".gif", "");
                this.WeatherNode = this.ywDoc.ChildNodes[1].ChildNodes[0].InnerXml;
                // The + 19 skips the matched "<yweather:forecast " including its space. Only the
                // first forecast element is read.
                this.WeatherNode = this.WeatherNode.Substring(this.WeatherNode.IndexOf("<yweather:forecast ") + 19);
                this.WeatherNode = this.WeatherNode.Substring(0, this.WeatherNode.IndexOf("/>"));
                // Low is the third attribute value and high the fourth, split the same way as the
                // condition element.
                this.tmpLow = this.WeatherNode.Split(new char[]
				{
				'"'
				})[5];
                this.tmpHi = this.WeatherNode.Split(new char[]
				{
				'"'
				})[7];
                this.TrayHiLoTxt = "Hi " + this.tmpHi + "\r\nLo " + this.tmpLow;
                this.ywDoc = null;
                this.WeatherNode = "";
                try
                {
                    // VGA and WVGA screens load the same icon name with a ".png_" extension. Other
                    // screens load ".png". Any other form factor leaves WImg unchanged.
                    if (FormFactor == this.QVGAScreen | FormFactor == this.HVGAScreen | FormFactor == this.WQVGAScreen | FormFactor == this.SquareScreen)
                        factory.CreateImageFromFile(this.ResPath + "weather\\" + this.wImgUrl + ".png", out WImg);
                    else if (FormFactor == this.VGAScreen | FormFactor == this.WVGAScreen)
                        factory.CreateImageFromFile(this.ResPath + "weather\\" + this.wImgUrl + ".png_", out WImg);
                }
                catch (Exception ex)
                {
                    ProjectData.SetProjectError(ex);
                    ProjectData.ClearProjectError();
                }
            }
            catch (Exception ex)
            {
                // Any failure returns false. If the first request succeeded, WeatherZip keeps the
                // place id it read, even though false is returned.
                ProjectData.SetProjectError(ex);
                if (response != null)
                    response.Close();
                this.gettingweather = false;
                ProjectData.ClearProjectError();
                return false;
            }
            this.gettingweather = false;
            // Success means the lookup produced a non-empty id. Parsing errors in the forecast
            // never reach here, because they return false in the catch.
            if (Operators.CompareString(this.WeatherZip, "", false) == 0)
            {
                result = false;
            }
            else
            {
                result = true;
            }
            return result;
        }

        public void SetWeatherInterval()
        {
            // The box is prefilled with the current interval.
            string text = Interaction.InputBox("Enter the number of minutes between weather updates", "Weather Settings", Conversions.ToString(this.WeatherInterval), -1, -1);
            // Input that is not numeric falls back to 15 minutes.
            if (Versioned.IsNumeric(text))
            {
                this.WeatherInterval = Conversions.ToInteger(text);
            }
            else
            {
                this.WeatherInterval = 15;
            }
            // Only a positive interval triggers a fetch now. Zero or a negative value disables
            // scheduled fetches in Update.
            if (this.WeatherInterval > 0)
            {
                this.GetWeatherInfo();
            }
        }

        public void SetWeatherFC()
        {
            this.TempUnit = Interaction.InputBox("Enter C for Celsius or F for Fahrenheit", "Weather Settings", this.TempUnit, -1, -1);
            // Accepts c or f in either case and stores it uppercased. Anything else, including an
            // empty or cancelled box, becomes "F". The URLs send it lowercased.
            if (Operators.CompareString(this.TempUnit.ToLower(), "c", false) != 0 & Operators.CompareString(this.TempUnit.ToLower(), "f", false) != 0)
            {
                this.TempUnit = "F";
            }
            else
            {
                this.TempUnit = this.TempUnit.ToUpper();
            }
            // Refetches at once so the displayed temperature uses the new unit.
            this.GetWeatherInfo();
        }

        public void Update(ref Graphics Gfx, ref IntPtr BGHDCPtr)
        {
            try
            {
                // A negative interval pushes the schedule 99 minutes into the past. The weather
                // check further down still skips fetching because it also requires a positive
                // interval.
                if (this.WeatherInterval < 0)
                {
                    this.UpdateTimeNext = DateTime.Now.AddMinutes(-99.0);
                }
                try
                {
                    // Settings are saved on every draw, so changes from the setting methods reach
                    // the registry on the next Update. A write failure is ignored, and drawing
                    // continues.
                    Microsoft.Win32.RegistryKey registryKey = Microsoft.Win32.Registry.LocalMachine.CreateSubKey("Software\\CalleBex\\Widgets\\HomeScreen");
                    registryKey.SetValue("WeatherInterval", this.WeatherInterval);
                    registryKey.SetValue("WeatherZip", this.WeatherZip);
                    registryKey.SetValue("TempUnit", this.TempUnit);
                    registryKey.Close();
                    registryKey = null;
                }
                catch (Exception ex)
                {
                    ProjectData.SetProjectError(ex);
                    ProjectData.ClearProjectError();
                }
                this.offsetleft = 0;
                this.offsettop = 0;
                // Computes 12-hour digits: hour 0 gives 1,2; hours 1–9 give 0,h; 10–12 give
                // 1,h-10; 13–21 give 0,h-12. Only tmpHourR survives into the 12-hour switch
                // default, and the 24-hour branch overwrites both values.
                if (DateAndTime.Now.Hour == 0)
                {
                    this.tmpHourL = 1;
                    this.tmpHourR = 2;
                }
                else if (DateAndTime.Now.Hour > 21)
                {
                    this.tmpHourL = 1;
                    this.tmpHourR = DateAndTime.Now.Hour - 20;
                }
                else if (DateAndTime.Now.Hour < 10)
                {
                    this.tmpHourL = 0;
                    this.tmpHourR = DateAndTime.Now.Hour;
                }
                else if (DateAndTime.Now.Hour > 12)
                {
                    this.tmpHourL = 0;
                    this.tmpHourR = DateAndTime.Now.Hour - 12;
                }
                else if (DateAndTime.Now.Hour > 9)
                {
                    this.tmpHourL = 1;
                    this.tmpHourR = DateAndTime.Now.Hour - 10;
                }
                // Splits the minute into tens and units. For example, 47 gives tmpMinuteL = 4 and
                // tmpMinuteR = 7.
                if (DateAndTime.Now.Minute > 49)
                {
                    this.tmpMinuteL = 5;
                    this.tmpMinuteR = DateAndTime.Now.Minute - 50;
                }
                else if (DateAndTime.Now.Minute > 39)
                {
                    this.tmpMinuteL = 4;
                    this.tmpMinuteR = DateAndTime.Now.Minute - 40;
                }
                else if (DateAndTime.Now.Minute > 29)
                {
                    this.tmpMinuteL = 3;
                    this.tmpMinuteR = DateAndTime.Now.Minute - 30;
                }
                else if (DateAndTime.Now.Minute > 19)
                {
                    this.tmpMinuteL = 2;
                    this.tmpMinuteR = DateAndTime.Now.Minute - 20;
                }
                else if (DateAndTime.Now.Minute > 9)
                {
                    this.tmpMinuteL = 1;
                    this.tmpMinuteR = DateAndTime.Now.Minute - 10;
                }
                else
                {
                    this.tmpMinuteL = 0;
                    this.tmpMinuteR = DateAndTime.Now.Minute;
                }
                // The background DC is kept in the hdc field, and every image below is drawn onto
                // it in RECT form from SysIcnsRect.
                hdc = BGHDCPtr;
                this.clockBG.Draw(hdc, ref this.SysIcnsRect[0], IntPtr.Zero);
                // A long time pattern without the "tt" designator counts as 24-hour time and uses
                // plain digits.
                if (CultureInfo.CurrentCulture.DateTimeFormat.LongTimePattern.IndexOf("tt") == -1)
                {
                    if (DateAndTime.Now.Hour < 10)
                        this.tmpHourL = 0;
                    else
                    {
                        // The tens digit is the first character of the two-digit hour. For
                        // example, 17 gives tens 1 and units 7, and 7 gives tens 0 and units 7.
                        this.tmpHourL = Conversions.ToInteger(DateAndTime.Now.Hour.ToString().Substring(0, 1));
                    }
                    this.tmpHourR = Conversions.ToInteger(DateAndTime.Now.Hour.ToString().Substring(DateAndTime.Now.Hour.ToString().Length - 1));
                    this.clockImgL[tmpHourL].Draw(hdc, ref this.SysIcnsRect[1], IntPtr.Zero);
                    this.clockImgR[tmpHourR].Draw(hdc, ref this.SysIcnsRect[2], IntPtr.Zero);
                    this.clockImgL[tmpMinuteL].Draw(hdc, ref this.SysIcnsRect[3], IntPtr.Zero);
                    this.clockImgR[tmpMinuteR].Draw(hdc, ref this.SysIcnsRect[4], IntPtr.Zero);
                }
                else
                {
                    // The hour-tens image is picked from indices 10–13. Hours 1–9 use 10, and 0,
                    // 10 and 11 use 12. Hours 13–21 use 11, and 12, 22 and 23 use 13. The units
                    // digit completes 12, 10, 11 and so on.
                    switch (DateAndTime.Now.Hour)
                    {
                        case 23:
                            this.tmpHourL = 13;
                            this.tmpHourR = 1;
                            break;
                        case 22:
                            this.tmpHourL = 13;
                            this.tmpHourR = 0;
                            break;
                        case 0:
                            this.tmpHourL = 12;
                            this.tmpHourR = 2;
                            break;
                        case 12:
                            this.tmpHourL = 13;
                            this.tmpHourR = 2;
                            break;
                        case 11:
                            this.tmpHourL = 12;
                            this.tmpHourR = 1;
                            break;
                        case 10:
                            this.tmpHourL = 12;
                            this.tmpHourR = 0;
                            break;
                        // For hours 1–9 and 13–21, tmpHourR keeps the value from the first digit
                        // chain above. For example, 15 gives L = 11 and R = 3.
                        default:
                            if (DateAndTime.Now.Hour > 0 & DateAndTime.Now.Hour < 10)
                                this.tmpHourL = 10;
                            else if (DateAndTime.Now.Hour > 12 & DateAndTime.Now.Hour < 22)
                                this.tmpHourL = 11;
                            break;
                    }
                    this.clockImgL[tmpHourL].Draw(hdc, ref this.SysIcnsRect[1], IntPtr.Zero);
                    this.clockImgR[tmpHourR].Draw(hdc, ref this.SysIcnsRect[2], IntPtr.Zero);
                    this.clockImgL[tmpMinuteL].Draw(hdc, ref this.SysIcnsRect[3], IntPtr.Zero);
                    this.clockImgR[tmpMinuteR].Draw(hdc, ref this.SysIcnsRect[4], IntPtr.Zero);
                }
                try
                {
                    // Fetches when the scheduled time has passed and the interval is positive. A
                    // failed fetch is swallowed but still reschedules, so it is retried one
                    // interval later.
                    if (DateTime.Compare(this.UpdateTimeNext, DateAndTime.Now) <= 0 & this.WeatherInterval > 0)
                    {
                        try
                        {
                            this.GetWeatherInfo();
                        }
                        catch (Exception ex)
                        {
                            ProjectData.SetProjectError(ex);
                            ProjectData.ClearProjectError();
                        }
                        if (this.WeatherInterval < 0)
                        {
                            this.UpdateTimeNext = DateAndTime.Now.AddMinutes(-99.0);
                        }
                        else
                        {
                            // Schedules from the time the fetch finished. With a 15 minute
                            // interval and a fetch ending at 10:00, the next fetch is due at
                            // 10:15.
                            this.UpdateTimeNext = DateAndTime.Now;
                            this.UpdateTimeNext = DateAndTime.Now.AddMinutes(this.WeatherInterval);
                        }
                    }
                }
                catch (Exception ex)
                {
                    ProjectData.SetProjectError(ex);
                    ProjectData.ClearProjectError();
                }
                try
                {
                    // Draws the weekday and the short month and day on two lines. The fonts and
                    // brushes are created fresh on every call.
                    Gfx.DrawString(string.Concat(new string[]
					{
					DateAndTime.Now.ToString("dddd"),
					"\r\n",
					DateAndTime.Now.ToString("MMM dd")
					}), new Font(System.Drawing.FontFamily.GenericSansSerif, this.Font1Size, FontStyle.Bold), new SolidBrush(System.Drawing.Color.White), this.DateStringX, this.DateStringY);
                    Gfx.DrawString(this.TrayTemperatureTxt, new Font(System.Drawing.FontFamily.GenericSansSerif, this.Font2Size, FontStyle.Bold), new SolidBrush(System.Drawing.Color.White), this.TempX, this.TempY);
                    Gfx.DrawString(this.TrayHiLoTxt, new Font(System.Drawing.FontFamily.GenericSansSerif, this.Font1Size, FontStyle.Regular), new SolidBrush(System.Drawing.Color.White), this.HiLoX, this.HiLoY);
                    // Before the first icon loads, WImg is null. The throw here lands in the catch
                    // after all three texts are already drawn.
                    this.WImg.Draw(hdc, ref this.SysIcnsRect[5], IntPtr.Zero);
                }
                catch (Exception ex)
                {
                    ProjectData.SetProjectError(ex);
                    ProjectData.ClearProjectError();
                }
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                ProjectData.ClearProjectError();
            }
            // Runs after every Update, including failed ones: first waits for pending finalizers,
            // then forces a collection.
            GC.WaitForPendingFinalizers();
            GC.Collect();
        }

        public void MouseUp(int x, int y)
        {
            // The tap becomes a 1×1 rectangle, so IntersectsWith acts as a point hit-test.
            Rectangle rectangle = new Rectangle();
            rectangle.X = x;
            rectangle.Y = y;
            rectangle.Width = 1;
            rectangle.Height = 1;
            // The icon is tested first and refreshes weather only when the interval is not
            // negative. Any of the four digit slots launches the clock program.
            if (rectangle.IntersectsWith(this.SysIcnsRect[5]) & this.WeatherInterval >= 0)
                GetWeatherInfo();
            else if (rectangle.IntersectsWith(this.SysIcnsRect[1]))
                Interaction.Shell("clock.exe", AppWinStyle.MaximizedFocus, false, -1);
            else if (rectangle.IntersectsWith(this.SysIcnsRect[2]))
                Interaction.Shell("clock.exe", AppWinStyle.MaximizedFocus, false, -1);
            else if (rectangle.IntersectsWith(this.SysIcnsRect[3]))
                Interaction.Shell("clock.exe", AppWinStyle.MaximizedFocus, false, -1);
            else if (rectangle.IntersectsWith(this.SysIcnsRect[4]))
                Interaction.Shell("clock.exe", AppWinStyle.MaximizedFocus, false, -1);
        }

        /// <summary>
        /// Fetches the forecast for the stored place id and unit, fills the temperature, hi/lo and
        /// icon name fields, and then reloads the icon image.
        /// </summary>
        public void GetWeatherInfo()
        {
            WebResponse response = null;
            try
            {
                // Returning here also skips the icon reload below, because the return leaves the
                // method.
                if (this.gettingweather)
                {
                    return;
                }
                this.gettingweather = true;
                // WeatherZip is inserted as stored. An empty id still sends the request, and the
                // parse then fails into the catch.
                HttpWebRequest httpWebRequest = (HttpWebRequest)WebRequest.Create("http://weather.yahooapis.com/forecastrss?w=" + this.WeatherZip + "&u=" + this.TempUnit.ToLower());
                httpWebRequest.Method = "GET";
                httpWebRequest.ContentLength = 0L;
                httpWebRequest.KeepAlive = false;
                response = httpWebRequest.GetResponse();
                StreamReader streamReader = new StreamReader(response.GetResponseStream());
                this.ywDoc = new XmlDocument();
                this.ywDoc.LoadXml(streamReader.ReadToEnd());
                response.Close();
                // Root/first child InnerXml is the channel text that the substring steps below
                // search. ChildNodes[1] skips the node before the root.
                this.WeatherNode = this.ywDoc.ChildNodes[1].ChildNodes[0].InnerXml;
                this.WeatherNode = this.WeatherNode.Substring(this.WeatherNode.IndexOf("<yweather:cond"));
                this.WeatherNode = this.WeatherNode.Substring(0, this.WeatherNode.IndexOf("/>") + 2);
                this.curWeather = this.WeatherNode.Split(new char[]
				{
				'"'
				})[1];
                this.curTemp = this.WeatherNode.Split(new char[]
				{
				'"'
				})[5];
                this.TrayTemperatureTxt = this.curTemp + "º";
                this.WeatherNode = this.ywDoc.ChildNodes[1].ChildNodes[0].InnerXml;
                this.WeatherNode = this.WeatherNode.Substring(this.WeatherNode.IndexOf("<img src=\"") + 10);
                this.wImgUrl = this.WeatherNode.Substring(0, this.WeatherNode.IndexOf("\""));
                this.wImgUrl = this.wImgUrl.Substring(this.wImgUrl.LastIndexOf("/") + 1);
                this.wImgUrl = this.wImgUrl.Replace(".gif", "");
                this.WeatherNode = this.ywDoc.ChildNodes[1].ChildNodes[0].InnerXml;
                this.WeatherNode = this.WeatherNode.Substring(this.WeatherNode.IndexOf("<yweather:forecast ") + 19);
                this.WeatherNode = this.WeatherNode.Substring(0, this.WeatherNode.IndexOf("/>"));
                this.tmpLow = this.WeatherNode.Split(new char[]
				{
				'"'
				})[5];
                this.tmpHi = this.WeatherNode.Split(new char[]
				{
				'"'
				})[7];
                this.TrayHiLoTxt = "Hi " + this.tmpHi + "\r\nLo " + this.tmpLow;
                httpWebRequest = null;
                streamReader = null;
                response = null;
                this.ywDoc = null;
                this.WeatherNode = "";
                // The flag is cleared on success here and on failure in the catch, so a failed
                // fetch never blocks later ones.
                this.gettingweather = false;
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                if (response != null)
                    response.Close();
                this.gettingweather = false;
                ProjectData.ClearProjectError();
            }
            // Runs even after a failed fetch. It reloads the icon from the last good wImgUrl, and
            // when none was ever set, the load fails into the catch.
            try
            {
                if (FormFactor == this.QVGAScreen | FormFactor == this.HVGAScreen | FormFactor == this.WQVGAScreen | FormFactor == this.SquareScreen)
                    factory.CreateImageFromFile(this.ResPath + "weather\\" + this.wImgUrl + ".png", out WImg);
                else if (FormFactor == VGAScreen | FormFactor == WVGAScreen)
                    factory.CreateImageFromFile(this.ResPath + "weather\\" + this.wImgUrl + ".png_", out WImg);
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                ProjectData.ClearProjectError();
            }
        }
    }
}
