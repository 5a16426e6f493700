' Stands in for the ERP's COM library OP_KASBOLib (cash and bank: accounts, reports, records,
' events, settlements). New reports, records and settlements are stored by Session.Save in the
' company database's CDN tables, where the program's own SQL finds them.
Imports System.Data.SqlClient
Imports CDNBase

Namespace OP_KASBOLib

    ''' <summary>A company bank account (CDN.BnkRachunki).</summary>
    Public Class RachunekClass
        Friend ID As Integer
    End Class

    ''' <summary>A cash/bank report (CDN.BnkRaporty). ID and Name are set by Save.</summary>
    Public Class RaportKBClass
        Implements IZapisywany
        Friend Sesja As Session
        Public Rachunek As RachunekClass
        Public DataOtw As Date
        Public DataZam As Date
        Public NumerObcy As String
        Public Zamkniety As Integer
        Public ID As Integer
        Public Name As String

        ''' <summary>The report's records; AddNew gives a record of this report.</summary>
        Public ReadOnly Property ZapisyKB As Kolekcja
            Get
                Return New Kolekcja(Sesja, "BnkZapisy", "BZp_BZpID", AddressOf ZapisKB.Wczytaj,
                                    Function() New ZapisKBClass With {.Raport = Me}, "BZp_BRpID = " & ID)
            End Get
        End Property

        ' Reports are numbered per account: RKB/<n>/<year of the opening date>.
        Friend Sub Zapisz(pol As SqlConnection) Implements IZapisywany.Zapisz
            Dim pom_Nr As Integer = Wykonaj(pol, "SELECT COALESCE(MAX(BRp_NumerNr), 0) + 1 FROM CDN.BnkRaporty WHERE BRp_BRaID = @p0", Rachunek.ID)
            Name = "RKB/" & pom_Nr & "/" & DataOtw.Year
            ID = Wykonaj(pol, "INSERT INTO CDN.BnkRaporty (BRp_BRaID, BRp_NumerNr, BRp_NumerPelny, BRp_NumerObcy, BRp_DataOtw, BRp_DataZam, BRp_Zamkniety) " &
                         "VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6); SELECT SCOPE_IDENTITY()",
                         Rachunek.ID, pom_Nr, Name, NumerObcy & "", DataOtw, DataZam, Zamkniety)
        End Sub
    End Class

    ''' <summary>
    ''' A record of a report (CDN.BnkZapisy). Podmiot is a customer (CDNHeal.Kontrahent) or an
    ''' employment (CDNPrac.PracEtat); Kierunek 1 is a receipt, anything else a payment (-1).
    ''' </summary>
    Public Class ZapisKB
        Implements IZapisywany
        Friend Raport As RaportKBClass
        Friend ID As Integer
        Friend KwotaRoz As Decimal
        Public Rachunek As RachunekClass
        Public DefinicjaDokumentu As CDNHeal.DefinicjaDokumentuClass
        Public DataDok As Date
        Public IBAN As Integer = 1
        Public Podmiot As Object
        Public RachunekNr As String
        Public PodTypZrodla As Integer
        Public Opis As String
        Public Kierunek As Integer
        Public KwotaKierunkowa As Decimal
        Public ImportWierszID As String
        Public NumerPelny As String

        Friend Shared Function Wczytaj(w As DataRow) As Object
            Return New ZapisKBClass With {.ID = w("BZp_BZpID"), .NumerPelny = w("BZp_NumerPelny") & "", .Kierunek = w("BZp_Kierunek"),
                                          .KwotaKierunkowa = w("BZp_Kwota"), .KwotaRoz = w("BZp_KwotaRoz")}
        End Function

        ' Records are numbered per definition: <symbol>/<n>/<year of the date>.
        Friend Sub Zapisz(pol As SqlConnection) Implements IZapisywany.Zapisz
            Dim pom_PodmiotTyp As Integer = 0, pom_PodmiotID As Integer = 0
            If TypeOf Podmiot Is CDNHeal.Kontrahent Then
                pom_PodmiotTyp = 1 : pom_PodmiotID = DirectCast(Podmiot, CDNHeal.Kontrahent).ID
            ElseIf TypeOf Podmiot Is CDNPrac.PracEtat Then
                pom_PodmiotTyp = 3 : pom_PodmiotID = DirectCast(Podmiot, CDNPrac.PracEtat).ID
            End If
            Dim pom_Nr As Integer = Wykonaj(pol, "SELECT COALESCE(MAX(BZp_NumerNr), 0) + 1 FROM CDN.BnkZapisy WHERE BZp_DDfID = @p0", DefinicjaDokumentu.ID)
            NumerPelny = DefinicjaDokumentu.Symbol & "/" & pom_Nr & "/" & DataDok.Year
            ID = Wykonaj(pol, "INSERT INTO CDN.BnkZapisy (BZp_BRpID, BZp_BRaID, BZp_DDfID, BZp_NumerNr, BZp_NumerPelny, BZp_DataDok, BZp_Kierunek, BZp_Kwota, " &
                         "BZp_PodmiotTyp, BZp_PodmiotID, BZp_RachunekNr, BZp_IBAN, BZp_Opis, BZp_ImportRowId) " &
                         "VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9, @p10, @p11, @p12, @p13); SELECT SCOPE_IDENTITY()",
                         Raport.ID, Rachunek.ID, DefinicjaDokumentu.ID, pom_Nr, NumerPelny, DataDok, If(Kierunek = 1, 1, -1), KwotaKierunkowa,
                         pom_PodmiotTyp, pom_PodmiotID, RachunekNr & "", IBAN, Opis & "", ImportWierszID)
        End Sub
    End Class

    Public Class ZapisKBClass
        Inherits ZapisKB
    End Class

    ''' <summary>A bank event (CDN.BnkZdarzenia): the payment due of a document.</summary>
    Public Class ZdarzenieKBClass
        Friend ID As Integer
        Friend Kwota As Decimal
        Friend KwotaRoz As Decimal
        Public NumerPelny As String
    End Class

    ''' <summary>A settlement of a record with an event (CDN.BnkRozRelacje).</summary>
    Public Class RozliczenieKBClass
        Implements IZapisywany
        Private Zapis As ZapisKB
        Private Zdarzenie As ZdarzenieKBClass
        Private Typ As Integer

        Public Sub UstawDokumentyKB(pom_Zapis As ZapisKB, pom_Zdarzenie As ZdarzenieKBClass, pom_Typ As Integer)
            Zapis = pom_Zapis : Zdarzenie = pom_Zdarzenie : Typ = pom_Typ
        End Sub

        ' Settles what both still have open. An event with nothing left open becomes settled (2)
        ' and so leaves the unsettled documents of CDN.DokumentyKBView.
        Friend Sub Zapisz(pol As SqlConnection) Implements IZapisywany.Zapisz
            Dim pom_Kwota As Decimal = Math.Min(Zapis.KwotaKierunkowa - Zapis.KwotaRoz, Zdarzenie.Kwota - Zdarzenie.KwotaRoz)
            If pom_Kwota <= 0 Then Throw New Exception("Brak kwoty do rozliczenia (" & Zapis.NumerPelny & " z " & Zdarzenie.NumerPelny & ")")
            Wykonaj(pol, "INSERT INTO CDN.BnkRozRelacje (BRR_BZpID, BRR_BZdID, BRR_Kwota, BRR_Typ) VALUES (@p0, @p1, @p2, @p3)", Zapis.ID, Zdarzenie.ID, pom_Kwota, Typ)
            Wykonaj(pol, "UPDATE CDN.BnkZapisy SET BZp_KwotaRoz = @p0 WHERE BZp_BZpID = @p1", Zapis.KwotaRoz + pom_Kwota, Zapis.ID)
            Wykonaj(pol, "UPDATE CDN.BnkZdarzenia SET BZd_KwotaRoz = @p0, BZd_Rozliczono = @p1 WHERE BZd_BZdID = @p2",
                    Zdarzenie.KwotaRoz + pom_Kwota, If(Zdarzenie.KwotaRoz + pom_Kwota >= Zdarzenie.Kwota, 2, 1), Zdarzenie.ID)
        End Sub
    End Class

End Namespace
