Imports JK_Import_Wyciagow.JK_Formaty_Bankowe.Dokumenty_MT940_Wyciagi
Imports JK_Import_Wyciagow.JK_Formaty_Bankowe

Imports JK_Bibliotekax_4.Module_JK_Konwersja_Daty
Imports JK_Bibliotekax_4.Module_Baza_CDN
Imports JK_Bibliotekax_4.Module_JK_Funkcje
Imports JK_Bibliotekax_4.Module_JK_Tabele
Imports JK_Bibliotekax_4.Module_Form_Status
Imports JK_Bibliotekax_4.Form_Pusta_Module
Imports JK_Bibliotekax_4.Module_JK_Dane

Imports System.Data.SqlClient
Imports JK_Bibliotekax_4.JK_Module_Optima
Imports JK_Bibliotekax_4.JK_Struktury
Imports JK_Bibliotekax_4.JK_Rejestry
Imports JK_Bibliotekax_4.JK_Reduktor_Pamieci
Imports JK_Bibliotekax_4.Module_JK_Licencja


Partial Public Class Form1
    Inherits JK_Bibliotekax_4.Form_Pusta



    Sub Dodaj_Raporty(ByVal pom_Baza As String)
        Dim liczba As Integer

        ' Dodawanie_Raportow_Kasowo_Bankowych



        liczba = Dokumenty_MT940_Wyciagi.Oddaj_Wyciagi_per_Nazwa_Bazy_CDN(pom_Baza).Lenght

        If liczba > 0 Then
            ' In a demo run the message gets the "#C" prefix, the same marker the error messages
            ' below use.
            Form_Status_Dodaj_Opis(IIf(_Czy_Wersja_Demo, "#C", "") & "Liczba wyciągów do przeniesienia: " & liczba & _
                               IIf(_Czy_Wersja_Demo, " - wersja DEMO przenosi 1 wyciąg oraz max 10 pozycji.", ""), False, "", False, False)
            Form_Status_Formatka.Form_Status_Ukryj_Liste()

            Dim data_poczatkowa As Date
            Dim data_koncowa As Date
            Dim i As Integer = 0


            Dim raport As OP_KASBOLib.RaportKBClass
            Dim ID_raportu As Integer
            Dim Rachunek_z_Optimy As Object

            Dim temp_liczba As Integer
            Dim wyciagi_temp As New List(Of JK_MT940_Wyciagi_Class.JK_MT940_Wyciag)
            ' Copies the statement array into a list so it can be sorted. The count shown as
            ' "liczba" comes from Lenght, not from this array.
            For temp_liczba = 0 To Dokumenty_MT940_Wyciagi.Oddaj_Wyciagi_per_Nazwa_Bazy_CDN(pom_Baza).Wyciagi.Length - 1
                wyciagi_temp.Add(Dokumenty_MT940_Wyciagi.Oddaj_Wyciagi_per_Nazwa_Bazy_CDN(pom_Baza).Wyciagi(temp_liczba))
            Next

            ' OrderBy sorts ascending by statement date and keeps the original order for
            ' statements with equal dates, so older statements become reports first.
            Dim wyciagi_do_przeslania = wyciagi_temp.OrderBy(Function(x) x.Data_Wyciagu).ToList
            Dim Pracownicy_TABELA = Tabela_Select("PRE_PraId, PRE_PreId", "CDN.PracEtaty", "", "", False, 0)
            Dim perPreId = New DataView(Pracownicy_TABELA)
            Dim pk1(0) As DataColumn
            pk1(0) = Pracownicy_TABELA.Columns("PRE_PreId")
            ' Setting the primary key makes the table enforce unique PRE_PreId values, so a
            ' duplicate in CDN.PracEtaty would throw here.
            Pracownicy_TABELA.PrimaryKey = pk1
            perPreId.Sort = "PRE_PreId"

            Dim Tabela_Wzorzec_Platnosci = Tabela_Select("SPL_PodmiotID, SPL_PodmiotTyp, SPL_RachunekNr0,SPL_SplId", "CDN.SchematPlatnosci", "", "", False, 0)
            Dim perNrRach = New DataView(Tabela_Wzorzec_Platnosci)
            Dim pk2(1) As DataColumn
            pk2(0) = Tabela_Wzorzec_Platnosci.Columns("SPL_RachunekNr0")
            pk2(1) = Tabela_Wzorzec_Platnosci.Columns("SPL_SplId")
            ' The key is composite, so one account number may appear on several scheme rows as
            ' long as each has a different SPL_SplId.
            Tabela_Wzorzec_Platnosci.PrimaryKey = pk2
            perNrRach.Sort = "SPL_RachunekNr0"

            ' Both symbols are trimmed and uppercased into the form's fields before the loop, so
            ' every statement in this run uses the same values.
            dokKP = Rejestr_Odczytaj("Symbol dokumentu przychodowego", False).ToString.Trim.ToUpper
            dokKW = Rejestr_Odczytaj("Symbol dokumentu rozchodowego", False).ToString.Trim.ToUpper


            Dim sql_zapytanie2 = ""
            sql_zapytanie2 &= " UPDATE JK_Import_Wyciagow "
            sql_zapytanie2 &= " SET JK_Import_Wyciagow_DokIdKb = CDN.BnkZapisy.BZp_BZpID "
            sql_zapytanie2 &= " FROM CDN.BnkZapisy INNER JOIN JK_Import_Wyciagow ON CDN.BnkZapisy.BZp_ImportRowId = JK_Import_Wyciagow.JK_Import_Wyciagow_Pozycja_Guid "
            ' The zero filter limits the update to import rows not yet linked. The query is not
            ' tied to one statement, so it links every pending row whose GUID matches a bank
            ' entry's ImportRowId.
            sql_zapytanie2 &= " WHERE JK_Import_Wyciagow_DokIdKb = 0 "

            For Each Wyciag In wyciagi_do_przeslania
                i = i + 1
                Try

                    Form_Status_Dodaj_Opis("(" & i & " z " & liczba & " ) Generuję raport dla wyciągu (" & Mid(Wyciag.Numer_Rachunku, 4) & ") nr: " & Wyciag.Numer_Wyciągu & " z dnia: " & Format(Wyciag.Data_Wyciagu, "yyyy-MM-dd"), False, "", False, False)
                    TSL_Status_Ustaw_IkoneTekst(Me, My.Resources.Resources.STOPY_16x16, "(" & i & " z " & liczba & " ) Generuję raport dla wyciągu nr: " & Wyciag.Numer_Wyciągu & " z dnia: " & Format(Wyciag.Data_Wyciagu, "yyyy-MM-dd"), True, False)

                    JK_Redukuj_Pamiec()

                    Dim Sesja1 = JK_OPT_Login.CreateSession
                    Dim czywykonano As Boolean

                    czywykonano = False
                    Try
                        ' The stored account number has its dashes and spaces stripped to match
                        ' the trimmed statement number. Single quotes are doubled so the value
                        ' cannot end the SQL string literal.
                        Rachunek_z_Optimy = Sesja1.CreateObject("CDN.Rachunki").Item("replace(replace(BRa_RachunekNr,'-',''),' ','') = '" & Wyciag.Numer_Rachunku.Trim.Replace("'", "''") & "'")
                        czywykonano = True
                    Catch ex As Exception
                        oo()
                    End Try

                    If czywykonano = False Then
                        oo()
                    Else


                        raport = Sesja1.CreateObject("CDN.RaportyKB").AddNew

                        raport.Rachunek = Rachunek_z_Optimy
                        ' Sentinels bracketing any real date: entries booked on the 2nd and 5th of
                        ' a month give an opening date of the 2nd and a closing date of the 5th.
                        data_poczatkowa = CDate("2999-01-01")
                        data_koncowa = CDate("2001-01-01")

                        For Each pozycja In Wyciag.Pozycje
                            For Each zapis In pozycja.Elementy
                                If data_poczatkowa > zapis.Data_Ksiegowania Then
                                    data_poczatkowa = zapis.Data_Ksiegowania
                                End If

                                If data_koncowa < zapis.Data_Ksiegowania Then
                                    data_koncowa = zapis.Data_Ksiegowania
                                End If
                            Next
                        Next

                        raport.DataOtw = data_poczatkowa
                        raport.NumerObcy = Wyciag.Numer_Wyciągu
                        raport.DataZam = data_koncowa
                        raport.Zamkniety = 0

                        ' The header is committed here. If a later step throws, the report stays
                        ' saved without its entries.
                        Sesja1.Save()

                        ID_raportu = raport.ID

                        ' The report is reloaded by ID in a new session. The Save at 142 on this
                        ' session persists what Dodaj_Zapisy adds.
                        Sesja1 = JK_OPT_Login.CreateSession
                        raport = Sesja1.CreateObject("CDN.RaportyKB").item("BRp_BRpID = " & ID_raportu)


                        If Wyciag.Pozycje.Length > 0 Then
                            Dodaj_Zapisy(Wyciag, raport.ID, Tabela_Wzorzec_Platnosci, Pracownicy_TABELA)

                            Form_Status_Dodaj_Opis("#SZapisuję wyciąg do bazy...", False, "", False, False)
                            TSL_Status_Ustaw_IkoneTekst(Me, My.Resources.Resources.Zapisz_do_Optimy_16x16, "Zapisuję wyciąg do bazy...", False, False)
                            Sesja1.Save()


                            ' Runs only after the entries are saved, so the new bank entries exist
                            ' for the join.
                            Tabela_WykonajPolecenie(sql_zapytanie2, False, 0)

                            Form_Status_Dodaj_Opis("#ZZapisano wyciąg do bazy.", False, "", False, False)
                            TSL_Status_Ustaw_IkoneTekst(Me, My.Resources.Resources.Zapisz_do_Optimy_16x16, "Zapisano wyciąg do bazy.", False, False)

                        End If
                    End If


                Catch ex As Exception
                    ' The inner exception's message is added when one exists, since the outer
                    ' message alone may not show the cause.
                    If IsNothing(ex.InnerException) = False Then
                        Form_Status_Dodaj_Opis("#CBłąd generowania raportu! " & vbNewLine & ex.Message & vbNewLine & ex.InnerException.Message, False, "", False, False)
                    Else
                        Form_Status_Dodaj_Opis("#CBłąd generowania raportu! " & vbNewLine & ex.Message, False, "", False, False)
                    End If
                End Try

                ' A demo run stops after the first statement, whether it succeeded or failed.
                If _Czy_Wersja_Demo Then Exit For
            Next

            If _Czy_Wersja_Demo Then Form_Status_Dodaj_Opis("#CWersja DEMO przenosi 1 wyciąg oraz max 10 pozycji.", False, "", False, False)
            My.Application.DoEvents()
        End If
        ' Runs whether or not any statements were found, restoring the status strip with empty
        ' text.
        TSL_Status.Visible = True
        TSL_Status.Text = ""
    End Sub

End Class
