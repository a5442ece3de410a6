' Approves stored inventory documents by moving their status forward and updating their detail
' lines, with four variants that differ by document form. Each variant works the same way:
' preparation calls run outside any transaction, then one MySqlTransaction on clsVariable.DocConn
' holds every status, detail and reference update, and that transaction is committed or rolled
' back. Only after a successful commit is the in-memory Document_Data marked Approved and stamped
' with the staff ID and the server time. The result comes back as a Boolean: resultText holds the
' exception text on failure and is set to an empty string on success. Some variants also create
' new documents inside the same transaction, or change documents that refer to this one or that it
' refers to.
Imports System.Data
Imports POSMySQL
Imports MySql.Data.MySqlClient
Imports System.Data.OleDb

Partial Module DocumentModule

#Region "ApproveDocumentData"
    ''' <summary>
    ''' Approves a transfer-form document in one serializable transaction. When the approval is not
    ''' part of a batch, it can then send the document to the destination branch online. docData is
    ''' ByRef, and its status, dates and approver are updated only after the commit and any online
    ''' send have both succeeded.
    ''' </summary>
    Friend Function ApproveRequestTransferDocumentData(ByVal clsVariable As ClassGlobalVariable, ByRef docData As Document_Data, ByVal documentDate As Date, ByVal approveStaffID As Integer _
                                                , ByVal isApproveFromDocumentBatch As Boolean, ByRef resultText As String) As Boolean
        ' This is True only when the form is TransferWithCost and the MaterialDefaultTransferPrice
        ' table exists in the document database. The check runs before the transaction, so the
        ' step inside it can skip that update on databases without the table.
        Dim isUpdateNetPriceMaterialDefaultTransferPrice As Boolean
        If docData.DocumentForm = Document_Data.DocumentFormType.Form_TransferWithCost Then
            If Not POSDBSQLFront.POSUtilSQL.IsTableExist(clsVariable.DocDBUtil, clsVariable.DocConn, "MaterialDefaultTransferPrice") Then
                isUpdateNetPriceMaterialDefaultTransferPrice = False
            Else
                isUpdateNetPriceMaterialDefaultTransferPrice = True
            End If
        Else
            isUpdateNetPriceMaterialDefaultTransferPrice = False
        End If

        ' approvedDate is server time and feeds both the log timestamp and docData.ApproveDate.
        ' approveDate is the caller's documentDate formatted for MySQL. The two names differ by
        ' one letter and must not be swapped.
        Dim approvedDate As Date = POSDBSQLFront.POSUtilSQL.GetServerCurrentDateTime(clsVariable.DocDBUtil, clsVariable.DocConn)
        Dim logDateTime As String = pRoMiSeUtil.pRoMiSeUtil.FormatDateTimeForMySQL(approvedDate)
        Dim approveDate As String = pRoMiSeUtil.pRoMiSeUtil.FormatDateForMySQL(documentDate)

        ' Stores the VAT for this document's inventory in the shared clsVariable state. The
        ' generated receive document written inside the transaction takes this value.
        clsVariable.DefaultShopVAT = InventorySQL.GetShopVAT(clsVariable.DocDBUtil, clsVariable.DocConn, docData.DocumentInventoryID)

        ' This call runs before the transaction below begins and is not given it. A False result
        ' stops the approval with resultText as that call filled it, and no transaction is
        ' started.
        If UpdateAvgCostIntoDocDetailWhenApproveDocument(clsVariable, docData.DocumentID, docData.DocumentShopID, docData.DocumentType, documentDate, docData.DocumentInventoryID, False, resultText) = False Then
            Return False

        End If

        ' Only this function asks for Serializable isolation; the other approval functions here
        ' use the connection's default level.
        Dim trans As MySqlTransaction = clsVariable.DocConn.BeginTransaction(IsolationLevel.Serializable)

        Try
            Select Case docData.DocumentForm
                Case Document_Data.DocumentFormType.Form_Transfer, Document_Data.DocumentFormType.Form_TransferWithCost
                    If docData.DocumentForm = Document_Data.DocumentFormType.Form_Transfer Then
                        ' Only the plain transfer form clears the per-staff temporary pricing
                        ' table; the with-cost form skips this call.
                        InventorySQL.DropTempTableForCalculatePriceForTransfer(clsVariable.DocDBUtil, clsVariable.DocConn, trans, approveStaffID)
                    End If

                    '-------------------- 2013/04/10 ------------------
                    If docData.DocumentInventoryID = 1 Then
                        ' This runs only when DocumentInventoryID is 1. The transfer property's
                        ' AutoDRO type is passed in, and if approval later fails, the catch block
                        ' deletes any AutoDROFromTransfer documents that refer to this one.
                        AutoCreateDROForTransferDocument(clsVariable, trans, docData.DocumentTransferProperty.AutoDROTypeWhenApproveTransfer, docData, logDateTime)
                    End If

                    ' When this document refers to another, the referred document is finished once
                    ' no material amount is left on it; otherwise its status is left alone. The
                    ' Finished status is copied into docData so that the later online send passes
                    ' the new reference status.
                    If docData.DocumentRefID > 0 Then
                        If InventorySQL.TestReferedDocumentHasMaterialAmountLeft(clsVariable.DocDBUtil, clsVariable.DocConn, trans, docData.DocumentRefID, docData.DocumentRefShopID, approveStaffID) Then
                        Else
                            InventorySQL.FinishDocument(clsVariable.DocDBUtil, clsVariable.DocConn, trans, docData.DocumentRefID, docData.DocumentRefShopID, logDateTime, clsVariable.HasIsUpdateDocDetailField)
                            docData.DocumentRefStatus = Document_Data.DocumentStatusType.Finished
                        End If
                    End If

                    ' With AutoConvertTransferToRO on, a second document of form ROFromTransfer is
                    ' created for the destination inventory and approved in the same transaction.
                    ' It therefore commits or rolls back together with the transfer.
                    If clsVariable.AutoConvertTransferToRO Then
                        Dim toInventoryID As Integer
                        Dim newDocumentID As Integer
                        toInventoryID = docData.DocumentToInventoryID
                        ' The new document ID is allocated inside the transaction, using
                        ' HeadOrBranch and the destination inventory.
                        newDocumentID = POSDBSQLFront.POSDocumentIDSQL.GetNewDocumentID(clsVariable.DocDBUtil, clsVariable.DocConn, trans, clsVariable.HeadOrBranch, toInventoryID)

                        ' Copies the whole transfer into the new document. The destination
                        ' inventory ID fills three argument positions, and this document's ID,
                        ' shop and batch are recorded as the origin.
                        InventorySQL.CreateNewDocumentBaseOnWholeDocument(clsVariable.DocDBUtil, clsVariable.DocConn, trans, clsVariable.dtDocumentField, clsVariable.dtDocDetailField _
                            , newDocumentID, toInventoryID, docData.DocumentToInventoryID, docData.DocumentToInventoryID, docData.DocumentInventoryID, Document_Data.DocumentFormType.Form_ROFromTransfer, docData.GoToDocumentType _
                            , 0, "", logDateTime, approveStaffID, docData.DocumentID, docData.DocumentShopID, docData.DocumentBatchID, docData.DocumentBatchShopID, False, False, False, True)

                        ' The header uses docData.DocumentDate as it was before this call, not the
                        ' documentDate parameter; docData only takes documentDate after the
                        ' commit.
                        InventorySQL.InsertDocumentHeader(clsVariable.DocDBUtil, clsVariable.DocConn, trans, newDocumentID, toInventoryID, docData.GoToDocumentType, docData.DocumentDate, clsVariable.DocYearSettingType, clsVariable.DocLangID, False)

                        InventorySQL.UpdateRequestOrTransferOrRODocument(clsVariable.DocDBUtil, clsVariable.DocConn, trans, newDocumentID, toInventoryID, pRoMiSeUtil.pRoMiSeUtil.FormatDateForMySQL(docData.DocumentDate), "Auto Generate From Transfer Document" _
                                                                       , docData.DocumentToInventoryID, docData.DocumentToInventoryID, "", 0, clsVariable.DefaultShopVAT, "NULL", logDateTime, approveStaffID)
                        InventorySQL.ApproveDocument(clsVariable.DocDBUtil, clsVariable.DocConn, trans, newDocumentID, toInventoryID, approveDate, approveStaffID, logDateTime, clsVariable.HasIsUpdateDocDetailField)

                        ' Last order amounts for the generated document are recorded against the
                        ' destination inventory, with the type chosen for the ROFromTransfer form.
                        InventorySQL.UpdateMaterialLastOrderAmount(clsVariable.DocDBUtil, clsVariable.DocConn, trans, newDocumentID, toInventoryID, ReturnDocumentTypeForLastOrderAmount(Document_Data.DocumentFormType.Form_ROFromTransfer, docData.GoToDocumentType), docData.DocumentToInventoryID, approveDate)
                    End If

                    '------------------End 2013/04/10 ------------------

                    If docData.DocumentForm = Document_Data.DocumentFormType.Form_TransferWithCost Then
                        ' For the with-cost form, default material prices for the destination
                        ' inventory are refreshed from this document's lines.
                        InventorySQL.UpdateMaterialDefaultPrice(clsVariable.DocDBUtil, clsVariable.DocConn, trans, docData.DocumentID, docData.DocumentShopID, docData.DocumentToInventoryID)
                    End If

            End Select

            ' These steps run for every form, not only the transfer forms: approve, drop lines
            ' whose compare amount is zero, recompute compare small amounts, then record last
            ' order amounts. The other approval functions in this module use a similar sequence.
            InventorySQL.ApproveDocument(clsVariable.DocDBUtil, clsVariable.DocConn, trans, docData.DocumentID, docData.DocumentShopID, approveDate, approveStaffID, logDateTime, clsVariable.HasIsUpdateDocDetailField)
            InventorySQL.DeleteZeroCompareAmountMaterialInDocDetail(clsVariable.DocDBUtil, clsVariable.DocConn, trans, docData.DocumentID, docData.DocumentShopID, docData.DocumentForm, True)
            InventorySQL.UpdateCompareSmallAmountInDocDetailWhenApproveDocument(clsVariable.DocDBUtil, clsVariable.DocConn, trans, docData.DocumentID, docData.DocumentShopID, False, docData.DocumentForm)

            ' The inventory for last order amounts is picked by
            ' GetInventoryIDForDocumentLastAmount from the form and the source and destination
            ' inventories. The type is picked by ReturnDocumentTypeForLastOrderAmount.
            InventorySQL.UpdateMaterialLastOrderAmount(clsVariable.DocDBUtil, clsVariable.DocConn, trans, docData.DocumentID, docData.DocumentShopID, ReturnDocumentTypeForLastOrderAmount(docData.DocumentForm, docData.DocumentType), GetInventoryIDForDocumentLastAmount(docData.DocumentForm, docData.DocumentInventoryID, docData.DocumentToInventoryID), approveDate)

            If isUpdateNetPriceMaterialDefaultTransferPrice Then
                InventorySQL.UpdateMaterialDefaultTransferPrice(clsVariable.DocDBUtil, clsVariable.DocConn, trans, docData.DocumentID, docData.DocumentShopID, docData.DocumentInventoryID, docData.DocumentToInventoryID)
            End If

            ' When the document type refreshes current stock on load, the extra text fields held
            ' in memory are written back. A line whose ExtraText1 is empty is skipped, even if
            ' ExtraText2 to ExtraText5 hold text.
            If docData.DocumentTypeProperty.RefreshCurrentStockWhenLoaDocument Then
                For i As Integer = 0 To docData.DocDetailList.Count - 1
                    Dim docDetailData As DocumentDetail_Data
                    docDetailData = docData.DocDetailList.Item(i)

                    If docDetailData.ExtraText1 <> "" Then
                        InventorySQL.UpdateExtraTextInDocumentDetail(clsVariable.DocDBUtil, clsVariable.DocConn, trans, clsVariable.dtDocDetailField _
                                                                     , docData.DocumentID, docData.DocumentShopID, docDetailData.DocDetailID, docDetailData.ExtraText1 _
                                                                     , docDetailData.ExtraText2, docDetailData.ExtraText3, docDetailData.ExtraText4, docDetailData.ExtraText5, False)
                    End If

                Next
            End If

            If docData.ViewMode = Document_Data.DocumentViewMode.ViewFromNewSendMode Then
                ' Documents opened from the new-send view have their new-send flag reset to 0,
                ' recorded with the approving staff and the log time.
                InventorySQL.UpdateNewSendStatus(clsVariable.DocDBUtil, clsVariable.DocConn, trans, docData.DocumentID, docData.DocumentShopID, 0, approveStaffID, logDateTime)
            End If

            Select Case docData.DocumentForm
                Case Document_Data.DocumentFormType.Form_Transfer, Document_Data.DocumentFormType.Form_TransferWithCost
                    ' A transfer with destination inventory 0 is marked as received by the
                    ' approving staff straight away.
                    If docData.DocumentToInventoryID = 0 Then
                        InventorySQL.UpdateDocumentReceiveBy(clsVariable.DocDBUtil, clsVariable.DocConn, trans, docData.DocumentID, docData.DocumentShopID, approveStaffID, 0, logDateTime, approveStaffID, True)
                    End If

            End Select


            trans.Commit()

        Catch ex As Exception
            ' resultText receives the full exception text. After rollback, the same text, prefixed
            ' with the document and shop IDs, is stored through InsertErrorDetail.
            resultText = ex.ToString()
            trans.Rollback()


            Dim errorMsg As String = "Error When Approve Document : DocumentID = " & docData.DocumentID & ", ShopID = " & docData.DocumentShopID & _
                vbLf & ex.ToString()

            POSDBSQLFront.POSUtilSQL.InsertErrorDetail(clsVariable.DocDBUtil, clsVariable.DocConn, errorMsg)

            ' This cleanup runs after rollback and is not given a transaction. It deletes
            ' documents of form AutoDROFromTransfer that refer to this one whenever the transfer
            ' has a nonzero AutoDRO type.
            If docData.DocumentTransferProperty.AutoDROTypeWhenApproveTransfer <> 0 Then
                InventorySQL.DeleteDocumentThatReferFromThisDocument(clsVariable.DocDBUtil, clsVariable.DocConn, docData.DocumentID, docData.DocumentShopID, Document_Data.DocumentFormType.Form_AutoDROFromTransfer)
            End If

            Return False

        End Try

        ' Online sending is skipped for batch approvals, for documents viewed from new-send mode
        ' and when there is no destination inventory. RequestTransfer is accepted here, although
        ' the form-specific steps inside the transaction only cover the two transfer forms.
        If isApproveFromDocumentBatch = False Then
            Select Case docData.DocumentForm
                Case Document_Data.DocumentFormType.Form_Transfer, Document_Data.DocumentFormType.Form_RequestTransfer
                    If clsVariable.DocumentApproveOnline And docData.ViewMode <> Document_Data.DocumentViewMode.ViewFromNewSendMode And docData.DocumentToInventoryID > 0 Then      'Send document to branch online

                        ' The send happens after the approval has been committed. If it fails,
                        ' this document and the document it refers to are both set back to Edited
                        ' in a fresh serializable transaction. Any error during that reset is
                        ' swallowed.
                        If SendDocumentOnline(clsVariable, True, docData.DocumentID, docData.DocumentShopID, docData.DocumentType, docData.DocumentRefID, docData.DocumentRefShopID _
                                                      , docData.DocumentInventoryID, docData.DocumentToInventoryID, docData.DocumentRefStatus, resultText) = False Then

                            trans = clsVariable.DocConn.BeginTransaction(IsolationLevel.Serializable)

                            Try
                                'Set back to document status
                                InventorySQL.UpdateDocumentStatus(clsVariable.DocDBUtil, clsVariable.DocConn, trans, docData.DocumentID, docData.DocumentShopID, Document_Data.DocumentStatusType.Edited, logDateTime, approveStaffID)
                                InventorySQL.UpdateDocumentStatus(clsVariable.DocDBUtil, clsVariable.DocConn, trans, docData.DocumentRefID, docData.DocumentRefShopID, Document_Data.DocumentStatusType.Edited, logDateTime, approveStaffID)
                                trans.Commit()
                            Catch ex2 As Exception
                                trans.Rollback()
                            End Try

                            ' Returning here leaves docData's status, date and approver as they
                            ' were before the call, with resultText as SendDocumentOnline left it.
                            Return False
                        End If
                    End If
            End Select
        End If

        ' In-memory changes happen only on the success path, after the commit and after any online
        ' send.
        RemoveZeroAmountMaterialFromDocDetailList(docData)

        docData.DocumentStatus = Document_Data.DocumentStatusType.Approved

        ' docData takes the caller's documentDate only now; every earlier step that read
        ' docData.DocumentDate saw the value from before this call.
        docData.DocumentDate = documentDate
        docData.ApproveDocStaffID = approveStaffID
        docData.ApproveDate = approvedDate
        docData.ChangeUpdateDate = False

        resultText = ""

        Return True

    End Function

    ''' <summary>
    ''' Approves a document together with an optional yield document, sharing one transaction at
    ''' default isolation. On failure it rolls back and returns the exception text, without the
    ''' error logging used by the transfer variant.
    ''' </summary>
    Friend Function ApproveDirectRODocumentData(ByVal clsVariable As ClassGlobalVariable, ByRef docData As Document_Data, ByVal documentDate As Date, ByVal approveStaffID As Integer _
                                                , ByRef resultText As String) As Boolean

        If UpdateAvgCostIntoDocDetailWhenApproveDocument(clsVariable, docData.DocumentID, docData.DocumentShopID, docData.DocumentType, documentDate, docData.DocumentInventoryID, False, resultText) = False Then
            Return False
        End If

        Dim yieldDocumentID As Integer = 0
        Dim yieldDocumentShopID As Integer = 0
        ' The yield document is created by a call made before the transaction begins and not given
        ' it. Its IDs stay 0 when the document type names no yield type.
        If docData.DocumentTypeProperty.YieldDocumentTypeIDWhenApprove <> 0 Then

            If CreateYieldDocumentWhenApproveDocument(clsVariable, docData, documentDate, yieldDocumentID, yieldDocumentShopID, resultText) = False Then
                Return False
            End If
        End If

        Dim approvedDate As Date = POSDBSQLFront.POSUtilSQL.GetServerCurrentDateTime(clsVariable.DocDBUtil, clsVariable.DocConn)
        Dim logDateTime As String = pRoMiSeUtil.pRoMiSeUtil.FormatDateTimeForMySQL(approvedDate)
        Dim approveDate As String = pRoMiSeUtil.pRoMiSeUtil.FormatDateForMySQL(documentDate)

        Dim trans As MySqlTransaction = clsVariable.DocConn.BeginTransaction()

        Try


            InventorySQL.ApproveDocument(clsVariable.DocDBUtil, clsVariable.DocConn, trans, docData.DocumentID, docData.DocumentShopID, approveDate, approveStaffID, logDateTime, clsVariable.HasIsUpdateDocDetailField)

            ' The yield document is approved only when both its ID and its shop ID came back
            ' nonzero.
            If yieldDocumentID <> 0 And yieldDocumentShopID <> 0 Then
                InventorySQL.ApproveDocument(clsVariable.DocDBUtil, clsVariable.DocConn, trans, yieldDocumentID, yieldDocumentShopID, approveDate, approveStaffID, logDateTime, clsVariable.HasIsUpdateDocDetailField)
            End If

            InventorySQL.DeleteZeroCompareAmountMaterialInDocDetail(clsVariable.DocDBUtil, clsVariable.DocConn, trans, docData.DocumentID, docData.DocumentShopID, docData.DocumentForm, True)

            ' Default material prices are refreshed for this document's own inventory; the
            ' transfer variant does this only for the with-cost form and only for the destination
            ' inventory.
            InventorySQL.UpdateMaterialDefaultPrice(clsVariable.DocDBUtil, clsVariable.DocConn, trans, docData.DocumentID, docData.DocumentShopID, docData.DocumentInventoryID)

            InventorySQL.UpdateCompareSmallAmountInDocDetailWhenApproveDocument(clsVariable.DocDBUtil, clsVariable.DocConn, trans, docData.DocumentID, docData.DocumentShopID, False, docData.DocumentForm)

            InventorySQL.UpdateMaterialLastOrderAmount(clsVariable.DocDBUtil, clsVariable.DocConn, trans, docData.DocumentID, docData.DocumentShopID, ReturnDocumentTypeForLastOrderAmount(docData.DocumentForm, docData.DocumentType), GetInventoryIDForDocumentLastAmount(docData.DocumentForm, docData.DocumentInventoryID, docData.DocumentToInventoryID), approveDate)

            ' This call receives the transaction, so its stock-count changes commit or roll back
            ' with the approval.
            SetMaterialInStockCountWhenApproveRODocument(clsVariable, trans, docData)

            trans.Commit()

        Catch ex As Exception
            resultText = ex.ToString()
            trans.Rollback()

            Return False

        End Try

        ' docData is changed only after a successful commit; on failure it keeps its earlier
        ' status.
        RemoveZeroAmountMaterialFromDocDetailList(docData)

        docData.DocumentStatus = Document_Data.DocumentStatusType.Approved

        docData.ApproveDocStaffID = approveStaffID

        docData.DocumentDate = documentDate
        docData.ApproveDate = approvedDate
        docData.ChangeUpdateDate = False

        resultText = ""

        Return True

    End Function

    ''' <summary>
    ''' Sets this document's status from the DR and PRWithNet documents that refer to it. It then
    ''' reprices the detail lines of those referring documents from this document's per-unit net
    ''' prices, and finishes or part-marks an RO document that this one refers to. There is no date
    ''' parameter: docData.DocumentDate is used as the approval date and is not reassigned.
    ''' </summary>
    Friend Function ApprovePODocumentData(ByVal clsVariable As ClassGlobalVariable, ByRef docData As Document_Data, ByVal approveStaffID As Integer _
                                          , ByRef resultText As String) As Boolean

        Dim sql As String

        ' Despite its name, this holds no SQL: it is a comma-separated list of the DR and
        ' PRWithNet form values, passed as a filter to both reference lookups.
        sql = CStr(Document_Data.DocumentFormType.Form_DR) & ", " & CStr(Document_Data.DocumentFormType.Form_PRWithNet)

        Dim dtDR, dtTemp As DataTable


        dtDR = InventorySQL.GetDocumentFromReference(clsVariable.DocDBUtil, clsVariable.DocConn, docData.DocumentID, docData.DocumentShopID, sql, "")

        Dim allDRStatus As Document_Data.DocumentStatusType
        ' With no referring documents, the status is Approved and dtTemp is an empty table, so the
        ' repricing loop is skipped.
        If dtDR.Rows.Count = 0 Then
            allDRStatus = Document_Data.DocumentStatusType.Approved

            dtTemp = New DataTable

        Else
            Dim canFinishDocument As Integer = 0
            Dim drNoCount As Integer = 0

            Dim cancelDocument As Integer = 0

            For i As Integer = 0 To dtDR.Rows.Count - 1
                Select Case dtDR.Rows(i).Item("DocumentStatus")
                    Case Document_Data.DocumentStatusType.Cancelled
                        cancelDocument += 1
                    Case Document_Data.DocumentStatusType.Approved
                        canFinishDocument += 1
                    Case Else
                        drNoCount += 1
                End Select
            Next

            ' Worked cases: three approved rows give Finished, and three cancelled rows give
            ' Approved. Two approved rows and one edited row give drNoCount 1 and Partial. Two
            ' approved rows and one cancelled row give drNoCount 0 and fall through to Approved.
            If canFinishDocument = dtDR.Rows.Count Then
                allDRStatus = Document_Data.DocumentStatusType.Finished
            ElseIf cancelDocument = dtDR.Rows.Count Then
                allDRStatus = Document_Data.DocumentStatusType.Approved
            ElseIf drNoCount > 0 Then
                allDRStatus = Document_Data.DocumentStatusType.Partial
            Else
                allDRStatus = Document_Data.DocumentStatusType.Approved
            End If


            ' dtTemp holds the detail rows of all referring documents; the repricing loop matches
            ' them by ProductID.
            dtTemp = InventorySQL.GetAllDocumentDetailFromReference(clsVariable.DocDBUtil, clsVariable.DocConn, docData.DocumentID, docData.DocumentShopID, sql, "")

        End If

        Dim isReferedToRODocument As Boolean
        Dim dtRODocument As DataTable
        isReferedToRODocument = False
        ' Both the reference ID and the reference shop must be nonzero. The referred document
        ' counts as an RO only when its DocumentTypeID equals the Form_RO value.
        If docData.DocumentRefID <> 0 And docData.DocumentRefShopID <> 0 Then
            dtRODocument = InventorySQL.GetDocument(clsVariable.DocDBUtil, clsVariable.DocConn, docData.DocumentRefID, docData.DocumentRefShopID, clsVariable.DocLangID)

            If dtRODocument.Rows.Count > 0 Then
                If dtRODocument.Rows(0).Item("DocumentTypeID") = Document_Data.DocumentFormType.Form_RO Then
                    isReferedToRODocument = True
                End If

            End If
        End If

        Dim approvedDate As Date = POSDBSQLFront.POSUtilSQL.GetServerCurrentDateTime(clsVariable.DocDBUtil, clsVariable.DocConn)
        Dim logDateTime As String = pRoMiSeUtil.pRoMiSeUtil.FormatDateTimeForMySQL(approvedDate)
        Dim approveDate As String = pRoMiSeUtil.pRoMiSeUtil.FormatDateForMySQL(docData.DocumentDate)

        Dim trans As MySqlTransaction = clsVariable.DocConn.BeginTransaction()

        Try


            ' Exactly one of approve, finish or mark-as-referred runs, chosen by allDRStatus. In
            ' memory, docData is still set to Approved after the commit, whichever of the three
            ' ran.
            Select Case allDRStatus
                Case Document_Data.DocumentStatusType.Approved
                    InventorySQL.ApproveDocument(clsVariable.DocDBUtil, clsVariable.DocConn, trans, docData.DocumentID, docData.DocumentShopID, approveDate, approveStaffID, logDateTime, clsVariable.HasIsUpdateDocDetailField)
                Case Document_Data.DocumentStatusType.Finished
                    InventorySQL.FinishDocument(clsVariable.DocDBUtil, clsVariable.DocConn, trans, docData.DocumentID, docData.DocumentShopID, logDateTime, clsVariable.HasIsUpdateDocDetailField)
                Case Document_Data.DocumentStatusType.Partial
                    InventorySQL.ReferedDocument(clsVariable.DocDBUtil, clsVariable.DocConn, trans, docData.DocumentID, docData.DocumentShopID, approveStaffID, 0, logDateTime, clsVariable.HasIsUpdateDocDetailField)
            End Select

            ' Unlike the transfer variant, the new-send flag is reset for every document, whatever
            ' its view mode, and no staff or time is passed.
            InventorySQL.UpdateNewSendStatus(clsVariable.DocDBUtil, clsVariable.DocConn, trans, docData.DocumentID, docData.DocumentShopID, 0)
            InventorySQL.DeleteZeroCompareAmountMaterialInDocDetail(clsVariable.DocDBUtil, clsVariable.DocConn, trans, docData.DocumentID, docData.DocumentShopID, docData.DocumentForm, True)

            InventorySQL.UpdateCompareSmallAmountInDocDetailWhenApproveDocument(clsVariable.DocDBUtil, clsVariable.DocConn, trans, docData.DocumentID, docData.DocumentShopID, False, docData.DocumentForm)

            InventorySQL.UpdateMaterialLastOrderAmount(clsVariable.DocDBUtil, clsVariable.DocConn, trans, docData.DocumentID, docData.DocumentShopID, ReturnDocumentTypeForLastOrderAmount(docData.DocumentForm, docData.DocumentType), GetInventoryIDForDocumentLastAmount(docData.DocumentForm, docData.DocumentInventoryID, docData.DocumentToInventoryID), approveDate)
            '-------------------------------------------
            ' Update Vat Amount From DR And Net Amount By Vat Type
            '------------------------------------------
            ' Update From Doc Detail From DR Doc
            '------------------------------------------
            If dtTemp.Rows.Count <> 0 Then
                ' For each line of this document whose small-unit amount and amount are both
                ' nonzero, every referring detail row for the same material is repriced.
                For Each tempDocDetail As DocumentDetail_Data In docData.DocDetailList
                    If tempDocDetail.UnitSmallAmount <> 0 And tempDocDetail.Amount <> 0 Then

                        Dim tempdrDetail As DataRow() = dtTemp.[Select]("ProductID = " & CStr(tempDocDetail.MaterialID))

                        If tempdrDetail.Length > 0 Then

                            Dim priceForOneUnitSmall As Decimal
                            Dim netPriceExcludeVAT As Decimal
                            Dim VAT As Decimal
                            Dim netPrice As Decimal

                            If tempDocDetail.UnitSmallAmount <> 0 Then
                                ' This is the price per smallest unit: a MaterialNetPrice of 100
                                ' over a UnitSmallAmount of 10 gives 10.
                                priceForOneUnitSmall = tempDocDetail.MaterialNetPrice / tempDocDetail.UnitSmallAmount
                            Else
                                priceForOneUnitSmall = 0
                            End If

                            For i As Integer = 0 To tempdrDetail.Length - 1
                                If tempdrDetail(i)("ProductAmount") <> 0 Then

                                    ' Worked example: a referring row with UnitSmallAmount 4 gives
                                    ' netPriceExcludeVAT 40, and at a shop VAT of 7 the VAT is
                                    ' 2.8. For VATExc, netPrice becomes 42.8, and with
                                    ' ProductAmount 2 the stored unit netPrice is 21.4. For
                                    ' VATInc, the VAT is still computed on 40 but not added, so
                                    ' the stored unit price is 20.
                                    netPriceExcludeVAT = priceForOneUnitSmall * tempdrDetail(i)("UnitSmallAmount")

                                    Select Case tempDocDetail.MaterialVATType
                                        Case keyMaterialVATType.NoVAT
                                            VAT = 0
                                        Case keyMaterialVATType.VATInc, keyMaterialVATType.VATExc
                                            ' This uses clsVariable.DefaultShopVAT as it was last
                                            ' set elsewhere; this function does not refresh that
                                            ' field.
                                            VAT = (netPriceExcludeVAT * clsVariable.DefaultShopVAT) / 100
                                    End Select

                                    netPrice = netPriceExcludeVAT
                                    If tempDocDetail.MaterialVATType = keyMaterialVATType.VATExc Then
                                        netPrice = netPrice + VAT

                                    End If

                                    netPrice = netPrice / tempdrDetail(i)("ProductAmount")

                                Else
                                    ' Rows with a zero ProductAmount get all-zero prices, which
                                    ' keeps the per-unit division out of the zero case.
                                    netPrice = 0
                                    netPriceExcludeVAT = 0
                                    VAT = 0

                                End If

                                ' Writes the referring row with its own amount, unit and small
                                ' amount, but with this document line's VAT type, supplier code,
                                ' delivery costs and extra fields. The computed netPrice fills two
                                ' positions, and several other numeric positions are passed as 0.
                                InventorySQL.UpdateDocumentDetail(clsVariable.DocDBUtil, clsVariable.DocConn, trans, clsVariable.dtDocDetailField _
                                                            , tempdrDetail(i)("DocumentID"), tempdrDetail(i)("ShopID") _
                                                            , tempdrDetail(i)("DocDetailID"), tempdrDetail(i)("ProductID"), tempdrDetail(i)("ProductAmount") _
                                                            , 0, 0, netPrice, 0, netPrice, VAT _
                                                            , tempDocDetail.MaterialVATType, tempdrDetail(i)("ProductUnit"), tempdrDetail(i)("UnitID") _
                                                            , tempdrDetail(i)("UnitName"), tempdrDetail(i)("UnitSmallAmount"), netPriceExcludeVAT _
                                                            , tempDocDetail.SupplierMaterialCode _
                                                            , tempDocDetail.DeliveryCost, tempDocDetail.DeliveryCost2 _
                                                            , tempDocDetail.ExtraValue1, tempDocDetail.ExtraValue2, tempDocDetail.ExtraValue3, tempDocDetail.ExtraValue4, tempDocDetail.ExtraValue5 _
                                                            , tempDocDetail.ExtraText1, tempDocDetail.ExtraText2, tempDocDetail.ExtraText3, tempDocDetail.ExtraText4, tempDocDetail.ExtraText5, False)

                                ' The price without VAT and the VAT amount are also stored as the
                                ' reference net price on the same referring row.
                                InventorySQL.UpdateReferenceNetPriceInDocDetail(clsVariable.DocDBUtil, clsVariable.DocConn, trans, tempdrDetail(i)("DocumentID"), tempdrDetail(i)("ShopID") _
                                                                                , tempdrDetail(i)("DocDetailID"), netPriceExcludeVAT, VAT, False)

                            Next
                        End If
                    End If
                Next
            End If

            ' The referred RO is finished when no material amount is left on it, and otherwise set
            ' to Partial. Only the Finished case is copied into docData.DocumentRefStatus.
            If isReferedToRODocument Then
                If Not InventorySQL.TestReferedDocumentHasMaterialAmountLeft(clsVariable.DocDBUtil, clsVariable.DocConn, trans, docData.DocumentRefID, docData.DocumentRefShopID, approveStaffID) Then
                    InventorySQL.FinishDocument(clsVariable.DocDBUtil, clsVariable.DocConn, trans, docData.DocumentRefID, docData.DocumentRefShopID, logDateTime, clsVariable.HasIsUpdateDocDetailField)
                    docData.DocumentRefStatus = Document_Data.DocumentStatusType.Finished
                Else
                    InventorySQL.UpdateDocumentStatus(clsVariable.DocDBUtil, clsVariable.DocConn, trans, docData.DocumentRefID, docData.DocumentRefShopID, Document_Data.DocumentStatusType.Partial, logDateTime, approveStaffID)
                End If
            End If

            trans.Commit()

        Catch ex As Exception
            resultText = ex.ToString()
            trans.Rollback()

            Return False

        End Try


        RemoveZeroAmountMaterialFromDocDetailList(docData)
        docData.DocumentStatus = Document_Data.DocumentStatusType.Approved

        docData.ApproveDocStaffID = approveStaffID
        docData.ApproveDate = approvedDate
        docData.ChangeUpdateDate = False

        resultText = ""

        Return True

    End Function

    ''' <summary>
    ''' Approves a document and, in the same transaction, creates a new Form_PO document in the same
    ''' inventory and links the two. Each document's remark then points to the other's number.
    ''' </summary>
    Friend Function ApproveROCreatePODocumentData(ByVal clsVariable As ClassGlobalVariable, ByRef docData As Document_Data, ByVal documentDate As Date, ByVal approveStaffID As Integer _
                                                  , ByRef resultText As String) As Boolean


        ' This call runs before and outside the transaction. A False result returns straight away
        ' with resultText as it filled it.
        If UpdateAvgCostIntoDocDetailWhenApproveDocument(clsVariable, docData.DocumentID, docData.DocumentShopID, docData.DocumentType, documentDate, docData.DocumentInventoryID, False, resultText) = False Then
            Return False
        End If

        Dim approvedDate As Date = POSDBSQLFront.POSUtilSQL.GetServerCurrentDateTime(clsVariable.DocDBUtil, clsVariable.DocConn)
        Dim logDateTime As String = pRoMiSeUtil.pRoMiSeUtil.FormatDateTimeForMySQL(approvedDate)
        Dim approveDate As String = pRoMiSeUtil.pRoMiSeUtil.FormatDateForMySQL(documentDate)

        Dim trans As MySqlTransaction = clsVariable.DocConn.BeginTransaction()

        Try

            InventorySQL.ApproveDocument(clsVariable.DocDBUtil, clsVariable.DocConn, trans, docData.DocumentID, docData.DocumentShopID, approveDate, approveStaffID, logDateTime, clsVariable.HasIsUpdateDocDetailField)
            InventorySQL.DeleteZeroCompareAmountMaterialInDocDetail(clsVariable.DocDBUtil, clsVariable.DocConn, trans, docData.DocumentID, docData.DocumentShopID, docData.DocumentForm, True)

            InventorySQL.UpdateCompareSmallAmountInDocDetailWhenApproveDocument(clsVariable.DocDBUtil, clsVariable.DocConn, trans, docData.DocumentID, docData.DocumentShopID, False, docData.DocumentForm)

            InventorySQL.UpdateMaterialLastOrderAmount(clsVariable.DocDBUtil, clsVariable.DocConn, trans, docData.DocumentID, docData.DocumentShopID, ReturnDocumentTypeForLastOrderAmount(docData.DocumentForm, docData.DocumentType), GetInventoryIDForDocumentLastAmount(docData.DocumentForm, docData.DocumentInventoryID, docData.DocumentToInventoryID), approveDate)

            ' Stock counts are set inside the transaction, before the new document is created, so
            ' a failure in any later step also rolls them back.
            SetMaterialInStockCountWhenApproveRODocument(clsVariable, trans, docData)

            Dim inventoryID As Integer = docData.DocumentInventoryID

            ' The new ID is allocated inside the transaction for this document's own inventory, so
            ' the ID is released along with everything else on rollback.
            Dim newDocumentID As Integer = POSDBSQLFront.POSDocumentIDSQL.GetNewDocumentID(clsVariable.DocDBUtil, clsVariable.DocConn, trans, clsVariable.HeadOrBranch, inventoryID)

            ' The new document copies this whole document as Form_PO with
            ' docData.GoToDocumentType, and records this document's ID, shop and batch as its
            ' origin.
            InventorySQL.CreateNewDocumentBaseOnWholeDocument(clsVariable.DocDBUtil, clsVariable.DocConn, trans, clsVariable.dtDocumentField, clsVariable.dtDocDetailField _
                                                          , newDocumentID, inventoryID, docData.DocumentInventoryID, docData.DocumentInventoryID, docData.DocumentInventoryID, Document_Data.DocumentFormType.Form_PO, docData.GoToDocumentType _
                                                          , 1, "", logDateTime, approveStaffID, docData.DocumentID, docData.DocumentShopID, docData.DocumentBatchID, docData.DocumentBatchShopID, False, False, False, False)

            ' Called with True, InsertDocumentHeader returns the new document's number, which is
            ' used for both remarks below.
            Dim newDocumentNumber As String = InventorySQL.InsertDocumentHeader(clsVariable.DocDBUtil, clsVariable.DocConn, trans, newDocumentID, inventoryID, docData.GoToDocumentType, docData.DocumentDate, clsVariable.DocYearSettingType, clsVariable.DocLangID, True)

            ' The new document's remark is language text 9 (the second argument is the fallback),
            ' followed by this document's own number.
            Dim newDocumentRemark As String = POSInventoryLangModule.POSInventoryLangModule.GetLanguageText(clsVariable.dtLangData, clsVariable.DocLangID, 9, "เอกสารสั่งซื้ออ้างอิงจากเอกสารรับเลขที่") & " " & docData.DocumentNumber

            InventorySQL.UpdateRequestOrTransferOrRODocument(clsVariable.DocDBUtil, clsVariable.DocConn, trans, newDocumentID, inventoryID, approveDate, newDocumentRemark _
                                                               , docData.DocumentInventoryID, docData.DocumentInventoryID, "", 0, clsVariable.DefaultShopVAT, "NULL", logDateTime, approveStaffID)

            ' Links this document to the new one, using the same log timestamp and detail-field
            ' setting as the approval.
            InventorySQL.SetDocumentReference(clsVariable.DocDBUtil, clsVariable.DocConn, trans, docData.DocumentID, docData.DocumentShopID, newDocumentID, inventoryID, logDateTime, clsVariable.HasIsUpdateDocDetailField)

            ' Example: a note of "Urgent" and a new number of PO-001 give "Urgent (<text 10>
            ' PO-001)". A blank or whitespace-only note gives just "<text 10> PO-001", and the
            ' original note is stored untrimmed.
            newDocumentNumber = POSInventoryLangModule.POSInventoryLangModule.GetLanguageText(clsVariable.dtLangData, clsVariable.DocLangID, 10, "อ้างอิงกับเอกสารสั่งซื้อเลขที่") & " " & newDocumentNumber
            If Trim(docData.DocumentNote) <> "" Then
                newDocumentNumber = docData.DocumentNote & " (" & newDocumentNumber & ")"
            End If
            InventorySQL.UpdateDocumentRemark(clsVariable.DocDBUtil, clsVariable.DocConn, trans, docData.DocumentID, docData.DocumentShopID, newDocumentNumber)
            ' docData.DocumentNote is updated here, before the commit, so the caller sees the
            ' remark stored in the database.
            docData.DocumentNote = newDocumentNumber

            trans.Commit()

        Catch ex As Exception
            resultText = ex.ToString()
            trans.Rollback()

            Return False

        End Try

        ' These in-memory updates follow the commit. DocumentDate takes the caller's documentDate,
        ' which matches the approveDate stored by the transaction.
        RemoveZeroAmountMaterialFromDocDetailList(docData)
        docData.DocumentStatus = Document_Data.DocumentStatusType.Approved
        docData.DocumentDate = documentDate
        docData.ApproveDocStaffID = approveStaffID
        docData.ApproveDate = approvedDate
        docData.ChangeUpdateDate = False

        resultText = ""

        Return True
    End Function

#End Region

End Module
