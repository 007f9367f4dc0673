''' <summary>
''' Groups the enumerations the PPS order code uses for reference fixing, print data and checks,
''' position types, calculation record types, position states, quantity reduction and keep-together
''' options.
''' </summary>
Public Class PPSEnums

    ''' <summary>
    ''' Standard and Fixed both have the value -1, so at run time they are one value; Changeable is
    ''' 0, Integrated is 1 and Unknown is 2.
    ''' </summary>
    Public Enum wfEnumPPSOrderReferenceIsFixed
        wfEnumPPSOrderReferenceIsFixedStandard = -1
        wfEnumPPSOrderReferenceIsFixedChangeable = 0
        wfEnumPPSOrderReferenceIsFixedIntegrated = 1
        wfEnumPPSOrderReferenceIsFixedFixed = -1
        wfEnumPPSOrderReferenceIsFixedUnknown = 2
    End Enum

    ''' <summary>
    ''' No values are given, so the members are numbered from 0 in the order they are declared.
    ''' </summary>
    Public Enum wfEnumPPSOrderPrintCreateData
        wfEnumPPSOrderPrintCreateDataAll
        wfEnumPPSOrderPrintCreateDataWorkprocesses
        wfEnumPPSOrderPrintCreateDataProducts
    End Enum
    ''' <summary>
    ''' Numbered implicitly from 0: CheckStatePrint 0, CheckState4 1, CheckNoState 2.
    ''' </summary>
    Public Enum wfEnumPPSOrderPrintCreateType
        wfEnumPPSOrderPrintCreateTypeCheckStatePrint
        wfEnumPPSOrderPrintCreateTypeCheckState4
        wfEnumPPSOrderPrintCreateTypeCheckNoState
    End Enum
    ''' <summary>
    ''' Several names share a value: Unknown and ppPPSOrderPosTypeAll are both 0, and WorkProcess,
    ''' Operation and Time are all 3. A stored 3 therefore cannot tell those three apart.
    ''' </summary>
    Public Enum wfEnumPPSOrderPosTypes
        wfPPSOrderPosTypeComponent = 1
        wfPPSOrderPosTypeProduct = 2
        wfPPSOrderPosTypeWorkProcess = 3
        wfPPSOrderPosTypeDocument = 4
        wfPPSOrderPosTypeUnknown = 0
        ppPPSOrderPosTypeAll = 0
        wfPPSOrderPosTypeOperation = 3
        wfPPSOrderPosTypeTime = 3
    End Enum

    ''' <summary>
    ''' Record types of tdPPSOrderCalculation rows.
    ''' </summary>
    Public Enum wfEnumRecordTypes
        ''' <summary>
        ''' Numbered from 1 to 6, with no member for 0.
        ''' </summary>
        wfRecordTypePplan = 1
        wfRecordTypeTPPlan = 2
        wfRecordTypeTPlan = 3
        wfRecordTypeTTPlan = 4
        wfRecordTypeProductPlan = 5
        wfRecordTypeComponentPlan = 6
    End Enum

    ''' <summary>
    ''' State type IDs of the position states State1 to State5.
    ''' </summary>
    Public Enum wfEnumPPSOrderPosStates
        wfPPSOrderPosStateConfirmed = 1
        wfPPSOrderPosStatePlanned = 2
        wfPPSOrderPosStateReleasedToProduction = 3
        wfPPSOrderPosStateConfirmedInProduction = 4
        wfPPSOrderPosStateInProductionFinishConfirmed = 5
    End Enum

    ''' <summary>
    ''' Values of tdComponentPos.ReferenceIsFixed that make a sub-order.
    ''' </summary>
    Public Enum wfEnumComponentPosReferenceIsFixed
        wfEnumComponentPosReferenceIsFixedYes = -1
        wfEnumComponentPosReferenceFixToChildComponent = 2
    End Enum

    ''' <summary>
    ''' 0 means the global setting applies.
    ''' </summary>
    Public Enum wfEnumPPSOrderPosReduceQuantityType
        wfEnumPPSOrderPosNoReduce = 1
        wfEnumPPSOrderPosReduceAvailable = 2
        wfEnumPPSOrderPosReduceAvailableStock = 3
    End Enum

    Public Enum wfEnumPPSOrderPosKeepTogetherType
        wfEnumPPSOrderPosKeepTogetherDefault = 0
        wfEnumPPSOrderPosDoKeepTogether = 1
        wfEnumPPSOrderPosDoNotKeepTogether = 2
    End Enum

End Class
