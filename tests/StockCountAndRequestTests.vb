''' <summary>J25: a stock count and the request made with it, handled as one document.</summary>
Public Class StockCountAndRequestTests
    ''' <summary>
    ''' Shared by every test in the class. The count is dated on it, and the request's delivery date
    ''' is two days later.
    ''' </summary>
    Private Shared ReadOnly CountDate As New Date(2026, 1, 10)

    ''' <summary>Setting 1: a daily count (24) with a request (17); shop A counts flour and sugar daily.</summary>
    Private Shared Function SeedCountAndRequest() As MySqlConnection
        Dim conn As MySqlConnection = Seed.Basic()
        ' Setting 1 pairs count type 24 with request type 17. Both daily rows are for inventory 2,
        ' so shop A's new pair starts with flour and then sugar.
        Exec(conn, "INSERT INTO DocumentStockCountRequestSetting (StockRequestID, StockRequestName, StockDocumentTypeID, RequestDocumentTypeID) VALUES (1, 'Count and order', 24, 17);" &
             "INSERT INTO DailyStockMaterial (ProductLevelID, ShopID, MaterialID) VALUES (2,2,101),(2,2,102)")
        Return conn
    End Function

    ''' <summary>
    ''' Each line becomes ProductID/UnitID/UnitSmallAmount, joined by ";" in ProductID order. "0.##"
    ''' drops trailing zeros, so 24.00 prints as "24". A document with no lines gives "".
    ''' </summary>
    Private Shared Function Lines(conn As MySqlConnection, doc As Document_Data) As String
        Return String.Join(";", Rows(conn, "SELECT ProductID, UnitID, UnitSmallAmount FROM DocDetail WHERE DocumentID = " & doc.DocumentID &
                           " AND ShopID = " & doc.DocumentShopID & " ORDER BY ProductID").Rows.Cast(Of DataRow).Select(Function(r) r(0) & "/" & r(1) & "/" & CDec(r(2)).ToString("0.##")))
    End Function

    Private Shared Function DocRow(conn As MySqlConnection, doc As Document_Data) As DataRow
        ' Takes the first row, so it throws when no such document exists.
        Return Rows(conn, "SELECT * FROM Document WHERE DocumentID = " & doc.DocumentID & " AND ShopID = " & doc.DocumentShopID).Rows(0)
    End Function

    <Fact>
    Public Sub CountAndRequestAreMadeSavedFoundLoadedAndApprovedTogether()
        Using conn = SeedCountAndRequest()
            ' Refill amounts: the shop's own setting before the material's.
            Exec(conn, "UPDATE Materials SET MinimumStock = 6, MaximumForRefillStock = 24 WHERE MaterialID = 101;" &
                 "UPDATE Materials SET MinimumStock = 100, MaximumForRefillStock = 200 WHERE MaterialID = 102;" &
                 "INSERT INTO MaterialDataOverWrite (MaterialID, ProductLevelID, MinimumForRefillStock, MaximumForRefillStock) VALUES (102, 2, 2, 10), (101, 3, 50, 50)")
            Dim m = NewModule(conn, 1, ShopA)
            Dim data As StockCountAndRequestDocument_Data = Nothing
            Dim rt As String = ""
            ' Creates the count and the request together and returns both through data. rt carries
            ' the message shown when an assert fails.
            Assert.True(m.StockCountAndRequest_NewDocument(1, ShopA, data, rt), rt)
            Assert.Equal({6D, 2D}, data.MaterialMinAmountList.Select(Function(x) x.UnitSmallAmount).ToArray())
            Assert.Equal({24D, 10D}, data.MaterialMaxAmountList.Select(Function(x) x.UnitSmallAmount).ToArray())
            Assert.Equal(24, data.StockCountDocumentData.DocumentType)
            Assert.Equal(17, data.RequestDocumentData.DocumentType)
            Assert.Equal({Flour, Sugar}, data.MaterialDataList.Select(Function(x) x.MaterialID).ToArray())
            ' -1 means the material has no line in the count yet.
            Assert.Equal({-1, -1}, data.IndexOfDocDetailInStockDocument.ToArray())
            ' Exactly one link row ties the new request back to the new count as its type 24
            ' reference.
            Assert.Equal(1L, CLng(Scalar(conn, "SELECT COUNT(*) FROM DocumentMultipleLink WHERE DocumentID = " & data.RequestDocumentData.DocumentID &
                                       " AND ReferenceFromDocumentID = " & data.StockCountDocumentData.DocumentID & " AND ReferenceDocumentTypeID = 24")))

            ' Index -1 adds a new line. Flour 2 in unit 2 (box) is 24 pieces, so the count saves
            ' "101/2/24". The request's 1 box of flour becomes 12 pieces. Lines read back sorted
            ' by material, whatever order they were entered in.
            Assert.True(m.StockCountAndRequest_UpdateDocDetailForStockCount(data, -1, Flour, 2D, 2, rt), rt)
            Assert.True(m.StockCountAndRequest_UpdateDocDetailForStockCount(data, -1, Sugar, 3D, 1, rt), rt)
            Assert.True(m.StockCountAndRequest_UpdateDocDetailForRequest(data, -1, Sugar, 5D, 1, rt), rt)
            Assert.True(m.StockCountAndRequest_UpdateDocDetailForRequest(data, -1, Flour, 1D, 2, rt), rt)

            ' The request may not go to the counting inventory itself.
            Assert.False(m.StockCountAndRequest_SaveDataIntoDB(data, ShopA, ShopA, CountDate, "", CountDate, "", rt))
            Assert.NotEqual("", rt)
            ' The check runs before anything is written: the count stays at status 0 and the
            ' request has no lines.
            Assert.Equal(0, CInt(DocRow(conn, data.StockCountDocumentData)("DocumentStatus")))
            Assert.Equal("", Lines(conn, data.RequestDocumentData))

            ' With Warehouse as destination both documents reach status 1. The count's ToInvID is
            ' its own inventory, while the request's is Warehouse. DueDate is compared by its day
            ' only.
            Assert.True(m.StockCountAndRequest_SaveDataIntoDB(data, ShopA, Warehouse, CountDate, "counted", CountDate.AddDays(2), "please send", rt), rt)
            Dim count = DocRow(conn, data.StockCountDocumentData)
            Dim request = DocRow(conn, data.RequestDocumentData)
            Assert.Equal({1, ShopA, ShopA}, {CInt(count("DocumentStatus")), CInt(count("ProductLevelID")), CInt(count("ToInvID"))})
            Assert.Equal({1, ShopA, Warehouse}, {CInt(request("DocumentStatus")), CInt(request("ProductLevelID")), CInt(request("ToInvID"))})
            Assert.Equal(CountDate, CDate(count("DocumentDate")))
            Assert.Equal(CountDate.AddDays(2), CDate(request("DueDate")).Date)
            Assert.Equal("counted", CStr(count("Remark")))
            Assert.Equal("please send", CStr(request("Remark")))
            Assert.Equal("101/2/24;102/1/3", Lines(conn, data.StockCountDocumentData))
            Assert.Equal("101/2/12;102/1/5", Lines(conn, data.RequestDocumentData))
            ' Leaving frees both for other staff.
            Assert.Equal({1, 1}, {CInt(count("CurrentAccessStaff")), CInt(request("CurrentAccessStaff"))})
            Assert.True(m.StockCountAndRequest_ExitDocument(data))
            ' Both rows are released, not only the count.
            Assert.Equal({0, 0}, {CInt(DocRow(conn, data.StockCountDocumentData)("CurrentAccessStaff")), CInt(DocRow(conn, data.RequestDocumentData)("CurrentAccessStaff"))})

            ' Found by the count's date and inventories, with the request as its reference.
            Dim found = m.StockCountAndRequest_SearchDocument(1, -1, CountDate, CountDate, CStr(ShopA), CStr(Warehouse), False, False)
            Assert.Equal(1, found.Count)
            Assert.Equal(data.StockCountDocumentData.DocumentID, found(0).DocumentID)
            Assert.Equal({17, 1, Warehouse}, {found(0).DocumentRefDocumentType, found(0).DocumentRefStatus, found(0).DocumentToInventoryID})
            Assert.NotEqual("", found(0).DocumentRefNumber)
            Assert.Empty(m.StockCountAndRequest_SearchDocument(1, -1, CountDate, CountDate, CStr(ShopA), CStr(ShopB), False, False))
            Assert.Empty(m.StockCountAndRequest_SearchDocument(1, 2, CountDate, CountDate, CStr(ShopA), "", False, False))
            ' By delivery date, the whole end day counts.
            Assert.Single(m.StockCountAndRequest_SearchDocument(1, 1, CountDate.AddDays(2), CountDate.AddDays(2), "", "", True, False))
            ' With the True flag the dates filter the request's DueDate, so CountDate alone no
            ' longer matches.
            Assert.Empty(m.StockCountAndRequest_SearchDocument(1, 1, CountDate, CountDate, "", "", True, False))

            ' A second module instance, so the pair is read back from the database rather than
            ' taken from data.
            Dim other = NewModule(conn, 1, ShopA)
            Dim loaded As StockCountAndRequestDocument_Data = Nothing
            Assert.True(other.StockCountAndRequest_LoadDocument(1, data.StockCountDocumentData.DocumentID, data.StockCountDocumentData.DocumentShopID, 0, 0, 0, 0, loaded, rt), rt)
            Assert.Equal(data.RequestDocumentData.DocumentID, loaded.RequestDocumentData.DocumentID)
            Assert.Equal(2, loaded.StockCountDocumentData.DocDetailList.Count)
            Assert.Equal(2, loaded.RequestDocumentData.DocDetailList.Count)
            Assert.Equal({Flour, Sugar}, loaded.MaterialDataList.Select(Function(x) x.MaterialID).ToArray())
            ' Once loaded, every material has a request line, unlike the -1 entries a fresh pair
            ' starts with.
            Assert.DoesNotContain(-1, loaded.IndexOfDocDetailInRequestDocument)

            ' Approving moves both documents to status 2. A second approve of the same pair fails.
            Assert.True(other.StockCountAndRequest_ApproveDocument(1, CountDate, loaded, rt), rt)
            Assert.Equal(2, CInt(DocRow(conn, data.StockCountDocumentData)("DocumentStatus")))
            Assert.Equal(2, CInt(DocRow(conn, data.RequestDocumentData)("DocumentStatus")))
            Assert.False(other.StockCountAndRequest_ApproveDocument(1, CountDate, loaded, rt))
        End Using
    End Sub

    <Fact>
    Public Sub TextFileAmountsGoToTheCountOrTheRequestAndThePairIsCancelledTogether()
        Using conn = SeedCountAndRequest()
            Dim m = NewModule(conn, 1, ShopA)
            Dim data As StockCountAndRequestDocument_Data = Nothing
            Dim rt As String = ""
            Assert.True(m.StockCountAndRequest_NewDocument(1, ShopA, data, rt), rt)

            ' M001 in "box" counts 24 pieces, M002 with no unit name is taken in unit 1, and M999
            ' matches no material.
            Dim countFile As New List(Of ImportDocDetailFromTextFile_Data) From {
                ImportDocDetailFromTextFile_Data.NewImportFromTextFile(0, "M001", "", 2D, "box"),
                ImportDocDetailFromTextFile_Data.NewImportFromTextFile(0, "M002", "", 3D, ""),
                ImportDocDetailFromTextFile_Data.NewImportFromTextFile(0, "M999", "", 1D, "")}
            Dim notFound() As Integer = Nothing
            Assert.True(m.StockCountAndRequest_ImportMaterialTextFileToStockCountDocument(countFile, data, notFound, rt), rt)
            ' notFound holds zero-based positions in the file, so M999 at position 2 is reported
            ' while the other two are written.
            Assert.Equal({2}, notFound)
            ' The import writes the material's name back into the list item it matched.
            Assert.Equal("Sugar", countFile(1).MaterialName)
            Dim requestFile As New List(Of ImportDocDetailFromTextFile_Data) From {
                ImportDocDetailFromTextFile_Data.NewImportFromTextFile(0, "M002", "", 4D, ""),
                ImportDocDetailFromTextFile_Data.NewImportFromTextFile(0, "M001", "", 1D, "crate")}
            ' "crate" is not a unit of flour, so position 1 is reported and only sugar's line is
            ' added. That is why the request index reads {-1, 0} further down.
            Assert.True(m.StockCountAndRequest_ImportMaterialTextFileToRequestDocument(requestFile, data, notFound, rt), rt)
            Assert.Equal({1}, notFound)
            ' A material counted again has its line rewritten.
            Assert.True(m.StockCountAndRequest_ImportMaterialTextFileToStockCountDocument(
                New List(Of ImportDocDetailFromTextFile_Data) From {ImportDocDetailFromTextFile_Data.NewImportFromTextFile(0, "M001", "", 30D, "")}, data, notFound, rt), rt)
            Assert.Empty(notFound)
            ' Flour keeps index 0 because its line is rewritten with 30 pieces rather than added
            ' again, as "101/1/30" shows after saving.
            Assert.Equal({0, 1}, data.IndexOfDocDetailInStockDocument.ToArray())
            Assert.Equal({-1, 0}, data.IndexOfDocDetailInRequestDocument.ToArray())

            ' An empty file changes nothing.
            Assert.False(m.StockCountAndRequest_ImportMaterialTextFileToRequestDocument(New List(Of ImportDocDetailFromTextFile_Data), data, notFound, rt))
            Assert.NotEqual("", rt)

            Assert.True(m.StockCountAndRequest_SaveDataIntoDB(data, ShopA, Warehouse, CountDate, "", CountDate, "", rt), rt)
            Assert.Equal("101/1/30;102/1/3", Lines(conn, data.StockCountDocumentData))
            ' The request holds only sugar's 4 pieces, since flour's line was never added.
            Assert.Equal("102/1/4", Lines(conn, data.RequestDocumentData))

            ' Cancelling sets both documents to 99. A second cancel of the same pair fails with a
            ' message.
            Assert.True(m.StockCountAndRequest_CancelDocument(1, data, rt), rt)
            Assert.Equal(99, CInt(DocRow(conn, data.StockCountDocumentData)("DocumentStatus")))
            Assert.Equal(99, CInt(DocRow(conn, data.RequestDocumentData)("DocumentStatus")))
            Assert.False(m.StockCountAndRequest_CancelDocument(1, data, rt))
            Assert.NotEqual("", rt)
        End Using
    End Sub

    <Fact>
    Public Sub OnlyACountOfTheSettingWithALinkedRequestLoads()
        Using conn = SeedCountAndRequest()
            ' Document 50 is a type 24 count with no link to a request. Document 51 has type 3,
            ' not the setting's count type.
            Exec(conn, "INSERT INTO Document (DocumentID, ShopID, DocumentTypeID, DocumentStatus, ProductLevelID, DocumentDate) VALUES (50, 2, 24, 1, 2, '2026-01-10'), (51, 2, 3, 1, 2, '2026-01-10')")
            Dim m = NewModule(conn, 1, ShopA)
            Dim loaded As StockCountAndRequestDocument_Data = Nothing
            Dim rt As String = ""
            Assert.False(m.StockCountAndRequest_LoadDocument(1, 50, ShopA, 0, 0, 0, 0, loaded, rt))
            Assert.NotEqual("", rt)
            Assert.False(m.StockCountAndRequest_LoadDocument(1, 51, ShopA, 0, 0, 0, 0, loaded, rt))
            Assert.NotEqual("", rt)
            ' loaded stays Nothing after both failures.
            Assert.Null(loaded)
            ' Neither failed load leaves a document held by any staff.
            Assert.Equal(0, CInt(Scalar(conn, "SELECT MAX(CurrentAccessStaff) FROM Document")))
        End Using
    End Sub
End Class
