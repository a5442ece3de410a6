' Provides one class's public entry points for transfer-from-batch work, compare documents,
' add/reduce documents and stock count details. Nearly all of them hand their arguments to a
' shared module, together with the instance's clsVariable, which carries the connection, database
' utility and current staff. They report success as a Boolean and return data through ByRef
' objects and resultText. The Check wrappers only report a verdict, and the matching Add and
' Delete wrappers do not call them, so callers run a check first when they need one. The one
' method with its own logic approves an add/reduce document: it updates costs, writes inside a
' transaction, and only then updates the in-memory document.
Imports System.Data.SqlClient
Imports POSDBSQLFront
Imports pRoMiSeUtil
Imports POSMySQL.POSControl
Imports POSInventoryJALLABEXModule.InventorySQL
Imports POSInventoryLangModule.InventoryLangModule
Imports CostingControl
Imports pRoMiSeProgramProperty.pRoMiSeProgramPropertyModule
Imports MySql.Data.MySqlClient
Imports CostingSQL.CostingSQLProcess
Imports DocumentControl
Imports DocumentBatchControl

Partial Public Class POSInventoryJALLABEXModule

#Region "Document Batch"

#Region "Document Batch : TransferDocumentFromBatch"

    ''' <summary>
    ''' Returns the module's result list directly. The batch status filter is fixed here, and the
    ''' literal 0 and True are passed through unchanged, so callers choose only the batch type, date
    ''' range, inventory and delivery-date options.
    ''' </summary>
    Public Function TransferDocumentFromBatch_SearchReferFromBatchForTransferBatch(ByVal searchBatchType As String, ByVal referToBatchType As Integer, ByVal startDate As Date, ByVal endDate As Date, ByVal searchInvID As String, ByVal isSearchByDeliveryDate As Boolean, ByVal includeNoDeliveryDate As Boolean) As List(Of SearchDocumentBatchResult_Data)
        ' The status is fixed rather than taken from the caller, so this search only ever asks for
        ' batches in the approved state.
        Dim searchBatchStatus As String = DocumentBatchStatus.Approve
        Dim searchResultList As List(Of SearchDocumentBatchResult_Data) = DocumentBatchModule.SearchDocumentBatch(clsVariable, searchBatchType, searchBatchStatus, startDate, endDate, searchInvID, 0, referToBatchType, True, isSearchByDeliveryDate, includeNoDeliveryDate)
        Return searchResultList
    End Function

    ''' <summary>
    ''' Checks only and changes nothing here; any explanation comes back through resultText. The ID
    ''' and shop ID arrays are passed to the module exactly as given.
    ''' </summary>
    Public Function TransferDocumentFromBatch_CheckValidAddSelectReferFromBatch(ByVal addReferBatchID() As Integer, ByVal addReferBatchShopID() As Integer, ByVal transferFromBatch As TransferDocumentFromBatch_Data, ByRef resultText As String) As Boolean
        Return TransferDocumentFromBatchModule.CheckCanAddReferBatchToTransferBatch(clsVariable, addReferBatchID, addReferBatchShopID, transferFromBatch, resultText)
    End Function

    ''' <summary>
    ''' Adds the reference links through the module, which can replace or update transferFromBatch
    ''' because it is passed ByRef. The ID, shop ID and type ID arrays are forwarded as given, with
    ''' no length check at this level.
    ''' </summary>
    Public Function TransferDocumentFromBatch_AddSelectReferFromBatch(ByVal addReferBatchID() As Integer, ByVal addReferBatchShopID() As Integer, ByVal addReferBatchTypeID() As Integer, ByRef transferFromBatch As TransferDocumentFromBatch_Data, ByRef resultText As String) As Boolean
        Return TransferDocumentFromBatchModule.AddPrepareBatchReferenceLinkToTransferBatch(clsVariable, addReferBatchID, addReferBatchShopID, addReferBatchTypeID, transferFromBatch, resultText)
    End Function

    ''' <summary>
    ''' Checks one batch and shop pair, while the delete wrapper below takes arrays, so checking
    ''' several batches means one call per pair.
    ''' </summary>
    Public Function TransferDocumentFromBatch_CheckValidDeleteReferenceBatch(ByVal deleteReferBatchID As Integer, ByVal deleteReferBatchShopID As Integer, ByVal transferFromBatch As TransferDocumentFromBatch_Data, ByRef resultText As String) As Boolean
        Return TransferDocumentFromBatchModule.CheckCanRemovePrepareBatchFromTransferBatch(clsVariable, deleteReferBatchID, deleteReferBatchShopID, transferFromBatch, resultText)
    End Function

    ''' <summary>
    ''' Removes the links for every ID and shop ID pair given. No check is made here, so run the
    ''' check wrapper above first when a verdict is needed.
    ''' </summary>
    Public Function TransferDocumentFromBatch_DeleteReferenceBatch(ByVal deleteReferBatchID() As Integer, ByVal deleteReferBatchShopID() As Integer, ByRef transferFromBatch As TransferDocumentFromBatch_Data, ByRef resultText As String) As Boolean
        Return TransferDocumentFromBatchModule.RemovePrepareBatchReferenceLinkFromTransferBatch(clsVariable, deleteReferBatchID, deleteReferBatchShopID, transferFromBatch, resultText)
    End Function

    ''' <summary>
    ''' The old batch ID and shop ID are forwarded unchanged next to the new pair, and the loaded
    ''' batch comes back through transferFromBatch.
    ''' </summary>
    Public Function TransferDocumentFromBatch_LoadDocumentBatch(ByVal docBatchID As Integer, ByVal docShopID As Integer, ByVal oldDocBatchID As Integer, ByVal oldDocShopID As Integer, ByRef transferFromBatch As TransferDocumentFromBatch_Data, ByRef resultText As String) As Boolean
        Return TransferDocumentFromBatchModule.LoadTransferFromDocumentBatch(clsVariable, docBatchID, docShopID, oldDocBatchID, oldDocShopID, transferFromBatch, resultText)
    End Function

    ''' <summary>
    ''' Builds a new transfer batch for the given batch type and inventory. The result is returned
    ''' through transferFromBatch, and any failure text through resultText.
    ''' </summary>
    Public Function TransferDocumentFromBatch_CreateNewTransferDocumentBatch(ByVal batchTypeID As Integer, ByVal invID As Integer, ByRef transferFromBatch As TransferDocumentFromBatch_Data, ByRef resultText As String) As Boolean
        Return TransferDocumentFromBatchModule.CreateNewTransferBatch(clsVariable, batchTypeID, invID, transferFromBatch, resultText)
    End Function

    Public Function TransferDocumentFromBatch_CreateNewTransferDocument(ByVal documentTypeID As Integer, ByVal fromReferDocumentTypeID As String, ByVal invID As Integer, ByVal toInvID As Integer, _
                                             ByVal docBatchID As Integer, ByVal docBatchShopID As Integer, ByRef transferFromBatchDoc As DocumentWithCompareMaterial_Data, ByRef resultText As String) As Boolean
        ' Unlike the other type IDs in this file, fromReferDocumentTypeID is a String, and it is
        ' passed to the module as is.
        Return TransferDocumentFromBatchModule.CreateNewTransferDocumentFromBatch(clsVariable, documentTypeID, fromReferDocumentTypeID, invID, toInvID, docBatchID, docBatchShopID, transferFromBatchDoc, resultText)
    End Function

    'AddOrUpdateCompareDocDetail
    Public Function CompareDocument_AddOrUpdateDocDetail(ByRef compareDocData As DocumentWithCompareMaterial_Data, ByVal materialID As Integer, ByVal addAmount As Decimal, ByVal materialUnitLargeID As Integer, ByVal supplierMaterialCode As String, _
                                            ByVal deliveryCost As Decimal, ByVal deliveryCost2 As Decimal, ByVal extraValue1 As Decimal, ByVal extraValue2 As Decimal, _
                                            ByVal extraValue3 As Decimal, ByVal extraValue4 As Decimal, ByVal extraValue5 As Decimal, ByVal extraText1 As String, ByVal extraText2 As String, _
                                            ByVal extraText3 As String, ByVal extraText4 As String, ByVal extraText5 As String, ByRef indexInCompareList() As Integer, ByRef indexInSurplusList As Integer, ByRef resultText As String) As Boolean
        ' The six zeros after materialUnitLargeID are fixed here, so callers of this overload
        ' cannot set those values. All supplier, delivery, extra value and extra text arguments
        ' pass straight through. The updated positions come back through indexInCompareList and
        ' indexInSurplusList.
        Return CompareDocumentModule.AddOrUpdateCompareDocDetail(clsVariable, compareDocData, materialID, addAmount, materialUnitLargeID, 0, 0, 0, 0, 0, 0, supplierMaterialCode, _
                                            deliveryCost, deliveryCost2, extraValue1, extraValue2, extraValue3, extraValue4, extraValue5, extraText1, extraText2, extraText3, _
                                            extraText4, extraText5, indexInCompareList, indexInSurplusList, resultText)

    End Function

    'AddOrUpdateCompareDocDetail
    Public Function CompareDocument_AddOrUpdateDocDetail(ByRef compareDocData As DocumentWithCompareMaterial_Data, ByVal materialID As Integer, ByVal addAmount As Decimal, ByVal materialUnitLargeID As Integer, ByRef indexInCompareList() As Integer, ByRef indexInSurplusList As Integer, ByRef resultText As String) As Boolean
        ' Uses the module's shorter overload, keeping the same six zeros but sending no supplier,
        ' delivery or extra fields.
        Return CompareDocumentModule.AddOrUpdateCompareDocDetail(clsVariable, compareDocData, materialID, addAmount, materialUnitLargeID, 0, 0, 0, 0, 0, 0, indexInCompareList, indexInSurplusList, resultText)
    End Function

    'LoadCompareDocument
    Public Function CompareDocument_LoadDocumentDetail(ByVal docID As Integer, ByVal docShopID As Integer, ByVal fromTempTable As Boolean, ByVal oldDocID As Integer, ByVal oldDocShopID As Integer, ByRef compareDocData As DocumentWithCompareMaterial_Data, ByRef resultText As String) As Boolean
        ' Adds a fixed True to the caller's arguments. fromTempTable and the old document pair are
        ' forwarded untouched.
        Return CompareDocumentModule.LoadCompareDocument(clsVariable, docID, docShopID, fromTempTable, oldDocID, oldDocShopID, True, compareDocData, resultText)
    End Function

    'CreateNewCompareDocument
    Public Function CompareDocument_CreateNewCompareDocument(ByVal documentTypeID As Integer, ByVal compareFromDocumentID As Integer, ByVal compareFromDocumentShopID As Integer, ByVal inventoryID As Integer, ByVal refDocumentStatus As Integer, ByVal refInventoryID As Integer, ByVal referFromDocumentType As Integer, ByRef compareDocData As DocumentWithCompareMaterial_Data, ByRef resultText As String) As Boolean
        ' All reference arguments go to the module in the caller's order, and the new compare
        ' document comes back through compareDocData.
        Return CompareDocumentModule.CreateNewCompareDocument(clsVariable, documentTypeID, compareFromDocumentID, compareFromDocumentShopID, inventoryID, refDocumentStatus, refInventoryID, referFromDocumentType, compareDocData, resultText)
    End Function

    'DeleteDocDetailFromDocDetailID : delete doc detail
    Public Function CompareDocument_DeleteDocDetail(ByVal delDocDetailID() As Integer, ByRef compareDocData As DocumentWithCompareMaterial_Data, ByRef updateIndexInCompareList() As Integer, ByRef updateIndexInSurplusList As Integer, ByRef resultText As String) As Boolean
        ' The module takes the index outputs before compareDocData, which is a different order
        ' from this wrapper's own signature. The same is true of the two delete wrappers below.
        Return CompareDocumentModule.DeleteDocDetailFromDocDetailID(clsVariable, delDocDetailID, updateIndexInCompareList, updateIndexInSurplusList, compareDocData, resultText)
    End Function

    'DeleteDocDetailInSurplusList : delete surplus list
    Public Function CompareDocument_DeleteMaterialInSurplusList(ByVal materialID As Integer, ByRef compareDocData As DocumentWithCompareMaterial_Data, ByRef updateIndexInCompareList() As Integer, ByRef updateIndexInSurplusList As Integer, ByRef resultText As String) As Boolean
        ' Removes by material ID only. The compare-list delete below also needs a unit ID.
        Return CompareDocumentModule.DeleteDocDetailInSurplusList(clsVariable, materialID, updateIndexInCompareList, updateIndexInSurplusList, compareDocData, resultText)
    End Function

    'DeleteDocDetailInCompareList : delete compare list
    Public Function CompareDocument_DeleteMaterialInCompareList(ByVal materialID As Integer, ByVal unitID As Integer, ByRef compareDocData As DocumentWithCompareMaterial_Data, ByRef updateIndexInCompareList() As Integer, ByRef updateIndexInSurplusList As Integer, ByRef resultText As String) As Boolean
        ' Needs both material and unit, so one material can be removed under one unit while its
        ' rows under other units stay.
        Return CompareDocumentModule.DeleteDocDetailInCompareList(clsVariable, materialID, unitID, updateIndexInCompareList, updateIndexInSurplusList, compareDocData, resultText)
    End Function

    'UpdatePrepareDocumentStatusWhenApproveTransfer
    Public Function TransferDocumentFromBatch_UpdatePrepareDocumentStatusWhenApproveTransfer(ByVal updateStatus As Integer, ByRef compareDocData As DocumentWithCompareMaterial_Data, ByRef resultText As String) As Boolean

        ' Passes the caller's status value unchanged, and the module writes its changes back into
        ' compareDocData.
        Return TransferDocumentFromBatchModule.UpdatePrepareDocumentStatusWhenApproveTransfer(clsVariable, updateStatus, compareDocData, resultText)

    End Function

    Public Function TransferDocumentFromBatch_RefreshDocumentDataInBatchFromToInvID(ByVal refreshToInvID As String, ByRef transferFromBatch As TransferDocumentFromBatch_Data, ByRef resultText As String) As Boolean
        ' refreshToInvID is a String here, not an Integer, and the module refreshes the batch
        ' detail in place through transferFromBatch.
        Return TransferDocumentFromBatchModule.RefreshTransferFromDocumentBatchDetailInBatchFromInvID(clsVariable, refreshToInvID, transferFromBatch, resultText)
    End Function

