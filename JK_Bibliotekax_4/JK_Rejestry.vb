Imports Microsoft.Win32

''' <summary>
''' Ustawienia programu w rejestrze biezacego uzytkownika, w kluczu
''' HKCU\Software\JK\&lt;nazwa produktu&gt; (Application.ProductName); podklucze (Path) leza pod nim.
''' _Wspolne = True wskazuje klucz wspolny programow: HKCU\Software\JK.
''' Wartosci sa zapisywane jako tekst.
''' </summary>
Public Module JK_Rejestry

    Private Function Klucz(ByVal _Path As String, ByVal _Wspolne As Boolean) As RegistryKey
        Dim Sciezka As String = "Software\JK"
        If Not _Wspolne Then Sciezka &= "\" & Application.ProductName
        If (_Path & "").Trim <> "" Then Sciezka &= "\" & _Path.Trim
        Return Registry.CurrentUser.CreateSubKey(Sciezka)
    End Function

    Private Function Odczytaj(ByVal _Path As String, ByVal _Nazwa As String, ByVal _Domyslna As Object, ByVal _Dopisz As Boolean, ByVal _Wspolne As Boolean) As String
        Using k = Klucz(_Path, _Wspolne)
            Dim w = k.GetValue(_Nazwa)
            If w Is Nothing Then
                w = _Domyslna & ""
                If _Dopisz Then k.SetValue(_Nazwa, w)
            End If
            Return w.ToString
        End Using
    End Function

    Private Sub Zapisz(ByVal _Path As String, ByVal _Nazwa As String, ByVal _Wartosc As Object, ByVal _Wspolne As Boolean)
        Using k = Klucz(_Path, _Wspolne)
            k.SetValue(_Nazwa, _Wartosc & "")
        End Using
    End Sub

    ''' <summary>Wartosc z klucza programu; "" gdy jej nie ma.</summary>
    Public Function Rejestr_Odczytaj(ByVal _Nazwa As String, Optional ByVal _Wspolne As Boolean = False) As String
        Return Odczytaj("", _Nazwa, "", False, _Wspolne)
    End Function

    ''' <summary>Wartosc z klucza programu; gdy jej nie ma, zapisuje i zwraca _Domyslna.</summary>
    Public Function Rejestr_Odczytaj_DopiszJakNieMa(ByVal _Nazwa As String, ByVal _Domyslna As Object, Optional ByVal _Wspolne As Boolean = False) As String
        Return Odczytaj("", _Nazwa, _Domyslna, True, _Wspolne)
    End Function

    Public Sub Rejestr_Zapisz(ByVal _Nazwa As String, ByVal _Wartosc As Object, Optional ByVal _Wspolne As Boolean = False)
        Zapisz("", _Nazwa, _Wartosc, _Wspolne)
    End Sub

    ''' <summary>Jak Rejestr_Odczytaj_DopiszJakNieMa, w podkluczu _Path klucza programu.</summary>
    Public Function Rejestr_OdczytajPath_DopiszJakNieMa(ByVal _Path As String, ByVal _Nazwa As String, ByVal _Domyslna As Object, Optional ByVal _Wspolne As Boolean = False) As String
        Return Odczytaj(_Path, _Nazwa, _Domyslna, True, _Wspolne)
    End Function

    Public Sub Rejestr_ZapiszPath(ByVal _Path As String, ByVal _Nazwa As String, ByVal _Wartosc As Object, Optional ByVal _Wspolne As Boolean = False)
        Zapisz(_Path, _Nazwa, _Wartosc, _Wspolne)
    End Sub

End Module
