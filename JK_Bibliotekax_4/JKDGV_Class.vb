Imports System.Data.SqlClient
Imports System.Reflection

''' <summary>
''' Read-only grid bound to a DataTable (the grid's DataSource is the DataTable itself), built from
''' a list of the library's structures (array or List) or from a query (Kwerenda) on Connection_Baza.
''' Checked rows: a grid with an EnabledAfterCheck control gets a check box column (JKDGV_Zaznacz,
''' toggled by a click). Master/detail: the detail grid shows only rows whose Pole_Podrzedne equals
''' Pole_Nadrzedne of the master's selected row; once a master row is checked or unchecked, only
''' its own DataSource_Where applies (the caller filters by the checked rows) until a master row is
''' selected again with none checked.
''' </summary>
Public Class JKDGV_Class

    Public Enum DataSource_Type_Enum
        Kwerenda
        Dokumenty_MT940_Wyciagi
        Dokumenty_MT940_Wyciagi_Pozycje
    End Enum

    Public Enum DGV_Typ_Kolumny_Enum
        Kolumna_Tekstowa
        Kolumna_Decimal_4
        Kolumna_Image
    End Enum

    ''' <summary>Menu parts of the grid. The grid builds no menu, so hiding them changes nothing.</summary>
    Public Enum Ukryj_Menu_Enum
        Menu_Filtry_Dodaj_Do_Listy_Bez_Autoodswiezenia
        Menu_Filtry_Dodaj_Do_Listy_Z_Autoodswiezeniem
        Pozostale_Funkcje_Edytuj_Zaznaczone_Komorki_I_Numeruj_Kolejno
        Pozostale_Funkcje_Przejdz_Do_Ostatniego_Rekordu_W_Tabeli
        Pozostale_Funkcje_Przejdz_Do_Pierwszego_Rekordu_W_Tabeli
    End Enum

    ''' <summary>A detail grid, linked by Pole_Nadrzedne (master column) = Pole_Podrzedne (detail column).</summary>
    Public Class DGV_Podrzedne_Class
        Public DGV_Podrzedne As JKDGV_Class
        Public Pole_Nadrzedne As String
        Public Pole_Podrzedne As String
    End Class

    Public Class Kolumny_Class

        Public Class Kolumna_Class
            Public Enum SQL_DataColumn_Typ_Danych_Enum
                Tekst
                Decimal_4
                Obrazek
            End Enum
            Public SQL_DataColumn_Alias As String
            Public SQL_DataColumn_Select As String
            Public SQL_DataColumn_Typ_Danych As SQL_DataColumn_Typ_Danych_Enum
            Public DGV_ColumnHeaderText As String
            Public DGV_CellAlignment As DataGridViewContentAlignment
            Public DGV_DomyslnieWidoczna As Boolean = True
            Public DGV_TylkoDoOdczytu As Boolean = True
            Public DGV_Zablokuj_Pokazanie_Kolumny As Boolean
            Public DGV_Typ_Kolumny As DGV_Typ_Kolumny_Enum
        End Class

        ''' <summary>The query's columns, in SELECT order.</summary>
        Public Lista As New List(Of Kolumna_Class)
        ' Changes by column name, replayed in order on every build of the grid's columns, so they
        ' hold for columns that only appear with later data.
        Private _Zmiany As New List(Of Object())
        Friend _JKDGV As JKDGV_Class

        Public Sub AddNew(ByVal _Kolumna As Kolumna_Class)
            Lista.Add(_Kolumna)
        End Sub

        ''' <summary>
        ''' Changes a column's settings; Nothing leaves a setting as it is. Parametr_5 to
        ''' Parametr_7 are not used.
        ''' </summary>
        Public Sub Zmien_Parametry_Kolumny(ByVal _DGV As DataGridView, ByVal _Nazwa As String,
                                           ByVal _DomyslnieWidoczna As Object, ByVal _ColumnHeaderText As Object,
                                           ByVal _CellAlignment As Object, ByVal _TylkoDoOdczytu As Object,
                                           ByVal Parametr_5 As Object, ByVal Parametr_6 As Object, ByVal Parametr_7 As Object,
                                           ByVal _Zablokuj_Pokazanie_Kolumny As Object, ByVal _Typ_Kolumny As Object,
                                           ByVal _Typ_Danych As Object)
            _Zmiany.Add(New Object() {_Nazwa, _DomyslnieWidoczna, _ColumnHeaderText, _CellAlignment, _TylkoDoOdczytu,
                                      _Zablokuj_Pokazanie_Kolumny, _Typ_Kolumny, _Typ_Danych})
            If _JKDGV IsNot Nothing Then _JKDGV.Ustaw_Kolumny()
        End Sub

        Friend Sub Zastosuj_Zmiany(ByVal k As Kolumna_Class)
            For Each z In _Zmiany
                If Not String.Equals(z(0), k.SQL_DataColumn_Alias, StringComparison.OrdinalIgnoreCase) Then Continue For
                If z(1) IsNot Nothing Then k.DGV_DomyslnieWidoczna = z(1)
                If z(2) IsNot Nothing Then k.DGV_ColumnHeaderText = z(2)
                If z(3) IsNot Nothing Then k.DGV_CellAlignment = z(3)
                If z(4) IsNot Nothing Then k.DGV_TylkoDoOdczytu = z(4)
                If z(5) IsNot Nothing Then k.DGV_Zablokuj_Pokazanie_Kolumny = z(5)
                If z(6) IsNot Nothing Then k.DGV_Typ_Kolumny = z(6)
                If z(7) IsNot Nothing Then k.SQL_DataColumn_Typ_Danych = z(7)
            Next
        End Sub
    End Class

    Private Const Kolumna_Zaznacz As String = "JKDGV_Zaznacz"
    Private Const Column_ID_AutoIncrement As String = "Column_ID_AutoIncrement"
    Private Const Obrazek_Kolumna As String = "JKDGV_Obrazek"

    ''' <summary>Row filter: DataColumn expression syntax for lists, SQL for a query.</summary>
    Public DataSource_Where As String
    Private DataSource_From As String
    Private DataSource_Order As String
    Private DataSource_Type As DataSource_Type_Enum

    Private WithEvents _DGV As DataGridView
    Private _Kolumny As Kolumny_Class
    Private _Dane As Object
    Private _Typ_Elementu As Type
    Private _DT As DataTable
    Private _Zaznaczanie As Boolean
    Private _EnabledAfterCheck As New List(Of Control)
    Private _Podrzedne As New List(Of DGV_Podrzedne_Class)
    Private _Nadrzedny As JKDGV_Class
    Private _Link As DGV_Podrzedne_Class
    Private _Klucz_Podrzednych As String
    ' Set by a check or uncheck: the detail grids show what the checks filter until a row is selected.
    Private _Po_Zaznaczeniu As Boolean
    Private _Wiazanie As Boolean

    ''' <summary>
    ''' Arguments whose use nothing in the program shows (Parametr_n), the edit-on-grid and
    ''' auto-search check boxes and the refresh button (placed on no form) are not used.
    ''' </summary>
    Public Sub New(ByVal _DataGridView As DataGridView, ByVal _Kolumny_Class As Kolumny_Class,
                   ByVal _CheckBox_EditOnGrid As CheckBox,
                   ByVal Parametr_4 As Object, ByVal Parametr_5 As Object, ByVal Parametr_6 As Object,
                   ByVal _CheckBox_AutoSzukanie As CheckBox, ByVal _Button_Odswiez As Button,
                   ByVal Parametr_9 As Boolean,
                   ByVal Parametr_10 As Object, ByVal Parametr_11 As Object, ByVal Parametr_12 As Object,
                   ByVal Parametr_13 As Object, ByVal Parametr_14 As Object,
                   ByVal _DataSource_Type As DataSource_Type_Enum, ByVal Parametr_16 As Object,
                   ByVal _DataSource_From As String, ByVal _DataSource_Where As String, ByVal _DataSource_Order As String,
                   ByVal Parametr_20 As Boolean, ByVal Parametr_21 As Integer, ByVal Parametr_22 As Object,
                   ByVal _DataSource As Object)
        _DGV = _DataGridView
        _Kolumny = If(_Kolumny_Class, New Kolumny_Class)
        _Kolumny._JKDGV = Me
        DataSource_Type = _DataSource_Type
        DataSource_From = _DataSource_From & ""
        DataSource_Where = _DataSource_Where & ""
        DataSource_Order = _DataSource_Order & ""
        Select Case DataSource_Type
            Case DataSource_Type_Enum.Dokumenty_MT940_Wyciagi
                _Typ_Elementu = GetType(JK_Struktury.JK_MT940_Wyciagi_Class.JK_MT940_Wyciag)
            Case DataSource_Type_Enum.Dokumenty_MT940_Wyciagi_Pozycje
                _Typ_Elementu = GetType(JK_Struktury.JK_MT940_Wyciagi_Class.JK_MT940_Pozycja_Element)
        End Select
        _DGV.AutoGenerateColumns = False
        _DGV.ReadOnly = True
        ' Rows lower than the font's line and its margins show no text (seen under Mono).
        _DGV.RowTemplate.Height = Math.Max(_DGV.RowTemplate.Height, _DGV.Font.Height + 5)
        Odswiez_DGV(True, _DataSource)
    End Sub

    ''' <summary>
    ''' Binds the data: for lists, the array or list given (Nothing gives an empty grid); for a
    ''' query, the data is not used and the query runs again. Odswiez_Kolumny rebuilds the grid's
    ''' columns (they are rebuilt anyway when the table's columns change).
    ''' </summary>
    Public Sub Odswiez_DGV(ByVal Odswiez_Kolumny As Boolean, ByVal _DataSource As Object, Optional ByVal Parametr_3 As Boolean = False)
        Dim dt As DataTable
        If DataSource_Type = DataSource_Type_Enum.Kwerenda Then
            dt = Tabela_Kwerendy()
        Else
            _Dane = _DataSource
            dt = Tabela_Listy()
        End If
        If _Zaznaczanie AndAlso Not dt.Columns.Contains(Kolumna_Zaznacz) Then
            dt.Columns.Add(New DataColumn(Kolumna_Zaznacz, GetType(Boolean)) With {.DefaultValue = False})
        End If
        If Odswiez_Kolumny OrElse _DT Is Nothing OrElse Schemat(_DT) <> Schemat(dt) Then
            _DT = dt
            Ustaw_Kolumny()
        Else
            _DT = dt
            _Wiazanie = True
            _DGV.DataSource = dt
            _Wiazanie = False
        End If
        Aktualizuj_EnabledAfterCheck()
        _Po_Zaznaczeniu = False
        Odswiez_Podrzedne(True)
    End Sub

    ''' <summary>Clears DataSource_Where and shows the data again without it.</summary>
    Public Sub Usun_Filtry_DGV()
        DataSource_Where = ""
        Odswiez_DGV(False, _Dane)
    End Sub

    Private Shared Function Schemat(ByVal dt As DataTable) As String
        Return String.Join("|", dt.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName & ":" & c.DataType.Name))
    End Function

#Region "Tables"

    Private Function Tabela_Kwerendy() As DataTable
        Dim dt As New DataTable
        dt.Columns.Add(New DataColumn(Column_ID_AutoIncrement, GetType(Integer)) With {.AutoIncrement = True, .AutoIncrementSeed = 1, .AutoIncrementStep = 1})
        Dim sql = "SELECT " & String.Join(", ", _Kolumny.Lista.Select(Function(k) k.SQL_DataColumn_Select & " AS [" & k.SQL_DataColumn_Alias & "]")) &
                  " FROM " & DataSource_From &
                  If(DataSource_Where.Trim <> "", " WHERE " & DataSource_Where, "") &
                  If(DataSource_Order.Trim <> "", " ORDER BY " & DataSource_Order, "")
        Using cmd As New SqlCommand(sql, Module_JK_Tabele.Connection_Baza)
            cmd.CommandTimeout = Val(Module_JK_Tabele._Serwer_SQL_CommandTimeout & "")
            Using da As New SqlDataAdapter(cmd)
                da.Fill(dt)
            End Using
        End Using
        ' Byte() columns become Object columns, so an image cell can also take an Image (the grid
        ' writes it through to the table).
        For Each c In dt.Columns.Cast(Of DataColumn).Where(Function(x) x.DataType Is GetType(Byte())).ToList
            Dim n = dt.Columns.Add(c.ColumnName & "_", GetType(Object))
            For Each r As DataRow In dt.Rows
                r(n) = r(c)
            Next
            n.SetOrdinal(c.Ordinal)
            dt.Columns.Remove(c)
            n.ColumnName = c.ColumnName
        Next
        dt.AcceptChanges()
        Return dt
    End Function

    Private Function Tabela_Listy() As DataTable
        Dim dt As New DataTable
        If _Dane IsNot Nothing AndAlso TypeOf _Dane Is IEnumerable Then
            If TypeOf _Dane Is Array Then
                _Typ_Elementu = _Dane.GetType.GetElementType
            Else
                Dim ie = _Dane.GetType.GetInterfaces.FirstOrDefault(Function(i) i.IsGenericType AndAlso i.GetGenericTypeDefinition Is GetType(IEnumerable(Of )))
                If ie IsNot Nothing Then _Typ_Elementu = ie.GetGenericArguments(0)
            End If
        End If
        If _Typ_Elementu Is Nothing Then Return dt

        ' Public fields, then public properties, of a simple type.
        Dim pola As New List(Of MemberInfo)
        For Each m As MemberInfo In _Typ_Elementu.GetFields(BindingFlags.Public Or BindingFlags.Instance).Cast(Of MemberInfo).Concat(
                                    _Typ_Elementu.GetProperties(BindingFlags.Public Or BindingFlags.Instance).Where(Function(p) p.CanRead AndAlso p.GetIndexParameters.Length = 0))
            Dim t = Typ_Kolumny(If(TypeOf m Is FieldInfo, CType(m, FieldInfo).FieldType, CType(m, PropertyInfo).PropertyType))
            If t Is Nothing OrElse dt.Columns.Contains(m.Name) Then Continue For
            Dim c = dt.Columns.Add(m.Name, t)
            If t Is GetType(Object) Then c.ExtendedProperties(Obrazek_Kolumna) = True
            pola.Add(m)
        Next

        If TypeOf _Dane Is IEnumerable Then
            For Each el In CType(_Dane, IEnumerable)
                If el Is Nothing Then Continue For
                Dim r = dt.NewRow
                For i = 0 To pola.Count - 1
                    Dim v = If(TypeOf pola(i) Is FieldInfo, CType(pola(i), FieldInfo).GetValue(el), CType(pola(i), PropertyInfo).GetValue(el, Nothing))
                    If v Is Nothing Then
                        v = DBNull.Value
                    ElseIf dt.Columns(i).DataType Is GetType(String) Then
                        v = v.ToString
                    End If
                    r(i) = v
                Next
                dt.Rows.Add(r)
            Next
        End If

        ' Rows keep the list's order (DataTable.Select alone may return them in another order).
        Dim wiersze As IEnumerable(Of DataRow) = dt.Rows.Cast(Of DataRow)
        If DataSource_Where.Trim <> "" Then
            Dim wybrane As New HashSet(Of DataRow)(dt.Select(DataSource_Where))
            wiersze = wiersze.Where(Function(r) wybrane.Contains(r))
        End If
        Dim klucz As String = Nothing
        _Klucz_Podrzednych = If(Klucz_Nadrzednego(klucz), klucz, Nothing)
        If _Klucz_Podrzednych IsNot Nothing AndAlso dt.Columns.Contains(_Link.Pole_Podrzedne) Then
            wiersze = wiersze.Where(Function(r) (r(_Link.Pole_Podrzedne) & "") = klucz)
        End If
        wiersze = Sortuj(dt, wiersze)

        Dim wynik = dt.Clone
        For Each r In wiersze
            wynik.ImportRow(r)
        Next
        Return wynik
    End Function

    ''' <summary>
    ''' Column type of a field: Byte() an image (Object); Enum (its name), Guid, Char and a class
    ''' with its own ToString (Podmiot: its name) text; other simple types as they are; anything
    ''' else (arrays such as Pozycje) no column.
    ''' </summary>
    Private Shared Function Typ_Kolumny(ByVal t As Type) As Type
        t = If(Nullable.GetUnderlyingType(t), t)
        If t Is GetType(Byte()) Then Return GetType(Object)
        If t.IsPrimitive OrElse t Is GetType(String) OrElse t Is GetType(Decimal) OrElse t Is GetType(Date) Then Return t
        If t.IsEnum OrElse t Is GetType(Guid) OrElse t Is GetType(Char) OrElse
           (Not GetType(IEnumerable).IsAssignableFrom(t) AndAlso t.GetMethod("ToString", Type.EmptyTypes).DeclaringType Is t) Then Return GetType(String)
        Return Nothing
    End Function

    ''' <summary>
    ''' DataSource_Order for lists: "column [asc|desc], ...", a stable sort (rows keep the list's
    ''' order among equals). An image column sorts by whether its image shows anything: "desc" puts
    ''' rows with a visible image (a planned item, Piorun_16x16) before empty or fully transparent
    ''' ones (Puste_16x16).
    ''' </summary>
    Private Function Sortuj(ByVal dt As DataTable, ByVal wiersze As IEnumerable(Of DataRow)) As IEnumerable(Of DataRow)
        Dim p = Comparer(Of Object).Create(Function(x, y) If(x Is Nothing OrElse y Is Nothing, If(x Is Nothing, 0, 1) - If(y Is Nothing, 0, 1), Comparer.Default.Compare(x, y)))
        Dim wynik As IOrderedEnumerable(Of DataRow) = Nothing
        For Each czesc In DataSource_Order.Split(","c)
            Dim s = czesc.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
            If s.Length = 0 OrElse Not dt.Columns.Contains(s(0).Trim("["c, "]"c)) Then Continue For
            Dim kol = dt.Columns(s(0).Trim("["c, "]"c))
            Dim malejaco = s(s.Length - 1).ToLower = "desc"
            Dim obraz = kol.ExtendedProperties.ContainsKey(Obrazek_Kolumna)
            Dim k As Func(Of DataRow, Object) = Function(r) If(obraz, Czy_Widoczny(r(kol)), If(IsDBNull(r(kol)), Nothing, r(kol)))
            If wynik Is Nothing Then
                wynik = If(malejaco, wiersze.OrderByDescending(k, p), wiersze.OrderBy(k, p))
            Else
                wynik = If(malejaco, wynik.ThenByDescending(k, p), wynik.ThenBy(k, p))
            End If
        Next
        Return If(wynik, wiersze)
    End Function

#End Region

#Region "Images"

    Private Shared _Obrazki As New Dictionary(Of String, Image)
    Private Shared _Widoczne As New Dictionary(Of String, Boolean)
    Private Shared _Pusty As Image = New Bitmap(1, 1)

    ''' <summary>The image of a cell value: an Image as it is, bytes decoded, anything else blank.</summary>
    Private Shared Function Obrazek(ByVal v As Object) As Image
        If TypeOf v Is Image Then Return v
        Dim b = TryCast(v, Byte())
        If b Is Nothing OrElse b.Length = 0 Then Return _Pusty
        Dim k = Convert.ToBase64String(b)
        If Not _Obrazki.ContainsKey(k) Then
            Try
                _Obrazki(k) = Image.FromStream(New IO.MemoryStream(b))
            Catch ex As Exception
                _Obrazki(k) = _Pusty
            End Try
        End If
        Return _Obrazki(k)
    End Function

    ''' <summary>True when the value's image has a pixel that is not fully transparent.</summary>
    Private Shared Function Czy_Widoczny(ByVal v As Object) As Boolean
        Dim b = TryCast(v, Byte())
        Dim k = If(b Is Nothing, Nothing, Convert.ToBase64String(b))
        If k IsNot Nothing AndAlso _Widoczne.ContainsKey(k) Then Return _Widoczne(k)
        Dim bmp = TryCast(Obrazek(v), Bitmap)
        Dim wynik = False
        If bmp IsNot Nothing AndAlso bmp IsNot _Pusty Then
            For x = 0 To bmp.Width - 1
                For y = 0 To bmp.Height - 1
                    If bmp.GetPixel(x, y).A > 0 Then wynik = True : Exit For
                Next
                If wynik Then Exit For
            Next
        End If
        If k IsNot Nothing Then _Widoczne(k) = wynik
        Return wynik
    End Function

    Private Sub _DGV_CellFormatting(sender As Object, e As DataGridViewCellFormattingEventArgs) Handles _DGV.CellFormatting
        If e.ColumnIndex >= 0 AndAlso TypeOf _DGV.Columns(e.ColumnIndex) Is DataGridViewImageColumn Then
            e.Value = Obrazek(e.Value)
            e.FormattingApplied = True
        End If
    End Sub

#End Region

#Region "Columns"

    ''' <summary>Builds the grid's columns for _DT from the column settings and binds _DT.</summary>
    Friend Sub Ustaw_Kolumny()
        If _DT Is Nothing Then Exit Sub
        Dim nazwy = _DT.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName).Where(Function(n) n <> Kolumna_Zaznacz).ToList
        If DataSource_Type = DataSource_Type_Enum.Kwerenda Then
            nazwy = _Kolumny.Lista.Select(Function(k) k.SQL_DataColumn_Alias).Where(Function(n) nazwy.Contains(n)).Concat(
                    nazwy.Where(Function(n) Not _Kolumny.Lista.Any(Function(k) k.SQL_DataColumn_Alias = n))).ToList
        End If
        _Wiazanie = True
        Try
            _DGV.DataSource = Nothing
            _DGV.Columns.Clear()
            If _Zaznaczanie Then
                _DGV.Columns.Add(New DataGridViewCheckBoxColumn With {.Name = Kolumna_Zaznacz, .DataPropertyName = Kolumna_Zaznacz,
                                 .HeaderText = "", .Width = 24, .ReadOnly = True})
            End If
            For Each n In nazwy
                Dim k = _Kolumny.Lista.FirstOrDefault(Function(x) x.SQL_DataColumn_Alias = n AndAlso DataSource_Type = DataSource_Type_Enum.Kwerenda)
                If k Is Nothing Then
                    k = New Kolumny_Class.Kolumna_Class With {.SQL_DataColumn_Alias = n, .DGV_ColumnHeaderText = n,
                            .DGV_DomyslnieWidoczna = n <> Column_ID_AutoIncrement,
                            .DGV_Typ_Kolumny = If(_DT.Columns(n).ExtendedProperties.ContainsKey(Obrazek_Kolumna), DGV_Typ_Kolumny_Enum.Kolumna_Image, DGV_Typ_Kolumny_Enum.Kolumna_Tekstowa)}
                End If
                _Kolumny.Zastosuj_Zmiany(k)
                Dim kol As DataGridViewColumn
                If k.DGV_Typ_Kolumny = DGV_Typ_Kolumny_Enum.Kolumna_Image Then
                    kol = New DataGridViewImageColumn With {.SortMode = DataGridViewColumnSortMode.NotSortable}
                    kol.DefaultCellStyle.NullValue = Nothing
                ElseIf _DT.Columns(n).DataType Is GetType(Boolean) Then
                    kol = New DataGridViewCheckBoxColumn
                Else
                    kol = New DataGridViewTextBoxColumn
                End If
                kol.Name = n
                kol.DataPropertyName = n
                kol.HeaderText = k.DGV_ColumnHeaderText
                kol.Visible = k.DGV_DomyslnieWidoczna AndAlso Not k.DGV_Zablokuj_Pokazanie_Kolumny
                kol.ReadOnly = True
                If k.DGV_Typ_Kolumny = DGV_Typ_Kolumny_Enum.Kolumna_Decimal_4 Then
                    kol.DefaultCellStyle.Format = "N4"
                    kol.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                End If
                If k.DGV_CellAlignment <> DataGridViewContentAlignment.NotSet Then kol.DefaultCellStyle.Alignment = k.DGV_CellAlignment
                _DGV.Columns.Add(kol)
            Next
            _DGV.DataSource = _DT
        Finally
            _Wiazanie = False
        End Try
    End Sub

    Public Sub Ukryj_Kolumne(ByVal _Nazwa As String)
        _Kolumny.Zmien_Parametry_Kolumny(_DGV, _Nazwa, False, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
    End Sub

    ''' <summary>Shows the column, unless showing it is blocked (DGV_Zablokuj_Pokazanie_Kolumny).</summary>
    Public Sub Pokaz_Kolumne(ByVal _Nazwa As String)
        _Kolumny.Zmien_Parametry_Kolumny(_DGV, _Nazwa, True, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
    End Sub

    Public Sub Ustaw_HeaderText_Kolumny(ByVal _Nazwa As String, ByVal _HeaderText As String)
        _Kolumny.Zmien_Parametry_Kolumny(_DGV, _Nazwa, Nothing, _HeaderText, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
    End Sub

    ''' <summary>The grid has no sum row and no menu: these hide nothing.</summary>
    Public Sub WierszSumowania_Ukryj()
    End Sub

    Public Sub Ukryj_Menu(ByVal _Menu As Ukryj_Menu_Enum)
    End Sub

    Public Sub Ukryj_Menu_Tylko_Odczyt_Danych()
    End Sub

#End Region

#Region "Checked rows"

    ''' <summary>The checked rows, keyed by their index in the grid.</summary>
    Public Function GetChecked_Dictionary() As Dictionary(Of Integer, DataGridViewRow)
        Dim wynik As New Dictionary(Of Integer, DataGridViewRow)
        If _Zaznaczanie AndAlso _DGV.Columns.Contains(Kolumna_Zaznacz) Then
            For Each r As DataGridViewRow In _DGV.Rows
                Dim v = r.Cells(Kolumna_Zaznacz).Value
                If v IsNot Nothing AndAlso Not IsDBNull(v) AndAlso CBool(v) Then wynik.Add(r.Index, r)
            Next
        End If
        Return wynik
    End Function

    ''' <summary>The control is enabled while a row of this grid is checked (adds the check column).</summary>
    Public Sub Dodaj_Control_Do_EnabledAfterCheck(ByVal _Control As Control)
        _EnabledAfterCheck.Add(_Control)
        If Not _Zaznaczanie Then
            _Zaznaczanie = True
            Odswiez_DGV(True, _Dane)
        End If
        Aktualizuj_EnabledAfterCheck()
    End Sub

    Private Sub Aktualizuj_EnabledAfterCheck()
        Dim jest = GetChecked_Dictionary.Count > 0
        For Each c In _EnabledAfterCheck
            c.Enabled = jest
        Next
    End Sub

    ' The check column is read-only like the rest of the grid: a click toggles it here, so one
    ' click is enough whether or not the cell was current.
    Private Sub _DGV_CellClick(sender As Object, e As DataGridViewCellEventArgs) Handles _DGV.CellClick
        If e.RowIndex >= 0 AndAlso e.ColumnIndex >= 0 AndAlso _DGV.Columns(e.ColumnIndex).Name = Kolumna_Zaznacz Then
            Dim c = _DGV.Rows(e.RowIndex).Cells(e.ColumnIndex)
            _Po_Zaznaczeniu = True
            c.Value = Not (TypeOf c.Value Is Boolean AndAlso CBool(c.Value))
        End If
    End Sub

    Private Sub _DGV_CellValueChanged(sender As Object, e As DataGridViewCellEventArgs) Handles _DGV.CellValueChanged
        If e.ColumnIndex >= 0 AndAlso _DGV.Columns(e.ColumnIndex).Name = Kolumna_Zaznacz Then Aktualizuj_EnabledAfterCheck()
    End Sub

#End Region

#Region "Master/detail"

    Public Sub DGV_Podrzedne_DGV_AddNew(ByVal _Podrzedne_Class As DGV_Podrzedne_Class)
        _Podrzedne.Add(_Podrzedne_Class)
        _Podrzedne_Class.DGV_Podrzedne._Nadrzedny = Me
        _Podrzedne_Class.DGV_Podrzedne._Link = _Podrzedne_Class
        Odswiez_Podrzedne(True)
    End Sub

    ''' <summary>
    ''' The master's key for this detail grid: False (no narrowing) when there is no master, a
    ''' master row is checked or was just unchecked, or no master row is selected.
    ''' </summary>
    Private Function Klucz_Nadrzednego(ByRef _Klucz As String) As Boolean
        If _Nadrzedny Is Nothing OrElse _Nadrzedny._Po_Zaznaczeniu OrElse _Nadrzedny.GetChecked_Dictionary.Count > 0 Then Return False
        Dim g = _Nadrzedny._DGV
        Dim wiersz = If(g.CurrentRow, If(g.SelectedCells.Count > 0, g.Rows(g.SelectedCells(0).RowIndex), Nothing))
        Dim drv = If(wiersz Is Nothing, Nothing, TryCast(wiersz.DataBoundItem, DataRowView))
        If drv Is Nothing OrElse Not drv.DataView.Table.Columns.Contains(_Link.Pole_Nadrzedne) Then Return False
        _Klucz = drv(_Link.Pole_Nadrzedne) & ""
        Return True
    End Function

    Private Sub Odswiez_Podrzedne(ByVal Zawsze As Boolean)
        If _Wiazanie OrElse _Podrzedne.Count = 0 Then Exit Sub
        For Each p In _Podrzedne
            Dim k As String = Nothing
            If Not p.DGV_Podrzedne.Klucz_Nadrzednego(k) Then k = Nothing
            If Zawsze OrElse Not String.Equals(k, p.DGV_Podrzedne._Klucz_Podrzednych) Then p.DGV_Podrzedne.Odswiez_DGV(False, p.DGV_Podrzedne._Dane)
        Next
    End Sub

    Private Sub _DGV_SelectionChanged(sender As Object, e As EventArgs) Handles _DGV.SelectionChanged
        If GetChecked_Dictionary.Count > 0 Then Exit Sub
        _Po_Zaznaczeniu = False
        Odswiez_Podrzedne(False)
    End Sub

#End Region

End Class
