Imports MySql.Data.MySqlClient
Imports pRoMiSeUtil.pRoMiSeUtil
Imports POSDBSQLFront.POSUtilSQL

''' <summary>
''' A compare document is an ordinary document (MainDocument) whose lines are compared with the
''' lines it refers to. The referred lines come from the document named in DocumentRefID, or, for a
''' document in a batch with no reference, from the documents of the batches linked to that batch
''' for the same destination inventory. They become CompareWithMaterialList; what the lines hold
''' beyond those targets goes to SurplusMaterialList.
''' </summary>
Module CompareDocumentModule

#Region "Load And Create"
    ''' <summary>
    ''' Loads the document and its lines through LoadDocumentAndItDetail, then rebuilds the compare
    ''' and surplus lists. listDocDetail is passed on to LoadDocumentAndItDetail as it is.
    ''' </summary>
    Friend Function LoadCompareDocument(ByVal clsVariable As ClassGlobalVariable, ByVal docID As Integer, ByVal docShopID As Integer, _
                                        ByVal fromTempTable As Boolean, ByVal oldDocID As Integer, ByVal oldDocShopID As Integer, _
                                        ByVal listDocDetail As Boolean, _
                                        ByRef compareDocData As DocumentWithCompareMaterial_Data, ByRef resultText As String) As Boolean
        ' Passes an empty referFromBatchType. For a document in a batch with no DocumentRefID, the
        ' batch types to compare with are then read from the batch's own setting in
        ' RefreshCompareMaterialList.
        Return LoadCompareDocument(clsVariable, docID, docShopID, fromTempTable, oldDocID, oldDocShopID, listDocDetail, "", compareDocData, resultText)
    End Function

    ''' <summary>
    ''' referFromBatchType is the list of linked batch types to compare with when the document sits
    ''' in a batch. An empty string lets it be read from the batch type setting.
    ''' </summary>
    Friend Function LoadCompareDocument(ByVal clsVariable As ClassGlobalVariable, ByVal docID As Integer, ByVal docShopID As Integer, _
                                        ByVal fromTempTable As Boolean, ByVal oldDocID As Integer, ByVal oldDocShopID As Integer, _
                                        ByVal listDocDetail As Boolean, ByVal referFromBatchType As String, _
                                        ByRef compareDocData As DocumentWithCompareMaterial_Data, ByRef resultText As String) As Boolean
        ' The caller may pass Nothing. A new instance is made here so the loaded result can still
        ' be handed back through the ByRef parameter.
        If compareDocData Is Nothing Then
            compareDocData = New DocumentWithCompareMaterial_Data
        End If
        ' LoadDocumentAndItDetail fills MainDocument and sets resultText. On failure its message
        ' is returned as it is, and HasDocument and the batch and inventory fields of
        ' compareDocData are left untouched.
        If DocumentModule.LoadDocumentAndItDetail(clsVariable, docID, docShopID, fromTempTable, oldDocID, oldDocShopID, listDocDetail, _
                                                  compareDocData.MainDocument, resultText) = False Then
            Return False
        End If
        Try
            ' HasDocument turns True only after the document has loaded. CheckHasDocument tests
            ' this flag before any line can be added or deleted.
            compareDocData.HasDocument = True
            ' The batch fields are copied from the loaded document so the batch path of
            ' RefreshCompareMaterialList and the caller read the same values.
            compareDocData.FromBatchID = compareDocData.MainDocument.DocumentBatchID
            compareDocData.FromBatchShopID = compareDocData.MainDocument.DocumentBatchShopID
            ' CompareAmountFromType was stored on the document by CreateNewCompareDocument from
            ' the form of the referred document type. It is kept here as CompareFromDocumentType.
            compareDocData.CompareFromDocumentType = compareDocData.MainDocument.CompareAmountFromType

            ' The destination inventory is the one the compare is for; a document without one
            ' (ToInvID 0) is compared for its own inventory.
            Dim invID As Integer = compareDocData.MainDocument.DocumentToInventoryID
            ' Example: a document from inventory 5 with ToInvID 0 gets invID 5. With ToInvID 8 it
            ' gets 8, whatever its own inventory is.
            If invID <= 0 Then invID = compareDocData.MainDocument.DocumentInventoryID
            ' The inventory ID is passed as text. Only the first row returned is used for the code
            ' and the name.
            Dim dtInv As DataTable = DocumentBatchSQL.GetGroupOfInventoryDetail(clsVariable.DocDBUtil, clsVariable.DocConn, CStr(invID))
            If dtInv.Rows.Count > 0 Then
                ' Code and name are set together with the ID. Every compare row built later copies
                ' them from compareDocData.
                compareDocData.SetInventoryData(invID, CStr(dtInv.Rows(0)("InventoryCode")), CStr(dtInv.Rows(0)("InventoryName")))
            Else
                ' An inventory with no row still gets its ID, with an empty code and name, and the
                ' load carries on instead of failing.
                compareDocData.SetInventoryData(invID, "", "")
            End If

            ' In the shown code RefreshCompareMaterialList only returns True. A failure inside it
            ' surfaces as an exception, which the Catch below turns into False.
            Return RefreshCompareMaterialList(clsVariable, referFromBatchType, compareDocData, resultText)
        Catch ex As Exception
            ' ex.ToString gives the full exception text, stack included, and not just the message.
            resultText = ex.ToString
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Creates a document of documentTypeID that refers to compareFromDocumentID, for inventoryID
    ''' with refInventoryID (or inventoryID when not given) as its destination, and loads it with
    ''' its compare list. A compare document already made from the same reference (status 0 or 1,
    ''' also 2 when the reference is finished) is loaded instead of making another.
    ''' </summary>
    Friend Function CreateNewCompareDocument(ByVal clsVariable As ClassGlobalVariable, ByVal documentTypeID As Integer, _
                                             ByVal compareFromDocumentID As Integer, ByVal compareFromDocumentShopID As Integer, _
                                             ByVal inventoryID As Integer, ByVal refDocumentStatus As Integer, ByVal refInventoryID As Integer, _
                                             ByVal referFromDocumentType As Integer, _
                                             ByRef compareDocData As DocumentWithCompareMaterial_Data, ByRef resultText As String) As Boolean
        ' A compare document must refer to something, so a reference ID of 0 or less stops here
        ' before anything is read or written. The message is language text 5 in the staff's
        ' language.
        If compareFromDocumentID <= 0 Then
            resultText = POSInventoryLangModule.POSInventoryLangModule.GetLanguageText(clsVariable.dtLangData, clsVariable.DocLangID, 5, "ไม่สามารถสร้างเอกสารได้เนื่องจากไม่มีเอกสารอ้างอิง")
            Return False
        End If
        ' Only a cancelled reference, status 99, stops the creation. A reference ID with no
        ' Document row at all is not rejected here.
        Dim dtRef As DataTable = InventorySQL.GetDocument(clsVariable.DocDBUtil, clsVariable.DocConn, compareFromDocumentID, compareFromDocumentShopID, clsVariable.DocLangID)
        If dtRef.Rows.Count > 0 AndAlso CInt(dtRef.Rows(0)("DocumentStatus")) = 99 Then
            resultText = "Create Compare Document : reference document is cancelled."
            Return False
        End If

        ' existStatus is a comma list of statuses passed to GetDocumentFromReference. Example:
        ' refDocumentStatus 4 gives "0, 1, 2", and any other value gives "0, 1".
        Dim existStatus As String = "0, 1"
        If refDocumentStatus = 4 Then existStatus &= ", 2"
        ' Looks for documents of the same type already made from this reference, so calling this
        ' twice for one reference reuses the first document instead of making a second.
        Dim dtExist As DataTable = InventorySQL.GetDocumentFromReference(clsVariable.DocDBUtil, clsVariable.DocConn, compareFromDocumentID, compareFromDocumentShopID, _
                                                                         CStr(documentTypeID), existStatus)
        ' Whatever the caller passed in compareDocData is replaced, so fields from an earlier load
        ' cannot leak into this result.
        compareDocData = New DocumentWithCompareMaterial_Data
        If dtExist.Rows.Count > 0 Then
            ' The first existing document found is loaded. A status of 0 is loaded with
            ' fromTempTable True and any other status with False. The old document ID and shop are
            ' -1, and the lines are listed.
            Return LoadCompareDocument(clsVariable, CInt(dtExist.Rows(0)("DocumentID")), CInt(dtExist.Rows(0)("ShopID")), _
                                       CInt(dtExist.Rows(0)("DocumentStatus")) = 0, -1, -1, True, compareDocData, resultText)
        End If

        ' Example: refInventoryID 0 and inventoryID 12 make a document from 12 to 12.
        ' refInventoryID 15 makes one from 12 to 15, and LoadCompareDocument then compares for
        ' inventory 15.
        Dim toInvID As Integer = refInventoryID
        If toInvID <= 0 Then toInvID = inventoryID
        Dim newDocData As New Document_Data
        ' The reference ID and shop passed here let the new document's DocumentRefID lead
        ' RefreshCompareMaterialList to the referred lines. newDocData receives the new DocumentID
        ' and DocumentShopID.
        If DocumentModule.CreateNewDocument(clsVariable, documentTypeID, inventoryID, toInvID, -1, -1, False, _
                                            compareFromDocumentID, compareFromDocumentShopID, 0, 0, Date.MinValue, newDocData, resultText) = False Then
            Return False
        End If

        ' The compare type comes from the form of referFromDocumentType, not from documentTypeID.
        ' It is saved on the document so a later LoadCompareDocument reads it back as
        ' CompareAmountFromType.
        Dim compareType As Integer = DocumentWithCompareMaterial_Data.GetCompareAmountFromType( _
                                        Document_Data.GetDocumentFrom(clsVariable.DocDBUtil, clsVariable.DocConn, referFromDocumentType, New DocumentTypeProperty_Data))
        ' This update is made directly on the connection, before the transaction below is opened.
        InventorySQL.UpdateCompareAmountFromTypeInDocument(clsVariable.DocDBUtil, clsVariable.DocConn, newDocData.DocumentID, newDocData.DocumentShopID, compareType)
        ' Only the copy of the count number from the referred document runs inside this
        ' transaction, on the module's one shared connection.
        Dim dbTrans As MySqlTransaction = clsVariable.DocConn.BeginTransaction()
        Try
            InventorySQL.UpdateCountNoFromCompareInDocument(clsVariable.DocDBUtil, clsVariable.DocConn, dbTrans, newDocData.DocumentID, newDocData.DocumentShopID, _
                                                            compareFromDocumentID, compareFromDocumentShopID, documentTypeID)
            ' The commit comes before the reload, so LoadCompareDocument reads the count number
            ' already saved.
            dbTrans.Commit()
        Catch ex As Exception
            resultText = ex.ToString
            ' The rollback undoes only the count number update. The exception text is returned and
            ' the new document is not loaded.
            dbTrans.Rollback()
            Return False
        End Try

        ' The new document is loaded with fromTempTable True, as an existing document of status 0
        ' is loaded above, with its lines listed.
        Return LoadCompareDocument(clsVariable, newDocData.DocumentID, newDocData.DocumentShopID, True, -1, -1, True, compareDocData, resultText)
    End Function
#End Region

#Region "Compare List"
    ''' <summary>
    ''' Rebuilds CompareWithMaterialList from what the document refers to, then the compare
    ''' amounts and the surplus list from the document lines.
    ''' </summary>
    Friend Function RefreshCompareMaterialList(ByVal clsVariable As ClassGlobalVariable, ByVal referFromBatchType As String, _
                                               ByRef compareDocData As DocumentWithCompareMaterial_Data, ByRef resultText As String) As Boolean
        ' mainDoc refers to the same Document_Data held in compareDocData, not to a copy.
        Dim mainDoc As Document_Data = compareDocData.MainDocument
        ' Three sources, in this order: a direct reference wins over a batch, and a document with
        ' neither gets an empty compare list.
        If mainDoc.DocumentRefID <> 0 Then
            ' The referred document's lines are read with UnitID, not UnitLargeID.
            ' SetCompareMaterialList picks whichever of the two columns the table has.
            Dim dtCompare As DataTable = InventorySQL.GetDocumentDetail(clsVariable.DocDBUtil, clsVariable.DocConn, mainDoc.DocumentRefID, mainDoc.DocumentRefShopID, False)
            compareDocData.NoOfReferenceDocument = 1
            ' DocumentRefTypeID decides the document form given to every compare row built from
            ' these lines.
            SetCompareMaterialList(clsVariable, compareDocData, dtCompare, mainDoc.DocumentRefTypeID)
        ElseIf mainDoc.DocumentBatchID <> 0 Then
            ' Only an empty string triggers the lookup. Any other text from the caller is used as
            ' the list of batch types unchanged.
            If referFromBatchType = "" Then
                referFromBatchType = TransferDocumentFromBatchModule.GetReferFromBatchTypeOfBatch(clsVariable, mainDoc.DocumentBatchID, mainDoc.DocumentBatchShopID)
            End If
            TransferDocumentFromBatchModule.SetCompareMaterialFromReferBatch(clsVariable, referFromBatchType, compareDocData)
        Else
            ' With no reference and no batch, the count is set to 0 and the list is emptied, so
            ' nothing from an earlier load stays.
            compareDocData.NoOfReferenceDocument = 0
            compareDocData.CompareWithMaterialList.Clear()
        End If
        ' Runs for all three sources, so the compare amounts and the surplus list always match the
        ' list just rebuilt.
        RecompareAllMaterialInDocument(clsVariable, compareDocData)
        resultText = ""
        Return True
    End Function

    ''' <summary>
    ''' Fills CompareWithMaterialList with one row per row of dtCompare. dtCompare holds MaterialID,
    ''' the large unit (UnitLargeID, or UnitID for document lines), UnitSmallAmount and the
    ''' Request/Prepare/Transfer/RO small amounts; supplier code, delivery costs and reference
    ''' prices are taken when the columns are there. Unit names and ratios come from the unit
    ''' setting of the compare document's type.
    ''' </summary>
    Friend Sub SetCompareMaterialList(ByVal clsVariable As ClassGlobalVariable, ByRef compareDocData As DocumentWithCompareMaterial_Data, _
                                      ByVal dtCompare As DataTable, ByVal referFromDocumentTypeID As Integer)
        ' The list is cleared first, so an empty dtCompare leaves an empty list and not the old
        ' rows.
        compareDocData.CompareWithMaterialList.Clear()
        If dtCompare.Rows.Count = 0 Then Exit Sub

        Dim mainDoc As Document_Data = compareDocData.MainDocument
        ' Batch sources give UnitLargeID, while document lines give only UnitID. Both mean the
        ' line's large unit here.
        Dim unitColumn As String = "UnitLargeID"
        If Not dtCompare.Columns.Contains(unitColumn) Then unitColumn = "UnitID"

        ' Each material appears once in the ID list. Example: rows for materials 7, 9, 7 give "7,
        ' 9", so the unit and last-order queries read each material once.
        Dim materialIDs As New List(Of Integer)
        For Each dr As DataRow In dtCompare.Rows
            If Not materialIDs.Contains(CInt(dr("MaterialID"))) Then materialIDs.Add(CInt(dr("MaterialID")))
        Next
        Dim groupOfMaterialID As String = String.Join(", ", materialIDs)

        ' Unit names and ratios follow the unit setting for the compare document's own form and
        ' type, not the referred document's. The staff ID is passed as text.
        Dim dtUnit As DataTable = DocumentBatchSQL.GetMaterialDisplayUnit(clsVariable.DocDBUtil, clsVariable.DocConn, groupOfMaterialID, _
                                                                           ReturnDocumentTypeForUnitSetting(mainDoc.DocumentForm, mainDoc.DocumentType), _
                                                                           False, True, CStr(clsVariable.DocCurrentStaffData.iStaffID))
        Dim dtLastOrder As DataTable
        ' Last-order values are read only when the document type asks for them. Otherwise an empty
        ' table leaves every last amount, price and tax at 0 and the date at Nothing.
        If mainDoc.DocumentTypeProperty IsNot Nothing AndAlso mainDoc.DocumentTypeProperty.DisplayLastOrderAmount = True Then
            dtLastOrder = MaterialSQL.GetMaterialLastOrderAmount(clsVariable.DocDBUtil, clsVariable.DocConn, groupOfMaterialID, _
                                                                 MaterialModule.GetInventoryIDForDocumentLastAmount(mainDoc.DocumentForm, mainDoc.DocumentInventoryID, mainDoc.DocumentToInventoryID), _
                                                                 ReturnDocumentTypeForLastOrderAmount(mainDoc.DocumentForm, mainDoc.DocumentType))
        Else
            dtLastOrder = New DataTable
        End If
        ' The form of the referred type is worked out once and given to every row added below.
        Dim referFromForm As Document_Data.DocumentFormType = Document_Data.GetDocumentFrom(clsVariable.DocDBUtil, clsVariable.DocConn, referFromDocumentTypeID, New DocumentTypeProperty_Data)

        For Each dr As DataRow In dtCompare.Rows
            Dim materialID As Integer = CInt(dr("MaterialID"))
            Dim unitLargeID As Integer = CInt(dr(unitColumn))
            ' A column missing from dtCompare or holding DBNull gives 0, so a table that lacks the
            ' Request, Prepare, Transfer or RO columns still loads.
            Dim smallAmount As Decimal = ValueOrZero(dr, "UnitSmallAmount")
            Dim materialCode As String = TextOrEmpty(dr, "MaterialCode")
            Dim materialName As String = TextOrEmpty(dr, "MaterialName")
            Dim taxType As Integer = CInt(ValueOrZero(dr, "MaterialTaxType"))
            Dim unitSmallID As Integer = CInt(ValueOrZero(dr, "UnitSmallID"))
            Dim unitName As String = TextOrEmpty(dr, "UnitName")
            ' Example: ProductAmount 2 and UnitSmallAmount 24 give a ratio of 2/24, so the large
            ' amount passed below is 24 × 2/24 = 2. With either value at 0 the ratio stays 1,
            ' which avoids dividing by zero.
            Dim unitRatio As Decimal = 1
            If ValueOrZero(dr, "ProductAmount") <> 0 And smallAmount <> 0 Then
                unitRatio = ValueOrZero(dr, "ProductAmount") / smallAmount
            End If

            ' The row of the same large unit gives the unit; any row of the material still gives
            ' its code, name and tax type.
            Dim unitRows() As DataRow = dtUnit.Select("MaterialID = " & materialID & " AND UnitLargeID = " & unitLargeID)
            ' When no row of the material has this large unit, any row of the material is used.
            ' Such a row gives only code, name, tax type and small unit, because of the unit check
            ' below.
            If unitRows.Length = 0 Then unitRows = dtUnit.Select("MaterialID = " & materialID)
            If unitRows.Length > 0 Then
                materialCode = TextOrEmpty(unitRows(0), "MaterialCode")
                materialName = TextOrEmpty(unitRows(0), "MaterialName")
                taxType = CInt(ValueOrZero(unitRows(0), "MaterialTaxType"))
                ' UnitSmallID is read without the DBNull check used for the columns around it.
                unitSmallID = CInt(unitRows(0)("UnitSmallID"))
                ' True only when the row found has the same large unit. For a fallback row the
                ' unit name and ratio taken from dtCompare stay as they are.
                If CInt(unitRows(0)("UnitLargeID")) = unitLargeID Then
                    unitName = TextOrEmpty(unitRows(0), "UnitLargeName")
                    Dim smallRatio As Decimal = ValueOrZero(unitRows(0), "UnitSmallRatio")
                    ' A small ratio of 0 is read as 1. Example: UnitLargeRatio 1 and
                    ' UnitSmallRatio 12 give a ratio of 1/12, and 24 small units then pass as 2.
                    If smallRatio = 0 Then smallRatio = 1
                    unitRatio = ValueOrZero(unitRows(0), "UnitLargeRatio") / smallRatio
                End If
            End If

            Dim lastSmallAmount As Decimal = 0
            Dim lastNetPrice As Decimal = 0
            Dim lastTax As Decimal = 0
            ' Nothing is Date.MinValue for a Date, which is what the compare row gets when no last
            ' date is known.
            Dim lastDate As Date = Nothing
            ' The empty table made when last orders are not shown has no MaterialID column, so
            ' this count check also keeps Select from being run on it.
            If dtLastOrder.Rows.Count > 0 Then
                Dim lastRows() As DataRow = dtLastOrder.Select("MaterialID = " & materialID)
                If lastRows.Length > 0 Then
                    lastSmallAmount = ValueOrZero(lastRows(0), "UnitSmallAmount")
                    lastNetPrice = ValueOrZero(lastRows(0), "MaterialNetPrice")
                    lastTax = ValueOrZero(lastRows(0), "MaterialVAT")
                    ' Older result tables may lack MaterialLastDate, so the column is checked
                    ' before DBNull is.
                    If dtLastOrder.Columns.Contains("MaterialLastDate") AndAlso Not IsDBNull(lastRows(0)("MaterialLastDate")) Then
                        lastDate = CDate(lastRows(0)("MaterialLastDate"))
                    End If
                End If
            End If

            ' One compare row is added per row of dtCompare, without merging. A material that
            ' comes in two units, or twice in one unit, gets two compare rows.
            compareDocData.CompareWithMaterialList.Add(MaterialInventoryCompareAmount_Data.NewCompareAmount(referFromForm, _
                                    compareDocData.InventoryID, compareDocData.InventoryCode, compareDocData.InventoryName, _
                                    materialID, materialCode, materialName, taxType, _
                                    smallAmount * unitRatio, smallAmount, unitSmallID, unitLargeID, unitName, unitRatio, _
                                    ValueOrZero(dr, "RequestSmallAmount"), ValueOrZero(dr, "PrepareSmallAmount"), _
                                    ValueOrZero(dr, "TransferSmallAmount"), ValueOrZero(dr, "ROSmallAmount"), _
                                    lastSmallAmount, lastNetPrice, lastTax, lastDate, _
                                    TextOrEmpty(dr, "SupplierMaterialCode"), ValueOrZero(dr, "DeliveryCost"), ValueOrZero(dr, "DeliveryCost2"), _
                                    ValueOrZero(dr, "ReferenceNetPrice"), ValueOrZero(dr, "ReferenceProductTax")))
        Next
    End Sub

    ''' <summary>
    ''' Clears the compare amounts and the surplus list, then compares every material of the
    ''' document lines again, in line order.
    ''' </summary>
    Friend Sub RecompareAllMaterialInDocument(ByVal clsVariable As ClassGlobalVariable, ByRef compareDocData As DocumentWithCompareMaterial_Data)
        ' The indexes returned by each compare are not used here. The whole list is rebuilt, so
        ' the caller redraws everything.
        Dim indexInCompareList() As Integer = New Integer() {}
        Dim indexInSurplusList As Integer
        Dim doneMaterialID As New List(Of Integer)
        ' Both the amounts and the surplus are cleared before comparing, so a material compared
        ' twice cannot count its lines twice.
        compareDocData.ClearCompareAmountInList()
        compareDocData.SurplusMaterialList.Clear()
        For Each docDetail As DocumentDetail_Data In compareDocData.MainDocument.DocDetailList
            ' CompareMaterialFromDocDetail is given all lines and takes every line of the
            ' material, so each material is compared only once.
            If Not doneMaterialID.Contains(docDetail.MaterialID) Then
                doneMaterialID.Add(docDetail.MaterialID)
                compareDocData.CompareMaterialFromDocDetail(clsVariable.DocDBUtil, clsVariable.DocConn, docDetail.MaterialID, _
                                                            compareDocData.MainDocument.DocDetailList, indexInCompareList, indexInSurplusList)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Returns 0 for a missing column or DBNull; otherwise the value goes through CDec, which
    ''' throws on a non-numeric value.
    ''' </summary>
    Friend Function ValueOrZero(ByVal dr As DataRow, ByVal columnName As String) As Decimal
        If Not dr.Table.Columns.Contains(columnName) Then Return 0
        If IsDBNull(dr(columnName)) Then Return 0
        Return CDec(dr(columnName))
    End Function

    ''' <summary>
    ''' Returns "" for a missing column or DBNull; otherwise the value goes through CStr.
    ''' </summary>
    Friend Function TextOrEmpty(ByVal dr As DataRow, ByVal columnName As String) As String
        If Not dr.Table.Columns.Contains(columnName) Then Return ""
        If IsDBNull(dr(columnName)) Then Return ""
        Return CStr(dr(columnName))
    End Function
#End Region

#Region "Document Lines"
    ''' <summary>
    ''' Short form: no supplier code, delivery costs or extra values.
    ''' </summary>
    Friend Function AddOrUpdateCompareDocDetail(ByVal clsVariable As ClassGlobalVariable, ByRef compareDocData As DocumentWithCompareMaterial_Data, _
                                                ByVal materialID As Integer, ByVal addAmount As Decimal, ByVal materialUnitLargeID As Integer, _
                                                ByVal pricePerUnitBeforeMark As Decimal, ByVal markUp As Decimal, ByVal pricePerUnit As Decimal, _
                                                ByVal discountAmount As Decimal, ByVal discountPercent As Decimal, ByVal materialVATType As Integer, _
                                                ByRef indexInCompareList() As Integer, ByRef indexInSurplusList As Integer, ByRef resultText As String) As Boolean
        ' The long form is called with an empty supplier code, zero delivery costs and extra
        ' values, and empty extra texts.
        Return AddOrUpdateCompareDocDetail(clsVariable, compareDocData, materialID, addAmount, materialUnitLargeID, _
                                           pricePerUnitBeforeMark, markUp, pricePerUnit, discountAmount, discountPercent, materialVATType, _
                                           "", 0, 0, 0, 0, 0, 0, 0, "", "", "", "", "", _
                                           indexInCompareList, indexInSurplusList, resultText)
    End Function

    ''' <summary>
    ''' Adds the amount to the document line of this material and unit (a new line when there is
    ''' none) through AddMaterialInDocDetail, then compares the material again. The indexes tell
    ''' which compare rows changed and where its surplus row is (-1 untouched, -99 removed).
    ''' </summary>
    Friend Function AddOrUpdateCompareDocDetail(ByVal clsVariable As ClassGlobalVariable, ByRef compareDocData As DocumentWithCompareMaterial_Data, _
                                                ByVal materialID As Integer, ByVal addAmount As Decimal, ByVal materialUnitLargeID As Integer, _
                                                ByVal pricePerUnitBeforeMark As Decimal, ByVal markUp As Decimal, ByVal pricePerUnit As Decimal, _
                                                ByVal discountAmount As Decimal, ByVal discountPercent As Decimal, ByVal materialVATType As Integer, _
                                                ByVal supplierMaterialCode As String, ByVal deliveryCost As Decimal, ByVal deliveryCost2 As Decimal, _
                                                ByVal extraValue1 As Decimal, ByVal extraValue2 As Decimal, ByVal extraValue3 As Decimal, _
                                                ByVal extraValue4 As Decimal, ByVal extraValue5 As Decimal, _
                                                ByVal extraText1 As String, ByVal extraText2 As String, ByVal extraText3 As String, _
                                                ByVal extraText4 As String, ByVal extraText5 As String, _
                                                ByRef indexInCompareList() As Integer, ByRef indexInSurplusList As Integer, ByRef resultText As String) As Boolean
        ' The outputs are reset first, so a caller that gets False sees no changed compare rows
        ' and a surplus index of -1.
        indexInCompareList = New Integer() {}
        indexInSurplusList = -1
        ' Checked before AddMaterialInDocDetail, so no line is added to an entry that has no
        ' document.
        If CheckHasDocument(compareDocData, resultText) = False Then Return False

        Dim returnIndexInList As Integer
        Dim isAddNewData As Boolean
        ' The amount is merged into or added to MainDocument.DocDetailList. The returned line
        ' index and new-line flag are not used by this method.
        If DocumentModule.AddMaterialInDocDetail(clsVariable, compareDocData.MainDocument, materialID, addAmount, materialUnitLargeID, _
                                                 pricePerUnitBeforeMark, markUp, pricePerUnit, discountAmount, discountPercent, materialVATType, _
                                                 supplierMaterialCode, deliveryCost, deliveryCost2, _
                                                 extraValue1, extraValue2, extraValue3, extraValue4, extraValue5, _
                                                 extraText1, extraText2, extraText3, extraText4, extraText5, _
                                                 returnIndexInList, isAddNewData, resultText) = False Then
            Return False
        End If
        Try
            ' Only this material is compared again, and its indexes go straight back to the
            ' caller. Other materials keep their compare rows.
            compareDocData.CompareMaterialFromDocDetail(clsVariable.DocDBUtil, clsVariable.DocConn, materialID, compareDocData.MainDocument.DocDetailList, _
                                                        indexInCompareList, indexInSurplusList)
        Catch ex As Exception
            resultText = ex.ToString
            Return False
        End Try
        ' resultText is cleared only on success, so the message of a failed step stays visible to
        ' the caller.
        resultText = ""
        Return True
    End Function

    ''' <summary>
    ''' Deletes the lines with the given DocDetailIDs and compares their materials again. The compare
    ''' indexes of all those materials are joined; the surplus index is -99 when any surplus row
    ''' was removed, else the last surplus row touched, else -1.
    ''' </summary>
    Friend Function DeleteDocDetailFromDocDetailID(ByVal clsVariable As ClassGlobalVariable, ByVal delDocDetailID() As Integer, _
                                                   ByRef updateIndexInCompareList() As Integer, ByRef updateIndexInSurplusList As Integer, _
                                                   ByRef compareDocData As DocumentWithCompareMaterial_Data, ByRef resultText As String) As Boolean
        updateIndexInCompareList = New Integer() {}
        updateIndexInSurplusList = -1
        ' The document check comes after the outputs are reset, so a failure leaves them at empty
        ' and -1.
        If CheckHasDocument(compareDocData, resultText) = False Then Return False

        ' Each material is collected once, however many of its lines are deleted. DocDetailIDs
        ' that match no line add no material.
        Dim materialIDs As New List(Of Integer)
        For Each docDetail As DocumentDetail_Data In compareDocData.MainDocument.DocDetailList
            If Array.IndexOf(delDocDetailID, docDetail.DocDetailID) >= 0 And Not materialIDs.Contains(docDetail.MaterialID) Then
                materialIDs.Add(docDetail.MaterialID)
            End If
        Next
        ' When none of the IDs is a line of this document, False is returned before anything is
        ' deleted.
        If materialIDs.Count = 0 Then
            resultText = "Delete Compare Document Detail : no line of this document has the given DocDetailID."
            Return False
        End If
        ' The full list of IDs given by the caller is passed on, together with only the materials
        ' found.
        Return DeleteLinesAndCompareAgain(clsVariable, New List(Of Integer)(delDocDetailID), materialIDs, updateIndexInCompareList, updateIndexInSurplusList, compareDocData, resultText)
    End Function

    ''' <summary>
    ''' Deletes the lines of the material in the large unit of a compare row, then compares the
    ''' material again. False, with nothing deleted, when no compare row has that material and unit.
    ''' </summary>
    Friend Function DeleteDocDetailInCompareList(ByVal clsVariable As ClassGlobalVariable, ByVal materialID As Integer, ByVal unitID As Integer, _
                                                 ByRef updateIndexInCompareList() As Integer, ByRef updateIndexInSurplusList As Integer, _
                                                 ByRef compareDocData As DocumentWithCompareMaterial_Data, ByRef resultText As String) As Boolean
        updateIndexInCompareList = New Integer() {}
        updateIndexInSurplusList = -1
        ' Without a document there is no compare list to search, so the check comes first.
        If CheckHasDocument(compareDocData, resultText) = False Then Return False

        Dim found As Boolean = False
        For Each compareMaterial As MaterialInventoryCompareAmount_Data In compareDocData.CompareWithMaterialList
            ' Both the material and the large unit must match a compare row. A line in a unit with
            ' no compare row cannot be deleted this way.
            If compareMaterial.MainMaterialData.MaterialID = materialID And compareMaterial.MainMaterialData.UnitLargeID = unitID Then
                found = True
                Exit For
            End If
        Next
        If found = False Then
            resultText = "Delete Compare Document Detail : material " & materialID & " in unit " & unitID & " is not in the compare list."
            Return False
        End If

        ' Only lines whose UnitID equals the compare row's large unit are taken. When there are
        ' none, nothing is deleted and the material is just compared again.
        Dim delDocDetailID As New List(Of Integer)
        For Each docDetail As DocumentDetail_Data In compareDocData.MainDocument.DocDetailList
            If docDetail.MaterialID = materialID And docDetail.UnitID = unitID Then delDocDetailID.Add(docDetail.DocDetailID)
        Next
        Return DeleteLinesAndCompareAgain(clsVariable, delDocDetailID, New List(Of Integer)(New Integer() {materialID}), updateIndexInCompareList, updateIndexInSurplusList, compareDocData, resultText)
    End Function

    ''' <summary>
    ''' Takes the material's surplus out of its lines, whatever their unit: from the last line
    ''' backwards, lines that fit in the surplus are deleted and the line where it ends is reduced.
    ''' A material with no compare row thus loses all its lines. False, with nothing changed, when
    ''' the material has no surplus row.
    ''' </summary>
    Friend Function DeleteDocDetailInSurplusList(ByVal clsVariable As ClassGlobalVariable, ByVal materialID As Integer, _
                                                 ByRef updateIndexInCompareList() As Integer, ByRef updateIndexInSurplusList As Integer, _
                                                 ByRef compareDocData As DocumentWithCompareMaterial_Data, ByRef resultText As String) As Boolean
        updateIndexInCompareList = New Integer() {}
        updateIndexInSurplusList = -1
        If CheckHasDocument(compareDocData, resultText) = False Then Return False

        ' A MaterialID of -1 in the returned data means the material has no surplus row.
        Dim surplusMaterial As MaterialAmountPerInventory_Data = compareDocData.GetMaterialDataFromSurplusList(materialID)
        If surplusMaterial.MaterialID = -1 Then
            resultText = "Delete Surplus Material : material " & materialID & " is not in the surplus list."
            Return False
        End If

        ' leftAmount counts in small units, so lines in different units can be taken out of it
        ' alike.
        Dim leftAmount As Decimal = surplusMaterial.UnitSmallAmount
        Dim delDocDetailID As New List(Of Integer)
        Dim docDetailList As List(Of DocumentDetail_Data) = compareDocData.MainDocument.DocDetailList
        ' The loop walks backwards and only collects IDs; deletion waits until after the loop.
        ' This keeps index i valid for AddOrUpdateDocDetail. Example: surplus 30 with lines of 25
        ' then 20 from the end deletes the 20, leaves 10, and cuts the 25 down to 15.
        For i As Integer = docDetailList.Count - 1 To 0 Step -1
            ' Stops as soon as the surplus is used up, so earlier lines of the material are kept.
            If leftAmount <= 0 Then Exit For
            Dim docDetail As DocumentDetail_Data = docDetailList(i)
            If docDetail.MaterialID <> materialID Then Continue For
            ' A line equal to what is left is deleted whole, which brings leftAmount to exactly 0.
            If docDetail.UnitSmallAmount <= leftAmount Then
                delDocDetailID.Add(docDetail.DocDetailID)
                leftAmount -= docDetail.UnitSmallAmount
            Else
                ' The line keeps its unit: the small amount left is turned back into that unit.
                Dim newAmount As Decimal = (docDetail.UnitSmallAmount - leftAmount) * docDetail.Amount / docDetail.UnitSmallAmount
                ' Example: a line of Amount 2 with UnitSmallAmount 24 and leftAmount 6 becomes (24
                ' − 6) × 2 / 24 = 1.5 of its unit. Prices, discounts, VAT type, supplier code,
                ' costs and extra values are passed on unchanged.
                If DocumentModule.AddOrUpdateDocDetail(clsVariable, compareDocData.MainDocument, i, materialID, newAmount, docDetail.UnitID, _
                                                       docDetail.PricePerUnitBeforeMark, docDetail.MarkUpPercent, docDetail.PricePerUnit, _
                                                       docDetail.DiscountAmount, docDetail.DiscountPercent, docDetail.MaterialVATType, _
                                                       docDetail.SupplierMaterialCode, docDetail.DeliveryCost, docDetail.DeliveryCost2, _
                                                       docDetail.ExtraValue1, docDetail.ExtraValue2, docDetail.ExtraValue3, docDetail.ExtraValue4, docDetail.ExtraValue5, _
                                                       docDetail.ExtraText1, docDetail.ExtraText2, docDetail.ExtraText3, docDetail.ExtraText4, docDetail.ExtraText5, _
                                                       resultText) = False Then
                    ' A failed reduce returns before any delete, so the lines collected so far are
                    ' kept.
                    Return False
                End If
                ' The surplus is used up once a line is reduced, so the next pass of the loop ends
                ' it.
                leftAmount = 0
            End If
        Next
        ' The surplus material is compared again even when no line was deleted, as when only one
        ' line was reduced.
        Return DeleteLinesAndCompareAgain(clsVariable, delDocDetailID, New List(Of Integer)(New Integer() {materialID}), updateIndexInCompareList, updateIndexInSurplusList, compareDocData, resultText)
    End Function

    ''' <summary>
    ''' Deletes the lines (when there are any) and compares the materials again; a material with no
    ''' line left has its compare rows zeroed and its surplus row dropped.
    ''' </summary>
    Private Function DeleteLinesAndCompareAgain(ByVal clsVariable As ClassGlobalVariable, ByVal delDocDetailID As List(Of Integer), ByVal materialIDs As List(Of Integer), _
                                                ByRef updateIndexInCompareList() As Integer, ByRef updateIndexInSurplusList As Integer, _
                                                ByRef compareDocData As DocumentWithCompareMaterial_Data, ByRef resultText As String) As Boolean
        ' An empty list skips the delete, so callers can still have their materials compared
        ' again.
        If delDocDetailID.Count > 0 Then
            If DocumentModule.DeleteDocDetail(clsVariable, delDocDetailID.ToArray, compareDocData.MainDocument, resultText) = False Then
                Return False
            End If
        End If
        ' These two hold the result of one material at a time. allIndex gathers the compare
        ' indexes of every material.
        Dim indexInCompareList() As Integer = New Integer() {}
        Dim indexInSurplusList As Integer
        Dim allIndex As New List(Of Integer)
        updateIndexInSurplusList = -1
        Try
            For Each materialID As Integer In materialIDs
                ' A material that still has lines is compared again. One with no lines left has
                ' its compare rows reset instead, since there is nothing to compare.
                If compareDocData.MainDocument.DocDetailList.Exists(Function(d) d.MaterialID = materialID) Then
                    compareDocData.CompareMaterialFromDocDetail(clsVariable.DocDBUtil, clsVariable.DocConn, materialID, compareDocData.MainDocument.DocDetailList, _
                                                                indexInCompareList, indexInSurplusList)
                Else
                    compareDocData.ResetCompareAmountInCompareList(materialID, indexInCompareList, indexInSurplusList)
                End If
                ' The compare indexes of every material are appended in material order, so the
                ' caller gets one joined array.
                allIndex.AddRange(indexInCompareList)
                ' -99 sticks once seen. Example: material A gives 3 and material B gives -99, so
                ' the result is -99. A gives -99 and B gives 4, and it stays -99.
                If indexInSurplusList = -99 Or updateIndexInSurplusList = -99 Then
                    updateIndexInSurplusList = -99
                ElseIf indexInSurplusList >= 0 Then
                    updateIndexInSurplusList = indexInSurplusList
                End If
            Next
        Catch ex As Exception
            resultText = ex.ToString
            Return False
        End Try
        ' The outputs are set only when every material succeeded. After an exception the compare
        ' index output stays as the caller's method reset it.
        updateIndexInCompareList = allIndex.ToArray
        resultText = ""
        Return True
    End Function

    ''' <summary>
    ''' An entry made for an inventory that has no document yet cannot take lines.
    ''' </summary>
    Private Function CheckHasDocument(ByVal compareDocData As DocumentWithCompareMaterial_Data, ByRef resultText As String) As Boolean
        ' OrElse stops at Nothing before reading HasDocument or MainDocument. A document ID of 0
        ' or less counts as no document even when HasDocument is True.
        If compareDocData Is Nothing OrElse compareDocData.HasDocument = False OrElse compareDocData.MainDocument.DocumentID <= 0 Then
            resultText = "Compare Document : there is no document for this inventory yet."
            Return False
        End If
        Return True
    End Function
#End Region

End Module
