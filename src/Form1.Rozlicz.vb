' Plans or cancels the settlement of one bank statement item against one document. The item is an
' MT940 entry identified by its Guid. The link is stored in dbo.JK_Import_Wyciagow and mirrored in
' the document grid, the item grid and the shared list
' JK_Formaty_Bankowe.Dokumenty_MT940_Wyciagi_Pozycje. The button handler uses its own caption as
' the toggle state: each branch ends by switching the caption to the opposite action.
' Ustaw_Rozliczenie_Automat repeats only the planning path for a caller-supplied connection
' string, item index and document, and changes no grid.
Partial Public Class Form1
   Inherits JK_Bibliotekax_4.Form_Pusta

   Private Sub Button_Rozlicz_Click(sender As Object, e As EventArgs) Handles Button_Rozlicz.Click
      ' With a semicolon in the combo text, the part after the first semicolon is taken as the
      ' database name.
      Dim bazafirmowa As String = ComboBox_Bazy_Wielofirmowosc.Text
      If bazafirmowa.Split(";").Length > 1 Then
         bazafirmowa = bazafirmowa.Split(";")(1)
      Else

         ' Otherwise the catalog is cut out of the shared connection string, e.g. "Data
         ' Source=S;Initial Catalog=FirmaA;User ID=u" gives "Initial Catalog=FirmaA;User ID=u",
         ' then "FirmaA;User ID=u", then "FirmaA" after the split below.
         bazafirmowa = Mid(JK_Bibliotekax_4.Module_JK_Tabele.Connection_Baza.ConnectionString, InStr(JK_Bibliotekax_4.Module_JK_Tabele.Connection_Baza.ConnectionString, "Initial Catalog=")).Replace("Initial Catalog=", "")
         bazafirmowa = bazafirmowa.Split(";")(0)
      End If
      ' IIf returns Object, hence ToString; the server, credentials and timeout come from the
      ' shared module settings, only the catalog is chosen here.
      Dim conStr As String = "Data Source=" + JK_Bibliotekax_4.Module_JK_Tabele._Serwer + ";Initial Catalog=" + bazafirmowa + ";" + IIf(JK_Bibliotekax_4.Module_JK_Tabele._Serwer_Integrated_Security, "Integrated Security=True", "user id=" + JK_Bibliotekax_4.Module_JK_Tabele._Serwer_User + ";password=" + JK_Bibliotekax_4.Module_JK_Tabele._Serwer_Haslo).ToString + ";Connection Timeout=" + JK_Bibliotekax_4.Module_JK_Tabele._Serwer_SQL_CommandTimeout
      Using Con As New SqlClient.SqlConnection(conStr)
         Con.Open()
         Dim DokId As Integer
         Dim DokTyp As Integer
         ' Both grids must have at least one selected cell; SelectedCells(0) picks the row whose
         ' document and item are linked.
         DokTyp = CInt(DGV_Dokumenty.Rows(DGV_Dokumenty.SelectedCells(0).RowIndex).Cells("DokumentTyp").Value)
         DokId = CInt(DGV_Dokumenty.Rows(DGV_Dokumenty.SelectedCells(0).RowIndex).Cells("DokumentID").Value)
         Dim PozGuid As String = DGV_Pozycje.Rows(DGV_Pozycje.SelectedCells(0).RowIndex).Cells("Guid").Value.ToString
         Dim sq As String
         ' The caption is the only state telling which action to perform.
         If Button_Rozlicz.Text = "Usuń zaplanowane rozliczenie" Then
            ' usuwam rozliczenie
            sq = " delete from dbo.JK_Import_Wyciagow where JK_Import_Wyciagow_DokTyp = " & DokTyp & " and JK_Import_Wyciagow_DokId = " & DokId & " and JK_Import_Wyciagow_Pozycja_Guid = @guid  " + vbNewLine
            Dim scom As New SqlClient.SqlCommand(sq, Con)
            scom.Parameters.AddWithValue("@guid", PozGuid)
            scom.ExecuteScalar()
            DGV_Dokumenty.Rows(DGV_Dokumenty.SelectedCells(0).RowIndex).Cells("JK_Import_Wyciagow_Obrazek").Value = My.Resources.Puste_16x16
            DGV_Dokumenty.Rows(DGV_Dokumenty.SelectedCells(0).RowIndex).Cells("JK_Import_Wyciagow_Rozliczaj").Value = 0
            Button_Rozlicz.Text = "Zaplanuj rozliczenie"


            ' After the delete, checks whether the item is still linked to any document; the item
            ' icon is cleared only when no link remains.
            Dim DT As DataTable = JK_Bibliotekax_4.Module_JK_Tabele.Tabela_Select(" top (1) JK_Import_Wyciagow_Pozycja_Guid", "dbo.JK_Import_Wyciagow", "JK_Import_Wyciagow_Pozycja_Guid = '" & PozGuid & "' ", "", False, 0)

            If DT.Rows.Count = 0 Then
               ' posatowiono usnąć rozliczenie ( i nie bylo juz wczesniej rozliczone inne )

               DGV_Pozycje.Rows(DGV_Pozycje.SelectedCells(0).RowIndex).Cells("Pole_Image_01").Value = My.Resources.Puste_16x16
               ' The element is read, changed and stored back at index i, so the change reaches
               ' the list even if the element is a value type; the first matching Guid wins.
               For i = 0 To JK_Formaty_Bankowe.Dokumenty_MT940_Wyciagi_Pozycje.Count - 1
                  Dim p = JK_Formaty_Bankowe.Dokumenty_MT940_Wyciagi_Pozycje(i)
                  If p.Guid.ToString = PozGuid Then
                     Dim pk As JK_Bibliotekax_4.JK_Struktury.JK_MT940_Wyciagi_Class.JK_MT940_Pozycja_Element = JK_Formaty_Bankowe.Dokumenty_MT940_Wyciagi_Pozycje(i)
                     pk.Pole_Image_01 = pImageByteArray_Puste
                     JK_Formaty_Bankowe.Dokumenty_MT940_Wyciagi_Pozycje(i) = pk
                     Exit For
                  End If
               Next
            End If
         Else
            ' Update-or-insert batch: an existing row for this document and item is set back to
            ' Rozliczaj = 1 with the icon, otherwise a new row is inserted. DokTyp and DokId are
            ' Integers, so they concatenate as plain numbers.
            sq = " if exists(SELECT JK_Import_Wyciagow_ID FROM dbo.JK_Import_Wyciagow where JK_Import_Wyciagow_DokTyp = " & DokTyp & " and JK_Import_Wyciagow_DokId = " & DokId & " and JK_Import_Wyciagow_Pozycja_Guid = @guid ) " + vbNewLine
            sq = sq & " update dbo.JK_Import_Wyciagow set JK_Import_Wyciagow_Rozliczaj = 1 , JK_Import_Wyciagow_Obrazek = @photo where JK_Import_Wyciagow_DokTyp = " & DokTyp & " and JK_Import_Wyciagow_DokId = " & DokId & " and JK_Import_Wyciagow_Pozycja_Guid = @guid " + vbNewLine
            sq = sq & " else " + vbNewLine
            sq = sq & " insert into dbo.JK_Import_Wyciagow (JK_Import_Wyciagow_Rozliczaj, JK_Import_Wyciagow_Obrazek, JK_Import_Wyciagow_DokTyp, JK_Import_Wyciagow_DokId, JK_Import_Wyciagow_Pozycja_Guid) values (1, @photo, " & DokTyp & ", " & DokId & ", @guid ) " + vbNewLine

            Dim scom As New SqlClient.SqlCommand(sq, Con)
            ' The icon bytes are stored in the row through an Image-typed parameter.
            Dim phot As New SqlClient.SqlParameter("@photo", SqlDbType.Image) With {.Value = pImageByteArray_Piorun}
            scom.Parameters.Add(phot)
            scom.Parameters.AddWithValue("@guid", PozGuid)
            scom.ExecuteScalar()
            ' Grids are updated only after the SQL succeeded; an exception above leaves them
            ' unchanged.
            DGV_Dokumenty.Rows(DGV_Dokumenty.SelectedCells(0).RowIndex).Cells("JK_Import_Wyciagow_Obrazek").Value = My.Resources.Piorun_16x16
            DGV_Dokumenty.Rows(DGV_Dokumenty.SelectedCells(0).RowIndex).Cells("JK_Import_Wyciagow_Rozliczaj").Value = 1
            Button_Rozlicz.Text = "Usuń zaplanowane rozliczenie"

            ' Unlike the removal path, no lookup is needed here: the item now has at least this
            ' link.
            DGV_Pozycje.Rows(DGV_Pozycje.SelectedCells(0).RowIndex).Cells("Pole_Image_01").Value = My.Resources.Piorun_16x16
            For i = 0 To JK_Formaty_Bankowe.Dokumenty_MT940_Wyciagi_Pozycje.Count - 1
               Dim p = JK_Formaty_Bankowe.Dokumenty_MT940_Wyciagi_Pozycje(i)
               If p.Guid.ToString = PozGuid Then
                  Dim pk As JK_Bibliotekax_4.JK_Struktury.JK_MT940_Wyciagi_Class.JK_MT940_Pozycja_Element = JK_Formaty_Bankowe.Dokumenty_MT940_Wyciagi_Pozycje(i)
                  pk.Pole_Image_01 = pImageByteArray_Piorun
                  JK_Formaty_Bankowe.Dokumenty_MT940_Wyciagi_Pozycje(i) = pk
                  Exit For
               End If
            Next

         End If

      End Using
   End Sub
   ''' <summary>
   ''' _Dokument is late bound, so Item("DokumentTyp") and Item("DokumentID") must exist and convert
   ''' to Integer. _Pozycja_Index must be a valid index into the shared item list.
   ''' </summary>
   Private Sub Ustaw_Rozliczenie_Automat(conStr As String, _Pozycja_Index As Integer, _Dokument As Object)


      ' The status bar is set before the database work.
      JK_Bibliotekax_4.Form_Pusta_Module.TSL_Status_Ustaw_IkoneTekst(Me, My.Resources.Piorun_16x16, "Ustawiam rozliczenie...", False, False)

      Dim DokId As Integer
      Dim DokTyp As Integer
      DokTyp = _Dokument.Item("DokumentTyp")
      DokId = _Dokument.Item("DokumentID")

      Dim PozGuid As String = JK_Formaty_Bankowe.Dokumenty_MT940_Wyciagi_Pozycje(_Pozycja_Index).Guid.ToString

      Dim sq As String
      sq = " if exists(SELECT JK_Import_Wyciagow_ID FROM dbo.JK_Import_Wyciagow where JK_Import_Wyciagow_DokTyp = " & DokTyp & " and JK_Import_Wyciagow_DokId = " & DokId & " and JK_Import_Wyciagow_Pozycja_Guid = @guid ) " + vbNewLine
      sq = sq & " update dbo.JK_Import_Wyciagow set JK_Import_Wyciagow_Rozliczaj = 1, JK_Import_Wyciagow_Obrazek = @photo where JK_Import_Wyciagow_DokTyp = " & DokTyp & " and JK_Import_Wyciagow_DokId = " & DokId & " and JK_Import_Wyciagow_Pozycja_Guid = @guid " + vbNewLine
      sq = sq & " else " + vbNewLine
      sq = sq & " insert into dbo.JK_Import_Wyciagow (JK_Import_Wyciagow_Rozliczaj, JK_Import_Wyciagow_Obrazek, JK_Import_Wyciagow_DokTyp, JK_Import_Wyciagow_DokId, JK_Import_Wyciagow_Pozycja_Guid) values (1, @photo, " & DokTyp & ", " & DokId & ", @guid ) " + vbNewLine
      Using Con As New SqlClient.SqlConnection(conStr)
         Con.Open()
         Dim scom As New SqlClient.SqlCommand(sq, Con)

         Dim phot As New SqlClient.SqlParameter("@photo", SqlDbType.Image) With {.Value = pImageByteArray_Piorun}
         scom.Parameters.Add(phot)
         scom.Parameters.AddWithValue("@guid", PozGuid)

         scom.ExecuteScalar()
         ' Same read, change and store-back pattern as in the button handler, addressed by index
         ' instead of a Guid search.
         Dim pk As JK_Bibliotekax_4.JK_Struktury.JK_MT940_Wyciagi_Class.JK_MT940_Pozycja_Element = JK_Formaty_Bankowe.Dokumenty_MT940_Wyciagi_Pozycje(_Pozycja_Index)
         pk.Pole_Image_01 = pImageByteArray_Piorun
         JK_Formaty_Bankowe.Dokumenty_MT940_Wyciagi_Pozycje(_Pozycja_Index) = pk

         JK_Bibliotekax_4.Module_JK_Funkcje.oo()

      End Using



   End Sub
End Class
