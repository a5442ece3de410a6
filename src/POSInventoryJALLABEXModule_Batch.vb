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
Imports DocumentBatchControl
Imports DocumentControl

Partial Public Class POSInventoryJALLABEXModule

#Region "Document Batch"

    ''' <summary>
    ''' Hands the request to DocumentBatchModule along with clsVariable, the shared state that every
    ''' wrapper in this class passes on. The created request batch and prepare batch come back
    ''' through the two ByRef data arguments, and resultText carries the message.
    ''' noDayForGetRequestDocumentList is passed through untouched, so its effect is applied in that
    ''' module.
    ''' </summary>
    Public Function Batch_AutoCreateRequestBatchAndPrepareBatch(ByVal requestBatchTypeID As Integer, ByVal invID As Integer, ByVal batchDate As Date, ByVal noDayForGetRequestDocumentList As Integer, ByRef requestBatchData As DocumentBatch_Data, ByRef prepareBatchData As DocumentBatch_Data, ByRef resultText As String) As Boolean
        Return DocumentBatchModule.AutoCreateRequestBatchAndPrepareBatchFromRequestDocument(clsVariable, requestBatchTypeID, invID, batchDate, noDayForGetRequestDocumentList, requestBatchData, prepareBatchData, resultText)
    End Function

    ''' <summary>
    ''' Scalar form for one material, unit and inventory with its new amount. It and the array
    ''' overload below both call UpdateMaterialAmountInMatrixBatch, and the updated matrix comes
    ''' back through the ByRef docBatchDataMatrixForm rather than as the return value.
    ''' </summary>
    Public Function Batch_UpdateMaterialAmountInMatrix(ByVal materialID As Integer, ByVal unitID As Integer, ByVal invID As Integer, ByVal newAmount As Decimal, ByRef docBatchDataMatrixForm As DocumentBatchMatrixForm_Data, ByRef resultText As String) As Boolean
        Return DocumentBatchModule.UpdateMaterialAmountInMatrixBatch(clsVariable, materialID, unitID, invID, newAmount, docBatchDataMatrixForm, resultText)
    End Function

    ''' <summary>
    ''' Array form for updating several cells in one call. The four arrays go to DocumentBatchModule
    ''' as given, with no length check here, so how their entries are matched is left to that
    ''' module.
    ''' </summary>
    Public Function Batch_UpdateMaterialAmountInMatrix(ByVal materialID() As Integer, ByVal unitID() As Integer, ByVal invID() As Integer, ByVal newAmount() As Decimal, ByRef docBatchDataMatrixForm As DocumentBatchMatrixForm_Data, ByRef resultText As String) As Boolean
        Return DocumentBatchModule.UpdateMaterialAmountInMatrixBatch(clsVariable, materialID, unitID, invID, newAmount, docBatchDataMatrixForm, resultText)
    End Function

    ''' <summary>
    ''' Returns the check's result directly. The materials whose stock falls short are reported
    ''' through notEnoughStockDetail, which the caller reads after the call.
    ''' </summary>
    Public Function Batch_CheckMaterialInStockEnoughForPrepareDocumentBatch(ByRef prepareDocBatchDataMatrixForm As DocumentBatchMatrixForm_Data, ByRef notEnoughStockDetail As List(Of MaterialTransferAndCurrentAmount_Data)) As Boolean
        Return DocumentBatchModule.CheckMaterialInStockEnoughForDocumentBatch(clsVariable, prepareDocBatchDataMatrixForm, notEnoughStockDetail)
    End Function

    Public Function Batch_ListInventoryNotInRequestBatch(ByVal docBatchID As Integer, ByVal docBatchShopID As Integer, ByVal searchForDocType As Integer, ByVal requestToInvID As Integer, ByRef inventoryResultList As List(Of ListInventory_Data), ByRef resultText As String) As Boolean
        ' Same search with requestSettingID 0.
        Return Batch_ListInventoryNotInRequestBatch(docBatchID, docBatchShopID, searchForDocType, requestToInvID, 0, inventoryResultList, resultText)
    End Function

    ''' <summary>
    ''' Full form of the search. The shorter overload above reaches this one, so both end in a
    ''' single call to SearchInventoryNotInRequestBatch, and found inventories come back in
    ''' inventoryResultList.
    ''' </summary>
    Public Function Batch_ListInventoryNotInRequestBatch(ByVal docBatchID As Integer, ByVal docBatchShopID As Integer, ByVal searchForDocType As Integer, ByVal requestToInvID As Integer, _
                ByVal requestSettingID As Integer, ByRef inventoryResultList As List(Of ListInventory_Data), ByRef resultText As String) As Boolean
        Return DocumentBatchModule.SearchInventoryNotInRequestBatch(clsVariable, docBatchID, docBatchShopID, searchForDocType, requestToInvID, requestSettingID, inventoryResultList, resultText)
    End Function

    ''' <summary>
    ''' Results come back only through the two ByRef arguments.
    ''' </summary>
    Public Sub Batch_GetReferFromBatchID(ByVal docBatchID As Integer, ByVal docBatchShopID As Integer, ByRef referFromBatchID As Integer, ByRef referFromBachShopID As Integer)
        ' This is a Sub, so there is no success flag. The caller learns the outcome only from what
        ' the two ByRef IDs hold afterwards.
        Call DocumentBatchModule.GetReferFromBatchIDFromDocumentBatchID(clsVariable, docBatchID, docBatchShopID, referFromBatchID, referFromBachShopID)
    End Sub

#Region "Document Batch : RequestPrepareBatch"

    'LoadRequestPrepareDocumentBatchDetail
    Public Function RequestPrepareBatch_LoadDocumentBatchDetail(ByVal requestDocBatchID As Integer, ByVal requestDocShopID As Integer, ByVal oldRequestDocBatchID As Integer, ByVal oldRequestDocShopID As Integer, _
                ByRef requestBatchData As RequestAndPrepareBatch_Data, ByRef resultText As String) As Boolean

        ' If the current staff member may not access this batch, the load is skipped and
        ' resultText keeps the reason set by the access check.
        If DocumentUtil.IsStaffCanAccessDocumentBatch(clsVariable, clsVariable.DocCurrentStaffData.iStaffID, requestDocBatchID, requestDocShopID, resultText) = False Then
            Return False
        End If

        ' Reached only after the access check passes. Both the current and the old request batch
        ' IDs go to the loader. RequestPrepareBatch_ExitBatch in this class is the call that later
        ' releases staff access on the request and prepare batches.
        Return RequestPrepareBatchModule.LoadRequestPrepareDocumentBatchDetail(clsVariable, requestDocBatchID, requestDocShopID, oldRequestDocBatchID, oldRequestDocShopID, requestBatchData, resultText)
    End Function

    ''' <summary>
    ''' For each of the request batch and the prepare batch, stamps the update date and then
    ''' releases the staff access on it. A batch whose ID or shop ID is 0 or less is skipped.
    ''' The two batches are checked independently, so the prepare batch is still released when
    ''' the request batch was skipped.
    ''' </summary>
    Public Function RequestPrepareBatch_ExitBatch(ByRef requestBatchData As RequestAndPrepareBatch_Data) As Boolean
        ' Uses And, not AndAlso, so both comparisons are always evaluated. Either way, a batch ID
        ' of 5 with a shop ID of 0 fails the test and this batch is skipped.
        If requestBatchData.RequestBatchData.DocumentBatchID > 0 And requestBatchData.RequestBatchData.DocumentShopID > 0 Then
            ' The update date is stamped with the current staff ID through the document connection
            ' before access on the batch is released.
            requestBatchData.RequestBatchData.SetUpdateDateForThisDocumentBatch(clsVariable.DocDBUtil, clsVariable.DocConn, clsVariable.DocCurrentStaffData.iStaffID)
            DocumentUtil.ReleaseCurrentAccessStaffForDocumentBatch(clsVariable, _
                            requestBatchData.RequestBatchData.DocumentBatchID, requestBatchData.RequestBatchData.DocumentShopID)
        End If
        ' The prepare batch is reached through PrepareMatrixBatchData.BatchData, the batch record
        ' inside the matrix data. It gets the same stamp-then-release steps as the request batch.
        If requestBatchData.PrepareMatrixBatchData.BatchData.DocumentBatchID > 0 And requestBatchData.PrepareMatrixBatchData.BatchData.DocumentShopID > 0 Then
            requestBatchData.PrepareMatrixBatchData.BatchData.SetUpdateDateForThisDocumentBatch(clsVariable.DocDBUtil, clsVariable.DocConn, clsVariable.DocCurrentStaffData.iStaffID)
            DocumentUtil.ReleaseCurrentAccessStaffForDocumentBatch(clsVariable, _
                            requestBatchData.PrepareMatrixBatchData.BatchData.DocumentBatchID, requestBatchData.PrepareMatrixBatchData.BatchData.DocumentShopID)
        End If

        ' Always True, whatever the stamp and release calls did.
        Return True
    End Function

    ''' <summary>
    ''' foundDocumentBatch and the Boolean result come back separately. The result comes from the
    ''' search call and the flag from its ByRef argument, so callers should check both.
    ''' </summary>
    Public Function RequestPrepareBatch_SearchWorkingBatchForThisStaff(ByVal staffID As Integer, ByVal requestBatchTypeID As Integer, ByRef foundDocumentBatch As Boolean, _
            ByRef requestBatchData As RequestAndPrepareBatch_Data, ByRef resultText As String) As Boolean
        Return RequestPrepareBatchModule.SearchWorkingRequestPrepareBatchForThisStaff(clsVariable, staffID, requestBatchTypeID, foundDocumentBatch, requestBatchData, resultText)
    End Function

    ''' <summary>
    ''' Same as the staff search, except the working batch is looked up by due date, batch type and
    ''' batchInvID instead of by staff.
    ''' </summary>
    Public Function RequestPrepareBatch_SearchWorkingBatchFromDueDate(ByVal dueDate As Date, ByVal requestBatchTypeID As Integer, ByVal batchInvID As Integer, ByRef foundDocumentBatch As Boolean, _
            ByRef requestBatchData As RequestAndPrepareBatch_Data, ByRef resultText As String) As Boolean
        Return RequestPrepareBatchModule.SearchWorkingRequestPrepareBatchFromDueDate(clsVariable, dueDate, requestBatchTypeID, batchInvID, foundDocumentBatch, requestBatchData, resultText)
    End Function

    ''' <summary>
    ''' Approval is done by ApproveRequestAndPrepareBatch on requestBatchData, which carries both
    ''' the request and prepare batches, with approveStaffID passed as the approving staff.
    ''' </summary>
    Public Function RequestPrepareBatch_ApproveBatch(ByVal approveStaffID As Integer, ByRef requestDocBatchData As DocumentBatch_Data, ByRef requestBatchData As RequestAndPrepareBatch_Data, ByRef resultText As String) As Boolean
        Return RequestPrepareBatchModule.ApproveRequestAndPrepareBatch(clsVariable, approveStaffID, requestBatchData, resultText)
    End Function

    ''' <summary>
    ''' Passes cancelStaffID and the combined batch data to CancelBatchAndAllDocumentInBatch, so
    ''' cancelling here covers the batch together with the documents it contains, not the batch
    ''' alone.
    ''' </summary>
    Public Function RequestPrepareBatch_CancelDocumentBatch(ByVal cancelStaffID As Integer, ByRef requestBatchData As RequestAndPrepareBatch_Data, ByRef resultText As String) As Boolean
        Return RequestPrepareBatchModule.CancelBatchAndAllDocumentInBatch(clsVariable, cancelStaffID, requestBatchData, resultText)
    End Function

    ''' <summary>
    ''' Fills requestBatchData for the given batch type and inventory.
    ''' RequestPrepareBatch_SaveDocumentBatch below is the wrapper that writes batch data into the
    ''' database.
    ''' </summary>
    Public Function RequestPrepareBatch_NewDocumentBatch(ByVal requestBatchTypeID As Integer, ByVal invID As Integer, ByRef requestBatchData As RequestAndPrepareBatch_Data, ByRef resultText As String) As Boolean
        Return RequestPrepareBatchModule.CreateNewRequestAndPrepareDocumentBatch(clsVariable, requestBatchTypeID, invID, requestBatchData, resultText)
    End Function

    'SaveRequestAndPrepareDocumentBatchDataIntoDB
    Public Function RequestPrepareBatch_SaveDocumentBatch(ByRef requestBatchData As RequestAndPrepareBatch_Data, ByVal invID As Integer, ByVal batchDate As Date, ByVal batchDeliveryDate As Date, ByVal batchName As String, _
                ByVal batchNote As String, ByRef resultText As String) As Boolean
        ' The header values (inventory, batch date, delivery date, name and note) are passed
        ' alongside requestBatchData rather than read from it, so callers supply them at save
        ' time.
        Return RequestPrepareBatchModule.SaveRequestAndPrepareDocumentBatchDataIntoDB(clsVariable, requestBatchData, invID, batchDate, batchDeliveryDate, batchName, batchNote, resultText)
    End Function

    ''' <summary>
    ''' Wraps the single document into one-element arrays so the array overload's logic is used
    ''' unchanged.
    ''' </summary>
    Public Function RequestPrepareBatch_RemoveDocumentDataFromToBatch(ByVal docID As Integer, ByVal docShopID As Integer, ByRef requestBatchData As RequestAndPrepareBatch_Data, ByRef resultText As String) As Boolean
        ' docIDList(0) declares an array whose upper bound is 0, which is exactly one element. The
        ' module therefore sees a one-entry array, such as {1234} with shop {2}.
        Dim docIDList(0) As Integer
        docIDList(0) = docID
        Dim docShopIDList(0) As Integer
        docShopIDList(0) = docShopID
        Return RequestPrepareBatchModule.RemoveDocumentDataFromBatch(clsVariable, docIDList, docShopIDList, requestBatchData, resultText)
    End Function

    ''' <summary>
    ''' docID and docShopID are parallel arrays matched by index.
    ''' </summary>
    Public Function RequestPrepareBatch_RemoveDocumentDataFromToBatch(ByVal docID() As Integer, ByVal docShopID() As Integer, ByRef requestBatchData As RequestAndPrepareBatch_Data, _
                ByRef resultText As String) As Boolean
        Return RequestPrepareBatchModule.RemoveDocumentDataFromBatch(clsVariable, docID, docShopID, requestBatchData, resultText)
    End Function

    ''' <summary>
    ''' Wraps the single detail into a one-item list and calls the same RemoveDocumentDataFromBatch
    ''' overload as the list form below. That overload works from DocumentInBatchDetail_Data rather
    ''' than from ID arrays.
    ''' </summary>
    Public Function RequestPrepareBatch_RemoveDocumentDataFromToBatch(ByVal removeDocInBatch As DocumentInBatchDetail_Data, ByRef requestBatchData As RequestAndPrepareBatch_Data, ByRef resultText As String) As Boolean
        Dim removeDocInBatchList As New List(Of DocumentInBatchDetail_Data)
        removeDocInBatchList.Add(removeDocInBatch)
        Return RequestPrepareBatchModule.RemoveDocumentDataFromBatch(clsVariable, removeDocInBatchList, requestBatchData, resultText)
    End Function

    ''' <summary>
    ''' List form. Every detail in the list is handed to the module in one call.
    ''' </summary>
    Public Function RequestPrepareBatch_RemoveDocumentDataFromToBatch(ByVal removeDocInBatchList As List(Of DocumentInBatchDetail_Data), ByRef requestBatchData As RequestAndPrepareBatch_Data, ByRef resultText As String) As Boolean
        Return RequestPrepareBatchModule.RemoveDocumentDataFromBatch(clsVariable, removeDocInBatchList, requestBatchData, resultText)
    End Function

    ''' <summary>
    ''' The search result is wrapped in a one-item list and added through the
    ''' SearchDocumentResult_Data overload of AddRequestDocumentDataInToBatch, without loading the
    ''' document here.
    ''' </summary>
    Public Function RequestPrepareBatch_AddDocumentDataInToBatch(ByVal searchDocData As SearchDocumentResult_Data, ByRef requestBatchData As RequestAndPrepareBatch_Data, ByRef resultText As String) As Boolean
        Dim searchDocDataList As New List(Of SearchDocumentResult_Data)
        searchDocDataList.Add(searchDocData)
        Return RequestPrepareBatchModule.AddRequestDocumentDataInToBatch(clsVariable, searchDocDataList, requestBatchData, resultText)
    End Function

    ''' <summary>
    ''' List form of the search-result add, passed straight to the module.
    ''' </summary>
    Public Function RequestPrepareBatch_AddDocumentDataInToBatch(ByVal searchDocDataList As List(Of SearchDocumentResult_Data), ByRef requestBatchData As RequestAndPrepareBatch_Data, ByRef resultText As String) As Boolean
        Return RequestPrepareBatchModule.AddRequestDocumentDataInToBatch(clsVariable, searchDocDataList, requestBatchData, resultText)
    End Function

    ''' <summary>
    ''' Takes documents that are already loaded. The array overload below builds such a list by
    ''' loading each document first, then calls this same AddRequestDocumentDataInToBatch overload.
    ''' </summary>
    Public Function RequestPrepareBatch_AddDocumentDataInToBatch(ByVal docDataList As List(Of Document_Data), ByRef requestBatchData As RequestAndPrepareBatch_Data, ByRef resultText As String) As Boolean
        Return RequestPrepareBatchModule.AddRequestDocumentDataInToBatch(clsVariable, docDataList, requestBatchData, resultText)
    End Function

    ''' <summary>
    ''' A single loaded document, wrapped into a one-item list for the Document_Data overload.
    ''' </summary>
    Public Function RequestPrepareBatch_AddDocumentDataInToBatch(ByVal docData As Document_Data, ByRef requestBatchData As RequestAndPrepareBatch_Data, ByRef resultText As String) As Boolean
        Dim docDataList As New List(Of Document_Data)
        docDataList.Add(docData)
        Return RequestPrepareBatchModule.AddRequestDocumentDataInToBatch(clsVariable, docDataList, requestBatchData, resultText)
    End Function

    ''' <summary>
    ''' Goes through the array overload, so the document is loaded in full from the database
    ''' before it is added.
    ''' </summary>
    Public Function RequestPrepareBatch_AddDocumentDataInToBatch(ByVal docID As Integer, ByVal docShopID As Integer, ByRef requestBatchData As RequestAndPrepareBatch_Data, ByRef resultText As String) As Boolean
        Dim docIDList(0) As Integer
        docIDList(0) = docID
        Dim docShopIDList(0) As Integer
        docShopIDList(0) = docShopID
        ' Calls this class's own array overload, not the module, so the single document goes
        ' through the same logging and loading steps.
        Return RequestPrepareBatch_AddDocumentDataInToBatch(docIDList, docShopIDList, requestBatchData, resultText)
    End Function

    ''' <summary>
    ''' Each document is loaded with its detail before anything is added. The first failed load
    ''' returns False and leaves resultText from that load, and no document from the call
    ''' reaches the batch. docShopID must have at least as many entries as docID. With an empty
    ''' docID array an empty list is passed on.
    ''' </summary>
    Public Function RequestPrepareBatch_AddDocumentDataInToBatch(ByVal docID() As Integer, ByVal docShopID() As Integer, ByRef requestBatchData As RequestAndPrepareBatch_Data, _
            ByRef resultText As String) As Boolean
        Dim requestDocumentData As Document_Data
        Dim requestDocumentDataList As New List(Of Document_Data)
        requestDocumentData = New Document_Data
        Dim c As Integer
        ' For docID = {10, 11, 12} with docShopID = {1, 1, 2}, c runs from 0 to 2 and loads
        ' (10,1), (11,1) and (12,2). An empty docID gives the range 0 to -1, so the loop body
        ' never runs.
        For c = 0 To docID.Length - 1
            ' The document and shop IDs are logged before each load, so the log's last entry
            ' points at the document whose load failed.
            If clsVariable.SaveDataToLog = True Then
                Dim showText As String = "RequestPrepareBatch_AddDocumentDataInToBatch : Load Document Data For DocumentID = " & docID(c) & " AND ShopID = " & docShopID(c)
                InsertDocumentDBLog(clsVariable.DocDBUtil, clsVariable.DocConn, showText)
            End If

            ' The flags and zeros after the shop ID are the same fixed values for every document
            ' loaded here. A False result leaves the loop at once, so documents after the failing
            ' one are never loaded.
            If DocumentModule.LoadDocumentAndItDetail(clsVariable, docID(c), docShopID(c), False, 0, 0, False, requestDocumentData, resultText) = False Then
                Return False
            End If
            ' Documents are appended in the order of the docID array, so the batch add receives
            ' them in that order.
            requestDocumentDataList.Add(requestDocumentData)
        Next
        ' Logged only after every document has loaded, marking the move from loading to
        ' adding.
        If clsVariable.SaveDataToLog = True Then
            Dim showText As String = "RequestPrepareBatch_AddDocumentDataInToBatch : Start AddRequestDocumentDataInToBatch"
            InsertDocumentDBLog(clsVariable.DocDBUtil, clsVariable.DocConn, showText)
        End If

        ' Adding happens once for the whole list. The batch is therefore touched only after every
        ' load has succeeded.
        Return RequestPrepareBatchModule.AddRequestDocumentDataInToBatch(clsVariable, requestDocumentDataList, requestBatchData, resultText)
    End Function

#End Region

#End Region 'Document Batch

End Class
