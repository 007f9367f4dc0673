Imports Microsoft.VisualBasic
Imports System.Globalization

Namespace Global.dorrador.Sys.Tools

    ''' <summary>
    ''' Lenient conversions and date/number helpers. NULL, Nothing and "" become 0 / "" / False; a data
    ''' field object passed instead of its value is read through its Value. Members named like VB runtime
    ''' functions behave like VB's (DateDiff/DateAdd also take the SQL interval names mm, dd, yy, wk).
    ''' </summary>
    Public Module DataTypeFunctions

        Public Enum wfEnumRoundMode
            wfRndCommercial = 0
            wfRndUp = 1
            wfRndDown = 2
            ' Line counts of the print engine: a line begun takes a whole line.
            Cols = 1
        End Enum

        ''' <summary>The value itself, or a field object's Value (fields are passed where values are meant).</summary>
        Private Function mvntUnwrap(ByVal vntValue As Object) As Object
            If vntValue Is Nothing OrElse TypeOf vntValue Is String OrElse vntValue.GetType().IsPrimitive Then Return vntValue
            If TypeOf vntValue Is DynamicObjectProperty Then Return DirectCast(vntValue, DynamicObjectProperty).vntValue
            If vntValue.GetType().FullName = "dorrador.Sys.Data.Field" Then
                Return vntValue.GetType().GetProperty("Value").GetValue(vntValue, Nothing)
            End If
            Return vntValue
        End Function

        Private Function mbEmpty(ByVal vntValue As Object) As Boolean
            Return vntValue Is Nothing OrElse TypeOf vntValue Is DBNull OrElse (TypeOf vntValue Is String AndAlso Strings.Trim(CStr(vntValue)) = "")
        End Function

        Public Function gsCStr(ByVal vntValue As Object) As String
            vntValue = mvntUnwrap(vntValue)
            If vntValue Is Nothing OrElse TypeOf vntValue Is DBNull Then Return ""
            Return CStr(vntValue)
        End Function

        Public Function gdCDbl(ByVal vntValue As Object) As Double
            vntValue = mvntUnwrap(vntValue)
            If mbEmpty(vntValue) Then Return 0
            If TypeOf vntValue Is String Then
                If Not Information.IsNumeric(vntValue) Then Return Conversion.Val(vntValue)
            End If
            Return CDbl(vntValue)
        End Function

        Public Function glCInt(ByVal vntValue As Object) As Integer
            vntValue = mvntUnwrap(vntValue)
            If mbEmpty(vntValue) Then Return 0
            ' Fractions are cut off (as the callers' period arithmetic expects)
            If TypeOf vntValue Is String Then Return CInt(Math.Truncate(gdCDbl(vntValue)))
            If TypeOf vntValue Is Double OrElse TypeOf vntValue Is Single Then Return CInt(Math.Truncate(CDbl(vntValue)))
            If TypeOf vntValue Is Decimal Then Return CInt(Math.Truncate(CDec(vntValue)))
            Return CInt(vntValue)
        End Function

        Public Function gcCCur(ByVal vntValue As Object) As Decimal
            vntValue = mvntUnwrap(vntValue)
            If mbEmpty(vntValue) Then Return 0
            If TypeOf vntValue Is String AndAlso Not Information.IsNumeric(vntValue) Then Return CDec(Conversion.Val(vntValue))
            Return CDec(vntValue)
        End Function

        ''' <summary>"-1", "1", "True", non-zero numbers are True; "", "0", NULL are False.</summary>
        Public Function gbCBool(ByVal vntValue As Object) As Boolean
            vntValue = mvntUnwrap(vntValue)
            If mbEmpty(vntValue) Then Return False
            If TypeOf vntValue Is String Then
                Dim sValue As String = Strings.Trim(CStr(vntValue))
                If String.Compare(sValue, "true", True) = 0 Then Return True
                If String.Compare(sValue, "false", True) = 0 Then Return False
                Return gdCDbl(sValue) <> 0
            End If
            Return CBool(vntValue)
        End Function

        ''' <summary>Date from a date or a text (German dd.MM.yyyy, ISO or the current culture); Date.MinValue if none.</summary>
        Public Function gdtCDate(ByVal vntValue As Object) As Date
            Dim dtResult As Date
            vntValue = mvntUnwrap(vntValue)
            If mbEmpty(vntValue) Then Return Date.MinValue
            If TypeOf vntValue Is Date Then Return CDate(vntValue)
            Dim sValue As String = Strings.Trim(CStr(vntValue))
            If Date.TryParseExact(sValue, New String() {"d.M.yyyy", "d.M.yyyy H:m:s", "d.M.yyyy H:m", "yyyy-M-d", "yyyy-M-d H:m:s", "yyyy-M-dTH:m:s", "yyyyMMdd", "d.M.yy"}, CultureInfo.InvariantCulture, DateTimeStyles.AllowWhiteSpaces, dtResult) Then Return dtResult
            If Date.TryParse(sValue, CultureInfo.CurrentCulture, DateTimeStyles.AllowWhiteSpaces, dtResult) Then Return dtResult
            If Date.TryParse(sValue, CultureInfo.InvariantCulture, DateTimeStyles.AllowWhiteSpaces, dtResult) Then Return dtResult
            Return Date.MinValue
        End Function

        ''' <summary>True if the value is a real date (not empty, not the zero date of an unset field).</summary>
        Public Function gbDate(ByVal vntValue As Object) As Boolean
            Dim dtValue As Date = gdtCDate(vntValue)
            Return dtValue.Year > 1900
        End Function

        Public Function gsFormatNumber(ByVal vntValue As Object, Optional ByVal lDecimals As Integer = 0) As String
            If lDecimals < 0 Then lDecimals = 2
            Return Strings.FormatNumber(gdCDbl(vntValue), lDecimals, TriState.True, TriState.False, TriState.True)
        End Function

        ''' <summary>Rounds to lDecimals places: commercially (half away from zero), always up or always down (by magnitude).</summary>
        Public Function gcRound(ByVal vntValue As Object, Optional ByVal lDecimals As Integer = 2, Optional ByVal nMode As wfEnumRoundMode = wfEnumRoundMode.wfRndCommercial) As Decimal
            Dim cValue As Decimal = gcCCur(vntValue)
            Dim cFactor As Decimal = CDec(10 ^ lDecimals)
            Select Case nMode
                Case wfEnumRoundMode.wfRndUp
                    Return Math.Sign(cValue) * Math.Ceiling(Math.Abs(cValue) * cFactor) / cFactor
                Case wfEnumRoundMode.wfRndDown
                    Return Math.Sign(cValue) * Math.Floor(Math.Abs(cValue) * cFactor) / cFactor
                Case Else
                    Return Math.Round(cValue, lDecimals, MidpointRounding.AwayFromZero)
            End Select
        End Function

        Public Function IsNumeric(ByVal vntValue As Object) As Boolean
            Return Information.IsNumeric(mvntUnwrap(vntValue))
        End Function

        Public Function IsDBNull(ByVal vntValue As Object) As Boolean
            Return Information.IsDBNull(vntValue)
        End Function

        Public Function Val(ByVal vntValue As Object) As Double
            Return Conversion.Val(If(mvntUnwrap(vntValue), ""))
        End Function

        Public Function Str(ByVal vntValue As Object) As String
            Return Conversion.Str(mvntUnwrap(vntValue))
        End Function

        Public Function Abs(ByVal cValue As Decimal) As Decimal
            Return Math.Abs(cValue)
        End Function

        Public Function Abs(ByVal dValue As Double) As Double
            Return Math.Abs(dValue)
        End Function

        Public Function Abs(ByVal lValue As Integer) As Integer
            Return Math.Abs(lValue)
        End Function

        Public Function Year(ByVal dtValue As Date) As Integer
            Return dtValue.Year
        End Function

        Public Function Month(ByVal dtValue As Date) As Integer
            Return dtValue.Month
        End Function

        Public Function Day(ByVal dtValue As Date) As Integer
            Return dtValue.Day
        End Function

        ''' <summary>VB interval names, plus the SQL Server ones the code also writes.</summary>
        Private Function msInterval(ByVal sInterval As String) As String
            Select Case LCase(Strings.Trim(sInterval))
                Case "mm", "month" : Return "m"
                Case "dd", "day" : Return "d"
                Case "yy", "year" : Return "yyyy"
                Case "wk", "week" : Return "ww"
                Case "qq", "quarter" : Return "q"
                Case "hh", "hour" : Return "h"
                Case "mi", "minute" : Return "n"
                Case "ss", "second" : Return "s"
                Case Else : Return sInterval
            End Select
        End Function

        Public Function DateAdd(ByVal sInterval As String, ByVal dNumber As Double, ByVal vntDate As Object) As Date
            Return DateAndTime.DateAdd(msInterval(sInterval), dNumber, gdtCDate(vntDate))
        End Function

        Public Function DateDiff(ByVal sInterval As String, ByVal vntDate1 As Object, ByVal vntDate2 As Object, Optional ByVal nDayOfWeek As FirstDayOfWeek = FirstDayOfWeek.Sunday, Optional ByVal nWeekOfYear As FirstWeekOfYear = FirstWeekOfYear.Jan1) As Integer
            Return CInt(DateAndTime.DateDiff(msInterval(sInterval), gdtCDate(vntDate1), gdtCDate(vntDate2), nDayOfWeek, nWeekOfYear))
        End Function


        ''' <summary>The kinds of value glGetDataType tells apart.</summary>
        Public Enum wfEnumDataTypes
            wfUnknown = 0
            wfString = 1
            wfInteger = 2
            wfDecimal = 3
            wfDate = 4
            wfBoolean = 5
            ' Column types as Field.Type reports them (names used by the parts).
            wfLong = 2
            wfDouble = 3
            wfDateOnly = 4
            wfDateTime = 6
            wfDataTypeString = 1
            wfDataTypeDateTime = 6
            ' Field type names of the print engine (text and date columns; the tables' dates are datetime).
            wfText = 1
            eDTText = 1
            eDTDate = 6
        End Enum

        Public Function glGetDataType(ByVal vntValue As Object) As wfEnumDataTypes
            If vntValue Is Nothing OrElse TypeOf vntValue Is DBNull Then Return wfEnumDataTypes.wfUnknown
            If TypeOf vntValue Is String Then Return wfEnumDataTypes.wfString
            If TypeOf vntValue Is Date Then Return wfEnumDataTypes.wfDate
            If TypeOf vntValue Is Boolean Then Return wfEnumDataTypes.wfBoolean
            If TypeOf vntValue Is Integer OrElse TypeOf vntValue Is Long OrElse TypeOf vntValue Is Short OrElse TypeOf vntValue Is Byte Then Return wfEnumDataTypes.wfInteger
            If TypeOf vntValue Is Decimal OrElse TypeOf vntValue Is Double OrElse TypeOf vntValue Is Single Then Return wfEnumDataTypes.wfDecimal
            Return wfEnumDataTypes.wfUnknown
        End Function

        ''' <summary>The time of day of a date, on day zero.</summary>
        Public Function gdtTime(ByVal dtValue As Date) As Date
            Return Date.MinValue.Add(dtValue.TimeOfDay)
        End Function

        ''' <summary>The day of dtDate with the time of day of dtTime.</summary>
        Public Function goMakeDate(ByVal dtDate As Date, ByVal dtTime As Date) As Date
            Return dtDate.Date.Add(dtTime.TimeOfDay)
        End Function

        ''' <summary>Like VB's Fix: the integer part, truncated toward zero (12.7 gives 12, -12.7 gives -12).</summary>
        Public Function Fix(ByVal vntValue As Object) As Object
            Return Conversion.Fix(gcCCur(vntValue))
        End Function

        ''' <summary>The date in the short date form of the current culture.</summary>
        Public Function gsFormatDate(ByVal dtValue As Date) As String
            Return Strings.FormatDateTime(dtValue, DateFormat.ShortDate)
        End Function

        ''' <summary>Calendar week of a date, German rule (weeks start Monday, week 1 holds January 4th).</summary>
        Public Function glDateToWeek(ByVal dtValue As Date) As Integer
            ' The Thursday of the date's week decides the week's year and number
            Dim dtThursday As Date = dtValue.Date.AddDays(3 - ((CInt(dtValue.DayOfWeek) + 6) Mod 7))
            Return (dtThursday.DayOfYear - 1) \ 7 + 1
        End Function


        ''' <summary>Date formats of gsFormatDate (the numbers stand in CMS contents: $CMSFormatDateStart$value;format;..).</summary>
        Public Enum wfEnumDateFormats
            wfDateStandard = 0
            wfShortTimeFormat = 1
            wfDateAbbreviatedDayDesc = 2
            wfDateDayDesc = 3
            wfDateAbbreviatedMonthDesc = 4
            wfDateMonthDesc = 5
            wfDateYear = 6
            wfDateLong = 7
            wfDateTime = 8
        End Enum

        ''' <summary>The date in one of the formats (standard = short date of the current culture).</summary>
        Public Function gsFormatDate(ByVal dtValue As Date, ByVal nFormat As wfEnumDateFormats) As String
            Select Case nFormat
                Case wfEnumDateFormats.wfShortTimeFormat
                    Return dtValue.ToString("HH:mm")
                Case wfEnumDateFormats.wfDateAbbreviatedDayDesc
                    Return dtValue.ToString("ddd")
                Case wfEnumDateFormats.wfDateDayDesc
                    Return dtValue.ToString("dddd")
                Case wfEnumDateFormats.wfDateAbbreviatedMonthDesc
                    Return dtValue.ToString("MMM")
                Case wfEnumDateFormats.wfDateMonthDesc
                    Return dtValue.ToString("MMMM")
                Case wfEnumDateFormats.wfDateYear
                    Return dtValue.Year.ToString()
                Case wfEnumDateFormats.wfDateLong
                    Return Strings.FormatDateTime(dtValue, DateFormat.LongDate)
                Case wfEnumDateFormats.wfDateTime
                    Return Strings.FormatDateTime(dtValue, DateFormat.GeneralDate)
                Case Else
                    Return gsFormatDate(dtValue)
            End Select
        End Function

        ''' <summary>A text as date; today when it is no date.</summary>
        Public Function gdtCDateToday(ByVal vntValue As Object) As Date
            If gbDate(vntValue) Then Return gdtCDate(vntValue)
            Return Date.Today
        End Function

        ''' <summary>How a background image of a CMS format repeats (tdCMSFormats.Repeat).</summary>
        Public Enum wfEnumBackgroundImageRepeat
            wfBackgroundImageRepeat = 0
            wfBackgroundImageNoRepeat = 1
            wfBackgroundImageRepeatX = 2
            wfBackgroundImageRepeatY = 3
        End Enum

    End Module

End Namespace
