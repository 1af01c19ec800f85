/*
 * Measures the gap between two DateTime values. DtimeCompare1 and DatetimeCompare are signed,
 * positive when the first argument is later; the other methods pass through Duration, so swapping
 * the arguments gives the same result. The _Hours, _Minutes and _Second methods return only that
 * component of the span, not its total.
 */
using System;
namespace BrabeRix.Common
{
    public class Compare
    {
        public static double DtimeCompare1(DateTime d_start, DateTime d_end)
        {
            // Times of day are dropped first: a start at 00:01 and an end at 23:59 the day before
            // gives 1, though only two minutes apart.
            double time = (d_start.Date - d_end.Date).TotalDays;

            return time;
        }

        public static int DatetimeCompare(DateTime d_start, DateTime d_end)
        {
            // Days keeps whole days, truncating toward zero: a 36-hour gap gives 1, or -1 with the
            // arguments swapped.
            int time = (d_start - d_end).Days;

            return time;
        }
        /// <summary>
        /// 相差时间
        /// </summary>
        public static TimeSpan DtimeCompare(DateTime d_start, DateTime d_end)
        {
            TimeSpan start = new TimeSpan(d_start.Ticks);
            TimeSpan end = new TimeSpan(d_end.Ticks);
            TimeSpan span = start.Subtract(end).Duration();
            return span;
        }

        /// <summary>
        /// 相差天数
        /// </summary>
        public static int DtimeCompare_Day(DateTime d_start, DateTime d_end)
        {
            TimeSpan start = new TimeSpan(d_start.Ticks);
            TimeSpan end = new TimeSpan(d_end.Ticks);
            TimeSpan span = start.Subtract(end).Duration();
            return span.Days;
        }

        /// <summary>
        /// 相差小时
        /// </summary>
        public static int DtimeCompare_Hours(DateTime d_start, DateTime d_end)
        {
            TimeSpan start = new TimeSpan(d_start.Ticks);
            TimeSpan end = new TimeSpan(d_end.Ticks);
            TimeSpan span = start.Subtract(end).Duration();
            // Hours runs 0 to 23 and ignores whole days: a 26-hour gap gives 2, not 26.
            return span.Hours;
        }

        /// <summary>
        /// 相差分钟
        /// </summary>
        public static int DtimeCompare_Minutes(DateTime d_start, DateTime d_end)
        {
            TimeSpan start = new TimeSpan(d_start.Ticks);
            TimeSpan end = new TimeSpan(d_end.Ticks);
            TimeSpan span = start.Subtract(end).Duration();
            // A 90-minute gap gives 30 here.
            return span.Minutes;
        }

        /// <summary>
        /// 相差秒
        /// </summary>
        public static int DtimeCompare_Second(DateTime d_start, DateTime d_end)
        {
            TimeSpan start = new TimeSpan(d_start.Ticks);
            TimeSpan end = new TimeSpan(d_end.Ticks);
            TimeSpan span = start.Subtract(end).Duration();
            return span.Seconds;
        }

        /// <summary>
        /// Both strings are parsed with Convert.ToDateTime under the current culture, so text it
        /// cannot parse throws FormatException.
        /// </summary>
        private static bool CompareDate(string today, string writeDate, int n)
        {
            DateTime dtnow = Convert.ToDateTime(today);
            DateTime dtwrite = Convert.ToDateTime(writeDate);
            dtwrite = dtwrite.AddDays(n);
            // True only while today is strictly before writeDate plus n days: with n = 3, a write
            // on day 1 gives true on day 3 and false from day 4.
            if (dtnow >= dtwrite)
                return false;
            else
                return true;
        }
    }
}
