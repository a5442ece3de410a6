Imports POSMySQL.POSControl

''' <summary>J29 a CSV (TMS) document into the database; J33 documents made by another program (InventoryForInterface).</summary>
Public Class ImportInterfaceTests
    ''' <summary>
    ''' Flattens a result set so it can be compared as one string: rows are joined by ";" and
    ''' columns by "|". DBNull becomes "NULL" and decimals keep at most four places, so 28.03740
    ''' gives "28.0374" and 100.0000 gives "100". Dates are cut to the minute and anything else goes
    ''' through CStr.
    ''' </summary>
    Private Shared Function Table(conn As MySqlConnection, sql As String) As String
        Return String.Join(";", Rows(conn, sql).Rows.Cast(Of DataRow).Select(Function(r) String.Join("|", r.ItemArray.Select(Function(o) If(IsDBNull(o), "NULL", If(TypeOf o Is Decimal, CDec(o).ToString("0.####"), If(TypeOf o Is Date, CDate(o).ToString("yyyy-MM-dd HH:mm"), CStr(o))))))))
    End Function

    ''' <summary>
    ''' Vendor group and vendor shop are derived from the vendor: 1 when a vendor is given and 0
    ''' otherwise. So vendor 7 is stored as 7|1|1 and no vendor as 0|0|0.
    ''' </summary>
    Private Shared Function Doc(conn As MySqlConnection, typeID As Integer, day As Date, due As Date, invoice As String, inv As Integer, toInv As Integer, vendor As Integer, remark As String) As Ixtebex_ImportCSVFile_Document_Data
        Return Ixtebex_ImportCSVFile_Document_Data.NewImportInventoryDocumentData(New CDBUtil(), conn, typeID, day, due, invoice, inv, toInv, vendor, If(vendor = 0, 0, 1), If(vendor = 0, 0, 1), remark)
    End Function

    ''' <summary>
    ''' The optional original amount defaults to 0 and ends up in RequestSmallAmount, so of the
    ''' lines below only the transfer's flour line shows a value (30).
    ''' </summary>
    Private Shared Function Line(material As Integer, taxType As Integer, amount As Decimal, price As Decimal, smallAmount As Decimal, unitSmallID As Integer, unitID As Integer, unitName As String, Optional original As Decimal = 0) As Ixtebex_ImportCSVFile_DocumentDetail_Data
        Return Ixtebex_ImportCSVFile_DocumentDetail_Data.NewImportInventoryDocDetailData(material, taxType, amount, price, smallAmount, unitSmallID, unitID, unitName, original)
    End Function

    Private Shared Function Count(conn As MySqlConnection, table As String) As Long
        Return CLng(Scalar(conn, "SELECT Count(*) FROM " & table))
    End Function

    ''' <summary>
    ''' Imports two documents and one refused document through the same transaction, which the test
    ''' owns. After the commit it checks every stored header and line column.
    ''' </summary>
    <Fact>
    Public Sub ImportsCSVDocumentsAsSavedNumberedDocumentsInTheCallersTransaction()
        Using conn = Seed.Basic()
            Dim m = NewModule(conn, 1, Seed.Warehouse)
            ' A transfer of shop A to shop B (flour 2 boxes at 100 VAT on top, first asked 30;
            ' sugar 5 pieces at 3 with no small unit given) and a PO of the warehouse from vendor 7.
            Dim transfer = Doc(conn, 3, #6/10/2025#, Date.MinValue, "TMS-1", Seed.ShopA, Seed.ShopB, 0, "from tms")
            ' Flour is 2 boxes whose 24 small units make a box 12, and tax type 1 adds the tax on
            ' top. Sugar has tax type 0, so its 5 × 3 = 15 net carries no tax.
            transfer.ImportDocDetailList.AddRange({Line(101, 1, 2D, 100D, 24D, 1, 2, "box", 30D), Line(102, 0, 5D, 3D, 5D, 0, 1, "piece")})
            Dim po = Doc(conn, 1, #6/11/2025#, #6/20/2025#, "INV-9", Seed.Warehouse, Seed.Warehouse, 7, "po")
            ' Tax type 2 counts the tax inside the price: 3 × 10 = 30, and 30 / 1.07 = 28.0374
            ' net.
            po.ImportDocDetailList.Add(Line(101, 2, 3D, 10D, 36D, 1, 2, "box"))
            Dim r As String = Nothing, id As Integer, shop As Integer
            ' The import works inside the caller's transaction, so its writes stand or fall with
            ' this transaction, as the rollback test below shows.
            Dim tr = conn.BeginTransaction()
            ' The time goes in as SQL text with its quotes and is stored as InsertDate, while 5
            ' becomes InputBy and UpdateBy. The new ID and shop come back through the ByRef
            ' arguments and also on the document object. The transfer is saved under its source,
            ' shop A.
            Assert.True(m.Ixtebex_ImportDocumentToDB(tr, transfer, 5, "'2025-06-10 10:00:00'", id, shop, r), r)
            Assert.Equal({500000, Seed.ShopA, 500000, Seed.ShopA}, {id, shop, transfer.ResultDocumentID, transfer.ResultDocumentShopID})
            Assert.True(m.Ixtebex_ImportDocumentToDB(tr, po, 5, "'2025-06-10 10:00:00'", id, shop, r), r)
            ' The warehouse's document starts its own ID sequence at 1, while shop A's began at
            ' 500000.
            Assert.Equal({1, Seed.Warehouse}, {id, shop})

            ' A document marked as not insertable is refused and writes nothing.
            Dim refused = Doc(conn, 3, #6/12/2025#, Date.MinValue, "", Seed.ShopA, Seed.ShopB, 0, "")
            refused.ImportDocDetailList.Add(Line(101, 1, 1D, 1D, 12D, 1, 2, "box"))
            ' With CanInsertData cleared, the document is refused and nothing is written. The
            ' output ID and shop are reset to 0, even though the previous call had set them to 1
            ' and the warehouse.
            refused.CanInsertData = False
            Assert.False(m.Ixtebex_ImportDocumentToDB(tr, refused, 5, "'2025-06-10 10:00:00'", id, shop, r))
            Assert.Equal("This document cannot be imported.", r)
            Assert.Equal({0, 0}, {id, shop})
            tr.Commit()

            ' Both headers are stored with status 1, VAT 7 and number 1 of June in their own shop.
            ' NewSend is 1 for the transfer and 0 for the PO. Date.MinValue as the due date
            ' becomes NULL.
            Assert.Equal("500000|2|3|1|2025|6|1|2025-06-10 00:00|NULL|2|3|0|0|0|TMS-1|from tms|1|7|5|2025-06-10 10:00|5;" &
                         "1|1|1|1|2025|6|1|2025-06-11 00:00|2025-06-20 00:00|1|1|7|1|1|INV-9|po|0|7|5|2025-06-10 10:00|5",
                         Table(conn, "SELECT DocumentID, ShopID, DocumentTypeID, DocumentStatus, DocumentYear, DocumentMonth, DocumentNumber, DocumentDate, DueDate, ProductLevelID, ToInvID, VendorID, VendorGroupID, VendorShopID, InvoiceRef, Remark, NewSend, VATPercent, InputBy, InsertDate, UpdateBy FROM Document ORDER BY ShopID DESC"))
            ' Tax at the warehouse's 7%: 200 plus 14; 30 with 1.9626 inside.
            Assert.Equal("500000|2|1|101|1|2|100|100|14|1|2|box|24|200|30;500000|2|2|102|1|5|3|3|0|0|1|piece|5|15|0;1|1|1|101|1|3|10|10|1.9626|2|2|box|36|28.0374|0",
                         Table(conn, "SELECT DocumentID, ShopID, DocDetailID, ProductID, ProductUnit, ProductAmount, ProductPricePerUnit, PricePerUnitBeforeMark, ProductTax, ProductTaxType, UnitID, UnitName, UnitSmallAmount, ProductNetPrice, RequestSmallAmount FROM DocDetail ORDER BY ShopID DESC, DocDetailID"))
        End Using
    End Sub

    ''' <summary>
    ''' Three documents are refused without any header being written. The fourth is accepted but
    ''' then rolled back, together with the counters it touched.
    ''' </summary>
    <Fact>
    Public Sub ACSVDocumentWithoutLinesOrWithAnUnknownMaterialOrDatedBeforeTheStockCountIsRefused()
        Using conn = Seed.Basic()
            ' Shop A counted its stock (daily count, type 24) on 10 June.
            Exec(conn, "INSERT INTO Document (DocumentID, ShopID, DocumentTypeID, DocumentStatus, DocumentDate, ProductLevelID) VALUES (900, 2, 24, 2, '2025-06-10', 2)")
            Dim m = NewModule(conn, 1, Seed.Warehouse)
            Dim r As String = Nothing, id As Integer, shop As Integer
            Dim tr = conn.BeginTransaction()
            Dim empty = Doc(conn, 3, #6/11/2025#, Date.MinValue, "", Seed.ShopA, Seed.ShopB, 0, "")
            Assert.False(m.Ixtebex_ImportDocumentToDB(tr, empty, 5, "NOW()", id, shop, r))
            Assert.Equal("This document has no material to import.", r)
            Dim unknown = Doc(conn, 3, #6/11/2025#, Date.MinValue, "", Seed.ShopA, Seed.ShopB, 0, "")
            unknown.ImportDocDetailList.AddRange({Line(101, 0, 1D, 1D, 12D, 1, 2, "box"), Line(999, 0, 1D, 1D, 1D, 1, 1, "piece")})
            ' A single unknown material refuses the whole document, even though its first line is
            ' valid.
            Assert.False(m.Ixtebex_ImportDocumentToDB(tr, unknown, 5, "NOW()", id, shop, r))
            Assert.Equal("MaterialID = 999 is not found.", r)
            Dim early = Doc(conn, 3, #6/10/2025#, Date.MinValue, "", Seed.ShopA, Seed.ShopB, 0, "")
            early.ImportDocDetailList.Add(Line(101, 0, 1D, 1D, 12D, 1, 2, "box"))
            ' A document dated on the same day as shop A's count is refused. Only the presence of
            ' a message is checked here, not its text.
            Assert.False(m.Ixtebex_ImportDocumentToDB(tr, early, 5, "NOW()", id, shop, r))
            Assert.NotEqual("", r)
            ' Only the seeded count document remains, so none of the refused imports wrote a
            ' header.
            Assert.Equal(1L, Count(conn, "Document"))

            ' The day after the count is fine; the caller rolling back undoes all of it.
            early.DocumentDate = #6/11/2025#
            Assert.True(m.Ixtebex_ImportDocumentToDB(tr, early, 5, "NOW()", id, shop, r), r)
            tr.Rollback()
            ' Document keeps only its seeded row and both counter tables are empty again, so the
            ' ID and number counters are updated inside the caller's transaction.
            Assert.Equal({1L, 0L, 0L, 0L}, {Count(conn, "Document"), Count(conn, "DocDetail"), Count(conn, "MaxDocumentID"), Count(conn, "MaxDocumentNumber")})
        End Using
    End Sub

    ''' <summary>
    ''' Calls the external-program helpers directly with one CDBUtil and one transaction. It covers
    ''' creating a document with and without approval, inserting lines in bulk, approving later, and
    ''' the counters these leave behind.
    ''' </summary>
    <Fact>
    Public Sub AnotherProgramCreatesApprovesAndFillsDocuments()
        Using conn = Seed.Basic()
            Dim db As New CDBUtil()
            Dim tr = conn.BeginTransaction()
            Dim id1, id2 As Integer
            ' An approved direct RO of shop A and a saved one approved afterwards.
            Assert.Equal(500000, InventoryForInterface.CreateAndApproveNewDocument(db, conn, tr, id1, 2, 2, 2, 0, 39, 2, "'2025-06-07'", 0, 0, 0, 0, "it's external", "'2025-06-07 09:00:00'", 5, "'2025-06-07 09:30:00'", 6, 0))
            Assert.Equal(500000, id1)
            ' Each call yields the value text of one line. Joined with ", ", the lines are
            ' inserted by a single call that returns the number of lines, 2.
            Dim lines As String = InventoryForInterface.StringForAddNewDocumentDetail(id1, 2, 1, 101, 2D, 0D, 0D, 10D, 0D, 10D, 1.4D, 1, 1, 2, "box", 24D, 20D, 0D, 0D, 0D, 0D, 1) & ", " &
                                  InventoryForInterface.StringForAddNewDocumentDetail(id1, 2, 2, 102, 1.5D, 0D, 0D, 4D, 0D, 4D, 0D, 0, 1, 1, "piece", 1.5D, 6D, 0D, 0D, 0D, 0D, 1)
            Assert.Equal(2, InventoryForInterface.InsertGroupOfDocumentDetail(db, conn, tr, lines, False))
            ' Created with status argument 1 and "NULL" as the approval time. ApproveDocument then
            ' records approver 7, the 10:00 time and status 2, as seen below.
            InventoryForInterface.CreateAndApproveNewDocument(db, conn, tr, id2, 2, 2, 2, 0, 39, 1, "'2025-06-08'", 0, 0, 0, 0, "second", "'2025-06-08 09:00:00'", 5, "NULL", 0, 0)
            Assert.Equal(500001, id2)
            InventoryForInterface.ApproveDocument(db, conn, tr, id2, 2, "'2025-06-08 10:00:00'", 7)
            tr.Commit()

            Assert.Equal("500000|2|39|2|2025|6|1|2025-06-07 00:00|2|2|it's external|5|2025-06-07 09:00|6|2025-06-07 09:30;" &
                         "500001|2|39|2|2025|6|2|2025-06-08 00:00|2|2|second|5|2025-06-08 09:00|7|2025-06-08 10:00",
                         Table(conn, "SELECT DocumentID, ShopID, DocumentTypeID, DocumentStatus, DocumentYear, DocumentMonth, DocumentNumber, DocumentDate, ProductLevelID, ToInvID, Remark, InputBy, InsertDate, ApproveBy, ApproveDate FROM Document ORDER BY DocumentID"))
            Assert.Equal("1|101|1|2|10|1.4|1|2|box|24|20|1;2|102|1|1.5|4|0|0|1|piece|1.5|6|1",
                         Table(conn, "SELECT DocDetailID, ProductID, ProductUnit, ProductAmount, ProductPricePerUnit, ProductTax, ProductTaxType, UnitID, UnitName, UnitSmallAmount, ProductNetPrice, DefaultInCompare FROM DocDetail ORDER BY DocDetailID"))
            ' The ID counter of shop 2 holds the last ID used, 500001, and the number counter
            ' holds 2 for type 39 in June 2025.
            Assert.Equal("2|0|500001", Table(conn, "SELECT ShopID, IsDocumentOrBatch, MaxDocumentID FROM MaxDocumentID"))
            Assert.Equal("2|39|0|2025|6|2", Table(conn, "SELECT ShopID, DocType, IsDocumentOrBatch, DocumentYear, DocumentMonth, MaxDocumentNumber FROM MaxDocumentNumber"))
        End Using
    End Sub

    <Fact>
    Public Sub DocumentNumbersRunPerMonthAndIDsPerRangeOfTheShop()
        Using conn = Seed.Basic()
            ' Shop A already holds requests numbered up to 7 in June 2025, with IDs 1200 and 500010.
            Exec(conn, "INSERT INTO Document (DocumentID, ShopID, DocumentTypeID, DocumentStatus, DocumentYear, DocumentMonth, DocumentNumber, DocumentDate, ProductLevelID) VALUES " &
                       "(1200, 2, 17, 2, 2025, 6, 7, '2025-06-01', 2), (500010, 2, 17, 2, 2025, 6, 3, '2025-06-02', 2)")
            Dim db As New CDBUtil()
            Dim tr = conn.BeginTransaction()
            Dim y, mo As Integer
            ' Numbering goes on from the month's documents, then from its counter; a new month starts at 1.
            Assert.Equal(8, InventoryForInterface.GetAndUpdateDocumentNumber(db, conn, tr, 2, 17, #6/20/2025#, 0, y, mo))
            Assert.Equal({2025, 6}, {y, mo})
            Assert.Equal(9, InventoryForInterface.GetAndUpdateDocumentNumber(db, conn, tr, 2, 17, #6/21/2025#, 0, y, mo))
            ' July has no documents or counter yet, so numbering restarts at 1.
            Assert.Equal(1, InventoryForInterface.GetAndUpdateDocumentNumber(db, conn, tr, 2, 17, #7/1/2025#, 0, y, mo))
            Assert.Equal({2025, 7}, {y, mo})
            ' A header gets the next number of its date.
            Assert.Equal(1, InventoryForInterface.InsertDocumentHeader(db, conn, tr, 1200, 2, 17, #6/22/2025#, 0, 1))
            Assert.Equal("10", Table(conn, "SELECT DocumentNumber FROM Document WHERE DocumentID = 1200"))

            ' A branch's documents made at the branch (0) take IDs above 500000, those made at the
            ' head office (1) below; a set counter gives the next ID after it.
            Dim id As Integer
            ' A final 0 takes the next ID after the highest in shop A's upper range (500010 + 1).
            ' A final 1 takes the lower range (1200 + 1).
            InventoryForInterface.CreateAndApproveNewDocument(db, conn, tr, id, 2, 2, 2, 0, 17, 1, "'2025-06-23'", 0, 0, 0, 0, "", "NOW()", 1, "NULL", 0, 0)
            Assert.Equal(500011, id)
            InventoryForInterface.CreateAndApproveNewDocument(db, conn, tr, id, 2, 2, 2, 0, 17, 1, "'2025-06-23'", 0, 0, 0, 0, "", "NOW()", 1, "NULL", 0, 1)
            Assert.Equal(1201, id)
            ' Setting shop 2's counter to 2000 makes the next lower-range document 2001, even
            ' though 1201 was the last ID used.
            InventoryForInterface.UpdateNextMaxDocumentIDInMaxDocumentID(db, conn, tr, 2000, 2, 0)
            InventoryForInterface.CreateAndApproveNewDocument(db, conn, tr, id, 2, 2, 2, 0, 17, 1, "'2025-06-23'", 0, 0, 0, 0, "", "NOW()", 1, "NULL", 0, 1)
            Assert.Equal(2001, id)
            ' All three documents continue June's single number sequence after 10, whichever ID
            ' range they fall in.
            Assert.Equal("11,12,13", Table(conn, "SELECT Group_Concat(DocumentNumber ORDER BY DocumentNumber) FROM Document WHERE DocumentID IN (500011, 1201, 2001)"))
            tr.Rollback()
            ' The rollback leaves only the two seeded requests.
            Assert.Equal(2L, Count(conn, "Document"))
        End Using
    End Sub
End Class
