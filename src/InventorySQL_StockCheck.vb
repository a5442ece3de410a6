' Shared helpers on the partial InventorySQL class that change or inspect stock documents through
' CDBUtil, using SQL built by string concatenation. ReferedDocument sets a document to status 3
' and resets its export flags, and the delete helpers remove Document rows and their DocDetail
' lines, found either by a back-reference or by a batch ID. ReferedDocument and
' DeleteDocumentThatReferFromThisDocument each have one overload that runs inside objTrans and one
' that does not. The two check methods work through scratch tables whose names end in staffID, so
' calls for different staff use separate tables. Later statements read tables filled by earlier
' ones, so their order matters.
Imports POSMySQL.POSControl
Imports pRoMiSeUtil.pRoMiSeUtil
Imports MySql.Data
Imports MySql.Data.MySqlClient
Imports POSDBSQLFront
Imports POSConstants
Imports POSInventoryLangModule.LangModule
Imports clsGenerateSQLStatment
Imports POSDocumentNumberModule
Imports POSTypeClass
Imports CostingClass

Partial Class InventorySQL
    ''' <summary>
    ''' Sets DocumentStatus to 3, writes referBy into both ReceiveBy and UpdateBy, stores newSend
    ''' and resets both export flags to 0, with no transaction. updateDate is concatenated as it is,
    ''' so it must already be valid SQL for a date value, quotes included.
    ''' </summary>
    Public Shared Function ReferedDocument(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal docID As Integer, ByVal docShopID As Integer, ByVal referBy As Integer, ByVal newSend As Integer, ByVal updateDate As String, ByVal hasIsUpdateDocDetail As Boolean) As Integer
        Dim sqlIsUpdateDocDetail As String

        ' The fragment starts with a comma and ends with a space, so the statement stays valid
        ' whether or not IsUpdateDocDetail is added before Where.
        If hasIsUpdateDocDetail = True Then
            sqlIsUpdateDocDetail = ", IsUpdateDocDetail = 0 "
        Else
            sqlIsUpdateDocDetail = ""
        End If

        Dim sqlStr As String = "Update Document Set DocumentStatus = 3, ReceiveBy = " & referBy & ", UpdateBy = " & referBy & _
                               ",UpdateDate = " & updateDate & ", NewSend = " & newSend & _
                                ", AlreadyExportToHQ = 0, AlreadyExportToBranch = 0 " & sqlIsUpdateDocDetail & _
                                "Where DocumentID = " & docID & " AND ShopID = " & docShopID
        dbUtil.sqlExecute(sqlStr, objCnn)

    End Function

    ''' <summary>
    ''' Same update as the overload above, but run on objTrans so it commits or rolls back together
    ''' with the caller's other statements.
    ''' </summary>
    Public Shared Function ReferedDocument(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal docID As Integer, ByVal docShopID As Integer, ByVal referBy As Integer, ByVal newSend As Integer, ByVal updateDate As String, ByVal hasIsUpdateDocDetail As Boolean) As Integer
        Dim sqlIsUpdateDocDetail As String

        If hasIsUpdateDocDetail = True Then
            sqlIsUpdateDocDetail = ", IsUpdateDocDetail = 0 "
        Else
            sqlIsUpdateDocDetail = ""
        End If

        Dim sqlStr As String = "Update Document Set DocumentStatus = 3, ReceiveBy = " & referBy & ", UpdateBy = " & referBy & _
                               ",UpdateDate = " & updateDate & ", NewSend = " & newSend & _
                                ", AlreadyExportToHQ = 0, AlreadyExportToBranch = 0 " & sqlIsUpdateDocDetail & _
                                "Where DocumentID = " & docID & " AND ShopID = " & docShopID
        dbUtil.sqlExecute(sqlStr, objCnn, objTrans)

    End Function

    ''' <summary>
    ''' Lists documents of type docTypeID whose DocumentIDRef and DocIDRefShopID point at docID and
    ''' docShopID. For each one it deletes the Document row and then its DocDetail lines, matching
    ''' on DocumentID and ShopID together, as the Select returned them.
    ''' </summary>
    Public Shared Function DeleteDocumentThatReferFromThisDocument(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal docID As Integer, ByVal docShopID As Integer, ByVal docTypeID As Integer) As Integer
        ' Check and delete Document that was reference from this document.
        Dim sqlStr As String = "Select DocumentID, ShopID From Document Where DocumentIDRef = " & docID & " AND DocIDRefShopID = " & docShopID & _
                               " AND  DocumentTypeID = " & docTypeID
        Dim dtDocReferFromKTL As DataTable = dbUtil.List(sqlStr, objCnn, objTrans)

        Dim iCount As Integer
        ' With no referring documents the loop body never runs. Every delete goes through
        ' objTrans, so the caller can roll back all of them together.
        For iCount = 0 To dtDocReferFromKTL.Rows.Count - 1
            sqlStr = "Delete From Document Where DocumentID = " & dtDocReferFromKTL.Rows(iCount).Item("DocumentID") & _
                           " AND ShopID = " & dtDocReferFromKTL.Rows(iCount).Item("ShopID")
            dbUtil.sqlExecute(sqlStr, objCnn, objTrans)

            sqlStr = "Delete From DocDetail Where DocumentID = " & dtDocReferFromKTL.Rows(iCount).Item("DocumentID") & _
                          " AND ShopID = " & dtDocReferFromKTL.Rows(iCount).Item("ShopID")
            dbUtil.sqlExecute(sqlStr, objCnn, objTrans)
        Next

    End Function

    ''' <summary>
    ''' Same delete pattern, but the documents are chosen by DocumentBatchID and
    ''' DocumentBatchShopID. Only documents of docTypeID are removed, and documents of other types
    ''' in the same batch stay.
    ''' </summary>
    Public Shared Function DeleteDocumentFromDocumentBatch(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal docBatchID As Integer, ByVal docBatchShopID As Integer, ByVal docTypeID As Integer) As Integer
        Dim sqlStr As String = "Select DocumentID, ShopID From Document Where DocumentBatchID = " & docBatchID & " AND DocumentBatchShopID = " & docBatchShopID & _
                               " AND  DocumentTypeID = " & docTypeID
        Dim dtDocReferFromKTL As DataTable = dbUtil.List(sqlStr, objCnn, objTrans)

        Dim iCount As Integer
        For iCount = 0 To dtDocReferFromKTL.Rows.Count - 1
            sqlStr = "Delete From Document Where DocumentID = " & dtDocReferFromKTL.Rows(iCount).Item("DocumentID") & _
                           " AND ShopID = " & dtDocReferFromKTL.Rows(iCount).Item("ShopID")
            dbUtil.sqlExecute(sqlStr, objCnn, objTrans)

            sqlStr = "Delete From DocDetail Where DocumentID = " & dtDocReferFromKTL.Rows(iCount).Item("DocumentID") & _
                          " AND ShopID = " & dtDocReferFromKTL.Rows(iCount).Item("ShopID")
            dbUtil.sqlExecute(sqlStr, objCnn, objTrans)
        Next

    End Function

    ''' <summary>
    ''' Overload without a transaction. Each delete runs on its own, so no rollback covers the whole
    ''' loop.
    ''' </summary>
    Public Shared Function DeleteDocumentThatReferFromThisDocument(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal docID As Integer, ByVal docShopID As Integer, ByVal docTypeID As Integer) As Integer
        ' Check and delete Document that was reference from this document.
        Dim sqlStr As String = "Select DocumentID, ShopID From Document Where DocumentIDRef = " & docID & " AND DocIDRefShopID = " & docShopID & _
                               " AND  DocumentTypeID = " & docTypeID
        Dim dtDocReferFromKTL As DataTable = dbUtil.List(sqlStr, objCnn)

        Dim iCount As Integer
        For iCount = 0 To dtDocReferFromKTL.Rows.Count - 1
            sqlStr = "Delete From Document Where DocumentID = " & dtDocReferFromKTL.Rows(iCount).Item("DocumentID") & _
                           " AND ShopID = " & dtDocReferFromKTL.Rows(iCount).Item("ShopID")
            dbUtil.sqlExecute(sqlStr, objCnn)

            sqlStr = "Delete From DocDetail Where DocumentID = " & dtDocReferFromKTL.Rows(iCount).Item("DocumentID") & _
                          " AND ShopID = " & dtDocReferFromKTL.Rows(iCount).Item("ShopID")
            dbUtil.sqlExecute(sqlStr, objCnn)
        Next

    End Function

    ''' <summary>
    ''' Returns True when at least one product and unit on the referenced document still has a
    ''' positive amount that documents referring to it do not cover. Source totals go into a scratch
    ''' table as positive rows and referring totals as negative rows, and the rows are then netted.
    ''' </summary>
    Public Shared Function TestReferedDocumentHasMaterialAmountLeft(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal docRefID As Integer, ByVal docRefShopID As Integer, ByVal staffID As Integer) As Boolean
        Dim dtResult As DataTable
        ' The table name carries staffID so that calls for different staff use separate
        ' scratch tables; two calls with the same staffID at once on one connection would
        ' share one table. It is a temporary table, and in MySQL DROP TEMPORARY TABLE and
        ' CREATE TEMPORARY TABLE do not commit objTrans.
        Dim sqlStr As String = "Drop Temporary Table If Exists DocDetailReferFrom" & staffID & ";"
        dbUtil.sqlExecute(sqlStr, objCnn, objTrans)

        sqlStr = "Create Temporary Table If Not Exists DocDetailReferFrom" & staffID & _
                 " (MaterialID int NOT NULL, MaterialSmallAmount decimal(18,4), UnitSmallID int NOT NULL); "
        dbUtil.sqlExecute(sqlStr, objCnn, objTrans)

        ' Columns map by position, so ProductID, the summed UnitSmallAmount and ProductUnit land
        ' in MaterialID, MaterialSmallAmount and UnitSmallID.
        sqlStr = "Insert INTO DocDetailReferFrom" & staffID & _
                 " Select ProductID, Sum(UnitSmallAmount), ProductUnit From DocDetail Where DocumentID = " & docRefID & _
                 " AND ShopID = " & docRefShopID & " Group by ProductID, ProductUnit "
        dbUtil.sqlExecute(sqlStr, objCnn, objTrans)

        ' Adds one negative row per product and unit, holding the total on documents that
        ' refer to the source, skipping status 0 and 99. Only products and units that the
        ' source document has are kept. For example, source 10, referring
        ' documents 4 and 3, gives rows 10 and -7.
        sqlStr = "Insert INTO DocDetailReferFrom" & staffID & _
                 " Select dd.ProductID, - Sum(dd.UnitSmallAmount), ProductUnit From Document d, DocDetail dd" & _
                 " Where d.DocumentIDRef = " & docRefID & " AND d.DocIDRefShopID = " & docRefShopID & _
                 " AND  d.DocumentID = dd.DocumentID AND dd.ShopID = d.ShopID AND d.DocumentStatus NOT IN (0,99) AND " & _
                 " EXISTS (Select 1 From DocDetail src Where src.DocumentID = " & docRefID & " AND src.ShopID = " & docRefShopID & _
                 " AND src.ProductID = dd.ProductID AND src.ProductUnit = dd.ProductUnit) Group by dd.ProductID, dd.ProductUnit "
        dbUtil.sqlExecute(sqlStr, objCnn, objTrans)

        ' Nets the rows per material and unit, and Having keeps only those still above zero. If
        ' the referring documents totalled 12 against a source of 10, the net of -2 is dropped, so
        ' over-coverage never counts as amount left.
        sqlStr = "Select MaterialID, Sum(MaterialSmallAmount), UnitSmallID From DocDetailReferFrom" & staffID & _
                 " Group by MaterialID, UnitSmallID Having Sum(MaterialSmallAmount) > 0 "
        dtResult = dbUtil.List(sqlStr, objCnn, objTrans)

        ' Dropped before returning so the next call with this staffID on the connection starts
        ' empty. The drop at the start also clears any table an earlier call left behind.
        sqlStr = "Drop Temporary Table If Exists DocDetailReferFrom" & staffID & ";"
        dbUtil.sqlExecute(sqlStr, objCnn, objTrans)

        If dtResult.Rows.Count = 0 Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Checks the material amounts of this document, or of every document listed in
    ''' MatchingSelectDocumentTemp with this staffID, against stock at docDate. Stock is counted
    ''' from the latest type 10 document onward. Rows go to dtNotEnoughStock, and the method returns
    ''' True only when that table is empty. Its scratch tables are ordinary tables that are dropped
    ''' and recreated on each call and still exist after it returns.
    ''' </summary>
    Public Shared Function CheckMaterialInStockAndCalculateAveragePricePerUnitForTransfer(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal docID As Integer, ByVal docShopID As Integer, ByVal docDate As String, ByVal productLevelID As Integer, ByVal staffID As Integer, ByVal isFromMatchingTable As Boolean, ByVal isAutoCreateDRO As Boolean, ByVal listOnlyNotEnoughStock As Boolean, ByRef dtNotEnoughStock As DataTable) As Boolean
        Dim dtResult As DataTable
        Dim iCount As Integer
        ' docDate is concatenated as it is, so it must already be a SQL date literal, like the
        ' startDate values built with FormatDateForMySQL below.
        Dim sqlStr As String = "Select Max(DocumentDate) as DocumentDate From Document Where DocumentTypeID = 10 AND DocumentStatus = 2 AND ProductLevelID = " & productLevelID & _
                               " AND DocumentDate <= " & docDate
        dtResult = dbUtil.List(sqlStr, objCnn)

        Dim startDate, sqlNotEnough As String
        ' In SQL, Max over no rows gives one row holding NULL, hence the IsDBNull branch. Both no
        ' row and NULL fall back to five years before today.
        If dtResult.Rows.Count = 0 Then
            startDate = FormatDateForMySQL(Now.AddYears(-5).Date)
        ElseIf IsDBNull(dtResult.Rows(0)("DocumentDate")) Then
            startDate = FormatDateForMySQL(Now.AddYears(-5).Date)
        Else
            startDate = FormatDateForMySQL(CDate(dtResult.Rows(0)("DocumentDate")))
        End If

        sqlStr = "Drop Table If Exists DocDetailForThisDocument" & staffID & ";"
        dbUtil.sqlExecute(sqlStr, objCnn)
        sqlStr = "Create Table If Not Exists DocDetailForThisDocument" & staffID & _
                 " (DocumentID int NOT NULL, DocShopID int NOT NULL, DocDetailID int NOT NULL, " & _
                 "  MaterialID int NOT NULL, MaterialAmount decimal(18,4), UnitSmallAmount decimal(18,4), " & _
                 "  UnitID int NOT NULL, UnitSmallID int NOT NULL, ProductNetPrice decimal(18,4)); "
        dbUtil.sqlExecute(sqlStr, objCnn)

        ' The matching path reads detail lines for every document in MatchingSelectDocumentTemp
        ' with this staffID, so that table must already exist and be filled before this call.
        If Not isFromMatchingTable Then
            sqlStr = "Insert INTO DocDetailForThisDocument" & staffID & _
                     "  Select DocumentID, ShopID, DocDetailID, ProductID, ProductAmount, UnitSmallAmount, UnitID, " & _
                     " ProductUnit, ProductNetPrice  From DocDetail  Where DocumentID = " & docID & " AND ShopID = " & docShopID
        Else
            sqlStr = "Insert INTO DocDetailForThisDocument" & staffID & _
                     "  Select dd.DocumentID, dd.ShopID, dd.DocDetailID, dd.ProductID, dd.ProductAmount, " & _
                     " dd.UnitSmallAmount, dd.UnitID, dd.ProductUnit, dd.ProductNetPrice  From DocDetail dd, MatchingSelectDocumentTemp" & staffID & _
                     " mt  Where dd.DocumentID = mt.DocumentID AND dd.ShopID = mt.DocumentShopID "
        End If
        dbUtil.sqlExecute(sqlStr, objCnn)

        sqlStr = "Drop Table If Exists SumMaterialThisDocument" & staffID & ";"
        dbUtil.sqlExecute(sqlStr, objCnn)
        sqlStr = "Create Table If Not Exists SumMaterialThisDocument" & staffID & _
                 " (DocumentID int NOT NULL, DocShopID int NOT NULL, MaterialID int NOT NULL, SummaryAmount decimal(18,4)); "
        dbUtil.sqlExecute(sqlStr, objCnn)

        ' With isAutoCreateDRO, every SummaryAmount is written as 0. The SummaryAmount <> 0 filter
        ' below then drops every row, so with listOnlyNotEnoughStock the method returns True.
        If Not isAutoCreateDRO Then
            sqlStr = "Sum(UnitSmallAmount) "
        Else
            sqlStr = " 0 "
        End If
        ' Rows are grouped per document and material, so two lines of 5 and 7 for one material on
        ' one document become a single row of 12.
        sqlStr = "Insert INTO SumMaterialThisDocument" & staffID & _
                 "(DocumentID, DocShopID, MaterialID, SummaryAmount) Select DocumentID, DocShopID, MaterialID, " & sqlStr & _
                 "From DocDetailForThisDocument" & staffID & " Group by DocumentID, DocShopID, MaterialID "
        dbUtil.sqlExecute(sqlStr, objCnn)

        sqlStr = "Drop Table If Exists DocumentForCalculateStock" & staffID & ";"
        dbUtil.sqlExecute(sqlStr, objCnn)
        ' The index on DocumentID and ShopID matches the per-document deletes and the join with
        ' DocDetail below.
        sqlStr = "Create Table If Not Exists DocumentForCalculateStock" & staffID & _
                 " (DocumentID int NOT NULL, ShopID int NOT NULL, DocumentTypeID int NOT NULL, " & _
                 "  MovementInStock tinyint NOT NULL); "
        dbUtil.sqlExecute(sqlStr, objCnn)
        sqlStr = "ALTER TABLE DocumentForCalculateStock" & staffID & " ADD INDEX DocumentIndex (DocumentID, ShopID);"
        dbUtil.sqlExecute(sqlStr, objCnn)

        ' The first part takes status-2 documents for the level dated from startDate to docDate,
        ' excluding type 10, whose type has nonzero MovementInStock and appears in
        ' DocumentTypeGroupValue. The second part adds only type 10 documents dated exactly
        ' startDate, so earlier ones are left out. UNION without ALL also removes duplicate rows
        ' that the join with DocumentTypeGroupValue can produce. DocumentType is read with LangID
        ' 1 and ComputerID 0, matched per shop.
        sqlStr = "Insert INTO DocumentForCalculateStock" & staffID & _
                 " Select d.DocumentID, d.ShopID, d.DocumentTypeID, dt.MovementInStock From Document d, DocumentType dt, DocumentTypeGroupValue dg Where d.ProductLevelID = " & productLevelID & _
                 " AND DocumentStatus = 2 AND  d.DocumentDate >= " & startDate & " AND d.DocumentDate <= " & docDate & _
                 " AND dt.LangID = 1 AND dt.ComputerID = 0 AND  d.ShopID = dt.ShopID AND d.DocumentTypeID = dt.DocumentTypeID AND dt.MovementInStock <> 0 AND " & _
                 " dt.DocumentTypeID = dg.DocumentTypeID AND d.DocumentTypeID NOT IN (10)  UNION "
        sqlStr = sqlStr & "Select d.DocumentID, d.ShopID, d.DocumentTypeID, dt.MovementInStock From Document d, DocumentType dt Where d.ProductLevelID = " & productLevelID & _
                 " AND DocumentStatus = 2 AND  d.DocumentDate = " & startDate & _
                 " AND dt.LangID = 1 AND dt.ComputerID = 0 AND  d.ShopID = dt.ShopID AND d.DocumentTypeID = dt.DocumentTypeID AND dt.MovementInStock <> 0 AND " & _
                 " dt.DocumentTypeID = 10 "
        dbUtil.sqlExecute(sqlStr, objCnn)

        ' The documents being checked are removed from the movement list, so a status-2 document
        ' does not count its own lines as stock already moved.
        sqlStr = "Select Distinct DocumentID, DocShopID From SumMaterialThisDocument" & staffID
        dtResult = dbUtil.List(sqlStr, objCnn)
        For iCount = 0 To dtResult.Rows.Count - 1
            sqlStr = " Delete From DocumentForCalculateStock" & staffID & " Where DocumentID = " & dtResult.Rows(iCount)("DocumentID") & _
                     " AND ShopID = " & dtResult.Rows(iCount)("DocShopID")
            dbUtil.sqlExecute(sqlStr, objCnn)
        Next

        sqlStr = "Drop Table If Exists MaterialForCalculateStock" & staffID & ";"
        dbUtil.sqlExecute(sqlStr, objCnn)
        sqlStr = "Create Table If Not Exists MaterialForCalculateStock" & staffID & " (MaterialID int NOT NULL); "
        dbUtil.sqlExecute(sqlStr, objCnn)
        sqlStr = "Insert INTO MaterialForCalculateStock" & staffID & " Select Distinct MaterialID From SumMaterialThisDocument" & staffID
        dbUtil.sqlExecute(sqlStr, objCnn)

        sqlStr = "Drop Table If Exists CurrentAllMaterailInStock" & staffID & ";"
        dbUtil.sqlExecute(sqlStr, objCnn)
        sqlStr = "Create Table If Not Exists CurrentAllMaterailInStock" & staffID & _
                 " (MaterialID int NOT NULL PRIMARY KEY, CurrentAmount decimal(18,4), MaterialPrice decimal(18,4)); "
        dbUtil.sqlExecute(sqlStr, objCnn)
        ' Net stock per product is the sum of MovementInStock times UnitSmallAmount. For example,
        ' 50 on a type with movement 1 and 20 on a type with movement -1 give 30. MaterialPrice
        ' nets ProductNetPrice with the same signs. Grouping by ProductID keeps the primary key
        ' unique.
        sqlStr = "Insert INTO CurrentAllMaterailInStock" & staffID & _
                 " Select dd.ProductID, Sum(d.MovementInStock * dd.UnitSmallAmount), " & _
                 " Sum(d.MovementInStock * dd.ProductNetPrice) From DocumentForCalculateStock" & staffID & _
                 " d, DocDetail dd Where d.DocumentID = dd.DocumentID AND d.ShopID = dd.ShopID Group by dd.ProductID "
        dbUtil.sqlExecute(sqlStr, objCnn)

        sqlStr = "Drop Table If Exists CurrentMaterailInStock" & staffID & ";"
        dbUtil.sqlExecute(sqlStr, objCnn)
        sqlStr = "Create Table If Not Exists CurrentMaterailInStock" & staffID & _
                 " (MaterialID int NOT NULL, CurrentAmount decimal(18,4), MaterialPrice decimal(18,4)); "
        dbUtil.sqlExecute(sqlStr, objCnn)
        ' Keeps stock rows only for materials this check asks about.
        sqlStr = "Insert INTO CurrentMaterailInStock" & staffID & _
                 " Select dd.MaterialID, CurrentAmount, MaterialPrice From CurrentAllMaterailInStock" & staffID & _
                 " dd, MaterialForCalculateStock" & staffID & " m Where dd.MaterialID = m.MaterialID  "
        dbUtil.sqlExecute(sqlStr, objCnn)

        If Not isFromMatchingTable Then
            If listOnlyNotEnoughStock Then
                sqlNotEnough = " AND ((cm.CurrentAmount < sm.SummaryAmount) OR (cm.CurrentAmount Is NULL)) AND sm.SummaryAmount <> 0 "
            Else
                sqlNotEnough = " "
            End If
            ' The left join leaves CurrentAmount NULL for a material with no movement in the
            ' window, and the filter counts that as not enough. A TransferAmount of 12 against a
            ' CurrentAmount of 8 is listed. The joins give one row per non-deleted UnitRatio of
            ' the material's small unit, largest UnitSmallRatio first, so a material can appear
            ' several times; a material with no such ratio drops out of the result.
            sqlStr = "Select sm.MaterialID, m.MaterialCode, m.MaterialName, sm.SummaryAmount as TransferAmount, " & _
                     "  cm.CurrentAmount, us.UnitSmallID, " & _
                     "  us.UnitSmallName, ul.UnitLargeID, ul.UnitLargeName, ur.UnitLargeRatio, ur.UnitSmallRatio From Materials m JOIN UnitSmall us ON m.UnitSmallID = us.UnitSmallID " & _
                     " JOIN UnitRatio ur ON us.UnitSmallID = ur.UnitSmallID " & _
                     " JOIN UnitLarge ul ON ur.UnitLargeID = ul.UnitLargeID " & _
                     " JOIN SumMaterialThisDocument" & staffID & " sm ON m.MaterialID = sm.MaterialID " & _
                     " LEFT OUTER JOIN CurrentMaterailInStock" & staffID & " cm ON sm.MaterialID = cm.MaterialID Where ur.Deleted = 0 " & sqlNotEnough & _
                     "Order by MaterialName, sm.MaterialID, ur.UnitSmallRatio DESC "
        Else
            ' Amounts are summed across all selected documents per material, so amounts of 4 and 6
            ' on two documents are checked together as 10.
            sqlStr = "Drop Table If Exists SumMaterialAllDocument" & staffID & ";"
            dbUtil.sqlExecute(sqlStr, objCnn)
            sqlStr = "Create Table If Not Exists SumMaterialAllDocument" & staffID & " (MaterialID int NOT NULL, SummaryAmount decimal(18,4)); "
            dbUtil.sqlExecute(sqlStr, objCnn)
            sqlStr = "Insert INTO SumMaterialAllDocument" & staffID & _
                     " Select MaterialID, Sum(SummaryAmount) From SumMaterialThisDocument" & staffID & " Group by MaterialID "
            dbUtil.sqlExecute(sqlStr, objCnn)

            If listOnlyNotEnoughStock Then
                sqlNotEnough = " AND ((cm.CurrentAmount < sm.SummaryAmount) OR (cm.CurrentAmount Is NULL)) AND sm.SummaryAmount <> 0 "
            Else
                sqlNotEnough = " "
            End If
            sqlStr = "Select sm.MaterialID, m.MaterialCode, m.MaterialName, sm.SummaryAmount as TransferAmount, " & _
                     "  cm.CurrentAmount, us.UnitSmallID, " & _
                     "  us.UnitSmallName, ul.UnitLargeID, ul.UnitLargeName, ur.UnitLargeRatio, ur.UnitSmallRatio From Materials m JOIN UnitSmall us ON m.UnitSmallID = us.UnitSmallID " & _
                     " JOIN UnitRatio ur ON us.UnitSmallID = ur.UnitSmallID " & _
                     " JOIN UnitLarge ul ON ur.UnitLargeID = ul.UnitLargeID " & _
                     " JOIN SumMaterialAllDocument" & staffID & " sm ON  m.MaterialID = sm.MaterialID " & _
                     " LEFT OUTER JOIN CurrentMaterailInStock" & staffID & " cm ON sm.MaterialID = cm.MaterialID Where ur.Deleted = 0 " & sqlNotEnough & _
                     "Order by MaterialName, sm.MaterialID, ur.UnitSmallRatio DESC "
        End If
        ' Without listOnlyNotEnoughStock every material that passes the joins is listed, so the
        ' method returns False whenever there is any such material.
        dtNotEnoughStock = dbUtil.List(sqlStr, objCnn)

        If dtNotEnoughStock.Rows.Count > 0 Then
            Return False
        Else
            Return True
        End If
    End Function
End Class
