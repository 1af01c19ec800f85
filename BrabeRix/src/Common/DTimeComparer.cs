/*
 * Gives whole days of start minus end, ignoring time of day.
 */
using System;

namespace BrabeRix.Common
{
    //时间比较
    public class DTimeComparer
    {
         public static double DtimeCompare(DateTime d_start, DateTime d_end)
        {
            return (d_start.Date - d_end.Date).TotalDays;
        }
    }
}
