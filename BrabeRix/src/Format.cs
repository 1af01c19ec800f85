/*
 * Formats numbers, strings and dates as fixed text with the invariant culture, so the output does
 * not follow the machine's regional settings.
 */
using System;
using System.Globalization;

namespace BrabeRix
{
    /// <summary>
    /// 数字、字符与日期的格式化
    /// </summary>
    public class Format
    {
        /// <summary>
        /// 整数左补0到指定位数
        /// </summary>
        public static String format_int(Int64 value, int len)
        {
            // PadLeft only widens: format_int(42, 5) gives "00042", format_int(123456, 3) stays
            // "123456", and -5 with len 3 gives "0-5".
            return value.ToString(CultureInfo.InvariantCulture).PadLeft(len, '0');
        }

        /// <summary>
        /// 字符左补0到指定位数
        /// </summary>
        public static String format_str(String str, int len)
        {
            return (str ?? "").PadLeft(len, '0');
        }

        /// <summary>
        /// 按模式格式化日期：BtConst.CT_DT_FMT_19_1/CT_DT_FMT_19_2 为19位日期时间，5为日期时间参数，6为文件名，7为日期
        /// </summary>
        public static String format_datetime(DateTime dt, int mode)
        {
            // Modes 5, 6 and 7 are digit-only stamps of 17, 14 and 8 chars, where mode 5 adds
            // milliseconds. Any other mode falls back to the invariant general format.
            switch (mode)
            {
                case BrabeRix.Const.BtConst.CT_DT_FMT_19_1:
                    return dt.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture);
                case BrabeRix.Const.BtConst.CT_DT_FMT_19_2:
                    return dt.ToString("yyyy/MM/dd HH:mm:ss", CultureInfo.InvariantCulture);
                case 5:
                    return dt.ToString("yyyyMMddHHmmssfff", CultureInfo.InvariantCulture);
                case 6:
                    return dt.ToString("yyyyMMddHHmmss", CultureInfo.InvariantCulture);
                case 7:
                    return dt.ToString("yyyyMMdd", CultureInfo.InvariantCulture);
                default:
                    return dt.ToString(CultureInfo.InvariantCulture);
            }
        }
    }
}
