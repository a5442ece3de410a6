''' <summary>
''' Builds the line-item lists for an adjustment document: rows from the database are grouped by
''' product, unit and unit price, and each group's detail entries are followed by one summary entry
''' marked with ADJUSTDOCDETAIL_SUMMARY. CreateInitialAdjustAndSummaryDocumentDetailDataIntoList
''' runs that grouping and splits the result three ways: the summaries, the chosen adjust document's
''' own rows sorted by DocDetailID, and an initial list made by subtracting those rows from each
''' summary. ReCalculateDataInSummaryDocumentDetailList reverses the subtraction, adding the adjust
''' rows back onto the initial list to rebuild the summaries. Lists are matched to each other by
''' AdjustDetailGroup, and each procedure clears every list it fills before filling it.
''' </summary>
Module AdjustDocumentDataModule

    Public Const ALLADJUSTDOCUMENT As Integer = -1
    ''' <summary>
    ''' AdjustNo value that marks a group total rather than a real document row; the procedures
    ''' below test for it to separate summaries from detail rows.
    ''' </summary>
    Public Const ADJUSTDOCDETAIL_SUMMARY As Integer = -99

    ''' <summary>
    ''' Clears adjustDocDetailList and refills it group by group. Each group's detail rows come
    ''' first, then its summary entry, so the list order is detail rows, summary, detail rows,
    ''' summary, and so on.
    ''' </summary>
    Friend Sub CreateAdjustDocumentDetailDataIntoList(ByVal clsVariable As ClassGlobalVariable, ByVal adjustDocDetailList As List(Of AdjustDocumentDetail_Data), ByVal mainDocID As Integer, ByVal mainDocShopID As Integer, ByVal adjustDocType As Integer, ByVal adjustDocStatus As String)
        Dim dtDocDetail As DataTable
        Dim i As Integer
        Dim iCount As Integer
        Dim iProductID, iUnitID, iProductTaxType, iProductUnit As Integer
        Dim sCode, sName, sUnitName As String
        Dim dProductPricePerUnit As Decimal
        Dim dSameGroupSumAmount, dPricePerUnit, dInitialPriceBeforeDiscount, dInitialDiscount, iDocDetailGroupSumNetPrice, dSameGroupSumVAT, iDocDetailGroupSumUnitSmallAmount As Decimal

        Dim j As Integer
        Dim dCurrentPriceBeforeDiscount, dCurrentDiscount As Decimal

        dtDocDetail = InventorySQL.GetAllAdjustDocumentDetail(clsVariable.DocDBUtil, clsVariable.DocConn, mainDocID, mainDocShopID, adjustDocType, adjustDocStatus, clsVariable.DocCurrentStaffData.iStaffID)

        iCount = 0
        adjustDocDetailList.Clear()

        sCode = ""
        sName = ""
        iProductTaxType = 0
        sUnitName = ""

        For i = 0 To dtDocDetail.Rows.Count - 1
            ' Rows already pulled into an earlier group by the inner scan are skipped here, so
            ' each row lands in exactly one group.
            If (dtDocDetail.Rows(i)("IsProcess") = 0) Then

                'Create Sum Data before create new data
                If (i <> 0) Then
                    ' Closes the previous group before a new one starts. Example: amounts 3 and 2
                    ' at price 10 give a gross of 50 over 5 units, so PricePerUnit is 10. A zero
                    ' total amount yields a price of 0 instead of a division by zero.
                    If (dSameGroupSumAmount = 0) Then
                        dPricePerUnit = 0
                    Else
                        dPricePerUnit = dInitialPriceBeforeDiscount / dSameGroupSumAmount
                    End If
                    AdjustDocumentDetail_Data.AddNewAdjustJALLABEXDocDetailData(adjustDocDetailList, ADJUSTDOCDETAIL_SUMMARY, iCount, -1, -1, -1, -1, _
                                                                            iProductID, sCode, sName, iProductTaxType, _
                                                                            sUnitName, iUnitID, iProductUnit, _
                                                                            dSameGroupSumAmount, dPricePerUnit, dInitialPriceBeforeDiscount, dInitialDiscount, 0, dInitialDiscount, dSameGroupSumVAT, iDocDetailGroupSumNetPrice, iDocDetailGroupSumUnitSmallAmount)
                End If

                'Get Data for first insert
                iCount += 1
                ' iCount was raised just above, so this row and every row the inner scan matches
                ' to it share this group number. The group takes its code, name, tax type and unit
                ' from this first row.
                iProductID = dtDocDetail.Rows(i)("ProductID")
                sCode = dtDocDetail.Rows(i)("MaterialCode")
                sName = dtDocDetail.Rows(i)("MaterialName")
                iUnitID = dtDocDetail.Rows(i)("UnitID")
                sUnitName = dtDocDetail.Rows(i)("UnitName")
                iProductTaxType = dtDocDetail.Rows(i)("ProductTaxType")
                iProductUnit = dtDocDetail.Rows(i)("ProductUnit")
                dProductPricePerUnit = dtDocDetail.Rows(i)("ProductPricePerUnit")
                ' Gross value is the row's amount times its unit price. The discount on the next
                ' line adds a percentage of that gross to the row's fixed discount amount; for
                ' example, 3 x 10 = 30 at 10% with 0 fixed gives a discount of 3.
                dCurrentPriceBeforeDiscount = (dtDocDetail.Rows(i)("ProductAmount") * dtDocDetail.Rows(i)("ProductPricePerUnit"))

                'Create new Data
                dCurrentDiscount = ((dCurrentPriceBeforeDiscount * dtDocDetail.Rows(i)("ProductDiscount")) / 100) + dtDocDetail.Rows(i)("ProductDiscountAmount")

                AdjustDocumentDetail_Data.AddNewAdjustJALLABEXDocDetailData(adjustDocDetailList, dtDocDetail.Rows(i)("AdjustNo"), iCount, dtDocDetail.Rows(i)("AdjustLinkGroup"), dtDocDetail.Rows(i)("DocumentID"), dtDocDetail.Rows(i)("ShopID"), dtDocDetail.Rows(i)("DocDetailID"), _
                                                    iProductID, sCode, sName, dtDocDetail.Rows(i)("ProductTaxType"), dtDocDetail.Rows(i)("UnitName"), dtDocDetail.Rows(i)("UnitID"), dtDocDetail.Rows(i)("ProductUnit"), _
                                                    dtDocDetail.Rows(i)("ProductAmount"), dtDocDetail.Rows(i)("ProductPricePerUnit"), dCurrentPriceBeforeDiscount, dCurrentDiscount, dtDocDetail.Rows(i)("ProductDiscount"), dtDocDetail.Rows(i)("ProductDiscountAmount"), dtDocDetail.Rows(i)("ProductTax"), dtDocDetail.Rows(i)("ProductNetPrice"), dtDocDetail.Rows(i)("UnitSmallAmount"))

                'Set value before create Sum Data
                dSameGroupSumAmount = dtDocDetail.Rows(i)("ProductAmount")
                ' These assignments, together with the amount just above, overwrite rather than
                ' add to the totals. The previous group's totals were already written out as its
                ' summary.
                iDocDetailGroupSumUnitSmallAmount = dtDocDetail.Rows(i)("UnitSmallAmount")
                dInitialPriceBeforeDiscount = dCurrentPriceBeforeDiscount
                dInitialDiscount = dCurrentDiscount
                dSameGroupSumVAT = dtDocDetail.Rows(i)("ProductTax")
                iDocDetailGroupSumNetPrice = dtDocDetail.Rows(i)("ProductNetPrice")

                ' Marks the row in the in-memory table so that neither the inner scan nor later
                ' turns of the outer loop take it again.
                dtDocDetail.Rows(i)("IsProcess") = 1

                'Check data in List for findout same group of DocDetail
                For j = 0 To dtDocDetail.Rows.Count - 1
                    ' Rows join the group only when product, unit and exact unit price all match.
                    ' The same product at another price starts its own group and gets its own
                    ' summary. Rows before i are already processed, so scanning from 0 adds
                    ' nothing twice.
                    If (dtDocDetail.Rows(j)("IsProcess") = 0 And dtDocDetail.Rows(j)("ProductID") = iProductID And dtDocDetail.Rows(j)("UnitID") = iUnitID And dtDocDetail.Rows(j)("ProductPricePerUnit") = dProductPricePerUnit) Then

                        'Get Data for Sum
                        dCurrentPriceBeforeDiscount = (dtDocDetail.Rows(j)("ProductAmount") * dtDocDetail.Rows(j)("ProductPricePerUnit"))
                        dCurrentDiscount = ((dCurrentPriceBeforeDiscount * dtDocDetail.Rows(j)("ProductDiscount")) / 100) + dtDocDetail.Rows(j)("ProductDiscountAmount")

                        ' A matched row keeps the group's first-row code and name, but it passes
                        ' its own tax type, unit and amount fields.
                        AdjustDocumentDetail_Data.AddNewAdjustJALLABEXDocDetailData(adjustDocDetailList, dtDocDetail.Rows(j)("AdjustNo"), iCount, dtDocDetail.Rows(j)("AdjustLinkGroup"), dtDocDetail.Rows(j)("DocumentID"), dtDocDetail.Rows(j)("ShopID"), dtDocDetail.Rows(j)("DocDetailID"), _
                                                        iProductID, sCode, sName, dtDocDetail.Rows(j)("ProductTaxType"), dtDocDetail.Rows(j)("UnitName"), dtDocDetail.Rows(j)("UnitID"), dtDocDetail.Rows(j)("ProductUnit"), _
                                                        dtDocDetail.Rows(j)("ProductAmount"), dtDocDetail.Rows(j)("ProductPricePerUnit"), dCurrentPriceBeforeDiscount, dCurrentDiscount, dtDocDetail.Rows(j)("ProductDiscount"), dtDocDetail.Rows(j)("ProductDiscountAmount"), dtDocDetail.Rows(j)("ProductTax"), dtDocDetail.Rows(j)("ProductNetPrice"), dtDocDetail.Rows(j)("UnitSmallAmount"))

                        'Calculate Sum
                        dSameGroupSumAmount += dtDocDetail.Rows(j)("ProductAmount")
                        ' Running totals for the group summary. The per-row gross and discount
                        ' computed just above feed the price and discount totals.
                        iDocDetailGroupSumUnitSmallAmount += dtDocDetail.Rows(j)("UnitSmallAmount")
                        dInitialPriceBeforeDiscount += dCurrentPriceBeforeDiscount
                        dInitialDiscount += dCurrentDiscount
                        dSameGroupSumVAT += dtDocDetail.Rows(j)("ProductTax")
                        iDocDetailGroupSumNetPrice += dtDocDetail.Rows(j)("ProductNetPrice")
                        dtDocDetail.Rows(j)("IsProcess") = 1
                    End If
                Next

            End If

        Next

        ' The loop only writes a group's summary when the next group begins, so the last group is
        ' closed here. An empty table adds nothing and leaves the list empty.
        If (dtDocDetail.Rows.Count <> 0) Then
            If (dSameGroupSumAmount = 0) Then
                dPricePerUnit = 0
            Else
                dPricePerUnit = dInitialPriceBeforeDiscount / dSameGroupSumAmount
            End If
            ' Summary entries carry -1 for link group, document, shop and detail ID. The discount
            ' percent is passed as 0, and the whole discount goes in as an amount.
            AdjustDocumentDetail_Data.AddNewAdjustJALLABEXDocDetailData(adjustDocDetailList, ADJUSTDOCDETAIL_SUMMARY, iCount, -1, -1, -1, -1, _
                                                                    iProductID, sCode, sName, iProductTaxType, _
                                                                    sUnitName, iUnitID, iProductUnit, _
                                                                    dSameGroupSumAmount, dPricePerUnit, dInitialPriceBeforeDiscount, dInitialDiscount, 0, dInitialDiscount, dSameGroupSumVAT, iDocDetailGroupSumNetPrice, iDocDetailGroupSumUnitSmallAmount)
        End If

    End Sub

    ''' <summary>
    ''' Fills three lists from one grouped read. The summaries are kept whole, the given adjust
    ''' document's rows are kept in DocDetailID order, and the initial lines are each summary minus
    ''' those rows.
    ''' </summary>
    Friend Sub CreateInitialAdjustAndSummaryDocumentDetailDataIntoList(ByVal clsVariable As ClassGlobalVariable, ByVal initialDocDetailList As List(Of AdjustDocumentDetail_Data), ByVal adjustDocDetailList As List(Of AdjustDocumentDetail_Data), ByVal summaryDocDetailList As List(Of AdjustDocumentDetail_Data), ByVal mainDocID As Integer, ByVal mainDocShopID As Integer, ByVal adjustDocType As Integer, ByVal adjustDocID As Integer, ByVal adjustDocShopID As Integer)
        Dim currentDocDetailList As New List(Of AdjustDocumentDetail_Data)
        Dim currentData, compareData As AdjustDocumentDetail_Data
        Dim initialData As AdjustDocumentDetail_Data

        Dim isAlreadyAdd As Boolean
        Dim indexUsing As Integer

        initialDocDetailList.Clear()
        adjustDocDetailList.Clear()
        summaryDocDetailList.Clear()

        ' Yields the text "1, 2", which is passed through to the query as the set of adjust
        ' statuses to read.
        Dim adjustDocStatus As String = CStr(1) & ", " & CStr(2)
        CreateAdjustDocumentDetailDataIntoList(clsVariable, currentDocDetailList, mainDocID, mainDocShopID, adjustDocType, adjustDocStatus)
        For Each currentData In currentDocDetailList
            If currentData.AdjustNo = ADJUSTDOCDETAIL_SUMMARY Then
                summaryDocDetailList.Add(AdjustDocumentDetail_Data.CopyAdjustDocDetailData(currentData))
            Else
                ' Rows that belong to other documents are left out of every list here. They still
                ' count inside the summaries they helped build.
                If currentData.DocumentID = adjustDocID And currentData.DocumentShopID = adjustDocShopID Then
                    'Check order of insert
                    indexUsing = 0
                    isAlreadyAdd = False
                    ' Sorted insert, placed before the first existing row with a larger
                    ' DocDetailID. For example, with 4 and 9 present, 7 goes in at index 1. Equal
                    ' IDs land after the ones already there.
                    For Each compareData In adjustDocDetailList
                        If compareData.DocDetailID > currentData.DocDetailID Then
                            adjustDocDetailList.Insert(indexUsing, AdjustDocumentDetail_Data.CopyAdjustDocDetailData(currentData))
                            isAlreadyAdd = True
                            Exit For
                        End If
                        indexUsing += 1
                    Next
                    ' No larger ID was found, which includes the case of an empty list, so the row
                    ' goes at the end.
                    If isAlreadyAdd = False Then
                        adjustDocDetailList.Add(AdjustDocumentDetail_Data.CopyAdjustDocDetailData(currentData))
                    End If
                End If
            End If
        Next

        'Create initial doc detail (for preview) from summary doc detail
        For Each currentData In summaryDocDetailList
            ' Starts from the group total and removes this document's share, leaving the
            ' quantities and prices as they stand without this adjustment.
            initialData = AdjustDocumentDetail_Data.CopyAdjustDocDetailData(currentData)
            For Each compareData In adjustDocDetailList
                If initialData.AdjustDetailGroup = compareData.AdjustDetailGroup Then
                    initialData.Amount -= compareData.Amount
                    initialData.UnitSmallAmount -= compareData.UnitSmallAmount
                    initialData.MaterialTotalPriceBeforeDiscount -= compareData.MaterialTotalPriceBeforeDiscount
                    initialData.MaterialDiscount -= compareData.MaterialDiscount
                    ' DiscountAmount tracks the total discount because summary entries hold their
                    ' discount as an amount, with a 0 percent.
                    initialData.DiscountAmount = initialData.MaterialDiscount
                    initialData.MaterialVAT -= compareData.MaterialVAT
                    initialData.MaterialNetPrice -= compareData.MaterialNetPrice
                End If
            Next
            ' Example: a summary of 5 units minus this document's 2 leaves 3, and the price is
            ' recomputed from the remaining gross. Groups left at 0 or below are omitted, so a
            ' group made up only of this document's rows has no initial line.
            If initialData.Amount > 0 Then
                initialData.PricePerUnit = (initialData.MaterialTotalPriceBeforeDiscount / initialData.Amount)
                initialDocDetailList.Add(initialData)
            End If
        Next

    End Sub

    ''' <summary>
    ''' Inverse of the subtraction above: rebuilds summaryDocDetailList as each initial line plus
    ''' the adjust rows of the same AdjustDetailGroup. Only the summary list is cleared.
    ''' </summary>
    Friend Sub ReCalculateDataInSummaryDocumentDetailList(ByVal clsVariable As ClassGlobalVariable, ByVal initialDocDetailList As List(Of AdjustDocumentDetail_Data), ByVal adjustDocDetailList As List(Of AdjustDocumentDetail_Data), ByVal summaryDocDetailList As List(Of AdjustDocumentDetail_Data))
        Dim currentData, compareData As AdjustDocumentDetail_Data
        Dim summaryData As AdjustDocumentDetail_Data
        Dim checkAdd As Boolean

        summaryDocDetailList.Clear()

        For Each currentData In initialDocDetailList
            summaryData = AdjustDocumentDetail_Data.CopyAdjustDocDetailData(currentData)
            ' Every adjust row in the matching group is added onto the copy, so several rows of
            ' one group all fold into a single summary line.
            For Each compareData In adjustDocDetailList
                If summaryData.AdjustDetailGroup = compareData.AdjustDetailGroup Then
                    summaryData.Amount += compareData.Amount
                    summaryData.UnitSmallAmount += compareData.UnitSmallAmount
                    summaryData.MaterialTotalPriceBeforeDiscount += compareData.MaterialTotalPriceBeforeDiscount
                    summaryData.MaterialDiscount += compareData.MaterialDiscount
                    summaryData.DiscountAmount = summaryData.MaterialDiscount
                    summaryData.MaterialVAT += compareData.MaterialVAT
                    summaryData.MaterialNetPrice += compareData.MaterialNetPrice
                End If
            Next
            ' Groups whose adjusted quantity is below zero are dropped from the summary.
            If summaryData.Amount >= 0 Then
                ' A group adjusted down to exactly 0 units is kept, with a price per unit of 0 to
                ' avoid dividing by zero.
                If summaryData.Amount = 0 Then
                    summaryData.PricePerUnit = 0
                Else
                    summaryData.PricePerUnit = (summaryData.MaterialTotalPriceBeforeDiscount / summaryData.Amount)
                End If

                summaryDocDetailList.Add(summaryData)
            End If
        Next

        ' Adjust rows whose group has no initial line are added here. These include groups left
        ' out earlier because their remaining amount was 0 or below.
        For Each currentData In adjustDocDetailList
            checkAdd = False
            For Each compareData In initialDocDetailList
                If currentData.AdjustDetailGroup = compareData.AdjustDetailGroup Then
                    checkAdd = True
                    Exit For
                End If
            Next
            ' Each such row is copied as its own summary entry without merging, and its amount is
            ' not checked for sign.
            If checkAdd = False Then
                summaryData = AdjustDocumentDetail_Data.CopyAdjustDocDetailData(currentData)
                ' Same zero-amount guard as above; otherwise the price per unit is the row's gross
                ' divided by its amount.
                If summaryData.Amount = 0 Then
                    summaryData.PricePerUnit = 0
                Else
                    summaryData.PricePerUnit = (summaryData.MaterialTotalPriceBeforeDiscount / summaryData.Amount)
                End If
                summaryDocDetailList.Add(summaryData)
            End If
        Next

    End Sub

End Module
