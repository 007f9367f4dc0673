''' <summary>Which stock lines the valuation list shows (cboShowZeroStock).</summary>
Public Enum wfEnumShowZeroStock
    wfShowAllStock = 0
    wfShowNoZeroStockLines = 1
    wfShowOnlyPositiveStock = 2
End Enum
