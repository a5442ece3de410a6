' Loads, edits and saves document templates and copies template lines into real documents, keeping
' a DocumentTemplate_Data object in step with its database rows. LoadTemplateAndItDetail builds
' the in-memory template and is also the last step of both create functions. Each write opens a
' Serializable transaction on clsVariable.DocConn, commits, and only then changes the in-memory
' object, so a failed write returns False and leaves the object as it was. Detail edits go through
' AddMaterialInTemplateDocDetail, AddOrUpdateTemplateDocDetail and DeleteTemplateDocDetail, which
' set ChangeUpdateDate to True and recompute the summary totals. AddDocDetailBaseOnTemplateData
' needs PrepareDetailInTempalteDetailForAddDocDetail to rewrite the template rows first, and it
' runs inside a transaction that the caller owns.
Imports POSDBSQLFront
Imports pRoMiSeUtil
Imports POSInventoryLangModule
Module TemplateModule
#Region "Template Fucntions"

    ''' <summary>
    ''' Builds a fresh DocumentTemplate_Data from the template row of tempID/tempShopID and returns
    ''' False with resultText set when the row is missing or the staff check refuses access. The old
    ''' template named by oldTempID/oldTempShopID is released only after the new one has loaded, so
    ''' a failed switch keeps the old template held. When listDocDetail is True the detail lines are
    ''' read again from the database. Otherwise only the max detail ID is reset.
    ''' </summary>
    Friend Function LoadTemplateAndItDetail(ByVal clsVariable As ClassGlobalVariable _
                                                , ByVal tempID As Integer, ByVal tempShopID As Integer _
                                                , ByVal oldTempID As Integer, ByVal oldTempShopID As Integer _
                                                , ByVal listDocDetail As Boolean, ByRef docTempData As DocumentTemplate_Data _
                                                , ByRef resultText As String) As Boolean
        Dim dt As DataTable = TemplateSQL.GetTemplateData(clsVariable.DocDBUtil, clsVariable.DocConn, tempID, tempShopID, clsVariable.DocLangID)
        ' A new object is made before the lookup, so a caller that ignores the False result still
        ' gets an object and not its previous contents.
        docTempData = New DocumentTemplate_Data
        If dt.Rows.Count = 0 Then
            ' Marks the object as not loaded by giving it -1 keys, and sets a fixed message for
            ' the caller to show.
            docTempData.TemplateID = -1
            docTempData.TemplateShopID = -1
            resultText = "ไม่พบ Template ดังกล่าว"
            Return False
        End If
        'CHK can access this template
        Select Case dt.Rows(0).Item("TemplateStatus")
            Case 2
            Case 0, 1   'Template is new or edit 
                ' On refusal, CheckStaffCanAccessTemplate fills resultText and the load stops
                ' before any field is copied or any old template is released.
                If CheckStaffCanAccessTemplate(clsVariable, dt.Rows(0).Item("CurrentAccessStaff") _
                                                             , clsVariable.DocCurrentStaffData.iStaffID _
                                                             , dt.Rows(0).Item("TemplateID") _
                                                             , dt.Rows(0).Item("TemplateShopID") _
                                                             , resultText) = False Then
                    Return False
                End If
            Case Else

        End Select

        ' Null text columns are replaced in the DataTable itself, so the String assignments below
        ' never receive DBNull.
        If IsDBNull(dt.Rows(0).Item("TemplateCode")) Then dt.Rows(0).Item("TemplateCode") = ""
        If IsDBNull(dt.Rows(0).Item("TemplateName")) Then dt.Rows(0).Item("TemplateName") = ""
        If IsDBNull(dt.Rows(0).Item("TemplateNote")) Then dt.Rows(0).Item("TemplateNote") = ""

        ' The document type and its properties are set from the type ID before the other fields,
        ' through the program property list in clsVariable.
        docTempData.SetDocumentTypeAndProperty(clsVariable.DocDBUtil, clsVariable.DocConn, clsVariable.ProgramPropertyList _
                , dt.Rows(0).Item("DocumentTypeID"))
        docTempData.DocumentTypeName = dt.Rows(0).Item("DocumentTypeName")
        docTempData.TemplateStatus = dt.Rows(0).Item("TemplateStatus")
        docTempData.TemplateCode = dt.Rows(0).Item("TemplateCode")
        docTempData.TemplateName = dt.Rows(0).Item("TemplateName")
        docTempData.TemplateNote = dt.Rows(0).Item("TemplateNote")

        ' Vendor group and vendor shop are looked up only for a nonzero vendor. A vendor that no
        ' longer exists is reset to 0, so later code sees no vendor rather than a dangling ID.
        docTempData.VendorID = dt.Rows(0).Item("VendorID")
        If docTempData.VendorID <> 0 Then
            Dim dtVendor As DataTable = InventorySQL.GetVendorDetail(clsVariable.DocDBUtil, clsVariable.DocConn, docTempData.VendorID, clsVariable.DocLangID)
            If dtVendor.Rows.Count = 0 Then
                docTempData.VendorID = 0
            Else
                docTempData.VendorGroupID = dtVendor.Rows(0).Item("VendorGroupID")
                docTempData.VendorShopID = dtVendor.Rows(0).Item("ShopID")
            End If
        End If

        ' Each nullable date column becomes Nothing when it is null. The staff ID columns beside
        ' them are copied without a null check.
        If Not IsDBNull(dt.Rows(0).Item("FromDate")) Then
            docTempData.FromDate = dt.Rows(0).Item("FromDate")
        Else
            docTempData.FromDate = Nothing
        End If
        If Not IsDBNull(dt.Rows(0).Item("ToDate")) Then
            docTempData.ToDate = dt.Rows(0).Item("ToDate")
        Else
            docTempData.ToDate = Nothing
        End If
        docTempData.DefaultTaxType = dt.Rows(0).Item("DefaultTaxType")
        If Not IsDBNull(dt.Rows(0).Item("InsertDate")) Then
            docTempData.InsertDate = dt.Rows(0).Item("InsertDate")
        Else
            docTempData.InsertDate = Nothing
        End If
        docTempData.InsertStaffID = dt.Rows(0).Item("InsertStaffID")

        If Not IsDBNull(dt.Rows(0).Item("UpdateDate")) Then
            docTempData.UpdateDate = dt.Rows(0).Item("UpdateDate")
        Else
            docTempData.UpdateDate = Nothing
        End If
        docTempData.UpdateStaffID = dt.Rows(0).Item("UpdateStaffID")

        ' The DeleteDate/DeleteStaffID columns map onto the object's Cancel fields. These are the
        ' fields that CancelTemplate and ChangeCancelTemplateToEditStatus maintain.
        If Not IsDBNull(dt.Rows(0).Item("DeleteDate")) Then
            docTempData.CancelDate = dt.Rows(0).Item("DeleteDate")
        Else
            docTempData.CancelDate = Nothing
        End If
        docTempData.CancelStaffID = dt.Rows(0).Item("DeleteStaffID")

        ' The lock-edit flags are read from the same template DataTable.
        ' UpdateTemplateLockProperty changes them later.
        docTempData.TemplateLockProperty = DocumentLockEditProperty_Data.NewLockEditPropertyFromDataTable(dt)


        ' A detail refresh that fails makes the whole load fail, before the old template is
        ' released and before the IDs are set.
        If listDocDetail = True Then
            If RefreshTemplateDocumentDetail(clsVariable, tempID, tempShopID _
                                        , docTempData, resultText) = False Then
                Return False
            End If
        Else
            docTempData.SetMaxDocDetailID()
        End If

        ' A caller that has no previous template passes -1 for both values, as the create
        ' functions do, and this skips the release.
        If (oldTempID > 0 And oldTempShopID > 0) Then
            ReleaseTemplateCurrentAccessStaff(clsVariable, oldTempID, oldTempShopID)
        End If
        ' The keys and a False ChangeUpdateDate are set only on success, so a loaded template
        ' starts with no pending detail changes.
        docTempData.TemplateID = tempID
        docTempData.TemplateShopID = tempShopID
        docTempData.ChangeUpdateDate = False
        resultText = ""
        Return True
    End Function
    ''' <summary>
    ''' Reloads TemplateDetailList from the database and returns True on every path shown, so
    ''' database errors surface as exceptions. Deleted materials are purged from the stored detail
    ''' first, so they never reach the list. The per-line total and discount are computed here,
    ''' because the stored row does not hold them in that form.
    ''' </summary>
    Friend Function RefreshTemplateDocumentDetail(ByVal clsVariable As ClassGlobalVariable _
                                             , ByVal tempID As Integer, ByVal tempShopID As Integer _
                                             , ByRef docTempData As DocumentTemplate_Data _
                                             , ByRef resultText As String) As Boolean
        TemplateSQL.RemoveDeletedMaterialInTemplateDocDetail(clsVariable.DocDBUtil, clsVariable.DocConn, tempID, tempShopID)
        Dim dt As DataTable = TemplateSQL.GetTemplateDocDetail(clsVariable.DocDBUtil, clsVariable.DocConn, tempID, tempShopID)
        ' Adds the extra columns that the loop below reads, so it must run before any row is read.
        SetAdditionalColumnInDocDetailDataTable(clsVariable, True, dt)

        ' Clearing first makes this a full replacement. Each row is added with index -1, as a new
        ' entry.
        docTempData.TemplateDetailList.Clear()
        For i As Integer = 0 To dt.Rows.Count - 1
            ' The line total is amount × price, and the discount is that total × percent / 100
            ' plus the fixed amount. For example, 4 × 25 = 100, then 10% with 5 off gives 100 × 10
            ' / 100 + 5 = 15.
            Dim tempTotalPricePerUnit As Decimal = (dt.Rows(i).Item("ProductAmount") * dt.Rows(i).Item("ProductPricePerUnit"))
            Dim tempProductDiscountPerUnit As Decimal = (tempTotalPricePerUnit * dt.Rows(i).Item("ProductDiscount") / 100) + dt.Rows(i).Item("ProductDiscountAmount")
            DocumentDetail_Data.AddOrUpdateDocDetailData(docTempData.TemplateDetailList _
                                    , -1, dt.Rows(i).Item("TemplateID"), dt.Rows(i).Item("TemplateShopID") _
                                    , dt.Rows(i).Item("TemplateDetailID"), dt.Rows(i).Item("TemplateDetailOrdering") _
                                    , dt.Rows(i).Item("ProductID"), dt.Rows(i).Item("MaterialCode") _
                                    , dt.Rows(i).Item("MaterialName"), dt.Rows(i).Item("ProductTaxType") _
                                    , dt.Rows(i).Item("UnitName"), dt.Rows(i).Item("UnitID") _
                                    , dt.Rows(i).Item("UnitSmallID"), dt.Rows(i).Item("ProductAmount") _
                                    , dt.Rows(i).Item("PricePerUnitBeforeMark"), dt.Rows(i).Item("MarkUp") _
                                    , dt.Rows(i).Item("ProductPricePerUnit"), tempTotalPricePerUnit _
                                    , tempProductDiscountPerUnit, dt.Rows(i).Item("ProductDiscount") _
                                    , dt.Rows(i).Item("ProductDiscountAmount"), dt.Rows(i).Item("ProductTax") _
                                    , dt.Rows(i).Item("ProductNetPrice") _
                                    , dt.Rows(i).Item("UnitSmallAmount") _
                                    , 0, 0, 0, 0, 0 _
                                    , 0, 0, 0, 0, 0 _
                                    , Nothing, dt.Rows(i).Item("SupplierMaterialCode") _
                                    , dt.Rows(i).Item("DeliveryCost"), dt.Rows(i).Item("DeliveryCost2") _
                                    , dt.Rows(i).Item("ExtraValue1"), dt.Rows(i).Item("ExtraValue2") _
                                    , dt.Rows(i).Item("ExtraValue3"), dt.Rows(i).Item("ExtraValue4") _
                                    , dt.Rows(i).Item("ExtraValue5"), dt.Rows(i).Item("ExtraText1") _
                                    , dt.Rows(i).Item("ExtraText2"), dt.Rows(i).Item("ExtraText3") _
                                    , dt.Rows(i).Item("ExtraText4"), dt.Rows(i).Item("ExtraText5") _
                                    , 0, 0)
        Next

        ' Summary totals are recomputed with the configured rounding type after the list is
        ' rebuilt, and the max detail ID is reset so the next new line gets a fresh ID.
        docTempData.CalculateSummaryDocDetailPrice(clsVariable.DocDetailTotalPriceRoundType)

        docTempData.SetMaxDocDetailID()
        resultText = ""
        Return True
    End Function

    ''' <summary>
    ''' Adds a material line, or merges it into an existing line that has the same material and
    ''' unit. It reports through returnUpdateIndex which list entry changed and through isAddNewData
    ''' whether that entry is new. The database write and the list update are done by
    ''' AddOrUpdateTemplateDocDetail.
    ''' </summary>
    Friend Function AddMaterialInTemplateDocDetail(ByVal clsVariable As ClassGlobalVariable _
                                     , ByRef docTempData As DocumentTemplate_Data _
                                     , ByVal materialID As Integer, ByVal addAmount As Decimal _
                                     , ByVal materialUnitLargeID As Integer _
                                     , ByVal pricePerUnitBeforeMark As Decimal, ByVal markUp As Decimal _
                                     , ByVal pricePerUnit As Decimal _
                                     , ByVal discountAmount As Decimal, ByVal discountPercent As Decimal _
                                     , ByVal materialVATType As Integer _
                                     , ByVal supplierMaterialCode As String, ByVal deliveryCost As Decimal, ByVal deliveryCost2 As Decimal _
                                     , ByVal extraValue1 As Decimal, ByVal extraValue2 As Decimal, ByVal extraValue3 As Decimal, ByVal extraValue4 As Decimal, ByVal extraValue5 As Decimal _
                                     , ByVal extraText1 As String, ByVal extraText2 As String, ByVal extraText3 As String, ByVal extraText4 As String, ByVal extraText5 As String _
                                     , ByRef returnUpdateIndex As Integer, ByRef isAddNewData As Boolean _
                                     , ByRef resultText As String) As Boolean
        returnUpdateIndex = -1
        'CHK if have same material and same unit then combine amount togather
        Dim docDetailOrdering As Integer = -1
        ' Only the first line whose MaterialID and UnitID both match is merged. The same material
        ' in a different unit becomes a separate line.
        For i As Integer = 0 To docTempData.TemplateDetailList.Count - 1
            Dim data As DocumentDetail_Data = docTempData.TemplateDetailList(i)
            If data.MaterialID = materialID And data.UnitID = materialUnitLargeID Then
                returnUpdateIndex = i
                docDetailOrdering = data.DocDetailOrdering

                ' When the prices differ, the merged price is the amount-weighted average.
                ' Existing 2 at 10 plus added 3 at 20 gives (3×20 + 2×10) / 5 = 16. A combined
                ' amount of zero keeps the incoming price, to avoid division by zero.
                If pricePerUnit <> data.PricePerUnit Then
                    Dim tempPrice As Decimal = (addAmount * pricePerUnit) + (data.Amount * data.PricePerUnit)
                    If (addAmount + data.Amount) <> 0 Then pricePerUnit = (tempPrice / (addAmount + data.Amount))
                    ' When the prices differ and either side has a discount, the new portion's
                    ' discount is computed at the averaged price and capped at that portion's
                    ' total. The existing line's MaterialDiscount is then added, and the sum is
                    ' passed on as a fixed amount with the percent set to 0. At 16 × 3 = 48 with
                    ' 10% new and 5 already on the line, the result is 4.8 + 5 = 9.8.
                    If (discountPercent <> 0) Or (discountAmount <> 0) Or (data.DiscountAmount <> 0) Or (data.DiscountPercent <> 0) Then
                        Dim totalPrice As Decimal = (pricePerUnit * addAmount)
                        Dim discAmount As Decimal = (totalPrice * discountPercent / 100) + discountAmount
                        If discAmount > totalPrice Then discAmount = totalPrice

                        discAmount = discAmount + data.MaterialDiscount

                        discountAmount = discAmount
                        discountPercent = 0
                    End If
                End If

                ' The amount becomes the combined quantity and the VAT type is kept from the
                ' existing line. When the prices are equal, the incoming discount values pass
                ' through unchanged.
                addAmount = addAmount + data.Amount
                materialVATType = data.MaterialVATType
                Exit For
            End If
        Next

        ' docDetailOrdering stays -1 for a new line, which tells AddOrUpdateTemplateDocDetail to
        ' assign the next ordering.
        If AddOrUpdateTemplateDocDetail(clsVariable, docTempData, returnUpdateIndex, materialID _
                                    , addAmount, materialUnitLargeID _
                                    , pricePerUnitBeforeMark, markUp, pricePerUnit _
                                    , discountAmount, discountPercent, materialVATType, docDetailOrdering _
                                    , supplierMaterialCode, deliveryCost, deliveryCost2 _
                                    , extraValue1, extraValue2, extraValue3, extraValue4, extraValue5 _
                                    , extraText1, extraText2, extraText3, extraText4, extraText5 _
                                    , resultText) = False Then Return False

        ' A new line's index is reported as the list's last position after the add.
        If returnUpdateIndex = -1 Then
            returnUpdateIndex = docTempData.TemplateDetailList.Count - 1
            isAddNewData = True
        Else
            isAddNewData = False
        End If

        resultText = ""
        Return True
    End Function

    ''' <summary>
    ''' Writes one template detail line to the database and then mirrors it into TemplateDetailList.
    ''' indexInList -1 means insert, and any other value updates that list entry in place. Unit data
    ''' and the material code and name come from the material and unit-ratio lookup, and the price
    ''' fields come from CalculateDocDetailAllPrice. The list changes only after the transaction
    ''' commits.
    ''' </summary>
    Friend Function AddOrUpdateTemplateDocDetail(ByVal clsVariable As ClassGlobalVariable _
                                             , ByRef docTempData As DocumentTemplate_Data _
                                             , ByVal indexInList As Integer _
                                             , ByVal materialID As Integer, ByVal addAmount As Decimal _
                                             , ByVal materialUnitLargeID As Integer _
                                             , ByVal pricePerUnitBeforeMark As Decimal, ByVal markUp As Decimal _
                                             , ByVal pricePerUnit As Decimal _
                                             , ByVal discountAmount As Decimal, ByVal discountPercent As Decimal _
                                             , ByVal materialVATType As Integer, ByVal templateDetailOrdering As Integer _
                                             , ByVal supplierMaterialCode As String, ByVal deliveryCost As Decimal, ByVal deliveryCost2 As Decimal _
                                             , ByVal extraValue1 As Decimal, ByVal extraValue2 As Decimal, ByVal extraValue3 As Decimal, ByVal extraValue4 As Decimal, ByVal extraValue5 As Decimal _
                                             , ByVal extraText1 As String, ByVal extraText2 As String, ByVal extraText3 As String, ByVal extraText4 As String, ByVal extraText5 As String _
                                             , ByRef resultText As String) As Boolean

        Dim dt As DataTable = MaterialSQL.GetMaterialDetailAndUnitRatio(clsVariable.DocDBUtil, clsVariable.DocConn _
                                                            , materialID, materialUnitLargeID, False)
        ' A material/unit pair with no lookup row fails with a fixed message before any write.
        If dt.Rows.Count = 0 Then
            resultText = "ไม่พบวัตถุดิบที่เลือก"
            Return False
        End If

        Dim totalPricePerUnit As Decimal
        Dim productDiscountPerUnit As Decimal
        Dim productVatPerUnit As Decimal
        Dim productNetPrice As Decimal
        ' The four totals declared above are passed here and then stored both in the database row
        ' and in the list entry.
        CalculateDocDetailAllPrice(clsVariable, docTempData.DocumentForm _
                                   , addAmount, pricePerUnit _
                                   , discountPercent, discountAmount _
                                   , materialVATType _
                                   , totalPricePerUnit, productDiscountPerUnit _
                                   , productVatPerUnit, productNetPrice)

        Dim unitID As Integer = dt.Rows(0).Item("SelectUnitID")
        Dim unitName As String = dt.Rows(0).Item("UnitLargeName")
        Dim unitSmallID As Integer = dt.Rows(0).Item("UnitSmallID")
        ' The small-unit amount is amount × UnitSmallRatio / UnitLargeRatio, rounded to four
        ' decimals by Format and then converted back to Decimal. For example, 3 × 12 / 1 gives
        ' 36.0000.
        Dim unitSmallAmount As Decimal = Format(((addAmount * dt.Rows(0).Item("UnitSmallRatio")) / dt.Rows(0).Item("UnitLargeRatio")), "0.0000")

        Dim docDetailID As Integer
        ' A new line takes the next ID from GetMaxDocDetailID, and an updated line keeps its
        ' existing DocDetailID so the database update finds the same row.
        If indexInList = -1 Then
            docDetailID = docTempData.GetMaxDocDetailID()
        Else
            Dim data As DocumentDetail_Data = docTempData.TemplateDetailList(indexInList)
            docDetailID = data.DocDetailID
        End If
        If templateDetailOrdering = -1 Then
            templateDetailOrdering = docTempData.GetMaxTemplateOrdering()
        End If

        ' strErr goes to the insert call and is prefixed to the exception text when the insert or
        ' update throws.
        Dim strErr As String = ""
        Dim dbTrans As MySql.Data.MySqlClient.MySqlTransaction
        dbTrans = clsVariable.DocConn.BeginTransaction(IsolationLevel.Serializable)
        Try
            If indexInList = -1 Then
                TemplateSQL.InsertTemplateDetail(clsVariable.DocDBUtil, clsVariable.DocConn, dbTrans _
                                   , clsVariable.dtTemplateDetailField, docTempData.TemplateID, docTempData.TemplateShopID _
                                   , docDetailID, templateDetailOrdering, materialID, addAmount _
                                   , discountPercent, discountAmount, pricePerUnit _
                                   , markUp, pricePerUnitBeforeMark, productVatPerUnit _
                                   , materialVATType, unitSmallID, unitID, unitName, unitSmallAmount, productNetPrice _
                                   , supplierMaterialCode, deliveryCost, deliveryCost2, extraValue1, extraValue2, extraValue3, extraValue4, extraValue5, extraText1, extraText2, extraText3, extraText4, extraText5, strErr)
            Else
                TemplateSQL.UpdateTemplateDetail(clsVariable.DocDBUtil, clsVariable.DocConn, dbTrans _
                                   , clsVariable.dtTemplateDetailField, docTempData.TemplateID, docTempData.TemplateShopID _
                                   , docDetailID, templateDetailOrdering, materialID, addAmount _
                                   , discountPercent, discountAmount, pricePerUnit _
                                   , markUp, pricePerUnitBeforeMark, productVatPerUnit _
                                   , materialVATType, unitSmallID, unitID, unitName, unitSmallAmount, productNetPrice _
                                   , supplierMaterialCode, deliveryCost, deliveryCost2, extraValue1, extraValue2, extraValue3, extraValue4, extraValue5, extraText1, extraText2, extraText3, extraText4, extraText5)
            End If
            dbTrans.Commit()
        Catch ex As Exception
            resultText = strErr & " : " & ex.ToString
            dbTrans.Rollback()
            Return False
        End Try

        ' Flags that the detail list changed since the last load or header save.
        docTempData.ChangeUpdateDate = True

        DocumentDetail_Data.AddOrUpdateDocDetailData(docTempData.TemplateDetailList, indexInList, docTempData.TemplateID, docTempData.TemplateShopID _
                                 , docDetailID, templateDetailOrdering, materialID _
                                 , dt.Rows(0).Item("MaterialCode"), dt.Rows(0).Item("MaterialName") _
                                 , materialVATType, unitName, unitID _
                                 , unitSmallID, addAmount _
                                 , pricePerUnitBeforeMark, markUp, pricePerUnit _
                                 , totalPricePerUnit, productDiscountPerUnit _
                                 , discountPercent, discountAmount _
                                 , productVatPerUnit, productNetPrice, unitSmallAmount _
                                 , 0, 0, 0, 0, 0 _
                                 , 0, 0, 0, 0, 0 _
    , Nothing, supplierMaterialCode, deliveryCost, deliveryCost2 _
                                 , extraValue1, extraValue2, extraValue3, extraValue4, extraValue5 _
                                 , extraText1, extraText2, extraText3, extraText4, extraText5 _
                                 , 0, 0)

        ' Totals are recomputed after every add or update, so the summary matches the list.
        docTempData.CalculateSummaryDocDetailPrice(clsVariable.DocDetailTotalPriceRoundType)

        resultText = ""
        Return True
    End Function

    ''' <summary>
    ''' Deletes the template detail lines whose DocDetailIDs are given, first in the database and
    ''' then in TemplateDetailList. An empty array returns True without touching either.
    ''' </summary>
    Friend Function DeleteTemplateDocDetail(ByVal clsVariable As ClassGlobalVariable _
                                            , ByVal deleteTempDetailID() As Integer _
                                            , ByRef docTempData As DocumentTemplate_Data _
                                            , ByRef resultText As String) As Boolean
        If deleteTempDetailID.Length = 0 Then
            resultText = ""
            Return True
        End If

        Dim docDetailMatIDList As String = ""
        ' Builds an ID list such as "5, 8, 12": each ID is followed by ", " and the final two
        ' characters are then cut off.
        For i As Integer = 0 To deleteTempDetailID.Length - 1
            docDetailMatIDList &= deleteTempDetailID(i) & ", "
        Next
        If docDetailMatIDList <> "" Then
            docDetailMatIDList = Mid(docDetailMatIDList, 1, Len(docDetailMatIDList) - 2)
        Else
            docDetailMatIDList = "-1"
        End If

        Dim dbTrans As MySql.Data.MySqlClient.MySqlTransaction
        dbTrans = clsVariable.DocConn.BeginTransaction(IsolationLevel.Serializable)
        Try
            TemplateSQL.DeleteTemplateDetail(clsVariable.DocDBUtil, clsVariable.DocConn, dbTrans, docTempData.TemplateID, docTempData.TemplateShopID, docDetailMatIDList)
            dbTrans.Commit()
        Catch ex As Exception
            resultText = ex.ToString
            dbTrans.Rollback()
            Return False
        End Try

        ' Each ID removes at most its first matching entry. The inner loop exits right after
        ' RemoveAt, so the shifted indexes are never read, and IDs with no match in the list are
        ' skipped.
        For i As Integer = 0 To deleteTempDetailID.Length - 1
            For j As Integer = 0 To docTempData.TemplateDetailList.Count - 1
                Dim data As DocumentDetail_Data = docTempData.TemplateDetailList(j)
                If data.DocDetailID = deleteTempDetailID(i) Then
                    docTempData.TemplateDetailList.RemoveAt(j)
                    Exit For
                End If
            Next
        Next

        docTempData.ChangeUpdateDate = True
        docTempData.CalculateSummaryDocDetailPrice(clsVariable.DocDetailTotalPriceRoundType)
        resultText = ""
        Return True
    End Function


    ''' <summary>
    ''' Runs the template search and turns each row into a SearchTemplateResult_Data. Null text
    ''' becomes "" and null dates become Date.MinValue, written into the DataTable before the
    ''' constructor reads them. An empty search returns an empty list, not Nothing.
    ''' </summary>
    Friend Function SearchTemplate(ByVal clsVariable As ClassGlobalVariable _
                                            , ByVal searchDocumentType As Integer, ByVal searchFromDate As Date, ByVal searchToDate As Date _
                                            , ByVal searchForInvID As Integer, ByVal templateStatus As Integer) As List(Of SearchTemplateResult_Data)
        Dim resultList As New List(Of SearchTemplateResult_Data)
        Dim dt As DataTable = TemplateSQL.SearchDocumentTemplate(clsVariable.DocDBUtil, clsVariable.DocConn _
                                        , searchDocumentType, searchFromDate, searchToDate, searchForInvID, templateStatus, clsVariable.DocLangID)

        resultList = New List(Of SearchTemplateResult_Data)
        For i As Integer = 0 To dt.Rows.Count - 1
            If IsDBNull(dt.Rows(i).Item("DocumentTypeName")) Then dt.Rows(i).Item("DocumentTypeName") = ""
            If IsDBNull(dt.Rows(i).Item("TemplateCode")) Then dt.Rows(i).Item("TemplateCode") = ""
            If IsDBNull(dt.Rows(i).Item("TemplateName")) Then dt.Rows(i).Item("TemplateName") = ""
            If IsDBNull(dt.Rows(i).Item("TemplateNote")) Then dt.Rows(i).Item("TemplateNote") = ""
            If IsDBNull(dt.Rows(i).Item("FromDate")) Then dt.Rows(i).Item("FromDate") = Date.MinValue
            If IsDBNull(dt.Rows(i).Item("ToDate")) Then dt.Rows(i).Item("ToDate") = Date.MinValue
            resultList.Add(SearchTemplateResult_Data.NewSearchTemplateResult(dt.Rows(i).Item("TemplateID") _
                                                          , dt.Rows(i).Item("TemplateShopID") _
                                                          , dt.Rows(i).Item("TemplateStatus") _
                                                          , dt.Rows(i).Item("DocumentTypeID") _
                                                          , dt.Rows(i).Item("DocumentTypeName") _
                                                          , dt.Rows(i).Item("TemplateCode") _
                                                          , dt.Rows(i).Item("TemplateName") _
                                                          , dt.Rows(i).Item("FromDate") _
                                                          , dt.Rows(i).Item("ToDate") _
                                                          , dt.Rows(i).Item("VendorID") _
                                                          , dt.Rows(i).Item("TemplateNote")))
        Next

        Return resultList
    End Function

    ''' <summary>
    ''' Creates an empty template of the given document type in the default document shop, then
    ''' loads it with its details. The new ID is allocated and inserted inside one Serializable
    ''' transaction, so GetNewTemplateID's max-plus-one value is taken under that transaction.
    ''' </summary>
    Friend Function CreateNewTemplate(ByVal clsVariable As ClassGlobalVariable _
                                 , ByVal documentTypeID As Integer _
                                 , ByRef docTempData As DocumentTemplate_Data _
                                 , ByRef resultText As String) As Boolean
        ' The creation time comes from the database server clock, read before the transaction and
        ' formatted for MySQL.
        Dim createDate As String = pRoMiSeUtil.FormatDateTimeForMySQL(GetServerCurrentDateTime(clsVariable.DocDBUtil, clsVariable.DocConn))
        Dim tempID As Integer
        Dim dbTrans As MySql.Data.MySqlClient.MySqlTransaction
        dbTrans = clsVariable.DocConn.BeginTransaction(IsolationLevel.Serializable)
        Try
            tempID = GetNewTemplateID(clsVariable.DocDBUtil, clsVariable.DocConn, dbTrans, clsVariable.HeadOrBranch, clsVariable.DefaultDocShopID)
            TemplateSQL.CreateNewTemplate(clsVariable.DocDBUtil, clsVariable.DocConn, dbTrans, tempID, clsVariable.DefaultDocShopID _
                            , documentTypeID, createDate, clsVariable.DocCurrentStaffData.iStaffID)
            dbTrans.Commit()
        Catch ex As Exception
            resultText = ex.ToString
            dbTrans.Rollback()
            Return False
        End Try

        ' Passing -1 for the old template skips any release. The result and resultText come from
        ' LoadTemplateAndItDetail.
        Return LoadTemplateAndItDetail(clsVariable, tempID, clsVariable.DefaultDocShopID, -1, -1, True, docTempData, resultText)
    End Function
    ''' <summary>
    ''' Same flow as CreateNewTemplate, but SaveAsNewTemplate receives the base template's keys
    ''' together with the new code, name and note. The new template gets a fresh ID in the default
    ''' document shop.
    ''' </summary>
    Friend Function CreateNewTemplateBaseOnExistTemplate(ByVal clsVariable As ClassGlobalVariable _
                             , ByVal documentTypeID As Integer _
                             , ByVal baseOnTempID As Integer, ByVal baseOnTempShopID As Integer _
                             , ByVal newTempCode As String, ByVal newTempName As String _
                             , ByVal newTempNote As String _
                             , ByRef docTempData As DocumentTemplate_Data _
                             , ByRef resultText As String) As Boolean
        Dim createDate As String = pRoMiSeUtil.FormatDateTimeForMySQL(GetServerCurrentDateTime(clsVariable.DocDBUtil, clsVariable.DocConn))
        Dim tempID As Integer
        Dim dbTrans As MySql.Data.MySqlClient.MySqlTransaction
        dbTrans = clsVariable.DocConn.BeginTransaction(IsolationLevel.Serializable)
        Try
            tempID = GetNewTemplateID(clsVariable.DocDBUtil, clsVariable.DocConn, dbTrans, clsVariable.HeadOrBranch, clsVariable.DefaultDocShopID)
            TemplateSQL.SaveAsNewTemplate(clsVariable.DocDBUtil, clsVariable.DocConn, dbTrans _
                            , clsVariable.dtTemplateDetailField, tempID, clsVariable.DefaultDocShopID _
                            , documentTypeID, newTempCode, newTempName, newTempNote _
                            , baseOnTempID, baseOnTempShopID _
                            , createDate, clsVariable.DocCurrentStaffData.iStaffID)
            dbTrans.Commit()
        Catch ex As Exception
            resultText = ex.ToString
            dbTrans.Rollback()
            Return False
        End Try

        Return LoadTemplateAndItDetail(clsVariable, tempID, clsVariable.DefaultDocShopID, -1, -1, True, docTempData, resultText)
    End Function

    ''' <summary>
    ''' The next TemplateID of templateShopID, numbered as InventoryForInterface numbers document
    ''' IDs: for shop 1 the highest ID plus one; for another shop the head office (headOrBranch 0)
    ''' takes the IDs from 500000 up and a branch (or an unknown installation) those below 500000,
    ''' so templates made at both places for one shop never share an ID. An empty range starts at
    ''' 500000 or 1. Call it inside the Serializable transaction that inserts the template.
    ''' </summary>
    Friend Function GetNewTemplateID(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, ByVal objTrans As MySql.Data.MySqlClient.MySqlTransaction _
                                     , ByVal headOrBranch As Integer, ByVal templateShopID As Integer) As Integer
        Const avgMaxTemplateID As Integer = 500000
        Dim strSQL As String = "Select Max(TemplateID) From DocumentTemplate Where TemplateShopID = @shopID"
        Dim firstTemplateID As Integer = 1
        ' Worked case: shop 3 at the head office with a highest matching ID of 500012 returns
        ' 500013, and a branch of shop 3 with no matching rows returns 1.
        If templateShopID <> 1 Then
            If headOrBranch = 0 Then
                strSQL &= " AND TemplateID >= @avgMaxID"
                firstTemplateID = avgMaxTemplateID
            Else
                strSQL &= " AND TemplateID < @avgMaxID"
            End If
        End If
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand(strSQL, objCnn, objTrans)
            cmd.Parameters.AddWithValue("@shopID", templateShopID)
            cmd.Parameters.AddWithValue("@avgMaxID", avgMaxTemplateID)
            Dim maxTemplateID As Object = cmd.ExecuteScalar()
            ' MAX over no rows returns a single NULL, which ExecuteScalar reports as DBNull, so an
            ' empty range yields the starting ID.
            If IsDBNull(maxTemplateID) Then Return firstTemplateID
            Return CInt(maxTemplateID) + 1
        End Using
    End Function

    ''' <summary>
    ''' Accepts an unchanged code without a query. Otherwise it rejects the code when
    ''' IsTemplateCodeExist finds it, given the current template's keys, and the message comes from
    ''' language text 16 with an English fallback.
    ''' </summary>
    Friend Function CheckValidTemplateDataForSave(ByVal clsVariable As ClassGlobalVariable _
                                                  , ByVal docTempData As DocumentTemplate_Data _
                                                  , ByVal newTemplateCode As String _
                                                  , ByRef resultText As String) As Boolean
        If docTempData.TemplateCode = newTemplateCode Then
            resultText = ""
            Return True
        End If
        If TemplateSQL.IsTemplateCodeExist(clsVariable.DocDBUtil, clsVariable.DocConn, newTemplateCode, docTempData.TemplateID, docTempData.TemplateShopID) = True Then
            resultText = GetLanguageText(clsVariable.dtLangData, clsVariable.DocLangID, 16, "Template code is already exists.")
            Return False
        End If
        resultText = ""
        Return True
    End Function

    ''' <summary>
    ''' Validates the code, then writes the header fields with the server time as the update date.
    ''' Only code, name, note, status 1 and the update fields are copied back into docTempData. The
    ''' vendor, tax type and dates reach only the database.
    ''' </summary>
    Friend Function SaveTemplateDataIntoDB(ByVal clsVariable As ClassGlobalVariable _
                                           , ByRef docTempData As DocumentTemplate_Data _
                                           , ByVal tempCode As String, ByVal tempName As String _
                                           , ByVal tempNote As String, ByVal vendorID As Integer _
                                           , ByVal defaultTaxType As Integer _
                                           , ByVal fromDate As Date, ByVal toDate As Date _
                                           , ByRef resultText As String) As Boolean
        If CheckValidTemplateDataForSave(clsVariable, docTempData, tempCode, resultText) = False Then Return False

        ' The same server time is used for the database text and for the in-memory UpdateDate, so
        ' the two stay equal.
        Dim updateDate As Date = GetServerCurrentDateTime(clsVariable.DocDBUtil, clsVariable.DocConn)
        Dim updateDateText As String = pRoMiSeUtil.FormatDateTimeForMySQL(updateDate)
        Dim dbTrans As MySql.Data.MySqlClient.MySqlTransaction
        dbTrans = clsVariable.DocConn.BeginTransaction(IsolationLevel.Serializable)
        Try
            TemplateSQL.UpdateTemplate(clsVariable.DocDBUtil, clsVariable.DocConn, dbTrans _
                           , docTempData.TemplateID, docTempData.TemplateShopID _
                           , tempCode, tempName, vendorID, defaultTaxType, fromDate, toDate, tempNote, updateDateText, clsVariable.DocCurrentStaffData.iStaffID)
            dbTrans.Commit()
        Catch ex As Exception
            resultText = ex.ToString
            dbTrans.Rollback()
            Return False
        End Try

        docTempData.TemplateCode = tempCode
        docTempData.TemplateName = tempName
        docTempData.TemplateNote = tempNote
        docTempData.TemplateStatus = 1
        ' ChangeUpdateDate is cleared because the header save records the update time.
        docTempData.ChangeUpdateDate = False
        docTempData.UpdateDate = updateDate
        docTempData.UpdateStaffID = clsVariable.DocCurrentStaffData.iStaffID

        resultText = ""
        Return True
    End Function

    ''' <summary>
    ''' Writes the four lock-edit flags in one transaction, and after commit copies them into
    ''' TemplateLockProperty. UpdateStaffID is set in memory but UpdateDate is left as it was.
    ''' </summary>
    Friend Function UpdateTemplateLockProperty(ByVal clsVariable As ClassGlobalVariable _
                                             , ByRef docTempData As DocumentTemplate_Data _
                                             , ByVal lockEditAmount As Integer, ByVal lockEditPrice As Integer _
                                             , ByVal lockEditVATType As Integer, ByVal lockAddNewNewDocDetail As Integer _
                                             , ByRef resultText As String) As Boolean
        Dim dbTrans As MySql.Data.MySqlClient.MySqlTransaction
        dbTrans = clsVariable.DocConn.BeginTransaction(IsolationLevel.Serializable)
        Try
            TemplateSQL.UpdateTemplateLockEditProperty(clsVariable.DocDBUtil, clsVariable.DocConn, dbTrans, clsVariable.dtTemplateField _
                                           , docTempData.TemplateID, docTempData.TemplateShopID, lockEditAmount, lockEditPrice, lockEditVATType, lockAddNewNewDocDetail _
                                           , clsVariable.DocCurrentStaffData.iStaffID)
            dbTrans.Commit()
        Catch ex As Exception
            resultText = ex.ToString
            dbTrans.Rollback()
            Return False
        End Try

        docTempData.TemplateLockProperty.LockEditAmount = lockEditAmount
        docTempData.TemplateLockProperty.LockEditPrice = lockEditPrice
        docTempData.TemplateLockProperty.LockEditVATType = lockEditVATType
        docTempData.TemplateLockProperty.LockAddNewDocDetail = lockAddNewNewDocDetail

        docTempData.ChangeUpdateDate = False
        docTempData.UpdateStaffID = clsVariable.DocCurrentStaffData.iStaffID
        resultText = ""
        Return True
    End Function

    ''' <summary>
    ''' Marks the template cancelled in the database with the server time, then sets status 99 and
    ''' the cancel date in memory. On failure resultText holds only the exception message, not the
    ''' full exception text that most other functions here use.
    ''' </summary>
    Friend Function CancelTemplate(ByVal clsVariable As ClassGlobalVariable _
                                      , ByRef docTempData As DocumentTemplate_Data _
                                      , ByVal cancelStaffID As Integer _
                                      , ByRef resultText As String) As Boolean
        Dim updateDate As Date = GetServerCurrentDateTime(clsVariable.DocDBUtil, clsVariable.DocConn)
        Dim updateDateText As String = pRoMiSeUtil.FormatDateTimeForMySQL(updateDate)
        Dim dbTrans As MySql.Data.MySqlClient.MySqlTransaction
        dbTrans = clsVariable.DocConn.BeginTransaction(IsolationLevel.Serializable)
        Try
            TemplateSQL.CancelTemplate(clsVariable.DocDBUtil, clsVariable.DocConn, dbTrans _
                           , docTempData.TemplateID, docTempData.TemplateShopID, cancelStaffID, updateDateText)
            dbTrans.Commit()
        Catch ex As Exception
            resultText = ex.Message
            dbTrans.Rollback()
            Return False
        End Try

        docTempData.TemplateStatus = 99
        docTempData.CancelDate = updateDate
        docTempData.CancelStaffID = clsVariable.DocCurrentStaffData.iStaffID
        docTempData.ChangeUpdateDate = False
        resultText = ""
        Return True
    End Function
    ''' <summary>
    ''' Reverses a cancel: after the database write, the status returns to 1, the update fields take
    ''' updateStaffID and the server time, and the cancel date and staff are cleared in memory.
    ''' </summary>
    Friend Function ChangeCancelTemplateToEditStatus(ByVal clsVariable As ClassGlobalVariable _
                                                     , ByRef docTempData As DocumentTemplate_Data _
                                                     , ByVal updateStaffID As Integer _
                                                     , ByRef resultText As String) As Boolean
        Dim updateDate As Date = GetServerCurrentDateTime(clsVariable.DocDBUtil, clsVariable.DocConn)
        Dim updateDateText As String = pRoMiSeUtil.FormatDateTimeForMySQL(updateDate)
        Dim dbTrans As MySql.Data.MySqlClient.MySqlTransaction
        dbTrans = clsVariable.DocConn.BeginTransaction(IsolationLevel.Serializable)
        Try
            TemplateSQL.ChangeCancelTemplateToEditStatus(clsVariable.DocDBUtil, clsVariable.DocConn, dbTrans _
                                             , docTempData.TemplateID, docTempData.TemplateShopID, updateStaffID, updateDateText)
            dbTrans.Commit()
        Catch ex As Exception
            resultText = ex.Message
            dbTrans.Rollback()
            Return False
        End Try

        docTempData.TemplateStatus = 1
        docTempData.UpdateStaffID = updateStaffID
        docTempData.UpdateDate = updateDate
        docTempData.CancelDate = Nothing
        docTempData.CancelStaffID = 0
        docTempData.ChangeUpdateDate = False
        resultText = ""
        Return True
    End Function


    ''' <summary>
    ''' Checks that every template line's material still has its stored unit in dtMaterialUnit,
    ''' matching ProductID to MaterialID and UnitID to UnitLargeID. It stops at the first missing
    ''' pair with a message naming the material. An empty template passes.
    ''' </summary>
    Friend Function TestValidMaterialUnitForTemplateData(ByVal clsVariable As ClassGlobalVariable, ByVal dtMaterialFromTemplate As DataTable _
                                    , ByVal dtMaterialUnit As DataTable, ByRef resultText As String) As Boolean
        For rowIdx As Integer = 0 To dtMaterialFromTemplate.Rows.Count - 1
            Dim drUnit As DataRow() = dtMaterialUnit.Select("MaterialID = " & dtMaterialFromTemplate.Rows(rowIdx).Item("ProductID") _
                               & " AND UnitLargeID = " & dtMaterialFromTemplate.Rows(rowIdx).Item("UnitID"))
            If drUnit.Length = 0 Then
                resultText = "Selected unit For this material (" & dtMaterialFromTemplate.Rows(rowIdx).Item("MaterialCode") _
                           & ":" & dtMaterialFromTemplate.Rows(rowIdx).Item("MaterialName") _
                           & ") already changes. Please check in template."
                Return False
            End If
        Next
        resultText = ""
        Return True
    End Function
    ''' <summary>
    ''' Rewrites each template row in place into the quantities, units and prices of a new document
    ''' line. AddDocDetailBaseOnTemplateData reads the rewritten columns right after, so the
    ''' caller's DataTable is changed. The amount comes either from the stored small-unit amount or
    ''' from a refill target, is converted into large units, and is then priced for import, PO and
    ''' return forms.
    ''' </summary>
    Friend Sub PrepareDetailInTempalteDetailForAddDocDetail(ByVal clsVariable As ClassGlobalVariable _
                                                      , ByVal docForm As Document_Data.DocumentFormType, ByVal docTypeID As Integer _
                                                      , ByVal isUseTemplateForRefillMaterialAmount As Boolean _
                                                      , ByVal dtMaterialFromTemplate As DataTable _
                                                      , ByVal dtMaterialUnit As DataTable _
                                                      , ByVal dtMaterialDefaultPrice As DataTable _
                                                      , ByVal dtMaterialCurrentAmount As DataTable _
                                                      , ByVal copyOnlyMaterialData As Boolean _
                                                      , ByVal isFromReferenceDocument As Boolean)

        For rowIdx As Integer = 0 To dtMaterialFromTemplate.Rows.Count - 1
            ' Rows are matched by ProductID and UnitID, so a row with no match keeps its raw
            ' amount and gets an empty unit below.
            Dim drUnit As DataRow() = dtMaterialUnit.Select("MaterialID = " & dtMaterialFromTemplate.Rows(rowIdx).Item("ProductID") _
                                               & " AND UnitLargeID = " & dtMaterialFromTemplate.Rows(rowIdx).Item("UnitID"))

            Dim amt As Decimal
            ' Outside refill mode the starting amount is the stored small-unit amount.
            If isUseTemplateForRefillMaterialAmount = False Then
                amt = dtMaterialFromTemplate.Rows(rowIdx).Item("UnitSmallAmount")
            Else
                ' In refill mode the amount is MaximumForRefillStock minus the current stock,
                ' floored at 0. The stock row is found through the row's MaterialID column, and a
                ' null stock counts as 0. A maximum that cannot be read is taken as 0.
                Dim drCurrentAmount As DataRow() = dtMaterialCurrentAmount.Select("MaterialID = " & dtMaterialFromTemplate.Rows(rowIdx).Item("MaterialID"))
                Try
                    amt = dtMaterialFromTemplate.Rows(rowIdx).Item("MaximumForRefillStock")
                Catch ex As Exception
                    amt = 0.0
                End Try
                If drCurrentAmount.Length <> 0 Then
                    If IsDBNull(drCurrentAmount(0).Item("CurrentAmount")) Then drCurrentAmount(0).Item("CurrentAmount") = 0
                    amt = amt - drCurrentAmount(0).Item("CurrentAmount")
                End If
                If amt < 0 Then amt = 0
            End If

            Dim unitID As Integer
            Dim unitName As String
            Dim unitSmallID As Integer
            Dim totalPrice As Decimal
            Dim unitRatio As Decimal
            ' With no unit match the amount is used as is, with unit IDs 0, an empty name and a
            ' ratio of 1.
            If drUnit.Length = 0 Then
                totalPrice = amt
                unitName = ""
                unitID = 0
                unitSmallID = 0
                unitRatio = 1
            Else
                ' A zero large ratio is changed to 1 in the unit table itself, so the divisions
                ' below cannot divide by it.
                If drUnit(0).Item("UnitLargeRatio") = 0 Then drUnit(0).Item("UnitLargeRatio") = 1

                ' Converts small units into large units. With small ratio 12, large ratio 1 and 30
                ' small units: 30 / 12 = 2.5, rounded up to 3 large units, and the small amount is
                ' recomputed as 3 × 12 / 1 = 36. Reference documents skip the rounding and keep
                ' 2.5 and 30.
                unitRatio = (drUnit(0).Item("UnitSmallRatio") / drUnit(0).Item("UnitLargeRatio"))
                totalPrice = drUnit(0).Item("UnitLargeRatio") * amt
                If drUnit(0).Item("UnitSmallRatio") <> 0 Then
                    If isFromReferenceDocument = False Then
                        totalPrice = Math.Ceiling(totalPrice / drUnit(0).Item("UnitSmallRatio"))
                    Else
                        totalPrice = (totalPrice / drUnit(0).Item("UnitSmallRatio"))
                    End If
                    amt = totalPrice * drUnit(0).Item("UnitSmallRatio")
                    If drUnit(0).Item("UnitLargeRatio") <> 0 Then amt = amt / drUnit(0).Item("UnitLargeRatio")
                End If
                unitID = drUnit(0).Item("UnitLargeID")
                unitSmallID = drUnit(0).Item("UnitSmallID")
                unitName = drUnit(0).Item("UnitLargeName")
            End If

            ' Copying only material data keeps units and prices but zeroes both amounts.
            If copyOnlyMaterialData = True Then
                totalPrice = 0
                amt = 0
            End If

            Dim materialTaxType As Integer
            ' Reference-document rows carry MaterialTaxType, and template rows carry
            ' ProductTaxType.
            If isFromReferenceDocument = True Then
                materialTaxType = dtMaterialFromTemplate(rowIdx).Item("MaterialTaxType")
            Else
                materialTaxType = dtMaterialFromTemplate(rowIdx).Item("ProductTaxType")
            End If

            Dim totalDiscountPricePerUnit As Decimal
            Dim totalTaxPricePerUnit As Decimal
            Dim pricePerUnit As Decimal
            Dim totalPricePerUnit As Decimal
            Dim totalNetPrice As Decimal
            Dim markUp As Decimal
            Dim pricePerUnitBeforeMark As Decimal
            Dim productDiscountPercent As Decimal
            Dim productDiscountAmount As Decimal
            ' Only import, PO and return forms get prices. Every other form gets zero discounts,
            ' mark-up, tax and net price, and pricePerUnit stays 0.
            Select Case docForm
                Case Document_Data.DocumentFormType.ImportForm, Document_Data.DocumentFormType.POForm _
                    , Document_Data.DocumentFormType.ReturnForm
                    pricePerUnit = dtMaterialFromTemplate.Rows(rowIdx).Item("ProductPricePerUnit")
                    ' A zero template price falls back to the material's default price, preferring
                    ' the entry whose SelectUnitLargeID equals the chosen unit. A default of 5 per
                    ' small unit at a ratio of 12 gives 60. Without a unit match the first default
                    ' price is used, and with no defaults the price stays 0.
                    If pricePerUnit = 0 Then
                        Dim drPrice As DataRow() = dtMaterialDefaultPrice.Select("MaterialID = " & dtMaterialFromTemplate.Rows(rowIdx).Item("ProductID"))
                        pricePerUnit = 0.0
                        For pIdx As Integer = 0 To drPrice.Length - 1
                            If unitID = drPrice(pIdx).Item("SelectUnitLargeID") Then
                                pricePerUnit = drPrice(pIdx).Item("DefaultPrice") * unitRatio
                                Exit For
                            End If
                        Next
                        If pricePerUnit = 0 And drPrice.Length <> 0 Then
                            pricePerUnit = drPrice(0).Item("DefaultPrice") * unitRatio
                        End If
                    End If

                    markUp = 0
                    pricePerUnitBeforeMark = pricePerUnit
                    productDiscountPercent = dtMaterialFromTemplate.Rows(rowIdx).Item("ProductDiscount")
                    productDiscountAmount = dtMaterialFromTemplate.Rows(rowIdx).Item("ProductDiscountAmount")
                    ' The large-unit quantity held in totalPrice is the amount passed for pricing,
                    ' and it is what becomes ProductAmount below.
                    CalculateDocDetailAllPrice(clsVariable, docForm, totalPrice _
                                               , pricePerUnit, productDiscountPercent, productDiscountAmount _
                                               , materialTaxType _
                                               , totalPricePerUnit, totalDiscountPricePerUnit _
                                               , totalTaxPricePerUnit, totalNetPrice)

                Case Else
                    productDiscountPercent = 0
                    productDiscountAmount = 0
                    markUp = 0
                    pricePerUnitBeforeMark = 0
                    totalTaxPricePerUnit = 0
                    totalNetPrice = 0
            End Select

            ' The results overwrite the row's own columns, including UnitID, so a second pass over
            ' the same table would start from the converted values.
            dtMaterialFromTemplate.Rows(rowIdx).Item("ProductAmount") = totalPrice
            dtMaterialFromTemplate.Rows(rowIdx).Item("ProductDiscount") = productDiscountPercent
            dtMaterialFromTemplate.Rows(rowIdx).Item("ProductDiscountAmount") = productDiscountAmount
            dtMaterialFromTemplate.Rows(rowIdx).Item("ProductPricePerUnit") = pricePerUnit
            dtMaterialFromTemplate.Rows(rowIdx).Item("MarkUp") = markUp
            dtMaterialFromTemplate.Rows(rowIdx).Item("PricePerUnitBeforeMark") = pricePerUnitBeforeMark
            dtMaterialFromTemplate.Rows(rowIdx).Item("ProductTax") = totalTaxPricePerUnit
            dtMaterialFromTemplate.Rows(rowIdx).Item("ProductNetPrice") = totalNetPrice
            dtMaterialFromTemplate.Rows(rowIdx).Item("UnitSmallAmount") = amt
            dtMaterialFromTemplate.Rows(rowIdx).Item("UnitID") = unitID
            dtMaterialFromTemplate.Rows(rowIdx).Item("UnitName") = unitName
            dtMaterialFromTemplate.Rows(rowIdx).Item("UnitSmallID") = unitSmallID

        Next
    End Sub
    ''' <summary>
    ''' Adds one document detail line per template row to docID/docShopID inside the caller's
    ''' transaction, which it neither commits nor rolls back. Rows are first rewritten by
    ''' PrepareDetailInTempalteDetailForAddDocDetail, then joined into a single multi-row insert.
    ''' Reference documents then get two further InventorySQL update steps that use docRefForm.
    ''' </summary>
    Friend Sub AddDocDetailBaseOnTemplateData(ByVal clsVariable As ClassGlobalVariable _
                                                  , ByVal dbTrans As MySql.Data.MySqlClient.MySqlTransaction _
                                                  , ByVal docID As Integer, ByVal docShopID As Integer _
                                                  , ByVal docForm As Document_Data.DocumentFormType, ByVal docTypeID As Integer _
                                                  , ByVal isUseTemplateForRefillMaterialAmount As Boolean _
                                                  , ByVal dtMaterialFromTemplate As DataTable _
                                                  , ByVal dtMaterialUnit As DataTable _
                                                  , ByVal dtMaterialDefaultPrice As DataTable _
                                                  , ByVal dtMaterialCurrentAmount As DataTable _
                                                  , ByVal copyOnlyMaterialData As Boolean _
                                                  , ByVal isFromReferenceDocument As Boolean _
                                                  , ByVal docRefForm As Document_Data.DocumentFormType)

        PrepareDetailInTempalteDetailForAddDocDetail(clsVariable, docForm, docTypeID _
                                                     , isUseTemplateForRefillMaterialAmount _
                                                     , dtMaterialFromTemplate, dtMaterialUnit, dtMaterialDefaultPrice, dtMaterialCurrentAmount _
                                                     , copyOnlyMaterialData, isFromReferenceDocument)

        Dim strDocDetail As New Text.StringBuilder

        ' Detail ordering restarts at 1 for this document and follows the template rows' order.
        Dim docDetailOrdering As Integer = 1
        For rowIdx As Integer = 0 To dtMaterialFromTemplate.Rows.Count - 1
            Dim materialTaxType As Integer
            If isFromReferenceDocument = True Then
                materialTaxType = dtMaterialFromTemplate(rowIdx).Item("MaterialTaxType")
            Else
                materialTaxType = dtMaterialFromTemplate(rowIdx).Item("ProductTaxType")
            End If

            Dim strData As String = InventorySQL.StringForAddNewDocumentDetail(clsVariable.dtDocDetailField _
                                                    , docID, docShopID, docDetailOrdering _
                                                    , dtMaterialFromTemplate.Rows(rowIdx).Item("ProductID") _
                                                    , dtMaterialFromTemplate.Rows(rowIdx).Item("ProductAmount") _
                                                    , dtMaterialFromTemplate.Rows(rowIdx).Item("ProductDiscount") _
                                                    , dtMaterialFromTemplate.Rows(rowIdx).Item("ProductDiscountAmount") _
                                                    , dtMaterialFromTemplate.Rows(rowIdx).Item("ProductPricePerUnit") _
                                                    , dtMaterialFromTemplate.Rows(rowIdx).Item("MarkUp") _
                                                    , dtMaterialFromTemplate.Rows(rowIdx).Item("PricePerUnitBeforeMark") _
                                                    , dtMaterialFromTemplate.Rows(rowIdx).Item("ProductTax") _
                                                    , materialTaxType _
                                                    , dtMaterialFromTemplate.Rows(rowIdx).Item("UnitSmallID") _
                                                    , dtMaterialFromTemplate.Rows(rowIdx).Item("UnitID") _
                                                    , dtMaterialFromTemplate.Rows(rowIdx).Item("UnitName") _
                                                    , dtMaterialFromTemplate.Rows(rowIdx).Item("UnitSmallAmount") _
                                                    , dtMaterialFromTemplate.Rows(rowIdx).Item("ProductNetPrice") _
                                                    , 0, 0, 0, 0, 0 _
                                                    , dtMaterialFromTemplate.Rows(rowIdx).Item("SupplierMaterialCode") _
                                                    , dtMaterialFromTemplate.Rows(rowIdx).Item("DeliveryCost") _
                                                    , dtMaterialFromTemplate.Rows(rowIdx).Item("DeliveryCost2") _
                                                    , dtMaterialFromTemplate.Rows(rowIdx).Item("ExtraValue1") _
                                                    , dtMaterialFromTemplate.Rows(rowIdx).Item("ExtraValue2") _
                                                    , dtMaterialFromTemplate.Rows(rowIdx).Item("ExtraValue3") _
                                                    , dtMaterialFromTemplate.Rows(rowIdx).Item("ExtraValue4") _
                                                    , dtMaterialFromTemplate.Rows(rowIdx).Item("ExtraValue5") _
                                                    , dtMaterialFromTemplate.Rows(rowIdx).Item("ExtraText1") _
                                                    , dtMaterialFromTemplate.Rows(rowIdx).Item("ExtraText2") _
                                                    , dtMaterialFromTemplate.Rows(rowIdx).Item("ExtraText3") _
                                                    , dtMaterialFromTemplate.Rows(rowIdx).Item("ExtraText4") _
                                                    , dtMaterialFromTemplate.Rows(rowIdx).Item("ExtraText5") _
                                                    , 0, 0)


            strDocDetail.Append(strData & ", ")

            docDetailOrdering += 1
        Next

        ' Each row's string is followed by ", ", and the last two characters are cut before the
        ' single insert. An empty template makes no insert call.
        Dim strErr As String = strDocDetail.ToString
        If strErr <> "" Then
            strErr = Mid(strErr, 1, Len(strErr) - 2)
            InventorySQL.InsertGroupOfDocumentDetail(clsVariable.DocDBUtil, clsVariable.DocConn, dbTrans, clsVariable.dtDocDetailField, strErr, True)
        End If

        If isFromReferenceDocument = True Then
            InventorySQL.UpdateCompareSmallAmountInDocDetailWhenApproveDocument(clsVariable.DocDBUtil, clsVariable.DocConn, dbTrans _
                                                 , docID, docShopID, True, docRefForm)
            InventorySQL.UpdateDefaultInCompareInDocDetail(clsVariable.DocDBUtil, clsVariable.DocConn, dbTrans _
                                                 , docID, docShopID, -1, 1, True)
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Replaces the set of shop links of a template with the IDs in a comma-separated string.
    ''' Non-numeric parts are skipped and duplicates are kept once, in first-seen order, so
    ''' "3,5,x,3" becomes {3, 5}. An input with no numbers still runs the delete-and-insert with an
    ''' empty array.
    ''' </summary>
    Public Function UpdateTemplateShopLink(ByVal clsVariable As ClassGlobalVariable, ByVal templateID As Integer, ByVal templateShopID As Integer _
                                     , ByVal groupOfInvID As String _
                                     , ByRef resultText As String) As Boolean
        Dim strAry() As String = Split(groupOfInvID, ",")
        Dim tempIDList() As Integer = New Integer() {}
        For i As Integer = 0 To strAry.Length - 1
            If IsNumeric(strAry(i)) = True Then
                Dim invID As Integer = strAry(i)
                Dim chkFound As Boolean = False
                For j As Integer = 0 To tempIDList.Length - 1
                    If invID = tempIDList(j) Then
                        chkFound = True
                        Exit For
                    End If
                Next
                If chkFound = False Then
                    ' ReDim Preserve grows the array by one element each time a new ID is kept,
                    ' and the ID goes into the new last slot.
                    ReDim Preserve tempIDList(tempIDList.Length)
                    tempIDList(tempIDList.Length - 1) = invID
                End If
            End If
        Next

        Dim dbTrans As MySql.Data.MySqlClient.MySqlTransaction
        dbTrans = clsVariable.DocConn.BeginTransaction(IsolationLevel.Serializable)
        Try
            ' Deleting the old links and inserting the new ones happen in one transaction, so a
            ' failure rolls back to the previous links.
            TemplateSQL.DeleteAndInsertTemplateShopLink(clsVariable.DocDBUtil, clsVariable.DocConn, dbTrans _
                                            , templateID, templateShopID, tempIDList)
            dbTrans.Commit()
        Catch ex As Exception
            dbTrans.Rollback()
            resultText = ex.ToString
            Return False
        End Try
        resultText = ""
        Return True
    End Function
End Module
