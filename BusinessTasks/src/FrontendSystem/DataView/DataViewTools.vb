Imports dorrador.Sys.Data

Namespace Global.dorrador.FrontendSystem.DataView

    ''' <summary>User data views as the pages handle them (tdUserDataViews with their fields tdUserDataViewFields).</summary>
    Public Class DataViewTools

        ''' <summary>
        ''' Copies user data view lDataViewID with its fields as a new one described sNewDesc, owned by the
        ''' current user; the new ID, 0 if the data view does not exist.
        ''' </summary>
        Public Shared Function glCopyUserDataView(ByVal oClientInfo As ClientInfo, ByVal lDataViewID As Integer, ByVal sNewDesc As String) As Integer
            Dim eDS As Integer = PublicEnums.wfEnumDataSources.wfDataSourceDB
            Dim rs As Recordset = DataParams.grsGetParamRecordset(oClientInfo, "SELECT DataViewName, DataViewXml FROM tdUserDataViews WHERE UserDataViewID=@p0", eDS, lDataViewID)
            If rs.EOF Then Return 0
            Dim lNewID As Integer = RecordID.glGetNextRecordID(oClientInfo, "tdUserDataViews")
            DataParams.glParamExecute(oClientInfo, "INSERT INTO tdUserDataViews(UserDataViewID,DataViewName,UserDataViewDesc,Owner,DataViewXml) VALUES (@p0,@p1,@p2,@p3,@p4)",
                                      eDS, lNewID, rs("DataViewName").sValue, sNewDesc, oClientInfo.oClientProperties.sCurrentUser, rs("DataViewXml").Value)
            DataParams.glParamExecute(oClientInfo, "INSERT INTO tdUserDataViewFields(UserDataViewID,FieldName,FieldIndex) SELECT @p0, FieldName, FieldIndex FROM tdUserDataViewFields WHERE UserDataViewID=@p1",
                                      eDS, lNewID, lDataViewID)
            Return lNewID
        End Function

    End Class

End Namespace
