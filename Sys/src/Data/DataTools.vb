Imports System.Globalization

Namespace Global.dorrador.Sys.Data

    ''' <summary>Building SQL text from values, and recordset helpers.</summary>
    Partial Public Module DataTools

        Private Const msDateFormat As String = "yyyy-MM-dd HH:mm:ss.fff"

        Private Function mvntUnwrap(ByVal vntValue As Object) As Object
            If TypeOf vntValue Is Field Then Return CType(vntValue, Field).Value
            Return vntValue
        End Function

        ''' <summary>A quoted SQL text literal ('..' with ' doubled); NULL and Nothing give ''.</summary>
        Public Function gsStr2Sql(ByVal vntValue As Object) As String
            Return "'" & Tools.DataTypeFunctions.gsCStr(mvntUnwrap(vntValue)).Replace("'", "''") & "'"
        End Function

        ''' <summary>The comparison for a text value: "=&lt;literal&gt;", or " IS NULL" for Nothing/NULL.</summary>
        Public Function gsStr2SqlClause(ByVal vntValue As Object) As String
            vntValue = mvntUnwrap(vntValue)
            If vntValue Is Nothing OrElse TypeOf vntValue Is DBNull Then Return " IS NULL"
            Return "=" & gsStr2Sql(vntValue)
        End Function

        Private Function mbDate(ByVal vntValue As Object, ByRef dtValue As Date) As Boolean
            vntValue = mvntUnwrap(vntValue)
            If vntValue Is Nothing OrElse TypeOf vntValue Is DBNull Then Return False
            If TypeOf vntValue Is Date Then
                dtValue = CDate(vntValue)
            Else
                If Tools.DataTypeFunctions.gsCStr(vntValue).Trim() = "" Then Return False
                dtValue = Tools.DataTypeFunctions.gdtCDate(vntValue)
            End If
            Return dtValue <> Date.MinValue
        End Function

        ''' <summary>A SQL date literal (the day, at midnight) from a Date or a text; NULL for ""/no date/Date.MinValue.</summary>
        Public Function gsDate2Sql(ByVal vntValue As Object) As String
            Dim dtValue As Date
            If Not mbDate(vntValue, dtValue) Then Return "NULL"
            Return "'" & dtValue.Date.ToString(msDateFormat, CultureInfo.InvariantCulture) & "'"
        End Function

        ''' <summary>A SQL date-and-time literal; NULL for ""/no date/Date.MinValue.</summary>
        Public Function gsDateTime2Sql(ByVal vntValue As Object) As String
            Dim dtValue As Date
            If Not mbDate(vntValue, dtValue) Then Return "NULL"
            Return "'" & dtValue.ToString(msDateFormat, CultureInfo.InvariantCulture) & "'"
        End Function

        ''' <summary>A SQL literal of the time of day (on 1900-01-01, as times are stored).</summary>
        Public Function gsTime2Sql(ByVal vntValue As Object) As String
            Dim dtValue As Date
            vntValue = mvntUnwrap(vntValue)
            If vntValue Is Nothing OrElse TypeOf vntValue Is DBNull Then Return "NULL"
            dtValue = If(TypeOf vntValue Is Date, CDate(vntValue), Tools.DataTypeFunctions.gdtCDate(vntValue))
            Return "'" & New Date(1900, 1, 1).Add(dtValue.TimeOfDay).ToString(msDateFormat, CultureInfo.InvariantCulture) & "'"
        End Function

        ''' <summary>sClause AND sAdd; an empty side gives the other unchanged; with bApply False sClause stays as it is.</summary>
        Public Function gsClauseAnd(ByVal sClause As String, ByVal sAdd As String, Optional ByVal bApply As Boolean = True) As String
            If Not bApply Then Return If(sClause, "")
            If sClause Is Nothing OrElse sClause.Trim() = "" Then Return If(sAdd, "")
            If sAdd Is Nothing OrElse sAdd.Trim() = "" Then Return sClause
            Return sClause & " AND " & sAdd
        End Function

        ''' <summary>(sClause) OR (sAdd); an empty side gives the other unchanged.</summary>
        Public Function gsClauseOr(ByVal sClause As String, ByVal sAdd As String) As String
            If sClause Is Nothing OrElse sClause.Trim() = "" Then Return If(sAdd, "")
            If sAdd Is Nothing OrElse sAdd.Trim() = "" Then Return sClause
            Return "(" & sClause & ") OR (" & sAdd & ")"
        End Function

        ''' <summary>A writable copy of a recordset, positioned on its first row.</summary>
        Public Function grsCopyRecordset(ByVal rs As Recordset) As Recordset
            Return rs.goCopy()
        End Function

    End Module

End Namespace
