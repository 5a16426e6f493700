' Stand-in for SQL Server's T-SQL: rewrites just the T-SQL that this project sends (the program, its
' library and the ERP stand-in) into PostgreSQL's SQL. What PostgreSQL can hold itself (functions,
' the + operator for text, the sys views) is in functions.sql.
Imports System.Text
Imports System.Text.RegularExpressions

Public Class Zapytanie
    Private Const O As RegexOptions = RegexOptions.IgnoreCase Or RegexOptions.Singleline
    Private Shared ReadOnly Slowa As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {"NULL", "AND", "OR", "NOT", "IS", "CASE", "WHEN", "THEN", "ELSE", "END", "LIKE", "IN", "AS"}
    Private ReadOnly Literaly As New List(Of String)
    ''' <summary>The batch without comments and [ ], every string literal written as §n§.</summary>
    Public ReadOnly Tekst As String

    Sub New(sql As String)
        Dim sb As New StringBuilder, i = 0
        While i < sql.Length
            Dim c = sql(i), nast = If(i + 1 < sql.Length, sql(i + 1), " "c)
            If c = "-"c AndAlso nast = "-"c Then
                i = sql.IndexOf(vbLf, i)
                If i < 0 Then i = sql.Length
            ElseIf c = "/"c AndAlso nast = "*"c Then
                i = sql.IndexOf("*/", i + 2)
                i = If(i < 0, sql.Length, i + 2)
                sb.Append(" ")
            ElseIf c = "'"c OrElse ((c = "N"c OrElse c = "n"c) AndAlso nast = "'"c AndAlso (i = 0 OrElse Not (Char.IsLetterOrDigit(sql(i - 1)) OrElse sql(i - 1) = "_"c))) Then
                If c <> "'"c Then i += 1
                Dim j = i
                Do
                    j = sql.IndexOf("'"c, j + 1)
                    If j < 0 Then j = sql.Length - 1 : Exit Do
                    If j + 1 < sql.Length AndAlso sql(j + 1) = "'"c Then j += 1 Else Exit Do
                Loop
                sb.Append("§" & Literaly.Count & "§")
                Literaly.Add(sql.Substring(i, j - i + 1))
                i = j + 1
            ElseIf c = "["c Then
                Dim j = sql.IndexOf("]"c, i)
                If j < 0 Then j = sql.Length
                sb.Append(sql, i + 1, j - i - 1)
                i = j + 1
            Else
                sb.Append(c)
                i += 1
            End If
        End While
        Tekst = sb.ToString
    End Sub

    ''' <summary>The statements of the batch: split at ';' (an ELSE after ';' stays with its IF); CREATE FUNCTION and CREATE VIEW are whole.</summary>
    Public Function Polecenia() As List(Of String)
        Dim wynik As New List(Of String)
        If Regex.IsMatch(Tekst, "^\s*CREATE\s+(FUNCTION|VIEW)\b", O) Then wynik.Add(Tekst) : Return wynik
        Dim d = 0, p = 0
        For i = 0 To Tekst.Length
            If i < Tekst.Length Then d += If(Tekst(i) = "("c, 1, If(Tekst(i) = ")"c, -1, 0))
            If i = Tekst.Length OrElse (Tekst(i) = ";"c AndAlso d = 0) Then
                Dim s = Tekst.Substring(p, i - p)
                If Regex.IsMatch(s, "^\s*ELSE\b", O) AndAlso wynik.Count > 0 Then
                    wynik(wynik.Count - 1) &= " " & s
                ElseIf s.Trim <> "" Then
                    wynik.Add(s)
                End If
                p = i + 1
            End If
        Next
        Return wynik
    End Function

    ''' <summary>IF [NOT] EXISTS (war) tak [ELSE inaczej]: False when s is no such statement.</summary>
    Public Function Jesli(s As String, ByRef nie As Boolean, ByRef war As String, ByRef tak As String, ByRef inaczej As String) As Boolean
        Dim m = Regex.Match(s, "^\s*IF\s+(NOT\s+)?EXISTS\s*\(", O)
        If Not m.Success Then Return False
        nie = m.Groups(1).Success
        Dim i = m.Index + m.Length, d = 1
        Do While d > 0 AndAlso i < s.Length
            d += If(s(i) = "("c, 1, If(s(i) = ")"c, -1, 0))
            i += 1
        Loop
        war = s.Substring(m.Index + m.Length, i - 1 - m.Index - m.Length)
        tak = s.Substring(i)
        inaczej = ""
        ' ELSE outside parentheses and outside CASE ... END
        Dim przypadki = 0
        d = 0
        For Each w As Match In Regex.Matches(tak, "\(|\)|\b(CASE|END|ELSE)\b", O)
            Select Case w.Value.ToUpper
                Case "(" : d += 1
                Case ")" : d -= 1
                Case "CASE" : If d = 0 Then przypadki += 1
                Case "END" : If d = 0 AndAlso przypadki > 0 Then przypadki -= 1
                Case Else
                    If d = 0 AndAlso przypadki = 0 Then
                        inaczej = tak.Substring(w.Index + 4)
                        tak = tak.Substring(0, w.Index)
                        Exit For
                    End If
            End Select
        Next
        Return True
    End Function

    ''' <summary>One statement in PostgreSQL's SQL, with its literals back.</summary>
    Public Function Przepisz(s As String) As String
        s = Regex.Replace(s, "\bisnull\s*\(", "coalesce(", O)
        s = Regex.Replace(s, "\bn?varchar\s*\(\s*max\s*\)", "text", O)
        s = Regex.Replace(s, "\bvarbinary\s*\(\s*(max|\d+)\s*\)|\bimage\b", "bytea", O)
        s = Regex.Replace(s, "\bnvarchar\b", "varchar", O)
        s = Regex.Replace(s, "\bdatetime\b", "timestamp", O)
        s = Regex.Replace(s, "\bIDENTITY\s*\(\s*\d+\s*,\s*\d+\s*\)", "GENERATED BY DEFAULT AS IDENTITY", O)
        s = Regex.Replace(s, "\bWITH\s+ENCRYPTION\b|\b(NON)?CLUSTERED\b|\bON\s+PRIMARY\b", "", O)
        s = Regex.Replace(s, "\)\s*WITH\s*\([^()]*\)", ")", O)
        ' SQL Server reads '' as 0 for an int column.
        s = Regex.Replace(s, "(\bint\s[^,§]*?\bDEFAULT\s*\(\s*)§(\d+)§", Function(x) If(Literaly(CInt(x.Groups(2).Value)) = "''", x.Groups(1).Value & "0", x.Value), O)

        Dim m = Regex.Match(s, "^\s*CREATE\s+FUNCTION\s+([\w.]+)\s*\((.*?)\)\s*RETURNS\s+(.+?)\s+AS\s+BEGIN\b(.*)\bEND\s*$", O)
        If m.Success Then s = Funkcja(m)
        m = Regex.Match(s, "^\s*DROP\s+INDEX\s+(\w+)\s+ON\s+(?:(\w+)\.)?\w+\s*$", O)
        If m.Success Then s = "DROP INDEX " & If(m.Groups(2).Success, m.Groups(2).Value & ".", "") & m.Groups(1).Value
        ' PostgreSQL keeps no view over a dropped function: the view goes with it (Ustaw_Tabele makes it again next).
        s = Regex.Replace(s, "^\s*DROP\s+FUNCTION\s+[\w.]+\s*$", "$0 CASCADE", O)
        m = Regex.Match(s, "^\s*ALTER\s+TABLE\s+(\S+)\s+ALTER\s+COLUMN\s+(\w+)\s+(.+?)\s+(NOT\s+)?NULL\s*$", O)
        If m.Success Then s = String.Format("ALTER TABLE {0} ALTER COLUMN {1} TYPE {2} USING {1}::{2}, ALTER COLUMN {1} {3} NOT NULL",
                                            m.Groups(1).Value, m.Groups(2).Value, m.Groups(3).Value, If(m.Groups(4).Success, "SET", "DROP"))
        ' UPDATE t SET ... FROM a INNER JOIN t ON c WHERE w: PostgreSQL names t only after UPDATE.
        m = Regex.Match(s, "^\s*UPDATE\s+([\w.]+)\s+SET\s+(.*?)\s+FROM\s+([\w.]+)\s+INNER\s+JOIN\s+([\w.]+)\s+ON\s+(.*?)(?:\s+WHERE\s+(.*))?$", O)
        If m.Success Then
            Dim cel = Ostatni(m.Groups(1).Value)
            Dim z = If(Ostatni(m.Groups(4).Value) = cel, m.Groups(3).Value, If(Ostatni(m.Groups(3).Value) = cel, m.Groups(4).Value, Nothing))
            If z IsNot Nothing Then s = "UPDATE " & m.Groups(1).Value & " SET " & m.Groups(2).Value & " FROM " & z & " WHERE (" & m.Groups(5).Value & ")" &
                                        If(m.Groups(6).Success, " AND (" & m.Groups(6).Value & ")", "")
        End If
        ' SELECT TOP (n) ...: LIMIT n at the end of that SELECT.
        Do
            m = Regex.Match(s, "\bSELECT\s+(?:DISTINCT\s+)?(TOP\s*\(?\s*(\d+)\s*\)?)", O)
            If Not m.Success Then Exit Do
            Dim k = m.Index, d = 0
            While k < s.Length
                d += If(s(k) = "("c, 1, If(s(k) = ")"c, -1, 0))
                If d < 0 Then Exit While
                k += 1
            End While
            s = s.Substring(0, k) & " LIMIT " & m.Groups(2).Value & " " & s.Substring(k)
            s = s.Remove(m.Groups(1).Index, m.Groups(1).Length)
        Loop
        Return Regex.Replace(s, "§(\d+)§", Function(x) Literaly(CInt(x.Groups(1).Value)))
    End Function

    ''' <summary>The spelling that the batch gives a result column that PostgreSQL names in lower case.</summary>
    Public Function Nazwa(pg As String) As String
        If pg = "?column?" Then Return ""
        Dim e = Regex.Escape(pg)
        Dim m = Regex.Match(Tekst, "\bAS\s+(" & e & ")(?!\w)", RegexOptions.IgnoreCase)
        If Not m.Success Then m = Regex.Match(Tekst, "(?<![\w@§])(" & e & ")(?!\w)", RegexOptions.IgnoreCase)
        Return If(m.Success, m.Groups(1).Value, pg)
    End Function

    Private Shared Function Ostatni(nazwa As String) As String
        Return nazwa.Substring(nazwa.LastIndexOf("."c) + 1).ToLowerInvariant
    End Function

    ' A scalar CREATE FUNCTION (DECLARE, SELECT @v = ..., SET @v = ..., RETURN) as PL/pgSQL.
    Private Function Funkcja(m As Match) As String
        Dim parametry = Regex.Replace(m.Groups(2).Value, "@(\w+)\s+(AS\s+)?", "_$1 ", O)
        Dim tekst = Regex.Replace(m.Groups(4).Value, "@(\w+)", "_$1")
        Dim deklaracje As New StringBuilder("_r record; "), cialo As New StringBuilder
        ' T-SQL needs no ';' between statements: each starts with its keyword outside parentheses.
        Dim poczatki As New List(Of Integer), d = 0
        For Each w As Match In Regex.Matches(tekst, "\(|\)|\b(DECLARE|SELECT|SET|RETURN)\b", O)
            If w.Value = "(" Then
                d += 1
            ElseIf w.Value = ")" Then
                d -= 1
            ElseIf d = 0 Then
                poczatki.Add(w.Index)
            End If
        Next
        poczatki.Add(tekst.Length)
        For i = 0 To poczatki.Count - 2
            Dim x = Regex.Match(tekst.Substring(poczatki(i), poczatki(i + 1) - poczatki(i)), "^(\w+)\s+(.*?)\s*$", O)
            Dim reszta = x.Groups(2).Value
            Select Case x.Groups(1).Value.ToUpper
                Case "DECLARE" : deklaracje.Append(Regex.Replace(reszta, ",\s*(?=_)", "; ") & "; ")
                Case "RETURN" : cialo.Append("RETURN " & reszta & "; ")
                Case Else
                    ' SELECT @v = expr FROM ... works out expr once for every row, as SQL Server does.
                    Dim y = Regex.Match(reszta, "^(_\w+)\s*=\s*(.*?)(?:\s+FROM\s+(.*))?$", O)
                    If y.Groups(3).Success Then
                        cialo.Append("FOR _r IN SELECT * FROM " & y.Groups(3).Value & " LOOP " & y.Groups(1).Value & " := " &
                                     Regex.Replace(y.Groups(2).Value, "(?<![\w.§])[A-Za-z]\w*\b(?!\s*[(.])", Function(z) If(Slowa.Contains(z.Value), z.Value, "_r." & z.Value)) &
                                     "; END LOOP; ")
                    Else
                        cialo.Append(y.Groups(1).Value & " := " & y.Groups(2).Value & "; ")
                    End If
            End Select
        Next
        Return "CREATE FUNCTION " & m.Groups(1).Value & "(" & parametry & ") RETURNS " & m.Groups(3).Value &
               " LANGUAGE plpgsql AS $jk$ DECLARE " & deklaracje.ToString & "BEGIN " & cialo.ToString & "END $jk$"
    End Function
End Class
