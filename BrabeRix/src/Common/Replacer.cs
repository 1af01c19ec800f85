/*
 * Fills numbered placeholders #0#, #1# and so on with the matching arguments, in order.
 */
using System;

namespace BrabeRix.Common
{
    public class Replacer
    {
        // 循环替换函数,将txt中的#i#替换为repltxt[i]
        public static string ReplaceTxt(string txt, params string[] repltxt)
        {
            for (int i = 0; i < repltxt.Length; i++)
            {
                // An earlier value that contains a later placeholder gets that placeholder
                // replaced as well.
                txt = txt.Replace("#" + i + "#", repltxt[i]);
            }
            return txt;
        }

    }
}
