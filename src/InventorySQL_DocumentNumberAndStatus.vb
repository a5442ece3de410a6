' Builds and runs MySQL statements that maintain inventory document rows: status, export and
' NewSend flags, vendor terms copied from a reference document, re-keying a document, remark and
' header edits, and monthly running document numbers. Each method builds one SQL string from its
' arguments and passes it to CDBUtil's sqlExecute or List on the caller's connection, mostly
' inside the caller's transaction. Numbering runs from InsertDocumentHeader through
' GetAndUpdateDocumentNumber to InsertOrUpdateMaxDocumentNumber. It keeps one MaxDocumentNumber
' counter row per shop, type, year, month and document-or-batch flag, read with FOR UPDATE so the
' read and the write fall in one transaction. Several edits reset AlreadyExportToHQ and
' AlreadyExportToBranch to 0, so an edited document again counts as not exported.
Imports System.Globalization

Imports POSMySQL.POSControl
Imports POSMySQL.POSControl.clsdbconnDataContext
Imports POSMySQL.pRoMiSeProgramProperty
Imports pRoMiSeUtil.pRoMiSeUtil

Imports POSTypeClass
Imports POSTypeClass.DocumentType

Imports POSDBSQLFron.DocumentSQLFront
Imports POSDBSQLFron.DocDetailSQLFront

Imports MySql.Data.MySqlClient

Imports clsGenerateSQLStatment.MySqlSQLStatementUtil

Partial Friend Class InventorySQL

    '%% Document
#Region "Header"

#End Region
#Region "Detail"
    ''' <summary>
    ''' Adds the given quantities and prices onto the current values of one DocDetailTemp line,
    ''' keyed by detail, document and shop, so repeated calls add up. For example, a ProductAmount
    ''' of 5 with a materialAmount of 3 becomes 8. It does not overwrite the values.
    ''' </summary>
    Private Shared Function UpdateDocDetailFromReferenceDocument(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal docID As Integer, ByVal docShopID As Integer, ByVal docDetailID As Integer, ByVal materialTax As Decimal, ByVal materialAmount As Decimal, ByVal materialSmallAmount As Decimal, ByVal materialNetPrice As Decimal) As Integer
        Dim sql As String

        sql = "Update DocDetailTemp " & "Set ProductAmount = ProductAmount + " & materialAmount & ", ProductTax = ProductTax + " & materialTax & _
              ", UnitSmallAmount = UnitSmallAmount + " & materialSmallAmount & ", ProductNetPrice = ProductNetPrice + " & materialNetPrice & _
              " Where DocDetailID = " & docDetailID & " AND DocumentID = " & docID & " AND ShopID = " & docShopID
        dbUtil.sqlExecute(sql, objCnn, objTrans)
    End Function
#End Region
#Region "Import New Document to Detail"
#End Region
#Region "Set Already Export to HQ"
    ''' <summary>
    ''' Sets only the HQ export flag of one document. UpdateBy and UpdateDate are left unchanged,
    ''' unlike the status and NewSend updates below that clear this flag.
    ''' </summary>
    Public Shared Function SetAlreadyExportToHQ(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal docID As Integer, ByVal docShopID As Integer, ByVal isAlreadyExportToHQ As Integer) As Integer
        Dim sql As String

        sql = "Update Document Set AlreadyExportToHQ = " & isAlreadyExportToHQ & " Where DocumentID = " & docID & " AND ShopID = " & docShopID
        dbUtil.sqlExecute(sql, objCnn, objTrans)
    End Function

#End Region

#Region "Set Already Export to Branch"
    ''' <summary>
    ''' Branch counterpart of SetAlreadyExportToHQ: it sets only AlreadyExportToBranch for one
    ''' document and touches no audit columns.
    ''' </summary>
    Public Shared Function SetAlreadyExportToBranch(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal docID As Integer, ByVal docShopID As Integer, ByVal isAlreadyExportToBranch As Integer) As Integer
        Dim sql As String

        sql = "Update Document Set AlreadyExportToBranch = " & isAlreadyExportToBranch & " Where DocumentID = " & docID & " AND ShopID = " & docShopID
        dbUtil.sqlExecute(sql, objCnn, objTrans)
    End Function

#End Region

#Region "Head Document"

#End Region

#Region "Multiple Document Link"

#End Region

#Region "Update Document Status"
    ''' <summary>
    ''' Sets the status, stamps UpdateBy and UpdateDate, and clears both export flags in one
    ''' statement inside the caller's transaction. updateDate is placed into the SQL verbatim, so it
    ''' must already be an SQL date literal or expression, quotes included.
    ''' </summary>
    Public Shared Function UpdateDocumentStatus(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal docID As Integer, ByVal docShopID As Integer, ByVal docStatus As Integer, ByVal updateDate As String, ByVal updateBy As Integer) As Integer
        Dim sql As String

        sql = "Update Document Set DocumentStatus = " & docStatus & ", UpdateBy = " & updateBy & ", UpdateDate = " & updateDate & _
              ", AlreadyExportToHQ = 0, AlreadyExportToBranch = 0 Where DocumentID = " & docID & " AND ShopID = " & docShopID
        Return dbUtil.sqlExecute(sql, objCnn, objTrans)
    End Function

    ''' <summary>
    ''' Same update as the overload above, but run without a transaction, for callers that are not
    ''' inside one.
    ''' </summary>
    Public Shared Function UpdateDocumentStatus(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal docID As Integer, ByVal docShopID As Integer, ByVal docStatus As Integer, ByVal updateDate As String, ByVal updateBy As Integer) As Integer
        Dim sql As String

        sql = "Update Document Set DocumentStatus = " & docStatus & ", UpdateBy = " & updateBy & ", UpdateDate = " & updateDate & _
              ", AlreadyExportToHQ = 0, AlreadyExportToBranch = 0 Where DocumentID = " & docID & " AND ShopID = " & docShopID
        Return dbUtil.sqlExecute(sql, objCnn)
    End Function
