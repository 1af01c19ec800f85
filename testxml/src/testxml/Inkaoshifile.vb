' Declares a directory check and a pack event that carries a keyed group of entries plus a
' temporary folder path.
Namespace Global.testxml
Interface Inkaoshifile

    Event onpack(ByVal KeyValue As KeyValuePair(Of Integer, Dictionary(Of String, kaoshidetail)), ByVal cabtempfolder As String)
    Function checkfile(ByVal dirname As String) As Boolean

End Interface
End Namespace
