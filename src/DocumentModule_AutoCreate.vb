' Turns inventory search and transfer-group query results into typed data objects, and
' auto-creates follow-up documents inside a caller's MySQL transaction. The conversion and listing
' functions read DataTables returned by InventorySQL and build one data object per row. Where text
' columns are null, they first write empty strings back into the row. The three auto-create
' routines follow one pattern. They obtain or reuse a document ID for a shop, create the document
' rows, add a header for new documents and update the document fields; the two copy-based routines
' also approve the document and refresh last-order amounts. Every database call in them uses the
' dbTrans passed in, and none of them commits or rolls back, so that stays with the caller.
Imports System.Text
Imports System.Data.SqlClient
Imports POSMySQL.POSMySQL
Imports MySql.Data.MySqlClient
Imports POSInventoryLangModule.InventoryLangModule
Imports POSTypeClass.POSDocumentTypeClass
Imports POSTypeClass.POSInventoryTypeClass
Imports POSTypeClass.POSDBTypeClass
Imports POSTypeClass.POSDocumentTypeClass.Document_Data
Imports POSInventoryJALLABEXModule.InventoryTypeClass
Imports POSDBSQLFront.POSDocumentSQL
Imports POSTypeClass.POSHRProductLevelTypeClass

Partial Module DocumentModule

    ''' <summary>
    ''' Converts every row of the search table into a SearchDocumentResult_Data, in table order.
    ''' Null DocumentTypeName, TemplateCode, Remark and InvoiceRef are replaced with "" inside the
    ''' caller's DataTable, so the table is changed as a side effect. The other columns, such as
    ''' ProductLevelName and the vendor IDs, are cast directly and must not be null.
    ''' </summary>
    Friend Function InsertAddReduceOrPrefinishSearchResultIntoList(ByVal clsVariable As ClassGlobalVariable, _
                                                                   ByVal dtSearchResult As DataTable) As List(Of SearchDocumentResult_Data)
        Dim searchResultList As New List(Of SearchDocumentResult_Data)
        Dim docHeader As String
        For i As Integer = 0 To dtSearchResult.Rows.Count - 1

            ' Writing "" back into the row lets the later CStr on this column succeed instead of
            ' failing on DBNull.
            If IsDBNull(dtSearchResult.Rows(i)("DocumentTypeName")) Then dtSearchResult.Rows(i)("DocumentTypeName") = ""

            ' A null header prefix becomes "", so GetDocumentHeader still receives a string to
            ' combine with year, month and number.
            If IsDBNull(dtSearchResult.Rows(i)("DocumentTypeHeader")) = False Then
                docHeader = CStr(dtSearchResult.Rows(i)("DocumentTypeHeader"))
            Else
                docHeader = ""
            End If
            ' The displayed document number is built from the header prefix, DocumentYear,
            ' DocumentMonth and DocumentNumber, formatted according to DocYearSettingType.
            docHeader = pRoMiSeUtil.pRoMiSeUtil.GetDocumentHeader(docHeader, CInt(dtSearchResult.Rows(i)("DocumentYear")), CInt(dtSearchResult.Rows(i)("DocumentMonth")), CStr(dtSearchResult.Rows(i)("DocumentNumber")), clsVariable.DocYearSettingType)
            ' TemplateCode is read only when this setting is on, so its null check lives inside
            ' this branch.
            If clsVariable.IsDisplayTemplateCodeInDocumentNumber Then
                If IsDBNull(dtSearchResult.Rows(i)("TemplateCode")) Then dtSearchResult.Rows(i)("TemplateCode") = ""
                docHeader = pRoMiSeUtil.pRoMiSeUtil.SetTemplateCodeToDocumentNumber(docHeader, CStr(dtSearchResult.Rows(i)("TemplateCode")))
            End If
            If IsDBNull(dtSearchResult.Rows(i)("Remark")) Then dtSearchResult.Rows(i)("Remark") = ""
            If IsDBNull(dtSearchResult.Rows(i)("InvoiceRef")) Then dtSearchResult.Rows(i)("InvoiceRef") = ""

            ' Values that the search query does not supply are passed as 0, "", CDec(0) or
            ' Date.MinValue, so the constructor's positional arguments line up.
            searchResultList.Add(SearchDocumentResult_Data.NewSearchDocumentResult(CInt(dtSearchResult.Rows(i)("DocumentID")), CInt(dtSearchResult.Rows(i)("ShopID")), CInt(dtSearchResult.Rows(i)("DocumentStatus")), CInt(dtSearchResult.Rows(i)("ReceiveBy")), CInt(dtSearchResult.Rows(i)("DocumentTypeID")), CStr(dtSearchResult.Rows(i)("DocumentTypeName")), CInt(dtSearchResult.Rows(i)("DocumentIDRef")), CInt(dtSearchResult.Rows(i)("DocIDRefShopID")), CDec(0), 0, "", CDate(dtSearchResult.Rows(i)("DocumentDate")), Date.MinValue, docHeader, "", _
                                                                                 CInt(dtSearchResult.Rows(i)("ProductLevelID")), CStr(dtSearchResult.Rows(i)("ProductLevelName")), CStr(0), "", 0, "", _
                                                                                CStr(dtSearchResult.Rows(i)("Remark")), CStr(dtSearchResult.Rows(i)("InvoiceRef")), CInt(dtSearchResult.Rows(i)("VendorID")), CInt(dtSearchResult.Rows(i)("VendorGroupID")), CInt(dtSearchResult.Rows(i)("VendorShopID")), "", "", 0, 0))
        Next
        Return searchResultList
    End Function

    ''' <summary>
    ''' Fills four ByRef lists (request, prepare, transfer, RO-from-transfer) with the distinct
    ''' document types named in the transfer groups. The lists are appended to, not cleared, so
    ''' entries already in them count in the duplicate check. Any list still empty at the end
    ''' receives one fixed default type. Errors inside the Try give False and the exception text in
    ''' resultText. The two queries before the Try sit outside it, so their exceptions reach the
    ''' caller.
    ''' </summary>
    Friend Function ListAllDocumentTypeTransferGroup(ByVal clsVariable As ClassGlobalVariable, _
                                                     ByRef requestDocList As List(Of DocumentTypeFromTransferGroup_Data), _
                                                     ByRef prepareDocList As List(Of DocumentTypeFromTransferGroup_Data), _
                                                     ByRef transferDocList As List(Of DocumentTypeFromTransferGroup_Data), _
                                                     ByRef roTransferDocList As List(Of DocumentTypeFromTransferGroup_Data), _
                                                     ByRef resultText As String) As Boolean
        Dim dtTransferGroup As DataTable = InventorySQL.ListDocumentTypeTransferGroup(clsVariable.DocDBUtil, clsVariable.DocConn)
        Dim dtAllDocType As DataTable = InventorySQL.ListAllDocumentTypeName(clsVariable.DocDBUtil, clsVariable.DocConn, clsVariable.DocLangID)

        Try
            ' Each pass i handles one list. The same i picks the target list, the form type given
            ' to new entries and, in the inner loop, which column of the transfer-group row holds
            ' the type ID.
            For i As Integer = 0 To 3
                Dim dataList As List(Of DocumentTypeFromTransferGroup_Data)
                Dim documentForm As Document_Data.DocumentFormType
                Select Case i
                    Case 0
                        dataList = requestDocList
                        documentForm = Document_Data.DocumentFormType.Form_Request
                    Case 1
                        dataList = prepareDocList
                        documentForm = Document_Data.DocumentFormType.Form_PrepareMaterial
                    Case 2
                        dataList = transferDocList
                        documentForm = Document_Data.DocumentFormType.Form_Transfer
                    Case 3
                        dataList = roTransferDocList
                        documentForm = Document_Data.DocumentFormType.Form_ROFromTransfer
                    Case Else
                        dataList = requestDocList
                End Select
                ' Example: three group rows whose RequestDocumentTypeID is 17, 17 and 20 add only
                ' two entries to requestDocList, because the second 17 is already present.
                For j As Integer = 0 To dtTransferGroup.Rows.Count - 1
                    Dim docTypeID As Integer
                    Select Case i
                        Case 0
                            docTypeID = CInt(dtTransferGroup.Rows(j)("RequestDocumentTypeID"))
                        Case 1
                            docTypeID = CInt(dtTransferGroup.Rows(j)("PrepareDocumentTypeID"))
                        Case 2
                            docTypeID = CInt(dtTransferGroup.Rows(j)("TransferDocumentTypeID"))
                        Case 3
                            docTypeID = CInt(dtTransferGroup.Rows(j)("ROTransferDocumentTypeID"))
                    End Select
                    Dim docTypeExist As Boolean = False
                    ' Linear scan of the target list, which includes entries added in earlier
                    ' passes and any the caller supplied.
                    For Each docTypeData As DocumentTypeFromTransferGroup_Data In dataList
                        If docTypeData.DocumentTypeID = docTypeID Then
                            docTypeExist = True
                            Exit For
                        End If
                    Next
                    If docTypeExist = False Then
                        ' The entry is built from the whole group row plus the type-name table,
                        ' tagged with the form type chosen for this pass.
                        dataList.Add(DocumentTypeFromTransferGroup_Data.NewDocumentTypeFromTransferGroup(dtTransferGroup.Rows(j), documentForm, dtAllDocType))
                    End If
                Next
            Next

            ' With no request type from any group, a single entry for type ID 17 is added. Its
            ' name is looked up in dtAllDocType, or left "" when that ID is absent, and its
            ' remaining properties are fixed literal values.
            If requestDocList.Count = 0 Then
                Dim rowFind As DataRow() = dtAllDocType.Select("DocumentTypeID = " & CStr(17))
                Dim docTypeName As String
                If rowFind.Length > 0 Then
                    docTypeName = CStr(rowFind(0)("DocumentTypeName"))
                Else
                    docTypeName = ""
                End If
                requestDocList.Add(DocumentTypeFromTransferGroup_Data.NewDocumentTypeFromTransferGroup(17, docTypeName, 0, 0, 0, "", False, 0, True, "", False, False, 0))
            End If
            ' The same fallback for the prepare list, using type ID 55.
            If prepareDocList.Count = 0 Then
                Dim rowFind As DataRow() = dtAllDocType.Select("DocumentTypeID = " & CStr(55))
                Dim docTypeName As String
                If rowFind.Length > 0 Then
                    docTypeName = CStr(rowFind(0)("DocumentTypeName"))
                Else
                    docTypeName = ""
                End If
                prepareDocList.Add(DocumentTypeFromTransferGroup_Data.NewDocumentTypeFromTransferGroup(55, docTypeName, 0, 0, 0, "", False, 0, True, "", False, False, 0))
            End If
            ' The same fallback for the transfer list, using type ID 3.
            If transferDocList.Count = 0 Then
                Dim rowFind As DataRow() = dtAllDocType.Select("DocumentTypeID = " & CStr(3))
                Dim docTypeName As String
                If rowFind.Length > 0 Then
                    docTypeName = CStr(rowFind(0)("DocumentTypeName"))
                Else
                    docTypeName = ""
                End If
                transferDocList.Add(DocumentTypeFromTransferGroup_Data.NewDocumentTypeFromTransferGroup(3, docTypeName, 0, 0, 0, "", False, 0, True, "", False, False, 0))
            End If
            ' The same fallback for the RO-from-transfer list, using type ID 25.
            If roTransferDocList.Count = 0 Then
                Dim rowFind As DataRow() = dtAllDocType.Select("DocumentTypeID = " & CStr(25))
                Dim docTypeName As String
                If rowFind.Length > 0 Then
                    docTypeName = CStr(rowFind(0)("DocumentTypeName"))
                Else
                    docTypeName = ""
                End If
                roTransferDocList.Add(DocumentTypeFromTransferGroup_Data.NewDocumentTypeFromTransferGroup(25, docTypeName, 0, 0, 0, "", False, 0, True, "", False, False, 0))
            End If
        Catch ex As Exception
            resultText = ex.ToString
            Return False
        End Try
        ' On success resultText is cleared, so callers can tell an empty message apart from a
        ' failure.
        resultText = ""
        Return True
    End Function

    ''' <summary>
    ''' Returns one entry per transfer-group row that matches fromDocType and fromDocForm. Each
    ''' entry is tagged with viewDocForm rather than fromDocForm, so the caller picks which form the
    ''' results describe. An empty list comes back when nothing matches.
    ''' </summary>
    Friend Function GetDocumentTypeFromDocumentTypeTransferGroup(ByVal clsVariable As ClassGlobalVariable, _
                                                                 ByVal fromDocType As Integer, _
                                                                 ByVal fromDocForm As Document_Data.DocumentFormType, _
                                                                 ByVal viewDocForm As Document_Data.DocumentFormType) As List(Of DocumentTypeFromTransferGroup_Data)
        Dim allDocTypeTransferGroupList As New List(Of DocumentTypeFromTransferGroup_Data)
        Dim dtTransferGroup As DataTable = InventorySQL.GetDocumentTypeTransferGroupProperty(clsVariable.DocDBUtil, clsVariable.DocConn, fromDocType, fromDocForm)
        Dim dtAllDocType As DataTable = InventorySQL.ListAllDocumentTypeName(clsVariable.DocDBUtil, clsVariable.DocConn, clsVariable.DocLangID)
        ' Returns early with the empty list. The type-name table has already been queried by this
        ' point.
        If dtTransferGroup.Rows.Count = 0 Then
            Return allDocTypeTransferGroupList
        End If
        For i As Integer = 0 To dtTransferGroup.Rows.Count - 1
            allDocTypeTransferGroupList.Add(DocumentTypeFromTransferGroup_Data.NewDocumentTypeFromTransferGroup(dtTransferGroup.Rows(i), viewDocForm, dtAllDocType))
        Next
        Return allDocTypeTransferGroupList
    End Function

    ''' <summary>
    ''' Creates or rebuilds a direct RO from a transfer document. A droDocType of 0 skips the whole
    ''' routine. If a document of that type already references the transfer, that document is
    ''' rebuilt in place, so repeated calls do not add more ROs. Otherwise a new ID is allocated in
    ''' the transfer's inventory shop. The RO uses the current staff member and the transfer's date.
    ''' </summary>
    Friend Sub AutoCreateDROForTransferDocument(ByVal clsVariable As ClassGlobalVariable, _
                                                ByVal dbTrans As MySql.Data.MySqlClient.MySqlTransaction, _
                                                ByVal droDocType As Integer, _
                                                ByVal transferDocData As Document_Data, _
                                                ByVal updateDate As String)
        If droDocType = 0 Then
            Exit Sub
        End If
        ' The value 1 is swapped for 39 before any lookup or creation. For example, a caller
        ' passing 1 gets its existing-reference search and the new document under type 39.
        If droDocType = 1 Then droDocType = 39
        'Check document from reference
        Dim dtRef As DataTable = InventorySQL.GetDocumentFromReference(clsVariable.DocDBUtil, clsVariable.DocConn, dbTrans, transferDocData.DocumentID, transferDocData.DocumentShopID, CStr(droDocType), "")

        ' True only when no referencing document was found. It later makes the creation call
        ' overwrite the existing document and controls whether a header is inserted.
        Dim isNewDocument As Boolean

        Dim newDocID As Integer, docShopID As Integer
        ' The issue date is the transfer's DocumentDate in MySQL format. It is shared by the cost
        ' update, the field update, the approval and the last-amount update that follow.
        Dim issueDate As String = pRoMiSeUtil.pRoMiSeUtil.FormatDateForMySQL(transferDocData.DocumentDate)
        ' Only the first matching reference row is reused, with both its DocumentID and its
        ' ShopID, so an existing RO keeps its original shop.
        If dtRef.Rows.Count = 0 Then
            docShopID = transferDocData.DocumentInventoryID
            newDocID = POSDBSQLFront.POSDocumentIDSQL.GetNewDocumentID(clsVariable.DocDBUtil, clsVariable.DocConn, dbTrans, clsVariable.HeadOrBranch, docShopID)
            isNewDocument = True
        Else
            newDocID = CInt(dtRef.Rows(0)("DocumentID"))
            docShopID = CInt(dtRef.Rows(0)("ShopID"))
            isNewDocument = False
        End If

        ' Copies the transfer's whole document into the RO with form Form_DirectRO, using the
        ' transfer's inventory for both inventory arguments. It records the transfer ID, shop and
        ' batch as references. Not isNewDocument is True when an existing RO is being rebuilt.
        InventorySQL.CreateNewDocumentBaseOnWholeDocument(clsVariable.DocDBUtil, clsVariable.DocConn, dbTrans, clsVariable.dtDocumentField, clsVariable.dtDocDetailField, _
                                                          newDocID, docShopID, transferDocData.DocumentInventoryID, transferDocData.DocumentInventoryID, 0, Document_Data.DocumentFormType.Form_DirectRO, droDocType, 1, "", updateDate, clsVariable.DocCurrentStaffData.iStaffID, _
                                                          transferDocData.DocumentID, transferDocData.DocumentShopID, transferDocData.DocumentBatchID, transferDocData.DocumentBatchShopID, False, Not isNewDocument, False, False)

        'Update Material Cost.
        UpdateMaterialPriceByMaterialCostTableOneDocument(clsVariable, dbTrans, newDocID, docShopID, issueDate, transferDocData.DocumentInventoryID, False)
        'Insert Document Header
        If isNewDocument Then InventorySQL.InsertDocumentHeader(clsVariable.DocDBUtil, clsVariable.DocConn, dbTrans, newDocID, docShopID, droDocType, transferDocData.DocumentDate, clsVariable.DocYearSettingType, clsVariable.DocLangID, False)

        'Update Request Document.
        InventorySQL.UpdateRequestOrTransferOrRODocument(clsVariable.DocDBUtil, clsVariable.DocConn, dbTrans, newDocID, docShopID, issueDate, "Auto Generate From Transfer Document (" & transferDocData.DocumentNumber & ")", _
                                                         transferDocData.DocumentInventoryID, transferDocData.DocumentInventoryID, "", 0, clsVariable.DefaultShopVAT, "NULL", updateDate, clsVariable.DocCurrentStaffData.iStaffID)
        'Approve Document.
        InventorySQL.ApproveDocument(clsVariable.DocDBUtil, clsVariable.DocConn, dbTrans, newDocID, docShopID, issueDate, clsVariable.DocCurrentStaffData.iStaffID, updateDate, clsVariable.HasIsUpdateDocDetailField)
        'Update Amount.
        InventorySQL.UpdateMaterialLastOrderAmount(clsVariable.DocDBUtil, clsVariable.DocConn, dbTrans, newDocID, docShopID, droDocType, transferDocData.DocumentInventoryID, issueDate)
    End Sub

    ''' <summary>
    ''' Always creates a brand-new transfer document from a prefinish document, because no
    ''' existing-reference lookup is made, so each call adds another transfer. A transferDocType of
    ''' 0 skips it. The document is created, approved and stamped with approveStaffID rather than
    ''' the current staff member.
    ''' </summary>
    Friend Sub AutoCreateTransferDocumentForPrefinishDocument(ByVal clsVariable As ClassGlobalVariable, _
                                                              ByVal dbTrans As MySql.Data.MySqlClient.MySqlTransaction, _
                                                              ByVal transferDocType As Integer, _
                                                              ByVal prefinishDocData As Document_Data, _
                                                              ByVal approveStaffID As Integer, _
                                                              ByVal updateDate As String)
        If transferDocType = 0 Then
            Exit Sub
        End If
        ' The issue date comes from the prefinish document's date, so the transfer is dated the
        ' same day.
        Dim issueDate As String = pRoMiSeUtil.pRoMiSeUtil.FormatDateForMySQL(prefinishDocData.DocumentDate)
        Dim dueDate As String
        ' An unset due date (Date.MinValue) is sent as the text NULL instead of a formatted date
        ' string.
        If prefinishDocData.DueDate = Date.MinValue Then
            dueDate = "NULL"
        Else
            dueDate = pRoMiSeUtil.pRoMiSeUtil.FormatDateForMySQL(prefinishDocData.DueDate)
        End If

        Dim newDocID As Integer, docShopID As Integer

        ' Both the note and fromDocID carry the prefinish document number, not its numeric ID.
        Dim transferNote As String = "From Prefinish Document : " & prefinishDocData.DocumentNumber
        Dim fromDocID As String = prefinishDocData.DocumentNumber
        'Generate transfer document.
        docShopID = prefinishDocData.DocumentInventoryID
        ' The new ID is allocated in the prefinish document's inventory shop, which becomes the
        ' transfer's shop.
        newDocID = POSDBSQLFront.POSDocumentIDSQL.GetNewDocumentID(clsVariable.DocDBUtil, clsVariable.DocConn, dbTrans, clsVariable.HeadOrBranch, docShopID)
        ' The copy moves stock from the prefinish document's inventory to its
        ' DocumentToInventoryID and references the prefinish document's ID and shop. Batch
        ' references are 0.
        InventorySQL.CreateNewDocumentBaseOnWholeDocument(clsVariable.DocDBUtil, clsVariable.DocConn, dbTrans, clsVariable.dtDocumentField, clsVariable.dtDocDetailField, _
                                                      newDocID, docShopID, prefinishDocData.DocumentInventoryID, prefinishDocData.DocumentToInventoryID, prefinishDocData.DocumentInventoryID, Document_Data.DocumentFormType.Form_Transfer, transferDocType, 0, "", updateDate, approveStaffID, _
                                                       prefinishDocData.DocumentID, prefinishDocData.DocumentShopID, 0, 0, False, False, False, False)

        'Insert Document Header.
        InventorySQL.InsertDocumentHeader(clsVariable.DocDBUtil, clsVariable.DocConn, dbTrans, newDocID, docShopID, transferDocType, prefinishDocData.DocumentDate, clsVariable.DocYearSettingType, clsVariable.DocLangID, False)
        'Update Transfer Document.
        InventorySQL.UpdateRequestOrTransferOrRODocument(clsVariable.DocDBUtil, clsVariable.DocConn, dbTrans, newDocID, docShopID, issueDate, transferNote, _
                                                         prefinishDocData.DocumentInventoryID, prefinishDocData.DocumentToInventoryID, fromDocID, 1, clsVariable.DefaultShopVAT, dueDate, updateDate, approveStaffID)
        'Approve Document.
        InventorySQL.ApproveDocument(clsVariable.DocDBUtil, clsVariable.DocConn, dbTrans, newDocID, docShopID, issueDate, approveStaffID, updateDate, clsVariable.HasIsUpdateDocDetailField)
        'Update Amount.
        InventorySQL.UpdateMaterialLastOrderAmount(clsVariable.DocDBUtil, clsVariable.DocConn, dbTrans, newDocID, docShopID, ReturnDocumentTypeForLastOrderAmount(Document_Data.DocumentFormType.Form_Transfer, transferDocType), MaterialModule.GetInventoryIDForDocumentLastAmount(Document_Data.DocumentFormType.Form_Transfer, prefinishDocData.DocumentInventoryID, prefinishDocData.DocumentToInventoryID), issueDate)
    End Sub

    ''' <summary>
    ''' Rebuilds the single PO for a document batch. It deletes the batch's existing documents of
    ''' type value 1, creates an empty document of that type in the batch's inventory and gives it a
    ''' header and PO fields. It then points every RO in the batch at the new PO and inserts one
    ''' detail line per summary material row. Running it again replaces the earlier PO instead of
    ''' adding a second one.
    ''' </summary>
    Friend Sub AutoCreatePOFromROInDocumentBatch(ByVal clsVariable As ClassGlobalVariable, _
                                                 ByVal dbTrans As MySql.Data.MySqlClient.MySqlTransaction, _
                                                 ByVal docBatchData As DocumentBatch_Data, _
                                                 ByVal documentDate As Date, _
                                                 ByVal dtSummaryMaterialSmallAmount As DataTable, _
                                                 ByVal dtMaterialDetail As DataTable, _
                                                 ByVal updateDate As String)
        ' The batch's chosen documentDate, not the current date, becomes the PO issue date.
        Dim issueDate As String = pRoMiSeUtil.pRoMiSeUtil.FormatDateForMySQL(documentDate)

        ' Per-material values are reassigned in every loop pass, so nothing carries over from the
        ' previous material.
        Dim materialLargeAmount As Decimal
        Dim materialSmallAmount As Decimal
        Dim unitLargeName As String
        Dim unitLargeID As Integer
        Dim unitSmallID As Integer
        Dim materialTaxType As Integer
        ' Deletion runs first, inside the same transaction, so a rebuild never leaves the previous
        ' PO beside the new one.
        InventorySQL.DeleteDocumentFromDocumentBatch(clsVariable.DocDBUtil, clsVariable.DocConn, dbTrans, docBatchData.DocumentBatchID, docBatchData.DocumentShopID, 1)
        'Create New Document.
        Dim newDocID As Integer, docShopID As Integer

        docShopID = docBatchData.BatchInventoryID
        newDocID = POSDBSQLFront.POSDocumentIDSQL.GetNewDocumentID(clsVariable.DocDBUtil, clsVariable.DocConn, dbTrans, clsVariable.HeadOrBranch, docShopID)

        ' Unlike the copy-based routines, this creates a document with no detail rows. The lines
        ' are added by the bulk insert at the end.
        InventorySQL.CreateNewDocument(clsVariable.DocDBUtil, clsVariable.DocConn, dbTrans, clsVariable.dtDocumentField, newDocID, docShopID, docBatchData.BatchInventoryID, _
                             docBatchData.BatchInventoryID, 0, 1, 1, 0, 0, docBatchData.DocumentBatchID, docBatchData.DocumentShopID, "", updateDate, clsVariable.DocCurrentStaffData.iStaffID)
        'Insert Document Header.
        InventorySQL.InsertDocumentHeader(clsVariable.DocDBUtil, clsVariable.DocConn, dbTrans, newDocID, docShopID, 1, documentDate, clsVariable.DocYearSettingType, clsVariable.DocLangID, False)
        'Update PO Document.
        InventorySQL.UpdatePODocument(clsVariable.DocDBUtil, clsVariable.DocConn, dbTrans, newDocID, docShopID, docBatchData.BatchInventoryID, _
                                      0, 0, 0, issueDate, "Auto Generate PO From Document Batch Number (" & docBatchData.BatchNumber & ")", "", 0, 0, "NULL", _
                                      clsVariable.DefaultShopVAT, updateDate, clsVariable.DocCurrentStaffData.iStaffID)
        'Set PO for all RO in this Document Batch.
        DocumentBatchSQL.SetDocumentReferenceForDocumentInThisBatch(clsVariable.DocDBUtil, clsVariable.DocConn, dbTrans, docBatchData.DocumentBatchID, _
                                                   docBatchData.DocumentShopID, 2, newDocID, docShopID, clsVariable.DocCurrentStaffData.iStaffID, updateDate)

        'Create String for add new document detail
        Dim detailString As New StringBuilder

        Dim documentDetailString As String
        ' Detail indexes run from 1 up in summary-table order. For example, three materials get
        ' indexes 1, 2 and 3.
        Dim documentDetailIndex As Integer = 1
        For i As Integer = 0 To dtSummaryMaterialSmallAmount.Rows.Count - 1
            ' The material's unit and tax data come from dtMaterialDetail. The filter is built
            ' from the raw MaterialID value, and only the first match is used below.
            Dim materialRowFind As DataRow() = dtMaterialDetail.Select("MaterialID = " & dtSummaryMaterialSmallAmount.Rows(i)("MaterialID"))

            ' A null small-unit amount counts as 0, which yields a detail line with zero
            ' quantities.
            If IsDBNull(dtSummaryMaterialSmallAmount.Rows(i)("UnitSmallAmount")) = False Then
                materialSmallAmount = CDec(dtSummaryMaterialSmallAmount.Rows(i)("UnitSmallAmount"))
            Else
                materialSmallAmount = 0
            End If

            ' Without unit data, the small amount is used unchanged as the large amount, and the
            ' unit IDs, unit name and tax type default to 0 or "".
            If materialRowFind.Length = 0 Then
                materialLargeAmount = materialSmallAmount
                unitLargeName = ""
                unitLargeID = 0
                unitSmallID = 0
                materialTaxType = 0
            Else
                ' Large amount = UnitLargeRatio × small amount ÷ UnitSmallRatio. For example,
                ' ratios 1 and 12 with 24 small units give 24 × 1 ÷ 12 = 2. A zero UnitSmallRatio
                ' skips the division, leaving 24.
                materialLargeAmount = CDec(materialRowFind(0)("UnitLargeRatio") * materialSmallAmount)
                If materialRowFind(0)("UnitSmallRatio") <> 0 Then materialLargeAmount = CDec(materialLargeAmount / materialRowFind(0)("UnitSmallRatio"))
                unitLargeID = CInt(materialRowFind(0)("UnitLargeID"))
                unitSmallID = CInt(materialRowFind(0)("UnitSmallID"))
                unitLargeName = CStr(materialRowFind(0)("UnitLargeName"))
                materialTaxType = CInt(materialRowFind(0)("MaterialTaxType"))
            End If
            ' Produces one row's value fragment for a multi-row insert. Supplier code, delivery
            ' costs and the extra values and texts are cast straight from the summary row, so none
            ' of them may be null.
            documentDetailString = InventorySQL.StringForAddNewDocumentDetail(clsVariable.dtDocDetailField, newDocID, docShopID, documentDetailIndex, CInt(dtSummaryMaterialSmallAmount.Rows(i)("MaterialID")), materialLargeAmount, 0, 0, 0, 0, 0, 0, materialTaxType, unitSmallID, _
                                                       unitLargeID, unitLargeName, materialSmallAmount, 0, materialSmallAmount, 0, 0, 0, 1, _
                                                       CStr(dtSummaryMaterialSmallAmount.Rows(i)("SupplierMaterialCode")), CDec(dtSummaryMaterialSmallAmount.Rows(i)("DeliveryCost")), CDec(dtSummaryMaterialSmallAmount.Rows(i)("DeliveryCost2")), _
                                                       CDec(dtSummaryMaterialSmallAmount.Rows(i)("ExtraValue1")), CDec(dtSummaryMaterialSmallAmount.Rows(i)("ExtraValue2")), CDec(dtSummaryMaterialSmallAmount.Rows(i)("ExtraValue3")), CDec(dtSummaryMaterialSmallAmount.Rows(i)("ExtraValue4")), CDec(dtSummaryMaterialSmallAmount.Rows(i)("ExtraValue5")), _
                                                        CStr(dtSummaryMaterialSmallAmount.Rows(i)("ExtraText1")), CStr(dtSummaryMaterialSmallAmount.Rows(i)("ExtraText2")), CStr(dtSummaryMaterialSmallAmount.Rows(i)("ExtraText3")), CStr(dtSummaryMaterialSmallAmount.Rows(i)("ExtraText4")), CStr(dtSummaryMaterialSmallAmount.Rows(i)("ExtraText5")), 0, 0)
            ' Each fragment is followed by ", " so they join into one VALUES list. The surplus
            ' separator after the last one is trimmed below.
            detailString.Append(documentDetailString & ", ")
            documentDetailIndex += 1
        Next
        documentDetailString = detailString.ToString
        ' Strips the trailing ", " left after the last fragment. With an empty summary table the
        ' string is empty and no detail is inserted.
        If Len(documentDetailString) >= 2 Then
            documentDetailString = Mid(documentDetailString, 1, Len(documentDetailString) - 2)

            'Insert Document Detail.
            InventorySQL.InsertGroupOfDocumentDetail(clsVariable.DocDBUtil, clsVariable.DocConn, dbTrans, clsVariable.dtDocDetailField, documentDetailString, False)
        End If
    End Sub


End Module
