Imports POSMySQL
Imports MySql.Data.MySqlClient

Partial Friend Class InventorySQL
    ''' <summary>
    ''' Builds and runs a search over documents whose type is in roDocType and returns them as one
    ''' DataTable. Each vendor, status, date and product-level argument adds one WHERE fragment.
    ''' When adjustDoctype is non-zero, each row also gets counts of the documents of that type that
    ''' point back to it.
    ''' </summary>
    Public Shared Function SearchRODocumentFromDirect(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, _
                                       ByVal objCnn As MySqlConnection, _
                                       ByVal dateFrom As String, _
                                       ByVal dateTo As String, _
                                       ByVal status As Integer, _
                                       ByVal roDocType As Integer, _
                                       ByVal productLevelID As String, _
                                       ByVal vendorID As Integer, _
                                       ByVal vendorGroupID As Integer, _
                                       ByVal vendorGroupShopID As Integer, _
                                       ByVal langID As Integer, _
                                       ByVal staffID As Integer, _
                                       ByVal adjustDoctype As Integer) As DataTable
        Dim hasComeFromDoc As Boolean
        ' Decides whether the Ref* columns are read from the referenced document through extra
        ' joins or filled with constant placeholders. The lookup uses roDocType as a single
        ' integer, so it checks one document type only.
        hasComeFromDoc = DocumentHasComeFromDocument(dbUtil, objCnn, roDocType)
        Dim dtData As DataTable
        ' dateFrom and dateTo are pasted into the SQL unchanged, so the caller must pass them as
        ' ready-made SQL date expressions. An empty string drops that bound, and both bounds are
        ' inclusive. Each filter string starts with " AND " so the pieces can be chained after the
        ' fixed WHERE condition.
        Dim dateStr As String = " "
        If dateFrom <> "" Then dateStr = " AND d.DocumentDate >= " & dateFrom
        If dateTo <> "" Then dateStr &= " AND d.DocumentDate <= " & dateTo

        Dim vendorIDStr As String
        Dim statusStr As String
        Dim vendorGroupIDStr As String
        Dim productLevelIDStr As String
        Dim refTempStr As String
        ' productLevelID is a comma-separated list that goes straight into IN (...). For example,
        ' "3,5" gives " AND d.ProductLevelID In (3,5) ".
        If productLevelID = "" Then
            productLevelIDStr = " "
        Else
            productLevelIDStr = " AND d.ProductLevelID In (" & productLevelID & ") "
        End If

        Dim fromTable As String

        ' -1 means any status above zero, so status-0 documents are always left out. Any other
        ' value must match exactly, so status 2 gives " AND d.DocumentStatus = 2 ".
        If status = -1 Then
            statusStr = " AND d.DocumentStatus > 0 "
        Else
            statusStr = " AND d.DocumentStatus = " & status & " "
        End If

        ' -1 disables the vendor filter. The fragment refers to the alias v, so it is only
        ' appended in the branch that joins Vendors.
        If vendorID = -1 Then
            vendorIDStr = " "
        Else
            vendorIDStr = " AND v.VendorID = " & vendorID & " "
        End If

        ' The group filter also pins the vendor's ShopID to vendorGroupShopID, so a group ID only
        ' matches together with its shop.
        If vendorGroupID = -1 Then
            vendorGroupIDStr = " "
        Else
            vendorGroupIDStr = " AND v.VendorGroupID = " & vendorGroupID & " AND v.ShopID = " & vendorGroupShopID & " "
        End If

        ' The three left joins fetch the referenced document, its type name in langID and its
        ' template. Because they are outer joins, a document with no matching reference still
        ' appears, with NULL Ref* values.
        If hasComeFromDoc Then
            refTempStr = ", dRef.DocumentStatus as RefDocumentStatus, dtRef.DocumentTypeID as RefDocumentType, " & _
                                " dtRef.DocumentTypeName as RefDocumentTypeName, dtRef.DocumentTypeHeader as RefDocumentTypeHeader, " & _
                                " dRef.DocumentYear as RefDocumentYear, dRef.DocumentMonth as RefDocumentMonth, dRef.DocumentNumber as RefDocumentNumber, " & _
                                " dpRef.TemplateCode as RefTemplateCode "
            fromTable = " LEFT OUTER JOIN Document dRef ON d.DocumentIDRef = dRef.DocumentID AND d.DocIDRefShopID = dRef.ShopID " & _
                                " LEFT OUTER JOIN DocumentType dtRef ON dRef.DocumentTypeID = dtRef.DocumentTypeID AND dRef.ShopID = dtRef.ShopID AND " & _
                                " dtRef.LangID = " & langID & " AND dtRef.ComputerID = 0 " & _
                                " LEFT OUTER JOIN DocumentTemplate dpRef ON dRef.FromTemplateID = dpRef.TemplateID AND dRef.FromTemplateShopID = dpRef.TemplateShopID "
        Else
            ' The placeholder columns have the same names and count as the joined version. This
            ' keeps the SELECT shape identical for the UNION halves and for the INSERT into the
            ' result table below.
            refTempStr = ", 0 as RefDocumentStatus, 0 as RefDocumentType, '' as RefDocumentTypeName, '' as RefDocumentTypeHeader, " & _
                                " 0 as RefDocumentYear, 0 as RefDocumentMonth, 0 as RefDocumentNumber, '' as RefTemplateCode "
            fromTable = " "
        End If


        Dim strSql As String

        ' vendorID 0 selects only documents without a vendor. Vendors is not joined here, and
        ' VendorCode and VendorName come back as empty strings. The vendor group filter is ignored
        ' in this branch.
        If vendorID = 0 Then
            strSql = "Select d.DocumentID, d.ShopID, dt.DocumentTypeName, dt.DocumentTypeHeader, d.DocumentYear, d.DocumentMonth, d.DocumentNumber, " & _
                                " d.DocumentDate, d.DocumentStatus, p.ProductLevelName, d.ProductLevelID, '' as VendorCode, '' as VendorName, " & _
                                " d.DueDate, d.Remark, d.InvoiceRef, d.VendorID, d.VendorGroupID, d.VendorShopID, d.DocumentIDRef, d.DocIDRefShopID, dp.TemplateCode " & _
                                refTempStr & _
                                "From Document d INNER JOIN DocumentType dt ON d.DocumentTypeID = dt.DocumentTypeID AND " & _
                                " dt.ComputerID = 0 AND dt.LangID = " & langID & " AND d.ShopID = dt.ShopID " & _
                                " INNER JOIN ProductLevel p ON d.ProductLevelID = p.ProductLevelID " & fromTable & _
                                " LEFT OUTER JOIN DocumentTemplate dp ON d.FromTemplateID = dp.TemplateID AND d.FromTemplateShopID = dp.TemplateShopID " & _
                                "Where d.DocumentTypeID IN (" & roDocType & ") AND d.VendorID = 0 " & _
                                statusStr & dateStr & productLevelIDStr
        Else
            ' The inner join to Vendors keeps only documents whose VendorID exists in Vendors and
            ' is non-zero. The vendor and group filters narrow that set further.
            strSql = "Select d.DocumentID, d.ShopID, dt.DocumentTypeName, dt.DocumentTypeHeader, d.DocumentYear, d.DocumentMonth, d.DocumentNumber, " & _
                                " d.DocumentDate, d.DocumentStatus, p.ProductLevelName, d.ProductLevelID, v.VendorCode, v.VendorName, " & _
                                " d.DueDate, d.Remark, d.InvoiceRef, d.VendorID, d.VendorGroupID, d.VendorShopID, d.DocumentIDRef, d.DocIDRefShopID, dp.TemplateCode " & _
                                refTempStr & _
                                "From Document d INNER JOIN DocumentType dt ON d.DocumentTypeID = dt.DocumentTypeID AND " & _
                                " dt.ComputerID = 0 AND dt.LangID = " & langID & " AND d.ShopID = dt.ShopID " & _
                                " INNER JOIN ProductLevel p ON d.ProductLevelID = p.ProductLevelID " & _
                                " INNER JOIN Vendors v ON d.VendorID = v.VendorID " & fromTable & _
                                " LEFT OUTER JOIN DocumentTemplate dp ON d.FromTemplateID = dp.TemplateID AND d.FromTemplateShopID = dp.TemplateShopID " & _
                                "Where d.DocumentTypeID IN (" & roDocType & ") AND d.VendorID <> 0 " & _
                                statusStr & dateStr & productLevelIDStr & vendorIDStr & vendorGroupIDStr

            ' With no group filter, documents without a vendor are added through UNION, even when
            ' a specific vendorID was given. For example, vendorID 5 with group -1 returns vendor
            ' 5's documents plus every vendor-less one. The two halves differ on VendorID, so they
            ' cannot share rows.
            If vendorGroupID = -1 Then
                strSql &= " UNION Select d.DocumentID, d.ShopID, dt.DocumentTypeName, dt.DocumentTypeHeader, d.DocumentYear, d.DocumentMonth, d.DocumentNumber, " & _
                                " d.DocumentDate, d.DocumentStatus, p.ProductLevelName, d.ProductLevelID, '' as VendorCode, '' as VendorName, " & _
                                " d.DueDate, d.Remark, d.InvoiceRef, d.VendorID, d.VendorGroupID, d.VendorShopID, d.DocumentIDRef, d.DocIDRefShopID, dp.TemplateCode " & _
                                refTempStr & _
                                "From Document d INNER JOIN DocumentType dt ON d.DocumentTypeID = dt.DocumentTypeID AND " & _
                                " dt.ComputerID = 0 AND dt.LangID = " & langID & " AND d.ShopID = dt.ShopID " & _
                                " INNER JOIN ProductLevel p ON d.ProductLevelID = p.ProductLevelID " & fromTable & _
                                " LEFT OUTER JOIN DocumentTemplate dp ON d.FromTemplateID = dp.TemplateID AND d.FromTemplateShopID = dp.TemplateShopID " & _
                                "Where d.DocumentTypeID IN (" & roDocType & ") AND d.VendorID = 0 " & _
                                statusStr & dateStr & productLevelIDStr
            End If
        End If

        ' Without an adjustment type the query is simply ordered and returned. With UNION, the
        ' ORDER BY uses bare column names and sorts the combined result.
        If adjustDoctype = 0 Then
            strSql &= "Order by DocumentDate, ProductLevelName, DocumentNumber "
            Return dbUtil.List(strSql, objCnn)
        Else
            Dim sqlIns As String
            ' Working tables are suffixed with staffID, so staff 7 uses ResultDRODoc7 and so on,
            ' and different staff IDs do not share tables. Each table is dropped first so
            ' leftovers from an earlier run with the same ID cannot mix into this one.
            sqlIns = "Drop Table If Exists ResultDRODoc" & staffID & ";"
            dbUtil.sqlExecute(sqlIns, objCnn)

            ' Columns follow the SELECT's 30 output columns in order. The Ref* and TemplateCode
            ' columns allow NULL because the outer joins can leave them empty.
            sqlIns = "Create Table If Not Exists ResultDRODoc" & staffID & " (DocumentID int NOT NULL ," & _
                    "ShopID int NOT NULL, " & _
                    "DocumentTypeName varchar(100), " & _
                    "DocumentTypeHeader varchar(20), " & _
                    "DocumentYear int NOT NULL, " & _
                    "DocumentMonth tinyint NOT NULL, " & _
                    "DocumentNumber int NOt NULL, " & _
                    "DocumentDate datetime, " & _
                    "DocumentStatus tinyint NOT NULL, " & _
                    "ProductLevelName varchar(100), " & _
                    "ProductLevelID int NOT NULL, " & _
                 "VendorCode varchar(50), " & _
                    "VendorName varchar(100), " & _
                    "DueDate datetime, " & _
                    "Remark varchar(500), " & _
                    "InvoiceRef varchar(100), " & _
                    "VendorID int, " & _
                    "VendorGroupID int, " & _
                    "VendorShopID int, " & _
                    "DocumentIDRef int, " & _
                    "DocIDRefShopID int, " & _
                 "TemplateCode varchar(50) NULL, " & _
                 "RefDocumentStatus int NULL, " & _
                 "RefDocumentType int NULL, " & _
                 "RefDocumentTypeName varchar(100) NULL, " & _
                 "RefDocumentTypeHeader varchar(20) NULL, " & _
                 "RefDocumentYear int NULL, " & _
                 "RefDocumentMonth int NULL, " & _
                 "RefDocumentNumber int NULL, " & _
                 "RefTemplateCode varchar(50) NULL); "
            dbUtil.sqlExecute(sqlIns, objCnn)

            ' The search query built above becomes the source of an INSERT ... SELECT. Its column
            ' list must keep the same order as the SELECT list, or values land in the wrong
            ' columns.
            strSql = "Insert INTO ResultDRODoc" & staffID & _
                     "(DocumentID, ShopID, DocumentTypeName, DocumentTypeHeader, DocumentYear, " & _
                     "DocumentMonth, DocumentNumber, DocumentDate, " & _
                     "DocumentStatus, ProductLevelName, ProductLevelID, VendorCode, VendorName, DueDate, Remark, InvoiceRef, " & _
                     "VendorID, VendorGroupID, VendorShopID, DocumentIDRef, DocIDRefShopID, TemplateCode, " & _
                     "RefDocumentStatus, RefDocumentType, RefDocumentTypeName, RefDocumentTypeHeader, RefDocumentYear, " & _
                     "RefDocumentMonth, RefDocumentNumber, RefTemplateCode) " & strSql
            dbUtil.sqlExecute(strSql, objCnn)

            strSql = "Drop Table If Exists AdjustForDRODoc" & staffID & ";"
            dbUtil.sqlExecute(strSql, objCnn)

            ' Holds one row per adjustment document, linking it to the result document it refers
            ' to, together with the adjustment's own status.
            strSql = "Create Table If Not Exists AdjustForDRODoc" & staffID & " (DocumentID int NOT NULL ," & _
                    "ShopID int NOT NULL, " & _
                    "AdjustDocumentID int NOT NULL, " & _
                    "AdjustShopID int NOT NULL, " & _
                    "AdjustDocumentStatus tinyint NOT NULL); "
            dbUtil.sqlExecute(strSql, objCnn)

            ' The implicit join matches adjustment documents whose DocumentIDRef and
            ' DocIDRefShopID point at a result row. Only documents of type adjustDoctype are kept.
            ' A result document with several adjustments produces several rows.
            strSql = "Insert INTO AdjustForDRODoc" & staffID & "(DocumentID, ShopID, AdjustDocumentID, " & _
                     "AdjustShopID, AdjustDocumentStatus) " & _
                     "Select rdro.DocumentID, rdro.ShopID, d.DocumentID, d.ShopID, d.DocumentStatus From Document d, ResultDRODoc" & staffID & " rdro " & _
                     "Where d.DocumentIDRef = rdro.DocumentID AND d.DocIDRefShopID = rdro.ShopID AND " & _
                     " d.DocumentTypeID = " & adjustDoctype
            dbUtil.sqlExecute(strSql, objCnn)

            strSql = "Drop Table If Exists NoAllAdjustForDRODoc" & staffID & ";"
            dbUtil.sqlExecute(strSql, objCnn)

            strSql = "Create Table If Not Exists NoAllAdjustForDRODoc" & staffID & " (DocumentID int NOT NULL ," & _
                    "ShopID int NOT NULL, " & _
                    "AllAdjustDoc int NOT NULL); "
            dbUtil.sqlExecute(strSql, objCnn)

            ' Counts every adjustment per result document. For example, three adjustments
            ' referring to document 10 in shop 1 give AllAdjustDoc = 3.
            strSql = "Insert INTO NoAllAdjustForDRODoc" & staffID & "(DocumentID, ShopID, AllAdjustDoc) " & _
                        "Select DocumentID, ShopID, Count(*) From AdjustForDRODoc" & staffID & _
                        " Group by DocumentID, ShopID "
            dbUtil.sqlExecute(strSql, objCnn)

            strSql = "Drop Table If Exists NoWorkingAdjustForDRODoc" & staffID & ";"
            dbUtil.sqlExecute(strSql, objCnn)

            strSql = "Create Table If Not Exists NoWorkingAdjustForDRODoc" & staffID & " (DocumentID int NOT NULL ," & _
                    "ShopID int NOT NULL, " & _
                    "WorkingAdjustDoc int NOT NULL); "
            dbUtil.sqlExecute(strSql, objCnn)

            ' Counts only adjustments whose status is 1. In the same example, if one of the three
            ' has status 1, WorkingAdjustDoc = 1.
            strSql = "Insert INTO NoWorkingAdjustForDRODoc" & staffID & "(DocumentID, ShopID, WorkingAdjustDoc) " & _
                        "Select DocumentID, ShopID, Count(*) From AdjustForDRODoc" & staffID & _
                        " Where AdjustDocumentStatus = " & 1 & _
                        " Group by DocumentID, ShopID "
            dbUtil.sqlExecute(strSql, objCnn)

            ' The left joins keep result documents that have no adjustments. For those rows,
            ' AllAdjustDoc and WorkingAdjustDoc are NULL rather than 0, and WorkingAdjustDoc is
            ' also NULL when none has status 1. This path sorts by ShopID second, while the direct
            ' path sorts by ProductLevelName.
            strSql = "Select rdro.*, na.AllAdjustDoc, wa.WorkingAdjustDoc " & _
                     "From ResultDRODoc" & staffID & " rdro LEFT OUTER JOIN NoAllAdjustForDRODoc" & staffID & _
                     " na ON rdro.DocumentID = na.DocumentID AND rdro.ShopID = na.ShopID " & _
                     " LEFT OUTER JOIN NoWorkingAdjustForDRODoc" & staffID & _
                     " wa ON rdro.DocumentID = wa.DocumentID AND rdro.ShopID = wa.ShopID " & _
                     "Order by rdro.DocumentDate, rdro.ShopID, rdro.DocumentNumber"

            ' The rows are read into dtData before any working table is dropped, because the final
            ' SELECT depends on all four tables still existing.
            dtData = dbUtil.List(strSql, objCnn)

            ' Drops all four per-staff tables so nothing remains between calls. These drops are
            ' skipped if an earlier statement throws before reaching them.
            strSql = "Drop Table If Exists ResultDRODoc" & staffID & ";"
            dbUtil.sqlExecute(strSql, objCnn)

            strSql = "Drop Table If Exists AdjustForDRODoc" & staffID & ";"
            dbUtil.sqlExecute(strSql, objCnn)

            strSql = "Drop Table If Exists NoAllAdjustForDRODoc" & staffID & ";"
            dbUtil.sqlExecute(strSql, objCnn)

            strSql = "Drop Table If Exists NoWorkingAdjustForDRODoc" & staffID & ";"
            dbUtil.sqlExecute(strSql, objCnn)

            Return dtData
        End If


    End Function

    ''' <summary>
    ''' Lists candidate source documents for a new document. The result is filtered by type list,
    ''' status list, target inventory, a document-date or due-date window, product level, a received
    ''' flag and batch. It is returned in a single query.
    ''' </summary>
    Public Shared Function SearchReferenceDocumentForNewDocument(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, _
                                    ByVal objCnn As MySqlConnection, _
                                    ByVal dateFrom As String, _
                                    ByVal dateTo As String, _
                                    ByVal docFormID As Document_Data.DocumentFormType, _
                                    ByVal docTypeID As String, _
                             ByVal productLevelID As String, _
                                    ByVal toInvID As String, _
                                ByVal langID As Integer, _
                                    ByVal isForDeliveryDate As Boolean, _
                                    ByVal isIncludeNoDeliveryDate As Boolean, _
                                    ByVal docStatus As String, _
                      ByVal fromBatchID As Integer, _
                                    ByVal fromBatchShopID As Integer) As DataTable
        Dim dateStr As String
        ' In document-date mode the bounds are inclusive on DocumentDate, as in the other searches
        ' in this class.
        If isForDeliveryDate = False Then
            dateStr = " "
            If dateFrom <> "" Then dateStr = " AND d.DocumentDate >= " & dateFrom
            If dateTo <> "" Then dateStr &= " AND d.DocumentDate <= " & dateTo
        Else
            ' In due-date mode the lower bound is inclusive and the upper bound is exclusive. The
            ' pieces are joined with AND only when both are present.
            dateStr = ""
            If dateFrom <> "" Then
                dateStr = " d.DueDate >= " & dateFrom
            End If
            If dateTo <> "" Then
                If dateStr <> "" Then dateStr &= " AND "
                dateStr = dateStr & " d.DueDate < " & dateTo
            End If
            ' With isIncludeNoDeliveryDate, documents with no due date pass alongside the window.
            ' For example, both bounds give " AND (( d.DueDate >= F AND  d.DueDate < T) OR
            ' (d.DueDate IS NULL)) ". With neither bound set, no due-date condition is added, so
            ' the flag has no effect.
            If dateStr <> "" Then
                If isIncludeNoDeliveryDate Then
                    dateStr = " AND ((" & dateStr & ") OR (d.DueDate IS NULL)) "
                Else
                    dateStr = " AND " & dateStr & " "
                End If

            Else
                dateStr = " "
            End If
        End If

        Dim productLevelIDStr As String
        If productLevelID = "" Then
            productLevelIDStr = " "
        Else
            productLevelIDStr = " AND d.ProductLevelID In (" & productLevelID & ") "
        End If

        ' An empty target inventory becomes "0" so the two IN (...) clauses that use toInvID stay
        ' valid.
        If toInvID = "" Then toInvID = "0"

        Dim receivedStr As String
        ' PR searches always require ReceiveBy = 0. PO searches do so only when docStatus is
        ' exactly "2", so a list such as "2,3" adds no ReceiveBy condition.
        Select Case docFormID
            Case Document_Data.DocumentFormType.DocForm_PR
                receivedStr = " AND ReceiveBy = 0 "
            Case Document_Data.DocumentFormType.DocForm_PO
                Select Case docStatus
                    Case "2"
                        receivedStr = " AND ReceiveBy = 0 "
                    Case Else
                        receivedStr = ""
                End Select
            Case Else
                receivedStr = ""
        End Select


        Dim batchStr As String
        ' -1 disables the batch filter. Otherwise both the batch ID and its shop must match.
        If fromBatchID <> -1 Then
            batchStr = " AND d.DocumentBatchID = " & fromBatchID & " AND d.DocumentBatchShopID = " & fromBatchShopID & " "
        Else
            batchStr = " "
        End If

        ' The inventory name is read from InventoryView and returned under the ProductLevelName
        ' column. That view is restricted to rows seen from the target inventories. DISTINCT
        ' collapses duplicate rows that the view join can produce when a document matches through
        ' more than one of those entries.
        Dim strSql As String = "Select Distinct d.DocumentID, d.ShopID, d.DocumentTypeID, dt.DocumentTypeName, dt.DocumentTypeHeader, d.DocumentYear, d.DocumentMonth, " & _
                                " d.DocumentNumber, d.DocumentDate, inv.InventoryName as ProductLevelName, d.ProductLevelID, d.DueDate, " & _
                                " pl.ProductLevelName as ToInventoryName, d.ToInvID, d.DocumentStatus, d.Remark, d.InvoiceRef, " & _
                                " d.VendorID, d.VendorGroupID, d.VendorShopID, dp.TemplateCode " & _
                                "From Document d INNER JOIN DocumentType dt ON d.DocumentTypeID = dt.DocumentTypeID AND dt.ComputerID = 0 AND " & _
                                " dt.LangID = " & langID & " AND d.ShopID = dt.ShopID " & _
                                " INNER JOIN InventoryView inv ON d.ProductLevelID = inv.InventoryID " & _
                                " INNER JOIN ProductLevel pl ON d.ToInvID = pl.ProductLevelID " & _
                                " LEFT OUTER JOIN DocumentTemplate dp ON d.FromTemplateID = dp.TemplateID AND d.FromTemplateShopID = dp.TemplateShopID " & _
                                "Where inv.ViewFromProductLevelID IN (" & toInvID & ") AND d.DocumentTypeID IN (" & docTypeID & ") AND " & _
                                " d.ToInvID IN (" & toInvID & ") AND d.DocumentStatus IN (" & docStatus & ") " & _
                                dateStr & productLevelIDStr & receivedStr & batchStr & _
                                "Order by d.DocumentDate, inv.InventoryName, d.DocumentNumber "

        ' docTypeID and docStatus are pasted into IN (...) as given, so each must be a non-empty
        ' comma-separated list.
        Return dbUtil.List(strSql, objCnn)

    End Function

    ''' <summary>
    ''' Lists documents of one type, with product level, status and date filters, for use as a
    ''' source when creating a PO. No vendor or reference columns are included.
    ''' </summary>
    Public Shared Function SearchROForCreatePODocument(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, _
                                                       ByVal objCnn As MySqlConnection, _
                                                       ByVal docType As Integer, _
                                                       ByVal dateFrom As String, _
                                                       ByVal dateTo As String, _
                                                       ByVal status As Integer, _
                                                       ByVal productLevelID As String, _
                                                       ByVal langID As Integer) As DataTable
        ' Bounds are inclusive and inserted as given. An empty string drops the bound.
        Dim dateStr As String = " "
        If dateFrom <> "" Then dateStr = " AND DocumentDate >= " & dateFrom
        If dateTo <> "" Then dateStr &= " AND DocumentDate <= " & dateTo

        Dim statusStr As String
        ' -1 means any status above zero. Any other value must match exactly.
        If status = -1 Then
            statusStr = " AND DocumentStatus > 0 "
        Else
            statusStr = " AND DocumentStatus = " & status & " "
        End If

        Dim productLevelIDStr As String
        If productLevelID = "" Then
            productLevelIDStr = " "
        Else
            productLevelIDStr = " AND d.ProductLevelID In (" & productLevelID & ") "
        End If

        ' The filter fragments each begin with AND and are appended straight after the type
        ' condition. The result is sorted by date, then document number.
        Dim strSql As String = "Select d.DocumentID, d.ShopID, dt.DocumentTypeName, dt.DocumentTypeHeader, d.DocumentYear, d.DocumentMonth, d.DocumentNumber, " & _
                                " d.DocumentDate, d.DueDate, d.Remark, d.InvoiceRef, pl.ProductLevelName, d.ProductLevelID, d.DocumentStatus, " & _
                                " d.VendorID, d.VendorShopID, d.VendorGroupID, dp.TemplateCode " & _
                                "From Document d INNER JOIN DocumentType dt ON d.DocumentTypeID = dt.DocumentTypeID AND dt.ComputerID = 0 AND " & _
                                " dt.LangID = " & langID & " AND d.ShopID = dt.ShopID " & _
                                " INNER JOIN ProductLevel pl ON d.ProductLevelID = pl.ProductLevelID " & _
                                " LEFT OUTER JOIN DocumentTemplate dp ON d.FromTemplateID = dp.TemplateID AND d.FromTemplateShopID = dp.TemplateShopID " & _
                                "Where d.DocumentTypeID = " & docType & productLevelIDStr & statusStr & dateStr & _
                                " Order by d.DocumentDate, d.DocumentNumber "

        Return dbUtil.List(strSql, objCnn)
    End Function

    ''' <summary>
    ''' Reports whether the document type is set up to be created from another document. It does
    ''' this by reading ComeFromDocumentTypeID from DocumentTypeProperty.
    ''' </summary>
    Public Shared Function DocumentHasComeFromDocument(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, _
                                                       ByVal objCnn As MySqlConnection, _
                                                       ByVal docType As Integer) As Boolean
        Dim dtTemp As DataTable
        Dim strSql As String = "Select ComeFromDocumentTypeID From DocumentTypeProperty Where DocumentTypeID = " & docType
        dtTemp = dbUtil.List(strSql, objCnn)

        ' A type with no property row is treated as having no source document type.
        If dtTemp.Rows.Count = 0 Then
            Return False
        Else
            ' Only the first returned row is checked. A non-zero source type ID means the type has
            ' a source document, and zero means it has none.
            If dtTemp.Rows(0).Item("ComeFromDocumentTypeID") <> 0 Then
                Return True
            Else
                Return False
            End If
        End If

    End Function

    ''' <summary>
    ''' Lists documents of one type with vendor, status, date and product-level filters.
    ''' Reference-document details are added when the type has a source document type.
    ''' </summary>
    Public Shared Function SearchPODocument(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, _
                                           ByVal objCnn As MySqlConnection, _
                                           ByVal docType As Integer, _
                                           ByVal dateFrom As String, _
                                           ByVal dateTo As String, _
                                           ByVal status As Integer, _
                                           ByVal productLevelID As String, _
                                           ByVal vendorID As Integer, _
                                           ByVal vendorGroupID As Integer, _
                                           ByVal vendorGroupShopID As Integer, _
                                           ByVal langID As Integer) As DataTable

        Dim hasComeFromDoc As Boolean
        ' Determines whether the reference joins are added to the query below or replaced by
        ' constant columns.
        hasComeFromDoc = DocumentHasComeFromDocument(dbUtil, objCnn, docType)

        Dim dateStr As String = " "
        If dateFrom <> "" Then dateStr = " AND d.DocumentDate >= " & dateFrom
        If dateTo <> "" Then dateStr &= " AND d.DocumentDate <= " & dateTo

        Dim vendorIDStr As String
        Dim statusStr As String
        Dim vendorGroupIDStr As String
        Dim productLevelIDStr As String
        Dim refTempStr As String
        Dim fromTable As String


        ' -1 disables the filter. A value here filters on v, which is outer-joined, so vendor-less
        ' documents then drop out because their v columns are NULL.
        If vendorID = -1 Then
            vendorIDStr = " "
        Else
            vendorIDStr = " AND v.VendorID = " & vendorID & " "
        End If

        ' The group filter pairs the group ID with its shop. Like the vendor filter, it excludes
        ' documents that have no matching vendor row.
        If vendorGroupID = -1 Then
            vendorGroupIDStr = " "
        Else
            vendorGroupIDStr = " AND v.VendorGroupID = " & vendorGroupID & " AND v.ShopID = " & vendorGroupShopID & " "
        End If

        ' -1 means any status above zero. Any other value must match exactly.
        If status = -1 Then
            statusStr = " AND d.DocumentStatus > 0 "
        Else
            statusStr = " AND d.DocumentStatus = " & status & " "
        End If

        If productLevelID = "" Then
            productLevelIDStr = " "
        Else
            productLevelIDStr = " AND d.ProductLevelID In (" & productLevelID & ") "
        End If

        ' Outer joins to the referenced document, its type in langID and its template. Documents
        ' whose reference has no match keep NULL Ref* values.
        If hasComeFromDoc Then
            refTempStr = ", dRef.DocumentStatus as RefDocumentStatus, dtRef.DocumentTypeID as RefDocumentType, " & _
                                " dtRef.DocumentTypeName as RefDocumentTypeName, dtRef.DocumentTypeHeader as RefDocumentTypeHeader, " & _
                                " dRef.DocumentYear as RefDocumentYear, dRef.DocumentMonth as RefDocumentMonth, dRef.DocumentNumber as RefDocumentNumber, " & _
                                " dpRef.TemplateCode as RefTemplateCode "
            fromTable = " LEFT OUTER JOIN Document dRef ON d.DocumentIDRef = dRef.DocumentID AND d.DocIDRefShopID = dRef.ShopID " & _
                                " LEFT OUTER JOIN DocumentType dtRef ON dRef.DocumentTypeID = dtRef.DocumentTypeID AND dRef.ShopID = dtRef.ShopID AND " & _
                                " dtRef.LangID = " & langID & " AND dtRef.ComputerID = 0 " & _
                                " LEFT OUTER JOIN DocumentTemplate dpRef ON dRef.FromTemplateID = dpRef.TemplateID AND dRef.FromTemplateShopID = dpRef.TemplateShopID "
        Else
            refTempStr = ", 0 as RefDocumentStatus, 0 as RefDocumentType, '' as RefDocumentTypeName, '' as RefDocumentTypeHeader, " & _
                                " 0 as RefDocumentYear, 0 as RefDocumentMonth, 0 as RefDocumentNumber "
            fromTable = " "
        End If

        ' Vendors is outer-joined, so without vendor filters, documents lacking a vendor still
        ' appear with NULL VendorCode and VendorName. The result is ordered by date, number, then
        ' vendor name.
        Dim strSql As String = "Select d.DocumentID, d.ShopID, dt.DocumentTypeName, dt.DocumentTypeHeader, d.DocumentYear, d.DocumentMonth, d.DocumentNumber, " & _
                                " d.DocumentDate, d.DueDate, d.Remark, d.InvoiceRef, pl.ProductLevelName, d.ProductLevelID, d.DocumentStatus, " & _
                                " d.VendorID, d.VendorGroupID, d.VendorShopID, v.VendorCode, v.VendorName, d.DocumentIDRef, d.DocIDRefShopID, dp.TemplateCode " & _
                                refTempStr & _
                                "From Document d JOIN DocumentType dt ON d.DocumentTypeID = dt.DocumentTypeID AND " & _
                                " dt.ComputerID = 0 AND dt.LangID = " & langID & " AND d.ShopID = dt.ShopID " & _
                                " JOIN ProductLevel pl ON d.ProductLevelID = pl.ProductLevelID " & fromTable & _
                                " LEFT OUTER JOIN Vendors v ON d.VendorID = v.VendorID " & _
                                " LEFT OUTER JOIN DocumentTemplate dp ON d.FromTemplateID = dp.TemplateID AND d.FromTemplateShopID = dp.TemplateShopID " & _
                                "Where d.DocumentTypeID = " & docType & productLevelIDStr & statusStr & dateStr & vendorIDStr & vendorGroupIDStr & _
                                "Order by d.DocumentDate, d.DocumentNumber, v.VendorName "

        ' The assembled statement is run through dbUtil.List, and its DataTable is returned
        ' directly.
        Return dbUtil.List(strSql, objCnn)
    End Function

    End Class
