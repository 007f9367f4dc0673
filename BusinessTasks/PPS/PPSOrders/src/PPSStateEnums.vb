''' <summary>
''' State type IDs of the production order states (tdPPSStateTypes).
''' </summary>
Public Enum wfEnumPPSStates
    wfPPSStateTypeCreated = 1
    wfPPSStateTypeInPlanning = 2
End Enum

''' <summary>
''' State IDs whose state actions (tdPPSStateActions) are run again when the order changes.
''' </summary>
Public Enum EnumPPSOrderStatesAllowedActions
    wfEnumPPSOrderStatesUpdateStartInPast = 4
End Enum

''' <summary>
''' Values of the PPS property ProductUseProcurementTimeType.
''' </summary>
Public Class XMLEnums
    Public Enum wfEnumProductUseProcurementTimeType
        wfProductUseProcurementTimePPSDefault = 0
        wfProductUseProcurementTimeNegWhenBlocking = 1
        wfProductUseProcurementTimeBlocking = 2
        wfProductUseProcurementTimeNone = 3
    End Enum
End Class
