' Builds the data that a Crystal Reports document preview or printout is filled from, starting
' from a document batch, a list of request/prepare batches, or raw document keys. The batch
' overloads load the batch details, flatten the documents they hold into three parallel arrays of
' document ID, shop ID and type ID, and pass these to InitailDocumentDataForCrytalReport. That
' function stages the keys in the database under the current staff ID and reads back grouped
' headers and detail lines. It then fills the DataTableForCrytalReportDocumentPreview one document
' at a time with branch, reference, company, vendor, staff and priced detail data. Success comes
' back as a Boolean, and failure text travels in resultText.
Imports POSMySQL.POSControl
Imports POSDBSQLFront

Module DataForCrytalReportModule

    ''' <summary>
    ''' Loads one batch by its ID and shop ID, then passes the filled DocumentBatch_Data to the
    ''' overload below. If loading fails, False is returned at once, resultText holds whatever the
    ''' loader wrote, and previewForCrytalReport is left untouched.
    ''' </summary>
    Friend Function GenerateDataForPrintDocumentBatch(ByVal clsVariable As ClassGlobalVariable, ByVal docBatchID As Integer, ByVal docBatchShopID As Integer, ByVal isDisplayCost As Boolean, ByVal previewFunction As Integer, ByRef previewForCrytalReport As DataTableForCrytalReportDocumentPreview, ByRef resultText As String) As Boolean
        Dim docBatchData As New DocumentBatch_Data

        If LoadDocumentBatchDetail(clsVariable, docBatchID, docBatchShopID, 0, 0, True, False, docBatchData, resultText) = False Then
            Return False
        End If
        Return GenerateDataForPrintDocumentBatch(clsVariable, docBatchData, isDisplayCost, previewFunction, previewForCrytalReport, resultText)
    End Function

    ''' <summary>
    ''' Prints every document in the batch whatever its type. The request/prepare overload, by
    ''' contrast, filters by batch type. Here isGroupByToInvID is always passed as False.
    ''' </summary>
    Friend Function GenerateDataForPrintDocumentBatch(ByVal clsVariable As ClassGlobalVariable, ByVal docBatchData As DocumentBatch_Data, ByVal isDisplayCost As Boolean, ByVal previewFunction As Integer, ByRef previewForCrytalReport As DataTableForCrytalReportDocumentPreview, ByRef resultText As String) As Boolean
        ' The arrays start empty (upper bound -1) so the loop can grow them one slot at a time.
        ' With an empty DocumentInBatchList they reach the report builder with length zero, and no
        ' document key is inserted.
        Dim arrDocID(-1) As Integer
        Dim arrDocShopID(-1) As Integer
        Dim arrDocTypeID(-1) As Integer


        For Each docIB As DocumentInBatchDetail_Data In docBatchData.DocumentInBatchList
            ' Each ReDim Preserve adds one slot, and the value goes into the new last slot. The
            ' three arrays grow in step, so index k in each describes the same document. For
            ' example, after two documents all three have length 2, and index 1 holds the second
            ' document's keys.
            ReDim Preserve arrDocID(arrDocID.Length)
            arrDocID(arrDocID.Length - 1) = docIB.DocumentID
            ReDim Preserve arrDocShopID(arrDocShopID.Length)
            arrDocShopID(arrDocShopID.Length - 1) = docIB.DocumentShopID
            ReDim Preserve arrDocTypeID(arrDocTypeID.Length)
            arrDocTypeID(arrDocTypeID.Length - 1) = docIB.DocumentTypeID
        Next

        Return InitailDocumentDataForCrytalReport(clsVariable, arrDocID, arrDocShopID, arrDocTypeID, False, isDisplayCost, previewFunction, previewForCrytalReport, resultText)

    End Function

    ''' <summary>
    ''' requestBatchID and requestBatchShopID are parallel: element i of each identifies one batch,
    ''' so the shop array must be at least as long as the ID array or indexing throws. Batches are
    ''' loaded in order. The first failed load ends the call with False and the loader's resultText,
    ''' and batches already loaded are discarded.
    ''' </summary>
    Friend Function GenerateDataForPrintRequestAndPrepareBatch(ByVal clsVariable As ClassGlobalVariable, ByVal requestBatchID As Integer(), ByVal requestBatchShopID As Integer(), ByVal isDisplayCost As Boolean, ByVal previewFunction As Integer, ByVal isPrintPrepareDoc As Boolean, ByRef previewForCrytalReport As DataTableForCrytalReportDocumentPreview, ByRef resultText As String) As Boolean
        Dim requestBatchDataList As New List(Of RequestAndPrepareBatch_Data)
        Dim requestBatchData As RequestAndPrepareBatch_Data

        For i As Integer = 0 To requestBatchID.Length - 1
            requestBatchData = New RequestAndPrepareBatch_Data
            If RequestPrepareBatchModule.LoadRequestPrepareDocumentBatchDetail(clsVariable, requestBatchID(i), requestBatchShopID(i), 0, 0, requestBatchData, resultText) = False Then
                Return False
            End If
            requestBatchDataList.Add(requestBatchData)
        Next

        ' Every requested batch loaded, so the whole list is handed to the list overload, which
        ' picks the documents to print.
        Return GenerateDataForPrintRequestAndPrepareBatch(clsVariable, requestBatchDataList, isDisplayCost, previewFunction, isPrintPrepareDoc, previewForCrytalReport, resultText)

    End Function

    ''' <summary>
    ''' For each batch, isPrintPrepareDoc selects either the prepare-matrix batch or the request
    ''' batch. Only documents whose DocumentTypeID equals that batch's BatchType are kept, and other
    ''' documents listed in the batch are skipped. The same flag is forwarded as isGroupByToInvID to
    ''' the header query.
    ''' </summary>
    Friend Function GenerateDataForPrintRequestAndPrepareBatch(ByVal clsVariable As ClassGlobalVariable, ByVal requestBatchDataList As List(Of RequestAndPrepareBatch_Data), ByVal isDisplayCost As Boolean, ByVal previewFunction As Integer, ByVal isPrintPrepareDoc As Boolean, ByRef previewForCrytalReport As DataTableForCrytalReportDocumentPreview, ByRef resultText As String) As Boolean
        Dim arrDocID(-1) As Integer
        Dim arrDocShopID(-1) As Integer
        Dim arrDocTypeID(-1) As Integer
        ' Reassigned for each batch, so every batch is filtered by its own BatchType while the
        ' kept documents of all batches go into one shared set of arrays.
        Dim documentTypeSearch As Integer

        For Each requestBatchData As RequestAndPrepareBatch_Data In requestBatchDataList
            Dim documentInBatchDetailList As List(Of DocumentInBatchDetail_Data)
            If isPrintPrepareDoc = True Then
                documentInBatchDetailList = requestBatchData.PrepareMatrixBatchData.BatchData.DocumentInBatchList
                documentTypeSearch = requestBatchData.PrepareMatrixBatchData.BatchData.BatchType
            Else
                documentInBatchDetailList = requestBatchData.RequestBatchData.DocumentInBatchList
                documentTypeSearch = requestBatchData.RequestBatchData.BatchType
            End If

            For Each docIB As DocumentInBatchDetail_Data In documentInBatchDetailList
                If docIB.DocumentTypeID = documentTypeSearch Then
                    ReDim Preserve arrDocID(arrDocID.Length)
                    arrDocID(arrDocID.Length - 1) = docIB.DocumentID
                    ReDim Preserve arrDocShopID(arrDocShopID.Length)
                    arrDocShopID(arrDocShopID.Length - 1) = docIB.DocumentShopID
                    ReDim Preserve arrDocTypeID(arrDocTypeID.Length)
                    arrDocTypeID(arrDocTypeID.Length - 1) = docIB.DocumentTypeID
                End If
            Next
        Next

        Return InitailDocumentDataForCrytalReport(clsVariable, arrDocID, arrDocShopID, arrDocTypeID, isPrintPrepareDoc, isDisplayCost, previewFunction, previewForCrytalReport, resultText)

    End Function

    ''' <summary>
    ''' The main builder. docID, docShopID and docTypeID are parallel arrays read at the same index,
    ''' so the shop and type arrays must be at least as long as docID. previewForCrytalReport is
    ''' replaced at the start, which drops any earlier content even when the call fails. On an
    ''' exception, the partly filled object stays in the ByRef argument, resultText receives the
    ''' exception text, and False is returned.
    ''' </summary>
    Friend Function InitailDocumentDataForCrytalReport(ByVal clsVariable As ClassGlobalVariable, ByVal docID() As Integer, ByVal docShopID() As Integer, ByVal docTypeID() As Integer, ByVal isGroupByToInvID As Boolean, ByVal isDisplayCost As Boolean, ByVal previewFunction As Integer, ByRef previewForCrytalReport As DataTableForCrytalReportDocumentPreview, ByRef resultText As String) As Boolean
        previewForCrytalReport = New DataTableForCrytalReportDocumentPreview

        Try
            'Create data to select
            GenerateDataForCrytalReportSQL.CreateSelectDocumentForPrint(clsVariable.DocDBUtil, clsVariable.DocConn, clsVariable.DocCurrentStaffData.iStaffID)
            ' CreateSelectDocumentForPrint runs first, then each key triple is inserted under the
            ' current staff ID. The header and detail queries below are given that same staff ID
            ' and run only after every key has been inserted, so this order must hold.
            For i As Integer = 0 To docID.Length - 1
                GenerateDataForCrytalReportSQL.InsertDataInSelectDocumentForPrint(clsVariable.DocDBUtil, clsVariable.DocConn, clsVariable.DocCurrentStaffData.iStaffID, docID(i), docShopID(i), docTypeID(i))
            Next

            'Load header document
            Dim dtHeader As DataTable = GenerateDataForCrytalReportSQL.GetGroupOfDocument(clsVariable.DocDBUtil, clsVariable.DocConn, clsVariable.DocCurrentStaffData.iStaffID, clsVariable.DocLangID, isGroupByToInvID)
            ' An empty header result counts as success with an empty resultText. The caller then
            ' gets a fresh preview object with no documents in it.
            If dtHeader.Rows.Count = 0 Then
                'No Document detail
                resultText = ""
                Return True
            Else
                ' DocumentType and DocumentForm come from the first header row only, and they
                ' drive every branch in the loop. All documents in one call are therefore handled
                ' with that single form, even if later rows carry another type.
                previewForCrytalReport.DocumentType = CInt(dtHeader.Rows(0)("DocumentTypeID"))
                previewForCrytalReport.DocumentForm = Document_Data.GetDocumentFrom(clsVariable.DocDBUtil, clsVariable.DocConn, CInt(dtHeader.Rows(0)("DocumentTypeID")), New DocumentTypeProperty_Data)
            End If

            ' Can become True only in the print path for DocumentType 1000, as set below. When
            ' True, each detail line's material name gets its MaterialDeptName appended in
            ' brackets.
            Dim IsHideMaterialBelongToNonAccountingMode As Boolean = False

            'Load Document Detail
            Dim dtDocDetail As DataTable
            ' previewFunction 1 is the print path. Only there, and only for DocumentType 1000, is
            ' the detail query the variant that also returns MaterialDeptName. These are the same
            ' two conditions that can set the flag above, so the column exists whenever the append
            ' step reads it.
            Select Case previewFunction
                Case 1 'Print
                    If previewForCrytalReport.DocumentType = 1000 Then
                        'Special print get dept
                        dtDocDetail = GenerateDataForCrytalReportSQL.GetGroupOfDocumentDetailWithMaterialDeptName(clsVariable.DocDBUtil, clsVariable.DocConn, clsVariable.DocCurrentStaffData.iStaffID)
                    Else
                        dtDocDetail = GenerateDataForCrytalReportSQL.GetGroupOfDocumentDetail(clsVariable.DocDBUtil, clsVariable.DocConn, clsVariable.DocCurrentStaffData.iStaffID)
                    End If
                Case Else
                    dtDocDetail = GenerateDataForCrytalReportSQL.GetGroupOfDocumentDetail(clsVariable.DocDBUtil, clsVariable.DocConn, clsVariable.DocCurrentStaffData.iStaffID)
            End Select

            ' The full inventory view is loaded once and searched in memory with DataTable.Select
            ' for the from- and to-branch names, rather than queried once per document.
            Dim dtPLev As DataTable = InventorySQL.ListAllInventoryView(clsVariable.DocDBUtil, clsVariable.DocConn, clsVariable.OrderInventoryBy)
            Dim drfTmp() As DataRow
            Dim strDocumentTypeName As String = ""
            Dim strFromBranchName As String = ""
            Dim strToBranchName As String = ""
            Dim strTermOfPayment As String = ""
            Dim strAccountingCode As String = ""
            Dim strCompAccCode As String = ""
            Dim strCompAddress1 As String = ""
            Dim strCompAddress2 As String = ""
            Dim strCompCity As String = ""
            Dim strProvinceName As String = ""
            Dim strCompZipCode As String = ""
            Dim strCompTel As String = ""
            Dim strCompFax As String = ""
            Dim strVendorCode As String = ""
            Dim strVendorMobile As String = ""
            Dim accountcode As String = ""


            Dim strStaffCode As String = ""
            Dim strStaffFName As String = ""
            Dim strStaffLName As String = ""

            Dim strRemark As String

            Dim dtCompanyList As New DataTable
            Dim dtStaffList As DataTable
            Dim dtVendorList As DataTable

            ' Cache keys for the last looked-up product level, destination inventory, company
            ' product level and staff, where -1 forces a lookup on the first row. A lookup is
            ' skipped only when a row repeats the previous key, so the string variables above
            ' carry the previous row's values into the next row.
            Dim curProdLevIDForFromBranch As Integer = -1
            Dim curToInvIDForAccountingCode As Integer = -1
            Dim curProdLevIDForCompany As Integer = -1
            Dim curStaffIDInput As Integer = -1


            'Add data to datatable
            For i As Integer = 0 To dtHeader.Rows.Count - 1
                '-> New document data
                previewForCrytalReport.NewDocumentData()

                '-> Get from product level name
                If curProdLevIDForFromBranch <> dtHeader.Rows(i)("ProductLevelID") Then
                    ' The filter string is built from the row's ProductLevelID and matched against
                    ' InventoryID; for example, ProductLevelID 5 gives "InventoryID = 5". With no
                    ' match, the from-branch name is blank.
                    drfTmp = dtPLev.Select("InventoryID = " & dtHeader.Rows(i)("ProductLevelID"))
                    If drfTmp.Count = 0 Then
                        strFromBranchName = ""
                    Else
                        strFromBranchName = drfTmp(0)("InventoryName")
                    End If
                    ' Only consecutive equal IDs skip the lookup, so rows ordered A, B, A cause
                    ' three lookups.
                    curProdLevIDForFromBranch = dtHeader.Rows(i)("ProductLevelID")
                End If

                '-> Get to branch name
                Select Case previewForCrytalReport.DocumentForm
                    ' For these two forms, the to-branch name is taken from FromInvID, and only
                    ' when the document references another one (DocumentIDRef > 0). This path has
                    ' no cache and runs for every row.
                    Case Document_Data.DocumentFormType.Form_PrepareProduct, Document_Data.DocumentFormType.Form_VendorRequest_VAT_R
                        If dtHeader.Rows(i)("DocumentIDRef") > 0 Then
                            drfTmp = dtPLev.Select("InventoryID = " & dtHeader.Rows(i)("FromInvID"))
                            If drfTmp.Count > 0 Then
                                strToBranchName = drfTmp(0)("InventoryName")
                            Else
                                strToBranchName = ""
                            End If
                        Else
                            strToBranchName = ""
                        End If

                    Case Else
                        ' Cached on ToInvID. The to-branch name, the material-department flag and
                        ' the accounting code are refreshed only when the destination differs from
                        ' the previous row's, and are otherwise reused. A ToInvID of zero or less
                        ' blanks the name without a lookup.
                        If curToInvIDForAccountingCode <> dtHeader.Rows(i)("ToInvID") Then
                            If dtHeader.Rows(i)("ToInvID") > 0 Then
                                drfTmp = dtPLev.Select("InventoryID = " & dtHeader.Rows(i)("ToInvID"))
                                If drfTmp.Count > 0 Then
                                    strToBranchName = drfTmp(0)("InventoryName")
                                Else
                                    strToBranchName = ""
                                End If
                            Else
                                strToBranchName = ""
                            End If

                            If previewFunction = 1 Then 'Print
                                If previewForCrytalReport.DocumentType = 1000 Then
                                    ' The flag is the negated result of the destination inventory
                                    ' check. When that check returns False, the department name is
                                    ' appended to material names for the documents that follow.
                                    IsHideMaterialBelongToNonAccountingMode = Not GenerateDataForCrytalReportSQL.IsInventoryHasShopForPrintMaterialDept(clsVariable.DocDBUtil, clsVariable.DocConn, dtHeader.Rows(i)("ToInvID"))
                                End If
                            Else

                            End If

                            'Get accounting code
                            Select Case previewForCrytalReport.DocumentForm
                                ' For these two forms, strAccountingCode comes from the
                                ' destination inventory. The company block below then writes the
                                ' company's own code into strCompAccCode instead, so both codes
                                ' reach SetDocumentCompanyData. For other forms, strAccountingCode
                                ' is not set here.
                                Case Document_Data.DocumentFormType.Form_TransferFromBranch, Document_Data.DocumentFormType.Form_VendorRequest_VAT_F
                                    strAccountingCode = GenerateDataForCrytalReportSQL.GetAccountingCode(clsVariable.DocDBUtil, clsVariable.DocConn, dtHeader.Rows(i)("ToInvID"))
                            End Select

                            curToInvIDForAccountingCode = dtHeader.Rows(i)("ToInvID")
                        End If

                End Select

                '-> Get header docume and header request doc in display
                Dim strHeaderDocNo As String = pRoMiSeUtil.pRoMiSeUtil.GetDocumentHeader(dtHeader.Rows(i)("DocumentTypeHeader"), CInt(dtHeader.Rows(i)("DocumentYear")), CInt(dtHeader.Rows(i)("DocumentMonth")), dtHeader.Rows(i)("DocumentNumber"), clsVariable.DocYearSettingType)
                Dim strHeaderDocNoRef As String
                ' When the document refers to another, the referenced document's number, date and
                ' type are read. A missing reference row, or a DocumentIDRef of zero or less,
                ' gives an empty reference number and ReferenceDocumentType 0.
                If dtHeader.Rows(i)("DocumentIDRef") > 0 Then
                    Dim dtTmp As DataTable = GenerateDataForCrytalReportSQL.GetDocumentNumberHeaderDateAndType(clsVariable.DocDBUtil, clsVariable.DocConn, dtHeader.Rows(i)("DocumentIDRef"), dtHeader.Rows(i)("DocIDRefShopID"), clsVariable.DocLangID)
                    If dtTmp.Rows.Count > 0 Then
                        strHeaderDocNoRef = pRoMiSeUtil.pRoMiSeUtil.GetDocumentHeader(dtTmp.Rows(0)("DocumentTypeHeader"), CInt(dtTmp.Rows(0)("DocumentYear")), CInt(dtTmp.Rows(0)("DocumentMonth")), dtTmp.Rows(0)("DocumentNumber"), clsVariable.DocYearSettingType)
                        previewForCrytalReport.SetDocumentRefDocDate(i, dtTmp.Rows(0)("DocumentDate"))
                        ' ReferenceDocumentType is a single property rather than one per document,
                        ' so after the loop it holds whatever the last header row set.
                        previewForCrytalReport.ReferenceDocumentType = CInt(dtTmp.Rows(0)("DocumentTypeID"))
                    Else
                        previewForCrytalReport.ReferenceDocumentType = 0
                        strHeaderDocNoRef = ""
                    End If
                Else
                    previewForCrytalReport.ReferenceDocumentType = 0
                    strHeaderDocNoRef = ""
                End If

                '-> invoice ref
                Dim strInvoiceRef As String
                ' InvoiceRef may be DBNull, which cannot be assigned to a String, so it is mapped
                ' to an empty string.
                If Not IsDBNull(dtHeader.Rows(i)("InvoiceRef")) Then
                    strInvoiceRef = dtHeader.Rows(i)("InvoiceRef")
                Else
                    strInvoiceRef = ""
                End If

                ' isIncludePrice is True only for the purchase order, receive process and vendor
                ' request forms. Together with isDisplayCost, it decides whether detail lines
                ' carry prices.
                Dim isIncludePrice As Boolean

                '-> Get vendor data
                Select Case previewForCrytalReport.DocumentForm
                    Case Document_Data.DocumentFormType.Form_PurchaseOrder, Document_Data.DocumentFormType.Form_PurchaseOrder_VAT
                        isIncludePrice = True
                        ' Term of payment is looked up only for purchase order forms. For any
                        ' other form, strTermOfPayment keeps its initial empty value, because
                        ' DocumentForm is the same for every row.
                        strTermOfPayment = GenerateDataForCrytalReportSQL.GetTermOfPayment(clsVariable.DocDBUtil, clsVariable.DocConn, dtHeader.Rows(i)("TermOfPayment"), clsVariable.DocLangID)
                        dtVendorList = InventorySQL.GetVendorDetail(clsVariable.DocDBUtil, clsVariable.DocConn, dtHeader.Rows(i)("VendorID"), clsVariable.DocLangID)

                    Case Document_Data.DocumentFormType.Form_ReceiveProcess, Document_Data.DocumentFormType.Form_ReceiveProcess_VAT
                        isIncludePrice = True
                        ' A VendorID of zero means no vendor lookup. The empty DataTable then
                        ' makes the vendor block below write blanks.
                        If dtHeader.Rows(i)("VendorID") = 0 Then
                            dtVendorList = New DataTable
                        Else
                            dtVendorList = InventorySQL.GetVendorDetail(clsVariable.DocDBUtil, clsVariable.DocConn, dtHeader.Rows(i)("VendorID"), clsVariable.DocLangID)
                        End If

                    Case Document_Data.DocumentFormType.Form_VendorRequest_VAT_F, Document_Data.DocumentFormType.Form_VendorRequest_VAT_R 'Request doc
                        isIncludePrice = True
                        dtVendorList = New DataTable

                    Case Document_Data.DocumentFormType.Form_PrepareProduct 'Prepare product doc
                        isIncludePrice = False
                        dtVendorList = New DataTable

                    Case Else
                        isIncludePrice = False
                        dtVendorList = New DataTable

                End Select

                '--> Name
                If Not IsDBNull(dtHeader.Rows(i)("Remark")) Then
                    ' The remark is trimmed on both sides, and a DBNull remark becomes an empty
                    ' string.
                    strRemark = Trim(dtHeader.Rows(i)("Remark"))
                Else
                    strRemark = ""
                End If
                ' The document type name is filled from the first row that gives a non-empty name,
                ' then reused for every later document. For Form_Transfer in the print path, a
                ' fixed literal replaces the name from the database.
                If strDocumentTypeName = "" Then
                    Select Case previewForCrytalReport.DocumentForm
                        Case Document_Data.DocumentFormType.Form_Transfer
                            If previewFunction = 1 Then
                                strDocumentTypeName = "ใบเบิกสินค้า"
                            Else
                                strDocumentTypeName = dtHeader.Rows(i)("DocumentTypeName")
                            End If
                        Case Else
                            strDocumentTypeName = dtHeader.Rows(i)("DocumentTypeName")
                    End Select
                End If

                '-> Add to data table.
                previewForCrytalReport.SetDocumentData(i, dtHeader.Rows(i)("DocumentID"), dtHeader.Rows(i)("ShopID"), CInt(dtHeader.Rows(i)("DocumentTypeID")), strDocumentTypeName, strHeaderDocNo, strFromBranchName, strToBranchName, dtHeader.Rows(i)("DocumentDate"), strHeaderDocNoRef, strTermOfPayment, strInvoiceRef, strRemark)
                ' DueDate is optional; a DBNull value skips the call.
                If Not IsDBNull(dtHeader.Rows(i)("DueDate")) Then
                    previewForCrytalReport.SetDocumentDueDate(i, dtHeader.Rows(i)("DueDate"))
                End If

                '-> Set include price
                previewForCrytalReport.IsPrintIncludePrice = isIncludePrice

                '-> Get company data and set
                If curProdLevIDForCompany <> dtHeader.Rows(i)("ProductLevelID") Then
                    ' The company profile is cached per ProductLevelID, like the from-branch name.
                    ' dtCompanyList starts as an empty DataTable, so the Rows.Count test below is
                    ' valid on every pass.
                    dtCompanyList = InventorySQL.GetCompanyProfileAndAddress(clsVariable.DocDBUtil, clsVariable.DocConn, dtHeader.Rows(i)("ProductLevelID"), clsVariable.DocLangID)
                    curProdLevIDForCompany = dtHeader.Rows(i)("ProductLevelID")
                End If

                If dtCompanyList.Rows.Count > 0 Then
                    '-> Get company/product level data
                    If Not IsDBNull(dtCompanyList.Rows(0)("CompanyName")) Then
                        ' strRemark is reused as a scratch string. Here it carries the company
                        ' name, later the vendor name, and then each material name; the document
                        ' remark has already been passed to SetDocumentData.
                        strRemark = dtCompanyList.Rows(0)("CompanyName")
                    Else
                        strRemark = ""
                    End If
                    If Not IsDBNull(dtCompanyList.Rows(0)("CompanyAddress1")) Then
                        strCompAddress1 = dtCompanyList.Rows(0)("CompanyAddress1")
                    Else
                        strCompAddress1 = ""
                    End If
                    If Not IsDBNull(dtCompanyList.Rows(0)("CompanyAddress2")) Then
                        strCompAddress2 = dtCompanyList.Rows(0)("CompanyAddress2")
                    Else
                        strCompAddress2 = ""
                    End If
                    If Not IsDBNull(dtCompanyList.Rows(0)("CompanyCity")) Then
                        strCompCity = dtCompanyList.Rows(0)("CompanyCity")
                    Else
                        strCompCity = ""
                    End If
                    If Not IsDBNull(dtCompanyList.Rows(0)("ProvinceName")) Then
                        strProvinceName = dtCompanyList.Rows(0)("ProvinceName")
                    Else
                        strProvinceName = ""
                    End If
                    If Not IsDBNull(dtCompanyList.Rows(0)("CompanyZipCode")) Then
                        strCompZipCode = dtCompanyList.Rows(0)("CompanyZipCode")
                    Else
                        strCompZipCode = ""
                    End If
                    If Not IsDBNull(dtCompanyList.Rows(0)("CompanyTelephone")) Then
                        strCompTel = dtCompanyList.Rows(0)("CompanyTelephone")
                    Else
                        strCompTel = ""
                    End If
                    If Not IsDBNull(dtCompanyList.Rows(0)("CompanyFax")) Then
                        strCompFax = dtCompanyList.Rows(0)("CompanyFax")
                    Else
                        strCompFax = ""
                    End If
                    ' AccountingCode is read inside its own Try. Any exception while reading it,
                    ' such as the column being absent from the result, gives an empty code instead
                    ' of failing the whole build.
                    Try
                        If Not IsDBNull(dtCompanyList.Rows(0)("AccountingCode")) Then
                            accountcode = dtCompanyList.Rows(0)("AccountingCode")
                        Else
                            accountcode = ""
                        End If
                    Catch ex As Exception
                        accountcode = ""
                    End Try

                    ' Where the company's accounting code goes depends on the form. The two forms
                    ' above keep strAccountingCode from the destination inventory and put the
                    ' company code in strCompAccCode. Every other form shows the company code as
                    ' strAccountingCode.
                    Select Case previewForCrytalReport.DocumentForm
                        Case Document_Data.DocumentFormType.Form_TransferFromBranch, Document_Data.DocumentFormType.Form_VendorRequest_VAT_F
                            strCompAccCode = accountcode
                        Case Else
                            strAccountingCode = accountcode
                    End Select

                Else
                    ' With no company row, every company field is blanked, including whichever
                    ' accounting code this form would have taken from the company.
                    strRemark = ""
                    strCompAddress1 = ""
                    strCompAddress2 = ""
                    strCompCity = ""
                    strProvinceName = ""
                    strCompZipCode = ""
                    strCompTel = ""
                    strCompFax = ""
                    Select Case previewForCrytalReport.DocumentForm
                        Case Document_Data.DocumentFormType.Form_TransferFromBranch, Document_Data.DocumentFormType.Form_VendorRequest_VAT_F
                            strCompAccCode = ""
                        Case Else
                            strAccountingCode = ""
                    End Select

                End If

                ' Sent even when the fields are blank. The same string variables are then reused
                ' for the vendor fields.
                previewForCrytalReport.SetDocumentCompanyData(i, strRemark, strCompAddress1, strCompAddress2, strCompCity, strProvinceName, strCompZipCode, strCompTel, strCompFax, strAccountingCode, strCompAccCode)
                '-> Set vendor data
                If dtVendorList.Rows.Count > 0 Then
                    ' The company variables are reused for the vendor. Each one is overwritten
                    ' either here or in the Else branch, so no company value carries into the
                    ' vendor data.
                    strVendorCode = dtVendorList.Rows(0)("VendorCode")
                    strRemark = dtVendorList.Rows(0)("VendorName")
                    If Not IsDBNull(dtVendorList.Rows(0)("VendorAddress1")) Then
                        strCompAddress1 = dtVendorList.Rows(0)("VendorAddress1")
                    Else
                        strCompAddress1 = ""
                    End If
                    If Not IsDBNull(dtVendorList.Rows(0)("VendorAddress2")) Then
                        strCompAddress2 = dtVendorList.Rows(0)("VendorAddress2")
                    Else
                        strCompAddress2 = ""
                    End If
                    If Not IsDBNull(dtVendorList.Rows(0)("VendorCity")) Then
                        strCompCity = dtVendorList.Rows(0)("VendorCity")
                    Else
                        strCompCity = ""
                    End If
                    If Not IsDBNull(dtVendorList.Rows(0)("ProvinceName")) Then
                        strProvinceName = dtVendorList.Rows(0)("ProvinceName")
                    Else
                        strProvinceName = ""
                    End If
                    If Not IsDBNull(dtVendorList.Rows(0)("VendorZipCode")) Then
                        strCompZipCode = dtVendorList.Rows(0)("VendorZipCode")
                    Else
                        strCompZipCode = ""
                    End If
                    If Not IsDBNull(dtVendorList.Rows(0)("VendorTelephone")) Then
                        strCompTel = dtVendorList.Rows(0)("VendorTelephone")
                    Else
                        strCompTel = ""
                    End If
                    If Not IsDBNull(dtVendorList.Rows(0)("VendorMobile")) Then
                        strVendorMobile = dtVendorList.Rows(0)("VendorMobile")
                    Else
                        strVendorMobile = ""
                    End If
                    If Not IsDBNull(dtVendorList.Rows(0)("VendorFax")) Then
                        strCompFax = dtVendorList.Rows(0)("VendorFax")
                    Else
                        strCompFax = ""
                    End If
                Else
                    strVendorCode = ""
                    strRemark = ""
                    strCompAddress1 = ""
                    strCompAddress2 = ""
                    strCompCity = ""
                    strProvinceName = ""
                    strCompZipCode = ""
                    strCompTel = ""
                    strVendorMobile = ""
                    strCompFax = ""
                End If
                previewForCrytalReport.SetDocumentVendorData(i, strVendorCode, strRemark, strCompAddress1, strCompAddress2, strCompCity, strProvinceName, strCompZipCode, strCompTel, strVendorMobile, strCompFax)

                '--> Get staff data
                If curStaffIDInput <> dtHeader.Rows(i)("InputBy") Then
                    dtStaffList = POSMemberStaff.GetStaffDetail(clsVariable.DocDBUtil, clsVariable.DocConn, dtHeader.Rows(i)("InputBy"))
                    If dtStaffList.Rows.Count = 0 Then
                        strStaffCode = ""
                        strStaffFName = ""
                        strStaffLName = ""
                    Else
                        ' StaffCode and StaffFirstName are read directly, while a DBNull
                        ' StaffLastName becomes an empty string.
                        strStaffCode = dtStaffList.Rows(0)("StaffCode")
                        strStaffFName = dtStaffList.Rows(0)("StaffFirstName")
                        If Not IsDBNull(dtStaffList.Rows(0)("StaffLastName")) Then
                            strStaffLName = dtStaffList.Rows(0)("StaffLastName")
                        Else
                            strStaffLName = ""
                        End If
                    End If
                    curStaffIDInput = dtHeader.Rows(i)("InputBy")
                End If
                previewForCrytalReport.SetDocumentInsertStaffData(i, strStaffCode, strStaffFName, strStaffLName)

                ' Compared against the ID looked up last, which after the block above is the
                ' InputBy of this row or a previous one. An update by the same staff member
                ' therefore reuses the names already held.
                If curStaffIDInput <> dtHeader.Rows(i)("UpdateBy") Then
                    dtStaffList = POSMemberStaff.GetStaffDetail(clsVariable.DocDBUtil, clsVariable.DocConn, dtHeader.Rows(i)("UpdateBy"))
                    If dtStaffList.Rows.Count = 0 Then
                        strStaffCode = ""
                        strStaffFName = ""
                        strStaffLName = ""
                    Else
                        strStaffCode = dtStaffList.Rows(0)("StaffCode")
                        strStaffFName = dtStaffList.Rows(0)("StaffFirstName")
                        If Not IsDBNull(dtStaffList.Rows(0)("StaffLastName")) Then
                            strStaffLName = dtStaffList.Rows(0)("StaffLastName")
                        Else
                            strStaffLName = ""
                        End If
                    End If
                    curStaffIDInput = dtHeader.Rows(i)("UpdateBy")
                End If
                previewForCrytalReport.SetDocumentUpdateStaffData(i, strStaffCode, strStaffFName, strStaffLName)

                ' With an approver ID of zero or less, statuses 0 and 1 get blank approver fields.
                ' Any other status copies the input staff into the approver fields.
                If dtHeader.Rows(i)("ApproveBy") > 0 Then
                    If curStaffIDInput <> dtHeader.Rows(i)("ApproveBy") Then
                        dtStaffList = POSMemberStaff.GetStaffDetail(clsVariable.DocDBUtil, clsVariable.DocConn, dtHeader.Rows(i)("ApproveBy"))
                        If dtStaffList.Rows.Count = 0 Then
                            strStaffCode = ""
                            strStaffFName = ""
                            strStaffLName = ""
                        Else
                            strStaffCode = dtStaffList.Rows(0)("StaffCode")
                            strStaffFName = dtStaffList.Rows(0)("StaffFirstName")
                            If Not IsDBNull(dtStaffList.Rows(0)("StaffLastName")) Then
                                strStaffLName = dtStaffList.Rows(0)("StaffLastName")
                            Else
                                strStaffLName = ""
                            End If
                        End If
                        curStaffIDInput = dtHeader.Rows(i)("ApproveBy")
                    End If
                    previewForCrytalReport.SetDocumentApproveStaffData(i, strStaffCode, strStaffFName, strStaffLName)
                Else
                    Select Case dtHeader.Rows(i)("DocumentStatus")
                        Case 1, 0
                            previewForCrytalReport.SetDocumentApproveStaffData(i, "", "", "")
                        Case Else
                            previewForCrytalReport.SetDocumentApproveStaffDataToInputStaffdata(i)
                    End Select
                End If

                ' Void fields are blank when no staff ID is set (zero or less). Otherwise they go
                ' through the same shared cache as the other roles.
                If dtHeader.Rows(i)("VoidBy") > 0 Then
                    If curStaffIDInput <> dtHeader.Rows(i)("VoidBy") Then
                        dtStaffList = POSMemberStaff.GetStaffDetail(clsVariable.DocDBUtil, clsVariable.DocConn, dtHeader.Rows(i)("VoidBy"))
                        If dtStaffList.Rows.Count = 0 Then
                            strStaffCode = ""
                            strStaffFName = ""
                            strStaffLName = ""
                        Else
                            strStaffCode = dtStaffList.Rows(0)("StaffCode")
                            strStaffFName = dtStaffList.Rows(0)("StaffFirstName")
                            If Not IsDBNull(dtStaffList.Rows(0)("StaffLastName")) Then
                                strStaffLName = dtStaffList.Rows(0)("StaffLastName")
                            Else
                                strStaffLName = ""
                            End If
                        End If
                        curStaffIDInput = dtHeader.Rows(i)("VoidBy")
                    End If
                    previewForCrytalReport.SetDocumentCancelStaffData(i, strStaffCode, strStaffFName, strStaffLName)
                Else
                    previewForCrytalReport.SetDocumentCancelStaffData(i, "", "", "")
                End If

                ' Receive fields follow the same pattern as void: blank for an ID of zero or less,
                ' otherwise a cached lookup.
                If dtHeader.Rows(i)("ReceiveBy") > 0 Then
                    If curStaffIDInput <> dtHeader.Rows(i)("ReceiveBy") Then
                        dtStaffList = POSMemberStaff.GetStaffDetail(clsVariable.DocDBUtil, clsVariable.DocConn, dtHeader.Rows(i)("ReceiveBy"))
                        If dtStaffList.Rows.Count = 0 Then
                            strStaffCode = ""
                            strStaffFName = ""
                            strStaffLName = ""
                        Else
                            strStaffCode = dtStaffList.Rows(0)("StaffCode")
                            strStaffFName = dtStaffList.Rows(0)("StaffFirstName")
                            If Not IsDBNull(dtStaffList.Rows(0)("StaffLastName")) Then
                                strStaffLName = dtStaffList.Rows(0)("StaffLastName")
                            Else
                                strStaffLName = ""
                            End If
                        End If
                        curStaffIDInput = dtHeader.Rows(i)("ReceiveBy")
                    End If
                    previewForCrytalReport.SetDocumentReceiveStaffData(i, strStaffCode, strStaffFName, strStaffLName)
                Else
                    previewForCrytalReport.SetDocumentReceiveStaffData(i, "", "", "")
                End If

                '--> Add Detail
                Dim totalPrice As Decimal = 0
                ' Per-document totals, reset for each header row and sent with
                ' InsertDocDetailSummary after that document's lines.
                Dim totalDiscount As Decimal = 0
                Dim totalNetPrice As Decimal = 0
                Dim totalTax As Decimal = 0
                Dim totalAmount As Decimal = 0

                Dim decAmount As Decimal
                Dim decTotalPriceBeforeDis As Decimal
                Dim decTotalDis As Decimal
                Dim decPricePerUnit As Decimal
                Dim decTotalNetPrice As Decimal
                Dim decTax As Decimal
                ' Detail lines are matched to the header by DocumentID and ShopID through a
                ' DataTable filter. A document with no detail lines still gets a summary with all
                ' totals zero.
                drfTmp = dtDocDetail.Select("DocumentID = " & dtHeader.Rows(i)("DocumentID") & " AND ShopID = " & dtHeader.Rows(i)("ShopID"))
                For dR As Integer = 0 To drfTmp.Length - 1
                    ' strVendorCode, strRemark and strCompAddress1 are reused here for material
                    ' code, material name and unit name.
                    strVendorCode = drfTmp(dR)("MaterialCode")
                    strRemark = drfTmp(dR)("MaterialName")
                    If IsHideMaterialBelongToNonAccountingMode = True Then
                        If Not IsDBNull(drfTmp(dR)("MaterialDeptName")) Then
                            strRemark = strRemark & " (" & drfTmp(dR)("MaterialDeptName") & ")"
                        End If
                    End If
                    ' Format with "0.00" gives a string that converts back into Decimal, so the
                    ' quantity is rounded to two decimals; for example, 2.3456 becomes 2.35. That
                    ' rounded quantity feeds the gross price below.
                    decAmount = Format(drfTmp(dR)("ProductAmount"), "0.00")
                    strCompAddress1 = drfTmp(dR)("UnitName")
                    ' Prices are filled when the form includes prices or the caller asked to
                    ' display cost. Otherwise every money field is zero and the totals stay zero.
                    If isIncludePrice = True Or isDisplayCost = True Then
                        decPricePerUnit = drfTmp(dR)("ProductPricePerUnit")
                        ' Gross is unit price times the rounded quantity, and the discount is a
                        ' percentage of gross plus a fixed amount. For example, 50 per unit,
                        ' quantity 4, ProductDiscount 10 and ProductDiscountAmount 5 give gross
                        ' 200 and discount 200*10/100+5 = 25. Net price and tax are taken from the
                        ' row as stored, not recomputed from these.
                        decTotalPriceBeforeDis = decPricePerUnit * decAmount
                        decTotalDis = (decTotalPriceBeforeDis * drfTmp(dR)("ProductDiscount")) / 100 + drfTmp(dR)("ProductDiscountAmount")
                        decTax = drfTmp(dR)("ProductTax")
                        decTotalNetPrice = drfTmp(dR)("ProductNetPrice")

                        totalPrice = totalPrice + decTotalPriceBeforeDis
                        totalDiscount = totalDiscount + decTotalDis
                        totalNetPrice = totalNetPrice + decTotalNetPrice
                        totalTax = totalTax + decTax
                        ' Each line adds its stored net price plus tax to the grand amount; for
                        ' example, net 175 and tax 12.25 add 187.25.
                        totalAmount = totalAmount + (decTotalNetPrice + decTax)
                    Else
                        decPricePerUnit = 0
                        decTotalPriceBeforeDis = 0
                        decTotalDis = 0
                        decTax = 0
                        decTotalNetPrice = 0
                    End If

                    previewForCrytalReport.InsertDocDetailData(dtHeader.Rows(i)("DocumentID"), dtHeader.Rows(i)("ShopID"), strVendorCode, strRemark, decAmount, strCompAddress1, decPricePerUnit, decTotalPriceBeforeDis, decTotalDis, decTax, decTotalNetPrice)
                Next
                ' Written for document index i after all of its lines, even when it has none.
                previewForCrytalReport.InsertDocDetailSummary(i, dtHeader.Rows(i)("DocumentID"), dtHeader.Rows(i)("ShopID"), totalPrice, totalDiscount, totalNetPrice, totalTax, totalAmount)

            Next

        Catch ex As Exception
            resultText = ex.ToString
            Return False
        End Try

        ' Reached only when every header row was processed without an exception.
        resultText = ""
        Return True
    End Function


End Module
