' Copies the entries of one parsed MT940 bank statement into an existing Optima cash/bank report
' as KB records, and handles three selection and checkbox events of the form. For each statement
' position Dodaj_Zapisy opens a fresh Optima session and reloads the report by ID. It then adds
' one record per non-zero element, matching the counterparty by bank account against the preloaded
' account and employee tables, and saves the session. The grid handlers refresh the document list
' when the position row changes and switch the settlement button's text and enabled state.
Imports System.Data.SqlClient
Imports CDNBase
Imports CDNBase.Lookup
Imports CDNHeal
Imports CDNPrac
Imports JK_Bibliotekax_4
Imports JK_Bibliotekax_4.JK_Dane_Optima_GUS.Funkcje
Imports JK_Bibliotekax_4.JK_Struktury.JK_MT940_Wyciagi_Class
Partial Public Class Form1
    Inherits JK_Bibliotekax_4.Form_Pusta


    Public Function Dodaj_Zapisy(pom_Wyciag As JK_MT940_Wyciag _
                                 , RaportKB_ID As Integer _
                                 , pom_tab_Rachunki As DataTable _
                                 , pom_pracEtaty As DataTable)


        If pom_Wyciag.Pozycje.Length > 0 Then

            ' ile is the count of positions, while i below counts elements across all positions,
            ' so the "i z ile" progress text can show i above ile when a position holds several
            ' elements.
            Form_Status_Dodaj_Opis("Liczba zapisów do przeniesienia: " & pom_Wyciag.Pozycje.Length)
            Dim i As Integer = 0
            Try

                Dim pom_Pozycje_Wyciagu As List(Of JK_MT940_Pozycja) = New List(Of JK_MT940_Pozycja)

                Dim ile As Integer = pom_Wyciag.Pozycje.Length
                pom_Pozycje_Wyciagu.AddRange(pom_Wyciag.Pozycje)

                ' Each position gets its own session and its own Save at the end, so its records
                ' are stored together. An exception anywhere jumps to the outer Catch and skips
                ' all remaining positions, while earlier positions have already been passed to
                ' Save.
                For Each Pozycja In pom_Pozycje_Wyciagu
                    Call JK_Redukuj_Pamiec()

                    Dim OPTSESSION As Object
                    OPTSESSION = JK_Module_Optima.JK_OPT_Login.CreateSession()
                    Dim RaportKBx As OP_KASBOLib.RaportKBClass
                    ' The report is looked up again inside every new session by its BRp_BRpID
                    ' filter, because objects from one session are not reused in the next.
                    RaportKBx = OPTSESSION.CreateObject("CDN.RaportyKB").item( _
                           " BRp_BRpID = " & RaportKB_ID)

                    dok_KP = OPTSESSION.CreateObject("CDN.DefinicjeDokumentow").Item("DDf_Symbol='" & dokKP & "'")
                    dok_KW = OPTSESSION.CreateObject("CDN.DefinicjeDokumentow").Item("DDf_Symbol='" & dokKW & "'")

                    Dim Kontrahenci_Object As Object = OPTSESSION.CreateObject("CDN.Kontrahenci")
                    Dim Pracownicy_Object As Object = OPTSESSION.CreateObject("CDN.Pracownicy")


                    For Each pom_Trans_Pozycje As JK_MT940_Pozycja_Element In Pozycja.Elementy
                        i += 1

                        ' The amount is turned into text with a comma as decimal separator and
                        ' compared with 0. Elements that compare equal go to the Else branch and
                        ' produce no record.
                        If pom_Trans_Pozycje.Kwota.ToString.Replace(".", ",") <> 0 Then

                            Form_Status_Dodaj_Opis("(" & i & " z " & ile & " ) Generuję zapisy dla raportu " & RaportKBx.Name & " numer wyciągu " & RaportKBx.NumerObcy)
                            TSL_Status_Ustaw_IkoneTekst(Me, My.Resources.Resources.STOPY_16x16, "(" & i & " z " & ile & " ) Generuję zapisy dla raportu " & RaportKBx.Name & " numer wyciągu " & RaportKBx.NumerObcy)


                            Dim Zapis_KB As OP_KASBOLib.ZapisKB

                            Zapis_KB = RaportKBx.ZapisyKB.AddNew
                            Zapis_KB.Rachunek = RaportKBx.Rachunek
                            ' Kierunek 1 selects the dok_KP definition. Any other value, for
                            ' example -1, selects dok_KW.
                            Zapis_KB.DefinicjaDokumentu = IIf(pom_Trans_Pozycje.Kierunek = 1, dok_KP, dok_KW)

                            Zapis_KB.DataDok = pom_Trans_Pozycje.Data_Ksiegowania

                            Dim pomrachunek As String = (pom_Trans_Pozycje.Rachunek_Klienta & "").Trim

                            ' Mid is 1-based, so the first two characters are tested. With a
                            ' letter prefix other than PL, such as "DE12…", IBAN is set to 0 and
                            ' the number is kept whole. With "PL1234" the prefix is cut, leaving
                            ' "1234". Strings of two characters or fewer pass through unchanged.
                            If pomrachunek.Length > 2 AndAlso (IsNumeric(Mid(pomrachunek, 1, 2)) = False AndAlso Mid(pomrachunek, 1, 2).ToUpper <> "PL") Then
                                Zapis_KB.IBAN = 0
                            ElseIf pomrachunek.Length > 2 AndAlso (IsNumeric(Mid(pomrachunek, 1, 2)) = False AndAlso Mid(pomrachunek, 1, 2).ToUpper = "PL") Then

                                pomrachunek = Mid(pomrachunek, 3)
                            End If

                            If pomrachunek.Trim <> "" Then

                                ' Single quotes are doubled so the number is a valid literal in
                                ' the DataTable.Select filter. Only the first matching row is used
                                ' below.
                                Dim pom_SPL() As DataRow = pom_tab_Rachunki.Select("  ( SPL_RachunekNr0  = '" & pomrachunek.Replace("'", "''") & "')")

                                If pom_SPL.Length > 0 Then


                                    ' SPL_PodmiotTyp decides the subject kind: 1 is looked up
                                    ' among contractors, 3 among employees, and any other value
                                    ' goes to OO.
                                    If pom_SPL(0)("SPL_PodmiotTyp") = 1 Then

                                        Try

                                            ' Since this branch runs only for type 1, the "1 = 1"
                                            ' part of the filter is always true, and the lookup
                                            ' depends on Knt_kntID alone.
                                            Zapis_KB.Podmiot = Kontrahenci_Object.Item(" 1 = " & pom_SPL(0)("SPL_PodmiotTyp") & " and  Knt_kntID = " & _
                                                             pom_SPL(0)("SPL_PodmiotID"))

                                            Zapis_KB.RachunekNr = pom_SPL(0)("SPL_RachunekNr0")
                                            JK_Bibliotekax_4.Form_Status_Dodaj_Opis_Debug("#N     znaleziony kontrahent: [" & Zapis_KB.Podmiot.Akronim & "] " & Zapis_KB.Podmiot.Nazwa1, False)

                                        Catch ex As Exception
                                            Module_Form_Status.Form_Status_Dodaj_Opis("#PBrak podmiotu z rachunkiem: " & IIf(pomrachunek.Trim = "", "puste pole nr rachunku - ", pomrachunek) & " zostanie użyty kontrahent !NIEOKREŚLONY!")
                                            ' When the lookup throws, the record falls back to the
                                            ' contractor with Knt_kntID 1, which the message calls
                                            ' the undetermined contractor.
                                            Zapis_KB.Podmiot = Kontrahenci_Object.Item("Knt_kntID = 1 ")
                                        End Try

                                    ElseIf pom_SPL(0)("SPL_PodmiotTyp") = 3 Then

                                        Try


                                            ' If no employment row matches the PRE_PreId,
                                            ' pom_SPL_Prac(0) below throws, and the Catch applies
                                            ' the contractor 1 fallback.
                                            Dim pom_SPL_Prac() As DataRow = pom_pracEtaty.Select("( 3 = " & pom_SPL(0)("SPL_PodmiotTyp") & " and  PRE_PreId = " & _
                                                             pom_SPL(0)("SPL_PodmiotID") & ")")


                                            Dim CDNP_Prac As CDNPrac.Pracownik
                                            Dim Hist_Prac As Object

                                            CDNP_Prac = Pracownicy_Object.Item("Pra_PraId = " & pom_SPL_Prac(0).Item("PRE_PraId"))
                                            ' The history entry with end date 2999-12-31 is the
                                            ' open-ended one, and that entry, not the employee
                                            ' object itself, becomes the record's subject.
                                            Hist_Prac = CDNP_Prac.Historia.Item("Pre_dataDo = '2999-12-31'")

                                            ' The source subtype 3 is set before Podmiot is
                                            ' assigned the employee history object.
                                            Zapis_KB.PodTypZrodla = 3
                                            Zapis_KB.Podmiot = Hist_Prac
                                            JK_Bibliotekax_4.Form_Status_Dodaj_Opis_Debug("#R     znaleziony pracownik: [" & Zapis_KB.Podmiot.Akronim & "] " & Zapis_KB.Podmiot.Nazwa1, False)

                                        Catch ex As Exception
                                            Module_Form_Status.Form_Status_Dodaj_Opis("#PBrak pracownika z rachunkiem: " & IIf(pomrachunek.Trim = "", "puste pole nr rachunku - ", pomrachunek) & " zostanie użyty kontrahent !NIEOKREŚLONY!")
                                            Zapis_KB.Podmiot = Kontrahenci_Object.Item("Knt_kntID = 1 ")
                                        End Try

                                    Else
                                        Call OO()
                                    End If

                                Else

                                    Module_Form_Status.Form_Status_Dodaj_Opis("#PBrak podmiotu z rachunkiem: " & IIf(pomrachunek.Trim = "", "puste pole nr rachunku - ", pomrachunek) & " zostanie użyty kontrahent !NIEOKREŚLONY!")
                                    ' This path builds a new Kontrahenci collection instead of
                                    ' reusing Kontrahenci_Object, but it picks the same Knt_kntID
                                    ' 1 fallback.
                                    Zapis_KB.Podmiot = OPTSESSION.CreateObject("CDN.Kontrahenci").Item("Knt_kntID = 1 ")

                                End If

                            Else

                                Module_Form_Status.Form_Status_Dodaj_Opis("#PBrak podmiotu z rachunkiem: " & IIf(pomrachunek.Trim = "", "puste pole nr rachunku - ", pomrachunek) & " zostanie użyty kontrahent !NIEOKREŚLONY!")
                                Zapis_KB.Podmiot = Kontrahenci_Object.Item("Knt_kntID = 1 ")
                            End If

                            ' Opis_Tranzakcji wins when present. Otherwise the extra description
                            ' is used, and concatenation with "" turns Nothing into an empty
                            ' string before Trim.
                            If Not IsNothing(pom_Trans_Pozycje.Opis_Tranzakcji) Then
                                Zapis_KB.Opis = pom_Trans_Pozycje.Opis_Tranzakcji.Trim
                            Else
                                Zapis_KB.Opis = ("" & pom_Trans_Pozycje.Dodatkowy_opis).Trim
                            End If

                            Zapis_KB.Kierunek = pom_Trans_Pozycje.Kierunek
                            Zapis_KB.KwotaKierunkowa = pom_Trans_Pozycje.Kwota
                            ' This replaces the account number set above with the possibly
                            ' PL-stripped number.
                            Zapis_KB.RachunekNr = pomrachunek

                            ' The element's Guid is stored as the import row ID, tying each record
                            ' to the statement element it came from.
                            Zapis_KB.ImportWierszID = pom_Trans_Pozycje.Guid.ToString

                            ' And evaluates both sides. Because i keeps growing across positions,
                            ' once it reaches 10 under the demo flag each position's loop stops
                            ' after its first non-zero element.
                            If _Czy_Wersja_Demo And i >= 10 Then
                                Exit For
                            End If



                        Else
                            Call OO()
                        End If

                    Next

                    Call TSL_Status_Ustaw_IkoneTekst(Me, My.Resources.Resources.Zapisz_do_Optimy_16x16, "Zapisuję wyciąg do bazy...")

                    OPTSESSION.Save()


                Next

            Catch ex As Exception

                ' The inner exception's message is appended when present, since COM failures often
                ' carry the useful text there.
                If Not IsNothing(ex.InnerException) Then
                    Module_Form_Status.Form_Status_Dodaj_Opis("#CBłąd generowania zapisu! " & vbCrLf & ex.Message & vbCrLf & ex.InnerException.Message)
                Else
                    Module_Form_Status.Form_Status_Dodaj_Opis("#CBłąd generowania zapisu! " & vbCrLf & ex.Message)
                End If
            End Try

            Call JK_Redukuj_Pamiec()

            My.Application.DoEvents()

        End If

    End Function

    Private Sub DGV_Pozycje_SelectionChanged(sender As Object, e As EventArgs) Handles DGV_Pozycje.SelectionChanged
        ' _load blocks the handler while the form is loading, so Ustaw_Dokumenty does not run for
        ' intermediate selections.
        If _load = True Then Exit Sub

        If DGV_Pozycje.SelectedCells.Count > 0 Then
            ' Ustaw_Dokumenty runs only when the selected row index actually changes, not on every
            ' cell change within the same row.
            If DGV_Pozycje_last_Selection_Row <> DGV_Pozycje.SelectedCells(0).RowIndex Then
                DGV_Pozycje_last_Selection_Row = DGV_Pozycje.SelectedCells(0).RowIndex
                Call Ustaw_Dokumenty()
            End If
        End If


    End Sub

    Private Sub DGV_Dokumenty_SelectionChanged(sender As Object, e As EventArgs) Handles DGV_Dokumenty.SelectionChanged

        ' The settlement button is usable only when both a position and a document are selected.
        If DGV_Pozycje.SelectedCells.Count > 0 And DGV_Dokumenty.SelectedCells.Count > 0 Then
            Button_Rozlicz.Enabled = True


            ' Nothing and DBNull are checked before comparing with 1, so an empty
            ' JK_Import_Wyciagow_Rozliczaj cell counts as not planned and shows "Zaplanuj
            ' rozliczenie".
            If Not IsNothing(DGV_Dokumenty.Rows(DGV_Dokumenty.SelectedCells(0).RowIndex).Cells("JK_Import_Wyciagow_Rozliczaj").Value) AndAlso _
                                Not IsDBNull(DGV_Dokumenty.Rows(DGV_Dokumenty.SelectedCells(0).RowIndex).Cells("JK_Import_Wyciagow_Rozliczaj").Value) AndAlso _
                         DGV_Dokumenty.Rows(DGV_Dokumenty.SelectedCells(0).RowIndex).Cells("JK_Import_Wyciagow_Rozliczaj").Value = 1 Then
                Button_Rozlicz.Text = "Usuń zaplanowane rozliczenie"
            Else
                Button_Rozlicz.Text = "Zaplanuj rozliczenie"
            End If
        Else
            Button_Rozlicz.Enabled = False
        End If

    End Sub



    Private Sub CheckBox1_CheckedChanged(sender As Object, e As EventArgs) Handles CheckBox1.CheckedChanged
        ' The checkbox only relabels the load button between folder mode and single-file mode.
        If CheckBox1.Checked = True Then
            Button_Wczytaj.Text = "Wskaż folder"
            Button_Wczytaj.Image = My.Resources.Resources.Importuj_Folder_32x32
        Else
            Button_Wczytaj.Text = "Otwórz plik"
            Button_Wczytaj.Image = My.Resources.Resources.IMPORTUJ
        End If
    End Sub


End Class
