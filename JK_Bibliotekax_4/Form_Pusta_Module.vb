Public Module Form_Pusta_Module

    ''' <summary>
    ''' Ustawia ikonę i tekst etykiety stanu formatki. _Pogrubienie wyróżnia tekst pogrubioną czcionką,
    ''' _DoEvents obsługuje czekające komunikaty okien, żeby zmiana była od razu widoczna.
    ''' </summary>
    Public Sub TSL_Status_Ustaw_IkoneTekst(ByVal _Form As Form_Pusta, ByVal _Ikona As Image, ByVal _Tekst As String,
                                           Optional ByVal _Pogrubienie As Boolean = False, Optional ByVal _DoEvents As Boolean = False)
        With _Form.TSL_Status
            .Image = _Ikona
            .Text = _Tekst
            If .Font.Bold <> _Pogrubienie Then .Font = New Font(.Font, If(_Pogrubienie, FontStyle.Bold, FontStyle.Regular))
            .Visible = True
        End With
        _Form.SS_Dolny.Refresh()
        If _DoEvents Then Application.DoEvents()
    End Sub

End Module
