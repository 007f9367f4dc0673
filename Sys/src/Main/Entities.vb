Imports dorrador.Sys.Data

Namespace Global.dorrador.Sys.Main

    ''' <summary>The program's entities as tsEntities describes them (table, index field, ...).</summary>
    Public Module Entities

        ''' <summary>
        ''' Checks the fields of an entity that must be unique (tsEntityUniqueFields: EntityName,
        ''' FieldName, ControlName) against the entity's table: a non-empty posted value that
        ''' another record already has fails, with the message in sMsg. sRecordID is the record
        ''' being saved ("" for a new one).
        ''' </summary>
        Public Function gbCheckUnique(ByVal oClientInfo As ClientInfo, ByVal sEntityName As String, ByVal sRecordID As String,
                                      ByVal sXmlValues As String, ByRef sMsg As String) As Boolean
            Dim rsEntity As Recordset = DataParams.grsGetParamRecordset(oClientInfo,
                "SELECT DBTableName, DBIndexField FROM tsEntities WHERE EntityName=@p0",
                wfEnumDataSources.wfServerTableData, sEntityName)
            If rsEntity.EOF Then
                rsEntity.Close()
                Return True
            End If
            Dim sTable As String = rsEntity.Fields("DBTableName").sValue
            Dim sIndexField As String = rsEntity.Fields("DBIndexField").sValue
            rsEntity.Close()

            Dim oDoc As New Global.System.Xml.XmlDocument
            Try
                oDoc.LoadXml(sXmlValues)
            Catch ex As Exception
                sMsg = Dictionary.gsTranslate(oClientInfo, "Die Formulardaten sind fehlerhaft.")
                Return False
            End Try

            Dim rsFields As Recordset = DataParams.grsGetParamRecordset(oClientInfo,
                "SELECT FieldName, ControlName FROM tsEntityUniqueFields WHERE EntityName=@p0",
                wfEnumDataSources.wfServerTableData, sEntityName)
            Dim bResult As Boolean = True
            Do While Not rsFields.EOF
                Dim sField As String = rsFields.Fields("FieldName").sValue
                Dim oNode As Global.System.Xml.XmlNode = oDoc.SelectSingleNode("//" & rsFields.Fields("ControlName").sValue)
                If oNode IsNot Nothing AndAlso oNode.InnerText.Trim() <> "" Then
                    Dim sSQL As String = "SELECT COUNT(*) FROM " & sTable & " WHERE " & sField & "=@p0"
                    Dim lRecordID As Integer
                    If Integer.TryParse(sRecordID, lRecordID) Then sSQL &= " AND " & sIndexField & "<>@p1"
                    Dim vCount As Object = DataParams.gvntGetParamValue(oClientInfo, sSQL,
                        wfEnumDataSources.wfDataSourceDB, 0, oNode.InnerText.Trim(), lRecordID)
                    If CInt(vCount) > 0 Then
                        sMsg = Dictionary.gsTranslate(oClientInfo, "Dieser Wert ist bereits vergeben:") & " " & oNode.InnerText.Trim() & " (" & sField & ")"
                        bResult = False
                        Exit Do
                    End If
                End If
                rsFields.MoveNext()
            Loop
            rsFields.Close()
            Return bResult
        End Function

        ''' <summary>
        ''' Description of a record of an entity (tsEntities: table, key, number and description columns):
        ''' with wfEntityDescNumberMatchcode the number and the description, else the description (or the
        ''' number when the entity has no description column); "" for an unknown entity or record. nFlags is a
        ''' PublicEnums.wfEnumEntityDescFlags value (callers also pass it as a number).
        ''' </summary>
        Public Function gsGetEntityDesc(ByVal oClientInfo As ClientInfo, ByVal sEntityName As String, ByVal vntID As Object, Optional ByVal nFlags As Integer = 0) As String
            Dim rs As Recordset = DataParams.grsGetParamRecordset(oClientInfo, "SELECT DBTableName, DBIndexField, DBNumberField, DBDescField FROM tsEntities WHERE EntityName=@p0", glDataSourceSystem, sEntityName)
            If rs.EOF OrElse rs.Fields("DBTableName").sValue = "" Then Return ""
            Dim sNumberField As String = rs.Fields("DBNumberField").sValue
            Dim sDescField As String = rs.Fields("DBDescField").sValue
            If sNumberField = "" AndAlso sDescField = "" Then Return ""
            Dim rsRecord As Recordset = DataParams.grsGetParamRecordset(oClientInfo, "SELECT " & If(sNumberField = "", "''", sNumberField) & " AS EntityNumber, " & If(sDescField = "", "''", sDescField) & " AS EntityDesc FROM " & rs.Fields("DBTableName").sValue & " WHERE " & rs.Fields("DBIndexField").sValue & "=@p0", glDataSourceCustomer, vntID)
            If rsRecord.EOF Then Return ""
            Dim sNumber As String = rsRecord.Fields("EntityNumber").sValue
            Dim sDesc As String = rsRecord.Fields("EntityDesc").sValue
            If nFlags = PublicEnums.wfEnumEntityDescFlags.wfEntityDescNumberMatchcode Then Return (sNumber & " " & sDesc).Trim()
            Return If(sDesc <> "", sDesc, sNumber)
        End Function


        ''' <summary>
        ''' Deletes record vntID of an entity unless another table still refers to it
        ''' (tsEntityReferences: EntityName, RefTable, RefField); a used record stays and the
        ''' reason goes to oErrors.
        ''' </summary>
        Public Function gbDeleteEntity(ByVal oClientInfo As ClientInfo, ByVal sEntityName As String, ByVal vntID As Object, ByVal sParams As String) As Boolean
            Dim rsEntity As Recordset = DataParams.grsGetParamRecordset(oClientInfo,
                "SELECT DBTableName, DBIndexField FROM tsEntities WHERE EntityName=@p0",
                wfEnumDataSources.wfServerTableData, sEntityName)
            If rsEntity.EOF Then Return False
            Dim rsRefs As Recordset = DataParams.grsGetParamRecordset(oClientInfo,
                "SELECT RefTable, RefField FROM tsEntityReferences WHERE EntityName=@p0",
                wfEnumDataSources.wfServerTableData, sEntityName)
            Do While Not rsRefs.EOF
                If Not DataParams.grsGetParamRecordset(oClientInfo, "SELECT " & rsRefs("RefField").sValue & " FROM " & rsRefs("RefTable").sValue &
                        " WHERE " & rsRefs("RefField").sValue & "=@p0", glDataSourceCustomer, vntID).EOF Then
                    oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Der Datensatz wird noch verwendet und kann nicht gelöscht werden."))
                    Return False
                End If
                rsRefs.MoveNext()
            Loop
            DataParams.glParamExecute(oClientInfo, "DELETE FROM " & rsEntity("DBTableName").sValue & " WHERE " & rsEntity("DBIndexField").sValue & "=@p0",
                glDataSourceCustomer, vntID)
            Return True
        End Function

    End Module

End Namespace
