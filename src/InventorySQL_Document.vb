Imports MySql.Data.MySqlClient
Imports POSMySQL.POSControl
Imports pRoMiSeProgramProperty
Imports pRoMiSeUtil
Imports POSDBSQLFront.POSUtilSQL
Imports POSInventoryLangModule.Language_Data
Imports pRoMiSeUtil.pRoMiSeUtility

Partial Class InventorySQL

#Region "Get Document For AlertBox (not receive document & not approve batch)"
    Public Shared Function SearchNotApproveDocumentForAlertBox(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal invID As Integer, ByVal staffRoleID As Integer, ByVal langID As Integer, ByVal isSearchForNotReceivePO As Boolean, ByVal isSearchForNotApproveBatch As Boolean, ByVal isOnlyForStockCountDoc As Boolean, ByVal onlyCountRow As Boolean) As DataTable
        ' Builds the set of product level IDs the role may see or access. The UNION merges both
        ' tables and drops repeats, and view rows with ViewType 1 are left out.
        Dim sqlStm As String = "Select Distinct ProductLevelID From StaffRoleViewInventory Where StaffRoleID = " & staffRoleID & " AND ViewType <> " & 1 & " UNION " & _
                               "Select Distinct ProductLevelID From StaffRoleAccessInventory Where StaffRoleID = " & staffRoleID
        ' Each row of dtbSub carries one ProductLevelID that the role may use. It is the only
        ' source of the level filter built below.
        Dim dtbSub As DataTable = dbUtil.List(sqlStm, objCnn)
        Dim subSqlStm, subSqlStm2, subSqlStm4 As String
        subSqlStm = ""
        ' Collects level IDs as "a, b, " text. With invID -1, every level of the role is kept.
        ' Otherwise only the row equal to invID is kept. For example, role levels 3 and 5 with
        ' invID 5 give "5, ".
        For i As Integer = 0 To dtbSub.Rows.Count - 1
            Select Case invID
                Case -1
                    subSqlStm = subSqlStm & dtbSub.Rows(i).Item("ProductLevelID") & ", "
                ' The Case value is taken from the current row, so this branch runs only when
                ' invID equals that row's ProductLevelID.
                Case dtbSub.Rows(i).Item("ProductLevelID")
                    subSqlStm = subSqlStm & dtbSub.Rows(i).Item("ProductLevelID") & ", "
            End Select
        Next
        ' When the role reaches no level, or does not reach invID, the function returns an empty
        ' table with no columns and runs no search.
        If subSqlStm = "" Then
            Return New DataTable
        End If
        ' Mid drops the trailing ", ", so "3, 5, " becomes "3, 5". Batches are filtered on
        ' BatchInvID and documents on ProductLevelID.
        If isSearchForNotApproveBatch Then
            subSqlStm = " AND d.BatchInvID IN (" & Mid(subSqlStm, 1, Len(subSqlStm) - 2) & ") "
        Else
            subSqlStm = " AND d.ProductLevelID IN (" & Mid(subSqlStm, 1, Len(subSqlStm) - 2) & ") "
        End If
        ' The text returned by GetValidDocumentTypeStaffCanAccessForAlertBox is placed inside IN
        ' (...). It is matched against BatchTypeID for batches and DocumentTypeID for documents.
        If isSearchForNotApproveBatch Then
            subSqlStm2 = GetValidDocumentTypeStaffCanAccessForAlertBox(dbUtil, objCnn, staffRoleID, False, False, False)
            subSqlStm2 = " AND d.BatchTypeID IN (" & subSqlStm2 & ") "
        Else
            subSqlStm2 = GetValidDocumentTypeStaffCanAccessForAlertBox(dbUtil, objCnn, staffRoleID, False, isSearchForNotReceivePO, isOnlyForStockCountDoc)
            subSqlStm2 = " AND d.DocumentTypeID IN (" & subSqlStm2 & ") "
        End If
        ' Picks the status filter. Batches use status 1. The not-received search uses statuses 2
        ' and 3. Other documents use status 1.
        If isSearchForNotApproveBatch Then
            subSqlStm4 = " AND d.BatchStatus = " & 1 & " "
        Else
            If isSearchForNotReceivePO Then
                subSqlStm4 = " AND d.DocumentStatus IN (" & 2 & ", " & 3 & ") "
            Else
                subSqlStm4 = " AND d.DocumentStatus = " & 1 & " "
            End If
        End If
        ' Four query shapes come from two flags: batch or document, and full list or count-only.
        ' The count-only forms return just the ID and ShopID.
        If isSearchForNotApproveBatch Then
            If Not onlyCountRow Then
                ' Covers only top-level batches, where both BatchRefID and BatchRefShopID are 0.
                ' The aliases StaffID and Remark, and the empty InvoiceRef, give batch rows the
                ' same column names the document query returns. The inner joins drop batches that
                ' have no type name in langID, no product level or no input staff.
                sqlStm = "Select d.DocumentBatchID, d.ShopID, d.BatchTypeID, d.BatchYear, d.BatchMonth, " & _
                         " d.BatchNumber, d.BatchDate, d.BatchName, pl.ProductLevelName, d.BatchInvID, " & _
                         " d.BatchStatus, s.StaffFirstName, s.StaffLastName, s.StaffCode, d.InputBy as StaffID, " & _
                         " dt.DocumentTypeName, dt.DocumentTypeID, d.BatchNote as Remark, '' as InvoiceRef, d.InsertDate, d.UpdateDate, " & _
                         " d.ApproveDate, d.CancelDate" & _
                         " From DocumentBatch d INNER JOIN DocumentType dt ON d.BatchTypeID = dt.DocumentTypeID" & _
                         " AND dt.ComputerID = 0 AND " & _
                         " dt.LangID = " & langID & " AND d.ShopID = dt.ShopID " & _
                         " INNER JOIN ProductLevel pl ON d.BatchInvID = pl.ProductLevelID " & _
                         " INNER JOIN Staffs s ON s.StaffID = d.InputBy" & _
                         " Where d.BatchRefID = 0 AND d.BatchRefShopID = 0 " & subSqlStm & subSqlStm2 & subSqlStm4 & _
                         "Order by d.BatchDate, pl.ProductLevelName, d.BatchTypeID, d.BatchYear, " & _
                         " d.BatchMonth, d.BatchNumber "
            Else
                ' This count form has no joins, so it needs no matching type, level or staff row.
                ' It adds ShopID <> 0 on top of the same filters.
                sqlStm = "Select d.DocumentBatchID, d.ShopID " & _
                         "From DocumentBatch d " & _
                         "Where ShopID <> 0 AND BatchRefID = 0 AND BatchRefShopID = 0 " & subSqlStm & subSqlStm2 & subSqlStm4
            End If

            ' The finished batch statement is passed to InsertErrorDetail before it runs. Only the
            ' batch branch does this.
            InsertErrorDetail(dbUtil, objCnn, sqlStm)
        Else
            ' Document searches cover only documents outside any batch, where DocumentBatchID and
            ' DocumentBatchShopID are 0.
            If Not isSearchForNotReceivePO Then
                If Not onlyCountRow Then
                    ' The left joins keep documents that have no vendor, no template or no
                    ' destination inventory. ToInventoryName is null when ToInvID is 0, because
                    ' the join requires d.ToInvID <> 0. Rows sort by date, then level name, type
                    ' and document number parts.
                    sqlStm = "Select d.DocumentID, d.ShopID, dt.DocumentTypeHeader, d.DocumentYear, d.DocumentMonth, " & _
                             " d.DocumentNumber, d.DocumentDate, pl.ProductLevelName, d.ProductLevelID, " & _
                             " d.ToInvID, i.InventoryName as ToInventoryName, d.DueDate, d.DocumentStatus, s.StaffFirstName, " & _
                             " s.StaffLastName, s.StaffCode, d.InputBy as StaffID, dt.DocumentTypeName, d.DocumentTypeID, d.DocumentBatchID, " & _
                             " d.DocumentBatchShopID, d.VendorID, v.VendorCode, v.VendorName, d.Remark, d.InvoiceRef, dt.IsAddReduceDoc, " & _
                             " d.InsertDate, d.UpdateDate, d.ApproveDate, d.CancelDate, dp.TemplateCode" & _
                             " From Document d INNER JOIN DocumentType dt ON d.DocumentTypeID = dt.DocumentTypeID" & _
                             " AND dt.ComputerID = 0 AND " & " dt.LangID = " & langID & " AND d.ShopID = dt.ShopID " & _
                             " INNER JOIN ProductLevel pl ON d.ProductLevelID = pl.ProductLevelID " & _
                             " INNER JOIN Staffs s ON s.StaffID = d.InputBy " & _
                             " LEFT OUTER JOIN Vendors v ON d.VendorID = v.VendorID " & _
                             " LEFT OUTER JOIN DocumentTemplate dp ON d.FromTemplateID = dp.TemplateID AND d.FromTemplateShopID = dp.TemplateShopID " & _
                             " LEFT OUTER JOIN InventoryView i ON i.ViewFromProductLevelID = d.ProductLevelID AND i.InventoryID = d.ToInvID AND d.ToInvID <> 0" & _
                             " Where d.DocumentBatchID = 0 AND d.DocumentBatchShopID = 0 " & subSqlStm & subSqlStm2 & subSqlStm4 & _
                             "Order by d.DocumentDate, pl.ProductLevelName, d.DocumentTypeID, d.DocumentYear, " & _
                             " d.DocumentMonth, d.DocumentNumber "
                Else
                    ' Count form for documents. Like the batch count form it has no joins and adds
                    ' ShopID <> 0.
                    sqlStm = "Select d.DocumentID, d.ShopID " & _
                             "From Document d " & _
                             "Where ShopID <> 0 AND d.DocumentBatchID = 0 AND d.DocumentBatchShopID = 0 " & subSqlStm & subSqlStm2 & subSqlStm4
                End If
            Else
                If Not onlyCountRow Then
                    ' The text matches the query in the other branch. The result differs only
                    ' through subSqlStm4, which here holds statuses 2 and 3.
                    sqlStm = "Select d.DocumentID, d.ShopID, dt.DocumentTypeHeader, d.DocumentYear, d.DocumentMonth, " & _
                             " d.DocumentNumber, d.DocumentDate, pl.ProductLevelName, d.ProductLevelID, " & _
                             " d.ToInvID, i.InventoryName as ToInventoryName, d.DueDate, d.DocumentStatus, s.StaffFirstName, " & _
                             " s.StaffLastName, s.StaffCode, d.InputBy as StaffID, dt.DocumentTypeName, d.DocumentTypeID, d.DocumentBatchID, " & _
                             " d.DocumentBatchShopID, d.VendorID, v.VendorCode, v.VendorName, d.Remark, d.InvoiceRef, dt.IsAddReduceDoc, " & _
                             " d.InsertDate, d.UpdateDate, d.ApproveDate, d.CancelDate, dp.TemplateCode" & _
                             " From Document d INNER JOIN DocumentType dt ON d.DocumentTypeID = dt.DocumentTypeID" & _
                             " AND dt.ComputerID = 0 AND " & " dt.LangID = " & langID & " AND d.ShopID = dt.ShopID " & _
                             " INNER JOIN ProductLevel pl ON d.ProductLevelID = pl.ProductLevelID " & _
                             " INNER JOIN Staffs s ON s.StaffID = d.InputBy " & _
                             " LEFT OUTER JOIN Vendors v ON d.VendorID = v.VendorID " & _
                             " LEFT OUTER JOIN DocumentTemplate dp ON d.FromTemplateID = dp.TemplateID AND d.FromTemplateShopID = dp.TemplateShopID " & _
                             " LEFT OUTER JOIN InventoryView i ON i.ViewFromProductLevelID = d.ProductLevelID AND i.InventoryID = d.ToInvID AND d.ToInvID <> 0" & _
                             " Where d.DocumentBatchID = 0 AND d.DocumentBatchShopID = 0 " & subSqlStm & subSqlStm2 & subSqlStm4 & _
                             "Order by d.DocumentDate, pl.ProductLevelName, d.DocumentTypeID, d.DocumentYear, " & _
                             " d.DocumentMonth, d.DocumentNumber "
                Else
                    ' Count form for the not-received search, filtered by statuses 2 and 3 through
                    ' subSqlStm4.
                    sqlStm = "Select d.DocumentID, d.ShopID " & _
                             "From Document d " & _
                             "Where ShopID <> 0 AND d.DocumentBatchID = 0 AND d.DocumentBatchShopID = 0 " & subSqlStm & subSqlStm2 & subSqlStm4
                End If
            End If

        End If

        ' Runs whichever statement the flags selected on objCnn, outside any transaction.
        Return dbUtil.List(sqlStm, objCnn)

    End Function
