' Computes standard ingredient amounts for prefinish materials, compares them with what a
' prefinish batch actually moved, and stages text-file rows for a document-detail import, all
' through scratch tables on a MySQL connection.
' CreateStandardAmountForPrefinishMaterialInTableName does the shared work. It sums prefinish
' material quantities from the chosen documents or batch into a summary table, then expands them
' through MaterialComponent and UnitRatio into a standard table. Its three callers read those
' tables into DataTables and then drop them. Every scratch table name ends with the staff ID, so
' separate staff working at once don't share tables. The text-import helpers are meant to run in
' the order create, insert, read, drop, with the same staff ID.
Imports MySql.Data.MySqlClient
Imports pRoMiSeUtil
Imports POSTypeClass
Imports POSMySQL.POSControl
Imports POSDBSQLFront

Partial Class InventorySQL
#Region "Prefinish Module"
  ''' <summary>
  ''' docID and docShopID are parallel arrays, and at least one element is needed because the
  ''' single-document path reads docID(0). The method fills the two named tables and leaves them for
  ''' the caller to read and drop. It always returns 0. isFromBatch decides whether the IDs are
  ''' matched against Document.DocumentBatchID or against DocDetail.DocumentID directly.
  ''' </summary>
  Public Shared Function CreateStandardAmountForPrefinishMaterialInTableName(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal docID() As Integer, ByVal docShopID() As Integer, _
                                                                      ByVal isFromBatch As Boolean, ByVal staffID As Integer, ByVal prefinishSummaryMaterialTableName As String, ByVal prefinishStandardMaterialTableName As String, _
                                                                      ByVal isGroupByAutoReduceStock As Boolean, ByVal viewForEachPrefinishMaterial As Boolean) As Integer
    'Kiểm tra document đã gửi gọi từ DocumentBatchID chưa (mới ghi chú số phiếu chưa tạo phiếu bưm), nếu đã gửi thì ko tự động tạo semi finish hàng được, phải tạo tay bằng chức năng đổi 
    'nguyên liệu (gộp thành phiếu đổi nguyên liệu và phiếu mới) và xuất kho
    'Neu batch nay chuyen cho batch khac thi khong thay document nao
    Dim strSQL As String
    ' This status filter is used only in the batch query below; in document mode, details are
    ' summed whatever the document's status.
    Dim strDocStatus As String
    strDocStatus = CStr(2) & ", " & CStr(1) & ", " & CStr(4) & ", " & _
                    CStr(3)
    Dim i As Integer

    ' With several documents, the ID pairs go into a per-staff table that the summary query joins
    ' as a comma join; one document is matched with literal values instead.
    If docID.Length > 1 Then
      strSQL = "Drop Table If Exists SelectDocForPrefinish" & CStr(staffID) & ";"
      dbUtil.sqlExecute(strSQL, objCnn)

      strSQL = "Create Table If Not Exists SelectDocForPrefinish" & CStr(staffID) & " (DocumentID int, DocumentShopID int); "
      dbUtil.sqlExecute(strSQL, objCnn)

      ' One insert per pair, so docShopID must be at least as long as docID.
      For i = 0 To docID.Length - 1
        strSQL = "Insert INTO SelectDocForPrefinish" & CStr(staffID) + "(DocumentID, DocumentShopID) " & _
                 "VALUES(" & CStr(docID(i)) & ", " & CStr(docShopID(i)) & ") "
        dbUtil.sqlExecute(strSQL, objCnn)
      Next
    End If

    strSQL = "Drop Table If Exists " & prefinishSummaryMaterialTableName & ";"
    dbUtil.sqlExecute(strSQL, objCnn)

    ' OrderNo auto-increments in the order the SELECT below returns rows, so it keeps that order
    ' for GetPrefinishStandardAmount to sort by later.
    strSQL = "Create Table If Not Exists " & prefinishSummaryMaterialTableName & " (OrderNo int Auto_Increment Primary Key, PrefinishMaterialID int NOT NULL, PrefinishSmallAmount decimal(18,4)); "
    dbUtil.sqlExecute(strSQL, objCnn)

    Dim tblSelectDoc, tblSearch As String
    strSQL = "Insert INTO " & prefinishSummaryMaterialTableName & "(PrefinishMaterialID, PrefinishSmallAmount) "

    ' tblSelectDoc is appended to the FROM list and tblSearch, which begins with AND, is appended
    ' to the WHERE conditions, so both stay empty or both refer to the same alias.
    If docID.Length <= 1 Then
      tblSelectDoc = ""
      If isFromBatch = True Then
        tblSearch = " AND d.DocumentBatchID = " & CStr(docID(0)) & " AND d.DocumentBatchShopID = " & CStr(docShopID(0)) & " "
      Else
        tblSearch = " AND dd.DocumentID = " & CStr(docID(0)) & " AND dd.ShopID = " & CStr(docShopID(0)) & " "
      End If
    Else
      tblSelectDoc = ", SelectDocForPrefinish" & CStr(staffID) & " s "
      If isFromBatch = True Then
        tblSearch = " AND d.DocumentBatchID = s.DocumentID AND d.DocumentBatchShopID = s.DocumentShopID "
      Else
        tblSearch = " AND dd.DocumentID = s.DocumentID AND dd.ShopID = s.DocumentShopID "
      End If
    End If

    ' Only detail lines whose material has MaterialTypeID 2 are summed. Batch mode joins Document
    ' to filter by batch and status and orders by product ID. Document mode orders by
    ' Min(DocDetailID), so OrderNo follows the order in which each material first appears in the
    ' document.
    If isFromBatch = True Then
      strSQL = strSQL & _
               "Select dd.ProductID, Sum(dd.UnitSmallAmount) From Document d, DocDetail dd, Materials m " & tblSelectDoc & _
               "Where d.DocumentID = dd.DocumentID AND d.ShopID = dd.ShopID AND d.DocumentStatus IN (" & strDocStatus & ") AND  dd.ProductID = m.MaterialID AND " & _
               "m.MaterialTypeID = " & CStr(2) & " " & tblSearch & _
               " Group By dd.ProductID Order By dd.ProductID "
    Else
      strSQL = strSQL & _
               "Select dd.ProductID, Sum(dd.UnitSmallAmount) From DocDetail dd, Materials m " & tblSelectDoc & _
               "Where dd.ProductID = m.MaterialID AND m.MaterialTypeID = " & CStr(2) & " " & tblSearch & _
               " Group By dd.ProductID Order By Min(dd.DocDetailID) "
    End If


    dbUtil.sqlExecute(strSQL, objCnn)

    Dim strString As String
    Dim strOrderBy As String
    ' When grouping by the flag, mc.IsAutoReduceStock is selected and also appended after the
    ' GROUP BY list, so a component with mixed flags yields one row per flag; otherwise a constant
    ' 0 fills the NOT NULL column.
    If isGroupByAutoReduceStock = True Then
      strString = ", mc.IsAutoReduceStock "
      strOrderBy = ", mc.IsAutoReduceStock "
    Else
      strString = ", 0 "
      strOrderBy = ""
    End If

    strSQL = "Drop Table If Exists " & prefinishStandardMaterialTableName & ";"
    dbUtil.sqlExecute(strSQL, objCnn)

    ' The per-material layout keeps PrefinishMaterialID so each prefinish material's components
    ' stay separate. The other layout adds a component's amounts across all prefinish materials.
    If viewForEachPrefinishMaterial = True Then
      strSQL = "Create Table If Not Exists " & prefinishStandardMaterialTableName & " " & _
               "(PrefinishMaterialID int NOT NULL, MaterialID int NOT NULL,  SummarySmallAmount decimal(18,4), IsAutoReduceStock tinyint NOT NULL); "
      dbUtil.sqlExecute(strSQL, objCnn)

      ' Scales each recipe row to the produced quantity. For example, MaterialAmount 3,
      ' PrefinishSmallAmount 4000, UnitLargeRatio 1, PrefinishLargeAmount 2 and UnitSmallRatio
      ' 1000 give 3*4000*1/(2*1000) = 6. The inner joins drop any prefinish material that has no
      ' MaterialComponent row or no matching UnitRatio.
      strSQL = "Insert INTO " & prefinishStandardMaterialTableName & _
               "(PrefinishMaterialID, MaterialID, SummarySmallAmount, IsAutoReduceStock) " & _
               "Select pf.PrefinishMaterialID, mc.SelMaterialID, " & _
               " Sum(mc.MaterialAmount * pf.PrefinishSmallAmount * ur.UnitLargeRatio / (mc.PrefinishLargeAmount * ur.UnitSmallRatio)) " & strString & _
               "From " & prefinishSummaryMaterialTableName & " pf, MaterialComponent mc, UnitRatio ur " & _
               "Where pf.PrefinishMaterialID = mc.MaterialID AND mc.PrefinishUnitLargeID = ur.UnitLargeID " & _
               " Group By pf.PrefinishMaterialID, mc.SelMaterialID " & strOrderBy

      dbUtil.sqlExecute(strSQL, objCnn)
    Else
      strSQL = "Create Table If Not Exists " & prefinishStandardMaterialTableName & " " & _
               "(MaterialID int NOT NULL, SummarySmallAmount decimal(18,4), IsAutoReduceStock tinyint NOT NULL); "
      dbUtil.sqlExecute(strSQL, objCnn)

      strSQL = "Insert INTO " & prefinishStandardMaterialTableName & _
               "(MaterialID, SummarySmallAmount, IsAutoReduceStock) " & _
               "Select mc.SelMaterialID, " & _
               "Sum(mc.MaterialAmount * pf.PrefinishSmallAmount * ur.UnitLargeRatio / (mc.PrefinishLargeAmount * ur.UnitSmallRatio)) " & strString & _
               "From " & prefinishSummaryMaterialTableName & " pf, MaterialComponent mc, UnitRatio ur " & _
               "Where pf.PrefinishMaterialID = mc.MaterialID AND mc.PrefinishUnitLargeID = ur.UnitLargeID " & _
               " Group By mc.SelMaterialID " & strOrderBy

      dbUtil.sqlExecute(strSQL, objCnn)
    End If

    ' The document-list table exists only when more than one ID was passed, so it is dropped only
    ' in that case.
    If docID.Length > 1 Then
      strSQL = "Drop Table If Exists SelectDocForPrefinish" & CStr(staffID) & ";"
      dbUtil.sqlExecute(strSQL, objCnn)
    End If

    Return 0
  End Function

  ''' <summary>
  ''' Uses the per-prefinish layout without auto-reduce grouping. It returns one row per prefinish
  ''' material and component, fills dtSummaryForAllMaterial with per-component totals, and, when
  ''' isDisplayPrice is set, fills dtMaterialPrice with default prices for every ID involved. Both
  ''' ByRef tables are always assigned.
  ''' </summary>
  Public Shared Function GetPrefinishStandardAmount(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal docID() As Integer, ByVal docShopID() As Integer, ByVal isFromBatch As Boolean, ByVal invID As Integer, ByVal docDate As Date, ByVal useDefaultPriceType As Integer, ByVal isDisplayPrice As Boolean, ByVal staffID As Integer, _
                                               ByRef dtSummaryForAllMaterial As DataTable, ByRef dtMaterialPrice As DataTable) As DataTable
    CreateStandardAmountForPrefinishMaterialInTableName(dbUtil, objCnn, docID, docShopID, isFromBatch, staffID, "PrefinishSummaryAmount" & CStr(staffID), "StandardPrefinish" & CStr(staffID), False, True)
    Dim strSQL As String
    Dim tblStandardAmount As DataTable
    Dim strMaterialID As String
    Dim i As Integer
    ' Joining back to the summary adds each prefinish material's total small amount and its
    ' OrderNo, so rows come out in the prefinish order set by the core query.
    strSQL = "Select s.PrefinishMaterialID, ps.PrefinishSmallAmount, s.MaterialID, s.SummarySmallAmount, ps.OrderNo " & _
           " From StandardPrefinish" & CStr(staffID) & " s, PrefinishSummaryAmount" & CStr(staffID) & " ps " & _
           "Where s.PrefinishMaterialID = ps.PrefinishMaterialID " & _
           " Order By ps.OrderNo, s.MaterialID "
    tblStandardAmount = dbUtil.List(strSQL, objCnn)

    ' Adds each component's amounts across all prefinish materials, the same totals the
    ' non-per-material layout would produce.
    strSQL = "Select MaterialID, Sum(SummarySmallAmount) as SummarySmallAmount " & _
           " From StandardPrefinish" & CStr(staffID) & _
           " Group By MaterialID "
    dtSummaryForAllMaterial = dbUtil.List(strSQL, objCnn)

    ' Both scratch tables can be dropped here because everything needed is already in memory;
    ' pricing works only from tblStandardAmount.
    strSQL = "Drop Table If Exists PrefinishSummaryAmount" & CStr(staffID) & ";"
    dbUtil.sqlExecute(strSQL, objCnn)

    strSQL = "Drop Table If Exists StandardPrefinish" & CStr(staffID) & ";"
    dbUtil.sqlExecute(strSQL, objCnn)

    If isDisplayPrice = False Then
      dtMaterialPrice = New DataTable
    Else
      strMaterialID = ""
      ' Collects both prefinish and component IDs, with duplicates allowed. Rows (5,7) and (5,9)
      ' give "5, 7, 5, 9, ", and the Mid call below removes the trailing separator.
      For i = 0 To tblStandardAmount.Rows.Count - 1
        strMaterialID = strMaterialID & tblStandardAmount.Rows(i).Item("PrefinishMaterialID") & ", " & tblStandardAmount.Rows(i).Item("MaterialID") & ", "
      Next
      If strMaterialID <> "" Then
        strMaterialID = Mid(strMaterialID, 1, Len(strMaterialID) - 2)
        ' The document date is passed both formatted for SQL and as month and year; no rows means
        ' no price lookup and an empty table.
        dtMaterialPrice = MaterialSQL.GetMaterialDefaultPrice(dbUtil, objCnn, strMaterialID, invID, invID, FormatDateForMySQL(docDate), docDate.Month, docDate.Year, useDefaultPriceType, CStr(staffID))
      Else
        dtMaterialPrice = New DataTable
      End If
    End If

    Return tblStandardAmount
  End Function

  ''' <summary>
  ''' Wraps the single batch in one-element arrays and runs the core in batch mode, grouped by the
  ''' auto-reduce flag and summed across prefinish materials. It returns components flagged 1 and
  ''' puts the IDs of components flagged 0 into strMaterialNotAutoReduce. Because the flag is part
  ''' of the grouping, one material can appear on both sides.
  ''' </summary>
  Public Shared Function GetPrefinishAutoReduceStockAmountInBatch(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal docBatchID As Integer, ByVal docShopID As Integer, ByVal staffID As Integer, ByRef strMaterialNotAutoReduce As String) As DataTable
    Dim docID(0) As Integer
    Dim docShopIDAll(0) As Integer
    docID(0) = docBatchID
    docShopIDAll(0) = docShopID
    CreateStandardAmountForPrefinishMaterialInTableName(dbUtil, objCnn, docID, docShopIDAll, True, staffID, _
                                                        "PrefinishAutoAmount" & CStr(staffID), "AutoStockPrefinish" & CStr(staffID), True, False)
    Dim strSQL As String
    Dim tblMaterial As DataTable
    Dim i As Integer

    strSQL = "Select MaterialID, SummarySmallAmount " & _
             "From AutoStockPrefinish" & CStr(staffID) & " " & _
             "Where IsAutoReduceStock = 0 " & _
             "Order By MaterialID, IsAutoReduceStock "
    tblMaterial = dbUtil.List(strSQL, objCnn)
    strMaterialNotAutoReduce = ""
    For i = 0 To tblMaterial.Rows.Count - 1
      strMaterialNotAutoReduce = strMaterialNotAutoReduce & tblMaterial.Rows(i).Item("MaterialID") & ", "
    Next
    ' Removes the trailing ", "; if no component is flagged 0, the string stays empty.
    If strMaterialNotAutoReduce <> "" Then strMaterialNotAutoReduce = Mid(strMaterialNotAutoReduce, 1, Len(strMaterialNotAutoReduce) - 2)

    strSQL = "Select MaterialID, SummarySmallAmount " & _
             "From AutoStockPrefinish" & CStr(staffID) & " " & _
             "Where IsAutoReduceStock = 1 " & _
             " Order By MaterialID, IsAutoReduceStock "
    tblMaterial = dbUtil.List(strSQL, objCnn)

    strSQL = "Drop Table If Exists PrefinishAutoAmount" & CStr(staffID) & ";"
    dbUtil.sqlExecute(strSQL, objCnn)

    strSQL = "Drop Table If Exists AutoStockPrefinish" & CStr(staffID) & ";"
    dbUtil.sqlExecute(strSQL, objCnn)

    Return tblMaterial
  End Function

  ''' <summary>
  ''' Returns a comparison of standard and actual amounts per material for one batch, and gives back
  ''' the batch's prefinish summary through dtPrefinishMaterial. All three scratch tables are
  ''' dropped before returning.
  ''' </summary>
  Public Shared Function SummaryPrefinishMaterialWithStandard(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal prefinishBatchID As Integer, ByVal prefinishBatchShopID As Integer, ByVal staffID As Integer, _
                                                              ByRef dtPrefinishMaterial As DataTable) As DataTable
    Dim strSQL As String
    Dim tblDiffAmount As DataTable
    Dim strDocStatus As String
    ' Uses a narrower status list than the core's, for the actual-movement query only.
    strDocStatus = CStr(2) & ", " & CStr(1)
    Dim prefinishBatchIDs(0), prefinishBatchShopIDs(0) As Integer

    prefinishBatchIDs(0) = prefinishBatchID
    prefinishBatchShopIDs(0) = prefinishBatchShopID

    'Cần so sánh lượng nguyên liệu thành phòm, nguyên liệu PB thực tế vs nguyên liệu PB chuẩn để biết PB này bưm chuẩn hay bưm bị cộng, trừ, tăng nguyên liệu
    CreateStandardAmountForPrefinishMaterialInTableName(dbUtil, objCnn, prefinishBatchIDs, prefinishBatchShopIDs, True, staffID, "PrefinishSummaryAmountBatch" & CStr(staffID), "StandardPrefinshBatch" & CStr(staffID), False, False)

    strSQL = "Select * From PrefinishSummaryAmountBatch" & CStr(staffID)
    dtPrefinishMaterial = dbUtil.List(strSQL, objCnn)

    strSQL = "Drop Table If Exists SummaryMaterialAddReduceAmountForPrefinish" & CStr(staffID) & ";"
    dbUtil.sqlExecute(strSQL, objCnn)

    'Tạo bảng tạm để chứa biến động của các nguyên liệu khi bưm
    strSQL = "Create Table If Not Exists SummaryMaterialAddReduceAmountForPrefinish" & CStr(staffID) & " (MaterialID int NOT NULL, SummarySmallAmount decimal(18,4)); "
    dbUtil.sqlExecute(strSQL, objCnn)

    ' Sums detail amounts for documents of types 27 and 13 in the batch, scaled by each type's
    ' MovementInStock and negated. A line with MovementInStock -1 and UnitSmallAmount 5 adds 5.
    ' The LangID and ComputerID filters narrow DocumentType to one row per type and shop, so a
    ' detail line is not counted once for each matching row.
    strSQL = "Insert INTO SummaryMaterialAddReduceAmountForPrefinish" & CStr(staffID) & "(MaterialID, SummarySmallAmount) " & _
             "Select dd.ProductID, Sum(dt.MovementInStock * dd.UnitSmallAmount * -1) " & _
             "From Document d, DocDetail dd, DocumentType dt " & _
             "Where d.DocumentID = dd.DocumentID AND d.ShopID = dd.ShopID AND d.DocumentStatus IN (" & strDocStatus & ") AND  " & _
             "d.DocumentBatchID = " & CStr(prefinishBatchID) & " AND d.DocumentBatchShopID = " & CStr(prefinishBatchShopID) & " AND  " & _
             "d.DocumentTypeID IN (" & CStr(27) & ", " & CStr(13) & ") AND  " & _
             "dt.DocumentTypeID = d.DocumentTypeID AND dt.ShopID = d.ShopID AND dt.LangID = 1 AND dt.ComputerID = 0 " & _
             " Group By dd.ProductID "
    dbUtil.sqlExecute(strSQL, objCnn)

    ' MySQL has no FULL OUTER JOIN, so it is emulated. The LEFT join keeps all standard materials,
    ' and the RIGHT join keeps, through the IS NULL test, only actual materials with no standard.
    ' DiffAmount is actual minus standard: standard 6 and actual 7.5 give 1.5. It is NULL when
    ' either side is missing, and MySQL sorts those rows first.
    strSQL = "Select std.MaterialID as StandardMaterialID, std.SummarySmallAmount as StandardSmallAmount, " & _
             "act.MaterialID as ActualMaterialID,  act.SummarySmallAmount as ActualSmallAmount, " & _
             "act.SummarySmallAmount - std.SummarySmallAmount as DiffAmount From StandardPrefinshBatch" & CStr(staffID) & " std " & _
             "LEFT OUTER JOIN SummaryMaterialAddReduceAmountForPrefinish" & CStr(staffID) & " act  ON std.MaterialID = act.MaterialID " & _
             " UNION " & _
             "Select std.MaterialID as StandardMaterialID, std.SummarySmallAmount as StandardSmallAmount, " & _
             "act.MaterialID as ActualMaterialID,  act.SummarySmallAmount as ActualSmallAmount, " & _
             "act.SummarySmallAmount - std.SummarySmallAmount as DiffAmount From StandardPrefinshBatch" & CStr(staffID) & " std " & _
             "RIGHT OUTER JOIN SummaryMaterialAddReduceAmountForPrefinish" & CStr(staffID) & " act  ON std.MaterialID = act.MaterialID " & _
             "Where std.MaterialID IS NULL " & _
             "Order By DiffAmount, ActualSmallAmount, StandardSmallAmount "

    tblDiffAmount = dbUtil.List(strSQL, objCnn)

    strSQL = "Drop Table If Exists PrefinishSummaryAmountBatch" & CStr(staffID) & ";"
    dbUtil.sqlExecute(strSQL, objCnn)
    strSQL = "Drop Table If Exists StandardPrefinshBatch" & CStr(staffID) & ";"
    dbUtil.sqlExecute(strSQL, objCnn)
    strSQL = "Drop Table If Exists SummaryMaterialAddReduceAmountForPrefinish" & CStr(staffID) & ";"
    dbUtil.sqlExecute(strSQL, objCnn)

    Return tblDiffAmount
  End Function

  ''' <summary>
  ''' Returns the configured ordering text for the request document type. It returns "" when the
  ''' query throws, when no row matches, or when the value is NULL. Only the first row is used.
  ''' </summary>
  Public Shared Function GetOrderByForSearchRequestDocumentToBatch(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal requestDocType As Integer) As String
    ' Tìm orderby cho việc tìm phiếu để gửi đến PB
    Dim tblOrderBy As DataTable
    Dim strOrderBy, strSQL As String
    strSQL = "Select OrderSearchRequestDocumentToBatchBy From DocumentTypeTransferGroupProperty " & _
             "Where RequestDocumentTypeID = " & requestDocType

    ' Only the query is guarded; the row checks below run after a successful read.
    Try
      tblOrderBy = dbUtil.List(strSQL, objCnn)

    Catch ex As Exception
      Return ""
    End Try
    If tblOrderBy.Rows.Count = 0 Then
      Return ""
    End If
    If IsDBNull(tblOrderBy.Rows(0).Item("OrderSearchRequestDocumentToBatchBy")) = False Then
      strOrderBy = tblOrderBy.Rows(0).Item("OrderSearchRequestDocumentToBatchBy")
    Else
      strOrderBy = ""
    End If
    Return strOrderBy
  End Function
#End Region

#Region "Import Document from TextFile "
  ''' <summary>
  ''' Dropping first empties anything left from an earlier import by the same staff ID. MaterialCode
  ''' holds either a material code or a barcode, because GetMaterialDataFromTextFile matches on
  ''' both. With no Return statement, the function yields the Integer default, 0.
  ''' </summary>
  Public Shared Function CreateTempTableForInsertDocDetailFromTextFile(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal staffID As Integer) As Integer
    Dim strSQL As String

    strSQL = "Drop Table If Exists InsertDocDetailFromTextFile" & CStr(staffID) & ";"
    dbUtil.sqlExecute(strSQL, objCnn)

    strSQL = "Create Table If Not Exists InsertDocDetailFromTextFile" & CStr(staffID) & " (MaterialCode varchar(100), Amount decimal(18,4)); "
    dbUtil.sqlExecute(strSQL, objCnn)
  End Function

  Public Shared Function DropTempTableForInsertDocDetailFromTextFile(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal staffID As Integer) As Integer
    Dim strSQL As String

    strSQL = "Drop Table If Exists InsertDocDetailFromTextFile" & CStr(staffID) & ";"
    ' Passes on sqlExecute's result.
    Return dbUtil.sqlExecute(strSQL, objCnn)
  End Function

  Public Shared Function InsertDataIntoInsertDocDetailFromTextFile(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                                                                   ByVal staffID As Integer, ByVal materialCode As String, ByVal amount As Decimal) As Integer
    Dim strSQL As String

    ' Inserts one row per call; only the code is passed through ReplaceSuitableStringForSQL, and
    ' the amount is written with CStr.
    strSQL = "Insert INTO InsertDocDetailFromTextFile" & CStr(staffID) & "(MaterialCode, Amount) " & _
             "VALUES('" & ReplaceSuitableStringForSQL(materialCode) & "', " & CStr(amount) & ") "
    Return dbUtil.sqlExecute(strSQL, objCnn)
  End Function

  ''' <summary>
  ''' Builds one multi-row INSERT instead of one call per row: two items give "('A', 1), ('B', 2),
  ''' ", and Mid strips the final ", " before the statement runs. An empty list runs no SQL and
  ''' returns Nothing, which is 0 for Integer.
  ''' </summary>
  Public Shared Function InsertListOfDataIntoInsertDocDetailFromTextFile(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                                                                         ByVal staffID As Integer, _
                                                                         ByVal dataInTextFileList As List(Of ImportDocDetailFromTextFile_Data)) As Integer
    Dim sb As New System.Text.StringBuilder
    Dim strValue, strSQL As String
    strValue = ""
    For Each objData As ImportDocDetailFromTextFile_Data In dataInTextFileList
      strValue = "('" & ReplaceSuitableStringForSQL(objData.MaterialCode) & "', " & CStr(objData.Amount) & "), "
      sb.Append(strValue)
    Next
    strValue = sb.ToString
    If strValue <> "" Then
      strSQL = "Insert INTO InsertDocDetailFromTextFile" & CStr(staffID) & "(MaterialCode, Amount) VALUES" & Mid(strValue, 1, Len(strValue) - 2) & "; "
      Return dbUtil.sqlExecute(strSQL, objCnn)
    Else
      Return Nothing
    End If
  End Function

  Public Shared Function GetMaterialDataFromTextFile(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal staffID As Integer) As DataTable
    Dim strSQL As String

    ' The left join keeps every imported row. MaterialID and MaterialName are NULL when no
    ' undeleted material matches the code or the barcode. A row whose value matches one material's
    ' code and another's barcode appears once for each match.
    strSQL = "Select it.*, m.MaterialID, m.MaterialName " & _
             "From InsertDocDetailFromTextFile" & CStr(staffID) & " it " & _
             "LEFT OUTER JOIN Materials m ON  ((m.MaterialCode = it.MaterialCode) OR (m.MaterialBarCode = it.MaterialCode)) AND m.Deleted = 0 "
    Return dbUtil.List(strSQL, objCnn)
  End Function

  ''' <summary>
  ''' Each SHOW FIELDS result has one row per column, with name, type, nullability, key, default and
  ''' extra. Document's columns are returned, and the other three tables' columns are passed back
  ''' through the ByRef parameters.
  ''' </summary>
  Public Shared Function GetDocumentFieldData(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                                              ByRef dtTemplateFeild As DataTable, ByRef dtTemplateDetailField As DataTable, ByRef dtDocDetailField As DataTable) As DataTable
    Dim strSQL As String

    strSQL = "Show Fields From DocumentTemplate "
    dtTemplateFeild = dbUtil.List(strSQL, objCnn)

    strSQL = "Show Fields From DocumentTemplateDetail "
    dtTemplateDetailField = dbUtil.List(strSQL, objCnn)

    strSQL = "Show Fields From DocDetail "
    dtDocDetailField = dbUtil.List(strSQL, objCnn)

    strSQL = "Show Fields From Document "
    Return dbUtil.List(strSQL, objCnn)
  End Function

#End Region

End Class
