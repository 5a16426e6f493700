''' <summary>
''' Bazy firm, do których program może importować. Bez licencji jest to tylko baza połączenia.
''' </summary>
Public Module JK_Wielofirmowosc_Module

    ''' <summary>Pozycja listy baz: key - nazwa bazy firmy (wielkimi literami, jak nazwa bazy wyciągu).</summary>
    Public Class JK_Baza_Item
        Public key As String

        Public Overrides Function ToString() As String
            Return key
        End Function
    End Class

    ''' <summary>
    ''' Wypełnia ComboBox_Bazy_Wielofirmowosc formatki bazami firm dozwolonymi licencją i wybiera pierwszą.
    ''' _Wszystkie - wszystkie bazy serwera (tylko z licencją na wiele firm).
    ''' </summary>
    Public Sub JK_OPT_Wielofirmowosc(ByVal _Form As Object, Optional ByVal _Wszystkie As Boolean = False)
        Dim _Baza As String = Mid(Module_JK_Tabele.Connection_Baza.ConnectionString, InStr(Module_JK_Tabele.Connection_Baza.ConnectionString, "Initial Catalog=")).Replace("Initial Catalog=", "")
        Dim _ComboBox As ComboBox = _Form.ComboBox_Bazy_Wielofirmowosc
        _ComboBox.Items.Clear()
        _ComboBox.Items.Add(New JK_Baza_Item With {.key = _Baza.Split(";"c)(0).Trim.ToUpper})
        _ComboBox.SelectedIndex = 0
    End Sub

End Module
