Imports MySql.Data.MySqlClient
Imports pRoMiSeUtil.pRoMiSeUtil
Imports POSDBSQLFront.POSUtilSQL

''' <summary>
''' A transfer batch refers to approved batches (prepare batches) through DocumentBatchLink. Each
''' destination inventory found in the documents of those batches, or in a transfer document of the
''' batch, gets one DocumentWithCompareMaterial_Data: its transfer document (when made) compared
''' with what the referred documents hold for that inventory. The link functions here serve the PO
''' batch as well.
''' </summary>
Module TransferDocumentFromBatchModule

#Region "Transfer Batch"
    ''' <summary>
    ''' Creates the batch row through CreateNewDocumentBatch and sets the batch type, its property
    ''' and the list of batch types it may refer to.
    ''' </summary>
    Friend Function CreateNewTransferBatch(ByVal clsVariable As ClassGlobalVariable, ByVal batchTypeID As Integer, ByVal invID As Integer, _
                                           ByRef transferFromBatch As TransferDocumentFromBatch_Data, ByRef resultText As String) As Boolean
        ' transferFromBatch is replaced with a new object before anything is written, so a caller
        ' that passes in an older object gets a fresh one back even when creation fails. No
        ' referred batches or compare entries are loaded here; those come later through
        ' AddPrepareBatchReferenceLinkToTransferBatch or LoadTransferFromDocumentBatch.
        transferFromBatch = New TransferDocumentFromBatch_Data
        ' CreateNewDocumentBatch fills transferFromBatch.TransferBatch directly. Its error text is
        ' prefixed with "Create Transfer Batch : " so the caller can tell this step failed; the
        ' load function below passes errors on without a prefix.
        If DocumentBatchModule.CreateNewDocumentBatch(clsVariable, batchTypeID, invID, 0, 0, "", transferFromBatch.TransferBatch, resultText) = False Then
            resultText = "Create Transfer Batch : " & resultText
            Return False
        End If
        ' This runs only after the batch row exists. It sets ReferFromBatchType, which every later
        ' step reads: ReloadReferFromBatch, the refresh and the add and remove checks.
        transferFromBatch.SetBatchTypeAndProperty(clsVariable.DocDBUtil, clsVariable.DocConn, clsVariable.ProgramPropertyList, batchTypeID)
        resultText = ""
        Return True
    End Function

    ''' <summary>
    ''' Loads the transfer batch (the old batch is released by the batch load), the batches it refers
    ''' to, and one compare entry per destination inventory.
    ''' </summary>
    Friend Function LoadTransferFromDocumentBatch(ByVal clsVariable As ClassGlobalVariable, ByVal docBatchID As Integer, ByVal docShopID As Integer, _
                                                  ByVal oldDocBatchID As Integer, ByVal oldDocShopID As Integer, _
                                                  ByRef transferFromBatch As TransferDocumentFromBatch_Data, ByRef resultText As String) As Boolean
        ' A new object is built for each load, so no referred batch, inventory or compare entry
        ' from a previously loaded batch survives into this one.
        transferFromBatch = New TransferDocumentFromBatch_Data
        ' The old batch ID and shop are handed to the batch load together with the new ones. On
        ' failure, resultText from the load is returned unchanged.
        If DocumentBatchModule.LoadDocumentBatchDetail(clsVariable, docBatchID, docShopID, oldDocBatchID, oldDocShopID, True, False, _
                                                       transferFromBatch.TransferBatch, resultText) = False Then
            Return False
        End If
        ' The batch type is known only after the load, so the refer-from types must be set at this
        ' point and not before. ReloadReferFromBatch depends on them.
        transferFromBatch.SetBatchTypeAndProperty(clsVariable.DocDBUtil, clsVariable.DocConn, clsVariable.ProgramPropertyList, transferFromBatch.TransferBatch.BatchType)
        ' The result of the whole load is ReloadReferFromBatch's. It fills SelectReferFromBatch
        ' and then rebuilds the entries of all inventories, because it passes "".
        Return ReloadReferFromBatch(clsVariable, transferFromBatch, resultText)
    End Function

    ''' <summary>
    ''' Rebuilds InventoryListInBatch, the compare entries of the inventories in refreshToInvID (a
    ''' comma-separated list; "" means every inventory) and MaterialInPrepareList. Entries of other
    ''' inventories are kept as they are.
    ''' </summary>
    Friend Function RefreshTransferFromDocumentBatchDetailInBatchFromInvID(ByVal clsVariable As ClassGlobalVariable, ByVal refreshToInvID As String, _
                                                                           ByRef transferFromBatch As TransferDocumentFromBatch_Data, ByRef resultText As String) As Boolean
        Dim transferBatch As DocumentBatch_Data = transferFromBatch.TransferBatch
        Try
            Dim refreshInvID As New List(Of Integer)
            ' Each comma piece is kept only if IsNumeric accepts it, and other pieces are dropped
            ' without an error. For example, "3, 5,x" gives {3, 5}. A list in which no piece is
            ' numeric leaves refreshInvID empty, which below means the same as "": every inventory
            ' is rebuilt.
            If refreshToInvID IsNot Nothing AndAlso refreshToInvID.Trim <> "" Then
                For Each strInvID As String In refreshToInvID.Split(","c)
                    If IsNumeric(strInvID) Then refreshInvID.Add(CInt(strInvID))
                Next
            End If

            ' Destination inventories of the referred batches, then those of the transfer
            ' documents already in this batch.
            Dim invIDs As New List(Of Integer)
            ' With no referred batches, only the transfer documents already in the batch
            ' contribute destination inventories.
            If transferFromBatch.SelectReferFromBatch.Count > 0 Then
                ' The two arrays are parallel by index, and each holds Count elements, because VB
                ' array bounds are upper indexes.
                Dim referBatchID(transferFromBatch.SelectReferFromBatch.Count - 1) As Integer
                Dim referBatchShopID(transferFromBatch.SelectReferFromBatch.Count - 1) As Integer
                For i As Integer = 0 To transferFromBatch.SelectReferFromBatch.Count - 1
                    referBatchID(i) = transferFromBatch.SelectReferFromBatch(i).DocumentBatchID
                    referBatchShopID(i) = transferFromBatch.SelectReferFromBatch(i).DocumentShopID
                Next
                Dim dtReferInv As DataTable = DocumentBatchSQL.GetInvIDFromGroupOfDocumentBatch(clsVariable.DocDBUtil, clsVariable.DocConn, referBatchID, referBatchShopID, _
                                                                                                transferFromBatch.ReferFromBatchType, True, clsVariable.DocCurrentStaffData.iStaffID)
                For Each dr As DataRow In dtReferInv.Rows
                    ' Rows with a null InventoryID are skipped, and each ID is added once, in the
                    ' order it first appears.
                    If Not IsDBNull(dr("InventoryID")) AndAlso Not invIDs.Contains(CInt(dr("InventoryID"))) Then invIDs.Add(CInt(dr("InventoryID")))
                Next
            End If
            ' Only transfer documents of the batch's own type with statuses 0 to 4 are read. A
            ' document with any other status adds no inventory here and is not matched to an entry
            ' below.
            Dim dtTransferDoc As DataTable = InventorySQL.GetDocumentFromBatch(clsVariable.DocDBUtil, clsVariable.DocConn, transferBatch.DocumentBatchID, transferBatch.DocumentShopID, _
                                                                               CStr(transferBatch.BatchType), "0, 1, 2, 3, 4")
            For Each dr As DataRow In dtTransferDoc.Rows
                If Not invIDs.Contains(CInt(dr("ToInvID"))) Then invIDs.Add(CInt(dr("ToInvID")))
            Next

            ' "-1" keeps the SQL list from being empty when nothing was found. Otherwise
            ' String.Join gives, for example, "4, 7".
            Dim groupOfInvID As String = "-1"
            If invIDs.Count > 0 Then groupOfInvID = String.Join(", ", invIDs)
            Dim dtInventory As DataTable = DocumentBatchSQL.GetGroupOfInventoryDetail(clsVariable.DocDBUtil, clsVariable.DocConn, groupOfInvID)
            ' InventoryListInBatch is rebuilt from scratch, in the row order of dtInventory rather
            ' than the order of invIDs. Entries are created in this same order.
            transferFromBatch.InventoryListInBatch = New List(Of ListInventory_Data)
            For Each dr As DataRow In dtInventory.Rows
                transferFromBatch.InventoryListInBatch.Add(ListInventory_Data.NewListInventory(CInt(dr("InventoryID")), CStr(dr("InventoryCode")), CStr(dr("InventoryName"))))
            Next

            ' transferForm is used only for entries that have no transfer document yet.
            ' compareType comes from the first referred type alone, so FirstTypeID returns 0 when
            ' ReferFromBatchType is empty.
            Dim transferForm As Document_Data.DocumentFormType = Document_Data.GetDocumentFrom(clsVariable.DocDBUtil, clsVariable.DocConn, transferBatch.BatchType, New DocumentTypeProperty_Data)
            Dim compareType As Integer = DocumentWithCompareMaterial_Data.GetCompareAmountFromType( _
                                            Document_Data.GetDocumentFrom(clsVariable.DocDBUtil, clsVariable.DocConn, FirstTypeID(transferFromBatch.ReferFromBatchType), New DocumentTypeProperty_Data))
            Dim newList As New List(Of DocumentWithCompareMaterial_Data)
            For Each inv As ListInventory_Data In transferFromBatch.InventoryListInBatch
                Dim entry As DocumentWithCompareMaterial_Data = Nothing
                ' An old entry is reused only when a refresh list was given and this inventory is
                ' not on it. For example, with refresh "5" and inventories 4 and 5, the entry for
                ' 4 is kept and the entry for 5 is rebuilt. An inventory that had no old entry
                ' falls through and is built new.
                If refreshInvID.Count > 0 And Not refreshInvID.Contains(inv.InventoryID) Then
                    For Each oldEntry As DocumentWithCompareMaterial_Data In transferFromBatch.TransferFromReferDocumentList
                        If oldEntry.InventoryID = inv.InventoryID Then
                            entry = oldEntry
                            Exit For
                        End If
                    Next
                End If
                If entry Is Nothing Then
                    ' If the batch holds more than one transfer document for this inventory, only
                    ' the first row found is used.
                    Dim docRows() As DataRow = dtTransferDoc.Select("ToInvID = " & inv.InventoryID)
                    If docRows.Length > 0 Then
                        entry = New DocumentWithCompareMaterial_Data
                        ' If any load fails, the function returns at once. InventoryListInBatch
                        ' has already been replaced by then, but TransferFromReferDocumentList and
                        ' MaterialInPrepareList keep their previous values, because they are
                        ' assigned only after the loop.
                        If CompareDocumentModule.LoadCompareDocument(clsVariable, CInt(docRows(0)("DocumentID")), CInt(docRows(0)("ShopID")), False, 0, 0, True, _
                                                                     transferFromBatch.ReferFromBatchType, entry, resultText) = False Then
                            Return False
                        End If
                        ' The inventory code and name are set after LoadCompareDocument, so the
                        ' entry carries the values from dtInventory.
                        entry.SetInventoryData(inv.InventoryID, inv.InventoryCode, inv.InventoryName)
                    Else
                        ' No transfer document yet: the entry only shows what is to be transferred.
                        entry = DocumentWithCompareMaterial_Data.NewDocumentWithCompareMaterial(inv.InventoryID, inv.InventoryCode, inv.InventoryName, False, 0, 0, _
                                                                                               transferBatch.DocumentBatchID, transferBatch.DocumentShopID, compareType, 0)
                        entry.MainDocument.DocumentType = transferBatch.BatchType
                        entry.MainDocument.DocumentForm = transferForm
                        ' Status -1 lies outside the statuses 0 to 4 that are read from the batch,
                        ' so an entry with no saved document can be told apart from a loaded one.
                        entry.MainDocument.DocumentStatus = -1
                        ' The source is the batch's own inventory, and the destination is the
                        ' inventory this entry stands for.
                        entry.MainDocument.DocumentInventoryID = transferBatch.BatchInventoryID
                        entry.MainDocument.DocumentToInventoryID = inv.InventoryID
                        SetCompareMaterialFromReferBatch(clsVariable, transferFromBatch.ReferFromBatchType, entry)
                    End If
                End If
                newList.Add(entry)
            Next
            ' Only inventories that are in the current InventoryListInBatch get an entry. An old
            ' entry whose inventory no longer appears in the batch is dropped.
            transferFromBatch.TransferFromReferDocumentList = newList
            ' The material list is built from the new entries, so it always matches the list that
            ' was just assigned.
            transferFromBatch.MaterialInPrepareList = ListMaterialInCompareList(clsVariable, newList)
        Catch ex As Exception
            ' On an exception, the fields assigned before it stay as they were set. The full
            ' exception text is returned.
            resultText = ex.ToString
            Return False
        End Try
        resultText = ""
        Return True
    End Function

    ''' <summary>
    ''' The materials and large units of every compare row, once each, with their unit names and
    ''' ratios.
    ''' </summary>
    Private Function ListMaterialInCompareList(ByVal clsVariable As ClassGlobalVariable, ByVal entryList As List(Of DocumentWithCompareMaterial_Data)) As List(Of MaterialDisplayDetail_Data)
        Dim materialList As New List(Of MaterialDisplayDetail_Data)
        Dim materialIDs As New List(Of Integer)
        ' The first pass collects each distinct material ID, so that one query can fetch the units
        ' of all of them.
        For Each entry As DocumentWithCompareMaterial_Data In entryList
            For Each compareMaterial As MaterialInventoryCompareAmount_Data In entry.CompareWithMaterialList
                If Not materialIDs.Contains(compareMaterial.MainMaterialData.MaterialID) Then materialIDs.Add(compareMaterial.MainMaterialData.MaterialID)
            Next
        Next
        ' An empty list is returned without a query. This also keeps entryList(0) below from being
        ' read when there are no entries or no compare rows.
        If materialIDs.Count = 0 Then Return materialList

        ' The unit setting is chosen from the first entry's form and type only. Every entry made
        ' by the refresh carries the batch type, either from its loaded document or as set when it
        ' is built new.
        Dim dtUnit As DataTable = DocumentBatchSQL.GetMaterialDisplayUnit(clsVariable.DocDBUtil, clsVariable.DocConn, String.Join(", ", materialIDs), _
                                                                           ReturnDocumentTypeForUnitSetting(entryList(0).MainDocument.DocumentForm, entryList(0).MainDocument.DocumentType), _
                                                                           False, True, CStr(clsVariable.DocCurrentStaffData.iStaffID))
        For Each entry As DocumentWithCompareMaterial_Data In entryList
            For Each compareMaterial As MaterialInventoryCompareAmount_Data In entry.CompareWithMaterialList
                Dim m As MaterialAmountPerInventory_Data = compareMaterial.MainMaterialData
                Dim exists As Boolean = False
                ' Rows are made unique by the pair (MaterialID, UnitLargeID), so one material in
                ' two large units gives two rows. The search is linear through the rows added so
                ' far.
                For Each material As MaterialDisplayDetail_Data In materialList
                    If material.MaterialID = m.MaterialID And material.UnitLargeID = m.UnitLargeID Then
                        exists = True
                        Exit For
                    End If
                Next
                If exists = False Then
                    ' The filter is built from integer IDs, for example "MaterialID = 12 AND
                    ' UnitLargeID = 3". The first matching row supplies the names and ratios.
                    Dim unitRows() As DataRow = dtUnit.Select("MaterialID = " & m.MaterialID & " AND UnitLargeID = " & m.UnitLargeID)
                    If unitRows.Length > 0 Then
                        materialList.Add(MaterialDisplayDetail_Data.NewMaterialDisplayDetail(m.MaterialID, m.MaterialCode, m.MaterialName, m.UnitSmallID, m.UnitLargeID, _
                                                CompareDocumentModule.TextOrEmpty(unitRows(0), "UnitSmallName"), CompareDocumentModule.TextOrEmpty(unitRows(0), "UnitLargeName"), _
                                                CompareDocumentModule.ValueOrZero(unitRows(0), "UnitSmallRatio"), CompareDocumentModule.ValueOrZero(unitRows(0), "UnitLargeRatio"), _
                                                m.MaterialTaxType))
                    Else
                        ' When no unit row matches, the row takes its names and ratios from the
                        ' compare row: an empty small unit name, UnitName as the large name, a
                        ' small ratio of 1 and UnitRatio as the large ratio.
                        materialList.Add(MaterialDisplayDetail_Data.NewMaterialDisplayDetail(m.MaterialID, m.MaterialCode, m.MaterialName, m.UnitSmallID, m.UnitLargeID, _
                                                "", m.UnitName, 1, m.UnitRatio, m.MaterialTaxType))
                    End If
                End If
            Next
        Next
        Return materialList
    End Function
