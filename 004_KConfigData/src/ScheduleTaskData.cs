/*
 * Describes one scheduled task as display strings, namely trigger, time, repeat setting and
 * description, with an attached object.
 */
using System;
namespace KConfigData {
	public class ScheduleTaskData {
		/// <summary>
		/// These come from DayOfWeek.ToString, so they are the English enum names such as "Sunday",
		/// whatever the user's culture.
		/// </summary>
		public static readonly string SUN = DayOfWeek.Sunday.ToString();
		public static readonly string MON = DayOfWeek.Monday.ToString();
		public static readonly string TUE = DayOfWeek.Tuesday.ToString();
		public static readonly string WED = DayOfWeek.Wednesday.ToString();
		public static readonly string THU = DayOfWeek.Thursday.ToString();
		public static readonly string FRI = DayOfWeek.Friday.ToString();
		public static readonly string SAT = DayOfWeek.Saturday.ToString();
		public const string EVERY_DAY = "Daily";
		public const char SEPARATOR = '&';

		public string ActiveTrigger { get; set; }
		public string Time { get; set; }
		public string RepeatEvery { get; set; }
		public string Description { get; set; }

		public object Data { get; set; }
	}
}
