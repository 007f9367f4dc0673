Public Class PPSEnums

    ''' <summary>
    ''' The values are set explicitly, so stored numbers keep their meaning if members are
    ''' reordered.
    ''' </summary>
    Public Enum wfEnumPPSOrderReferenceIsFixed
        wfEnumPPSOrderReferenceIsFixedStandard = -1
        wfEnumPPSOrderReferenceIsFixedChangeable = 0
        wfEnumPPSOrderReferenceIsFixedIntegrated = 1
    End Enum

    Public Enum wfEnumPPSOrderPrintCreateData
        wfEnumPPSOrderPrintCreateDataAll
        wfEnumPPSOrderPrintCreateDataWorkprocesses
        wfEnumPPSOrderPrintCreateDataProducts
    End Enum
    Public Enum wfEnumPPSOrderPrintCreateType
        wfEnumPPSOrderPrintCreateTypeCheckStatePrint
        wfEnumPPSOrderPrintCreateTypeCheckState4
        wfEnumPPSOrderPrintCreateTypeCheckNoState
    End Enum
    ''' <summary>
    ''' Position types start at 1, so 0 matches no type.
    ''' </summary>
    Public Enum wfEnumPPSOrderPosTypes
        wfPPSOrderPosTypeComponent = 1
        wfPPSOrderPosTypeProduct = 2
        wfPPSOrderPosTypeWorkProcess = 3
        wfPPSOrderPosTypeDocument = 4
    End Enum

End Class
