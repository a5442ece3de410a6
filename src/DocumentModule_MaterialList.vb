' Builds and saves the material lines of an inventory document. It joins material master data,
' display units set per document type, last-order amounts and the document's existing detail rows.
' Reads go through the SQL helper classes on clsVariable.DocConn and return DataTables, which are
' matched to materials with DataTable.Select on MaterialID. Amounts move between a small-unit
' quantity stored in the tables and a display quantity scaled by each material's
' UnitLargeRatio/UnitSmallRatio pair. The update function takes a list of the same
' MaterialWithDocDetail_Data type and writes its inserts, updates and deletes inside one
' serializable transaction. It mirrors each change in docData.DocDetailList so the in-memory
' document matches the tables.
Imports POSTypeClass
Imports pRoMiSeUtil
Imports MySql.Data.MySqlClient
Imports POSMySQL
Imports CostingClass
Imports pRoMiSeProgramProperty
Imports clsGenerateSQLStatment
Imports POSDBSQLFront
Imports POSInventoryLangModule

Partial Module DocumentModule


#Region "Summary Amount In Document"

    ''' <summary>
    ''' Totals each material's amount in one document for one inventory and returns one
    ''' MaterialAmountPerInventory_Data per material. Each entry holds the small-unit amount and
    ''' that amount scaled by the display-unit ratio. Inventory code and name become empty strings
    ''' when the inventory lookup returns no row. Only materials returned by the display-unit query
    ''' appear in the result. The function reports success with an empty resultText whenever it
    ''' returns, and any exception from the queries reaches the caller.
    ''' </summary>
    Friend Function SummaryMaterialAmountInDocument(ByVal clsVariable As ClassGlobalVariable, ByVal docID As Integer, ByVal docShopID As Integer, ByVal invID As Integer, ByVal docForm As Document_Data.DocumentFormType, ByVal docType As Integer, ByVal isFromDocumentBatch As Boolean, ByRef summaryMaterialAmount As List(Of MaterialAmountPerInventory_Data), ByRef resultText As String) As Boolean
        Dim dtGroupOfInv As DataTable
        'อ่านข้อมูลคลังสินค้า
        dtGroupOfInv = DocumentBatchSQL.GetGroupOfInventoryDetail(clsVariable.DocDBUtil, clsVariable.DocConn, invID)
        Dim iInv As Integer
        Dim invCode As String
        Dim invName As String
        If dtGroupOfInv.Rows.Count = 0 Then
            invCode = ""
            invName = ""
        Else
            invCode = dtGroupOfInv.Rows(0).Item("InventoryCode")
            invName = dtGroupOfInv.Rows(0).Item("InventoryName")
        End If

        Dim unitLargeRatio As Decimal
        Dim amountInUnitLarge As Decimal
        Dim amountInUnitSmall As Decimal
        Dim dtMaterialDisplayUnit As DataTable
        Dim unitDataRow() As DataRow
        Dim strUnitSmallID As String
        Dim i As Integer
        ' The literal list "2, 1" is only the unit-filter argument for the summary query below;
        ' the variable is cleared afterwards and reused for the material ID list.
        strUnitSmallID = 2 & ", " & 1

        'อ่านจำนวนทั้งหมดมาแยกในแต่ละหน่วย
        dtGroupOfInv = InventorySQL.GetSummaryMaterialSmallAmountInDocument(clsVariable.DocDBUtil, clsVariable.DocConn, docID, docShopID, docType, isFromDocumentBatch, strUnitSmallID)

        ' Collects "id1, id2, " from every material in the summary; the trailing comma and space
        ' are cut off before the unit query.
        strUnitSmallID = ""
        For iInv = 0 To dtGroupOfInv.Rows.Count - 1
            strUnitSmallID &= dtGroupOfInv.Rows(iInv).Item("MaterialID") & ", "
        Next
        ' When the summary is empty, no unit query runs and the empty DataTable makes the loop add
        ' nothing, so summaryMaterialAmount comes back as an empty list.
        If strUnitSmallID <> "" Then
            strUnitSmallID = Mid(strUnitSmallID, 1, Len(strUnitSmallID) - 2)

            ' iInv is reused here to hold the unit-setting document type, not a row index.
            iInv = ReturnDocumentTypeForUnitSetting(docForm, docType)

            dtMaterialDisplayUnit = DocumentBatchSQL.GetMaterialDisplayUnit(clsVariable.DocDBUtil, clsVariable.DocConn, strUnitSmallID, iInv, True, True, clsVariable.DocCurrentStaffData.iStaffID)
        Else
            dtMaterialDisplayUnit = New DataTable
        End If

        summaryMaterialAmount = New List(Of MaterialAmountPerInventory_Data)

        'อ่านข้อมูลหน่วยหลัก ที่จะแสดงในแต่ละสินค้า 
        For i = 0 To dtMaterialDisplayUnit.Rows.Count - 1
            ' Finds this material's summary row; a material with display units but no summary row
            ' gets zero amounts.
            unitDataRow = dtGroupOfInv.Select("MaterialID = " & dtMaterialDisplayUnit.Rows(i).Item("MaterialID"))

            ' A zero UnitSmallRatio falls back to a ratio of 1 so the division never runs on zero.
            ' Example: UnitLargeRatio 1 and UnitSmallRatio 12 give about 0.0833; UnitSmallRatio 0
            ' gives 1.
            If dtMaterialDisplayUnit.Rows(i).Item("UnitSmallRatio") = 0 Then
                unitLargeRatio = 1
            Else
                unitLargeRatio = dtMaterialDisplayUnit.Rows(i).Item("UnitLargeRatio") / dtMaterialDisplayUnit.Rows(i).Item("UnitSmallRatio")
            End If

            If unitDataRow.Length = 0 Then
                amountInUnitSmall = 0
                amountInUnitLarge = 0
            Else
                ' A DBNull sum counts as zero.
                If IsDBNull(unitDataRow(0).Item("UnitSmallAmount")) = False Then
                    amountInUnitSmall = unitDataRow(0).Item("UnitSmallAmount")
                Else
                    amountInUnitSmall = 0
                End If
                ' Format rounds the product to four decimal places, and the string converts back
                ' to Decimal. Example: 30 small units with ratio 1/12 give 2.5000; 5 units with
                ' the same ratio give 0.4167.
                amountInUnitLarge = Format(amountInUnitSmall * unitLargeRatio, "0.0000")
            End If

            ' MaterialTaxType is converted with CInt; the other columns pass as they come from the
            ' row.
            summaryMaterialAmount.Add(MaterialAmountPerInventory_Data.NewMaterialAmountPerInventory(invID, invCode, invName, dtMaterialDisplayUnit.Rows(i).Item("MaterialID"), dtMaterialDisplayUnit.Rows(i).Item("MaterialCode"), dtMaterialDisplayUnit.Rows(i).Item("MaterialName"), amountInUnitLarge, amountInUnitSmall, dtMaterialDisplayUnit.Rows(i).Item("UnitSmallID"), dtMaterialDisplayUnit.Rows(i).Item("UnitLargeID"), dtMaterialDisplayUnit.Rows(i).Item("UnitLargeName"), unitLargeRatio, CInt(dtMaterialDisplayUnit.Rows(i).Item("MaterialTaxType"))))
        Next
        resultText = ""
        Return True
    End Function
