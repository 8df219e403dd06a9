' Stand-in for SQL Server under the SAF framework: turns the module's SQL Server statements into
' SQLite ones and adds to a SQLite connection the SQL Server functions they call.
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports Microsoft.Data.Sqlite

Namespace Mellaria.SAF.Server

    ''' <summary>
    ''' Translates the SQL Server forms the module uses into SQLite. Dates are TEXT in the form
    ''' yyyy-MM-dd HH:mm:ss; a number used as a date counts days from 1900-01-01, as in SQL Server.
    ''' </summary>
    Public Class SqlDialect

        Private Const Opt As RegexOptions = RegexOptions.IgnoreCase Or RegexOptions.Singleline
        Private Const DateForm As String = "yyyy-MM-dd HH:mm:ss"
        Private Shared ReadOnly Zero As New Date(1900, 1, 1)

        ''' <summary>A function made by CREATE FUNCTION: its @parameters and its RETURN expression.</summary>
        Private Class SqlFunction
            Public Params As New List(Of String)
            Public Body As String
        End Class

        Private ReadOnly mFunctions As New Dictionary(Of String, SqlFunction)(StringComparer.OrdinalIgnoreCase)

#Region "SQLite functions"

        ''' <summary>Adds datediff, datepart, isnumeric and todatetime (for cast(X as datetime)).</summary>
        Public Shared Sub Register(ByVal conn As SqliteConnection)
            conn.CreateFunction(Of Object, Object, Object, Object)("datediff", AddressOf SqlDateDiff, True)
            conn.CreateFunction(Of Object, Object, Object)("datepart", AddressOf SqlDatePart, True)
            conn.CreateFunction(Of Object, Object)("isnumeric", AddressOf SqlIsNumeric, True)
            conn.CreateFunction(Of Object, Object)("todatetime", AddressOf SqlToDateTime, True)
        End Sub

        ''' <summary>A date from stored text or from a number of days since 1900-01-01; Nothing for NULL.</summary>
        Private Shared Function ToDate(ByVal v As Object) As Date?
            If v Is Nothing OrElse IsDBNull(v) Then Return Nothing
            If TypeOf v Is Long OrElse TypeOf v Is Double Then Return Zero.AddDays(CDbl(v))
            Dim s As String = CStr(v).Trim(), d As Date, n As Double
            If Date.TryParseExact(s, {DateForm, "yyyy-MM-dd", "yyyy-MM-dd HH:mm:ss.FFFFFFF"}, CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then Return d
            If Double.TryParse(s, NumberStyles.Float, CultureInfo.InvariantCulture, n) Then Return Zero.AddDays(n)
            If Date.TryParse(s, CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then Return d
            Throw New ArgumentException("Not a date: " & s)
        End Function

        ''' <summary>SQL Server's datediff: the number of part boundaries crossed from a to b.</summary>
        Private Shared Function SqlDateDiff(ByVal part As Object, ByVal a As Object, ByVal b As Object) As Object
            Dim x As Date? = ToDate(a), y As Date? = ToDate(b)
            If Not x.HasValue OrElse Not y.HasValue Then Return DBNull.Value
            Dim d1 As Date = x.Value, d2 As Date = y.Value
            Select Case CStr(part).ToLowerInvariant()
                Case "yy", "yyyy", "year" : Return CLng(d2.Year - d1.Year)
                Case "mm", "m", "month" : Return CLng((d2.Year - d1.Year) * 12 + d2.Month - d1.Month)
                Case "dd", "d", "day" : Return CLng((d2.Date - d1.Date).TotalDays)
                Case "hh", "hour" : Return d2.Ticks \ TimeSpan.TicksPerHour - d1.Ticks \ TimeSpan.TicksPerHour
                Case "mi", "n", "minute" : Return d2.Ticks \ TimeSpan.TicksPerMinute - d1.Ticks \ TimeSpan.TicksPerMinute
                Case "ss", "s", "second" : Return d2.Ticks \ TimeSpan.TicksPerSecond - d1.Ticks \ TimeSpan.TicksPerSecond
            End Select
            Throw New ArgumentException("datediff: unsupported part " & CStr(part))
        End Function

        ''' <summary>SQL Server's datepart; dw counts from 1 = Sunday.</summary>
        Private Shared Function SqlDatePart(ByVal part As Object, ByVal value As Object) As Object
            Dim x As Date? = ToDate(value)
            If Not x.HasValue Then Return DBNull.Value
            Dim d As Date = x.Value
            Select Case CStr(part).ToLowerInvariant()
                Case "dw", "w", "weekday" : Return CLng(d.DayOfWeek) + 1
                Case "yy", "yyyy", "year" : Return CLng(d.Year)
                Case "mm", "m", "month" : Return CLng(d.Month)
                Case "dd", "d", "day" : Return CLng(d.Day)
                Case "hh", "hour" : Return CLng(d.Hour)
                Case "mi", "n", "minute" : Return CLng(d.Minute)
                Case "ss", "s", "second" : Return CLng(d.Second)
            End Select
            Throw New ArgumentException("datepart: unsupported part " & CStr(part))
        End Function

        Private Shared Function SqlIsNumeric(ByVal value As Object) As Object
            If value Is Nothing OrElse IsDBNull(value) Then Return 0L
            If TypeOf value Is Long OrElse TypeOf value Is Double Then Return 1L
            Dim n As Double
            Return If(Double.TryParse(CStr(value).Trim(), NumberStyles.Float Or NumberStyles.AllowThousands Or NumberStyles.AllowCurrencySymbol, CultureInfo.InvariantCulture, n), 1L, 0L)
        End Function

        ''' <summary>cast(X as datetime): a number of days from 1900-01-01 becomes date text; text stays.</summary>
        Private Shared Function SqlToDateTime(ByVal value As Object) As Object
            If value Is Nothing OrElse IsDBNull(value) Then Return DBNull.Value
            If TypeOf value Is Long OrElse TypeOf value Is Double Then Return ToDate(value).Value.ToString(DateForm, CultureInfo.InvariantCulture)
            Return value
        End Function

