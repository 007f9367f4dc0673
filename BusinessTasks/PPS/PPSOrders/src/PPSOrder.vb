' Represents one production order, built from its tdPPSOrders row, its root positions and an
' optional tdPPSOrderStates row. The bLoad overloads all lead to the five-argument form, which
' fills oMember first and then optionally the positions and states. Most other members read fields
' such as PPSOrderID from oMember, so a load must come before them. bSave writes back only the
' header. When planning type, end date or priority changed, it copies them into the keep-together
' sub-orders and saves each of those the same way. Failures add a translated message to
' oclientinfo.oErrors and return False.
Imports dorrador.Sys

Public Class PPSOrder
    Private moMember As dorrador.Sys.Tools.DynamicObject
    Private moPositions As PPSOrderPositions
    Private moStates As dorrador.Sys.Tools.DynamicObject

    ''' <summary>
    ''' Created on first access, so callers never get Nothing; bLoad fills this same instance.
    ''' </summary>
    Public ReadOnly Property oMember() As dorrador.Sys.Tools.DynamicObject
        Get
            If moMember Is Nothing Then moMember = New dorrador.Sys.Tools.DynamicObject
            Return moMember
        End Get
    End Property
    ''' <summary>
    ''' Holds only the root positions that bLoad appends; bLoad does not clear it first.
    ''' </summary>
    Public ReadOnly Property oPositions() As PPSOrderPositions
        Get
            If moPositions Is Nothing Then moPositions = New PPSOrderPositions
            Return moPositions
        End Get
    End Property
    ''' <summary>
    ''' Filled by bLoadStates from a tdPPSOrderStates row; it stays empty if no such row exists.
    ''' </summary>
    Public ReadOnly Property oStates() As Sys.Tools.DynamicObject
        Get
            If moStates Is Nothing Then moStates = New Sys.Tools.DynamicObject
            Return moStates
        End Get
    End Property

    ''' <summary>
    ''' Builds a new collection on each access, in OrderPosIndex order, of the orders named in
    ''' PPSSubOrderID by this order's positions. The inner join drops positions whose sub-order row
    ''' does not exist. With bOnlyKeepTogether set, only positions with KeepTogether = -1 count.
    ''' Each sub-order is loaded with its positions, and any whose bLoad fails is left out.
    ''' </summary>
    Default Public ReadOnly Property colSubOrders(ByVal oclientInfo As Data.ClientInfo, ByVal bOnlyKeepTogether As Boolean) As Tools.Collection
        Get
            Dim col As New Tools.Collection
            Dim oOrder As PPSOrder
            Dim rs As dorrador.Sys.Data.Recordset
            Dim sWhere As String = ""

            'check for Suborder
            sWhere = "tdPPSOrderPositions.PPSOrderID=" & oMember.lProp("PPSOrderID")
            If bOnlyKeepTogether Then
                sWhere += " and KeepTogether=-1"
            End If
            rs = Data.DataMethods.grsGetDBRecordset(oclientInfo, _
                                                    "PPSSubOrderID", _
                                                    "tdPPSOrderPositions  inner join tdPPSOrders on tdPPSOrderPositions.PPSSubOrderID = tdPPSOrders.PPSOrderID", _
                                                    sWhere, "", "OrderPosIndex")
            Do While Not rs.EOF
                oOrder = New PPSOrder
                If oOrder.bLoad(oclientInfo, rs("PPSSubOrderID").lValue) Then
                    col.Add(oOrder)
                End If
                rs.MoveNext()
            Loop

            Return col
        End Get
    End Property

    ''' <summary>
    ''' Returns the lowest State4/BaseComponentQuantity ratio over the root positions
    ''' (ParentPosID=0), despite the comment below.
    ''' </summary>
    Public Function cState4(ByVal oclientinfo As Data.clientinfo) As Decimal
        'finds the highest fulfillment of all root positions of an order
        Dim cState As Decimal
        Dim bFirst As Boolean = True

        Dim rs As Data.Recordset = Data.DataMethods.grsGetDBRecordset(oclientinfo, _
                                                                      "State4,BaseComponentQuantity", _
                                                                      "tdPPSOrderPositions INNER JOIN tdPPSOrderPosStates ON tdPPSOrderPosStates.PPSOrderPosID = tdPPSOrderPositions.PPSOrderPosID", _
                                                                      "PPSOrderID=" & oMember.lProp("PPSOrderID") & " AND ParentPosID=0")
        Do While Not rs.EOF
            ' Rows with zero base quantity are skipped so there is no division by zero. If every
            ' row is skipped, or none exist, the result is 0.
            If rs("BaseComponentQuantity").cValue <> 0 Then
                ' bFirst takes the first ratio as it is; after that a row replaces cState only
                ' when its ratio is lower. For example, State4 5 of 10 and 8 of 10 give 0.5.
                If bFirst = True Or cState > rs("State4").cValue / rs("BaseComponentQuantity").cValue Then
                    cState = rs("State4").cValue / rs("BaseComponentQuantity").cValue
                    bFirst = False
                End If
            End If
            rs.MoveNext()
        Loop

        cState4 = cState
    End Function

    ''' <summary>
    ''' Each shorter overload passes False for the flags it leaves out and ends in the five-argument
    ''' form.
    ''' </summary>
    Public Function bLoad(ByVal oclientinfo As Data.clientinfo, ByVal lPPSOrderID As Int32) As Boolean
        Return bLoad(oclientinfo, lPPSOrderID, False)
    End Function
    Public Function bLoad(ByVal oclientinfo As Data.clientinfo, ByVal lPPSOrderID As Int32, ByVal bOnlyHeader As Boolean) As Boolean
        Return bLoad(oclientinfo, lPPSOrderID, bOnlyHeader, False)
    End Function
    Public Function bLoad(ByVal oclientinfo As Data.clientinfo, ByVal lPPSOrderID As Int32, ByVal bOnlyHeader As Boolean, ByVal bWithStates As Boolean) As Boolean
        Return bLoad(oclientinfo, lPPSOrderID, bOnlyHeader, bWithStates, False)

    End Function
    ''' <summary>
    ''' Returns True only when the header, every root position and, if requested, the order states
    ''' all load. After a later failure, oMember and any positions already added stay filled. An
    ''' exception is logged and the function falls through to return False.
    ''' </summary>
    Public Function bLoad(ByVal oclientinfo As Data.clientinfo, ByVal lPPSOrderID As Int32, ByVal bOnlyHeader As Boolean, ByVal bWithStates As Boolean, ByVal bWithCostTimes As Boolean) As Boolean
        Try
            Dim rsMaster As Data.Recordset = Data.DataMethods.grsGetDBRecordset(oclientinfo, _
                    "*", "tdPPSOrders", "PPSOrderID=" & lPPSOrderID)

            If rsMaster.EOF Then
                oclientinfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oclientinfo, "Unbekannter Aufrag:") & lPPSOrderID)
                Return False
            End If



            ' Copies the header row into oMember; bLoadStates reads PPSOrderID from here, so this
            ' must happen before it.
            Data.DynamicObjectTools.gbInit(oMember, rsMaster)

            If Not bOnlyHeader Then
                ' Reads only root positions, sorted by PosIndex; the states and cost-time flags
                ' are passed on to PPSOrderPos.bLoad.
                Dim rsPositions As Data.Recordset = Data.DataMethods.grsGetDBRecordset( _
                    oclientinfo, "*", "tdPPSOrderPositions", "ParentPosID=0 and  PPSOrderID=" & lPPSOrderID, "", "PosIndex")
                Do While rsPositions.EOF = False
                    Dim oPos As PPSOrderPos = New PPSOrderPos
                    If oPos.bLoad(oclientinfo, rsPositions, bWithStates, bWithCostTimes) = False Then
                        bLoad = False
                        GoTo _Exit
                    End If

                    If oPositions.bAdd(oPos) = False Then
                        bLoad = False
                        GoTo _Exit
                    End If

                    rsPositions.MoveNext()
                Loop
            End If
            ' Runs even when bOnlyHeader is set, so a header-only load can still include the order
            ' states.
            If bWithStates Then
                If Me.bLoadStates(oclientinfo) = False Then
                    bLoad = False
                    GoTo _Exit
                End If
            End If

            Return True

        Catch ex As Exception
            oclientinfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oclientinfo, "unerwartetet Fehler beim Laden des Auftrags:") & ex.Message)
        End Try
