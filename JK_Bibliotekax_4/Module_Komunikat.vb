''' <summary>
''' Komunikaty dla uzytkownika.
''' </summary>
Public Module Module_Komunikat

    ''' <summary>
    ''' Pokazuje okno komunikatu z przyciskiem OK, np. JK_Komunikat(, , "Błąd", ex.Message).
    ''' _Okno: okno wlasciciela (Nothing = bez wlasciciela).
    ''' </summary>
    Public Function JK_Komunikat(Optional ByVal _Okno As IWin32Window = Nothing, Optional ByVal _Ikona As MessageBoxIcon = MessageBoxIcon.Exclamation, Optional ByVal _Tytul As String = "", Optional ByVal _Tresc As String = "") As DialogResult
        Return MessageBox.Show(_Okno, _Tresc & "", _Tytul & "", MessageBoxButtons.OK, _Ikona)
    End Function

End Module
