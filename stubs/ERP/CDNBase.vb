' Stands in for the ERP's COM library CDNBase (login, sessions, object collections). The ERP
' itself cannot be had here: this plain stand-in keeps what it is given in the company
' database's CDN tables through System.Data.SqlClient.
Imports System.Data.SqlClient

Namespace CDNBase

    ''' <summary>
    ''' The ERP program. Its company databases are reached through the ERP_STANDIN_CONNECTION
    ''' setting (a connection string without Initial Catalog).
    ''' </summary>
    Public Class Application

        ''' <summary>
        ''' Logs the operator in to the company database Firma (its Initial Catalog). Throws when
        ''' that database cannot be opened.
        ''' </summary>
        Public Function Login(Nazwa_Operatora As String, Haslo As String, Firma As String) As Login
            Dim pom_Polaczenie As String = Environment.GetEnvironmentVariable("ERP_STANDIN_CONNECTION") & ";Initial Catalog=" & Firma
            Using pol As New SqlConnection(pom_Polaczenie)
                pol.Open()
            End Using
            Return New Login With {.Polaczenie = pom_Polaczenie}
        End Function

    End Class

    ''' <summary>A logged-in operator of one company database.</summary>
    Public Class Login
        Friend Polaczenie As String

        Public Function CreateSession() As Session
            Return New Session With {.Polaczenie = Polaczenie}
        End Function
    End Class

    ''' <summary>An object that Session.Save stores.</summary>
    Friend Interface IZapisywany
        Sub Zapisz(pol As SqlConnection)
    End Interface

    ''' <summary>
    ''' A unit of work: objects made by AddNew in this session are stored, in the order they were
    ''' added, by Save.
    ''' </summary>
    Public Class Session
        Friend Polaczenie As String
        Friend Nowe As New List(Of IZapisywany)

        ''' <summary>The collection that the ERP names Nazwa, e.g. "CDN.Kontrahenci".</summary>
        Public Function CreateObject(Nazwa As String) As Object
            Select Case Nazwa
                Case "CDN.Rachunki"
                    Return New Kolekcja(Me, "BnkRachunki", "BRa_BRaID", Function(w) New OP_KASBOLib.RachunekClass With {.ID = w("BRa_BRaID")})
                Case "CDN.RaportyKB"
                    Return New Kolekcja(Me, "BnkRaporty", "BRp_BRpID",
                        Function(w) New OP_KASBOLib.RaportKBClass With {.Sesja = Me, .ID = w("BRp_BRpID"), .Name = w("BRp_NumerPelny") & "",
                            .NumerObcy = w("BRp_NumerObcy") & "", .DataOtw = w("BRp_DataOtw"), .DataZam = w("BRp_DataZam"),
                            .Zamkniety = w("BRp_Zamkniety"), .Rachunek = New OP_KASBOLib.RachunekClass With {.ID = w("BRp_BRaID")}},
                        Function() New OP_KASBOLib.RaportKBClass With {.Sesja = Me})
                Case "CDN.ZapisyKB"
                    Return New Kolekcja(Me, "BnkZapisy", "BZp_BZpID", AddressOf OP_KASBOLib.ZapisKB.Wczytaj)
                Case "CDN.ZdarzeniaKB"
                    Return New Kolekcja(Me, "BnkZdarzenia", "BZd_BZdID",
                        Function(w) New OP_KASBOLib.ZdarzenieKBClass With {.ID = w("BZd_BZdID"), .NumerPelny = w("BZd_NumerPelny") & "",
                            .Kwota = w("BZd_Kwota"), .KwotaRoz = w("BZd_KwotaRoz")})
                Case "CDN.RozliczeniaKB"
                    Return New Kolekcja(Me, "BnkRozRelacje", "BRR_BRRID", Nothing, Function() New OP_KASBOLib.RozliczenieKBClass)
                Case "CDN.DefinicjeDokumentow"
                    Return New Kolekcja(Me, "DokDefinicje", "DDf_DDfID", Function(w) New CDNHeal.DefinicjaDokumentuClass With {.ID = w("DDf_DDfID"), .Symbol = w("DDf_Symbol") & ""})
                Case "CDN.Kontrahenci"
                    Return New Kolekcja(Me, "Kontrahenci", "Knt_KntID",
                        Function(w) New CDNHeal.Kontrahent With {.ID = w("Knt_KntID"), .Akronim = w("Knt_Kod") & "", .Nazwa1 = w("Knt_Nazwa1") & ""})
                Case "CDN.Pracownicy"
                    Return New Kolekcja(Me, "Pracownicy", "Pra_PraId", Function(w) New CDNPrac.Pracownik With {.Sesja = Me, .ID = w("Pra_PraId")})
            End Select
            Throw New ArgumentException("Nieznany obiekt: " & Nazwa)
        End Function

        ''' <summary>Stores the objects added in this session.</summary>
        Public Sub Save()
            Using pol As New SqlConnection(Polaczenie)
                pol.Open()
                Do While Nowe.Count > 0
                    Nowe(0).Zapisz(pol)
                    Nowe.RemoveAt(0)
                Loop
            End Using
        End Sub
    End Class

    ''' <summary>
    ''' The rows of one CDN table (narrowed by Warunek) as ERP objects.
    ''' </summary>
    Public Class Kolekcja
        Friend Sesja As Session
        Friend Tabela As String
        Friend Klucz As String
        Friend Wczytaj As Func(Of DataRow, Object)
        Friend Nowy As Func(Of Object)
        Friend Warunek As String

        Friend Sub New(pom_Sesja As Session, pom_Tabela As String, pom_Klucz As String, pom_Wczytaj As Func(Of DataRow, Object),
                       Optional pom_Nowy As Func(Of Object) = Nothing, Optional pom_Warunek As String = "1 = 1")
            Sesja = pom_Sesja : Tabela = pom_Tabela : Klucz = pom_Klucz : Wczytaj = pom_Wczytaj : Nowy = pom_Nowy : Warunek = pom_Warunek
        End Sub

        ''' <summary>
        ''' The first row (by key) that the SQL condition Filtr selects. Throws when none does.
        ''' </summary>
        Public Function Item(Filtr As String) As Object
            Dim pom_Tabela As New DataTable
            Using pol As New SqlConnection(Sesja.Polaczenie)
                Using da As New SqlDataAdapter("SELECT * FROM CDN." & Tabela & " WHERE (" & Warunek & ") AND (" & Filtr & ") ORDER BY " & Klucz, pol)
                    da.Fill(pom_Tabela)
                End Using
            End Using
            If pom_Tabela.Rows.Count = 0 Then Throw New Exception("Brak obiektu spełniającego warunek: " & Filtr)
            Return Wczytaj(pom_Tabela.Rows(0))
        End Function

        ''' <summary>A new object, stored by the session's next Save.</summary>
        Public Function AddNew() As Object
            Dim pom_Obiekt As Object = Nowy()
            Sesja.Nowe.Add(DirectCast(pom_Obiekt, IZapisywany))
            Return pom_Obiekt
        End Function
    End Class

    ''' <summary>Runs one parameterised statement (parameters @p0, @p1, ...); gives its first value.</summary>
    Friend Module Baza
        Friend Function Wykonaj(pol As SqlConnection, Polecenie As String, ParamArray Parametry() As Object) As Object
            Using kom As New SqlCommand(Polecenie, pol)
                For i As Integer = 0 To Parametry.Length - 1
                    kom.Parameters.AddWithValue("@p" & i, If(Parametry(i), DBNull.Value))
                Next
                Return kom.ExecuteScalar()
            End Using
        End Function
    End Module

End Namespace