' The jumps arrive here with False already set; the Catch path sets no value, so the default False
' is returned as well.
_Exit:
    End Function
    ''' <summary>
    ''' Writes back only oMember; positions and states are not saved here. A PPSOrderID of 0 is
    ''' refused.
    ''' </summary>
    Public Function bSave(ByVal oclientinfo As Data.clientinfo) As Boolean
        Try
            Dim sSql As String = ""
            Dim lPPSOrderID As Int32 = oMember.lProp("PPSOrderID")
            If lPPSOrderID = 0 Then
                oclientinfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oclientinfo, "Die Auftrag kann nicht eingefügt werden, da er nicht initialisiert wurde."))
                Return False
            End If

            'Save the Order
            Dim rs As Data.Recordset = Data.DataMethods.grsGetDBRecordset(oclientinfo, "*", "tdPPSOrders", "PPSOrderID=" & lPPSOrderID)
            Data.DynamicObjectTools.gbBuildUpdateExpression(oclientinfo, oMember, rs, "", sSql)
            ' An empty sSql skips both the update and the state action.
            If sSql <> "" Then
                If Data.DataMethods2.glDBUpdate(oclientinfo, "tdPPSOrders", sSql, "PPSOrderID=" & lPPSOrderID) = 0 Then
                    oclientinfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oclientinfo, "Der Auftrag konnte nicht gespeichert werden."))
                    Return False
                End If
                ' The state action runs after the header update is written. A False here therefore
                ' leaves the new values stored while the method reports failure.
                If rs("NextEnddate").dtValue <> oMember.dtProp("NextEnddate") Then
                    If Not PPSOrderStateFunctions.gbUpdateStateAction(oclientinfo, Me, EnumPPSOrderStatesAllowedActions.wfEnumPPSOrderStatesUpdateStartInPast) Then
                        oclientinfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oclientinfo, "Die Änderung des Endedatums kann nicht gespeichert werden."))
                        Return False
                    End If
                End If
            End If

            'Update differences to all suborders
            'Enddate and some other
            If rs("PlanningType").lValue <> oMember.lProp("PlanningType") Or rs("NextEnddate").dtValue <> oMember.dtProp("NextEnddate") Or _
                rs("PriorityID").lValue <> oMember.lProp("PriorityID") Then
                ' The check compares the old row with oMember, not sSql. Each keep-together
                ' sub-order gets this order's PlanningType, NextEnddate and PriorityID and is
                ' saved through this same method, so the change cascades further down. The first
                ' failed save stops the loop, and sub-orders saved before it keep their changes.
                For Each oSubOrder As PPSOrder In Me.colSubOrders(oclientinfo, True)
                    oSubOrder.oMember.Prop("PlanningType") = oMember.lProp("PlanningType")
                    oSubOrder.oMember.Prop("NextEnddate") = oMember.dtProp("NextEnddate")
                    oSubOrder.oMember.Prop("PriorityID") = oMember.lProp("PriorityID")

                    If oSubOrder.bSave(oclientinfo) = False Then
                        oclientinfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oclientinfo, "Fehler beim Änderung des Unterauftrages."))
                        Return False
                    End If

                Next

            End If

            Return True
        Catch ex As Exception
            oclientinfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oclientinfo, "Unerwarteter Fehler beim Speichern des Auftrags:") & ex.Message)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Takes PPSOrderID from oMember, so bLoad must run first.
    ''' </summary>
    Public Function bLoadStates(ByVal oclientinfo As Data.clientinfo) As Boolean
        Dim lPPSOrderID As Int32 = oMember.lProp("PPSOrderID")
        If lPPSOrderID = 0 Then
            oclientinfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oclientinfo, "Fehler beim Einlesen des Auftragsstatus. (Objekt wurde noch nicht geladen)"))
            Return False
        End If

        Dim rs As Data.Recordset = Data.DataMethods.grsGetDBRecordset(oclientinfo, "*", "tdPPSOrderStates", "PPSOrderID=" & lPPSOrderID)
        Return Me.bLoadStates(oclientinfo, rs)

    End Function
    ''' <summary>
    ''' Uses the given ID instead of oMember and does not reject 0.
    ''' </summary>
    Public Function bLoadStates(ByVal oclientinfo As Data.clientinfo, ByVal lPPSOrderID As Int32) As Boolean
        Dim rs As Data.Recordset = Data.DataMethods.grsGetDBRecordset(oclientinfo, "*", "tdPPSOrderStates", "PPSOrderID=" & lPPSOrderID)
        Return Me.bLoadStates(oclientinfo, rs)
    End Function
    Public Function bLoadStates(ByVal oclientinfo As Data.clientinfo, ByVal rs As Data.Recordset) As Boolean
        Try
            ' An order without a states row counts as success and leaves oStates unchanged.
            If rs.EOF Then
                Return True
            End If

            If Data.DynamicObjectTools.gbInit(oStates, rs) = False Then
                oclientinfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oclientinfo, "Fehler beim Einlesen des Auftragsstatus"))
                Return False
            End If
            Return True
        Catch ex As Exception
            oclientinfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oclientinfo, "unerwartetet Fehler beim Laden des Auftragsstatus:") & ex.Message)
        End Try
        Return False
    End Function

    Public Function lGetAddressID(ByVal oclientinfo As Data.ClientInfo) As Int32
        ' ladressID holds a sales order position ID until the final lookup.
        Dim ladressID As Int32 = oMember.lProp("SalesOrderPosID", 0)

        Dim lSubOrderID As Int32 = oMember.lProp("ParentPPSOrderID")
        ' Walks up the ParentPPSOrderID links until it finds an order with a sales order position
        ' or reaches parent 0; a missing parent row returns 0. For example, if this order has no
        ' position and its parent 7 has position 42, the loop stops at order 7.
        While ladressID = 0 AndAlso lSubOrderID <> 0
            Dim rsSubs As Data.Recordset
            rsSubs = Data.DataMethods.grsGetDBRecordset(oclientinfo, "ParentPPSOrderID, SalesOrderPosID", "tdPPSOrders", "PPSOrderID=" & lSubOrderID)
            If Not rsSubs.EOF Then
                lSubOrderID = rsSubs("ParentPPSOrderID").lValue
                ladressID = rsSubs("SalesOrderPosID").lValue
            Else
                lGetAddressID = 0
                Exit Function
            End If

        End While
        ' Looks up the AddressID of the sales order that owns that position, defaulting to 0 when
        ' none matches.
        lGetAddressID = Data.DataMethods.glGetDBValue(oclientinfo, "AddressID", "tdSalesOrders inner join tdSalesOrderPos on tdSalesOrders.OrderID = tdSalesOrderPos.OrderID", _
                                                      "OrderPosID=" & ladressID, 0)

    End Function


    ''' <summary>
    ''' gets the PPSOrderPos of the requested external process if one is defined
    ''' </summary>
    ''' <param name="oclientinfo">client information</param>
    ''' <returns>PPSOrderPos or nothing if none was found</returns>
    Public Function oGetExternal(ByVal oclientinfo As Sys.Data.ClientInfo) As PPSOrderPos
        Dim oExternal As New PPSOrderPos
        Dim lPPSOrderPosID As Integer

        ' Finds a position whose PPSSubOrderID is this order's ID, meaning a position in a parent
        ' order that points to this order, and whose external production type has
        ' IsExternalProduction = -1 and IsInformation = 0.
        lPPSOrderPosID = Sys.Data.DataMethods.glGetDBValue(oclientinfo, "PPSOrderPosID", _
                                                               "tdPPSOrderPositions inner join tdComponentPosExternalProductionTypes on tdComponentPosExternalProductionTypes.ExternalProductionTypeID = tdPPSOrderPositions.ExternalProduction", _
                                                               "PPSSubOrderID=" & oMember.lProp("PPSOrderID") & _
                                                               " and IsExternalProduction = -1 and IsInformation=0")
        ' Any nonzero ID counts as found, and the loaded position is returned; otherwise the
        ' result is Nothing.
        If lPPSOrderPosID Then
            oExternal.bLoad(oclientinfo, lPPSOrderPosID, False)

            Return oExternal

        End If

        Return Nothing
    End Function
End Class