#End Region 'Document Batch : TransferDocumentFromBatch

    Public Function Batch_CheckValidDateForApproveDocumentBatch(ByRef docBatchData As DocumentBatch_Data, ByRef newDocumentBatchDate As Date, ByRef resultText As String) As Boolean
        ' Only BatchInventoryID and BatchDate are read from docBatchData. newDocumentBatchDate is
        ' ByRef, so the module can hand back a different date for the caller to use.
        Return DocumentBatchModule.CheckValidDocumentBatchDateForSaveAndApprove(clsVariable, docBatchData.BatchInventoryID, docBatchData.BatchDate, newDocumentBatchDate, resultText)
    End Function
#End Region 'Document Batch

#Region "Document"

    Public Sub AddReduce_CheckAndAutoAddDocumentTypeProperty()
        ' Runs directly on the document connection without a transaction and returns nothing, so
        ' failures can only surface as exceptions.
        InventorySQL.CheckAndAutoAddDocumentTypePropertyForAddReduceDocument(clsVariable.DocDBUtil, clsVariable.DocConn)
    End Sub

    Public Function AddReduce_ListAddDocumentType(ByVal docData As Document_Data, ByRef addDocumentTypeList As List(Of AddReduceDocumentType_Data), ByRef resultText As String) As Boolean
        ' The literal 1 asks the module for the add document types, and the reduce list below
        ' differs only by passing -1.
        Return DocumentModule.ListAddReduceDocumentType(clsVariable, 1, addDocumentTypeList, resultText)
    End Function

    Public Function AddReduce_ListReduceDocumentType(ByVal docData As Document_Data, ByRef reduceDocumentTypeList As List(Of AddReduceDocumentType_Data), ByRef resultText As String) As Boolean
        ' Same call as the add list, with -1 in place of 1, so the two lists come from one module
        ' routine.
        Return DocumentModule.ListAddReduceDocumentType(clsVariable, -1, reduceDocumentTypeList, resultText)
    End Function

    Public Function AddReduce_NewDocument(ByVal documentTypeID As Integer, ByVal inventoryID As Integer, ByRef docData As Document_Data, ByRef resultText As String) As Boolean
        ' inventoryID is passed twice, so the document's two inventory slots get the same value.
        ' The remaining arguments are fixed as -1, -1, False, four zeros and Date.MinValue.
        Return DocumentModule.CreateNewDocument(clsVariable, documentTypeID, inventoryID, inventoryID, -1, -1, False, 0, 0, 0, 0, Date.MinValue, docData, resultText)
    End Function

    'Add Document Detail
    Public Function AddReduce_AddMaterialInDocDetail(ByRef docData As Document_Data, ByVal materialID As Integer, ByVal addAmount As Decimal, ByVal materialUnitLargeID As Integer, ByRef returnIndexInList As Integer, ByRef isAddNewData As Boolean, ByRef resultText As String) As Boolean
        ' Fills every optional field with zero or an empty string. The overload below forwards the
        ' same call with the caller's supplier, delivery and extra values instead.
        Return DocumentModule.AddMaterialInDocDetail(clsVariable, docData, materialID, addAmount, materialUnitLargeID, 0, 0, 0, 0, 0, 0, _
                                                     "", 0, 0, 0, 0, 0, 0, 0, _
                                                     "", "", "", "", "", _
                                                     returnIndexInList, isAddNewData, resultText)
    End Function

    'Add Document Detail
    Public Function AddReduce_AddMaterialInDocDetail(ByRef docData As Document_Data, ByVal materialID As Integer, ByVal addAmount As Decimal, ByVal materialUnitLargeID As Integer, ByVal supplierMaterialCode As String, _
                                                     ByVal deliveryCost As Decimal, ByVal deliveryCost2 As Decimal, ByVal extraValue1 As Decimal, ByVal extraValue2 As Decimal, _
                                                     ByVal extraValue3 As Decimal, ByVal extraValue4 As Decimal, ByVal extraValue5 As Decimal, ByVal extraText1 As String, ByVal extraText2 As String, _
                                                     ByVal extraText3 As String, ByVal extraText4 As String, ByVal extraText5 As String, ByRef returnIndexInList As Integer, ByRef isAddNewData As Boolean, ByRef resultText As String) As Boolean
        Return DocumentModule.AddMaterialInDocDetail(clsVariable, docData, materialID, addAmount, materialUnitLargeID, 0, 0, 0, 0, 0, 0, _
                                                     supplierMaterialCode, deliveryCost, deliveryCost2, extraValue1, extraValue2, extraValue3, extraValue4, extraValue5, _
                                                     extraText1, extraText2, extraText3, extraText4, extraText5, _
                                                     returnIndexInList, isAddNewData, resultText)
    End Function

    'Add Document Detail
    Public Function AddReduce_AddDocDetail(ByRef docData As Document_Data, ByVal materialID As Integer, ByVal addAmount As Decimal, ByVal materialUnitLargeID As Integer, ByRef resultText As String) As Boolean
        ' The Add wrappers differ from the Update wrappers only in passing -1 where an Update
        ' caller gives indexInList.
        Return AddReduce_UpdateDocDetail(docData, -1, materialID, addAmount, materialUnitLargeID, resultText)
    End Function

    'Update Document Detail
    Public Function AddReduce_UpdateDocDetail(ByRef docData As Document_Data, ByVal indexInList As Integer, ByVal materialID As Integer, ByVal addAmount As Decimal, ByVal materialUnitLargeID As Integer, ByRef resultText As String) As Boolean
        ' Same fixed six zeros, plus an empty supplier code, zero delivery and extra values, and
        ' empty extra texts.
        Return DocumentModule.AddOrUpdateDocDetail(clsVariable, docData, indexInList, materialID, addAmount, materialUnitLargeID, 0, 0, 0, 0, 0, 0, _
                                                     "", 0, 0, 0, 0, 0, 0, 0, _
                                                     "", "", "", "", "", _
                                                     resultText)
    End Function

    'Add Document Detail
    Public Function AddReduce_AddDocDetail(ByRef docData As Document_Data, ByVal materialID As Integer, ByVal addAmount As Decimal, ByVal materialUnitLargeID As Integer, ByVal supplierMaterialCode As String, _
                                                     ByVal deliveryCost As Decimal, ByVal deliveryCost2 As Decimal, ByVal extraValue1 As Decimal, ByVal extraValue2 As Decimal, _
                                                     ByVal extraValue3 As Decimal, ByVal extraValue4 As Decimal, ByVal extraValue5 As Decimal, ByVal extraText1 As String, ByVal extraText2 As String, _
                                                     ByVal extraText3 As String, ByVal extraText4 As String, ByVal extraText5 As String, ByRef resultText As String) As Boolean
        ' Passes -1 as the index and hands every extra field to the full Update overload below.
        Return AddReduce_UpdateDocDetail(docData, -1, materialID, addAmount, materialUnitLargeID, _
                                                     supplierMaterialCode, deliveryCost, deliveryCost2, extraValue1, extraValue2, extraValue3, extraValue4, extraValue5, _
                                                     extraText1, extraText2, extraText3, extraText4, extraText5, _
                                                     resultText)
    End Function

    Public Function AddReduce_UpdateDocDetail(ByRef docData As Document_Data, ByVal indexInList As Integer, ByVal materialID As Integer, ByVal addAmount As Decimal, ByVal materialUnitLargeID As Integer, ByVal supplierMaterialCode As String, _
                                                     ByVal deliveryCost As Decimal, ByVal deliveryCost2 As Decimal, ByVal extraValue1 As Decimal, ByVal extraValue2 As Decimal, _
                                                     ByVal extraValue3 As Decimal, ByVal extraValue4 As Decimal, ByVal extraValue5 As Decimal, ByVal extraText1 As String, ByVal extraText2 As String, _
                                                     ByVal extraText3 As String, ByVal extraText4 As String, ByVal extraText5 As String, ByRef resultText As String) As Boolean
        ' The full form: only the six zeros after the unit are fixed, and everything else comes
        ' from the caller.
        Return DocumentModule.AddOrUpdateDocDetail(clsVariable, docData, indexInList, materialID, addAmount, materialUnitLargeID, 0, 0, 0, 0, 0, 0, _
                                                 supplierMaterialCode, deliveryCost, deliveryCost2, extraValue1, extraValue2, extraValue3, extraValue4, extraValue5, _
                                                 extraText1, extraText2, extraText3, extraText4, extraText5, _
                                                 resultText)
    End Function

    Public Function AddReduce_ApproveDocumentData(ByRef docData As Document_Data, ByVal documentDate As Date, ByRef resultText As String) As Boolean
        ' Uses the current staff member as the approver and otherwise behaves exactly like the
        ' overload below.
        Return AddReduce_ApproveDocumentData(docData, documentDate, clsVariable.DocCurrentStaffData.iStaffID, resultText)
    End Function

    Public Function AddReduce_ApproveDocumentData(ByRef docData As Document_Data, ByVal documentDate As Date, ByVal approveStaffID As Integer, ByRef resultText As String) As Boolean
        ' The average cost update runs on its own before the transaction opens, so the rollback
        ' below does not cover it. If this step fails, the method returns False before anything is
        ' approved.
        If DocumentModule.UpdateAvgCostIntoDocDetailWhenApproveDocument(clsVariable, docData.DocumentID, docData.DocumentShopID, docData.DocumentType, documentDate, docData.DocumentInventoryID, False, resultText) = False Then Return False

        ' The approve time is taken from the database server rather than the local clock. The same
        ' value is written to the database and stored in docData.ApproveDate.
        Dim dateNow As Date = POSDBSQLFront.POSUtilSQL.GetServerCurrentDateTime(clsVariable.DocDBUtil, clsVariable.DocConn)
        ' The approve time keeps its time of day, while the document date below is formatted as a
        ' date only.
        Dim dateStr As String = FormatDateTimeForMySQL(dateNow)
        Dim documentDateStr As String = FormatDateForMySQL(documentDate)

        ' The approval, the zero-amount delete and the extra-text updates share this transaction,
        ' so either all of them commit or none do.
        Dim trans As MySqlTransaction = clsVariable.DocConn.BeginTransaction()
        Try
            'ApproveDocument
            InventorySQL.ApproveDocument(clsVariable.DocDBUtil, clsVariable.DocConn, trans, docData.DocumentID, docData.DocumentShopID, documentDateStr, approveStaffID, dateStr, clsVariable.HasIsUpdateDocDetailField)

            'DeleteZeroCompareAmountMaterialInDocDetail
            InventorySQL.DeleteZeroCompareAmountMaterialInDocDetail(clsVariable.DocDBUtil, clsVariable.DocConn, trans, docData.DocumentID, docData.DocumentShopID, docData.DocumentForm, True)

            ' The extra-text rewrite happens only when this document type property is True.
            ' Otherwise the detail rows keep whatever extra text is already stored.
            If docData.DocumentTypeProperty.RefreshCurrentStockWhenLoaDocument = True Then
                Dim c As Integer
                Dim docDetail As DocumentDetail_Data
                ' The loop is skipped for an empty detail list. A row is written only if
                ' ExtraText1 is non-empty, so a row with ExtraText1 empty and ExtraText2 set to
                ' "x" is skipped even though it has other text.
                For c = 0 To docData.DocDetailList.Count - 1
                    docDetail = docData.DocDetailList.Item(c)
                    If docDetail.ExtraText1 <> "" Then
                        InventorySQL.UpdateExtraTextInDocumentDetail(clsVariable.DocDBUtil, clsVariable.DocConn, trans, clsVariable.dtDocDetailField, docData.DocumentID, docData.DocumentShopID, docDetail.DocDetailID, docDetail.ExtraText1, docDetail.ExtraText2, docDetail.ExtraText3, docDetail.ExtraText4, docDetail.ExtraText5, False)
                    End If
                Next
            End If

            ' Committing only after every write succeeds means a failure in any of them leaves the
            ' database unchanged by this transaction.
            trans.Commit()
        Catch ex As Exception
            ' The full exception text, stack trace included, goes to resultText. The transaction
            ' is then rolled back and docData keeps its previous in-memory state.
            resultText = ex.ToString
            trans.Rollback()
            Return False
        End Try

        ' Dropping zero-amount rows in memory after the commit mirrors the database delete above,
        ' so the list matches the stored rows. It happens only on success.
        DocumentModule.RemoveZeroAmountMaterialFromDocDetailList(docData)

        ' The in-memory status, approver and dates are set only after the commit, so docData never
        ' shows approval for a transaction that was rolled back.
        docData.DocumentStatus = 2
        docData.ApproveDocStaffID = approveStaffID
        docData.DocumentDate = documentDate
        docData.ApproveDate = dateNow
        docData.ChangeUpdateDate = False

        ' resultText is cleared on success because the cost update call above can leave text in
        ' this ByRef argument.
        resultText = ""
        Return True
    End Function

