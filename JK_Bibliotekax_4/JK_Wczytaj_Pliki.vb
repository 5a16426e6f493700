''' <summary>
''' Wczytywanie plikow z danymi.
''' </summary>
Public Module JK_Wczytaj_Pliki

    ''' <summary>
    ''' Wczytuje plik CSV do tabeli (wszystkie kolumny tekstowe, puste pola jako null) i zwraca
    ''' wiersze spelniajace _Filtr (wyrazenie DataTable.Select, "" = wszystkie).
    ''' Pola w cudzyslowach moga zawierac separator. _Naglowek: pierwszy wiersz podaje nazwy
    ''' kolumn; kolumny bez nazwy (lub z powtorzona nazwa) i bez naglowka nazywaja sie
    ''' "Kolumna_N" (N od 1). _Kodowanie: nazwa kodowania, "" = UTF-8, a gdy plik nim nie jest,
    ''' Windows-1250. _Pokaz_Komunikat: blad jest pokazywany (na _Form) i wynikiem jest pusta
    ''' tabela; inaczej wyjatek przechodzi do wywolujacego.
    ''' </summary>
    Public Function Wczytaj_plik_CSV(ByVal _Form As Object, ByVal _Folder As String, ByVal _Plik As String, ByVal _Separator As Char,
                                     ByVal _Kodowanie As String, ByVal _Filtr As String,
                                     ByVal _Pokaz_Komunikat As Boolean, ByVal _Naglowek As Boolean) As DataTable
        Dim Tabela As New DataTable
        Try
            Dim Sciezka As String = _Folder & _Plik
            Dim Bajty As Byte() = IO.File.ReadAllBytes(Sciezka)
            Dim Kodowanie As System.Text.Encoding
            If (_Kodowanie & "").Trim <> "" Then
                Kodowanie = System.Text.Encoding.GetEncoding(_Kodowanie.Trim)
            Else
                Kodowanie = New System.Text.UTF8Encoding(False, True)
                Try
                    Kodowanie.GetString(Bajty)
                Catch ex As System.Text.DecoderFallbackException
                    Kodowanie = System.Text.Encoding.GetEncoding(1250)
                End Try
            End If

            Using Parser As New FileIO.TextFieldParser(New IO.StreamReader(New IO.MemoryStream(Bajty), Kodowanie, True))
                Parser.SetDelimiters(_Separator.ToString)
                Parser.HasFieldsEnclosedInQuotes = True
                Dim Pierwszy As Boolean = _Naglowek
                Do Until Parser.EndOfData
                    Dim Pola As String() = Parser.ReadFields
                    If Pola Is Nothing Then Continue Do
                    For i As Integer = Tabela.Columns.Count To Pola.Length - 1
                        Dim Nazwa As String = IIf(Pierwszy, Pola(i).Trim, "")
                        If Nazwa = "" OrElse Tabela.Columns.Contains(Nazwa) Then Nazwa = "Kolumna_" & (i + 1)
                        Tabela.Columns.Add(Nazwa, GetType(String))
                    Next
                    If Pierwszy Then
                        Pierwszy = False
                        Continue Do
                    End If
                    Dim Wiersz As DataRow = Tabela.NewRow
                    For i As Integer = 0 To Pola.Length - 1
                        If Pola(i) <> "" Then Wiersz(i) = Pola(i)
                    Next
                    Tabela.Rows.Add(Wiersz)
                Loop
            End Using

            If (_Filtr & "").Trim <> "" Then
                ' Wiersze w kolejnosci pliku (sam Select moze zwrocic je w innej).
                Dim Wynik As DataTable = Tabela.Clone
                Dim Wybrane As New HashSet(Of DataRow)(Tabela.Select(_Filtr))
                For Each r As DataRow In Tabela.Rows
                    If Wybrane.Contains(r) Then Wynik.ImportRow(r)
                Next
                Tabela = Wynik
            End If

        Catch ex As Exception
            If Not _Pokaz_Komunikat Then Throw
            JK_Komunikat(TryCast(_Form, IWin32Window), MessageBoxIcon.Error, "Błąd", ex.Message)
            Tabela = New DataTable
        End Try

        Return Tabela
    End Function

End Module
