' Creates, edits, saves, approves and cancels adjustment documents tied to a main inventory
' document, and runs batch work over several documents at once. The adjustment methods share one
' AdjustDocument_Data. NewAdjustDocument creates and loads it,
' CanAdjustSelectDocDetailFromInitialList and AddOrUpdateAdjustDocDetail change its lines,
' SaveAdjustDocumentDataIntoDB numbers and saves it, and ApproveAdjustDocument or
' CancelAdjustDocument close it. Each method that writes opens its own transaction on the shared
' clsVariable.DocConn, returns False with text in resultText on failure, and changes the in-memory
' data only after commit. The batch methods share a temporary matching table, keyed by the current
' staff ID, that must be created before rows go into it. Timestamps come from the database
' server's clock.
Imports pRoMiSeUtil.pRoMiSeUtil
Imports POSDBSQLFront.POSUtilSQL
Imports POSInventoryLangModule.POSInventoryLangModule
Imports POSDBSQLFront.POSDocumentIDSQL
Imports clsGenerateSQLStatment.clsGenerateSQLStatment
Imports POSTypeClass.POSTypeClass

Partial Public Class POSInventoryJALLABEXModule

#Region "Direct RO Document"

#Region "Direct RO Detail"
    ''' <summary>
    ''' Records one change on the adjustment. It can reverse an existing initial line
    ''' (indexInInitialList, or -1 for none) and, when addAmount is positive, add a new line. All
    ''' rows written in the call are then tied together under one link group. The database and the
    ''' in-memory AdjustDocDetailList are updated the same way.
    ''' </summary>
    Public Function AddOrUpdateAdjustDocDetail(ByRef adjustDocData As AdjustDocument_Data, indexInInitialList As Integer, materialID As Integer, addAmount As Decimal, _
                                                materialUnitLargeID As Integer, pricePerUnitBeforeMark As Decimal, markUp As Decimal, pricePerUnit As Decimal, _
                                                discountAmount As Decimal, discountPercent As Decimal, materialVATType As Integer, ByRef resultText As String) As Boolean
        ' If the material and unit pair is not found, the method stops before any transaction and
        ' puts a message in resultText.
        Dim dtMaterial As DataTable = MaterialSQL.GetMaterialDetailAndUnitRatio(clsVariable.DocDBUtil, clsVariable.DocConn, materialID, materialUnitLargeID, False)
        If dtMaterial.Rows.Count = 0 Then
            resultText = "ไม่พบวัตถุดิบที่เลือก"
            Return False
        End If

        Dim materialNetPrice, totalPriceBeforeDiscount, materialVAT, materialDiscount As Decimal
        ' Fills the four ByRef totals by the Direct RO pricing rules from the given amount, price,
        ' discounts and VAT type. The same values go into the inserted row and the in-memory line.
        CalculateDocDetailAllPrice(clsVariable, Document_Data.DocumentFormType.Form_DirectRO, addAmount, pricePerUnit, discountPercent, discountAmount, _
                                   materialVATType, totalPriceBeforeDiscount, materialDiscount, materialVAT, materialNetPrice)

        ' The unit ID stored on the line is the selected large unit (SelectUnitID). It is also the
        ' unit compared against the initial lines.
        Dim materialUnitLargeRatio As Integer = CType(dtMaterial.Rows(0).Item("SelectUnitID"), Integer)
        Dim materialUnitName As String = CType(dtMaterial.Rows(0).Item("UnitLargeName"), String)
        Dim materialUnitSmallRatio As Integer = CType(dtMaterial.Rows(0).Item("UnitSmallID"), Integer)
        ' Converts the added amount to small units through the two ratios. For example, 2 with
        ' UnitSmallRatio 12 and UnitLargeRatio 1 gives 2 * 12 / 1 = 24.
        Dim materialUnitSmallAmount As Decimal = addAmount * dtMaterial.Rows(0).Item("UnitSmallRatio") / dtMaterial.Rows(0).Item("UnitLargeRatio")


        ' A new line joins the adjust detail group of the first initial line with the same
        ' material, unit and price per unit. If no initial line matches, it opens a group one
        ' above the current maximum.
        Dim adjustDetailGroup As Integer = -1
        For Each adjustDocDetailData As AdjustDocumentDetail_Data In adjustDocData.InitialDocDetailList
            If (adjustDocDetailData.MaterialID = materialID) And (adjustDocDetailData.UnitID = materialUnitLargeRatio) And (adjustDocDetailData.PricePerUnit = pricePerUnit) Then
                'Same MaterialID and Price
                adjustDetailGroup = adjustDocDetailData.AdjustDetailGroup
                Exit For
            End If
        Next
        If adjustDetailGroup = -1 Then
            adjustDetailGroup = adjustDocData.CurrentMaxAdjustDetailGroup + 1
        End If
        ' Every call takes a fresh link group, one above the current maximum, for the rows it
        ' writes.
        Dim adjustLinkGroup As Integer = adjustDocData.CurrentMaxAdjustLinkGroup + 1
        Dim adjustFromDetailID As Integer = adjustDocData.GetMaxAdjustDocDetailID()
        Dim adjustToDetailID As Integer
        Dim initialDocDetailData As AdjustDocumentDetail_Data

        Dim linkDetailWithAdjDocDetailIDText As String
        ' When an initial line is replaced, the ID taken first goes to its negating row and a
        ' second call to GetMaxAdjustDocDetailID gives the ID of the new row. The link text lists
        ' the new row's ID first, then the negating row's ID.
        If indexInInitialList <> -1 Then
            initialDocDetailData = adjustDocData.InitialDocDetailList(indexInInitialList)

            adjustToDetailID = adjustFromDetailID
            adjustFromDetailID = adjustDocData.GetMaxAdjustDocDetailID()

            linkDetailWithAdjDocDetailIDText = adjustFromDetailID & ", " & adjustToDetailID
        Else
            ' With no initial line, the link text holds only the new row's ID. This empty
            ' placeholder is never written, because both writes that use it depend on
            ' indexInInitialList.
            initialDocDetailData = New AdjustDocumentDetail_Data()

            linkDetailWithAdjDocDetailIDText = adjustFromDetailID
        End If

        ' The reversal, the new row and the link update share one serializable transaction, so
        ' they commit together or not at all.
        Dim docDetailTrans As MySql.Data.MySqlClient.MySqlTransaction = clsVariable.DocConn.BeginTransaction(IsolationLevel.Serializable)
        Try
            ' The reversal row copies the initial line with amount, discounts, VAT, small amount
            ' and net price negated. Price per unit and units stay the same, so the pair nets to
            ' zero for that line.
            If indexInInitialList <> -1 Then
                'Insert Negative value of initialDocDetailData
                InventorySQL.InsertDocumentDetail(clsVariable.DocDBUtil, clsVariable.DocConn, docDetailTrans, clsVariable.dtDocDetailField, _
                                     adjustDocData.DocumentID, adjustDocData.DocumentShopID, adjustToDetailID, _
                                     initialDocDetailData.MaterialID, -initialDocDetailData.Amount, -initialDocDetailData.DiscountPercent, -initialDocDetailData.DiscountAmount, _
                                     initialDocDetailData.PricePerUnit, 0, 0, -initialDocDetailData.MaterialVAT, initialDocDetailData.MaterialVATType, _
                                     initialDocDetailData.UnitSmallID, initialDocDetailData.UnitID, initialDocDetailData.UnitName, _
                                     -initialDocDetailData.UnitSmallAmount, -initialDocDetailData.MaterialNetPrice, False, initialDocDetailData.SupplierMaterialCode, _
                                     initialDocDetailData.DeliveryCost, initialDocDetailData.DeliveryCost2, initialDocDetailData.ExtraValue1, initialDocDetailData.ExtraValue2, initialDocDetailData.ExtraValue3, _
                                     initialDocDetailData.ExtraValue4, initialDocDetailData.ExtraValue5, _
                                     initialDocDetailData.ExtraText1, initialDocDetailData.ExtraText2, initialDocDetailData.ExtraText3, _
                                     initialDocDetailData.ExtraText4, initialDocDetailData.ExtraText5)
            End If
            ' An addAmount of zero or less writes no new row. Together with an index, that only
            ' cancels the initial line.
            If addAmount > 0 Then
                InventorySQL.InsertDocumentDetail(clsVariable.DocDBUtil, clsVariable.DocConn, docDetailTrans, clsVariable.dtDocDetailField, _
                                     adjustDocData.DocumentID, adjustDocData.DocumentShopID, adjustFromDetailID, _
                                     materialID, addAmount, discountPercent, discountAmount, pricePerUnit, 0, 0, materialVAT, materialVATType, _
                                     materialUnitSmallRatio, materialUnitLargeRatio, materialUnitName, materialUnitSmallAmount, materialNetPrice, _
                                     False, "", 0, 0, 0, 0, 0, 0, 0, _
                                     "", "", "", "", "")
            End If
            ' Stamps every row ID named in the link text with this call's link group.
            InventorySQL.UpdateAdjustLinkInDocDetail(clsVariable.DocDBUtil, clsVariable.DocConn, docDetailTrans, adjustDocData.DocumentID, adjustDocData.DocumentShopID, _
                                        linkDetailWithAdjDocDetailIDText, adjustLinkGroup)
            docDetailTrans.Commit()
        Catch ex As Exception
            ' On failure the in-memory lists and both counters are left as they were before the
            ' call.
            resultText = ex.ToString()

            docDetailTrans.Rollback()

            Return False
        End Try

        ' The in-memory lines mirror the database rows. The reversal keeps the initial line's own
        ' detail group, while the new line uses the group chosen above.
        If indexInInitialList <> -1 Then
            AdjustDocumentDetail_Data.AddNewAdjustJALLABEXDocDetailData(adjustDocData.AdjustDocDetailList, adjustDocData.AdjustNo, initialDocDetailData.AdjustDetailGroup, adjustLinkGroup, _
                                                                    adjustDocData.DocumentID, adjustDocData.DocumentShopID, adjustToDetailID, initialDocDetailData.MaterialID, _
                                                                    initialDocDetailData.MaterialCode, initialDocDetailData.MaterialName, initialDocDetailData.MaterialVATType, initialDocDetailData.UnitName, _
                                                                    initialDocDetailData.UnitID, initialDocDetailData.UnitSmallID, _
                                                                    -initialDocDetailData.Amount, initialDocDetailData.PricePerUnit, -initialDocDetailData.MaterialTotalPriceBeforeDiscount, _
                                                                    -initialDocDetailData.MaterialDiscount, -initialDocDetailData.DiscountPercent, -initialDocDetailData.DiscountAmount, -initialDocDetailData.MaterialVAT, _
                                                                    -initialDocDetailData.MaterialNetPrice, -initialDocDetailData.UnitSmallAmount)
        End If
        If addAmount > 0 Then
            AdjustDocumentDetail_Data.AddNewAdjustJALLABEXDocDetailData(adjustDocData.AdjustDocDetailList, adjustDocData.AdjustNo, adjustDetailGroup, adjustLinkGroup, _
                                                                    adjustDocData.DocumentID, adjustDocData.DocumentShopID, adjustFromDetailID, materialID, _
                                                                    CType(dtMaterial.Rows(0).Item("MaterialCode"), String), CType(dtMaterial.Rows(0).Item("MaterialName"), String), materialVATType, _
                                                                    materialUnitName, materialUnitLargeRatio, materialUnitSmallRatio, _
                                                                    addAmount, pricePerUnit, totalPriceBeforeDiscount, materialDiscount, discountPercent, discountAmount, _
                                                                    materialVAT, materialNetPrice, materialUnitSmallAmount)
        End If

        'Update Group and Link
        adjustDocData.CurrentMaxAdjustDetailGroup += 1
        ' Both counters advance on every successful call, even when the detail group was reused
        ' from an initial line. The next call therefore starts above every group and link handed
        ' out so far.
        adjustDocData.CurrentMaxAdjustLinkGroup += 1
        'Update Summary after insert data
        adjustDocData.CalculateAdjustDocDetailPriceSummary(clsVariable.DocDetailTotalPriceRoundType)
        ' The summary is rebuilt after the totals are recalculated with the configured rounding.
        ' ChangeUpdateDate is set here and cleared again by ApproveAdjustDocument.
        adjustDocData.ChangeInSummaryList = True
        adjustDocData.RefreshAllDataInSummaryList(clsVariable, True)
        adjustDocData.ChangeUpdateDate = True

        resultText = ""
        Return True
    End Function
