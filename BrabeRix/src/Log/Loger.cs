/*
 * Prefixes a message with the current time formatted by a shared constant, joins them with a
 * comma, and swallows any exception raised while writing.
 */
using System;

namespace BrabeRix.Log
{
    public class Loger
    {
        public static void logAppend(String log_file, String txt)
        {
            try
            {
                String time = Format.format_datetime(DateTime.Now, BrabeRix.Const.BtConst.CT_DT_FMT_19_2);
                IO.write_fileappen(log_file, time + "," + txt);
            }
            catch
            { }
        }
    }
}