#End Region 'Document

#Region "Stock Count"

    'Add Document Detail
    Public Shared Function StockCount_AddDocDetail(ByVal dbUtil As CDBUtil, ByVal conn As MySqlConnection, ByVal docID As Integer, ByVal docShopID As Integer, ByVal materialID As Integer, ByVal currentAmount As Decimal, ByVal stockAmount As Decimal, ByVal unitLargeID As Integer, _
        ByVal insertInDocDetailTemp As Boolean, ByRef resultText As String) As Boolean
        ' Each array is declared with upper bound 0, giving one element, so the single material,
        ' unit and amounts can reuse the array overload. As a Shared method it uses the dbUtil and
        ' conn passed in rather than clsVariable.
        Dim matID(0) As Integer
        Dim unitID(0) As Integer
        Dim currentAmountArr(0) As Decimal
        Dim stockAmountArr(0) As Decimal
        matID(0) = materialID
        unitID(0) = unitLargeID
        currentAmountArr(0) = currentAmount
        stockAmountArr(0) = stockAmount
        ' Forwards the caller's document, shop, temp-table flag and resultText unchanged, with
        ' only the per-material values wrapped in arrays.
        Return StockCount_AddDocDetail(dbUtil, conn, docID, docShopID, matID, currentAmountArr, stockAmountArr, unitID, insertInDocDetailTemp, resultText)
    End Function

#End Region 'Stock Count

End Class
