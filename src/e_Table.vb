''' <summary>
''' Named integer codes for two tables: StockType as 2 and Project as 3.
''' </summary>
Public Enum e_Table
    StockType = 2
    Project = 3
End Enum
