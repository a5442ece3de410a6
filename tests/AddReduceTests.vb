''' <summary>J32: add/reduce documents.</summary>
Public Class AddReduceTests

    ''' <summary>
    ''' The schema ships no add/reduce types, so these are added for every shop in both languages:
    ''' 70 waste (reduce), 71 found and 72 gift (add), and 73, an add type hidden from search.
    ''' Shop A received 100 flour for 500 and 10 sugar for 200 on 1 March; waste documents take
    ''' the average cost (program property 118).
    ''' </summary>
    Private Shared Function SeedAddReduce() As MySqlConnection
        Dim conn As MySqlConnection = Seed.Basic()
        ' The cross join writes one row for each product level, each of the two language IDs and
        ' each of the four types, so every level gets eight rows. IsAddReduceDoc is 1 on all of
        ' them; only the sign of MovementInStock and ShowOnSearch tell them apart. Receipt 9 gives
        ' shop 2 flour at 500 / 100 = 5 and sugar at 200 / 10 = 20 a piece.
        Exec(conn, "INSERT INTO DocumentType (DocumentTypeID, ShopID, ComputerID, LangID, DocumentTypeName, DocumentTypeHeader, MovementInStock, IsAddReduceDoc, ShowOnSearch) " &
            "SELECT t.id, p.ProductLevelID, 0, l.id, t.name, t.header, t.movement, 1, t.shown FROM ProductLevel p, (SELECT 1 id UNION SELECT 2) l, " &
            "(SELECT 70 id, 'Waste' name, 'WS' header, -1 movement, 1 shown UNION SELECT 71, 'Found', 'FD', 1, 1 UNION SELECT 72, 'Gift', 'GF', 1, 1 UNION SELECT 73, 'Hidden', 'HD', 1, 0) t;" &
            "INSERT INTO Document (DocumentID, ShopID, DocumentTypeID, DocumentStatus, DocumentDate, ProductLevelID, ToInvID) VALUES (9, 2, 39, 2, '2024-03-01', 2, 2);" &
            "INSERT INTO DocDetail (DocDetailID, DocumentID, ShopID, ProductID, ProductUnit, ProductAmount, UnitID, UnitName, UnitSmallAmount, ProductNetPrice) VALUES " &
            "(1, 9, 2, 101, 1, 100, 1, 'piece', 100, 500), (2, 9, 2, 102, 1, 10, 1, 'piece', 10, 200);" &
            "INSERT INTO ProgramPropertyValue (ProgramTypeID, PropertyID, KeyID, PropertyValue, PropertyTextValue) VALUES (3, 118, 1, 0, '70')")
        Return conn
    End Function

    <Fact>
    Public Sub AddReduceTypesGetTheirFormAndAreListedByMovement()
        Using conn = SeedAddReduce()
            Dim m = NewModule(conn, 1, Seed.ShopA)
            ' Run twice: the second run finds nothing left to add.
            m.AddReduce_CheckAndAutoAddDocumentTypeProperty()
            m.AddReduce_CheckAndAutoAddDocumentTypeProperty()
            ' There is exactly one pair per type, so the second run wrote no duplicates; each
            ' add/reduce type gets form 14.
            Assert.Equal("70:14,71:14,72:14,73:14", String.Join(",", Rows(conn, "SELECT DocumentTypeID, DocumentFormID FROM DocumentTypeProperty WHERE DocumentTypeID >= 70 ORDER BY DocumentTypeID").Rows.Cast(Of DataRow)().Select(Function(r) r(0) & ":" & r(1))))
            Assert.Equal(Document_Data.DocumentFormType.Form_AddReduceDocument, m.Document_GetDocumentTypeForm(70))

            Dim types As List(Of AddReduceDocumentType_Data) = Nothing
            ' rt starts as "x", so the next checks prove that a successful call empties it.
            Dim rt As String = "x"
            Assert.True(m.AddReduce_ListAddDocumentType(Nothing, types, rt), rt)
            Assert.Equal("", rt)
            ' Only types with a positive movement and ShowOnSearch 1 come back, in the order 71,
            ' 72; type 73 adds stock but is left out.
            Assert.Equal({71, 72}, types.Select(Function(t) t.DocumentTypeID).ToArray())
            Assert.Equal({"Found", "Gift"}, types.Select(Function(t) t.DocumentTypeName).ToArray())
            ' The same list variable is refilled, not appended to, and only the reduce type 70
            ' remains.
            Assert.True(m.AddReduce_ListReduceDocumentType(Nothing, types, rt), rt)
            Assert.Equal({70}, types.Select(Function(t) t.DocumentTypeID).ToArray())
            Assert.Equal(-1, types(0).MovementInStock)
        End Using
    End Sub

    <Fact>
    Public Sub WasteDocumentGetsItsLinesAndIsApprovedAtAverageCost()
        Using conn = SeedAddReduce()
            Dim m = NewModule(conn, 1, Seed.ShopA)
            m.AddReduce_CheckAndAutoAddDocumentTypeProperty()
            Dim doc As Document_Data = Nothing
            Dim rt As String = ""
            ' The document row is written at once, so it can be read back before any save.
            Assert.True(m.AddReduce_NewDocument(70, Seed.ShopA, doc, rt), rt)
            Assert.Equal(Document_Data.DocumentFormType.Form_AddReduceDocument, doc.DocumentForm)
            Dim row As DataRow = Rows(conn, "SELECT * FROM Document WHERE DocumentID = " & doc.DocumentID & " AND ShopID = " & doc.DocumentShopID).Rows(0)
            Assert.Equal(70, CInt(row("DocumentTypeID")))
            Assert.Equal(Seed.ShopA, CInt(row("ProductLevelID")))
            ' The product level and the receiving inventory are both the shop the document is made
            ' in.
            Assert.Equal(Seed.ShopA, CInt(row("ToInvID")))

            ' Flour 3 then 2 more on the same line, set to 4 by index; one box of sugar with its
            ' supplier code and extras.
            Dim index As Integer, isNew As Boolean
            ' The first add of a material opens a new line and reports this through isNew; index
            ' receives the line's position.
            Assert.True(m.AddReduce_AddMaterialInDocDetail(doc, Seed.Flour, 3, 1, index, isNew, rt), rt)
            Assert.True(isNew)
            ' Adding the same material in the same unit merges into the line at index 0, so the
            ' amount becomes 3 + 2 = 5 instead of a second line appearing.
            Assert.True(m.AddReduce_AddMaterialInDocDetail(doc, Seed.Flour, 2, 1, index, isNew, rt), rt)
            Assert.False(isNew)
            Assert.Equal(0, index)
            Assert.Equal(5D, doc.DocDetailList(0).Amount)
            ' Unit 2 is the box; DocDetailTemp later shows 12 pieces for this one box, with
            ' supplier code S-9 and extra text "lot 7".
            Assert.True(m.AddReduce_AddDocDetail(doc, Seed.Sugar, 1, 2, "S-9", 0, 0, 1.5D, 0, 0, 0, 0, "lot 7", "", "", "", "", rt), rt)
            ' Updating by index replaces the amount, so flour goes from 5 to 4, not to 9.
            Assert.True(m.AddReduce_UpdateDocDetail(doc, 0, Seed.Flour, 4, 1, rt), rt)
            ' An unknown material is refused and adds nothing.
            Assert.False(m.AddReduce_AddDocDetail(doc, 999, 1, 1, rt))
            ' A refused line leaves an error text in rt, and the list keeps its two lines.
            Assert.NotEqual("", rt)
            Assert.Equal(2, doc.DocDetailList.Count)
            ' Unsaved lines live in DocDetailTemp. Each entry is material, amount, amount in small
            ' units, supplier code and first extra text, so flour shows an empty code and text.
            Assert.Equal("101:4:4::,102:1:12:S-9:lot 7", String.Join(",", Rows(conn, "SELECT ProductID, ProductAmount, UnitSmallAmount, SupplierMaterialCode, ExtraText1 FROM DocDetailTemp WHERE DocumentID = " & doc.DocumentID & " ORDER BY DocDetailID").Rows.Cast(Of DataRow)() _
                .Select(Function(r) r(0) & ":" & CDec(r(1)).ToString("0.##") & ":" & CDec(r(2)).ToString("0.##") & ":" & r(3) & ":" & r(4))))

            ' The add/reduce document is saved through the same routine as transfer and request
            ' documents, dated 10 March with the remark "spoilt".
            Assert.True(m.SaveTransferOrRequestDocumentDataIntoDB(doc, Seed.ShopA, 0, New Date(2024, 3, 10), "spoilt", Nothing, "", rt), rt)
            ' Approved on behalf of staff 2 by staff 1.
            Assert.True(m.AddReduce_ApproveDocumentData(doc, New Date(2024, 3, 11), 2, rt), rt)
            Assert.Equal("", rt)
            Assert.Equal(2, doc.DocumentStatus)
            Assert.Equal(2, doc.ApproveDocStaffID)
            row = Rows(conn, "SELECT * FROM Document WHERE DocumentID = " & doc.DocumentID & " AND ShopID = " & doc.DocumentShopID).Rows(0)
            Assert.Equal(2, CInt(row("DocumentStatus")))
            ' The approval date replaces the 10 March save date on the stored document.
            Assert.Equal(New Date(2024, 3, 11), CDate(row("DocumentDate")))
            Assert.Equal(2, CInt(row("ApproveBy")))
            ' March average cost in shop A: flour 5, sugar 20 a piece (a box is 12).
            Assert.Equal("101:5:20,102:240:240", String.Join(",", Rows(conn, "SELECT ProductID, ProductPricePerUnit, ProductNetPrice FROM DocDetail WHERE DocumentID = " & doc.DocumentID & " ORDER BY DocDetailID").Rows.Cast(Of DataRow)() _
                .Select(Function(r) r(0) & ":" & CDec(r(1)).ToString("0.##") & ":" & CDec(r(2)).ToString("0.##"))))
        End Using
    End Sub
End Class
