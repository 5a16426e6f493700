Imports JK_Import_Wyciagow
Imports Xunit

' J2 to J7: each bank format loaded from its entry in the bank list, as the user does it.
<Collection("Program")>
Public Class Testy_Wczytywanie
    Private ReadOnly P As Program_Fixture

    Public Sub New(Fixture As Program_Fixture)
        P = Fixture
    End Sub

    ''' <summary>
    ''' A copy of the program's item list in the order the reader added the items, taken when called
    ''' so each check sees the latest load.
    ''' </summary>
    Private Shared Function Pozycje() As JK_Bibliotekax_4.JK_Struktury.JK_MT940_Wyciagi_Class.JK_MT940_Pozycja_Element()
        Return JK_Formaty_Bankowe.Dokumenty_MT940_Wyciagi_Pozycje.ToArray
    End Function

    <Fact>
    Public Sub Pekao_czyta_dwa_wyciagi_z_pliku_IBM852()
        ' The Polish letters in the first item's description come out intact only if the file's
        ' code page is decoded correctly; the balances are shown with two decimals and a comma.
        P.Wczytaj("Pekao SA (PROFFICE MT940)", IO.Path.Combine(Program_Fixture.Dane, "pekao", "pekao_grudzien.txt"))

        Assert.Equal({"00001/2026", "00002/2026"}, P.Kolumna(P.Okno.DGV_Lista_Wyciagow, "Numer_Wyciągu"))
        Assert.Equal({"64124000010000000012345678", "64124000010000000012345678"}, P.Kolumna(P.Okno.DGV_Lista_Wyciagow, "Numer_Rachunku"))
        Assert.Equal({"10000,00", "9312,00"}, P.Kolumna(P.Okno.DGV_Lista_Wyciagow, "Saldo_Otwarcia"))
        ' Amounts are positive whatever the direction, which is kept in Kierunek; the first three
        ' belong to statement 00001/2026, the last three to 00002/2026.
        Assert.Equal({123, 861, 50, 2460, 199.99, 100}, Pozycje.Select(Function(x) x.Kwota))
        Assert.Equal("PRZELEW PRZYCHODZĄCY Zapłata za FS/1/2026 ŁÓDŹ, ŻÓŁTA 5", Pozycje(0).Dodatkowy_opis)
        Assert.Equal("88102010260000000011112222", Pozycje(1).Rachunek_Klienta)
        Assert.Equal("2026-12-01", Pozycje(1).Data_Ksiegowania)
        ' The 50 item carries no customer account; null and empty are both accepted.
        Assert.True(String.IsNullOrEmpty(Pozycje(2).Rachunek_Klienta))
        Assert.Equal({"Przychod", "Rozchod", "Przychod", "Rozchod", "Przychod", "Przychod"}, Pozycje.Select(Function(x) x.Kierunek.ToString))
        Assert.True(P.Na_UI(Function() P.Okno.Button_Zapisz.Enabled))
    End Sub

    <Fact>
    Public Sub MBank_czyta_dwa_wyciagi_z_kontrahentami()
        P.Wczytaj("mBank (MT940)", IO.Path.Combine(Program_Fixture.Dane, "mbank", "mbank_grudzien.txt"))

        Assert.Equal({"00011", "00012"}, P.Kolumna(P.Okno.DGV_Lista_Wyciagow, "Numer_Wyciągu"))
        Assert.Equal({"5000,00", "5104,10"}, P.Kolumna(P.Okno.DGV_Lista_Wyciagow, "Saldo_Otwarcia"))
        Assert.Equal({500, 350, 45.9, 75, 1230, 12}, Pozycje.Select(Function(x) x.Kwota))
        Assert.Equal("Płatność FS/2/2026", Pozycje(0).Opis_Tranzakcji)
        Assert.Equal("92114020040000333344445555", Pozycje(0).Rachunek_Klienta)
        ' The name and the city are joined with no space between them.
        Assert.Equal("BETA SPÓŁKA AKCYJNAWARSZAWA", Pozycje(0).Podmiot.Nazwa)
        Assert.Equal("REF1", Pozycje(0).Referencje_klienta)
        Assert.Equal({"Przychod", "Rozchod", "Rozchod", "Rozchod", "Przychod", "Rozchod"}, Pozycje.Select(Function(x) x.Kierunek.ToString))
        ' Every statement is tagged with the database chosen in the window.
        Assert.All(JK_Formaty_Bankowe.Dokumenty_MT940_Wyciagi.Wyciagi, Sub(w) Assert.Equal("CDN_DEMO", w.Nazwa_Bazy_CDN))
    End Sub

    <Fact>
    Public Sub MBank_ze_znacznikami_czyta_pozycje_z_opisem_i_bez_niego()
        Dim Plik = IO.Path.Combine(Program_Fixture.Dane, "mbank", "mbank_znaczniki.txt")
        ' Unchecked so the reader asks for a file, which Plik answers; the reader is called
        ' directly rather than through Wczytaj and the bank list.
        P.Na_UI(Sub() P.Okno.CheckBox1.Checked = False)
        P.Wykonaj(Sub() JK_Formaty_Bankowe.Wczytaj_PLIK_mBank_MT940(P.Okno), Program_Fixture.Plik(Plik))

        ' The 20,00 and 15,00 fees have no ":86:"; the last item of the first statement keeps its whole description.
        Assert.Equal({"00031", "00032"}, JK_Formaty_Bankowe.Dokumenty_MT940_Wyciagi.Wyciagi.Select(Function(w) w.Numer_Wyciągu))
        Assert.Equal({500, 20, 30, 40, 15}, Pozycje.Select(Function(x) x.Kwota))
        Assert.Equal({"Przychod", "Rozchod", "Rozchod", "Rozchod", "Rozchod"}, Pozycje.Select(Function(x) x.Kierunek.ToString))
        ' Items without ":86:" have Nothing as their description, not an empty string.
        Assert.Equal({"Zapłata FS/4/2026", Nothing, "Opłata za prowadzenie rachunku i karty w grudniu 2026", "Zwrot zaliczki", Nothing}, Pozycje.Select(Function(x) x.Opis_Tranzakcji))
        Assert.Equal({"BANK7", "BANK8", "BANK9", "BANK10", "BANK11"}, Pozycje.Select(Function(x) x.Referencje_banku))
    End Sub

    <Fact>
    Public Sub ING_czyta_csv_z_rachunkiem_odbiorcy()
        P.Wczytaj("ING (MT940)", IO.Path.Combine(Program_Fixture.Dane, "ing", "ing_2026_12.csv"))

        ' The CSV statement takes its number from the file name, ending in the name without its
        ' extension.
        Assert.EndsWith("ing_2026_12", P.Kolumna(P.Okno.DGV_Lista_Wyciagow, "Numer_Wyciągu").Single)
        Assert.Equal({861, 1250.5, 15}, Pozycje.Select(Function(x) x.Kwota))
        Assert.Equal({"Rozchod", "Przychod", "Rozchod"}, Pozycje.Select(Function(x) x.Kierunek.ToString))
        ' For this outgoing item the recipient's account becomes the customer account.
        Assert.Equal("88102010260000000011112222", Pozycje(0).Rachunek_Klienta)
        Assert.Contains("Zapłata FV/2026/12/045", Pozycje(0).Opis_Tranzakcji)
        Assert.Equal("2026-12-05", Pozycje(0).Data_Ksiegowania)
    End Sub

    <Fact>
    Public Sub IPKO_czyta_csv_z_rachunkiem_nadawcy()
        P.Wczytaj("iPKO (MT940)", IO.Path.Combine(Program_Fixture.Dane, "ipko", "ipko_2026_12.csv"))

        Assert.Equal({500, 30}, Pozycje.Select(Function(x) x.Kwota))
        ' For this incoming item the sender's account becomes the customer account.
        Assert.Equal("92114020040000333344445555", Pozycje(0).Rachunek_Klienta)
        Assert.Equal({"Przychod", "Rozchod"}, Pozycje.Select(Function(x) x.Kierunek.ToString))
    End Sub

    <Fact>
    Public Sub Historia_karty_daje_wyciag_na_kazda_operacje()
        P.Wczytaj("mBank (wyciąg z kart)", IO.Path.Combine(Program_Fixture.Dane, "karty", "historia.dat"))

        ' One statement per card operation, numbered in sequence.
        Assert.Equal({"K/2026/12/01", "K/2026/12/02", "K/2026/12/03"}, P.Kolumna(P.Okno.DGV_Lista_Wyciagow, "Numer_Wyciągu"))
        ' Unlike the MT940 and CSV readers, card amounts keep their sign: spending is negative,
        ' the incoming 25 positive, and Kierunek agrees with the sign.
        Assert.Equal({-12.34, -120.5, 25}, Pozycje.Select(Function(x) x.Kwota))
        Assert.Equal({"Rozchod", "Rozchod", "Przychod"}, Pozycje.Select(Function(x) x.Kierunek.ToString))
        Assert.Equal("Zakup Sklep ŻABKA Łódź", Pozycje(0).Opis_Tranzakcji)
    End Sub

    <Fact>
    Public Sub Folder_wczytuje_dobre_pliki_a_o_uszkodzonym_mowi()
        Dim Komunikaty As New List(Of String)
        P.Wczytaj("Pekao SA (PROFFICE MT940)", IO.Path.Combine(Program_Fixture.Dane, "folder_pekao"), Program_Fixture.Komunikat(Komunikaty))

        ' One message box, for the damaged file; the good file still gives statement 00003/2026.
        Assert.Single(Komunikaty)
        Assert.Equal({"00003/2026"}, P.Kolumna(P.Okno.DGV_Lista_Wyciagow, "Numer_Wyciągu"))
        Assert.Equal({123, 861, 50}, Pozycje.Where(Function(x) x.Guid_Wyciag = JK_Formaty_Bankowe.Dokumenty_MT940_Wyciagi.Wyciagi(0).Guid).Select(Function(x) x.Kwota))

        ' The CSV readers join the folder and the file name that the folder's listing gives.
        P.Wczytaj("ING (MT940)", IO.Path.Combine(Program_Fixture.Dane, "ing"))
        ' The folder load gives the same three items as loading the CSV file alone.
        Assert.Equal({861, 1250.5, 15}, Pozycje.Select(Function(x) x.Kwota))
    End Sub
End Class
