using System;
using System.Globalization;

namespace Dalvitix.Common
{
	/// <summary>
	/// Display forms of one date for code and templates, in the current culture.
	/// </summary>
	public class Times
	{
		private readonly DateTime FDate;
		public Times(DateTime d)
		{
			FDate = d;
		}
		public string longdate
		{
			get { return FDate.ToString(CultureInfo.CurrentCulture.DateTimeFormat.LongDatePattern); }
		}
		public string yearmonth
		{
			get { return FDate.ToString(CultureInfo.CurrentCulture.DateTimeFormat.YearMonthPattern); }
		}
		public string[] AbbrDayNames
		{
			get { return CultureInfo.CurrentCulture.DateTimeFormat.AbbreviatedDayNames; }
		}
	}
}
