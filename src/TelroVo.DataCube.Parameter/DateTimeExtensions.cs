using System;
using System.Globalization;

namespace TelroVo.DataCube.Parameter
{
    /// <summary>
    /// Helper class for extending the DateTime structure
    /// </summary>
    public static class DateTimeExtensions
    {
        /// <summary>
        /// Gets the calendar week number of the passed-in date, based on the current culture
        /// </summary>
        public static int KW(this DateTime date)
        {
            CultureInfo ci = CultureInfo.CurrentCulture;
            return ci.Calendar.GetWeekOfYear(date, ci.DateTimeFormat.CalendarWeekRule, ci.DateTimeFormat.FirstDayOfWeek);
        }
        /// <summary>
        /// Gets the calendar quarter number of the passed-in date
        /// </summary>
        public static int Quarter(this DateTime date)
        {
            return (date.Month + 2) / 3;
        }
        /// <summary>
        /// Gets the calendar half year number of the passed-in date
        /// </summary>
        public static int HalfYear(this DateTime date)
        {
            return (date.Month + 5) / 6;
        }
    }
}
