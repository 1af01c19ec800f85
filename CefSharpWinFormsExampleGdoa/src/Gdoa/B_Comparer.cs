/*
 * Compares two Version values. A null v1 throws, while a null v2 counts as older.
 */
using System;

namespace CefSharp.WinForms.Example.Gdoa
{
    public class B_Comparer
    {
        //版本比较:v1较新为正,相同为0,较旧为负
        public static int VersionCompare(Version v1, Version v2)
        {
            return v1.CompareTo(v2);
        }
    }
}
