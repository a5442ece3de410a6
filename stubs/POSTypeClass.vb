' Stands in for the outside assembly POSTypeClass (type and constant definitions shared by the POS programs).

Namespace POSTypeClass

    ''' <summary>How pRoMiSeUtil.RoundingPrice rounds a price.</summary>
    Public Enum RoundType
        NoRounding = 0
        RoundNormal = 1
        RoundUp = 2
        RoundDown = 3
    End Enum

    ''' <summary>The unit pRoMiSeUtil.RoundingPrice rounds to.</summary>
    Public Enum RoundTo
        ''' <summary>To the number of decimals given beside it.</summary>
        DecimalDigits = 0
    End Enum

    ''' <summary>Document.DocumentStatus values (Document_Data.DOCUMENTSTATUS_*).</summary>
    Public Enum Document_Status
        DocStatusApproved = 2
    End Enum

    ''' <summary>ProductLevelID of the store: the head-office inventory (Document_Data.HQINVENTORYID).</summary>
    Public Enum ProductLevel
        StoreProductLevel = 1
    End Enum

    Public Class MaterialConstant
        ''' <summary>Cost and transfer price groups linked to this inventory ID apply to every inventory.</summary>
        Public Const GENERAL_ROOT_INVENTORY_ID As Integer = 0

        ' How an inventory lists its materials (ProductLevel.ListMaterialSetByMonthlyStock 0 or not).
        Public Const MATERIAL_LIST_BY_MATERIAL_DEPT As Integer = 0
        Public Const MATERIAL_LIST_BY_MONTHLY_STOCK As Integer = 1

        ' Sort orders of MaterialSQL.ListMaterialFullDetail.
        Public Const MATERIAL_ORDER_BY_CODE As Integer = 0
        Public Const MATERIAL_ORDER_BY_NAME As Integer = 1
        Public Const MATERIAL_ORDER_BY_ID As Integer = 2
        Public Const MATERIAL_ORDER_BY_MATERIAL_CODE As Integer = 3
        Public Const MATERIAL_ORDER_BY_MATERIAL_NAME As Integer = 4
        Public Const MATERIAL_ORDER_BY_MATERIAL_ID As Integer = 5

        ' Default price sources of a document type: DocumentTypeProperty_Data.DEFAULTPRICE_*.
        Public Const PRICE_BY_MATERIAL_COST As Integer = 2
        Public Const PRICE_BY_MATERIAL_TRANSFER_PRICE As Integer = 3
        Public Const PRICE_BY_MATERIAL_AGV_MONTHLY As Integer = 4
        Public Const PRICE_BY_DEFAULT_TRANSFER_PRICE As Integer = 5
        Public Const PRICE_BY_DEFAULT_TRANSFER_PRICE_BY_CUSTOMER As Integer = 6
    End Class

    Public Class TypeClass
        ''' <summary>Document.DocumentStatus as shown in searches.</summary>
        Public Enum DocumentStatus
            ''' <summary>An approved transfer (DOCUMENTSTATUS_APPROVE).</summary>
            Bill_Issued = 2
            ''' <summary>A transfer the destination has received (DOCUMENTSTATUS_REFERED).</summary>
            Delivery_Confirmed_by_Destination = 3
        End Enum

        Public Enum DocumentType
            ''' <summary>No adjust document type chosen: the search lists every document without adjust counts.</summary>
            All_Document = 0
        End Enum
    End Class

    Public Class Unit_Data
        ''' <summary>
        ''' The document types whose unit and stock-count settings stand for each level: the daily
        ''' and weekly stock counts (DOCUMENTTYPE_DAILYSTOCK, _WEEKLYSTOCK) and the small unit
        ''' (DOCUMENTTYPE_UNIT_ADJUSTSTOCK).
        ''' </summary>
        Public Enum StandardUnitLevel
            UnitSmall = 0
            Day = 24
            Week = 30
        End Enum
    End Class

End Namespace
