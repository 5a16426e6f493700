' Clears stored settlements and builds the row filters for the statement positions grid and the
' documents grid on the form. Clearing picks a database from the multi-company combo box or the
' current connection, deletes every row of dbo.JK_Import_Wyciagow there, then resets Pole_Image_01
' on each MT940 position and refreshes the positions grid. Changing a cell in the statement list
' rebuilds the positions filter from the checked statements' Guids. Ustaw_Dokumenty filters
' documents by the first selected position, and its callers skip it while _load is True.
Imports System.Data.SqlClient
Imports JK_Bibliotekax_4
Imports JK_Bibliotekax_4.Form_Pusta_Module
Imports JK_Bibliotekax_4.JKDGV_Class

Partial Public Class Form1
    Inherits JK_Bibliotekax_4.Form_Pusta

    Private Sub Button_Usun_Rozliczenia_Click(sender As Object, e As EventArgs) Handles Button_Usun_Rozliczenia.Click
        TS_ProgressBar.Visible = True
        TextBox_Kontrahent.Text = ""
        ' The form is disabled and DoEvents lets the progress bar paint first; the Finally block
        ' restores both even if the SQL work throws.
        Enabled = False
        Application.DoEvents()
        Try
        Dim BazaDanych = ComboBox_Bazy_Wielofirmowosc.Text
        ' Combo text with a semicolon supplies the database as its second part; otherwise the
        ' Initial Catalog value is cut out of Connection_Baza, e.g. "...;Initial Catalog=ABC;User
        ' id=u" gives "ABC;User id=u", then "ABC".
        If BazaDanych.Split(";").Length > 1 Then
            BazaDanych = BazaDanych.Split(";")(1)
        Else
            BazaDanych = Mid(Connection_Baza.ConnectionString, InStr(Connection_Baza.ConnectionString, "Initial Catalog=")).Replace("Initial Catalog=", "")
            BazaDanych = BazaDanych.Split(";")(0)
        End If
        Dim ConnectionString As String = "Data Source=" & _Serwer & ";Initial Catalog=" & BazaDanych & ";" & IIf(_Serwer_Integrated_Security, "Integrated Security=True", "user id=" & _Serwer_User & ";password=" & _Serwer_Haslo).ToString & ";Connection Timeout=" & _Serwer_SQL_CommandTimeout
        Using cn_rozliczono As New SqlConnection(ConnectionString)
            cn_rozliczono.Open()
            Dim SqlString As String

            ' The delete has no WHERE clause, so every row of the table is removed.
            SqlString = " delete from dbo.JK_Import_Wyciagow "
            Dim sqlCommand As New SqlCommand(SqlString, cn_rozliczono)
            sqlCommand.ExecuteScalar()
            Button_Rozlicz.Text = "Zaplanuj rozliczenie"
            ' Each element is read out, changed and written back to the list, so the list holds
            ' the reset image value.
            For i As Integer = 0 To JK_Formaty_Bankowe.Dokumenty_MT940_Wyciagi_Pozycje.Count - 1
                Dim pozycja As JK_Bibliotekax_4.JK_Struktury.JK_MT940_Wyciagi_Class.JK_MT940_Pozycja_Element = JK_Formaty_Bankowe.Dokumenty_MT940_Wyciagi_Pozycje(i)
                pozycja.Pole_Image_01 = pImageByteArray_Puste
                JK_Formaty_Bankowe.Dokumenty_MT940_Wyciagi_Pozycje(i) = pozycja
            Next
            JKDGV_Pozycje.Odswiez_DGV(True, JK_Formaty_Bankowe.Dokumenty_MT940_Wyciagi_Pozycje, False)
        End Using
        Finally
        TS_ProgressBar.Visible = False
        Enabled = True
        Application.DoEvents()
        End Try
    End Sub

    Private Sub Filtruj_Pozycje()
        Dim DataGridView_Dictionary = JKDGV_Lista_Wyciagow.GetChecked_Dictionary
        JKDGV_Pozycje.DataSource_Where = ""
        For Each row_pozycja In DataGridView_Dictionary
            ' Each checked statement adds one "or" clause; with two checked the filter becomes " 1
            ' = 0  or ...='g1'  or ...='g2' ".
            JKDGV_Pozycje.DataSource_Where += " or CONVERT( [Guid_Wyciag] , 'System.String' ) = '" & DGV_Lista_Wyciagow.Rows(row_pozycja.Key).Cells("Guid").Value.ToString & "' "
        Next
        ' The leading " 1 = 0 " gives the chain of "or" clauses a valid start; with nothing
        ' checked the filter stays empty.
        If JKDGV_Pozycje.DataSource_Where.Trim <> "" Then
            JKDGV_Pozycje.DataSource_Where = " 1 = 0 " & JKDGV_Pozycje.DataSource_Where
        End If
        JKDGV_Pozycje.Odswiez_DGV(False, JK_Formaty_Bankowe.Dokumenty_MT940_Wyciagi_Pozycje, False)
    End Sub

    Private Sub Button_Filtruj_Pozycje_EnabledChanged(sender As Object, e As EventArgs) Handles Button_Filtruj_Pozycje.EnabledChanged
    End Sub

    Private Sub DGV_Lista_Wyciagow_CellValueChanged(sender As Object, e As DataGridViewCellEventArgs) Handles DGV_Lista_Wyciagow.CellValueChanged
        Filtruj_Pozycje()
    End Sub

