' Stand-in for the maker's licence check, which can't be had here and always refuses: the
' program runs as DEMO, level 0. No key, setting or start changes that.
Public Module Module_JK_Licencja
    Public _Czy_Wersja_Demo As Boolean = True
    Public _Licencja_Wersja As String = "DEMO"
    Public _Licencja_WersjaNr As Integer = 0
End Module
