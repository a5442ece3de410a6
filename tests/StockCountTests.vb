Imports System.IO
Imports POSMySQL.POSControl

''' <summary>J19: stock count lines, earlier counts, CSV counts, reset to zero, daily and weekly counts.</summary>
Public Class StockCountTests
    ' 2026-01-10 is a Saturday (DayOfWeek 6).
    Private Shared ReadOnly CountDate As New Date(2026, 1, 10)

    ''' <summary>
    ''' ProductLevelID, FromInvID and ToInvID all get invID. shopID is the other half of the
    ''' document key, which these tests set equal to the inventory.
    ''' </summary>
    Private Shared Sub AddDoc(conn As MySqlConnection, docID As Integer, shopID As Integer, docType As Integer, status As Integer, invID As Integer, docDate As String)
        Exec(conn, "INSERT INTO Document (DocumentID, ShopID, DocumentTypeID, DocumentStatus, ProductLevelID, FromInvID, ToInvID, DocumentDate) VALUES (" &
             docID & "," & shopID & "," & docType & "," & status & "," & invID & "," & invID & "," & invID & ",'" & docDate & "')")
    End Sub

    ''' <summary>An approved receipt into invID: flour and sugar in pieces.</summary>
    Private Shared Sub AddStock(conn As MySqlConnection, docID As Integer, invID As Integer, docDate As String, flour As Decimal, sugar As Decimal)
        ' Type 2 at status 2. DocDetailIDs 1 and 2 repeat on every call, and ProductAmount equals
        ' UnitSmallAmount because unit 1 is the piece.
        AddDoc(conn, docID, invID, 2, 2, invID, docDate)
        Exec(conn, "INSERT INTO DocDetail (DocDetailID, DocumentID, ShopID, ProductID, ProductAmount, UnitID, UnitSmallAmount) VALUES " &
             "(1," & docID & "," & invID & ",101," & flour & ",1," & flour & "),(2," & docID & "," & invID & ",102," & sugar & ",1," & sugar & ")")
    End Sub

    ''' <summary>
    ''' table lets a test read DocDetailTemp instead of DocDetail. ExtraValue1 is the system amount
    ''' that AssertLine compares.
    ''' </summary>
    Private Shared Function Lines(conn As MySqlConnection, docID As Integer, shopID As Integer, Optional table As String = "DocDetail") As DataTable
        Return Rows(conn, "SELECT ProductID, ProductAmount, UnitID, UnitName, UnitSmallAmount, ExtraValue1 FROM " & table &
                    " WHERE DocumentID = " & docID & " AND ShopID = " & shopID & " ORDER BY ProductID")
    End Function

    ''' <summary>
    ''' amount and unitID are as counted, while smallAmount and systemAmount are both in pieces.
    ''' </summary>
    Private Shared Sub AssertLine(row As DataRow, materialID As Integer, amount As Decimal, unitID As Integer, smallAmount As Decimal, systemAmount As Decimal)
        Assert.Equal(materialID, CInt(row("ProductID")))
        Assert.Equal(amount, CDec(row("ProductAmount")))
        Assert.Equal(unitID, CInt(row("UnitID")))
        Assert.Equal(smallAmount, CDec(row("UnitSmallAmount")))
        Assert.Equal(systemAmount, CDec(row("ExtraValue1")))
    End Sub

    <Fact>
    Public Sub CountLinesKeepCountedAndSystemAmountsInTheirUnits()
        Using conn = Seed.Basic()
            AddDoc(conn, 10, ShopA, 24, 1, ShopA, "2026-01-10")
            Dim rt As String = ""
            ' Array form: the first amount array is the system stock and the second the counted
            ' amount, both in the given unit. Flour's 2.5 boxes of stock becomes ExtraValue1 30
            ' (2.5 × 12), and 2 counted boxes become 24 pieces. ProductAmount stays 2, with unit
            ' name "box".
            Assert.True(POSInventoryJALLABEXModule.StockCount_AddDocDetail(New CDBUtil(), conn, 10, ShopA, {Flour, Sugar}, {2.5D, 7D}, {2D, 5D}, {2, 1}, False, rt), rt)
            Dim dt = Lines(conn, 10, ShopA)
            Assert.Equal(2, dt.Rows.Count)
            AssertLine(dt.Rows(0), Flour, 2D, 2, 24D, 30D)
            Assert.Equal("box", CStr(dt.Rows(0)("UnitName")))
            AssertLine(dt.Rows(1), Sugar, 5D, 1, 5D, 7D)

            ' A material counted again replaces its own line only.
            Assert.True(POSInventoryJALLABEXModule.StockCount_AddDocDetail(New CDBUtil(), conn, 10, ShopA, Flour, 30D, 20D, 1, False, rt), rt)
            dt = Lines(conn, 10, ShopA)
            Assert.Equal(2, dt.Rows.Count)
            AssertLine(dt.Rows(0), Flour, 20D, 1, 20D, 30D)
            AssertLine(dt.Rows(1), Sugar, 5D, 1, 5D, 7D)

            ' A unit the material lacks, or an approved count, writes nothing.
            Assert.False(POSInventoryJALLABEXModule.StockCount_AddDocDetail(New CDBUtil(), conn, 10, ShopA, {Flour, Sugar}, {0D, 0D}, {1D, 1D}, {1, 3}, False, rt))
            Assert.NotEqual("", rt)
            ' Status 2 marks the count approved, after which no write happens.
            Exec(conn, "UPDATE Document SET DocumentStatus = 2 WHERE DocumentID = 10")
            Assert.False(POSInventoryJALLABEXModule.StockCount_AddDocDetail(New CDBUtil(), conn, 10, ShopA, Sugar, 0D, 9D, 1, False, rt))
            dt = Lines(conn, 10, ShopA)
            AssertLine(dt.Rows(0), Flour, 20D, 1, 20D, 30D)
            AssertLine(dt.Rows(1), Sugar, 5D, 1, 5D, 7D)
        End Using
    End Sub

    <Fact>
    Public Sub RefreshAddsTheListMaterialsMissingWithTheirStockAndAmountsShowInEachUnit()
        Using conn = Seed.Basic()
            Exec(conn, "INSERT INTO DailyStockMaterial (ProductLevelID, ShopID, MaterialID) VALUES (2,2,101),(2,2,102)")
            ' Only this receipt, in shop A and before the count, supplies stock. Shop B's receipt
            ' and the one after CountDate are left out, so sugar's system amount is 7.
            AddStock(conn, 1, ShopA, "2026-01-05", 30, 7)
            AddStock(conn, 2, ShopB, "2026-01-05", 100, 100)
            AddStock(conn, 3, ShopA, "2026-01-11", 100, 100)
            AddDoc(conn, 10, ShopA, 24, 0, ShopA, "2026-01-10")
            Dim rt As String = ""
            ' True routes the line to DocDetailTemp, which is why DocDetail for document 10 stays
            ' empty below.
            Assert.True(POSInventoryJALLABEXModule.StockCount_AddDocDetail(New CDBUtil(), conn, 10, ShopA, Flour, 0D, 1D, 2, True, rt), rt)
            ' Refresh adds only list materials that are missing. Sugar arrives with 0 counted in
            ' unit 1 and 7 in stock. Flour keeps its 1 box (12 pieces) and system 0 from the call
            ' above.
            Assert.True(POSInventoryJALLABEXModule.StockCount_RefreshStockCountMaterialInDocument(New CDBUtil(), conn, 10, ShopA, True, rt), rt)
            Dim dt = Lines(conn, 10, ShopA, "DocDetailTemp")
            Assert.Equal(2, dt.Rows.Count)
            AssertLine(dt.Rows(0), Flour, 1D, 2, 12D, 0D)
            AssertLine(dt.Rows(1), Sugar, 0D, 1, 0D, 7D)
            Assert.Equal(0L, CLng(Scalar(conn, "SELECT COUNT(*) FROM DocDetail WHERE DocumentID = 10")))

            ' A cancelled count is not refreshed.
            Exec(conn, "DELETE FROM DocDetailTemp; UPDATE Document SET DocumentStatus = 99 WHERE DocumentID = 10")
            ' Status 99 marks the count cancelled, so refresh fails and nothing reaches
            ' DocDetailTemp.
            Assert.False(POSInventoryJALLABEXModule.StockCount_RefreshStockCountMaterialInDocument(New CDBUtil(), conn, 10, ShopA, True, rt))
            Assert.Equal(0L, CLng(Scalar(conn, "SELECT COUNT(*) FROM DocDetailTemp")))

            Dim display As DisplayAmountInEachUnitRatio_Data = Nothing
            ' 30 pieces are split across the large units, box first: 2 boxes use 24, leaving 6 in
            ' the piece unit.
            Assert.True(POSInventoryJALLABEXModule.StockCount_DisplayMaterialAmountInEachUnit(New CDBUtil(), conn, "1", Flour, 30D, display, rt), rt)
            Assert.Equal(2, display.DisplayInLargeUnit.Count)
            Assert.Equal("box", display.DisplayInLargeUnit(0).UnitLargeName)
            Assert.Equal(2D, display.DisplayInLargeUnit(0).DisplayAmount)
            Assert.Equal(6D, display.DisplayInLargeUnit(1).DisplayAmount)
            ' 11.6 pieces are less than a box.
            Assert.True(POSInventoryJALLABEXModule.StockCount_DisplayMaterialAmountInEachUnit(New CDBUtil(), conn, "1", Flour, 11.6D, display, rt), rt)
            ' 11.6 is under the 12 of a box, so the box shows 0 and the piece unit keeps all 11.6.
            Assert.Equal({0D, 11.6D}, display.DisplayInLargeUnit.Select(Function(u) u.DisplayAmount))
        End Using
    End Sub

    <Fact>
    Public Sub CsvCountIsReadIntoAListAndItsGoodLinesWritten()
        Using conn = Seed.Basic()
            AddStock(conn, 1, ShopA, "2026-01-05", 30, 7)
            ' A status 1 count dated after the receipt, so the system amounts written later are 30
            ' and 7.
            AddDoc(conn, 10, ShopA, 7, 1, ShopA, "2026-01-31")
            ' A fresh folder per run. The Finally deletes it even when an assert fails.
            Dim folder As String = Path.Combine(Path.GetTempPath(), "stock_" & Guid.NewGuid().ToString("N"))
            Directory.CreateDirectory(folder)
            Try
                Dim csv As String = Path.Combine(folder, "count.csv")
                ' After the header come two good rows, then an unknown code, a count that is not a
                ' number, a unit sugar lacks, and a row with only two fields.
                File.WriteAllLines(csv, {"MaterialCode,MaterialName,Count,UnitName", "M001,Flour,2,box", "M002,Sugar,5,", "M999,Nothing,1,", "M001,Flour,many,box", "M002,Sugar,1,crate", "M002,Sugar"})
                Dim list As List(Of ImportCountStockMaterial_Data) = Nothing
                Dim rt As String = ""
                ' Every data row enters the list with its own CanInsertData and ErrorText, but the
                ' header does not. Loading writes no lines.
                Assert.True(POSInventoryJALLABEXModule.StockCount_LoadStockCountFromCSVToList(New CDBUtil(), conn, csv, list, rt), rt)
                Assert.Equal(6, list.Count)
                Assert.Equal({True, True, False, False, False, False}, list.Select(Function(c) c.CanInsertData).ToArray())
                Assert.All(list.Skip(2), Sub(c) Assert.NotEqual("", c.ErrorText))
                Assert.Equal(Flour, list(0).CountStockMaterial.MaterialID)
                Assert.Equal(24D, list(0).CountStockMaterial.UnitSmallAmount)
                ' Sugar's empty unit name resolves to UnitLargeID 1.
                Assert.Equal(1, list(1).CountStockMaterial.UnitLargeID)
                Assert.Equal(0L, CLng(Scalar(conn, "SELECT COUNT(*) FROM DocDetail WHERE DocumentID = 10")))

                ' Only the two rows with CanInsertData are written. Document 10 is at status 1, so
                ' they go to DocDetail.
                Assert.True(POSInventoryJALLABEXModule.StockCount_AddDocDetailFromStockCountList(New CDBUtil(), conn, 10, ShopA, list, rt), rt)
                Dim dt = Lines(conn, 10, ShopA)
                Assert.Equal(2, dt.Rows.Count)
                AssertLine(dt.Rows(0), Flour, 2D, 2, 24D, 30D)
                AssertLine(dt.Rows(1), Sugar, 5D, 1, 5D, 7D)
                ' A new count takes them in its lines being edited.
                AddDoc(conn, 11, ShopA, 7, 0, ShopA, "2026-01-31")
                ' Document 11 is at status 0, so the same list lands in DocDetailTemp.
                Assert.True(POSInventoryJALLABEXModule.StockCount_AddDocDetailFromStockCountList(New CDBUtil(), conn, 11, ShopA, list, rt), rt)
                Assert.Equal(2, Lines(conn, 11, ShopA, "DocDetailTemp").Rows.Count)

                ' A list with no good line, or a file with only its header, gives False.
                Assert.False(POSInventoryJALLABEXModule.StockCount_AddDocDetailFromStockCountList(New CDBUtil(), conn, 10, ShopA, list.Skip(2).ToList(), rt))
                Assert.NotEqual("", rt)
                ' A header-only file yields no rows and returns False. Document 10 keeps the lines
                ' written earlier.
                File.WriteAllLines(csv, {"MaterialCode,MaterialName,Count,UnitName"})
                Assert.False(POSInventoryJALLABEXModule.StockCount_LoadStockCountFromCSVToList(New CDBUtil(), conn, csv, list, rt))
                Assert.Equal(2, Lines(conn, 10, ShopA).Rows.Count)
            Finally
                Directory.Delete(folder, True)
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub EarlierWorkingDailyAndWeeklyCountsAreCancelled()
        Using conn = Seed.Basic()
            ' Document 10 is the count being kept, and the rest probe the cancel's limits. 11 is
            ' an earlier type 24, and 12 is a working type 30 (status 0) on the same day. 13 is
            ' approved, 14 is type 7, 15 is later, and 16 is in ShopB.
            AddDoc(conn, 10, ShopA, 24, 1, ShopA, "2026-01-10")
            AddDoc(conn, 11, ShopA, 24, 1, ShopA, "2026-01-05")
            AddDoc(conn, 12, ShopA, 30, 0, ShopA, "2026-01-10")
            AddDoc(conn, 13, ShopA, 24, 2, ShopA, "2026-01-04")
            AddDoc(conn, 14, ShopA, 7, 1, ShopA, "2026-01-04")
            AddDoc(conn, 15, ShopA, 24, 1, ShopA, "2026-01-20")
            AddDoc(conn, 16, ShopB, 24, 1, ShopB, "2026-01-05")
            Exec(conn, "UPDATE Document SET UpdateBy = 1 WHERE DocumentID = 10")
            Dim rt As String = ""
            ' Only documents 11 and 12 become 99.
            Assert.True(POSInventoryJALLABEXModule.StockCount_CancelStockCountDocumentBeforeThisDocument(New CDBUtil(), conn, 10, ShopA, rt), rt)
            Dim status = Function() String.Join(",", Rows(conn, "SELECT DocumentStatus FROM Document ORDER BY DocumentID").Rows.Cast(Of DataRow).Select(Function(r) r(0).ToString()))
            Assert.Equal("1,99,99,2,1,1,1", status())
            ' The call takes no staff, and the VoidBy on document 11 matches the UpdateBy set on
            ' document 10.
            Assert.Equal(1, CInt(Scalar(conn, "SELECT VoidBy FROM Document WHERE DocumentID = 11")))

            ' The monthly count of January is dated the 31st: the count of the 20th goes too.
            AddDoc(conn, 20, ShopA, 7, 1, ShopA, "2026-01-31")
            ' For month 1 in ShopA, documents 10 and 15 go to 99. The type 7 documents 14 and 20
            ' and the approved 13 stay as they were.
            Assert.True(POSInventoryJALLABEXModule.StockCount_CancelStockCountDocumentBeforeThisMonth(New CDBUtil(), conn, 1, 2026, ShopA, rt), rt)
            Assert.Equal("99,99,99,2,1,99,1,1", status())

            ' Month 13 and the missing document 99 both fail without changing any status.
            Assert.False(POSInventoryJALLABEXModule.StockCount_CancelStockCountDocumentBeforeThisMonth(New CDBUtil(), conn, 13, 2026, ShopB, rt))
            Assert.False(POSInventoryJALLABEXModule.StockCount_CancelStockCountDocumentBeforeThisDocument(New CDBUtil(), conn, 99, ShopB, rt))
            Assert.Equal("99,99,99,2,1,99,1,1", status())
        End Using
    End Sub

    <Fact>
    Public Sub ResetToZeroApprovesACountOfTheListWithTheMonthStock()
        Using conn = Seed.Basic()
            Exec(conn, "INSERT INTO DailyStockMaterial (ProductLevelID, ShopID, MaterialID) VALUES (2,2,101),(2,2,102)")
            AddStock(conn, 1, ShopA, "2026-01-05", 30, 7)
            ' This receipt is in the month before, and the system amounts of 30 and 7 below show
            ' it is left out.
            AddStock(conn, 2, ShopA, "2025-12-20", 100, 100)
            Dim m = NewModule(conn, 1, ShopA)
            Dim rt As String = ""
            ' Creates one type 24 count dated CountDate and approved at once. Each daily list
            ' material is counted as 0 in unit 1.
            Assert.True(m.StockCount_ResetAllStockToZeroForStockCount(CountDate, ShopA, 24, rt), rt)
            Dim doc = Rows(conn, "SELECT DocumentID, ShopID, DocumentStatus, DocumentDate, ProductLevelID FROM Document WHERE DocumentTypeID = 24")
            Assert.Equal(1, doc.Rows.Count)
            Assert.Equal(2, CInt(doc.Rows(0)("DocumentStatus")))
            Assert.Equal(CountDate, CDate(doc.Rows(0)("DocumentDate")))
            Assert.Equal(ShopA, CInt(doc.Rows(0)("ProductLevelID")))
            Dim dt = Lines(conn, CInt(doc.Rows(0)("DocumentID")), CInt(doc.Rows(0)("ShopID")))
            Assert.Equal(2, dt.Rows.Count)
            AssertLine(dt.Rows(0), Flour, 0D, 1, 0D, 30D)
            AssertLine(dt.Rows(1), Sugar, 0D, 1, 0D, 7D)

            ' An inventory with no daily list gets no count.
            Assert.False(m.StockCount_ResetAllStockToZeroForStockCount(CountDate, ShopB, 24, rt))
            Assert.NotEqual("", rt)
            Assert.Equal(1L, CLng(Scalar(conn, "SELECT COUNT(*) FROM Document WHERE DocumentTypeID = 24")))
        End Using
    End Sub

    <Fact>
    Public Sub DailyAndWeeklyCountsCarryTheStockForwardOnTheirDays()
        Using conn = Seed.Basic()
            ' The weekly list holds sugar only. Property 7 is set to 6, CountDate's DayOfWeek, and
            ' weekly counting is allowed on CountDate but not the day after.
            Exec(conn, "INSERT INTO DailyStockMaterial (ProductLevelID, ShopID, MaterialID) VALUES (2,2,101),(2,2,102);" &
                 "INSERT INTO WeeklyStockMaterial (ProductLevelID, ShopID, MaterialID) VALUES (2,2,102);" &
                 "INSERT INTO ProgramPropertyValue (ProgramTypeID, PropertyID, KeyID, PropertyValue) VALUES (3,7,1,6)")
            AddStock(conn, 1, ShopA, "2026-01-05", 30, 7)
            Dim m = NewModule(conn, 1, ShopA)
            Assert.True(m.StockCount_CanCountDailyStock(CountDate))
            Assert.True(m.StockCount_CanCountWeeklyStock(CountDate))
            Assert.False(m.StockCount_CanCountWeeklyStock(CountDate.AddDays(1)))

            Dim rt As String = ""
            ' Makes a daily count (type 24) of both materials and a weekly count (type 30) of
            ' sugar, both approved. Counted amounts equal the stock of 30 and 7.
            Assert.True(m.StockCount_AutoDailyWeeklyStockCountMaterial(CountDate, ShopA, rt), rt)
            Dim doc = Rows(conn, "SELECT DocumentID, ShopID, DocumentTypeID, DocumentStatus FROM Document WHERE DocumentTypeID IN (24, 30) ORDER BY DocumentTypeID")
            Assert.Equal(2, doc.Rows.Count)
            Assert.All(doc.Rows.Cast(Of DataRow), Sub(r) Assert.Equal(2, CInt(r("DocumentStatus"))))
            Dim daily = Lines(conn, CInt(doc.Rows(0)("DocumentID")), CInt(doc.Rows(0)("ShopID")))
            Assert.Equal(2, daily.Rows.Count)
            AssertLine(daily.Rows(0), Flour, 30D, 1, 30D, 30D)
            AssertLine(daily.Rows(1), Sugar, 7D, 1, 7D, 7D)
            Dim weekly = Lines(conn, CInt(doc.Rows(1)("DocumentID")), CInt(doc.Rows(1)("ShopID")))
            Assert.Equal(1, weekly.Rows.Count)
            AssertLine(weekly.Rows(0), Sugar, 7D, 1, 7D, 7D)

            ' Neither is made twice, nor before an approved count.
            Assert.False(m.StockCount_CanCountDailyStock(CountDate))
            ' The day before an approved daily count is closed as well.
            Assert.False(m.StockCount_CanCountDailyStock(CountDate.AddDays(-1)))
            Assert.False(m.StockCount_AutoDailyWeeklyStockCountMaterial(CountDate, ShopA, rt))
            Assert.NotEqual("", rt)
            Assert.Equal(2L, CLng(Scalar(conn, "SELECT COUNT(*) FROM Document WHERE DocumentTypeID IN (24, 30)")))

            ' The major variant leaves its count working; its date is the last working one.
            Assert.Equal(Date.MinValue, m.StockCount_Daily_GetLastWorkingStockDate(ShopA))
            ' Run on the next day, this creates a type 24 count left at status 1.
            ' GetLastWorkingStockDate then returns that day instead of MinValue.
            Assert.True(m.StockCount_AutoCreateDailyWeeklyStockCountMaterialForMajor(CountDate.AddDays(1), ShopA, rt), rt)
            Assert.Equal(1L, CLng(Scalar(conn, "SELECT COUNT(*) FROM Document WHERE DocumentTypeID = 24 AND DocumentStatus = 1 AND DocumentDate = '2026-01-11'")))
            Assert.Equal(CountDate.AddDays(1), m.StockCount_Daily_GetLastWorkingStockDate(ShopA))
            Assert.False(m.StockCount_CanCountDailyStock(CountDate.AddDays(1)))
            ' The day after the working count is open again.
            Assert.True(m.StockCount_CanCountDailyStock(CountDate.AddDays(2)))
            ' No working weekly count was made, so the weekly date stays MinValue.
            Assert.Equal(Date.MinValue, m.StockCount_Weekly_GetLastWorkingStockDate(ShopA))
        End Using
    End Sub
End Class
