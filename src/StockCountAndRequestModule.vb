Imports pRoMiSeUtil.pRoMiSeUtil

''' <summary>
''' A stock-count-and-request document pairs a stock count of an inventory with a request of that
''' inventory to another one. The stock request ID picks both document types from
''' DocumentStockCountRequestSetting (StockCountAndRequestDocument_Data.SetStockCoundRequestProperty).
''' The request refers to the count through DocumentMultipleLink (DocumentID, ShopID and
''' DocumentTypeID of the request; ReferenceFromDocumentID, ReferenceFromShopID and
''' ReferenceDocumentTypeID of the count), the link InventorySQL.SearchStockCountAndRequestDocument
''' reads. MaterialDataList holds the materials of the count's material list together with those
''' already on either document, each in its base unit (the unit of ratio 1).
''' </summary>
Module StockCountAndRequestModule

#Region "Search, New, Load"

    ''' <summary>
    ''' Stock counts of the stock request's count type that have a linked request, as search results
    ''' of the count with the request's number as the reference number. A start or end date left
    ''' at the Date default is no bound; documentStatus -1 means every status but the temporary one.
    ''' </summary>
    Friend Function SearchStockCountAndRequestDocument(ByVal clsVariable As ClassGlobalVariable, ByVal stockRequestID As Integer, ByVal documentStatus As Integer, _
                                                       ByVal startDate As Date, ByVal endDate As Date, ByVal searchInvID As String, ByVal searchToInvID As String, _
                                                       ByVal isSearchByDeliveryDate As Boolean, ByVal includeNoDeliveryDate As Boolean) As List(Of SearchDocumentResult_Data)
        Dim stockCountDocType, requestDocType As Integer
        Dim stockRequestName As String = ""
        StockCountAndRequestDocument_Data.GetStockCountAndRequestProperty(clsVariable.DocDBUtil, clsVariable.DocConn, stockRequestID, stockCountDocType, requestDocType, stockRequestName)

        Dim strStartDate As String = ""
        Dim strEndDate As String = ""
        If startDate <> Date.MinValue Then strStartDate = FormatDateForMySQL(startDate)
        If endDate <> Date.MinValue Then
            ' A delivery date is a date and time, so its end bound is the next day, as in
            ' SearchReferenceDocumentToCreateNewDocument.
            If isSearchByDeliveryDate = True Then
                strEndDate = FormatDateForMySQL(endDate.AddDays(1))
            Else
                strEndDate = FormatDateForMySQL(endDate)
            End If
        End If

        Dim dtResult As DataTable = InventorySQL.SearchStockCountAndRequestDocument(clsVariable.DocDBUtil, clsVariable.DocConn, stockCountDocType, requestDocType, _
                                                                                   strStartDate, strEndDate, documentStatus, searchInvID, searchToInvID, _
                                                                                   clsVariable.DocLangID, isSearchByDeliveryDate, includeNoDeliveryDate)
        ' The reference of each result is the request, whose type the search does not return.
        If dtResult.Columns.Contains("RefDocumentType") = False Then dtResult.Columns.Add("RefDocumentType", GetType(Integer))
        For Each resultRow As DataRow In dtResult.Rows
            resultRow("RefDocumentType") = requestDocType
        Next
        Return DocumentModule.InsertTransferOrRequestSearchResultIntoList(clsVariable, dtResult)
    End Function

    ''' <summary>
    ''' Creates the new (temporary) count and request of invID, links them and fills the material
    ''' lists. When the request cannot be made the count is removed again.
    ''' </summary>
    Friend Function CreateNewStockCountAndRequestDocument(ByVal clsVariable As ClassGlobalVariable, ByVal stockRequestID As Integer, ByVal invID As Integer, _
                                                          ByRef stockCountRequestDocData As StockCountAndRequestDocument_Data, ByRef resultText As String) As Boolean
        Dim newData As New StockCountAndRequestDocument_Data
        newData.SetStockCoundRequestProperty(clsVariable.DocDBUtil, clsVariable.DocConn, stockRequestID)

        If DocumentModule.CreateNewDocument(clsVariable, newData.StockCountDocumentTypeID, invID, invID, -1, -1, False, 0, 0, 0, 0, Nothing, _
                                            newData.StockCountDocumentData, resultText) = False Then
            Return False
        End If
        Dim stockDoc As Document_Data = newData.StockCountDocumentData
        If DocumentModule.CreateNewDocument(clsVariable, newData.RequestDocumentTypeID, invID, -1, -1, -1, False, 0, 0, 0, 0, Nothing, _
                                            newData.RequestDocumentData, resultText) = False Then
            Dim createError As String = resultText
            InventorySQL.ClearTempDoucmentFromDatabase(clsVariable.DocDBUtil, clsVariable.DocConn, stockDoc.DocumentID, stockDoc.DocumentShopID)
            resultText = "Create Request Document : " & createError
            Return False
        End If
        Dim requestDoc As Document_Data = newData.RequestDocumentData
        InventorySQL.InsertDocumentMultipleink(clsVariable.DocDBUtil, clsVariable.DocConn, requestDoc.DocumentID, requestDoc.DocumentShopID, newData.RequestDocumentTypeID, _
                                               stockDoc.DocumentID, stockDoc.DocumentShopID, newData.StockCountDocumentTypeID)

        SetMaterialListOfStockCountAndRequest(clsVariable, newData)
        stockCountRequestDocData = newData
        resultText = ""
        Return True
    End Function

    ''' <summary>
    ''' Loads the count and the request linked to it. A document that is not a count of the stock
    ''' request's count type, or that has no linked request, is refused; the old documents are
    ''' released by the loads, as for any document.
    ''' </summary>
    Friend Function LoadStockCountAndRequestDocument(ByVal clsVariable As ClassGlobalVariable, ByVal stockRequestID As Integer, _
                                                     ByVal stockCountDocID As Integer, ByVal stockCountDocShopID As Integer, _
                                                     ByVal oldStockCountDocID As Integer, ByVal oldStockCountDocShopID As Integer, _
                                                     ByVal oldRequestDocID As Integer, ByVal oldRequestDocShopID As Integer, _
                                                     ByRef stockRequestDocData As StockCountAndRequestDocument_Data, ByRef resultText As String) As Boolean
        Dim loadData As New StockCountAndRequestDocument_Data
        loadData.SetStockCoundRequestProperty(clsVariable.DocDBUtil, clsVariable.DocConn, stockRequestID)

        Dim dtDoc As DataTable = InventorySQL.GetDocument(clsVariable.DocDBUtil, clsVariable.DocConn, stockCountDocID, stockCountDocShopID, clsVariable.DocLangID)
        If dtDoc.Rows.Count > 0 AndAlso CInt(dtDoc.Rows(0)("DocumentTypeID")) <> loadData.StockCountDocumentTypeID Then
            resultText = "Load Stock Count And Request Document : this document is not a " & loadData.StockCountRequestName & "."
            Return False
        End If
        Dim dtLink As DataTable = InventorySQL.GetDocumentReferFromMultipleLink(clsVariable.DocDBUtil, clsVariable.DocConn, stockCountDocID, stockCountDocShopID, _
                                                                               loadData.RequestDocumentTypeID)
        If dtDoc.Rows.Count > 0 AndAlso dtLink.Rows.Count = 0 Then
            resultText = "Load Stock Count And Request Document : the stock count has no request document."
            Return False
        End If

        ' A missing count is answered by the load itself.
        If DocumentModule.LoadDocumentAndItDetail(clsVariable, stockCountDocID, stockCountDocShopID, False, oldStockCountDocID, oldStockCountDocShopID, True, _
                                                  loadData.StockCountDocumentData, resultText) = False Then
            Return False
        End If
        If DocumentModule.LoadDocumentAndItDetail(clsVariable, CInt(dtLink.Rows(0)("DocumentID")), CInt(dtLink.Rows(0)("ShopID")), False, oldRequestDocID, oldRequestDocShopID, True, _
                                                  loadData.RequestDocumentData, resultText) = False Then
            Return False
        End If

        SetMaterialListOfStockCountAndRequest(clsVariable, loadData)
        stockRequestDocData = loadData
        resultText = ""
        Return True
    End Function

    ''' <summary>
    ''' Fills MaterialDataList (ordered by material ID), the minimum and maximum refill amounts of
    ''' the count's inventory in the same order, and both index lists.
    ''' </summary>
    Private Sub SetMaterialListOfStockCountAndRequest(ByVal clsVariable As ClassGlobalVariable, ByVal stockRequestData As StockCountAndRequestDocument_Data)
        Dim stockDoc As Document_Data = stockRequestData.StockCountDocumentData
        Dim materialID As New List(Of Integer)
        Dim dtListMaterial As DataTable = InventorySQL.GetStockCountMaterialNotInStockCountDocument(clsVariable.DocDBUtil, clsVariable.DocConn, stockDoc.DocumentID, stockDoc.DocumentShopID, _
                                                                                                   stockDoc.DocumentType, stockDoc.DocumentInventoryID, stockDoc.thisDocumentInTemp)
        For Each materialRow As DataRow In dtListMaterial.Rows
            If materialID.Contains(CInt(materialRow("MaterialID"))) = False Then materialID.Add(CInt(materialRow("MaterialID")))
        Next
        For Each docDetail As DocumentDetail_Data In stockDoc.DocDetailList
            If materialID.Contains(docDetail.MaterialID) = False Then materialID.Add(docDetail.MaterialID)
        Next
        For Each docDetail As DocumentDetail_Data In stockRequestData.RequestDocumentData.DocDetailList
            If materialID.Contains(docDetail.MaterialID) = False Then materialID.Add(docDetail.MaterialID)
        Next

        stockRequestData.MaterialDataList = New List(Of MaterialDisplayDetail_Data)
        stockRequestData.MaterialMinAmountList = New List(Of MaterialAmountPerInventory_Data)
        stockRequestData.MaterialMaxAmountList = New List(Of MaterialAmountPerInventory_Data)
        If materialID.Count > 0 Then
            Dim groupOfMaterialID As String = String.Join(", ", materialID)
            Dim dtUnit As DataTable = MaterialSQL.GetMaterialDetailAndUnitRatioForGroupOfMaterial(clsVariable.DocDBUtil, clsVariable.DocConn, groupOfMaterialID, True)
            Dim dtMinMax As DataTable = MaterialSQL.GetMinMaxRefillStock(clsVariable.DocDBUtil, clsVariable.DocConn, stockDoc.DocumentInventoryID, groupOfMaterialID)
            For Each materialRow As DataRow In dtUnit.Rows
                Dim rowMaterialID As Integer = CInt(materialRow("MaterialID"))
                If stockRequestData.MaterialDataList.Count > 0 AndAlso stockRequestData.MaterialDataList(stockRequestData.MaterialDataList.Count - 1).MaterialID = rowMaterialID Then
                    Continue For
                End If
                ' The rows of a material come together; the base unit is taken, else its first.
                Dim unitRow As DataRow = materialRow
                Dim materialUnit() As DataRow = dtUnit.Select("MaterialID = " & rowMaterialID & " AND UnitLargeRatio = UnitSmallRatio")
                If materialUnit.Length > 0 Then unitRow = materialUnit(0)
                Dim materialData As MaterialDisplayDetail_Data = MaterialDisplayDetail_Data.NewMaterialDisplayDetail(rowMaterialID, CStr(unitRow("MaterialCode")), _
                        CStr(unitRow("MaterialName")), CInt(unitRow("UnitSmallID")), CInt(unitRow("SelectUnitID")), CStr(unitRow("UnitSmallName")), _
                        CStr(unitRow("UnitLargeName")), CDec(unitRow("UnitSmallRatio")), CDec(unitRow("UnitLargeRatio")), CInt(unitRow("MaterialTaxType")))
                stockRequestData.MaterialDataList.Add(materialData)
                stockRequestData.MaterialMinAmountList.Add(RefillAmountOfMaterial(dtMinMax, "MinimumForRefillStock", stockDoc.DocumentInventoryID, materialData))
                stockRequestData.MaterialMaxAmountList.Add(RefillAmountOfMaterial(dtMinMax, "MaximumForRefillStock", stockDoc.DocumentInventoryID, materialData))
            Next
        End If
        stockRequestData.RefreshIndexInStockCountAndRequestDocument(True, True)
    End Sub

    ''' <summary>
    ''' The minimum or maximum refill amount (small unit) of the material in its display unit; the
    ''' inventory's own setting (IsOverWrite 1) before the material's. No setting gives 0.
    ''' </summary>
    Private Function RefillAmountOfMaterial(ByVal dtMinMax As DataTable, ByVal amountColumn As String, ByVal invID As Integer, _
                                            ByVal materialData As MaterialDisplayDetail_Data) As MaterialAmountPerInventory_Data
        Dim smallAmount As Decimal = 0
        Dim refillRow() As DataRow = dtMinMax.Select("MaterialID = " & materialData.MaterialID, "IsOverWrite DESC")
        If refillRow.Length > 0 AndAlso IsDBNull(refillRow(0)(amountColumn)) = False Then smallAmount = CDec(refillRow(0)(amountColumn))
        Dim displayRatio As Decimal = DocumentBatchModule.GetDisplayRatio(materialData)
        Return MaterialAmountPerInventory_Data.NewMaterialAmountPerInventory(invID, "", "", materialData.MaterialID, materialData.MaterialCode, materialData.MaterialName, _
                                                                             smallAmount * displayRatio, smallAmount, materialData.UnitSmallID, materialData.UnitLargeID, _
                                                                             materialData.UnitLargeName, displayRatio, materialData.MaterialTaxType)
    End Function

