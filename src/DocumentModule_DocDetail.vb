Imports MySql.Data.MySqlClient

''' <summary>
''' Lines of a stock document (Document_Data.DocDetailList): the same jobs TemplateModule does for
''' template lines, written to DocDetailTemp while the document is still new (thisDocumentInTemp)
''' and to DocDetail afterwards. Every write runs in its own serializable transaction on
''' clsVariable.DocConn, and docData changes only after the commit.
''' </summary>
Partial Module DocumentModule

#Region "Doc Detail"

    ''' <summary>
    ''' Adds an amount of a material in one unit to the document. A line with the same material and
    ''' unit takes the amount (first such line only); otherwise a new line is added. returnIndexInList
    ''' gives the line in DocDetailList and isAddNewData tells whether it is new.
    ''' A deliveryCost of -1 (the short facade forms) means none was given: the merged line keeps its
    ''' own delivery cost, and a new line gets 0.
    ''' </summary>
    Friend Function AddMaterialInDocDetail(ByVal clsVariable As ClassGlobalVariable _
                                     , ByRef docData As Document_Data _
                                     , ByVal materialID As Integer, ByVal addAmount As Decimal _
                                     , ByVal materialUnitLargeID As Integer _
                                     , ByVal pricePerUnitBeforeMark As Decimal, ByVal markUp As Decimal _
                                     , ByVal pricePerUnit As Decimal _
                                     , ByVal discountAmount As Decimal, ByVal discountPercent As Decimal _
                                     , ByVal materialVATType As Integer _
                                     , ByVal supplierMaterialCode As String, ByVal deliveryCost As Decimal, ByVal deliveryCost2 As Decimal _
                                     , ByVal extraValue1 As Decimal, ByVal extraValue2 As Decimal, ByVal extraValue3 As Decimal, ByVal extraValue4 As Decimal, ByVal extraValue5 As Decimal _
                                     , ByVal extraText1 As String, ByVal extraText2 As String, ByVal extraText3 As String, ByVal extraText4 As String, ByVal extraText5 As String _
                                     , ByRef returnIndexInList As Integer, ByRef isAddNewData As Boolean _
                                     , ByRef resultText As String) As Boolean
        Dim updateIndex As Integer = -1
        For i As Integer = 0 To docData.DocDetailList.Count - 1
            Dim data As DocumentDetail_Data = docData.DocDetailList(i)
            If data.MaterialID = materialID And data.UnitID = materialUnitLargeID Then
                updateIndex = i

                ' Same merge as AddMaterialInTemplateDocDetail: a different price gives the
                ' amount-weighted average price, and any discount on either side becomes one flat
                ' amount (percent 0) made of the added part's discount, capped at its total, plus the
                ' line's MaterialDiscount. 4 at 10 plus 6 at 15 gives 13.
                If pricePerUnit <> data.PricePerUnit Then
                    Dim tempPrice As Decimal = (addAmount * pricePerUnit) + (data.Amount * data.PricePerUnit)
                    If (addAmount + data.Amount) <> 0 Then pricePerUnit = (tempPrice / (addAmount + data.Amount))
                    If (discountPercent <> 0) Or (discountAmount <> 0) Or (data.DiscountAmount <> 0) Or (data.DiscountPercent <> 0) Then
                        Dim totalPrice As Decimal = (pricePerUnit * addAmount)
                        Dim discAmount As Decimal = (totalPrice * discountPercent / 100) + discountAmount
                        If discAmount > totalPrice Then discAmount = totalPrice

                        discountAmount = discAmount + data.MaterialDiscount
                        discountPercent = 0
                    End If
                End If

                ' The merged line keeps its VAT type whatever materialVATType was passed in.
                addAmount = addAmount + data.Amount
                materialVATType = data.MaterialVATType
                If deliveryCost = -1 Then deliveryCost = data.DeliveryCost
                Exit For
            End If
        Next
        If deliveryCost = -1 Then deliveryCost = 0

        If AddOrUpdateDocDetail(clsVariable, docData, updateIndex, materialID, addAmount, materialUnitLargeID _
                                , pricePerUnitBeforeMark, markUp, pricePerUnit, discountAmount, discountPercent, materialVATType _
                                , supplierMaterialCode, deliveryCost, deliveryCost2 _
                                , extraValue1, extraValue2, extraValue3, extraValue4, extraValue5 _
                                , extraText1, extraText2, extraText3, extraText4, extraText5, resultText) = False Then
            Return False
        End If

        ' A new line is the last entry of DocDetailList.
        If updateIndex = -1 Then
            returnIndexInList = docData.DocDetailList.Count - 1
            isAddNewData = True
        Else
            returnIndexInList = updateIndex
            isAddNewData = False
        End If
        resultText = ""
        Return True
    End Function

    ''' <summary>
    ''' Short form: no supplier code, delivery costs or extra values. On an update the line keeps
    ''' none of its old ones either; they are written as empty and 0.
    ''' </summary>
    Friend Function AddOrUpdateDocDetail(ByVal clsVariable As ClassGlobalVariable _
                                         , ByRef docData As Document_Data, ByVal indexInList As Integer _
                                         , ByVal materialID As Integer, ByVal addAmount As Decimal _
                                         , ByVal materialUnitLargeID As Integer _
                                         , ByVal pricePerUnitBeforeMark As Decimal, ByVal markUp As Decimal _
                                         , ByVal pricePerUnit As Decimal _
                                         , ByVal discountAmount As Decimal, ByVal discountPercent As Decimal _
                                         , ByVal materialVATType As Integer _
                                         , ByRef resultText As String) As Boolean
        Return AddOrUpdateDocDetail(clsVariable, docData, indexInList, materialID, addAmount, materialUnitLargeID _
                                    , pricePerUnitBeforeMark, markUp, pricePerUnit, discountAmount, discountPercent, materialVATType _
                                    , "", 0, 0, 0, 0, 0, 0, 0, "", "", "", "", "", resultText)
    End Function

    ''' <summary>
    ''' indexInList -1 inserts a new line with the next DocDetailID; any other value rewrites that
    ''' line of DocDetailList (same DocDetailID) in the database and in memory. The line's compare
    ''' amounts, adjust link, last-order figures and reference prices are kept on an update.
    ''' Prices come from CalculateDocDetailAllPrice, and the document totals are summed again.
    ''' </summary>
    Friend Function AddOrUpdateDocDetail(ByVal clsVariable As ClassGlobalVariable _
                                         , ByRef docData As Document_Data, ByVal indexInList As Integer _
                                         , ByVal materialID As Integer, ByVal addAmount As Decimal _
                                         , ByVal materialUnitLargeID As Integer _
                                         , ByVal pricePerUnitBeforeMark As Decimal, ByVal markUp As Decimal _
                                         , ByVal pricePerUnit As Decimal _
                                         , ByVal discountAmount As Decimal, ByVal discountPercent As Decimal _
                                         , ByVal materialVATType As Integer _
                                         , ByVal supplierMaterialCode As String, ByVal deliveryCost As Decimal, ByVal deliveryCost2 As Decimal _
                                         , ByVal extraValue1 As Decimal, ByVal extraValue2 As Decimal, ByVal extraValue3 As Decimal, ByVal extraValue4 As Decimal, ByVal extraValue5 As Decimal _
                                         , ByVal extraText1 As String, ByVal extraText2 As String, ByVal extraText3 As String, ByVal extraText4 As String, ByVal extraText5 As String _
                                         , ByRef resultText As String) As Boolean
        Dim dt As DataTable = MaterialSQL.GetMaterialDetailAndUnitRatio(clsVariable.DocDBUtil, clsVariable.DocConn, materialID, materialUnitLargeID, False)
        ' An unknown material or unit fails before anything is written.
        If dt.Rows.Count = 0 Then
            resultText = "ไม่พบวัตถุดิบที่เลือก"
            Return False
        End If

        Dim totalPriceBeforeDiscount, materialDiscount, materialVAT, materialNetPrice As Decimal
        CalculateDocDetailAllPrice(clsVariable, docData.DocumentForm, addAmount, pricePerUnit, discountPercent, discountAmount, materialVATType _
                                   , totalPriceBeforeDiscount, materialDiscount, materialVAT, materialNetPrice)

        Dim unitID As Integer = dt.Rows(0).Item("SelectUnitID")
        Dim unitName As String = dt.Rows(0).Item("UnitLargeName")
        Dim unitSmallID As Integer = dt.Rows(0).Item("UnitSmallID")
        ' Amount in the small unit, to four decimals: 2 × 12 / 1 gives 24.
        Dim unitSmallAmount As Decimal = Math.Round(CDec((addAmount * dt.Rows(0).Item("UnitSmallRatio")) / dt.Rows(0).Item("UnitLargeRatio")), 4, MidpointRounding.AwayFromZero)

        ' Values of the line that this call does not set; an update keeps them.
        Dim oldData As DocumentDetail_Data
        Dim docDetailID As Integer
        If indexInList = -1 Then
            oldData = New DocumentDetail_Data
            docDetailID = docData.GetMaxDocDetailID()
        Else
            oldData = docData.DocDetailList(indexInList)
            docDetailID = oldData.DocDetailID
        End If

        Dim dbTrans As MySqlTransaction = clsVariable.DocConn.BeginTransaction(IsolationLevel.Serializable)
        Try
            If indexInList = -1 Then
                InventorySQL.InsertDocumentDetail(clsVariable.DocDBUtil, clsVariable.DocConn, dbTrans, clsVariable.dtDocDetailField _
                                                  , docData.DocumentID, docData.DocumentShopID, docDetailID _
                                                  , materialID, addAmount, discountPercent, discountAmount, pricePerUnit, markUp, pricePerUnitBeforeMark _
                                                  , materialVAT, materialVATType, unitSmallID, unitID, unitName, unitSmallAmount, materialNetPrice _
                                                  , docData.thisDocumentInTemp, supplierMaterialCode, deliveryCost, deliveryCost2 _
                                                  , extraValue1, extraValue2, extraValue3, extraValue4, extraValue5 _
                                                  , extraText1, extraText2, extraText3, extraText4, extraText5)
            Else
                InventorySQL.UpdateDocumentDetail(clsVariable.DocDBUtil, clsVariable.DocConn, dbTrans, clsVariable.dtDocDetailField _
                                                  , docData.DocumentID, docData.DocumentShopID, docDetailID _
                                                  , materialID, addAmount, discountPercent, discountAmount, pricePerUnit, markUp, pricePerUnitBeforeMark _
                                                  , materialVAT, materialVATType, unitSmallID, unitID, unitName, unitSmallAmount, materialNetPrice _
                                                  , supplierMaterialCode, deliveryCost, deliveryCost2 _
                                                  , extraValue1, extraValue2, extraValue3, extraValue4, extraValue5 _
                                                  , extraText1, extraText2, extraText3, extraText4, extraText5 _
                                                  , docData.thisDocumentInTemp)
            End If
            dbTrans.Commit()
        Catch ex As Exception
            resultText = ex.ToString
            dbTrans.Rollback()
            Return False
        End Try

        docData.ChangeUpdateDate = True
        DocumentDetail_Data.AddOrUpdateDocDetailData(docData.DocDetailList, indexInList, docData.DocumentID, docData.DocumentShopID _
                                 , docDetailID, 0, materialID _
                                 , dt.Rows(0).Item("MaterialCode"), dt.Rows(0).Item("MaterialName") _
                                 , materialVATType, unitName, unitID, unitSmallID, addAmount _
                                 , pricePerUnitBeforeMark, markUp, pricePerUnit _
                                 , totalPriceBeforeDiscount, materialDiscount, discountPercent, discountAmount _
                                 , materialVAT, materialNetPrice, unitSmallAmount _
                                 , oldData.AdjustLinkGroup, oldData.RequestSmallAmount, oldData.PrepareSmallAmount _
                                 , oldData.TransferSmallAmount, oldData.ROSmallAmount, oldData.DefaultInCompare _
                                 , oldData.LastSmallAmount, oldData.LastDisplayAmount, oldData.LastOrderNetPrice, oldData.LastOrderTax, oldData.LastOrderDate _
                                 , supplierMaterialCode, deliveryCost, deliveryCost2 _
                                 , extraValue1, extraValue2, extraValue3, extraValue4, extraValue5 _
                                 , extraText1, extraText2, extraText3, extraText4, extraText5 _
                                 , oldData.ReferenceNetPrice, oldData.ReferenceProductTax)

        docData.CalculateSummaryDocDetailPrice(clsVariable.DocDetailTotalPriceRoundType)
        resultText = ""
        Return True
    End Function

    ''' <summary>
    ''' Deletes the lines with the given DocDetailIDs in one statement, then drops them from
    ''' DocDetailList. An empty array succeeds without touching the database; an ID not in the list
    ''' is ignored.
    ''' </summary>
    Friend Function DeleteDocDetail(ByVal clsVariable As ClassGlobalVariable, ByVal delDocDetailID() As Integer _
                                    , ByRef docData As Document_Data, ByRef resultText As String) As Boolean
        If delDocDetailID.Length = 0 Then
            resultText = ""
            Return True
        End If

        ' {5, 7, 9} gives "5, 7, 9".
        Dim docDetailIDList As String = ""
        For i As Integer = 0 To delDocDetailID.Length - 1
            docDetailIDList &= delDocDetailID(i) & ", "
        Next
        docDetailIDList = Mid(docDetailIDList, 1, Len(docDetailIDList) - 2)

        Dim dbTrans As MySqlTransaction = clsVariable.DocConn.BeginTransaction(IsolationLevel.Serializable)
        Try
            InventorySQL.DeleteDocumentDetail(clsVariable.DocDBUtil, clsVariable.DocConn, dbTrans, docData.DocumentID, docData.DocumentShopID _
                                              , docDetailIDList, docData.thisDocumentInTemp)
            dbTrans.Commit()
        Catch ex As Exception
            resultText = ex.ToString
            dbTrans.Rollback()
            Return False
        End Try

        For i As Integer = 0 To delDocDetailID.Length - 1
            For j As Integer = 0 To docData.DocDetailList.Count - 1
                If docData.DocDetailList(j).DocDetailID = delDocDetailID(i) Then
                    docData.DocDetailList.RemoveAt(j)
                    Exit For
                End If
            Next
        Next

        docData.ChangeUpdateDate = True
        docData.CalculateSummaryDocDetailPrice(clsVariable.DocDetailTotalPriceRoundType)
        resultText = ""
        Return True
    End Function

    ''' <summary>
    ''' Prices one line: totalPricePerUnit is the line total before discount (amount × price),
    ''' materialDiscount the line discount (percent of that total plus the flat amount, as
    ''' RefreshDocumentDetail reads it back), then VAT and net price of the discounted total by the
    ''' VAT type at clsVariable.DefaultShopVAT (CalculateMaterialNetPriceAndTax): no VAT keeps it as
    ''' the net price, VAT excluded adds VAT on top of it, VAT included takes VAT out of it. The net
    ''' price never includes VAT, so NetPrice + TotalVAT is the grand total of the summaries.
    ''' Example at 7%: 10 × 20 less 10% and 5 gives 200, 25, and for VAT excluded 12.25 and 175.
    ''' The result is the same for every form; docForm is part of the callers' call form.
    ''' </summary>
    Friend Sub CalculateDocDetailAllPrice(ByVal clsVariable As ClassGlobalVariable, ByVal docForm As Document_Data.DocumentFormType _
                                          , ByVal addAmount As Decimal, ByVal pricePerUnit As Decimal _
                                          , ByVal discountPercent As Decimal, ByVal discountAmount As Decimal _
                                          , ByVal materialTaxType As Integer _
                                          , ByRef totalPricePerUnit As Decimal, ByRef materialDiscount As Decimal _
                                          , ByRef materialVAT As Decimal, ByRef totalNetPrice As Decimal)
        totalPricePerUnit = addAmount * pricePerUnit
        materialDiscount = ((totalPricePerUnit * discountPercent) / 100) + discountAmount
        CalculateMaterialNetPriceAndTax(clsVariable, totalPricePerUnit - materialDiscount, materialTaxType, materialVAT, totalNetPrice)
    End Sub