#Region "Dokumenty do rozliczenia"

    Private Sub Ustaw_Dokumenty()
        TSL_Status_Ustaw_IkoneTekst(Me, My.Resources.Resources.STOPY_16x16, "Wczytywanie dokumentów do rozliczeń z Optimy...", False, False)

        Dim pSqlString As String

        If DGV_Pozycje.SelectedCells.Count > 0 Then

            ' Keeps documents from the first day of the month N months back, where N is the
            ' numeric control's value.
            pSqlString = " DataDok >= '" & Format(Now.AddMonths((-1 * NumericUpDown_IleCofnacMiesiecy.Value)), "yyyy-MM-01") & "' "
            ' Single quotes in the cell values are doubled so they stay inside the SQL string
            ' literals.
            pSqlString = pSqlString & " and Kierunek = '" & (DGV_Pozycje.Rows(DGV_Pozycje.SelectedCells(0).RowIndex).Cells("Kierunek").Value & "").Replace("'", "''") & "' "
            pSqlString = pSqlString & " and  Rachunek like ('%" & (DGV_Pozycje.Rows(DGV_Pozycje.SelectedCells(0).RowIndex).Cells("Rachunek_Klienta").Value & "").Replace("'", "''") & "%') "
            If CheckBox_Pokaz_All.Checked = False Then
                Dim Guid = DGV_Pozycje.Rows(DGV_Pozycje.SelectedCells(0).RowIndex).Cells("Guid").Value.ToString
                ' Without "show all", only documents linked to this position or to no position are
                ' listed.
                pSqlString = pSqlString & " and (JK_Import_Wyciagow_Pozycja_Guid = '" & Guid & "' or (JK_Import_Wyciagow_Pozycja_Guid IS NULL) ) "
            End If

            JKDGV_Dokumenty.DataSource_Where = pSqlString
        Else
            ' With no selected cell the always-false condition leaves the documents grid empty.
            JKDGV_Dokumenty.DataSource_Where = " 1=0 "
        End If

        JKDGV_Dokumenty.Odswiez_DGV(False, JK_Formaty_Bankowe.Dokumenty_MT940_Wyciagi, False)

        If DGV_Dokumenty.RowCount > 0 Then
            ' The contractor box shows the first document's contractor, or nothing when no
            ' document matches.
            TextBox_Kontrahent.Text = DGV_Dokumenty.Rows(0).Cells("Kontrahent").Value & ""
        Else
            TextBox_Kontrahent.Text = ""
        End If

        TSL_Status_Ustaw_IkoneTekst(Me, My.Resources.Resources.Puste_16x16, "", False, False)
    End Sub

    Private Sub CheckBox_Pokaz_All_CheckedChanged(sender As Object, e As EventArgs) Handles CheckBox_Pokaz_All.CheckedChanged
        ' Changes made while the form is loading do not trigger a reload.
        If _load = True Then Exit Sub

        Ustaw_Dokumenty()
    End Sub

    Private Sub NumericUpDown_IleCofnacMiesiecy_ValueChanged(sender As Object, e As EventArgs) Handles NumericUpDown_IleCofnacMiesiecy.ValueChanged
        If _load = True Then Exit Sub

        ' The new month count is saved under "Szukaj miesięcy wstecz" before the documents are
        ' reloaded with it.
        JK_Rejestry.Rejestr_Zapisz("Szukaj miesięcy wstecz", "" & NumericUpDown_IleCofnacMiesiecy.Value, False)
        Ustaw_Dokumenty()
    End Sub


#Region "Bazy wielofirmowosc"
    Private Sub ComboBox_Bazy_Wielofirmowosc_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ComboBox_Bazy_Wielofirmowosc.SelectedIndexChanged
    End Sub

#End Region

#End Region

End Class
