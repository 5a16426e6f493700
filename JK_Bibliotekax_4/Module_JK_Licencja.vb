''' <summary>
''' Licencja programu. Licencji nie ma, więc program działa jako wersja demonstracyjna
''' (1 wyciąg i najwyżej 10 zapisów jednego importu).
''' </summary>
Public Module Module_JK_Licencja

    Public _Czy_Wersja_Demo As Boolean = True

    ' Numer wersji licencji: 0 - brak licencji (jedna baza, bez wyboru firm).
    Public _Licencja_WersjaNr As Integer = 0

End Module
