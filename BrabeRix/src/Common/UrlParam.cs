using System;

namespace BrabeRix.Common
{
    /// <summary>
    /// Url参数对象：小项分隔符（init_urlparam 按 '\u0004' 拆分）
    /// </summary>
    public partial class UrlParam
    {
        public const String param_item_sep = "\u0004";
    }
}