#End Region

#Region "Document & Document Detail from Document Table"
    ''' <summary>
    ''' Returns the document header with its type texts for one language. The join to DocumentType
    ''' needs a row for the same shop, the same type, langID and ComputerID 0. Without one, the
    ''' table is empty even if the document exists.
    ''' </summary>
    Public Shared Function GetDocument(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal docID As Integer, ByVal docShopID As Integer, ByVal langID As Integer) As DataTable
        Dim sqlStm As String
        sqlStm = "Select d.*, dt.DocumentTypeHeader, dt.DocumentTypeName, dt.IsAddReduceDoc, dt.MovementInStock " & _
                 "From Document d, DocumentType dt " & _
                 "Where d.DocumentID = " & docID & " AND d.ShopID = " & docShopID & " AND " & _
                 "d.ShopID = dt.ShopID AND  d.DocumentTypeID = dt.DocumentTypeID AND dt.LangID = " & langID & _
                 " AND dt.ComputerID = 0 "

        Return dbUtil.List(sqlStm, objCnn)

    End Function

    ''' <summary>
    ''' Reads the lines of one document, joined to Materials on ProductID. Lines whose product has
    ''' no material row are left out. IsInTempTable selects the temp table, which also adds a
    ''' constant AdjustLinkGroup of 0. Rows come in DocDetailID order.
    ''' </summary>
    Public Shared Function GetDocumentDetail(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal docID As Integer, ByVal docShopID As Integer, _
                                             ByVal IsInTempTable As Boolean) As DataTable
        Dim sqlStm As String
        Dim strTable, addldCol As String
        If IsInTempTable Then
            strTable = " DocDetailTemp "
            addldCol = ", 0 as AdjustLinkGroup "
        Else
            strTable = " DocDetail "
            addldCol = " "
        End If

        sqlStm = "Select dd.*, m.MaterialID, m.MaterialCode, m.MaterialName, m.UnitSmallID, m.MaterialTaxType " & addldCol & _
                 "From " & strTable & " dd, Materials m " & _
                 "Where dd.DocumentID = " & docID & " AND dd.ShopID = " & docShopID & " AND dd.ProductID = m.MaterialID " & _
                 "Order by dd.DocumentID, dd.ShopID, dd.DocDetailID "

        Return dbUtil.List(sqlStm, objCnn)
    End Function
