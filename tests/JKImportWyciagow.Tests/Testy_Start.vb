Imports JK_Bibliotekax_4
Imports Xunit

' J1: the start, and its refused connection.
<Collection("Program")>
Public Class Testy_Start
    Private ReadOnly P As Program_Fixture

    Public Sub New(Fixture As Program_Fixture)
        P = Fixture
    End Sub

    <Fact>
    Public Sub Start_pokazuje_okno_i_przygotowuje_baze()
        ' Wiersze_Na_Starcie was taken in the fixture constructor before any load, so this holds
        ' whichever test runs first.
        Assert.Equal({0, 0, 0}, P.Wiersze_Na_Starcie)
        Assert.Equal("Import Import wyciągów", P.Na_UI(Function() P.Okno.Text))
        Assert.Equal("Pekao SA (PROFFICE MT940)", P.Na_UI(Function() P.Okno.ComboBox_Rejestr.Text))
        ' The key of the selected item is the database name in capitals, while the connection's
        ' catalog is CDN_Demo.
        Assert.Equal("CDN_DEMO", P.Na_UI(Function() P.Okno.ComboBox_Bazy_Wielofirmowosc.SelectedItem.key))
        Assert.True(P.Na_UI(Function() P.Okno.SS_Dolny.Visible))

        ' What Ustaw_Tabele prepares: the table, the index, the function and the view.
        Assert.Equal(7, Program_Fixture.Sql("SELECT TOP (1) * FROM dbo.JK_Import_Wyciagow").Columns.Count)
        Assert.Equal(1, CInt(Program_Fixture.Sql("SELECT COUNT(*) FROM sys.indexes WHERE name='JK_PodmiotTyp_PodmiotID' AND object_id = OBJECT_ID('CDN.SchematPlatnosci')").Rows(0)(0)))
        ' The function returns this account for the pair (1, 2); the same account is the customer
        ' account of the Pekao 861 item.
        Assert.Equal("88102010260000000011112222", Program_Fixture.Sql("SELECT dbo.JK_Rachunki(1, 2)").Rows(0)(0))
        Assert.Contains("FZ/2/2026", Program_Fixture.Sql("SELECT NumerPelny FROM dbo.JK_Rozliczenia_View").Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))))
        ' Each step is remembered for this database and version.
        Using Klucz = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\JK\" & Application.ProductName & "\Aktualizacje tabel")
            ' The fixture deletes the program's registry key before starting, so only the four
            ' steps of this run are listed.
            Assert.Equal({"Tak", "Tak", "Tak", "Tak"}, Klucz.GetValueNames.Select(Function(n) CStr(Klucz.GetValue(n))))
            Assert.All(Klucz.GetValueNames, Sub(n) Assert.Contains("[CDN_Demo]", n))
        End Using
    End Sub

    <Fact>
    Public Sub Odrzucone_polaczenie_mowi_o_tym_i_zatrzymuje_start()
        Dim Komunikaty As New List(Of String)
        Dim Forma As New Form
        Try
            Program_Fixture.Ustaw_Polaczenie("złe hasło")
            ' Run through Wykonaj so that the message box about the refused connection is answered
            ' by Komunikat rather than failing the test as unexpected.
            P.Wykonaj(Sub() Module_JK_Tabele.Ustal_Connection(Forma, True, "KB;KP", True), Program_Fixture.Komunikat(Komunikaty))
            Assert.False(CBool(Forma.Tag))
            Assert.Contains("CDN_Demo", Komunikaty.Single)
        Finally
            Program_Fixture.Ustaw_Polaczenie("demo")
            ' The good password is written back and the connection made again, with no window
            ' expected, so later tests find it working.
            P.Na_UI(Sub() Module_JK_Tabele.Ustal_Connection(Forma, True, "KB;KP", True))
        End Try
        Assert.True(CBool(Forma.Tag))
    End Sub
End Class
