' Exposes inventory operations on this partial class as thin wrappers that forward to the
' stock-count, document-batch, PO-from-batch, document, report-data, MAC5 export/import,
' summary-report and template modules. Each wrapper returns the callee's result, usually a Boolean
' with the message in the ByRef resultText. Shared methods take the caller's dbUtil and conn.
' Instance methods use the class's clsVariable, reading its DocDBUtil, DocConn and current staff
' data where needed. The PO-from-batch wrappers all work on one PODocumentFromSelectBatch_Data
' passed ByRef, so whatever the load or new call puts in it is what the detail edits, save,
' approve, cancel and exit calls see.
Option Strict Off
Option Explicit On

Imports System.Data.SqlClient
Imports MySql.Data.MySqlClient
Imports POSMySQL
Imports POSMySQL.POSControl
Imports POSTypeClass
Imports pRoMiSePrgOptProperty
Imports CostingClass

Imports pRoMiSeUtil.pRoMiSeUtil

Imports POSDBSQLFront.FrontDBSQL
Imports POSDBSQLFront.POSUtilSQL

Partial Public Class POSInventoryJALLABEXModule



    ''' <summary>
    ''' Adds counted material rows to the stock-count document identified by docID and docShopID.
    ''' The material, amount and unit arrays are handed over unchanged, and the callee's Boolean and
    ''' resultText come back as they are.
    ''' </summary>
    Public Shared Function StockCount_AddDocDetail(ByVal dbUtil As CDBUtil, ByVal conn As MySqlConnection, _
                                                      ByVal docID As Integer, ByVal docShopID As Integer, _
                                                      ByVal materialID As Integer(), _
                                                      ByVal currentAmount As Decimal(), ByVal stockAmount As Decimal(), ByVal unitLargeID As Integer(), _
                                                      ByVal insertInDocDetailTemp As Boolean, _
                                                      ByRef resultText As String) As Boolean

        ' The callee receives stockAmount before currentAmount, the reverse of this method's
        ' parameter order, and a fixed False after insertInDocDetailTemp. Keep this mapping if
        ' either signature changes, or the two amount arrays will land in each other's place.
        Return StockCountModule.AddDocDetailForStockCount(dbUtil, conn, docID, docShopID, _
                                                          materialID, stockAmount, _
                                                          currentAmount, unitLargeID, _
                                                          insertInDocDetailTemp, False, _
                                                          resultText)

    End Function

    ''' <summary>
    ''' Passes the document's ID pair through to the routine that cancels stock-count documents
    ''' placed before this one. The success flag and resultText come straight from that routine.
    ''' </summary>
    Public Shared Function StockCount_CancelStockCountDocumentBeforeThisDocument(ByVal dbUtil As CDBUtil, ByVal conn As MySqlConnection, _
                                                                                 ByVal docID As Integer, ByVal docShopID As Integer, _
                                                                                 ByRef resultText As String) As Boolean

        ' The callee's name uses the longer "BeforeThisStockCountDocument" form. Only the ID pair
        ' and the shared connection are passed, so it must find the earlier documents itself.
        Return StockCountModule.CancelStockCountDocumentBeforeThisStockCountDocument(dbUtil, conn, docID, docShopID, resultText)

    End Function

    ''' <summary>
    ''' The month-based counterpart of the method above. It identifies the cutoff by docMonth,
    ''' docYear and the inventory invID rather than by a document ID, and forwards them in that
    ''' order.
    ''' </summary>
    Public Shared Function StockCount_CancelStockCountDocumentBeforeThisMonth(ByVal dbUtil As CDBUtil, ByVal conn As MySqlConnection, _
                                                                            ByVal docMonth As Integer, ByVal docYear As Integer, ByVal invID As Integer, _
                                                                            ByRef resultText As String) As Boolean

        Return StockCountModule.CancelStockCountDocumentBeforeThisMonthlyStockCount(dbUtil, conn, docMonth, docYear, invID, resultText)

    End Function

    ''' <summary>
    ''' Asks the stock-count module to rebuild the material list of an existing document.
    ''' insertInDocDetailTemp is forwarded untouched, as in StockCount_AddDocDetail, so callers
    ''' choose the same temp-table behaviour for both calls.
    ''' </summary>
    Public Shared Function StockCount_RefreshStockCountMaterialInDocument(ByVal dbUtil As CDBUtil, ByVal conn As MySqlConnection, _
                                                                          ByVal docID As Integer, ByVal docShopID As Integer, _
                                                                          ByVal insertInDocDetailTemp As Boolean, _
                                                                          ByRef resultText As String) As Boolean

        Return StockCountModule.RefreshStockCountMaterialInDocument(dbUtil, conn, docID, docShopID, _
                                                                    insertInDocDetailTemp, resultText)

    End Function

    ''' <summary>
    ''' Parses a CSV file into ImportCountStockMaterial_Data items returned through the ByRef list.
    ''' The list type is the one StockCount_AddDocDetailFromStockCountList takes, so a loaded list
    ''' can be passed straight on to that method.
    ''' </summary>
    Public Shared Function StockCount_LoadStockCountFromCSVToList(ByVal dbUtil As CDBUtil, ByVal conn As MySqlConnection, _
                                                                  ByVal csvFileName As String, _
                                                                  ByRef countStockMaterialList As List(Of ImportCountStockMaterial_Data), _
                                                                  ByRef resultText As String) As Boolean

        Return StockCountModule.LoadStockCountDataFromCSVFileToList(dbUtil, conn, csvFileName, countStockMaterialList, resultText)

    End Function

    ''' <summary>
    ''' Writes the items of a list, such as the one filled by
    ''' StockCount_LoadStockCountFromCSVToList, into the document identified by docID and docShopID.
    ''' Success and the message come back from the callee unchanged.
    ''' </summary>
    Public Shared Function StockCount_AddDocDetailFromStockCountList(ByVal dbUtil As CDBUtil, ByVal conn As MySqlConnection, _
                                                                     ByVal docID As Integer, ByVal docShopID As Integer, _
                                                                     ByVal countStockMaterialList As List(Of ImportCountStockMaterial_Data), _
                                                                     ByRef resultText As String) As Boolean

        Return StockCountModule.AddDocDetailFromStockCountListFromFile(dbUtil, conn, docID, docShopID, countStockMaterialList, resultText)

    End Function

    ''' <summary>
    ''' Unlike the Shared wrappers above, this one uses the instance's clsVariable for its
    ''' connection. It also reorders the arguments, putting stockCountDocType ahead of documentDate
    ''' in the call.
    ''' </summary>
    Public Function StockCount_ResetAllStockToZeroForStockCount(ByVal documentDate As Date, ByVal inventoryID As Integer, ByVal stockCountDocType As Integer, _
                                                                ByRef resultText As String) As Boolean

        Return StockCountModule.ResetMaterialStockToZeroForStockCount(clsVariable, stockCountDocType, documentDate, inventoryID, resultText)

    End Function

    ''' <summary>
    ''' Calls AutoForwardStockCount with True as its fourth argument.
    ''' StockCount_AutoCreateDailyWeeklyStockCountMaterialForMajor makes the same call with False,
    ''' and that flag is the only difference between the two methods.
    ''' </summary>
    Public Function StockCount_AutoDailyWeeklyStockCountMaterial(ByVal documentDate As Date, ByVal inventoryID As Integer, _
                                                                ByRef resultText As String) As Boolean

        Return StockCountModule.AutoForwardStockCount(clsVariable, documentDate, inventoryID, True, resultText)

    End Function

    ''' <summary>
    ''' Shares CanCountDailyOrWeeklyStock with StockCount_CanCountDailyStock. This one passes
    ''' StandardUnitLevel.Week, and that unit level is the only argument the two calls differ in.
    ''' </summary>
    Public Function StockCount_CanCountWeeklyStock(ByVal documentDate As Date) As Boolean

        Return StockCountModule.CanCountDailyOrWeeklyStock(clsVariable, documentDate, Unit_Data.StandardUnitLevel.Week)

    End Function

    ''' <summary>
    ''' Shares CanCountDailyOrWeeklyStock with StockCount_CanCountWeeklyStock, passing
    ''' StandardUnitLevel.Day instead of Week. The documentDate and clsVariable arguments are the
    ''' same in both calls.
    ''' </summary>
    Public Function StockCount_CanCountDailyStock(ByVal documentDate As Date) As Boolean

        Return StockCountModule.CanCountDailyOrWeeklyStock(clsVariable, documentDate, Unit_Data.StandardUnitLevel.Day)

    End Function

    ''' <summary>
    ''' Reads the last stock-count date for the inventory at the Day level, using the document
    ''' connection held in clsVariable. The DateTime comes back without any adjustment here.
    ''' </summary>
    Public Function StockCount_Daily_GetLastWorkingStockDate(ByVal inventoryID As Integer) As DateTime

        Return InventorySQL.GetLastStockCountDateForAutoCreateStockCountDocument(clsVariable.DocDBUtil, clsVariable.DocConn, _
                                                                                inventoryID, Unit_Data.StandardUnitLevel.Day)

    End Function

    ''' <summary>
    ''' Same query as StockCount_Daily_GetLastWorkingStockDate, but at StandardUnitLevel.Week. Both
    ''' go through clsVariable.DocDBUtil and clsVariable.DocConn.
    ''' </summary>
    Public Function StockCount_Weekly_GetLastWorkingStockDate(ByVal inventoryID As Integer) As DateTime

        Return InventorySQL.GetLastStockCountDateForAutoCreateStockCountDocument(clsVariable.DocDBUtil, clsVariable.DocConn, _
                                                                                inventoryID, Unit_Data.StandardUnitLevel.Week)

    End Function

    ''' <summary>
    ''' Makes the same AutoForwardStockCount call as StockCount_AutoDailyWeeklyStockCountMaterial,
    ''' but passes False as the fourth argument.
    ''' </summary>
    Public Function StockCount_AutoCreateDailyWeeklyStockCountMaterialForMajor(ByVal documentDate As Date, ByVal inventoryID As Integer, _
                                                                ByRef resultText As String) As Boolean
        Return StockCountModule.AutoForwardStockCount(clsVariable, documentDate, inventoryID, False, resultText)
    End Function

    ''' <summary>
    ''' Works out the business day the inventory is trading in. A shop open 24 hours, or one with no
    ''' open/close row, gets the server's calendar date. Otherwise GetOperateDay receives the server
    ''' time together with the shop's open and close hours. This method takes dbUtil and conn as
    ''' parameters and does not touch clsVariable.
    ''' </summary>
    Public Function Inventory_GetCurrentOperationDate(ByVal dbUtil As CDBUtil, ByVal conn As MySqlConnection, _
                                                      ByVal invID As Integer) As DateTime
        Dim serverDateTime As DateTime

        ' The server clock is read once, before any branch, so every return path works from the
        ' same instant. For example, a 24-hour shop at 01:30 server time gets that same day at
        ' 00:00.
        serverDateTime = POSDBSQLFront.POSUtilSQL.GetServerCurrentDateTime(dbUtil, conn)
        'ประกาศตัวแปรที่ต้องใช้ และหา วัน Dead Line ของร้าน
        Dim bIsShopOpen24Hour As Boolean
        Dim shopOpenTimeTable As DataTable
        Dim openHour As DateTime
        Dim closeHour As DateTime

        ' The 24-hour check runs first, so no open/close query is made for such shops.
        bIsShopOpen24Hour = InventorySQL.IsShopOpen24Hour(dbUtil, conn, invID)
        If bIsShopOpen24Hour Then
            Return serverDateTime.Date
        Else
            shopOpenTimeTable = InventorySQL.GetShopOpenAndCloseTime(dbUtil, conn, invID)

            ' An empty table would make Rows(0) below throw, so it falls back to the plain server
            ' date.
            If shopOpenTimeTable.Rows.Count = 0 Then
                Return serverDateTime.Date
            End If

            ' Only the first row is read; any further rows are ignored. A null OpenHour becomes
            ' 00:00 on a fixed date.
            If IsDBNull(shopOpenTimeTable.Rows(0).Item("OpenHour")) Then
                openHour = New DateTime(2012, 1, 1, 0, 0, 0)
            Else
                openHour = CDate(shopOpenTimeTable.Rows(0).Item("OpenHour"))
            End If

            ' A null CloseHour becomes 23:59 on the same fixed date. If both columns are null, the
            ' range covers the whole day from 00:00 to 23:59.
            If IsDBNull(shopOpenTimeTable.Rows(0).Item("CloseHour")) Then
                closeHour = New DateTime(2012, 1, 1, 23, 59, 0)
            Else
                closeHour = CDate(shopOpenTimeTable.Rows(0).Item("CloseHour"))
            End If

            Return GetOperateDay(serverDateTime, openHour, closeHour)
        End If


    End Function

