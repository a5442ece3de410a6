Imports System.Text
Imports MySql.Data.MySqlClient
Imports pRoMiSeUtil.pRoMiSeUtil
Imports POSMySQL.POSControl
Imports POSDBSQLFront

''' <summary>
''' Builds and runs MySQL statements through CDBUtil to check imported invoice references, resolve
''' external material codes to system materials and units, and collect document headers, document
''' details and summed sale quantities for export to MAC5. Both export methods follow the same
''' order: drop and recreate working tables whose names end with reportID, fill them with INSERT ...
''' SELECT, read the results, then drop the tables again. Two calls with the same reportID on the
''' same database therefore use the same table names. String inputs pass through
''' ReplaceSuitableStringForSQL, but searchDocType, startDate and endDate are pasted into the SQL as
''' given. Callers must therefore pass a comma-separated ID list and dates already in SQL literal
''' form.
''' </summary>
Friend Class ExportImportMAC5SQL
    ''' <summary>
    ''' Returns True when at least one Document row has this InvoiceRef, DocumentStatus 2 and a
    ''' DocumentDate equal to docDate as rendered by FormatDateForMySQL. It returns False otherwise.
    ''' </summary>
    Public Shared Function IsInvoiceRefExist(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal invoiceRef As String, _
                                      ByVal docType As Integer, ByVal docDate As Date) As Boolean
        Dim dtCheck As DataTable
        Dim strSql As String

        ' Both the status and the date are compared by equality, so a matching InvoiceRef with any
        ' other status or any other date does not count.
        strSql = "Select DocumentID, ShopID From Document Where InvoiceRef = '" & ReplaceSuitableStringForSQL(invoiceRef) & "'" & " AND DocumentStatus = " & _
            2 & " AND  DocumentDate = " & FormatDateForMySQL(docDate)
        dtCheck = dbUtil.List(strSql, objCnn)

        ' One matching row or several duplicates give the same result; the selected columns are
        ' never read.
        If dtCheck.Rows.Count = 0 Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Resolves a code coming from MAC5 to system material and unit data. If the code is listed in
    ''' the mapping table, the mapping tables are used; otherwise the code is treated as a system
    ''' MaterialCode. Returns an empty table when neither path finds a non-deleted material and
    ''' ratio.
    ''' </summary>
    Public Shared Function SearchMaterialAndUnitDataFromMappingTable(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal mac5MaterialCode As String) As DataTable
        Dim dtCheck, dtResult As DataTable
        Dim strSql As String

        ' This probe only decides which of the two queries below runs. Its MaterialID is not
        ' reused.
        strSql = "Select MaterialID From MaterialMappingForImportExportData Where MaterialCodeMapping ='" & ReplaceSuitableStringForSQL(mac5MaterialCode) & "' "
        dtCheck = dbUtil.List(strSql, objCnn)

        If dtCheck.Rows.Count = 0 Then
            ' System-code path: the large units come from MaterialUnitForImportExportData for the
            ' material whose own MaterialCode equals the input. Deleted materials and deleted
            ' ratios are excluded.
            strSql = " Select m.MaterialID, m.MaterialCode, m.MaterialName, m.UnitSmallID, us.UnitSmallName, ur.UnitLargeRatio, ur.UnitSmallRatio, " & _
                 " mu.UnitlargeID, ul.UnitLargeName" & _
                 " From MaterialUnitForImportExportData mu ,Materials m, UnitSmall us, UnitRatio ur, UnitLarge ul" & _
                 " Where us.UnitSmallID = ur.UnitSmallID" & _
                 " And ur.UnitLargeID = mu.UnitLargeID and mu.UnitLargeID = ul.UnitLargeID" & _
                 " AND  mu.MaterialID = m.MaterialID and m.MaterialCode ='" & ReplaceSuitableStringForSQL(mac5MaterialCode) & "'" & _
                 " AND  m.Deleted=0 and ur.Deleted=0 "
        Else
            ' Mapping path: MaterialMappingForImportExportData (alias mu) supplies MaterialID and
            ' UnitLargeID for the mapped code. A row must also exist in
            ' MaterialUnitMappingForImportExportData with the same code and large unit, or nothing
            ' is returned.
            strSql = " Select m.MaterialID, m.MaterialCode, m.MaterialName, m.UnitSmallID, us.UnitSmallName,ur.UnitLargeRatio, " & _
                " ur.UnitSmallRatio, mu.UnitlargeID, ul.UnitLargeName " & _
                " From MaterialUnitMappingForImportExportData mm, MaterialMappingForImportExportdata mu ,Materials m, " & _
                " UnitSmall us, UnitRatio ur, unitlarge ul " & _
                " Where us.UnitSmallID = ur.UnitSmallID" & _
                " And ur.UnitLargeID = mu.UnitLargeID and mu.UnitLargeID = ul.UnitLargeID" & _
                " AND  m.Deleted=0 and ur.Deleted =0 and mu.MaterialID = m.MaterialID" & _
                " AND  mm.MaterialCodeMapping = mu.MaterialCodeMapping" & _
                " AND mm.UnitLargeID = mu.UnitLargeID" & _
                " AND  mu.MaterialCodeMapping='" & ReplaceSuitableStringForSQL(mac5MaterialCode) & "' "
        End If
        ' Both branches return the same column list, so callers can read the result without
        ' knowing which path matched.
        dtResult = dbUtil.List(strSql, objCnn)

        Return dtResult
    End Function

    ''' <summary>
    ''' Returns one row per exported document header and fills dtDocDetail with the matching detail
    ''' lines. Steps: optional batch filter table, document working table, header query, detail
    ''' query, and cleanup. Both queries read the working table, so the drop must come after both.
    ''' </summary>
    Public Shared Function GetDataForExportToMAC5(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
        ByVal searchDocType As String, ByVal startDate As String, ByVal endDate As String, _
        ByVal docBatchID() As Integer, ByVal docBatchShopID() As Integer, _
        ByVal shopID As Integer, ByVal exportType As ExportToMAC5DataType, ByVal reportID As String, _
        ByRef dtDocDetail As DataTable) As DataTable
        Dim dt As DataTable
        Dim strSql As String
        Dim strJoinTableForExportBatch As String = ""
        Dim useBatchIDToGetData As Boolean
        ' ProductLevelID 1 separates the sale and receive exports (level equal to 1) from the
        ' transfer export (level not 1) in the filters below.
        Const specialProductLevelID As Integer = 1
        Dim temCol As String
        Dim temCon As String
        'Combine to string for SQL statement
        Dim strDocBatchID As New StringBuilder
        Dim endSearchData As Boolean
        Dim j As Integer

        'Check whether data is searched by document batch
        Select Case exportType
            ' Batch filtering applies only to these three types, and only when at least one batch
            ' ID was supplied. With an empty array, the date range is used instead.
            Case ExportToMAC5DataType.SaleDocument, ExportToMAC5DataType.FranchiseTransferDocument, ExportToMAC5DataType.CombineSaleAndFranchiseTransfer
                If docBatchID.Length > 0 Then
                    useBatchIDToGetData = True
                Else
                    useBatchIDToGetData = False
                End If
            ' Transfer and receive exports are always filtered by date, even if batch IDs are
            ' passed.
            Case ExportToMAC5DataType.TransferDocument, ExportToMAC5DataType.ReceiveDocument
                useBatchIDToGetData = False
            Case Else
                useBatchIDToGetData = False
        End Select

        ' In batch mode the batch list replaces the date range, which is why startDate and endDate
        ' are cleared at the end of this block.
        If useBatchIDToGetData Then
            'Create temp table to keep all document batches for this report
            strSql = "Drop Table If Exists ExportDocToMAC4BatchData" & reportID & ";"
            ' The table is dropped first so rows left from an earlier run with the same reportID
            ' cannot join into this export.
            dbUtil.sqlExecute(strSql, objCnn)

            strSql = "Create Table If Not Exists ExportDocToMAC4BatchData" & reportID & _
                " (DocumentBatchID int NOT NULL, DocumentBatchShopID int NOT NULL); "
            dbUtil.sqlExecute(strSql, objCnn)

            ' The index covers the two columns used by the INNER JOIN to Document below.
            strSql = "ALTER TABLE ExportDocToMAC4BatchData" & reportID & " ADD INDEX DocumentBatchIndex (DocumentBatchID, DocumentBatchShopID);"
            dbUtil.sqlExecute(strSql, objCnn)

            'Insert all document batch to temp table
            strDocBatchID = New StringBuilder
            ' j runs one past the last index so the final partial chunk is flushed. Rows are sent
            ' in multi-row inserts of at most 2000. For example, 4500 IDs flush indices 0–1999 at
            ' j=2000, 2000–3999 at j=4000, and 4000–4499 at j=4500, then the loop exits.
            For j = 0 To docBatchID.Length
                If j = 0 Then
                    endSearchData = False
                Else
                    ' The flush happens before the current index is appended, so each chunk holds
                    ' j-2000 to j-1. When Length is a multiple of 2000, both conditions are true
                    ' at the last j, and there is still only one flush.
                    If j Mod 2000 = 0 Then
                        endSearchData = True
                    ElseIf j = docBatchID.Length Then
                        endSearchData = True
                    Else
                        endSearchData = False
                    End If
                End If

                If endSearchData Then
                    strSql = strDocBatchID.ToString

                    ' The builder can be empty only at j=0. Otherwise, Mid drops the trailing ", "
                    ' left by the last appended tuple.
                    If strSql <> "" Then
                        'insert data into temp table
                        strSql = "Insert INTO ExportDocToMAC4BatchData" & reportID & "(DocumentBatchID, DocumentBatchShopID) VALUES " & _
                        Mid(strSql, 1, Len(strSql) - 2)
                        dbUtil.sqlExecute(strSql, objCnn)
                    End If

                    strDocBatchID = New StringBuilder
                End If

                ' Leaves the loop before docBatchID(j) would be read one past the end.
                If j = docBatchID.Length Then
                    Exit For
                End If

                'Get Data
                strDocBatchID.Append("(" & docBatchID(j) & ", " & docBatchShopID(j) & "), ")
            Next

            ' The INNER JOIN keeps only documents whose batch ID and batch shop pair is in the
            ' batch table.
            strJoinTableForExportBatch = " INNER JOIN ExportDocToMAC4BatchData" & reportID & " db ON d.DocumentBatchID = db.DocumentBatchID AND d.DocumentBatchShopID = db.DocumentBatchShopID "
            startDate = ""
            endDate = ""
        Else
            strJoinTableForExportBatch = ""
        End If

        'Insert all document type to SqlTable
        strSql = "Drop Table If Exists ExportDocToMAC4" & reportID & ";"
        ' The table is dropped first for the same reason as the batch table. Both branches below
        ' insert the same 20 columns in the same order.
        dbUtil.sqlExecute(strSql, objCnn)

        strSql = "Create Table If Not Exists ExportDocToMAC4" & reportID & _
            " (DocumentID int NOT NULL ,ShopID int NOT NULL, DocumentTypeName varchar(100), DocumentTypeHeader varchar(10), " & _
            " DocumentYear int NOT NULL, DocumentMonth tinyint NOT NULL, DocumentNumber int NOt NULL, DocumentTypeID int NOT NULL, " & _
            " DocumentDate datetime, ReferFromDocumentDate datetime, DocumentStatus tinyint NOT NULL, ProductLevelID int NOT NULL, " & _
            " ProductLevelCode varchar(50) NULL, ProductLevelName varchar(100) NULL, ToInvID int NOT NULL, " & _
            " Remark varchar(255), InvoiceRef varchar(100), VendorID int NOT NULL, VendorGroupID int NOT NULL, VendorShopID int NOT NULL); "
        dbUtil.sqlExecute(strSql, objCnn)

        ' Franchise transfers store ToInvID in the ProductLevelID column, so the header query
        ' matches CompanyProfile by the destination level. DocumentDate is taken from the
        ' referenced document when DocumentIDRef > 0. If that referenced row is missing or not in
        ' status 4, the LEFT JOIN yields NULL and the stored DocumentDate becomes NULL.
        If exportType = ExportToMAC5DataType.FranchiseTransferDocument Then
            strSql = "Insert INTO ExportDocToMAC4" & reportID & _
                "(DocumentID ,ShopID, DocumentTypeName, DocumentTypeHeader, " & _
                " DocumentYear, DocumentMonth, DocumentNumber, DocumentTypeID, DocumentDate, ReferFromDocumentDate, DocumentStatus, " & _
                " ProductLevelID, ProductLevelCode, ProductLevelName, ToInvID, Remark, InvoiceRef, VendorID, VendorGroupID, VendorShopID) " & _
                "Select d.DocumentID, d.ShopID, dt.DocumentTypeName, dt.DocumentTypeHeader, d.DocumentYear, d.DocumentMonth, " & _
                " d.DocumentNumber, d.DocumentTypeID, If (d.DocumentIDRef>0, d1.DocumentDate, d.DocumentDate) as DocumentDate, " & _
                " d1.DocumentDate, d.DocumentStatus, d.ToInvID, " & _
                " pl.ProductLevelCode, pl.ProductLevelName, " & _
                " d.ToInvID, d.Remark, d.InvoiceRef, d.VendorID, d.VendorGroupID, d.VendorShopID" & _
                " From Document d " & strJoinTableForExportBatch & _
                "INNER JOIN ProductLevel pl ON d.ToInvID = pl.ProductLevelID " & _
                " LEFT OUTER JOIN DocumentType dt ON d.DocumentTypeID = dt.DocumentTypeID AND " & _
                " d.ShopID = dt.ShopID AND dt.LangID = 1 AND dt.ComputerID = 0 " & _
                " LEFT OUTER JOIN Document d1 ON d1.DocumentID = d.DocumentIDRef AND d1.ShopID = d.DocIDRefShopID AND " & _
                " d1.DocumentStatus = " & 4 & _
                " Where d.DocumentTypeID IN (" & searchDocType & ") AND pl.FranchiseType = 1 AND " & _
                " d.DocumentStatus = " & 2 & " "

            ' The date range tests the document's own DocumentDate, not the substituted date
            ' stored in the working table.
            If startDate <> "" Then
                strSql &= " AND d.DocumentDate >= " & startDate & " "
            End If
            If endDate <> "" Then
                strSql &= " AND d.DocumentDate <= " & endDate & " "
            End If
        Else
            ' Transfers record and join the destination level (ToInvID); every other type uses the
            ' document's own ProductLevelID for both.
            If exportType = ExportToMAC5DataType.TransferDocument Then
                temCol = "d.ToInvID"
                temCon = "d.ToInvID = pl.ProductLevelID"
            Else
                temCol = " d.ProductLevelID"
                temCon = "d.ProductLevelID = pl.ProductLevelID"
            End If
            strSql = "Insert INTO ExportDocToMAC4" & reportID & _
                "(DocumentID ,ShopID, DocumentTypeName, DocumentTypeHeader, " & _
                " DocumentYear, DocumentMonth, DocumentNumber, DocumentTypeID, DocumentDate, ReferFromDocumentDate, DocumentStatus, " & _
                " ProductLevelID, ProductLevelCode, ProductLevelName, ToInvID, Remark, InvoiceRef, VendorID, VendorGroupID, VendorShopID) " & _
                "Select d.DocumentID, d.ShopID, dt.DocumentTypeName, dt.DocumentTypeHeader, d.DocumentYear, d.DocumentMonth, " & _
                " d.DocumentNumber, d.DocumentTypeID, d.DocumentDate, NULL, d.DocumentStatus, " & temCol & ", " & _
                " pl.ProductLevelCode, pl.ProductLevelName, " & _
                " d.ToInvID, d.Remark, d.InvoiceRef, d.VendorID, d.VendorGroupID, d.VendorShopID" & _
                " From Document d " & strJoinTableForExportBatch & _
                "INNER JOIN ProductLevel pl ON " & temCon & _
                "  LEFT OUTER JOIN DocumentType dt ON d.DocumentTypeID = dt.DocumentTypeID AND " & _
                " d.ShopID = dt.ShopID AND dt.LangID = 1 AND dt.ComputerID = 0 " & _
                "Where d.DocumentTypeID IN (" & searchDocType & ") "

            If startDate <> "" Then
                strSql &= " AND d.DocumentDate >= " & startDate & " "
            End If
            If endDate <> "" Then
                strSql &= " AND d.DocumentDate <= " & endDate & " "
            End If

            ' Sale: own level 1, non-franchise, status 2. Receive: own level 1, status 2, any
            ' franchise type. Transfer: source level not 1, non-franchise destination, status 2.
            ' Combined: destination ToInvID 1, franchise level, statuses 2, 4 or 3. Any other type
            ' adds no extra condition.
            Select Case exportType
                Case ExportToMAC5DataType.SaleDocument
                    strSql &= " AND pl.FranchiseType = 0 AND d.ProductLevelID = " & specialProductLevelID & " AND " & _
                        " d.DocumentStatus = " & 2 & " "
                Case ExportToMAC5DataType.ReceiveDocument
                    strSql &= " AND d.ProductLevelID = " & specialProductLevelID & " AND " & _
                        " d.DocumentStatus = " & 2 & " "
                Case ExportToMAC5DataType.TransferDocument
                    strSql &= " AND pl.FranchiseType = 0 AND d.ProductLevelID <> " & specialProductLevelID & " AND " & _
                        " d.DocumentStatus = " & 2 & " "
                Case ExportToMAC5DataType.CombineSaleAndFranchiseTransfer
                    strSql &= " AND pl.FranchiseType = 1 AND d.ToInvID = " & specialProductLevelID & " AND " & _
                        " d.DocumentStatus IN (" & 2 & ", " & _
                        4 & "," & 3 & ") "
            End Select
        End If
        ' The same statement runs for every type; only its text differs by branch.
        dbUtil.sqlExecute(strSql, objCnn)

        'Search All document values
        strSql = "Select d.*, c.AccountingCode, v.VendorCode, v.VendorName From ExportDocToMAC4" & reportID & " d " & _
            "INNER JOIN CompanyProfile c ON " & _
            " d.ProductLevelID = c.CompanyID" & _
            " LEFT OUTER JOIN Vendors v ON " & _
            " d.VendorID = v.VendorID " & _
            "Order by d.DocumentDate, d.ShopID, d.DocumentID "
        ' The INNER JOIN to CompanyProfile drops documents whose ProductLevelID has no company
        ' row. The LEFT JOIN keeps documents without a vendor, leaving VendorCode and VendorName
        ' NULL.
        dt = dbUtil.List(strSql, objCnn)

        'Search All material for document detail to export into MAC5
        'Because Code and unit is defined as Mapping code or system code, so we use two-table search
        strSql = "Select d.DocumentID, d.ShopID, cp.CompanyID, m.MaterialCode, " & _
            " If (ISNULL(m.storeCode), cp.AccountingCode, m.StoreCode) as StoreCode, dd.UnitSmallAmount, " & _
            " dd.ProductNetPrice, dd.ProductUnit, mie.UnitLargeID, us.UnitSmallName, ur.UnitSmallRatio, " & _
            " ur.UnitLargeRatio, mie.UnitName as UnitLargeName, dd.ProductPriceperUnit, dd.ProductAmount, dd.ProductTax, dd.ProductDiscount" & _
            " From ExportDocToMAC4" & reportID & " d, DocDetail dd, Materials m, MaterialUnitForImportExportData mie, " & _
            " MaterialDept md ,MaterialGroup mg, UnitSmall us, UnitLarge ul,UnitRatio ur,CompanyProfile cp " & _
            " Where dd.DocumentID = d.DocumentID AND dd.ShopID = d.ShopID AND m.MaterialDeptID = md.MaterialDeptID AND " & _
            "  md.MaterialGroupID = mg.MaterialGroupID AND m.Deleted = 0 AND md.Deleted = 0 AND mg.Deleted = 0 AND " & _
            "  mg.MaterialLevelID = cp.CompanyID AND dd.ProductID = m.MaterialID AND m.MaterialID = mie.MaterialID AND " & _
            " us.UnitSmallID = dd.ProductUnit AND ul.UnitLargeID = mie.UnitLargeID AND ur.UnitSmallID = us.UnitSmallID AND " & _
            " ul.UnitLargeID = ur.UnitLargeID "
        ' First half of the union: lines for materials exported under their system MaterialCode,
        ' with large units from MaterialUnitForImportExportData. StoreCode falls back to the
        ' company AccountingCode when the material has none. Sale exports keep only material
        ' groups of type 1.
        If exportType = ExportToMAC5DataType.SaleDocument Then
            strSql &= " AND mg.MaterialGroupType = 1 "
        End If
        strSql &= " UNION "
        ' Second half: lines exported under a mapped code. The detail line's UnitID must equal the
        ' mapped large unit, and the unit mapping row supplies UnitLargeID and UnitName. UNION
        ' removes rows that are identical in both halves.
        strSql &= "Select d.DocumentID, d.ShopID, cp.CompanyID, mie.MaterialCodeMapping as MaterialCode, " & _
            " If (ISNULL(m.StoreCode), cp.AccountingCode, m.StoreCode) as StoreCode, dd.UnitSmallAmount," & _
            " dd.ProductNetPrice, dd.ProductUnit, mied.UnitLargeID, us.UnitSmallname, ur.UnitSmallRatio, " & _
            " ur.UnitLargeRatio, mied.UnitName as UnitLargeName, dd.productPricePerUnit, dd.ProductAmount, dd.ProductTax, dd.ProductDiscount" & _
            " From ExportDocToMAC4" & reportID & " d, DocDetail dd, Materials m, MaterialMappingForImportExportData mie," & _
            " MaterialUnitMappingForImportExportData mied, MaterialDept md, MaterialGroup mg, CompanyProfile cp, UnitSmall us, UnitRatio ur,UnitLarge ul" & _
            " Where dd.DocumentID = d.DocumentID AND dd.ShopID = d.ShopID AND dd.ProductID = m.MaterialID AND " & _
            " mie.MaterialID = m.MaterialID And dd.Unitid = mie.UnitLargeID AND mied.MaterialCodeMapping = mie.MaterialCodeMapping AND " & _
            " mied.UnitLargeID = mie.UnitLargeID AND " & _
            "  m.MaterialDeptID = md.MaterialDeptID AND md.MaterialGroupID = mg.MaterialGroupID AND m.Deleted = 0 AND" & _
            " md.Deleted = 0 AND " & _
            " mg.Deleted=0 AND cp.CompanyID = mg.MaterialLevelID and us.UnitSmallID = dd.ProductUnit AND" & _
            " ur.UnitLargeID = mied.UnitLargeID AND  ul.UnitLargeID = ur.UnitLargeID "
        If exportType = ExportToMAC5DataType.SaleDocument Then
            strSql &= " and mg.MaterialGroupType = 1 "
        End If
        ' Sorting by shop, document and code lets a caller walk the details alongside the headers
        ' by DocumentID and ShopID.
        strSql &= " Order By ShopID, DocumentID, MaterialCode "
        dtDocDetail = dbUtil.List(strSql, objCnn)

        'Drop temporary table after exporting
        strSql = "Drop Table If Exists ExportDocToMAC4" & reportID & ";"
        ' Dropped only after the detail query, which still reads this table.
        dbUtil.sqlExecute(strSql, objCnn)

        ' The batch table exists only when batch mode created it.
        If useBatchIDToGetData Then
            strSql = "Drop Table If Exists ExportDocToMAC4BatchData" & reportID & ";"
            dbUtil.sqlExecute(strSql, objCnn)
        End If

        'Export Data for MAC5
        Return dt
    End Function

    ''' <summary>
    ''' Produces summed stock movements per level, date, document type and material for sale export.
    ''' Quantities are first totalled in small units in a working table, then converted to large
    ''' units and signed by the document type. A nonzero shopID limits the rows to documents whose
    ''' ProductLevelID equals it.
    ''' </summary>
    Public Shared Function GetDataForExportToMAC5ForSale(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
       ByVal searchDocType As String, ByVal startDate As String, ByVal endDate As String, _
       ByVal shopID As Integer, ByVal reportID As String) As DataTable
        Dim strSql As String
        Dim dt As DataTable

        'Insert all document type for sale to SqlTable
        strSql = "Drop Table If Exists ExportSaleDocToMAC4" & reportID & ";"
        dbUtil.sqlExecute(strSql, objCnn)

        ' The table is dropped first so a previous run with the same reportID cannot add to the
        ' sums.
        strSql = "Create Table If Not Exists ExportSaleDocToMAC4" & reportID & _
            " (ProductLevelID int NOT NULL, ShopID int NOT NULL, DocumentTypeID int NOT NULL, DocumentDate datetime, " & _
            " MaterialID int NOT NULL, UnitSmallAmount decimal(18,4) NOT NULL, UnitID int NOT NULL); "
        dbUtil.sqlExecute(strSql, objCnn)

        ' Rows are grouped by level, shop, type, date, material and unit, so each working row is
        ' one summed small-unit quantity.
        strSql = "Insert INTO ExportSaleDocToMAC4" & reportID & _
             "(ProductLevelID, ShopID, DocumentTypeID, DocumentDate, MaterialID, " & _
             " UnitSmallAmount, UnitID) " & _
             "Select d.ProductLevelID, d.ShopID, d.DocumentTypeID, d.DocumentDate, dd.ProductID," & _
             " Sum(dd.UnitSmallAmount), dd.UnitID From Document d, DocDetail dd " & _
             "Where d.DocumentID = dd.DocumentID AND d.ShopID = dd.ShopID AND d.DocumentTypeID IN (" & searchDocType & ") "

        If startDate <> "" Then
            strSql &= " AND DocumentDate >=" & startDate & " "
        End If
        If endDate <> "" Then
            strSql &= " AND DocumentDate <= " & endDate & " "
        End If

        ' The filter compares shopID with ProductLevelID, not with d.ShopID.
        If shopID <> 0 Then
            strSql &= " AND d.ProductLevelID = " & shopID & " "
        End If
        strSql &= " Group by d.ProductLevelID, d.ShopID, d.DocumentTypeID, d.DocumentDate, dd.ProductID, dd.UnitID "
        dbUtil.sqlExecute(strSql, objCnn)

        'Search all data to insert to excel
        strSql = " Select m.MaterialID, m.MaterialCode, m.MaterialName, d.ProductLevelID, d.DocumentDate, " & _
            " Sum(dt.MovementInStock * ((d.UnitSmallAmount/ur.UnitSmallRatio) * ur.UnitLargeRatio)) as Amount," & _
            " ul.UnitLargeName, m.StoreCode, c.AccountingCode, d.documentTypeID" & _
            " From ExportSaleDocToMAC4" & reportID & " d, DocumentType dt, Materials m, MaterialDept md, MaterialGroup mg, UnitLarge ul,UnitRatio ur, MaterialUnitForImportExportData mufi, CompanyProfile c" & _
            " Where d.ProductLevelID = c.CompanyID AND " & _
            "dt.DocumentTypeID = d.DocumentTypeID and dt.ShopID = d.ShopID and dt.LangID=1 AND " & _
            " dt.ComputerID = 0 AND d.MaterialID = m.MaterialID and m.Deleted=0 And " & _
            "mg.MaterialGroupType = 1 AND " & _
            " m.MaterialDeptID = md.MaterialDeptID and md.Deleted = 0 AND md.MaterialGroupID = mg.MaterialGroupID AND " & _
            " mg.Deleted=0 AND mufi.MaterialID = d.MaterialID and mufi.UnitLargeID = ul.UnitLargeID AND " & _
            " ur.UnitLargeID = mufi.UnitLargeID and ur.UnitSmallID = m.UnitSmallID " & _
            " Group by m.MaterialID, m.MaterialCode, m.MaterialName, d.ProductLevelID, d.DocumentDate, ul.UnitLargeName, " & _
            "  m.StoreCode, c.AccountingCode, d.DocumentTypeID " & _
            " UNION " & _
            " Select m.MaterialID, mufi.MaterialCodeMapping as MaterialCode, m.MaterialName, d.ProductLevelID, d.DocumentDate, " & _
            " Sum(dt.MovementInStock * ((d.UnitSmallAmount/ur.UnitSmallRatio) * ur.UnitLargeRatio)) as Amount, " & _
            " ul.UnitLargeName, m.StoreCode, c.AccountingCode, d.documentTypeID " & _
            " From ExportSaleDocToMAC4" & reportID & " d, DocumentType dt, Materials m, MaterialDept md, MaterialGroup mg, UnitLarge ul,UnitRatio ur, MaterialMappingForImportExportData mufi,CompanyProfile c  " & _
            " Where d.ProductLevelID = c.CompanyID AND " & _
            "dt.DocumentTypeID = d.DocumentTypeID and dt.ShopID = d.ShopID and dt.LangID = 1 AND  " & _
            " dt.ComputerID = 0 AND d.MaterialID = m.MaterialID and m.Deleted = 0 AND m.MaterialDeptID = md.MaterialDeptID AND md.Deleted = 0 AND  " & _
            " md.MaterialGroupID = mg.MaterialGroupID AND mg.Deleted = 0 AND mufi.MaterialID = m.MaterialID AND  " & _
            " mufi.UnitLargeID = ul.UnitLargeID AND d.UnitID = ul.UnitLargeID AND mg.MaterialgroupType = 1 AND " & _
            " ur.UnitlargeID = mufi.UnitLargeID AND ur.UnitSmallID = m.UnitSmallID" & _
            " Group by m.MaterialID, mufi.MaterialCodeMapping, m.MaterialName, d.ProductLevelID, d.DocumentDate, ul.UnitLargeName, " & _
            "  m.StoreCode, c.AccountingCode, d.DocumentTypeID " & _
            "Order By ProductLevelID, DocumentDate, MaterialCode "
        ' Amount = MovementInStock × (UnitSmallAmount / UnitSmallRatio × UnitLargeRatio). For
        ' example, 24 small units with UnitSmallRatio 12, UnitLargeRatio 1 and MovementInStock -1
        ' give -2. The system-code half ignores the stored UnitID; the mapped-code half keeps only
        ' rows whose UnitID is the mapped large unit. Both halves keep only material groups of
        ' type 1.
        dt = dbUtil.List(strSql, objCnn)

        'Loop all data to add storeCode for case storeCode is null
        For i As Integer = 0 To dt.Rows.Count - 1
            'add storeCode for case storeCode is null
            If IsDBNull(dt.Rows(i).Item("StoreCode")) Then
                dt.Rows(i).Item("StoreCode") = dt.Rows(i).Item("AccountingCode")
            End If
        Next

        'remove temporary table after export
        strSql = "Drop Table If Exists ExportSaleDocToMAC4" & reportID & ";"
        ' Dropped after the read, because the final query aggregates from this table.
        dbUtil.sqlExecute(strSql, objCnn)

        ' Rows come back ordered by level, date and material code.
        Return dt
    End Function
End Class
