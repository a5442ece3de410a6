''' <summary>
''' One detail row of a document (Document_Data.DocDetailList) or of a template
''' (DocumentTemplate_Data.TemplateDetailList). For a template row, DocumentID and DocumentShopID
''' hold the TemplateID and TemplateShopID, and DocDetailOrdering the row's place in the template.
''' The class is Serializable because Document_Data is: every field type added here must be
''' serializable too.
''' </summary>
<Serializable()> _
Public Class DocumentDetail_Data
    Public DocumentID As Integer
    Public DocumentShopID As Integer
    Public DocDetailID As Integer
    Public DocDetailOrdering As Integer
    Public MaterialID As Integer
    Public MaterialCode As String
    Public MaterialName As String
    Public MaterialVATType As Integer
    Public UnitName As String
    Public UnitID As Integer
    Public UnitSmallID As Integer
    Public Amount As Decimal
    Public PricePerUnitBeforeMark As Decimal     'Cost price; with a mark up, PricePerUnit = PricePerUnitBeforeMark + (PricePerUnitBeforeMark * MarkUpPercent / 100)
    Public MarkUpPercent As Decimal
    Public PricePerUnit As Decimal
    Public MaterialTotalPriceBeforeDiscount As Decimal     'Amount * PricePerUnit for the whole row
    Public MaterialDiscount As Decimal                     'Discount for the whole row (percent part + DiscountAmount)
    Public DiscountPercent As Decimal
    Public DiscountAmount As Decimal
    Public MaterialVAT As Decimal                          'VAT for the whole row
    Public MaterialNetPrice As Decimal
    Public UnitSmallAmount As Decimal                      'Amount converted to the material's small unit

    ' Amounts of the same row in the documents it is compared with (small unit)
    Public AdjustLinkGroup As Integer
    Public RequestSmallAmount As Decimal
    Public PrepareSmallAmount As Decimal
    Public TransferSmallAmount As Decimal
    Public ROSmallAmount As Decimal
    Public DefaultInCompare As Integer

    ' Last order of this material: amount in the small unit and in the row's unit, net price, tax, date
    Public LastSmallAmount As Decimal
    Public LastDisplayAmount As Decimal
    Public LastOrderNetPrice As Decimal
    Public LastOrderTax As Decimal
    Public LastOrderDate As Date

    Public SupplierMaterialCode As String
    Public DeliveryCost, DeliveryCost2, ExtraValue1, ExtraValue2, ExtraValue3, ExtraValue4, ExtraValue5 As Decimal
    Public ExtraText1, ExtraText2, ExtraText3, ExtraText4, ExtraText5 As String
    Public ReferenceNetPrice As Decimal
    Public ReferenceProductTax As Decimal

    ''' <summary>
    ''' The only writer of the fields: AddOrUpdateDocDetailData and CopyDocDetailData both go
    ''' through here, so a field added to this class must be added here and in both callers.
    ''' </summary>
    Private Shared Sub SetDocDetailData(ByVal docDetail As DocumentDetail_Data, ByVal docID As Integer, ByVal docShopID As Integer, ByVal docDetailID As Integer, ByVal docDetailOrdering As Integer, ByVal materialID As Integer, ByVal materialCode As String, ByVal materialName As String, ByVal materialVATType As Integer, ByVal unitName As String, ByVal unitID As Integer, ByVal unitSmallID As Integer, ByVal amount As Decimal, ByVal pricePerUnitBeforeMark As Decimal, ByVal markUpPercent As Decimal, ByVal pricePerUnit As Decimal, ByVal totalPriceBeforeDiscount As Decimal, ByVal materialDiscount As Decimal, ByVal discountPercent As Decimal, ByVal discountAmount As Decimal, ByVal materialVAT As Decimal, ByVal materialNetPrice As Decimal, ByVal unitSmallAmount As Decimal, _
                                       ByVal adjustLinkGroup As Integer, ByVal requestSmallAmount As Decimal, ByVal prepareSmallAmount As Decimal, ByVal transferSmallAmount As Decimal, ByVal roSmallAmount As Decimal, ByVal defaultInCompare As Integer, _
                                       ByVal lastSmallAmount As Decimal, ByVal lastDisplayAmount As Decimal, ByVal lastOrderNetPrice As Decimal, ByVal lastOrderTax As Decimal, ByVal lastOrderDate As Date, _
                                       ByVal supplierMaterialCode As String, ByVal deliveryCost As Decimal, ByVal deliveryCost2 As Decimal, ByVal extraValue1 As Decimal, ByVal extraValue2 As Decimal, ByVal extraValue3 As Decimal, ByVal extraValue4 As Decimal, ByVal extraValue5 As Decimal, ByVal extraText1 As String, ByVal extraText2 As String, ByVal extraText3 As String, ByVal extraText4 As String, ByVal extraText5 As String, ByVal refNetPrice As Decimal, ByVal refProductTax As Decimal)
        With docDetail
            .DocumentID = docID
            .DocumentShopID = docShopID
            .DocDetailID = docDetailID
            .DocDetailOrdering = docDetailOrdering
            .MaterialID = materialID
            .MaterialCode = materialCode
            .MaterialName = materialName
            .MaterialVATType = materialVATType
            .UnitName = unitName
            .UnitID = unitID
            .UnitSmallID = unitSmallID
            .Amount = amount

            .PricePerUnitBeforeMark = pricePerUnitBeforeMark
            .MarkUpPercent = markUpPercent
            .PricePerUnit = pricePerUnit

            .MaterialTotalPriceBeforeDiscount = totalPriceBeforeDiscount
            .MaterialDiscount = materialDiscount
            .DiscountPercent = discountPercent
            .DiscountAmount = discountAmount
            .MaterialVAT = materialVAT
            .MaterialNetPrice = materialNetPrice
            .UnitSmallAmount = unitSmallAmount

            .AdjustLinkGroup = adjustLinkGroup
            .RequestSmallAmount = requestSmallAmount
            .PrepareSmallAmount = prepareSmallAmount
            .TransferSmallAmount = transferSmallAmount
            .ROSmallAmount = roSmallAmount
            .DefaultInCompare = defaultInCompare

            .LastSmallAmount = lastSmallAmount
            .LastDisplayAmount = lastDisplayAmount
            .LastOrderNetPrice = lastOrderNetPrice
            .LastOrderTax = lastOrderTax
            .LastOrderDate = lastOrderDate

            .SupplierMaterialCode = supplierMaterialCode
            .DeliveryCost = deliveryCost
            .DeliveryCost2 = deliveryCost2
            .ExtraValue1 = extraValue1
            .ExtraValue2 = extraValue2
            .ExtraValue3 = extraValue3
            .ExtraValue4 = extraValue4
            .ExtraValue5 = extraValue5
            .ExtraText1 = extraText1
            .ExtraText2 = extraText2
            .ExtraText3 = extraText3
            .ExtraText4 = extraText4
            .ExtraText5 = extraText5
            .ReferenceNetPrice = refNetPrice
            .ReferenceProductTax = refProductTax
        End With
    End Sub

    ''' <summary>
    ''' indexInList -1 adds a new row at the end of docDetailList; any other value overwrites every
    ''' field of the row at that index (the row object stays the same, so references to it see the
    ''' new values).
    ''' </summary>
    Public Shared Sub AddOrUpdateDocDetailData(ByVal docDetailList As List(Of DocumentDetail_Data), ByVal indexInList As Integer, ByVal docID As Integer, ByVal docShopID As Integer, ByVal docDetailID As Integer, ByVal docDetailOrdering As Integer, ByVal materialID As Integer, ByVal materialCode As String, ByVal materialName As String, ByVal materialVATType As Integer, ByVal unitName As String, ByVal unitID As Integer, ByVal unitSmallID As Integer, ByVal amount As Decimal, ByVal pricePerUnitBeforeMark As Decimal, ByVal markUpPercent As Decimal, ByVal pricePerUnit As Decimal, ByVal totalPriceBeforeDiscount As Decimal, ByVal materialDiscount As Decimal, ByVal discountPercent As Decimal, ByVal discountAmount As Decimal, ByVal materialVAT As Decimal, ByVal materialNetPrice As Decimal, ByVal unitSmallAmount As Decimal, _
                                              ByVal adjustLinkGroup As Integer, ByVal requestSmallAmount As Decimal, ByVal prepareSmallAmount As Decimal, ByVal transferSmallAmount As Decimal, ByVal roSmallAmount As Decimal, ByVal defaultInCompare As Integer, _
                                              ByVal lastSmallAmount As Decimal, ByVal lastDisplayAmount As Decimal, ByVal lastOrderNetPrice As Decimal, ByVal lastOrderTax As Decimal, ByVal lastOrderDate As Date, _
                                              ByVal supplierMaterialCode As String, ByVal deliveryCost As Decimal, ByVal deliveryCost2 As Decimal, ByVal extraValue1 As Decimal, ByVal extraValue2 As Decimal, ByVal extraValue3 As Decimal, ByVal extraValue4 As Decimal, ByVal extraValue5 As Decimal, ByVal extraText1 As String, ByVal extraText2 As String, ByVal extraText3 As String, ByVal extraText4 As String, ByVal extraText5 As String, ByVal refNetPrice As Decimal, ByVal refProductTax As Decimal)
        Dim docDetail As DocumentDetail_Data
        If indexInList = -1 Then
            docDetail = New DocumentDetail_Data
            docDetailList.Add(docDetail)
        Else
            docDetail = docDetailList(indexInList)
        End If
        SetDocDetailData(docDetail, docID, docShopID, docDetailID, docDetailOrdering, materialID, materialCode, materialName, materialVATType, unitName, unitID, unitSmallID, amount, pricePerUnitBeforeMark, markUpPercent, pricePerUnit, totalPriceBeforeDiscount, materialDiscount, discountPercent, discountAmount, materialVAT, materialNetPrice, unitSmallAmount, _
                         adjustLinkGroup, requestSmallAmount, prepareSmallAmount, transferSmallAmount, roSmallAmount, defaultInCompare, _
                         lastSmallAmount, lastDisplayAmount, lastOrderNetPrice, lastOrderTax, lastOrderDate, _
                         supplierMaterialCode, deliveryCost, deliveryCost2, extraValue1, extraValue2, extraValue3, extraValue4, extraValue5, extraText1, extraText2, extraText3, extraText4, extraText5, refNetPrice, refProductTax)
    End Sub

    ''' <summary>
    ''' Returns a new object with every field of originalData, so changing the copy leaves the
    ''' original row unchanged.
    ''' </summary>
    Public Shared Function CopyDocDetailData(ByVal originalData As DocumentDetail_Data) As DocumentDetail_Data
        Dim docDetail As New DocumentDetail_Data
        With originalData
            SetDocDetailData(docDetail, .DocumentID, .DocumentShopID, .DocDetailID, .DocDetailOrdering, .MaterialID, .MaterialCode, .MaterialName, .MaterialVATType, .UnitName, .UnitID, .UnitSmallID, .Amount, .PricePerUnitBeforeMark, .MarkUpPercent, .PricePerUnit, .MaterialTotalPriceBeforeDiscount, .MaterialDiscount, .DiscountPercent, .DiscountAmount, .MaterialVAT, .MaterialNetPrice, .UnitSmallAmount, _
                             .AdjustLinkGroup, .RequestSmallAmount, .PrepareSmallAmount, .TransferSmallAmount, .ROSmallAmount, .DefaultInCompare, _
                             .LastSmallAmount, .LastDisplayAmount, .LastOrderNetPrice, .LastOrderTax, .LastOrderDate, _
                             .SupplierMaterialCode, .DeliveryCost, .DeliveryCost2, .ExtraValue1, .ExtraValue2, .ExtraValue3, .ExtraValue4, .ExtraValue5, .ExtraText1, .ExtraText2, .ExtraText3, .ExtraText4, .ExtraText5, .ReferenceNetPrice, .ReferenceProductTax)
        End With
        Return docDetail
    End Function
End Class
