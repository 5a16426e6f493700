' Sets up the form when it loads. It shows both status strips, stores a time-based value under
' "Parametry2", applies the company setting to the form, reads the months-back setting and then
' builds three grids. The statement list and the statement positions are bound to the MT940
' statement sources. The positions grid is registered as a child of the statement list, matched by
' the statement's Guid against the position's Guid_Wyciag. The documents grid reads from a query
' that left-joins JK_Rozliczenia_View to JK_Import_Wyciagow on document id and document type. The
' positions grid has to exist before the link can be registered, and _load is cleared only after
' all three grids are ready.
Imports JK_Bibliotekax_4
Imports JK_Bibliotekax_4.Module_JK_Licencja
Imports JK_Bibliotekax_4.Module_JK_Extension
Imports JK_Bibliotekax_4.JK_Struktury.JK_MT940_Wyciagi_Class.JK_MT940_Wyciagi
Imports JK_Bibliotekax_4.JK_Struktury.JK_MT940_Wyciagi_Class
Imports JK_Bibliotekax_4.Module_JK_Funkcje
Imports JK_Bibliotekax_4.JKDGV_Class
Imports JK_Bibliotekax_4.JKDGV_Class.JKDGV_Header
Imports JK_Bibliotekax_4.JKDGV_Class.Kolumny_Class