#End Region
#Region "Update NewSend Status"


#Region "Update Multiple New Send"
    ''' <summary>
    ''' Sets NewSend on every document of one batch and shop, limited to forDocType, so documents of
    ''' other types in the same batch keep their value. Export flags and audit columns are not
    ''' touched.
    ''' </summary>
    Public Shared Function UpdateNewSendStatusFromDocumentBatch(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal docBatchID As Integer, ByVal docBatchShopID As Integer, ByVal forDocType As Integer, ByVal newSend As Integer) As Integer
        Dim sql As String

        sql = "Update Document Set NewSend = " & newSend & " Where DocumentBatchID = " & docBatchID & " AND ShopID = " & docBatchShopID & " AND DocumentTypeID = " & forDocType
        Return dbUtil.sqlExecute(sql, objCnn, objTrans)
    End Function

#End Region

#Region "Update Single New Send"
    ''' <summary>
    ''' Changes only NewSend. Export flags and UpdateBy/UpdateDate stay as they are, unlike the two
    ''' overloads below.
    ''' </summary>
    Public Shared Function UpdateNewSendStatus(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal docID As Integer, ByVal docShopID As Integer, ByVal newSend As Integer) As Integer
        Dim sql As String

        sql = "Update Document Set NewSend = " & newSend & " Where DocumentID = " & docID & " AND ShopID = " & docShopID
        Return dbUtil.sqlExecute(sql, objCnn, objTrans)
    End Function

    ''' <summary>
    ''' Sets NewSend, stamps the editor and time, and clears both export flags. updateDate must
    ''' already be an SQL literal because it is inserted as is.
    ''' </summary>
    Public Shared Function UpdateNewSendStatus(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal docID As Integer, ByVal docShopID As Integer, ByVal newSend As Integer, ByVal updateStaffID As Integer, ByVal updateDate As String) As Integer
        Dim sql As String

        sql = "Update Document Set NewSend = " & newSend & ", UpdateBy = " & updateStaffID & ", UpdateDate = " & updateDate & _
              ", AlreadyExportToHQ = 0, AlreadyExportToBranch = 0 Where DocumentID = " & docID & " AND ShopID = " & docShopID
        Return dbUtil.sqlExecute(sql, objCnn, objTrans)
    End Function

    ''' <summary>
    ''' Transaction-less variant of the overload above, with the same columns and the same verbatim
    ''' updateDate.
    ''' </summary>
    Public Shared Function UpdateNewSendStatus(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal docID As Integer, ByVal docShopID As Integer, ByVal newSend As Integer, ByVal updateStaffID As Integer, ByVal updateDate As String) As Integer
        Dim sql As String

        sql = "Update Document Set NewSend = " & newSend & ", UpdateBy = " & updateStaffID & ", UpdateDate = " & updateDate & _
              ", AlreadyExportToHQ = 0, AlreadyExportToBranch = 0 Where DocumentID = " & docID & " AND ShopID = " & docShopID
        Return dbUtil.sqlExecute(sql, objCnn)
    End Function

#End Region

#End Region

#Region "Other Function"


#End Region 'End - Other

#Region "Transfer Request Posting"


#End Region

#Region "Count Child Order"

#End Region

#Region "Set RO Vendor and Term Of Payment from PO"
    ''' <summary>
    ''' Copies vendor, vendor group and shop, InvoiceRef, payment term, credit days and VAT percent
    ''' from the reference document onto the target, inside the caller's transaction. If the
    ''' reference row is not found, the target is left unchanged.
    ''' </summary>
    Public Shared Function SetROVendorAndTermOfPaymentFromPODocument(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal docID As Integer, ByVal docShopID As Integer, ByVal docRefID As Integer, ByVal docRefShopID As Integer) As Integer
        Dim sql As String

        Dim dt As DataTable

        sql = "Select VendorID, VendorGroupID, VendorShopID, InvoiceRef, TermOfPayment, CreditDay, VATPercent From Document Where DocumentID = " & docRefID & " AND ShopID = " & docRefShopID

        dt = dbUtil.List(sql, objCnn, objTrans)

        ' Only the first row is used. DocumentID with ShopID is treated as identifying a single
        ' document.
        If dt.Rows.Count > 0 Then
            ' The numeric columns are concatenated as read. InvoiceRef is the only text column, so
            ' it alone is escaped and wrapped in quotes.
            sql = "Update Document Set VendorID = " & dt.Rows(0)("VendorID") & ", VendorGroupID = " & dt.Rows(0)("VendorGroupID") & ", VendorShopID = " & dt.Rows(0)("VendorShopID") & ", InvoiceRef = '" & MySqlHelper.EscapeString(dt.Rows(0)("InvoiceRef").ToString()) & "', TermOfPayment = " & dt.Rows(0)("TermOfPayment") & ", CreditDay = " & dt.Rows(0)("CreditDay") & ", VATPercent = " & dt.Rows(0)("VATPercent") & " Where DocumentID = " & docID & " AND ShopID = " & docShopID

            dbUtil.sqlExecute(sql, objCnn, objTrans)
        End If
    End Function

