' Stand-in replacing SQL Server for this program: SQL Server's built-in functions and its typed "+"
' as SQLite functions (registered for every connection the stand-in opens).
Imports System.Globalization
Imports System.Text
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Friend Class SqlFunctions

    Private Shared ReadOnly goInv As CultureInfo = CultureInfo.InvariantCulture

    Public Shared Sub RegisterAll()
        For Each oType In GetType(SqlFunctions).Assembly.GetTypes()
            If oType.IsSubclassOf(GetType(SqliteFunction)) Then SqliteFunction.RegisterFunction(oType)
        Next
    End Sub

    Private Shared Function gbIsNumber(ByVal v As Object) As Boolean
        Return TypeOf v Is Long OrElse TypeOf v Is Integer OrElse TypeOf v Is Double OrElse TypeOf v Is Decimal OrElse TypeOf v Is Boolean
    End Function

    Private Shared Function gbIsNull(ByVal v As Object) As Boolean
        Return v Is Nothing OrElse v Is DBNull.Value
    End Function

    ' a text value that is a date in the stored format
    Private Shared Function gbIsDateText(ByVal v As Object, ByRef dt As DateTime) As Boolean
        Dim s As String = TryCast(v, String)
        If s Is Nothing OrElse s.Length < 10 OrElse s(4) <> "-"c Then Return False
        Return ResultSet.gbParseDate(s, dt)
    End Function

    Private Shared Function gbNumber(ByVal v As Object, ByRef d As Double) As Boolean
        If gbIsNumber(v) Then d = Convert.ToDouble(v) : Return True
        Dim s As String = TryCast(v, String)
        If s Is Nothing Then Return False
        Return Double.TryParse(s.Trim(), NumberStyles.Float, goInv, d)
    End Function

    Private Shared Function goNumberResult(ByVal d As Double, ByVal a As Object, ByVal b As Object) As Object
        If (TypeOf a Is Long OrElse TypeOf a Is String) AndAlso (TypeOf b Is Long OrElse TypeOf b Is String) AndAlso d = Math.Floor(d) AndAlso Math.Abs(d) < 9.0E+18 Then Return CLng(d)
        Return d
    End Function

    Public Shared Function gsDate(ByVal dt As DateTime) As String
        Return dt.ToString(ResultSet.gsDateFormat, goInv)
    End Function

    ' a + b: numbers add, text concatenates, a date moves by days
    Public Shared Function goAdd(ByVal a As Object, ByVal b As Object) As Object
        If gbIsNull(a) OrElse gbIsNull(b) Then Return DBNull.Value
        If TypeOf a Is Byte() Then a = ResultSet.gsToText(a)
        If TypeOf b Is Byte() Then b = ResultSet.gsToText(b)
        If gbIsNumber(a) AndAlso gbIsNumber(b) Then
            If TypeOf a Is Long AndAlso TypeOf b Is Long Then Return CLng(a) + CLng(b)
            Return Convert.ToDouble(a) + Convert.ToDouble(b)
        End If
        Dim dt As DateTime
        Dim d As Double
        If gbIsDateText(a, dt) AndAlso gbIsNumber(b) Then Return gsDate(dt.AddDays(Convert.ToDouble(b)))
        If gbIsDateText(b, dt) AndAlso gbIsNumber(a) Then Return gsDate(dt.AddDays(Convert.ToDouble(a)))
        If gbIsNumber(a) AndAlso gbNumber(b, d) Then Return goNumberResult(Convert.ToDouble(a) + d, a, b)
        If gbIsNumber(b) AndAlso gbNumber(a, d) Then Return goNumberResult(Convert.ToDouble(b) + d, a, b)
        ' Text that is not a number is concatenated with a number here, e.g. 'abc' + 1 gives abc1,
        ' where SQL Server raises a conversion error for varchar plus int.
        Return ResultSet.gsToText(a) & ResultSet.gsToText(b)
    End Function

    Public Shared Function goSubtract(ByVal a As Object, ByVal b As Object) As Object
        If gbIsNull(a) OrElse gbIsNull(b) Then Return DBNull.Value
        If TypeOf a Is Long AndAlso TypeOf b Is Long Then Return CLng(a) - CLng(b)
        Dim dt, dt2 As DateTime
        Dim d, d2 As Double
        If gbIsDateText(a, dt) Then
            If gbIsDateText(b, dt2) Then Return gsDate(New DateTime(1900, 1, 1).Add(dt - dt2))
            If gbNumber(b, d) Then Return gsDate(dt.AddDays(-d))
        End If
        If gbNumber(a, d) AndAlso gbNumber(b, d2) Then Return goNumberResult(d - d2, a, b)
        Return DBNull.Value
    End Function

    ' a value as a date: stored text, other date texts, or days since 1900-01-01
    Public Shared Function gbToDate(ByVal v As Object, ByRef dt As DateTime) As Boolean
        If gbIsNull(v) Then Return False
        If gbIsNumber(v) Then dt = New DateTime(1900, 1, 1).AddDays(Convert.ToDouble(v)) : Return True
        Dim s As String = ResultSet.gsToText(v).Trim()
        If ResultSet.gbParseDate(s, dt) Then Return True
        Return DateTime.TryParseExact(s, {"dd.MM.yyyy", "dd.MM.yyyy HH:mm:ss", "dd.MM.yyyy HH:mm", "d.M.yyyy", "dd/MM/yyyy", "MM/dd/yyyy HH:mm:ss", "MM/dd/yyyy", "yyyy.MM.dd", "HH:mm:ss", "HH:mm"},
                                      goInv, DateTimeStyles.None, dt) OrElse DateTime.TryParse(s, goInv, DateTimeStyles.None, dt)
    End Function

    ' CONVERT(type, value[, style]) and CAST(value AS type)
    Public Shared Function goConvert(ByVal sType As String, ByVal v As Object, ByVal oStyle As Object) As Object
        If gbIsNull(v) Then Return DBNull.Value
        sType = sType.ToUpperInvariant().Replace(" ", "")
        Dim lLen As Integer = -1
        Dim lParen As Integer = sType.IndexOf("("c)
        Dim sArgs As String = ""
        If lParen > 0 Then
            sArgs = sType.Substring(lParen + 1).TrimEnd(")"c)
            sType = sType.Substring(0, lParen)
            If sArgs <> "MAX" AndAlso Not sArgs.Contains(",") Then Integer.TryParse(sArgs, lLen)
        End If
        Dim lStyle As Integer = If(gbIsNull(oStyle), -1, Convert.ToInt32(oStyle))
        Dim dt As DateTime
        Dim d As Double
        Select Case sType
            Case "CHAR", "VARCHAR", "NCHAR", "NVARCHAR", "TEXT", "NTEXT", "SYSNAME"
                Dim s As String
                If lStyle >= 0 AndAlso gbIsDateText(v, dt) Then
                    s = gsDateStyle(dt, lStyle)
                ElseIf TypeOf v Is Double Then
                    ' A float becomes fixed notation with up to 14 decimals, e.g. 1234567.0 gives
                    ' 1234567, while SQL Server's default style gives at most six significant
                    ' digits, 1.23457e+006.
                    s = CDbl(v).ToString("0.##############", goInv)
                Else
                    s = ResultSet.gsToText(v)
                End If
                If lLen < 0 AndAlso lParen < 0 Then lLen = 30
                If lLen > 0 AndAlso s.Length > lLen Then s = s.Substring(0, lLen)
                If (sType = "CHAR" OrElse sType = "NCHAR") AndAlso lLen > 0 Then s = s.PadRight(lLen)
                Return s
            Case "INT", "INTEGER", "BIGINT", "SMALLINT", "TINYINT"
                If TypeOf v Is Long Then Return v
                If Not gbNumber(v, d) Then Throw New FormatException("Conversion failed when converting the value '" & ResultSet.gsToText(v) & "' to data type int.")
                ' Text with a fraction such as '1.5' becomes 1 here, while SQL Server fails to
                ' convert that text to int. No range check is made either, so values too large for
                ' SMALLINT or TINYINT pass, where SQL Server raises an overflow error.
                Return CLng(Math.Truncate(d))
            Case "FLOAT", "REAL"
                If Not gbNumber(v, d) Then Throw New FormatException("Error converting data type to float.")
                Return d
            Case "DECIMAL", "NUMERIC", "MONEY", "SMALLMONEY"
                If Not gbNumber(v, d) Then Throw New FormatException("Error converting data type to numeric.")
                Dim lScale As Integer = If(sType.Contains("MONEY"), 4, 0)
                If sArgs.Contains(",") Then Integer.TryParse(sArgs.Split(","c)(1), lScale)
                Return Math.Round(d, lScale, MidpointRounding.AwayFromZero)
            Case "BIT"
                ' Text that is not a number, 'TRUE' included, gives NULL in this stub, unlike SQL
                ' Server, which accepts 'TRUE'/'FALSE' and raises a conversion error for other
                ' text.
                If Not gbNumber(v, d) Then Return DBNull.Value
                Return If(d <> 0, 1L, 0L)
            Case "DATETIME", "SMALLDATETIME", "DATE", "DATETIME2", "TIME"
                If TypeOf v Is String AndAlso lStyle >= 0 Then
                    Dim s As String = CStr(v).Trim()
                    Dim sFormat As String = Nothing
                    Select Case lStyle
                        Case 104 : sFormat = "dd.MM.yyyy"
                        Case 103 : sFormat = "dd/MM/yyyy"
                        Case 101 : sFormat = "MM/dd/yyyy"
                        Case 112 : sFormat = "yyyyMMdd"
                    End Select
                    If sFormat IsNot Nothing AndAlso DateTime.TryParseExact(s.Split(" "c)(0), sFormat, goInv, DateTimeStyles.None, dt) Then
                        Return gsDate(dt)
                    End If
                End If
                If Not gbToDate(v, dt) Then Throw New FormatException("Conversion failed when converting date and/or time from character string.")
                ' Only DATE drops the time. TIME keeps the date, and SMALLDATETIME keeps the
                ' seconds, unlike SQL Server, whose time holds only the time of day and whose
                ' smalldatetime rounds to the minute.
                If sType = "DATE" Then dt = dt.Date
                Return gsDate(dt)
            ' Any type name not listed returns the value unchanged, where SQL Server converts it
            ' to that type or rejects the type.
            Case Else
                Return v
        End Select
    End Function

    Private Shared Function gsDateStyle(ByVal dt As DateTime, ByVal lStyle As Integer) As String
        Select Case lStyle
            Case 101 : Return dt.ToString("MM/dd/yyyy", goInv)
            Case 102 : Return dt.ToString("yyyy.MM.dd", goInv)
            Case 103 : Return dt.ToString("dd/MM/yyyy", goInv)
            Case 104 : Return dt.ToString("dd.MM.yyyy", goInv)
            Case 105 : Return dt.ToString("dd-MM-yyyy", goInv)
            Case 108, 8 : Return dt.ToString("HH:mm:ss", goInv)
            Case 112 : Return dt.ToString("yyyyMMdd", goInv)
            Case 120, 20 : Return dt.ToString("yyyy-MM-dd HH:mm:ss", goInv)
            Case 121, 21 : Return dt.ToString("yyyy-MM-dd HH:mm:ss.fff", goInv)
            Case 126 : Return dt.ToString("yyyy-MM-ddTHH:mm:ss.fff", goInv)
            Case 23 : Return dt.ToString("yyyy-MM-dd", goInv)
            Case 4 : Return dt.ToString("dd.MM.yy", goInv)
            Case Else : Return dt.ToString("MMM dd yyyy h:mmtt", goInv)
        End Select
    End Function

    Public Shared Function gsPart(ByVal v As Object) As String
        Select Case ResultSet.gsToText(v).ToLowerInvariant()
            Case "year", "yy", "yyyy" : Return "yy"
            Case "quarter", "qq", "q" : Return "qq"
            Case "month", "mm", "m" : Return "mm"
            Case "dayofyear", "dy", "y" : Return "dy"
            Case "day", "dd", "d" : Return "dd"
            Case "week", "wk", "ww" : Return "wk"
            Case "weekday", "dw", "w" : Return "dw"
            Case "hour", "hh" : Return "hh"
            Case "minute", "mi", "n" : Return "mi"
            Case "second", "ss", "s" : Return "ss"
            Case "millisecond", "ms" : Return "ms"
            Case Else : Throw New ArgumentException("unknown date part " & ResultSet.gsToText(v))
        End Select
    End Function

    Public Shared Function goDateAdd(ByVal oPart As Object, ByVal oNumber As Object, ByVal oDate As Object) As Object
        Dim dt As DateTime
        If gbIsNull(oNumber) OrElse Not gbToDate(oDate, dt) Then Return DBNull.Value
        Dim d As Double
        gbNumber(oNumber, d)
        Dim l As Integer = CInt(Math.Truncate(d))
        Select Case gsPart(oPart)
            Case "yy" : dt = dt.AddYears(l)
            Case "qq" : dt = dt.AddMonths(3 * l)
            Case "mm" : dt = dt.AddMonths(l)
            Case "dy", "dd", "dw" : dt = dt.AddDays(l)
            Case "wk" : dt = dt.AddDays(7 * l)
            Case "hh" : dt = dt.AddHours(l)
            Case "mi" : dt = dt.AddMinutes(l)
            Case "ss" : dt = dt.AddSeconds(l)
            Case "ms" : dt = dt.AddMilliseconds(l)
        End Select
        Return gsDate(dt)
    End Function

    ' number of boundaries of the part crossed from a to b
    Public Shared Function goDateDiff(ByVal oPart As Object, ByVal oFrom As Object, ByVal oTo As Object) As Object
        Dim a, b As DateTime
        If Not gbToDate(oFrom, a) OrElse Not gbToDate(oTo, b) Then Return DBNull.Value
        Select Case gsPart(oPart)
            Case "yy" : Return CLng(b.Year - a.Year)
            Case "qq" : Return CLng((b.Year - a.Year) * 4 + ((b.Month - 1) \ 3) - ((a.Month - 1) \ 3))
            Case "mm" : Return CLng((b.Year - a.Year) * 12 + b.Month - a.Month)
            Case "dy", "dd", "dw" : Return CLng((b.Date - a.Date).TotalDays)
            Case "wk" : Return CLng((b.Date.AddDays(-CInt(b.DayOfWeek)) - a.Date.AddDays(-CInt(a.DayOfWeek))).TotalDays / 7)
            Case "hh" : Return CLng(Math.Floor((b - a.Date).TotalHours) - Math.Floor((a - a.Date).TotalHours))
            Case "mi" : Return CLng(Math.Floor((b - a.Date).TotalMinutes) - Math.Floor((a - a.Date).TotalMinutes))
            Case "ss" : Return CLng(Math.Floor((b - a.Date).TotalSeconds) - Math.Floor((a - a.Date).TotalSeconds))
            Case Else : Return CLng((b - a).TotalMilliseconds)
        End Select
    End Function

    Public Shared Function goDatePart(ByVal oPart As Object, ByVal oDate As Object) As Object
        Dim dt As DateTime
        If Not gbToDate(oDate, dt) Then Return DBNull.Value
        Select Case gsPart(oPart)
            Case "yy" : Return CLng(dt.Year)
            Case "qq" : Return CLng((dt.Month - 1) \ 3 + 1)
            Case "mm" : Return CLng(dt.Month)
            Case "dy" : Return CLng(dt.DayOfYear)
            Case "dd" : Return CLng(dt.Day)
            Case "wk" : Return CLng(CultureInfo.InvariantCulture.Calendar.GetWeekOfYear(dt, CalendarWeekRule.FirstDay, DayOfWeek.Sunday))
            ' Sunday is always 1 here, as under SQL Server's us_english default. SET DATEFIRST,
            ' which shifts this numbering in SQL Server, has no effect.
            Case "dw" : Return CLng(dt.DayOfWeek) + 1
            Case "hh" : Return CLng(dt.Hour)
            Case "mi" : Return CLng(dt.Minute)
            Case "ss" : Return CLng(dt.Second)
            Case Else : Return CLng(dt.Millisecond)
        End Select
    End Function

    Public Shared Function gsText(ByVal v As Object) As String
        If gbIsNull(v) Then Return Nothing
        Return ResultSet.gsToText(v)
    End Function