Partial Public Class Form1
    Inherits JK_Bibliotekax_4.Form_Pusta


    ''' <summary>
    ''' Runs once, on the form's Load event, and builds the grids in a fixed order: statement list,
    ''' positions, then documents. Moving the statement-list setup after the link call, or the link
    ''' call before JKDGV_Pozycje is assigned, would pass a Nothing child grid to the link.
    ''' Everything here runs on the UI thread, so a slow source query delays the first display of
    ''' the form.
    ''' </summary>
    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Both strips are forced visible at load, so their visibility does not depend on the
        ' designer setting.
        SS_Dolny.Visible = True
        SS_Gorny.Visible = True

        _Czy_Wersja_Demo = _Czy_Wersja_Demo
        _Licencja_WersjaNr = _Licencja_WersjaNr


        ' The stored value is built from Now.ToString with a fixed number appended, passed through
        ' JK_Kr twice. Because it depends on the current time, it differs on every load. The final
        ' False is passed through unchanged to Rejestr_Zapisz.
        JK_Rejestry.Rejestr_Zapisz("Parametry2", JK_Kr(JK_Kr(Now.ToString & 12345, True, ""), True, ""), False)

        ' The company setting is applied to this form before any grid exists, so whatever it
        ' changes on the form is already in place when the grids are built.
        JK_Wielofirmowosc_Module.JK_OPT_Wielofirmowosc(Me, False)
        ' Processes the window messages queued so far, so the form can repaint after the company
        ' setting is applied and before the long grid setup blocks the UI thread.
        My.Application.DoEvents()


        ' Selects the first entry. This throws ArgumentOutOfRangeException if the combo box has no
        ' items at this point.
        ComboBox_Rejestr.SelectedIndex = 0
        ' The stored text, with "1" supplied as the default argument, is converted implicitly to
        ' the control's Decimal value. Text that is not a number throws InvalidCastException. A
        ' number outside the control's Minimum and Maximum throws ArgumentOutOfRangeException, for
        ' example "0" when the Minimum is 1.
        NumericUpDown_IleCofnacMiesiecy.Value = JK_Rejestry.Rejestr_Odczytaj_DopiszJakNieMa("Szukaj miesięcy wstecz", "1")


        '1
        '    LISTA WYCIĄGÓW
        '--------------
        '    Dokumenty_MT940_Wyciagi

        Dim JKDGV_Kolumny_Lista_Wyciagow = New Kolumny_Class
        ' Builds the statement-list grid over DGV_Lista_Wyciagow. The CheckBox and Button passed
        ' in are new instances identified only by name, with edit-on-grid off and auto-search on.
        ' The source type is Dokumenty_MT940_Wyciagi, and both the filter and sort strings are
        ' empty, so no extra condition or ordering is given here. The collection of the same name
        ' is passed last as the data.
        JKDGV_Lista_Wyciagow = New JKDGV_Class(DGV_Lista_Wyciagow, JKDGV_Kolumny_Lista_Wyciagow,
                                               New CheckBox() With {.Name = "CheckBox_EditOnGrid", .Checked = False},
                                               Nothing, Nothing, Nothing,
                                               New CheckBox() With {.Name = "CheckBox_AutoSzukanie", .Checked = True},
                                               New Button() With {.Name = "Button_Odswiez"},
                                               True,
                                               Nothing, Nothing, Nothing, Nothing, Nothing,
                                               DataSource_Type_Enum.Dokumenty_MT940_Wyciagi, Nothing, Nothing,
                                               "", "", False,
                                               -1, Nothing, Dokumenty_MT940_Wyciagi)

        ' The statement list shows no summary row.
        JKDGV_Lista_Wyciagow.WierszSumowania_Ukryj()
        ' Nazwa_Bazy_CDN and Pozycje are hidden. Each hide is followed by a column-parameter
        ' change with the eighth argument set to True, so that flag is set on both hidden columns
        ' and on no other column of this grid.
        JKDGV_Lista_Wyciagow.Ukryj_Kolumne("Nazwa_Bazy_CDN")
        JKDGV_Kolumny_Lista_Wyciagow.Zmien_Parametry_Kolumny(DGV_Lista_Wyciagow, "Nazwa_Bazy_CDN", Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, True, Nothing, Nothing)
        JKDGV_Lista_Wyciagow.Ukryj_Kolumne("Pozycje")
        JKDGV_Kolumny_Lista_Wyciagow.Zmien_Parametry_Kolumny(DGV_Lista_Wyciagow, "Pozycje", Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, True, Nothing, Nothing)

        ' Removes the two add-to-list filter entries and the edit-and-number and jump-to-first and
        ' jump-to-last entries from this grid's context menu. Other menu entries stay available.
        JKDGV_Lista_Wyciagow.Ukryj_Menu(Ukryj_Menu_Enum.Menu_Filtry_Dodaj_Do_Listy_Bez_Autoodswiezenia)
        JKDGV_Lista_Wyciagow.Ukryj_Menu(Ukryj_Menu_Enum.Menu_Filtry_Dodaj_Do_Listy_Z_Autoodswiezeniem)
        JKDGV_Lista_Wyciagow.Ukryj_Menu(Ukryj_Menu_Enum.Pozostale_Funkcje_Edytuj_Zaznaczone_Komorki_I_Numeruj_Kolejno)
        JKDGV_Lista_Wyciagow.Ukryj_Menu(Ukryj_Menu_Enum.Pozostale_Funkcje_Przejdz_Do_Ostatniego_Rekordu_W_Tabeli)
        JKDGV_Lista_Wyciagow.Ukryj_Menu(Ukryj_Menu_Enum.Pozostale_Funkcje_Przejdz_Do_Pierwszego_Rekordu_W_Tabeli)

        ' Registers Button_Filtruj_Pozycje with the statement grid, so the grid's check state
        ' governs whether the button is enabled instead of a fixed setting.
        JKDGV_Lista_Wyciagow.Dodaj_Control_Do_EnabledAfterCheck(Button_Filtruj_Pozycje)


        '2 ********************************************************************************************************************
        '    POZYCJE LISTY
        ''-----------------------
        '    Dokumenty_MT940_Wyciagi_Pozycje
        Dim JKDGV_Kolumny_Pozycje = New Kolumny_Class
        ' Builds the positions grid with the same control arguments as the statement list but the
        ' Dokumenty_MT940_Wyciagi_Pozycje source. Its sort string is "Pole_Image_01 desc", so
        ' positions are ordered by the image column, descending. The filter string stays empty.
        JKDGV_Pozycje = New JKDGV_Class(DGV_Pozycje, JKDGV_Kolumny_Pozycje,
                                        New CheckBox() With {.Name = "CheckBox_EditOnGrid", .Checked = False},
                                        Nothing, Nothing, Nothing,
                                        New CheckBox() With {.Name = "CheckBox_AutoSzukanie", .Checked = True},
                                        New Button() With {.Name = "Button_Odswiez"},
                                        True, Nothing, Nothing,
                                        Nothing, Nothing, Nothing,
                                        DataSource_Type_Enum.Dokumenty_MT940_Wyciagi_Pozycje, Nothing,
                                        Nothing, "", "Pole_Image_01 desc",
                                        False, -1, Nothing,
                                        Dokumenty_MT940_Wyciagi_Pozycje)

        ' The image column is renamed to "Rozliczaj", the same header the documents grid gives its
        ' visible image column, so both grids label the marker column alike.
        JKDGV_Pozycje.Ustaw_HeaderText_Kolumny("Pole_Image_01", "Rozliczaj")


        ' Pole_Image_01 is shown explicitly. Its parameters are then changed: the first flag is
        ' True, the eighth is False, it becomes an image column and its data type is Obrazek.
        JKDGV_Pozycje.Pokaz_Kolumne("Pole_Image_01")

        JKDGV_Kolumny_Pozycje.Zmien_Parametry_Kolumny(DGV_Pozycje, "Pole_Image_01", True, Nothing, Nothing,
                                                   Nothing, Nothing, Nothing, Nothing, False,
                                                   DGV_Typ_Kolumny_Enum.Kolumna_Image,
                                                   Kolumna_Class.SQL_DataColumn_Typ_Danych_Enum.Obrazek)

        ' The positions grid gets the read-only menu set, in line with the grid's edit-on-grid
        ' checkbox being off. Right after this call the grid is registered as the statement list's
        ' child.
        JKDGV_Pozycje.Ukryj_Menu_Tylko_Odczyt_Danych()


        '1.1
        '    PODRZĘDNY Z LISTY WYCIĄGI NAD POZYCJE
        '--------------------------------------------
        JKDGV_Lista_Wyciagow.DGV_Podrzedne_DGV_AddNew(New DGV_Podrzedne_Class With {.DGV_Podrzedne = JKDGV_Pozycje,
                                                                                    .Pole_Nadrzedne = "Guid",
                                                                                    .Pole_Podrzedne = "Guid_Wyciag"})

        oo()

        '3  ********************************************************************************************************************
        '    DOKUMENTY
        ''-----------------------


        Dim JKDGV_Kolumny_Rozliczenia = New Kolumny_Class


        ' The hidden JK_Import_Wyciagow_Rozliczaj column has no data type set. It is not shown by
        ' default and is locked from being shown by the user, unlike every other column in this
        ' list.
        JKDGV_Kolumny_Rozliczenia.AddNew(New Kolumna_Class With {
                                         .SQL_DataColumn_Alias = "JK_Import_Wyciagow_Rozliczaj",
                                         .SQL_DataColumn_Select = "JK_Import_Wyciagow_Rozliczaj",
                                         .DGV_ColumnHeaderText = "JK_Import_Wyciagow_Rozliczaj",
                                         .DGV_CellAlignment = DataGridViewContentAlignment.MiddleCenter,
                                         .DGV_DomyslnieWidoczna = False,
                                         .DGV_TylkoDoOdczytu = True,
                                         .DGV_Zablokuj_Pokazanie_Kolumny = True,
                                         .DGV_Typ_Kolumny = DGV_Typ_Kolumny_Enum.Kolumna_Image})

        ' This is the only image column shown by default in the documents grid, and it carries the
        ' visible "Rozliczaj" header.
        JKDGV_Kolumny_Rozliczenia.AddNew(New Kolumna_Class With {
                                         .SQL_DataColumn_Alias = "JK_Import_Wyciagow_Obrazek",
                                         .SQL_DataColumn_Select = "JK_Import_Wyciagow_Obrazek",
                                         .DGV_ColumnHeaderText = "Rozliczaj",
                                         .DGV_CellAlignment = DataGridViewContentAlignment.MiddleCenter,
                                         .DGV_DomyslnieWidoczna = True,
                                         .DGV_TylkoDoOdczytu = True,
                                         .DGV_Typ_Kolumny = DGV_Typ_Kolumny_Enum.Kolumna_Image})


        ' Wrapped in isnull because the join is a LEFT OUTER JOIN. A document with no matching
        ' JK_Import_Wyciagow row gets NULL from the import table, and isnull turns that into '',
        ' so the text column always holds a string.
        JKDGV_Kolumny_Rozliczenia.AddNew(New Kolumna_Class With {
                                          .SQL_DataColumn_Alias = "JK_Import_Wyciagow_Pozycja_Guid",
                                          .SQL_DataColumn_Select = "isnull(JK_Import_Wyciagow_Pozycja_Guid,'')",
                                          .SQL_DataColumn_Typ_Danych = Kolumna_Class.SQL_DataColumn_Typ_Danych_Enum.Tekst,
                                          .DGV_ColumnHeaderText = "Guid pozycji wyciągu",
                                          .DGV_CellAlignment = DataGridViewContentAlignment.MiddleLeft,
                                          .DGV_DomyslnieWidoczna = False,
                                          .DGV_TylkoDoOdczytu = True,
                                          .DGV_Typ_Kolumny = DGV_Typ_Kolumny_Enum.Kolumna_Tekstowa})

        ' The number columns, date, amount, currency and settled amount are the ones shown by
        ' default. The account, direction, counterparty, description lines and key columns start
        ' hidden.
        JKDGV_Kolumny_Rozliczenia.AddNew(New Kolumna_Class With {
                                          .SQL_DataColumn_Alias = "NumerPelny",
                                          .SQL_DataColumn_Select = "NumerPelny",
                                          .SQL_DataColumn_Typ_Danych = Kolumna_Class.SQL_DataColumn_Typ_Danych_Enum.Tekst,
                                          .DGV_ColumnHeaderText = "Nr dokumentu",
                                          .DGV_CellAlignment = DataGridViewContentAlignment.MiddleLeft,
                                          .DGV_DomyslnieWidoczna = True,
                                          .DGV_TylkoDoOdczytu = True,
                                          .DGV_Typ_Kolumny = DGV_Typ_Kolumny_Enum.Kolumna_Tekstowa})

        JKDGV_Kolumny_Rozliczenia.AddNew(New Kolumna_Class With {
                                          .SQL_DataColumn_Alias = "NumerObcy",
                                          .SQL_DataColumn_Select = "NumerObcy",
                                          .SQL_DataColumn_Typ_Danych = Kolumna_Class.SQL_DataColumn_Typ_Danych_Enum.Tekst,
                                          .DGV_ColumnHeaderText = "Nr obcy",
                                          .DGV_CellAlignment = DataGridViewContentAlignment.MiddleLeft,
                                          .DGV_DomyslnieWidoczna = True,
                                          .DGV_TylkoDoOdczytu = True,
                                          .DGV_Typ_Kolumny = DGV_Typ_Kolumny_Enum.Kolumna_Tekstowa})

        ' DataDok is read as text. It is also the column named in this grid's sort string, "
        ' DataDok desc".
        JKDGV_Kolumny_Rozliczenia.AddNew(New Kolumna_Class With {
                                          .SQL_DataColumn_Alias = "DataDok",
                                          .SQL_DataColumn_Select = "DataDok",
                                          .SQL_DataColumn_Typ_Danych = Kolumna_Class.SQL_DataColumn_Typ_Danych_Enum.Tekst,
                                          .DGV_ColumnHeaderText = "Data",
                                          .DGV_CellAlignment = DataGridViewContentAlignment.MiddleLeft,
                                          .DGV_DomyslnieWidoczna = True,
                                          .DGV_TylkoDoOdczytu = True,
                                          .DGV_Typ_Kolumny = DGV_Typ_Kolumny_Enum.Kolumna_Tekstowa})

        JKDGV_Kolumny_Rozliczenia.AddNew(New Kolumna_Class With {
                                         .SQL_DataColumn_Alias = "Termin",
                                         .SQL_DataColumn_Select = "Termin",
                                         .SQL_DataColumn_Typ_Danych = Kolumna_Class.SQL_DataColumn_Typ_Danych_Enum.Tekst,
                                         .DGV_ColumnHeaderText = "Termin",
                                         .DGV_CellAlignment = DataGridViewContentAlignment.MiddleLeft,
                                         .DGV_DomyslnieWidoczna = False,
                                         .DGV_TylkoDoOdczytu = True,
                                         .DGV_Typ_Kolumny = DGV_Typ_Kolumny_Enum.Kolumna_Tekstowa})

        ' Amounts use the Decimal_4 data type and column type and are right-aligned. The same
        ' holds for Rozliczono below, so Kwota and Rozliczono line up as numbers while every text
        ' column is left-aligned.
        JKDGV_Kolumny_Rozliczenia.AddNew(New Kolumna_Class With {
                                         .SQL_DataColumn_Alias = "Kwota",
                                         .SQL_DataColumn_Select = "Kwota",
                                         .SQL_DataColumn_Typ_Danych = Kolumna_Class.SQL_DataColumn_Typ_Danych_Enum.Decimal_4,
                                         .DGV_ColumnHeaderText = "Kwota",
                                         .DGV_CellAlignment = DataGridViewContentAlignment.MiddleRight,
                                         .DGV_DomyslnieWidoczna = True,
                                         .DGV_TylkoDoOdczytu = True,
                                         .DGV_Typ_Kolumny = DGV_Typ_Kolumny_Enum.Kolumna_Decimal_4})

        JKDGV_Kolumny_Rozliczenia.AddNew(New Kolumna_Class With {
                                        .SQL_DataColumn_Alias = "Waluta",
                                        .SQL_DataColumn_Select = "Waluta",
                                        .SQL_DataColumn_Typ_Danych = Kolumna_Class.SQL_DataColumn_Typ_Danych_Enum.Tekst,
                                        .DGV_ColumnHeaderText = "Waluta",
                                        .DGV_CellAlignment = DataGridViewContentAlignment.MiddleLeft,
                                        .DGV_DomyslnieWidoczna = True,
                                        .DGV_TylkoDoOdczytu = True,
                                        .DGV_Typ_Kolumny = DGV_Typ_Kolumny_Enum.Kolumna_Tekstowa})

        JKDGV_Kolumny_Rozliczenia.AddNew(New Kolumna_Class With {
                                        .SQL_DataColumn_Alias = "Rozliczono",
                                        .SQL_DataColumn_Select = "Rozliczono",
                                        .SQL_DataColumn_Typ_Danych = Kolumna_Class.SQL_DataColumn_Typ_Danych_Enum.Decimal_4,
                                        .DGV_ColumnHeaderText = "Rozliczono",
                                        .DGV_CellAlignment = DataGridViewContentAlignment.MiddleRight,
                                        .DGV_DomyslnieWidoczna = True,
                                        .DGV_TylkoDoOdczytu = True,
                                        .DGV_Typ_Kolumny = DGV_Typ_Kolumny_Enum.Kolumna_Decimal_4})


        JKDGV_Kolumny_Rozliczenia.AddNew(New Kolumna_Class With {
                                         .SQL_DataColumn_Alias = "Rachunek",
                                         .SQL_DataColumn_Select = "Rachunek",
                                         .SQL_DataColumn_Typ_Danych = Kolumna_Class.SQL_DataColumn_Typ_Danych_Enum.Tekst,
                                         .DGV_ColumnHeaderText = "Nr rachunku",
                                         .DGV_CellAlignment = DataGridViewContentAlignment.MiddleLeft,
                                         .DGV_DomyslnieWidoczna = False,
                                         .DGV_TylkoDoOdczytu = True,
                                         .DGV_Typ_Kolumny = DGV_Typ_Kolumny_Enum.Kolumna_Tekstowa})

        JKDGV_Kolumny_Rozliczenia.AddNew(New Kolumna_Class With {
                                         .SQL_DataColumn_Alias = "Kierunek",
                                         .SQL_DataColumn_Select = "Kierunek",
                                         .SQL_DataColumn_Typ_Danych = Kolumna_Class.SQL_DataColumn_Typ_Danych_Enum.Tekst,
                                         .DGV_ColumnHeaderText = "Kierunek",
                                         .DGV_CellAlignment = DataGridViewContentAlignment.MiddleLeft,
                                         .DGV_DomyslnieWidoczna = False,
                                         .DGV_TylkoDoOdczytu = True,
                                         .DGV_Typ_Kolumny = DGV_Typ_Kolumny_Enum.Kolumna_Tekstowa})


        JKDGV_Kolumny_Rozliczenia.AddNew(New Kolumna_Class With {
                                         .SQL_DataColumn_Alias = "Kontrahent",
                                         .SQL_DataColumn_Select = "Kontrahent",
                                         .SQL_DataColumn_Typ_Danych = Kolumna_Class.SQL_DataColumn_Typ_Danych_Enum.Tekst,
                                         .DGV_ColumnHeaderText = "Kontrahent",
                                         .DGV_CellAlignment = DataGridViewContentAlignment.MiddleLeft,
                                         .DGV_DomyslnieWidoczna = False,
                                         .DGV_TylkoDoOdczytu = True,
                                         .DGV_Typ_Kolumny = DGV_Typ_Kolumny_Enum.Kolumna_Tekstowa})

        JKDGV_Kolumny_Rozliczenia.AddNew(New Kolumna_Class With {
                                        .SQL_DataColumn_Alias = "ElixirO1",
                                        .SQL_DataColumn_Select = "ElixirO1",
                                        .SQL_DataColumn_Typ_Danych = Kolumna_Class.SQL_DataColumn_Typ_Danych_Enum.Tekst,
                                        .DGV_ColumnHeaderText = "Opis linia 1",
                                        .DGV_CellAlignment = DataGridViewContentAlignment.MiddleLeft,
                                        .DGV_DomyslnieWidoczna = False,
                                        .DGV_TylkoDoOdczytu = True,
                                        .DGV_Typ_Kolumny = DGV_Typ_Kolumny_Enum.Kolumna_Tekstowa})

        JKDGV_Kolumny_Rozliczenia.AddNew(New Kolumna_Class With {
                                        .SQL_DataColumn_Alias = "ElixirO2",
                                        .SQL_DataColumn_Select = "ElixirO2",
                                        .SQL_DataColumn_Typ_Danych = Kolumna_Class.SQL_DataColumn_Typ_Danych_Enum.Tekst,
                                        .DGV_ColumnHeaderText = "Opis linia 2",
                                        .DGV_CellAlignment = DataGridViewContentAlignment.MiddleLeft,
                                        .DGV_DomyslnieWidoczna = False,
                                        .DGV_TylkoDoOdczytu = True,
                                        .DGV_Typ_Kolumny = DGV_Typ_Kolumny_Enum.Kolumna_Tekstowa})

        JKDGV_Kolumny_Rozliczenia.AddNew(New Kolumna_Class With {
                                        .SQL_DataColumn_Alias = "ElixirO3",
                                        .SQL_DataColumn_Select = "ElixirO3",
                                        .SQL_DataColumn_Typ_Danych = Kolumna_Class.SQL_DataColumn_Typ_Danych_Enum.Tekst,
                                        .DGV_ColumnHeaderText = "Opis linia 3",
                                        .DGV_CellAlignment = DataGridViewContentAlignment.MiddleLeft,
                                        .DGV_DomyslnieWidoczna = False,
                                        .DGV_TylkoDoOdczytu = True,
                                        .DGV_Typ_Kolumny = DGV_Typ_Kolumny_Enum.Kolumna_Tekstowa})

        JKDGV_Kolumny_Rozliczenia.AddNew(New Kolumna_Class With {
                                        .SQL_DataColumn_Alias = "ElixirO4",
                                        .SQL_DataColumn_Select = "ElixirO4",
                                        .SQL_DataColumn_Typ_Danych = Kolumna_Class.SQL_DataColumn_Typ_Danych_Enum.Tekst,
                                        .DGV_ColumnHeaderText = "Opis linia 4",
                                        .DGV_CellAlignment = DataGridViewContentAlignment.MiddleLeft,
                                        .DGV_DomyslnieWidoczna = False,
                                        .DGV_TylkoDoOdczytu = True,
                                        .DGV_Typ_Kolumny = DGV_Typ_Kolumny_Enum.Kolumna_Tekstowa})

        ' DokumentTyp and DokumentID are the two view columns the query joins on against
        ' JK_Import_Wyciagow_DokTyp and JK_Import_Wyciagow_DokId. A document matches an import row
        ' only when both values are equal.
        JKDGV_Kolumny_Rozliczenia.AddNew(New Kolumna_Class With {
                                         .SQL_DataColumn_Alias = "DokumentTyp",
                                         .SQL_DataColumn_Select = "DokumentTyp",
                                         .SQL_DataColumn_Typ_Danych = Kolumna_Class.SQL_DataColumn_Typ_Danych_Enum.Tekst,
                                         .DGV_ColumnHeaderText = "DokumentTyp",
                                         .DGV_CellAlignment = DataGridViewContentAlignment.MiddleLeft,
                                         .DGV_DomyslnieWidoczna = False,
                                         .DGV_TylkoDoOdczytu = True,
                                         .DGV_Typ_Kolumny = DGV_Typ_Kolumny_Enum.Kolumna_Tekstowa})

        JKDGV_Kolumny_Rozliczenia.AddNew(New Kolumna_Class With {
                                         .SQL_DataColumn_Alias = "DokumentID",
                                         .SQL_DataColumn_Select = "DokumentID",
                                         .SQL_DataColumn_Typ_Danych = Kolumna_Class.SQL_DataColumn_Typ_Danych_Enum.Tekst,
                                         .DGV_ColumnHeaderText = "DokumentID",
                                         .DGV_CellAlignment = DataGridViewContentAlignment.MiddleLeft,
                                         .DGV_DomyslnieWidoczna = False,
                                         .DGV_TylkoDoOdczytu = True,
                                         .DGV_Typ_Kolumny = DGV_Typ_Kolumny_Enum.Kolumna_Tekstowa})



        ' Builds the documents grid from a Kwerenda source, using the explicit column list above
        ' instead of a predefined source type. The filter " 1=0 " is never true, so the first
        ' query returns no rows and the grid starts empty. The LEFT OUTER JOIN keeps every view
        ' row whether or not an import row matches. The sort string orders rows by DataDok,
        ' descending.
        JKDGV_Dokumenty = New JKDGV_Class(DGV_Dokumenty, JKDGV_Kolumny_Rozliczenia,
                                          New CheckBox() With {.Name = "CheckBox_EditOnGrid", .Checked = False},
                                                Nothing,
                                                Nothing,
                                                Nothing,
                                                New CheckBox() With {.Name = "CheckBox_AutoSzukanie", .Checked = True},
                                                New Button() With {.Name = "Button_Odswiez"},
                                                True,
                                                Nothing,
                                                Nothing,
                                                Nothing,
                                                Nothing,
                                                Nothing,
                                                DataSource_Type_Enum.Kwerenda,
                                                Nothing,
                                                "JK_Rozliczenia_View LEFT OUTER JOIN JK_Import_Wyciagow ON JK_Rozliczenia_View.DokumentID = JK_Import_Wyciagow.JK_Import_Wyciagow_DokId AND JK_Rozliczenia_View.DokumentTyp = JK_Import_Wyciagow.JK_Import_Wyciagow_DokTyp  ",
                                                " 1=0 ",
                                                " DataDok desc",
                                                False,
                                                -1,
                                                Nothing,
                                                Nothing)


        ' The documents grid shows no summary row.
        JKDGV_Dokumenty.WierszSumowania_Ukryj()

        ' The documents grid gets the read-only menu set, the same as the positions grid. Its
        ' columns are all marked read-only as well.
        JKDGV_Dokumenty.Ukryj_Menu_Tylko_Odczyt_Danych()

        ' _load is cleared only here, after all three grids and the parent-child link are in
        ' place. It stays set throughout the setup above.
        _load = False

        ' The status label is shown with empty text, so the form opens with a blank status.
        TSL_Status.Visible = True
        TSL_Status.Text = ""
    End Sub

End Class