#End Region

#Region "Save Document"
    ''' <summary>
    ''' Saves date and note. A new document first gets its number and status 1, in the same
    ''' transaction as the header update.
    ''' </summary>
    Public Function SaveAdjustDocumentDataIntoDB(ByRef adjustDocData As AdjustDocument_Data, documentDate As Date, documentNote As String, ByRef resultText As String) As Boolean
        Dim docDateText As String = FormatDateForMySQL(documentDate)
        ' Timestamps use the database server's clock, not the local machine's.
        Dim currentDateTimeText As String = FormatDateTimeForMySQL(GetServerCurrentDateTime(clsVariable.DocDBUtil, clsVariable.DocConn))

        Dim docDateForSaveDataText As String = FormatDateForMySQL(documentDate)
        currentDateTimeText = FormatDateTimeForMySQL(GetServerCurrentDateTime(clsVariable.DocDBUtil, clsVariable.DocConn))

        ' Numbering, the status change and the header update share one serializable transaction,
        ' so a new document cannot end up numbered without its date and note, or the other way
        ' round.
        Dim docTrans As MySql.Data.MySqlClient.MySqlTransaction = clsVariable.DocConn.BeginTransaction(IsolationLevel.Serializable)
        Try
            ' Only a new document is numbered. An existing one only has its header updated.
            If adjustDocData.IsNewDocument Then
                ' InsertDocumentHeader returns the document number, which is stored on
                ' adjustDocData. Status 1 is then recorded with the current staff ID.
                adjustDocData.DocumentNumber = InventorySQL.InsertDocumentHeader(clsVariable.DocDBUtil, clsVariable.DocConn, docTrans, _
                                                                    adjustDocData.DocumentID, adjustDocData.DocumentShopID, adjustDocData.AdjustDocumentType, documentDate, _
                                                                    clsVariable.DocYearSettingType, clsVariable.DocLangID, True)

                InventorySQL.UpdateDocumentStatus(clsVariable.DocDBUtil, clsVariable.DocConn, docTrans, adjustDocData.DocumentID, adjustDocData.DocumentShopID, 1, currentDateTimeText, clsVariable.DocCurrentStaffData.iStaffID)
            End If

            ' Writes the document date, note, inventory and the shop's default VAT with the server
            ' timestamp. The fixed zeros, the empty string and "NULL" are sent unchanged on every
            ' save.
            InventorySQL.UpdateRequestOrTransferOrRODocument(clsVariable.DocDBUtil, clsVariable.DocConn, docTrans, adjustDocData.DocumentID, adjustDocData.DocumentShopID, docDateForSaveDataText, documentNote, _
                                                adjustDocData.DocumentInventoryID, 0, "", 0, _
                                                clsVariable.DefaultShopVAT, _
                                                "NULL", currentDateTimeText, clsVariable.DocCurrentStaffData.iStaffID)

            docTrans.Commit()
        Catch ex As Exception
            resultText = ex.ToString()

            docTrans.Rollback()

            Return False
        End Try

        ' In-memory fields change only after commit. A new document becomes status 1 and is no
        ' longer new, so a later save skips numbering and only updates the header.
        adjustDocData.DocumentDate = documentDate
        adjustDocData.DocumentNote = documentNote
        If adjustDocData.IsNewDocument Then
            adjustDocData.DocumentStatus = 1
            adjustDocData.IsNewDocument = False
        End If

        resultText = ""
        Return True
    End Function
