' Stand-in for Microsoft SQL Server: listens on the address and port of its settings (App.config,
' JK_SQL_PORT), speaks the part of TDS that System.Data.SqlClient uses (pre-login without encryption,
' login, SQL batches, RPC sp_executesql) and hands every statement, rewritten by Tsql.vb, to PostgreSQL:
' one session for each TDS connection, one database for each Initial Catalog. It holds no data and no
' answers of its own.
Imports System.Configuration
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Numerics
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading
Imports Npgsql
Imports NpgsqlTypes

''' <summary>
''' Each accepted TCP client gets a background thread running Polaczenie.Obsluz, which reads one TDS
''' message at a time, buffers its reply tokens in Wyj and sends them through Wyslij. Unlike SQL
''' Server, it offers no encryption, no MARS and no transaction manager requests.
''' </summary>
Module Program

    Sub Main()
        Dim nasluch As New TcpListener(IPAddress.Parse(Ustawienie("Adres", "")), CInt(Ustawienie("Port", "JK_SQL_PORT")))
        nasluch.Start()
        Console.WriteLine("SQL Server stand-in: " & nasluch.LocalEndpoint.ToString)
        Do
            Dim watek As New Thread(AddressOf New Polaczenie(nasluch.AcceptTcpClient()).Obsluz) With {.IsBackground = True}
            watek.Start()
        Loop
    End Sub

    ''' <summary>A setting from App.config; the environment variable zmienna wins when it is set.</summary>
    Public Function Ustawienie(klucz As String, zmienna As String) As String
        Dim w = If(zmienna = "", Nothing, Environment.GetEnvironmentVariable(zmienna))
        Return If(String.IsNullOrEmpty(w), ConfigurationManager.AppSettings(klucz), w)
    End Function
End Module

Class Polaczenie
    ' Polish_CI_AS: the collation of text columns and of varchar parameters.
    Private Shared ReadOnly Kolacja As Byte() = {&H15, &H4, &HD0, 0, 0}
    Private Shared ReadOnly Inv As CultureInfo = CultureInfo.InvariantCulture
    Private ReadOnly Klient As TcpClient
    Private ReadOnly Strumien As NetworkStream
    Private Pg As NpgsqlConnection
    Private Rozmiar As Integer = 4096
    Private ReadOnly Wyj As New MemoryStream
    Private OstatniDone As Integer = -1
    Private WProcedurze As Boolean

    Sub New(k As TcpClient)
        Klient = k
        Strumien = k.GetStream
    End Sub

    Sub Obsluz()
        Try
            Do
                Dim typ As Byte
                Dim d = Czytaj(typ)
                If d Is Nothing Then Exit Do
                Select Case typ
                    Case &H12 ' PRELOGIN: version 11.0, encryption not supported, no instance, no MARS
                        Bajty(New Byte() {0, 0, 21, 0, 6, 1, 0, 27, 0, 1, 2, 0, 28, 0, 1, 4, 0, 29, 0, 1, &HFF, 11, 0, 0, 0, 0, 0, 2, 0, 0})
                    Case &H10
                        If Not Zaloguj(d) Then Wyslij() : Exit Do
                    Case 1
                        Wsad(Encoding.Unicode.GetString(d, Naglowki(d), d.Length - Naglowki(d)), Nothing)
                    Case 3
                        Rpc(d)
                    Case 6
                        Done(&H20, 0)
                    Case Else
                        Blad("TDS packet type " & typ & " is not supported")
                        Done(2, 0)
                End Select
                Wyslij()
            Loop
        Catch ex As Exception
            If Not (TypeOf ex Is IOException OrElse TypeOf ex Is SocketException OrElse TypeOf ex Is ObjectDisposedException) Then Console.WriteLine(ex.ToString)
        Finally
            If Pg IsNot Nothing Then Pg.Dispose()
            Klient.Close()
        End Try
    End Sub

    ' One message: the payloads of its packets up to the one marked last.
    Private Function Czytaj(ByRef typ As Byte) As Byte()
        Dim ms As New MemoryStream, h(7) As Byte
        Do
            If Not Wczytaj(h) Then Return Nothing
            typ = h(0)
            Dim b((CInt(h(2)) << 8 Or h(3)) - 9) As Byte
            If Not Wczytaj(b) Then Return Nothing
            ms.Write(b, 0, b.Length)
            If (h(1) And 1) <> 0 Then Return ms.ToArray
        Loop
    End Function

    Private Function Wczytaj(b As Byte()) As Boolean
        Dim p = 0
        While p < b.Length
            Dim n = Strumien.Read(b, p, b.Length - p)
            If n <= 0 Then Return False
            p += n
        End While
        Return True
    End Function

    ' The length of ALL_HEADERS at the start of a batch or RPC.
    Private Shared Function Naglowki(d As Byte()) As Integer
        Return BitConverter.ToInt32(d, 0)
    End Function

    Private Sub Wyslij()
        Dim b = Wyj.ToArray
        If OstatniDone >= 0 Then b(OstatniDone) = CByte(b(OstatniDone) And &HFE)
        Wyj.SetLength(0)
        OstatniDone = -1
        Dim poz = 0, nr = 1
        Do
            Dim n = Math.Min(Rozmiar - 8, b.Length - poz)
            Dim p(n + 7) As Byte
            p(0) = 4
            p(1) = CByte(If(poz + n >= b.Length, 1, 0))
            p(2) = CByte((n + 8) >> 8)
            p(3) = CByte((n + 8) And 255)
            p(6) = CByte(nr And 255)
            Array.Copy(b, poz, p, 8, n)
            Strumien.Write(p, 0, p.Length)
            poz += n
            nr += 1
        Loop While poz < b.Length
    End Sub

