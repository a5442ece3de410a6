' Builds per-staff ordering tables for stock reports and sums small-unit material quantities from
' stock documents. The private routine fills three tables whose auto-increment column records each
' material group's, department's and material's position when sorted by code, then name. Each
' table name ends in the staff ID, so each staff member gets separate tables. The public function
' returns one row per product with its summed small-unit amount, for either one document or one
' batch.
Imports POSMySQL.POSControl
Imports MySql.Data.MySqlClient

Partial Class InventorySQL

#Region "Report Customization SQL"
    Private Shared Sub CreateMaterialOrderingTempTableForReport(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal staffID As Integer)
        Dim sSql As String

        'Detail
        sSql = "Drop Table If Exists StockReportMaterialGroupOrdering" & staffID & ";"
        dbUtil.sqlExecute(sSql, objCnn)

        sSql = "Create Table If Not Exists StockReportMaterialGroupOrdering" & staffID & " (MaterialGroupOrdering int NOT NULL Primary Key AUTO_INCREMENT, MaterialGroupID int NOT NULL); "
        dbUtil.sqlExecute(sSql, objCnn)

        ' The index on the ID column supports looking up a position by material group ID.
        sSql = "ALTER TABLE StockReportMaterialGroupOrdering" & staffID & " ADD INDEX  StockReportMaterialGroupOrdering" & staffID & "Index (MaterialGroupID);"
        dbUtil.sqlExecute(sSql, objCnn)

        ' The insert is processed in the select's order, so the auto-increment numbers the rows by
        ' code, then name. For example, codes A01, A02 and B01 get positions 1, 2 and 3.
        sSql = "Insert INTO StockReportMaterialGroupOrdering" & staffID & "(MaterialGroupID) Select MaterialGroupID From MaterialGroup Order by MaterialGroupCode, MaterialGroupName "
        dbUtil.sqlExecute(sSql, objCnn)

        'Detail
        sSql = "Drop Table If Exists StockReportMaterialDeptOrdering" & staffID & ";"
        dbUtil.sqlExecute(sSql, objCnn)

        sSql = "Create Table If Not Exists StockReportMaterialDeptOrdering" & staffID & " (MaterialDeptOrdering int NOT NULL Primary Key AUTO_INCREMENT, MaterialDeptID int NOT NULL); "
        dbUtil.sqlExecute(sSql, objCnn)

        sSql = "ALTER TABLE StockReportMaterialDeptOrdering" & staffID & " ADD INDEX  StockReportMaterialDeptOrdering" & staffID & "Index (MaterialDeptID);"
        dbUtil.sqlExecute(sSql, objCnn)

        sSql = "Insert INTO StockReportMaterialDeptOrdering" & staffID & "(MaterialDeptID) Select MaterialDeptID From MaterialDept Order by MaterialDeptCode, MaterialDeptName "
        dbUtil.sqlExecute(sSql, objCnn)

        'Detail
        sSql = "Drop Table If Exists StockReportMaterialOrdering" & staffID & ";"
        dbUtil.sqlExecute(sSql, objCnn)

        sSql = "Create Table If Not Exists StockReportMaterialOrdering" & staffID & " (MaterialOrdering int NOT NULL Primary Key AUTO_INCREMENT, MaterialID int NOT NULL); "
        dbUtil.sqlExecute(sSql, objCnn)

        sSql = "ALTER TABLE StockReportMaterialOrdering" & staffID & " ADD INDEX  StockFrontMaterialOrdering" & staffID & "Index (MaterialID);"
        dbUtil.sqlExecute(sSql, objCnn)

        sSql = "Insert INTO StockReportMaterialOrdering" & staffID & "(MaterialID) Select MaterialID From Materials Order by MaterialCode, MaterialName "
        dbUtil.sqlExecute(sSql, objCnn)
    End Sub

#End Region

#Region "Prepare Stock In/Out Document"

#End Region

    Public Shared Function GetSummaryMaterialSmallAmountInDocument(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal docID As Integer, ByVal docShopID As Integer, ByVal docTypeID As Integer, ByVal isFromDocumentBatch As Boolean, ByVal docStatus As String) As DataTable
        Dim sSql As String

        If isFromDocumentBatch = True Then
            ' In batch mode the detail rows are matched on both DocumentID and ShopID. The rows
            ' are filtered by document type and by the batch's ID and shop.
            sSql = "Select dd.ProductID as MaterialID, Sum(dd.UnitSmallAmount) as UnitSmallAmount From Document d, DocDetail dd Where d.DocumentID = dd.DocumentID AND d.ShopID = dd.ShopID AND d.DocumentTypeID = " & docTypeID & " AND  d.DocumentBatchID = " & docID & " AND d.DocumentBatchShopID = " & docShopID & " "
            ' docStatus is placed as-is inside IN (...), so it must already be a comma-separated
            ' list such as "2,4". An empty string adds no status filter.
            If docStatus <> "" Then sSql &= " AND d.DocumentStatus IN (" & docStatus & ") "
            sSql &= "Group By dd.ProductID "
        Else
            ' In single-document mode, docTypeID and docStatus are not used.
            sSql = "Select ProductID as MaterialID, Sum(UnitSmallAmount) as UnitSmallAmount From DocDetail Where DocumentID = " & docID & " AND ShopID = " & docShopID & " Group By ProductID "
        End If

        Return dbUtil.List(sSql, objCnn)

    End Function

End Class