#End Region

#Region "Document Date"

    ''' <summary>
    ''' A new document may not be saved on or before the last approved end-day (stock count) date
    ''' of its inventory invID; with no such date any date is valid.
    ''' </summary>
    Friend Function CheckValidDocumentDateForSaveNewDocument(ByVal clsVariable As ClassGlobalVariable, ByRef docData As Document_Data _
                                                             , ByVal invID As Integer, ByVal documentDate As Date _
                                                             , ByRef resultText As String) As Boolean
        Dim lastApproveStockDate As Date
        Dim lastStockDate As Date = InventorySQL.GetLastEndDayDocumentDate(clsVariable.DocDBUtil, clsVariable.DocConn, invID, lastApproveStockDate)
        If lastStockDate <> Date.MinValue And documentDate.Date <= lastStockDate.Date Then
            resultText = POSInventoryLangModule.POSInventoryLangModule.GetLanguageText(clsVariable.dtLangData, clsVariable.DocLangID, 14, "ไม่สามารถบันทึกเอกสารนี้ได้ เนื่องจากวันที่ของเอกสารอยู่ก่อนหน้าการทำปรับสต๊อกของคลังสินค้านี้ไปแล้ว")
            Return False
        End If
        resultText = ""
        Return True
    End Function

    ''' <summary>
    ''' Gives the date the document will be approved with: the server's current date when its type
    ''' dates documents at approval (DocumentDateAsCurrentDateWhenApproveDate), else newDocumentDate
    ''' as passed. That date may not be on or before the last approved end-day (stock count) date of
    ''' the document's inventory.
    ''' </summary>
    Friend Function CheckValidDocumentDateForSaveAndApprove(ByVal clsVariable As ClassGlobalVariable, ByRef docData As Document_Data _
                                                            , ByRef newDocumentDate As Date, ByRef resultText As String) As Boolean
        If docData.DocumentTypeProperty IsNot Nothing AndAlso docData.DocumentTypeProperty.DocumentDateAsCurrentDateWhenApproveDate = True Then
            newDocumentDate = POSDBSQLFront.POSUtilSQL.GetServerCurrentDateTime(clsVariable.DocDBUtil, clsVariable.DocConn).Date
        End If
        Dim lastApproveStockDate As Date
        Dim lastStockDate As Date = InventorySQL.GetLastEndDayDocumentDate(clsVariable.DocDBUtil, clsVariable.DocConn, docData.DocumentInventoryID, lastApproveStockDate)
        If lastStockDate <> Date.MinValue And newDocumentDate.Date <= lastStockDate.Date Then
            resultText = POSInventoryLangModule.POSInventoryLangModule.GetLanguageText(clsVariable.dtLangData, clsVariable.DocLangID, 15, "ไม่สามารถอนุมัติเอกสารนี้ได้ เนื่องจากวันที่ของเอกสารอยู่ก่อนหน้าการทำปรับสต๊อกของคลังสินค้านี้ไปแล้ว")
            Return False
        End If
        resultText = ""
        Return True
    End Function

