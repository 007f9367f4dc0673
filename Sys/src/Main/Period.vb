Imports dorrador.Sys.Data

Namespace Main

    ''' <summary>
    ''' Booking periods of the company (tdPeriods). A period number is year * 1000 + number within
    ''' the year, e.g. 2026003. Where tdPeriods holds no row for a date, calendar months stand in.
    ''' </summary>
    Public Module Period

        ''' <summary>
        ''' The period holding dtDate. A date before the first stored period maps to that first
        ''' period, so walking back from it ends there.
        ''' </summary>
        Public Function glDate2Period(ByVal oClientInfo As ClientInfo, ByVal dtDate As Date) As Integer
            Dim rs As Recordset

            rs = DataParams.grsGetParamRecordset(oClientInfo, "SELECT PeriodID FROM tdPeriods WHERE StartDate<=@p0 AND EndDate>=@p0", glDataSourceCustomer, dtDate.Date)
            If Not rs.EOF Then Return rs(0).lValue

            rs = DataParams.grsGetParamRecordset(oClientInfo, "SELECT TOP 1 PeriodID, StartDate FROM tdPeriods ORDER BY StartDate", glDataSourceCustomer)
            If Not rs.EOF Then
                If dtDate.Date < rs("StartDate").dtValue Then Return rs(0).lValue
            End If

            Return dtDate.Year * 1000 + dtDate.Month
        End Function

        ''' <summary>First (bFirstDay) or last day of a period.</summary>
        Public Function gdtPeriod2Date(ByVal oClientInfo As ClientInfo, ByVal lPeriod As Integer, ByVal bFirstDay As Boolean) As Date
            Dim rs As Recordset
            Dim dtFirst As Date

            rs = DataParams.grsGetParamRecordset(oClientInfo, "SELECT StartDate, EndDate FROM tdPeriods WHERE PeriodID=@p0", glDataSourceCustomer, lPeriod)
            If Not rs.EOF Then
                If bFirstDay Then Return rs("StartDate").dtValue
                Return rs("EndDate").dtValue
            End If

            dtFirst = New Date(lPeriod \ 1000, Math.Max(1, Math.Min(12, lPeriod Mod 1000)), 1)
            If bFirstDay Then Return dtFirst
            Return dtFirst.AddMonths(1).AddDays(-1)
        End Function

        Public Function gbPeriodClosed(ByVal oClientInfo As ClientInfo, ByVal lPeriod As Integer) As Boolean
            Return DataParams.grsGetParamRecordset(oClientInfo, "SELECT PeriodID FROM tdPeriods WHERE PeriodID=@p0 AND IsClosed=-1", glDataSourceCustomer, lPeriod).EOF = False
        End Function

        Public Function gbPeriodLocked(ByVal oClientInfo As ClientInfo, ByVal lPeriod As Integer) As Boolean
            Return DataParams.grsGetParamRecordset(oClientInfo, "SELECT PeriodID FROM tdPeriods WHERE PeriodID=@p0 AND IsLocked=-1", glDataSourceCustomer, lPeriod).EOF = False
        End Function

        ''' <summary>The stored description, else "MM/yyyy".</summary>
        Public Function gsGetPeriodCaption(ByVal oClientInfo As ClientInfo, ByVal lPeriod As Integer) As String
            Dim rs As Recordset

            rs = DataParams.grsGetParamRecordset(oClientInfo, "SELECT PeriodDesc FROM tdPeriods WHERE PeriodID=@p0", glDataSourceCustomer, lPeriod)
            If Not rs.EOF Then
                If rs(0).sValue <> "" Then Return rs(0).sValue
            End If
            Return (lPeriod Mod 1000).ToString("00") & "/" & (lPeriod \ 1000).ToString()
        End Function


        ''' <summary>The name of the date's weekday (bLong: full, else abbreviated) in the language ("" = the client's).</summary>
        Public Function gsGetDayDesc(ByVal oClientInfo As ClientInfo, ByVal bLong As Boolean, ByVal lDay As Integer, ByVal dtDate As Date, Optional ByVal sLanguage As String = "") As String
            Return dtDate.ToString(If(bLong, "dddd", "ddd"), moCulture(oClientInfo, sLanguage))
        End Function

        ''' <summary>The name of the date's month (bLong: full, else abbreviated) in the language ("" = the client's).</summary>
        Public Function gsGetMonthDesc(ByVal oClientInfo As ClientInfo, ByVal bLong As Boolean, ByVal lMonth As Integer, ByVal dtDate As Date, Optional ByVal sLanguage As String = "") As String
            Return dtDate.ToString(If(bLong, "MMMM", "MMM"), moCulture(oClientInfo, sLanguage))
        End Function

        Private Function moCulture(ByVal oClientInfo As ClientInfo, ByVal sLanguage As String) As Globalization.CultureInfo
            If sLanguage = "" AndAlso oClientInfo IsNot Nothing Then sLanguage = oClientInfo.oClientProperties.sCurrentLanguage
            Select Case UCase(sLanguage)
                Case "E", "EN" : Return Globalization.CultureInfo.GetCultureInfo("en-GB")
                Case "F", "FR" : Return Globalization.CultureInfo.GetCultureInfo("fr-FR")
                Case Else : Return Globalization.CultureInfo.GetCultureInfo("de-DE")
            End Select
        End Function

    End Module

End Namespace
