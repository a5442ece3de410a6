''' <summary>
''' J15 pick materials into a document (MaterialWithDocDetail_*), J27 copy lines from another
''' document and clone a document.
''' </summary>
Public Class DocumentPickCopyTests
    ''' <summary>
    ''' One base date, ten days before today. Every document date, due date and expected header
    ''' value in this class is built from it, so assertions compare against the same Date the saves
    ''' received.
    ''' </summary>
    Private Shared ReadOnly Day As Date = Today.AddDays(-10)

    ''' <summary>Sugar shows in boxes (unit 2) in documents of the type.</summary>
    Private Shared Sub SugarInBoxes(conn As MySqlConnection, docType As Integer)
        ' Adds two settings for material 102 in the given document type under setting group 1.
        ' Unit 2 over small unit 1 is marked default, and unit 1 over itself is not. With these
        ' rows, pick lists for that type show sugar in unit 2, whose ratio to the small unit is 12
        ' (checked through UnitSmallRatio below).
        Exec(conn, "INSERT INTO MaterialDocumentTypeUnitSetting (SettingGroupID, DocumentTypeID, MaterialID, SelectUnitLargeID, UnitSmallID, IsDefault) VALUES (1," & docType & ",102,2,1,1),(1," & docType & ",102,1,1,0)")
    End Sub

    ''' <summary>
    ''' Reads a document's lines from the named table in DocDetailID order, the order they were
    ''' written, as "ProductID UnitID ProductAmount UnitSmallAmount ProductPricePerUnit". Decimals
    ''' go through "0.##", so a stored 10.0000 reads "10" and 2 boxes of sugar at 60 read "102 2 2
    ''' 24 60".
    ''' </summary>
    Private Shared Function Lines(conn As MySqlConnection, table As String, d As Document_Data) As String()
        Return Rows(conn, "SELECT ProductID, UnitID, ProductAmount, UnitSmallAmount, ProductPricePerUnit FROM " & table & " WHERE DocumentID = " & d.DocumentID & " AND ShopID = " & d.DocumentShopID & " ORDER BY DocDetailID").Rows _
            .Cast(Of DataRow).Select(Function(x) String.Join(" ", x.ItemArray.Select(Function(o) If(TypeOf o Is Decimal, CDec(o).ToString("0.##"), o.ToString())))).ToArray()
    End Function

    ''' <summary>A saved PO of flour 10 pieces at 5 and sugar 2 boxes at 60, due in 30 days.</summary>
    Private Shared Function SavedPO(m As POSInventoryJALLABEXModule) As Document_Data
        Dim po As Document_Data = Nothing
        Dim r As String = ""
        Assert.True(m.NewPODirectRODocument(1, Seed.Warehouse, po, r), r)
        Assert.True(m.AddDocDetailForRODocument(po, Seed.Flour, 10, 1, 5D, 0, 0, 1, r), r)
        Assert.True(m.AddDocDetailForRODocument(po, Seed.Sugar, 2, 2, 60D, 0, 0, 1, r), r)
        ' The header values passed here are read back from the cloned header in the clone test:
        ' payment term 1, 30 credit days, due Day + 30, remark "weekly" and invoice ref "Q1". Each
        ' call reports failure through r, which Assert.True shows as its message.
        Assert.True(m.SavePODocumentDataIntoDB(po, Seed.Warehouse, Day, 1, 30, Day.AddDays(30), 0, 0, 0, "weekly", "Q1", r), r)
        Return po
    End Function

    ''' <summary>
    ''' A type-3 transfer holds 4 pieces of flour. The pick list for "101, 102" has one entry per
    ''' listed material. Flour carries the document's 4 in unit 1, and sugar, which is not on the
    ''' document, carries 0 in its default unit 2.
    ''' </summary>
    <Fact>
    Public Sub PickedMaterialsBecomeLinesInTheirDisplayUnit_ZeroDeletesALineAndAddsNothing()
        Using conn = Seed.Basic()
            SugarInBoxes(conn, 3)
            Dim m = NewModule(conn, 1, Seed.Warehouse)
            Dim r As String = ""
            Dim d As Document_Data = Nothing
            Assert.True(m.NewTransferDocument(3, Seed.Warehouse, d, r), r)
            Assert.True(m.AddDocDetailForTransferRequest(d, Seed.Flour, 4, 1, r), r)

            Dim picks As List(Of MaterialWithDocDetail_Data) = Nothing
            Assert.True(m.MaterialWithDocDetail_ListSelectMaterialDetail("101, 102", d, picks, r), r)
            Assert.Equal({"101 4 1", "102 0 2"}, picks.Select(Function(p) p.MaterialData.MaterialID & " " & p.Amount.ToString("0.##") & " " & p.UnitData.UnitLargeID).ToArray())
            Assert.Equal(12D, picks(1).UnitData.UnitSmallRatio)

            ' A zero amount for a material the document does not hold writes nothing.
            Dim refresh As Boolean = True
            ' Saving a single pick with amount 0 for a material the document lacks changes no row.
            Assert.True(m.MaterialWithDocDetail_UpdateMaterialWithDocDetailToDatabase(picks(1), d, refresh, r), r)
            ' The flag is turned False when nothing was written, and the table still holds only
            ' the 4 pieces of flour.
            Assert.False(refresh)
            Assert.Equal({"101 1 4 4 0"}, Lines(conn, "DocDetailTemp", d))

            ' Setting flour to 0 and sugar to 2 before the list save deletes the flour line and
            ' writes sugar as 2 boxes, 2 × 12 = 24 small units. The price is 0 because transfer
            ' lines are added without one.
            m.MaterialWithDocDetail_UpdateMaterialWithDocDetailForTransferRequest(picks(0), 0)
            m.MaterialWithDocDetail_UpdateMaterialWithDocDetailForTransferRequest(picks(1), 2)
            Assert.True(m.MaterialWithDocDetail_UpdateMaterialWithDocDetailToDatabase(picks, d, refresh, r), r)
            ' Refresh comes back True, and DocDetailList is rebuilt to hold only the sugar line
            ' with its 24 small units.
            Assert.True(refresh)
            Assert.Equal({"102 2 2 24 0"}, Lines(conn, "DocDetailTemp", d))
            Assert.Equal({Seed.Sugar}, d.DocDetailList.Select(Function(l) l.MaterialID).ToArray())
            Assert.Equal(24D, d.DocDetailList(0).UnitSmallAmount)
        End Using
    End Sub

    ''' <summary>
    ''' A type-39 direct RO takes sugar as 24 pieces at 5 in unit 1. The pick list converts to the
    ''' unit-2 display: 24 / 12 = 2 boxes and 5 × 12 = 60 per box.
    ''' </summary>
    <Fact>
    Public Sub PickListShowsLinesAndLastOrderInTheDisplayUnit_AndSavesOnlyTheListedIndexes()
        Using conn = Seed.Basic()
            SugarInBoxes(conn, 39)
            Dim m = NewModule(conn, 1, Seed.Warehouse)
            Dim r As String = ""
            Dim d As Document_Data = Nothing
            Assert.True(m.NewPODirectRODocument(39, Seed.Warehouse, d, r), r)
            Assert.True(m.AddDocDetailForRODocument(d, Seed.Flour, 10, 1, 5D, 0, 0, 0, r), r)
            Assert.True(m.AddDocDetailForRODocument(d, Seed.Sugar, 24, 1, 5D, 0, 0, 0, r), r)

            ' 24 pieces at 5 show as 2 boxes at 60.
            Dim picks As List(Of MaterialWithDocDetail_Data) = Nothing
            Assert.True(m.MaterialWithDocDetail_ListSelectMaterialDetail("101, 102", d, picks, r), r)
            Assert.Equal({"10 5", "2 60"}, picks.Select(Function(p) p.Amount.ToString("0.##") & " " & p.PricePerUnit.ToString("0.##")).ToArray())

            ' Both picks are changed, but the save receives only index {1}. Flour therefore keeps
            ' 10 at 5 in the table, while sugar's line becomes 3 boxes = 3 × 12 = 36 small units
            ' at 50.
            m.MaterialWithDocDetail_UpdateMaterialWithDocDetailForJALLABEX(picks(0), 12, 4D, 48D, 0, 0, 0, 0, 0, 48D)
            m.MaterialWithDocDetail_UpdateMaterialWithDocDetailForJALLABEX(picks(1), 3, 50D, 150D, 0, 0, 0, 0, 0, 150D)
            Dim refresh As Boolean
            Assert.True(m.MaterialWithDocDetail_UpdateMaterialWithDocDetailToDatabase(picks, {1}, d, refresh, r), r)
            Assert.Equal({"101 1 10 10 5", "102 2 3 36 50"}, Lines(conn, "DocDetailTemp", d))

            ' After the save and approval, a new document of the same type lists both materials at
            ' amount 0. The last approved order is shown in the display unit: flour 10 for a net
            ' 10 × 5 = 50, sugar 3 boxes for 3 × 50 = 150, both dated Day.
            Assert.True(m.SaveDirectRODocumentDataIntoDB(d, Seed.Warehouse, Day, 0, 0, 0, "", "", r), r)
            Assert.True(m.ApproveDirectRODocumentData(d, Day, r), r)
            Dim e As Document_Data = Nothing
            Assert.True(m.NewPODirectRODocument(39, Seed.Warehouse, e, r), r)
            Assert.True(m.MaterialWithDocDetail_ListSelectMaterialDetail("101, 102", e, picks, r), r)
            Assert.Equal({"0 10 50", "0 3 150"}, picks.Select(Function(p) p.Amount.ToString("0.##") & " " & p.UnitData.LastAmount.ToString("0.##") & " " & p.UnitData.LastNetPrice.ToString("0.##")).ToArray())
            Assert.Equal(Day, picks(1).UnitData.LastDate)
        End Using
    End Sub

    ''' <summary>
    ''' The clone gets a new DocumentID and sits in the temp table with both lines. Its header keeps
    ''' type, term, credit days, remark and invoice ref from the source, and takes the new date Day
    ''' + 7. The due date stays at Day + 30 instead of moving with the date, and status and number
    ''' restart at 0.
    ''' </summary>
    <Fact>
    Public Sub CloneMakesANewWorkingCopyWithTheHeaderAndLines_MissingSourceIsRefused()
        Using conn = Seed.Basic()
            Dim m = NewModule(conn, 1, Seed.Warehouse)
            Dim r As String = ""
            Dim po = SavedPO(m)
            Dim c As Document_Data = Nothing
            Assert.True(m.CloneDocument(po.DocumentID, po.DocumentShopID, 1, Day.AddDays(7), False, c, r), r)
            Assert.NotEqual(po.DocumentID, c.DocumentID)
            Assert.True(c.thisDocumentInTemp)
            Assert.Equal(2, c.DocDetailList.Count)
            Assert.Equal(String.Join(" ", {"1", "0", "0", Day.AddDays(7).ToString(), "1", "30", Day.AddDays(30).ToString(), "weekly", "Q1"}),
                         String.Join(" ", Rows(conn, "SELECT DocumentTypeID, DocumentStatus, DocumentNumber, DocumentDate, TermOfPayment, CreditDay, DueDate, Remark, InvoiceRef FROM Document WHERE DocumentID = " & c.DocumentID).Rows(0).ItemArray))
            Assert.Equal({"101 1 10 10 5", "102 2 2 24 60"}, Lines(conn, "DocDetailTemp", c))

            ' Counting Document rows before and after the call shows that a refused clone of
            ' missing document 999 writes no header.
            Dim documents As Object = Scalar(conn, "SELECT COUNT(*) FROM Document")
            Dim missing As Document_Data = Nothing
            Assert.False(m.CloneDocument(999, 1, 1, Day, False, missing, r))
            Assert.Equal("Document Not Found.", r)
            Assert.Equal(documents, Scalar(conn, "SELECT COUNT(*) FROM Document"))
        End Using
    End Sub

    <Fact>
    Public Sub CopyReplacesTheDocumentsLinesAndCanKeepOnlyTheMaterials()
        Using conn = Seed.Basic()
            Dim m = NewModule(conn, 1, Seed.Warehouse)
            Dim r As String = ""
            Dim po = SavedPO(m)
            Dim e As Document_Data = Nothing
            Assert.True(m.NewPODirectRODocument(1, Seed.Warehouse, e, r), r)
            Assert.True(m.AddDocDetailForRODocument(e, Seed.Sugar, 5, 1, 5D, 0, 0, 1, r), r)

            ' The copy replaces e's own 5-piece sugar line with the PO's two lines instead of
            ' adding to it, and updates e.DocDetailList too.
            Assert.True(m.CopyDocDetailFromOtherDocument(po.DocumentID, po.DocumentShopID, False, e, r), r)
            Assert.Equal({"101 1 10 10 5", "102 2 2 24 60"}, Lines(conn, "DocDetailTemp", e))
            Assert.Equal({10D, 2D}, e.DocDetailList.Select(Function(l) l.Amount).ToArray())

            ' With the flag True, a second copy again replaces the lines. It keeps material, unit
            ' and price but sets ProductAmount and UnitSmallAmount to 0.
            Assert.True(m.CopyDocDetailFromOtherDocument(po.DocumentID, po.DocumentShopID, True, e, r), r)
            Assert.Equal({"101 1 0 0 5", "102 2 0 0 60"}, Lines(conn, "DocDetailTemp", e))
        End Using
    End Sub

    <Fact>
    Public Sub CloneOfADocumentFromATemplateBringsBackTheTemplateLinesItLacks()
        Using conn = Seed.Basic()
            ' Template 1 for type 1 lists flour as 6 pieces at 5 and sugar as 1 box (12 small
            ' units) at 60.
            Exec(conn, "INSERT INTO DocumentTemplate (TemplateID, TemplateShopID, DocumentTypeID, TemplateCode, TemplateName, TemplateStatus) VALUES (1,1,1,'T1','Weekly',1);" &
                 "INSERT INTO DocumentTemplateDetail (TemplateDetailID, TemplateID, TemplateShopID, ProductID, ProductAmount, ProductPricePerUnit, UnitID, UnitSmallID, UnitName, UnitSmallAmount, ProductNetPrice) VALUES " &
                 "(1,1,1,101,6,5,1,1,'piece',6,30),(2,1,1,102,1,60,2,1,'box',12,60)")
            Dim m = NewModule(conn, 1, Seed.Warehouse)
            Dim r As String = ""
            Dim d As Document_Data = Nothing
            Assert.True(m.NewPODirectRODocumentFromTemplate(1, Seed.Warehouse, Day, 1, 1, d, r), r)
            ' The document drops the flour of its template and adds sugar in pieces.
            Assert.True(m.DeleteDocDetail({d.DocDetailList(0).DocDetailID}, d, r), r)
            Assert.True(m.AddDocDetailForRODocument(d, Seed.Sugar, 5, 1, 5D, 0, 0, 1, r), r)
            Assert.True(m.SavePODocumentDataIntoDB(d, Seed.Warehouse, Day, 1, 30, Day.AddDays(30), 0, 0, 0, "", "", r), r)

            Dim c As Document_Data = Nothing
            ' The clone carries FromTemplateID and FromTemplateShopID from the source.
            Assert.True(m.CloneDocument(d.DocumentID, d.DocumentShopID, 1, Day.AddDays(7), False, c, r), r)
            Assert.Equal("1 1", String.Join(" ", Rows(conn, "SELECT FromTemplateID, FromTemplateShopID FROM Document WHERE DocumentID = " & c.DocumentID).Rows(0).ItemArray))
            ' The template's flour line, 6 at 5, comes back in the clone. Sugar stays as two
            ' separate lines, the template's box and the added pieces, because the same material
            ' in another unit is its own line.
            Assert.Equal({"101 1 6 6 5", "102 2 1 12 60", "102 1 5 5 5"}, Lines(conn, "DocDetailTemp", c))
        End Using
    End Sub
End Class
