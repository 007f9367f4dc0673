Imports dorrador.Sys.Data

Namespace Global.dorrador.Sys.DataViews

    ''' <summary>The user data views of the customer database (tdUserDataViews, tdUserDataViewFields).</summary>
    Public Class DataViewTools

        ''' <summary>
        ''' Imports a data view definition
        ''' (&lt;DataView DataViewName="..." UserDataViewDesc="..."&gt;&lt;Field FieldName="..."/&gt;...&lt;/DataView&gt;)
        ''' as user data view lDataviewID; 0 or an unknown ID makes a new one, whose ID is handed back.
        ''' </summary>
        Public Shared Function gbImportDataView(ByVal oClientInfo As ClientInfo, ByRef lDataviewID As Integer, ByVal sXml As String) As Boolean
            Dim oDoc As New Global.System.Xml.XmlDocument
            Try
                oDoc.LoadXml(sXml)
            Catch ex As Exception
                oClientInfo.LogSysEvent("gbImportDataView: " & ex.Message)
                Return False
            End Try
            Dim oRoot As Global.System.Xml.XmlElement = oDoc.DocumentElement
            Dim sName As String = oRoot.GetAttribute("DataViewName")
            If sName = "" Then Return False
            Dim sDesc As String = oRoot.GetAttribute("UserDataViewDesc")
            If sDesc = "" Then sDesc = sName
            Dim eDS As wfEnumDataSources = wfEnumDataSources.wfDataSourceDB

            If lDataviewID <> 0 AndAlso CInt(DataParams.gvntGetParamValue(oClientInfo, "SELECT COUNT(*) FROM tdUserDataViews WHERE UserDataViewID=@p0", eDS, 0, lDataviewID)) = 0 Then lDataviewID = 0
            If lDataviewID = 0 Then
                lDataviewID = RecordID.glGetNextRecordID(oClientInfo, "tdUserDataViews")
                DataParams.glParamExecute(oClientInfo, "INSERT INTO tdUserDataViews(UserDataViewID,DataViewName,UserDataViewDesc,Owner,DataViewXml) VALUES (@p0,@p1,@p2,'*',@p3)",
                                          eDS, lDataviewID, sName, sDesc, sXml)
            Else
                DataParams.glParamExecute(oClientInfo, "UPDATE tdUserDataViews SET DataViewName=@p1, UserDataViewDesc=@p2, DataViewXml=@p3 WHERE UserDataViewID=@p0",
                                          eDS, lDataviewID, sName, sDesc, sXml)
                DataParams.glParamExecute(oClientInfo, "DELETE FROM tdUserDataViewFields WHERE UserDataViewID=@p0", eDS, lDataviewID)
            End If
            Dim lIndex As Integer = 0
            For Each oField As Global.System.Xml.XmlElement In oRoot.SelectNodes("Field")
                lIndex += 1
                DataParams.glParamExecute(oClientInfo, "INSERT INTO tdUserDataViewFields(UserDataViewID,FieldName,FieldIndex) VALUES (@p0,@p1,@p2)",
                                          eDS, lDataviewID, oField.GetAttribute("FieldName"), lIndex)
            Next
            Return True
        End Function

    End Class

End Namespace