#End Region

#Region "Select document from other document"
    Public Function CanAdjustSelectDocDetailFromInitialList(adjustDocData As AdjustDocument_Data, selectIndexInInitialList As Integer) As Boolean
        ' -1 means nothing is selected. An index past the end of the initial list also returns
        ' False instead of throwing.
        If selectIndexInInitialList = -1 Then
            Return False
        End If
        If selectIndexInInitialList >= adjustDocData.InitialDocDetailList.Count Then
            Return False
        End If
        Dim initialDocDetailData As AdjustDocumentDetail_Data = adjustDocData.InitialDocDetailList(selectIndexInInitialList)
        ' The variable holds the selected line's adjust detail group. The line is refused once any
        ' line in AdjustDocDetailList carries that group, which happens after
        ' AddOrUpdateAdjustDocDetail has reversed it or added a matching line to its group.
        Dim linkGroup As Integer = initialDocDetailData.AdjustDetailGroup
        For Each adjustListDocDetailData As AdjustDocumentDetail_Data In adjustDocData.AdjustDocDetailList
            If adjustListDocDetailData.AdjustDetailGroup = linkGroup Then
                'Cannot adjust this document
                Return False
            End If
        Next

        Return True
    End Function
#End Region

#Region "Add new adjust document"
    ''' <summary>
    ''' Creates an empty adjustment document referencing the main document, then loads it into
    ''' adjustDocData through LoadAdjustDocumentDetail.
    ''' </summary>
    Public Function NewAdjustDocument(mainDocData As Document_Data, ByRef adjustDocData As AdjustDocument_Data, ByRef resultText As String) As Boolean
        Dim dtMainDocument As DataTable = InventorySQL.GetDocument(clsVariable.DocDBUtil, clsVariable.DocConn, mainDocData.DocumentID, mainDocData.DocumentShopID, clsVariable.DocLangID)

        Dim oldDocInventoryID As Integer = mainDocData.DocumentInventoryID
        Dim inventoryID As Integer = mainDocData.DocumentInventoryID

        ' The next adjust number for this main document and adjustment type is read before the
        ' transaction begins.
        Dim newAdjustNo As Integer = InventorySQL.GetNewAdjustNo(clsVariable.DocDBUtil, clsVariable.DocConn, mainDocData.DocumentID, mainDocData.DocumentShopID, _
                                                    mainDocData.AdjustDocumentType)

        Dim dateTimeNowText As String = FormatDateTimeForMySQL(GetServerCurrentDateTime(clsVariable.DocDBUtil, clsVariable.DocConn))

        Dim newDocID As Integer
        Dim docTrans As MySql.Data.MySqlClient.MySqlTransaction = clsVariable.DocConn.BeginTransaction(IsolationLevel.Serializable)
        Try
            ' The new document ID is drawn inside the transaction for the main document's
            ' inventory.
            newDocID = POSDBSQLFront.POSDocumentIDSQL.GetNewDocumentID(clsVariable.DocDBUtil, clsVariable.DocConn, docTrans, clsVariable.HeadOrBranch, inventoryID)

            ' The new document uses the main document's inventory and adjustment type, and stores
            ' the main document's ID and shop as its reference.
            InventorySQL.CreateNewDocument(clsVariable.DocDBUtil, clsVariable.DocConn, docTrans, clsVariable.dtDocumentField, newDocID, inventoryID, oldDocInventoryID, oldDocInventoryID, 0, mainDocData.AdjustDocumentType, 0, _
                              mainDocData.DocumentID, mainDocData.DocumentShopID, 0, 0, "", dateTimeNowText, clsVariable.DocCurrentStaffData.iStaffID)

            ' The adjust number is written in the same transaction, so the document is never
            ' committed without one.
            InventorySQL.UpdateAdjustNoInAdjustDocument(clsVariable.DocDBUtil, clsVariable.DocConn, docTrans, newDocID, inventoryID, newAdjustNo)

            docTrans.Commit()
        Catch ex As Exception
            resultText = ex.ToString()

            docTrans.Rollback()

            Return False
        End Try


        ' Loading runs only after commit, and its Boolean and resultText become this method's
        ' result.
        Return LoadAdjustDocumentDetail(mainDocData, newDocID, inventoryID, adjustDocData, resultText)
    End Function
