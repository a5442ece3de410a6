' Loads one inventory document into a Document_Data object, and can also load its detail lines.
' LoadDocumentAndItDetail reads the header row and checks staff access for status 0 and 1
' documents. It then fills the document number, reference, template, vendor, payment and audit
' fields, and calls RefreshDocumentDetail when detail lines are wanted. RefreshDocumentDetail
' fetches unit ratios, last order amounts and current stock in bulk for all lines, rebuilds
' DocDetailList and recomputes the totals. Both methods work through the connection, language and
' settings held in the shared ClassGlobalVariable, and the loader also writes DefaultShopVAT back
' into it.
Imports System.Data.SqlClient
Imports pRoMiSeUtil.pRoMiSeUtil

Imports CommonUtilClass
Imports POSDBSQLFront.POSUtilSQL
Imports POSInventoryJALLABEXModule.ProgramPropertyModule
Imports TemplateClass.TemplateModule

Partial Module DocumentModule

    Private WithEvents LangModule As Object
    ''' <summary>
    ''' Returns False with a message in resultText when the document is missing, access is refused
    ''' or the detail refresh fails. On success it returns True with an empty resultText, and
    ''' docData is always replaced by a new object, even on failure. The header is read from the
    ''' first returned row only.
    ''' </summary>
    Friend Function LoadDocumentAndItDetail(ByVal clsVariable As ClassGlobalVariable, ByVal docID As Integer, ByVal docShopID As Integer, ByVal fromTempTable As Boolean, ByVal oldDocID As Integer, ByVal oldDocShopID As Integer, ByVal listDocDetail As Boolean, ByRef docData As Document_Data, ByRef resultText As String) As Boolean
        Dim dtDoc As DataTable = InventorySQL.GetDocument(clsVariable.DocDBUtil, clsVariable.DocConn, docID, docShopID, clsVariable.DocLangID)
        Dim DocTemplateData As DataTable
        Dim docStatus_temp As Object

        docData = New Document_Data
        ' When nothing is found, both IDs are set to -1 so callers can tell an empty result from a
        ' loaded document, whose IDs are set only at the end.
        If dtDoc.Rows.Count = 0 Then	'กรณีไม่พบเอกสารนี้
            docData.DocumentID = -1
            docData.DocumentShopID = -1
            resultText = "ไม่พบเอกสารดังกล่าว"
            Return False
        End If

        docStatus_temp = dtDoc.Rows(0).Item("DocumentStatus")
        ' Only status 0 and 1 documents go through the staff access check, and a refusal stops
        ' loading before any other field is filled.
        If docStatus_temp = 2 Then
            docData.ApproveDocStaffID = dtDoc.Rows(0).Item("ApproveBy")
        ElseIf docStatus_temp = 1 OrElse docStatus_temp = 0 Then
            docData.ApproveDocStaffID = -1
            If Not DocumentUtil.CheckStaffCanAccessDocument(clsVariable, dtDoc.Rows(0).Item("CurrentAccessStaff"), clsVariable.DocCurrentStaffData.iStaffID, dtDoc.Rows(0).Item("DocumentID"), dtDoc.Rows(0).Item("ShopID"), resultText) Then
                Return False
            End If
        Else
            docData.ApproveDocStaffID = -1
        End If

        docStatus_temp = dtDoc.Rows(0).Item("DocumentStatus")
        ' A status 0 document is always read from the temporary detail table, whatever the caller
        ' passed. The forced value is also stored in thisDocumentInTemp.
        If docStatus_temp = 0 Then
            fromTempTable = True
        End If

        ' Runs before DocumentForm and DocumentTypeProperty are read below, so the form fallback
        ' and the compare-form check see the values this call sets.
        docData.SetDocumentTypeAndProperty(clsVariable.DocDBUtil, clsVariable.DocConn, clsVariable.ProgramPropertyList, dtDoc.Rows(0).Item("DocumentTypeID"))
        docData.DocumentTypeName = dtDoc.Rows(0).Item("DocumentTypeName")

        docData.DocumentStatus = dtDoc.Rows(0).Item("DocumentStatus")
        docData.IsAddReduceDocument = dtDoc.Rows(0).Item("IsAddReduceDoc")
        docData.MovementInStock = dtDoc.Rows(0).Item("MovementInStock")

        ' Only a document still of unknown form is switched to the add/reduce form, so a form set
        ' by the type above is kept.
        If docData.IsAddReduceDocument = 1 And docData.DocumentForm = Document_Data.DocumentFormType.UnknownForm Then
            docData.DocumentForm = Document_Data.DocumentFormType.Form_AddReduceDocument
        End If

        ' A status 0 document gets an empty number. Other statuses build it from the type header,
        ' year, month, running number and the year setting.
        If dtDoc.Rows(0).Item("DocumentStatus") = 0 Then
            docData.DocumentNumber = ""
        Else
            docData.DocumentNumber = GetDocumentHeader(dtDoc.Rows(0).Item("DocumentTypeHeader"), dtDoc.Rows(0).Item("DocumentYear"), dtDoc.Rows(0).Item("DocumentMonth"), dtDoc.Rows(0).Item("DocumentNumber"), clsVariable.DocYearSettingType)
        End If

        ' A non-zero DocumentIDRef means this document points to another one. The lookup also
        ' receives DocumentRefStatus and DocumentRefTypeID, and the count-compare choice further
        ' down depends on them. With no reference, all reference fields are reset to empty or
        ' zero.
        If dtDoc.Rows(0).Item("DocumentIDRef") <> 0 Then
            docData.DocumentRefNumber = InventorySQL.GetDocumentNumberHeader(clsVariable.DocDBUtil, clsVariable.DocConn, dtDoc.Rows(0).Item("DocumentIDRef"), dtDoc.Rows(0).Item("DocIDRefShopID"), clsVariable.DocLangID, clsVariable.DocYearSettingType, docData.DocumentRefStatus, docData.DocumentRefTypeID)
            docData.DocumentRefID = dtDoc.Rows(0).Item("DocumentIDRef")
            docData.DocumentRefShopID = dtDoc.Rows(0).Item("DocIDRefShopID")
            ' With the setting on, the referenced document's template code is added to its number
            ' in the same way this document's own number is handled further down.
            If clsVariable.IsDisplayTemplateCodeInDocumentNumber = True Then
                Dim templateCode As String = InventorySQL.GetTemplateCodeFromDocument(clsVariable.DocDBUtil, clsVariable.DocConn, docData.DocumentRefID, docData.DocumentRefShopID)
                docData.DocumentRefNumber = SetTemplateCodeToDocumentNumber(docData.DocumentRefNumber, templateCode)
            End If
        Else
            docData.DocumentRefNumber = ""
            docData.DocumentRefID = 0
            docData.DocumentRefShopID = 0
            docData.DocumentRefStatus = 0
            docData.DocumentRefTypeID = 0
        End If

        If IsDBNull(dtDoc.Rows(0).Item("DocumentDate")) = False Then
            docData.DocumentDate = dtDoc.Rows(0).Item("DocumentDate")
        Else
            docData.DocumentDate = Nothing
        End If

        If IsDBNull(dtDoc.Rows(0).Item("InvoiceRef")) = False Then
            docData.InvoiceRef = dtDoc.Rows(0).Item("InvoiceRef")
        Else
            docData.InvoiceRef = ""
        End If

        If IsDBNull(dtDoc.Rows(0).Item("Remark")) = False Then
            docData.DocumentNote = dtDoc.Rows(0).Item("Remark")
        Else
            docData.DocumentNote = ""
        End If

        ' The inventory ID must be set before the material selection and the shop VAT lookup,
        ' because both read it.
        docData.DocumentInventoryID = dtDoc.Rows(0).Item("ProductLevelID")
        docData.DocumentToInventoryID = dtDoc.Rows(0).Item("ToInvID")
        docData.DocumentFromInventoryID = dtDoc.Rows(0).Item("FromInvID")
        docData.SetSelectMaterialFromThisDocument(clsVariable.DocDBUtil, clsVariable.DocConn, docData.DocumentInventoryID, docData.DocumentType, clsVariable.CheckMaterialDataInMaterialDocumentTypeSettingTable)

        ' Writes the shop VAT into the shared settings object, so it changes for every later user
        ' of clsVariable, not only for this document.
        clsVariable.DefaultShopVAT = InventorySQL.GetShopVAT(clsVariable.DocDBUtil, clsVariable.DocConn, docData.DocumentInventoryID)

        docData.DocumentBatchID = dtDoc.Rows(0).Item("DocumentBatchID")
        docData.DocumentBatchShopID = dtDoc.Rows(0).Item("DocumentBatchShopID")

        ' Some databases may lack the template columns. Reading a missing column from a DataRow
        ' throws, so the column's presence is checked first and the IDs default to 0.
        If clsVariable.HasFieldInDocument("FromTemplateID") = False Then
            docData.FromTemplateID = 0
            docData.FromTemplateShopID = 0
        Else
            docData.FromTemplateID = dtDoc.Rows(0).Item("FromTemplateID")
            docData.FromTemplateShopID = dtDoc.Rows(0).Item("FromTemplateShopID")
            ' Template data is loaded only when both the ID and the shop ID are non-zero.
            If docData.FromTemplateID <> 0 And docData.FromTemplateShopID <> 0 Then
                DocTemplateData = TemplateSQL.GetTemplateData(clsVariable.DocDBUtil, clsVariable.DocConn, dtDoc.Rows(0).Item("FromTemplateID"), dtDoc.Rows(0).Item("FromTemplateShopID"), clsVariable.DocLangID)
                docData.TemplateLockProperty = DocumentLockEditProperty_Data.NewLockEditPropertyFromDataTable(DocTemplateData)
                If clsVariable.IsDisplayTemplateCodeInDocumentNumber = True Then
                    ' A null template code is replaced with an empty string in the table itself
                    ' before it is passed on, so the number formatting never receives DBNull.
                    If IsDBNull(DocTemplateData.Rows(0).Item("TemplateCode")) Then
                        DocTemplateData.Rows(0).Item("TemplateCode") = ""
                    End If
                    docData.DocumentNumber = SetTemplateCodeToDocumentNumber(docData.DocumentNumber, DocTemplateData.Rows(0).Item("TemplateCode"))
                End If
            End If
        End If

        docData.CompareAmountFromType = dtDoc.Rows(0).Item("CompareAmountFromType")
        ' CountNoForCompare comes from IsSmallUnit only when the referenced document has status 3
        ' or 4. Otherwise it is 0, and a type using the compare form overrides either value with
        ' 1.
        Select Case docData.DocumentRefStatus
            Case 3, 4	'เป็นใบนับสต็อก
                docData.CountNoForCompare = dtDoc.Rows(0).Item("IsSmallUnit")
            Case Else
                docData.CountNoForCompare = 0
        End Select

        If docData.DocumentTypeProperty.IsUseCompareForm = True Then
            docData.CountNoForCompare = 1
        End If

        docData.VendorID = dtDoc.Rows(0).Item("VendorID")
        docData.VendorGroupID = dtDoc.Rows(0).Item("VendorGroupID")
        docData.VendorGroupShopID = dtDoc.Rows(0).Item("VendorShopID")

        ' Only a stored value of exactly 1 locks editing of detail lines; any other value leaves
        ' them editable.
        If dtDoc.Rows(0).Item("LockEditDetail") = 1 Then
            docData.LockEditDocDetail = True
        Else
            docData.LockEditDocDetail = False
        End If

        If IsDBNull(dtDoc.Rows(0).Item("TermOfPayment")) = True Then
            docData.TermOfPayment = 0
        Else
            docData.TermOfPayment = dtDoc.Rows(0).Item("TermOfPayment")
        End If
        docData.CreditDay = dtDoc.Rows(0).Item("CreditDay")

        If IsDBNull(dtDoc.Rows(0).Item("DueDate")) = False Then
            docData.DueDate = dtDoc.Rows(0).Item("DueDate")
        Else
            docData.DueDate = Nothing
        End If

        ' The invoice/PO fields are guarded like the template columns. Without the column, all
        ' three are set to Nothing.
        If clsVariable.HasFieldInDocument("InvoicePODate") = False Then
            docData.InvoicePODate = Nothing
            docData.InvoicePOTotalPriceBeforeVAT = Nothing
            docData.InvoicePOTotalPriceIncludeVAT = Nothing
        Else
            If IsDBNull(dtDoc.Rows(0).Item("InvoicePODate")) = True Then
                docData.InvoicePODate = Nothing
            Else
                docData.InvoicePODate = dtDoc.Rows(0).Item("InvoicePODate")
            End If
            docData.InvoicePOTotalPriceBeforeVAT = dtDoc.Rows(0).Item("InvoicePOTotalPriceBeforeVAT")
            docData.InvoicePOTotalPriceIncludeVAT = dtDoc.Rows(0).Item("InvoicePOTotalPriceIncludeVAT")
        End If

        If IsDBNull(dtDoc.Rows(0).Item("InsertDate")) = False Then
            docData.InsertDate = dtDoc.Rows(0).Item("InsertDate")
        Else
            docData.InsertDate = Nothing
        End If
        docData.InsertStaffID = dtDoc.Rows(0).Item("InputBy")
        If IsDBNull(dtDoc.Rows(0).Item("UpdateDate")) = False Then
            docData.UpdateDate = dtDoc.Rows(0).Item("UpdateDate")
        Else
            docData.UpdateDate = Nothing
        End If
        docData.UpdateStaffID = dtDoc.Rows(0).Item("UpdateBy")
        If IsDBNull(dtDoc.Rows(0).Item("ApproveDate")) = False Then
            docData.ApproveDate = dtDoc.Rows(0).Item("ApproveDate")
        Else
            docData.ApproveDate = Nothing
        End If
        docData.ApproveDocStaffID = dtDoc.Rows(0).Item("ApproveBy")
        If IsDBNull(dtDoc.Rows(0).Item("CancelDate")) = False Then
            docData.CancelDate = dtDoc.Rows(0).Item("CancelDate")
        Else
            docData.CancelDate = Nothing
        End If
        docData.CancelStaffID = dtDoc.Rows(0).Item("VoidBy")

        ' With listDocDetail False, no lines are loaded, and only the highest detail ID is set
        ' from whatever the list holds.
        If listDocDetail = True Then	  '====== Fill Data =====
            If RefreshDocumentDetail(clsVariable, docID, docShopID, fromTempTable, docData, resultText) = False Then
                Return False
            End If
        Else
            docData.SetMaxDocDetailID()
        End If

        ' The access hold on the previously open document is released only after the new one
        ' loaded successfully. Any earlier return False leaves the old document held.
        If (oldDocID > 0 And oldDocShopID > 0) Then
            DocumentUtil.ReleaseCurrentAccessStaff(clsVariable, oldDocID, oldDocShopID)
        End If

        ' IDs and the temp flag are set last. ChangeUpdateDate is cleared so the freshly loaded
        ' state counts as unchanged.
        docData.DocumentID = docID
        docData.DocumentShopID = docShopID
        docData.thisDocumentInTemp = fromTempTable
        docData.ChangeUpdateDate = False

        resultText = ""
        Return True
    End Function

    ''' <summary>
    ''' Rebuilds docData.DocDetailList from the database rows of one document and then recomputes
    ''' the document totals. docData must already hold its status, form, type properties, inventory
    ''' IDs and date, as LoadDocumentAndItDetail sets them. In the code shown, it always returns
    ''' True.
    ''' </summary>
    Friend Function RefreshDocumentDetail(ByVal clsVariable As ClassGlobalVariable, ByVal docID As Integer, ByVal docShopID As Integer, ByVal fromTempTable As Boolean, ByRef docData As Document_Data, ByRef resultText As String) As Boolean
        Dim DocDetailData As DataTable
        Dim productDataInCompare As DataTable
        Dim dtUnitRatio As DataTable
        Dim dtMaterialCurrentStock As DataTable
        Dim detailAmount As Decimal
        Dim detailLargeAmount As Decimal
        Dim baseUnitPrice As Decimal
        Dim detailPriceTotal As Decimal
        Dim detailDiscountAmount As Decimal
        Dim detailCompareNetPrice As Decimal
        Dim detailCompareVAT As Decimal
        Dim detailCompareLastOrderDate As Date
        Dim barBox As Integer
        Dim productCodeList As String
        Dim productUnitList As String
        Dim useCurrentDocDate As Boolean
        Dim materialCurrentStock As Decimal
        Dim str_CurrentStock As String
        Dim dataRow_Temp() As DataRow
        Dim useDocDateAsCurrentDateWhenAppDoc As Boolean
        Dim currentStockDate As Date
        Dim dtUseDate As Date
        Dim frmFormat As POSMySQL.POSControl.FormatClass

        productCodeList = ""
        productUnitList = ""
        frmFormat = New POSMySQL.POSControl.FormatClass	'<New===
        ' fromTempTable chooses between the temporary and the main detail table. Extra columns are
        ' added to the table before any row is read.
        DocDetailData = InventorySQL.GetDocumentDetail(clsVariable.DocDBUtil, clsVariable.DocConn, docID, docShopID, fromTempTable)
        SetAdditionalColumnInDocDetailDataTable(clsVariable, False, DocDetailData)

        ' Stock is never refreshed for status 2, 3, 4 or 99. Other statuses refresh it only for
        ' the count, order, adjust and order-from-compare forms, and only when the type property
        ' asks for it.
        Select Case docData.DocumentStatus
            Case 2, 3, 4, 99	'Approve or Cancel
                useCurrentDocDate = False
            Case Else
                Select Case docData.DocumentForm
                Case Document_Data.DocumentFormType.Form_CountStockDocument, Document_Data.DocumentFormType.Form_OrderDocument, Document_Data.DocumentFormType.Form_Adjust, Document_Data.DocumentFormType.Form_OrderDocumentFromCompareForm
                    useCurrentDocDate = docData.DocumentTypeProperty.RefreshCurrentStockWhenLoaDocument
                Case Else
                    useCurrentDocDate = False
            End Select
        End Select

        productCodeList = ""
        productUnitList = ""
        ' The ID lists are built only when last order amounts or current stock are needed. If they
        ' are empty, each lookup below gets an empty DataTable instead of a database call.
        If docData.DocumentTypeProperty.DisplayLastOrderAmount = True Or useCurrentDocDate = True Then
            For barBox = 0 To DocDetailData.Rows.Count - 1
                productCodeList = productCodeList & DocDetailData.Rows(barBox).Item("ProductID") & ", "
                productUnitList = productUnitList & DocDetailData.Rows(barBox).Item("ProductUnit") & ", "
            Next
            If productCodeList <> "" Then
                ' Removes the trailing separator. For example, "12, 15, " has length 8, and Mid of
                ' its first 6 characters gives "12, 15".
                productCodeList = Mid(productCodeList, 1, Len(productCodeList) - 2)
                productUnitList = Mid(productUnitList, 1, Len(productUnitList) - 2)
            End If
        End If

        If productUnitList <> "" Then
            dtUnitRatio = MaterialSQL.GetAllUnitRatio(clsVariable.DocDBUtil, clsVariable.DocConn, productUnitList)
        Else
            dtUnitRatio = New DataTable
        End If

        ' Both the inventory and the document type used for the last-order lookup are worked out
        ' from the document form, so different forms may compare against different stock
        ' locations.
        If docData.DocumentTypeProperty.DisplayLastOrderAmount = True And productCodeList <> "" Then
            productDataInCompare = MaterialSQL.GetMaterialLastOrderAmount(clsVariable.DocDBUtil, clsVariable.DocConn, productCodeList, MaterialModule.GetInventoryIDForDocumentLastAmount(docData.DocumentForm, docData.DocumentInventoryID, docData.DocumentToInventoryID), ReturnDocumentTypeForLastOrderAmount(docData.DocumentForm, docData.DocumentType))
        Else
            productDataInCompare = New DataTable
        End If

        If useCurrentDocDate = True And productCodeList <> "" Then
            useDocDateAsCurrentDateWhenAppDoc = docData.DocumentTypeProperty.DocumentDateAsCurrentDateWhenApproveDate
            ' Stock is taken either at the server's current date, with the time removed by .Date,
            ' or at the document's own date, depending on the type property.
            If useDocDateAsCurrentDateWhenAppDoc = True Then
                dtUseDate = POSDBSQLFront.POSUtilSQL.GetServerCurrentDateTime(clsVariable.DocDBUtil, clsVariable.DocConn)
                currentStockDate = dtUseDate.Date
            Else
                currentStockDate = docData.DocumentDate
            End If
            dtMaterialCurrentStock = InventorySQL.GetCurrentStockForMaterial(clsVariable.DocDBUtil, clsVariable.DocConn, currentStockDate, docData.DocumentInventoryID, productCodeList)
        Else
            dtMaterialCurrentStock = New DataTable
        End If

        ' The list is cleared so that a refresh rebuilds every line from the rows instead of
        ' merging with lines already in memory.
        docData.DocDetailList.Clear()
        For barBox = 0 To DocDetailData.Rows.Count - 1
            detailAmount = DocDetailData.Rows(barBox).Item("ProductAmount")
            baseUnitPrice = DocDetailData.Rows(barBox).Item("ProductPricePerUnit")
            detailPriceTotal = detailAmount * baseUnitPrice
            ' Percentage discount plus fixed discount. For example, 10 × 5 = 50 total, a 10
            ' percent discount gives 5, plus 2 fixed gives 7.
            detailDiscountAmount = ((detailPriceTotal * DocDetailData.Rows(barBox).Item("ProductDiscount")) / 100) + DocDetailData.Rows(barBox).Item("ProductDiscountAmount")

            ' From here on, detailAmount holds the last-order amount instead of the line quantity.
            ' The price total above has already used the quantity, so this order of steps must be
            ' kept.
            If productDataInCompare.Rows.Count = 0 Then
                detailAmount = 0
                detailLargeAmount = 0
                detailCompareNetPrice = 0
                detailCompareVAT = 0
                detailCompareLastOrderDate = Nothing
            Else
                ' Finds the material's last-order row by numeric ID, for example "MaterialID =
                ' 12", and uses only the first match. With no match, all compare values are zero
                ' or Nothing.
                dataRow_Temp = productDataInCompare.Select("MaterialID = " & DocDetailData.Rows(barBox).Item("ProductID"))
                If dataRow_Temp.Length = 0 Then
                    detailAmount = 0
                    detailLargeAmount = 0
                    detailCompareNetPrice = 0
                    detailCompareVAT = 0
                    detailCompareLastOrderDate = Nothing
                Else
                    detailAmount = dataRow_Temp(0).Item("UnitSmallAmount")
                    ' The last-order amount is stored in small units and is converted to this
                    ' line's unit with the unit ratios fetched above.
                    detailLargeAmount = MaterialModule.ConvertAmountFromSmallToLargeAmount(clsVariable, detailAmount, dtUnitRatio, DocDetailData.Rows(barBox).Item("ProductUnit"), DocDetailData.Rows(barBox).Item("UnitID"))
                    detailCompareNetPrice = dataRow_Temp(0).Item("MaterialNetPrice")
                    detailCompareVAT = dataRow_Temp(0).Item("MaterialVAT")
                    If IsDBNull(dataRow_Temp(0).Item("MaterialLastDate")) = False Then
                        detailCompareLastOrderDate = dataRow_Temp(0).Item("MaterialLastDate")
                    Else
                        detailCompareLastOrderDate = Nothing
                    End If
                End If
            End If

            ' Only when stock was fetched is ExtraText1 replaced with an HTML span showing the
            ' stock in the line's unit. Otherwise the stored ExtraText1 is passed on unchanged.
            If dtMaterialCurrentStock.Rows.Count <> 0 Then
                dataRow_Temp = dtMaterialCurrentStock.Select("MaterialID = " & DocDetailData.Rows(barBox).Item("ProductID"))
                If dataRow_Temp.Length = 0 Then
                    materialCurrentStock = 0
                Else
                    materialCurrentStock = dataRow_Temp(0).Item("CurrentAmount")
                    materialCurrentStock = MaterialModule.ConvertAmountFromSmallToLargeAmount(clsVariable, materialCurrentStock, dtUnitRatio, DocDetailData.Rows(barBox).Item("ProductUnit"), DocDetailData.Rows(barBox).Item("UnitID"))
                End If
                str_CurrentStock = "<span style=""color:blue;"">" & materialCurrentStock.ToString(frmFormat.MaterialQtyFormat) & " "	 '<New===  แก้เลขทเศษส่วน
                str_CurrentStock = str_CurrentStock & DocDetailData.Rows(barBox).Item("UnitName") & "</span>"
                DocDetailData.Rows(barBox).Item("ExtraText1") = str_CurrentStock
            End If

            ' Stored prices and amounts come from the row, while the price total, the discount and
            ' the five compare values come from the computations above.
            DocumentDetail_Data.AddOrUpdateDocDetailData(docData.DocDetailList, -1, DocDetailData.Rows(barBox).Item("DocumentID"), DocDetailData.Rows(barBox).Item("ShopID"), DocDetailData.Rows(barBox).Item("DocDetailID"), 0, DocDetailData.Rows(barBox).Item("ProductID"), DocDetailData.Rows(barBox).Item("MaterialCode"), DocDetailData.Rows(barBox).Item("MaterialName"), DocDetailData.Rows(barBox).Item("ProductTaxType"), DocDetailData.Rows(barBox).Item("UnitName"), DocDetailData.Rows(barBox).Item("UnitID"), DocDetailData.Rows(barBox).Item("ProductUnit"), DocDetailData.Rows(barBox).Item("ProductAmount"), DocDetailData.Rows(barBox).Item("PricePerUnitBeforeMark"), DocDetailData.Rows(barBox).Item("MarkUp"), DocDetailData.Rows(barBox).Item("ProductPricePerUnit"), detailPriceTotal, detailDiscountAmount, DocDetailData.Rows(barBox).Item("ProductDiscount"), DocDetailData.Rows(barBox).Item("ProductDiscountAmount"), DocDetailData.Rows(barBox).Item("ProductTax"), DocDetailData.Rows(barBox).Item("ProductNetPrice"), DocDetailData.Rows(barBox).Item("UnitSmallAmount"), DocDetailData.Rows(barBox).Item("AdjustLinkGroup"), DocDetailData.Rows(barBox).Item("RequestSmallAmount"), DocDetailData.Rows(barBox).Item("PrepareSmallAmount"), DocDetailData.Rows(barBox).Item("TransferSmallAmount"), DocDetailData.Rows(barBox).Item("ROSmallAmount"), DocDetailData.Rows(barBox).Item("DefaultInCompare"), detailAmount, detailLargeAmount, detailCompareNetPrice, detailCompareVAT, detailCompareLastOrderDate, DocDetailData.Rows(barBox).Item("SupplierMaterialCode"), DocDetailData.Rows(barBox).Item("DeliveryCost"), DocDetailData.Rows(barBox).Item("DeliveryCost2"), DocDetailData.Rows(barBox).Item("ExtraValue1"), DocDetailData.Rows(barBox).Item("ExtraValue2"), DocDetailData.Rows(barBox).Item("ExtraValue3"), DocDetailData.Rows(barBox).Item("ExtraValue4"), DocDetailData.Rows(barBox).Item("ExtraValue5"), DocDetailData.Rows(barBox).Item("ExtraText1"), DocDetailData.Rows(barBox).Item("ExtraText2"), DocDetailData.Rows(barBox).Item("ExtraText3"), DocDetailData.Rows(barBox).Item("ExtraText4"), DocDetailData.Rows(barBox).Item("ExtraText5"), DocDetailData.Rows(barBox).Item("ReferenceNetPrice"), DocDetailData.Rows(barBox).Item("ReferenceProductTax"))
        Next

        ' Totals are recomputed only after every line is added, using the rounding type from the
        ' shared settings, and then the highest detail ID is reset from the rebuilt list.
        docData.CalculateSummaryDocDetailPrice(clsVariable.DocDetailTotalPriceRoundType)
        docData.SetMaxDocDetailID()
        resultText = ""
        Return True
    End Function

End Module
