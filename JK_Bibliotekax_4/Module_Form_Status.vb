Imports System.Data.SqlClient

''' <summary>
''' Okno stanu, do którego program pisze przebieg długich prac (importu). Opis zaczynający się od
''' #Z, #C, #S, #P, #N lub #R dostaje kolor (zielony, czerwony, niebieski, fioletowy, granatowy, brązowy),
''' sam znacznik nie jest pokazywany. Po Form_Status_Dodaj_Opis_Ustaw_Baza_KNF(True) każdy opis trafia
''' też do tabeli dbo.JK_Stat (aplikacja, stanowisko, opis, kolor, data).
''' </summary>
Public Module Module_Form_Status

    Private _Okno As Form_Status
    Private _Zapisuj_Do_Bazy As Boolean = False
    Private ReadOnly _Kolory() As Color = {Color.Green, Color.Red, Color.Blue, Color.Purple, Color.Navy, Color.Brown}

    ''' <summary>Okno stanu; tworzone, gdy go jeszcze nie ma.</summary>
    Public ReadOnly Property Form_Status_Formatka As Form_Status
        Get
            If _Okno Is Nothing OrElse _Okno.IsDisposed Then _Okno = New Form_Status
            Return _Okno
        End Get
    End Property

    ''' <summary>
    ''' Dopisuje opis do okna stanu (pokazując je). _Pogrubienie - opis pogrubiony, _Tytul - nowy tytuł okna,
    ''' _Komunikat - opis także w komunikacie, _Bez_Bazy - opis nie trafia do dbo.JK_Stat.
    ''' </summary>
    Public Sub Form_Status_Dodaj_Opis(ByVal _Opis As String, Optional ByVal _Pogrubienie As Boolean = False,
                                      Optional ByVal _Tytul As String = "", Optional ByVal _Komunikat As Boolean = False,
                                      Optional ByVal _Bez_Bazy As Boolean = False)
        Dim _Znacznik As String = ""
        Dim _Kolor As Color = Color.Black
        _Opis = "" & _Opis
        If _Opis.Length >= 2 AndAlso _Opis.StartsWith("#") AndAlso "ZCSPNR".Contains(_Opis.Substring(1, 1)) Then
            _Znacznik = _Opis.Substring(1, 1)
            _Kolor = _Kolory("ZCSPNR".IndexOf(_Znacznik))
            _Opis = _Opis.Substring(2)
        End If

        With Form_Status_Formatka
            If _Tytul <> "" Then .Text = _Tytul
            .Dodaj(_Opis, _Kolor, _Pogrubienie)
            If Not .Visible Then .Show()
            .Refresh()
        End With
        If _Komunikat Then MessageBox.Show(_Opis, Application.ProductName)

        If _Zapisuj_Do_Bazy AndAlso Not _Bez_Bazy Then
            Try
                Using _Polecenie As New SqlCommand("INSERT INTO dbo.JK_Stat (STAT_Aplikacja, STAT_Stanowisko, STAT_Opis, STAT_Kolor, STAT_Data) " &
                                                   "VALUES (@Aplikacja, @Stanowisko, @Opis, @Kolor, @Data)", Module_JK_Tabele.Connection_Baza)
                    _Polecenie.Parameters.AddWithValue("@Aplikacja", My.Application.Info.AssemblyName.Trim)
                    _Polecenie.Parameters.AddWithValue("@Stanowisko", My.Computer.Name.Trim)
                    _Polecenie.Parameters.AddWithValue("@Opis", _Opis)
                    _Polecenie.Parameters.AddWithValue("@Kolor", _Znacznik)
                    _Polecenie.Parameters.AddWithValue("@Data", Now)
                    _Polecenie.ExecuteNonQuery()
                End Using
            Catch ex As Exception
                ' Opis został pokazany w oknie; brak zapisu w bazie nie przerywa pracy programu.
            End Try
        End If
    End Sub

    ''' <summary>Opis diagnostyczny; pokazywany jak zwykły opis.</summary>
    Public Sub Form_Status_Dodaj_Opis_Debug(ByVal _Opis As String, Optional ByVal _Pogrubienie As Boolean = False)
        Form_Status_Dodaj_Opis(_Opis, _Pogrubienie)
    End Sub

    ''' <summary>Włącza (True) lub wyłącza zapis opisów okna stanu do dbo.JK_Stat.</summary>
    Public Sub Form_Status_Dodaj_Opis_Ustaw_Baza_KNF(ByVal _Wlacz As Boolean)
        _Zapisuj_Do_Bazy = _Wlacz
    End Sub

    ''' <summary>Zamyka okno stanu; następny opis otwiera nowe, puste okno.</summary>
    Public Sub Form_Status_Zamknij_Okno()
        If _Okno IsNot Nothing Then _Okno.Dispose()
        _Okno = Nothing
    End Sub

End Module

''' <summary>
''' Okno stanu: na górze ostatni opis (Label_Opis), pod nim lista wszystkich opisów (ListView_Opis,
''' jeden wiersz listy na linię opisu, w kolorze opisu). Ukrytą listę pokazuje kliknięcie ostatniego opisu
''' albo opis błędu.
''' </summary>
Public Class Form_Status
    Inherits Form

    Public Label_Opis As New Label With {.Dock = DockStyle.Top, .Height = 40, .AutoEllipsis = True, .Padding = New Padding(4),
                                         .TextAlign = ContentAlignment.MiddleLeft}
    Public ListView_Opis As New ListView With {.Dock = DockStyle.Fill, .View = View.Details, .FullRowSelect = True,
                                               .HeaderStyle = ColumnHeaderStyle.None}

    Public Sub New()
        Text = "Status"
        ClientSize = New Size(700, 340)
        ListView_Opis.Columns.Add("Opis", 1500)
        Controls.Add(ListView_Opis)
        Controls.Add(Label_Opis)
        AddHandler Label_Opis.Click, Sub() Pokaz_Liste()
    End Sub

    Public Sub Dodaj(ByVal _Opis As String, ByVal _Kolor As Color, ByVal _Pogrubienie As Boolean)
        Label_Opis.Text = _Opis.Replace(vbCr, "").Replace(vbLf, " ")
        Label_Opis.ForeColor = _Kolor
        For Each _Linia As String In _Opis.Replace(vbCrLf, vbLf).Split(CChar(vbLf))
            Dim _Wiersz As ListViewItem = ListView_Opis.Items.Add(_Linia)
            _Wiersz.ForeColor = _Kolor
            If _Pogrubienie Then _Wiersz.Font = New Font(ListView_Opis.Font, FontStyle.Bold)
            _Wiersz.EnsureVisible()
        Next
        ' Opis błędu (czerwony) pokazuje ukrytą listę, żeby użytkownik go nie przeoczył.
        If _Kolor = Color.Red Then Pokaz_Liste()
    End Sub

    ''' <summary>Ukrywa listę opisów; okno pokazuje wtedy tylko ostatni opis.</summary>
    Public Sub Form_Status_Ukryj_Liste()
        ListView_Opis.Visible = False
        ClientSize = New Size(ClientSize.Width, Label_Opis.Height)
    End Sub

    Private Sub Pokaz_Liste()
        If ListView_Opis.Visible Then Exit Sub
        ClientSize = New Size(ClientSize.Width, 340)
        ListView_Opis.Visible = True
    End Sub

End Class