End Class

<SqliteFunction(Name:="tsql_add", Arguments:=2, FuncType:=FunctionType.Scalar)>
Friend Class FnAdd
    Inherits SqliteFunction
    Public Overrides Function Invoke(ByVal a() As Object) As Object
        Return SqlFunctions.goAdd(a(0), a(1))
    End Function
End Class

<SqliteFunction(Name:="tsql_sub", Arguments:=2, FuncType:=FunctionType.Scalar)>
Friend Class FnSub
    Inherits SqliteFunction
    Public Overrides Function Invoke(ByVal a() As Object) As Object
        Return SqlFunctions.goSubtract(a(0), a(1))
    End Function
End Class

<SqliteFunction(Name:="getdate", Arguments:=0, FuncType:=FunctionType.Scalar)>
Friend Class FnGetDate
    Inherits SqliteFunction
    Public Overrides Function Invoke(ByVal a() As Object) As Object
        Return SqlFunctions.gsDate(DateTime.Now)
    End Function
End Class

<SqliteFunction(Name:="getutcdate", Arguments:=0, FuncType:=FunctionType.Scalar)>
Friend Class FnGetUtcDate
    Inherits SqliteFunction
    Public Overrides Function Invoke(ByVal a() As Object) As Object
        Return SqlFunctions.gsDate(DateTime.UtcNow)
    End Function
