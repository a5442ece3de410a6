Imports InventoryDatabaseLayer.SQLConnect.MySQLConnect.SQLQueryCreate
Imports POSInventoryLangModule.MultiLanguage
Imports InventoryDatabaseLayer.SQLConnect.MySQLConnect
Imports pRoMiSeUtil
Imports POSTypeClass
Imports POSDBSQLFront.POSUtilSQL

''' <summary>
''' Holds one adjust document: its header fields, the initial, adjust and summary detail lists, and
''' a price summary for the adjust list and for the summary list. The flags below decide when the
''' update date is written and when the summary is rebuilt.
''' </summary>
Public Class AdjustDocument_Data
    'Data for the adjust document
    Public MainDocumentType As Integer
    Public MainDocumentTypeName As String
    Public MainDocumentForm As Document_Data.DocumentFormType
    Public MainDocumentID As Integer
    Public MainDocumentShopID As Integer
    Public AdjustNo As Integer          'Mark the sequence of adjust document for the doc type (If more than 1, then the first is always 1)
    Public AdjustDocumentType As Integer
    Public DocumentStatus As Integer    'By the Status show in Document_Data
    'The document data of this form
    Public DocumentID As Integer
    Public DocumentShopID As Integer
    Public DocumentDate As Date
    Public DocumentNumber As String
    Public DocumentInventoryID As Integer
    Public DocumentNote As String

    'Ref status follow the ref of Adjust
    Public InvoiceRef As String

    Public DocumentRefStatus As Integer
    Public DocumentRefNumber As String
    Public DocumentRefID As Integer
    Public DocumentRefShopID As Integer
    Public DocumentRefTypeID As Integer

    'The adjuster detail data list

    Public InitialDocDetailList As List(Of AdjustDocumentDetail_Data)       'This is the list used for compare with the Adjust to (re)create the Summary, this list will not changed anymore, but the system will generate it's data from the main document
    Public AdjustDocDetailList As List(Of AdjustDocumentDetail_Data)        'This is the list of the Adjust for add/update/delete the record in the database.
    Public SummaryDocDetailList As List(Of AdjustDocumentDetail_Data)       'Mark as the final set of the material moved from the main document to end the ro, this list is auto-generated from the InitialDocDetailList and AdjustDocDetailList in the separate active part.
    'The price summary in statement
    Public AdjustDocPriceSummary As New DocumentPriceSummary_Data         'We will clear this data every time we loaded the data from the database, then calculate the price in statement again
    Public SummaryDocPriceSummary As New DocumentPriceSummary_Data        'This is the summary in Summary Material List data

    Public MaxAdjustDocDetailID As Integer      'The value is for keep track for the last number used for the new material adjusted
    'Data for display on screen easier
    Public MaterialGroupType As String                  'Mark as the material group that the doc is manual created by SM008Form (selected some of real material group to generate the purchase but the purchase order does not get all the available group in the system in it) (String because if it is MultipleID, there will be more than 1 value in it (a list))
    Public GroupOfMaterialUseInThisDocument As String   'Mark as the Main document may select a part of material to make the inventory (the purchase). This value will continue with the adjust document to limit the material use in Summary (the real one to make the purchase through Adjust)
    Public ListMaterialBy As Integer                    'Mark as the option of the material listed in SM008Form with 0= list mat#ShopID, 1= listed mat#InvID & No order, 2= listed Mat#InvID & stock left in list order

    Public ApproveDocStaffID As Integer                 'This is the staff that approve for the PO / RO / Transfer / Adjust document         

    'ONLY Transfer ReceivedBy
    Public TransferReceiveByStaffID As Integer

    'Data about who create and update , or cancel the Adjust
    Public InsertStaffID As Integer
    Public UpdateStaffID As Integer
    Public CancelStaffID As Integer

    'The date time the document is inserted or updated
    Public InsertDate As Date
    Public UpdateDate As Date
    Public ApproveDate As Date
    Public CancelDate As Date

    'The system will not update the update date anytime the document is loaded from the db and just calculate the price. So we use anything that make this document is changed will make this data become True
    Public ChangeUpdateDate As Boolean
    Public ChangeInSummaryList As Boolean
    Public IsNewDocument As Boolean                     'Used for know the document is not yet exist in the database

    Public CurrentMaxAdjustDetailGroup As Integer
    Public CurrentMaxAdjustLinkGroup As Integer

    ''' <summary>
    ''' The three lists are created once here. ClearAllDocumentData empties AdjustDocDetailList in
    ''' place, so any reference to that list object still points to the same list.
    ''' </summary>
    Public Sub New()
        AdjustDocDetailList = New List(Of AdjustDocumentDetail_Data)
        InitialDocDetailList = New List(Of AdjustDocumentDetail_Data)
        SummaryDocDetailList = New List(Of AdjustDocumentDetail_Data)
    End Sub

    ''' <summary>
    ''' Only the adjust list is emptied. InitialDocDetailList, SummaryDocDetailList, both price
    ''' summaries, the group counters and MaxAdjustDocDetailID keep their values until they are
    ''' reloaded or recalculated.
    ''' </summary>
    Public Sub ClearAllDocumentData()
        'Clear all data for loading a new data
        MainDocumentType = 0
        MainDocumentID = 0
        MainDocumentShopID = 0
        DocumentStatus = 0

        DocumentID = 0
        DocumentShopID = 0
        ' Uses the local machine clock, while SetUpdateDateForThisDocument reads its time from the
        ' database server.
        DocumentDate = Now

        DocumentInventoryID = 0

        AdjustDocDetailList.Clear()
        GroupOfMaterialUseInThisDocument = ""
        ListMaterialBy = 0
        ' Set to -1, not 0 like the other cleared IDs.
        ApproveDocStaffID = -1

        ChangeUpdateDate = False

    End Sub
    ''' <summary>
    ''' Sets the type and form directly, without a database query. Use the other overload to take
    ''' the form from the document type property.
    ''' </summary>
    Friend Sub SetDocumentTypeAndProperty(ByVal mainDocTypeID As Integer, ByVal mainDocForm As Document_Data.DocumentFormType, adjustDocTypeID As Integer, matGroupType As String)
        MainDocumentType = mainDocTypeID
        MainDocumentForm = mainDocForm
        AdjustDocumentType = adjustDocTypeID
        MaterialGroupType = matGroupType
    End Sub
    Friend Sub SetDocumentTypeAndProperty(ByVal clsVariable As ClassGlobalVariable, ByVal mainDocTypeID As Integer)
        MainDocumentType = mainDocTypeID
        'Select case is not allowed to use the class variable, so we need to convert to the IF ELSE
        Dim docTypeProperty As DataTable = InventorySQL.GetDocumentTypeProperty(clsVariable.DocDBUtil, clsVariable.DocConn, mainDocTypeID)
        ' With no property row, the form is picked from the main document type ID itself and
        ' MaterialGroupType becomes "0". An ID not listed leaves MainDocumentForm as it was.
        If docTypeProperty.Rows.Count = 0 Then
            Select Case mainDocTypeID
                Case 1    'PO_MatInStock
                    MainDocumentForm = Document_Data.DocumentFormType.Form_PO
                Case 2    'ROPO
                    MainDocumentForm = Document_Data.DocumentFormType.Form_ROPO
                Case 25   'ROTransfer
                    MainDocumentForm = Document_Data.DocumentFormType.Form_ROFromTransfer
                Case 39   'DirectRO
                    MainDocumentForm = Document_Data.DocumentFormType.Form_DirectRO

                Case 3    'Transfer
                    MainDocumentForm = Document_Data.DocumentFormType.Form_Transfer
                Case 17   'Request
                    MainDocumentForm = Document_Data.DocumentFormType.Form_Request
                Case Else
            End Select
            MaterialGroupType = "0"
        Else
            ' With a property row, the DocumentFormID column decides the form. Its numbers differ
            ' from the type IDs above: Request is 4 here but 17 there. An unlisted form ID leaves
            ' MainDocumentForm as it was.
            Select Case docTypeProperty.Rows(0)("DocumentFormID")
                Case 1  'PO_MatInStock
                    MainDocumentForm = Document_Data.DocumentFormType.Form_PO
                Case 2  'ROPO
                    MainDocumentForm = Document_Data.DocumentFormType.Form_ROPO
                Case 3  'Transfer
                    MainDocumentForm = Document_Data.DocumentFormType.Form_Transfer
                Case 4  'Request
                    MainDocumentForm = Document_Data.DocumentFormType.Form_Request
                Case 5  'ROFromTransfer
                    MainDocumentForm = Document_Data.DocumentFormType.Form_ROFromTransfer
                Case 6  'Transfer With Cost
                    MainDocumentForm = Document_Data.DocumentFormType.Form_TransferWithCost
                Case 7  'RO Transfer With Cost
                    MainDocumentForm = Document_Data.DocumentFormType.Form_ROFromTransferWithCost
                Case 8  'DirectRO
                    MainDocumentForm = Document_Data.DocumentFormType.Form_DirectRO
                Case Else
            End Select

            ' A null column gives an empty string here, not the "0" used when no row exists.
            If Not IsDBNull(docTypeProperty.Rows(0)("MaterialGroupTypeAvailable")) Then
                MaterialGroupType = docTypeProperty.Rows(0)("MaterialGroupTypeAvailable")
            Else
                MaterialGroupType = ""
            End If
        End If


        ' Looked up in both branches, always by the main document type ID.
        AdjustDocumentType = InventorySQL.GetAdjustDocumentTypeID(clsVariable.DocDBUtil, clsVariable.DocConn, mainDocTypeID)
    End Sub
    ''' <summary>
    ''' Takes the highest AdjustDetailGroup from the summary list and the highest AdjustLinkGroup
    ''' from the adjust list. An empty list gives 0. Example: summary groups 1, 3, 2 give 3.
    ''' </summary>
    Friend Sub SetMaxAdjustGroupAndLinkDetail()
        CurrentMaxAdjustDetailGroup = 0
        For Each summaryData As AdjustDocumentDetail_Data In SummaryDocDetailList
            If CurrentMaxAdjustDetailGroup < summaryData.AdjustDetailGroup Then CurrentMaxAdjustDetailGroup = summaryData.AdjustDetailGroup
        Next

        'Set the value
        CurrentMaxAdjustLinkGroup = 0
        For Each detailData As AdjustDocumentDetail_Data In AdjustDocDetailList
            If CurrentMaxAdjustLinkGroup < detailData.AdjustLinkGroup Then CurrentMaxAdjustLinkGroup = detailData.AdjustLinkGroup
        Next

    End Sub
    Friend Sub SetSelectMaterialFromThisDocument(ByVal clsVariable As ClassGlobalVariable, ByVal invID As Integer, ByVal docTypeID As Integer)
        'Query the select from the setting for retrieve the GroupofMaterialUse in this DOCUMENT
        GroupOfMaterialUseInThisDocument = MaterialSQL.GetGroupOfMaterialIDFromMaterialSelectSetting(clsVariable.DocDBUtil, clsVariable.DocConn, invID, docTypeID)
        ' Document type 39 always lists by option 0, without a query. Every other type reads the
        ' option from the stock material type setting.
        Select Case docTypeID
            Case 39                'DirectRO
                ListMaterialBy = 0
            Case Else
                ListMaterialBy = MaterialSQL.ListMaterialFromStockMaterialType(clsVariable.DocDBUtil, clsVariable.DocConn, docTypeID, CStr(invID))
        End Select

    End Sub

    Friend Sub SetUpdateDateForThisDocument(ByVal clsVariable As ClassGlobalVariable, ByVal updateStaffID As Integer)
        'Update the update date for the document
        'Only update when have the document ID and have some changing with the data
        If ChangeUpdateDate = True And DocumentID > 0 Then
            Dim adjustUpdateTime As String = pRoMiSeUtil.pRoMiSeUtil.FormatDateTimeForMySQL(GetServerCurrentDateTime(clsVariable.DocDBUtil, clsVariable.DocConn))
            InventorySQL.UpdateDocumentUpdateDate(clsVariable.DocDBUtil, clsVariable.DocConn, DocumentID, DocumentShopID, adjustUpdateTime, updateStaffID)

            'Reset the change update value to False for prevent the next save update for the same document (because they haven't any real change)
            ChangeUpdateDate = False
        End If
    End Sub


    ''' <summary>
    ''' Call this after AdjustDocDetailList is loaded and before GetMaxAdjustDocDetailID. An empty
    ''' list gives 0, so the first new ID is 1.
    ''' </summary>
    Friend Sub SetMaxAdjustDocDetailID()

        MaxAdjustDocDetailID = 0   'Set to 0 for calculate
        For Each docDetailData As AdjustDocumentDetail_Data In AdjustDocDetailList
            If docDetailData.DocDetailID > MaxAdjustDocDetailID Then MaxAdjustDocDetailID = docDetailData.DocDetailID
        Next
    End Sub
    ''' <summary>
    ''' Each call advances the counter: with a max of 7, two calls return 8 and 9. A call whose ID
    ''' is not used leaves a gap in the numbering.
    ''' </summary>
    Friend Function GetMaxAdjustDocDetailID() As Integer
        MaxAdjustDocDetailID += 1    'The new row detail use the following ID number
        GetMaxAdjustDocDetailID = MaxAdjustDocDetailID
    End Function

    ''' <summary>
    ''' Rebuilds AdjustDocPriceSummary from zero on each call, so it can be rerun after any list
    ''' change. VAT type 0 counts as no VAT; every other value counts as has VAT.
    ''' </summary>
    Friend Sub CalculateAdjustDocDetailPriceSummary(ByVal docDetailTotalPriceRoundType As RoundType)
        'Reset the price summary data
        AdjustDocPriceSummary.SubTotal = 0
        AdjustDocPriceSummary.Discount = 0
        AdjustDocPriceSummary.TotalVAT = 0
        AdjustDocPriceSummary.NetPrice = 0
        AdjustDocPriceSummary.SubTotal_MaterialNoVAT = 0
        AdjustDocPriceSummary.SubTotal_MaterialHasVAT = 0
        AdjustDocPriceSummary.NetPrice_MaterialNoVAT = 0
        AdjustDocPriceSummary.NetPrice_MaterialHasVAT = 0

        'Summary the total price for the adjust document
        For Each modelData As AdjustDocumentDetail_Data In AdjustDocDetailList
            With AdjustDocPriceSummary
                .SubTotal += modelData.MaterialTotalPriceBeforeDiscount
                .Discount += modelData.MaterialDiscount
                .TotalVAT += modelData.MaterialVAT
                .NetPrice += modelData.MaterialNetPrice

                Select Case modelData.MaterialVATType
                    Case 0    'Material no VAT
                        .SubTotal_MaterialNoVAT += modelData.MaterialTotalPriceBeforeDiscount
                        .NetPrice_MaterialNoVAT += modelData.MaterialNetPrice
                    Case Else     'Material has VAT
                        .SubTotal_MaterialHasVAT += modelData.MaterialTotalPriceBeforeDiscount
                        .NetPrice_MaterialHasVAT += modelData.MaterialNetPrice
                End Select

            End With
        Next

        'Calculate the grand total price
        AdjustDocPriceSummary.GrandTotal = AdjustDocPriceSummary.NetPrice + AdjustDocPriceSummary.TotalVAT

        'Round the price value again
        'Correct the purchase grand total price must be the same as the sum in detail 
        Select Case MainDocumentForm
            ' Only the PO and ROPO forms round GrandTotal (NetPrice + TotalVAT, e.g. 100 + 7 =
            ' 107). The split sums always stay unrounded, and other forms keep the unrounded
            ' total.
            Case Document_Data.DocumentFormType.Form_PO, Document_Data.DocumentFormType.Form_ROPO
                AdjustDocPriceSummary.GrandTotal = pRoMiSeUtil.pRoMiSeUtil.RoundingPrice(AdjustDocPriceSummary.GrandTotal, docDetailTotalPriceRoundType, 0, 0)
            Case Else
                'Other doc not yet correct because don't know what will happen about this
        End Select

    End Sub
    ''' <summary>
    ''' Does nothing unless ChangeInSummaryList is True. The flag is not reset here, so each later
    ''' call rebuilds again. With refreshDataInList False, the summary list is totalled as it
    ''' stands.
    ''' </summary>
    Friend Sub RefreshAllDataInSummaryList(ByVal clsVariable As ClassGlobalVariable, ByVal refreshDataInList As Boolean)
        If ChangeInSummaryList = False Then
            Exit Sub
        Else
            ' The summary list is rebuilt from the initial and adjust lists before the totals
            ' below are taken from it.
            If refreshDataInList = True Then AdjustDocumentDataModule.ReCalculateDataInSummaryDocumentDetailList(clsVariable, InitialDocDetailList, AdjustDocDetailList, SummaryDocDetailList)
            'We summarize the summary list to create the summary price total

            'Reset the summary price
            SummaryDocPriceSummary.SubTotal = 0
            SummaryDocPriceSummary.Discount = 0
            SummaryDocPriceSummary.TotalVAT = 0
            SummaryDocPriceSummary.NetPrice = 0
            SummaryDocPriceSummary.SubTotal_MaterialNoVAT = 0
            SummaryDocPriceSummary.SubTotal_MaterialHasVAT = 0
            SummaryDocPriceSummary.NetPrice_MaterialNoVAT = 0
            SummaryDocPriceSummary.NetPrice_MaterialHasVAT = 0
            For Each modelData As AdjustDocumentDetail_Data In SummaryDocDetailList
                With SummaryDocPriceSummary
                    .SubTotal += modelData.MaterialTotalPriceBeforeDiscount
                    .Discount += modelData.MaterialDiscount
                    .TotalVAT += modelData.MaterialVAT
                    .NetPrice += modelData.MaterialNetPrice

                    Select Case modelData.MaterialVATType
                        Case 0     'Material no VAT
                            .SubTotal_MaterialNoVAT += modelData.MaterialTotalPriceBeforeDiscount
                            .NetPrice_MaterialNoVAT += modelData.MaterialNetPrice
                        Case Else     'Material has VAT
                            .SubTotal_MaterialHasVAT += modelData.MaterialTotalPriceBeforeDiscount
                            .NetPrice_MaterialHasVAT += modelData.MaterialNetPrice
                    End Select

                End With
            Next

            'Calculate the grand total price
            SummaryDocPriceSummary.GrandTotal = SummaryDocPriceSummary.NetPrice + SummaryDocPriceSummary.TotalVAT

            'Round the price value again
            'Correct the purchase grand total price must be the same as the sum in detail 
            Select Case MainDocumentForm
                Case Document_Data.DocumentFormType.Form_PO, Document_Data.DocumentFormType.Form_ROPO
                    ' The rounding type comes from clsVariable here, while
                    ' CalculateAdjustDocDetailPriceSummary takes it as a parameter.
                    SummaryDocPriceSummary.GrandTotal = pRoMiSeUtil.pRoMiSeUtil.RoundingPrice(SummaryDocPriceSummary.GrandTotal, clsVariable.DocDetailTotalPriceRoundType, 0, 0)
                Case Else
                    'Other doc not yet correct because don't know what will happen about this
            End Select
        End If

    End Sub
End Class
