' Builds Form1 on the Form_Pusta base with its controls, flags and two 16x16 icon byte arrays; the
' constructor initializes components, registers two extra parameters, adds mouse enter/leave
' handlers, sets module flags, calls Ustal_Connection and Ustaw_Tabele, then ends the application
' if Tag is False.
Imports JK_Bibliotekax_4
Imports JK_Bibliotekax_4.JK_Module1
Imports JK_Bibliotekax_4.JK_Funkcje_Graficzne
Imports JK_Bibliotekax_4.Module_JK_Tabele

Partial Public Class Form1
    Inherits JK_Bibliotekax_4.Form_Pusta

    Public WithEvents Button_Wczytaj As System.Windows.Forms.Button
    Public WithEvents Button_Zapisz As System.Windows.Forms.Button
    Public WithEvents Button_Rozlicz As System.Windows.Forms.Button
    Public WithEvents ComboBox_Bazy_Wielofirmowosc As System.Windows.Forms.ComboBox
    Public WithEvents Button_SzukajRozliczen As System.Windows.Forms.Button
    Public WithEvents CheckBox1 As System.Windows.Forms.CheckBox
    Public WithEvents OpenFileDialog1 As System.Windows.Forms.OpenFileDialog
    Public WithEvents FolderBrowserDialog1 As System.Windows.Forms.FolderBrowserDialog
    Public WithEvents Button_Usun_Rozliczenia As System.Windows.Forms.Button
    Public WithEvents CheckBox_Automatycznie_szukaj As System.Windows.Forms.CheckBox

    Public GenerujDokumenty_BLAD As Boolean = False
    Public _load As Boolean = True

    ''' <summary>
    ''' Starts at -1, which no row index takes, so it marks that no row is recorded yet.
    ''' </summary>
    Dim DGV_Pozycje_last_Selection_Row As Integer = -1

    'ikona z piorunem jako 16x16
    Public pImageByteArray_Piorun() As Byte = JK_Image_To_Byte_Array(My.Resources.Piorun_16x16)

    ''' <summary>
    ''' Field initializers like this run after MyBase.New and before InitializeComponent, once per
    ''' form instance.
    ''' </summary>
    Public pImageByteArray_Puste() As Byte = JK_Image_To_Byte_Array(My.Resources.Puste_16x16)

    Public Sub New()
        MyBase.New()
        Me.InitializeComponent()
        MyApp_Par_Dodatkowe.AddNew("Symbol dokumentu przychodowego", "BP", "Ustawienia KB")
        MyApp_Par_Dodatkowe.AddNew("Symbol dokumentu rozchodowego", "BW", "Ustawienia KB")

        JK_Dodaj_Handler_MouseEnter_Leave(Me)
        ' Both flags are set before Ustal_Connection so they already hold when it runs.
        _Wspolpraca_Z_Optima = True
        _Sprawdzac_Wersje = False
        Ustal_Connection(Me, True, "KB;KP", True)
        Call Ustaw_Tabele()
        ' If Tag equals False after the preceding calls, End stops the whole application rather
        ' than just closing the form.
        If Me.Tag = False Then End
    End Sub


End Class
