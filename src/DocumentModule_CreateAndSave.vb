' Writes inventory documents to MySQL and creates new ones. Each database change runs in a
' serializable transaction on clsVariable.DocConn: it is committed on success, and on any
' exception it is rolled back and the exception text is returned through resultText. Saving a temp
' document gives it a number, moves its detail rows, sets status 1 and marks its reference, then
' writes the header fields, copying them into docData only after commit. The create paths draw a
' document ID inside the transaction, insert the header and any template or referenced detail,
' commit, and then fill docData through LoadDocumentAndItDetail. The RO create paths first look
' for an RO already made from the same reference and load it instead of making another.
Imports pRoMiSeProgramProperty.pRoMiSeProgramProperty
Imports pRoMiSeUtil.pRoMiSeUtil
Imports POSInventoryLangModule.POSInventoryLangModule
Imports POSDBSQLFront
Imports POSDBSQLFront.POSUtilSQL
Imports POSDBSQLFront.POSDocumentIDSQL
Imports POSTypeClass
Imports POSMySQL.POSMySQL
Imports MySql.Data.MySqlClient

Partial Module DocumentModule
#Region "Save New Document Data"
    ''' <summary>
    ''' Writes the header of docData and, while it is still a temp document and
    ''' skipChangeStatusForTempDocument is False, first turns it into a numbered document with
    ''' status 1. Returns False with resultText set when the date check fails or a database step
    ''' throws. Returns True with resultText empty after commit, once docData has been updated from
    ''' the arguments.
    ''' </summary>
    Friend Function SaveDocumentDataIntoDB(ByVal clsVariable As ClassGlobalVariable, ByRef docData As Document_Data, _
                                           ByVal invID As Integer, ByVal toInvID As Integer, ByVal documentDate As Date, _
                                           ByVal termOfPayment As Integer, ByVal creditDay As Integer, ByVal dueDate As Date, _
                                           ByVal vendorID As Integer, ByVal vendorGroupID As Integer, ByVal vendorGroupShopID As Integer, _
                                           ByVal documentNote As String, ByVal invoiceReference As String, _
                                           ByVal skipChangeStatusForTempDocument As Boolean, _
                                           ByRef resultText As String) As Boolean
        'ยกเว้น RO set สถานะเป็น complete เสมอ
        If docData.DocumentType = 53 Then
            'RO -> Complete
        Else
            ' The date check runs only for a temp document that is being finalised. Document type
            ' 53 never reaches it, nor does an already saved document, nor a call with
            ' skipChangeStatusForTempDocument True.
            If (docData.thisDocumentInTemp = True) And Not skipChangeStatusForTempDocument Then
                'ถ้าเอกสารยังไม่เคยบันทึก
                If CheckValidDocumentDateForSaveNewDocument(clsVariable, docData, invID, documentDate, resultText) = False Then
                    Return False
                End If
            End If
        End If

        ' The VAT rate of shop invID is read outside the transaction and passed to whichever
        ' header update runs below.
        Dim VAT As Decimal = InventorySQL.GetShopVAT(clsVariable.DocDBUtil, clsVariable.DocConn, invID)
        Dim strDocumentDate As String = FormatDateForMySQL(documentDate)
        ' The timestamp comes from the database server. The same value stamps the status change
        ' and the header update, and later becomes docData.UpdateDate.
        Dim serverCurrentDate As Date = GetServerCurrentDateTime(clsVariable.DocDBUtil, clsVariable.DocConn)
        Dim strCurrentDateTime As String = FormatDateTimeForMySQL(serverCurrentDate)
        Dim invoiceBeforeVAT As Integer
        ' Forms 2, 3 and 5 pass invoiceBeforeVAT = 1 to the request/transfer/RO update, and every
        ' other form passes 0. For example, form 3 gives 1 and form 4 gives 0. Forms 0, 7 and 8
        ' use the PO update, which does not take this value.
        Select Case docData.DocumentForm
            Case 2, 3, 5
                invoiceBeforeVAT = 1
            Case Else
                invoiceBeforeVAT = 0
        End Select
        Dim strDueDate As String
        ' Date.MinValue means there is no due date. The literal text NULL is handed to the SQL
        ' layer in place of a formatted date.
        If dueDate = Date.MinValue Then
            strDueDate = "NULL"
        Else
            strDueDate = FormatDateTimeForMySQL(dueDate)
        End If

        ' Re-keying, numbering, the detail move, the status change, the reference update and the
        ' header write all commit or roll back together.
        Dim transaction As MySqlTransaction = clsVariable.DocConn.BeginTransaction(IsolationLevel.Serializable)
        Try
            If (docData.thisDocumentInTemp = True) And Not skipChangeStatusForTempDocument Then
                ' A temp document held under a shop ID other than invID is re-keyed. A new ID is
                ' drawn for invID, the existing rows are moved to it, and docData follows, so
                ' every later step in the transaction uses the final ID/shop pair.
                If docData.DocumentShopID <> invID Then
                    'Get new ID
                    Dim newDocumentID As Integer = GetNewDocumentID(clsVariable.DocDBUtil, clsVariable.DocConn, transaction, clsVariable.HeadOrBranch, invID)
                    InventorySQL.UpdateNewDocumentID(clsVariable.DocDBUtil, clsVariable.DocConn, transaction, newDocumentID, invID, docData.DocumentID, docData.DocumentShopID)
                    docData.DocumentID = newDocumentID
                    docData.DocumentShopID = invID
                End If

                'Update document number
                docData.DocumentNumber = InventorySQL.InsertDocumentHeader(clsVariable.DocDBUtil, clsVariable.DocConn, transaction, _
                                                              docData.DocumentID, docData.DocumentShopID, docData.DocumentType, _
                                                              documentDate, clsVariable.DocYearSettingType, clsVariable.DocLangID, True)

                ' The detail rows are moved only after re-keying and numbering, so they land under
                ' the same DocumentID and DocumentShopID that the header now carries.
                InventorySQL.MoveDocDetailFromTempTable(clsVariable.DocDBUtil, clsVariable.DocConn, transaction, clsVariable.dtDocDetailField, docData.DocumentID, docData.DocumentShopID)

                ' Status 1 is written with the server time and the current staff ID.
                InventorySQL.UpdateDocumentStatus(clsVariable.DocDBUtil, clsVariable.DocConn, transaction, docData.DocumentID, docData.DocumentShopID, 1, strCurrentDateTime, _
                                     clsVariable.DocCurrentStaffData.iStaffID)

                ' A document that refers to another one also updates that reference in the same
                ' transaction. Forms 2 and 5 go through ReferedDocument, and every other form
                ' resets the send status of the reference with value 0.
                If docData.DocumentRefID <> 0 Then
                    Select Case docData.DocumentForm
                        Case 2, 5
                            InventorySQL.ReferedDocument(clsVariable.DocDBUtil, clsVariable.DocConn, transaction, docData.DocumentRefID, docData.DocumentRefShopID, clsVariable.DocCurrentStaffData.iStaffID, _
                                            0, strCurrentDateTime, clsVariable.HasIsUpdateDocDetailField)
                        Case Else
                            InventorySQL.UpdateNewSendStatus(clsVariable.DocDBUtil, clsVariable.DocConn, transaction, docData.DocumentRefID, docData.DocumentRefShopID, 0, _
                                                clsVariable.DocCurrentStaffData.iStaffID, strCurrentDateTime)
                    End Select
                End If
            End If

            ' The header update runs on every successful path, temp or not. Forms 0, 7 and 8 write
            ' the vendor, vendor group, payment terms and credit days. Any other form writes the
            ' destination inventory and invoiceBeforeVAT instead.
            Select Case docData.DocumentForm
                Case 0, 7, 8
                    InventorySQL.UpdatePODocument(clsVariable.DocDBUtil, clsVariable.DocConn, transaction, docData.DocumentID, docData.DocumentShopID, invID, _
                                     vendorID, vendorGroupID, vendorGroupShopID, strDocumentDate, Trim(documentNote), Trim(invoiceReference), termOfPayment, creditDay, strDueDate, _
                                     VAT, strCurrentDateTime, clsVariable.DocCurrentStaffData.iStaffID)
                Case Else
                    InventorySQL.UpdateRequestOrTransferOrRODocument(clsVariable.DocDBUtil, clsVariable.DocConn, transaction, docData.DocumentID, docData.DocumentShopID, strDocumentDate, _
                                                        Trim(documentNote), invID, toInvID, Trim(invoiceReference), invoiceBeforeVAT, VAT, strDueDate, _
                                                        strCurrentDateTime, clsVariable.DocCurrentStaffData.iStaffID)
            End Select

            transaction.Commit()

        Catch ex As Exception
            ' ex.ToString carries the message and the stack trace back to the caller; this method
            ' does not log it.
            resultText = ex.ToString
            transaction.Rollback()
            Return False
        End Try

        ' Runs only after commit, and only for a document finalised in this call that came from a
        ' template with nonzero IDs while IsDisplayTemplateCodeInDocumentNumber is set. The
        ' returned number is assigned to docData here.
        If (docData.thisDocumentInTemp = True) And Not skipChangeStatusForTempDocument Then
            If (docData.FromTemplateID <> 0) And (docData.FromTemplateShopID <> 0) And clsVariable.IsDisplayTemplateCodeInDocumentNumber Then
                docData.DocumentNumber = DocumentUtil.SetTemplateCodeFromDocumentTemplateToDocumentNumber(clsVariable, docData.DocumentNumber, docData.FromTemplateID, docData.FromTemplateShopID)
            End If
        End If
        ' docData is brought in line with the values just written, so the caller does not have to
        ' reload it. This point is reached only after a successful commit.
        docData.DocumentDate = documentDate
        docData.DocumentInventoryID = invID
        docData.DocumentToInventoryID = toInvID
        docData.DocumentNote = documentNote
        docData.InvoiceRef = invoiceReference
        docData.TermOfPayment = termOfPayment
        docData.CreditDay = creditDay
        docData.DueDate = dueDate
        docData.UpdateStaffID = clsVariable.DocCurrentStaffData.iStaffID
        docData.UpdateDate = serverCurrentDate
        docData.VendorID = vendorID
        docData.VendorGroupID = vendorGroupID
        docData.VendorGroupShopID = vendorGroupShopID
        ' When skipChangeStatusForTempDocument is True, the temp flag and status stay as they
        ' were, so a later call can still finalise the document.
        If skipChangeStatusForTempDocument = False Then
            docData.DocumentStatus = 1
            docData.thisDocumentInTemp = False
        End If

        resultText = ""

        Return True
    End Function
#End Region

#Region "Save Invoice For RO PO Data"
    ''' <summary>
    ''' Stores the PO date and the totals before and including VAT on a document in its own
    ''' transaction. The same values are copied into docData only after the commit succeeds; on
    ''' failure docData keeps its previous values.
    ''' </summary>
    Friend Function SaveInvoicePODataForRODocumentIntoDB(ByVal clsVariable As ClassGlobalVariable, ByRef docData As Document_Data, _
                                                    ByVal PODate As Date, ByVal POTotalPriceBeforeVAT As Decimal, ByVal POTotalPriceIncludeVAT As Decimal, _
                                                    ByRef resultText As String) As Boolean
        Dim strPODate As String

        ' Date.MinValue is stored as NULL, and any other date is formatted as a date only.
        If PODate = Date.MinValue Then
            strPODate = "NULL"
        Else
            strPODate = FormatDateForMySQL(PODate)
        End If

        Dim transaction As MySqlTransaction = clsVariable.DocConn.BeginTransaction(IsolationLevel.Serializable)
        Try
            InventorySQL.UpdateInvoicePOData(clsVariable.DocDBUtil, clsVariable.DocConn, transaction, docData.DocumentID, docData.DocumentShopID, strPODate, _
                                POTotalPriceBeforeVAT, POTotalPriceIncludeVAT)
            transaction.Commit()
        Catch ex As Exception
            resultText = ex.ToString
            transaction.Rollback()
            Return False
        End Try

        docData.InvoicePODate = PODate
        docData.InvoicePOTotalPriceBeforeVAT = POTotalPriceBeforeVAT
        docData.InvoicePOTotalPriceIncludeVAT = POTotalPriceIncludeVAT

        resultText = ""

        Return True
    End Function
