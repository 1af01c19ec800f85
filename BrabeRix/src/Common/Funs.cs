/*
 * Shared helpers for page output. They turn plain text into paragraph HTML and back, wrap script
 * in a jQuery ready block, and build trade numbers and file names from the clock, GUIDs and random
 * draws. They also choose a message by score band and pull img src values out of HTML. The random
 * helpers chain: getRandomNum(min,max) asks the array form for one value, and that form passes
 * each draw through getNum to skip values already taken.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Web;
using System.IO;
using System.Data;

namespace BrabeRix.Common
{
    /// <summary>
    /// 功能: 常用函数集合
    /// </summary>
    public class Funs
    {
        //保存安全浏览内容
        public static string sttxt_safeview(string sttxt)
        {
            // Only angle brackets are escaped, and this happens before the wrapping, so the <p>
            // tags added next stay live.
            string s = sttxt.Replace("<", "&lt;").Replace(">", "&gt;");
            s = sttxt_view(s);
            return s;
        }
        //浏览内容
        public static string sttxt_view(string sttxt)
        {

            // Turning \r into \n makes \r\n count as two breaks, so "a\r\nb" yields
            // <p>a</p><p></p><p>b</p>.
            string[] arrstr = sttxt.Replace("\r", "\n").Split(new char[] { '\n' });
            string str = "";

            foreach (string st in arrstr)
            {
                str += "<p>" + st + "</p>";
            }
            return str;
        }
        //编辑内容
         public static string sttxt_edit(string sttxt)
        {
            // Line breaks and the listed p and br tags all go to one marker, which then becomes
            // \r, so "<p>a</p>" returns "\ra\r".
            string str = sttxt.Replace("\r", "<$rn$>");
            str = str.Replace("\n", "<$rn$>");
            str = str.Replace("<p>", "<$rn$>");
            str = str.Replace("<br>", "<$rn$>");
            str = str.Replace("<br />", "<$rn$>");
            str = str.Replace("</p>", "<$rn$>");
            str = str.Replace("</p>", "<$rn$>");

            str = str.Replace("<$rn$>", "\r");

            return str;
        }
        //返回javascript执行片段
        public static string get_script_str(string scriptfun)
        {
            String mstr = "<script language=\"javascript\" type=\"text/javascript\">";
            // Relies on jQuery's $ being loaded on the page; the code runs once the DOM is ready.
            mstr += "$(document).ready(function(){";
            mstr += scriptfun + "\r";
            mstr += "});";
            mstr += "</script>";
            return mstr;
        }
        //返回javascript执行片段
        public static string get_script_str(List<string> scriptfunlist)
        {
            String mstr = "<script language=\"javascript\" type=\"text/javascript\">";
            mstr += "$(document).ready(function(){";
            foreach (string scriptfun in scriptfunlist)
            {
                // Fragments run in list order inside one ready handler.
                mstr += scriptfun + "\r";
            }
            mstr += "});";
            mstr += "</script>";
            return mstr;
        }

        /// <summary>
        /// 获取交易号
        /// </summary>
        /// <returns></returns>
        public static string get_trade_no()
        {


            uint tgid = get_guid();
            // The random part comes from a range whose upper bound is excluded, so it lies between
            // 1 and 9998.
            string sttradeno = "t" + tgid.ToString() + Format.format_str(Funs.getRandomNum(1, 9999).ToString(), 4);

            return sttradeno;
        }

        //保证id唯一
        public static uint get_guid()
        {
            byte[] b = Guid.NewGuid().ToByteArray();
            // Only the first four bytes of the GUID are used, giving 32 bits.
            return BitConverter.ToUInt32(b, 0);
        }

        //获得头像文件名
        public static string get_userphoto_file(string userid, string olefilename, string newfilename)
        {
            string strOleFileName = olefilename;
            string[] arrOleFileName = strOleFileName.Split(new char[] { '_' });
            int imaxnum = 0;
            // Expects an old name like "2020_15_3.jpg", where the number before the dot is raised
            // by one and wraps from 10 back to 1. That example gives "<this year>_15_4" plus the
            // new file's extension, and a name of any other shape starts at 1.
            if (arrOleFileName.Length == 3)
            {
                string[] arrOleFileName2 = arrOleFileName[2].Split(new char[] { '.' });
                if (arrOleFileName2.Length == 2)
                    imaxnum = Converter.to_int_0(arrOleFileName2[0]);
            }
            imaxnum++;
            if (imaxnum > 9)
                imaxnum = 1;

            string strnewname = DateTime.Now.Year + "_" + userid + "_" + imaxnum + Path.GetExtension(newfilename);
            return strnewname;

        }

        //获得日期时间格式的文件名
        public static string get_filenamedtime()
        {
            try
            {
                // Any exception in formatting yields an empty string instead of propagating.
                return Format.format_datetime(DateTime.Now, 6);
            }
            catch
            {
                return "";
            }
        }

        //获得日期时间格式的参数
        public static string get_datetime_param()
        {
            return Converter.to_str_url_pageencode(get_datetimestr_encode());
        }

        //获得编码后的日期时间参数
        public static string get_datetimestr_encode()
        {
            try
            {
                return Converter.to_str_encode_page(Format.format_datetime(DateTime.Now, 5));
            }
            catch
            {
                return "";
            }
        }

        //获取拍摄指数的描述
        public static string get_test_alert(float tgl)
        {
            // The bands are up to 0, then below 20, 40, 60 and 80, then the rest, so 35 picks the
            // third text. A NaN fails every comparison and falls to the last branch, and every
            // text except the first embeds tgl.
            if (tgl <= 0)
            {
                return "您在拍摄之前最好和多名朋友多方沟通交流，请至少了解一次个人意愿，否则被拍后很有可能会后悔，嘿嘿，还是算了吧。你是不想谈了吗？还是在开玩笑呢？呵呵，生意还是不要做了吗，请多勤奋一下更容易成功。";
            }
            else if (tgl < 20)
            {
                return "群众雪亮的眼睛已经发现了你为人不厚道已经有" + tgl + "的失败率，你是不是反省一下要再次引起重视了呢？就是我不和你拍摄了，也会有人提高价位，你的价值也会体现到。请朋友们再次了解一下几个人对个人的判断并且理清原为生活，别到时候判断出问题失去更多的东西，我可不想我死后给自己的女儿留下一大笔钱，欲哭无泪，无声无息带来一个大灾难！此成本费用请有效计算，请各位朋友参考！";
            }
            else if (tgl < 40)
            {
                return "请各位朋友准备好拍摄费用，我已经发了以示郑重考虑,你的风险已经没有风险高，等于买了千分之被车撞死的概率，风险被降低到了" + tgl + "，目前适合未谋面的朋友交谈交谈，真接见面确实能省很多时间，拍摄结果相对来说还不错，就是身体需要多补补才行啊。呵呵";
            }
            else if (tgl < 60)
            {
                return "请各位朋友准备好拍摄费用，我已息怒庆幸沟通好了！你的审美已经得到充分的提高，风险已经大体了低于" + tgl + "，没有风险你拍摄后能够体验到生命的真正意义，感受到自己已经活到能死得瞑目，风险降低到了呢！让未谋面的朋友交谈交谈，真接见面确实能省很多时间，拍摄结果相对来说还不错，但是条件还不是完全理想啊。呵呵";
            }
            else if (tgl < 80)
            {
                return "请各位朋友准备好拍摄费用，我已息怒庆幸沟通好了！你的审美已经得到充分的提高，风险已经大体了低于" + tgl + "，没有风险你的体验值已经超越了90%的人，没有风险以为能死得瞑目，真接见面确实能省很多时间，拍摄结果相对来说还不错！";
            }
            else
            {
                return "请各位朋友准备好拍摄费用，我已息怒庆幸沟通好了！你的审美已经得到充分的提高，风险已经大体了低于" + tgl + "，没有风险你拍摄后能够体验到生命的真正意义，真接见面确实能省很多时间，拍摄结果相对来说还不错，一切为了更好更美的生活！";
            }
        }

        //获取最大日期的字符
        public static Int64 get_max_dt(DataTable dt, string fieldname)
        {
            Int64 imaxdt = 0;
            // The maximum starts at 0, so an empty table or all-negative values give 0, and a
            // missing column throws from the row indexer.
            if (dt.Rows.Count < 1) return imaxdt;


            foreach (DataRow dr in dt.Rows)
            {
                Int64 itmp = Converter.to_long_0(dr[fieldname]);
                if (itmp > imaxdt) imaxdt = itmp;
            }

            return imaxdt;
        }

        /// <summary>
        /// 返回指定范围内的随机数
        /// </summary>
        /// <param name="minValue">最小值</param>
        /// <param name="maxValue">最大值</param>
        /// <returns>一个随机数</returns>
        public static int getRandomNum(int minValue, int maxValue)
        {
            // maxValue itself is never returned, since Random.Next excludes its upper bound.
            int[] num = getRandomNum(1, minValue, maxValue);
            if (num.Length > 0)
            {
                return num[0];
            }
            return minValue;
        }

        //保证值的唯一性
        public static int getNum(int[] arrNum, int tmp, int minValue,
                                 int maxValue, Random ra)
        {
            int k = 0;

            // Scans every slot, including those still holding minValue-1. On a clash it draws
            // again and rescans from the start by recursion, so the range must hold more distinct
            // values than are already taken or this never ends.
            while (k <= arrNum.Length - 1)
            {
                if (arrNum[k] == tmp)
                {
                    tmp = ra.Next(minValue, maxValue);
                    tmp = getNum(arrNum, tmp, minValue, maxValue, ra);
                    break;
                }
                k++;
            }

            return tmp;
        }

        //返回指定范围内的几个随机数
        public static int[] getRandomNum(int num, int minValue, int maxValue)
        {
            Random ra = new Random((int)DateTime.Now.Ticks);

            // The array starts filled with a value below the range, so no draw counts as a repeat of
            // a slot not yet set.
            int[] arrNum = Enumerable.Repeat(minValue - 1, num).ToArray();

            int tmp = 0;

            // For example, num=3, min=1 and max=4 draw only from 1 to 3, so the result is some
            // order of 1, 2 and 3.
            for (int i = 0; i <= num - 1; i++)
            {
                tmp = ra.Next(minValue, maxValue);
                //保证值的唯一性
                arrNum[i] = getNum(arrNum, tmp, minValue, maxValue, ra);
            }
            return arrNum;
        }

        //获取Html文本中所有图像的src
        public static string[] GetHtmlImgUrlList(string sHtmlText)
        {
            // 定义正则表达式用来匹配 img 标签
            System.Text.RegularExpressions.Regex regImg = new System.Text.RegularExpressions.Regex(@"<img\b[^<>]*?\bsrc[\s\t\r\n]*=[\s\t\r\n]*[""']?[\s\t\r\n]*(?<imgUrl>[^\s\t\r\n""'<>]*)[^<>]*?/?[\s\t\r\n]*>", System.Text.RegularExpressions.RegexOptions.IgnoreCase);

            // 搜索匹配的字符串
            System.Text.RegularExpressions.MatchCollection matches = regImg.Matches(sHtmlText);

            // The src value stops at whitespace, a quote or an angle bracket, is matched
            // case-insensitively, and may be quoted or bare. For example, <IMG alt="x" src='a.png'
            // /> gives "a.png", and results keep document order.
            int i = 0;
            string[] sUrlList = new string[matches.Count];
            // 取得匹配项列表
            foreach (System.Text.RegularExpressions.Match match in matches)
                sUrlList[i++] = match.Groups["imgUrl"].Value;
            return sUrlList;
        }

        //获取Html文本中所有图像的src
         public static string[] GetHtmlImgUrlList11(string sHtmlText)
        {
            // 定义正则表达式用来匹配 img 标签
            System.Text.RegularExpressions.Regex regImg = new System.Text.RegularExpressions.Regex(@"<img\b[^<>]*?\bsrc[\s\t\r\n]*=[\s\t\r\n]*[""']?[\s\t\r\n]*(?<imgUrl>[^\s\t\r\n""'<>]*)[^<>]*?/?[\s\t\r\n]*>", System.Text.RegularExpressions.RegexOptions.IgnoreCase);

            // 搜索匹配的字符串
            System.Text.RegularExpressions.MatchCollection matches = regImg.Matches(sHtmlText);

            // Uses the same pattern and steps as GetHtmlImgUrlList, so both return identical
            // arrays.
            int i = 0;
            string[] sUrlList = new string[matches.Count];
            // 取得匹配项列表
            foreach (System.Text.RegularExpressions.Match match in matches)
                sUrlList[i++] = match.Groups["imgUrl"].Value;
            return sUrlList;
        }
    }
}
