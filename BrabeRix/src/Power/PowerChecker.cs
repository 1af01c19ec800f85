/*
 * Maps a numeric role id to a role enum by exact equality. The members are tested in a fixed
 * order, with Anonymous as the fallback. A separate bit test reads one flag position of a role id.
 */
using System;
using BrabeRix.Const;
using BrabeRix.Common;

namespace BrabeRix.Power
{
    public class PowerChecker
    {
        public static Enum_UserRoles get_role(Int64 roleid)
        {
            if (had_power(roleid, Enum_UserRoles.Stud))
                return Enum_UserRoles.Stud;
            else if (had_power(roleid, Enum_UserRoles.Teacher))
                return Enum_UserRoles.Teacher;
            else if (had_power(roleid, Enum_UserRoles.ETeacher))
                return Enum_UserRoles.ETeacher;
            else if (had_power(roleid, Enum_UserRoles.RTeacher))
                return Enum_UserRoles.RTeacher;
            else if (had_power(roleid, Enum_UserRoles.SchoolEduAdmin))
                return Enum_UserRoles.SchoolEduAdmin;
            else if (had_power(roleid, Enum_UserRoles.Pszj))
                return Enum_UserRoles.Pszj;
            else if (had_power(roleid, Enum_UserRoles.TCenEduAdmin))
                return Enum_UserRoles.TCenEduAdmin;
            else if (had_power(roleid, Enum_UserRoles.TCenExamAdmin))
                return Enum_UserRoles.TCenExamAdmin;
            else if (had_power(roleid, Enum_UserRoles.TCenResAdmin))
                return Enum_UserRoles.TCenResAdmin;
            else if (had_power(roleid, Enum_UserRoles.DsAdmin))
                return Enum_UserRoles.DsAdmin;
            else
                return Enum_UserRoles.Anonymous;
        }

        /// <summary>
        /// An int second argument binds to the bit-test overload below, because int matches it
        /// exactly. Pass a long or the enum to get this equality check.
        /// </summary>
        public static Boolean had_power(Int64 userroleid, Int64 roleid)
        {
            return userroleid == roleid;
        }
        public static Boolean had_power(Int64 userroleid, Enum_UserRoles userrole)
        {
            Int64 k = Converter.to_long_0(userrole);
            return had_power(userroleid, k);
        }

        /// <summary>
        /// Shifts the wanted bit down to position zero and tests oddness; wei counts from 1, and
        /// values of 1 or less test bit 0. For example, roleid 6 with wei 2 gives 6&gt;&gt;1 = 3,
        /// which is odd, so true, while wei 1 gives 6, which is even, so false. A negative x leaves
        /// a remainder of -1, so it reads false.
        /// </summary>
        public static Boolean had_power(Int64 roleid,int wei)
        {
            Int64 x = 0;
            if (wei > 1)
                x = roleid >> (wei - 1);
            else
                x = roleid;
            if (x % 2 > 0 ) return true;

            return false;
        }
    }
}
