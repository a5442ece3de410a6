' Moves stock documents between the POS database and comma-separated MAC5 text files in both
' directions. On import, ReadDataFromMAC5TextFile turns each file row into a validated record, and
' ImportDRODocumentFromMAC4ToDatabase must then be given that list. It groups the records by
' invoice into received-stock documents, resolves vendor and material IDs, checks stock-period and
' duplicate-invoice rules, and writes and approves everything in one transaction. On export,
' SearchDocumentBatchForExportToMAC5 lists the batches that can be exported.
' ExportDocumentDataToMAC5TextFile then queries the documents for an export type and hands them to
' a writer. The writer produces "H" header lines, each followed by its "L" detail lines, built by
' the two CreateString functions.
Imports POSDBSQLFront
Imports pRoMiSeUtil
Imports System.Text
Module ExportImportForMAC5Module


    ''' <summary>
    ''' The MAC_DOCTYPE_ constants are the document-type numbers that
    ''' CreateStringForMAC5TextFileHeader writes into the third field of each header line. The
    ''' export type picks which one is used. Sale and transfer share one value, so that field alone
    ''' does not tell them apart.
    ''' </summary>
    Private Const MAC_DOCTYPE_RECEIVE As Integer = 22
    Private Const MAC_DOCTYPE_RECEIVEATBRANCH As Integer = 14
    Private Const MAC_DOCTYPE_SALE As Integer = 21
    Private Const MAC_DOCTYPE_TRANSFER As Integer = 21
    Private Const MAC_DOCTYPE_FRANCHISE As Integer = 2

#Region "Constants for Text File"

    ''' <summary>
    ''' Zero-based column positions within one comma-split import row, in the order invoice, vendor
    ''' code, date, shop, material code, amount, unit price, item discount and VAT type. A row needs
    ''' at least nine columns, which ReadDataFromMAC5TextFile checks with the literal 9. Any columns
    ''' after these are ignored.
    ''' </summary>
    Private Const POS_INVOICENO As Integer = 0
    Private Const POS_VENDORCODE As Integer = 1
    Private Const POS_DOCUMENTDATE As Integer = 2
    Private Const POS_SHOPID As Integer = 3
    Private Const POS_MATERIALCODE As Integer = 4
    Private Const POS_AMOUNT As Integer = 5
    Private Const POS_PRICEPERUNIT As Integer = 6
    Private Const POS_ITEMDISCOUNT As Integer = 7
    Private Const POS_VATTYPE As Integer = 8
    Private Const LENINTEXTFILE As Integer = 9