#End Region

#Region "Transfer Document"
    ''' <summary>
    ''' Creates the transfer document of the batch for toInvID (from invID) and loads it compared
    ''' with the referred documents of type fromReferDocumentTypeID (a comma-separated list) for
    ''' that inventory. A transfer document of the batch for toInvID that is not cancelled is loaded
    ''' instead of making a second one.
    ''' </summary>
    Friend Function CreateNewTransferDocumentFromBatch(ByVal clsVariable As ClassGlobalVariable, ByVal documentTypeID As Integer, ByVal fromReferDocumentTypeID As String, _
                                                       ByVal invID As Integer, ByVal toInvID As Integer, ByVal docBatchID As Integer, ByVal docBatchShopID As Integer, _
                                                       ByRef transferFromBatchDoc As DocumentWithCompareMaterial_Data, ByRef resultText As String) As Boolean
        If fromReferDocumentTypeID Is Nothing OrElse fromReferDocumentTypeID.Trim = "" Then
            ' An empty type list is replaced by the refer-from types set for the batch's own type,
            ' so the caller may pass "".
            fromReferDocumentTypeID = GetReferFromBatchTypeOfBatch(clsVariable, docBatchID, docBatchShopID)
        End If

        ' The out value is a new object from the start, so it is never left holding an earlier
        ' document, even on failure.
        transferFromBatchDoc = New DocumentWithCompareMaterial_Data
        Dim dtDoc As DataTable = InventorySQL.GetDocumentFromBatch(clsVariable.DocDBUtil, clsVariable.DocConn, docBatchID, docBatchShopID, CStr(documentTypeID), "0, 1, 2, 3, 4")
        Dim docRows() As DataRow = dtDoc.Select("ToInvID = " & toInvID)
        ' An existing transfer document for toInvID is loaded instead of creating a second one.
        ' The fourth argument is True only when that document is in status 0; a document in status
        ' 2, for example, is loaded with False.
        If docRows.Length > 0 Then
            Return CompareDocumentModule.LoadCompareDocument(clsVariable, CInt(docRows(0)("DocumentID")), CInt(docRows(0)("ShopID")), CInt(docRows(0)("DocumentStatus")) = 0, _
                                                             -1, -1, True, fromReferDocumentTypeID, transferFromBatchDoc, resultText)
        End If

        Dim newDocData As New Document_Data
        ' On failure, transferFromBatchDoc stays the empty object created above, and resultText
        ' comes from CreateNewDocument.
        If DocumentModule.CreateNewDocument(clsVariable, documentTypeID, invID, toInvID, -1, -1, False, 0, 0, docBatchID, docBatchShopID, Date.MinValue, _
                                            newDocData, resultText) = False Then
            Return False
        End If
        ' Only the first referred type decides the compare type. For example, "12, 15" uses 12.
        Dim compareType As Integer = DocumentWithCompareMaterial_Data.GetCompareAmountFromType( _
                                        Document_Data.GetDocumentFrom(clsVariable.DocDBUtil, clsVariable.DocConn, FirstTypeID(fromReferDocumentTypeID), New DocumentTypeProperty_Data))
        ' The compare type is written to the new document before it is loaded below.
        InventorySQL.UpdateCompareAmountFromTypeInDocument(clsVariable.DocDBUtil, clsVariable.DocConn, newDocData.DocumentID, newDocData.DocumentShopID, compareType)

        ' The new document is loaded with True as its fourth argument, the same as an existing
        ' document in status 0.
        Return CompareDocumentModule.LoadCompareDocument(clsVariable, newDocData.DocumentID, newDocData.DocumentShopID, True, -1, -1, True, fromReferDocumentTypeID, _
                                                         transferFromBatchDoc, resultText)
    End Function

    ''' <summary>
    ''' Sets updateStatus on the referred documents (of the referred batch types) that go to the
    ''' compare entry's inventory and are not cancelled, in one transaction.
    ''' </summary>
    Friend Function UpdatePrepareDocumentStatusWhenApproveTransfer(ByVal clsVariable As ClassGlobalVariable, ByVal updateStatus As Integer, _
                                                                   ByRef compareDocData As DocumentWithCompareMaterial_Data, ByRef resultText As String) As Boolean
        ' An entry that is missing or has no batch is rejected before any query or transaction.
        If compareDocData Is Nothing OrElse compareDocData.FromBatchID <= 0 Then
            resultText = "Update Prepare Document Status : the transfer document is not in a batch."
            Return False
        End If
        ' The referred types are read from the batch's stored type, not from the entry. This way
        ' they match what the links were checked against when they were added.
        Dim referFromBatchType As String = GetReferFromBatchTypeOfBatch(clsVariable, compareDocData.FromBatchID, compareDocData.FromBatchShopID)
        Dim dtReferDoc As DataTable = DocumentBatchSQL.GetDocumentRefrenceFromDocumentBatchLink(clsVariable.DocDBUtil, clsVariable.DocConn, _
                                                                                               compareDocData.FromBatchID, compareDocData.FromBatchShopID, _
                                                                                               referFromBatchType, referFromBatchType)
        ' One server time is taken for all updates, so every changed document gets the same update
        ' date, independent of the local clock.
        Dim updateDate As String = FormatDateTimeForMySQL(GetServerCurrentDateTime(clsVariable.DocDBUtil, clsVariable.DocConn))
        ' All status changes run in one serializable transaction that is committed after the loop.
        ' Either every matching document is updated or, on an exception, none is.
        Dim dbTrans As MySqlTransaction = clsVariable.DocConn.BeginTransaction(IsolationLevel.Serializable)
        Try
            For Each dr As DataRow In dtReferDoc.Rows
                ' A document is changed only when it goes to this entry's inventory and its status
                ' is not 99. Referred documents for other inventories are left untouched.
                If CInt(dr("ToInvID")) = compareDocData.InventoryID And CInt(dr("DocumentStatus")) <> 99 Then
                    InventorySQL.UpdateDocumentStatus(clsVariable.DocDBUtil, clsVariable.DocConn, dbTrans, CInt(dr("DocumentID")), CInt(dr("ShopID")), _
                                                      updateStatus, updateDate, clsVariable.DocCurrentStaffData.iStaffID)
                End If
            Next
            dbTrans.Commit()
        Catch ex As Exception
            resultText = ex.ToString
            ' resultText is set before the rollback, so the original exception text is what the
            ' caller sees.
            dbTrans.Rollback()
            Return False
        End Try
        resultText = ""
        Return True
    End Function

    ''' <summary>
    ''' Fills the entry's compare list with what the documents of the batches linked to its batch
    ''' hold for its inventory, summed by material and large unit.
    ''' </summary>
    Friend Sub SetCompareMaterialFromReferBatch(ByVal clsVariable As ClassGlobalVariable, ByVal referFromBatchType As String, ByRef compareDocData As DocumentWithCompareMaterial_Data)
        ' With no referred types, no query is run. The entry is left with zero referred documents
        ' and an empty compare list.
        If referFromBatchType Is Nothing OrElse referFromBatchType.Trim = "" Then
            compareDocData.NoOfReferenceDocument = 0
            compareDocData.CompareWithMaterialList.Clear()
            Exit Sub
        End If
        Dim dtReferDoc As DataTable = DocumentBatchSQL.GetDocumentRefrenceFromDocumentBatchLink(clsVariable.DocDBUtil, clsVariable.DocConn, _
                                                                                               compareDocData.FromBatchID, compareDocData.FromBatchShopID, _
                                                                                               referFromBatchType, referFromBatchType)
        ' This counts the linked documents that go to this inventory and do not have status 99. It
        ' is counted from the same link rows the summary below reads.
        compareDocData.NoOfReferenceDocument = dtReferDoc.Select("ToInvID = " & compareDocData.InventoryID & " AND DocumentStatus <> 99").Length
        ' The amounts are summed across every linked document for this inventory, so the compare
        ' list holds one total per material rather than one row per document.
        Dim dtCompare As DataTable = DocumentBatchSQL.GetSummaryMaterialAmountFromDocumentBatchLink(clsVariable.DocDBUtil, clsVariable.DocConn, clsVariable.dtDocDetailField, _
                                                                                                   compareDocData.FromBatchID, compareDocData.FromBatchShopID, _
                                                                                                   referFromBatchType, compareDocData.InventoryID, True)
        ' As in the refresh, only the first referred type is passed on to build the compare rows.
        CompareDocumentModule.SetCompareMaterialList(clsVariable, compareDocData, dtCompare, FirstTypeID(referFromBatchType))
    End Sub

    ''' <summary>
    ''' The batch types a batch of this batch's type refers to, as the transfer group setting gives
    ''' them (a comma-separated list).
    ''' </summary>
    Friend Function GetReferFromBatchTypeOfBatch(ByVal clsVariable As ClassGlobalVariable, ByVal docBatchID As Integer, ByVal docBatchShopID As Integer) As String
        ' A temporary data object is used only to run SetBatchTypeAndProperty and read the
        ' ReferFromBatchType it produces.
        Dim batchTypeData As New TransferDocumentFromBatch_Data
        batchTypeData.SetBatchTypeAndProperty(clsVariable.DocDBUtil, clsVariable.DocConn, clsVariable.ProgramPropertyList, _
                                              DocumentBatchSQL.GetDocumentBatchType(clsVariable.DocDBUtil, clsVariable.DocConn, docBatchID, docBatchShopID))
        Return batchTypeData.ReferFromBatchType
    End Function

    ''' <summary>The first type ID of a comma-separated list; 0 when it is not a number.</summary>
    Friend Function FirstTypeID(ByVal groupOfTypeID As String) As Integer
        ' Nothing and "" both give 0, because "".Split gives one empty piece that IsNumeric
        ' rejects. For example, "12, 15" gives 12 and " 7" gives 7.
        If groupOfTypeID Is Nothing Then Return 0
        Dim firstID As String = groupOfTypeID.Split(","c)(0).Trim
        If IsNumeric(firstID) Then Return CInt(firstID)
        Return 0
    End Function
#End Region

#Region "Refer From Batch"
    Friend Function CheckCanAddReferBatchToTransferBatch(ByVal clsVariable As ClassGlobalVariable, ByVal addReferBatchID() As Integer, ByVal addReferBatchShopID() As Integer, _
                                                         ByVal transferFromBatch As TransferDocumentFromBatch_Data, ByRef resultText As String) As Boolean
        ' This is a thin wrapper that takes the batch, its current referred batches and its
        ' allowed types from transferFromBatch.
        Return CheckCanAddReferBatch(clsVariable, addReferBatchID, addReferBatchShopID, transferFromBatch.TransferBatch, transferFromBatch.SelectReferFromBatch, _
                                     transferFromBatch.ReferFromBatchType, resultText)
    End Function

    ''' <summary>
    ''' Checks the selection, writes the links and reloads the referred batches and every compare
    ''' entry.
    ''' </summary>
    Friend Function AddPrepareBatchReferenceLinkToTransferBatch(ByVal clsVariable As ClassGlobalVariable, ByVal addReferBatchID() As Integer, ByVal addReferBatchShopID() As Integer, _
                                                                ByVal addReferBatchTypeID() As Integer, ByRef transferFromBatch As TransferDocumentFromBatch_Data, _
                                                                ByRef resultText As String) As Boolean
        ' Every selected batch is checked before any link is written. A single bad batch therefore
        ' stops the whole add.
        If CheckCanAddReferBatchToTransferBatch(clsVariable, addReferBatchID, addReferBatchShopID, transferFromBatch, resultText) = False Then
            Return False
        End If
        If AddReferBatchLink(clsVariable, addReferBatchID, addReferBatchShopID, addReferBatchTypeID, transferFromBatch.TransferBatch, resultText) = False Then
            Return False
        End If
        ' The referred list is reloaded after the new links exist, and every inventory is
        ' refreshed, because a new referred batch can add destinations.
        Return ReloadReferFromBatch(clsVariable, transferFromBatch, resultText)
    End Function

    ''' <summary>
    ''' A referred batch can be taken off while the transfer batch is open, unless a transfer
    ''' document for one of its destination inventories is already approved.
    ''' </summary>
    Friend Function CheckCanRemovePrepareBatchFromTransferBatch(ByVal clsVariable As ClassGlobalVariable, ByVal deleteReferBatchID As Integer, ByVal deleteReferBatchShopID As Integer, _
                                                                ByVal transferFromBatch As TransferDocumentFromBatch_Data, ByRef resultText As String) As Boolean
        ' The open-state check and the link check come first, and neither needs a query.
        If CheckCanRemoveReferBatch(deleteReferBatchID, deleteReferBatchShopID, transferFromBatch.TransferBatch, transferFromBatch.SelectReferFromBatch, resultText) = False Then
            Return False
        End If
        ' These are the destination inventories held by the batch being removed, read the same way
        ' the refresh reads them.
        Dim dtInv As DataTable = DocumentBatchSQL.GetInvIDFromGroupOfDocumentBatch(clsVariable.DocDBUtil, clsVariable.DocConn, New Integer() {deleteReferBatchID}, New Integer() {deleteReferBatchShopID}, _
                                                                                   transferFromBatch.ReferFromBatchType, True, clsVariable.DocCurrentStaffData.iStaffID)
        ' Here, transfer documents in statuses 2, 3 and 4 count as approved. For example, a
        ' transfer document for inventory 7 in status 3 blocks removing any referred batch that
        ' holds inventory 7.
        Dim dtApprovedDoc As DataTable = InventorySQL.GetDocumentFromBatch(clsVariable.DocDBUtil, clsVariable.DocConn, transferFromBatch.TransferBatch.DocumentBatchID, _
                                                                           transferFromBatch.TransferBatch.DocumentShopID, CStr(transferFromBatch.TransferBatch.BatchType), "2, 3, 4")
        For Each dr As DataRow In dtInv.Rows
            ' Null inventory rows are skipped, as the refresh also skips them.
            If IsDBNull(dr("InventoryID")) Then Continue For
            If dtApprovedDoc.Select("ToInvID = " & CInt(dr("InventoryID"))).Length > 0 Then
                resultText = "Remove Refer Batch : the transfer document for inventory " & CInt(dr("InventoryID")) & " is already approved."
                Return False
            End If
        Next
        resultText = ""
        Return True
    End Function

    ''' <summary>
    ''' Every batch is checked first; only then are the links removed and the batch reloaded.
    ''' </summary>
    Friend Function RemovePrepareBatchReferenceLinkFromTransferBatch(ByVal clsVariable As ClassGlobalVariable, ByVal deleteReferBatchID() As Integer, ByVal deleteReferBatchShopID() As Integer, _
                                                                     ByRef transferFromBatch As TransferDocumentFromBatch_Data, ByRef resultText As String) As Boolean
        ' Every batch is checked before any link is removed. A failure on any one of them leaves
        ' all links in place.
        For i As Integer = 0 To deleteReferBatchID.Length - 1
            If CheckCanRemovePrepareBatchFromTransferBatch(clsVariable, deleteReferBatchID(i), deleteReferBatchShopID(i), transferFromBatch, resultText) = False Then
                Return False
            End If
        Next
        If RemoveReferBatchLink(clsVariable, deleteReferBatchID, deleteReferBatchShopID, transferFromBatch.TransferBatch, resultText) = False Then
            Return False
        End If
        Return ReloadReferFromBatch(clsVariable, transferFromBatch, resultText)
    End Function

    ''' <summary>
    ''' The order matters: the refresh reads SelectReferFromBatch, so the referred list must be
    ''' reloaded first.
    ''' </summary>
    Private Function ReloadReferFromBatch(ByVal clsVariable As ClassGlobalVariable, ByRef transferFromBatch As TransferDocumentFromBatch_Data, ByRef resultText As String) As Boolean
        If LoadReferFromBatchList(clsVariable, transferFromBatch.TransferBatch, transferFromBatch.ReferFromBatchType, transferFromBatch.SelectReferFromBatch, resultText) = False Then
            Return False
        End If
        ' "" rebuilds every inventory's entry, so inventories that only a removed batch held
        ' disappear from the lists.
        Return RefreshTransferFromDocumentBatchDetailInBatchFromInvID(clsVariable, "", transferFromBatch, resultText)
    End Function

    ''' <summary>
    ''' The batches linked to batchData whose link type is in referFromBatchType, each loaded
    ''' through LoadDocumentBatchDetail without its documents.
    ''' </summary>
    Friend Function LoadReferFromBatchList(ByVal clsVariable As ClassGlobalVariable, ByVal batchData As DocumentBatch_Data, ByVal referFromBatchType As String, _
                                           ByRef referBatchList As List(Of DocumentBatch_Data), ByRef resultText As String) As Boolean
        ' The list is replaced even when the types are empty. A batch with no refer-from types
        ' therefore ends with no referred batches.
        referBatchList = New List(Of DocumentBatch_Data)
        If referFromBatchType Is Nothing OrElse referFromBatchType.Trim = "" Then
            resultText = ""
            Return True
        End If
        Try
            Dim dt As DataTable = DocumentBatchSQL.GetDocumentBatchRefernceFromDocumentBatchLink(clsVariable.DocDBUtil, clsVariable.DocConn, batchData.DocumentBatchID, batchData.DocumentShopID, _
                                                                                                 referFromBatchType, clsVariable.DocLangID)
            For Each dr As DataRow In dt.Rows
                Dim referBatch As New DocumentBatch_Data
                ' Each referred batch is loaded without an old batch to release. On any failure,
                ' referBatchList keeps the batches loaded so far, because it was already assigned.
                If DocumentBatchModule.LoadDocumentBatchDetail(clsVariable, CInt(dr("DocumentBatchID")), CInt(dr("ShopID")), 0, 0, False, False, referBatch, resultText) = False Then
                    Return False
                End If
                referBatchList.Add(referBatch)
            Next
        Catch ex As Exception
            resultText = ex.ToString
            Return False
        End Try
        resultText = ""
        Return True
    End Function

    ''' <summary>
    ''' The batch must still be open (status 0 or 1). Each selected batch must exist, be approved
    ''' (status 2), be of a type in referFromBatchType, not be selected twice or already linked
    ''' here, and not be linked to another batch of this batch's type.
    ''' </summary>
    Friend Function CheckCanAddReferBatch(ByVal clsVariable As ClassGlobalVariable, ByVal addReferBatchID() As Integer, ByVal addReferBatchShopID() As Integer, _
                                          ByVal batchData As DocumentBatch_Data, ByVal selectReferFromBatch As List(Of DocumentBatch_Data), _
                                          ByVal referFromBatchType As String, ByRef resultText As String) As Boolean
        ' A batch that is not saved (ID 0 or less) or whose status is not 0 or 1 cannot take new
        ' links.
        If batchData.DocumentBatchID <= 0 Or (batchData.BatchStatus <> 0 And batchData.BatchStatus <> 1) Then
            resultText = "Add Refer Batch : the batch is not open for change."
            Return False
        End If
        Dim allowType As New List(Of String)
        ' The pieces are trimmed and compared as text with CStr(BatchTypeID). For example, "12,
        ' 15" allows "12" and "15".
        For Each typeID As String In referFromBatchType.Split(","c)
            allowType.Add(typeID.Trim)
        Next
        For i As Integer = 0 To addReferBatchID.Length - 1
            ' Each ID is compared only with the earlier entries, so a repeated pair is reported at
            ' its second occurrence.
            For j As Integer = 0 To i - 1
                If addReferBatchID(j) = addReferBatchID(i) And addReferBatchShopID(j) = addReferBatchShopID(i) Then
                    resultText = "Add Refer Batch : batch " & addReferBatchID(i) & " is selected twice."
                    Return False
                End If
            Next
            ' This uses the in-memory list of linked batches, so it is only as current as the last
            ' reload.
            For Each referBatch As DocumentBatch_Data In selectReferFromBatch
                If referBatch.DocumentBatchID = addReferBatchID(i) And referBatch.DocumentShopID = addReferBatchShopID(i) Then
                    resultText = "Add Refer Batch : batch " & referBatch.BatchNumber & " is already in this batch."
                    Return False
                End If
            Next
            ' The checks against the database run batch by batch, and the first failure stops the
            ' loop.
            Dim dtBatch As DataTable = DocumentBatchSQL.GetDocumentBatch(clsVariable.DocDBUtil, clsVariable.DocConn, addReferBatchID(i), addReferBatchShopID(i), clsVariable.DocLangID)
            If dtBatch.Rows.Count = 0 Then
                resultText = "Add Refer Batch : batch " & addReferBatchID(i) & "/" & addReferBatchShopID(i) & " not found."
                Return False
            End If
            If CInt(dtBatch.Rows(0)("BatchStatus")) <> 2 Then
                resultText = "Add Refer Batch : batch " & addReferBatchID(i) & "/" & addReferBatchShopID(i) & " is not approved."
                Return False
            End If
            If Not allowType.Contains(CStr(dtBatch.Rows(0)("BatchTypeID"))) Then
                resultText = "Add Refer Batch : batch type " & CStr(dtBatch.Rows(0)("BatchTypeID")) & " can not be referred from this batch."
                Return False
            End If
            ' The same search that lists the batches free to refer to.
            Dim dtTypeName As New DataTable
            ' The search looks for batches of the selected batch's type in status "2" at its
            ' inventory, and batchData.BatchType is also passed. A selected batch that this search
            ' does not return is refused. dtTypeName is filled by the call but not read here.
            Dim dtFree As DataTable = DocumentBatchSQL.SearchDocumentBatch(clsVariable.DocDBUtil, clsVariable.DocConn, "", "", CStr(dtBatch.Rows(0)("BatchTypeID")), "2", _
                                                                            CStr(dtBatch.Rows(0)("BatchInvID")), 0, batchData.BatchType, False, False, False, _
                                                                            clsVariable.DocLangID, dtTypeName)
            ' Both ID and ShopID must match, because batch IDs repeat across shops.
            If dtFree.Select("DocumentBatchID = " & addReferBatchID(i) & " AND ShopID = " & addReferBatchShopID(i)).Length = 0 Then
                resultText = "Add Refer Batch : batch " & addReferBatchID(i) & "/" & addReferBatchShopID(i) & " is already referred by another batch."
                Return False
            End If
        Next
        resultText = ""
        Return True
    End Function

    ''' <summary>
    ''' Links each batch to batchData; the three arrays are parallel. A missing type is read from
    ''' the batch itself.
    ''' </summary>
    Friend Function AddReferBatchLink(ByVal clsVariable As ClassGlobalVariable, ByVal addReferBatchID() As Integer, ByVal addReferBatchShopID() As Integer, _
                                      ByVal addReferBatchTypeID() As Integer, ByVal batchData As DocumentBatch_Data, ByRef resultText As String) As Boolean
        Try
            For i As Integer = 0 To addReferBatchID.Length - 1
                Dim referBatchTypeID As Integer
                ' Types missing from the array are read from the database per batch. For example,
                ' with three IDs and one type, the first uses the array and the other two are
                ' read.
                If addReferBatchTypeID IsNot Nothing AndAlso i < addReferBatchTypeID.Length Then
                    referBatchTypeID = addReferBatchTypeID(i)
                Else
                    referBatchTypeID = DocumentBatchSQL.GetDocumentBatchType(clsVariable.DocDBUtil, clsVariable.DocConn, addReferBatchID(i), addReferBatchShopID(i))
                End If
                ' Each link row stores both this batch's type and the referred batch's type. The
                ' refer lookups filter on the referred type.
                DocumentBatchSQL.InsertDocumentBatchLink(clsVariable.DocDBUtil, clsVariable.DocConn, batchData.DocumentBatchID, batchData.DocumentShopID, batchData.BatchType, _
                                                         addReferBatchID(i), addReferBatchShopID(i), referBatchTypeID)
            Next
        Catch ex As Exception
            ' An exception stops the loop. Links inserted before it are not removed here.
            resultText = ex.ToString
            Return False
        End Try
        resultText = ""
        Return True
    End Function

    ''' <summary>
    ''' The batch must still be open and the referred batch linked to it.
    ''' </summary>
    Friend Function CheckCanRemoveReferBatch(ByVal deleteReferBatchID As Integer, ByVal deleteReferBatchShopID As Integer, _
                                             ByVal batchData As DocumentBatch_Data, ByVal selectReferFromBatch As List(Of DocumentBatch_Data), ByRef resultText As String) As Boolean
        ' Unlike CheckCanAddReferBatch, this check does not test DocumentBatchID; only the status
        ' is checked.
        If batchData.BatchStatus <> 0 And batchData.BatchStatus <> 1 Then
            resultText = "Remove Refer Batch : the batch is not open for change."
            Return False
        End If
        ' Being linked is judged from selectReferFromBatch in memory, not re-read from the
        ' database.
        For Each referBatch As DocumentBatch_Data In selectReferFromBatch
            If referBatch.DocumentBatchID = deleteReferBatchID And referBatch.DocumentShopID = deleteReferBatchShopID Then
                resultText = ""
                Return True
            End If
        Next
        resultText = "Remove Refer Batch : batch " & deleteReferBatchID & "/" & deleteReferBatchShopID & " is not referred by this batch."
        Return False
    End Function

    Friend Function RemoveReferBatchLink(ByVal clsVariable As ClassGlobalVariable, ByVal deleteReferBatchID() As Integer, ByVal deleteReferBatchShopID() As Integer, _
                                         ByVal batchData As DocumentBatch_Data, ByRef resultText As String) As Boolean
        Try
            ' No checks are made here. Callers such as
            ' RemovePrepareBatchReferenceLinkFromTransferBatch check every batch first.
            For i As Integer = 0 To deleteReferBatchID.Length - 1
                DocumentBatchSQL.DeleteDocumentBatchLink(clsVariable.DocDBUtil, clsVariable.DocConn, batchData.DocumentBatchID, batchData.DocumentShopID, _
                                                         deleteReferBatchID(i), deleteReferBatchShopID(i))
            Next
        Catch ex As Exception
            ' An exception stops the loop. Links deleted before it stay deleted.
            resultText = ex.ToString
            Return False
        End Try
        resultText = ""
        Return True
    End Function
#End Region

End Module
