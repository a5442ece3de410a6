''' <summary>
''' Holds one material's amounts for one inventory alongside the quantities it is compared against.
''' These include the requested, prepared, transferred and ordered amounts and the last order's
''' amount, price, tax, date and supplier code. The shared factory first builds the embedded
''' MaterialAmountPerInventory_Data. It then picks a baseline small amount according to the document
''' form type and converts it and the last amount to display units with the same ratio. Compare
''' amounts start at zero and are left for other code to fill.
''' </summary>
Public Class MaterialInventoryCompareAmount_Data

    Public MainMaterialData As New MaterialAmountPerInventory_Data

    ''' <summary>
    ''' Set to zero in NewCompareAmount; nothing in this class updates them afterwards.
    ''' </summary>
    Public CompareDisplayAmount As Decimal
    Public CompareSmallAmount As Decimal

    ''' <summary>
    ''' Baseline chosen by document form in NewCompareAmount. OriginalDisplayAmount is this value
    ''' times the unit ratio passed to the factory.
    ''' </summary>
    Public OriginalSmallAmount As Decimal
    Public OriginalDisplayAmount As Decimal

    Public RequestSmallAmount As Decimal
    Public PrepareSmallAmount As Decimal
    Public TransferSmallAmount As Decimal
    Public ROSmallAmount As Decimal

    Public LastSmallAmount As Decimal
    Public LastDisplayAmount As Decimal
    Public LastOrderNetPrice As Decimal
    Public LastOrderTax As Decimal
    Public LastOrderDate As Date
    Public SupplierMaterialCode As String

    Public ReferenceNetPrice As Decimal
    Public ReferenceProductTax As Decimal
    Public DeliveryCost As Decimal
    Public DeliveryCost2 As Decimal

    Public Shared Function NewCompareAmount(ByVal docForm As Document_Data.DocumentFormType, _
                                            ByVal invID As Integer, _
                                            ByVal invCode As String, _
                                            ByVal invName As String, _
                                            ByVal materialID As Integer, _
                                            ByVal materialCode As String, _
                                            ByVal materialName As String, _
                                            ByVal taxType As Integer, _
                                            ByVal displayAmount As Decimal, _
                                            ByVal unitSmallAmount As Decimal, _
                                            ByVal unitSmallID As Integer, _
                                            ByVal unitLargeID As Integer, _
                                            ByVal unitName As String, _
                                            ByVal unitRatio As Decimal, _
                                            ByVal requestSmallAmount As Decimal, _
                                            ByVal prepareSmallAmount As Decimal, _
                                            ByVal transferSmallAmount As Decimal, _
                                            ByVal roSmallAmount As Decimal, _
                                            ByVal lastSmallAmount As Decimal, _
                                            ByVal lastOrderNetPrice As Decimal, _
                                            ByVal lastOrderTax As Decimal, _
                                            ByVal lastOrderDate As Date, _
                                            ByVal supplierMaterialCode As String, _
                                            ByVal deliveryCost As Decimal, _
                                            ByVal deliveryCost2 As Decimal, _
                                            ByVal refNetPrice As Decimal, _
                                            ByVal refProductTax As Decimal) As MaterialInventoryCompareAmount_Data

        Dim newComparingMaterialPerInventory As New MaterialInventoryCompareAmount_Data
        With newComparingMaterialPerInventory
            ' The ratio stored here is the same one used below to derive the original and last
            ' display amounts. displayAmount and unitSmallAmount themselves are stored as given
            ' and not checked against it.
            .MainMaterialData = MaterialAmountPerInventory_Data.NewMaterialAmountPerInventory(invID, _
                                                                                              invCode, _
                                                                                              invName, _
                                                                                              materialID, _
                                                                                              materialCode, _
                                                                                              materialName, _
                                                                                              displayAmount, _
                                                                                              unitSmallAmount, _
                                                                                              unitSmallID, _
                                                                                              unitLargeID, _
                                                                                              unitName, _
                                                                                              unitRatio, _
                                                                                              taxType)

            .CompareDisplayAmount = 0
            .CompareSmallAmount = 0
            .RequestSmallAmount = requestSmallAmount
            .PrepareSmallAmount = prepareSmallAmount
            .TransferSmallAmount = transferSmallAmount
            .ROSmallAmount = roSmallAmount

            ' Zero is treated as not set. For PR, a prepared amount of 0 falls back to the
            ' request: request 10 with prepare 0 gives 10, while prepare 8 gives 8. PO and STO do
            ' the same with the RO amount over the request. RTS and TRO take the transfer amount
            ' directly, and any other form gets 0.
            Select Case docForm
                Case Document_Data.DocumentFormType.PR
                    If .PrepareSmallAmount = 0 Then
                        .OriginalSmallAmount = .RequestSmallAmount
                    Else
                        .OriginalSmallAmount = .PrepareSmallAmount
                    End If
                Case Document_Data.DocumentFormType.RTS, Document_Data.DocumentFormType.TRO
                    .OriginalSmallAmount = .TransferSmallAmount
                Case Document_Data.DocumentFormType.PO, Document_Data.DocumentFormType.STO
                    If .ROSmallAmount = 0 Then
                        .OriginalSmallAmount = .RequestSmallAmount
                    Else
                        .OriginalSmallAmount = .ROSmallAmount
                    End If
                Case Else
                    .OriginalSmallAmount = 0
            End Select


            ' Small amounts times the ratio give display amounts, so an original small amount of
            ' 24 with a ratio of 0.5 gives 12. A ratio of 0 makes both display amounts 0.
            .OriginalDisplayAmount = .OriginalSmallAmount * unitRatio
            .LastSmallAmount = lastSmallAmount
            .LastDisplayAmount = lastSmallAmount * unitRatio
            .LastOrderNetPrice = lastOrderNetPrice
            .LastOrderTax = lastOrderTax
            .LastOrderDate = lastOrderDate
            .SupplierMaterialCode = supplierMaterialCode

            .DeliveryCost = deliveryCost
            .DeliveryCost2 = deliveryCost2

            .ReferenceNetPrice = refNetPrice
            .ReferenceProductTax = refProductTax
        End With

        Return newComparingMaterialPerInventory

    End Function
End Class