#End Region

#Region "Cancel Adjust Document"
    Public Function CancelAdjustDocument(mainDocumentData As Document_Data, cancelAdjustDocData As AdjustDocument_Data, ByRef displayAdjustDocumentData As AdjustDocumentDisplay_Data, ByRef resultText As String) As Boolean
        Dim dateTimeNowText As String

        ' Status 0 is a temporary document and is cleared without a transaction. Statuses 1 and 2
        ' are marked cancelled and have their send status reset to 0 in one transaction. Any other
        ' status leaves the database unchanged.
        Select Case cancelAdjustDocData.DocumentStatus
            Case 0
                InventorySQL.ClearTempDoucmentFromDatabase(clsVariable.DocDBUtil, clsVariable.DocConn, cancelAdjustDocData.DocumentID, cancelAdjustDocData.DocumentShopID)
            Case 1, 2
                dateTimeNowText = FormatDateTimeForMySQL(GetServerCurrentDateTime(clsVariable.DocDBUtil, clsVariable.DocConn))
                Dim docTrans As MySql.Data.MySqlClient.MySqlTransaction = clsVariable.DocConn.BeginTransaction(IsolationLevel.Serializable)
                Try
                    InventorySQL.CancelDocument(clsVariable.DocDBUtil, clsVariable.DocConn, docTrans, cancelAdjustDocData.DocumentID, cancelAdjustDocData.DocumentShopID, _
                                   clsVariable.DocCurrentStaffData.iStaffID, dateTimeNowText, clsVariable.HasIsUpdateDocDetailField)

                    InventorySQL.UpdateNewSendStatus(clsVariable.DocDBUtil, clsVariable.DocConn, docTrans, cancelAdjustDocData.DocumentID, cancelAdjustDocData.DocumentShopID, 0)

                    docTrans.Commit()
                Catch ex As Exception
                    ' This path returns only the exception message, not the full exception text.
                    resultText = ex.Message
                    docTrans.Rollback()
                    Return False
                End Try
        End Select

        ' The display data is rebuilt from the main document whenever no exception occurred,
        ' whatever the status was. The refresh result is returned.
        Return RefreshDisplayAllAdjustDocumentData(mainDocumentData, displayAdjustDocumentData, resultText)
    End Function
