Option Strict On
Imports POSMySQL.POSControl
Imports POSInventoryJALLABEXModule.POSInventoryJALLABEX_Initial_Class
''' <summary>
''' Pairs a stock-count document with a request document for the same materials. Both index lists
''' line up by position with MaterialDataList.
''' </summary>
<Serializable()> _
Public Class StockCountAndRequestDocument_Data
    ''' <summary>
    ''' The two documents are searched by MaterialID in RefreshIndexInStockCountAndRequestDocument,
    ''' and the index lists below hold positions into their DocDetailList collections.
    ''' </summary>
    Public StockCountDocumentData As New Document_Data
    Public RequestDocumentData As New Document_Data
    'index in docdetaillist of stockcount document
    Public IndexOfDocDetailInStockDocument As New List(Of Integer)
    'index in docdetaillist of request document
    Public IndexOfDocDetailInRequestDocument As New List(Of Integer)
    ''' <summary>
    ''' MaterialDataList sets the order and length of both index lists after a refresh, so entry i
    ''' of IndexOfDocDetailInStockDocument or IndexOfDocDetailInRequestDocument belongs to
    ''' MaterialDataList(i).
    ''' </summary>
    Public MaterialDataList As New List(Of MaterialDisplayDetail_Data)
    ''' <summary>
    ''' The refresh does not touch the min and max lists, so their order is kept only by whatever
    ''' code fills them.
    ''' </summary>
    Public MaterialMinAmountList As New List(Of MaterialAmountPerInventory_Data)
    Public MaterialMaxAmountList As New List(Of MaterialAmountPerInventory_Data)
    ''' <summary>
    ''' The name and both type IDs are filled together by SetStockCoundRequestProperty, either from
    ''' one database row or from the fixed fallbacks used when that row is absent.
    ''' </summary>
    Public StockCountRequestName As String
    Public StockCountDocumentTypeID As Integer
    Public RequestDocumentTypeID As Integer

    ''' <summary>
    ''' Reads only the first returned row and writes the name and both type IDs through the ByRef
    ''' parameters, ignoring any further rows. Callers always get a name and two type IDs back. The
    ''' two type ID columns must hold values, because CInt gets no DBNull guard the way the name
    ''' does.
    ''' </summary>
    Friend Shared Sub GetStockCountAndRequestProperty(ByVal dbUtil As CDBUtil, ByVal docConn As MySql.Data.MySqlClient.MySqlConnection, ByVal stockRequestID As Integer, ByRef stockCountDocType As Integer, ByRef requestDocType As Integer, ByRef stockRequestName As String)
        Dim stockRequestDT As DataTable = InventorySQL.GetStockCountRequestProperty(dbUtil, docConn, stockRequestID)
        If stockRequestDT.Rows.Count <> 0 Then
            ' The null name is replaced in the row itself so the CStr below does not fail on
            ' DBNull.
            If IsDBNull(stockRequestDT.Rows(0)("StockRequestName")) = True Then
                stockRequestDT.Rows(0)("StockRequestName") = ""
            End If
            stockRequestName = CStr(stockRequestDT.Rows(0)("StockRequestName"))
            stockCountDocType = CInt(stockRequestDT.Rows(0)("StockDocumentTypeID"))
            requestDocType = CInt(stockRequestDT.Rows(0)("RequestDocumentTypeID"))
        Else 'default in table is Stock Request name
            ' These fixed values apply whenever the query returns zero rows for stockRequestID,
            ' and they are used as given.
            stockRequestName = "Stock Count And Request Document"
            stockCountDocType = 57
            requestDocType = 17
        End If
    End Sub

    ''' <summary>
    ''' Loads the name and both document type IDs into this object's fields.
    ''' </summary>
    Public Sub SetStockCoundRequestProperty(ByVal dbUtil As CDBUtil, ByVal docConn As MySql.Data.MySqlClient.MySqlConnection, ByVal stockRequestID As Integer)
        ' This object's fields are passed ByRef, so the shared method writes straight into
        ' StockCountDocumentTypeID, RequestDocumentTypeID and StockCountRequestName.
        GetStockCountAndRequestProperty(dbUtil, docConn, stockRequestID, StockCountDocumentTypeID, RequestDocumentTypeID, StockCountRequestName)
    End Sub

    ''' <summary>
    ''' After a refresh, each rebuilt list has one entry per MaterialDataList item, in the same
    ''' order. The value is the position of that material in the document's DocDetailList, or -1 if
    ''' it is not there. If a material appears more than once, the first match wins.
    ''' </summary>
    Public Sub RefreshIndexInStockCountAndRequestDocument(ByVal refreshStockDocument As Boolean, ByVal refreshRequestDocument As Boolean)
        ' Example: MaterialDataList holds materials 5, 9 and 12, and the stock document's
        ' DocDetailList holds 9, 5, 9. The stock index list becomes 1, 0, -1: 5 sits at position
        ' 1, the first 9 at position 0, and 12 is absent.
        If refreshStockDocument = True Then
            ' A new list is made, not cleared, so any code still holding the old list keeps the
            ' old indexes.
            IndexOfDocDetailInStockDocument = New List(Of Integer)
        End If
        ' A list whose flag is off stays untouched. It can go out of line with MaterialDataList if
        ' that list has changed.
        If refreshRequestDocument = True Then
            IndexOfDocDetailInRequestDocument = New List(Of Integer)
        End If
        ' One pass over MaterialDataList serves both documents, so each rebuilt list gains exactly
        ' one entry per material. The work grows with the number of materials times the number of
        ' detail lines.
        For Each mDetail As MaterialDisplayDetail_Data In MaterialDataList
            If refreshStockDocument = True Then
                ' index and CanFindIndex are declared inside the If, so each material restarts the
                ' scan at position 0 with no match.
                Dim index As Integer = 0
                Dim CanFindIndex As Boolean = False
                For Each docDetail As DocumentDetail_Data In StockCountDocumentData.DocDetailList
                    If mDetail.MaterialID = docDetail.MaterialID Then
                        IndexOfDocDetailInStockDocument.Add(index)
                        CanFindIndex = True
                        Exit For
                    End If
                    ' Counts positions by hand because For Each gives no index.
                    index += 1
                Next
                ' -1 marks a material with no detail line, and code reading the list must test for
                ' it before indexing DocDetailList.
                If CanFindIndex = False Then
                    IndexOfDocDetailInStockDocument.Add(-1)
                End If
            End If
            ' This is the same search run against the request document, kept separate so either
            ' list can be rebuilt on its own.
            If refreshRequestDocument = True Then
                Dim index As Integer = 0
                Dim CanFindIndex As Boolean = False
                For Each docDetail As DocumentDetail_Data In RequestDocumentData.DocDetailList
                    If mDetail.MaterialID = docDetail.MaterialID Then
                        IndexOfDocDetailInRequestDocument.Add(index)
                        CanFindIndex = True
                        Exit For
                    End If
                    index += 1
                Next
                If CanFindIndex = False Then
                    IndexOfDocDetailInRequestDocument.Add(-1)
                End If
            End If
        Next
    End Sub
End Class

''' <summary>
''' One row read from a supplier file to add to a template. CanInsertData starts True, so a row can
''' be inserted until it is marked otherwise. IMPORTERROR_NONE (0) means no error.
''' </summary>
<Serializable()> _
Public Class ImportSupplierMaterialToTemplate_Data
    ''' <summary>
    ''' Field positions within one imported row, running from 0 for the supplier material code to 4
    ''' for the unit name.
    ''' </summary>
    Public Const POS_SUPPLIERMATERIALCODE As Integer = 0
    Public Const POS_PRICEPERUNIT As Integer = 1
    Public Const POS_DELIVERYCOST As Integer = 2
    Public Const POS_DELIVERYCOST2 As Integer = 3
    Public Const POS_UNITNAME As Integer = 4

    ''' <summary>
    ''' Error codes for one imported row, with the three distinct values 0 to 2.
    ''' </summary>
    Public Const IMPORTERROR_NONE As Integer = 0
    Public Const IMPORTERROR_MATERIALNOTFOUND As Integer = 1
    Public Const IMPORTERROR_UNITLARGENOTFOUND As Integer = 2

    Public Const NUMBER_IN_MAPPINGSUPPLIERMATEIRALTOTEMPLATETEXTARRAY As Integer = 4
    Public SupplierMaterialCode As String = ""
    Public PricePerUnit As Decimal = 0
    Public DeliveryCost As Decimal = 0
    Public DeliveryCost2 As Decimal = 0
    Public MaterialCode As String = ""
    Public MaterialName As String = ""
    Public UnitName As String = ""
    ''' <summary>
    ''' Each row carries its own new detail object, so two rows never share one.
    ''' </summary>
    Public DocDetailForAddTemplate As New DocumentDetail_Data
    Public ErrorText As String = ""
    Public CanInsertData As Boolean = True
End Class
''' <summary>
''' Holds one row of a supplier mapping import. The POS_ constants give its field positions, and
''' MappginImportType records the row's outcome as one of four ImportProcessType values.
''' </summary>
<Serializable()> _
Public Class ImportMappingSupplierMaterial_Data
    ''' <summary>
    ''' These values are set explicitly. Changing them changes the meaning of values already
    ''' serialized or compared as numbers.
    ''' </summary>
    Public Enum ImportProcessType
        CanNotImport = 0
        AddNewData = 1
        UpdateDataToDB = 2
        SameDataInDB = 3
    End Enum

    ''' <summary>
    ''' Positions 0 to 10 cover eleven fields, from material code through unit name, with the five
    ''' supplier codes at 5 to 9.
    ''' </summary>
    Public Const POS_MATERIALCODE As Integer = 0
    Public Const POS_SUPPLIERMATERIALCODE As Integer = 1
    Public Const POS_MATERIALNAME As Integer = 2
    Public Const POS_PACKSIZEFORPURCHASE As Integer = 3
    Public Const POS_DESCRIPTION As Integer = 4
    Public Const POS_SUPPLIER1_CODE As Integer = 5
    Public Const POS_SUPPLIER2_CODE As Integer = 6
    Public Const POS_SUPPLIER3_CODE As Integer = 7
    Public Const POS_SUPPLIER4_CODE As Integer = 8
    Public Const POS_SUPPLIER5_CODE As Integer = 9
    Public Const POS_UNITNAME As Integer = 10

    Public Const NUMBER_IN_MAPPINGSUPPLIERMATEIRALTEXTARRAY As Integer = 9

    ''' <summary>
    ''' String fields start empty rather than Nothing, so string methods can be called on them
    ''' before they are set.
    ''' </summary>
    Public MaterialCode As String = ""
    Public SupplierMaterialCode As String = ""
    Public MaterialName As String = ""
    Public PackSizeForPurchase As String = ""
    Public Description As String = ""
    Public Supplier1Code As String = ""
    Public Supplier2Code As String = ""
    Public Supplier3Code As String = ""
    Public Supplier4Code As String = ""
    Public Supplier5Code As String = ""
    Public UnitName As String = ""
    Public ErrorText As String = ""
    Public CanInsertData As Boolean = True
    ''' <summary>
    ''' Starts as CanNotImport, since an enum field defaults to 0.
    ''' </summary>
    Public MappginImportType As ImportProcessType

