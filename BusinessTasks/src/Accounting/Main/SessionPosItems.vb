Imports dorrador.Sys.Data
Imports dorrador.Sys.Main
Imports dorrador.Sys.Tools

Namespace Accounting.Main

    ''' <summary>A cost-accounting line of a session position (tdBookingSessionPosCostAcc).</summary>
    Public Class SessionPosCostAcc
        Private moMember As New DynamicObject

        Public ReadOnly Property oMember() As DynamicObject
            Get
                Return moMember
            End Get
        End Property

        ''' <summary>Starts a new line for oSessionPos with no amounts.</summary>
        Public Function bInitCreation(ByVal oClientInfo As ClientInfo, ByVal oSessionPos As SessionPos) As Boolean
            moMember = New DynamicObject
            moMember.Prop("SessionPosID") = oSessionPos.oMember.lProp("PosID", 0)
            moMember.Prop("DebitAmount") = 0D
            moMember.Prop("CreditAmount") = 0D
            Return True
        End Function
    End Class

    ''' <summary>A split line of a session position (tdBookingSessionPosSplit).</summary>
    Public Class SessionPosSplit
        Private moMember As New DynamicObject

        Public ReadOnly Property oMember() As DynamicObject
            Get
                Return moMember
            End Get
        End Property
    End Class

    ''' <summary>
    ''' The open item a session position opens (OpenItemType 1 customer, 3 supplier) or pays (2, 4);
    ''' saved into tdOpenItemsDebt*/tdOpenItemsCred* with BookingSource 1.
    ''' </summary>
    Public Class SessionPosOpenItem
        Private moMember As New DynamicObject

        Public ReadOnly Property oMember() As DynamicObject
            Get
                Return moMember
            End Get
        End Property

        ''' <summary>Takes type, number and due date from the position.</summary>
        Public Function bInitCreation(ByVal oClientInfo As ClientInfo, ByVal oSessionPos As SessionPos) As Boolean
            moMember = New DynamicObject
            moMember.Prop("OpenItemType") = oSessionPos.oMember.lProp("OpenItemType", 0)
            moMember.Prop("OpenItemNumber") = oSessionPos.oMember.sProp("DocumentNumber", "")
            moMember.Prop("DueDate") = oSessionPos.oMember.dtProp("BookingDate")
            moMember.Prop("PayedAmount") = 0D
            Return True
        End Function

        ''' <summary>Due date = document date (else booking date) plus the condition's days.</summary>
        Public Function bSetPaymentCondition(ByVal oClientInfo As ClientInfo, ByVal lPaymentCondition As Integer) As Boolean
            Dim rs As Recordset = AccData.grsQuery(oClientInfo, "SELECT DueDays FROM tdPaymentConditions WHERE PaymentConditionID=@p0", lPaymentCondition)

            If rs.EOF Then Return False
            moMember.Prop("PaymentCondition") = lPaymentCondition
            moMember.Prop("DueDays") = rs(0).lValue
            Return True
        End Function
    End Class

    ''' <summary>The lines of a session position; bAdd appends (lIndex -1 = at the end).</summary>
    Public Class SessionPosItems(Of T)
        Inherits System.Collections.ObjectModel.Collection(Of T)

        Public Function bAdd(ByVal oItem As T, Optional ByVal lIndex As Integer = -1) As Boolean
            If lIndex < 0 Or lIndex > Count Then
                Add(oItem)
            Else
                Insert(lIndex, oItem)
            End If
            Return True
        End Function
    End Class

End Namespace
