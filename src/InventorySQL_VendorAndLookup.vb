' Builds inventory-module queries as SQL text and runs them through CDBUtil on a caller-supplied
' MySqlConnection. The batch material summary stages the selected batches and the summed detail
' rows in temporary tables whose names end in the staff ID. It joins them with the material
' ordering tables and drops them all before returning. Vendor lookups share joins to vendor
' groups, to provinces in the requested language and to ProductLevel for the shop name, and group
' filters pass through ToIntegerIDList so only parsed numbers reach the SQL. The remaining
' functions read the latest document dates, stock movement direction, bar code settings and
' add/reduce document types, and one deletes zero-amount detail rows inside the caller's
' transaction.
Imports System.Text
Imports System.Collections.Generic
Imports MySql.Data.MySqlClient
Imports POSMySQL.POSControl
Imports POSTypeClass
Imports clsGenerateSQLStatment
Imports POSInventoryJALLABEXModule.Document_Data
Imports pRoMiSeProgramProperty
Imports pRoMiSeUtil

Partial Friend Class InventorySQL

#Region " Report For Stock In/Out "

    ''' <summary>
    ''' Returns one row per material, unit pair and inventory, summed over the chosen batches of
    ''' type selBatchType. Each row carries material, department, group and unit-ratio columns, and
    ''' dtInventoryDetail receives the code and name of every inventory that appears. selDocBatch
    ''' and selDocBatchShopID are parallel arrays: entry i pairs a batch ID with its shop ID, so the
    ''' shop array must be at least as long as the batch array.
    ''' </summary>
    Public Shared Function SummaryMaterialReportForSelectBatch(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                                                               ByVal selDocBatch() As Integer, _
                                                               ByVal selDocBatchShopID() As Integer, ByVal selBatchType As Integer, _
                                                               ByVal docForm As DocumentFormType, ByVal staffID As Integer, _
                                                               ByRef dtInventoryDetail As DataTable) As DataTable
        ' The final select at the end inner-joins the three ordering tables created here, so this
        ' call must come before that query; they are dropped again just before returning.
        Call InventorySQL.CreateMaterialOrderingTempTableForReport(dbUtil, objCnn, staffID)
        ' Dropping before creating discards rows left by an earlier run for the same staff, and
        ' the staff ID suffix keeps different users' runs in separate tables.
        Dim strSQL As String = "Drop Table If Exists SummaryMaterialSelectBatchTemp" & staffID & ";"
        Call dbUtil.sqlExecute(strSQL, objCnn)
        strSQL = "Create Table If Not Exists SummaryMaterialSelectBatchTemp" & staffID & " (DocumentBatchID int NOT NULL, DocumentBatchShopID int NOT NULL); "
        Call dbUtil.sqlExecute(strSQL, objCnn)
        Dim sb As New StringBuilder
        ' Each pair becomes "(id, shop), "; for batches {5, 7} with shops {1, 2} this gives "(5,
        ' 1), (7, 2), ", and the Mid call below cuts the trailing comma and space.
        For i As Integer = 0 To selDocBatch.Length - 1
            sb.Append("(" & selDocBatch(i) & ", " & selDocBatchShopID(i) & "), ")
        Next
        Dim sqlValues As String = sb.ToString
        ' With no batches selected nothing is inserted, so the summary insert finds no rows,
        ' dtInventoryDetail becomes an empty table and the returned table has no rows.
        If sqlValues <> "" Then
            strSQL = "INSERT INTO SummaryMaterialSelectBatchTemp" & staffID & _
                    "(DocumentBatchID, DocumentBatchShopID) VALUES " & Mid(sqlValues, 1, Len(sqlValues) - 2)
            Call dbUtil.sqlExecute(strSQL, objCnn)
        End If

        strSQL = "Drop Table If Exists SummaryMaterialReportTemp" & staffID & ";"
        Call dbUtil.sqlExecute(strSQL, objCnn)
        strSQL = "Create Table If Not Exists SummaryMaterialReportTemp" & staffID & " (MaterialID int NOT NULL, MaterialAmount decimal(18,4) NOT NULL, " & _
                    "MaterialSmallAmount decimal(18,4),  MaterialUnitName varchar(50) NULL, MaterialUnitLargeID int NOT NULL,  MaterialUnitSmallID int NOT NULL, " & _
                    "InventoryID int NOT NULL); "
        Call dbUtil.sqlExecute(strSQL, objCnn)
        ' The MaterialID index serves the later joins from this table to Materials and the
        ' ordering table.
        strSQL = "ALTER TABLE SummaryMaterialReportTemp" & staffID & " ADD INDEX  SummaryMaterialReportTemp" & staffID & "Index (MaterialID);"
        Call dbUtil.sqlExecute(strSQL, objCnn)

        Dim extStr As String = ""
        Dim condition As String = ""
        ' Chooses which document column is reported as InventoryID. Spoil-transfer and
        ' material-prepare forms use the destination ToInvID and keep only documents raised at the
        ' store product level; every other form uses the document's ProductLevelID.
        Select Case docForm
            Case DocumentFormType.DocPurchaseForm
                extStr = " d.ProductLevelID "
            Case DocumentFormType.DocTransferSpoilForm, DocumentFormType.DocMaterialPrepare
                extStr = " d.ToInvID "
                condition = " AND d.ProductLevelID = " & ProductLevel.StoreProductLevel & " "
            Case Else
                extStr = " d.ProductLevelID "
        End Select

        ' Grouping by all unit columns as well as the product means one material counted in two
        ' units gives two rows, and the inventory column in the grouping splits those again per
        ' inventory.
        strSQL = "Insert INTO SummaryMaterialReportTemp" & staffID & "(MaterialID, MaterialAmount,  MaterialSmallAmount, MaterialUnitName, " & _
                    "MaterialUnitLargeID, MaterialUnitSmallID, InventoryID) " & _
                "Select dd.ProductID, Sum(dd.ProductAmount), Sum(dd.UnitSmallAmount), dd.UnitName,  dd.UnitID, dd.ProductUnit, " & extStr & _
                "From SummaryMaterialSelectBatchTemp" & staffID & " sm, Document d, DocDetail dd " & _
                "Where sm.DocumentBatchID = d.DocumentBatchID AND sm.DocumentBatchShopID = d.DocumentBatchShopID AND  " & _
                "d.DocumentTypeID = " & selBatchType & " AND d.DocumentID = dd.DocumentID AND d.ShopID = dd.ShopID " & condition & _
                "Group by dd.ProductID, dd.UnitName, dd.UnitID, dd.ProductUnit, " & extStr
        Call dbUtil.sqlExecute(strSQL, objCnn)

        strSQL = "Select Distinct InventoryID From SummaryMaterialReportTemp" & staffID
        Dim dtInventoryID As DataTable = dbUtil.List(strSQL, objCnn)
        Dim sqlInvID As String = ""
        ' Joins the distinct inventory IDs into an IN list; IDs 3 and 8 give "3, 8, ", trimmed to
        ' "3, 8" below.
        For i As Integer = 0 To dtInventoryID.Rows.Count - 1
            sqlInvID &= dtInventoryID.Rows(i)("InventoryID") & ", "
        Next
        If sqlInvID <> "" Then
            sqlInvID = Mid(sqlInvID, 1, Len(sqlInvID) - 2)
            strSQL = "Select ProductLevelID as InventoryID, ProductLevelCode as InventoryCode, ProductLevelName as InventoryName " & _
                     "From ProductLevel Where ProductLevelID IN (" & sqlInvID & ") Order By ProductLevelOrder, ProductLevelCode, ProductLevelName "
            dtInventoryDetail = dbUtil.List(strSQL, objCnn)
        Else
            dtInventoryDetail = New DataTable
        End If


        ' All joins here are inner joins, so a summed row with no matching material, department,
        ' group, unit ratio, small unit or ordering entry drops out. Within one material the rows
        ' with the larger small-unit ratio come first.
        strSQL = "Select sm.*, m.MaterialCode, m.MaterialName, md.MaterialDeptID, md.MaterialDeptCode, " & _
                    " md.MaterialDeptName, mg.MaterialGroupID, mg.MaterialGroupCode, mg.MaterialGroupName, " & _
                    " ur.UnitSmallRatio, ur.UnitLargeRatio, m.MaterialTaxType, us.UnitSmallName " & _
                 "From SummaryMaterialReportTemp" & staffID & " sm, Materials m, MaterialDept md, " & _
                    " MaterialGroup mg, UnitRatio ur, UnitSmall us, StockReportMaterialGroupOrdering" & staffID & " mgo, " & _
                    " StockReportMaterialDeptOrdering" & staffID & " mdo, StockReportMaterialOrdering" & staffID & " mo " & _
                 "Where sm.MaterialID = m.MaterialID AND m.MaterialDeptID = md.MaterialDeptID AND " & _
                    " md.MaterialGroupID = mg.MaterialGroupID AND ur.UnitSmallID = sm.MaterialUnitSmallID AND " & _
                    " ur.UnitLargeID = sm.MaterialUnitLargeID AND m.MaterialID = mo.MaterialID AND md.MaterialDeptID = mdo.MaterialDeptID AND " & _
                    " mg.MaterialGroupID = mgo.MaterialGroupID AND us.UnitSmallID = sm.MaterialUnitSmallID " & _
                 "Order by mgo.MaterialGroupOrdering, mdo.MaterialDeptOrdering, mo.MaterialOrdering, " & _
                        " ur.UnitSmallRatio DESC "
        Dim dtMaterial As DataTable = dbUtil.List(strSQL, objCnn)

        ' These drops run only when every earlier statement succeeded; the drops at the start of
        ' the next call clear anything left for this staff ID.
        Call InventorySQL.DropMaterialOrderingTempTableForReport(dbUtil, objCnn, staffID)
        strSQL = "Drop Table If Exists SummaryMaterialReportTemp" & staffID & ";"
        Call dbUtil.sqlExecute(strSQL, objCnn)
        strSQL = "Drop Table If Exists SummaryMaterialSelectBatchTemp" & staffID & ";"
        Call dbUtil.sqlExecute(strSQL, objCnn)

        Return dtMaterial
    End Function

#End Region

#Region " Vendors "

    ''' <summary>
    ''' Keeps only the parts that parse as whole numbers, so "1, x, 3" becomes "1, 3". If none parse
    ''' it returns NULL, and "IN (NULL)" matches no rows.
    ''' </summary>
    Private Shared Function ToIntegerIDList(ByVal idList As String) As String
        Dim ids As New List(Of String)
        For Each part As String In idList.Split(","c)
            Dim id As Long
            If Long.TryParse(part.Trim(), id) Then
                ids.Add(id.ToString())
            End If
        Next
        If ids.Count = 0 Then
            Return "NULL"
        End If
        Return String.Join(", ", ids)
    End Function

    ''' <summary>
    ''' A non-empty restriction limits the list to groups of shop 1 whose IDs are listed. In VB,
    ''' Nothing compares equal to "", so Nothing or "" returns every non-deleted group of every
    ''' shop, ordered by name.
    ''' </summary>
    Public Shared Function ListVendorGroup(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal canSelectOnlyGroupID As String) As DataTable
        Dim sqlAddedCondition As String
        If canSelectOnlyGroupID <> "" Then
            sqlAddedCondition = " AND (ShopID = 1 AND VendorGroupID IN (" & ToIntegerIDList(canSelectOnlyGroupID) & ")) "
        Else
            sqlAddedCondition = ""
        End If
        Dim strSQL As String = _
                " Select VendorGroupID, ShopID, VendorGroupCode, VendorGroupName " & _
                " From VendorGroup " & _
                " Where Deleted = 0 " & sqlAddedCondition & _
                " Order by VendorGroupName "
        Dim dtGroup As DataTable = dbUtil.List(strSQL, objCnn)
        Return dtGroup
    End Function

    ''' <summary>
    ''' A groupID of zero or less lists every non-deleted vendor. A positive one filters on group
    ''' and shop together, matching the join that pairs VendorGroupID with ShopID. The left joins
    ''' keep vendors with no province in langID, giving a null ProvinceName.
    ''' </summary>
    Public Shared Function ListVendors(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal groupID As Integer, ByVal shopID As Integer, ByVal langID As Integer) As DataTable
        Dim strSQL As String = _
                " Select v.*, vg.VendorGroupCode, vg.VendorGroupName, p.ProvinceName, pl.ProductLevelName as VendorShopName " & _
                " From Vendors v INNER JOIN VendorGroup vg ON " & _
                    " v.VendorGroupID = vg.VendorGroupID AND v.ShopID = vg.ShopID " & _
                    " LEFT OUTER JOIN Provinces p ON p.ProvinceID = v.VendorProvince AND p.LangID = " & langID & _
                    "  LEFT OUTER JOIN ProductLevel pl ON pl.ProductLevelID = vg.ShopID " & _
                " Where v.Deleted = 0 "
        If groupID > 0 Then
            strSQL &= " AND v.VendorGroupID = " & groupID & " And v.shopID = " & shopID & " "
        End If
        strSQL &= " Order by VendorCode, VendorName "
        Dim vendorTable As DataTable = dbUtil.List(strSQL, objCnn)
        Return vendorTable
    End Function

    ''' <summary>
    ''' The keyword is escaped and wrapped in % signs, so it matches anywhere in the code. A Nothing
    ''' keyword becomes "", giving '%%', which matches every non-null code. The group restriction
    ''' works as in ListVendorGroup.
    ''' </summary>
    Public Shared Function SearchVendorByCode(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                                              ByVal keyWord As String, ByVal canSelectOnlyGroupID As String, ByVal langID As Integer) As DataTable
        Dim sqlAddedCondition As String
        If canSelectOnlyGroupID <> "" Then
            sqlAddedCondition = " AND (v.ShopID = 1 AND v.VendorGroupID In (" & ToIntegerIDList(canSelectOnlyGroupID) & ")) "
        Else
            sqlAddedCondition = ""
        End If
        Dim strSQL As String = _
               " Select v.*, vg.VendorGroupCode, vg.VendorGroupName, p.ProvinceName, pl.ProductLevelName as VendorShopName  " & _
               " From Vendors v INNER JOIN VendorGroup vg ON " & _
                   " v.VendorGroupID = vg.VendorGroupID AND v.ShopID = vg.ShopID " & _
                   " LEFT OUTER JOIN Provinces p ON p.ProvinceID = v.VendorProvince AND p.LangID = " & langID & _
                   "  LEFT OUTER JOIN ProductLevel pl ON pl.ProductLevelID = vg.ShopID " & _
               " Where v.Deleted = 0 AND v.VendorCode Like '%" & MySqlHelper.EscapeString(If(keyWord, "")) & "%' " & sqlAddedCondition & _
               " Order by VendorCode, VendorName "
        Dim vendorTable As DataTable = dbUtil.List(strSQL, objCnn)
        Return vendorTable
    End Function

    ''' <summary>
    ''' Same query and restriction as the code search, but the substring test runs on VendorName.
    ''' </summary>
    Public Shared Function SearchVendorByName(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                                              ByVal keyWord As String, ByVal canSelectOnlyGroupID As String, ByVal langID As Integer) As DataTable
        Dim sqlAddedCondition As String
        If canSelectOnlyGroupID <> "" Then
            sqlAddedCondition = " AND (v.ShopID = 1 AND v.VendorGroupID In (" & ToIntegerIDList(canSelectOnlyGroupID) & ")) "
        Else
            sqlAddedCondition = ""
        End If
        Dim strSQL As String = _
               " Select v.*, vg.VendorGroupCode, vg.VendorGroupName, p.ProvinceName, pl.ProductLevelName as VendorShopName  " & _
               " From Vendors v INNER JOIN VendorGroup vg ON " & _
                   " v.VendorGroupID = vg.VendorGroupID AND v.ShopID = vg.ShopID " & _
                   " LEFT OUTER JOIN Provinces p ON p.ProvinceID = v.VendorProvince AND p.LangID = " & langID & _
                   "  LEFT OUTER JOIN ProductLevel pl ON pl.ProductLevelID = vg.ShopID " & _
               " Where v.Deleted = 0 AND v.VendorName Like '%" & MySqlHelper.EscapeString(If(keyWord, "")) & "%' " & sqlAddedCondition & _
               " Order by VendorCode, VendorName "
        Dim vendorTable As DataTable = dbUtil.List(strSQL, objCnn)
        Return vendorTable
    End Function

    ''' <summary>
    ''' Reads the vendor row alone, with no joins and no Deleted filter; an unknown ID gives an
    ''' empty table.
    ''' </summary>
    Public Shared Function GetVendorData(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal vendorID As Integer) As DataTable
        Dim strSQL As String = _
               " Select v.* " & _
               " From Vendors v " & _
               " Where v.VendorID = " & vendorID
        Dim vendorTable As DataTable = dbUtil.List(strSQL, objCnn)
        Return vendorTable
    End Function

    ''' <summary>
    ''' Unlike the list queries, ProductLevel is joined on the vendor's own ShopID, and deleted
    ''' vendors are not excluded. The comma join with VendorGroup is an inner join, so a vendor
    ''' whose group and shop pair has no VendorGroup row returns no rows.
    ''' </summary>
    Public Shared Function GetVendorDetail(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal vendorID As Integer, ByVal langID As Integer) As DataTable
        Dim strSQL As String = _
                " Select vg.VendorGroupCode, vg.VendorGroupName, v.*, p.ProvinceName, pl.ProductLevelName as VendorShopName " & _
                " From VendorGroup vg, Vendors v LEFT OUTER JOIN Provinces p" & _
                "   ON p.ProvinceID = v.VendorProvince AND p.LangID = " & langID & _
                "  LEFT OUTER JOIN ProductLevel pl ON pl.ProductLevelID = v.ShopID " & _
                " Where v.VendorID = " & vendorID & " AND v.VendorGroupID = vg.VendorGroupID AND" & _
                    " v.ShopID = vg.ShopID "
        Dim vendorTable As DataTable = dbUtil.List(strSQL, objCnn)
        Return vendorTable
    End Function

