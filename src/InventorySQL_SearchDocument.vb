Imports MySql.Data.MySqlClient
Imports POSMySQL.POSControl
Imports POSTypeClass
Imports pRoMiSeProgramProperty
Imports pRoMiSeUtil
Partial Friend Class InventorySQL

#Region "Purchase Document Management"

    ''' <summary>
    ''' Builds one query for documents of a single type whose status is in the caller's list, so
    ''' that a Purchase Return can be created from them. Both the type name and its header are taken
    ''' in the language langID. Vendor and template columns come from outer joins, so a document
    ''' with no vendor or template still appears, with those columns null.
    ''' </summary>
    Public Shared Function SearchPODocumentForNewRODocument(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal docType As Integer _
                                                            , ByVal dateFrom As String, ByVal dateTo As String, ByVal productLevelID As String _
                                                            , ByVal poStatus As String, ByVal langID As Integer) As DataTable
        'Search Document to create Purchase Retrun
        Dim strSQL As String
        ' strCon collects the optional date-range clauses, and strProductLevelList collects the
        ' optional product-level clause. Each is appended to the WHERE clause as a fragment
        ' starting with AND.
        Dim strCon, strProductLevelList As String

        ' A single space keeps the final string valid when neither date is given. Without it, the
        ' fragments on either side would run together.
        strCon = " "
        If (dateFrom <> "") Then
            ' dateFrom is inserted as-is, so the caller must pass it already in SQL literal form.
            ' An empty string means there is no lower bound.
            strCon = " AND DocumentDate >= " & dateFrom
        End If
        If (dateTo <> "") Then
            ' The upper bound is appended with &= so that it follows the lower bound when both are
            ' set. It is inclusive, like the lower bound.
            strCon &= " AND DocumentDate <= " & dateTo
        End If
        If (productLevelID = "") Then
            strProductLevelList = " "
        Else
            ' productLevelID is a ready-made comma-separated list placed inside IN (...). For
            ' example, "1,3" yields " AND d.ProductLevelID In (1,3) ".
            strProductLevelList = " AND d.ProductLevelID In (" & productLevelID & ") "
        End If
        ' poStatus is also a raw list for IN (...), so it cannot be empty. DocumentType rows are
        ' matched on ComputerID 0, the language and the document's own shop. This keeps each
        ' document to one type row.
        strSQL = "Select d.DocumentID, d.ShopID, dt.DocumentTypeName, dt.DocumentTypeHeader, d.DocumentYear, d.DocumentMonth, d.DocumentNumber, " _
                    & " d.DocumentDate, d.DueDate, d.ProductLevelID, pl.ProductLevelName, d.DocumentStatus, v.VendorName, v.VendorCode, d.Remark, d.InvoiceRef, " _
                    & " d.VendorID, d.VendorGroupID, d.VendorShopID, dp.TemplateCode " _
                    & "From Document d" _
                    & " JOIN DocumentType dt ON d.DocumentTypeID = dt.DocumentTypeID AND dt.ComputerID = 0 AND " _
                        & " dt.LangID = " & langID & " AND d.ShopID = dt.ShopID " _
                    & " JOIN ProductLevel pl ON d.ProductLevelID = pl.ProductLevelID " _
                    & " LEFT OUTER JOIN DocumentTemplate dp ON d.FromTemplateID = dp.TemplateID AND d.FromTemplateShopID = dp.TemplateShopID " _
                    & " LEFT OUTER JOIN Vendors v ON d.VendorID = v.VendorID" _
                    & " Where d.DocumentTypeID = " & docType _
                    & " AND d.DocumentStatus IN (" & poStatus & ") " _
                    & strProductLevelList & strCon _
                & "Order by d.DocumentDate, d.DocumentNumber "

        ' Runs the finished SELECT through dbUtil.List on the given connection and returns its
        ' DataTable unchanged.
        Return dbUtil.List(strSQL, objCnn)
    End Function

    ''' <summary>
    ''' Lists documents whose types are in docType, together with the document each one references
    ''' through DocumentIDRef/DocIDRefShopID. When adjustDocType is non-zero, it also counts, per
    ''' listed document, how many documents of that adjust type refer back to it. It counts all of
    ''' them, and separately only those with status 1.
    ''' </summary>
    Public Shared Function SearchRODocumentFromPO(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal docType As String _
                                                  , ByVal dateFrom As String, ByVal dateTo As String, ByVal status As Integer _
                                                  , ByVal productLevelID As String, ByVal langID As Integer _
                                                  , ByVal vendorGroupID As Integer, ByVal vendorShopID As Integer _
                                                  , ByVal vendorID As Integer _
                                                  , ByVal staffID As Integer, ByVal adjustDocType As Integer) As DataTable
        'Search Purchase Return Order Document
        Dim strSQL As String
        ' strSQLTemp holds each statement of the staging-table sequence in turn. strSQL keeps the
        ' main SELECT, which that sequence reuses.
        Dim strCon, strSQLTemp, strProductLevelList, strStatus, strVendor, strVendorGroup As String
        strCon = " "
        If (dateFrom <> "") Then
            ' Unlike the first search, this date column is qualified with d. This is needed
            ' because dRef also has a DocumentDate column.
            strCon = " AND d.DocumentDate >= " & dateFrom
        End If
        If (dateTo <> "") Then
            strCon &= " AND d.DocumentDate <= " & dateTo
        End If
        If (productLevelID = "") Then
            strProductLevelList = " "
        Else
            strProductLevelList = " AND d.ProductLevelID In (" & productLevelID & ") "
        End If

        ' A status of -1 means every status above zero. Any other value matches exactly; for
        ' example, 2 gives " AND d.DocumentStatus = 2 ".
        If (status = -1) Then
            strStatus = " AND d.DocumentStatus > 0 "
        Else
            strStatus = " AND d.DocumentStatus = " & status & " "
        End If

        If (vendorID = -1) Then
            strVendor = " "
        Else
            ' vendorID -1 turns the vendor filter off. Any other value tests a column of the
            ' outer-joined Vendors row, so documents without a matching vendor drop out of the
            ' result.
            strVendor = " AND v.VendorID = " & vendorID & " "
        End If
        If (vendorGroupID = -1) Then
            strVendorGroup = ""
        Else
            ' The vendor group is matched by both vendorGroupID and vendorShopID. vendorShopID is
            ' used only when vendorGroupID is not -1.
            strVendorGroup = " AND v.VendorGroupID = " & vendorGroupID & " AND v.ShopID = " & vendorShopID & " "
        End If

        ' The referenced document dRef and its type are inner joins. Documents whose reference
        ' does not resolve to an existing document and type row are therefore never listed.
        ' Templates are looked up for both the document and its reference.
        strSQL = "Select d.DocumentID, d.ShopID, dt.DocumentTypeName, dt.DocumentTypeHeader, d.DocumentYear, d.DocumentMonth, d.DocumentNumber, " _
                                & " d.DocumentDate, d.DocumentStatus, p.ProductLevelName, p.ProductLevelID, " _
                                & " d.DocumentIDRef, d.DocIDRefShopID, dRef.DocumentStatus as DocRefStatus, " _
                                & " dtRef.DocumentTypeID as RefDocumentType, dtRef.DocumentTypeName as RefDocumentTypeName, dtRef.DocumentTypeHeader as RefDocumentTypeHeader, " _
                                & " dRef.DocumentYear as RefDocumentYear, dRef.DocumentMonth as RefDocumentMonth, dRef.DocumentNumber as RefDocumentNumber, " _
                                & " d.VendorID, d.VendorShopID, d.VendorGroupID, v.VendorCode, v.VendorName, d.Remark, d.InvoiceRef, dp.TemplateCode, " _
                                & " dpRef.TemplateCode as RefTemplateCode " _
                                & "From Document d" _
                                & " JOIN DocumentType dt ON d.DocumentTypeID = dt.DocumentTypeID AND " _
                                    & " dt.ComputerID = 0 AND dt.LangID = " & langID & " AND d.ShopID = dt.ShopID" _
                                & " JOIN ProductLevel p ON d.ProductLevelID = p.ProductLevelID " _
                                & " JOIN Document dRef ON d.DocumentIDRef = dRef.DocumentID AND d.DocIDRefShopID = dRef.ShopID " _
                                & " JOIN DocumentType dtRef ON dRef.DocumentTypeID = dtRef.DocumentTypeID " _
                                    & "AND dRef.ShopID = dtRef.ShopID AND  dtRef.LangID = " & langID & " AND dtRef.ComputerID = 0" _
                                & " LEFT OUTER JOIN Vendors v ON d.VendorID = v.VendorID " _
                                & " LEFT OUTER JOIN DocumentTemplate dp ON d.FromTemplateID = dp.TemplateID AND d.FromTemplateShopID = dp.TemplateShopID " _
                                & " LEFT OUTER JOIN DocumentTemplate dpRef ON dRef.FromTemplateID = dpRef.TemplateID AND dRef.FromTemplateShopID = dpRef.TemplateShopID " _
                                & "Where d.DocumentTypeID IN (" & docType & ") " _
                                & strStatus & strCon & strProductLevelList & strVendor & strVendorGroup
        ' adjustDocType 0 is the plain-list case. ORDER BY is appended only here, because the
        ' other branch embeds strSQL inside an INSERT ... SELECT and sorts later.
        If adjustDocType = 0 Then
            strSQL &= "Order by d.DocumentDate, p.ProductLevelName, d.DocumentNumber "
            Return dbUtil.List(strSQL, objCnn)
        Else
            'Select Only PO Docment that Haven't Adjust Document Yet.
            strSQLTemp = "Drop Table If Exists ResultJALLABEXDoc" & staffID & ";"
            ' Every staging table name ends with staffID; for example, staff 7 uses
            ' ResultJALLABEXDoc7. This keeps one staff member's run from overwriting another's.
            ' Each table is dropped first so that no rows from an earlier run are carried over.
            dbUtil.sqlExecute(strSQLTemp, objCnn)
            ' The column order here must match the SELECT list of strSQL, because the INSERT below
            ' maps columns by position through its explicit column list.
            strSQLTemp = "Create Table If Not Exists ResultJALLABEXDoc" & staffID & " (DocumentID int NOT NULL ," _
                        & "ShopID int NOT NULL, DocumentTypeName varchar(100), DocumentTypeHeader varchar(20), " _
                        & " DocumentYear int NOT NULL, DocumentMonth tinyint NOT NULL, DocumentNumber int NOt NULL, " _
                        & " DocumentDate datetime, DocumentStatus tinyint NOT NULL, ProductLevelName varchar(100), ProductLevelID int NOT NULL, " _
                        & " DocumentIDRef int, DocIDRefShopID int, DocRefStatus int NOT NULL, RefDocumentType int, RefDocumentTypeName varchar(100), " _
                        & " RefDocumentTypeHeader varchar(20),  RefDocumentYear int NOT NULL, RefDocumentMonth tinyint NOT NULL, " _
                        & " RefDocumentNumber int NOT NULL, VendorID int, VendorShopID int, VendorGroupID int,  VendorCode varchar(20), VendorName varchar(100), " _
                        & "Remark varchar(500), InvoiceRef varchar(50),  TemplateCode varchar(50) NULL, RefTemplateCode varchar(50) NULL); "
            dbUtil.sqlExecute(strSQLTemp, objCnn)
            ' Appending strSQL directly after the column list turns the main search into an INSERT
            ' ... SELECT. This stores every matching document and its reference in the staging
            ' table.
            strSQLTemp = "Insert INTO ResultJALLABEXDoc" & staffID & "(DocumentID, ShopID, DocumentTypeName, DocumentTypeHeader, " _
                    & "DocumentYear, DocumentMonth, DocumentNumber, DocumentDate, DocumentStatus, ProductLevelName, ProductLevelID, " _
                    & "DocumentIDRef, DocIDRefShopID, DocRefStatus, RefDocumentType, RefDocumentTypeName, RefDocumentTypeHeader, " _
                    & "RefDocumentYear, RefDocumentMonth, RefDocumentNumber, " _
                    & "VendorID, VendorShopID, VendorGroupID, VendorCode, VendorName, Remark, InvoiceRef, TemplateCode, RefTemplateCode) " _
                    & strSQL
            dbUtil.sqlExecute(strSQLTemp, objCnn)
            strSQLTemp = "Drop Table If Exists AdjustForJALLABEXDoc" & staffID & ";"
            dbUtil.sqlExecute(strSQLTemp, objCnn)
            ' This table pairs each listed document with every adjust document that refers to it,
            ' and keeps the adjust document's status.
            strSQLTemp = "Create Table If Not Exists AdjustForJALLABEXDoc" & staffID & " (DocumentID int NOT NULL ," _
                        & "ShopID int NOT NULL, AdjustDocumentID int NOT NULL, " _
                        & " AdjustShopID int NOT NULL, AdjustDocumentStatus tinyint NOT NULL); "
            dbUtil.sqlExecute(strSQLTemp, objCnn)
            ' Joins Document to the staged results on the reference ID and shop, and keeps only
            ' adjust documents of type adjustDocType. A listed document with three adjust
            ' documents gives three rows here; one with none gives no rows.
            strSQLTemp = "Insert INTO AdjustForJALLABEXDoc" & staffID & "(DocumentID, ShopID, AdjustDocumentID, " _
                & " AdjustShopID, AdjustDocumentStatus) " _
                & "Select rdro.DocumentID, rdro.ShopID, d.DocumentID, d.ShopID, d.DocumentStatus " _
                & "From Document d, ResultJALLABEXDoc" & staffID & " rdro " _
                & "Where d.DocumentIDRef = rdro.DocumentID " _
                    & "AND d.DocIDRefShopID = rdro.ShopID AND  d.DocumentTypeID = " & adjustDocType
            dbUtil.sqlExecute(strSQLTemp, objCnn)
            strSQLTemp = "Drop Table If Exists NoAllAdjustForJALLABEXDoc" & staffID & ";"
            dbUtil.sqlExecute(strSQLTemp, objCnn)
            ' This table holds one row per listed document that has at least one adjust document,
            ' with the total count.
            strSQLTemp = "Create Table If Not Exists NoAllAdjustForJALLABEXDoc" & staffID & " (DocumentID int NOT NULL ," _
                        & "ShopID int NOT NULL, AllAdjustDoc int NOT NULL); "
            dbUtil.sqlExecute(strSQLTemp, objCnn)
            ' Counts the adjust rows per document and shop. For example, three adjust documents
            ' for document 10 at shop 1 give AllAdjustDoc = 3.
            strSQLTemp = "Insert INTO NoAllAdjustForJALLABEXDoc" & staffID & "(DocumentID, ShopID, AllAdjustDoc) " _
                    & "Select DocumentID, ShopID, Count(*) " _
                    & "From AdjustForJALLABEXDoc" & staffID & " " _
                    & "Group by DocumentID, ShopID "
            dbUtil.sqlExecute(strSQLTemp, objCnn)
            strSQLTemp = "Drop Table If Exists NoWorkingAdjustForJALLABEXDoc" & staffID & ";"
            dbUtil.sqlExecute(strSQLTemp, objCnn)
            ' This table holds the same kind of count, restricted to adjust documents with status
            ' 1.
            strSQLTemp = "Create Table If Not Exists NoWorkingAdjustForJALLABEXDoc" & staffID & " (DocumentID int NOT NULL ," _
                        & "ShopID int NOT NULL, WorkingAdjustDoc int NOT NULL); "
            dbUtil.sqlExecute(strSQLTemp, objCnn)
            ' If two of those three adjust documents have status 1, WorkingAdjustDoc = 2. A
            ' document whose adjust documents all have other statuses gets no row here.
            strSQLTemp = "Insert INTO NoWorkingAdjustForJALLABEXDoc" & staffID & "(DocumentID, ShopID, WorkingAdjustDoc) " _
                    & "Select DocumentID, ShopID, Count(*) " _
                    & "From AdjustForJALLABEXDoc" & staffID & " " _
                    & "Where AdjustDocumentStatus = " & 1 & " " _
                    & "Group by DocumentID, ShopID "
            dbUtil.sqlExecute(strSQLTemp, objCnn)
            ' Both count tables are outer-joined. A listed document with no adjust documents, or
            ' none with status 1, is still returned, with AllAdjustDoc or WorkingAdjustDoc null
            ' rather than zero.
            strSQLTemp = "Select rdro.*, na.AllAdjustDoc, wa.WorkingAdjustDoc " _
                        & "From ResultJALLABEXDoc" & staffID & " rdro " _
                        & "LEFT OUTER JOIN NoAllAdjustForJALLABEXDoc" & staffID & " na " _
                            & "ON rdro.DocumentID = na.DocumentID AND rdro.ShopID = na.ShopID " _
                        & "LEFT OUTER JOIN NoWorkingAdjustForJALLABEXDoc" & staffID & " wa " _
                            & "ON rdro.DocumentID = wa.DocumentID AND rdro.ShopID = wa.ShopID " _
                        & "Order by rdro.DocumentDate, rdro.ShopID, rdro.DocumentNumber"

            ' The DataTable is stored in the function's return variable before the cleanup runs,
            ' so the result is already read when the staging tables are dropped.
            SearchRODocumentFromPO = dbUtil.List(strSQLTemp, objCnn)
            ' All four staging tables are dropped after the read, so nothing named for this
            ' staffID stays in the database after a run that completes.
            strSQLTemp = "Drop Table If Exists ResultJALLABEXDoc" & staffID & ";"
            dbUtil.sqlExecute(strSQLTemp, objCnn)
            strSQLTemp = "Drop Table If Exists AdjustForJALLABEXDoc" & staffID & ";"
            dbUtil.sqlExecute(strSQLTemp, objCnn)
            strSQLTemp = "Drop Table If Exists NoAllAdjustForJALLABEXDoc" & staffID & ";"
            dbUtil.sqlExecute(strSQLTemp, objCnn)
            strSQLTemp = "Drop Table If Exists NoWorkingAdjustForJALLABEXDoc" & staffID & ";"
            dbUtil.sqlExecute(strSQLTemp, objCnn)
            Return SearchRODocumentFromPO
        End If
    End Function

