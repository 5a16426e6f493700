''' <summary>
''' Logowanie do firmy systemu ERP przez jego obiekty COM (CDNBase.Application), wiązane późno.
''' Operator i jego hasło są w kluczu programu w rejestrze: Operator, Haslo_Operatora.
''' </summary>
Public Module JK_Module_Optima

    Public JK_OPT_Login As Object
    Public JK_OPT_Sesja As Object

    ''' <summary>
    ''' Loguje operatora do firmy wybranej w _ComboBox (SelectedItem.key) przez _Aplikacja. Login trafia do
    ''' _Login i JK_OPT_Login, a przy _Sesja także nowa sesja do JK_OPT_Sesja. Błąd logowania trafia do okna
    ''' stanu (i komunikatu, gdy _Pokaz_Blad), a wynik to False. _Moduly to moduły programu; bez licencji
    ''' nie są sprawdzane. _Form - formatka, na której pasku stanu widać logowanie.
    ''' </summary>
    Public Function JK_CDN_Logowanie_OPT(ByVal _Moduly As String, ByVal _ComboBox As ComboBox, ByVal _Aplikacja As Object,
                                         ByRef _Login As Object, Optional ByVal _Pokaz_Blad As Boolean = False,
                                         Optional ByVal _Form As Form_Pusta = Nothing, Optional ByVal _Sesja As Boolean = False) As Boolean
        Dim _Firma As String = ""
        Try
            _Firma = _ComboBox.SelectedItem.key
            If _Form IsNot Nothing Then Form_Pusta_Module.TSL_Status_Ustaw_IkoneTekst(_Form, Nothing, "Logowanie do firmy " & _Firma & "...")
            _Login = _Aplikacja.Login(JK_Rejestry.Rejestr_Odczytaj_DopiszJakNieMa("Operator", "ADMIN").ToString,
                                      JK_Rejestry.Rejestr_Odczytaj_DopiszJakNieMa("Haslo_Operatora", "").ToString, _Firma)
            JK_OPT_Login = _Login
            If _Sesja Then JK_OPT_Sesja = _Login.CreateSession
            Return True
        Catch ex As Exception
            Dim _Opis As String = "#CBłąd logowania do firmy " & _Firma & "!" & vbNewLine & ex.Message
            If ex.InnerException IsNot Nothing Then _Opis &= vbNewLine & ex.InnerException.Message
            Module_Form_Status.Form_Status_Dodaj_Opis(_Opis)
            If _Pokaz_Blad Then Module_Komunikat.JK_Komunikat(, , "Błąd", _Opis.Substring(2))
            Return False
        End Try
    End Function

    ''' <summary>Kończy zalogowanie: zwalnia sesję i login (JK_OPT_Login albo podany _Login).</summary>
    Public Sub Wylogowanie(Optional ByRef _Login As Object = Nothing, Optional ByVal _Pokaz_Blad As Boolean = False)
        JK_OPT_Sesja = Nothing
        JK_OPT_Login = Nothing
        _Login = Nothing
    End Sub

End Module
