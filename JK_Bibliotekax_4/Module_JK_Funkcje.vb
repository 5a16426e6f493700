Imports System.Security.Cryptography

''' <summary>
''' Drobne funkcje pomocnicze.
''' </summary>
Public Module Module_JK_Funkcje

    ''' <summary>
    ''' Pusta instrukcja: miejsce na punkt przerwania w galeziach, ktore nic nie robia.
    ''' </summary>
    Public Sub oo()
    End Sub

    ''' <summary>
    ''' Zwraca tekst zakonczony znakiem _Znak (dopisuje go, gdy go brak): ("C:\Dane", "\") daje "C:\Dane\".
    ''' </summary>
    Public Function JK_LastChar(ByVal _Tekst As String, ByVal _Znak As String) As String
        _Tekst = _Tekst & ""
        If _Tekst.EndsWith(_Znak) Then Return _Tekst
        Return _Tekst & _Znak
    End Function

    ''' <summary>
    ''' Pusta wartosc (Nothing, DBNull, same spacje) daje "". Niepusta: wartosc z doklejonym
    ''' _Separator na koncu (_Na_Koncu = True) albo na poczatku, np. ("Opis", " ", True) daje "Opis ".
    ''' </summary>
    Public Function JK_Czy_Puste(ByVal _Wartosc As Object, Optional ByVal _Separator As String = "", Optional ByVal _Na_Koncu As Boolean = True) As String
        If IsNothing(_Wartosc) OrElse IsDBNull(_Wartosc) OrElse _Wartosc.ToString.Trim = "" Then Return ""
        Return IIf(_Na_Koncu, _Wartosc.ToString & _Separator, _Separator & _Wartosc.ToString)
    End Function

    ''' <summary>
    ''' Dzieli tekst wedlug separatora bedacego dowolnym tekstem (takze jednym znakiem).
    ''' </summary>
    Public Function JK_Split(ByVal _Tekst As String, ByVal _Separator As String, Optional ByVal _Opcje As StringSplitOptions = StringSplitOptions.None) As String()
        Return (_Tekst & "").Split(New String() {_Separator}, _Opcje)
    End Function

    ''' <summary>
    ''' Szyfruje tekst (AES, klucz z SHA-256 podanego klucza, losowy IV na poczatku), wynik w Base64.
    ''' Odszyfrowanie (_Szyfruj = False) nie jest udostepniane.
    ''' </summary>
    Public Function JK_Kr(ByVal _Tekst As String, ByVal _Szyfruj As Boolean, Optional ByVal _Klucz As String = "") As String
        If Not _Szyfruj Then Throw New NotSupportedException("JK_Kr: odszyfrowanie nie jest dostępne.")
        Using szyfr As Aes = Aes.Create(), skrot As SHA256 = SHA256.Create()
            szyfr.Key = skrot.ComputeHash(System.Text.Encoding.UTF8.GetBytes("JK_Kr|" & _Klucz))
            szyfr.GenerateIV()
            Dim dane = System.Text.Encoding.UTF8.GetBytes(_Tekst & "")
            Using enc = szyfr.CreateEncryptor()
                Return Convert.ToBase64String(szyfr.IV.Concat(enc.TransformFinalBlock(dane, 0, dane.Length)).ToArray)
            End Using
        End Using
    End Function

End Module
