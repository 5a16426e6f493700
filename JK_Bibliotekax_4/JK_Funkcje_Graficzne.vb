''' <summary>
''' Funkcje graficzne.
''' </summary>
Public Module JK_Funkcje_Graficzne

    ''' <summary>
    ''' Obrazek jako bajty PNG (z przezroczystoscia), np. do kolumny obrazkowej albo pola image w bazie.
    ''' </summary>
    Public Function JK_Image_To_Byte_Array(ByVal _Obrazek As Image) As Byte()
        If _Obrazek Is Nothing Then Return Nothing
        Using ms As New IO.MemoryStream
            _Obrazek.Save(ms, Imaging.ImageFormat.Png)
            Return ms.ToArray
        End Using
    End Function

End Module