End Class

<SqliteFunction(Name:="tsql_convert", Arguments:=-1, FuncType:=FunctionType.Scalar)>
Friend Class FnConvert
    Inherits SqliteFunction
    Public Overrides Function Invoke(ByVal a() As Object) As Object
        Return SqlFunctions.goConvert(CStr(a(0)), a(1), If(a.Length > 2, a(2), Nothing))
    End Function
End Class

<SqliteFunction(Name:="tsql_left", Arguments:=2, FuncType:=FunctionType.Scalar)>
Friend Class FnLeft
    Inherits SqliteFunction
    Public Overrides Function Invoke(ByVal a() As Object) As Object
        Dim s As String = SqlFunctions.gsText(a(0))
        If s Is Nothing OrElse a(1) Is DBNull.Value Then Return DBNull.Value
        ' A negative length gives an empty string here, where SQL Server raises an invalid length
        ' error.
        Return s.Substring(0, Math.Max(0, Math.Min(s.Length, Convert.ToInt32(a(1)))))
    End Function
End Class

<SqliteFunction(Name:="tsql_right", Arguments:=2, FuncType:=FunctionType.Scalar)>
Friend Class FnRight
    Inherits SqliteFunction
    Public Overrides Function Invoke(ByVal a() As Object) As Object
        Dim s As String = SqlFunctions.gsText(a(0))
        If s Is Nothing OrElse a(1) Is DBNull.Value Then Return DBNull.Value
        ' A negative length gives an empty string here, where SQL Server raises an invalid length
        ' error.
        Dim l As Integer = Math.Max(0, Math.Min(s.Length, Convert.ToInt32(a(1))))
        Return s.Substring(s.Length - l)
    End Function
