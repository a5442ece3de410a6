Imports MySql.Data.MySqlClient
Imports POSMySQL.POSControl
Imports POSTypeClass
Imports pRoMiSeProgramProperty
Imports POSInventoryLangModule
Partial Class InventorySQL

    ''' <summary>
    ''' Collects the detail rows of a main document and of every adjust document that refers to it,
    ''' each tagged with an adjust number. The document keys are held in a table named with staffID,
    ''' so two staff running this at once use separate tables. Rows come back ordered by AdjustNo,
    ''' then by DocDetailID, and each row carries IsProcess 0 for the caller to mark.
    ''' </summary>
    Public Shared Function GetAllAdjustDocumentDetail(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal mainDocID As Integer, ByVal mainDocShopID As Integer, ByVal adjustDocTypeID As Integer, ByVal adjustDocStatus As String, ByVal staffID As Integer) As DataTable
        Dim sql As String
        ' Dropping first clears keys left behind by an earlier run that stopped before the final
        ' drop.
        sql = "Drop Table If Exists AllAdjustDocDetailTemp" & staffID & ";"
        dbUtil.sqlExecute(sql, objCnn)

        sql = "Create Table If Not Exists AllAdjustDocDetailTemp" & staffID & " (DocumentID int NOT NULL, ShopID int NOT NULL, AdjustNo int NOT NULL); "
        dbUtil.sqlExecute(sql, objCnn)

        ' Each adjust document's FromInvID is copied into AdjustNo. adjustDocStatus is placed
        ' inside IN (...) exactly as given, so it must be a comma list such as "1, 2".
        sql = "Insert INTO AllAdjustDocDetailTemp" & staffID & "(DocumentID, ShopID, AdjustNo)"
        sql = sql & "Select DocumentID, ShopID, FromInvID From Document Where DocumentIDRef = " & mainDocID & " AND DocIDRefShopID = " & mainDocShopID & " AND  DocumentTypeID = " & adjustDocTypeID & " AND DocumentStatus IN (" & adjustDocStatus & ") "
        dbUtil.sqlExecute(sql, objCnn)
        ' The main document gets AdjustNo 0. With the ascending sort below, its rows come before
        ' those of any adjust document whose FromInvID is above 0.
        sql = "Insert INTO AllAdjustDocDetailTemp" & staffID & "(DocumentID, ShopID, AdjustNo)VALUES(" & mainDocID & ", " & mainDocShopID & ", 0) "
        dbUtil.sqlExecute(sql, objCnn) ' add or main document for the last group

        ' The joins are inner, so a detail row whose ProductID has no Materials row is left out,
        ' and a document with no detail rows adds nothing.
        sql = "Select dd.DocumentID, dd.ShopID, dd.DocDetailID, ProductID, m.MaterialCode, m.MaterialName, "
        sql = sql & " ProductDiscount ,ProductDiscountAmount,"
        sql = sql & " ProductAmount, ProductTax, ProductTaxType,  ProductPricePerUnit, ProductUnit, UnitName, UnitID, UnitSmallAmount, ProductNetPrice,"
        sql = sql & " AdjustLinkGroup, aj.AdjustNo, 0 as IsProcess From DocDetail dd, Materials m, AllAdjustDocDetailTemp" & staffID & " aj Where dd.DocumentID = aj.DocumentID AND dd.ShopID = aj.ShopID ANd dd.ProductID = m.MaterialID Order by aj.AdjustNo, dd.DocDetailID "
        GetAllAdjustDocumentDetail = dbUtil.List(sql, objCnn)

        ' The result is already held in the returned DataTable, so the key table can go right
        ' after the read.
        sql = "Drop Table If Exists AllAdjustDocDetailTemp" & staffID & ";"
        dbUtil.sqlExecute(sql, objCnn)
    End Function

    ''' <summary>
    ''' Builds the display number of one document from its type header, year, month and number,
    ''' using the header text for langID and ComputerID 0. documentStatus and docTypeID come back
    ''' through ByRef. When no row matches, which also happens when the type has no header in that
    ''' language, both are set to 0 and "" is returned.
    ''' </summary>
    Public Shared Function GetDocumentNumberHeader(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal docID As Integer, ByVal docShopID As Integer, ByVal langID As Integer, ByVal yearType As Integer, ByRef documentStatus As Integer, ByRef docTypeID As Integer) As String
        Dim sql As String = "Select d.DocumentYear, d.DocumentMonth, d.DocumentNumber, dt.DocumentTypeHeader, d.DocumentStatus, d.DocumentTypeID From Document d, DocumentType dt Where d.DocumentID = " & docID & " AND d.ShopID = " & docShopID & " AND  d.DocumentTypeID = dt.DocumentTypeID AND dt.LangID = " & langID & " AND dt.ComputerID = 0 AND  d.ShopID = dt.ShopID "
        Dim tb As DataTable = dbUtil.List(sql, objCnn)
        If tb.Rows.Count = 0 Then
            documentStatus = 0
            docTypeID = 0
            Return ""
        Else
            documentStatus = tb.Rows(0)("DocumentStatus")
            docTypeID = tb.Rows(0)("DocumentTypeID")
            ' A NULL year, month or number is replaced by 0 only in the in-memory row before
            ' formatting, and yearType is passed to GetDocumentHeader unchanged.
            If IsDBNull(tb.Rows(0)("DocumentYear")) Then tb.Rows(0)("DocumentYear") = 0
            If IsDBNull(tb.Rows(0)("DocumentMonth")) Then tb.Rows(0)("DocumentMonth") = 0
            If IsDBNull(tb.Rows(0)("DocumentNumber")) Then tb.Rows(0)("DocumentNumber") = 0
            Return pRoMiSeUtil.pRoMiSeUtil.GetDocumentHeader(tb.Rows(0)("DocumentTypeHeader"), tb.Rows(0)("DocumentYear"), tb.Rows(0)("DocumentMonth"), tb.Rows(0)("DocumentNumber"), yearType)
        End If
    End Function


    ''' <summary>
    ''' Returns 0 when no document matches the ID and shop, so a caller cannot tell a missing
    ''' document from one whose status is 0.
    ''' </summary>
    Public Function GetDocumentCurrentStatus(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal docID As Integer, ByVal docShopID As Integer) As Integer
        Dim sql As String = "Select DocumentStatus From Document Where DocumentID = " & docID & " AND ShopID = " & docShopID
        Dim tb As DataTable = dbUtil.List(sql, objCnn)
        If tb.Rows.Count = 0 Then
            Return 0
        Else
            Return tb.Rows(0)("DocumentStatus")
        End If
    End Function

    ''' <summary>
    ''' Gives every listed detail line of one document the same AdjustLinkGroup. groupOfDocDetailID
    ''' is a comma list placed inside IN (...) as given. The update runs in objTrans, so it commits
    ''' or rolls back with the caller's other writes.
    ''' </summary>
    Public Shared Function UpdateAdjustLinkInDocDetail(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal docID As Integer, ByVal docShopID As Integer, ByVal groupOfDocDetailID As String, ByVal adjustDetailGroup As Integer) As Integer
        Dim sql As String
        sql = "Update DocDetail Set AdjustLinkGroup = " & adjustDetailGroup & " Where DocumentID = " & docID & " AND ShopID = " & docShopID & " AND  DocDetailID IN (" & groupOfDocDetailID & ") "
        dbUtil.sqlExecute(sql, objCnn, objTrans)
    End Function


    ''' <summary>
    ''' Stores adjustNo in the FromInvID column of the adjust document, where GetNewAdjustNo and
    ''' GetAllAdjustDocumentDetail read it. Returns whatever sqlExecute returns.
    ''' </summary>
    Public Shared Function UpdateAdjustNoInAdjustDocument(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal docID As Integer, ByVal docShopID As Integer, ByVal adjustNo As Integer) As Integer
        Dim sql As String = " Update Document Set FromInvID = " & adjustNo & " Where DocumentID = " & docID & " AND ShopID = " & docShopID
        Return dbUtil.sqlExecute(sql, objCnn, objTrans)
    End Function


    ''' <summary>
    ''' The next adjust number is one above the largest FromInvID among adjust documents of the
    ''' given type that refer to the main document, whatever their status. With 1 and 3 present it
    ''' returns 4. Max over no rows gives one NULL row, so the first adjust document gets 1.
    ''' </summary>
    Public Shared Function GetNewAdjustNo(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal mainDocID As Integer, ByVal mainDocShopID As Integer, ByVal adjustDocTypeID As Integer) As Integer
        Dim sql As String
        sql = "Select Max(FromInvID) + 1 as NewAdjustNo  From Document Where DocumentIDRef = " & mainDocID & " AND DocIDRefShopID = " & mainDocShopID & " AND  DocumentTypeID = " & adjustDocTypeID
        Dim tb As DataTable = dbUtil.List(sql, objCnn)
        If tb.Rows.Count = 0 Then
            Return 1
        Else
            If Not IsDBNull(tb.Rows(0)("NewAdjustNo")) Then
                Return tb.Rows(0)("NewAdjustNo")
            Else
                Return 1
            End If
        End If

    End Function

    ''' <summary>
    ''' Lists the product levels one staff role may see for one viewType, skipping deleted levels.
    ''' orderBy 0 sorts by name, 1 by code and 2 by ID, and any other value falls back to name
    ''' order.
    ''' </summary>
    Public Shared Function ListInventoryStaffCanView(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal staffRoleID As Integer, ByVal viewType As Integer, ByVal orderBy As Integer) As DataTable
        Dim sql As String
        sql = "Select pl.ProductLevelID, pl.ProductLevelCode, pl.ProductLevelName From StaffRoleViewInventory sav, ProductLevel pl Where pl.ProductLevelID = sav.ProductLevelID AND sav.StaffRoleID = " & staffRoleID & " AND  sav.ViewType = " & viewType & " AND pl.Deleted = 0 "
        Select Case orderBy
            Case 0 ' Order by Name
                sql = sql & "Order by pl.ProductLevelName, pl.ProductLevelCode "
            Case 1 ' Order by Code
                sql = sql & "Order by pl.ProductLevelCode, pl.ProductLevelName "
            Case 2 ' Order by ID
                sql = sql & "Order by pl.ProductLevelID "
            Case Else
                sql = sql & "Order by pl.ProductLevelName, pl.ProductLevelCode "
        End Select
        Return dbUtil.List(sql, objCnn)
    End Function


    ''' <summary>
    ''' Lists the inventories reachable from the given product levels through InventoryView, leaving
    ''' out rows where an inventory is viewed from itself. Both ID arguments are comma lists placed
    ''' inside IN (...).
    ''' </summary>
    Public Shared Function ListInventoryViewForSelectShop(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal viewFromProductLevelID As String, ByVal canViewOnlyGroupOfInvID As String, ByVal orderBy As Integer) As DataTable
        Dim sql As String
        ' An empty level list becomes -1, so the IN clause is never empty.
        If viewFromProductLevelID = "" Then viewFromProductLevelID = "-1"
        sql = " Select Distinct InventoryID, InventoryCode, InventoryName  From InventoryView  Where ViewFromProductLevelID IN (" & viewFromProductLevelID & ") AND InventoryID <> ViewFromProductLevelID "
        ' An empty canViewOnlyGroupOfInvID adds no limit, rather than matching nothing.
        If canViewOnlyGroupOfInvID <> "" Then sql = sql & " AND InventoryID IN (" & canViewOnlyGroupOfInvID & ") "
        ' Unlike ListInventoryStaffCanView, any orderBy other than 0, 1 or 2 sorts by code, then
        ' by name.
        Select Case orderBy
            Case 0 ' Order by Name
                sql = sql & " Order by InventoryName "
            Case 1 ' Order by Code
                sql = sql & " Order by InventoryCode, InventoryName "
            Case 2 ' Order by ID
                sql = sql & " Order by InventoryID "
            Case Else
                sql = sql & " Order by InventoryCode, InventoryName "
        End Select

        ListInventoryViewForSelectShop = dbUtil.List(sql, objCnn)
    End Function

    ''' <summary>
    ''' Uses the same columns and orderBy codes as ListInventoryViewForSelectShop but applies no
    ''' filter. Distinct keeps one row for each distinct ID, code and name, however many view rows
    ''' an inventory has.
    ''' </summary>
    Public Shared Function ListAllInventoryView(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal orderBy As Integer) As DataTable
        Dim sql As String
        sql = " Select Distinct InventoryID, InventoryCode, InventoryName  From InventoryView "
        Select Case orderBy
            Case 0 ' Order by Name
                sql = sql & "Order by InventoryName "
            Case 1 ' Order by Code
                sql = sql & "Order by InventoryCode, InventoryName "
            Case 2 ' Order by ID
                sql = sql & "Order by InventoryID "
            Case Else
                sql = sql & "Order by InventoryCode, InventoryName "
        End Select
        Return dbUtil.List(sql, objCnn)
    End Function

    ''' <summary>
    ''' Works in two passes: it first finds the product levels that have documents of docType in the
    ''' date and status range, then picks inventory levels using that set. With
    ''' isInvertDisplayInventory False it returns the levels that have such documents. With True it
    ''' returns the levels that have none, and it also leaves out the toInvID levels. dateFrom and
    ''' dateTo are pasted as given, so they must already be SQL date literals, quotes included.
    ''' </summary>
    Public Shared Function ListInventoryNameNoRequestDocument(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal docType As Integer, ByVal dateFrom As String, ByVal dateTo As String, ByVal docStatus As String, ByVal toInvID As String, ByVal isInvertDisplayInventory As Boolean, ByVal orderBy As Integer) As DataTable
        Dim extendQuery As String = " "
        ' Either date bound may be empty, which leaves that side of the range open.
        If dateFrom <> "" Then
            extendQuery = " AND d.DocumentDate >= " & dateFrom
        End If
        If dateTo <> "" Then
            extendQuery = extendQuery & " AND d.DocumentDate <= " & dateTo
        End If
        Dim sql As String
        Dim str As String
        Dim tb As DataTable
        Dim extendToInventory As String
        If toInvID = "" Then
            extendToInventory = " "
        Else
            extendToInventory = " AND d.ToInvID IN (" & toInvID & ") "
        End If
        Dim extendDocStatus As String
        ' With no status list, every document whose status is above 0 is counted.
        If docStatus = "" Then
            extendDocStatus = " AND d.DocumentStatus > 0 "
        Else
            extendDocStatus = " AND d.DocumentStatus IN (" & docStatus & ") "
        End If
        sql = "Select Distinct ProductLevelID as InvID From Document d Where d.DocumentTypeID = " & docType & extendDocStatus & extendQuery & extendToInventory
        tb = dbUtil.List(sql, objCnn)
        str = ""
        Dim cnt As Integer
        ' Worked example: InvID rows 3 and 7 build "3, 7, ", and cutting the last two characters
        ' gives "3, 7".
        For cnt = 0 To tb.Rows.Count - 1
            str = str & tb.Rows(cnt)("InvID") & ", "
        Next
        ' With no matching documents the list becomes -1, so the IN list below is never empty.
        If str <> "" Then str = Mid(str, 1, Len(str) - 2) Else str = "-1"


        If Not isInvertDisplayInventory Then
            extendToInventory = " AND ProductLevelID IN (" & str & ") "
        Else
            ' When inverted, the toInvID levels, given as a comma list, are excluded along with
            ' the levels that have documents.
            If toInvID = "" Then extendToInventory = " AND ProductLevelID NOT IN (" & str & ") " Else extendToInventory = " AND ProductLevelID NOT IN (" & str & ", " & toInvID & ") "
        End If
        ' Only levels with IsInv 1 and Deleted 0 can be returned.
        sql = "Select ProductLevelID, ProductLevelCode, ProductLevelName From ProductLevel Where IsInv = 1 AND Deleted = 0 " & extendToInventory

        Select Case orderBy
            Case 0 ' Order by Name
                sql = sql & "Order by ProductLevelName "
            Case 1 ' Order by Code
                sql = sql & "Order by ProductLevelCode, ProductLevelName "
            Case 2 ' Order by ID
                sql = sql & "Order by ProductLevelID "
            Case Else
                sql = sql & "Order by ProductLevelCode, ProductLevelName "
        End Select

        Return dbUtil.List(sql, objCnn)
    End Function

    ''' <summary>
    ''' Recreates the per-staff matching table empty and outside any transaction. The insert
    ''' overloads, ClearAllDataIntoMatchingSelectDocumentTempTable,
    ''' CreateDocDetailBaseOnGroupOfDocument and
    ''' GetDocumentHasMaterialAmountLeftFromGroupOfReferDocument all use this table under the same
    ''' staffID, so it must exist before any of them runs.
    ''' </summary>
    Public Shared Function CreateMatchingSelectDocumentTempTable(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal staffID As Integer) As Integer
        Dim sql As String
        sql = "Drop Table If Exists MatchingSelectDocumentTemp" & staffID & ";"
        dbUtil.sqlExecute(sql, objCnn)
        sql = "Create Table If Not Exists MatchingSelectDocumentTemp" & staffID & " (DocumentID int NOT NULL, DocumentShopID int NOT NULL, FromDocumentID int NOT NULL,  " & _
            " FromDocumentShopID int NOT NULL, ToDocumentID int NOT NULL, ToDocumentShopID int NOT NULL, DocumentDate date); "
        dbUtil.sqlExecute(sql, objCnn)
    End Function

    ''' <summary>
    ''' docDate is placed in the SQL as given, so it must be a quoted SQL date literal or NULL. The
    ''' insert runs in objTrans.
    ''' </summary>
    Public Shared Function InsertDataIntoMatchingSelectDocumentTempTable(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal staffID As Integer, ByVal docID As Integer, ByVal docShopID As Integer, ByVal fromDocID As Integer, ByVal fromDocShopID As Integer, ByVal toDocID As Integer, ByVal toDocShopID As Integer, ByVal docDate As String) As Integer
        Dim sql As String
        sql = "Insert INTO MatchingSelectDocumentTemp" & staffID & "(DocumentID, DocumentShopID, FromDocumentID, " & _
            " FromDocumentShopID, ToDocumentID, ToDocumentShopID, DocumentDate) " & _
            " VALUES(" & docID & ", " & docShopID & ", " & fromDocID & _
            ", " & fromDocShopID & ", " & toDocID & ", " & toDocShopID & ", " & docDate & ") "
        dbUtil.sqlExecute(sql, objCnn, objTrans)
    End Function

    ''' <summary>
    ''' Leaves DocumentDate NULL and runs outside any transaction.
    ''' </summary>
    Public Shared Function InsertDataIntoMatchingSelectDocumentTempTable(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal staffID As Integer, ByVal docID As Integer, ByVal docShopID As Integer, ByVal fromDocID As Integer, ByVal fromDocShopID As Integer, ByVal toDocID As Integer, ByVal toDocShopID As Integer) As Integer
        Dim sql As String
        sql = "Insert INTO MatchingSelectDocumentTemp" & staffID & "(DocumentID, DocumentShopID, FromDocumentID, " & _
            " FromDocumentShopID, ToDocumentID, ToDocumentShopID) " & _
            " VALUES(" & docID & ", " & docShopID & ", " & fromDocID & _
            ", " & fromDocShopID & ", " & toDocID & ", " & toDocShopID & ") "
        dbUtil.sqlExecute(sql, objCnn)
    End Function
    ''' <summary>
    ''' Empties the table without dropping it, inside objTrans, so it can be refilled for another
    ''' group.
    ''' </summary>
    Public Shared Function ClearAllDataIntoMatchingSelectDocumentTempTable(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal staffID As Integer) As Integer
        Dim sql As String
        sql = "Delete From MatchingSelectDocumentTemp" & staffID
        dbUtil.sqlExecute(sql, objCnn, objTrans)
    End Function


    ''' <summary>
    ''' Copies the detail lines of each DocumentID in the matching table into DocDetail or
    ''' DocDetailTemp, re-keyed to that row's From or To document. DocDetailID is kept from the
    ''' source line, and lines whose UnitSmallAmount is 0 are skipped. A document that appears in
    ''' several matching rows has its lines copied once for each row.
    ''' </summary>
    Public Shared Function CreateDocDetailBaseOnGroupOfDocument(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal staffID As Integer, ByVal toDocDetailTempTable As Boolean, ByVal useFromDocumentID As Boolean) As Integer
        Dim docDetailTemp As String
        If toDocDetailTempTable Then
            docDetailTemp = " DocDetailTemp "
        Else
            docDetailTemp = " DocDetail "
        End If
        Dim returnDocAndShop As String
        If useFromDocumentID Then
            returnDocAndShop = "md.FromDocumentID, md.FromDocumentShopID"
        Else
            returnDocAndShop = "md.ToDocumentID, md.ToDocumentShopID"
        End If

        Dim sql As String
        sql = "Insert INTO " & docDetailTemp & " (DocDetailID, DocumentID, ShopID, ProductID, ProductUnit, ProductAmount, " & _
            " ProductDiscount, ProductDiscountAmount, ProductPricePerUnit, ProductTax, ProductTaxType, " & _
            " ProductTaxIn, MarkUp, PricePerUnitBeforeMark, UnitName, UnitSmallAmount, UnitID, ProductNetPrice) " & _
            "Select dd.DocDetailID, " & returnDocAndShop & ", " & _
            "ProductID, ProductUnit, ProductAmount, " & _
            " ProductDiscount, ProductDiscountAmount, ProductPricePerUnit, ProductTax, ProductTaxType, " & _
            " ProductTaxIn, MarkUp, PricePerUnitBeforeMark, UnitName, UnitSmallAmount, UnitID, ProductNetPrice " & _
            "From DocDetail dd, MatchingSelectDocumentTemp" & staffID & " md " & _
            "Where dd.DocumentID = md.DocumentID AND dd.ShopID = md.DocumentShopID " & _
            "AND dd.UnitSmallAmount <> 0 "
        dbUtil.sqlExecute(sql, objCnn, objTrans)
    End Function

    ''' <summary>
    ''' Drops the per-staff matching table, and does nothing if it is already gone.
    ''' </summary>
    Public Shared Function DropMatchingSelectDocumentTempTable(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal staffID As Integer) As Integer
        Dim sql As String
        sql = "Drop Table If Exists MatchingSelectDocumentTemp" & staffID & ";"
        dbUtil.sqlExecute(sql, objCnn)
    End Function

    ''' <summary>
    ''' For each From document in the matching table, returns the materials whose small-unit amount
    ''' is not yet used up by documents that refer to it. The From document's detail amounts are
    ''' added, the amounts of each referring document whose status is not 0 or 99 are subtracted,
    ''' and only positive totals are kept. Example: 10 on the From document, less 4 and 3 in two
    ''' referring documents, leaves 3, while 10 less 10 is dropped. Every step runs in objTrans.
    ''' </summary>
    Public Shared Function GetDocumentHasMaterialAmountLeftFromGroupOfReferDocument(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal staffID As Integer) As DataTable
        Dim sql As String
        ' A temporary table exists only on this connection, and dropping first clears one left on
        ' the same connection.
        sql = "Drop Temporary Table If Exists DocDetailReferFrom" & staffID & ";"
        dbUtil.sqlExecute(sql, objCnn, objTrans)

        sql = "Create Temporary Table If Not Exists DocDetailReferFrom" & staffID & " (DocumentID int NOT NULL, DocShopID int NOT NULL, MaterialID int NOT NULL, " & _
        " MaterialSmallAmount decimal(18,4), UnitSmallID int NOT NULL); "
        dbUtil.sqlExecute(sql, objCnn, objTrans)

        sql = "Insert INTO DocDetailReferFrom" & staffID & "(DocumentID, DocShopID, MaterialID, " & _
        " MaterialSmallAmount, UnitSmallID) " & _
            "Select dd.DocumentID, dd.ShopID, dd.ProductID, Sum(dd.UnitSmallAmount), dd.ProductUnit " & _
            "From DocDetail dd, MatchingSelectDocumentTemp" & staffID & " md " & _
            "Where dd.DocumentID = md.FromDocumentID AND dd.ShopID = md.FromDocumentShopID Group by dd.DocumentID, dd.ShopID, dd.ProductID, dd.ProductUnit "
        dbUtil.sqlExecute(sql, objCnn, objTrans)

        ' Referring amounts go in negated so the later Sum nets them against the source amounts.
        ' Grouping is by ProductUnit too, so the same material in a different unit does not net
        ' off.
        sql = "Insert INTO DocDetailReferFrom" & staffID & "(DocumentID, DocShopID, MaterialID, " & _
        " MaterialSmallAmount, UnitSmallID) " & _
            "Select d.DocumentIDRef, d.DocIDRefShopID, dd.ProductID, - Sum(dd.UnitSmallAmount), ProductUnit " & _
            "From Document d, DocDetail dd, MatchingSelectDocumentTemp" & staffID & " md " & _
            "Where d.DocumentIDRef = md.FromDocumentID AND d.DocIDRefShopID = md.FromDocumentShopID " & _
            "AND  d.DocumentID = dd.DocumentID AND dd.ShopID = d.ShopID AND d.DocumentStatus NOT IN (0,99) " & _
            "AND  d.DocumentIDRef <> 0 Group by d.DocumentIDRef, d.DocIDRefShopID, dd.ProductID, dd.ProductUnit "
        dbUtil.sqlExecute(sql, objCnn, objTrans)

        ' The sum column has no alias, so callers must read it by position or by the name the
        ' server generates.
        sql = "Select DocumentID, DocShopID, MaterialID, Sum(MaterialSmallAmount), UnitSmallID From DocDetailReferFrom" & staffID & " Group by DocumentID, DocShopID, MaterialID, UnitSmallID Having Sum(MaterialSmallAmount) > 0 Order by DocShopID, DocumentID "

        GetDocumentHasMaterialAmountLeftFromGroupOfReferDocument = dbUtil.List(sql, objCnn, objTrans)
        sql = "Drop Temporary Table If Exists DocDetailReferFrom" & staffID & ";"
        dbUtil.sqlExecute(sql, objCnn, objTrans)

    End Function

    'for report
    Private Overloads Shared Sub DropMaterialOrderingTempTableForReport(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal staffID As Integer)
        ' Removes the three per-staff ordering tables used by stock reports, and each drop does
        ' nothing if its table is absent.
        Dim sql As String
        sql = "Drop Table If Exists StockReportMaterialGroupOrdering" & staffID & ";"
        dbUtil.sqlExecute(sql, objCnn)
        sql = "Drop Table If Exists StockReportMaterialDeptOrdering" & staffID & ";"
        dbUtil.sqlExecute(sql, objCnn)
        sql = "Drop Table If Exists StockReportMaterialOrdering" & staffID & ";"
        dbUtil.sqlExecute(sql, objCnn)

    End Sub

End Class
