/*
 * Holds one URL parameter item as a key and a value, joined into one string by U+0003 and split
 * back from it.
 */
using System;

namespace BrabeRix.Common
{
    /// <summary>
    /// Url参数小项：keyname与keyvalue以'\u0003'相连
    /// </summary>
    public class M_UrlItem
    {
        private const char key_value_sep = '\u0003';

        public String keyname = "";
        public String keyvalue = "";

        /// <summary>
        /// 由小项串还原，无分隔符时整串为keyname
        /// </summary>
        public void init_str(String str)
        {
            // Only the first separator splits, so the value may hold more separators. With no
            // separator, the whole string becomes the key and the value is empty.
            int i = str.IndexOf(key_value_sep);
            keyname = i < 0 ? str : str.Substring(0, i);
            keyvalue = i < 0 ? "" : str.Substring(i + 1);
        }

        /// <summary>
        /// 生成小项串
        /// </summary>
        public String to_str()
        {
            return keyname + key_value_sep + keyvalue;
        }
    }
}
