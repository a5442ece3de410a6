Imports POSMySQL
Partial Class InventorySQL
    'Use in PO
    Public Shared Function UpdateRequestOrTransferOrRODocumentInDocumentBatch(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, ByVal objTrans As MySql.Data.MySqlClient.MySqlTransaction, ByVal docBatchID As Integer, ByVal docBatchShopID As Integer, ByVal docDate As String, ByVal deliveryDate As String, ByVal remark As String, ByVal updateDate As String, ByVal updateBy As Integer) As Integer
        ' Updates every Document row in the batch identified by docBatchID and docBatchShopID, not
        ' a single document. docDate, deliveryDate and updateDate are concatenated without quotes,
        ' so callers must pass them already written as SQL expressions. Only remark is wrapped in
        ' quotes, after going through pRoMiSeUtil.ReplaceSuitableStringForSQL. deliveryDate is
        ' written to DueDate. Both AlreadyExportToHQ and AlreadyExportToBranch are reset to 0, so
        ' the edited batch is marked as not yet exported.
        Dim sql As String = "Update Document Set " & _
                                "DocumentDate = " & docDate & ", Remark = '" & pRoMiSeUtil.pRoMiSeUtil.ReplaceSuitableStringForSQL(remark) & "', " & _
                                "DueDate = " & deliveryDate & ", UpdateBy = " & CStr(updateBy) & ", UpdateDate = " & updateDate & ", AlreadyExportToHQ = 0, AlreadyExportToBranch = 0 " & _
                            "Where DocumentBatchID = " & CStr(docBatchID) & " AND DocumentBatchShopID = " & CStr(docBatchShopID)
        ' Runs inside the caller's transaction and passes back whatever dbUtil.sqlExecute returns,
        ' unchanged.
        Return dbUtil.sqlExecute(sql, objCnn, objTrans)
    End Function
    'Use in PO
    Public Shared Function UpdatePODocument(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, ByVal objTrans As MySql.Data.MySqlClient.MySqlTransaction, ByVal docID As Integer, ByVal docShopID As Integer, _
                                            ByVal productLevelID As Integer, ByVal vendorID As Integer, ByVal vendorGroupID As Integer, ByVal vendorGroupShopID As Integer, ByVal docDate As String, ByVal remark As String, ByVal invoiceRef As String, ByVal termOfPayment As Integer, ByVal creditDay As Integer, ByVal dueDate As String, ByVal VATPercent As Decimal, ByVal updateDate As String, ByVal updateBy As Integer) As Integer
        ' productLevelID is written to both ProductLevelID and ToInvID, and vendorGroupShopID goes
        ' to VendorShopID. docDate, dueDate and updateDate are inserted unquoted, so they must
        ' arrive as ready SQL expressions. remark and invoiceRef are quoted after
        ' pRoMiSeUtil.ReplaceSuitableStringForSQL. Resetting both export flags to 0 marks the
        ' edited PO for export again. The row is matched by DocumentID together with ShopID.
        Dim sql As String = "Update Document Set ProductLevelID = " & CStr(productLevelID) & ", ToInvID = " & CStr(productLevelID) & ", VendorID = " & CStr(vendorID) & ", VendorGroupID = " & CStr(vendorGroupID) & ", VendorShopID = " & CStr(vendorGroupShopID) & ", " & _
                    "DocumentDate = " & docDate & ", Remark = '" & pRoMiSeUtil.pRoMiSeUtil.ReplaceSuitableStringForSQL(remark) & "', " & _
                    "InvoiceRef = '" & pRoMiSeUtil.pRoMiSeUtil.ReplaceSuitableStringForSQL(invoiceRef) & "', TermOfPayment = " & CStr(termOfPayment) & ", CreditDay = " & CStr(creditDay) & ", DueDate = " & dueDate & ", VATPercent = " & CStr(VATPercent) & ", " & _
                    "UpdateBy = " & CStr(updateBy) & ", UpdateDate = " & updateDate & ", AlreadyExportToHQ = 0, AlreadyExportToBranch = 0 " & _
                    "Where DocumentID = " & CStr(docID) & " AND ShopID = " & CStr(docShopID)
        Return dbUtil.sqlExecute(sql, objCnn, objTrans)
    End Function
    'Use in PI
    Public Shared Function UpdateCreateTransferDocumentFromDocumentType(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, ByVal objTrans As MySql.Data.MySqlClient.MySqlTransaction, ByVal docID As Integer, ByVal docShopID As Integer, ByVal createFromDocType As Integer) As Integer
        ' The source document type is stored in the CreditDay column of the given document. No
        ' other column changes, and the export flags are left as they are.
        Dim sql As String = "Update Document Set CreditDay = " & CStr(createFromDocType) & " Where DocumentID = " & CStr(docID) & " AND ShopID = " & CStr(docShopID)
        Return dbUtil.sqlExecute(sql, objCnn, objTrans)
    End Function
    'Use in Invoice
    Public Shared Function UpdateInvoicePOData(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, ByVal objTrans As MySql.Data.MySqlClient.MySqlTransaction, ByVal docID As Integer, ByVal docShopID As Integer, ByVal PODate As String, ByVal POTotalPriceBeforeVAT As Decimal, ByVal POTotalPriceIncludeVAT As Decimal) As Integer
        ' Copies the referenced PO's date and its totals before and including VAT onto the invoice
        ' document. PODate is inserted unquoted and must already be a SQL expression. The export
        ' flags are not touched here.
        Dim sql As String = "Update Document Set InvoicePODate = " & PODate & ", InvoicePOTotalPriceBeforeVAT = " & CStr(POTotalPriceBeforeVAT) & ", InvoicePOTotalPriceIncludeVAT = " & CStr(POTotalPriceIncludeVAT) & " " & _
                            "Where DocumentID = " & CStr(docID) & " AND ShopID = " & CStr(docShopID)
        Return dbUtil.sqlExecute(sql, objCnn, objTrans)
    End Function
    'Use in PO
    Public Shared Function MoveDocDetailFromTempTable(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, ByVal objTrans As MySql.Data.MySqlClient.MySqlTransaction, ByVal dtDocDetailField As DataTable, ByVal docID As Integer, ByVal docShopID As Integer) As Integer
        ' Clears any existing DocDetail rows for this document first, so a repeated save replaces
        ' the detail instead of adding to it. The result of this delete is not checked.
        Dim sql As String = "Delete From DocDetail Where DocumentID = " & CStr(docID) & " AND ShopID = " & CStr(docShopID)
        dbUtil.sqlExecute(sql, objCnn, objTrans)
        ' The optional columns depend on the shape of dtDocDetailField. The SupplierMaterialCode
        ' check adds 4 columns and the ExtraValue1 check adds 11, independently of each other, so
        ' the copy carries 0, 4, 11 or 15 extra columns.
        Dim fieldExtra As String = ""
        If DocumentUtil.HasFieldInDataTable(dtDocDetailField, "SupplierMaterialCode") = True Then
            fieldExtra &= ", SupplierMaterialCode, DeliveryCost, ReferenceNetPrice, ReferenceProductTax "
        End If
        If DocumentUtil.HasFieldInDataTable(dtDocDetailField, "ExtraValue1") = True Then
            fieldExtra &= ", DeliveryCost2, ExtraValue1, ExtraValue2, ExtraValue3, ExtraValue4, ExtraValue5, ExtraText1, ExtraText2, ExtraText3, ExtraText4, ExtraText5 "
        End If
        ' The same fieldExtra string is appended to both the target column list and the SELECT
        ' list, which keeps the columns paired by position. Each extra name must exist in both
        ' DocDetail and DocDetailTemp.
        sql = "Insert INTO DocDetail(DocDetailID, DocumentID, ShopID, ProductID, ProductAmount, ProductUnit, " & _
                " ProductDiscount, ProductDiscountAmount, ProductPricePerUnit, MarkUp, PricePerUnitBeforeMark, " & _
                " ProductTax, ProductTaxType, ProductTaxIn, UnitID, UnitName, UnitSmallAmount, ProductNetPrice, RequestSmallAmount, " & _
                " PrepareSmallAmount, TransferSmallAmount, ROSmallAmount, DefaultInCompare" & fieldExtra & ") " & _
                "Select DocDetailID, DocumentID, ShopID, ProductID, ProductAmount, ProductUnit, ProductDiscount, " & _
                " ProductDiscountAmount, ProductPricePerUnit, MarkUp, PricePerUnitBeforeMark, " & _
                " ProductTax, ProductTaxType, ProductTaxIn, UnitID, UnitName, UnitSmallAmount, ProductNetPrice, RequestSmallAmount, " & _
                " PrepareSmallAmount, TransferSmallAmount, ROSmallAmount, DefaultInCompare " & fieldExtra & _
            "From DocDetailTemp Where DocumentID = " & CStr(docID) & " AND ShopID = " & CStr(docShopID)
        dbUtil.sqlExecute(sql, objCnn, objTrans)

        ' The temp rows are removed only after the insert has run. The method returns the result
        ' of this final delete, not of the insert.
        sql = "Delete From DocDetailTemp Where DocumentID = " & CStr(docID) & " AND ShopID = " & CStr(docShopID)
        Return dbUtil.sqlExecute(sql, objCnn, objTrans)
    End Function
    'Use in clear temp document from hard disk (Not Use CancelFromDocumentList)
    Public Shared Function ClearTempDoucmentFromDatabase(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, ByVal docID As Integer, ByVal docShopID As Integer) As Integer
        ' Runs on the connection with no transaction. It deletes the temp detail rows and then the
        ' Document row itself, as two separate statements, detail first.
        Dim sql As String = "Delete From DocDetailTemp Where DocumentID = " & CStr(docID) & " AND ShopID = " & CStr(docShopID)
        dbUtil.sqlExecute(sql, objCnn)
        sql = "Delete From Document Where DocumentID = " & CStr(docID) & " AND ShopID = " & CStr(docShopID)
        dbUtil.sqlExecute(sql, objCnn)
    End Function
    'Use in Cancel Document
    Public Shared Function CancelDocument(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, ByVal objTrans As MySql.Data.MySqlClient.MySqlTransaction, ByVal docID As Integer, ByVal docShopID As Integer, ByVal cancelBy As Integer, ByVal updateDate As String, ByVal hasIsUpdateDocDetail As Boolean) As Integer
        ' When the caller indicates the IsUpdateDocDetail column exists, the cancel also sets it
        ' to 0. ApproveDocument sets the same column to 1.
        Dim digIsUpdateDocDetail As String
        If hasIsUpdateDocDetail = True Then
            digIsUpdateDocDetail = ", IsUpdateDocDetail = 0 "
        Else
            digIsUpdateDocDetail = ""
        End If
        ' Status 99 is the cancelled state written here, and VoidBy records the user. updateDate
        ' is written to both UpdateDate and CancelDate, so the two always match. The export flags
        ' are reset so the cancellation is exported again.
        Dim sql As String = "Update Document Set DocumentStatus = 99, VoidBy = " & CStr(cancelBy) & ", " & _
                                "UpdateDate = " & updateDate & ", CancelDate = " & updateDate & ", AlreadyExportToHQ = 0, AlreadyExportToBranch = 0 " & digIsUpdateDocDetail & "Where DocumentID = " & CStr(docID) & " AND ShopID = " & CStr(docShopID)
        Return dbUtil.sqlExecute(sql, objCnn, objTrans)
    End Function
    Public Shared Function GetDocumentTypeTransferGroupProperty(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, ByVal docType As Integer, ByVal docTypeInTransferGroupColumn As Document_Data.DocumentFormType) As DataTable
        Dim sql As String
        ' Picks which column of DocumentTypeTransferGroupProperty to match against docType,
        ' according to the form type. Transfer and TransferInChangeUnit share one column, as do RO
        ' and ROInChangeUnit.
        Select Case docTypeInTransferGroupColumn
            Case Document_Data.DocumentFormType.Request
                sql = " RequestDocumentTypeID = " & CStr(docType)
            Case Document_Data.DocumentFormType.Transfer, Document_Data.DocumentFormType.TransferInChangeUnit
                sql = " TransferDocumentTypeID = " & CStr(docType)
            Case Document_Data.DocumentFormType.RO, Document_Data.DocumentFormType.ROInChangeUnit
                sql = " ROTransferDocumentTypeID = " & CStr(docType)
            Case Document_Data.DocumentFormType.Prepare
                sql = " PrepareDocumentTypeID = " & CStr(docType)
            ' Any other form type treats docType as a TransferGroupID rather than a document type
            ' ID.
            Case Else
                sql = " TransferGroupID = " & CStr(docType)
        End Select
        ' For example, a Transfer form with docType 12 yields "Select * From
        ' DocumentTypeTransferGroupProperty Where TransferDocumentTypeID = 12". Every matching row
        ' is returned, possibly none.
        sql = "Select * From DocumentTypeTransferGroupProperty Where " & sql
        Return dbUtil.List(sql, objCnn)
    End Function
    'Use in Cancel Document
    Public Overloads Shared Function DocumentIsAlreadyReferTo(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, ByVal objTrans As MySql.Data.MySqlClient.MySqlTransaction, ByVal refDocID As Integer, ByVal refDocShopID As Integer, ByVal docType As Integer, ByVal notDocID As Integer, ByVal notDocShopID As Integer) As Boolean
        ' Looks for another document of type docType that points to the reference document through
        ' DocumentIDRef and DocIDRefShopID and has status 2, the status ApproveDocument sets. The
        ' NOT clause excludes the notDocID/notDocShopID pair, so a document never counts itself.
        ' The query runs inside objTrans.
        Dim sql As String = "Select DocumentID From Document " & _
            "Where DocumentIDRef = " & CStr(refDocID) & " AND DocIDRefShopID = " & CStr(refDocShopID) & " AND " & _
                " DocumentStatus = " & CStr(2) & " AND DocumentTypeID = " & CStr(docType) & " AND " & _
                " NOT (DocumentID = " & CStr(notDocID) & " AND ShopID = " & CStr(notDocShopID) & ") "
        Dim dtb As DataTable = dbUtil.List(sql, objCnn, objTrans)
        ' Returns True when at least one such approved referring document exists. The IDs that
        ' were found are not returned.
        If dtb.Rows.Count = 0 Then
            Return False
        End If
        Return True
    End Function
    'Use in Invoice, Receive (Not Use CancelFromDocumentList, CancelFromMasterDocument)
    Public Overloads Shared Function DocumentIsAlreadyReferTo(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, ByVal refDocID As Integer, ByVal refDocShopID As Integer, ByVal docType As Integer, ByVal notDocID As Integer, ByVal notDocShopID As Integer) As Boolean
        ' Same query as the transaction overload, but run on the connection alone, without
        ' objTrans.
        Dim sql As String = "Select DocumentID From Document " & _
            "Where DocumentIDRef = " & CStr(refDocID) & " AND DocIDRefShopID = " & CStr(refDocShopID) & " AND " & _
                " DocumentStatus = " & CStr(2) & " AND DocumentTypeID = " & CStr(docType) & " AND " & _
                " NOT (DocumentID = " & CStr(notDocID) & " AND ShopID = " & CStr(notDocShopID) & ") "
        Dim dtb As DataTable = dbUtil.List(sql, objCnn)
        If dtb.Rows.Count = 0 Then
            Return False
        End If
        Return True
    End Function
    'Use in Receive
    Public Shared Function UpdateDocumentReceiveBy(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, ByVal objTrans As MySql.Data.MySqlClient.MySqlTransaction, ByVal docID As Integer, ByVal docShopID As Integer, _
                    ByVal receiveBy As Integer, ByVal newSend As Integer, ByVal updateDate As String, ByVal updateBy As Integer, ByVal hasIsUpdateDocDetail As Boolean) As Integer
        ' The flag adds IsUpdateDocDetail = 0 only when the caller knows the column exists.
        ' Otherwise the statement leaves that column out.
        Dim digIsUpdateDocDetail As String
        If hasIsUpdateDocDetail = True Then
            digIsUpdateDocDetail = ", IsUpdateDocDetail = 0 "
        Else
            digIsUpdateDocDetail = ""
        End If
        ' Records who received the document and its NewSend value. Both export flags are reset so
        ' the change is exported again.
        Dim sql As String = "Update Document Set ReceiveBy = " & CStr(receiveBy) & ", NewSend = " & CStr(newSend) & ", " & _
                                "UpdateBy = " & CStr(updateBy) & ", UpdateDate = " & updateDate & ", AlreadyExportToHQ = 0, AlreadyExportToBranch = 0 " & digIsUpdateDocDetail & "Where DocumentID = " & CStr(docID) & " AND ShopID = " & CStr(docShopID)
        Return dbUtil.sqlExecute(sql, objCnn, objTrans)
    End Function
    'Use in Transfer (Not Use CancelFromDocumentList)
    Public Shared Function UpdateDocumentLockEditDetail(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, ByVal objTrans As MySql.Data.MySqlClient.MySqlTransaction, ByVal docID As Integer, ByVal docShopID As Integer, _
                    ByVal lockEditDetail As Boolean, ByVal updateDate As String, ByVal updateBy As Integer) As Integer
        ' The Boolean is turned into 1 or 0 for the LockEditDetail column.
        Dim lockDocID As Integer
        If lockEditDetail = True Then
            lockDocID = 1
        Else
            lockDocID = 0
        End If
        ' Unlike most updates in this class, this one leaves AlreadyExportToHQ and
        ' AlreadyExportToBranch unchanged.
        Dim sql As String = "Update Document Set LockEditDetail = " & CStr(lockDocID) & ", " & _
                            "UpdateBy = " & CStr(updateBy) & ", UpdateDate = " & updateDate & " Where DocumentID = " & CStr(docID) & " AND ShopID = " & CStr(docShopID)
        Return dbUtil.sqlExecute(sql, objCnn, objTrans)
    End Function
    'Use in Cancel Document
    Public Shared Function CancelDocumentThatReferFromThisDocument(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, ByVal objTrans As MySql.Data.MySqlClient.MySqlTransaction, ByVal docID As Integer, ByVal docShopID As Integer, ByVal docTypeID As Integer, ByVal cancelBy As Integer, ByVal updateDate As String, ByVal hasIsUpdateDocDetail As Boolean) As Integer
        Dim digIsUpdateDocDetail As String
        If hasIsUpdateDocDetail = True Then
            digIsUpdateDocDetail = ", IsUpdateDocDetail = 0 "
        Else
            digIsUpdateDocDetail = ""
        End If
        ' Cancels, with status 99, every document of type docTypeID whose DocumentIDRef and
        ' DocIDRefShopID point at the given document; the given document itself is not changed.
        ' Matching rows are updated whatever their current status, and each gets the same VoidBy,
        ' UpdateDate and CancelDate.
        Dim sql As String = "Update Document Set DocumentStatus = 99, VoidBy = " & CStr(cancelBy) & ", " & _
                                "UpdateDate = " & updateDate & ", CancelDate = " & updateDate & ", AlreadyExportToHQ = 0, AlreadyExportToBranch = 0 " & digIsUpdateDocDetail & "Where DocumentIDRef = " & CStr(docID) & " AND DocIDRefShopID = " & CStr(docShopID) & _
                                " AND  DocumentTypeID = " & CStr(docTypeID)
        dbUtil.sqlExecute(sql, objCnn, objTrans)
    End Function
    'Use in COPD (not Use CancelFromDocumentList) and COPR
    Public Shared Function UpdateCountNoFromCompareInDocument(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, ByVal objTrans As MySql.Data.MySqlClient.MySqlTransaction, ByVal docID As Integer, ByVal docShopID As Integer, ByVal refDocID As Integer, ByVal refDocShopID As Integer, ByVal forDocType As Integer) As Integer
        ' Count(*) without GROUP BY returns exactly one row, so NoCount becomes the number of
        ' approved (status 2) documents of type forDocType that refer to refDocID/refDocShopID,
        ' plus one. For example, with two such documents already approved, the value stored is 3.
        Dim sql As String = "Select Count(*) as NoCount From Document Where DocumentIDRef = " & CStr(refDocID) & " AND DocIDRefShopID = " & CStr(refDocShopID) & " AND " & _
                            " DocumentTypeID = " & CStr(forDocType) & " AND DocumentStatus = " & CStr(2)
        Dim dtb As DataTable = dbUtil.List(sql, objCnn, objTrans)
        Dim NoCount As Integer
        If dtb.Rows.Count = 0 Then
            NoCount = 0
        Else
            NoCount = dtb.Rows(0).Item("NoCount") + 1
        End If
        'Update
        sql = "Update Document Set IsSmallUnit = " & CStr(NoCount) & " Where DocumentID = " & CStr(docID) & " AND ShopID = " & CStr(docShopID)
        ' The computed NoCount is stored in the IsSmallUnit column of the docID/docShopID
        ' document, as built by the statement just above.
        dbUtil.sqlExecute(sql, objCnn, objTrans)
    End Function
    'Use in Approve Document
    Public Shared Function ApproveDocument(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, ByVal objTrans As MySql.Data.MySqlClient.MySqlTransaction, ByVal docID As Integer, ByVal docShopID As Integer, ByVal docDate As String, ByVal approveBy As Integer, ByVal updateDate As String, ByVal hasIsUpdateDocDetail As Boolean) As Integer
        ' hasIsUpdateDocDetail adds IsUpdateDocDetail = 1, the opposite of the 0 set on cancel and
        ' receive.
        Dim digIsUpdateDocDetail As String
        If hasIsUpdateDocDetail = True Then
            digIsUpdateDocDetail = ", IsUpdateDocDetail = 1 "
        Else
            digIsUpdateDocDetail = ""
        End If
        ' Status 2 is the value that DocumentIsAlreadyReferTo and
        ' UpdateCountNoFromCompareInDocument look for. The approval also overwrites DocumentDate
        ' with docDate, writes updateDate into both UpdateDate and ApproveDate, and resets both
        ' export flags.
        Dim sql As String = "Update Document Set DocumentStatus = 2, DocumentDate = " & docDate & ", " & _
                                "ApproveBy = " & CStr(approveBy) & ", UpdateDate = " & updateDate & ", ApproveDate = " & updateDate & ", AlreadyExportToHQ = 0, AlreadyExportToBranch = 0 " & digIsUpdateDocDetail & "Where DocumentID = " & CStr(docID) & " AND ShopID = " & CStr(docShopID)
        Return dbUtil.sqlExecute(sql, objCnn, objTrans)
    End Function
    'Use in Approve Document on Group
    Public Shared Function ApproveGroupOfDocument(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, ByVal objTrans As MySql.Data.MySqlClient.MySqlTransaction, ByVal groupOfDocID As String, ByVal docShopID As Integer, ByVal docDate As String, ByVal approveBy As Integer, ByVal updateDate As String, ByVal hasIsUpdateDocDetail As Boolean) As Integer
        ' Writes the same columns as ApproveDocument, applied to a set of documents of one shop.
        Dim digIsUpdateDocDetail As String
        If hasIsUpdateDocDetail = True Then
            digIsUpdateDocDetail = ", IsUpdateDocDetail = 1 "
        Else
            digIsUpdateDocDetail = " "
        End If
        ' groupOfDocID is placed verbatim inside IN ( ... ), so it must already be a
        ' comma-separated list of document IDs such as "5,7,9". A single ShopID filters the whole
        ' set, so only listed documents belonging to docShopID are approved.
        Dim sql As String = "Update Document Set DocumentStatus = 2, DocumentDate = " & docDate & ", " & _
                                "ApproveBy = " & CStr(approveBy) & ", UpdateDate = " & updateDate & ", ApproveDate = " & updateDate & ", AlreadyExportToHQ = 0, AlreadyExportToBranch = 0 " & digIsUpdateDocDetail & "Where DocumentID IN ( " & groupOfDocID & ") AND ShopID = " & CStr(docShopID)
        Return dbUtil.sqlExecute(sql, objCnn, objTrans)
    End Function
End Class
