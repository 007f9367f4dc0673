Imports System.Data.SqlClient

Namespace Global.dorrador.Sys.Data

    ''' <summary>Runs SQL for the data functions on the database a data source stands for.</summary>
    Friend Module DataCore

        ''' <summary>The client's connections; without a client (before a login) the system database's own.</summary>
        Private Function goConn(ByVal oClientInfo As ClientInfo) As DataConn
            If oClientInfo Is Nothing Then Return New DataConn
            Return oClientInfo.oDataConn
        End Function

        Friend Sub gAddParameters(ByVal oCmd As SqlCommand, ByVal avValues As Object())
            If avValues Is Nothing Then Return
            For lIndex As Integer = 0 To avValues.Length - 1
                Dim vntValue As Object = avValues(lIndex)
                If vntValue IsNot Nothing AndAlso vntValue.GetType().FullName = "dorrador.Sys.Data.Field" Then vntValue = CType(vntValue, Field).Value
                If vntValue Is Nothing Then vntValue = DBNull.Value
                If TypeOf vntValue Is Date AndAlso CDate(vntValue) = Date.MinValue Then vntValue = DBNull.Value
                If TypeOf vntValue Is [Enum] Then vntValue = Convert.ToInt32(vntValue)
                oCmd.Parameters.AddWithValue("@p" & lIndex, vntValue)
            Next
        End Sub

        Private Function moFail(ByVal ex As Exception, ByVal sSQL As String) As Exception
            Return New DataException(ex.Message & " [SQL: " & sSQL & "]", ex)
        End Function

        ''' <summary>Reads a result; skips lSkip rows and keeps at most lTake (-1 = all).</summary>
        Friend Function goOpen(Of T As {Recordset, New})(ByVal oClientInfo As ClientInfo, ByVal sSQL As String, ByVal lDataSource As Integer, ByVal lSkip As Integer, ByVal lTake As Integer, Optional ByVal avValues As Object() = Nothing) As T
            Dim bOwns As Boolean
            Dim rs As New T
            Dim oCmd As SqlCommand = goConn(oClientInfo).goGetCommand(oClientInfo, sSQL, lDataSource, bOwns)
            Try
                gAddParameters(oCmd, avValues)
                Using oReader As SqlDataReader = oCmd.ExecuteReader()
                    rs.gLoad(oReader, lSkip, lTake)
                End Using
            Catch ex As SqlException
                Throw moFail(ex, sSQL)
            Finally
                If bOwns Then oCmd.Connection.Dispose()
                oCmd.Dispose()
            End Try
            Return rs
        End Function

        ''' <summary>Runs a statement and returns the number of rows it changed.</summary>
        Friend Function glExecute(ByVal oClientInfo As ClientInfo, ByVal sSQL As String, ByVal lDataSource As Integer, Optional ByVal avValues As Object() = Nothing) As Integer
            Dim bOwns As Boolean
            Dim oCmd As SqlCommand = goConn(oClientInfo).goGetCommand(oClientInfo, sSQL, lDataSource, bOwns)
            Try
                gAddParameters(oCmd, avValues)
                Return Math.Max(oCmd.ExecuteNonQuery(), 0)
            Catch ex As SqlException
                Throw moFail(ex, sSQL)
            Finally
                If bOwns Then oCmd.Connection.Dispose()
                oCmd.Dispose()
            End Try
        End Function

        ''' <summary>The first column of the first row, or Nothing when there is no row or the value is NULL.</summary>
        Friend Function gvntFirstValue(ByVal oClientInfo As ClientInfo, ByVal sSQL As String, ByVal lDataSource As Integer, Optional ByVal avValues As Object() = Nothing) As Object
            Dim rs As Recordset = goOpen(Of Recordset)(oClientInfo, sSQL, lDataSource, 0, 1, avValues)
            If rs.EOF OrElse rs.Fields.Count = 0 Then Return Nothing
            Dim vntValue As Object = rs(0).Value
            If TypeOf vntValue Is DBNull Then Return Nothing
            Return vntValue
        End Function

        ''' <summary>SELECT sFields FROM sFrom [WHERE sWhere] [GROUP BY sGroupBy] [ORDER BY sOrderBy].</summary>
        Friend Function gsSelect(ByVal sFields As String, ByVal sFrom As String, ByVal sWhere As String, ByVal sGroupBy As String, ByVal sOrderBy As String) As String
            Dim sSQL As String = "SELECT " & sFields & " FROM " & sFrom
            If sWhere IsNot Nothing AndAlso sWhere.Trim() <> "" Then sSQL &= " WHERE " & sWhere
            If sGroupBy IsNot Nothing AndAlso sGroupBy.Trim() <> "" Then sSQL &= " GROUP BY " & sGroupBy
            If sOrderBy IsNot Nothing AndAlso sOrderBy.Trim() <> "" Then sSQL &= " ORDER BY " & sOrderBy
            Return sSQL
        End Function

        ''' <summary>Rows to skip and take for a page (1-based; -1 = all rows).</summary>
        Friend Sub gPageBounds(ByVal lPage As Integer, ByVal lPageSize As Integer, ByRef lSkip As Integer, ByRef lTake As Integer)
            If lPage = -1 OrElse lPageSize <= 0 Then
                lSkip = 0
                lTake = -1
            Else
                lSkip = (Math.Max(lPage, 1) - 1) * lPageSize
                lTake = lPageSize
            End If
        End Sub

    End Module

End Namespace
