Imports MySql.Data.MySqlClient
Imports POSMySQL.POSControl
Imports pRoMiSeProgramProperty.ProgramPropertyFunction

''' <summary>
''' The staff member the module works for, from the Staffs row of the staff ID the host passed.
''' </summary>
Public Class CurrentStaff_Data
    Public iStaffID As Integer
    Public iStaffRoleID As Integer
End Class

''' <summary>
''' The state every module reads: the database, the current staff and what the staff's role may
''' do, the language, the program settings and the columns of the document tables. It is loaded
''' once, in New, from the database; DefaultDocShopID is set by the host after that and brings
''' the VAT of that shop with it. Nothing but DefaultShopVAT changes afterwards.
''' </summary>
Public Class ClassGlobalVariable
    ' The settings are rows of ProgramPropertyValue with this ProgramTypeID and KeyID (the same
    ' rows InventorySQL.GetWeeklyStockcountDay reads property 7 from). Properties 1, 5, 6, 7 and
    ' 28 are read by the other files under those numbers; the IDs below are the ones of the
    ' settings this class reads itself.
    Public Const PROGRAMTYPE_INVENTORY As Integer = 3
    Public Const PROGRAMPROPERTY_KEYID As Integer = 1
    Public Const PROPERTY_DOCYEARSETTINGTYPE As Integer = 101               'Value: year type of the document number (GetDocumentHeader)
    Public Const PROPERTY_DOCDETAILTOTALPRICEROUNDTYPE As Integer = 102     'Value: POSTypeClass.RoundType of the grand total
    Public Const PROPERTY_DOCUMENTAPPROVEONLINE As Integer = 103            'Value: 1 = send the approved document to the other inventory at once
    Public Const PROPERTY_DOCUMENTHASTEMPLATEFEATURE As Integer = 104       'Value: 1 = templates are used
    Public Const PROPERTY_DOCUMENTTRANSFERWHENNOSTOCK As Integer = 105      'Value: 1 = a transfer may be approved without stock
    Public Const PROPERTY_DOCUMENTHASPREFINISHTYPE As Integer = 106         'Value: PrefinishDocument_Data.PREFINISHFEATURE_NONE / _YES / _TRANSFERTOINVENTORY
    Public Const PROPERTY_DISPLAYTEMPLATECODEINDOCUMENTNUMBER As Integer = 107 'Value: 1 = the template code is part of the document number
    Public Const PROPERTY_ORDERINVENTORYBY As Integer = 108                 'Value: ORDERINVENTORY_BYNAME / _BYCODEANDNAME / _BYID
    Public Const PROPERTY_SAVEDATATOLOG As Integer = 109                    'Value: 1 = write the batch data to the log
    Public Const PROPERTY_AUTOCONVERTTRANSFERTORO As Integer = 110          'Value: 1 = an approved transfer becomes an RO of the receiving inventory
    Public Const PROPERTY_CHECKMATERIALINDOCUMENTTYPESETTING As Integer = 111 'Value: 1 = materials and units are limited by the MaterialDocumentType*Setting tables
    Public Const PROPERTY_CANEDITMULTIPLEDOCDETAIL As Integer = 112         'Value: 1 = several document lines may be edited at once
    Public Const PROPERTY_AUTHORIZEWINDOWWHENAPPROVEORCANCEL As Integer = 113 'Value: 1 = approving or cancelling asks for an authorizing staff
    Public Const PROPERTY_STOCKCARDDISPLAYSALERECEIPT As Integer = 114      'Value: 1 = the stock card movement shows the sale receipts
    Public Const PROPERTY_SOURCETYPEFORPRINTCOMPANYADDRESS As Integer = 115 'Value: AccountForPrintCompanyAddress_Data.SourceTypeForPrintCompanyAddress
    Public Const PROPERTY_DELIVERYADDRESSFORPRINTCOMPANYADDRESS As Integer = 116 'Value: 1 = print the delivery address of the company profile
    Public Const PROPERTY_DOCUMENTTYPENOTDISPLAYINALERTBOX As Integer = 117 'Text: document type IDs hidden from the alert box, e.g. "3,17"
    Public Const PROPERTY_DOCUMENTTYPEFORUSINGAVGPRICE As Integer = 118     'Text: document type IDs whose lines take the average cost, e.g. "3,46"
    ' Permission items (StaffPermission) for approving and cancelling documents, beside the
    ' PERMISSION_DOCUMENT_* items of Module GlobalVariable.
    Public Const PERMISSION_DOCUMENT_APPROVE As Integer = 15141
    Public Const PERMISSION_DOCUMENT_CANCEL As Integer = 15142

    Public DocDBUtil As CDBUtil
    Public DocConn As MySqlConnection
    Public DocCurrentStaffData As New CurrentStaff_Data
    Public DocLangID As Integer
    Public dtLangData As DataTable

    Public staffCanApprove As Boolean
    Public staffCanCancel As Boolean
    Public staffCanRequest As Boolean
    Public staffCanTransfer As Boolean
    Public staffCanPO As Boolean
    Public staffCanRO As Boolean

    Public ProgramPropertyList As New List(Of ProgramProperty_Data)
    Public HeadOrBranch As Integer
    Public DefaultShopVAT As Decimal
    Public DocYearSettingType As Integer
    Public DocDetailTotalPriceRoundType As POSTypeClass.RoundType
    Public DocumentApproveOnline As Boolean
    Public DocumentHasTemplateFeature As Boolean
    Public DocumentTransferWhenNoStock As Boolean
    Public DocumentHasPreFinishType As Integer
    Public DocumentHasPreFinishFeature As Boolean
    Public IsDisplayTemplateCodeInDocumentNumber As Boolean
    Public OrderInventoryBy As Integer
    Public SaveDataToLog As Boolean
    Public AutoConvertTransferToRO As Boolean
    Public CheckMaterialDataInMaterialDocumentTypeSettingTable As Boolean
    Public CanEditMultipleDocDetail As Boolean
    Public AuthorizeWindowWhenApproveOrCancel As Boolean
    Public StockcardMovementInOutDisplaySaleReceipt As Boolean
    Public UseSourceTypeForPrintCompanyAddress As AccountForPrintCompanyAddress_Data.SourceTypeForPrintCompanyAddress
    Public UseDeliveryAddressForPrintCompanyAddress As Boolean
    Public DocumentTypeNotDisplayInAlertBox As String
    Public DocumentTypeForUsingAvgPrice As Integer()
    Public BarCodeReadingSetting As DataTable

    ' Columns of the tables Document, DocDetail, DocumentTemplate and DocumentTemplateDetail
    ' (one row per column, the name in "Field"), for the columns older databases lack.
    Public dtDocumentField As DataTable
    Public dtDocDetailField As DataTable
    Public dtTemplateField As DataTable
    Public dtTemplateDetailField As DataTable
    Public HasIsUpdateDocDetailField As Boolean

    Private docShopID As Integer

    Sub New(ByVal dbUtil As CDBUtil, ByVal conn As MySqlConnection, ByVal staffID As Integer, ByVal langID As Integer)
        DocDBUtil = dbUtil
        DocConn = conn
        DocLangID = langID

        ' A staff ID with no Staffs row keeps role 0, which has no permissions.
        DocCurrentStaffData.iStaffID = staffID
        Dim dtStaff As DataTable = InventorySQL.GetStaffDetail(DocDBUtil, DocConn, staffID)
        If dtStaff.Rows.Count > 0 Then
            DocCurrentStaffData.iStaffRoleID = CInt(dtStaff.Rows(0)("StaffRoleID"))
        End If
        LoadStaffPermission()

        dtLangData = InventorySQL.ListLanguageText(DocConn, DocLangID)
        LoadProgramProperty()

        ' No Property row means HeadOrBranch.Unknown, as for POSInventoryJALLABEXModule.GetNewDocumentID.
        Dim dtProperty As DataTable = InventorySQL.GetProperty(DocDBUtil, DocConn)
        If dtProperty.Rows.Count = 0 Then
            HeadOrBranch = GlobalEnumVariable.HeadOrBranch.Unknown
        Else
            HeadOrBranch = CInt(dtProperty.Rows(0)("HeadOrBranch"))
        End If
        BarCodeReadingSetting = InventorySQL.GetMaterialBarCodeReadingSetting(DocDBUtil, DocConn)

        dtDocumentField = InventorySQL.GetDocumentFieldData(DocDBUtil, DocConn, dtTemplateField, dtTemplateDetailField, dtDocDetailField)
        ' IsUpdateDocDetail is a column of Document, which the approve, finish and cancel
        ' statements reset only where it exists.
        HasIsUpdateDocDetailField = HasFieldInDocument("IsUpdateDocDetail")
    End Sub

    ''' <summary>
    ''' The inventory the host works in. Setting it also loads that inventory's VAT rate into
    ''' DefaultShopVAT (7 when it has no CompanyProfile row).
    ''' </summary>
    Public Property DefaultDocShopID As Integer
        Get
            Return docShopID
        End Get
        Set(ByVal value As Integer)
            docShopID = value
            DefaultShopVAT = InventorySQL.GetShopVAT(DocDBUtil, DocConn, value)
        End Set
    End Property

    Public Function HasFieldInDocument(ByVal fieldName As String) As Boolean
        Return DocumentUtil.HasFieldInDataTable(dtDocumentField, fieldName)
    End Function

    Public Function HasFieldInDocDetail(ByVal fieldName As String) As Boolean
        Return DocumentUtil.HasFieldInDataTable(dtDocDetailField, fieldName)
    End Function

    ''' <summary>
    ''' Each flag is True when the role has one of the permission items that name it: PO, PO2
    ''' for PO; TRANSFER, TRANSFERWITHCOST for transfer; REQUEST, REQEUSTPO for request; ROPO,
    ''' ROPO2, DIRECTRO, ROTRANSFER, ROTRANSFERWITHCOST for RO.
    ''' </summary>
    Private Sub LoadStaffPermission()
        Dim dtPermission As DataTable = InventorySQL.GetStaffDocumentPremission(DocDBUtil, DocConn, DocCurrentStaffData.iStaffRoleID)
        staffCanApprove = dtPermission.Select("PermissionItemID = " & PERMISSION_DOCUMENT_APPROVE).Length > 0
        staffCanCancel = dtPermission.Select("PermissionItemID = " & PERMISSION_DOCUMENT_CANCEL).Length > 0
        staffCanPO = dtPermission.Select("PermissionItemID IN (" & PERMISSION_DOCUMENT_PO & ", " & PERMISSION_DOCUMENT_PO2 & ")").Length > 0
        staffCanTransfer = dtPermission.Select("PermissionItemID IN (" & PERMISSION_DOCUMENT_TRANSFER & ", " & PERMISSION_DOCUMENT_TRANSFERWITHCOST & ")").Length > 0
        staffCanRequest = dtPermission.Select("PermissionItemID IN (" & PERMISSION_DOCUMENT_REQUEST & ", " & PERMISSION_DOCUMENT_REQEUSTPO & ")").Length > 0
        staffCanRO = dtPermission.Select("PermissionItemID IN (" & PERMISSION_DOCUMENT_ROPO & ", " & PERMISSION_DOCUMENT_ROPO2 & ", " & PERMISSION_DOCUMENT_DIRECTRO & ", " & _
                                         PERMISSION_DOCUMENT_ROTRANSFER & ", " & PERMISSION_DOCUMENT_ROTRANSFERWITHCOST & ")").Length > 0
    End Sub

    ''' <summary>
    ''' A setting with no row takes its default: 0, False, "" or no document types.
    ''' </summary>
    Private Sub LoadProgramProperty()
        Dim dtProperty As DataTable = InventorySQL.ListProgramPropertyValue(DocConn, PROGRAMTYPE_INVENTORY, PROGRAMPROPERTY_KEYID)
        ProgramPropertyList = New List(Of ProgramProperty_Data)
        For i As Integer = 0 To dtProperty.Rows.Count - 1
            Dim prop As New ProgramProperty_Data
            prop.ProgramTypeID = CInt(dtProperty.Rows(i)("ProgramTypeID"))
            prop.PropertyID = CInt(dtProperty.Rows(i)("PropertyID"))
            prop.KeyID = CInt(dtProperty.Rows(i)("KeyID"))
            prop.PropertyValue = CInt(dtProperty.Rows(i)("PropertyValue"))
            If IsDBNull(dtProperty.Rows(i)("PropertyTextValue")) Then
                prop.PropertyTextValue = ""
            Else
                prop.PropertyTextValue = CStr(dtProperty.Rows(i)("PropertyTextValue"))
            End If
            ProgramPropertyList.Add(prop)
        Next

        DocYearSettingType = GetProgramPropertyValue(ProgramPropertyList, PROPERTY_DOCYEARSETTINGTYPE, 0)
        DocDetailTotalPriceRoundType = CType(GetProgramPropertyValue(ProgramPropertyList, PROPERTY_DOCDETAILTOTALPRICEROUNDTYPE, 0), POSTypeClass.RoundType)
        DocumentApproveOnline = GetProgramPropertyValue(ProgramPropertyList, PROPERTY_DOCUMENTAPPROVEONLINE, 0) = 1
        DocumentHasTemplateFeature = GetProgramPropertyValue(ProgramPropertyList, PROPERTY_DOCUMENTHASTEMPLATEFEATURE, 0) = 1
        DocumentTransferWhenNoStock = GetProgramPropertyValue(ProgramPropertyList, PROPERTY_DOCUMENTTRANSFERWHENNOSTOCK, 0) = 1
        DocumentHasPreFinishType = GetProgramPropertyValue(ProgramPropertyList, PROPERTY_DOCUMENTHASPREFINISHTYPE, PrefinishDocument_Data.PREFINISHFEATURE_NONE)
        DocumentHasPreFinishFeature = DocumentHasPreFinishType <> PrefinishDocument_Data.PREFINISHFEATURE_NONE
        IsDisplayTemplateCodeInDocumentNumber = GetProgramPropertyValue(ProgramPropertyList, PROPERTY_DISPLAYTEMPLATECODEINDOCUMENTNUMBER, 0) = 1
        OrderInventoryBy = GetProgramPropertyValue(ProgramPropertyList, PROPERTY_ORDERINVENTORYBY, ORDERINVENTORY_BYNAME)
        SaveDataToLog = GetProgramPropertyValue(ProgramPropertyList, PROPERTY_SAVEDATATOLOG, 0) = 1
        AutoConvertTransferToRO = GetProgramPropertyValue(ProgramPropertyList, PROPERTY_AUTOCONVERTTRANSFERTORO, 0) = 1
        CheckMaterialDataInMaterialDocumentTypeSettingTable = GetProgramPropertyValue(ProgramPropertyList, PROPERTY_CHECKMATERIALINDOCUMENTTYPESETTING, 0) = 1
        CanEditMultipleDocDetail = GetProgramPropertyValue(ProgramPropertyList, PROPERTY_CANEDITMULTIPLEDOCDETAIL, 0) = 1
        AuthorizeWindowWhenApproveOrCancel = GetProgramPropertyValue(ProgramPropertyList, PROPERTY_AUTHORIZEWINDOWWHENAPPROVEORCANCEL, 0) = 1
        StockcardMovementInOutDisplaySaleReceipt = GetProgramPropertyValue(ProgramPropertyList, PROPERTY_STOCKCARDDISPLAYSALERECEIPT, 0) = 1
        UseSourceTypeForPrintCompanyAddress = CType(GetProgramPropertyValue(ProgramPropertyList, PROPERTY_SOURCETYPEFORPRINTCOMPANYADDRESS, 0), AccountForPrintCompanyAddress_Data.SourceTypeForPrintCompanyAddress)
        UseDeliveryAddressForPrintCompanyAddress = GetProgramPropertyValue(ProgramPropertyList, PROPERTY_DELIVERYADDRESSFORPRINTCOMPANYADDRESS, 0) = 1
        DocumentTypeNotDisplayInAlertBox = GetProgramPropertyTextValue(ProgramPropertyList, PROPERTY_DOCUMENTTYPENOTDISPLAYINALERTBOX, "")

        ' Entries of the list that are not numeric are skipped, e.g. "3,x,46" gives 3 and 46.
        Dim avgPriceDocType As New List(Of Integer)
        For Each docTypeText As String In Split(GetProgramPropertyTextValue(ProgramPropertyList, PROPERTY_DOCUMENTTYPEFORUSINGAVGPRICE, ""), ",")
            If IsNumeric(docTypeText) Then avgPriceDocType.Add(CInt(docTypeText))
        Next
        DocumentTypeForUsingAvgPrice = avgPriceDocType.ToArray()
    End Sub
End Class
