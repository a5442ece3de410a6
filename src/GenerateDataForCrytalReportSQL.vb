' Builds a scratch table per staff member that lists the documents picked for printing, then joins
' it with document, detail and lookup tables to feed a report. Call CreateSelectDocumentForPrint
' first, then InsertDataInSelectDocumentForPrint once per chosen document, then the GetGroupOf
' queries, and DropSelectDocumentForPrint when finished. The staffID is appended to the table
' name, so each staff member works in a separate table. The remaining helpers look up single
' values and return an empty string or an empty table when nothing matches.
Imports POSMySQL.POSControl.CDBUtil
Imports MySql.Data.MySqlClient

Friend Class GenerateDataForCrytalReportSQL

    Public Shared Function CreateSelectDocumentForPrint(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySqlConnection, _
                                                        ByVal staffID As Integer) As Integer
        Dim SQL As String
        ' Dropping before creating makes the table start empty, so rows from an earlier print run
        ' are discarded; for staffID 7 the table is SelectDocumentForPrint7.
        SQL = "Drop Table If Exists SelectDocumentForPrint" & staffID & ";"
        dbUtil.sqlExecute(SQL, objCnn)
        ' OrderingNo numbers rows 1, 2, 3 in insertion order, and the header query uses it as a
        ' sort key to keep the order in which documents were selected.
        SQL = "Create Table If Not Exists SelectDocumentForPrint" & staffID & _
             " (OrderingNo int NOT NULL Primary Key Auto_Increment," & _
            " DocumentID int NOT NULL," & _
            " DocumentShopID int NOT NULL," & _
            " DocumentTypeID int NOT NULL); "
        dbUtil.sqlExecute(SQL, objCnn)
    End Function

    Public Shared Function DropSelectDocumentForPrint(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySqlConnection, _
                                                      ByVal staffID As Integer) As Integer
        Dim SQL As String
        ' Removes the staff member's scratch table; "If Exists" lets this run even when the table
        ' was never created.
        SQL = "Drop Table If Exists SelectDocumentForPrint" & staffID & ";"
        dbUtil.sqlExecute(SQL, objCnn)
    End Function

    Public Shared Function InsertDataInSelectDocumentForPrint(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, _
                                                              ByVal objCnn As MySqlConnection, ByVal staffID As Integer, _
                                                              ByVal docID As Integer, ByVal docShopID As Integer, _
                                                              ByVal docType As Integer) As Integer
        Dim SQL As String
        ' The table for this staffID must already exist, so CreateSelectDocumentForPrint has to
        ' run first. Nothing stops the same document from being inserted twice, and a second
        ' insert adds a second row.
        SQL = "Insert INTO SelectDocumentForPrint" & staffID & "(DocumentID, DocumentShopID, DocumentTypeID)" & _
        " VALUES (" & docID & ", " & docShopID & ", " & docType & ")"
        dbUtil.sqlExecute(SQL, objCnn)
    End Function

    Public Shared Function GetGroupOfDocument(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySqlConnection, _
                                                    ByVal staffID As Integer, ByVal langID As Integer, _
                                                    ByVal isGroupByToInvID As Boolean) As DataTable
        Dim SQL As String
        Dim strOrderBy As String
        ' The grouping column sorts first and selection order only second. If document A from
        ' inventory 3 is inserted before document B from inventory 2, grouping by ToInvID still
        ' puts B ahead of A.
        If isGroupByToInvID Then
            strOrderBy = " Order By d.ToInvID, sd.OrderingNo, d.DocumentDate, d.DocumentNumber "
        Else
            strOrderBy = " Order By d.ProductLevelID, sd.OrderingNo, d.DocumentDate, d.DocumentNumber "
        End If

        ' Documents are matched on both DocumentID and ShopID. Because DocumentType is
        ' inner-joined on language and ComputerID = 0, a document whose type has no row for langID
        ' is left out of the result.
        SQL = "Select d.*, dt.DocumentTypeHeader, dt.DocumentTypeName" & _
            " From SelectDocumentForPrint" & staffID & " sd, Document d, DocumentType dt" & _
            " Where d.DocumentID = sd.DocumentID" & _
            " AND d.ShopID = sd.DocumentShopID" & _
            " AND  d.ShopID = dt.ShopID" & _
            " AND  d.DocumentTypeID = dt.DocumentTypeID" & _
            " AND dt.LangID = " & langID & " AND dt.ComputerID = 0 " & strOrderBy

        Dim aList As DataTable = dbUtil.List(SQL, objCnn)
        Return aList
    End Function

    Public Shared Function GetGroupOfDocumentDetail(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySqlConnection, _
                                                    ByVal staffID As Integer) As DataTable
        Dim SQL As String
        ' Detail lines with UnitSmallAmount of zero are skipped, and the inner join on Materials
        ' drops any line whose product has no material row. Sorting by document, shop and detail
        ' id keeps each document's lines together.
        SQL = "Select dd.DocumentID, dd.ShopID, dd.DocDetailID, ProductID, m.MaterialCode, m.MaterialName, " & _
            " ProductDiscount ,ProductDiscountAmount, ProductAmount, ProductTax, ProductTaxType, " & _
            " ProductPricePerUnit, UnitName, ProductNetPrice" & _
            " From SelectDocumentForPrint" & staffID & " sd, DocDetail dd, Materials m" & _
            " Where dd.DocumentID = sd.DocumentID" & _
            " AND dd.ShopID = sd.DocumentShopID" & _
            " AND   dd.ProductID = m.MaterialID" & _
            " AND dd.UnitSmallAmount <> 0" & _
            " Order by dd.DocumentID, dd.ShopID, dd.DocDetailID "

        Dim aList As DataTable = dbUtil.List(SQL, objCnn)
        Return aList
    End Function

    Public Shared Function GetGroupOfDocumentDetailWithMaterialDeptName(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, _
                                                                        ByVal objCnn As MySqlConnection, _
                                                                        ByVal staffID As Integer) As DataTable
        Dim SQL As String
        ' This query matches the plain detail query except that it also joins MaterialDept. Lines
        ' whose material has no matching department row are therefore omitted, not returned with
        ' blank department fields.
        SQL = "Select dd.DocumentID, dd.ShopID, dd.DocDetailID, ProductID, m.MaterialCode, m.MaterialName, " & _
            " ProductDiscount ,ProductDiscountAmount, ProductAmount, ProductTax, ProductTaxType, " & _
            " ProductPricePerUnit, UnitName, ProductNetPrice, md.MaterialDeptCode, md.MaterialDeptName" & _
            " From SelectDocumentForPrint" & staffID & " sd, DocDetail dd, Materials m, MaterialDept md" & _
            " Where dd.DocumentID = sd.DocumentID" & _
            " AND dd.ShopID = sd.DocumentShopID" & _
            " AND   dd.ProductID = m.MaterialID" & _
            " AND m.MaterialDeptID = md.MaterialDeptID" & _
            " AND dd.UnitSmallAmount <> 0" & _
            " Order by dd.DocumentID, dd.ShopID, dd.DocDetailID "

        Dim aList As DataTable = dbUtil.List(SQL, objCnn)
        Return aList
    End Function

    Public Shared Function GetAccountingCode(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, _
                                             ByVal objCnn As MySqlConnection, _
                                             ByVal productLevelID As Integer) As String
        Try
            Dim SQL As String
            ' The productLevelID is used as the CompanyID. The method returns an empty string for
            ' no row, a null AccountingCode, or any exception raised while querying.
            SQL = " Select AccountingCode " & _
                " From CompanyProfile" & _
                " Where CompanyID = " & productLevelID
            Dim productTable As DataTable = dbUtil.List(SQL, objCnn)
            If productTable.Rows.Count() = 0 Then
                Return ""
            End If
            If Not IsDBNull(productTable.Rows(0).Item("AccountingCode")) Then
                Return productTable.Rows(0).Item("AccountingCode")
            Else
                Return ""
            End If
        Catch ex As Exception
            Return ""
        End Try
    End Function

    Public Shared Function GetDocumentNumberHeaderDateAndType _
        (ByVal dbUtil As POSMySQL.POSControl.CDBUtil, _
         ByVal objCnn As MySqlConnection, _
         ByVal docID As Integer, ByVal docShopID As Integer, ByVal langID As Integer) As DataTable
        Dim SQL As String
        ' Selects one document by its ID and shop pair, with its type header in langID. The result
        ' is an empty table when there is no matching document or language row.
        SQL = "Select d.DocumentYear, d.DocumentMonth, " & _
            "d.DocumentNumber, dt.DocumentTypeHeader, d.DocumentDate, d.DocumentTypeID" & _
            " From Document d, DocumentType dt" & _
            " Where d.DocumentID = " & docID & _
            " AND d.ShopID = " & docShopID & _
            " AND  d.DocumentTypeID = dt.DocumentTypeID" & _
            " AND dt.LangID = " & langID & _
            " AND dt.ComputerID = 0" & _
            " AND  dt.ShopID = d.ShopID "

        Dim aList As DataTable = dbUtil.List(SQL, objCnn)
        Return aList
    End Function

    Public Shared Function IsInventoryHasShopForPrintMaterialDept(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, _
                                                            ByVal objCnn As MySqlConnection, _
                                                            ByVal invID As Integer) As Boolean
        Dim SQL As String
        ' Inventory 1 returns True without a query, and so does an ID with no ProductLevel row.
        ' Only a stored IsShop of 0 gives False; for example, an ID whose row has IsShop = 0
        ' returns False.
        If invID = 1 Then
            Return True
        End If
        SQL = "Select IsShop From ProductLevel Where ProductLevelID = " & invID
        Dim deptTable As DataTable = dbUtil.List(SQL, objCnn)
        If deptTable.Rows.Count() = 0 Then
            Return True
        End If
        If deptTable.Rows(0).Item("IsShop") = 0 Then
            Return False
        End If
        Return True
    End Function

    Public Shared Function GetTermOfPayment(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, _
                                             ByVal objCnn As MySqlConnection, _
                                             ByVal termID As Integer, _
                                             ByVal langID As Integer) As String
        Dim SQL As String
        ' Returns the term header in langID, or an empty string when there is no row or the header
        ' is null. Unlike GetAccountingCode, this method does not catch query exceptions, so they
        ' pass to the caller.
        SQL = " Select TermHeader " & _
            " From TermOfPayment " & _
            " Where LangID = " & langID & " AND TermOfPaymentID = " & termID

        Dim termTable As DataTable = dbUtil.List(SQL, objCnn)
        If termTable.Rows.Count() = 0 Then
            Return ""
        End If
        If Not IsDBNull(termTable.Rows(0).Item("TermHeader")) Then
            Return termTable.Rows(0).Item("TermHeader")
        Else
            Return ""
        End If
    End Function

End Class
