''' <summary>
''' Ustawienia wspólne programów: parametry dodatkowe w rejestrze, podpowiedzi kontrolek na pasku stanu,
''' współpraca z systemem ERP i sprawdzanie wersji.
''' </summary>
Public Module JK_Module1

    Public _Wspolpraca_Z_Optima As Boolean = False
    Public _Sprawdzac_Wersje As Boolean = True

    Public MyApp_Par_Dodatkowe As New JK_Parametry_Dodatkowe

    ''' <summary>
    ''' Parametry dodatkowe programu: każdy ma nazwę, wartość domyślną i grupę ustawień.
    ''' </summary>
    Public Class JK_Parametry_Dodatkowe

        ''' <summary>
        ''' Rejestruje parametr i zapisuje jego wartość domyślną w kluczu programu w rejestrze,
        ''' gdy jeszcze jej tam nie ma (później czyta go Rejestr_Odczytaj(_Nazwa)). _Grupa to grupa ustawień w opcjach.
        ''' </summary>
        Public Sub AddNew(ByVal _Nazwa As String, ByVal _Domyslnie As String, ByVal _Grupa As String)
            JK_Rejestry.Rejestr_Odczytaj_DopiszJakNieMa(_Nazwa, _Domyslnie)
        End Sub

    End Class

    ''' <summary>
    ''' Po najechaniu myszą na kontrolkę formatki (także zagnieżdżoną) jej podpowiedź (ToolTip) pokazuje się
    ''' na pasku stanu; po zjechaniu znika.
    ''' </summary>
    Public Sub JK_Dodaj_Handler_MouseEnter_Leave(ByVal _Form As Form_Pusta)
        Dim _Podpowiedzi As New List(Of ToolTip)
        For Each _Pole In _Form.GetType.GetFields(Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.NonPublic)
            If _Pole.FieldType Is GetType(ToolTip) AndAlso _Pole.GetValue(_Form) IsNot Nothing Then _Podpowiedzi.Add(_Pole.GetValue(_Form))
        Next
        Dodaj_Handler(_Form, _Form.Controls, _Podpowiedzi)
    End Sub

    Private Sub Dodaj_Handler(ByVal _Form As Form_Pusta, ByVal _Kontrolki As Control.ControlCollection, ByVal _Podpowiedzi As List(Of ToolTip))
        For Each _Kontrolka As Control In _Kontrolki
            Dim _Tekst As String = ""
            For Each _ToolTip In _Podpowiedzi
                If _ToolTip.GetToolTip(_Kontrolka) <> "" Then _Tekst = _ToolTip.GetToolTip(_Kontrolka)
            Next
            If _Tekst <> "" Then
                AddHandler _Kontrolka.MouseEnter, Sub() _Form.TSL_Status.Text = _Tekst
                AddHandler _Kontrolka.MouseLeave, Sub()
                                                      If _Form.TSL_Status.Text = _Tekst Then _Form.TSL_Status.Text = ""
                                                  End Sub
            End If
            Dodaj_Handler(_Form, _Kontrolka.Controls, _Podpowiedzi)
        Next
    End Sub

End Module
