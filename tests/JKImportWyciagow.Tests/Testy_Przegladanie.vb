Imports JK_Bibliotekax_4
Imports JK_Import_Wyciagow
Imports Xunit

' J8 and J9: browsing the statements, their items and the documents to settle them with.
<Collection("Program")>
Public Class Testy_Przegladanie
    ''' <summary>
    ''' The one program started by the collection fixture; the classes of the "Program" collection
    ''' share its window, loaded data and registry, so a test that changes a setting puts it back.
    ''' </summary>
    Private ReadOnly P As Program_Fixture

    Public Sub New(Fixture As Program_Fixture)
        P = Fixture
        ' xUnit builds the class anew for every test, so each test begins with the two Pekao
        ' statements just loaded, whatever an earlier test left in the grids.
        P.Wczytaj("Pekao SA (PROFFICE MT940)", IO.Path.Combine(Program_Fixture.Dane, "pekao", "pekao_grudzien.txt"))
    End Sub

    ''' <summary>
    ''' Reads the Kwota cells on the UI thread and sorts them, so the checks do not depend on row
    ''' order; statement 00002/2026, for example, gives 100, 199.99 and 2460.
    ''' </summary>
    Private Function Kwoty_Pozycji() As Double()
        Return P.Na_UI(Function() P.Okno.DGV_Pozycje.Rows.Cast(Of DataGridViewRow).Select(Function(r) CDbl(r.Cells("Kwota").Value)).OrderBy(Function(k) k).ToArray)
    End Function

    ''' <summary>
    ''' Single needs the amount to be unique among the loaded items, which holds for the six Pekao
    ''' amounts; the item's statement is selected first because the items grid shows the items of
    ''' the current statement.
    ''' </summary>
    Private Sub Wybierz_Pozycje(Kwota As Double)
        Dim Guid = JK_Formaty_Bankowe.Dokumenty_MT940_Wyciagi_Pozycje.Single(Function(x) x.Kwota = Kwota).Guid.ToString
        P.Wybierz(P.Okno.DGV_Lista_Wyciagow, "Guid", JK_Formaty_Bankowe.Dokumenty_MT940_Wyciagi_Pozycje.Single(Function(x) x.Kwota = Kwota).Guid_Wyciag.ToString)
        P.Wybierz(P.Okno.DGV_Pozycje, "Guid", Guid)
    End Sub

    <Fact>
    Public Sub Wybrany_wyciag_pokazuje_swoje_pozycje_a_zaznaczone_zawezaja()
        P.Wybierz(P.Okno.DGV_Lista_Wyciagow, "Numer_Wyciągu", "00002/2026")
        Assert.Equal({100, 199.99, 2460}, Kwoty_Pozycji)

        ' Each cell click toggles the check box of that row; a checked statement outweighs the
        ' selected one, here row 0, the 00001/2026 statement with 50, 123 and 861.
        P.Kliknij_Komorke(P.Okno.DGV_Lista_Wyciagow, "JKDGV_Zaznacz", 0)
        Assert.Equal({50, 123, 861}, Kwoty_Pozycji)
        P.Kliknij_Komorke(P.Okno.DGV_Lista_Wyciagow, "JKDGV_Zaznacz", 1)
        Assert.Equal(6, Kwoty_Pozycji.Length)

        ' Unchecking them all shows every item again, until a statement is selected.
        P.Kliknij_Komorke(P.Okno.DGV_Lista_Wyciagow, "JKDGV_Zaznacz", 0)
        P.Kliknij_Komorke(P.Okno.DGV_Lista_Wyciagow, "JKDGV_Zaznacz", 1)
        Assert.Equal(6, Kwoty_Pozycji.Length)
        P.Wybierz(P.Okno.DGV_Lista_Wyciagow, "Numer_Wyciągu", "00001/2026")
        Assert.Equal({50, 123, 861}, Kwoty_Pozycji)
    End Sub

    <Fact>
    Public Sub Pozycja_pokazuje_nierozliczone_dokumenty_swojego_kierunku_i_rachunku()
        Wybierz_Pozycje(861)
        Assert.Equal({"FZ/1/2026"}, P.Kolumna(P.Okno.DGV_Dokumenty, "NumerPelny"))
        Assert.Equal("ALFA", P.Na_UI(Function() P.Okno.TextBox_Kontrahent.Text))

        ' FS/3/2026 is 75 days old: three months back find it, and the number is remembered.
        Wybierz_Pozycje(199.99)
        Assert.Empty(P.Kolumna(P.Okno.DGV_Dokumenty, "NumerPelny"))
        Try
            P.Na_UI(Sub() P.Okno.NumericUpDown_IleCofnacMiesiecy.Value = 3)
            Assert.Equal({"FS/3/2026"}, P.Kolumna(P.Okno.DGV_Dokumenty, "NumerPelny"))
            Assert.Equal("3", JK_Rejestry.Rejestr_Odczytaj("Szukaj miesięcy wstecz"))
        Finally
            P.Na_UI(Sub() P.Okno.NumericUpDown_IleCofnacMiesiecy.Value = 1)
        End Try

        ' FS/1/2026 is planned for the 123,00 receipt: another receipt of ALFA sees it only among all unsettled.
        Wybierz_Pozycje(100)
        Assert.Empty(P.Kolumna(P.Okno.DGV_Dokumenty, "NumerPelny"))
        Try
            P.Na_UI(Sub() P.Okno.CheckBox_Pokaz_All.Checked = True)
            Assert.Equal({"FS/1/2026"}, P.Kolumna(P.Okno.DGV_Dokumenty, "NumerPelny"))
        Finally
            ' Restored in Finally because the fixture is shared, and a later test would otherwise
            ' see every unsettled document.
            P.Na_UI(Sub() P.Okno.CheckBox_Pokaz_All.Checked = False)
        End Try
    End Sub
End Class
