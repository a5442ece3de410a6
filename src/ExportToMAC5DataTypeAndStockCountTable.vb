' Two enumerations with no logic attached: one names the document kinds handled by the export to
' MAC5, and one names the stock count tables (daily, weekly, monthly, PO).
Imports pRoMiSeProgramProperty.ProgramPropertyFunction
Imports pRoMiSeUtil
Public Enum ExportToMAC5DataType
    TransferDocument
    SaleDocument
    RODocumentAtBranch
    RODocument
    FranchiseTransferDocument
    FranchiseRequestDocument
    RequestDocument
    RequestFromCFDocument
    ReceiveDocument
    ReceiveDirect
    CombineSaleAndFranchiseTransfer
End Enum
Friend Enum StockCountTable
    DailyStock
    WeeklyStock
    MonthlyStock
    POStock
End Enum
