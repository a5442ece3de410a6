Imports pRoMiSeProgramProperty.Property

Partial Module DocumentModule

    ''' <summary>
    ''' Fills in net price, VAT and per-unit price for each detail of docData from the matching
    ''' material row of the referenced document, writing all rows in one transaction and updating
    ''' the in-memory details to the same values.
    ''' </summary>
    Private Function CalculatePricePerUnitForROPOWhenApproveDocument(ByVal clsVariable As ClassGlobalVariable, ByRef docData As Document_Data, ByRef resultText As String) As Boolean
        Dim isHasSupplierMaterialCode As Boolean
        'Check has supplier code from this database or not
        If docData.DocumentRefID = 0 And docData.DocumentRefShopID = 0 Then
            ' With no referenced document there is no price source, so the details keep their
            ' prices and the call counts as success; the test uses And, so both IDs must be zero.
            Return True
        End If

        ' The flag decides further down whether the net price and VAT are also written as
        ' reference values, which depends on the detail table having a SupplierMaterialCode field.
        If clsVariable.HasFieldInDocDetail("SupplierMaterialCode") = True Then
            isHasSupplierMaterialCode = True
        Else
            isHasSupplierMaterialCode = False
        End If

        'Load Material
        Dim dtMaterialList As DataTable = InventorySQL.GetDocumentDetail(clsVariable.DocDBUtil, clsVariable.DocConn, docData.DocumentRefID, docData.DocumentRefShopID, False)
        ' The price source is the referenced document's detail rows, not this document's; the
        ' extra-column step runs on that table before any of its rows are read.
        SetAdditionalColumnInDocDetailDataTable(clsVariable, False, dtMaterialList)
        Dim transaction As MySql.Data.MySqlClient.MySqlTransaction

        ' The transaction is begun outside the Try, so a failure to begin it is not caught here
        ' and goes to the caller.
        transaction = clsVariable.DocConn.BeginTransaction()

        Try
            Dim taxType As Object
            Dim drs() As DataRow
            Dim pricePerUnit As Decimal
            Dim pricePerUnitBeforeMark As Decimal
            Dim materialNetPrice As Decimal
            Dim materialVAT As Decimal

            For Each docDetail As DocumentDetail_Data In docData.DocDetailList
                'Calculate Document Detail Price
                If docDetail.UnitSmallAmount = 0 Then
                    ' Details with no small-unit amount are skipped and keep their current prices.
                    Continue For
                End If

                ' Only the first reference row for the material is used; if the referenced
                ' document lists the same material twice, the later rows are ignored.
                drs = dtMaterialList.Select("ProductID = " & docDetail.MaterialID)
                If drs.Length = 0 Then
                    ' Materials that do not appear in the referenced document are left as they
                    ' are.
                    Continue For
                End If

                'Calculate Price Per Unit
                If drs(0)("UnitSmallAmount") <> 0 Then
                    ' The reference line's net price is spread over its own small-unit amount:
                    ' ProductNetPrice 120 for UnitSmallAmount 12 gives 10 per small unit; a zero
                    ' amount there gives 0 rather than a division error.
                    pricePerUnitBeforeMark = CDec(drs(0)("ProductNetPrice") / drs(0)("UnitSmallAmount"))
                Else
                    pricePerUnitBeforeMark = 0
                End If

                ' Rescaled to this detail's small-unit amount: 10 per small unit times 6 gives a
                ' net of 60.
                materialNetPrice = pricePerUnitBeforeMark * docDetail.UnitSmallAmount
                taxType = drs(0)("ProductTaxType")
                ' Tax type 0 carries no VAT; types 1 and 2 take DefaultShopVAT as a percentage of
                ' the net, so a net of 60 at 7 gives 4.2.
                If taxType = 0 Then
                    materialVAT = 0
                Else
                    If taxType = 1 OrElse taxType = 2 Then
                        materialVAT = (materialNetPrice * clsVariable.DefaultShopVAT) / 100
                    End If
                End If

                pricePerUnit = materialNetPrice
                ' Only tax type 2 folds the VAT into the unit price; with type 1 the VAT stays
                ' apart in materialVAT. Continuing the example with Amount 2, type 2 gives (60 +
                ' 4.2) / 2 = 32.1 and type 1 gives 60 / 2 = 30.
                If drs(0)("ProductTaxType") = 2 Then
                    pricePerUnit = pricePerUnit + materialVAT
                End If
                ' The divisor is the detail's Amount, not its small-unit amount.
                pricePerUnit = pricePerUnit / docDetail.Amount

                ' Writes the new prices and tax type, together with the reference row's supplier
                ' code, delivery costs and extra fields, onto this document's detail row inside
                ' the shared transaction.
                InventorySQL.UpdateDocumentDetail(clsVariable.DocDBUtil, clsVariable.DocConn, transaction, clsVariable.dtDocDetailField, _
                                                  docDetail.DocumentID, docDetail.DocumentShopID, docDetail.DocDetailID, docDetail.MaterialID, _
                                                  docDetail.Amount, _
                                                  0, 0, pricePerUnit, 0, pricePerUnit, materialVAT, _
                                                  drs(0)("ProductTaxType"), _
                                                  docDetail.UnitSmallID, docDetail.UnitID, docDetail.UnitName, docDetail.UnitSmallAmount, _
                                                  materialNetPrice, drs(0)("SupplierMaterialCode"), _
                                                  drs(0)("DeliveryCost"), drs(0)("DeliveryCost2"), drs(0)("ExtraValue1"), drs(0)("ExtraValue2"), drs(0)("ExtraValue3"), drs(0)("ExtraValue4"), drs(0)("ExtraValue5"), _
                                                  drs(0)("ExtraText1"), drs(0)("ExtraText2"), drs(0)("ExtraText3"), drs(0)("ExtraText4"), drs(0)("ExtraText5"), _
                                                  False)

                If isHasSupplierMaterialCode = True Then
                    ' Stores the net price and VAT as reference values too, only where the
                    ' SupplierMaterialCode field exists.
                    InventorySQL.UpdateReferenceNetPriceInDocDetail(clsVariable.DocDBUtil, clsVariable.DocConn, transaction, _
                                                                docDetail.DocumentID, docDetail.DocumentShopID, docDetail.DocDetailID, materialNetPrice, materialVAT, False)
                End If
                ' The in-memory detail takes the same values, so the caller sees the new prices
                ' without reloading the document.
                docDetail.MaterialNetPrice = materialNetPrice
                docDetail.PricePerUnit = pricePerUnit
                docDetail.PricePerUnitBeforeMark = pricePerUnit
                docDetail.MaterialVAT = materialVAT
                docDetail.MaterialVATType = drs(0)("ProductTaxType")

            Next

            ' All detail updates commit together; an exception on any row rolls all of them back
            ' in the database.
            transaction.Commit()

        Catch ex As Exception
            resultText = "Error At Calculate Price Per Unit For ROPO :" & ex.ToString
            transaction.Rollback()
            Return False
        End Try

        resultText = ""
        Return True
    End Function

    ''' <summary>
    ''' Approves a receive document built from a purchase order and then sets the referenced order
    ''' either finished or to status 3, depending on whether it still has material amount left.
    ''' </summary>
    Friend Function ApproveROFromPODocumentData(ByVal clsVariable As ClassGlobalVariable, _
                                                        ByRef docData As Document_Data, _
                                                        ByVal documentDate As DateTime, _
                                                        ByVal approveStaffID As Integer, _
                                                        ByRef resultText As String) As Boolean
        Dim transaction As MySql.Data.MySqlClient.MySqlTransaction
        Dim approveDate As DateTime
        Dim updateTimeStr As String
        Dim docDateStr As String
        Dim yieldDocumentID As Integer
        Dim yieldDocumentShopID As Integer
        ' Prices are computed only for compare-form documents, and only when every detail still
        ' has PricePerUnit 0; the loop clears isAlreadySetPrice at the first nonzero price, so one
        ' priced line keeps all prices as entered. An empty detail list leaves the flag True.
        If docData.DocumentTypeProperty.IsUseCompareForm = True Then
            'This is RO From PO
            Dim isAlreadySetPrice As Boolean = True
            'Calculate Default Price Per Unit
            For Each docDetail As DocumentDetail_Data In docData.DocDetailList
                If docDetail.PricePerUnit <> 0 Then
                    isAlreadySetPrice = False
                    Exit For
                End If
            Next

            If isAlreadySetPrice = True Then
                ' The pricing step commits its own transaction before the approval transaction
                ' below is opened.
                If CalculatePricePerUnitForROPOWhenApproveDocument(clsVariable, docData, resultText) = False Then
                    Return False
                End If
            End If
        End If

        ' Runs before and outside the approval transaction; a False return stops the approval
        ' before any status is changed.
        If UpdateAvgCostIntoDocDetailWhenApproveDocument(clsVariable, docData.DocumentID, docData.DocumentShopID, _
                                                         docData.DocumentType, documentDate, docData.DocumentInventoryID, False, resultText) = False Then
            Return False
        End If

        yieldDocumentID = 0
        yieldDocumentShopID = 0
        ' A yield document is created only when the document type names one; its IDs come back
        ' through the ByRef arguments and otherwise stay 0.
        If docData.DocumentTypeProperty.YieldDocumentTypeIDWhenApprove <> 0 Then
            If CreateYieldDocumentWhenApproveDocument(clsVariable, docData, documentDate, yieldDocumentID, yieldDocumentShopID, resultText) = False Then
                Return False
            End If
        End If

        ' The approval time comes from the database server's clock, and its formatted string is
        ' shared by every write in the transaction.
        approveDate = POSDBSQLFront.POSUtilSQL.GetServerCurrentDateTime(clsVariable.DocDBUtil, clsVariable.DocConn)
        updateTimeStr = pRoMiSeUtil.pRoMiSeUtil.FormatDateTimeForMySQL(approveDate)

        docDateStr = pRoMiSeUtil.pRoMiSeUtil.FormatDateForMySQL(documentDate)
        transaction = clsVariable.DocConn.BeginTransaction()

        Try

            InventorySQL.ApproveDocument(clsVariable.DocDBUtil, clsVariable.DocConn, transaction, _
                                         docData.DocumentID, docData.DocumentShopID, docDateStr, approveStaffID, updateTimeStr, _
                                         clsVariable.HasIsUpdateDocDetailField)
            ' The yield document is approved in the same transaction, only when both of its IDs
            ' were set.
            If yieldDocumentID <> 0 And yieldDocumentShopID <> 0 Then
                InventorySQL.ApproveDocument(clsVariable.DocDBUtil, clsVariable.DocConn, transaction, _
                                             yieldDocumentID, yieldDocumentShopID, docDateStr, approveStaffID, updateTimeStr, _
                                             clsVariable.HasIsUpdateDocDetailField)
            End If
            ' Deletes detail rows with zero compare amount in the database; after the commit,
            ' RemoveZeroAmountMaterialFromDocDetailList applies its own zero test to the in-memory
            ' list.
            InventorySQL.DeleteZeroCompareAmountMaterialInDocDetail(clsVariable.DocDBUtil, clsVariable.DocConn, transaction, _
                                                                    docData.DocumentID, docData.DocumentShopID, docData.DocumentForm, False)
            InventorySQL.UpdateMaterialDefaultPrice(clsVariable.DocDBUtil, clsVariable.DocConn, transaction, _
                                        docData.DocumentID, docData.DocumentShopID, docData.DocumentInventoryID)
            InventorySQL.UpdateCompareSmallAmountInDocDetailWhenApproveDocument(clsVariable.DocDBUtil, clsVariable.DocConn, transaction, _
                                                                                docData.DocumentID, docData.DocumentShopID, False, docData.DocumentForm)

            ' The document type and inventory used for the last-order amount are chosen from the
            ' form by ReturnDocumentTypeForLastOrderAmount and
            ' GetInventoryIDForDocumentLastAmount.
            InventorySQL.UpdateMaterialLastOrderAmount(clsVariable.DocDBUtil, clsVariable.DocConn, transaction, _
                                                 docData.DocumentID, docData.DocumentShopID, ReturnDocumentTypeForLastOrderAmount(docData.DocumentForm, docData.DocumentType) _
                                                 , MaterialModule.GetInventoryIDForDocumentLastAmount(docData.DocumentForm, docData.DocumentInventoryID, docData.DocumentToInventoryID), docDateStr)
            'Update Status When Need to calculate complete product
            If InventorySQL.TestReferedDocumentHasMaterialAmountLeft(clsVariable.DocDBUtil, clsVariable.DocConn, transaction, _
                       docData.DocumentRefID, docData.DocumentRefShopID, approveStaffID) = False Then
                'Change Complete Status
                InventorySQL.FinishDocument(clsVariable.DocDBUtil, clsVariable.DocConn, transaction, _
                         docData.DocumentRefID, docData.DocumentRefShopID, updateTimeStr, clsVariable.HasIsUpdateDocDetailField)
                ' Only the in-memory copy of the referenced status is set here; 4 is the same
                ' value FinishDocumentFromReferenceDocument sets after FinishDocument.
                docData.DocumentRefStatus = 4 '_Complete
            Else
                'No More Complete need to be working Status
                InventorySQL.UpdateDocumentStatus(clsVariable.DocDBUtil, clsVariable.DocConn, transaction, _
                                                      docData.DocumentRefID, docData.DocumentRefShopID, 3, updateTimeStr, approveStaffID)
            End If

            ' Stock counts run inside the same transaction, so a failure here also undoes the
            ' approval and the referenced-document status change.
            SetMaterialInStockCountWhenApproveRODocument(clsVariable, transaction, docData)
            transaction.Commit()

        Catch ex As Exception
            ' ToString puts the full exception text, including the stack trace, into resultText.
            resultText = ex.ToString()
            transaction.Rollback()
            Return False
        End Try
        ' Runs only after a successful commit, so the in-memory document matches what was saved.
        RemoveZeroAmountMaterialFromDocDetailList(docData)
        docData.DocumentStatus = 2
        docData.ApproveDocStaffID = approveStaffID
        docData.DocumentDate = documentDate
        docData.ApproveDate = approveDate
        docData.ChangeUpdateDate = False
        resultText = ""
        Return True
    End Function

    ''' <summary>
    ''' Approves a receive document created from a transfer: average cost and an optional yield
    ''' document first, then one transaction for approval, receive-by marking of the transfer, stock
    ''' counts and last-order amounts, and after the commit an optional online send whose failure
    ''' puts this document back to status 1.
    ''' </summary>
    Friend Function ApproveROFromTransferDocumentData(ByVal clsVariable As ClassGlobalVariable, _
                                                        ByRef docData As Document_Data, _
                                                        ByVal documentDate As DateTime, _
                                                        ByVal approveStaffID As Integer, _
                                                        ByRef resultText As String) As Boolean
        Dim transaction As MySql.Data.MySqlClient.MySqlTransaction
        Dim approveDate As DateTime
        Dim updateTimeStr As String
        Dim docDateStr As String
        Dim yieldDocumentID As Integer
        Dim yieldDocumentShopID As Integer

        If UpdateAvgCostIntoDocDetailWhenApproveDocument(clsVariable, docData.DocumentID, docData.DocumentShopID, _
                                                        docData.DocumentType, documentDate, docData.DocumentInventoryID, False, resultText) = False Then
            Return False
        End If

        yieldDocumentID = 0
        yieldDocumentShopID = 0
        If docData.DocumentTypeProperty.YieldDocumentTypeIDWhenApprove <> 0 Then
            If CreateYieldDocumentWhenApproveDocument(clsVariable, docData, documentDate, yieldDocumentID, yieldDocumentShopID, resultText) = False Then
                Return False
            End If
        End If


        approveDate = POSDBSQLFront.POSUtilSQL.GetServerCurrentDateTime(clsVariable.DocDBUtil, clsVariable.DocConn)
        updateTimeStr = pRoMiSeUtil.pRoMiSeUtil.FormatDateTimeForMySQL(approveDate)
        docDateStr = pRoMiSeUtil.pRoMiSeUtil.FormatDateForMySQL(documentDate)
        transaction = clsVariable.DocConn.BeginTransaction()
        Try

            InventorySQL.ApproveDocument(clsVariable.DocDBUtil, clsVariable.DocConn, transaction, _
                                        docData.DocumentID, docData.DocumentShopID, docDateStr, approveStaffID, updateTimeStr, _
                                        clsVariable.HasIsUpdateDocDetailField)
            If yieldDocumentID <> 0 And yieldDocumentShopID <> 0 Then
                InventorySQL.ApproveDocument(clsVariable.DocDBUtil, clsVariable.DocConn, transaction, _
                                             yieldDocumentID, yieldDocumentShopID, docDateStr, approveStaffID, updateTimeStr, _
                                             clsVariable.HasIsUpdateDocDetailField)
            End If
            ' Records the approving staff as receiver on the referenced transfer document, inside
            ' the same transaction as the approval.
            InventorySQL.UpdateDocumentReceiveBy(clsVariable.DocDBUtil, clsVariable.DocConn, transaction, _
                                         docData.DocumentRefID, docData.DocumentRefShopID, approveStaffID, 0, updateTimeStr, approveStaffID, clsVariable.HasIsUpdateDocDetailField)


            InventorySQL.DeleteZeroCompareAmountMaterialInDocDetail(clsVariable.DocDBUtil, clsVariable.DocConn, transaction, _
                                                                    docData.DocumentID, docData.DocumentShopID, docData.DocumentForm, False)

            InventorySQL.UpdateCompareSmallAmountInDocDetailWhenApproveDocument(clsVariable.DocDBUtil, clsVariable.DocConn, transaction, _
                                                                                docData.DocumentID, docData.DocumentShopID, False, docData.DocumentForm)

            'Update Material Stock Amount
            SetMaterialInStockCountWhenApproveRODocument(clsVariable, transaction, docData)
            ' Material default prices are updated only for the transfer-with-cost form, and only
            ' after the stock counts.
            If docData.DocumentForm = Document_Data.DocumentFormType.Form_ROFromTransferWithCost Then
                InventorySQL.UpdateMaterialDefaultPrice(clsVariable.DocDBUtil, clsVariable.DocConn, transaction, _
                                    docData.DocumentID, docData.DocumentShopID, docData.DocumentInventoryID)
            End If

            InventorySQL.UpdateMaterialLastOrderAmount(clsVariable.DocDBUtil, clsVariable.DocConn, transaction, _
                                                      docData.DocumentID, docData.DocumentShopID, ReturnDocumentTypeForLastOrderAmount(docData.DocumentForm, docData.DocumentType) _
                                                      , MaterialModule.GetInventoryIDForDocumentLastAmount(docData.DocumentForm, docData.DocumentInventoryID, docData.DocumentToInventoryID), docDateStr)
            ' Committed before the online send: SendDocumentOnline and the failure branch below open
            ' their own transactions on this connection.
            transaction.Commit()
        Catch ex As Exception
            resultText = ex.ToString()
            transaction.Rollback()
            Return False
        End Try
        ' The online send runs only when online approval is on and the document was not opened in
        ' the new-send view.
        If clsVariable.DocumentApproveOnline = True And docData.ViewMode <> Document_Data.DocumentViewMode.ViewFromNewSendMode Then
            Dim fromWarehouse As Integer
            Dim fromWarehouseLevel As Integer
            Dim dtReferDocument As DataTable = InventorySQL.GetDocument(clsVariable.DocDBUtil, clsVariable.DocConn, docData.DocumentRefID, docData.DocumentRefShopID, clsVariable.DocLangID)

            ' A referenced document that is not found sends warehouse 0 and level 0.
            If dtReferDocument.Rows.Count = 0 Then
                fromWarehouse = 0
                fromWarehouseLevel = 0
            Else
                ' The source warehouse sent online is the referenced document's ToInvID, with its
                ' ProductLevelID as the level.
                fromWarehouse = CType(dtReferDocument.Rows(0).Item("ToInvID"), Integer)
                fromWarehouseLevel = CType(dtReferDocument.Rows(0).Item("ProductLevelID"), Integer)
            End If

            If DocumentUtil.SendDocumentOnline(clsVariable, True, docData.DocumentID, docData.DocumentShopID, docData.DocumentType, docData.DocumentRefID, docData.DocumentRefShopID, fromWarehouse, fromWarehouseLevel, approveStaffID, resultText) = False Then
                ' Any message SendDocumentOnline left in resultText is replaced by this fixed
                ' text, which tells the user the approval is being withdrawn and must be done
                ' again.
                resultText = "โปรแกรมไม่สามารถทำการ update online สถานะของเอกสารการโอนที่อ้างอิงกับเอกสารนี้ได้ โปรแกรมจะทำการยกเลิกการ approve เอกสารนี้ " & vbLf & _
                                "กรุณา approve ใหม่"

                ' Only this document's status is set back to 1, in a new serializable transaction;
                ' the writes committed above, such as the referenced document's receive-by and the
                ' stock counts, are not reverted by this step.
                transaction = clsVariable.DocConn.BeginTransaction(IsolationLevel.Serializable)
                Try
                    InventorySQL.UpdateDocumentStatus(clsVariable.DocDBUtil, clsVariable.DocConn, transaction, _
                                             docData.DocumentID, docData.DocumentShopID, 1, updateTimeStr, approveStaffID)
                    transaction.Commit()
                Catch ex As Exception
                    ' A failure of this revert is swallowed; the function still returns False with
                    ' the message set above.
                    transaction.Rollback()
                End Try
                Return False
            End If
        End If
        ' Reached only after the commit and, where it applies, a successful online send.
        RemoveZeroAmountMaterialFromDocDetailList(docData)
        docData.DocumentStatus = 2
        docData.DocumentDate = documentDate
        docData.ApproveDocStaffID = approveStaffID
        docData.ApproveDate = approveDate
        docData.ChangeUpdateDate = False
        resultText = ""
        Return True
    End Function

    ''' <summary>
    ''' Drops details whose Amount and UnitSmallAmount are both 0 from the in-memory list, editing
    ''' the list while walking it.
    ''' </summary>
    Friend Sub RemoveZeroAmountMaterialFromDocDetailList(ByRef docData As Document_Data)
        Dim docDetail As DocumentDetail_Data
        ' The For loop's upper bound is fixed when the loop starts, so after removals i can pass
        ' the end of the shorter list; the guard on the next line exits then.
        For i As Integer = 0 To docData.DocDetailList.Count - 1
            If i >= docData.DocDetailList.Count Then
                Exit Sub
            End If
            docDetail = docData.DocDetailList(i)
            ' A detail with either amount nonzero is kept.
            If docDetail.Amount = 0 And docDetail.UnitSmallAmount = 0 Then
                'Remove this record
                docData.DocDetailList.RemoveAt(i)
                ' Stepping i back makes the next pass look at the item that moved into the removed
                ' slot. For amounts [0, 0, 5]: i=0 removes and steps back to -1, the next pass is
                ' at 0 again and removes the second zero, then 0 again finds the 5; at i=1 the
                ' count is 1 and the guard exits.
                i = i - 1
            End If
        Next
    End Sub

    ''' <summary>
    ''' Marks the referenced document finished in its own transaction and records status 4 for it in
    ''' memory; the document's own status is not changed.
    ''' </summary>
    Friend Function FinishDocumentFromReferenceDocument(ByVal clsVariable As ClassGlobalVariable, _
                                                 ByRef docData As Document_Data, ByRef resultText As String) As Boolean
        Dim transaction As MySql.Data.MySqlClient.MySqlTransaction
        Dim updateTimeStr As String
        Dim tempDateTime As DateTime
        tempDateTime = POSDBSQLFront.POSUtilSQL.GetServerCurrentDateTime(clsVariable.DocDBUtil, clsVariable.DocConn)
        updateTimeStr = pRoMiSeUtil.pRoMiSeUtil.FormatDateTimeForMySQL(tempDateTime)

        transaction = clsVariable.DocConn.BeginTransaction()
        Try
            InventorySQL.FinishDocument(clsVariable.DocDBUtil, clsVariable.DocConn, transaction, docData.DocumentRefID, docData.DocumentRefShopID, updateTimeStr, clsVariable.HasIsUpdateDocDetailField)
            transaction.Commit()
        Catch ex As Exception
            resultText = ex.ToString()
            transaction.Rollback()
            Return False
        End Try
        ' The in-memory status is set only after the commit succeeds.
        docData.DocumentRefStatus = 4
        docData.ChangeUpdateDate = False
        resultText = ""
        Return True
    End Function

    ''' <summary>
    ''' Decides whether docData may be cancelled; it only reads from the database, and on refusal it
    ''' puts a language text looked up by message number into resultText.
    ''' </summary>
    Friend Function CheckValidDocumentForCancelDocument(ByVal clsVariable As ClassGlobalVariable, _
                                        ByVal docData As Document_Data, ByRef resultText As String) As Boolean
        Dim strSQL As String
        Dim dt As DataTable
        Dim lastOrderDate As Date
        Select Case docData.DocumentForm
            ' Forms POToRO and ROFromTransferWithCost skip the end-day date check; every other
            ' form applies it when the document is at status 2.
            Case Document_Data.DocumentFormType.Form_POToRO, Document_Data.DocumentFormType.Form_ROFromTransferWithCost
            Case Else

                Select Case docData.DocumentStatus
                    Case 2
                        ' The cutoff is the latest end-day date for the document's own inventory.
                        lastOrderDate = InventorySQL.GetLastEndDayDocumentDate(clsVariable.DocDBUtil, clsVariable.DocConn, docData.DocumentInventoryID, Nothing)
                        ' A Date compared with Nothing tests against the default value, so a
                        ' lookup that gave no date skips the check.
                        If lastOrderDate <> Nothing Then
                            ' A document dated on or before the cutoff is refused; a document on
                            ' the cutoff day itself is refused too, because the test is <=.
                            If docData.DocumentDate <= lastOrderDate Then
                                resultText = POSInventoryLangModule.POSInventoryLangModule.GetLanguageText(clsVariable.dtLangData, clsVariable.DocLangID, 11, "ไม่สามารถทำการยกเลิกข้อมูลเอกสารนี้ได้ เนื่องจากวันที่ของเอกสารอยู่ก่อนหน้าการทำปรับสต๊อกของคลังสินค้านี้ไปแล้ว")
                                Return False
                            End If
                        End If
                    Case Else
                End Select
        End Select
        Select Case docData.DocumentForm
            Case Document_Data.DocumentFormType.Form_PRToRO, Document_Data.DocumentFormType.Form_BillToRO
                ' For PRToRO and BillToRO a recorded receiving staff ID blocks the cancel.
                If Not (docData.TransferReceiveByStaffID = 0) Then
                    resultText = POSInventoryLangModule.POSInventoryLangModule.GetLanguageText(clsVariable.dtLangData, clsVariable.DocLangID, 12, "Can not allow to cancel this document because this document is already recieved.")
                    Return False
                End If
                ' The concatenation gives the string "2, 4, 1", passed as a list to
                ' GetDocumentFromReference together with GoToDocumentType.
                strSQL = 2 & ", " & 4 & ", " & 1 'No Sale
                dt = InventorySQL.GetDocumentFromReference(clsVariable.DocDBUtil, clsVariable.DocConn, _
                                  docData.DocumentID, docData.DocumentShopID, docData.GoToDocumentType, strSQL)
                ' Any row found means a document of GoToDocumentType refers to this one, so the
                ' cancel is refused.
                If dt.Rows.Count > 0 Then
                    resultText = POSInventoryLangModule.POSInventoryLangModule.GetLanguageText(clsVariable.dtLangData, clsVariable.DocLangID, 13, "Can not allow to cancel this document because there is document refered from this document.")
                    Return False
                End If
        End Select
        ' Forms not named in the second Select pass once the date check is through.
        Return True
    End Function

    ''' <summary>
    ''' Cancels the document, or with isChangeToWorkingStatus True sets it back to status 1, and
    ''' then undoes its links to referenced or derived documents according to its form.
    ''' </summary>
    Friend Function CancelDocument(ByVal clsVariable As ClassGlobalVariable, ByVal isChangeToWorkingStatus As Boolean, ByRef docData As Document_Data, ByVal cancelStaffID As Integer, ByRef resultText As String) As Boolean
        Dim transaction As MySql.Data.MySqlClient.MySqlTransaction
        Dim updateTimeStr As String

        If CheckValidDocumentForCancelDocument(clsVariable, docData, resultText) = False Then
            Return False
        End If

        Select Case docData.DocumentStatus
            Case 0 'Working
                If isChangeToWorkingStatus = False Then
                    ' A status-0 document is removed with ClearTempDoucmentFromDatabase outside
                    ' any transaction and marked -1 in memory; with isChangeToWorkingStatus True
                    ' nothing is written at all.
                    InventorySQL.ClearTempDoucmentFromDatabase(clsVariable.DocDBUtil, clsVariable.DocConn, _
                                                               docData.DocumentID, docData.DocumentShopID)
                    docData.DocumentStatus = -1 'Not Exists
                End If
                resultText = ""
                ' Returns early, so the status assignment at the end cannot overwrite -1.
                Return True
            Case 1, 2
                Dim approveDateTime As DateTime = POSDBSQLFront.POSUtilSQL.GetServerCurrentDateTime(clsVariable.DocDBUtil, clsVariable.DocConn)
                updateTimeStr = pRoMiSeUtil.pRoMiSeUtil.FormatDateTimeForMySQL(approveDateTime)

                ' Serializable isolation keeps the checks on the referenced document and the
                ' writes that follow in one consistent unit.
                transaction = clsVariable.DocConn.BeginTransaction(IsolationLevel.Serializable)
                Try
                    If isChangeToWorkingStatus = False Then
                        InventorySQL.CancelDocument(clsVariable.DocDBUtil, clsVariable.DocConn, transaction, _
                                                         docData.DocumentID, docData.DocumentShopID, cancelStaffID, updateTimeStr, _
                                                     clsVariable.HasIsUpdateDocDetailField)
                    Else
                        'Not Cancel, Change Document to Working
                        InventorySQL.UpdateDocumentStatus(clsVariable.DocDBUtil, clsVariable.DocConn, transaction, _
                        docData.DocumentID, docData.DocumentShopID, 1, updateTimeStr, cancelStaffID)
                    End If
                    ' This document's new-send status is reset to 0 in both the cancel and the
                    ' revert case.
                    InventorySQL.UpdateNewSendStatus(clsVariable.DocDBUtil, clsVariable.DocConn, transaction, _
                                             docData.DocumentID, docData.DocumentShopID, 0)
                    Select Case docData.DocumentForm
                        Case Document_Data.DocumentFormType.Form_POToRO, Document_Data.DocumentFormType.Form_DOToRO
                            Select Case docData.DocumentType
                                ' Document type 56 leaves the referenced document untouched.
                                Case 56
                                    'Do Nothing
                                Case Else
                                    ' The referenced document goes back to status 2 and new-send
                                    ' status 1 only when DocumentIsAlreadyReferTo returns False
                                    ' for it.
                                    If InventorySQL.DocumentIsAlreadyReferTo(clsVariable.DocDBUtil, clsVariable.DocConn, transaction, _
                                                                    docData.DocumentRefID, docData.DocumentRefShopID, docData.DocumentType, _
                                            docData.DocumentID, docData.DocumentShopID) = False Then
                                        InventorySQL.UpdateDocumentStatus(clsVariable.DocDBUtil, clsVariable.DocConn, transaction, _
                                                                      docData.DocumentRefID, docData.DocumentRefShopID, 2, updateTimeStr, cancelStaffID)
                                        InventorySQL.UpdateNewSendStatus(clsVariable.DocDBUtil, clsVariable.DocConn, transaction, _
                                                                      docData.DocumentRefID, docData.DocumentRefShopID, 1)
                                    End If
                            End Select
                        Case Document_Data.DocumentFormType.Form_PRToRO, Document_Data.DocumentFormType.Form_BillToRO, Document_Data.DocumentFormType.Form_RO
                            ' Only when a referenced document exists is it set back to status 2
                            ' with its receive-by fields reset.
                            If docData.DocumentRefID > 0 Then
                                If InventorySQL.DocumentIsAlreadyReferTo(clsVariable.DocDBUtil, clsVariable.DocConn, transaction, _
                                                                          docData.DocumentRefID, docData.DocumentRefShopID, docData.DocumentType, docData.DocumentID, docData.DocumentShopID) = False Then
                                    InventorySQL.UpdateDocumentStatus(clsVariable.DocDBUtil, clsVariable.DocConn, transaction, _
                                                                          docData.DocumentRefID, docData.DocumentRefShopID, 2, updateTimeStr, cancelStaffID)
                                    InventorySQL.UpdateDocumentReceiveBy(clsVariable.DocDBUtil, clsVariable.DocConn, transaction, _
                                                                        docData.DocumentRefID, docData.DocumentRefShopID, 0, 1, updateTimeStr, cancelStaffID, clsVariable.HasIsUpdateDocDetailField)
                                End If
                            End If
                            'Cancel DRO
                            If docData.DocumentTransferProperty.AutoDROTypeWhenApproveTransfer <> 0 Then
                                ' Documents of the automatic DRO type created from this one are
                                ' cancelled with it.
                                InventorySQL.CancelDocumentThatReferFromThisDocument(clsVariable.DocDBUtil, clsVariable.DocConn, transaction, _
                                                                          docData.DocumentID, docData.DocumentShopID, docData.DocumentTransferProperty.AutoDROTypeWhenApproveTransfer, cancelStaffID, updateTimeStr, _
                                                    clsVariable.HasIsUpdateDocDetailField)
                            End If
                        ' The check-lot forms reset only the referenced document's receive-by
                        ' fields, not its status.
                        Case Document_Data.DocumentFormType.Form_DOToROCheckLot, Document_Data.DocumentFormType.Form_DOCheckLotCheckStatus

                            If docData.DocumentRefID > 0 Then
                                If InventorySQL.DocumentIsAlreadyReferTo(clsVariable.DocDBUtil, clsVariable.DocConn, transaction, _
                                                             docData.DocumentRefID, docData.DocumentRefShopID, docData.DocumentType, docData.DocumentID, docData.DocumentShopID) = False Then
                                    InventorySQL.UpdateDocumentReceiveBy(clsVariable.DocDBUtil, clsVariable.DocConn, transaction, _
                                                                        docData.DocumentRefID, docData.DocumentRefShopID, 0, 1, updateTimeStr, cancelStaffID, clsVariable.HasIsUpdateDocDetailField)
                                End If
                            End If
                        Case Document_Data.DocumentFormType.Form_GROMutipleSource
                            ' Documents of types 13 and 26 that refer from this document are both
                            ' cancelled.
                            InventorySQL.CancelDocumentThatReferFromThisDocument(clsVariable.DocDBUtil, clsVariable.DocConn, transaction, _
                                                          docData.DocumentID, docData.DocumentShopID, 13, cancelStaffID, updateTimeStr, clsVariable.HasIsUpdateDocDetailField)
                            InventorySQL.CancelDocumentThatReferFromThisDocument(clsVariable.DocDBUtil, clsVariable.DocConn, transaction, _
                                          docData.DocumentID, docData.DocumentShopID, 26, cancelStaffID, updateTimeStr, clsVariable.HasIsUpdateDocDetailField)

                    End Select
                    ' Matches the approve functions: a yield document of the type named by the
                    ' document type is cancelled along with its source.
                    If docData.DocumentTypeProperty.YieldDocumentTypeIDWhenApprove <> 0 Then
                        InventorySQL.CancelDocumentThatReferFromThisDocument(clsVariable.DocDBUtil, clsVariable.DocConn, transaction, _
                                                                          docData.DocumentID, docData.DocumentShopID, docData.DocumentTypeProperty.YieldDocumentTypeIDWhenApprove, cancelStaffID, updateTimeStr, _
                                                    clsVariable.HasIsUpdateDocDetailField)

                    End If
                    transaction.Commit()
                Catch ex As Exception
                    ' Unlike the approve functions, only the exception message goes into
                    ' resultText, not the full ToString text.
                    resultText = ex.Message
                    transaction.Rollback()
                    Return False
                End Try
        End Select

        ' Statuses other than 0, 1 and 2 get no database write above but still reach this
        ' assignment and return True.
        If isChangeToWorkingStatus = False Then
            docData.DocumentStatus = 99 '_Cancel
        Else
            docData.DocumentStatus = 1
        End If
        docData.ChangeUpdateDate = False
        resultText = ""
        Return True
    End Function


End Module
