' Keeps a request batch and its linked prepare batch in step, both in the
' RequestAndPrepareBatch_Data held in memory and in the MySQL document tables. Loading, searching,
' creating and saving handle the two batches as a pair, with the prepare batch found or created
' through its reference to the request batch. Adding request documents creates or links prepare
' documents per to-inventory and adds requested material amounts into their detail rows; removing
' documents resets prepare documents and deletes materials no longer requested. Database changes
' run in serializable transactions on clsVariable.DocConn, and the add and remove paths end by
' reloading the prepare batch so memory matches the stored rows. Routines report failure by
' returning False with the reason in resultText.
Imports System.Text
Imports MySql.Data.MySqlClient
Imports POSMySQL.ClassMySQLConnectionUtil
Imports POSDBSQLFront.POSUtilSQL
Imports POSDBSQLFront.POSDocumentIDSQL
Imports pRoMiSeUtil.pRoMiSeUtil
Module RequestPrepareBatchModule
    ''' <summary>
    ''' Loads the request batch, calls SetBatchTypeAndProperty with its batch type, then looks up
    ''' the prepare batch that references the request batch and loads it in matrix form. A missing
    ''' prepare batch is not an error: the method still returns True and skips loading
    ''' PrepareMatrixBatchData. The old batch and shop IDs are passed straight through to
    ''' LoadDocumentBatchDetail; the callers in this module pass -1 or 0 for them.
    ''' </summary>
    Friend Function LoadRequestPrepareDocumentBatchDetail( _
                    ByVal clsVariable As ClassGlobalVariable, _
                    ByVal requestDocBatchID As Integer, _
                    ByVal requestDocShopID As Integer, _
                    ByVal oldRequestDocBatchID As Integer, _
                    ByVal oldRequestDocShopID As Integer, _
                    ByRef requestDocBatchData As RequestAndPrepareBatch_Data, _
                    ByRef resultText As String) As Boolean
        If LoadDocumentBatchDetail(clsVariable, requestDocBatchID, requestDocShopID, oldRequestDocBatchID, oldRequestDocShopID, True, True, _
                                  requestDocBatchData.RequestBatchData, resultText) = False Then
            Return False
        End If
        'Set Batch Type for the batch
        requestDocBatchData.SetBatchTypeAndProperty(clsVariable.DocDBUtil, clsVariable.DocConn, clsVariable.ProgramPropertyList, requestDocBatchData.RequestBatchData.BatchType)
        'LoadPrepareDocumentBatchDetailForRequestDocument
        Dim dtResult As DataTable
        ' The lookup uses the request batch ID and shop as the reference and the prepare batch
        ' type read from PrepareMatrixBatchData, so it must follow the SetBatchTypeAndProperty
        ' call. Only the first returned row is used, even if several prepare batches reference the
        ' same request batch.
        dtResult = DocumentBatchSQL.GetDocumentBatchFromReference(clsVariable.DocDBUtil, clsVariable.DocConn, requestDocBatchData.RequestBatchData.DocumentBatchID, requestDocBatchData.RequestBatchData.DocumentShopID, _
                            requestDocBatchData.PrepareMatrixBatchData.BatchData.BatchType, clsVariable.DocLangID)
        If dtResult.Rows.Count <> 0 Then
            ' The prepare batch currently held in memory supplies the old ID and shop arguments
            ' for this load.
            If LoadDocumentBatchDetailMatrixForm(clsVariable, CInt(dtResult.Rows(0)("DocumentBatchID")), CInt(dtResult.Rows(0)("ShopID")), _
                                            requestDocBatchData.PrepareMatrixBatchData.BatchData.DocumentBatchID, requestDocBatchData.PrepareMatrixBatchData.BatchData.DocumentShopID, _
                                       requestDocBatchData.PrepareMatrixBatchData, resultText) = False Then
                Return False
            End If
        End If
        resultText = ""
        Return True
    End Function
    ''' <summary>
    ''' Looks up the stored batch of the given request type tied to this staff member and hands the
    ''' rows to the shared result handler. Any exception, including one from the lookup, becomes
    ''' False with the exception text in resultText, and foundDocumentBatch is then left as the
    ''' caller passed it.
    ''' </summary>
    Friend Function SearchWorkingRequestPrepareBatchForThisStaff( _
                             ByVal clsVariable As ClassGlobalVariable, _
                             ByVal staffID As Integer, ByVal requestBatchTypeID As Integer, _
                             ByRef foundDocumentBatch As Boolean, _
                             ByRef requestBatchData As RequestAndPrepareBatch_Data, ByRef resultText As String) As Boolean
        Try
            Dim dtBatchResult As DataTable
            dtBatchResult = DocumentBatchSQL.SearchTempDocumentBatchForThisStaff(clsVariable.DocDBUtil, clsVariable.DocConn, _
                                                                requestBatchTypeID, staffID)
            Return InsertSearchResultForSearchWorkingRequestPrepareBatch(clsVariable, dtBatchResult, foundDocumentBatch, requestBatchData, resultText)
        Catch ex As Exception
            resultText = ex.ToString
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Same flow as the staff search, but the lookup key is the due date formatted for MySQL, plus
    ''' the request batch type and the batch inventory ID.
    ''' </summary>
    Friend Function SearchWorkingRequestPrepareBatchFromDueDate(ByVal clsVariable As ClassGlobalVariable, _
                            ByVal dueDate As Date, _
                           ByVal requestBatchTypeID As Integer, _
                           ByVal batchInvID As Integer, _
                           ByRef foundDocumentBatch As Boolean, _
                           ByRef requestBatchData As RequestAndPrepareBatch_Data, ByRef resultText As String) As Boolean
        Try
            Dim dtBatchResult As DataTable
            dtBatchResult = DocumentBatchSQL.SearchWorkingDocumentBatchForDueDate(clsVariable.DocDBUtil, clsVariable.DocConn, requestBatchTypeID, _
                                                                 batchInvID, FormatDateForMySQL(dueDate))
            Return InsertSearchResultForSearchWorkingRequestPrepareBatch(clsVariable, dtBatchResult, foundDocumentBatch, requestBatchData, resultText)
        Catch ex As Exception
            resultText = ex.ToString
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Turns a lookup result into loaded batch data. No rows is a normal outcome: it returns True
    ''' with foundDocumentBatch False and a fresh RequestAndPrepareBatch_Data whose request and
    ''' prepare batch IDs and statuses are all -1, which callers can test. With rows, only the first
    ''' row is loaded, passing -1 as the old IDs; a load failure returns False and leaves
    ''' foundDocumentBatch untouched.
    ''' </summary>
    Private Function InsertSearchResultForSearchWorkingRequestPrepareBatch( _
                         ByVal clsVariable As ClassGlobalVariable, _
                         ByVal dtBatchResult As DataTable, _
                         ByRef foundDocumentBatch As Boolean, _
                         ByRef requestBatchData As RequestAndPrepareBatch_Data, _
                         ByRef resultText As String) As Boolean
        If dtBatchResult.Rows.Count = 0 Then
            ' A new object replaces whatever the caller held, so data from an earlier batch does
            ' not carry over into the empty result.
            requestBatchData = New RequestAndPrepareBatch_Data
            requestBatchData.RequestBatchData.BatchStatus = -1
            requestBatchData.RequestBatchData.DocumentBatchID = -1
            requestBatchData.PrepareMatrixBatchData.BatchData.BatchStatus = -1
            requestBatchData.PrepareMatrixBatchData.BatchData.DocumentBatchID = -1
            foundDocumentBatch = False
        Else
            If LoadRequestPrepareDocumentBatchDetail(clsVariable, CInt(dtBatchResult.Rows(0)("DocumentBatchID")), CInt(dtBatchResult.Rows(0)("ShopID")), _
                                            -1, -1, requestBatchData, resultText) = False Then
                Return False
            End If
            foundDocumentBatch = True
        End If
        resultText = ""
        Return True
    End Function
    ''' <summary>
    ''' Approves the prepare batch first, then marks the request batch approved in its own
    ''' serializable transaction, and finally copies the approval staff, time and status 2 into both
    ''' in-memory batches. The memory fields are written only after the commit succeeds. The
    ''' rollback below covers only the request batch update; the prepare approval done by
    ''' ApproveBatchMatrixForm is outside that transaction.
    ''' </summary>
    Friend Function ApproveRequestAndPrepareBatch(ByVal clsVariable As ClassGlobalVariable, _
                        ByVal approveStaffID As Integer, _
                                    ByRef requestPrepareBatchData As RequestAndPrepareBatch_Data, ByRef resultText As String) As Boolean

        ' Server time is used rather than the local clock, so the approval time stored and the one
        ' kept in memory come from the same source.
        Dim approveDateTime As Date = GetServerCurrentDateTime(clsVariable.DocDBUtil, clsVariable.DocConn)
        Dim approveDateForLink As Date
        ' Picks the date written with the approval: the date part of the server time when the
        ' prepare batch type property asks for it, otherwise the request batch's own BatchDate.
        ' The same date goes to both the prepare approval and the request approval.
        If requestPrepareBatchData.PrepareMatrixBatchData.BatchData.BatchDocumentTypeProperty.DocumentDateAsCurrentDateWhenApproveDate = True Then
            approveDateForLink = approveDateTime.Date
        Else
            approveDateForLink = requestPrepareBatchData.RequestBatchData.BatchDate
        End If
        Dim approveDateForLinkText As String = FormatDateForMySQL(approveDateForLink)
        Dim approveDateTimeText As String = FormatDateTimeForMySQL(approveDateTime)

        'Approve Prepare data in program firstly before confirm this batch for approve
        Dim dbTrans As MySqlTransaction
        Dim errorMsg As String
        Dim errorNumber As String

        'Approve Prepare For Matrix Form
        errorMsg = "Approve Prepare Batch : "
        ' No transaction is open yet; if the prepare approval fails, the request batch is not
        ' touched and the error text is prefixed with the step name.
        If ApproveBatchMatrixForm(clsVariable, approveStaffID, approveDateForLink, _
                requestPrepareBatchData.PrepareMatrixBatchData.BatchData, resultText) = False Then
            resultText = errorMsg & resultText
            Return False
        End If

        ' Serializable isolation held only for the single request batch update below.
        dbTrans = clsVariable.DocConn.BeginTransaction(IsolationLevel.Serializable)
        Try
            'Approve Request
            errorMsg = "Approve Request Document Batch"
            'Update Approve Detial Request Document Batch
            DocumentBatchSQL.ApproveDocumentBatch(clsVariable.DocDBUtil, clsVariable.DocConn, dbTrans, _
                                 requestPrepareBatchData.RequestBatchData.DocumentBatchID, requestPrepareBatchData.RequestBatchData.DocumentShopID, _
                                 approveDateForLinkText, approveStaffID, approveDateTimeText)
            dbTrans.Commit()
        Catch ex As Exception
            ' The rollback happens before the error is logged, and InsertErrorDetail is called
            ' without the transaction, so the log entry is written even though the update was
            ' undone. The log text carries the request batch ID and shop followed by the full
            ' exception text.
            resultText = errorMsg & ex.ToString
            dbTrans.Rollback()
            errorNumber = "Error When Approve Request Document Batch : DocumentBatchID = " & CStr(requestPrepareBatchData.RequestBatchData.DocumentBatchID) & _
                            ", ShopID = " & CStr(requestPrepareBatchData.RequestBatchData.DocumentShopID) & vbLf & _
                            ex.ToString
            POSDBSQLFront.POSUtilSQL.InsertErrorDetail(clsVariable.DocDBUtil, clsVariable.DocConn, errorNumber)
            Return False
        End Try

        'Update Approve Detial Request Document Batch Form In Memory
        requestPrepareBatchData.RequestBatchData.ApproveBatchStaffID = approveStaffID
        requestPrepareBatchData.RequestBatchData.ApproveBatchDate = approveDateTime
        requestPrepareBatchData.RequestBatchData.BatchStatus = 2
        requestPrepareBatchData.RequestBatchData.ChangeUpdateDate = False

        'Update Prepare Batch In Memory For Matrix Form
        requestPrepareBatchData.PrepareMatrixBatchData.BatchData.ApproveBatchStaffID = approveStaffID
        requestPrepareBatchData.PrepareMatrixBatchData.BatchData.ApproveBatchDate = approveDateTime
        requestPrepareBatchData.PrepareMatrixBatchData.BatchData.BatchStatus = 2
        requestPrepareBatchData.PrepareMatrixBatchData.BatchData.ChangeUpdateDate = False

        resultText = ""
        Return True
    End Function
    ''' <summary>
    ''' Cancels the request batch together with its prepare batch, choosing the path by the request
    ''' batch status. Status 0 delegates each batch to
    ''' DocumentBatchModule.CancelBatchAndAllDocumentInBatch; statuses 1 and 2 cancel both batches
    ''' and reset the request documents in one serializable transaction here. Any other status does
    ''' no cancel work and goes straight to the reload. After the reload, the in-memory request
    ''' batch gets the cancel staff ID and status 99, overriding what was loaded.
    ''' </summary>
    Friend Function CancelBatchAndAllDocumentInBatch(ByVal clsVariable As ClassGlobalVariable, _
                    ByVal cancelStaffID As Integer, _
                    ByRef requestPrepareBatchData As RequestAndPrepareBatch_Data, ByRef resultText As String) As Boolean
        Dim cancelDateTime As Date = GetServerCurrentDateTime(clsVariable.DocDBUtil, clsVariable.DocConn)
        Dim cancelDateTimeText As String = FormatDateTimeForMySQL(cancelDateTime)

        'Cancel  Document in program firstly before confirm this batch for transfer in 
        Select Case requestPrepareBatchData.RequestBatchData.BatchStatus
            ' The request batch is cancelled first, then the prepare batch; a failure on the
            ' prepare batch returns False after the request batch call has already run.
            Case 0
                'Cancel DB Data
                If DocumentBatchModule.CancelBatchAndAllDocumentInBatch(clsVariable, cancelStaffID, requestPrepareBatchData.RequestBatchData, resultText) = False Then
                    Return False
                End If
                ' A prepare batch whose ID and shop are both 0 is treated as absent and skipped; a
                ' nonzero value in either field counts as present.
                If Not (requestPrepareBatchData.PrepareMatrixBatchData.BatchData.DocumentBatchID = 0 And requestPrepareBatchData.PrepareMatrixBatchData.BatchData.DocumentShopID = 0) Then
                    If DocumentBatchModule.CancelBatchAndAllDocumentInBatch(clsVariable, cancelStaffID, requestPrepareBatchData.PrepareMatrixBatchData.BatchData, resultText) = False Then
                        Return False
                    End If
                End If
                resultText = ""
                ' This branch returns directly, so the reload and the in-memory status 99 further
                ' down apply only to statuses 1 and 2 and to unmatched statuses.
                Return True
            Case 1, 2
                Dim dbTrans As MySqlTransaction
                dbTrans = clsVariable.DocConn.BeginTransaction(IsolationLevel.Serializable)
                Try
                    'Cancel Prepare Batch
                    If Not (requestPrepareBatchData.PrepareMatrixBatchData.BatchData.DocumentBatchID = 0 And requestPrepareBatchData.PrepareMatrixBatchData.BatchData.DocumentShopID = 0) Then
                        DocumentBatchSQL.CancelDocumentBatch(clsVariable.DocDBUtil, clsVariable.DocConn, dbTrans, _
                            requestPrepareBatchData.PrepareMatrixBatchData.BatchData.DocumentBatchID, requestPrepareBatchData.PrepareMatrixBatchData.BatchData.DocumentShopID, _
                            cancelStaffID, cancelDateTimeText)
                        DocumentBatchSQL.CancelAllDocumentInBatch(clsVariable.DocDBUtil, clsVariable.DocConn, dbTrans, _
                            requestPrepareBatchData.PrepareMatrixBatchData.BatchData.DocumentBatchID, requestPrepareBatchData.PrepareMatrixBatchData.BatchData.DocumentShopID, _
                            cancelStaffID, cancelDateTimeText)
                        DocumentBatchSQL.UpdateIsAlreadyCancelDocumentBatchLink(clsVariable.DocDBUtil, clsVariable.DocConn, dbTrans, _
                            requestPrepareBatchData.PrepareMatrixBatchData.BatchData.DocumentBatchID, requestPrepareBatchData.PrepareMatrixBatchData.BatchData.DocumentShopID, 1)
                    End If
                    'Cancel Request Batch
                    DocumentBatchSQL.CancelDocumentBatch(clsVariable.DocDBUtil, clsVariable.DocConn, dbTrans, _
                           requestPrepareBatchData.RequestBatchData.DocumentBatchID, requestPrepareBatchData.RequestBatchData.DocumentShopID, _
                           cancelStaffID, cancelDateTimeText)
                    ' Only the request batch row and its link flag are updated here; its documents
                    ' are handled by the reset call that follows instead of being cancelled like
                    ' the prepare documents.
                    DocumentBatchSQL.UpdateIsAlreadyCancelDocumentBatchLink(clsVariable.DocDBUtil, clsVariable.DocConn, dbTrans, _
                        requestPrepareBatchData.RequestBatchData.DocumentBatchID, requestPrepareBatchData.RequestBatchData.DocumentShopID, 1)
                    'Reset Request Document Then Cancel this Batch Back to Current Batch 
                    DocumentBatchSQL.ResetRequestDocumentWhenCancelBatch(clsVariable.DocDBUtil, clsVariable.DocConn, dbTrans, _
                                requestPrepareBatchData.RequestBatchData.DocumentBatchID, requestPrepareBatchData.RequestBatchData.DocumentShopID, _
                                cancelStaffID, cancelDateTimeText)
                    ' Commit only after every update succeeded; any exception rolls back the whole
                    ' group and returns the exception text without writing an error-log entry.
                    dbTrans.Commit()
                Catch ex As Exception
                    resultText = ex.ToString
                    dbTrans.Rollback()
                    Return False
                End Try
        End Select
        'Reload Batch Detail into Program
        If LoadRequestPrepareDocumentBatchDetail(clsVariable, requestPrepareBatchData.RequestBatchData.DocumentBatchID, requestPrepareBatchData.RequestBatchData.DocumentShopID, _
                                        0, 0, requestPrepareBatchData, resultText) = False Then
            Return False
        End If

        'Update Cancel Detial In Memory
        requestPrepareBatchData.RequestBatchData.CancelBatchStaffID = cancelStaffID
        requestPrepareBatchData.RequestBatchData.BatchStatus = 99
        requestPrepareBatchData.RequestBatchData.ChangeUpdateDate = False

        resultText = ""
        Return True
    End Function
    ''' <summary>
    ''' Creates the request batch, calls SetBatchTypeAndProperty with its type, then creates the
    ''' prepare batch using PrepareMatrixBatchData.BatchData.BatchType and pointing back to the
    ''' request batch's ID and shop with a fixed note. The order is required because the prepare
    ''' batch needs both the new request batch ID and that type. If the second step fails, the
    ''' request batch already created is left in place and False is returned with a step prefix.
    ''' </summary>
    Friend Function CreateNewRequestAndPrepareDocumentBatch(ByVal clsVariable As ClassGlobalVariable, _
                               ByVal requestBatchTypeID As Integer, _
                               ByVal invID As Integer, _
                               ByRef requestBatchData As RequestAndPrepareBatch_Data, ByRef resultText As String) As Boolean
        ' The request batch has no reference batch, so 0, 0 and an empty note are passed.
        If CreateNewDocumentBatch(clsVariable, requestBatchTypeID, invID, 0, 0, "", _
                                  requestBatchData.RequestBatchData, resultText) = False Then
            resultText = "Create Request Document Batch : " & resultText
            Return False
        End If
        'Set Batch Type Prepare For Transfer In and Matrix Form
        requestBatchData.SetBatchTypeAndProperty(clsVariable.DocDBUtil, clsVariable.DocConn, clsVariable.ProgramPropertyList, requestBatchData.RequestBatchData.BatchType)

        'Create Prepare Document Batch
        If CreateNewDocumentBatch(clsVariable, requestBatchData.PrepareMatrixBatchData.BatchData.BatchType, invID, requestBatchData.RequestBatchData.DocumentBatchID, requestBatchData.RequestBatchData.DocumentShopID, _
                                  "Auto Create From Request Batch", _
                                 requestBatchData.PrepareMatrixBatchData.BatchData, resultText) = False Then
            resultText = "Create Prepare Document Batch : " & resultText
            Return False
        End If

        resultText = ""
        Return True
    End Function
    ''' <summary>
    ''' Saves the request batch and then the prepare batch with the same inventory, dates, name and
    ''' note. Both batches must already exist: a batch whose ID and shop are both 0 stops the save
    ''' before anything is written. The final flag differs, False for the request batch and True for
    ''' the prepare batch. A failure on the prepare save returns False after the request batch was
    ''' already saved.
    ''' </summary>
    Friend Function SaveRequestAndPrepareDocumentBatchDataIntoDB( _
                            ByVal clsVariable As ClassGlobalVariable, _
                            ByRef requestBatchData As RequestAndPrepareBatch_Data, _
                            ByVal invID As Integer, _
                            ByVal batchDate As Date, ByVal batchDueDate As Date, _
                            ByVal batchName As String, _
                            ByVal batchNote As String, _
                            ByRef resultText As String) As Boolean
        If requestBatchData.RequestBatchData.DocumentBatchID = 0 And requestBatchData.RequestBatchData.DocumentShopID = 0 Then
            resultText = "Save Request Document Batch : RequestBatchID = 0/ RequestBatchShopID = 0"
            Return False
        End If
        If requestBatchData.PrepareMatrixBatchData.BatchData.DocumentBatchID = 0 And requestBatchData.PrepareMatrixBatchData.BatchData.DocumentShopID = 0 Then
            resultText = "Save Prepare Document Batch : PrepareBatchID = 0/ PrepareBatchShopID = 0"
            Return False
        End If

        'SaveRequestBatch
        If SaveDocumentBatchDataIntoDB(clsVariable, requestBatchData.RequestBatchData, _
                                   invID, batchDate, batchDueDate, _
                                batchName, batchNote, _
                                False, resultText) = False Then
            resultText = "Save Request Document Batch : " & resultText
            Return False
        End If

        'SavePrepareBatch
        If SaveDocumentBatchDataIntoDB(clsVariable, requestBatchData.PrepareMatrixBatchData.BatchData, _
                                   invID, batchDate, batchDueDate, _
                                batchName, batchNote, _
                                True, resultText) = False Then
            resultText = "Save Prepare Document Batch : " & resultText
            Return False
        End If
        resultText = ""
        Return True
    End Function
    ''' <summary>
    ''' The array passed to AddDocumentDataInToBatch is the one forwarded below;
    ''' UpdatePrepareBatchDataFromAddUpdateRequestBatch reads its entries as indexes into
    ''' RequestBatchData.DocumentInBatchList rather than as inventory IDs.
    ''' </summary>
    Friend Function AddRequestDocumentDataInToBatch(ByVal clsVariable As ClassGlobalVariable, ByVal searchDocDataList As List(Of SearchDocumentResult_Data), ByRef requestBatchData As RequestAndPrepareBatch_Data, ByRef resultText As String) As Boolean
        Dim updateToInvID() As Integer = New Integer() {}
        If AddDocumentDataInToBatch(clsVariable, searchDocDataList, requestBatchData.RequestBatchData, updateToInvID, resultText) = False Then
            resultText = "Add Document In Batch For Request Batch : " & resultText
            Return False
        End If
        Return UpdatePrepareBatchDataFromAddUpdateRequestBatch(clsVariable, updateToInvID, requestBatchData, resultText)
    End Function
    ''' <summary>
    ''' Same as the overload above but for Document_Data items, with an extra log entry before the
    ''' prepare update when SaveDataToLog is on.
    ''' </summary>
    Friend Function AddRequestDocumentDataInToBatch(ByVal clsVariable As ClassGlobalVariable, ByVal docDataList As List(Of Document_Data), ByRef requestBatchData As RequestAndPrepareBatch_Data, ByRef resultText As String) As Boolean
        Dim updateToInvID() As Integer = New Integer() {}
        If AddDocumentDataInToBatch(clsVariable, docDataList, requestBatchData.RequestBatchData, updateToInvID, resultText) = False Then
            resultText = "Add Document In Batch For Request Batch : " & resultText
            Return False
        End If
        If clsVariable.SaveDataToLog = True Then
            Dim logText As String = "RequestPrepareBatch_AddDocumentDataInToBatch : Start UpdatePrepareBatchDataFromAddUpdateRequestBatch"
            InventorySQL.InsertDocumentDBLog(clsVariable.DocDBUtil, clsVariable.DocConn, logText)
        End If
        Return UpdatePrepareBatchDataFromAddUpdateRequestBatch(clsVariable, updateToInvID, requestBatchData, resultText)
    End Function
    ''' <summary>
    ''' Brings the prepare batch in line with request documents just added. It collects the distinct
    ''' inventory IDs of the added documents, registers any inventory the prepare matrix does not
    ''' list yet, then in one serializable transaction creates or links prepare documents, adds
    ''' request amounts into their details, and points the request documents at them. The detail
    ''' step looks up prepare documents in BatchData.DocumentInBatchList, which the first step
    ''' extends, so the order inside the transaction matters.
    ''' </summary>
    Friend Function UpdatePrepareBatchDataFromAddUpdateRequestBatch(ByVal clsVariable As ClassGlobalVariable, _
                               ByVal addIndexRequestDocInBatch() As Integer, _
                               ByRef requestBatchData As RequestAndPrepareBatch_Data, _
                               ByRef resultText As String) As Boolean
        If clsVariable.SaveDataToLog = True Then
            Dim logText As String = "UpdatePrepareBatchDataFromAddUpdateRequestBatch : Start Process."
            InventorySQL.InsertDocumentDBLog(clsVariable.DocDBUtil, clsVariable.DocConn, logText)
        End If

        'Update Prepare Batch Data From Request Batch------------------------------
        Dim errorMsg As String = "Add Request Data Into Temp Table For Create/ Update Prepare Document"
        Dim existingInvIDList() As Integer = New Integer() {}
        Dim dbTrans As MySqlTransaction
        Dim checkRequestDoc As DocumentInBatchDetail_Data
        Dim found As Boolean
        Dim i, j As Integer
        Dim strIN, stdDate, delDate As String
        Dim nowDateTime As Date
        Dim updateDateTime As String
        Dim errorNumber As String
        '---------------------------------------------------------------------------------------------
        '---- Check Only Data Update to add New OR Update Old PrepareDocument ------------------------
        'Update Prepare Data up to Matrix
        strIN = ""
        ' Deduplicates the inventory IDs of the added request documents. Example: added documents
        ' with inventory IDs 5, 9, 5 give existingInvIDList {5, 9} and strIN "5, 9, ".
        For i = 0 To addIndexRequestDocInBatch.Length - 1
            checkRequestDoc = requestBatchData.RequestBatchData.DocumentInBatchList(addIndexRequestDocInBatch(i))
            found = False
            For j = 0 To existingInvIDList.Length - 1
                If existingInvIDList(j) = checkRequestDoc.DocumentInventoryID Then
                    found = True
                    Exit For
                End If
            Next
            If found = False Then
                ' ReDim Preserve with the current length as upper bound grows the array by one
                ' slot, which the next statement fills.
                ReDim Preserve existingInvIDList(existingInvIDList.Length)
                existingInvIDList(existingInvIDList.Length - 1) = checkRequestDoc.DocumentInventoryID
                strIN = strIN & CStr(checkRequestDoc.DocumentInventoryID) & ", "
            End If
        Next

        If strIN <> "" Then
            ' Removes the trailing ", " so the text can serve as an SQL IN list, e.g. "5, 9, "
            ' becomes "5, 9".
            strIN = Mid(strIN, 1, Len(strIN) - 2)
            Dim dtInventoryList As DataTable

            'Add inv name into prepare data
            dtInventoryList = DocumentBatchSQL.GetGroupOfInventoryDetail(clsVariable.DocDBUtil, clsVariable.DocConn, strIN)

            'Update invID and InvCode and InvNam into Prepare data
            For j = 0 To dtInventoryList.Rows.Count - 1
                ' Only inventories not yet known to the prepare matrix are added, so repeated adds
                ' do not duplicate entries in InventoryListInBatch.
                If requestBatchData.PrepareMatrixBatchData.IsInventoryDataExist(CInt(dtInventoryList.Rows(j)("InventoryID"))) = False Then
                    requestBatchData.PrepareMatrixBatchData.InventoryListInBatch.Add(ListInventory_Data.NewListInventory(CInt(dtInventoryList.Rows(j)("InventoryID")), _
                                                             CStr(dtInventoryList.Rows(j)("InventoryCode")), _
                                                             CStr(dtInventoryList.Rows(j)("InventoryName"))))
                End If
            Next
        End If

        '---- Add new Prepare Document For New Projduct--------------------------------------------------
        stdDate = FormatDateForMySQL(requestBatchData.RequestBatchData.BatchDate)
        If requestBatchData.RequestBatchData.BatchDeliveryDate = Nothing Then
            delDate = "NULL"
        Else
            delDate = FormatDateForMySQL(requestBatchData.RequestBatchData.BatchDeliveryDate)
        End If
        ' One server timestamp is used for every update in this transaction, and its millisecond
        ' part also names the temporary table in
        ' UpdatePrepareDocDetailFromAddRequestDocumentInBatch.
        nowDateTime = GetServerCurrentDateTime(clsVariable.DocDBUtil, clsVariable.DocConn)
        updateDateTime = FormatDateTimeForMySQL(nowDateTime)
        dbTrans = clsVariable.DocConn.BeginTransaction(IsolationLevel.Serializable)
        Try
            Dim addPrepareSQLText As New StringBuilder

            'Add Prepare Document
            errorMsg = "Add Prepare Document By Inventory"
            ' existingInvIDList holds the deduplicated inventory IDs from above. This helper
            ' returns False instead of throwing and does not roll back itself, so the rollback is
            ' done here.
            If CheckAndAddPrepareDocumentFromAddRequestDocumentInBatch(clsVariable, dbTrans, existingInvIDList, _
                                                                             updateDateTime, requestBatchData, resultText) = False Then
                resultText = errorMsg & ": " & resultText
                dbTrans.Rollback()
                Return False
            End If

            'After Update finish then Update Prepare Data From Any Change From Batch Data
            errorMsg = "Update/ Add DocDetail For Prepare Document"
            ' This Sub signals failure only by throwing, which lands in the catch below with
            ' errorMsg naming this step.
            UpdatePrepareDocDetailFromAddRequestDocumentInBatch(clsVariable, dbTrans, addIndexRequestDocInBatch, nowDateTime.Millisecond, updateDateTime, requestBatchData)

            'Add Reference of Prepare Document into Request Document
            errorMsg = "Update Request Document Reference To Prepare Document "
            ' Runs last so the references use the prepare documents, new or linked, that the
            ' earlier steps placed in the prepare batch data.
            SetReferenceForRequestDocumentInBatchWhenAddNewPrepareDocument(clsVariable, dbTrans, updateDateTime, requestBatchData.RequestBatchData, requestBatchData.PrepareMatrixBatchData.BatchData)

            dbTrans.Commit()
        Catch ex As Exception
            ' Rollback comes before the error log, and the log call runs outside the transaction;
            ' returning here also skips the final reload.
            resultText = errorMsg & ex.ToString
            dbTrans.Rollback()
            errorNumber = "Error When Update Prepare Batch From Add Document In Reqeust Batch : DocumentBatchID = " & CStr(requestBatchData.RequestBatchData.DocumentBatchID) & _
                            ", ShopID = " & CStr(requestBatchData.RequestBatchData.DocumentShopID) & vbLf & _
                            ex.ToString
            POSDBSQLFront.POSUtilSQL.InsertErrorDetail(clsVariable.DocDBUtil, clsVariable.DocConn, errorNumber)
            Return False
        End Try

        ' After the log, the prepare matrix data is reloaded from what was committed, passing 0, 0
        ' as the old IDs.
        If clsVariable.SaveDataToLog = True Then
            Dim logText As String = "UpdatePrepareBatchDataFromAddUpdateRequestBatch : Finish Update And Start Load Document Batch Detail Matrix Form"
            InventorySQL.InsertDocumentDBLog(clsVariable.DocDBUtil, clsVariable.DocConn, logText)
        End If

        'Reload Prepare Detail From Database
        Return LoadDocumentBatchDetailMatrixForm(clsVariable, requestBatchData.PrepareMatrixBatchData.BatchData.DocumentBatchID, requestBatchData.PrepareMatrixBatchData.BatchData.DocumentShopID, _
                                                 0, 0, requestBatchData.PrepareMatrixBatchData, resultText)
    End Function
    ''' <summary>
    ''' For each ID in updateToInvID that no prepare document in the batch has as its to-inventory,
    ''' adds a prepare document entry to memory and either reuses a document returned by
    ''' GetFinishPrepareDocumentNotInBatch or inserts a new prepare document. All database work uses
    ''' the caller's transaction; errors are caught and returned as False without rollback, leaving
    ''' that to the caller. When every ID already has a prepare document it returns True at once.
    ''' </summary>
    Private Function CheckAndAddPrepareDocumentFromAddRequestDocumentInBatch(ByVal clsVariable As ClassGlobalVariable, ByVal dbTrans As MySqlTransaction, _
                                               ByVal updateToInvID() As Integer, ByVal updateDate As String, _
                                               ByRef requestBatchData As RequestAndPrepareBatch_Data, ByRef resultText As String) As Boolean
        Dim strIN As String = ""
        Dim existingToInvIDList() As Integer
        Dim checkPrepareDoc As DocumentInBatchDetail_Data
        Dim found As Boolean
        Dim i As Integer
        Dim stdDate, delDate As String
        Dim dtBatchDetail As DataTable
        Dim rowCount As Integer
        Dim datarows() As DataRow
        Dim sumDocDetail As DocumentInBatchDetail_Data
        Dim docIDs As Integer
        Dim docNumbers As Integer
        Dim pointerDocumentID As Integer
        Dim addedCount As Integer
        Dim allSQLPrepareDocument As StringBuilder
        Dim sqlText As String
        Dim logText As String
        ' ReDim to -1 makes an empty array so Length starts at 0 for the growth pattern below.
        ReDim existingToInvIDList(-1)
        For i = 0 To updateToInvID.Length - 1
            found = False
            ' An ID counts as missing only when no prepare document has it as
            ' DocumentToInventoryID; the request documents' inventory IDs are matched against the
            ' prepare documents' to-inventory.
            For Each checkPrepareDoc In requestBatchData.PrepareMatrixBatchData.BatchData.DocumentInBatchList
                If checkPrepareDoc.DocumentToInventoryID = updateToInvID(i) Then
                    found = True
                    Exit For
                End If
            Next
            If found = False Then
                ReDim Preserve existingToInvIDList(existingToInvIDList.Length)
                existingToInvIDList(existingToInvIDList.Length - 1) = updateToInvID(i)
                strIN = strIN & CStr(updateToInvID(i)) & ", "
            End If
        Next

        ' Nothing missing means no query, no new document numbers and no change to memory.
        If existingToInvIDList.Length = 0 Then
            resultText = ""
            Return True
        End If

        Try
            '1)------------------ Add Prepare Document For New Product-------------------------------------------------------
            strIN = Mid(strIN, 1, Len(strIN) - 2)
            ' Start of the month of the prepare batch date: AddDays(1 - Day) moves back to day 1,
            ' so a batch dated the 17th searches from the 1st through the batch date itself, which
            ' delDate holds for this query.
            stdDate = FormatDateForMySQL(requestBatchData.PrepareMatrixBatchData.BatchData.BatchDate.AddDays(1 - (requestBatchData.PrepareMatrixBatchData.BatchData.BatchDate.Day)))
            delDate = FormatDateForMySQL(requestBatchData.PrepareMatrixBatchData.BatchData.BatchDate)

            '3.2)-------------- Summary Prepare Amount------------------------------------------
            dtBatchDetail = DocumentBatchSQL.GetFinishPrepareDocumentNotInBatch(clsVariable.DocDBUtil, clsVariable.DocConn, dbTrans, requestBatchData.PrepareMatrixBatchData.BatchData.BatchType, requestBatchData.PrepareMatrixBatchData.BatchData.BatchInventoryID, strIN, stdDate, delDate)

            '3.3)-------------- Create New Prepare Document Detail------------------------------------------
            stdDate = FormatDateForMySQL(requestBatchData.PrepareMatrixBatchData.BatchData.BatchDate)
            ' stdDate and delDate are reassigned for the inserts and links below: the batch date,
            ' and the delivery date or the literal text NULL. Comparing a Date with Nothing tests
            ' for the default Date value.
            If requestBatchData.PrepareMatrixBatchData.BatchData.BatchDeliveryDate = Nothing Then
                delDate = "NULL"
            Else
                delDate = FormatDateForMySQL(requestBatchData.PrepareMatrixBatchData.BatchData.BatchDeliveryDate)
            End If

            '3.3.1)-------------- Create New Prepare Document Detail For Each Product-----------------------------------------------
            rowCount = 0

            strIN = ""
            allSQLPrepareDocument = New StringBuilder
            For i = 0 To existingToInvIDList.Length - 1
                ' Summary rows for this to-inventory; an empty result means a new prepare document
                ' must be created.
                datarows = dtBatchDetail.Select("ToInvID = " & CStr(existingToInvIDList(i)))

                '3.3.1.1)-------------- Create Prepare and Its DocDetailList-------------------------------
                sumDocDetail = New DocumentInBatchDetail_Data
                ' The in-memory entry is built and added to the prepare batch before it is known
                ' whether it is new or reused; either branch below fills its DocumentID and shop.
                sumDocDetail.DocumentInventoryID = requestBatchData.PrepareMatrixBatchData.BatchData.BatchInventoryID
                sumDocDetail.DocumentToInventoryID = existingToInvIDList(i)
                ' The to-inventory name is copied from the first request document with the same
                ' to-inventory; with no match the name stays unset.
                For Each checkPrepareDoc In requestBatchData.RequestBatchData.DocumentInBatchList
                    If checkPrepareDoc.DocumentToInventoryID = existingToInvIDList(i) Then
                        sumDocDetail.DocumentToInventoryName = checkPrepareDoc.DocumentToInventoryName
                        Exit For
                    End If
                Next
                sumDocDetail.DocumentTypeID = requestBatchData.PrepareMatrixBatchData.BatchData.BatchType
                sumDocDetail.DocumentDate = requestBatchData.PrepareMatrixBatchData.BatchData.BatchDate
                requestBatchData.PrepareMatrixBatchData.BatchData.DocumentInBatchList.Add(sumDocDetail)

                If datarows.Length = 0 Then
                    '3.3.1.1.1)-------------- Generate SQL Is Found New Product-------------------------------
                    If rowCount = 0 Then
                        ' Only the first new document asks for a fresh document ID and number
                        ' inside the transaction; later ones in the same call take consecutive
                        ' values. Example: with three new products and first values ID 40 and
                        ' number 7, they get IDs 40, 41, 42 and numbers 7, 8, 9, and docIDs and
                        ' docNumbers end at 42 and 9 for the counter updates after the loop.
                        docIDs = GetNewDocumentID(clsVariable.DocDBUtil, clsVariable.DocConn, dbTrans, _
                                                            clsVariable.HeadOrBranch, requestBatchData.PrepareMatrixBatchData.BatchData.DocumentShopID)
                        docNumbers = InventorySQL.GetAndUpdateDocumentNumber(clsVariable.DocDBUtil, clsVariable.DocConn, dbTrans, _
                                                    requestBatchData.PrepareMatrixBatchData.BatchData.DocumentShopID, requestBatchData.PrepareMatrixBatchData.BatchData.BatchType, _
                                                    requestBatchData.PrepareMatrixBatchData.BatchData.BatchDate, 0, pointerDocumentID, addedCount)
                    Else
                        docIDs = docIDs + 1
                        docNumbers = docNumbers + 1
                    End If
                    sumDocDetail.DocumentID = docIDs
                    sumDocDetail.DocumentShopID = requestBatchData.PrepareMatrixBatchData.BatchData.DocumentShopID

                    sqlText = InventorySQL.StringForAddNewGroupOfDocument(sumDocDetail.DocumentID, sumDocDetail.DocumentShopID, _
                        sumDocDetail.DocumentInventoryID, sumDocDetail.DocumentToInventoryID, sumDocDetail.DocumentToInventoryID, _
                        sumDocDetail.DocumentTypeID, pointerDocumentID, addedCount, docNumbers, 1, stdDate, 0, 0, _
                        requestBatchData.PrepareMatrixBatchData.BatchData.DocumentBatchID, requestBatchData.PrepareMatrixBatchData.BatchData.DocumentShopID, _
                        requestBatchData.RequestBatchData.BatchNote, "", 0, 0, 0, delDate, 0, _
                        updateDate, clsVariable.DocCurrentStaffData.iStaffID)
                    ' Each generated value group is collected with a trailing ", " so all new
                    ' prepare documents are inserted in a single statement after the loop.
                    allSQLPrepareDocument.Append(sqlText & ", ")
                    rowCount = rowCount + 1
                Else
                    '3.3.1.1.2)---- Set To Link Saying This Prepare Document Was Added-------------------
                    sumDocDetail.DocumentID = CInt(datarows(0)("DocumentID"))
                    sumDocDetail.DocumentShopID = CInt(datarows(0)("ShopID"))
                    DocumentBatchSQL.SetPrepareDocumentWhenAddRequestToBatch(clsVariable.DocDBUtil, clsVariable.DocConn, dbTrans, sumDocDetail.DocumentID, sumDocDetail.DocumentShopID, _
                                                                        requestBatchData.PrepareMatrixBatchData.BatchData.DocumentBatchID, requestBatchData.PrepareMatrixBatchData.BatchData.DocumentShopID, _
                                                                        stdDate, requestBatchData.RequestBatchData.BatchNote, updateDate, clsVariable.DocCurrentStaffData.iStaffID)
                End If
            Next
            ' The counters are advanced only when at least one document was created; the last
            ' docNumbers and docIDs values are passed so later allocations continue after them.
            If rowCount <> 0 Then
                '3.3.1.1)-------------- Update Max DocumentID For Each Shop-----------------------------
                InventorySQL.UpdateNextDocumentNumberInMaxDocumentNumber(clsVariable.DocDBUtil, clsVariable.DocConn, dbTrans, _
                                                requestBatchData.PrepareMatrixBatchData.BatchData.DocumentShopID, requestBatchData.PrepareMatrixBatchData.BatchData.BatchType, requestBatchData.PrepareMatrixBatchData.BatchData.BatchDate, _
                                                docNumbers, 0)
                InventoryForInterface.UpdateNextMaxDocumentIDInMaxDocumentID(clsVariable.DocDBUtil, clsVariable.DocConn, dbTrans, _
                                                docIDs, requestBatchData.PrepareMatrixBatchData.BatchData.DocumentShopID, 0)
                'End of  Create add New Product generated SQLAddPrepareDocument ------------------------------------------------------------------
                sqlText = allSQLPrepareDocument.ToString
                ' Drops the final ", " before running the combined insert.
                sqlText = Mid(sqlText, 1, Len(sqlText) - 2)
                logText = "Add Prepare Document By Inventory Into Database"
                InventorySQL.AddGroupOfNewDocument(clsVariable.DocDBUtil, clsVariable.DocConn, dbTrans, sqlText)
            End If
        Catch ex As Exception
            resultText = ex.ToString
            Return False
        End Try
        resultText = ""
        Return True
    End Function
    ''' <summary>
    ''' Writes the requested material amounts into the prepare documents' detail rows. Request
    ''' documents not tied to a prepare document in memory go into a per-call temporary table, from
    ''' which the database sums material amounts per material, per large unit unless grouping to one
    ''' unit is on, and per product level. Materials new to the matrix are added to its material
    ''' list, and for each inventory with a prepare document the sums are added to existing detail
    ''' rows or inserted as new ones. Errors propagate as exceptions to the caller's transaction
    ''' handling.
    ''' </summary>
    Private Sub UpdatePrepareDocDetailFromAddRequestDocumentInBatch( _
                               ByVal clsVariable As ClassGlobalVariable, _
                               ByVal dbTrans As MySqlTransaction, _
                               ByVal addIndexRequestDocInBatch() As Integer, _
                               ByVal updateMilliSec As Integer, _
                               ByVal updateDate As String, _
                               ByRef requestBatchData As RequestAndPrepareBatch_Data)
        '------------- Save All Of Material Into Temp Table, Summary Material Request And Prepare---------------------
        Dim tmpTableName As String = CStr(clsVariable.DocCurrentStaffData.iStaffID) & "_" & CStr(updateMilliSec)
        Dim j As Integer
        Dim checkPrepareDoc As DocumentInBatchDetail_Data
        Dim found As Boolean
        Dim datarows() As DataRow
        Dim dtMaterialIDAndUnitIDFromDocumentInBatch, dtMaterialBatchNameDiplayUnit, dtUnitSummary As DataTable
        Dim i As Integer
        Dim inMatrixData As MaterialInBatchMatrix_Data
        Dim checkRequestDocument, docInBatch As DocumentInBatchDetail_Data
        Dim materialIDNotFoundWhenSearchDisplayUnit As String
        Dim allPrepareDocDetail As DocumentDetail_Data
        Dim addPrepareDetailSQLText As StringBuilder
        Dim prepareDetailSQLText As String
        ' The temporary table layout depends on whether materials are grouped into one unit, and
        ' the same flag goes to the summary and display-unit queries below so all of them agree.
        DocumentBatchSQL.CreateTableWhenAddRequestDocumentForRefreshPrepareBatch(clsVariable.DocDBUtil, clsVariable.DocConn, dbTrans, requestBatchData.RequestBatchData.BatchTransferProperty.GroupMaterialToOneUnitWhenCreatePrepareDocument, tmpTableName)
        For j = 0 To addIndexRequestDocInBatch.Length - 1
            checkRequestDocument = requestBatchData.RequestBatchData.DocumentInBatchList(addIndexRequestDocInBatch(j))
            ' A request document with DocumentRefID and DocumentShopID both 0 has no prepare
            ' reference and is always included. One with a reference is included only when no
            ' prepare document in memory has that ID and shop, so documents already tied to a
            ' known prepare document are left out of the sums.
            If checkRequestDocument.DocumentRefID = 0 And checkRequestDocument.DocumentShopID = 0 Then
                DocumentBatchSQL.InsertDataIntoAddRequestDocumentForRefreshPrepareBatch(clsVariable.DocDBUtil, clsVariable.DocConn, dbTrans, tmpTableName, _
                                                        checkRequestDocument.DocumentID, checkRequestDocument.DocumentShopID, checkRequestDocument.DocumentInventoryID)
            Else
                found = False
                For Each checkPrepareDoc In requestBatchData.PrepareMatrixBatchData.BatchData.DocumentInBatchList
                    If checkPrepareDoc.DocumentID = checkRequestDocument.DocumentRefID And _
                    checkPrepareDoc.DocumentShopID = checkRequestDocument.DocumentRefShopID Then
                        found = True
                        Exit For
                    End If
                Next
                If found = False Then
                    DocumentBatchSQL.InsertDataIntoAddRequestDocumentForRefreshPrepareBatch(clsVariable.DocDBUtil, clsVariable.DocConn, dbTrans, tmpTableName, _
                                                        checkRequestDocument.DocumentID, checkRequestDocument.DocumentShopID, checkRequestDocument.DocumentInventoryID)
                End If
            End If
        Next

        'Summary Material from Request And Current Prepare Document Detail--------------------------------------------
        dtMaterialBatchNameDiplayUnit = New DataTable
        ' The passed dtMaterialBatchNameDiplayUnit is read by the next loop as the list of
        ' materials to check against the matrix.
        dtUnitSummary = DocumentBatchSQL.SummaryMaterialWhenAddRequestDocumentForRefreshPrepareBatch( _
            clsVariable.DocDBUtil, clsVariable.DocConn, dbTrans, _
            requestBatchData.RequestBatchData.BatchTransferProperty.GroupMaterialToOneUnitWhenCreatePrepareDocument, tmpTableName, dtMaterialBatchNameDiplayUnit)
        ' When grouping to one unit, materials are checked by ID alone and an empty table is
        ' enough; otherwise the material and unit pairs already in the prepare batch are loaded
        ' for the pruning step below.
        If requestBatchData.RequestBatchData.BatchTransferProperty.GroupMaterialToOneUnitWhenCreatePrepareDocument = True Then
            dtMaterialIDAndUnitIDFromDocumentInBatch = New DataTable
        Else
            dtMaterialIDAndUnitIDFromDocumentInBatch = DocumentBatchSQL.GetCurrentMaterialAndUnitIDFromDocumentInBatch(clsVariable.DocDBUtil, _
                                                 clsVariable.DocConn, requestBatchData.PrepareMatrixBatchData.BatchData.DocumentBatchID, requestBatchData.PrepareMatrixBatchData.BatchData.DocumentShopID)
        End If

        ' Collects, as IN list text, the materials (or material and unit pairs when not grouping)
        ' that the prepare matrix does not list yet; only these need display-unit data.
        materialIDNotFoundWhenSearchDisplayUnit = ""
        'Add Material Because this batch transfer property mix unit in one record
        For i = 0 To dtMaterialBatchNameDiplayUnit.Rows.Count - 1
            If requestBatchData.RequestBatchData.BatchTransferProperty.GroupMaterialToOneUnitWhenCreatePrepareDocument = False Then
                If requestBatchData.PrepareMatrixBatchData.IsMaterialWithUnitDataExist(CInt(dtMaterialBatchNameDiplayUnit.Rows(i)("MaterialID")), CInt(dtMaterialBatchNameDiplayUnit.Rows(i)("UnitLargeID"))) = False Then
                    materialIDNotFoundWhenSearchDisplayUnit = materialIDNotFoundWhenSearchDisplayUnit & dtMaterialBatchNameDiplayUnit.Rows(i)("MaterialID") & ", "
                End If
            Else
                If requestBatchData.PrepareMatrixBatchData.IsMaterialDataExist(CInt(dtMaterialBatchNameDiplayUnit.Rows(i)("MaterialID"))) = False Then
                    materialIDNotFoundWhenSearchDisplayUnit = materialIDNotFoundWhenSearchDisplayUnit & dtMaterialBatchNameDiplayUnit.Rows(i)("MaterialID") & ", "
                End If
            End If
        Next

        ' i is reused to hold the document type for unit settings before it becomes a loop counter
        ' again. When nothing is missing the table is emptied, so no material is added to the
        ' matrix.
        If materialIDNotFoundWhenSearchDisplayUnit <> "" Then
            materialIDNotFoundWhenSearchDisplayUnit = Mid(materialIDNotFoundWhenSearchDisplayUnit, 1, Len(materialIDNotFoundWhenSearchDisplayUnit) - 2)
            i = DocumentModule.ReturnDocumentTypeForUnitSetting(requestBatchData.PrepareMatrixBatchData.BatchData.BatchForm, requestBatchData.PrepareMatrixBatchData.BatchData.BatchType)
            dtMaterialBatchNameDiplayUnit = DocumentBatchSQL.GetMaterialDisplayUnit(clsVariable.DocDBUtil, clsVariable.DocConn, dbTrans, materialIDNotFoundWhenSearchDisplayUnit, _
                                                                   i, requestBatchData.RequestBatchData.BatchTransferProperty.GroupMaterialToOneUnitWhenCreatePrepareDocument, True, tmpTableName)
        Else
            dtMaterialBatchNameDiplayUnit = New DataTable
        End If

        'Clear Material From dtUnitSummary.Rows(i) If it not supose to see in Prepare document------------------------
        If requestBatchData.RequestBatchData.BatchTransferProperty.GroupMaterialToOneUnitWhenCreatePrepareDocument = False Then
            ' Drops display rows whose material and large unit appear neither in the new sums nor
            ' in the prepare batch already. After RemoveAt the counter steps back so the row moved
            ' into position i is checked; the For upper bound was fixed when the loop began, so
            ' the guard exits once i passes the shrunken row count. Example: 4 rows with row 1
            ' dropped leave 3 rows, and the guard stops at i = 3.
            For i = 0 To dtMaterialBatchNameDiplayUnit.Rows.Count - 1
                If i >= dtMaterialBatchNameDiplayUnit.Rows.Count Then
                    Exit For
                End If
                datarows = dtUnitSummary.Select("MaterialID = " & dtMaterialBatchNameDiplayUnit.Rows(i)("MaterialID") & _
                                                " AND UnitLargeID = " & dtMaterialBatchNameDiplayUnit.Rows(i)("UnitLargeID"))
                If datarows.Length = 0 Then
                    datarows = dtMaterialIDAndUnitIDFromDocumentInBatch.Select("MaterialID = " & dtMaterialBatchNameDiplayUnit.Rows(i)("MaterialID") & _
                                                                        " AND " & _
                                                                        "UnitLargeID = " & dtMaterialBatchNameDiplayUnit.Rows(i)("UnitLargeID"))
                    If datarows.Length = 0 Then
                        dtMaterialBatchNameDiplayUnit.Rows.RemoveAt(i)
                        i = i - 1
                    End If
                End If
            Next
        End If

        'Add Material From dtUnitSummary For matrix Form And from Material for batch form-------------------------------------------------------------------------------
        For i = 0 To dtMaterialBatchNameDiplayUnit.Rows.Count - 1
            inMatrixData = MaterialInBatchMatrix_Data.NewMaterialBatchInMatrix( _
                            CInt(dtMaterialBatchNameDiplayUnit.Rows(i)("MaterialID")), _
                            CStr(dtMaterialBatchNameDiplayUnit.Rows(i)("MaterialCode")), _
                            CStr(dtMaterialBatchNameDiplayUnit.Rows(i)("MaterialName")), _
                            CInt(dtMaterialBatchNameDiplayUnit.Rows(i)("UnitSmallID")), _
                            CInt(dtMaterialBatchNameDiplayUnit.Rows(i)("UnitLargeID")), _
                            CStr(dtMaterialBatchNameDiplayUnit.Rows(i)("UnitSmallName")), _
                            CStr(dtMaterialBatchNameDiplayUnit.Rows(i)("UnitLargeName")), _
                            CDec(dtMaterialBatchNameDiplayUnit.Rows(i)("UnitSmallRatio")), _
                            CDec(dtMaterialBatchNameDiplayUnit.Rows(i)("UnitLargeRatio")), _
                            CInt(dtMaterialBatchNameDiplayUnit.Rows(i)("MaterialTaxType")))
            requestBatchData.PrepareMatrixBatchData.MaterialInMatrixList.Add(inMatrixData)
        Next

        '---Generate Prepare Document Detail SQL To Insert For Each Inventory--------------------------
        For Each inventoryInBatch As ListInventory_Data In requestBatchData.PrepareMatrixBatchData.InventoryListInBatch
            docInBatch = requestBatchData.PrepareMatrixBatchData.BatchData.GetDocumentInBatchListFromToInvID(inventoryInBatch.InventoryID)
            addPrepareDetailSQLText = New StringBuilder
            If docInBatch.DocumentID <> -1 Then
                'Prepare Document is found---------------------------------------------------------------
                docInBatch.SetMaxDocDetailID()

                '---Add Prepare Document Detail Data------------------------------------------------------------------------
                For Each inMatrix As MaterialInBatchMatrix_Data In requestBatchData.PrepareMatrixBatchData.MaterialInMatrixList
                    ' Summary rows are matched by material and by the prepare document's
                    ' to-inventory as product level, plus the large unit when materials are not
                    ' grouped. Only the first match is used.
                    If requestBatchData.RequestBatchData.BatchTransferProperty.GroupMaterialToOneUnitWhenCreatePrepareDocument = True Then
                        datarows = dtUnitSummary.Select("MaterialID = " & CStr(inMatrix.MaterialData.MaterialID) & _
                        " AND ProductLevelID = " & docInBatch.DocumentToInventoryID)
                    Else
                        datarows = dtUnitSummary.Select("MaterialID = " & CStr(inMatrix.MaterialData.MaterialID) & _
                        " AND  UnitLargeID = " & CStr(inMatrix.MaterialData.UnitLargeID) & _
                        " AND ProductLevelID = " & docInBatch.DocumentToInventoryID)
                    End If

                    found = False
                    ' Looks for an existing detail row for the same material, and the same unit
                    ' when not grouping. A match ends the search and counts as found even without
                    ' a summed amount, so no second row is added for that material.
                    For Each docDetail As DocumentDetail_Data In docInBatch.DocDetailList
                        Dim checkMaterial As Boolean = False
                        If requestBatchData.RequestBatchData.BatchTransferProperty.GroupMaterialToOneUnitWhenCreatePrepareDocument = True Then
                            If docDetail.MaterialID = inMatrix.MaterialData.MaterialID Then
                                checkMaterial = True
                            End If
                        Else
                            If docDetail.MaterialID = inMatrix.MaterialData.MaterialID And _
                           docDetail.UnitID = inMatrix.MaterialData.UnitLargeID Then
                                checkMaterial = True
                            End If
                        End If
                        If checkMaterial = True Then
                            If datarows.Length <> 0 Then
                                If IsDBNull(datarows(0)("MaterialSmallAmount")) = False Then
                                    ' The summed small amount is added to the stored one and
                                    ' Amount is recomputed as UnitLargeRatio × UnitSmallAmount /
                                    ' UnitSmallRatio, skipping the division when UnitSmallRatio is
                                    ' 0. Example: 12 stored plus 12 summed gives 24; with
                                    ' UnitLargeRatio 1 and UnitSmallRatio 12, Amount becomes 2.
                                    docDetail.UnitSmallAmount = CDec(docDetail.UnitSmallAmount + datarows(0)("MaterialSmallAmount"))
                                    docDetail.Amount = inMatrix.MaterialData.UnitLargeRatio * docDetail.UnitSmallAmount
                                    If inMatrix.MaterialData.UnitSmallRatio <> 0 Then
                                        docDetail.Amount = docDetail.Amount / inMatrix.MaterialData.UnitSmallRatio
                                    End If
                                    docDetail.UnitID = inMatrix.MaterialData.UnitLargeID
                                    docDetail.UnitSmallID = inMatrix.MaterialData.UnitSmallID
                                    docDetail.UnitName = inMatrix.MaterialData.UnitLargeName
                                    'update Prepare Data
                                    InventorySQL.UpdateDocumentDetail(clsVariable.DocDBUtil, clsVariable.DocConn, dbTrans, _
                                                            clsVariable.dtDocDetailField, docInBatch.DocumentID, docInBatch.DocumentShopID, docDetail.DocDetailID, _
                                                            docDetail.MaterialID, docDetail.Amount, 0, 0, 0, 0, 0, 0, _
                                                            inMatrix.MaterialData.MaterialTaxType, docDetail.UnitSmallID, docDetail.UnitID, docDetail.UnitName, docDetail.UnitSmallAmount, 0, docDetail.SupplierMaterialCode, _
                                                            docDetail.DeliveryCost, docDetail.DeliveryCost2, docDetail.ExtraValue1, docDetail.ExtraValue2, docDetail.ExtraValue3, docDetail.ExtraValue4, docDetail.ExtraValue5, docDetail.ExtraText1, docDetail.ExtraText2, docDetail.ExtraText3, docDetail.ExtraText4, docDetail.ExtraText5, False)
                                    'update Request Small Amount in DocDetail because in virtual prepare we not update request amount
                                    docDetail.RequestSmallAmount = CDec(docDetail.RequestSmallAmount + datarows(0)("MaterialSmallAmount"))
                                    ' RequestSmallAmount grows by the same summed amount as
                                    ' UnitSmallAmount and is written separately, keyed by the
                                    ' prepare batch form.
                                    InventorySQL.UpdateCompareSmallAmountInDocDetail(clsVariable.DocDBUtil, clsVariable.DocConn, dbTrans, _
                                                               docInBatch.DocumentID, docInBatch.DocumentShopID, docDetail.DocDetailID, _
                                                               requestBatchData.PrepareMatrixBatchData.BatchData.BatchForm, docDetail.RequestSmallAmount)
                                End If
                            End If
                            found = True
                            Exit For
                        End If
                    Next
                    If found = False Then
                        'Add Material
                        allPrepareDocDetail = New DocumentDetail_Data
                        ' A material with no detail row yet gets a new one; with no summary row or
                        ' a null sum its amounts start at 0, so the material still appears in the
                        ' prepare document.
                        allPrepareDocDetail.MaterialID = inMatrix.MaterialData.MaterialID
                        If datarows.Length <> 0 Then
                            If IsDBNull(datarows(0)("MaterialSmallAmount")) = False Then
                                allPrepareDocDetail.UnitSmallAmount = CDec(datarows(0)("MaterialSmallAmount"))
                            Else
                                allPrepareDocDetail.UnitSmallAmount = 0
                            End If
                        Else
                            allPrepareDocDetail.UnitSmallAmount = 0
                        End If

                        ' Same conversion as for existing rows; RequestSmallAmount starts equal to
                        ' UnitSmallAmount.
                        allPrepareDocDetail.Amount = inMatrix.MaterialData.UnitLargeRatio * allPrepareDocDetail.UnitSmallAmount
                        If inMatrix.MaterialData.UnitSmallRatio <> 0 Then
                            allPrepareDocDetail.Amount = allPrepareDocDetail.Amount / inMatrix.MaterialData.UnitSmallRatio
                        End If
                        allPrepareDocDetail.UnitID = inMatrix.MaterialData.UnitLargeID
                        allPrepareDocDetail.UnitSmallID = inMatrix.MaterialData.UnitSmallID
                        allPrepareDocDetail.UnitName = inMatrix.MaterialData.UnitLargeName
                        allPrepareDocDetail.RequestSmallAmount = allPrepareDocDetail.UnitSmallAmount
                        allPrepareDocDetail.MaterialVATType = inMatrix.MaterialData.MaterialTaxType

                        allPrepareDocDetail.DocumentID = docInBatch.DocumentID
                        allPrepareDocDetail.DocumentShopID = docInBatch.DocumentShopID
                        allPrepareDocDetail.DocDetailID = docInBatch.GetMaxDocDetailID

                        prepareDetailSQLText = InventorySQL.StringForAddNewDocumentDetail(clsVariable.dtDocDetailField, allPrepareDocDetail.DocumentID, allPrepareDocDetail.DocumentShopID, _
                                allPrepareDocDetail.DocDetailID, allPrepareDocDetail.MaterialID, allPrepareDocDetail.Amount, 0, 0, _
                                0, 0, 0, 0, allPrepareDocDetail.MaterialVATType, allPrepareDocDetail.UnitSmallID, allPrepareDocDetail.UnitID, allPrepareDocDetail.UnitName, _
                                allPrepareDocDetail.UnitSmallAmount, 0, allPrepareDocDetail.RequestSmallAmount, 0, 0, 0, 1, _
                                "", 0, 0, 0, 0, 0, 0, 0, "", "", "", "", "", 0, 0)
                        ' New rows are gathered per document and inserted together after the
                        ' material loop; each is also added to DocDetailList so the in-memory list
                        ' matches what is inserted.
                        addPrepareDetailSQLText.Append(prepareDetailSQLText & ", ")
                        docInBatch.DocDetailList.Add(allPrepareDocDetail)
                    End If
                Next 'For Each inMatrix As MaterialInBatchMatrix_Data
                prepareDetailSQLText = addPrepareDetailSQLText.ToString
                ' An empty builder means no new rows for this document, so no insert is run.
                If prepareDetailSQLText <> "" Then
                    prepareDetailSQLText = Mid(prepareDetailSQLText, 1, Len(prepareDetailSQLText) - 2)
                    InventorySQL.InsertGroupOfDocumentDetail(clsVariable.DocDBUtil, clsVariable.DocConn, dbTrans, clsVariable.dtDocDetailField, prepareDetailSQLText, False)
                End If
            End If
        Next

        ' The temporary table is dropped inside the same transaction; if an earlier step throws,
        ' this drop is not reached.
        DocumentBatchSQL.DropTableWhenAddRequestDocumentForRefreshPrepareBatch(clsVariable.DocDBUtil, clsVariable.DocConn, dbTrans, tmpTableName)
    End Sub


    ''' <summary>
    ''' Removes documents from the request batch first; the prepare batch is updated only when the
    ''' request batch's transfer property asks for material removal, and otherwise is left as it
    ''' was. docID and docShopID are parallel arrays, one entry per document.
    ''' </summary>
    Public Function RemoveDocumentDataFromBatch(ByVal clsVariable As ClassGlobalVariable, _
                                ByVal docID() As Integer, ByVal docShopID() As Integer, _
                               ByRef requestBatchData As RequestAndPrepareBatch_Data, ByRef resultText As String) As Boolean
        If DocumentBatchModule.RemoveDocumentDataFromBatch(clsVariable, docID, docShopID, requestBatchData.RequestBatchData, resultText) = False Then
            Return False
        End If
        'Remove Prepare Data up to Matrix
        If requestBatchData.RequestBatchData.BatchTransferProperty.RemoveMaterialInPrepareWhenRemoveDocumentFromBatch = True Then
            If UpdatePrepareBatchDataFromDeleteDocumentFromRequestBatch(clsVariable, docID, docShopID, _
                                                                        requestBatchData, resultText) = False Then
                Return False
            End If
        End If
        resultText = ""
        Return True
    End Function
    ''' <summary>
    ''' Builds the parallel ID and shop arrays from the removed entries, growing each by one slot
    ''' per item, so the same prepare update as the array overload is used.
    ''' </summary>
    Public Function RemoveDocumentDataFromBatch(ByVal clsVariable As ClassGlobalVariable, ByVal removeDocInBatchList As List(Of DocumentInBatchDetail_Data), _
                               ByRef requestBatchData As RequestAndPrepareBatch_Data, ByRef resultText As String) As Boolean
        If DocumentBatchModule.RemoveDocumentDataFromBatch(clsVariable, removeDocInBatchList, requestBatchData.RequestBatchData, resultText) = False Then
            Return False
        End If
        'Remove Prepare Data up to Matrix
        If requestBatchData.RequestBatchData.BatchTransferProperty.RemoveMaterialInPrepareWhenRemoveDocumentFromBatch = True Then
            Dim docID() As Integer = New Integer() {}
            Dim docShopID() As Integer = New Integer() {}
            For Each docInBatch As DocumentInBatchDetail_Data In removeDocInBatchList
                ReDim Preserve docID(docID.Length)
                ReDim Preserve docShopID(docShopID.Length)
                docID(docID.Length - 1) = docInBatch.DocumentID
                docShopID(docShopID.Length - 1) = docInBatch.DocumentShopID
            Next
            If UpdatePrepareBatchDataFromDeleteDocumentFromRequestBatch(clsVariable, docID, docShopID, _
                                                                        requestBatchData, resultText) = False Then
                Return False
            End If
        End If
        resultText = ""
        Return True
    End Function
    ''' <summary>
    ''' Works out what the removed request documents leave unused. Materials they contained that the
    ''' request batch's material list no longer has are collected for deletion; inventory IDs they
    ''' used that no remaining request document uses get their prepare documents reset and dropped
    ''' from memory. The two database changes run in separate serializable transactions, so the
    ''' first can commit while the second fails. The prepare batch is then reloaded in matrix form.
    ''' </summary>
    Private Function UpdatePrepareBatchDataFromDeleteDocumentFromRequestBatch(ByVal clsVariable As ClassGlobalVariable, _
                                removeRequestDocID() As Integer, removeRequestDocShopID() As Integer, _
                                ByRef requestBatchData As RequestAndPrepareBatch_Data, _
                                ByRef resultText As String) As Boolean
        'Remove Prepare Data########################################################################################
        Dim i, j As Integer
        Dim errorMsg As String
        'Check List of All MaterialID that will be removed from Request Document--------------------------------------
        errorMsg = "Get List Of Remove MaterialID From RemoveDocument From Batch"
        Dim dtRemoveInvID As New DataTable
        ' dtRemoveInvID is passed along and read below as the removed documents' inventory IDs.
        Dim dtRemoveMaterialID As DataTable = DocumentBatchSQL.GetListOfMaterialIDAndInvIDFromDocment(clsVariable.DocDBUtil, clsVariable.DocConn, removeRequestDocID, removeRequestDocShopID, _
                                                                                clsVariable.DocCurrentStaffData.iStaffID, True, False, dtRemoveInvID)

        'Find all MaterialID that do not in Request Document Batch from Current Batch Detail Form -----------------------------------
        errorMsg = "Get List Of MaterialID From Request Batch"
        Dim dtMaterialID As DataTable = DocumentBatchSQL.GetListOfMaterialIDFromDocumentInBatch(clsVariable.DocDBUtil, clsVariable.DocConn, _
                                                                               requestBatchData.RequestBatchData.DocumentBatchID, requestBatchData.RequestBatchData.DocumentShopID, requestBatchData.RequestBatchData.BatchType)
        errorMsg = "Get List of Material that will not be in Current Request Batch"

        'Check if this MaterilID not in this batch then collect into allRemoveMaterialID for use when remove Material from Prepare Document-------------
        Dim datarows() As DataRow
        Dim allRemoveMaterialID As String = ""
        ' A removed material is kept for deletion only when the request batch's own material list
        ' has no row for it. Example: removed materials 3 and 8 with 8 still used elsewhere give
        ' allRemoveMaterialID "3, ".
        For j = 0 To dtRemoveMaterialID.Rows.Count - 1
            datarows = dtMaterialID.Select("MaterialID = " & dtRemoveMaterialID.Rows(j)("MaterialID"))
            If datarows.Length = 0 Then
                allRemoveMaterialID = allRemoveMaterialID & dtRemoveMaterialID.Rows(j)("MaterialID") & ", "
            End If
        Next

        'Check if this invID not in this Request Document Batch then add into allRemoveInvID that will be reset status-------------------
        errorMsg = "Get List of Inventory that will not be in Current Transfer Batch"
        Dim allRemoveInvID() As Integer = New Integer() {}
        Dim checkRequestDoc As DocumentInBatchDetail_Data
        Dim found As Boolean
        ' An inventory ID is scheduled for reset only when no request document left in
        ' requestBatchData uses it as DocumentInventoryID.
        For j = 0 To dtRemoveInvID.Rows.Count - 1
            found = False
            For Each checkRequestDoc In requestBatchData.RequestBatchData.DocumentInBatchList
                If checkRequestDoc.DocumentInventoryID = dtRemoveInvID.Rows(j)("InvID") Then
                    found = True
                    Exit For
                End If
            Next
            If found = False Then
                ReDim Preserve allRemoveInvID(allRemoveInvID.Length)
                allRemoveInvID(allRemoveInvID.Length - 1) = CInt(dtRemoveInvID.Rows(j)("InvID"))
            End If
        Next

        Dim dbTrans As MySqlTransaction
        Dim errorNumber As String
        Dim nowMillisec As Date
        Dim updateDateTime As String
        'check Remove Inventory if Found then Process----------------------------------------------------
        If allRemoveInvID.Length > 0 Then
            nowMillisec = GetServerCurrentDateTime(clsVariable.DocDBUtil, clsVariable.DocConn)
            updateDateTime = FormatDateTimeForMySQL(nowMillisec)
            dbTrans = clsVariable.DocConn.BeginTransaction(IsolationLevel.Serializable)
            Try
                'Confirm if Any Prepare Document In Batch Found then Reset Prepare Document Status to 0
                'and Unmatch All Request Document Table for this Prepare Document
                'After unmatch and reset then this Prepare can Next Time be Matched again--------------------------------------------------------------
                errorMsg = "Reset Prepare Document Status And Clear All its DocDetail."
                For i = 0 To allRemoveInvID.Length - 1
                    ' Resets the prepare document whose to-inventory is the removed inventory and
                    ' removes it from the in-memory list. Exit For right after Remove is needed
                    ' because continuing a For Each over a List after changing it throws; only the
                    ' first matching document is handled, and the inventory list loop follows the
                    ' same pattern.
                    For Each docInBatch As DocumentInBatchDetail_Data In requestBatchData.PrepareMatrixBatchData.BatchData.DocumentInBatchList
                        If docInBatch.DocumentToInventoryID = allRemoveInvID(i) Then
                            DocumentBatchSQL.ResetPrepareDocumentWhenRemoveRequestFromBatch(clsVariable.DocDBUtil, clsVariable.DocConn, dbTrans, _
                                                docInBatch.DocumentID, docInBatch.DocumentShopID, updateDateTime, clsVariable.DocCurrentStaffData.iStaffID)
                            'Remove docInBatch from Memory when change Prepare case to Confirmed case that will not be matched anymore.
                            requestBatchData.PrepareMatrixBatchData.BatchData.DocumentInBatchList.Remove(docInBatch)
                            Exit For
                        End If
                    Next

                    'Delete Inventory From this Prepare----------------------------------------------------------------
                    For Each inv As ListInventory_Data In requestBatchData.PrepareMatrixBatchData.InventoryListInBatch
                        If inv.InventoryID = allRemoveInvID(i) Then
                            requestBatchData.PrepareMatrixBatchData.InventoryListInBatch.Remove(inv)
                            Exit For
                        End If
                    Next
                Next
                dbTrans.Commit()
            Catch ex As Exception
                resultText = errorMsg & ex.ToString
                dbTrans.Rollback()
                errorNumber = "Error When Check Remove Prepare Document When Remove Request Document In Reqeust Batch : DocumentBatchID = " & CStr(requestBatchData.RequestBatchData.DocumentBatchID) & _
                                ", ShopID = " & CStr(requestBatchData.RequestBatchData.DocumentShopID) & vbLf & _
                                ex.ToString
                POSDBSQLFront.POSUtilSQL.InsertErrorDetail(clsVariable.DocDBUtil, clsVariable.DocConn, errorNumber)
                Return False
            End Try
        End If


        ' Runs as its own transaction after the inventory resets, deleting the collected materials
        ' from each prepare document still in the in-memory batch list; documents removed from the
        ' list above are not visited.
        If allRemoveMaterialID <> "" Then
            allRemoveMaterialID = Mid(allRemoveMaterialID, 1, Len(allRemoveMaterialID) - 2)
            dbTrans = clsVariable.DocConn.BeginTransaction(IsolationLevel.Serializable)
            Try
                errorMsg = "Remove Material From All Prepare Document In Batch"
                For Each docInBatch As DocumentInBatchDetail_Data In requestBatchData.PrepareMatrixBatchData.BatchData.DocumentInBatchList
                    InventorySQL.DeleteDocumentDetailFromMaterial(clsVariable.DocDBUtil, clsVariable.DocConn, dbTrans, _
                                                     docInBatch.DocumentID, docInBatch.DocumentShopID, allRemoveMaterialID, False)
                Next
                dbTrans.Commit()
            Catch ex As Exception
                resultText = errorMsg & ex.ToString
                dbTrans.Rollback()
                errorNumber = "Error When Remove Material From Prepare Document When Remove Request Document In Reqeust Batch : DocumentBatchID = " & CStr(requestBatchData.RequestBatchData.DocumentBatchID) & _
                                ", ShopID = " & CStr(requestBatchData.RequestBatchData.DocumentShopID) & vbLf & _
                                ex.ToString
                POSDBSQLFront.POSUtilSQL.InsertErrorDetail(clsVariable.DocDBUtil, clsVariable.DocConn, errorNumber)
                Return False
            End Try
        End If


        ' ------------End of Delete Material------------------------------------------------------------------------------------------------------------------
        Return LoadDocumentBatchDetailMatrixForm(clsVariable, requestBatchData.PrepareMatrixBatchData.BatchData.DocumentBatchID, requestBatchData.PrepareMatrixBatchData.BatchData.DocumentShopID, 0, 0, requestBatchData.PrepareMatrixBatchData, resultText)
    End Function

End Module