#End Region

#Region "Cloe Edit Detail Document"
    ''' <summary>
    ''' Sets or clears the lock on editing this document's details, stamped with the server time and
    ''' updateStaffID.
    ''' </summary>
    Public Function SetLockEditDetailInDocument(ByRef docData As Document_Data, lockEditDetail As Boolean, updateStaffID As Integer, ByRef resultText As String) As Boolean
        Dim dateTimeNowText As String = FormatDateTimeForMySQL(GetServerCurrentDateTime(clsVariable.DocDBUtil, clsVariable.DocConn))

        ' This transaction uses the connection's default isolation level, not Serializable.
        Dim docTrans As MySql.Data.MySqlClient.MySqlTransaction = clsVariable.DocConn.BeginTransaction
        Try
            InventorySQL.UpdateDocumentLockEditDetail(clsVariable.DocDBUtil, clsVariable.DocConn, docTrans, _
                                         docData.DocumentID, docData.DocumentShopID, lockEditDetail, dateTimeNowText, updateStaffID)

            docTrans.Commit()
        Catch ex As Exception
            resultText = ex.Message
            docTrans.Rollback()
            Return False
        End Try
        ' The in-memory flag changes only after the database update commits.
        docData.LockEditDocDetail = lockEditDetail
        resultText = ""
        Return True
    End Function
#End Region

