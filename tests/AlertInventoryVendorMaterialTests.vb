''' <summary>J1 alert box, J12 inventories, J13 vendors, J14 materials.</summary>
Public Class AlertInventoryVendorMaterialTests

    ' The alert searches read the role's document rights through PermissionItem groups 24/25.
    Private Shared Sub AlertSeed(conn As MySqlConnection, hiddenTypes As String)
        ' Copies every permission item of role 1 into group 24 and stores hiddenTypes as the text
        ' of property 117. It then seeds ten documents and five batches, and their statuses and
        ' flags fix each expected count. Status 1 marks documents awaiting approval (IDs 1 to 4).
        ' Type 1 with status 2 marks orders not yet received (5 and 6; 7 has status 99). NewSend 1
        ' marks documents sent from another inventory (8 and 9; 10 has 0). Batches 1, 2, 3 and 5
        ' have status 1 and batch 4 has status 2.
        Exec(conn, "INSERT INTO PermissionItem (PermissionItemID, PermissionGroupID) SELECT PermissionItemID, 24 FROM StaffPermission WHERE StaffRoleID = 1;" &
            "INSERT INTO ProgramPropertyValue (ProgramTypeID, PropertyID, KeyID, PropertyValue, PropertyTextValue) VALUES (3,117,1,0,'" & hiddenTypes & "');" &
            "INSERT INTO Document (DocumentID, ShopID, DocumentTypeID, DocumentStatus, DocumentYear, DocumentMonth, DocumentNumber, DocumentDate, ProductLevelID, ToInvID, InputBy, NewSend) VALUES " &
            "(1,2,3,1,2024,5,1,'2024-05-01',2,3,1,0),(2,2,3,1,2024,5,2,'2024-05-02',2,3,1,0),(3,2,17,1,2024,5,3,'2024-05-03',2,1,1,0),(4,3,3,1,2024,5,4,'2024-05-03',3,2,1,0)," &
            "(5,2,1,2,2024,5,5,'2024-05-04',2,0,1,0),(6,3,1,2,2024,5,6,'2024-05-05',3,0,1,0),(7,2,1,99,2024,5,7,'2024-05-05',2,0,1,0)," &
            "(8,1,3,2,2024,5,8,'2024-05-06',1,2,1,1),(9,3,46,2,2024,5,9,'2024-05-07',3,2,1,1),(10,1,3,2,2024,5,10,'2024-05-07',1,2,1,0);" &
            "INSERT INTO DocumentBatch (DocumentBatchID, ShopID, BatchTypeID, BatchStatus, BatchYear, BatchMonth, BatchNumber, BatchDate, BatchInvID, BatchName, InputBy) VALUES " &
            "(1,2,3,1,2024,5,1,'2024-05-01',2,'Morning',1),(2,2,3,1,2024,5,2,'2024-05-02',2,'Evening',1),(3,3,3,1,2024,5,3,'2024-05-02',3,'Other',1),(4,2,3,2,2024,5,4,'2024-05-02',2,'Done',1),(5,2,17,1,2024,5,5,'2024-05-02',2,'Hidden',1)")
    End Sub

    ''' <summary>
    ''' Runs the alert box against AlertSeed with type 17 hidden, so each count and list below can
    ''' be traced to the seeded rows.
    ''' </summary>
    <Fact>
    Public Sub AlertBoxCountsAndListsWhatAwaitsTheStaff()
        Using conn = Seed.Basic()
            AlertSeed(conn, "17")
            Dim m = NewModule(conn, 1, Seed.ShopA)

            ' Counters see every inventory of the role and every type, hidden ones too.
            Assert.Equal(4, m.GetNumberAlertNotApproveDocument())
            ' Documents 5 (shop A) and 6 (shop B) are both counted; document 7 has the same type
            ' but status 99, so it is left out.
            Assert.Equal(2, m.GetNumberAlertNotReceivePODocument())
            ' Documents 8 and 9 have NewSend 1; document 10 has the same type and target as 8 but
            ' NewSend 0, so it is not counted.
            Assert.Equal(2, m.GetNumberAlertDocumentFromOtherInventory())
            ' Batches 1, 2, 3 and 5 are counted, batch 5 among them even though its type 17 is
            ' hidden in the lists; batch 4 is left out by its status 2.
            Assert.Equal(4, m.GetNumberAlertNotApproveDocumentBatch())

            ' The list of shop A: type 17 is hidden, the two transfers form one group.
            Dim notApproved = m.ListAlertNotApproveDocument(Seed.ShopA)
            ' Shop A (inventory 2) has documents 1, 2 and 3 awaiting approval; document 3 has the
            ' hidden type 17, so only the type 3 group remains.
            Assert.Equal(1, notApproved.Count)
            Assert.Equal(3, notApproved(0).DocumentTypeID)
            ' The expected order 1, 2 matches both the IDs and the dates of the two documents.
            Assert.Equal({1, 2}, notApproved(0).AlertDocumentList.Select(Function(d) d.DocumentID).ToArray())
            ' Document 1 goes from ProductLevelID 2 to ToInvID 3, and the names resolve those to
            ' Shop A and Shop B.
            Assert.Equal("Shop A", notApproved(0).AlertDocumentList(0).FromInventoryName)
            Assert.Equal("Shop B", notApproved(0).AlertDocumentList(0).ToInventoryName)
            ' InputBy 1 is resolved to the code of staff 1.
            Assert.Equal("S1", notApproved(0).AlertDocumentList(0).StaffCode)
            ' Year 2024 and month 5 give 2405, and document number 1 is padded to four digits
            ' after the prefix TR.
            Assert.Equal("TR2405-0001", notApproved(0).AlertDocumentList(0).DocumentNumber)

            Dim po = m.ListAlertNotReceivePODocument(Seed.ShopB)
            ' Shop B (inventory 3) holds only document 6 of the two unreceived orders; document 5
            ' belongs to shop A.
            Assert.Equal(6, po.Single().AlertDocumentList.Single().DocumentID)

            Dim fromOther = m.ListAlertDocumentFromOtherInventory(Seed.ShopA)
            ' Both documents sent to shop A (ToInvID 2) appear, one group per type, in the order 3
            ' then 46.
            Assert.Equal({3, 46}, fromOther.Select(Function(g) g.DocumentTypeID).ToArray())
            ' Document 8 comes from inventory 1, named Warehouse; document 9 comes from inventory
            ' 3, Shop B.
            Assert.Equal("Warehouse", fromOther(0).AlertDocumentList.Single().FromInventoryName)
            Assert.Equal("Shop B", fromOther(1).AlertDocumentList.Single().FromInventoryName)

            Dim batches = m.ListAlertNotApproveDocumentBatch(Seed.ShopA)
            ' Shop A's open batches are 1, 2 and 5; batch 5 has the hidden type 17, which leaves
            ' one group of type 3.
            Assert.Equal(3, batches.Single().BatchTypeID)
            Assert.Equal({"Morning", "Evening"}, batches.Single().AlertDocumentBatchList.Select(Function(b) b.BatchName).ToArray())
            ' Batch type 3, then 2405 from the year and month, then batch number 1 padded to four
            ' digits; unlike the document number, there is no letter prefix.
            Assert.Equal("3-2405-0001", batches.Single().AlertDocumentBatchList(0).BatchNumber)

            ' An inventory the role does not see gives empty lists.
            Assert.Empty(m.ListAlertNotApproveDocument(99))
            ' An unseen inventory also empties the list of documents from other inventories, not
            ' only the approval list.
            Assert.Empty(m.ListAlertDocumentFromOtherInventory(99))
        End Using
    End Sub

    ''' <summary>
    ''' Counts stock-count documents awaiting approval, with the role's rights placed in permission
    ''' group 25 instead of the group 24 that AlertSeed uses.
    ''' </summary>
    <Fact>
    Public Sub StockCountCounterCountsOnlyTheCountTypesTheRoleMayCount()
        Using conn = Seed.Basic()
            ' 15050 other/daily counts (24 and the types of StockCountMaterialSetting), 15051
            ' monthly (7); no 1565, so weekly (30) stays out.
            Exec(conn, "INSERT INTO StaffPermission VALUES (1,15050),(1,15051);" &
                "INSERT INTO PermissionItem (PermissionItemID, PermissionGroupID) SELECT PermissionItemID, 25 FROM StaffPermission WHERE StaffRoleID = 1;" &
                "INSERT INTO StockCountMaterialSetting (StockCountTypeID, LangID, DocumentTypeID) VALUES (1,1,64);" &
                "INSERT INTO Document (DocumentID, ShopID, DocumentTypeID, DocumentStatus, ProductLevelID, InputBy) VALUES " &
                "(1,2,24,1,2,1),(2,3,7,1,3,1),(3,2,64,1,2,1),(4,2,30,1,2,1),(5,2,24,2,2,1),(6,2,3,1,2,1)")
            Dim m = NewModule(conn, 1, Seed.ShopA)
            ' Among the status 1 documents, 1 (type 24), 2 (monthly type 7) and 3 (type 64, named
            ' in StockCountMaterialSetting) are counted. Document 4 (weekly type 30) and document
            ' 6 (type 3) are not, and document 5 is out because of its status 2.
            Assert.Equal(3, m.GetNumberAlertNotApproveStockCountDocument())
            ' The general counter expects four of the five status 1 documents, so it does not
            ' select the same rows as the stock-count counter, which found three.
            Assert.Equal(4, m.GetNumberAlertNotApproveDocument())
            ' A role without document rights sees nothing.
            Exec(conn, "UPDATE Staffs SET StaffRoleID = 9")
            Assert.Equal(0, NewModule(conn, 1, Seed.ShopA).GetNumberAlertNotApproveStockCountDocument())
        End Using
    End Sub

    <Fact>
    Public Sub InventoriesStaffCanViewAndTheOperationDate()
        Using conn = Seed.Basic()
            ' Role 1 views all three with view type 1 and only the shops with view type 2.
            Exec(conn, "DELETE FROM StaffRoleViewInventory; INSERT INTO StaffRoleViewInventory VALUES (1,1,1),(1,2,1),(1,3,1),(1,2,2),(1,3,2);" &
                "INSERT INTO ProgramPropertyValue (ProgramTypeID, PropertyID, KeyID, PropertyValue) VALUES (1,1049,2,1);" &
                "UPDATE ProductLevel SET OpenHour = '2012-01-01 23:59:59', CloseHour = '2012-01-01 23:59:59' WHERE ProductLevelID = 3")
            ' invList and resultText start as Nothing and are filled through the arguments of each
            ' call below.
            Dim m = NewModule(conn, 1, Seed.ShopA)
            Dim invList As List(Of ListInventory_Data) = Nothing
            Dim resultText As String = Nothing

            ' No document type asks for view type 1, a document type for view type 2; by name.
            Assert.True(m.ListInventoryName(1, 0, invList, resultText))
            ' The list is sorted by name, so inventory 1, named Warehouse, comes last even though
            ' its ID is the lowest.
            Assert.Equal({"Shop A", "Shop B", "Warehouse"}, invList.Select(Function(i) i.InventoryName).ToArray())
            Assert.Equal("WH", invList(2).InventoryCode)
            ' Document type 3 asks for view type 2, which role 1 holds only for inventories 2 and
            ' 3.
            Assert.True(m.ListInventoryName(1, 3, invList, resultText))
            Assert.Equal({2, 3}, invList.Select(Function(i) i.InventoryID).ToArray())
            ' A role with no view rows: an empty list.
            Assert.True(m.ListInventoryName(7, 0, invList, resultText))
            ' The call returns True even though role 7 has no view rows; only the list is empty.
            Assert.Empty(invList)

            ' The inventories seen from the warehouse, itself left out, with no code.
            Assert.True(m.ListInventoryViewForSelectInventory(Seed.Warehouse, 3, invList, resultText))
            ' From inventory 1 with type 3, the warehouse itself is dropped, leaving the two shops
            ' by name; this list carries no codes, although the previous list gave WH for the
            ' warehouse.
            Assert.Equal({"Shop A", "Shop B"}, invList.Select(Function(i) i.InventoryName).ToArray())
            Assert.Equal("", invList(0).InventoryCode)
            ' An empty inventory ID still returns True but yields no rows.
            Assert.True(m.ListInventoryViewForSelectInventory("", 3, invList, resultText))
            Assert.Empty(invList)

            ' Shop A is open 24 hours: the server date. Shop B closes at 23:59:59 after opening
            ' then, so before that time it still works under yesterday.
            Dim today As Date = CDate(Scalar(conn, "SELECT CURDATE()"))
            ' The expected date comes from the server's CURDATE rather than Date.Today, so the
            ' test follows the database clock that the module reads.
            Assert.Equal(today, m.Inventory_GetCurrentOperationDate(New POSMySQL.POSControl.CDBUtil(), conn, Seed.ShopA))
            ' Worked example: at 10:00 on a day D, NOW() minus 23:59:59 is 10:00:01 on D-1, so
            ' shop B is still on D-1; only at exactly 23:59:59 does the expected date become D.
            Assert.Equal(CDate(Scalar(conn, "SELECT DATE(NOW() - INTERVAL '23:59:59' HOUR_SECOND)")), m.Inventory_GetCurrentOperationDate(New POSMySQL.POSControl.CDBUtil(), conn, Seed.ShopB))
            ' An inventory with no hours row: the server date.
            Assert.Equal(today, m.Inventory_GetCurrentOperationDate(New POSMySQL.POSControl.CDBUtil(), conn, 99))

            ' Property 108 lists the inventories by ID.
            Exec(conn, "INSERT INTO ProgramPropertyValue (ProgramTypeID, PropertyID, KeyID, PropertyValue) VALUES (3,108,1,2)")
            ' A new module is built after inserting property 108, and the same role-1 call then
            ' returns IDs 1, 2, 3 instead of the name order Shop A, Shop B, Warehouse.
            Assert.True(NewModule(conn, 1, Seed.ShopA).ListInventoryName(1, 0, invList, resultText))
            Assert.Equal({1, 2, 3}, invList.Select(Function(i) i.InventoryID).ToArray())
        End Using
    End Sub

    <Fact>
    Public Sub BranchInstallationHidesTheHeadOfficeAndRequestsSeeOnlyTheListedInventories()
        Using conn = Seed.Basic()
            ' HeadOrBranch 1 marks a branch installation; property 5 holds the text '3', the
            ' inventory list that requests may see.
            Exec(conn, "UPDATE Property SET HeadOrBranch = 1;" &
                "INSERT INTO ProgramPropertyValue (ProgramTypeID, PropertyID, KeyID, PropertyValue, PropertyTextValue) VALUES (3,5,1,1,'3')")
            Dim m = NewModule(conn, 1, Seed.ShopA)
            Dim invList As List(Of ListInventory_Data) = Nothing
            Dim resultText As String = Nothing
            Assert.True(m.ListInventoryName(1, 0, invList, resultText))
            ' Inventory 1 is dropped as the head office; without the branch flag the same call
            ' also returned the warehouse.
            Assert.Equal({2, 3}, invList.Select(Function(i) i.InventoryID).ToArray())
            ' A request (type 17) sees only the inventories of property 5; a transfer sees all.
            Assert.True(m.ListInventoryViewForSelectInventory(Seed.Warehouse, 17, invList, resultText))
            ' Only inventory 3, named by property 5, is left for type 17.
            Assert.Equal({3}, invList.Select(Function(i) i.InventoryID).ToArray())
            Assert.True(m.ListInventoryViewForSelectInventory(Seed.Warehouse, 3, invList, resultText))
            ' The transfer type ignores property 5 and sees both shops.
            Assert.Equal({2, 3}, invList.Select(Function(i) i.InventoryID).ToArray())
        End Using
    End Sub

    Private Shared Sub VendorSeed(conn As MySqlConnection)
        ' Groups 1 and 2 are active and group 3 is deleted. Vendors 1, 2 and 4 are in group 1 and
        ' vendor 3 is in group 2; vendor 4 is deleted. Only vendor 1 has a province (10, Bangkok),
        ' a credit day of 30 and a tax ID.
        Exec(conn, "INSERT INTO VendorGroup (VendorGroupID, ShopID, VendorGroupCode, VendorGroupName, Deleted) VALUES (1,1,'G1','Dry goods',0),(2,1,'G2','Bakery',0),(3,1,'G3','Old',1);" &
            "INSERT INTO Provinces VALUES (10,1,'Bangkok');" &
            "INSERT INTO Vendors (VendorID, ShopID, VendorGroupID, VendorCode, VendorName, VendorProvince, VendorTelephone, VendorTermOfPayment, VendorCreditDay, DefaultTaxType, VendorTaxID, VendorCompanyType, Deleted) VALUES " &
            "(1,1,1,'V001','Alpha Foods',10,'021',1,30,2,'TAX1',1,0),(2,1,1,'V002','Beta Mills',0,'',0,15,1,'',0,0),(3,1,2,'V010','Gamma Bakery',0,'',0,0,1,'',0,0),(4,1,1,'V003','Gone',0,'',0,0,1,'',0,1)")
    End Sub

    <Fact>
    Public Sub VendorsAreListedSearchedAndDetailed()
        Using conn = Seed.Basic()
            VendorSeed(conn)
            Dim m = NewModule(conn, 1, Seed.ShopA)
            Dim resultText As String = Nothing
            Dim groups As List(Of ListVendorGroup_Data) = Nothing
            Assert.True(m.Vendor_ListVendorGroup(groups, resultText))
            ' The groups come back by name, and the deleted group 3 is absent.
            Assert.Equal({"Bakery", "Dry goods"}, groups.Select(Function(g) g.VendorGroupName).ToArray())

            Dim vendors As List(Of ListVendorDetail_Data) = Nothing
            ' With 1, 1 the result is group 1's active vendors by code; the deleted vendor 4
            ' (V003) is left out.
            Assert.True(m.Vendor_ListVendor(1, 1, vendors, resultText))
            Assert.Equal({"V001", "V002"}, vendors.Select(Function(v) v.VendorCode).ToArray())
            ' The seeded VendorCreditDay 30 surfaces as CreditDay.
            Assert.Equal(30, vendors(0).CreditDay)
            Assert.True(m.Vendor_ListVendor(0, 0, vendors, resultText))
            ' With 0, 0 every active vendor is returned: 1, 2 and 3.
            Assert.Equal(3, vendors.Count)
            Assert.True(m.Vendor_SearchVendorByCode("V00", vendors, resultText))
            ' V010 does not contain V00 and V003 is deleted, so only vendors 1 and 2 remain.
            Assert.Equal({1, 2}, vendors.Select(Function(v) v.VendorID).ToArray())
            Assert.True(m.Vendor_SearchVendorByName("Bakery", vendors, resultText))
            ' Only Gamma Bakery has Bakery in its name; its group 2 is also named Bakery.
            Assert.Equal(3, vendors.Single().VendorID)
            Assert.True(m.Vendor_SearchVendorByName("nobody", vendors, resultText))
            ' No match is not a failure: the call returns True with an empty list.
            Assert.Empty(vendors)

            Dim full As List(Of VendorFullDetail_Data) = Nothing
            Assert.True(m.Vendor_ListVendor_FullDetail(1, 1, full, resultText))
            Assert.Equal({"Alpha Foods", "Beta Mills"}, full.Select(Function(v) v.VendorName).ToArray())
            ' Province 10 resolves to Bangkok, ShopID 1 to Warehouse and group 1 to Dry goods.
            Assert.Equal("Bangkok", full(0).VendorProvinceName)
            Assert.Equal("Warehouse", full(0).VendorShopName)
            Assert.Equal("Dry goods", full(0).VendorGroupName)
            Assert.Equal("TAX1", full(0).VendorTaxID)
            ' A fresh list is passed before each full-detail search, so each count reflects that
            ' call alone.
            full = New List(Of VendorFullDetail_Data)
            Assert.True(m.Vendor_SearchVendorByCode_FullDetail("V01", full, resultText))
            ' Only V010 contains V01, and its group 2 is named Bakery.
            Assert.Equal("Bakery", full.Single().VendorGroupName)
            full = New List(Of VendorFullDetail_Data)
            Assert.True(m.Vendor_SearchVendorByName_FullDetail("a", full, resultText))
            ' Alpha Foods, Beta Mills and Gamma Bakery contain "a"; the deleted vendor, Gone, has
            ' no "a", so this count cannot show whether deleted vendors are filtered here.
            Assert.Equal(3, full.Count)

            Dim detail = m.Vendor_GetVendorDetail(1)
            Assert.Equal("V001", detail.VendorCode)
            Assert.Equal("Bangkok", detail.VendorProvinceName)
            ' The seeded VendorTermOfPayment 1, DefaultTaxType 2 and VendorCompanyType 1 map to
            ' these three fields.
            Assert.Equal(1, detail.TermOfPayment)
            Assert.Equal(2, detail.DefaultTaxType)
            Assert.Equal(1, detail.VendorCompanyType)
            ' The three-argument overload locates vendor 3 by its extra keys.
            Assert.Equal("Gamma Bakery", m.Vendor_GetVendorDetail(3, 2, 1).VendorName)
            ' An unknown vendor yields a record with VendorID -1 rather than Nothing, so callers
            ' test that ID.
            Assert.Equal(-1, m.Vendor_GetVendorDetail(99).VendorID)
        End Using
    End Sub

    <Fact>
    Public Sub ShopsAllowedToOrderFromOtherBranchesSeeOnlyTheListedVendorGroups()
        Using conn = Seed.Basic()
            VendorSeed(conn)
            ' Property 6 of program type 3 carries the text '2', which names vendor group 2.
            Exec(conn, "INSERT INTO ProgramPropertyValue (ProgramTypeID, PropertyID, KeyID, PropertyValue, PropertyTextValue) VALUES (3,6,1,1,'2')")
            Dim resultText As String = Nothing
            Dim groups As List(Of ListVendorGroup_Data) = Nothing
            Dim vendors As List(Of ListVendorDetail_Data) = Nothing
            Dim shop = NewModule(conn, 1, Seed.ShopA)
            Assert.True(shop.Vendor_ListVendorGroup(groups, resultText))
            ' Shop A now sees group 2 alone.
            Assert.Equal(2, groups.Single().VendorGroupID)
            Assert.True(shop.Vendor_SearchVendorByCode("V", vendors, resultText))
            ' Code search "V" would match vendors 1, 2 and 3 (vendor 4 is deleted); only vendor 3
            ' is in group 2.
            Assert.Equal(3, vendors.Single().VendorID)
            ' The head office (inventory 1) is not limited.
            Dim hq = NewModule(conn, 1, Seed.Warehouse)
            Assert.True(hq.Vendor_ListVendorGroup(groups, resultText))
            ' Both active groups are seen from inventory 1.
            Assert.Equal(2, groups.Count)
            Assert.True(hq.Vendor_SearchVendorByCode("V", vendors, resultText))
            ' Vendors 1, 2 and 3 are returned; vendor 4 stays out as deleted.
            Assert.Equal(3, vendors.Count)
        End Using
    End Sub

    ' Group 1 Raw (depts 10 Flours, 11 Sweet), group 2 Base of prefinish materials (dept 20);
    ' 103 is a prefinish material, 104 is deleted; shop A counts only sugar monthly.
    Private Shared Sub MaterialSeed(conn As MySqlConnection)
        ' Materials 101 and 102 already exist and are only updated: 101 gets dept 10 and
        ' MinimumStock 5, 102 gets dept 11 and MaterialTaxType 1. Material 103 has material type 2
        ' in dept 20, and 104 is deleted in dept 10. The deleted group 3 has no depts.
        Exec(conn, "INSERT INTO MaterialGroup (MaterialGroupID, MaterialGroupCode, MaterialGroupName, MaterialGroupType, Deleted) VALUES (1,'G1','Raw',1,0),(2,'G2','Base',2,0),(3,'G3','Old',1,1);" &
            "INSERT INTO MaterialDept (MaterialDeptID, MaterialGroupID, MaterialDeptCode, MaterialDeptName) VALUES (10,1,'D10','Flours'),(11,1,'D11','Sweet'),(20,2,'D20','Dough');" &
            "UPDATE Materials SET MaterialDeptID = 10, MinimumStock = 5 WHERE MaterialID = 101; UPDATE Materials SET MaterialDeptID = 11, MaterialTaxType = 1 WHERE MaterialID = 102;" &
            "INSERT INTO Materials (MaterialID, MaterialCode, MaterialName, MaterialDeptID, MaterialTypeID, UnitSmallID, Deleted) VALUES (103,'M003','Dough',20,2,1,0),(104,'M004','Gone',10,1,1,1);" &
            "INSERT INTO MonthlyStockMaterial VALUES (2,2,102)")
    End Sub

    ''' <summary>
    ''' Builds a minimal shop A document. ListMaterialBy 1 limits lists to monthly-stock materials
    ''' and 0 does not; the two empty filter strings leave groups and materials unrestricted, as the
    ''' tests show.
    ''' </summary>
    Private Shared Function DocOf(listBy As Integer) As Document_Data
        Dim d As New Document_Data
        d.ListMaterialBy = listBy
        d.DocumentInventoryID = Seed.ShopA
        d.GroupOfMaterialUseInThisDocument = ""
        d.MaterialGroupType = ""
        Return d
    End Function

    Private Shared Function Ids(list As List(Of ListMaterialDetail_Data)) As Integer()
        Return list.Select(Function(x) x.MaterialID).ToArray()
    End Function

    <Fact>
    Public Sub MaterialsAreListedByGroupAndDeptSearchedAndFound()
        Using conn = Seed.Basic()
            MaterialSeed(conn)
            Dim m = NewModule(conn, 1, Seed.ShopA)
            Dim doc = DocOf(0)
            Dim resultText As String = Nothing
            Dim groups As List(Of ListMaterialGroup_Data) = Nothing
            Dim depts As List(Of ListMaterialDept_Data) = Nothing
            Dim mats As List(Of ListMaterialDetail_Data) = Nothing

            Assert.True(m.Material_ListMaterialGroup(doc, groups, resultText))
            ' The deleted group 3 is absent; the order Raw, Base matches both IDs 1, 2 and codes
            ' G1, G2.
            Assert.Equal({"Raw", "Base"}, groups.Select(Function(g) g.MaterialGroupName).ToArray())
            Assert.True(m.Material_ListPrefinishMaterialGroup(doc, groups, resultText))
            ' Only group 2 has group type 2, the prefinish type.
            Assert.Equal(2, groups.Single().MaterialGroupID)
            Assert.True(m.Material_ListMaterialDept(1, doc, depts, resultText))
            ' Depts 10 and 11 belong to group 1; dept 20 belongs to group 2.
            Assert.Equal({"Flours", "Sweet"}, depts.Select(Function(d) d.MaterialDeptName).ToArray())
            Assert.True(m.Material_ListPrefinishMaterialDept(-1, doc, depts, resultText))
            ' A group argument of -1 gives every prefinish dept, here only dept 20.
            Assert.Equal(20, depts.Single().MaterialDeptID)

            Assert.True(m.Material_ListMaterial(1, -1, doc, mats, resultText))
            ' Group 1 with dept -1 covers depts 10 and 11; the deleted 104 in dept 10 is left out.
            Assert.Equal({101, 102}, Ids(mats))
            Assert.Equal("Sugar", mats(1).MaterialName)
            Assert.Equal(1, mats(1).MaterialTaxType)
            ' This overload takes a dept, 10, where 101 is the only active material.
            Assert.True(m.Material_ListMaterial(10, doc, mats, resultText))
            Assert.Equal({101}, Ids(mats))
            ' Takes no document, and only 103 is prefinish.
            Assert.True(m.Material_ListAllPrefinishMaterial(mats, resultText))
            Assert.Equal({103}, Ids(mats))

            ' The ID is passed as a string.
            Assert.True(m.Material_GetMaterialByID("102", mats, resultText))
            Assert.Equal("M002", mats.Single().MaterialCode)
            ' An exact code returns just that material.
            Assert.True(m.Material_GetMaterialByCode("M001", doc, mats, resultText))
            Assert.Equal({101}, Ids(mats))
            Assert.True(m.Material_SearchMaterialByCode("M00", doc, mats, resultText))
            ' 104 also matches M00 but is deleted.
            Assert.Equal({101, 102, 103}, Ids(mats))
            Assert.True(m.Material_SearchMaterialByName("ug", doc, mats, resultText))
            ' Dough and Sugar both contain "ug"; the result 103 before 102 follows their names,
            ' not their IDs.
            Assert.Equal({103, 102}, Ids(mats))
            Assert.True(m.Material_SearchPrefinishMaterialByCode("M00", doc, mats, resultText))
            ' Of the active M00 matches, only 103 is prefinish.
            Assert.Equal({103}, Ids(mats))

            ' A code nobody has: an empty list and True.
            Assert.True(m.Material_GetMaterialByCode("X999", doc, mats, resultText))
            Assert.Empty(mats)
            ' The message stays empty on no match, so an empty resultText does not signal an
            ' error.
            Assert.Equal("", resultText)
        End Using
    End Sub

    <Fact>
    Public Sub MaterialListsFollowMonthlyStockGroupTypesAndUnitCodes()
        Using conn = Seed.Basic()
            MaterialSeed(conn)
            ' Gives large unit 2 the code BOX, which the unit-code lookup at the end relies on.
            Exec(conn, "UPDATE UnitRatio SET MaterialUnitRatioCode = 'BOX' WHERE UnitLargeID = 2")
            Dim m = NewModule(conn, 1, Seed.ShopA)
            Dim resultText As String = Nothing
            Dim groups As List(Of ListMaterialGroup_Data) = Nothing
            Dim mats As List(Of ListMaterialDetail_Data) = Nothing

            ' Listed by monthly stock: only what shop A counts monthly.
            Dim monthly = DocOf(1)
            Assert.True(m.Material_ListMaterialGroup(monthly, groups, resultText))
            ' Only 102 is counted monthly, and its dept 11 lies in group 1.
            Assert.Equal(1, groups.Single().MaterialGroupID)
            Assert.True(m.Material_ListMaterial(1, -1, monthly, mats, resultText))
            Assert.Equal({102}, Ids(mats))
            Assert.True(m.Material_SearchMaterialByCode("M00", monthly, mats, resultText))
            ' The code search is limited by monthly stock in the same way as the list.
            Assert.Equal({102}, Ids(mats))

            ' Only the group types of the document, and only the materials it may use.
            Dim typed = DocOf(0)
            ' "2" limits the document to group type 2.
            typed.MaterialGroupType = "2"
            Assert.True(m.Material_ListMaterialGroup(typed, groups, resultText))
            Assert.Equal(2, groups.Single().MaterialGroupID)
            Assert.True(m.Material_SearchMaterialByName("o", typed, mats, resultText))
            ' Dough is the only name containing "o" that lies in a group of type 2.
            Assert.Equal({103}, Ids(mats))
            Dim limited = DocOf(0)
            ' A single material ID, 102, restricts what the document may use.
            limited.GroupOfMaterialUseInThisDocument = "102"
            Assert.True(m.Material_ListMaterial(1, -1, limited, mats, resultText))
            Assert.Equal({102}, Ids(mats))

            ' A unit code finds the materials of that small unit with the unit chosen.
            Assert.True(m.Material_GetMaterialByCode("BOX", DocOf(0), mats, resultText))
            ' BOX matches no material code, so the unit code is used: every active material with a
            ' ratio to large unit 2 is returned, each with that unit preset and CanAutoUpdate set.
            Assert.Equal({101, 102, 103}, Ids(mats))
            Assert.True(mats.All(Function(x) x.AddUnitLargeID = 2 AndAlso x.CanAutoUpdate))
        End Using
    End Sub

    <Fact>
    Public Sub MaterialFullDetailInEachOrderAndSmallToLargeAmounts()
        Using conn = Seed.Basic()
            MaterialSeed(conn)
            Dim m = NewModule(conn, 1, Seed.ShopA)
            Dim resultText As String = Nothing
            Dim full As List(Of MaterialFullDetail_Data) = Nothing
            ' The lambda reads full when it is called, so it sees the list that each later call
            ' puts into full.
            Dim order = Function() full.Select(Function(x) x.MaterialID).ToArray()

            Assert.True(m.Material_ListMaterialFullDetailOrderByGroupName("", full, resultText))
            ' Group name Base (103) sorts before Raw (101, 102).
            Assert.Equal({103, 101, 102}, order())
            Assert.Equal("Raw", full(1).MaterialGroupName)
            Assert.Equal("D10", full(1).MaterialDeptCode)
            ' MinimumStock 5 was set on 101 by MaterialSeed.
            Assert.Equal(5D, full(1).MinimumStock)
            Assert.True(m.Material_ListMaterialFullDetailOrderByGroupCode("", full, resultText))
            ' G1 sorts before G2, and inside G1 the order is 101, 102.
            Assert.Equal({101, 102, 103}, order())
            Assert.True(m.Material_ListMaterialFullDetailOrderByGroupID("", full, resultText))
            Assert.Equal({101, 102, 103}, order())
            Assert.True(m.Material_ListMaterialFullDetailOrderByMaterialName("", full, resultText))
            ' Dough sorts first, and Sugar (102) last.
            Assert.Equal({103, 101, 102}, order())
            Assert.True(m.Material_ListMaterialFullDetailOrderByMaterialCode("", full, resultText))
            Assert.Equal({101, 102, 103}, order())
            ' Chosen materials are listed even when deleted.
            Assert.True(m.Material_ListMaterialFullDetailOrderByMaterialID("104,102", full, resultText))
            ' The IDs given as "104,102" come back in ID order, the deleted 104 included.
            Assert.Equal({102, 104}, order())

            ' 30 pieces are 2.5 boxes of 12; a unit with no ratio leaves the amount as it is.
            Assert.Equal(2.5D, m.Material_ConvertSmallAmountToLargeAmount(30D, 1, 2))
            Assert.Equal(30D, m.Material_ConvertSmallAmountToLargeAmount(30D, 1, 9))
        End Using
    End Sub
End Class