#End Region

#Region " Document "

    ''' <summary>
    ''' Lists this staff member's documents of the given type that still have status 0 and a
    ''' non-zero shop. The join drops any document whose ProductLevelID has no ProductLevel row.
    ''' </summary>
    Public Shared Function SearchTempDocumentForThisStaff(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal docTypeID As Integer, ByVal staffID As Integer) As DataTable
        Dim strSQLTempDoc As String = _
                "Select d.DocumentID, d.ShopID " & _
                "From Document d, ProductLevel pl " & _
                "Where DocumentTypeID = " & docTypeID & " AND InputBy = " & staffID & " " & _
                       "AND DocumentStatus = 0 " & _
                       "AND ShopID <> 0 " & _
                       "AND d.ProductLevelID = pl.ProductLevelID " & _
                "Order by DocumentID, ShopID "
        Return dbUtil.List(strSQLTempDoc, objCnn)
    End Function

    ''' <summary>
    ''' Deletes detail rows of one document whose UnitSmallAmount and ProductAmount are both zero,
    ''' inside objTrans, and returns what sqlExecute returns. With removeEveryZeroAmount every such
    ''' row goes; otherwise a row must also have DefaultInCompare = 0 or a zero in the amount column
    ''' that belongs to the form.
    ''' </summary>
    Public Shared Function DeleteZeroCompareAmountMaterialInDocDetail(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                                      ByVal objTrans As MySqlTransaction, ByVal docID As Integer, ByVal docShopID As Integer, _
                                      ByVal docForm As DocumentFormType, ByVal removeEveryZeroAmount As Boolean) As Integer
        Dim strCondition As String
        If removeEveryZeroAmount = False Then
            Dim docAmountField As String
            Select Case docForm
                Case DocumentFormType.DocAddSubOrderForm
                    docAmountField = "OR RequestSmallAmount = 0 "
                Case DocumentFormType.DocFixedOrderForm, DocumentFormType.DocReturnOrderForm, DocumentFormType.DocStockTransfer
                    docAmountField = "OR ROSmallAmount = 0 "
                Case DocumentFormType.DocMaterialPrepare
                    docAmountField = "OR PrepareSmallAmount = 0 "
                Case DocumentFormType.DocPurchaseForm, DocumentFormType.DocCheckBackStockToTransFromPO
                    docAmountField = "OR RequestSmallAmount = 0 "
                Case DocumentFormType.DocSpoilForm, DocumentFormType.DocTransferSpoilForm
                    docAmountField = "OR TransferSmallAmount = 0 "
                ' Forms with no amount column listed here return 0 without running any delete.
                Case Else
                    docAmountField = ""
                    Return 0
            End Select
            ' For an add/sub order form, a row with both amounts zero, DefaultInCompare = 1 and
            ' RequestSmallAmount = 5 fails this condition and is kept.
            strCondition = " AND (DefaultInCompare = 0 " & docAmountField & ")"
        Else
            strCondition = " "
        End If
        Dim strSQL As String = _
                "Delete From DocDetail " & _
                "Where DocumentID = " & docID & " AND ShopID = " & docShopID & " AND " & _
                " UnitSmallAmount = 0 AND ProductAmount = 0  " & strCondition
        Return dbUtil.sqlExecute(strSQL, objCnn, objTrans)
    End Function

