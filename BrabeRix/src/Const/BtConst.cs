namespace BrabeRix.Const
{
    /// <summary>
    /// 通用常量
    /// </summary>
    public class BtConst
    {
        //日期格式模式(Format.format_datetime)：yyyy-MM-dd HH:mm:ss
        public const int CT_DT_FMT_19_1 = 1;
        //日期格式模式(Format.format_datetime)：yyyy/MM/dd HH:mm:ss
        public const int CT_DT_FMT_19_2 = 2;
        //一级分隔符(UpParam.initparam 按 '|' 拆分)
        public const string CT_C_SEP_LEV1 = "|";
    }
}