End Class

<SqliteFunction(Name:="len", Arguments:=1, FuncType:=FunctionType.Scalar)>
Friend Class FnLen
    Inherits SqliteFunction
    Public Overrides Function Invoke(ByVal a() As Object) As Object
        Dim s As String = SqlFunctions.gsText(a(0))
        If s Is Nothing Then Return DBNull.Value
        Return CLng(s.TrimEnd(" "c).Length)
    End Function
End Class

<SqliteFunction(Name:="datalength", Arguments:=1, FuncType:=FunctionType.Scalar)>
Friend Class FnDataLength
    Inherits SqliteFunction
    Public Overrides Function Invoke(ByVal a() As Object) As Object
        If TypeOf a(0) Is Byte() Then Return CLng(CType(a(0), Byte()).Length)
        Dim s As String = SqlFunctions.gsText(a(0))
        If s Is Nothing Then Return DBNull.Value
        ' Text always counts two bytes per character, e.g. 'abc' gives 6, while SQL Server gives 3
        ' for a varchar value.
        Return CLng(s.Length * 2)
    End Function
End Class

<SqliteFunction(Name:="charindex", Arguments:=-1, FuncType:=FunctionType.Scalar)>
Friend Class FnCharIndex
    Inherits SqliteFunction
    Public Overrides Function Invoke(ByVal a() As Object) As Object
        Dim sFind As String = SqlFunctions.gsText(a(0))
        Dim s As String = SqlFunctions.gsText(a(1))
        If sFind Is Nothing OrElse s Is Nothing Then Return DBNull.Value
        Dim lStart As Integer = If(a.Length > 2 AndAlso a(2) IsNot DBNull.Value, Math.Max(1, Convert.ToInt32(a(2))), 1)
        If lStart > s.Length Then Return 0L
        ' An empty search string gives the start position (1 by default) here, where SQL Server
        ' returns 0.
        Return CLng(s.IndexOf(sFind, lStart - 1, StringComparison.OrdinalIgnoreCase) + 1)
    End Function
