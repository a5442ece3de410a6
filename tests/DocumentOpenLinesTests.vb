''' <summary>
''' J2 (open a document: working document of the staff, type property and form, lines, leave and
''' clear it, new document ID) and J3 (document lines: add, update, delete, line price, unit names).
''' </summary>
Public Class DocumentOpenLinesTests

    ' A saved (status 1) direct RO of shop A, number 5 of March 2024, with lines 3 (2 boxes of
    ' flour at 24) and 5 (7 pieces of sugar at 2).
    Private Shared Sub SeedSavedDirectRO(conn As MySqlConnection)
        ' ProductAmount is in the line's unit and UnitSmallAmount in pieces: 2 boxes make 24, or
        ' 12 per box. Net prices are 2 × 24 = 48 and 7 × 2 = 14, which gives the 62 checked when
        ' the document loads.
        Exec(conn, "INSERT INTO Document (DocumentID, ShopID, DocumentTypeID, DocumentStatus, DocumentYear, DocumentMonth, DocumentNumber, DocumentDate, ProductLevelID, ToInvID, InputBy) VALUES (20,1,39,1,2024,3,5,'2024-03-10',2,2,1);" &
             "INSERT INTO DocDetail (DocDetailID, DocumentID, ShopID, ProductID, ProductUnit, ProductAmount, ProductPricePerUnit, UnitID, UnitName, UnitSmallAmount, ProductNetPrice) VALUES " &
             "(3,20,1,101,1,2,24,2,'box',24,48),(5,20,1,102,1,7,2,1,'piece',7,14)")
    End Sub

    ''' <summary>
    ''' Reads the priced columns of every line in the named table (DocDetail or DocDetailTemp),
    ''' ordered by document and line so tests can compare rows by position. The table name goes into
    ''' the SQL as given.
    ''' </summary>
    Private Shared Function Lines(conn As MySqlConnection, table As String) As DataTable
        Return Rows(conn, "SELECT DocDetailID, ProductID, ProductAmount, UnitID, UnitSmallAmount, ProductPricePerUnit, ProductDiscount, ProductDiscountAmount, ProductTax, ProductTaxType, ProductNetPrice FROM " & table & " ORDER BY DocumentID, DocDetailID")
    End Function

    ' ---------------------------------------------------------------- J2

    <Fact>
    Public Sub TheStaffsWorkingDocumentOpensWithItsLinesAndLeavingItReleasesIt()
        Using conn = Seed.Basic()
            Dim rt As String = ""
            Dim idx As Integer, isNew As Boolean
            Dim d As New Document_Data
            Dim m = NewModule(conn, 1, 1)
            ' An unsaved request keeps its lines in DocDetailTemp, so reopening it later must
            ' report thisDocumentInTemp.
            Assert.True(m.NewRequestDocument(Document_Data.DOCUMENTTYPE_REQUEST, Seed.ShopA, d, rt), rt)
            ' Two boxes of flour are stored as 24 pieces and 5 pieces of sugar as 5, which are the
            ' UnitSmallAmount values checked after reopening.
            Assert.True(m.AddMaterialInDocDetailForTransferRequest(d, Seed.Flour, 2, 2, idx, isNew, rt), rt)
            Assert.True(m.AddMaterialInDocDetailForTransferRequest(d, Seed.Sugar, 5, 1, idx, isNew, rt), rt)

            ' The host starts again and looks for the request the staff left open.
            Dim m2 = NewModule(conn, 1, 1)
            Dim found As Boolean
            Dim opened As New Document_Data
            ' Finding the working document also marks it as held by staff 1 through
            ' CurrentAccessStaff, as the assert further down checks.
            Assert.True(m2.SearchWorkingDocumentForThisStaff(1, Document_Data.DOCUMENTTYPE_REQUEST, found, opened, rt), rt)
            Assert.True(found)
            Assert.Equal(d.DocumentID, opened.DocumentID)
            Assert.True(opened.thisDocumentInTemp)
            Assert.Equal(Seed.ShopA, opened.DocumentInventoryID)
            Assert.Equal({Seed.Flour, Seed.Sugar}, opened.DocDetailList.Select(Function(l) l.MaterialID).ToArray())
            Assert.Equal({24D, 5D}, opened.DocDetailList.Select(Function(l) l.UnitSmallAmount).ToArray())
            Assert.Equal(1, CInt(Scalar(conn, "SELECT CurrentAccessStaff FROM Document")))

            ' Clearing UpdateDate and UpdateBy first shows that the add and exit below write them,
            ' rather than leaving values from the create.
            Exec(conn, "UPDATE Document SET UpdateDate = NULL, UpdateBy = 0")
            Assert.True(m2.AddMaterialInDocDetailForTransferRequest(opened, Seed.Sugar, 1, 1, idx, isNew, rt), rt)
            ' Exiting must release the hold (CurrentAccessStaff 0) and stamp staff 1 and a date as
            ' the last update.
            Assert.True(m2.Document_ExitDocument(opened))
            Dim doc = Rows(conn, "SELECT CurrentAccessStaff, UpdateBy, UpdateDate FROM Document").Rows(0)
            Assert.Equal(0, CInt(doc("CurrentAccessStaff")))
            Assert.Equal(1, CInt(doc("UpdateBy")))
            Assert.False(IsDBNull(doc("UpdateDate")))

            ' No working transfer: True, nothing found, the document marked as none.
            Dim none As New Document_Data
            ' found starts as True so the assert below shows that the search itself sets it to
            ' False.
            found = True
            ' The search returns True even when nothing is found, and sets both DocumentID and
            ' DocumentStatus of the passed document to -1.
            Assert.True(m2.SearchWorkingDocumentForThisStaff(1, Document_Data.DOCUMENTTYPE_TRANSFER, found, none, rt))
            Assert.False(found)
            Assert.Equal(-1, none.DocumentID)
            Assert.Equal(-1, none.DocumentStatus)
        End Using
    End Sub

    <Fact>
    Public Sub LoadingRefusesAMissingOrHeldDocumentAndHandsOverFromThePreviousOne()
        Using conn = Seed.Basic()
            SeedSavedDirectRO(conn)
            Exec(conn, "INSERT INTO Document (DocumentID, ShopID, DocumentTypeID, DocumentStatus, ProductLevelID, CurrentAccessStaff) VALUES (21,1,17,1,3,2), (22,1,17,1,3,1)")
            Dim m = NewModule(conn, 1, 1)
            Dim rt As String = ""
            Dim d As New Document_Data

            ' Document 99 does not exist: loading returns False with the module's fixed message
            ' and leaves DocumentID at -1.
            Assert.False(m.LoadDocumentDetail(99, 1, False, -1, -1, d, rt))
            Assert.Equal("ไม่พบเอกสารดังกล่าว", rt)
            Assert.Equal(-1, d.DocumentID)

            ' Staff 2 holds document 21: staff 1 may not open it, and the hold stays.
            Assert.False(m.LoadDocumentDetail(21, 1, False, -1, -1, d, rt))
            ' The refusal carries a message, and document 21 stays held by staff 2 rather than
            ' passing to staff 1.
            Assert.NotEqual("", rt)
            Assert.Equal(2, CInt(Scalar(conn, "SELECT CurrentAccessStaff FROM Document WHERE DocumentID = 21")))

            ' Opening 20 from 22 takes 20 and lets 22 go.
            Assert.True(m.LoadDocumentDetail(20, 1, False, 22, 1, d, rt), rt)
            ' The number is built from the seeded row: prefix DRO, year 2024 as 24, month 3 as 03,
            ' then number 5 padded to 0005.
            Assert.Equal("DRO2403-0005", d.DocumentNumber)
            ' A saved document loads from DocDetail, not from the temp table.
            Assert.False(d.thisDocumentInTemp)
            Assert.Equal(Document_Data.DocumentFormType.Form_DirectRO, d.DocumentForm)
            Assert.Equal({3, 5}, d.DocDetailList.Select(Function(l) l.DocDetailID).ToArray())
            ' 48 + 14 = 62 from the two seeded lines.
            Assert.Equal(62D, d.DocSummary.NetPrice)
            ' The arguments 22 and 1 name the document and shop open before, which is released
            ' while 20 is taken.
            Assert.Equal(1, CInt(Scalar(conn, "SELECT CurrentAccessStaff FROM Document WHERE DocumentID = 20")))
            Assert.Equal(0, CInt(Scalar(conn, "SELECT CurrentAccessStaff FROM Document WHERE DocumentID = 22")))
        End Using
    End Sub

    <Fact>
    Public Sub LinesShowTheLastOrderAmountInTheirOwnUnitWhenTheTypeAsksForIt()
        Using conn = Seed.Basic()
            SeedSavedDirectRO(conn)
            ' Only the flour row matches both the document's type 39 and its ToInvID 2. The sugar
            ' rows are for inventory 3 or type 17, so sugar gets no last order.
            Exec(conn, "UPDATE DocumentTypeProperty SET DisplayLastOrderAmountInDocDetail = 1 WHERE DocumentTypeID = 39;" &
                 "INSERT INTO MaterialLastOrderAmount (MaterialID, DocumentTypeID, InventoryID, MaterialLastDate, UnitSmallAmount, MaterialNetPrice) VALUES " &
                 "(101,39,2,'2024-03-01',36,90), (102,39,3,'2024-03-01',5,9), (102,17,2,'2024-03-01',5,9)")
            Dim d As New Document_Data
            Dim rt As String = ""
            Assert.True(NewModule(conn, 1, 1).LoadDocumentDetail(20, 1, False, -1, -1, d, rt), rt)
            ' 36 pieces of flour shown in the line's boxes; sugar has a last amount only in
            ' another inventory and another type.
            Assert.Equal(36D, d.DocDetailList(0).LastSmallAmount)
            ' The 36 pieces of the last order are shown in the line's boxes: 36 / 12 per box = 3.
            Assert.Equal(3D, d.DocDetailList(0).LastDisplayAmount)
            Assert.Equal(90D, d.DocDetailList(0).LastOrderNetPrice)
            Assert.Equal(New Date(2024, 3, 1), d.DocDetailList(0).LastOrderDate)
            Assert.Equal(0D, d.DocDetailList(1).LastSmallAmount)
        End Using
    End Sub

    <Fact>
    Public Sub TypeFormAndPropertyComeFromTheirRowOrTheBuiltInFallback()
        Using conn = Seed.Basic()
            ' Type 17 gets every property set, and the row for 46 is deleted so that both lookups
            ' fall back to built-in values.
            Exec(conn, "UPDATE DocumentTypeProperty SET IsUseCompareForm = 1, DefaultPriceType = 3, DisplayLastOrderAmountInDocDetail = 1, CanReceiveAmountUpToPercent = 10 WHERE DocumentTypeID = 17;" &
                 "DELETE FROM DocumentTypeProperty WHERE DocumentTypeID = 46")
            Dim m = NewModule(conn, 1, 1)
            Dim p = m.GetDocumentTypePropertyData(17)
            Assert.Equal(17, p.DocumentTypeID)
            Assert.True(p.IsUseCompareForm)
            Assert.Equal(3, p.UseDefaultPriceType)
            Assert.True(p.DisplayLastOrderAmount)
            Assert.Equal(10D, p.CanReceiveAmountUpToPercent)
            ' With no row for type 46, the default price type falls back to the material's default
            ' price.
            Assert.Equal(DocumentTypeProperty_Data.DEFAULTPRICE_MATERIALDEFAULTPRICE, m.GetDocumentTypePropertyData(46).UseDefaultPriceType)

            ' Only type 17 has the compare form switched on; type 3 keeps its seeded row and type
            ' 46 has no row.
            Assert.True(m.Document_IsUseCompareForm(17))
            Assert.False(m.Document_IsUseCompareForm(3))
            Assert.False(m.Document_IsUseCompareForm(46))
            ' Each form below comes from the type ID: 17 request, 3 transfer, 56 RO from PO, 39
            ' direct RO.
            Assert.Equal(Document_Data.DocumentFormType.Form_Request, m.Document_GetDocumentTypeForm(17))
            Assert.Equal(Document_Data.DocumentFormType.Form_Transfer, m.Document_GetDocumentTypeForm(3))
            Assert.Equal(Document_Data.DocumentFormType.Form_ROPO, m.Document_GetDocumentTypeForm(56))
            Assert.Equal(Document_Data.DocumentFormType.Form_DirectRO, m.Document_GetDocumentTypeForm(39))
            ' No row for 46: the built-in form of the type; an unknown type has none.
            Assert.Equal(Document_Data.DocumentFormType.Form_TransferWithCost, m.Document_GetDocumentTypeForm(46))
            Assert.Equal(Document_Data.DocumentFormType.UnknownForm, m.Document_GetDocumentTypeForm(999))
        End Using
    End Sub

    <Fact>
    Public Sub ClearingRemovesOnlyADocumentThatWasNeverSaved()
        Using conn = Seed.Basic()
            SeedSavedDirectRO(conn)
            Dim m = NewModule(conn, 1, 1)
            Dim rt As String = ""
            Dim idx As Integer, isNew As Boolean
            Dim d As New Document_Data
            Assert.True(m.NewRequestDocument(Document_Data.DOCUMENTTYPE_REQUEST, Seed.ShopA, d, rt), rt)
            Assert.True(m.AddMaterialInDocDetailForTransferRequest(d, Seed.Flour, 2, 2, idx, isNew, rt), rt)
            ' Clearing an unsaved request deletes its Document row and all its temp lines.
            Assert.True(m.Document_ClearTempDocumentFromDatabase(d))
            Assert.Equal(0L, CLng(Scalar(conn, "SELECT COUNT(*) FROM Document WHERE DocumentID = " & d.DocumentID)))
            Assert.Equal(0L, CLng(Scalar(conn, "SELECT COUNT(*) FROM DocDetailTemp")))

            Dim saved As New Document_Data
            Assert.True(m.LoadDocumentDetail(20, 1, False, -1, -1, saved, rt), rt)
            ' Clearing a saved document still returns True, but must leave its Document row and
            ' both DocDetail lines in place.
            Assert.True(m.Document_ClearTempDocumentFromDatabase(saved))
            Assert.Equal(1L, CLng(Scalar(conn, "SELECT COUNT(*) FROM Document WHERE DocumentID = 20")))
            Assert.Equal(2L, CLng(Scalar(conn, "SELECT COUNT(*) FROM DocDetail")))
        End Using
    End Sub

    <Fact>
    Public Sub NewDocumentIDsCountOnPerShop()
        Using conn = Seed.Basic()
            SeedSavedDirectRO(conn)
            Dim dbUtil As New POSMySQL.POSControl.CDBUtil()
            Dim id1, id2, id3 As Integer
            Dim rt As String = ""
            ' With document 20 seeded, shop 1 must hand out 21 and then 22, and record 22 in
            ' MaxDocumentID (IsDocumentOrBatch 0). Shop B must start at 500000. The result text
            ' must stay empty on success.
            Assert.True(Global.POSInventoryJALLABEXModule.POSInventoryJALLABEXModule.GetNewDocumentID(dbUtil, conn, 1, id1, rt), rt)
            Assert.True(Global.POSInventoryJALLABEXModule.POSInventoryJALLABEXModule.GetNewDocumentID(dbUtil, conn, 1, id2, rt), rt)
            Assert.True(Global.POSInventoryJALLABEXModule.POSInventoryJALLABEXModule.GetNewDocumentID(dbUtil, conn, Seed.ShopB, id3, rt), rt)
            Assert.Equal(21, id1)
            Assert.Equal(22, id2)
            Assert.Equal(500000, id3)
            Assert.Equal(22, CInt(Scalar(conn, "SELECT MaxDocumentID FROM MaxDocumentID WHERE ShopID = 1 AND IsDocumentOrBatch = 0")))
            Assert.Equal("", rt)
        End Using
    End Sub

    ' ---------------------------------------------------------------- J3

    <Fact>
    Public Sub AddingMaterialsMergesTheSameUnitAndRefusesAnUnknownMaterialOrUnit()
        Using conn = Seed.Basic()
            Dim m = NewModule(conn, 1, 1)
            Dim rt As String = ""
            Dim idx As Integer, isNew As Boolean
            Dim d As New Document_Data
            Assert.True(m.NewRequestDocument(Document_Data.DOCUMENTTYPE_REQUEST, Seed.ShopA, d, rt), rt)
            ' Sugar goes on as a second line: idx 1 and isNew True.
            Assert.True(m.AddMaterialInDocDetailForTransferRequest(d, Seed.Flour, 2, 2, idx, isNew, rt), rt)
            Assert.True(m.AddMaterialInDocDetailForTransferRequest(d, Seed.Sugar, 5, 1, idx, isNew, rt), rt)
            Assert.Equal(1, idx)
            Assert.True(isNew)
            ' Flour in boxes again joins the first line; flour in pieces is a line of its own.
            Assert.True(m.AddMaterialInDocDetailForTransferRequest(d, Seed.Flour, 1, 2, idx, isNew, rt), rt)
            Assert.Equal(0, idx)
            Assert.False(isNew)
            ' Flour in pieces (unit 1) does not merge with the box line, so the document has three
            ' lines.
            Assert.True(m.AddDocDetailForTransferRequest(d, Seed.Flour, 4, 1, rt), rt)
            Assert.Equal(3, d.DocDetailList.Count)

            ' Unknown material 999 and sugar in unit 7 are both refused, with a message for the
            ' first; the list must still hold three lines.
            Assert.False(m.AddMaterialInDocDetailForTransferRequest(d, 999, 1, 1, idx, isNew, rt))
            Assert.NotEqual("", rt)
            Assert.False(m.AddDocDetailForTransferRequest(d, Seed.Sugar, 1, 7, rt))
            Assert.Equal(3, d.DocDetailList.Count)

            ' Temp lines are numbered 1, 2, 3 in the order they were added. Amounts are 3 boxes, 5
            ' pieces and 4 pieces, which are 36, 5 and 4 pieces.
            Dim t = Lines(conn, "DocDetailTemp")
            Assert.Equal(3, t.Rows.Count)
            Assert.Equal({1, 2, 3}, t.Rows.Cast(Of DataRow).Select(Function(r) CInt(r("DocDetailID"))).ToArray())
            Assert.Equal({3D, 5D, 4D}, t.Rows.Cast(Of DataRow).Select(Function(r) CDec(r("ProductAmount"))).ToArray())
            Assert.Equal({36D, 5D, 4D}, t.Rows.Cast(Of DataRow).Select(Function(r) CDec(r("UnitSmallAmount"))).ToArray())
        End Using
    End Sub

    <Fact>
    Public Sub RODocumentLinesArePricedWithDiscountsAndTheVATOfTheDocumentsInventory()
        Using conn = Seed.Basic()
            ' Company 1 has VAT 7 and company 2 has VAT 10; the asserts below expect shop A's 10
            ' to apply.
            Exec(conn, "INSERT INTO CompanyProfile (CompanyID, CompanyName, CompanyVAT) VALUES (1,'Head',7), (2,'Shop A',10)")
            Dim m = NewModule(conn, 1, 1)
            Dim rt As String = ""
            Dim idx As Integer, isNew As Boolean
            Dim d As New Document_Data
            Assert.True(m.NewPODirectRODocument(Document_Data.DOCUMENTTYPE_DIRECTRO, Seed.ShopA, d, rt), rt)
            ' 4 at 10 VAT excluded, then 6 more at 15 less 5: 10 at the weighted 13, a flat
            ' discount of 5, and the line keeps its VAT type.
            Assert.True(m.AddMaterialInDocDetailForRODocument(d, Seed.Flour, 4, 1, 10, 0, 0, 1, idx, isNew, rt), rt)
            ' The second add merges into the flour line. The price is weighted: (4 × 10 + 6 × 15)
            ' / 10 = 13. The discount of 5 applies, and the VAT type stays 1 from the first add
            ' even though this call passes 0.
            Assert.True(m.AddMaterialInDocDetailForRODocument(d, Seed.Flour, 6, 1, 15, 5, 0, 0, idx, isNew, rt), rt)
            Assert.False(isNew)
            ' 10 boxes at 20 less 10% and 5, VAT included at shop A's 10%.
            Assert.True(m.AddDocDetailForRODocument(d, Seed.Sugar, 10, 2, 20, 5, 10, 2, rt), rt)

            ' Flour: 10 × 13 = 130, less 5 = 125, plus VAT at 10% of 12.5. Sugar: 10 × 20 = 200,
            ' less 10% (20) and 5 = 175 with VAT included, giving 175 / 1.1 = 159.0909 and VAT
            ' 15.9091. Totals: 330 subtotal, 30 discount, 125 + 12.5 + 175 = 312.5 grand total.
            Dim flour = d.DocDetailList(0), sugar = d.DocDetailList(1)
            Assert.Equal(13D, flour.PricePerUnit)
            Assert.Equal(130D, flour.MaterialTotalPriceBeforeDiscount)
            Assert.Equal(5D, flour.MaterialDiscount)
            Assert.Equal(1, flour.MaterialVATType)
            Assert.Equal(12.5D, flour.MaterialVAT)
            Assert.Equal(125D, flour.MaterialNetPrice)
            Assert.Equal(25D, sugar.MaterialDiscount)
            Assert.Equal(15.9091D, Math.Round(sugar.MaterialVAT, 4))
            Assert.Equal(159.0909D, Math.Round(sugar.MaterialNetPrice, 4))
            Assert.Equal(330D, d.DocSummary.SubTotal)
            Assert.Equal(30D, d.DocSummary.Discount)
            Assert.Equal(312.5D, d.DocSummary.GrandTotal)

            Dim t = Lines(conn, "DocDetailTemp")
            Assert.Equal(13D, CDec(t.Rows(0)("ProductPricePerUnit")))
            Assert.Equal(5D, CDec(t.Rows(0)("ProductDiscountAmount")))
            Assert.Equal(12.5D, CDec(t.Rows(0)("ProductTax")))
            ' Ten boxes of sugar at 12 per box are stored as 120 pieces.
            Assert.Equal(120D, CDec(t.Rows(1)("UnitSmallAmount")))
            Assert.Equal(10D, CDec(t.Rows(1)("ProductDiscount")))
            Assert.Equal(2, CInt(t.Rows(1)("ProductTaxType")))
            Assert.Equal(15.9091D, CDec(t.Rows(1)("ProductTax")))
            Assert.Equal(159.0909D, CDec(t.Rows(1)("ProductNetPrice")))
        End Using
    End Sub

    <Fact>
    Public Sub UpdateAndDeleteRewriteTheLinesOfASavedDocument()
        Using conn = Seed.Basic()
            SeedSavedDirectRO(conn)
            Dim m = NewModule(conn, 1, 1)
            Dim rt As String = ""
            Dim d As New Document_Data
            Assert.True(m.LoadDocumentDetail(20, 1, False, -1, -1, d, rt), rt)

            ' Line index 0 (DocDetailID 3) becomes 5 pieces of flour at 3, so its net price is 15.
            Assert.True(m.UpdateDocDetailForRODocument(d, 0, Seed.Flour, 5, 1, 3, 0, 0, 0, rt), rt)
            ' An empty ID list deletes nothing and still returns True.
            Assert.True(m.DeleteDocDetail(New Integer() {}, d, rt))
            ' ID 5 is removed; ID 8 matches no line and the call still returns True.
            Assert.True(m.DeleteDocDetail({5, 8}, d, rt), rt)
            ' One box of sugar at 30 is added. Its ID is 6, one past the highest loaded ID 5, and
            ' it holds 12 pieces. The subtotal becomes 15 + 30 = 45.
            Assert.True(m.AddDocDetailForRODocument(d, Seed.Sugar, 1, 2, 30, 0, 0, 0, rt), rt)

            ' The updated line keeps its ID, the new one follows the highest ID loaded.
            Assert.Equal({3, 6}, d.DocDetailList.Select(Function(l) l.DocDetailID).ToArray())
            Assert.Equal(45D, d.DocSummary.SubTotal)
            Dim t = Lines(conn, "DocDetail")
            Assert.Equal({3, 6}, t.Rows.Cast(Of DataRow).Select(Function(r) CInt(r("DocDetailID"))).ToArray())
            Assert.Equal(5D, CDec(t.Rows(0)("ProductAmount")))
            Assert.Equal(1, CInt(t.Rows(0)("UnitID")))
            Assert.Equal(15D, CDec(t.Rows(0)("ProductNetPrice")))
            Assert.Equal(12D, CDec(t.Rows(1)("UnitSmallAmount")))
            ' A saved document writes its lines straight to DocDetail, leaving DocDetailTemp
            ' empty.
            Assert.Equal(0L, CLng(Scalar(conn, "SELECT COUNT(*) FROM DocDetailTemp")))
        End Using
    End Sub

    <Fact>
    Public Sub TransferWithCostMarksUpThePriceAndRoundsTheGrandTotal()
        Using conn = Seed.Basic()
            ' Grand totals rounded half away from zero (POSTypeClass.RoundType.RoundNormal).
            Exec(conn, "INSERT INTO ProgramPropertyValue (ProgramTypeID, PropertyID, KeyID, PropertyValue) VALUES (3,102,1,1)")
            Dim m = NewModule(conn, 1, 1)
            Dim rt As String = ""
            Dim idx As Integer, isNew As Boolean
            Dim d As New Document_Data
            Assert.True(m.NewTransferDocument(Document_Data.DOCUMENTTYPE_TRANSFERWITHCOST, Seed.Warehouse, d, rt), rt)
            ' Two boxes of flour at 80 with a markup of 25 give 80 × 1.25 = 100 per box, or 200.
            Assert.True(m.AddMaterialInDocDetailForTransferWithCost(d, Seed.Flour, 2, 2, 80, 25, 0, 0, 0, idx, isNew, rt), rt)
            ' Three pieces of sugar at 10.5 give 31.5, so the net is 231.5 and the grand total
            ' rounds up to 232.
            Assert.True(m.AddDocDetailForTransferWithCost(d, Seed.Sugar, 3, 1, 10.5D, 0, 0, 0, 0, rt), rt)
            Assert.Equal(100D, d.DocDetailList(0).PricePerUnit)
            Assert.Equal(80D, d.DocDetailList(0).PricePerUnitBeforeMark)
            Assert.Equal(231.5D, d.DocSummary.NetPrice)
            Assert.Equal(232D, d.DocSummary.GrandTotal)

            Assert.True(m.UpdateDocDetailForTransferWithCost(d, 0, Seed.Flour, 1, 2, 40, 50, 0, 0, 0, rt), rt)
            Dim t = Rows(conn, "SELECT PricePerUnitBeforeMark, MarkUp, ProductPricePerUnit, ProductNetPrice FROM DocDetailTemp WHERE DocDetailID = 1").Rows(0)
            Assert.Equal(40D, CDec(t("PricePerUnitBeforeMark")))
            Assert.Equal(50D, CDec(t("MarkUp")))
            Assert.Equal(60D, CDec(t("ProductPricePerUnit")))
            Assert.Equal(60D, CDec(t("ProductNetPrice")))
        End Using
    End Sub

    <Fact>
    Public Sub LineTotalCapsTheDiscountAndTakesOutVATAtTheShopRate()
        Using conn = Seed.Basic()
            Exec(conn, "INSERT INTO CompanyProfile (CompanyID, CompanyName, CompanyVAT) VALUES (1,'Head',10)")
            Dim m = NewModule(conn, 1, 1)
            ' Three at 50 is 150. With the percent flag True, 10% off gives 135, and 150% is
            ' capped at 0. With the flag False, a flat 20 off gives 130, and 200 off is capped at
            ' 0. At VAT type 1, 110 stays 110; at type 2, shop VAT is taken out: 110 / 1.1 = 100.
            Assert.Equal(135D, m.CalculateMaterialTotalPrice(3, 50, 10, True, 0))
            Assert.Equal(0D, m.CalculateMaterialTotalPrice(3, 50, 150, True, 0))
            Assert.Equal(130D, m.CalculateMaterialTotalPrice(3, 50, 20, False, 0))
            Assert.Equal(0D, m.CalculateMaterialTotalPrice(3, 50, 200, False, 0))
            Assert.Equal(110D, m.CalculateMaterialTotalPrice(1, 110, 0, False, 1))
            Assert.Equal(100D, m.CalculateMaterialTotalPrice(1, 110, 0, False, 2))
        End Using
    End Sub

    <Fact>
    Public Sub UnitListsFollowTheLinesOfTheDocumentAndTheUnitSettings()
        Using conn = Seed.Basic()
            SeedSavedDirectRO(conn)
            ' Group 1 settings: for type 0, flour defaults to unit 2; for type 17, sugar uses unit
            ' 1.
            Exec(conn, "INSERT INTO MaterialDocumentTypeUnitSetting (SettingGroupID, DocumentTypeID, MaterialID, SelectUnitLargeID, UnitSmallID, IsDefault) VALUES (1,0,101,2,1,1), (1,17,102,1,1,1)")
            Dim m = NewModule(conn, 1, 1)
            ' Flour's box detail: small unit 1, large unit 2 named box, 12 pieces each. Unit 9 is
            ' unknown and gives UnitLargeID -1.
            Dim box = m.GetMaterialUnitNameDetail(Seed.Flour, 2)
            Assert.Equal({1, 2}, {box.UnitSmallID, box.UnitLargeID})
            Assert.Equal("box", box.UnitLargeName)
            Assert.Equal(12D, box.UnitSmallRatio)
            Assert.Equal(-1, m.GetMaterialUnitNameDetail(Seed.Flour, 9).UnitLargeID)

            ' Flour is on line 3 in boxes: a new flour line may only take pieces, line 3 itself both.
            Dim d As New Document_Data
            Dim rt As String = ""
            Assert.True(m.LoadDocumentDetail(20, 1, False, -1, -1, d, rt), rt)
            Assert.Equal({1}, m.GetMaterialUnitNameForAddUpdateDocDetail(d, -1, Seed.Flour, True, Seed.ShopA).Select(Function(u) u.UnitLargeID).ToArray())
            Assert.Equal({1, 2}, m.GetMaterialUnitNameForAddUpdateDocDetail(d, 3, Seed.Flour, True, Seed.ShopA).Select(Function(u) u.UnitLargeID).OrderBy(Function(x) x).ToArray())
            Assert.Equal(2, m.GetMaterialUnitNameForAddUpdateDocDetail(d, -1, Seed.Flour, False, Seed.ShopA).Count)

            ' Stock counts share the setting of type 0, a request has its own, a transfer none.
            Dim units = Function(docType As Integer) String.Join(" ", m.GetMaterialDisplayUnitDataTable("101, 102", Document_Data.DocumentFormType.UnknownForm, docType, False, False).Rows.Cast(Of DataRow).Select(Function(r) r("MaterialID") & "/" & r("UnitLargeID")).OrderBy(Function(x) x))
            ' Daily stock restricts flour to its type 0 unit and leaves sugar with both; the
            ' request restricts sugar to unit 1. The transfer has no setting, so it lists all four
            ' pairs.
            Assert.Equal("101/2 102/1 102/2", units(Document_Data.DOCUMENTTYPE_DAILYSTOCK))
            Assert.Equal("101/1 101/2 102/1", units(Document_Data.DOCUMENTTYPE_REQUEST))
            Assert.Equal("101/1 101/2 102/1 102/2", units(Document_Data.DOCUMENTTYPE_TRANSFER))
        End Using
    End Sub

    <Fact>
    Public Sub EachUnitTakesTheCostOfItsOwnUnitInTheInventoryOfItsForm()
        Using conn = Seed.Basic()
            SeedSavedDirectRO(conn)
            ' Shop A's March costs: flour 10 a piece and 96 a box.
            Exec(conn, "UPDATE DocumentTypeProperty SET DefaultPriceType = 2 WHERE DocumentTypeID = 39;" &
                 "INSERT INTO MaterialCostGroup VALUES (1, '2024-03-01', '2024-03-31'); INSERT INTO MaterialCostGroupLinkInventory VALUES (1, 2);" &
                 "INSERT INTO MaterialCostTable VALUES (1, 101, 1, 10, 1, 1), (1, 101, 2, 96, 1, 12)")
            Dim m = NewModule(conn, 1, 1)
            Dim d As New Document_Data
            Dim rt As String = ""
            Assert.True(m.LoadDocumentDetail(20, 1, False, -1, -1, d, rt), rt)
            ' Default prices of flour's units, ordered by unit ID (piece, then box), for the given
            ' inventory.
            Dim prices = Function(invID As Integer) m.GetMaterialUnitNameForAddUpdateDocDetail(d, -1, Seed.Flour, False, invID).OrderBy(Function(u) u.UnitLargeID).Select(Function(u) u.DefaultPrice).ToArray()
            ' The document dated 2024-03-10 falls in cost group 1 (March), which is linked to
            ' inventory 2, the document's ToInvID. This gives 10 a piece and 96 a box.
            Assert.Equal({10D, 96D}, prices(Seed.ShopA))
            ' A line added to incoming stock is priced for the receiving inventory, here shop A.
            d.DocumentForm = Document_Data.DocumentFormType.AddDocDetailIn
            ' Under the AddDocDetailIn form, passing shop B must still give the same costs as the
            ' receiving inventory.
            Assert.Equal({10D, 96D}, prices(Seed.ShopB))
        End Using
    End Sub
End Class
