Imports dorrador.Sys.Data

Namespace Global.dorrador.Sys.Document

    ''' <summary>
    ''' Contents of private documents, kept in the customer database (tdDocumentStorage). A
    ''' tdDocuments row points at its content through PrivateDocID.
    ''' </summary>
    Public Class DocStorage

        ''' <summary>Stores the bytes; returns the storage ID to put into tdDocuments.PrivateDocID.</summary>
        Public Shared Function glStoreBinary(ByVal oClientInfo As ClientInfo, ByVal abyData() As Byte) As Integer
            Dim lStorageID As Integer = RecordID.glGetNextRecordID(oClientInfo, "tdDocumentStorage")
            DataParams.glParamExecute(oClientInfo, "INSERT INTO tdDocumentStorage (StorageID, BinaryData) VALUES (@p0, @p1)", PublicEnums.wfEnumDataSources.wfDataSourceDefault, lStorageID, abyData)
            Return lStorageID
        End Function

        ''' <summary>
        ''' The content of document lDocumentID (a tdDocuments row), Nothing if it has none or the
        ''' current user lacks a permission on it (DocPermissions).
        ''' </summary>
        Public Shared Function galGetBinaryData(ByVal oClientInfo As ClientInfo, ByVal lDocumentID As Integer) As Byte()
            If Not DocPermissions.gbHasDocPermission(oClientInfo, lDocumentID) Then Return Nothing
            Dim vntData As Object = DataParams.gvntGetParamValue(oClientInfo, "SELECT s.BinaryData FROM tdDocumentStorage s INNER JOIN tdDocuments d ON d.PrivateDocID = s.StorageID WHERE d.DocumentID = @p0", PublicEnums.wfEnumDataSources.wfDataSourceDefault, Nothing, lDocumentID)
            Return TryCast(vntData, Byte())
        End Function

    End Class

End Namespace