#Region "Approve Adjust Document"
    Public Function ApproveAdjustDocument(adjustDocData As AdjustDocument_Data, documentDate As Date, approveStaffID As Integer, ByRef resultText As String) As Boolean
        ' Average costs are written into the details first, as a separate step. If that step
        ' fails, approval does not start, and a failure in the approval transaction below does not
        ' undo this step.
        If UpdateAvgCostIntoDocDetailWhenApproveDocument(clsVariable, adjustDocData.DocumentID, adjustDocData.DocumentShopID, adjustDocData.AdjustDocumentType, _
                                                         documentDate, adjustDocData.DocumentInventoryID, False, resultText) = False Then
            Return False
        End If

        Dim dateNow As Date = GetServerCurrentDateTime(clsVariable.DocDBUtil, clsVariable.DocConn)
        Dim approveDateText As String = FormatDateTimeForMySQL(dateNow)
        Dim documentDateText As String = FormatDateForMySQL(documentDate)
        ' Approval, removal of zero compare-amount rows and the send-status reset commit together.
        Dim trans As MySql.Data.MySqlClient.MySqlTransaction = clsVariable.DocConn.BeginTransaction()
        Try
            InventorySQL.ApproveDocument(clsVariable.DocDBUtil, clsVariable.DocConn, trans, adjustDocData.DocumentID, adjustDocData.DocumentShopID, documentDateText, approveStaffID, approveDateText, clsVariable.HasIsUpdateDocDetailField)

            InventorySQL.DeleteZeroCompareAmountMaterialInDocDetail(clsVariable.DocDBUtil, clsVariable.DocConn, trans, adjustDocData.DocumentID, adjustDocData.DocumentShopID, Document_Data.DocumentFormType.Form_DirectRO, True)

            InventorySQL.UpdateNewSendStatus(clsVariable.DocDBUtil, clsVariable.DocConn, trans, adjustDocData.DocumentID, adjustDocData.DocumentShopID, 0)

            trans.Commit()
        Catch ex As Exception
            resultText = ex.Message
            trans.Rollback()
            Return False
        End Try

        'Delete when add count = 0
        For countIndex As Integer = 0 To adjustDocData.AdjustDocDetailList.Count - 1
            ' The For limit is fixed when the loop starts, so this guard stops the loop once
            ' removals shrink the list. Each removal steps countIndex back, so the element that
            ' slides into that slot is checked next. For example, with three lines and the middle
            ' one zero, index 1 is removed, countIndex returns to 0, the next pass checks the old
            ' third line at 1, and index 2 hits the guard.
            If countIndex >= adjustDocData.AdjustDocDetailList.Count Then
                Exit For
            End If
            Dim docDetailData As AdjustDocumentDetail_Data = adjustDocData.AdjustDocDetailList(countIndex)
            ' Drops in-memory lines whose amount and small amount are both zero, mirroring the
            ' database cleanup done during approval.
            If docDetailData.Amount = 0 And docDetailData.UnitSmallAmount = 0 Then
                adjustDocData.AdjustDocDetailList.RemoveAt(countIndex)
                countIndex -= 1
            End If
        Next

        ' Status 2 marks the document approved. The approval date is the server time read before
        ' the transaction.
        adjustDocData.ChangeUpdateDate = False
        adjustDocData.DocumentDate = documentDate
        adjustDocData.ApproveDocStaffID = approveStaffID
        adjustDocData.ApproveDate = dateNow
        adjustDocData.DocumentStatus = 2

        resultText = ""
        Return True
    End Function
#End Region

#End Region

#Region "Multiple Document"

#Region "Search Material Detail In Multiple Document"
    ''' <summary>
    ''' Lists the inventories returned for request documents of the given type, destination and date
    ''' range, filtered by a status choice.
    ''' </summary>
    Public Function MultipleDocument_SearchInventoryWithNoRequestDocument(requestDocumentTypeID As Integer, requestDocumentStatus As Integer, requestToInventoryID As Integer, _
                                                                          startDate As Date, endDate As Date, _
                                                                          ByRef resultList As List(Of NoRequestDocumentInventory_Data), ByRef resultText As String) As Boolean
        'Create No-request document from Request document
        Dim startDateText As String
        Dim endDateText As String
        ' Date.MinValue means no bound on that side and is sent as an empty string.
        If startDate = Date.MinValue Then
            startDateText = ""
        Else
            startDateText = FormatDateForMySQL(startDate)
        End If
        If endDate = Date.MinValue Then
            endDateText = ""
        Else
            endDateText = FormatDateForMySQL(endDate)
        End If
        Dim fixingDocumentStatus As String
        Dim dt As DataTable
        Try
            ' Status 0 sends "2, 3, 4" with the extra flag True, status 2 sends "2", and status 3
            ' sends "3, 4". Any other value gives an empty table, so the call returns an empty
            ' list with success.
            Select Case requestDocumentStatus
                Case 0 ' Not Finished
                    fixingDocumentStatus = 2 & ", " & 3 & ", " & 4
                    dt = InventorySQL.ListInventoryNameNoRequestDocument(clsVariable.DocDBUtil, clsVariable.DocConn, requestDocumentTypeID, startDateText, endDateText, _
                                                            fixingDocumentStatus, requestToInventoryID, True, clsVariable.OrderInventoryBy)
                Case 2 ' Fixing
                    fixingDocumentStatus = 2
                    dt = InventorySQL.ListInventoryNameNoRequestDocument(clsVariable.DocDBUtil, clsVariable.DocConn, requestDocumentTypeID, startDateText, endDateText, _
                                                            fixingDocumentStatus, requestToInventoryID, False, clsVariable.OrderInventoryBy)
                Case 3 ' Finished
                    fixingDocumentStatus = 3 & ", " & 4
                    dt = InventorySQL.ListInventoryNameNoRequestDocument(clsVariable.DocDBUtil, clsVariable.DocConn, requestDocumentTypeID, startDateText, endDateText, _
                                                            fixingDocumentStatus, requestToInventoryID, False, clsVariable.OrderInventoryBy)
                Case Else
                    dt = New DataTable
            End Select

            ' The result list is rebuilt from scratch, with one entry per row taken from
            ' ProductLevelName and ProductLevelID.
            resultList = New List(Of NoRequestDocumentInventory_Data)
            For countIndex As Integer = 0 To dt.Rows.Count - 1
                resultList.Add(NoRequestDocumentInventory_Data.NewNoRequestInventoryData(dt.Rows(countIndex).Item("ProductLevelName"), dt.Rows(countIndex).Item("ProductLevelID")))
            Next
        Catch ex As Exception
            ' If the query fails, resultList keeps what it held before. If a row fails, resultList
            ' holds the entries added so far.
            resultText = ex.ToString
            Return False
        End Try

        resultText = ""
        Return True
    End Function
