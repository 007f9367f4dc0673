' Decides whether two of an order's addresses (delivery, "Auftraggeber", purchase) count as the
' same, so that one can be left out of the print. Both functions read fields of the first entry of
' oDynOrderMember through msAddNodeProp. The equality check calls the emptiness check, so an empty
' address counts as equal to any other.
Imports wfASPpdf
Imports wfSysMain
Imports wfSysData
Imports wfSysDocument
Imports wfSysPermissions
Imports wfSysDataViews
Imports wfSalesOrders
Imports wfPurchaseOrders
Imports wfSysTools
Imports wfAspTools
Imports wfAspReporting
Imports wfAspSalesTools
Imports wfAspPurchaseTools
Imports wfAspDataView
Imports wfPrintServices
Imports wfBaseMailTools
Imports wfSysXml
Imports wfSysFile


Partial Public Class DataFunctions



    '--------------------------------------------------------------------------------------------
    ' function to compare two set of address fields for equality - used to elimate duplicates
    '--------------------------------------------------------------------------------------------
    Private Function mbCheckAddressesEqual(ByRef Name1 As String, ByRef Name2 As String) As Boolean
        ' Stays False for any pair not handled below, including a reversed pair such as
        ' ("Purchase", "Delivery"), so callers must pass the names in this order.
        Dim bResult As Boolean

        Select Case Name1

            Case "Delivery"

                Select Case Name2
                    Case "Auftraggeber"
                        ' Delivery fields carry the SA prefix and Auftraggeber fields have none;
                        ' all four pairs must match. And does not short-circuit, so every field is
                        ' read.
                        bResult = Me.msAddNodeProp("SAName1", oDynOrderMember, 0) = Me.msAddNodeProp("Name1", oDynOrderMember, 0) And _
                        Me.msAddNodeProp("SAStreet", oDynOrderMember, 0) = Me.msAddNodeProp("Street", oDynOrderMember, 0) And _
                        Me.msAddNodeProp("SAStreet2", oDynOrderMember, 0) = Me.msAddNodeProp("Street2", oDynOrderMember, 0) And _
                        Me.msAddNodeProp("SAName2", oDynOrderMember, 0) = Me.msAddNodeProp("Name2", oDynOrderMember, 0)

                        ' An empty side counts as a duplicate: if SAName1 and SAName2 are both "",
                        ' the result is True even when the streets differ.
                        bResult = bResult Or mbCheckAddressesEmpty("Delivery") Or mbCheckAddressesEmpty("Auftraggeber")

                    Case "Purchase"

                        ' Unlike the Auftraggeber case, Name2 is not compared here, so addresses
                        ' that differ only in name 2 count as equal.
                        bResult = Me.msAddNodeProp("SAName1", oDynOrderMember, 0) = Me.msAddNodeProp("PAName1", oDynOrderMember, 0) And _
                        Me.msAddNodeProp("SAStreet", oDynOrderMember, 0) = Me.msAddNodeProp("PAStreet", oDynOrderMember, 0) And _
                        Me.msAddNodeProp("SAStreet2", oDynOrderMember, 0) = Me.msAddNodeProp("PAStreet2", oDynOrderMember, 0)

                        bResult = bResult Or mbCheckAddressesEmpty("Delivery") Or mbCheckAddressesEmpty("Purchase")

                End Select

            Case "Auftraggeber"

                Select Case Name2
                    Case "Purchase"

                        ' Compares the same three fields as the Delivery/Purchase case, with PA
                        ' fields against unprefixed ones.
                        bResult = Me.msAddNodeProp("PAName1", oDynOrderMember, 0) = Me.msAddNodeProp("Name1", oDynOrderMember, 0) And _
                        Me.msAddNodeProp("PAStreet", oDynOrderMember, 0) = Me.msAddNodeProp("Street", oDynOrderMember, 0) And _
                        Me.msAddNodeProp("PAStreet2", oDynOrderMember, 0) = Me.msAddNodeProp("Street2", oDynOrderMember, 0)

                        bResult = bResult Or mbCheckAddressesEmpty("Auftraggeber") Or mbCheckAddressesEmpty("Purchase")


                End Select

        End Select

        mbCheckAddressesEqual = bResult
    End Function

    '--------------------------------------------------------------------------------------------
    ' function to check if this set of address fields are empty - no print()
    '--------------------------------------------------------------------------------------------
    Private Function mbCheckAddressesEmpty(ByRef Name1 As String) As Boolean
        ' An address is empty when both name lines are "", whatever its streets hold; an unhandled
        ' name leaves the result False.
        Select Case Name1
            ' "Customer" and "Auftraggeber" read the same unprefixed fields.
            Case "Customer", "Auftraggeber"
                mbCheckAddressesEmpty = msAddNodeProp("Name1", oDynOrderMember, 0) = "" And msAddNodeProp("Name2", oDynOrderMember, 0) = ""
            Case "Delivery"
                mbCheckAddressesEmpty = msAddNodeProp("SAName1", oDynOrderMember, 0) = "" And msAddNodeProp("SAName2", oDynOrderMember, 0) = ""
            Case "Purchase"
                mbCheckAddressesEmpty = msAddNodeProp("PAName1", oDynOrderMember, 0) = "" And msAddNodeProp("PAName2", oDynOrderMember, 0) = ""
        End Select

    End Function

End Class