End Class

<SqliteFunction(Name:="upper", Arguments:=1, FuncType:=FunctionType.Scalar)>
Friend Class FnUpper
    Inherits SqliteFunction
    Public Overrides Function Invoke(ByVal a() As Object) As Object
        Dim s As String = SqlFunctions.gsText(a(0))
        If s Is Nothing Then Return DBNull.Value
        Return s.ToUpperInvariant()
    End Function
End Class

<SqliteFunction(Name:="lower", Arguments:=1, FuncType:=FunctionType.Scalar)>
Friend Class FnLower
    Inherits SqliteFunction
    Public Overrides Function Invoke(ByVal a() As Object) As Object
        Dim s As String = SqlFunctions.gsText(a(0))
        If s Is Nothing Then Return DBNull.Value
        Return s.ToLowerInvariant()
    End Function
End Class

<SqliteFunction(Name:="dateadd", Arguments:=3, FuncType:=FunctionType.Scalar)>
Friend Class FnDateAdd
    Inherits SqliteFunction
    Public Overrides Function Invoke(ByVal a() As Object) As Object
        Return SqlFunctions.goDateAdd(a(0), a(1), a(2))
    End Function
End Class

<SqliteFunction(Name:="datediff", Arguments:=3, FuncType:=FunctionType.Scalar)>
Friend Class FnDateDiff
    Inherits SqliteFunction
    Public Overrides Function Invoke(ByVal a() As Object) As Object
        Return SqlFunctions.goDateDiff(a(0), a(1), a(2))
    End Function