#Region "Matieral Stock Count"
    ''' <summary>
    ''' Converts an amount in the material's small unit into its equivalent in each unit level,
    ''' returned through displayAmountInEachUnit. UnitSmall is passed as the level of
    ''' unitSmallAmount, so callers must give the amount in small units. reportID is forwarded
    ''' without being used here.
    ''' </summary>
    Public Shared Function StockCount_DisplayMaterialAmountInEachUnit(ByVal dbUtil As CDBUtil, ByVal conn As MySqlConnection, _
                                                                      ByVal reportID As String, ByVal materialID As Integer, _
                                                                      ByVal unitSmallAmount As Decimal, _
                                                                      ByRef displayAmountInEachUnit As DisplayAmountInEachUnitRatio_Data, ByRef resultText As String) As Boolean
        Return MaterialModule.DisplayMaterialAmountInEachUnitLevel(dbUtil, conn, materialID, Unit_Data.StandardUnitLevel.UnitSmall, unitSmallAmount, reportID, displayAmountInEachUnit, resultText)
    End Function
#End Region

    ''' <summary>
    ''' Searches document batches by type, status, date range and inventory. The last six arguments
    ''' are fixed at -1, 0, False, False, False, whereas
    ''' PODocumentFromBatch_SearchReferFromBatchForPOBatch passes 0, a refer-to type, True and two
    ''' delivery-date flags. Keep that split if the callee changes.
    ''' </summary>
    Public Function PODocumentFromBatch_SearchPOBatch(ByVal searchPOBatchType As Integer, ByVal batchStatus As String, _
                                                      ByVal startDate As Date, ByVal endDate As Date, _
                                                      ByVal searchInvID As String) As List(Of SearchDocumentBatchResult_Data)

        Dim searchResultList As List(Of SearchDocumentBatchResult_Data)

        searchResultList = DocumentBatchModule.SearchDocumentBatch(clsVariable, searchPOBatchType, batchStatus, _
                                                                       startDate, endDate, searchInvID, _
                                                                       -1, 0, False, False, False)

        Return searchResultList

    End Function

    ''' <summary>
    ''' Uses the same SearchDocumentBatch as PODocumentFromBatch_SearchPOBatch, but the status is
    ''' fixed rather than supplied by the caller. The delivery-date flags are passed through in
    ''' place of the fixed False values that method sends.
    ''' </summary>
    Public Function PODocumentFromBatch_SearchReferFromBatchForPOBatch(ByVal searchBatchType As String, ByVal referToBatchType As Integer, _
                                                                      ByVal startDate As Date, ByVal endDate As Date, _
                                                                      ByVal searchInvID As String, _
                                                                      ByVal isSearchByDeliveryDate As Boolean, ByVal includeNoDeliveryDate As Boolean) As List(Of SearchDocumentBatchResult_Data)

        Dim searchResultList As List(Of SearchDocumentBatchResult_Data)
        Dim batchStatus As String
        ' The status is a String here, and it is always "2" for this search whatever the caller
        ' asks.
        batchStatus = "2"

        searchResultList = DocumentBatchModule.SearchDocumentBatch(clsVariable, searchBatchType, batchStatus, _
                                                                   startDate, endDate, searchInvID, _
                                                                   0, referToBatchType, _
                                                                   True, isSearchByDeliveryDate, includeNoDeliveryDate)

        Return searchResultList

    End Function

    ''' <summary>
    ''' Adds reference links from the given batches to the PO batch held in POFromBatch. The ID,
    ''' shop and type arrays are forwarded as they are, and the updated state comes back through the
    ''' ByRef argument.
    ''' </summary>
    Public Function PODocumentFromBatch_AddSelectReferFromBatch(ByVal addReferBatchID As Integer(), ByVal addReferBatchShopID As Integer(), ByVal addRefBatchTypeID As Integer(), _
                                                                ByRef POFromBatch As PODocumentFromSelectBatch_Data, ByRef resultText As String) As Boolean

        Return PODocumentFromBatchModule.AddNewBatchReferenceLinkToPOBatch(clsVariable, addReferBatchID, addReferBatchShopID, addRefBatchTypeID, POFromBatch, resultText)

    End Function

    ''' <summary>
    ''' The reverse of PODocumentFromBatch_AddSelectReferFromBatch. It takes only ID and shop
    ''' arrays, with no type array, and the callee updates POFromBatch in place.
    ''' </summary>
    Public Function PODocumentFromBatch_RemoveSelectReferFromBatch(ByVal deleteReferBatchID As Integer(), ByVal deleteReferBatchShopID As Integer(), _
                                                                   ByRef POFromBatch As PODocumentFromSelectBatch_Data, ByRef resultText As String) As Boolean

        Return PODocumentFromBatchModule.RemoveBatchReferenceLinkFromPOBatch(clsVariable, deleteReferBatchID, deleteReferBatchShopID, POFromBatch, resultText)

    End Function

    ''' <summary>
    ''' Loads a PO batch into POFromBatch. The previous batch's ID pair (oldDocBatchID,
    ''' oldDocShopID) is passed alongside the new one, so the loader receives both.
    ''' </summary>
    Public Function PODocumentFromBatch_LoadDocumentBatch(ByVal POID As Integer, ByVal docBatchID As Integer, ByVal docShopID As Integer, _
                                                          ByVal oldDocBatchID As Integer, ByVal oldDocShopID As Integer, _
                                                          ByRef POFromBatch As PODocumentFromSelectBatch_Data, ByRef resultText As String) As Boolean

        Return PODocumentFromBatchModule.LoadPODocumentFromBatch(clsVariable, POID, docBatchID, docShopID, oldDocBatchID, oldDocShopID, POFromBatch, resultText)

    End Function

    ''' <summary>
    ''' Starts a new PO batch for the given PO and inventory. The result lands in POFromBatch, which
    ''' the later detail, save and approve wrappers then operate on.
    ''' </summary>
    Public Function PODocumentFromBatch_NewDocumentBatch(ByVal POID As Integer, invID As Integer, ByRef POFromBatch As PODocumentFromSelectBatch_Data, ByRef resultText As String) As Boolean

        Return PODocumentFromBatchModule.CreateNewPODocumentBatch(clsVariable, POID, invID, POFromBatch, resultText)

    End Function

    ''' <summary>
    ''' Edits a row of the request document inside the batch, not the PO document. Price, discount,
    ''' discount percent and VAT type are all 0, and the supplier code, delivery costs and extra
    ''' fields are blank or zero. Only the quantity, material and unit come from the caller.
    ''' </summary>
    Public Function PODocumentFromBatch_UpdateDocDetailForRequest(ByRef POFromBatch As PODocumentFromSelectBatch_Data, ByVal indexInList As Integer, ByVal materialID As Integer, _
                                                                        ByVal addAmount As Decimal, ByVal materialUnitLargeID As Integer, ByRef resultText As String) As Boolean

        Return DocumentModule.AddOrUpdateDocDetail(clsVariable, POFromBatch.RequestDocumentData, indexInList, materialID, addAmount, materialUnitLargeID, _
                                       0, 0, 0, 0, 0, _
                                       0, "", _
                                       0, 0, _
                                       0, 0, 0, 0, 0, _
                                       "", "", "", "", _
                                       "", resultText)

    End Function

    ''' <summary>
    ''' Full form of the PO-document row edit. It writes into POFromBatch.PODocumentData, filling
    ''' pricing, VAT, supplier code, two delivery costs and five numeric and five text extras. The
    ''' two leading zeros after the unit ID are fixed, just as they are in the request-row call.
    ''' </summary>
    Public Function PODocumentFromBatch_UpdateDocDetailForPODocument(ByRef POFromBatch As PODocumentFromSelectBatch_Data, ByVal indexInList As Integer, ByVal materialID As Integer, _
                                                                       ByVal addAmount As Decimal, ByVal materialUnitLargeID As Integer, _
                                                                       ByVal pricePerUnit As Decimal, ByVal discountAmount As Decimal, ByVal discountPercent As Decimal, _
                                                                       ByVal materialVATType As Integer, _
                                                                       ByVal supplierMaterialCode As String, _
                                                                       ByVal deliveryCost As Decimal, ByVal deliveryCost2 As Decimal, _
                                                                       ByVal extraValue1 As Decimal, ByVal extraValue2 As Decimal, ByVal extraValue3 As Decimal, ByVal extraValue4 As Decimal, ByVal extraValue5 As Decimal, _
                                                                       ByVal extraText1 As String, ByVal extraText2 As String, ByVal extraText3 As String, ByVal extraText4 As String, ByVal extraText5 As String, _
                                                                       ByRef resultText As String) As Boolean

        Return DocumentModule.AddOrUpdateDocDetail(clsVariable, POFromBatch.PODocumentData, indexInList, materialID, addAmount, materialUnitLargeID, _
                                       0, 0, pricePerUnit, discountAmount, discountPercent, _
                                       materialVATType, supplierMaterialCode, _
                                       deliveryCost, deliveryCost2, _
                                       extraValue1, extraValue2, extraValue3, extraValue4, extraValue5, _
                                       extraText1, extraText2, extraText3, extraText4, extraText5, _
                                       resultText)

    End Function
    ''' <summary>
    ''' Overload without the supplier code, delivery and extra fields. It calls a shorter
    ''' AddOrUpdateDocDetail overload, so whatever defaults that overload uses for the omitted
    ''' fields apply here.
    ''' </summary>
    Public Function PODocumentFromBatch_UpdateDocDetailForPODocument(ByRef POFromBatch As PODocumentFromSelectBatch_Data, ByVal indexInList As Integer, ByVal materialID As Integer, _
                                                                       ByVal addAmount As Decimal, ByVal materialUnitLargeID As Integer, _
                                                                       ByVal pricePerUnit As Decimal, _
                                                                       ByVal discountAmount As Decimal, ByVal discountPercent As Decimal, _
                                                                       ByVal materialVATType As Integer, _
                                                                       ByRef resultText As String) As Boolean


        Return DocumentModule.AddOrUpdateDocDetail(clsVariable, POFromBatch.PODocumentData, indexInList, materialID, addAmount, materialUnitLargeID, _
                                         0, 0, _
                                         pricePerUnit, _
                                         discountAmount, discountPercent, _
                                         materialVATType, _
                                         resultText)

    End Function
    ''' <summary>
    ''' Writes the whole batch in POFromBatch to the database, together with PO header values
    ''' (terms, credit days, due date, vendor and vendor group) and request header values (delivery
    ''' date, note, invoice reference). Parameters are forwarded in their declared order.
    ''' </summary>
    Public Function PODocumentFromBatch_SaveDataIntoDB(ByRef POFromBatch As PODocumentFromSelectBatch_Data, _
                                                       ByVal inventoryID As Integer, ByVal batchDate As Date, ByVal batchName As String, _
                                                       ByVal poTermOfPayment As Integer, ByVal poCreditDay As Integer, ByVal poDueDate As Date, _
                                                       ByVal vendorID As Integer, ByVal vendorGroupID As Integer, ByVal vendorGroupShopID As Integer, _
                                                       ByVal poNote As String, ByVal poInvoiceReference As String, _
                                                       ByVal requestDeliveryDate As Date, _
                                                       ByVal requestNote As String, ByVal requestInvoiceReference As String, _
                                                       ByRef resultText As String) As Boolean
        Return PODocumentFromBatchModule.POSaveBatchDataIntoDB(clsVariable, POFromBatch, inventoryID, _
                                                               batchDate, batchName, _
                                                               poTermOfPayment, poCreditDay, poDueDate, _
                                                               vendorID, vendorGroupID, vendorGroupShopID, _
                                                               poNote, poInvoiceReference, _
                                                               requestDeliveryDate, _
                                                               requestNote, requestInvoiceReference, _
                                                               resultText)
    End Function

    ''' <summary>
    ''' Cancels the batch held in POFromBatch, recording cancelStaffID as the staff member who
    ''' cancelled it. The updated state comes back through the ByRef argument.
    ''' </summary>
    Public Function PODocumentFromBatch_CancelPOBatch(ByVal cancelStaffID As Integer, _
                                                      ByRef POFromBatch As PODocumentFromSelectBatch_Data, ByRef resultText As String) As Boolean

        Return PODocumentFromBatchModule.CancelPODocumentBatch(clsVariable, cancelStaffID, POFromBatch, resultText)

    End Function

    ''' <summary>
    ''' Closes a batch session. If the batch has a positive ID and shop ID, it stamps the update
    ''' date and releases the staff access lock for three records in turn: the batch, its PO
    ''' document, then its request document. If either batch ID is zero or negative, nothing is
    ''' written.
    ''' </summary>
    Public Function PODocumentFromBatch_ExitBatch(ByRef POFromBatch As PODocumentFromSelectBatch_Data) As Boolean

        ' And is not short-circuiting, but both operands are plain property reads, so evaluating
        ' both has no side effect. The PO and request documents are not checked separately; they
        ' are assumed valid whenever the batch IDs are.
        If POFromBatch.POBatchData.DocumentBatchID > 0 And POFromBatch.POBatchData.DocumentShopID > 0 Then
            POFromBatch.POBatchData.SetUpdateDateForThisDocumentBatch(clsVariable.DocDBUtil, clsVariable.DocConn, clsVariable.DocCurrentStaffData.iStaffID)
            DocumentUtil.ReleaseCurrentAccessStaffForDocumentBatch(clsVariable, POFromBatch.POBatchData.DocumentBatchID, POFromBatch.POBatchData.DocumentShopID)

            POFromBatch.PODocumentData.SetUpdateDateForThisDocument(clsVariable.DocDBUtil, clsVariable.DocConn, clsVariable.DocCurrentStaffData.iStaffID)
            DocumentUtil.ReleaseCurrentAccessStaff(clsVariable, POFromBatch.PODocumentData.DocumentID, POFromBatch.PODocumentData.DocumentShopID)

            POFromBatch.RequestDocumentData.SetUpdateDateForThisDocument(clsVariable.DocDBUtil, clsVariable.DocConn, clsVariable.DocCurrentStaffData.iStaffID)
            DocumentUtil.ReleaseCurrentAccessStaff(clsVariable, POFromBatch.RequestDocumentData.DocumentID, POFromBatch.RequestDocumentData.DocumentShopID)
        End If

        ' The Boolean result is True on every path, so it does not report whether the updates or
        ' releases worked.
        Return True

    End Function

    ''' <summary>
    ''' Approves the batch in POFromBatch under approveStaffID. documentBatchDate is passed through
    ''' as the batch date, and the callee's result and message come back unchanged.
    ''' </summary>
    Public Function PODocumentFromBatch_ApprovePOBatch(ByVal approveStaffID As Integer, ByVal documentBatchDate As Date, _
                                                      ByRef POFromBatch As PODocumentFromSelectBatch_Data, ByRef resultText As String) As Boolean

        Return PODocumentFromBatchModule.ApprovePOBatch(clsVariable, approveStaffID, documentBatchDate, POFromBatch, resultText)

    End Function


#Region "CrystalReport"
    ''' <summary>
    ''' Builds the preview tables for printing every document in a batch identified by its ID pair.
    ''' The overload below does the same from a DocumentBatch_Data object the caller already holds.
    ''' </summary>
    Public Function GenerateDataForPrintAllDocumentInBatchForCrytalReport(ByVal docBatchID As Integer, ByVal docBatchShopID As Integer, ByVal isDisplayCost As Boolean, ByVal previewFunction As Integer, _
                                                                          ByRef previewForCrytalReport As DataTableForCrytalReportDocumentPreview, _
                                                                          ByRef resultText As String) As Boolean
        Return DataForCrytalReportModule.GenerateDataForPrintDocumentBatch(clsVariable, docBatchID, docBatchShopID, isDisplayCost, previewFunction, previewForCrytalReport, resultText)
    End Function

    ''' <summary>
    ''' Object-based overload. It hands docBatchData to the report module as is, with no lookup by
    ''' ID here.
    ''' </summary>
    Public Function GenerateDataForPrintAllDocumentInBatchForCrytalReport(ByVal docBatchData As DocumentBatch_Data, _
                                                                          ByVal isDisplayCost As Boolean, ByVal previewFunction As Integer, _
                                                                          ByRef previewForCrytalReport As DataTableForCrytalReportDocumentPreview, _
                                                                          ByRef resultText As String) As Boolean
        Return DataForCrytalReportModule.GenerateDataForPrintDocumentBatch(clsVariable, docBatchData, isDisplayCost, previewFunction, previewForCrytalReport, resultText)
    End Function

    ''' <summary>
    ''' Request-side print for a single batch, identified by ID. The scalar IDs are wrapped into
    ''' one-element arrays, because the report module takes arrays. The False sixth argument is what
    ''' separates every request overload from the matching prepare overload, which passes True.
    ''' </summary>
    Public Function GenerateDataForPrintAllRequestDocumentInRquestAndPrepareBatchForCrytalReport(ByVal requestBatchID As Integer, ByVal requestBatchShopID As Integer, _
                                                                                                 ByVal isDisplayCost As Boolean, ByVal previewFunction As Integer, _
                                                                                                 ByRef previewForCrytalReport As DataTableForCrytalReportDocumentPreview, _
                                                                                                 ByRef resultText As String) As Boolean
        ' Dim x(0) makes an array of length 1 with upper bound 0. For example, requestBatchID 15
        ' with shop 3 becomes {15} and {3}.
        Dim reqBatchIDs(0) As Integer
        Dim reqBatchShopIDs(0) As Integer
        reqBatchIDs(0) = requestBatchID
        reqBatchShopIDs(0) = requestBatchShopID

        Return DataForCrytalReportModule.GenerateDataForPrintRequestAndPrepareBatch(clsVariable, reqBatchIDs, reqBatchShopIDs, isDisplayCost, previewFunction, False, previewForCrytalReport, resultText)
    End Function

    ''' <summary>
    ''' Single-object overload. It wraps requestBatchData in a one-item list so it can use the list
    ''' form of the report call, still with False.
    ''' </summary>
    Public Function GenerateDataForPrintAllRequestDocumentInRquestAndPrepareBatchForCrytalReport(ByVal requestBatchData As RequestAndPrepareBatch_Data, _
                                                                                                 ByVal isDisplayCost As Boolean, ByVal previewFunction As Integer, _
                                                                                                 ByRef previewForCrytalReport As DataTableForCrytalReportDocumentPreview, _
                                                                                                 ByRef resultText As String) As Boolean
        Dim requestBatchList As New List(Of RequestAndPrepareBatch_Data)
        requestBatchList.Add(requestBatchData)

        Return DataForCrytalReportModule.GenerateDataForPrintRequestAndPrepareBatch(clsVariable, requestBatchList, isDisplayCost, previewFunction, False, previewForCrytalReport, resultText)
    End Function

    ''' <summary>
    ''' Array overload for several request batches. The ID and shop arrays go straight to the report
    ''' module, with False selecting request documents.
    ''' </summary>
    Public Function GenerateDataForPrintAllRequestDocumentInRquestAndPrepareBatchForCrytalReport(ByVal requestBatchID As Integer(), ByVal requestBatchShopID As Integer(), _
                                                                                                 ByVal isDisplayCost As Boolean, ByVal previewFunction As Integer, _
                                                                                                 ByRef previewForCrytalReport As DataTableForCrytalReportDocumentPreview, _
                                                                                                 ByRef resultText As String) As Boolean

        Return DataForCrytalReportModule.GenerateDataForPrintRequestAndPrepareBatch(clsVariable, requestBatchID, requestBatchShopID, isDisplayCost, previewFunction, False, previewForCrytalReport, resultText)
    End Function

    ''' <summary>
    ''' List overload for several request batches, each already loaded as
    ''' RequestAndPrepareBatch_Data, with the same False flag.
    ''' </summary>
    Public Function GenerateDataForPrintAllRequestDocumentInRquestAndPrepareBatchForCrytalReport(ByVal requestBatchDataList As List(Of RequestAndPrepareBatch_Data), _
                                                                                                 ByVal isDisplayCost As Boolean, ByVal previewFunction As Integer, _
                                                                                                 ByRef previewForCrytalReport As DataTableForCrytalReportDocumentPreview, _
                                                                                                 ByRef resultText As String) As Boolean

        Return DataForCrytalReportModule.GenerateDataForPrintRequestAndPrepareBatch(clsVariable, requestBatchDataList, isDisplayCost, previewFunction, False, previewForCrytalReport, resultText)
    End Function

    ''' <summary>
    ''' Prepare-side counterpart of the single-ID request overload. It builds the same one-element
    ''' arrays but passes True, so the report module gets the prepare selection.
    ''' </summary>
    Public Function GenerateDataForPrintAllPrepareDocumentInRquestAndPrepareBatchForCrytalReport(ByVal requestBatchID As Integer, ByVal requestBatchShopID As Integer, _
                                                                                                 ByVal isDisplayCost As Boolean, ByVal previewFunction As Integer, _
                                                                                                 ByRef previewForCrytalReport As DataTableForCrytalReportDocumentPreview, _
                                                                                                 ByRef resultText As String) As Boolean
        ' Same one-element wrapping as in the request overload. For example, IDs 15 and 3 again
        ' become {15} and {3}.
        Dim reqBatchIDs(0) As Integer
        Dim reqBatchShopIDs(0) As Integer
        reqBatchIDs(0) = requestBatchID
        reqBatchShopIDs(0) = requestBatchShopID

        Return DataForCrytalReportModule.GenerateDataForPrintRequestAndPrepareBatch(clsVariable, reqBatchIDs, reqBatchShopIDs, isDisplayCost, previewFunction, True, previewForCrytalReport, resultText)
    End Function

    ''' <summary>
    ''' Wraps one batch object into a one-item list and passes True. Apart from that flag, it is
    ''' identical to the request version.
    ''' </summary>
    Public Function GenerateDataForPrintAllPrepareDocumentInRquestAndPrepareBatchForCrytalReport(ByVal requestBatchData As RequestAndPrepareBatch_Data, _
                                                                                                 ByVal isDisplayCost As Boolean, ByVal previewFunction As Integer, _
                                                                                                 ByRef previewForCrytalReport As DataTableForCrytalReportDocumentPreview, _
                                                                                                 ByRef resultText As String) As Boolean
        Dim requestBatchList As New List(Of RequestAndPrepareBatch_Data)
        requestBatchList.Add(requestBatchData)

        Return DataForCrytalReportModule.GenerateDataForPrintRequestAndPrepareBatch(clsVariable, requestBatchList, isDisplayCost, previewFunction, True, previewForCrytalReport, resultText)
    End Function

    ''' <summary>
    ''' Array overload for several batches on the prepare side, passing True.
    ''' </summary>
    Public Function GenerateDataForPrintAllPrepareDocumentInRquestAndPrepareBatchForCrytalReport(ByVal requestBatchID As Integer(), ByVal requestBatchShopID As Integer(), _
                                                                                                 ByVal isDisplayCost As Boolean, ByVal previewFunction As Integer, _
                                                                                                 ByRef previewForCrytalReport As DataTableForCrytalReportDocumentPreview, _
                                                                                                 ByRef resultText As String) As Boolean

        Return DataForCrytalReportModule.GenerateDataForPrintRequestAndPrepareBatch(clsVariable, requestBatchID, requestBatchShopID, isDisplayCost, previewFunction, True, previewForCrytalReport, resultText)
    End Function

    ''' <summary>
    ''' List overload for several batch objects on the prepare side, passing True.
    ''' </summary>
    Public Function GenerateDataForPrintAllPrepareDocumentInRquestAndPrepareBatchForCrytalReport(ByVal requestBatchDataList As List(Of RequestAndPrepareBatch_Data), _
                                                                                                 ByVal isDisplayCost As Boolean, ByVal previewFunction As Integer, _
                                                                                                 ByRef previewForCrytalReport As DataTableForCrytalReportDocumentPreview, _
                                                                                                 ByRef resultText As String) As Boolean

        Return DataForCrytalReportModule.GenerateDataForPrintRequestAndPrepareBatch(clsVariable, requestBatchDataList, isDisplayCost, previewFunction, True, previewForCrytalReport, resultText)
    End Function

    ''' <summary>
    ''' Prints a single document by wrapping its ID, shop and type into one-element arrays for
    ''' InitailDocumentDataForCrytalReport. The fifth argument is always False in both overloads.
    ''' </summary>
    Public Function GenerateDataForPrintGroupOfDocumentForCrytalReport(ByVal docID As Integer, ByVal docShopID As Integer, ByVal docTypeID As Integer, ByVal isDisplayCost As Boolean, ByVal previewFunction As Integer, _
                                                            ByRef previewForCrytalReport As DataTableForCrytalReportDocumentPreview, _
                                                            ByRef resultText As String) As Boolean
        Dim docIDArray(0) As Integer
        Dim docShopIDArray(0) As Integer
        Dim docTypeIDArray(0) As Integer
        docIDArray(0) = docID
        docShopIDArray(0) = docShopID
        docTypeIDArray(0) = docTypeID

        Return DataForCrytalReportModule.InitailDocumentDataForCrytalReport(clsVariable, docIDArray, docShopIDArray, docTypeIDArray, False, isDisplayCost, previewFunction, previewForCrytalReport, resultText)
    End Function

    ''' <summary>
    ''' Array form for several documents. The docID, docShopID and docTypeID arrays are forwarded
    ''' unchanged.
    ''' </summary>
    Public Function GenerateDataForPrintGroupOfDocumentForCrytalReport(ByVal docID As Integer(), ByVal docShopID As Integer(), ByVal docTypeID As Integer(), ByVal isDisplayCost As Boolean, ByVal previewFunction As Integer, _
                                                           ByRef previewForCrytalReport As DataTableForCrytalReportDocumentPreview, _
                                                           ByRef resultText As String) As Boolean

        Return DataForCrytalReportModule.InitailDocumentDataForCrytalReport(clsVariable, docID, docShopID, docTypeID, False, isDisplayCost, previewFunction, previewForCrytalReport, resultText)
    End Function

#End Region


#Region "Export/Import for Mac5"

    ''' <summary>
    ''' Reads a MAC5 text file into the ByRef importMAC5List. It passes only the file name, not
    ''' clsVariable or any connection.
    ''' </summary>
    Public Function ImportExportDataFromMAC5_ReadDataFromMAC5TextFile(ByVal fileName As String, ByRef importMAC5List As List(Of ImportMAC5FromTextFile_Data), ByRef resultText As String) As Boolean


        Return ExportImportForMAC5Module.ReadDataFromMAC5TextFile(fileName, importMAC5List, resultText)

    End Function

    ''' <summary>
    ''' Writes a list, such as the one read by ImportExportDataFromMAC5_ReadDataFromMAC5TextFile,
    ''' into the database through clsVariable. The callee's name says MAC4; that name is used as it
    ''' stands.
    ''' </summary>
    Public Function ImportExportDataFromMAC5_ImportDRODocumentFromMAC4ToDatabase(ByVal importMAC5List As List(Of ImportMAC5FromTextFile_Data), _
                                                                                 ByRef resultText As String) As Boolean
        Return ExportImportForMAC5Module.ImportDRODocumentFromMAC4ToDatabase(clsVariable, importMAC5List, resultText)

    End Function

    ''' <summary>
    ''' Overload for exports that do not select batches. It builds zero-length batch arrays and
    ''' calls the array overload by named arguments, so the export is driven by shop and date range
    ''' alone.
    ''' </summary>
    Public Function ImportExportDataFromMAC5_ExportDataToMAC4ToTextFile(ByVal exportDataType As ExportToMAC5DataType, _
                                                                        ByVal resultFolder As String, _
                                                                        ByVal shopID As Integer, _
                                                                        ByVal startDate As Date, ByVal endDate As Date, _
                                                                        ByVal reportID As String, _
                                                                        ByRef resultText As String) As Boolean

        ' Dim x(-1) creates an empty array, not Nothing, so the callee always gets a valid array
        ' whose Length is 0.
        Dim docBatchIDArray(-1) As Integer
        Dim docBatchShopIDArray(-1) As Integer
        Return ImportExportDataFromMAC5_ExportDataToMAC4ToTextFile(exportDataType:=exportDataType, _
                                                                   resultFolder:=resultFolder, _
                                                                   shopID:=shopID, _
                                                                   startDate:=startDate, endDate:=endDate, _
                                                                   docBatchID:=docBatchIDArray, docBatchShopID:=docBatchShopIDArray, _
                                                                   reportID:=reportID, _
                                                                   resultText:=resultText)

    End Function

    ''' <summary>
    ''' Forwards to the MAC5 export. Note that it passes resultFolder before exportDataType, the
    ''' reverse of this method's own parameter order.
    ''' </summary>
    Public Function ImportExportDataFromMAC5_ExportDataToMAC4ToTextFile(ByVal exportDataType As ExportToMAC5DataType, _
                                                                    ByVal resultFolder As String, _
                                                                    ByVal shopID As Integer, _
                                                                    ByVal startDate As Date, ByVal endDate As Date, _
                                                                    ByVal docBatchID As Integer(), ByVal docBatchShopID As Integer(), _
                                                                    ByVal reportID As String, _
                                                                    ByRef resultText As String) As Boolean


        Return ExportImportForMAC5Module.ExportDocumentDataToMAC5TextFile(clsVariable, resultFolder, exportDataType, _
                                                                          shopID, _
                                                                          startDate, endDate, _
                                                                          docBatchID, docBatchShopID, _
                                                                          reportID, _
                                                                          resultText)


    End Function

    ''' <summary>
    ''' Returns the batches that match the export type and date range. The list comes back directly,
    ''' and any message goes into resultText.
    ''' </summary>
    Public Function ImportExportDataFromMAC5_SearchDocumentBatchDetail(ByVal exportDataType As ExportToMAC5DataType, ByVal startDate As Date, ByVal endDate As Date, ByRef resultText As String) As List(Of SearchDocumentBatchResult_Data)

        Return ExportImportForMAC5Module.SearchDocumentBatchForExportToMAC5(clsVariable, exportDataType, startDate, endDate, resultText)

    End Function
#End Region

#Region "Summary Material In Document Report"
    ''' <summary>
    ''' An empty docBatchID returns True at once with a blank resultText, leaving summaryReportList
    ''' as the caller passed it. Otherwise the batch type is read from the first ID pair only and
    ''' used for every selected batch. docBatchShopID must therefore have at least one element when
    ''' docBatchID does.
    ''' </summary>
    Public Function SummaryMaterialReport_FromDocumentBatchReportOrderByShop(ByVal docBatchID As Integer(), ByVal docBatchShopID As Integer(), _
                                                                           ByVal docForm As Document_Data.DocumentFormType, _
                                                                           ByRef summaryReportList As List(Of SummaryMaterialInDocumentByShop_Data), _
                                                                           ByRef resultText As String) As Boolean
        Dim documentBatchType As Integer
        If docBatchID.Length = 0 Then
            resultText = ""
            Return True
        End If
        documentBatchType = DocumentBatchSQL.GetDocumentBatchType(clsVariable.DocDBUtil, clsVariable.DocConn, docBatchID(0), docBatchShopID(0))

        Return SummaryMatrialInDocumentReport.CreateSummaryMaterialFromSelectBatchReportOrderByShop(clsVariable, docBatchID, docBatchShopID, documentBatchType, docForm, summaryReportList, resultText)
    End Function

    ''' <summary>
    ''' Matrix form of the by-shop summary, with the same empty-input early return and first-element
    ''' batch type. It also fills inventoryList, which gives the matrix its columns.
    ''' </summary>
    Public Function SummaryMaterialReport_FromDocumentBatchReportMatrixForm(ByVal docBatchID As Integer(), ByVal docBatchShopID As Integer(), _
                                                                           ByVal docForm As Document_Data.DocumentFormType, _
                                                                           ByRef inventoryList As List(Of ListInventory_Data), _
                                                                           ByRef summaryReportList As List(Of SummaryMaterialInDocumentMatrixForm_Data), _
                                                                           ByRef resultText As String) As Boolean
        Dim documentBatchType As Integer
        If docBatchID.Length = 0 Then
            resultText = ""
            Return True
        End If

        documentBatchType = DocumentBatchSQL.GetDocumentBatchType(clsVariable.DocDBUtil, clsVariable.DocConn, docBatchID(0), docBatchShopID(0))
        Return SummaryMatrialInDocumentReport.CreateSummaryMaterialFromSelectBatchReportMatrixForm(clsVariable, docBatchID, docBatchShopID, documentBatchType, docForm, inventoryList, summaryReportList, resultText)
    End Function

    ''' <summary>
    ''' By-shop summary for request batches. It always uses DocumentFormType.Form_Request, so the
    ''' caller has no docForm choice, and it returns True early on an empty ID array.
    ''' </summary>
    Public Function SummaryMaterialReport_RequestFromSelectRequestPrepareBatchReportOrderByShop(ByVal requestBatchID As Integer(), ByVal requestBatchShopID As Integer(), _
                                                                                                ByRef summaryReportList As List(Of SummaryMaterialInDocumentByShop_Data), _
                                                                                                ByRef resultText As String) As Boolean
        Dim documentBatchType As Integer
        If requestBatchID.Length = 0 Then
            resultText = ""
            Return True
        End If

        documentBatchType = DocumentBatchSQL.GetDocumentBatchType(clsVariable.DocDBUtil, clsVariable.DocConn, requestBatchID(0), requestBatchShopID(0))
        Return SummaryMatrialInDocumentReport.CreateSummaryMaterialFromSelectBatchReportOrderByShop(clsVariable, requestBatchID, requestBatchShopID, documentBatchType, Document_Data.DocumentFormType.Form_Request, summaryReportList, resultText)
    End Function

    ''' <summary>
    ''' Matrix summary for request batches, fixed to Form_Request. The batch type again comes only
    ''' from the first ID pair.
    ''' </summary>
    Public Function SummaryMaterialReport_RequestFromSelectRequestPrepareBatchReportMatrixForm(ByVal requestBatchID As Integer(), ByVal requestBatchShopID As Integer(), _
                                                                                                ByRef inventoryList As List(Of ListInventory_Data), _
                                                                                               ByRef summaryReportList As List(Of SummaryMaterialInDocumentMatrixForm_Data), _
                                                                                               ByRef resultText As String) As Boolean
        Dim documentBatchType As Integer
        If requestBatchID.Length = 0 Then
            resultText = ""
            Return True
        End If

        documentBatchType = DocumentBatchSQL.GetDocumentBatchType(clsVariable.DocDBUtil, clsVariable.DocConn, requestBatchID(0), requestBatchShopID(0))
        Return SummaryMatrialInDocumentReport.CreateSummaryMaterialFromSelectBatchReportMatrixForm(clsVariable, requestBatchID, requestBatchShopID, documentBatchType, Document_Data.DocumentFormType.Form_Request, inventoryList, summaryReportList, resultText)
    End Function

    ''' <summary>
    ''' Prepare-side summary. It does not summarise the given request batches; it first collects
    ''' their prepare batches and then summarises those with Form_PrepareMaterial. There is no
    ''' empty-input guard here.
    ''' </summary>
    Public Function SummaryMaterialReport_PrepareFromSelectRequestPrepareBatchReportOrderByShop(ByVal requestBatchID As Integer(), ByVal requestBatchShopID As Integer(), _
                                                                                                 ByRef summaryReportList As List(Of SummaryMaterialInDocumentByShop_Data), _
                                                                                                 ByRef resultText As String) As Boolean
        Dim prepareBatchID As Integer()
        Dim prepareBatchShopID As Integer()
        ' documentBatchType is never assigned in this method, so it stays 0 unless the retrieval
        ' call sets it through a ByRef parameter.
        Dim documentBatchType As Integer
        ' Both arrays start empty rather than Nothing, so they are valid even if the retrieval
        ' call adds nothing.
        ReDim prepareBatchID(-1)
        ReDim prepareBatchShopID(-1)
        SummaryMatrialInDocumentReport.RetreiveAllPrepareBatchFromRequestBatch(clsVariable, requestBatchID, requestBatchShopID, prepareBatchID, prepareBatchShopID, documentBatchType)
        Return SummaryMatrialInDocumentReport.CreateSummaryMaterialFromSelectBatchReportOrderByShop(clsVariable, prepareBatchID, prepareBatchShopID, documentBatchType, Document_Data.DocumentFormType.Form_PrepareMaterial, summaryReportList, resultText)
    End Function

    ''' <summary>
    ''' Matrix counterpart of the prepare summary above. It takes the same route through
    ''' RetreiveAllPrepareBatchFromRequestBatch and also fills inventoryList.
    ''' </summary>
    Public Function SummaryMaterialReport_PrepareFromSelectRequestPrepareBatchReportMatrixForm(ByVal requestBatchID As Integer(), ByVal requestBatchShopID As Integer(), _
                                                                                             ByRef inventoryList As List(Of ListInventory_Data), _
                                                                                               ByRef summaryReportList As List(Of SummaryMaterialInDocumentMatrixForm_Data), _
                                                                                               ByRef resultText As String) As Boolean
        Dim prepareBatchID As Integer()
        Dim prepareBatchShopID As Integer()
        ' As in the by-shop version, the batch type is 0 unless the retrieval call supplies it.
        Dim documentBatchType As Integer
        ReDim prepareBatchID(-1)
        ReDim prepareBatchShopID(-1)
        SummaryMatrialInDocumentReport.RetreiveAllPrepareBatchFromRequestBatch(clsVariable, requestBatchID, requestBatchShopID, prepareBatchID, prepareBatchShopID, documentBatchType)
        Return SummaryMatrialInDocumentReport.CreateSummaryMaterialFromSelectBatchReportMatrixForm(clsVariable, prepareBatchID, prepareBatchShopID, documentBatchType, Document_Data.DocumentFormType.Form_PrepareMaterial, inventoryList, summaryReportList, resultText)
    End Function
#End Region

#Region "Template"
    ''' <summary>
    ''' Loads a template and its detail rows into docTempData. The old template ID pair is passed
    ''' alongside the new one, together with a fixed True.
    ''' </summary>
    Public Function Template_LoadTemplateDetail(ByVal templateID As Integer, ByVal templateShopID As Integer, _
                                                ByVal oldTemplateID As Integer, ByVal oldTemplateShopID As Integer, _
                                                ByRef docTempData As DocumentTemplate_Data, ByRef resultText As String) As Boolean

        Return TemplateModule.LoadTemplateAndItDetail(clsVariable, templateID, templateShopID, oldTemplateID, oldTemplateShopID, True, docTempData, resultText)

    End Function

    ''' <summary>
    ''' Removes the listed template detail rows from docTempData. The IDs are forwarded as an array
    ''' and the template is updated in place.
    ''' </summary>
    Public Function Template_DeleteTemplateDocDetail(ByVal delTempDocDetailID As Integer(), _
                                                     ByRef docTempData As DocumentTemplate_Data, ByRef resultText As String) As Boolean

        Return TemplateModule.DeleteTemplateDocDetail(clsVariable, delTempDocDetailID, docTempData, resultText)
    End Function

    ''' <summary>
    ''' Adds a template row by passing -1 as the row index. The update overload below passes
    ''' indexInList in that position, and that is the only difference between the two calls.
    ''' Pricing, discount and VAT arguments are fixed at 0.
    ''' </summary>
    Public Function Template_AddDocDetailForTransferRequest(ByRef docTempData As DocumentTemplate_Data, ByVal materialID As Integer, ByVal addAmount As Decimal, _
                                           ByVal materialUnitLargeID As Integer, ByVal addTemplateOrdering As Integer, _
                                           ByVal supplierMaterialCode As String, _
                                           ByVal deliveryCost As Decimal, ByVal deliveryCost2 As Decimal, _
                                           ByVal extraValue1 As Decimal, ByVal extraValue2 As Decimal, ByVal extraValue3 As Decimal, _
                                           ByVal extraValue4 As Decimal, ByVal extraValue5 As Decimal, _
                                           ByVal extraText1 As String, ByVal extraText2 As String, ByVal extraText3 As String, _
                                           ByVal extraText4 As String, ByVal extraText5 As String, _
                                           ByRef resultText As String) As Boolean


        Return TemplateModule.AddOrUpdateTemplateDocDetail(clsVariable, docTempData, -1, materialID, addAmount, materialUnitLargeID, _
                                                0, 0, 0, 0, 0, _
                                                0, addTemplateOrdering, _
                                                supplierMaterialCode, _
                                                deliveryCost, deliveryCost2, _
                                                extraValue1, extraValue2, extraValue3, extraValue4, extraValue5, _
                                                extraText1, extraText2, extraText3, extraText4, extraText5, _
                                                resultText)

    End Function

    ''' <summary>
    ''' Updates the row at indexInList, using the same AddOrUpdateTemplateDocDetail call as the add
    ''' method. The supplier code, delivery costs and extras are replaced with whatever the caller
    ''' passes.
    ''' </summary>
    Public Function Template_UpdateDocDetailForTransferRequest(ByRef docTempData As DocumentTemplate_Data, ByVal indexInList As Integer, ByVal materialID As Integer, ByVal addAmount As Decimal, _
                                           ByVal materialUnitLargeID As Integer, ByVal updateTemplateOrdering As Integer, _
                                           ByVal supplierMaterialCode As String, _
                                           ByVal deliveryCost As Decimal, ByVal deliveryCost2 As Decimal, _
                                           ByVal extraValue1 As Decimal, ByVal extraValue2 As Decimal, ByVal extraValue3 As Decimal, _
                                           ByVal extraValue4 As Decimal, ByVal extraValue5 As Decimal, _
                                           ByVal extraText1 As String, ByVal extraText2 As String, ByVal extraText3 As String, _
                                           ByVal extraText4 As String, ByVal extraText5 As String, _
                                           ByRef resultText As String) As Boolean


        Return TemplateModule.AddOrUpdateTemplateDocDetail(clsVariable, docTempData, indexInList, materialID, addAmount, materialUnitLargeID, _
                                                0, 0, 0, 0, 0, _
                                                0, updateTemplateOrdering, _
                                                supplierMaterialCode, _
                                                deliveryCost, deliveryCost2, _
                                                extraValue1, extraValue2, extraValue3, extraValue4, extraValue5, _
                                                extraText1, extraText2, extraText3, extraText4, extraText5, _
                                                resultText)
    End Function

    ''' <summary>
    ''' Short add overload. It fills in a blank supplier code, seven zeros (two delivery costs and
    ''' five extra values) and five empty extra texts, then calls the full add overload, so the row
    ''' is still added with index -1.
    ''' </summary>
    Public Function Template_AddDocDetailForTransferRequest(ByRef docTempData As DocumentTemplate_Data, ByVal materialID As Integer, ByVal addAmount As Decimal, _
                                           ByVal materialUnitLargeID As Integer, ByVal addTemplateOrdering As Integer, _
                                           ByRef resultText As String) As Boolean

        Return Template_AddDocDetailForTransferRequest(docTempData, materialID, addAmount, materialUnitLargeID, addTemplateOrdering, _
                                           "", _
                                           0, 0, 0, 0, 0, _
                                           0, 0, _
                                           "", "", "", _
                                           "", "", resultText)

    End Function

#End Region


End Class
