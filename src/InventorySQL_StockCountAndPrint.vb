Imports System.Data
Imports MySql.Data.MySqlClient
Imports POSMySQL.POSControl
Imports POSDBSQLFront
Imports pRoMiSeUtil
Imports CostingClass

Partial Friend Class InventorySQL

       ''' <summary>
       ''' Builds the running stock of every material on inventory shopID's stock-count list, from
       ''' the first day of documentDate's month through documentDate. Every listed material gets a
       ''' row, even one with no movement. The work goes through two scratch tables whose names end
       ''' in staffID. Each is dropped before it is created and again after the result is read, so
       ''' every run starts empty.
       ''' </summary>
       Public Shared Function GetCurrentStockForResetStockToZero(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal documentDate As Date, ByVal shopID As Integer, ByVal staffID As Integer, ByVal stockCountDocType As Integer) As DataTable
           ' Moves back to day 1 of the same month: on day 17, AddDays(1 - 17) = AddDays(-16).
           Dim firstDateOfStockCountMonth As Date = documentDate.AddDays(1 - documentDate.Day)
           Dim strStartDate As String = FormatDateForMySQL(firstDateOfStockCountMonth)
           Dim strEndDate As String = FormatDateForMySQL(documentDate)
           Dim sql As String = ""

           Dim fromStockString As String
           Dim conditionString As String

           ' Types 7, 24 and 30 read the monthly, daily and weekly material lists directly. Any
           ' other type reads StockCountMaterial joined to its setting rows for that
           ' DocumentTypeID with LangID 1.
           Select Case stockCountDocType
               Case 7

                   fromStockString = " MonthlyStockMaterial sc "
                   conditionString = " sc.ProductLevelID = sc.ShopID AND sc.ProductLevelID = " & shopID & " "
               Case 24

                   fromStockString = " DailyStockMaterial sc "
                   conditionString = " sc.ProductLevelID = sc.ShopID AND sc.ProductLevelID = " & shopID & " "
               Case 30

                   fromStockString = " WeeklyStockMaterial sc "
                   conditionString = " sc.ProductLevelID = sc.ShopID AND sc.ProductLevelID = " & shopID & " "

               Case Else
                   fromStockString = " StockCountMaterial sc, StockCountMaterialSetting scs "
                   conditionString = " sc.ProductLevelID = sc.ShopID AND sc.ProductLevelID = " & shopID _
                       & " AND  sc.StockCountTypeID = scs.StockCountTypeID AND scs.DocumentTypeID = " & stockCountDocType _
                       & " AND scs.LangID = 1 "

           End Select

           ' Dropping first clears a table left by an earlier run that stopped before its final
           ' drop; otherwise its rows would join this run's list.
           sql = "Drop Table If Exists AllMaterialInDailyStock" & staffID & ";"
           dbUtil.sqlExecute(sql, objCnn)

           sql = "Create Table If Not Exists AllMaterialInDailyStock" & staffID & " (MaterialID int NOT NULL); "
           dbUtil.sqlExecute(sql, objCnn)

           ' Distinct keeps one row per material even if the source list holds it more than once,
           ' so the join in the next insert does not multiply the sums.
           sql = "Insert INTO AllMaterialInDailyStock" & staffID & "(MaterialID) Select Distinct sc.MaterialID From " _
               & fromStockString _
               & "Where " _
               & conditionString
           dbUtil.sqlExecute(sql, objCnn)

           sql = "Drop Table If Exists CurrentMaterialInDailyStock" & staffID & ";"
           dbUtil.sqlExecute(sql, objCnn)

           sql = "Create Table If Not Exists CurrentMaterialInDailyStock" & staffID & " (MaterialID int NOT NULL, CurrentAmount decimal(18,4)); "
           dbUtil.sqlExecute(sql, objCnn)

           sql = "ALTER TABLE CurrentMaterialInDailyStock" & staffID & " ADD INDEX MaterialInStockIndex (MaterialID);"
           dbUtil.sqlExecute(sql, objCnn)


           ' Sums signed movements in small units: each line's UnitSmallAmount times its document
           ' type's MovementInStock, for DocumentStatus 2 documents dated in the month up to
           ' documentDate inclusive. For example, lines of 10 and 4 on types with MovementInStock
           ' 1 and -1 give 6. Any extra DocumentType row matching a document would count its lines
           ' again, hence the LangID 2 and ComputerID 0 filter.
           sql = "Insert INTO CurrentMaterialInDailyStock" & staffID & "(MaterialID, CurrentAmount) " _
                & "Select dd.ProductID, Sum(dt.MovementInStock * dd.UnitSmallAmount) From Document d, DocDetail dd, DocumentType dt, AllMaterialInDailyStock" & staffID & " a " _
                & "Where d.DocumentID = dd.DocumentID AND d.ShopID = dd.ShopID " _
                & "AND d.DocumentDate >= " & strStartDate _
                & " AND  d.DocumentDate <= " & strEndDate _
                & " AND d.DocumentStatus = " & 2 _
                & " AND  d.ProductLevelID = " & shopID _
                & " AND d.DocumentTypeID = dt.DocumentTypeID AND d.ShopID = dt.ShopID AND  dt.LangID = 2 " _
                & "AND dt.ComputerID = 0 AND dd.ProductID = a.MaterialID  " _
                & "Group By dd.ProductID "
           dbUtil.sqlExecute(sql, objCnn)

           ' Adds a zero row for each listed material the previous insert did not cover, found
           ' where the LEFT JOIN side is NULL, so each material ends with exactly one row.
           sql = "Insert INTO CurrentMaterialInDailyStock" & staffID & "(MaterialID, CurrentAmount) " _
                & "Select a.MaterialID, 0 From AllMaterialInDailyStock" & staffID & " a LEFT OUTER JOIN CurrentMaterialInDailyStock" & staffID & " c ON  a.MaterialID = c.MaterialID Where c.MaterialID IS NULL "
           dbUtil.sqlExecute(sql, objCnn)

           ' Attaches the base unit: the undeleted UnitRatio row for the material's UnitSmallID
           ' with both ratios 1, plus the large unit's name. These are inner joins, so a material
           ' without such a row is left out, and one with several appears once per row.
           sql = "Select c.*, ur.UnitSmallID, ur.UnitLargeID, ul.UnitLargeName From CurrentMaterialInDailyStock" & staffID & " c, Materials m, UnitRatio ur, UnitLarge ul " _
              & "Where c.MaterialID = m.MaterialID " _
              & "AND m.UnitSmallID = ur.UnitSmallID AND ur.Deleted = 0 AND ur.UnitLargeID = ul.UnitLargeID AND  ur.UnitLargeRatio = 1 AND ur.UnitSmallRatio = 1 " _
              & "Order By c.MaterialID, ur.UnitLargeID "
           Dim dtCurrentStock As DataTable = dbUtil.List(sql, objCnn)

           sql = "Drop Table If Exists CurrentMaterialInDailyStock" & staffID & ";"
           dbUtil.sqlExecute(sql, objCnn)

           sql = "Drop Table If Exists AllMaterialInDailyStock" & staffID & ";"
           dbUtil.sqlExecute(sql, objCnn)

           Return dtCurrentStock
       End Function

       ''' <summary>
       ''' Returns the net small-unit stock of the materials in groupOfMaterial for inventory
       ''' shopID, counted from the latest type-10 document with DocumentStatus 2 up to
       ''' documentDate. Materials without movement in that window are absent rather than zero.
       ''' </summary>
       Public Shared Function GetCurrentStockForMaterial(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal documentDate As Date,
                                                     ByVal shopID As Integer, ByVal groupOfMaterial As String) As DataTable

           Dim sql As String = "Select MAX(DocumentDate) AS MaxTransferDate FROM document Where DocumentTypeID = " & 10 _
               & " AND ProductLevelID = " & shopID _
               & " AND  DocumentStatus = " & 2
           Dim dtbResult As DataTable = dbUtil.List(sql, objCnn)

           Dim staStartDateTemp As Date
           ' MAX over no rows still yields one NULL row, so the IsDBNull branch is the usual
           ' fallback: five years before documentDate.
           If dtbResult.Rows.Count > 0 Then
               If Not IsDBNull(dtbResult.Rows(0)("MaxTransferDate")) Then
                   staStartDateTemp = CDate(dtbResult.Rows(0)("MaxTransferDate"))
               Else
                   staStartDateTemp = documentDate.AddYears(-5)
               End If
           Else
               staStartDateTemp = documentDate.AddYears(-5)
           End If

           Dim strStartDate As String = FormatDateForMySQL(staStartDateTemp)
           Dim endD As String = FormatDateForMySQL(documentDate)


           ' groupOfMaterial is placed into IN (...) as given, so it must be a non-empty
           ' comma-separated list of material IDs.
           sql = "Select dd.ProductID as MaterialID, Sum(dt.MovementInStock * dd.UnitSmallAmount) as CurrentAmount From Document d, DocDetail dd, DocumentType dt " _
               & "Where d.DocumentID = dd.DocumentID AND d.ShopID = dd.ShopID " _
               & "AND d.DocumentDate >= " & strStartDate _
               & " AND  d.DocumentDate <= " & endD _
               & " AND d.DocumentStatus = " & 2 _
               & " AND  d.ProductLevelID = " & shopID _
               & " AND d.DocumentTypeID = dt.DocumentTypeID AND d.ShopID = dt.ShopID AND  dt.LangID = 2 " _
               & "AND dt.ComputerID = 0 AND dd.ProductID IN (" & groupOfMaterial & ")  Group By dd.ProductID "

           Return dbUtil.List(sql, objCnn)
       End Function


       ''' <summary>
       ''' Writes the source template only when dtDocumenField has a FromTemplateID column;
       ''' otherwise no statement runs. The update is executed with the caller's objTrans.
       ''' </summary>
       Public Shared Function UpdateFromTemplateIDInDocument(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction,
                                                             ByVal dtDocumenField As DataTable, ByVal docID As Integer, ByVal docShopID As Integer,
                                                             ByVal fromTemplateID As Integer, ByVal fromTemplateShopID As Integer) As Integer

           If DocumentUtil.HasFieldInDataTable(dtDocumenField, "FromTemplateID") = True Then
               Dim sql As String = "Update Document Set FromTemplateID = " & fromTemplateID & ", FromTemplateShopID = " & fromTemplateShopID _
                   & " Where DocumentID = " & docID & " AND ShopID = " & docShopID
               dbUtil.sqlExecute(sql, objCnn, objTrans)
           End If

       End Function

       ''' <summary>
       ''' Returns the detail lines of the documents in groupOfDocID (a comma-separated ID list) for
       ''' docShopID. Each line is joined to its material's standard TotalPrice and TotalAmount for
       ''' docDate's month and year in inventory invID. Lines whose material has no cost row drop
       ''' out.
       ''' </summary>
       Public Shared Function GetMaterialStandardPricePerUnit(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection,
                                                              ByVal groupOfDocID As String, ByVal docShopID As Integer,
                                                              ByVal docDate As Date, ByVal invID As Integer, ByVal reportID As String) As DataTable
           Dim mtodCostPricePerUnit As New pRoMiSeCosting.CostClass

           Dim sql As String = "Create StandardCost For Month = " & docDate.Month & ", Year = " & docDate.Year & ", InvID = " & invID
           ' The cost table's name ends in reportID; the select below reads it and it is dropped
           ' afterwards.
           mtodCostPricePerUnit.MaterialStdCost("InventoryStandardPricePerUnit" & reportID, docDate.Month, docDate.Year, invID, objCnn)

           sql = "Select dd.*, s.TotalPrice, s.TotalAmount From InventoryStandardPricePerUnit" & reportID & " s, DocDetail dd " _
                   & "Where s.MaterialID = dd.ProductID AND dd.DocumentID IN (" & groupOfDocID & ") AND dd.ShopID = " & docShopID

           Dim dtbCostPricePerUnit As DataTable = dbUtil.List(sql, objCnn)

           sql = "Drop Table If Exists InventoryStandardPricePerUnit" & reportID & ";"
           dbUtil.sqlExecute(sql, objCnn)

           Return dtbCostPricePerUnit
       End Function

       ''' <summary>
       ''' Logs the MySQL connection thread ID, the escaped text, the server's current date and
       ''' time, and a local millisecond timestamp.
       ''' </summary>
       Public Shared Function InsertDocumentDBLog(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal logDetail As String) As Integer
           Dim sql As String = ""

           Dim logDate As String = FormatDateTimeForMySQL(POSUtilSQL.GetServerCurrentDateTime(dbUtil, objCnn))

           ' Taken from the local clock, not the server's, and stored as text.
           Dim timeMillisec As String = Format(Now, "dd-MM-yyyy HH:mm:ss:fff")

           sql = "Insert INTO DocumentDBLog(ThreadID, LogDetail, LogDateTime, LogTimeMillisec) " _
               & "VALUES(" & objCnn.ServerThread & ",'" & ReplaceSuitableStringForSQL(logDetail) _
               & "', " & logDate & ", '" & timeMillisec & "') "
           ' A failed insert is recorded through InsertErrorDetail rather than raised to the
           ' caller.
           Try
               dbUtil.sqlExecute(sql, objCnn)
           Catch ex As Exception
               POSDBSQLFront.POSUtilSQL.InsertErrorDetail(dbUtil, objCnn, "InsertIntoDocumentDBLog Error : " & ex.ToString)
           End Try
       End Function

       ''' <summary>
       ''' Lists the undeleted materials configured for inventory invID that have no line yet in
       ''' document docID/docShopID. Lines are read from DocDetailTemp when isInTempTable is set,
       ''' else from DocDetail.
       ''' </summary>
       Public Shared Function GetStockCountMaterialNotInStockCountDocument(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection,
                                                                           ByVal docID As Integer, ByVal docShopID As Integer,
                                                                           ByVal docTypeID As Integer, ByVal invID As Integer,
                                                                           ByVal isInTempTable As Boolean) As DataTable

           Dim sql As String
           Dim strStockTableName As String = ""
           Dim strStockType As String
           Dim strDocTableDetail As String

           If isInTempTable Then
               strDocTableDetail = "DocDetailTemp"
           Else
               strDocTableDetail = "DocDetail"
           End If

           strStockType = ""
           ' Only types 7, 24 and 30 set strStockType and read a daily, weekly or monthly material
           ' table; all other types go through StockCountMaterial and its settings.
           Select Case docTypeID
               Case 7, 24, 30
                   strStockType = "1"
           End Select

           If strStockType <> "" Then
               Select Case docTypeID
                   Case 24
                       strStockTableName = "DailyStockMaterial"

                   Case 30
                       strStockTableName = "WeeklyStockMaterial"

                   Case 7
                       strStockTableName = "MonthlyStockMaterial"

                   Case Else
                       strStockTableName = "MonthlyStockMaterial"

               End Select
               ' Anti-join: the document filters sit in the ON clause, so materials with no line
               ' in this document come back with NULL dd columns, and the IS NULL test keeps only
               ' those. In WHERE, those filters would drop every row.
               sql = "Select m.* From " & strStockTableName & " st INNER JOIN Materials m ON st.MaterialID = m.MaterialID " _
                   & " LEFT OUTER JOIN " & strDocTableDetail & " dd ON  dd.ProductID = m.MaterialID " _
                   & "AND dd.DocumentID = " & docID & " AND dd.ShopID = " & docShopID _
                   & " Where dd.ProductID IS NULL AND  st.ProductLevelID = st.ShopID " _
                   & "AND m.Deleted = 0 AND st.ProductLevelID = " & invID
           Else
               sql = "Select m.* From StockCountMaterial st INNER JOIN Materials m ON st.MaterialID = m.MaterialID " _
                    & " INNER JOIN StockCountMaterialSetting sts ON sts.StockCountTypeID = st.StockCountTypeID " _
                    & "AND sts.LangID = 1 AND  sts.DocumentTypeID = " & docTypeID & "  LEFT OUTER JOIN " & strDocTableDetail & " dd ON  dd.ProductID = m.MaterialID " _
                    & "AND dd.DocumentID = " & docID & " AND dd.ShopID = " & docShopID _
                    & " Where dd.ProductID IS NULL AND  st.ProductLevelID = st.ShopID " _
                    & "AND m.Deleted = 0 AND st.ProductLevelID = " & invID

           End If
           Return dbUtil.List(sql, objCnn)
       End Function


       ''' <summary>
       ''' Returns -1 when the property row is absent. A numeric PropertyTextValue wins; a NULL or
       ''' non-numeric text falls back to PropertyValue. For example, text "3" gives 3, and empty
       ''' text gives PropertyValue.
       ''' </summary>
       Public Shared Function GetWeeklyStockcountDay(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection) As Integer
           Dim strSql As String = "Select * From ProgramPropertyValue Where ProgramTypeID = 3" _
                       & " AND KeyID = 1 AND PropertyID = 7 "
           Dim dtb As DataTable = dbUtil.List(strSql, objCnn)
           If dtb.Rows.Count = 0 Then Return -1

           If IsDBNull(dtb.Rows(0)("PropertyTextValue")) Then Return dtb.Rows(0)("PropertyValue")
           If IsNumeric(dtb.Rows(0)("PropertyTextValue")) = False Then Return dtb.Rows(0)("PropertyValue")

           Return dtb.Rows(0)("PropertyTextValue")
       End Function

       ''' <summary>
       ''' A line whose product has no yield setting drops out. A line repeats once per UnitRatio
       ''' row sharing the yield's large unit.
       ''' </summary>
       Public Shared Function GetMaterialAmountForYieldStock(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection,
                                                             ByVal docID As Integer, ByVal docShopID As Integer) As DataTable

           Dim sql As String = "Select dd.*, y.MaterialID, y.ReceiveLargeAmount, y.YieldLargeAmount, ur.UnitLargeRatio, ur.UnitSmallRatio, " _
               & " ur.UnitLargeID, ur.UnitSmallID From DocDetail dd, UnitRatio ur, MaterialYieldSetting y Where dd.DocumentID = " & docID _
               & " AND dd.ShopID = " & docShopID _
               & " AND dd.ProductID = y.MaterialID AND  y.MaterialUnitLargeID = ur.UnitLargeID "

           Return dbUtil.List(sql, objCnn)
       End Function

       ''' <summary>
       ''' Returns the latest date of a DocumentStatus 1 document of stockCountDocType for invID. It
       ''' returns Date.MinValue instead when there is no such document, or when a status-2
       ''' stock-count document is dated after that date.
       ''' </summary>
       Public Shared Function GetLastStockCountDateForAutoCreateStockCountDocument(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection,
                                                                                   ByVal invID As Integer, ByVal stockCountDocType As Integer) As Date
           Dim sql As String = "Select Max(DocumentDate) as DocumentDate From Document Where DocumentTypeID = " & stockCountDocType _
               & " AND ProductLevelID = " & invID _
               & " AND DocumentStatus = " & 1

           Dim dtb As DataTable = dbUtil.List(sql, objCnn)
           If dtb.Rows.Count = 0 Then Return Date.MinValue
           If IsDBNull(dtb.Rows(0)("DocumentDate")) Then Return Date.MinValue

           Dim maxStockCountDate As Date = dtb.Rows(0)("DocumentDate")

           Dim allStockCountDocumentType As String = GetOtherStockCountDocumentType(dbUtil, objCnn)
           ' The separator is added only after a non-empty list, so an empty result gives just
           ' "30, 24, 7".
           If allStockCountDocumentType <> "" Then allStockCountDocumentType = allStockCountDocumentType & ", "

           allStockCountDocumentType = allStockCountDocumentType & 30 & ", " _
               & 24 & ", " & 7

           sql = "Select * From Document Where DocumentTypeID IN (" & allStockCountDocumentType & ")" _
               & " AND ProductLevelID = " & invID _
               & " AND DocumentStatus = " & 2 _
               & " AND  DocumentDate > " & FormatDateForMySQL(maxStockCountDate)
           dtb = dbUtil.List(sql, objCnn)
           If dtb.Rows.Count = 0 Then Return maxStockCountDate

           Return Date.MinValue
       End Function

       ''' <summary>
       ''' Voids (status 99) documents of inventory invID dated on or before docDate, of the other
       ''' stock-count types, 30 or 24, and in status 0 or 1, except the given document. It also
       ''' stamps the void staff and dates and clears both export flags. docDate and updateDate go
       ''' in unquoted and must already be SQL date literals.
       ''' </summary>
       Public Shared Function CancelStockCountDocumentBeforeThisStockCountDocument(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection,
                                                                                   ByVal stockCountDocID As Integer, ByVal stockCountDocShopID As Integer,
                                                                                   ByVal docDate As String, ByVal invID As Integer,
                                                                                   ByVal cancelStaffID As Integer, ByVal updateDate As String) As Integer

           Dim allStockCountDocumentType As String = GetOtherStockCountDocumentType(dbUtil, objCnn)
           If allStockCountDocumentType <> "" Then allStockCountDocumentType = allStockCountDocumentType & ", "

           allStockCountDocumentType = allStockCountDocumentType & 30 & ", " _
                & 24

           Dim allStatus As String = 1 & ", " & 0

           Dim sql As String = "Update Document Set DocumentStatus = " & 99 & ", VoidBy = " & cancelStaffID _
               & ",  CancelDate = " & updateDate & ", UpdateDate = " & updateDate & ", AlreadyExportToHQ = 0, AlreadyExportToBranch = 0 Where ProductLevelID = " & invID _
               & " AND DocumentDate <= " & docDate _
               & " AND DocumentTypeID IN (" & allStockCountDocumentType & ") AND " _
               & " NOT (DocumentID = " & stockCountDocID _
               & " AND ShopID = " & stockCountDocShopID & ")" _
               & " AND  DocumentStatus IN (" & allStatus & ") "
           Return dbUtil.sqlExecute(sql, objCnn)
       End Function

       ''' <summary>
       ''' Returns all type-7 documents of invID on docDate, whatever their status; docDate must
       ''' already be an SQL literal.
       ''' </summary>
       Public Shared Function GetStockCountDocument(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection,
                                                    ByVal docDate As String, ByVal invID As Integer) As DataTable

           Dim sql As String = "Select * From Document Where DocumentDate = " & docDate _
               & " AND ProductLevelID = " & invID _
               & " AND DocumentTypeID = 7"

           Return dbUtil.List(sql, objCnn)
       End Function

       ''' <summary>
       ''' Returns an empty string when the document has no linked template or the template has no
       ''' code.
       ''' </summary>
       Public Shared Function GetTemplateCodeFromDocument(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection,
                                                          ByVal docID As Integer, ByVal docShopID As Integer) As String
           Dim sql As String = "Select dt.TemplateCode From Document d, DocumentTemplate dt Where d.DocumentID = " & docID _
               & " AND d.ShopID = " & docShopID _
               & " AND d.FromTemplateID = dt.TemplateID AND d.FromTemplateShopID = dt.TemplateShopID "

           Dim dtb As DataTable = dbUtil.List(sql, objCnn)
           If dtb.Rows.Count = 0 Then Return ""
           If IsDBNull(dtb.Rows(0)("TemplateCode")) Then Return ""

           Return CStr(dtb.Rows(0)("TemplateCode"))
       End Function

       ''' <summary>
       ''' Matches only while the URL still contains "Purcahse", so rerunning after the change
       ''' updates no rows.
       ''' </summary>
       Public Shared Function CorrectPurchasRequestURL(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection) As Integer
           Dim sql As String = "UPDATE PermissionItem SET PermissionItemURL = 'Inventory/PurchaseRequest.aspx' WHERE PermissionItemID = 15140 AND PermissionItemURL Like '%Purcahse%';"
           Return dbUtil.sqlExecute(sql, objCnn)
       End Function

       ''' <summary>
       ''' Gives the same column names as GetAccountDataForPrintAddressInPO, with AccountCode always
       ''' empty. It lists only companies whose ProductLevel row is not deleted.
       ''' </summary>
       Public Shared Function GetCompanyProfileForPrintAddressInPO(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection) As DataTable

           Dim sql As String = "Select c.CompanyID as AccountID, '' as AccountCode, c.CompanyName as AccountName From ProductLevel pl, CompanyProfile c " _
                   & "Where pl.ProductLevelID = c.CompanyID AND pl.Deleted = 0 Order By AccountName "

           Return dbUtil.List(sql, objCnn)
       End Function

       Public Shared Function GetAccountDataForPrintAddressInPO(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection) As DataTable
           Dim sql As String = "Select AccountID, AccountCode, AccountName From AccountData Where Deleted = 0 Order By AccountCode, AccountName "

           Return dbUtil.List(sql, objCnn)
       End Function

       ''' <summary>
       ''' The language filter sits in ON, so the account is still returned, with NULL ProvinceName,
       ''' when no name exists in langID.
       ''' </summary>
       Public Shared Function GetAccountDataDetailAndProvince(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal accountID As Integer, ByVal langID As Integer) As DataTable
           Dim sql As String = "Select a.*, p.ProvinceName From AccountData a LEFT OUTER JOIN Provinces p " _
               & "ON a.AccountProvince = p.ProvinceID AND p.LangID = " & langID _
               & " Where AccountID = " & accountID

           Return dbUtil.List(sql, objCnn)
       End Function

       ''' <summary>
       ''' Adds a DocumentFormID 14 property row for each undeleted IsAddReduceDoc type of shop 1
       ''' (LangID 1) that lacks one. The anti-join skips types that already have a row, so repeat
       ''' calls insert nothing new.
       ''' </summary>
       Public Shared Function CheckAndAutoAddDocumentTypePropertyForAddReduceDocument(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection) As Integer
           Dim sql As String = "INSERT INTO DocumentTypeProperty(DocumentTypeID, DocumentFormID, Description) " _
               & "Select dt.DocumentTypeID, 14, dt.DocumentTypeName From DocumentType dt LEFT OUTER JOIN DocumentTypeProperty dtp " _
               & "ON dt.DocumentTypeID = dtp.DocumentTypeID Where dtp.DocumentTypeID IS NULL AND dt.ShopID = 1 AND dt.Deleted =  0 AND dt.LangID = 1 AND dt.IsAddReduceDoc = 1 "

           Return dbUtil.sqlExecute(sql, objCnn)
       End Function

   End Class
