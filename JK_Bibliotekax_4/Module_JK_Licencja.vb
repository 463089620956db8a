''' <summary>
''' The licence state. Nothing in this library unlocks a licence: the program runs as the demo, with
''' no licence version.
''' </summary>
Public Module Module_JK_Licencja
    Public _Czy_Wersja_Demo As Boolean = True
    Public _Licencja_WersjaNr As Integer = 0
End Module