End Class

<Serializable()> _
Public Class ImportCountStockMaterial_Data
    ''' <summary>
    ''' Positions 0 to 3 hold the material code, name, counted amount and unit name, and
    ''' NUMBER_IN_MAPPINGCOUNTSTOCKTEXTARRAY is 4, one more than the last position.
    ''' </summary>
    Public Const POS_MATERIALCODE As Integer = 0
    Public Const POS_MATERIALNAME As Integer = 1
    Public Const POS_COUNTSTOCK As Integer = 2
    Public Const POS_UNITNAME As Integer = 3

    Public Const NUMBER_IN_MAPPINGCOUNTSTOCKTEXTARRAY As Integer = 4
    ''' <summary>
    ''' Each row gets its own new amount object, so rows never share one.
    ''' </summary>
    Public CountStockMaterial As New MaterialAmountPerInventory_Data
    Public FromFileName As String = ""
    Public ErrorText As String = ""
    Public CanInsertData As Boolean = True

End Class

''' <summary>
''' Pairs an account ID and name, and defines the enum of sources an address for printing can come
''' from.
''' </summary>
<Serializable()> _
Public Class AccountForPrintCompanyAddress_Data
    ''' <summary>
    ''' The last three members are aliases: CompanyProfile is 1, Account is 2 and AccountTwoAddress
    ''' is 3. Each therefore compares equal to the member it copies, and a stored number cannot tell
    ''' the two names apart.
    ''' </summary>
    Public Enum SourceTypeForPrintCompanyAddress
        FromOwnInventory = 0
        FromDeliveryInCompanyProfile = 1
        FromAccountData = 2
        FromSelectAddressFromOwnInventory = 3
        ' Names the account list uses for the sources above.
        CompanyProfile = FromDeliveryInCompanyProfile
        Account = FromAccountData
        AccountTwoAddress = FromSelectAddressFromOwnInventory
    End Enum

    Public AccountID As Integer
    Public AccountName As String
    ''' <summary>
    ''' Factory that fills both fields in one call and makes no check on either value.
    ''' </summary>
    Public Shared Function NewAccountForPrintCompanyAddress(ByVal accountID As Integer, ByVal accountName As String) As AccountForPrintCompanyAddress_Data
        Dim newAccount As New AccountForPrintCompanyAddress_Data
        With newAccount
            .AccountID = accountID
            .AccountName = accountName
        End With
        Return newAccount
    End Function
End Class

''' <summary>
''' Header data for one document built from an imported CSV file, with its detail lines held in
''' ImportDocDetailList.
''' </summary>
<Serializable()> _
Public Class Ixtebex_ImportCSVFile_Document_Data
    Public DocumentTypeID As Integer
    Public DocumentForm As Document_Data.DocumentFormType
    Public DocumentTypePropety As DocumentTypeProperty_Data
    Public DocumentDate As Date
    Public DocumentDueDate As Date
    Public InvoiceRef As String
    Public Remark As String
    Public InventoryID As Integer
    Public ToInventoryID As Integer

    Public VendorID As Integer
    Public VendorGroupID As Integer
    Public VendorShopID As Integer

    ''' <summary>
    ''' Each instance starts with its own empty list, and the factory never adds to it.
    ''' </summary>
    Public ImportDocDetailList As New List(Of Ixtebex_ImportCSVFile_DocumentDetail_Data)
    Public ResultDocumentID As Integer
    Public ResultDocumentShopID As Integer
    ''' <summary>
    ''' Unlike the import row classes, this field has no initializer, so an instance made with New
    ''' instead of the factory starts with CanInsertData set to False.
    ''' </summary>
    Public CanInsertData As Boolean

    ''' <summary>
    ''' Builds the header in one step, copying each argument into its field and taking DocumentForm
    ''' from a database lookup on docTypeID.
    ''' </summary>
    Public Overloads Shared Function NewImportInventoryDocumentData(ByVal dbUtil As CDBUtil, ByVal docConn As MySql.Data.MySqlClient.MySqlConnection, ByVal docTypeID As Integer _
                                            , ByVal docDate As Date, ByVal docDueDate As Date, ByVal invoiceRef As String, ByVal invID As Integer, ByVal toInvID As Integer _
                                            , ByVal vendorID As Integer, ByVal vendorGroupID As Integer, ByVal vendorShopID As Integer, ByVal remark As String) As Ixtebex_ImportCSVFile_Document_Data
        Dim iDoc As New Ixtebex_ImportCSVFile_Document_Data

        With iDoc
            .DocumentTypeID = docTypeID
            ' The type property object is passed to the same lookup that returns the document
            ' form.
            .DocumentForm = Document_Data.GetDocumentFrom(dbUtil, docConn, docTypeID, .DocumentTypePropety)
            .DocumentDate = docDate
            .DocumentDueDate = docDueDate
            .InventoryID = invID
            .ToInventoryID = toInvID
            .VendorID = vendorID
            .VendorGroupID = vendorGroupID
            .VendorShopID = vendorShopID
            .InvoiceRef = invoiceRef
            .Remark = remark
            ' The result IDs are set to 0 explicitly, although 0 is already the Integer default,
            ' and nothing in this class assigns them later.
            .ResultDocumentID = 0
            .ResultDocumentShopID = 0
            ' Without this line the Boolean default would leave CanInsertData False.
            .CanInsertData = True
        End With

        Return iDoc
    End Function