#End Region

#Region "Transfer Or Request Document Management"

    ''' <summary>
    ''' Searches transfer, request and similar documents by type, status, date or due date,
    ''' destination inventory, product level and batch. One of three SQL shapes is chosen depending
    ''' on whether reference-document columns are wanted and whether the reference must be of given
    ''' types.
    ''' </summary>
    Public Shared Function SearchTransferOrRequestDocument(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection _
                                            , ByVal docForm As Document_Data.DocumentFormType, ByVal docType As String, ByVal dateFrom As String _
                                            , ByVal dateTo As String, ByVal status As Integer _
                                            , ByVal productLevelID As String, ByVal toInvID As String, ByVal langID As Integer _
                                            , ByVal isForDeliveryDate As Boolean, ByVal isIncludeNoDeliveryDate As Boolean _
                                            , ByVal isIncludeRefDocNumber As Boolean, ByVal searchFromRefDocType As String _
                                            , ByVal batchID As Integer, ByVal batchShopID As Integer) As DataTable
        ' The result columns differ between branches. The reference-number variants add
        ' DocRefStatus, RefDocumentType and related columns that the plain variant does not
        ' return.
        Dim strSQL As String
        Dim strCon, strProductLevelList, strToInv, strStatus, strReceiver, strBatch As String
        ' When isForDeliveryDate is false, the filter is on DocumentDate with inclusive bounds,
        ' the same as in the other searches.
        If Not isForDeliveryDate Then
            strCon = " "
            If (dateFrom <> "") Then
                strCon = " AND d.DocumentDate >= " & dateFrom
            End If
            If (dateTo <> "") Then
                strCon &= " AND d.DocumentDate <= " & dateTo
            End If
        Else
            ' In due-date mode the clauses are built without a leading AND, so they can be wrapped
            ' in parentheses together before being attached.
            strCon = ""
            If (dateFrom <> "") Then
                strCon = " d.DueDate >= " & dateFrom
            End If
            If (dateTo <> "") Then
                If strCon <> "" Then strCon &= " AND "
                ' The due-date upper bound is exclusive, unlike the DocumentDate bound above. For
                ' example, dateFrom X and dateTo Y select X <= DueDate < Y.
                strCon &= " d.DueDate < " & dateTo
            End If
            If strCon <> "" Then
                If isIncludeNoDeliveryDate Then
                    ' With isIncludeNoDeliveryDate set, documents that have no due date are added
                    ' to the range. For example, both bounds give " AND (( d.DueDate >= X AND
                    ' d.DueDate < Y) OR (d.DueDate IS NULL)) ".
                    strCon = " AND ((" & strCon & ") OR (d.DueDate IS NULL)) "
                Else
                    strCon = " AND " & strCon & " "
                End If
            Else
                ' If no due-date bounds are given, the filter is dropped entirely, whatever
                ' isIncludeNoDeliveryDate says. Documents with null due dates are then included
                ' anyway.
                strCon = " "
            End If
        End If

        If (productLevelID = "") Then
            strProductLevelList = " "
        Else
            strProductLevelList = " AND d.ProductLevelID In (" & productLevelID & ") "
        End If

        If (toInvID = "") Then
            strToInv = " "
        Else
            ' toInvID is a raw comma-separated list of destination inventories. An empty string
            ' means any destination.
            strToInv = " AND d.ToInvID IN (" & toInvID & ") "
        End If

        If (status = -1) Then
            strStatus = " AND d.DocumentStatus > 0 "
        Else
            strStatus = " AND d.DocumentStatus = " & status & " "
        End If
        If batchID <> -1 Then
            ' batchID -1 means any batch. Otherwise both the batch ID and the batch shop must
            ' match.
            strBatch = " AND d.DocumentBatchID = " & batchID & " AND d.DocumentBatchShopID = " & batchShopID & " "
        Else
            strBatch = " "
        End If
        ' For Request and Return forms, status 2 and status 3 are both answered from documents
        ' stored with status 2. ReceiveBy then tells them apart: status 2 selects documents with
        ' ReceiveBy = 0, and status 3 rewrites strStatus to status 2 and selects documents with
        ' ReceiveBy <> 0.
        Select Case docForm
            Case Document_Data.DocumentFormType.RequestType, Document_Data.DocumentFormType.ReturnType
                Select Case status
                    Case 2
                        strReceiver = " AND d.ReceiveBy = 0 "
                    Case 3
                        strStatus = " AND d.DocumentStatus = " & 2 & " "
                        strReceiver = " AND d.ReceiveBy <> 0 "
                    Case Else
                        strReceiver = ""
                End Select
            Case Else
                strReceiver = ""
        End Select
        ' Filtering by reference type needs the reference join, so a non-empty
        ' searchFromRefDocType forces the reference variant whatever the caller passed.
        If searchFromRefDocType <> "" Then
            isIncludeRefDocNumber = True
        End If
        If Not isIncludeRefDocNumber Then
            ' Plain variant with no reference columns. The destination inventory name comes from
            ' InventoryView for the document's own product level, and is null when there is no
            ' match.
            strSQL = "Select d.DocumentID, d.ShopID, dt.DocumentTypeName, dt.DocumentTypeHeader, d.DocumentYear, d.DocumentMonth, " _
                     & " d.DocumentNumber, d.Remark, d.DueDate, d.InvoiceRef, d.DocumentIDRef, d.DocIDRefShopID,  d.DocumentDate, " _
                     & "d.DocumentStatus, p.ProductLevelName as ProductLevelName,  inv.InventoryName as ToInventoryName, " _
                     & "ReceiveBy, d.DocumentTypeID, d.ProductLevelID, d.ToInvID,  d.VendorID, d.VendorGroupID, d.VendorShopID, " _
                     & "dp.TemplateCode " _
                     & "From Document d " _
                     & "JOIN DocumentType dt ON d.DocumentTypeID = dt.DocumentTypeID " _
                         & "AND  dt.ComputerID = 0 AND dt.LangID = " & langID & " AND d.ShopID = dt.ShopID " _
                     & "JOIN ProductLevel p ON d.ProductLevelID = p.ProductLevelID  " _
                     & "LEFT OUTER JOIN InventoryView inv ON d.ToInvID = inv.InventoryID " _
                        & "AND d.ProductLevelID = inv.ViewFromProductLevelID  " _
                     & "LEFT OUTER JOIN DocumentTemplate dp ON d.FromTemplateID = dp.TemplateID " _
                        & "AND d.FromTemplateShopID = dp.TemplateShopID " _
                     & "Where d.DocumentTypeID IN (" & docType & ") " _
                     & strStatus & strCon & strToInv & strProductLevelList & strReceiver & strBatch _
                     & "Order by DocumentDate, ProductLevelName, DocumentNumber, ToInventoryName "
        Else
            ' Without a reference-type filter, two SELECTs are combined with UNION. The first
            ' covers documents that have a reference (DocumentIDRef <> 0) and outer-joins it. The
            ' second covers documents without one and fills the reference columns with 0 or ''.
            ' Both halves must keep the same column count and order.
            If searchFromRefDocType = "" Then
                strSQL = "Select d.DocumentID, d.ShopID, dt.DocumentTypeName, dt.DocumentTypeHeader, d.DocumentYear, d.DocumentMonth, " _
                    & " d.DocumentNumber, d2.DocumentStatus as DocRefStatus, d2.DocumentTypeID as RefDocumentType, " _
                    & " dt2.DocumentTypeName as RefDocumentTypeName, dt2.DocumentTypeHeader as RefDocumentTypeHeader, " _
                    & " d2.DocumentYear as RefDocumentYear, d2.DocumentMonth as RefDocumentMonth, " _
                    & " d2.DocumentNumber as RefDocumentNumber, d.Remark, d.InvoiceRef, " _
                    & " d.DocumentDate, d.DocumentStatus, p.ProductLevelName as ProductLevelName, " _
                    & " inv.InventoryName as ToInventoryName, d.ReceiveBy, d.DocumentTypeID, d.ProductLevelID, d.ToInvID, " _
                    & " d.DocumentIDRef, d.DocIDRefShopID, d.DueDate, d.VendorID, d.VendorGroupID, d.VendorShopID, " _
                    & " dp.TemplateCode, dpRef.TemplateCode as RefTemplateCode " _
                    & "From Document d" _
                    & " JOIN DocumentType dt ON d.DocumentTypeID = dt.DocumentTypeID AND " _
                         & " dt.ComputerID = 0 AND dt.LangID = " & langID & " AND d.ShopID = dt.ShopID " _
                    & " JOIN ProductLevel p ON d.ProductLevelID = p.ProductLevelID " _
                    & " LEFT OUTER JOIN Document d2 ON d.DocumentIDRef = d2.DocumentID AND d.DocIDRefShopID = d2.ShopID " _
                    & " LEFT OUTER JOIN DocumentType dt2 ON d2.DocumentTypeID = dt2.DocumentTypeID AND " _
                        & " dt2.ComputerID = 0 AND dt2.ShopID = d2.ShopID AND dt2.LangID = " & langID & " " _
                    & " LEFT OUTER JOIN InventoryView inv ON d.ToInvID = inv.InventoryID " _
                        & "AND d.ProductLevelID = inv.ViewFromProductLevelID " _
                    & " LEFT OUTER JOIN DocumentTemplate dp ON d.FromTemplateID = dp.TemplateID AND d.FromTemplateShopID = dp.TemplateShopID " _
                    & " LEFT OUTER JOIN DocumentTemplate dpRef ON d2.FromTemplateID = dpRef.TemplateID AND d2.FromTemplateShopID = dpRef.TemplateShopID" _
                    & " Where d.DocumentTypeID IN (" & docType & ") AND d.DocumentIDRef <> 0 " _
                    & strStatus & strCon & strToInv & strProductLevelList & strReceiver & strBatch _
                & " UNION Select d.DocumentID, d.ShopID, dt.DocumentTypeName, dt.DocumentTypeHeader, d.DocumentYear, d.DocumentMonth, " _
                    & " d.DocumentNumber, 0 as DocRefStatus, 0 as RefDocumentType, '' as RefDocumentTypeName, " _
                    & " '' as RefDocumentTypeHeader, 0 as RefDocumentYear, 0 as RefDocumentMonth, 0 as RefDocumentNumber, d.Remark, d.InvoiceRef, " _
                    & " d.DocumentDate, d.DocumentStatus, p.ProductLevelName as ProductLevelName, " _
                    & " inv.InventoryName as ToInventoryName, d.ReceiveBy, d.DocumentTypeID, d.ProductLevelID, d.ToInvID, " _
                    & " d.DocumentIDRef, d.DocIDRefShopID, d.DueDate, " _
                    & " d.VendorID, d.VendorGroupID, d.VendorShopID, dp.TemplateCode, '' as RefTemplateCode" _
                    & " From Document d" _
                    & " JOIN DocumentType dt ON d.DocumentTypeID = dt.DocumentTypeID AND " _
                         & " dt.ComputerID = 0 AND dt.LangID = " & langID & " AND d.ShopID = dt.ShopID " _
                    & " JOIN ProductLevel p ON d.ProductLevelID = p.ProductLevelID " _
                    & " LEFT OUTER JOIN InventoryView inv ON d.ToInvID = inv.InventoryID " _
                         & "AND d.ProductLevelID = inv.ViewFromProductLevelID " _
                    & " LEFT OUTER JOIN DocumentTemplate dp ON d.FromTemplateID = dp.TemplateID AND d.FromTemplateShopID = dp.TemplateShopID" _
                    & " Where d.DocumentTypeID IN (" & docType & ") AND d.DocumentIDRef = 0 " _
                    & strStatus & strCon & strToInv & strProductLevelList & strReceiver & strBatch _
                    & "Order by DocumentDate, ProductLevelName, DocumentNumber, ToInventoryName "
            Else
                ' With a reference-type filter, the referenced document is an inner join limited
                ' to the types in searchFromRefDocType. Only documents whose reference exists and
                ' has one of those types are returned. Documents with no reference are never
                ' returned in this case.
                strSQL = "Select d.DocumentID, d.ShopID, dt.DocumentTypeName, dt.DocumentTypeHeader, d.DocumentYear, d.DocumentMonth, " _
                     & " d.DocumentNumber, d2.DocumentStatus as DocRefStatus, " _
                     & " dt2.DocumentTypeName as RefDocumentTypeName, d2.DocumentTypeID as RefDocumentType, dt2.DocumentTypeHeader as RefDocumentTypeHeader, " _
                     & " d2.DocumentYear as RefDocumentYear, d2.DocumentMonth as RefDocumentMonth, " _
                     & " d2.DocumentNumber as RefDocumentNumber, d.Remark, d.InvoiceRef, " _
                     & " d.DocumentDate, d.DocumentStatus, p.ProductLevelName as ProductLevelName,  " _
                     & "inv.InventoryName as ToInventoryName, d.ReceiveBy, d.DocumentTypeID, " _
                     & "d.ProductLevelID, d.ToInvID,  d.DocumentIDRef, d.DocIDRefShopID, d.DueDate,  " _
                     & "d.VendorID, d.VendorGroupID, d.VendorShopID, dp.TemplateCode, dpRef.TemplateCode as RefTemplateCode " _
                     & "From Document d JOIN DocumentType dt ON d.DocumentTypeID = dt.DocumentTypeID AND " _
                         & " dt.ComputerID = 0 AND dt.LangID = " & langID & " AND d.ShopID = dt.ShopID  JOIN ProductLevel p " _
                     & "ON d.ProductLevelID = p.ProductLevelID  " _
                     & "JOIN Document d2 ON d.DocumentIDRef = d2.DocumentID AND d.DocIDRefShopID = d2.ShopID AND " _
                     & " d2.DocumentTypeID IN (" & searchFromRefDocType & ") " _
                     & " JOIN DocumentType dt2 ON d2.DocumentTypeID = dt2.DocumentTypeID AND " _
                        & " dt2.ComputerID = 0 AND dt2.ShopID = d2.ShopID AND dt2.LangID = " & langID & " " _
                     & " LEFT OUTER JOIN InventoryView inv ON d.ToInvID = inv.InventoryID " _
                        & "AND d.ProductLevelID = inv.ViewFromProductLevelID " _
                    & " LEFT OUTER JOIN DocumentTemplate dp ON d.FromTemplateID = dp.TemplateID AND d.FromTemplateShopID = dp.TemplateShopID " _
                    & " LEFT OUTER JOIN DocumentTemplate dpRef ON d2.FromTemplateID = dpRef.TemplateID AND d2.FromTemplateShopID = dpRef.TemplateShopID" _
                    & " Where d.DocumentTypeID IN (" & docType & ") AND d.DocumentIDRef <> 0 " _
                    & strStatus & strCon & strToInv & strProductLevelList & strReceiver & strBatch _
                    & "Order by DocumentDate, ProductLevelName, DocumentNumber, ToInventoryName "
            End If
        End If
        ' Every branch ends with its own ORDER BY on output column names. In the UNION case this
        ' sorts the combined rows.
        Return dbUtil.List(strSQL, objCnn)
    End Function

