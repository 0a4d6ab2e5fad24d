/*
 * Extension methods that map a DateTime to its calendar week, quarter or half-year.
 */
namespace TelroVo.DataCube.Parameter
{
    using System;
    using System.Globalization;

    public static class DateTimeExtensions
    {
        public static int KW(this DateTime date)
        {
            CultureInfo ciCurr = CultureInfo.CurrentCulture;
            // Week rule and first weekday come from the current culture, so one date can get
            // different week numbers on differently configured machines.
            int weekNum = ciCurr.Calendar.GetWeekOfYear(date, ciCurr.DateTimeFormat.CalendarWeekRule, ciCurr.DateTimeFormat.FirstDayOfWeek);
            return weekNum;
        }

        public static int Quarter(this DateTime date)
        {
            // Integer division groups months by three: month 5 gives (5+2)/3 = 2, month 12 gives
            // 14/3 = 4.
            return (date.Month + 2) / 3;
        }

        public static int HalfYear(this DateTime date)
        {
            // Month 6 gives 11/6 = 1 and month 7 gives 12/6 = 2.
            return (date.Month + 5) / 6;
        }
    }
}
