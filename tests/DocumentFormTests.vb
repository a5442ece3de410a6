''' <summary>
''' Branches whose DocumentFormType names are aliases of the forms GetDocumentFrom gives
''' (Form_RO and Form_TransferReceipt = Form_ROFromTransfer, Form_GROMutipleSource =
''' Form_Prefinish): each test fails while the name stands for a form no document has.
''' </summary>
Public Class DocumentFormTests
    ''' <summary>
    ''' A shared date five days back, so the transfer dated Day and the receipt dated a day later
    ''' both lie before today.
    ''' </summary>
    Private Shared ReadOnly Day As Date = Today.AddDays(-5)

    ''' <summary>
    ''' Joins the fields of the query's first row with single spaces; for example, DocumentStatus 2,
    ''' ReceiveBy 1 and NewSend 0 give "2 1 0". An empty result fails on Rows(0).
    ''' </summary>
    Private Shared Function Row(conn As MySqlConnection, sql As String) As String
        Return String.Join(" ", Rows(conn, sql).Rows(0).ItemArray)
    End Function

    <Fact>
    Public Sub CancellingAReceiptOfATransferReopensTheTransferForReceiving()
        Using conn = Seed.Basic()
            ' Staff 1 at the warehouse creates a type 3 transfer with a flour line and a sugar
            ' line, saves it from the warehouse to shop A, and approves it.
            Dim m = NewModule(conn, 1, Seed.Warehouse)
            Dim r As String = ""
            Dim t As Document_Data = Nothing
            Assert.True(m.NewTransferDocument(3, Seed.Warehouse, t, r), r)
            Assert.True(m.AddDocDetailForTransferRequest(t, Seed.Flour, 4, 1, r), r)
            Assert.True(m.AddDocDetailForTransferRequest(t, Seed.Sugar, 1, 2, r), r)
            Assert.True(m.SaveTransferOrRequestDocumentDataIntoDB(t, Seed.Warehouse, Seed.ShopA, Day, "", Day, "", r), r)
            Assert.True(m.ApproveTransferDocumentData(t, Day, r), r)

            ' A second module, acting at shop A, receives the transfer as a type 25 document that
            ' points at the transfer's ID, shop and status.
            Dim ma = NewModule(conn, 1, Seed.ShopA)
            Dim ro As Document_Data = Nothing
            Assert.True(ma.NewRODocumentFromTransfer(25, t.DocumentID, t.DocumentShopID, t.DocumentStatus, Seed.ShopA, Seed.Warehouse, ro, r), r)
            Assert.True(ma.SaveROFromTransferDocumentDataIntoDB(ro, Day.AddDays(1), "", "", r), r)
            Assert.True(ma.ApproveROFromTransferDocumentData(ro, Day.AddDays(1), r), r)
            ' Once the receipt is approved, the transfer must show status 2, ReceiveBy 1 and
            ' NewSend 0.
            Dim transferRow As String = "SELECT DocumentStatus, ReceiveBy, NewSend FROM Document WHERE DocumentID = " & t.DocumentID & " AND ShopID = " & t.DocumentShopID
            Assert.Equal("2 1 0", Row(conn, transferRow))

            ' The cancelled receipt no longer counts: the transfer is approved, not received, and sent again.
            Assert.True(ma.CancelDocument(ro, r), r)
            ' The receipt row itself must end at status 99.
            Assert.Equal(99, CInt(Scalar(conn, "SELECT DocumentStatus FROM Document WHERE DocumentID = " & ro.DocumentID & " AND ShopID = " & ro.DocumentShopID)))
            Assert.Equal("2 0 1", Row(conn, transferRow))
        End Using
    End Sub

    <Fact>
    Public Sub ReceiptsOfTransfersListTheInventoriesOfTheTransferView()
        Using conn = Seed.Basic()
            ' View type 2 (documents) on the warehouse and shop A, view type 3 (transfer) on shop B.
            Exec(conn, "DELETE FROM StaffRoleViewInventory; INSERT INTO StaffRoleViewInventory VALUES (1,1,2),(1,2,2),(1,3,3)")
            Dim m = NewModule(conn, 1, Seed.Warehouse)
            Dim invList As List(Of ListInventory_Data) = Nothing
            Dim r As String = ""
            ' Type 3 must list the inventories of view type 2, in the order Shop A, Warehouse.
            ' Receipt type 25 must list those of view type 3, which is only shop B.
            Assert.True(m.ListInventoryName(1, 3, invList, r), r)
            Assert.Equal({"Shop A", "Warehouse"}, invList.Select(Function(i) i.InventoryName).ToArray())
            Assert.True(m.ListInventoryName(1, 25, invList, r), r)
            Assert.Equal({"Shop B"}, invList.Select(Function(i) i.InventoryName).ToArray())
        End Using
    End Sub

    <Fact>
    Public Sub CancellingAPrefinishDocumentCancelsItsReduceAndOrderAmountDocuments()
        Using conn = Seed.Basic()
            ' Prefinish 10 with its reduce (13), order-amount (26) and add (27) documents; 14 reduces for another one.
            Exec(conn, "INSERT INTO Document (DocumentID, ShopID, DocumentTypeID, DocumentStatus, ProductLevelID, DocumentDate, DocumentIDRef, DocIDRefShopID) VALUES " &
                 "(10,1,12,1,1,'" & Day.ToString("yyyy-MM-dd") & "',0,0),(11,1,13,1,1,NULL,10,1),(12,1,26,1,1,NULL,10,1),(13,1,27,1,1,NULL,10,1),(14,1,13,1,1,NULL,9,1)")
            Dim m = NewModule(conn, 1, Seed.Warehouse)
            Dim d As Document_Data = Nothing
            Dim r As String = ""
            ' Loads document 10 of shop 1 with no previous document to release (-1, -1), so its
            ' form decides what cancelling touches.
            Assert.True(m.LoadDocumentDetail(10, 1, False, -1, -1, d, r), r)
            Assert.True(m.CancelDocument(d, r), r)
            Assert.Equal(99, d.DocumentStatus)
            ' Documents 11 and 12 follow 10 to status 99. Document 13 refers to 10 but is of type
            ' 27, and 14 refers to 9, so both must stay at 1.
            Assert.Equal("10:99 11:99 12:99 13:1 14:1", String.Join(" ", Rows(conn, "SELECT CONCAT(DocumentID, ':', DocumentStatus) FROM Document ORDER BY DocumentID").Rows.Cast(Of DataRow).Select(Function(x) CStr(x(0)))))
        End Using
    End Sub
End Class
