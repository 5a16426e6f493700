''' <summary>
''' Struktury danych wspolne dla programow: podmiot oraz wyciagi bankowe (MT940 i pokrewne).
''' </summary>
Public NotInheritable Class JK_Struktury

    ''' <summary>
    ''' Podmiot (kontrahent) odczytany z opisu operacji.
    ''' </summary>
    Public Class Podmiot
        Public Property Nazwa As String
        Public Property Nazwa1 As String
        Public Property Nazwa2 As String
        Public Property Nazwa3 As String
        Public Property Adres As New Adres_Class

        ''' <summary>
        ''' Zapisuje pelna nazwe i rozbija ja na trzy linie po 50 znakow (Nazwa1..Nazwa3).
        ''' </summary>
        Public Sub Nazwa_rozbij_na_123(ByVal _Nazwa As String)
            Nazwa = (_Nazwa & "").Trim
            Nazwa1 = Mid(Nazwa, 1, 50).Trim
            Nazwa2 = Mid(Nazwa, 51, 50).Trim
            Nazwa3 = Mid(Nazwa, 101, 50).Trim
        End Sub

        ' Siatki pokazuja podmiot jego nazwa.
        Public Overrides Function ToString() As String
            Return Nazwa & ""
        End Function

        Public Class Adres_Class
            Public Property AdresDodatkowy As String

            Public Overrides Function ToString() As String
                Return AdresDodatkowy & ""
            End Function
        End Class
    End Class

    Public NotInheritable Class JK_MT940_Wyciagi_Class

        ''' <summary>
        ''' Lista wczytanych wyciagow. Struktura: przypisanie Nothing zeruje liste, a DodajWyciag
        ''' dziala takze na pustej.
        ''' </summary>
        Public Structure JK_MT940_Wyciagi
            Public Wyciagi() As JK_MT940_Wyciag

            Public Sub DodajWyciag(ByVal _Wyciag As JK_MT940_Wyciag)
                If Wyciagi Is Nothing Then
                    ReDim Wyciagi(0)
                Else
                    ReDim Preserve Wyciagi(Wyciagi.Length)
                End If
                Wyciagi(Wyciagi.Length - 1) = _Wyciag
            End Sub

            ' Puste miejsca tablicy (np. po ReDim) sa pomijane.
            Private Function Lista() As IEnumerable(Of JK_MT940_Wyciag)
                If Wyciagi Is Nothing Then Return New JK_MT940_Wyciag() {}
                Return Wyciagi.Where(Function(w) w IsNot Nothing)
            End Function

            ''' <summary>Liczba wyciagow.</summary>
            Public ReadOnly Property Lenght As Integer
                Get
                    Return Lista.Count
                End Get
            End Property

            ''' <summary>Rozne nazwy baz CDN wyciagow, w kolejnosci wystapienia.</summary>
            Public Function Lista_Baz_CDN() As String()
                Return Lista.Select(Function(w) w.Nazwa_Bazy_CDN & "").Distinct.ToArray
            End Function

            ''' <summary>Wyciagi jednej bazy CDN.</summary>
            Public Function Oddaj_Wyciagi_per_Nazwa_Bazy_CDN(ByVal _Nazwa_Bazy_CDN As String) As JK_MT940_Wyciagi
                Dim Nazwa As String = _Nazwa_Bazy_CDN & ""
                Return New JK_MT940_Wyciagi With {.Wyciagi = Lista.Where(Function(w) (w.Nazwa_Bazy_CDN & "") = Nazwa).ToArray}
            End Function
        End Structure

        ''' <summary>
        ''' Jeden wyciag (dokument): naglowek oraz grupy pozycji.
        ''' </summary>
        Public Class JK_MT940_Wyciag
            Public Property Guid As System.Guid = System.Guid.NewGuid
            Public Property Numer_Rachunku As String
            Public Property Numer_Wyciągu As String
            Public Property Data_Wyciagu As Date
            ' Salda bywaja surowym tekstem z pliku, dlatego sa tekstem.
            Public Property Saldo_Otwarcia As String
            Public Property Saldo_Koncowe As String
            Public Property Saldo_Dostepne As String
            Public Property Nazwa_Bazy_CDN As String
            Public Property Pozycje As JK_MT940_Pozycja() = {}

            ''' <summary>
            ''' Dodaje grupe pozycji i wiaze ja (oraz jej elementy) z tym wyciagiem.
            ''' </summary>
            Public Sub Dodaj_Pozycje(ByVal _Pozycja As JK_MT940_Pozycja)
                _Pozycja.Guid_Wyciag = Guid
                For Each e In _Pozycja.Elementy
                    e.Guid_Wyciag = Guid
                Next
                Dim p = Pozycje
                ReDim Preserve p(p.Length)
                p(p.Length - 1) = _Pozycja
                Pozycje = p
            End Sub
        End Class

        ''' <summary>
        ''' Grupa pozycji wyciagu.
        ''' </summary>
        Public Class JK_MT940_Pozycja
            Public Property Guid As System.Guid = System.Guid.NewGuid
            Public Property Guid_Wyciag As System.Guid
            Public Property Elementy As JK_MT940_Pozycja_Element() = {}

            ''' <summary>
            ''' Dodaje element i wiaze go z ta grupa (i jej wyciagiem).
            ''' </summary>
            Public Sub Dodaj_Element_Pozycji(ByVal _Element As JK_MT940_Pozycja_Element)
                _Element.Guid_Pozycja = Guid
                If Guid_Wyciag <> System.Guid.Empty Then _Element.Guid_Wyciag = Guid_Wyciag
                Dim e = Elementy
                ReDim Preserve e(e.Length)
                e(e.Length - 1) = _Element
                Elementy = e
            End Sub
        End Class

        ''' <summary>
        ''' Pojedyncza operacja wyciagu.
        ''' </summary>
        Public Class JK_MT940_Pozycja_Element

            ''' <summary>
            ''' Kierunek kwoty: wplyw (Kredyt = Przychod = 1) lub wyplata (Debet = Rozchod = -1),
            ''' jak kierunek zapisu kasowo-bankowego.
            ''' Kolejnosc deklaracji jest celowa: dla powtorzonych wartosci ToString (i
            ''' [Enum].GetName) zwraca "Przychod" dla 1 i "Rozchod" dla -1.
            ''' </summary>
            Public Enum Kierunek_Kwoty
                Kredyt = 1
                Przychod = 1
                Rozchod = -1
                Debet = -1
            End Enum

            ' Ikona pozycji (bajty obrazka), np. oznaczenie zaplanowanego rozliczenia; pierwsza kolumna siatki.
            Public Property Pole_Image_01 As Byte()
            Public Property Guid As System.Guid = System.Guid.NewGuid
            Public Property Guid_Wyciag As System.Guid
            Public Property Guid_Pozycja As System.Guid
            ' Daty jako tekst "yyyy-MM-dd".
            Public Property Data_Waluty As String
            Public Property Data_Ksiegowania As String
            Public Property Kierunek As Kierunek_Kwoty
            Public Property Kwota As Double
            Public Property Litera_Kodu_Waluty As String
            Public Property Kod_Tranzakcji As String
            Public Property Referencje_klienta As String
            Public Property Referencje_banku As String
            Public Property Opis_Tranzakcji As String
            Public Property Dodatkowy_opis As String
            Public Property Rachunek_Klienta As String
            Public Property Podmiot As New Podmiot
        End Class

    End Class

End Class