End Class

<SqliteFunction(Name:="datepart", Arguments:=2, FuncType:=FunctionType.Scalar)>
Friend Class FnDatePart
    Inherits SqliteFunction
    Public Overrides Function Invoke(ByVal a() As Object) As Object
        Return SqlFunctions.goDatePart(a(0), a(1))
    End Function
End Class

<SqliteFunction(Name:="year", Arguments:=1, FuncType:=FunctionType.Scalar)>
Friend Class FnYear
    Inherits SqliteFunction
    Public Overrides Function Invoke(ByVal a() As Object) As Object
        Return SqlFunctions.goDatePart("yy", a(0))
    End Function
End Class

<SqliteFunction(Name:="month", Arguments:=1, FuncType:=FunctionType.Scalar)>
Friend Class FnMonth
    Inherits SqliteFunction
    Public Overrides Function Invoke(ByVal a() As Object) As Object
        Return SqlFunctions.goDatePart("mm", a(0))
    End Function
End Class

<SqliteFunction(Name:="day", Arguments:=1, FuncType:=FunctionType.Scalar)>
Friend Class FnDay
    Inherits SqliteFunction
    Public Overrides Function Invoke(ByVal a() As Object) As Object
        Return SqlFunctions.goDatePart("dd", a(0))
    End Function
End Class

<SqliteFunction(Name:="newid", Arguments:=0, FuncType:=FunctionType.Scalar)>
Friend Class FnNewId
    Inherits SqliteFunction
    Public Overrides Function Invoke(ByVal a() As Object) As Object
        Return Guid.NewGuid().ToString().ToUpperInvariant()
    End Function
End Class

<SqliteFunction(Name:="isnumeric", Arguments:=1, FuncType:=FunctionType.Scalar)>
Friend Class FnIsNumeric
    Inherits SqliteFunction
    Public Overrides Function Invoke(ByVal a() As Object) As Object
        Dim d As Double
        If a(0) Is DBNull.Value Then Return 0L
        ' Only strings Double.TryParse accepts count, so '$' or '+' alone gives 0, unlike SQL
        ' Server's ISNUMERIC, which returns 1 for them.
        Return If(Double.TryParse(ResultSet.gsToText(a(0)).Trim(), NumberStyles.Float, CultureInfo.InvariantCulture, d), 1L, 0L)
    End Function
End Class

<SqliteFunction(Name:="str", Arguments:=-1, FuncType:=FunctionType.Scalar)>
Friend Class FnStr
    Inherits SqliteFunction
    Public Overrides Function Invoke(ByVal a() As Object) As Object
        If a(0) Is DBNull.Value Then Return DBNull.Value
        Dim lLen As Integer = If(a.Length > 1, Convert.ToInt32(a(1)), 10)
        Dim lDec As Integer = If(a.Length > 2, Convert.ToInt32(a(2)), 0)
        Dim s As String = Math.Round(Convert.ToDouble(a(0)), lDec, MidpointRounding.AwayFromZero).ToString("F" & lDec, CultureInfo.InvariantCulture)
        If s.Length > lLen Then Return New String("*"c, lLen)
        Return s.PadLeft(lLen)
    End Function