#End Region

#Region "Add&Reduce &Prefinished Document Management"

    ''' <summary>
    ''' Lists add, reduce or prefinish documents of the given types. The filters are inclusive
    ''' DocumentDate bounds, status (-1 for any status above zero), product levels and an optional
    ''' batch. The query joins each document's type name, product level name and template code.
    ''' </summary>
    Public Shared Function SearchAddReduceOrPrefinishDocument(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal docType As String, ByVal dateFrom As String, ByVal dateTo As String, ByVal status As Integer, ByVal productLevelID As String, ByVal langID As Integer _
                                                , ByVal batchID As Integer, ByVal batchShopID As Integer) As DataTable

        'Search Add Reduce or Prefinished Document.
        Dim strSQL As String
        ' The fragments follow the same convention as the other searches: each starts with AND, or
        ' is blank when its filter is not used, so they can be concatenated in any order.
        Dim strCon, strProductLevelList, strStatus, strBatch As String

        strCon = " "
        If (dateFrom <> "") Then
            strCon = " AND d.DocumentDate >= " & dateFrom
        End If
        If (dateTo <> "") Then
            strCon &= " AND d.DocumentDate <= " & dateTo
        End If
        If (productLevelID = "") Then
            strProductLevelList = " "
        Else
            strProductLevelList = " AND d.ProductLevelID In (" & productLevelID & ") "
        End If
        If (status = -1) Then
            strStatus = " AND d.DocumentStatus > 0 "
        Else
            strStatus = " AND d.DocumentStatus = " & status & " "
        End If
        ' Both the batch ID and the batch shop must match. batchShopID is ignored when batchID is
        ' -1.
        If batchID <> -1 Then
            strBatch = " AND d.DocumentBatchID = " & batchID & " AND d.DocumentBatchShopID = " & batchShopID & " "
        Else
            strBatch = " "
        End If
        ' The document type is matched in language langID at the document's own shop with
        ' ComputerID 0. The template is outer-joined, so documents that were not created from a
        ' template still appear.
        strSQL = "Select d.DocumentID, d.ShopID, dt.DocumentTypeName, dt.DocumentTypeHeader, d.DocumentYear, d.DocumentMonth, " _
            & " d.DocumentNumber, d.Remark, d.DueDate, d.InvoiceRef, d.DocumentIDRef, d.DocIDRefShopID,  d.DocumentDate," _
            & " d.DocumentStatus, d.ReceiveBy, p.ProductLevelName as ProductLevelName, " _
            & " d.DocumentTypeID, d.ProductLevelID, d.VendorID, d.VendorGroupID, d.VendorShopID, dp.TemplateCode" _
            & " From Document d" _
            & " JOIN DocumentType dt ON d.DocumentTypeID = dt.DocumentTypeID AND " _
                 & " dt.ComputerID = 0 AND dt.LangID = " & langID & " AND d.ShopID = dt.ShopID" _
            & " JOIN ProductLevel p ON d.ProductLevelID = p.ProductLevelID " _
            & " LEFT OUTER JOIN DocumentTemplate dp ON d.FromTemplateID = dp.TemplateID AND d.FromTemplateShopID = dp.TemplateShopID" _
            & " Where d.DocumentTypeID IN (" & docType & ") " _
            & strStatus & strCon & strProductLevelList & strBatch _
            & "Order by d.DocumentDate, p.ProductLevelName, d.DocumentNumber "

        ' Runs the query through dbUtil.List and returns its DataTable. This search creates no
        ' staging tables, so there is no cleanup to do.
        Return dbUtil.List(strSQL, objCnn)
    End Function
#End Region

End Class
