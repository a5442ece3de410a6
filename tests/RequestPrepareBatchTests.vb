''' <summary>J18: a request batch kept in step with its prepare batch (RequestPrepareBatch_*).</summary>
Public Class RequestPrepareBatchTests
    ''' <summary>
    ''' Uses the same batch type numbers as BatchTests (17 for requests, 55 for prepare batches).
    ''' </summary>
    Private Const Request As Integer = BatchTests.Request
    Private Const Prepare As Integer = BatchTests.Prepare

    ''' <summary>
    ''' Turns the result of a scalar query into a string, and a NULL result (such as Group_Concat
    ''' over no rows) into "".
    ''' </summary>
    Private Shared Function Str(conn As MySqlConnection, sql As String) As String
        Dim v As Object = Scalar(conn, sql)
        Return If(IsDBNull(v), "", CStr(v))
    End Function

    ''' <summary>Each prepare document as "status>to inventory:material=pieces,...", by document.</summary>
    Private Shared Function PrepareDocs(conn As MySqlConnection) As String
        ' The LEFT JOIN keeps a prepare document with no lines as "status>inventory:". Adding 0e0
        ' turns the stored amount into a double, so 24 prints as "24". Both concatenations are
        ' ordered, so the string is the same from run to run.
        Return Str(conn, "SELECT Group_Concat(x ORDER BY x SEPARATOR ';') FROM (SELECT Concat(d.DocumentStatus, '>', d.ToInvID, ':', IfNull(Group_Concat(dd.ProductID, '=', dd.UnitSmallAmount+0e0 ORDER BY dd.ProductID), '')) x FROM Document d LEFT JOIN DocDetail dd ON dd.DocumentID = d.DocumentID AND dd.ShopID = d.ShopID WHERE d.DocumentTypeID = 55 GROUP BY d.DocumentID) t")
    End Function

    Private Shared Function Matrix(rp As RequestAndPrepareBatch_Data) As String
        ' Gives each material, by ID, as "ID:inventory=small amount,...", with the cells in the
        ' matrix's own inventory order.
        Return String.Join(";", rp.PrepareMatrixBatchData.MaterialInMatrixList.OrderBy(Function(x) x.MaterialData.MaterialID).Select(Function(x) x.MaterialData.MaterialID & ":" & String.Join(",", x.MaterialInInventoryList.Select(Function(a) a.InventoryID & "=" & a.UnitSmallAmount.ToString("0.##")))))
    End Function

    ''' <summary>A new request and prepare batch of the warehouse holding requests 1001 (shop A) and 1002 (shop B).</summary>
    Private Shared Function NewFilledBatch(m As Global.POSInventoryJALLABEXModule.POSInventoryJALLABEXModule) As RequestAndPrepareBatch_Data
        Dim r As String = ""
        Dim rp As New RequestAndPrepareBatch_Data
        ' Makes the request batch and its prepare batch together.
        Assert.True(m.RequestPrepareBatch_NewDocumentBatch(Request, Seed.Warehouse, rp, r), r)
        ' Adds the two seeded requests by parallel arrays of document ID and shop.
        Assert.True(m.RequestPrepareBatch_AddDocumentDataInToBatch({1001, 1002}, {Seed.ShopA, Seed.ShopB}, rp, r), r)
        Return rp
    End Function

    <Fact>
    Public Sub RequestAndPrepareBatchAreMadeFilledSavedLoadedAndApprovedTogether()
        Using conn = BatchTests.SeedBatch()
            Dim m = NewModule(conn, 1, Seed.Warehouse)
            Dim r As String = ""
            Dim rp As New RequestAndPrepareBatch_Data
            Assert.True(m.RequestPrepareBatch_NewDocumentBatch(Request, Seed.Warehouse, rp, r), r)
            Dim rq = rp.RequestBatchData, pb = rp.PrepareMatrixBatchData.BatchData
            ' Both new batches start at status 0, and the prepare batch refers to the request
            ' batch by its ID.
            Assert.Equal({Request, 0, Prepare, 0, rq.DocumentBatchID}, {rq.BatchType, rq.BatchStatus, pb.BatchType, pb.BatchStatus, pb.DocumentBatchRefID})
            Assert.Equal("17:0:0,55:0:" & rq.DocumentBatchID, Str(conn, "SELECT Group_Concat(BatchTypeID, ':', BatchStatus, ':', BatchRefID ORDER BY BatchTypeID) FROM DocumentBatch"))

            ' The requests found in the last seven days for the warehouse are added to the batch
            ' in one call.
            Dim found = m.Batch_SearchRequestDocumentForAddToBatch(CStr(Request), Date.Today.AddDays(-7), Date.Today, Seed.Warehouse, False, False)
            Assert.True(m.RequestPrepareBatch_AddDocumentDataInToBatch(found, rp, r), r)
            ' A prepare document per requesting shop at once, shown as a matrix.
            Assert.Equal("1>2:101=24,102=5;1>3:101=12,102=0", PrepareDocs(conn))
            Assert.Equal("101:2=24,3=12;102:2=5,3=0", Matrix(rp))

            ' A batch not saved yet is not approved, and nothing is approved.
            Assert.False(m.RequestPrepareBatch_ApproveBatch(1, rp.RequestBatchData, rp, r))
            ' Each nested step puts its own name before the message, and approval needs the batch
            ' to be saved first.
            Assert.Equal("Approve Prepare Batch : Approve Document Batch : save the batch before approving it.", r)
            Assert.Equal("0,0", Str(conn, "SELECT Group_Concat(BatchStatus) FROM DocumentBatch"))
            Assert.Equal("1>2:101=24,102=5;1>3:101=12,102=0", PrepareDocs(conn))

            Assert.True(m.RequestPrepareBatch_SaveDocumentBatch(rp, Seed.Warehouse, Date.Today, Date.Today.AddDays(2), "RP", "rp note", r), r)
            ' Saving moves both batches to status 1 and gives both the same name.
            Assert.Equal("17:1:RP,55:1:RP", Str(conn, "SELECT Group_Concat(BatchTypeID, ':', BatchStatus, ':', BatchName ORDER BY BatchTypeID) FROM DocumentBatch"))
            ' The prepare documents take the batch date, due date and note; the requests keep theirs.
            Assert.Equal("rp note:" & Date.Today.AddDays(2).ToString("yyyy-MM-dd"), Str(conn, "SELECT Group_Concat(DISTINCT Concat(Remark, ':', Date(DueDate))) FROM Document WHERE DocumentTypeID = 55"))
            ' Requests have a NULL due date and remark, which IfNull turns into the bare ":".
            Assert.Equal(":", Str(conn, "SELECT Group_Concat(DISTINCT Concat(IfNull(Remark, ''), ':', IfNull(DueDate, ''))) FROM Document WHERE DocumentTypeID = 17"))

            ' The batch is left and then loaded again by the request batch's ID and shop, which
            ' rebuilds the prepare batch and its matrix from the database.
            Assert.True(m.RequestPrepareBatch_ExitBatch(rp))
            Dim loaded As New RequestAndPrepareBatch_Data
            Assert.True(m.RequestPrepareBatch_LoadDocumentBatchDetail(rq.DocumentBatchID, rq.DocumentShopID, 0, 0, loaded, r), r)
            Assert.Equal({2, pb.DocumentBatchID, 2}, {loaded.RequestBatchData.DocumentInBatchList.Count, loaded.PrepareMatrixBatchData.BatchData.DocumentBatchID, loaded.PrepareMatrixBatchData.BatchData.DocumentInBatchList.Count})
            Assert.Equal("101:2=24,3=12;102:2=5,3=0", Matrix(loaded))

            ' Approving the request batch also approves its prepare batch and moves both to status
            ' 2.
            Assert.True(m.RequestPrepareBatch_ApproveBatch(1, loaded.RequestBatchData, loaded, r), r)
            Assert.Equal({2, 2}, {loaded.RequestBatchData.BatchStatus, loaded.PrepareMatrixBatchData.BatchData.BatchStatus})
            Assert.Equal("17:2,55:2", Str(conn, "SELECT Group_Concat(BatchTypeID, ':', BatchStatus ORDER BY BatchTypeID) FROM DocumentBatch"))
            ' The prepare documents are approved as they stand; the requests refer to them.
            Assert.Equal("2>2:101=24,102=5;2>3:101=12,102=0", PrepareDocs(conn))
            ' Counts requests whose DocumentIDRef does not point at a prepare document going to
            ' that request's own inventory. Zero means every request is linked to its own prepare
            ' document.
            Assert.Equal(0L, CLng(Scalar(conn, "SELECT Count(*) FROM Document rq LEFT JOIN Document pp ON pp.DocumentID = rq.DocumentIDRef AND pp.ShopID = rq.DocIDRefShopID AND pp.ToInvID = rq.ProductLevelID WHERE rq.DocumentTypeID = 17 AND pp.DocumentID IS NULL")))
        End Using
    End Sub

    <Fact>
    Public Sub RemovedRequestTakesItsShopAndMaterialsOutOfThePrepareBatchWhenTheGroupSaysSo()
        Using conn = BatchTests.SeedBatch()
            ' Turns on the setting, for every transfer group, that removes materials from the
            ' prepare batch.
            Exec(conn, "UPDATE DocumentTypeTransferGroupProperty SET RemoveMaterialFromPrepareWhenRemoveDocumentFromBatch = 1")
            Dim m = NewModule(conn, 1, Seed.Warehouse)
            Dim r As String = ""
            Dim rp = NewFilledBatch(m)
            ' Shop A alone asked for sugar: its prepare document leaves the batch (status 4, no lines) and sugar goes.
            Assert.True(m.RequestPrepareBatch_RemoveDocumentDataFromToBatch(1001, Seed.ShopA, rp, r), r)
            ' Only request 1002 is left in the batch.
            Assert.Equal({1002}, rp.RequestBatchData.DocumentInBatchList.Select(Function(d) d.DocumentID))
            Assert.Equal("101:3=12", Matrix(rp))
            ' Shop A's prepare document stays in the table at status 4 with no lines.
            Assert.Equal("1>3:101=12;4>2:", PrepareDocs(conn))
            ' The request is unlinked: both its batch and its reference go back to 0.
            Assert.Equal("0:0", Str(conn, "SELECT Concat(DocumentBatchID, ':', DocumentIDRef) FROM Document WHERE DocumentID = 1001"))
            ' Keeps the ID so the re-add below can be checked to reuse this prepare document.
            Dim shopADoc As Integer = CInt(Scalar(conn, "SELECT DocumentID FROM Document WHERE DocumentTypeID = 55 AND ToInvID = 2"))

            ' Added again, the request takes back the same prepare document.
            Assert.True(m.RequestPrepareBatch_AddDocumentDataInToBatch(1001, Seed.ShopA, rp, r), r)
            Assert.Equal("1>2:101=24,102=5;1>3:101=12,102=0", PrepareDocs(conn))
            Assert.Equal(shopADoc, CInt(Scalar(conn, "SELECT DocumentID FROM Document WHERE DocumentTypeID = 55 AND ToInvID = 2")))
            Assert.Equal("101:2=24,3=12;102:2=5,3=0", Matrix(rp))

            ' A document not in the batch is refused.
            Assert.False(m.RequestPrepareBatch_RemoveDocumentDataFromToBatch(2001, 1, rp, r))
            Assert.Equal("Remove Document From Batch : DocumentID = 2001, ShopID = 1 is not in this batch.", r)
        End Using
    End Sub

    <Fact>
    Public Sub RemovedRequestLeavesThePrepareBatchAsItIsByDefault()
        Using conn = BatchTests.SeedBatch()
            Dim m = NewModule(conn, 1, Seed.Warehouse)
            Dim r As String = ""
            Dim rp = NewFilledBatch(m)
            Assert.True(m.RequestPrepareBatch_RemoveDocumentDataFromToBatch(1001, Seed.ShopA, rp, r), r)
            ' With the group setting off, the prepare documents and the matrix keep shop A's
            ' lines.
            Assert.Equal("1>2:101=24,102=5;1>3:101=12,102=0", PrepareDocs(conn))
            Assert.Equal("101:2=24,3=12;102:2=5,3=0", Matrix(rp))
            ' The request is still unlinked, but it keeps its status 2.
            Assert.Equal("0:0:2", Str(conn, "SELECT Concat(DocumentBatchID, ':', DocumentIDRef, ':', DocumentStatus) FROM Document WHERE DocumentID = 1001"))
        End Using
    End Sub

    <Fact>
    Public Sub CancelledBatchSendsRequestsBackAndCancelsPrepareDocuments()
        Using conn = BatchTests.SeedBatch()
            Dim m = NewModule(conn, 1, Seed.Warehouse)
            Dim r As String = ""
            Dim rp = NewFilledBatch(m)
            Assert.True(m.RequestPrepareBatch_SaveDocumentBatch(rp, Seed.Warehouse, Date.Today, Nothing, "RP", "", r), r)
            ' Cancelling sets both batches and all their prepare documents to 99 and empties the
            ' in-memory document list.
            Assert.True(m.RequestPrepareBatch_CancelDocumentBatch(1, rp, r), r)
            Assert.Equal(99, rp.RequestBatchData.BatchStatus)
            Assert.Empty(rp.RequestBatchData.DocumentInBatchList)
            Assert.Equal("17:99,55:99", Str(conn, "SELECT Group_Concat(BatchTypeID, ':', BatchStatus ORDER BY BatchTypeID) FROM DocumentBatch"))
            Assert.Equal("99,99", Str(conn, "SELECT Group_Concat(DocumentStatus) FROM Document WHERE DocumentTypeID = 55"))
            ' The requests go back to status 2 with no batch and no reference, so they can be
            ' added to a batch again.
            Assert.Equal("1001:0:0:2,1002:0:0:2", Str(conn, "SELECT Group_Concat(DocumentID, ':', DocumentBatchID, ':', DocumentIDRef, ':', DocumentStatus ORDER BY DocumentID) FROM Document WHERE DocumentTypeID = 17"))

            ' A batch never saved is cancelled with its prepare batch as well.
            Dim rp2 = NewFilledBatch(m)
            Assert.True(m.RequestPrepareBatch_CancelDocumentBatch(1, rp2, r), r)
            Assert.Equal("17:99,17:99,55:99,55:99", Str(conn, "SELECT Group_Concat(BatchTypeID, ':', BatchStatus ORDER BY BatchTypeID) FROM DocumentBatch"))
            Assert.Equal("1001:0:2,1002:0:2", Str(conn, "SELECT Group_Concat(DocumentID, ':', DocumentBatchID, ':', DocumentStatus ORDER BY DocumentID) FROM Document WHERE DocumentTypeID = 17"))
        End Using
    End Sub

    <Fact>
    Public Sub WorkingBatchOfTheStaffOrDueDateComesWithItsPrepareMatrix()
        Using conn = BatchTests.SeedBatch()
            Dim m = NewModule(conn, 1, Seed.Warehouse)
            Dim r As String = ""
            Dim found As Boolean = True
            Dim rp As New RequestAndPrepareBatch_Data
            Assert.True(m.RequestPrepareBatch_SearchWorkingBatchForThisStaff(1, Request, found, rp, r), r)
            Assert.False(found)
            ' When nothing is found, both batch IDs come back as -1.
            Assert.Equal({-1, -1}, {rp.RequestBatchData.DocumentBatchID, rp.PrepareMatrixBatchData.BatchData.DocumentBatchID})
            Dim made = NewFilledBatch(m)
            ' The working batch of staff 1 is found, together with its prepare matrix.
            Assert.True(m.RequestPrepareBatch_SearchWorkingBatchForThisStaff(1, Request, found, rp, r), r)
            Assert.True(found)
            Assert.Equal({made.RequestBatchData.DocumentBatchID, made.PrepareMatrixBatchData.BatchData.DocumentBatchID}, {rp.RequestBatchData.DocumentBatchID, rp.PrepareMatrixBatchData.BatchData.DocumentBatchID})
            Assert.Equal("101:2=24,3=12;102:2=5,3=0", Matrix(rp))

            Assert.True(m.RequestPrepareBatch_SaveDocumentBatch(made, Seed.Warehouse, Date.Today, Date.Today.AddDays(1), "RP", "", r), r)
            Assert.True(m.RequestPrepareBatch_SearchWorkingBatchFromDueDate(Date.Today.AddDays(1), Request, Seed.Warehouse, found, rp, r), r)
            Assert.True(found)
            ' The search by due date matches the saved batch and builds a matrix with two
            ' inventory columns.
            Assert.Equal({made.RequestBatchData.DocumentBatchID, 2}, {rp.RequestBatchData.DocumentBatchID, rp.PrepareMatrixBatchData.InventoryListInBatch.Count})
            Assert.True(m.RequestPrepareBatch_SearchWorkingBatchFromDueDate(Date.Today, Request, Seed.Warehouse, found, rp, r), r)
            ' Today is not the saved due date, so nothing is found.
            Assert.False(found)
        End Using
    End Sub
End Class
