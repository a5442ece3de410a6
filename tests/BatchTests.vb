''' <summary>J16 transfer groups and J17 document batches (request batch to prepare batch to transfer, matrix form).</summary>
Public Class BatchTests
    ''' <summary>
    ''' Document type IDs of transfer group 1 as SeedBatch inserts them.
    ''' </summary>
    Friend Const Request As Integer = 17
    Friend Const Prepare As Integer = 55
    Friend Const Transfer As Integer = 3

    ''' <summary>
    ''' Transfer group 1 (request 17, prepare 55, transfer 3, RO 25; zero lines removed on approval,
    ''' one unit per material, stock shown), approved requests of yesterday to the warehouse from
    ''' shop A (flour 2 boxes, sugar 5 pieces) and shop B (flour 1 box), and a direct RO of the
    ''' warehouse three days ago giving it 100 flour and 1 sugar.
    ''' </summary>
    Friend Shared Function SeedBatch() As MySqlConnection
        ' The caller owns the returned connection and disposes of it in its Using block.
        Dim conn As MySqlConnection = Seed.Basic()
        ' Dates are built from CURDATE, so the seed stays relative to the test day. Requests 1001
        ' (inventory 2) and 1002 (inventory 3) both go to ToInvID 1, approved, dated yesterday.
        ' UnitSmallAmount holds pieces: 2 boxes give 24 pieces and 1 box gives 12, so a box is 12
        ' pieces. Document 2001 gives inventory 1 its stock of 100 flour and 1 sugar.
        Exec(conn, "INSERT INTO DocumentTypeTransferGroupProperty (TransferGroupID, RequestDocumentTypeID, PrepareDocumentTypeID, TransferDocumentTypeID, ROTransferDocumentTypeID, Activated, RemoveZeroAmountMaterialWhenApproveBatch, GroupMaterialToOneUnitWhenCreatePrepareDocument, DisplayCurrentStockInMatrix) VALUES (1,17,55,3,25,1,1,1,1);" &
            "INSERT INTO Document (DocumentID, ShopID, DocumentTypeID, DocumentStatus, DocumentYear, DocumentMonth, DocumentNumber, DocumentDate, ProductLevelID, ToInvID) VALUES " &
            "(1001,2,17,2,YEAR(CURDATE()),MONTH(CURDATE()),1,CURDATE() - INTERVAL 1 DAY,2,1),(1002,3,17,2,YEAR(CURDATE()),MONTH(CURDATE()),1,CURDATE() - INTERVAL 1 DAY,3,1)," &
            "(2001,1,39,2,YEAR(CURDATE()),MONTH(CURDATE()),1,CURDATE() - INTERVAL 3 DAY,1,1);" &
            "INSERT INTO DocDetail (DocDetailID, DocumentID, ShopID, ProductID, ProductUnit, ProductAmount, UnitID, UnitName, UnitSmallAmount) VALUES " &
            "(1,1001,2,101,1,2,2,'box',24),(2,1001,2,102,1,5,1,'piece',5),(1,1002,3,101,1,1,2,'box',12),(1,2001,1,101,1,100,1,'piece',100),(2,2001,1,102,1,1,1,'piece',1)")
        Return conn
    End Function

    ''' <summary>A saved request batch of the warehouse holding requests 1001 and 1002, dated today.</summary>
    Friend Shared Function SavedRequestBatch(m As Global.POSInventoryJALLABEXModule.POSInventoryJALLABEXModule) As DocumentBatch_Data
        ' r receives the module's message and is passed as the assertion message, so a failed step
        ' shows why.
        Dim r As String = ""
        Dim batch As DocumentBatch_Data = Nothing
        Assert.True(m.Batch_NewDocumentBatch(Request, Seed.Warehouse, batch, r), r)
        ' The seven-day window reaches yesterday's requests; the two False flags search by
        ' document date and leave out requests with no delivery date.
        Assert.True(m.Batch_AddDocumentDataInToBatch(m.Batch_SearchRequestDocumentForAddToBatch(CStr(Request), Date.Today.AddDays(-7), Date.Today, Seed.Warehouse, False, False), batch, r), r)
        ' Saved today with a due date of tomorrow, which the due-date searches later look for.
        Assert.True(m.Batch_SaveDocumentBatch(batch, Seed.Warehouse, Date.Today, Date.Today.AddDays(1), "Batch one", "note", r), r)
        Return batch
    End Function

    Private Shared Function Str(conn As MySqlConnection, sql As String) As String
        Dim v As Object = Scalar(conn, sql)
        ' Scalar gives DBNull for a NULL result, such as Group_Concat over no rows; that becomes
        ' "".
        Return If(IsDBNull(v), "", CStr(v))
    End Function

    Private Shared Function N(d As Decimal) As String
        ' "0.####" drops trailing zeros, so 24.0000 gives "24" and 2.5 gives "2.5", and amounts
        ' compare as text.
        Return d.ToString("0.####")
    End Function

    Private Shared Function Ids(list As List(Of DocumentTypeFromTransferGroup_Data)) As String
        ' Renders each type as "ID:Name" joined by commas, keeping list order, e.g.
        ' "3:Transfer,1000:Transfer Bakery".
        Return String.Join(",", list.Select(Function(x) x.DocumentTypeID & ":" & x.DocumentTypeName))
    End Function

    <Fact>
    Public Sub TransferGroupsListTheirTypesPerFormAndFindTheGroupOfAType()
        Using conn = SeedBatch()
            ' A second active group (request bakery 1002 to transfer bakery 1000) and an inactive one.
            Exec(conn, "INSERT INTO DocumentTypeTransferGroupProperty (TransferGroupID, RequestDocumentTypeID, PrepareDocumentTypeID, TransferDocumentTypeID, ROTransferDocumentTypeID, Activated, RemoveZeroAmountMaterialWhenApproveBatch, DefaultDeliveryDayForRequestDocument) VALUES (2,1002,55,1000,25,1,0,2),(3,63,12,6,47,0,0,0)")
            ' The module runs as staff 1 at inventory 1.
            Dim m = NewModule(conn, 1, Seed.Warehouse)
            Dim rq As New List(Of DocumentTypeFromTransferGroup_Data), pp As New List(Of DocumentTypeFromTransferGroup_Data)
            Dim tr As New List(Of DocumentTypeFromTransferGroup_Data), ro As New List(Of DocumentTypeFromTransferGroup_Data)
            Dim r As String = ""
            ' The four lists are filled through the arguments, one per form.
            Assert.True(m.TransferGroup_ListAllTransferGroupDocument(rq, pp, tr, ro, r), r)
            ' Groups 1 and 2 are active; group 3 is inactive, so its type 63 does not appear.
            Assert.Equal("17:Request,1002:Request Bakery", Ids(rq))
            ' Both active groups name prepare type 55, yet it appears only once.
            Assert.Equal("55:Prepare Material", Ids(pp))
            Assert.Equal("3:Transfer,1000:Transfer Bakery", Ids(tr))
            ' Return type 25 is shared by both groups and is listed once as well.
            Assert.Equal("25:Receive from Transfer", Ids(ro))
            ' The flags are per group: group 1 removes zero lines on approval, group 2 does not
            ' and has a default delivery day of 2.
            Assert.True(rq(0).RemoveZeroAmountWhenApproveBatch)
            Assert.False(rq(1).RemoveZeroAmountWhenApproveBatch)
            Assert.Equal(2, rq(1).DefaultDeliveryDayForRequestDocument)

            ' The types of the group a request type belongs to, seen as another form.
            Assert.Equal("3:Transfer", Ids(m.TransferGroup_GetDocumentTypeFor(Document_Data.DocumentFormType.Form_Request, Request, Document_Data.DocumentFormType.Form_Transfer)))
            ' In the reverse direction, transfer type 1000 belongs only to group 2, whose request
            ' type is 1002.
            Assert.Equal("1002:Request Bakery", Ids(m.TransferGroup_GetDocumentTypeFor(Document_Data.DocumentFormType.Form_Transfer, 1000, Document_Data.DocumentFormType.Form_Request)))
            ' Return type 25 is in both active groups, so 55 comes back once per group; this
            ' lookup keeps duplicates that the full list merged.
            Assert.Equal("55:Prepare Material,55:Prepare Material", Ids(m.TransferGroup_GetDocumentTypeFor(Document_Data.DocumentFormType.Form_ROFromTransfer, 25, Document_Data.DocumentFormType.Form_PrepareMaterial)))
            ' A type in no group has none.
            Assert.Empty(m.TransferGroup_GetDocumentTypeFor(Document_Data.DocumentFormType.Form_Request, 1, Document_Data.DocumentFormType.Form_Transfer))

            ' With no active group each list still holds the standard type of its form.
            Exec(conn, "UPDATE DocumentTypeTransferGroupProperty SET Activated = 0")
            ' The lists are emptied so the second call's results are not mixed with the first.
            rq.Clear() : pp.Clear() : tr.Clear() : ro.Clear()
            Assert.True(m.TransferGroup_ListAllTransferGroupDocument(rq, pp, tr, ro, r), r)
            ' Each list falls back to one standard type of its form even with no active group.
            Assert.Equal({"17:Request", "55:Prepare Material", "3:Transfer", "25:Receive from Transfer"}, {Ids(rq), Ids(pp), Ids(tr), Ids(ro)})
        End Using
    End Sub

    <Fact>
    Public Sub RequestBatchIsFilledSavedFoundAndApprovedIntoAPrepareBatch()
        Using conn = SeedBatch()
            Dim m = NewModule(conn, 1, Seed.Warehouse)
            Dim r As String = ""
            Dim today As Date = Date.Today
            Dim found = m.Batch_SearchRequestDocumentForAddToBatch(CStr(Request), today.AddDays(-7), today, Seed.Warehouse, False, False)
            ' Sorted in the test because the search's row order is not asserted.
            Assert.Equal({1001, 1002}, found.Select(Function(d) d.DocumentID).OrderBy(Function(x) x))

            Dim batch As DocumentBatch_Data = Nothing
            Assert.True(m.Batch_NewDocumentBatch(Request, Seed.Warehouse, batch, r), r)
            ' A new batch is status 0, owned by the warehouse, and held by staff 1 through
            ' CurrentAccessStaff.
            Assert.Equal({0, Seed.Warehouse, 1}, {batch.BatchStatus, batch.DocumentShopID, CInt(Scalar(conn, "SELECT CurrentAccessStaff FROM DocumentBatch WHERE DocumentBatchID = " & batch.DocumentBatchID))})
            Assert.True(m.Batch_AddDocumentDataInToBatch(found, batch, r), r)
            ' Adding the same documents again changes nothing.
            Assert.True(m.Batch_AddDocumentDataInToBatch(found, batch, r), r)
            ' After two adds of the same documents the batch holds each once, and each points to
            ' the batch with DocumentBatchShopID 1.
            Assert.Equal(2, batch.DocumentInBatchList.Count)
            Assert.Equal("1001:1,1002:1", Str(conn, "SELECT Group_Concat(DocumentID, ':', DocumentBatchShopID ORDER BY DocumentID) FROM Document WHERE DocumentBatchID = " & batch.DocumentBatchID))

            ' A batch saved with no inventory is refused and stays new.
            Assert.False(m.Batch_SaveDocumentBatch(batch, 0, today, today.AddDays(1), "Batch one", "note", r))
            ' Nothing was written: the batch keeps status 0 and a NULL name.
            Assert.Equal("Save Document Batch : no inventory.", r)
            Assert.Equal("0:", Str(conn, "SELECT Concat(BatchStatus, ':', IfNull(BatchName, '')) FROM DocumentBatch"))

            Assert.True(m.Batch_SaveDocumentBatch(batch, Seed.Warehouse, today, today.AddDays(1), "Batch one", "note", r), r)
            ' Type 17, then the save date as yyMM, then batch number 1 padded to four digits.
            Dim number As String = Request & "-" & today.ToString("yyMM") & "-0001"
            Assert.Equal(number, batch.BatchNumber)
            ' CObj(1) makes the expected array Object-typed so it compares element by element with
            ' ItemArray.
            Assert.Equal({CObj(1), 1, "Batch one", "note", today, today.AddDays(1)}, Rows(conn, "SELECT BatchStatus, BatchNumber, BatchName, BatchNote, BatchDate, BatchDueDate FROM DocumentBatch").Rows(0).ItemArray)

            ' The saved batch (status 1) is found with "1" as the second argument and, on the next
            ' line, not with "2".
            Dim searched = m.Batch_SearchRequestBatch(Request, "1", today, today, "1, 2", False, False)
            Assert.Equal({number, "Warehouse", "Request"}, {searched.Single().BatchNumber, searched(0).BatchInvetoryName, searched(0).BatchTypeName})
            Assert.Empty(m.Batch_SearchRequestBatch(Request, "2", today, today, "1", False, False))
            Dim loaded As DocumentBatch_Data = Nothing
            ' The staff who holds the batch can load it.
            Assert.True(m.Batch_LoadDocumentBatchDetail(batch.DocumentBatchID, batch.DocumentShopID, 0, 0, loaded, r), r)
            Assert.Equal({"Batch one", number}, {loaded.BatchName, loaded.BatchNumber})
            ' Each request shows its ProductLevelID as the source and its ToInvID as the target,
            ' by name.
            Assert.Equal("Shop A>Warehouse,Shop B>Warehouse", String.Join(",", loaded.DocumentInBatchList.OrderBy(Function(d) d.DocumentID).Select(Function(d) d.DocumentInventoryName & ">" & d.DocumentToInventoryName)))

            Dim prep As DocumentBatch_Data = Nothing
            ' Approval fills prep with the new prepare batch.
            Assert.True(m.Batch_ApproveAndConvertRequestBatchToPrepareBatch(1, batch, prep, r), r)
            ' The request batch becomes status 2 in memory and in the table; the prepare batch
            ' starts at status 1, with type 55 and a reference to the request batch in shop 1.
            Assert.Equal(2, batch.BatchStatus)
            Assert.Equal({2, 1, Prepare}, {CInt(Scalar(conn, "SELECT BatchStatus FROM DocumentBatch WHERE DocumentBatchID = " & batch.DocumentBatchID)), prep.BatchStatus, prep.BatchType})
            Assert.Equal({batch.DocumentBatchID, 1}, {prep.DocumentBatchRefID, prep.DocumentBatchRefShopID})
            ' One prepare document per requesting shop, from the warehouse to the shop, with the requested amounts (every material of the batch in each).
            Assert.Equal("1>2:101=24,102=5;1>3:101=12,102=0", Str(conn, "SELECT Group_Concat(x ORDER BY x SEPARATOR ';') FROM (SELECT Concat(d.ProductLevelID, '>', d.ToInvID, ':', Group_Concat(dd.ProductID, '=', dd.UnitSmallAmount+0e0 ORDER BY dd.ProductID)) x FROM Document d JOIN DocDetail dd ON dd.DocumentID = d.DocumentID AND dd.ShopID = d.ShopID WHERE d.DocumentTypeID = 55 AND d.DocumentBatchID = " & prep.DocumentBatchID & " GROUP BY d.DocumentID) t"))
            ' Each request now refers to the prepare document of its shop.
            Assert.Equal(0L, CLng(Scalar(conn, "SELECT Count(*) FROM Document rq LEFT JOIN Document pp ON pp.DocumentID = rq.DocumentIDRef AND pp.ShopID = rq.DocIDRefShopID AND pp.ToInvID = rq.ProductLevelID AND pp.DocumentTypeID = 55 WHERE rq.DocumentTypeID = 17 AND pp.DocumentID IS NULL")))
            ' Approval adds exactly one link row from the request batch.
            Assert.Equal(1L, CLng(Scalar(conn, "SELECT Count(*) FROM DocumentBatchLink WHERE ReferenceFromBatchID = " & batch.DocumentBatchID)))
            Dim refID, refShop As Integer
            ' refID and refShop are filled through the arguments.
            m.Batch_GetReferFromBatchID(prep.DocumentBatchID, prep.DocumentShopID, refID, refShop)
            Assert.Equal({batch.DocumentBatchID, 1}, {refID, refShop})
            Dim prepSearched = m.Batch_SearchPrepareOrTransfreBatch(Prepare, "", today, today, "1", False, False)
            ' The prepare batch shows the request batch's number as BatchRefNumber.
            Assert.Equal(number, prepSearched.Single().BatchRefNumber)

            ' An approved batch is not approved again.
            Dim again As DocumentBatch_Data = Nothing
            ' A batch at status 2 is refused, and no third batch is created.
            Assert.False(m.Batch_ApproveAndConvertRequestBatchToPrepareBatch(1, batch, again, r))
            Assert.Equal("Approve Request Batch : the batch is already approved or cancelled.", r)
            Assert.Equal(2L, CLng(Scalar(conn, "SELECT Count(*) FROM DocumentBatch")))
        End Using
    End Sub

    <Fact>
    Public Sub PrepareMatrixIsEditedStockCheckedAndApproved()
        Using conn = SeedBatch()
            Dim m = NewModule(conn, 1, Seed.Warehouse)
            Dim r As String = ""
            Dim prep As DocumentBatch_Data = Nothing
            ' The prepare batch is built from a saved request batch in one step.
            Assert.True(m.Batch_ApproveAndConvertRequestBatchToPrepareBatch(1, SavedRequestBatch(m), prep, r), r)
            Dim matrix As DocumentBatchMatrixForm_Data = Nothing
            Assert.True(m.Batch_LoadDocumentBatchDetailByMatrix(prep.DocumentBatchID, prep.DocumentShopID, 0, 0, matrix, r), r)
            ' The two requesting shops form the matrix columns, in ID order.
            Assert.Equal("2:Shop A,3:Shop B", String.Join(",", matrix.InventoryListInBatch.Select(Function(i) i.InventoryID & ":" & i.InventoryName)))
            ' Rows in pieces (one unit per material), per shop, with the warehouse stock.
            Dim matrixText = Function() String.Join(";", matrix.MaterialInMatrixList.OrderBy(Function(x) x.MaterialData.MaterialID).Select(Function(x) x.MaterialData.MaterialID & ":" & String.Join(",", x.MaterialInInventoryList.Select(Function(a) a.InventoryID & "=" & N(a.UnitSmallAmount))) & " total " & N(x.TotalSmallAmount) & " stock " & N(x.CurrentSmallAmount)))
            ' Flour is 24 + 12 = 36 pieces against a stock of 100 from document 2001; sugar is 5 +
            ' 0 = 5 against 1. Shop B shows sugar 0 because each prepare document holds every
            ' material of the batch.
            Assert.Equal("101:2=24,3=12 total 36 stock 100;102:2=5,3=0 total 5 stock 1", matrixText())

            ' Shop B gets 4 sugar (a new line) and no flour.
            Assert.True(m.Batch_UpdateMaterialAmountInMatrix({Seed.Sugar, Seed.Flour}, {1, 1}, {Seed.ShopB, Seed.ShopB}, {4D, 0D}, matrix, r), r)
            ' Shop B's flour drops from 12 to 0, so the total is 24; its sugar rises from 0 to 4,
            ' so the total is 9. The arrays are read by position, one change per index, and the
            ' stock is unchanged.
            Assert.Equal("101:2=24,3=0 total 24 stock 100;102:2=5,3=4 total 9 stock 1", matrixText())
            ' The change reaches the prepare document of inventory 3 in the table at once.
            Assert.Equal("101=0,102=4", Str(conn, "SELECT Group_Concat(dd.ProductID, '=', dd.UnitSmallAmount+0e0 ORDER BY dd.ProductID) FROM Document d JOIN DocDetail dd ON dd.DocumentID = d.DocumentID AND dd.ShopID = d.ShopID WHERE d.DocumentTypeID = 55 AND d.ToInvID = 3"))
            ' A material not in the batch is refused and nothing changes.
            Assert.False(m.Batch_UpdateMaterialAmountInMatrix(999, 1, Seed.ShopB, 4D, matrix, r))
            ' The single-value overload refuses a material that is not in the matrix.
            Assert.Equal("Update Material Amount : MaterialID = 999 is not in this batch.", r)

            ' The warehouse has 1 sugar for 9.
            Dim shortList As List(Of MaterialTransferAndCurrentAmount_Data) = Nothing
            ' Sugar needs 9 but only 1 is in stock.
            Assert.False(m.Batch_CheckMaterialInStockEnoughForPrepareDocumentBatch(matrix, shortList))
            Assert.Equal({Seed.Sugar}, shortList.Select(Function(x) x.MaterialID))
            ' Flour (24 of 100) is enough, so only sugar is listed, with 9 against 1.
            Assert.Equal({9D, 1D}, {shortList(0).TransferAmount, shortList(0).CurrentAmount})

            ' Approval does not call the stock check; it succeeds even though the check failed.
            Assert.True(m.Batch_ApprovePrepareBatchMatrixForm(1, matrix, r), r)
            ' The batch status and both prepare documents are now 2, giving "2,2,2".
            Assert.Equal("2,2,2", Str(conn, "SELECT Concat((SELECT BatchStatus FROM DocumentBatch WHERE DocumentBatchID = " & prep.DocumentBatchID & "), ',', Group_Concat(DocumentStatus)) FROM Document WHERE DocumentTypeID = 55"))
            ' The flour line of shop B had no amount left and is gone.
            Assert.Equal("102=4", Str(conn, "SELECT Group_Concat(dd.ProductID, '=', dd.UnitSmallAmount+0e0) FROM Document d JOIN DocDetail dd ON dd.DocumentID = d.DocumentID AND dd.ShopID = d.ShopID WHERE d.DocumentTypeID = 55 AND d.ToInvID = 3"))
            ' A second approval is refused with its own message.
            Assert.False(m.Batch_ApprovePrepareBatchMatrixForm(1, matrix, r))
            Assert.Equal("Approve Document Batch : the batch is already approved or cancelled.", r)
        End Using
    End Sub

    <Fact>
    Public Sub WorkingBatchIsFoundDocumentsRemovedAndTheBatchCancelled()
        Using conn = SeedBatch()
            Dim m = NewModule(conn, 1, Seed.Warehouse)
            Dim r As String = ""
            Dim b As DocumentBatch_Data = Nothing
            ' found starts True, so the False assertion proves the search cleared it.
            Dim found As Boolean = True
            Assert.True(m.Batch_SearchWorkingBatchForThisStaff(1, Request, found, b, r), r)
            Assert.False(found)
            ' With no working batch the call still returns True, and the batch carries ID -1.
            Assert.Equal(-1, b.DocumentBatchID)
            Dim created As DocumentBatch_Data = Nothing
            Assert.True(m.Batch_NewDocumentBatch(Request, Seed.Warehouse, created, r), r)
            ' This overload adds one document by its ID and shop.
            Assert.True(m.Batch_AddDocumentDataInToBatch(1001, Seed.ShopA, created, r), r)
            Assert.True(m.Batch_AddDocumentDataInToBatch(1002, Seed.ShopB, created, r), r)
            Assert.True(m.Batch_SearchWorkingBatchForThisStaff(1, Request, found, b, r), r)
            Assert.True(found)
            ' The new batch, status 0 and held by staff 1, counts as staff 1's working batch with
            ' both documents.
            Assert.Equal({created.DocumentBatchID, 2}, {b.DocumentBatchID, b.DocumentInBatchList.Count})

            Assert.True(m.Batch_RemoveDocumentDataFromToBatch(1001, Seed.ShopA, b, r), r)
            Assert.Equal({1002}, b.DocumentInBatchList.Select(Function(d) d.DocumentID))
            ' Document 1001 leaves the batch (DocumentBatchID 0) and stays approved (status 2).
            Assert.Equal("1001:0:2", Str(conn, "SELECT Concat(DocumentID, ':', DocumentBatchID, ':', DocumentStatus) FROM Document WHERE DocumentID = 1001"))
            ' A document not in the batch is not removed.
            Assert.False(m.Batch_RemoveDocumentDataFromToBatch(1001, Seed.ShopA, b, r))
            ' Removing 1001 a second time is refused because it is no longer in the batch.
            Assert.Equal("Remove Document From Batch : DocumentID = 1001, ShopID = 2 is not in this batch.", r)

            Assert.True(m.Batch_CancelDocumentBatch(1, b, r), r)
            ' Cancelling sets status 99.
            Assert.Equal(99, b.BatchStatus)
            ' The requests of a cancelled request batch go back out of it, still approved.
            Assert.Equal("99;1001:0:2,1002:0:2", Str(conn, "SELECT Concat((SELECT BatchStatus FROM DocumentBatch), ';', Group_Concat(DocumentID, ':', DocumentBatchID, ':', DocumentStatus ORDER BY DocumentID)) FROM Document WHERE DocumentTypeID = 17"))
            Assert.False(m.Batch_CancelDocumentBatch(1, b, r))
            ' A cancelled batch cannot be cancelled again.
            Assert.Equal("Cancel Document Batch : the batch is already cancelled.", r)
            ' Both requests can be found for a new batch again.
            Assert.Equal(2, m.Batch_SearchRequestDocumentForAddToBatch(CStr(Request), Date.Today.AddDays(-7), Date.Today, Seed.Warehouse, False, False).Count)
        End Using
    End Sub

    <Fact>
    Public Sub SavedBatchIsFoundByDueDateAlsoAsAMatrix()
        Using conn = SeedBatch()
            Dim m = NewModule(conn, 1, Seed.Warehouse)
            Dim r As String = ""
            Dim prep As DocumentBatch_Data = Nothing
            Dim rqBatch = SavedRequestBatch(m)
            Dim found As Boolean
            Dim b As DocumentBatch_Data = Nothing
            Assert.True(m.Batch_SearchWorkingBatchFromDueDate(Date.Today.AddDays(1), Request, Seed.Warehouse, found, b, r), r)
            Assert.True(found)
            ' The saved batch is due tomorrow, so that date finds it.
            Assert.Equal(rqBatch.DocumentBatchID, b.DocumentBatchID)
            Assert.True(m.Batch_SearchWorkingBatchFromDueDate(Date.Today, Request, Seed.Warehouse, found, b, r), r)
            ' Today is not the due date, so nothing is found.
            Assert.False(found)

            Assert.True(m.Batch_ApproveAndConvertRequestBatchToPrepareBatch(1, rqBatch, prep, r), r)
            Dim matrix As DocumentBatchMatrixForm_Data = Nothing
            Assert.True(m.Batch_SearchWorkingBatchFromDueDateMatrixForm(Date.Today.AddDays(1), Prepare, Seed.Warehouse, found, matrix, r), r)
            Assert.True(found)
            ' The prepare batch is found by the same due date as its request batch and has 2
            ' inventories and 2 materials.
            Assert.Equal({prep.DocumentBatchID, 2, 2}, {matrix.BatchData.DocumentBatchID, matrix.InventoryListInBatch.Count, matrix.MaterialInMatrixList.Count})
            Assert.True(m.Batch_SearchWorkingBatchFromDueDate(Date.Today.AddDays(1), Request, Seed.Warehouse, found, b, r), r)
            ' The approved request batch is no longer a working batch.
            Assert.False(found)
        End Using
    End Sub

    <Fact>
    Public Sub BatchDateMayNotFallOnOrBeforeTheLastStockCount()
        Using conn = SeedBatch()
            Dim m = NewModule(conn, 1, Seed.Warehouse)
            Dim r As String = ""
            Dim batch As DocumentBatch_Data = Nothing
            Assert.True(m.Batch_NewDocumentBatch(Request, Seed.Warehouse, batch, r), r)
            ' A daily stock count of the warehouse yesterday.
            Exec(conn, "INSERT INTO Document (DocumentID, ShopID, DocumentTypeID, DocumentStatus, DocumentDate, ApproveDate, ProductLevelID) VALUES (3001,1,24,2,CURDATE() - INTERVAL 1 DAY,NOW(),1)")
            ' The batch date equals the count's date, yesterday, and is refused; Nothing is passed
            ' as the due date.
            Assert.False(m.Batch_SaveDocumentBatch(batch, Seed.Warehouse, Date.Today.AddDays(-1), Nothing, "", "", r))
            ' The message names today, the first date after the count.
            Assert.Contains("is before " & Date.Today.ToString("yyyy-MM-dd"), r)
            ' The refused save leaves the batch at status 0.
            Assert.Equal(0, CInt(Scalar(conn, "SELECT BatchStatus FROM DocumentBatch")))
            Assert.True(m.Batch_SaveDocumentBatch(batch, Seed.Warehouse, Date.Today, Nothing, "", "", r), r)
            ' A transfer-stock document tomorrow: a batch may be dated that day but not before.
            Dim other As DocumentBatch_Data = Nothing
            Assert.True(m.Batch_NewDocumentBatch(Request, Seed.Warehouse, other, r), r)
            ' Adds an approved type 10 document dated tomorrow.
            Exec(conn, "INSERT INTO Document (DocumentID, ShopID, DocumentTypeID, DocumentStatus, DocumentDate, ProductLevelID) VALUES (3002,1,10,2,CURDATE() + INTERVAL 1 DAY,1)")
            Assert.False(m.Batch_SaveDocumentBatch(other, Seed.Warehouse, Date.Today, Nothing, "", "", r))
            ' The same day as that document is accepted; only earlier dates are refused, unlike a
            ' stock count, whose own day is refused.
            Assert.True(m.Batch_SaveDocumentBatch(other, Seed.Warehouse, Date.Today.AddDays(1), Nothing, "", "", r), r)
        End Using
    End Sub

    <Fact>
    Public Sub TransferBatchApprovesItsTransferDocuments()
        Using conn = SeedBatch()
            ' Transfer documents 3001 (to inventory 2) and 3002 (to inventory 3) start at status
            ' 1.
            Exec(conn, "INSERT INTO Document (DocumentID, ShopID, DocumentTypeID, DocumentStatus, DocumentDate, ProductLevelID, ToInvID) VALUES (3001,1,3,1,CURDATE(),1,2),(3002,1,3,1,CURDATE(),1,3);" &
                 "INSERT INTO DocDetail (DocDetailID, DocumentID, ShopID, ProductID, ProductUnit, ProductAmount, UnitID, UnitName, UnitSmallAmount) VALUES (1,3001,1,101,1,1,2,'box',12),(2,3001,1,102,1,1,1,'piece',1),(1,3002,1,101,1,10,1,'piece',10)")
            Dim m = NewModule(conn, 1, Seed.Warehouse)
            Dim r As String = ""
            Dim tb As DocumentBatch_Data = Nothing
            Assert.True(m.Batch_NewDocumentBatch(Transfer, Seed.Warehouse, tb, r), r)
            Assert.True(m.Batch_AddDocumentDataInToBatch(3001, 1, tb, r), r)
            ' The two documents are added by ID with shop 1.
            Assert.True(m.Batch_AddDocumentDataInToBatch(3002, 1, tb, r), r)
            ' A batch not saved yet is not approved.
            Assert.False(m.Batch_ApproveTransferFromPrepareBatch(1, Date.Today, tb, r))
            Assert.Equal("Approve Transfer Batch : save the batch before approving it.", r)
            ' The refused approval leaves both documents at status 1.
            Assert.Equal("1,1", Str(conn, "SELECT Group_Concat(DocumentStatus) FROM Document WHERE DocumentTypeID = 3"))
            Assert.True(m.Batch_SaveDocumentBatch(tb, Seed.Warehouse, Date.Today, Nothing, "T", "", r), r)
            Assert.True(m.Batch_ApproveTransferFromPrepareBatch(1, Date.Today, tb, r), r)
            ' The in-memory documents are updated along with the batch.
            Assert.Equal({2, 2, 2}, {tb.BatchStatus, tb.DocumentInBatchList(0).DocumentStatus, tb.DocumentInBatchList(1).DocumentStatus})
            ' The table shows the batch and both transfers at status 2.
            Assert.Equal("2;2,2", Str(conn, "SELECT Concat((SELECT BatchStatus FROM DocumentBatch), ';', Group_Concat(DocumentStatus)) FROM Document WHERE DocumentTypeID = 3"))
        End Using
    End Sub

    <Fact>
    Public Sub AutoCreateMakesTheRequestAndPrepareBatchOfRecentRequests()
        Using conn = SeedBatch()
            Dim m = NewModule(conn, 1, Seed.Warehouse)
            Dim r As String = ""
            Dim rb As DocumentBatch_Data = Nothing, pb As DocumentBatch_Data = Nothing
            ' Requests of yesterday are outside a window of no day: nothing is made.
            Assert.False(m.Batch_AutoCreateRequestBatchAndPrepareBatch(Request, Seed.Warehouse, Date.Today, 0, rb, pb, r))
            Assert.Equal("Auto Create Request Batch : there is no request document to add.", r)
            ' A window of 0 days does not reach yesterday's requests, and no batch is written.
            Assert.Equal(0L, CLng(Scalar(conn, "SELECT Count(*) FROM DocumentBatch")))
            ' A 1-day window reaches yesterday, and the call builds both batches.
            Assert.True(m.Batch_AutoCreateRequestBatchAndPrepareBatch(Request, Seed.Warehouse, Date.Today, 1, rb, pb, r), r)
            ' The request batch is approved and holds 2 requests; the prepare batch stays at
            ' status 1 with one document per shop.
            Assert.Equal({2, 2, 1, 2}, {rb.BatchStatus, rb.DocumentInBatchList.Count, pb.BatchStatus, pb.DocumentInBatchList.Count})
            Assert.Equal("17:2,55:1", Str(conn, "SELECT Group_Concat(BatchTypeID, ':', BatchStatus ORDER BY BatchTypeID) FROM DocumentBatch"))
            ' Both prepare documents point to the new prepare batch.
            Assert.Equal(2L, CLng(Scalar(conn, "SELECT Count(*) FROM Document WHERE DocumentTypeID = 55 AND DocumentBatchID = " & pb.DocumentBatchID)))
        End Using
    End Sub

    <Fact>
    Public Sub InventoriesWithoutARequestInTheBatchAreListed()
        Using conn = SeedBatch()
            ' Adds inventory 4, Shop C, and makes it visible from inventory 1.
            Exec(conn, "INSERT INTO ProductLevel (ProductLevelID, ProductLevelCode, ProductLevelName, ProductLevelOrder, IsInv) VALUES (4,'SC','Shop C',4,1);" &
                 "INSERT INTO InventoryView (ViewFromProductLevelID, InventoryID, InventoryCode, InventoryName) VALUES (1,4,'SC','Shop C')")
            Dim m = NewModule(conn, 1, Seed.Warehouse)
            Dim r As String = ""
            Dim batch As DocumentBatch_Data = Nothing
            Assert.True(m.Batch_NewDocumentBatch(Request, Seed.Warehouse, batch, r), r)
            Dim list As List(Of ListInventory_Data) = Nothing
            Assert.True(m.Batch_ListInventoryNotInRequestBatch(batch.DocumentBatchID, batch.DocumentShopID, Request, Seed.Warehouse, list, r), r)
            ' With no requests added, every shop visible from the warehouse is listed.
            Assert.Equal({2, 3, 4}, list.Select(Function(i) i.InventoryID))
            Assert.True(m.Batch_AddDocumentDataInToBatch(1001, Seed.ShopA, batch, r), r)
            Assert.True(m.Batch_ListInventoryNotInRequestBatch(batch.DocumentBatchID, batch.DocumentShopID, Request, Seed.Warehouse, list, r), r)
            ' After shop A's request is added, Shop B and Shop C remain, with their codes and
            ' names.
            Assert.Equal("3:SB:Shop B,4:SC:Shop C", String.Join(",", list.Select(Function(i) i.InventoryID & ":" & i.InventoryCode & ":" & i.InventoryName)))
        End Using
    End Sub
    <Fact>
    Public Sub RequestSearchByDeliveryDateTakesTheEndDayAndOptionallyNoDate()
        Using conn = SeedBatch()
            ' Request 1001 is now due in two days; 1002 has no due date.
            Exec(conn, "UPDATE Document SET DueDate = CURDATE() + INTERVAL 2 DAY WHERE DocumentID = 1001")
            Dim m = NewModule(conn, 1, Seed.Warehouse)
            ' Offsets are days from today; True searches by delivery date, and noDate adds
            ' requests that have no due date.
            Dim ids = Function(s As Integer, e As Integer, noDate As Boolean) String.Join(",", m.Batch_SearchRequestDocumentForAddToBatch(CStr(Request), Date.Today.AddDays(s), Date.Today.AddDays(e), Seed.Warehouse, True, noDate).Select(Function(d) d.DocumentID).OrderBy(Function(x) x))
            ' The end day is included: a due date of today + 2 falls inside [0, 2].
            Assert.Equal("1001", ids(0, 2, False))
            ' Nothing is due in [0, 1], and 1002 without a date is left out.
            Assert.Equal("", ids(0, 1, False))
            ' noDate brings in 1002.
            Assert.Equal("1002", ids(0, 1, True))
            ' [2, 2] matches 1001 by its date and 1002 by having none.
            Assert.Equal("1001,1002", ids(2, 2, True))
        End Using
    End Sub

    <Fact>
    Public Sub AWorkingBatchIsHeldByItsStaffUntilLeft()
        Using conn = SeedBatch()
            ' A second staff in role 1.
            Exec(conn, "INSERT INTO Staffs (StaffID, StaffRoleID, StaffCode, StaffFirstName, StaffLastName) VALUES (2, 1, 'S2', 'Staff', 'Two')")
            Dim m1 = NewModule(conn, 1, Seed.Warehouse)
            Dim m2 = NewModule(conn, 2, Seed.Warehouse)
            Dim r As String = ""
            ' The batch is saved by staff 1, who then holds it.
            Dim batch = SavedRequestBatch(m1)
            Dim other As DocumentBatch_Data = Nothing
            ' Staff 2 is refused while staff 1 holds the batch, with a message in r.
            Assert.False(m2.Batch_LoadDocumentBatchDetail(batch.DocumentBatchID, batch.DocumentShopID, 0, 0, other, r))
            Assert.NotEqual("", r)
            Assert.True(m1.Batch_ExitBatch(batch))
            ' Exiting releases the hold, setting CurrentAccessStaff to 0.
            Assert.Equal(0, CInt(Scalar(conn, "SELECT CurrentAccessStaff FROM DocumentBatch")))
            Assert.True(m2.Batch_LoadDocumentBatchDetail(batch.DocumentBatchID, batch.DocumentShopID, 0, 0, other, r), r)
            ' Staff 2 loads both documents and now holds the batch as staff 2.
            Assert.Equal({2, 2}, {other.DocumentInBatchList.Count, CInt(Scalar(conn, "SELECT CurrentAccessStaff FROM DocumentBatch"))})
            ' Staff 1 is now refused in turn.
            Assert.False(m1.Batch_LoadDocumentBatchDetail(batch.DocumentBatchID, batch.DocumentShopID, 0, 0, other, r))
            ' The status can be read without holding the batch.
            Assert.Equal(1, m1.Batch_GetCurrentBatchStatus(batch.DocumentBatchID, batch.DocumentShopID))
        End Using
    End Sub
End Class
