' Stand-in for Microsoft SQL Server (TDS) used for development and tests; it is not the real server.
' Rewrites T-SQL into SQLite SQL by rules over tokens; text inside string literals is never changed.
Imports System.Globalization
Imports System.Text

Public Module SqlRewriter
    Private ReadOnly Inv As CultureInfo = CultureInfo.InvariantCulture
    Private ReadOnly DateFormats As String() = {"yyyy-M-d H:m:s", "yyyy-M-d H:m:s.FFF", "yyyy-M-d H:m", "yyyy-M-d",
        "yyyy.M.d H:m:s", "yyyy.M.d", "yyyy/M/d H:m:s", "yyyy/M/d", "yyyyMMdd", "yyyyMMdd H:m:s"}
    Private ReadOnly DotNetFormat As String() = {"yyyy", "MM", "dd", "HH", "mm", "ss"}
    Private ReadOnly SqliteFormat As String() = {"%Y", "%m", "%d", "%H", "%M", "%S"}

    ''' <summary>Tokens: whitespace or comments, 'strings' (N'..' too), [names], "names", words, numbers, single characters.</summary>
    Public Function Tokenize(sql As String) As List(Of String)
        Dim tokens As New List(Of String)
        Dim i As Integer = 0
        While i < sql.Length
            Dim c As Char = sql(i)
            Dim j As Integer = i + 1
            If Char.IsWhiteSpace(c) Then
                While j < sql.Length AndAlso Char.IsWhiteSpace(sql(j))
                    j += 1
                End While
            ElseIf c = "-"c AndAlso CharAt(sql, j) = "-"c Then
                j = sql.IndexOf(vbLf, j)
                If j < 0 Then j = sql.Length
            ElseIf c = "/"c AndAlso CharAt(sql, j) = "*"c Then
                j = sql.IndexOf("*/", j + 1)
                j = If(j < 0, sql.Length, j + 2)
            ElseIf c = "'"c Then
                j = EndOfQuoted(sql, j, "'"c)
            ElseIf (c = "N"c OrElse c = "n"c) AndAlso CharAt(sql, j) = "'"c Then
                j = EndOfQuoted(sql, j + 1, "'"c)
            ElseIf c = "["c Then
                j = EndOfQuoted(sql, j, "]"c)
            ElseIf c = """"c Then
                j = EndOfQuoted(sql, j, """"c)
            ElseIf Char.IsLetterOrDigit(c) OrElse c = "_"c OrElse c = "@"c OrElse c = "#"c Then
                ' Words; numbers also take their decimal point (12.5).
                While j < sql.Length AndAlso (Char.IsLetterOrDigit(sql(j)) OrElse "_@#$".IndexOf(sql(j)) >= 0 OrElse
                                              (sql(j) = "."c AndAlso Char.IsDigit(c)))
                    j += 1
                End While
            End If
            tokens.Add(sql.Substring(i, j - i))
            i = j
        End While
        Return tokens
    End Function

    Private Function CharAt(s As String, i As Integer) As Char
        Return If(i < s.Length, s(i), ChrW(0))
    End Function

    ' Index just past the closing quote; a doubled quote stands for one quote.
    Private Function EndOfQuoted(sql As String, j As Integer, quote As Char) As Integer
        Do
            Dim k As Integer = sql.IndexOf(quote, j)
            If k < 0 Then Return sql.Length
            If k + 1 < sql.Length AndAlso sql(k + 1) = quote Then
                j = k + 2
            Else
                Return k + 1
            End If
        Loop
    End Function

    ''' <summary>Splits a batch or script on ';' outside quotes; empty statements are left out.</summary>
    Public Function SplitStatements(sql As String) As List(Of String)
        Dim result As New List(Of String)
        Dim current As New StringBuilder()
        Dim tokens As List(Of String) = Tokenize(sql)
        tokens.Add(";")
        For Each token As String In tokens
            ' Statements are split only at ';', so two statements separated by nothing but a line
            ' break run as one, whereas SQL Server accepts them without a semicolon.
            If token <> ";" Then
                current.Append(token)
            Else
                If FirstWord(current.ToString()) <> "" Then result.Add(current.ToString())
                current.Clear()
            End If
        Next
        Return result
    End Function

    ''' <summary>The first keyword of a statement in upper case (leading parentheses skipped), or "".</summary>
    Public Function FirstWord(sql As String) As String
        For Each token As String In Tokenize(sql)
            If Not IsSpace(token) AndAlso token <> "(" Then Return token.ToUpperInvariant()
        Next
        Return ""
    End Function

    Private Function IsSpace(token As String) As Boolean
        Return Char.IsWhiteSpace(token(0)) OrElse token.StartsWith("--") OrElse token.StartsWith("/*")
    End Function

    Private Function IsString(token As String) As Boolean
        Return token.StartsWith("'")
    End Function

    ' Token at i, or "" past either end.
    Private Function Tok(t As List(Of String), i As Integer) As String
        Return If(i >= 0 AndAlso i < t.Count, t(i), "")
    End Function

    ' Index of the next (or with stepBy -1 the previous) token that is not whitespace or a comment.
    Private Function NextSig(t As List(Of String), i As Integer, Optional stepBy As Integer = 1) As Integer
        Do
            i += stepBy
        Loop While i >= 0 AndAlso i < t.Count AndAlso IsSpace(t(i))
        Return i
    End Function

    Private Function MatchParen(t As List(Of String), open As Integer) As Integer
        Dim depth As Integer = 0
        For i As Integer = open To t.Count - 1
            If t(i) = "(" Then depth += 1
            If t(i) = ")" Then depth -= 1
            If depth = 0 Then Return i
        Next
        Return t.Count - 1
    End Function

    ' The tokens of each comma-separated part between the parentheses at open and close (whitespace only when asked).
    Private Function SplitArgs(t As List(Of String), open As Integer, close As Integer, Optional keepSpace As Boolean = False) As List(Of List(Of String))
        Dim args As New List(Of List(Of String)) From {New List(Of String)}
        Dim depth As Integer = 0
        For i As Integer = open + 1 To close - 1
            If t(i) = "(" Then depth += 1
            If t(i) = ")" Then depth -= 1
            If t(i) = "," AndAlso depth = 0 Then
                args.Add(New List(Of String))
            ElseIf keepSpace OrElse Not IsSpace(t(i)) Then
                args(args.Count - 1).Add(t(i))
            End If
        Next
        Return args
    End Function

    Private Function Unquote(name As String) As String
        If name.StartsWith("""") Then Return name.Substring(1, name.Length - 2).Replace("""""", """")
        Return name
    End Function

    ''' <summary>Rewrites one T-SQL statement into SQLite SQL (CREATE TABLE may gain trigger statements).</summary>
    Public Function Rewrite(statement As String, database As String) As String
        Dim t As List(Of String) = Tokenize(statement)
        For i As Integer = 0 To t.Count - 1
            If t(i).StartsWith("N'") OrElse t(i).StartsWith("n'") Then t(i) = t(i).Substring(1)
            If t(i).StartsWith("@") Then t(i) = t(i).ToLowerInvariant() ' parameter names ignore case, as on SQL Server
            If t(i).StartsWith("[") Then t(i) = """" & t(i).Substring(1, t(i).Length - 2).Replace("]]", "]").Replace("""", """""") & """"
        Next
        Dim k As Integer = 0
        While k < t.Count
            Dim word As String = t(k).ToUpperInvariant()
            Dim nxt As Integer = NextSig(t, k)
            If (word = "DBO" OrElse word = """DBO""") AndAlso Tok(t, k + 1) = "." AndAlso Tok(t, NextSig(t, k, -1)) <> "." Then
                t.RemoveRange(k, 2)
                Continue While
            ElseIf word = "INFORMATION_SCHEMA" AndAlso Tok(t, k + 1) = "." AndAlso Tok(t, k + 2).ToUpperInvariant() = "TABLES" Then
                t.RemoveRange(k, 3)
                ' Only tables are listed, all under schema dbo; SQL Server also lists views here,
                ' with TABLE_TYPE 'VIEW'.
                t.Insert(k, "(SELECT '" & database.Replace("'", "''") & "' AS TABLE_CATALOG, 'dbo' AS TABLE_SCHEMA, " &
                    "name COLLATE NOCASE AS TABLE_NAME, 'BASE TABLE' AS TABLE_TYPE FROM sqlite_master " &
                    "WHERE type = 'table' AND name NOT LIKE 'sqlite_%')")
            ElseIf (word = "CONVERT" OrElse word = "FORMAT") AndAlso Tok(t, nxt) = "(" Then
                Dim close As Integer = MatchParen(t, nxt)
                Dim args As List(Of List(Of String)) = SplitArgs(t, nxt, close, word = "FORMAT")
                Dim replacement As List(Of String) = If(word = "CONVERT", ConvertDate(args), FormatDate(args))
                If replacement IsNot Nothing Then
                    t.RemoveRange(k, close - k + 1)
                    t.InsertRange(k, replacement)
                End If
            ElseIf t(k) = "+" AndAlso (IsString(Tok(t, NextSig(t, k, -1))) OrElse IsString(Tok(t, nxt))) Then
                ' '+' becomes concatenation only beside a string literal; between two text columns
                ' it stays SQLite addition, where SQL Server would join the strings.
                t(k) = "||"
            End If
            k += 1
        End While
        Dim first As Integer = NextSig(t, -1)
        If Tok(t, first).ToUpperInvariant() = "CREATE" AndAlso Tok(t, NextSig(t, first)).ToUpperInvariant() = "TABLE" Then
            Return CreateTable(t)
        End If
        Return String.Concat(t)
    End Function

    ' CONVERT(DateTime, '<text>'[, 102]) becomes the literal 'yyyy-MM-dd HH:mm:ss'; other CONVERTs stay.
    Private Function ConvertDate(args As List(Of List(Of String))) As List(Of String)
        If args.Count < 2 OrElse args.Count > 3 OrElse args(0).Count <> 1 OrElse args(1).Count <> 1 Then Return Nothing
        If args(0)(0).ToUpperInvariant() <> "DATETIME" OrElse Not IsString(args(1)(0)) Then Return Nothing
        If args.Count = 3 AndAlso String.Concat(args(2)) <> "102" Then Return Nothing
        Dim text As String = LiteralText(args(1)(0)).Trim()
        Dim value As Date
        ' Only the year-first texts in DateFormats are accepted, whatever the session language;
        ' SQL Server also reads day-first or month-first texts under its date format setting.
        If Not Date.TryParseExact(text, DateFormats, Inv, DateTimeStyles.None, value) Then
            Throw New FormatException("Conversion failed when converting date and/or time from character string '" & text & "'.")
        End If
        ' Fractional seconds are dropped, where a SQL Server datetime keeps them to about three
        ' milliseconds.
        Return New List(Of String) From {"'" & value.ToString("yyyy-MM-dd HH:mm:ss", Inv) & "'"}
    End Function

    ' format(<expr>, 'dd-MM-yyyy') becomes strftime('%d-%m-%Y', <expr>).
    Private Function FormatDate(args As List(Of List(Of String))) As List(Of String)
        If args.Count <> 2 Then Return Nothing
        Dim formatArg As List(Of String) = args(1).FindAll(Function(x) Not IsSpace(x))
        If formatArg.Count <> 1 OrElse Not IsString(formatArg(0)) Then Return Nothing
        Dim format As String = LiteralText(formatArg(0))
        Dim mapped As New StringBuilder()
        Dim i As Integer = 0
        While i < format.Length
            ' Only these six patterns are mapped: 'yy' or 'M', for example, is copied as literal
            ' letters, where SQL Server FORMAT would print a two-digit year or an unpadded month.
            Dim found As Integer = Array.FindIndex(DotNetFormat, Function(f) String.CompareOrdinal(format, i, f, 0, f.Length) = 0)
            If found >= 0 Then
                mapped.Append(SqliteFormat(found))
                i += DotNetFormat(found).Length
            Else
                mapped.Append(If(format(i) = "%"c, "%%", format(i).ToString()))
                i += 1
            End If
        End While
        Dim result As New List(Of String) From {"strftime", "(", "'" & mapped.ToString().Replace("'", "''") & "'", ", "}
        result.AddRange(args(0))
        result.Add(")")
        Return result
    End Function

    Private Function LiteralText(literal As String) As String
        Return literal.Substring(1, literal.Length - 2).Replace("''", "'")
    End Function

    ''' <summary>
    ''' CREATE TABLE as SQL Server writes it: IDENTITY columns become INTEGER PRIMARY KEY AUTOINCREMENT
    ''' (the table's PRIMARY KEY then becomes UNIQUE), storage options are dropped, text columns get
    ''' COLLATE NOCASE and date columns get triggers that store datetime(value).
    ''' </summary>
    Private Function CreateTable(t As List(Of String)) As String
        Dim open As Integer = t.IndexOf("(")
        If open < 0 Then Return String.Concat(t)
        Dim close As Integer = MatchParen(t, open)
        Dim table As String = t(NextSig(t, open, -1))
        Dim hasIdentity As Boolean = t.Exists(Function(x) x.ToUpperInvariant() = "IDENTITY")
        Dim definitions As New List(Of String)
        Dim triggers As New StringBuilder()
        For Each part As List(Of String) In SplitArgs(t, open, close)
            If part.Count = 0 Then Continue For
            If {"CONSTRAINT", "PRIMARY", "UNIQUE", "FOREIGN", "CHECK"}.Contains(part(0).ToUpperInvariant()) Then
                definitions.Add(CleanConstraints(part, hasIdentity))
            Else
                definitions.Add(ColumnDefinition(part, table, triggers))
            End If
        Next
        Return String.Concat(t.GetRange(0, open)).Trim() & " (" & String.Join(", ", definitions) & ")" & triggers.ToString()
    End Function

    Private Function ColumnDefinition(p As List(Of String), table As String, triggers As StringBuilder) As String
        If p.Count < 2 Then Return String.Join(" ", p)
        Dim column As String = p(0)
        Dim type As String = Unquote(p(1))
        Dim k As Integer = 2
        If Tok(p, k) = "(" Then
            Dim close As Integer = MatchParen(p, k)
            Dim size As String = String.Concat(p.GetRange(k + 1, close - k - 1))
            ' The length stays in the type, but SQLite does not enforce it, so longer text is
            ' stored whole where SQL Server would reject it.
            If size.ToUpperInvariant() <> "MAX" Then type &= "(" & size & ")"
            k = close + 1
        End If
        ' The seed and increment of IDENTITY are ignored, so numbering starts at 1 and goes up by
        ' 1.
        If p.Exists(Function(x) x.ToUpperInvariant() = "IDENTITY") Then Return column & " INTEGER PRIMARY KEY AUTOINCREMENT"
        Dim rest As String = CleanConstraints(p.GetRange(k, p.Count - k), False)
        Dim baseType As String = type.Split("("c)(0).ToLowerInvariant()
        ' SQLite's NOCASE folds only ASCII letters, so 'Á' and 'á' still differ, unlike SQL
        ' Server's case-insensitive collations.
        If {"nvarchar", "varchar", "nchar", "char", "ntext", "text"}.Contains(baseType) Then rest &= " COLLATE NOCASE"
        If {"datetime", "date", "smalldatetime"}.Contains(baseType) Then
            Dim value As String = "datetime(NEW." & column & ")"
            ' Values that datetime() cannot read are kept as written, where SQL Server would
            ' reject them.
            Dim body As String = " FOR EACH ROW WHEN " & value & " IS NOT NULL AND " & value & " <> NEW." & column &
                " BEGIN UPDATE " & table & " SET " & column & " = " & value & " WHERE rowid = NEW.rowid; END"
            Dim name As String = Unquote(table) & "_" & Unquote(column)
            triggers.Append("; CREATE TRIGGER """ & name & "_ins"" AFTER INSERT ON " & table & body)
            triggers.Append("; CREATE TRIGGER """ & name & "_upd"" AFTER UPDATE OF " & column & " ON " & table & body)
        End If
        Return (column & " " & type & " " & rest).Trim()
    End Function

    ' Drops CLUSTERED/NONCLUSTERED, WITH (...) and ON [filegroup]; turns PRIMARY KEY into UNIQUE when asked.
    Private Function CleanConstraints(p As List(Of String), primaryKeyToUnique As Boolean) As String
        Dim kept As New List(Of String)
        Dim i As Integer = 0
        While i < p.Count
            Dim word As String = p(i).ToUpperInvariant()
            Dim following As String = Tok(p, i + 1).ToUpperInvariant()
            If word = "CLUSTERED" OrElse word = "NONCLUSTERED" Then
                ' dropped
            ElseIf word = "WITH" AndAlso following = "(" Then
                i = MatchParen(p, i + 1)
            ElseIf word = "ON" AndAlso following <> "DELETE" AndAlso following <> "UPDATE" Then
                i += 1
            ElseIf word = "PRIMARY" AndAlso following = "KEY" AndAlso primaryKeyToUnique Then
                ' UNIQUE lets several rows hold NULL, where a SQL Server primary key refuses NULL.
                kept.Add("UNIQUE")
                i += 1
            Else
                kept.Add(p(i))
            End If
            i += 1
        End While
        Return String.Join(" ", kept)
    End Function
End Module