#Region "Tokens"
    Private Sub B(x As Integer)
        Wyj.WriteByte(CByte(x And 255))
    End Sub
    Private Sub U16(x As Integer)
        B(x) : B(x >> 8)
    End Sub
    Private Sub I32(x As Integer)
        Bajty(BitConverter.GetBytes(x))
    End Sub
    Private Sub I64(x As Long)
        Bajty(BitConverter.GetBytes(x))
    End Sub
    Private Sub Bajty(b As Byte())
        Wyj.Write(b, 0, b.Length)
    End Sub
    Private Sub Tekst(s As String)
        Bajty(Encoding.Unicode.GetBytes(s))
    End Sub
    Private Sub BTekst(s As String)
        B(s.Length) : Tekst(s)
    End Sub

    ' DONE (DONEINPROC inside an RPC); the last one of a reply loses its "more" bit in Wyslij.
    ' polecenie &HC1 (SELECT) keeps the rows out of RecordsAffected, as SQL Server does.
    Private Sub Done(stan As Integer, ile As Long, Optional tok As Integer = 0, Optional polecenie As Integer = 0)
        B(If(tok <> 0, tok, If(WProcedurze, &HFF, &HFD)))
        OstatniDone = CInt(Wyj.Position)
        U16(stan Or 1) : U16(polecenie) : I64(ile)
    End Sub

    ' ERROR: reaches the caller as SqlException.
    Private Sub Blad(opis As String, Optional nr As Integer = 50000, Optional klasa As Integer = 16)
        If opis.Length > 4000 Then opis = opis.Substring(0, 4000)
        B(&HAA) : U16(14 + 2 * opis.Length) : I32(nr) : B(1) : B(klasa)
        U16(opis.Length) : Tekst(opis) : BTekst("") : BTekst("") : I32(1)
    End Sub

    Private Sub Env(typ As Integer, nowa As String, stara As String)
        B(&HE3) : U16(3 + 2 * (nowa.Length + stara.Length)) : B(typ) : BTekst(nowa) : BTekst(stara)
    End Sub

    ' PLP: nvarchar(max) and varbinary(max) values.
    Private Sub Plp(b As Byte())
        I64(b.Length)
        If b.Length > 0 Then I32(b.Length) : Bajty(b)
        I32(0)
    End Sub
