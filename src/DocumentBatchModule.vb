Imports MySql.Data.MySqlClient
Imports pRoMiSeUtil.pRoMiSeUtil
Imports POSDBSQLFront.POSUtilSQL
''' <summary>
''' Document batches: a batch (DocumentBatch row) gathers documents (Document.DocumentBatchID /
''' DocumentBatchShopID). Batch status 0 = new (not saved), 1 = saved/working, 2 = approved,
''' 99 = cancelled. A request batch gathers approved request documents of other inventories; it is
''' approved and converted into a prepare batch (one prepare document per requesting inventory,
''' shown as a matrix of materials against inventories), which is approved in turn.
''' </summary>
Module DocumentBatchModule

#Region "Batch number"
    ''' <summary>
    ''' The batch number as text: the batch type ID and "-" are the header of GetDocumentHeader, so
    ''' batch 3 of May 2024 of type 17 reads like a document number with header "17-".
    ''' </summary>
    Friend Function GetBatchDocumentHeader(ByVal batchType As Integer, ByVal batchYear As Integer, ByVal batchMonth As Integer, _
                                           ByVal batchNumber As Integer, ByVal yearType As Integer) As String
        Return pRoMiSeUtil.pRoMiSeUtil.GetDocumentHeader(CStr(batchType) & "-", batchYear, batchMonth, CStr(batchNumber), yearType)
    End Function

    ''' <summary>
    ''' Same number with the year setting of clsVariable. The values usually come straight from a
    ''' DocumentBatch row: a batch not numbered yet (null year or number) gives "".
    ''' </summary>
    Friend Function GetBatchDocumentHeader(ByVal clsVariable As ClassGlobalVariable, ByVal batchType As Object, ByVal batchYear As Object, _
                                           ByVal batchMonth As Object, ByVal batchNumber As Object) As String
        If IsDBNull(batchYear) Or IsDBNull(batchMonth) Or IsDBNull(batchNumber) Then
            Return ""
        End If
        Return GetBatchDocumentHeader(CInt(batchType), CInt(batchYear), CInt(batchMonth), CInt(batchNumber), clsVariable.DocYearSettingType)
    End Function
#End Region

#Region "Create, load and search"
    ''' <summary>
    ''' Creates a new batch (status 0, dated today on the server, no due date) for inventory invID:
    ''' the batch ID comes from the shop's batch counter (MaxDocumentID, IsDocumentOrBatch = 1). A
    ''' batch made from another batch keeps it as BatchRefID and gets a DocumentBatchLink to it. The
    ''' current staff holds the new batch.
    ''' </summary>
    Friend Function CreateNewDocumentBatch(ByVal clsVariable As ClassGlobalVariable, ByVal batchTypeID As Integer, ByVal invID As Integer, _
                                           ByVal referFromBatchID As Integer, ByVal referFromBatchShopID As Integer, ByVal batchNote As String, _
                                           ByRef docBatchData As DocumentBatch_Data, ByRef resultText As String) As Boolean
        ' The check runs before a transaction or server time is fetched, so a missing inventory
        ' fails with nothing opened and nothing written.
        If invID <= 0 Then
            resultText = "Create Document Batch : no inventory."
            Return False
        End If
        Dim staffID As Integer = clsVariable.DocCurrentStaffData.iStaffID
        ' The batch date and the insert time come from the database server clock, so every
        ' terminal stamps batches on the same clock. The date part becomes BatchDate and the full
        ' value becomes the insert time.
        Dim nowDateTime As Date = GetServerCurrentDateTime(clsVariable.DocDBUtil, clsVariable.DocConn)
        Dim newBatchID As Integer
        ' The serializable transaction covers taking the next batch ID from the counter and
        ' inserting the row. If the insert throws, the counter step is rolled back with it.
        Dim dbTrans As MySqlTransaction = clsVariable.DocConn.BeginTransaction(IsolationLevel.Serializable)
        Try
            ' The final argument 1 selects the batch counter of the shop rather than the document
            ' counter. The new ID is unique only together with invID, the shop ID of the batch.
            newBatchID = InventoryForInterface.GetNewDocumentIDFromMaxDocumentID(clsVariable.DocDBUtil, clsVariable.DocConn, dbTrans, invID, clsVariable.HeadOrBranch, 1)
            ' invID goes in twice, as the shop of the row and as the batch inventory. The due date
            ' is sent as the text "NULL", so the column stays empty until a save sets one. The
            ' number is "", because numbering happens on the first save.
            DocumentBatchSQL.CreateNewDocumentBatch(clsVariable.DocDBUtil, clsVariable.DocConn, dbTrans, newBatchID, invID, batchTypeID, invID, 0, _
                                                    FormatDateForMySQL(nowDateTime.Date), "NULL", "", batchNote, referFromBatchID, referFromBatchShopID, _
                                                    FormatDateTimeForMySQL(nowDateTime), staffID)
            dbTrans.Commit()
        Catch ex As Exception
            ' resultText carries the full exception text. The caller gets False and no batch
            ' object.
            resultText = ex.ToString
            dbTrans.Rollback()
            Return False
        End Try
        ' From here on the batch row is already committed. A failure in this block still returns
        ' False, but it does not remove the row, which stays at status 0.
        Try
            ' A reference ID of 0 means the batch was made from nothing, so no link row is
            ' written. The source batch's own type is read from the database, so the link records
            ' both types.
            If referFromBatchID <> 0 Then
                DocumentBatchSQL.InsertDocumentBatchLink(clsVariable.DocDBUtil, clsVariable.DocConn, newBatchID, invID, batchTypeID, referFromBatchID, referFromBatchShopID, _
                                                         DocumentBatchSQL.GetDocumentBatchType(clsVariable.DocDBUtil, clsVariable.DocConn, referFromBatchID, referFromBatchShopID))
            End If
            ' 0 is passed as the current holder because a batch just created has none, so the
            ' current staff takes it.
            DocumentUtil.CheckStaffCanAccessDocumentBatch(clsVariable, 0, staffID, newBatchID, invID)

            ' A fresh object is built rather than reusing the ByRef argument. It is cleared before
            ' the type is set, so no values from a default state carry over.
            docBatchData = New DocumentBatch_Data
            docBatchData.ClearAllDocumentBatchData()
            ' SetBatchTypeAndProperty must run first: it fills BatchForm and BatchType, and
            ' SetPrepareBatchTransferProperty reads both to decide whether to replace the transfer
            ' group.
            docBatchData.SetBatchTypeAndProperty(clsVariable.DocDBUtil, clsVariable.DocConn, clsVariable.ProgramPropertyList, batchTypeID)
            SetPrepareBatchTransferProperty(clsVariable, docBatchData)
            docBatchData.DocumentBatchID = newBatchID
            docBatchData.DocumentShopID = invID
            docBatchData.BatchInventoryID = invID
            ' These fields mirror what was inserted above, so the caller can work with the batch
            ' without reading it back.
            docBatchData.BatchStatus = 0
            docBatchData.BatchDate = nowDateTime.Date
            docBatchData.BatchDeliveryDate = Nothing
            docBatchData.BatchNumber = ""
            docBatchData.BatchNote = batchNote
            docBatchData.DocumentBatchRefID = referFromBatchID
            docBatchData.DocumentBatchRefShopID = referFromBatchShopID
            docBatchData.InsertBatchStaffID = staffID
            docBatchData.InsertBatchDate = nowDateTime
            ' thisBatchInTemp True goes with status 0. SetBatchDataFromRow derives it the same way
            ' when the batch is loaded again.
            docBatchData.thisBatchInTemp = True
        Catch ex As Exception
            resultText = ex.ToString
            Return False
        End Try
        ' An empty resultText with True is the success rule that every Function in the module
        ' follows.
        resultText = ""
        Return True
    End Function

    ''' <summary>
    ''' Fills docBatchData from the batch row; with isListDocumentInBatch the documents of the batch,
    ''' and with isListDocDetail also their lines. A working batch (status 0 or 1) is taken by the
    ''' current staff; the old batch, when given, is released after the load.
    ''' </summary>
    Friend Function LoadDocumentBatchDetail(ByVal clsVariable As ClassGlobalVariable, ByVal docBatchID As Integer, ByVal docBatchShopID As Integer, _
                                            ByVal oldDocBatchID As Integer, ByVal oldDocBatchShopID As Integer, _
                                            ByVal isListDocumentInBatch As Boolean, ByVal isListDocDetail As Boolean, _
                                            ByRef docBatchData As DocumentBatch_Data, ByRef resultText As String) As Boolean
        Try
            ' One query by batch ID and shop ID. The language ID selects the text of the type name
            ' read later by SetBatchDataFromRow.
            Dim dtBatch As DataTable = DocumentBatchSQL.GetDocumentBatch(clsVariable.DocDBUtil, clsVariable.DocConn, docBatchID, docBatchShopID, clsVariable.DocLangID)
            ' docBatchData is replaced even when the batch is not found. In that case its IDs are
            ' -1, so callers that look at the ID rather than the return value can still tell.
            docBatchData = New DocumentBatch_Data
            docBatchData.ClearAllDocumentBatchData()
            If dtBatch.Rows.Count = 0 Then
                docBatchData.DocumentBatchID = -1
                docBatchData.DocumentShopID = -1
                resultText = "Document batch is not found : DocumentBatchID = " & docBatchID & ", ShopID = " & docBatchShopID
                Return False
            End If
            Dim drBatch As DataRow = dtBatch.Rows(0)
            ' All header fields, the reference batch number and the transfer group are set from
            ' the row before any documents are listed.
            SetBatchDataFromRow(clsVariable, drBatch, docBatchData)
            ' Only a new or saved batch is taken by the current staff. Approved and cancelled
            ' batches are read without touching the access holder. The holder read from the row is
            ' passed along so the check can compare it with the current staff.
            If docBatchData.BatchStatus = 0 Or docBatchData.BatchStatus = 1 Then
                DocumentUtil.CheckStaffCanAccessDocumentBatch(clsVariable, CInt(CompareDocumentModule.ValueOrZero(drBatch, "CurrentAccessStaff")), _
                                                              clsVariable.DocCurrentStaffData.iStaffID, docBatchID, docBatchShopID)
            End If
            ' A failure while listing returns before the old batch is released, so the batch held
            ' before stays held.
            If isListDocumentInBatch = True Then
                If ListDocumentInBatch(clsVariable, isListDocDetail, docBatchData, resultText) = False Then
                    Return False
                End If
            End If
            ' The old batch is released only when both its IDs are positive and it is a different
            ' batch. For example, old (4,2) and new (5,2) releases 4; old (5,2) and new (5,2)
            ' keeps the hold just taken. Callers pass 0 or -1 to skip the release.
            If oldDocBatchID > 0 And oldDocBatchShopID > 0 And Not (oldDocBatchID = docBatchID And oldDocBatchShopID = docBatchShopID) Then
                DocumentUtil.ReleaseCurrentAccessStaffForDocumentBatch(clsVariable, oldDocBatchID, oldDocBatchShopID)
            End If
        Catch ex As Exception
            resultText = ex.ToString
            Return False
        End Try
        resultText = ""
        Return True
    End Function

    ''' <summary>
    ''' Loads the batch with its documents and lines, then the matrix: one inventory per destination
    ''' (ToInvID) of the documents, one row per material (per material and unit unless the transfer
    ''' group puts a material in one unit) with its small and display amount per inventory, and the
    ''' current stock of the batch inventory when the group asks for it.
    ''' </summary>
    Friend Function LoadDocumentBatchDetailMatrixForm(ByVal clsVariable As ClassGlobalVariable, ByVal docBatchID As Integer, ByVal docBatchShopID As Integer, _
                                                      ByVal oldDocBatchID As Integer, ByVal oldDocBatchShopID As Integer, _
                                                      ByRef docBatchDataMatrixForm As DocumentBatchMatrixForm_Data, ByRef resultText As String) As Boolean
        Dim batchData As New DocumentBatch_Data
        ' Both flags are True because the matrix is built from the document lines. A load failure
        ' passes its own resultText through unchanged.
        If LoadDocumentBatchDetail(clsVariable, docBatchID, docBatchShopID, oldDocBatchID, oldDocBatchShopID, True, True, batchData, resultText) = False Then
            Return False
        End If
        Try
            ' The matrix is built in a new object and handed to the ByRef argument only on
            ' success. If building throws, the caller keeps its previous matrix.
            Dim matrixData As New DocumentBatchMatrixForm_Data
            matrixData.BatchData = batchData
            SetMatrixFromDocumentInBatch(clsVariable, matrixData)
            docBatchDataMatrixForm = matrixData
        Catch ex As Exception
            resultText = ex.ToString
            Return False
        End Try
        resultText = ""
        Return True
    End Function

    ''' <summary>
    ''' The working (status 0) batch of this type made by staffID. Not finding one is a success with
    ''' foundDocumentBatch False and a batch whose ID and status are -1.
    ''' </summary>
    Friend Function SearchWorkingBatchForThisStaff(ByVal clsVariable As ClassGlobalVariable, ByVal staffID As Integer, ByVal batchTypeID As Integer, _
                                                   ByRef foundDocumentBatch As Boolean, ByRef docBatchData As DocumentBatch_Data, ByRef resultText As String) As Boolean
        ' The search is passed as a lambda, so the query runs inside the Try of
        ' LoadFoundWorkingBatch and its errors come back as resultText. Nothing is passed for the
        ' matrix, so anything the helper writes there is dropped.
        Return LoadFoundWorkingBatch(clsVariable, Function() DocumentBatchSQL.SearchTempDocumentBatchForThisStaff(clsVariable.DocDBUtil, clsVariable.DocConn, batchTypeID, staffID), _
                                     False, foundDocumentBatch, docBatchData, Nothing, resultText)
    End Function

    ''' <summary>
    ''' The saved (status 1) batch of this type and inventory due on dueDate.
    ''' </summary>
    Friend Function SearchWorkingDocumentBatchFromDueDate(ByVal clsVariable As ClassGlobalVariable, ByVal dueDate As Date, ByVal batchTypeID As Integer, ByVal batchInvID As Integer, _
                                                          ByRef foundDocumentBatch As Boolean, ByRef docBatchData As DocumentBatch_Data, ByRef resultText As String) As Boolean
        ' Only the date part of dueDate is sent, since FormatDateForMySQL formats a date. The
        ' search is for saved batches of one type and inventory.
        Return LoadFoundWorkingBatch(clsVariable, Function() DocumentBatchSQL.SearchWorkingDocumentBatchForDueDate(clsVariable.DocDBUtil, clsVariable.DocConn, batchTypeID, batchInvID, FormatDateForMySQL(dueDate)), _
                                     False, foundDocumentBatch, docBatchData, Nothing, resultText)
    End Function

    ''' <summary>
    ''' Matrix version of the staff search. It runs the same query, but the found batch is loaded
    ''' with lines and a matrix. A literal Nothing takes the plain batch argument, so the helper's
    ''' write to it goes nowhere.
    ''' </summary>
    Friend Function SearchWorkingBatchForThisStaffMatrixForm(ByVal clsVariable As ClassGlobalVariable, ByVal staffID As Integer, ByVal batchTypeID As Integer, _
                                                             ByRef foundDocumentBatch As Boolean, ByRef docBatchDataMatrixForm As DocumentBatchMatrixForm_Data, ByRef resultText As String) As Boolean
        Return LoadFoundWorkingBatch(clsVariable, Function() DocumentBatchSQL.SearchTempDocumentBatchForThisStaff(clsVariable.DocDBUtil, clsVariable.DocConn, batchTypeID, staffID), _
                                     True, foundDocumentBatch, Nothing, docBatchDataMatrixForm, resultText)
    End Function

    ''' <summary>
    ''' Matrix version of the due-date search. Same query as SearchWorkingDocumentBatchFromDueDate,
    ''' with the result built as a matrix.
    ''' </summary>
    Friend Function SearchWorkingDocumentBatchMatrixFormFromDueDate(ByVal clsVariable As ClassGlobalVariable, ByVal dueDate As Date, ByVal batchTypeID As Integer, ByVal batchInvID As Integer, _
                                                                    ByRef foundDocumentBatch As Boolean, ByRef docBatchDataMatrixForm As DocumentBatchMatrixForm_Data, ByRef resultText As String) As Boolean
        Return LoadFoundWorkingBatch(clsVariable, Function() DocumentBatchSQL.SearchWorkingDocumentBatchForDueDate(clsVariable.DocDBUtil, clsVariable.DocConn, batchTypeID, batchInvID, FormatDateForMySQL(dueDate)), _
                                     True, foundDocumentBatch, Nothing, docBatchDataMatrixForm, resultText)
    End Function

    ''' <summary>
    ''' Batches of the types in searchBatchType (comma list) and statuses in batchStatus ("" = all)
    ''' of the inventories in searchInvID, by batch date or, with isSearchByDeliveryDate, by due
    ''' date. isAlreadyRefer -1 ignores references; 0 keeps only batches no batch of
    ''' referToBatchType refers to yet, 1 only those already referred. isDisplayRefNumber adds the
    ''' number and status of the batch each one was made from.
    ''' </summary>
    Friend Function SearchDocumentBatch(ByVal clsVariable As ClassGlobalVariable, ByVal searchBatchType As String, ByVal batchStatus As String, _
                                        ByVal startDate As Date, ByVal endDate As Date, ByVal searchInvID As String, _
                                        ByVal isAlreadyRefer As Integer, ByVal referToBatchType As Integer, ByVal isDisplayRefNumber As Boolean, _
                                        ByVal isSearchByDeliveryDate As Boolean, ByVal includeNoDeliveryDate As Boolean) As List(Of SearchDocumentBatchResult_Data)
        ' The result list is always returned, and it is empty when the search finds no rows.
        Dim resultList As New List(Of SearchDocumentBatchResult_Data)
        Dim sStartDate, sEndDate As String
        ' A Date left at Nothing (its default value) is sent as "", which the SQL layer receives
        ' as no bound. The same holds for endDate below.
        If startDate = Nothing Then
            sStartDate = ""
        Else
            sStartDate = FormatDateForMySQL(startDate)
        End If
        If endDate = Nothing Then
            sEndDate = ""
        Else
            sEndDate = FormatDateForMySQL(endDate)
        End If
        ' The search supplies the type names in this table. It is read per row with Select, so the
        ' type names are fetched together with the search rather than in one query per row.
        Dim dtBatchTypeName As New DataTable
        Dim dtBatch As DataTable = DocumentBatchSQL.SearchDocumentBatch(clsVariable.DocDBUtil, clsVariable.DocConn, sStartDate, sEndDate, searchBatchType, batchStatus, _
                                                                        searchInvID, isAlreadyRefer, referToBatchType, isDisplayRefNumber, _
                                                                        isSearchByDeliveryDate, includeNoDeliveryDate, clsVariable.DocLangID, dtBatchTypeName)
        Dim typeRows() As DataRow
        Dim batchTypeName As String
        Dim batchNumber, batchRefNumber As String
        For Each dr As DataRow In dtBatch.Rows
            ' The lookup is by BatchTypeID. A type with no name row gives an empty name rather
            ' than an error.
            typeRows = dtBatchTypeName.Select("DocumentTypeID = " & CInt(dr("BatchTypeID")))
            If typeRows.Length = 0 Then
                batchTypeName = ""
            Else
                batchTypeName = CompareDocumentModule.TextOrEmpty(typeRows(0), "DocumentTypeName")
            End If
            ' A batch still at status 0 has no year, month or number yet, so its number is left
            ' blank instead of being formatted.
            If CInt(dr("BatchStatus")) = 0 Then
                batchNumber = ""
            Else
                batchNumber = GetBatchDocumentHeader(clsVariable, dr("BatchTypeID"), dr("BatchYear"), dr("BatchMonth"), dr("BatchNumber"))
            End If
            batchRefNumber = ""
            ' The reference columns exist only when the query returned them, which the
            ' isDisplayRefNumber argument controls. Checking the column first keeps a search
            ' without them from reading a missing column.
            If dtBatch.Columns.Contains("BatchRefNumber") Then
                ' A null BatchRefTypeID means the batch was made from no other batch, and its
                ' reference number stays "".
                If IsDBNull(dr("BatchRefTypeID")) = False Then
                    batchRefNumber = GetBatchDocumentHeader(clsVariable, dr("BatchRefTypeID"), dr("BatchRefYear"), dr("BatchRefMonth"), dr("BatchRefNumber"))
                End If
            End If
            ' The reference, status and process columns are read through ValueOrZero, so rows
            ' without a source batch give 0 for them. The dates go through DateOrNothing.
            resultList.Add(SearchDocumentBatchResult_Data.NewSearchDocumentBatchResult(CInt(dr("DocumentBatchID")), CInt(dr("ShopID")), CInt(dr("BatchStatus")), _
                                CInt(CompareDocumentModule.ValueOrZero(dr, "BatchRefID")), CInt(CompareDocumentModule.ValueOrZero(dr, "BatchRefShopID")), _
                                CInt(CompareDocumentModule.ValueOrZero(dr, "BatchRefStatus")), CInt(CompareDocumentModule.ValueOrZero(dr, "AlreadyProcess")), _
                                CInt(dr("BatchTypeID")), batchTypeName, DateOrNothing(dr, "BatchDate"), DateOrNothing(dr, "BatchDueDate"), batchNumber, batchRefNumber, _
                                CInt(dr("BatchInvID")), CompareDocumentModule.TextOrEmpty(dr, "InventoryName"), _
                                CompareDocumentModule.TextOrEmpty(dr, "BatchName"), CompareDocumentModule.TextOrEmpty(dr, "BatchNote")))
        Next
        Return resultList
    End Function

    ''' <summary>
    ''' Approved request documents of the types in searchFromRequestDocumentType, requested from
    ''' the inventories in toInvID and not in any batch, by document date or by delivery date (the
    ''' end day included).
    ''' </summary>
    Friend Function SearchRequestDocumentForAddToBatch(ByVal clsVariable As ClassGlobalVariable, ByVal searchFromRequestDocumentType As String, _
                                                       ByVal startDate As Date, ByVal endDate As Date, ByVal toInvID As String, _
                                                       ByVal isForDeliveryDate As Boolean, ByVal isIncludeNoDeliveryDate As Boolean) As List(Of SearchDocumentResult_Data)
        Dim sStartDate, sEndDate As String
        If startDate = Nothing Then
            ' As in SearchDocumentBatch, a Date left at Nothing becomes "", meaning no lower
            ' bound.
            sStartDate = ""
        Else
            sStartDate = FormatDateForMySQL(startDate)
        End If
        If endDate = Nothing Then
            sEndDate = ""
        ElseIf isForDeliveryDate = True Then
            ' The delivery date filter takes DueDate < end, so the end day is sent one day later.
            sEndDate = FormatDateForMySQL(endDate.AddDays(1))
        Else
            ' When searching by document date, the end date goes through unchanged.
            sEndDate = FormatDateForMySQL(endDate)
        End If
        ' The document form used for the whole search comes from the type that FirstTypeID takes
        ' from the comma list. Every type in the list is searched with that one form.
        Dim firstDocType As Integer = TransferDocumentFromBatchModule.FirstTypeID(searchFromRequestDocumentType)
        Dim docForm As Document_Data.DocumentFormType = Document_Data.GetDocumentFrom(clsVariable.DocDBUtil, clsVariable.DocConn, firstDocType, New DocumentTypeProperty_Data)
        ' Only documents at Document_Data.DOCUMENTSTATUS_APPROVE are asked for. toInvID goes in as
        ' the inventory list the requests were made to.
        Dim dtSearch As DataTable = InventorySQL.SearchTransferOrRequestDocument(clsVariable.DocDBUtil, clsVariable.DocConn, docForm, searchFromRequestDocumentType, _
                                                                                 sStartDate, sEndDate, Document_Data.DOCUMENTSTATUS_APPROVE, "", toInvID, clsVariable.DocLangID, _
                                                                                 isForDeliveryDate, isIncludeNoDeliveryDate, True, "", 0, 0)
        ' Turning the rows into result objects is left to DocumentModule, the same conversion used
        ' by the document search.
        Return DocumentModule.InsertTransferOrRequestSearchResultIntoList(clsVariable, dtSearch)
    End Function

    ''' <summary>
    ''' Inventories that have no request document of searchForDocType to requestToInvID in the batch
    ''' yet (the requested inventory itself left out); with requestSettingID other than 0 only the
    ''' inventories of that request setting.
    ''' </summary>
    Friend Function SearchInventoryNotInRequestBatch(ByVal clsVariable As ClassGlobalVariable, ByVal docBatchID As Integer, ByVal docBatchShopID As Integer, _
                                                     ByVal searchForDocType As Integer, ByVal requestToInvID As Integer, ByVal requestSettingID As Integer, _
                                                     ByRef inventoryResultList As List(Of ListInventory_Data), ByRef resultText As String) As Boolean
        ' The list is created before the Try, so the caller gets a list even when the method fails
        ' or returns early.
        inventoryResultList = New List(Of ListInventory_Data)
        Try
            Dim checkForInvID As String = ""
            ' A setting ID of 0 leaves the filter as "", so all inventories are searched.
            If requestSettingID <> 0 Then
                Dim dtSetting As DataTable = DocumentBatchSQL.GetInventoryIDFromRequestSetting(clsVariable.DocDBUtil, clsVariable.DocConn, requestSettingID)
                For Each dr As DataRow In dtSetting.Rows
                    ' The setting's inventory IDs are collected as "3, 7, " for rows 3 and 7.
                    checkForInvID &= CInt(dr("InventoryID")) & ", "
                Next
                ' A setting with no inventories returns success with an empty list without
                ' querying. Passing "" on would drop the filter and list every inventory.
                If checkForInvID = "" Then
                    resultText = ""
                    Return True
                End If
                ' The trailing ", " is cut off, so "3, 7, " becomes "3, 7".
                checkForInvID = Mid(checkForInvID, 1, Len(checkForInvID) - 2)
            End If
            ' requestToInvID goes in as text. The requested inventory is passed separately from
            ' checkForInvID, so it can be left out of the result.
            Dim dtInv As DataTable = DocumentBatchSQL.ListInventoryNameNotInBatch(clsVariable.DocDBUtil, clsVariable.DocConn, docBatchID, docBatchShopID, searchForDocType, "", _
                                                                                  True, CStr(requestToInvID), checkForInvID, True)
            For Each dr As DataRow In dtInv.Rows
                ' Each row becomes an entry with its ProductLevelID, code and name. Missing text
                ' columns become "".
                inventoryResultList.Add(ListInventory_Data.NewListInventory(CInt(dr("ProductLevelID")), CompareDocumentModule.TextOrEmpty(dr, "ProductLevelCode"), _
                                                                            CompareDocumentModule.TextOrEmpty(dr, "ProductLevelName")))
            Next
        Catch ex As Exception
            resultText = ex.ToString
            Return False
        End Try
        resultText = ""
        Return True
    End Function

    ''' <summary>
    ''' The batch this batch was made from (BatchRefID/BatchRefShopID), 0 and 0 when none.
    ''' </summary>
    Friend Sub GetReferFromBatchIDFromDocumentBatchID(ByVal clsVariable As ClassGlobalVariable, ByVal docBatchID As Integer, ByVal docBatchShopID As Integer, _
                                                      ByRef referFromBatchID As Integer, ByRef referFromBachShopID As Integer)
        ' The whole batch row is read, although only its two reference columns are used.
        Dim dtBatch As DataTable = DocumentBatchSQL.GetDocumentBatch(clsVariable.DocDBUtil, clsVariable.DocConn, docBatchID, docBatchShopID, clsVariable.DocLangID)
        If dtBatch.Rows.Count = 0 Then
            ' A batch that is not found gives 0 and 0, the same as a batch made from no other
            ' batch.
            referFromBatchID = 0
            referFromBachShopID = 0
        Else
            ' Null reference columns come back as 0 through ValueOrZero.
            referFromBatchID = CInt(CompareDocumentModule.ValueOrZero(dtBatch.Rows(0), "BatchRefID"))
            referFromBachShopID = CInt(CompareDocumentModule.ValueOrZero(dtBatch.Rows(0), "BatchRefShopID"))
        End If
    End Sub
#End Region

#Region "Documents in batch"
    ''' <summary>
    ''' Puts the searched documents into the batch. addIndexInBatch returns the positions in
    ''' DocumentInBatchList of the documents added by this call (a document already in the batch is
    ''' skipped).
    ''' </summary>
    Friend Function AddDocumentDataInToBatch(ByVal clsVariable As ClassGlobalVariable, ByVal searchDocDataList As List(Of SearchDocumentResult_Data), _
                                             ByRef docBatchData As DocumentBatch_Data, ByRef addIndexInBatch() As Integer, ByRef resultText As String) As Boolean
        ' Each search result becomes a batch detail in a local list, copied field by field. No
        ' document lines are copied, so these details start with no lines.
        Dim addList As New List(Of DocumentInBatchDetail_Data)
        For Each searchDoc As SearchDocumentResult_Data In searchDocDataList
            DocumentInBatchDetail_Data.AddOrUpdateDocumentInBatchDetailData(addList, -1, searchDoc.DocumentID, searchDoc.DocumentShopID, searchDoc.DocumentRefID, searchDoc.DocumentRefShopID, _
                                                                            searchDoc.DocumentType, searchDoc.DocumentDate, searchDoc.DueDate, searchDoc.DocumentStatus, searchDoc.DocumentReceiveBy, _
                                                                            searchDoc.DocumentNote, searchDoc.DocumentInventoryID, searchDoc.DocumentInvetoryName, _
                                                                            searchDoc.DocumentToInventoryID, searchDoc.DocumentToInventoryName, searchDoc.DocumentNumber)
        Next
        ' The checks, the database write and the adding to DocumentInBatchList all happen in the
        ' shared routine, so both overloads behave the same way.
        Return AddDocumentInBatchListIntoBatch(clsVariable, addList, docBatchData, addIndexInBatch, resultText)
    End Function

    ''' <summary>
    ''' Same for loaded documents; their lines are copied into the batch.
    ''' </summary>
    Friend Function AddDocumentDataInToBatch(ByVal clsVariable As ClassGlobalVariable, ByVal docDataList As List(Of Document_Data), _
                                             ByRef docBatchData As DocumentBatch_Data, ByRef addIndexInBatch() As Integer, ByRef resultText As String) As Boolean
        Dim addList As New List(Of DocumentInBatchDetail_Data)
        ' Collects the source and destination inventory of every document, with duplicates
        ' allowed. Docs 3→5 and 4→5 give "3, 5, 4, 5, ".
        Dim invIDText As String = ""
        For Each docData As Document_Data In docDataList
            Dim docInBatch As New DocumentInBatchDetail_Data
            DocumentInBatchDetail_Data.UpdateDocumentInBatchFromDocumentData(docInBatch, docData, True, True)
            docInBatch.DocumentDeliveryDate = docData.DueDate
            docInBatch.DocumentRefID = docData.DocumentRefID
            docInBatch.DocumentRefShopID = docData.DocumentRefShopID
            ' SetMaxDocDetailID runs after the lines are copied, so a line added later through
            ' GetMaxDocDetailID gets an ID past the existing ones.
            docInBatch.SetMaxDocDetailID()
            addList.Add(docInBatch)
            invIDText &= docData.DocumentInventoryID & ", " & docData.DocumentToInventoryID & ", "
        Next
        Try
            ' The inventory names are fetched in one query for all documents. An empty list of
            ' documents skips the query.
            If invIDText <> "" Then
                ' Mid cuts the trailing ", " from the ID list before it is sent.
                Dim dtInv As DataTable = DocumentBatchSQL.GetGroupOfInventoryDetail(clsVariable.DocDBUtil, clsVariable.DocConn, Mid(invIDText, 1, Len(invIDText) - 2))
                Dim invRows() As DataRow
                For Each docInBatch As DocumentInBatchDetail_Data In addList
                    ' An inventory with no row keeps whatever name
                    ' UpdateDocumentInBatchFromDocumentData gave the detail.
                    invRows = dtInv.Select("InventoryID = " & docInBatch.DocumentInventoryID)
                    If invRows.Length <> 0 Then docInBatch.DocumentInventoryName = CStr(invRows(0)("InventoryName"))
                    invRows = dtInv.Select("InventoryID = " & docInBatch.DocumentToInventoryID)
                    If invRows.Length <> 0 Then docInBatch.DocumentToInventoryName = CStr(invRows(0)("InventoryName"))
                Next
            End If
        Catch ex As Exception
            resultText = ex.ToString
            Return False
        End Try
        Return AddDocumentInBatchListIntoBatch(clsVariable, addList, docBatchData, addIndexInBatch, resultText)
    End Function

    ''' <summary>
    ''' Takes the documents out of the batch (they stay as they are, with no batch). In a request
    ''' batch the request documents are also set back to approved with no reference.
    ''' </summary>
    Friend Function RemoveDocumentDataFromBatch(ByVal clsVariable As ClassGlobalVariable, ByVal docID() As Integer, ByVal docShopID() As Integer, _
                                                ByRef docBatchData As DocumentBatch_Data, ByRef resultText As String) As Boolean
        Dim removeList As New List(Of DocumentInBatchDetail_Data)
        ' docID and docShopID are parallel: entry i of each names one document.
        For i As Integer = 0 To docID.Length - 1
            ' Only the first match is taken, so the remove list gets at most one entry per
            ' requested ID.
            For Each docInBatch As DocumentInBatchDetail_Data In docBatchData.DocumentInBatchList
                If docInBatch.DocumentID = docID(i) And docInBatch.DocumentShopID = docShopID(i) Then
                    removeList.Add(docInBatch)
                    Exit For
                End If
            Next
            ' Exactly one entry is added per document found, so a count other than i+1 means
            ' document i was not in the batch. For example, with {10, 11} where 11 is missing, the
            ' count is 1 after i = 1, so the call stops before any database write.
            If removeList.Count <> i + 1 Then
                resultText = "Remove Document From Batch : DocumentID = " & docID(i) & ", ShopID = " & docShopID(i) & " is not in this batch."
                Return False
            End If
        Next
        ' The list overload repeats the working-batch and membership checks, then does the writes.
        Return RemoveDocumentDataFromBatch(clsVariable, removeList, docBatchData, resultText)
    End Function

    Friend Function RemoveDocumentDataFromBatch(ByVal clsVariable As ClassGlobalVariable, ByVal removeDocInBatchList As List(Of DocumentInBatchDetail_Data), _
                                                ByRef docBatchData As DocumentBatch_Data, ByRef resultText As String) As Boolean
        ' Removal is only allowed from a new or saved batch. Approved and cancelled batches are
        ' rejected before anything is checked or written.
        If CheckBatchIsWorking(docBatchData, "Remove Document From Batch", resultText) = False Then
            Return False
        End If
        ' Every document is checked before the first write, so one unknown document stops the
        ' whole call with nothing changed.
        For Each removeDoc As DocumentInBatchDetail_Data In removeDocInBatchList
            If DocumentInBatchDetail_Data.IsDocumentExistInBatch(docBatchData.DocumentInBatchList, removeDoc.DocumentID, removeDoc.DocumentShopID) = False Then
                resultText = "Remove Document From Batch : DocumentID = " & removeDoc.DocumentID & ", ShopID = " & removeDoc.DocumentShopID & " is not in this batch."
                Return False
            End If
        Next
        Try
            ' One server timestamp is taken and used for every document touched in this call.
            Dim updateDate As String = FormatDateTimeForMySQL(GetServerCurrentDateTime(clsVariable.DocDBUtil, clsVariable.DocConn))
            ' These calls run without a transaction. On an exception the method returns before the
            ' in-memory list changes, and documents already handled keep their new database
            ' values.
            For Each removeDoc As DocumentInBatchDetail_Data In removeDocInBatchList
                ' Only in a request batch are the request documents reset. Documents of other
                ' batch forms just lose their batch ID.
                If docBatchData.BatchForm = Document_Data.DocumentFormType.TransferRequest Then
                    DocumentBatchSQL.ResetRequestDocumentWhenRemoveRequestFromBatch(clsVariable.DocDBUtil, clsVariable.DocConn, removeDoc.DocumentID, removeDoc.DocumentShopID, _
                                                                                   updateDate, clsVariable.DocCurrentStaffData.iStaffID)
                End If
                ' Batch ID 0 with shop ID 0 is the "in no batch" value, which
                ' AddDocumentInBatchListIntoBatch accepts when a document is added again.
                DocumentBatchSQL.UpdateBatchIDInDocument(clsVariable.DocDBUtil, clsVariable.DocConn, removeDoc.DocumentID, removeDoc.DocumentShopID, 0, 0, updateDate)
            Next
        Catch ex As Exception
            resultText = ex.ToString
            Return False
        End Try
        For Each removeDoc As DocumentInBatchDetail_Data In removeDocInBatchList
            ' The loop runs backwards so RemoveAt does not shift the items not yet checked. Every
            ' entry with the same ID and shop ID goes, not only the first.
            For i As Integer = docBatchData.DocumentInBatchList.Count - 1 To 0 Step -1
                If docBatchData.DocumentInBatchList(i).DocumentID = removeDoc.DocumentID And docBatchData.DocumentInBatchList(i).DocumentShopID = removeDoc.DocumentShopID Then
                    docBatchData.DocumentInBatchList.RemoveAt(i)
                End If
            Next
        Next
        ' Marks the batch as changed in memory since its last save or load.
        docBatchData.ChangeUpdateDate = True
        resultText = ""
        Return True
    End Function

    ''' <summary>
    ''' Points each request document of the request batch at the prepare document made for its
    ''' inventory (the prepare document whose ToInvID is the request's inventory). Runs in the
    ''' caller's transaction; errors go to the caller.
    ''' </summary>
    Friend Sub SetReferenceForRequestDocumentInBatchWhenAddNewPrepareDocument(ByVal clsVariable As ClassGlobalVariable, ByVal dbTrans As MySqlTransaction, _
                                                                              ByVal updateDateTime As String, ByVal requestBatchData As DocumentBatch_Data, _
                                                                              ByVal prepareBatchData As DocumentBatch_Data)
        Dim prepareDoc As DocumentInBatchDetail_Data
        For Each requestDoc As DocumentInBatchDetail_Data In requestBatchData.DocumentInBatchList
            ' The match is by inventory: the prepare document whose ToInvID is the inventory that
            ' made the request. A DocumentID of -1 means no prepare document exists for that
            ' inventory yet, and the request is left alone.
            prepareDoc = prepareBatchData.GetDocumentInBatchListFromToInvID(requestDoc.DocumentInventoryID)
            ' A request that already points at this prepare document is skipped, so running this
            ' again after more prepare documents are added writes only the new references.
            If prepareDoc.DocumentID <> -1 And Not (requestDoc.DocumentRefID = prepareDoc.DocumentID And requestDoc.DocumentRefShopID = prepareDoc.DocumentShopID) Then
                ' The write uses the caller's transaction. The updateDateTime text and the
                ' HasIsUpdateDocDetailField flag are passed through unchanged.
                InventorySQL.SetDocumentReference(clsVariable.DocDBUtil, clsVariable.DocConn, dbTrans, requestDoc.DocumentID, requestDoc.DocumentShopID, _
                                                  prepareDoc.DocumentID, prepareDoc.DocumentShopID, updateDateTime, clsVariable.HasIsUpdateDocDetailField)
                ' The in-memory reference is set to match the database, so a second pass in the
                ' same session also skips it.
                requestDoc.DocumentRefID = prepareDoc.DocumentID
                requestDoc.DocumentRefShopID = prepareDoc.DocumentShopID
            End If
        Next
    End Sub
#End Region

#Region "Save and cancel"
    ''' <summary>
    ''' Saves the batch header. The first save (status 0) checks the date against the last stock
    ''' count, numbers the batch and makes it status 1. isUpdateDocumentInBatch also gives every
    ''' document of the batch the batch date, due date and note (for documents the batch made).
    ''' </summary>
    Friend Function SaveDocumentBatchDataIntoDB(ByVal clsVariable As ClassGlobalVariable, ByRef docBatchData As DocumentBatch_Data, ByVal invID As Integer, _
                                                ByVal batchDate As Date, ByVal batchDueDate As Date, ByVal batchName As String, ByVal batchNote As String, _
                                                ByVal isUpdateDocumentInBatch As Boolean, ByRef resultText As String) As Boolean
        ' Saving is allowed for status 0 and 1 only, so approved and cancelled batches cannot be
        ' changed here.
        If CheckBatchIsWorking(docBatchData, "Save Document Batch", resultText) = False Then
            Return False
        End If
        If invID <= 0 Then
            resultText = "Save Document Batch : no inventory."
            Return False
        End If
        Dim newBatchDate As Date
        ' The date check runs only on the first save. Later saves of a status 1 batch may change
        ' the date without it. newBatchDate is not used here: a date that fails the check is
        ' reported, not replaced.
        If docBatchData.BatchStatus = 0 Then
            If CheckValidDocumentBatchDateForSaveAndApprove(clsVariable, invID, batchDate, newBatchDate, resultText) = False Then
                Return False
            End If
        End If
        Dim staffID As Integer = clsVariable.DocCurrentStaffData.iStaffID
        Dim nowDateTime As Date = GetServerCurrentDateTime(clsVariable.DocDBUtil, clsVariable.DocConn)
        Dim updateDate As String = FormatDateTimeForMySQL(nowDateTime)
        Dim strBatchDate As String = FormatDateForMySQL(batchDate)
        Dim strDueDate As String
        ' A due date left at Nothing is sent as the text "NULL", which clears the column. This is
        ' the same literal CreateNewDocumentBatch uses.
        If batchDueDate = Nothing Then
            strDueDate = "NULL"
        Else
            strDueDate = FormatDateForMySQL(batchDueDate)
        End If
        ' A status 1 batch keeps its existing number. Only the first save replaces it with the
        ' number InsertDocumentBatchHeader returns.
        Dim batchNumber As String = docBatchData.BatchNumber
        Dim dbTrans As MySqlTransaction = clsVariable.DocConn.BeginTransaction(IsolationLevel.Serializable)
        Try
            ' Numbering and the move to status 1 share the transaction with the header update. A
            ' rollback leaves the batch at status 0 with no number.
            If docBatchData.BatchStatus = 0 Then
                ' The number is made from the batch date, the year setting and the language. The
                ' header text is returned to be shown.
                batchNumber = DocumentBatchSQL.InsertDocumentBatchHeader(clsVariable.DocDBUtil, clsVariable.DocConn, dbTrans, docBatchData.DocumentBatchID, docBatchData.DocumentShopID, _
                                                                         docBatchData.BatchType, batchDate, clsVariable.DocYearSettingType, clsVariable.DocLangID, True)
                DocumentBatchSQL.UpdateDocumentBatchStatus(clsVariable.DocDBUtil, clsVariable.DocConn, dbTrans, docBatchData.DocumentBatchID, docBatchData.DocumentShopID, 1, updateDate, staffID)
            End If
            ' The header update runs on every save. invID may differ from the inventory the batch
            ' was created for.
            DocumentBatchSQL.UpdateDocumentBatch(clsVariable.DocDBUtil, clsVariable.DocConn, dbTrans, docBatchData.DocumentBatchID, docBatchData.DocumentShopID, strBatchDate, strDueDate, _
                                                 invID, batchName, batchNote, updateDate, staffID)
            If isUpdateDocumentInBatch = True Then
                ' The document update uses the same date, due date and note strings as the batch
                ' header, so documents and batch carry identical values.
                InventorySQL.UpdateRequestOrTransferOrRODocumentInDocumentBatch(clsVariable.DocDBUtil, clsVariable.DocConn, dbTrans, docBatchData.DocumentBatchID, docBatchData.DocumentShopID, _
                                                                                strBatchDate, strDueDate, batchNote, updateDate, staffID)
            End If
            dbTrans.Commit()
        Catch ex As Exception
            resultText = ex.ToString
            dbTrans.Rollback()
            Return False
        End Try

        ' The object is changed only after the commit, so a failed save leaves it as it was,
        ' status included.
        With docBatchData
            .BatchStatus = 1
            .BatchNumber = batchNumber
            .BatchInventoryID = invID
            .BatchDate = batchDate
            .BatchDeliveryDate = batchDueDate
            .BatchName = batchName
            .BatchNote = batchNote
            ' After a save the batch is no longer a temp batch, and its change flag is cleared.
            .thisBatchInTemp = False
            .UpdateBatchStaffID = staffID
            .UpdateBatchDate = nowDateTime
            .ChangeUpdateDate = False
        End With
        If isUpdateDocumentInBatch = True Then
            ' The documents are updated in memory only when they were updated in the database.
            For Each docInBatch As DocumentInBatchDetail_Data In docBatchData.DocumentInBatchList
                docInBatch.DocumentDate = batchDate
                docInBatch.DocumentDeliveryDate = batchDueDate
                docInBatch.DocumentNote = batchNote
            Next
        End If
        resultText = ""
        Return True
    End Function

    ''' <summary>
    ''' Cancels the batch. The documents of a request batch go back to their inventories (approved,
    ''' out of the batch); the documents of any other batch were made by it and are cancelled too.
    ''' Links from the batch to the batches it refers to are marked cancelled.
    ''' </summary>
    Friend Function CancelBatchAndAllDocumentInBatch(ByVal clsVariable As ClassGlobalVariable, ByVal cancelStaffID As Integer, _
                                                     ByRef docBatchData As DocumentBatch_Data, ByRef resultText As String) As Boolean
        ' Unlike CheckBatchIsWorking, this allows an approved (status 2) batch and a new (status
        ' 0) batch to be cancelled. Only batches not created yet and batches already cancelled are
        ' refused.
        If docBatchData Is Nothing OrElse docBatchData.DocumentBatchID <= 0 Then
            resultText = "Cancel Document Batch : the batch is not created yet."
            Return False
        End If
        If docBatchData.BatchStatus = 99 Then
            resultText = "Cancel Document Batch : the batch is already cancelled."
            Return False
        End If
        ' The form is read before any write, because it decides whether the documents are handed
        ' back or cancelled.
        Dim isRequestBatch As Boolean = (docBatchData.BatchForm = Document_Data.DocumentFormType.TransferRequest)
        Dim cancelDateTime As Date = GetServerCurrentDateTime(clsVariable.DocDBUtil, clsVariable.DocConn)
        Dim cancelDateTimeText As String = FormatDateTimeForMySQL(cancelDateTime)
        ' Cancelling the batch, handling its documents and marking its links happen in one
        ' transaction, so either all of it is committed or none of it is.
        Dim dbTrans As MySqlTransaction = clsVariable.DocConn.BeginTransaction(IsolationLevel.Serializable)
        Try
            DocumentBatchSQL.CancelDocumentBatch(clsVariable.DocDBUtil, clsVariable.DocConn, dbTrans, docBatchData.DocumentBatchID, docBatchData.DocumentShopID, _
                                                 cancelStaffID, cancelDateTimeText)
            If isRequestBatch = True Then
                DocumentBatchSQL.ResetRequestDocumentWhenCancelBatch(clsVariable.DocDBUtil, clsVariable.DocConn, dbTrans, docBatchData.DocumentBatchID, docBatchData.DocumentShopID, _
                                                                     cancelStaffID, cancelDateTimeText)
            Else
                DocumentBatchSQL.CancelAllDocumentInBatch(clsVariable.DocDBUtil, clsVariable.DocConn, dbTrans, docBatchData.DocumentBatchID, docBatchData.DocumentShopID, _
                                                          cancelStaffID, cancelDateTimeText)
            End If
            ' The value 1 marks the links of this batch as cancelled.
            DocumentBatchSQL.UpdateIsAlreadyCancelDocumentBatchLink(clsVariable.DocDBUtil, clsVariable.DocConn, dbTrans, docBatchData.DocumentBatchID, docBatchData.DocumentShopID, 1)
            dbTrans.Commit()
        Catch ex As Exception
            resultText = ex.ToString
            dbTrans.Rollback()
            ' The error is logged after the rollback on the same connection, so the log row is
            ' written outside the rolled-back transaction and is kept.
            InsertErrorDetail(clsVariable.DocDBUtil, clsVariable.DocConn, "Error When Cancel Document Batch : DocumentBatchID = " & docBatchData.DocumentBatchID & _
                              ", ShopID = " & docBatchData.DocumentShopID & vbLf & ex.ToString)
            Return False
        End Try

        If isRequestBatch = True Then
            ' The request documents still cancelled or working stay; the others left the batch.
            For i As Integer = docBatchData.DocumentInBatchList.Count - 1 To 0 Step -1
                ' The status filter follows the existing note. Only entries still at 99 or 1 stay
                ' in DocumentInBatchList.
                If docBatchData.DocumentInBatchList(i).DocumentStatus <> 99 And docBatchData.DocumentInBatchList(i).DocumentStatus <> 1 Then
                    docBatchData.DocumentInBatchList.RemoveAt(i)
                End If
            Next
        Else
            ' Every document of a non-request batch is marked 99 in memory, whatever status it had
            ' before.
            For Each docInBatch As DocumentInBatchDetail_Data In docBatchData.DocumentInBatchList
                docInBatch.DocumentStatus = 99
            Next
        End If
        ' Memory is updated only after the commit, using the same server time written as the
        ' cancel time.
        docBatchData.BatchStatus = 99
        docBatchData.CancelBatchStaffID = cancelStaffID
        docBatchData.CancelBatchDate = cancelDateTime
        docBatchData.ChangeUpdateDate = False
        resultText = ""
        Return True
    End Function
#End Region

#Region "Matrix form"
    ''' <summary>
    ''' Sets the amount (in the row's display unit) of a material for one inventory: the line of the
    ''' material in the document of that inventory is changed, or added when there is none.
    ''' </summary>
    Friend Function UpdateMaterialAmountInMatrixBatch(ByVal clsVariable As ClassGlobalVariable, ByVal materialID As Integer, ByVal unitID As Integer, ByVal invID As Integer, _
                                                      ByVal newAmount As Decimal, ByRef docBatchDataMatrixForm As DocumentBatchMatrixForm_Data, ByRef resultText As String) As Boolean
        ' The single change is wrapped into one-element arrays, so it goes through the same checks
        ' and transaction as a group change.
        Return UpdateMaterialAmountInMatrixBatch(clsVariable, New Integer() {materialID}, New Integer() {unitID}, New Integer() {invID}, New Decimal() {newAmount}, _
                                                 docBatchDataMatrixForm, resultText)
    End Function

    ''' <summary>
    ''' The four arrays are parallel. Every material and inventory is looked up before anything is
    ''' written, and all lines are written in one transaction.
    ''' </summary>
    Friend Function UpdateMaterialAmountInMatrixBatch(ByVal clsVariable As ClassGlobalVariable, ByVal materialID() As Integer, ByVal unitID() As Integer, ByVal invID() As Integer, _
                                                      ByVal newAmount() As Decimal, ByRef docBatchDataMatrixForm As DocumentBatchMatrixForm_Data, ByRef resultText As String) As Boolean
        ' The checks and writes work on the BatchData inside the matrix, so the matrix and its
        ' batch stay one object.
        Dim batchData As DocumentBatch_Data = docBatchDataMatrixForm.BatchData
        If CheckBatchIsWorking(batchData, "Update Material Amount", resultText) = False Then
            Return False
        End If
        ' With the group set to one unit, the unitID arguments are not used for finding rows, and
        ' each material has one row.
        Dim groupToOneUnit As Boolean = batchData.BatchTransferProperty.GroupMaterialToOneUnitWhenCreatePrepareDocument
        ' The arrays are sized by materialID. unitID, invID and newAmount must have at least as
        ' many entries.
        Dim matrixRow(materialID.Length - 1) As MaterialInBatchMatrix_Data
        Dim docInBatch(materialID.Length - 1) As DocumentInBatchDetail_Data
        Dim i As Integer
        For i = 0 To materialID.Length - 1
            ' unitID is compared with the row's large unit. A change for a material with no row
            ' stops the whole call before any write.
            matrixRow(i) = FindMaterialInMatrix(docBatchDataMatrixForm, materialID(i), unitID(i), groupToOneUnit)
            If matrixRow(i) Is Nothing Then
                resultText = "Update Material Amount : MaterialID = " & materialID(i) & " is not in this batch."
                Return False
            End If
            ' The target document is found through the inventory's ToInvID. -1 means the batch has
            ' no document for that inventory.
            docInBatch(i) = batchData.GetDocumentInBatchListFromToInvID(invID(i))
            If docInBatch(i).DocumentID = -1 Then
                resultText = "Update Material Amount : no document for InventoryID = " & invID(i) & " in this batch."
                Return False
            End If
        Next

        Dim smallAmount As Decimal
        Dim dbTrans As MySqlTransaction = clsVariable.DocConn.BeginTransaction(IsolationLevel.Serializable)
        Try
            For i = 0 To materialID.Length - 1
                ' The display amount is turned back into the small unit. With UnitLargeRatio 1 and
                ' UnitSmallRatio 12, the display ratio is 1/12, so 2 boxes gives about 24 pieces,
                ' up to decimal rounding.
                smallAmount = ConvertDisplayAmountToSmallAmount(matrixRow(i).MaterialData, newAmount(i))
                ' Each write uses the shared transaction. The line objects in memory are changed
                ' as they are written.
                SetMaterialAmountInDocument(clsVariable, dbTrans, docInBatch(i), matrixRow(i).MaterialData, newAmount(i), smallAmount, groupToOneUnit)
            Next
            dbTrans.Commit()
        Catch ex As Exception
            resultText = ex.ToString
            dbTrans.Rollback()
            ' The lines in memory may already hold the new amounts: read the batch again.
            Dim reloadText As String = ""
            ' The reload passes 0 and 0 as the old batch, so no access is released. It replaces
            ' the caller's matrix. Its own error text is dropped, so resultText keeps the original
            ' exception.
            LoadDocumentBatchDetailMatrixForm(clsVariable, batchData.DocumentBatchID, batchData.DocumentShopID, 0, 0, docBatchDataMatrixForm, reloadText)
            Return False
        End Try

        Dim amountInInventory As MaterialAmountPerInventory_Data
        For i = 0 To materialID.Length - 1
            ' The same conversion as in the write loop, so each cell holds the small amount that
            ' was stored.
            smallAmount = ConvertDisplayAmountToSmallAmount(matrixRow(i).MaterialData, newAmount(i))
            amountInInventory = matrixRow(i).GetMaterialDataInInventory(invID(i))
            ' An inventory with no cell for this material gets a new one starting at 0. Its values
            ' are then set like those of any existing cell.
            If amountInInventory.InventoryID = -1 Then
                amountInInventory = NewMaterialAmountForInventory(docBatchDataMatrixForm, invID(i), matrixRow(i).MaterialData, 0)
                matrixRow(i).MaterialInInventoryList.Add(amountInInventory)
            End If
            amountInInventory.UnitSmallAmount = smallAmount
            amountInInventory.DisplayAmount = newAmount(i)
            ' The row totals are computed again from all cells, so the totals include the changed
            ' cell.
            SumMaterialAmountInMatrixRow(matrixRow(i))
        Next
        batchData.ChangeUpdateDate = True
        resultText = ""
        Return True
    End Function

    ''' <summary>
    ''' Checks that the batch inventory has the stock for all documents of the batch together, on
    ''' the date the batch would be approved. The materials short come back in notEnoughStockDetail.
    ''' </summary>
    Friend Function CheckMaterialInStockEnoughForDocumentBatch(ByVal clsVariable As ClassGlobalVariable, ByRef prepareDocBatchDataMatrixForm As DocumentBatchMatrixForm_Data, _
                                                               ByRef notEnoughStockDetail As List(Of MaterialTransferAndCurrentAmount_Data)) As Boolean
        ' The list starts empty, so when stock is enough the caller gets an empty list, not
        ' Nothing.
        notEnoughStockDetail = New List(Of MaterialTransferAndCurrentAmount_Data)
        Dim batchData As DocumentBatch_Data = prepareDocBatchDataMatrixForm.BatchData
        Dim staffID As Integer = clsVariable.DocCurrentStaffData.iStaffID
        ' Stock is checked on the day the batch would be approved, which is the same date
        ' GetApproveDateOfBatch gives when the matrix shows current stock.
        Dim checkStockDate As Date = GetApproveDateOfBatch(clsVariable, batchData)
        Dim hasDocument As Boolean = False

        ' The temp table is keyed by staff ID, so checks by different staff do not share rows.
        InventorySQL.CreateMatchingSelectDocumentTempTable(clsVariable.DocDBUtil, clsVariable.DocConn, staffID)
        For Each docInBatch As DocumentInBatchDetail_Data In batchData.DocumentInBatchList
            ' Cancelled documents are left out of the check.
            If docInBatch.DocumentStatus <> 99 Then
                InventorySQL.InsertDataIntoMatchingSelectDocumentTempTable(clsVariable.DocDBUtil, clsVariable.DocConn, staffID, docInBatch.DocumentID, docInBatch.DocumentShopID, 0, 0, 0, 0)
                hasDocument = True
            End If
        Next
        Dim isEnough As Boolean = True
        Dim dtNotEnoughStock As New DataTable
        ' With no live document the check is skipped and isEnough stays True.
        If hasDocument = True Then
            ' The batch inventory is checked for the documents gathered in the temp table
            ' together, so the check counts their combined demand against the batch inventory's
            ' stock, not each document alone.
            isEnough = InventorySQL.CheckMaterialInStockAndCalculateAveragePricePerUnitForTransfer(clsVariable.DocDBUtil, clsVariable.DocConn, 0, 0, FormatDateForMySQL(checkStockDate), _
                                                                                                   batchData.BatchInventoryID, staffID, True, False, True, dtNotEnoughStock)
        End If
        ' The temp table is dropped whatever the check returned.
        InventorySQL.DropMatchingSelectDocumentTempTable(clsVariable.DocDBUtil, clsVariable.DocConn, staffID)
        If isEnough = False Then
            notEnoughStockDetail = DocumentModule.InsertNotEnoughStockMaterialIntoList(dtNotEnoughStock)
        End If
        Return isEnough
    End Function

    ''' <summary>
    ''' When the transfer group says so (RemoveZeroAmountWhenApproveBatch), deletes the lines with no
    ''' amount from every document of the batch and drops the matrix rows left with no amount.
    ''' </summary>
    Friend Function RemoveZeroAmountMaterialInDocDetailBatchMatrix(ByVal clsVariable As ClassGlobalVariable, ByRef prepareDocBatchDataMatrixForm As DocumentBatchMatrixForm_Data, _
                                                                   ByRef resultText As String) As Boolean
        Dim batchData As DocumentBatch_Data = prepareDocBatchDataMatrixForm.BatchData
        ' With the group setting off, the call does nothing and reports success.
        If batchData.BatchTransferProperty.RemoveZeroAmountWhenApproveBatch = False Then
            resultText = ""
            Return True
        End If
        Dim dbTrans As MySqlTransaction = clsVariable.DocConn.BeginTransaction(IsolationLevel.Serializable)
        Try
            ' Cancelled documents keep their lines, and the deletes for all other documents share
            ' one transaction.
            For Each docInBatch As DocumentInBatchDetail_Data In batchData.DocumentInBatchList
                If docInBatch.DocumentStatus <> 99 Then
                    InventorySQL.DeleteZeroCompareAmountMaterialInDocDetail(clsVariable.DocDBUtil, clsVariable.DocConn, dbTrans, docInBatch.DocumentID, docInBatch.DocumentShopID, _
                                                                            batchData.BatchForm, True)
                End If
            Next
            dbTrans.Commit()
        Catch ex As Exception
            resultText = ex.ToString
            dbTrans.Rollback()
            Return False
        End Try
        For Each docInBatch As DocumentInBatchDetail_Data In batchData.DocumentInBatchList
            If docInBatch.DocumentStatus <> 99 Then
                ' Memory mirrors the delete: a line goes only when both its Amount and
                ' UnitSmallAmount are 0.
                docInBatch.DocDetailList.RemoveAll(Function(line As DocumentDetail_Data) line.Amount = 0 And line.UnitSmallAmount = 0)
            End If
        Next
        ' Whole matrix rows whose total small amount is 0 are dropped. The remaining rows and
        ' their cells are left as they were.
        prepareDocBatchDataMatrixForm.MaterialInMatrixList.RemoveAll(Function(row As MaterialInBatchMatrix_Data) row.TotalSmallAmount = 0)
        resultText = ""
        Return True
    End Function
#End Region

#Region "Approve"
    ''' <summary>
    ''' Approves a saved batch and its working documents on approveDate (checked against the last
    ''' stock count of the batch inventory).
    ''' </summary>
    Friend Function ApproveBatchMatrixForm(ByVal clsVariable As ClassGlobalVariable, ByVal approveStaffID As Integer, ByVal approveDate As Date, _
                                           ByRef docBatchData As DocumentBatch_Data, ByRef resultText As String) As Boolean
        ' Only a saved (status 1) batch passes. A new batch must be saved first.
        If CheckBatchCanApprove(docBatchData, "Approve Document Batch", resultText) = False Then
            Return False
        End If
        Dim newBatchDate As Date
        ' The approval date is checked against the batch inventory. A date that fails is reported,
        ' not moved to newBatchDate.
        If CheckValidDocumentBatchDateForSaveAndApprove(clsVariable, docBatchData.BatchInventoryID, approveDate, newBatchDate, resultText) = False Then
            Return False
        End If
        ' No stock check happens here. Documents and batch are approved directly on approveDate.
        Return ApproveBatchAndWorkingDocument(clsVariable, approveStaffID, approveDate, docBatchData, resultText)
    End Function

    ''' <summary>
    ''' Approves each working transfer document of the batch through the transfer approval (one
    ''' document after the other), then the batch. A document that fails stops the approval: the
    ''' documents before it stay approved and the batch stays working.
    ''' </summary>
    Friend Function ApproveTransferBatch(ByVal clsVariable As ClassGlobalVariable, ByVal approveStaffID As Integer, ByVal documentBatchDate As Date, _
                                         ByRef transferDocBatchData As DocumentBatch_Data, ByRef resultText As String) As Boolean
        If CheckBatchCanApprove(transferDocBatchData, "Approve Transfer Batch", resultText) = False Then
            Return False
        End If
        Dim newBatchDate As Date
        If CheckValidDocumentBatchDateForSaveAndApprove(clsVariable, transferDocBatchData.BatchInventoryID, documentBatchDate, newBatchDate, resultText) = False Then
            Return False
        End If
        Dim docData As Document_Data
        For Each docInBatch As DocumentInBatchDetail_Data In transferDocBatchData.DocumentInBatchList
            ' Only documents at status 1 are approved one by one. Others are left for the final
            ' step, which also acts only on status 1.
            If docInBatch.DocumentStatus = 1 Then
                docData = New Document_Data
                ' Each document is loaded with its lines, because the transfer approval works on a
                ' full Document_Data.
                If DocumentModule.LoadDocumentAndItDetail(clsVariable, docInBatch.DocumentID, docInBatch.DocumentShopID, False, 0, 0, True, docData, resultText) = False Then
                    resultText = "Approve Transfer Document " & docInBatch.DocumentNumber & " : " & resultText
                    Return False
                End If
                If DocumentModule.ApproveRequestTransferDocumentData(clsVariable, docData, documentBatchDate, approveStaffID, True, resultText) = False Then
                    ' Access to the document is released on failure as well as on success, so a
                    ' failed document is not left held.
                    DocumentUtil.ReleaseCurrentAccessStaff(clsVariable, docInBatch.DocumentID, docInBatch.DocumentShopID)
                    resultText = "Approve Transfer Document " & docInBatch.DocumentNumber & " : " & resultText
                    Return False
                End If
                DocumentUtil.ReleaseCurrentAccessStaff(clsVariable, docInBatch.DocumentID, docInBatch.DocumentShopID)
                ' The status is taken from the approved document. If the approval moved it off 1,
                ' ApproveBatchAndWorkingDocument skips it below.
                docInBatch.DocumentStatus = docData.DocumentStatus
                docInBatch.DocumentDate = documentBatchDate
            End If
        Next

        ' The batch is approved on documentBatchDate, together with any documents still at status
        ' 1.
        Return ApproveBatchAndWorkingDocument(clsVariable, approveStaffID, documentBatchDate, transferDocBatchData, resultText)
    End Function

    ''' <summary>
    ''' Makes the prepare batch of a saved request batch: a new prepare batch (type from the transfer
    ''' group of the request type, made from the request batch and saved with its dates, name and
    ''' note) gets one prepare document per requesting inventory with the requested materials; then
    ''' the request batch is approved. prepareDocBatchData returns the prepare batch with its
    ''' documents and lines. A prepare batch left by an earlier try that did not finish is used
    ''' again.
    ''' </summary>
    Friend Function ApproveAndConvertRequestBatchToPrepareBatch(ByVal clsVariable As ClassGlobalVariable, ByVal approveStaffID As Integer, _
                                                                ByRef requestDocBatchData As DocumentBatch_Data, ByRef prepareDocBatchData As DocumentBatch_Data, _
                                                                ByRef resultText As String) As Boolean
        ' The request batch must be saved, and it must have documents, since an empty request
        ' batch would give an empty prepare batch.
        If CheckBatchCanApprove(requestDocBatchData, "Approve Request Batch", resultText) = False Then
            Return False
        End If
        If requestDocBatchData.DocumentInBatchList.Count = 0 Then
            resultText = "Approve Request Batch : there is no document in the batch."
            Return False
        End If
        Dim requestPrepareData As New RequestAndPrepareBatch_Data
        requestPrepareData.RequestBatchData = requestDocBatchData
        Try
            ' The prepare batch type and its transfer group come from the transfer group of the
            ' request type, through the RequestAndPrepareBatch_Data object.
            requestPrepareData.SetBatchTypeAndProperty(clsVariable.DocDBUtil, clsVariable.DocConn, clsVariable.ProgramPropertyList, requestDocBatchData.BatchType)
        Catch ex As Exception
            resultText = ex.ToString
            Return False
        End Try
        ' The type ID of the prepare batch, read from the object filled by
        ' SetBatchTypeAndProperty.
        Dim prepareBatchTypeID As Integer = requestPrepareData.PrepareMatrixBatchData.BatchData.BatchType

        'Prepare batch: the one left by an earlier try, or a new one
        Dim dtPrepareBatch As DataTable = DocumentBatchSQL.GetDocumentBatchFromReference(clsVariable.DocDBUtil, clsVariable.DocConn, requestDocBatchData.DocumentBatchID, _
                                                                                         requestDocBatchData.DocumentShopID, prepareBatchTypeID, clsVariable.DocLangID)
        ' Only a prepare batch still at status 0 or 1 is reused. An approved or cancelled one is
        ' ignored, and a new one is made. If several match, the first row is taken.
        Dim prepareRows() As DataRow = dtPrepareBatch.Select("BatchStatus IN (0, 1)")
        If prepareRows.Length <> 0 Then
            ' The reused batch is loaded as a matrix into PrepareMatrixBatchData, with no old
            ' batch to release.
            If LoadDocumentBatchDetailMatrixForm(clsVariable, CInt(prepareRows(0)("DocumentBatchID")), CInt(prepareRows(0)("ShopID")), 0, 0, _
                                                 requestPrepareData.PrepareMatrixBatchData, resultText) = False Then
                Return False
            End If
        Else
            ' The new prepare batch is made for the request batch's inventory and refers to the
            ' request batch, so a later try can find it through that reference.
            If CreateNewDocumentBatch(clsVariable, prepareBatchTypeID, requestDocBatchData.BatchInventoryID, requestDocBatchData.DocumentBatchID, requestDocBatchData.DocumentShopID, _
                                      "Auto Create From Request Batch", requestPrepareData.PrepareMatrixBatchData.BatchData, resultText) = False Then
                resultText = "Create Prepare Document Batch : " & resultText
                Return False
            End If
        End If
        ' Set early so that a failure in the steps below still hands the caller the prepare batch,
        ' which lets AutoCreateRequestBatchAndPrepareBatchFromRequestDocument cancel it.
        prepareDocBatchData = requestPrepareData.PrepareMatrixBatchData.BatchData
        ' A new batch, or a reused one never saved, is saved with the request batch's inventory,
        ' dates, name and note. Passing True gives its documents the same values.
        If requestPrepareData.PrepareMatrixBatchData.BatchData.BatchStatus = 0 Then
            If SaveDocumentBatchDataIntoDB(clsVariable, requestPrepareData.PrepareMatrixBatchData.BatchData, requestDocBatchData.BatchInventoryID, requestDocBatchData.BatchDate, _
                                           requestDocBatchData.BatchDeliveryDate, requestDocBatchData.BatchName, requestDocBatchData.BatchNote, True, resultText) = False Then
                resultText = "Save Prepare Document Batch : " & resultText
                Return False
            End If
        End If

        'One prepare document per requesting inventory, with the requested materials
        Dim requestIndex(requestDocBatchData.DocumentInBatchList.Count - 1) As Integer
        For i As Integer = 0 To requestIndex.Length - 1
            requestIndex(i) = i
        Next
        ' The prepare documents and their lines are created or updated by
        ' RequestPrepareBatchModule from the listed request documents.
        If RequestPrepareBatchModule.UpdatePrepareBatchDataFromAddUpdateRequestBatch(clsVariable, requestIndex, requestPrepareData, resultText) = False Then
            resultText = "Create Prepare Document : " & resultText
            Return False
        End If

        'Approve the request batch
        If ApproveBatchAndWorkingDocument(clsVariable, approveStaffID, requestDocBatchData.BatchDate, requestDocBatchData, resultText) = False Then
            resultText = "Approve Request Document Batch : " & resultText
            Return False
        End If
        ' Assigned again, so the caller gets what PrepareMatrixBatchData.BatchData holds after the
        ' update routine.
        prepareDocBatchData = requestPrepareData.PrepareMatrixBatchData.BatchData
        resultText = ""
        Return True
    End Function

    ''' <summary>
    ''' Makes a request batch of inventory invID on batchDate from the approved request documents
    ''' (type requestBatchTypeID) to invID dated from noDayForGetRequestDocumentList days before
    ''' batchDate up to batchDate, saves it, then approves and converts it into its prepare batch.
    ''' With no such request document nothing is made. A step that fails cancels the request batch.
    ''' </summary>
    Friend Function AutoCreateRequestBatchAndPrepareBatchFromRequestDocument(ByVal clsVariable As ClassGlobalVariable, ByVal requestBatchTypeID As Integer, ByVal invID As Integer, _
                                                                             ByVal batchDate As Date, ByVal noDayForGetRequestDocumentList As Integer, _
                                                                             ByRef requestBatchData As DocumentBatch_Data, ByRef prepareBatchData As DocumentBatch_Data, _
                                                                             ByRef resultText As String) As Boolean
        Dim requestDocList As List(Of SearchDocumentResult_Data)
        ' The prepare output starts as an empty object, so it is never Nothing, even when the
        ' method stops before the conversion.
        prepareBatchData = New DocumentBatch_Data
        Try
            ' The search is by document date, with the end day not shifted. With
            ' noDayForGetRequestDocumentList 3 it covers three days before batchDate up to
            ' batchDate. invID is the inventory the requests were made to.
            requestDocList = SearchRequestDocumentForAddToBatch(clsVariable, CStr(requestBatchTypeID), batchDate.Date.AddDays(-noDayForGetRequestDocumentList), batchDate.Date, _
                                                                CStr(invID), False, False)
        Catch ex As Exception
            resultText = ex.ToString
            Return False
        End Try
        ' With nothing to add the method returns False with its message, before any batch is
        ' created.
        If requestDocList.Count = 0 Then
            resultText = "Auto Create Request Batch : there is no request document to add."
            Return False
        End If
        ' The request batch refers to no other batch and has an empty note.
        If CreateNewDocumentBatch(clsVariable, requestBatchTypeID, invID, 0, 0, "", requestBatchData, resultText) = False Then
            resultText = "Create Request Document Batch : " & resultText
            Return False
        End If
        Dim addIndexInBatch() As Integer = New Integer() {}
        ' Each step runs only if the one before it succeeded, and resultText keeps the message of
        ' the first step that failed.
        Dim isDone As Boolean = AddDocumentDataInToBatch(clsVariable, requestDocList, requestBatchData, addIndexInBatch, resultText)
        If isDone = True Then
            ' No due date, and False leaves the request documents' own dates and notes unchanged.
            isDone = SaveDocumentBatchDataIntoDB(clsVariable, requestBatchData, invID, batchDate.Date, Nothing, "", "Auto Create Request Batch", False, resultText)
        End If
        If isDone = True Then
            isDone = ApproveAndConvertRequestBatchToPrepareBatch(clsVariable, clsVariable.DocCurrentStaffData.iStaffID, requestBatchData, prepareBatchData, resultText)
        End If
        If isDone = False Then
            Dim cancelText As String = ""
            ' The prepare batch is cancelled first, and only if it was created and is not
            ' cancelled already.
            If prepareBatchData IsNot Nothing AndAlso prepareBatchData.DocumentBatchID > 0 AndAlso prepareBatchData.BatchStatus <> 99 Then
                CancelBatchAndAllDocumentInBatch(clsVariable, clsVariable.DocCurrentStaffData.iStaffID, prepareBatchData, cancelText)
            End If
            ' Cancelling the request batch hands its request documents back. cancelText is
            ' discarded, so resultText still names the step that failed.
            CancelBatchAndAllDocumentInBatch(clsVariable, clsVariable.DocCurrentStaffData.iStaffID, requestBatchData, cancelText)
            Return False
        End If
        resultText = ""
        Return True
    End Function

    ''' <summary>
    ''' The batch date must not fall before the last transfer-stock (opening) document of the
    ''' inventory, nor on or before its last end-of-day stock count. When it does,
    ''' newDocumentBatchDate returns the first date allowed; otherwise batchDate.
    ''' </summary>
    Friend Function CheckValidDocumentBatchDateForSaveAndApprove(ByVal clsVariable As ClassGlobalVariable, ByVal batchInventoryID As Integer, ByVal batchDate As Date, _
                                                                 ByRef newDocumentBatchDate As Date, ByRef resultText As String) As Boolean
        Dim approveStockDate As Date
        ' A stock count date of Date.MinValue means the inventory has none.
        Dim lastStockCountDate As Date = InventorySQL.GetLastEndDayDocumentDate(clsVariable.DocDBUtil, clsVariable.DocConn, batchInventoryID, approveStockDate)
        Dim lastTransferStockDate As Date = InventorySQL.GetLastTransferStockOrCountStockDocumentDate(clsVariable.DocDBUtil, clsVariable.DocConn, batchInventoryID)
        Dim firstValidDate As Date = Date.MinValue
        If lastStockCountDate <> Date.MinValue Then
            ' The count day itself is closed: a count on day 10 makes day 11 the first valid date.
            firstValidDate = lastStockCountDate.Date.AddDays(1)
        End If
        ' The transfer-stock day itself is allowed. A transfer-stock document on day 12 moves the
        ' first valid date from 11 to 12. With no such document its date is MinValue, so it never
        ' wins.
        If lastTransferStockDate.Date > firstValidDate Then
            firstValidDate = lastTransferStockDate.Date
        End If
        ' Only the date part is compared. A batch on day 11 fails with newDocumentBatchDate day
        ' 12, while a batch on day 12 passes.
        If batchDate.Date < firstValidDate Then
            newDocumentBatchDate = firstValidDate
            resultText = "The batch date " & batchDate.ToString("yyyy-MM-dd") & " is before " & firstValidDate.ToString("yyyy-MM-dd") & _
                         ", the first day after the last stock count of this inventory."
            Return False
        End If
        newDocumentBatchDate = batchDate
        resultText = ""
        Return True
    End Function
#End Region

#Region "Batch rows, checks and matrix"
    ''' <summary>
    ''' A missing column or a null value gives Nothing (Date.MinValue), so optional date columns
    ''' never throw.
    ''' </summary>
    Private Function DateOrNothing(ByVal dr As DataRow, ByVal columnName As String) As Date
        If Not dr.Table.Columns.Contains(columnName) Then Return Nothing
        If IsDBNull(dr(columnName)) Then Return Nothing
        Return CDate(dr(columnName))
    End Function

    ''' <summary>
    ''' A prepare batch is not among the forms DocumentBatch_Data loads its transfer group for: load
    ''' it from the group's PrepareDocumentTypeID.
    ''' </summary>
    Private Sub SetPrepareBatchTransferProperty(ByVal clsVariable As ClassGlobalVariable, ByVal docBatchData As DocumentBatch_Data)
        ' Other forms keep the transfer group that SetBatchTypeAndProperty set. Only a prepare
        ' batch's group is replaced.
        If docBatchData.BatchForm = Document_Data.DocumentFormType.Form_PrepareMaterial Then
            docBatchData.BatchTransferProperty = DocumentTypeFromTransferGroup_Data.GetDocumentTransferGroupProperty(clsVariable.DocDBUtil, clsVariable.DocConn, docBatchData.BatchType, _
                                                                                                                     docBatchData.BatchForm, clsVariable.ProgramPropertyList)
        End If
    End Sub

    Private Sub SetBatchDataFromRow(ByVal clsVariable As ClassGlobalVariable, ByVal drBatch As DataRow, ByVal docBatchData As DocumentBatch_Data)
        With docBatchData
            ' The type must be set first, because SetPrepareBatchTransferProperty reads the form
            ' and type it sets.
            .SetBatchTypeAndProperty(clsVariable.DocDBUtil, clsVariable.DocConn, clsVariable.ProgramPropertyList, CInt(drBatch("BatchTypeID")))
            SetPrepareBatchTransferProperty(clsVariable, docBatchData)
            .BatchTypeName = CompareDocumentModule.TextOrEmpty(drBatch, "DocumentTypeName")
            .DocumentBatchID = CInt(drBatch("DocumentBatchID"))
            .DocumentShopID = CInt(drBatch("ShopID"))
            .BatchStatus = CInt(drBatch("BatchStatus"))
            .BatchInventoryID = CInt(CompareDocumentModule.ValueOrZero(drBatch, "BatchInvID"))
            .BatchDate = DateOrNothing(drBatch, "BatchDate")
            .BatchDeliveryDate = DateOrNothing(drBatch, "BatchDueDate")
            ' A batch still at status 0 has no number parts, so its number is left "".
            If .BatchStatus = 0 Then
                .BatchNumber = ""
            Else
                .BatchNumber = GetBatchDocumentHeader(clsVariable, drBatch("BatchTypeID"), drBatch("BatchYear"), drBatch("BatchMonth"), drBatch("BatchNumber"))
            End If
            .BatchName = CompareDocumentModule.TextOrEmpty(drBatch, "BatchName")
            .BatchNote = CompareDocumentModule.TextOrEmpty(drBatch, "BatchNote")
            .DocumentBatchRefID = CInt(CompareDocumentModule.ValueOrZero(drBatch, "BatchRefID"))
            .DocumentBatchRefShopID = CInt(CompareDocumentModule.ValueOrZero(drBatch, "BatchRefShopID"))
            .BatchRefNumber = ""
            .BatchRefStatus = 0
            ' When the batch was made from another batch, that batch's row is read to get its
            ' status and number.
            If .DocumentBatchRefID <> 0 Then
                Dim dtRefBatch As DataTable = DocumentBatchSQL.GetDocumentBatch(clsVariable.DocDBUtil, clsVariable.DocConn, .DocumentBatchRefID, .DocumentBatchRefShopID, clsVariable.DocLangID)
                If dtRefBatch.Rows.Count <> 0 Then
                    .BatchRefStatus = CInt(dtRefBatch.Rows(0)("BatchStatus"))
                    ' A reference batch still at status 0 has no number, so BatchRefNumber stays
                    ' "" while its status is still recorded.
                    If .BatchRefStatus <> 0 Then
                        .BatchRefNumber = GetBatchDocumentHeader(clsVariable, dtRefBatch.Rows(0)("BatchTypeID"), dtRefBatch.Rows(0)("BatchYear"), _
                                                                 dtRefBatch.Rows(0)("BatchMonth"), dtRefBatch.Rows(0)("BatchNumber"))
                    End If
                End If
            End If
            ' Staff IDs stay 0 for actions not yet taken, and the matching dates stay Nothing.
            .InsertBatchStaffID = CInt(CompareDocumentModule.ValueOrZero(drBatch, "InputBy"))
            .UpdateBatchStaffID = CInt(CompareDocumentModule.ValueOrZero(drBatch, "UpdateBy"))
            .ApproveBatchStaffID = CInt(CompareDocumentModule.ValueOrZero(drBatch, "ApproveBy"))
            .CancelBatchStaffID = CInt(CompareDocumentModule.ValueOrZero(drBatch, "VoidBy"))
            .AlreadyProcessBatch = CInt(CompareDocumentModule.ValueOrZero(drBatch, "AlreadyProcess"))
            .InsertBatchDate = DateOrNothing(drBatch, "InsertDate")
            .UpdateBatchDate = DateOrNothing(drBatch, "UpdateDate")
            .ApproveBatchDate = DateOrNothing(drBatch, "ApproveDate")
            .CancelBatchDate = DateOrNothing(drBatch, "CancelDate")
            ' A batch just loaded is a temp batch exactly when it is at status 0, and it starts
            ' with no unsaved change.
            .thisBatchInTemp = (.BatchStatus = 0)
            .ChangeUpdateDate = False
        End With
    End Sub

    ''' <summary>
    ''' Fills DocumentInBatchList from the documents of the batch and, with isListDocDetail, their
    ''' lines (through the document detail loader).
    ''' </summary>
    Private Function ListDocumentInBatch(ByVal clsVariable As ClassGlobalVariable, ByVal isListDocDetail As Boolean, ByVal docBatchData As DocumentBatch_Data, _
                                         ByRef resultText As String) As Boolean
        ' The staff ID is passed through to GetDocumentDataInBatch together with the batch and
        ' language.
        Dim dtDoc As DataTable = DocumentBatchSQL.GetDocumentDataInBatch(clsVariable.DocDBUtil, clsVariable.DocConn, docBatchData.DocumentBatchID, docBatchData.DocumentShopID, _
                                                                         clsVariable.DocLangID, "", clsVariable.DocCurrentStaffData.iStaffID)
        Dim docNumber As String
        Dim totalAmount As Decimal = 0
        ' The list is cleared first, so loading the same batch again does not duplicate its
        ' documents.
        docBatchData.DocumentInBatchList.Clear()
        For Each dr As DataRow In dtDoc.Rows
            ' Documents at status 0, or without a number, show "". The others get a number built
            ' from their own type header, year and month.
            If CInt(dr("DocumentStatus")) = 0 Or IsDBNull(dr("DocumentNumber")) Then
                docNumber = ""
            Else
                docNumber = pRoMiSeUtil.pRoMiSeUtil.GetDocumentHeader(CompareDocumentModule.TextOrEmpty(dr, "DocumentTypeHeader"), CInt(dr("DocumentYear")), CInt(dr("DocumentMonth")), _
                                                                      CStr(dr("DocumentNumber")), clsVariable.DocYearSettingType)
            End If
            ' Each row is added to the batch's list. Missing reference and to-inventory columns
            ' become 0, and missing names become "".
            DocumentInBatchDetail_Data.AddOrUpdateDocumentInBatchDetailData(docBatchData.DocumentInBatchList, -1, CInt(dr("DocumentID")), CInt(dr("ShopID")), _
                                CInt(CompareDocumentModule.ValueOrZero(dr, "DocumentIDRef")), CInt(CompareDocumentModule.ValueOrZero(dr, "DocIDRefShopID")), CInt(dr("DocumentTypeID")), _
                                DateOrNothing(dr, "DocumentDate"), DateOrNothing(dr, "DueDate"), CInt(dr("DocumentStatus")), CInt(CompareDocumentModule.ValueOrZero(dr, "DocumentReceiveBy")), _
                                CompareDocumentModule.TextOrEmpty(dr, "DocumentNote"), CInt(dr("ProductLevelID")), CompareDocumentModule.TextOrEmpty(dr, "InvName"), _
                                CInt(CompareDocumentModule.ValueOrZero(dr, "ToInvID")), CompareDocumentModule.TextOrEmpty(dr, "ToInvName"), docNumber)
        Next
        If isListDocDetail = True Then
            Dim detailDoc As Document_Data
            For Each docInBatch As DocumentInBatchDetail_Data In docBatchData.DocumentInBatchList
                detailDoc = New Document_Data
                detailDoc.DocumentTypeProperty = New DocumentTypeProperty_Data
                detailDoc.DocumentStatus = docInBatch.DocumentStatus
                ' Status 0 documents have their lines read through the temp-table path. This is
                ' the same status test SetMaterialAmountInDocument uses when writing lines.
                If DocumentModule.RefreshDocumentDetail(clsVariable, docInBatch.DocumentID, docInBatch.DocumentShopID, docInBatch.DocumentStatus = 0, detailDoc, resultText) = False Then
                    Return False
                End If
                DocumentInBatchDetail_Data.UpdateDocumentInBatchFromDocumentData(docInBatch, detailDoc, False, True)
                ' Primes the detail ID counter of the document from the lines just loaded, so
                ' GetMaxDocDetailID gives a new line an ID past them.
                docInBatch.SetMaxDocDetailID()
                For Each line As DocumentDetail_Data In docInBatch.DocDetailList
                    ' The total adds each line's Amount in its own unit across every document,
                    ' cancelled ones included. Without details it stays 0.
                    totalAmount += line.Amount
                Next
            Next
        End If
        docBatchData.TotalMaterialAmountInBatch = totalAmount
        Return True
    End Function

    ''' <summary>
    ''' Loads the first batch found by searchBatch, as a batch or (isMatrixForm) as a matrix. With
    ''' none, foundDocumentBatch is False and the returned batch has ID and status -1.
    ''' </summary>
    Private Function LoadFoundWorkingBatch(ByVal clsVariable As ClassGlobalVariable, ByVal searchBatch As Func(Of DataTable), ByVal isMatrixForm As Boolean, _
                                           ByRef foundDocumentBatch As Boolean, ByRef docBatchData As DocumentBatch_Data, _
                                           ByRef docBatchDataMatrixForm As DocumentBatchMatrixForm_Data, ByRef resultText As String) As Boolean
        Try
            ' The search runs inside the Try, so a query error returns False with its text.
            Dim dtBatch As DataTable = searchBatch()
            ' With no batch found, both outputs are given new objects with ID and status -1, and
            ' the matrix wraps the same batch object.
            If dtBatch.Rows.Count = 0 Then
                docBatchData = New DocumentBatch_Data
                docBatchData.BatchStatus = -1
                docBatchData.DocumentBatchID = -1
                docBatchDataMatrixForm = New DocumentBatchMatrixForm_Data
                docBatchDataMatrixForm.BatchData = docBatchData
                foundDocumentBatch = False
            Else
                ' Only the first row is used when the search returns several batches.
                Dim batchID As Integer = CInt(dtBatch.Rows(0)("DocumentBatchID"))
                Dim batchShopID As Integer = CInt(dtBatch.Rows(0)("ShopID"))
                If isMatrixForm = True Then
                    ' -1 as the old batch means nothing is released, because
                    ' LoadDocumentBatchDetail releases only positive IDs.
                    If LoadDocumentBatchDetailMatrixForm(clsVariable, batchID, batchShopID, -1, -1, docBatchDataMatrixForm, resultText) = False Then
                        Return False
                    End If
                Else
                    ' Documents are listed without their lines.
                    If LoadDocumentBatchDetail(clsVariable, batchID, batchShopID, -1, -1, True, False, docBatchData, resultText) = False Then
                        Return False
                    End If
                End If
                foundDocumentBatch = True
            End If
        Catch ex As Exception
            resultText = ex.ToString
            Return False
        End Try
        resultText = ""
        Return True
    End Function

    ''' <summary>
    ''' The documents to add are checked first (each must exist, not be cancelled and be in no
    ''' other batch); then they all get the batch ID in one transaction.
    ''' </summary>
    Private Function AddDocumentInBatchListIntoBatch(ByVal clsVariable As ClassGlobalVariable, ByVal addList As List(Of DocumentInBatchDetail_Data), _
                                                     ByRef docBatchData As DocumentBatch_Data, ByRef addIndexInBatch() As Integer, ByRef resultText As String) As Boolean
        ' The index array is set empty first, so every early exit returns an empty array.
        addIndexInBatch = New Integer() {}
        If CheckBatchIsWorking(docBatchData, "Add Document In Batch", resultText) = False Then
            Return False
        End If
        Dim newDocList As New List(Of DocumentInBatchDetail_Data)
        Dim dtDoc As DataTable
        Dim inBatchID, inBatchShopID As Integer
        Try
            For Each docInBatch As DocumentInBatchDetail_Data In addList
                ' A document already in the batch, or repeated in the add list, is skipped without
                ' error.
                If DocumentInBatchDetail_Data.IsDocumentExistInBatch(docBatchData.DocumentInBatchList, docInBatch.DocumentID, docInBatch.DocumentShopID) = True Or _
                   DocumentInBatchDetail_Data.IsDocumentExistInBatch(newDocList, docInBatch.DocumentID, docInBatch.DocumentShopID) = True Then
                    Continue For
                End If
                ' Each document is read again from the database, so its status and batch come from
                ' the stored row, not from the data passed in.
                dtDoc = InventorySQL.GetDocument(clsVariable.DocDBUtil, clsVariable.DocConn, docInBatch.DocumentID, docInBatch.DocumentShopID, clsVariable.DocLangID)
                If dtDoc.Rows.Count = 0 Then
                    resultText = "Add Document In Batch : DocumentID = " & docInBatch.DocumentID & ", ShopID = " & docInBatch.DocumentShopID & " is not found."
                    Return False
                End If
                ' Status 99 documents cannot be added. The message uses the number from the add
                ' list, which may be empty.
                If CInt(dtDoc.Rows(0)("DocumentStatus")) = 99 Then
                    resultText = "Add Document In Batch : document " & docInBatch.DocumentNumber & " is cancelled."
                    Return False
                End If
                inBatchID = CInt(CompareDocumentModule.ValueOrZero(dtDoc.Rows(0), "DocumentBatchID"))
                inBatchShopID = CInt(CompareDocumentModule.ValueOrZero(dtDoc.Rows(0), "DocumentBatchShopID"))
                ' A document may be added when it is in no batch (0,0) or already belongs to this
                ' very batch in the database. Any other batch stops the whole call.
                If Not (inBatchID = 0 And inBatchShopID = 0) And Not (inBatchID = docBatchData.DocumentBatchID And inBatchShopID = docBatchData.DocumentShopID) Then
                    resultText = "Add Document In Batch : document " & docInBatch.DocumentNumber & " is already in another batch."
                    Return False
                End If
                ' The detail takes the stored status, which later decides approval and the
                ' temp-table path.
                docInBatch.DocumentStatus = CInt(dtDoc.Rows(0)("DocumentStatus"))
                newDocList.Add(docInBatch)
            Next
        Catch ex As Exception
            resultText = ex.ToString
            Return False
        End Try
        ' When every document was skipped there is nothing to write, and the call succeeds with no
        ' indexes.
        If newDocList.Count = 0 Then
            resultText = ""
            Return True
        End If

        Dim updateDate As String = FormatDateTimeForMySQL(GetServerCurrentDateTime(clsVariable.DocDBUtil, clsVariable.DocConn))
        ' All batch IDs are written in one transaction, so either every new document joins the
        ' batch or none does.
        Dim dbTrans As MySqlTransaction = clsVariable.DocConn.BeginTransaction(IsolationLevel.Serializable)
        Try
            For Each docInBatch As DocumentInBatchDetail_Data In newDocList
                DocumentBatchSQL.UpdateBatchIDInDocument(clsVariable.DocDBUtil, clsVariable.DocConn, dbTrans, docInBatch.DocumentID, docInBatch.DocumentShopID, _
                                                         docBatchData.DocumentBatchID, docBatchData.DocumentShopID, updateDate)
            Next
            dbTrans.Commit()
        Catch ex As Exception
            resultText = ex.ToString
            dbTrans.Rollback()
            Return False
        End Try
        ' The indexes point at the end of the list. A batch with 3 documents that gets 2 more
        ' returns {3, 4}.
        ReDim addIndexInBatch(newDocList.Count - 1)
        For i As Integer = 0 To newDocList.Count - 1
            docBatchData.DocumentInBatchList.Add(newDocList(i))
            addIndexInBatch(i) = docBatchData.DocumentInBatchList.Count - 1
        Next
        docBatchData.ChangeUpdateDate = True
        resultText = ""
        Return True
    End Function

    ''' <summary>
    ''' Documents can be added, removed or changed only in a created batch that is new or saved.
    ''' </summary>
    Private Function CheckBatchIsWorking(ByVal docBatchData As DocumentBatch_Data, ByVal actionText As String, ByRef resultText As String) As Boolean
        ' A batch is created when it exists and has a positive ID.
        If docBatchData Is Nothing OrElse docBatchData.DocumentBatchID <= 0 Then
            resultText = actionText & " : the batch is not created yet."
            Return False
        End If
        ' Any status other than 0 and 1, such as 2 or 99, counts as approved or cancelled.
        If docBatchData.BatchStatus <> 0 And docBatchData.BatchStatus <> 1 Then
            resultText = actionText & " : the batch is already approved or cancelled."
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Only a saved batch (status 1) can be approved.
    ''' </summary>
    Friend Function CheckBatchCanApprove(ByVal docBatchData As DocumentBatch_Data, ByVal actionText As String, ByRef resultText As String) As Boolean
        If CheckBatchIsWorking(docBatchData, actionText, resultText) = False Then
            Return False
        End If
        ' After the working check only status 0 or 1 can remain, so this leaves 1.
        If docBatchData.BatchStatus = 0 Then
            resultText = actionText & " : save the batch before approving it."
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' In one transaction approves the working (status 1) documents of the batch and the batch
    ''' itself on batchDate, then sets the same in memory.
    ''' </summary>
    Private Function ApproveBatchAndWorkingDocument(ByVal clsVariable As ClassGlobalVariable, ByVal approveStaffID As Integer, ByVal batchDate As Date, _
                                                    ByVal docBatchData As DocumentBatch_Data, ByRef resultText As String) As Boolean
        ' The approval time comes from the server clock, while the document date and batch date
        ' use batchDate.
        Dim approveDateTime As Date = GetServerCurrentDateTime(clsVariable.DocDBUtil, clsVariable.DocConn)
        Dim approveDateTimeText As String = FormatDateTimeForMySQL(approveDateTime)
        Dim batchDateText As String = FormatDateForMySQL(batchDate)
        Dim dbTrans As MySqlTransaction = clsVariable.DocConn.BeginTransaction(IsolationLevel.Serializable)
        Try
            For Each docInBatch As DocumentInBatchDetail_Data In docBatchData.DocumentInBatchList
                ' Only saved documents are approved. Status 0, 2 and 99 documents are passed over,
                ' both here and in memory below.
                If docInBatch.DocumentStatus = 1 Then
                    InventorySQL.ApproveDocument(clsVariable.DocDBUtil, clsVariable.DocConn, dbTrans, docInBatch.DocumentID, docInBatch.DocumentShopID, batchDateText, _
                                                 approveStaffID, approveDateTimeText, clsVariable.HasIsUpdateDocDetailField)
                End If
            Next
            ' The batch is approved last in the same transaction, so a document that fails also
            ' leaves the batch unapproved.
            DocumentBatchSQL.ApproveDocumentBatch(clsVariable.DocDBUtil, clsVariable.DocConn, dbTrans, docBatchData.DocumentBatchID, docBatchData.DocumentShopID, _
                                                  batchDateText, approveStaffID, approveDateTimeText)
            dbTrans.Commit()
        Catch ex As Exception
            resultText = ex.ToString
            dbTrans.Rollback()
            ' As in the cancel, the error is logged after the rollback so the log row is kept.
            InsertErrorDetail(clsVariable.DocDBUtil, clsVariable.DocConn, "Error When Approve Document Batch : DocumentBatchID = " & docBatchData.DocumentBatchID & _
                              ", ShopID = " & docBatchData.DocumentShopID & vbLf & ex.ToString)
            Return False
        End Try
        For Each docInBatch As DocumentInBatchDetail_Data In docBatchData.DocumentInBatchList
            If docInBatch.DocumentStatus = 1 Then
                ' Memory mirrors the committed change: status 1 documents become 2, dated
                ' batchDate.
                docInBatch.DocumentStatus = 2
                docInBatch.DocumentDate = batchDate
            End If
        Next
        docBatchData.BatchStatus = 2
        docBatchData.BatchDate = batchDate
        docBatchData.ApproveBatchStaffID = approveStaffID
        docBatchData.ApproveBatchDate = approveDateTime
        docBatchData.ChangeUpdateDate = False
        resultText = ""
        Return True
    End Function

    ''' <summary>
    ''' The date a batch is approved on: today on the server when its type says so, else the batch
    ''' date (the same rule as the matrix approval of the facade).
    ''' </summary>
    Private Function GetApproveDateOfBatch(ByVal clsVariable As ClassGlobalVariable, ByVal docBatchData As DocumentBatch_Data) As Date
        ' A batch with no type property falls back to its batch date.
        If docBatchData.BatchDocumentTypeProperty IsNot Nothing AndAlso docBatchData.BatchDocumentTypeProperty.DocumentDateAsCurrentDateWhenApproveDate = True Then
            Return GetServerCurrentDateTime(clsVariable.DocDBUtil, clsVariable.DocConn).Date
        End If
        Return docBatchData.BatchDate
    End Function

    ''' <summary>
    ''' Display amount = small amount * UnitLargeRatio / UnitSmallRatio (24 pieces, 1 box = 12
    ''' pieces: 2 boxes), and back.
    ''' </summary>
    Friend Function GetDisplayRatio(ByVal materialData As MaterialDisplayDetail_Data) As Decimal
        ' A small ratio of 0 would divide by zero, so the large ratio is used alone.
        If materialData.UnitSmallRatio = 0 Then
            Return materialData.UnitLargeRatio
        End If
        ' With UnitLargeRatio 1 and UnitSmallRatio 12, the ratio is 1/12, so 24 pieces show as 2
        ' boxes.
        Return materialData.UnitLargeRatio / materialData.UnitSmallRatio
    End Function

    Private Function ConvertDisplayAmountToSmallAmount(ByVal materialData As MaterialDisplayDetail_Data, ByVal displayAmount As Decimal) As Decimal
        Dim displayRatio As Decimal = GetDisplayRatio(materialData)
        ' A ratio of 0 would divide by zero, so the amount is kept as it is, 1:1.
        If displayRatio = 0 Then
            Return displayAmount
        End If
        Return displayAmount / displayRatio
    End Function

    Private Function FindMaterialInMatrix(ByVal matrixData As DocumentBatchMatrixForm_Data, ByVal materialID As Integer, ByVal unitLargeID As Integer, _
                                          ByVal groupToOneUnit As Boolean) As MaterialInBatchMatrix_Data
        For Each matrixRow As MaterialInBatchMatrix_Data In matrixData.MaterialInMatrixList
            ' With groupToOneUnit the unit is ignored and the first row of the material matches.
            ' Otherwise both material and large unit must match.
            If matrixRow.MaterialData.MaterialID = materialID And (groupToOneUnit = True Or matrixRow.MaterialData.UnitLargeID = unitLargeID) Then
                Return matrixRow
            End If
        Next
        Return Nothing
    End Function

    Private Function NewMaterialAmountForInventory(ByVal matrixData As DocumentBatchMatrixForm_Data, ByVal invID As Integer, ByVal materialData As MaterialDisplayDetail_Data, _
                                                   ByVal smallAmount As Decimal) As MaterialAmountPerInventory_Data
        Dim invCode As String = ""
        Dim invName As String = ""
        ' The code and name come from the matrix's inventory list. An inventory not in it gets ""
        ' for both.
        For Each inv As ListInventory_Data In matrixData.InventoryListInBatch
            If inv.InventoryID = invID Then
                invCode = inv.InventoryCode
                invName = inv.InventoryName
                Exit For
            End If
        Next
        Dim displayRatio As Decimal = GetDisplayRatio(materialData)
        ' The display amount is smallAmount times the display ratio: 24 pieces at 1/12 give 2.
        Return MaterialAmountPerInventory_Data.NewMaterialAmountPerInventory(invID, invCode, invName, materialData.MaterialID, materialData.MaterialCode, materialData.MaterialName, _
                                                                             smallAmount * displayRatio, smallAmount, materialData.UnitSmallID, materialData.UnitLargeID, _
                                                                             materialData.UnitLargeName, displayRatio, materialData.MaterialTaxType)
    End Function

    Friend Sub SumMaterialAmountInMatrixRow(ByVal matrixRow As MaterialInBatchMatrix_Data)
        ' The total is the sum of the small amounts of all cells, converted to the display unit
        ' once, at the end.
        matrixRow.TotalSmallAmount = 0
        For Each amountInInventory As MaterialAmountPerInventory_Data In matrixRow.MaterialInInventoryList
            matrixRow.TotalSmallAmount += amountInInventory.UnitSmallAmount
        Next
        matrixRow.TotalDisplayAmount = matrixRow.TotalSmallAmount * GetDisplayRatio(matrixRow.MaterialData)
    End Sub

    ''' <summary>
    ''' Builds the inventories and material rows of the matrix from the documents (not cancelled) of
    ''' matrixData.BatchData and their lines.
    ''' </summary>
    Private Sub SetMatrixFromDocumentInBatch(ByVal clsVariable As ClassGlobalVariable, ByVal matrixData As DocumentBatchMatrixForm_Data)
        Dim batchData As DocumentBatch_Data = matrixData.BatchData
        ' Read once and used for building rows, finding them and summing cells, so all three group
        ' lines the same way.
        Dim groupToOneUnit As Boolean = batchData.BatchTransferProperty.GroupMaterialToOneUnitWhenCreatePrepareDocument
        Dim invIDText As String = ""
        Dim materialIDText As String = ""
        matrixData.InventoryListInBatch = New List(Of ListInventory_Data)
        matrixData.MaterialInMatrixList = New List(Of MaterialInBatchMatrix_Data)
        For Each docInBatch As DocumentInBatchDetail_Data In batchData.DocumentInBatchList
            If docInBatch.DocumentStatus <> 99 Then
                If matrixData.IsInventoryDataExist(docInBatch.DocumentToInventoryID) = False Then
                    ' Each destination inventory appears once in the list, in the order its first
                    ' live document appears. Its code is filled in below.
                    matrixData.InventoryListInBatch.Add(ListInventory_Data.NewListInventory(docInBatch.DocumentToInventoryID, "", docInBatch.DocumentToInventoryName))
                    invIDText &= docInBatch.DocumentToInventoryID & ", "
                End If
                For Each line As DocumentDetail_Data In docInBatch.DocDetailList
                    ' Both sides are wrapped in ", " so an ID cannot match part of another. With
                    ' "12, " collected, material 2 looks for ", 2, " in ", 12, ", finds nothing,
                    ' and is added.
                    If InStr(", " & materialIDText, ", " & line.MaterialID & ", ") = 0 Then
                        materialIDText &= line.MaterialID & ", "
                    End If
                Next
            End If
        Next
        If invIDText <> "" Then
            ' Codes and names come from one query. An inventory missing there keeps an empty code
            ' and the name from its document.
            Dim dtInv As DataTable = DocumentBatchSQL.GetGroupOfInventoryDetail(clsVariable.DocDBUtil, clsVariable.DocConn, Mid(invIDText, 1, Len(invIDText) - 2))
            Dim invRows() As DataRow
            For Each inv As ListInventory_Data In matrixData.InventoryListInBatch
                invRows = dtInv.Select("InventoryID = " & inv.InventoryID)
                If invRows.Length <> 0 Then
                    inv.InventoryCode = CStr(invRows(0)("InventoryCode"))
                    inv.InventoryName = CStr(invRows(0)("InventoryName"))
                End If
            Next
        End If
        ' With no lines at all the matrix has inventories but no rows, and the stock step is
        ' skipped too.
        If materialIDText = "" Then
            Exit Sub
        End If
        materialIDText = Mid(materialIDText, 1, Len(materialIDText) - 2)

        'One row per material (and unit), its unit from the unit setting of the batch type
        Dim dtUnit As DataTable = DocumentBatchSQL.GetMaterialDisplayUnit(clsVariable.DocDBUtil, clsVariable.DocConn, materialIDText, _
                                                                          DocumentModule.ReturnDocumentTypeForUnitSetting(batchData.BatchForm, batchData.BatchType), _
                                                                          groupToOneUnit, True, CStr(clsVariable.DocCurrentStaffData.iStaffID))
        Dim unitRows() As DataRow
        Dim matrixRow As MaterialInBatchMatrix_Data
        For Each docInBatch As DocumentInBatchDetail_Data In batchData.DocumentInBatchList
            If docInBatch.DocumentStatus = 99 Then Continue For
            For Each line As DocumentDetail_Data In docInBatch.DocDetailList
                ' A material, or material and unit, that already has a row is skipped, so each
                ' gets one row, built from its first line.
                If FindMaterialInMatrix(matrixData, line.MaterialID, line.UnitID, groupToOneUnit) IsNot Nothing Then Continue For
                If groupToOneUnit = True Then
                    unitRows = dtUnit.Select("MaterialID = " & line.MaterialID)
                Else
                    unitRows = dtUnit.Select("MaterialID = " & line.MaterialID & " AND UnitLargeID = " & line.UnitID)
                End If
                ' Row units come from the unit setting when a row is found there.
                If unitRows.Length <> 0 Then
                    matrixRow = MaterialInBatchMatrix_Data.NewMaterialBatchInMatrix(line.MaterialID, CStr(unitRows(0)("MaterialCode")), CStr(unitRows(0)("MaterialName")), _
                                    CInt(unitRows(0)("UnitSmallID")), CInt(unitRows(0)("UnitLargeID")), CompareDocumentModule.TextOrEmpty(unitRows(0), "UnitSmallName"), _
                                    CompareDocumentModule.TextOrEmpty(unitRows(0), "UnitLargeName"), CDec(unitRows(0)("UnitSmallRatio")), CDec(unitRows(0)("UnitLargeRatio")), _
                                    CInt(unitRows(0)("MaterialTaxType")))
                ElseIf line.Amount <> 0 And line.UnitSmallAmount <> 0 Then
                    matrixRow = MaterialInBatchMatrix_Data.NewMaterialBatchInMatrix(line.MaterialID, line.MaterialCode, line.MaterialName, line.UnitSmallID, line.UnitID, "", _
                                                                                    line.UnitName, line.UnitSmallAmount, line.Amount, line.MaterialVATType)
                Else
                    ' With neither source the ratios are 1 and 1, so the display amount equals the
                    ' small amount.
                    matrixRow = MaterialInBatchMatrix_Data.NewMaterialBatchInMatrix(line.MaterialID, line.MaterialCode, line.MaterialName, line.UnitSmallID, line.UnitID, "", _
                                                                                    line.UnitName, 1, 1, line.MaterialVATType)
                End If
                matrixData.MaterialInMatrixList.Add(matrixRow)
            Next
        Next

        'Amount of each row for each inventory
        Dim smallAmount As Decimal
        ' Every row gets a cell for every inventory, zero cells included, so the matrix has no
        ' gaps.
        For Each matrixRow In matrixData.MaterialInMatrixList
            For Each inv As ListInventory_Data In matrixData.InventoryListInBatch
                smallAmount = 0
                For Each docInBatch As DocumentInBatchDetail_Data In batchData.DocumentInBatchList
                    ' Only live documents sent to this inventory count. Two documents for the same
                    ' inventory add up into one cell.
                    If docInBatch.DocumentStatus = 99 Or docInBatch.DocumentToInventoryID <> inv.InventoryID Then Continue For
                    For Each line As DocumentDetail_Data In docInBatch.DocDetailList
                        ' In group mode lines in any unit add together. This works because the sum
                        ' is made in the small unit.
                        If line.MaterialID = matrixRow.MaterialData.MaterialID And (groupToOneUnit = True Or line.UnitID = matrixRow.MaterialData.UnitLargeID) Then
                            smallAmount += line.UnitSmallAmount
                        End If
                    Next
                Next
                matrixRow.MaterialInInventoryList.Add(NewMaterialAmountForInventory(matrixData, inv.InventoryID, matrixRow.MaterialData, smallAmount))
            Next
            SumMaterialAmountInMatrixRow(matrixRow)
        Next

        'Current stock of the batch inventory
        If batchData.BatchTransferProperty.DisplayCurrentStockInMatrix = True Then
            ' Stock is read on the approval date. Rows are matched by material only, so with one
            ' row per unit every row of a material shows the same stock.
            Dim dtStock As DataTable = InventorySQL.GetCurrentStockForMaterial(clsVariable.DocDBUtil, clsVariable.DocConn, GetApproveDateOfBatch(clsVariable, batchData), _
                                                                               batchData.BatchInventoryID, materialIDText)
            Dim stockRows() As DataRow
            For Each matrixRow In matrixData.MaterialInMatrixList
                stockRows = dtStock.Select("MaterialID = " & matrixRow.MaterialData.MaterialID)
                If stockRows.Length <> 0 Then
                    ' The stock is kept in the small unit and converted with the same ratio as the
                    ' amounts.
                    matrixRow.CurrentSmallAmount = CompareDocumentModule.ValueOrZero(stockRows(0), "CurrentAmount")
                    matrixRow.CurrentDisplayAmount = matrixRow.CurrentSmallAmount * GetDisplayRatio(matrixRow.MaterialData)
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Writes the new amount of a matrix row into the document of one inventory: the first line of
    ''' the material (in the row's unit unless the group puts the material in one unit) takes the
    ''' amount in the row's unit, other such lines go to zero; with no line a new one is inserted.
    ''' </summary>
    Private Sub SetMaterialAmountInDocument(ByVal clsVariable As ClassGlobalVariable, ByVal dbTrans As MySqlTransaction, ByVal docInBatch As DocumentInBatchDetail_Data, _
                                            ByVal materialData As MaterialDisplayDetail_Data, ByVal amount As Decimal, ByVal smallAmount As Decimal, ByVal groupToOneUnit As Boolean)
        ' Lines of a status 0 document are written to the temp table, and lines of others to the
        ' stored document.
        Dim isInTempTable As Boolean = (docInBatch.DocumentStatus = 0)
        Dim isFirstLine As Boolean = True
        For Each line As DocumentDetail_Data In docInBatch.DocDetailList
            ' Matching follows FindMaterialInMatrix. In group mode, lines of the material in every
            ' unit match.
            If line.MaterialID = materialData.MaterialID And (groupToOneUnit = True Or line.UnitID = materialData.UnitLargeID) Then
                If isFirstLine = True Then
                    ' The first line is moved to the row's unit and gets the new amount. With two
                    ' lines of material 5, one in boxes and one in pieces, the first holds the
                    ' total and the second drops to 0.
                    line.Amount = amount
                    line.UnitSmallAmount = smallAmount
                    line.UnitID = materialData.UnitLargeID
                    line.UnitSmallID = materialData.UnitSmallID
                    line.UnitName = materialData.UnitLargeName
                    isFirstLine = False
                Else
                    line.Amount = 0
                    line.UnitSmallAmount = 0
                End If
                ' Every matched line is written, the zeroed ones too, and all its other fields are
                ' sent back as they are.
                InventorySQL.UpdateDocumentDetail(clsVariable.DocDBUtil, clsVariable.DocConn, dbTrans, clsVariable.dtDocDetailField, docInBatch.DocumentID, docInBatch.DocumentShopID, _
                                                  line.DocDetailID, line.MaterialID, line.Amount, line.DiscountPercent, line.DiscountAmount, line.PricePerUnit, line.MarkUpPercent, _
                                                  line.PricePerUnitBeforeMark, line.MaterialVAT, line.MaterialVATType, line.UnitSmallID, line.UnitID, line.UnitName, line.UnitSmallAmount, _
                                                  line.MaterialNetPrice, line.SupplierMaterialCode, line.DeliveryCost, line.DeliveryCost2, line.ExtraValue1, line.ExtraValue2, _
                                                  line.ExtraValue3, line.ExtraValue4, line.ExtraValue5, line.ExtraText1, line.ExtraText2, line.ExtraText3, line.ExtraText4, _
                                                  line.ExtraText5, isInTempTable)
            End If
        Next
        ' No line of the material matched, so a new line is inserted with the amount and the row's
        ' unit, and other values 0 or empty.
        If isFirstLine = True Then
            ' The ID comes from GetMaxDocDetailID, which SetMaxDocDetailID primed when the lines
            ' were loaded.
            Dim docDetailID As Integer = docInBatch.GetMaxDocDetailID()
            InventorySQL.InsertGroupOfDocumentDetail(clsVariable.DocDBUtil, clsVariable.DocConn, dbTrans, clsVariable.dtDocDetailField, _
                            InventorySQL.StringForAddNewDocumentDetail(clsVariable.dtDocDetailField, docInBatch.DocumentID, docInBatch.DocumentShopID, docDetailID, _
                                    materialData.MaterialID, amount, 0, 0, 0, 0, 0, 0, materialData.MaterialTaxType, materialData.UnitSmallID, materialData.UnitLargeID, _
                                    materialData.UnitLargeName, smallAmount, 0, 0, 0, 0, 0, 1, "", 0, 0, 0, 0, 0, 0, 0, "", "", "", "", "", 0, 0), isInTempTable)
            ' The new line is also added to the in-memory list, so a second change for this
            ' material and inventory finds it and updates it instead of inserting again.
            DocumentDetail_Data.AddOrUpdateDocDetailData(docInBatch.DocDetailList, -1, docInBatch.DocumentID, docInBatch.DocumentShopID, docDetailID, 0, materialData.MaterialID, _
                                                         materialData.MaterialCode, materialData.MaterialName, materialData.MaterialTaxType, materialData.UnitLargeName, _
                                                         materialData.UnitLargeID, materialData.UnitSmallID, amount, 0, 0, 0, 0, 0, 0, 0, 0, 0, smallAmount, _
                                                         0, 0, 0, 0, 0, 1, 0, 0, 0, 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, "", "", "", "", "", 0, 0)
        End If
    End Sub
#End Region

End Module
