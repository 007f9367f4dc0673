' Holds one tdPPSProposalOrders row, which links a production proposal to a PPS order or a
' purchase order, and keeps its columns as properties in oMember. A row is loaded by ID or from a
' recordset, inserted with a freshly drawn PPSProposalOrderID and deleted by that ID. Failures are
' added to oErrors; an exception ends a method with the default False.
Imports dorrador.Sys.Main.Dictionary
Imports dorrador.Sys.Data.DataMethods
Imports dorrador.Sys.Data.DataMethods2
Imports dorrador.Sys.Data.DynamicObjectTools
Imports dorrador.Sys.Data.RecordID
Imports dorrador.Sys.Data.PublicEnums


Public Class PPSProposalOrder

    Private moMember As Sys.Tools.DynamicObject
    ''' <summary>
    ''' Created on first access, so callers never receive Nothing.
    ''' </summary>
    Public ReadOnly Property oMember() As Sys.Tools.DynamicObject
        Get
            If moMember Is Nothing Then moMember = New Sys.Tools.DynamicObject
            Return moMember
        End Get
    End Property

    Public Function bLoad(ByVal oclientinfo As Sys.Data.ClientInfo, ByVal lPPSProposalOrderID As Integer) As Boolean
        Dim rs As Sys.Data.Recordset

        rs = grsGetDBRecordset(oclientinfo, "*", "tdPPSProposalOrders", "PPSProposalOrderID =" & lPPSProposalOrderID, "", "", wfEnumDataSources.wfDataSourceClient)
        Return bLoad(oclientinfo, rs)
    End Function

    Public Function bLoad(ByVal oclientinfo As dorrador.Sys.Data.ClientInfo, ByVal rs As Sys.Data.Recordset) As Boolean
        Try
            ' gbInit fills oMember from the recordset; a False result is reported as a read error.
            If Not gbInit(oMember, rs) Then
                oclientinfo.oErrors.bAdd(gsTranslate(oclientinfo, "Fehler beim Einlesen der Fertigungsdispo-Referenzen"))
                Return False
            End If

            Return True
        Catch ex As Exception
            oclientinfo.oErrors.bAdd(gsTranslate(oclientinfo, "unerwartetet Fehler beim Laden der Fertigungsdispo-Referenzen:") & ex.Message)
        End Try


    End Function


    Public Function bInsert(ByVal oclientinfo As Sys.Data.ClientInfo) As Boolean
        Try
            Dim sFields, sSql, sValues As String
            Dim lPPSProposalOrderID, lPPSProposalID As Integer
            Dim rs As Sys.Data.Recordset

            sFields = ""
            sValues = ""
            lPPSProposalID = oMember.lProp("PPSProposalID", 0)
            ' A link without a proposal is refused before any record ID is drawn.
            If lPPSProposalID = 0 Then
                oclientinfo.oErrors.bAdd(gsTranslate(oclientinfo, "Die Referenz kann nicht eingefügt werden, da kein Fertigungsdispoauftrag zugeordnet ist."))
                Return False

            End If

            ' The new ID is stored in oMember, so callers can read it after a successful insert.
            lPPSProposalOrderID = glGetNextRecordID(oclientinfo, "tdPPSProposalOrders")
            oMember.Prop("PPSProposalOrderID") = lPPSProposalOrderID
            ' A missing SupplierID is filled from the product's MainSupplier, looked up by the
            ' ProductID held in oMember.
            If oMember.lProp("SupplierID", 0) = 0 Then
                oMember.Prop("SupplierID") = glGetDBValue(oclientinfo, "MainSupplier", "tdProducts", "ProductID=" & oMember.lProp("ProductID", 0), 0, wfEnumDataSources.wfDataSourceClient)
            End If
            ' The 1=2 filter matches no row, so the query supplies only the table's columns for
            ' building the field and value lists.
            rs = grsGetDBRecordset(oclientinfo, "*", "tdPPSProposalOrders", "1=2", "", "", wfEnumDataSources.wfDataSourceClient)
            gbBuildInsertExpression(oclientinfo, oMember, rs, "", sFields, sValues)

            sSql = "INSERT INTO tdPPSProposalOrders(" & sFields & ") VALUES(" & sValues & ")"
            ' A result of 0 from glDBExecute counts as failure.
            If glDBExecute(oclientinfo, sSql) = 0 Then
                oclientinfo.oErrors.bAdd(gsTranslate(oclientinfo, "Die Referenz konnte nicht eingefügt werden."))
                Return False
            End If

            Return True

        Catch ex As Exception
            oclientinfo.oErrors.bAdd(gsTranslate(oclientinfo, "Unerwarteter Fehler beim Einfügen der Referenz:") & ex.Message)
        End Try


    End Function

    Public Function bDelete(ByVal oclientinfo As Sys.Data.ClientInfo) As Boolean
        Try
            ' Returns True whenever glDBDelete does not throw; its result is not inspected.
            glDBDelete(oclientinfo, "tdPPSProposalOrders", "PPSProposalOrderID=" & oMember.lProp("PPSProposalOrderID", 0))
            Return True

        Catch ex As Exception
            oclientinfo.oErrors.bAdd(gsTranslate(oclientinfo, "Unerwarteter Fehler beim Löschen der Referenz:") & ex.Message)

        End Try


    End Function

End Class
