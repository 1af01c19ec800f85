/*
 * Strips script from text and masks listed words. Both methods turn a null input into an empty
 * string; otherwise they return a changed copy.
 */
using System;
using System.Text.RegularExpressions;

namespace BrabeRix.Common
{
    /// <summary>
    /// 文本过滤：脚本与不允许的字词
    /// </summary>
    public class StringFilter
    {
        /// <summary>
        /// 去除脚本：script块、javascript:协议与标签内的on事件属性
        /// </summary>
        public static String FilterScript(String str)
        {
            if (str == null) return "";
            // The lazy match removes each script block up to its nearest closing tag, and the next
            // replace drops any lone opening or closing script tag left over.
            str = Regex.Replace(str, @"<script[\s\S]*?</script\s*>", "", RegexOptions.IgnoreCase);
            str = Regex.Replace(str, @"</?script[^>]*>", "", RegexOptions.IgnoreCase);
            str = Regex.Replace(str, @"javascript\s*:", "", RegexOptions.IgnoreCase);
            // Keeps group 1, the tag text before the attribute, and drops the on-handler with its
            // quoted or bare value: <a onclick='x()' href=y> becomes <a href=y>.
            str = Regex.Replace(str, @"(<[^>]*?)\s+on\w+\s*=\s*(""[^""]*""|'[^']*'|[^\s>]*)", "$1", RegexOptions.IgnoreCase);
            return str;
        }

        /// <summary>
        /// 不允许的字词（以|分隔）逐字替换为*
        /// </summary>
        public static String FilterBadWords(String badwords, String str)
        {
            if (str == null) return "";
            // Empty pieces, such as those from "||", are skipped. Matching is case-sensitive, and
            // each mask is as long as its word: "ab" becomes "**".
            foreach (String w in badwords.Split('|'))
            {
                if (w.Length > 0) str = str.Replace(w, new String('*', w.Length));
            }
            return str;
        }
    }
}
