' Stands in for the ERP's COM library CDNHeal (document definitions, customers): plain objects
' read from the company database's CDN tables by the CDNBase stand-in.

Namespace CDNHeal

    ''' <summary>A document definition (CDN.DokDefinicje), e.g. BP or BW.</summary>
    Public Class DefinicjaDokumentuClass
        Friend ID As Integer
        Friend Symbol As String
    End Class

    ''' <summary>A customer (CDN.Kontrahenci), party type 1 of a record.</summary>
    Public Class Kontrahent
        Friend ID As Integer
        Public Akronim As String
        Public Nazwa1 As String
    End Class

End Namespace
