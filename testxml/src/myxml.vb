Option Compare Text
''' <summary>
''' Reads the nodes that an XPath expression selects under a node, one at a time. read moves to
''' the next node and returns False after the last, so read comes before the first value is
''' taken. Names missing on the current node read as "".
''' </summary>
Public Class myxml
    Private _list As Xml.XmlNodeList
    Private _index As Integer = -1

    Public Sub New(ByVal node As Xml.XmlNode, ByVal xpath As String)
        _list = node.SelectNodes(xpath)
    End Sub

    ''' <summary>How many nodes the expression selected, whatever read has passed.</summary>
    Public Function listcount() As Integer
        Return _list.Count
    End Function

    Public Function read() As Boolean
        If _index < _list.Count Then _index += 1
        Return _index < _list.Count
    End Function

    ''' <summary>The current node.</summary>
    Public Function getelement() As Xml.XmlNode
        Return _list(_index)
    End Function

    ''' <summary>The value of the current node's attribute name.</summary>
    Public Function getAttributes(ByVal name As String) As String
        Dim att As Xml.XmlNode = Nothing
        If getelement.Attributes IsNot Nothing Then att = getelement.Attributes(name)
        Return If(att Is Nothing, "", att.Value)
    End Function

    ''' <summary>
    ''' The text of the first node that name (an XPath relative to the current node, such as a
    ''' child element or "@attribute") selects; an empty name gives the current node's own text.
    ''' </summary>
    Public Function getnodevalue(ByVal name As String) As String
        Dim node As Xml.XmlNode = getelement.SelectSingleNode(If(name = "", ".", name))
        Return If(node Is Nothing, "", node.InnerText)
    End Function
End Class
