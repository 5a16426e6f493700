' Matches imported bank statement items against documents loaded into the DGV_Dokumenty grid, and
' calls Ustaw_Rozliczenie_Automat for each matching pair. The button handler first reloads the
' documents, starting from the first day of a month chosen by NumericUpDown_IleCofnacMiesiecy, and
' builds a connection string for the selected database. For every statement item it selects
' candidate rows with the same account fragment and direction. It then searches the item's text
' fields for each candidate's document numbers. After the loop the item grid is reloaded from the
' same item collection. Throughout, the form stays disabled while the progress bar and status
' label report progress.
Imports JK_Bibliotekax_4.Module_JK_Tabele
Imports JK_Bibliotekax_4.Form_Pusta_Module
Imports JK_Bibliotekax_4.Module_JK_DGV
Imports JK_Bibliotekax_4
Imports JK_Bibliotekax_4.JK_Lokalizacja_Klasa
Imports JK_Bibliotekax_4.JK_FHND
Imports ICDNAdoValues
Imports ICDNBase
Imports ICDNPrac
Imports ICDNHeal
Imports ICDNHeal.Module_ICDNHA



Partial Public Class Form1
    Inherits JK_Bibliotekax_4.Form_Pusta


#Region "Przyciski - Szukaj rozliczeń ! , "
    ''' <summary>
    ''' Runs the whole search on the UI thread and keeps the window responsive only through the
    ''' periodic Application.DoEvents calls. There is no Catch, so an exception skips the final
    ''' green-flag status and reaches the caller once the Finally has run.
    ''' </summary>
    Private Sub Button_SzukajRozliczen_Click(sender As Object, e As EventArgs) Handles Button_SzukajRozliczen.Click
        TS_ProgressBar.Visible = True


        TextBox_Kontrahent.Text = ""
        ' Disabling the form blocks a second click and other input while DoEvents pumps messages
        ' inside the loop.
        Me.Enabled = False
        ' Lets the progress bar and the disabled state paint before the long work starts.
        Application.DoEvents()
        ' Whatever the search meets, the Finally below gives the window back.
        Try


        ' The database name comes from the second ";"-separated part of the combo text when there
        ' is one. With three or more parts, only the second is used.
        Dim _SerwerBaza As String = ComboBox_Bazy_Wielofirmowosc.Text
        If _SerwerBaza.Split(";").Length > 1 Then
            _SerwerBaza = _SerwerBaza.Split(";")(1)
        Else
            ' Otherwise the name is cut out of Connection_Baza. For "Data Source=S;Initial
            ' Catalog=ABC;User ID=U", Mid starts at "Initial Catalog=ABC;...", Replace leaves
            ' "ABC;User ID=U", and the split on the next line keeps "ABC".
            _SerwerBaza = Mid(Connection_Baza.ConnectionString, InStr(Connection_Baza.ConnectionString, "Initial Catalog=")).Replace("Initial Catalog=", "")
            _SerwerBaza = _SerwerBaza.Split(";")(0)
        End If
        ' IIf returns Object and evaluates both branches, hence the ToString.
        ' _Serwer_Integrated_Security chooses between Windows authentication and the
        ' _Serwer_User/_Serwer_Haslo pair. _Serwer_SQL_CommandTimeout is used as the Connection
        ' Timeout value.
        Dim _ConnectionString_Optima As String = "Data Source=" + _Serwer + ";Initial Catalog=" + _SerwerBaza + ";" + IIf(_Serwer_Integrated_Security, "Integrated Security=True", "user id=" + _Serwer_User + ";password=" + _Serwer_Haslo).ToString + ";Connection Timeout=" + _Serwer_SQL_CommandTimeout

        ' Set False as soon as one rule matches a document row, so the remaining fields and keys
        ' are not checked for that row. It is reset to True for each row.
        Dim _Kontynujac As Boolean = True


        TSL_Status_Ustaw_IkoneTekst(Me, My.Resources.Resources.STOPY_16x16, "Wczytywanie dokumentów do rozliczeń z Optimy...")



        ' "yyyy-MM-01" keeps the year and month of the shifted date and forces the day to 01. With
        ' a value of 3, the filter starts at the first day of the month three months before the
        ' current one, whatever today's day is.
        JKDGV_Dokumenty.DataSource_Where = "  DataDok >= '" + Format(Now.AddMonths(-NumericUpDown_IleCofnacMiesiecy.Value), "yyyy-MM-01") + "' "
        JKDGV_Dokumenty.Odswiez_DGV(False, Nothing)
        ' Assumes the refreshed grid is bound directly to a DataTable. Every later Select runs
        ' against this table.
        Dim _DT As DataTable = DGV_Dokumenty.DataSource
        Dim _DW As New DataView(_DT)
        With _DT
            ' Column_ID_AutoIncrement is part of the key, so rows that share account, direction
            ' and item Guid still have distinct keys.
            .PrimaryKey = New DataColumn() {.Columns("Rachunek"), .Columns("Kierunek"), .Columns("JK_Import_Wyciagow_Pozycja_Guid"), .Columns("Column_ID_AutoIncrement")}
        End With
        _DW.Sort = "Rachunek, Kierunek, JK_Import_Wyciagow_Pozycja_Guid"

        TSL_Status_Ustaw_IkoneTekst(Me, My.Resources.Resources.STOPY_16x16, "Szukam możliwych rozliczeń...")


        Dim _Szukaj As String = ""


        Dim _n_KwotaOplaty As Double


        Dim _Nazwa_Operacji As String
        Dim _Kwota_Wyciag As Double
        Dim _Kierunek_Wyciag As String
        Dim _Waluta_Wyciag As String
        Dim _NumerPelny As String
        Dim _NumerObcy As String
        Dim _DataDokt As String
        Dim _Rozliczono As String

        Dim _Dodatkowy_opis As String, _Referencje_banku As String, _Referencje_klienta As String, _Kod_Tranzakcji As String, _Kierunek As String, _ElixirO_Pelny As String
        Dim _ElixirO1 As String, _ElixirO2 As String, _ElixirO3 As String, _ElixirO4 As String

        ' Both counts are taken once and shown in the status text as "index of items x rows".
        Dim _Ile_Pozycji As Integer = JK_Formaty_Bankowe.Dokumenty_MT940_Wyciagi_Pozycje.Count
        Dim _Ile_Rekordow As Integer = _DT.Rows.Count
        ' Counts loop passes so that large item lists update the status only every tenth item.
        Dim _Licznik_Odslon As Integer = 0
        For _Pozycje_idx As Integer = 0 To _Ile_Pozycji - 1
            ' Above 500 items, the status text omits names and is written every tenth pass. It
            ' also shows the 0-based index. With 800 items, the first update happens at index 9
            ' and reads "9 z 800".
            If _Ile_Pozycji > 500 Then
                _Licznik_Odslon += 1
                If _Licznik_Odslon >= 10 Then
                    TSL_Status_Ustaw_IkoneTekst(Me, My.Resources.Resources.STOPY_16x16, "Szukam rozliczeń (" + CStr(_Pozycje_idx) + " z " + CStr(_Ile_Pozycji) + " x " + CStr(_Ile_Rekordow) + ")...")
                    _Licznik_Odslon = 0
                End If
            Else
                ' Small lists show each item's 1-based position, party name and, on a second line,
                ' its account.
                TSL_Status_Ustaw_IkoneTekst(Me, My.Resources.Resources.STOPY_16x16, "Szukam rozliczeń (" + CStr(_Pozycje_idx + 1) + " z " + CStr(_Ile_Pozycji) + " x " + CStr(_Ile_Rekordow) + ") " + JK_Formaty_Bankowe.Dokumenty_MT940_Wyciagi_Pozycje(_Pozycje_idx).Podmiot.Nazwa + vbNewLine + JK_Formaty_Bankowe.Dokumenty_MT940_Wyciagi_Pozycje(_Pozycje_idx).Rachunek_Klienta)
            End If
            ' Integer and floating division agree only on multiples of 50, including 0. For
            ' example, 100\50 = 2 and 100/50 = 2.0 match, but 101 gives 2 and 2.02. So messages
            ' are pumped and memory is reduced every 50 items.
            If _Pozycje_idx \ 50 = _Pozycje_idx / 50 Then
                Application.DoEvents()
                JK_Reduktor_Pamieci.JK_Redukuj_Pamiec()
            End If
            ' Doubling single quotes keeps the account a valid string literal in the
            ' DataTable.Select expression. The surrounding % lets the account appear anywhere
            ' inside Rachunek.
            _Szukaj = " Rachunek LIKE ('%" + Replace(JK_Formaty_Bankowe.Dokumenty_MT940_Wyciagi_Pozycje(_Pozycje_idx).Rachunek_Klienta, "'", "''") + "%') "
            ' The item's direction enum is turned into the text stored in the Kierunek column.
            ' Przychod maps to "Przychod", and every other value maps to "Rozchod".
            _Szukaj &= " and Kierunek = '" &
                    IIf(JK_Formaty_Bankowe.Dokumenty_MT940_Wyciagi_Pozycje(_Pozycje_idx).Kierunek = JK_Bibliotekax_4.JK_Struktury.JK_MT940_Wyciagi_Class.JK_MT940_Pozycja_Element.Kierunek_Kwoty.Przychod, "Przychod", "Rozchod") & "' "

            Dim _GuidPozycji As String
            ' Unless CheckBox_Pokaz_All is checked, candidates are limited to documents whose item
            ' Guid is NULL, empty, or equal to this item's Guid. When it is checked, the Guid is
            ' not considered at all.
            If Not CheckBox_Pokaz_All.Checked Then
                _GuidPozycji = JK_Formaty_Bankowe.Dokumenty_MT940_Wyciagi_Pozycje(_Pozycje_idx).Guid.ToString
                _Szukaj += " and (JK_Import_Wyciagow_Pozycja_Guid = '" + _GuidPozycji + "' or (JK_Import_Wyciagow_Pozycja_Guid IS NULL)  or (JK_Import_Wyciagow_Pozycja_Guid ='') ) "
            End If


            Dim _Rekordy() As DataRow = _DT.Select(_Szukaj)
            If _Rekordy.Count > 0 Then
                ' Joining a one-element array returns the description itself, and String.Join
                ' turns a null element into an empty string. A missing description therefore
                ' becomes "", and the blank check below skips it.
                _Nazwa_Operacji = String.Join(vbNewLine, New String() {JK_Formaty_Bankowe.Dokumenty_MT940_Wyciagi_Pozycje(_Pozycje_idx).Opis_Tranzakcji})
                _Dodatkowy_opis = JK_Formaty_Bankowe.Dokumenty_MT940_Wyciagi_Pozycje(_Pozycje_idx).Dodatkowy_opis
                _Referencje_banku = JK_Formaty_Bankowe.Dokumenty_MT940_Wyciagi_Pozycje(_Pozycje_idx).Referencje_banku
                _Referencje_klienta = JK_Formaty_Bankowe.Dokumenty_MT940_Wyciagi_Pozycje(_Pozycje_idx).Referencje_klienta
                _Kod_Tranzakcji = JK_Formaty_Bankowe.Dokumenty_MT940_Wyciagi_Pozycje(_Pozycje_idx).Kod_Tranzakcji
                _Kwota_Wyciag = JK_Formaty_Bankowe.Dokumenty_MT940_Wyciagi_Pozycje(_Pozycje_idx).Kwota
                _Kierunek = CStr(JK_Formaty_Bankowe.Dokumenty_MT940_Wyciagi_Pozycje(_Pozycje_idx).Kierunek)
                ' Every candidate row is tested on its own, so one statement item can be passed to
                ' Ustaw_Rozliczenie_Automat together with several different documents.
                For _Rekord2Rozlicz_idx As Integer = 0 To _Rekordy.Count - 1
                    _Kontynujac = True
                    ' Rows whose JK_Import_Wyciagow_Rozliczaj equals 1 are skipped. AndAlso
                    ' ensures the comparison with 1 runs only when the value is neither Nothing
                    ' nor DBNull.
                    Dim _Rozliczenie_Zaplanowane As Boolean = (Not IsNothing(_Rekordy(_Rekord2Rozlicz_idx)!JK_Import_Wyciagow_Rozliczaj)) AndAlso (Not IsDBNull(_Rekordy(_Rekord2Rozlicz_idx)!JK_Import_Wyciagow_Rozliczaj)) AndAlso (_Rekordy(_Rekord2Rozlicz_idx)!JK_Import_Wyciagow_Rozliczaj = 1)
                    If Not _Rozliczenie_Zaplanowane Then
                        ' These columns must hold non-null values. DBNull cannot be converted to
                        ' String or Double, and the resulting exception ends the whole search.
                        _NumerPelny = _Rekordy(_Rekord2Rozlicz_idx)!NumerPelny
                        _NumerObcy = _Rekordy(_Rekord2Rozlicz_idx)!NumerObcy
                        _ElixirO1 = _Rekordy(_Rekord2Rozlicz_idx)!ElixirO1
                        _ElixirO2 = _Rekordy(_Rekord2Rozlicz_idx)!ElixirO2
                        _ElixirO3 = _Rekordy(_Rekord2Rozlicz_idx)!ElixirO3
                        _ElixirO4 = _Rekordy(_Rekord2Rozlicz_idx)!ElixirO4
                        ' The four parts joined without separators are tried after each part has
                        ' been tried alone.
                        _ElixirO_Pelny = _ElixirO1 + _ElixirO2 + _ElixirO3 + _ElixirO4
                        _DataDokt = _Rekordy(_Rekord2Rozlicz_idx)!DataDok
                        _n_KwotaOplaty = _Rekordy(_Rekord2Rozlicz_idx)!Kwota
                        _Kierunek_Wyciag = _Rekordy(_Rekord2Rozlicz_idx)!Kierunek
                        _Waluta_Wyciag = _Rekordy(_Rekord2Rozlicz_idx)!Waluta
                        _Rozliczono = _Rekordy(_Rekord2Rozlicz_idx)!Rozliczono
                        ' Item fields are searched in a fixed order: description, Dodatkowy_opis,
                        ' Referencje_banku, Referencje_klienta, Kod_Tranzakcji. Within each field
                        ' the keys are tried in order: NumerPelny, NumerObcy, ElixirO1 to
                        ' ElixirO4, then the joined form. The first hit wins.
                        If _Kontynujac AndAlso (Not IsNothing(_Nazwa_Operacji)) AndAlso (_Nazwa_Operacji.Trim <> "") Then
                            ' The Trim check is needed because InStr returns 1 for an empty search
                            ' string, so a blank key would otherwise match every text. The search
                            ' itself uses the untrimmed key uppercased. For example, NumerPelny
                            ' "fv 12/a" is found in the description "PAYMENT FV 12/A", but "fv
                            ' 12/a " with a trailing space is not.
                            If Not (_NumerPelny.Trim = "" OrElse InStr(_Nazwa_Operacji.ToUpper, _NumerPelny.ToUpper) = 0) Then
                                Ustaw_Rozliczenie_Automat(_ConnectionString_Optima, _Pozycje_idx, _Rekordy(_Rekord2Rozlicz_idx))
                                _Kontynujac = False
                            ElseIf Not (_NumerObcy.Trim = "" OrElse InStr(_Nazwa_Operacji.ToUpper, _NumerObcy.ToUpper) = 0) Then
                                Ustaw_Rozliczenie_Automat(_ConnectionString_Optima, _Pozycje_idx, _Rekordy(_Rekord2Rozlicz_idx))
                                _Kontynujac = False
                            ElseIf Not (_ElixirO1.Trim = "" OrElse InStr(_Nazwa_Operacji.ToUpper, _ElixirO1.ToUpper) = 0) Then
                                Ustaw_Rozliczenie_Automat(_ConnectionString_Optima, _Pozycje_idx, _Rekordy(_Rekord2Rozlicz_idx))
                                _Kontynujac = False
                            ElseIf Not (_ElixirO2.Trim = "" OrElse InStr(_Nazwa_Operacji.ToUpper, _ElixirO2.ToUpper) = 0) Then
                                Ustaw_Rozliczenie_Automat(_ConnectionString_Optima, _Pozycje_idx, _Rekordy(_Rekord2Rozlicz_idx))
                                _Kontynujac = False
                            ElseIf Not (_ElixirO3.Trim = "" OrElse InStr(_Nazwa_Operacji.ToUpper, _ElixirO3.ToUpper) = 0) Then
                                Ustaw_Rozliczenie_Automat(_ConnectionString_Optima, _Pozycje_idx, _Rekordy(_Rekord2Rozlicz_idx))
                                _Kontynujac = False
                            ElseIf Not (_ElixirO4.Trim = "" OrElse InStr(_Nazwa_Operacji.ToUpper, _ElixirO4.ToUpper) = 0) Then
                                Ustaw_Rozliczenie_Automat(_ConnectionString_Optima, _Pozycje_idx, _Rekordy(_Rekord2Rozlicz_idx))
                                _Kontynujac = False
                            ElseIf Not (_ElixirO_Pelny.Trim = "" OrElse InStr(_Nazwa_Operacji.ToUpper, _ElixirO_Pelny.ToUpper) = 0) Then
                                Ustaw_Rozliczenie_Automat(_ConnectionString_Optima, _Pozycje_idx, _Rekordy(_Rekord2Rozlicz_idx))
                                _Kontynujac = False
                            End If
                        End If
                        ' The same key chain is applied to Dodatkowy_opis, but only when the
                        ' description produced no match for this row.
                        If _Kontynujac AndAlso (Not IsNothing(_Dodatkowy_opis)) AndAlso (_Dodatkowy_opis.Trim <> "") Then
                            If Not (_NumerPelny.Trim = "" OrElse InStr(_Dodatkowy_opis.ToUpper, _NumerPelny.ToUpper) = 0) Then
                                Ustaw_Rozliczenie_Automat(_ConnectionString_Optima, _Pozycje_idx, _Rekordy(_Rekord2Rozlicz_idx))
                                _Kontynujac = False
                            ElseIf Not (_NumerObcy.Trim = "" OrElse InStr(_Dodatkowy_opis.ToUpper, _NumerObcy.ToUpper) = 0) Then
                                Ustaw_Rozliczenie_Automat(_ConnectionString_Optima, _Pozycje_idx, _Rekordy(_Rekord2Rozlicz_idx))
                                _Kontynujac = False
                            ElseIf Not (_ElixirO1.Trim = "" OrElse InStr(_Dodatkowy_opis.ToUpper, _ElixirO1.ToUpper) = 0) Then
                                Ustaw_Rozliczenie_Automat(_ConnectionString_Optima, _Pozycje_idx, _Rekordy(_Rekord2Rozlicz_idx))
                                _Kontynujac = False
                            ElseIf Not (_ElixirO2.Trim = "" OrElse InStr(_Dodatkowy_opis.ToUpper, _ElixirO2.ToUpper) = 0) Then
                                Ustaw_Rozliczenie_Automat(_ConnectionString_Optima, _Pozycje_idx, _Rekordy(_Rekord2Rozlicz_idx))
                                _Kontynujac = False
                            ElseIf Not (_ElixirO3.Trim = "" OrElse InStr(_Dodatkowy_opis.ToUpper, _ElixirO3.ToUpper) = 0) Then
                                Ustaw_Rozliczenie_Automat(_ConnectionString_Optima, _Pozycje_idx, _Rekordy(_Rekord2Rozlicz_idx))
                                _Kontynujac = False
                            ElseIf Not (_ElixirO4.Trim = "" OrElse InStr(_Dodatkowy_opis.ToUpper, _ElixirO4.ToUpper) = 0) Then
                                Ustaw_Rozliczenie_Automat(_ConnectionString_Optima, _Pozycje_idx, _Rekordy(_Rekord2Rozlicz_idx))
                                _Kontynujac = False
                            ElseIf Not (_ElixirO_Pelny.Trim = "" OrElse InStr(_Dodatkowy_opis.ToUpper, _ElixirO_Pelny.ToUpper) = 0) Then
                                Ustaw_Rozliczenie_Automat(_ConnectionString_Optima, _Pozycje_idx, _Rekordy(_Rekord2Rozlicz_idx))
                                _Kontynujac = False
                            End If
                        End If
                        ' Bank references are tried next, again only when no earlier field
                        ' matched.
                        If _Kontynujac AndAlso (Not IsNothing(_Referencje_banku)) AndAlso (_Referencje_banku.Trim <> "") Then
                            If Not (_NumerPelny.Trim = "" OrElse InStr(_Referencje_banku.ToUpper, _NumerPelny.ToUpper) = 0) Then
                                Ustaw_Rozliczenie_Automat(_ConnectionString_Optima, _Pozycje_idx, _Rekordy(_Rekord2Rozlicz_idx))
                                _Kontynujac = False
                            ElseIf Not (_NumerObcy.Trim = "" OrElse InStr(_Referencje_banku.ToUpper, _NumerObcy.ToUpper) = 0) Then
                                Ustaw_Rozliczenie_Automat(_ConnectionString_Optima, _Pozycje_idx, _Rekordy(_Rekord2Rozlicz_idx))
                                _Kontynujac = False
                            ElseIf Not (_ElixirO1.Trim = "" OrElse InStr(_Referencje_banku.ToUpper, _ElixirO1.ToUpper) = 0) Then
                                Ustaw_Rozliczenie_Automat(_ConnectionString_Optima, _Pozycje_idx, _Rekordy(_Rekord2Rozlicz_idx))
                                _Kontynujac = False
                            ElseIf Not (_ElixirO2.Trim = "" OrElse InStr(_Referencje_banku.ToUpper, _ElixirO2.ToUpper) = 0) Then
                                Ustaw_Rozliczenie_Automat(_ConnectionString_Optima, _Pozycje_idx, _Rekordy(_Rekord2Rozlicz_idx))
                                _Kontynujac = False
                            ElseIf Not (_ElixirO3.Trim = "" OrElse InStr(_Referencje_banku.ToUpper, _ElixirO3.ToUpper) = 0) Then
                                Ustaw_Rozliczenie_Automat(_ConnectionString_Optima, _Pozycje_idx, _Rekordy(_Rekord2Rozlicz_idx))
                                _Kontynujac = False
                            ElseIf Not (_ElixirO4.Trim = "" OrElse InStr(_Referencje_banku.ToUpper, _ElixirO4.ToUpper) = 0) Then
                                Ustaw_Rozliczenie_Automat(_ConnectionString_Optima, _Pozycje_idx, _Rekordy(_Rekord2Rozlicz_idx))
                                _Kontynujac = False
                            ElseIf Not (_ElixirO_Pelny.Trim = "" OrElse InStr(_Referencje_banku.ToUpper, _ElixirO_Pelny.ToUpper) = 0) Then
                                Ustaw_Rozliczenie_Automat(_ConnectionString_Optima, _Pozycje_idx, _Rekordy(_Rekord2Rozlicz_idx))
                                _Kontynujac = False
                            End If
                        End If
                        ' Client references follow, with the same keys in the same order.
                        If _Kontynujac AndAlso (Not IsNothing(_Referencje_klienta)) AndAlso (_Referencje_klienta.Trim <> "") Then
                            If Not (_NumerPelny.Trim = "" OrElse InStr(_Referencje_klienta.ToUpper, _NumerPelny.ToUpper) = 0) Then
                                Ustaw_Rozliczenie_Automat(_ConnectionString_Optima, _Pozycje_idx, _Rekordy(_Rekord2Rozlicz_idx))
                                _Kontynujac = False
                            ElseIf Not (_NumerObcy.Trim = "" OrElse InStr(_Referencje_klienta.ToUpper, _NumerObcy.ToUpper) = 0) Then
                                Ustaw_Rozliczenie_Automat(_ConnectionString_Optima, _Pozycje_idx, _Rekordy(_Rekord2Rozlicz_idx))
                                _Kontynujac = False
                            ElseIf Not (_ElixirO1.Trim = "" OrElse InStr(_Referencje_klienta.ToUpper, _ElixirO1.ToUpper) = 0) Then
                                Ustaw_Rozliczenie_Automat(_ConnectionString_Optima, _Pozycje_idx, _Rekordy(_Rekord2Rozlicz_idx))
                                _Kontynujac = False
                            ElseIf Not (_ElixirO2.Trim = "" OrElse InStr(_Referencje_klienta.ToUpper, _ElixirO2.ToUpper) = 0) Then
                                Ustaw_Rozliczenie_Automat(_ConnectionString_Optima, _Pozycje_idx, _Rekordy(_Rekord2Rozlicz_idx))
                                _Kontynujac = False
                            ElseIf Not (_ElixirO3.Trim = "" OrElse InStr(_Referencje_klienta.ToUpper, _ElixirO3.ToUpper) = 0) Then
                                Ustaw_Rozliczenie_Automat(_ConnectionString_Optima, _Pozycje_idx, _Rekordy(_Rekord2Rozlicz_idx))
                                _Kontynujac = False
                            ElseIf Not (_ElixirO4.Trim = "" OrElse InStr(_Referencje_klienta.ToUpper, _ElixirO4.ToUpper) = 0) Then
                                Ustaw_Rozliczenie_Automat(_ConnectionString_Optima, _Pozycje_idx, _Rekordy(_Rekord2Rozlicz_idx))
                                _Kontynujac = False
                            ElseIf Not (_ElixirO_Pelny.Trim = "" OrElse InStr(_Referencje_klienta.ToUpper, _ElixirO_Pelny.ToUpper) = 0) Then
                                Ustaw_Rozliczenie_Automat(_ConnectionString_Optima, _Pozycje_idx, _Rekordy(_Rekord2Rozlicz_idx))
                                _Kontynujac = False
                            End If
                        End If
                        ' The transaction code is the last field tried. If it does not match
                        ' either, the row is left without a call.
                        If _Kontynujac AndAlso (Not IsNothing(_Kod_Tranzakcji)) AndAlso (_Kod_Tranzakcji.Trim <> "") Then
                            If Not (_NumerPelny.Trim = "" OrElse InStr(_Kod_Tranzakcji.ToUpper, _NumerPelny.ToUpper) = 0) Then
                                Ustaw_Rozliczenie_Automat(_ConnectionString_Optima, _Pozycje_idx, _Rekordy(_Rekord2Rozlicz_idx))
                                _Kontynujac = False
                            ElseIf Not (_NumerObcy.Trim = "" OrElse InStr(_Kod_Tranzakcji.ToUpper, _NumerObcy.ToUpper) = 0) Then
                                Ustaw_Rozliczenie_Automat(_ConnectionString_Optima, _Pozycje_idx, _Rekordy(_Rekord2Rozlicz_idx))
                                _Kontynujac = False
                            ElseIf Not (_ElixirO1.Trim = "" OrElse InStr(_Kod_Tranzakcji.ToUpper, _ElixirO1.ToUpper) = 0) Then
                                Ustaw_Rozliczenie_Automat(_ConnectionString_Optima, _Pozycje_idx, _Rekordy(_Rekord2Rozlicz_idx))
                                _Kontynujac = False
                            ElseIf Not (_ElixirO2.Trim = "" OrElse InStr(_Kod_Tranzakcji.ToUpper, _ElixirO2.ToUpper) = 0) Then
                                Ustaw_Rozliczenie_Automat(_ConnectionString_Optima, _Pozycje_idx, _Rekordy(_Rekord2Rozlicz_idx))
                                _Kontynujac = False
                            ElseIf Not (_ElixirO3.Trim = "" OrElse InStr(_Kod_Tranzakcji.ToUpper, _ElixirO3.ToUpper) = 0) Then
                                Ustaw_Rozliczenie_Automat(_ConnectionString_Optima, _Pozycje_idx, _Rekordy(_Rekord2Rozlicz_idx))
                                _Kontynujac = False
                            ElseIf Not (_ElixirO4.Trim = "" OrElse InStr(_Kod_Tranzakcji.ToUpper, _ElixirO4.ToUpper) = 0) Then
                                Ustaw_Rozliczenie_Automat(_ConnectionString_Optima, _Pozycje_idx, _Rekordy(_Rekord2Rozlicz_idx))
                                _Kontynujac = False
                            ElseIf Not (_ElixirO_Pelny.Trim = "" OrElse InStr(_Kod_Tranzakcji.ToUpper, _ElixirO_Pelny.ToUpper) = 0) Then
                                Ustaw_Rozliczenie_Automat(_ConnectionString_Optima, _Pozycje_idx, _Rekordy(_Rekord2Rozlicz_idx))
                                _Kontynujac = False
                            End If
                        End If


                    End If
                Next _Rekord2Rozlicz_idx
            End If

        Next _Pozycje_idx

        ' One final memory reduction runs after the loop, because the periodic one runs only on
        ' multiples of 50.
        JK_Reduktor_Pamieci.JK_Redukuj_Pamiec()

        ' The item grid is rebuilt from the same collection the loop walked through, so it is
        ' shown only after all rows have been processed.
        JKDGV_Pozycje.Odswiez_DGV(False, JK_Formaty_Bankowe.Dokumenty_MT940_Wyciagi_Pozycje)

        ' Reached only when the loop and the refresh finished without an exception.
        TSL_Status_Ustaw_IkoneTekst(Me, My.Resources.Resources.FLAGA_ZIELONA_16x16, "Koniec szukania możliwych rozliczeń.")

        Finally
        ' Hidden on every exit path, because it was made visible before the Try began.
        TS_ProgressBar.Visible = False

        ' Re-enabled after the whole loop and refresh, or after the error that stopped them.
        Me.Enabled = True
        ' Pumps messages once more so that the re-enabled controls and the hidden progress bar
        ' repaint at once.
        Application.DoEvents()
        End Try
    End Sub

#End Region


End Class