#End Region

#Region "Create New Document"
    ''' <summary>
    ''' Creates a document of documentTypeID under clsVariable.DefaultDocShopID, optionally filled
    ''' from a template, then loads it into docData. A templateID or templateShopID of -1 means no
    ''' template. Template, unit, price and refill tables are read before the transaction opens. ID
    ''' allocation, the header insert and the detail insert run inside it.
    ''' </summary>
    Friend Function CreateNewDocument(ByVal clsVariable As ClassGlobalVariable, ByVal documentTypeID As Integer, _
                                      ByVal invID As Integer, ByVal toInvID As Integer, _
                                      ByVal templateID As Integer, ByVal templateShopID As Integer, _
                                      ByVal isUseTemplateForRefillMaterialAmount As Boolean, _
                                      ByVal referFromDocID As Integer, ByVal referFromDocShopID As Integer, ByVal documentBatchID As Integer, ByVal documentBatchShopID As Integer, _
                                      ByVal docDate As Date, _
                                      ByRef docData As Document_Data, ByRef resultText As String) As Boolean
        Dim functionName As String = "Prepare Data For Add New Document"
        Dim newDocumentID As Integer
        Dim objDocTypeProperty As New DocumentTypeProperty_Data
        ' Resolves the form of the document type and fills objDocTypeProperty, whose
        ' UseDefaultPriceType later drives the default-price lookup.
        Dim documentFrom As Document_Data.DocumentFormType = Document_Data.GetDocumentFrom(clsVariable.DocDBUtil, clsVariable.DocConn, documentTypeID, objDocTypeProperty)
        Dim templateNote As String = ""
        Dim dtMaterialTemplate As DataTable
        Dim dtMaterialAddAmountForRefillStock As DataTable
        Dim groupOfMaterialIDFromTemplate As String
        Dim dtMaterialUnit As DataTable
        Dim dtDefaultPrice As DataTable
        Dim dateString As String
        Dim transaction As MySqlTransaction

        'Get template data 
        If (templateID <> -1) And (templateShopID <> -1) Then
            Dim dtTemplateData As DataTable
            dtTemplateData = TemplateSQL.GetTemplateData(clsVariable.DocDBUtil, clsVariable.DocConn, templateID, templateShopID, clsVariable.DocLangID)
            ' A missing template row or a NULL TemplateNote leaves templateNote empty, and the
            ' header is then saved with an empty note.
            If dtTemplateData.Rows.Count <> 0 Then
                If IsDBNull(dtTemplateData.Rows(0)("TemplateNote")) = False Then
                    templateNote = dtTemplateData.Rows(0)("TemplateNote")
                End If
            End If
            dtMaterialTemplate = TemplateSQL.GetMaterialDetailFromTemplate(clsVariable.DocDBUtil, clsVariable.DocConn, templateID, templateShopID)
            SetAdditionalColumnInDocDetailDataTable(clsVariable, True, dtMaterialTemplate)

            groupOfMaterialIDFromTemplate = ""
            dtMaterialUnit = New DataTable

            'datatable Equipment with unit and remain amount that use as deefault price in this new document.
            dtDefaultPrice = New DataTable

            ' Builds the unit and default-price tables and the comma list of template material
            ' IDs. A unit validation failure stops creation here, before any transaction starts.
            ' An empty DataTable stands in for the document detail, because a new document has
            ' none.
            If SetMaterialUnitAndDefaultPriceDataTable(clsVariable, dtMaterialTemplate, New DataTable, documentFrom, documentTypeID, objDocTypeProperty, _
                                                       docDate, invID, toInvID, _
                                                       groupOfMaterialIDFromTemplate, dtMaterialUnit, dtDefaultPrice, resultText) = False Then
                Return False
            End If
            ' Refill amounts are fetched only on request, for inventory invID and the template's
            ' material list. Otherwise an empty table is passed, so the detail insert receives a
            ' table in every case.
            If isUseTemplateForRefillMaterialAmount = True Then
                'Add amount for refill stock
                dtMaterialAddAmountForRefillStock = InventorySQL.GetMaterialAndAddAmountForRefillStock(clsVariable.DocDBUtil, clsVariable.DocConn, _
                                                                                               invID, groupOfMaterialIDFromTemplate, clsVariable.DocCurrentStaffData.iStaffID)
            Else
                dtMaterialAddAmountForRefillStock = New DataTable
            End If
        Else
            ' Without a template every table is empty and the ID list is blank, so only the header
            ' row is created.
            groupOfMaterialIDFromTemplate = ""
            dtMaterialAddAmountForRefillStock = New DataTable
            dtMaterialUnit = New DataTable
            dtDefaultPrice = New DataTable
            dtMaterialTemplate = New DataTable
        End If

        'Save Data
        dateString = FormatDateTimeForMySQL(GetServerCurrentDateTime(clsVariable.DocDBUtil, clsVariable.DocConn))

        transaction = clsVariable.DocConn.BeginTransaction(IsolationLevel.Serializable)
        Try
            ' functionName names the current step so that the error text shows where the failure
            ' happened.
            functionName = "Get New DocunentID"
            ' The ID is drawn for DefaultDocShopID, not invID. The new document is keyed, inserted
            ' and reloaded under that shop.
            newDocumentID = GetNewDocumentID(clsVariable.DocDBUtil, clsVariable.DocConn, transaction, clsVariable.HeadOrBranch, clsVariable.DefaultDocShopID)

            functionName = "Create New Document"
            Dim docDateString As String
            ' An unset docDate stores NULL as the document date.
            If docDate <> Date.MinValue Then
                docDateString = FormatDateForMySQL(docDate)
            Else
                docDateString = "NULL"
            End If
            InventorySQL.CreateNewDocument(clsVariable.DocDBUtil, clsVariable.DocConn, transaction, clsVariable.dtDocumentField, newDocumentID, clsVariable.DefaultDocShopID, _
                                                invID, toInvID, 0, _
                                                documentTypeID, 0, docDateString, _
                                                referFromDocID, referFromDocShopID, documentBatchID, documentBatchShopID, _
                                                templateID, templateShopID, "NULL", templateNote, _
                                                dateString, clsVariable.DocCurrentStaffData.iStaffID)

            ' Uses the same -1 test as the template lookup above, so detail rows are inserted only
            ' when the template tables were really loaded.
            If (templateID <> -1) And (templateShopID <> -1) Then
                functionName = "Add DocDetail From Template"
                TemplateModule.AddDocDetailBaseOnTemplateData(clsVariable, transaction, newDocumentID, clsVariable.DefaultDocShopID, documentFrom, documentTypeID, _
                                               isUseTemplateForRefillMaterialAmount, dtMaterialTemplate, dtMaterialUnit, dtDefaultPrice, _
                                               dtMaterialAddAmountForRefillStock, False, False, documentFrom)
            End If

            transaction.Commit()
        Catch ex As Exception
            ' Failures here are returned and also written through InsertErrorDetail after
            ' rollback, prefixed with the step name.
            resultText = functionName & " " & ex.ToString
            transaction.Rollback()
            InsertErrorDetail(clsVariable.DocDBUtil, clsVariable.DocConn, resultText)
            Return False
        End Try

        ' The return value is the result of reloading the new document. A load failure therefore
        ' returns False even though the document is already committed.
        Return LoadDocumentAndItDetail(clsVariable, newDocumentID, clsVariable.DefaultDocShopID, True, -1, -1, True, docData, resultText)

    End Function

    ''' <summary>
    ''' Joins the MaterialID of both tables into a comma list, loads the unit ratios for those
    ''' materials, validates the template units against them and, for forms 0, 5 and 7 with a set
    ''' date, loads default prices. For example, template rows 12 and 40 with no detail rows give
    ''' "12, 40", and no rows at all give "-1", so the list is never empty.
    ''' </summary>
    Private Function SetMaterialUnitAndDefaultPriceDataTable(ByVal clsVariable As ClassGlobalVariable, _
                                         ByVal dtMaterialFromTemplate As DataTable, ByVal dtMaterialFromDocDetail As DataTable, _
                                         ByVal docForm As Document_Data.DocumentFormType, ByVal docType As Integer, ByVal docTypeProperty As DocumentTypeProperty_Data, _
                                         ByVal docDate As Date, ByVal invID As Integer, ByVal toInvID As Integer, _
                                         ByRef groupOfMaterialID As String, _
                                         ByRef dtMaterialUnit As DataTable, ByRef dtDefaultPrice As DataTable, _
                                         ByRef resultText As String) As Boolean
        Dim i As Integer
        groupOfMaterialID = ""
        For i = 0 To dtMaterialFromTemplate.Rows.Count - 1
            groupOfMaterialID = groupOfMaterialID & dtMaterialFromTemplate.Rows(i)("MaterialID") & ", "
        Next
        For i = 0 To dtMaterialFromDocDetail.Rows.Count - 1
            groupOfMaterialID = groupOfMaterialID & dtMaterialFromDocDetail.Rows(i)("MaterialID") & ", "
        Next
        If groupOfMaterialID <> "" Then
            ' Drops the trailing ", " left by the loops: "12, 40, " becomes "12, 40".
            groupOfMaterialID = Mid(groupOfMaterialID, 1, Len(groupOfMaterialID) - 2)
        Else
            groupOfMaterialID = "-1"
        End If

        Dim documentTypeForUnitSetting As Integer = ReturnDocumentTypeForUnitSetting(docForm, docType)
        dtMaterialUnit = MaterialSQL.GetAllMaterialUnitRatioForGroupOfMaterial(clsVariable.DocDBUtil, clsVariable.DocConn, groupOfMaterialID)
        ' On a validation failure, the validator's message stays in resultText and is also written
        ' through InsertErrorDetail. dtDefaultPrice is then left as the caller passed it.
        If TemplateModule.TestValidMaterialUnitForTemplateData(clsVariable, dtMaterialFromTemplate, dtMaterialUnit, resultText) = False Then
            InsertErrorDetail(clsVariable.DocDBUtil, clsVariable.DocConn, resultText)
            Return False
        End If

        ' Only forms 0, 5 and 7 get default prices, each looked up for invID. Along with it go
        ' toInvID, the document date with its month and year, the type's default price type and
        ' the staff ID as text. Every other form gets an empty table.
        Select Case docForm
            Case 0, 5, 7
                Dim inventoryIDForMaterialPrice As Integer
                Select Case docForm
                    Case 6
                        inventoryIDForMaterialPrice = toInvID
                    Case 5
                        inventoryIDForMaterialPrice = invID
                    Case Else
                        inventoryIDForMaterialPrice = invID
                End Select
                ' Without a document date no price lookup is made and the table stays empty.
                If docDate <> Date.MinValue Then
                    dtDefaultPrice = MaterialSQL.GetMaterialDefaultPrice(clsVariable.DocDBUtil, clsVariable.DocConn, groupOfMaterialID, inventoryIDForMaterialPrice, _
                                                                         toInvID, FormatDateForMySQL(docDate), docDate.Month, docDate.Year, _
                                                                         docTypeProperty.UseDefaultPriceType, CStr(clsVariable.DocCurrentStaffData.iStaffID))
                Else
                    dtDefaultPrice = New DataTable
                End If
            Case Else
                dtDefaultPrice = New DataTable
        End Select

        resultText = ""
        Return True
    End Function