#End Region

    ' LOGIN7: the user and password go on to PostgreSQL; Initial Catalog names the database.
    Private Function Zaloguj(d As Byte()) As Boolean
        Rozmiar = Math.Max(512, Math.Min(32767, BitConverter.ToInt32(d, 8)))
        Dim uzytkownik = Pole(d, 40), baza = Pole(d, 68)
        Dim poz = BitConverter.ToUInt16(d, 44), h(BitConverter.ToUInt16(d, 46) * 2 - 1) As Byte
        For i = 0 To h.Length - 1
            Dim x = d(poz + i) Xor &HA5
            h(i) = CByte(((x << 4) And &HF0) Or (x >> 4))
        Next
        Dim cs As New NpgsqlConnectionStringBuilder With {
            .Host = Ustawienie("PG_Serwer", ""), .Port = CInt(Ustawienie("PG_Port", "JK_PG_PORT")),
            .Username = uzytkownik, .Password = Encoding.Unicode.GetString(h),
            .Database = If(baza = "", "postgres", baza.ToLowerInvariant), .Pooling = False, .SearchPath = "dbo,cdn,public"}
        Try
            Pg = New NpgsqlConnection(cs.ToString)
            Pg.Open()
        Catch ex As Exception
            If TypeOf ex Is PostgresException AndAlso CType(ex, PostgresException).SqlState = "3D000" Then
                Blad("Cannot open database """ & baza & """ requested by the login. The login failed.", 4060, 11)
            Else
                Blad("Login failed for user '" & uzytkownik & "'.", 18456, 14)
            End If
            Done(2, 0)
            Return False
        End Try
        Env(1, baza, "")
        B(&HE3) : U16(8) : B(7) : B(5) : Bajty(Kolacja) : B(0)
        Dim nazwa = "SQL Server stand-in"
        B(&HAD) : U16(10 + 2 * nazwa.Length) : B(1) : Bajty(New Byte() {&H74, 0, 0, 4}) : BTekst(nazwa) : Bajty(New Byte() {11, 0, 0, 0})
        Env(4, CStr(Rozmiar), CStr(Rozmiar))
        Done(0, 0)
        Return True
    End Function

    Private Shared Function Pole(d As Byte(), i As Integer) As String
        Return Encoding.Unicode.GetString(d, BitConverter.ToUInt16(d, i), BitConverter.ToUInt16(d, i + 2) * 2)
    End Function

    ' RPC sp_executesql: @stmt, @params (the declaration), then the values.
    Private Sub Rpc(d As Byte())
        Dim p = Naglowki(d)
        Dim dl = BitConverter.ToUInt16(d, p)
        p += If(dl = &HFFFF, 4, 2 + dl * 2) + 2
        Dim sql As String = Nothing, nr = 0, prm As New List(Of NpgsqlParameter)
        Try
            While p < d.Length
                Dim nazwa = Encoding.Unicode.GetString(d, p + 1, d(p) * 2)
                p += 2 + d(p) * 2
                Dim v = Wartosc(d, p)
                nr += 1
                If nr = 1 Then
                    sql = CStr(v)
                ElseIf nr > 2 Then
                    prm.Add(Parametr(nazwa, v))
                End If
            End While
        Catch ex As Exception
            Blad(ex.Message)
            Done(2, 0, &HFE)
            Return
        End Try
        WProcedurze = True
        Wsad(sql, prm)
        WProcedurze = False
        B(&H79) : I32(0)
        Done(0, 0, &HFE)
    End Sub

    ' A value goes to PostgreSQL as text of no stated type, so that it takes the type its place
    ' wants (as SQL Server converts); bytes go as bytea.
    Private Shared Function Parametr(nazwa As String, v As Object) As NpgsqlParameter
        Dim p As New NpgsqlParameter With {.ParameterName = nazwa.TrimStart("@"c)}
        If TypeOf v Is Byte() Then
            p.NpgsqlDbType = NpgsqlDbType.Bytea
            p.Value = v
        Else
            p.NpgsqlDbType = NpgsqlDbType.Unknown
            If v Is Nothing Then
                p.Value = DBNull.Value
            ElseIf TypeOf v Is DateTime Then
                p.Value = CDate(v).ToString("yyyy-MM-dd HH:mm:ss.fffffff", Inv)
            ElseIf TypeOf v Is Boolean Then
                p.Value = If(CBool(v), "1", "0")
            Else
                p.Value = Convert.ToString(v, Inv)
            End If
        End If
        Return p
    End Function

    ' TYPE_INFO and value of one RPC parameter.
    Private Shared Function Wartosc(d As Byte(), ByRef p As Integer) As Object
        Dim t = d(p), dl = 0, skala = 0
        p += 1
        Select Case t
            Case &H26, &H68, &H6D, &H6E, &H6F, &H24 : p += 1
            Case &H6A, &H6C : skala = d(p + 2) : p += 3
            Case &H2A : skala = d(p) : p += 1
            Case &H28
            Case &HA5, &HAD : dl = BitConverter.ToUInt16(d, p) : p += 2
            Case &HA7, &HAF, &HE7, &HEF : dl = BitConverter.ToUInt16(d, p) : p += 7
            Case &H22 : p += 4
            Case &H23, &H63 : p += 9
            ' Parameters of other types, such as time, datetimeoffset, xml or table-valued
            ' parameters, end the RPC with an error, where SQL Server accepts them.
            Case Else : Throw New NotSupportedException("Parameter type 0x" & t.ToString("X2") & " is not supported")
        End Select
        Dim ms As New MemoryStream
        If dl = &HFFFF Then
            If BitConverter.ToInt64(d, p) = -1 Then p += 8 : Return Nothing
            p += 8
            Do
                Dim n = BitConverter.ToInt32(d, p)
                p += 4
                If n = 0 Then Exit Do
                ms.Write(d, p, n)
                p += n
            Loop
        Else
            Dim n As Integer
            Select Case t
                Case &H22, &H23, &H63 : n = BitConverter.ToInt32(d, p) : p += 4
                Case &HA5, &HAD, &HA7, &HAF, &HE7, &HEF : n = BitConverter.ToUInt16(d, p) : p += 2 : If n = &HFFFF Then n = -1
                Case Else : n = d(p) : p += 1 : If n = 0 Then n = -1
            End Select
            If n < 0 Then Return Nothing
            ms.Write(d, p, n)
            p += n
        End If
        Dim b = ms.ToArray
        Select Case t
            Case &H26 : Return If(b.Length = 1, CLng(b(0)), If(b.Length = 2, BitConverter.ToInt16(b, 0), If(b.Length = 4, BitConverter.ToInt32(b, 0), BitConverter.ToInt64(b, 0))))
            Case &H68 : Return b(0) <> 0
            Case &H6D : Return If(b.Length = 4, BitConverter.ToSingle(b, 0), BitConverter.ToDouble(b, 0))
            Case &H6E : Return If(b.Length = 4, BitConverter.ToInt32(b, 0), (CLng(BitConverter.ToInt32(b, 0)) << 32) Or BitConverter.ToUInt32(b, 4)) / 10000D
            Case &H6F
                If b.Length = 4 Then Return New DateTime(1900, 1, 1).AddDays(BitConverter.ToUInt16(b, 0)).AddMinutes(BitConverter.ToUInt16(b, 2))
                Return New DateTime(1900, 1, 1).AddDays(BitConverter.ToInt32(b, 0)).AddTicks(BitConverter.ToUInt32(b, 4) * 100000L \ 3)
            Case &H24 : Return New Guid(b).ToString
            Case &H6A, &H6C
                Dim m(15) As Byte
                Array.Copy(b, 1, m, 0, b.Length - 1)
                Return New Decimal(BitConverter.ToInt32(m, 0), BitConverter.ToInt32(m, 4), BitConverter.ToInt32(m, 8), b(0) = 0, CByte(skala))
            Case &H28 : Return New DateTime(1, 1, 1).AddDays(b(0) Or CInt(b(1)) << 8 Or CInt(b(2)) << 16)
            Case &H2A
                Dim c(7) As Byte
                Array.Copy(b, 0, c, 0, b.Length - 3)
                Return New DateTime(1, 1, 1).AddDays(b(b.Length - 3) Or CInt(b(b.Length - 2)) << 8 Or CInt(b(b.Length - 1)) << 16).AddTicks(BitConverter.ToInt64(c, 0) * CLng(10 ^ (7 - skala)))
            Case &HE7, &HEF, &H63 : Return Encoding.Unicode.GetString(b)
            Case &HA7, &HAF, &H23 : Return Encoding.GetEncoding(1250).GetString(b)
            Case Else : Return b
        End Select
    End Function

    ' A batch: its statements one by one; the first error ends it and reaches the caller.
    Private Sub Wsad(sql As String, prm As List(Of NpgsqlParameter))
        Try
            Dim z As New Zapytanie(sql)
            For Each s In z.Polecenia
                Instrukcja(z, s, prm)
            Next
            If OstatniDone < 0 Then Done(0, 0)
        Catch ex As Exception
            Console.WriteLine(DateTime.Now.ToString("s") & " " & ex.Message & vbLf & sql)
            Blad(If(TypeOf ex Is PostgresException, CType(ex, PostgresException).MessageText, ex.Message))
            Done(2, 0)
        End Try
    End Sub

    Private Sub Instrukcja(z As Zapytanie, s As String, prm As List(Of NpgsqlParameter))
        Dim nie As Boolean, war = "", tak = "", inaczej = ""
        If z.Jesli(s, nie, war, tak, inaczej) Then
            Dim jest As Boolean
            Using r = Czytnik("SELECT EXISTS (" & z.Przepisz(war) & ")", prm)
                r.Read()
                jest = r.GetBoolean(0)
            End Using
            If jest <> nie Then
                Instrukcja(z, tak, prm)
            ElseIf inaczej.Trim <> "" Then
                Instrukcja(z, inaczej, prm)
            End If
            Return
        End If
        ' SET options of the session (SET NOCOUNT ON, SET FMTONLY OFF ...) change nothing here.
        If Regex.IsMatch(s, "^\s*SET\s", RegexOptions.IgnoreCase) Then Done(0, 0) : Return
        Using r = Czytnik(z.Przepisz(s), prm)
            If r.FieldCount > 0 Then
                Wynik(r, z)
            Else
                Done(If(r.RecordsAffected >= 0, &H10, 0), Math.Max(0, r.RecordsAffected))
            End If
        End Using
    End Sub

    Private Function Czytnik(sql As String, prm As List(Of NpgsqlParameter)) As NpgsqlDataReader
        For proba = 1 To 2
            Dim k As New NpgsqlCommand(sql, Pg)
            If prm IsNot Nothing Then
                For Each p In prm
                    k.Parameters.Add(p.Clone)
                Next
            End If
            Try
                Return k.ExecuteReader
            Catch ex As Exception When proba = 1 AndAlso Pg.FullState <> ConnectionState.Open
                ' The PostgreSQL session has ended (its database was made anew): a new one, and once more.
                Pg.Close()
                Pg.Open()
                Pg.ReloadTypes()
            End Try
        Next
        Return Nothing
    End Function

    ' COLMETADATA, ROWs and DONE of one result.
    Private Sub Wynik(r As NpgsqlDataReader, z As Zapytanie)
        Dim n = r.FieldCount, wiersze As New List(Of Object())
        While r.Read
            Dim w(n - 1) As Object
            r.GetValues(w)
            wiersze.Add(w)
        End While
        Dim rodzaj(n - 1) As Char, skala(n - 1) As Integer
        B(&H81) : U16(n)
        For i = 0 To n - 1
            I32(0) : U16(1)
            Dim t = r.GetFieldType(i)
            Select Case Type.GetTypeCode(t)
                ' Tinyint and smallint columns go out as a 4-byte int, so SqlClient reads them as
                ' Int32, not as the Byte or Int16 that SQL Server would give.
                Case TypeCode.Byte, TypeCode.Int16, TypeCode.Int32 : rodzaj(i) = "i"c : B(&H26) : B(4)
                Case TypeCode.Int64 : rodzaj(i) = "l"c : B(&H26) : B(8)
                Case TypeCode.Boolean : rodzaj(i) = "b"c : B(&H68) : B(1)
                ' A single-precision column goes out as an 8-byte float, so the client sees a
                ' Double where SQL Server's real would give a Single.
                Case TypeCode.Single, TypeCode.Double : rodzaj(i) = "f"c : B(&H6D) : B(8)
                ' Every date and timestamp goes out as datetime, whose time moves in steps of
                ' 1/300 second, while SQL Server sends date and datetime2 columns with their own
                ' types and precision.
                Case TypeCode.DateTime : rodzaj(i) = "t"c : B(&H6F) : B(8)
                Case TypeCode.Decimal
                    rodzaj(i) = "d"c
                    For Each w In wiersze
                        If TypeOf w(i) Is Decimal Then skala(i) = Math.Max(skala(i), (Decimal.GetBits(CDec(w(i)))(3) >> 16) And 255)
                    Next
                    ' Precision is always 38, and the scale is the largest scale found among the
                    ' rows (0 when there are none), not the declared precision and scale that SQL
                    ' Server sends.
                    B(&H6A) : B(17) : B(38) : B(skala(i))
                Case Else
                    If t Is GetType(Byte()) Then
                        rodzaj(i) = "x"c : B(&HA5) : U16(&HFFFF)
                    Else
                        ' Every other type, uuid for example, reaches the client as nvarchar(max)
                        ' text with the Polish collation, where SQL Server would give a Guid for a
                        ' uniqueidentifier.
                        rodzaj(i) = "s"c : B(&HE7) : U16(&HFFFF) : Bajty(Kolacja)
                    End If
            End Select
            ' PostgreSQL gives the names in lower case, and Nazwa takes the spelling back from the
            ' batch, so a name not written in the batch stays in lower case.
            BTekst(z.Nazwa(r.GetName(i)))
        Next
        For Each w In wiersze
            B(&HD1)
            For i = 0 To n - 1
                Dim v = w(i)
                If v Is DBNull.Value Then
                    If rodzaj(i) = "s"c OrElse rodzaj(i) = "x"c Then I64(-1) Else B(0)
                    Continue For
                End If
                Select Case rodzaj(i)
                    Case "i"c : B(4) : I32(Convert.ToInt32(v))
                    Case "l"c : B(8) : I64(CLng(v))
                    Case "b"c : B(1) : B(If(CBool(v), 1, 0))
                    Case "f"c : B(8) : Bajty(BitConverter.GetBytes(Convert.ToDouble(v)))
                    Case "t"c
                        Dim c = CDate(v)
                        B(8) : I32((c.Date - New DateTime(1900, 1, 1)).Days) : I32(CInt(Math.Min(25919999, Math.Round(c.TimeOfDay.Ticks * 3 / 100000.0))))
                    Case "d"c
                        Dim x = Decimal.GetBits(CDec(v))
                        Dim m = ((New BigInteger(x(2) And &HFFFFFFFFL) << 64) + (New BigInteger(x(1) And &HFFFFFFFFL) << 32) + New BigInteger(x(0) And &HFFFFFFFFL)) *
                                BigInteger.Pow(10, skala(i) - ((x(3) >> 16) And 255))
                        Dim c = m.ToByteArray, o(15) As Byte
                        Array.Copy(c, o, Math.Min(16, c.Length))
                        B(17) : B(If(x(3) < 0, 0, 1)) : Bajty(o)
                    Case "x"c : Plp(CType(v, Byte()))
                    Case Else : Plp(Encoding.Unicode.GetBytes(Convert.ToString(v, Inv)))
                End Select
            Next
        Next
        Done(&H10, wiersze.Count, 0, &HC1)
    End Sub
End Class
