Namespace Global.dorrador.BusinessTasks.Stock.StockMovement

    Public Module PublicEnums

        ''' <summary>
        ''' How a stock session position is booked: normal positions are booked by themselves,
        ''' dependent positions belong to a document of another module (a production order).
        ''' </summary>
        Public Enum wfEnumStockProcessModes
            wfProcessModeNormal = 0
            wfStockProcessDependent = 1
        End Enum

    End Module

End Namespace
