''' <summary>
''' J28: prefinish documents (type 12) with their reduce-material (13), order-amount (26) and add
''' (27) documents, the standard materials of prefinish materials, the report by material and
''' the standard PAR settings.
''' </summary>
Public Class PrefinishTests
    ''' <summary>
    ''' These IDs match the two prefinish materials inserted by SeedPrefinish; flour and sugar are
    ''' 101 and 102.
    ''' </summary>
    Private Const Dough As Integer = 201
    Private Const Syrup As Integer = 202
    ''' <summary>
    ''' Every test dates its documents on Day, which falls after the seeded receipt.
    ''' </summary>
    Private Shared ReadOnly Day As New Date(2026, 6, 10)

    ''' <summary>
    ''' Dough (2 flour + 1 sugar a piece) and syrup (3 sugar a piece) are prefinish materials of
    ''' group 1 / dept 1 with the raw ones; a receipt of 2026-06-05 brought 100 flour at 2 and 50
    ''' sugar at 1 into the warehouse. The prefinish type checks stock on approval and the
    ''' reduce documents (13) take the average cost (property 118).
    ''' </summary>
    Private Shared Function SeedPrefinish() As MySqlConnection
        Dim conn = Seed.Basic()
        Exec(conn, "INSERT INTO Materials (MaterialID, MaterialCode, MaterialName, MaterialTypeID, UnitSmallID) VALUES (201,'P001','Dough',2,1),(202,'P002','Syrup',2,1);" &
             "INSERT INTO MaterialComponent (MaterialID, SelMaterialID, MaterialAmount, PrefinishLargeAmount, PrefinishUnitLargeID) VALUES (201,101,2,1,1),(201,102,1,1,1),(202,102,3,1,1);" &
             "INSERT INTO MaterialGroup (MaterialGroupID, MaterialGroupCode, MaterialGroupName) VALUES (1,'G1','Group');" &
             "INSERT INTO MaterialDept (MaterialDeptID, MaterialGroupID, MaterialDeptCode, MaterialDeptName) VALUES (1,1,'D1','Dept');" &
             "UPDATE Materials SET MaterialDeptID = 1;" &
             "INSERT INTO Document (DocumentID, ShopID, DocumentTypeID, DocumentStatus, ProductLevelID, FromInvID, ToInvID, DocumentDate) VALUES (1,1,2,2,1,1,1,'2026-06-05');" &
             "INSERT INTO DocDetail (DocDetailID, DocumentID, ShopID, ProductID, ProductAmount, UnitID, UnitSmallAmount, ProductNetPrice) VALUES (1,1,1,101,100,1,100,200),(2,1,1,102,50,1,50,50);" &
             "INSERT INTO ProgramPropertyValue (ProgramTypeID, PropertyID, KeyID, PropertyValue, PropertyTextValue) VALUES (3,118,1,0,'13');" &
             "UPDATE DocumentTypeProperty SET CheckStockWhenApprovePrefinish = 1 WHERE DocumentTypeID = 12")
        Return conn
    End Function

    ''' <summary>A new prefinish document of the warehouse with dough and syrup, saved.</summary>
    Private Shared Function NewSaved(m As Global.POSInventoryJALLABEXModule.POSInventoryJALLABEXModule, doughAmount As Decimal, syrupAmount As Decimal, Optional toInvID As Integer = 0) As PrefinishDocument_Data
        ' The optional toInvID is passed to the save overload that takes a target inventory; test
        ' 5 uses it to give ToInvID 2.
        Dim p As PrefinishDocument_Data = Nothing
        Dim rt As String = ""
        Assert.True(m.PrefinishDocument_NewDocument(Seed.Warehouse, Day, -1, -1, p, rt), rt)
        Assert.True(m.PrefinishDocument_AddDocDetail(p, Dough, doughAmount, 1, rt), rt)
        Assert.True(m.PrefinishDocument_AddDocDetail(p, Syrup, syrupAmount, 1, rt), rt)
        Assert.True(m.PrefinishDocument_SaveDocumentDataIntoDB(p, Seed.Warehouse, toInvID, Day, Day, "note", "", rt), rt)
        Return p
    End Function

    Private Shared Function F(v As Object) As String
        If IsDBNull(v) Then Return ""
        If TypeOf v Is Decimal Then Return CDec(v).ToString("0.##")
        If TypeOf v Is Date Then Return CDate(v).ToString("MM-dd")
        Return CStr(v)
    End Function

    ''' <summary>The rows of a query, each as its values joined by ":".</summary>
    Private Shared Function Text(conn As MySqlConnection, sql As String) As String()
        Return Rows(conn, sql).Rows.Cast(Of DataRow).Select(Function(r) String.Join(":", r.ItemArray.Select(AddressOf F))).ToArray()
    End Function

    ''' <summary>Type:status:reference of every document after the receipt.</summary>
    Private Shared Function Docs(conn As MySqlConnection) As String()
        ' Rows come out as type:status:DocumentIDRef in creation order; companion documents carry
        ' the prefinish document's ID as their reference.
        Return Text(conn, "SELECT DocumentTypeID, DocumentStatus, DocumentIDRef FROM Document WHERE DocumentID > 1 ORDER BY DocumentID")
    End Function

    ''' <summary>Material:amount:price per unit:net price of the lines of the document of a type.</summary>
    Private Shared Function Lines(conn As MySqlConnection, docType As Integer) As String()
        ' All documents of the given type are pooled, ordered by document and then material, so
        ' two saved prefinish documents would interleave here.
        Return Text(conn, "SELECT dd.ProductID, dd.ProductAmount, dd.ProductPricePerUnit, dd.ProductNetPrice FROM DocDetail dd, Document d WHERE d.DocumentID = dd.DocumentID AND d.ShopID = dd.ShopID AND d.DocumentTypeID = " & docType & " ORDER BY d.DocumentID, dd.ProductID")
    End Function

    <Fact>
    Public Sub ApprovalReducesTheRecipeAndAddsThePrefinishMaterialsAtTheirCost()
        Using conn = SeedPrefinish()
            Dim m = NewModule(conn, 1, Seed.Warehouse)
            Dim rt As String = ""
            Dim p As PrefinishDocument_Data = Nothing
            Assert.True(m.PrefinishDocument_NewDocument(Seed.Warehouse, Day, -1, -1, p, rt), rt)
            ' Flour is no prefinish material: refused, no line.
            Assert.False(m.PrefinishDocument_AddDocDetail(p, Seed.Flour, 5D, 1, rt))
            Assert.Contains("Flour", rt)
            Assert.Empty(p.PrefinishDocument.DocDetailList)
            Assert.True(m.PrefinishDocument_AddDocDetail(p, Dough, 10D, 1, rt), rt)
            Assert.True(m.PrefinishDocument_AddDocDetail(p, Syrup, 5D, 1, rt), rt)
            ' This save overload takes no target inventory.
            Assert.True(m.PrefinishDocument_SaveDocumentDataIntoDB(p, Seed.Warehouse, Day, "note", "", rt), rt)
            Dim lacking As List(Of MaterialTransferAndCurrentAmount_Data) = Nothing
            ' The stock is enough: 10 dough and 5 syrup need 20 flour and 10 + 15 = 25 sugar,
            ' against 100 and 50 in stock.
            Assert.True(m.PrefinishDocument_CheckMaterialInStockEnoughForReduceMaterialForCreatePrefinishDocument(p, lacking))
            Assert.Empty(lacking)

            ' Approval writes a reduce document (13) and an add document (27), both referring to
            ' the prefinish ID, and puts all three at status 2.
            Assert.True(m.PrefinishDocument_ApproveDocumentData(p, Day, 1, rt), rt)
            Dim prefinishID As String = CStr(p.PrefinishDocument.DocumentID)
            Assert.Equal({"12:2:0", "13:2:" & prefinishID, "27:2:" & prefinishID}, Docs(conn))
            ' 20 flour at 2 and 10 + 15 sugar at 1; dough costs (40 + 10) / 10, syrup 15 / 5.
            Assert.Equal({"101:20:2:40", "102:25:1:25"}, Lines(conn, 13))
            ' The add document's net price per material is the cost of what was reduced for it;
            ' its price per unit is that cost divided by the amount.
            Assert.Equal({"201:10:5:50", "202:5:3:15"}, Lines(conn, 27))
            Assert.Equal(2, p.PrefinishDocument.DocumentStatus)
            Assert.Equal(2, p.ReduceMaterialForPrefinishDocument.DocumentStatus)

            ' Approving it again is refused and writes nothing.
            Assert.False(m.PrefinishDocument_ApproveDocumentData(p, Day, 1, rt))
            Assert.NotEqual("", rt)
            ' Still three documents, so the refused second approval added no reduce or add
            ' document.
            Assert.Equal(3, Docs(conn).Length)
        End Using
    End Sub

    <Fact>
    Public Sub OrderAmountDocumentKeepsTheLinesOfThePrefinishDocumentFromTemplateToLoad()
        Using conn = SeedPrefinish()
            ' Order-amount documents are switched on for type 12. The template lists syrup before
            ' dough through TemplateDetailOrdering, and the new document keeps that order rather
            ' than sorting by material ID.
            Exec(conn, "UPDATE DocumentTypeProperty SET HasOrderAmountDocumentForPrefinish = 1 WHERE DocumentTypeID = 12;" &
                 "INSERT INTO DocumentTemplate (TemplateID, TemplateShopID, DocumentTypeID, TemplateCode, TemplateName, TemplateStatus, FromDate, ToDate) VALUES (1,1,12,'T1','Tpl',1,'2000-01-01','9999-01-01');" &
                 "INSERT INTO DocumentTemplateDetail (TemplateDetailID, TemplateID, TemplateShopID, TemplateDetailOrdering, ProductID, ProductAmount, UnitName, UnitID, UnitSmallID, UnitSmallAmount) VALUES (1,1,1,1,202,4,'piece',1,1,4),(2,1,1,2,201,6,'piece',1,1,6)")
            Dim m = NewModule(conn, 1, Seed.Warehouse)
            Dim rt As String = ""
            Dim p As PrefinishDocument_Data = Nothing
            Assert.True(m.PrefinishDocument_NewDocumentFromTemplate(Seed.Warehouse, Day, -1, -1, 1, 1, p, rt), rt)
            Assert.True(p.HasOrderAmountPrefinishDocument)
            ' Lists the lines in document order as material:amount, with the amount formatted by
            ' F.
            Dim amounts = Function(d As Document_Data) String.Join(",", d.DocDetailList.Select(Function(l) l.MaterialID & ":" & F(l.Amount)))
            Assert.Equal("202:4,201:6", amounts(p.PrefinishDocument))
            ' The order-amount document starts as a copy of the template lines.
            Assert.Equal("202:4,201:6", amounts(p.OrderAmountForPrefinishDocument))

            ' 8 dough ordered, 7 made; 2 more syrup ordered, 1 more made into the syrup line.
            Assert.True(m.PrefinishDocument_AddDocDetail(p, Dough, 8D, 7D, 1, rt), rt)
            Dim idx As Integer, isNew As Boolean = True
            ' AddMaterialInDocDetail merges instead: it reports isNew False and adds to the syrup
            ' line, giving 4 + 1 = 5 made and 4 + 2 = 6 ordered.
            Assert.True(m.PrefinishDocument_AddMaterialInDocDetail(p, Syrup, 2D, 1D, 1, idx, isNew, rt), rt)
            Assert.False(isNew)
            Assert.True(m.PrefinishDocument_UpdateDocDetail(p, 1, Dough, 3D, 2D, 1, rt), rt)
            Assert.False(m.PrefinishDocument_UpdateDocDetail(p, 1, Seed.Sugar, 9D, 9D, 1, rt))
            Assert.Equal("202:5,201:2,201:7", amounts(p.PrefinishDocument))
            Assert.Equal("202:6,201:3,201:8", amounts(p.OrderAmountForPrefinishDocument))
            ' Deleting by DocDetailID removes the line from both the prefinish and the
            ' order-amount documents.
            Assert.True(m.PrefinishDocument_DeleteDocDetail({p.PrefinishDocument.DocDetailList(1).DocDetailID}, p, rt), rt)
            Assert.Equal("202:5,201:7", amounts(p.PrefinishDocument))
            Assert.Equal("202:6,201:8", amounts(p.OrderAmountForPrefinishDocument))

            Assert.True(m.PrefinishDocument_SaveDocumentDataIntoDB(p, Seed.Warehouse, Day, "note", "", rt), rt)
            Dim prefinishID As Integer = p.PrefinishDocument.DocumentID
            ' Saving writes the prefinish (12) and its order-amount document (26), both at status
            ' 1; no reduce document exists yet.
            Assert.Equal({"12:1:0", "26:1:" & prefinishID}, Docs(conn))
            ' Lines sorts by material, so the saved lines appear in ID order with no prices yet.
            Assert.Equal({"201:7:0:0", "202:5:0:0"}, Lines(conn, 12))
            Assert.Equal({"201:8:0:0", "202:6:0:0"}, Lines(conn, 26))

            ' The host opens it again: both documents come back; a receipt is no prefinish document.
            Dim m2 = NewModule(conn, 1, Seed.Warehouse)
            Dim loaded As PrefinishDocument_Data = Nothing
            Assert.True(m2.PrefinishDocument_LoadPrefinishDocument(prefinishID, 1, -1, -1, loaded, rt), rt)
            Assert.True(loaded.HasOrderAmountPrefinishDocument)
            Assert.Equal("202:5,201:7", amounts(loaded.PrefinishDocument))
            Assert.Equal("202:6,201:8", amounts(loaded.OrderAmountForPrefinishDocument))
            ' Before the stock check or approval there is no reduce document, so its ID is 0.
            Assert.Equal(0, loaded.ReduceMaterialForPrefinishDocument.DocumentID)
            Dim other As PrefinishDocument_Data = loaded
            ' Document 1 is the receipt, not type 12, so the load is refused.
            Assert.False(m2.PrefinishDocument_LoadPrefinishDocument(1, 1, -1, -1, other, rt))
            Assert.NotEqual("", rt)
            ' After the failed load the ByRef variable still holds the earlier object, so a failed
            ' load replaces nothing.
            Assert.Same(loaded, other)
        End Using
    End Sub

    <Fact>
    Public Sub SearchFindsThePrefinishDocumentsOfTheInventoriesStatusAndDates()
        Using conn = SeedPrefinish()
            ' Against Day and inventory 1: document 10 matches; 11 differs only in shop and level
            ' 2; 12 is approved; 13 is at status 0; 14 is dated later; and 15 is type 13.
            Exec(conn, "INSERT INTO Document (DocumentID, ShopID, DocumentTypeID, DocumentStatus, ProductLevelID, DocumentDate) VALUES " &
                 "(10,1,12,1,1,'2026-06-10'),(11,2,12,1,2,'2026-06-10'),(12,1,12,2,1,'2026-06-10'),(13,1,12,0,1,'2026-06-10'),(14,1,12,1,1,'2026-06-20'),(15,1,13,1,1,'2026-06-10')")
            Dim m = NewModule(conn, 1, Seed.Warehouse)
            ' Document IDs are sorted so that the result does not depend on the search's row
            ' order.
            Dim ids = Function(status As String, inv As String) String.Join(",", m.PrefinishDocument_SearchDocument(status, Day, Day, inv).Select(Function(r) r.DocumentID).OrderBy(Function(x) x))
            Assert.Equal("10,11", ids("1", "1,2"))
            Assert.Equal("11", ids("1", "2"))
            Assert.Equal("12", ids("2", "1"))
            ' Status "-1" with no inventory returns statuses 1 and 2 from both inventories, but
            ' not document 13 at status 0, and it still applies the date and type filters.
            Assert.Equal("10,11,12", ids("-1", ""))
            Assert.Equal("", ids("1", "3"))
        End Using
    End Sub

    <Fact>
    Public Sub StockCheckNeedsASavedDocumentAndShortStockStopsApproval()
        Using conn = SeedPrefinish()
            Dim m = NewModule(conn, 1, Seed.Warehouse)
            Dim rt As String = ""
            Dim lacking As List(Of MaterialTransferAndCurrentAmount_Data) = Nothing
            Dim p As PrefinishDocument_Data = Nothing
            Assert.True(m.PrefinishDocument_NewDocument(Seed.Warehouse, Day, -1, -1, p, rt), rt)
            Assert.True(m.PrefinishDocument_AddDocDetail(p, Dough, 10D, 1, rt), rt)
            ' An unsaved document fails the check with an empty lacking list, because there is no
            ' shortage yet; it is refused for not being saved.
            Assert.False(m.PrefinishDocument_CheckMaterialInStockEnoughForReduceMaterialForCreatePrefinishDocument(p, lacking))
            Assert.Empty(lacking)
            Assert.False(m.PrefinishDocument_ApproveDocumentData(p, Day, 1, rt))
            Assert.NotEqual("", rt)
            ' The new document already has a row at status 0, and the refused approval left it
            ' unchanged.
            Assert.Equal({"12:0:0"}, Docs(conn))

            ' 10 dough + 30 syrup need 100 sugar, the warehouse has 50.
            p = NewSaved(m, 10D, 30D)
            Assert.False(m.PrefinishDocument_CheckMaterialInStockEnoughForReduceMaterialForCreatePrefinishDocument(p, lacking))
            ' Only sugar is listed, since 10 dough needs 20 flour, well within 100.
            Assert.Equal({Seed.Sugar}, lacking.Select(Function(s) s.MaterialID).ToArray())
            Assert.False(m.PrefinishDocument_ApproveDocumentData(p, Day, 1, rt))
            Assert.Contains("Sugar", rt)
            ' No document besides the receipt reached status 2, so the refused approval wrote
            ' nothing approved.
            Assert.Equal(0L, CLng(Scalar(conn, "SELECT COUNT(*) FROM Document WHERE DocumentStatus = 2 AND DocumentID > 1")))

            ' 5 syrup: the same reduce document is rewritten and the stock is enough.
            Assert.True(m.PrefinishDocument_UpdateDocDetail(p, 1, Syrup, 5D, 1, rt), rt)
            Assert.True(m.PrefinishDocument_CheckMaterialInStockEnoughForReduceMaterialForCreatePrefinishDocument(p, lacking))
            Assert.Empty(lacking)
            Assert.Equal({"101:20:0:0", "102:25:0:0"}, Lines(conn, 13))
        End Using
    End Sub

    <Fact>
    Public Sub WithoutStockRuleOrCostSettingApprovalGoesThroughAtZeroCostAndTransfersOnItsDate()
        Using conn = SeedPrefinish()
            ' The stock rule is off, so approval does not check stock although 10 dough + 30 syrup
            ' need 100 sugar against 50. Property 118 is removed, and property 106 is set to 2.
            Exec(conn, "UPDATE DocumentTypeProperty SET CheckStockWhenApprovePrefinish = 0 WHERE DocumentTypeID = 12;" &
                 "DELETE FROM ProgramPropertyValue WHERE PropertyID = 118;" &
                 "INSERT INTO ProgramPropertyValue (ProgramTypeID, PropertyID, KeyID, PropertyValue) VALUES (3,106,1,2)")
            Dim m = NewModule(conn, 1, Seed.Warehouse)
            Dim rt As String = ""
            Dim p = NewSaved(m, 10D, 30D, Seed.ShopA)
            Assert.True(m.PrefinishDocument_ApproveDocumentData(p, Day.AddDays(2), 1, rt), rt)
            Dim prefinishID As String = CStr(p.PrefinishDocument.DocumentID)
            ' With a target inventory given, approval also writes a type-3 document to ToInvID 2
            ' next to the reduce (ToInvID 0) and add (ToInvID 1) documents, all referring to the
            ' prefinish.
            Assert.Equal({"12:2:0:1:2:06-12", "13:2:" & prefinishID & ":1:0:06-12", "27:2:" & prefinishID & ":1:1:06-12", "3:2:" & prefinishID & ":1:2:06-12"},
                         Text(conn, "SELECT DocumentTypeID, DocumentStatus, DocumentIDRef, ProductLevelID, ToInvID, DocumentDate FROM Document WHERE DocumentID > 1 ORDER BY DocumentID"))
            ' Without property 118 the reduce and add documents carry no cost, so every price is
            ' 0.
            Assert.Equal({"101:20:0:0", "102:100:0:0"}, Lines(conn, 13))
            Assert.Equal({"201:10:0:0", "202:30:0:0"}, Lines(conn, 27))
            ' The type-3 document carries the same materials and amounts as the add document.
            Assert.Equal({"201:10:0:0", "202:30:0:0"}, Lines(conn, 3))
            Assert.Equal(Day.AddDays(2), p.PrefinishDocument.DocumentDate)
        End Using
    End Sub

    <Fact>
    Public Sub CancelTakesTheCompanionDocumentsWithIt()
        Using conn = SeedPrefinish()
            ' With order-amount documents on, each prefinish document below gets a type-26
            ' companion.
            Exec(conn, "UPDATE DocumentTypeProperty SET HasOrderAmountDocumentForPrefinish = 1 WHERE DocumentTypeID = 12")
            Dim m = NewModule(conn, 1, Seed.Warehouse)
            Dim rt As String = ""
            ' A new document and its order-amount document are removed.
            Dim p As PrefinishDocument_Data = Nothing
            Assert.True(m.PrefinishDocument_NewDocument(Seed.Warehouse, Day, -1, -1, p, rt), rt)
            Assert.True(m.PrefinishDocument_AddDocDetail(p, Dough, 10D, 1, rt), rt)
            ' Cancelling a never-saved document deletes its rows instead of setting status 99, and
            ' it also clears DocDetailTemp.
            Assert.True(m.PrefinishDocument_CancelDocument(p, 1, rt), rt)
            Assert.Empty(Docs(conn))
            Assert.Equal(0L, CLng(Scalar(conn, "SELECT COUNT(*) FROM DocDetailTemp")))

            ' A saved one with its reduce document, and an approved one with its add document.
            Dim saved = NewSaved(m, 10D, 5D)
            Dim lacking As List(Of MaterialTransferAndCurrentAmount_Data) = Nothing
            ' The check gives the saved document its reduce document, so the cancel has three
            ' documents to void.
            Assert.True(m.PrefinishDocument_CheckMaterialInStockEnoughForReduceMaterialForCreatePrefinishDocument(saved, lacking))
            Dim approved = NewSaved(m, 1D, 1D)
            Assert.True(m.PrefinishDocument_ApproveDocumentData(approved, Day, 1, rt), rt)
            ' Only the saved document and its companions go to 99; the approved document's four
            ' documents keep status 2.
            Assert.True(m.PrefinishDocument_CancelDocument(saved, 1, rt), rt)
            Dim savedID As String = CStr(saved.PrefinishDocument.DocumentID)
            Dim approvedID As String = CStr(approved.PrefinishDocument.DocumentID)
            Assert.Equal({"12:99:0", "26:99:" & savedID, "13:99:" & savedID, "12:2:0", "26:2:" & approvedID, "13:2:" & approvedID, "27:2:" & approvedID}, Docs(conn))
            ' The in-memory reduce document is updated to status 99 along with the database.
            Assert.Equal(99, saved.ReduceMaterialForPrefinishDocument.DocumentStatus)

            ' After a stock count of the next day the approved one may not be cancelled.
            Exec(conn, "INSERT INTO Document (DocumentID, ShopID, DocumentTypeID, DocumentStatus, ProductLevelID, DocumentDate, ApproveDate) VALUES (100,1,24,2,1,'2026-06-11','2026-06-11')")
            Assert.False(m.PrefinishDocument_CancelDocument(approved, 1, rt))
            Assert.NotEqual("", rt)
            Exec(conn, "DELETE FROM Document WHERE DocumentID = 100")
            ' The refused cancel changed nothing: the approved prefinish and its three companions
            ' are still at status 2.
            Assert.Equal(4, Docs(conn).Count(Function(d) d.Contains(":2:")))
            Assert.True(m.PrefinishDocument_CancelDocument(approved, 1, rt), rt)
            ' Once the later stock count is gone, the cancel voids the add document too, leaving
            ' nothing but status 99 after the receipt.
            Assert.Equal(0L, CLng(Scalar(conn, "SELECT COUNT(*) FROM Document WHERE DocumentID > 1 AND DocumentStatus <> 99")))
        End Using
    End Sub

    <Fact>
    Public Sub StandardMaterialsComeFromADocumentABatchOrSeveralBatches()
        Using conn = SeedPrefinish()
            ' Default prices are 2 for flour, 1 for sugar and 9 for dough, and none for syrup.
            ' Batch 5 holds document 10 with 4 dough and 7 raw flour. Batch 6 holds document 11
            ' with 2 syrup and document 12, cancelled, with 50 syrup.
            Exec(conn, "INSERT INTO MaterialDefaultPrice (MaterialID, InventoryID, DefaultPrice) VALUES (101,1,2),(102,1,1),(201,1,9);" &
                 "INSERT INTO DocumentBatch (DocumentBatchID, ShopID, BatchTypeID, BatchStatus, BatchInvID, BatchDate) VALUES (5,1,17,1,1,'2026-06-10'),(6,1,17,1,1,'2026-06-10');" &
                 "INSERT INTO Document (DocumentID, ShopID, DocumentTypeID, DocumentStatus, ProductLevelID, DocumentDate, DocumentBatchID, DocumentBatchShopID) VALUES (10,1,17,1,1,'2026-06-10',5,1),(11,1,17,1,1,'2026-06-10',6,1),(12,1,17,99,1,'2026-06-10',6,1);" &
                 "INSERT INTO DocDetail (DocDetailID, DocumentID, ShopID, ProductID, ProductAmount, UnitID, UnitSmallAmount) VALUES (1,10,1,201,4,1,4),(2,10,1,101,7,1,7),(1,11,1,202,2,1,2),(1,12,1,202,50,1,50)")
            Dim m = NewModule(conn, 1, Seed.Warehouse)
            Dim rt As String = ""
            Dim list As List(Of PrefinishStandardMaterial_Data) = Nothing
            ' Each entry prints as prefinish material:amount:price > standard
            ' material:amount:price; the summed rows have prefinish material 0.
            Dim show = Function() list.Select(Function(s) s.PrefinishMaterialData.MaterialID & ":" & F(s.PrefinishDisplayAmount) & ":" & F(s.PrefinishDisplayPricePerUnit) & ">" &
                                                      s.MaterialData.MaterialName & ":" & F(s.StandardDisplayAmount) & ":" & F(s.StandardDisplayPricePerUnit)).ToArray()

            ' The prefinish document: each prefinish material, then the sum of all, with prices.
            Dim p = NewSaved(m, 10D, 5D)
            Assert.True(m.PrefinishDocument_StandardMaterialForPrefinishDocument(p, True, True, True, list, rt), rt)
            ' 10 dough gives 20 flour and 10 sugar, and 5 syrup gives 15 sugar. Syrup's price is 0
            ' because it has no default price. The totals are 20 flour and 10 + 15 = 25 sugar.
            Assert.Equal({"201:10:9>Flour:20:2", "201:10:9>Sugar:10:1", "202:5:0>Sugar:15:1", "0:0:0>Flour:20:2", "0:0:0>Sugar:25:1"}, show())
            ' A document: its prefinish lines only, without prices.
            Dim d As New Document_Data
            Assert.True(m.LoadDocumentDetail(10, 1, False, -1, -1, d, rt), rt)
            Assert.True(m.PrefinishDocument_StandardMaterialFromDocument(d, True, False, list, rt), rt)
            ' Only the 4 dough are expanded, into 8 flour and 4 sugar; the raw flour line of
            ' document 10 is not counted.
            Assert.Equal({"201:4:0>Flour:8:0", "201:4:0>Sugar:4:0"}, show())
            ' A batch, and two batches (the cancelled document left out).
            Dim b As New DocumentBatch_Data With {.DocumentBatchID = 6, .DocumentShopID = 1, .BatchInventoryID = 1, .BatchDate = Day}
            Assert.True(m.PrefinishDocument_StandardMaterialFromDocumentBatch(b, False, True, list, rt), rt)
            ' Batch 6 counts only document 11, since the cancelled document 12 is skipped: 2 syrup
            ' need 6 sugar, shown only as a summed row.
            Assert.Equal({"0:0:0>Sugar:6:0"}, show())
            Assert.True(m.PrefinishDocument_StandardMaterialFromMultipleDocumentBatch({5, 6}, {1, 1}, False, True, True, list, rt), rt)
            ' Across both batches, flour is 8 from the dough, and sugar is 4 from the dough plus 6
            ' from the syrup; prices come from the defaults.
            Assert.Equal({"0:0:0>Flour:8:2", "0:0:0>Sugar:10:1"}, show())

            ' An unsaved document, or batches without their shops, give an empty list.
            Dim unsaved As PrefinishDocument_Data = Nothing
            Assert.True(m.PrefinishDocument_NewDocument(Seed.Warehouse, Day, -1, -1, unsaved, rt), rt)
            Assert.True(m.PrefinishDocument_AddDocDetail(unsaved, Dough, 1D, 1, rt), rt)
            ' The list comes back empty rather than Nothing, with a message set.
            Assert.False(m.PrefinishDocument_StandardMaterialForPrefinishDocument(unsaved, list, rt))
            Assert.Empty(list)
            Assert.NotEqual("", rt)
            ' Two batch IDs with only one shop ID are refused before anything is summed.
            Assert.False(m.PrefinishDocument_StandardMaterialFromMultipleDocumentBatch({5, 6}, {1}, False, True, False, list, rt))
            Assert.Empty(list)
        End Using
    End Sub

    <Fact>
    Public Sub ReportByMaterialSumsApprovedPrefinishAndOrderAmounts()
        Using conn = SeedPrefinish()
            ' Only documents 10 and 11 are approved type-12 documents of inventory 1 within the
            ' range. Document 12 is the type-26 order, 13 is not approved, 14 is in the other
            ' inventory and 15 is dated after the range.
            Exec(conn, "INSERT INTO Document (DocumentID, ShopID, DocumentTypeID, DocumentStatus, ProductLevelID, DocumentDate) VALUES " &
                 "(10,1,12,2,1,'2026-06-09'),(11,1,12,2,1,'2026-06-10'),(12,1,26,2,1,'2026-06-10'),(13,1,12,1,1,'2026-06-10'),(14,2,12,2,2,'2026-06-10'),(15,1,12,2,1,'2026-06-11');" &
                 "INSERT INTO DocDetail (DocDetailID, DocumentID, ShopID, ProductID, ProductAmount, UnitID, UnitSmallAmount) VALUES " &
                 "(1,10,1,201,4,1,4),(1,11,1,201,6,1,6),(2,11,1,202,3,1,3),(1,12,1,201,8,1,8),(1,13,1,201,50,1,50),(1,14,2,201,50,1,50),(1,15,1,201,50,1,50)")
            Dim m = NewModule(conn, 1, Seed.Warehouse)
            Dim report = Function(dt As DataTable, cols As String()) dt.Rows.Cast(Of DataRow).Select(Function(r) String.Join(":", cols.Select(Function(c) F(r(c))))).ToArray()
            ' Dough sums to 4 + 6 = 10 and syrup to 3. The order document's 8 is not added to the
            ' made amounts.
            Assert.Equal({"201:10", "202:3"}, report(m.PrefinishDocument_GetReportByMaterial(Day.AddDays(-1), Day, 1, "", "", "", False, False), {"MaterialID", "TotalSmallAmount"}))
            ' The P001 code keeps only dough, and the two flags split the rows by date and add the
            ' order amounts. The earlier day has no order, so it shows an empty value; Day shows 6
            ' made against 8 ordered.
            Assert.Equal({"201:4::06-09", "201:6:8:06-10"}, report(m.PrefinishDocument_GetReportByMaterial(Day.AddDays(-1), Day, 1, "1", "", "P001", True, True), {"MaterialID", "TotalSmallAmount", "TotalOrderSmallAmount", "DocumentDate"}))
        End Using
    End Sub

    <Fact>
    Public Sub StandardParIsKeptInSmallUnitsAndAFailedUpdateChangesNothing()
        Using conn = SeedPrefinish()
            Dim m = NewModule(conn, 1, Seed.Warehouse)
            Dim rt As String = ""
            Dim par As New List(Of PrefinishMaterialForUpdateStandardPAR_Data) From {
                PrefinishMaterialForUpdateStandardPAR_Data.NewMaterialForUpdateStandardPAR(Dough, 3D, 2, 1, 12D),
                PrefinishMaterialForUpdateStandardPAR_Data.NewMaterialForUpdateStandardPAR(Syrup, 5D, 1, 1, 1D)}
            ' A successful update returns a nonzero value.
            Assert.NotEqual(0, m.PrefinishDocument_UpdateStandardPARSetting(par, rt))
            ' The small amount is the large amount times the ratio, so dough's 3 at ratio 12 is
            ' stored as 36, and syrup's 5 at ratio 1 stays 5.
            Assert.Equal({"201:36:2:1:12", "202:5:1:1:1"}, Text(conn, "SELECT MaterialID, PARSmallAmount, SelectUnitLargeID, UnitSmallID, UnitSmallRatio FROM MaterialPrefinishStandardPAR ORDER BY MaterialID"))
            Dim setting = m.PrefinishDocument_GetStandardPARSettingDataTable("1", "")
            ' Every material of group 1 is listed, and the raw materials have no PAR row, so they
            ' show an empty amount.
            Assert.Equal({"101:", "102:", "201:36", "202:5"}, setting.Rows.Cast(Of DataRow).Select(Function(r) F(r("MaterialID")) & ":" & F(r("PARSmallAmount"))).ToArray())
            ' Of the two IDs asked for, only dough has a PAR row, so only dough comes back.
            Assert.Equal({"201:36"}, m.PrefinishDocument_ListMaterialStandardPARDataTable("201, 101").Rows.Cast(Of DataRow).Select(Function(r) F(r("MaterialID")) & ":" & F(r("PARSmallAmount"))).ToArray())

            ' Dough twice in one update: it fails and the old settings stay.
            par(0).PARLargeAmount = 1D
            par(1).PARLargeAmount = 1D
            ' The same object is added a second time, so dough appears twice in one update.
            par.Add(par(0))
            Assert.Equal(0, m.PrefinishDocument_UpdateStandardPARSetting(par, rt))
            Assert.NotEqual("", rt)
            ' The failed update changes nothing: dough keeps 36 and syrup keeps 5, although
            ' syrup's own entry was valid.
            Assert.Equal({"201:36", "202:5"}, Text(conn, "SELECT MaterialID, PARSmallAmount FROM MaterialPrefinishStandardPAR ORDER BY MaterialID"))
        End Using
    End Sub
End Class
