''' <summary>J9 adjust documents, J10 several documents at once, J11 average cost into the lines of stock-only payments.</summary>
Public Class AdjustMultipleTests

    ''' <summary>
    ''' An approved direct receive (type 39, whose adjust type is 50) in shop A: 10 flour at 5 and
    ''' 4 sugar at 20, and its approved adjust no. 1 that turned the 10 flour into 8.
    ''' </summary>
    Private Shared Sub SeedDirectReceiveWithOneAdjust(conn As MySqlConnection)
        ' Document 2 is the adjust of document 1: DocumentIDRef and DocIDRefShopID point at the
        ' receive. Its two lines share AdjustLinkGroup 1, a -10 that cancels the original flour
        ' line and a +8 that replaces it, so net flour is 10 - 10 + 8 = 8. Both documents carry
        ' DocumentNumber 1 for March 2024.
        Exec(conn, "INSERT INTO Document (DocumentID, ShopID, DocumentTypeID, DocumentStatus, DocumentYear, DocumentMonth, DocumentNumber, DocumentDate, ProductLevelID, ToInvID, FromInvID, DocumentIDRef, DocIDRefShopID) VALUES " &
            "(1, 2, 39, 2, 2024, 3, 1, '2024-03-01', 2, 2, 0, 0, 0), (2, 2, 50, 2, 2024, 3, 1, '2024-03-02', 2, 2, 1, 1, 2);" &
            "INSERT INTO DocDetail (DocDetailID, DocumentID, ShopID, ProductID, ProductUnit, ProductAmount, ProductPricePerUnit, UnitID, UnitName, UnitSmallAmount, ProductNetPrice, AdjustLinkGroup) VALUES " &
            "(1, 1, 2, 101, 1, 10, 5, 1, 'piece', 10, 50, 0), (2, 1, 2, 102, 1, 4, 20, 1, 'piece', 4, 80, 0)," &
            "(1, 2, 2, 101, 1, -10, 5, 1, 'piece', -10, -50, 1), (2, 2, 2, 101, 1, 8, 5, 1, 'piece', 8, 40, 1)")
    End Sub

    ''' <summary>
    ''' Loads the direct receive, document 1 of shop A, and fails the test with the returned message
    ''' if the load fails.
    ''' </summary>
    Private Shared Function LoadMain(m As Global.POSInventoryJALLABEXModule.POSInventoryJALLABEXModule) As Document_Data
        Dim main As Document_Data = Nothing
        Dim rt As String = ""
        Assert.True(m.LoadDocumentDetail(1, Seed.ShopA, False, 0, 0, main, rt), rt)
        Return main
    End Function

    ''' <summary>
    ''' Rows(0) throws when no document matches, so this helper also requires that the row exists.
    ''' </summary>
    Private Shared Function DocRow(conn As MySqlConnection, docID As Integer, shopID As Integer) As DataRow
        Return Rows(conn, "SELECT * FROM Document WHERE DocumentID = " & docID & " AND ShopID = " & shopID).Rows(0)
    End Function

    <Fact>
    Public Sub AdjustDocumentIsCreatedFromTheAdjustedLinesThenSavedApprovedAndItsMainDocumentLocked()
        Using conn = Seed.Basic()
            SeedDirectReceiveWithOneAdjust(conn)
            Dim m = NewModule(conn, 1, Seed.ShopA)
            Dim main As Document_Data = LoadMain(m)
            Dim adj As AdjustDocument_Data = Nothing
            Dim rt As String = ""

            ' Adjust no. 1 already exists, so the new adjust is numbered 2. Its Document row is
            ' written straight away at status 0.
            Assert.True(m.NewAdjustDocument(main, adj, rt), rt)
            Assert.Equal(2, adj.AdjustNo)
            Assert.Equal(0, adj.DocumentStatus)
            Assert.True(adj.IsNewDocument)
            Dim row As DataRow = DocRow(conn, adj.DocumentID, adj.DocumentShopID)
            ' The new adjust takes type 50, the adjust type paired with type 39, and refers back
            ' to document 1 of shop A.
            Assert.Equal(50, CInt(row("DocumentTypeID")))
            Assert.Equal(2, CInt(row("FromInvID")))
            Assert.Equal(1, CInt(row("DocumentIDRef")))
            Assert.Equal(Seed.ShopA, CInt(row("DocIDRefShopID")))
            ' The lines as they stand before this adjust: flour 10 - 10 + 8, sugar 4.
            Assert.Equal(2, adj.InitialDocDetailList.Count)
            Assert.Equal(Seed.Flour, adj.InitialDocDetailList(0).MaterialID)
            Assert.Equal(8D, adj.InitialDocDetailList(0).Amount)
            ' The initial flour line keeps the receive's price of 5, although its amount already
            ' reflects adjust no. 1.
            Assert.Equal(5D, adj.InitialDocDetailList(0).PricePerUnit)
            Assert.Equal(Seed.Sugar, adj.InitialDocDetailList(1).MaterialID)
            Assert.Equal(4D, adj.InitialDocDetailList(1).Amount)
            Assert.Equal(20D, adj.InitialDocDetailList(1).PricePerUnit)
            ' A new adjust starts with no lines of its own.
            Assert.Empty(adj.AdjustDocDetailList)

            ' Both lines may be chosen; no line outside the list.
            Assert.True(m.CanAdjustSelectDocDetailFromInitialList(adj, 0))
            Assert.True(m.CanAdjustSelectDocDetailFromInitialList(adj, 1))
            Assert.False(m.CanAdjustSelectDocDetailFromInitialList(adj, 2))
            Assert.False(m.CanAdjustSelectDocDetailFromInitialList(adj, -1))

            ' Flour 8 is replaced by 5 and salt 4 at 3 is added; an unknown material writes nothing.
            Exec(conn, "INSERT INTO Materials (MaterialID, MaterialCode, MaterialName, UnitSmallID) VALUES (103, 'M003', 'Salt', 1)")
            ' Index -1 asks for a new line instead of replacing one; material 999 is not in
            ' Materials, so the call fails.
            Assert.False(m.AddOrUpdateAdjustDocDetail(adj, -1, 999, 1, 1, 1, 0, 1, 0, 0, 0, rt))
            ' Replacing initial index 0 writes a -8 that cancels the current flour amount and a +5
            ' in its place, both in link group 1.
            Assert.True(m.AddOrUpdateAdjustDocDetail(adj, 0, Seed.Flour, 5, 1, 5, 0, 5, 0, 0, 0, rt), rt)
            ' A material added as a new line gets a fresh link group, 2, which holds only the
            ' positive line.
            Assert.True(m.AddOrUpdateAdjustDocDetail(adj, -1, 103, 4, 1, 3, 0, 3, 0, 0, 0, rt), rt)
            Dim expected As String = "101:-8:-8:1,101:5:5:1,103:4:4:2"
            ' Lines reach DocDetail as soon as they are added, before the adjust is saved. Each
            ' entry is material, amount, small-unit amount and link group.
            Assert.Equal(expected, AdjustLines(conn, adj.DocumentID))
            Assert.Equal(expected, String.Join(",", adj.AdjustDocDetailList.Select(Function(d) d.MaterialID & ":" & d.Amount.ToString("0.##") & ":" & d.UnitSmallAmount.ToString("0.##") & ":" & d.AdjustLinkGroup)))
            ' The net price of the adjust lines is -8 x 5 = -40, plus 5 x 5 = 25, plus 4 x 3 = 12,
            ' which is -3 in all.
            Assert.Equal(-40D + 25D + 12D, adj.AdjustDocPriceSummary.NetPrice)
            ' The summary sums each material over the initial and adjust lines: flour 8 - 8 + 5 =
            ' 5, sugar 4 untouched, salt 0 + 4 = 4.
            Dim summary As String = String.Join(",", adj.SummaryDocDetailList.Select(Function(d) d.MaterialID & ":" & d.Amount.ToString("0.##") & ":" & d.UnitSmallAmount.ToString("0.##")))
            Assert.Equal("101:5:5,102:4:4,103:4:4", summary)
            ' The replaced line may not be chosen again.
            Assert.False(m.CanAdjustSelectDocDetailFromInitialList(adj, 0))

            ' Saving moves the adjust to status 1 and gives it the next number of March 2024,
            ' which is 2. The number is shown as ADR followed by the two-digit year, the month and
            ' a four-digit number.
            Assert.True(m.SaveAdjustDocumentDataIntoDB(adj, New Date(2024, 3, 5), "recount", rt), rt)
            Assert.Equal(expected, AdjustLines(conn, adj.DocumentID))
            row = DocRow(conn, adj.DocumentID, adj.DocumentShopID)
            Assert.Equal(1, CInt(row("DocumentStatus")))
            Assert.Equal(New Date(2024, 3, 5), CDate(row("DocumentDate")))
            Assert.Equal("recount", CStr(row("Remark")))
            Assert.Equal(2, CInt(row("DocumentNumber")))
            Assert.Equal("ADR2403-0002", adj.DocumentNumber)
            Assert.Equal(1, adj.DocumentStatus)
            ' Saved again: only date and note change, the number stays.
            Assert.True(m.SaveAdjustDocumentDataIntoDB(adj, New Date(2024, 3, 5), "recounted", rt), rt)
            Assert.Equal("ADR2403-0002", adj.DocumentNumber)
            Assert.Equal(2, CInt(DocRow(conn, adj.DocumentID, adj.DocumentShopID)("DocumentNumber")))
            Assert.Equal("recounted", CStr(DocRow(conn, adj.DocumentID, adj.DocumentShopID)("Remark")))

            ' Approval sets status 2, the approval date and approver 1, and leaves the adjust
            ' lines as they were saved.
            Assert.True(m.ApproveAdjustDocument(adj, New Date(2024, 3, 6), 1, rt), rt)
            row = DocRow(conn, adj.DocumentID, adj.DocumentShopID)
            Assert.Equal(2, CInt(row("DocumentStatus")))
            Assert.Equal(New Date(2024, 3, 6), CDate(row("DocumentDate")))
            Assert.Equal(1, CInt(row("ApproveBy")))
            Assert.Equal(2, adj.DocumentStatus)
            Assert.Equal(expected, AdjustLines(conn, adj.DocumentID))
            ' The next adjust starts from DocDetail with the summary of this one.
            Assert.True(m.NewAdjustDocument(main, adj, rt), rt)
            Assert.Equal(summary, String.Join(",", adj.InitialDocDetailList.Select(Function(d) d.MaterialID & ":" & d.Amount.ToString("0.##") & ":" & d.UnitSmallAmount.ToString("0.##"))))

            ' The lock flag is set both on the loaded main document and on its Document row.
            Assert.True(m.SetLockEditDetailInDocument(main, True, 1, rt), rt)
            Assert.True(main.LockEditDocDetail)
            Assert.Equal(1, CInt(DocRow(conn, 1, Seed.ShopA)("LockEditDetail")))
        End Using
    End Sub

    <Fact>
    Public Sub ALineAdjustedToZeroKeepsItsGroupInTheSummary()
        Using conn = Seed.Basic()
            SeedDirectReceiveWithOneAdjust(conn)
            Dim m = NewModule(conn, 1, Seed.ShopA)
            Dim adj As AdjustDocument_Data = Nothing
            Dim rt As String = ""
            Assert.True(m.NewAdjustDocument(LoadMain(m), adj, rt), rt)
            ' All 4 sugar are gone: sugar stays in the summary, at 0.
            Assert.True(m.AddOrUpdateAdjustDocDetail(adj, 1, Seed.Sugar, 0, 1, 20, 0, 20, 0, 0, 0, rt), rt)
            ' Each entry is material, amount and detail group. Groups follow the order of the
            ' initial lines, flour 1 and sugar 2, and sugar keeps its entry at 0 instead of
            ' dropping out.
            Assert.Equal("101:8:1,102:0:2", String.Join(",", adj.SummaryDocDetailList.Select(Function(d) d.MaterialID & ":" & d.Amount.ToString("0.##") & ":" & d.AdjustDetailGroup)))
        End Using
    End Sub

    <Fact>
    Public Sub AnAdjustApprovedInALaterMonthTakesTheAverageCostOfThatMonth()
        Using conn = Seed.Basic()
            SeedDirectReceiveWithOneAdjust(conn)
            ' Adjusts take the average cost; shop A received flour at 7 a piece in April.
            Exec(conn, "INSERT INTO ProgramPropertyValue (ProgramTypeID, PropertyID, KeyID, PropertyValue, PropertyTextValue) VALUES (3, 118, 1, 0, '50');" &
                "INSERT INTO Document (DocumentID, ShopID, DocumentTypeID, DocumentStatus, DocumentDate, ProductLevelID) VALUES (3, 2, 39, 2, '2024-04-01', 2);" &
                "INSERT INTO DocDetail (DocDetailID, DocumentID, ShopID, ProductID, ProductUnit, ProductAmount, UnitID, UnitName, UnitSmallAmount, ProductNetPrice) VALUES (1, 3, 2, 101, 1, 10, 1, 'piece', 10, 70)")
            Dim m = NewModule(conn, 1, Seed.ShopA)
            Dim adj As AdjustDocument_Data = Nothing
            Dim rt As String = ""
            Assert.True(m.NewAdjustDocument(LoadMain(m), adj, rt), rt)
            Assert.True(m.AddOrUpdateAdjustDocDetail(adj, 0, Seed.Flour, 5, 1, 5, 0, 5, 0, 0, 0, rt), rt)
            ' The adjust is saved with a March date but approved in April.
            Assert.True(m.SaveAdjustDocumentDataIntoDB(adj, New Date(2024, 3, 5), "", rt), rt)
            Assert.True(m.ApproveAdjustDocument(adj, New Date(2024, 4, 6), 1, rt), rt)
            ' Both adjust lines are repriced at April's average of 7, including the -8 that first
            ' carried 5. The approval month, not the save month, decides the cost.
            Assert.Equal("7,7", String.Join(",", Rows(conn, "SELECT ProductPricePerUnit FROM DocDetail WHERE DocumentID = " & adj.DocumentID & " AND ShopID = 2 ORDER BY DocDetailID").Rows.Cast(Of DataRow)().Select(Function(r) CDec(r(0)).ToString("0.##"))))
        End Using
    End Sub

    ''' <summary>
    ''' Reads the lines of a document in shop A (shop 2) as material:amount:small amount:link group,
    ''' in line order.
    ''' </summary>
    Private Shared Function AdjustLines(conn As MySqlConnection, docID As Integer) As String
        Return String.Join(",", Rows(conn, "SELECT ProductID, ProductAmount, UnitSmallAmount, AdjustLinkGroup FROM DocDetail WHERE DocumentID = " & docID & " AND ShopID = 2 ORDER BY DocDetailID").Rows.Cast(Of DataRow)() _
                               .Select(Function(r) r(0) & ":" & CDec(r(1)).ToString("0.##") & ":" & CDec(r(2)).ToString("0.##") & ":" & r(3)))
    End Function

    <Fact>
    Public Sub CancelRemovesAnUnsavedAdjustOrVoidsASavedOneAndRedisplaysTheAdjustsOfTheMainDocument()
        Using conn = Seed.Basic()
            SeedDirectReceiveWithOneAdjust(conn)
            Dim m = NewModule(conn, 1, Seed.ShopA)
            Dim main As Document_Data = LoadMain(m)
            Dim adj As AdjustDocument_Data = Nothing
            Dim disp As AdjustDocumentDisplay_Data = Nothing
            Dim rt As String = ""

            ' Never saved: the row goes, and its adjust number is given out again.
            Assert.True(m.NewAdjustDocument(main, adj, rt), rt)
            Dim unsavedID As Integer = adj.DocumentID
            ' Cancelling a draft deletes its Document row. disp is rebuilt from the main document
            ' and holds only adjust no. 1.
            Assert.True(m.CancelAdjustDocument(main, adj, disp, rt), rt)
            Assert.Equal(0L, CLng(Scalar(conn, "SELECT COUNT(*) FROM Document WHERE DocumentID = " & unsavedID & " AND ShopID = 2")))
            Assert.Single(disp.AdjustDocumentDataList)

            ' Saved: it is voided and stays listed after adjust no. 1; its lines no longer count.
            Assert.True(m.NewAdjustDocument(main, adj, rt), rt)
            ' The deleted draft's number 2 is given out again.
            Assert.Equal(2, adj.AdjustNo)
            Assert.True(m.SaveAdjustDocumentDataIntoDB(adj, New Date(2024, 3, 5), "", rt), rt)
            ' A saved adjust still accepts new lines; this sugar line is voided together with it.
            Assert.True(m.AddOrUpdateAdjustDocDetail(adj, -1, Seed.Sugar, 1, 1, 20, 0, 20, 0, 0, 0, rt), rt)
            Assert.True(m.CancelAdjustDocument(main, adj, disp, rt), rt)
            Dim row As DataRow = DocRow(conn, adj.DocumentID, adj.DocumentShopID)
            ' The saved adjust is kept with status 99, and the cancelling staff 1 is recorded as
            ' VoidBy.
            Assert.Equal(99, CInt(row("DocumentStatus")))
            Assert.Equal(1, CInt(row("VoidBy")))
            ' After the void, the display allows an adjust to be added or edited again.
            Assert.True(disp.CanAddEditAdjustDocument)
            Assert.Equal({1, 2}, disp.AdjustDocumentDataList.Select(Function(a) a.AdjustNo).ToArray())
            Assert.Equal(99, disp.AdjustDocumentDataList(1).DocumentStatus)
            ' Grouped lines: flour 10, -10, 8 and their sum 8; sugar 4 and its sum 4 (summaries carry AdjustNo -99).
            Dim sums = disp.AdjustDocDetailList.Where(Function(d) d.AdjustNo = -99).ToList()
            ' There are six rows: three flour lines plus their sum, and one sugar line plus its
            ' sum. The voided sugar line adds nothing, so sugar still sums to 4.
            Assert.Equal(6, disp.AdjustDocDetailList.Count)
            Assert.Equal({8D, 4D}, sums.Select(Function(d) d.Amount).ToArray())

            ' Adjust no. 1 already adjusted the flour line, so only sugar may still be chosen in it.
            Dim adj1 As AdjustDocument_Data = disp.AdjustDocumentDataList(0)
            ' Adjust no. 1 as displayed starts from the lines that stood before it, so flour is
            ' back at 10.
            Assert.Equal(Seed.Flour, adj1.InitialDocDetailList(0).MaterialID)
            Assert.Equal(10D, adj1.InitialDocDetailList(0).Amount)
            Assert.Equal(2, adj1.AdjustDocDetailList.Count)
            ' Initial index 0 is already replaced within adjust no. 1, so only index 1 can be
            ' picked there.
            Assert.False(m.CanAdjustSelectDocDetailFromInitialList(adj1, 0))
            Assert.True(m.CanAdjustSelectDocDetailFromInitialList(adj1, 1))
        End Using
    End Sub

    ''' <summary>
    ''' Requests of shops A and B to the warehouse (type 17, approved on 2 March): A asks for
    ''' 5 flour and 1 box of sugar, B for 3 flour and 2 sugar. The warehouse received 100 flour
    ''' for 500 and 10 sugar for 200 on 1 March. Transfers (type 3) take the average cost.
    ''' </summary>
    Private Shared Sub SeedRequestsToTheWarehouse(conn As MySqlConnection)
        ' Each request is a type 17 document in its own shop, with ToInvID 1 (the warehouse) and
        ' its own shop as FromInvID; A's sugar line is one box of 12 pieces. Receipt 9 gives the
        ' warehouse flour at 500 / 100 = 5 and sugar at 200 / 10 = 20 a piece.
        Exec(conn, "INSERT INTO Document (DocumentID, ShopID, DocumentTypeID, DocumentStatus, DocumentYear, DocumentMonth, DocumentNumber, DocumentDate, ProductLevelID, ToInvID, FromInvID, Remark) VALUES " &
            "(1, 2, 17, 2, 2024, 3, 1, '2024-03-02', 2, 1, 2, 'for A'), (1, 3, 17, 2, 2024, 3, 1, '2024-03-02', 3, 1, 3, 'for B'), (9, 1, 39, 2, 2024, 3, 1, '2024-03-01', 1, 1, 0, '');" &
            "INSERT INTO DocDetail (DocDetailID, DocumentID, ShopID, ProductID, ProductUnit, ProductAmount, UnitID, UnitName, UnitSmallAmount, ProductNetPrice) VALUES " &
            "(1, 1, 2, 101, 1, 5, 1, 'piece', 5, 0), (2, 1, 2, 102, 1, 1, 2, 'box', 12, 0), (1, 1, 3, 101, 1, 3, 1, 'piece', 3, 0), (2, 1, 3, 102, 1, 2, 1, 'piece', 2, 0)," &
            "(1, 9, 1, 101, 1, 100, 1, 'piece', 100, 500), (2, 9, 1, 102, 1, 10, 1, 'piece', 10, 200);" &
            "INSERT INTO ProgramPropertyValue (ProgramTypeID, PropertyID, KeyID, PropertyValue, PropertyTextValue) VALUES (3, 118, 1, 0, '3')")
    End Sub

    <Fact>
    Public Sub RequestsOfTwoShopsBecomeTransfersThatAreStockCheckedAndApprovedTogether()
        Using conn = Seed.Basic()
            SeedRequestsToTheWarehouse(conn)
            Dim m = NewModule(conn, 1, Seed.Warehouse)
            Dim rt As String = "x"
            ' Finds the two approved March requests to the warehouse; the calls below select among
            ' them by index.
            Dim requests = m.SearchRequestDocumentToCreateNewTransferDocument("17", "2", New Date(2024, 3, 1), New Date(2024, 3, 31), "", "1", False, False)
            Assert.Equal(2, requests.Count)

            ' Nothing selected: nothing made.
            Assert.False(m.MultipleDocument_ConvertRequestToTransferDocument(New Integer() {}, requests, New Date(2024, 3, 3), rt))
            Assert.Equal("", rt)
            Assert.Equal(0L, CLng(Scalar(conn, "SELECT COUNT(*) FROM Document WHERE DocumentTypeID = 3")))

            ' One transfer is made per selected request. Each is owned by the warehouse, sent to
            ' the requesting shop, refers to that shop's request, and is saved at status 1 with
            ' the given date and the request's remark.
            Assert.True(m.MultipleDocument_ConvertRequestToTransferDocument({0, 1}, requests, New Date(2024, 3, 3), rt), rt)
            Dim transfers As DataTable = Rows(conn, "SELECT * FROM Document WHERE DocumentTypeID = 3 ORDER BY ToInvID")
            Assert.Equal(2, transfers.Rows.Count)
            For i As Integer = 0 To 1
                Dim t As DataRow = transfers.Rows(i)
                Assert.Equal(Seed.Warehouse, CInt(t("ShopID")))
                Assert.Equal(Seed.Warehouse, CInt(t("ProductLevelID")))
                ' Rows are ordered by ToInvID, so row i goes to shop A + i.
                Assert.Equal(Seed.ShopA + i, CInt(t("ToInvID")))
                Assert.Equal(Seed.ShopA + i, CInt(t("DocIDRefShopID")))
                Assert.Equal(1, CInt(t("DocumentStatus")))
                Assert.Equal(New Date(2024, 3, 3), CDate(t("DocumentDate")))
            Next
            Assert.Equal("for A", CStr(transfers.Rows(0)("Remark")))
            Dim toA As Integer = CInt(transfers.Rows(0)("DocumentID")), toB As Integer = CInt(transfers.Rows(1)("DocumentID"))
            ' Lines are copied in the request's units, so A's sugar stays one box of 12 pieces.
            Assert.Equal("101:5:5,102:1:12", Lines(conn, toA))
            Assert.Equal("101:3:3,102:2:2", Lines(conn, toB))
            ' The requests are now referred to.
            Assert.Equal(2L, CLng(Scalar(conn, "SELECT COUNT(*) FROM Document WHERE DocumentTypeID = 17 AND DocumentStatus = 3")))

            ' 14 sugar are asked for together and only 10 are in stock; flour is enough.
            Dim found = m.SearchTransferOrRequestDocument(3, 1, New Date(2024, 3, 1), New Date(2024, 3, 31), "1", "", False, False)
            Assert.Equal(2, found.Count)
            Dim notEnough As DataTable = Nothing
            ' Stock is checked over all selected transfers together. Sugar needs 12 + 2 = 14
            ' against 10 and fails; flour needs 5 + 3 = 8 against 100 and passes, so every
            ' reported row is sugar.
            Assert.False(m.MultipleDocument_CheckMaterialInStockEnoughForTransferDocument({0, 1}, found, notEnough))
            Assert.True(notEnough.Rows.Count > 0)
            For Each r As DataRow In notEnough.Rows
                Assert.Equal(Seed.Sugar, CInt(r("MaterialID")))
                Assert.Equal(14D, CDec(r("TransferAmount")))
                Assert.Equal(10D, CDec(r("CurrentAmount")))
            Next

            ' B gets one sugar less than asked for, so its request stays open; A's is finished.
            Exec(conn, "UPDATE DocDetail SET ProductAmount = 1, UnitSmallAmount = 1 WHERE DocumentID = " & toB & " AND ShopID = 1 AND ProductID = 102")
            ' An empty selection approves nothing and returns False.
            Assert.False(m.MultipleDocument_ApproveTransferDocument(New Integer() {}, found, rt))
            Assert.Equal(0L, CLng(Scalar(conn, "SELECT COUNT(*) FROM Document WHERE DocumentTypeID = 3 AND DocumentStatus = 2")))
            ' A's transfer is approved with automatic receipts on for another type only.
            Exec(conn, "INSERT INTO ProgramPropertyValue (ProgramTypeID, PropertyID, KeyID, PropertyValue, PropertyTextValue) VALUES (3, 1, 1, 1, '39')")
            ' A newly made module, created after the property row was written, approves one
            ' transfer, and the existing module approves the other, one per call.
            Assert.True(NewModule(conn, 1, Seed.Warehouse).MultipleDocument_ApproveTransferDocument({0}, found, rt), rt)
            Assert.True(m.MultipleDocument_ApproveTransferDocument({1}, found, rt), rt)
            Assert.Equal("", rt)
            For Each id As Integer In {toA, toB}
                Dim t As DataRow = DocRow(conn, id, Seed.Warehouse)
                Assert.Equal(2, CInt(t("DocumentStatus")))
                Assert.Equal(1, CInt(t("ApproveBy")))
                ' Each approved transfer is stored with status 2, approver 1 and NewSend 1.
                Assert.Equal(1, CInt(t("NewSend")))
            Next
            ' A's request is fully met and finishes at status 4; B's request is one sugar short
            ' and stays at 3.
            Assert.Equal(4, CInt(DocRow(conn, 1, Seed.ShopA)("DocumentStatus")))
            Assert.Equal(3, CInt(DocRow(conn, 1, Seed.ShopB)("DocumentStatus")))
            ' Average cost of March in the warehouse: flour 5, sugar 20 a piece (a box is 12).
            Assert.Equal(25D, CDec(Scalar(conn, "SELECT ProductNetPrice FROM DocDetail WHERE DocumentID = " & toA & " AND ShopID = 1 AND ProductID = 101")))
            Assert.Equal(240D, CDec(Scalar(conn, "SELECT ProductNetPrice FROM DocDetail WHERE DocumentID = " & toA & " AND ShopID = 1 AND ProductID = 102")))
            Assert.Equal(240D, CDec(Scalar(conn, "SELECT ProductPricePerUnit FROM DocDetail WHERE DocumentID = " & toA & " AND ShopID = 1 AND ProductID = 102")))
            Assert.Equal(15D, CDec(Scalar(conn, "SELECT ProductNetPrice FROM DocDetail WHERE DocumentID = " & toB & " AND ShopID = 1 AND ProductID = 101")))
        End Using
    End Sub

    ''' <summary>
    ''' Reads the warehouse's (shop 1) lines of a transfer as material:amount:small amount, in line
    ''' order.
    ''' </summary>
    Private Shared Function Lines(conn As MySqlConnection, docID As Integer) As String
        Return String.Join(",", Rows(conn, "SELECT ProductID, ProductAmount, UnitSmallAmount FROM DocDetail WHERE DocumentID = " & docID & " AND ShopID = 1 ORDER BY DocDetailID").Rows.Cast(Of DataRow)() _
                               .Select(Function(r) r(0) & ":" & CDec(r(1)).ToString("0.##") & ":" & CDec(r(2)).ToString("0.##")))
    End Function

    <Fact>
    Public Sub InventoriesWithAndWithoutRequestsFollowTheChosenStatusAndDates()
        Using conn = Seed.Basic()
            ' Only shop A has sent a request to the warehouse, approved on 2 March.
            Exec(conn, "INSERT INTO Document (DocumentID, ShopID, DocumentTypeID, DocumentStatus, DocumentDate, ProductLevelID, ToInvID) VALUES (1, 2, 17, 2, '2024-03-02', 2, 1)")
            Dim m = NewModule(conn, 1, Seed.Warehouse)
            Dim found As List(Of NoRequestDocumentInventory_Data) = Nothing
            Dim rt As String = ""
            ' Runs the search for type 17 with the given status and dates into found, then joins
            ' the inventory IDs that come back.
            Dim names = Function(status As Integer, fromDate As Date, toDate As Date) As String
                            Assert.True(m.MultipleDocument_SearchInventoryWithNoRequestDocument(17, status, 1, fromDate, toDate, found, rt), rt)
                            Return String.Join(",", found.Select(Function(f) f.InventoryID))
                        End Function
            Dim march1 As New Date(2024, 3, 1), march31 As New Date(2024, 3, 31)
            ' 0: inventories with no request (the warehouse itself left out); 2: those whose
            ' request is approved; 3: those whose request is referred or finished.
            Assert.Equal("3", names(0, march1, march31))
            Assert.Equal("2", names(2, march1, march31))
            Assert.Equal("", names(3, march1, march31))
            ' With the range starting on 3 March and Date.MinValue as its end, A's request of 2
            ' March is not counted, so both shops are listed.
            Assert.Equal("2,3", names(0, New Date(2024, 3, 3), Date.MinValue))
            ' With both dates at Date.MinValue, A's request is still found.
            Assert.Equal("2", names(2, Date.MinValue, Date.MinValue))
            ' Any other status lists nothing.
            Assert.Equal("", names(1, march1, march31))
            ' Status 4 is counted under search status 3, together with referred requests.
            Exec(conn, "UPDATE Document SET DocumentStatus = 4")
            Assert.Equal("2", names(3, march1, march31))
        End Using
    End Sub

    <Fact>
    Public Sub StockOnlyPaymentLinesTakeTheAverageCostOfTheMonthsReceipts()
        Using conn = Seed.Basic()
            ' Shop A received in March flour 10 for 50 and 10 for 70, and sugar 4 for 80; salt never.
            ' Its payment 5 takes flour, a box of sugar and salt out; shop B has a payment 5 too.
            Exec(conn, "INSERT INTO Materials (MaterialID, MaterialCode, MaterialName, UnitSmallID) VALUES (103, 'M003', 'Salt', 1);" &
                "INSERT INTO Document (DocumentID, ShopID, DocumentTypeID, DocumentStatus, DocumentDate, ProductLevelID) VALUES " &
                "(1, 2, 39, 2, '2024-03-01', 2), (2, 2, 39, 2, '2024-03-20', 2), (5, 2, 20, 1, '2024-03-25', 2), (5, 3, 20, 1, '2024-03-25', 3);" &
                "INSERT INTO DocDetail (DocDetailID, DocumentID, ShopID, ProductID, ProductUnit, ProductAmount, ProductPricePerUnit, ProductTaxType, UnitID, UnitName, UnitSmallAmount, ProductNetPrice) VALUES " &
                "(1, 1, 2, 101, 1, 10, 5, 0, 1, 'piece', 10, 50), (2, 1, 2, 102, 1, 4, 20, 0, 1, 'piece', 4, 80), (1, 2, 2, 101, 1, 10, 7, 0, 1, 'piece', 10, 70)," &
                "(1, 5, 2, 101, 1, 3, 0, 0, 1, 'piece', 3, 0), (2, 5, 2, 102, 1, 1, 0, 1, 2, 'box', 12, 0), (3, 5, 2, 103, 1, 2, 9, 0, 1, 'piece', 2, 18)," &
                "(1, 5, 3, 101, 1, 3, 1, 0, 1, 'piece', 3, 3)")
            Dim m = NewModule(conn, 1, Seed.ShopA)
            Dim rt As String = "x"
            ' rt starts as "x", so the following check shows that success empties it. Only payment
            ' 5 of shop A is repriced.
            Assert.True(m.UpdateAvgCostIntoDocDetailForStockOnlyPayment(5, Seed.ShopA, 20, New Date(2024, 3, 25), Seed.ShopA, rt), rt)
            Assert.Equal("", rt)
            Dim lines As DataTable = Rows(conn, "SELECT ProductPricePerUnit, ProductNetPrice, ProductTax FROM DocDetail WHERE DocumentID = 5 AND ShopID = 2 ORDER BY DocDetailID")
            ' Flour: 3 x 120 / 20. Sugar: one box of 12 x 80 / 4, with 7% VAT on top.
            Assert.Equal({6D, 18D, 0D}, lines.Rows(0).ItemArray.Select(Function(v) CDec(v)).ToArray())
            Assert.Equal({240D, 240D, 16.8D}, lines.Rows(1).ItemArray.Select(Function(v) CDec(v)).ToArray())
            ' Salt has no cost and keeps its price; shop B's payment is not touched.
            Assert.Equal({9D, 18D, 0D}, lines.Rows(2).ItemArray.Select(Function(v) CDec(v)).ToArray())
            ' Shop B's payment line keeps its net price of 3.
            Assert.Equal(3D, CDec(Scalar(conn, "SELECT ProductNetPrice FROM DocDetail WHERE DocumentID = 5 AND ShopID = 3")))
        End Using
    End Sub
End Class
