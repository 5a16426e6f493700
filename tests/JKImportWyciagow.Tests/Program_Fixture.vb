Imports System.Data.SqlClient
Imports System.Reflection
Imports System.Threading
Imports JK_Bibliotekax_4
Imports JK_Import_Wyciagow
Imports Xunit

''' <summary>
''' Starts the program once, the way the user does: the application framework's Main on a UI
''' thread of its own, with settings that point it at the stand-ins (the registry key of this
''' process, emptied first). The tests drive its main window, Form1's default instance.
''' </summary>
Public Class Program_Fixture
    Implements IDisposable

    Public Shared ReadOnly Dane As String = IO.Path.Combine(IO.Path.GetDirectoryName(GetType(Program_Fixture).Assembly.Location), "dane")
    Public Const Polaczenie As String = "Data Source=127.0.0.1;Initial Catalog=CDN_Demo;user id=sa;password=demo"

    Public ReadOnly Okno As Form1
    ' The rows of the three grids (statements, items, documents) when the window first showed.
    Public ReadOnly Wiersze_Na_Starcie As Integer()
    Private ReadOnly Watek As Thread

    Public Sub New()
        Microsoft.Win32.Registry.CurrentUser.DeleteSubKeyTree("Software\JK\" & Application.ProductName, False)
        Ustaw_Polaczenie("demo")
        Dim Main As MethodInfo = GetType(Form1).Assembly.GetType("JK_Import_Wyciagow.My.MyApplication").GetMethod("Main", BindingFlags.Static Or BindingFlags.Public Or BindingFlags.NonPublic)
        Dim Blad As Exception = Nothing
        Watek = New Thread(Sub()
                               Try
                                   Main.Invoke(Nothing, New Object() {New String() {}})
                               Catch ex As Exception
                                   Blad = ex
                               End Try
                           End Sub) With {.IsBackground = True}
        Watek.SetApartmentState(ApartmentState.STA)
        Watek.Start()
        Dim Start As Form = Czekaj(Function()
                                       If Blad IsNot Nothing Then Throw New InvalidOperationException("Start", Blad)
                                       Return If(Modalne(), Formy.OfType(Of Form1).FirstOrDefault(Function(f) f.Visible AndAlso Not f._load))
                                   End Function, 120)
        If Start.Modal Then Throw New InvalidOperationException("Start: " & Start.Text & ": " & Tekst_Komunikatu(Start))
        Okno = CType(Start, Form1)
        Wiersze_Na_Starcie = Na_UI(Function() {Okno.DGV_Lista_Wyciagow.Rows.Count, Okno.DGV_Pozycje.Rows.Count, Okno.DGV_Dokumenty.Rows.Count})
    End Sub

    Public Shared Sub Ustaw_Polaczenie(Haslo As String)
        For Each Ustawienie In {({"Serwer", "127.0.0.1"}), ({"Baza", "CDN_Demo"}), ({"Uzytkownik", "sa"}), ({"Haslo", Haslo}),
                                ({"Zintegrowane_Zabezpieczenia", "Nie"}), ({"Limit_Czasu_Polecenia", "30"}), ({"Operator", "ADMIN"}), ({"Haslo_Operatora", ""})}
            JK_Rejestry.Rejestr_Zapisz(Ustawienie(0), Ustawienie(1), False)
        Next
    End Sub

    ''' <summary>The open windows, read from the test thread.</summary>
    Public Shared Function Formy() As Form()
        Try
            Return Application.OpenForms.Cast(Of Form).ToArray
        Catch ex As InvalidOperationException
            Return {}
        End Try
    End Function

    ''' <summary>Waits until the function gives something other than Nothing or False.</summary>
    Public Shared Function Czekaj(Of T)(Warunek As Func(Of T), Optional Sekundy As Integer = 30) As T
        Dim Koniec = Now.AddSeconds(Sekundy)
        Do
            Dim Wynik = Warunek()
            If Wynik IsNot Nothing AndAlso Not Wynik.Equals(False) Then Return Wynik
            If Now > Koniec Then Throw New TimeoutException("Nie doczekano się stanu okna.")
            Thread.Sleep(100)
        Loop
    End Function

    Public Function Na_UI(Of T)(Funkcja As Func(Of T)) As T
        Return CType(Okno.Invoke(Funkcja), T)
    End Function

    Public Sub Na_UI(Akcja As Action)
        Okno.Invoke(Akcja)
    End Sub

    ''' <summary>
    ''' Clicks a button on the UI thread and answers, in order, the modal windows that the click
    ''' opens; a modal window nobody expected fails the test with its text.
    ''' </summary>
    Public Sub Kliknij(Przycisk As Button, ParamArray Odpowiedzi() As Action(Of Form))
        Wykonaj(Sub() Przycisk.PerformClick(), Odpowiedzi)
    End Sub

    ' Runs the action on the UI thread, answering the modal windows as Kliknij does.
    Public Sub Wykonaj(Akcja As Action, ParamArray Odpowiedzi() As Action(Of Form))
        Dim Wynik = Okno.BeginInvoke(Akcja)
        For Each Odpowiedz In Odpowiedzi
            Dim Dialog = Czekaj(Function() Modalne())
            Dialog.BeginInvoke(New Action(Sub() Odpowiedz(Dialog)))
            Czekaj(Function() Dialog.IsDisposed OrElse Not Dialog.Visible)
        Next
        Dim Koniec = Now.AddSeconds(120)
        Do Until Wynik.IsCompleted
            Dim Nieoczekiwane = Modalne()
            If Nieoczekiwane IsNot Nothing Then
                Dim Tekst = Nieoczekiwane.Text & ": " & Tekst_Komunikatu(Nieoczekiwane)
                Nieoczekiwane.Invoke(New Action(Sub() Nieoczekiwane.Close()))
                Throw New Xunit.Sdk.XunitException("Nieoczekiwane okno " & Tekst)
            End If
            If Now > Koniec Then Throw New TimeoutException("Kliknięcie nie skończyło się.")
            Thread.Sleep(100)
        Loop
        Okno.EndInvoke(Wynik)
    End Sub

    Private Shared Function Modalne() As Form
        Return Formy.FirstOrDefault(Function(f) f.Modal AndAlso f.Visible)
    End Function

    ''' <summary>The file dialog: the file name typed in, then Open.</summary>
    Public Shared Function Plik(Sciezka As String) As Action(Of Form)
        Return Sub(d)
                   d.Controls.OfType(Of ComboBox).First(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown).Text = Sciezka
                   d.Controls.OfType(Of Button).First(Function(b) b.Text = "Open").PerformClick()
               End Sub
    End Function

    ''' <summary>The folder dialog, opened at the folder the program remembered: OK.</summary>
    Public Shared Function Folder() As Action(Of Form)
        Return Sub(d) d.Controls.OfType(Of Button).First(Function(b) b.Text = "OK").PerformClick()
    End Function

    ''' <summary>A message box: its text is kept, then it is closed.</summary>
    Public Shared Function Komunikat(Teksty As List(Of String)) As Action(Of Form)
        Return Sub(d)
                   Teksty.Add(Tekst_Komunikatu(d))
                   d.Close()
               End Sub
    End Function

    Private Shared Function Tekst_Komunikatu(d As Form) As String
        Dim Pole = d.GetType.GetField("msgbox_text", BindingFlags.Instance Or BindingFlags.NonPublic)
        Return If(Pole Is Nothing, d.Text, CStr(Pole.GetValue(d)))
    End Function

    ''' <summary>Reads the company database as the program left it.</summary>
    Public Shared Function Sql(Zapytanie As String) As DataTable
        Dim Tabela As New DataTable
        Using Adapter As New SqlDataAdapter(Zapytanie, Polaczenie)
            Adapter.Fill(Tabela)
        End Using
        Return Tabela
    End Function

    ''' <summary>Picks a bank format and loads one file of it, or, with a folder, all its files.</summary>
    Public Sub Wczytaj(Format As String, Sciezka As String, ParamArray Dalsze_Odpowiedzi() As Action(Of Form))
        Dim Cały_Folder = IO.Directory.Exists(Sciezka)
        Na_UI(Sub()
                  Okno.ComboBox_Rejestr.Text = Format
                  Okno.CheckBox1.Checked = Cały_Folder
              End Sub)
        If Cały_Folder Then JK_Rejestry.Rejestr_Zapisz("Ostatnio użyta ścieżka [" & Format & "]", Sciezka, False)
        Kliknij(Okno.Button_Wczytaj, {If(Cały_Folder, Folder(), Plik(Sciezka))}.Concat(Dalsze_Odpowiedzi).ToArray)
    End Sub

    ' The texts of one column of a grid, as the user sees them.
    Public Function Kolumna(Siatka As DataGridView, Nazwa As String) As String()
        Return Na_UI(Function() Siatka.Rows.Cast(Of DataGridViewRow).Select(Function(r) CStr(r.Cells(Nazwa).FormattedValue & "")).ToArray)
    End Function

    ' Selects the first row of a grid whose cell in the column reads the text.
    Public Sub Wybierz(Siatka As DataGridView, Nazwa As String, Tekst As String)
        Na_UI(Sub()
                  Dim Wiersz = Siatka.Rows.Cast(Of DataGridViewRow).First(Function(r) r.Cells(Nazwa).FormattedValue & "" = Tekst)
                  Siatka.CurrentCell = Wiersz.Cells.Cast(Of DataGridViewCell).First(Function(c) c.Visible)
              End Sub)
    End Sub

    ' A mouse click on a cell, as the grid receives it.
    Public Sub Kliknij_Komorke(Siatka As DataGridView, Nazwa As String, Wiersz As Integer)
        Na_UI(Sub() GetType(DataGridView).GetMethod("OnCellClick", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(Siatka, {New DataGridViewCellEventArgs(Siatka.Columns(Nazwa).Index, Wiersz)}))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Okno.BeginInvoke(New Action(Sub() Okno.Close()))
        Watek.Join(TimeSpan.FromSeconds(30))
    End Sub
End Class

<CollectionDefinition("Program")>
Public Class Program_Kolekcja
    Implements ICollectionFixture(Of Program_Fixture)
End Class
