Imports dorrador.Sys.Data
Imports dorrador.Sys.Tools

Namespace Global.dorrador.BusinessTasks.Calculation.Calculation

    ''' <summary>
    ''' One line of a calculation scheme (tdCalculationSchemePositions). After
    ''' CalculationDefinition.gbCalculate, oMembers holds the line's columns and its value as
    ''' "Quantity" &amp; the calculated quantity.
    ''' </summary>
    Public Class CalculationPos
        Public oMembers As New DynamicObject
    End Class

    ''' <summary>
    ''' A calculation scheme version, evaluated over the costs of a production order
    ''' (tdPPSOrderCalculation): each line sums the costs (rate CostValue times Quantity) of its cost
    ''' type (all costs for cost type 0), planned costs or, with the journal, the booked ones.
    ''' </summary>
    Public Class CalculationDefinition

        Public oPositions As New List(Of CalculationPos)
        Public lPPSOrderID As Integer

        ''' <summary>
        ''' Loads the lines of scheme lSchemeID, version lVersionID.
        ''' </summary>
        Public Function gbLoad(ByVal oClientInfo As ClientInfo, ByVal lSchemeID As Integer, ByVal lVersionID As Integer) As Boolean
            Dim rs As Recordset
            Dim oPos As CalculationPos

            oPositions = New List(Of CalculationPos)
            rs = BTDataAccess.grsQuery(oClientInfo, "SELECT * FROM tdCalculationSchemePositions WHERE SchemeID=@p0 AND VersionID=@p1 ORDER BY PosIndex", lSchemeID, lVersionID)
            Do While Not rs.EOF
                oPos = New CalculationPos
                DynamicObjectTools.gbInit(oPos.oMembers, rs)
                oPositions.Add(oPos)
                rs.MoveNext()
            Loop
            Return True
        End Function

        ''' <summary>
        ''' Computes every line for cQuantity. lUseJournal -1 takes the booked (journal) costs,
        ''' otherwise the planned ones.
        ''' </summary>
        Public Function gbCalculate(ByVal oClientInfo As ClientInfo, ByVal cQuantity As Decimal, ByVal lUseJournal As Integer) As Boolean
            Dim cValue As Decimal

            For Each oPos As CalculationPos In oPositions
                cValue = BTDataAccess.gcScalarDec(oClientInfo, "SELECT SUM(CostValue * Quantity) FROM tdPPSOrderCalculation WHERE PPSOrderID=@p0 AND ((@p1 = -1 AND PPSJournalID > 0) OR (@p1 <> -1 AND PPSJournalID = 0)) AND (@p2 = 0 OR CostTypeID=@p2)",
                                                  lPPSOrderID, lUseJournal, oPos.oMembers.lProp("CostTypeID", 0))
                oPos.oMembers.set_Prop("Quantity" & cQuantity, cValue)
            Next
            Return True
        End Function

    End Class

    Public Class CalculationMethods

        ''' <summary>
        ''' Makes the calculation work on the costs of production order lPPSOrderID.
        ''' </summary>
        Public Shared Function gbInitPPSOrder(ByVal oClientInfo As ClientInfo, ByVal oCalc As CalculationDefinition, ByVal lPPSOrderID As Integer) As Boolean
            oCalc.lPPSOrderID = lPPSOrderID
            Return True
        End Function

    End Class

End Namespace
