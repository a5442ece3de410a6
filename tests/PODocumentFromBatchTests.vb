''' <summary>J20 PO documents from batches (seed: TransferFromBatchCompareTests.SeedPrepareBatches).</summary>
Public Class PODocumentFromBatchTests

    ''' <summary>
    ''' Each row becomes its values joined by commas, with decimals printed as "0.##", so a stored
    ''' 8.00 reads "8" and 80.00 reads "80"; the expected strings in this class depend on that
    ''' format.
    ''' </summary>
    Private Shared Function Text(conn As MySqlConnection, sql As String) As String()
        Return Rows(conn, sql).Rows.Cast(Of DataRow).Select(Function(x) String.Join(",", x.ItemArray.Select(Function(v) If(TypeOf v Is Decimal, CDec(v).ToString("0.##"), CStr(v))))).ToArray()
    End Function

    ''' <summary>
    ''' The fixed arguments are read back later: "PO batch" and "po note" as BatchName and
    ''' BatchNote, "po note" and 30 as the PO's Remark and CreditDay, and "req note" as the
    ''' request's Remark.
    ''' </summary>
    Private Shared Function SaveBatch(m As Global.POSInventoryJALLABEXModule.POSInventoryJALLABEXModule, po As PODocumentFromSelectBatch_Data, ByRef r As String) As Boolean
        Return m.PODocumentFromBatch_SaveDataIntoDB(po, Seed.Warehouse, Date.Today, "PO batch", 0, 30, Date.Today.AddDays(30), 0, 0, 0, "po note", "INV-1", Date.Today.AddDays(2), "req note", "", r)
    End Function

    <Fact>
    Public Sub POBatchSumsItsPrepareBatchAndSavesAndApprovesItsPOAndRequest()
        Using conn = TransferFromBatchCompareTests.SeedPrepareBatches()
            Dim m = NewModule(conn, 1, Seed.Warehouse)
            Dim r As String = ""
            Dim po As PODocumentFromSelectBatch_Data = Nothing
            ' Inventory 0 is refused with a "no inventory" message, and the batch count stays at
            ' the two seeded rows, so a refused call writes nothing.
            Assert.False(m.PODocumentFromBatch_NewDocumentBatch(1, 0, po, r))
            Assert.Contains("no inventory", r)
            Assert.Equal(2L, CLng(Scalar(conn, "SELECT COUNT(*) FROM DocumentBatch")))

            Assert.True(m.PODocumentFromBatch_NewDocumentBatch(1, Seed.Warehouse, po, r), r)
            Dim bid As Integer = po.POBatchData.DocumentBatchID
            Assert.Equal(1, po.POBatchData.BatchType)
            ' A new batch is of type 1 and starts with a PO (type 1) and a request (type 17), both
            ' at status 0 with level 1 and ToInvID 1; documents of type 55 are filtered out of
            ' this and the later checks.
            Assert.Equal({"1,0,1,1", "17,0,1,1"}, Text(conn, "SELECT DocumentTypeID, DocumentStatus, ProductLevelID, ToInvID FROM Document WHERE DocumentBatchID = " & bid & " AND DocumentTypeID <> 55 ORDER BY DocumentTypeID"))
            Assert.Equal({1}, m.PODocumentFromBatch_SearchReferFromBatchForPOBatch("55", 1, Date.Today.AddDays(-7), Date.Today, "1", False, False).Select(Function(f) f.DocumentBatchID))

            Assert.False(m.PODocumentFromBatch_AddSelectReferFromBatch({2}, {1}, {55}, po, r))
            Assert.Contains("not approved", r)
            ' The refused add leaves the link table empty.
            Assert.Equal(0L, CLng(Scalar(conn, "SELECT COUNT(*) FROM DocumentBatchLink")))
            Assert.True(m.PODocumentFromBatch_AddSelectReferFromBatch({1}, {1}, {55}, po, r), r)
            ' A successful add writes one link row, starting with the new PO batch's ID.
            Assert.Equal({bid & ",1,1,1,1,55,0"}, Text(conn, "SELECT * FROM DocumentBatchLink"))
            Assert.Equal({2, 3}, po.InventoryListInBatch.Select(Function(i) i.InventoryID))
            ' Each matrix row reads material:total=amount per inventory, in the order of
            ' InventoryListInBatch; flour's 8 is 5 from inventory 2 plus 3 from inventory 3, and
            ' sugar keeps an entry of 0 for the inventory that has none.
            Assert.Equal({"101:8=5+3", "102:24=24+0"}, po.MaterialInMatrixList.Select(Function(x) x.MaterialData.MaterialID & ":" & x.TotalSmallAmount.ToString("0.##") & "=" &
                                                                    String.Join("+", x.MaterialInInventoryList.Select(Function(i) i.UnitSmallAmount.ToString("0.##")))))

            Assert.True(m.PODocumentFromBatch_UpdateDocDetailForPODocument(po, -1, Seed.Flour, 8, 1, 10, 0, 0, 0, r), r)
            Assert.True(m.PODocumentFromBatch_UpdateDocDetailForPODocument(po, -1, Seed.Sugar, 2, 2, 100, 0, 0, 0, r), r)
            ' The request line takes no price, so its net price is stored as 0.
            Assert.True(m.PODocumentFromBatch_UpdateDocDetailForRequest(po, -1, Seed.Flour, 8, 1, r), r)
            ' Saving moves the batch and both documents from status 0 to 1 and writes the notes
            ' and the credit days.
            Assert.True(SaveBatch(m, po, r), r)
            Assert.Equal({"1,PO batch,po note"}, Text(conn, "SELECT BatchStatus, BatchName, BatchNote FROM DocumentBatch WHERE DocumentBatchID = " & bid))
            Assert.Equal({"1,1,po note,30", "17,1,req note,0"}, Text(conn, "SELECT DocumentTypeID, DocumentStatus, Remark, CreditDay FROM Document WHERE DocumentBatchID = " & bid & " AND DocumentTypeID <> 55 ORDER BY DocumentTypeID"))
            Assert.Equal({"1,101,8,1,80", "1,102,2,2,200", "17,101,8,1,0"}, Text(conn, "SELECT d.DocumentTypeID, dd.ProductID, dd.ProductAmount, dd.UnitID, dd.ProductNetPrice FROM Document d JOIN DocDetail dd ON dd.DocumentID = d.DocumentID AND dd.ShopID = d.ShopID " &
                                                                                        "WHERE d.DocumentBatchID = " & bid & " AND d.DocumentTypeID <> 55 ORDER BY d.DocumentTypeID, dd.DocDetailID"))

            ' The PO batch search now finds the batch under status "1".
            Assert.Equal({bid}, m.PODocumentFromBatch_SearchPOBatch(1, "1", Date.Today.AddDays(-7), Date.Today, "1").Select(Function(f) f.DocumentBatchID))

            ' left and opened again: access released and taken back; the matrix rows point at the PO and request lines
            Dim access As String = "SELECT b.CurrentAccessStaff, p.CurrentAccessStaff, q.CurrentAccessStaff FROM DocumentBatch b, Document p, Document q WHERE b.DocumentBatchID = " & bid &
                                   " AND p.DocumentID = " & po.PODocumentData.DocumentID & " AND q.DocumentID = " & po.RequestDocumentData.DocumentID
            ' Staff 1, the module's user, holds the batch, the PO and the request all at once.
            Assert.Equal({"1,1,1"}, Text(conn, access))
            Assert.True(m.PODocumentFromBatch_ExitBatch(po))
            Assert.Equal({"0,0,0"}, Text(conn, access))
            Dim loaded As PODocumentFromSelectBatch_Data = Nothing
            ' Loading from the database into a new object restores the saved status, both matrix
            ' rows and their links to document lines.
            Assert.True(m.PODocumentFromBatch_LoadDocumentBatch(1, bid, po.POBatchData.DocumentShopID, 0, 0, loaded, r), r)
            Assert.Equal(1, loaded.POBatchData.BatchStatus)
            Assert.Equal(2, loaded.MaterialInMatrixList.Count)
            Assert.Equal({0, 1}, loaded.IndexOfDocDetailInPODocument)
            Assert.Equal({0, -1}, loaded.IndexOfDocDetailInRequestDocument)

            ' Approval takes the loaded object; it sets the batch and both documents to status 2
            ' with ApproveBy 1, and the search then finds the batch only under status "2".
            Assert.True(m.PODocumentFromBatch_ApprovePOBatch(1, Date.Today, loaded, r), r)
            Assert.Equal({"2,1"}, Text(conn, "SELECT BatchStatus, ApproveBy FROM DocumentBatch WHERE DocumentBatchID = " & bid))
            Assert.Equal({bid}, m.PODocumentFromBatch_SearchPOBatch(1, "2", Date.Today.AddDays(-7), Date.Today, "1").Select(Function(f) f.DocumentBatchID))
            Assert.Equal({"1,2,1", "17,2,1"}, Text(conn, "SELECT DocumentTypeID, DocumentStatus, ApproveBy FROM Document WHERE DocumentBatchID = " & bid & " AND DocumentTypeID <> 55 ORDER BY DocumentTypeID"))
        End Using
    End Sub

    <Fact>
    Public Sub PrepareBatchServesOneLivePOBatchAndIsFreedByItsCancel()
        Using conn = TransferFromBatchCompareTests.SeedPrepareBatches()
            Dim m = NewModule(conn, 1, Seed.Warehouse)
            Dim r As String = ""
            Dim po As PODocumentFromSelectBatch_Data = Nothing
            Assert.True(m.PODocumentFromBatch_NewDocumentBatch(1, Seed.Warehouse, po, r), r)
            Assert.True(m.PODocumentFromBatch_AddSelectReferFromBatch({1}, {1}, {55}, po, r), r)
            Assert.True(m.PODocumentFromBatch_UpdateDocDetailForPODocument(po, -1, Seed.Flour, 8, 1, 10, 0, 0, 0, r), r)
            ' Approving an unsaved batch is refused with a message asking to save first.
            Assert.False(m.PODocumentFromBatch_ApprovePOBatch(1, Date.Today, po, r))
            Assert.Contains("save", r)
            Assert.True(SaveBatch(m, po, r), r)
            Assert.True(m.PODocumentFromBatch_ApprovePOBatch(1, Date.Today, po, r), r)
            ' Once the batch is approved, its prepare batch can no longer be removed from it.
            Assert.False(m.PODocumentFromBatch_RemoveSelectReferFromBatch({1}, {1}, po, r))

            ' a second PO batch cannot take the prepare batch while the first holds it
            Dim other As PODocumentFromSelectBatch_Data = Nothing
            Assert.True(m.PODocumentFromBatch_NewDocumentBatch(1, Seed.Warehouse, other, r), r)
            Assert.False(m.PODocumentFromBatch_AddSelectReferFromBatch({1}, {1}, {55}, other, r))
            ' The refusal names the other batch as the holder, and no second link is made.
            Assert.Contains("another batch", r)

            ' no cancel once goods of the PO are received
            Exec(conn, "UPDATE Document SET DocumentStatus = 3 WHERE DocumentID = " & po.PODocumentData.DocumentID & " AND ShopID = " & po.PODocumentData.DocumentShopID)
            ' The batch is reloaded so that the in-memory PO carries the status written straight
            ' to the database.
            Assert.True(m.PODocumentFromBatch_LoadDocumentBatch(1, po.POBatchData.DocumentBatchID, po.POBatchData.DocumentShopID, 0, 0, po, r), r)
            Assert.False(m.PODocumentFromBatch_CancelPOBatch(1, po, r))
            Exec(conn, "UPDATE Document SET DocumentStatus = 2 WHERE DocumentID = " & po.PODocumentData.DocumentID & " AND ShopID = " & po.PODocumentData.DocumentShopID)
            Assert.True(m.PODocumentFromBatch_LoadDocumentBatch(1, po.POBatchData.DocumentBatchID, po.POBatchData.DocumentShopID, 0, 0, po, r), r)
            ' With the PO back at status 2 and reloaded, the cancel goes through.
            Assert.True(m.PODocumentFromBatch_CancelPOBatch(1, po, r), r)
            ' Cancelling sets the batch to 99 with VoidBy 1, and sets both documents to 99 as
            ' well.
            Assert.Equal({"99,1"}, Text(conn, "SELECT BatchStatus, VoidBy FROM DocumentBatch WHERE DocumentBatchID = " & po.POBatchData.DocumentBatchID))
            Assert.Equal({"99", "99"}, Text(conn, "SELECT DocumentStatus FROM Document WHERE DocumentBatchID = " & po.POBatchData.DocumentBatchID & " AND DocumentTypeID <> 55"))
            ' The link row is kept and flagged as cancelled rather than deleted, which frees the
            ' prepare batch for the next add.
            Assert.Equal({"1"}, Text(conn, "SELECT IsAlreadyCancel FROM DocumentBatchLink WHERE BatchID = " & po.POBatchData.DocumentBatchID))

            ' freed: the second PO batch takes it and lets it go again
            Assert.True(m.PODocumentFromBatch_AddSelectReferFromBatch({1}, {1}, {55}, other, r), r)
            ' The freed prepare batch again yields its two material rows for the second batch.
            Assert.Equal(2, other.MaterialInMatrixList.Count)
            Assert.True(m.PODocumentFromBatch_RemoveSelectReferFromBatch({1}, {1}, other, r), r)
            Assert.Empty(other.SelectReferFromBatch)
            Assert.Empty(other.MaterialInMatrixList)
            ' Removal deletes the link rows outright and empties the source and matrix lists in
            ' memory.
            Assert.Equal(0L, CLng(Scalar(conn, "SELECT COUNT(*) FROM DocumentBatchLink WHERE BatchID = " & other.POBatchData.DocumentBatchID)))
            ' An unsaved batch can be cancelled, but a second cancel of the same batch is refused.
            Assert.True(m.PODocumentFromBatch_CancelPOBatch(1, other, r), r)
            Assert.False(m.PODocumentFromBatch_CancelPOBatch(1, other, r))
        End Using
    End Sub
End Class
