' Stand-in for SQL Server (part of stubs/SqlServer): T-SQL functions, conversions and collations registered on SQLite,
' and the conversion of SQLite values to the SQL Server types of a result set.
Imports System.Globalization
Imports Microsoft.Data.Sqlite

Public Module Funcs
    ReadOnly Inv As CultureInfo = CultureInfo.InvariantCulture
    ReadOnly Dates As New Concurrent.ConcurrentDictionary(Of String, Date?)
    ReadOnly Formats As String() = {"yyyy-MM-dd HH:mm:ss.fff", "yyyy-MM-dd HH:mm:ss", "yyyy-MM-dd HH:mm", "yyyy-MM-dd", "yyyy-MM-ddTHH:mm:ss.fff", "yyyy-MM-ddTHH:mm:ss",
        "yyyy-MM-dd HH:mm:ss.fffffff", "yyyyMMdd", "yyyyMMdd HH:mm:ss", "MM-dd-yyyy", "M-d-yyyy", "yyyy/MM/dd", "MMM d yyyy h:mmtt", "MMM d yyyy h:mm:ss:ffftt", "MMM d, yyyy", "d MMM yyyy"}

    Sub F(c As SqliteConnection, name As String, fn As Func(Of Object(), Object))
        c.CreateFunction(Of Object)(name, Function(a As Object()) fn(a.Select(Function(x) If(TypeOf x Is DBNull, Nothing, x)).ToArray()), False)
    End Sub

    Sub Register(c As SqliteConnection)
        c.CreateCollation("TCI", Function(a, b) String.Compare(a.TrimEnd(" "c), b.TrimEnd(" "c), Inv, CompareOptions.IgnoreCase))
        c.CreateCollation("TGUID", Function(a, b) String.Compare(a.Trim(" {}".ToCharArray()), b.Trim(" {}".ToCharArray()), StringComparison.OrdinalIgnoreCase))
        c.CreateCollation("TDATE", Function(a, b)
                                       Dim x = ToDate(a), y = ToDate(b)
                                       Return If(x.HasValue AndAlso y.HasValue, x.Value.CompareTo(y.Value), String.CompareOrdinal(a, b))
                                   End Function)
        F(c, "getdate", Function(a) Engine.Iso(Now))
        F(c, "sysdatetime", Function(a) Engine.Iso(Now))
        F(c, "getutcdate", Function(a) Engine.Iso(Date.UtcNow))
        F(c, "newid", Function(a) Guid.NewGuid().ToString().ToUpperInvariant())
        F(c, "len", Function(a) If(a(0) Is Nothing, Nothing, CObj(CLng(ToStr(a(0)).TrimEnd(" "c).Length))))
        F(c, "datalength", Function(a) If(a(0) Is Nothing, Nothing, CObj(CLng(If(TypeOf a(0) Is Byte(), CType(a(0), Byte()).Length, ToStr(a(0)).Length * 2)))))
        F(c, "tleft", Function(a) If(a(0) Is Nothing, Nothing, ToStr(a(0)).Substring(0, Math.Min(Math.Max(0, CInt(a(1))), ToStr(a(0)).Length))))
        F(c, "tright", Function(a)
                           If a(0) Is Nothing Then Return Nothing
                           Dim s = ToStr(a(0)), n = Math.Min(Math.Max(0, CInt(a(1))), s.Length)
                           Return s.Substring(s.Length - n)
                       End Function)
        F(c, "charindex", Function(a)
                              If a(0) Is Nothing OrElse a(1) Is Nothing Then Return Nothing
                              Dim s = ToStr(a(1)), st = If(a.Length > 2, Math.Max(1, CInt(a(2))), 1)
                              Return CLng(If(st > s.Length, 0, s.IndexOf(ToStr(a(0)), st - 1, StringComparison.OrdinalIgnoreCase) + 1))
                          End Function)
        c.CreateFunction(Of Object, Object, Object, Object)("replace", Function(s, f, r)
                                                                          If s Is Nothing OrElse f Is Nothing OrElse r Is Nothing OrElse TypeOf s Is DBNull OrElse TypeOf f Is DBNull OrElse TypeOf r Is DBNull Then Return Nothing
                                                                          If ToStr(f) = "" Then Return ToStr(s)
                                                                          Return Text.RegularExpressions.Regex.Replace(ToStr(s), Text.RegularExpressions.Regex.Escape(ToStr(f)), ToStr(r).Replace("$", "$$"), Text.RegularExpressions.RegexOptions.IgnoreCase)
                                                                      End Function, True)
        c.CreateFunction(Of Object, Object)("upper", Function(s) If(s Is Nothing OrElse TypeOf s Is DBNull, Nothing, ToStr(s).ToUpperInvariant()), True)
        c.CreateFunction(Of Object, Object)("lower", Function(s) If(s Is Nothing OrElse TypeOf s Is DBNull, Nothing, ToStr(s).ToLowerInvariant()), True)
        c.CreateFunction(Of Object, Object, Object)("round", Function(x, n) TRound(x, n), True)
        F(c, "round", Function(a) If(a.Length > 2 AndAlso a(2) IsNot Nothing AndAlso ToLng(a(2)) <> 0, TTrunc(a(0), a(1)), TRound(a(0), a(1))))
        F(c, "format", Function(a)
                           Throw New SqlError(40000, "The SQL Server stand-in does not implement FORMAT().")
                       End Function)
        F(c, "floor", Function(a) If(a(0) Is Nothing, Nothing, If(TypeOf a(0) Is Long, a(0), CObj(Math.Floor(ToDbl(a(0)))))))
        F(c, "ceiling", Function(a) If(a(0) Is Nothing, Nothing, If(TypeOf a(0) Is Long, a(0), CObj(Math.Ceiling(ToDbl(a(0)))))))
        F(c, "power", Function(a) If(a(0) Is Nothing, Nothing, CObj(Math.Pow(ToDbl(a(0)), ToDbl(a(1))))))
        F(c, "sqrt", Function(a) If(a(0) Is Nothing, Nothing, CObj(Math.Sqrt(ToDbl(a(0))))))
        F(c, "space", Function(a) If(a(0) Is Nothing, Nothing, New String(" "c, Math.Max(0, CInt(a(0))))))
        F(c, "replicate", Function(a) If(a(0) Is Nothing, Nothing, String.Concat(Enumerable.Repeat(ToStr(a(0)), Math.Max(0, CInt(a(1)))))))
        F(c, "reverse", Function(a) If(a(0) Is Nothing, Nothing, New String(ToStr(a(0)).Reverse().ToArray())))
        F(c, "isnumeric", Function(a) CLng(If(a(0) IsNot Nothing AndAlso Double.TryParse(ToStr(a(0)), NumberStyles.Any, Inv, 0), 1, 0)))
        F(c, "isdate", Function(a) CLng(If(a(0) IsNot Nothing AndAlso TypeOf a(0) Is String AndAlso ToDate(a(0)).HasValue, 1, 0)))
        c.CreateFunction(Of Object, Boolean)("tisguid", Function(x) x Is Nothing OrElse TypeOf x Is DBNull OrElse TypeOf x Is Byte() OrElse Guid.TryParse(ToStr(x), Nothing), True)
        c.CreateFunction(Of Object, Boolean)("tisdate", Function(x) x Is Nothing OrElse TypeOf x Is DBNull OrElse ToDate(x).HasValue, True)
        F(c, "year", Function(a) DatePart("year", a(0)))
        F(c, "month", Function(a) DatePart("month", a(0)))
        F(c, "day", Function(a) DatePart("day", a(0)))
        F(c, "datepart", Function(a) DatePart(CStr(a(0)), a(1)))
        F(c, "datename", Function(a) DateName(CStr(a(0)), a(1)))
        F(c, "dateadd", Function(a) DateAdd(CStr(a(0)), a(1), a(2)))
        F(c, "datediff", Function(a) DateDiff(CStr(a(0)), a(1), a(2)))
        F(c, "tconvert", Function(a) TConvert(CStr(a(0)), a(1), a(2), CStr(a(3))))
        F(c, "tadd", Function(a) Add(a(0), a(1)))
        F(c, "getvar", Function(a)
                           Dim v As Object = Nothing
                           Engine.Current.Vars.TryGetValue(CStr(a(0)), v)
                           Return v
                       End Function)
        F(c, "setvar", Function(a)
                           Engine.Current.Vars(CStr(a(0))) = a(1)
                           Return a(1)
                       End Function)
        F(c, "objectproperty", Function(a)
                                   Dim p = CStr(a(1)).ToLowerInvariant(), id = If(a(0) Is Nothing, 0L, ToLng(a(0)))
                                   If p = "isprocedure" Then Return CLng(If(id < 0, 1, 0))
                                   Using cmd As New SqliteCommand("SELECT type FROM sqlite_master WHERE rowid = @i", c)
                                       cmd.Parameters.AddWithValue("@i", id)
                                       Dim t = TryCast(cmd.ExecuteScalar(), String)
                                       Return CLng(If((p = "isusertable" AndAlso t = "table") OrElse (p = "isview" AndAlso t = "view"), 1, 0))
                                   End Using
                               End Function)
        F(c, "db_name", Function(a) Engine.Current.Db.Name)
        F(c, "user_name", Function(a) "dbo")
        F(c, "suser_sname", Function(a) "sa")
        F(c, "host_name", Function(a) Environment.MachineName)
        F(c, "object_id", Function(a)
                              Dim n = CStr(a(0)).Split("."c).Last().Trim("[]".ToCharArray())
                              Using cmd As New SqliteCommand("SELECT rowid FROM sqlite_master WHERE name = @n COLLATE NOCASE UNION ALL SELECT -rowid FROM __procs WHERE name = @n", c)
                                  cmd.Parameters.AddWithValue("@n", n)
                                  Dim r = cmd.ExecuteScalar()
                                  Return If(r Is Nothing, Nothing, r)
                              End Using
                          End Function)
    End Sub

    Function TRound(x As Object, n As Object) As Object
        If x Is Nothing OrElse TypeOf x Is DBNull Then Return Nothing
        Dim d = If(n Is Nothing OrElse TypeOf n Is DBNull, 0, CInt(n))
        If TypeOf x Is Long AndAlso d >= 0 Then Return x
        Dim p = Math.Pow(10, d)
        Return Math.Round(ToDbl(x) * p, MidpointRounding.AwayFromZero) / p
    End Function

    Function TTrunc(x As Object, n As Object) As Object
        If x Is Nothing Then Return Nothing
        Dim p = Math.Pow(10, ToLng(n))
        Return Math.Truncate(ToDbl(x) * p) / p
    End Function

    Function ToStr(v As Object) As String
        If TypeOf v Is Double Then
            Dim d = CDbl(v)
            Return If(Math.Floor(d) = d AndAlso Math.Abs(d) < 1.0E+15, CLng(d).ToString(Inv), d.ToString("R", Inv))
        End If
        If TypeOf v Is Byte() Then Return Text.Encoding.UTF8.GetString(CType(v, Byte()))
        Return System.Convert.ToString(v, Inv)
    End Function

    Function ToDbl(v As Object) As Double
        If TypeOf v Is String AndAlso CStr(v).Trim() = "" Then Return 0
        If TypeOf v Is String Then Return Double.Parse(CStr(v).Trim(), NumberStyles.Any, Inv)
        Return System.Convert.ToDouble(v, Inv)
    End Function

    Function ToLng(v As Object) As Long
        If TypeOf v Is Long OrElse TypeOf v Is Integer Then Return CLng(v)
        If TypeOf v Is String Then
            Dim l As Long
            If CStr(v).Trim() = "" Then Return 0
            If Long.TryParse(CStr(v).Trim(), NumberStyles.Integer, Inv, l) Then Return l
            Dim s = CStr(v).Trim()
            If s.Equals("true", StringComparison.OrdinalIgnoreCase) Then Return 1
            If s.Equals("false", StringComparison.OrdinalIgnoreCase) Then Return 0
            Dim d As Decimal
            If Not Decimal.TryParse(s, NumberStyles.Any, Inv, d) Then Throw New SqlError(245, "Conversion failed when converting the varchar value '" & s & "' to data type int.")
            Return CLng(Math.Truncate(d))
        End If
        Return CLng(Math.Truncate(ToDbl(v)))
    End Function

    Function ToDate(v As Object) As Date?
        If v Is Nothing OrElse TypeOf v Is DBNull Then Return Nothing
        If TypeOf v Is Date Then Return CDate(v)
        If TypeOf v Is Long OrElse TypeOf v Is Double OrElse TypeOf v Is Integer Then Return New Date(1900, 1, 1).AddDays(CDbl(v))
        If TypeOf v Is Byte() Then
            Dim b = CType(v, Byte())
            If b.Length <> 8 Then Return Nothing
            Dim days = CInt(b(0)) << 24 Or CInt(b(1)) << 16 Or CInt(b(2)) << 8 Or b(3), ticks = CLng(b(4)) << 24 Or CLng(b(5)) << 16 Or CLng(b(6)) << 8 Or b(7)
            Return New Date(1900, 1, 1).AddDays(days).AddMilliseconds(Math.Round(ticks / 0.3))
        End If
        Dim s = CStr(v).Trim(), r As Date? = Nothing
        If s = "" Then Return New Date(1900, 1, 1)
        If Dates.TryGetValue(s, r) Then Return r
        Dim d As Date
        If Date.TryParseExact(s, Formats, Inv, DateTimeStyles.AllowWhiteSpaces, d) OrElse Date.TryParse(s, Inv, DateTimeStyles.AllowWhiteSpaces, d) Then r = d
        If Dates.Count > 100000 Then Dates.Clear()
        Dates(s) = r
        Return r
    End Function

    Function Part(p As String) As String
        Select Case p.ToLowerInvariant().Trim("'"c, """"c, "["c, "]"c)
            Case "year", "yy", "yyyy" : Return "y"
            Case "quarter", "qq", "q" : Return "q"
            Case "month", "mm", "m" : Return "m"
            Case "dayofyear", "dy", "y" : Return "dy"
            Case "day", "dd", "d" : Return "d"
            Case "week", "wk", "ww" : Return "wk"
            Case "weekday", "dw", "w" : Return "dw"
            Case "hour", "hh" : Return "h"
            Case "minute", "mi", "n" : Return "n"
            Case "second", "ss", "s" : Return "s"
            Case "millisecond", "ms" : Return "ms"
        End Select
        Throw New SqlError(155, "'" & p & "' is not a recognized datepart option.")
    End Function

    Function DateOf(v As Object) As Date
        Dim d = ToDate(v)
        If Not d.HasValue Then Throw New SqlError(241, "Conversion failed when converting date and/or time from character string.")
        Return d.Value
    End Function

    Function DatePart(p As String, v As Object) As Object
        If v Is Nothing Then Return Nothing
        Dim d = DateOf(v)
        Select Case Part(p)
            Case "y" : Return CLng(d.Year)
            Case "q" : Return CLng((d.Month - 1) \ 3 + 1)
            Case "m" : Return CLng(d.Month)
            Case "dy" : Return CLng(d.DayOfYear)
            Case "d" : Return CLng(d.Day)
            Case "wk"
                Dim jan1 = New Date(d.Year, 1, 1)
                Return CLng((d.DayOfYear + WeekDay(jan1) - 2) \ 7 + 1)
            Case "dw" : Return CLng(WeekDay(d))
            Case "h" : Return CLng(d.Hour)
            Case "n" : Return CLng(d.Minute)
            Case "s" : Return CLng(d.Second)
            Case Else : Return CLng(d.Millisecond)
        End Select
    End Function

    Function WeekDay(d As Date) As Integer
        Dim iso = If(d.DayOfWeek = DayOfWeek.Sunday, 7, CInt(d.DayOfWeek))
        Return ((iso - If(Engine.Current Is Nothing, 7, Engine.Current.DateFirst) + 7) Mod 7) + 1
    End Function

    Function DateName(p As String, v As Object) As Object
        If v Is Nothing Then Return Nothing
        Dim d = DateOf(v)
        Select Case Part(p)
            Case "m" : Return d.ToString("MMMM", Inv)
            Case "dw" : Return d.ToString("dddd", Inv)
        End Select
        Return CStr(DatePart(p, v))
    End Function

    Function DateAdd(p As String, n As Object, v As Object) As Object
        If v Is Nothing OrElse n Is Nothing Then Return Nothing
        Dim d = DateOf(v), k = CInt(Math.Truncate(ToDbl(n)))
        Select Case Part(p)
            Case "y" : d = d.AddYears(k)
            Case "q" : d = d.AddMonths(3 * k)
            Case "m" : d = d.AddMonths(k)
            Case "wk" : d = d.AddDays(7 * k)
            Case "h" : d = d.AddHours(k)
            Case "n" : d = d.AddMinutes(k)
            Case "s" : d = d.AddSeconds(k)
            Case "ms" : d = d.AddMilliseconds(k)
            Case Else : d = d.AddDays(k)
        End Select
        Return Engine.Iso(d)
    End Function

    Function DateDiff(p As String, a As Object, b As Object) As Object
        If a Is Nothing OrElse b Is Nothing Then Return Nothing
        Dim x = DateOf(a), y = DateOf(b)
        Select Case Part(p)
            Case "y" : Return CLng(y.Year - x.Year)
            Case "q" : Return CLng((y.Year * 4 + (y.Month - 1) \ 3) - (x.Year * 4 + (x.Month - 1) \ 3))
            Case "m" : Return CLng((y.Year * 12 + y.Month) - (x.Year * 12 + x.Month))
            Case "wk" : Return CLng(Math.Floor(((y.Date - New Date(1900, 1, 1)).Days + 1) / 7.0) - Math.Floor(((x.Date - New Date(1900, 1, 1)).Days + 1) / 7.0))
            Case "h" : Return y.Ticks \ TimeSpan.TicksPerHour - x.Ticks \ TimeSpan.TicksPerHour
            Case "n" : Return y.Ticks \ TimeSpan.TicksPerMinute - x.Ticks \ TimeSpan.TicksPerMinute
            Case "s" : Return y.Ticks \ TimeSpan.TicksPerSecond - x.Ticks \ TimeSpan.TicksPerSecond
            Case "ms" : Return y.Ticks \ TimeSpan.TicksPerMillisecond - x.Ticks \ TimeSpan.TicksPerMillisecond
            Case Else : Return CLng((y.Date - x.Date).Days)
        End Select
    End Function

    ''' <summary>CONVERT(type, value, style) / CAST: src is the value's SQL type where known.</summary>
    Function TConvert(type As String, v As Object, style As Object, src As String) As Object
        If v Is Nothing Then Return Nothing
        Dim b = Translator.Base(type), sb = Translator.Base(src), args = Translator.Args(type), st = If(style Is Nothing, -1, CInt(ToLng(style)))
        Select Case b
            Case "varchar", "nvarchar", "char", "nchar", "text", "ntext", "sysname"
                Dim s As String, d As Date? = Nothing
                If Translator.IsDate(sb) OrElse (st >= 0 AndAlso TypeOf v Is String AndAlso sb = "") Then d = ToDate(v)
                If d.HasValue AndAlso (Translator.IsDate(sb) OrElse st >= 0) Then
                    s = FormatDate(d.Value, Math.Max(st, 0))
                ElseIf sb = "uniqueidentifier" Then
                    s = ToStr(v).Trim("{}".ToCharArray()).ToUpperInvariant()
                ElseIf sb = "money" OrElse sb = "smallmoney" Then
                    s = ToDbl(v).ToString("0.00", Inv)
                ElseIf (sb = "decimal" OrElse sb = "numeric") AndAlso TypeOf v IsNot String Then
                    Dim sa = Translator.Args(src)
                    s = ToDbl(v).ToString("F" & If(sa.Length > 1, sa(1), "0"), Inv)
                Else
                    s = ToStr(v)
                End If
                Dim n = If(args.Length > 0, If(args(0) = "max", -1, CInt(args(0))), If(b.EndsWith("text"), -1, 30))
                If n > 0 AndAlso s.Length > n Then s = s.Substring(0, n)
                If n > 0 AndAlso b.EndsWith("char") AndAlso Not b.Contains("var") Then s = s.PadRight(n)
                Return s
            Case "int", "bigint", "smallint", "tinyint" : Return ToLng(v)
            Case "bit" : Return CLng(If(ToLng(v) <> 0, 1, 0))
            Case "float", "real" : Return ToDbl(v)
            Case "decimal", "numeric", "money", "smallmoney"
                Dim scale = If(b.Contains("money"), 4, If(args.Length > 1, CInt(args(1)), 0))
                Return Math.Round(ToDbl(v), scale, MidpointRounding.AwayFromZero)
            Case "datetime", "smalldatetime", "date", "datetime2"
                Dim d As Date? = Nothing, dd As Date
                If TypeOf v Is String AndAlso (st = 103 OrElse st = 3) AndAlso Date.TryParseExact(CStr(v).Trim(), {"dd/MM/yyyy", "dd/MM/yy", "d/M/yyyy"}, Inv, DateTimeStyles.None, dd) Then d = dd
                If Not d.HasValue Then d = DateOf(v)
                Return Engine.Iso(If(b = "date", d.Value.Date, d.Value))
            Case "uniqueidentifier"
                Dim g As Guid
                If Not Guid.TryParse(ToStr(v), g) Then Throw New SqlError(8169, "Conversion failed when converting from a character string to uniqueidentifier.")
                Return g.ToString().ToUpperInvariant()
            Case "varbinary", "binary", "image"
                Return If(TypeOf v Is Byte(), v, Text.Encoding.UTF8.GetBytes(ToStr(v)))
        End Select
        Return v
    End Function

    Function FormatDate(d As Date, style As Integer) As String
        Dim mon = d.ToString("MMM", Inv), h12 = d.ToString("%h", Inv).PadLeft(2), ampm = d.ToString("tt", Inv), dd = d.Day.ToString().PadLeft(2)
        Select Case style
            Case 1 : Return d.ToString("MM/dd/yy", Inv)
            Case 101 : Return d.ToString("MM/dd/yyyy", Inv)
            Case 2 : Return d.ToString("yy.MM.dd", Inv)
            Case 102 : Return d.ToString("yyyy.MM.dd", Inv)
            Case 3 : Return d.ToString("dd/MM/yy", Inv)
            Case 103 : Return d.ToString("dd/MM/yyyy", Inv)
            Case 4 : Return d.ToString("dd.MM.yy", Inv)
            Case 104 : Return d.ToString("dd.MM.yyyy", Inv)
            Case 5 : Return d.ToString("dd-MM-yy", Inv)
            Case 105 : Return d.ToString("dd-MM-yyyy", Inv)
            Case 6 : Return d.ToString("dd MMM yy", Inv)
            Case 106 : Return d.ToString("dd MMM yyyy", Inv)
            Case 7 : Return d.ToString("MMM dd, yy", Inv)
            Case 107 : Return d.ToString("MMM dd, yyyy", Inv)
            Case 8, 108 : Return d.ToString("HH:mm:ss", Inv)
            Case 9, 109 : Return mon & " " & dd & " " & d.ToString("yyyy", Inv) & " " & h12 & d.ToString(":mm:ss:fff", Inv) & ampm
            Case 10 : Return d.ToString("MM-dd-yy", Inv)
            Case 110 : Return d.ToString("MM-dd-yyyy", Inv)
            Case 11 : Return d.ToString("yy/MM/dd", Inv)
            Case 111 : Return d.ToString("yyyy/MM/dd", Inv)
            Case 12 : Return d.ToString("yyMMdd", Inv)
            Case 112 : Return d.ToString("yyyyMMdd", Inv)
            Case 13, 113 : Return d.ToString("dd MMM yyyy HH:mm:ss:fff", Inv)
            Case 14, 114 : Return d.ToString("HH:mm:ss:fff", Inv)
            Case 20, 120 : Return d.ToString("yyyy-MM-dd HH:mm:ss", Inv)
            Case 21, 121, 25 : Return d.ToString("yyyy-MM-dd HH:mm:ss.fff", Inv)
            Case 126 : Return d.ToString("yyyy-MM-ddTHH:mm:ss.fff", Inv)
            Case Else : Return mon & " " & dd & " " & d.ToString("yyyy", Inv) & " " & h12 & d.ToString(":mm", Inv) & ampm
        End Select
    End Function

    ''' <summary>T-SQL "+": adds numbers, joins strings; NULL if either side is NULL.</summary>
    Function Add(a As Object, b As Object) As Object
        If a Is Nothing OrElse b Is Nothing Then Return Nothing
        If TypeOf a Is String AndAlso TypeOf b Is String Then Return CStr(a) & CStr(b)
        If TypeOf a Is Byte() AndAlso TypeOf b Is Byte() Then Return CType(a, Byte()).Concat(CType(b, Byte())).ToArray()
        Dim x, y As Double
        If TypeOf a Is String AndAlso Not Double.TryParse(CStr(a), NumberStyles.Any, Inv, x) Then Return CStr(a) & ToStr(b)
        If TypeOf b Is String AndAlso Not Double.TryParse(CStr(b), NumberStyles.Any, Inv, y) Then Return ToStr(a) & CStr(b)
        If TypeOf a Is Long AndAlso TypeOf b Is Long Then Return CLng(a) + CLng(b)
        Return ToDbl(a) + ToDbl(b)
    End Function
End Module

''' <summary>Sends a result set: fixes the types still unknown from the values, converts the values, writes the tokens.</summary>
Public Module Output
    Sub SetType(c As Col, decl As String)
        Dim t = decl.ToLowerInvariant().Replace("[", "").Replace("]", "")
        c.Identity = c.Identity OrElse t.Contains("identity")
        Dim b = Translator.Base(t), a = Translator.Args(t)
        Dim n = If(a.Length > 0, If(a(0) = "max", -1, CInt(a(0))), 30)
        Select Case b
            Case "int", "integer", "mediumint" : c.Type = "int"
            Case "bigint", "smallint", "tinyint", "bit", "float", "real", "money", "smallmoney", "uniqueidentifier", "ntext", "text", "image" : c.Type = b
            Case "double" : c.Type = "float"
            Case "decimal", "numeric"
                c.Type = "decimal" : c.Prec = If(a.Length > 0, CByte(a(0)), 18) : c.Scale = If(a.Length > 1, CByte(a(1)), 0)
            Case "datetime", "smalldatetime", "date", "datetime2", "datetimeoffset" : c.Type = "datetime"
            Case "nvarchar", "nchar", "sysname", "xml" : c.Type = "nvarchar" : c.Length = n
            Case "varchar", "char" : c.Type = "varchar" : c.Length = n
            Case "varbinary", "binary", "timestamp", "rowversion", "blob" : c.Type = "varbinary" : c.Length = n
            Case Else : c.Type = "nvarchar" : c.Length = -1
        End Select
    End Sub

    Function Conv(c As Col, v As Object) As Object
        If v Is Nothing OrElse TypeOf v Is DBNull Then Return Nothing
        Select Case c.Type
            Case "int" : Return CInt(ToLng(v))
            Case "bigint" : Return ToLng(v)
            Case "smallint" : Return CShort(ToLng(v))
            Case "tinyint" : Return CByte(ToLng(v))
            Case "bit" : Return ToLng(v) <> 0
            Case "float", "real" : Return ToDbl(v)
            Case "money", "smallmoney", "decimal" : Return CDec(ToDbl(v))
            Case "datetime" : Return DateOf(v)
            Case "uniqueidentifier"
                If TypeOf v Is Byte() AndAlso CType(v, Byte()).Length = 16 Then Return New Guid(CType(v, Byte()))
                Dim g As Guid
                If Not Guid.TryParse(ToStr(v), g) Then Throw New SqlError(8169, "Conversion failed when converting from a character string to uniqueidentifier.")
                Return g
            Case "varbinary", "image" : Return If(TypeOf v Is Byte(), v, Text.Encoding.UTF8.GetBytes(ToStr(v)))
        End Select
        Return ToStr(v)
    End Function

    Sub Send(w As TdsWriter, cols As List(Of Col), rows As List(Of Object()), browse As Boolean, fmtOnly As Boolean)
        For i = 0 To cols.Count - 1
            Dim c = cols(i), vals = rows.Select(Function(r) r(i)).Where(Function(v) v IsNot Nothing AndAlso TypeOf v IsNot DBNull).ToList()
            If c.Type Is Nothing Then
                If vals.Count > 0 AndAlso vals.All(Function(v) TypeOf v Is Long) Then
                    c.Type = If(vals.All(Function(v) CLng(v) >= Integer.MinValue AndAlso CLng(v) <= Integer.MaxValue), "int", "bigint")
                ElseIf vals.Count > 0 AndAlso vals.All(Function(v) TypeOf v Is Long OrElse TypeOf v Is Double) Then
                    c.Type = "float"
                ElseIf vals.Count > 0 AndAlso vals.All(Function(v) TypeOf v Is Byte()) Then
                    c.Type = "varbinary" : c.Length = -1
                Else
                    c.Type = "nvarchar" : c.Length = 4000
                End If
            End If
            If c.IsExpr AndAlso (c.Type = "nvarchar" OrElse c.Type = "varchar") AndAlso c.Length >= 0 Then
                c.Length = If(vals.Any(Function(v) ToStr(v).Length > 4000), -1, Math.Max(c.Length, If(vals.Count = 0, 1, vals.Max(Function(v) ToStr(v).Length))))
            End If
            If c.IsExpr AndAlso c.Type = "decimal" Then c.Prec = 38
            For Each r In rows
                r(i) = Conv(c, r(i))
                If r(i) Is Nothing Then c.Nullable = True
            Next
        Next
        w.ColMetadata(cols)
        If browse Then w.BrowseInfo(cols)
        For Each r In rows
            w.Row(cols, r)
        Next
    End Sub
End Module
