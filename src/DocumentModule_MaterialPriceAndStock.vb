' Keeps the stored detail rows of a prefinish document and its paired order-amount document in
' step with two parallel lists of edited material lines. It also registers approved materials in
' stock-count tables, fills missing detail columns with defaults, and feeds material-cost query
' results into price updates. The main function writes every insert, update and delete for both
' documents inside one serializable transaction on clsVariable.DocConn. It mirrors each change in
' the in-memory DocDetailList of the matching document and reports through isRefreshData whether
' anything changed. The approval routine joins a document's material IDs into a comma-separated
' list and, for each of four stock-count tables, re-registers the materials flagged for that
' table. The two price helpers differ only in the query that selects the cost rows before calling
' UpdateMaterialPriceByMaterialCostTable.
Imports MySql.Data.MySqlClient
Imports POSMySQL.POSDBSQLClass
Imports Microsoft.VisualBasic
Imports POSInventoryJALLABEXModule.InventoryLanguage
Imports POSMySQL.POSMySQLClass


Partial Module DocumentModule

#Region "Document"

    ''' <summary>
    ''' Writes changed material lines to both the prefinish document and its order-amount document.
    ''' It returns True after Commit, or False after a rollback with the exception text in
    ''' resultText. materialWithDocDetailList and materialWithDocDetailListForOrderAmount are read
    ''' at the same index, so the second must hold at least as many items as the first. A position
    ''' whose two amounts are both zero is deleted from whichever document holds it; any other
    ''' position gets an insert or update in both documents. The two index arrays restrict which
    ''' positions are touched, and when both are empty every position is processed.
    ''' </summary>
    Friend Function UpdateMaterialDataWithDocDetailListInDocDetailForPrefinishDocument(ByVal clsVariable As ClassGlobalVariable _
                                        , ByVal materialWithDocDetailList As List(Of MaterialWithDocDetail_Data) _
                                        , ByVal updateMaterialOnlyIndex() As Integer _
                                        , ByVal materialWithDocDetailListForOrderAmount As List(Of MaterialWithDocDetail_Data) _
                                        , ByVal updateMaterialOnlyIndexForOrderAmount() As Integer _
                                        , ByRef prefinishDocData As PrefinishDocument_Data _
                                        , ByRef isRefreshData As Boolean _
                                        , ByRef resultText As String) As Boolean

        Dim failIndexList() As Integer = New Integer() {} 'used to keep index in materialWithDocDetailList DataTable which program could not update

        ' Position of the matching row in the order-amount document's DocDetailList, or -1 when
        ' that document has no row for the material.
        Dim indexOfDocDetailListInPR As Integer

        Dim materialWithDocDetailListItem As MaterialWithDocDetail_Data
        Dim materialWithDocDetailOrderAmountListItem As MaterialWithDocDetail_Data

        ' Position of the matching row in the prefinish document's DocDetailList, or -1 when it
        ' has none.
        Dim indexOfMaterialWithDocDetailInMaterialWithDocDetailList As Integer
        Dim dwdItem As DocumentDetail_Data
        Dim dwdInOrderItem As DocumentDetail_Data
        ' Amount converted with the unit ratios; it is recomputed separately for each of the two
        ' documents before that document's write.
        Dim storeMaterialAmount As Decimal
        ' True when the position must be inserted or updated, which happens whenever at least one
        ' of its two list amounts is nonzero.
        Dim HasItemInDB As Boolean

        Dim documentDetailID As Integer
        Dim deleteStatement As String
        Dim doAction As Boolean
        Dim isSuccess As Boolean

        'Find Only updateMaterial in updateMaterialOnlyIndex
        For i As Integer = 0 To updateMaterialOnlyIndex.Length - 1
            ' Every index in updateMaterialOnlyIndex is taken, duplicates included; duplicates do
            ' no harm because the main loop only tests membership in failIndexList.
            ReDim Preserve failIndexList(failIndexList.Length)
            failIndexList(failIndexList.Length - 1) = updateMaterialOnlyIndex(i)

            'get Index of updateMaterialOnlyIndex if it Exist in updateMaterialOnlyIndexForOrderAmount
            For inOrderIndex As Integer = 0 To updateMaterialOnlyIndexForOrderAmount.Length - 1
                If updateMaterialOnlyIndex(i) = updateMaterialOnlyIndexForOrderAmount(inOrderIndex) Then
                    ' Arrays are reference types, so even though the parameter is ByVal, this -1
                    ' is written into the caller's updateMaterialOnlyIndexForOrderAmount array as
                    ' well.
                    updateMaterialOnlyIndexForOrderAmount(inOrderIndex) = -1 'set that index by -1
                    Exit For
                End If
            Next

        Next

        'add item in updateMaterialOnlyIndexForOrderAmount to failIndexList that do not updated
        For i As Integer = 0 To updateMaterialOnlyIndexForOrderAmount.Length - 1
            ' Positions listed only in the order-amount array are appended here, so failIndexList
            ' ends as the union of both arrays. For example, {1, 3} and {3, 4}: the first loop
            ' adds 1 and 3 and marks the 3 in the second array as -1, then this loop adds 4,
            ' giving {1, 3, 4}.
            If updateMaterialOnlyIndexForOrderAmount(i) <> -1 Then
                ReDim Preserve failIndexList(failIndexList.Length)
                failIndexList(failIndexList.Length - 1) = updateMaterialOnlyIndexForOrderAmount(i)
            End If
        Next

        ' Both variables start as fresh instances and are overwritten by the searches below.
        dwdItem = New DocumentDetail_Data
        dwdInOrderItem = New DocumentDetail_Data

        ' Becomes True after any upsert or delete below; it stays False when every processed
        ' position was zero in both lists and absent from both documents.
        isRefreshData = False


        ' IDs to delete are gathered during the loop and removed only after it. This keeps the
        ' positions found by the MaterialID searches valid for every later iteration.
        Dim deleteDocumentDetailIDList(-1) As Integer
        Dim deleteDocumentDetailIDListInOrder(-1) As Integer

        Dim dbTrans As MySql.Data.MySqlClient.MySqlTransaction
        ' BeginTransaction runs before the Try, so a failure to open the transaction propagates to
        ' the caller instead of returning False. Every insert, update and delete below shares this
        ' dbTrans, so they are committed or rolled back together.
        dbTrans = clsVariable.DocConn.BeginTransaction(IsolationLevel.Serializable)

        Try
            For inOrderIndex As Integer = 0 To materialWithDocDetailList.Count - 1

                'for checking updateMaterial only
                If failIndexList.Count = 0 Then
                    doAction = True
                Else
                    doAction = False
                    For i As Integer = 0 To failIndexList.Length - 1
                        If inOrderIndex = failIndexList(i) Then
                            doAction = True
                            Exit For
                        End If
                    Next
                End If

                If doAction = True Then
                    ' An index past the end of either list throws inside the Try. That rolls back
                    ' everything written so far and makes the function return False.
                    materialWithDocDetailListItem = CType(materialWithDocDetailList(inOrderIndex), MaterialWithDocDetail_Data)
                    materialWithDocDetailOrderAmountListItem = CType(materialWithDocDetailListForOrderAmount(inOrderIndex), MaterialWithDocDetail_Data)

                    HasItemInDB = False

                    indexOfMaterialWithDocDetailInMaterialWithDocDetailList = -1

                    ' Finds the first prefinish detail row with the same MaterialID. When nothing
                    ' matches, the index stays -1 and dwdItem is left on the last row scanned, so
                    ' dwdItem is only read further down when the index is not -1.
                    For i As Integer = 0 To prefinishDocData.PrefinishDocument.DocDetailList.Count - 1
                        dwdItem = CType(prefinishDocData.PrefinishDocument.DocDetailList(i), DocumentDetail_Data)
                        If dwdItem.MaterialID = materialWithDocDetailListItem.MaterialData.MaterialID Then
                            indexOfMaterialWithDocDetailInMaterialWithDocDetailList = i
                            Exit For
                        End If
                    Next

                    indexOfDocDetailListInPR = -1

                    ' Runs the same search in the order-amount document, keyed by the MaterialID
                    ' of the order-amount list item at this position, independently of the
                    ' prefinish search.
                    For i As Integer = 0 To prefinishDocData.OrderAmountForPrefinishDocument.DocDetailList.Count - 1
                        dwdInOrderItem = CType(prefinishDocData.OrderAmountForPrefinishDocument.DocDetailList(i), DocumentDetail_Data)
                        If dwdInOrderItem.MaterialID = materialWithDocDetailOrderAmountListItem.MaterialData.MaterialID Then
                            indexOfDocDetailListInPR = i
                            Exit For
                        End If
                    Next


                    'add new item or already have item  by find only not zero amount
                    If materialWithDocDetailListItem.Amount = 0 And materialWithDocDetailOrderAmountListItem.Amount = 0 Then
                        ' Neither document holds the material, so the position is skipped without
                        ' any database call.
                        If indexOfMaterialWithDocDetailInMaterialWithDocDetailList = -1 And indexOfDocDetailListInPR = -1 Then
                            HasItemInDB = False
                        Else
                            If indexOfMaterialWithDocDetailInMaterialWithDocDetailList <> -1 Then
                                ' dwdItem is the matched row here, because the search loop exited
                                ' on it.
                                ReDim Preserve deleteDocumentDetailIDList(deleteDocumentDetailIDList.Length)
                                deleteDocumentDetailIDList(deleteDocumentDetailIDList.Length - 1) = dwdItem.DocDetailID
                            End If
                            If indexOfDocDetailListInPR <> -1 Then
                                ' dwdInOrderItem is likewise the row the order-amount search
                                ' stopped on.
                                ReDim Preserve deleteDocumentDetailIDListInOrder(deleteDocumentDetailIDListInOrder.Length)
                                deleteDocumentDetailIDListInOrder(deleteDocumentDetailIDListInOrder.Length - 1) = dwdInOrderItem.DocDetailID
                            End If
                        End If
                    Else
                        HasItemInDB = True
                    End If

                    If HasItemInDB = True Then

                        'first update on pr with material data
                        storeMaterialAmount = (materialWithDocDetailListItem.Amount * materialWithDocDetailListItem.UnitData.UnitSmallRatio) / materialWithDocDetailListItem.UnitData.UnitLargeRatio


                        If indexOfMaterialWithDocDetailInMaterialWithDocDetailList = -1 Then

                            ' A new row takes its DocDetailID from the in-memory prefinish
                            ' document. The same ID is then passed to AddOrUpdateDocDetailData
                            ' below, so the database and the list agree on it.
                            documentDetailID = prefinishDocData.PrefinishDocument.GetMaxDocDetailID

                            InventorySQL.InsertDocumentDetail(clsVariable.DocDBUtil, clsVariable.DocConn, dbTrans, clsVariable.dtDocDetailField, prefinishDocData.PrefinishDocument.DocumentID, prefinishDocData.PrefinishDocument.DocumentShopID, documentDetailID, _
                                materialWithDocDetailListItem.MaterialData.MaterialID, materialWithDocDetailListItem.Amount, materialWithDocDetailListItem.DiscountPercent, materialWithDocDetailListItem.DiscountAmount, _
                                materialWithDocDetailListItem.PricePerUnit, materialWithDocDetailListItem.MarkUpPercent, _
                                materialWithDocDetailListItem.PricePerUnitBeforeMark, materialWithDocDetailListItem.MaterialVAT, _
                                materialWithDocDetailListItem.MaterialVATType, materialWithDocDetailListItem.UnitData.UnitSmallID, materialWithDocDetailListItem.UnitData.UnitLargeID, _
                                 materialWithDocDetailListItem.UnitData.UnitLargeName, storeMaterialAmount, materialWithDocDetailListItem.MaterialNetPrice, prefinishDocData.PrefinishDocument.thisDocumentInTemp, _
                        materialWithDocDetailListItem.SupplierMaterialCode, materialWithDocDetailListItem.DeliveryCost, materialWithDocDetailListItem.DeliveryCost2, materialWithDocDetailListItem.ExtraValue1, materialWithDocDetailListItem.ExtraValue2, materialWithDocDetailListItem.ExtraValue3, materialWithDocDetailListItem.ExtraValue4, materialWithDocDetailListItem.ExtraValue5, materialWithDocDetailListItem.ExtraText1, materialWithDocDetailListItem.ExtraText2, materialWithDocDetailListItem.ExtraText3, materialWithDocDetailListItem.ExtraText4, materialWithDocDetailListItem.ExtraText5)
                        Else
                            documentDetailID = dwdItem.DocDetailID

                            ' The database row is rewritten only when the stored small-unit amount
                            ' or the unit ID differs from what DocDetailList holds. A change
                            ' confined to other fields, such as price or discount, skips this
                            ' UPDATE, although AddOrUpdateDocDetailData below still receives the
                            ' new values.
                            If dwdItem.UnitSmallAmount <> storeMaterialAmount _
                                    Or dwdItem.UnitID <> materialWithDocDetailListItem.UnitData.UnitLargeID Then

                                InventorySQL.UpdateDocumentDetail(clsVariable.DocDBUtil, clsVariable.DocConn, dbTrans, clsVariable.dtDocDetailField, prefinishDocData.PrefinishDocument.DocumentID, prefinishDocData.PrefinishDocument.DocumentShopID, documentDetailID, _
                                materialWithDocDetailListItem.MaterialData.MaterialID, materialWithDocDetailListItem.Amount, _
                                 materialWithDocDetailListItem.DiscountPercent, materialWithDocDetailListItem.DiscountAmount, _
                                materialWithDocDetailListItem.PricePerUnit, materialWithDocDetailListItem.MarkUpPercent, _
                                 materialWithDocDetailListItem.PricePerUnitBeforeMark, materialWithDocDetailListItem.MaterialVAT, materialWithDocDetailListItem.MaterialVATType, _
                                materialWithDocDetailListItem.UnitData.UnitSmallID, materialWithDocDetailListItem.UnitData.UnitLargeID, materialWithDocDetailListItem.UnitData.UnitLargeName, _
                                storeMaterialAmount, materialWithDocDetailListItem.MaterialNetPrice, materialWithDocDetailListItem.SupplierMaterialCode, materialWithDocDetailListItem.DeliveryCost, materialWithDocDetailListItem.DeliveryCost2,
                                materialWithDocDetailListItem.ExtraValue1, materialWithDocDetailListItem.ExtraValue2, materialWithDocDetailListItem.ExtraValue3, materialWithDocDetailListItem.ExtraValue4, materialWithDocDetailListItem.ExtraValue5, materialWithDocDetailListItem.ExtraText1, materialWithDocDetailListItem.ExtraText2, materialWithDocDetailListItem.ExtraText3, materialWithDocDetailListItem.ExtraText4, materialWithDocDetailListItem.ExtraText5, _
                                prefinishDocData.PrefinishDocument.thisDocumentInTemp)
                            End If
                        End If

                        ' Set for every processed nonzero position, even when the UPDATE above was
                        ' skipped.
                        prefinishDocData.PrefinishDocument.ChangeUpdateDate = True

                        Dim lastOrderAmount As Decimal
                        ' The previous order amount is scaled with the same ratios as the current
                        ' amount. For example, LastAmount 2 with ratios 12 and 1 gives 24. It is 0
                        ' when the document type does not display it.
                        If prefinishDocData.PrefinishDocument.DocumentTypeProperty.DisplayLastOrderAmount = True Then
                            lastOrderAmount = (materialWithDocDetailListItem.UnitData.LastAmount * materialWithDocDetailListItem.UnitData.UnitSmallRatio) / materialWithDocDetailListItem.UnitData.UnitLargeRatio
                        Else
                            lastOrderAmount = 0
                        End If

                        ' Passes the found position, or -1 when the search found no row, together
                        ' with the scaled amount and the last-order values. The literal zeros fill
                        ' the positional arguments between storeMaterialAmount and
                        ' lastOrderAmount.
                        DocumentDetail_Data.AddOrUpdateDocDetailData(prefinishDocData.PrefinishDocument.DocDetailList _
                                            , indexOfMaterialWithDocDetailInMaterialWithDocDetailList _
                                            , prefinishDocData.PrefinishDocument.DocumentID _
                                            , prefinishDocData.PrefinishDocument.DocumentShopID _
                                            , documentDetailID _
                                            , 0 _
                                            , materialWithDocDetailListItem.MaterialData.MaterialID _
                                            , materialWithDocDetailListItem.MaterialData.MaterialCode _
                                            , materialWithDocDetailListItem.MaterialData.MaterialName _
                                            , materialWithDocDetailListItem.MaterialVATType _
                                            , materialWithDocDetailListItem.UnitData.UnitLargeName _
                                            , materialWithDocDetailListItem.UnitData.UnitLargeID _
                                            , materialWithDocDetailListItem.UnitData.UnitSmallID _
                                            , materialWithDocDetailListItem.Amount _
                                            , materialWithDocDetailListItem.PricePerUnitBeforeMark _
                                        , materialWithDocDetailListItem.MarkUpPercent _
                                        , materialWithDocDetailListItem.PricePerUnit _
                                            , materialWithDocDetailListItem.MaterialTotalPriceBeforeDiscount _
                                            , materialWithDocDetailListItem.MaterialDiscount _
                                            , materialWithDocDetailListItem.DiscountPercent _
                                            , materialWithDocDetailListItem.DiscountAmount _
                                            , materialWithDocDetailListItem.MaterialVAT _
                                            , materialWithDocDetailListItem.MaterialNetPrice _
                                            , storeMaterialAmount _
                                            , 0 _
                                            , 0 _
                                            , 0 _
                                            , 0 _
                                            , 0 _
                                            , 0 _
                                            , lastOrderAmount _
                                            , materialWithDocDetailListItem.UnitData.LastAmount _
                                            , materialWithDocDetailListItem.UnitData.LastNetPrice _
                                            , materialWithDocDetailListItem.UnitData.LastTax _
                                            , materialWithDocDetailListItem.UnitData.LastDate _
                                            , materialWithDocDetailListItem.SupplierMaterialCode _
                                            , materialWithDocDetailListItem.DeliveryCost _
                                            , materialWithDocDetailListItem.DeliveryCost2 _
                                            , materialWithDocDetailListItem.ExtraValue1 _
                                            , materialWithDocDetailListItem.ExtraValue2 _
                                            , materialWithDocDetailListItem.ExtraValue3 _
                                            , materialWithDocDetailListItem.ExtraValue4 _
                                            , materialWithDocDetailListItem.ExtraValue5 _
                                            , materialWithDocDetailListItem.ExtraText1 _
                                            , materialWithDocDetailListItem.ExtraText2 _
                                            , materialWithDocDetailListItem.ExtraText3 _
                                            , materialWithDocDetailListItem.ExtraText4 _
                                            , materialWithDocDetailListItem.ExtraText5 _
                                             , materialWithDocDetailListItem.ReferenceNetPrice _
                                             , materialWithDocDetailListItem.ReferenceProductTax)

                        '2) update material in order amount list

                        storeMaterialAmount = (materialWithDocDetailOrderAmountListItem.Amount * materialWithDocDetailOrderAmountListItem.UnitData.UnitSmallRatio) / materialWithDocDetailOrderAmountListItem.UnitData.UnitLargeRatio


                        ' storeMaterialAmount has just been recomputed from the order-amount item
                        ' with that item's own ratios, so the two documents can store different
                        ' scaled amounts for one material.
                        If indexOfDocDetailListInPR = -1 Then
                            ' This ID comes from the order-amount document, not the prefinish one,
                            ' because each document's GetMaxDocDetailID is consulted for its own
                            ' rows.
                            documentDetailID = prefinishDocData.OrderAmountForPrefinishDocument.GetMaxDocDetailID


                            InventorySQL.InsertDocumentDetail(clsVariable.DocDBUtil, clsVariable.DocConn, dbTrans, clsVariable.dtDocDetailField, prefinishDocData.OrderAmountForPrefinishDocument.DocumentID, prefinishDocData.OrderAmountForPrefinishDocument.DocumentShopID, documentDetailID, _
                            materialWithDocDetailOrderAmountListItem.MaterialData.MaterialID, materialWithDocDetailOrderAmountListItem.Amount, materialWithDocDetailOrderAmountListItem.DiscountPercent, materialWithDocDetailOrderAmountListItem.DiscountAmount, _
                            materialWithDocDetailOrderAmountListItem.PricePerUnit, materialWithDocDetailOrderAmountListItem.MarkUpPercent, _
                            materialWithDocDetailOrderAmountListItem.PricePerUnitBeforeMark, materialWithDocDetailOrderAmountListItem.MaterialVAT, _
                            materialWithDocDetailOrderAmountListItem.MaterialVATType, materialWithDocDetailOrderAmountListItem.UnitData.UnitSmallID, materialWithDocDetailOrderAmountListItem.UnitData.UnitLargeID, _
                             materialWithDocDetailOrderAmountListItem.UnitData.UnitLargeName, storeMaterialAmount, materialWithDocDetailOrderAmountListItem.MaterialNetPrice, prefinishDocData.OrderAmountForPrefinishDocument.thisDocumentInTemp, _
                            materialWithDocDetailOrderAmountListItem.SupplierMaterialCode, materialWithDocDetailOrderAmountListItem.DeliveryCost, materialWithDocDetailOrderAmountListItem.DeliveryCost2, materialWithDocDetailOrderAmountListItem.ExtraValue1, materialWithDocDetailOrderAmountListItem.ExtraValue2, materialWithDocDetailOrderAmountListItem.ExtraValue3, materialWithDocDetailOrderAmountListItem.ExtraValue4, materialWithDocDetailOrderAmountListItem.ExtraValue5, materialWithDocDetailOrderAmountListItem.ExtraText1, materialWithDocDetailOrderAmountListItem.ExtraText2, materialWithDocDetailOrderAmountListItem.ExtraText3, materialWithDocDetailOrderAmountListItem.ExtraText4, materialWithDocDetailOrderAmountListItem.ExtraText5)


                        Else
                            documentDetailID = dwdInOrderItem.DocDetailID

                            ' Same rule as for the prefinish row: only a changed scaled amount or
                            ' unit ID triggers the UPDATE.
                            If dwdInOrderItem.UnitSmallAmount <> storeMaterialAmount _
                                    Or dwdInOrderItem.UnitID <> materialWithDocDetailOrderAmountListItem.UnitData.UnitLargeID Then

                                InventorySQL.UpdateDocumentDetail(clsVariable.DocDBUtil, clsVariable.DocConn, dbTrans, clsVariable.dtDocDetailField, prefinishDocData.OrderAmountForPrefinishDocument.DocumentID, prefinishDocData.OrderAmountForPrefinishDocument.DocumentShopID, documentDetailID, _
                                materialWithDocDetailOrderAmountListItem.MaterialData.MaterialID, materialWithDocDetailOrderAmountListItem.Amount, _
                                 materialWithDocDetailOrderAmountListItem.DiscountPercent, materialWithDocDetailOrderAmountListItem.DiscountAmount, _
                                materialWithDocDetailOrderAmountListItem.PricePerUnit, materialWithDocDetailOrderAmountListItem.MarkUpPercent, _
                                 materialWithDocDetailOrderAmountListItem.PricePerUnitBeforeMark, materialWithDocDetailOrderAmountListItem.MaterialVAT, materialWithDocDetailOrderAmountListItem.MaterialVATType, _
                                materialWithDocDetailOrderAmountListItem.UnitData.UnitSmallID, materialWithDocDetailOrderAmountListItem.UnitData.UnitLargeID, materialWithDocDetailOrderAmountListItem.UnitData.UnitLargeName, _
                                storeMaterialAmount, materialWithDocDetailOrderAmountListItem.MaterialNetPrice, materialWithDocDetailOrderAmountListItem.SupplierMaterialCode, materialWithDocDetailOrderAmountListItem.DeliveryCost, materialWithDocDetailOrderAmountListItem.DeliveryCost2,
                                materialWithDocDetailOrderAmountListItem.ExtraValue1, materialWithDocDetailOrderAmountListItem.ExtraValue2, materialWithDocDetailOrderAmountListItem.ExtraValue3, materialWithDocDetailOrderAmountListItem.ExtraValue4, materialWithDocDetailOrderAmountListItem.ExtraValue5, materialWithDocDetailOrderAmountListItem.ExtraText1, materialWithDocDetailOrderAmountListItem.ExtraText2, materialWithDocDetailOrderAmountListItem.ExtraText3, materialWithDocDetailOrderAmountListItem.ExtraText4, materialWithDocDetailOrderAmountListItem.ExtraText5, _
                                 prefinishDocData.OrderAmountForPrefinishDocument.thisDocumentInTemp)

                            End If
                        End If

                        ' Marks the order-amount document as changed, under the same conditions as
                        ' the prefinish flag above.
                        prefinishDocData.OrderAmountForPrefinishDocument.ChangeUpdateDate = True

                        ' Uses the order-amount document's own DisplayLastOrderAmount setting and
                        ' the order item's ratios. The lastOrderAmount variable declared in the
                        ' prefinish branch is reused.
                        If prefinishDocData.OrderAmountForPrefinishDocument.DocumentTypeProperty.DisplayLastOrderAmount = True Then
                            lastOrderAmount = (materialWithDocDetailOrderAmountListItem.UnitData.LastAmount * materialWithDocDetailOrderAmountListItem.UnitData.UnitSmallRatio) / materialWithDocDetailOrderAmountListItem.UnitData.UnitLargeRatio
                        Else
                            lastOrderAmount = 0
                        End If

                        ' Mirrors the write in the order-amount DocDetailList, with
                        ' indexOfDocDetailListInPR choosing between the found row and -1.
                        DocumentDetail_Data.AddOrUpdateDocDetailData(prefinishDocData.OrderAmountForPrefinishDocument.DocDetailList _
                                                        , indexOfDocDetailListInPR _
                                                        , prefinishDocData.OrderAmountForPrefinishDocument.DocumentID _
                                                        , prefinishDocData.OrderAmountForPrefinishDocument.DocumentShopID _
                                                        , documentDetailID _
                                                        , 0 _
                                                        , materialWithDocDetailOrderAmountListItem.MaterialData.MaterialID _
                                                        , materialWithDocDetailOrderAmountListItem.MaterialData.MaterialCode _
                                                        , materialWithDocDetailOrderAmountListItem.MaterialData.MaterialName _
                                                        , materialWithDocDetailOrderAmountListItem.MaterialVATType _
                                                        , materialWithDocDetailOrderAmountListItem.UnitData.UnitLargeName _
                                                        , materialWithDocDetailOrderAmountListItem.UnitData.UnitLargeID _
                                                        , materialWithDocDetailOrderAmountListItem.UnitData.UnitSmallID _
                                                        , materialWithDocDetailOrderAmountListItem.Amount _
                                                        , materialWithDocDetailOrderAmountListItem.PricePerUnitBeforeMark _
                                                    , materialWithDocDetailOrderAmountListItem.MarkUpPercent _
                                                    , materialWithDocDetailOrderAmountListItem.PricePerUnit _
                                                        , materialWithDocDetailOrderAmountListItem.MaterialTotalPriceBeforeDiscount _
                                                        , materialWithDocDetailOrderAmountListItem.MaterialDiscount _
                                                        , materialWithDocDetailOrderAmountListItem.DiscountPercent _
                                                        , materialWithDocDetailOrderAmountListItem.DiscountAmount _
                                                        , materialWithDocDetailOrderAmountListItem.MaterialVAT _
                                                        , materialWithDocDetailOrderAmountListItem.MaterialNetPrice _
                                                        , storeMaterialAmount _
                                                        , 0 _
                                                        , 0 _
                                                        , 0 _
                                                        , 0 _
                                                        , 0 _
                                                        , 0 _
                                                        , lastOrderAmount _
                                                        , materialWithDocDetailOrderAmountListItem.UnitData.LastAmount _
                                                        , materialWithDocDetailOrderAmountListItem.UnitData.LastNetPrice _
                                                        , materialWithDocDetailOrderAmountListItem.UnitData.LastTax _
                                                        , materialWithDocDetailOrderAmountListItem.UnitData.LastDate _
                                                        , materialWithDocDetailOrderAmountListItem.SupplierMaterialCode _
                                                        , materialWithDocDetailOrderAmountListItem.DeliveryCost _
                                                        , materialWithDocDetailOrderAmountListItem.DeliveryCost2 _
                                                        , materialWithDocDetailOrderAmountListItem.ExtraValue1 _
                                                        , materialWithDocDetailOrderAmountListItem.ExtraValue2 _
                                                        , materialWithDocDetailOrderAmountListItem.ExtraValue3 _
                                                        , materialWithDocDetailOrderAmountListItem.ExtraValue4 _
                                                        , materialWithDocDetailOrderAmountListItem.ExtraValue5 _
                                                        , materialWithDocDetailOrderAmountListItem.ExtraText1 _
                                                        , materialWithDocDetailOrderAmountListItem.ExtraText2 _
                                                        , materialWithDocDetailOrderAmountListItem.ExtraText3 _
                                                        , materialWithDocDetailOrderAmountListItem.ExtraText4 _
                                                        , materialWithDocDetailOrderAmountListItem.ExtraText5 _
                                                         , materialWithDocDetailOrderAmountListItem.ReferenceNetPrice _
                                                         , materialWithDocDetailOrderAmountListItem.ReferenceProductTax)

                        ' Set for every position that reached the writes, whether or not an UPDATE
                        ' actually ran.
                        isRefreshData = True

                    End If
                End If
            Next

            'delete doc detail in DB
            If deleteDocumentDetailIDList.Length > 0 Then
                ' Builds the ID list for the delete call by appending ", " after each ID and
                ' trimming the last two characters, so IDs 5 and 9 give "5, 9". The Length > 0
                ' check above keeps Mid from receiving a negative length.
                Dim strDocDetailID As String = ""
                For j As Integer = 0 To deleteDocumentDetailIDList.Length - 1
                    strDocDetailID = strDocDetailID & CStr(deleteDocumentDetailIDList(j)) & ", "
                Next

                deleteStatement = Mid(strDocDetailID, 1, Len(strDocDetailID) - 2)
                ' Runs in the same transaction, so it is undone if the order-amount delete or the
                ' Commit fails afterwards.
                InventorySQL.DeleteDocumentDetail(clsVariable.DocDBUtil, clsVariable.DocConn, dbTrans, prefinishDocData.PrefinishDocument.DocumentID, prefinishDocData.PrefinishDocument.DocumentShopID, deleteStatement, prefinishDocData.PrefinishDocument.thisDocumentInTemp)

                'delete in docdetail in table
                For j As Integer = 0 To deleteDocumentDetailIDList.Length - 1
                    ' Removes the first in-memory row with each deleted ID. Exit For is needed
                    ' because RemoveAt shifts the later rows and shrinks the list, while the For
                    ' bound was fixed when the loop started.
                    For inOrderIndex As Integer = 0 To prefinishDocData.PrefinishDocument.DocDetailList.Count - 1
                        dwdItem = CType(prefinishDocData.PrefinishDocument.DocDetailList(inOrderIndex), DocumentDetail_Data)
                        If dwdItem.DocDetailID = deleteDocumentDetailIDList(j) Then
                            prefinishDocData.PrefinishDocument.DocDetailList.RemoveAt(inOrderIndex)
                            Exit For
                        End If
                    Next
                Next

                isRefreshData = True
            End If
            'delete doc detail in DB
            If deleteDocumentDetailIDListInOrder.Length > 0 Then
                ' Same build-and-delete sequence for the order-amount document, using its own
                ' DocumentID, DocumentShopID and temp flag.
                Dim strDocDetailID As String = ""
                For j As Integer = 0 To deleteDocumentDetailIDListInOrder.Length - 1
                    strDocDetailID = strDocDetailID & CStr(deleteDocumentDetailIDListInOrder(j)) & ", "
                Next

                deleteStatement = Mid(strDocDetailID, 1, Len(strDocDetailID) - 2)
                InventorySQL.DeleteDocumentDetail(clsVariable.DocDBUtil, clsVariable.DocConn, dbTrans, prefinishDocData.OrderAmountForPrefinishDocument.DocumentID, prefinishDocData.OrderAmountForPrefinishDocument.DocumentShopID, deleteStatement, prefinishDocData.OrderAmountForPrefinishDocument.thisDocumentInTemp)

                'delete in docdetail in table
                For j As Integer = 0 To deleteDocumentDetailIDListInOrder.Length - 1
                    ' Same single removal per ID as above, applied to the order-amount
                    ' DocDetailList.
                    For inOrderIndex As Integer = 0 To prefinishDocData.OrderAmountForPrefinishDocument.DocDetailList.Count - 1
                        dwdItem = CType(prefinishDocData.OrderAmountForPrefinishDocument.DocDetailList(inOrderIndex), DocumentDetail_Data)
                        If dwdItem.DocDetailID = deleteDocumentDetailIDListInOrder(j) Then
                            prefinishDocData.OrderAmountForPrefinishDocument.DocDetailList.RemoveAt(inOrderIndex)
                            Exit For
                        End If
                    Next
                Next

                isRefreshData = True
            End If

            ' Commit is reached only after both documents' inserts, updates and deletes have
            ' succeeded.
            dbTrans.Commit()
        Catch ex As Exception
            ' Rollback undoes only the database writes. Rows already added, changed or removed in
            ' the in-memory DocDetailList objects, the ChangeUpdateDate flags and isRefreshData
            ' keep whatever values they reached before the exception.
            resultText = ex.ToString
            dbTrans.Rollback()
            isSuccess = False
            Return isSuccess
        End Try

        ' resultText is cleared only on the success path; on failure it holds the full exception
        ' text.
        resultText = ""

        isSuccess = True


        Return isSuccess
    End Function

    ''' <summary>
    ''' Joins the MaterialID of every detail line into a comma-separated list, for example "12, 15,
    ''' 12", with duplicates kept. The list is passed with the document's DocumentInventoryID to the
    ''' stock-count routine inside the caller's transaction.
    ''' </summary>
    Friend Sub SetMaterialInStockCountWhenApproveRODocument(ByVal clsVariable As ClassGlobalVariable, ByVal dbTrans As MySqlTransaction, ByVal docData As Document_Data)

        ' Returning early also avoids an empty string, which would give Mid a negative length
        ' below.
        If docData.DocDetailList.Count = 0 Then
            Exit Sub
        End If

        Dim dwd As DocumentDetail_Data
        Dim strMaterialID As String = ""

        For Each dwd In docData.DocDetailList
            strMaterialID = strMaterialID & dwd.MaterialID & ", "
        Next
        ' Drops the trailing ", " left by the loop.
        strMaterialID = Mid(strMaterialID, 1, Len(strMaterialID) - 2)

        SetMaterialInStockCountWhenApproveDocument(clsVariable, dbTrans, strMaterialID, docData.DocumentInventoryID)
    End Sub

    ''' <summary>
    ''' Reads the stock-count flags for the listed materials once. Then, for the daily, weekly,
    ''' monthly and PO tables in turn, it rebuilds that table's entries for invID using the
    ''' materials whose matching flag column equals 1.
    ''' </summary>
    Private Sub SetMaterialInStockCountWhenApproveDocument(ByVal clsVariable As ClassGlobalVariable, ByVal dbTrans As MySqlTransaction, ByVal groupOfMaterialID As String, ByVal invID As Integer)
        Dim stDT As DataTable
        Dim i As Integer

        ' This single query serves all four passes; each pass reads a different column of stDT.
        stDT = MaterialSQL.GetMaterialStockCountProperty(clsVariable.DocDBUtil, clsVariable.DocConn, dbTrans, groupOfMaterialID)

        Dim stockFieldName As String
        Dim stockTable As StockCountTable

        ' The loop index selects the flag column name and the matching StockCountTable value
        ' together.
        For stockIndex As Integer = 0 To 3
            Select Case stockIndex
                Case 0
                    stockFieldName = "DailyCount"
                    stockTable = StockCountTable.DailyStock
                Case 1
                    stockFieldName = "WeeklyCount"
                    stockTable = StockCountTable.WeeklyStock
                Case 2
                    stockFieldName = "MonthlyCount"
                    stockTable = StockCountTable.MonthlyStock
                Case 3
                    stockFieldName = "POCount"
                    stockTable = StockCountTable.POStock
                Case Else
                    stockFieldName = "MonthlyCount"
                    stockTable = StockCountTable.MonthlyStock
            End Select

            ' Declared inside the loop, so each stock table starts from an empty array and
            ' receives only its own flagged materials.
            Dim arrMaterialID(-1) As Integer

            For i = 0 To stDT.Rows.Count - 1
                ' Only a flag value of 1 counts. A material flagged for several tables is sent
                ' once to each of them.
                If stDT.Rows(i)(stockFieldName) = 1 Then
                    ReDim Preserve arrMaterialID(arrMaterialID.Length)
                    arrMaterialID(arrMaterialID.Length - 1) = stDT.Rows(i)("MaterialID")
                End If
            Next

            ' A table with no flagged materials gets no DeleteAndInsertMaterialIntoStockCount call
            ' at all.
            If arrMaterialID.Length > 0 Then
                MaterialSQL.DeleteAndInsertMaterialIntoStockCount( _
            clsVariable.DocDBUtil, _
            clsVariable.DocConn, _
            dbTrans, _
            arrMaterialID, _
            invID, stockTable)
            End If
        Next
    End Sub

    ''' <summary>
    ''' 140806
    ''' add column when edit exist doc detail in database, set be zero
    ''' </summary>
    Friend Sub SetAdditionalColumnInDocDetailDataTable(ByVal clsVariable As ClassGlobalVariable, ByVal isForTempalte As Boolean, ByRef dtDocDetail As DataTable)
        ' Picks the field list for templates or for documents. A column is added to dtDocDetail
        ' only when that list lacks the field, so dtDocDetail must match the chosen list: adding a
        ' name it already holds throws DuplicateNameException.
        Dim dt As DataTable

        If isForTempalte = True Then
            dt = clsVariable.dtTemplateDetailField
        Else
            dt = clsVariable.dtDocDetailField
        End If

        ' Fifteen fields are handled. The code and text fields are added as String and the rest as
        ' Int32, matching the defaults written in the row loop below.
        If DocumentUtil.HasFieldInDataTable(dt, "SupplierMaterialCode") = False Then
            dtDocDetail.Columns.Add("SupplierMaterialCode", System.Type.GetType("System.String"))
        End If

        If DocumentUtil.HasFieldInDataTable(dt, "DeliveryCost") = False Then
            dtDocDetail.Columns.Add("DeliveryCost", System.Type.GetType("System.Int32"))
        End If

        If DocumentUtil.HasFieldInDataTable(dt, "DeliveryCost2") = False Then
            dtDocDetail.Columns.Add("DeliveryCost2", System.Type.GetType("System.Int32"))
        End If

        If DocumentUtil.HasFieldInDataTable(dt, "ReferenceNetPrice") = False Then
            dtDocDetail.Columns.Add("ReferenceNetPrice", System.Type.GetType("System.Int32"))
        End If

        If DocumentUtil.HasFieldInDataTable(dt, "ReferenceProductTax") = False Then
            dtDocDetail.Columns.Add("ReferenceProductTax", System.Type.GetType("System.Int32"))
        End If

        If DocumentUtil.HasFieldInDataTable(dt, "ExtraValue1") = False Then
            dtDocDetail.Columns.Add("ExtraValue1", System.Type.GetType("System.Int32"))
        End If
        If DocumentUtil.HasFieldInDataTable(dt, "ExtraValue2") = False Then
            dtDocDetail.Columns.Add("ExtraValue2", System.Type.GetType("System.Int32"))
        End If
        If DocumentUtil.HasFieldInDataTable(dt, "ExtraValue3") = False Then
            dtDocDetail.Columns.Add("ExtraValue3", System.Type.GetType("System.Int32"))
        End If
        If DocumentUtil.HasFieldInDataTable(dt, "ExtraValue4") = False Then
            dtDocDetail.Columns.Add("ExtraValue4", System.Type.GetType("System.Int32"))
        End If
        If DocumentUtil.HasFieldInDataTable(dt, "ExtraValue5") = False Then
            dtDocDetail.Columns.Add("ExtraValue5", System.Type.GetType("System.Int32"))
        End If


        If DocumentUtil.HasFieldInDataTable(dt, "ExtraText1") = False Then
            dtDocDetail.Columns.Add("ExtraText1", System.Type.GetType("System.String"))
        End If
        If DocumentUtil.HasFieldInDataTable(dt, "ExtraText2") = False Then
            dtDocDetail.Columns.Add("ExtraText2", System.Type.GetType("System.String"))
        End If
        If DocumentUtil.HasFieldInDataTable(dt, "ExtraText3") = False Then
            dtDocDetail.Columns.Add("ExtraText3", System.Type.GetType("System.String"))
        End If
        If DocumentUtil.HasFieldInDataTable(dt, "ExtraText4") = False Then
            dtDocDetail.Columns.Add("ExtraText4", System.Type.GetType("System.String"))
        End If
        If DocumentUtil.HasFieldInDataTable(dt, "ExtraText5") = False Then
            dtDocDetail.Columns.Add("ExtraText5", System.Type.GetType("System.String"))
        End If

        ' Runs over every row whether or not a column was just added, so DBNull in columns that
        ' came from the database is replaced too: text fields get an empty string and numeric ones
        ' get 0. Every column read here must exist in dtDocDetail by now, or the row indexer
        ' throws.
        For i As Integer = 0 To dtDocDetail.Rows.Count - 1
            If IsDBNull(dtDocDetail.Rows(i)("SupplierMaterialCode")) = True Then
                dtDocDetail.Rows(i)("SupplierMaterialCode") = ""
            End If
            If IsDBNull(dtDocDetail.Rows(i)("DeliveryCost")) = True Then
                dtDocDetail.Rows(i)("DeliveryCost") = 0
            End If
            If IsDBNull(dtDocDetail.Rows(i)("DeliveryCost2")) = True Then
                dtDocDetail.Rows(i)("DeliveryCost2") = 0
            End If
            If IsDBNull(dtDocDetail.Rows(i)("ReferenceNetPrice")) = True Then
                dtDocDetail.Rows(i)("ReferenceNetPrice") = 0
            End If
            If IsDBNull(dtDocDetail.Rows(i)("ReferenceProductTax")) = True Then
                dtDocDetail.Rows(i)("ReferenceProductTax") = 0
            End If

            If IsDBNull(dtDocDetail.Rows(i)("ExtraValue1")) = True Then
                dtDocDetail.Rows(i)("ExtraValue1") = 0
            End If
            If IsDBNull(dtDocDetail.Rows(i)("ExtraValue2")) = True Then
                dtDocDetail.Rows(i)("ExtraValue2") = 0
            End If
            If IsDBNull(dtDocDetail.Rows(i)("ExtraValue3")) = True Then
                dtDocDetail.Rows(i)("ExtraValue3") = 0
            End If
            If IsDBNull(dtDocDetail.Rows(i)("ExtraValue4")) = True Then
                dtDocDetail.Rows(i)("ExtraValue4") = 0
            End If
            If IsDBNull(dtDocDetail.Rows(i)("ExtraValue5")) = True Then
                dtDocDetail.Rows(i)("ExtraValue5") = 0
            End If

            If IsDBNull(dtDocDetail.Rows(i)("ExtraText1")) = True Then
                dtDocDetail.Rows(i)("ExtraText1") = ""
            End If
            If IsDBNull(dtDocDetail.Rows(i)("ExtraText2")) = True Then
                dtDocDetail.Rows(i)("ExtraText2") = ""
            End If
            If IsDBNull(dtDocDetail.Rows(i)("ExtraText3")) = True Then
                dtDocDetail.Rows(i)("ExtraText3") = ""
            End If
            If IsDBNull(dtDocDetail.Rows(i)("ExtraText4")) = True Then
                dtDocDetail.Rows(i)("ExtraText4") = ""
            End If
            If IsDBNull(dtDocDetail.Rows(i)("ExtraText5")) = True Then
                dtDocDetail.Rows(i)("ExtraText5") = ""
            End If
        Next
    End Sub

    ''' <summary>
    ''' 140825
    ''' </summary>
    Friend Sub UpdateMaterialPriceByMaterialCostTableOneDocument(ByVal clsVariable As ClassGlobalVariable _
                                                     , ByVal dbTrans As MySqlTransaction _
                                                     , ByVal docID As Integer _
                                                     , ByVal docShopID As Integer _
                                                     , ByVal docDate As String _
                                                     , ByVal invID As Integer _
                                                     , ByVal docFromTempTable As Boolean)

        ' Selects material cost rows for one document, keyed by docID, docShopID, docDate, invID
        ' and whether the document is in the temp tables. The table is handed on with the same
        ' temp flag and True, inside the caller's transaction.
        Dim dt As DataTable

        dt = InventorySQL.GetMaterialPriceFromMaterialCostTableFromOneDocument(clsVariable.DocDBUtil, clsVariable.DocConn, dbTrans _
                                                                               , docID, docShopID, docDate, invID, docFromTempTable)
        UpdateMaterialPriceByMaterialCostTable(clsVariable, dbTrans, dt, docFromTempTable, True)
    End Sub

    ''' <summary>
    ''' 140825
    ''' </summary>
    Friend Sub UpdateMaterialPriceByMaterialCostTableForGroupOfDocument(ByVal clsVariable As ClassGlobalVariable _
                                                                         , ByVal dbTrans As MySqlTransaction _
                                                                         , ByVal staffID As Integer _
                                                                         , ByVal toDocDetailTemp As Boolean _
                                                                         , ByVal useFromDocumentID As Boolean _
                                                                         , ByVal docDate As String _
                                                                         , ByVal invID As Integer)

        Dim dt As DataTable
        dt = InventorySQL.GetMaterialPriceFromMaterialCostTableFromGroupOfDocument(clsVariable.DocDBUtil, clsVariable.DocConn, dbTrans _
                                                                               , staffID, toDocDetailTemp, useFromDocumentID, docDate, invID)

        UpdateMaterialPriceByMaterialCostTable(clsVariable, dbTrans, dt, toDocDetailTemp, True)
    End Sub

#End Region

End Module
