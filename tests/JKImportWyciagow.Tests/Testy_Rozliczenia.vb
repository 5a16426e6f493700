Imports JK_Import_Wyciagow
Imports Xunit

' J10 to J12: searching, planning by hand and removing planned settlements.
<Collection("Program")>
Public Class Testy_Rozliczenia
    ''' <summary>
    ''' Shared with the other classes of the "Program" collection; the Finally blocks below restore
    ''' the check box and the password for the tests that follow.
    ''' </summary>
    Private ReadOnly P As Program_Fixture
    Private ReadOnly Pekao As String = IO.Path.Combine(Program_Fixture.Dane, "pekao", "pekao_grudzien.txt")

    Public Sub New(Fixture As Program_Fixture)
        P = Fixture
    End Sub

    ''' <summary>
    ''' Looks the parsed item up by amount; Single throws when no item or more than one has it, so
    ''' the amount must be unique in the loaded file.
    ''' </summary>
    Private Shared Function Pozycja(Kwota As Double) As JK_Bibliotekax_4.JK_Struktury.JK_MT940_Wyciagi_Class.JK_MT940_Pozycja_Element
        Return JK_Formaty_Bankowe.Dokumenty_MT940_Wyciagi_Pozycje.Single(Function(x) x.Kwota = Kwota)
    End Function

    ''' <summary>
    ''' The plans in force as text such as "1/1 " followed by the item's Guid for document 1 of type
    ''' 1, so they compare directly with the expected strings.
    ''' </summary>
    Private Shared Function Zaplanowane() As String()
        Return Program_Fixture.Sql("SELECT JK_Import_Wyciagow_DokTyp, JK_Import_Wyciagow_DokId, JK_Import_Wyciagow_Pozycja_Guid FROM dbo.JK_Import_Wyciagow WHERE JK_Import_Wyciagow_Rozliczaj = 1").Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0) & "/" & r(1) & " " & r(2))).ToArray
    End Function

    <Fact>
    Public Sub Szukanie_planuje_dokument_ktorego_numer_jest_w_opisie()
        ' With automatic search off the load plans nothing, which the empty check right after it
        ' relies on; the search then runs only from the button.
        P.Na_UI(Sub() P.Okno.CheckBox_Automatycznie_szukaj.Checked = False)
        Try
            P.Wczytaj("Pekao SA (PROFFICE MT940)", Pekao)
            Assert.Empty(Zaplanowane)

            P.Kliknij(P.Okno.Button_SzukajRozliczen)
        Finally
            P.Na_UI(Sub() P.Okno.CheckBox_Automatycznie_szukaj.Checked = True)
        End Try

        ' FS/1/2026 (document 1 of type 1) stands in the description of the 123,00 receipt only.
        Assert.Equal({"1/1 " & Pozycja(123).Guid.ToString}, Zaplanowane)
        ' The found item gets the Piorun image bytes, while the 861 item, which the search did not
        ' plan, keeps no image at all.
        Assert.Equal(P.Okno.pImageByteArray_Piorun, Pozycja(123).Pole_Image_01)
        Assert.Null(Pozycja(861).Pole_Image_01)
    End Sub

    <Fact>
    Public Sub Szukanie_oddaje_okno_takze_po_bledzie()
        P.Na_UI(Sub() P.Okno.CheckBox_Automatycznie_szukaj.Checked = False)
        Try
            P.Wczytaj("Pekao SA (PROFFICE MT940)", Pekao)
            ' The server refuses the connection that would plan the settlement found.
            JK_Bibliotekax_4.Module_JK_Tabele._Serwer_Haslo = "zle"
            Assert.ThrowsAny(Of Exception)(Sub() P.Kliknij(P.Okno.Button_SzukajRozliczen))
        Finally
            JK_Bibliotekax_4.Module_JK_Tabele._Serwer_Haslo = "demo"
            P.Na_UI(Sub() P.Okno.CheckBox_Automatycznie_szukaj.Checked = True)
        End Try

        Assert.True(P.Na_UI(Function() P.Okno.Enabled))
        Assert.False(P.Na_UI(Function() P.Okno.TS_ProgressBar.Visible))
    End Sub

    <Fact>
    Public Sub Rozliczenie_planuje_sie_i_usuwa_recznie()
        P.Wczytaj("Pekao SA (PROFFICE MT940)", Pekao)
        P.Wybierz(P.Okno.DGV_Lista_Wyciagow, "Numer_Wyciągu", "00002/2026")
        P.Wybierz(P.Okno.DGV_Pozycje, "Guid", Pozycja(199.99).Guid.ToString)
        P.Wybierz(P.Okno.DGV_Pozycje, "Guid", Pozycja(2460).Guid.ToString)
        Assert.Equal({"FZ/2/2026"}, P.Kolumna(P.Okno.DGV_Dokumenty, "NumerPelny"))
        P.Wybierz(P.Okno.DGV_Dokumenty, "NumerPelny", "FZ/2/2026")
        ' The button text shows whether the selected item and document form a plan: "Zaplanuj
        ' rozliczenie" when they do not, "Usuń zaplanowane rozliczenie" when they do.
        Assert.Equal("Zaplanuj rozliczenie", P.Na_UI(Function() P.Okno.Button_Rozlicz.Text))

        P.Kliknij(P.Okno.Button_Rozlicz)
        Assert.Equal("Usuń zaplanowane rozliczenie", P.Na_UI(Function() P.Okno.Button_Rozlicz.Text))
        Assert.Contains("2/2 " & Pozycja(2460).Guid.ToString, Zaplanowane)
        Assert.Equal(P.Okno.pImageByteArray_Piorun, Pozycja(2460).Pole_Image_01)

        P.Kliknij(P.Okno.Button_Rozlicz)
        Assert.Equal("Zaplanuj rozliczenie", P.Na_UI(Function() P.Okno.Button_Rozlicz.Text))
        Assert.DoesNotContain("2/2 " & Pozycja(2460).Guid.ToString, Zaplanowane)
        ' After removal the item carries the Puste image, not Nothing as an item that was never
        ' planned does.
        Assert.Equal(P.Okno.pImageByteArray_Puste, Pozycja(2460).Pole_Image_01)
    End Sub

    <Fact>
    Public Sub Usuniecie_rozliczen_zdejmuje_wszystkie_plany()
        P.Wczytaj("Pekao SA (PROFFICE MT940)", Pekao)
        ' Automatic search is on here, so the Pekao load has already planned FS/1/2026 for the
        ' 123,00 receipt.
        Assert.NotEmpty(Zaplanowane)

        P.Kliknij(P.Okno.Button_Usun_Rozliczenia)

        Assert.Empty(Zaplanowane)
        Assert.All(JK_Formaty_Bankowe.Dokumenty_MT940_Wyciagi_Pozycje, Sub(x) Assert.Equal(P.Okno.pImageByteArray_Puste, x.Pole_Image_01))
    End Sub
End Class
