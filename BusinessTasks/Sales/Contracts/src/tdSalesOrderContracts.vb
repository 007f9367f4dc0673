''' <summary>Values of the columns of tdSalesOrderContracts.</summary>
Public Class tdSalesOrderContracts

    ''' <summary>PositionType: the period a contract position's quantity is priced for.</summary>
    Public Enum ePositionTypes
        eptDaily = 0
        eptWeekly = 1
        eptPerMonth = 2
        eptQuarterly = 3
        eptHalfYearly = 4
        eptAnnually = 5
    End Enum

End Class