#End Region

#Region "Document Type For Settings"

    ''' <summary>
    ''' The document type whose MaterialDocumentTypeUnitSetting rows give the units of a document.
    ''' The stock count and adjust stock types (daily 24, weekly 30, monthly 7, adjust stock 57) and
    ''' their add/reduce types (18, 19, 31, 32, 22, 23, 58, 59) share one setting,
    ''' DOCUMENTTYPE_UNIT_ADJUSTSTOCK; every other document uses its own type.
    ''' </summary>
    Friend Function ReturnDocumentTypeForUnitSetting(ByVal docForm As Document_Data.DocumentFormType, ByVal docType As Integer) As Integer
        Select Case docType
            Case Document_Data.DOCUMENTTYPE_DAILYSTOCK, Document_Data.DOCUMENTTYPE_DAILYSTOCK_ADD, Document_Data.DOCUMENTTYPE_DAILYSTOCK_REDUCE, _
                 Document_Data.DOCUMENTTYPE_WEEKLYSTOCK, Document_Data.DOCUMENTTYPE_WEEKLYSTOCK_ADD, Document_Data.DOCUMENTTYPE_WEEKLYSTOCK_REDUCE, _
                 Document_Data.DOCUMENTTYPE_MONTHLYSTOCK, Document_Data.DOCUMENTTYPE_MONTHLYSTOCK_ADD, Document_Data.DOCUMENTTYPE_MONTHLYSTOCK_REDUCE, _
                 Document_Data.DOCUMENTTYPE_ADJUSTSTOCK, Document_Data.DOCUMENTTYPE_ADJUSTSTOCK_ADD, Document_Data.DOCUMENTTYPE_ADJUSTSTOCK_REDUCE
                Return Document_Data.DOCUMENTTYPE_UNIT_ADJUSTSTOCK
            Case Else
                Return docType
        End Select
    End Function

    ''' <summary>
    ''' The document type under which MaterialLastOrderAmount keeps and finds the last amounts of a
    ''' document: its own type for every form this engine gives a document, as the inventory from
    ''' GetInventoryIDForDocumentLastAmount is its own inventory. The RO made when a transfer is
    ''' approved thus keeps them under the RO type its caller passes.
    ''' </summary>
    Friend Function ReturnDocumentTypeForLastOrderAmount(ByVal docForm As Document_Data.DocumentFormType, ByVal docType As Integer) As Integer
        Return docType
    End Function

#End Region

End Module
