// Stand-in for the phone's Microsoft.WindowsMobile.PocketOutlook: only the appointments that the
// Calendar widget reads. The phone's appointment store is a plain file that the OUTLOOK_STORE
// environment variable names, one appointment a line:
//   2026-12-24                                  a one-off appointment on that day
//   2026-12-02 Weekly 2026-12-02 2027-03-31     a recurring one: start, RecurrenceType, pattern start and end
// Blank lines and lines starting with # are skipped; with no file there are no appointments.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;

namespace Microsoft.WindowsMobile.PocketOutlook
{
	public enum RecurrenceType
	{
		NoRecurrence = -1,
		Daily = 0,
		Weekly = 1,
		Monthly = 2,
		MonthByNumber = 3,
		Yearly = 5,
		YearByNumber = 6
	}

	public class RecurrencePattern
	{
		public RecurrenceType RecurrenceType = RecurrenceType.NoRecurrence;
		public DateTime PatternStartDate;
		public DateTime PatternEndDate;
	}

	public class Appointment
	{
		public DateTime Start;
		public bool IsRecurring;
		public RecurrencePattern RecurrencePattern = new RecurrencePattern();
	}

	public class AppointmentFolder
	{
		/// <summary>
		/// Read from the store on every call, as the phone's store is live.
		/// </summary>
		public List<Appointment> Items
		{
			get
			{
				List<Appointment> items = new List<Appointment>();
				string store = Environment.GetEnvironmentVariable("OUTLOOK_STORE");
				if (string.IsNullOrEmpty(store) || !File.Exists(store))
					return items;
				foreach (string line in File.ReadAllLines(store))
				{
					string[] f = line.Split(new char[] { ' ', '\t' }, StringSplitOptions.RemoveEmptyEntries);
					if (f.Length == 0 || f[0].StartsWith("#"))
						continue;
					Appointment a = new Appointment();
					a.Start = DateTime.ParseExact(f[0], "yyyy-MM-dd", CultureInfo.InvariantCulture);
					if (f.Length >= 4)
					{
						a.IsRecurring = true;
						a.RecurrencePattern.RecurrenceType = (RecurrenceType)Enum.Parse(typeof(RecurrenceType), f[1], true);
						a.RecurrencePattern.PatternStartDate = DateTime.ParseExact(f[2], "yyyy-MM-dd", CultureInfo.InvariantCulture);
						a.RecurrencePattern.PatternEndDate = DateTime.ParseExact(f[3], "yyyy-MM-dd", CultureInfo.InvariantCulture);
					}
					items.Add(a);
				}
				return items;
			}
		}
	}

	public class OutlookSession
	{
		public AppointmentFolder Appointments = new AppointmentFolder();
	}
}
