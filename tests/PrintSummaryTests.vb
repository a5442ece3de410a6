''' <summary>J21 print data, J23 summary material reports.</summary>
Public Class PrintSummaryTests

    ' Request batch 1/1 (type 17) holds the requests of shop A (doc 11) and shop B (doc 12);
    ' prepare batch 2/1 (type 55) made from it holds the warehouse's prepare documents 21 to
    ' shop A and 22 to shop B. Flour is counted in boxes of 12, sugar in pieces.
    Private Shared Function BatchSeed() As MySqlConnection
        ' Builds on Seed.Basic and adds the rest of the data the print and summary tests read. It
        ' adds material groups and departments for materials 101 and 102, and province 10. Only
        ' inventory 2 gets a company profile, so document 12 tests the case with no profile. Staff
        ' 2 approves document 11. Batch 2 points at batch 1 through BatchRefID, and prepare
        ' documents 21 and 22 point at requests 11 and 12 through DocumentIDRef. Document 12 also
        ' carries a third line with amount 0.
        Dim conn = Seed.Basic()
        ' DocDetailID restarts at 1 in each document, so a line is identified by document, shop
        ' and line together. Document 12's third sugar line has ProductAmount 0, and the tests
        ' expect it left out of the printed lines.
        Exec(conn, "INSERT INTO MaterialGroup (MaterialGroupID, MaterialGroupCode, MaterialGroupName, MaterialGroupType) VALUES (1,'G1','Raw',1);" &
            "INSERT INTO MaterialDept (MaterialDeptID, MaterialGroupID, MaterialDeptCode, MaterialDeptName) VALUES (10,1,'D10','Flours'),(11,1,'D11','Sweet');" &
            "UPDATE Materials SET MaterialDeptID = 10 WHERE MaterialID = 101; UPDATE Materials SET MaterialDeptID = 11 WHERE MaterialID = 102;" &
            "INSERT INTO Provinces VALUES (10,1,'Bangkok');" &
            "INSERT INTO CompanyProfile (CompanyID, CompanyName, CompanyAddress1, CompanyCity, CompanyProvince, CompanyZipCode, CompanyTelephone, CompanyTaxID, AccountingCode, DeliveryName, DeliveryAddress1, DeliveryCity, DeliveryProvince, DeliveryTelephone) VALUES " &
            "(2,'Shop A Co','1 Road','Town',10,'10100','021','TAX2','ACC2','Shop A Dock','9 Pier','Port',10,'031');" &
            "INSERT INTO Staffs (StaffID, StaffRoleID, StaffCode, StaffFirstName, StaffLastName) VALUES (2,1,'S2','Ann','Approver');" &
            "INSERT INTO DocumentBatch (DocumentBatchID, ShopID, BatchTypeID, BatchStatus, BatchYear, BatchMonth, BatchNumber, BatchDate, BatchInvID, BatchRefID, BatchRefShopID, InputBy) VALUES " &
            "(1,1,17,2,2024,5,1,'2024-05-01',1,0,0,1),(2,1,55,2,2024,5,2,'2024-05-02',1,1,1,1);" &
            "INSERT INTO Document (DocumentID, ShopID, DocumentTypeID, DocumentStatus, DocumentYear, DocumentMonth, DocumentNumber, DocumentDate, ProductLevelID, ToInvID, FromInvID, DocumentIDRef, DocIDRefShopID, DocumentBatchID, DocumentBatchShopID, InputBy, ApproveBy, Remark) VALUES " &
            "(11,2,17,2,2024,5,1,'2024-05-01',2,1,0,0,0,1,1,1,2,'morning'),(12,3,17,2,2024,5,2,'2024-05-01',3,1,0,0,0,1,1,1,0,'')," &
            "(21,1,55,2,2024,5,3,'2024-05-02',1,2,2,11,2,2,1,1,2,''),(22,1,55,2,2024,5,4,'2024-05-02',1,3,3,12,3,2,1,1,2,'');" &
            "INSERT INTO DocDetail (DocDetailID, DocumentID, ShopID, ProductID, ProductUnit, ProductAmount, UnitID, UnitName, UnitSmallAmount, ProductPricePerUnit, ProductDiscount, ProductDiscountAmount, ProductTax, ProductNetPrice) VALUES " &
            "(1,11,2,101,1,2,2,'box',24,120,10,4,14,212),(2,11,2,102,1,5,1,'piece',5,10,0,0,0,50)," &
            "(1,12,3,101,1,1,2,'box',12,120,0,0,0,120),(2,12,3,102,1,3,1,'piece',3,10,0,0,0,30),(3,12,3,102,1,0,1,'piece',0,10,0,0,0,0)," &
            "(1,21,1,101,1,2,2,'box',24,0,0,0,0,0),(1,22,1,101,1,1,2,'box',12,0,0,0,0,0),(2,22,1,102,1,3,1,'piece',3,0,0,0,0,0)")
        Return conn
    End Function

    ''' <summary>
    ''' Returns one column's values in row order as boxed objects, so Assert.Equal compares them
    ''' element by element against an Object array. The boxed types must match too: amounts are
    ''' compared as Decimal (2D), never as Integer.
    ''' </summary>
    Private Shared Function Column(dt As DataTable, name As String) As Object()
        Return dt.Rows.Cast(Of DataRow)().Select(Function(r) r(name)).ToArray()
    End Function

    <Fact>
    Public Sub PrintDataOfDocumentsBatchesAndRequestPrepareBatches()
        Using conn = BatchSeed()
            ' The module works over the seeded connection, with staff 1 and the warehouse
            ' inventory passed in.
            Dim m = NewModule(conn, 1, Seed.Warehouse)
            Dim preview As DataTableForCrytalReportDocumentPreview = Nothing
            Dim resultText As String = Nothing

            ' Two requests with cost: one header row each, lines without the empty one, totals.
            Assert.True(m.GenerateDataForPrintGroupOfDocumentForCrytalReport({11, 12}, {2, 3}, {17, 17}, True, 0, preview, resultText), resultText)
            ' Printing requests (type 17) picks the request form, and the form decides which
            ' columns are filled.
            Assert.Equal(17, preview.DocumentType)
            Assert.Equal(Document_Data.DocumentFormType.Form_Request, preview.DocumentForm)
            Dim head = preview.dtDocumentData
            Assert.Equal(New Object() {11, 12}, Column(head, "DocumentID"))
            ' Each number is built from the document's year, month and number: 2024, 5 and 1 give
            ' "2405-0001" behind the type's prefix.
            Assert.Equal(New Object() {"RQ2405-0001", "RQ2405-0002"}, Column(head, "DocumentNumber"))
            Assert.Equal(New Object() {"Shop A", "Shop B"}, Column(head, "InventoryName"))
            Assert.Equal(New Object() {"Warehouse", "Warehouse"}, Column(head, "ToInventoryName"))
            Assert.Equal("morning", CStr(head.Rows(0)("DocumentNote")))
            Assert.Equal("Shop A Co", CStr(head.Rows(0)("CompanyName")))
            Assert.Equal("Bangkok", CStr(head.Rows(0)("CompanyProvinceName")))
            Assert.Equal("ACC2", CStr(head.Rows(0)("AccountingCode")))
            ' Inventory 3 has no CompanyProfile row, so the company fields come back as empty
            ' strings. CStr would throw on DBNull, which means the module must fill these fields
            ' and not leave them null.
            Assert.Equal("", CStr(head.Rows(1)("CompanyName")))
            Assert.Equal(New Object() {"S1", "S1"}, Column(head, "InsertStaffCode"))
            ' Approved by staff 2; the other has no approver and shows who made it.
            Assert.Equal(New Object() {"S2", "S1"}, Column(head, "ApproveStaffCode"))
            Assert.Equal(New Object() {"", ""}, Column(head, "CancelStaffCode"))
            Dim lines = preview.dtDocDetail
            ' Four lines come back, not five: document 12's zero-amount sugar line is dropped.
            Assert.Equal(New Object() {"M001", "M002", "M001", "M002"}, Column(lines, "MaterialCode"))
            Assert.Equal(New Object() {2D, 5D, 1D, 3D}, Column(lines, "Amount"))
            ' 2 boxes at 120 = 240, less 10% and 4 = 28; the stored net and tax.
            Assert.Equal(240D, CDec(lines.Rows(0)("Price")))
            ' The discount is the percentage part plus the fixed amount: 10% of 240 is 24, and 24
            ' + 4 = 28.
            Assert.Equal(28D, CDec(lines.Rows(0)("Discount")))
            Assert.Equal(212D, CDec(lines.Rows(0)("TotalPrice")))
            ' SubTotal adds the line prices before discount: 240 + 50 = 290 for document 11, and
            ' 120 + 30 = 150 for document 12.
            Assert.Equal(New Object() {290D, 150D}, Column(head, "SubTotal"))
            ' TotalPrice is SubTotal less the discounts: 290 − 28 = 262. GrandTotal adds the
            ' stored tax: 262 + 14 = 276. Document 12 has no discount or tax, so all three stay at
            ' 150.
            Assert.Equal(New Object() {262D, 150D}, Column(head, "TotalPrice"))
            Assert.Equal(New Object() {276D, 150D}, Column(head, "GrandTotal"))

            ' Without cost a request form prints no money.
            Assert.True(m.GenerateDataForPrintGroupOfDocumentForCrytalReport(11, 2, 17, False, 0, preview, resultText))
            Assert.False(preview.IsPrintIncludePrice)
            ' Both lines of document 11 still print, with their prices set to zero.
            Assert.Equal(New Object() {0D, 0D}, Column(preview.dtDocDetail, "Price"))
            Assert.Equal(0D, CDec(preview.dtDocumentData.Rows(0)("GrandTotal")))

            ' A batch prints every document in it: the prepare batch, whose "to" branch is the
            ' requesting inventory and whose reference is the request.
            Assert.True(m.GenerateDataForPrintAllDocumentInBatchForCrytalReport(2, 1, False, 0, preview, resultText), resultText)
            ' Batch type 55 selects the prepare-material form.
            Assert.Equal(Document_Data.DocumentFormType.Form_PrepareMaterial, preview.DocumentForm)
            Assert.Equal(New Object() {21, 22}, Column(preview.dtDocumentData, "DocumentID"))
            ' Here the destination is each prepare document's ToInvID (2 and 3), not the warehouse
            ' that issues it.
            Assert.Equal(New Object() {"Shop A", "Shop B"}, Column(preview.dtDocumentData, "ToInventoryName"))
            ' The reference numbers come from DocumentIDRef 11 and 12, shown with the request's
            ' own numbering.
            Assert.Equal(New Object() {"RQ2405-0001", "RQ2405-0002"}, Column(preview.dtDocumentData, "ReferenceDocumentNumber"))
            Assert.Equal(17, preview.ReferenceDocumentType)
            ' Prepare document 21 has one line and document 22 has two, which makes three.
            Assert.Equal(3, preview.dtDocDetail.Rows.Count)

            ' A request/prepare batch prints either its requests or its prepare documents.
            Assert.True(m.GenerateDataForPrintAllRequestDocumentInRquestAndPrepareBatchForCrytalReport(1, 1, False, 0, preview, resultText), resultText)
            ' Given request batch 1 of shop 1, this prints the requests whose DocumentBatchID is
            ' 1.
            Assert.Equal(New Object() {11, 12}, Column(preview.dtDocumentData, "DocumentID"))
            ' Given the same request batch, this prints the documents of prepare batch 2, which
            ' points back at batch 1 through BatchRefID.
            Assert.True(m.GenerateDataForPrintAllPrepareDocumentInRquestAndPrepareBatchForCrytalReport({1}, {1}, False, 0, preview, resultText), resultText)
            Assert.Equal(New Object() {21, 22}, Column(preview.dtDocumentData, "DocumentID"))

            ' A document that does not exist prints nothing; a batch that does not exist fails.
            Assert.True(m.GenerateDataForPrintGroupOfDocumentForCrytalReport(99, 2, 17, False, 0, preview, resultText))
            Assert.Equal(0, preview.dtDocumentData.Rows.Count)
            ' A missing batch returns False, and resultText carries the reason.
            Assert.False(m.GenerateDataForPrintAllDocumentInBatchForCrytalReport(9, 1, False, 0, preview, resultText))
            Assert.Contains("not found", resultText)
        End Using
    End Sub

    <Fact>
    Public Sub PurchaseOrderPrintsPricesVendorAndTermOfPayment()
        Using conn = BatchSeed()
            ' Document 41 has a due date and an invoice reference. Document 42 has neither: its
            ' due date is NULL and its invoice reference is empty. Both use vendor 1 and term 1.
            Exec(conn, "INSERT INTO VendorGroup (VendorGroupID, ShopID, VendorGroupName) VALUES (1,1,'Dry goods');" &
                "INSERT INTO Vendors (VendorID, ShopID, VendorGroupID, VendorCode, VendorName, VendorAddress1, VendorCity, VendorProvince, VendorMobile) VALUES (1,1,1,'V001','Alpha Foods','5 Lane','Town',10,'089');" &
                "INSERT INTO TermOfPayment VALUES (1,1,'Net 30');" &
                "INSERT INTO Document (DocumentID, ShopID, DocumentTypeID, DocumentStatus, DocumentYear, DocumentMonth, DocumentNumber, DocumentDate, DueDate, ProductLevelID, VendorID, TermOfPayment, InvoiceRef, InputBy) VALUES " &
                "(41,1,1,2,2024,5,9,'2024-05-03','2024-05-10',1,1,1,'INV9',1),(42,1,1,2,2024,5,10,'2024-05-03',NULL,1,1,1,'',1);" &
                "INSERT INTO DocDetail (DocDetailID, DocumentID, ShopID, ProductID, ProductUnit, ProductAmount, UnitID, UnitName, UnitSmallAmount, ProductPricePerUnit, ProductTax, ProductNetPrice) VALUES " &
                "(1,41,1,101,1,2,2,'box',24,100,14,200),(1,42,1,102,1,4,1,'piece',4,5,0,20)")
            Dim m = NewModule(conn, 1, Seed.Warehouse)
            Dim preview As DataTableForCrytalReportDocumentPreview = Nothing
            Dim resultText As String = Nothing
            ' The include-price argument is False, but the preview still reports prices as
            ' included for this document type.
            Assert.True(m.GenerateDataForPrintGroupOfDocumentForCrytalReport({41, 42}, {1, 1}, {1, 1}, False, 0, preview, resultText), resultText)
            Assert.True(preview.IsPrintIncludePrice)
            Dim head = preview.dtDocumentData
            Assert.Equal(New Object() {"Net 30", "Net 30"}, Column(head, "TermOfPayment"))
            Assert.Equal(New Object() {"Alpha Foods", "Alpha Foods"}, Column(head, "VendorName"))
            ' The vendor's province ID 10 is resolved to its name.
            Assert.Equal("Bangkok", CStr(head.Rows(0)("VendorProvinceName")))
            Assert.Equal("089", CStr(head.Rows(0)("VendorMobile")))
            Assert.Equal("INV9", CStr(head.Rows(0)("InvoiceReference")))
            Assert.Equal(New Date(2024, 5, 10), CDate(head.Rows(0)("DueDate")))
            ' A NULL due date comes through as DBNull, not as a default date.
            Assert.True(IsDBNull(head.Rows(1)("DueDate")))
            ' GrandTotal is the net price plus tax: 200 + 14 = 214 for document 41, and 20 + 0 =
            ' 20 for document 42.
            Assert.Equal(New Object() {214D, 20D}, Column(head, "GrandTotal"))
        End Using
    End Sub

    <Fact>
    Public Sub PrintingMarksDepartmentsOfBakeryTransfersToNonShopsAndTitlesTransfers()
        Using conn = BatchSeed()
            ' Only product level 3 is marked as a shop. Documents 51 and 52 (type 1000) go to
            ' inventories 2 and 3, and document 61 (type 3) goes to inventory 2. All three have
            ' status 1.
            Exec(conn, "UPDATE ProductLevel SET IsShop = 1 WHERE ProductLevelID = 3;" &
                "INSERT INTO Document (DocumentID, ShopID, DocumentTypeID, DocumentStatus, DocumentYear, DocumentMonth, DocumentNumber, DocumentDate, ProductLevelID, ToInvID, InputBy) VALUES " &
                "(51,1,1000,1,2024,5,1,'2024-05-03',1,2,1),(52,1,1000,1,2024,5,2,'2024-05-03',1,3,1),(61,1,3,1,2024,5,3,'2024-05-03',1,2,1);" &
                "INSERT INTO DocDetail (DocDetailID, DocumentID, ShopID, ProductID, ProductUnit, ProductAmount, UnitID, UnitName, UnitSmallAmount) VALUES " &
                "(1,51,1,101,1,1,2,'box',12),(1,52,1,101,1,1,2,'box',12),(1,61,1,102,1,2,1,'piece',2)")
            Dim m = NewModule(conn, 1, Seed.Warehouse)
            Dim preview As DataTableForCrytalReportDocumentPreview = Nothing
            Dim resultText As String = Nothing
            ' Printing (function 1) names the department for the inventory that is not a shop.
            Assert.True(m.GenerateDataForPrintGroupOfDocumentForCrytalReport({51, 52}, {1, 1}, {1000, 1000}, False, 1, preview, resultText), resultText)
            ' With function 1, document 51's line to inventory 2 gets the material's department
            ' name in brackets. Document 52's line to inventory 3, now a shop, does not.
            Assert.Equal(New Object() {"Flour (Flours)", "Flour"}, Column(preview.dtDocDetail, "MaterialName"))
            ' Working documents print no approver.
            Assert.Equal(New Object() {"", ""}, Column(preview.dtDocumentData, "ApproveStaffCode"))
            Assert.True(m.GenerateDataForPrintGroupOfDocumentForCrytalReport({51, 52}, {1, 1}, {1000, 1000}, False, 0, preview, resultText), resultText)
            ' With function 0 (preview), the department name is never added.
            Assert.Equal(New Object() {"Flour", "Flour"}, Column(preview.dtDocDetail, "MaterialName"))
            ' A printed transfer carries the printed title, a previewed one its type name.
            Assert.True(m.GenerateDataForPrintGroupOfDocumentForCrytalReport(61, 1, 3, False, 1, preview, resultText), resultText)
            Assert.Equal("ใบเบิกสินค้า", CStr(preview.dtDocumentData.Rows(0)("DocumentTypeName")))
            Assert.True(m.GenerateDataForPrintGroupOfDocumentForCrytalReport(61, 1, 3, False, 0, preview, resultText), resultText)
            ' The preview shows the type's name, unlike the printed title above.
            Assert.Equal("Transfer", CStr(preview.dtDocumentData.Rows(0)("DocumentTypeName")))
        End Using
    End Sub

    <Fact>
    Public Sub CompanyAddressAccountsAndPrintFormFollowTheSettings()
        Using conn = BatchSeed()
            Exec(conn, "INSERT INTO AccountData (AccountID, AccountCode, AccountName, AccountAddress1, AccountCity, AccountProvince, AccountTaxID) VALUES (1,'A01','Main','7 Hill','Hilltown',10,'TAXA'),(2,'','Branch','','',0,''),(3,'A03','Gone','','',0,'');" &
                "UPDATE AccountData SET Deleted = 1 WHERE AccountID = 3;" &
                "UPDATE DocumentTypeProperty SET PrintFormFileName_Lang1 = 'RQ.rpt', PrintFormFileName_Lang2 = 'RQ_en.rpt', PrintCompareFormFileName_Lang1 = 'RQC.rpt' WHERE DocumentTypeID = 17;" &
                "UPDATE DocumentTypeProperty SET PrintFormFileName_Lang1 = 'PM.rpt', IsUseCompareForm = 1 WHERE DocumentTypeID = 55")
            ' Only the shop and VendorGroupShopID are filled in. VendorGroupShopID picks the
            ' account under source 2 and the address under source 3.
            Dim doc As New Document_Data
            doc.DocumentShopID = Seed.ShopA
            doc.VendorGroupShopID = 1

            ' Source 0: the document's own inventory, its profile address.
            Dim m = NewModule(conn, 1, Seed.ShopA)
            ' Single also checks that exactly one address row comes back.
            Dim row = m.PrintDocument_GetCompanyAddressDataTable(doc).Rows.Cast(Of DataRow)().Single()
            Assert.Equal("Shop A Co", CStr(row("CompanyName")))
            ' The province ID is shown as its name, and the tax ID comes from the same profile.
            Assert.Equal("1 Road  Town Bangkok 10100", CStr(row("CompanyAddress")))
            Assert.Equal("TAX2", CStr(row("CompanyTaxId")))
            ' Under source 0 no accounts are offered.
            Assert.Empty(m.ListAccountDataForPrintCompanyAddressInDocument())
            ' An inventory with no profile: one blank row.
            doc.DocumentShopID = Seed.ShopB
            ' Inventory 3 has no profile, so one row comes back with an empty company name.
            Assert.Equal("", CStr(m.PrintDocument_GetCompanyAddressDataTable(doc).Rows(0)("CompanyName")))

            ' Source 2: the account chosen in VendorGroupShopID.
            Exec(conn, "INSERT INTO ProgramPropertyValue (ProgramTypeID, PropertyID, KeyID, PropertyValue) VALUES (3,115,1,2)")
            ' A new module is made after each settings change, and the checks that follow rely on
            ' it seeing the new value.
            m = NewModule(conn, 1, Seed.ShopA)
            row = m.PrintDocument_GetCompanyAddressDataTable(doc).Rows(0)
            Assert.Equal("Main", CStr(row("CompanyName")))
            ' The address comes from AccountData row 1. That account has no zip code, so none is
            ' added after the province.
            Assert.Equal("7 Hill  Hilltown Bangkok", CStr(row("CompanyAddress")))
            ' Deleted account 3 is left out. An account with a code is shown as "code : name", one
            ' without a code just by its name.
            Assert.Equal(New String() {"Branch", "A01 : Main"}, m.ListAccountDataForPrintCompanyAddressInDocument().Select(Function(a) a.AccountName).ToArray())

            ' Source 3: own inventory, the delivery address when address 2 is chosen.
            Exec(conn, "UPDATE ProgramPropertyValue SET PropertyValue = 3 WHERE PropertyID = 115")
            m = NewModule(conn, 1, Seed.ShopA)
            doc.DocumentShopID = Seed.ShopA
            ' Address choice 2 switches to the profile's delivery fields, while the tax ID still
            ' comes from the main profile.
            doc.VendorGroupShopID = 2
            row = m.PrintDocument_GetCompanyAddressDataTable(doc).Rows(0)
            Assert.Equal("Shop A Dock", CStr(row("CompanyName")))
            Assert.Equal("9 Pier  Port Bangkok", CStr(row("CompanyAddress")))
            Assert.Equal("031", CStr(row("CompanyTelephone")))
            Assert.Equal("TAX2", CStr(row("CompanyTaxId")))
            ' Under source 3 the list gives account IDs 1 and 2, still without deleted account 3.
            Assert.Equal({1, 2}, m.ListAccountDataForPrintCompanyAddressInDocument().Select(Function(a) a.AccountID).ToArray())

            ' Print form files by language; the compare form when the type uses it.
            Assert.Equal("RQ.rpt", m.GetPrintDocumentFormFileNameFromDocumentTypeProperty(17, 1))
            ' Language 1 reads the Lang1 file name, and language 0 reads the Lang2 file name.
            Assert.Equal("RQ_en.rpt", m.GetPrintDocumentFormFileNameFromDocumentTypeProperty(17, 0))
            ' Type 55 uses the compare form, but its compare file name was never set, so the
            ' result is empty.
            Assert.Equal("", m.GetPrintDocumentFormFileNameFromDocumentTypeProperty(55, 1))
            ' An unknown language number gives an empty name, not an error.
            Assert.Equal("", m.GetPrintDocumentFormFileNameFromDocumentTypeProperty(17, 7))
            Assert.Equal("", m.GetPrintDocumentFormFileNameFromDocumentTypeProperty(999, 1))
        End Using
    End Sub

    ''' <summary>
    ''' Renders each summary line as "inventory code amount unit smallAmount". The "0.##" format
    ''' drops trailing zeros, so 24.00 becomes 24.
    ''' </summary>
    Private Shared Function Lines(list As List(Of SummaryMaterialInDocumentByShop_Data)) As String()
        Return list.Select(Function(x) x.MaterialDisplayData.InventoryName & " " & x.MaterialDisplayData.MaterialCode & " " & x.MaterialDisplayData.DisplayAmount.ToString("0.##") & " " & x.MaterialDisplayData.UnitName & " " & x.MaterialDisplayData.UnitSmallAmount.ToString("0.##")).ToArray()
    End Function

    <Fact>
    Public Sub SummaryOfMaterialsByShopAndInMatrixForm()
        Using conn = BatchSeed()
            Dim m = NewModule(conn, 1, Seed.Warehouse)
            Dim resultText As String = Nothing
            Dim byShop As List(Of SummaryMaterialInDocumentByShop_Data) = Nothing
            Dim invList As List(Of ListInventory_Data) = Nothing
            Dim matrix As List(Of SummaryMaterialInDocumentMatrixForm_Data) = Nothing

            ' Requests are summed per requesting inventory.
            Assert.True(m.SummaryMaterialReport_RequestFromSelectRequestPrepareBatchReportOrderByShop({1}, {1}, byShop, resultText), resultText)
            ' Lines are grouped per requesting inventory and material. Shop B's zero sugar line
            ' adds nothing, leaving 3 pieces.
            Assert.Equal({"Shop A M001 2 box 24", "Shop A M002 5 piece 5", "Shop B M001 1 box 12", "Shop B M002 3 piece 3"}, Lines(byShop))
            ' Each line carries the department and group names from the material's MaterialDeptID.
            Assert.Equal("Flours", byShop(0).MaterialDeptName)
            Assert.Equal("Raw", byShop(0).MaterialGroupName)

            ' Prepare documents are found through the request batch and summed per destination.
            Assert.True(m.SummaryMaterialReport_PrepareFromSelectRequestPrepareBatchReportOrderByShop({1}, {1}, byShop, resultText), resultText)
            ' Prepare document 21 holds only flour, so shop A has no sugar line in this list.
            Assert.Equal({"Shop A M001 2 box 24", "Shop B M001 1 box 12", "Shop B M002 3 piece 3"}, Lines(byShop))
            Assert.True(m.SummaryMaterialReport_FromDocumentBatchReportOrderByShop({2}, {1}, Document_Data.DocumentFormType.Form_PrepareMaterial, byShop, resultText), resultText)
            ' Reading prepare batch 2 directly gives the same three lines.
            Assert.Equal(3, byShop.Count)

            ' Matrix: one column per inventory, one row per material and unit, with totals.
            Assert.True(m.SummaryMaterialReport_RequestFromSelectRequestPrepareBatchReportMatrixForm({1}, {1}, invList, matrix, resultText), resultText)
            ' Each requesting inventory becomes one column, in this order.
            Assert.Equal({"Shop A", "Shop B"}, invList.Select(Function(i) i.InventoryName).ToArray())
            Assert.Equal({"M001", "M002"}, matrix.Select(Function(r) r.MaterialDisplayData.MaterialData.MaterialCode).ToArray())
            Assert.Equal({2D, 1D}, matrix(0).MaterialDisplayData.MaterialInInventoryList.Select(Function(c) c.DisplayAmount).ToArray())
            Assert.Equal(3D, matrix(0).MaterialDisplayData.TotalDisplayAmount)
            ' Row totals add across the columns: 2 + 1 = 3 boxes, and 24 + 12 = 36 small units.
            Assert.Equal(36D, matrix(0).MaterialDisplayData.TotalSmallAmount)
            ' Sugar adds up to 5 + 3 = 8 pieces.
            Assert.Equal(8D, matrix(1).MaterialDisplayData.TotalDisplayAmount)
            ' Shop A prepares no sugar: a zero cell keeps the columns aligned.
            Assert.True(m.SummaryMaterialReport_PrepareFromSelectRequestPrepareBatchReportMatrixForm({1}, {1}, invList, matrix, resultText), resultText)
            ' The cells are filled in inventory order, so shop A's missing sugar still shows as 0
            ' and shop B stays in the second column.
            Assert.Equal({0D, 3D}, matrix(1).MaterialDisplayData.MaterialInInventoryList.Select(Function(c) c.DisplayAmount).ToArray())
            Assert.True(m.SummaryMaterialReport_FromDocumentBatchReportMatrixForm({2}, {1}, Document_Data.DocumentFormType.Form_PrepareMaterial, invList, matrix, resultText), resultText)
            Assert.Equal(2, matrix.Count)

            ' No batch chosen: True and nothing listed.
            byShop = New List(Of SummaryMaterialInDocumentByShop_Data)
            ' The list is set beforehand, so Assert.Empty has a list to check even if the call
            ' leaves it as passed.
            Assert.True(m.SummaryMaterialReport_FromDocumentBatchReportOrderByShop(New Integer() {}, New Integer() {}, Document_Data.DocumentFormType.Form_Request, byShop, resultText))
            Assert.Empty(byShop)
            Assert.True(m.SummaryMaterialReport_PrepareFromSelectRequestPrepareBatchReportOrderByShop(New Integer() {}, New Integer() {}, byShop, resultText), resultText)
            Assert.Empty(byShop)
        End Using
    End Sub
End Class