#End Region

#Region "Create New RO From PO"
    ''' <summary>
    ''' Opens an RO for a PO-type reference. It refuses a missing reference (-1) or one whose stored
    ''' status is 99. If an RO already exists for the reference, it loads that one. Otherwise it
    ''' creates an RO in inventoryID from the reference, copies the vendor and payment terms, and
    ''' loads it.
    ''' </summary>
    Friend Function CreateNewRODocumentFromPO(ByVal clsVariable As ClassGlobalVariable, ByVal roDocumentTypeID As Integer, ByVal refDocumentID As Integer, ByVal refDocumentShopID As Integer, _
                                              ByVal refDocumentStatus As Integer, ByVal refDocumentForm As Document_Data.DocumentFormType, ByVal inventoryID As Integer, _
                                              ByVal copyOnlyMaterialDataFromRef As Boolean, _
                                              ByRef docData As Document_Data, ByRef resultText As String) As Boolean
        If refDocumentID = -1 Then
            resultText = GetLanguageText(clsVariable.dtLangData, clsVariable.DocLangID, 5, "ไม่สามารถสร้างเอกสารได้เนื่องจากไม่มีเอกสารอ้างอิง") '"ไม่สามารถสร้างเอกสารใบรับสินค้าได้เนื่องจากไม่มีใบขอซื้อ"
            Return False
        End If

        Dim PODocument As DataTable = InventorySQL.GetDocument(clsVariable.DocDBUtil, clsVariable.DocConn, refDocumentID, refDocumentShopID, clsVariable.DocLangID)
        ' ROs with status 0 or 1 count as existing, and status 2 is added when the reference is at
        ' status 4. For example, a reference at status 4 gives the filter "0, 1, 2", and any other
        ' status gives "0, 1". A reference row that cannot be found leaves the filter at "0, 1".
        Dim refDocumentStatusString As String = CStr(0) & ", " & CStr(1)
        If PODocument.Rows.Count > 0 Then
            Dim status As Object = PODocument.Rows(0)("DocumentStatus")
            If status = 4 Then
                refDocumentStatusString = refDocumentStatusString & ", " & CStr(2)
            ElseIf status = 99 Then
                ' Type 63 gets one localized message and any other type another; in both cases
                ' nothing is created.
                Dim PODocumentTypeID As Object = PODocument.Rows(0)("DocumentTypeID")
                If PODocumentTypeID = 63 Then
                    resultText = GetLanguageText(clsVariable.dtLangData, clsVariable.DocLangID, 6, "เอกสาร PR ถูกยกเลิกไปแล้ว ไม่สามารถอนุญาตให้รับสินค้าได้")
                Else
                    resultText = GetLanguageText(clsVariable.dtLangData, clsVariable.DocLangID, 7, "เอกสาร PO ถูกยกเลิกไปแล้ว ไม่สามารถอนุญาตให้รับสินค้าได้")
                End If
                Return False
            End If
        End If

        Dim dtRODocumentFromReference As DataTable = InventorySQL.GetDocumentFromReference(clsVariable.DocDBUtil, clsVariable.DocConn, refDocumentID, refDocumentShopID, CStr( _
                                                                                       roDocumentTypeID), refDocumentStatusString)
        ' Only the first returned RO is used. One still at status 0 is loaded with True, like a
        ' freshly created RO, and any other status with False.
        If dtRODocumentFromReference.Rows.Count > 0 Then
            If dtRODocumentFromReference.Rows(0)("DocumentStatus") = 0 Then
                Return LoadDocumentAndItDetail(clsVariable, dtRODocumentFromReference.Rows(0)("DocumentID"), dtRODocumentFromReference.Rows(0)("ShopID"), True, -1, -1, True, docData, resultText)
            Else
                Return LoadDocumentAndItDetail(clsVariable, dtRODocumentFromReference.Rows(0)("DocumentID"), dtRODocumentFromReference.Rows(0)("ShopID"), False, -1, -1, True, docData, resultText)
            End If
        End If

        Dim currentDateString As String = FormatDateTimeForMySQL(GetServerCurrentDateTime(clsVariable.DocDBUtil, clsVariable.DocConn))

        Dim newDocumentID As Integer
        Dim documentShopID As Integer
        Dim transaction As MySqlTransaction = clsVariable.DocConn.BeginTransaction(IsolationLevel.Serializable)
        Try
            ' inventoryID is used as the shop ID, the inventory and the destination of the new RO.
            documentShopID = inventoryID
            newDocumentID = GetNewDocumentID(clsVariable.DocDBUtil, clsVariable.DocConn, transaction, clsVariable.HeadOrBranch, documentShopID)

            ' The caller's refDocumentStatus, not the stored status read above, picks the copy
            ' method. Status 2 copies the whole reference as Form_ROPO and honours
            ' copyOnlyMaterialDataFromRef. Any other status builds from the referred document with
            ' refDocumentForm and the default shop VAT.
            If refDocumentStatus = 2 Then
                InventorySQL.CreateNewDocumentBaseOnWholeDocument(clsVariable.DocDBUtil, clsVariable.DocConn, transaction, clsVariable.dtDocumentField, clsVariable.dtDocDetailField, newDocumentID, documentShopID, _
                                                     inventoryID, inventoryID, _
                                                     0, Document_Data.DocumentFormType.Form_ROPO, roDocumentTypeID, _
                                                     0, "", currentDateString, clsVariable.DocCurrentStaffData.iStaffID, _
                                                     refDocumentID, refDocumentShopID, 0, 0, True, False, copyOnlyMaterialDataFromRef, True)
            Else
                InventorySQL.CreateNewDocumentFromReferedDocument(clsVariable.DocDBUtil, clsVariable.DocConn, transaction, clsVariable.dtDocumentField, clsVariable.dtDocDetailField, newDocumentID, documentShopID, _
                                                     inventoryID, inventoryID, _
                                                     0, roDocumentTypeID, 0, _
                                                     "", currentDateString, clsVariable.DocCurrentStaffData.iStaffID, _
                                                     refDocumentID, refDocumentShopID, refDocumentForm, 0, _
                                                     0, clsVariable.DefaultShopVAT)
            End If
            ' Vendor and payment terms are copied from the reference after either creation method,
            ' inside the same transaction, so a failure here also undoes the new RO.
            InventorySQL.SetROVendorAndTermOfPaymentFromPODocument(clsVariable.DocDBUtil, clsVariable.DocConn, transaction, newDocumentID, documentShopID, _
                                                      refDocumentID, refDocumentShopID)

            transaction.Commit()
        Catch ex As Exception
            resultText = ex.ToString
            transaction.Rollback()
            Return False
        End Try

        Return LoadDocumentAndItDetail(clsVariable, newDocumentID, documentShopID, True, -1, -1, True, docData, resultText)
    End Function
