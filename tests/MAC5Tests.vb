Imports System.IO

''' <summary>J22: MAC5 text files (read, import direct receipts, export documents, batches for export).</summary>
Public Class MAC5Tests
    ''' <summary>
    ''' Accounting codes and VAT of the three inventories (the warehouse at 10%), vendor V001 (7),
    ''' the MAC5 units of the materials (flour by the box "BOX", sugar by the piece "PCS"), and a
    ''' sale group of the warehouse company holding both materials (sugar with store code ST2).
    ''' </summary>
    Private Shared Function SeedMAC5() As MySqlConnection
        Dim conn As MySqlConnection = Seed.Basic()
        Exec(conn, "INSERT INTO CompanyProfile (CompanyID, CompanyName, CompanyVAT, AccountingCode) VALUES (1,'WH',10,'AC-WH'),(2,'SA',7,'AC-SA'),(3,'SB',7,'AC-SB');" &
            "INSERT INTO VendorGroup (VendorGroupID, ShopID, VendorGroupCode, VendorGroupName) VALUES (1, 1, 'VG1', 'Vendors');" &
            "INSERT INTO Vendors (VendorID, ShopID, VendorGroupID, VendorCode, VendorName) VALUES (7, 1, 1, 'V001', 'Vendor one');" &
            "INSERT INTO MaterialUnitForImportExportData (MaterialID, UnitLargeID, UnitName) VALUES (101, 2, 'BOX'), (102, 1, 'PCS');" &
            "INSERT INTO MaterialGroup (MaterialGroupID, MaterialGroupCode, MaterialGroupName, MaterialGroupType, MaterialLevelID) VALUES (1, 'G1', 'Group', 1, 1);" &
            "INSERT INTO MaterialDept (MaterialDeptID, MaterialGroupID, MaterialDeptCode, MaterialDeptName) VALUES (1, 1, 'D1', 'Dept');" &
            "UPDATE Materials SET MaterialDeptID = 1, StoreCode = IF(MaterialID = 102, 'ST2', NULL)")
        Return conn
    End Function

    Private Shared Function WriteFile(folder As String, ParamArray lines As String()) As String
        Directory.CreateDirectory(folder)
        Dim f As String = Path.Combine(folder, "mac5.txt")
        File.WriteAllLines(f, lines)
        Return f
    End Function

    Private Shared Function NewFolder() As String
        Return Path.Combine(Path.GetTempPath(), "mac5_" & Guid.NewGuid().ToString("N"))
    End Function

    Private Shared Function Table(conn As MySqlConnection, sql As String) As String
        Return String.Join(";", Rows(conn, sql).Rows.Cast(Of DataRow).Select(Function(r) String.Join("|", r.ItemArray.Select(Function(o) If(TypeOf o Is Decimal, CDec(o).ToString("0.####"), If(TypeOf o Is Date, CDate(o).ToString("yyyy-MM-dd"), CStr(o)))))))
    End Function

    ''' <summary>The fields of each line of an exported file.</summary>
    Private Shared Function ReadBack(f As String) As List(Of String())
        Return File.ReadAllLines(f).Select(Function(l) l.Split(","c)).ToList()
    End Function

    <Fact>
    Public Sub ReadsAFileAndImportsItsInvoicesAsApprovedDirectReceipts()
        Dim folder As String = NewFolder()
        Using conn = SeedMAC5()
            ' Flour is also known to MAC5 as "FL-BOX".
            Exec(conn, "INSERT INTO MaterialMappingForImportExportData (MaterialID, UnitLargeID, MaterialCodeMapping) VALUES (101, 2, 'FL-BOX');" &
                "INSERT INTO MaterialUnitMappingForImportExportData (MaterialCodeMapping, UnitLargeID, UnitName) VALUES ('FL-BOX', 2, 'BX')")
            Dim m = NewModule(conn, 1, Seed.Warehouse)
            Dim r As String = Nothing
            ' Invoice INV1 of the warehouse: 3 boxes of flour at 25 less 2.50 a box, VAT on top;
            ' 2 pieces of sugar at 40, VAT inside. INV2 of shop A: 1 box of flour under its mapped code.
            Dim f = WriteFile(folder, "INV1,V001,05/06/2025,1,M001,3,25,2.5,1", "INV1,V001,05/06/2025,1,M002,2,40,0,2", "INV2,V001,06/06/2025,2,FL-BOX,1,30,0,0")
            Dim list As List(Of ImportMAC5FromTextFile_Data) = Nothing
            Assert.True(m.ImportExportDataFromMAC5_ReadDataFromMAC5TextFile(f, list, r), r)
            Assert.Equal("INV1 V001 2025-06-05 1 M001 3 25 2.5 1,INV1 V001 2025-06-05 1 M002 2 40 0 2,INV2 V001 2025-06-06 2 FL-BOX 1 30 0 0",
                         String.Join(",", list.Select(Function(x) String.Join(" ", x.InvoiceNo, x.VendorCode, x.DocumentDate.ToString("yyyy-MM-dd"), x.ShopID, x.MaterialCode, x.Amount, x.PricePerUnit, x.ItemDiscount, x.VATType))))

            Assert.True(m.ImportExportDataFromMAC5_ImportDRODocumentFromMAC4ToDatabase(list, r), r)
            Assert.Equal("", r)
            Assert.Equal("1|39|2|2025|6|1|2025-06-05|1|INV1|7|1|1;2|39|2|2025|6|1|2025-06-06|2|INV2|7|1|1",
                         Table(conn, "SELECT ShopID, DocumentTypeID, DocumentStatus, DocumentYear, DocumentMonth, DocumentNumber, DocumentDate, ProductLevelID, InvoiceRef, VendorID, VendorGroupID, VendorShopID FROM Document ORDER BY ShopID"))
            ' 75 less 7.50 is 67.50 with 6.75 VAT on top (10% of the warehouse); 80 with VAT inside
            ' is 72.7273 and 7.2727 VAT; the box is 12 pieces.
            Assert.Equal("1|1|101|3|7.5|25|6.75|1|1|2|box|36|67.5;1|2|102|2|0|40|7.2727|2|1|1|piece|2|72.7273;2|1|101|1|0|30|0|0|1|2|box|12|30",
                         Table(conn, "SELECT d.ShopID, dd.DocDetailID, dd.ProductID, dd.ProductAmount, dd.ProductDiscountAmount, dd.ProductPricePerUnit, dd.ProductTax, dd.ProductTaxType, dd.ProductUnit, dd.UnitID, dd.UnitName, dd.UnitSmallAmount, dd.ProductNetPrice " &
                                     "FROM DocDetail dd JOIN Document d ON d.DocumentID = dd.DocumentID AND d.ShopID = dd.ShopID ORDER BY d.ShopID, dd.DocDetailID"))

            ' The same invoices again: already in the database, nothing more is written.
            Assert.False(m.ImportExportDataFromMAC5_ImportDRODocumentFromMAC4ToDatabase(list, r))
            Assert.Equal("Document Invoice No. = INV1 is already exist in database.", r)
            Assert.Equal(2L, CLng(Scalar(conn, "SELECT Count(*) FROM Document")))
            Assert.Equal(3L, CLng(Scalar(conn, "SELECT Count(*) FROM DocDetail")))
        End Using
        Directory.Delete(folder, True)
    End Sub

    <Fact>
    Public Sub AFileWithABadRowIsNotReadPastIt()
        Dim folder As String = NewFolder()
        Using conn = SeedMAC5()
            Dim m = NewModule(conn, 1, Seed.Warehouse)
            Dim r As String = Nothing
            Dim list As List(Of ImportMAC5FromTextFile_Data) = Nothing
            Dim good As String = "INV1,V001,05/06/2025,1,M001,3,25,0,1"
            Assert.False(m.ImportExportDataFromMAC5_ReadDataFromMAC5TextFile(WriteFile(folder, good, "INV1,V001,05/06/2025,X,M002,2,40,0,2"), list, r))
            Assert.Equal("Invalid Data. InventoryID is not numeric at Row 2", r)
            Assert.Single(list)
            Assert.False(m.ImportExportDataFromMAC5_ReadDataFromMAC5TextFile(WriteFile(folder, good, good, "INV1,V001,2025-06-05,1,M002,2,40,0,2"), list, r))
            Assert.Equal("Invalid Data. DocumentDate is incorrect format(dd/mm/yyyy) at Row 3", r)
            Assert.False(m.ImportExportDataFromMAC5_ReadDataFromMAC5TextFile(WriteFile(folder, "INV1,V001,31/04/2025,1,M002,2,40,0,2"), list, r))
            Assert.Equal("Invalid Data. DocumentDate is incorrect format(dd/mm/yyyy) at Row 1", r)
            Assert.False(m.ImportExportDataFromMAC5_ReadDataFromMAC5TextFile(WriteFile(folder, "INV1,V001,05/06/2025,1,M001,3,25,0"), list, r))
            Assert.Equal("Invalid Data Length At Row 1", r)
            Assert.False(m.ImportExportDataFromMAC5_ReadDataFromMAC5TextFile(Path.Combine(folder, "none.txt"), list, r))
            Assert.Contains("FileNotFoundException", r)
        End Using
        Directory.Delete(folder, True)
    End Sub

    <Fact>
    Public Sub AnImportWithAnUnknownOrRepeatedOrLateRowWritesNothing()
        Using conn = SeedMAC5()
            ' The warehouse's stock was carried forward (transfer stock, type 10) on 10 June.
            Exec(conn, "INSERT INTO Document (DocumentID, ShopID, DocumentTypeID, DocumentStatus, DocumentDate, ProductLevelID) VALUES (900, 1, 10, 2, '2025-06-10', 1)")
            Dim m = NewModule(conn, 1, Seed.Warehouse)
            Dim r As String = Nothing
            Dim row = Function(inv As String, vendor As String, day As String, shop As Integer, code As String) _
                          ImportMAC5FromTextFile_Data.NewImportFromTextFile(inv, vendor, day & "/06/2025", New Date(2025, 6, CInt(day)), shop, code, 1, 10D, 0D, 0)
            Dim cases = {({row("A", "V001", "12", 2, "M001"), row("A", "V001", "12", 2, "M001")}, "Material Code = M001 is already exist for this InvoiceNo = A"),
                         ({row("A", "V001", "12", 2, "M001"), row("B", "V999", "12", 2, "M002")}, "VendorCode = V999 is not found."),
                         ({row("A", "V001", "12", 2, "M001"), row("A", "V001", "12", 2, "M009")}, "MaterialCode = M009 is not found.")}
            For Each c In cases
                Assert.False(m.ImportExportDataFromMAC5_ImportDRODocumentFromMAC4ToDatabase(c.Item1.ToList(), r))
                Assert.Equal(c.Item2, r)
            Next
            ' A receipt of shop A may be dated 5 June; the warehouse's of the same file may not.
            Assert.False(m.ImportExportDataFromMAC5_ImportDRODocumentFromMAC4ToDatabase({row("A", "V001", "05", 2, "M001"), row("B", "V001", "05", 1, "M001")}.ToList(), r))
            Assert.StartsWith("เอกสารได้มีการยกยอดสต๊อกไปเดือนถัดไปแล้ว", r)
            Assert.Equal(1L, CLng(Scalar(conn, "SELECT Count(*) FROM Document")))
            Assert.Equal(0L, CLng(Scalar(conn, "SELECT Count(*) FROM DocDetail")))
            Assert.True(m.ImportExportDataFromMAC5_ImportDRODocumentFromMAC4ToDatabase({row("B", "V001", "11", 1, "M001")}.ToList(), r), r)
        End Using
    End Sub

    ''' <summary>
    ''' Approved receipts of the warehouse in June: direct RO 100 (number 4, vendor V001, 3 boxes of
    ''' flour and 2 sugar) and RO from PO 101 (number 1, 5 sugar); a receipt not approved (102) and
    ''' one of July (103). Transfers: shop A to shop B (500001, number 2, 2 boxes of flour) and the
    ''' warehouse to shop A (104).
    ''' </summary>
    Private Shared Sub SeedExportDocuments(conn As MySqlConnection)
        Exec(conn, "INSERT INTO Document (DocumentID, ShopID, DocumentTypeID, DocumentStatus, DocumentYear, DocumentMonth, DocumentNumber, DocumentDate, ProductLevelID, ToInvID, VendorID, VendorGroupID, VendorShopID) VALUES " &
            "(100,1,39,2,2025,6,4,'2025-06-05',1,1,7,1,1),(101,1,2,2,2025,6,1,'2025-06-20',1,1,0,0,0),(102,1,39,1,2025,6,5,'2025-06-21',1,1,7,1,1),(103,1,39,2,2025,7,1,'2025-07-01',1,1,7,1,1)," &
            "(500001,2,3,2,2025,6,2,'2025-06-07',2,3,0,0,0),(104,1,3,2,2025,6,1,'2025-06-08',1,2,0,0,0);" &
            "INSERT INTO DocDetail (DocDetailID, DocumentID, ShopID, ProductID, ProductUnit, ProductAmount, UnitID, UnitName, UnitSmallAmount) VALUES " &
            "(1,100,1,101,1,3,2,'box',36),(2,100,1,102,1,2,1,'piece',2),(1,101,1,102,1,5,1,'piece',5),(1,102,1,101,1,1,2,'box',12),(1,103,1,101,1,1,2,'box',12)," &
            "(1,500001,2,101,1,2,2,'box',24),(1,104,1,101,1,1,2,'box',12)")
    End Sub

    <Fact>
    Public Sub ExportsReceiptsAndTransfersToTextFilesThatReadBack()
        Dim folder As String = NewFolder()
        Directory.CreateDirectory(folder)
        Using conn = SeedMAC5()
            SeedExportDocuments(conn)
            Dim m = NewModule(conn, 1, Seed.Warehouse)
            Dim r As String = Nothing
            Dim today As String = Date.Now.ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture)

            Assert.True(m.ImportExportDataFromMAC5_ExportDataToMAC4ToTextFile(ExportToMAC5DataType.ReceiveDocument, folder, 0, #6/1/2025#, #6/30/2025#, "77", r), r)
            Dim lines = ReadBack(Path.Combine(folder, "Export_Receive.txt"))
            ' A header (date, MAC5 type 22, type header + MMyyyy + number, vendor, line count) and its lines.
            Assert.Equal({"H|05/06/2025|22|DRO0620254|V001|" & today & "|2|N", "L|1|M001|AC-WH|AC-WH|Y|3.00|BOX",
                          "L|2|M002|AC-WH|ST2|Y|2.00|PCS", "H|20/06/2025|22|RO0620251||" & today & "|1|N", "L|1|M002|AC-WH|ST2|Y|5.00|PCS"},
                         lines.Select(Function(l) If(l(0) = "H", String.Join("|", l(0), l(1), l(2), l(3), l(4), l(7), l(19), l(20)),
                                                                    String.Join("|", l(0), l(1), l(2), l(4), l(8), l(10), l(11), l(14)))))
            Assert.Equal(CStr((Date.Today - #6/5/2025#).Days), lines(0)(6))

            ' A transfer of a shop is written under the accounting code of the inventory it goes to.
            Assert.True(m.ImportExportDataFromMAC5_ExportDataToMAC4ToTextFile(ExportToMAC5DataType.TransferDocument, folder, 0, #6/1/2025#, #6/30/2025#, "77", r), r)
            lines = ReadBack(Path.Combine(folder, "Export_Transfer.txt"))
            Assert.Equal({"H|07/06/2025|21|TR0620252|AC-SB|AC-SB|1", "L|1|M001|AC-SB|AC-WH|Y|2.00|BOX"},
                         lines.Select(Function(l) If(l(0) = "H", String.Join("|", l(0), l(1), l(2), l(3), l(4), l(9), l(19)),
                                                                    String.Join("|", l(0), l(1), l(2), l(4), l(8), l(10), l(11), l(14)))))

            ' The work tables are gone.
            Assert.Equal(0L, CLng(Scalar(conn, "SELECT Count(*) FROM information_schema.TABLES WHERE TABLE_SCHEMA = DATABASE() AND TABLE_NAME LIKE 'exportdoctomac4%'")))

            ' A type the export has no documents or file for answers False and writes no file.
            Assert.False(m.ImportExportDataFromMAC5_ExportDataToMAC4ToTextFile(ExportToMAC5DataType.RODocument, folder, 0, #6/1/2025#, #6/30/2025#, "77", r))
            Assert.NotEqual("", r)
            Assert.Equal({"Export_Receive.txt", "Export_Transfer.txt"}, Directory.GetFiles(folder).Select(Function(x) Path.GetFileName(x)).OrderBy(Function(x) x))
        End Using
        Directory.Delete(folder, True)
    End Sub

    <Fact>
    Public Sub ExportsSalesSummedByInventoryAndDay()
        Dim folder As String = NewFolder()
        Directory.CreateDirectory(folder)
        Using conn = SeedMAC5()
            ' Shop A sold 2 boxes and 1 box of flour and 5 sugar on 5 June, shop B 1 box of flour;
            ' shop A also sold on 6 June, and in July.
            Exec(conn, "INSERT INTO Document (DocumentID, ShopID, DocumentTypeID, DocumentStatus, DocumentDate, ProductLevelID) VALUES " &
                "(500001,2,20,2,'2025-06-05',2),(500002,2,20,2,'2025-06-05',2),(500001,3,20,2,'2025-06-05',3),(500003,2,20,2,'2025-06-06',2),(500004,2,20,2,'2025-07-01',2);" &
                "INSERT INTO DocDetail (DocDetailID, DocumentID, ShopID, ProductID, ProductUnit, ProductAmount, UnitID, UnitName, UnitSmallAmount) VALUES " &
                "(1,500001,2,101,1,2,2,'box',24),(2,500001,2,102,1,5,1,'piece',5),(1,500002,2,101,1,1,2,'box',12),(1,500001,3,101,1,1,2,'box',12),(1,500003,2,102,1,3,1,'piece',3),(1,500004,2,102,1,9,1,'piece',9)")
            Dim m = NewModule(conn, 1, Seed.Warehouse)
            Dim r As String = Nothing
            Assert.True(m.ImportExportDataFromMAC5_ExportDataToMAC4ToTextFile(ExportToMAC5DataType.SaleDocument, folder, 0, #6/1/2025#, #6/30/2025#, "78", r), r)
            ' One header per inventory and day (date + inventory as its number, its accounting
            ' code, line count); sales leave stock, so amounts are negative, in the MAC5 unit.
            Assert.Equal({"H|05/06/2025|21|050620252|AC-SA|2", "L|1|M001|AC-SA|AC-SA|-3|box", "L|2|M002|AC-SA|ST2|-5|piece",
                          "H|06/06/2025|21|060620252|AC-SA|1", "L|1|M002|AC-SA|ST2|-3|piece",
                          "H|05/06/2025|21|050620253|AC-SB|1", "L|1|M001|AC-SB|AC-SB|-1|box"},
                         ReadBack(Path.Combine(folder, "Export_doc_Sale.txt")).Select(Function(l) If(l(0) = "H", String.Join("|", l(0), l(1), l(2), l(3), l(9), l(19)),
                                                                    String.Join("|", l(0), l(1), l(2), l(4), l(8), l(11), l(14)))))
            ' One inventory only.
            Assert.True(m.ImportExportDataFromMAC5_ExportDataToMAC4ToTextFile(ExportToMAC5DataType.SaleDocument, folder, Seed.ShopB, #6/1/2025#, #6/30/2025#, "78", r), r)
            Assert.Equal(2, File.ReadAllLines(Path.Combine(folder, "Export_doc_Sale.txt")).Length)
        End Using
        Directory.Delete(folder, True)
    End Sub

    <Fact>
    Public Sub ListsTheApprovedRequestBatchesOfThePeriodForExport()
        Using conn = SeedMAC5()
            ' Approved request batches 10 and 11 (made from transfer batch 12 of May) of the warehouse
            ' in June; batch 13 not approved; batch 14 of July.
            Exec(conn, "INSERT INTO DocumentBatch (DocumentBatchID, ShopID, BatchTypeID, BatchStatus, BatchYear, BatchMonth, BatchNumber, BatchDate, BatchInvID, BatchName, BatchRefID, BatchRefShopID) VALUES " &
                "(10,1,17,2,2025,6,3,'2025-06-05',1,'B10',0,0),(11,1,17,2,2025,6,4,'2025-06-06',1,'B11',12,1),(12,1,3,2,2025,5,7,'2025-05-30',1,'B12',0,0)," &
                "(13,1,17,1,2025,6,5,'2025-06-06',1,'B13',0,0),(14,1,17,2,2025,7,1,'2025-07-02',1,'B14',0,0)")
            Dim m = NewModule(conn, 1, Seed.Warehouse)
            Dim r As String = Nothing
            Dim found = m.ImportExportDataFromMAC5_SearchDocumentBatchDetail(ExportToMAC5DataType.RequestDocument, #6/1/2025#, #6/30/2025#, r)
            ' A batch made from another carries that batch's number.
            Assert.Equal({"10/1 17 Request 17-2506-0003  1 Warehouse B10", "11/1 17 Request 3-2505-0007 3-2505-0007 1 Warehouse B11"},
                         found.OrderBy(Function(b) b.DocumentBatchID).Select(Function(b) String.Join(" ", b.DocumentBatchID & "/" & b.DocumentShopID, b.BatchType, b.BatchTypeName, b.BatchNumber, b.BatchRefNumber, b.BatchInventoryID, b.BatchInvetoryName, b.BatchName)))
            ' Receipts are not exported by batch.
            Assert.Empty(m.ImportExportDataFromMAC5_SearchDocumentBatchDetail(ExportToMAC5DataType.ReceiveDocument, #6/1/2025#, #6/30/2025#, r))
        End Using
    End Sub
End Class