#End Region

    ''' <summary>
    ''' Returns True only when every row passes. The first bad row stops the loop, puts a message
    ''' with its 1-based row number in resultText and returns False; rows before it are already in
    ''' importMAC5List. An empty file gives True with an empty list.
    ''' </summary>
    Friend Function ReadDataFromMAC5TextFile(ByVal textFilePath As String, ByRef importMAC5List As List(Of ImportMAC5FromTextFile_Data), ByRef resultText As String) As Boolean
        Dim RowArrayForCreateDocument As New ArrayList
        Dim tmpDataInText() As String
        importMAC5List = New List(Of ImportMAC5FromTextFile_Data)
        Dim docDate As String = ""
        Dim materialAmount As Integer = 0
        Dim price As Decimal = 0
        Dim discountMoney As Decimal = 0
        Dim vatType As Integer = 0
        Dim storeID As Integer = 0

        'Read data from text file to array
        If Not ReadDataFromTextFileToArrayList(textFilePath, RowArrayForCreateDocument, resultText) Then
            Return False
        Else
            ' A read failure leaves the exception text in resultText. Clearing it here means any
            ' later message is only the row-validation text.
            resultText = ""
        End If

        'check each row. 
        'if found error then show error message and return
        For row As Integer = 0 To RowArrayForCreateDocument.Count - 1
            tmpDataInText = RowArrayForCreateDocument(row)

            ' Checked before any indexed access, so a short row fails with a message instead of an
            ' IndexOutOfRangeException. Only the column count is tested; blank text columns such
            ' as invoice or material code pass.
            If tmpDataInText.Length < 9 Then
                resultText = "Invalid Data Length At Row " & row + 1
                Return False
            End If

            ' These IsNumeric checks guard the CInt and CDec conversions below, which would throw
            ' on text. The shop column is reported as InventoryID because its value becomes the
            ' document's inventory on import.
            If Not IsNumeric(tmpDataInText(POS_SHOPID)) Then
                resultText = "Invalid Data. InventoryID is not numeric at Row " & row + 1
                Return False
            End If

            If Not IsNumeric(tmpDataInText(POS_AMOUNT)) Then
                resultText = "Invalid Data. Amount is not numeric at Row " & row + 1
                Return False
            End If

            If Not IsNumeric(tmpDataInText(POS_VATTYPE)) Then
                resultText = "Invalid Data. VATType is not numeric at Row " & row + 1
                Return False
            End If

            If Not IsNumeric(tmpDataInText(POS_PRICEPERUNIT)) Then
                resultText = "Invalid Data. Price Per Unit is not numeric at Row " & row + 1
                Return False
            End If

            If Not IsNumeric(tmpDataInText(POS_ITEMDISCOUNT)) Then
                resultText = "Invalid Data. Item Discount is not numeric at Row " & row + 1
                Return False
            End If

            'convert document date text into date
            docDate = GetDocumentDateFromString(tmpDataInText(POS_DOCUMENTDATE))
            ' GetDocumentDateFromString returns the default Date for any text it cannot read as
            ' day/month/year, and getting that default back rejects the row. Both the raw date
            ' text and docDate are passed to the record factory below.
            If docDate = Date.MinValue Then
                resultText = "Invalid Data. DocumentDate is incorrect format(dd/mm/yyyy) at Row " & row + 1
                Return False
            End If
            storeID = CInt(tmpDataInText(POS_SHOPID))
            materialAmount = CInt(tmpDataInText(POS_AMOUNT))
            vatType = CInt(tmpDataInText(POS_VATTYPE))
            price = CDec(tmpDataInText(POS_PRICEPERUNIT))
            discountMoney = CDec(tmpDataInText(POS_ITEMDISCOUNT))
            ' Quantity and shop become Integer, and price and discount become Decimal. The VAT
            ' type stays a plain integer here and is matched against VatType only during import.
            importMAC5List.Add(ImportMAC5FromTextFile_Data.NewImportFromTextFile(tmpDataInText(POS_INVOICENO), tmpDataInText(POS_VENDORCODE), tmpDataInText(POS_DOCUMENTDATE), docDate, storeID, tmpDataInText(POS_MATERIALCODE), materialAmount, price, discountMoney, vatType))
        Next

        Return True
    End Function

    ''' <summary>
    ''' Every line, blank ones included, becomes one String array from Split on commas. Split does
    ''' no quote handling, so a comma inside a value adds a column and shifts the rest. A blank line
    ''' gives a one-element array, which ReadDataFromMAC5TextFile then rejects as too short.
    ''' </summary>
    Friend Function ReadDataFromTextFileToArrayList(ByVal textFilePath As String, ByRef dataList As ArrayList, ByRef resultText As String) As Boolean
        Dim fs As System.IO.FileStream
        Dim sr As System.IO.StreamReader

        dataList = New ArrayList

        Try
            ' FileShare.Read lets other readers open the file at the same time. Encoding.Default
            ' decodes with the platform default encoding, which on .NET Framework is the system
            ' ANSI code page rather than UTF-8.
            fs = New System.IO.FileStream(textFilePath, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
            sr = New System.IO.StreamReader(fs, System.Text.Encoding.Default)


            Dim strLine As String
            ' Peek returns -1 only at end of stream, so every line up to the last one is read.
            Do While sr.Peek <> -1
                strLine = sr.ReadLine
                dataList.Add(Split(strLine, ","))
            Loop

            sr.Close()
            fs.Close()

        Catch ex As Exception
            resultText = ex.ToString()
            Return False
        End Try

        resultText = ""
        Return True
    End Function

    ''' <summary>
    ''' Expects exactly three numeric parts separated by '/', read as day, month and year. Any other
    ''' shape, or an impossible date, returns Nothing, which is the default Date value. Leading
    ''' zeros are optional: "5/3/2024" gives 5 March 2024, while "31/02/2024" gives the default.
    ''' </summary>
    Private Function GetDocumentDateFromString(ByVal strDate As String) As Date
        Dim splitDocDate() As String = Split(strDate, "/")
        If splitDocDate.Length <> 3 Then
            Return Nothing
        End If
        If Not IsNumeric(splitDocDate(0)) Then
            Return Nothing
        End If
        If Not IsNumeric(splitDocDate(1)) Then
            Return Nothing
        End If
        If Not IsNumeric(splitDocDate(2)) Then
            Return Nothing
        End If

        ' No range checks here, because the Date constructor below rejects month 13, day 0 or a
        ' day past the month's end.
        Dim iDay As Integer = splitDocDate(0)
        Dim iMonth As Integer = splitDocDate(1)
        Dim iYear As Integer = splitDocDate(2)

        Dim docDate As Date
        Try
            ' Only ArgumentOutOfRangeException is caught, which is what the Date constructor
            ' throws for out-of-range parts.
            docDate = New Date(iYear, iMonth, iDay)
        Catch ex As ArgumentOutOfRangeException
            Return Nothing
        End Try

        Return docDate
    End Function

    ''' <summary>
    ''' Grouping, vendor lookup, material lookup, the stock-period check and the duplicate-invoice
    ''' check all run before the transaction opens. Each can return False with a message without
    ''' writing anything. Only then are headers and details inserted and approved in one
    ''' transaction, so either every document is stored or none is. Each document created is of type
    ''' ReceivedStock.
    ''' </summary>
    Friend Function ImportDRODocumentFromMAC4ToDatabase(ByVal clsVariable As ClassGlobalVariable, ByVal importMAC5List As List(Of ImportMAC5FromTextFile_Data), ByRef resultText As String) As Boolean
        Dim importDocList As New List(Of Document_Data)
        Dim tmpDoc As New Document_Data
        Dim isFoundDoc As Boolean

        'check duplication invoice No.
        For Each rMAC5 As ImportMAC5FromTextFile_Data In importMAC5List
            'loop check duplication invoiceno of each row in importMAC5List with each row in importDocList
            'if invoiceNo then add to temp document detail
            'if not then create new document and add item in import document list
            isFoundDoc = False
            ' tmpDoc also serves as the For Each variable, so after Exit For it still points at
            ' the document with the matching invoice, and the detail below joins that document.
            ' When no match is found, tmpDoc is replaced by a new document, so whatever it held
            ' after the loop finished is never used.
            For Each tmpDoc In importDocList
                If tmpDoc.InvoiceRef = rMAC5.InvoiceNo Then
                    isFoundDoc = True
                    Exit For
                End If
            Next
            If Not isFoundDoc Then
                'add new document and add this document detail
                tmpDoc = New Document_Data
                importDocList.Add(tmpDoc)
                tmpDoc.InvoiceRef = rMAC5.InvoiceNo
                ' The vendor code is held in DocumentNote until the vendor lookup turns it into
                ' IDs. Header fields come only from the first row of an invoice, so later rows
                ' with the same invoice but a different vendor, date or shop still join that first
                ' document.
                tmpDoc.DocumentNote = rMAC5.VendorCode      'keep vendor Code in Document Note
                tmpDoc.DocumentDate = rMAC5.DocumentDate
                tmpDoc.DocumentInventoryID = rMAC5.ShopID

                tmpDoc.DocumentType = DocType.ReceivedStock
            End If

            'add document detail into temp item list 
            'check duplication materialCode with same document
            For Each idocdetail As DocumentDetail_Data In tmpDoc.DocDetailList
                ' A material code may appear once per invoice; a second row with the same code
                ' under the same invoice aborts the whole import. The same code under different
                ' invoices is accepted.
                If idocdetail.MaterialCode = rMAC5.MaterialCode Then
                    resultText = "Material Code = " & rMAC5.MaterialCode & " is already exist for this InvoiceNo = " & rMAC5.InvoiceNo
                    Return False
                End If
            Next

            Dim addDocDetail As New DocumentDetail_Data
            tmpDoc.DocDetailList.Add(addDocDetail)
            ' The count is read after the Add, so detail IDs run 1, 2, 3 in file-row order within
            ' each document.
            addDocDetail.DocDetailID = tmpDoc.DocDetailList.Count
            addDocDetail.MaterialCode = rMAC5.MaterialCode
            addDocDetail.Amount = rMAC5.Amount
            ' ItemDiscount is per unit, so the line discount scales with quantity. Example: amount
            ' 10, unit price 25 and item discount 2 give 250 before discount, a discount of 20 and
            ' a net price of 230.
            addDocDetail.DiscountAmount = rMAC5.ItemDiscount * rMAC5.Amount
            addDocDetail.MaterialDiscount = addDocDetail.DiscountAmount
            addDocDetail.MaterialVATType = rMAC5.VATType
            addDocDetail.PricePerUnit = rMAC5.PricePerUnit
            addDocDetail.MaterialTotalPriceBeforeDiscount = addDocDetail.Amount * addDocDetail.PricePerUnit

            addDocDetail.MaterialNetPrice = addDocDetail.MaterialTotalPriceBeforeDiscount - addDocDetail.MaterialDiscount
            'modify net price, vat and vattype
            Select Case addDocDetail.MaterialVATType
                Case VatType.Novat
                    addDocDetail.MaterialVAT = 0
                Case VatType.VatOutsideInPrice
                    addDocDetail.MaterialVAT = (addDocDetail.MaterialNetPrice * clsVariable.DefaultShopVAT) / 100
                Case VatType.VatInsideInPrice
                    addDocDetail.MaterialVAT = (addDocDetail.MaterialNetPrice * clsVariable.DefaultShopVAT) / (100 + clsVariable.DefaultShopVAT)
                    addDocDetail.MaterialNetPrice -= addDocDetail.MaterialVAT
            End Select
        Next


        'get vendorID 
        'clear vendorCode from DocumentNote
        'add vendorCode of other document detail in import document list
        For Each iDoc As Document_Data In importDocList
            ' Each distinct vendor code is looked up once. After a lookup, every document with the
            ' same code gets the IDs, so their VendorID is no longer 0 and the outer loop skips
            ' them. A document with a blank code keeps VendorID 0. The first unknown code aborts
            ' the import.
            If iDoc.DocumentNote <> "" And iDoc.VendorID = 0 Then
                Dim dtVendor As DataTable = InventorySQL.SearchVendorByCode(clsVariable.DocDBUtil, clsVariable.DocConn, iDoc.DocumentNote, "", clsVariable.DocLangID)
                If dtVendor.Rows.Count = 0 Then
                    resultText = "VendorCode = " & iDoc.DocumentNote & " is not found."
                    Return False
                End If
                ' When several vendors match the code, only the first returned row is used.
                iDoc.VendorID = dtVendor.Rows(0)("VendorID")
                iDoc.VendorGroupID = dtVendor.Rows(0)("VendorGroupID")
                iDoc.VendorGroupShopID = dtVendor.Rows(0)("ShopID")

                'search other document detail and clear vendorCode and add vendor data
                For Each mdoc As Document_Data In importDocList
                    If mdoc.DocumentNote = iDoc.DocumentNote And mdoc.VendorID = 0 Then
                        mdoc.VendorID = dtVendor.Rows(0)("VendorID")
                        mdoc.VendorGroupID = dtVendor.Rows(0)("VendorGroupID")
                        mdoc.VendorGroupShopID = dtVendor.Rows(0)("ShopID")
                    End If
                Next
            End If
        Next

        'get materialID and unit data
        For Each iDoc As Document_Data In importDocList
            For Each iDocDetail As DocumentDetail_Data In iDoc.DocDetailList
                ' A MaterialID of 0 means the code is not yet resolved.
                ' UpdateAllMaterialIDAndUnitDataInImportListDocument fills every detail with that
                ' code across all documents, so each distinct code is read from the mapping table
                ' once. The first code missing from the mapping table aborts the import.
                If iDocDetail.MaterialID = 0 Then
                    Dim dtMaterialUnit As DataTable = ExportImportMAC5SQL.SearchMaterialAndUnitDataFromMappingTable(clsVariable.DocDBUtil, clsVariable.DocConn, iDocDetail.MaterialCode)
                    If dtMaterialUnit.Rows.Count = 0 Then
                        resultText = "MaterialCode = " & iDocDetail.MaterialCode & " is not found."
                        Return False
                    End If
                    'update all material id in document detail list
                    UpdateAllMaterialIDAndUnitDataInImportListDocument(iDocDetail.MaterialCode, dtMaterialUnit.Rows(0), importDocList)
                End If
            Next
        Next

        'import pass all check conditions
        'there for create import document and document detail into database

        'check document date must in period for stock movement(from MoveStockStartDate to serverDate)
        'same document data process for each document in case last transfer or count stock of each document is different
        Dim lastDocInvID As Integer = -1
        ' The cut-off date is fetched again only when the inventory differs from the previous
        ' document in list order; the starting value -1 forces a fetch for the first document.
        ' Documents are in first-appearance order, so an inventory that reappears after another
        ' one is fetched again. A document dated before its inventory's last transfer or
        ' count-stock date is rejected, and the message shows its date in Medium Date format.
        Dim lastTransferStockDate As Date = Now
        For Each iDoc As Document_Data In importDocList
            If lastDocInvID <> iDoc.DocumentInventoryID Then
                lastTransferStockDate = InventorySQL.GetLastTransferStockOrCountStockDocumentDate(clsVariable.DocDBUtil, clsVariable.DocConn, iDoc.DocumentInventoryID)
            End If
            If iDoc.DocumentDate < lastTransferStockDate Then
                resultText = "เอกสารได้มีการยกยอดสต๊อกไปเดือนถัดไปแล้ว" _
                    & " (วันที่ import ของเอกสาร = " & Format(iDoc.DocumentDate, "Medium Date") & ") "
                Return False
            End If

            lastDocInvID = iDoc.DocumentInventoryID


            'check io document date for disable editing
            If ExportImportMAC5SQL.IsInvoiceRefExist(clsVariable.DocDBUtil, clsVariable.DocConn, iDoc.InvoiceRef, iDoc.DocumentInventoryID, Format(iDoc.DocumentDate, "")) Then
                resultText = "Document Invoice No. = " & iDoc.InvoiceRef & " is already exist in database."
                Return False
            End If
        Next


        'create new document and document detail 
        Dim approveDate As String = FormatDateTimeForMySQL(GetServerCurrentDateTime(clsVariable.DocDBUtil, clsVariable.DocConn))
        Dim sbDocSQL As New StringBuilder
        Dim sbDocDetailSQL As New StringBuilder
        Dim sTempSQL As String
        Dim docRunningNumber, docNumber, docYear As Integer
        ' Every ID allocation, document-number update, insert and approval below runs inside this
        ' Serializable transaction on the shared DocConn. The Rollback in the Catch undoes all of
        ' them together.
        Dim tmpTrans As MySql.Data.MySqlClient.MySqlTransaction = clsVariable.DocConn.BeginTransaction(IsolationLevel.Serializable)
        Try
            For docRow As Integer = 0 To importDocList.Count - 1
                tmpDoc = importDocList(docRow)
                ' A new document's shop is its inventory ID from the file. DocumentID and the
                ' document number are allocated per document inside the transaction. The returned
                ' year, together with docRunningNumber and docNumber, goes into the header values.
                tmpDoc.DocumentShopID = tmpDoc.DocumentInventoryID
                tmpDoc.DocumentID = POSDocumentIDSQL.GetNewDocumentID(clsVariable.DocDBUtil, clsVariable.DocConn, tmpTrans, clsVariable.HeadOrBranch, tmpDoc.DocumentShopID)
                docYear = InventorySQL.GetAndUpdateDocumentNumber(clsVariable.DocDBUtil, clsVariable.DocConn, tmpTrans, tmpDoc.DocumentShopID, tmpDoc.DocumentType, tmpDoc.DocumentDate, 0, docRunningNumber, docNumber)

                'add new document
                sTempSQL = InventorySQL.StringForAddNewGroupOfDocument(tmpDoc.DocumentID, tmpDoc.DocumentShopID, tmpDoc.DocumentInventoryID _
                                               , 0, 0, tmpDoc.DocumentType, docRunningNumber, docNumber, docYear, 1 _
                                               , FormatDateForMySQL(tmpDoc.DocumentDate), 0, 0, 0, 0, "", tmpDoc.InvoiceRef, tmpDoc.VendorID _
                                               , tmpDoc.VendorGroupID, tmpDoc.VendorGroupShopID, "NULL", 0, approveDate, ApproveStatus.Approved)
                ' Each header's value string is followed by ", " so that all documents go into one
                ' multi-row insert; the trailing two characters are removed before it runs.
                sbDocSQL.Append(sTempSQL & ", ")

                'add new document detail
                For docDetRow As Integer = 0 To tmpDoc.DocDetailList.Count - 1
                    Dim tmpDoc_DocDetail As DocumentDetail_Data = tmpDoc.DocDetailList(docDetRow)

                    ' Details receive their parent's DocumentID and shop only at this point,
                    ' because those IDs exist only once the header has been numbered above.
                    tmpDoc_DocDetail.DocumentID = tmpDoc.DocumentID
                    tmpDoc_DocDetail.DocumentShopID = tmpDoc.DocumentShopID
                    sTempSQL = InventorySQL.StringForAddNewDocumentDetail(clsVariable.dtDocDetailField, tmpDoc_DocDetail.DocumentID, tmpDoc_DocDetail.DocumentShopID _
                                              , tmpDoc_DocDetail.DocDetailID, tmpDoc_DocDetail.MaterialID, tmpDoc_DocDetail.Amount _
                                              , 0, tmpDoc_DocDetail.DiscountAmount _
                                              , tmpDoc_DocDetail.PricePerUnit, 0, 0, tmpDoc_DocDetail.MaterialVAT _
                                              , tmpDoc_DocDetail.MaterialVATType, tmpDoc_DocDetail.UnitSmallID, tmpDoc_DocDetail.UnitID _
                                              , tmpDoc_DocDetail.UnitName, tmpDoc_DocDetail.UnitSmallAmount, tmpDoc_DocDetail.MaterialNetPrice _
                                              , 0, 0, 0, 0, 1, "", 0, 0, 0, 0, 0, 0, 0, "", "", "", "", "", 0, 0)
                    sbDocDetailSQL.Append(sTempSQL & ", ")

                Next

            Next

            'save sql
            sTempSQL = sbDocSQL.ToString()
            If sTempSQL <> "" Then
                ' Mid is 1-based, so keeping Len-2 characters drops the final ", ". The empty
                ' check skips the insert when there is nothing to add.
                sTempSQL = Mid(sTempSQL, 1, Len(sTempSQL) - 2)
                InventorySQL.AddGroupOfNewDocument(clsVariable.DocDBUtil, clsVariable.DocConn, tmpTrans, sTempSQL)
            End If
            'save sql
            sTempSQL = sbDocDetailSQL.ToString
            If sTempSQL <> "" Then
                sTempSQL = Mid(sTempSQL, 1, Len(sTempSQL) - 2)
                InventorySQL.InsertGroupOfDocumentDetail(clsVariable.DocDBUtil, clsVariable.DocConn, tmpTrans, clsVariable.dtDocDetailField, sTempSQL, False)
            End If

            'approve document
            For Each iAppDoc As Document_Data In importDocList
                ' Each document is approved only after its header and details have been inserted,
                ' all with the shared timestamp. The commit runs only if every approval succeeds.
                InventorySQL.ApproveDocument(clsVariable.DocDBUtil, clsVariable.DocConn, tmpTrans, iAppDoc.DocumentID, iAppDoc.DocumentShopID _
                                , FormatDateForMySQL(iAppDoc.DocumentDate), ApproveStatus.Approved, approveDate, clsVariable.HasIsUpdateDocDetailField)
            Next

            tmpTrans.Commit()
        Catch ex As Exception
            ' A failure in allocation, insert or approval undoes every document of this import and
            ' returns the exception text.
            tmpTrans.Rollback()
            resultText = ex.ToString()
            Return False
        End Try

        resultText = ""
        Return True
    End Function

    ''' <summary>
    ''' For every detail in every document whose code matches, sets the material ID, the large unit
    ''' ID and name, and the small unit ID, and converts the quantity into small units. Example:
    ''' amount 2, UnitSmallRatio 12 and UnitLargeRatio 1 give UnitSmallAmount 24.0000.
    ''' </summary>
    Private Sub UpdateAllMaterialIDAndUnitDataInImportListDocument(ByVal updateCode As String, ByVal rMaterialUnitData As DataRow, ByRef importDocList As List(Of Document_Data))
        For Each iDoc As Document_Data In importDocList
            For Each iDet As DocumentDetail_Data In iDoc.DocDetailList
                If iDet.MaterialCode = updateCode Then
                    iDet.MaterialID = rMaterialUnitData("MaterialID")
                    iDet.UnitID = rMaterialUnitData("UnitLargeID")
                    iDet.UnitName = rMaterialUnitData("UnitLargeName")
                    iDet.UnitSmallID = rMaterialUnitData("UnitSmallID")
                    ' A zero large ratio is set to 1 on the DataRow itself before dividing, which
                    ' keeps the division defined. The change stays on that row for every later
                    ' detail updated from it.
                    If rMaterialUnitData("UnitLargeRatio") = 0 Then
                        rMaterialUnitData("UnitLargeRatio") = 1
                    End If
                    iDet.UnitSmallAmount = Format(((iDet.Amount * rMaterialUnitData("UnitSmallRatio")) / rMaterialUnitData("UnitLargeRatio")), "0.0000")
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Only transfer, request and request-from-CF exports query batches, and transfer and request
    ''' use the same type IDs. Receive, sale and any other type return an empty list without
    ''' touching the database. A Nothing date bound is sent as empty text.
    ''' </summary>
    Friend Function SearchDocumentBatchForExportToMAC5(ByVal clsVariable As ClassGlobalVariable, ByVal exportDataType As ExportToMAC5DataType, ByVal startDate As Date, ByVal endDate As Date, ByRef resultText As String) As List(Of SearchDocumentBatchResult_Data)
        Dim dtbResult As DataTable, dtDocType As DataTable
        Dim dtrDT() As DataRow
        Dim docTypeName As String
        Dim docTypeID, txtStartDate, txtEndDate, txtDocReportID As String
        Dim docRowID As Integer
        Dim resultValue As New List(Of SearchDocumentBatchResult_Data)


        If startDate = Nothing Then
            txtStartDate = ""
        Else
            txtStartDate = FormatDateForMySQL(startDate)
        End If
        If endDate = Nothing Then
            txtEndDate = ""
        Else
            txtEndDate = FormatDateForMySQL(endDate)
        End If

        'get documentTypeID
        Select Case exportDataType
            Case ExportToMAC5DataType.TransferDocument
                txtDocReportID = DocType.StockTransfer & "," & BatchType.StockRequestBatch
            Case ExportToMAC5DataType.RequestDocument
                txtDocReportID = DocType.StockTransfer & "," & BatchType.StockRequestBatch
            Case ExportToMAC5DataType.RequestFromCFDocument
                txtDocReportID = DocType.CFStockRequest & "," & BatchType.CFStockRequestBatch
            Case ExportToMAC5DataType.ReceiveDocument
                Dim aReceive As New List(Of SearchDocumentBatchResult_Data)
                Return aReceive
            Case ExportToMAC5DataType.SaleDocument
                Dim aSale As New List(Of SearchDocumentBatchResult_Data)
                Return aSale
            Case Else
                Dim aNoType As New List(Of SearchDocumentBatchResult_Data)
                Return aNoType
        End Select

        ' docTypeID holds BatchStatus.Complete and is passed to SearchDocumentBatch together with
        ' BatchStatus.NotYetApprove. dtDocType is passed in and read afterward for the type names
        ' matched by BatchTypeID.
        docTypeID = BatchStatus.Complete

        dtDocType = New DataTable
        dtbResult = DocumentBatchSQL.SearchDocumentBatch(clsVariable.DocDBUtil, clsVariable.DocConn, txtStartDate, txtEndDate, txtDocReportID, docTypeID, BatchStatus.NotYetApprove, -1 _
                                                         , 0, True, False, False, clsVariable.DocLangID, dtDocType)

        resultValue = New List(Of SearchDocumentBatchResult_Data)
        For docRowID = 0 To dtbResult.Rows.Count - 1
            ' The type name is found by matching BatchTypeID against DocumentTypeID; when nothing
            ' matches, the name is empty rather than an error.
            dtrDT = dtDocType.Select("DocumentTypeID = " & dtbResult.Rows(docRowID).Item("BatchTypeID"))
            If dtrDT.Length = 0 Then
                docTypeName = ""
            Else
                docTypeName = dtrDT(0).Item("DocumentTypeName")
            End If

            Dim batchTypeDocumentHeader As String
            Dim batchRefDocumentHeader As String
            batchTypeDocumentHeader = dtbResult.Rows(docRowID).Item("BatchTypeID") & "-"
            batchTypeDocumentHeader = DocumentBatchModule.GetBatchDocumentHeader(clsVariable, dtbResult.Rows(docRowID).Item("BatchTypeID"), dtbResult.Rows(docRowID).Item("BatchYear"), dtbResult.Rows(docRowID).Item("BatchMonth"), dtbResult.Rows(docRowID).Item("BatchNumber"))

            ' A batch without a BatchRefNumber gets an empty reference header. Otherwise the
            ' reference header is built the same way from the BatchRef columns.
            If Not IsDBNull(dtbResult.Rows(docRowID).Item("BatchRefNumber")) Then
                batchRefDocumentHeader = dtbResult.Rows(docRowID).Item("BatchRefTypeID") & "-"
                batchRefDocumentHeader = DocumentBatchModule.GetBatchDocumentHeader(clsVariable, dtbResult.Rows(docRowID).Item("BatchRefTypeID"), dtbResult.Rows(docRowID).Item("BatchRefYear"), dtbResult.Rows(docRowID).Item("BatchRefMonth"), dtbResult.Rows(docRowID).Item("BatchRefNumber"))
            Else
                batchRefDocumentHeader = ""
            End If

            ' For transfer and request exports, a reference header, when present, replaces the
            ' batch's own header, so the shown number is that of the referenced batch.
            Select Case exportDataType
                Case ExportToMAC5DataType.TransferDocument, ExportToMAC5DataType.RequestDocument
                    'use batchRefDocumentHeader for header name
                    If batchRefDocumentHeader <> "" Then
                        batchTypeDocumentHeader = batchRefDocumentHeader
                    End If
            End Select

            ' DBNull columns get placeholders in the DataTable (-1, empty text, Date.MinValue)
            ' before the factory call, so the factory receives plain values.
            If IsDBNull(dtbResult.Rows(docRowID).Item("BatchRefStatus")) Then
                dtbResult.Rows(docRowID).Item("BatchRefStatus") = -1
            End If
            If IsDBNull(dtbResult.Rows(docRowID).Item("BatchName")) Then
                dtbResult.Rows(docRowID).Item("BatchName") = ""
            End If
            If IsDBNull(dtbResult.Rows(docRowID).Item("BatchDueDate")) Then
                dtbResult.Rows(docRowID).Item("BatchDueDate") = Date.MinValue
            End If
            If IsDBNull(dtbResult.Rows(docRowID).Item("BatchNote")) Then
                dtbResult.Rows(docRowID).Item("BatchNote") = ""
            End If
            resultValue.Add(SearchDocumentBatchResult_Data.NewSearchDocumentBatchResult( _
                                                                dtbResult.Rows(docRowID).Item("DocumentBatchID") _
                                                                , dtbResult.Rows(docRowID).Item("ShopID") _
                                                                , dtbResult.Rows(docRowID).Item("BatchStatus") _
                                                                , dtbResult.Rows(docRowID).Item("BatchRefID") _
                                                                , dtbResult.Rows(docRowID).Item("BatchRefShopID") _
                                                                , dtbResult.Rows(docRowID).Item("BatchRefStatus") _
                                                                , dtbResult.Rows(docRowID).Item("AlreadyProcess") _
                                                                , dtbResult.Rows(docRowID).Item("BatchTypeID") _
                                                                , docTypeName _
                                                                , dtbResult.Rows(docRowID).Item("BatchDate") _
                                                                , dtbResult.Rows(docRowID).Item("BatchDueDate") _
                                                                , batchTypeDocumentHeader _
                                                                , batchRefDocumentHeader _
                                                                , dtbResult.Rows(docRowID).Item("BatchInvID") _
                                                                , dtbResult.Rows(docRowID).Item("InventoryName") _
                                                                , dtbResult.Rows(docRowID).Item("BatchName") _
                                                                , dtbResult.Rows(docRowID).Item("BatchNote")))
        Next
        Return resultValue
    End Function

    ''' <summary>
    ''' Picks the document type IDs and a fixed output file name for the export type, formats the
    ''' date range and runs the matching query. Sale exports use their own query and writer; every
    ''' other type gets a header table and a detail table. Any exception returns False with its
    ''' text. The writers delete an existing file of the same name before writing.
    ''' </summary>
    Friend Function ExportDocumentDataToMAC5TextFile(ByVal clsVariable As ClassGlobalVariable _
                                                     , ByVal resultFolder As String _
                                                     , ByVal exportType As ExportToMAC5DataType _
                                                     , ByVal shopID As Integer _
                                                     , ByVal startDate As Date _
                                                     , ByVal endDate As Date _
                                                     , ByVal docBatchID() As Integer _
                                                     , ByVal docBatchShopID() As Integer _
                                                     , ByVal reportID As String _
                                                     , ByRef resultText As String) As Boolean
        Dim dtDocExport As DataTable
        Dim dtDocDetailExport As DataTable
        Dim isCheckCreditcard As Boolean
        Dim txtStartDate As String, txtEndDate As String
        Dim docTypeID As String, resultFileName As String

        Select Case exportType
            Case ExportToMAC5DataType.TransferDocument
                isCheckCreditcard = False
                docTypeID = DocType.StockTransfer & "," & BatchType.StockRequestBatch
                resultFileName = resultFolder & "/Export_Transfer.txt"
            Case ExportToMAC5DataType.ReceiveDocument
                isCheckCreditcard = False
                docTypeID = DocType.ReceivedOrder & "," & DocType.ReceivedStock
                resultFileName = resultFolder & "/Export_Receive.txt"
            Case ExportToMAC5DataType.RequestDocument
                isCheckCreditcard = True
                docTypeID = DocType.StockTransfer & "," & BatchType.StockRequestBatch
                resultFileName = resultFolder & "/Export_Request.txt"
            Case ExportToMAC5DataType.RequestFromCFDocument
                isCheckCreditcard = True
                docTypeID = DocType.CFStockRequest & "," & BatchType.CFStockRequestBatch
                resultFileName = resultFolder & "/Export_Request.txt"
            ' ReceiveDirect selects the same document types as ReceiveDocument but writes
            ' Receive_Direct.txt. Its header lines carry the discount flag Y and the
            ' receive-at-branch type.
            Case ExportToMAC5DataType.ReceiveDirect
                'not desided to use receiveDirct. use receiveStock instead
                docTypeID = DocType.ReceivedOrder & "," & DocType.ReceivedStock
                resultFileName = resultFolder & "/Receive_Direct.txt"


            Case ExportToMAC5DataType.SaleDocument
                isCheckCreditcard = False
                docTypeID = DocType.ShiftChangeSummary & ", " & DocType.SaleDaily
                resultFileName = resultFolder & "/Export_doc_Sale.txt"
            ' A type with no case here, such as RODocumentAtBranch or FranchiseTransferDocument,
            ' gets neither type IDs nor a file name.
            Case Else
                docTypeID = ""
                resultFileName = ""
        End Select

        ' A Nothing (default Date) bound is sent as empty text instead of a date.
        If startDate = Nothing Then
            txtStartDate = ""
        Else
            txtStartDate = FormatDateForMySQL(startDate)
        End If
        If endDate = Nothing Then
            txtEndDate = ""
        Else
            txtEndDate = FormatDateForMySQL(endDate)
        End If

        Try

            If exportType = ExportToMAC5DataType.SaleDocument Then
                dtDocExport = ExportImportMAC5SQL.GetDataForExportToMAC5ForSale(clsVariable.DocDBUtil, clsVariable.DocConn, docTypeID, txtStartDate, txtEndDate, shopID, reportID)
                If Not WriteExportSaleDataFromDataTableToTextFile(clsVariable, resultFileName, dtDocExport, resultText) Then
                    Return False
                End If
            Else
                dtDocDetailExport = New DataTable
                ' dtDocDetailExport is created here and passed in. The writer matches its rows to
                ' each header by DocumentID and ShopID.
                dtDocExport = ExportImportMAC5SQL.GetDataForExportToMAC5(clsVariable.DocDBUtil, clsVariable.DocConn, docTypeID, txtStartDate, txtEndDate, docBatchID, docBatchShopID, shopID, exportType, reportID, dtDocDetailExport)
                If Not WriteExportDataFromDataTableToTextFile(clsVariable, resultFileName, dtDocExport, dtDocDetailExport, exportType, resultText) Then
                    Return False
                End If
            End If
        Catch ex As Exception
            resultText = ex.ToString()
            Return False
        End Try

        resultText = ""
        Return True
    End Function
    ''' <summary>
    ''' Writes one H line for each document that has detail rows, followed by one L line per detail
    ''' row; documents without details write nothing. Header amounts are summed only for
    ''' RODocumentAtBranch. For every other type, the amounts in both header and detail lines are 0.
    ''' </summary>
    Private Function WriteExportDataFromDataTableToTextFile(ByVal clsVariable As ClassGlobalVariable, ByVal resultFileName As String, ByVal dtDocument As DataTable _
                                                            , ByVal dtDocDetail As DataTable, ByVal exportDataType As ExportToMAC5DataType _
                                                            , ByRef resultText As String) As Boolean
        Dim fs As System.IO.FileStream = Nothing
        Dim sw As System.IO.StreamWriter = Nothing
        'default value header
        Dim PriceSummary, discount1, discount2, idiscount1, idiscount2, tax, totalPrice As Decimal
        Dim invoiceRef As String = ""
        Dim drDocDetail() As DataRow
        Dim materialAmount As String
        Dim documentDate As Date
        Dim documentHeader As String
        Dim strHeader, strDetail As String

        Dim netPrice As Decimal

        Dim cultureInfo As New System.Globalization.CultureInfo("en-US")

        netPrice = 0

        Try
            ' Deleting first and then opening in Append mode makes each export start a new file.
            ' StreamWriter with Encoding.UTF8 writes a byte-order mark at the start.
            If System.IO.File.Exists(resultFileName) Then
                System.IO.File.Delete(resultFileName)
            End If
            fs = New System.IO.FileStream(resultFileName, IO.FileMode.Append, IO.FileAccess.Write, IO.FileShare.Write)
            sw = New System.IO.StreamWriter(fs, System.Text.Encoding.UTF8)

            For docRow As Integer = 0 To dtDocument.Rows.Count - 1
                ' Missing dates are filled in: DocumentDate becomes the current time, and a
                ' missing ReferFromDocumentDate becomes DocumentDate minus two days, so the
                ' franchise branch below always has a date.
                If IsDBNull(dtDocument.Rows(docRow).Item("DocumentDate")) Then
                    dtDocument.Rows(docRow).Item("DocumentDate") = Now
                End If
                If IsDBNull(dtDocument.Rows(docRow).Item("ReferFromDocumentDate")) Then
                    documentDate = dtDocument.Rows(docRow).Item("DocumentDate")
                    dtDocument.Rows(docRow).Item("ReferFromDocumentDate") = documentDate.AddDays(-2)
                End If
                If IsDBNull(dtDocument.Rows(docRow).Item("InvoiceRef")) Then
                    dtDocument.Rows(docRow).Item("InvoiceRef") = ""
                End If
                If IsDBNull(dtDocument.Rows(docRow).Item("AccountingCode")) Then
                    dtDocument.Rows(docRow).Item("AccountingCode") = ""
                End If
                If IsDBNull(dtDocument.Rows(docRow).Item("VendorCode")) Then
                    dtDocument.Rows(docRow).Item("VendorCode") = ""
                End If
                If IsDBNull(dtDocument.Rows(docRow).Item("DocumentTypeHeader")) Then
                    dtDocument.Rows(docRow).Item("DocumentTypeHeader") = ""
                End If

                ' Franchise transfers take the date of the document they refer to; every other
                ' type uses its own date. This date also feeds the header's date and day-count
                ' fields. It supplies the MMyyyy part of the exported number, which is built as
                ' type header, then month and year in en-US, then number: TR, March 2024 and 57
                ' give TR03202457.
                If exportDataType = ExportToMAC5DataType.FranchiseTransferDocument Then
                    documentDate = dtDocument.Rows(docRow).Item("ReferFromDocumentDate")
                Else
                    documentDate = dtDocument.Rows(docRow).Item("DocumentDate")
                End If
                'get documentNumber Header for export
                documentHeader = GetDocumentHeader(dtDocument.Rows(docRow).Item("DocumentTypeHeader") _
                                                   , dtDocument.Rows(docRow).Item("DocumentYear") _
                                                   , dtDocument.Rows(docRow).Item("DocumentMonth") _
                                                   , dtDocument.Rows(docRow).Item("DocumentNumber") _
                                                   , clsVariable.DocYearSettingType)

                'get documentNumber including month
                documentHeader = dtDocument.Rows(docRow).Item("DocumentTypeHeader") _
                    & documentDate.ToString("MMyyyy", cultureInfo) _
                    & dtDocument.Rows(docRow).Item("DocumentNumber")

                'get document detail for header calculation
                drDocDetail = dtDocDetail.Select("DocumentID = " & dtDocument.Rows(docRow).Item("DocumentID") _
                    & " AND ShopID = " & dtDocument.Rows(docRow).Item("ShopID"))

                ' The header's account code stays blank except for transfer, request,
                ' request-from-CF, receive-direct and franchise-transfer exports.
                Dim accountCode As String
                accountCode = ""

                If drDocDetail.Length > 0 Then
                    PriceSummary = 0D
                    discount1 = 0D
                    discount2 = 0D
                    tax = 0D

                    totalPrice = 0D
                    idiscount1 = 0.0
                    idiscount2 = 0.0
                    Select Case exportDataType
                        ' For RODocumentAtBranch, the totals are rebuilt from the detail rows,
                        ' each term rounded to two places before adding. Example: price 100 and
                        ' amount 3 give 300; a 10 percent discount is 30; net 270 and tax 18.90
                        ' give totalPrice 288.90 and PriceSummary 288.90 - 18.90 + 30 = 300.
                        Case ExportToMAC5DataType.RODocumentAtBranch
                            'summary different with document header and using document detail
                            'create document header
                            For i As Integer = 0 To drDocDetail.Length - 1
                                materialAmount = Format(drDocDetail(i).Item("ProductPricePerUnit") * drDocDetail(i).Item("ProductAmount"), "0.00")
                                discount2 += Format((drDocDetail(i).Item("ProductDiscount") * materialAmount) / 100, "0.00")
                                tax += Format(drDocDetail(i).Item("ProductTax"), "0.00")
                                totalPrice += Format(drDocDetail(i).Item("ProductNetPrice"), "0.00")
                            Next
                            totalPrice += tax
                            PriceSummary = totalPrice - tax + discount2

                        Case Else
                            'initialize income value for found first row that have materialCode and sum the value

                    End Select
                    netPrice = 0

                    Select Case exportDataType
                        Case ExportToMAC5DataType.TransferDocument, ExportToMAC5DataType.RequestDocument, _
                                ExportToMAC5DataType.RequestFromCFDocument, ExportToMAC5DataType.ReceiveDirect, ExportToMAC5DataType.FranchiseTransferDocument
                            accountCode = dtDocument.Rows(docRow).Item("AccountingCode")
                    End Select

                    ' invoiceRef is empty for every header written here, and discount1, idiscount1
                    ' and idiscount2 stay 0. The detail count is the number of matched detail
                    ' rows.
                    strHeader = CreateStringForMAC5TextFileHeader(exportDataType, documentDate, documentHeader _
                                                , dtDocument.Rows(docRow).Item("VendorCode") _
                                                , accountCode _
                                                , drDocDetail.Length, PriceSummary, discount1 _
                                                , discount2, idiscount1, idiscount2, tax, totalPrice, invoiceRef _
                                                , dtDocument.Rows(docRow).Item("DocumentTypeID"))
                    'get header information and create document
                    'create sub item
                    sw.WriteLine(strHeader)
                    Dim ratio1 As Double
                    Dim perDiscount As Decimal
                    Dim subtotalprice As Decimal
                    Dim taxType As Integer
                    subtotalprice = 0.0
                    perDiscount = 0.0
                    netPrice = 0
                    taxType = 0
                    tax = 0

                    ' Per-line amounts are reset before the loop. Types other than
                    ' RODocumentAtBranch set them back to 0 on every line.
                    For i As Integer = 0 To drDocDetail.Length - 1
                        If IsDBNull(drDocDetail(i).Item("MaterialCode")) Then
                            drDocDetail(i).Item("MaterialCode") = ""
                        End If
                        If IsDBNull(drDocDetail(i).Item("StoreCode")) Then
                            drDocDetail(i).Item("StoreCode") = ""
                        End If
                        If IsDBNull(drDocDetail(i).Item("UnitLargeName")) Then
                            drDocDetail(i).Item("UnitLargeName") = ""
                        End If

                        ' A zero small ratio is set to 1 on the row before dividing. The quantity
                        ' is converted back from small units, the reverse of the import
                        ' conversion: UnitSmallAmount 24, UnitLargeRatio 1 and UnitSmallRatio 12
                        ' give 2.00.
                        If drDocDetail(i).Item("UnitSmallRatio") = 0 Then
                            drDocDetail(i).Item("UnitSmallRatio") = 1
                        End If

                        ratio1 = (drDocDetail(i).Item("UnitSmallAmount") * drDocDetail(i).Item("UnitLargeRatio")) / drDocDetail(i).Item("UnitSmallRatio")

                        materialAmount = Format(ratio1, "0.00")

                        Select Case exportDataType
                            ' The per-line RODocumentAtBranch values mirror the header sums. The
                            ' subtotal goes to the price column, the percentage-based discount to
                            ' the discount column, and net plus tax to the total column, each
                            ' rounded to two places.
                            Case ExportToMAC5DataType.RODocumentAtBranch
                                'merge data in pos document detail into MAC5 Detail
                                subtotalprice = Format(drDocDetail(i).Item("ProductPricePerUnit") * drDocDetail(i).Item("ProductAmount"), "0.00")
                                perDiscount = Format((drDocDetail(i).Item("ProductDiscount") * subtotalprice) / 100, "0.00")
                                netPrice = 0
                                tax = Format(drDocDetail(i).Item("ProductTax"), "0.00")
                                totalPrice = Format(drDocDetail(i).Item("ProductNetPrice"), "0.00") + tax
                            Case Else
                                subtotalprice = 0
                                perDiscount = 0
                                tax = 0
                                netPrice = 0
                                taxType = 0
                                totalPrice = 0
                        End Select

                        'set value into string
                        strDetail = CreateStringForMAC5TextFileDetail(exportDataType, i + 1, drDocDetail(i).Item("MaterialCode") _
                                                                      , dtDocument.Rows(docRow).Item("AccountingCode") _
                                                                      , drDocDetail(i).Item("StoreCode") _
                                                                      , materialAmount, drDocDetail(i).Item("UnitLargeName") _
                                                                      , subtotalprice, perDiscount, netPrice, taxType, totalPrice, tax)
                        ' Line numbers restart at 1 for each document. The document's
                        ' AccountingCode is passed as the account on every line.
                        sw.WriteLine(strDetail)
                        'next document
                    Next
                End If
            Next
            sw.Close()
            fs.Close()

        Catch ex As Exception
            ' The streams are closed on failure so the file is released. Lines written before the
            ' failure remain in it.
            If sw IsNot Nothing Then sw.Close()
            If fs IsNot Nothing Then fs.Close()
            resultText = ex.ToString()
            Return False
        End Try

        resultText = ""
        Return True
    End Function

    ''' <summary>
    ''' Groups sale rows by ProductLevelID and DocumentDate. A header line is written whenever
    ''' either value differs from the previous row, and each row then adds one detail line. Rows
    ''' therefore need to arrive sorted by those two columns, or a group interrupted by other rows
    ''' gets more than one header. All amounts are 0; only codes, quantity and unit carry data.
    ''' </summary>
    Private Function WriteExportSaleDataFromDataTableToTextFile(ByVal clsVariable As ClassGlobalVariable, ByVal resultFileName As String, ByVal dtSaleData As DataTable, ByRef resultText As String) As Boolean
        Dim fs As System.IO.FileStream = Nothing
        Dim sw As System.IO.StreamWriter = Nothing
        'default value header
        Dim invoiceRef As String = ""
        Dim docDate As Date, priceLevel As Integer
        Dim lineNumber As Integer
        Dim dtDocHeader As DataTable
        Dim strData As String

        Try
            If System.IO.File.Exists(resultFileName) Then
                System.IO.File.Delete(resultFileName)
            End If
            fs = New System.IO.FileStream(resultFileName, IO.FileMode.Append, IO.FileAccess.Write, IO.FileShare.Write)
            sw = New System.IO.StreamWriter(fs, System.Text.Encoding.UTF8)

            ' These starting values make the first row open a header, as long as its level and
            ' date differ from -1 and the default Date.
            docDate = Nothing
            priceLevel = -1

            For docRow As Integer = 0 To dtSaleData.Rows.Count - 1

                If IsDBNull(dtSaleData.Rows(docRow).Item("StoreCode")) Then
                    dtSaleData.Rows(docRow).Item("StoreCode") = ""
                End If
                If IsDBNull(dtSaleData.Rows(docRow).Item("AccountingCode")) Then
                    dtSaleData.Rows(docRow).Item("AccountingCode") = ""
                End If
                If IsDBNull(dtSaleData.Rows(docRow).Item("MaterialCode")) Then
                    dtSaleData.Rows(docRow).Item("MaterialCode") = ""
                End If
                If IsDBNull(dtSaleData.Rows(docRow).Item("UnitLargeName")) Then
                    dtSaleData.Rows(docRow).Item("UnitLargeName") = ""
                End If
                If IsDBNull(dtSaleData.Rows(docRow).Item("Amount")) Then
                    dtSaleData.Rows(docRow).Item("Amount") = 0
                End If

                If priceLevel <> dtSaleData.Rows(docRow).Item("ProductLevelID") _
                    Or docDate <> dtSaleData.Rows(docRow).Item("DocumentDate") Then
                    'if productLevelID change, document date change.
                    'update new productLevel, document date
                    'and create document header

                    'set line number to 1 
                    lineNumber = 1

                    'get available row data for this productLevel and docDate
                    priceLevel = dtSaleData.Rows(docRow).Item("ProductLevelID")
                    docDate = dtSaleData.Rows(docRow).Item("DocumentDate")

                    ' The header's detail count comes from a copy of the whole table filtered to
                    ' the current level and date. It counts every matching row in the table, not
                    ' only the consecutive run written under this header.
                    dtDocHeader = dtSaleData.Copy
                    ' The For bound is evaluated once, so the check for i = Count stops the loop
                    ' after RemoveAt has shrunk the table. i -= 1 makes the next pass look again
                    ' at the row that moved into the removed slot.
                    For i As Integer = 0 To dtDocHeader.Rows.Count - 1
                        If i = dtDocHeader.Rows.Count Then
                            Exit For
                        End If
                        If Not (dtDocHeader.Rows(i).Item("ProductLevelID") = priceLevel _
                            And dtDocHeader.Rows(i).Item("DocumentDate") = docDate) Then
                            'remove data
                            dtDocHeader.Rows.RemoveAt(i)
                            i -= 1
                        End If
                    Next

                    'generate result
                    strData = CreateStringForMAC5TextFileHeader(ExportToMAC5DataType.SaleDocument, docDate, Format(docDate, "ddMMyyyy") & priceLevel, "", dtSaleData.Rows(docRow).Item("AccountingCode") _
                                                                , dtDocHeader.Rows.Count, 0D, 0D, 0D, 0D, 0D, 0D, 0D, "", dtSaleData.Rows(docRow).Item("DocumentTypeID"))
                    ' The document number is the date as ddMMyyyy followed by the level: 5 March
                    ' 2024 at level 2 gives 050320242. The vendor is blank, and the current row's
                    ' AccountingCode and DocumentTypeID stand for the whole header.
                    sw.WriteLine(strData)

                End If

                'create document detail
                strData = CreateStringForMAC5TextFileDetail(ExportToMAC5DataType.SaleDocument, lineNumber, dtSaleData.Rows(docRow).Item("MaterialCode") _
                                                            , dtSaleData.Rows(docRow).Item("AccountingCode") _
                                                            , dtSaleData.Rows(docRow).Item("StoreCode") _
                                                            , Format(dtSaleData.Rows(docRow).Item("Amount"), "0.##") _
                                                            , dtSaleData.Rows(docRow).Item("UnitLargeName") _
                                                            , 0, 0 _
                                                            , 0, 0, 0, 0)
                ' Amount is written with "0.##", so 3 becomes "3" and 2.5 becomes "2.5".
                ' lineNumber goes back to 1 at the next header.
                sw.WriteLine(strData)
                lineNumber += 1

            Next
            sw.Close()
            fs.Close()

        Catch ex As Exception
            If sw IsNot Nothing Then sw.Close()
            If fs IsNot Nothing Then fs.Close()
            resultText = ex.ToString()
            Return False
        End Try

        resultText = ""
        Return True
    End Function
    ''' <summary>
    ''' Builds one comma-separated H line. The export type selects the vendor, destination account,
    ''' pay date, discount flag and MAC5 document type. Types with no case here, such as
    ''' RODocumentAtBranch and FranchiseTransferDocument, leave those fields blank and the type 0.
    ''' Dates are written as dd/MM/yyyy in invariant culture.
    ''' </summary>
    Private Function CreateStringForMAC5TextFileHeader(ByVal exportType As ExportToMAC5DataType, ByVal documentDate As Date, ByVal docHeader As String _
                                                , ByVal vendorCode As String, ByVal accountCode As String, ByVal amountDetailData As Integer _
                                                , ByVal priceSummary As Decimal, ByVal discount1 As Decimal, ByVal discount2 As Decimal _
                                                , ByVal iDiscount1 As Decimal, ByVal iDiscount2 As Decimal, ByVal taxSummary As Decimal _
                                                , ByVal totalPrice As Decimal, ByVal invoiceRef As String _
                                                , ByVal DocTypeID As String) As String
        Dim cul As System.Globalization.CultureInfo = System.Globalization.CultureInfo.InvariantCulture
        Dim strHeader As String
        Dim IsDescount As String = "N"
        Dim docTypeTemp As Integer
        Dim toAccountCode As String
        Dim vendor, payDate, docRef As String
        Dim diffDate As Integer


        'set header document information
        toAccountCode = ""
        ' These fields stay blank unless a case below fills them. docRef is empty in every case,
        ' so the document number field holds docHeader alone.
        vendor = ""
        docRef = ""
        payDate = ""
        docTypeTemp = 0

        Select Case exportType
            Case ExportToMAC5DataType.ReceiveDirect
                IsDescount = "Y"
                vendor = vendorCode
                docTypeTemp = MAC_DOCTYPE_RECEIVEATBRANCH
            Case ExportToMAC5DataType.ReceiveDocument
                vendor = vendorCode
                docTypeTemp = MAC_DOCTYPE_RECEIVE
            Case ExportToMAC5DataType.TransferDocument
                vendor = accountCode
                toAccountCode = accountCode
                docTypeTemp = MAC_DOCTYPE_TRANSFER
                If DocTypeID = 3 Then
                Else
                End If
            ' Request exports put the account code in the vendor field and a pay date two days
            ' after the document date, so 30/01/2024 gives 01/02/2024.
            Case ExportToMAC5DataType.RequestDocument, ExportToMAC5DataType.RequestFromCFDocument
                vendor = accountCode
                toAccountCode = ""
                payDate = documentDate.AddDays(2).ToString("dd/MM/yyyy", cul)
                docTypeTemp = MAC_DOCTYPE_FRANCHISE
            Case ExportToMAC5DataType.SaleDocument
                toAccountCode = accountCode
                docTypeTemp = MAC_DOCTYPE_SALE

        End Select

        'generate day difference from document date
        diffDate = CInt(DateDiff(DateInterval.Day, documentDate, Now))

        'generate result
        strHeader = "H," & documentDate.ToString("dd/MM/yyyy", cul) & "," & CStr(docTypeTemp) _
            & "," & docRef & docHeader & "," & vendor & "," & invoiceRef _
            & "," & CStr(diffDate) & "," & Now.ToString("dd/MM/yyyy", cul) & ",," & toAccountCode _
            & ",,,,,,,0," & payDate _
            & ",," & CStr(amountDetailData) & "," & IsDescount _
            & "," & Format(priceSummary, "0.00") & "," & Format(discount1, "0.00") & "," & CStr(discount2) _
            & "," & CStr(iDiscount1) & "," & CStr(iDiscount2) & "," & CStr(taxSummary) _
            & "," & CStr(totalPrice) & ",0,,จากระบบ pRoMiSe,,,,,,,"
        ' The day-count field is whole days from the document date to now, for example 0 on the
        ' same day, and the field after it is today's date. priceSummary and discount1 are fixed
        ' to two decimals; the other amounts go through CStr, which follows the current culture.
        Return strHeader
    End Function
    ''' <summary>
    ''' Builds one L line. RODocumentAtBranch puts the account code in the store column; other types
    ''' put the store code there. Price, tax and total use "0.##", so 300 becomes "300" and 18.9
    ''' becomes "18.9".
    ''' </summary>
    Private Function CreateStringForMAC5TextFileDetail(ByVal exportType As ExportToMAC5DataType _
                                                       , ByVal runningNo As Integer _
                                                       , ByVal materialCode As String _
                                                       , ByVal accountCode As String _
                                                       , ByVal storeCode As String _
                                                       , ByVal materialAmount As String _
                                                       , ByVal unitName As String _
                                                       , ByVal price As Decimal _
                                                       , ByVal discount As Decimal _
                                                       , ByVal perDiscount As Decimal _
                                                       , ByVal taxType As Integer _
                                                       , ByVal materialNetPriceIncludeVAT As Decimal _
                                                       , ByVal tax As Decimal) As String
        Dim strDetail As String
        Dim textDiscount As String
        Dim textStoreCode As String

        Select Case exportType
            Case ExportToMAC5DataType.RODocumentAtBranch
                textStoreCode = accountCode
            Case Else
                textStoreCode = storeCode
        End Select

        ' A zero or negative discount leaves the column empty instead of writing 0. A positive
        ' discount is converted implicitly to String, so 30 gives "30" and 12.5 gives "12.5".
        If discount > 0 Then
            textDiscount = discount
        Else
            textDiscount = ""
        End If

        strDetail = "L," & runningNo _
        & "," & materialCode _
        & ",," & accountCode _
        & ",,,," & textStoreCode _
        & ",,Y," & materialAmount _
        & ",,," & unitName _
        & "," & Format(price, "0.##") _
        & "," & textDiscount _
        & ",," & Format(tax, "0.##") _
        & "," & Format(materialNetPriceIncludeVAT, "0.##") _
        & ",,,,,,,,,"
        Return strDetail
    End Function
End Module
