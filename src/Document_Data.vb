' Holds the in-memory state of one inventory document being edited: its header, detail lines,
' vendor and staff fields and price summary. It also defines shared constants for document types,
' statuses, permissions and forms. The shared helpers turn a document type ID into a form, the
' linked come-from and go-to type IDs and a property object. They read the document type property
' rows first and fall back to a fixed mapping when no row exists. SetDocumentTypeAndProperty runs
' the instance fields through that lookup, then loads the material group, the adjust type and, for
' transfer-family forms, the group settings. Detail IDs are handed out by SetMaxDocDetailID
' followed by GetMaxDocDetailID, CalculateSummaryDocDetailPrice rebuilds DocSummary from
' DocDetailList, and SetUpdateDateForThisDocument writes the update stamp only after the change
' flag has been set.
Imports POSInventoryLangModule.POSInventoryLang
Imports pRoMiSeUtil.pRoMiSeUtil
Imports pRoMiSeProgramProperty.ProgramPropertyFunction
Imports POSDBSQLFront

''' <summary>
''' Project-wide constants grouped by purpose. The groups reuse the same small integers, so
''' ORDERMATERIAL_BYCODE (1) and ORDERINVENTORY_BYCODEANDNAME (1) are equal, and a value only means
''' something when compared within its own group.
''' </summary>
Module GlobalVariable
    ' for list material to show in dialog add material
    Public Const LISTMATERIAL_ALL As Integer = 0
    Public Const LISTMATERIAL_MONTHLYSTOCK As Integer = 1
    ' global variable for order list material dialog
    Public Const ORDERMATERIAL_BYCODE As Integer = 1
    Public Const ORDERMATERIAL_BYNAME As Integer = 2
    Public Const ORDERMATERIAL_BYID As Integer = 3
    Public Const ORDERMATERIAL_BYEACHMATERIALCODE As Integer = 4
    Public Const ORDERMATERIAL_BYEACHMATERIALNAME As Integer = 5
    Public Const ORDERMATERIAL_BYEACHMATERIALID As Integer = 6
    ' from report select material by 
    Public Const ORDERINVENTORY_BYNAME As Integer = 0
    Public Const ORDERINVENTORY_BYCODEANDNAME As Integer = 1
    Public Const ORDERINVENTORY_BYID As Integer = 2
    ' permission id
    Public Const PERMISSION_DOCUMENT_PO As Integer = 15045
    Public Const PERMISSION_DOCUMENT_PO2 As Integer = 15127
    Public Const PERMISSION_DOCUMENT_TRANSFER As Integer = 15047
    Public Const PERMISSION_DOCUMENT_REQUEST As Integer = 15048
    Public Const PERMISSION_DOCUMENT_ROPO As Integer = 15061
    Public Const PERMISSION_DOCUMENT_ROPO2 As Integer = 15128
    Public Const PERMISSION_DOCUMENT_DIRECTRO As Integer = 15062
    Public Const PERMISSION_DOCUMENT_ROTRANSFER As Integer = 15079
    Public Const PERMISSION_DOCUMENT_PREFINISH As Integer = 15096
    Public Const PERMISSION_DOCUMENT_TRANSFERWITHCOST As Integer = 15119
    Public Const PERMISSION_DOCUMENT_ROTRANSFERWITHCOST As Integer = 15120
    Public Const PERMISSION_DOCUMENT_REQEUSTPO As Integer = 15140
    Public Const PERMISSION_IMPORTSUPPILERMATERIALCODE As Integer = 15126
    Public Const PERMISSION_DOCUMENT_ADJUSTSTOCK As Integer = 15056
    Public Const PERMISSION_DOCUMENT_DAILYSTOCK As Integer = 15050
    Public Const PERMISSION_DOCUMENT_WEEKLYSTOCK As Integer = 1565
    Public Const PERMISSION_DOCUMENT_MONTHLYSTOCK As Integer = 15051
End Module

''' <summary>
''' Marked Serializable, so serializing an instance walks every field below. That includes
''' DocDetailList, DocSummary, DocumentTransferProperty, DocumentTypeProperty and
''' TemplateLockProperty, so their types must be serializable as well.
''' </summary>
<Serializable()> Public Class Document_Data
    ''' <summary>
    ''' Enumerates export targets that can be chosen for the approve step; 0 means no export.
    ''' </summary>
    Enum ExportDocumentDataWhenApproveType
        None = 0
        ForSysaria = 1
        ForZenvovex = 2
    End Enum
    ' declare variables below which want to log when add/update/delete
    Public DocumentType As Integer
    Public DocumentTypeName As String
    ''' <summary>
    ''' Filled by reference inside SetDocumentTypeAndProperty. Both CalculateSummaryDocDetailPrice
    ''' and the transfer-group loading branch on it, so it must be set before either runs.
    ''' </summary>
    Public DocumentForm As DocumentFormType
    ' we use this variable when add new document
    ' ex. in check stock document, we not use @UseComeFromDocument and @UseComeFromDocumentType variables
    ' because in stock document, we can add document without choose document from in the past. 
    Public ComeFromDocumentType As Integer
    ''' <summary>
    ''' Filled by reference in SetDocumentTypeAndProperty. It stays 0 when the type has no follow-on
    ''' document type.
    ''' </summary>
    Public GoToDocumentType As Integer
    ' adjust stock
    Public AdjustDocumentType As Integer

    ''' <summary>
    ''' Created non-null at construction. It is replaced only for the six transfer-family forms in
    ''' SetDocumentTypeAndProperty, so other forms keep this default or whatever an earlier call
    ''' loaded.
    ''' </summary>
    Public DocumentTransferProperty As DocumentTypeFromTransferGroup_Data = New DocumentTypeFromTransferGroup_Data

    ''' <summary>
    ''' Filled by reference from GetComeFromAndGoToDocumentTypeIDAndDocumentForm, which always
    ''' builds a new object from the looked-up table, even when the table is empty.
    ''' </summary>
    Public DocumentTypeProperty As DocumentTypeProperty_Data
    Public IsAddReduceDocument As Integer
    Public MovementInStock As Integer

    ''' <summary>
    ''' Stored in ViewMode. The values are plain 0 to 3, so a field left uninitialised reads as
    ''' NormalMode.
    ''' </summary>
    Enum DocumentViewMode
        NormalMode = 0
        ViewFromNewSendMode = 1
        ViewOnlyOneDocumentMode = 2
        ViewAdjustDocumentMode = 3
    End Enum
    ' ============================================================================================================
    ' declare temp variables
    ' ============================================================================================================
    ' keep current document from database
    Public DocumentID As Integer
    Public DocumentShopID As Integer
    Public DocumentStatus As Integer
    ' this variable use for edit temp document
    Public DocumentRefID As Integer
    Public DocumentRefShopID As Integer
    Public DocumentRefStatus As Integer
    Public DocumentRefTypeID As Integer
    '' keep curren tbatch of documnet
    Public DocumentBatchID As Integer
    Public DocumentBatchShopID As Integer
    ' from template document
    Public FromTemplateID As Integer
    Public FromTemplateShopID As Integer
    Public TemplateLockProperty As DocumentLockEditProperty_Data = New DocumentLockEditProperty_Data
    'keep document date which user select
    Public DocumentDate As Date
    'keep document number
    Public DocumentNumber As String
    ' keep document ref number
    Public DocumentRefNumber As String
    ' keep from inventory id for add new material
    Public DocumentInventoryID As Integer
    ' for transfer
    Public DocumentToInventoryID As Integer
    ' for r/o transfer
    Public DocumentFromInventoryID As Integer
    ' for temp document
    Public thisDocumentInTemp As Boolean
    ' keep document note
    Public DocumentNote As String
    ' keep invoice ref from purchase ref
    Public InvoiceRef As String

    ' keep material detail for each document
    Public DocDetailList As New List(Of DocumentDetail_Data)
    ' keep summary price for every document detail
    Public DocSummary As New DocumentPriceSummary_Data
    ' keep max doc detail id 
    Public MaxDocDetailID As Integer
    ' keep group of material id that use in this document type
    ' before put materialid to this variable put (1,2,3,........)
    Public MaterialGroupType As String
    ' this variable use for save current document type is use which material
    Public GroupOfMaterialUseInThisDocument As String
    ' keep type of material list
    Public ListMaterialBy As Integer
    ' this variabel will keep lock status for every document detail
    Public LockEditDocDetail As Boolean
    ' ---------------------------------------------------------------------------
    ' these property are used for purchase order document only 
    ' keep vendor id
    Public VendorID As Integer
    Public VendorGroupID As Integer
    Public VendorGroupShopID As Integer
    ' keep due date of purchase order
    Public DueDate As Date
    ' keep terms of payment and credit day
    Public TermOfPayment As Integer
    Public CreditDay As Integer
    Public InvoicePODate As Date
    Public InvoicePOTotalPriceBeforeVAT As Decimal
    Public InvoicePOTotalPriceIncludeVAT As Decimal
    Public CompareAmountFromType As Integer
    Public CountNoForCompare As Integer
    ' --------------------------------------------------------------------------

    ' keep approve staff
    Public ApproveDocStaffID As Integer
    ' keep transfer/receive staff
    Public TransferReceiveByStaffID As Integer
    ' staff id
    Public InsertStaffID As Integer
    Public UpdateStaffID As Integer
    Public CancelStaffID As Integer
    ' insert date
    Public InsertDate As Date
    ' update date
    Public UpdateDate As Date
    ' approve date
    Public ApproveDate As Date
    ' cancel date
    Public CancelDate As Date
    ' use for declare wether app need update the document update date or not
    Public ChangeUpdateDate As Boolean
    ' keep view mode
    Public ViewMode As DocumentViewMode


    ' ต้องอัพเดต mapping ทุกครั้งที่มีการเพิ่ม/ลดให้ตรงกับ ROTransfer Dialog
    Enum DocumentFormType
        ''' <summary>
        ''' GetComeFromAndGoToDocumentTypeIDAndDocumentForm only ever produces values 0 to 14. Every
        ''' alias below shares one of those values, so DocumentFormType.RO =
        ''' DocumentFormType.Form_ROFromTransfer is True, and ToString on such a value may return
        ''' any of the names that share it.
        ''' </summary>
        Form_PO = 0
        Form_ROPO = 1
        Form_Transfer = 2
        Form_Request = 3
        Form_ROFromTransfer = 4
        Form_TransferWithCost = 5
        Form_ROFromTransferWithCost = 6
        Form_DirectRO = 7
        Form_ReturnToVendor = 8
        Form_PrepareMaterial = 9
        Form_Prefinish = 10
        Form_AddMaterialForPrefinish = 11
        Form_ReduceMaterialForPrefinish = 12
        Form_AddReduceDocument = 13
        ''' <summary>
        ''' UnknownForm (14) is the starting value of every lookup. It is kept when no fallback case
        ''' matches or when DocumentFormID is outside 1 to 14.
        ''' </summary>
        UnknownForm = 14
        ' Other names the code uses for the forms above.
        Request = Form_Request
        Transfer = Form_Transfer
        TransferInChangeUnit = Form_TransferWithCost
        RO = Form_ROFromTransfer
        ROInChangeUnit = Form_ROFromTransferWithCost
        Prepare = Form_PrepareMaterial
        RequestGroup = Form_Request
        PrepareGroup = Form_PrepareMaterial
        TransferGroup = Form_Transfer
        ReduceTransferGroup = Form_ROFromTransfer
        TransferRequest = Form_Request
        TransferOrder = Form_Transfer
        TransferWithCost = Form_TransferWithCost
        TransferComplete = Form_ROFromTransfer
        TypeRequestDocument = Form_Request
        TypePrepareDocument = Form_PrepareMaterial
        TypeTransferDocument = Form_Transfer
        TypeReceiveOrderDocument = Form_ROFromTransfer
        Request_Material_Form = Form_Request
        Prepare_Material_Form = Form_PrepareMaterial
        DocMaterialPrepare = Form_PrepareMaterial
        PO = Form_PO
        POForm = Form_PO
        DocForm_PO = Form_PO
        DocPurchaseForm = Form_PO
        Form_PurchaseOrder = Form_PO
        Form_POToRO = Form_ROPO
        Form_ReceiveProcess = Form_ROPO
        Form_PrepareProduct = Form_PrepareMaterial
        ReturnForm = Form_ReturnToVendor
        ImportForm = Form_DirectRO
        PR = Form_PrepareMaterial
        TRO = Form_Transfer
        Form_RO = Form_ROFromTransfer
        Form_TransferReceipt = Form_ROFromTransfer
        Form_GROMutipleSource = Form_Prefinish
        ' Forms this engine never gives a document; from 100 so that none equals a form above or a DocumentTypeID.
        Form_DR = 100
        Form_PRWithNet = 101
        Form_AutoDROFromTransfer = 103
        Form_RequestTransfer = 104
        Form_NoUnitPrice = 105
        Form_UnitPrice = 106
        Form_PRToRO = 107
        Form_BillToRO = 108
        Form_DOToRO = 109
        Form_DOToROCheckLot = 110
        Form_DOCheckLotCheckStatus = 111
        Form_CountStockDocument = 113
        Form_OrderDocument = 114
        Form_Adjust = 115
        Form_OrderDocumentFromCompareForm = 116
        Form_DeliveryReceipt = 117
        Form_Payment = 118
        Form_StockOnlyTransfer = 119
        Form_Receipt = 120
        Form_ReturnInvoice = 121
        Form_ReturnReceiptFromCustomer = 122
        Form_ReturnReceiptFromVendor = 123
        Form_StockOnlyTransferReceipt = 125
        Form_PurchaseOrder_VAT = 126
        Form_ReceiveProcess_VAT = 127
        Form_VendorRequest_VAT_F = 128
        Form_VendorRequest_VAT_R = 129
        Form_TransferFromBranch = 130
        TransferBatch = 131
        REORDER = 132
        SOTI = 133
        CONSOIGN = 134
        RTS = 136
        STO = 138
        Request_Reuturn_Form = 139
        Return_Order_Form = 140
        AdjustmentDebitDoc = 141
        DeliveryRequestDoc = 142
        GoodsReceiptReturnDoc = 143
        ReturnOrderDoc = 144
        InputStockFromBuySupplierForm = 145
        ADJUSTSTOCK = 146
        ADJUSTEXPIREDPRODUCTFORM = 147
        PayBillForm = 148
        PrepareConvertProductForm = 149
        RequestBuyForm = 150
        OrderSupplierForm = 151
        ConvertProductForm = 152
        ProductOutputForm = 153
        DocAddSubOrderForm = 154
        DocFixedOrderForm = 155
        DocReturnOrderForm = 156
        DocStockTransfer = 157
        DocCheckBackStockToTransFromPO = 158
        DocSpoilForm = 159
        DocTransferSpoilForm = 160
        DocForm_PR = 161
        RequestType = 162
        ReturnType = 163
        dfPR = 164
        dfTI = 165
        EXPORT = 166
        MOVE = 167
        AddDocDetailIn = 168
        EditDocDetailIn = 169
        AddDocDetailBe = 170
        WithVendorForm = 172
        WithCustomerForm = 173
    End Enum
    ' Status names the code uses; a nested type cannot share its name with the DocumentStatus field.
    Enum DocumentStatusType
        ''' <summary>
        ''' Each name takes its value from a DOCUMENTSTATUS_ constant below. As a result, [Partial]
        ''' and Order_Delivering both equal 3, and Cancelled and Order_Cancelled both equal 99.
        ''' </summary>
        Order_NewDocument = DOCUMENTSTATUS_TEMP
        Edited = DOCUMENTSTATUS_WORKING
        Approved = DOCUMENTSTATUS_APPROVE
        [Partial] = DOCUMENTSTATUS_REFERED
        Order_Delivering = DOCUMENTSTATUS_REFERED
        Finished = DOCUMENTSTATUS_FINISH
        Cancelled = DOCUMENTSTATUS_CANCEL
        Order_Cancelled = DOCUMENTSTATUS_CANCEL
    End Enum
    ''' <summary>
    ''' DocumentTypeID values. The fallback mapping in
    ''' GetComeFromAndGoToDocumentTypeIDAndDocumentForm switches on these, so for example 17 maps to
    ''' Form_Request with a go-to type of 3.
    ''' </summary>
    Public Const DOCUMENTTYPE_PO = 1
    Public Const DOCUMENTTYPE_ROPO = 2
    Public Const DOCUMENTTYPE_ROTRANSFER = 25
    Public Const DOCUMENTTYPE_ROTRANSFERWITHCOST = 47
    Public Const DOCUMENTTYPE_DIRECTRO = 39
    Public Const DOCUMENTTYPE_ROCREATEPO = 56
    Public Const DOCUMENTTYPE_RETURNTOVENDOR = 40
    Public Const DOCUMENTTYPE_TRANSFER = 3
    Public Const DOCUMENTTYPE_TRANSFERWITHCOST = 46
    Public Const DOCUMENTTYPE_TRANSFERNOINVENTORY = 6
    Public Const DOCUMENTTYPE_REQUEST = 17
    Public Const DOCUMENTTYPE_ADJUSTDIRECTRO = 50
    Public Const DOCUMENTTYPE_ADJUSTTRANSFERSTOCKCOUNT = 53
    Public Const DOCUMENTTYPE_ADJUSTTRANSFERSTOCK = 54
    Public Const DOCUMENTTYPE_PREPAREMATERIAL = 55
    Public Const DOCUMENTTYPE_MONTHLYSTOCK = 7
    Public Const DOCUMENTTYPE_DAILYSTOCK = 24
    Public Const DOCUMENTTYPE_WEEKLYSTOCK = 30
    Public Const DOCUMENTTYPE_ADJUSTSTOCK = 57
    Public Const DOCUMENTTYPE_TRANSFERSTOCK = 10
    Public Const DOCUMENTTYPE_DAILYSTOCK_ADD = 18
    Public Const DOCUMENTTYPE_DAILYSTOCK_REDUCE = 19
    Public Const DOCUMENTTYPE_WEEKLYSTOCK_ADD = 31
    Public Const DOCUMENTTYPE_WEEKLYSTOCK_REDUCE = 32
    Public Const DOCUMENTTYPE_MONTHLYSTOCK_ADD = 22
    Public Const DOCUMENTTYPE_MONTHLYSTOCK_REDUCE = 23
    Public Const DOCUMENTTYPE_ADJUSTSTOCK_ADD = 58
    Public Const DOCUMENTTYPE_ADJUSTSTOCK_REDUCE = 59
    Public Const DOCUMENTTYPE_PURCHASE_REQUEST = 63
    Public Const DOCUMENTTYPE_YIELDMATERIAL = 64

    ''' <summary>
    ''' These two IDs are far above the other type IDs, and the fallback mapping handles neither of
    ''' them.
    ''' </summary>
    Public Const DOCUMENTTYPE_TRANSFERBAKERY_DORO = 1000
    Public Const DOCUMENTTYPE_REQUESTBAKERY_DORO = 1002

    Public Const DOCUMENTTYPE_SALE = 20
    Public Const DOCUMENTTYPE_VOID = 21
    Public Const DOCUMENTTYPE_RECEIPT = 8
    Public Const DOCUMENTTYPE_PREFINISH = 12
    Public Const DOCUMENTTYPE_REDUCEFORPREFINISH = 13
    Public Const DOCUMENTTYPE_ADDFORPREFINISH = 27
    Public Const DOCUMENTTYPE_ORDERAMOUNT_PREFINISH = 26
    Public Const DOCUMENTTYPE_UNIT_ADJUSTSTOCK As Integer = 0

    ' list of document/document detail status
    Public Const DOCUMENTSTATUS_TEMP = 0
    Public Const DOCUMENTSTATUS_WORKING = 1
    Public Const DOCUMENTSTATUS_APPROVE = 2
    Public Const DOCUMENTSTATUS_REFERED = 3
    Public Const DOCUMENTSTATUS_FINISH = 4
    Public Const DOCUMENTSTATUS_CANCEL = 99
    Public Const DOCUMENTSTATUS_NODOCSELECT = -1

    ' list of staff view filter type
    Public Const STAFFVIEWTYPE_STOCKCARD = 1
    Public Const STAFFVIEWTYPE_JALLABEX = 2
    Public Const STAFFVIEWTYPE_TRANSFER = 3
    Public Const STAFFVIEWTYPE_REQUEST = 4

    ' hq inventory id
    Public Const HQINVENTORYID = 1

    ' material type
    ' this is for listview material automatic height (parameter listview)
    Public Const MATERIALTYPE_ALLMATERIAL = -1
    Public Const MATERIALTYPE_NORMAL = 1
    Public Const MATERIALTYPE_PREFINISH = 2
    ' vat
    Public Const TAXTYPE_NOVAT = 0
    Public Const TAXTYPE_EXCLUDEVAT = 1
    Public Const TAXTYPE_INCLUDEVAT = 2

    ''' <summary>
    ''' Resets the per-document state before a new or different document is loaded. IDs go to 0 and
    ''' vendor and staff IDs go to -1. DocumentDate takes the local clock, unlike UpdateDate, which
    ''' comes from the server. DocumentType, DocumentForm, DocSummary, the batch and template fields
    ''' and the property objects are left as they are.
    ''' </summary>
    Public Sub ClearAllDocumentData()
        ' when we want to clear all data then set these variables to default
        DocumentStatus = 0
        DocumentID = 0
        DocumentShopID = 0
        DocumentRefID = 0
        DocumentRefShopID = 0
        DocumentRefStatus = 0
        DocumentDate = Now
        DocumentInventoryID = 0
        DocumentToInventoryID = 0
        DocumentFromInventoryID = 0
        thisDocumentInTemp = False
        DocDetailList.Clear()
        MaxDocDetailID = 0
        GroupOfMaterialUseInThisDocument = ""
        ListMaterialBy = 0
        VendorID = -1
        VendorGroupID = -1
        VendorGroupShopID = -1
        CompareAmountFromType = 0
        ApproveDocStaffID = -1
        TransferReceiveByStaffID = -1
        ChangeUpdateDate = False
    End Sub

    ''' <summary>
    ''' Resets only the three vendor fields, using the same -1 sentinel as ClearAllDocumentData, so
    ''' the vendor can be changed without clearing the rest of the document.
    ''' </summary>
    Friend Sub ClearVendorDetail()
        VendorID = -1
        VendorGroupID = -1
        VendorGroupShopID = -1
    End Sub

    ''' <summary>
    ''' Returns only the form for a type ID. The go-to and come-from IDs are passed as literals and
    ''' discarded, while docTypeProperty is filled by reference with the property built from the
    ''' same lookup.
    ''' </summary>
    Friend Shared Function GetDocumentFrom(dbUtil As POSMySQL.POSControl.CDBUtil, ByVal docConn As MySql.Data.MySqlClient.MySqlConnection, docTypeID As Integer, ByRef docTypeProperty As DocumentTypeProperty_Data) As DocumentFormType
        Dim docForm As DocumentFormType
        GetComeFromAndGoToDocumentTypeIDAndDocumentForm(dbUtil, docConn, docTypeID, 0, 0, docForm, docTypeProperty)
        Return docForm
    End Function
    ''' <summary>
    ''' Runs the full lookup only for its property object. The form and the linked type IDs are
    ''' thrown away, and a new object is returned on every call.
    ''' </summary>
    Friend Shared Function GetDocumentTypeProperty(dbUtil As POSMySQL.POSControl.CDBUtil, ByVal docConn As MySql.Data.MySqlClient.MySqlConnection, docTypeID As Integer) As DocumentTypeProperty_Data
        Dim docTypeProperty As New DocumentTypeProperty_Data
        GetComeFromAndGoToDocumentTypeIDAndDocumentForm(dbUtil, docConn, docTypeID, 0, 0, DocumentFormType.UnknownForm, docTypeProperty)
        Return docTypeProperty
    End Function

    ''' <summary>
    ''' Loads everything tied to a document type into this instance. DocumentType is set first. The
    ''' shared lookup then fills GoToDocumentType, ComeFromDocumentType, DocumentForm and
    ''' DocumentTypeProperty by reference, and its table supplies MaterialGroupType. The
    ''' transfer-group settings are loaded last because they depend on the DocumentForm just
    ''' resolved.
    ''' </summary>
    Public Sub SetDocumentTypeAndProperty(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal docConn As MySql.Data.MySqlClient.MySqlConnection, ByVal progrmaPropertyList As List(Of ProgramProperty_Data), ByVal docTypeID As Integer)
        DocumentType = docTypeID
        Dim tbl As DataTable = GetComeFromAndGoToDocumentTypeIDAndDocumentForm(dbUtil, docConn, docTypeID, GoToDocumentType, ComeFromDocumentType, DocumentForm, DocumentTypeProperty)
        ' No type row means no material group restriction, so an empty string is used instead of
        ' reading a missing row.
        If tbl.Rows.Count = 0 Then
            MaterialGroupType = ""
        Else
            If IsDBNull(tbl.Rows(0)("MaterialGroupTypeAvailable")) = False Then
                MaterialGroupType = tbl.Rows(0)("MaterialGroupTypeAvailable")
            Else
                MaterialGroupType = ""
            End If
        End If
        ' adjust stock type
        AdjustDocumentType = InventorySQL.GetAdjustDocumentTypeID(dbUtil, docConn, docTypeID)
        ' load document group property
        Select Case DocumentForm
            ' Only these six forms load transfer-group settings. For all others,
            ' DocumentTransferProperty keeps its earlier value.
            Case DocumentFormType.Form_Transfer, DocumentFormType.Form_Request, DocumentFormType.Form_ROFromTransfer, DocumentFormType.Form_TransferWithCost, _
                DocumentFormType.Form_ROFromTransferWithCost, DocumentFormType.Form_PrepareMaterial
                ' load setting from group of document
                DocumentTransferProperty = DocumentTypeFromTransferGroup_Data.GetDocumentTransferGroupProperty(dbUtil, docConn, DocumentType, DocumentForm, progrmaPropertyList)
        End Select
    End Sub

    ''' <summary>
    ''' Reads the IsUseCompareForm column of the type's first property row and returns True only
    ''' when it equals 1. No row gives False, and so does any exception while reading or comparing
    ''' the column, such as a missing column or a value that cannot be compared with 1.
    ''' </summary>
    Friend Shared Function IsDocumentUseCompareForm(dbUtil As POSMySQL.POSControl.CDBUtil, ByVal docConn As MySql.Data.MySqlClient.MySqlConnection, ByVal docTypeID As Integer) As Boolean
        Dim tbl As DataTable = InventorySQL.GetDocumentTypeProperty(dbUtil, docConn, docTypeID)
        If tbl.Rows.Count = 0 Then
            Return False
        Else
            Try
                If tbl.Rows(0)("IsUseCompareForm") = 1 Then
                    Return True
                Else
                    Return False
                End If
            Catch ex As Exception
                Return False
            End Try
        End If
    End Function

    ''' <summary>
    ''' The central lookup behind the other type helpers. All outputs are reset first, so a caller
    ''' never sees stale values. When the property table has no row, a fixed mapping by docTypeID
    ''' supplies the form and the linked IDs. Otherwise they come from the GoToDocumentTypeID,
    ''' ComeFromDocumentTypeID and DocumentFormID columns. In both cases docTypeProperty is rebuilt
    ''' from the table, which is then returned so callers can read other columns.
    ''' </summary>
    Friend Shared Function GetComeFromAndGoToDocumentTypeIDAndDocumentForm(dbUtil As POSMySQL.POSControl.CDBUtil, ByVal docConn As MySql.Data.MySqlClient.MySqlConnection, docTypeID As Integer, ByRef gotoDocTypeID As Integer, ByRef comeFromDocTypeID As Integer, ByRef docForm As DocumentFormType, ByRef docTypeProperty As DocumentTypeProperty_Data) As DataTable
        ' IMPORTANT!! everytime this sub is added / updated / deleted, please alert or inform the program owner
        gotoDocTypeID = 0
        comeFromDocTypeID = 0
        docForm = DocumentFormType.UnknownForm
        Dim tbl As DataTable = InventorySQL.GetDocumentTypeProperty(dbUtil, docConn, docTypeID)
        ' listing only
        If tbl.Rows.Count = 0 Then
            ' With no stored row, a type gets either a go-to ID, a come-from ID or both. For
            ' example, 1 goes to 2 as Form_PO, 2 comes from 1 as Form_ROPO, and 55 comes from 17
            ' and goes to 3 as Form_PrepareMaterial.
            Select Case docTypeID
                ' go to document type
                Case DOCUMENTTYPE_PO
                    gotoDocTypeID = DOCUMENTTYPE_ROPO
                    docForm = DocumentFormType.Form_PO
                Case DOCUMENTTYPE_TRANSFER
                    gotoDocTypeID = DOCUMENTTYPE_ROTRANSFER
                    docForm = DocumentFormType.Form_Transfer
                Case DOCUMENTTYPE_TRANSFERWITHCOST
                    gotoDocTypeID = DOCUMENTTYPE_ROTRANSFERWITHCOST
                    docForm = DocumentFormType.Form_TransferWithCost
                Case DOCUMENTTYPE_REQUEST
                    gotoDocTypeID = DOCUMENTTYPE_TRANSFER
                    docForm = DocumentFormType.Form_Request
                Case DOCUMENTTYPE_ROPO
                    comeFromDocTypeID = DOCUMENTTYPE_PO
                    docForm = DocumentFormType.Form_ROPO
                ' Type 56 shares Form_ROPO with type 2 but points forward to type 1 instead of
                ' back to it.
                Case DOCUMENTTYPE_ROCREATEPO
                    gotoDocTypeID = DOCUMENTTYPE_PO
                    docForm = DocumentFormType.Form_ROPO
                Case DOCUMENTTYPE_ROTRANSFER
                    comeFromDocTypeID = DOCUMENTTYPE_TRANSFER
                    docForm = DocumentFormType.Form_ROFromTransfer
                Case DOCUMENTTYPE_ROTRANSFERWITHCOST
                    comeFromDocTypeID = DOCUMENTTYPE_TRANSFERWITHCOST
                    docForm = DocumentFormType.Form_ROFromTransferWithCost
                Case DOCUMENTTYPE_DIRECTRO
                    docForm = DocumentFormType.Form_DirectRO
                Case DOCUMENTTYPE_PREPAREMATERIAL
                    docForm = DocumentFormType.Form_PrepareMaterial
                    comeFromDocTypeID = DOCUMENTTYPE_REQUEST
                    gotoDocTypeID = DOCUMENTTYPE_TRANSFER
                ' Type 6 uses Form_Transfer but sets no linked type, so both IDs stay 0.
                Case DOCUMENTTYPE_TRANSFERNOINVENTORY
                    docForm = DocumentFormType.Form_Transfer
                ' prefinish
                Case DOCUMENTTYPE_PREFINISH
                    docForm = DocumentFormType.Form_Prefinish
                Case DOCUMENTTYPE_ADDFORPREFINISH
                    docForm = DocumentFormType.Form_AddMaterialForPrefinish
                Case DOCUMENTTYPE_REDUCEFORPREFINISH
                    docForm = DocumentFormType.Form_ReduceMaterialForPrefinish
                ' listing only document 
                Case Else
                    ' for unknow document type
                    docForm = DocumentFormType.UnknownForm
            End Select
        Else
            ' Only the first row is used; any later rows are ignored.
            gotoDocTypeID = tbl.Rows(0)("GoToDocumentTypeID")
            comeFromDocTypeID = tbl.Rows(0)("ComeFromDocumentTypeID")
            Dim documentFormTypeID As Object = tbl.Rows(0)("DocumentFormID")
            ' Most stored form IDs are one more than the enum value; for example, 5 gives
            ' Form_ROFromTransfer, which is 4. The exceptions are 12 and 13, which give Reduce
            ' (12) and Add (11). An ID outside 1 to 14 leaves UnknownForm.
            If documentFormTypeID = 1 Then
                docForm = DocumentFormType.Form_PO
            ElseIf documentFormTypeID = 2 Then
                docForm = DocumentFormType.Form_ROPO
            ElseIf documentFormTypeID = 3 Then
                docForm = DocumentFormType.Form_Transfer
            ElseIf documentFormTypeID = 4 Then
                docForm = DocumentFormType.Form_Request
            ElseIf documentFormTypeID = 5 Then
                docForm = DocumentFormType.Form_ROFromTransfer
            ElseIf documentFormTypeID = 6 Then
                docForm = DocumentFormType.Form_TransferWithCost
            ElseIf documentFormTypeID = 7 Then
                docForm = DocumentFormType.Form_ROFromTransferWithCost
            ElseIf documentFormTypeID = 8 Then
                docForm = DocumentFormType.Form_DirectRO
            ElseIf documentFormTypeID = 9 Then
                docForm = DocumentFormType.Form_ReturnToVendor
            ElseIf documentFormTypeID = 10 Then
                docForm = DocumentFormType.Form_PrepareMaterial
            ElseIf documentFormTypeID = 11 Then
                docForm = DocumentFormType.Form_Prefinish
            ElseIf documentFormTypeID = 12 Then
                docForm = DocumentFormType.Form_ReduceMaterialForPrefinish
            ElseIf documentFormTypeID = 13 Then
                docForm = DocumentFormType.Form_AddMaterialForPrefinish
            ElseIf documentFormTypeID = 14 Then
                docForm = DocumentFormType.Form_AddReduceDocument
            End If
        End If
        ' Built in both branches, so a type with no stored row still gets a property object, built
        ' from the empty table.
        docTypeProperty = DocumentTypeProperty_Data.NewDocumentTypeProperty(docTypeID, tbl)
        Return tbl
    End Function
    ''' <summary>
    ''' Returns only the go-to type ID for docTypeID. It is 0 when the type has no follow-on, or
    ''' when an unknown type has no stored row.
    ''' </summary>
    Friend Shared Function GetGoToDocumentTypeID(dbUtil As POSMySQL.POSControl.CDBUtil, ByVal docConn As MySql.Data.MySqlClient.MySqlConnection, docTypeID As Integer) As Integer
        Dim gotoTypeID As Integer = 0
        GetComeFromAndGoToDocumentTypeIDAndDocumentForm(dbUtil, docConn, docTypeID, gotoTypeID, 0, DocumentFormType.UnknownForm, New DocumentTypeProperty_Data)
        Return gotoTypeID
    End Function

    ''' <summary>
    ''' Returns only the come-from type ID. For example, type 25 gives 3 through the fallback
    ''' mapping when no row exists.
    ''' </summary>
    Friend Shared Function GetComeFromDocumentTypeID(dbUtil As POSMySQL.POSControl.CDBUtil, ByVal docConn As MySql.Data.MySqlClient.MySqlConnection, docTypeID As Integer) As Integer
        Dim comeFromTypeID As Integer = 0
        GetComeFromAndGoToDocumentTypeIDAndDocumentForm(dbUtil, docConn, docTypeID, 0, comeFromTypeID, DocumentFormType.UnknownForm, New DocumentTypeProperty_Data)
        Return comeFromTypeID
    End Function

    ''' <summary>
    ''' Prepares the material filter for the add-material dialog. When the caller skips the
    ''' setting-table check, GroupOfMaterialUseInThisDocument is set to an empty string and no group
    ''' filter applies. ListMaterialBy is reloaded on every call, with the inventory ID passed as
    ''' text.
    ''' </summary>
    Friend Sub SetSelectMaterialFromThisDocument(dbUtil As POSMySQL.POSControl.CDBUtil, ByVal DocConn As MySql.Data.MySqlClient.MySqlConnection, ByVal invID As Integer, ByVal docTypeID As Integer, ByVal CheckMaterialDataInMaterialDocumentTypeSettingTable As Boolean)
        ' for add material dialog to know which material we can add to or reduce in this document
        ' 1. check from db wether this document has define material in materialdoctypesetting
        ' if not the say that we do not need to filter material
        ' In Material Add Dialog will show all material that available in document detail list
        If CheckMaterialDataInMaterialDocumentTypeSettingTable = True Then
            GroupOfMaterialUseInThisDocument = MaterialSQL.GetGroupOfMaterialIDFromMaterialSelectSetting(dbUtil, DocConn, invID, docTypeID)
        Else
            GroupOfMaterialUseInThisDocument = ""
        End If
        ListMaterialBy = MaterialSQL.ListMaterialFromStockMaterialType(dbUtil, DocConn, docTypeID, CStr(invID))
    End Sub

    ''' <summary>
    ''' Writes the update stamp only when ChangeUpdateDate is True and DocumentID is above 0. The
    ''' time comes from the database server and is formatted for MySQL before the update. Because
    ''' the flag is lowered afterwards, a second call with no new change writes nothing. A document
    ''' with ID 0 keeps its flag raised.
    ''' </summary>
    Friend Sub SetUpdateDateForThisDocument(dbUtil As POSMySQL.POSControl.CDBUtil, ByVal DocConn As MySql.Data.MySqlClient.MySqlConnection, ByVal uStaffID As Integer)
        ' update update date of this document if user has change anything after open the document
        ' change update date only when user has change somethings
        ' after save then change ChangeUpdateDate back to be false
        If ChangeUpdateDate = True And DocumentID > 0 Then
            UpdateDate = POSUtilSQL.GetServerCurrentDateTime(dbUtil, DocConn)
            UpdateStaffID = uStaffID
            Dim tempUpdateDate As String = FormatDateTimeForMySQL(UpdateDate)
            InventorySQL.UpdateDocumentUpdateDate(dbUtil, DocConn, DocumentID, DocumentShopID, tempUpdateDate, UpdateStaffID)
            ChangeUpdateDate = False
        End If
    End Sub

    ''' <summary>
    ''' Scans every detail and keeps the largest DocDetailID. For IDs 3, 7 and 5 it stores 7, and an
    ''' empty list leaves 0. It must run after DocDetailList is loaded and before GetMaxDocDetailID
    ''' hands out new IDs.
    ''' </summary>
    Friend Sub SetMaxDocDetailID()
        MaxDocDetailID = 0
        For Each aDocDetail As DocumentDetail_Data In DocDetailList
            If aDocDetail.DocDetailID > MaxDocDetailID Then
                MaxDocDetailID = aDocDetail.DocDetailID
            End If
        Next
    End Sub

    ''' <summary>
    ''' Despite its name, this advances the counter and returns the next unused ID. After
    ''' SetMaxDocDetailID found 7, successive calls return 8, then 9. Calling it before seeding can
    ''' give an ID that already exists in the list.
    ''' </summary>
    Friend Function GetMaxDocDetailID() As Integer
        MaxDocDetailID += 1
        Return MaxDocDetailID
    End Function

    ''' <summary>
    ''' Rebuilds every total from scratch, so it can run again after any line change. Each line adds
    ''' to the overall sums and to the no-VAT or has-VAT bucket. GrandTotal is NetPrice plus
    ''' TotalVAT, and Discount is summed but not subtracted from it. For example, a no-VAT line with
    ''' net 90 and an included-VAT line with net 180 and VAT 12.6 give a GrandTotal of 282.6.
    ''' </summary>
    Friend Sub CalculateSummaryDocDetailPrice(ByVal docDetailTotalPriceRoundType As POSTypeClass.RoundType)
        DocSummary.SubTotal = 0
        DocSummary.Discount = 0
        DocSummary.TotalVAT = 0
        DocSummary.NetPrice = 0
        ' clear summary grandtotal
        DocSummary.SubTotal_MaterialNoVAT = 0
        DocSummary.SubTotal_MaterialHasVAT = 0
        DocSummary.NetPrice_MaterialNoVAT = 0
        DocSummary.NetPrice_MaterialHasVAT = 0
        ' calculate
        For Each aDocDetail As DocumentDetail_Data In DocDetailList
            DocSummary.SubTotal += aDocDetail.MaterialTotalPriceBeforeDiscount
            DocSummary.Discount += aDocDetail.MaterialDiscount
            DocSummary.TotalVAT += aDocDetail.MaterialVAT
            DocSummary.NetPrice += aDocDetail.MaterialNetPrice

            ' find grandtotal by vattype
            Select Case aDocDetail.MaterialVATType
                Case TAXTYPE_NOVAT
                    DocSummary.SubTotal_MaterialNoVAT += aDocDetail.MaterialTotalPriceBeforeDiscount
                    DocSummary.NetPrice_MaterialNoVAT += aDocDetail.MaterialNetPrice
                Case Else
                    ' tax type = 1, 2
                    DocSummary.SubTotal_MaterialHasVAT += aDocDetail.MaterialTotalPriceBeforeDiscount
                    DocSummary.NetPrice_MaterialHasVAT += aDocDetail.MaterialNetPrice
            End Select
        Next
        ' GrandTotal is assigned here on every run, so it needs no reset above.
        DocSummary.GrandTotal = DocSummary.NetPrice + DocSummary.TotalVAT
        ' Only the two with-cost transfer forms round GrandTotal, using the caller's rounding
        ' type. Every other form keeps the unrounded sum.
        Select Case DocumentForm
            Case DocumentFormType.Form_TransferWithCost, DocumentFormType.Form_ROFromTransferWithCost
                DocSummary.GrandTotal = RoundingPrice(DocSummary.GrandTotal, docDetailTotalPriceRoundType, 0, 0)
        End Select
    End Sub
End Class
