/*
 * Converts values and identifiers used across the application: dates become weekday names,
 * Sunday-based week numbers and millisecond timestamps; role bit masks become lists of single-bit
 * values and filter strings; user ids split at '@' into a student part and a domain; and fixed
 * tables map module ids, table names, titles and page names. Most conversions catch exceptions and
 * return a fallback ("", 0, -1 or a fixed date) rather than throwing, so callers must test for
 * these values. Several helpers build on each other: role2list uses get_power,
 * get_unitidlist_by_uid uses userid2udomain, and each list-packing method joins items with a
 * control character before encrypting, while its partner decrypts and then splits on the same
 * character. No state is kept between calls.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Security.Cryptography;
using System.Data;
using System.Data.SqlClient;
using System.Text.RegularExpressions;
using System.Web;

using BrabeRix.Const;
namespace BrabeRix.Common
{
    public class Converter
    {
        /// <summary>
        /// 清除html的回车和换行，用于输出js
        /// </summary>
        /// <param name="txt"></param>
        /// <returns></returns>
        public static string TextClearFh(string txt)
        {
            // Null and empty input both give "", so a caller never gets null back.
            if (txt == null || txt == "")
                return "";
            // Only CR and LF are removed, so tabs and spaces stay; for example "a\r\nb" becomes
            // "ab".
            return txt.Replace("\r", "").Replace("\n", "");
        }


        /// <summary>
        /// 获得星期几
        /// </summary>
        /// <param name="dt"></param>
        /// <returns></returns>
        public static string getdayofweek(DateTime dt)
        {
            // The array follows DayOfWeek order, with Sunday at index 0 and Saturday at index 6.
            string[] wk = { "星期日", "星期一", "星期二", "星期三", "星期四", "星期五", "星期六" };
            // ToString("d") gives the enum's numeric value as text, for example "3" for Wednesday,
            // which is parsed back into the index wk[3].
            return wk[Convert.ToInt32(dt.DayOfWeek.ToString("d"))];
        }

        /// <summary>
        /// 获得日期是一年中的第几周
        /// </summary>
        /// <param name="dt"></param>
        /// <returns></returns>
        public static Int32 getweekofyear(DateTime dt)
        {
            // DayOfYear is 1-based, so 1 January gives 1.
            int dayofyear = dt.DayOfYear;     //返回当前日期为当前年份中的第几天

            DateTime fdateofyear = new DateTime(dt.Year, 1, 1);  //声明为一级周的开始时间
            //算出当前时间和和开始时间共过了几天
            //再加上一级周的开始时间为星期几,减去当前时间为星期几:共过了几周，加1是因为 弹性时间为第一周： 
            int yweek = ((dayofyear + (int)fdateofyear.DayOfWeek - (int)dt.DayOfWeek) / 7) + 1;

            return yweek;
        }

        /// <summary>
        /// Returns the 1-based number of the Sunday-based week that holds dnow, counted from the
        /// week that holds sdate. When dnow is in an earlier year the result is 0. When dnow falls
        /// earlier in the same year the result is zero or negative.
        /// </summary>
        public static Int32 getschtermweek(DateTime sdate,DateTime dnow)
        { 
            if ( dnow.Year < sdate.Year)
            {
                return 0;
            }
            else if (dnow.Year == sdate.Year)
            {
                // In the same year the result is the difference in week numbers plus one, so a
                // date in the start week gives 1.
                int syweek = getweekofyear(sdate);
                int dyweek = getweekofyear(dnow);
                int dif = dyweek - syweek + 1;

                return dif;
            }
            else
            {
                // Gets 31 December of the year before dnow, which is the last day counted in the
                // old year.
                DateTime ndate = new DateTime(dnow.Year, 1, 1);
                ndate=ndate.AddDays(-1);

                int syweek = getweekofyear(sdate);
                int edweek = getweekofyear(ndate);

                int ndweek = getweekofyear(dnow);

                // Counts the weeks from sdate's week to the last week of the old year, then adds
                // dnow's week number in the new year.
                int dif = edweek - syweek + 1+ndweek;
                // If 31 December is not a Saturday, the last week of the old year is the same week
                // as week 1 of the new year, and it would be counted twice. Example: sdate in week
                // 50, 31 December a Wednesday in week 53, dnow in week 2 gives 53-50+1+2 = 6, and
                // the subtraction makes it 5.
                if (ndate.DayOfWeek != DayOfWeek.Saturday)
                {
                    dif = dif - 1;
                }
                return dif;
            }
        }

        /// <summary>
        /// 取得数据行列表，转成DataTable
        /// </summary>
        /// <param name="rlist"></param>
        /// <returns></returns>
        public static DataTable rowlist2datatable(List<DataRow> rlist)
        {
            // Returns null for a null list and for any exception. CopyToDataTable throws on an
            // empty sequence, so an empty list also gives null.
            try
            {
                if (rlist == null)
                    return null;
                return rlist.CopyToDataTable();
            }
            catch (Exception)
            {
                return null;
            }
        }



        #region =======角色转换，数据============

        /// <summary>
        /// The enum goes through to_long_0, so any conversion failure gives 0 instead of an
        /// exception.
        /// </summary>
        public static long to_roleid(Enum_UserRoles urole)
        {
            return to_long_0(urole);
        }

        //创建对应权值
        public static Enum_UserRoles to_roleenum(long roleid)
        {
            // This is a plain cast with no check that the value is a defined member, so values
            // with several bits set come through unchanged.
            return (Enum_UserRoles)roleid;
        }

        /// <summary>
        /// Returns the value that has only bit (wei-1) set: wei 1 gives 1, wei 3 gives 4, and any
        /// wei below 1 gives 0.
        /// </summary>
        public static long get_power(int wei)
        {
            if (wei < 1)
                return 0;
            long power = 1;
            power <<= wei - 1;
            return power;
        }

        //权值转list
        public static List<long> role2list(long roleid)
        {
            // The list is empty for roleid 0 or any negative roleid.
            List<long> rlist = new List<long>();
            if (roleid < 1)
                return rlist;
            // The bit count is the number of binary digits; for example 13 is "1101", so positions
            // 1 to 4 are checked.
            int bitcount = Convert.ToString(roleid, 2).Length;
            for (int i = 1; i <= bitcount; i++)
            {
                // For each position that PowerChecker.had_power accepts, the single-bit value from
                // get_power is added. The list therefore runs from low bits to high bits.
                if (Power.PowerChecker.had_power(roleid, i))
                    rlist.Add(get_power(i));
            }
            return rlist;
        }

        /// <summary>
        /// Returns "" for an empty list; otherwise the values are joined in list order. A null list
        /// throws.
        /// </summary>
        public static string rolelist2str(List<long> rolelist, string separator)
        {
            if (rolelist.Count < 1)
                return "";
            return string.Join(separator, rolelist.ToArray());
        }

        /// <summary>
        /// With no roles the result is only the menu-type token. Otherwise the role values follow,
        /// comma-joined and closed with ")". The course id is appended only when menutype is 2, and
        /// sql_str doubles its single quotes first.
        /// </summary>
        public static string rolelist2where(int menutype, List<long> rolelist, string cid)
        {
            if (rolelist.Count < 1)
                return "[menu_filter]" + menutype;
            string where = "[menu_filter]" + menutype + "[role_filter]" + string.Join(",", rolelist.ToArray()) + ")";
            if (menutype == 2)
                where = where + "[course_filter]" + sql_str(cid) + "[filter_end]";
            return where;
        }
        #endregion


        #region ================从课程下的单元域=======

        /// <summary>
        /// Scans the rows in order and returns the first row whose course column, trimmed at the
        /// end by to_str, equals cid exactly. Returns null when there is no match or the table is
        /// null.
        /// </summary>
        public static DataRow get_courseInAllCoursedt(DataTable allcoursedt, string cid)
        {
            if (allcoursedt == null)
                return null;
            foreach (DataRow dr in allcoursedt.Rows)
            {
                string t_cid = to_str(dr["[course_id_column]"]);
                if (t_cid == cid)
                    return dr;
            }
            return null;
        }

        /**
         * 通过数据表和单元域名，返回属于此域名的所有单元ID
         * */
        public static List<string> get_unitidlist(DataTable unitdt, string unitdomain)
        {
            // Keeps table order and any duplicates. Rows are matched on the end-trimmed UnitDomain
            // text.
            List<string> rlist = new List<string>();
            if (unitdt == null)
                return rlist;
            foreach (DataRow dr in unitdt.Rows)
            {
                string t_domain = to_str(dr["UnitDomain"]);
                string t_unitid = to_str(dr["UnitId"]);
                if (unitdomain == t_domain)
                    rlist.Add(t_unitid);
            }

            return rlist;
        }

        public static List<string> get_unitidlist_by_uid(DataTable unitdt, string userid)
        {
            // The domain is the part after a single '@'. An id without exactly one '@' gives ""
            // and so an empty list. A null userid throws from Split.
            string udomain=userid2udomain(userid);
            if (udomain == null || udomain.Length<1)
                return new List<string>();
            return get_unitidlist(unitdt,udomain);
        }


        #endregion

        #region ============由课程ID获得CTYPE=============

        /// <summary>
        /// Exactly three course id strings map to 1, and every other value, including null, maps to
        /// 0.
        /// </summary>
        public static int courseid2ctype(string cid)
        {
            switch (cid)
            {
                case "10":
                case "16":
                case "41":

                    return 1;
                default:
                    return 0;
            }
        }


        #endregion

        #region ============生成作业Comitid=============

        /// <summary>
        /// The id is the student part of uid, followed by the local clock's year, month, day, hour,
        /// minute, second and millisecond. Each field goes through Format.format_int with the width
        /// given in the call. Two calls for the same user within the same millisecond produce the
        /// same id.
        /// </summary>
        public static string MakeComid(string uid)
        {
            string comid="";
            DateTime dtnow = DateTime.Now;
            string studid = userid2studid(uid);
            comid = studid
                + Format.format_int(dtnow.Year, 4)
                + Format.format_int(dtnow.Month, 2)
                + Format.format_int(dtnow.Day, 2)
                + Format.format_int(dtnow.Hour, 2)
                + Format.format_int(dtnow.Minute, 2)
                + Format.format_int(dtnow.Second, 2)
                + Format.format_int(dtnow.Millisecond, 7);

            return comid;
        }


        #endregion
        #region ============传入stype的类型=============

        /// <summary>
        /// Matching is exact and case-sensitive, so "DOC" or ".doc" gives 0.
        /// </summary>
        public static int stype2style(string stype)
        {
            switch (stype)
            {
                case "doc":
                case "docx":
                case "ppt":
                case "pptx":
                case "xls":
                case "xlsx":
                    return 1;
                default:
                    return 0;
            }
        }

        #endregion

        #region ============返回test_typeid=============
        /// <summary>
        /// This is the reverse of ttype2typeid for the same five pairs. Any other id gives "".
        /// </summary>
        public static string ttypeid2type(int test_typeid)
        {
            switch (test_typeid)
            {
                case 2:
                    return "tk";
                case 101:
                    return "zj1";
                case 102:
                    return "zj2";
                case 110:
                    return "od1";
                case 111:
                    return "od2";
                default:
                    return "";
            }
        }
        #endregion

        #region ============返回test_type=============


        /// <summary>
        /// Unknown or null codes give -1, which no listed code uses.
        /// </summary>
        public static int ttype2typeid(string test_type)
        {
            switch (test_type)
            {
                case "tk":
                    return 2;
                case "zj1":
                    return 101;
                case "zj2":
                    return 102;
                case "od1":
                    return 110;
                case "od2":
                    return 111;
                default:
                    return -1;
            }
        }

        #endregion

        #region ============课程ctype对应title=============

        /// <summary>
        /// Every id outside 1 to 4, including 0 and negative values, gets the default title.
        /// </summary>
        public static string ctypeid2title(int ctypeid)
        {
            switch (ctypeid)
            {
                case 1:
                    return "教学知识点";
                case 2:
                    return "英语知识点";
                case 3:
                    return "知识技能库";
                case 4:
                    return "高中知识点";
                default:
                    return "空间知识点";
            }
        }
        #endregion

        #region ============数据转换============

        //日期转13位时间戳
        public static Int64 ConvertDateTimeToInt(System.DateTime time)
        {
            // The epoch, midnight 1 January 1970, is treated as UTC and shifted to local time. The
            // difference from a local time is therefore milliseconds since the Unix epoch.
            DateTime startTime = TimeZone.CurrentTimeZone.ToLocalTime(new System.DateTime(1970, 1, 1, 0, 0, 0, 0));
            // One tick is 100 ns, so dividing by 10000 gives whole milliseconds and drops the
            // remainder. Example: one second after the epoch is 10,000,000 ticks, which gives
            // 1000.
            long t = (time.Ticks - startTime.Ticks) / 10000;            //除10000调整为13位
            return t;
        }


        public static string str2html(string txt)
        {
            // CR characters are dropped before splitting on LF, so "a\r\nb" becomes
            // "<p>a</p><p>b</p>". Each line loses only its trailing whitespace, and "" gives
            // "<p></p>". A null txt throws.
            string[] ls = txt.Replace("\r", "").Split('\n');
            string s = "";
            foreach (string k in ls)
            {
                s += "<p>" + to_str(k) + "</p>";
            }
            return s;
        }

        /// <summary>
        /// 时间戳转为C#格式时间
        /// </summary>
        /// <param name="timeStamp">tick：至1970起的秒数*10000000</param>
        /// <returns></returns>
        public static DateTime ConvertStringToDateTime(string timeStamp)
        {
            DateTime dtStart = TimeZone.CurrentTimeZone.ToLocalTime(new System.DateTime(1970, 1, 1));
            // Appending four zeros multiplies the numeric text by 10000, which turns milliseconds
            // into ticks. For example "1000" becomes 10,000,000 ticks, or one second, which is the
            // reverse of ConvertDateTimeToInt. A null value becomes "0000", which is the epoch
            // itself, and non-numeric text throws.
            long lTime = long.Parse(timeStamp + "0000");
            TimeSpan toNow = new TimeSpan(lTime);
            return dtStart.Add(toNow);
        }


        public static string userid2studid(string uid)
        {
            // The part before '@' is used only when there is exactly one '@'. Otherwise the whole
            // uid is returned, so "a@b@c" comes back unchanged. A null uid throws.
            string[] ss = uid.Split('@');
            if (ss.Length == 2)
                return ss[0];
            return uid;
        }

        public static string userid2udomain(string uid)
        {
            // This is the counterpart of userid2studid. It returns "" unless the id has exactly
            // one '@'.
            string[] ss = uid.Split('@');
            if (ss.Length == 2)
                return ss[1];
            return "";
        }

        //1 公共用户
        //2 教师用户
        //3 学生用户
        public static int to_roletype(long roleid)
        {
            // The checks run in order, so a role with both the student and the teacher bit gives
            // 3. Any other positive roleid gives 1, and zero or a negative value gives 0.
            if (Power.PowerChecker.had_power(roleid, Enum_UserRoles.Stud))
                return 3;
            if (Power.PowerChecker.had_power(roleid, Enum_UserRoles.Teacher))
                return 2;
            if (roleid > 0)
                return 1;
            return 0;
        }


        public static string lmguid2nodeid(string lmguid)
        {
            // Input shorter than 10 characters gives "", and input of exactly 10 characters also
            // ends as "". A null lmguid throws.
            if (lmguid.Length < 10)
                return "";
            // Removes the first ten characters, despite the inline remark.
            string t_s = lmguid.Substring(10, lmguid.Length - 10); //去后10位
            for (int i = 0; i < t_s.Length; i++)  //去前0位
            {
                string yss = t_s.Substring(i, 1);
                // to_int_0 returns 0 for '0' and for any non-digit, so the scan skips leading
                // zeros and letters until it reaches a digit from 1 to 9.
                if (to_int_0(yss) > 0)
                {
                    string result = t_s.Substring(i, t_s.Length - i);
                    // An odd length is padded with one leading zero. Example: "ABCDEFGHIJ000305"
                    // leaves "000305", the scan stops at "305", and the result is "0305".
                    if (result.Length % 2 == 1)
                        result = "0" + result;
                    return result;
                }
            }

            // Reached only when no digit from 1 to 9 is found, for example an all-zero tail, which
            // is returned as it is.
            return t_s;
        }


        public static string lmguid2rootid(string lmguid)
        {
            string nodeid = lmguid2nodeid(lmguid);
            // Returns the first two characters of the node id, so "0305" gives "03". Shorter ids
            // are returned whole.
            if (nodeid.Length > 2)
                return nodeid.Substring(0, 2);
            return nodeid;
        }


        public static string make_lmguid(string cid, long lmid, string nodeid)
        {
            // The parts are joined with no separator. Splitting the id back apart therefore
            // depends on the widths that Format.format_int and Format.format_str produce.
            string guid = cid + Format.format_int(lmid, 4) +  Format.format_str(nodeid, 16);
            return guid;
        }

        public static string make_lmguid(string unitid, string cid, long lmid, string nodeid, string userid)
        {
            // Unlike the three-argument overload, this adds the unit id in front, passes 10 rather
            // than 16 as the node id width, and adds "_" plus the user id at the end.
            string guid = unitid + cid + Format.format_int(lmid, 4) + Format.format_str(nodeid, 10) + "_" + userid;

            return guid;
        }


        #endregion

        #region ==========加解密======================

        public static string to_str_encode_base64(string txt)
        {
            try
            {
                if (txt == null || txt.Length < 1)
                    return "";
                // Encoding.Default depends on the runtime's default encoding. Non-ASCII text must
                // be decoded by to_str_decode_base64 under the same default to come back intact.
                Byte[] b = System.Text.Encoding.Default.GetBytes(txt);
                return Convert.ToBase64String(b);
            }
            catch
            {
                return "";
            }
        }

        public static string to_str_decode_base64(string txt)
        {
            try
            {
                if (txt == null)
                    return "";
                // Surrounding whitespace is trimmed before decoding. Text that is not valid Base64
                // is caught and gives "".
                string str = txt.Trim();
                if (str.Length < 1)
                    return "";
                Byte[] b = Convert.FromBase64String(str);
                return System.Text.Encoding.Default.GetString(b);
            }
            catch
            {
                return "";
            }
        }

        //通用 parsePa函数
        public static string to_str_encode_other(object obj)
        {
            try
            {
                // Convert.ToString(null) gives "", and trailing whitespace is trimmed before
                // encryption. Any exception from the encoder gives "". Only to_str_decode_other,
                // which uses the same key, reverses this.
                return BrabeRix.Encode.Des.EncodeDES("<des-key-other>", Convert.ToString(obj).TrimEnd());
            }
            catch
            {
                return "";
            }
        }

        public static string to_str_decode_other(object obj)
        {
            try
            {
                // Ciphertext made with another method's key must not be passed here. A decoder
                // failure gives "" rather than an exception.
                return BrabeRix.Encode.Des.DecodeDES("<des-key-other>", Convert.ToString(obj).TrimEnd());
            }
            catch
            {
                return "";
            }
        }


        public static string to_str_encode_st50(object obj)
        {
            try
            {
                // This pair uses its own key, so its output must be decoded by to_str_decode_st50.
                return BrabeRix.Encode.Des.EncodeDES("<des-key-st50>", Convert.ToString(obj).TrimEnd());
            }
            catch
            {
                return "";
            }
        }

        public static string to_str_decode_st50(object obj)
        {
            try
            {
                // Reverses to_str_encode_st50 and gives "" on any failure.
                return BrabeRix.Encode.Des.DecodeDES("<des-key-st50>", Convert.ToString(obj).TrimEnd());
            }
            catch
            {
                return "";
            }
        }



        //通用 加解密,用API测试
        public static string to_str_encodebase64_db(string content)
        {
            string str = "";
            // UTF-8 is used here instead of Encoding.Default. Non-ASCII text therefore differs
            // from the output of to_str_encode_base64. GetBytes runs outside the try, so a null
            // content throws.
            Byte[] b = System.Text.UTF8Encoding.UTF8.GetBytes(content);

            try
            {
                str = Convert.ToBase64String(b);
            }
            catch
            {
                str = "";
            }
            return str;
        }

        public static string to_str_decodebase64_db(string content)
        {
            string str = "";
            // Decoding runs outside the try, so invalid Base64 throws to the caller instead of
            // giving "".
            Byte[] b = Convert.FromBase64String(content);
            try
            {
                str = System.Text.UTF8Encoding.UTF8.GetString(b);
            }
            catch
            {
                str = "";
            }
            return str;
        }
        public static string to_str_encode_db(object obj)
        {
            try
            {
                // This pair goes through DesJs rather than Des. Its output is decoded by
                // to_str_decode_db, and it is used by to_datatxt.
                return BrabeRix.Encode.DesJs.DesEncode("<desjs-key-db>", Convert.ToString(obj).TrimEnd());
            }
            catch
            {
                return "";
            }
        }

        public static string to_str_decode_db(object obj)
        {
            try
            {
                // Reverses to_str_encode_db and gives "" on failure. to_datalist relies on this.
                return BrabeRix.Encode.DesJs.DesDecode("<desjs-key-db>", Convert.ToString(obj).TrimEnd());
            }
            catch
            {
                return "";
            }
        }

        public static string to_str_zfburl_pageencode(object obj)
        {
            try
            {
                // The key text is the same as in to_str_encode_zspa, but this call goes through
                // DesJs.DesEncode, while that method uses Des.EncodeDES.
                return BrabeRix.Encode.DesJs.DesEncode("<des-key-zspa>", Convert.ToString(obj).TrimEnd());

            }
            catch
            {
                return "";
            }
        }

        public static string to_str_zfburl_pagedecode(object obj)
        {
            try
            {
                // Reverses to_str_zfburl_pageencode through DesJs with the same key.
                return BrabeRix.Encode.DesJs.DesDecode("<des-key-zspa>", Convert.ToString(obj).TrimEnd());

            }
            catch
            {
                return "";
            }
        }

        public static string to_str_url_pageencode(string param)
        {
            // HttpUtility.UrlEncode turns spaces into '+' and percent-encodes reserved characters.
            // to_str_url_pagedecode reverses it.
            return HttpUtility.UrlEncode(param);
        }
        public static string to_str_url_pagedecode(string param)
        {
            return HttpUtility.UrlDecode(param);
        }


        //通用 加解密,用于前端加解密和验证
        public static string to_str_encode_frm(object obj)
        {
            try
            {
                // Used by to_linkpa; its output is read back by to_str_decode_frm.
                return BrabeRix.Encode.DesJs.DesEncode("<desjs-key-frm>", Convert.ToString(obj).TrimEnd());
            }
            catch
            {
                return "";
            }
        }

        public static string to_str_decode_frm(object obj)
        {
            try
            {
                // Used by to_palist. A failure gives "", which to_palist turns into an empty list.
                return BrabeRix.Encode.DesJs.DesDecode("<desjs-key-frm>", Convert.ToString(obj).TrimEnd());
            }
            catch
            {
                return "";
            }
        }

        public static string to_str_encode_md5(object obj)
        {
            try
            {
                string txt = to_str(obj);

                // Empty or whitespace-only input returns "" without calling the encoder.
                if (txt == "" )
                    return "";
                // A key is passed together with the text, and to_str_decode_md5 calls MD5Decrypt
                // with the same key.
                return BrabeRix.Encode.Md5.MD5Encrypt(txt, "<md5-key>");

            }
            catch
            {
                return "";
            }
        }


        public static string to_str_decode_md5(object obj)
        {
            try
            {
                string txt = to_str(obj);
                if (txt == "")
                    return "";
                // Reverses to_str_encode_md5 with the same key and gives "" on any failure.
                return BrabeRix.Encode.Md5.MD5Decrypt(txt, "<md5-key>");

            }
            catch
            {
                return "";
            }
        }

        public static string to_str_encode_md5pw(object obj)
        {
            try
            {
                string txt = to_str(obj);
                if (txt == "")
                    return "";
                // Unlike to_str_encode_md5, this passes no key, only the text and the argument 32.
                return BrabeRix.Encode.Md5.md5(txt, 32);

            }
            catch
            {
                return "";
            }
        }




        //通用 parsePa函数
        public static string to_str_encode_page(object obj)
        {
            try
            {
                // The page key is separate, so only to_str_decode_page reverses this.
                return BrabeRix.Encode.Des.EncodeDES("<des-key-page>", Convert.ToString(obj).TrimEnd());
            }
            catch
            {
                return "";
            }
        }

        public static string to_str_decode_page(object obj)
        {
            try
            {
                return BrabeRix.Encode.Des.DecodeDES("<des-key-page>", Convert.ToString(obj).TrimEnd());
            }
            catch
            {
                return "";
            }
        }


        //通用 加解密,用API测试
        public static string to_str_encodebase64(string content)
        {
            string str = "";
            // The body is the same as to_str_encodebase64_db. A null content throws before the
            // try.
            Byte[] b = System.Text.UTF8Encoding.UTF8.GetBytes(content);

            try
            {
                str = Convert.ToBase64String(b);
            }
            catch
            {
                str = "";
            }
            return str;
        }

        public static string to_str_decodebase64(string content)
        {
            string str = "";
            // As in to_str_decodebase64_db, invalid Base64 throws here because decoding is outside
            // the try.
            Byte[] b = Convert.FromBase64String(content);
            try
            {
                str = System.Text.UTF8Encoding.UTF8.GetString(b);
            }
            catch
            {
                str = "";
            }
            return str;
        }




        public static string to_str_encode_lin(object obj)
        {
            try
            {
                // Uses the same key and call as to_str_encode_linclienturl, so the two produce
                // interchangeable output.
                return BrabeRix.Encode.Des.EncodeDES("<des-key-lin>", Convert.ToString(obj).TrimEnd());
            }
            catch
            {
                return "";
            }
        }

        public static string to_str_decode_lin(object obj)
        {
            try
            {
                return BrabeRix.Encode.Des.DecodeDES("<des-key-lin>", Convert.ToString(obj).TrimEnd());
            }
            catch
            {
                return "";
            }
        }


        public static string to_str_encode_linclienturl(object obj)
        {
            try
            {
                // Matches to_str_encode_lin exactly, so either decoder in that pair can read the
                // result.
                return BrabeRix.Encode.Des.EncodeDES("<des-key-lin>", Convert.ToString(obj).TrimEnd());
            }
            catch
            {
                return "";
            }
        }

        public static string to_str_decode_linclienturl(object obj)
        {
            try
            {
                return BrabeRix.Encode.Des.DecodeDES("<des-key-lin>", Convert.ToString(obj).TrimEnd());
            }
            catch
            {
                return "";
            }
        }




        public static string to_str_encode_linclient(object obj)
        {
            try
            {
                // The linclient key is separate from the lin key. Text from the lin pair therefore
                // needs the lin decoders.
                return BrabeRix.Encode.Des.EncodeDES("<des-key-linclient>", Convert.ToString(obj).TrimEnd());
            }
            catch
            {
                return "";
            }
        }

        public static string to_str_decode_linclient(object obj)
        {
            try
            {
                return BrabeRix.Encode.Des.DecodeDES("<des-key-linclient>", Convert.ToString(obj).TrimEnd());
            }
            catch
            {
                return "";
            }
        }


        public static string to_str_encode_zspa(object obj)
        {
            try
            {
                // to_str_decode_zscheck uses the zscheck key, not this zspa key.
                return BrabeRix.Encode.Des.EncodeDES("<des-key-zspa>", Convert.ToString(obj).TrimEnd());
            }
            catch
            {
                return "";
            }
        }
        public static string to_str_decode_zscheck(object obj)
        {
            try
            {
                // Decodes with the zscheck key through Des.DecodeDES and gives "" on any failure.
                return BrabeRix.Encode.Des.DecodeDES("<des-key-zscheck>", Convert.ToString(obj).TrimEnd());
            }
            catch
            {
                return "";
            }
        }

        //数据中心PA加解密

        public static string to_str_encode_datacenter(object obj)
        {
            try
            {
                // Uses the EncodeDESJava variant rather than EncodeDES. Only
                // to_str_decode_datacenter reverses it.
                return BrabeRix.Encode.Des.EncodeDESJava("<des-key-datacenter>", Convert.ToString(obj).TrimEnd());
            }
            catch
            {
                return "";
            }
        }
        public static string to_str_decode_datacenter(object obj)
        {
            try
            {
                // Reverses to_str_encode_datacenter. init_datacenterlist relies on the "" it
                // returns on failure.
                return BrabeRix.Encode.Des.DecodeDESJava("<des-key-datacenter>", Convert.ToString(obj).TrimEnd());
            }
            catch
            {
                return "";
            }
        }

        //生成老平台pa
        public static string to_linkpa(List<string> palist)
        {
            if (palist.Count > 0)
            {
                string tttpa = "";
                int idx = 0;
                foreach (string k in palist)
                {
                    idx = idx + 1;
                    if (idx == 1)
                        tttpa = k;
                    else tttpa = tttpa + ((char)1).ToString() + k;
                }
                string str_pa = to_str_encode_frm(tttpa);
                return str_pa;
            }
            else
            {
                return "";
            }

        }

        public static List<string> to_palist(string param)
        {
            List<string> lst = new List<string>();
            // Decrypting with the frm key reverses to_linkpa. A list holding only "" is read back
            // as an empty list, because an empty decrypted string returns early.
            string para = to_str_decode_frm(param);
            if (para == null || para.Length < 1)
                return lst;
            // Splits on the same U+0001 separator that to_linkpa inserts, so the items come back
            // in their original order.
            string[] ps = para.Split((char)1);
            foreach (string k in ps)
            {
                lst.Add(k);
            }

            return lst;
        }


        //生成老平台pa
        public static string init_datacenterpa(List<string> palist)
        {
            // Works like to_linkpa but uses U+0004 as the separator and the datacenter encoder.
            // Its partner is init_datacenterlist.
            if (palist.Count > 0)
            {
                string tttpa = "";
                int idx = 0;
                foreach (string k in palist)
                {
                    idx = idx + 1;
                    if (idx == 1)
                        tttpa = k;
                    else tttpa = tttpa + ((char)4).ToString() + k;
                }
                string str_pa = to_str_encode_datacenter(tttpa);
                return str_pa;
            }
            else
            {
                return "";
            }

        }

        public static List<string> init_datacenterlist(string param)
        {
            List<string> lst = new List<string>();
            // Any decryption failure gives "" and therefore an empty list.
            string para = to_str_decode_datacenter(param);
            if (para == null || para.Length < 1)
                return lst;
            // The separator must match the U+0004 used by init_datacenterpa.
            string[] ps = para.Split((char)4);
            foreach (string k in ps)
            {
                lst.Add(k);
            }

            return lst;
        }








        //生成老平台pa
        public static string to_datatxt(List<string> palist)
        {
            // Works like to_linkpa with U+0001 as the separator, but encrypts with the db key.
            // to_datalist reverses it.
            if (palist.Count > 0)
            {
                string tttpa = "";
                int idx = 0;
                foreach (string k in palist)
                {
                    idx = idx + 1;
                    if (idx == 1)
                        tttpa = k;
                    else tttpa = tttpa + ((char)1).ToString() + k;
                }
                string str_pa = to_str_encode_db(tttpa);
                return str_pa;
            }
            else
            {
                return "";
            }
        }

        public static string to_strxml(object obj)
        {
            try
            {
                // A null obj throws here, and the catch turns that into "".
                string str = obj.ToString();
                str = HttpUtility.HtmlEncode(str);
                // After HTML-encoding, any literal "&#8203;" sequence is removed from the result.
                str = str.Replace("&#8203;", "");

                return str;
            }
            catch
            {
                return "";
            }
        }
        ///还原列表
        public static List<string> to_datalist(string param)
        {
            List<string> lst = new List<string>();
            // Reverses to_datatxt: the text is decrypted with the db key and split on U+0001. A
            // failure gives an empty list.
            string para = to_str_decode_db(param);
            if (para == null || para.Length < 1)
                return lst;
            string[] ps = para.Split((char)1);
            foreach (string k in ps)
            {
                lst.Add(k);
            }

            return lst;
        }

        #endregion


        #region ==========类型转换======================


        //彻底删除空格
        public static string clear_empty(object obj)
        {
            try
            {
                // Only ASCII spaces are removed everywhere. Tabs and newlines inside the text
                // stay, while the two trims strip other leading and trailing whitespace.
                return Convert.ToString(obj).Replace(" ", "").TrimEnd().TrimStart();
            }
            catch
            {
                return "";
            }
        }


        //分析txt标签
        public static string to_strtxt(object obj)
        {
            try
            {
                // The text is trimmed at the end, then passed to StringFilter.FilterScript, then
                // to FilterBadWords with the "|" argument. A null obj becomes "".
                string str = Convert.ToString(obj).TrimEnd();
                str = StringFilter.FilterScript(str);
                str = StringFilter.FilterBadWords("|",str);
                return str;
            }
            catch
            {
                return "";
            }
        }
        public static string to_stritem(object obj)
        {
            try
            {
                string str = Convert.ToString(obj).TrimEnd();

                // The lazy pattern removes everything from each '<' to the next '>', across line
                // breaks, so "a<b>c</b>" becomes "ac". A '<' with no closing '>' stays.
                str = Regex.Replace(str, @"<.*?>", "", RegexOptions.IgnoreCase | RegexOptions.Singleline);
                // The bad-word filter runs after tag removal, with the pattern argument ",|'".
                str = StringFilter.FilterBadWords(@",|'", str); //如何存在,等不允许的值必须转化
                return str;
            }
            catch
            {
                return "";
            }
        }

        //需处理特殊符号的字符串
        public static string to_str(object obj)
        {
            try
            {
                // Null, DBNull and any value whose text is empty give "". Only trailing whitespace
                // is trimmed, so leading spaces stay.
                if (obj == null)
                    return "";
                if (obj.ToString() == "")
                    return "";
                string str = Convert.ToString(obj).TrimEnd();
                return str;

            }
            catch
            {
                return "";
            }
        }


        public static string to_strTAll(object obj)
        {
            try
            {
                // Trims both ends, unlike to_str, which keeps leading whitespace.
                string str = Convert.ToString(obj).TrimEnd().TrimStart();
                return str;
            }
            catch
            {
                return "";
            }
        }

        public static int to_int(object obj)
        {

            try
            {
                // -1 marks null, empty or unconvertible input, so a real -1 cannot be told apart
                // from a failure. The text "12.5" fails and gives -1, while a double 12.5 is
                // rounded by Convert to 12.
                if (obj == null)
                    return -1;
                if (obj.ToString() == "")
                    return -1;
                return Convert.ToInt32(obj);
            }
            catch
            {
                return -1;
            }
        }



        //为了兼容老代码
        public static int to_int_0(object obj)
        {
            try
            {
                // Same as to_int but with 0 as the fallback. lmguid2nodeid depends on this when it
                // treats non-digits as 0.
                if (obj == null)
                    return 0;
                if (obj.ToString() == "")
                    return 0;
                return Convert.ToInt32(obj);
            }
            catch
            {
                return 0;
            }
        }
        public static int to_int_1(object obj)
        {
            try
            {
                // Same behaviour and fallback as to_int.
                if (obj == null)
                    return -1;
                if (obj.ToString() == "")
                    return -1;
                return Convert.ToInt32(obj);
            }
            catch
            {
                return -1;
            }
        }


        public static long to_long(object obj)
        {
            try
            {
                // -1 is the fallback for null, empty, non-numeric or out-of-range input.
                if (obj == null)
                    return -1;
                if (obj.ToString() == "")
                    return -1;
                return Convert.ToInt64(obj);
            }
            catch
            {
                return -1;
            }
        }

        //从收机构转换过来的
        public static long to_long_0(object obj)
        {
            try
            {
                // Returns 0 on any failure, and to_roleid relies on this for enum values.
                if (obj == null)
                    return 0;
                if (obj.ToString() == "")
                    return 0;
                return Convert.ToInt64(obj);
            }
            catch
            {
                return 0;
            }
        }
        public static UInt16 to_uint16_0(object obj)
        {
            try
            {
                // Negative values or values above 65535 overflow in Convert and give 0, so "-1"
                // and 70000 both give 0.
                if (obj == null)
                    return 0;
                if (obj.ToString() == "")
                    return 0;
                return Convert.ToUInt16(obj);
            }
            catch
            {
                return 0;
            }
        }
        public static UInt32 to_uint32_0(object obj)
        {
            try
            {
                // As with to_uint16_0, negative or too-large input is caught and gives 0.
                if (obj == null)
                    return 0;
                if (obj.ToString() == "")
                    return 0;
                return Convert.ToUInt32(obj);
            }
            catch
            {
                return 0;
            }
        }
        public static UInt64 to_uint64_0(object obj)
        {
            try
            {
                // Negative input such as "-5" throws inside Convert and comes back as 0.
                if (obj == null)
                    return 0;
                if (obj.ToString() == "")
                    return 0;
                return Convert.ToUInt64(obj);
            }
            catch
            {
                return 0;
            }
        }

        public static Int16 to_int16_0(object obj)
        {
            try
            {
                // Values outside the Int16 range, such as 40000, give 0.
                if (obj == null)
                    return 0;
                if (obj.ToString() == "")
                    return 0;
                return Convert.ToInt16(obj);
            }
            catch
            {
                return 0;
            }
        }

        public static Int32 to_int32_0(object obj)
        {
            try
            {
                // Same result as to_int_0, including 0 for DBNull.
                if (obj == null)
                    return 0;
                if (obj.ToString() == "")
                    return 0;
                return Convert.ToInt32(obj);
            }
            catch
            {
                return 0;
            }
        }

        public static Int64 to_int64_0(object obj)
        {
            try
            {
                // Same result as to_long_0.
                if (obj == null)
                    return 0;
                if (obj.ToString() == "")
                    return 0;
                return Convert.ToInt64(obj);
            }
            catch
            {
                return 0;
            }
        }


        public static bool to_bool(object obj)
        {
            try
            {
                // String input must be "True" or "False" in any letter case; "1" as text throws
                // and gives false. A numeric 1 converts to true.
                if (obj == null)
                    return false;
                if (obj.ToString() == "")
                    return false;
                return Convert.ToBoolean(obj);
            }
            catch
            {
                return false;
            }
        }


        public static DateTime to_dtime(object obj)
        {
            try
            {
                // The fallback date text is parsed by Convert with the current culture.
                if (obj == null)
                    return Convert.ToDateTime("1970-01-01 00:00:00");
                if (obj.ToString() == "")
                    return Convert.ToDateTime("1970-01-01 00:00:00");
                DateTime dt = Convert.ToDateTime(obj);
                // Parsed dates before year 1001, including DateTime.MinValue, are replaced by the
                // 1970 fallback.
                if (dt.Year < 1001)
                    dt = Convert.ToDateTime("1970-01-01 00:00:00");
                return dt;
            }
            catch
            {
                return Convert.ToDateTime("1970-01-01 00:00:00");
            }
        }

        public static DateTime to_dtime1800(object obj)
        {
            try
            {
                // Same as to_dtime, but null, empty, unparsable and pre-1001 dates all map to
                // 1800-01-01.
                if (obj == null)
                    return Convert.ToDateTime("1800-01-01 00:00:00");
                if (obj.ToString() == "")
                    return Convert.ToDateTime("1800-01-01 00:00:00");
                DateTime dt = Convert.ToDateTime(obj);
                if (dt.Year < 1001)
                    dt = Convert.ToDateTime("1800-01-01 00:00:00");
                return dt;
            }
            catch
            {
                return Convert.ToDateTime("1800-01-01 00:00:00");
            }
        }


        public static float to_float(object obj)
        {
            try
            {
                // -1 is the fallback, so a real -1 cannot be told apart from a failure.
                if (obj == null)
                    return -1;
                if (obj.ToString() == "")
                    return -1;
                return Convert.ToSingle(obj);
            }
            catch
            {
                return -1;
            }
        }


        public static float to_float_0(object obj)
        {
            try
            {
                // Same as to_float, with 0 as the fallback.
                if (obj == null)
                    return 0;
                if (obj.ToString() == "")
                    return 0;
                return Convert.ToSingle(obj);
            }
            catch
            {
                return 0;
            }
        }

        public static double to_double_0(object obj)
        {
            try
            {
                // 0 is the fallback for null, empty and unparsable input.
                if (obj == null)
                    return 0;
                if (obj.ToString() == "")
                    return 0;
                return Convert.ToDouble(obj);
            }
            catch
            {
                return 0;
            }
        }


        public static System.Version to_version(string ver)
        {
            try
            {
                // Empty or invalid text such as "abc" gives new Version(), which is 0.0. Text such
                // as "1.2" parses normally.
                if (ver == null || ver.Length < 1)
                    return new System.Version();
                System.Version rver = new Version(ver);

                return rver;
            }
            catch
            {
                return new System.Version();
            }
        }
        #endregion

        #region =============通用列表，字符=============

        //生成html
        public static string list2str_html(List<string> ls)
        {
            // Numbers the items from 1, so ["a","b"] gives "1、a<br/>2、b<br/>". An empty list gives
            // "".
            string s = "";
            int i = 0;
            foreach (string k in ls)
            {
                i += 1;
                s = s + i.ToString() + "、" + k + "<br/>";
            }
            return s;
        }


        //生成JS
        public static string list2str_js(List<string> ls)
        {
            // Same numbering as list2str_html, but each item ends with CRLF instead of <br/>.
            string s = "";
            int i = 0;
            foreach (string k in ls)
            {
                i += 1;
                s = s + i.ToString() + "、" + k + "\r\n";
            }
            return s;
        }


        //列表转换为用于SQLwhere语句的列表
        public static string list2str_sql(List<string> ls, string ch)
        {
            string s = "";
            int i = 0;
            // One item gives only a quoted literal with no operator, while two or more give an "in
            // (...)" clause. The caller must therefore supply "=" in the single-item case.
            // Example: ["a","b"] with "," gives "in ('a','b')", and ["o'k"] gives "'o''k'".
            if (ls.Count < 1)
                return "";
            if (ls.Count == 1)
                return "'" + sql_str(ls[0]) + "'";

            s = "in (";
            foreach (string k in ls)
            {
                i += 1;
                if (i > 1)
                    s = s + ch;
                s = s + "'" + sql_str(k) + "'";

            }
            s = s + ")";
            return s;
        }

        //SQL字符串中的单引号转义
        private static string sql_str(string txt)
        {
            // Doubles each single quote and passes null through as null.
            if (txt == null)
                return null;
            return txt.Replace("'", "''");
        }


        #endregion

        #region ============lmid2tbname转换===============
        /// <summary>
        /// 返回表名对应的模块ID
        /// </summary>
        /// <param name="tbname"></param>
        /// <returns></returns>
        public static int tbname2lmid(string tbname)
        {
            int result = 0;
            // Matching ignores case through ToLower. A null tbname throws. Unknown names give 0.
            // Ids 7 and 8 have no reverse entry in lmid2tbname.
            switch (tbname.ToLower())
            {
                case "t_ke_douwendata":
                    result = 3;
                    break;
                case "t_ke_zsdcpdata":
                    result = 4;
                    break;
                case "t_zy_vediodata":
                    result = 5;
                    break;
                case "t_zy_zuoyedata":
                    result = 6;
                    break;
                case "t_zy_cezycomit":
                    result = 7;
                    break;
                case "t_zy_jzyexam":
                    result = 8;
                    break;

                default:
                    result = 0;
                    break;
            }

            return result;

        }



        /// <summary>
        /// 返回各模块的表名
        /// </summary>
        /// <param name="lmid"></param>
        /// <returns></returns>
        public static string lmid2tbname(long lmid)
        {
            // Only ids 3 to 6 have their own table. Every other id, including 7 and 8, returns the
            // same default table name.
            switch (lmid)
            {
                case 3:
                    return "t_ke_douwendata";
                case 4:
                    return "t_ke_zsdcpdata";
                case 5:
                    return "t_zy_vediodata";
                case 6:
                    return "t_zy_zuoyedata";
                default:
                    return "T_CE_PaperComit";
            }

        }
        /// <summary>
        /// 判断下应该获取题库时候的拼凑字符
        /// </summary>
        /// <param name="lmid"></param>
        /// <returns></returns>
        public static string lmid2courseinfosequence(long lmid)
        {
            // Returns comma-separated codes. The default joins the lists for ids 3, 4, 5 and 6 in
            // that order.
            switch (lmid)
            {
                case 3:
                    return "zx,dp";
                case 4:
                    return "sh";
                case 5:
                    return "sd,pl,kp,nd,xd,dd,jn,tx";
                case 6:
                    return "kn,ks";
                default:
                    return "zx,dp,sh,sd,pl,kp,nd,xd,dd,jn,tx,kn,ks";
            }


        }

        //用于课程列表的加载
        public static bool lmid2isother(long lmid)
        {
            // Only ids 3 to 6 give false; every other id counts as other.
            switch (lmid)
            {
                case 3://问题章节
                    return false;
                case 4://课堂评讲
                    return false;
                case 5://视频作业
                    return false;
                case 6://文档作业
                    return false;
                default://其他
                    return true;
            }
        }
        /// <summary>
        /// 返回各模块的标题
        /// </summary>
        /// <param name="lmid"></param>
        /// <returns></returns>
        public static string lmid2title(string cid, long lmid)
        {
            // For ids 3 to 6, two specific course ids get different titles. Ids 7, 15 and 16 have
            // fixed titles, and all other ids give "".
            switch (lmid)
            {
                case 3:
                    if (cid == "10" || cid == "16")
                        return "作业指导";

                    return "问题章节";
                case 4:
                    if (cid == "10" || cid == "16")
                        return "答题技巧";

                    return "课堂评讲";
                case 5:
                    if (cid == "10" || cid == "16")
                        return "账户管理";

                    return "同步作业";
                case 6:
                    if (cid == "10" || cid == "16")
                        return "规章制度";
                    return "课后作业";
                case 7:
                    return "两周测试";
                case 15:
                    return "在线考试";
                case 16:
                    return "练习测试";
                default:
                    return "";
            }
        }


        /// <summary>
        /// 返回相应模块分页页面名称
        /// </summary>
        /// <param name="lmid"></param>
        /// <returns></returns>
        public static string lmid2pager(long lmid)
        {
            // Id 6 includes a query string in its page name. Ids 15 and 16 map to different pages.
            // Unknown ids give "".
            switch (lmid)
            {
                case 3://问题章节
                    return "zx_Pager.aspx";
                case 4://课堂评讲
                    return "dp_Pager.aspx";
                case 5://视频作业
                    return "zy_mpl_Pager.aspx";
                case 6://同步作业
                    return "zy_tongbu_Pager.aspx?module=tb";
                case 7://学习
                    return "zy_study_Pager.aspx";
                case 11://学习
                    return "hd_tcaijiu_Pager.aspx";
                case 16://测试
                    return "ce_Pager.aspx";
                case 15://测试
                    return "ce_Pager1.aspx";
                default:
                    return "";
            }
        }


        /// <summary>
        /// 返回相应模块分页页面名称
        /// </summary>
        /// <param name="lmid"></param>
        /// <returns></returns>
        public static string lmid2resdir(long lmid)
        {
            // Differs from lmid2pager only for ids 4 and 6. make_lmurl and make_lmnodeurl use this
            // table.
            switch (lmid)
            {
                case 3://问题章节
                    return "zx_Pager.aspx";
                case 4://课堂评讲
                    return "cc_Pager.aspx";
                case 5://视频作业
                    return "zy_mpl_Pager.aspx";
                case 6://文坛选粹
                    return "zywd_view.aspx";
                case 7://学习
                    return "zy_study_Pager.aspx";
                case 11://学习
                    return "hd_tcaijiu_Pager.aspx";
                case 16://测试
                    return "ce_Pager.aspx";
                case 15://测试
                    return "ce_Pager1.aspx";
                default:
                    return "";
            }
        }

        public static string make_lmurl(string cid, int lm_id)
        {
            // For an id with no entry the page is "", which leaves an empty path segment. Example:
            // cid "C1" and lm_id 3 give "../zxcoex/res/C1/zx_Pager.aspx/C1_WebCN.htm?dt=" followed
            // by the Funs.get_datetime_param value.
            string lmpage = Converter.lmid2resdir(lm_id);
            return "../zxcoex/res/" + cid + "/" + lmpage + "/" + cid + "_WebCN.htm?dt=" + Funs.get_datetime_param();
        }


        public static string make_lmnodeurl(string cid, int lm_id,string guid)
        {
            // Same as make_lmurl, except the file name starts with guid instead of cid.
            string lmpage = Converter.lmid2resdir(lm_id);
            return "../zxcoex/res/" + cid + "/" + lmpage + "/" + guid + "_WebCN.htm?dt=" + Funs.get_datetime_param();
        }

        #endregion
        #region =============测试类型ID============
        public static string stype2tbname(string stype)
        {
            // Office extensions and pdf/srt map to two different tables. Matching is
            // case-sensitive, and anything else gives "".
            switch (stype)
            {
                case "doc":
                case "docx":
                case "ppt":
                case "pptx":
                case "xls":
                case "xlsx":
                    return "t_zy_zuoyecomit";

                case "pdf":
                case "srt":
                    return "t_zy_cczycomit";

                default:
                    return "";
            }
        }
      

        #endregion

        #region=============拼凑SQl===========
        public static string qidlist2where(List<string> qidlist)
        {
            // Returns "" for an empty list, so the caller must not add a clause in that case. A
            // null list throws.
            if (qidlist.Count < 1)
                return "";
            string rsql = "";
            foreach (string k in qidlist)
            {
                if (rsql.Length > 0)
                    rsql += ",";
                rsql += "'" + sql_str(k) + "'";

            }
            // The result has parentheses but no "in" keyword, so ["a","b"] gives "('a','b')".
            // Quotes inside the ids are doubled by sql_str.
            rsql = "(" + rsql + ")";
            return rsql;
        }



        #endregion
    }
}