End Class

<Serializable()> _
Public Class Ixtebex_ImportCSVFile_DocumentDetail_Data
    Public MaterialID As Integer
    Public MaterialTaxType As Integer
    Public Amount As Decimal
    Public PricePerUnit As Decimal
    Public UnitSmallAmount As Decimal
    Public OriginalUnitSmallAmount As Decimal
    Public UnitSmallID As Integer
    Public UnitLargeID As Integer
    Public UnitName As String

    ''' <summary>
    ''' Delegates to the nine-argument overload, so both paths fill the same fields the same way.
    ''' </summary>
    Public Overloads Shared Function NewImportInventoryDocDetailData(ByVal materialID As Integer _
                                                             , ByVal taxType As Integer, ByVal amount As Decimal, ByVal pricePerUnit As Decimal _
                                                             , ByVal unitSmallAmount As Decimal, ByVal unitSmallID As Integer, ByVal unitLargeID As Integer, ByVal unitName As String) As Ixtebex_ImportCSVFile_DocumentDetail_Data
        ' This overload sets OriginalUnitSmallAmount to 0.
        Return NewImportInventoryDocDetailData(materialID, taxType, amount, pricePerUnit, unitSmallAmount, unitSmallID, unitLargeID, unitName, 0)
    End Function

    ''' <summary>
    ''' Copies each argument into the matching field with no conversion or validation.
    ''' </summary>
    Public Overloads Shared Function NewImportInventoryDocDetailData(ByVal materialID As Integer _
                                                             , ByVal taxType As Integer, ByVal amount As Decimal, ByVal pricePerUnit As Decimal _
                                                             , ByVal unitSmallAmount As Decimal, ByVal unitSmallID As Integer, ByVal unitLargeID As Integer, ByVal unitName As String, ByVal originalUnitSmallAmount As Decimal) As Ixtebex_ImportCSVFile_DocumentDetail_Data
        Dim iDocDetail As New Ixtebex_ImportCSVFile_DocumentDetail_Data
        With iDocDetail
            .MaterialID = materialID
            .MaterialTaxType = taxType
            .Amount = amount
            .PricePerUnit = pricePerUnit
            .UnitSmallAmount = unitSmallAmount
            .UnitSmallID = unitSmallID
            .UnitLargeID = unitLargeID
            .UnitName = unitName
            .OriginalUnitSmallAmount = originalUnitSmallAmount
        End With

        Return iDocDetail
    End Function