#End Region

#Region "Get List by Document Reference & Batch"
    ''' <summary>
    ''' Finds the documents that refer to refDocID/refDocShopID, inside objTrans, so it sees rows
    ''' that transaction wrote. docType must be a non-empty comma-separated ID list. An empty
    ''' docStatus applies no status filter.
    ''' </summary>
    Public Shared Function GetDocumentFromReference(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, _
                                                    ByVal refDocID As Integer, ByVal refDocShopID As Integer, ByVal docType As String, _
                                                    ByVal docStatus As String) As DataTable

        Dim sqlStm As String

        sqlStm = "Select DocumentID, ShopID, ProductLevelID, FromInvID, ToInvID, DocumentTypeID, DocumentStatus " & _
                 "From Document Where DocumentIDRef = " & refDocID & " AND DocIDRefShopID = " & refDocShopID & _
                 " AND  DocumentTypeID IN (" & docType & ") "

        If docStatus <> "" Then
            sqlStm = sqlStm & " AND DocumentStatus IN (" & docStatus & ") "
        End If

        ' Runs on the given transaction, unlike the overload below.
        Return dbUtil.List(sqlStm, objCnn, objTrans)

    End Function

    ''' <summary>
    ''' docDate is joined into the SQL as given, so the caller passes it already in literal form.
    ''' invID is matched against ProductLevelID. Unlike the reference lookups, docStatus is always
    ''' applied, so the caller supplies at least one status.
    ''' </summary>
    Public Shared Function GetDocumentByDocumentTypeAndDate(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                                                    ByVal docType As String, ByVal docDate As String, _
                                                    ByVal docStatus As String, ByVal invID As Integer) As DataTable
        Dim sqlStm As String
        sqlStm = "Select * From Document Where DocumentTypeID IN (" & docType & ") " & _
                  "AND DocumentDate = " & docDate & " AND ProductLevelID = " & invID & _
                 " AND  DocumentStatus IN (" & docStatus & ") " & _
                 "Order by DocumentDate, DocumentID "

        Return dbUtil.List(sqlStm, objCnn)
    End Function

    ''' <summary>
    ''' Same lookup as the transaction overload, but it runs on objCnn alone, so it does not go
    ''' through a caller's transaction.
    ''' </summary>
    Public Shared Function GetDocumentFromReference(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                                                    ByVal refDocID As Integer, ByVal refDocShopID As Integer, ByVal docType As String, _
                                                    ByVal docStatus As String) As DataTable

        Dim sqlStm As String

        sqlStm = "Select DocumentID, ShopID, ProductLevelID, FromInvID, ToInvID, DocumentTypeID, DocumentStatus " & _
                 "From Document Where DocumentIDRef = " & refDocID & " AND DocIDRefShopID = " & refDocShopID & _
                 " AND  DocumentTypeID IN (" & docType & ") "

        If docStatus <> "" Then
            sqlStm = sqlStm & " AND DocumentStatus IN (" & docStatus & ") "
        End If

        Return dbUtil.List(sqlStm, objCnn)

    End Function

    ''' <summary>
    ''' Returns the detail lines of every document that refers to the given one, with the same type
    ''' and optional status filters. Rows come ordered by shop, document and line.
    ''' </summary>
    Public Shared Function GetAllDocumentDetailFromReference(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                                                    ByVal refDocID As Integer, ByVal refDocShopID As Integer, ByVal docType As String, _
                                                    ByVal docStatus As String) As DataTable

        Dim sqlStm As String

        sqlStm = "Select dd.* From Document d, DocDetail dd Where d.DocumentIDRef = " & refDocID & _
                 " AND d.DocIDRefShopID = " & refDocShopID & _
                 " AND  d.DocumentTypeID IN (" & docType & ") AND d.DocumentID = dd.DocumentID AND d.ShopID = dd.ShopID "

        If docStatus <> "" Then
            sqlStm = sqlStm & " AND d.DocumentStatus IN (" & docStatus & ") "
        End If

        sqlStm = sqlStm & "Order By dd.ShopID, dd.DocumentID, dd.DocDetailID "

        Return dbUtil.List(sqlStm, objCnn)

    End Function

    ''' <summary>
    ''' Lists the documents of one batch, filtered by type and, when docStatus is not empty, by
    ''' status.
    ''' </summary>
    Public Shared Function GetDocumentFromBatch(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                                                ByVal batchID As Integer, ByVal batchShopID As Integer, ByVal docType As String, _
                                                ByVal docStatus As String) As DataTable

        Dim sqlStm As String

        sqlStm = "Select DocumentID, ShopID, ProductLevelID, FromInvID, ToInvID, DocumentStatus " & _
                 "From Document Where DocumentBatchID = " & batchID & " AND DocumentBatchShopID = " & batchShopID & _
                 " AND  DocumentTypeID IN (" & docType & ") "

        If docStatus <> "" Then
            sqlStm = sqlStm & " AND DocumentStatus IN (" & docStatus & ") "
        End If

        Return dbUtil.List(sqlStm, objCnn)

    End Function

    ''' <summary>
    ''' Fixed to document type 10 for one level and date. transferStockDate is joined in as given,
    ''' like docDate above. The type texts come from the langID row with ComputerID 0.
    ''' </summary>
    Public Shared Function GetTransferStockDocument(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                                                    ByVal invID As Integer, ByVal transferStockDate As String, ByVal langID As Integer) As DataTable
        Dim sqlStm As String

        sqlStm = "Select d.*, dt.DocumentTypeHeader, dt.DocumentTypeName " & _
                 "From Document d, DocumentType dt " & _
                 "Where d.DocumentTypeID = " & 10 & " AND d.ProductLevelID = " & invID & _
                 " AND  d.DocumentDate = " & transferStockDate & " AND  " & _
                 "d.ShopID = dt.ShopID AND d.DocumentTypeID = dt.DocumentTypeID AND dt.LangID = " & langID & " AND dt.ComputerID = 0 "

        Return dbUtil.List(sqlStm, objCnn)

    End Function
