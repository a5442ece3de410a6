Imports POSTypeClass
Imports pRoMiSeUtil

''' <summary>
''' One detail row of an adjust document. AdjustNo, AdjustDetailGroup and AdjustLinkGroup place the
''' row in its adjust, in its row group and against the request row it links to.
''' </summary>
Public Class AdjustDocumentDetail_Data     'This class use  for Transfer document and Request documents
    Public AdjustNo As Integer              'Mark level 1
    Public AdjustDetailGroup As Integer     'Mark level (for the group of the material row) ex. 2
    Public AdjustLinkGroup As Integer       'Mark level for the link to the main Request material (for Transfer material link to the Request material)

    Public DocumentID As Integer
    Public DocumentShopID As Integer
    Public DocDetailID As Integer
    Public MaterialID As Integer
    Public MaterialCode As String
    Public MaterialName As String
    Public Amount As Decimal
    Public PricePerUnit As Decimal
    Public MaterialDiscount As Decimal
    Public MaterialVAT As Decimal                'Mark as the VAT for all of the material in the row detail
    Public MaterialTotalPriceBeforeDiscount As Decimal                'Mark as the Total price for all of the material in the row detail (can be generated from code or not)
    Public MaterialNetPrice As Decimal                'Mark as the Total price for all of the material in the row detail (can be generated from code or not)
    Public PricePerUnitBeforeMark As Decimal     'This value will be cost price to use for the initial system (mark the cost of the material), then when the mark up percent is > 0, the system will auto change the PricePerUnit to this formula by the system code ( PricePerUnitbeforemark + (PricePerUnitBeforeMark * MarkUpPercent/ 100)
    Public MarkUpPercent As Decimal
    Public UnitName As String
    Public UnitID As Integer
    Public UnitSmallID As Integer
    Public MaterialVATType As Integer
    Public DiscountPercent As Decimal
    Public DiscountAmount As Decimal
    Public SupplierMaterialCode As String

    'Adding new cost type into the database
    Public DeliveryCost, DeliveryCost2, ExtraValue1, ExtraValue2, ExtraValue3, ExtraValue4, ExtraValue5 As Decimal
    Public ExtraText1, ExtraText2, ExtraText3, ExtraText4, ExtraText5 As String

    Public UnitSmallAmount As Decimal
    Public Selected As Boolean

    ''' <summary>
    ''' Every factory and the copy go through here. Selected is always reset to False.
    ''' SupplierMaterialCode, the delivery costs and the Extra fields are never set, so they stay at
    ''' their defaults (0 or Nothing).
    ''' </summary>
    Private Shared Sub SetAdjustDocDetailData(ByRef docData As AdjustDocumentDetail_Data, ByVal adjustNo As Integer, ByVal adjustDetailGroup As Integer, ByVal adjustLink As Integer, ByVal docID As Integer, ByVal docShopID As Integer, ByVal docDetailID As Integer, ByVal materialID As Integer, ByVal materialCode As String, ByVal materialName As String, ByVal materialVATType As Integer, ByVal unitName As String, ByVal unitID As Integer, ByVal unitSmallID As Integer, ByVal amount As Decimal, ByVal pricePerUnitBeforeMark As Decimal, ByVal markUpPercent As Decimal, ByVal pricePerUnit As Decimal, ByVal totalPriceBeforeDiscount As Decimal, ByVal materialDiscount As Decimal, ByVal discountPercent As Decimal, ByVal discountAmount As Decimal, ByVal materialVAT As Decimal, ByVal materialNetPrice As Decimal, ByVal unitSmallAmount As Decimal)
        docData.AdjustNo = adjustNo
        docData.AdjustDetailGroup = adjustDetailGroup
        docData.AdjustLinkGroup = adjustLink
        docData.DocumentID = docID
        docData.DocumentShopID = docShopID
        docData.DocDetailID = docDetailID
        docData.MaterialID = materialID
        docData.MaterialCode = materialCode
        docData.MaterialName = materialName
        docData.MaterialVATType = materialVATType
        docData.UnitName = unitName
        docData.UnitID = unitID
        docData.UnitSmallID = unitSmallID
        docData.Amount = amount

        docData.PricePerUnitBeforeMark = pricePerUnitBeforeMark
        docData.MarkUpPercent = markUpPercent
        docData.PricePerUnit = pricePerUnit

        docData.MaterialDiscount = materialDiscount
        docData.DiscountPercent = discountPercent
        docData.DiscountAmount = discountAmount

        docData.MaterialVAT = materialVAT
        docData.MaterialNetPrice = materialNetPrice
        docData.MaterialTotalPriceBeforeDiscount = totalPriceBeforeDiscount
        docData.UnitSmallAmount = unitSmallAmount

        docData.Selected = False

    End Sub


    '
    'Below : For PO
    '
    'This part is created for use with the PO Matrial in Stock and PO Material none in Stock
    Public Shared Sub AddNewAdjustJALLABEXDocDetailData(ByVal adjustDocDetailList As List(Of AdjustDocumentDetail_Data), ByVal adjustNo As Integer, ByVal adjustDetailGroup As Integer, ByVal adjustLink As Integer, ByVal docID As Integer, ByVal docShopID As Integer, ByVal docDetailID As Integer, ByVal materialID As Integer, ByVal materialCode As String, ByVal materialName As String, ByVal materialVATType As Integer, ByVal unitName As String, ByVal unitID As Integer, ByVal unitSmallID As Integer, ByVal amount As Decimal, ByVal pricePerUnit As Decimal, ByVal totalPriceBeforeDiscount As Decimal, ByVal materialDiscount As Decimal, ByVal discountPercent As Decimal, ByVal discountAmount As Decimal, ByVal materialVAT As Decimal, ByVal materialNetPrice As Decimal, ByVal unitSmallAmount As Decimal)
        Dim docData As New AdjustDocumentDetail_Data
        ' The row is added before its fields are filled. The list holds the same object, so it
        ' sees the values set next.
        adjustDocDetailList.Add(docData)
        ' pricePerUnit is passed as both the before-mark price and the unit price, with markup 0.
        ' So a PO row priced at 50 stores 50, 0 and 50.
        SetAdjustDocDetailData(docData, adjustNo, adjustDetailGroup, adjustLink, docID, docShopID, docDetailID, materialID, materialCode, materialName, materialVATType, unitName, unitID, unitSmallID, amount, pricePerUnit, 0, pricePerUnit, totalPriceBeforeDiscount, materialDiscount, discountPercent, discountAmount, materialVAT, materialNetPrice, unitSmallAmount)
    End Sub

    '
    'Below : For ADJUST - Transfer, Request, TransferWithCost, ROwithCost
    '   Link to the main material to where the quantity comes from      !!!
    'This part is for create the adjust data for the Transfer (Must Link to the Request)
    Public Shared Sub AddNewAdjustTransferRequestDocDetailData(ByVal adjustDocDetailList As List(Of AdjustDocumentDetail_Data), ByVal adjustNo As Integer, ByVal adjustDetailGroup As Integer, ByVal adjustLink As Integer, ByVal docID As Integer, ByVal docShopID As Integer, ByVal docDetailID As Integer, ByVal materialID As Integer, ByVal materialCode As String, ByVal materialName As String, ByVal unitName As String, ByVal unitID As Integer, ByVal unitSmallID As Integer, ByVal amount As Decimal, ByVal materialNetPrice As Decimal, ByVal unitSmallAmount As Decimal)
        Dim docData As New AdjustDocumentDetail_Data
        adjustDocDetailList.Add(docData)
        'These value the Request document type has not material VAT, because the Material VAT in the Request is always 0 (Request use only Amount, set the material VAT = 0)

        SetAdjustDocDetailData(docData, adjustNo, adjustDetailGroup, adjustLink, docID, docShopID, docDetailID, materialID, materialCode, materialName, 0, unitName, unitID, unitSmallID, amount, 0, 0, 0, 0, 0, 0, 0, 0, materialNetPrice, unitSmallAmount)
    End Sub

    '
    'Below : For ADJUST - Transfer With Cost 
    Public Shared Sub AddNewAdjustTransferWithCostDocDetailData(ByVal adjustDocDetailList As List(Of AdjustDocumentDetail_Data), ByVal adjustNo As Integer, ByVal adjustDetailGroup As Integer, ByVal adjustlink As Integer, ByVal docID As Integer, ByVal docShopID As Integer, ByVal docDetailID As Integer, ByVal materialID As Integer, ByVal materialCode As String, ByVal materialName As String, ByVal materialVATType As Integer, ByVal unitName As String, ByVal unitID As Integer, ByVal unitSmallID As Integer, ByVal amount As Decimal, ByVal pricePerUnitBeforeMark As Decimal, ByVal markUpPercent As Decimal, ByVal pricePerUnit As Decimal, ByVal totalPriceBeforeDiscount As Decimal, ByVal materialDiscount As Decimal, ByVal discountPercent As Decimal, ByVal discountAmount As Decimal, ByVal materialVAT As Decimal, ByVal materialNetPrice As Decimal, ByVal unitSmallAmount As Decimal)
        Dim docData As New AdjustDocumentDetail_Data
        adjustDocDetailList.Add(docData)
        'These value the Request document type has not material VAT, because the Material VAT in the Request is always 0 (Request use only Amount, set the material VAT = 0)

        SetAdjustDocDetailData(docData, adjustNo, adjustDetailGroup, adjustlink, docID, docShopID, docDetailID, materialID, materialCode, materialName, materialVATType, unitName, unitID, unitSmallID, amount, pricePerUnitBeforeMark, markUpPercent, pricePerUnit, totalPriceBeforeDiscount, materialDiscount, discountPercent, discountAmount, materialVAT, materialNetPrice, unitSmallAmount)
    End Sub
    ''' <summary>
    ''' Returns a new object, so changing the copy leaves the original row unchanged. Fields not
    ''' handled by SetAdjustDocDetailData are not copied, and the copy is never selected.
    ''' </summary>
    Public Shared Function CopyAdjustDocDetailData(ByVal originalData As AdjustDocumentDetail_Data) As AdjustDocumentDetail_Data
        Dim docData As New AdjustDocumentDetail_Data
        SetAdjustDocDetailData(docData, originalData.AdjustNo, originalData.AdjustDetailGroup, originalData.AdjustLinkGroup, originalData.DocumentID, originalData.DocumentShopID, originalData.DocDetailID, originalData.MaterialID, originalData.MaterialCode, originalData.MaterialName, originalData.MaterialVATType, originalData.UnitName, originalData.UnitID, originalData.UnitSmallID, originalData.Amount, originalData.PricePerUnitBeforeMark, originalData.MarkUpPercent, originalData.PricePerUnit, originalData.MaterialTotalPriceBeforeDiscount, originalData.MaterialDiscount, originalData.DiscountPercent, originalData.DiscountAmount, originalData.MaterialVAT, originalData.MaterialNetPrice, originalData.UnitSmallAmount)
        Return docData
    End Function

    'Below : Adjust
    Public Shared Sub UnSelectAdjustDocDetail(ByVal adjustDocDetailList As List(Of AdjustDocumentDetail_Data))
        For Each modelData As AdjustDocumentDetail_Data In adjustDocDetailList
            modelData.Selected = False
        Next
    End Sub
End Class
