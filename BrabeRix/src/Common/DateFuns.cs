/*
 * Date helpers for choosing a statistics granularity and for finding week and month bounds. Weeks
 * run Monday to Sunday, and the week-start result feeds both IsThisWeek overloads, which compare
 * the two Mondays. The month helpers return the first or last day and keep the time of day of a
 * DateTime input. The int overloads use the current year.
 */
using System;

namespace BrabeRix.Common
{
    public class DateFuns
    {
        //日期统计模式
        public static int DateStaticsFs(DateTime sdate, DateTime edate)
        {
            // TotalDays includes the time of day, so 1 is returned only for identical instants.
            // For example, Jan 20 to Feb 15 is 26 days and gives 2, and Jan 1 to Mar 1 is 59 days
            // and gives 3.
            double dmi = (edate - sdate).TotalDays;
            if (dmi < 0) return 0;
            else if (dmi == 0.0)
            {//日统计模式
                return 1;
            }
            else
            {
                if (sdate.Year == edate.Year && sdate.Month == edate.Month) return 2;//月统计模式
                else
                {
                    if (dmi <= 30) return 2;//月统计模式
                    else return 3;//年统计模式
                }
            }
        }



        // 根据输入日期计算出当周的第一天(星期一为一周的开始，若要以星期天为一周的开始应做相应的调整)
        public static DateTime CalculateFirstDateOfWeek(DateTime someDate)
        {
            // DayOfWeek counts Sunday as 0, so Sunday maps to 6. For example, Wednesday (3) gives
            // i=2 and steps back to Monday; the time of day is kept.
            int i = (int)someDate.DayOfWeek - 1;
            if (i == -1) i = 6;
            TimeSpan ts = new TimeSpan(i, 0, 0, 0);
            return someDate.Subtract(ts);
        }

        /// <summary>
        /// 计算指定时间的周末
        /// </summary>
        /// <param name="someDate"></param>
        /// <returns></returns>
        public static DateTime CalculateLastDateOfWeek(DateTime someDate)
        {
            int i = (int)someDate.DayOfWeek - 0;
            // Sunday stays put, and any other day adds 7-i, so Saturday (6) adds 1.
            if (i != 0) i = 7 - i;
            TimeSpan ts = new TimeSpan(i, 0, 0, 0);
            return someDate.Add(ts);
        }

        // 判断某天（当前时间)是否属于本周的日期
        public static bool IsThisWeek(DateTime someDate)
        {
            DateTime first = CalculateFirstDateOfWeek(someDate.Date);
            DateTime first2 = CalculateFirstDateOfWeek(DateTime.Now.Date);
            TimeSpan ts = first - first2;
            if (ts.Days < 0) ts = -ts;
            // Both values are Mondays, so the gap is a multiple of 7 and only an equal Monday
            // passes.
            if (ts.Days >= 7)
            {
                return false;
            }
            return true;
        }

        // 判断某天（当前时间)是否属于本周的日期
        public static bool IsThisWeek(DateTime someDate, DateTime dtnow)
        {
            // A week that straddles two months is split, so days of it that fall in another month
            // return false.
            if (someDate.Year != dtnow.Year || someDate.Month != dtnow.Month)
            {
                return false;
            }
            DateTime first = CalculateFirstDateOfWeek(someDate.Date);
            DateTime first2 = CalculateFirstDateOfWeek(dtnow.Date);
            TimeSpan ts = first2 - first;
            if (ts.Days < 0) ts = -ts;
            if (ts.Days >= 0 && ts.Days < 7)
            {
                return true;
            }
            return false;
        }

        //判断某天是否属于本月
        public static bool IsThisMonth(DateTime someDate, DateTime dtnow)
        {
            if (someDate.Year == dtnow.Year && someDate.Month == dtnow.Month) return true;
            return false;
        }

        #region 获得一个月的第一天和最后一天
        /// <summary>
        /// 计算指定时间月份的第一天
        /// </summary>
        /// <param name="dtDate">指定的一天</param>
        /// <returns></returns>
        public static DateTime CalculateFirstDateOfMonth(DateTime dtDate)
        {
            DateTime dt = dtDate;
            dt = dt.AddDays(-(dt.Day - 1));
            return dt;
        }

        /// <summary>
        /// 计算偶月份的第一天
        /// </summary>
        /// <param name="iMonth"></param>
        /// <returns></returns>
        public static DateTime CalculateFirstDateOfMonth(int iMonth)
        {
            // An iMonth outside 1 to 12 makes the DateTime constructor throw
            // ArgumentOutOfRangeException.
            DateTime dt = new DateTime(DateTime.Now.Year, iMonth, 1);
            dt = dt.AddDays(-(dt.Day - 1));
            return dt;
        }

        /// <summary>
        /// 计算指定时间月份的最后一天
        /// </summary>
        /// <param name="dtDate">指定的一天</param>
        /// <returns></returns>
        public static DateTime CalculateLastDateOfMonth(DateTime dtDate)
        {
            DateTime dt = dtDate;
            dt = dt.AddMonths(1);
            // AddMonths clamps to the shorter month, and stepping back by that day lands on the
            // original month's end. Jan 31 becomes Feb 28 in a non-leap year, then back 28 days to
            // Jan 31; Mar 15 becomes Apr 15, then back 15 days to Mar 31.
            dt = dt.AddDays(-(dt.Day));
            return dt;
        }

        /// <summary>
        /// 计算偶月份的最后一天
        /// </summary>
        /// <param name="iMonth"></param>
        /// <returns></returns>
        public static DateTime CalculateLastDateOfMonth(int iMonth)
        {
            DateTime dt = new DateTime(DateTime.Now.Year, iMonth, 1);
            dt = dt.AddMonths(1);
            dt = dt.AddDays(-(dt.Day));
            return dt;
        }
        #endregion
    }
}
