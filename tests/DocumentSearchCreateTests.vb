''' <summary>
''' J4 (search documents) and J5 (create documents: request, PO/direct RO, other, transfer, also
''' from templates, RO from PO or transfer; inventory and company names).
''' </summary>
Public Class DocumentSearchCreateTests
    ''' <summary>
    ''' March1 and March31 enclose every seeded document date (the 10th to the 17th), so a search
    ''' with them sees all of March; tests that narrow the range build their own dates.
    ''' </summary>
    Private Shared ReadOnly March1 As New Date(2024, 3, 1)
    Private Shared ReadOnly March31 As New Date(2024, 3, 31)

    ' Documents of March 2024, all made at shop 1: POs 10 (warehouse, vendor 5, approved) and 11
    ' (shop A, vendor 6); RO 12 of PO 10; direct ROs 13 (approved, with adjust documents 52
    ' working and 53 approved) and 14; requests 20 (shop A) and 21 (shop B) to the warehouse;
    ' approved transfers 30 (to A, of request 20, received by staff 4) and 31 (to B, of request
    ' 21); RO 40 of transfer 30 at shop A.
    Private Shared Sub SeedDocuments(conn As MySqlConnection)
        ' ProductLevelID is the inventory that owns a document and ToInvID is its destination: 1
        ' is the warehouse, 2 is shop A and 3 is shop B, as the name assertions show.
        ' DocumentIDRef with DocIDRefShopID links an RO, transfer or adjust document to its
        ' source. ReceiveBy 4 on transfer 30 is what the transfer search turns into status 3.
        ' Expected numbers such as "RQ2403-0002" join the type prefix, the year and month and the
        ' four-digit DocumentNumber.
        Exec(conn, "INSERT INTO Vendors (VendorID, ShopID, VendorGroupID, VendorCode, VendorName) VALUES (5,1,1,'V5','Mill'), (6,1,1,'V6','Sugar Co');" &
            "INSERT INTO Document (DocumentID, ShopID, DocumentTypeID, DocumentStatus, DocumentYear, DocumentMonth, DocumentNumber, DocumentDate, ProductLevelID, ToInvID, FromInvID, DocumentIDRef, DocIDRefShopID, VendorID, VendorGroupID, VendorShopID, Remark, ReceiveBy) VALUES " &
            "(10,1,1,2,2024,3,1,'2024-03-10',1,1,0,0,0,5,1,1,'po one',0), (11,1,1,1,2024,3,2,'2024-03-11',2,2,0,0,0,6,1,1,'po two',0)," &
            "(12,1,2,1,2024,3,1,'2024-03-12',1,1,0,10,1,5,1,1,'ro of po',0)," &
            "(13,1,39,2,2024,3,1,'2024-03-10',1,1,0,0,0,5,1,1,'dro one',0), (14,1,39,1,2024,3,2,'2024-03-15',2,2,0,0,0,6,1,1,'dro two',0)," &
            "(52,1,50,1,2024,3,1,'2024-03-16',1,1,0,13,1,0,0,0,'',0), (53,1,50,2,2024,3,2,'2024-03-17',1,1,0,13,1,0,0,0,'',0)," &
            "(20,1,17,1,2024,3,1,'2024-03-10',2,1,0,0,0,0,0,0,'rq a',0), (21,1,17,1,2024,3,2,'2024-03-11',3,1,0,0,0,0,0,0,'rq b',0)," &
            "(30,1,3,2,2024,3,1,'2024-03-12',1,2,0,20,1,0,0,0,'tr a',4), (31,1,3,2,2024,3,2,'2024-03-13',1,3,0,21,1,0,0,0,'tr b',0)," &
            "(40,1,25,1,2024,3,1,'2024-03-14',2,2,1,30,1,0,0,0,'rt a',0)")
    End Sub

    ' Lines: PO 10 two boxes of flour at 120 and 5 sugar at 10; request 21 3 flour and 2 boxes of
    ' sugar, of which transfer 31 took 1 flour and 1 box.
    Private Shared Sub SeedLines(conn As MySqlConnection)
        ' DocDetailID repeats across documents, so a line is keyed by its document as well.
        ' UnitSmallAmount is the amount in pieces: 2 boxes × 12 = 24 and 5 pieces = 5.
        ' ProductNetPrice is amount × price: 2 × 120 = 240 and 5 × 10 = 50, which add up to the
        ' 290 the PO receipt test expects.
        Exec(conn, "INSERT INTO DocDetail (DocDetailID, DocumentID, ShopID, ProductID, ProductUnit, ProductAmount, ProductPricePerUnit, UnitID, UnitName, UnitSmallAmount, ProductNetPrice) VALUES " &
            "(1,10,1,101,1,2,120,2,'box',24,240), (2,10,1,102,1,5,10,1,'piece',5,50)," &
            "(1,21,1,101,1,3,0,1,'piece',3,0), (2,21,1,102,1,2,0,2,'box',24,0)," &
            "(1,31,1,101,1,1,0,1,'piece',1,0), (2,31,1,102,1,1,0,2,'box',12,0)")
    End Sub

    ''' <summary>
    ''' Keeps the order the search returned, so comparing arrays also checks the sort order.
    ''' </summary>
    Private Shared Function Numbers(list As List(Of SearchDocumentResult_Data)) As String()
        Return list.Select(Function(r) r.DocumentNumber).ToArray()
    End Function

    ''' <summary>
    ''' Documents just created have status 0. Counting them before and after a create call shows
    ''' whether it made a new document, reused an existing one or made nothing.
    ''' </summary>
    Private Shared Function NewDocumentCount(conn As MySqlConnection) As Long
        Return CLng(Scalar(conn, "SELECT COUNT(*) FROM Document WHERE DocumentStatus = 0"))
    End Function

    ' ---------------------------------------------------------------- J4

    <Fact>
    Public Sub RequestsOfTwoShopsAreFoundAndNothingOutsideTheFilters()
        ' The connection from Seed.Basic is disposed when the Using block ends. Every row the test
        ' relies on is inserted through it before the module is built.
        Using conn = Seed.Basic()
            SeedDocuments(conn)
            Dim m = NewModule(conn, 1, 1)
            ' The arguments are the type, -1 for any status, the date range, the owning
            ' inventories as a comma list ("2, 3"), the destination "1", and two flags. A later
            ' test shows that the first flag moves the range onto the due date and the second adds
            ' undated documents.
            Dim found = m.SearchTransferOrRequestDocument(Document_Data.DOCUMENTTYPE_REQUEST, -1, March1, March31, "2, 3", "1", False, False)
            Assert.Equal({"RQ2403-0001", "RQ2403-0002"}, Numbers(found))
            Assert.Equal({"Shop A", "Shop B"}, found.Select(Function(r) r.DocumentInvetoryName).ToArray())
            Assert.Equal({"Warehouse", "Warehouse"}, found.Select(Function(r) r.DocumentToInventoryName).ToArray())
            Assert.Equal({20, 21}, found.Select(Function(r) r.DocumentID).ToArray())
            ' The date comes back as the stored calendar day, the 10th for request 20.
            Assert.Equal(New Date(2024, 3, 10), found(0).DocumentDate)

            ' A January 2023 range contains none of the March documents.
            Assert.Empty(m.SearchTransferOrRequestDocument(Document_Data.DOCUMENTTYPE_REQUEST, -1, New Date(2023, 1, 1), New Date(2023, 1, 31), "2, 3", "1", False, False))
            ' Status 2 excludes both requests because both were seeded with status 1.
            Assert.Empty(m.SearchTransferOrRequestDocument(Document_Data.DOCUMENTTYPE_REQUEST, 2, March1, March31, "2, 3", "1", False, False))
            ' The end date is a day of its own; no dates means no bounds.
            Assert.Equal({"RQ2403-0001"}, Numbers(m.SearchTransferOrRequestDocument(Document_Data.DOCUMENTTYPE_REQUEST, -1, March1, New Date(2024, 3, 10), "2, 3", "1", False, False)))
            ' Nothing for a Date parameter gives its default value, and the search still returns
            ' both requests.
            Assert.Equal(2, m.SearchTransferOrRequestDocument(Document_Data.DOCUMENTTYPE_REQUEST, -1, Nothing, Nothing, "2, 3", "1", False, False).Count)
        End Using
    End Sub

    ''' <summary>
    ''' Vendor arguments of -1 mean no vendor filter; real values narrow the results to one vendor.
    ''' </summary>
    <Fact>
    Public Sub PurchaseSearchesFilterByVendorAndStatusAndCountAdjustDocuments()
        Using conn = Seed.Basic()
            SeedDocuments(conn)
            Dim m = NewModule(conn, 1, 1)
            Assert.Equal({"PO2403-0001", "PO2403-0002"}, Numbers(m.SearchPODocument(1, -1, March1, March31, "1, 2", -1, -1, -1)))
            ' Vendor 6 in group 1 of shop 1 leaves only PO 11. Single fails if zero or several
            ' rows return.
            Dim po = m.SearchPODocument(1, -1, March1, March31, "1, 2", 6, 1, 1).Single()
            Assert.Equal({"PO2403-0002", "V6", "Sugar Co", "Shop A"}, {po.DocumentNumber, po.VendorCode, po.VendorName, po.DocumentInvetoryName})

            Dim dro = m.SearchDirectRODocument(39, -1, March1, March31, "1, 2", -1, -1, -1)
            Assert.Equal({"DRO2403-0001", "DRO2403-0002"}, Numbers(dro))
            ' The all-adjust count takes the type 50 documents that refer to the DRO: 52 and 53
            ' for DRO 13, so 2, and none for DRO 14. The working count of 1 is document 52 with
            ' status 1. Document 53, with status 2, is left out.
            Assert.Equal({2, 0}, dro.Select(Function(r) r.NoOfAllAdjustDocument).ToArray())
            Assert.Equal({1, 0}, dro.Select(Function(r) r.NoOfWorkingAdjustDocument).ToArray())
            ' Status 2 keeps only DRO 13, the approved one.
            Assert.Equal({"DRO2403-0001"}, Numbers(m.SearchDirectRODocument(39, 2, March1, March31, "1, 2", -1, -1, -1)))

            ' "2" is the type of RO 12. The result carries the number and vendor of PO 10, reached
            ' through the RO's DocumentIDRef.
            Dim ro = m.SearchROFromPODocument("2", -1, March1, March31, "1, 2", -1, -1, -1).Single()
            Assert.Equal({"RO2403-0001", "PO2403-0001", "Mill"}, {ro.DocumentNumber, ro.DocumentRefNumber, ro.VendorName})
            Assert.Equal(10, ro.DocumentRefID)

            ' POs to receive: approved only, or approved and working.
            Assert.Equal({"PO2403-0001"}, Numbers(m.SearchPODocumentToCreateNewRODocument(1, "2", March1, March31, "1, 2")))
            ' Widening the status list to "1, 2" also admits PO 11, which is still working.
            Assert.Equal({"PO2403-0001", "PO2403-0002"}, Numbers(m.SearchPODocumentToCreateNewRODocument(1, "1, 2", March1, March31, "1, 2")))
        End Using
    End Sub

    <Fact>
    Public Sub TransferSearchesShowReceivedTransfersAndTheirReferences()
        Using conn = Seed.Basic()
            SeedDocuments(conn)
            Dim m = NewModule(conn, 1, 1)
            ' Transfer 30 was received (ReceiveBy 4): shown as confirmed by the destination (3).
            Dim tr = m.SearchTransferOrRequestDocument(Document_Data.DOCUMENTTYPE_TRANSFER, -1, March1, March31, "1", "2, 3", False, False)
            Assert.Equal({"TR2403-0001", "TR2403-0002"}, Numbers(tr))
            ' Both transfers are stored with status 2. Transfer 30 reports 3 because its ReceiveBy
            ' is set; transfer 31 has ReceiveBy 0 and keeps 2.
            Assert.Equal({3, 2}, tr.Select(Function(r) r.DocumentStatus).ToArray())
            ' The reference numbers are those of requests 20 and 21, which the transfers point to.
            Assert.Equal({"RQ2403-0001", "RQ2403-0002"}, tr.Select(Function(r) r.DocumentRefNumber).ToArray())
            Assert.Equal({"Shop A", "Shop B"}, tr.Select(Function(r) r.DocumentToInventoryName).ToArray())

            ' Type 25 in inventory "2" finds RO 40 at shop A. Its from-inventory name comes from
            ' FromInvID 1.
            Dim rt = m.SearchROFromTransferDocument(25, -1, March1, March31, "2").Single()
            Assert.Equal({"RT2403-0001", "TR2403-0001", "Warehouse"}, {rt.DocumentNumber, rt.DocumentRefNumber, rt.DocumentFromInventoryName})

            ' Transfers to receive are the approved ones; the status is fixed for the second search.
            Assert.Equal({"TR2403-0002"}, Numbers(m.SearchTransferDocumenToCreateRODocument(3, 2, March1, March31, "1", "3")))
            ' This variant has no status argument. Both approved transfers come back, even though
            ' transfer 30 was already received.
            Assert.Equal({"TR2403-0001", "TR2403-0002"}, Numbers(m.SearchTransferDocumentToCreateNewRODocument("3", March1, March31, "1", "2, 3")))
            ' Setting transfer 31 back to status 1 drops it from the next search, which shows that
            ' the fixed status is the approved one.
            Exec(conn, "UPDATE Document SET DocumentStatus = 1 WHERE DocumentID = 31")
            Assert.Equal({"TR2403-0001"}, Numbers(m.SearchTransferDocumentToCreateNewRODocument("3", March1, March31, "1", "2, 3")))
        End Using
    End Sub

    <Fact>
    Public Sub DeliveryDateSearchesTakeInTheLastDayAndOptionallyUndatedDocuments()
        Using conn = Seed.Basic()
            SeedDocuments(conn)
            ' Requests 20 and 21 are due on the 15th and 16th. Request 22 is inserted without a
            ' DueDate, so it is the undated document that the second flag brings in.
            Exec(conn, "UPDATE Document SET DueDate = '2024-03-15' WHERE DocumentID = 20; UPDATE Document SET DueDate = '2024-03-16' WHERE DocumentID = 21;" &
                 "INSERT INTO Document (DocumentID, ShopID, DocumentTypeID, DocumentStatus, DocumentYear, DocumentMonth, DocumentNumber, DocumentDate, ProductLevelID, ToInvID) VALUES (22,1,17,1,2024,3,3,'2024-03-12',3,1)")
            Dim m = NewModule(conn, 1, 1)
            Dim day15 As New Date(2024, 3, 15)
            ' With the first flag the range applies to the due date. A range from the 15th to the
            ' 15th still catches request 20, due that day.
            Assert.Equal({"RQ2403-0001"}, Numbers(m.SearchTransferOrRequestDocument(17, -1, day15, day15, "2, 3", "1", True, False)))
            ' The second flag adds undated request 22. The numbers are sorted because the test
            ' does not depend on the order of these two.
            Assert.Equal({"RQ2403-0001", "RQ2403-0003"}, Numbers(m.SearchTransferOrRequestDocument(17, -1, day15, day15, "2, 3", "1", True, True)).OrderBy(Function(x) x).ToArray())
            ' The transfer-creation search takes the type and status as strings, "17" and "1",
            ' with the same two flags.
            Assert.Equal({"RQ2403-0001"}, Numbers(m.SearchRequestDocumentToCreateNewTransferDocument("17", "1", day15, day15, "2, 3", "1", True, False)))
            ' A range of the 16th alone matches only request 21.
            Assert.Equal({"RQ2403-0002"}, Numbers(m.SearchRequestDocumentToCreateNewTransferDocument("17", "1", New Date(2024, 3, 16), New Date(2024, 3, 16), "2, 3", "1", True, False)))
        End Using
    End Sub

    <Fact>
    Public Sub RequestsInABatchAreKeptApartAndShowTheirTemplateCode()
        Using conn = Seed.Basic()
            SeedDocuments(conn)
            ' Request 21 is in batch 5 and was made from template T7, whose code is part of
            ' document numbers (program property 107).
            Exec(conn, "UPDATE Document SET DocumentBatchID = 5, DocumentBatchShopID = 1, FromTemplateID = 7, FromTemplateShopID = 1 WHERE DocumentID = 21;" &
                 "INSERT INTO DocumentTemplate (TemplateID, TemplateShopID, DocumentTypeID, TemplateCode) VALUES (7,1,17,'T7');" &
                 "INSERT INTO ProgramPropertyValue (ProgramTypeID, PropertyID, KeyID, PropertyValue) VALUES (3,107,1,1)")
            Dim m = NewModule(conn, 1, 1)
            ' Request 21 has a batch ID set, so the NotInBatch variant leaves it out.
            Assert.Equal({"RQ2403-0001"}, Numbers(m.SearchRequestDocumentToCreateNewTransferDocumentNotInBatch("17", "1", March1, March31, "2, 3", "1", False, False)))
            ' Without the batch filter both requests are listed. Request 21's number starts with
            ' its template code, "T7-".
            Assert.Equal({"RQ2403-0001", "T7-RQ2403-0002"}, Numbers(m.SearchRequestDocumentToCreateNewTransferDocument("17", "1", March1, March31, "2, 3", "1", False, False)))
            ' Passing batch 5 of shop 1 as the last two arguments lists only the request in that
            ' batch.
            Assert.Equal({"T7-RQ2403-0002"}, Numbers(m.SearchTransferOrRequestDocument(17, -1, March1, March31, "2, 3", "1", False, False, "", 5, 1)))
            ' Leaving the batch arguments out lists the requests whatever their batch.
            Assert.Equal({"RQ2403-0001", "T7-RQ2403-0002"}, Numbers(m.SearchTransferOrRequestDocument(17, -1, March1, March31, "2, 3", "1", False, False)))
        End Using
    End Sub

    <Fact>
    Public Sub ReceiveToCreatePOAndPrefinishSearchesListTheirOwnType()
        Using conn = Seed.Basic()
            SeedDocuments(conn)
            ' Document 50 is type 56 in the warehouse with invoice INV-9. Documents 51 and 54 are
            ' type 12 in shops A and B, with status 2 and status 1.
            Exec(conn, "INSERT INTO Document (DocumentID, ShopID, DocumentTypeID, DocumentStatus, DocumentYear, DocumentMonth, DocumentNumber, DocumentDate, ProductLevelID, InvoiceRef) VALUES " &
                 "(50,1,56,1,2024,3,1,'2024-03-10',1,'INV-9'), (51,1,12,2,2024,3,1,'2024-03-10',2,''), (54,1,12,1,2024,3,2,'2024-03-11',3,'')")
            Dim m = NewModule(conn, 1, 1)
            ' The type 56 result shows the invoice reference and the name of its owning inventory.
            Dim rcp = m.SearchROForCreatePODocument(56, -1, March1, March31, "1, 2").Single()
            Assert.Equal({"RCP2403-0001", "INV-9", "Warehouse"}, {rcp.DocumentNumber, rcp.InvoiceRef, rcp.DocumentInvetoryName})
            Assert.Equal({"PF2403-0001", "PF2403-0002"}, Numbers(m.SearchAddReduceOrPrefinishDocument(12, -1, March1, March31, "2, 3")))
            ' Status 1 keeps only document 54, the second type 12 document.
            Assert.Equal({"PF2403-0002"}, Numbers(m.SearchAddReduceOrPrefinishDocument(12, 1, March1, March31, "2, 3")))
        End Using
    End Sub

    ' ---------------------------------------------------------------- J5

    <Fact>
    Public Sub NewDocumentsAreMadeForTheirInventoriesAndAReceiptNeedsAReference()
        Using conn = Seed.Basic()
            SeedDocuments(conn)
            ' Company 2 has the same ID as shop A's inventory, and
            ' GetCompanyNameAndAddress(Seed.ShopA) reads this row back below.
            Exec(conn, "INSERT INTO CompanyProfile (CompanyID, CompanyName, CompanyAddress1, CompanyTelephone, CompanyVAT) VALUES (2,'Shop A Co','2 Side St','0300',10)")
            Dim m = NewModule(conn, 1, 1)
            Dim rt As String = ""
            Dim rq As New Document_Data, dro As New Document_Data, rv As New Document_Data
            ' Each create call returns True on success and sets rt to a message, which the
            ' assertion prints if the call fails.
            Assert.True(m.NewRequestDocument(17, Seed.ShopA, rq, rt), rt)
            Assert.True(m.NewPODirectRODocument(39, Seed.ShopB, dro, rt), rt)
            ' The other document, of type 40, is owned by the warehouse, goes to shop A, refers to
            ' document 10 of shop 1 and is dated the 21st. DocumentRefNumber confirms that PO 10
            ' was linked.
            Assert.True(m.NewOtherDocument(40, Seed.Warehouse, Seed.ShopA, 10, 1, New Date(2024, 3, 21), rv, rt), rt)
            Assert.Equal(Document_Data.DocumentFormType.Form_Request, rq.DocumentForm)
            Assert.Equal(Document_Data.DocumentFormType.Form_DirectRO, dro.DocumentForm)
            Assert.Equal("PO2403-0001", rv.DocumentRefNumber)
            Assert.True(rq.thisDocumentInTemp)

            ' Only the three documents just made have status 0. Ordering by ID matches the order
            ' of the calls, as the ID assertion proves.
            Dim docs = Rows(conn, "SELECT DocumentID, ShopID, DocumentTypeID, ProductLevelID, ToInvID, DocumentIDRef, DocumentDate, InputBy FROM Document WHERE DocumentStatus = 0 ORDER BY DocumentID")
            Assert.Equal({rq.DocumentID, dro.DocumentID, rv.DocumentID}, docs.Rows.Cast(Of DataRow).Select(Function(r) CInt(r("DocumentID"))).ToArray())
            Assert.Equal({1, 1, 1}, docs.Rows.Cast(Of DataRow).Select(Function(r) CInt(r("ShopID"))).ToArray())
            Assert.Equal({2, 3, 1}, docs.Rows.Cast(Of DataRow).Select(Function(r) CInt(r("ProductLevelID"))).ToArray())
            ' The request has no destination yet (-1), the DRO's destination is its own inventory
            ' (3), and the other document goes to shop A (2).
            Assert.Equal({-1, 3, 2}, docs.Rows.Cast(Of DataRow).Select(Function(r) CInt(r("ToInvID"))).ToArray())
            ' Only the other document records a source, PO 10.
            Assert.Equal({0, 0, 10}, docs.Rows.Cast(Of DataRow).Select(Function(r) CInt(r("DocumentIDRef"))).ToArray())
            ' The request was given no date, so its DocumentDate stays null. The other document
            ' keeps the date it was passed.
            Assert.True(IsDBNull(docs.Rows(0)("DocumentDate")))
            Assert.Equal(New Date(2024, 3, 21), CDate(docs.Rows(2)("DocumentDate")))
            Assert.Equal({1, 1, 1}, docs.Rows.Cast(Of DataRow).Select(Function(r) CInt(r("InputBy"))).ToArray())

            Dim ro As New Document_Data
            ' There is no PO with ID -1, so the call fails with a message. The count still being 3
            ' shows that no document was left behind.
            Assert.False(m.NewRODocumentFromPO(2, -1, 1, 2, Seed.Warehouse, ro, rt))
            Assert.NotEqual("", rt)
            Assert.Equal(3L, NewDocumentCount(conn))

            Dim code As String = "", name As String = ""
            ' Code and name are filled through the two ByRef arguments.
            m.GetInventoryCodeAndName(Seed.ShopA, code, name)
            Assert.Equal({"SA", "Shop A"}, {code, name})
            Dim company = m.GetCompanyNameAndAddress(Seed.ShopA)
            Assert.Equal("Shop A Co", CStr(company.Rows(0)("CompanyName")))
            Assert.Equal("2 Side St", CStr(company.Rows(0)("CompanyAddress1")))
        End Using
    End Sub

    <Fact>
    Public Sub DocumentsFromATemplateTakeItsLinesNoteAndDefaultPricesOrRefillAmounts()
        Using conn = Seed.Basic()
            ' Template 7: 2 boxes of flour and 4 pieces of sugar. Default prices of shop A per
            ' piece: flour 3, sugar 4. Flour may be refilled up to 30 and sugar up to 10; shop B
            ' holds 5 flour and 12 sugar.
            Exec(conn, "INSERT INTO DocumentTemplate (TemplateID, TemplateShopID, DocumentTypeID, TemplateCode, TemplateNote) VALUES (7,1,17,'T7','weekly');" &
                "INSERT INTO DocumentTemplateDetail (TemplateDetailID, TemplateID, TemplateShopID, ProductID, ProductAmount, UnitID, UnitSmallID, UnitName, UnitSmallAmount) VALUES (1,7,1,101,2,2,1,'box',24), (2,7,1,102,4,1,1,'piece',4);" &
                "INSERT INTO MaterialDefaultPrice (MaterialID, InventoryID, SelectUnitLargeID, DefaultPrice, UnitSmallID, UnitSmallRatio) VALUES (101,2,1,3,1,1), (102,2,1,4,1,1);" &
                "UPDATE Materials SET MaximumForRefillStock = 30 WHERE MaterialID = 101; UPDATE Materials SET MaximumForRefillStock = 10 WHERE MaterialID = 102;" &
                "INSERT INTO Document (DocumentID, ShopID, DocumentTypeID, DocumentStatus, DocumentDate, ProductLevelID) VALUES (60,1,25,2,'2024-03-01',3);" &
                "INSERT INTO DocDetail (DocDetailID, DocumentID, ShopID, ProductID, ProductUnit, ProductAmount, UnitID, UnitName, UnitSmallAmount) VALUES (1,60,1,101,1,5,1,'piece',5), (2,60,1,102,1,1,2,'box',12)")
            Dim m = NewModule(conn, 1, 1)
            Dim rt As String = ""
            Dim rq As New Document_Data, po As New Document_Data, tr As New Document_Data, refill As New Document_Data
            ' The False flag means no refill, so the lines keep the template amounts.
            Assert.True(m.NewRequestDocumentFromTemplate(17, Seed.ShopB, Seed.Warehouse, New Date(2024, 3, 20), 7, 1, False, rq, rt), rt)
            ' The template note becomes the document note, and the date passed becomes the
            ' document date.
            Assert.Equal({"weekly", "03/20/2024"}, {rq.DocumentNote, rq.DocumentDate.ToString("MM/dd/yyyy", Globalization.CultureInfo.InvariantCulture)})
            Assert.Equal(7, rq.FromTemplateID)
            Assert.Equal(Seed.Warehouse, rq.DocumentToInventoryID)
            Assert.Equal({2D, 4D}, rq.DocDetailList.Select(Function(l) l.Amount).ToArray())
            Assert.Equal({24D, 4D}, rq.DocDetailList.Select(Function(l) l.UnitSmallAmount).ToArray())

            ' A PO prices each line from the default price per piece times its unit.
            Assert.True(m.NewPODirectRODocumentFromTemplate(1, Seed.ShopA, New Date(2024, 3, 20), 7, 1, po, rt), rt)
            ' Flour costs 3 per piece × 12 pieces per box = 36, and sugar costs 4 × 1 = 4. The net
            ' price is 2 × 36 + 4 × 4 = 72 + 16 = 88.
            Assert.Equal({36D, 4D}, po.DocDetailList.Select(Function(l) l.PricePerUnit).ToArray())
            Assert.Equal(88D, po.DocSummary.NetPrice)

            ' A transfer made from the same template keeps its products, in template order, and
            ' its note.
            Assert.True(m.NewTransferDocumentFromTemplate(3, Seed.Warehouse, 7, 1, tr, rt), rt)
            Assert.Equal({Seed.Flour, Seed.Sugar}, tr.DocDetailList.Select(Function(l) l.MaterialID).ToArray())
            Assert.Equal("weekly", tr.DocumentNote)

            ' Refill: flour 30 - 5 = 25 pieces, taken up to whole boxes; sugar is above its maximum.
            Assert.True(m.NewRequestDocumentFromTemplate(17, Seed.ShopB, Seed.Warehouse, New Date(2024, 3, 20), 7, 1, True, refill, rt), rt)
            ' Shop B's 5 flour and 12 sugar come from received RO 60 (5 pieces, and 1 box of 12).
            ' Flour needs 25 pieces, which is about 2.08 boxes of 12, rounded up to 3. Sugar
            ' already holds 12, more than its maximum of 10, so it gets 0.
            Assert.Equal({3D, 0D}, refill.DocDetailList.Select(Function(l) l.Amount).ToArray())
            ' The temporary line stores the rounded amount in pieces: 3 boxes × 12 = 36.
            Assert.Equal(36D, CDec(Scalar(conn, "SELECT UnitSmallAmount FROM DocDetailTemp WHERE DocumentID = " & refill.DocumentID & " AND ProductID = 101")))
        End Using
    End Sub

    <Fact>
    Public Sub TransferFromARequestTakesWhatIsLeftAndIsReusedUntilTheRequestIsCancelled()
        Using conn = Seed.Basic()
            SeedDocuments(conn)
            SeedLines(conn)
            Dim m = NewModule(conn, 1, 1)
            Dim rt As String = ""
            Dim tr As New Document_Data
            ' The arguments are the type, the owning warehouse, source request 21 of shop 1 with
            ' its status 1, and the destination shop B.
            Assert.True(m.NewTransferDocument(3, Seed.Warehouse, 21, 1, 1, Seed.ShopB, tr, rt), rt)
            Assert.Equal({Seed.Warehouse, Seed.ShopB, 21}, {tr.DocumentInventoryID, tr.DocumentToInventoryID, tr.DocumentRefID})
            Assert.Equal("rq b", tr.DocumentNote)
            Dim t = Rows(conn, "SELECT ProductAmount, UnitSmallAmount, RequestSmallAmount FROM DocDetailTemp WHERE DocumentID = " & tr.DocumentID & " ORDER BY DocDetailID")
            ' Request 21 asked for 3 flour and 2 boxes of sugar, and transfer 31 already took 1
            ' flour and 1 box. This transfer gets the rest: 2 flour pieces and 1 box, which is 12
            ' pieces.
            Assert.Equal({2D, 1D}, t.Rows.Cast(Of DataRow).Select(Function(r) CDec(r("ProductAmount"))).ToArray())
            Assert.Equal({2D, 12D}, t.Rows.Cast(Of DataRow).Select(Function(r) CDec(r("UnitSmallAmount"))).ToArray())
            ' RequestSmallAmount keeps the full request in pieces: 3 flour and 2 × 12 = 24 sugar.
            Assert.Equal({3D, 24D}, t.Rows.Cast(Of DataRow).Select(Function(r) CDec(r("RequestSmallAmount"))).ToArray())

            Dim again As New Document_Data
            ' A second call for the same request returns the existing new document, so only one
            ' status-0 document exists.
            Assert.True(m.NewTransferDocument(3, Seed.Warehouse, 21, 1, 1, Seed.ShopB, again, rt), rt)
            Assert.Equal(tr.DocumentID, again.DocumentID)
            Assert.Equal(1L, NewDocumentCount(conn))

            Exec(conn, "UPDATE Document SET DocumentStatus = 99 WHERE DocumentID = 20")
            ' Request 20 now has status 99 and is passed as such. The call fails with a message
            ' and adds no document.
            Assert.False(m.NewTransferDocument(3, Seed.Warehouse, 20, 1, 99, Seed.ShopA, New Document_Data, rt))
            Assert.NotEqual("", rt)
            Assert.Equal(1L, NewDocumentCount(conn))
        End Using
    End Sub

    <Fact>
    Public Sub TransferFromAPOCopiesItWholeAndRecordsWhereItCameFrom()
        Using conn = Seed.Basic()
            SeedDocuments(conn)
            SeedLines(conn)
            Dim m = NewModule(conn, 1, 1)
            Dim rt As String = ""
            Dim tr As New Document_Data
            ' PO 10 is passed with its approved status 2 and shop A as the destination.
            Assert.True(m.NewTransferDocument(3, Seed.Warehouse, 10, 1, 2, Seed.ShopA, tr, rt), rt)
            ' The PO lines are copied whole, not reduced by other documents: 24 and 5 pieces at
            ' their own prices of 120 and 10.
            Assert.Equal({24D, 5D}, tr.DocDetailList.Select(Function(l) l.UnitSmallAmount).ToArray())
            Assert.Equal({120D, 10D}, tr.DocDetailList.Select(Function(l) l.PricePerUnit).ToArray())
            Assert.Equal(Seed.ShopA, tr.DocumentToInventoryID)
            ' The PO source is kept as creation type 17 (in CreditDay).
            Assert.Equal(17, CInt(Scalar(conn, "SELECT CreditDay FROM Document WHERE DocumentID = " & tr.DocumentID)))
        End Using
    End Sub

    <Fact>
    Public Sub ReceiptsOfAPOOrATransferCopyTheSourceAndAreReusedOnceMade()
        Using conn = Seed.Basic()
            SeedDocuments(conn)
            SeedLines(conn)
            ' Removing RO 12 leaves PO 10 with no receipt before the test starts.
            Exec(conn, "DELETE FROM Document WHERE DocumentID = 12")
            Dim m = NewModule(conn, 1, 1)
            Dim rt As String = ""
            Dim ro As New Document_Data, again As New Document_Data
            ' The receipt is owned by shop A, takes vendor 5 from the PO and refers to PO 10.
            Assert.True(m.NewRODocumentFromPO(2, 10, 1, 2, Seed.ShopA, ro, rt), rt)
            Assert.Equal({Seed.ShopA, Seed.ShopA, 5, 10}, {ro.DocumentShopID, ro.DocumentInventoryID, ro.VendorID, ro.DocumentRefID})
            Assert.Equal({24D, 5D}, ro.DocDetailList.Select(Function(l) l.UnitSmallAmount).ToArray())
            ' The net price is 240 + 50 = 290, the sum of the PO line totals.
            Assert.Equal(290D, ro.DocSummary.NetPrice)
            Assert.True(m.NewRODocumentFromPO(2, 10, 1, 2, Seed.ShopA, again, rt), rt)
            Assert.Equal(ro.DocumentID, again.DocumentID)

            Dim rt25 As New Document_Data
            ' The arguments are type 25 and source transfer 31 of shop 1 with status 2. The RO is
            ' owned by shop B and comes from the warehouse.
            Assert.True(m.NewRODocumentFromTransfer(25, 31, 1, 2, Seed.ShopB, Seed.Warehouse, rt25, rt), rt)
            Assert.Equal({Seed.ShopB, Seed.ShopB, Seed.Warehouse, 31}, {rt25.DocumentShopID, rt25.DocumentInventoryID, rt25.DocumentFromInventoryID, rt25.DocumentRefID})
            ' Transfer 31's lines are copied as they are: 1 flour piece and 1 box, which is 12
            ' pieces.
            Assert.Equal({1D, 12D}, rt25.DocDetailList.Select(Function(l) l.UnitSmallAmount).ToArray())
            Assert.True(m.NewRODocumentFromTransfer(25, 31, 1, 2, Seed.ShopB, Seed.Warehouse, again, rt), rt)
            Assert.Equal(rt25.DocumentID, again.DocumentID)
            ' Each source now has one new document, and the repeated calls added none.
            Assert.Equal(2L, NewDocumentCount(conn))

            ' A cancelled PO cannot be received.
            Exec(conn, "UPDATE Document SET DocumentStatus = 99 WHERE DocumentID = 11")
            ' PO 11 now has status 99, so the receipt is refused and the count stays at 2.
            Assert.False(m.NewRODocumentFromPO(2, 11, 1, 99, Seed.ShopA, New Document_Data, rt))
            Assert.NotEqual("", rt)
            Assert.Equal(2L, NewDocumentCount(conn))
        End Using
    End Sub
End Class
