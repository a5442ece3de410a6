''' <summary>
''' J6 save documents, J7 approve, cancel, reopen and finish documents, J8 stock check before a
''' transfer. Stock is what the code counts: approved documents of each inventory times the
''' MovementInStock of their type; it is read back through the stock check (J8).
''' </summary>
Public Class DocumentSaveApproveTests
    ''' <summary>
    ''' Ten days before today. countDay (Day + 2) and countDay + 1 in the date test therefore stay
    ''' before the server's current date, which that test's transfer approval relies on.
    ''' </summary>
    Private Shared ReadOnly Day As Date = Today.AddDays(-10)

    Private Shared Sub SetProperty(conn As MySqlConnection, propertyID As Integer, value As Integer)
        ' Inserts one value for program type 3 and key 1. The export test changes an existing
        ' value with UPDATE instead of calling this again.
        Exec(conn, "INSERT INTO ProgramPropertyValue (ProgramTypeID, PropertyID, KeyID, PropertyValue) VALUES (3," & propertyID & ",1," & value & ")")
    End Sub

    ''' <summary>Points the view of inventory fromInv on toInv at the second database on this server.</summary>
    Private Shared Function RouteOnline(conn As MySqlConnection, fromInv As Integer, toInv As Integer) As String
        ' The second database's name is the current one with "2" appended. The InventoryView row
        ' for fromInv looking at toInv gets the loopback address and that name. The tests then
        ' open it with the same connection string, changing only Database.
        Dim db2 As String = conn.Database & "2"
        Exec(conn, "UPDATE InventoryView SET IPAddress = '127.0.0.1', DatabaseName = '" & db2 & "' WHERE ViewFromProductLevelID = " & fromInv & " AND InventoryID = " & toInv)
        Return db2
    End Function

    Private Shared Function Status(conn As MySqlConnection, d As Document_Data) As Integer
        ' Reads the stored status so tests can check that the table agrees with the in-memory
        ' DocumentStatus after each step.
        Return CInt(Scalar(conn, "SELECT DocumentStatus FROM Document WHERE DocumentID = " & d.DocumentID & " AND ShopID = " & d.DocumentShopID))
    End Function

    ''' <summary>An approved direct RO into inv: 10 pieces of flour at 5 and 2 boxes (24 pieces) of sugar at 60.</summary>
    Private Shared Function StockIn(m As POSInventoryJALLABEXModule, inv As Integer, docDate As Date) As Document_Data
        Dim d As Document_Data = Nothing
        Dim r As String = ""
        ' A type-39 document whose sugar in unit 2 goes in as 24 small units. Once approved on
        ' docDate, the inventory holds 10 flour and 24 sugar from that date.
        Assert.True(m.NewPODirectRODocument(39, inv, d, r), r)
        Assert.True(m.AddDocDetailForRODocument(d, Seed.Flour, 10, 1, 5D, 0, 0, 0, r), r)
        Assert.True(m.AddDocDetailForRODocument(d, Seed.Sugar, 2, 2, 60D, 0, 0, 0, r), r)
        Assert.True(m.SaveDirectRODocumentDataIntoDB(d, inv, docDate, 0, 0, 0, "in", "INV1", r), r)
        Assert.True(m.ApproveDirectRODocumentData(d, docDate, r), r)
        Return d
    End Function

    ''' <summary>A new transfer with flour in pieces and sugar in boxes; saved unless toInv is 0.</summary>
    Private Shared Function Transfer(m As POSInventoryJALLABEXModule, fromInv As Integer, toInv As Integer, docDate As Date, flour As Decimal, sugarBoxes As Decimal) As Document_Data
        Dim d As Document_Data = Nothing
        Dim r As String = ""
        Assert.True(m.NewTransferDocument(3, fromInv, d, r), r)
        Assert.True(m.AddDocDetailForTransferRequest(d, Seed.Flour, flour, 1, r), r)
        Assert.True(m.AddDocDetailForTransferRequest(d, Seed.Sugar, sugarBoxes, 2, r), r)
        ' Callers pass 0 when they want to save the transfer themselves, for example to try a
        ' refused save first.
        If toInv <> 0 Then Assert.True(m.SaveTransferOrRequestDocumentDataIntoDB(d, fromInv, toInv, docDate, "", docDate, "", r), r)
        Return d
    End Function

    ''' <summary>The materials the stock check finds short for a saved transfer: "id transfer/current" each.</summary>
    Private Shared Function ShortOf(m As POSInventoryJALLABEXModule, d As Document_Data) As String()
        Dim shortList As List(Of MaterialTransferAndCurrentAmount_Data) = Nothing
        Dim enough As Boolean = m.CheckMaterialInStockEnoughForTransferDocument(d, shortList)
        ' The Boolean result and the list must agree: True exactly when no material is short.
        ' Amounts are in small units, so one box of sugar reads 12.
        Assert.Equal(shortList.Count = 0, enough)
        Return shortList.Select(Function(s) s.MaterialID & " " & s.TransferAmount.ToString("0.##") & "/" & s.CurrentAmount.ToString("0.##")).ToArray()
    End Function

    ''' <summary>
    ''' Properties 103 and 110 are set, and the warehouse's view of shop A points at db2. An
    ''' approved transfer is then expected in db2, plus a receiving RO in the local database.
    ''' </summary>
    <Fact>
    Public Sub TransferIsSavedCheckedAndApprovedOnline_StockMovesAndTheCopyReachesTheDestinationDatabase()
        Using conn = Seed.Basic()
            SetProperty(conn, 103, 1)
            SetProperty(conn, 110, 1)
            Dim db2 As String = RouteOnline(conn, Seed.Warehouse, Seed.ShopA)
            Dim m = NewModule(conn, 1, Seed.Warehouse)
            Dim r As String = ""

            ' Saving numbers the document and moves its lines out of the temp table.
            Dim dro As Document_Data = Nothing
            Assert.True(m.NewPODirectRODocument(39, Seed.Warehouse, dro, r), r)
            Assert.True(m.AddDocDetailForRODocument(dro, Seed.Flour, 10, 1, 5D, 0, 0, 0, r), r)
            Assert.True(m.AddDocDetailForRODocument(dro, Seed.Sugar, 2, 2, 60D, 0, 0, 0, r), r)
            Assert.True(m.SaveDirectRODocumentDataIntoDB(dro, Seed.Warehouse, Day, 0, 0, 0, "in", "INV1", r), r)
            Dim h As DataRow = Rows(conn, "SELECT DocumentStatus, DocumentNumber, DocumentDate, Remark, InvoiceRef FROM Document WHERE DocumentID = " & dro.DocumentID).Rows(0)
            Assert.Equal({"1", "1", Day.ToString(), "in", "INV1"}, h.ItemArray.Select(Function(o) o.ToString()).ToArray())
            Assert.Equal(1, dro.DocumentStatus)
            Assert.False(dro.thisDocumentInTemp)
            Assert.Equal(2L, Scalar(conn, "SELECT COUNT(*) FROM DocDetail WHERE DocumentID = " & dro.DocumentID))
            ' The whole temp table is empty because dro is the only document written so far.
            Assert.Equal(0L, Scalar(conn, "SELECT COUNT(*) FROM DocDetailTemp"))
            Assert.True(m.ApproveDirectRODocumentData(dro, Day, r), r)
            Assert.Equal(2, Status(conn, dro))

            ' A transfer to its own inventory is refused and stays a temp document without lines.
            Dim t = Transfer(m, Seed.Warehouse, 0, Day, 4, 1)
            ' The refused save leaves t at status 0 with no DocDetail rows. The same t is then
            ' saved again with shop A as its destination.
            Assert.False(m.SaveTransferOrRequestDocumentDataIntoDB(t, Seed.Warehouse, Seed.Warehouse, Day.AddDays(1), "", Day, "", r))
            Assert.Equal("Can not select same inventory.", r)
            Assert.Equal(0, Status(conn, t))
            Assert.Equal(0L, Scalar(conn, "SELECT COUNT(*) FROM DocDetail WHERE DocumentID = " & t.DocumentID))

            Assert.True(m.SaveTransferOrRequestDocumentDataIntoDB(t, Seed.Warehouse, Seed.ShopA, Day.AddDays(1), "to A", Day, "", r), r)
            ' Stock on Day is 10 flour and 24 sugar against 4 and 12 asked, so nothing is short.
            Assert.Empty(ShortOf(m, t))
            ' Approval sets status 2 in memory and in the table and fills ApproveBy. Through the
            ' routed view, the approved header and its lines are also written into db2 under the
            ' same DocumentID.
            Assert.True(m.ApproveTransferDocumentData(t, Day.AddDays(1), r), r)
            Assert.Equal(2, t.DocumentStatus)
            Assert.Equal("2 1", String.Join(" ", Rows(conn, "SELECT DocumentStatus, ApproveBy FROM Document WHERE DocumentID = " & t.DocumentID).Rows(0).ItemArray))

            ' The destination inventory's own database holds the approved transfer with its lines.
            Using c2 As New MySqlConnection(New MySqlConnectionStringBuilder(ConnectionString()) With {.Database = db2}.ConnectionString)
                ' In db2 the header reads type 3, status 2, from level 1 to inventory 2. Its lines
                ' hold 4 flour and 1 box = 12 sugar in small units.
                c2.Open()
                Assert.Equal("3 2 1 2", String.Join(" ", Rows(c2, "SELECT DocumentTypeID, DocumentStatus, ProductLevelID, ToInvID FROM Document WHERE DocumentID = " & t.DocumentID).Rows(0).ItemArray))
                Assert.Equal({"101 4.0000", "102 12.0000"}, Rows(c2, "SELECT ProductID, UnitSmallAmount FROM DocDetail ORDER BY ProductID").Rows.Cast(Of DataRow).Select(Function(x) String.Join(" ", x.ItemArray)).ToArray())
            End Using
            ' Property 110 turns the transfer into an approved RO of the receiving inventory.
            Assert.Equal("25 2 " & t.DocumentID, String.Join(" ", Rows(conn, "SELECT DocumentTypeID, DocumentStatus, DocumentIDRef FROM Document WHERE ProductLevelID = 2").Rows(0).ItemArray))

            ' The warehouse has 6 flour and 12 sugar left, shop A received 4 and 12.
            Assert.Equal({"101 7/6"}, ShortOf(m, Transfer(m, Seed.Warehouse, Seed.ShopB, Day.AddDays(2), 7, 1)))
            ' A module for shop A counts stock from shop A's own approved documents. The RO made
            ' on approval gives it 4 flour and 12 sugar, so 5 flour and 2 boxes (2 × 12 = 24) are
            ' both short.
            Dim ma = NewModule(conn, 1, Seed.ShopA)
            Assert.Equal({"101 5/4", "102 24/12"}, ShortOf(ma, Transfer(ma, Seed.ShopA, Seed.ShopB, Day.AddDays(2), 5, 2)))
        End Using
    End Sub

    <Fact>
    Public Sub StockCheckListsShortMaterialsAsOfTheDate_ReopenedOrCancelledTransferGivesStockBack()
        Using conn = Seed.Basic()
            Dim m = NewModule(conn, 1, Seed.Warehouse)
            Dim r As String = ""
            ' Only the warehouse receives stock, dated Day.
            StockIn(m, Seed.Warehouse, Day)
            ' No movement at all counts as none in stock.
            Dim mb = NewModule(conn, 1, Seed.ShopB)
            ' Shop B has no approved document, so its current amounts are 0 and both lines are
            ' short. Sugar's 1 box is compared as 12.
            Assert.Equal({"101 1/0", "102 12/0"}, ShortOf(mb, Transfer(mb, Seed.ShopB, Seed.ShopA, Day, 1, 1)))
            ' 11.6 pieces are less than a box.
            Dim texts As List(Of MaterialTransferAndCurrentAmount_Data) = Nothing
            Assert.False(mb.CheckMaterialInStockEnoughForTransferDocument(Transfer(mb, Seed.ShopB, Seed.ShopA, Day, 11.6D, 1), texts))
            ' TransferAmountText is in each line's own unit. Flour's 11.6 prints rounded to "12
            ' piece" instead of being counted as a box.
            Assert.Equal({"12 piece", "1 box"}, texts.Select(Function(s) s.TransferAmountText))

            ' Approving t1 takes 8 flour and 12 sugar out, leaving the warehouse 2 flour and 12
            ' sugar. t2's 5 flour is therefore short (5/2), while its 1 box exactly meets the 12
            ' left and is not listed, so equal counts as enough.
            Dim t1 = Transfer(m, Seed.Warehouse, Seed.ShopA, Day.AddDays(1), 8, 1)
            Assert.True(m.ApproveTransferDocumentData(t1, Day.AddDays(1), r), r)
            Dim t2 = Transfer(m, Seed.Warehouse, Seed.ShopB, Day.AddDays(2), 5, 1)
            Assert.Equal({"101 5/2"}, ShortOf(m, t2))
            ' As of the day before the stock came in, nothing is there.
            Dim shortList As List(Of MaterialTransferAndCurrentAmount_Data) = Nothing
            ' The dated overload counts only movements up to the given date. On Day - 1 the
            ' receipt dated Day is not counted, so both current amounts read 0.
            Assert.False(m.CheckMaterialInStockEnoughForTransferDocument(t2, Day.AddDays(-1), shortList))
            Assert.Equal({0D, 0D}, shortList.Select(Function(s) s.CurrentAmount).ToArray())

            ' Reopening sets status 1 in memory and in the table. t1's movement no longer counts,
            ' so the warehouse is back to 10 and 24 and t2 passes.
            Assert.True(m.ChangeApproveToWorkingDocument(t1, r), r)
            Assert.Equal(1, t1.DocumentStatus)
            Assert.Equal(1, Status(conn, t1))
            Assert.Empty(ShortOf(m, t2))

            Assert.True(m.ApproveTransferDocumentData(t1, Day.AddDays(1), r), r)
            Assert.NotEmpty(ShortOf(m, t2))
            ' Cancelling sets status 99 and fills VoidBy. Like a reopened transfer, a cancelled
            ' one no longer takes stock, so t2 passes again.
            Assert.True(m.CancelDocument(t1, r), r)
            Assert.Equal(99, t1.DocumentStatus)
            Assert.Equal("99 1", String.Join(" ", Rows(conn, "SELECT DocumentStatus, VoidBy FROM Document WHERE DocumentID = " & t1.DocumentID).Rows(0).ItemArray))
            Assert.Empty(ShortOf(m, t2))
        End Using
    End Sub

    <Fact>
    Public Sub DatesOnOrBeforeTheLastStockCountAreRefusedForSaveApproveAndCancel()
        Using conn = Seed.Basic()
            ' Transfers take the server's date when approved.
            Exec(conn, "UPDATE DocumentTypeProperty SET DocumentDateAsCurrentDateWhenApprove = 1 WHERE DocumentTypeID = 3")
            Dim m = NewModule(conn, 1, Seed.Warehouse)
            Dim r As String = ""
            Dim dro = StockIn(m, Seed.Warehouse, Day)
            Dim countDay As Date = Day.AddDays(2)
            ' A hand-written approved type-24 row dated countDay, approved at 18:30 that day. The
            ' method below reports its DocumentDate as the last stock date and its full
            ' ApproveDate, and the later checks refuse dates up to that day.
            Exec(conn, "INSERT INTO Document (DocumentID, ShopID, DocumentTypeID, DocumentStatus, DocumentDate, ProductLevelID, ApproveDate) VALUES (900, 1, 24, 2, '" & countDay.ToString("yyyy-MM-dd") & "', 1, '" & countDay.ToString("yyyy-MM-dd") & " 18:30:00')")

            Dim lastStockDate, lastApproveDate As Date
            m.Document_GetLastStockCountDateAndApproveDate(Seed.Warehouse, lastStockDate, lastApproveDate)
            Assert.Equal(countDay, lastStockDate)
            Assert.Equal(countDay.AddHours(18.5), lastApproveDate)

            Dim t = Transfer(m, Seed.Warehouse, 0, Day, 1, 1)
            ' Saving with countDay itself is refused with a message and leaves status 0. The next
            ' day is accepted.
            Assert.False(m.SaveTransferOrRequestDocumentDataIntoDB(t, Seed.Warehouse, Seed.ShopA, countDay, "", countDay, "", r))
            Assert.NotEqual("", r)
            Assert.Equal(0, Status(conn, t))
            Assert.True(m.SaveTransferOrRequestDocumentDataIntoDB(t, Seed.Warehouse, Seed.ShopA, countDay.AddDays(1), "", countDay, "", r), r)

            Dim approveDate As Date = countDay
            ' approveDate is passed ByRef. For the direct RO it is refused on countDay, then
            ' accepted on countDay + 1 and left unchanged.
            Assert.False(m.Document_CheckValidDateForApproveDocument(dro, approveDate, r))
            Assert.NotEqual("", r)
            approveDate = countDay.AddDays(1)
            Assert.True(m.Document_CheckValidDateForApproveDocument(dro, approveDate, r), r)
            Assert.Equal(countDay.AddDays(1), approveDate)
            approveDate = countDay
            ' For the type-3 transfer, the flag set above makes the check replace countDay with
            ' the server's CURDATE(). That date is today, after countDay (today − 8), so the check
            ' passes.
            Assert.True(m.Document_CheckValidDateForApproveDocument(t, approveDate, r), r)
            Assert.Equal(CDate(Scalar(conn, "SELECT CURDATE()")), approveDate)

            ' The approved receipt dated before the count can no longer be cancelled.
            Assert.False(m.CancelDocument(dro, r))
            ' dro is dated Day, before countDay, so the cancel is refused and dro's stored status
            ' stays 2.
            Assert.NotEqual("", r)
            Assert.Equal(2, Status(conn, dro))
        End Using
    End Sub

    ''' <summary>
    ''' Property 103 is set, but the warehouse's InventoryView row for shop A is never routed, so it
    ''' has no address here.
    ''' </summary>
    <Fact>
    Public Sub OnlineApprovalToAnInventoryWithoutAddressIsTakenBack()
        Using conn = Seed.Basic()
            SetProperty(conn, 103, 1)
            Dim m = NewModule(conn, 1, Seed.Warehouse)
            Dim r As String = ""
            Dim t = Transfer(m, Seed.Warehouse, Seed.ShopA, Day, 4, 1)
            ' Approval fails with a message, and the transfer is left where it was.
            Assert.False(m.ApproveTransferDocumentData(t, Day, r))
            Assert.NotEqual("", r)
            ' Both the in-memory status and the table stay at 1, the saved value.
            Assert.Equal(1, t.DocumentStatus)
            Assert.Equal(1, Status(conn, t))
        End Using
    End Sub

    <Fact>
    Public Sub ReceiptOfATransferRaisesTheDestinationStockAndIsSentBackOnline()
        Using conn = Seed.Basic()
            Dim m = NewModule(conn, 1, Seed.Warehouse)
            Dim r As String = ""
            StockIn(m, Seed.Warehouse, Day)
            Dim t = Transfer(m, Seed.Warehouse, Seed.ShopA, Day, 4, 1)
            ' Approved before property 103 is set, so nothing is written to another database at
            ' this point.
            Assert.True(m.ApproveTransferDocumentData(t, Day, r), r)
            ' The second database stands for the warehouse's own one, which holds the transfer.
            SetProperty(conn, 103, 1)
            ' Shop A's view of the warehouse points at db2. Only the transfer's header row is
            ' copied there, without its DocDetail rows.
            Dim db2 As String = RouteOnline(conn, Seed.ShopA, Seed.Warehouse)
            Exec(conn, "INSERT INTO " & db2 & ".Document SELECT * FROM Document WHERE DocumentID = " & t.DocumentID)

            Dim ma = NewModule(conn, 1, Seed.ShopA)
            Dim ro As Document_Data = Nothing
            ' A type-25 RO for shop A, built from the approved warehouse transfer, takes both of
            ' its lines.
            Assert.True(ma.NewRODocumentFromTransfer(25, t.DocumentID, t.DocumentShopID, t.DocumentStatus, Seed.ShopA, Seed.Warehouse, ro, r), r)
            Assert.Equal(2, ro.DocDetailList.Count)
            ' Saving gives the RO status 1, and approving gives it 2 in memory and in the table.
            Assert.True(ma.SaveROFromTransferDocumentDataIntoDB(ro, Day.AddDays(1), "got it", "", r), r)
            Assert.Equal(1, Status(conn, ro))
            Assert.True(ma.ApproveROFromTransferDocumentData(ro, Day.AddDays(1), r), r)
            Assert.Equal(2, ro.DocumentStatus)
            Assert.Equal(2, Status(conn, ro))
            ' Approval stamps ReceiveBy on the transfer's header both locally and in db2, and db2
            ' also receives the RO with its 2 lines.
            Assert.Equal(1, CInt(Scalar(conn, "SELECT ReceiveBy FROM Document WHERE DocumentID = " & t.DocumentID)))
            Using c2 As New MySqlConnection(New MySqlConnectionStringBuilder(ConnectionString()) With {.Database = db2}.ConnectionString)
                c2.Open()
                Assert.Equal(2, CInt(Scalar(c2, "SELECT DocumentStatus FROM Document WHERE DocumentID = " & ro.DocumentID & " AND ShopID = " & ro.DocumentShopID)))
                Assert.Equal(2L, Scalar(c2, "SELECT COUNT(*) FROM DocDetail WHERE DocumentID = " & ro.DocumentID))
                Assert.Equal(1, CInt(Scalar(c2, "SELECT ReceiveBy FROM Document WHERE DocumentID = " & t.DocumentID)))
            End Using
            ' Shop A now holds the received 4 flour and 12 sugar, so 5 flour and 2 boxes (24) are
            ' both short.
            Assert.Equal({"101 5/4", "102 24/12"}, ShortOf(ma, Transfer(ma, Seed.ShopA, Seed.ShopB, Day.AddDays(2), 5, 2)))
        End Using
    End Sub

    <Fact>
    Public Sub PurchaseOrderReceivedInPartIsFinishedByHandAndReopenedWhenItsReceiptIsCancelled()
        Using conn = Seed.Basic()
            Dim m = NewModule(conn, 1, Seed.Warehouse)
            Dim r As String = ""
            Dim po As Document_Data = Nothing
            Assert.True(m.NewPODirectRODocument(1, Seed.Warehouse, po, r), r)
            Assert.True(m.AddDocDetailForRODocument(po, Seed.Flour, 10, 1, 5D, 0, 0, 1, r), r)
            Assert.True(m.AddDocDetailForRODocument(po, Seed.Sugar, 2, 2, 60D, 0, 0, 1, r), r)
            ' The temp save keeps the header but leaves the document unnumbered in the temp table.
            Assert.True(m.TempDocument_SavePODocumentDataIntoDB(po, Seed.Warehouse, Day, 1, 30, Day.AddDays(30), 0, 0, 0, "draft", "Q1", r), r)
            ' The temp save writes remark, credit days and due date into Document but keeps status
            ' 0 and number 0.
            Assert.Equal("0 0 draft 30 " & Day.AddDays(30).ToString(), String.Join(" ", Rows(conn, "SELECT DocumentStatus, DocumentNumber, Remark, CreditDay, DueDate FROM Document WHERE DocumentID = " & po.DocumentID).Rows(0).ItemArray))
            Assert.True(po.thisDocumentInTemp)
            ' The full save sets status and number to 1, overwrites the remark with "po", and the
            ' approval then stores status 2.
            Assert.True(m.SavePODocumentDataIntoDB(po, Seed.Warehouse, Day, 1, 30, Day.AddDays(30), 0, 0, 0, "po", "Q1", r), r)
            Assert.Equal("1 1 po", String.Join(" ", Rows(conn, "SELECT DocumentStatus, DocumentNumber, Remark FROM Document WHERE DocumentID = " & po.DocumentID).Rows(0).ItemArray))
            Assert.True(m.ApprovePODocumentData(po, r), r)
            Assert.Equal(2, Status(conn, po))

            ' One box of sugar is received of the two ordered.
            Dim ro As Document_Data = Nothing
            ' A type-2 RO built from the approved PO holds both PO lines, flour first.
            Assert.True(m.NewRODocumentFromPO(2, po.DocumentID, po.DocumentShopID, po.DocumentStatus, Seed.Warehouse, ro, r), r)
            Assert.Equal({Seed.Flour, Seed.Sugar}, ro.DocDetailList.Select(Function(l) l.MaterialID).ToArray())
            ' The sugar line is changed to 1 box at 60, half of the 2 boxes ordered.
            Assert.True(m.UpdateDocDetailForRODocument(ro, 1, Seed.Sugar, 1, 2, 60D, 0, 0, 1, r), r)
            Assert.True(m.SaveROFromPODocumentDataIntoDB(ro, Day.AddDays(1), "ro", "INV9", r), r)
            ' The invoice date and both totals are stored on the RO header as entered.
            Assert.True(m.SaveInvoicePODataForRODocumentIntoDB(ro, Day, 170D, 181.9D, r), r)
            Assert.Equal(Day.ToString() & " 170.0000 181.9000", String.Join(" ", Rows(conn, "SELECT InvoicePODate, InvoicePOTotalPriceBeforeVAT, InvoicePOTotalPriceIncludeVAT FROM Document WHERE DocumentID = " & ro.DocumentID).Rows(0).ItemArray))
            ' Approving the RO gives it status 2. Because sugar was received only in part, the PO
            ' moves to 3, not 4.
            Assert.True(m.ApproveROFromPODocumentData(ro, Day.AddDays(1), r), r)
            Assert.Equal(2, Status(conn, ro))
            Assert.Equal(3, Status(conn, po))

            ' Finishing by hand sets the PO to 4, and the RO's DocumentRefStatus shows the same
            ' value.
            Assert.True(m.FinishPODocumentDataFromRO(ro, r), r)
            Assert.Equal(4, ro.DocumentRefStatus)
            Assert.Equal(4, Status(conn, po))

            ' Cancelling the RO sets it to 99, puts the PO back to status 2 and sets its NewSend
            ' to 1.
            Assert.True(m.CancelDocument(ro, r), r)
            Assert.Equal(99, Status(conn, ro))
            Assert.Equal("2 1", String.Join(" ", Rows(conn, "SELECT DocumentStatus, NewSend FROM Document WHERE DocumentID = " & po.DocumentID).Rows(0).ItemArray))
        End Using
    End Sub

    <Fact>
    Public Sub RequestTransferredInPartStaysOpenUntilFinishedFromTheTransfer()
        Using conn = Seed.Basic()
            Dim ma = NewModule(conn, 1, Seed.ShopA)
            Dim r As String = ""
            Dim q As Document_Data = Nothing
            ' A type-17 request from shop A to the warehouse for 4 flour and 2 boxes of sugar,
            ' saved and approved to status 2.
            Assert.True(ma.NewRequestDocument(17, Seed.ShopA, q, r), r)
            Assert.True(ma.AddDocDetailForTransferRequest(q, Seed.Flour, 4, 1, r), r)
            Assert.True(ma.AddDocDetailForTransferRequest(q, Seed.Sugar, 2, 2, r), r)
            Assert.True(ma.SaveTransferOrRequestDocumentDataIntoDB(q, Seed.ShopA, Seed.Warehouse, Day, "", Day, "", r), r)
            Assert.True(ma.ApproveRequestDocumentData(q, r), r)
            Assert.Equal(2, Status(conn, q))

            Dim m = NewModule(conn, 1, Seed.Warehouse)
            Dim t As Document_Data = Nothing
            ' The warehouse's transfer built from the approved request takes both of its lines.
            Assert.True(m.NewTransferDocument(3, Seed.Warehouse, q.DocumentID, q.DocumentShopID, q.DocumentStatus, Seed.ShopA, t, r), r)
            Assert.Equal(2, t.DocDetailList.Count)
            ' Sugar is cut to 1 box of the 2 requested.
            Assert.True(m.UpdateDocDetailForTransferRequest(t, 1, Seed.Sugar, 1, 2, r), r)
            Assert.True(m.SaveTransferOrRequestDocumentDataIntoDB(t, Seed.Warehouse, Seed.ShopA, Day, "", Day, "", r), r)
            ' Saving the partial transfer already sets the request to 3.
            Assert.Equal(3, Status(conn, q))
            Assert.True(m.ApproveTransferDocumentData(t, Day, r), r)
            ' Approving the transfer leaves the request at 3.
            Assert.Equal(3, Status(conn, q))

            ' Finishing from the transfer sets the request to 4, and the transfer's
            ' DocumentRefStatus shows the same value.
            Assert.True(m.FinishRequestDocumentDataFromTransfer(t, r), r)
            Assert.Equal(4, t.DocumentRefStatus)
            Assert.Equal(4, Status(conn, q))
        End Using
    End Sub

    <Fact>
    Public Sub ApprovingAReceiptThatCreatesAPOMakesThePOAndLinksBoth()
        Using conn = Seed.Basic()
            Dim m = NewModule(conn, 1, Seed.Warehouse)
            Dim r As String = ""
            Dim d As Document_Data = Nothing
            ' A type-56 receipt of 10 flour at 5 and 2 boxes of sugar at 60, saved with remark
            ' "weekly".
            Assert.True(m.NewPODirectRODocument(56, Seed.Warehouse, d, r), r)
            Assert.True(m.AddDocDetailForRODocument(d, Seed.Flour, 10, 1, 5D, 0, 0, 0, r), r)
            Assert.True(m.AddDocDetailForRODocument(d, Seed.Sugar, 2, 2, 60D, 0, 0, 0, r), r)
            Assert.True(m.SaveDirectRODocumentDataIntoDB(d, Seed.Warehouse, Day, 0, 0, 0, "weekly", "", r), r)
            ' Approving it also creates the only type-1 document in this database, which the next
            ' line finds.
            Assert.True(m.ApproveROCreatePODocumentData(d, Day, r), r)

            Dim poID As Integer = CInt(Scalar(conn, "SELECT DocumentID FROM Document WHERE DocumentTypeID = 1"))
            ' The receipt is at status 2 and points at the new PO through DocumentIDRef. The PO is
            ' at status 1, points back at the receipt and belongs to level 1.
            Assert.Equal("2 " & poID, String.Join(" ", Rows(conn, "SELECT DocumentStatus, DocumentIDRef FROM Document WHERE DocumentID = " & d.DocumentID).Rows(0).ItemArray))
            Assert.Equal("1 " & d.DocumentID & " 1", String.Join(" ", Rows(conn, "SELECT DocumentStatus, DocumentIDRef, ProductLevelID FROM Document WHERE DocumentID = " & poID).Rows(0).ItemArray))
            ' PO lines take net price = amount × price: 10 × 5 = 50 and 2 × 60 = 120. Sugar's 2
            ' boxes are 24 small units.
            Assert.Equal({"101 10.0000 50.0000", "102 24.0000 120.0000"}, Rows(conn, "SELECT ProductID, UnitSmallAmount, ProductNetPrice FROM DocDetail WHERE DocumentID = " & poID & " ORDER BY ProductID").Rows.Cast(Of DataRow).Select(Function(x) String.Join(" ", x.ItemArray)).ToArray())
            ' The receipt's remark is extended after "weekly (", and d.DocumentNote holds the same
            ' text as the table.
            Dim remark As String = CStr(Scalar(conn, "SELECT Remark FROM Document WHERE DocumentID = " & d.DocumentID))
            Assert.StartsWith("weekly (", remark)
            Assert.Equal(remark, d.DocumentNote)
        End Using
    End Sub

    <Fact>
    Public Sub ExportTypeOnApprovalFollowsProgramProperty28()
        ' Uses Reset() instead of Seed.Basic. With no property-28 value the result is None, and a
        ' fresh module is built after each change.
        Using conn = Reset()
            Assert.Equal(Document_Data.ExportDocumentDataWhenApproveType.None, NewModule(conn, 1, 1).ApproveDocument_GetExportDocumentTypeWhenApprove())
            SetProperty(conn, 28, 1)
            Assert.Equal(Document_Data.ExportDocumentDataWhenApproveType.ForSysaria, NewModule(conn, 1, 1).ApproveDocument_GetExportDocumentTypeWhenApprove())
            ' Value 1 and value 2 each select a different export type, while value 3 gives None.
            Exec(conn, "UPDATE ProgramPropertyValue SET PropertyValue = 2 WHERE PropertyID = 28")
            Assert.Equal(Document_Data.ExportDocumentDataWhenApproveType.ForZenvovex, NewModule(conn, 1, 1).ApproveDocument_GetExportDocumentTypeWhenApprove())
            Exec(conn, "UPDATE ProgramPropertyValue SET PropertyValue = 3 WHERE PropertyID = 28")
            Assert.Equal(Document_Data.ExportDocumentDataWhenApproveType.None, NewModule(conn, 1, 1).ApproveDocument_GetExportDocumentTypeWhenApprove())
        End Using
    End Sub
End Class
