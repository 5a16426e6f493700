' Reads bank statements in the format picked in ComboBox_Rejestr into the shared statement array
' and item list, shows them in two grids, and on save writes them into each accounting database
' those statements name. Loading always empties dbo.JK_Import_Wyciagow first, so a save works only
' on rows from the most recent load. For each database, saving logs in, calls Dodaj_Raporty and
' then Rozliczaj_KB, and logs out. Rozliczaj_KB reads the import table and pairs each
' cash-and-bank entry with its event in a separate session.
Imports JK_Bibliotekax_4
Imports JK_Bibliotekax_4.Module_JK_Licencja
Imports JK_Bibliotekax_4.JK_Module_Optima
Imports JK_Bibliotekax_4.JK_Struktury
Imports JK_Bibliotekax_4.JK_Struktury.JK_MT940_Wyciagi_Class
Imports JK_Bibliotekax_4.Module_JK_Tabele
Imports JK_Bibliotekax_4.Module_JK_Funkcje
Imports JK_Bibliotekax_4.Module_Form_Status
Imports JK_Bibliotekax_4.JK_Reduktor_Pamieci
Imports System.Linq
Imports JK_Bibliotekax_4.Form_Pusta_Module
Imports System.Drawing.Image


Partial Public Class Form1
    Inherits JK_Bibliotekax_4.Form_Pusta

    ''' <summary>
    ''' The form stays disabled while a file is read, so a second load or a save cannot start
    ''' halfway through. All state from the previous load is reset before the reader runs.
    ''' </summary>
    Private Sub Button_Wczytaj_Click(sender As Object, e As EventArgs) Handles Button_Wczytaj.Click

        Me.Enabled = False

        Button_Zapisz.Text = "Rozpocznij import"

        Tabela_WykonajPolecenie(" delete from dbo.JK_Import_Wyciagow ", False, 0)

        Button_Rozlicz.Enabled = False

        Dokumenty_MT940_Wyciagi = New JK_MT940_Wyciagi
        ' On the freshly created object, this leaves Wyciagi with exactly one element, index 0,
        ' before any reader fills it.
        ReDim Preserve Dokumenty_MT940_Wyciagi.Wyciagi(0)

        Dokumenty_MT940_Wyciagi_Pozycje = New List(Of JK_MT940_Pozycja_Element)
        ' Both grids are bound to the empty collections and unfiltered, so a failed or cancelled
        ' load shows nothing stale.
        JKDGV_Pozycje.Odswiez_DGV(True, Dokumenty_MT940_Wyciagi_Pozycje, False)
        JKDGV_Pozycje.Usun_Filtry_DGV()

        JKDGV_Lista_Wyciagow.Odswiez_DGV(True, Dokumenty_MT940_Wyciagi.Wyciagi, False)
        JKDGV_Lista_Wyciagow.Usun_Filtry_DGV()

        Dim pom_Wczytano As Boolean = False
        ' iPKO files go through the ING reader, with only the dialog filter changed. The last two
        ' cases call oo() and leave pom_Wczytano False, so the grids keep the empty binding set
        ' above.
        Select Case ComboBox_Rejestr.Text

            Case "Pekao SA (PROFFICE MT940)"
                pom_Wczytano = Wczytaj_PLIK_PROFFICE_MT940(Me, "Plik Pekao SA MT940 txt|*.txt|Wszystkie pliki|*.*", "*.txt")

            Case "mBank (MT940)"
                pom_Wczytano = Wczytaj_PLIK_mBank_MT940_v1_3(Me, "Plik mBank MT940 (detaliczny i korporacyjny) txt|*.txt|Wszystkie pliki|*.*", "*.txt")

            Case "mBank (wyciąg z kart)"
                pom_Wczytano = Wczytaj_PLIK_mBank_wyciag_z_karty(Me)

            Case "ING (MT940)"
                pom_Wczytano = Wczytaj_PLIK_ING_MT940(Me, "Plik ING MT940 csv|*.csv|Wszystkie pliki|*.*", "*.csv")

            Case "iPKO (MT940)"
                pom_Wczytano = Wczytaj_PLIK_ING_MT940(Me, "Plik iPKO MT940 csv|*.csv|Wszystkie pliki|*.*", "*.csv")

            Case "ING (wyciąg z kart)"
                oo()

            Case Else
                oo()

        End Select

        ' The grids are rebound only after a successful read, because the readers replace the
        ' contents of the shared collections.
        If pom_Wczytano = True Then
            JKDGV_Lista_Wyciagow.Odswiez_DGV(True, Dokumenty_MT940_Wyciagi.Wyciagi, False)
            JKDGV_Pozycje.Odswiez_DGV(True, Dokumenty_MT940_Wyciagi_Pozycje, False)
        End If


        Button_SzukajRozliczen.Enabled = Dokumenty_MT940_Wyciagi_Pozycje.Count > 0

        Me.Enabled = True

        ' The form is re-enabled first because PerformClick does nothing on a button that cannot
        ' be selected, and a disabled parent form makes its buttons unselectable.
        If CheckBox_Automatycznie_szukaj.Checked And Button_SzukajRozliczen.Enabled Then
            Button_SzukajRozliczen.PerformClick()
        End If

    End Sub

    Private Sub Button_Zapisz_Click(sender As Object, e As EventArgs) Handles Button_Zapisz.Click

        ' Removes only this application's rows for this computer. Single quotes are doubled so
        ' that a name containing a quote cannot end the SQL literal.
        Tabela_WykonajPolecenie("Delete from dbo.JK_Stat where STAT_Aplikacja ='" & My.Application.Info.AssemblyName.Trim.Replace("'", "''") & "' and STAT_Stanowisko ='" & My.Computer.Name.Trim.Replace("'", "''") & "'", True, 0)

        Form_Status_Zamknij_Okno()
        Form_Status_Dodaj_Opis_Ustaw_Baza_KNF(True)

        Zapisz_PLIK()

        Form_Status_Dodaj_Opis("#ZKoniec importu.", False, "", False, False)

    End Sub


    ''' <summary>
    ''' With a licence version above 1, the multi-company combo is cleared and then set to each
    ''' database by text, so the login uses that database. Otherwise the login uses the combo's
    ''' current selection on every pass. When a login fails, the reports and settlements for that
    ''' database are skipped, but logout still runs.
    ''' </summary>
    Private Sub Zapisz_PLIK()

        Me.Enabled = False
        If _Licencja_WersjaNr > 1 Then ComboBox_Bazy_Wielofirmowosc.SelectedIndex = -1
        For Each pom_Baza As String In Dokumenty_MT940_Wyciagi.Lista_Baz_CDN
            If _Licencja_WersjaNr > 1 Then ComboBox_Bazy_Wielofirmowosc.Text = pom_Baza
            JK_Redukuj_Pamiec()
            If JK_CDN_Logowanie_OPT("KB", ComboBox_Bazy_Wielofirmowosc, New CDNBase.Application, JK_OPT_Login, False, Nothing, False) Then
                Form_Status_Dodaj_Opis("#Z      Aktywna baza: " & ComboBox_Bazy_Wielofirmowosc.SelectedItem.key, False, "", False, False)
                Dodaj_Raporty(pom_Baza)
                Rozliczaj_KB(pom_Baza)
                ' After any successful database the save button stays disabled, so the same import
                ' cannot be written twice.
                Button_Zapisz.Enabled = False
            End If
            Wylogowanie(Nothing, False)
            System.Windows.Forms.Application.DoEvents()
        Next
        Me.Enabled = True


    End Sub

    Public Sub Rozliczaj_KB(ByVal pom_Baza As String)

        ' Only rows that already have a cash-and-bank entry id are settled; a row whose entry was
        ' not imported keeps the column's default 0. The table is emptied on every load, so these
        ' rows come from the current load only.
        Dim Tabela_Dok_KB As DataTable = Tabela_Select("JK_Import_Wyciagow_DokTyp, JK_Import_Wyciagow_DokId, JK_Import_Wyciagow_DokIdKb", "dbo.JK_Import_Wyciagow", "JK_Import_Wyciagow_DokIdKb <> 0", "", False, 0)
        Dim pom_Ilosc_Poz As Integer = Tabela_Dok_KB.Rows.Count

        If pom_Ilosc_Poz > 0 Then

            Form_Status_Dodaj_Opis(IIf(_Czy_Wersja_Demo, "#C", "") & "Liczba rozliczeń do przeniesienia: " & pom_Ilosc_Poz, False, "", False, False)

            Dim pom_Licznik As Integer = 0
            ' Each row gets its own session and its own Save. An exception in one row is logged,
            ' with its inner message if there is one, and the loop goes on to the next row.
            For Each pom_Wiersz_Dok As DataRow In Tabela_Dok_KB.Rows

                pom_Licznik += 1
                Try

                    JK_OPT_Sesja = JK_OPT_Login.CreateSession

                    ' The entry is looked up by its id, and the event by the document type and id
                    ' stored beside it in the same row.
                    Dim Zapis As OP_KASBOLib.ZapisKBClass = JK_OPT_Sesja.CreateObject("CDN.ZapisyKB").Item("BZp_BZpID=" & pom_Wiersz_Dok.Item("JK_Import_Wyciagow_DokIdKb"))
                    Dim Zdarzenie As OP_KASBOLib.ZdarzenieKBClass = JK_OPT_Sesja.CreateObject("CDN.ZdarzeniaKB").Item(" BZd_DokumentTyp = " & pom_Wiersz_Dok.Item("JK_Import_Wyciagow_DokTyp") & " and BZd_DokumentID = " & pom_Wiersz_Dok.Item("JK_Import_Wyciagow_DokId"))

                    Form_Status_Dodaj_Opis("(" & pom_Licznik & " z " & pom_Ilosc_Poz & " ) Generuję rozliczenie (" & Zapis.NumerPelny & " z " & Zdarzenie.NumerPelny & ")", False, "", False, False)
                    TSL_Status_Ustaw_IkoneTekst(Me, My.Resources.Resources.STOPY_16x16, "(" & pom_Licznik & " z " & pom_Ilosc_Poz & " ) Generuję rozliczenie (" & Zapis.NumerPelny & " z " & Zdarzenie.NumerPelny & ")", False, False)
                    Dim pom_RozliczenieKB As OP_KASBOLib.RozliczenieKBClass = JK_OPT_Sesja.CreateObject("CDN.RozliczeniaKB").AddNew
                    pom_RozliczenieKB.UstawDokumentyKB(Zapis, Zdarzenie, 1)

                    JK_OPT_Sesja.Save()

                    ' Floating division equals integer division only on whole multiples of 10. For
                    ' example, 20/10 = 2 = 20\10, but 23/10 = 2.3 while 23\10 = 2, so memory is
                    ' reduced every tenth row.
                    If pom_Licznik / 10 = pom_Licznik \ 10 Then
                        JK_Redukuj_Pamiec()
                        My.Application.DoEvents()
                    End If

                Catch ex As Exception
                    If IsNothing(ex.InnerException) = False Then
                        Form_Status_Dodaj_Opis("#CBłąd generowania rozliczenia! " & vbCrLf & ex.Message & vbCrLf & ex.InnerException.Message, False, "", False, False)
                    Else
                        Form_Status_Dodaj_Opis("#CBłąd generowania rozliczenia! " & vbCrLf & ex.Message, False, "", False, False)
                    End If
                End Try

            Next

            JK_Redukuj_Pamiec()
            My.Application.DoEvents()

        End If

        ' The status label is cleared even when no rows were found.
        TSL_Status.Visible = True
        TSL_Status.Text = ""

    End Sub

End Class