#End Region

#Region "Convert Request To Transfer Document"
    Public Function MultipleDocument_ConvertRequestToTransferDocument(selectIndexInList As Integer(), searchRequestList As List(Of SearchDocumentResult_Data), transferDocumentDate As Date, ByRef resultText As String) As Boolean
        ' With no selection or no results, the method returns False with an empty resultText and
        ' touches nothing.
        If selectIndexInList.Length = 0 Or searchRequestList.Count = 0 Then
            resultText = ""
            Return False
        End If

        ' The transfer type comes from the first result's document type and is used for every
        ' document created here.
        Dim transferDocumentTypeID As Integer = Document_Data.GetGoToDocumentTypeID(clsVariable.DocDBUtil, clsVariable.DocConn, searchRequestList(0).DocumentType)

        Dim dateTimeNowText As String = FormatDateTimeForMySQL(GetServerCurrentDateTime(clsVariable.DocDBUtil, clsVariable.DocConn))
        Dim documentDateText As String = FormatDateForMySQL(transferDocumentDate)

        'Always First Create temp table
        InventorySQL.CreateMatchingSelectDocumentTempTable(clsVariable.DocDBUtil, clsVariable.DocConn, clsVariable.DocCurrentStaffData.iStaffID)

        ' The staff-keyed temp table is created before and outside this transaction. All documents
        ' created, numbered, marked referred and recorded below commit or roll back as one unit.
        Dim docTrans As MySql.Data.MySqlClient.MySqlTransaction = clsVariable.DocConn.BeginTransaction(IsolationLevel.Serializable)
        Try
            Dim searchDocumentFromResult As SearchDocumentResult_Data
            For selectIndex As Integer = 0 To selectIndexInList.Length - 1
                ' Each entry of selectIndexInList is a position in searchRequestList.
                searchDocumentFromResult = searchRequestList(selectIndexInList(selectIndex))
                Dim newDocInventoryID As Integer = searchDocumentFromResult.DocumentToInventoryID
                ' Each new transfer belongs to the request's destination inventory and draws its
                ' ID there.
                Dim newDocID As Integer = POSDBSQLFront.POSDocumentIDSQL.GetNewDocumentID(clsVariable.DocDBUtil, clsVariable.DocConn, docTrans, clsVariable.HeadOrBranch, newDocInventoryID)

                InventorySQL.CreateNewDocument(clsVariable.DocDBUtil, clsVariable.DocConn, docTrans, clsVariable.dtDocumentField, newDocID, newDocInventoryID, searchDocumentFromResult.DocumentToInventoryID, searchDocumentFromResult.DocumentInventoryID, searchDocumentFromResult.DocumentFromInventoryID, _
                                  transferDocumentTypeID, 1, documentDateText, searchDocumentFromResult.DocumentID, searchDocumentFromResult.DocumentShopID, 0, 0, 0, 0, _
                                  "NULL", searchDocumentFromResult.DocumentNote, dateTimeNowText, clsVariable.DocCurrentStaffData.iStaffID)

                ' Numbers the new transfer inside the same transaction, with the final flag False
                ' where saving an adjustment passes True.
                InventorySQL.InsertDocumentHeader(clsVariable.DocDBUtil, clsVariable.DocConn, docTrans, _
                                     newDocID, newDocInventoryID, transferDocumentTypeID, transferDocumentDate, _
                                     clsVariable.DocYearSettingType, clsVariable.DocLangID, False)

                ' Marks the source request as referred by the current staff member, with the
                ' server timestamp.
                InventorySQL.ReferedDocument(clsVariable.DocDBUtil, clsVariable.DocConn, docTrans, searchDocumentFromResult.DocumentID, searchDocumentFromResult.DocumentShopID, _
                                clsVariable.DocCurrentStaffData.iStaffID, 0, dateTimeNowText, clsVariable.HasIsUpdateDocDetailField)


                ' Records the pairing of request and new transfer that the detail step reads
                ' afterwards.
                InventorySQL.InsertDataIntoMatchingSelectDocumentTempTable(clsVariable.DocDBUtil, clsVariable.DocConn, docTrans, clsVariable.DocCurrentStaffData.iStaffID, _
                                                              searchDocumentFromResult.DocumentID, searchDocumentFromResult.DocumentShopID, _
                                                              searchDocumentFromResult.DocumentRefID, searchDocumentFromResult.DocumentRefShopID, _
                                                              newDocID, newDocInventoryID, documentDateText)
            Next
            ' Builds the details of every new transfer from the temp table in one pass after all
            ' headers exist.
            InventorySQL.CreateDocDetailBaseOnGroupOfDocument(clsVariable.DocDBUtil, clsVariable.DocConn, docTrans, clsVariable.DocCurrentStaffData.iStaffID, False, False)

            docTrans.Commit()
        Catch ex As Exception
            resultText = ex.ToString()

            docTrans.Rollback()

            ' The temp table is dropped after both rollback and commit, so each call starts from a
            ' fresh one.
            InventorySQL.DropMatchingSelectDocumentTempTable(clsVariable.DocDBUtil, clsVariable.DocConn, clsVariable.DocCurrentStaffData.iStaffID)

            Return False
        End Try
        InventorySQL.DropMatchingSelectDocumentTempTable(clsVariable.DocDBUtil, clsVariable.DocConn, clsVariable.DocCurrentStaffData.iStaffID)

        resultText = ""
        Return True
    End Function
