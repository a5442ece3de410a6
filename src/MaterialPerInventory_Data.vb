''' <summary>
''' Models how much of a material sits in each inventory and groups those per-inventory entries
''' under one material for the batch matrix. MaterialAmountPerInventory_Data is one cell of the
''' matrix, created and cloned through shared factories that set every field.
''' MaterialInBatchMatrix_Data is a matrix row holding the material's display detail, its list of
''' cells and zero-initialised totals. GetMaterialDataInInventory lets callers fetch a cell for an
''' inventory without a null check by returning a marker object when none exists.
''' </summary>
<Serializable()>
Public Class MaterialAmountPerInventory_Data
    Public InventoryID As Integer
    Public InventoryCode As String
    Public InventoryName As String

    Public MaterialID As Integer
    Public MaterialCode As String
    Public MaterialName As String

    Public DisplayAmount As Decimal
    Public UnitSmallAmount As Decimal

    Public UnitSmallID As Integer
    Public UnitLargeID As Integer
    Public UnitName As String
    Public UnitRatio As Decimal
    Public MaterialTaxType As Integer

    ''' <summary>
    ''' Sets all thirteen fields from parameters. Amounts are stored as given, so keeping
    ''' DisplayAmount consistent with UnitSmallAmount and UnitRatio is left to the caller.
    ''' </summary>
    Public Shared Function NewMaterialAmountPerInventory(ByVal invID As Integer, ByVal invCode As String, ByVal invName As String, ByVal materialID As Integer, ByVal materialCode As String, ByVal materialName As String, ByVal displayAmount As Decimal, ByVal unitSmallAmount As Decimal, ByVal unitSmallID As Integer, ByVal unitLargeID As Integer, ByVal unitName As String, ByVal unitRatio As Decimal, ByVal taxType As Integer) As MaterialAmountPerInventory_Data

        Dim newData As New MaterialAmountPerInventory_Data
        With newData
            .InventoryID = invID
            .InventoryCode = invCode
            .InventoryName = invName

            .MaterialID = materialID
            .MaterialCode = materialCode
            .MaterialName = materialName

            .DisplayAmount = displayAmount
            .UnitSmallAmount = unitSmallAmount

            .UnitSmallID = unitSmallID
            .UnitLargeID = unitLargeID
            .UnitName = unitName
            .UnitRatio = unitRatio

            .MaterialTaxType = taxType
        End With
        Return newData

    End Function

    ''' <summary>
    ''' Clones by routing every field through NewMaterialAmountPerInventory, giving a separate
    ''' object whose edits do not touch the source. A Nothing argument raises
    ''' NullReferenceException.
    ''' </summary>
    Public Shared Function CopyMaterialAmountPerInventory(ByVal originalData As MaterialAmountPerInventory_Data) As MaterialAmountPerInventory_Data

        Return NewMaterialAmountPerInventory(originalData.InventoryID, _
                                             originalData.InventoryCode, _
                                             originalData.InventoryName, _
                                             originalData.MaterialID, _
                                             originalData.MaterialCode, _
                                             originalData.MaterialName, _
                                             originalData.DisplayAmount, _
                                             originalData.UnitSmallAmount, _
                                             originalData.UnitSmallID, _
                                             originalData.UnitLargeID, _
                                             originalData.UnitName, _
                                             originalData.UnitRatio, _
                                             originalData.MaterialTaxType)

    End Function
End Class

<Serializable()>
Public Class MaterialInBatchMatrix_Data
    Public MaterialData As New MaterialDisplayDetail_Data
    ''' <summary>
    ''' Starts empty. GetMaterialDataInInventory returns the first entry with a matching
    ''' InventoryID, so a second entry for the same inventory is never returned by it.
    ''' </summary>
    Public MaterialInInventoryList As New List(Of MaterialAmountPerInventory_Data)

    Public TotalSmallAmount As Decimal
    Public TotalDisplayAmount As Decimal

    Public CurrentSmallAmount As Decimal
    Public CurrentDisplayAmount As Decimal

    ''' <summary>
    ''' Creates a row with its display detail filled and all four amounts at zero. The per-inventory
    ''' list begins empty through its field initializer.
    ''' </summary>
    Public Shared Function NewMaterialBatchInMatrix(ByVal materialID As Integer, _
                                                    ByVal materialCode As String, _
                                                    ByVal materialName As String, _
                                                    ByVal unitSmallID As Integer, _
                                                    ByVal unitLargeID As Integer, _
                                                    ByVal unitSmallName As String, _
                                                    ByVal unitLargeName As String, _
                                                    ByVal unitSmallRatio As Decimal, _
                                                    ByVal unitLargeRatio As Decimal, _
                                                    ByVal taxType As Integer) As MaterialInBatchMatrix_Data
        Dim newMaterialmatrix As New MaterialInBatchMatrix_Data
        With newMaterialmatrix
            .MaterialData = MaterialDisplayDetail_Data.NewMaterialDisplayDetail(materialID, _
                                                                                materialCode, _
                                                                                materialName, _
                                                                                unitSmallID, _
                                                                                unitLargeID, _
                                                                                unitSmallName, _
                                                                                unitLargeName, _
                                                                                unitSmallRatio, _
                                                                                unitLargeRatio, _
                                                                                taxType)
            .CurrentDisplayAmount = 0
            .CurrentSmallAmount = 0
            .TotalDisplayAmount = 0
            .TotalSmallAmount = 0
        End With
        Return newMaterialmatrix
    End Function

    ''' <summary>
    ''' A found row is returned by reference, so changing it changes the list entry. When nothing
    ''' matches, a new object with MaterialID and InventoryID set to -1 is returned instead of
    ''' Nothing. It is not added to the list, so callers should test for -1, because edits to it are
    ''' lost.
    ''' </summary>
    Public Function GetMaterialDataInInventory(ByVal invID As Integer) As MaterialAmountPerInventory_Data

        For Each row In MaterialInInventoryList
            If row.InventoryID = invID Then
                Return row
            End If
        Next

        Dim tmpData As New MaterialAmountPerInventory_Data
        tmpData.MaterialID = -1
        tmpData.InventoryID = -1

        Return tmpData
    End Function

End Class