#End Region

#Region "Save, Cancel, Approve"

    ''' <summary>
    ''' Saves the count (from inventoryID to itself, with stockCountNote) and then the request (from
    ''' inventoryID to toInventoryID, delivery date and requestNote), both on documentDate. The two
    ''' inventories must differ, as for any request.
    ''' </summary>
    Friend Function SaveStockCountAndRequestDataIntoDB(ByVal clsVariable As ClassGlobalVariable, ByRef stockCountRequestDocData As StockCountAndRequestDocument_Data, _
                                                       ByVal inventoryID As Integer, ByVal toInventoryID As Integer, ByVal documentDate As Date, _
                                                       ByVal stockCountNote As String, ByVal requestDeliveryDate As Date, ByVal requestNote As String, _
                                                       ByRef resultText As String) As Boolean
        If inventoryID = toInventoryID Then
            resultText = "Can not select same inventory."
            Return False
        End If
        If DocumentModule.SaveDocumentDataIntoDB(clsVariable, stockCountRequestDocData.StockCountDocumentData, inventoryID, inventoryID, documentDate, 0, 0, Nothing, _
                                                 0, 0, 0, stockCountNote, "", False, resultText) = False Then
            Return False
        End If
        If DocumentModule.SaveDocumentDataIntoDB(clsVariable, stockCountRequestDocData.RequestDocumentData, inventoryID, toInventoryID, documentDate, 0, 0, requestDeliveryDate, _
                                                 0, 0, 0, requestNote, "", False, resultText) = False Then
            Return False
        End If
        resultText = ""
        Return True
    End Function

    ''' <summary>
    ''' Cancels the request and then the count, after checking that both may be cancelled. A pair
    ''' already cancelled is refused.
    ''' </summary>
    Friend Function CancelStockCountAndRequest(ByVal clsVariable As ClassGlobalVariable, ByVal cancelStaffID As Integer, _
                                               ByRef stockCountRequestDocData As StockCountAndRequestDocument_Data, ByRef resultText As String) As Boolean
        If stockCountRequestDocData.StockCountDocumentData.DocumentStatus = Document_Data.DocumentStatusType.Cancelled Then
            resultText = "This stock count and request document is already cancelled."
            Return False
        End If
        If DocumentModule.CheckValidDocumentForCancelDocument(clsVariable, stockCountRequestDocData.StockCountDocumentData, resultText) = False OrElse _
           DocumentModule.CheckValidDocumentForCancelDocument(clsVariable, stockCountRequestDocData.RequestDocumentData, resultText) = False Then
            Return False
        End If
        If DocumentModule.CancelDocument(clsVariable, False, stockCountRequestDocData.RequestDocumentData, cancelStaffID, resultText) = False Then
            Return False
        End If
        Return DocumentModule.CancelDocument(clsVariable, False, stockCountRequestDocData.StockCountDocumentData, cancelStaffID, resultText)
    End Function

    ''' <summary>
    ''' Approves the saved count and then the request on documentBatchDate, after checking the date
    ''' for both (CheckValidDocumentDateForSaveAndApprove). Lines left at zero are removed by the
    ''' approval, so the index lists are rebuilt.
    ''' </summary>
    Friend Function ApproveStockCountAndRequest(ByVal clsVariable As ClassGlobalVariable, ByVal approveStaffID As Integer, ByVal documentBatchDate As Date, _
                                                ByRef stockCountRequestDocData As StockCountAndRequestDocument_Data, ByRef resultText As String) As Boolean
        If stockCountRequestDocData.StockCountDocumentData.DocumentStatus <> Document_Data.DocumentStatusType.Edited Or _
           stockCountRequestDocData.RequestDocumentData.DocumentStatus <> Document_Data.DocumentStatusType.Edited Then
            resultText = "The stock count and request document must be saved, and not yet approved, to be approved."
            Return False
        End If
        Dim approveDate As Date = documentBatchDate
        If DocumentModule.CheckValidDocumentDateForSaveAndApprove(clsVariable, stockCountRequestDocData.StockCountDocumentData, approveDate, resultText) = False Then
            Return False
        End If
        If DocumentModule.ApproveRequestTransferDocumentData(clsVariable, stockCountRequestDocData.StockCountDocumentData, documentBatchDate, approveStaffID, False, resultText) = False Then
            Return False
        End If
        If DocumentModule.ApproveRequestTransferDocumentData(clsVariable, stockCountRequestDocData.RequestDocumentData, documentBatchDate, approveStaffID, False, resultText) = False Then
            stockCountRequestDocData.RefreshIndexInStockCountAndRequestDocument(True, False)
            Return False
        End If
        stockCountRequestDocData.RefreshIndexInStockCountAndRequestDocument(True, True)
        resultText = ""
        Return True
    End Function

#End Region

#Region "Import Text File"

    ''' <summary>
    ''' Puts the amounts of a text file (ImportDocDetailFromTextFile_Data: material code or bar code,
    ''' amount, unit name) into the count (isImportToStockCount) or the request, each as the amount
    ''' of its material's line, in the named unit or, with no unit name, the material's unit of
    ''' MaterialDataList. The positions of the entries whose code, unit or material is not in the
    ''' document's material list come back in notFoundMaterialIndex; the others get MaterialID and
    ''' MaterialName filled in.
    ''' </summary>
    Friend Function ImportStockOrRequestAmountToFromTextFile(ByVal clsVariable As ClassGlobalVariable, ByVal isImportToStockCount As Boolean, _
                                                             ByRef importTextFileList As List(Of ImportDocDetailFromTextFile_Data), _
                                                             ByRef stockRequestDocData As StockCountAndRequestDocument_Data, _
                                                             ByRef notFoundMaterialIndex() As Integer, ByRef resultText As String) As Boolean
        If importTextFileList Is Nothing OrElse importTextFileList.Count = 0 Then
            resultText = "The text file has no material line."
            Return False
        End If
        Dim staffID As Integer = clsVariable.DocCurrentStaffData.iStaffID
        Dim dtMaterial As DataTable
        Try
            InventorySQL.CreateTempTableForInsertDocDetailFromTextFile(clsVariable.DocDBUtil, clsVariable.DocConn, staffID)
            InventorySQL.InsertListOfDataIntoInsertDocDetailFromTextFile(clsVariable.DocDBUtil, clsVariable.DocConn, staffID, importTextFileList)
            dtMaterial = InventorySQL.GetMaterialDataFromTextFile(clsVariable.DocDBUtil, clsVariable.DocConn, staffID)
            InventorySQL.DropTempTableForInsertDocDetailFromTextFile(clsVariable.DocDBUtil, clsVariable.DocConn, staffID)
        Catch ex As Exception
            resultText = ex.ToString
            Return False
        End Try

        Dim foundMaterialID As New List(Of Integer)
        For Each materialRow As DataRow In dtMaterial.Rows
            If IsDBNull(materialRow("MaterialID")) = False Then foundMaterialID.Add(CInt(materialRow("MaterialID")))
        Next
        Dim dtUnit As New DataTable
        If foundMaterialID.Count > 0 Then
            dtUnit = MaterialSQL.GetAllMaterialUnitRatioForGroupOfMaterial(clsVariable.DocDBUtil, clsVariable.DocConn, String.Join(", ", foundMaterialID))
        End If

        Dim notFound As New List(Of Integer)
        For i As Integer = 0 To importTextFileList.Count - 1
            Dim importData As ImportDocDetailFromTextFile_Data = importTextFileList(i)
            Dim codeRow() As DataRow = dtMaterial.Select("MaterialCode = '" & Replace(importData.MaterialCode & "", "'", "''") & "' AND MaterialID IS NOT NULL")
            Dim listIndex As Integer = -1
            If codeRow.Length > 0 Then
                importData.MaterialID = CInt(codeRow(0)("MaterialID"))
                importData.MaterialName = CStr(codeRow(0)("MaterialName"))
                listIndex = stockRequestDocData.MaterialDataList.FindIndex(Function(m As MaterialDisplayDetail_Data) m.MaterialID = importData.MaterialID)
            End If
            If listIndex = -1 Then
                notFound.Add(i)
                Continue For
            End If
            Dim unitLargeID As Integer = stockRequestDocData.MaterialDataList(listIndex).UnitLargeID
            If Trim(importData.UnitName & "") <> "" Then
                Dim unitRow() As DataRow = dtUnit.Select("MaterialID = " & importData.MaterialID & " AND UnitLargeName = '" & Replace(Trim(importData.UnitName), "'", "''") & "'")
                If unitRow.Length = 0 Then
                    notFound.Add(i)
                    Continue For
                End If
                unitLargeID = CInt(unitRow(0)("UnitLargeID"))
            End If

            Dim isAdded As Boolean
            If isImportToStockCount = True Then
                isAdded = DocumentModule.AddOrUpdateDocDetail(clsVariable, stockRequestDocData.StockCountDocumentData, stockRequestDocData.IndexOfDocDetailInStockDocument(listIndex), _
                                                              importData.MaterialID, importData.Amount, unitLargeID, 0, 0, 0, 0, 0, 0, resultText)
            Else
                isAdded = DocumentModule.AddOrUpdateDocDetail(clsVariable, stockRequestDocData.RequestDocumentData, stockRequestDocData.IndexOfDocDetailInRequestDocument(listIndex), _
                                                              importData.MaterialID, importData.Amount, unitLargeID, 0, 0, 0, 0, 0, 0, resultText)
            End If
            If isAdded = False Then
                notFoundMaterialIndex = notFound.ToArray
                Return False
            End If
            ' A new line moves the material's index from -1 to its position.
            stockRequestDocData.RefreshIndexInStockCountAndRequestDocument(isImportToStockCount, Not isImportToStockCount)
        Next

        notFoundMaterialIndex = notFound.ToArray
        resultText = ""
        Return True
    End Function

#End Region

End Module
