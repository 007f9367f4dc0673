' Refreshes the descriptions stored with number format entries. OnBefore acts only for publisher
' baseeditmain with event basenumberformats, matched case-insensitively. For each entity listed in
' tdBaseNumberFormats, it copies that entity's translated tsEntities description into EntityDesc.
' The other two handlers do nothing.
Imports dorrador.Sys.Data
Imports dorrador.Sys.Data.DataMethods
Imports dorrador.Sys.Data.DataMethods2
Imports dorrador.Sys.Data.DataTools
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Main


Public Class NumberFormatsEdit
    Implements Sys.Main.ISysEvents2


#Region "Inteface-Methoden des ISysEvents"

    Public Sub OnAfter(ByVal oClientInfo As dorrador.Sys.Data.ClientInfo, ByVal sPublisher As String, ByVal sEventName As String, ByVal sParams As String, ByVal oParam As Object, ByRef bError As Boolean, ByRef sMsg As String) Implements dorrador.Sys.Main.ISysEvents2.OnAfter

    End Sub

    Public Sub OnBefore(ByVal oClientInfo As dorrador.Sys.Data.ClientInfo, ByVal sPublisher As String, ByVal sEventName As String, ByVal sParams As String, ByVal oParam As Object, ByRef bCancel As Boolean, ByRef sMsg As String) Implements dorrador.Sys.Main.ISysEvents2.OnBefore
        Dim rs As Recordset
        Dim sDesc As String
        If Not LCase(sPublisher) = "baseeditmain" Or Not LCase(sEventName) = "basenumberformats" Then
            Exit Sub
        End If

        rs = grsGetDBRecordset(oClientInfo, "EntityName", "tdBaseNumberFormats")
        Do While Not rs.EOF
            ' The description is read with an unknown data source, translated into the session
            ' language and cut to 50 characters before it is written back for the same entity.
            sDesc = gsGetDBValue(oClientInfo, "ItemDescription", "tsEntities", "EntityName=" & gsStr2Sql(rs(0).sValue), , PublicEnums.wfEnumDataSources.ds_Unknown)
            sDesc = gsTranslate(oClientInfo, sDesc)
            sDesc = Left$(sDesc, 50)
            glDBUpdate(oClientInfo, "tdBaseNumberFormats", "EntityDesc=" & gsStr2Sql(sDesc), "EntityName=" & gsStr2Sql(rs(0).sValue))
            rs.MoveNext()
        Loop
        rs.Close()

    End Sub

    Public Sub OnInfo(ByVal oClientInfo As dorrador.Sys.Data.ClientInfo, ByVal sPublisher As String, ByVal sEventName As String, ByVal sParams As String, ByVal oParam As Object, ByRef sMsg As String) Implements dorrador.Sys.Main.ISysEvents2.OnInfo

    End Sub

#End Region
End Class
