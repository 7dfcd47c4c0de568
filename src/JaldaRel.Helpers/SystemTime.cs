using System;
using System.Globalization;

namespace JaldaRel.Helpers
{
    public static class SystemTime
    {
        public enum TimeFormat
        {
            ShortTime, LongTime, ShortDate, LongDate
        }
        /// <summary>
        /// Get the string representation for the current culture specific format.
        /// </summary>
        public static string GetSystemTimeFormat(TimeFormat format)
        {
            // Passing true keeps the user's overrides of the system format.
            var dtFormat = new CultureInfo(CultureInfo.CurrentCulture.LCID, true).DateTimeFormat;

            switch (format)
            {
                case TimeFormat.ShortTime:
                    return dtFormat.ShortTimePattern;
                case TimeFormat.LongTime:
                    return dtFormat.LongTimePattern;
                case TimeFormat.ShortDate:
                    return dtFormat.ShortDatePattern;
                case TimeFormat.LongDate:
                    return dtFormat.LongDatePattern;
                default:
                    // Unreachable for defined enum values; it catches casts of undefined numbers.
                    if (DateTimeFormatInfo.CurrentInfo != null)
                        return DateTimeFormatInfo.CurrentInfo.ShortTimePattern;
                    else
                        return null;
            }
        }

        /// <summary>
        /// Parse a string of format HHMM to DateTime
        /// </summary>
        public static DateTime ParseMilitaryTime(string time)
        {
            var hour = int.Parse(time.Substring(0, 2));
            if (hour >= 24) throw new ArgumentOutOfRangeException("time");

            var minute = int.Parse(time.Substring(2, 2));
            if (minute >= 60) throw new ArgumentOutOfRangeException("time");

            return new DateTime(DateTime.Now.Year, DateTime.Now.Month, DateTime.Now.Day, hour, minute, 0);
        }

        /// <summary>
        /// Convert a string to military String
        /// </summary>
        public static string ToMilitaryStringTime(string timestring)
        {
            DateTime dt;
            // A failed TryParse goes on to ParseExact with the system's short time pattern, which
            // throws if the text still does not match.
            if (!DateTime.TryParse(timestring, out dt))
            {
                dt = DateTime.ParseExact(timestring, GetSystemTimeFormat(TimeFormat.ShortTime), DateTimeFormatInfo.CurrentInfo);
                return dt.ToString("HHmm");
            }
            
            // Example: "2:05 PM" gives "1405".
            return dt.ToString("HHmm");
        }
    }
}