#End Region

#Region "Create New RO From Transfer"
    ''' <summary>
    ''' Transfer counterpart of the PO path. It refuses a missing reference and reuses an RO already
    ''' created from the transfer. Otherwise it copies the whole transfer into a new
    ''' Form_ROFromTransfer document in inventoryID and passes fromInventoryID to the copy.
    ''' </summary>
    Friend Function CreateNewRODocumentFromTransfer(ByVal clsVariable As ClassGlobalVariable, ByVal roDocumentTypeID As Integer, ByVal refDocumentID As Integer, ByVal refDocumentShopID As Integer, _
                                              ByVal refDocumentStatus As Integer, ByVal inventoryID As Integer, ByVal fromInventoryID As Integer, _
                                              ByRef docData As Document_Data, ByRef resultText As String) As Boolean
        If refDocumentID = -1 Then
            resultText = GetLanguageText(clsVariable.dtLangData, clsVariable.DocLangID, 5, "ไม่สามารถสร้างเอกสารได้เนื่องจากไม่มีเอกสารอ้างอิง") '"ไม่สามารถสร้างเอกสารใบรับสินค้าได้เนื่องจากไม่มีใบขอซื้อ"
            Return False
        End If

        ' Unlike the PO path, ROs at statuses 0, 1 and 2 are searched every time, and the
        ' reference's own row is not read.
        Dim dtRODocumentFromReference As DataTable = InventorySQL.GetDocumentFromReference(clsVariable.DocDBUtil, clsVariable.DocConn, refDocumentID, refDocumentShopID, CStr(roDocumentTypeID), "0,1,2")
        If dtRODocumentFromReference.Rows.Count > 0 Then
            Dim i As Integer
            Dim status As Object
            ' Rows are scanned in order and the first one at status 0, 1 or 2 is loaded: status 0
            ' with True, and status 1 or 2 with False. A row at any other status is passed over,
            ' and if every row is passed over a new RO is created.
            For i = 0 To dtRODocumentFromReference.Rows.Count - 1
                status = dtRODocumentFromReference.Rows(i)("DocumentStatus")
                If (status = 1) OrElse (status = 2) Then
                    Return LoadDocumentAndItDetail(clsVariable, dtRODocumentFromReference.Rows(i)("DocumentID"), dtRODocumentFromReference.Rows(i)("ShopID"), False, -1, -1, True, docData, resultText)
                ElseIf status = 0 Then
                    Return LoadDocumentAndItDetail(clsVariable, dtRODocumentFromReference.Rows(i)("DocumentID"), dtRODocumentFromReference.Rows(i)("ShopID"), True, -1, -1, True, docData, resultText)
                End If
            Next
        End If

        Dim currentDateString As String = FormatDateTimeForMySQL(GetServerCurrentDateTime(clsVariable.DocDBUtil, clsVariable.DocConn))

        Dim newDocumentID As Integer
        Dim documentShopID As Integer
        Dim transaction As MySqlTransaction = clsVariable.DocConn.BeginTransaction(IsolationLevel.Serializable)
        Try
            documentShopID = inventoryID
            newDocumentID = GetNewDocumentID(clsVariable.DocDBUtil, clsVariable.DocConn, transaction, clsVariable.HeadOrBranch, documentShopID)

            ' The whole transfer is copied with copyOnlyMaterialDataFromRef fixed at False, so
            ' there is no materials-only variant here.
            InventorySQL.CreateNewDocumentBaseOnWholeDocument(clsVariable.DocDBUtil, clsVariable.DocConn, transaction, clsVariable.dtDocumentField, clsVariable.dtDocDetailField, newDocumentID, documentShopID, _
                                                 inventoryID, inventoryID, _
                                                 fromInventoryID, Document_Data.DocumentFormType.Form_ROFromTransfer, roDocumentTypeID, _
                                                 0, "", currentDateString, clsVariable.DocCurrentStaffData.iStaffID, _
                                                 refDocumentID, refDocumentShopID, 0, 0, True, False, False, True)
            transaction.Commit()
        Catch ex As Exception
            resultText = ex.ToString
            transaction.Rollback()
            Return False
        End Try

        ' As in the other create paths, the result is whatever reloading the committed RO returns.
        Return LoadDocumentAndItDetail(clsVariable, newDocumentID, documentShopID, True, -1, -1, True, docData, resultText)
    End Function
#End Region

End Module