End Class

''' <summary>
''' Holds one material's PAR amount in its large unit, together with both unit IDs and the
''' small-unit ratio.
''' </summary>
<Serializable()> _
Public Class PrefinishMaterialForUpdateStandardPAR_Data
    Public MaterialID As Integer
    Public PARLargeAmount As Decimal
    Public UnitLargeID As Integer
    Public UnitSmallID As Integer
    Public UnitSmallRatio As Decimal

    ''' <summary>
    ''' Factory that copies each of the five arguments into the field of the same name.
    ''' </summary>
    Public Shared Function NewMaterialForUpdateStandardPAR(ByVal materialID As Integer _
                                                           , ByVal parLargeAmount As Decimal _
                                                           , ByVal unitLargeID As Integer _
                                                           , ByVal unitSmallID As Integer _
                                                           , ByVal unitSmallRatio As Decimal) As PrefinishMaterialForUpdateStandardPAR_Data

        Dim mat As New PrefinishMaterialForUpdateStandardPAR_Data
        With mat
            .MaterialID = materialID
            .PARLargeAmount = parLargeAmount
            .UnitLargeID = unitLargeID
            .UnitSmallID = unitSmallID
            .UnitSmallRatio = unitSmallRatio
        End With
        Return mat
    End Function

End Class

''' <summary>
''' Unlike most classes here, this one is not marked Serializable.
''' </summary>
Public Class NoRequestDocumentInventory_Data
    Public InventoryName As String
    Public InventoryID As Integer
    ''' <summary>
    ''' The arguments come name first and ID second, the reverse of the field order, so callers must
    ''' pass them in that order.
    ''' </summary>
    Public Shared Function NewNoRequestInventoryData(ByVal invName As String, ByVal invID As Integer) As NoRequestDocumentInventory_Data
        Dim noRequestData As New NoRequestDocumentInventory_Data
        With noRequestData
            .InventoryID = invID
            .InventoryName = invName
        End With

        Return noRequestData
    End Function