#End Region

#Region "Update New Document ID"
    ''' <summary>
    ''' Moves a document from its old ID and shop key to a new one across the header, both detail
    ''' tables, references held by other documents, and multiple-link rows in both directions. All
    ''' six updates use the caller's transaction, so a rollback undoes the whole move.
    ''' </summary>
    Public Shared Function UpdateNewDocumentID(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal newDocID As Integer, ByVal newDocShopID As Integer, ByVal oldDocID As Integer, ByVal oldDocShopID As Integer) As Integer
        Dim sqlUpdate As String

        sqlUpdate = "Update Document Set DocumentID = " & newDocID & ", ShopID = " & newDocShopID & " Where DocumentID = " & oldDocID & " AND ShopID = " & oldDocShopID
        dbUtil.sqlExecute(sqlUpdate, objCnn, objTrans)

        ' DocDetailTemp and DocDetail are both re-keyed so detail lines stay attached to the
        ' header whichever table holds them.
        sqlUpdate = "Update DocDetailTemp Set DocumentID = " & newDocID & ", ShopID = " & newDocShopID & " Where DocumentID = " & oldDocID & " AND ShopID = " & oldDocShopID
        dbUtil.sqlExecute(sqlUpdate, objCnn, objTrans)

        sqlUpdate = "Update DocDetail Set DocumentID = " & newDocID & ", ShopID = " & newDocShopID & " Where DocumentID = " & oldDocID & " AND ShopID = " & oldDocShopID
        dbUtil.sqlExecute(sqlUpdate, objCnn, objTrans)

        ' Documents that referenced the old key are pointed at the new one. For example, a
        ' document whose reference was 15/shop 2 now points to 40/shop 1 when document 15 of shop
        ' 2 becomes 40 of shop 1.
        sqlUpdate = "Update Document Set DocumentIDRef = " & newDocID & ", DocIDRefShopID = " & newDocShopID & " Where DocumentIDRef = " & oldDocID & " AND DocIDRefShopID = " & oldDocShopID
        dbUtil.sqlExecute(sqlUpdate, objCnn, objTrans)

        sqlUpdate = "Update DocumentMultipleLink Set DocumentID = " & newDocID & ", ShopID = " & newDocShopID & " Where DocumentID = " & oldDocID & " AND ShopID = " & oldDocShopID
        dbUtil.sqlExecute(sqlUpdate, objCnn, objTrans)

        ' Link rows where this document was the source of a reference are re-keyed too, not only
        ' rows it owns.
        sqlUpdate = "Update DocumentMultipleLink Set ReferenceFromDocumentID = " & newDocID & ", ReferenceFromShopID = " & newDocShopID & " Where ReferenceFromDocumentID = " & oldDocID & " AND ReferenceFromShopID = " & oldDocShopID
        dbUtil.sqlExecute(sqlUpdate, objCnn, objTrans)
    End Function

#End Region


#Region "Document Number"
    ''' <summary>
    ''' Takes the next running number for this shop, type and month and writes year, month and
    ''' number onto the document. It can also return the formatted header text. Passing 0 as
    ''' isDocOrBatch selects the document counter rather than the batch counter.
    ''' </summary>
    Public Shared Function InsertDocumentHeader(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal docID As Integer, ByVal docShopID As Integer, ByVal docType As Integer, ByVal docDate As DateTime, ByVal yearType As Integer, ByVal langID As Integer, ByVal isReturnDocHeader As Boolean) As String
        Dim docMonth, docYear As Integer
        Dim dt As DataTable
        ' docYear and docMonth are filled ByRef by this call, which is why they are set before the
        ' UPDATE below uses them.
        Dim docNumber As Integer = GetAndUpdateDocumentNumber(dbUtil, objCnn, objTrans, docShopID, docType, docDate, 0, docYear, docMonth)
        Dim docHeader, sql As String

        sql = "Update Document Set DocumentYear = " & docYear & ", DocumentMonth = " & docMonth & ", DocumentNumber = " & docNumber & _
              " Where DocumentID = " & docID & " AND ShopID = " & docShopID
        dbUtil.sqlExecute(sql, objCnn, objTrans)

        ' When false, the number is still taken and saved. Only the header lookup and formatting
        ' are skipped, and an empty string is returned.
        If isReturnDocHeader Then
            ' Only the row for the requested language with ComputerID 0 is read.
            sql = "Select DocumentTypeHeader From DocumentType Where DocumentTypeID = " & docType & " AND ShopID = " & docShopID & " AND LangID = " & langID & " AND  ComputerID = 0 "
            dt = dbUtil.List(sql, objCnn, objTrans)
            ' A missing DocumentType row gives an empty prefix, which is still passed to
            ' GetDocumentHeader instead of failing.
            If dt.Rows.Count = 0 Then
                docHeader = ""
            Else
                docHeader = dt.Rows(0)("DocumentTypeHeader")
            End If
            Return pRoMiSeUtil.pRoMiSeUtil.GetDocumentHeader(docHeader, docYear, docMonth, CStr(docNumber), yearType)
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Returns the next number for the month of docDate and records it in MaxDocumentNumber.
    ''' docYear and docMonth are returned ByRef. isDocOrBatch 0 counts documents, and any other
    ''' value counts batches.
    ''' </summary>
    Public Shared Function GetAndUpdateDocumentNumber(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal docShopID As Integer, ByVal docType As Integer, ByVal docDate As DateTime, ByVal isDocOrBatch As Integer, ByRef docYear As Integer, ByRef docMonth As Integer) As Integer
        Dim dt As DataTable
        Dim curYear, curMonth As Integer
        Dim ci As CultureInfo = CultureInfo.InvariantCulture
        ' The year is formatted with the invariant culture, so it is the Gregorian year whatever
        ' calendar the thread's culture uses.
        curYear = CInt(docDate.ToString("yyyy", ci))
        curMonth = docDate.Month
        Dim docNumber As Integer
        Dim sql As String

        ' FOR UPDATE locks the counter row until the transaction ends, so two transactions
        ' numbering the same shop, type and month are serialized and cannot get the same number.
        sql = "Select MaxDocumentNumber From MaxDocumentNumber Where DocumentYear = " & curYear & " AND DocumentMonth = " & curMonth & _
              " AND  DocType = " & docType & " AND ShopID = " & docShopID & " AND IsDocumentOrBatch = " & isDocOrBatch & " FOR UPDATE"
        dt = dbUtil.List(sql, objCnn, objTrans)
        ' When no counter row exists yet, the number is seeded from the documents or batches
        ' already stored for that month.
        If dt.Rows.Count = 0 Then
            If isDocOrBatch = 0 Then
                sql = "Select Count(*) as NumRow, Max(DocumentNumber) + 1 as NewID From Document Where DocumentYear = " & curYear & _
                      " AND DocumentMonth = " & curMonth & " AND  ShopID = " & docShopID & " AND DocumentTypeID = " & docType
            Else
                sql = "Select Count(*) as NumRow, Max(BatchNumber) + 1 as NewID From DocumentBatch Where BatchYear = " & curYear & _
                      " AND BatchMonth = " & curMonth & " AND  ShopID = " & docShopID & " AND BatchTypeID = " & docType
            End If
            dt = dbUtil.List(sql, objCnn, objTrans)
            ' With zero rows, Max is NULL, so numbering starts at 1. Otherwise it continues from
            ' Max + 1. For example, existing numbers 1 to 7 give NumRow 7 and NewID 8.
            If dt.Rows(0)("NumRow") = 0 Then
                docNumber = 1
            Else
                docNumber = CInt(dt.Rows(0)("NewID"))
            End If
            ' The new counter row stores the number just handed out, so the counter always holds
            ' the last issued number, not the next one.
            InsertOrUpdateMaxDocumentNumber(dbUtil, objCnn, objTrans, docShopID, docType, curYear, curMonth, docNumber, isDocOrBatch, True)
        Else
            ' Counter present: a stored 12 yields 13, and 13 is written back.
            docNumber = CInt(dt.Rows(0)("MaxDocumentNumber") + 1)
            InsertOrUpdateMaxDocumentNumber(dbUtil, objCnn, objTrans, docShopID, docType, curYear, curMonth, docNumber, isDocOrBatch, False)
        End If
        docYear = curYear
        docMonth = curMonth
        Return docNumber
    End Function

    ''' <summary>
    ''' Overwrites the counter for docDate's month with a value the caller chooses, so the next
    ''' GetAndUpdateDocumentNumber returns that value plus 1. It only updates, so it changes nothing
    ''' when no counter row exists for that month.
    ''' </summary>
    Public Shared Function UpdateNextDocumentNumberInMaxDocumentNumber(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal docShopID As Integer, ByVal docType As Integer, ByVal docDate As DateTime, ByVal nextMaxDocumentNumber As Integer, ByVal isDocOrBatch As Integer) As Integer
        Dim curYear, curMonth As Integer
        Dim ci As CultureInfo = CultureInfo.InvariantCulture
        curYear = CInt(docDate.ToString("yyyy", ci))
        curMonth = docDate.Month
        Return InsertOrUpdateMaxDocumentNumber(dbUtil, objCnn, objTrans, docShopID, docType, curYear, curMonth, nextMaxDocumentNumber, isDocOrBatch, False)
    End Function

    ''' <summary>
    ''' addNew selects INSERT for a month with no counter row yet, or UPDATE of the existing row
    ''' keyed by shop, type, year, month and flag.
    ''' </summary>
    Private Shared Function InsertOrUpdateMaxDocumentNumber(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal docShopID As Integer, ByVal docType As Integer, ByVal docYear As Integer, ByVal docMonth As Integer, ByVal maxDocumentNumber As Integer, ByVal isDocOrBatch As Integer, ByVal addNew As Boolean) As Integer
        Dim sql As String

        If addNew Then
            sql = "Insert INTO MaxDocumentNumber(ShopID, DocType, IsDocumentOrBatch, DocumentYear, DocumentMonth, MaxDocumentNumber) VALUES(" & _
                  docShopID & ", " & docType & ", " & isDocOrBatch & ", " & docYear & "," & docMonth & "," & maxDocumentNumber & ")"
        Else
            sql = "Update MaxDocumentNumber Set MaxDocumentNumber = " & maxDocumentNumber & " Where ShopID = " & docShopID & " AND DocType = " & docType & _
                  " AND  DocumentYear = " & docYear & " AND DocumentMonth = " & docMonth & " AND IsDocumentOrBatch = " & isDocOrBatch
        End If
        dbUtil.sqlExecute(sql, objCnn, objTrans)
    End Function

    ''' <summary>
    ''' A null remark is stored as an empty string. The text is escaped and quoted before it goes
    ''' into the statement.
    ''' </summary>
    Public Shared Function UpdateDocumentRemark(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal docID As Integer, ByVal docShopID As Integer, ByVal remark As String) As Integer
        Dim sql As String

        sql = "Update Document Set Remark = '" & MySqlHelper.EscapeString(If(remark, "")) & "' Where DocumentID = " & docID & " AND ShopID = " & docShopID
        Return dbUtil.sqlExecute(sql, objCnn, objTrans)
    End Function

    ''' <summary>
    ''' Rewrites the editable header fields of one document, stamps the editor and clears both
    ''' export flags. docDate, deliveryDate and updateDate are inserted verbatim and must already be
    ''' SQL literals. deliveryDate is stored in the DueDate column.
    ''' </summary>
    Public Shared Function UpdateRequestOrTransferOrRODocument(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal docID As Integer, ByVal docShopID As Integer, ByVal docDate As String, ByVal remark As String, ByVal productLevelID As Integer, ByVal toInvID As Integer, ByVal invoiceRef As String, ByVal newSend As Integer, ByVal VATPercent As Decimal, ByVal deliveryDate As String, ByVal updateDate As String, ByVal updateBy As Integer) As Integer
        Dim sql As String

        ' Remark and InvoiceRef are escaped, with null turned into an empty string. The remaining
        ' values are numeric and concatenated directly.
        sql = "Update Document Set ProductLevelID = " & productLevelID & ", ToInvID = " & toInvID & ", DocumentDate = " & docDate & _
              ", Remark = '" & MySqlHelper.EscapeString(If(remark, "")) & "', InvoiceRef = '" & MySqlHelper.EscapeString(If(invoiceRef, "")) & "', NewSend = " & newSend & _
              ", VATPercent = " & VATPercent & ", DueDate = " & deliveryDate & ", UpdateBy = " & updateBy & ", UpdateDate = " & updateDate & _
              ", AlreadyExportToHQ = 0, AlreadyExportToBranch = 0 Where DocumentID = " & docID & " AND ShopID = " & docShopID
        Return dbUtil.sqlExecute(sql, objCnn, objTrans)
    End Function
#End Region

#Region "Set Document Reference Use Internally"

#End Region


End Class
