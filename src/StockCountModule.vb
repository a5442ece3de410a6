Imports MySql.Data.MySqlClient
Imports POSMySQL.POSControl
Imports pRoMiSeUtil.pRoMiSeUtil
Imports POSDBSQLFront.POSUtilSQL

''' <summary>
''' Stock count documents: monthly (DOCUMENTTYPE_MONTHLYSTOCK), daily (DOCUMENTTYPE_DAILYSTOCK),
''' weekly (DOCUMENTTYPE_WEEKLYSTOCK) and the other count types of StockCountMaterialSetting.
''' A count line holds the counted amount: ProductAmount in the line's unit (UnitID, UnitName) and
''' UnitSmallAmount in the material's small unit. ExtraValue1 keeps the stock the system held for
''' the material at the count, in the small unit, so the difference can be read from the line.
''' The materials a count covers are the rows of DailyStockMaterial, WeeklyStockMaterial,
''' MonthlyStockMaterial or StockCountMaterial of the inventory.
''' </summary>
Module StockCountModule

#Region "Stock Count Lines"

    ''' <summary>
    ''' Writes one count line per material: stockAmount is the counted and currentAmount the system
    ''' amount, both in unitLargeID of the same position. A material already on the document gets
    ''' its old line replaced; deleteAllOldDocDetail removes every old line first. Nothing is written
    ''' when the document is approved, cancelled or missing, or a material has no such unit.
    ''' </summary>
    Friend Function AddDocDetailForStockCount(ByVal dbUtil As CDBUtil, ByVal conn As MySqlConnection, _
                                              ByVal docID As Integer, ByVal docShopID As Integer, _
                                              ByVal materialID() As Integer, ByVal stockAmount() As Decimal, _
                                              ByVal currentAmount() As Decimal, ByVal unitLargeID() As Integer, _
                                              ByVal insertInDocDetailTemp As Boolean, ByVal deleteAllOldDocDetail As Boolean, _
                                              ByRef resultText As String) As Boolean
        If GetDocumentCanChange(dbUtil, conn, docID, docShopID, resultText) Is Nothing Then
            Return False
        End If

        Dim groupOfMaterialID As String = String.Join(", ", materialID)
        Dim unitRow(materialID.Length - 1) As DataRow
        If materialID.Length > 0 Then
            Dim dtUnit As DataTable = MaterialSQL.GetMaterialDetailAndUnitRatioForGroupOfMaterial(dbUtil, conn, groupOfMaterialID, False)
            For i As Integer = 0 To materialID.Length - 1
                Dim foundRow() As DataRow = dtUnit.Select("MaterialID = " & materialID(i) & " AND SelectUnitID = " & unitLargeID(i))
                If foundRow.Length = 0 Then
                    resultText = "Stock Count : material " & materialID(i) & " has no unit " & unitLargeID(i) & "."
                    Return False
                End If
                unitRow(i) = foundRow(0)
            Next
        End If

        Dim dtTemplateField As DataTable = Nothing
        Dim dtTemplateDetailField As DataTable = Nothing
        Dim dtDocDetailField As DataTable = Nothing
        InventorySQL.GetDocumentFieldData(dbUtil, conn, dtTemplateField, dtTemplateDetailField, dtDocDetailField)

        Dim transaction As MySqlTransaction = conn.BeginTransaction()
        Try
            If deleteAllOldDocDetail = True Then
                InventorySQL.DeleteAllDocumentDetail(dbUtil, conn, transaction, docID, docShopID, insertInDocDetailTemp)
            ElseIf materialID.Length > 0 Then
                InventorySQL.DeleteDocumentDetailFromMaterial(dbUtil, conn, transaction, docID, docShopID, groupOfMaterialID, insertInDocDetailTemp)
            End If

            Dim docDetailID As Integer = InventorySQL.GetNewDocDetailID(dbUtil, conn, transaction, docID, docShopID, insertInDocDetailTemp)
            For i As Integer = 0 To materialID.Length - 1
                Dim smallRatio As Decimal = UnitSmallRatioOfRow(unitRow(i))
                InventorySQL.InsertDocumentDetail(dbUtil, conn, transaction, dtDocDetailField, docID, docShopID, docDetailID + i, _
                                                  materialID(i), stockAmount(i), 0, 0, 0, 0, 0, 0, CInt(unitRow(i)("MaterialTaxType")), _
                                                  CInt(unitRow(i)("UnitSmallID")), unitLargeID(i), CStr(unitRow(i)("UnitLargeName")), _
                                                  stockAmount(i) * smallRatio, 0, insertInDocDetailTemp, _
                                                  "", 0, 0, currentAmount(i) * smallRatio, 0, 0, 0, 0, "", "", "", "", "")
            Next
            transaction.Commit()
        Catch ex As Exception
            resultText = ex.ToString
            transaction.Rollback()
            Return False
        End Try

        resultText = ""
        Return True
    End Function

    ''' <summary>
    ''' Adds the materials of the document's count list (its type and inventory) that the document
    ''' does not have yet, counted 0, with their current stock on the document date.
    ''' </summary>
    Friend Function RefreshStockCountMaterialInDocument(ByVal dbUtil As CDBUtil, ByVal conn As MySqlConnection, _
                                                        ByVal docID As Integer, ByVal docShopID As Integer, _
                                                        ByVal insertInDocDetailTemp As Boolean, ByRef resultText As String) As Boolean
        Dim docRow As DataRow = GetDocumentCanChange(dbUtil, conn, docID, docShopID, resultText)
        If docRow Is Nothing Then
            Return False
        End If
        Dim invID As Integer = CInt(docRow("ProductLevelID"))
        Dim dtMissing As DataTable = InventorySQL.GetStockCountMaterialNotInStockCountDocument(dbUtil, conn, docID, docShopID, _
                                                                                              CInt(docRow("DocumentTypeID")), invID, insertInDocDetailTemp)
        Dim missingMaterialID As New List(Of Integer)
        For Each materialRow As DataRow In dtMissing.Rows
            If missingMaterialID.Contains(CInt(materialRow("MaterialID"))) = False Then
                missingMaterialID.Add(CInt(materialRow("MaterialID")))
            End If
        Next
        If missingMaterialID.Count = 0 Then
            resultText = ""
            Return True
        End If

        Dim materialID() As Integer = missingMaterialID.ToArray
        Dim unitLargeID() As Integer = Nothing
        Dim currentAmount() As Decimal = Nothing
        If GetCountUnitAndCurrentAmount(dbUtil, conn, materialID, DocumentDateOfRow(dbUtil, conn, docRow), invID, unitLargeID, currentAmount, resultText) = False Then
            Return False
        End If
        Dim stockAmount(materialID.Length - 1) As Decimal
        Return AddDocDetailForStockCount(dbUtil, conn, docID, docShopID, materialID, stockAmount, currentAmount, unitLargeID, insertInDocDetailTemp, False, resultText)
    End Function

#End Region

#Region "Cancel Earlier Stock Counts"

    ''' <summary>
    ''' Cancels the working daily, weekly and other stock counts of the document's inventory dated
    ''' on or before it (InventorySQL.CancelStockCountDocumentBeforeThisStockCountDocument), as the
    ''' staff who last updated the document.
    ''' </summary>
    Friend Function CancelStockCountDocumentBeforeThisStockCountDocument(ByVal dbUtil As CDBUtil, ByVal conn As MySqlConnection, _
                                                                        ByVal docID As Integer, ByVal docShopID As Integer, _
                                                                        ByRef resultText As String) As Boolean
        Dim dtDoc As DataTable = GetDocumentRow(dbUtil, conn, docID, docShopID)
        If dtDoc.Rows.Count = 0 Then
            resultText = "Stock Count : the document is not found."
            Return False
        End If
        If IsDBNull(dtDoc.Rows(0)("DocumentDate")) Then
            resultText = "Stock Count : the document has no date yet."
            Return False
        End If
        Return CancelStockCountBefore(dbUtil, conn, docID, docShopID, CDate(dtDoc.Rows(0)("DocumentDate")), _
                                      CInt(dtDoc.Rows(0)("ProductLevelID")), CInt(CompareDocumentModule.ValueOrZero(dtDoc.Rows(0), "UpdateBy")), resultText)
    End Function

    ''' <summary>
    ''' The monthly count of a month is dated its last day. Cancels the working daily, weekly and
    ''' other counts of invID dated up to that day, as the staff who last updated the monthly count
    ''' of that day (0 when there is none).
    ''' </summary>
    Friend Function CancelStockCountDocumentBeforeThisMonthlyStockCount(ByVal dbUtil As CDBUtil, ByVal conn As MySqlConnection, _
                                                                       ByVal docMonth As Integer, ByVal docYear As Integer, ByVal invID As Integer, _
                                                                       ByRef resultText As String) As Boolean
        If docMonth < 1 Or docMonth > 12 Or docYear < 1 Or docYear > 9998 Then
            resultText = "Stock Count : " & docMonth & "/" & docYear & " is not a month."
            Return False
        End If
        Dim monthlyStockDate As Date = New Date(docYear, docMonth, 1).AddMonths(1).AddDays(-1)
        Dim monthlyDocID As Integer = 0
        Dim monthlyDocShopID As Integer = 0
        Dim cancelStaffID As Integer = 0
        Dim dtMonthly As DataTable = InventorySQL.GetStockCountDocument(dbUtil, conn, FormatDateForMySQL(monthlyStockDate), invID)
        For Each monthlyRow As DataRow In dtMonthly.Rows
            If CInt(monthlyRow("DocumentStatus")) <> 99 Then
                monthlyDocID = CInt(monthlyRow("DocumentID"))
                monthlyDocShopID = CInt(monthlyRow("ShopID"))
                cancelStaffID = CInt(CompareDocumentModule.ValueOrZero(monthlyRow, "UpdateBy"))
                Exit For
            End If
        Next
        Return CancelStockCountBefore(dbUtil, conn, monthlyDocID, monthlyDocShopID, monthlyStockDate, invID, cancelStaffID, resultText)
    End Function

    Private Function CancelStockCountBefore(ByVal dbUtil As CDBUtil, ByVal conn As MySqlConnection, _
                                            ByVal docID As Integer, ByVal docShopID As Integer, ByVal docDate As Date, _
                                            ByVal invID As Integer, ByVal cancelStaffID As Integer, ByRef resultText As String) As Boolean
        Try
            Dim updateDate As String = FormatDateTimeForMySQL(GetServerCurrentDateTime(dbUtil, conn))
            InventorySQL.CancelStockCountDocumentBeforeThisStockCountDocument(dbUtil, conn, docID, docShopID, FormatDateForMySQL(docDate), _
                                                                             invID, cancelStaffID, updateDate)
        Catch ex As Exception
            resultText = ex.ToString
            Return False
        End Try
        resultText = ""
        Return True
    End Function

#End Region

#Region "Count File"

    ''' <summary>
    ''' Reads a CSV count file: a header line, then one line per material with the columns of
    ''' ImportCountStockMaterial_Data (material code, material name, counted amount, unit name),
    ''' e.g. M001,Flour,12.5,KG. Each line becomes one entry; a line with an unknown code or unit,
    ''' a count that is not a number or fewer columns keeps its ErrorText and CanInsertData False.
    ''' An empty unit name means the material's base unit. False only when the file cannot be
    ''' read or has no material line.
    ''' </summary>
    Friend Function LoadStockCountDataFromCSVFileToList(ByVal dbUtil As CDBUtil, ByVal conn As MySqlConnection, ByVal csvFileName As String, _
                                                        ByRef countStockMaterialList As List(Of ImportCountStockMaterial_Data), _
                                                        ByRef resultText As String) As Boolean
        Dim arrayData As ArrayList = Nothing
        If DocumentUtil.ReadDataFromCSVFileToArrayList(csvFileName, arrayData, ImportCountStockMaterial_Data.NUMBER_IN_MAPPINGCOUNTSTOCKTEXTARRAY, resultText) = False Then
            Return False
        End If
        If arrayData.Count = 0 Then
            resultText = "Stock Count : the file " & csvFileName & " has no material line."
            Return False
        End If

        Dim loadList As New List(Of ImportCountStockMaterial_Data)
        For Each lineData As String() In arrayData
            Dim countData As New ImportCountStockMaterial_Data
            countData.FromFileName = csvFileName
            loadList.Add(countData)
            With countData.CountStockMaterial
                .MaterialCode = Trim(lineData(ImportCountStockMaterial_Data.POS_MATERIALCODE))
                If lineData.Length < ImportCountStockMaterial_Data.NUMBER_IN_MAPPINGCOUNTSTOCKTEXTARRAY Then
                    SetCountLineError(countData, "The line has fewer than " & ImportCountStockMaterial_Data.NUMBER_IN_MAPPINGCOUNTSTOCKTEXTARRAY & " columns.")
                    Continue For
                End If
                .MaterialName = Trim(lineData(ImportCountStockMaterial_Data.POS_MATERIALNAME))
                .UnitName = Trim(lineData(ImportCountStockMaterial_Data.POS_UNITNAME))
                Dim countText As String = Trim(lineData(ImportCountStockMaterial_Data.POS_COUNTSTOCK))
                If IsNumeric(countText) = False Then
                    SetCountLineError(countData, "The count " & countText & " is not a number.")
                    Continue For
                End If
                .DisplayAmount = CDec(countText)

                Dim dtMaterial As DataTable = MaterialSQL.GetMaterialDetailFromCode(dbUtil, conn, .MaterialCode, POSTypeClass.MaterialConstant.MATERIAL_LIST_BY_MATERIAL_DEPT, _
                                                                                    0, "", "", -1, False)
                If dtMaterial.Rows.Count = 0 Then
                    SetCountLineError(countData, "The material code " & .MaterialCode & " is not found.")
                    Continue For
                End If
                .MaterialID = CInt(dtMaterial.Rows(0)("MaterialID"))
                .MaterialName = CStr(dtMaterial.Rows(0)("MaterialName"))
                .MaterialTaxType = CInt(dtMaterial.Rows(0)("MaterialTaxType"))
                .UnitSmallID = CInt(dtMaterial.Rows(0)("UnitSmallID"))

                Dim dtUnit As DataTable = MaterialSQL.GetAllMaterialUnitRatioForGroupOfMaterial(dbUtil, conn, CStr(.MaterialID))
                Dim unitRow As DataRow = FindUnitByName(dtUnit, .MaterialID, .UnitName)
                If unitRow Is Nothing Then
                    SetCountLineError(countData, "The unit " & .UnitName & " of material " & .MaterialCode & " is not found.")
                    Continue For
                End If
                .UnitLargeID = CInt(unitRow("UnitLargeID"))
                .UnitName = CStr(unitRow("UnitLargeName"))
                .UnitRatio = UnitSmallRatioOfRow(unitRow)
                .UnitSmallAmount = .DisplayAmount * .UnitRatio
            End With
        Next

        countStockMaterialList = loadList
        resultText = ""
        Return True
    End Function

    ''' <summary>
    ''' Writes the entries that CanInsertData into the document as count lines, each with the current
    ''' stock of its material on the document date, into DocDetailTemp while the document is new.
    ''' </summary>
    Friend Function AddDocDetailFromStockCountListFromFile(ByVal dbUtil As CDBUtil, ByVal conn As MySqlConnection, _
                                                           ByVal docID As Integer, ByVal docShopID As Integer, _
                                                           ByVal countStockMaterialList As List(Of ImportCountStockMaterial_Data), _
                                                           ByRef resultText As String) As Boolean
        Dim insertList As New List(Of MaterialAmountPerInventory_Data)
        If countStockMaterialList IsNot Nothing Then
            For Each countData As ImportCountStockMaterial_Data In countStockMaterialList
                If countData.CanInsertData = True Then insertList.Add(countData.CountStockMaterial)
            Next
        End If
        If insertList.Count = 0 Then
            resultText = "Stock Count : the list has no material that can be added."
            Return False
        End If
        Dim docRow As DataRow = GetDocumentCanChange(dbUtil, conn, docID, docShopID, resultText)
        If docRow Is Nothing Then
            Return False
        End If

        Dim materialID(insertList.Count - 1) As Integer
        Dim stockAmount(insertList.Count - 1) As Decimal
        Dim currentAmount(insertList.Count - 1) As Decimal
        Dim unitLargeID(insertList.Count - 1) As Integer
        For i As Integer = 0 To insertList.Count - 1
            materialID(i) = insertList(i).MaterialID
        Next
        Dim dtCurrent As DataTable = InventorySQL.GetCurrentStockForMaterial(dbUtil, conn, DocumentDateOfRow(dbUtil, conn, docRow), _
                                                                            CInt(docRow("ProductLevelID")), String.Join(", ", materialID))
        For i As Integer = 0 To insertList.Count - 1
            stockAmount(i) = insertList(i).DisplayAmount
            unitLargeID(i) = insertList(i).UnitLargeID
            If insertList(i).UnitRatio = 0 Then insertList(i).UnitRatio = 1
            currentAmount(i) = CurrentSmallAmount(dtCurrent, materialID(i)) / insertList(i).UnitRatio
        Next
        Return AddDocDetailForStockCount(dbUtil, conn, docID, docShopID, materialID, stockAmount, currentAmount, unitLargeID, _
                                         CInt(docRow("DocumentStatus")) = 0, False, resultText)
    End Function

    Private Sub SetCountLineError(ByVal countData As ImportCountStockMaterial_Data, ByVal errorText As String)
        countData.ErrorText = errorText
        countData.CanInsertData = False
    End Sub

#End Region

#Region "Reset To Zero, Daily And Weekly Counts"

    ''' <summary>
    ''' Makes and approves a count of stockCountDocType for inventoryID on documentDate with every
    ''' material of that count's list counted 0, each line keeping the stock of the month so far
    ''' (InventorySQL.GetCurrentStockForResetStockToZero) as its current amount.
    ''' </summary>
    Friend Function ResetMaterialStockToZeroForStockCount(ByVal clsVariable As ClassGlobalVariable, ByVal stockCountDocType As Integer, _
                                                          ByVal documentDate As Date, ByVal inventoryID As Integer, _
                                                          ByRef resultText As String) As Boolean
        Dim dtCurrent As DataTable = InventorySQL.GetCurrentStockForResetStockToZero(clsVariable.DocDBUtil, clsVariable.DocConn, documentDate, inventoryID, _
                                                                                    clsVariable.DocCurrentStaffData.iStaffID, stockCountDocType)
        Dim materialID As New List(Of Integer)
        Dim currentAmount As New List(Of Decimal)
        Dim unitLargeID As New List(Of Integer)
        For Each currentRow As DataRow In dtCurrent.Rows
            ' A material with more than one unit of ratio 1 comes once per unit; the first is kept.
            If materialID.Contains(CInt(currentRow("MaterialID"))) = False Then
                materialID.Add(CInt(currentRow("MaterialID")))
                If IsDBNull(currentRow("CurrentAmount")) Then
                    currentAmount.Add(0)
                Else
                    currentAmount.Add(CDec(currentRow("CurrentAmount")))
                End If
                unitLargeID.Add(CInt(currentRow("UnitLargeID")))
            End If
        Next
        If materialID.Count = 0 Then
            resultText = "Stock Count : inventory " & inventoryID & " has no material to count for document type " & stockCountDocType & "."
            Return False
        End If

        Dim stockAmount(materialID.Count - 1) As Decimal
        Dim docData As Document_Data = Nothing
        If CreateStockCountDocument(clsVariable, stockCountDocType, inventoryID, documentDate, materialID.ToArray, stockAmount, _
                                    currentAmount.ToArray, unitLargeID.ToArray, docData, resultText) = False Then
            Return False
        End If
        Return ApproveCreatedStockCountDocument(clsVariable, docData, resultText)
    End Function

    ''' <summary>
    ''' Makes the daily and the weekly count of inventoryID for documentDate, each when
    ''' CanCountDailyOrWeeklyStock allows it and its list has materials. The current stock is carried
    ''' forward as the counted amount. With approveStockCountDocument the counts are approved at
    ''' once; otherwise they stay working for the staff to correct. False when no count was made.
    ''' </summary>
    Friend Function AutoForwardStockCount(ByVal clsVariable As ClassGlobalVariable, ByVal documentDate As Date, ByVal inventoryID As Integer, _
                                          ByVal approveStockCountDocument As Boolean, ByRef resultText As String) As Boolean
        ' Both are checked before either is made: an approved daily count of the date would bar the
        ' weekly one.
        Dim countLevel As New List(Of POSTypeClass.Unit_Data.StandardUnitLevel)
        For Each level As POSTypeClass.Unit_Data.StandardUnitLevel In New POSTypeClass.Unit_Data.StandardUnitLevel() {POSTypeClass.Unit_Data.StandardUnitLevel.Day, POSTypeClass.Unit_Data.StandardUnitLevel.Week}
            If CanCountStock(clsVariable, documentDate, inventoryID, level) = True Then countLevel.Add(level)
        Next
        ' Both are saved before either is approved, since an approved count bars a later save of
        ' the same date.
        Dim createDocument As New List(Of Document_Data)
        For Each level As POSTypeClass.Unit_Data.StandardUnitLevel In countLevel
            Dim docType As Integer = StockCountDocumentType(level)
            Dim groupOfMaterialID As String = MaterialSQL.ListAllStockMaterialID(clsVariable.DocDBUtil, clsVariable.DocConn, inventoryID, docType)
            If groupOfMaterialID = "" Then Continue For

            Dim materialID() As Integer = Array.ConvertAll(Split(groupOfMaterialID, ","), Function(idText As String) CInt(Trim(idText)))
            Dim unitLargeID() As Integer = Nothing
            Dim currentAmount() As Decimal = Nothing
            If GetCountUnitAndCurrentAmount(clsVariable.DocDBUtil, clsVariable.DocConn, materialID, documentDate, inventoryID, unitLargeID, currentAmount, resultText) = False Then
                Return False
            End If
            Dim docData As Document_Data = Nothing
            If CreateStockCountDocument(clsVariable, docType, inventoryID, documentDate, materialID, currentAmount, currentAmount, unitLargeID, _
                                        docData, resultText) = False Then
                Return False
            End If
            createDocument.Add(docData)
        Next
        If createDocument.Count = 0 Then
            resultText = "Stock Count : no daily or weekly count can be made for inventory " & inventoryID & " on " & documentDate.ToString("yyyy-MM-dd") & "."
            Return False
        End If
        If approveStockCountDocument = True Then
            For Each docData As Document_Data In createDocument
                If ApproveCreatedStockCountDocument(clsVariable, docData, resultText) = False Then Return False
            Next
        End If
        resultText = ""
        Return True
    End Function

    ''' <summary>
    ''' Whether the daily (StandardUnitLevel.Day) or weekly (Week) count of the module's inventory may
    ''' be made for documentDate: the weekly one only on the day of the week of program property 7
    ''' (InventorySQL.GetWeeklyStockcountDay, 0 = Sunday), neither when a count of that type already
    ''' exists for the date or an approved daily, weekly or other count is dated on or after it.
    ''' </summary>
    Friend Function CanCountDailyOrWeeklyStock(ByVal clsVariable As ClassGlobalVariable, ByVal documentDate As Date, _
                                               ByVal countLevel As POSTypeClass.Unit_Data.StandardUnitLevel) As Boolean
        Return CanCountStock(clsVariable, documentDate, clsVariable.DefaultDocShopID, countLevel)
    End Function

    Private Function CanCountStock(ByVal clsVariable As ClassGlobalVariable, ByVal documentDate As Date, ByVal invID As Integer, _
                                   ByVal countLevel As POSTypeClass.Unit_Data.StandardUnitLevel) As Boolean
        Dim docType As Integer = StockCountDocumentType(countLevel)
        If docType = 0 Then Return False
        If countLevel = POSTypeClass.Unit_Data.StandardUnitLevel.Week Then
            If InventorySQL.GetWeeklyStockcountDay(clsVariable.DocDBUtil, clsVariable.DocConn) <> CInt(documentDate.DayOfWeek) Then
                Return False
            End If
        End If

        Dim lastApproveStockDate As Date
        Dim lastStockDate As Date = InventorySQL.GetLastEndDayDocumentDate(clsVariable.DocDBUtil, clsVariable.DocConn, invID, lastApproveStockDate)
        If lastStockDate <> Date.MinValue And documentDate.Date <= lastStockDate.Date Then
            Return False
        End If
        Dim dtSameDay As DataTable = InventorySQL.GetDocumentByDocumentTypeAndDate(clsVariable.DocDBUtil, clsVariable.DocConn, CStr(docType), _
                                                                                  FormatDateForMySQL(documentDate), "0, 1, 2", invID)
        Return dtSameDay.Rows.Count = 0
    End Function

    Private Function StockCountDocumentType(ByVal countLevel As POSTypeClass.Unit_Data.StandardUnitLevel) As Integer
        Select Case countLevel
            Case POSTypeClass.Unit_Data.StandardUnitLevel.Day
                Return Document_Data.DOCUMENTTYPE_DAILYSTOCK
            Case POSTypeClass.Unit_Data.StandardUnitLevel.Week
                Return Document_Data.DOCUMENTTYPE_WEEKLYSTOCK
            Case Else
                Return 0
        End Select
    End Function

    ''' <summary>
    ''' Creates, fills and saves a count document (status 1, released for anybody to open). A count
    ''' that cannot be filled or saved is removed again.
    ''' </summary>
    Private Function CreateStockCountDocument(ByVal clsVariable As ClassGlobalVariable, ByVal docType As Integer, ByVal invID As Integer, ByVal docDate As Date, _
                                              ByVal materialID() As Integer, ByVal stockAmount() As Decimal, ByVal currentAmount() As Decimal, _
                                              ByVal unitLargeID() As Integer, ByRef docData As Document_Data, ByRef resultText As String) As Boolean
        docData = New Document_Data
        If DocumentModule.CreateNewDocument(clsVariable, docType, invID, invID, -1, -1, False, 0, 0, 0, 0, docDate, docData, resultText) = False Then
            Return False
        End If
        If AddDocDetailForStockCount(clsVariable.DocDBUtil, clsVariable.DocConn, docData.DocumentID, docData.DocumentShopID, materialID, stockAmount, _
                                     currentAmount, unitLargeID, True, True, resultText) = False OrElse _
           DocumentModule.SaveDocumentDataIntoDB(clsVariable, docData, invID, invID, docDate, 0, 0, Date.MinValue, 0, 0, 0, "", "", False, resultText) = False Then
            Dim saveError As String = resultText
            InventorySQL.ClearTempDoucmentFromDatabase(clsVariable.DocDBUtil, clsVariable.DocConn, docData.DocumentID, docData.DocumentShopID)
            resultText = saveError
            Return False
        End If
        DocumentUtil.ReleaseCurrentAccessStaff(clsVariable, docData.DocumentID, docData.DocumentShopID)
        resultText = ""
        Return True
    End Function

    ''' <summary>
    ''' Approves a count made here on its own date, lines as they are: the general approval would
    ''' drop the lines counted 0.
    ''' </summary>
    Private Function ApproveCreatedStockCountDocument(ByVal clsVariable As ClassGlobalVariable, ByVal docData As Document_Data, ByRef resultText As String) As Boolean
        Dim updateDate As String = FormatDateTimeForMySQL(GetServerCurrentDateTime(clsVariable.DocDBUtil, clsVariable.DocConn))
        Dim transaction As MySqlTransaction = clsVariable.DocConn.BeginTransaction()
        Try
            InventorySQL.ApproveDocument(clsVariable.DocDBUtil, clsVariable.DocConn, transaction, docData.DocumentID, docData.DocumentShopID, _
                                         FormatDateForMySQL(docData.DocumentDate), clsVariable.DocCurrentStaffData.iStaffID, updateDate, clsVariable.HasIsUpdateDocDetailField)
            transaction.Commit()
        Catch ex As Exception
            resultText = ex.ToString
            transaction.Rollback()
            Return False
        End Try
        resultText = ""
        Return True
    End Function

