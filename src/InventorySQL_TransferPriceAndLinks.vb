Imports MySql.Data.MySqlClient
Imports POSMySQL.POSControl
Imports POSMySQL.POSDBSQLFront
Imports pRoMiSeUtil.pRoMiSeUtil
Imports MySql.Data

Partial Class InventorySQL

    ''' <summary>
    ''' Returns, for each material ID in groupOfMaterialID, its code, name, tax type and a stock
    ''' amount. The amount is summed from approved document lines of one product level since the
    ''' latest type-10 document. groupOfMaterialID goes into IN (...) as written, so it must be a
    ''' comma-separated list of IDs. Both work tables carry staffID in their names, so two staff
    ''' members running this at once use separate tables.
    ''' </summary>
    Public Shared Function GetMaterialAndAddAmountForRefillStock(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal productLevelID As Integer, _
                                      ByVal groupOfMaterialID As String, ByVal staffID As Integer) As DataTable
        Dim strSQL As String
        Dim dtDocIDRef As DataTable
        Dim dtResult As DataTable
        Dim fromDate As String
        ' MAX without GROUP BY yields one row even when no document matches, and its DocumentDate
        ' is then NULL. The IsDBNull branch is therefore the usual "none found" path, not the
        ' Rows.Count check.
        strSQL = "Select Max(DocumentDate) as DocumentDate From Document Where DocumentTypeID = 10 AND DocumentStatus = 2 AND ProductLevelID = " & productLevelID
        dtDocIDRef = dbUtil.List(strSQL, objCnn)
        If dtDocIDRef.Rows.Count = 0 Then
            ' With no starting document, lines from documents up to five years old, counted from
            ' midnight today, enter the sum.
            fromDate = FormatDateForMySQL(Now.AddYears(-5).Date)
        Else
            If IsDBNull(dtDocIDRef.Rows(0).Item("DocumentDate")) Then
                fromDate = FormatDateForMySQL(Now.AddYears(-5).Date)
            Else
                ' fromDate is concatenated directly into the SQL below, so the formatter's output
                ' must already be a complete date literal for MySQL.
                fromDate = FormatDateForMySQL(dtDocIDRef.Rows(0).Item("DocumentDate"))
            End If
        End If
        ' Dropping first means rows left by an earlier run that stopped before its clean-up are
        ' never added to this run's totals.
        strSQL = "Drop Table If Exists DocumentForCalculateRefillStock" & staffID & ";"
        dbUtil.sqlExecute(strSQL, objCnn)
        strSQL = "Create Table If Not Exists DocumentForCalculateRefillStock" & staffID & " (DocumentID int NOT NULL, " & _
                "ShopID int NOT NULL, " & _
                "DocumentTypeID int NOT NULL,  " & _
                " MovementInStock tinyint NOT NULL); "
        dbUtil.sqlExecute(strSQL, objCnn)
        'add Index 
        strSQL = "ALTER TABLE DocumentForCalculateRefillStock" & staffID & " ADD INDEX DocumentIndex (DocumentID, ShopID);"
        dbUtil.sqlExecute(strSQL, objCnn)
        ' The first half takes every stock-moving document dated from fromDate on, except type 10.
        ' The second half adds only type-10 documents dated exactly fromDate. Earlier type-10
        ' documents therefore never enter the sum, and the latest one acts as the starting point.
        ' Documents of other types dated the same day as fromDate are included by the first half.
        ' DocumentType rows are limited to LangID 1 and ComputerID 0.
        strSQL = "Insert INTO DocumentForCalculateRefillStock" & staffID & " Select d.DocumentID, d.ShopID, d.DocumentTypeID, dt.MovementInStock " & _
                     "From Document d, DocumentType dt Where d.ProductLevelID = " & productLevelID & " AND DocumentStatus = 2 AND  " & _
                     "d.DocumentDate >= " & fromDate & " AND dt.LangID = 1 AND dt.ComputerID = 0 AND  " & _
                     "d.ShopID = dt.ShopID AND d.DocumentTypeID = dt.DocumentTypeID AND dt.MovementInStock <> 0 " & _
                     "AND  d.DocumentTypeID NOT IN (10)  UNION " & _
                     "Select d.DocumentID, d.ShopID, d.DocumentTypeID, dt.MovementInStock " & _
                     "From Document d, DocumentType dt Where d.ProductLevelID = " & productLevelID & " AND DocumentStatus = 2 AND  " & _
                     "d.DocumentDate = " & fromDate & " AND dt.LangID = 1 AND dt.ComputerID = 0 AND  " & _
                     "d.ShopID = dt.ShopID AND d.DocumentTypeID = dt.DocumentTypeID AND dt.MovementInStock <> 0 " & _
                     "AND  dt.DocumentTypeID = 10 "
        dbUtil.sqlExecute(strSQL, objCnn)
        strSQL = "Drop Table If Exists CurrentMaterailInStockForRefill" & staffID & ";"
        dbUtil.sqlExecute(strSQL, objCnn)
        strSQL = "Create Table If Not Exists CurrentMaterailInStockForRefill" & staffID & " (MaterialID int NOT NULL PRIMARY KEY, " & _
                                "CurrentAmount decimal(18,4), MaterialPrice decimal(18,4)); "
        dbUtil.sqlExecute(strSQL, objCnn)
        ' Each line is signed by its document type's MovementInStock. For example, a line of 10
        ' small units in a type with movement 1 and a line of 4 in a type with movement -1 give
        ' CurrentAmount 10 - 4 = 6. MaterialPrice sums ProductNetPrice the same way. Grouping by
        ' ProductID gives one row per material, which the MaterialID primary key requires.
        strSQL = "Insert INTO CurrentMaterailInStockForRefill" & staffID & " Select dd.ProductID, Sum(d.MovementInStock * dd.UnitSmallAmount), " & _
                 " Sum(d.MovementInStock * dd.ProductNetPrice)" & _
                 " From DocumentForCalculateRefillStock" & staffID & " d, DocDetail dd Where " & _
                 "d.DocumentID = dd.DocumentID AND d.ShopID = dd.ShopID AND dd.ProductID IN (" & groupOfMaterialID & ") Group by dd.ProductID "
        dbUtil.sqlExecute(strSQL, objCnn)
        'Get table to return
        strSQL = "Select m.MaterialID, m.MaterialCode, m.MaterialName, m.MaterialTaxType, sm.CurrentAmount " & _
                  "From Materials m LEFT OUTER JOIN CurrentMaterailInStockForRefill" & staffID & " sm ON m.MaterialID = sm.MaterialID " & _
                  "Where m.MaterialID IN (" & groupOfMaterialID & ") "

        ' The left outer join keeps materials that had no counted lines. Their CurrentAmount comes
        ' back as DBNull, not 0, so callers must check for null.
        dtResult = dbUtil.List(strSQL, objCnn)

        ' The work tables are dropped only after dtResult has been read. If an earlier step
        ' throws, they stay until the drop-first steps of the next call for the same staffID.
        strSQL = "Drop Table If Exists DocumentForCalculateRefillStock" & staffID & ";"
        dbUtil.sqlExecute(strSQL, objCnn)
        strSQL = "Drop Table If Exists CurrentMaterailInStockForRefill" & staffID & ";"
        dbUtil.sqlExecute(strSQL, objCnn)
        Return dtResult

    End Function

    ''' <summary>
    ''' CompanyProfile is matched to ProductLevel by CompanyID equal to ProductLevelID, so a product
    ''' level without a profile of the same ID gives no row. ProvinceName is null when the province
    ''' has no row in langID.
    ''' </summary>
    Public Shared Function GetCompanyProfileAndAddress(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal productLevelID As Integer, _
                                        ByVal langID As Integer) As DataTable
        Dim strSQL As String
        strSQL = "Select c.*, pl.ProductLevelCode, pl.ProductLevelName, p.ProvinceName " & _
                "From CompanyProfile c INNER JOIN ProductLevel pl ON c.CompanyID = pl.ProductLevelID  " & _
                "LEFT OUTER JOIN Provinces p ON  p.ProvinceID = c.CompanyProvince AND p.LangID = " & langID & " Where pl.ProductLevelID = " & productLevelID

        Return dbUtil.List(strSQL, objCnn)
    End Function
    Public Shared Function GetDocumentMultipleLinkFromBatch(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                                       ByVal docBatchID As Integer, ByVal docBatchShopID As Integer) As DataTable
        ' Passing -1 tells the full overload to add no filter on the reference document type.
        Return GetDocumentMultipleLinkFromBatch(dbUtil, objCnn, docBatchID, docBatchShopID, -1)

    End Function
    Public Shared Function GetDocumentMultipleLinkFromBatch(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                                        ByVal docBatchID As Integer, ByVal docBatchShopID As Integer, _
                                        ByVal refFromDocTypeID As Integer) As DataTable


        Dim condString As String
        ' -1 is the sentinel for all reference types; any other value keeps only links whose
        ' ReferenceDocumentTypeID equals it.
        If refFromDocTypeID <> -1 Then
            condString = " AND dl.ReferenceDocumentTypeID = " & refFromDocTypeID & " "
        Else
            condString = " "
        End If
        Dim strSelect As String
        ' Returns the link rows of every document in one batch, found through the Document table
        ' by DocumentBatchID and DocumentBatchShopID. condString always starts and ends with a
        ' space, so "Order by" stays a separate word in both cases.
        strSelect = "Select dl.* From DocumentMultipleLink dl, Document d Where d.DocumentID = dl.DocumentID AND " & _
                  "d.ShopID = dl.ShopID AND d.DocumentBatchID = " & docBatchID & " AND  " & _
                  "d.DocumentBatchShopID = " & docBatchShopID & condString & "Order by dl.DocumentID, dl.ShopID "
        Return dbUtil.List(strSelect, objCnn)
    End Function

    ''' <summary>
    ''' Lists the links whose source is referDocID in referDocShopID, keeping only linking documents
    ''' of docTypeID. It answers which documents of that type were made from the given one.
    ''' </summary>
    Public Shared Function GetDocumentReferFromMultipleLink(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                                       ByVal referDocID As Integer, ByVal referDocShopID As Integer, ByVal docTypeID As Integer) As DataTable
        Dim strSelect As String
        strSelect = "Select * From DocumentMultipleLink Where ReferenceFromDocumentID = " & referDocID & " AND ReferenceFromShopID = " & referDocShopID & _
                           " AND  DocumentTypeID = " & docTypeID & " Order by DocumentID, ShopID "
        Return dbUtil.List(strSelect, objCnn)
    End Function
    ''' <summary>
    ''' This is the reverse direction of GetDocumentReferFromMultipleLink: here the document is the
    ''' owner, and the rows name its sources, sorted by source shop and then source ID.
    ''' </summary>
    Public Shared Function GetDocumentMultipleLink(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal docID As Integer, ByVal docShopID As Integer) As DataTable
        Dim strExec As String
        strExec = "Select * From DocumentMultipleLink Where DocumentID = " & docID & " AND ShopID = " & docShopID & " Order by ReferenceFromShopID, ReferenceFromDocumentID "
        Return dbUtil.List(strExec, objCnn)
    End Function

    ''' <summary>
    ''' groupOfMultipleLink is placed after VALUES unchanged, so it must hold at least one tuple in
    ''' the listed column order, for example two results of StringForAddDocumentMultipleLink joined
    ''' by ", ". This overload runs inside objTrans; the one below runs on the connection alone.
    ''' </summary>
    Public Shared Function InsertGroupOfDocumentMultipleLink(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal groupOfMultipleLink As String) As Integer
        Dim strExec As String
        strExec = "Insert INTO DocumentMultipleLink(DocumentID, ShopID, DocumentTypeID, ReferenceFromDocumentID, " & _
                    "ReferenceFromShopID, ReferenceDocumentTypeID) VALUES " & groupOfMultipleLink
        Return dbUtil.sqlExecute(strExec, objCnn, objTrans)
    End Function
    Public Shared Function InsertGroupOfDocumentMultipleLink(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                                                               ByVal groupOfMultipleLink As String) As Integer
        Dim strExec As String
        strExec = "Insert INTO DocumentMultipleLink(DocumentID, ShopID, DocumentTypeID, ReferenceFromDocumentID, " & _
                  "ReferenceFromShopID, ReferenceDocumentTypeID) VALUES " & groupOfMultipleLink
        Return dbUtil.sqlExecute(strExec, objCnn)
    End Function
    ''' <summary>
    ''' Builds one VALUES tuple in the insert column order: document, shop and type, then the source
    ''' document, shop and type. For example, arguments 5, 1, 3, 2, 1, 7 give "(5, 1, 3, 2, 1, 7) "
    ''' with a trailing space.
    ''' </summary>
    Public Shared Function StringForAddDocumentMultipleLink(ByVal docID As Integer, ByVal docShopID As Integer, _
                             ByVal docTypeID As Integer, ByVal refFromDocID As Integer, ByVal refFromDocShopID As Integer, _
                             ByVal refFromDocTypeID As Integer) As String

        Return "(" & docID & ", " & docShopID & ", " & docTypeID & ", " & refFromDocID & ", " & refFromDocShopID & ", " & refFromDocTypeID & ") "
    End Function

    ''' <summary>
    ''' The delete before the insert keeps a single row per document and source pair, so calling
    ''' this twice for the same pair replaces the type columns instead of adding a second row.
    ''' Passing -1 as refFromDocID makes that delete remove every link of the document first. The
    ''' two statements run separately with no transaction, so a failed insert leaves the old row
    ''' already deleted.
    ''' </summary>
    Public Shared Function InsertDocumentMultipleink(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
            ByVal docID As Integer, ByVal docShopID As Integer, ByVal docTypeID As Integer, ByVal refFromDocID As Integer, _
            ByVal refFromDocShopID As Integer, ByVal refFromDocTypeID As Integer) As Integer

        DeleteDocumentMultipleLink(dbUtil, objCnn, docID, docShopID, refFromDocID, refFromDocShopID)

        Dim strExec As String
        strExec = "Insert INTO DocumentMultipleLink(DocumentID, ShopID, DocumentTypeID, ReferenceFromDocumentID, " & _
                    "ReferenceFromShopID, ReferenceDocumentTypeID) VALUES " & _
                     StringForAddDocumentMultipleLink(docID, docShopID, docTypeID, refFromDocID, refFromDocShopID, refFromDocTypeID)
        Return dbUtil.sqlExecute(strExec, objCnn)
    End Function

    Public Shared Function DeleteDocumentMultipleLink(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal docID As Integer, _
                ByVal docShopID As Integer, ByVal refFromDocID As Integer, _
                        ByVal refFromDocShopID As Integer) As Integer
        Dim strExec As String
        strExec = "Delete From DocumentMultipleLink Where DocumentID = " & docID & " AND ShopID = " & docShopID
        ' A refFromDocID of -1 deletes every link of the document, and refFromDocShopID is then
        ' not read.
        If refFromDocID <> -1 Then
            strExec = strExec & " AND ReferenceFromDocumentID = " & refFromDocID & " AND " & _
                    "ReferenceFromShopID = " & refFromDocShopID
        End If
        Return dbUtil.sqlExecute(strExec, objCnn)

    End Function

    ''' <summary>
    ''' Removes all links the document owns, whatever their source, by passing the -1 sentinel.
    ''' </summary>
    Public Shared Function DeleteDocumentMultipleLink(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal dociD As Integer, _
                ByVal docShopID As Integer) As Integer
        Return DeleteDocumentMultipleLink(dbUtil, objCnn, dociD, docShopID, -1, -1)
    End Function

    ''' <summary>
    ''' Writes a stock-average cost into the lines of one document. It reads the staff's
    ''' DocDetailForThisDocument and CurrentMaterailInStock work tables, which must already exist
    ''' and be filled; DropTempTableForCalculatePriceForTransfer removes them. The DocDetailID
    ''' values read from the work table are applied to docID and docShopID, so that table must hold
    ''' only this document's lines.
    ''' </summary>
    Public Shared Function CalculateAveragePricePerUnitForTransferDocument1(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                                              ByVal docID As Integer, ByVal docShopID As Integer, ByVal productLevelID As Integer, _
                                              ByVal staffID As Integer, ByVal isFromMatchingTable As Boolean) As Integer

        Dim strSQL As String
        Dim index As Integer
        Dim avgPrice, materialNetPrice As Decimal
        Dim dtDocDetail As DataTable

        ' The inner join skips lines whose material has no row in the stock table, so those lines
        ' keep their existing prices.
        strSQL = " Select dd.DocumentID, dd.DocShopID, dd.DocDetailID, dd.MaterialID, dd.MaterialAmount, dd.UnitSmallAmount,   " & _
                      "cm.CurrentAmount as MaterialCurrentAmount, cm.MaterialPrice as MaterialNetPrice " & _
                      " From DocDetailForThisDocument" & staffID & " dd, CurrentMaterailInStock" & staffID & " cm  Where cm.MaterialID = dd.MaterialID " & _
                      " Order by dd.DocumentID, dd.DocShopID, dd.MaterialID "
        dtDocDetail = dbUtil.List(strSQL, objCnn)

        For index = 0 To dtDocDetail.Rows.Count - 1
            ' Stock value divided by stock amount gives the cost of one small unit. Null or zero
            ' stock gives 0 instead of dividing by zero. A negative result, from a negative stock
            ' amount or value, is set to 0.
            If IsDBNull(dtDocDetail.Rows(index).Item("MaterialCurrentAmount")) Then
                avgPrice = 0
            ElseIf dtDocDetail.Rows(index).Item("MaterialCurrentAmount") = 0 Then
                avgPrice = 0
            Else
                ' For example, MaterialNetPrice 500 over MaterialCurrentAmount 100 gives 5 per
                ' small unit.
                avgPrice = dtDocDetail.Rows(index).Item("MaterialNetPrice") / dtDocDetail.Rows(index).Item("MaterialCurrentAmount")
                If avgPrice < 0 Then avgPrice = 0
            End If
            ' Continuing the example, a UnitSmallAmount of 24 gives materialNetPrice 5 * 24 = 120.
            materialNetPrice = avgPrice * dtDocDetail.Rows(index).Item("UnitSmallAmount") 'chi phi theo don vi lon
            'tim gia trung binh tren don vi lon
            If dtDocDetail.Rows(index).Item("MaterialAmount") <> 0 Then
                ' With MaterialAmount 2, the per-unit price becomes 120 / 2 = 60. A zero amount
                ' gives 0 instead of a division error.
                avgPrice = materialNetPrice / dtDocDetail.Rows(index).Item("MaterialAmount")
            Else
                avgPrice = 0
            End If

            'Update document detail
            strSQL = "Update DocDetail Set ProductPricePerUnit = " & avgPrice.ToString(System.Globalization.CultureInfo.InvariantCulture) & ", ProductNetPrice = " & materialNetPrice.ToString(System.Globalization.CultureInfo.InvariantCulture) & " " & _
                    "Where DocumentID = " & docID & " AND ShopID = " & docShopID & " AND " & _
                    "   DocDetailID = " & dtDocDetail.Rows(index).Item("DocDetailID")

            ' Both prices were formatted with the invariant culture, so the SQL always uses a
            ' point as the decimal separator whatever the machine's locale. Each line is updated
            ' by its own statement outside any transaction.
            dbUtil.sqlExecute(strSQL, objCnn)

        Next

    End Function
    ''' <summary>
    ''' Drops every per-staff work table of the transfer price calculation inside objTrans. IF
    ''' EXISTS makes each drop a no-op for a missing table, so the method can be called before a run
    ''' to clear leftovers as well as after it.
    ''' </summary>
    Public Shared Function DropTempTableForCalculatePriceForTransfer(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                                              ByVal objTrans As MySqlTransaction, ByVal staffID As Integer) As Boolean
        Dim strSQL As String
        strSQL = "Drop Table If Exists DocDetailForThisDocument" & staffID & ";"
        dbUtil.sqlExecute(strSQL, objCnn, objTrans)
        strSQL = "Drop Table If Exists SumMaterialThisDocument" & staffID & ";"
        dbUtil.sqlExecute(strSQL, objCnn, objTrans)
        strSQL = "Drop Table If Exists CurrentAllMaterailInStock" & staffID & ";"
        dbUtil.sqlExecute(strSQL, objCnn, objTrans)
        strSQL = "Drop Table If Exists CurrentMaterailInStock" & staffID & ";"
        dbUtil.sqlExecute(strSQL, objCnn, objTrans)
        strSQL = "Drop Table If Exists DocumentForCalculateStock" & staffID & ";"
        dbUtil.sqlExecute(strSQL, objCnn, objTrans)
        strSQL = "Drop Table If Exists MaterialForCalculateStock" & staffID & ";"
        dbUtil.sqlExecute(strSQL, objCnn, objTrans)
        strSQL = "Drop Table If Exists SumMaterialAllDocument" & staffID & ";"
        dbUtil.sqlExecute(strSQL, objCnn, objTrans)


    End Function


    ''' <summary>
    ''' Picks the cost group for docDate in two steps: first a group linked to invID, then any
    ''' group. It returns 0 when neither covers the date. Both bounds are inclusive, so a group
    ''' whose EndDate equals docDate still matches. docDate is concatenated as is and must be a SQL
    ''' date literal. When several groups match, the first row the server returns is used.
    ''' </summary>
    Public Shared Function GetMaterialCostGroup(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal docDate As String, _
                                                ByVal invID As Integer) As Integer
        Dim strSQL As String
        Dim dtCostGroup As DataTable
        strSQL = "Select mg.* From MaterialCostGroup mg, MaterialCostGroupLinkInventory mgi Where mg.MaterialCostGroupID = mgi.MaterialCostGroupID AND mgi.InventoryID = " & invID & " AND " & _
                " mg.StartDate <= " & docDate & " AND mg.EndDate >= " & docDate
        dtCostGroup = dbUtil.List(strSQL, objCnn, objTrans)
        If dtCostGroup.Rows.Count <> 0 Then
            Return dtCostGroup.Rows(0).Item("MaterialCostGroupID")
        Else
            strSQL = "Select * From MaterialCostGroup mg Where mg.StartDate <= " & docDate & " AND mg.EndDate >= " & docDate
            dtCostGroup = dbUtil.List(strSQL, objCnn, objTrans)
            If dtCostGroup.Rows.Count <> 0 Then
                Return dtCostGroup.Rows(0).Item("MaterialCostGroupID")
            Else
                Return 0
            End If
        End If

    End Function

    Public Shared Function GetMaterialPriceFromMaterialCostTableFromOneDocument(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, _
                                                ByVal docID As Integer, ByVal docShopID As Integer, ByVal docDate As String, _
                                                ByVal invID As Integer, ByVal docFromTempTable As Boolean) As DataTable
        Dim strSQL As String
        Dim docDetailTable As String
        Dim costGroupID As Integer
        costGroupID = GetMaterialCostGroup(dbUtil, objCnn, objTrans, docDate, invID)
        ' docFromTempTable chooses whether lines are read from DocDetailTemp or DocDetail; the
        ' rest of the query is the same.
        If docFromTempTable = True Then
            docDetailTable = " DocDetailTemp "
        Else
            docDetailTable = " DocDetail "
        End If
        ' Lines are matched to the cost table by material and by unit, so a line whose unit has no
        ' entry in the chosen cost group is left out of the result.
        strSQL = "Select dd.DocumentID, dd.ShopID, dd.DocDetailID, dd.ProductAmount, dd.ProductTaxType, " & _
                    " dd.UnitSmallAmount, dd.MarkUp, dd.UnitID, dd.ProductNetPrice, " & _
                    " mc.MaterialPrice, mc.UnitSmallRatio From " & docDetailTable & " dd, MaterialCostTable mc" & _
                    " Where dd.DocumentID = " & docID & " AND dd.ShopID = " & docShopID & " AND " & _
                    " mc.MaterialID = dd.ProductID AND mc.UnitSmallID = dd.ProductUnit " & _
                    "AND mc.MaterialCostGroupID = " & costGroupID

        Return dbUtil.List(strSQL, objCnn, objTrans)

    End Function


    ''' <summary>
    ''' Gives the same result shape as the single-document version, but covers every document listed
    ''' in the staff's MatchingSelectDocumentTemp work table, which must exist before the call.
    ''' useFromDocumentID picks whether the From or the To document columns of that table are joined
    ''' to the lines.
    ''' </summary>
    Public Shared Function GetMaterialPriceFromMaterialCostTableFromGroupOfDocument(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, _
                                                ByVal staffID As Integer, ByVal toDocDetailTempTable As Boolean, ByVal useFromDocumentID As Boolean, ByVal docDate As String, _
                                                ByVal invID As Integer) As DataTable
        Dim strSQL As String
        Dim costGroupID As Integer
        Dim toDocDetailTable As String, fromDocIDSTR As String, fromDocShopIDSTR As String
        costGroupID = GetMaterialCostGroup(dbUtil, objCnn, objTrans, docDate, invID)
        If toDocDetailTempTable = True Then
            toDocDetailTable = " DocDetailTemp "
        Else
            toDocDetailTable = " DocDetail "
        End If
        If useFromDocumentID = True Then
            fromDocIDSTR = " md.FromDocumentID "
            fromDocShopIDSTR = " md.FromDocumentShopID "
        Else
            fromDocIDSTR = " md.ToDocumentID "
            fromDocShopIDSTR = " md.ToDocumentShopID "
        End If

        strSQL = "Select dd.DocumentID, dd.ShopID, dd.DocDetailID, dd.ProductAmount, dd.ProductTaxType, " & _
                  " dd.UnitSmallAmount, dd.MarkUp, dd.UnitID, dd.ProductNetPrice, " & _
                  " mc.MaterialPrice, mc.UnitSmallRatio From " & toDocDetailTable & " dd, MatchingSelectDocumentTemp" & staffID & " md, MaterialCostTable mc" & _
                  " Where dd.DocumentID = " & fromDocIDSTR & " AND dd.ShopID = " & fromDocShopIDSTR & " AND " & _
                  " mc.MaterialID = dd.ProductID AND mc.UnitSmallID = dd.ProductUnit " & _
                  "AND mc.MaterialCostGroupID = " & costGroupID
        Return dbUtil.List(strSQL, objCnn, objTrans)

    End Function

    Public Shared Function UpdateDocumentDetailMaterialPrice(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, _
                                    ByVal docID As Integer, ByVal docShopID As Integer, ByVal docDetailID As Integer, _
                                    ByVal materialTax As Decimal, ByVal pricePerUnit As Decimal, ByVal pricePerUnitBeforeMark As Decimal, _
                                    ByVal netPrice As Decimal, ByVal fromTempTable As Boolean) As Integer
        Dim strTable As String
        ' A fromTempTable of False writes DocDetail and True writes DocDetailTemp, the same choice
        ' the reading methods above make. The update runs inside objTrans.
        If fromTempTable = False Then
            strTable = " DocDetail "
        Else
            strTable = " DocDetailTemp "
        End If
        Dim strSQL As String
        strSQL = "Update " & strTable & " Set ProductTax = " & materialTax & ", " & _
                " ProductPricePerUnit = " & pricePerUnit & ", PricePerUnitBeforeMark = " & pricePerUnitBeforeMark & ", " & _
                " ProductNetPrice = " & netPrice & " Where DocumentID = " & docID & " AND ShopID = " & docShopID & _
                " AND DocDetailID = " & docDetailID
        Return dbUtil.sqlExecute(strSQL, objCnn, objTrans)

    End Function

    ''' <summary>
    ''' Returns InventoryName, IPAddress and DatabaseName for toInvID from InventoryView. There is
    ''' no row when the view has no entry pairing toInvID with fromProductLevelID.
    ''' </summary>
    Public Shared Function GetInventoryDBNameIPAddress(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
            ByVal fromProductLevelID As Integer, ByVal toInvID As Integer) As DataTable
        Dim strSQL As String
        strSQL = "Select InventoryName, IPAddress, DatabaseName From InventoryView Where ViewFromProductLevelID = " & fromProductLevelID & " AND InventoryID = " & toInvID

        Return dbUtil.List(strSQL, objCnn)

    End Function
    Public Shared Function UpdateTransferDocReceiveBy(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, _
                                         ByVal docID As Integer, ByVal docShopID As Integer, ByVal receiveBy As Integer, ByVal updateDate As String, _
                                         ByVal updateBy As Integer, ByVal hasIsUpdateDocDetail As Boolean) As Integer
        Dim strIsUpdateDocDetail As String
        ' The optional fragment begins with a comma and ends with a space, so "Where" stays a
        ' separate word whether it is added or not. updateDate is concatenated as is and must be a
        ' SQL date literal. Both export flags are reset to 0 on every call.
        If hasIsUpdateDocDetail = True Then
            strIsUpdateDocDetail = ", IsUpdateDocDetail = 0 "
        Else
            strIsUpdateDocDetail = ""
        End If
        Dim strSQL As String
        strSQL = "Update Document Set ReceiveBy = " & receiveBy & ", UpdateBy = " & updateBy & ", UpdateDate = " & updateDate & _
                ", AlreadyExportToHQ = 0, AlreadyExportToBranch = 0 " & strIsUpdateDocDetail & "Where DocumentID = " & _
                docID & " AND ShopID = " & docShopID
        Return dbUtil.sqlExecute(strSQL, objCnn, objTrans)

    End Function


    ''' <summary>
    ''' Returns the main document together with every adjust document of adjustDocTypeID that
    ''' references it, each with the type header and name in langID, ordered by FromInvID.
    ''' </summary>
    Public Shared Function GetAllAdjustDocument(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal mainDocID As Integer, _
                                      ByVal mainDocShopID As Integer, ByVal adjustDocTypeID As Integer, ByVal langID As Integer) As DataTable
        Dim strSQL As String
        Dim dtAdjust As DataTable
        'Trong truong hop chu'a co? ngay thi xoa khoi table Doc La sau do moi lay ra bao gom ca adjust document
        'Ta khong move adjust document ma doc dau tien la approve roi moi tao adjust document
        strSQL = "Delete From Document Where DocumentIDRef = " & mainDocID & " AND DocIDRefShopID = " & mainDocShopID & " AND " & _
                 " DocumentTypeID = " & adjustDocTypeID & " AND DocumentDate IS NULL "
        ' This delete runs before the select and outside any transaction, so undated adjust
        ' documents are removed permanently even if the caller goes no further.
        dbUtil.sqlExecute(strSQL, objCnn)
        strSQL = "Select d.*, dt.DocumentTypeHeader, dt.DocumentTypeName " & _
                 "From Document d, DocumentType dt Where ((d.DocumentID = " & mainDocID & " AND d.ShopID = " & mainDocShopID & ") OR " & _
                 "(d.DocumentIDRef = " & mainDocID & " AND d.DocIDRefShopID = " & mainDocShopID & " AND " & _
                " d.DocumentTypeID = " & adjustDocTypeID & ")) AND d.ShopID = dt.ShopID AND " & _
                " d.DocumentTypeID = dt.DocumentTypeID AND dt.LangID = " & langID & " AND dt.ComputerID = 0 Order by d.FromInvID "
        dtAdjust = dbUtil.List(strSQL, objCnn)
        Return dtAdjust

    End Function


End Class
