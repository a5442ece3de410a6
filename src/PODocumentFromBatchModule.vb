Imports pRoMiSeUtil.pRoMiSeUtil

''' <summary>
''' A PO batch (batch type = the PO document type of its POID setting) holds one PO document and one
''' request document, and refers to approved batches of the setting's POFromBatchType through
''' DocumentBatchLink. MaterialInMatrixList sums the documents of those batches per material and
''' destination inventory; the PO and request lines are edited through DocumentModule.
''' </summary>
Module PODocumentFromBatchModule

    ''' <summary>
    ''' Creates the batch, then its PO document (inventory invID) and its request document (the
    ''' setting's request inventories), both in the batch.
    ''' </summary>
    Friend Function CreateNewPODocumentBatch(ByVal clsVariable As ClassGlobalVariable, ByVal POID As Integer, ByVal invID As Integer, _
                                             ByRef POFromBatch As PODocumentFromSelectBatch_Data, ByRef resultText As String) As Boolean
        ' A new data object is made on each call, so nothing from a batch the caller held before
        ' carries over, and the ByRef parameter holds this new object even when a later step
        ' fails.
        POFromBatch = New PODocumentFromSelectBatch_Data
        ' This must run first: it fills the PO and request document types, the request inventories
        ' and the POFromBatchType that every later step reads from POFromBatch.
        POFromBatch.SetPOBatchTypeAndProperty(clsVariable.DocDBUtil, clsVariable.DocConn, POID)
        ' On failure the message gets a prefix naming the step, and no document is created.
        If DocumentBatchModule.CreateNewDocumentBatch(clsVariable, POFromBatch.PODocumentTypeID, invID, 0, 0, "", POFromBatch.POBatchData, resultText) = False Then
            resultText = "Create PO Batch : " & resultText
            Return False
        End If
        ' The PO document uses invID as both its inventory and its destination inventory, and is
        ' tied to the new batch through the batch's ID and shop ID.
        If DocumentModule.CreateNewDocument(clsVariable, POFromBatch.PODocumentTypeID, invID, invID, -1, -1, False, 0, 0, _
                                            POFromBatch.POBatchData.DocumentBatchID, POFromBatch.POBatchData.DocumentShopID, Date.MinValue, _
                                            POFromBatch.PODocumentData, resultText) = False Then
            resultText = "Create PO Document : " & resultText
            Return False
        End If
        ' The request document's inventories come from the setting loaded by
        ' SetPOBatchTypeAndProperty. If this step fails, the batch and PO document made before it
        ' are left as they are, since nothing here removes them.
        If DocumentModule.CreateNewDocument(clsVariable, POFromBatch.RequestDocumentTypeID, POFromBatch.RequestInvID, POFromBatch.RequestToInvID, -1, -1, False, 0, 0, _
                                            POFromBatch.POBatchData.DocumentBatchID, POFromBatch.POBatchData.DocumentShopID, Date.MinValue, _
                                            POFromBatch.RequestDocumentData, resultText) = False Then
            resultText = "Create Request Document : " & resultText
            Return False
        End If
        ' This runs only after both documents exist, so the line indexes cover the PO and request
        ' lines together.
        POFromBatch.RefreshIndexInPOAndRequestDocument()
        resultText = ""
        Return True
    End Function

    ''' <summary>
    ''' Loads the batch (the old batch is released by the batch load), its PO and request
    ''' documents, the batches it refers to and the material matrix.
    ''' </summary>
    Friend Function LoadPODocumentFromBatch(ByVal clsVariable As ClassGlobalVariable, ByVal POID As Integer, ByVal docBatchID As Integer, ByVal docShopID As Integer, _
                                            ByVal oldDocBatchID As Integer, ByVal oldDocShopID As Integer, _
                                            ByRef POFromBatch As PODocumentFromSelectBatch_Data, ByRef resultText As String) As Boolean
        ' The setting is read again before the batch loads because the document type IDs it sets
        ' decide which documents are picked out of the batch below.
        POFromBatch = New PODocumentFromSelectBatch_Data
        POFromBatch.SetPOBatchTypeAndProperty(clsVariable.DocDBUtil, clsVariable.DocConn, POID)
        ' Passing the old batch IDs lets the batch load release the previous batch in the same
        ' call. A failure returns the load's message without a step prefix.
        If DocumentBatchModule.LoadDocumentBatchDetail(clsVariable, docBatchID, docShopID, oldDocBatchID, oldDocShopID, True, False, _
                                                       POFromBatch.POBatchData, resultText) = False Then
            Return False
        End If
        ' The PO and request documents are each looked up by type within the loaded batch. A
        ' missing one is not an error; it leaves an empty document.
        If LoadDocumentOfTypeInBatch(clsVariable, POFromBatch.POBatchData, POFromBatch.PODocumentTypeID, POFromBatch.PODocumentData, resultText) = False Then
            Return False
        End If
        If LoadDocumentOfTypeInBatch(clsVariable, POFromBatch.POBatchData, POFromBatch.RequestDocumentTypeID, POFromBatch.RequestDocumentData, resultText) = False Then
            Return False
        End If
        ' The referred batches and the matrix are read last because the matrix query needs the
        ' loaded batch's ID, inventory and date. Their result becomes this function's result.
        Return ReloadReferFromBatch(clsVariable, POFromBatch, resultText)
    End Function

    ''' <summary>
    ''' The new batches are checked against the PO batch and the batches already referred to, then
    ''' the links are written, then the referred list and the matrix are rebuilt. The
    ''' POFromBatchType is passed as text.
    ''' </summary>
    Friend Function AddNewBatchReferenceLinkToPOBatch(ByVal clsVariable As ClassGlobalVariable, ByVal addReferBatchID() As Integer, ByVal addReferBatchShopID() As Integer, _
                                                      ByVal addRefBatchTypeID() As Integer, ByRef POFromBatch As PODocumentFromSelectBatch_Data, ByRef resultText As String) As Boolean
        If TransferDocumentFromBatchModule.CheckCanAddReferBatch(clsVariable, addReferBatchID, addReferBatchShopID, POFromBatch.POBatchData, POFromBatch.SelectReferFromBatch, _
                                                                 CStr(POFromBatch.POFromBatchType), resultText) = False Then
            Return False
        End If
        ' If writing the links fails, the in-memory referred list and matrix are not reloaded and
        ' keep their earlier contents.
        If TransferDocumentFromBatchModule.AddReferBatchLink(clsVariable, addReferBatchID, addReferBatchShopID, addRefBatchTypeID, POFromBatch.POBatchData, resultText) = False Then
            Return False
        End If
        Return ReloadReferFromBatch(clsVariable, POFromBatch, resultText)
    End Function

    ''' <summary>
    ''' Every batch is checked first (linked here, PO batch still open); only then are the links
    ''' removed and the matrix rebuilt.
    ''' </summary>
    Friend Function RemoveBatchReferenceLinkFromPOBatch(ByVal clsVariable As ClassGlobalVariable, ByVal deleteReferBatchID() As Integer, ByVal deleteReferBatchShopID() As Integer, _
                                                        ByRef POFromBatch As PODocumentFromSelectBatch_Data, ByRef resultText As String) As Boolean
        ' The shop ID array is indexed with the same i, so it must be at least as long as the
        ' batch ID array or an IndexOutOfRangeException is thrown. With empty arrays no check
        ' runs.
        For i As Integer = 0 To deleteReferBatchID.Length - 1
            If TransferDocumentFromBatchModule.CheckCanRemoveReferBatch(deleteReferBatchID(i), deleteReferBatchShopID(i), POFromBatch.POBatchData, _
                                                                        POFromBatch.SelectReferFromBatch, resultText) = False Then
                Return False
            End If
        Next
        ' All links are removed in one call, and only after every check has passed, so a single
        ' refused batch stops the removal of all of them.
        If TransferDocumentFromBatchModule.RemoveReferBatchLink(clsVariable, deleteReferBatchID, deleteReferBatchShopID, POFromBatch.POBatchData, resultText) = False Then
            Return False
        End If
        Return ReloadReferFromBatch(clsVariable, POFromBatch, resultText)
    End Function

    ''' <summary>
    ''' Reloads the referred batches, then the material matrix and the line indexes.
    ''' </summary>
    Private Function ReloadReferFromBatch(ByVal clsVariable As ClassGlobalVariable, ByRef POFromBatch As PODocumentFromSelectBatch_Data, ByRef resultText As String) As Boolean
        ' The referred batches are read again from the stored links, so the matrix built next
        ' reflects links that were just added or removed.
        If TransferDocumentFromBatchModule.LoadReferFromBatchList(clsVariable, POFromBatch.POBatchData, CStr(POFromBatch.POFromBatchType), _
                                                                  POFromBatch.SelectReferFromBatch, resultText) = False Then
            Return False
        End If
        ' Any exception while building the matrix, such as a failed CInt on a column of the query
        ' result, becomes a False result carrying the full exception text. Link changes made
        ' before this call are not undone here.
        Try
            RefreshMaterialMatrix(clsVariable, POFromBatch)
        Catch ex As Exception
            resultText = ex.ToString
            Return False
        End Try
        ' A successful reload leaves resultText empty, whatever the earlier calls wrote into it.
        resultText = ""
        Return True
    End Function

    ''' <summary>
    ''' Saves the batch (due date = requestDeliveryDate, note = poNote), then the PO document with the
    ''' vendor and payment terms, then the request document, all dated batchDate. A step that fails
    ''' stops the later ones.
    ''' </summary>
    Friend Function POSaveBatchDataIntoDB(ByVal clsVariable As ClassGlobalVariable, ByRef POFromBatch As PODocumentFromSelectBatch_Data, _
                                          ByVal inventoryID As Integer, ByVal batchDate As Date, ByVal batchName As String, _
                                          ByVal poTermOfPayment As Integer, ByVal poCreditDay As Integer, ByVal poDueDate As Date, _
                                          ByVal vendorID As Integer, ByVal vendorGroupID As Integer, ByVal vendorGroupShopID As Integer, _
                                          ByVal poNote As String, ByVal poInvoiceReference As String, _
                                          ByVal requestDeliveryDate As Date, ByVal requestNote As String, ByVal requestInvoiceReference As String, _
                                          ByRef resultText As String) As Boolean
        ' Both the batch and its PO document must already have positive IDs, which creating or
        ' loading gives. A missing request document is allowed and is handled below.
        If POFromBatch.POBatchData.DocumentBatchID <= 0 Or POFromBatch.PODocumentData.DocumentID <= 0 Then
            resultText = "Save PO Batch : the PO batch is not created yet."
            Return False
        End If
        If DocumentBatchModule.SaveDocumentBatchDataIntoDB(clsVariable, POFromBatch.POBatchData, inventoryID, batchDate, requestDeliveryDate, _
                                                           batchName, poNote, False, resultText) = False Then
            resultText = "Save PO Batch : " & resultText
            Return False
        End If
        ' The PO document gets inventoryID as both its inventory and its destination, matching how
        ' it was created, along with the vendor, the payment terms and the due date given by the
        ' caller.
        If DocumentModule.SaveDocumentDataIntoDB(clsVariable, POFromBatch.PODocumentData, inventoryID, inventoryID, batchDate, _
                                                 poTermOfPayment, poCreditDay, poDueDate, vendorID, vendorGroupID, vendorGroupShopID, _
                                                 poNote, poInvoiceReference, False, resultText) = False Then
            resultText = "Save PO Document : " & resultText
            Return False
        End If
        ' When the batch has no request document, its ID is not positive and this save is skipped.
        ' Otherwise the request keeps its own inventories, gets zero term, credit days and vendor
        ' values, and takes requestDeliveryDate as its due date.
        If POFromBatch.RequestDocumentData.DocumentID > 0 Then
            If DocumentModule.SaveDocumentDataIntoDB(clsVariable, POFromBatch.RequestDocumentData, POFromBatch.RequestDocumentData.DocumentInventoryID, _
                                                     POFromBatch.RequestDocumentData.DocumentToInventoryID, batchDate, 0, 0, requestDeliveryDate, 0, 0, 0, _
                                                     requestNote, requestInvoiceReference, False, resultText) = False Then
                resultText = "Save Request Document : " & resultText
                Return False
            End If
        End If
        ' The PO and request line indexes are recomputed after the saves, as they are after create
        ' and approve.
        POFromBatch.RefreshIndexInPOAndRequestDocument()
        resultText = ""
        Return True
    End Function

    ''' <summary>
    ''' Cancels the batch, its PO and request documents and its links through
    ''' CancelBatchAndAllDocumentInBatch. Not allowed once goods of the PO are received (status 3
    ''' or 4).
    ''' </summary>
    Friend Function CancelPODocumentBatch(ByVal clsVariable As ClassGlobalVariable, ByVal cancelStaffID As Integer, _
                                          ByRef POFromBatch As PODocumentFromSelectBatch_Data, ByRef resultText As String) As Boolean
        ' The status check comes before any database call, so a refused cancel changes nothing.
        ' Statuses 3 and 4 are the only ones refused here.
        If POFromBatch.PODocumentData.DocumentStatus = 3 Or POFromBatch.PODocumentData.DocumentStatus = 4 Then
            resultText = "Cancel PO Batch : goods of the PO are already received."
            Return False
        End If
        ' If the batch cancel fails, the in-memory documents keep their current statuses.
        If DocumentBatchModule.CancelBatchAndAllDocumentInBatch(clsVariable, cancelStaffID, POFromBatch.POBatchData, resultText) = False Then
            Return False
        End If
        ' After a successful cancel, the in-memory PO and request copies are set to status 99 with
        ' the cancel staff and the batch's cancel date, so the caller sees them cancelled without
        ' reloading. A document whose ID is not positive, such as an absent request, is skipped.
        For Each docData As Document_Data In New Document_Data() {POFromBatch.PODocumentData, POFromBatch.RequestDocumentData}
            If docData.DocumentID > 0 Then
                docData.DocumentStatus = 99
                docData.CancelStaffID = cancelStaffID
                docData.CancelDate = POFromBatch.POBatchData.CancelBatchDate
                docData.ChangeUpdateDate = False
            End If
        Next
        resultText = ""
        Return True
    End Function

    ''' <summary>
    ''' Approves the saved batch on documentBatchDate (checked against the last stock count): the PO
    ''' document through the PO approval, the request document through the request approval, then
    ''' the batch through ApproveBatchMatrixForm.
    ''' </summary>
    Friend Function ApprovePOBatch(ByVal clsVariable As ClassGlobalVariable, ByVal approveStaffID As Integer, ByVal documentBatchDate As Date, _
                                   ByRef POFromBatch As PODocumentFromSelectBatch_Data, ByRef resultText As String) As Boolean
        Dim batchData As DocumentBatch_Data = POFromBatch.POBatchData
        ' The batch approval rules and the batch date are both checked before any document is
        ' approved, so a failure in either leaves both documents untouched.
        If DocumentBatchModule.CheckBatchCanApprove(batchData, "Approve PO Batch", resultText) = False Then
            Return False
        End If
        Dim newBatchDate As Date
        If DocumentBatchModule.CheckValidDocumentBatchDateForSaveAndApprove(clsVariable, batchData.BatchInventoryID, documentBatchDate, newBatchDate, resultText) = False Then
            Return False
        End If

        ' Only a PO still at status 1 is sent for approval, and its document date is set to the
        ' approval date first. A PO in any other status is passed over without error.
        If POFromBatch.PODocumentData.DocumentStatus = 1 Then
            POFromBatch.PODocumentData.DocumentDate = documentBatchDate
            If DocumentModule.ApprovePODocumentData(clsVariable, POFromBatch.PODocumentData, approveStaffID, resultText) = False Then
                resultText = "Approve PO Document : " & resultText
                Return False
            End If
        End If
        ' The request is approved on the same date, and only when it exists and is still at status
        ' 1. If this step fails, the PO approved in the step above stays approved; this function
        ' does not undo it.
        If POFromBatch.RequestDocumentData.DocumentID > 0 And POFromBatch.RequestDocumentData.DocumentStatus = 1 Then
            If DocumentModule.ApproveRequestTransferDocumentData(clsVariable, POFromBatch.RequestDocumentData, documentBatchDate, approveStaffID, True, resultText) = False Then
                resultText = "Approve Request Document : " & resultText
                Return False
            End If
        End If
        ' The two documents are approved already: the batch approval must not approve them again.
        For Each docInBatch As DocumentInBatchDetail_Data In batchData.DocumentInBatchList
            For Each docData As Document_Data In New Document_Data() {POFromBatch.PODocumentData, POFromBatch.RequestDocumentData}
                If docInBatch.DocumentID = docData.DocumentID And docInBatch.DocumentShopID = docData.DocumentShopID Then
                    docInBatch.DocumentStatus = docData.DocumentStatus
                End If
            Next
        Next
        ' The batch approval uses the same documentBatchDate and receives batchData with the
        ' statuses copied above.
        If DocumentBatchModule.ApproveBatchMatrixForm(clsVariable, approveStaffID, documentBatchDate, batchData, resultText) = False Then
            Return False
        End If
        ' The line indexes are recomputed from the documents as they stand after approval.
        POFromBatch.RefreshIndexInPOAndRequestDocument()
        resultText = ""
        Return True
    End Function

    ''' <summary>
    ''' Loads into docData the first document of docTypeID in the batch that is not cancelled; when
    ''' there is none, docData stays empty.
    ''' </summary>
    Private Function LoadDocumentOfTypeInBatch(ByVal clsVariable As ClassGlobalVariable, ByVal batchData As DocumentBatch_Data, ByVal docTypeID As Integer, _
                                               ByRef docData As Document_Data, ByRef resultText As String) As Boolean
        ' The query returns only documents of this type whose status is between 0 and 4; the type
        ' is passed as text.
        Dim dtDoc As DataTable = InventorySQL.GetDocumentFromBatch(clsVariable.DocDBUtil, clsVariable.DocConn, batchData.DocumentBatchID, batchData.DocumentShopID, _
                                                                   CStr(docTypeID), "0, 1, 2, 3, 4")
        ' When nothing matches, the result is a fresh Document_Data and True, so a batch without a
        ' request document still loads. Later code tests DocumentID > 0 before using such a
        ' document.
        If dtDoc.Rows.Count = 0 Then
            docData = New Document_Data
            Return True
        End If
        ' When several documents match, the first returned row is used. That row's status is
        ' compared with 0, and the resulting Boolean is passed on to the load.
        Return DocumentModule.LoadDocumentAndItDetail(clsVariable, CInt(dtDoc.Rows(0)("DocumentID")), CInt(dtDoc.Rows(0)("ShopID")), CInt(dtDoc.Rows(0)("DocumentStatus")) = 0, _
                                                      -1, -1, True, docData, resultText)
    End Function

    ''' <summary>
    ''' One matrix row per material of the referred batches' documents (in the material's default
    ''' unit) with one amount per destination inventory, then the PO/request line indexes.
    ''' </summary>
    Private Sub RefreshMaterialMatrix(ByVal clsVariable As ClassGlobalVariable, ByRef POFromBatch As PODocumentFromSelectBatch_Data)
        ' New lists replace the old ones rather than clearing them, so a reference taken earlier
        ' to the previous lists keeps its old contents. With no referred batches, both lists stay
        ' empty.
        POFromBatch.MaterialInMatrixList = New List(Of MaterialInBatchMatrix_Data)
        POFromBatch.InventoryListInBatch = New List(Of ListInventory_Data)
        If POFromBatch.SelectReferFromBatch.Count > 0 Then
            Dim batchData As DocumentBatch_Data = POFromBatch.POBatchData
            Dim dtMaterial As New DataTable
            Dim dtInventoryDetail As New DataTable
            Dim dtCurrentStock As New DataTable
            ' One query returns the amount rows as its result and fills dtMaterial,
            ' dtInventoryDetail and dtCurrentStock through ByRef parameters. Below, dtMaterial
            ' gives the matrix rows, dtInventoryDetail the inventory columns and the result rows
            ' the amounts. The unit setting is chosen from the PO document's form and type.
            Dim dtAllMaterial As DataTable = DocumentBatchSQL.SummaryMaterialDocumentInBatchGroupByShopForCreateNewDocument(clsVariable.DocDBUtil, clsVariable.DocConn, _
                                                batchData.DocumentBatchID, batchData.DocumentShopID, True, batchData.BatchInventoryID, POFromBatch.POFromBatchType, _
                                                FormatDateForMySQL(batchData.BatchDate), True, clsVariable.DocCurrentStaffData.iStaffID, _
                                                ReturnDocumentTypeForUnitSetting(POFromBatch.PODocumentData.DocumentForm, POFromBatch.PODocumentTypeID), _
                                                True, True, True, False, dtMaterial, dtInventoryDetail, dtCurrentStock)
            ' The inventory list sets the column order: every matrix row gets one cell per
            ' inventory in this order, including inventories with no matching amount rows, whose
            ' cell is zero.
            For Each drInv As DataRow In dtInventoryDetail.Rows
                POFromBatch.InventoryListInBatch.Add(ListInventory_Data.NewListInventory(CInt(drInv("InventoryID")), CStr(drInv("InventoryCode")), CStr(drInv("InventoryName"))))
            Next
            For Each drMaterial As DataRow In dtMaterial.Rows
                Dim materialID As Integer = CInt(drMaterial("MaterialID"))
                Dim smallRatio As Decimal = CompareDocumentModule.ValueOrZero(drMaterial, "UnitSmallRatio")
                Dim largeRatio As Decimal = CompareDocumentModule.ValueOrZero(drMaterial, "UnitLargeRatio")
                Dim matrixRow As MaterialInBatchMatrix_Data = MaterialInBatchMatrix_Data.NewMaterialBatchInMatrix(materialID, _
                                        CompareDocumentModule.TextOrEmpty(drMaterial, "MaterialCode"), CompareDocumentModule.TextOrEmpty(drMaterial, "MaterialName"), _
                                        CInt(drMaterial("UnitSmallID")), CInt(drMaterial("UnitLargeID")), _
                                        CompareDocumentModule.TextOrEmpty(drMaterial, "UnitSmallName"), CompareDocumentModule.TextOrEmpty(drMaterial, "UnitLargeName"), _
                                        smallRatio, largeRatio, CInt(CompareDocumentModule.ValueOrZero(drMaterial, "MaterialTaxType")))
                ' The display ratio is worked out once per material from its unit data and is
                ' reused for every inventory cell in that row.
                Dim unitRatio As Decimal = DocumentBatchModule.GetDisplayRatio(matrixRow.MaterialData)
                For Each inv As ListInventory_Data In POFromBatch.InventoryListInBatch
                    Dim smallAmount As Decimal = 0
                    ' All amount rows for this material and inventory are summed. For example,
                    ' rows of 10 and 14 for material 5 at inventory 3 give a smallAmount of 24,
                    ' which is stored as it is and also as 24 × unitRatio for display.
                    For Each drAmount As DataRow In dtAllMaterial.Select("MaterialID = " & materialID & " AND InventoryID = " & inv.InventoryID)
                        smallAmount += CompareDocumentModule.ValueOrZero(drAmount, "MaterialSmallAmount")
                    Next
                    matrixRow.MaterialInInventoryList.Add(MaterialAmountPerInventory_Data.NewMaterialAmountPerInventory(inv.InventoryID, inv.InventoryCode, inv.InventoryName, _
                                        materialID, matrixRow.MaterialData.MaterialCode, matrixRow.MaterialData.MaterialName, smallAmount * unitRatio, smallAmount, _
                                        matrixRow.MaterialData.UnitSmallID, matrixRow.MaterialData.UnitLargeID, matrixRow.MaterialData.UnitLargeName, unitRatio, _
                                        matrixRow.MaterialData.MaterialTaxType))
                Next
                ' Totals are computed only after every inventory cell has been added to the row.
                DocumentBatchModule.SumMaterialAmountInMatrixRow(matrixRow)
                POFromBatch.MaterialInMatrixList.Add(matrixRow)
            Next
        End If
        ' The indexes are refreshed even when there are no referred batches, so they follow the
        ' current PO and request documents.
        POFromBatch.RefreshIndexInPOAndRequestDocument()
    End Sub

End Module