#End Region

    ''' <summary>
    ''' Writes staffID as the staff now holding the document and returns what sqlExecute reports for
    ''' the update.
    ''' </summary>
    Public Shared Function SetDocumentAccessStaff(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                                                  ByVal docID As Integer, ByVal docShopID As Integer, _
                                                  ByVal staffID As Integer) As Integer
        Dim sqlStm As String
        sqlStm = " Update Document Set CurrentAccessStaff = " & staffID & _
                 " Where DocumentID = " & docID & " AND ShopID = " & docShopID

        Return dbUtil.sqlExecute(sqlStm, objCnn)
    End Function

    ''' <summary>
    ''' Reads the status and the current holder together, so a caller can check both from one row.
    ''' </summary>
    Public Shared Function GetDocumentCurrentAccessStaff(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                                                           ByVal docID As Integer, ByVal docShopID As Integer) As DataTable
        Dim sqlStm As String

        sqlStm = " Select DocumentStatus, CurrentAccessStaff From Document " & _
                 " Where DocumentID = " & docID & " AND ShopID = " & docShopID

        Return dbUtil.List(sqlStm, objCnn)
    End Function

    ''' <summary>
    ''' shopID is matched against ProductLevelID, so the opening and closing hours come from the
    ''' ProductLevel row.
    ''' </summary>
    Public Shared Function GetShopOpenAndCloseTime(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal shopID As Integer) As DataTable
        Dim sqlStm As String
        sqlStm = "Select OpenHour, CloseHour From ProductLevel Where ProductLevelID = " & shopID

        Return dbUtil.List(sqlStm, objCnn)
    End Function

#Region "Handle DocDetail, DocDetailTemp"
    ''' <summary>
    ''' Deletes one line by DocDetailID in either DocDetail or DocDetailTemp, within the caller's
    ''' transaction.
    ''' </summary>
    Public Shared Function DeleteDocumentDetail(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal docID As Integer, ByVal docShopID As Integer, _
                                                ByVal docDetailID As Integer, ByVal IsInTempTable As Boolean) As Integer
        Dim sqlStm As String
        Dim strTable As String

        If IsInTempTable Then
            strTable = " DocDetailTemp "
        Else
            strTable = " DocDetail "
        End If

        sqlStm = "Delete From " & strTable & _
                 "Where DocDetailID = " & docDetailID & " AND DocumentID = " & docID & " AND ShopID = " & docShopID

        Return dbUtil.sqlExecute(sqlStm, objCnn, objTrans)

    End Function

    ''' <summary>
    ''' groupOfDocDetailID is placed inside IN (...), so it must be a non-empty comma-separated list
    ''' of IDs. Only lines of the given document are touched.
    ''' </summary>
    Public Shared Function DeleteDocumentDetail(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal docID As Integer, ByVal docShopID As Integer, _
                                                ByVal groupOfDocDetailID As String, ByVal IsInTempTable As Boolean) As Integer
        Dim sqlStm As String
        Dim strTable As String

        If IsInTempTable Then
            strTable = " DocDetailTemp "
        Else
            strTable = " DocDetail "
        End If

        sqlStm = "Delete From " & strTable & _
                 "Where DocDetailID IN (" & groupOfDocDetailID & ") AND DocumentID = " & docID & " AND ShopID = " & docShopID

        Return dbUtil.sqlExecute(sqlStm, objCnn, objTrans)

    End Function

    ''' <summary>
    ''' Removes every line of the document from the chosen table and leaves the header row alone.
    ''' </summary>
    Public Shared Function DeleteAllDocumentDetail(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal docID As Integer, ByVal docShopID As Integer, _
                                                   ByVal IsInTempTable As Boolean) As Integer
        Dim sqlStm As String
        Dim strTable As String

        If IsInTempTable Then
            strTable = " DocDetailTemp "
        Else
            strTable = " DocDetail "
        End If

        sqlStm = "Delete From " & strTable & _
                 "Where DocumentID = " & docID & " AND ShopID = " & docShopID

        Return dbUtil.sqlExecute(sqlStm, objCnn, objTrans)

    End Function

    ''' <summary>
    ''' Gives the next line number as the highest DocDetailID plus 1 for that document. It reads
    ''' through objTrans, so lines added earlier in the same transaction count.
    ''' </summary>
    Public Shared Function GetNewDocDetailID(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal docID As Integer, _
                                      ByVal docShopID As Integer, ByVal IsInTempTable As Boolean) As Integer
        Dim tblData As DataTable
        Dim sqlStm As String
        Dim strTable As String

        If IsInTempTable Then
            strTable = " DocDetailTemp "
        Else
            strTable = " DocDetail "
        End If

        sqlStm = "Select Max(DocDetailID) as NewDocDetailID From " & strTable & "Where DocumentID = " & docID & _
                 " AND ShopID = " & docShopID

        tblData = dbUtil.List(sqlStm, objCnn, objTrans)

        ' MAX over no rows still returns one row holding NULL, so a document with no lines gets 1.
        ' For example, existing lines up to 7 give 8.
        If tblData.Rows.Count = 0 Then
            Return 1
        Else
            If Not IsDBNull(tblData.Rows(0).Item("NewDocDetailID")) Then
                Return (tblData.Rows(0).Item("NewDocDetailID") + 1)
            Else
                Return 1
            End If
        End If
    End Function

    ''' <summary>
    ''' Deletes every line of the document that carries this material, whatever its unit or price.
    ''' </summary>
    Public Shared Function DeleteDocumentDetailFromMaterial(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal docID As Integer, ByVal docShopID As Integer, _
                                                            ByVal materialID As Integer, ByVal IsInTempTable As Boolean) As Integer
        Dim sqlStm As String
        Dim strTable As String

        If IsInTempTable Then
            strTable = " DocDetailTemp "
        Else
            strTable = " DocDetail "
        End If

        sqlStm = "Delete From " & strTable & _
                 "Where ProductID = " & materialID & " AND DocumentID = " & docID & " AND ShopID = " & docShopID

        Return dbUtil.sqlExecute(sqlStm, objCnn, objTrans)

    End Function

    ''' <summary>
    ''' groupOfMaterialID is placed inside IN (...) as given, so it must be a non-empty
    ''' comma-separated list of material IDs.
    ''' </summary>
    Public Shared Function DeleteDocumentDetailFromMaterial(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal docID As Integer, ByVal docShopID As Integer, _
                                                            ByVal groupOfMaterialID As String, ByVal IsInTempTable As Boolean) As Integer
        Dim sqlStm As String
        Dim strTable As String

        If IsInTempTable Then
            strTable = " DocDetailTemp "
        Else
            strTable = " DocDetail "
        End If

        sqlStm = "Delete From " & strTable & _
                 "Where ProductID IN (" & groupOfMaterialID & ") AND DocumentID = " & docID & " AND ShopID = " & docShopID

        Return dbUtil.sqlExecute(sqlStm, objCnn, objTrans)

    End Function

    ''' <summary>
    ''' Sets the DefaultInCompare flag on the document's lines. A docDetailID of -1 applies it to
    ''' every line. Any other value applies it to that line only.
    ''' </summary>
    Public Shared Function UpdateDefaultInCompareInDocDetail(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, _
                                                             ByVal docID As Integer, ByVal docShopID As Integer, ByVal docDetailID As Integer,
                                                             ByVal defaultInCompare As Integer, ByVal isInTempTable As Boolean) As Integer
        Dim sqlStm As String
        Dim strTable As String
        If isInTempTable Then
            strTable = "DocDetailTemp"
        Else
            strTable = "DocDetail"
        End If
        sqlStm = "Update " & strTable & " Set DefaultInCompare = " & defaultInCompare & " Where DocumentID = " & docID & " AND ShopID = " & docShopID
        If Not docDetailID = -1 Then
            sqlStm = sqlStm & " AND DocDetailID = " & docDetailID
        End If
        Return dbUtil.sqlExecute(sqlStm, objCnn, objTrans)
    End Function

    ''' <summary>
    ''' Copies UnitSmallAmount into the comparison column that fits docForm, and sets
    ''' DefaultInCompare to 1 on all lines of the document.
    ''' </summary>
    Public Shared Function UpdateCompareSmallAmountInDocDetailWhenApproveDocument(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                                                                                  ByVal objTrans As MySqlTransaction, _
                                                                                  ByVal docID As Integer, ByVal docShopID As Integer, _
                                                                                  ByVal isInTempTable As Boolean, _
                                                                                  ByVal docForm As Document_Data.DocumentFormType) As Integer
        Dim colName As String
        colName = SetColunmNameForComapreAmount(docForm)
        ' Forms with no mapped column leave the function at once. The Integer result is then 0 and
        ' no row changes.
        If colName = "" Then
            Exit Function
        End If

        Dim sqlStm As String
        Dim strTable As String

        If isInTempTable Then
            strTable = "DocDetailTemp"
        Else
            strTable = "DocDetail"
        End If

        ' For example, with InputStockFromBuySupplierForm each line's ROSmallAmount takes the
        ' value of its own UnitSmallAmount.
        sqlStm = "Update " & strTable & " Set " & colName & " = UnitSmallAmount, DefaultInCompare = 1 Where DocumentID = " & docID & " AND ShopID = " & docShopID

        Return dbUtil.sqlExecute(sqlStm, objCnn, objTrans)
    End Function

    ''' <summary>
    ''' Maps a document form to the column that holds its comparison amount. Any form not listed
    ''' returns an empty string, and the caller treats that as "nothing to update".
    ''' </summary>
    Private Shared Function SetColunmNameForComapreAmount(ByVal docForm As Document_Data.DocumentFormType) As String
        Select Case docForm
            Case Document_Data.DocumentFormType.InputStockFromBuySupplierForm, Document_Data.DocumentFormType.ADJUSTSTOCK, _
                Document_Data.DocumentFormType.ADJUSTEXPIREDPRODUCTFORM, Document_Data.DocumentFormType.PayBillForm
                Return "ROSmallAmount"
            Case Document_Data.DocumentFormType.PrepareConvertProductForm
                Return "PrepareSmallAmount"
            Case Document_Data.DocumentFormType.RequestBuyForm, Document_Data.DocumentFormType.OrderSupplierForm
                Return "RequestSmallAmount"
            Case Document_Data.DocumentFormType.ConvertProductForm, Document_Data.DocumentFormType.ProductOutputForm
                Return "TransferSmallAmount"
            Case Else
                Return ""
        End Select
    End Function
#End Region

End Class
