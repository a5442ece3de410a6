''' <summary>
''' Keeps the data for a document preview in two in-memory DataTables: a header table with one row
''' per document and a detail table with one row per item line. The two tables are tied only by the
''' DocumentID and DocumentShopID values the caller writes into both; no relation, key or constraint
''' joins them. The constructor builds both schemas. A caller then appends an empty header row with
''' NewDocumentData and fills it by its zero-based position through the Set, Clear and
''' InsertDocDetailSummary methods, while InsertDocDetailData appends detail rows directly. Nothing
''' here computes totals or checks that the tables agree; every value is stored as given.
''' </summary>
Public Class DataTableForCrytalReportDocumentPreview

#Region "Data table"
    ''' <summary>
    ''' Public settings kept alongside the tables; nothing in this class reads or writes them, so
    ''' they hold whatever a caller assigns.
    ''' </summary>
    Public DocumentType As Integer
    Public DocumentForm As Document_Data.DocumentFormType
    Public ReferenceDocumentType As Integer
    Public IsPrintIncludePrice As Boolean
    ''' <summary>
    ''' Header table: one row per document. It is addressed everywhere by row position (docIndex),
    ''' not by DocumentID, so the order of NewDocumentData calls fixes which index means which
    ''' document.
    ''' </summary>
    Public dtDocumentData As DataTable
    ''' <summary>
    ''' Detail table: item lines for every document in one flat table, told apart only by the
    ''' DocumentID and DocumentShopID stored in each row.
    ''' </summary>
    Public dtDocDetail As DataTable

    ''' <summary>
    ''' Builds the schemas at construction, so both tables exist and have all their columns before
    ''' any insert or Set method runs.
    ''' </summary>
    Sub New()
        CreateNewDocDetailDataTable()
    End Sub

    ''' <summary>
    ''' Assigns brand-new DataTable objects to both fields, so calling it again drops every row
    ''' added so far. Any code still holding the old table objects keeps those objects and no longer
    ''' sees later changes.
    ''' </summary>
    Sub CreateNewDocDetailDataTable()
        dtDocumentData = New DataTable
        ' A freshly created table has no columns yet, so this clear removes nothing; the schema
        ' comes entirely from the Add calls below.
        dtDocumentData.Columns.Clear()
        ' Each column is typed, so values assigned later are converted to that type when stored,
        ' and a value that cannot be converted throws at assignment. Columns accept DBNull by
        ' default, and a new row starts with DBNull in every column until a value is written.
        dtDocumentData.Columns.Add("DocumentID", Type.GetType("System.Int32"))
        dtDocumentData.Columns.Add("DocumentShopID", Type.GetType("System.Int32"))
        dtDocumentData.Columns.Add("DocumentTypeID", Type.GetType("System.Int32"))
        dtDocumentData.Columns.Add("DocumentTypeName", Type.GetType("System.String"))
        dtDocumentData.Columns.Add("DocumentNumber", Type.GetType("System.String"))
        dtDocumentData.Columns.Add("InventoryName", Type.GetType("System.String"))
        dtDocumentData.Columns.Add("ToInventoryName", Type.GetType("System.String"))
        ' DocumentDate is always written by SetDocumentData, while the other two date columns
        ' below are filled only by their own Set methods and otherwise stay DBNull.
        dtDocumentData.Columns.Add("DocumentDate", Type.GetType("System.DateTime"))
        dtDocumentData.Columns.Add("ReferenceDocumentNumber", Type.GetType("System.String"))
        ' Filled only by SetDocumentRefDocDate or ClearDocumentRefDocDate, never by
        ' SetDocumentData, so a document without a reference date keeps a null here instead of a
        ' placeholder date.
        dtDocumentData.Columns.Add("ReferenceDocumentDate", Type.GetType("System.DateTime"))
        dtDocumentData.Columns.Add("TermOfPayment", Type.GetType("System.String"))
        ' Like ReferenceDocumentDate, this column is handled only by its own Set and Clear pair.
        dtDocumentData.Columns.Add("DueDate", Type.GetType("System.DateTime"))
        dtDocumentData.Columns.Add("InvoiceReference", Type.GetType("System.String"))
        dtDocumentData.Columns.Add("DocumentNote", Type.GetType("System.String"))
        dtDocumentData.Columns.Add("CompanyName", Type.GetType("System.String"))
        dtDocumentData.Columns.Add("CompanyAddress1", Type.GetType("System.String"))
        dtDocumentData.Columns.Add("CompanyAddress2", Type.GetType("System.String"))
        dtDocumentData.Columns.Add("CompanyCity", Type.GetType("System.String"))
        dtDocumentData.Columns.Add("CompanyProvinceName", Type.GetType("System.String"))
        dtDocumentData.Columns.Add("CompanyZipCode", Type.GetType("System.String"))
        dtDocumentData.Columns.Add("CompanyTelephone", Type.GetType("System.String"))
        dtDocumentData.Columns.Add("CompanyFax", Type.GetType("System.String"))
        dtDocumentData.Columns.Add("AccountingCode", Type.GetType("System.String"))
        dtDocumentData.Columns.Add("FromAccountingCode", Type.GetType("System.String"))
        dtDocumentData.Columns.Add("VendorCode", Type.GetType("System.String"))
        dtDocumentData.Columns.Add("VendorName", Type.GetType("System.String"))
        dtDocumentData.Columns.Add("VendorAddress1", Type.GetType("System.String"))
        dtDocumentData.Columns.Add("VendorAddress2", Type.GetType("System.String"))
        dtDocumentData.Columns.Add("VendorCity", Type.GetType("System.String"))
        dtDocumentData.Columns.Add("VendorProvinceName", Type.GetType("System.String"))
        dtDocumentData.Columns.Add("VendorZipCode", Type.GetType("System.String"))
        dtDocumentData.Columns.Add("VendorTelephone", Type.GetType("System.String"))
        dtDocumentData.Columns.Add("VendorMobile", Type.GetType("System.String"))
        dtDocumentData.Columns.Add("VendorFax", Type.GetType("System.String"))
        dtDocumentData.Columns.Add("InsertStaffCode", Type.GetType("System.String"))
        dtDocumentData.Columns.Add("InsertStaffFirstName", Type.GetType("System.String"))
        dtDocumentData.Columns.Add("InsertStaffLastName", Type.GetType("System.String"))
        dtDocumentData.Columns.Add("UpdateStaffCode", Type.GetType("System.String"))
        dtDocumentData.Columns.Add("UpdateStaffFirstName", Type.GetType("System.String"))
        dtDocumentData.Columns.Add("UpdateStaffLastName", Type.GetType("System.String"))
        dtDocumentData.Columns.Add("ApproveStaffCode", Type.GetType("System.String"))
        dtDocumentData.Columns.Add("ApproveStaffFirstName", Type.GetType("System.String"))
        dtDocumentData.Columns.Add("ApproveStaffLastName", Type.GetType("System.String"))
        dtDocumentData.Columns.Add("CancelStaffCode", Type.GetType("System.String"))
        dtDocumentData.Columns.Add("CancelStaffFirstName", Type.GetType("System.String"))
        dtDocumentData.Columns.Add("CancelStaffLastName", Type.GetType("System.String"))
        dtDocumentData.Columns.Add("ReceiveStaffCode", Type.GetType("System.String"))
        dtDocumentData.Columns.Add("ReceiveStaffFirstName", Type.GetType("System.String"))
        dtDocumentData.Columns.Add("ReceiveStaffLastName", Type.GetType("System.String"))
        ' Header totals are written only by InsertDocDetailSummary. They are not summed from
        ' dtDocDetail, so they match the detail lines only if the caller passes matching figures.
        dtDocumentData.Columns.Add("SubTotal", Type.GetType("System.Decimal"))
        dtDocumentData.Columns.Add("Discount", Type.GetType("System.Decimal"))
        dtDocumentData.Columns.Add("TotalPrice", Type.GetType("System.Decimal"))
        dtDocumentData.Columns.Add("TotalVAT", Type.GetType("System.Decimal"))
        dtDocumentData.Columns.Add("GrandTotal", Type.GetType("System.Decimal"))

        ' Rebuilt the same way as the header table; any earlier detail rows are discarded with the
        ' old object.
        dtDocDetail = New DataTable
        dtDocDetail.Columns.Clear()
        ' These two columns repeat the header's DocumentID and DocumentShopID and are the only
        ' link from a detail row back to its document.
        dtDocDetail.Columns.Add("DocumentID", Type.GetType("System.Int32"))
        dtDocDetail.Columns.Add("DocumentShopID", Type.GetType("System.Int32"))
        dtDocDetail.Columns.Add("DocDetailID", Type.GetType("System.Int32"))
        dtDocDetail.Columns.Add("MaterialCode", Type.GetType("System.String"))
        dtDocDetail.Columns.Add("MaterialName", Type.GetType("System.String"))
        dtDocDetail.Columns.Add("Amount", Type.GetType("System.Decimal"))
        dtDocDetail.Columns.Add("UnitName", Type.GetType("System.String"))
        dtDocDetail.Columns.Add("PricePerUnit", Type.GetType("System.Decimal"))
        dtDocDetail.Columns.Add("Price", Type.GetType("System.Decimal"))
        dtDocDetail.Columns.Add("Discount", Type.GetType("System.Decimal"))
        dtDocDetail.Columns.Add("MaterialVAT", Type.GetType("System.Decimal"))
        dtDocDetail.Columns.Add("TotalPrice", Type.GetType("System.Decimal"))
    End Sub

    ''' <summary>
    ''' Appends one detail row from the given values. No key is defined, so duplicate lines are
    ''' kept, and a docID with no header row is still accepted.
    ''' </summary>
    Friend Sub InsertDocDetailData(ByVal docID As Integer, _
                        ByVal docShopID As Integer, _
                        ByVal materialCode As String, _
                        ByVal materialName As String, _
                        ByVal amount As Decimal, _
                        ByVal unitName As String, _
                        ByVal pricePerUnit As Decimal, _
                        ByVal price As Decimal, _
                        ByVal discount As Decimal, _
                        ByVal materialVAT As Decimal, _
                        ByVal totalPrice As Decimal)
        Dim rowData As DataRow
        rowData = dtDocDetail.NewRow
        rowData.Item("DocumentID") = docID
        rowData.Item("DocumentShopID") = docShopID
        rowData.Item("MaterialCode") = materialCode
        rowData.Item("MaterialName") = materialName
        rowData.Item("Amount") = amount
        rowData.Item("UnitName") = unitName
        rowData.Item("PricePerUnit") = pricePerUnit
        rowData.Item("Price") = price
        rowData.Item("Discount") = discount
        rowData.Item("MaterialVAT") = materialVAT
        rowData.Item("TotalPrice") = totalPrice
        ' The row only becomes part of the table here; before Add it was a detached row built from
        ' the table's schema.
        dtDocDetail.Rows.Add(rowData)
    End Sub

    ''' <summary>
    ''' Writes the five total columns onto the header row at position docIndex, overwriting any
    ''' totals already there. For example, after two NewDocumentData calls, docIndex 1 is the second
    ''' row, and docIndex 2 throws IndexOutOfRangeException because the row does not exist yet.
    ''' </summary>
    Friend Sub InsertDocDetailSummary(ByVal docIndex As Integer, _
                            ByVal docID As Integer, _
                            ByVal docShopID As Integer, _
                            ByVal subTotal As Decimal, _
                            ByVal discount As Decimal, _
                            ByVal totalPrice As Decimal, _
                            ByVal totalVAT As Decimal, _
                            ByVal grandTotal As Decimal)
        dtDocumentData.Rows(docIndex).Item("SubTotal") = subTotal
        dtDocumentData.Rows(docIndex).Item("Discount") = discount
        dtDocumentData.Rows(docIndex).Item("TotalPrice") = totalPrice
        dtDocumentData.Rows(docIndex).Item("TotalVAT") = totalVAT
        dtDocumentData.Rows(docIndex).Item("GrandTotal") = grandTotal
    End Sub

    ''' <summary>
    ''' Appends an all-DBNull header row; its position is Rows.Count minus one before the call
    ''' returns. Every method that takes docIndex needs this row to exist first.
    ''' </summary>
    Friend Sub NewDocumentData()
        Dim rowData As DataRow
        rowData = dtDocumentData.NewRow
        ' Added immediately and empty, so a later Set call changes the stored row in place rather
        ' than building a detached copy.
        dtDocumentData.Rows.Add(rowData)
    End Sub

    ''' <summary>
    ''' Fills the identifying and text columns of an existing header row. The two optional dates,
    ''' the party blocks, the staff blocks and the totals are set by separate methods, so a row
    ''' filled only here still has DBNull in those columns.
    ''' </summary>
    Friend Sub SetDocumentData(ByVal docIndex As Integer, _
                               ByVal docID As Integer, _
                               ByVal docShopID As Integer, _
                               ByVal docTypeID As Integer, _
                               ByVal docTypeName As String, _
                               ByVal docNumber As String, _
                               ByVal invName As String, _
                               ByVal toInvName As String, _
                               ByVal docDate As Date, _
                               ByVal refDocNumber As String, _
                               ByVal termOfPayment As String, _
                               ByVal invoiceRef As String, _
                               ByVal docNote As String)
        dtDocumentData.Rows(docIndex).Item("DocumentID") = docID
        dtDocumentData.Rows(docIndex).Item("DocumentShopID") = docShopID
        dtDocumentData.Rows(docIndex).Item("DocumentTypeID") = docTypeID
        dtDocumentData.Rows(docIndex).Item("DocumentTypeName") = docTypeName
        dtDocumentData.Rows(docIndex).Item("DocumentNumber") = docNumber
        dtDocumentData.Rows(docIndex).Item("InventoryName") = invName
        dtDocumentData.Rows(docIndex).Item("ToInventoryName") = toInvName
        dtDocumentData.Rows(docIndex).Item("DocumentDate") = docDate
        dtDocumentData.Rows(docIndex).Item("ReferenceDocumentNumber") = refDocNumber
        dtDocumentData.Rows(docIndex).Item("TermOfPayment") = termOfPayment
        dtDocumentData.Rows(docIndex).Item("InvoiceReference") = invoiceRef
        dtDocumentData.Rows(docIndex).Item("DocumentNote") = docNote
    End Sub

    ''' <summary>
    ''' Writes a due date into the row at docIndex, replacing whatever was there.
    ''' </summary>
    Friend Sub SetDocumentDueDate(ByVal docIndex As Integer, _
                               ByVal dueDate As Date)
        dtDocumentData.Rows(docIndex).Item("DueDate") = dueDate
    End Sub

    ''' <summary>
    ''' Writes DBNull rather than a default Date, so the column reads as null. This only changes
    ''' anything if a due date was set on that row before, since a new row already holds DBNull.
    ''' </summary>
    Friend Sub ClearDocumentDueDate(ByVal docIndex As Integer)
        dtDocumentData.Rows(docIndex).Item("DueDate") = DBNull.Value
    End Sub

    ''' <summary>
    ''' Counterpart of SetDocumentDueDate for the reference document date, using the same
    ''' overwrite-by-position rule.
    ''' </summary>
    Friend Sub SetDocumentRefDocDate(ByVal docIndex As Integer, _
                               ByVal refDocDate As Date)
        dtDocumentData.Rows(docIndex).Item("ReferenceDocumentDate") = refDocDate
    End Sub

    ''' <summary>
    ''' Resets the reference date to DBNull, so a reused row does not keep the date of an earlier
    ''' document.
    ''' </summary>
    Friend Sub ClearDocumentRefDocDate(ByVal docIndex As Integer)
        dtDocumentData.Rows(docIndex).Item("ReferenceDocumentDate") = DBNull.Value
    End Sub

    ''' <summary>
    ''' Writes the company block and both accounting codes onto the header row; every argument is
    ''' assigned, so a call replaces the whole block at once.
    ''' </summary>
    Friend Sub SetDocumentCompanyData(ByVal docIndex As Integer, _
                                      ByVal companyName As String, _
                                      ByVal companyAddr1 As String, _
                                      ByVal companyAddr2 As String, _
                                      ByVal companyCity As String, _
                                      ByVal provinceName As String, _
                                      ByVal companyZipCode As String, _
                                      ByVal companyTelephone As String, _
                                      ByVal companyFax As String, _
                                      ByVal accountCode As String, _
                                      ByVal fromAccountCode As String)
        dtDocumentData.Rows(docIndex).Item("CompanyName") = companyName
        dtDocumentData.Rows(docIndex).Item("CompanyAddress1") = companyAddr1
        dtDocumentData.Rows(docIndex).Item("CompanyAddress2") = companyAddr2
        dtDocumentData.Rows(docIndex).Item("CompanyCity") = companyCity
        dtDocumentData.Rows(docIndex).Item("CompanyProvinceName") = provinceName
        dtDocumentData.Rows(docIndex).Item("CompanyZipCode") = companyZipCode
        dtDocumentData.Rows(docIndex).Item("CompanyTelephone") = companyTelephone
        dtDocumentData.Rows(docIndex).Item("CompanyFax") = companyFax
        dtDocumentData.Rows(docIndex).Item("AccountingCode") = accountCode
        dtDocumentData.Rows(docIndex).Item("FromAccountingCode") = fromAccountCode
    End Sub

    ''' <summary>
    ''' Writes the vendor block onto the header row. The province argument goes to
    ''' VendorProvinceName, separate from the CompanyProvinceName column set by
    ''' SetDocumentCompanyData.
    ''' </summary>
    Friend Sub SetDocumentVendorData(ByVal docIndex As Integer, _
                                     ByVal vendorCode As String, _
                                     ByVal vendorName As String, _
                                     ByVal vendorAddr1 As String, _
                                     ByVal vendorAddr2 As String, _
                                     ByVal vendorCity As String, _
                                     ByVal provinceName As String, _
                                     ByVal vendorZipCode As String, _
                                     ByVal vendorTelephone As String, _
                                     ByVal vendorMobile As String, _
                                     ByVal vendorFax As String)
        dtDocumentData.Rows(docIndex).Item("VendorCode") = vendorCode
        dtDocumentData.Rows(docIndex).Item("VendorName") = vendorName
        dtDocumentData.Rows(docIndex).Item("VendorAddress1") = vendorAddr1
        dtDocumentData.Rows(docIndex).Item("VendorAddress2") = vendorAddr2
        dtDocumentData.Rows(docIndex).Item("VendorCity") = vendorCity
        dtDocumentData.Rows(docIndex).Item("VendorProvinceName") = provinceName
        dtDocumentData.Rows(docIndex).Item("VendorZipCode") = vendorZipCode
        dtDocumentData.Rows(docIndex).Item("VendorTelephone") = vendorTelephone
        dtDocumentData.Rows(docIndex).Item("VendorMobile") = vendorMobile
        dtDocumentData.Rows(docIndex).Item("VendorFax") = vendorFax
    End Sub

    ''' <summary>
    ''' Stores the staff code and names under the Insert prefix. The other staff methods below
    ''' follow the same three-column pattern for their own prefixes.
    ''' </summary>
    Friend Sub SetDocumentInsertStaffData(ByVal docIndex As Integer, _
                                        ByVal staffCode As String, _
                                        ByVal staffFirstName As String, _
                                        ByVal staffLastName As String)
        dtDocumentData.Rows(docIndex).Item("InsertStaffCode") = staffCode
        dtDocumentData.Rows(docIndex).Item("InsertStaffFirstName") = staffFirstName
        dtDocumentData.Rows(docIndex).Item("InsertStaffLastName") = staffLastName
    End Sub

    Friend Sub SetDocumentUpdateStaffData(ByVal docIndex As Integer, _
                                        ByVal staffCode As String, _
                                        ByVal staffFirstName As String, _
                                        ByVal staffLastName As String)
        dtDocumentData.Rows(docIndex).Item("UpdateStaffCode") = staffCode
        dtDocumentData.Rows(docIndex).Item("UpdateStaffFirstName") = staffFirstName
        dtDocumentData.Rows(docIndex).Item("UpdateStaffLastName") = staffLastName
    End Sub

    Friend Sub SetDocumentApproveStaffData(ByVal docIndex As Integer, _
                                        ByVal staffCode As String, _
                                        ByVal staffFirstName As String, _
                                        ByVal staffLastName As String)
        dtDocumentData.Rows(docIndex).Item("ApproveStaffCode") = staffCode
        dtDocumentData.Rows(docIndex).Item("ApproveStaffFirstName") = staffFirstName
        dtDocumentData.Rows(docIndex).Item("ApproveStaffLastName") = staffLastName
    End Sub

    ''' <summary>
    ''' Copies the three Insert staff values into the Approve columns as they stand at call time. It
    ''' must run after SetDocumentInsertStaffData, or it copies DBNull, and later changes to the
    ''' Insert columns are not carried over.
    ''' </summary>
    Friend Sub SetDocumentApproveStaffDataToInputStaffdata(ByVal docIndex As Integer)
        dtDocumentData.Rows(docIndex).Item("ApproveStaffCode") = dtDocumentData.Rows(docIndex).Item("InsertStaffCode")
        dtDocumentData.Rows(docIndex).Item("ApproveStaffFirstName") = dtDocumentData.Rows(docIndex).Item("InsertStaffFirstName")
        dtDocumentData.Rows(docIndex).Item("ApproveStaffLastName") = dtDocumentData.Rows(docIndex).Item("InsertStaffLastName")
    End Sub

    ''' <summary>
    ''' Same pattern as the other staff setters, writing the Cancel columns of the row at docIndex.
    ''' </summary>
    Friend Sub SetDocumentCancelStaffData(ByVal docIndex As Integer, _
                                        ByVal staffCode As String, _
                                        ByVal staffFirstName As String, _
                                        ByVal staffLastName As String)
        dtDocumentData.Rows(docIndex).Item("CancelStaffCode") = staffCode
        dtDocumentData.Rows(docIndex).Item("CancelStaffFirstName") = staffFirstName
        dtDocumentData.Rows(docIndex).Item("CancelStaffLastName") = staffLastName
    End Sub

    ''' <summary>
    ''' Same pattern again for the Receive columns. Like every staff setter, it throws if docIndex
    ''' is not an existing header row.
    ''' </summary>
    Friend Sub SetDocumentReceiveStaffData(ByVal docIndex As Integer, _
                                        ByVal staffCode As String, _
                                        ByVal staffFirstName As String, _
                                        ByVal staffLastName As String)
        dtDocumentData.Rows(docIndex).Item("ReceiveStaffCode") = staffCode
        dtDocumentData.Rows(docIndex).Item("ReceiveStaffFirstName") = staffFirstName
        dtDocumentData.Rows(docIndex).Item("ReceiveStaffLastName") = staffLastName
    End Sub

#End Region

End Class
