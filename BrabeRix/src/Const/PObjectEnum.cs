/*
 * Defines two integer enums: user roles with bit-flag values, mostly single bits from 1 to 512
 * plus Anonymous as zero, and learning-history event codes grouped by hundreds.
 */
namespace BrabeRix.Const
{
    /// <summary>
    /// 角色类型，按位表示。
    /// </summary>
    public enum Enum_UserRoles : int
    {
        /// <summary>
        /// Combining every single-bit role, 512 down to 1, gives 1023.
        /// </summary>
        Stud = 512,
        Admin = 256,
        Teacher = 128,
        RTeacher = 64,
        ETeacher = 32,
        SchoolEduAdmin = 16,
        Pszj = 8,
        DsAdmin = 5,
        TCenResAdmin = 4,
        TCenExamAdmin = 2,
        TCenEduAdmin = 1,
        Anonymous = 0
    }

    /// <summary>
    /// 课程学习历史类型
    /// </summary>
    public enum enum_LpType : int
    {
        /// <summary>
        /// Codes fall into three hundred-based groups: 101-102, 201-208 and 301.
        /// </summary>
        LP_LOGIN = 101,
        LP_INCOURSE = 102,
        LP_IN_LM = 201,
        LP_IN_NODE = 202,
        LP_IN_VIDEO = 203,
        LP_IN_TEST = 204,
        LP_TEST_SUBMIT = 205,
        LP_TEST_HG = 206,
        LP_TEST_YX = 207,
        LP_TEST_STUDYTIME = 208,
        LP_JY = 301
    }
}