#End Region

#Region "Check Material in Stock with Multiple"
    Public Function MultipleDocument_CheckMaterialInStockEnoughForTransferDocument(selectIndexInList As Integer(), searchTransferList As List(Of SearchDocumentResult_Data), ByRef dtNotEnoughStockDetail As DataTable) As Boolean
        Dim lastCheckDate As Date = Date.MinValue

        ' Fills the staff-keyed temp table, then runs one stock check for all the listed
        ' transfers.
        InventorySQL.CreateMatchingSelectDocumentTempTable(clsVariable.DocDBUtil, clsVariable.DocConn, clsVariable.DocCurrentStaffData.iStaffID)

        Dim searchDocumentFromResult As SearchDocumentResult_Data
        ' Every entry in searchTransferList is registered, outside any transaction, with 0 for the
        ' target document ID and inventory.
        For selectIndex As Integer = 0 To searchTransferList.Count - 1
            searchDocumentFromResult = searchTransferList(selectIndex)

            InventorySQL.InsertDataIntoMatchingSelectDocumentTempTable(clsVariable.DocDBUtil, clsVariable.DocConn, clsVariable.DocCurrentStaffData.iStaffID, _
                                                          searchDocumentFromResult.DocumentID, searchDocumentFromResult.DocumentShopID, _
                                                          searchDocumentFromResult.DocumentRefID, searchDocumentFromResult.DocumentRefShopID, _
                                                          0, 0)
            ' Keeps the latest document date. For example, dates on the 3rd, 7th and 5th leave the
            ' 7th as the date for the stock check.
            If lastCheckDate < searchDocumentFromResult.DocumentDate Then
                lastCheckDate = searchDocumentFromResult.DocumentDate
            End If
        Next
        searchDocumentFromResult = searchTransferList(0)
        Dim checkDateText As String
        ' If every date was Date.MinValue, the local machine's current date is used instead.
        If lastCheckDate = Date.MinValue Then
            checkDateText = FormatDateForMySQL(Now.Date)
        Else
            checkDateText = FormatDateForMySQL(lastCheckDate)
        End If
        ' Checks stock as of that date for the first entry's inventory and fills
        ' dtNotEnoughStockDetail with any shortfall. The Boolean result of the check is returned
        ' as is.
        Return InventorySQL.CheckMaterialInStockAndCalculateAveragePricePerUnitForTransfer(clsVariable.DocDBUtil, clsVariable.DocConn, _
                                                   0, _
                                                   0, _
                                                   checkDateText, searchDocumentFromResult.DocumentInventoryID, _
                                                   clsVariable.DocCurrentStaffData.iStaffID, True, False, True, dtNotEnoughStockDetail)
    End Function   'Use for RO too
#End Region

#Region "Approve Transfer Document"
    Public Function MultipleDocument_ApproveTransferDocument(selectIndexInList As Integer(), searchTransferList As List(Of SearchDocumentResult_Data), ByRef resultText As String) As Boolean
        ' Delegates to the overload with the current staff member as approver.
        Return MultipleDocument_ApproveTransferDocument(selectIndexInList, searchTransferList, clsVariable.DocCurrentStaffData.iStaffID, resultText)
    End Function   'Use for RO too

#End Region

#End Region

End Class
