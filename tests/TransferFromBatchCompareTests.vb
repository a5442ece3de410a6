''' <summary>J30 transfer documents from prepare batches and J31 compare documents.</summary>
Public Class TransferFromBatchCompareTests

    ''' <summary>
    ''' Seed.Basic plus transfer group 1 (request 17, prepare 55, transfer 3, RO 25), PO setting 1
    ''' (PO type 1 from prepare batches, request 17 from/to the warehouse), approved prepare batch 1
    ''' of the warehouse with prepare documents to shop A (flour 5 pieces, sugar 2 boxes) and shop B
    ''' (flour 3 pieces), open prepare batch 2, and a direct RO of three days ago giving the
    ''' warehouse 100 flour and 100 sugar.
    ''' </summary>
    Friend Shared Function SeedPrepareBatches() As MySqlConnection
        ' Everything below rides on one multi-statement Exec, so a failure in any INSERT stops the
        ' seed before the batches exist and every test using it fails at setup.
        Dim conn As MySqlConnection = Seed.Basic()
        ' Batch 1 has BatchStatus 2 and batch 2 has BatchStatus 1. Prepare documents 1001 and 1002
        ' both point at batch 1 (DocumentBatchID 1, DocumentBatchShopID 1) and differ only by
        ' ToInvID 2 and 3. RO 2001 carries batch 0,0, so it sits in no batch. DocDetailID restarts
        ' at 1 in each document. The sugar line is 2 boxes giving UnitSmallAmount 24, so one box
        ' counts as 12 small units. Flour in 1001 was requested as 6 but prepared as 5.
        Exec(conn, "INSERT INTO DocumentTypeTransferGroupProperty (TransferGroupID, RequestDocumentTypeID, PrepareDocumentTypeID, TransferDocumentTypeID, ROTransferDocumentTypeID, Activated) VALUES (1,17,55,3,25,1);" &
            "INSERT INTO DocumentCreatePOFromBatchSetting (POID, PODisplayName, PODocumentTypeID, POFromBatchTypeID, RequestDocumentTypeID, RequestDocumentInventoryID, RequestDocumentToInventoryID) VALUES (1,'PO from prepare',1,55,17,1,1);" &
            "INSERT INTO DocumentBatch (DocumentBatchID, ShopID, BatchTypeID, BatchStatus, BatchYear, BatchMonth, BatchNumber, BatchDate, BatchInvID, BatchName) VALUES " &
            "(1,1,55,2,YEAR(CURDATE()),MONTH(CURDATE()),1,CURDATE() - INTERVAL 1 DAY,1,'Prepare 1'),(2,1,55,1,YEAR(CURDATE()),MONTH(CURDATE()),2,CURDATE() - INTERVAL 1 DAY,1,'Prepare 2');" &
            "INSERT INTO Document (DocumentID, ShopID, DocumentTypeID, DocumentStatus, DocumentYear, DocumentMonth, DocumentNumber, DocumentDate, ProductLevelID, ToInvID, DocumentBatchID, DocumentBatchShopID) VALUES " &
            "(1001,1,55,2,YEAR(CURDATE()),MONTH(CURDATE()),1,CURDATE() - INTERVAL 1 DAY,1,2,1,1),(1002,1,55,2,YEAR(CURDATE()),MONTH(CURDATE()),2,CURDATE() - INTERVAL 1 DAY,1,3,1,1)," &
            "(2001,1,39,2,YEAR(CURDATE()),MONTH(CURDATE()),1,CURDATE() - INTERVAL 3 DAY,1,1,0,0);" &
            "INSERT INTO DocDetail (DocDetailID, DocumentID, ShopID, ProductID, ProductUnit, ProductAmount, UnitID, UnitName, UnitSmallAmount, RequestSmallAmount, PrepareSmallAmount) VALUES " &
            "(1,1001,1,101,1,5,1,'piece',5,6,5),(2,1001,1,102,1,2,2,'box',24,24,24),(1,1002,1,101,1,3,1,'piece',3,3,3)," &
            "(1,2001,1,101,1,100,1,'piece',100,0,0),(2,2001,1,102,1,100,1,'piece',100,0,0)")
        Return conn
    End Function

    ''' <summary>The prepare batches plus transfer 3001, approved today, of flour 5 pieces and sugar 2 boxes from the warehouse to shop A.</summary>
    Private Shared Function SeedTransfer() As MySqlConnection
        ' The transfer's lines equal shop A's prepared amounts exactly (flour 5, sugar 24 small
        ' units), so a receive compared against it starts with no shortfall or surplus.
        Dim conn As MySqlConnection = SeedPrepareBatches()
        Exec(conn, "INSERT INTO Document (DocumentID, ShopID, DocumentTypeID, DocumentStatus, DocumentYear, DocumentMonth, DocumentNumber, DocumentDate, ProductLevelID, ToInvID) VALUES (3001,1,3,2,YEAR(CURDATE()),MONTH(CURDATE()),1,CURDATE(),1,2);" &
            "INSERT INTO DocDetail (DocDetailID, DocumentID, ShopID, ProductID, ProductUnit, ProductAmount, UnitID, UnitName, UnitSmallAmount, TransferSmallAmount) VALUES (1,3001,1,101,1,5,1,'piece',5,5),(2,3001,1,102,1,2,2,'box',24,24)")
        Return conn
    End Function

    ''' <summary>
    ''' First throws when the batch holds no entry for that inventory, which turns a missing shop
    ''' entry into a test failure rather than a Nothing.
    ''' </summary>
    Private Shared Function Entry(tfb As TransferDocumentFromBatch_Data, invID As Integer) As DocumentWithCompareMaterial_Data
        Return tfb.TransferFromReferDocumentList.First(Function(e) e.InventoryID = invID)
    End Function

    ''' <summary>
    ''' Reads the document's working lines from DocDetailTemp, not DocDetail, in DocDetailID order.
    ''' Rows are joined by ";" and fields by ",", so no lines gives "".
    ''' </summary>
    Private Shared Function Lines(conn As MySqlConnection, c As DocumentWithCompareMaterial_Data) As String
        ' The "+ 0" and the "0.##" format make stored decimals print without trailing zeros. For
        ' example, 7.00 prints as "7" and 12.00 as "12", which keeps the expected strings short.
        Return String.Join(";", Rows(conn, "SELECT ProductID, ProductAmount + 0, UnitID, UnitSmallAmount + 0 FROM DocDetailTemp WHERE DocumentID = " & c.MainDocument.DocumentID &
                                           " AND ShopID = " & c.MainDocument.DocumentShopID & " ORDER BY DocDetailID").Rows.Cast(Of DataRow).Select(Function(x) String.Join(",", x.ItemArray.Select(Function(v) CDec(v).ToString("0.##")))))
    End Function

    <Fact>
    Public Sub TransferBatchFromAnApprovedPrepareBatchMakesOneComparedTransferDocumentPerShop()
        Using conn = SeedPrepareBatches()
            Dim m = NewModule(conn, 1, Seed.Warehouse)
            Dim r As String = ""
            Dim tfb As TransferDocumentFromBatch_Data = Nothing
            ' r carries the module's reason and doubles as the assertion message, so a False
            ' result shows why. The batch comes back through the ByRef tfb, and its refer type
            ' "55" is the prepare type of transfer group 1.
            Assert.True(m.TransferDocumentFromBatch_CreateNewTransferDocumentBatch(3, Seed.Warehouse, tfb, r), r)
            Dim bid As Integer = tfb.TransferBatch.DocumentBatchID, bshop As Integer = tfb.TransferBatch.DocumentShopID
            Assert.Equal("55", tfb.ReferFromBatchType)
            Assert.Equal(3, CInt(Scalar(conn, "SELECT BatchTypeID FROM DocumentBatch WHERE DocumentBatchID = " & bid & " AND ShopID = " & bshop)))
            ' Searching the last seven days for inventory "1" returns only batch 1, because open
            ' batch 2 has the same date and still is not offered.
            Assert.Equal({1}, m.TransferDocumentFromBatch_SearchReferFromBatchForTransferBatch("55", 3, Date.Today.AddDays(-7), Date.Today, "1", False, False).Select(Function(f) f.DocumentBatchID))

            ' the open prepare batch 2 cannot be referred to, and nothing is linked
            Assert.False(m.TransferDocumentFromBatch_AddSelectReferFromBatch({2}, {1}, {55}, tfb, r))
            Assert.Contains("not approved", r)
            Assert.Equal(0L, CLng(Scalar(conn, "SELECT COUNT(*) FROM DocumentBatchLink")))

            ' The three arrays run in parallel: batch IDs, their shop IDs and their batch types,
            ' one position per referred batch.
            Assert.True(m.TransferDocumentFromBatch_AddSelectReferFromBatch({1}, {1}, {55}, tfb, r), r)
            Assert.Equal(1L, CLng(Scalar(conn, "SELECT COUNT(*) FROM DocumentBatchLink WHERE BatchID = " & bid & " AND BatchShopID = " & bshop &
                                               " AND ReferenceFromBatchID = 1 AND ReferenceFromBatchShopID = 1 AND BatchTypeID = 3 AND ReferenceBatchTypeID = 55")))
            ' The inventories come from the prepare documents' ToInvID values, 2 for shop A and 3
            ' for shop B, in that order.
            Assert.Equal({2, 3}, tfb.InventoryListInBatch.Select(Function(i) i.InventoryID))
            Assert.False(Entry(tfb, 2).HasDocument)
            ' Before any transfer exists, each entry's compare rows hold the prepared small
            ' amounts: 5 flour and 24 sugar for shop A, 3 flour for shop B.
            Assert.Equal(5D, Entry(tfb, 2).GetMaterialDataFromCompareList(Seed.Flour, 1).MainMaterialData.UnitSmallAmount)
            Assert.Equal(24D, Entry(tfb, 2).GetMaterialDataFromCompareList(Seed.Sugar, 2).MainMaterialData.UnitSmallAmount)
            Assert.Equal(3D, Entry(tfb, 3).CompareWithMaterialList.Single().MainMaterialData.UnitSmallAmount)
            ' The batch has three prepare lines but only two materials, flour and sugar.
            Assert.Equal(2, tfb.MaterialInPrepareList.Count)

            ' transfer documents for shop A (flour 7 pieces of 5, sugar 1 box of 2) and shop B (flour 3 of 3)
            Dim docA As DocumentWithCompareMaterial_Data = Nothing, docB As DocumentWithCompareMaterial_Data = Nothing
            Assert.True(m.TransferDocumentFromBatch_CreateNewTransferDocument(3, "55", 1, Seed.ShopA, bid, bshop, docA, r), r)
            Assert.True(m.TransferDocumentFromBatch_CreateNewTransferDocument(3, "55", 1, Seed.ShopB, bid, bshop, docB, r), r)
            Dim idx() As Integer = Nothing, sidx As Integer
            Assert.True(m.CompareDocument_AddOrUpdateDocDetail(docA, Seed.Flour, 7, 1, idx, sidx, r), r)
            Assert.Equal({0}, idx)
            Assert.Equal(0, sidx)
            Assert.True(m.CompareDocument_AddOrUpdateDocDetail(docA, Seed.Sugar, 1, 2, idx, sidx, r), r)
            Assert.True(m.CompareDocument_AddOrUpdateDocDetail(docB, Seed.Flour, 3, 1, idx, sidx, r), r)
            Assert.Equal(5D, docA.GetMaterialDataFromCompareList(Seed.Flour, 1).CompareSmallAmount)
            ' One sugar box is 12 small units, so the 2-box row now holds 12 against 24, with no
            ' surplus.
            Assert.Equal(12D, docA.GetMaterialDataFromCompareList(Seed.Sugar, 2).CompareSmallAmount)
            Assert.Equal(2D, docA.SurplusMaterialList.Single().UnitSmallAmount)
            Assert.Equal(3D, docB.CompareWithMaterialList.Single().CompareSmallAmount)
            Assert.Empty(docB.SurplusMaterialList)
            ' The stored lines keep what was entered (7 flour, 1 box = 12). The 5/2 split between
            ' compare and surplus lives only in the compare data.
            Assert.Equal("101,7,1,7;102,1,2,12", Lines(conn, docA))
            Assert.Equal("101,3,1,3", Lines(conn, docB))
            Dim docRows = Rows(conn, "SELECT ProductLevelID, ToInvID, DocumentStatus, CompareAmountFromType FROM Document WHERE DocumentTypeID = 3 AND DocumentBatchID = " & bid & " ORDER BY ToInvID")
            ' Both transfers start unsaved (status 0), at product level 1, with
            ' CompareAmountFromType 55, one per destination inventory.
            Assert.Equal({"1,2,0,55", "1,3,0,55"}, docRows.Rows.Cast(Of DataRow).Select(Function(x) String.Join(",", x.ItemArray)))

            ' asking again for shop A opens the same document with its comparison
            Dim again As DocumentWithCompareMaterial_Data = Nothing
            ' A second create for the same shop and batch returns the existing document rather
            ' than adding one, which the count of two type-3 documents confirms.
            Assert.True(m.TransferDocumentFromBatch_CreateNewTransferDocument(3, "55", 1, Seed.ShopA, bid, bshop, again, r), r)
            Assert.Equal(docA.MainDocument.DocumentID, again.MainDocument.DocumentID)
            Assert.Equal(2D, again.SurplusMaterialList.Single().UnitSmallAmount)
            Assert.Equal(2L, CLng(Scalar(conn, "SELECT COUNT(*) FROM Document WHERE DocumentTypeID = 3")))
        End Using
    End Sub

    <Fact>
    Public Sub ReferredPrepareBatchLeavesOnlyUntilItsTransferIsApproved()
        Using conn = SeedPrepareBatches()
            Dim m = NewModule(conn, 1, Seed.Warehouse)
            Dim r As String = ""
            Dim tfb As TransferDocumentFromBatch_Data = Nothing
            Assert.True(m.TransferDocumentFromBatch_CreateNewTransferDocumentBatch(3, Seed.Warehouse, tfb, r), r)
            Dim bid As Integer = tfb.TransferBatch.DocumentBatchID, bshop As Integer = tfb.TransferBatch.DocumentShopID
            ' With nothing linked yet, batch 1 cannot be taken off.
            Assert.False(m.TransferDocumentFromBatch_CheckValidDeleteReferenceBatch(1, 1, tfb, r))
            Assert.True(m.TransferDocumentFromBatch_AddSelectReferFromBatch({1}, {1}, {55}, tfb, r), r)
            ' Once linked, the same batch cannot be added a second time.
            Assert.False(m.TransferDocumentFromBatch_CheckValidAddSelectReferFromBatch({1}, {1}, tfb, r))

            ' taken off before any transfer: link and entries go
            Assert.True(m.TransferDocumentFromBatch_DeleteReferenceBatch({1}, {1}, tfb, r), r)
            Assert.Empty(tfb.SelectReferFromBatch)
            Assert.Empty(tfb.TransferFromReferDocumentList)
            Assert.Equal(0L, CLng(Scalar(conn, "SELECT COUNT(*) FROM DocumentBatchLink")))

            ' again, then shop A's transfer saved and approved
            Assert.True(m.TransferDocumentFromBatch_AddSelectReferFromBatch({1}, {1}, {55}, tfb, r), r)
            Dim docA As DocumentWithCompareMaterial_Data = Nothing
            ' Here the refer type is passed as "", unlike "55" in the first test, and the create
            ' still succeeds.
            Assert.True(m.TransferDocumentFromBatch_CreateNewTransferDocument(3, "", 1, Seed.ShopA, bid, bshop, docA, r), r)
            Dim idx() As Integer = Nothing, sidx As Integer
            ' The entered amounts match shop A's prepared 5 flour and 2 boxes of sugar exactly, so
            ' approval leaves no surplus.
            Assert.True(m.CompareDocument_AddOrUpdateDocDetail(docA, Seed.Flour, 5, 1, idx, sidx, r), r)
            Assert.True(m.CompareDocument_AddOrUpdateDocDetail(docA, Seed.Sugar, 2, 2, idx, sidx, r), r)
            Assert.True(m.SaveTransferOrRequestDocumentDataIntoDB(docA.MainDocument, 1, Seed.ShopA, Date.Today, "", Date.MinValue, "", r), r)
            Assert.True(m.ApproveTransferDocumentData(docA.MainDocument, Date.Today, r), r)

            ' refreshing shop A brings its document in and leaves shop B's entry as it was
            Dim entryB As DocumentWithCompareMaterial_Data = Entry(tfb, 3)
            Assert.False(Entry(tfb, 2).HasDocument)
            ' Only inventories named in the string are reloaded. Assert.Same proves shop B's entry
            ' object is kept, not rebuilt.
            Assert.True(m.TransferDocumentFromBatch_RefreshDocumentDataInBatchFromToInvID("2", tfb, r), r)
            Assert.Same(entryB, Entry(tfb, 3))
            Assert.Equal(docA.MainDocument.DocumentID, Entry(tfb, 2).MainDocument.DocumentID)
            ' The approved transfer's 2 boxes give 24 small units, equal to the prepared 24.
            Assert.Equal(24D, Entry(tfb, 2).GetMaterialDataFromCompareList(Seed.Sugar, 2).CompareSmallAmount)

            ' shop A's transfer is approved: the prepare batch stays
            Assert.False(m.TransferDocumentFromBatch_CheckValidDeleteReferenceBatch(1, 1, tfb, r))
            Assert.Contains("approved", r)
            ' Deleting is refused by the same rule as the check, and the link row stays in the
            ' database.
            Assert.False(m.TransferDocumentFromBatch_DeleteReferenceBatch({1}, {1}, tfb, r))
            Assert.Equal(1L, CLng(Scalar(conn, "SELECT COUNT(*) FROM DocumentBatchLink")))

            ' only shop A's prepare document is marked
            Assert.True(m.TransferDocumentFromBatch_UpdatePrepareDocumentStatusWhenApproveTransfer(4, docA, r), r)
            Assert.Equal({"1001,4", "1002,2"}, Rows(conn, "SELECT DocumentID, DocumentStatus FROM Document WHERE DocumentTypeID = 55 ORDER BY DocumentID").Rows.Cast(Of DataRow).Select(Function(x) x(0) & "," & x(1)))
            ' A blank compare object has no document to match, so nothing is marked and the call
            ' returns False.
            Assert.False(m.TransferDocumentFromBatch_UpdatePrepareDocumentStatusWhenApproveTransfer(4, New DocumentWithCompareMaterial_Data, r))

            ' the batch loaded again
            Dim loaded As TransferDocumentFromBatch_Data = Nothing
            ' Loading from the database rebuilds the same state: the link to batch 1, shop A's
            ' approved transfer (status 2) with its compared amounts, and shop B with no document.
            Assert.True(m.TransferDocumentFromBatch_LoadDocumentBatch(bid, bshop, 0, 0, loaded, r), r)
            Assert.Equal(1, loaded.SelectReferFromBatch.Single().DocumentBatchID)
            Assert.Equal(2, Entry(loaded, 2).MainDocument.DocumentStatus)
            Assert.Equal(5D, Entry(loaded, 2).GetMaterialDataFromCompareList(Seed.Flour, 1).CompareSmallAmount)
            Assert.False(Entry(loaded, 3).HasDocument)
            ' An unknown batch ID makes the load fail.
            Assert.False(m.TransferDocumentFromBatch_LoadDocumentBatch(9999, 1, 0, 0, loaded, r))
        End Using
    End Sub

    <Fact>
    Public Sub BatchDateMustFollowTheLastStockCountOfItsInventory()
        Using conn = SeedPrepareBatches()
            ' Document 4001, type 24, dated two days ago and approved, is the warehouse's last
            ' stock count.
            Exec(conn, "INSERT INTO Document (DocumentID, ShopID, DocumentTypeID, DocumentStatus, DocumentYear, DocumentMonth, DocumentNumber, DocumentDate, ApproveDate, ProductLevelID, ToInvID) VALUES " &
                       "(4001,1,24,2,YEAR(CURDATE()),MONTH(CURDATE()),1,CURDATE() - INTERVAL 2 DAY,NOW(),1,1)")
            Dim m = NewModule(conn, 1, Seed.Warehouse)
            Dim r As String = ""
            Dim newDate As Date
            Dim batch As New DocumentBatch_Data With {.BatchInventoryID = Seed.Warehouse, .BatchDate = Date.Today.AddDays(-3)}
            ' A batch date of three days ago falls before that count, so it is refused. newDate
            ' suggests the day after the count, which is yesterday.
            Assert.False(m.Batch_CheckValidDateForApproveDocumentBatch(batch, newDate, r))
            Assert.Equal(Date.Today.AddDays(-1), newDate)
            batch.BatchDate = Date.Today.AddDays(-1)
            ' Yesterday already follows the count, so it passes and newDate equals that date.
            Assert.True(m.Batch_CheckValidDateForApproveDocumentBatch(batch, newDate, r), r)
            Assert.Equal(Date.Today.AddDays(-1), newDate)
            batch.BatchInventoryID = Seed.ShopA
            batch.BatchDate = Date.Today.AddDays(-3)
            ' Shop A has no count of its own, so the same early date is accepted for it.
            Assert.True(m.Batch_CheckValidDateForApproveDocumentBatch(batch, newDate, r), r)
        End Using
    End Sub

    <Fact>
    Public Sub ReceiveDocumentIsComparedWithTheTransferItRefersTo()
        Using conn = SeedTransfer()
            Dim m = NewModule(conn, 1, Seed.ShopA)
            Dim r As String = ""
            Dim c As DocumentWithCompareMaterial_Data = Nothing
            ' With no reference document (0,0) the receive is refused with a message, and no
            ' type-25 row is written.
            Assert.False(m.CompareDocument_CreateNewCompareDocument(25, 0, 0, Seed.ShopA, 2, Seed.Warehouse, 3, c, r))
            Assert.NotEqual("", r)
            Assert.Equal(0L, CLng(Scalar(conn, "SELECT COUNT(*) FROM Document WHERE DocumentTypeID = 25")))

            Assert.True(m.CompareDocument_CreateNewCompareDocument(25, 3001, 1, Seed.ShopA, 2, Seed.Warehouse, 3, c, r), r)
            ' The receive is stored unsaved (status 0) with ToInvID 1. It points back at transfer
            ' 3001 of shop 1 through DocumentIDRef and DocIDRefShopID.
            Assert.Equal("2,2,1,0,3001,1", String.Join(",", Rows(conn, "SELECT ShopID, ProductLevelID, ToInvID, DocumentStatus, DocumentIDRef, DocIDRefShopID FROM Document WHERE DocumentTypeID = 25").Rows(0).ItemArray))
            ' Its compare rows are the transfer's lines: flour 5 pieces and sugar 2 boxes (24).
            Assert.Equal(1, c.NoOfReferenceDocument)
            Assert.Equal(5D, c.GetMaterialDataFromCompareList(Seed.Flour, 1).MainMaterialData.UnitSmallAmount)
            Assert.Equal(24D, c.GetMaterialDataFromCompareList(Seed.Sugar, 2).MainMaterialData.UnitSmallAmount)

            ' 24 pieces of sugar fill the 2-box row; 6 flour of 5 leave 1 over
            Dim idx() As Integer = Nothing, sidx As Integer
            ' Sugar entered in pieces still lands on the box row at index 1: 24 pieces equal 2
            ' boxes × 12. Nothing is left over, so sidx is -1.
            Assert.True(m.CompareDocument_AddOrUpdateDocDetail(c, Seed.Sugar, 24, 1, idx, sidx, r), r)
            Assert.Equal({1}, idx)
            Assert.Equal(-1, sidx)
            ' Six flour pieces against 5 fill the row and put 1 into surplus.
            Assert.True(m.CompareDocument_AddOrUpdateDocDetail(c, Seed.Flour, 6, 1, idx, sidx, r), r)
            Assert.Equal(24D, c.GetMaterialDataFromCompareList(Seed.Sugar, 2).CompareSmallAmount)
            Assert.Equal(5D, c.GetMaterialDataFromCompareList(Seed.Flour, 1).CompareSmallAmount)
            Assert.Equal(1D, c.GetMaterialDataFromSurplusList(Seed.Flour).UnitSmallAmount)
            ' Lines keep entry order, so sugar comes first and stays in pieces as entered.
            Assert.Equal("102,24,1,24;101,6,1,6", Lines(conn, c))

            ' loaded, asked for again and found as this staff's working document: the same comparison
            Dim loaded As DocumentWithCompareMaterial_Data = Nothing
            Assert.True(m.CompareDocument_LoadDocumentDetail(c.MainDocument.DocumentID, c.MainDocument.DocumentShopID, True, 0, 0, loaded, r), r)
            Assert.Equal(24D, loaded.GetMaterialDataFromCompareList(Seed.Sugar, 2).CompareSmallAmount)
            Assert.Equal(1D, loaded.GetMaterialDataFromSurplusList(Seed.Flour).UnitSmallAmount)
            ' Asking again with the same reference reopens the existing receive, so there is still
            ' exactly one type-25 document.
            Assert.True(m.CompareDocument_CreateNewCompareDocument(25, 3001, 1, Seed.ShopA, 2, Seed.Warehouse, 3, loaded, r), r)
            Assert.Equal(c.MainDocument.DocumentID, loaded.MainDocument.DocumentID)
            Assert.Equal(1L, CLng(Scalar(conn, "SELECT COUNT(*) FROM Document WHERE DocumentTypeID = 25")))
            Dim found As Boolean
            ' The staff's unfinished receive is found, with both of its lines.
            Assert.True(m.CompareDocument_SearchWorkingDocumentForThisStaff(1, 25, found, loaded, r), r)
            Assert.True(found)
            Assert.Equal(c.MainDocument.DocumentID, loaded.MainDocument.DocumentID)
            Assert.Equal(2, loaded.MainDocument.DocDetailList.Count)
        End Using
    End Sub

    <Fact>
    Public Sub CompareLinesAreDeletedBySurplusByCompareRowAndByLine()
        Using conn = SeedTransfer()
            Dim m = NewModule(conn, 1, Seed.ShopA)
            Dim r As String = ""
            Dim c As DocumentWithCompareMaterial_Data = Nothing
            Assert.True(m.CompareDocument_CreateNewCompareDocument(25, 3001, 1, Seed.ShopA, 2, Seed.Warehouse, 3, c, r), r)
            Dim idx() As Integer = Nothing, sidx As Integer
            ' Flour 6 pieces, then 1 box (12 small units), then sugar 2 boxes (24), give flour 18
            ' against 5 and sugar an exact 24.
            Assert.True(m.CompareDocument_AddOrUpdateDocDetail(c, Seed.Flour, 6, 1, idx, sidx, r), r)
            Assert.True(m.CompareDocument_AddOrUpdateDocDetail(c, Seed.Flour, 1, 2, idx, sidx, r), r)
            Assert.True(m.CompareDocument_AddOrUpdateDocDetail(c, Seed.Sugar, 2, 2, idx, sidx, r), r)
            ' The 13 is 6 + 12 − 5.
            Assert.Equal(13D, c.GetMaterialDataFromSurplusList(Seed.Flour).UnitSmallAmount)

            ' salt is not on the transfer: its surplus row goes with its last line, by line or by surplus
            Exec(conn, "INSERT INTO Materials (MaterialID, MaterialCode, MaterialName, UnitSmallID) VALUES (103, 'M003', 'Salt', 1)")
            For Each bySurplus As Boolean In {False, True}
                ' Salt has no compare row, so all 4 pieces go to surplus. The loop runs the delete
                ' twice, once by line and once by surplus, so both paths are checked from the same
                ' start.
                Assert.True(m.CompareDocument_AddOrUpdateDocDetail(c, 103, 4, 1, idx, sidx, r), r)
                Dim saltLine As Integer = c.MainDocument.DocDetailList.Last().DocDetailID
                ' A lambda lets both checks reuse the same delete call for the chosen path.
                Dim delete = Function() If(bySurplus, m.CompareDocument_DeleteMaterialInSurplusList(103, c, idx, sidx, r), m.CompareDocument_DeleteDocDetail({saltLine}, c, idx, sidx, r))
                Assert.True(delete(), r)
                ' After a delete, sidx is -99. The repeat delete fails because the line or surplus
                ' row is already gone.
                Assert.Equal(-99, sidx)
                Assert.False(delete())
            Next
            Dim loaded As DocumentWithCompareMaterial_Data = Nothing
            Assert.True(m.CompareDocument_LoadDocumentDetail(c.MainDocument.DocumentID, c.MainDocument.DocumentShopID, True, 0, 0, loaded, r), r)
            For Each d As DocumentWithCompareMaterial_Data In {c, loaded}
                Assert.Equal({Seed.Flour}, d.SurplusMaterialList.Select(Function(s) s.MaterialID).ToArray())
                ' The in-memory document and one reloaded from the database must agree: only the
                ' flour surplus remains, and the compare rows hold 5 and 24.
                Assert.Equal({5D, 24D}, d.CompareWithMaterialList.Select(Function(x) x.CompareSmallAmount).ToArray())
            Next
            Dim before As String = Lines(conn, c)

            ' a line ID, a surplus or a compare row the document does not have: nothing changes
            Assert.False(m.CompareDocument_DeleteDocDetail({99}, c, idx, sidx, r))
            Assert.False(m.CompareDocument_DeleteMaterialInSurplusList(Seed.Sugar, c, idx, sidx, r))
            Assert.False(m.CompareDocument_DeleteMaterialInCompareList(Seed.Flour, 2, c, idx, sidx, r))
            Assert.Equal(before, Lines(conn, c))

            ' the 13 over are taken from the last flour line back: the box goes, 6 pieces become 5
            Assert.True(m.CompareDocument_DeleteMaterialInSurplusList(Seed.Flour, c, idx, sidx, r), r)
            Assert.Equal(-99, sidx)
            Assert.Empty(c.SurplusMaterialList)
            Assert.Equal("101,5,1,5;102,2,2,24", Lines(conn, c))

            ' the sugar row in boxes takes its box line away
            Assert.True(m.CompareDocument_DeleteMaterialInCompareList(Seed.Sugar, 2, c, idx, sidx, r), r)
            ' Taking away the 2-box sugar row removes its box line and returns idx {1}, the sugar
            ' row's position. The row stays with 0 compared.
            Assert.Equal({1}, idx)
            Assert.Equal(0D, c.GetMaterialDataFromCompareList(Seed.Sugar, 2).CompareSmallAmount)
            Assert.Equal("101,5,1,5", Lines(conn, c))

            ' Deleting the last flour line empties DocDetailTemp for the document and drops
            ' flour's compared amount to 0.
            Assert.True(m.CompareDocument_DeleteDocDetail({c.MainDocument.DocDetailList.Single().DocDetailID}, c, idx, sidx, r), r)
            Assert.Equal(0D, c.GetMaterialDataFromCompareList(Seed.Flour, 1).CompareSmallAmount)
            Assert.Equal("", Lines(conn, c))
        End Using
    End Sub
End Class
