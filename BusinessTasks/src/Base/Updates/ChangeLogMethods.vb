Imports dorrador.Sys.Data

Namespace Global.dorrador.BusinessTasks.Base.Updates.General

    ''' <summary>
    ''' The change log of the entities' records (tdChangeLog: ChangeLogID, EntityName, RecordID,
    ''' ChangeArea, ChangeType N/C/D, FieldName, OldValue, NewValue, ChangeDate, ChangeUser).
    ''' </summary>
    Public Class ChangeLogMethods

        ''' <summary>Logs every column whose value differs between the old and the new row.</summary>
        Public Shared Function gbWriteChangeLogChange(ByVal oClientInfo As ClientInfo, ByVal sEntityName As String, ByVal sRecordID As String,
                                                      ByVal sArea As String, ByVal rsOld As Recordset, ByVal rsNew As Recordset) As Boolean
            ' Without a new row there is nothing to compare, so the method returns False and
            ' writes no log rows.
            If rsNew Is Nothing OrElse rsNew.EOF Then Return False
            ' When the old row is missing or at EOF, every column is compared against "", so each
            ' non-empty new value is logged as a change with an empty OldValue.
            Dim bOldRow As Boolean = rsOld IsNot Nothing AndAlso Not rsOld.EOF
            For Each oField As Field In rsNew.Fields
                Dim sNew As String = msValue(oField.Value)
                ' The old value is looked up by the new column's name, so the two rows are matched
                ' column by column by name, not by position.
                Dim sOld As String = If(bOldRow, msValue(rsOld.Fields(oField.Name).Value), "")
                ' Both sides go through msValue first, so DBNull and "" count as equal and write
                ' nothing, while a value changing from 5 to 7 writes one "C" row with OldValue "5"
                ' and NewValue "7".
                If sNew <> sOld Then mWrite(oClientInfo, sEntityName, sRecordID, sArea, "C", oField.Name, sOld, sNew)
            Next
            ' The result is True whenever a new row exists, even if no column changed and nothing
            ' was written.
            Return True
        End Function

        Public Shared Function gbWriteChangeLogDelete(ByVal oClientInfo As ClientInfo, ByVal sEntityName As String, ByVal sRecordID As String, ByVal sArea As String) As Boolean
            ' A delete is logged as a single "D" row with empty field name and values; the deleted
            ' row's contents are not recorded.
            mWrite(oClientInfo, sEntityName, sRecordID, sArea, "D", "", "", "")
            Return True
        End Function

        ''' <summary>Logs the new row's non-empty columns.</summary>
        Public Shared Function gbWriteChangeLogNew(ByVal oClientInfo As ClientInfo, ByVal sEntityName As String, ByVal sRecordID As String,
                                                   ByVal sArea As String, ByVal rsNew As Recordset) As Boolean
            If rsNew Is Nothing OrElse rsNew.EOF Then
                ' Without a row, the creation is still logged as one "N" row with no field, so the
                ' record always gets an entry.
                mWrite(oClientInfo, sEntityName, sRecordID, sArea, "N", "", "", "")
                Return True
            End If
            For Each oField As Field In rsNew.Fields
                Dim sNew As String = msValue(oField.Value)
                ' Null and empty columns are skipped, and OldValue is always "" for a new record.
                If sNew <> "" Then mWrite(oClientInfo, sEntityName, sRecordID, sArea, "N", oField.Name, "", sNew)
            Next
            Return True
        End Function

        Private Shared Function msValue(ByVal vValue As Object) As String
            ' Nothing and DBNull both map to "", which the callers use as "no value".
            If vValue Is Nothing OrElse IsDBNull(vValue) Then Return ""
            ' The invariant culture keeps the text independent of the user's locale: 1234.5 is
            ' always written as "1234.5", so old and new texts compare consistently.
            Return Convert.ToString(vValue, Globalization.CultureInfo.InvariantCulture)
        End Function

        Private Shared Sub mWrite(ByVal oClientInfo As ClientInfo, ByVal sEntityName As String, ByVal sRecordID As String, ByVal sArea As String,
                                  ByVal sType As String, ByVal sField As String, ByVal sOld As String, ByVal sNew As String)
            ' Each logged field costs one ID from glGetNextRecordID and one INSERT, stamped with
            ' the server time and the current user.
            DataParams.glParamExecute(oClientInfo,
                "INSERT INTO tdChangeLog(ChangeLogID,EntityName,RecordID,ChangeArea,ChangeType,FieldName,OldValue,NewValue,ChangeDate,ChangeUser) VALUES (@p0,@p1,@p2,@p3,@p4,@p5,@p6,@p7,@p8,@p9)",
                wfEnumDataSources.wfDataSourceDB,
                RecordID.glGetNextRecordID(oClientInfo, "tdChangeLog"), sEntityName, sRecordID, sArea, sType, sField, sOld, sNew, Now,
                oClientInfo.oClientProperties.sCurrentUser)
        End Sub

    End Class

End Namespace
