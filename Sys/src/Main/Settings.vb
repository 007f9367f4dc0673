Imports dorrador.Sys.Data
Imports dorrador.Sys.Main.PublicEnums

Namespace Global.dorrador.Sys.Main

    ''' <summary>User settings of the client.</summary>
    Public Module Settings

        ''' <summary>
        ''' Rows per page of a list or report of the given kind: the client value "PageSize&lt;kind&gt;" if the
        ''' user set one, else the standard size of the kind.
        ''' </summary>
        Public Function glGetPageSize(ByVal oClientInfo As ClientInfo, Optional ByVal nKind As wfEnumPageSize = wfEnumPageSize.wfPageSizeReport) As Integer
            Dim lDefault As Integer
            Select Case nKind
                Case wfEnumPageSize.wfPageSizeClient : lDefault = 20
                Case wfEnumPageSize.wfPageSizeDetails : lDefault = 10
                Case wfEnumPageSize.wfPgPrintreport : lDefault = 100
                Case Else : lDefault = 50
            End Select
            Dim lSize As Integer = ClientValues.glGetClientValue(oClientInfo, "PageSize" & CInt(nKind), lDefault)
            If lSize < 1 Then lSize = lDefault
            Return lSize
        End Function


        ''' <summary>A setting of the installation (tsSettings of the system database); sDefault when it is not set.</summary>
        Public Function gsGetSetting(ByVal oClientInfo As ClientInfo, ByVal sSetting As String, Optional ByVal sDefault As String = "") As String
            Return CStr(DataParams.gvntGetParamValue(oClientInfo, "SELECT SettingValue FROM tsSettings WHERE Setting=@p0", Data.PublicEnums.wfEnumDataSources.wfSysData, sDefault, sSetting))
        End Function

    End Module

End Namespace
