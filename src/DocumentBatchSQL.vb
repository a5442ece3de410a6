Option Explicit On
Imports pRoMiSeUtil.pRoMiSeUtil
Imports POSMySQL.POSControl
Imports MySql.Data.MySqlClient
Imports System.Text
''' <summary>
''' Builds and runs MySQL statements for document batches: the DocumentBatch header row, the
''' Document rows attached to it through DocumentBatchID and DocumentBatchShopID, their DocDetail
''' lines, and the DocumentBatchLink rows that tie a batch to the batches it was made from. Every
''' method is Shared and the class holds no fields, so all state lives in the database. Callers pass
''' a CDBUtil and an open MySqlConnection, plus a MySqlTransaction where a method takes one. Values
''' are concatenated straight into the SQL text, so date arguments must arrive as complete SQL
''' literals and id lists as comma-separated integers. Several summaries go through scratch tables
''' suffixed with a staff id, report id or connection thread; each is dropped, recreated, filled,
''' read and dropped again in a fixed order.
''' </summary>
Class DocumentBatchSQL

    ''' <summary>
    ''' Stamps only UpdateBy and UpdateDate on one batch row and returns whatever dbUtil.sqlExecute
    ''' returns. updateDate is concatenated without quotes, so it has to be a ready SQL literal in
    ''' the same form FormatDateForMySQL produces in this class. Unlike the status methods, this
    ''' runs outside a transaction.
    ''' </summary>
    Public Shared Function UpdateDocumentBatchUpdateDate(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                                                ByVal docBatchID As Integer, ByVal docShopID As Integer, _
                                                ByVal updateDate As String, ByVal updateStaffID As Integer) As Integer
        Dim sqlStr As String = "Update DocumentBatch Set UpdateBy = " & updateStaffID & ", UpdateDate = " & updateDate & _
                                " Where DocumentBatchID = " & docBatchID & " AND ShopID = " & docShopID
        Return dbUtil.sqlExecute(sqlStr, objCnn)
    End Function

    ''' <summary>
    ''' Returns the batch header with its type name. The join is LEFT OUTER, so the batch row is
    ''' still returned when no DocumentType row exists for that type, shop, langID and ComputerID 0;
    ''' DocumentTypeName is then DBNull. When no batch has these ids, the table is empty rather than
    ''' Nothing.
    ''' </summary>
    Public Shared Function GetDocumentBatch(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                                            ByVal docBatchID As Integer, ByVal docShopID As Integer, _
                                            ByVal langID As Integer) As DataTable
        Dim sqlStr As String = "Select db.*, dt.DocumentTypeName " & _
                                "From DocumentBatch db " & _
                                    "LEFT OUTER JOIN DocumentType dt ON " & _
                                    "  db.BatchTypeID = dt.DocumentTypeID AND dt.ShopID = db.ShopID AND dt.ComputerID = 0 AND dt.LangID = " & langID & _
                                " Where db.DocumentBatchID = " & docBatchID & _
                                " AND db.ShopID = " & docShopID
        Return dbUtil.List(sqlStr, objCnn)
    End Function

    ''' <summary>
    ''' Finds batches whose BatchRefID and BatchRefShopID point at the given batch;
    ''' CreateNewDocumentBatch writes those columns. The type-name join works the same way as in
    ''' GetDocumentBatch, so a missing DocumentType row leaves DocumentTypeName as DBNull without
    ''' dropping the batch.
    ''' </summary>
    Public Shared Function GetDocumentBatchFromReference(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                                            ByVal docBatchRefID As Integer, ByVal docShopRefID As Integer, _
                                            ByVal batchTypeID As Integer, ByVal langID As Integer) As DataTable
        Dim sqlStr As String = "Select db.*, dt.DocumentTypeName " & _
                                "From DocumentBatch db " & _
                                    "LEFT OUTER JOIN DocumentType dt ON " & _
                                    "  db.BatchTypeID = dt.DocumentTypeID AND dt.ShopID = db.ShopID AND dt.ComputerID = 0 AND dt.LangID = " & langID & _
                                " Where BatchRefID = " & docBatchRefID & _
                                " AND BatchRefShopID = " & docShopRefID
        ' A batchTypeID of -1 leaves out the type filter, so every batch referring to the source
        ' is returned. Any other value, including 0, is matched exactly.
        If batchTypeID <> -1 Then sqlStr &= " AND BatchTypeID = " & batchTypeID
        Return dbUtil.List(sqlStr, objCnn)
    End Function

    ''' <summary>
    ''' Walks DocumentBatchLink from the given batch (dl.BatchID and BatchShopID) back to its source
    ''' batches (ReferenceFromBatchID and ReferenceFromBatchShopID) and returns those source batch
    ''' rows with their type names. refFromBatchTypeID goes into IN (...) unchanged, so it must be a
    ''' non-empty comma list such as "3" or "3,5". It is matched against the link's
    ''' ReferenceBatchTypeID, not the source batch's own BatchTypeID.
    ''' </summary>
    Public Shared Function GetDocumentBatchRefernceFromDocumentBatchLink(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal docBatchID As Integer, ByVal docBatchShopID As Integer, _
                                                         ByVal refFromBatchTypeID As String, ByVal langID As Integer) As DataTable
        Dim sqlStr As String = "Select db.*, dt.DocumentTypeName " & _
                                "From DocumentBatch db " & _
                                    "INNER JOIN DocumentBatchLink dl ON " & _
                                    " db.DocumentBatchID = dl.ReferenceFromBatchID AND db.ShopID = dl.ReferenceFromBatchShopID " & _
                                    " LEFT OUTER JOIN DocumentType dt ON " & _
                                    "db.BatchTypeID = dt.DocumentTypeID AND dt.ShopID = db.ShopID AND  dt.ComputerID = 0 AND dt.LangID = " & langID & _
                                " Where dl.BatchID = " & docBatchID & _
                                " AND dl.BatchShopID = " & docBatchShopID & _
                                " AND  dl.ReferenceBatchTypeID IN (" & refFromBatchTypeID & ") "
        Return dbUtil.List(sqlStr, objCnn)
    End Function

    ''' <summary>
    ''' Follows the same link path as GetDocumentBatchRefernceFromDocumentBatchLink, but one step
    ''' further, down to the Document rows that belong to the source batches. It returns the full
    ''' document rows, not the batch rows.
    ''' </summary>
    Public Shared Function GetDocumentRefrenceFromDocumentBatchLink(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                                                                    ByVal docBatchID As Integer, ByVal docBatchShopID As Integer, _
                                                                    ByVal refFromBatchTypeID As String, ByVal docTypeID As String) As DataTable
        Dim addSqlForDocType As String
        ' An empty docTypeID returns documents of every type. Otherwise the value is placed in IN
        ' (...) unchanged, so a single id "4" and a list "4,7" both work.
        If docTypeID <> "" Then
            addSqlForDocType = " AND DocumentTypeID IN (" & docTypeID & ") "
        Else
            addSqlForDocType = " "
        End If
        Dim sqlStr As String = "Select d.* " & _
                                "From Document d, DocumentBatch db, DocumentBatchLink dl " & _
                                "Where dl.BatchID = " & docBatchID & _
                                " AND dl.BatchShopID = " & docBatchShopID & _
                                " AND  db.DocumentBatchID = dl.ReferenceFromBatchID AND db.ShopID = dl.ReferenceFromBatchShopID" & _
                                " AND  dl.ReferenceBatchTypeID IN (" & refFromBatchTypeID & ")" & _
                                " AND d.DocumentBatchID = db.DocumentBatchID AND " & _
                                " d.DocumentBatchShopID = db.ShopID " & addSqlForDocType
        Return dbUtil.List(sqlStr, objCnn)
    End Function

    ''' <summary>
    ''' Totals DocDetail amounts over every document in the source batches linked to this batch,
    ''' grouped per material and unit. isForToInvID decides whether invID filters on the document's
    ''' destination (ToInvID) or its own inventory (ProductLevelID).
    ''' </summary>
    Public Shared Function GetSummaryMaterialAmountFromDocumentBatchLink(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal dtDocDetailField As DataTable, _
                                                                         ByVal docBatchID As Integer, ByVal docBatchShopID As Integer, _
                                                                         ByVal refFromBatchTypeID As String, ByVal invID As Integer, _
                                                                         ByVal isForToInvID As Boolean) As DataTable
        Dim addSqlForInvID As String
        If isForToInvID Then
            addSqlForInvID = " AND d.ToInvID = " & invID & " "
        Else
            addSqlForInvID = " AND d.ProductLevelID = " & invID & " "
        End If
        ' The optional DocDetail columns are probed through dtDocDetailField. When
        ' DocumentUtil.HasFieldInDataTable does not report a column, a constant is selected under
        ' the same alias, so the result carries the same column names either way. Numeric extras
        ' are summed and text extras take Max over the grouped lines.
        Dim addSqlFieldForUnitAmount As String = ""
        If DocumentUtil.HasFieldInDataTable(dtDocDetailField, "SupplierMaterialCode") Then
            addSqlFieldForUnitAmount &= ", Max(SupplierMaterialCode) as SupplierMaterialCode, Sum(DeliveryCost) as DeliveryCost "
        Else
            addSqlFieldForUnitAmount &= ", '' as SupplierMaterialCode, 0 as DeliveryCost "
        End If
        If DocumentUtil.HasFieldInDataTable(dtDocDetailField, "DeliveryCost2") Then
            addSqlFieldForUnitAmount &= ", Sum(DeliveryCost2) as DeliveryCost2 "
        Else
            addSqlFieldForUnitAmount &= ", 0 as DeliveryCost2 "
        End If
        If DocumentUtil.HasFieldInDataTable(dtDocDetailField, "ExtraValue1") Then
            addSqlFieldForUnitAmount &= ", Sum(ExtraValue1) as ExtraValue1, Sum(ExtraValue2) as ExtraValue2, Sum(ExtraValue3) as ExtraValue3, " & _
                                        " Sum(ExtraValue4) as ExtraValue4, Sum(ExtraValue5) as ExtraValue5, Max(ExtraText1) as ExtraText1, " & _
                                        " Max(ExtraText2) as ExtraText2, Max(ExtraText3) as ExtraText3, Max(ExtraText4) as ExtraText4, " & _
                                        " Max(ExtraText5) as ExtraText5 "
        Else
            addSqlFieldForUnitAmount &= ", '' as SupplierMaterialCode, 0 as DeliveryCost, 0 as DeliveryCost2, " & _
                                         "0 as ExtraValue1, 0 as ExtraValue2, 0 as ExtraValue3, 0 as ExtraValue4, 0 as ExtraValue5, " & _
                                         "'' as ExtraText1, '' as ExtraText2, '' as ExtraText3,'' as ExtraText4, '' as ExtraText5 "
        End If
        ' Grouping by dd.ProductID and dd.UnitID gives one row per material per unit. For example,
        ' two source documents holding material 12 in unit 3 with UnitSmallAmount 10 and 5 give
        ' one row: MaterialID 12, UnitLargeID 3, UnitSmallAmount 15. The same material in a second
        ' unit gives a second row.
        Dim sqlStr As String = "Select dd.ProductID as MaterialID, dd.UnitID as UnitLargeID, Sum(dd.UnitSmallAmount) as UnitSmallAmount, " & _
                                " Sum(dd.RequestSmallAmount) as RequestSmallAmount, " & _
                                " Sum(dd.PrepareSmallAmount) as PrepareSmallAmount, Sum(dd.TransferSmallAmount) as TransferSmallAmount, " & _
                                " Sum(dd.ROSmallAmount) as ROSmallAmount " & addSqlFieldForUnitAmount & _
                                "From DocDetail dd, Document d, DocumentBatch db, DocumentBatchLink dl " & _
                                "Where dl.BatchID = " & docBatchID & _
                                " AND dl.BatchShopID = " & docBatchShopID & _
                                " AND  db.DocumentBatchID = dl.ReferenceFromBatchID AND db.ShopID = dl.ReferenceFromBatchShopID" & _
                                " AND  dl.ReferenceBatchTypeID IN (" & refFromBatchTypeID & ")" & _
                                " AND d.DocumentBatchID = db.DocumentBatchID AND " & _
                                " d.DocumentBatchShopID = db.ShopID AND d.DocumentID = dd.DocumentID AND d.ShopID = dd.ShopID " & _
                                addSqlForInvID & _
                                " Group By dd.ProductID, dd.UnitID "
        Return dbUtil.List(sqlStr, objCnn)
    End Function

    ''' <summary>
    ''' Uses the same optional-column scheme as GetSummaryMaterialAmountFromDocumentBatchLink, but
    ''' reads the batch's own documents and groups by ProductID only, so amounts in different units
    ''' of one material merge into one row. Documents at status 0 or 99 are skipped;
    ''' CancelAllDocumentInBatch is the method here that writes 99.
    ''' </summary>
    Public Shared Function GetSummaryMaterialSmallAmountFromDocumentBatch(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal dtDocDetailField As DataTable, _
                                                                          ByVal docBatchID As Integer, ByVal docBatchShopID As Integer, _
                                                                          ByVal docTypeID As Integer) As DataTable
        Dim addSqlFieldForUnitAmount As String = ""
        If DocumentUtil.HasFieldInDataTable(dtDocDetailField, "SupplierMaterialCode") Then
            addSqlFieldForUnitAmount &= ", Max(SupplierMaterialCode) as SupplierMaterialCode, Sum(DeliveryCost) as DeliveryCost "
        Else
            addSqlFieldForUnitAmount &= ", '' as SupplierMaterialCode, 0 as DeliveryCost "
        End If
        If DocumentUtil.HasFieldInDataTable(dtDocDetailField, "DeliveryCost2") Then
            addSqlFieldForUnitAmount &= ", Sum(DeliveryCost2) as DeliveryCost2 "
        Else
            addSqlFieldForUnitAmount &= ", 0 as DeliveryCost2 "
        End If
        If DocumentUtil.HasFieldInDataTable(dtDocDetailField, "ExtraValue1") Then
            addSqlFieldForUnitAmount &= ", Sum(ExtraValue1) as ExtraValue1, Sum(ExtraValue2) as ExtraValue2, Sum(ExtraValue3) as ExtraValue3, " & _
                                        " Sum(ExtraValue4) as ExtraValue4, Sum(ExtraValue5) as ExtraValue5, Max(ExtraText1) as ExtraText1, " & _
                                        " Max(ExtraText2) as ExtraText2, Max(ExtraText3) as ExtraText3, Max(ExtraText4) as ExtraText4, " & _
                                        " Max(ExtraText5) as ExtraText5 "
        Else
            addSqlFieldForUnitAmount &= ", '' as SupplierMaterialCode, 0 as DeliveryCost, 0 as DeliveryCost2, " & _
                                         "0 as ExtraValue1, 0 as ExtraValue2, 0 as ExtraValue3, 0 as ExtraValue4, 0 as ExtraValue5, " & _
                                         "'' as ExtraText1, '' as ExtraText2, '' as ExtraText3,'' as ExtraText4, '' as ExtraText5 "
        End If

        Dim sqlStr As String = "Select dd.ProductID as MaterialID, Sum(dd.UnitSmallAmount) as UnitSmallAmount, " & _
                                "Sum(dd.RequestSmallAmount) as RequestSmallAmount, " & _
                                " Sum(dd.PrepareSmallAmount) as PrepareSmallAmount, Sum(dd.TransferSmallAmount) as TransferSmallAmount, " & _
                                " Sum(dd.ROSmallAmount) as ROSmallAmount " & addSqlFieldForUnitAmount & _
                                "From DocDetail dd, Document d Where d.DocumentBatchID = " & docBatchID & _
                                " AND d.DocumentBatchShopID = " & docBatchShopID & _
                                " AND  d.DocumentID = dd.DocumentID AND d.ShopID = dd.ShopID AND d.DocumentStatus NOT IN (0,99) "
        ' A docTypeID of 0 or below keeps documents of every type.
        If docTypeID > 0 Then sqlStr &= " AND d.DocumentTypeID = " & docTypeID
        sqlStr &= " Group By dd.ProductID "

        Return dbUtil.List(sqlStr, objCnn)
    End Function

    ''' <summary>
    ''' Lists batches of one type that this staff entered (InputBy) and that are still at
    ''' BatchStatus 0, skipping rows with ShopID 0. The order by id puts the oldest such batch first
    ''' for a caller that takes row 0.
    ''' </summary>
    Public Shared Function SearchTempDocumentBatchForThisStaff(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal batchTypeID As Integer, ByVal staffID As Integer) As DataTable
        Dim sqlStr As String = "Select DocumentBatchID, ShopID From DocumentBatch Where BatchTypeID = " & batchTypeID & _
                                " AND InputBy = " & staffID & " AND BatchStatus = 0 AND ShopID <> 0 Order by DocumentBatchID, ShopID "
        Return dbUtil.List(sqlStr, objCnn)
    End Function

    ''' <summary>
    ''' Finds batches of a type for one inventory at BatchStatus 1 whose BatchDueDate equals dueDate
    ''' exactly. dueDate is a ready SQL literal. A batch whose due date is NULL does not match an
    ''' equality test, so it is not returned.
    ''' </summary>
    Public Shared Function SearchWorkingDocumentBatchForDueDate(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal batchTypeID As Integer, ByVal batchInvID As Integer, ByVal dueDate As String) As DataTable
        Dim sqlStr As String = "Select DocumentBatchID, ShopID From DocumentBatch Where BatchTypeID = " & batchTypeID & _
                                " AND BatchDueDate = " & dueDate & " AND BatchStatus = " & 1 & _
                                " AND  BatchInvID = " & batchInvID & " Order by DocumentBatchID, ShopID "
        Return dbUtil.List(sqlStr, objCnn)
    End Function

    ''' <summary>
    ''' Records which staff currently holds the batch. GetDocumentBatchCurrentAccessStaff reads it
    ''' back together with BatchStatus. This write is not part of a transaction.
    ''' </summary>
    Public Shared Function SetDocumentBatchAccessStaff(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                                        ByVal docBatchID As Integer, ByVal docShopID As Integer, ByVal staffID As Integer) As Integer
        Dim sqlStr As String = " Update DocumentBatch Set CurrentAccessStaff = " & staffID & " Where DocumentBatchID = " & docBatchID & _
                                " AND ShopID = " & docShopID
        Return dbUtil.sqlExecute(sqlStr, objCnn)
    End Function

    ''' <summary>
    ''' Returns BatchStatus and CurrentAccessStaff in one row. The table is empty when the batch
    ''' does not exist.
    ''' </summary>
    Public Shared Function GetDocumentBatchCurrentAccessStaff(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                                                        ByVal docBatchID As Integer, ByVal docShopID As Integer) As DataTable
        Dim sqlStr As String = " Select BatchStatus, CurrentAccessStaff" & _
                                " From DocumentBatch " & _
                                " Where DocumentBatchID = " & docBatchID & _
                                " AND ShopID = " & docShopID
        Return dbUtil.List(sqlStr, objCnn)
    End Function

    ''' <summary>
    ''' Returns 0 when no batch row matches. That is the same value as a stored BatchStatus of 0, so
    ''' a missing batch and a status-0 batch look alike to callers of this method.
    ''' </summary>
    Public Shared Function GetDocumentBatchCurrentStatus(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                                                        ByVal docBatchID As Integer, ByVal docShopID As Integer) As Integer
        Dim sqlStr As String = "Select BatchStatus From DocumentBatch Where DocumentBatchID = " & docBatchID & _
                                " AND ShopID = " & docShopID
        Dim dt As DataTable = dbUtil.List(sqlStr, objCnn)
        If dt.Rows.Count = 0 Then Return 0
        Return CInt(dt.Rows(0).Item("BatchStatus"))
    End Function

    ''' <summary>
    ''' As with GetDocumentBatchCurrentStatus, a missing batch yields 0, which cannot be told apart
    ''' from a stored BatchTypeID of 0.
    ''' </summary>
    Public Shared Function GetDocumentBatchType(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                                                        ByVal docBatchID As Integer, ByVal docShopID As Integer) As Integer
        Dim sqlStr As String = "Select BatchTypeID From DocumentBatch Where DocumentBatchID = " & docBatchID & _
                                        " AND ShopID = " & docShopID
        Dim dt As DataTable = dbUtil.List(sqlStr, objCnn)
        If dt.Rows.Count = 0 Then Return 0
        Return CInt(dt.Rows(0).Item("BatchTypeID"))
    End Function

    ''' <summary>
    ''' Lists the documents of a batch for display, with type header, source inventory name
    ''' (InvName) and destination name (ToInvName). Both DocumentType and the pl2 ProductLevel join
    ''' are INNER, so a document without a matching type row for langID, or without a ProductLevel
    ''' row for its ProductLevelID, is left out. The pl join is LEFT OUTER, so a ToInvID with no
    ''' ProductLevel row still lists the document, with ToInvName NULL.
    ''' </summary>
    Public Shared Function GetDocumentDataInBatch(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                                            ByVal docBatchID As Integer, ByVal docShopID As Integer, ByVal langID As Integer, _
                                            ByVal selectInvID As String, ByVal staffID As Integer) As DataTable
        Dim sqlStr As String = "Select d.DocumentID, d.ShopID, d.DocumentTypeID, dt.DocumentTypeHeader, " & _
                                " d.DocumentYear, d.DocumentMonth, d.DocumentNumber, " & _
                                " d.DocumentDate, d.DueDate, d.DocumentStatus, d.ReceiveBy as DocumentReceiveBy, " & _
                                "d.Remark as DocumentNote, d.DocumentIDRef, d.DocIDRefShopID, " & _
                                " d.ProductLevelID, d.ToInvID, pl.ProductLevelName as ToInvName, d.FromInvID, d.InputBy, " & _
                                " d.ApproveBy, d.VoidBy, d.ReceiveBy, pl2.ProductLevelName as InvName " & _
                                "From Document d " & _
                                "INNER JOIN DocumentType dt ON d.DocumentTypeID = dt.DocumentTypeID AND " & _
                                " dt.ComputerID = 0 AND dt.LangID = " & langID & " AND d.ShopID = dt.ShopID " & _
                                " INNER JOIN ProductLevel pl2 ON pl2.ProductLevelID = d.ProductLevelID " & _
                                " LEFT OUTER JOIN ProductLevel pl ON pl.ProductLevelID = d.ToInvID " & _
                                "Where d.DocumentBatchID = " & docBatchID & _
                                " AND d.DocumentBatchShopID = " & docShopID
        ' selectInvID may hold one id or a comma list. The comma test only picks the SQL form: "8"
        ' becomes "= 8" and "8,9" becomes "IN (8,9)". Both select the same rows. An empty string
        ' applies no destination filter.
        If selectInvID <> "" Then
            If InStr(selectInvID, ",") <> 0 Then
                sqlStr &= " AND d.ToInvID IN (" & selectInvID & ") "
            Else
                sqlStr &= " AND d.ToInvID = " & selectInvID & " "
            End If
        End If
        ' Ordering by destination name first groups the documents per receiving inventory, then by
        ' date and number within it.
        sqlStr &= " Order By ToInvName, DocumentDate, ShopID, DocumentNumber "
        Return dbUtil.List(sqlStr, objCnn)
    End Function

    ''' <summary>
    ''' Lists the documents that can be pulled into a batch: the given type, DocumentStatus 4,
    ''' source inventory invID, no batch (0,0), and DocumentDate within fromDate..toDate inclusive.
    ''' ResetPrepareDocumentWhenRemoveRequestFromBatch puts a document back into exactly this state.
    ''' The query runs inside objTrans, so it sees that transaction's uncommitted changes.
    ''' </summary>
    Public Shared Function GetFinishPrepareDocumentNotInBatch(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, _
                                                              ByVal docType As Integer, ByVal invID As Integer, ByVal groupOfToInvID As String, _
                                                              ByVal fromDate As String, ByVal toDate As String) As DataTable
        Dim sqlStr As String = "Select * " & _
                                    "From Document " & _
                                    "Where DocumentTypeID = " & docType & _
                                    " AND DocumentStatus = " & 4 & _
                                    " AND  ProductLevelID = " & invID & _
                                    " AND DocumentBatchID = 0 AND DocumentBatchShopID = 0 AND " & _
                                    " DocumentDate >= " & fromDate & _
                                    " AND DocumentDate <= " & toDate & " "
        ' Same single-or-list rule as in GetDocumentDataInBatch. An empty groupOfToInvID keeps
        ' every destination.
        If groupOfToInvID <> "" Then
            If InStr(groupOfToInvID, ",") <> 0 Then
                sqlStr &= " AND ToInvID IN (" & groupOfToInvID & ") "
            Else
                sqlStr &= " AND ToInvID = " & groupOfToInvID & " "
            End If
        End If
        Return dbUtil.List(sqlStr, objCnn, objTrans)
    End Function

    ''' <summary>
    ''' Returns every document attached to the batch, optionally narrowed by type. The ordering by
    ''' DocumentTypeID keeps documents of one type next to each other.
    ''' </summary>
    Public Shared Function GetAllDocumentInBatch(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                                                ByVal docBatchID As Integer, ByVal docBatchShopID As Integer, ByVal docTypeID As String) As DataTable
        Dim sqlStr As String = "Select * From Document d Where DocumentBatchID = " & docBatchID & _
                                " AND DocumentBatchShopID = " & docBatchShopID & _
                                " AND  d.DocumentBatchID = " & docBatchID & _
                                " AND d.DocumentBatchShopID = " & docBatchShopID
        ' docTypeID may be one id or a comma list; the comma test only chooses between "=" and
        ' "IN". An empty string keeps all types.
        If docTypeID <> "" Then
            If InStr(docTypeID, ",") <> 0 Then
                sqlStr &= " AND DocumentTypeID IN (" & docTypeID & ") "
            Else
                sqlStr &= " AND DocumentTypeID = " & docTypeID & " "
            End If
        End If
        sqlStr &= " Order By DocumentTypeID "
        Return dbUtil.List(sqlStr, objCnn)
    End Function

    ''' <summary>
    ''' Releases the documents of a cancelled batch. Any document whose status is not 99 or 1 is
    ''' detached (batch 0,0), has its reference and ReceiveBy cleared, and is set to status 2 with
    ''' NewSend 1 and AlreadyExportToHQ 0. Documents at 99 or 1 keep their batch ids. If
    ''' CancelAllDocumentInBatch runs after this in the same transaction, it reaches only the
    ''' documents this statement left attached. The sqlExecute result is returned as text through
    ''' CStr.
    ''' </summary>
    Public Shared Function ResetRequestDocumentWhenCancelBatch(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, _
                                                    ByVal cancelDocBatchID As Integer, ByVal cancelDocBatchShopID As Integer, _
                                                    ByVal updateBy As Integer, ByVal updateDate As String) As String
        Dim sqlStr As String = "Update Document Set DocumentBatchID = 0, DocumentBatchShopID = 0, " & _
                                "DocumentIDRef = 0, DocIDRefShopID = 0, " & _
                                " DocumentStatus = " & 2 & _
                                ", UpdateBy = " & updateBy & ", UpdateDate = " & updateDate & _
                                ", AlreadyExportToHQ = 0, ReceiveBy = 0, NewSend = 1 Where DocumentBatchID = " & cancelDocBatchID & _
                                " AND DocumentBatchShopID = " & cancelDocBatchShopID & _
                                " AND  DocumentStatus NOT IN (" & 99 & ", " & _
                                                                  1 & ") "
        Return CStr(dbUtil.sqlExecute(sqlStr, objCnn, objTrans))
    End Function

    ''' <summary>
    ''' Attaches one document to a batch, or detaches it when given batch 0,0, which is the "not in
    ''' a batch" value used throughout this class. It also resets AlreadyExportToHQ. This overload
    ''' runs outside a transaction.
    ''' </summary>
    Public Shared Function UpdateBatchIDInDocument(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                                                        ByVal docID As Integer, ByVal docShopID As Integer, _
                                                        ByVal docBatchID As Integer, ByVal docBatchShopID As Integer, _
                                                        ByVal updateDate As String) As String
        Dim sqlStr As String = "Update Document Set DocumentBatchID = " & docBatchID & _
                                ", DocumentBatchShopID = " & docBatchShopID & _
                                ", UpdateDate = " & updateDate & _
                                ", AlreadyExportToHQ = 0 Where DocumentID = " & docID & " AND ShopID = " & docShopID
        Return CStr(dbUtil.sqlExecute(sqlStr, objCnn))
    End Function

    ''' <summary>
    ''' Same statement as the overload above, but executed inside objTrans, so it commits or rolls
    ''' back with the caller's other batch changes.
    ''' </summary>
    Public Shared Function UpdateBatchIDInDocument(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, _
                                                        ByVal docID As Integer, ByVal docShopID As Integer, _
                                                        ByVal docBatchID As Integer, ByVal docBatchShopID As Integer, _
                                                        ByVal updateDate As String) As String
        Dim sqlStr As String = "Update Document Set DocumentBatchID = " & docBatchID & _
                                ", DocumentBatchShopID = " & docBatchShopID & _
                                ", UpdateDate = " & updateDate & _
                                ", AlreadyExportToHQ = 0 Where DocumentID = " & docID & " AND ShopID = " & docShopID
        Return CStr(dbUtil.sqlExecute(sqlStr, objCnn, objTrans))
    End Function

    ''' <summary>
    ''' Searches batches for the list screens. It first loads, into the ByRef dtBatchTypeName, the
    ''' type names for batchType in langID from ShopID 1. batchType and batchInvID are placed in IN
    ''' (...) unchecked, so both must be non-empty comma lists. An empty batchStatus drops the
    ''' status filter.
    ''' </summary>
    Public Shared Function SearchDocumentBatch(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                                                ByVal dateFrom As String, ByVal dateTo As String, _
                                                ByVal batchType As String, ByVal batchStatus As String, _
                                                ByVal batchInvID As String, ByVal isAlreadyRefer As Integer, _
                                                ByVal referToBatchType As Integer, ByVal isDisplayRefNumber As Boolean, _
                                                ByVal isForDeliveryDate As Boolean, ByVal isIncludeNoDeliveryDate As Boolean, _
                                                ByVal langID As Integer, ByRef dtBatchTypeName As DataTable) As DataTable
        Dim sqlStr As String = "Select DocumentTypeID, DocumentTypeName From DocumentType Where DocumentTypeID IN (" & batchType & _
                                ") AND LangID = " & langID & " AND ShopID = 1 "
        dtBatchTypeName = dbUtil.List(sqlStr, objCnn)

        Dim addBatchDateSql As String
        ' For batch dates, each bound is optional and adds its own " AND " clause. In the due-date
        ' branch the bounds are first joined bare, for example "db.BatchDueDate >= X AND
        ' db.BatchDueDate <= Y", so the pair can be wrapped in parentheses below. With neither
        ' bound given, no date clause is added at all.
        If isForDeliveryDate = False Then
            addBatchDateSql = " "
            If dateFrom <> "" Then
                addBatchDateSql = " AND db.BatchDate >= " & dateFrom
            End If
            If dateTo <> "" Then
                addBatchDateSql &= " AND db.BatchDate <= " & dateTo
            End If
        Else
            addBatchDateSql = ""
            If dateFrom <> "" Then
                addBatchDateSql = " db.BatchDueDate >= " & dateFrom
            End If
            If dateTo <> "" Then
                If addBatchDateSql <> "" Then
                    addBatchDateSql &= " AND "
                End If
                addBatchDateSql &= " db.BatchDueDate <= " & dateTo
            End If
            If addBatchDateSql <> "" Then
                ' When isIncludeNoDeliveryDate is True, the range is OR-ed with "BatchDueDate IS
                ' NULL", so batches without a due date stay in the result. For example, with only
                ' dateFrom X this gives "AND ((db.BatchDueDate >= X) OR (db.BatchDueDate IS
                ' NULL))". When neither bound is given, this flag has no effect.
                If isIncludeNoDeliveryDate Then
                    addBatchDateSql = " AND ((" & addBatchDateSql & ") OR (db.BatchDueDate IS NULL)) "
                Else
                    addBatchDateSql = " AND " & addBatchDateSql & " "
                End If
            Else
                addBatchDateSql = " "
            End If
        End If
        Dim addBatchStatusSql As String
        If batchStatus <> "" Then
            addBatchStatusSql = " AND db.BatchStatus IN (" & batchStatus & ") "
        Else
            addBatchStatusSql = " "
        End If
        ' isAlreadyRefer selects a filter on links of type referToBatchType. A value of -1 means
        ' no link filter. A value of 0 keeps batches with no such link, or with a cancelled link.
        ' Any other value keeps batches with a live link. isDisplayRefNumber adds the referenced
        ' batch's status, type, year, month and number as the BatchRef* columns.
        If isAlreadyRefer = -1 Then
            If isDisplayRefNumber = False Then
                sqlStr = "Select db.*, pl.ProductLevelName as InventoryName, 0 as BatchRefStatus" & _
                            " From DocumentBatch db, ProductLevel pl " & _
                           " Where BatchTypeID IN (" & batchType & ") AND db.BatchInvID = pl.ProductLevelID " & _
                           "AND db.BatchInvID IN (" & batchInvID & ") " & _
                           addBatchStatusSql & addBatchDateSql
            Else
                ' The db2 self-join fetches the batch named by BatchRefID. Putting "db.BatchRefID
                ' <> 0" in the ON clause makes a batch without a reference get NULL BatchRef*
                ' columns instead of pairing with some row whose DocumentBatchID is 0.
                sqlStr = "Select db.*, pl.ProductLevelName as InventoryName, db2.BatchStatus as BatchRefStatus, db2.BatchTypeID as BatchRefTypeID, " & _
                                " db2.BatchYear as BatchRefYear, db2.BatchMonth as BatchRefMonth, db2.BatchNumber as BatchRefNumber" & _
                            " From DocumentBatch db" & _
                            " INNER JOIN ProductLevel pl ON " & _
                            " db.BatchInvID = pl.ProductLevelID " & _
                            " LEFT OUTER JOIN DocumentBatch db2 ON " & _
                            " db.BatchRefID = db2.DocumentBatchID AND db.BatchRefShopID = db2.ShopID AND db.BatchRefID <> 0 " & _
                           "Where db.BatchTypeID IN (" & batchType & ")" & _
                           " AND db.BatchInvID IN (" & batchInvID & ") " & _
                           addBatchStatusSql & addBatchDateSql
            End If
        Else
            If isDisplayRefNumber = False Then
                ' The link join is LEFT OUTER and limited to links whose BatchTypeID is
                ' referToBatchType. A batch without such a link therefore still appears, with NULL
                ' dl columns, for the filter added below.
                sqlStr = "Select db.*, pl.ProductLevelName as InventoryName, 0 as BatchRefStatus" & _
                            " From DocumentBatch db " & _
                            "JOIN ProductLevel pl ON db.BatchInvID = pl.ProductLevelID " & _
                            " LEFT OUTER JOIN DocumentBatchLink dl ON db.DocumentBatchID = dl.ReferenceFromBatchID AND " & _
                            " db.ShopID = dl.ReferenceFromBatchShopID AND dl.BatchTypeID = " & referToBatchType & _
                           " Where db.BatchTypeID IN (" & batchType & ")" & _
                           " AND db.BatchInvID IN (" & batchInvID & ") " & _
                           addBatchStatusSql & addBatchDateSql
            Else
                sqlStr = "Select db.*, pl.ProductLevelName as InventoryName, db2.BatchStatus as BatchRefStatus, db2.BatchTypeID as BatchRefTypeID, " & _
                            " db2.BatchYear as BatchRefYear, db2.BatchMonth as BatchRefMonth, db2.BatchNumber as BatchRefNumber" & _
                            " From DocumentBatch db" & _
                            " INNER JOIN ProductLevel pl ON " & _
                            " db.BatchInvID = pl.ProductLevelID " & _
                            " LEFT OUTER JOIN DocumentBatch db2 ON " & _
                            " db.BatchRefID = db2.DocumentBatchID AND db.BatchRefShopID = db2.ShopID AND db.BatchRefID <> 0 " & _
                            " LEFT OUTER JOIN DocumentBatchLink dl ON db.DocumentBatchID = dl.ReferenceFromBatchID AND " & _
                            " db.ShopID = dl.ReferenceFromBatchShopID AND dl.BatchTypeID = " & referToBatchType & _
                           " Where db.BatchTypeID IN (" & batchType & ")" & _
                           " AND db.BatchInvID IN (" & batchInvID & ") " & _
                           addBatchStatusSql & addBatchDateSql
            End If
            ' A batch whose only link of this type has IsAlreadyCancel 1 counts as not referred:
            ' it passes the 0 filter and fails the other. That is the flag
            ' UpdateIsAlreadyCancelDocumentBatchLink sets.
            If isAlreadyRefer = 0 Then
                sqlStr &= " AND (dl.BatchTypeID IS NULL OR dl.IsAlreadyCancel = 1) "
            Else
                sqlStr &= " AND (dl.BatchTypeID IS NOT NULL AND dl.IsAlreadyCancel = 0) "
            End If
        End If

        ' The final order is by type, then by year, month and number, which lists batches in
        ' numbering order within each type.
        sqlStr &= " Order By BatchTypeID, BatchYear, BatchMonth, BatchNumber "
        Return dbUtil.List(sqlStr, objCnn)
    End Function

    ''' <summary>
    ''' Overwrites BatchStatus together with UpdateBy and UpdateDate inside objTrans. The value
    ''' itself is not checked here, so 99 (as written by CancelDocumentBatch) or 2 (as written by
    ''' ApproveDocumentBatch) can also be set this way.
    ''' </summary>
    Public Shared Function UpdateDocumentBatchStatus(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, _
                                                    ByVal docBatchID As Integer, ByVal docShopID As Integer, _
                                                    ByVal batchStatus As Integer, _
                                                    ByVal updateDate As String, ByVal updateBy As Integer) As Integer
        Dim sqlStr As String = "Update DocumentBatch Set BatchStatus = " & batchStatus & _
                                ", UpdateBy = " & updateBy & _
                                ", UpdateDate = " & updateDate & _
                                " Where DocumentBatchID = " & docBatchID & _
                                " AND ShopID = " & docShopID
        Return dbUtil.sqlExecute(sqlStr, objCnn, objTrans)
    End Function

    ''' <summary>
    ''' Gives an existing batch row its running number. InventorySQL.GetAndUpdateDocumentNumber is
    ''' called with the shop, the batch type as the numbering type, and batchDate. The number it
    ''' returns, together with newDocYear and newDocMonth as they stand after the call, is written
    ''' to BatchYear, BatchMonth and BatchNumber. All of this happens in objTrans.
    ''' </summary>
    Public Shared Function InsertDocumentBatchHeader(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, _
                                                    ByVal docBatchID As Integer, ByVal docShopID As Integer, ByVal batchType As Integer, _
                                                    ByVal batchDate As Date, _
                                                    ByVal yearType As Integer, ByVal langID As Integer, _
                                                    ByVal isReturnBatchHeader As Boolean) As String
        Dim newDocNum As Integer
        Dim newDocYear As Integer
        Dim newDocMonth As Integer
        newDocNum = InventorySQL.GetAndUpdateDocumentNumber(dbUtil, objCnn, objTrans, docShopID, _
                                                            batchType, batchDate, 1, newDocYear, newDocMonth)
        Dim sqlStr As String = "Update DocumentBatch Set BatchYear = " & newDocYear & ", " & _
                                "BatchMonth = " & newDocMonth & ", BatchNumber = " & newDocNum & _
                                " Where DocumentBatchID = " & docBatchID & _
                                " AND ShopID = " & docShopID
        dbUtil.sqlExecute(sqlStr, objCnn, objTrans)
        ' When asked, the printable header is built by DocumentBatchModule.GetBatchDocumentHeader
        ' from the same type, year, month and number just stored, using yearType. Otherwise an
        ' empty string is returned.
        If isReturnBatchHeader Then
            Return DocumentBatchModule.GetBatchDocumentHeader(batchType, newDocYear, newDocMonth, newDocNum, yearType)
        Else
            Return ""
        End If

    End Function

    ''' <summary>
    ''' Approves a batch: it sets BatchStatus 2, replaces BatchDate, records ApproveBy, and writes
    ''' updateDate into both UpdateDate and ApproveDate, all in objTrans.
    ''' </summary>
    Public Shared Function ApproveDocumentBatch(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, _
                                                ByVal docBatchID As Integer, ByVal docBatchShopID As Integer, ByVal batchDate As String, _
                                                ByVal approveBy As Integer, ByVal updateDate As String) As Integer
        Dim sqlStr As String = "Update DocumentBatch Set BatchStatus = 2" & _
                                ", BatchDate = " & batchDate & ", ApproveBy = " & approveBy & _
                                ", UpdateDate = " & updateDate & _
                                ", ApproveDate = " & updateDate & _
                                " Where DocumentBatchID = " & docBatchID & _
                                " AND ShopID = " & docBatchShopID
        dbUtil.sqlExecute(sqlStr, objCnn, objTrans)
    End Function

    ''' <summary>
    ''' Writes the AlreadyProcess flag plus the update stamp. This runs on the bare connection,
    ''' outside any transaction.
    ''' </summary>
    Public Shared Function UpdateAlreadyProcessInBatch(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                                                ByVal docBatchID As Integer, ByVal docBatchShopID As Integer, _
                                                ByVal isAlreadyProcess As Integer, _
                                                ByVal updateDate As String, ByVal updateBy As Integer) As Integer
        Dim sqlStr As String = "Update DocumentBatch Set AlreadyProcess = " & isAlreadyProcess & _
                                ", UpdateBy = " & updateBy & _
                                ", UpdateDate = " & updateDate & _
                                " Where DocumentBatchID = " & docBatchID & _
                                " AND ShopID = " & docBatchShopID
        Return dbUtil.sqlExecute(sqlStr, objCnn)
    End Function

    ''' <summary>
    ''' Edits the header fields of a batch. The dates are raw SQL literals. The name and note pass
    ''' through ReplaceSuitableStringForSQL and are then wrapped in single quotes.
    ''' </summary>
    Public Shared Function UpdateDocumentBatch(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, _
                                                ByVal docBatchID As Integer, ByVal docBatchShopID As Integer, ByVal batchDate As String, _
                                                ByVal batchDueDate As String, ByVal batchInvID As Integer, _
                                    ByVal batchName As String, ByVal batchNote As String, _
                                    ByVal updateDate As String, ByVal updateBy As Integer) As Integer
        Dim sqlStr As String = "Update DocumentBatch Set BatchDate = " & batchDate & _
                                ", BatchDueDate = " & batchDueDate & ", BatchInvID = " & batchInvID & ", BatchName = '" & ReplaceSuitableStringForSQL(batchName) & "', " & _
                                "BatchNote = '" & ReplaceSuitableStringForSQL(batchNote) & "', UpdateBy = " & updateBy & _
                                ", UpdateDate = " & updateDate & _
                                " Where DocumentBatchID = " & docBatchID & _
                                " AND ShopID = " & docBatchShopID
        Return dbUtil.sqlExecute(sqlStr, objCnn, objTrans)
    End Function

    ''' <summary>
    ''' Removes a batch completely. The header row is deleted first, then the documents carrying its
    ''' ids are set back to batch 0,0 with a fresh update stamp and AlreadyExportToHQ 0. The second
    ''' statement matches on the document columns, so it still finds them after the header is gone.
    ''' Neither statement runs in a transaction.
    ''' </summary>
    Public Shared Function ClearDocumentBatchFromDatabase(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                        ByVal docBatchID As Integer, ByVal docShopID As Integer, _
                        ByVal updateDate As String, ByVal updateStaffID As Integer) As Integer
        '//Delete this batch in database
        Dim sqlStr As String = "Delete From DocumentBatch Where DocumentBatchID = " & docBatchID & _
                                " AND ShopID = " & docShopID
        dbUtil.sqlExecute(sqlStr, objCnn)
        sqlStr = " Update Document Set DocumentBatchID = 0, DocumentBatchShopID = 0, " & _
                                "UpdateDate = " & updateDate & _
                                ", UpdateBy = " & updateStaffID & _
                                ", AlreadyExportToHQ = 0 " & _
                                " Where DocumentBatchID = " & docBatchID & _
                                " And DocumentBatchShopID = " & docShopID
        dbUtil.sqlExecute(sqlStr, objCnn)
    End Function

    ''' <summary>
    ''' Cancels the batch header: BatchStatus 99 and VoidBy are set, and the same updateDate goes
    ''' into both UpdateDate and CancelDate, inside objTrans.
    ''' </summary>
    Public Shared Function CancelDocumentBatch(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, _
                                        ByVal docBatchID As Integer, ByVal docBatchShopID As Integer, ByVal cancelBy As Integer, _
                                        ByVal updateDate As String) As Integer
        Dim sqlStr As String = "Update DocumentBatch Set BatchStatus = 99, VoidBy = " & cancelBy & _
                                ", UpdateDate = " & updateDate & _
                                ", CancelDate = " & updateDate & " Where DocumentBatchID = " & docBatchID & _
                                " AND ShopID = " & docBatchShopID
        dbUtil.sqlExecute(sqlStr, objCnn, objTrans)
    End Function

    ''' <summary>
    ''' Voids every document still attached to the batch: DocumentStatus 99, VoidBy, and the same
    ''' date in UpdateDate and CancelDate, with AlreadyExportToHQ reset so the change is picked up
    ''' again.
    ''' </summary>
    Public Shared Function CancelAllDocumentInBatch(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, _
                                            ByVal docBatchID As Integer, ByVal docBatchShopID As Integer, ByVal cancelBy As Integer, _
                                            ByVal updateDate As String) As Integer
        Dim sqlStr As String = "Update Document Set DocumentStatus = 99, VoidBy = " & cancelBy & _
                                ", UpdateDate = " & updateDate & _
                                ", CancelDate = " & updateDate & ", AlreadyExportToHQ = 0" & _
                                " Where DocumentBatchID = " & docBatchID & _
                                " AND DocumentBatchShopID = " & docBatchShopID & _
                                " AND  NOT (DocumentBatchID = 0 AND DocumentBatchShopID = 0) "
        dbUtil.sqlExecute(sqlStr, objCnn, objTrans)
    End Function

    ''' <summary>
    ''' Points every document of one type in the batch at a reference document (DocumentIDRef and
    ''' DocIDRefShopID), stamps the update and resets AlreadyExportToHQ, inside objTrans.
    ''' </summary>
    Public Shared Function SetDocumentReferenceForDocumentInThisBatch(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, _
                                                ByVal docBatchID As Integer, ByVal docBatchShopID As Integer, ByVal docTypeID As Integer, _
                                                ByVal docRefID As Integer, ByVal docRefShopID As Integer, _
                                                ByVal updateBy As Integer, ByVal updateDate As String) As Integer
        '//Update batch reference
        Dim sqlStr As String = "Update Document Set DocumentIDRef = " & docRefID & ", DocIDRefShopID = " & docRefShopID & _
                                ", UpdateBy = " & updateBy & ", UpdateDate = " & updateDate & _
                                ", AlreadyExportToHQ = 0 " & _
                                    "Where DocumentBatchID = " & docBatchID & _
                                    " AND DocumentBatchShopID = " & docBatchShopID & _
                                    " AND DocumentTypeID = " & docTypeID
        dbUtil.sqlExecute(sqlStr, objCnn, objTrans)

    End Function

    ''' <summary>
    ''' Returns one request document to status 2 and clears its reference and ReceiveBy. Unlike
    ''' ResetPrepareDocumentWhenRemoveRequestFromBatch, it leaves DocumentBatchID and
    ''' DocumentBatchShopID as they are. It runs outside a transaction.
    ''' </summary>
    Public Shared Function ResetRequestDocumentWhenRemoveRequestFromBatch(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                                                    ByVal docID As Integer, ByVal docShopID As Integer, _
                                                    ByVal updateDate As String, ByVal updateBy As Integer) As Integer
        Dim sqlStr As String = "Update Document Set DocumentStatus = " & 2 & _
                                ", UpdateBy = " & updateBy & _
                                ", UpdateDate = " & updateDate & _
                                ", AlreadyExportToHQ = 0, DocumentIDRef = 0, DocIDRefShopID = 0, ReceiveBy = 0" & _
                                " Where DocumentID = " & docID & " AND ShopID = " & docShopID
        Return dbUtil.sqlExecute(sqlStr, objCnn)
    End Function

    ''' <summary>
    ''' Puts a prepare document into a batch: status 1, batch ids set, DocumentDate replaced (raw
    ''' literal), reference cleared, and Remark replaced by docNote through
    ''' ReplaceSuitableStringForSQL.
    ''' </summary>
    Public Shared Function SetPrepareDocumentWhenAddRequestToBatch(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, _
                                                    ByVal prepareDocID As Integer, ByVal prepareDocShopID As Integer, _
                                                    ByVal prepareBatchID As Integer, ByVal prepareBatchShopID As Integer, _
                                                    ByVal docDate As String, ByVal docNote As String, _
                                                    ByVal updateDate As String, ByVal updateBy As Integer) As Integer
        Dim sqlStr As String = "Update Document Set DocumentStatus = " & 1 & _
                                ", UpdateBy = " & updateBy & _
                                ", UpdateDate = " & updateDate & _
                                ", AlreadyExportToHQ = 0, DocumentIDRef = 0, DocIDRefShopID = 0" & _
                                ", DocumentBatchID = " & prepareBatchID & _
                                ", DocumentBatchShopID = " & prepareBatchShopID & _
                                ", DocumentDate = " & docDate & _
                                ", Remark = '" & ReplaceSuitableStringForSQL(docNote) & "'" & _
                                " Where DocumentID = " & prepareDocID & " AND ShopID = " & prepareDocShopID
        Return dbUtil.sqlExecute(sqlStr, objCnn, objTrans)
    End Function

    ''' <summary>
    ''' Reverses SetPrepareDocumentWhenAddRequestToBatch. The document goes back to status 4 with
    ''' batch 0,0, which is the state GetFinishPrepareDocumentNotInBatch lists, and then all of its
    ''' DocDetail lines are deleted in the same transaction. The method returns the result of the
    ''' delete, not of the update.
    ''' </summary>
    Public Shared Function ResetPrepareDocumentWhenRemoveRequestFromBatch(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, _
                            ByVal docID As Integer, ByVal docShopID As Integer, _
                            ByVal updateDate As String, ByVal updateBy As Integer) As Integer
        Dim sqlStr As String = "Update Document Set DocumentStatus = " & 4 & _
                                ", UpdateBy = " & updateBy & _
                                ", UpdateDate = " & updateDate & _
                                ", AlreadyExportToHQ = 0, DocumentIDRef = 0, DocIDRefShopID = 0" & _
                                ", DocumentBatchID = 0, " & _
                                "DocumentBatchShopID = 0" & _
                                " Where DocumentID = " & docID & " AND ShopID = " & docShopID
        dbUtil.sqlExecute(sqlStr, objCnn, objTrans)
        sqlStr = "Delete From DocDetail Where DocumentID = " & docID & " AND ShopID = " & docShopID
        Return dbUtil.sqlExecute(sqlStr, objCnn, objTrans)
    End Function

    ''' <summary>
    ''' Inserts a new batch header whose DocumentBatchID is chosen by the caller, not generated
    ''' here, so a duplicate id fails or clashes depending on the table's keys. batchDate,
    ''' batchDueDate and createDate are raw SQL literals. BatchRefID and BatchRefShopID are what
    ''' GetDocumentBatchFromReference and DeleteDocumentBatchAndAllDocumentThatReferFromThisBatch
    ''' search by.
    ''' </summary>
    Public Shared Function CreateNewDocumentBatch(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, _
                                            ByVal newDocBatchID As Integer, ByVal docBatchShopID As Integer, _
                                            ByVal batchTypeID As Integer, ByVal batchInvID As Integer, ByVal batchStatus As Integer, _
                                            ByVal batchDate As String, ByVal batchDueDate As String, ByVal batchName As String, ByVal batchNote As String, _
                                            ByVal batchRefID As Integer, _
                                            ByVal batchRefShopID As Integer, ByVal createDate As String, ByVal createBy As Integer) As Integer
        Dim sqlStr As String = "Insert INTO DocumentBatch(DocumentBatchID, ShopID, BatchTypeID, BatchStatus, BatchDate, BatchDueDate, " & _
                                " BatchInvID, BatchName, BatchNote, BatchRefID, BatchRefShopID, InputBy, InsertDate) VALUES (" & _
                                newDocBatchID & ", " & docBatchShopID & ", " & _
                                batchTypeID & ", " & batchStatus & "," & batchDate & ", " & batchDueDate & ", " & _
                                batchInvID & ", '" & ReplaceSuitableStringForSQL(batchName) & "', '" & ReplaceSuitableStringForSQL(batchNote) & "', " & _
                                batchRefID & ", " & batchRefShopID & ", " & _
                                 createBy & ", " & _
                                createDate & " ) "
        Return dbUtil.sqlExecute(sqlStr, objCnn, objTrans)
    End Function

    ''' <summary>
    ''' Step one of the refresh-prepare sequence: create, insert per document, summarise, drop, all
    ''' with the same reportID. It recreates AddRequestDocumentBatchTemp and
    ''' SummaryMaterialForRequestDocumentBatchTemp with that suffix. Dropping first means rows left
    ''' by an earlier run with the same reportID cannot leak into this one.
    ''' </summary>
    Public Shared Function CreateTableWhenAddRequestDocumentForRefreshPrepareBatch(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                                                            ByVal objTrans As MySqlTransaction, _
                                                            ByVal isGroupMaterialToOneUnit As Boolean, _
                                                            ByVal reportID As String) As Integer
        Dim sqlStr As String = "Drop Table If Exists AddRequestDocumentBatchTemp" & reportID & ";"
        dbUtil.sqlExecute(sqlStr, objCnn, objTrans)
        sqlStr = "Create Table If Not Exists AddRequestDocumentBatchTemp" & reportID & " (DocumentID int NOT NULL, ShopID int NOT NULL, ToInvID int NOT NULL); "
        dbUtil.sqlExecute(sqlStr, objCnn, objTrans)
        ' The (DocumentID, ShopID) index matches the join to DocDetail in
        ' SummaryMaterialWhenAddRequestDocumentForRefreshPrepareBatch.
        sqlStr = "ALTER TABLE AddRequestDocumentBatchTemp" & reportID & " ADD INDEX  AddRequestDocumentBatchTemp" & _
                 reportID & "Index (DocumentID, ShopID);"
        dbUtil.sqlExecute(sqlStr, objCnn, objTrans)

        sqlStr = "Drop Table If Exists SummaryMaterialForRequestDocumentBatchTemp" & reportID & ";"
        dbUtil.sqlExecute(sqlStr, objCnn, objTrans)
        sqlStr = "Create Table If Not Exists SummaryMaterialForRequestDocumentBatchTemp" & reportID & _
                    " (MaterialID int NOT NULL, MaterialSmallAmount decimal(18,4), ProductLevelID int NOT NULL"
        ' UnitLargeID exists only in the ungrouped layout.
        ' SummaryMaterialWhenAddRequestDocumentForRefreshPrepareBatch must therefore receive the
        ' same isGroupMaterialToOneUnit value, because its ungrouped INSERT and SELECT name that
        ' column.
        If isGroupMaterialToOneUnit = False Then
            sqlStr &= ", UnitLargeID int NOT NULL"
        End If
        sqlStr &= "); "
        dbUtil.sqlExecute(sqlStr, objCnn, objTrans)

    End Function

    ''' <summary>
    ''' Step two: records one request document and its destination inventory in the scratch table.
    ''' It is called once per document before the summary step.
    ''' </summary>
    Public Shared Function InsertDataIntoAddRequestDocumentForRefreshPrepareBatch(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                                                            ByVal objTrans As MySqlTransaction, _
                                                            ByVal reportID As String, ByVal docID As Integer, _
                                                            ByVal docShopID As Integer, ByVal toInvID As Integer) As Integer
        Dim sqlStr As String = "Insert INTO AddRequestDocumentBatchTemp" & reportID & _
                                "(DocumentID, ShopID, ToInvID) VALUES(" & docID & ", " & docShopID & ", " & _
                                toInvID & ")"
        dbUtil.sqlExecute(sqlStr, objCnn, objTrans)
    End Function

    ''' <summary>
    ''' Step three: sums DocDetail.UnitSmallAmount of the recorded documents per material (and unit
    ''' when not grouped) per destination inventory. For example, documents to inventory 4 with
    ''' material 9 at 6 and 10 small units give one row (9, 16, 4). The ByRef dtMaterialID receives
    ''' the distinct materials, or material/unit pairs. The return value is every summary row,
    ''' ordered by inventory and then material.
    ''' </summary>
    Public Shared Function SummaryMaterialWhenAddRequestDocumentForRefreshPrepareBatch(ByVal dbUtil As CDBUtil, _
                                                                        ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, _
                                                                        ByVal isGroupMaterialToOneUnit As Boolean, _
                                                                        ByVal reportID As String, ByRef dtMaterialID As DataTable) As DataTable

        Dim sqlStr As String
        ' In grouped mode, units are not part of the key, so a material requested in several units
        ' collapses into one total per destination.
        If isGroupMaterialToOneUnit Then
            sqlStr = "Insert INTO SummaryMaterialForRequestDocumentBatchTemp" & reportID & _
                                "(MaterialID, MaterialSmallAmount, ProductLevelID) " & _
                                "Select dd.ProductID, " & _
                                "Sum(dd.UnitSmallAmount), " & _
                                "d.ToInvID From AddRequestDocumentBatchTemp" & reportID & " d, DocDetail dd " & _
                                "Where d.DocumentID = dd.DocumentID AND " & _
                                "d.ShopID = dd.ShopID Group By dd.ProductID, d.ToInvID "
        Else
            sqlStr = "Insert INTO SummaryMaterialForRequestDocumentBatchTemp" & reportID & _
                                "(MaterialID, UnitLargeID, MaterialSmallAmount, ProductLevelID) " & _
                                "Select dd.ProductID, dd.UnitID, " & _
                                "Sum(dd.UnitSmallAmount), " & _
                                "d.ToInvID From AddRequestDocumentBatchTemp" & reportID & " d, DocDetail dd " & _
                                "Where d.DocumentID = dd.DocumentID AND " & _
                                "d.ShopID = dd.ShopID Group By dd.ProductID, dd.UnitID, d.ToInvID "
        End If
        dbUtil.sqlExecute(sqlStr, objCnn, objTrans)
        If isGroupMaterialToOneUnit Then
            sqlStr = "Select Distinct MaterialID From SummaryMaterialForRequestDocumentBatchTemp" & reportID
        Else
            sqlStr = "Select Distinct MaterialID, UnitLargeID From SummaryMaterialForRequestDocumentBatchTemp" & reportID
        End If
        dtMaterialID = dbUtil.List(sqlStr, objCnn, objTrans)
        sqlStr = "Select * From SummaryMaterialForRequestDocumentBatchTemp" & reportID & _
                " Order By ProductLevelID, MaterialID "
        Return dbUtil.List(sqlStr, objCnn, objTrans)
    End Function

    ''' <summary>
    ''' Step four: drops both scratch tables for reportID. The names are built the same way as in
    ''' the create step, so the suffix must match.
    ''' </summary>
    Public Shared Function DropTableWhenAddRequestDocumentForRefreshPrepareBatch(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                                                            ByVal objTrans As MySqlTransaction, _
                                                            ByVal reportID As String) As Integer
        Dim sqlStr As String = "Drop Table If Exists AddRequestDocumentBatchTemp" & reportID & ";"
        dbUtil.sqlExecute(sqlStr, objCnn, objTrans)
        sqlStr = "Drop Table If Exists SummaryMaterialForRequestDocumentBatchTemp" & reportID & ";"
        dbUtil.sqlExecute(sqlStr, objCnn, objTrans)
    End Function

    ''' <summary>
    ''' Lists the distinct material/unit pairs found in any document of the batch, with no filter on
    ''' document type or status.
    ''' </summary>
    Public Shared Function GetCurrentMaterialAndUnitIDFromDocumentInBatch(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                                    ByVal docBatchID As Integer, ByVal docBatchShopID As Integer) As DataTable
        Dim sqlStr As String = "Select Distinct dd.ProductID as MaterialID, dd.UnitID as UnitLargeID From Document d, DocDetail dd Where d.DocumentID = dd.DocumentID AND" & _
                               " d.ShopID = dd.ShopID AND d.DocumentBatchID = " & docBatchID & _
                               " AND  d.DocumentBatchShopID = " & docBatchShopID
        Return dbUtil.List(sqlStr, objCnn)
    End Function

    ''' <summary>
    ''' Collects materials, and optionally inventories, across an arbitrary set of documents. The
    ''' ids are loaded into a per-staff scratch table, ListOfDocument plus staffID, which is joined
    ''' and then dropped. docID and docShopID are parallel arrays read at the same index, so
    ''' docShopID must be at least as long as docID. Nothing here uses objTrans.
    ''' </summary>
    Public Shared Function GetListOfMaterialIDAndInvIDFromDocment(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                                    ByVal docID() As Integer, ByVal docShopID() As Integer, ByVal staffID As Integer, _
                                    ByVal isGetListOfInvID As Boolean, ByVal forToInvID As Boolean, _
                                    ByRef dtInvID As DataTable) As DataTable
        Dim dt As DataTable
        Dim i As Integer
        Dim valueSql As New StringBuilder
        Dim sqlStr As String = "Drop Table If Exists ListOfDocument" & staffID & ";"
        dbUtil.sqlExecute(sqlStr, objCnn)
        sqlStr = "Create Table If Not Exists ListOfDocument" & staffID & " (DocumentID int NOT NULL, DocumentShopID int NOT NULL); "
        dbUtil.sqlExecute(sqlStr, objCnn)
        ' Builds one VALUES tuple per document. For example, ids {5,7} with shops {1,1} give "(5,
        ' 1), (7, 1), ", and the Mid call below strips the trailing ", ".
        For i = 0 To docID.Length - 1
            valueSql.Append("(" & docID(i) & ", " & docShopID(i) & "), ")
        Next
        sqlStr = valueSql.ToString
        ' With an empty docID array, nothing is inserted, so the queries below return empty
        ' tables.
        If sqlStr <> "" Then
            sqlStr = "Insert INTO ListOfDocument" & staffID & "(DocumentID, DocumentShopID) VALUES" & Mid(sqlStr, 1, Len(sqlStr) - 2)
            dbUtil.sqlExecute(sqlStr, objCnn)
        End If
        ' When isGetListOfInvID is False, dtInvID is set to a new empty table rather than left
        ' untouched, so the ByRef argument is replaced on every call.
        If isGetListOfInvID Then
            If forToInvID = False Then
                sqlStr = "Select Distinct d.ProductLevelID as InvID From ListOfDocument" & staffID & " dl, Document d" & _
                   " Where dl.DocumentID = d.DocumentID AND dl.DocumentShopID = d.ShopID "
            Else
                sqlStr = "Select Distinct d.ToInvID as InvID From ListOfDocument" & staffID & " dl, Document d" & _
                                    " Where dl.DocumentID = d.DocumentID AND dl.DocumentShopID = d.ShopID "
            End If
            dtInvID = dbUtil.List(sqlStr, objCnn)
        Else
            dtInvID = New DataTable
        End If

        ' Only distinct material ids are returned; units and amounts are not part of this result.
        sqlStr = "Select Distinct dd.ProductID as MaterialID From ListOfDocument" & staffID & " d, DocDetail dd" & _
                   " Where d.DocumentID = dd.DocumentID AND d.DocumentShopID = dd.ShopID "
        dt = dbUtil.List(sqlStr, objCnn)
        sqlStr = "Drop Table If Exists ListOfDocument" & staffID & ";"
        dbUtil.sqlExecute(sqlStr, objCnn)
        Return dt
    End Function

    ''' <summary>
    ''' Lists the distinct materials used by documents of one type in the batch.
    ''' </summary>
    Public Shared Function GetListOfMaterialIDFromDocumentInBatch(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                                    ByVal docBatchID As Integer, ByVal docShopID As Integer, ByVal docType As Integer) As DataTable
        Dim sqlStr As String = "Select Distinct dd.ProductID as MaterialID From Document d, DocDetail dd Where d.DocumentID = dd.DocumentID AND" & _
                               " d.ShopID = dd.ShopID AND d.DocumentBatchID = " & docBatchID & _
                               " AND  d.DocumentBatchShopID = " & docShopID & _
                               " AND d.DocumentTypeID = " & docType
        Return dbUtil.List(sqlStr, objCnn)
    End Function

    ''' <summary>
    ''' Builds the data for creating new documents from a batch. Material totals per inventory go
    ''' into a scratch table, which then drives three lookups: inventory details, material display
    ''' units and current stock. The main return joins Materials with InventoryView and the totals.
    ''' The ByRef tables are replaced on every call, with empty tables when their flags are False.
    ''' </summary>
    Public Shared Function SummaryMaterialDocumentInBatchGroupByShopForCreateNewDocument(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                            ByVal docBatchID As Integer, ByVal docBatchShopID As Integer, ByVal summaryFromReferenceBatch As Boolean, ByVal batchInvID As Integer, _
                            ByVal docType As Integer, ByVal batchDate As String, _
                            ByVal groupByToInvID As Boolean, ByVal staffID As Integer, ByVal docTypeForUnitSetting As Integer, _
                            ByVal isGroupMaterialToOneUnit As Boolean, _
                            ByVal isGetInvDetail As Boolean, ByVal isGetMaterialDetail As Boolean, ByVal isGetCurrentStockDetail As Boolean, _
                            ByRef dtMaterial As DataTable, ByRef dtInventoryDetail As DataTable, ByRef dtCurrentStock As DataTable) As DataTable
        Dim dt As DataTable
        Dim dtAllMaterial As DataTable
        Dim str As String
        Dim addUnitWhereStr As String
        Dim addUnitSqlStr As String
        Dim addInvWhereSQL As String
        Dim sqlStr As String
        Dim startDate As Date
        Dim endDate As Date
        Dim minDate As String
        Dim maxDate As String
        Dim i As Integer
        ' The scratch suffix combines staffID with the MySQL server thread id of this connection,
        ' so two sessions of one staff build separate SummaryMaterialBatchTemp tables.
        Dim groupStaffID As String = staffID & "_" & objCnn.ServerThread
        str = "Drop Table If Exists SummaryMaterialBatchTemp" & groupStaffID & ";"
        dbUtil.sqlExecute(str, objCnn)
        str = "Create Table If Not Exists SummaryMaterialBatchTemp" & groupStaffID & " (MaterialID int NOT NULL, MaterialSmallAmount decimal(18,4), ProductLevelID int NOT NULL, UnitLargeID int NOT NULL); "
        dbUtil.sqlExecute(str, objCnn)
        str = "ALTER TABLE SummaryMaterialBatchTemp" & groupStaffID & " ADD INDEX  SummaryMaterialTemp" & _
                 groupStaffID & "Index (MaterialID);"
        dbUtil.sqlExecute(str, objCnn)
        ' groupByToInvID decides whether totals are keyed by the destination inventory or by the
        ' document's own inventory. The chosen column is stored as ProductLevelID in the scratch
        ' table.
        If groupByToInvID Then
            addInvWhereSQL = "d.ToInvID "
        Else
            addInvWhereSQL = "d.ProductLevelID "
        End If
        '//Get List of Material number
        If isGroupMaterialToOneUnit = False Then
            addUnitSqlStr = ", dd.UnitID "
            addUnitWhereStr = ", dd.UnitID "
        Else
            addUnitSqlStr = ""
            addUnitWhereStr = ", 0 "
        End If
        str = "Insert INTO SummaryMaterialBatchTemp" & groupStaffID & "(MaterialID, MaterialSmallAmount, ProductLevelID, UnitLargeID) "
        ' Without the reference flag, the batch's own documents of type docType are summed. With
        ' it, the documents come from the source batches linked through DocumentBatchLink, where
        ' the link's ReferenceBatchTypeID and the document type both equal docType.
        If summaryFromReferenceBatch = False Then
            str &= "Select dd.ProductID, Sum(dd.UnitSmallAmount), " & addInvWhereSQL & addUnitWhereStr & "From Document d, DocDetail dd" & _
                " Where d.DocumentID = dd.DocumentID AND" & _
                " d.ShopID = dd.ShopID AND  d.DocumentBatchID = " & docBatchID & " AND d.DocumentBatchShopID = " & docBatchShopID & _
                " AND  d.DocumentTypeID = " & docType & _
                " Group by dd.ProductID, " & addInvWhereSQL & addUnitSqlStr
        Else
            str &= "Select dd.ProductID, Sum(dd.UnitSmallAmount), " & addInvWhereSQL & addUnitWhereStr & "From Document d, DocDetail dd, DocumentBatchLink db" & _
                " Where db.BatchID = " & docBatchID & " AND db.BatchShopID = " & docBatchShopID & " AND " & _
                " db.ReferenceBatchTypeID = " & docType & " AND db.ReferenceFromBatchID = d.DocumentBatchID AND " & _
                " db.ReferenceFromBatchShopID = d.DocumentBatchShopID AND d.DocumentID = dd.DocumentID AND" & _
                " d.ShopID = dd.ShopID AND  d.DocumentTypeID = " & docType & _
                " Group by dd.ProductID, " & addInvWhereSQL & addUnitSqlStr
        End If
        dbUtil.sqlExecute(str, objCnn)

        '//Get Group of Inventory for find material code and name
        str = "Select Distinct ProductLevelID From SummaryMaterialBatchTemp" & groupStaffID
        dt = dbUtil.List(str, objCnn)
        sqlStr = ""
        For i = 0 To dt.Rows.Count - 1
            sqlStr &= dt.Rows(i).Item("ProductLevelID") & ", "
        Next
        If sqlStr <> "" Then
            sqlStr = Mid(sqlStr, 1, Len(sqlStr) - 2)
        Else
            sqlStr = "-1"
        End If
        ' The inventory list is handed to GetGroupOfInventoryDetail only when isGetInvDetail is
        ' set.
        If isGetInvDetail Then
            dtInventoryDetail = GetGroupOfInventoryDetail(dbUtil, objCnn, sqlStr)
        Else
            dtInventoryDetail = New DataTable
        End If

        '//Get Group of Material for find material code and name
        str = "Select Distinct MaterialID From SummaryMaterialBatchTemp" & groupStaffID
        dt = dbUtil.List(str, objCnn)
        Dim addMaterialID As String = ""
        For i = 0 To dt.Rows.Count - 1
            addMaterialID &= dt.Rows(i).Item("MaterialID") & ", "
        Next
        If addMaterialID <> "" Then
            addMaterialID = Mid(addMaterialID, 1, Len(addMaterialID) - 2)
        Else
            addMaterialID = "-1"
        End If
        ' Pairs every summed material with every summed inventory visible from batchInvID in
        ' InventoryView, then LEFT JOINs the totals. A material that was not requested for a given
        ' inventory still appears for it, with NULL MaterialSmallAmount and SummaryUnitLargeID.
        str = "Select m.*, iv.InventoryID, sm.MaterialSmallAmount, sm.UnitLargeID as SummaryUnitLargeID, sm.ProductLevelID as DestinationInvID" & _
              " From Materials m INNER JOIN InventoryView iv " & _
              " ON m.MaterialID IN (" & addMaterialID & ") AND iv.InventoryID IN (" & sqlStr & ") AND" & _
              " iv.ViewFromProductLevelID = " & batchInvID & _
              " LEFT OUTER JOIN SummaryMaterialBatchTemp" & groupStaffID & " sm " & _
              " ON sm.ProductLevelID = iv.InventoryID AND sm.MaterialID = m.MaterialID " & _
              " Order by iv.InventoryID, m.MaterialID "
        dtAllMaterial = dbUtil.List(str, objCnn)
        ' Unit choices come from the overload of GetMaterialDisplayUnit that opens and commits its
        ' own Serializable transaction on objCnn. The staffID is passed without the thread suffix.
        dtMaterial = GetMaterialDisplayUnit(dbUtil, objCnn, addMaterialID, docTypeForUnitSetting, isGroupMaterialToOneUnit, isGetMaterialDetail, _
                                            CStr(staffID))

        ' In per-unit mode, a unit row is kept only when some summary row has that material in
        ' that UnitLargeID. For example, if material 9 was requested only in unit 2, its rows for
        ' units 3 and 5 are removed.
        If isGroupMaterialToOneUnit = False Then
            For i = 0 To dtMaterial.Rows.Count - 1
                ' The loop bound is fixed when the For starts. The guard stops the loop once
                ' removals have shortened the table, and "i -= 1" re-examines the row that moved
                ' into the removed slot.
                If i >= dtMaterial.Rows.Count Then Exit For
                Dim dr() As DataRow = dtAllMaterial.Select("MaterialID = " & dtMaterial.Rows(i).Item("MaterialID") & _
                                                           " AND SummaryUnitLargeID = " & dtMaterial.Rows(i).Item("UnitLargeID"))
                If dr.Length = 0 Then
                    dtMaterial.Rows.RemoveAt(i)
                    i -= 1
                End If
            Next
        End If
        ' Current stock is summed from the latest DocumentDate of type 10 at status 2 for
        ' batchInvID up to batchDate.
        If isGetCurrentStockDetail Then
            'Find Current Stock of each Material 
            str = "Select Max(DocumentDate) as DocumentDate From Document Where DocumentTypeID = " & _
                      10 & " AND DocumentStatus = " & 2 & _
                      " AND ProductLevelID = " & batchInvID
            dt = dbUtil.List(str, objCnn)
            ' If that query yields no row, or a NULL maximum, the window instead starts five years
            ' before now.
            If dt.Rows.Count = 0 Then
                endDate = Now
                startDate = endDate.AddYears(-5)
                minDate = FormatDateForMySQL(startDate.Date)
            Else
                If IsDBNull(dt.Rows(0).Item("DocumentDate")) Then
                    startDate = Now
                    endDate = startDate.AddYears(-5)
                    minDate = FormatDateForMySQL(endDate.Date)
                Else
                    minDate = FormatDateForMySQL(CDate(dt.Rows(0).Item("DocumentDate")))
                End If
            End If
            maxDate = batchDate
            ' Stock is the sum of MovementInStock times UnitSmallAmount per material. For example,
            ' a line of 10 with movement 1 and a line of 4 with movement -1 give 6. Only status-2
            ' documents of batchInvID dated within [minDate, batchDate] count.
            str = "Select dd.ProductID as MaterialID, Sum(dt.MovementInStock * dd.UnitSmallAmount) as CurrentStock" & _
                        " From Document d, DocDetail dd, DocumentType dt" & _
                        " Where d.DocumentID = dd.DocumentID AND d.ShopID = dd.ShopID AND d.DocumentStatus = " & 2 & _
                        " AND " & _
                        " d.ProductLevelID = " & batchInvID & _
                        " AND d.DocumentTypeID = dt.DocumentTypeID AND d.ShopID = dt.ShopID AND dt.LangID = 2 AND " & _
                        " dt.ComputerID = 0 AND dd.ProductID IN (" & addMaterialID & ") AND d.DocumentDate >= " & minDate & _
                        " AND " & _
                        " d.DocumentDate <= " & maxDate & _
                        "Group by dd.ProductID "
            dtCurrentStock = dbUtil.List(str, objCnn)
        Else
            dtCurrentStock = New DataTable
        End If

        ' Both scratch names with the staff/thread suffix are dropped before returning, so a
        ' repeat call starts from a fresh table.
        str = "Drop Table If Exists SummaryMaterialBatchTemp" & groupStaffID & ";"
        dbUtil.sqlExecute(str, objCnn)
        str = "Drop Table If Exists SummaryBatchSelectMaterialUnit" & groupStaffID & ";"
        dbUtil.sqlExecute(str, objCnn)
        Return dtAllMaterial
    End Function

    ''' <summary>
    ''' Convenience overload that runs the transactional GetMaterialDisplayUnit inside a new
    ''' Serializable transaction on objCnn and commits it. Because it begins a transaction itself,
    ''' the connection cannot already have one open.
    ''' </summary>
    Public Shared Function GetMaterialDisplayUnit(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                                                  ByVal groupOfMaterialID As String, ByVal docTypeForUnitSetting As Integer, _
                                                  ByVal isGroupMaterialToOneUnit As Boolean, ByVal isGetMaterialDetail As Boolean, _
                                                  ByVal staffID As String) As DataTable
        Dim objTrans As MySqlTransaction = objCnn.BeginTransaction(IsolationLevel.Serializable)
        Dim dt As DataTable = GetMaterialDisplayUnit(dbUtil, objCnn, objTrans, groupOfMaterialID, docTypeForUnitSetting, isGroupMaterialToOneUnit, _
                                                     isGetMaterialDetail, staffID)
        objTrans.Commit()
        Return dt
    End Function

    ''' <summary>
    ''' Builds the selectable units per material in a staff-named scratch table. Materials with a
    ''' MaterialDocumentTypeUnitSetting row for docTypeForUnitSetting get the configured units, each
    ''' with its IsDefault flag. Every other material gets all non-deleted UnitRatio rows for its
    ''' small unit, with IsDefault 0. The result is then read back, optionally with material code
    ''' and name.
    ''' </summary>
    Public Shared Function GetMaterialDisplayUnit(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, _
                                                  ByVal groupOfMaterialID As String, ByVal docTypeForUnitSetting As Integer, _
                                                  ByVal isGroupMaterialToOneUnit As Boolean, ByVal isGetMaterialDetail As Boolean, _
                                                  ByVal staffID As String) As DataTable
        Dim dtMaterial As DataTable
        Dim i As Integer
        Dim lastMaterialID As Integer
        Dim sqlStr As String
        Dim addMaterialSql As String
        Dim addMaterialIDSql As String
        ' Only setting group 1 is consulted; no other group is read by this method.
        Dim settingGroupID As Integer = 1
        sqlStr = "Drop Table If Exists SummaryBatchSelectMaterialUnit" & staffID & ";"
        dbUtil.sqlExecute(sqlStr, objCnn, objTrans)
        sqlStr = "Create Table If Not Exists SummaryBatchSelectMaterialUnit" & staffID & " (MaterialID int NOT NULL, UnitSmallName varchar(50), UnitLargeName varchar(50), " & _
                " UnitSmallRatio int, UnitLargeRatio int, UnitSmallID int NOT NULL, UnitLargeID int NOT NULL,IsDefault tinyint default '0'); "
        dbUtil.sqlExecute(sqlStr, objCnn, objTrans)

        If groupOfMaterialID <> "" Then
            addMaterialSql = " AND md.MaterialID IN (" & groupOfMaterialID & ") "
        Else
            addMaterialSql = " "
        End If
        ' First pass: find which requested materials have their own unit setting for this document
        ' type. An empty groupOfMaterialID means every material.
        sqlStr = "Select Distinct md.MaterialID From MaterialDocumentTypeUnitSetting md Where " & _
                    " md.SettingGroupID = " & settingGroupID & " AND md.DocumentTypeID = " & docTypeForUnitSetting & _
                    addMaterialSql
        dtMaterial = dbUtil.List(sqlStr, objCnn, objTrans)
        addMaterialIDSql = ""
        For i = 0 To dtMaterial.Rows.Count - 1
            addMaterialIDSql &= dtMaterial.Rows(i).Item("MaterialID") & ", "
        Next

        ' The configured materials are inserted with their chosen SelectUnitLargeID. If none are
        ' configured, the list becomes "-1", so the NOT IN below excludes nothing.
        If addMaterialIDSql <> "" Then
            addMaterialIDSql = Mid(addMaterialIDSql, 1, Len(addMaterialIDSql) - 2)
            sqlStr = "Insert INTO SummaryBatchSelectMaterialUnit" & staffID & "(MaterialID, UnitSmallName, UnitLargeName, " & _
                    " UnitSmallRatio, UnitLargeRatio, UnitSmallID, UnitLargeID, IsDefault) " & _
                    " Select md.MaterialID, us.UnitSmallName, ul.UnitLargeName, ur.UnitSmallRatio, ur.UnitLargeRatio, " & _
                    " ur.UnitSmallID, ur.UnitLargeID, md.IsDefault From MaterialDocumentTypeUnitSetting md, UnitSmall us, UnitLarge ul, UnitRatio ur " & _
                    "Where md.MaterialID IN (" & addMaterialIDSql & ") AND md.SettingGroupID = " & settingGroupID & " AND " & _
                    " md.DocumentTypeID = " & docTypeForUnitSetting & " AND ul.UnitLargeID = md.SelectUnitLargeID AND " & _
                    " us.UnitSmallID = md.UnitSmallID AND ur.Deleted = 0 AND ur.UnitSmallID = us.UnitSmallID AND " & _
                    " ur.UnitLargeID = ul.UnitLargeID "
            dbUtil.sqlExecute(sqlStr, objCnn, objTrans)
        Else
            addMaterialIDSql = "-1"
        End If
        If groupOfMaterialID <> "" Then
            addMaterialSql = " AND m.MaterialID IN (" & groupOfMaterialID & ") "
        Else
            addMaterialSql = " "
        End If
        ' Second pass: every other material, narrowed to groupOfMaterialID when given, gets one
        ' row per non-deleted ratio of its small unit. A material therefore gets its rows from
        ' exactly one of the two passes.
        sqlStr = "Insert INTO SummaryBatchSelectMaterialUnit" & staffID & "(MaterialID, UnitSmallName, UnitLargeName, " & _
                    " UnitSmallRatio, UnitLargeRatio, UnitSmallID, UnitLargeID, IsDefault) " & _
                    " Select m.MaterialID, us.UnitSmallName, ul.UnitLargeName, ur.UnitSmallRatio, ur.UnitLargeRatio, " & _
                    " ur.UnitSmallID, ur.UnitLargeID, 0 From Materials m, UnitSmall us, UnitLarge ul, UnitRatio ur " & _
                    "Where m.MaterialID NOT IN (" & addMaterialIDSql & ") AND m.UnitSmallID = us.UnitSmallID AND " & _
                    " ur.Deleted = 0 AND ur.UnitSmallID = us.UnitSmallID AND ur.UnitLargeID = ul.UnitLargeID " & _
                    addMaterialSql
        dbUtil.sqlExecute(sqlStr, objCnn, objTrans)

        ' Both orderings keep the rows of one material together, with the default unit first and
        ' then the smallest UnitSmallRatio. The de-duplication below relies on that order.
        If isGetMaterialDetail = False Then
            If groupOfMaterialID <> "" Then
                addMaterialSql = "Where sm.MaterialID IN (" & groupOfMaterialID & ") "
            Else
                addMaterialSql = " "
            End If
            sqlStr = "Select * From SummaryBatchSelectMaterialUnit" & staffID & " sm " & addMaterialSql & _
                        "Order by MaterialID, IsDefault DESC, UnitSmallRatio "
        Else
            If groupOfMaterialID <> "" Then
                addMaterialSql = " AND m.MaterialID IN (" & groupOfMaterialID & ") "
            Else
                addMaterialSql = " "
            End If
            sqlStr = "Select m.MaterialCode, m.MaterialName, m.MaterialTaxType, sm.* From Materials m, SummaryBatchSelectMaterialUnit" & _
                                staffID & " sm" & _
                      " Where m.MaterialID = sm.MaterialID " & addMaterialSql & _
                         "Order by m.MaterialCode, m.MaterialName, m.MaterialID, IsDefault DESC, UnitSmallRatio "
        End If
        dtMaterial = dbUtil.List(sqlStr, objCnn, objTrans)
        ' In grouped mode, only the first row of each material survives. For example, rows (7,
        ' default), (7, ratio 12), (9, ratio 1) leave (7, default) and (9, ratio 1).
        If isGroupMaterialToOneUnit Then
            For i = 0 To dtMaterial.Rows.Count - 1
                ' The guard and "i -= 1" work as in the caller's loop: the bound was fixed at the
                ' start, and the row that shifts into the removed position is checked next.
                If i >= dtMaterial.Rows.Count Then Exit For
                If lastMaterialID = dtMaterial.Rows(i).Item("MaterialID") Then
                    dtMaterial.Rows.RemoveAt(i)
                    i -= 1
                Else
                    lastMaterialID = CInt(dtMaterial.Rows(i).Item("MaterialID"))
                End If
            Next
        End If

        ' The scratch table is dropped inside the same transaction before the rows are returned.
        sqlStr = "Drop Table If Exists SummaryBatchSelectMaterialUnit" & staffID & ";"
        dbUtil.sqlExecute(sqlStr, objCnn, objTrans)
        Return dtMaterial
    End Function

    ''' <summary>
    ''' Looks up code and name for a comma list of inventory ids. groupOfInvID is placed in IN (...)
    ''' unchanged, so it must be non-empty;
    ''' SummaryMaterialDocumentInBatchGroupByShopForCreateNewDocument passes "-1" when it has none.
    ''' </summary>
    Public Shared Function GetGroupOfInventoryDetail(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                                                      ByVal groupOfInvID As String) As DataTable
        Dim dt As DataTable
        Dim i As Integer
        Dim str As String = "Select Distinct InventoryID, InventoryCode, InventoryName From InventoryView Where InventoryID IN (" & groupOfInvID & ") " & _
                                "Order By InventoryCode, InventoryName "
        dt = dbUtil.List(str, objCnn)

        ' DBNull codes and names are replaced with empty strings in the returned table, so callers
        ' can treat them as text.
        For i = 0 To dt.Rows.Count - 1
            If IsDBNull(dt.Rows(i).Item("InventoryCode")) Then dt.Rows(i).Item("InventoryCode") = ""
            If IsDBNull(dt.Rows(i).Item("InventoryName")) Then dt.Rows(i).Item("InventoryName") = ""
        Next
        Return dt
    End Function

    ''' <summary>
    ''' Returns every detail line of the batch's documents with material code and name. Lines whose
    ''' ProductID has no Materials row are dropped by the inner join. Ordering by DocumentID, ShopID
    ''' and DocDetailID keeps each document's lines together and in line order.
    ''' </summary>
    Public Shared Function GetAllDocumentDetailInBatch(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                                            ByVal docBatchID As Integer, ByVal docBatchShopID As Integer, ByVal groupOfToInvID As String) As DataTable
        Dim addToInvSql As String
        ' A non-empty groupOfToInvID limits the lines to documents sent to those inventories.
        ' Unlike the other list filters, a single id is still written with IN.
        If groupOfToInvID <> "" Then
            addToInvSql = " AND d.ToInvID IN (" & groupOfToInvID & ") "
        Else
            addToInvSql = " "
        End If
        Dim sqlStr As String = "Select dd.*, m.MaterialCode, m.MaterialName " & _
                                "From Document d, DocDetail dd, Materials m " & _
                                "Where d.DocumentBatchID = " & docBatchID & _
                                 " AND d.DocumentBatchShopID = " & docBatchShopID & _
                                 " AND  d.DocumentID = dd.DocumentID AND d.ShopID = dd.ShopID AND dd.ProductID = m.MaterialID " & _
                                 addToInvSql & _
                                 "Order by dd.DocumentID, dd.ShopID, dd.DocDetailID "
        Return dbUtil.List(sqlStr, objCnn)
    End Function

    ''' <summary>
    ''' Links a batch to one source batch. Any existing link for the same batch and source pair is
    ''' deleted first, so repeated calls leave one row for that pair, with IsAlreadyCancel 0. The
    ''' delete and the insert are separate statements outside a transaction.
    ''' </summary>
    Public Shared Function InsertDocumentBatchLink(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                                        ByVal docBatchID As Integer, ByVal docBatchShopID As Integer, _
                                        ByVal batchTypeID As Integer, _
                                        ByVal refFromBatchID As Integer, ByVal refFromBatchShopID As Integer, _
                                        ByVal refFromBatchTypeID As Integer) As Integer
        '//Delete first if any batch reference dupplicate
        DeleteDocumentBatchLink(dbUtil, objCnn, docBatchID, docBatchShopID, refFromBatchID, refFromBatchShopID)
        Dim sqlStr As String = "Insert INTO DocumentBatchLink(BatchID, BatchShopID, BatchTypeID, IsAlreadyCancel, " & _
                                "ReferenceFromBatchID, ReferenceFromBatchShopID, ReferenceBatchTypeID) VALUES(" & _
                               docBatchID & ", " & docBatchShopID & ", " & _
                               batchTypeID & ", 0, " & _
                               refFromBatchID & ", " & refFromBatchShopID & ", " & refFromBatchTypeID & ") "
        Return dbUtil.sqlExecute(sqlStr, objCnn)
    End Function

    ''' <summary>
    ''' Deletes the links of a batch. A refFromBatchID of -1 removes every link of the batch, and
    ''' refFromBatchShopID is then ignored. Any other value removes only the link to that source
    ''' batch.
    ''' </summary>
    Public Shared Function DeleteDocumentBatchLink(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                                        ByVal docBatchID As Integer, ByVal docBatchShopID As Integer, _
                                        ByVal refFromBatchID As Integer, ByVal refFromBatchShopID As Integer) As Integer
        Dim sqlStr As String = "Delete From DocumentBatchLink Where BatchID = " & docBatchID & _
                                " AND BatchShopID = " & docBatchShopID
        If refFromBatchID <> -1 Then
            sqlStr &= " AND ReferenceFromBatchID = " & refFromBatchID & _
                        " AND ReferenceFromBatchShopID = " & refFromBatchShopID
        End If
        Return dbUtil.sqlExecute(sqlStr, objCnn)
    End Function

    ''' <summary>
    ''' Shorthand that deletes all links of the batch by passing the -1 sentinel.
    ''' </summary>
    Public Shared Function DeleteDocumentBatchLink(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                                       ByVal docBatchID As Integer, ByVal docBatchShopID As Integer) As Integer
        Return DeleteDocumentBatchLink(dbUtil, objCnn, docBatchID, docBatchShopID, -1, -1)
    End Function

    ''' <summary>
    ''' Sets IsAlreadyCancel on every link of the batch inside objTrans. SearchDocumentBatch treats
    ''' links with the value 1 as no reference.
    ''' </summary>
    Public Shared Function UpdateIsAlreadyCancelDocumentBatchLink(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                                       ByVal objTrans As MySqlTransaction, _
                                       ByVal docBatchID As Integer, ByVal docBatchShopID As Integer, _
                                       ByVal isAlreadyCancel As Integer) As Integer
        Dim sqlStr As String = "Update DocumentBatchLink Set IsAlreadyCancel = " & isAlreadyCancel & _
                                " Where BatchID = " & docBatchID & _
                                " AND BatchShopID = " & docBatchShopID
        Return dbUtil.sqlExecute(sqlStr, objCnn, objTrans)
    End Function

    ''' <summary>
    ''' docID and docShopID are matched against BatchRefID and BatchRefShopID, so this removes the
    ''' batches of batchTypeID that were created from the given one. For each such batch, its
    ''' Document and DocDetail rows are deleted, then the batch row itself, all inside objTrans.
    ''' DocumentBatchLink rows are not touched.
    ''' </summary>
    Public Shared Function DeleteDocumentBatchAndAllDocumentThatReferFromThisBatch(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                                                                    ByVal objTrans As MySqlTransaction, ByVal docID As Integer, ByVal docShopID As Integer, _
                                                                    ByVal batchTypeID As Integer) As Integer
        Dim dt, dt2 As DataTable
        Dim i, j As Integer
        Dim sqlStr As String = "Select DocumentBatchID, ShopID From DocumentBatch Where BatchRefID = " & docID & " AND BatchRefShopID = " & docShopID & _
                               " AND  BatchTypeID = " & batchTypeID
        dt = dbUtil.List(sqlStr, objCnn, objTrans)
        ' The lists of batches and documents are read before anything is deleted, so the rows
        ' being removed do not change what the loops iterate over.
        For i = 0 To dt.Rows.Count - 1
            '//Delete document and document detail
            sqlStr = "Select DocumentID, ShopID From Document Where DocumentBatchID = " & dt.Rows(i).Item("DocumentBatchID") & _
                     " AND DocumentBatchShopID = " & dt.Rows(i).Item("ShopID")
            dt2 = dbUtil.List(sqlStr, objCnn, objTrans)
            For j = 0 To dt2.Rows.Count - 1
                sqlStr = "Delete From Document Where DocumentID = " & dt2.Rows(j).Item("DocumentID") & _
                         " AND ShopID = " & dt2.Rows(j).Item("ShopID")
                dbUtil.sqlExecute(sqlStr, objCnn, objTrans)
                sqlStr = "Delete From DocDetail Where DocumentID = " & dt2.Rows(j).Item("DocumentID") & _
                         " AND ShopID = " & dt2.Rows(j).Item("ShopID")
                dbUtil.sqlExecute(sqlStr, objCnn, objTrans)
            Next
            '//Delete batch
            sqlStr = "Delete From DocumentBatch Where DocumentBatchID = " & dt.Rows(i).Item("DocumentBatchID") & _
                    " AND ShopID = " & dt.Rows(i).Item("ShopID")
            dbUtil.sqlExecute(sqlStr, objCnn, objTrans)
        Next
    End Function

    ''' <summary>
    ''' Rebuilds the stored per-shop summary of a batch. Old rows for the batch are deleted, the
    ''' document ids are gathered into SelectDocumentInBatch plus staffID, totals are inserted into
    ''' DocumentBatchSummaryMaterialByShop, and one amount column is then overwritten.
    ''' GetBatchSummaryMaterialByShop reads the result. None of it runs in a transaction.
    ''' </summary>
    Public Shared Function CreateSummaryMaterialByShopForDocumentBatch(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                                                    ByVal docBatchID As Integer, ByVal docBatchShopID As Integer, _
                                                    ByVal groupByToInvID As Boolean, ByVal summaryFromReferenceBatch As Boolean, _
                                                    ByVal refDocBatchType As String, ByVal summaryFromBatchType As Integer, _
                                                    ByVal updateUnitSmallAmountTo As Document_Data.DocumentFormType, _
                                                    ByVal staffID As Integer) As Integer
        Dim addInvWhereSQL As String
        Dim updateWhichUnitSmallAmountField As String
        Dim sqlStr As String = "Delete From DocumentBatchSummaryMaterialByShop Where BatchID = " & docBatchID & _
                                " AND BatchShopID = " & docBatchShopID
        dbUtil.sqlExecute(sqlStr, objCnn)
        sqlStr = "Drop Table If Exists SelectDocumentInBatch" & staffID & ";"
        dbUtil.sqlExecute(sqlStr, objCnn)
        sqlStr = "Create Table If Not Exists SelectDocumentInBatch" & staffID & " (DocumentID int, ShopID int, ProductLevelID int, " & _
                    "ToInvID int); "
        dbUtil.sqlExecute(sqlStr, objCnn)


        '//Get all document ID in this document batch
        sqlStr = "Insert INTO SelectDocumentInBatch" & staffID & "(DocumentID, ShopID, ProductLevelID, ToInvID) "
        ' The document set is either the batch's own documents or, with summaryFromReferenceBatch,
        ' those of source batches linked with a ReferenceBatchTypeID in refDocBatchType. That
        ' argument must then be a non-empty comma list.
        If summaryFromReferenceBatch = False Then
            sqlStr &= "Select DocumentID, ShopID, ProductLevelID, ToInvID From Document Where DocumentBatchID = " & docBatchID & _
                               " AND DocumentBatchShopID = " & docBatchShopID
        Else
            sqlStr &= "Select d.DocumentID, d.ShopID, d.ProductLevelID, d.ToInvID From Document d, DocumentBatchLink db" & _
                               " Where db.BatchID = " & docBatchID & " AND db.BatchShopID = " & docBatchShopID & _
                               " AND  db.ReferenceBatchTypeID IN (" & refDocBatchType & _
                               ") AND  db.ReferenceFromBatchID = d.DocumentBatchID AND db.ReferenceFromBatchShopID = d.DocumentBatchShopID "
        End If
        dbUtil.sqlExecute(sqlStr, objCnn)

        ' The inventory key is the destination (ToInvID) or the document's own inventory
        ' (ProductLevelID). It is stored in ToInventoryID either way.
        If groupByToInvID Then
            addInvWhereSQL = " d.ToInvID "
        Else
            addInvWhereSQL = " d.ProductLevelID "
        End If
        ' One row per inventory and material. For example, two documents to inventory 3 holding
        ' material 5 at 10 and 6 give MaterialSmallAmount 16, with the Request, Prepare, Transfer
        ' and RO columns holding their own summed values.
        sqlStr = "Insert INTO DocumentBatchSummaryMaterialByShop(BatchID, BatchShopID, ToInventoryID, " & _
                                "MaterialID, FromBatchType, MaterialSmallAmount, " & _
                                " RequestSmallAmount, PrepareSmallAmount, TransferSmallAmount, ROSmallAmount" & _
                        ") Select " & docBatchID & ", " & docBatchShopID & ", " & addInvWhereSQL & _
                                              ", dd.ProductID, " & summaryFromBatchType & ", Sum(dd.UnitSmallAmount), " & _
                                               " Sum(dd.RequestSmallAmount), Sum(dd.PrepareSmallAmount), Sum(dd.TransferSmallAmount), " & _
                                               "Sum(dd.ROSmallAmount) From SelectDocumentInBatch" & _
                                                staffID & " d, " & _
                                              "DocDetail dd Where d.DocumentID = dd.DocumentID AND " & _
                                              "d.ShopID = dd.ShopID Group By " & addInvWhereSQL & ", dd.ProductID "
        dbUtil.sqlExecute(sqlStr, objCnn)

        ' The form type picks one column to replace with MaterialSmallAmount. With
        ' TypePrepareDocument in the example above, PrepareSmallAmount becomes 16. Any other form
        ' type leaves every column as summed.
        Select Case updateUnitSmallAmountTo
            Case Document_Data.DocumentFormType.TypeRequestDocument
                updateWhichUnitSmallAmountField = "RequestSmallAmount"
            Case Document_Data.DocumentFormType.TypePrepareDocument
                updateWhichUnitSmallAmountField = "PrepareSmallAmount"
            Case Document_Data.DocumentFormType.TypeTransferDocument
                updateWhichUnitSmallAmountField = "TransferSmallAmount"
            Case Document_Data.DocumentFormType.TypeReceiveOrderDocument
                updateWhichUnitSmallAmountField = "ROSmallAmount"
            Case Else
                updateWhichUnitSmallAmountField = ""
        End Select
        If updateWhichUnitSmallAmountField <> "" Then
            sqlStr = "Update DocumentBatchSummaryMaterialByShop Set " & updateWhichUnitSmallAmountField & " = MaterialSmallAmount" & _
                    " Where BatchID = " & docBatchID & _
                    " AND BatchShopID = " & docBatchShopID
            dbUtil.sqlExecute(sqlStr, objCnn)
        End If

        sqlStr = "Drop Table If Exists SelectDocumentInBatch" & staffID & ";"
        dbUtil.sqlExecute(sqlStr, objCnn)
    End Function

    ''' <summary>
    ''' Reads the stored summary built by CreateSummaryMaterialByShopForDocumentBatch, ordered by
    ''' inventory then material.
    ''' </summary>
    Public Shared Function GetBatchSummaryMaterialByShop(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                                                     ByVal docBatchID As Integer, ByVal docBatchShopID As Integer) As DataTable
        Dim sqlStr As String = "Select * From DocumentBatchSummaryMaterialByShop Where BatchID = " & docBatchID & _
                               " AND BatchShopID = " & docBatchShopID & " Order By ToInventoryID, MaterialID "
        Return dbUtil.List(sqlStr, objCnn)
    End Function

    ''' <summary>
    ''' Lists distinct inventories, destination or source depending on isGetToInvID, across several
    ''' batches, ignoring documents at status 99. The batch id and shop arrays are parallel and must
    ''' hold at least one pair, because the VALUES list below is trimmed and inserted without an
    ''' emptiness check.
    ''' </summary>
    Public Shared Function GetInvIDFromGroupOfDocumentBatch(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                                            ByVal docBatchID() As Integer, ByVal docBatchShopID() As Integer, ByVal docTypeID As String, _
                                            ByVal isGetToInvID As Boolean, ByVal staffID As Integer) As DataTable
        Dim i As Integer
        Dim sqlStr As String = "Drop Table If Exists DocBatchDataForInv" & staffID & ";"
        dbUtil.sqlExecute(sqlStr, objCnn)
        sqlStr = "Create Table If Not Exists DocBatchDataForInv" & staffID & " (DocumentBatchID int NOT NULL, DocumentBatchShopID int NOT NULL); "
        dbUtil.sqlExecute(sqlStr, objCnn)

        sqlStr = ""
        ' Produces "(id, shop), " per batch. For example, {2,4} with {1,1} gives "(2, 1), (4, 1)"
        ' after the two-character trim.
        For i = 0 To docBatchID.Length - 1
            sqlStr &= "(" & docBatchID(i) & ", " & docBatchShopID(i) & "), "
        Next

        sqlStr = "Insert INTO DocBatchDataForInv" & staffID & _
                 "(DocumentBatchID, DocumentBatchShopID) VALUES " & _
                Mid(sqlStr, 1, Len(sqlStr) - 2)
        dbUtil.sqlExecute(sqlStr, objCnn)
        Dim addToInvIDSql As String
        If isGetToInvID Then
            addToInvIDSql = " Distinct d.ToInvID "
        Else
            addToInvIDSql = " Distinct d.ProductLevelID "
        End If
        sqlStr = "Select " & addToInvIDSql & _
                 " as InventoryID From DocBatchDataForInv" & staffID & " db, Document d" & _
                 " Where db.DocumentBatchID = d.DocumentBatchID AND db.DocumentBatchShopID = d.DocumentBatchShopID AND " & _
                    " d.DocumentStatus <> 99 "
        ' An empty docTypeID keeps documents of every type; otherwise it is a comma list.
        If docTypeID <> "" Then
            sqlStr &= " AND d.DocumentTypeID IN (" & docTypeID & ") "
        End If

        Dim dt As DataTable = dbUtil.List(sqlStr, objCnn)

        sqlStr = "Drop Table If Exists DocBatchDataForInv" & staffID & ";"
        dbUtil.sqlExecute(sqlStr, objCnn)
        Return dt
    End Function

    ''' <summary>
    ''' Returns the inventory ids configured for one request setting, in ascending id order.
    ''' </summary>
    Public Shared Function GetInventoryIDFromRequestSetting(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                                                            ByVal requestSettingID As Integer) As DataTable
        Dim sqlStr As String = "Select RequestInventoryID as InventoryID From DocumentRequestInventoryGroupSetting Where RequestSettingID = " & _
                                requestSettingID & " Order By RequestInventoryID "
        Return dbUtil.List(sqlStr, objCnn)
    End Function

    ''' <summary>
    ''' Lists active inventories (IsInv 1, Deleted 0) relative to the documents of one type in a
    ''' batch. Depending on isInvertDisplayInventory, the result is either the inventories those
    ''' documents involve or the ones they do not. The optional checkForInvID further narrows the
    ''' result to a given set.
    ''' </summary>
    Public Shared Function ListInventoryNameNotInBatch(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                                                              ByVal docBatchID As Integer, ByVal docBatchShopID As Integer, _
                                                       ByVal docType As Integer, ByVal docStatus As String, _
                                                       ByVal isSearchAtToInvID As Boolean, _
                                                       ByVal invID As String, ByVal checkForInvID As String, _
                                                       ByVal isInvertDisplayInventory As Boolean) As DataTable
        Dim i As Integer
        Dim dt As DataTable
        Dim sqlStr As String
        Dim addDocStatusSql As String
        Dim addInvIDSql As String
        Dim invIDSql As String
        ' With isSearchAtToInvID, invID filters the destination column; otherwise it filters the
        ' source column.
        If invID = "" Then
            addInvIDSql = " "
        Else
            If isSearchAtToInvID Then
                addInvIDSql = " AND d.ToInvID IN (" & invID & ") "
            Else
                addInvIDSql = " AND d.ProductLevelID IN (" & invID & ") "
            End If
        End If
        ' An empty docStatus keeps every document with status above 0; otherwise the status list
        ' is used as given.
        If docStatus = "" Then
            addDocStatusSql = " AND d.DocumentStatus > 0 "
        Else
            addDocStatusSql = " AND d.DocumentStatus IN (" & docStatus & ") "
        End If
        ' The column read back is the opposite of the one searched. Searching by destination
        ' returns the documents' source inventories, and the reverse.
        If isSearchAtToInvID Then
            invIDSql = " ProductLevelID "
        Else
            invIDSql = " ToInvID "
        End If
        sqlStr = "Select Distinct " & invIDSql & " as InvID From Document d" & _
                    " Where d.DocumentTypeID = " & docType & " AND d.DocumentBatchID = " & docBatchID & _
                    " AND d.DocumentBatchShopID = " & docBatchShopID & " " & addDocStatusSql & addInvIDSql
        dt = dbUtil.List(sqlStr, objCnn)

        ' The found ids become a comma list, or "-1" when none, so the IN and NOT IN clauses below
        ' remain valid.
        sqlStr = ""
        For i = 0 To dt.Rows.Count - 1
            sqlStr &= dt.Rows(i).Item("InvID") & ", "
        Next
        If sqlStr <> "" Then
            sqlStr = Mid(sqlStr, 1, Len(sqlStr) - 2)
        Else
            sqlStr = "-1"
        End If
        ' In inverted mode, the searched invID list is excluded as well. For example, found ids 4
        ' and 6 with invID "2" give "NOT IN (4, 6, 2)". In normal mode, only the found ids are
        ' kept.
        If isInvertDisplayInventory = False Then
            addInvIDSql = " AND ProductLevelID IN (" & sqlStr & ") "
        Else
            If invID <> "" Then sqlStr &= ", " & invID
            addInvIDSql = " AND ProductLevelID NOT IN (" & sqlStr & ") "
        End If

        If checkForInvID <> "" Then
            addInvIDSql &= " AND ProductLevelID IN (" & checkForInvID & ") "
        End If
        ' Results are ordered by ProductLevelOrder first, then by code and name.
        sqlStr = "Select ProductLevelID, ProductLevelCode, ProductLevelName From ProductLevel Where IsInv = 1 AND Deleted = 0 " & _
                addInvIDSql & _
                "Order by ProductLevelOrder, ProductLevelCode, ProductLevelName "
        Return dbUtil.List(sqlStr, objCnn)
    End Function


End Class
