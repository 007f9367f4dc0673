Imports dorrador.Sys.Data

Namespace Global.dorrador.BusinessTasks.Base.ProductUnits

    ''' <summary>
    ''' Unit conversion of a product. Stock and planning quantities are kept in the product's
    ''' base unit (tdProducts.BaseUnit); one unit of tdProductUnits.Unit holds UnitConversion base
    ''' units. A unit without a tdProductUnits row counts as the base unit (conversion 1).
    ''' </summary>
    Public Module ProductUnit

        ''' <summary>
        ''' Converts cQuantity given in sUnit into the base unit. A conversion passed in
        ''' (cConversion other than 0) is used as is; otherwise it is looked up. The base unit,
        ''' the conversion used and the base decimals are handed back.
        ''' </summary>
        Public Function gbConvertToBaseUnit(ByVal oClientInfo As ClientInfo, ByVal cQuantity As Decimal, ByVal sUnit As String, ByVal lProductID As Integer, ByRef cBaseQuantity As Decimal,
                                            Optional ByRef sBaseUnit As String = "", Optional ByRef cConversion As Decimal = 0, Optional ByRef lDecimals As Integer = -1) As Boolean
            Dim lUnitDecimals As Integer

            If Not mbGetUnitInfo(oClientInfo, lProductID, sUnit, sBaseUnit, lDecimals, cConversion, lUnitDecimals) Then
                cBaseQuantity = cQuantity
                Return False
            End If
            cBaseQuantity = cQuantity * cConversion
            Return True
        End Function

        ''' <summary>
        ''' Converts cBaseQuantity (in the base unit) into sTargetUnit. A conversion passed in is
        ''' used as is; an empty target unit means the base unit.
        ''' </summary>
        Public Function gbConvertToTargetUnit(ByVal oClientInfo As ClientInfo, ByVal cBaseQuantity As Decimal, ByVal sTargetUnit As String, ByVal lProductID As Integer, ByRef cQuantity As Decimal,
                                              Optional ByVal sBaseUnit As String = "", Optional ByVal cConversion As Decimal = 0, Optional ByRef lDecimals As Integer = -1) As Boolean
            Dim lUnitDecimals As Integer

            If Not mbGetUnitInfo(oClientInfo, lProductID, sTargetUnit, sBaseUnit, lDecimals, cConversion, lUnitDecimals) Or cConversion = 0 Then
                cQuantity = cBaseQuantity
                Return False
            End If
            cQuantity = cBaseQuantity / cConversion
            Return True
        End Function

        ''' <summary>
        ''' Converts cQuantity given in sFromUnit into sToUnit (over the base unit; an empty target
        ''' means the base unit). The base unit is handed back in sBaseUnit.
        ''' </summary>
        Public Function gbConvertUnitToUnit(ByVal oClientInfo As ClientInfo, ByVal cQuantity As Decimal, ByVal sFromUnit As String, ByVal lProductID As Integer, ByRef cResult As Decimal,
                                            Optional ByRef sBaseUnit As String = "", Optional ByVal sToUnit As String = "") As Boolean
            Dim cBaseQuantity As Decimal
            Dim bFrom As Boolean = gbConvertToBaseUnit(oClientInfo, cQuantity, sFromUnit, lProductID, cBaseQuantity, sBaseUnit)
            Dim bTo As Boolean = gbConvertToTargetUnit(oClientInfo, cBaseQuantity, sToUnit, lProductID, cResult, sBaseUnit)
            Return bFrom And bTo
        End Function

        ''' <summary>
        ''' The quantity with the decimals of the unit, followed by the unit, e.g. "12,50 kg".
        ''' </summary>
        Public Function gsFormatUnit(ByVal oClientInfo As ClientInfo, ByVal lProductID As Integer, ByVal sUnit As String, ByVal cQuantity As Decimal,
                                     Optional ByVal lDecimals As Integer = -1, Optional ByVal sBaseUnit As String = "") As String
            Dim lBaseDecimals As Integer
            Dim cConversion As Decimal
            Dim lUnitDecimals As Integer

            mbGetUnitInfo(oClientInfo, lProductID, sUnit, sBaseUnit, lBaseDecimals, cConversion, lUnitDecimals)
            If lDecimals < 0 Then lDecimals = lUnitDecimals
            If sUnit = "" Then sUnit = sBaseUnit
            Return (cQuantity.ToString("N" & lDecimals) & " " & sUnit).Trim()
        End Function

        ''' <summary>
        ''' Base unit and decimals of the product, conversion and decimals of sUnit. A conversion
        ''' other than 0 passed in is kept. False when the product does not exist.
        ''' </summary>
        Private Function mbGetUnitInfo(ByVal oClientInfo As ClientInfo, ByVal lProductID As Integer, ByVal sUnit As String, ByRef sBaseUnit As String, ByRef lBaseDecimals As Integer, ByRef cConversion As Decimal, ByRef lUnitDecimals As Integer) As Boolean
            Dim rs As Recordset

            rs = BTDataAccess.grsQuery(oClientInfo, "SELECT BaseUnit, BaseDecimals FROM tdProducts WHERE ProductID=@p0", lProductID)
            If rs.EOF Then
                If cConversion = 0 Then cConversion = 1
                Return False
            End If
            sBaseUnit = rs("BaseUnit").sValue
            lBaseDecimals = rs("BaseDecimals").lValue
            lUnitDecimals = lBaseDecimals
            If sUnit = "" Or String.Equals(sUnit, sBaseUnit, StringComparison.OrdinalIgnoreCase) Then
                If cConversion = 0 Then cConversion = 1
                Return True
            End If
            rs = BTDataAccess.grsQuery(oClientInfo, "SELECT UnitConversion, UnitDecimals FROM tdProductUnits WHERE ProductID=@p0 AND Unit=@p1", lProductID, sUnit)
            If rs.EOF Then
                If cConversion = 0 Then cConversion = 1
                Return True
            End If
            If cConversion = 0 Then cConversion = rs("UnitConversion").cValue
            If cConversion = 0 Then cConversion = 1
            lUnitDecimals = rs("UnitDecimals").lValue
            Return True
        End Function

    End Module

End Namespace