#End Region

#Region "Units, amounts and document rows"

    ''' <summary>
    ''' Per material: the unit its count line takes (the unit of ratio 1, else the one of the
    ''' smallest ratio) and its current stock on docDate in that unit. False when a material has
    ''' no unit.
    ''' </summary>
    Private Function GetCountUnitAndCurrentAmount(ByVal dbUtil As CDBUtil, ByVal conn As MySqlConnection, ByVal materialID() As Integer, _
                                                  ByVal docDate As Date, ByVal invID As Integer, _
                                                  ByRef unitLargeID() As Integer, ByRef currentAmount() As Decimal, ByRef resultText As String) As Boolean
        Dim groupOfMaterialID As String = String.Join(", ", materialID)
        Dim dtUnit As DataTable = MaterialSQL.GetAllMaterialUnitRatioForGroupOfMaterial(dbUtil, conn, groupOfMaterialID)
        Dim dtCurrent As DataTable = InventorySQL.GetCurrentStockForMaterial(dbUtil, conn, docDate, invID, groupOfMaterialID)
        ReDim unitLargeID(materialID.Length - 1)
        ReDim currentAmount(materialID.Length - 1)
        For i As Integer = 0 To materialID.Length - 1
            Dim unitRow As DataRow = FindUnitByName(dtUnit, materialID(i), "")
            If unitRow Is Nothing Then
                resultText = "Stock Count : material " & materialID(i) & " has no unit."
                Return False
            End If
            unitLargeID(i) = CInt(unitRow("UnitLargeID"))
            currentAmount(i) = CurrentSmallAmount(dtCurrent, materialID(i)) / UnitSmallRatioOfRow(unitRow)
        Next
        Return True
    End Function

    ''' <summary>
    ''' The unit row (of GetAllMaterialUnitRatioForGroupOfMaterial) of the material named unitName;
    ''' for an empty name the unit of ratio 1, else the first. Nothing when there is none.
    ''' </summary>
    Private Function FindUnitByName(ByVal dtUnit As DataTable, ByVal materialID As Integer, ByVal unitName As String) As DataRow
        Dim materialUnit() As DataRow = dtUnit.Select("MaterialID = " & materialID)
        If materialUnit.Length = 0 Then Return Nothing
        For Each unitRow As DataRow In materialUnit
            If unitName = "" Then
                If UnitSmallRatioOfRow(unitRow) = 1 Then Return unitRow
            ElseIf String.Compare(Trim(CStr(unitRow("UnitLargeName"))), unitName, True) = 0 Then
                Return unitRow
            End If
        Next
        If unitName = "" Then Return materialUnit(0)
        Return Nothing
    End Function

    ''' <summary>Small units in one of the row's unit: UnitSmallRatio / UnitLargeRatio (a 0 ratio counts as 1).</summary>
    Private Function UnitSmallRatioOfRow(ByVal unitRow As DataRow) As Decimal
        Dim largeRatio As Decimal = CDec(unitRow("UnitLargeRatio"))
        Dim smallRatio As Decimal = CDec(unitRow("UnitSmallRatio"))
        If largeRatio = 0 Then largeRatio = 1
        If smallRatio = 0 Then smallRatio = 1
        Return smallRatio / largeRatio
    End Function

    Private Function CurrentSmallAmount(ByVal dtCurrent As DataTable, ByVal materialID As Integer) As Decimal
        Dim currentRow() As DataRow = dtCurrent.Select("MaterialID = " & materialID)
        If currentRow.Length = 0 Then Return 0
        Return CompareDocumentModule.ValueOrZero(currentRow(0), "CurrentAmount")
    End Function

    ''' <summary>The document date of the row; a new document without a date counts on the server's date.</summary>
    Private Function DocumentDateOfRow(ByVal dbUtil As CDBUtil, ByVal conn As MySqlConnection, ByVal docRow As DataRow) As Date
        If IsDBNull(docRow("DocumentDate")) Then Return GetServerCurrentDateTime(dbUtil, conn).Date
        Return CDate(docRow("DocumentDate"))
    End Function

    ''' <summary>The document's row if it exists and is new (0) or working (1); otherwise Nothing with the reason in resultText.</summary>
    Private Function GetDocumentCanChange(ByVal dbUtil As CDBUtil, ByVal conn As MySqlConnection, ByVal docID As Integer, ByVal docShopID As Integer, _
                                          ByRef resultText As String) As DataRow
        Dim dtDoc As DataTable = GetDocumentRow(dbUtil, conn, docID, docShopID)
        If dtDoc.Rows.Count = 0 Then
            resultText = "Stock Count : the document is not found."
            Return Nothing
        End If
        Select Case CInt(dtDoc.Rows(0)("DocumentStatus"))
            Case 0, 1
                Return dtDoc.Rows(0)
            Case Else
                resultText = "Stock Count : an approved or cancelled document cannot be changed."
                Return Nothing
        End Select
    End Function

    Private Function GetDocumentRow(ByVal dbUtil As CDBUtil, ByVal conn As MySqlConnection, ByVal docID As Integer, ByVal docShopID As Integer) As DataTable
        Return InventorySQL.ListWithParameters("Select DocumentID, ShopID, DocumentTypeID, ProductLevelID, DocumentDate, DocumentStatus, UpdateBy " & _
                                               "From Document Where DocumentID = @docID AND ShopID = @docShopID", conn, _
                                               New MySqlParameter("@docID", docID), New MySqlParameter("@docShopID", docShopID))
    End Function

#End Region

End Module
