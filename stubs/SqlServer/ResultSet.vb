' Stand-in replacing SQL Server for this program: turns a SQLite result into TDS column metadata
' and rows with SQL Server's column types.
Imports System.Globalization
Imports System.Text
Imports Mono.Data.Sqlite

Friend Class ResultSet

    Public Const gsDateFormat As String = "yyyy-MM-dd HH:mm:ss.fff"
    Private Shared ReadOnly gdtBase As New DateTime(1900, 1, 1)
    Private Shared ReadOnly gasDateFormats As String() = {"yyyy-MM-dd HH:mm:ss.fff", "yyyy-MM-dd HH:mm:ss", "yyyy-MM-dd HH:mm",
        "yyyy-MM-dd", "yyyy-MM-ddTHH:mm:ss", "yyyy-MM-ddTHH:mm:ss.fff", "yyyy-MM-dd HH:mm:ss.FFFFFFF", "yyyy-MM-ddTHH:mm:ss.FFFFFFF",
        "yyyyMMdd", "yyyyMMdd HH:mm:ss", "yyyyMMdd HH:mm"}

    Private Shared ReadOnly goPlainName As New Text.RegularExpressions.Regex("^[\p{L}\p{N}_$#@ .]+$")
    Public mcNames As New List(Of String)
    Public mcKinds As New List(Of String)
    Public mcSizes As New List(Of Integer)      ' decimal: scale; nvarchar: length in characters
    Public mcRows As New List(Of Object())

    Public Sub AddColumn(ByVal sName As String, ByVal sKind As String)
        mcNames.Add(sName) : mcKinds.Add(sKind) : mcSizes.Add(0)
    End Sub

    ' Reads all rows (the column types must be known before the first row is sent).
    Public Shared Function goRead(ByVal oReader As SqliteDataReader, ByVal bSchemaOnly As Boolean, ByVal cTypeHints As List(Of String)) As ResultSet
        Dim oResult As New ResultSet()
        Dim lCount As Integer = oReader.FieldCount
        Dim asDecl(lCount - 1) As String
        For i As Integer = 0 To lCount - 1
            Dim sName As String = oReader.GetName(i)
            ' an expression without alias has no name in SQL Server
            If sName Is Nothing OrElse Not goPlainName.IsMatch(sName) OrElse Char.IsDigit(sName(0)) Then sName = ""
            oResult.mcNames.Add(sName)
            Try
                asDecl(i) = If(oReader.GetDataTypeName(i), "").ToUpperInvariant()
            Catch
                asDecl(i) = ""
            End Try
            If asDecl(i) = "" AndAlso i < cTypeHints.Count Then asDecl(i) = cTypeHints(i)
        Next
        If Not bSchemaOnly Then
            While oReader.Read()
                Dim ao(lCount - 1) As Object
                For i As Integer = 0 To lCount - 1
                    ao(i) = goGetValue(oReader, i)
                Next
                oResult.mcRows.Add(ao)
            End While
        End If
        For i As Integer = 0 To lCount - 1
            Dim lScale As Integer = 4
            oResult.mcKinds.Add(oResult.gsKind(asDecl(i), i, lScale))
            oResult.mcSizes.Add(lScale)
        Next
        Return oResult
    End Function

    Private Shared Function goGetValue(ByVal oReader As SqliteDataReader, ByVal i As Integer) As Object
        Try
            Return oReader.GetValue(i)
        Catch
            Try
                Return oReader.GetString(i)
            Catch
                Return DBNull.Value
            End Try
        End Try
    End Function

    ' SQL Server type of a column: from SQLite's declared type, else from the values.
    Private Function gsKind(ByVal sDecl As String, ByVal i As Integer, ByRef lScale As Integer) As String
        Dim sKind As String = ""
        ' Declared types fall into a few kinds here: smallint and tinyint arrive as int, real as
        ' an 8-byte float, varchar as nvarchar, money as decimal and time as datetime, whereas SQL
        ' Server sends each column in its own type.
        If sDecl.Contains("TIMESTAMP") OrElse sDecl.Contains("BLOB") OrElse sDecl.Contains("BINARY") OrElse sDecl.Contains("IMAGE") Then
            sKind = "varbinary"
        ElseIf sDecl = "DATE" OrElse sDecl.StartsWith("DATE ") Then
            sKind = "date"
        ElseIf sDecl.Contains("DATE") OrElse sDecl.Contains("TIME") Then
            sKind = "datetime"
        ElseIf sDecl.Contains("BIGINT") Then
            sKind = "bigint"
        ElseIf sDecl.Contains("INT") Then
            sKind = "int"
        ElseIf sDecl.StartsWith("BIT") Then
            sKind = "bit"
        ElseIf sDecl.Contains("FLOA") OrElse sDecl.Contains("REAL") OrElse sDecl.Contains("DOUB") Then
            sKind = "float"
        ElseIf sDecl.Contains("DEC") OrElse sDecl.Contains("NUMERIC") OrElse sDecl.Contains("MONEY") Then
            sKind = "decimal"
            Dim lComma As Integer = sDecl.IndexOf(","c)
            If lComma > 0 Then
                Integer.TryParse(sDecl.Substring(lComma + 1).Trim(" "c, ")"c), lScale)
            ElseIf Not sDecl.Contains("MONEY") Then
                lScale = 0
            End If
        ElseIf sDecl.Contains("CHAR") OrElse sDecl.Contains("TEXT") OrElse sDecl.Contains("CLOB") OrElse sDecl.Contains("XML") OrElse sDecl.Contains("SYSNAME") Then
            sKind = "nvarchar"
            Dim lOpen As Integer = sDecl.IndexOf("("c)
            If lOpen > 0 AndAlso Not Integer.TryParse(sDecl.Substring(lOpen + 1).Split(")"c)(0).Trim(), lScale) Then lScale = 4000
        End If
        ' An expression's type comes from its values here, so it is nvarchar(4000) when there are
        ' no rows or only NULLs, whereas SQL Server types an expression from the query alone.
        If sKind = "" Then
            ' an expression: its values decide (numbers mixed with fractions are float, any text makes text)
            Dim bInt, bFloat, bDec, bText, bBool, bBinary, bDate, bBig As Boolean
            For Each ao In mcRows
                Dim v As Object = ao(i)
                If v Is DBNull.Value OrElse v Is Nothing Then Continue For
                If TypeOf v Is Boolean Then
                    bBool = True
                ElseIf TypeOf v Is Long OrElse TypeOf v Is Integer Then
                    bInt = True
                    If CLng(v) > Integer.MaxValue OrElse CLng(v) < Integer.MinValue Then bBig = True
                ElseIf TypeOf v Is Double OrElse TypeOf v Is Single Then
                    bFloat = True
                ElseIf TypeOf v Is Decimal Then
                    bDec = True
                ElseIf TypeOf v Is DateTime Then
                    bDate = True
                ElseIf TypeOf v Is Byte() Then
                    bBinary = True
                Else
                    bText = True
                End If
            Next
            If bText Then
                sKind = "nvarchar"
                ' text values that are all dates in the fixed format are dates (GETDATE(), CONVERT(datetime, ..))
                Dim bAllDates As Boolean = Not (bInt OrElse bFloat OrElse bDec OrElse bBool OrElse bBinary)
                For Each ao In mcRows
                    If Not bAllDates Then Exit For
                    Dim sValue As String = TryCast(ao(i), String)
                    If sValue IsNot Nothing AndAlso (sValue.Length <> 23 OrElse sValue(4) <> "-"c OrElse sValue(10) <> " "c OrElse sValue(19) <> "."c) Then bAllDates = False
                Next
                If bAllDates Then sKind = "datetime"
            ElseIf bBinary Then
                sKind = "varbinary"
            ElseIf bDate Then
                sKind = "datetime"
            ElseIf bFloat Then
                sKind = "float"
            ElseIf bDec Then
                sKind = "decimal"
            ElseIf bInt Then
                sKind = If(bBig, "bigint", "int")
            ElseIf bBool Then
                sKind = "bit"
            Else
                sKind = "nvarchar"
            End If
        End If
        If sKind = "nvarchar" AndAlso (lScale < 1 OrElse lScale > 4000 OrElse Not sDecl.Contains("(")) Then lScale = 4000
        ' A column declared nvarchar(max) or varbinary(max) is sent as a limited type unless a
        ' value exceeds 4000 characters or 8000 bytes, while SQL Server always sends such a column
        ' as max.
        If sKind = "nvarchar" OrElse sKind = "varbinary" Then
            For Each ao In mcRows
                If TypeOf ao(i) Is String AndAlso CStr(ao(i)).Length > lScale Then lScale = 4000
                Dim v As Object = ao(i)
                If (TypeOf v Is String AndAlso CStr(v).Length > 4000) OrElse (TypeOf v Is Byte() AndAlso CType(v, Byte()).Length > 8000) Then
                    sKind &= "max" : Exit For
                End If
            Next
        End If
        Return sKind
    End Function

    ' --- writing ------------------------------------------------------------------------------

    Public Sub WriteMetadata(ByVal o As TdsWriter)
        o.B(&H81) : o.U16(mcNames.Count)
        For i As Integer = 0 To mcNames.Count - 1
            o.I32(0) : o.U16(&H9)
            Select Case mcKinds(i)
                Case "int" : o.B(&H26) : o.B(4)
                Case "bigint" : o.B(&H26) : o.B(8)
                Case "float" : o.B(&H6D) : o.B(8)
                Case "bit" : o.B(&H68) : o.B(1)
                Case "datetime" : o.B(&H6F) : o.B(8)
                Case "date" : o.B(&H28)
                Case "decimal" : o.B(&H6A) : o.B(17) : o.B(38) : o.B(mcSizes(i))
                Case "nvarchar" : o.B(&HE7) : o.U16(mcSizes(i) * 2) : o.Bytes(TdsWriter.gabCollation)
                Case "nvarcharmax" : o.B(&HE7) : o.U16(&HFFFF) : o.Bytes(TdsWriter.gabCollation)
                Case "varbinary" : o.B(&HA5) : o.U16(8000)
                Case "varbinarymax" : o.B(&HA5) : o.U16(&HFFFF)
            End Select
            o.BVarchar(mcNames(i))
        Next
    End Sub

    Public Sub WriteRows(ByVal o As TdsWriter)
        For Each ao In mcRows
            o.B(&HD1)
            For i As Integer = 0 To ao.Length - 1
                WriteValue(o, mcKinds(i), mcSizes(i), ao(i))
            Next
        Next
    End Sub

    Private Shared Sub WriteValue(ByVal o As TdsWriter, ByVal sKind As String, ByVal lScale As Integer, ByVal v As Object)
        If v IsNot Nothing AndAlso v IsNot DBNull.Value Then
            Try
                v = goConvert(sKind, v)
            Catch
                ' A value that does not convert to the column's kind is sent as NULL here, where
                ' SQL Server raises a conversion error.
                v = Nothing
            End Try
        End If
        Dim bNull As Boolean = v Is Nothing OrElse v Is DBNull.Value
        Select Case sKind
            Case "int"
                If bNull Then o.B(0) Else o.B(4) : o.I32(CInt(v))
            Case "bigint"
                If bNull Then o.B(0) Else o.B(8) : o.I64(CLng(v))
            Case "float"
                If bNull Then o.B(0) Else o.B(8) : o.Bytes(BitConverter.GetBytes(CDbl(v)))
            Case "bit"
                If bNull Then o.B(0) Else o.B(1) : o.B(If(CBool(v), 1, 0))
            Case "datetime"
                If bNull Then
                    o.B(0)
                Else
                    Dim dt As DateTime = CDate(v)
                    Dim lDays As Integer = CInt((dt.Date - gdtBase).TotalDays)
                    Dim lTicks As Long = CLng(Math.Round(dt.TimeOfDay.TotalMilliseconds * 0.3))
                    If lTicks >= 300L * 86400 Then lDays += 1 : lTicks -= 300L * 86400
                    o.B(8) : o.I32(lDays) : o.I32(CInt(lTicks))
                End If
            Case "date"
                If bNull Then
                    o.B(0)
                Else
                    Dim lDays As Integer = CInt((CDate(v).Date - DateTime.MinValue).TotalDays)
                    o.B(3) : o.B(lDays) : o.B(lDays >> 8) : o.B(lDays >> 16)
                End If
            Case "decimal"
                If bNull Then
                    o.B(0)
                Else
                    Dim c As Decimal = CDec(v)
                    Dim cScaled As Decimal = Math.Round(Math.Abs(c) * CDec(Math.Pow(10, lScale)), 0, MidpointRounding.AwayFromZero)
                    Dim al As Integer() = Decimal.GetBits(cScaled)
                    o.B(17) : o.B(If(c < 0, 0, 1)) : o.I32(al(0)) : o.I32(al(1)) : o.I32(al(2)) : o.I32(0)
                End If
            Case "nvarchar"
                If bNull Then o.U16(&HFFFF) Else Dim ab = Encoding.Unicode.GetBytes(CStr(v)) : o.U16(ab.Length) : o.Bytes(ab)
            Case "varbinary"
                If bNull Then o.U16(&HFFFF) Else Dim ab = CType(v, Byte()) : o.U16(ab.Length) : o.Bytes(ab)
            Case "nvarcharmax", "varbinarymax"
                If bNull Then
                    o.I64(-1)
                Else
                    Dim ab As Byte() = If(sKind = "nvarcharmax", Encoding.Unicode.GetBytes(CStr(v)), CType(v, Byte()))
                    o.I64(ab.Length)
                    If ab.Length > 0 Then o.I32(ab.Length) : o.Bytes(ab)
                    o.I32(0)
                End If
        End Select
    End Sub

    ' A stored value as the .NET value of the column's SQL Server type.
    Private Shared Function goConvert(ByVal sKind As String, ByVal v As Object) As Object
        Select Case sKind
            Case "int", "bigint"
                If TypeOf v Is String Then v = Double.Parse(CStr(v), CultureInfo.InvariantCulture)
                If TypeOf v Is Boolean Then Return If(CBool(v), 1L, 0L)
                Return Convert.ToInt64(v)
            Case "float"
                If TypeOf v Is String Then Return Double.Parse(CStr(v), CultureInfo.InvariantCulture)
                Return Convert.ToDouble(v)
            Case "decimal"
                If TypeOf v Is String Then Return Decimal.Parse(CStr(v), NumberStyles.Float, CultureInfo.InvariantCulture)
                Return Convert.ToDecimal(v)
            Case "bit"
                ' Any text but '0' or '' is true here, so 'false' gives 1, while SQL Server turns
                ' 'false' into 0.
                If TypeOf v Is String Then Return CStr(v) <> "0" AndAlso CStr(v) <> ""
                Return Convert.ToDouble(v) <> 0
            Case "datetime", "date"
                If TypeOf v Is DateTime Then Return v
                Dim dt As DateTime
                ' Date text in any format outside gasDateFormats becomes NULL here, although SQL
                ' Server also reads forms such as month/day/year under us_english.
                If TypeOf v Is String AndAlso gbParseDate(CStr(v), dt) Then Return dt
                Return Nothing
            Case "nvarchar", "nvarcharmax"
                Return gsToText(v)
            Case Else
                If TypeOf v Is Byte() Then Return v
                Return Encoding.Unicode.GetBytes(gsToText(v))
        End Select
    End Function

    Public Shared Function gbParseDate(ByVal s As String, ByRef dt As DateTime) As Boolean
        Return DateTime.TryParseExact(s.Trim(), gasDateFormats, CultureInfo.InvariantCulture, DateTimeStyles.None, dt)
    End Function

    ' Text of a value as SQL Server converts it to nvarchar.
    Public Shared Function gsToText(ByVal v As Object) As String
        If TypeOf v Is String Then Return CStr(v)
        If TypeOf v Is DateTime Then Return CDate(v).ToString(gsDateFormat, CultureInfo.InvariantCulture)
        If TypeOf v Is Boolean Then Return If(CBool(v), "1", "0")
        If TypeOf v Is Byte() Then Return Encoding.UTF8.GetString(CType(v, Byte()))
        ' A double keeps all its round-trip digits here, while SQL Server's default
        ' float-to-nvarchar conversion keeps at most six, so one third gives '0.333333'.
        If TypeOf v Is Double Then Return CDbl(v).ToString("R", CultureInfo.InvariantCulture)
        Return Convert.ToString(v, CultureInfo.InvariantCulture)
    End Function

End Class
