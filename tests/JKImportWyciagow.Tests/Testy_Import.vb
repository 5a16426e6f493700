Imports JK_Bibliotekax_4
Imports JK_Import_Wyciagow
Imports Xunit

' J13: the import into the ERP, as the demo runs it without a licence.
<Collection("Program")>
Public Class Testy_Import
    Private ReadOnly P As Program_Fixture

    Public Sub New(Fixture As Program_Fixture)
        P = Fixture
    End Sub

    <Fact>
    Public Sub Import_tworzy_raport_zapisy_i_rozliczenia_pierwszego_wyciagu()
        P.Wczytaj("mBank (MT940)", IO.Path.Combine(Program_Fixture.Dane, "mbank", "mbank_grudzien.txt"))
        Dim Pozycje = JK_Formaty_Bankowe.Dokumenty_MT940_Wyciagi_Pozycje.ToArray
        ' Searching after the load planned FS/2/2026 (its number) and DEL/1/2026 (its Elixir line).
        Assert.Equal(2, Program_Fixture.Sql("SELECT * FROM dbo.JK_Import_Wyciagow WHERE JK_Import_Wyciagow_Rozliczaj = 1").Rows.Count)

        P.Kliknij(P.Okno.Button_Zapisz)

        Dim Linie = P.Na_UI(Function() Module_Form_Status.Form_Status_Formatka.ListView_Opis.Items.Cast(Of ListViewItem).Select(Function(i) i.Text).ToArray)
        Assert.Contains(Linie, Function(l) l.EndsWith("wersja DEMO przenosi 1 wyciąg oraz max 10 pozycji."))
        ' An item without an account, and one whose account nobody has, are booked to customer 1.
        Assert.Contains(Linie, Function(l) l.StartsWith("Brak podmiotu z rachunkiem: puste pole nr rachunku") AndAlso l.EndsWith("!NIEOKREŚLONY!"))
        Assert.Contains("Brak podmiotu z rachunkiem: 11114020040000888877776666 zostanie użyty kontrahent !NIEOKREŚLONY!", Linie)
        Assert.Contains("Liczba rozliczeń do przeniesienia: 2", Linie)
        Assert.Equal("Koniec importu.", Linie.Last)
        Assert.DoesNotContain(Linie, Function(l) l.StartsWith("Błąd"))

        ' The demo takes the first statement only: one report, its number as the foreign number.
        Dim Raport = Program_Fixture.Sql("SELECT BRp_BRpID, BRp_NumerObcy, BRp_DataOtw, BRp_DataZam FROM CDN.BnkRaporty").Rows.Cast(Of DataRow).Single
        Assert.Equal({"00011", "2026-12-01", "2026-12-01"}, {Raport(1), Format(Raport(2), "yyyy-MM-dd"), Format(Raport(3), "yyyy-MM-dd")})
        Dim Zapisy = Program_Fixture.Sql("SELECT z.BZp_Kwota, z.BZp_Kierunek, d.DDf_Symbol, z.BZp_PodmiotTyp, z.BZp_PodmiotID, z.BZp_ImportRowId FROM CDN.BnkZapisy z INNER JOIN CDN.DokDefinicje d ON d.DDf_DDfID = z.BZp_DDfID WHERE z.BZp_BRpID = " & Raport(0) & " ORDER BY z.BZp_BZpID").Rows.Cast(Of DataRow).ToArray
        Assert.Equal({"500 1 BP 1 3", "350 -1 BW 3 1", "45,9 -1 BW 1 1", "75 -1 BW 1 1"}, Zapisy.Select(Function(r) CStr(CDbl(r(0)) & " " & r(1) & " " & r(2) & " " & r(3) & " " & r(4))))
        Assert.Equal(Pozycje.Take(4).Select(Function(x) x.Guid.ToString), Zapisy.Select(Function(r) r(5).ToString))

        ' The planned documents are settled with the new records and leave the documents to settle.
        Assert.Equal(2, Program_Fixture.Sql("SELECT * FROM dbo.JK_Import_Wyciagow w INNER JOIN CDN.BnkZapisy z ON z.BZp_BZpID = w.JK_Import_Wyciagow_DokIdKb").Rows.Count)
        Dim Nierozliczone = Program_Fixture.Sql("SELECT NumerPelny FROM dbo.JK_Rozliczenia_View").Rows.Cast(Of DataRow).Select(Function(r) r(0).ToString).ToArray
        Assert.DoesNotContain("FS/2/2026", Nierozliczone)
        Assert.DoesNotContain("DEL/1/2026", Nierozliczone)
        Assert.False(P.Na_UI(Function() P.Okno.Button_Zapisz.Enabled))
    End Sub
End Class
