Imports dorrador.Sys.Data
Imports dorrador.Sys.Tools

Namespace Accounting

    ''' <summary>Parameterised SQL on the customer database for the accounting modules.</summary>
    Friend Module AccData

        Friend Function grsQuery(ByVal oClientInfo As ClientInfo, ByVal sSQL As String, ByVal ParamArray avValues() As Object) As Recordset
            Return DataParams.grsGetParamRecordset(oClientInfo, sSQL, glDataSourceCustomer, avValues)
        End Function

        ''' <summary>
        ''' Returns what DataParams.glParamExecute returns for the customer data source;
        ''' gbInsertMember treats that number as the count of affected rows and expects exactly 1.
        ''' </summary>
        Friend Function glExec(ByVal oClientInfo As ClientInfo, ByVal sSQL As String, ByVal ParamArray avValues() As Object) As Integer
            Return DataParams.glParamExecute(oClientInfo, sSQL, glDataSourceCustomer, avValues)
        End Function

        ''' <summary>
        ''' Only EOF of the first read is checked, so the column in the SELECT list does not matter;
        ''' any matching row makes the result True.
        ''' </summary>
        Friend Function gbExists(ByVal oClientInfo As ClientInfo, ByVal sSQL As String, ByVal ParamArray avValues() As Object) As Boolean
            Return Not grsQuery(oClientInfo, sSQL, avValues).EOF
        End Function

        ''' <summary>A date for a parameter: an unset date (MinValue) goes as NULL.</summary>
        Friend Function gvDate(ByVal dtValue As Date) As Object
            If dtValue = Date.MinValue Then Return Nothing
            Return dtValue
        End Function

        ''' <summary>
        ''' Inserts the properties of oMember named in asColumns ("l:Name" Integer, "s:" String, "c:" Decimal,
        ''' "d:" Date) as one row of sTable.
        ''' </summary>
        Friend Function gbInsertMember(ByVal oClientInfo As ClientInfo, ByVal sTable As String, ByVal oMember As DynamicObject, ByVal asColumns() As String) As Boolean
            ' Three parallel lists: the column name, its placeholder and its value share the same
            ' index.
            Dim asNames As New List(Of String)
            Dim asParams As New List(Of String)
            Dim avValues As New List(Of Object)

            For Each sColumn As String In asColumns
                ' Each entry is a type letter, a colon and the column name, so "c:BookingAmount"
                ' gives column BookingAmount read with cProp.
                Dim sName As String = sColumn.Substring(2)
                ' The placeholder is numbered by the count of values added so far, so the first
                ' column gets @p0 and the second @p1.
                asParams.Add("@p" & avValues.Count)
                asNames.Add(sName)
                Select Case sColumn.Substring(0, 1)
                    ' A missing property is written as 0, "" or 0D; dates go through gvDate so
                    ' that an unset date is not stored as Date.MinValue.
                    Case "l" : avValues.Add(oMember.lProp(sName, 0))
                    Case "s" : avValues.Add(oMember.sProp(sName, ""))
                    Case "c" : avValues.Add(oMember.cProp(sName, 0D))
                    Case "d" : avValues.Add(gvDate(oMember.dtProp(sName)))
                End Select
            Next
            ' Table and column names become part of the SQL text and only the values are bound;
            ' {"l:PosID", "s:UserName"} gives "INSERT INTO t(PosID, UserName) VALUES(@p0, @p1)".
            Return glExec(oClientInfo, "INSERT INTO " & sTable & "(" & String.Join(", ", asNames) & ") VALUES(" & String.Join(", ", asParams) & ")", avValues.ToArray()) = 1
        End Function

    End Module

End Namespace
