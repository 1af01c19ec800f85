' Declares two parameterless setup routines that every implementing class must provide.
Namespace Global.testxml.Kaoshi
Public Interface InterfaceKaoshi
    Sub IniKaoshiENV()
    Sub IniKaoshiLoadStFile()
End Interface
End Namespace
