''' <summary>J24: document templates, the has-template checks and the documents made from a template.</summary>
Public Class TemplateTests
    ''' <summary>
    ''' These are document type IDs. DirectRO (39) is also the type given to the template used in
    ''' the supplier-price tests.
    ''' </summary>
    Private Const PO As Integer = 1
    Private Const Transfer As Integer = 3
    Private Const DirectRO As Integer = 39
    Private Const Request As Integer = 17

    ''' <summary>A template of shop 1 with flour 3 pieces at 20 (VAT excluded) and sugar 2 boxes at no price.</summary>
    Private Shared Sub AddTemplate(conn As MySqlConnection, templateID As Integer, docType As Integer, code As String)
        ' The date range from 2000 to 9999 keeps the template valid for any document date unless a
        ' test narrows it. UnitSmallAmount is the amount in the smallest unit: 3 pieces stay 3,
        ' and 2 boxes become 24, so a box holds 12 pieces.
        Exec(conn, "INSERT INTO DocumentTemplate (TemplateID, TemplateShopID, DocumentTypeID, TemplateCode, TemplateName, TemplateNote, TemplateStatus, FromDate, ToDate) VALUES (" &
             templateID & ", 1, " & docType & ", '" & code & "', 'Name " & code & "', 'note " & code & "', 1, '2000-01-01', '9999-01-01');" &
             "INSERT INTO DocumentTemplateDetail (TemplateDetailID, TemplateID, TemplateShopID, TemplateDetailOrdering, ProductID, ProductAmount, ProductPricePerUnit, ProductTaxType, UnitName, UnitID, UnitSmallID, UnitSmallAmount) VALUES " &
             "(1, " & templateID & ", 1, 1, 101, 3, 20, 1, 'piece', 1, 1, 3), (2, " & templateID & ", 1, 2, 102, 2, 0, 0, 'box', 2, 1, 24)")
    End Sub

    ''' <summary>The one value of a query as text, "" for NULL.</summary>
    Friend Shared Function Str(conn As MySqlConnection, sql As String) As String
        ' Group_Concat over no rows yields NULL, so callers can compare the result with "" instead
        ' of checking for DBNull.
        Dim v As Object = Scalar(conn, sql)
        Return If(IsDBNull(v), "", CStr(v))
    End Function

    Private Shared Function Ids(list As List(Of SearchTemplateResult_Data)) As String
        ' The IDs are joined in the order the search returned them, so assertions on the result
        ' also check the sort order.
        Return String.Join(",", list.Select(Function(x) x.TemplateID))
    End Function

    ''' <summary>
    ''' Follows one request template through its whole life: created in memory, given two lines,
    ''' saved, found by a search, reloaded into a fresh module. A second template is then refused a
    ''' code that is already in use.
    ''' </summary>
    <Fact>
    Public Sub TemplateIsCreatedFilledSavedFoundAndLoaded()
        Using conn = Seed.Basic()
            Dim m = NewModule(conn, 1, Seed.Warehouse)
            Dim t As DocumentTemplate_Data = Nothing
            Dim r As String = ""
            ' A new template takes the next ID, the module's shop and status 1.
            Assert.True(m.Template_NewTemplateDocument(Request, t, r), r)
            Assert.Equal(1, t.TemplateID)
            Assert.Equal(Seed.Warehouse, t.TemplateShopID)
            Assert.Equal(1, t.TemplateStatus)
            Assert.True(m.Template_AddDocDetailForTransferRequest(t, Seed.Flour, 3, 1, -1, r), r)
            ' This longer overload also carries a supplier material code, a delivery cost of 1.5,
            ' an extra value 5 of 2 and an extra text 5 of "x5". The reload below checks that each
            ' of these comes back on the same line.
            Assert.True(m.Template_AddDocDetailForTransferRequest(t, Seed.Sugar, 2, 2, -1, "SUP-S", 1.5D, 0, 0, 0, 0, 0, 2, "", "", "", "", "x5", r), r)
            Assert.True(m.Template_SaveTemplateDataIntoDB(t, "T1", "Template one", "note one", r), r)

            ' This save passes no dates, so FromDate and ToDate get 2000-01-01 and 9999-01-01. The
            ' insert is stamped with staff 1.
            Dim head = Rows(conn, "SELECT DocumentTypeID, TemplateCode, TemplateName, TemplateNote, TemplateStatus, InsertStaffID, FromDate, ToDate FROM DocumentTemplate").Rows
            Assert.Equal(1, head.Count)
            Assert.Equal({CObj(Request), "T1", "Template one", "note one", 1, 1, #1/1/2000#, #1/1/9999#}, head(0).ItemArray)
            Dim lines = Rows(conn, "SELECT TemplateDetailID, TemplateDetailOrdering, ProductID, ProductAmount, UnitID, UnitName, UnitSmallAmount FROM DocumentTemplateDetail ORDER BY TemplateDetailID").Rows
            ' The unit name and the small-unit amount are filled in from the material's units.
            ' Flour 3 pieces stays 3, and sugar 2 boxes becomes 24.
            Assert.Equal({CObj(1), 1, Seed.Flour, 3D, 1, "piece", 3D}, lines(0).ItemArray)
            Assert.Equal({CObj(2), 2, Seed.Sugar, 2D, 2, "box", 24D}, lines(1).ItemArray)

            ' The second argument is a status filter, here -1. The search returns only templates
            ' of the type asked for, and a Transfer search finds nothing.
            Dim found = m.Template_SearchTemplate(Request, -1)
            Assert.Single(found)
            Assert.Equal("T1", found(0).TemplateCode)
            Assert.Equal("Request", found(0).DocumentTypeName)
            Assert.Empty(m.Template_SearchTemplate(Transfer, -1))

            Dim loaded As DocumentTemplate_Data = Nothing
            ' A fresh module is used, so the lines must come back from the database, not from the
            ' first module's memory. With -1 in the last two arguments the template is loaded
            ' without being held (see the loading test).
            Assert.True(NewModule(conn, 1, Seed.Warehouse).Template_LoadTemplateDetail(1, 1, -1, -1, loaded, r), r)
            Assert.Equal("Template one", loaded.TemplateName)
            ' The form type is derived from the request document type; it was never saved as a
            ' separate value.
            Assert.Equal(Document_Data.DocumentFormType.Form_Request, loaded.DocumentForm)
            Assert.Equal({Seed.Flour, Seed.Sugar}, loaded.TemplateDetailList.Select(Function(d) d.MaterialID))
            Assert.Equal({3D, 24D}, loaded.TemplateDetailList.Select(Function(d) d.UnitSmallAmount))
            Dim sugar = loaded.TemplateDetailList(1)
            Assert.Equal({"SUP-S", "x5"}, {sugar.SupplierMaterialCode, sugar.ExtraText5})
            Assert.Equal({1.5D, 2D}, {sugar.DeliveryCost, sugar.ExtraValue5})

            ' A second template may not take a code in use; nothing is written.
            Dim t2 As DocumentTemplate_Data = Nothing
            Assert.True(m.Template_NewTemplateDocument(Request, t2, r), r)
            ' Template 1 already exists, so the new one takes ID 2 before it is saved.
            Assert.Equal(2, t2.TemplateID)
            Assert.False(m.Template_SaveTemplateDataIntoDB(t2, "T1", "Other", "", r))
            Assert.Equal("Template code is already exists.", r)
            ' The refused save left template 2 with no code, so the query returns NULL and Str
            ' gives "".
            Assert.Equal("", Str(conn, "SELECT TemplateCode FROM DocumentTemplate WHERE TemplateID = 2"))
            ' A template that does not exist is not loaded.
            Assert.False(m.Template_LoadTemplateDetail(9, 1, -1, -1, loaded, r))
            ' The failed load resets the output to a template with ID -1 instead of keeping the
            ' template loaded earlier.
            Assert.Equal(-1, loaded.TemplateID)
        End Using
    End Sub

    ''' <summary>
    ''' Numbering of new templates for a shop depends on the Property table's HeadOrBranch flag. The
    ''' head-office range and the branch range of the same shop do not interfere.
    ''' </summary>
    <Fact>
    Public Sub NewTemplateIDsOfAShopDependOnHeadOfficeOrBranch()
        Using conn = Seed.Basic()
            Dim t As DocumentTemplate_Data = Nothing
            Dim r As String = ""
            ' Seed.Basic is a head office: a shop's templates made there start at 500000.
            Dim head = NewModule(conn, 1, Seed.ShopA)
            ' Creating a template already writes its row: two calls in a row with no save give
            ' different IDs, and the final count sees all four rows.
            Assert.True(head.Template_NewTemplateDocument(Request, t, r), r)
            Assert.Equal({500000, Seed.ShopA}, {t.TemplateID, t.TemplateShopID})
            Assert.True(head.Template_NewTemplateDocument(Request, t, r), r)
            Assert.Equal(500001, t.TemplateID)
            ' After this change the same shop numbers from 1. The existing IDs 500000 and 500001
            ' do not push the branch numbering up.
            Exec(conn, "UPDATE Property SET HeadOrBranch = 1")
            Dim branch = NewModule(conn, 1, Seed.ShopA)
            Assert.True(branch.Template_NewTemplateDocument(Request, t, r), r)
            Assert.Equal(1, t.TemplateID)
            Assert.True(branch.Template_NewTemplateDocument(Request, t, r), r)
            Assert.Equal(2, t.TemplateID)
            ' Shop 2 ends with both ranges side by side: 1 and 2 from branch mode, 500000 and
            ' 500001 from head-office mode.
            Assert.Equal("1,2,500000,500001", Str(conn, "SELECT Group_Concat(TemplateID ORDER BY TemplateID) FROM DocumentTemplate WHERE TemplateShopID = 2"))
        End Using
    End Sub

    ''' <summary>
    ''' Receiving-order lines are priced, written at once without a separate save, merged when the
    ''' same material and unit come again, updated with VAT included, and deleted. An unknown
    ''' material must leave both the database and the in-memory list unchanged.
    ''' </summary>
    <Fact>
    Public Sub RoTemplateLinesArePricedMergedUpdatedAndDeleted()
        Using conn = Seed.Basic()
            Dim m = NewModule(conn, 1, Seed.Warehouse)
            Dim t As DocumentTemplate_Data = Nothing
            Dim r As String = ""
            Assert.True(m.Template_NewTemplateDocument(DirectRO, t, r), r)
            ' 10 x 20 less 10% and 5, VAT excluded at 7%: discount 25, VAT 12.25, net 175.
            Assert.True(m.Template_AddDocDetailForRODocument(t, Seed.Flour, 10, 1, 20, 5, 10, 1, -1, r), r)
            ' ProductDiscount holds the percentage (10) and ProductDiscountAmount the extra amount
            ' (5). VAT type 1 puts 7% of the net 175 on top, giving 12.25. The row exists before
            ' any save call.
            Assert.Equal({CObj(10D), 20D, 10D, 5D, 12.25D, 175D, 1}, Rows(conn, "SELECT ProductAmount, ProductPricePerUnit, ProductDiscount, ProductDiscountAmount, ProductTax, ProductNetPrice, ProductTaxType FROM DocumentTemplateDetail WHERE TemplateDetailID = 1").Rows(0).ItemArray)

            Dim idx As Integer, isNew As Boolean
            ' Sugar is not yet in the template, so it becomes a new line at list index 1.
            Assert.True(m.Template_AddMaterialInTemplateDocDetailForRODocument(t, Seed.Sugar, 2, 2, 30, 0, 0, 0, idx, isNew, r), r)
            Assert.Equal(1, idx)
            Assert.True(isNew)
            ' The same material and unit again merges: average price (200 + 300) / 20 = 25, the
            ' old discount 25 kept as an amount, the line's VAT type and ordering kept.
            Assert.True(m.Template_AddMaterialInTemplateDocDetailForRODocument(t, Seed.Flour, 10, 1, 30, 0, 0, 0, idx, isNew, r), r)
            Assert.Equal(0, idx)
            Assert.False(isNew)
            ' After the merge, 20 × 25 = 500, less the 25 kept as a discount amount, gives 475
            ' net. VAT at 7% of 475 is 33.25, and the discount percentage drops to 0.
            Assert.Equal({CObj(1), 20D, 25D, 0D, 25D, 33.25D, 475D, 1}, Rows(conn, "SELECT TemplateDetailOrdering, ProductAmount, ProductPricePerUnit, ProductDiscount, ProductDiscountAmount, ProductTax, ProductNetPrice, ProductTaxType FROM DocumentTemplateDetail WHERE TemplateDetailID = 1").Rows(0).ItemArray)
            ' The merge changed flour's line in place, so the list still has two lines.
            Assert.Equal(2, t.TemplateDetailList.Count)

            ' Sugar becomes 3 boxes at 30, VAT included: 90 holds 5.8879 VAT.
            Assert.True(m.Template_UpdateDocDetailForRODocument(t, 1, Seed.Sugar, 3, 2, 30, 0, 0, 2, 2, r), r)
            ' 3 boxes of 12 pieces are 36 small units. With VAT included, 90 × 7 / 107 = 5.8879 is
            ' VAT and 84.1121 is net.
            Assert.Equal({CObj(3D), 36D, 5.8879D, 84.1121D}, Rows(conn, "SELECT ProductAmount, UnitSmallAmount, Round(ProductTax, 4), Round(ProductNetPrice, 4) FROM DocumentTemplateDetail WHERE TemplateDetailID = 2").Rows(0).ItemArray)
            ' The document summary is recomputed after the update as the sum over both lines.
            Assert.Equal(475D + 84.1121D, Math.Round(t.DocSummary.NetPrice, 4))
            Assert.Equal(33.25D + 5.8879D, Math.Round(t.DocSummary.TotalVAT, 4))

            ' The array names the flour line, not a list position, because position 1 would be
            ' sugar. The line goes from the database and from the in-memory list together.
            Assert.True(m.Template_DeleteTemplateDocDetail({1}, t, r), r)
            Assert.Equal(2, CInt(Str(conn, "SELECT Group_Concat(TemplateDetailID) FROM DocumentTemplateDetail")))
            Assert.Equal({Seed.Sugar}, t.TemplateDetailList.Select(Function(d) d.MaterialID))

            ' An unknown material is refused and nothing is written.
            Assert.False(m.Template_AddDocDetailForRODocument(t, 999, 1, 1, 5, 0, 0, 0, -1, r))
            ' Material 999 does not exist, and the refusal comes back as this fixed message.
            Assert.Equal("ไม่พบวัตถุดิบที่เลือก", r)
            ' Neither the database nor the list gained a line for the refused material.
            Assert.Equal(1L, CLng(Scalar(conn, "SELECT Count(*) FROM DocumentTemplateDetail")))
            Assert.Single(t.TemplateDetailList)
        End Using
    End Sub

    ''' <summary>
    ''' Checks how orderings are chosen. A new line goes after the highest ordering so far, a merged
    ''' line keeps its place, and an update takes the ordering it is given.
    ''' </summary>
    <Fact>
    Public Sub TemplateLinesAppendAfterTheHighestOrdering()
        Using conn = Seed.Basic()
            Dim m = NewModule(conn, 1, Seed.Warehouse)
            Dim t As DocumentTemplate_Data = Nothing
            Dim r As String = ""
            Assert.True(m.Template_NewTemplateDocument(Request, t, r), r)
            Dim idx As Integer, isNew As Boolean
            Assert.True(m.Template_AddMaterialInTemplateDocDetailForTransferRequest(t, Seed.Flour, 3, 1, idx, isNew, r), r)
            ' The last argument sets this line's ordering to 5; the -1 used elsewhere lets the
            ' code choose.
            Assert.True(m.Template_AddDocDetailForTransferRequest(t, Seed.Sugar, 1, 2, 5, r), r)
            ' Sugar in unit 1 is a different unit from the box line, so it makes a new line. Its
            ' ordering is 6, one past the highest ordering 5, not one past the line count.
            Assert.True(m.Template_AddMaterialInTemplateDocDetailForTransferRequest(t, Seed.Sugar, 4, 1, idx, isNew, r), r)
            ' Flour again merges into its line, which keeps its place.
            Assert.True(m.Template_AddMaterialInTemplateDocDetailForTransferRequest(t, Seed.Flour, 2, 1, idx, isNew, r), r)
            Assert.Equal("1:1:5,2:5:1,3:6:4", Str(conn, "SELECT Group_Concat(TemplateDetailID, ':', TemplateDetailOrdering, ':', ProductAmount+0e0 ORDER BY TemplateDetailID) FROM DocumentTemplateDetail"))
            ' The ordering of an updated line is the one given.
            Assert.True(m.Template_UpdateDocDetailForTransferRequest(t, 2, Seed.Sugar, 4, 1, 0, r), r)
            Dim loaded As DocumentTemplate_Data = Nothing
            Assert.True(m.Template_LoadTemplateDetail(1, 1, -1, -1, loaded, r), r)
            Assert.Equal({3, 1, 2}, loaded.TemplateDetailList.Select(Function(d) d.DocDetailID))
        End Using
    End Sub

    ''' <summary>
    ''' Covers saving with a date range and default tax type, lock flags, copying to a new template,
    ''' cancelling and reopening, and the status filter of the search.
    ''' </summary>
    <Fact>
    Public Sub SaveAsNewLockCancelAndReopen()
        Using conn = Seed.Basic()
            Dim m = NewModule(conn, 1, Seed.Warehouse)
            Dim t As DocumentTemplate_Data = Nothing
            Dim r As String = ""
            Assert.True(m.Template_NewTemplateDocument(Request, t, r), r)
            Assert.True(m.Template_AddDocDetailForTransferRequest(t, Seed.Flour, 3, 1, -1, r), r)
            Assert.True(m.Template_AddDocDetailForTransferRequest(t, Seed.Sugar, 2, 2, -1, r), r)
            ' This overload stores 2 as the default tax type and the March 2024 range as FromDate
            ' and ToDate, as the copy below shows.
            Assert.True(m.Template_SaveTemplateDataIntoDB(t, "T1", "One", "", 0, 2, #3/1/2024#, #3/31/2024#, r), r)
            Assert.True(m.Template_SaveTemplateLockEditPropertyIntoDB(t, 1, 0, 1, 1, r), r)
            ' The four lock flags are stored in the order given (1, 0, 1, 1) and come back as
            ' signed bytes.
            Assert.Equal({CObj(CSByte(1)), CSByte(0), CSByte(1), CSByte(1)}, Rows(conn, "SELECT LockEditAmount, LockEditPrice, LockEditVATType, LockAddNewDocDetail FROM DocumentTemplate WHERE TemplateID = 1").Rows(0).ItemArray)

            Dim copy As DocumentTemplate_Data = Nothing
            ' The copy is read from template 1 of shop 1 and saved under a new ID with the new
            ' code, name and note.
            Assert.True(m.Template_SaveTemplateAsNewTemplate(Request, 1, 1, "T2", "Two", "copy", copy, r), r)
            Assert.Equal(2, copy.TemplateID)
            Assert.Equal("T2", copy.TemplateCode)
            ' The copy keeps the default tax type, the dates and the lines of its source, but not
            ' its lock flags.
            Assert.Equal(2, copy.DefaultTaxType)
            Assert.Equal(#3/1/2024#, copy.FromDate)
            Assert.Equal(0, copy.TemplateLockProperty.LockEditAmount)
            Assert.Equal({Seed.Flour, Seed.Sugar}, copy.TemplateDetailList.Select(Function(d) d.MaterialID))
            ' The copied lines are written to the database under template 2, not only kept in
            ' memory.
            Assert.Equal(2L, CLng(Scalar(conn, "SELECT Count(*) FROM DocumentTemplateDetail WHERE TemplateID = 2")))

            Assert.True(m.Template_CancelTemplate(t, r), r)
            Assert.Equal(99, t.TemplateStatus)
            ' Cancelling stamps the deleting staff (1) and a delete date.
            Assert.Equal({CObj(99), 1, 0}, Rows(conn, "SELECT TemplateStatus, DeleteStaffID, DeleteDate IS NULL FROM DocumentTemplate WHERE TemplateID = 1").Rows(0).ItemArray)
            ' The status filter separates the two: status 1 finds only the copy, and status 99
            ' only the cancelled template.
            Assert.Equal("2", Ids(m.Template_SearchTemplate(Request, 1)))
            Assert.Equal("1", Ids(m.Template_SearchTemplate(Request, 99)))
            ' The code of a cancelled template is free again.
            Assert.True(m.Template_SaveTemplateDataIntoDB(copy, "T1", "Two", "copy", r), r)

            ' Reopening sets status 1 again and clears both delete stamps.
            Assert.True(m.Template_ChangeCancelTemplateBackToEditStatus(t, 1, r), r)
            Assert.Equal(1, t.TemplateStatus)
            Assert.Equal({CObj(1), 0, 1}, Rows(conn, "SELECT TemplateStatus, DeleteStaffID, DeleteDate IS NULL FROM DocumentTemplate WHERE TemplateID = 1").Rows(0).ItemArray)
        End Using
    End Sub

    ''' <summary>
    ''' Checks which templates a new document may use: shop links and each template's date range
    ''' decide. It also checks how open-ended dates bound a template search.
    ''' </summary>
    <Fact>
    Public Sub ShopLinksAndDatesChooseTheTemplatesForANewDocument()
        Using conn = Seed.Basic()
            AddTemplate(conn, 1, Request, "A")
            AddTemplate(conn, 2, Request, "B")
            ' Template 1 covers all of 2024, while template 2 covers only June 2024.
            Exec(conn, "UPDATE DocumentTemplate SET FromDate = '2024-01-01', ToDate = '2024-12-31' WHERE TemplateID = 1;" &
                       "UPDATE DocumentTemplate SET FromDate = '2024-06-01', ToDate = '2024-06-30' WHERE TemplateID = 2")
            Dim m = NewModule(conn, 1, Seed.Warehouse)
            Dim r As String = ""
            ' The link list is parsed leniently: spaces are ignored, "x" is skipped and the
            ' repeated 3 is stored once. Template 1 ends up linked to inventories 2 and 3.
            Assert.True(m.Template_UpdateTemplateShopLink(1, 1, "3, x,2,3", r), r)
            Assert.True(m.Template_UpdateTemplateShopLink(2, 1, "3", r), r)
            Assert.Equal("1:2,1:3,2:3", Str(conn, "SELECT Group_Concat(TemplateID, ':', InventoryID ORDER BY TemplateID, InventoryID) FROM DocumentTemplateShopLink"))

            ' On 1 March only template 1 is in range, whatever the links.
            Assert.Equal("1", Ids(m.Template_SearchTemplateForNewDocument(Request, #3/1/2024#, Seed.ShopA, 1)))
            ' Shop B is linked to both templates, and 15 June lies in both ranges.
            Assert.Equal("1,2", Ids(m.Template_SearchTemplateForNewDocument(Request, #6/15/2024#, Seed.ShopB, 1)))
            ' On the same date, shop A gets only template 1, because template 2 is linked only to
            ' inventory 3.
            Assert.Equal("1", Ids(m.Template_SearchTemplateForNewDocument(Request, #6/15/2024#, Seed.ShopA, -1)))
            ' 1 January 2025 is after both templates' end dates.
            Assert.Equal("", Ids(m.Template_SearchTemplateForNewDocument(Request, #1/1/2025#, Seed.ShopB, 1)))
            ' The head office (inventory 1) sees every template.
            Assert.Equal("1,2", Ids(m.Template_SearchTemplate(Request, #1/1/2024#, #12/31/2024#, Seed.Warehouse, 1)))
            ' Only a start or only an end date bounds the search on that side alone.
            Assert.Equal("1", Ids(m.Template_SearchTemplate(Request, #7/1/2024#, Nothing, Seed.Warehouse, 1)))
            ' With only an end date, templates starting on or before 1 March qualify: template 1
            ' starts in January, template 2 in June. On the line above, only a start date of 1
            ' July keeps template 1, which ends in December, and drops template 2, which ends 30
            ' June.
            Assert.Equal("1", Ids(m.Template_SearchTemplate(Request, Nothing, #3/1/2024#, Seed.Warehouse, 1)))

            ' An empty list removes every link of the template.
            Assert.True(m.Template_UpdateTemplateShopLink(2, 1, "", r), r)
            Assert.Equal(0L, CLng(Scalar(conn, "SELECT Count(*) FROM DocumentTemplateShopLink WHERE TemplateID = 2")))
        End Using
    End Sub

    ''' <summary>
    ''' Checks holding and releasing a template. Loading can mark a template as held by a staff
    ''' member, and leaving it clears that mark. Leaving also stamps an update only when something
    ''' was changed.
    ''' </summary>
    <Fact>
    Public Sub LoadingHoldsATemplateAndLeavingReleasesIt()
        Using conn = Seed.Basic()
            AddTemplate(conn, 1, Request, "A")
            AddTemplate(conn, 2, Request, "B")
            Dim m = NewModule(conn, 1, Seed.Warehouse)
            Dim t As DocumentTemplate_Data = Nothing
            Dim r As String = ""
            Assert.True(m.Template_LoadTemplateDetail(1, 1, -1, -1, t, r), r)
            ' Passing 1 in the last two arguments marks template 2 as held by staff 1. Template 1,
            ' loaded with -1, stays at 0.
            Assert.True(m.Template_LoadTemplateDetail(2, 1, 1, 1, t, r), r)
            Assert.Equal("1:0,2:1", Str(conn, "SELECT Group_Concat(TemplateID, ':', CurrentAccessStaff ORDER BY TemplateID) FROM DocumentTemplate"))

            ' Leaving an unchanged template only releases it.
            Exec(conn, "UPDATE DocumentTemplate SET UpdateStaffID = 0")
            Assert.True(m.Template_ExitTemplate(t))
            ' UpdateStaffID stays 0 because nothing in the template was changed.
            Assert.Equal({CObj(0), 0}, Rows(conn, "SELECT CurrentAccessStaff, UpdateStaffID FROM DocumentTemplate WHERE TemplateID = 2").Rows(0).ItemArray)
            ' Leaving a changed one also stamps who changed it.
            Assert.True(m.Template_LoadTemplateDetail(2, 1, -1, -1, t, r), r)
            ' Deleting a line counts as a change to the template, so the next exit records an
            ' update.
            Assert.True(m.Template_DeleteTemplateDocDetail({1}, t, r), r)
            Assert.True(m.Template_ExitTemplate(t))
            ' On exit the hold is cleared, staff 1 is recorded as the updater and an update date
            ' is set.
            Assert.Equal({CObj(0), 1, 0}, Rows(conn, "SELECT CurrentAccessStaff, UpdateStaffID, UpdateDate IS NULL FROM DocumentTemplate WHERE TemplateID = 2").Rows(0).ItemArray)
            ' The change flag is cleared on exit, so a second exit would not stamp the template
            ' again.
            Assert.False(t.ChangeUpdateDate)
        End Using
    End Sub

    ''' <summary>
    ''' A document type has templates only when the feature's program property is set and a setting
    ''' row exists for that type. The add/reduce check also needs a setting row for a type flagged
    ''' IsAddReduceDoc.
    ''' </summary>
    <Fact>
    Public Sub HasTemplateFollowsTheFeatureAndTheSettings()
        Using conn = Seed.Basic()
            Exec(conn, "INSERT INTO DocumentTemplateSetting (DocumentTypeID) VALUES (17); UPDATE DocumentType SET IsAddReduceDoc = 1 WHERE DocumentTypeID = 58")
            ' This module is built before the property row exists, so both checks are False even
            ' though type 17 already has a setting row.
            Dim off = NewModule(conn, 1, Seed.Warehouse)
            Assert.False(off.HasTemplateForThisDocumentType(Request))
            Assert.False(off.HasTemplateForAddReduceDocumentType())

            Exec(conn, "INSERT INTO ProgramPropertyValue (ProgramTypeID, PropertyID, KeyID, PropertyValue, PropertyTextValue) VALUES (3, 104, 1, 1, '')")
            ' A fresh module is built after the property row has been added.
            Dim m = NewModule(conn, 1, Seed.Warehouse)
            Assert.True(m.HasTemplateForThisDocumentType(Request))
            ' Transfer has no setting row, so it has no templates even with the feature on.
            Assert.False(m.HasTemplateForThisDocumentType(Transfer))
            Assert.False(m.HasTemplateForAddReduceDocumentType())
            Exec(conn, "INSERT INTO DocumentTemplateSetting (DocumentTypeID) VALUES (58)")
            ' The same module now answers True, so this check reads the setting table at call
            ' time.
            Assert.True(m.HasTemplateForAddReduceDocumentType())
        End Using
    End Sub

    ''' <summary>
    ''' Makes request, PO and transfer documents from templates. Their lines go into DocDetailTemp.
    ''' A template line whose unit is no longer valid stops the whole document.
    ''' </summary>
    <Fact>
    Public Sub DocumentsAreMadeFromATemplate()
        Using conn = Seed.Basic()
            AddTemplate(conn, 1, Request, "A")
            Dim m = NewModule(conn, 1, Seed.Warehouse)
            Dim doc As Document_Data = Nothing
            Dim r As String = ""
            Assert.True(m.NewRequestDocumentFromTemplate(Request, Seed.ShopA, Seed.Warehouse, #5/2/2024#, 1, 1, False, doc, r), r)
            ' The document takes the template's note as its remark and records which template and
            ' shop it came from.
            Assert.Equal({CObj(Request), Seed.ShopA, Seed.Warehouse, "note A", 1, 1}, Rows(conn, "SELECT DocumentTypeID, ProductLevelID, ToInvID, Remark, FromTemplateID, FromTemplateShopID FROM Document WHERE DocumentID = " & doc.DocumentID).Rows(0).ItemArray)
            ' A request copies amounts and units but not prices: flour's template price of 20
            ' becomes 0.
            Assert.Equal("101:3:1:3:0,102:2:2:24:0", Str(conn, "SELECT Group_Concat(ProductID, ':', ProductAmount+0e0, ':', UnitID, ':', UnitSmallAmount+0e0, ':', ProductPricePerUnit+0e0 ORDER BY DocDetailID) FROM DocDetailTemp WHERE DocumentID = " & doc.DocumentID))
            Assert.Equal(2, doc.DocDetailList.Count)
            ' For refilling stock the amounts fill each material up to its maximum, in whole units
            ' of the template line: flour 30 less 12 in stock, sugar 50 pieces as 5 boxes.
            Exec(conn, "UPDATE Materials SET MaximumForRefillStock = 30 WHERE MaterialID = 101; UPDATE Materials SET MaximumForRefillStock = 50 WHERE MaterialID = 102;" &
                       "INSERT INTO Document (DocumentID, ShopID, ProductLevelID, DocumentTypeID, DocumentStatus, DocumentDate) VALUES (900, 2, 2, 39, 2, CURDATE());" &
                       "INSERT INTO DocDetail (DocDetailID, DocumentID, ShopID, ProductID, ProductAmount, UnitID, UnitSmallAmount) VALUES (1, 900, 2, 101, 12, 1, 12)")
            ' Stock of 12 flour comes from the seeded receiving document at shop 2. Sugar has
            ' none.
            Assert.True(m.NewRequestDocumentFromTemplate(Request, Seed.ShopA, Seed.Warehouse, #5/2/2024#, 1, 1, True, doc, r), r)
            ' Flour needs 30 − 12 = 18 pieces. Sugar needs 50 pieces, and 4 boxes would be only
            ' 48, so it rounds up to 5 boxes, or 60 pieces.
            Assert.Equal("101:18:18,102:5:60", Str(conn, "SELECT Group_Concat(ProductID, ':', ProductAmount+0e0, ':', UnitSmallAmount+0e0 ORDER BY DocDetailID) FROM DocDetailTemp WHERE DocumentID = " & doc.DocumentID))

            ' A PO takes the template prices: 3 x 20 with 7% VAT on top.
            AddTemplate(conn, 2, PO, "P")
            Assert.True(m.NewPODirectRODocumentFromTemplate(PO, Seed.Warehouse, #5/2/2024#, 2, 1, doc, r), r)
            ' Flour is VAT type 1, so 7% of 60 = 4.2 goes on top, and the net price stays 60.
            ' Sugar's template price of 0 gives zero throughout.
            Assert.Equal("101:3:20:4.2:60,102:2:0:0:0", Str(conn, "SELECT Group_Concat(ProductID, ':', ProductAmount+0e0, ':', ProductPricePerUnit+0e0, ':', ProductTax+0e0, ':', ProductNetPrice+0e0 ORDER BY DocDetailID) FROM DocDetailTemp WHERE DocumentID = " & doc.DocumentID))

            AddTemplate(conn, 3, Transfer, "X")
            Assert.True(m.NewTransferDocumentFromTemplate(Transfer, Seed.Warehouse, 3, 1, doc, r), r)
            ' Both template lines end up on the transfer's detail rows, matched by document and
            ' shop.
            Assert.Equal({CObj(Transfer), 3, 2L}, Rows(conn, "SELECT DocumentTypeID, FromTemplateID, (SELECT Count(*) FROM DocDetailTemp dd WHERE dd.DocumentID = d.DocumentID AND dd.ShopID = d.ShopID) FROM Document d WHERE DocumentID = " & doc.DocumentID).Rows(0).ItemArray)

            ' A template line whose unit the material no longer has makes no document.
            Dim before As Long = CLng(Scalar(conn, "SELECT Count(*) FROM Document"))
            ' Marking the box unit ratio deleted leaves sugar's box line with no valid unit.
            Exec(conn, "UPDATE UnitRatio SET Deleted = 1 WHERE UnitLargeID = 2")
            Assert.False(m.NewRequestDocumentFromTemplate(Request, Seed.ShopA, Seed.Warehouse, #5/2/2024#, 1, 1, False, doc, r))
            Assert.StartsWith("Selected unit For this material (M002:Sugar)", r)
            ' The refusal creates no Document row at all; the count is the same as before the
            ' call.
            Assert.Equal(before, CLng(Scalar(conn, "SELECT Count(*) FROM Document")))
        End Using
    End Sub
End Class