#End Region

#Region "List Data"

    ''' <summary>
    ''' Produces one MaterialWithDocDetail_Data per material in the comma-separated
    ''' groupOfMaterialID, in material-code order. Each entry is filled with display-unit data,
    ''' last-order figures for the chosen inventory, and the values already entered in docData. On
    ''' any exception it returns False with the exception text, and the output list may hold only
    ''' the materials handled so far.
    ''' </summary>
    Friend Function ListGroupOfMaterialDataWithDocDetail(ByVal clsVariable As ClassGlobalVariable, ByVal groupOfMaterialID As String, ByVal docData As Document_Data, ByRef groupOfMaterialWithDocDetail As List(Of MaterialWithDocDetail_Data), ByRef resultText As String) As Boolean
        Dim groupOfMaterialDetail As DataTable
        Dim i As Integer
        Dim materialUnitDetail As DataTable
        Dim lastOrderAmountDetail As DataTable
        Dim lastOrderAmountDetailRow() As DataRow
        Dim materialUnitDetailRow() As DataRow
        Dim amountInUnitSmall As Decimal
        Dim netPrice As Decimal
        Dim vat As Decimal
        Dim lastDate As Date
        Dim inventoryID As Integer
        Dim matData As MaterialWithDocDetail_Data
        Try
            'อ่านข้อมูลทั่วไปของสินค้า
            groupOfMaterialDetail = MaterialSQL.GetGroupOfMaterialDetailOrderByMaterialCode(clsVariable.DocDBUtil, clsVariable.DocConn, groupOfMaterialID)
            'อ่านข้อมูลของการแสดง Unit 
            i = ReturnDocumentTypeForUnitSetting(docData.DocumentForm, docData.DocumentType)
            ' i holds the unit-setting document type from the call just above; it is reused only
            ' as a loop counter afterwards.
            materialUnitDetail = DocumentBatchSQL.GetMaterialDisplayUnit(clsVariable.DocDBUtil, clsVariable.DocConn, groupOfMaterialID, i, True, False, clsVariable.DocCurrentStaffData.iStaffID)

            ' The inventory for last-order amounts is chosen from the document form together with
            ' the document's source and destination inventories.
            inventoryID = MaterialModule.GetInventoryIDForDocumentLastAmount(docData.DocumentForm, docData.DocumentInventoryID, docData.DocumentToInventoryID)
            'อ่านจำนวนวันล่าสุดตาม Setting ของฟอร์มนั้นๆ ที่ Inventory นั้น
            lastOrderAmountDetail = MaterialSQL.GetMaterialLastOrderAmount(clsVariable.DocDBUtil, clsVariable.DocConn, groupOfMaterialID, inventoryID, ReturnDocumentTypeForLastOrderAmount(docData.DocumentForm, docData.DocumentType))

            groupOfMaterialWithDocDetail = New List(Of MaterialWithDocDetail_Data)
            For i = 0 To groupOfMaterialDetail.Rows.Count - 1
                ' A material with no display-unit row gets placeholder units: its own UnitSmallID,
                ' empty names, both ratios 1 and no last-order data.
                materialUnitDetailRow = materialUnitDetail.Select("MaterialID = " & groupOfMaterialDetail.Rows(i).Item("MaterialID"))

                If materialUnitDetailRow.Length = 0 Then
                    matData = MaterialWithDocDetail_Data.NewMaterialData(groupOfMaterialDetail.Rows(i).Item("MaterialID"), groupOfMaterialDetail.Rows(i).Item("MaterialDeptID"), groupOfMaterialDetail.Rows(i).Item("MaterialCode"), groupOfMaterialDetail.Rows(i).Item("MaterialName"), groupOfMaterialDetail.Rows(i).Item("MaterialTypeID"), groupOfMaterialDetail.Rows(i).Item("MaterialTaxType"), groupOfMaterialDetail.Rows(i).Item("UnitSmallID"), "", 1, 0, "", 1, 0, 0, 0, 0, 0, Nothing)
                Else
                    ' Last-order data is looked up only when display units exist; a missing row
                    ' leaves amount, price and VAT at zero and the date at Nothing.
                    lastOrderAmountDetailRow = lastOrderAmountDetail.Select("MaterialID = " & groupOfMaterialDetail.Rows(i).Item("MaterialID"))
                    If lastOrderAmountDetailRow.Length = 0 Then
                        amountInUnitSmall = 0
                        netPrice = 0
                        vat = 0
                        lastDate = Nothing
                    Else
                        ' Writing 1 into the DataRow changes the materialUnitDetail table itself,
                        ' so the replaced ratio also goes into NewMaterialData below. When no
                        ' last-order row exists this replacement is skipped and a zero ratio
                        ' passes through.
                        If materialUnitDetailRow(0).Item("UnitSmallRatio") = 0 Then
                            materialUnitDetailRow(0).Item("UnitSmallRatio") = 1
                        End If
                        ' The stored last amount is scaled by UnitLargeRatio/UnitSmallRatio.
                        ' Example: 24 stored units with UnitLargeRatio 1 and UnitSmallRatio 12
                        ' give 2.
                        amountInUnitSmall = lastOrderAmountDetailRow(0).Item("UnitSmallAmount") * materialUnitDetailRow(0).Item("UnitLargeRatio") / materialUnitDetailRow(0).Item("UnitSmallRatio")
                        netPrice = lastOrderAmountDetailRow(0).Item("MaterialNetPrice")
                        vat = lastOrderAmountDetailRow(0).Item("MaterialVAT")
                        If IsDBNull(lastOrderAmountDetailRow(0).Item("MaterialLastDate")) = False Then
                            lastDate = lastOrderAmountDetailRow(0).Item("MaterialLastDate")
                        Else
                            lastDate = Nothing
                        End If
                    End If

                    matData = MaterialWithDocDetail_Data.NewMaterialData(groupOfMaterialDetail.Rows(i).Item("MaterialID"), groupOfMaterialDetail.Rows(i).Item("MaterialDeptID"), groupOfMaterialDetail.Rows(i).Item("MaterialCode"), groupOfMaterialDetail.Rows(i).Item("MaterialName"), groupOfMaterialDetail.Rows(i).Item("MaterialTypeID"), groupOfMaterialDetail.Rows(i).Item("MaterialTaxType"), materialUnitDetailRow(0).Item("UnitSmallID"), materialUnitDetailRow(0).Item("UnitSmallName"), materialUnitDetailRow(0).Item("UnitSmallRatio"), materialUnitDetailRow(0).Item("UnitLargeID"), materialUnitDetailRow(0).Item("UnitLargeName"), materialUnitDetailRow(0).Item("UnitLargeRatio"), materialUnitDetailRow(0).Item("IsDefault"), 0, amountInUnitSmall, netPrice, vat, lastDate)
                End If

                ' Values already in the document override the defaults. The loop does not stop at
                ' the first match, so if several details share the MaterialID the last one wins.
                For Each docDetail As DocumentDetail_Data In docData.DocDetailList
                    If docDetail.MaterialID = matData.MaterialData.MaterialID Then
                        matData.Amount = docDetail.Amount
                        matData.PricePerUnit = docDetail.PricePerUnit
                        matData.MaterialDiscount = docDetail.MaterialDiscount
                        matData.MaterialVAT = docDetail.MaterialVAT
                        matData.MaterialTotalPriceBeforeDiscount = docDetail.MaterialTotalPriceBeforeDiscount
                        matData.MaterialNetPrice = docDetail.MaterialNetPrice
                        matData.PricePerUnitBeforeMark = docDetail.PricePerUnitBeforeMark
                        matData.MarkUpPercent = docDetail.MarkUpPercent
                        matData.DiscountPercent = docDetail.DiscountPercent
                        matData.DiscountAmount = docDetail.DiscountAmount

                        ' When the detail was saved in a unit other than this material's current
                        ' large unit, Amount is rebuilt from the stored small-unit amount so the
                        ' quantity matches the display unit.
                        If docDetail.UnitID <> matData.UnitData.UnitLargeID Then
                            ' Both ratios must be non-zero; otherwise the copied detail values are
                            ' kept unchanged.
                            If matData.UnitData.UnitLargeRatio <> 0 AndAlso matData.UnitData.UnitSmallRatio <> 0 Then
                                matData.Amount = docDetail.UnitSmallAmount * matData.UnitData.UnitLargeRatio / matData.UnitData.UnitSmallRatio
                                ' Price fields are rebuilt only when both the copied price and the
                                ' new amount are non-zero, which also keeps the division below
                                ' away from zero.
                                If matData.PricePerUnit <> 0 And matData.Amount <> 0 Then
                                    matData.PricePerUnit = docDetail.MaterialNetPrice
                                    ' With VAT type 2 the VAT is added to the net price before
                                    ' dividing. Example: net 200, VAT 14 and amount 2 give a
                                    ' PricePerUnit of 107; any other VAT type gives 100.
                                    If docDetail.MaterialVATType = 2 Then
                                        matData.PricePerUnit += docDetail.MaterialVAT
                                    End If
                                    matData.PricePerUnit = matData.PricePerUnit / matData.Amount
                                    ' Discount, markup and percentages are reset because the
                                    ' per-unit price now comes straight from the final net price.
                                    ' The before-discount total takes the net price copied from
                                    ' the detail.
                                    matData.MaterialDiscount = 0
                                    matData.MaterialTotalPriceBeforeDiscount = matData.MaterialNetPrice
                                    matData.PricePerUnitBeforeMark = matData.PricePerUnit
                                    matData.MarkUpPercent = 0
                                    matData.DiscountPercent = 0
                                    matData.DiscountAmount = 0
                                End If
                            End If
                        End If
                    End If
                Next

                groupOfMaterialWithDocDetail.Add(matData)
            Next
        Catch ex As Exception
            ' The error text is the full exception string, including the stack trace.
            resultText = ex.ToString()
            Return False
        End Try

        resultText = ""
        Return True
    End Function

#End Region

#Region "Update Doc Detail"

    ''' <summary>
    ''' Saves the edited material list into the document. A row with a non-zero Amount is inserted
    ''' or updated, and a row with zero Amount that already has a detail is deleted. All database
    ''' writes share one serializable transaction on DocConn, which is committed at the end or
    ''' rolled back on any exception; in that case the function returns False with the exception
    ''' text. isRefreshData becomes True once any detail is written or deleted.
    ''' </summary>
    Friend Function UpdateMaterialDataWithDocDetailListInDocDetail(ByVal clsVariable As ClassGlobalVariable, ByVal materialWithDocDetailList As List(Of MaterialWithDocDetail_Data), ByVal updateMaterialOnlyIndex() As Integer, ByRef docData As Document_Data, ByRef isRefreshData As Boolean, ByRef resultText As String) As Boolean

        Dim i, j As Integer
        Dim materialWithDocDetail As MaterialWithDocDetail_Data
        Dim productIndex As Integer = -1
        Dim isAddOrUpdateDocDetail As Boolean
        Dim docDetailID As Integer
        ' Reused as the cursor of the search loop. After a match it still holds the found detail,
        ' whose DocDetailID is then used for the update or the delete.
        Dim newDocDetail As DocumentDetail_Data = New DocumentDetail_Data
        Dim containUnitName As Integer
        Dim mySQLTransaction As MySqlTransaction
        ' Starts as an empty array and grows by one element for each queued delete.
        Dim allDeleteDocDetailID(-1) As Integer
        Dim deleteDocDetailID As String
        Dim updateMaterial As Boolean

        'ensure ว่าไม่มีการตอบสนองระหว่าง Transaction
        isRefreshData = False

        ' The transaction is opened before any row is examined, so every path below ends in either
        ' Commit or Rollback.
        mySQLTransaction = clsVariable.DocConn.BeginTransaction(IsolationLevel.Serializable)

        Try
            For containUnitName = 0 To materialWithDocDetailList.Count - 1
                ' An empty index array means every row in the list is processed; otherwise only
                ' rows whose positions appear in it are processed.
                If updateMaterialOnlyIndex.Count = 0 Then
                    updateMaterial = True
                Else
                    updateMaterial = False
                    For i = 0 To updateMaterialOnlyIndex.Length - 1
                        If containUnitName = updateMaterialOnlyIndex(i) Then
                            updateMaterial = True
                            Exit For
                        End If
                    Next
                End If

                If updateMaterial = True Then
                    materialWithDocDetail = materialWithDocDetailList(containUnitName)

                    isAddOrUpdateDocDetail = False

                    productIndex = -1
                    ' Looks for the first existing detail with the same MaterialID; productIndex
                    ' stays -1 when none exists.
                    For i = 0 To docData.DocDetailList.Count - 1
                        newDocDetail = docData.DocDetailList(i)
                        If newDocDetail.MaterialID = materialWithDocDetail.MaterialData.MaterialID Then
                            productIndex = i
                            Exit For
                        End If
                    Next

                    'ถ้าเจอใน DocDetail แล้ว แต่ Amount = Nothing ก็ให้ Delete Order นั้น
                    If productIndex <> -1 Then
                        ' A zero amount on an existing detail queues its ID for deletion; a zero
                        ' amount on a material not yet in the document does nothing.
                        If materialWithDocDetail.Amount <> 0 Then
                            isAddOrUpdateDocDetail = True
                        Else
                            ReDim Preserve allDeleteDocDetailID(allDeleteDocDetailID.Length)
                            allDeleteDocDetailID(allDeleteDocDetailID.Length - 1) = newDocDetail.DocDetailID
                        End If
                    Else
                        'ถ้าไม่เจอใน DocDetail 
                        If materialWithDocDetail.Amount <> 0 Then
                            isAddOrUpdateDocDetail = True
                        End If
                    End If

                    If isAddOrUpdateDocDetail = True Then
                        'คิด Amount ย่อยๆ
                        Dim amountInUnitSmall As Decimal = (materialWithDocDetail.Amount * materialWithDocDetail.UnitData.UnitSmallRatio) / materialWithDocDetail.UnitData.UnitLargeRatio

                        If productIndex = -1 Then
                            'ยังไม่มีใน DocDetail ให้ Insert ใหม่
                            docDetailID = docData.GetMaxDocDetailID()
                            InventorySQL.InsertDocumentDetail(clsVariable.DocDBUtil, clsVariable.DocConn, mySQLTransaction, clsVariable.dtDocDetailField, docData.DocumentID, docData.DocumentShopID, docDetailID, materialWithDocDetail.MaterialData.MaterialID, materialWithDocDetail.Amount, materialWithDocDetail.DiscountPercent, materialWithDocDetail.DiscountAmount, materialWithDocDetail.PricePerUnit, materialWithDocDetail.MarkUpPercent, materialWithDocDetail.PricePerUnitBeforeMark, materialWithDocDetail.MaterialVAT, materialWithDocDetail.MaterialVATType, materialWithDocDetail.UnitData.UnitSmallID, materialWithDocDetail.UnitData.UnitLargeID, materialWithDocDetail.UnitData.UnitLargeName, amountInUnitSmall, materialWithDocDetail.MaterialNetPrice, docData.thisDocumentInTemp, materialWithDocDetail.SupplierMaterialCode, materialWithDocDetail.DeliveryCost, materialWithDocDetail.DeliveryCost2, materialWithDocDetail.ExtraValue1, materialWithDocDetail.ExtraValue2, materialWithDocDetail.ExtraValue3, materialWithDocDetail.ExtraValue4, materialWithDocDetail.ExtraValue5, materialWithDocDetail.ExtraText1, materialWithDocDetail.ExtraText2, materialWithDocDetail.ExtraText3, materialWithDocDetail.ExtraText4, materialWithDocDetail.ExtraText5)
                        Else
                            'ถ้ามีใน DocDetail อยู่แล้ว Update ข้อมูล
                            docDetailID = newDocDetail.DocDetailID
                            ' The update keeps the DocDetailID of the detail found in the search
                            ' loop.
                            InventorySQL.UpdateDocumentDetail(clsVariable.DocDBUtil, clsVariable.DocConn, mySQLTransaction, clsVariable.dtDocDetailField, docData.DocumentID, docData.DocumentShopID, docDetailID, materialWithDocDetail.MaterialData.MaterialID, materialWithDocDetail.Amount, materialWithDocDetail.DiscountPercent, materialWithDocDetail.DiscountAmount, materialWithDocDetail.PricePerUnit, materialWithDocDetail.MarkUpPercent, materialWithDocDetail.PricePerUnitBeforeMark, materialWithDocDetail.MaterialVAT, materialWithDocDetail.MaterialVATType, materialWithDocDetail.UnitData.UnitSmallID, materialWithDocDetail.UnitData.UnitLargeID, materialWithDocDetail.UnitData.UnitLargeName, amountInUnitSmall, materialWithDocDetail.MaterialNetPrice, materialWithDocDetail.SupplierMaterialCode, materialWithDocDetail.DeliveryCost, materialWithDocDetail.DeliveryCost2, materialWithDocDetail.ExtraValue1, materialWithDocDetail.ExtraValue2, materialWithDocDetail.ExtraValue3, materialWithDocDetail.ExtraValue4, materialWithDocDetail.ExtraValue5, materialWithDocDetail.ExtraText1, materialWithDocDetail.ExtraText2, materialWithDocDetail.ExtraText3, materialWithDocDetail.ExtraText4, materialWithDocDetail.ExtraText5, docData.thisDocumentInTemp)
                        End If

                        ' Marks the document so its update date is changed.
                        docData.ChangeUpdateDate = True

                        Dim lastAmount As Decimal
                        ' The last amount is converted to small units only when the document type
                        ' displays last-order amounts. Otherwise 0 is passed, while the raw
                        ' LastAmount is still passed alongside it.
                        If docData.DocumentTypeProperty.DisplayLastOrderAmount = True Then
                            lastAmount = (materialWithDocDetail.UnitData.LastAmount * materialWithDocDetail.UnitData.UnitSmallRatio) / materialWithDocDetail.UnitData.UnitLargeRatio
                        Else
                            lastAmount = 0
                        End If

                        ' Mirrors the database write in docData.DocDetailList; productIndex is -1
                        ' for a new material and the found list position otherwise.
                        DocumentDetail_Data.AddOrUpdateDocDetailData(docData.DocDetailList, productIndex, docData.DocumentID, docData.DocumentShopID, docDetailID, 0, materialWithDocDetail.MaterialData.MaterialID, materialWithDocDetail.MaterialData.MaterialCode, materialWithDocDetail.MaterialData.MaterialName, _
                                            materialWithDocDetail.MaterialVATType, materialWithDocDetail.UnitData.UnitLargeName, materialWithDocDetail.UnitData.UnitLargeID, materialWithDocDetail.UnitData.UnitSmallID, materialWithDocDetail.Amount, materialWithDocDetail.PricePerUnitBeforeMark, _
                                            materialWithDocDetail.MarkUpPercent, materialWithDocDetail.PricePerUnit, materialWithDocDetail.MaterialTotalPriceBeforeDiscount, materialWithDocDetail.MaterialDiscount, materialWithDocDetail.DiscountPercent, materialWithDocDetail.DiscountAmount, materialWithDocDetail.MaterialVAT, materialWithDocDetail.MaterialNetPrice, amountInUnitSmall, 0, 0, 0, 0, 0, 0, _
                                            lastAmount, materialWithDocDetail.UnitData.LastAmount, materialWithDocDetail.UnitData.LastNetPrice, materialWithDocDetail.UnitData.LastTax, materialWithDocDetail.UnitData.LastDate, materialWithDocDetail.SupplierMaterialCode, materialWithDocDetail.DeliveryCost, materialWithDocDetail.DeliveryCost2, materialWithDocDetail.ExtraValue1, _
                                            materialWithDocDetail.ExtraValue2, materialWithDocDetail.ExtraValue3, materialWithDocDetail.ExtraValue4, materialWithDocDetail.ExtraValue5, materialWithDocDetail.ExtraText1, materialWithDocDetail.ExtraText2, materialWithDocDetail.ExtraText3, materialWithDocDetail.ExtraText4, materialWithDocDetail.ExtraText5, materialWithDocDetail.ReferenceNetPrice, materialWithDocDetail.ReferenceProductTax)

                        isRefreshData = True
                    End If
                End If
            Next

            'ลบสินค้าที่ Amount = Nothing
            If allDeleteDocDetailID.Length > 0 Then
                ' All queued IDs go into one delete as "id1, id2" once the trailing comma and
                ' space are cut off.
                deleteDocDetailID = ""

                For i = 0 To allDeleteDocDetailID.Length - 1
                    deleteDocDetailID &= allDeleteDocDetailID(i) & ", "
                Next
                InventorySQL.DeleteDocumentDetail(clsVariable.DocDBUtil, clsVariable.DocConn, mySQLTransaction, docData.DocumentID, docData.DocumentShopID, Mid(deleteDocDetailID, 1, Len(deleteDocDetailID) - 2), docData.thisDocumentInTemp)

                ' Removes the first in-memory detail with each deleted ID so docData matches the
                ' tables.
                For i = 0 To allDeleteDocDetailID.Length - 1
                    For j = 0 To docData.DocDetailList.Count - 1
                        newDocDetail = docData.DocDetailList(j)

                        If newDocDetail.DocDetailID = allDeleteDocDetailID(i) Then
                            docData.DocDetailList.RemoveAt(j)
                            Exit For
                        End If
                    Next
                Next
                isRefreshData = True
            End If

            ' Commit runs only after every insert, update and delete in this call has succeeded.
            mySQLTransaction.Commit()
        Catch ex As Exception
            resultText = ex.ToString()
            ' Rollback undoes the database writes, but changes already made to docData and its
            ' DocDetailList in this call remain.
            mySQLTransaction.Rollback()
            Return False
        End Try

        resultText = ""
        Return True
    End Function

#End Region


End Module
