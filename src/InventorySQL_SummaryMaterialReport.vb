Imports System.Data.Odbc
Imports MySql.Data.MySqlClient
Imports POSMySQL.POSControl
Imports ResourcesPOSInventoryLanguage
Imports Accounting_Data
Imports POSTypeClass
Imports POSDBSQLFront

Partial Friend Class InventorySQL

    ''' <summary>
    ''' Totals ProductAmount and UnitSmallAmount per material and unit for documents of docType
    ''' dated startDate to toDate, optionally split per inventory. It returns them with material,
    ''' department and group names, sorted by the per-staff ordering tables. Totals are staged in
    ''' SummaryMaterialReportTemp plus staffID, and the ordering tables created at the start are
    ''' joined in, so all must exist until the final select. Both are dropped before returning.
    ''' startDate and toDate go in unquoted and must be SQL date literals.
    ''' </summary>
    Public Shared Function SummaryMaterialReportInEachUnitForRequestDocument(dbUtil As POSMySQL.POSControl.CDBUtil, objCnn As MySqlConnection, docForm As Document_Data.DocumentFormType, docType As Integer, startDate As String, toDate As String, docStatus As Integer, staffID As Integer, isGroupByShop As Boolean, viewByEachShopInColumn As Boolean, ByRef dtInventoryDetail As DataTable) As DataTable

        'Create MaterialOrderingTemp
        CreateMaterialOrderingTempTableForReport(dbUtil, objCnn, staffID)

        ' Clears a summary table left by an earlier run so its rows are not added to this one.
        Dim strSQL As String = "Drop Table If Exists SummaryMaterialReportTemp" & staffID & ";"
        dbUtil.sqlExecute(strSQL, objCnn)

        ' ProductLevelID is NOT NULL, so the ungrouped queries insert a literal 0 there.
        strSQL = "Create Table If Not Exists SummaryMaterialReportTemp" & staffID & " (MaterialID int NOT NULL, MaterialAmount decimal(18,4) NOT NULL, MaterialSmallAmount decimal(18,4),  MaterialUnitName varchar(50) NULL, MaterialUnitLargeID int NOT NULL,  MaterialUnitSmallID int NOT NULL, ProductLevelID int NOT NULL); "
        dbUtil.sqlExecute(strSQL, objCnn)

        ' The index serves the join from the summary rows to Materials by MaterialID.
        strSQL = "ALTER TABLE SummaryMaterialReportTemp" & staffID & " ADD INDEX  SummaryMaterialReportTemp" & staffID & "Index (MaterialID);"
        dbUtil.sqlExecute(strSQL, objCnn)


        Dim strInS, strInS2 As String

        ' For MOVE, rows are keyed by destination ToInvID, and only documents with ProductLevelID
        ' 1 count. Every other form keys by ProductLevelID with no extra filter. strInS2 starts
        ' with a space and is spliced just before Group by.
        Select Case docForm
            Case Document_Data.DocumentFormType.EXPORT
                strInS = " d.ProductLevelID "
                strInS2 = ""
            Case Document_Data.DocumentFormType.MOVE
                strInS = " d.ToInvID "
                strInS2 = " AND d.ProductLevelID = 1 "
            Case Else
                strInS = " d.ProductLevelID "
                strInS2 = ""
        End Select

        strSQL = "Insert INTO SummaryMaterialReportTemp" & staffID & "(MaterialID, MaterialAmount,  MaterialSmallAmount, MaterialUnitName, MaterialUnitLargeID, MaterialUnitSmallID, ProductLevelID) "

        Select Case docStatus
            Case 1, 2
                If isGroupByShop = False Then
                    strSQL += "Select dd.ProductID, Sum(dd.ProductAmount), Sum(dd.UnitSmallAmount), dd.UnitName,  dd.UnitID, dd.ProductUnit, 0 From Document d, DocDetail dd " _
                        & "Where d.DocumentID = dd.DocumentID AND d.ShopID = dd.ShopID AND  d.DocumentDate >= " & startDate & " AND d.DocumentDate <= " & toDate _
                        & " AND  d.DocumentTypeID = " & docType & " AND d.DocumentStatus In (" & docStatus & ") AND  d.ReceiveBy = 0 " & strInS2 _
                        & "Group by dd.ProductID, dd.UnitName, dd.UnitID, dd.ProductUnit "
                Else
                    strSQL += "Select dd.ProductID, Sum(dd.ProductAmount), Sum(dd.UnitSmallAmount), dd.UnitName,  dd.UnitID, dd.ProductUnit," & strInS & "From Document d, DocDetail dd " _
                        & "Where d.DocumentID = dd.DocumentID AND d.ShopID = dd.ShopID AND  d.DocumentDate >= " & startDate & " AND d.DocumentDate <= " & toDate _
                        & " AND  d.DocumentTypeID = " & docType & " AND d.DocumentStatus In (" & docStatus & ") AND  d.ReceiveBy = 0 " & strInS2 _
                        & "Group by dd.ProductID, dd.UnitName, dd.UnitID, dd.ProductUnit, d.ProductLevelID "
                End If
            Case 3
                Select Case docForm
                    Case Document_Data.DocumentFormType.EXPORT
                        If isGroupByShop = False Then
                            strSQL += "Select dd.ProductID, Sum(dd.ProductAmount), Sum(dd.UnitSmallAmount), dd.UnitName,  dd.UnitID, dd.ProductUnit, 0 From Document d, DocDetail dd, Document d2 " _
                               & "Where d.DocumentID = dd.DocumentID AND d.ShopID = dd.ShopID AND  d.DocumentDate >= " & startDate & " AND d.DocumentDate <= " & toDate _
                               & " AND  d.DocumentTypeID = " & docType & " AND d.DocumentStatus In (3,4) AND  " _
                               & "d.DocumentID = d2.DocumentIDRef AND d.ShopID = d2.DocIDRefShopID AND  d2.DocumentStatus = " & 1 & " " & strInS2 _
                               & "Group by dd.ProductID, dd.UnitName, dd.UnitID, dd.ProductUnit "

                        Else
                            strSQL += "Select dd.ProductID, Sum(dd.ProductAmount), Sum(dd.UnitSmallAmount), dd.UnitName,  dd.UnitID, dd.ProductUnit," & strInS & "From Document d, DocDetail dd, Document d2 " _
                               & "Where d.DocumentID = dd.DocumentID AND d.ShopID = dd.ShopID AND  d.DocumentDate >= " & startDate & " AND d.DocumentDate <= " & toDate _
                               & " AND  d.DocumentTypeID = " & docType & " AND d.DocumentStatus In (3,4) AND  " _
                               & "d.DocumentID = d2.DocumentIDRef AND d.ShopID = d2.DocIDRefShopID AND  d2.DocumentStatus = " & 1 & " " & strInS2 _
                               & "Group by dd.ProductID, dd.UnitName, dd.UnitID, dd.ProductUnit, d.ProductLevelID "
                        End If
                    Case Document_Data.DocumentFormType.MOVE
                        If isGroupByShop = False Then
                            strSQL += "Select dd.ProductID, Sum(dd.ProductAmount), Sum(dd.UnitSmallAmount), dd.UnitName,  dd.UnitID, dd.ProductUnit, 0 From Document d, DocDetail dd " _
                                & "Where d.DocumentID = dd.DocumentID AND d.ShopID = dd.ShopID AND  d.DocumentDate >= " & startDate & " AND d.DocumentDate <= " & toDate _
                                & " AND  d.DocumentTypeID = " & docType & " AND d.DocumentStatus In (" & 2 & ") AND  d.ReceiveBy <> 0 " & strInS2 _
                                & "Group by dd.ProductID, dd.UnitName, dd.UnitID, dd.ProductUnit "

                        Else
                            strSQL += "Select dd.ProductID, Sum(dd.ProductAmount), Sum(dd.UnitSmallAmount), dd.UnitName,  dd.UnitID, dd.ProductUnit, d.ProductLevelID From Document d, DocDetail dd " _
                                & "Where d.DocumentID = dd.DocumentID AND d.ShopID = dd.ShopID AND  d.DocumentDate >= " & startDate & " AND d.DocumentDate <= " & toDate _
                                & " AND  d.DocumentTypeID = " & docType & " AND d.DocumentStatus In (" & 2 & ") AND  d.ReceiveBy <> 0 " & strInS2 _
                                & "Group by dd.ProductID, dd.UnitName, dd.UnitID, dd.ProductUnit, d.ProductLevelID "
                        End If
                End Select

            Case 4
                If isGroupByShop = False Then
                    strSQL += "Select dd.ProductID, Sum(dd.ProductAmount), Sum(dd.UnitSmallAmount), dd.UnitName,  dd.UnitID, dd.ProductUnit, 0 From Document d, DocDetail dd, Document d2 " _
                       & "Where d.DocumentID = dd.DocumentID AND d.ShopID = dd.ShopID AND  d.DocumentDate >= " & startDate & " AND d.DocumentDate <= " & toDate _
                       & " AND  d.DocumentTypeID = " & docType & " AND d.DocumentStatus In (3,4) AND  " _
                       & "d.DocumentID = d2.DocumentIDRef AND d.ShopID = d2.DocIDRefShopID AND  d2.DocumentStatus = " & 2 & " " & strInS2 _
                       & "Group by dd.ProductID, dd.UnitName, dd.UnitID, dd.ProductUnit "

                Else
                    strSQL += "Select dd.ProductID, Sum(dd.ProductAmount), Sum(dd.UnitSmallAmount), dd.UnitName,  dd.UnitID, dd.ProductUnit," & strInS & "From Document d, DocDetail dd, Document d2 " _
                       & "Where d.DocumentID = dd.DocumentID AND d.ShopID = dd.ShopID AND  d.DocumentDate >= " & startDate & " AND d.DocumentDate <= " & toDate _
                       & " AND  d.DocumentTypeID = " & docType & " AND d.DocumentStatus In (3,4) AND  " _
                       & "d.DocumentID = d2.DocumentIDRef AND d.ShopID = d2.DocIDRefShopID AND  d2.DocumentStatus = " & 2 & " " & strInS2 _
                       & "Group by dd.ProductID, dd.UnitName, dd.UnitID, dd.ProductUnit, d.ProductLevelID "
                End If

        End Select

        ' This statement is executed. docStatus must be 1 to 4, and for 3 docForm must be EXPORT
        ' or MOVE. Any other combination appends no SELECT and leaves only this INSERT header.
        strSQL = "Insert INTO SummaryMaterialReportTemp" & staffID & "(MaterialID, MaterialAmount,  MaterialSmallAmount, MaterialUnitName, MaterialUnitLargeID, MaterialUnitSmallID, ProductLevelID) "
        Select Case docStatus
            ' Statuses 1 and 2 match the document's own status and only documents with ReceiveBy
            ' 0.
            Case 1, 2
                If isGroupByShop = False Then
                    strSQL += "Select dd.ProductID, Sum(dd.ProductAmount), Sum(dd.UnitSmallAmount), dd.UnitName,  dd.UnitID, dd.ProductUnit, 0 From Document d, DocDetail dd " _
                        & "Where d.DocumentID = dd.DocumentID AND d.ShopID = dd.ShopID AND  d.DocumentDate >= " & startDate & " AND d.DocumentDate <= " & toDate _
                        & " AND  d.DocumentTypeID = " & docType & " AND d.DocumentStatus In (" & docStatus & ") AND  d.ReceiveBy = 0 " & strInS2 _
                        & "Group by dd.ProductID, dd.UnitName, dd.UnitID, dd.ProductUnit "
                Else
                    ' Grouping on strInS gives one row per product, unit and inventory; for MOVE
                    ' that inventory is the destination ToInvID.
                    strSQL += "Select dd.ProductID, Sum(dd.ProductAmount), Sum(dd.UnitSmallAmount), dd.UnitName,  dd.UnitID, dd.ProductUnit," & strInS & "From Document d, DocDetail dd " _
                        & "Where d.DocumentID = dd.DocumentID AND d.ShopID = dd.ShopID AND  d.DocumentDate >= " & startDate & " AND d.DocumentDate <= " & toDate _
                        & " AND  d.DocumentTypeID = " & docType & " AND d.DocumentStatus In (" & docStatus & ") AND  d.ReceiveBy = 0 " & strInS2 _
                        & "Group by dd.ProductID, dd.UnitName, dd.UnitID, dd.ProductUnit," & strInS
                End If
            ' For EXPORT, status 3 counts documents in status 3 or 4 that another document d2
            ' references through DocumentIDRef and DocIDRefShopID, with d2 in status 1. Lines of d
            ' are counted once per matching d2.
            Case 3
                Select Case docForm
                    Case Document_Data.DocumentFormType.EXPORT
                        If isGroupByShop = False Then
                            strSQL += "Select dd.ProductID, Sum(dd.ProductAmount), Sum(dd.UnitSmallAmount), dd.UnitName,  dd.UnitID, dd.ProductUnit, 0 From Document d, DocDetail dd, Document d2 " _
                               & "Where d.DocumentID = dd.DocumentID AND d.ShopID = dd.ShopID AND  d.DocumentDate >= " & startDate & " AND d.DocumentDate <= " & toDate _
                               & " AND  d.DocumentTypeID = " & docType & " AND d.DocumentStatus In (3,4) AND  " _
                               & "d.DocumentID = d2.DocumentIDRef AND d.ShopID = d2.DocIDRefShopID AND  d2.DocumentStatus = " & 1 & " " & strInS2 _
                               & "Group by dd.ProductID, dd.UnitName, dd.UnitID, dd.ProductUnit "

                        Else
                            strSQL += "Select dd.ProductID, Sum(dd.ProductAmount), Sum(dd.UnitSmallAmount), dd.UnitName,  dd.UnitID, dd.ProductUnit," & strInS & "From Document d, DocDetail dd, Document d2 " _
                               & "Where d.DocumentID = dd.DocumentID AND d.ShopID = dd.ShopID AND  d.DocumentDate >= " & startDate & " AND d.DocumentDate <= " & toDate _
                               & " AND  d.DocumentTypeID = " & docType & " AND d.DocumentStatus In (3,4) AND  " _
                               & "d.DocumentID = d2.DocumentIDRef AND d.ShopID = d2.DocIDRefShopID AND  d2.DocumentStatus = " & 1 & " " & strInS2 _
                               & "Group by dd.ProductID, dd.UnitName, dd.UnitID, dd.ProductUnit, d.ProductLevelID "
                        End If
                    ' For MOVE, status 3 counts status-2 documents that have been received
                    ' (ReceiveBy not 0).
                    Case Document_Data.DocumentFormType.MOVE
                        If isGroupByShop = False Then
                            strSQL += "Select dd.ProductID, Sum(dd.ProductAmount), Sum(dd.UnitSmallAmount), dd.UnitName,  dd.UnitID, dd.ProductUnit, 0 From Document d, DocDetail dd " _
                                & "Where d.DocumentID = dd.DocumentID AND d.ShopID = dd.ShopID AND  d.DocumentDate >= " & startDate & " AND d.DocumentDate <= " & toDate _
                                & " AND  d.DocumentTypeID = " & docType & " AND d.DocumentStatus In (" & 2 & ") AND  d.ReceiveBy <> 0 " & strInS2 _
                                & "Group by dd.ProductID, dd.UnitName, dd.UnitID, dd.ProductUnit "
                        Else
                            strSQL += "Select dd.ProductID, Sum(dd.ProductAmount), Sum(dd.UnitSmallAmount), dd.UnitName,  dd.UnitID, dd.ProductUnit, d.ProductLevelID From Document d, DocDetail dd " _
                                & "Where d.DocumentID = dd.DocumentID AND d.ShopID = dd.ShopID AND  d.DocumentDate >= " & startDate & " AND d.DocumentDate <= " & toDate _
                                & " AND  d.DocumentTypeID = " & docType & " AND d.DocumentStatus In (" & 2 & ") AND  d.ReceiveBy <> 0 " & strInS2 _
                                & "Group by dd.ProductID, dd.UnitName, dd.UnitID, dd.ProductUnit, d.ProductLevelID "
                        End If
                End Select

            ' Status 4 uses the same referencing join as EXPORT status 3 but requires d2 in status
            ' 2, whatever docForm is.
            Case 4
                If isGroupByShop = False Then
                    strSQL += "Select dd.ProductID, Sum(dd.ProductAmount), Sum(dd.UnitSmallAmount), dd.UnitName,  dd.UnitID, dd.ProductUnit, 0 From Document d, DocDetail dd, Document d2 " _
                       & "Where d.DocumentID = dd.DocumentID AND d.ShopID = dd.ShopID AND  d.DocumentDate >= " & startDate & " AND d.DocumentDate <= " & toDate _
                       & " AND  d.DocumentTypeID = " & docType & " AND d.DocumentStatus In (3,4) AND  " _
                       & "d.DocumentID = d2.DocumentIDRef AND d.ShopID = d2.DocIDRefShopID AND  d2.DocumentStatus = " & 2 & " " & strInS2 _
                       & "Group by dd.ProductID, dd.UnitName, dd.UnitID, dd.ProductUnit "
                Else
                    strSQL += "Select dd.ProductID, Sum(dd.ProductAmount), Sum(dd.UnitSmallAmount), dd.UnitName,  dd.UnitID, dd.ProductUnit," & strInS & "From Document d, DocDetail dd, Document d2 " _
                       & "Where d.DocumentID = dd.DocumentID AND d.ShopID = dd.ShopID AND  d.DocumentDate >= " & startDate & " AND d.DocumentDate <= " & toDate _
                       & " AND  d.DocumentTypeID = " & docType & " AND d.DocumentStatus In (3,4) AND  " _
                       & "d.DocumentID = d2.DocumentIDRef AND d.ShopID = d2.DocIDRefShopID AND  d2.DocumentStatus = " & 2 & " " & strInS2 _
                       & "Group by dd.ProductID, dd.UnitName, dd.UnitID, dd.ProductUnit," & strInS
                End If
        End Select
        ' All summary rows are in place before the inventory list and report rows are read from
        ' the table.
        dbUtil.sqlExecute(strSQL, objCnn)

        Dim dt As DataTable, strTemp As String = ""
        ' Only the per-shop column view needs the inventory list. It is built from the distinct
        ' ProductLevelIDs actually present in the summary.
        If isGroupByShop And viewByEachShopInColumn Then
            strSQL = "Select Distinct ProductLevelID From SummaryMaterialReportTemp" & staffID
            dt = dbUtil.List(strSQL, objCnn)
            For i As Integer = 0 To dt.Rows.Count - 1
                strTemp &= dt.Rows(i)("ProductLevelID") & ", "
            Next
            If strTemp <> "" Then
                ' Trims the trailing ", ": "3, 5, " becomes "3, 5". An empty summary leaves
                ' strTemp empty and yields an empty table instead of running an IN () query.
                strTemp = Mid(strTemp, 1, Len(strTemp) - 2)
                strSQL = "Select ProductLevelID as InventoryID, ProductLevelCode as InventoryCode, ProductLevelName as InventoryName " _
                    & "From ProductLevel Where ProductLevelID IN (" & strTemp & ") Order By ProductLevelOrder, ProductLevelCode, ProductLevelName "
                dtInventoryDetail = dbUtil.List(strSQL, objCnn)
            Else : dtInventoryDetail = New DataTable
            End If
        Else
            ' Callers always get a DataTable back through dtInventoryDetail, empty when no
            ' inventory columns are needed.
            dtInventoryDetail = New DataTable
        End If

        If isGroupByShop = False Then
            ' All joins are inner. A summary row is dropped when its material lacks a department,
            ' group or ordering row, or a UnitRatio row for its large/small unit pair. Within a
            ' material, units sort by UnitSmallRatio descending. Blank InventoryCode,
            ' InventoryName and PageName columns match the grouped query's column set.
            strSQL = "Select sm.*, m.MaterialCode, m.MaterialName, md.MaterialDeptID, md.MaterialDeptCode, " _
                & " md.MaterialDeptName, mg.MaterialGroupID, mg.MaterialGroupCode, mg.MaterialGroupName, " _
                & " '' as InventoryCode, '' as InventoryName, '' as PageName From SummaryMaterialReportTemp" & staffID _
                & " sm, Materials m, MaterialDept md, " _
                & " MaterialGroup mg, UnitRatio ur, StockReportMaterialGroupOrdering" & staffID & " mgo, " _
                & " StockReportMaterialDeptOrdering" & staffID & " mdo, StockReportMaterialOrdering" & staffID & " mo" _
                & " Where sm.MaterialID = m.MaterialID AND m.MaterialDeptID = md.MaterialDeptID AND " _
                & " md.MaterialGroupID = mg.MaterialGroupID AND ur.UnitSmallID = sm.MaterialUnitSmallID AND " _
                & " ur.UnitLargeID = sm.MaterialUnitLargeID AND m.MaterialID = mo.MaterialID AND " _
                & " md.MaterialDeptID = mdo.MaterialDeptID AND mg.MaterialGroupID = mgo.MaterialGroupID" _
                & " Order by mgo.MaterialGroupOrdering, mdo.MaterialDeptOrdering, mo.MaterialOrdering, " _
                & " ur.UnitSmallRatio DESC "
        Else
            ' Adds each summary row's ProductLevel record, giving its inventory code and name.
            strSQL = "Select sm.*, m.MaterialCode, m.MaterialName, md.MaterialDeptID, md.MaterialDeptCode, " _
                & " md.MaterialDeptName, mg.MaterialGroupID, mg.MaterialGroupCode, mg.MaterialGroupName, " _
                & " pl.ProductLevelCode as InventoryCode, pl.ProductLevelName as InventoryName, '' as PageName From SummaryMaterialReportTemp" & staffID _
                & " sm, Materials m, MaterialDept md, " _
                & " MaterialGroup mg, UnitRatio ur, ProductLevel pl, " _
                & " StockReportMaterialGroupOrdering" & staffID & " mgo, " _
                & " StockReportMaterialDeptOrdering" & staffID & " mdo, StockReportMaterialOrdering" & staffID & " mo" _
                & " Where sm.MaterialID = m.MaterialID AND m.MaterialDeptID = md.MaterialDeptID AND " _
                & " md.MaterialGroupID = mg.MaterialGroupID AND ur.UnitSmallID = sm.MaterialUnitSmallID AND " _
                & " ur.UnitLargeID = sm.MaterialUnitLargeID AND pl.ProductLevelID = sm.ProductLevelID AND " _
                & " m.MaterialID = mo.MaterialID AND " _
                & " md.MaterialDeptID = mdo.MaterialDeptID AND mg.MaterialGroupID = mgo.MaterialGroupID "

            ' A shop-by-shop listing sorts by inventory first. The column view sorts by material
            ' first, so all inventories of one material and unit sit together.
            If viewByEachShopInColumn = False Then
                strSQL += "Order by pl.ProductLevelOrder, pl.ProductLevelCode, pl.ProductLevelName,  " _
                    & " mgo.MaterialGroupOrdering, mdo.MaterialDeptOrdering, mo.MaterialOrdering,  " _
                    & " ur.UnitSmallRatio DESC "
            Else
                strSQL += "Order by mgo.MaterialGroupOrdering, mdo.MaterialDeptOrdering, mo.MaterialOrdering, " _
                    & " ur.UnitSmallRatio DESC,pl.ProductLevelOrder, pl.ProductLevelCode, pl.ProductLevelName "
            End If
        End If

        ' Read before the drops below, since this select joins every temporary table.
        dt = dbUtil.List(strSQL, objCnn)

        'Drop MaterialOrderingTemp
        DropMaterialOrderingTempTableForReport(dbUtil, objCnn, staffID)

        'Drop SummaryMaterialReportTemp
        strSQL = "Drop Table If Exists SummaryMaterialReportTemp" & staffID & ";"
        ' Dropped last; it is also dropped at the start of each run.
        dbUtil.sqlExecute(strSQL, objCnn)

        ' Returns one row per material, unit and (when grouping) inventory, already in display
        ' order.
        Return dt

    End Function



End Class