#Region " Report Inventory In/Out "

    Public Shared Function GetInventoryCodeAndName(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                                                   ByVal invID As String, ByRef inventoryCode As String, ByRef inventoryName As String) As Integer
        Dim rtn As Integer
        Dim strSQL As String = "Select Distinct InventoryID, InventoryCode, InventoryName " & _
                                "From InventoryView " & _
                                "Where InventoryID = @invID"
        Dim dt As New DataTable
        Using cmd As New MySqlCommand(strSQL, objCnn)
            cmd.Parameters.AddWithValue("@invID", invID)
            Using adapter As New MySqlDataAdapter(cmd)
                adapter.Fill(dt)
            End Using
        End Using
        ' Both outputs are cleared first, so a missing row or a null column leaves an empty
        ' string, not the caller's earlier value.
        inventoryCode = ""
        inventoryName = ""
        If dt.Rows.Count <> 0 Then
            If IsDBNull(dt.Rows(0)("InventoryCode")) = False Then
                inventoryCode = dt.Rows(0)("InventoryCode")
            End If
            If IsDBNull(dt.Rows(0)("InventoryName")) = False Then
                inventoryName = dt.Rows(0)("InventoryName")
            End If
        End If
        Return rtn
    End Function

#End Region

#End Region

#Region "Stock Count & Transfer Stock Doc"

    ''' <summary>
    ''' Returns the latest DocumentDate of status-2 documents of the two listed types for the
    ''' product level. MAX over no rows still yields one row holding NULL, so the no-match case
    ''' arrives through the IsDBNull branch as Date.MinValue.
    ''' </summary>
    Public Shared Function GetLastTransferStockOrCountStockDocumentDate(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal productLevelID As Integer) As Date
        Dim docTypes As String = CStr(10) & ", " & CStr(54)
        Dim strSQL As String = "Select Max(DocumentDate) as DocumentDate " & _
                                    "From Document Where DocumentTypeID IN (" & docTypes & ") " & _
                                    "AND ProductLevelID = " & productLevelID & " " & _
                                    "AND DocumentStatus = 2 "
        Dim dtLastDoc As DataTable = dbUtil.List(strSQL, objCnn)
        If dtLastDoc.Rows.Count = 0 Then
            Return Date.MinValue
        Else
            If IsDBNull(dtLastDoc.Rows(0)("DocumentDate")) = False Then
                Return CDate(dtLastDoc.Rows(0)("DocumentDate"))
            Else
                Return Date.MinValue
            End If
        End If
    End Function

    ''' <summary>
    ''' Starts from the two listed types and appends every other distinct type set up in
    ''' StockCountMaterialSetting, skipping 0. For example, settings types 24 and 41 give "24, 30,
    ''' 41".
    ''' </summary>
    Public Shared Function GetLastEndDayDocumentDate(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                                                     ByVal productLevelID As Integer, ByRef approveStockDate As Date) As Date
        Dim i As Integer
        Dim docTypes As String = CStr(24) & ", " & CStr(30)
        Dim strSQL As String = "Select Distinct DocumentTypeID From StockCountMaterialSetting Where DocumentTypeID NOT IN (0," & docTypes & ") "
        ' If reading the settings fails, the exception is swallowed and only the two base types
        ' are searched.
        Try
            Dim dtAdjustDocType As DataTable = dbUtil.List(strSQL, objCnn)
            If dtAdjustDocType.Rows.Count > 0 Then
                docTypes &= ", "
                For i = 0 To dtAdjustDocType.Rows.Count - 1
                    docTypes &= dtAdjustDocType.Rows(i)("DocumentTypeID") & ", "
                Next
                docTypes = Mid(docTypes, 1, Len(docTypes) - 2)
            End If
        Catch ex As Exception
        End Try
        ' The two maxima are taken separately, so the returned ApproveDate may belong to a
        ' different document than the latest DocumentDate.
        strSQL = "Select Max(DocumentDate) as DocumentDate, Max(ApproveDate) as ApproveDate " & _
                    "From Document Where DocumentTypeID In (" & docTypes & ") AND " & _
                    " ProductLevelID = " & productLevelID & " AND DocumentStatus = " & Document_Status.DocStatusApproved
        Dim dtLastDoc As DataTable = dbUtil.List(strSQL, objCnn)
        ' approveStockDate is reset here and is filled only when a latest DocumentDate exists and
        ' its ApproveDate maximum is not null.
        approveStockDate = Date.MinValue
        If dtLastDoc.Rows.Count = 0 Then
            Return Date.MinValue
        Else
            If IsDBNull(dtLastDoc.Rows(0)("DocumentDate")) = False Then
                If IsDBNull(dtLastDoc.Rows(0)("ApproveDate")) = False Then
                    approveStockDate = CDate(dtLastDoc.Rows(0)("ApproveDate"))
                End If
                Return CDate(dtLastDoc.Rows(0)("DocumentDate"))
            Else
                Return Date.MinValue
            End If
        End If
    End Function

    ''' <summary>
    ''' Returns the type's MovementInStock value, or 0 when the document type does not exist.
    ''' </summary>
    Public Shared Function GetMovementInStock(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal docType As Integer) As Integer
        Dim strSQL As String = "Select Distinct MovementInStock From DocumentType Where DocumentTypeID = " & CStr(docType)
        Dim dtMovement As DataTable = dbUtil.List(strSQL, objCnn)
        If dtMovement.Rows.Count = 0 Then
            Return 0
        Else
            Return dtMovement.Rows(0)("MovementInStock")
        End If
    End Function

#End Region

#Region " Bar Code Reading "

    ''' <summary>
    ''' Returns every row of the settings table, unfiltered.
    ''' </summary>
    Public Shared Function GetMaterialBarCodeReadingSetting(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection) As DataTable
        Dim strSQL As String = "Select * From MaterialBarCodeReadingSetting "

        Dim dtSetting As DataTable = dbUtil.List(strSQL, objCnn)
        Return dtSetting
    End Function

#End Region

#Region "Get Add/Reduce Doc"

    ''' <summary>
    ''' A movementInStock of 0 removes the direction filter; any other value must match exactly.
    ''' Only non-deleted add/reduce types shown on search for the given language and shop are
    ''' returned, in DocumentTypeID order.
    ''' </summary>
    Public Shared Function GetAddReduceDocumentType(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal movementInStock As Integer, ByVal langID As Integer, ByVal shopID As Integer) As DataTable
        Dim docTypeCondition As String
        If movementInStock = 0 Then
            docTypeCondition = ""
        Else
            docTypeCondition = " AND MovementInStock = " & movementInStock & " "
        End If
        Dim strSQL As String = "Select * From DocumentType Where IsAddReduceDoc = 1 AND LangID = " & langID & " AND ShopID = " & shopID & " AND Deleted = 0 AND " & _
                                " ShowOnSearch = 1 " & docTypeCondition & "Order By DocumentTypeID "
        Return dbUtil.List(strSQL, objCnn)
    End Function

#End Region

End Class
