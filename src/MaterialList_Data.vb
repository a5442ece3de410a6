''' <summary>
''' One material group row for the material group list (MaterialModule.ListMaterialGroup).
''' </summary>
<Serializable()> _
Public Class ListMaterialGroup_Data
    Public MaterialGroupID As Integer
    Public MaterialGroupType As Integer
    Public MaterialGroupCode As String
    Public MaterialGroupName As String

    Public Shared Function NewListMaterialGroup(ByVal groupID As Integer, ByVal groupType As Integer, ByVal groupCode As String, ByVal groupName As String) As ListMaterialGroup_Data
        Dim newListMaterialGroupData As New ListMaterialGroup_Data
        newListMaterialGroupData.MaterialGroupID = groupID
        newListMaterialGroupData.MaterialGroupType = groupType
        newListMaterialGroupData.MaterialGroupCode = groupCode
        newListMaterialGroupData.MaterialGroupName = groupName
        Return newListMaterialGroupData
    End Function
End Class

''' <summary>
''' One material whose stock is not enough for a transfer (DocumentModule.InsertNotEnoughStockMaterialIntoList):
''' the amount to transfer and the current stock, both in the small unit, each also as display
''' text split into large and small units (DocumentUtil.MaterialAmountInLargeUnit).
''' </summary>
<Serializable()> _
Public Class MaterialTransferAndCurrentAmount_Data
    Public MaterialID As Integer
    Public MaterialCode As String
    Public MaterialName As String
    Public TransferAmount As Decimal
    Public TransferAmountText As String
    Public CurrentAmount As Decimal
    Public CurrentAmountText As String
    Public UnitSmallID As Integer

    Public Shared Function NewMaterialTransferAndCurrentAmount(ByVal materialID As Integer, ByVal materialCode As String, ByVal materialName As String, ByVal transferAmount As Decimal, ByVal transferAmountText As String, ByVal currentAmount As Decimal, ByVal currentAmountText As String, ByVal unitSmallID As Integer) As MaterialTransferAndCurrentAmount_Data
        Dim newMaterialData As New MaterialTransferAndCurrentAmount_Data
        newMaterialData.MaterialID = materialID
        newMaterialData.MaterialCode = materialCode
        newMaterialData.MaterialName = materialName
        newMaterialData.TransferAmount = transferAmount
        newMaterialData.TransferAmountText = transferAmountText
        newMaterialData.CurrentAmount = currentAmount
        newMaterialData.CurrentAmountText = currentAmountText
        newMaterialData.UnitSmallID = unitSmallID
        Return newMaterialData
    End Function
End Class
