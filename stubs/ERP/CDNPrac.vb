' Stands in for the ERP's COM library CDNPrac (employees and their employment history): plain
' objects read from the company database's CDN tables by the CDNBase stand-in.

Namespace CDNPrac

    ''' <summary>An employee (CDN.Pracownicy).</summary>
    Public Class Pracownik
        Friend ID As Integer
        Friend Sesja As CDNBase.Session

        ''' <summary>The employee's employment history (CDN.PracEtaty).</summary>
        Public ReadOnly Property Historia As CDNBase.Kolekcja
            Get
                Return New CDNBase.Kolekcja(Sesja, "PracEtaty", "PRE_PreId",
                    Function(w) New PracEtat With {.ID = w("PRE_PreId"), .Akronim = w("PRE_Kod") & "", .Nazwa1 = w("PRE_Nazwisko") & " " & w("PRE_Imie1")},
                    Nothing, "PRE_PraId = " & ID)
            End Get
        End Property
    End Class

    ''' <summary>One employment of an employee, party type 3 of a record (by PRE_PreId).</summary>
    Public Class PracEtat
        Friend ID As Integer
        Public Akronim As String
        Public Nazwa1 As String
    End Class

End Namespace