End Class

<SqliteFunction(Name:="space", Arguments:=1, FuncType:=FunctionType.Scalar)>
Friend Class FnSpace
    Inherits SqliteFunction
    Public Overrides Function Invoke(ByVal a() As Object) As Object
        If a(0) Is DBNull.Value Then Return DBNull.Value
        ' A negative count gives an empty string, where SQL Server returns NULL.
        Return New String(" "c, Math.Max(0, Convert.ToInt32(a(0))))
    End Function
End Class

<SqliteFunction(Name:="replicate", Arguments:=2, FuncType:=FunctionType.Scalar)>
Friend Class FnReplicate
    Inherits SqliteFunction
    Public Overrides Function Invoke(ByVal a() As Object) As Object
        Dim s As String = SqlFunctions.gsText(a(0))
        If s Is Nothing OrElse a(1) Is DBNull.Value Then Return DBNull.Value
        ' A negative count gives an empty string, where SQL Server returns NULL.
        Return String.Concat(Enumerable.Repeat(s, Math.Max(0, Convert.ToInt32(a(1)))))
    End Function
End Class

<SqliteFunction(Name:="floor", Arguments:=1, FuncType:=FunctionType.Scalar)>
Friend Class FnFloor
    Inherits SqliteFunction
    Public Overrides Function Invoke(ByVal a() As Object) As Object
        If a(0) Is DBNull.Value Then Return DBNull.Value
        ' Always returns an integer, e.g. FLOOR(2.5) gives 2, where SQL Server returns 2.0 in the
        ' argument's own float or decimal type.
        Return CLng(Math.Floor(Convert.ToDouble(a(0), CultureInfo.InvariantCulture)))
    End Function
End Class

<SqliteFunction(Name:="ceiling", Arguments:=1, FuncType:=FunctionType.Scalar)>
Friend Class FnCeiling
    Inherits SqliteFunction
    Public Overrides Function Invoke(ByVal a() As Object) As Object
        If a(0) Is DBNull.Value Then Return DBNull.Value
        ' Always returns an integer, where SQL Server keeps the argument's float or decimal type.
        Return CLng(Math.Ceiling(Convert.ToDouble(a(0), CultureInfo.InvariantCulture)))
    End Function
End Class

' SQL Server's default collation: case-insensitive (also for umlauts), trailing blanks ignored.
<SqliteFunction(Name:="NOCASE", FuncType:=FunctionType.Collation)>
Friend Class CollationNoCase
    Inherits SqliteFunction
    Public Overrides Function Compare(ByVal s1 As String, ByVal s2 As String) As Integer
        Return String.Compare(s1.TrimEnd(" "c), s2.TrimEnd(" "c), CultureInfo.InvariantCulture, CompareOptions.IgnoreCase)
    End Function
End Class

