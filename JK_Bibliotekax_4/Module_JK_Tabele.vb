Imports System.Data.SqlClient

''' <summary>
''' Połączenie z bazą firmy i proste polecenia SQL na nim. Ustawienia połączenia są w kluczu programu
''' w rejestrze (JK_Rejestry): Serwer, Baza, Uzytkownik, Haslo, Zintegrowane_Zabezpieczenia (Tak/Nie),
''' Limit_Czasu_Polecenia (sekundy).
''' </summary>
Public Module Module_JK_Tabele

    Public Connection_Baza As SqlConnection

    Public _Serwer As String = ""
    Public _Serwer_User As String = ""
    Public _Serwer_Haslo As String = ""
    Public _Serwer_Integrated_Security As Boolean = False
    Public _Serwer_SQL_CommandTimeout As String = "30"

    ' True, gdy ostatnie polecenie Tabela_WykonajPolecenie się nie udało.
    Private _Blad As Boolean

    ''' <summary>
    ''' Czyta ustawienia połączenia, otwiera Connection_Baza i zakłada dbo.JK_Stat (opisy okna stanu),
    ''' gdy jej nie ma. _Form.Tag dostaje True, a gdy połączyć się nie da - komunikat dla użytkownika i False.
    ''' _Moduly to moduły programu; bez licencji nie są sprawdzane.
    ''' </summary>
    Public Sub Ustal_Connection(ByVal _Form As Form, Optional ByVal _Pokaz_Blad As Boolean = True,
                                Optional ByVal _Moduly As String = "", Optional ByVal _Tabela_Stat As Boolean = True)
        _Serwer = Ustawienie("Serwer", "(local)")
        Dim _Baza As String = Ustawienie("Baza", "")
        _Serwer_User = Ustawienie("Uzytkownik", "sa")
        _Serwer_Haslo = Ustawienie("Haslo", "")
        _Serwer_Integrated_Security = Ustawienie("Zintegrowane_Zabezpieczenia", "Nie").ToUpper = "TAK"
        _Serwer_SQL_CommandTimeout = Ustawienie("Limit_Czasu_Polecenia", "30")

        Try
            Connection_Baza = New SqlConnection("Data Source=" & _Serwer & ";Initial Catalog=" & _Baza & ";" &
                                                IIf(_Serwer_Integrated_Security, "Integrated Security=True", "user id=" & _Serwer_User & ";password=" & _Serwer_Haslo).ToString &
                                                ";Connection Timeout=" & _Serwer_SQL_CommandTimeout)
            Connection_Baza.Open()
        Catch ex As Exception
            If _Pokaz_Blad Then
                Module_Komunikat.JK_Komunikat(, , "Błąd", "Nie można połączyć się z bazą danych " & _Baza & " na serwerze " & _Serwer & "." & vbNewLine & ex.Message)
            End If
            _Form.Tag = False
            Exit Sub
        End Try

        If _Tabela_Stat AndAlso Tabela_Dodaj_Jak_Nie_Ma("dbo", _Baza, "JK_Stat", "STAT_ID") <> -1 Then
            Tabela_Kolumna_Zmien_Dodaj_Jak_Nie_Ma("dbo", _Baza, "JK_Stat", "STAT_Aplikacja", "[nvarchar](100)", True, "''")
            Tabela_Kolumna_Zmien_Dodaj_Jak_Nie_Ma("dbo", _Baza, "JK_Stat", "STAT_Stanowisko", "[nvarchar](100)", True, "''")
            Tabela_Kolumna_Zmien_Dodaj_Jak_Nie_Ma("dbo", _Baza, "JK_Stat", "STAT_Opis", "[nvarchar](max)", True, "''")
            Tabela_Kolumna_Zmien_Dodaj_Jak_Nie_Ma("dbo", _Baza, "JK_Stat", "STAT_Kolor", "[nvarchar](1)", True, "''")
            Tabela_Kolumna_Zmien_Dodaj_Jak_Nie_Ma("dbo", _Baza, "JK_Stat", "STAT_Data", "[datetime]", True, "")
        End If
        _Form.Tag = True
    End Sub

    Private Function Ustawienie(ByVal _Nazwa As String, ByVal _Domyslnie As String) As String
        Return ("" & JK_Rejestry.Rejestr_Odczytaj_DopiszJakNieMa(_Nazwa, _Domyslnie).ToString).Trim
    End Function

    ' Limit czasu polecenia: podany, a gdy 0 - z ustawień.
    Private Function Limit_Czasu(ByVal _Limit As Integer) As Integer
        If _Limit > 0 Then Return _Limit
        Return CInt(Val(_Serwer_SQL_CommandTimeout))
    End Function

    ''' <summary>
    ''' SELECT _Kolumny FROM _Z [WHERE _Gdzie] [ORDER BY _Sortuj] na Connection_Baza. Przy błędzie
    ''' zwraca pustą tabelę (i pokazuje błąd, gdy _Pokaz_Blad).
    ''' </summary>
    Public Function Tabela_Select(ByVal _Kolumny As String, ByVal _Z As String, Optional ByVal _Gdzie As String = "",
                                  Optional ByVal _Sortuj As String = "", Optional ByVal _Pokaz_Blad As Boolean = True,
                                  Optional ByVal _Limit As Integer = 0) As DataTable
        Dim _Tabela As New DataTable
        Dim _Sql As String = "SELECT " & _Kolumny & " FROM " & _Z
        If _Gdzie.Trim <> "" Then _Sql &= " WHERE " & _Gdzie
        If _Sortuj.Trim <> "" Then _Sql &= " ORDER BY " & _Sortuj
        Try
            Using _Adapter As New SqlDataAdapter(_Sql, Connection_Baza)
                _Adapter.SelectCommand.CommandTimeout = Limit_Czasu(_Limit)
                _Adapter.Fill(_Tabela)
            End Using
        Catch ex As Exception
            If _Pokaz_Blad Then Module_Komunikat.JK_Komunikat(, , "Błąd", ex.Message)
        End Try
        Return _Tabela
    End Function

    ''' <summary>
    ''' Wykonuje polecenie na Connection_Baza i zwraca liczbę zmienionych wierszy; przy błędzie -1
    ''' (i komunikat, gdy _Pokaz_Blad).
    ''' </summary>
    Public Function Tabela_WykonajPolecenie(ByVal _Sql As String, Optional ByVal _Pokaz_Blad As Boolean = True,
                                            Optional ByVal _Limit As Integer = 0) As Integer
        _Blad = True
        Try
            Using _Polecenie As New SqlCommand(_Sql, Connection_Baza)
                _Polecenie.CommandTimeout = Limit_Czasu(_Limit)
                Tabela_WykonajPolecenie = _Polecenie.ExecuteNonQuery()
            End Using
            _Blad = False
        Catch ex As Exception
            If _Pokaz_Blad Then Module_Komunikat.JK_Komunikat(, , "Błąd", ex.Message)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Zakłada tabelę [_Schemat].[_Tabela] z kolumną identyfikatora _Kolumna_ID, gdy jej nie ma.
    ''' Zwraca 0, a -1 gdy się nie udało. Działa w bazie połączenia (_Baza to jej nazwa).
    ''' </summary>
    Public Function Tabela_Dodaj_Jak_Nie_Ma(ByVal _Schemat As String, ByVal _Baza As String, ByVal _Tabela As String,
                                            ByVal _Kolumna_ID As String) As Integer
        Dim _Nazwa As String = "[" & _Schemat & "].[" & _Tabela & "]"
        Tabela_WykonajPolecenie("IF NOT EXISTS (SELECT * FROM sys.objects WHERE object_id = OBJECT_ID(N'" & _Nazwa & "') AND type in (N'U')) " &
                                "CREATE TABLE " & _Nazwa & " ([" & _Kolumna_ID & "] [int] IDENTITY(1,1) NOT NULL)", _Connection_Otwarte(), 0)
        Return If(_Blad, -1, 0)
    End Function

    ''' <summary>
    ''' Dodaje kolumnę _Kolumna typu _Typ (NULL, gdy _Null) z wartością domyślną _Domyslnie, gdy jej nie ma,
    ''' a gdy jest - zmienia jej typ. Zwraca 0, a -1 gdy się nie udało.
    ''' </summary>
    Public Function Tabela_Kolumna_Zmien_Dodaj_Jak_Nie_Ma(ByVal _Schemat As String, ByVal _Baza As String, ByVal _Tabela As String,
                                                          ByVal _Kolumna As String, ByVal _Typ As String, ByVal _Null As Boolean,
                                                          ByVal _Domyslnie As String) As Integer
        Dim _Nazwa As String = "[" & _Schemat & "].[" & _Tabela & "]"
        Dim _Definicja As String = "[" & _Kolumna & "] " & _Typ & IIf(_Null, " NULL", " NOT NULL")
        Tabela_WykonajPolecenie("IF NOT EXISTS (SELECT * FROM sys.columns WHERE object_id = OBJECT_ID(N'" & _Nazwa & "') AND name = N'" & _Kolumna & "') " &
                                "ALTER TABLE " & _Nazwa & " ADD " & _Definicja & IIf(_Domyslnie = "", "", " DEFAULT (" & _Domyslnie & ")") &
                                " ELSE ALTER TABLE " & _Nazwa & " ALTER COLUMN " & _Definicja, _Connection_Otwarte(), 0)
        Return If(_Blad, -1, 0)
    End Function

    ' Błąd polecenia pokazywany jest tylko przy otwartym połączeniu (brak połączenia zgłosił już Ustal_Connection).
    Private Function _Connection_Otwarte() As Boolean
        Return Connection_Baza IsNot Nothing AndAlso Connection_Baza.State = ConnectionState.Open
    End Function

End Module
