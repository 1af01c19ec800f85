''' <summary>
''' Builds a string-to-string dictionary preloaded with messages keyed by numeric code strings, so
''' callers can look up text by code. Codes 101–105 cover login and document lookup, 201–214 cover
''' case fields, 300–306 cover data and party checks, and 499 is the unknown error. Keys 0–8 hold
''' mixed values, not only messages. Looking up an absent code with the indexer throws
''' KeyNotFoundException.
''' </summary>
Public Class errstring
    Inherits Dictionary(Of String, String)

    Public Sub New()
        MyBase.New

        MyBase.Add("0", "CbsGcjgts_hb_id")
        MyBase.Add("1", "0")
        MyBase.Add("2", "0")
        MyBase.Add("3", "0")
        MyBase.Add("4", "交罚款单编号不能为空")
        MyBase.Add("5", "交罚日期不能为空")
        MyBase.Add("6", "documents(信息集)不能为空")
        MyBase.Add("7", "不能为空")
        MyBase.Add("8", "-1")
        MyBase.Add("101", "用户名不能为空")
        MyBase.Add("102", "密码不能为空")
        MyBase.Add("103", "用户不存在")
        MyBase.Add("104", "密码错误")
        MyBase.Add("105", "文书ID:/£1不存在")
        MyBase.Add("201", "案件GUID不能为空")
        MyBase.Add("202", "案件流水号不能为空")
        MyBase.Add("203", "案件性质不能为空")
        MyBase.Add("204", "行政区域不能为空")
        MyBase.Add("205", "当事人类型不能为空")
        MyBase.Add("206", "案件类型不能为空")
        MyBase.Add("207", "收案日期不能为空")
        MyBase.Add("208", "主办单位及办案人不能为空")
        MyBase.Add("209", "承办单位不能为空")
        MyBase.Add("210", "关联案件数量不能为0")
        MyBase.Add("211", "关联案件不存在")
        MyBase.Add("212", "档案状态不能为空")
        MyBase.Add("213", "案件GUID不存在")
        MyBase.Add("214", "流水号已存在/£1")
        MyBase.Add("300", "数据已存在")
        MyBase.Add("301", "未找到对应数据")
        MyBase.Add("302", "不是独任的数量不能为0")
        MyBase.Add("303", "合议庭类型不能为空")
        MyBase.Add("304", "当事人姓名不能为空")
        MyBase.Add("305", "当事人类型不能为空")
        MyBase.Add("306", "当事人性别不能为空")
        MyBase.Add("499", "未知错误")

    End Sub
End Class