' x LIKE pattern as SQL Server matches it: case-insensitive, with [abc], [a-z], [^a] and ESCAPE.
<SqliteFunction(Name:="like", Arguments:=2, FuncType:=FunctionType.Scalar)>
Friend Class FnLike
    Inherits SqliteFunction

    Private Shared ReadOnly gcCache As New Dictionary(Of String, Regex)

    Public Overrides Function Invoke(ByVal a() As Object) As Object
        Return goLike(a(0), a(1), "")
    End Function

    Public Shared Function goLike(ByVal oPattern As Object, ByVal oValue As Object, ByVal sEscape As String) As Object
        If oPattern Is DBNull.Value OrElse oValue Is DBNull.Value Then Return DBNull.Value
        Dim sPattern As String = ResultSet.gsToText(oPattern)
        Dim oRegex As Regex = Nothing
        SyncLock gcCache
            If Not gcCache.TryGetValue(sEscape & ChrW(0) & sPattern, oRegex) Then
                oRegex = New Regex(gsToRegex(sPattern, sEscape), RegexOptions.IgnoreCase Or RegexOptions.CultureInvariant Or RegexOptions.Singleline)
                gcCache(sEscape & ChrW(0) & sPattern) = oRegex
            End If
        End SyncLock
        Return If(oRegex.IsMatch(ResultSet.gsToText(oValue)), 1L, 0L)
    End Function

    Private Shared Function gsToRegex(ByVal sPattern As String, ByVal sEscape As String) As String
        Dim sb As New StringBuilder("^")
        Dim i As Integer = 0
        While i < sPattern.Length
            Dim ch As Char = sPattern(i)
            If sEscape <> "" AndAlso ch = sEscape(0) AndAlso i + 1 < sPattern.Length Then
                sb.Append(Regex.Escape(sPattern(i + 1))) : i += 2 : Continue While
            End If
            Select Case ch
                Case "%"c : sb.Append(".*")
                Case "_"c : sb.Append("."c)
                Case "["c
                    Dim lEnd As Integer = sPattern.IndexOf("]"c, i + 2)
                    If lEnd < 0 Then
                        sb.Append("\[")
                    Else
                        Dim sClass As String = sPattern.Substring(i + 1, lEnd - i - 1)
                        Dim bNot As Boolean = sClass.StartsWith("^")
                        If bNot Then sClass = sClass.Substring(1)
                        sb.Append("[").Append(If(bNot, "^", "")).Append(sClass.Replace("\", "\\").Replace("[", "\[")).Append("]")
                        i = lEnd
                    End If
                Case Else : sb.Append(Regex.Escape(ch))
            End Select
            i += 1
        End While
        Return sb.Append("$").ToString()
    End Function
End Class

<SqliteFunction(Name:="like", Arguments:=3, FuncType:=FunctionType.Scalar)>
Friend Class FnLikeEscape
    Inherits SqliteFunction
    Public Overrides Function Invoke(ByVal a() As Object) As Object
        Return FnLike.goLike(a(0), a(1), If(a(2) Is DBNull.Value, "", CStr(a(2))))
    End Function
End Class

' REPLACE compares under the case-insensitive collation, as SQL Server's does
<SqliteFunction(Name:="replace", Arguments:=3, FuncType:=FunctionType.Scalar)>
Friend Class FnReplace
    Inherits SqliteFunction
    Public Overrides Function Invoke(ByVal a() As Object) As Object
        Dim s As String = SqlFunctions.gsText(a(0))
        Dim sFind As String = SqlFunctions.gsText(a(1))
        Dim sWith As String = SqlFunctions.gsText(a(2))
        If s Is Nothing OrElse sFind Is Nothing OrElse sWith Is Nothing Then Return DBNull.Value
        If sFind = "" Then Return s
        Return Regex.Replace(s, Regex.Escape(sFind), sWith.Replace("$", "$$"), RegexOptions.IgnoreCase Or RegexOptions.CultureInvariant)
    End Function
End Class

<SqliteFunction(Name:="concat", Arguments:=-1, FuncType:=FunctionType.Scalar)>
Friend Class FnConcat
    Inherits SqliteFunction
    Public Overrides Function Invoke(ByVal a() As Object) As Object
        Dim sb As New StringBuilder()
        For Each v In a
            If v IsNot DBNull.Value Then sb.Append(ResultSet.gsToText(v))
        Next
        Return sb.ToString()
    End Function
End Class

<SqliteFunction(Name:="ascii", Arguments:=1, FuncType:=FunctionType.Scalar)>
Friend Class FnAscii
    Inherits SqliteFunction
    Public Overrides Function Invoke(ByVal a() As Object) As Object
        Dim s As String = SqlFunctions.gsText(a(0))
        If String.IsNullOrEmpty(s) Then Return DBNull.Value
        Return CLng(AscW(s(0)))
    End Function
End Class

<SqliteFunction(Name:="datename", Arguments:=2, FuncType:=FunctionType.Scalar)>
Friend Class FnDateName
    Inherits SqliteFunction
    Public Overrides Function Invoke(ByVal a() As Object) As Object
        Dim dt As DateTime
        If Not SqlFunctions.gbToDate(a(1), dt) Then Return DBNull.Value
        Select Case SqlFunctions.gsPart(a(0))
            Case "mm" : Return dt.ToString("MMMM", CultureInfo.InvariantCulture)
            Case "dw" : Return dt.ToString("dddd", CultureInfo.InvariantCulture)
            Case Else : Return ResultSet.gsToText(SqlFunctions.goDatePart(a(0), a(1)))
        End Select
    End Function
End Class