#End Region

#Region "Translation"

        ''' <summary>
        ''' The SQLite statement for a SQL Server one, without its comments; "" when the statement
        ''' was fully handled here (CREATE FUNCTION is recorded and inlined into later statements,
        ''' DROP FUNCTION forgets it).
        ''' </summary>
        Public Function Translate(ByVal sql As String) As String
            sql = Regex.Replace(sql, "'[^']*'|--[^\r\n]*|/\*.*?\*/", Function(c) If(c.Value.StartsWith("'"), c.Value, " "), RegexOptions.Singleline)
            Dim m As Match = Regex.Match(sql, "^\s*create\s+function\s+(?:dbo\.)?(\w+)\s*\((.*?)\)\s*returns\s+\w+(?:\s*\([\d\s,]*\))?\s+as\s+begin\s+return\s*(.*?)\s*;?\s*end\s*;?\s*$", Opt)
            If m.Success Then
                Dim f As New SqlFunction With {.Body = m.Groups(3).Value}
                For Each p As Match In Regex.Matches(m.Groups(2).Value, "@\w+")
                    f.Params.Add(p.Value)
                Next
                If Not f.Body.StartsWith("(") Then f.Body = "(" & f.Body & ")"
                mFunctions(m.Groups(1).Value) = f
                Return ""
            End If
            m = Regex.Match(sql, "^\s*drop\s+function\s+(?:if\s+exists\s+)?(?:dbo\.)?(\w+)\s*;?\s*$", Opt)
            If m.Success Then
                mFunctions.Remove(m.Groups(1).Value)
                Return ""
            End If

            Dim s As String = Inline(sql)
            s = Regex.Replace(s, "^\s*if\s+object_id\s*\(\s*N?'[^']*'\s*(?:,\s*N?'U'\s*)?\)\s+is\s+not\s+null\s+drop\s+table\s+([\w\[\]]+)\s*;?\s*$", "DROP TABLE IF EXISTS $1", Opt)
            s = Subst(s, "(?<![\w.])N'", "'")
            s = Subst(s, "\s*\bwith\s*\(\s*nolock\s*\)", "")
            s = Subst(s, "\{\s*d\s*'([^']*)'\s*\}", "'$1 00:00:00'")
            s = Subst(s, "\{\s*ts\s*'([^']*)'\s*\}", "'$1'")
            s = Subst(s, "\bdbo\.", "")
            s = Subst(s, "\bisnull\s*\(", "ifnull(")
            s = Subst(s, "\b(datediff|datepart)\s*\(\s*(\w+)\s*,", "$1('$2',")
            If Regex.IsMatch(s, "^\s*create\s+table\b", Opt) Then
                s = Subst(s, "\bint\s+identity\b(?:\s*\(\s*\d+\s*,\s*\d+\s*\))?", "INTEGER PRIMARY KEY AUTOINCREMENT")
            End If
            s = CastDates(s)
            s = TopToLimit(s)
            Return UpdateFrom(s)
        End Function

        ''' <summary>Replaces each call of a recorded function by its SELECT, with the arguments put in for the @parameters.</summary>
        Private Function Inline(ByVal s As String) As String
            For pass As Integer = 1 To 100
                Dim done As Boolean = True
                For Each f As KeyValuePair(Of String, SqlFunction) In mFunctions
                    Dim m As Match = Regex.Match(Mask(s, False), "(?<![\w.])(?:dbo\.)?" & Regex.Escape(f.Key) & "\s*\(", Opt)
                    If Not m.Success Then Continue For
                    Dim open As Integer = m.Index + m.Length - 1, close As Integer = FindEnd(s, open + 1)
                    Dim args As List(Of String) = SplitTop(s.Substring(open + 1, close - open - 1))
                    If args.Count <> f.Value.Params.Count Then Throw New ArgumentException(f.Key & " takes " & f.Value.Params.Count & " arguments")
                    Dim body As String = f.Value.Body
                    For i As Integer = 0 To args.Count - 1
                        Dim arg As String = "(" & args(i).Trim() & ")"
                        body = Regex.Replace(body, Regex.Escape(f.Value.Params(i)) & "\b", Function(x) arg, RegexOptions.IgnoreCase)
                    Next
                    s = s.Substring(0, m.Index) & body & s.Substring(close + 1)
                    done = False
                    Exit For
                Next
                If done Then Return s
            Next
            Throw New ArgumentException("Function calls nest too deep: " & s)
        End Function

        ''' <summary>cast(X as datetime) becomes todatetime(X).</summary>
        Private Shared Function CastDates(ByVal s As String) As String
            Dim ms As MatchCollection = Regex.Matches(Mask(s, False), "\bcast\s*\(", Opt)
            For k As Integer = ms.Count - 1 To 0 Step -1
                Dim open As Integer = ms(k).Index + ms(k).Length - 1, close As Integer = FindEnd(s, open + 1)
                Dim m As Match = Regex.Match(s.Substring(open + 1, close - open - 1), "^(.*)\s+as\s+(?:small)?datetime2?\s*$", Opt)
                If m.Success Then s = s.Substring(0, ms(k).Index) & "todatetime(" & m.Groups(1).Value & ")" & s.Substring(close + 1)
            Next
            Return s
        End Function

        ''' <summary>SELECT TOP n ... becomes SELECT ... LIMIT n, at the end of its parentheses or statement.</summary>
        Private Shared Function TopToLimit(ByVal s As String) As String
            Dim m As Match = Regex.Match(Mask(s, False), "\bselect\s+top\s*\(?\s*(\d+)\s*\)?\s+", Opt)
            While m.Success
                Dim e As Integer = FindEnd(s, m.Index + m.Length)
                Dim head As String = s.Substring(0, e), tail As String = s.Substring(e)
                If tail = "" Then
                    tail = Regex.Match(head, "[\s;]*$").Value
                    head = head.Substring(0, head.Length - tail.Length)
                End If
                s = head.Substring(0, m.Index) & "select " & head.Substring(m.Index + m.Length) & " LIMIT " & m.Groups(1).Value & tail
                m = Regex.Match(Mask(s, False), "\bselect\s+top\s*\(?\s*(\d+)\s*\)?\s+", Opt)
            End While
            Return s
        End Function

        ''' <summary>
        ''' UPDATE alias SET ... FROM table alias ... WHERE w becomes SQLite's UPDATE table AS __u SET
        ''' ... FROM (the same FROM) WHERE (w) AND __u.rowid = alias.rowid; SET targets lose an alias.
        ''' prefix. Other statements pass unchanged.
        ''' </summary>
        Private Shared Function UpdateFrom(ByVal s As String) As String
            Dim m As Match = Regex.Match(Mask(s, True), "^\s*update\s+(?<a>\[?\w+\]?)\s+set\b(?<set>.*?)\bfrom\b(?<from>.*?)(?:\bwhere\b(?<where>.*?))?\s*;?\s*$", Opt)
            If Not m.Success Then Return s
            Dim target As String = m.Groups("a").Value.Trim("["c, "]"c)
            Dim fromText As String = s.Substring(m.Groups("from").Index, m.Groups("from").Length)
            Dim t As Match = Regex.Match(Mask(fromText, True), "(?:^|,|\bjoin\b)\s*(?<t>\[?\w+\]?)\s+(?:as\s+)?\[?" & Regex.Escape(target) & "\]?(?![\w.])", Opt)
            If Not t.Success Then Return s
            Dim sets As New List(Of String)
            For Each a As String In SplitTop(s.Substring(m.Groups("set").Index, m.Groups("set").Length))
                sets.Add(Regex.Replace(a.Trim(), "^\[?" & Regex.Escape(target) & "\]?\.", "", RegexOptions.IgnoreCase))
            Next
            Dim where As String = If(m.Groups("where").Success, "(" & s.Substring(m.Groups("where").Index, m.Groups("where").Length).Trim() & ") AND ", "")
            Return "UPDATE " & t.Groups("t").Value & " AS __u SET " & String.Join(", ", sets) & " FROM " & fromText.Trim() & " WHERE " & where & "__u.rowid = " & target & ".rowid"
        End Function

#End Region

#Region "Text helpers"

        ''' <summary>
        ''' s with the insides of string literals blanked, and with parens also the insides of
        ''' parentheses, so that patterns see only code (or only the top level); positions stay.
        ''' </summary>
        Private Shared Function Mask(ByVal s As String, ByVal parens As Boolean) As String
            Dim c() As Char = s.ToCharArray(), quoted As Boolean, depth As Integer
            For i As Integer = 0 To c.Length - 1
                Dim inner As Boolean = depth > 0
                If c(i) = "'"c Then
                    quoted = Not quoted
                ElseIf quoted Then
                    c(i) = " "c
                ElseIf c(i) = "("c Then
                    depth += 1
                ElseIf c(i) = ")"c Then
                    depth -= 1
                    inner = depth > 0
                End If
                If parens AndAlso inner Then c(i) = " "c
            Next
            Return New String(c)
        End Function

        ''' <summary>Replaces the matches found outside string literals; the replacement works on the original text.</summary>
        Private Shared Function Subst(ByVal s As String, ByVal pattern As String, ByVal replacement As String) As String
            Dim ms As MatchCollection = Regex.Matches(Mask(s, False), pattern, Opt)
            For k As Integer = ms.Count - 1 To 0 Step -1
                Dim m As Match = ms(k)
                s = s.Substring(0, m.Index) & Regex.Replace(s.Substring(m.Index, m.Length), pattern, replacement, Opt) & s.Substring(m.Index + m.Length)
            Next
            Return s
        End Function

        ''' <summary>The position of the first unmatched ")" from start on, outside literals; the length of s if none.</summary>
        Private Shared Function FindEnd(ByVal s As String, ByVal start As Integer) As Integer
            Dim quoted As Boolean, depth As Integer
            For i As Integer = start To s.Length - 1
                If s(i) = "'"c Then
                    quoted = Not quoted
                ElseIf Not quoted AndAlso s(i) = "("c Then
                    depth += 1
                ElseIf Not quoted AndAlso s(i) = ")"c Then
                    depth -= 1
                    If depth < 0 Then Return i
                End If
            Next
            Return s.Length
        End Function

        ''' <summary>s split at its top-level commas.</summary>
        Private Shared Function SplitTop(ByVal s As String) As List(Of String)
            Dim parts As New List(Of String), top As String = Mask(s, True), start As Integer
            For i As Integer = 0 To s.Length - 1
                If top(i) = ","c Then
                    parts.Add(s.Substring(start, i - start))
                    start = i + 1
                End If
            Next
            parts.Add(s.Substring(start))
            Return parts
        End Function

#End Region

    End Class

End Namespace
