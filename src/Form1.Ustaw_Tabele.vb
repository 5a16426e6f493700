' Brings the connected database up to the schema this build expects: a table with extra columns,
' an index on CDN.SchematPlatnosci, a scalar function, and a view that calls that function. Each
' of the four steps is gated by a registry value whose key holds the database name and the
' application version. A step runs only while its value, trimmed and upper-cased, reads "NIE", and
' it writes "Tak" under the same key when done, so a new version or another database gets its own
' keys. The function step comes before the view step because the view calls dbo.JK_Rachunki.
Imports JK_Bibliotekax_4.Module_JK_Tabele
Imports JK_Bibliotekax_4.JK_Constants
Imports JK_Bibliotekax_4.Module_Konta_Kontrahenta

Partial Public Class Form1
    Inherits JK_Bibliotekax_4.Form_Pusta


    ''' <summary>
    ''' The database name parsed here goes into every registry key and is passed to the table
    ''' helpers; Tabela_WykonajPolecenie is not given it.
    ''' </summary>
    Public Sub Ustaw_Tabele()

        Dim baza As String = ""
        ' Example: "Data Source=s;Initial Catalog=Firma;User ID=u" gives "Initial
        ' Catalog=Firma;User ID=u" from Mid, then "Firma;User ID=u" after Replace. The key match
        ' is case-sensitive, and if it is not found InStr returns 0, which Mid rejects with an
        ' ArgumentException.
        baza = Mid(Connection_Baza.ConnectionString, InStr(Connection_Baza.ConnectionString, "Initial Catalog=")).Replace("Initial Catalog=", "")
        ' Keeps text up to the first semicolon, e.g. "Firma"; if the catalog is the last key with
        ' no trailing semicolon, the whole remainder is kept.
        baza = baza.Split(";"c)(0)

        Dim jest As Boolean

        If JK_Bibliotekax_4.JK_Rejestry.Rejestr_OdczytajPath_DopiszJakNieMa("Aktualizacje tabel", "Aktualizacja tabeli JK_Import_Wyciagow [" & baza & "] " & My.Application.Info.Version.ToString, "Nie").ToString.Trim.ToUpper = "NIE" Then

            ' A result of -1 ends the whole method before the flag below is written. The step is
            ' then retried on the next run, and the index, function and view steps are also
            ' skipped this time.
            jest = Tabela_Dodaj_Jak_Nie_Ma("dbo", baza, "JK_Import_Wyciagow", "JK_Import_Wyciagow_ID") = -1
            If jest Then Exit Sub

            ' The six columns are handled in a fixed order. If a later call returns -1, the
            ' earlier column changes stay applied and the next run repeats the block from the
            ' table call.
            jest = Tabela_Kolumna_Zmien_Dodaj_Jak_Nie_Ma("dbo", baza, "JK_Import_Wyciagow", "JK_Import_Wyciagow_Rozliczaj", "[int]", False, "'0'") = -1
            If jest Then Exit Sub
            jest = Tabela_Kolumna_Zmien_Dodaj_Jak_Nie_Ma("dbo", baza, "JK_Import_Wyciagow", "JK_Import_Wyciagow_Obrazek", "[image]", False, "'0'") = -1
            If jest Then Exit Sub

            jest = Tabela_Kolumna_Zmien_Dodaj_Jak_Nie_Ma("dbo", baza, "JK_Import_Wyciagow", "JK_Import_Wyciagow_DokTyp", "[int]", True, "''") = -1
            If jest Then Exit Sub

            jest = Tabela_Kolumna_Zmien_Dodaj_Jak_Nie_Ma("dbo", baza, "JK_Import_Wyciagow", "JK_Import_Wyciagow_DokId", "[int]", True, "''") = -1
            If jest Then Exit Sub


            jest = Tabela_Kolumna_Zmien_Dodaj_Jak_Nie_Ma("dbo", baza, "JK_Import_Wyciagow", "JK_Import_Wyciagow_Pozycja_Guid", "[nvarchar](50)", True, "''") = -1
            If jest Then Exit Sub


            jest = Tabela_Kolumna_Zmien_Dodaj_Jak_Nie_Ma("dbo", baza, "JK_Import_Wyciagow", "JK_Import_Wyciagow_DokIdKb", "[int]", True, "''") = -1
            If jest Then Exit Sub

            ' Reached only when the table call and all six column calls returned something other
            ' than -1.
            JK_Bibliotekax_4.JK_Rejestry.Rejestr_ZapiszPath("Aktualizacje tabel", "Aktualizacja tabeli JK_Import_Wyciagow [" & baza & "] " & My.Application.Info.Version.ToString, "Tak", False)
        End If

        If JK_Bibliotekax_4.JK_Rejestry.Rejestr_OdczytajPath_DopiszJakNieMa("Aktualizacje tabel", "Aktualizacja indeksu JK_PodmiotTyp_PodmiotID ON [CDN].[SchematPlatnosci] [" & baza & "] " & My.Application.Info.Version.ToString, "Nie").ToString.Trim.ToUpper = "NIE" Then

            Dim komenda As String = ""

            ' The index is dropped first because the CREATE below uses DROP_EXISTING = OFF and
            ' would fail on an existing name. The else branch only gives the batch something to
            ' run when there is nothing to drop.
            komenda = " IF  EXISTS (SELECT * FROM sys.indexes WHERE name='JK_PodmiotTyp_PodmiotID' AND object_id = OBJECT_ID('CDN.SchematPlatnosci')) "
            komenda += " drop index  [JK_PodmiotTyp_PodmiotID] ON [CDN].[SchematPlatnosci];"
            komenda += " else select 'ok'"
            ' The return value is ignored here and at the CREATE, so the flag below is written
            ' whether or not either command succeeded.
            Tabela_WykonajPolecenie(komenda, False, 0)

            ' The key columns match the filter in dbo.JK_Rachunki and the entity lookups in the
            ' view.
            komenda = " CREATE NONCLUSTERED INDEX [JK_PodmiotTyp_PodmiotID] ON [CDN].[SchematPlatnosci] " & vbNewLine
            komenda += " ( " & vbNewLine
            komenda += " 	[SPL_PodmiotTyp] ASC, " & vbNewLine
            komenda += " 	[SPL_PodmiotID] ASC " & vbNewLine
            komenda += " )WITH (PAD_INDEX = OFF, STATISTICS_NORECOMPUTE = OFF, SORT_IN_TEMPDB = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS = ON, ALLOW_PAGE_LOCKS = ON) ON [PRIMARY] " & vbNewLine
            Tabela_WykonajPolecenie(komenda, False, 0)
            JK_Bibliotekax_4.JK_Rejestry.Rejestr_ZapiszPath("Aktualizacje tabel", "Aktualizacja indeksu JK_PodmiotTyp_PodmiotID ON [CDN].[SchematPlatnosci] [" & baza & "] " & My.Application.Info.Version.ToString, "Tak", False)
        End If


        If JK_Bibliotekax_4.JK_Rejestry.Rejestr_OdczytajPath_DopiszJakNieMa("Aktualizacje tabel", "Aktualizacja funkcji JK_Rachunki [" & baza & "] " & My.Application.Info.Version.ToString, "Nie").ToString.Trim.ToUpper = "NIE" Then

            Dim komenda As String = ""

            ' Type 'FN' limits the check to scalar functions.
            komenda = " IF  EXISTS (SELECT * FROM sys.objects WHERE object_id = OBJECT_ID(N'[dbo].[JK_Rachunki]') AND type in (N'FN'))"
            komenda += " drop function JK_Rachunki;"
            komenda += " else select 'ok'"
            Tabela_WykonajPolecenie(komenda, False, 0)

            ' Returns a comma-joined list of one entity's account numbers. On the first row @Wynik
            ' is NULL, so COALESCE adds no leading comma, e.g. "1234" and "5678" give "1234,5678".
            ' With no rows the result is NULL. Values are cut at 50 characters and the whole list
            ' at 8000. Without ORDER BY the order of the list is not defined.
            komenda = " CREATE  FUNCTION [dbo].[JK_Rachunki](@PodmiotTyp as int, @PodmiotID as int ) " & vbNewLine
            komenda += " RETURNS NVARCHAR(max) with encryption " & vbNewLine
            komenda += " AS " & vbNewLine
            komenda += " BEGIN " & vbNewLine
            komenda += " DECLARE @Wynik VARCHAR(8000)  " & vbNewLine
            komenda += " SELECT  @Wynik = COALESCE(@Wynik + ',', '') + rachunki from " & vbNewLine
            ' This commented-out line stays in the SQL text. The vbNewLine ends the "--" comment,
            ' so the next line still runs; dropping the line break would comment out the rest of
            ' the statement.
            komenda += " --(select  cast( CHECKSUM(case when ISNUMERIC( left(sp1.SPL_RachunekNr0,2)) <>1 then stuff(sp1.SPL_RachunekNr0,1,2,'') else sp1.SPL_RachunekNr0 end   ) as nvarchar(50)) as rachunki " & vbNewLine
            ' When the first two characters are not numeric, STUFF removes them, so "PL1234"
            ' becomes "1234" and "1234" stays as it is.
            komenda += " (select  cast( case when ISNUMERIC( left(sp1.SPL_RachunekNr0,2)) <>1 then stuff(sp1.SPL_RachunekNr0,1,2,'') else sp1.SPL_RachunekNr0 end    as nvarchar(50)) as rachunki " & vbNewLine
            komenda += " from CDN.SchematPlatnosci sp1 where  (sp1.SPL_PodmiotTyp=@PodmiotTyp and  sp1.SPL_PodmiotID= @PodmiotID)  ) as bb " & vbNewLine
            komenda += " return    @Wynik " & vbNewLine
            komenda += " end " & vbNewLine
            Tabela_WykonajPolecenie(komenda, False, 0)
            JK_Bibliotekax_4.JK_Rejestry.Rejestr_ZapiszPath("Aktualizacje tabel", "Aktualizacja funkcji JK_Rachunki [" & baza & "] " & My.Application.Info.Version.ToString, "Tak", False)
        End If




        '############# tabele rozliczen-wyciagow view
        If JK_Bibliotekax_4.JK_Rejestry.Rejestr_OdczytajPath_DopiszJakNieMa("Aktualizacje tabel", "Aktualizacja tabeli JK_Rozliczenia_View [" & baza & "] " & My.Application.Info.Version.ToString, "Nie").ToString.Trim.ToUpper = "NIE" Then

            Dim komenda As String = ""

            ' The name is checked in sys.views only, without a schema.
            komenda = " if exists(select 1 from sys.views where name='JK_Rozliczenia_View' and type='v')"
            komenda += "drop view JK_Rozliczenia_View;"
            komenda += " else select 'ok'"
            Tabela_WykonajPolecenie(komenda, False, 0)

            ' Rows are filtered by the WHERE at the end: DKB_Rozliczono = 1, DKB_Rozliczono2 = 1,
            ' DKB_Stan > 0 and DKB_DokumentTyp 1 or 2.
            komenda = " CREATE VIEW [dbo].[JK_Rozliczenia_View] " & vbNewLine
            komenda += " AS SELECT " & vbNewLine
            komenda += " CDN.DokumentyKBView.DKB_NumerPelny AS NumerPelny,  " & vbNewLine
            komenda += " CDN.DokumentyKBView.DKB_Kwota AS Kwota,  " & vbNewLine
            komenda += " CDN.DokumentyKBView.DKB_KwotaRoz AS Rozliczono,  " & vbNewLine
            komenda += " --CHECKSUM(case when ISNUMERIc( left(isnull(SPL_RachunekNr0,''),2)) <>1 then stuff(isnull(SPL_RachunekNr0,''),1,2,'') else SPL_RachunekNr0 end   ) as Rachunek_CRC, " & vbNewLine
            ' Calls dbo.JK_Rachunki for each distinct entity that has a non-empty SPL_RachunekNr,
            ' then keeps the one matching the document's entity. ISNULL turns "no such entity"
            ' into ''.
            komenda += " isnull((select Rachunek from ( " & vbNewLine
            komenda += " select spl_PodmiotTyp , spl_PodmiotID, dbo.JK_Rachunki(spl_PodmiotTyp , spl_PodmiotID ) as Rachunek " & vbNewLine
            komenda += " from (select distinct  SPL_PodmiotTyp, SPL_PodmiotID FROM CDN.SchematPlatnosci where SPL_RachunekNr <> '' ) as xx " & vbNewLine
            komenda += " ) as xx1 " & vbNewLine
            komenda += " where  " & vbNewLine
            komenda += " spl_PodmiotTyp = CDN.DokumentyKBView.DKB_PodmiotTyp and spl_PodmiotID = CDN.DokumentyKBView.DKB_PodmiotId " & vbNewLine
            komenda += " ),'') as Rachunek , " & vbNewLine
            ' An empty currency code is shown as 'PLN'; any other value passes through unchanged.
            komenda += " CASE WHEN DKB_Waluta = '' THEN 'PLN' ELSE DKB_Waluta END AS Waluta,  " & vbNewLine
            komenda += " CASE WHEN DKB_WalutaDok = '' THEN 'PLN' ELSE DKB_WalutaDok END AS WalutaDok,  " & vbNewLine
            komenda += " CDN.DokumentyKBView.DKB_DokumentTyp AS DokumentTyp,  " & vbNewLine
            komenda += " CDN.DokumentyKBView.DKB_DokumentID AS DokumentID,  " & vbNewLine
            komenda += " --CDN.SchematPlatnosci.SPL_RachunekNr0 AS Rachunek,  " & vbNewLine
            ' FORMAT returns text. With this pattern, sorting the text also sorts the dates in
            ' order.
            komenda += " format(CDN.DokumentyKBView.DKB_DataDok, 'yyyy-MM-dd') AS DataDok,  " & vbNewLine
            komenda += " format(CDN.DokumentyKBView.DKB_Termin, 'yyyy-MM-dd') AS Termin,  " & vbNewLine
            komenda += " CDN.DokumentyKBView.DKB_PodmiotTyp AS PodmiotTyp,  " & vbNewLine
            komenda += " CDN.DokumentyKBView.DKB_PodmiotId AS PodmiotId,  " & vbNewLine
            ' Picks the name source by PodmiotTyp. Any type other than 1, 2, 3 or 5 gives NULL,
            ' because the CASE has no ELSE. Type 3 joins surname and first name with a space.
            komenda += " CASE WHEN DKB_PodmiotTyp = 1 THEN (SELECT Knt_Kod FROM cdn.Kontrahenci WHERE Knt_KntID = DKB_PodmiotId)  " & vbNewLine
            komenda += "  						 WHEN DKB_PodmiotTyp = 2 THEN (SELECT BNa_Akronim FROM cdn.BnkNazwy WHERE BNa_BNaId = DKB_PodmiotId)  " & vbNewLine
            komenda += "  						 WHEN DKB_PodmiotTyp = 3 THEN (SELECT PRE_Nazwisko + ' ' + PRE_Imie1 FROM cdn.PracEtaty WHERE PRE_PreId = DKB_PodmiotId)  " & vbNewLine
            komenda += "  						 WHEN DKB_PodmiotTyp = 5 THEN (SELECT Urz_Akronim FROM cdn.Urzedy WHERE Urz_UrzId = DKB_PodmiotId) END AS Kontrahent,  " & vbNewLine
            komenda += " CDN.DokumentyKBView.DKB_Opis,  " & vbNewLine
            ' Every value other than 1, including NULL, is labelled 'Rozchod'.
            komenda += " CASE WHEN DKB_Kierunek = 1 THEN 'Przychod' ELSE 'Rozchod' END AS Kierunek,  " & vbNewLine
            komenda += " CDN.DokumentyKBView.DKB_TypDokumentuKB,  " & vbNewLine
            komenda += " CDN.DokumentyKBView.DKB_DKBID,  " & vbNewLine
            komenda += " CDN.DokumentyKBView.DKB_Numer AS NumerObcy,  " & vbNewLine
            ' The four Elixir columns are read by separate subqueries on BnkZdarzenia, keyed by
            ' DKB_DKBID, only when DKB_TypDokumentuKB = 1. Otherwise each column is ''.
            komenda += " CASE WHEN DKB_TypDokumentuKB = 1 THEN (SELECT BZd_ElixirO1 FROM cdn.BnkZdarzenia WHERE BZd_BZdID = DKB_DKBID) ELSE '' END AS ElixirO1,  " & vbNewLine
            komenda += " CASE WHEN DKB_TypDokumentuKB = 1 THEN (SELECT BZd_ElixirO2 FROM cdn.BnkZdarzenia WHERE BZd_BZdID = DKB_DKBID) ELSE '' END AS ElixirO2,  " & vbNewLine
            komenda += " CASE WHEN DKB_TypDokumentuKB = 1 THEN (SELECT BZd_ElixirO3 FROM cdn.BnkZdarzenia WHERE BZd_BZdID = DKB_DKBID) ELSE '' END AS ElixirO3,  " & vbNewLine
            komenda += " CASE WHEN DKB_TypDokumentuKB = 1 THEN (SELECT BZd_ElixirO4 FROM cdn.BnkZdarzenia WHERE BZd_BZdID = DKB_DKBID) ELSE '' END AS ElixirO4  " & vbNewLine
            ' The join text after "--" is commented out, so only CDN.DokumentyKBView is in the
            ' FROM clause.
            komenda += " FROM CDN.DokumentyKBView --INNER JOIN CDN.SchematPlatnosci ON CDN.DokumentyKBView.DKB_PodmiotTyp = CDN.SchematPlatnosci.SPL_PodmiotTyp AND CDN.DokumentyKBView.DKB_PodmiotId = CDN.SchematPlatnosci.SPL_PodmiotID  " & vbNewLine
            komenda += " WHERE (CDN.DokumentyKBView.DKB_Rozliczono = 1) AND (CDN.DokumentyKBView.DKB_Rozliczono2 = 1) AND (CDN.DokumentyKBView.DKB_Stan > 0) AND (CDN.DokumentyKBView.DKB_DokumentTyp IN (1, 2))  " & vbNewLine


            Tabela_WykonajPolecenie(komenda, False, 0)

            ' As with the index and the function, this flag is written without checking the result
            ' of the CREATE VIEW.
            JK_Bibliotekax_4.JK_Rejestry.Rejestr_ZapiszPath("Aktualizacje tabel", "Aktualizacja tabeli JK_Rozliczenia_View [" & baza & "] " & My.Application.Info.Version.ToString, "Tak", False)
        End If

    End Sub

End Class
