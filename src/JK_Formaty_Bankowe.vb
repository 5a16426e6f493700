' Loads bank statement exports chosen by the user into two shared module fields: the statement
' holder Dokumenty_MT940_Wyciagi and the flat list Dokumenty_MT940_Wyciagi_Pozycje of transaction
' elements. Each loader follows the same path. It reads the last-used folder from the registry,
' opens a file dialog or a folder dialog depending on the form's CheckBox1, and stores the chosen
' path back. It then resets the shared list and parses each file, by slicing text around MT940
' tags or by reading pipe-separated lines or CSV rows. Every parsed statement is passed to
' DodajWyciag, and its elements are appended to the flat list. The form is late-bound as Object
' and must expose Button_Zapisz, CheckBox1, OpenFileDialog1, FolderBrowserDialog1 and a database
' combo box. Button_Zapisz is disabled at the start and enabled once a file's parsing block
' finishes without an exception.
Imports JK_Bibliotekax_4.Module_JK_Funkcje
Imports JK_Bibliotekax_4.JK_Rejestry
Imports JK_Bibliotekax_4.module_jk_progres
Imports JK_Bibliotekax_4.Module_Komunikat

''' <summary>
''' Module-level fields keep their values between calls, so whatever the last loader filled stays
''' readable by the rest of the program until another loader runs.
''' </summary>
Public Module JK_Formaty_Bankowe

    ''' <summary>
    ''' Zawiera informacje o wczytanym dokumencie pliku MT940
    ''' </summary>
    Public Dokumenty_MT940_Wyciagi As JK_Bibliotekax_4.JK_Struktury.JK_MT940_Wyciagi_Class.JK_MT940_Wyciagi = Nothing
    ''' <summary>
    ''' Zawiera dane pozycje z wczytanego wyciagu.
    ''' </summary>
    Public Dokumenty_MT940_Wyciagi_Pozycje As List(Of JK_Bibliotekax_4.JK_Struktury.JK_MT940_Wyciagi_Class.JK_MT940_Pozycja_Element) = New List(Of JK_Bibliotekax_4.JK_Struktury.JK_MT940_Wyciagi_Class.JK_MT940_Pozycja_Element)


    ''' <summary>
    ''' Shared progress object; the loaders in this module only pass it to JK_Progres_Ukryj, after
    ''' each file and in every error handler.
    ''' </summary>
    Public JK_Progres As New JK_Bibliotekax_4.JK_Progress

    ''' <summary>
    ''' Returns the upper-cased text of the form's ComboBox_Bazy_Wielofirmowosc, which the
    ''' Wczytaj_PLIK_PROFFICE_MT940 loader stores as the statement's Nazwa_Bazy_CDN. Because _Form
    ''' is late-bound, a form without that control fails only at run time, when the member is looked
    ''' up.
    ''' </summary>
    Function Odszukaj_Baze_CDN_by_NrRachunku(ByVal _Form As Object, ByVal NrRachunku_Bankowego As String) As String
        oo()

        Return _Form.ComboBox_Bazy_Wielofirmowosc.Text.ToUpper

    End Function

    ''' <summary>
    ''' Reads IBM852-encoded MT940 files into the shared lists, one statement per ":20:" tag.
    ''' _maska_plikow is the dialog filter; _rozszerzenie is the preset file name and the folder
    ''' search pattern.
    ''' </summary>
    Function Wczytaj_PLIK_PROFFICE_MT940(ByVal _Form As Object, ByVal _maska_plikow As String, ByVal _rozszerzenie As String) As Boolean

        ' The result stays False unless at least one file's parsing block finishes. After the
        ' first success it is not reset, so a later failing file still leaves True.
        Wczytaj_PLIK_PROFFICE_MT940 = False

        ' The button is reset and disabled before any dialog opens, so it stays off when the user
        ' cancels or no file parses.
        _Form.Button_Zapisz.Text = "Rozpocznij import"
        _Form.Button_Zapisz.Enabled = False

        Dim File_List() As String = {}
        ' Each loader keeps its own registry entry for the last-used path, with an empty string as
        ' the default when nothing is stored yet.
        Dim File_Path As String = Rejestr_Odczytaj_DopiszJakNieMa("Ostatnio użyta ścieżka [Pekao SA (PROFFICE MT940)]", "")
        ' A blank stored path stays blank, so the dialog opens at its default location; a
        ' non-blank one is trimmed and passed through JK_LastChar with a backslash before use.
        File_Path = IIf(File_Path.Trim <> "", JK_LastChar(File_Path.Trim, "\"), "")

        ' Unchecked means a single file picked in OpenFileDialog1; checked means every file in a
        ' chosen folder that matches _rozszerzenie.
        If _Form.CheckBox1.Checked = False Then
            '### Windows File
            With _Form.OpenFileDialog1
                .InitialDirectory = File_Path
                .Filter = _maska_plikow
                ' The preset file name equals the pattern, so after the dialog closes an unchanged
                ' FileName shows that no real file was chosen.
                .FileName = _rozszerzenie
            End With

            ' The dialog result itself is not tested. Cancellation is recognised in the next
            ' check, because FileName still equals the preset pattern or "*.*".
            _Form.OpenFileDialog1.ShowDialog()

            If _Form.OpenFileDialog1.FileName <> _rozszerzenie And _Form.OpenFileDialog1.FileName <> "*.*" Then
                ' The folder is derived by cutting the bare file name out of the full path, for
                ' example C:\Wyciagi\plik.sta minus plik.sta gives C:\Wyciagi\.
                Rejestr_Zapisz("Ostatnio użyta ścieżka [Pekao SA (PROFFICE MT940)]", _Form.OpenFileDialog1.FileName.Replace(_Form.OpenFileDialog1.SafeFileName, ""), False)

                File_List = New String() {_Form.OpenFileDialog1.FileName}
            End If

        Else
            '### Windows Folder
            With _Form.FolderBrowserDialog1
                .SelectedPath = File_Path
            End With

            ' Only an OK result saves the folder and lists files. On cancel File_List stays empty,
            ' the file loop does not run and the function returns False.
            If _Form.FolderBrowserDialog1.ShowDialog = Windows.Forms.DialogResult.OK Then
                Rejestr_Zapisz("Ostatnio użyta ścieżka [Pekao SA (PROFFICE MT940)]", _Form.FolderBrowserDialog1.SelectedPath.Trim, False)
                ' Directory.GetFiles with only a pattern searches the top folder only, so
                ' subfolders are not read.
                File_List = IO.Directory.GetFiles(_Form.FolderBrowserDialog1.SelectedPath, _rozszerzenie)
            End If

        End If

        ' Repaints the form after the dialog closes and before the parsing, which can take a
        ' while.
        _Form.Refresh()


        Dim czy_jest_blad As Boolean = False

        '#Czysczenie listy wczytanych raportow.
        Dokumenty_MT940_Wyciagi = Nothing
        ' A fresh list replaces the previous run's elements, so repeated imports do not accumulate
        ' positions from earlier files.
        Dokumenty_MT940_Wyciagi_Pozycje = New List(Of JK_Bibliotekax_4.JK_Struktury.JK_MT940_Wyciagi_Class.JK_MT940_Pozycja_Element)

        For Each s_File_Path As String In File_List
            If _Form.CheckBox1.Checked = False Then
                ' In single-file mode the button caption shows the file name. The text after the
                ' last backslash is taken, so C:\a\b.sta shows b.sta.
                _Form.Button_Zapisz.Text = "Rozpocznij import" & vbCrLf & "(" & Mid(s_File_Path, InStrRev(s_File_Path, "\") + 1) & ")"
            End If

            ' Each file has its own Try, so a file-level exception reports the message and the
            ' loop moves on to the next file. Statements already added from that file stay in the
            ' shared state.
            Try
                '### Okreslenie kodowania pliku ###

                Dim fileReader As System.IO.StreamReader

                ' The file is decoded with the fixed IBM852 code page, unlike the mBank loaders,
                ' which use Encoding.Default.
                fileReader = My.Computer.FileSystem.OpenTextFileReader(s_File_Path, System.Text.Encoding.GetEncoding("ibm852"))
                Dim stringReader As String = fileReader.ReadToEnd
                fileReader.Close()

                Dim raport As String = stringReader.Trim

                ' Each pass parses one statement that starts at a ":20:" tag. The end of the pass
                ' removes the leading ":20" so that the next search finds the following statement.
                Do Until InStr(raport, ":20:") = 0
                    '### Opisuje DOKUMENT z pliku MT940
                    Dim Raport_Rozbity As String

                    'Odrzucamy zbedny dokument na koncu pliku
                    raport = Mid(raport, InStr(raport, ":20:"))

                    ' Raport_Rozbity is a working copy that is consumed tag by tag. raport keeps
                    ' the statement start so it can be advanced at the end of the pass.
                    Raport_Rozbity = raport

                    Dim Dane_Podstawy_Wyciagu As Boolean = False

                    Dim Wyciag As New JK_Bibliotekax_4.JK_Struktury.JK_MT940_Wyciagi_Class.JK_MT940_Wyciag
                    Dim Pozycje_Wyciagu As JK_Bibliotekax_4.JK_Struktury.JK_MT940_Wyciagi_Class.JK_MT940_Pozycja

                    ' The +5 skips the four-character ":25:" tag plus one more character. The
                    ' account read below starts at the third character of what remains, so three
                    ' characters after the tag are dropped in total.
                    Raport_Rozbity = Mid(Raport_Rozbity, InStr(Raport_Rozbity, ":25:") + 5)

                    If InStr(Raport_Rozbity, ":28:") > 0 Then
                        ' Example: with "PL12345678" + CRLF + ":28:" remaining, ":28:" is at
                        ' position 13, so Mid takes the 10 characters from position 3, "12345678"
                        ' + CRLF, and Trim leaves "12345678".
                        Wyciag.Numer_Rachunku = Mid(Raport_Rozbity, 3, InStr(Raport_Rozbity, ":28:") - 3).Trim
                        Raport_Rozbity = Mid(Raport_Rozbity, InStr(Raport_Rozbity, ":28:") + 4)
                    Else
                        oo()
                    End If

                    ' IIf evaluates both branches, so Odszukaj_Baze_CDN_by_NrRachunku runs even
                    ' when no account was read; both branches yield the combo box text.
                    Wyciag.Nazwa_Bazy_CDN = IIf(Not IsNothing(Wyciag.Numer_Rachunku), Odszukaj_Baze_CDN_by_NrRachunku(_Form, Wyciag.Numer_Rachunku), _Form.ComboBox_Bazy_Wielofirmowosc.Text.ToUpper)

                    If InStr(Raport_Rozbity, ":60F:") > 0 Then
                        ' The statement number is everything between ":28:" and ":60F:", trimmed;
                        ' Raport_Rozbity then starts at the ":60F:" tag itself.
                        Wyciag.Numer_Wyciągu = Mid(Raport_Rozbity, 1, InStr(Raport_Rozbity, ":60F:") - 1).Trim
                        Raport_Rozbity = Mid(Raport_Rozbity, InStr(Raport_Rozbity, ":60F:"))
                        If InStr(Raport_Rozbity, ":61:") > 0 Then
                            ' Mid from 16 skips 15 characters: the 5-character ":60F:" tag, the
                            ' one-letter D/C mark, the YYMMDD date and the 3-letter currency. What
                            ' remains starts at the amount, and the D/C sign is dropped.
                            Raport_Rozbity = Mid(Raport_Rozbity, 16)
                            ' The length stops two characters before ":61:" to leave out the CRLF.
                            ' For "1234,56" + CRLF + ":61:", ":61:" is at position 10, so 7
                            ' characters give "1234,56".
                            Wyciag.Saldo_Otwarcia = Mid(Raport_Rozbity, 1, InStr(Raport_Rozbity, ":61:") - 3).Trim
                        Else
                            oo()
                        End If
                    Else
                        oo()
                    End If


                    ' With at least one ":61:" the items are parsed; otherwise the Else branch
                    ' only sets a balance before the closing tags are read.
                    If InStr(Raport_Rozbity, ":61:") > 0 Then
                        Dane_Podstawy_Wyciagu = True

                        Raport_Rozbity = Mid(Raport_Rozbity, InStr(Raport_Rozbity, ":61:"))
                        Dim Raport_Inaczej_Podzielony = Raport_Rozbity

                        ' The items section is cut before the first line that starts with "-",
                        ' which marks the end of the statement block, so the item loop cannot run
                        ' into the next statement.
                        If InStr(Raport_Inaczej_Podzielony, vbCrLf & "-") > 0 Then
                            Raport_Inaczej_Podzielony = Mid(Raport_Inaczej_Podzielony, 1, InStr(Raport_Rozbity, vbCrLf & "-") - 1)
                        End If

                        ' A single position group collects every item of this statement, unlike
                        ' the mBank v1_3 loader, which creates one group per item.
                        Pozycje_Wyciagu = New JK_Bibliotekax_4.JK_Struktury.JK_MT940_Wyciagi_Class.JK_MT940_Pozycja

                        ' The loop needs both tags, because each slice is bounded by the next
                        ' ":61:" or, for the last item, by ":62F:". Once the text has been cut
                        ' past ":62F:", the condition fails.
                        Do While InStr(Raport_Inaczej_Podzielony, ":61:") > 0 And InStr(Raport_Inaczej_Podzielony, ":62F:") > 0    'wyszukuje pozycje w DOKUMENCIE GDZIE OPISYWANE SA pojedyńcze dokumenty
                            Dim Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita As String

                            Try

                                Dim dl_Pozycji_Wyciagu_Dokument As Integer

                                ' The search starts at character 5, which skips the current item's
                                ' own ":61:". dl_Pozycji_Wyciagu_Dokument is chosen so that the
                                ' slice also covers the next ":61:" tag, or ":62F:" plus three
                                ' more characters.
                                If InStr(Mid(Raport_Inaczej_Podzielony, 5), ":61:") > 0 Then
                                    dl_Pozycji_Wyciagu_Dokument = InStr(Mid(Raport_Inaczej_Podzielony, 5), ":61:") + 7
                                ElseIf InStr(Raport_Inaczej_Podzielony, ":62F:") > 0 Then
                                    dl_Pozycji_Wyciagu_Dokument = InStr(Raport_Inaczej_Podzielony, ":62F:") + 8
                                End If

                                ' Example: for ":61:AAAA:61:BBBB" the inner search on
                                ' "AAAA:61:BBBB" returns 5, so the tag is at 9 and the length is
                                ' 12. The slice is ":61:AAAA:61:", and the trailing tag later
                                ' bounds the last ^ subfield.
                                Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita = Mid(Raport_Inaczej_Podzielony, 1, dl_Pozycji_Wyciagu_Dokument).Trim


                                Dim Pozycje_Wyciagu_and_Tranzakcje_Wyciagu As New JK_Bibliotekax_4.JK_Struktury.JK_MT940_Wyciagi_Class.JK_MT940_Pozycja_Element

                                'ustawiam unikatowy ID dla rekordu importu (uzywane beda do identyfikacji danych w bazie podczas importowania plikow)
                                Pozycje_Wyciagu_and_Tranzakcje_Wyciagu.Guid = System.Guid.NewGuid

                                '### Data waluty ###
                                Pozycje_Wyciagu_and_Tranzakcje_Wyciagu.Data_Waluty = "20" + Mid(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, 5, 2) + "-" + Mid(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, 7, 2) + "-" + Mid(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, 9, 2)
                                ' The slice starts with ":61:" and YYMMDD, so ":61:230131..."
                                ' gives Data_Waluty "2023-01-31". Dropping 10 characters leaves
                                ' the MMDD entry date at the front.
                                Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita = Mid(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, 11)

                                '### Data ksiegowania ###
                                Pozycje_Wyciagu_and_Tranzakcje_Wyciagu.Data_Ksiegowania = Year(Pozycje_Wyciagu_and_Tranzakcje_Wyciagu.Data_Waluty) & "-" & Mid(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, 1, 2) & "-" & Mid(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, 3, 2)
                                ' The year comes from the value date, converted by Year(), and
                                ' month and day from the entry date; value date 2023-01-31 with
                                ' "0131" gives "2023-01-31".
                                Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita = Mid(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, 5)

                                '### Kod kodzku waluty ###
                                Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita = Mid(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, 7)

                                ' The mark is compared after Trim and ToUpper. Only "C" becomes
                                ' Kredyt; "D" and every other character become Debet.
                                Pozycje_Wyciagu_and_Tranzakcje_Wyciagu.Kierunek = IIf(Mid(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, 1, 1).Trim.ToUpper = "C", JK_Bibliotekax_4.JK_Struktury.JK_MT940_Wyciagi_Class.JK_MT940_Pozycja_Element.Kierunek_Kwoty.Kredyt, JK_Bibliotekax_4.JK_Struktury.JK_MT940_Wyciagi_Class.JK_MT940_Pozycja_Element.Kierunek_Kwoty.Debet)  'dla MT940 C (credit/uznanie) dodatnia, D (debit/debetowanie)
                                Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita = Mid(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, 2)

                                ' The 13 characters are kept as Litera_Kodu_Waluty only when they
                                ' do not begin with "N00"; otherwise the field stays at its
                                ' default.
                                If Mid(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, 1, 3) <> "N00" Then
                                    Pozycje_Wyciagu_and_Tranzakcje_Wyciagu.Litera_Kodu_Waluty = Mid(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, 1, 13)
                                End If

                                ' Three characters are dropped whether or not they were stored
                                ' above.
                                Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita = Mid(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, 4)
                                ' The amount runs up to the first "N", which starts the
                                ' transaction type; "1234,56NTRF..." gives "1234,56".
                                Pozycje_Wyciagu_and_Tranzakcje_Wyciagu.Kwota = Mid(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, 1, InStr(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, "N") - 1)

                                Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita = Mid(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, InStr(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, "N"))
                                ' The code is the four characters starting at that "N", for
                                ' example "NTRF".
                                Pozycje_Wyciagu_and_Tranzakcje_Wyciagu.Kod_Tranzakcji = Mid(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, 1, 4).Trim

                                Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita = Mid(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, 5)
                                ' With "//" the customer reference lies before it and the bank
                                ' reference after it, up to ":86:". Without "//", both references
                                ' receive the same text before ":86:".
                                If InStr(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, "//") > 0 Then
                                    Pozycje_Wyciagu_and_Tranzakcje_Wyciagu.Referencje_klienta = Mid(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, 1, InStr(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, "//") - 1).Trim
                                    Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita = Mid(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, InStr(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, "//") + 2)
                                    Pozycje_Wyciagu_and_Tranzakcje_Wyciagu.Referencje_banku = Mid(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, 1, InStr(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, ":86:") - 1).Trim
                                Else
                                    Pozycje_Wyciagu_and_Tranzakcje_Wyciagu.Referencje_klienta = Mid(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, 1, InStr(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, ":86:") - 1).Trim
                                    Pozycje_Wyciagu_and_Tranzakcje_Wyciagu.Referencje_banku = Mid(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, 1, InStr(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, ":86:") - 1).Trim
                                End If

                                '### Info
                                Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita = Mid(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, InStr(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, ":86:") + 4)


                                ' The working text now starts after ":86:", and its first four
                                ' characters are skipped before the ^ subfields are searched.
                                Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita = Mid(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, 5)
                                Dim Pozycje_Wyciagu_CDN_Dodatkowy_Opis As String = ""

                                ' Subfields are taken in the fixed order ^00, ^20 to ^28, and each
                                ' hit cuts the working text past its marker. A subfield that
                                ' appears before an earlier-found one is therefore missed. The
                                ' value runs to the next "^", else to the next ":61:" or ":62F:"
                                ' carried by the slice, else to the end. For example,
                                ' "TRANSFER^20INV 1^30" gives "TRANSFER" and then "INV 1", and
                                ' JK_Czy_Puste is applied to the text gathered so far with a space
                                ' before the new part is appended.
                                If InStr(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, "^00") > 0 Then
                                    Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita = Mid(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, InStr(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, "^00") + 3)
                                    Pozycje_Wyciagu_CDN_Dodatkowy_Opis = JK_Czy_Puste(Pozycje_Wyciagu_CDN_Dodatkowy_Opis, " ", True) & Mid(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, 1, IIf(InStr(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, "^") > 0, InStr(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, "^"), IIf(InStr(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, ":61:") > 0, InStr(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, ":61:"), IIf(InStr(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, ":62F:") > 0, InStr(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, ":62F:"), 100000))) - 1).Trim
                                End If
                                If InStr(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, "^20") > 0 Then
                                    Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita = Mid(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, InStr(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, "^20") + 3)
                                    Pozycje_Wyciagu_CDN_Dodatkowy_Opis = JK_Czy_Puste(Pozycje_Wyciagu_CDN_Dodatkowy_Opis, " ", True) & Mid(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, 1, IIf(InStr(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, "^") > 0, InStr(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, "^"), IIf(InStr(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, ":61:") > 0, InStr(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, ":61:"), IIf(InStr(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, ":62F:") > 0, InStr(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, ":62F:"), 100000))) - 1).Trim
                                End If
                                If InStr(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, "^21") > 0 Then
                                    Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita = Mid(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, InStr(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, "^21") + 3)
                                    Pozycje_Wyciagu_CDN_Dodatkowy_Opis = JK_Czy_Puste(Pozycje_Wyciagu_CDN_Dodatkowy_Opis, " ", True) & Mid(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, 1, IIf(InStr(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, "^") > 0, InStr(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, "^"), IIf(InStr(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, ":61:") > 0, InStr(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, ":61:"), IIf(InStr(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, ":62F:") > 0, InStr(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, ":62F:"), 100000))) - 1).Trim
                                End If
                                If InStr(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, "^22") > 0 Then
                                    Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita = Mid(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, InStr(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, "^22") + 3)
                                    Pozycje_Wyciagu_CDN_Dodatkowy_Opis = JK_Czy_Puste(Pozycje_Wyciagu_CDN_Dodatkowy_Opis, " ", True) & Mid(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, 1, IIf(InStr(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, "^") > 0, InStr(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, "^"), IIf(InStr(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, ":61:") > 0, InStr(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, ":61:"), IIf(InStr(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, ":62F:") > 0, InStr(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, ":62F:"), 100000))) - 1).Trim
                                End If
                                If InStr(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, "^23") > 0 Then
                                    Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita = Mid(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, InStr(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, "^23") + 3)
                                    Pozycje_Wyciagu_CDN_Dodatkowy_Opis = JK_Czy_Puste(Pozycje_Wyciagu_CDN_Dodatkowy_Opis, " ", True) & Mid(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, 1, IIf(InStr(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, "^") > 0, InStr(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, "^"), IIf(InStr(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, ":61:") > 0, InStr(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, ":61:"), IIf(InStr(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, ":62F:") > 0, InStr(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, ":62F:"), 100000))) - 1).Trim
                                End If
                                If InStr(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, "^24") > 0 Then
                                    Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita = Mid(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, InStr(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, "^24") + 3)
                                    Pozycje_Wyciagu_CDN_Dodatkowy_Opis = JK_Czy_Puste(Pozycje_Wyciagu_CDN_Dodatkowy_Opis, " ", True) & Mid(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, 1, IIf(InStr(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, "^") > 0, InStr(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, "^"), IIf(InStr(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, ":61:") > 0, InStr(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, ":61:"), IIf(InStr(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, ":62F:") > 0, InStr(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, ":62F:"), 100000))) - 1).Trim
                                End If
                                If InStr(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, "^25") > 0 Then
                                    Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita = Mid(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, InStr(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, "^25") + 3)
                                    Pozycje_Wyciagu_CDN_Dodatkowy_Opis = JK_Czy_Puste(Pozycje_Wyciagu_CDN_Dodatkowy_Opis, " ", True) & Mid(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, 1, IIf(InStr(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, "^") > 0, InStr(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, "^"), IIf(InStr(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, ":61:") > 0, InStr(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, ":61:"), IIf(InStr(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, ":62F:") > 0, InStr(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, ":62F:"), 100000))) - 1).Trim
                                End If
                                If InStr(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, "^26") > 0 Then
                                    Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita = Mid(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, InStr(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, "^26") + 3)
                                    Pozycje_Wyciagu_CDN_Dodatkowy_Opis = JK_Czy_Puste(Pozycje_Wyciagu_CDN_Dodatkowy_Opis, " ", True) & Mid(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, 1, IIf(InStr(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, "^") > 0, InStr(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, "^"), IIf(InStr(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, ":61:") > 0, InStr(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, ":61:"), IIf(InStr(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, ":62F:") > 0, InStr(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, ":62F:"), 100000))) - 1).Trim
                                End If
                                If InStr(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, "^27") > 0 Then
                                    Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita = Mid(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, InStr(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, "^27") + 3)
                                    Pozycje_Wyciagu_CDN_Dodatkowy_Opis = JK_Czy_Puste(Pozycje_Wyciagu_CDN_Dodatkowy_Opis, " ", True) & Mid(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, 1, IIf(InStr(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, "^") > 0, InStr(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, "^"), IIf(InStr(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, ":61:") > 0, InStr(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, ":61:"), IIf(InStr(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, ":62F:") > 0, InStr(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, ":62F:"), 100000))) - 1).Trim
                                End If
                                ' Markers other than ^00, ^20 to ^28 and ^38 are never searched
                                ' for, so text bounded by them does not reach the element.
                                If InStr(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, "^28") > 0 Then
                                    Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita = Mid(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, InStr(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, "^28") + 3)
                                    Pozycje_Wyciagu_CDN_Dodatkowy_Opis = JK_Czy_Puste(Pozycje_Wyciagu_CDN_Dodatkowy_Opis, " ", True) & Mid(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, 1, IIf(InStr(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, "^") > 0, InStr(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, "^"), IIf(InStr(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, ":61:") > 0, InStr(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, ":61:"), IIf(InStr(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, ":62F:") > 0, InStr(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, ":62F:"), 100000))) - 1).Trim
                                End If

                                '###
                                If InStr(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, "^38") > 0 Then
                                    ' ^38 is searched after the ^28 cut, so it is found only when
                                    ' it follows the text subfields. Its value is bounded first by
                                    ' ":26:", then by "^", ":61:" or ":62F:".
                                    Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita = Mid(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, InStr(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, "^38") + 3)
                                    Pozycje_Wyciagu_and_Tranzakcje_Wyciagu.Rachunek_Klienta = Mid(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, 1, IIf(InStr(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, ":26:") > 0, InStr(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, ":26:"), IIf(InStr(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, "^") > 0, InStr(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, "^"), IIf(InStr(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, ":61:") > 0, InStr(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, ":61:"), IIf(InStr(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, ":62F:") > 0, InStr(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, ":62F:"), 100000)))) - 1).Trim
                                End If
                                ' Dodatkowy_opis receives the space-joined text of the ^00 to ^28
                                ' subfields, trimmed once more.
                                Pozycje_Wyciagu_and_Tranzakcje_Wyciagu.Dodatkowy_opis = Pozycje_Wyciagu_CDN_Dodatkowy_Opis.Trim


                                Pozycje_Wyciagu.Dodaj_Element_Pozycji(Pozycje_Wyciagu_and_Tranzakcje_Wyciagu)

                                ' The next pass starts at the following ":61:", or just after
                                ' ":62F:", because dl_Pozycji_Wyciagu_Dokument - 3 is the position
                                ' of that tag. Text of four characters or fewer is left as it is
                                ' and ends the loop.
                                If Raport_Inaczej_Podzielony.Length > 4 Then
                                    Raport_Inaczej_Podzielony = Mid(Raport_Inaczej_Podzielony, dl_Pozycji_Wyciagu_Dokument - 3)
                                End If

                            Catch ex As Exception
                                ' An item-level exception hides progress, shows the message and
                                ' jumps to Wyjscie. The remaining items and files are not read,
                                ' and the return value keeps whatever an earlier file set.
                                JK_Progres_Ukryj(JK_Progres)
                                JK_Komunikat(, , "Błąd", ex.Message)
                                GoTo Wyjscie
                            End Try

                        Loop

                        ' The group is attached to the statement, and its elements are also copied
                        ' into the flat list that other code reads.
                        Wyciag.Dodaj_Pozycje(Pozycje_Wyciagu)
                        Dokumenty_MT940_Wyciagi_Pozycje.AddRange(Pozycje_Wyciagu.Elementy)
                    Else
                        ' Without items, Saldo_Otwarcia becomes the raw text before ":62F:" with
                        ' line breaks turned into spaces. At this point that text still begins at
                        ' the ":60F:" tag when that tag was found.
                        Wyciag.Saldo_Otwarcia = Mid(Raport_Rozbity, 1, InStr(Raport_Rozbity, ":62F:") - 1).Trim.Replace(vbCrLf, " ").Replace(vbLf, " ").Replace(vbCr, " ")
                    End If

                    Raport_Rozbity = Mid(Raport_Rozbity, InStr(Raport_Rozbity, ":62F:") + 5)
                    ' After the tag, Mid from 11 skips the D/C mark, date and currency;
                    ' "C230131PLN5000,00" + CRLF + ":64:" gives "5000,00". A ":64:" must follow;
                    ' otherwise Mid receives a negative length and the file's Catch reports it.
                    Wyciag.Saldo_Koncowe = Mid(Mid(Raport_Rozbity, 11), 1, InStr(Mid(Raport_Rozbity, 11), ":64:") - 1).Trim

                    ' The statement date comes from characters 2 to 7 after ":62F:", the YYMMDD of
                    ' the closing balance; "C230131" gives "2023-01-31".
                    Wyciag.Data_Wyciagu = "20" + Mid(Raport_Rozbity, 2, 2) + "-" + Mid(Raport_Rozbity, 4, 2) + "-" + Mid(Raport_Rozbity, 6, 2)
                    Dokumenty_MT940_Wyciagi.DodajWyciag(Wyciag)

                    If raport.Length > 4 Then
                        ' Removing the first three characters breaks this statement's own ":20:",
                        ' so the next pass lands on the following statement. A tail of four
                        ' characters or fewer empties raport and ends the loop.
                        raport = Mid(raport, 4).Trim
                    Else
                        raport = ""
                    End If

                Loop

                _Form.Button_Zapisz.Enabled = True
                Wczytaj_PLIK_PROFFICE_MT940 = True

            Catch ex As Exception
                ' A file-level error is reported and the loop continues with the next file; the
                ' button stays as the last successful file left it.
                JK_Progres_Ukryj(JK_Progres)
                JK_Komunikat(, , "Błąd", ex.Message)

            End Try

            ' Progress is hidden after every file, whether it succeeded or not.
            JK_Progres_Ukryj(JK_Progres)
        Next

        oo()

' Reached by falling through after all files or from the item-level error jump; the function
' returns whatever its name was last set to.
Wyjscie:


    End Function

    ''' <summary>
    ''' Parses MT940 text in two layouts. The file is split into documents on Chr(1) and each
    ''' document into statements on ":20:". A statement whose leading reference reads "MT940" uses ~
    ''' coded :86: subfields; any other uses ;-separated labelled :86: fields. Each item gets its
    ''' own group, and Guids link elements to groups and statements.
    ''' </summary>
    Function Wczytaj_PLIK_mBank_MT940_v1_3(ByVal _Form As Object, ByVal _maska_plikow As String, ByVal _rozszerzenie As String) As Boolean
        Wczytaj_PLIK_mBank_MT940_v1_3 = False
        ' The progress bar and the database combo box are read from the default instance Form1,
        ' not from _Form; both loader variants of this layout depend on that form existing.
        Form1.TS_ProgressBar.Visible = True
        _Form.Button_Zapisz.Text = "Rozpocznij import"
        _Form.Button_Zapisz.Enabled = False

        Dim File_List() As String = {}
        Dim File_Path As String = Rejestr_Odczytaj_DopiszJakNieMa("Ostatnio użyta ścieżka [mBank (MT940)]", "")
        File_Path = IIf(File_Path.Trim <> "", JK_LastChar(File_Path.Trim, "\"), "")

        If _Form.CheckBox1.Checked = False Then
            ' The status strip text differs between single-file and folder mode, so the user sees
            ' which kind of load is running.
            JK_Bibliotekax_4.Form_Pusta_Module.TSL_Status_Ustaw_IkoneTekst(_Form, My.Resources.STOPY_16x16, "Wczytywanie danych z pliku...", False, False)

            '### Windows File
            With _Form.OpenFileDialog1
                .InitialDirectory = File_Path
                .Filter = _maska_plikow
                .FileName = _rozszerzenie
            End With

            ' Unlike Wczytaj_PLIK_PROFFICE_MT940, this loader requires an OK result as well as a
            ' FileName that differs from the preset pattern.
            If _Form.OpenFileDialog1.ShowDialog() = Windows.Forms.DialogResult.OK AndAlso _Form.OpenFileDialog1.FileName <> _rozszerzenie Then
                Rejestr_Zapisz("Ostatnio użyta ścieżka [mBank (MT940)]", _Form.OpenFileDialog1.FileName.Replace(_Form.OpenFileDialog1.SafeFileName, ""), False)

                File_List = New String() {_Form.OpenFileDialog1.FileName}
            End If

        Else
            JK_Bibliotekax_4.Form_Pusta_Module.TSL_Status_Ustaw_IkoneTekst(_Form, My.Resources.STOPY_16x16, "Wczytywanie danych z plików...", False, False)

            '### Windows Folder
            With _Form.FolderBrowserDialog1
                .SelectedPath = File_Path
            End With

            ' The keystroke is queued before ShowDialog, so it is processed once the folder
            ' dialog's message loop runs.
            Windows.Forms.SendKeys.Send("{RIGHT}")

            ' A blank selected path is refused even after OK, so File_List stays empty.
            If _Form.FolderBrowserDialog1.ShowDialog = Windows.Forms.DialogResult.OK AndAlso _Form.FolderBrowserDialog1.SelectedPath.Trim <> "" Then
                Rejestr_Zapisz("Ostatnio użyta ścieżka [mBank (MT940)]", _Form.FolderBrowserDialog1.SelectedPath.Trim, False)
                File_List = IO.Directory.GetFiles(_Form.FolderBrowserDialog1.SelectedPath, _rozszerzenie)
            End If

        End If

        _Form.Refresh()

        ' The flag records any file-level exception and chooses the final status icon and message.
        Dim czy_jest_blad As Boolean = False

        '#Czysczenie listy wczytanych raportow.
        Dokumenty_MT940_Wyciagi = Nothing
        Dokumenty_MT940_Wyciagi_Pozycje = New List(Of JK_Bibliotekax_4.JK_Struktury.JK_MT940_Wyciagi_Class.JK_MT940_Pozycja_Element)

        ' Holds the bare file name so the status text can show which file is being read.
        Dim Nazwa_Pliku As String = ""

        'mBANK
        For Each s_File_Path As String In File_List
            ' DoEvents lets the form repaint and handle input between files and, further down,
            ' between statements and items.
            Application.DoEvents()

            Nazwa_Pliku = Mid(s_File_Path, InStrRev(s_File_Path, "\") + 1)

            If _Form.CheckBox1.Checked = False Then
                _Form.Button_Zapisz.Text = "Rozpocznij import" & vbCrLf & "(" & Mid(s_File_Path, InStrRev(s_File_Path, "\") + 1) & ")"
            End If

            Try
                '## mBank MT940
                '  Tresc generowana przez mBank moze rozni sie od tresci generowanej przez inne banki np. Pekao
                Dim fileReader As System.IO.StreamReader

                ' Encoding.Default is used, so the decoding depends on the runtime's default
                ' encoding rather than on the fixed code page used by Wczytaj_PLIK_PROFFICE_MT940.
                fileReader = My.Computer.FileSystem.OpenTextFileReader(s_File_Path, System.Text.Encoding.Default) 'kodowanie windowsowe 1250 jest kluczowe
                Dim stringReader As String = fileReader.ReadToEnd
                fileReader.Close()

                Dim raport As String = stringReader

                ' Chr(1) is the ASCII SOH control character; the text between occurrences is
                ' treated as a separate document, and empty pieces are dropped.
                For Each Dokument_Pliku As String In JK_Split(raport, Chr(1), StringSplitOptions.RemoveEmptyEntries)

                    Application.DoEvents()

                    Dim Raport_Rozbity As String = ""
                    Dim Pozycje_Wyciagu_Grupa As New JK_Bibliotekax_4.JK_Struktury.JK_MT940_Wyciagi_Class.JK_MT940_Pozycja

                    '### Opisuje DOKUMENT Z PLIKU MT940, w jednym pliku moze byc kilka dokumentow
                    For Each r As String In JK_Split(Dokument_Pliku.Trim.Replace(vbCrLf, " ").Replace(vbLf, " ").Replace(vbCr, " "), ":20:", StringSplitOptions.RemoveEmptyEntries)
                        JK_Bibliotekax_4.Form_Pusta_Module.TSL_Status_Ustaw_IkoneTekst(_Form, My.Resources.STOPY_16x16, "Wczytywanie pozycji wyciągu (" & Nazwa_Pliku & ")...", False, False)
                        Application.DoEvents()

                        Dim Wyciag As New JK_Bibliotekax_4.JK_Struktury.JK_MT940_Wyciagi_Class.JK_MT940_Wyciag
                        Dim Pozycje_Wyciagu_Blok As String
                        Dim Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita As String

                        Wyciag.Guid = Guid.NewGuid
                        ' After the ":20:" split, r starts with the statement reference, so the
                        ' text before the first colon decides the layout; "MT940 :25:..." gives
                        ' "MT940".
                        Raport_Rozbity = Mid(r, 1, InStr(r, ":") - 1).Trim
                        If Raport_Rozbity = "MT940" Then
                            ' The database name is the key of the item selected in Form1's combo
                            ' box, read late-bound.
                            Wyciag.Nazwa_Bazy_CDN = Form1.ComboBox_Bazy_Wielofirmowosc.SelectedItem.key

                            '### NUMER RACHUNKU
                            Raport_Rozbity = Mid(r, InStr(r, ":25:") + Len(":25:")).Trim
                            ' Mid keeps text up to and including the space before the next tag,
                            ' then Trim removes that space; "/PL12345678 :28C:" gives
                            ' "/PL12345678".
                            Raport_Rozbity = Mid(Raport_Rozbity, 1, InStr(Raport_Rozbity, " :")).Trim
                            Raport_Rozbity = Raport_Rozbity.Replace("/", "")
                            ' After the slashes are removed, "PL12345678" starts with letters, so
                            ' the first two characters are dropped, giving "12345678". A value
                            ' that starts with two digits is kept whole.
                            Wyciag.Numer_Rachunku = IIf(IsNumeric(Mid(Raport_Rozbity, 1, 2)), Raport_Rozbity, Mid(Raport_Rozbity, 3))

                            '### NUMER WYCIAGU
                            Raport_Rozbity = Mid(r, InStr(r, ":28C:") + Len(":28C:")).Trim
                            Raport_Rozbity = Mid(Raport_Rozbity, 1, InStr(Raport_Rozbity, " :")).Trim
                            Wyciag.Numer_Wyciągu = Raport_Rozbity

                            '### SALDO POCZATKOWE
                            Raport_Rozbity = Mid(r, InStr(r, ":60F:") + Len(":60F:")).Trim
                            Raport_Rozbity = Mid(Raport_Rozbity, 1, InStr(Raport_Rozbity, " :")).Trim
                            ' Characters 1 to 10 are the D/C mark, YYMMDD and currency, so the
                            ' amount starts at 11 and a "D" adds a minus sign; "D230131PLN1234,56"
                            ' gives "-1234,56".
                            Wyciag.Saldo_Otwarcia = IIf(Mid(Raport_Rozbity, 1, 1) = "D", "-", "") & Mid(Raport_Rozbity, 11)

                            '### DATA WYCIAGU
                            Raport_Rozbity = "20" + Mid(Raport_Rozbity, 2, 6)
                            ' The statement date is taken from the opening balance's YYMMDD:
                            ' "230131" becomes "20230131" and then "2023-01-31".
                            Wyciag.Data_Wyciagu = Mid(Raport_Rozbity, 1, 4) + "-" + Mid(Raport_Rozbity, 5, 2) + "-" + Mid(Raport_Rozbity, 7, 2)

                            ' This layout sets no available balance, so zero is stored.
                            Wyciag.Saldo_Dostepne = 0.0

                            '### SALDO KONCOWE
                            Raport_Rozbity = Mid(r, InStr(r, ":62F:") + Len(":62F:")).Trim
                            ' The closing balance can be the last field, with no following " :",
                            ' and is then kept whole.
                            If InStr(Raport_Rozbity, " :") > 0 Then
                                Raport_Rozbity = Mid(Raport_Rozbity, 1, InStr(Raport_Rozbity, " :")).Trim
                            End If
                            Wyciag.Saldo_Koncowe = IIf(Mid(Raport_Rozbity, 1, 1) = "D", "-", "") & Mid(Raport_Rozbity, 11)

                            ' The item block runs from the first ":61:" to just before the last
                            ' ":62F:", found with InStrRev.
                            Pozycje_Wyciagu_Blok = Mid(r, InStr(r, ":61:"))
                            Pozycje_Wyciagu_Blok = Mid(Pozycje_Wyciagu_Blok, 1, InStrRev(Pozycje_Wyciagu_Blok, ":62F:") - 1)

                            For Each Pozycje_Wyciagu_Dokument As String In JK_Split(Pozycje_Wyciagu_Blok, ":61:", StringSplitOptions.RemoveEmptyEntries)
                                Application.DoEvents()

                                ' A new group per item means each group holds exactly one element,
                                ' and every group and element carries the statement's Guid.
                                Pozycje_Wyciagu_Grupa = New JK_Bibliotekax_4.JK_Struktury.JK_MT940_Wyciagi_Class.JK_MT940_Pozycja
                                Pozycje_Wyciagu_Grupa.Guid = Guid.NewGuid
                                Pozycje_Wyciagu_Grupa.Guid_Wyciag = Wyciag.Guid

                                '### Data Waluty
                                Dim p2 As Integer = InStr(Pozycje_Wyciagu_Dokument, ":86:")

                                ' The item head is bounded by ":86:" when present, otherwise by
                                ' the item's length, and line breaks become spaces.
                                If p2 = 0 Then p2 = Pozycje_Wyciagu_Dokument.Length

                                Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita = Mid(Pozycje_Wyciagu_Dokument, 1, p2 - 1).Trim.Replace(vbCrLf, " ").Replace(vbLf, " ").Replace(vbCr, " ")
                                Dim Pozycje_Wyciagu_and_Tranzakcje_Wyciagu_Podstawa As New JK_Bibliotekax_4.JK_Struktury.JK_MT940_Wyciagi_Class.JK_MT940_Pozycja_Element

                                Pozycje_Wyciagu_and_Tranzakcje_Wyciagu_Podstawa.Guid = Guid.NewGuid
                                Pozycje_Wyciagu_and_Tranzakcje_Wyciagu_Podstawa.Guid_Pozycja = Pozycje_Wyciagu_Grupa.Guid
                                Pozycje_Wyciagu_and_Tranzakcje_Wyciagu_Podstawa.Guid_Wyciag = Wyciag.Guid

                                Pozycje_Wyciagu_and_Tranzakcje_Wyciagu_Podstawa.Data_Waluty = "20" + Mid(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, 1, 2) + "-" + Mid(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, 3, 2) + "-" + Mid(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, 5, 2)
                                Pozycje_Wyciagu_and_Tranzakcje_Wyciagu_Podstawa.Data_Ksiegowania = "20" + Mid(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, 1, 2) + "-" + Mid(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, 7, 2) + "-" + Mid(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, 9, 2)

                                ' Here only "D" at position 11 means Debet and every other
                                ' character means Kredyt, the opposite default from
                                ' Wczytaj_PLIK_PROFFICE_MT940. Position 12 is stored as
                                ' Litera_Kodu_Waluty.
                                Pozycje_Wyciagu_and_Tranzakcje_Wyciagu_Podstawa.Kierunek = IIf(Mid(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, 11, 1) = "D", JK_Bibliotekax_4.JK_Struktury.JK_MT940_Wyciagi_Class.JK_MT940_Pozycja_Element.Kierunek_Kwoty.Debet, JK_Bibliotekax_4.JK_Struktury.JK_MT940_Wyciagi_Class.JK_MT940_Pozycja_Element.Kierunek_Kwoty.Kredyt)
                                Pozycje_Wyciagu_and_Tranzakcje_Wyciagu_Podstawa.Litera_Kodu_Waluty = Mid(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, 12, 1)

                                Raport_Rozbity = Mid(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, 13)
                                ' The amount ends two digits after the first comma;
                                ' "100,00NTRF..." gives "100,00". An amount with a different
                                ' number of decimals is cut at that fixed length.
                                Pozycje_Wyciagu_and_Tranzakcje_Wyciagu_Podstawa.Kwota = Mid(Raport_Rozbity, 1, InStr(Raport_Rozbity, ",") + 2)

                                Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita = Mid(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, InStr(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, ",") + 3)
                                ' Skipping past the comma and its two decimals leaves the
                                ' four-character code, for example "NTRF".
                                Pozycje_Wyciagu_and_Tranzakcje_Wyciagu_Podstawa.Kod_Tranzakcji = Mid(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, 1, 4)

                                Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita = Mid(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, 5)
                                If InStr(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, "//") = 0 Then   'numer ref klienta (pole Kr nadawcy moze nie wystepowac)
                                    Pozycje_Wyciagu_and_Tranzakcje_Wyciagu_Podstawa.Referencje_klienta = Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita
                                Else
                                    ' "NONREF//12345" gives customer reference "NONREF", and the
                                    ' working text moves past "//" to the bank reference.
                                    Pozycje_Wyciagu_and_Tranzakcje_Wyciagu_Podstawa.Referencje_klienta = Mid(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, 1, InStr(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, "//") - 1)
                                    Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita = Mid(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, InStr(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, "//") + 2)
                                    'numer ref banku
                                    If InStr(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, vbLf) > 0 Then
                                        Pozycje_Wyciagu_and_Tranzakcje_Wyciagu_Podstawa.Referencje_banku = Mid(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, 1, InStr(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, vbLf) - 1)
                                        Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita = Mid(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, InStr(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, vbLf))
                                        Pozycje_Wyciagu_and_Tranzakcje_Wyciagu_Podstawa.Dodatkowy_opis = Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita 'opis tranzakcji
                                    Else
                                        Pozycje_Wyciagu_and_Tranzakcje_Wyciagu_Podstawa.Referencje_banku = Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita
                                    End If
                                End If

                                '### OPIS TRANSAKCJI mBANK
                                p2 = InStr(Pozycje_Wyciagu_Dokument, ":86:")
                                If p2 > 0 Then
                                    ' The description is rebuilt with a leading ":86:" and split
                                    ' again, so several ":86:" blocks in one item are all read.
                                    ' The split result is taken once, so reassigning
                                    ' Raport_Rozbity inside the loops does not disturb the
                                    ' iteration.
                                    Raport_Rozbity = ":86:" & Mid(Pozycje_Wyciagu_Dokument, p2 + 4)
                                    '### WYPELNIANIE POZOSTALYCH POL (opisy, w tym numery rachunków)
                                    For Each Raport_Rozbity In JK_Split(Raport_Rozbity, ":86:", StringSplitOptions.RemoveEmptyEntries)
                                        Application.DoEvents()

                                        For Each Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Opis_Dane_Elementy As String In JK_Split(Raport_Rozbity, "~", StringSplitOptions.RemoveEmptyEntries)
                                            ' Each "~" piece starts with a two-character code, and
                                            ' the value is the rest with line breaks flattened.
                                            Raport_Rozbity = Mid(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Opis_Dane_Elementy, 3).Trim.Replace(vbCrLf, " ").Replace(vbLf, " ").Replace(vbCr, " ").Trim

                                            ' Codes 20 to 28 are appended to Opis_Tranzakcji with
                                            ' no separator, 29 sets the account, 32 and 33 build
                                            ' the counterparty, and 34 overwrites Dodatkowy_opis.
                                            Select Case Mid(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Opis_Dane_Elementy, 1, 2).Trim
                                                Case "20", "21", "22", "23", "24", "25", "26", "27", "28"
                                                    'Czesc pola zawierajaca zaimportowany tekst
                                                    If Raport_Rozbity <> "" Then
                                                        Pozycje_Wyciagu_and_Tranzakcje_Wyciagu_Podstawa.Opis_Tranzakcji = Pozycje_Wyciagu_and_Tranzakcje_Wyciagu_Podstawa.Opis_Tranzakcji & Raport_Rozbity
                                                    End If

                                                Case "29"
                                                    Pozycje_Wyciagu_and_Tranzakcje_Wyciagu_Podstawa.Rachunek_Klienta = Raport_Rozbity

                                                ' The first 32/33 piece creates Podmiot. A later
                                                ' piece appends its text to the existing Nazwa, and
                                                ' the joined name is passed to Nazwa_rozbij_na_123
                                                ' again.
                                                Case "32", "33"
                                                    If IsNothing(Pozycje_Wyciagu_and_Tranzakcje_Wyciagu_Podstawa.Podmiot) Then
                                                        Pozycje_Wyciagu_and_Tranzakcje_Wyciagu_Podstawa.Podmiot = New JK_Bibliotekax_4.JK_Struktury.Podmiot
                                                        Pozycje_Wyciagu_and_Tranzakcje_Wyciagu_Podstawa.Podmiot.Nazwa_rozbij_na_123(Raport_Rozbity)
                                                    Else
                                                        Pozycje_Wyciagu_and_Tranzakcje_Wyciagu_Podstawa.Podmiot.Nazwa_rozbij_na_123(Pozycje_Wyciagu_and_Tranzakcje_Wyciagu_Podstawa.Podmiot.Nazwa & Raport_Rozbity)
                                                    End If

                                                Case "34"
                                                    Pozycje_Wyciagu_and_Tranzakcje_Wyciagu_Podstawa.Dodatkowy_opis = Raport_Rozbity

                                                Case "38"
                                                    oo()

                                                ' The address parts are appended to an existing
                                                ' Podmiot, so a 32 or 33 piece must come earlier in
                                                ' the same item.
                                                Case "62", "63"
                                                    Pozycje_Wyciagu_and_Tranzakcje_Wyciagu_Podstawa.Podmiot.Adres.AdresDodatkowy = Pozycje_Wyciagu_and_Tranzakcje_Wyciagu_Podstawa.Podmiot.Adres.AdresDodatkowy & Raport_Rozbity

                                                ' These codes are recognised and their values
                                                ' dropped.
                                                Case "00", "30", "31" 'kod
                                                Case "C22", "C2", "15"    'data dla wyciagu mBank

                                                Case Else
                                                    oo()

                                            End Select

                                        Next

                                    Next

                                End If

                                ' The one-element group is attached to the statement and copied
                                ' into the flat list.
                                Pozycje_Wyciagu_Grupa.Dodaj_Element_Pozycji(Pozycje_Wyciagu_and_Tranzakcje_Wyciagu_Podstawa)
                                Wyciag.Dodaj_Pozycje(Pozycje_Wyciagu_Grupa)
                                Dokumenty_MT940_Wyciagi_Pozycje.AddRange(Pozycje_Wyciagu_Grupa.Elementy)

                            Next

                            '### Dodanie Wyciagu (Dokumentu)
                            Dokumenty_MT940_Wyciagi.DodajWyciag(Wyciag)

                        Else
                            ' Here Raport_Rozbity is the reference before the first colon; its
                            ' characters 3 to 8 are read as YYMMDD, so "XX230131..." gives
                            ' "2023-01-31".
                            Wyciag.Data_Wyciagu = "20" + Mid(Raport_Rozbity, 3, 2) + "-" + Mid(Raport_Rozbity, 5, 2) + "-" + Mid(Raport_Rozbity, 7, 2)
                            Wyciag.Nazwa_Bazy_CDN = Form1.ComboBox_Bazy_Wielofirmowosc.SelectedItem.key

                            '### NUMER RACHUNKU WYCIAGU
                            Raport_Rozbity = Mid(r, InStr(r, ":25:") + Len(":25:")).Trim
                            Raport_Rozbity = Mid(Raport_Rozbity, 1, InStr(Raport_Rozbity, " :")).Trim
                            Raport_Rozbity = Raport_Rozbity.Replace("PL", "")
                            ' "PL" is removed wherever it occurs, then the first two characters
                            ' are dropped unless they are numeric; "PL1234" gives "1234".
                            Wyciag.Numer_Rachunku = IIf(IsNumeric(Mid(Raport_Rozbity, 1, 2)), Raport_Rozbity, Mid(Raport_Rozbity, 3))

                            Raport_Rozbity = Mid(r, InStr(r, ":28C:") + Len(":28C:")).Trim
                            Raport_Rozbity = Mid(Raport_Rozbity, 1, InStr(Raport_Rozbity, " :")).Trim
                            Wyciag.Numer_Wyciągu = Raport_Rozbity

                            '### SALDO POCZATKOWE
                            Raport_Rozbity = Mid(r, InStr(r, ":60F:") + Len(":60F:")).Trim
                            Raport_Rozbity = Mid(Raport_Rozbity, 1, InStr(Raport_Rozbity, " :")).Trim
                            Wyciag.Saldo_Otwarcia = IIf(Mid(Raport_Rozbity, 1, 1) = "D", "-", "") & Mid(Raport_Rozbity, 11)

                            '### SALDO DOSTEPNE
                            Raport_Rozbity = Mid(r, InStr(r, ":64:") + Len(":64:")).Trim
                            ' The available balance ends at " -", the end-of-message dash once
                            ' line breaks are spaces; ":64:C230131PLN900,00 -" gives "900,00",
                            ' with a minus sign only for "D".
                            If InStr(Raport_Rozbity, " -") > 0 Then
                                Raport_Rozbity = Mid(Raport_Rozbity, 1, InStr(Raport_Rozbity, " -")).Trim
                            End If
                            ' The same D/C and offset-11 rule as for the opening and closing
                            ' balances.
                            Wyciag.Saldo_Dostepne = IIf(Mid(Raport_Rozbity, 1, 1) = "D", "-", "") & Mid(Raport_Rozbity, 11)

                            '### SALDO KONCOWE
                            Raport_Rozbity = Mid(r, InStr(r, ":62F:") + Len(":62F:")).Trim
                            If InStr(Raport_Rozbity, " :") > 0 Then
                                Raport_Rozbity = Mid(Raport_Rozbity, 1, InStr(Raport_Rozbity, " :")).Trim
                            End If
                            Wyciag.Saldo_Koncowe = IIf(Mid(Raport_Rozbity, 1, 1) = "D", "-", "") & Mid(Raport_Rozbity, 11)

                            Pozycje_Wyciagu_Blok = Mid(r, InStr(r, ":61:"))
                            Pozycje_Wyciagu_Blok = Mid(Pozycje_Wyciagu_Blok, 1, InStrRev(Pozycje_Wyciagu_Blok, ":62F:") - 1)

                            'gubi sie tu na dlugich tekstach ewentualnego opisu transakcji
                            For Each Pozycje_Wyciagu_Dokument As String In JK_Split(Pozycje_Wyciagu_Blok, ":61:", StringSplitOptions.RemoveEmptyEntries)
                                Application.DoEvents()

                                Pozycje_Wyciagu_Grupa = New JK_Bibliotekax_4.JK_Struktury.JK_MT940_Wyciagi_Class.JK_MT940_Pozycja
                                Pozycje_Wyciagu_Grupa.Guid = Guid.NewGuid
                                Pozycje_Wyciagu_Grupa.Guid_Wyciag = Wyciag.Guid

                                '### Data Waluty
                                Dim p2 As Integer = InStr(Pozycje_Wyciagu_Dokument, ":86:")

                                If p2 = 0 Then p2 = Pozycje_Wyciagu_Dokument.Length

                                ' The item head is parsed exactly as in the MT940 branch: dates,
                                ' direction, funds letter, amount, code and references at the same
                                ' offsets.
                                Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita = Mid(Pozycje_Wyciagu_Dokument, 1, p2 - 1).Trim.Replace(vbCrLf, " ").Replace(vbLf, " ").Replace(vbCr, " ")
                                Dim Pozycje_Wyciagu_and_Tranzakcje_Wyciagu_Podstawa As New JK_Bibliotekax_4.JK_Struktury.JK_MT940_Wyciagi_Class.JK_MT940_Pozycja_Element

                                Pozycje_Wyciagu_and_Tranzakcje_Wyciagu_Podstawa.Guid = Guid.NewGuid
                                Pozycje_Wyciagu_and_Tranzakcje_Wyciagu_Podstawa.Guid_Pozycja = Pozycje_Wyciagu_Grupa.Guid
                                Pozycje_Wyciagu_and_Tranzakcje_Wyciagu_Podstawa.Guid_Wyciag = Wyciag.Guid

                                Pozycje_Wyciagu_and_Tranzakcje_Wyciagu_Podstawa.Data_Waluty = "20" + Mid(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, 1, 2) + "-" + Mid(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, 3, 2) + "-" + Mid(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, 5, 2)
                                Pozycje_Wyciagu_and_Tranzakcje_Wyciagu_Podstawa.Data_Ksiegowania = "20" + Mid(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, 1, 2) + "-" + Mid(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, 7, 2) + "-" + Mid(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, 9, 2)

                                Pozycje_Wyciagu_and_Tranzakcje_Wyciagu_Podstawa.Kierunek = IIf(Mid(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, 11, 1) = "D", JK_Bibliotekax_4.JK_Struktury.JK_MT940_Wyciagi_Class.JK_MT940_Pozycja_Element.Kierunek_Kwoty.Debet, JK_Bibliotekax_4.JK_Struktury.JK_MT940_Wyciagi_Class.JK_MT940_Pozycja_Element.Kierunek_Kwoty.Kredyt)
                                Pozycje_Wyciagu_and_Tranzakcje_Wyciagu_Podstawa.Litera_Kodu_Waluty = Mid(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, 12, 1)

                                Raport_Rozbity = Mid(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, 13)
                                Pozycje_Wyciagu_and_Tranzakcje_Wyciagu_Podstawa.Kwota = Mid(Raport_Rozbity, 1, InStr(Raport_Rozbity, ",") + 2)

                                Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita = Mid(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, InStr(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, ",") + 3)
                                Pozycje_Wyciagu_and_Tranzakcje_Wyciagu_Podstawa.Kod_Tranzakcji = Mid(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, 1, 4)

                                Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita = Mid(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, 5)
                                If InStr(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, "//") = 0 Then   'numer ref klienta (pole Kr nadawcy moze nie wystepowac)
                                    Pozycje_Wyciagu_and_Tranzakcje_Wyciagu_Podstawa.Referencje_klienta = Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita
                                Else
                                    Pozycje_Wyciagu_and_Tranzakcje_Wyciagu_Podstawa.Referencje_klienta = Mid(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, 1, InStr(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, "//") - 1)
                                    Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita = Mid(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, InStr(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, "//") + 2)
                                    'numer ref banku
                                    If InStr(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, vbLf) > 0 Then
                                        Pozycje_Wyciagu_and_Tranzakcje_Wyciagu_Podstawa.Referencje_banku = Mid(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, 1, InStr(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, vbLf) - 1)
                                        Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita = Mid(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, InStr(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, vbLf))
                                        Pozycje_Wyciagu_and_Tranzakcje_Wyciagu_Podstawa.Dodatkowy_opis = Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita 'opis tranzakcji
                                    Else
                                        Pozycje_Wyciagu_and_Tranzakcje_Wyciagu_Podstawa.Referencje_banku = Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita
                                    End If
                                End If

                                '### OPIS TRANSAKCJI
                                p2 = InStr(Pozycje_Wyciagu_Dokument, ":86:")
                                ' In this layout the ":86:" text is a sequence of ;-separated
                                ' labelled fields rather than "~" codes.
                                If p2 > 0 Then
                                    Dim Opis_86 As String = ":86:" & Mid(Pozycje_Wyciagu_Dokument, p2 + 4)
                                    Application.DoEvents()

                                    For Each Opis_86_Czesc As String In JK_Split(Opis_86, ":86:", StringSplitOptions.RemoveEmptyEntries)
                                        Application.DoEvents()

                                        For Each Opis_86_Pole As String In JK_Split(Opis_86_Czesc, ";", StringSplitOptions.RemoveEmptyEntries)
                                            ' Each field is flattened and trimmed before its label
                                            ' is read.
                                            Raport_Rozbity = Opis_86_Pole.Trim.Replace(vbCrLf, " ").Replace(vbLf, " ").Replace(vbCr, " ").Trim

                                            Dim Etykieta As String
                                            If InStr(Raport_Rozbity, ":") > 0 Then
                                                ' The label runs up to and including the first
                                                ' colon; "TYT.: INV 12" gives label "TYT.:" and
                                                ' value "INV 12". A field with no colon gets an
                                                ' empty label.
                                                Etykieta = Mid(Raport_Rozbity, 1, InStr(Raport_Rozbity, ":")).Trim
                                            Else
                                                Etykieta = ""
                                            End If

                                            ' Matching is exact, including spaces: "DATA
                                            ' STEMPLA:" with two spaces is kept in Dodatkowy_opis,
                                            ' while "DATA STEMPLA:" with one space is dropped.
                                            Select Case Etykieta
                                                Case "TYT.:"
                                                    Pozycje_Wyciagu_and_Tranzakcje_Wyciagu_Podstawa.Opis_Tranzakcji = Pozycje_Wyciagu_and_Tranzakcje_Wyciagu_Podstawa.Opis_Tranzakcji & Mid(Raport_Rozbity, Len(Etykieta) + 1).Trim

                                                ' Account pieces are appended, so a number split
                                                ' over several fields is joined without separators.
                                                Case "NA RACH.:", "Z RACH.:"
                                                    Pozycje_Wyciagu_and_Tranzakcje_Wyciagu_Podstawa.Rachunek_Klienta = Pozycje_Wyciagu_and_Tranzakcje_Wyciagu_Podstawa.Rachunek_Klienta & Mid(Raport_Rozbity, Len(Etykieta) + 1).Trim

                                                ' As in the "~" layout, the first name field creates
                                                ' Podmiot and later ones extend its name.
                                                Case "DLA:", "OD:"
                                                    If IsNothing(Pozycje_Wyciagu_and_Tranzakcje_Wyciagu_Podstawa.Podmiot) Then
                                                        Pozycje_Wyciagu_and_Tranzakcje_Wyciagu_Podstawa.Podmiot = New JK_Bibliotekax_4.JK_Struktury.Podmiot
                                                        Pozycje_Wyciagu_and_Tranzakcje_Wyciagu_Podstawa.Podmiot.Nazwa_rozbij_na_123(Mid(Raport_Rozbity, Len(Etykieta) + 1).Trim)
                                                    Else
                                                        Pozycje_Wyciagu_and_Tranzakcje_Wyciagu_Podstawa.Podmiot.Nazwa_rozbij_na_123(Pozycje_Wyciagu_and_Tranzakcje_Wyciagu_Podstawa.Podmiot.Nazwa & Mid(Raport_Rozbity, Len(Etykieta) + 1).Trim)
                                                    End If

                                                ' Listed informational fields and unlabelled ones
                                                ' are kept whole, label included. They are joined
                                                ' with CRLF only when the text already gathered is
                                                ' non-blank; "& """ turns Nothing into an empty
                                                ' string first.
                                                Case "", "KARTA NR:", "ID IPH:", "DATA  STEMPLA:", "REF. MT103:", "KWOTA:", "NA KWOTĘ:"
                                                    Pozycje_Wyciagu_and_Tranzakcje_Wyciagu_Podstawa.Dodatkowy_opis = Pozycje_Wyciagu_and_Tranzakcje_Wyciagu_Podstawa.Dodatkowy_opis & (IIf((Pozycje_Wyciagu_and_Tranzakcje_Wyciagu_Podstawa.Dodatkowy_opis & "").Trim <> "", vbCrLf, "") & Raport_Rozbity.Trim)

                                                ' The whole trimmed field, label included, is
                                                ' appended to Litera_Kodu_Waluty.
                                                Case "KARTA WALUTA:", "WALUTA:"
                                                    Pozycje_Wyciagu_and_Tranzakcje_Wyciagu_Podstawa.Litera_Kodu_Waluty = Pozycje_Wyciagu_and_Tranzakcje_Wyciagu_Podstawa.Litera_Kodu_Waluty & Raport_Rozbity.Trim

                                                Case "62", "63"
                                                    Pozycje_Wyciagu_and_Tranzakcje_Wyciagu_Podstawa.Podmiot.Adres.AdresDodatkowy = Pozycje_Wyciagu_and_Tranzakcje_Wyciagu_Podstawa.Podmiot.Adres.AdresDodatkowy & Raport_Rozbity

                                                ' These date labels are recognised and dropped.
                                                Case "DATA STEMPLA:", "DATA NOSTRO:"

                                                ' The TNR value is appended to the customer
                                                ' reference taken from the ":61:" head.
                                                Case "TNR:"
                                                    Pozycje_Wyciagu_and_Tranzakcje_Wyciagu_Podstawa.Referencje_klienta = Pozycje_Wyciagu_and_Tranzakcje_Wyciagu_Podstawa.Referencje_klienta & Mid(Raport_Rozbity, Len(Etykieta) + 1).Trim

                                                Case Else
                                                    oo()

                                            End Select

                                        Next

                                    Next

                                End If

                                Pozycje_Wyciagu_Grupa.Dodaj_Element_Pozycji(Pozycje_Wyciagu_and_Tranzakcje_Wyciagu_Podstawa)
                                Wyciag.Dodaj_Pozycje(Pozycje_Wyciagu_Grupa)
                                Dokumenty_MT940_Wyciagi_Pozycje.AddRange(Pozycje_Wyciagu_Grupa.Elementy)

                            Next

                            '### Dodanie Wyciagu (Dokumentu)
                            Dokumenty_MT940_Wyciagi.DodajWyciag(Wyciag)
                        End If

                    Next

                Next

                _Form.Button_Zapisz.Enabled = True
                Wczytaj_PLIK_mBank_MT940_v1_3 = True

            Catch ex As Exception
                ' The flag only affects the final status message; the other files are still read.
                czy_jest_blad = True

                JK_Progres_Ukryj(JK_Progres)
                JK_Komunikat(, , "Błąd", ex.Message)
            End Try

            JK_Progres_Ukryj(JK_Progres)
        Next

        ' Button_Zapisz.Enabled tells whether any file parsed. With one file parsed and another
        ' failing, the second branch shows the red error status. With no error and nothing parsed,
        ' as after a cancelled dialog, the status is cleared.
        If czy_jest_blad = False And _Form.Button_Zapisz.Enabled = True Then
            JK_Bibliotekax_4.Form_Pusta_Module.TSL_Status_Ustaw_IkoneTekst(_Form, My.Resources.META_ZIELONA_16x16, "Dane wczytane.", False, True)
        ElseIf czy_jest_blad = True And _Form.Button_Zapisz.Enabled = True Then
            JK_Bibliotekax_4.Form_Pusta_Module.TSL_Status_Ustaw_IkoneTekst(_Form, My.Resources.META_CZERWONA_16x16, "Wczytywanie danych zakończone z błędem!", True, False)
        ElseIf czy_jest_blad = True And _Form.Button_Zapisz.Enabled = False Then
            JK_Bibliotekax_4.Form_Pusta_Module.TSL_Status_Ustaw_IkoneTekst(_Form, My.Resources.META_CZERWONA_16x16, "Wczytywanie danych zakończone z błędem!", True, False)
        Else
            JK_Bibliotekax_4.Form_Pusta_Module.TSL_Status_Ustaw_IkoneTekst(_Form, My.Resources.Puste_16x16, "", False, False)
        End If


        ' Hides the Form1 progress bar that was shown at the start.
        Form1.TS_ProgressBar.Visible = False

    End Function

    ''' <summary>
    ''' Reads the SOH-framed mBank text layout from *.txt files. Only files containing Chr(1) are
    ''' parsed; a file without it still enables the button and makes the function return True. All
    ''' items of a statement go into one group.
    ''' </summary>
    Function Wczytaj_PLIK_mBank_MT940(ByVal _Form) As Boolean
        Wczytaj_PLIK_mBank_MT940 = False

        _Form.Button_Zapisz.Text = "Rozpocznij import"
        _Form.Button_Zapisz.Enabled = False

        Dim File_List() As String = {}
        Dim File_Path As String = Rejestr_Odczytaj_DopiszJakNieMa("Ostatnio użyta ścieżka [mBank (MT940)]", "")
        File_Path = IIf(File_Path.Trim <> "", JK_LastChar(File_Path.Trim, "\"), "")

        If _Form.CheckBox1.Checked = False Then
            '### Windows File
            With _Form.OpenFileDialog1
                .InitialDirectory = File_Path
                .Filter = "Plik MT940 txt|*.txt"
                .FileName = "*.txt"
            End With

            _Form.OpenFileDialog1.ShowDialog()

            ' The dialog result is not checked; a cancel leaves FileName at "*.txt", which skips
            ' the file.
            If _Form.OpenFileDialog1.FileName <> "*.txt" Then
                Rejestr_Zapisz("Ostatnio użyta ścieżka [mBank (MT940)]", _Form.OpenFileDialog1.FileName.Replace(_Form.OpenFileDialog1.SafeFileName, ""), False)

                File_List = New String() {_Form.OpenFileDialog1.FileName}
            End If

        Else
            '### Windows Folder
            With _Form.FolderBrowserDialog1
                .SelectedPath = File_Path
            End With

            If _Form.FolderBrowserDialog1.ShowDialog = Windows.Forms.DialogResult.OK AndAlso _Form.FolderBrowserDialog1.SelectedPath.Trim <> "" Then
                Rejestr_Zapisz("Ostatnio użyta ścieżka [mBank (MT940)]", _Form.FolderBrowserDialog1.SelectedPath.Trim, False)
                File_List = IO.Directory.GetFiles(_Form.FolderBrowserDialog1.SelectedPath, "*.txt")
            End If

        End If

        _Form.Refresh()


        Dim czy_jest_blad As Boolean = False

        '#Czysczenie listy wczytanych raportow.
        Dokumenty_MT940_Wyciagi = Nothing
        Dokumenty_MT940_Wyciagi_Pozycje = New List(Of JK_Bibliotekax_4.JK_Struktury.JK_MT940_Wyciagi_Class.JK_MT940_Pozycja_Element)


        'mBANK
        For Each s_File_Path As String In File_List
            If _Form.CheckBox1.Checked = False Then
                _Form.Button_Zapisz.Text = "Rozpocznij import" & vbCrLf & "(" & Mid(s_File_Path, InStrRev(s_File_Path, "\") + 1) & ")"
            End If

            Try
                '## mBank MT940

                '  Tresc generowana przez mBank moze rozni sie od tresci generowanej przez inne banki np. Pekao

                Dim fileReader As System.IO.StreamReader

                fileReader = My.Computer.FileSystem.OpenTextFileReader(s_File_Path, System.Text.Encoding.Default)
                Dim stringReader As String = fileReader.ReadToEnd
                fileReader.Close()

                If InStr(stringReader, Chr(1)) > 0 Then

                    Dim raport As String = stringReader

                    ' Each pass handles the statement at the first ":20:" and finally cuts raport
                    ' just past that statement's end marker.
                    Do Until InStr(raport, ":20:") = 0
                        '### Opisuje DOKUMENT z pliku MT940
                        Dim dl_Raportu As Integer = InStr(raport, "-" & Chr(3)) + 2
                        Dim Raport_Rozbity As String

                        ' dl_Raportu is two past the "-" that precedes Chr(3) (ETX), so it points
                        ' just after the end pair; the same value moves raport to the next
                        ' statement at the end of the pass.
                        Raport_Rozbity = Mid(raport, InStr(raport, ":20:") + 4, dl_Raportu - 4).Trim.Replace(vbCrLf, " ").Replace(vbLf, " ").Replace(vbCr, " ")

                        Dim Dane_Podstawy_Wyciagu As Boolean = False

                        Dim Wyciag As New JK_Bibliotekax_4.JK_Struktury.JK_MT940_Wyciagi_Class.JK_MT940_Wyciag
                        Dim Pozycje_Wyciagu As JK_Bibliotekax_4.JK_Struktury.JK_MT940_Wyciagi_Class.JK_MT940_Pozycja

                        ' Data_Wyciagu receives the whole text between ":20:" and ":25:", the
                        ' statement reference, as it stands.
                        Wyciag.Data_Wyciagu = Mid(Raport_Rozbity, 1, InStr(Raport_Rozbity, ":25:") - 1).Trim.Replace(vbCrLf, " ").Replace(vbLf, " ").Replace(vbCr, " ")
                        Raport_Rozbity = Mid(Raport_Rozbity, InStr(Raport_Rozbity, ":25:") + 4)
                        Wyciag.Numer_Rachunku = Mid(Raport_Rozbity, 1, InStr(Raport_Rozbity, ":28C:") - 1).Trim.Replace(vbCrLf, " ").Replace(vbLf, " ").Replace(vbCr, " ")
                        Raport_Rozbity = Mid(Raport_Rozbity, InStr(Raport_Rozbity, ":28C:") + 5)
                        Wyciag.Numer_Wyciągu = Mid(Raport_Rozbity, 1, InStr(Raport_Rozbity, ":60F:") - 1).Trim.Replace(vbCrLf, " ").Replace(vbLf, " ").Replace(vbCr, " ")

                        '### SALDO POCZATKOWE
                        Raport_Rozbity = Mid(Raport_Rozbity, InStr(Raport_Rozbity, ":60F:"))

                        Dim p As Integer
                        ' With items present, Saldo_Otwarcia is the raw ":60F:" content (mark,
                        ' date, currency and amount), not the signed amount that the v1_3 loader
                        ' extracts.
                        If InStr(Raport_Rozbity, ":61:") > 0 Then
                            '### DOKUMENTY z pelnym ujmowaniem pozycji wyciagu w podstawowym dokumencie
                            Dane_Podstawy_Wyciagu = True
                            Dim dane_pozycje_entry As String

                            Raport_Rozbity = Mid(Raport_Rozbity, 6)
                            Wyciag.Saldo_Otwarcia = Mid(Raport_Rozbity, 1, InStr(Raport_Rozbity, ":61:") - 1).Trim.Replace(vbCrLf, " ").Replace(vbLf, " ").Replace(vbCr, " ")

                            Raport_Rozbity = Mid(Raport_Rozbity, InStr(Raport_Rozbity, ":61:"))

                            ' Items are taken from the first ":61:" up to ":62F:" and all go into
                            ' one group.
                            dane_pozycje_entry = Mid(Raport_Rozbity, 1, InStr(Raport_Rozbity, ":62F:") - 1)
                            Pozycje_Wyciagu = New JK_Bibliotekax_4.JK_Struktury.JK_MT940_Wyciagi_Class.JK_MT940_Pozycja
                            oo()

                            Do Until InStr(dane_pozycje_entry, ":61:") = 0    'wyszukuje pozycje w DOKUMENCIE GDZIE OPISYWANE SA pojedyńcze dokumenty

                                ' An item ends at its ":86:"; one without it ends at the next
                                ' ":61:" or with the items.
                                Dim nastepna As Integer = InStr(5, dane_pozycje_entry, ":61:")
                                p = InStr(dane_pozycje_entry, ":86:")
                                If nastepna > 0 And (p = 0 Or nastepna < p) Then p = nastepna
                                If p = 0 Then p = dane_pozycje_entry.Length + 1

                                ' Example: for ":61:AAA:86:desc:61:BBB", ":86:" at 8 comes before
                                ' the next ":61:" at 16, so the head is ":61:AAA", the description
                                ' is "desc" and ":61:BBB" remains. In the last pass p is the
                                ' length plus 1, the remainder is empty and the loop ends.
                                Dim Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita As String = Mid(dane_pozycje_entry, 1, p - 1).Trim.Replace(vbCrLf, " ").Replace(vbLf, " ").Replace(vbCr, " ")

                                Dim Pozycje_Wyciagu_and_Tranzakcje_Wyciagu As New JK_Bibliotekax_4.JK_Struktury.JK_MT940_Wyciagi_Class.JK_MT940_Pozycja_Element

                                '### Data waluty ###
                                Pozycje_Wyciagu_and_Tranzakcje_Wyciagu.Data_Waluty = Mid(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, 5, 6)

                                ' Dates are stored raw in this layout: Data_Waluty is the six
                                ' YYMMDD characters and Data_Ksiegowania the four MMDD characters,
                                ' with no "20" prefix or dashes.
                                Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita = Mid(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, 11)
                                Pozycje_Wyciagu_and_Tranzakcje_Wyciagu.Data_Ksiegowania = Mid(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, 1, 4)
                                Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita = Mid(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, 5)

                                '### KIERUNEK ###
                                Pozycje_Wyciagu_and_Tranzakcje_Wyciagu.Kierunek = IIf(Mid(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, 1, 1) = "D", JK_Bibliotekax_4.JK_Struktury.JK_MT940_Wyciagi_Class.JK_MT940_Pozycja_Element.Kierunek_Kwoty.Debet, JK_Bibliotekax_4.JK_Struktury.JK_MT940_Wyciagi_Class.JK_MT940_Pozycja_Element.Kierunek_Kwoty.Kredyt)
                                ' One character after the D/C mark is always taken as
                                ' Litera_Kodu_Waluty, so the layout must carry that letter.
                                Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita = Mid(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, 2)
                                Pozycje_Wyciagu_and_Tranzakcje_Wyciagu.Litera_Kodu_Waluty = Mid(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, 1, 1)
                                Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita = Mid(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, 2)

                                ' As in Wczytaj_PLIK_PROFFICE_MT940, the amount ends at the first
                                ' "N", and the code is the four characters starting there.
                                Pozycje_Wyciagu_and_Tranzakcje_Wyciagu.Kwota = Mid(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, 1, InStr(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, "N") - 1)

                                Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita = Mid(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, InStr(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, "N"))
                                Pozycje_Wyciagu_and_Tranzakcje_Wyciagu.Kod_Tranzakcji = Mid(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, 1, 4)

                                Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita = Mid(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, 5)
                                ' The head must contain "//"; otherwise Mid gets length -1 and the
                                ' file's Catch reports the error.
                                Pozycje_Wyciagu_and_Tranzakcje_Wyciagu.Referencje_klienta = Mid(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, 1, InStr(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, "//") - 1)
                                Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita = Mid(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, InStr(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, "//") + 2)
                                If InStr(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, vbLf) > 0 Then
                                    Pozycje_Wyciagu_and_Tranzakcje_Wyciagu.Referencje_banku = Mid(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, 1, InStr(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, vbLf) - 1)
                                    Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita = Mid(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, InStr(Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita, vbLf))
                                    Pozycje_Wyciagu_and_Tranzakcje_Wyciagu.Dodatkowy_opis = Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita
                                Else
                                    Pozycje_Wyciagu_and_Tranzakcje_Wyciagu.Referencje_banku = Pozycja_Wyciagu_Dokument_i_Pozycja_MT940_Rozbita
                                End If

                                '######################################################
                                If Mid(dane_pozycje_entry, p, 4) = ":86:" Then
                                    '### DANE MT940 mBANK.
                                    dane_pozycje_entry = Mid(dane_pozycje_entry, p + 4)

                                    ' When another item follows, the description stops at its
                                    ' ":61:" and the loop continues there. Otherwise the rest is
                                    ' the description, and the remaining text holds no ":61:",
                                    ' which ends the loop.
                                    If InStr(dane_pozycje_entry, ":61:") > 0 Then
                                        Pozycje_Wyciagu_and_Tranzakcje_Wyciagu.Opis_Tranzakcji = Mid(dane_pozycje_entry, 1, InStr(dane_pozycje_entry, ":61:") - 1).Trim.Replace(vbCrLf, " ").Replace(vbLf, " ").Replace(vbCr, " ")
                                        dane_pozycje_entry = Mid(dane_pozycje_entry, InStr(dane_pozycje_entry, ":61:"))
                                    Else
                                        Dim Opis_Tranzakcji As String = dane_pozycje_entry.Trim.Replace(vbCrLf, " ").Replace(vbLf, " ").Replace(vbCr, " ")
                                        Pozycje_Wyciagu_and_Tranzakcje_Wyciagu.Opis_Tranzakcji = Opis_Tranzakcji
                                    End If

                                Else
                                    ' Without ":86:", the text moves to p, the next ":61:" or past
                                    ' the end.
                                    dane_pozycje_entry = Mid(dane_pozycje_entry, p)
                                End If

                                '###################################################################################################################
                                Pozycje_Wyciagu.Dodaj_Element_Pozycji(Pozycje_Wyciagu_and_Tranzakcje_Wyciagu)

                            Loop

                            ' The single group is attached once the statement's items are read,
                            ' and its elements are copied into the flat list.
                            Wyciag.Dodaj_Pozycje(Pozycje_Wyciagu)
                            Dokumenty_MT940_Wyciagi_Pozycje.AddRange(Pozycje_Wyciagu.Elementy)


                        Else
                            ' Without items, Saldo_Otwarcia is the raw text before ":62F:", still
                            ' starting at ":60F:".
                            Wyciag.Saldo_Otwarcia = Mid(Raport_Rozbity, 1, InStr(Raport_Rozbity, ":62F:") - 1).Trim.Replace(vbCrLf, " ").Replace(vbLf, " ").Replace(vbCr, " ")
                        End If

                        '### DANE KONCOWE (dol dokumentu)
                        Raport_Rozbity = Mid(Raport_Rozbity, InStr(Raport_Rozbity, ":62F:") + 5)
                        ' With ":64:" the closing balance is the raw text before it, and the
                        ' available balance runs up to "-" + Chr(3). Without it, the closing
                        ' balance is the whole remainder.
                        If InStr(Raport_Rozbity, ":64:") > 0 Then
                            Wyciag.Saldo_Koncowe = Mid(Raport_Rozbity, 1, InStr(Raport_Rozbity, ":64:") - 1)

                            Raport_Rozbity = Mid(Raport_Rozbity, InStr(Raport_Rozbity, ":64:") + 4)
                            Raport_Rozbity = Mid(Raport_Rozbity, 1, InStr(Raport_Rozbity, "-" & Chr(3)) - 1).Trim
                            Wyciag.Saldo_Dostepne = Raport_Rozbity
                        Else
                            Wyciag.Saldo_Koncowe = Raport_Rozbity
                        End If

                        '### Dodanie Wyciagu (Dokumentu)
                        Dokumenty_MT940_Wyciagi.DodajWyciag(Wyciag)

                        ' raport now starts after the ETX of this statement, and Trim removes any
                        ' whitespace before the next one.
                        raport = Mid(raport, dl_Raportu).Trim
                    Loop


                End If

                ' Reached for files with and without Chr(1), so an unparsed file still counts as
                ' success.
                _Form.Button_Zapisz.Enabled = True
                Wczytaj_PLIK_mBank_MT940 = True
            Catch ex As Exception
                JK_Progres_Ukryj(JK_Progres)
                JK_Komunikat(, , "Błąd", ex.Message)
            End Try

            JK_Progres_Ukryj(JK_Progres)
        Next

    End Function




    ''' <summary>
    ''' Reads pipe-separated card history lines from *.dat files. Each non-blank line becomes its
    ''' own statement with one group and one element, and all balances are zero. Reading stops at
    ''' the first blank line or the end of the file.
    ''' </summary>
    Function Wczytaj_PLIK_mBank_wyciag_z_karty(ByVal _Form) As Boolean
        Wczytaj_PLIK_mBank_wyciag_z_karty = False

        _Form.Button_Zapisz.Text = "Rozpocznij import"
        _Form.Button_Zapisz.Enabled = False

        Dim File_List() As String = {}
        Dim File_Path As String = Rejestr_Odczytaj_DopiszJakNieMa("Ostatnio użyta ścieżka [mBank (wyciąg z kart)]", "")
        File_Path = IIf(File_Path.Trim <> "", JK_LastChar(File_Path.Trim, "\"), "")

        If _Form.CheckBox1.Checked = False Then
            '### Windows File
            With _Form.OpenFileDialog1
                .InitialDirectory = File_Path

                .Filter = "Plik historia.dat|*.dat"
                .FileName = "*.dat"
            End With

            _Form.OpenFileDialog1.ShowDialog()

            If _Form.OpenFileDialog1.FileName <> "*.dat" Then
                Rejestr_Zapisz("Ostatnio użyta ścieżka [mBank (wyciąg z kart)]", _Form.OpenFileDialog1.FileName.Replace(_Form.OpenFileDialog1.SafeFileName, ""), False)

                File_List = New String() {_Form.OpenFileDialog1.FileName}
            End If

        Else
            '### Windows Folder
            With _Form.FolderBrowserDialog1
                .SelectedPath = File_Path
            End With

            If _Form.FolderBrowserDialog1.ShowDialog = Windows.Forms.DialogResult.OK AndAlso _Form.FolderBrowserDialog1.SelectedPath.Trim <> "" Then
                Rejestr_Zapisz("Ostatnio użyta ścieżka [mBank (wyciąg z kart)]", _Form.FolderBrowserDialog1.SelectedPath.Trim, False)
                File_List = IO.Directory.GetFiles(_Form.FolderBrowserDialog1.SelectedPath, "*.dat")
            End If

        End If

        _Form.Refresh()

        Dim czy_jest_blad As Boolean = False

        '#Czysczenie listy wczytanych raportow.
        Dokumenty_MT940_Wyciagi = Nothing
        Dokumenty_MT940_Wyciagi_Pozycje = New List(Of JK_Bibliotekax_4.JK_Struktury.JK_MT940_Wyciagi_Class.JK_MT940_Pozycja_Element)

        For Each s_File_Path As String In File_List
            If _Form.CheckBox1.Checked = False Then
                _Form.Button_Zapisz.Text = "Rozpocznij import" & vbCrLf & "(" & Mid(s_File_Path, InStrRev(s_File_Path, "\") + 1) & ")"
            End If

            Try
                '## mBANK Wyciag z kart
                ' Using closes the file also when a line throws.
                Using fileReader As System.IO.StreamReader = My.Computer.FileSystem.OpenTextFileReader(s_File_Path, System.Text.Encoding.Default)
                ' The first line decides whether the file is read at all; a first line of only
                ' spaces skips the whole file.
                Dim stringReader As String = fileReader.ReadLine

                If stringReader.Trim <> "" Then

                    Dim Pozycje_Wyciagu_and_Tranzakcje_Wyciagu As JK_Bibliotekax_4.JK_Struktury.JK_MT940_Wyciagi_Class.JK_MT940_Pozycja_Element
                    Dim Wyciag As JK_Bibliotekax_4.JK_Struktury.JK_MT940_Wyciagi_Class.JK_MT940_Wyciag
                    Dim Pozycje_Wyciagu_Grupa As JK_Bibliotekax_4.JK_Struktury.JK_MT940_Wyciagi_Class.JK_MT940_Pozycja
                    Do While True
                        ' A line needs at least ten fields, indices 0 to 9; a shorter one throws
                        ' IndexOutOfRangeException, which the file's Catch reports.
                        If IsNothing(stringReader) Then Exit Do
                        If stringReader.Trim = "" Then Exit Do

                        'zgaduje ze po symbolu "|" jest podmiot

                        ' Split the string
                        Dim list() As String = stringReader.Split("|")

                        ' A new statement per line, so a file of n lines adds n statements.
                        Wyciag = New JK_Bibliotekax_4.JK_Struktury.JK_MT940_Wyciagi_Class.JK_MT940_Wyciag
                        ' Fields 1 and 8 are read as DD?MM?YYYY, ignoring the separator characters
                        ' at positions 3 and 6; "31.01.2023" gives "2023-01-31".
                        Wyciag.Data_Wyciagu = Mid(list(1), 7, 4) + "-" + Mid(list(1), 4, 2) + "-" + Mid(list(1), 1, 2)
                        Wyciag.Numer_Rachunku = list(2)
                        Wyciag.Numer_Wyciągu = list(6)

                        Pozycje_Wyciagu_Grupa = New JK_Bibliotekax_4.JK_Struktury.JK_MT940_Wyciagi_Class.JK_MT940_Pozycja
                        Pozycje_Wyciagu_and_Tranzakcje_Wyciagu = New JK_Bibliotekax_4.JK_Struktury.JK_MT940_Wyciagi_Class.JK_MT940_Pozycja_Element
                        Pozycje_Wyciagu_and_Tranzakcje_Wyciagu.Data_Waluty = Mid(list(8), 7, 4) + "-" + Mid(list(8), 4, 2) + "-" + Mid(list(8), 1, 2)
                        Pozycje_Wyciagu_and_Tranzakcje_Wyciagu.Data_Ksiegowania = Mid(list(1), 7, 4) + "-" + Mid(list(1), 4, 2) + "-" + Mid(list(1), 1, 2)
                        ' CDbl parses with the current culture. A negative amount means Debet, and
                        ' Kwota keeps the signed value, unlike the ING loader, which stores the
                        ' absolute amount.
                        Pozycje_Wyciagu_and_Tranzakcje_Wyciagu.Kierunek = IIf(CDbl(list(3)) < 0, JK_Bibliotekax_4.JK_Struktury.JK_MT940_Wyciagi_Class.JK_MT940_Pozycja_Element.Kierunek_Kwoty.Debet, JK_Bibliotekax_4.JK_Struktury.JK_MT940_Wyciagi_Class.JK_MT940_Pozycja_Element.Kierunek_Kwoty.Kredyt)
                        Pozycje_Wyciagu_and_Tranzakcje_Wyciagu.Litera_Kodu_Waluty = list(4)
                        Pozycje_Wyciagu_and_Tranzakcje_Wyciagu.Kwota = CDbl(list(3))
                        Pozycje_Wyciagu_and_Tranzakcje_Wyciagu.Kod_Tranzakcji = list(9)
                        Pozycje_Wyciagu_and_Tranzakcje_Wyciagu.Referencje_klienta = list(5)
                        ' Field 5 fills both references and both descriptions.
                        Pozycje_Wyciagu_and_Tranzakcje_Wyciagu.Referencje_banku = list(5)
                        Pozycje_Wyciagu_and_Tranzakcje_Wyciagu.Dodatkowy_opis = list(5)
                        Pozycje_Wyciagu_and_Tranzakcje_Wyciagu.Opis_Tranzakcji = list(5)

                        Pozycje_Wyciagu_Grupa.Dodaj_Element_Pozycji(Pozycje_Wyciagu_and_Tranzakcje_Wyciagu)
                        Wyciag.Dodaj_Pozycje(Pozycje_Wyciagu_Grupa)
                        Dokumenty_MT940_Wyciagi_Pozycje.AddRange(Pozycje_Wyciagu_Grupa.Elementy)

                        ' The card layout carries no balances, so all of them are set to zero.
                        Wyciag.Saldo_Otwarcia = 0.0
                        Wyciag.Saldo_Koncowe = 0.0
                        Wyciag.Saldo_Dostepne = 0.0
                        Wyciag.Saldo_Koncowe = 0.0

                        '### Dodanie Wyciagu (Dokumentu)
                        Dokumenty_MT940_Wyciagi.DodajWyciag(Wyciag)

                        ' The next line is read at the end of the pass; Nothing or a blank line
                        ' ends the loop, even if more lines follow.
                        stringReader = fileReader.ReadLine

                        If IsNothing(stringReader) Then Exit Do
                        If stringReader.Trim = "" Then Exit Do
                        list = stringReader.Split("|")
                    Loop

                End If

                End Using

                _Form.Button_Zapisz.Enabled = True
                Wczytaj_PLIK_mBank_wyciag_z_karty = True
            Catch ex As Exception
                JK_Progres_Ukryj(JK_Progres)
                JK_Komunikat(, , "Błąd", ex.Message)
            End Try

            JK_Progres_Ukryj(JK_Progres)
        Next

        oo()

    End Function

    ''' <summary>
    ''' Reads an ING export as CSV through Wczytaj_plik_CSV with a comma delimiter and the row
    ''' filter "not Kwota is null". The whole file becomes one statement named after the file, and
    ''' each row becomes its own group with one element.
    ''' </summary>
    Function Wczytaj_PLIK_ING_MT940(ByVal _Form As Object, ByVal _maska_plikow As String, ByVal _rozszerzenie As String) As Boolean
        Wczytaj_PLIK_ING_MT940 = False

        _Form.Button_Zapisz.Text = "Rozpocznij import"
        _Form.Button_Zapisz.Enabled = False

        Dim File_List() As String = {}
        Dim File_Path As String = Rejestr_Odczytaj_DopiszJakNieMa("Ostatnio użyta ścieżka [ING (MT940)]", "")
        File_Path = IIf(File_Path.Trim <> "", JK_LastChar(File_Path.Trim, "\"), "")

        If _Form.CheckBox1.Checked = False Then
            '### Windows File
            With _Form.OpenFileDialog1
                .InitialDirectory = File_Path

                .Filter = _maska_plikow
                .DefaultExt = _rozszerzenie
                .FileName = _rozszerzenie
            End With

            _Form.OpenFileDialog1.ShowDialog()

            ' Besides the preset pattern, "*.*" also counts as no file chosen.
            If _Form.OpenFileDialog1.FileName <> _rozszerzenie And _Form.OpenFileDialog1.FileName <> "*.*" Then
                Rejestr_Zapisz("Ostatnio użyta ścieżka [ING (MT940)]", _Form.OpenFileDialog1.FileName.Replace(_Form.OpenFileDialog1.SafeFileName, ""), False)

                File_List = New String() {_Form.OpenFileDialog1.FileName}
            End If

        Else
            '### Windows Folder
            With _Form.FolderBrowserDialog1
                .SelectedPath = File_Path
            End With

            If _Form.FolderBrowserDialog1.ShowDialog = Windows.Forms.DialogResult.OK Then
                Rejestr_Zapisz("Ostatnio użyta ścieżka [ING (MT940)]", _Form.FolderBrowserDialog1.SelectedPath.Trim, False)
                File_List = IO.Directory.GetFiles(_Form.FolderBrowserDialog1.SelectedPath, _rozszerzenie)
            End If

        End If

        _Form.Refresh()


        Dim czy_jest_blad As Boolean = False

        '#Czysczenie listy wczytanych raportow.
        Dokumenty_MT940_Wyciagi = Nothing
        Dokumenty_MT940_Wyciagi_Pozycje = New List(Of JK_Bibliotekax_4.JK_Struktury.JK_MT940_Wyciagi_Class.JK_MT940_Pozycja_Element)

        For Each s_File_Path As String In File_List
            If _Form.CheckBox1.Checked = False Then
                _Form.Button_Zapisz.Text = "Rozpocznij import" & vbCrLf & "(" & Mid(s_File_Path, InStrRev(s_File_Path, "\") + 1) & ")"
            End If

            Try
                '## ING MT940

                Dim Wyciag As JK_Bibliotekax_4.JK_Struktury.JK_MT940_Wyciagi_Class.JK_MT940_Wyciag
                ' The folder part keeps its trailing backslash: "C:\a\b.csv" is passed as "C:\a\"
                ' and "b.csv".
                Dim tabelka_z_importu As System.Data.DataTable = _
                    JK_Bibliotekax_4.JK_Wczytaj_Pliki.Wczytaj_plik_CSV(_Form, _
                    Mid(s_File_Path, 1, InStrRev(s_File_Path, "\")), _
                    Mid(s_File_Path, InStrRev(s_File_Path, "\") + 1), _
                    ","c, _
                    "", _
                    "not Kwota is null", _
                    False, _
                    True)

                If tabelka_z_importu.Rows.Count > 0 Then
                    ' In single-file mode the caption shows the number of rows read.
                    If _Form.CheckBox1.Checked = False Then _Form.Button_Zapisz.Text = "Rozpocznij import," & vbCrLf & "liczba dokumentów: " & tabelka_z_importu.Rows.Count

                    _Form.Button_Zapisz.Refresh()
                    _Form.Button_Zapisz.Enabled = True

                Else
                    _Form.Button_Zapisz.Text = "Rozpocznij import"

                End If

                Dim row As System.Data.DataRow
                Wyciag = New JK_Bibliotekax_4.JK_Struktury.JK_MT940_Wyciagi_Class.JK_MT940_Wyciag
                ' The statement number is the file name without its last extension;
                ' "C:\a\wyciag_01.csv" gives "wyciag_01".
                Wyciag.Numer_Wyciągu = Mid(s_File_Path, InStrRev(s_File_Path, "\") + 1)
                Wyciag.Numer_Wyciągu = Mid(Wyciag.Numer_Wyciągu, 1, InStrRev(Wyciag.Numer_Wyciągu, ".") - 1)

                For Each row In tabelka_z_importu.Rows
                    If Not IsDBNull(row("Kwota")) Then
                        Dim Pozycje_przepływu As New JK_Bibliotekax_4.JK_Struktury.JK_MT940_Wyciagi_Class.JK_MT940_Pozycja
                        Dim Pozycja As New JK_Bibliotekax_4.JK_Struktury.JK_MT940_Wyciagi_Class.JK_MT940_Pozycja_Element

                        Pozycja.Guid = Guid.NewGuid
                        ' Both dates are copied from the CSV as given, with no reformatting.
                        Pozycja.Data_Ksiegowania = row("Data operacji")
                        Pozycja.Data_Waluty = row("Data waluty")
                        'Nie analizuje daty sprzedazy - nie da sie podczas importu po niej odrozniac platnosci
                        Pozycja.Kierunek = IIf(Mid(row("Kwota"), 1, 1) = "-", JK_Bibliotekax_4.JK_Struktury.JK_MT940_Wyciagi_Class.JK_MT940_Pozycja_Element.Kierunek_Kwoty.Debet, JK_Bibliotekax_4.JK_Struktury.JK_MT940_Wyciagi_Class.JK_MT940_Pozycja_Element.Kierunek_Kwoty.Kredyt)
                        Pozycja.Litera_Kodu_Waluty = row("Waluta")
                        ' Dots become commas before CDbl parses with the current culture; on a
                        ' system whose decimal separator is a comma, "-12.50" gives 12.5.
                        Pozycja.Kwota = Math.Abs(CDbl(row("Kwota").ToString.Replace(".", ",")))
                        Pozycja.Opis_Tranzakcji = (row("Opis transakcji")) & ""
                        ' These thresholds use the total column count, not the position of "Opis
                        ' transakcji". With 10 columns (last index 9) the three thresholds 7, 8
                        ' and 9 hold, so three following columns are appended, each on a new line.
                        If row.Table.Columns.Count - 1 >= 7 Then Pozycja.Opis_Tranzakcji = Pozycja.Opis_Tranzakcji & vbCrLf & row.Item(row.Table.Columns(("Opis transakcji")).Ordinal + 1) & ""
                        If row.Table.Columns.Count - 1 >= 8 Then Pozycja.Opis_Tranzakcji = Pozycja.Opis_Tranzakcji & vbCrLf & row.Item(row.Table.Columns(("Opis transakcji")).Ordinal + 2) & ""
                        If row.Table.Columns.Count - 1 >= 9 Then Pozycja.Opis_Tranzakcji = Pozycja.Opis_Tranzakcji & vbCrLf & row.Item(row.Table.Columns(("Opis transakcji")).Ordinal + 3) & ""
                        If row.Table.Columns.Count - 1 >= 10 Then Pozycja.Opis_Tranzakcji = Pozycja.Opis_Tranzakcji & vbCrLf & row.Item(row.Table.Columns(("Opis transakcji")).Ordinal + 4) & ""
                        ' The account is the whole upper-cased description with the label, spaces
                        ' and dashes removed; "Rachunek odbiorcy: 12 3456-7890" gives
                        ' "1234567890". A description with neither label leaves Rachunek_Klienta
                        ' unset.
                        If InStr((row("Opis transakcji") & "").ToString.ToUpper, "Rachunek odbiorcy:".ToString.ToUpper) > 0 Then
                            Pozycja.Rachunek_Klienta = (row("Opis transakcji") & "").ToString.ToUpper.Replace("Rachunek odbiorcy:".ToString.ToUpper, "").Replace(" ", "").Replace("-", "").Trim
                        ElseIf InStr((row("Opis transakcji") & "").ToString.ToUpper, "Rachunek nadawcy:".ToString.ToUpper) > 0 Then
                            Pozycja.Rachunek_Klienta = (row("Opis transakcji") & "").ToString.ToUpper.Replace("Rachunek nadawcy:".ToString.ToUpper, "").Replace(" ", "").Replace("-", "").Trim
                        Else
                            oo()
                        End If

                        ' Each row is wrapped in its own group, attached to the single statement
                        ' and copied into the flat list.
                        Pozycje_przepływu.Dodaj_Element_Pozycji(Pozycja)
                        Wyciag.Dodaj_Pozycje(Pozycje_przepływu)
                        Dokumenty_MT940_Wyciagi_Pozycje.AddRange(Pozycje_przepływu.Elementy)

                    End If
                Next row

                '### Dodanie Wyciagu (Dokumentu)
                Dokumenty_MT940_Wyciagi.DodajWyciag(Wyciag)
                ' Enabled after a parsed file even when it had no rows.
                _Form.Button_Zapisz.Enabled = True
                Wczytaj_PLIK_ING_MT940 = True
            Catch ex As Exception
                ' Errors are reported per file, and the loop goes on with the next file.
                JK_Progres_Ukryj(JK_Progres)
                JK_Komunikat(, , "Błąd", ex.Message)

            End Try

            ' Progress is hidden after every file, as in the other loaders.
            JK_Progres_Ukryj(JK_Progres)
        Next

    End Function

End Module