End Class

''' <summary>
''' One display line of a material summary across several documents. LineType decides which fields
''' the line stands for. The factory does not fill AmountInEachShopList, and each instance starts
''' with its own empty list.
''' </summary>
Public Class MaterialSummaryForMultipleDocument_Data

    ''' <summary>
    ''' Each group of fields describes one level of the summary: inventory, material group,
    ''' department and material.
    ''' </summary>
    Public InventoryID As Integer
    Public InventoryCode As String
    Public InventoryName As String

    Public MaterialGroupID As Integer
    Public MaterialGroupCode As String
    Public MaterialGroupName As String

    Public MaterialDeptID As Integer
    Public MaterialDeptCode As String
    Public MaterialDeptName As String

    Public MaterialID As Integer
    Public MaterialCode As String
    Public MaterialName As String

    ''' <summary>
    ''' TotalAmount is paired with UnitName, and TotalUnitSmallAmount is a separate total taken as
    ''' given. Nothing here converts one into the other.
    ''' </summary>
    Public TotalAmount As Decimal
    Public UnitName As String
    Public TotalUnitSmallAmount As Decimal

    Public AmountInEachShopList As New List(Of MaterialSummaryEachShop_Data)

    ''' <summary>
    ''' The values run explicitly from 0 to 4, and every line type is built with the same factory,
    ''' so callers still pass the fields a type does not use.
    ''' </summary>
    Public Enum DisplayLineType
        DisplayInventoryName = 0
        DisplayMaterialGroup = 1
        DisplayMaterialDept = 2
        DisplayMaterialAndAmount = 3
        BlankLine = 4
    End Enum
    Public LineType As DisplayLineType

    ''' <summary>
    ''' Copies all sixteen arguments into fields with no check that they agree with the line type.
    ''' </summary>
    Public Shared Function NewMaterialSummaryData(ByVal invID As Integer, ByVal invCode As String, ByVal invName As String _
                                                    , ByVal groupID As Integer, ByVal groupCode As String, ByVal groupName As String _
                                                    , ByVal deptID As Integer, ByVal deptCode As String, ByVal deptName As String _
                                                    , ByVal materialID As Integer, ByVal materialCode As String, ByVal materialName As String _
                                                    , ByVal totalAmount As Decimal, ByVal totalUnitSmallAmount As Decimal, ByVal unitName As String _
                                                    , ByVal dLineType As DisplayLineType) As MaterialSummaryForMultipleDocument_Data
        Dim nData As New MaterialSummaryForMultipleDocument_Data
        With nData
            .InventoryID = invID
            .InventoryCode = invCode
            .InventoryName = invName
            .MaterialGroupID = groupID
            .MaterialGroupCode = groupCode
            .MaterialGroupName = groupName
            .MaterialDeptID = deptID
            .MaterialDeptCode = deptCode
            .MaterialDeptName = deptName
            .MaterialID = materialID
            .MaterialCode = materialCode
            .MaterialName = materialName
            .TotalAmount = totalAmount
            .TotalUnitSmallAmount = totalUnitSmallAmount
            .UnitName = unitName
            .LineType = dLineType
        End With

        Return nData
    End Function
End Class

''' <summary>
''' Totals of one material for one shop.
''' </summary>
Public Class MaterialSummaryEachShop_Data
    Public InventoryID As Integer
    Public InventoryCode As String
    Public InventoryName As String

    Public TotalAmount As Decimal
    Public TotalUnitSmallAmount As Decimal

    ''' <summary>
    ''' Its return type matches the element type of AmountInEachShopList, and it copies the five
    ''' arguments unchanged.
    ''' </summary>
    Public Shared Function NewMaterialSummaryEachShop(ByVal invID As Integer, ByVal invCode As String, ByVal invName As String _
                                                      , ByVal totalAmount As Decimal, ByVal totalUnitSmallAmount As Decimal) As MaterialSummaryEachShop_Data
        Dim sumEachShop As New MaterialSummaryEachShop_Data
        With sumEachShop
            .InventoryID = invID
            .InventoryCode = invCode
            .InventoryName = invName
            .TotalAmount = totalAmount
            .TotalUnitSmallAmount = totalUnitSmallAmount
        End With

        Return sumEachShop
    End Function

End Class
