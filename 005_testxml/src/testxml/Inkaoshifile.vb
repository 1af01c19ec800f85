Namespace testxml
''' <summary>
''' Declared without Public, so it is Friend and visible only inside this assembly.
''' </summary>
Interface Inkaoshifile

    Event onpack(ByVal fenbu As String, ByVal jindu As String)
    Function checkfile(ByVal dirname As String) As Boolean

End Interface
End Namespace
