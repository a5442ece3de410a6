Partial Public Class POSInventoryJALLABEXModule

#Region "Load Adjust Document"
    ''' <summary>
    ''' Loads one adjust document of mainDocData (DocumentID adjustDocID, ShopID adjustDocShopID):
    ''' its header, its own lines (AdjustDocDetailList), the lines of the main document with every
    ''' saved or approved adjust before it (InitialDocDetailList) and the sum of all of them
    ''' (SummaryDocDetailList), with both price summaries. False with resultText when the document
    ''' does not exist or does not adjust mainDocData.
    ''' </summary>
    Private Function LoadAdjustDocumentDetail(mainDocData As Document_Data, adjustDocID As Integer, adjustDocShopID As Integer, _
                                              ByRef adjustDocData As AdjustDocument_Data, ByRef resultText As String) As Boolean
        adjustDocData = New AdjustDocument_Data
        Try
            Dim dtDoc As DataTable = InventorySQL.GetDocument(clsVariable.DocDBUtil, clsVariable.DocConn, adjustDocID, adjustDocShopID, clsVariable.DocLangID)
            If dtDoc.Rows.Count = 0 OrElse dtDoc.Rows(0)("DocumentIDRef") <> mainDocData.DocumentID OrElse dtDoc.Rows(0)("DocIDRefShopID") <> mainDocData.DocumentShopID Then
                adjustDocData.DocumentID = -1
                adjustDocData.DocumentShopID = -1
                resultText = "ไม่พบเอกสารดังกล่าว"
                Return False
            End If
            SetAdjustDocumentData(mainDocData, dtDoc.Rows(0), adjustDocData)
        Catch ex As Exception
            resultText = ex.ToString
            Return False
        End Try
        resultText = ""
        Return True
    End Function

    ''' <summary>
    ''' Fills adjustDocData from its Document row (InventorySQL.GetDocument or GetAllAdjustDocument)
    ''' and reads its lists from the database.
    ''' </summary>
    Private Sub SetAdjustDocumentData(mainDocData As Document_Data, docRow As DataRow, adjustDocData As AdjustDocument_Data)
        adjustDocData.SetDocumentTypeAndProperty(mainDocData.DocumentType, mainDocData.DocumentForm, mainDocData.AdjustDocumentType, mainDocData.MaterialGroupType)
        adjustDocData.MainDocumentTypeName = mainDocData.DocumentTypeName
        adjustDocData.MainDocumentID = mainDocData.DocumentID
        adjustDocData.MainDocumentShopID = mainDocData.DocumentShopID

        adjustDocData.DocumentID = docRow("DocumentID")
        adjustDocData.DocumentShopID = docRow("ShopID")
        ' The adjust number is kept in FromInvID (UpdateAdjustNoInAdjustDocument).
        adjustDocData.AdjustNo = docRow("FromInvID")
        adjustDocData.DocumentStatus = docRow("DocumentStatus")
        adjustDocData.IsNewDocument = (adjustDocData.DocumentStatus = 0)
        ' A document not saved yet has no number.
        If adjustDocData.DocumentStatus = 0 Then
            adjustDocData.DocumentNumber = ""
        Else
            adjustDocData.DocumentNumber = pRoMiSeUtil.pRoMiSeUtil.GetDocumentHeader(docRow("DocumentTypeHeader"), docRow("DocumentYear"), docRow("DocumentMonth"), docRow("DocumentNumber"), clsVariable.DocYearSettingType)
        End If
        If IsDBNull(docRow("DocumentDate")) = False Then
            adjustDocData.DocumentDate = docRow("DocumentDate")
        Else
            adjustDocData.DocumentDate = Nothing
        End If
        adjustDocData.DocumentInventoryID = docRow("ProductLevelID")
        If IsDBNull(docRow("Remark")) = False Then
            adjustDocData.DocumentNote = docRow("Remark")
        Else
            adjustDocData.DocumentNote = ""
        End If
        If IsDBNull(docRow("InvoiceRef")) = False Then
            adjustDocData.InvoiceRef = docRow("InvoiceRef")
        Else
            adjustDocData.InvoiceRef = ""
        End If

        ' The referenced document is the main document.
        adjustDocData.DocumentRefID = docRow("DocumentIDRef")
        adjustDocData.DocumentRefShopID = docRow("DocIDRefShopID")
        adjustDocData.DocumentRefNumber = InventorySQL.GetDocumentNumberHeader(clsVariable.DocDBUtil, clsVariable.DocConn, adjustDocData.DocumentRefID, adjustDocData.DocumentRefShopID, _
                                                                               clsVariable.DocLangID, clsVariable.DocYearSettingType, adjustDocData.DocumentRefStatus, adjustDocData.DocumentRefTypeID)

        adjustDocData.ApproveDocStaffID = docRow("ApproveBy")
        adjustDocData.TransferReceiveByStaffID = docRow("ReceiveBy")
        adjustDocData.InsertStaffID = docRow("InputBy")
        adjustDocData.UpdateStaffID = docRow("UpdateBy")
        adjustDocData.CancelStaffID = docRow("VoidBy")
        adjustDocData.InsertDate = If(IsDBNull(docRow("InsertDate")), Nothing, CDate(docRow("InsertDate")))
        adjustDocData.UpdateDate = If(IsDBNull(docRow("UpdateDate")), Nothing, CDate(docRow("UpdateDate")))
        adjustDocData.ApproveDate = If(IsDBNull(docRow("ApproveDate")), Nothing, CDate(docRow("ApproveDate")))
        adjustDocData.CancelDate = If(IsDBNull(docRow("CancelDate")), Nothing, CDate(docRow("CancelDate")))

        ' The materials follow the main document's type in the adjust's inventory.
        adjustDocData.SetSelectMaterialFromThisDocument(clsVariable, adjustDocData.DocumentInventoryID, mainDocData.DocumentType)

        AdjustDocumentDataModule.CreateInitialAdjustAndSummaryDocumentDetailDataIntoList(clsVariable, adjustDocData.InitialDocDetailList, adjustDocData.AdjustDocDetailList, adjustDocData.SummaryDocDetailList, _
                                                                                         mainDocData.DocumentID, mainDocData.DocumentShopID, mainDocData.AdjustDocumentType, _
                                                                                         adjustDocData.DocumentID, adjustDocData.DocumentShopID)
        adjustDocData.SetMaxAdjustGroupAndLinkDetail()
        adjustDocData.SetMaxAdjustDocDetailID()
        adjustDocData.CalculateAdjustDocDetailPriceSummary(clsVariable.DocDetailTotalPriceRoundType)
        ' The summary list is already the sum read from the database, so it is only totalled.
        adjustDocData.ChangeInSummaryList = True
        adjustDocData.RefreshAllDataInSummaryList(clsVariable, False)
        adjustDocData.ChangeInSummaryList = False
        adjustDocData.ChangeUpdateDate = False
    End Sub
#End Region

#Region "Display All Adjust Document"
    ''' <summary>
    ''' Builds the display of the main document and all its adjust documents: one loaded
    ''' AdjustDocument_Data per adjust document (in adjust number order, cancelled ones included),
    ''' and the grouped lines of the main document with its saved and approved adjusts
    ''' (AdjustDocDetailList). Adjust documents never saved (no date) are deleted by
    ''' GetAllAdjustDocument first. An adjust may be added only to an approved main document whose
    ''' type has an adjust type.
    ''' </summary>
    Private Function RefreshDisplayAllAdjustDocumentData(mainDocumentData As Document_Data, ByRef displayAdjustDocumentData As AdjustDocumentDisplay_Data, ByRef resultText As String) As Boolean
        displayAdjustDocumentData = New AdjustDocumentDisplay_Data
        With displayAdjustDocumentData
            .MainDocumentID = mainDocumentData.DocumentID
            .MainDocumentShopID = mainDocumentData.DocumentShopID
            .MainDocumentType = mainDocumentData.DocumentType
            .MainDocumentStatus = mainDocumentData.DocumentStatus
            .MainDocumentNumber = mainDocumentData.DocumentNumber
            .MainDocumentDate = mainDocumentData.DocumentDate
            .MainDocumentInventoryID = mainDocumentData.DocumentInventoryID
            .AdjustDocumentType = mainDocumentData.AdjustDocumentType
            .CanAddEditAdjustDocument = (mainDocumentData.AdjustDocumentType <> 0 And mainDocumentData.DocumentStatus = Document_Data.DOCUMENTSTATUS_APPROVE)
        End With
        Try
            Dim dtAdjust As DataTable = InventorySQL.GetAllAdjustDocument(clsVariable.DocDBUtil, clsVariable.DocConn, mainDocumentData.DocumentID, mainDocumentData.DocumentShopID, _
                                                                          mainDocumentData.AdjustDocumentType, clsVariable.DocLangID)
            For Each docRow As DataRow In dtAdjust.Rows
                ' The main document comes back in the same list.
                If docRow("DocumentID") = mainDocumentData.DocumentID And docRow("ShopID") = mainDocumentData.DocumentShopID Then Continue For
                Dim adjustDocData As New AdjustDocument_Data
                SetAdjustDocumentData(mainDocumentData, docRow, adjustDocData)
                displayAdjustDocumentData.AdjustDocumentDataList.Add(adjustDocData)
            Next

            AdjustDocumentDataModule.CreateAdjustDocumentDetailDataIntoList(clsVariable, displayAdjustDocumentData.AdjustDocDetailList, mainDocumentData.DocumentID, mainDocumentData.DocumentShopID, _
                                                                            mainDocumentData.AdjustDocumentType, CStr(1) & ", " & CStr(2))
        Catch ex As Exception
            resultText = ex.ToString
            Return False
        End Try
        resultText = ""
        Return True
    End Function
#End Region

End Class
