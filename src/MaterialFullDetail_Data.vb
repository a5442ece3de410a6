''' <summary>
''' Defines plain data holders for materials and for the state of a batch matrix form.
''' MaterialFullDetail_Data carries a material with its department, group, tax type, minimum stock
''' and small unit. MaterialDisplayDetail_Data carries a material with both its small and large
''' units and their ratios. Each holder has a shared factory that fills every public field, and the
''' full-detail copy is built on that factory so the two stay in step. DocumentBatchMatrixForm_Data
''' gathers a batch, its inventories and one matrix row per material, and offers linear lookups for
''' testing membership before rows are added.
''' </summary>
Public Class MaterialFullDetail_Data
    Public MaterialID As Integer
    Public MaterialCode As String
    Public MaterialName As String
    Public MaterialTaxType As Integer
    Public MinimumStock As Decimal
    Public UnitSmallID As Integer

    Public MaterialDeptID As Integer
    Public MaterialDeptCode As String
    Public MaterialDeptName As String

    Public MaterialGroupID As Integer
    Public MaterialGroupCode As String
    Public MaterialGroupName As String

    ''' <summary>
    ''' Parameter order differs from field order: small unit, tax type and minimum stock come before
    ''' department and group, so positional callers must follow this signature.
    ''' </summary>
    Public Shared Function NewMaterialFullDetail(ByVal materialID As Integer, _
                                                 ByVal materialCode As String, _
                                                 ByVal materialName As String, _
                                                 ByVal unitSmallID As Integer, _
                                                 ByVal taxType As Integer, _
                                                 ByVal minStock As Decimal, _
                                                 ByVal deptID As Integer, _
                                                 ByVal deptCode As String, _
                                                 ByVal deptName As String, _
                                                 ByVal groupID As Integer, _
                                                 ByVal groupCode As String, _
                                                 ByVal groupName As String) As MaterialFullDetail_Data

        Dim newData As New MaterialFullDetail_Data
        With newData
            .MaterialID = materialID
            .MaterialCode = materialCode
            .MaterialName = materialName
            .MaterialDeptID = deptID
            .MaterialDeptCode = deptCode
            .MaterialDeptName = deptName
            .MaterialGroupID = groupID
            .MaterialGroupCode = groupCode
            .MaterialGroupName = groupName
            .UnitSmallID = unitSmallID
            .MaterialTaxType = taxType
            .MinimumStock = minStock
        End With
        Return newData

    End Function

    ''' <summary>
    ''' Builds a separate instance by passing every field of the source back through
    ''' NewMaterialFullDetail. A field added to the class is copied only if it is also added to that
    ''' factory and to this call. A Nothing source raises NullReferenceException.
    ''' </summary>
    Public Shared Function CopyMaterialFullDetail(ByVal originalDetail As MaterialFullDetail_Data) As MaterialFullDetail_Data

        Return NewMaterialFullDetail(originalDetail.MaterialID, _
                                     originalDetail.MaterialCode, _
                                     originalDetail.MaterialName, _
                                     originalDetail.UnitSmallID, _
                                     originalDetail.MaterialTaxType, _
                                     originalDetail.MinimumStock, _
                                     originalDetail.MaterialDeptID, _
                                     originalDetail.MaterialDeptCode, _
                                     originalDetail.MaterialDeptName, _
                                     originalDetail.MaterialGroupID, _
                                     originalDetail.MaterialGroupCode, _
                                     originalDetail.MaterialGroupName)
    End Function
End Class

Public Class MaterialDisplayDetail_Data

    Public MaterialID As Integer
    Public MaterialCode As String
    Public MaterialName As String
    Public MaterialTaxType As Integer


    Public UnitLargeID As Integer
    Public UnitLargeName As String
    Public UnitLargeRatio As Decimal
    Public UnitSmallID As Integer
    Public UnitSmallName As String
    Public UnitSmallRatio As Decimal

    ''' <summary>
    ''' Small and large unit IDs, names and ratios arrive as separate parameters and are stored as
    ''' given, with no check that the ratios agree.
    ''' </summary>
    Public Shared Function NewMaterialDisplayDetail(ByVal materialID As Integer, _
                                                    ByVal materialCode As String, _
                                                    ByVal materialName As String, _
                                                    ByVal unitSmallID As Integer, _
                                                    ByVal unitLargeID As Integer, _
                                                    ByVal unitSmallName As String, _
                                                    ByVal unitLargeName As String, _
                                                    ByVal unitSmallRatio As Decimal, _
                                                    ByVal unitLargeRatio As Decimal, _
                                                    ByVal taxType As Integer) As MaterialDisplayDetail_Data
        Dim newMatDetail As New MaterialDisplayDetail_Data
        With newMatDetail
            .MaterialID = materialID
            .MaterialCode = materialCode
            .MaterialName = materialName
            .UnitSmallID = unitSmallID
            .UnitSmallName = unitSmallName
            .UnitSmallRatio = unitSmallRatio
            .UnitLargeID = unitLargeID
            .UnitLargeName = unitLargeName
            .UnitLargeRatio = unitLargeRatio
            .MaterialTaxType = taxType
        End With
        Return newMatDetail
    End Function

End Class

''' <summary>
''' Serializable container for one batch form. All three members start non-null and empty, so the
''' lookups below can run before anything is loaded.
''' </summary>
<Serializable()>
Public Class DocumentBatchMatrixForm_Data
    Public BatchData As New DocumentBatch_Data
    Public InventoryListInBatch As New List(Of ListInventory_Data)
    Public MaterialInMatrixList As New List(Of MaterialInBatchMatrix_Data)

    ''' <summary>
    ''' Returns True at the first row where both the material ID and the large unit ID match. The
    ''' same material may therefore sit on several rows with different large units. An empty list
    ''' gives False.
    ''' </summary>
    Friend Function IsMaterialWithUnitDataExist(ByVal materialID As Integer, ByVal unitLargeID As Integer) As Boolean

        For Each row In MaterialInMatrixList
            If row.MaterialData.MaterialID = materialID And row.MaterialData.UnitLargeID = unitLargeID Then
                Return True
            End If
        Next
        Return False

    End Function

    ''' <summary>
    ''' Matches on material ID alone, so it reports True even when the material exists only under
    ''' another large unit.
    ''' </summary>
    Friend Function IsMaterialDataExist(ByVal materialID As Integer) As Boolean

        For Each row In MaterialInMatrixList
            If row.MaterialData.MaterialID = materialID Then
                Return True
            End If
        Next
        Return False

    End Function

    ''' <summary>
    ''' Linear scan by InventoryID that returns False on an empty list.
    ''' </summary>
    Friend Function IsInventoryDataExist(ByVal invID As Integer) As Boolean

        For Each row In InventoryListInBatch
            If row.InventoryID = invID Then
                Return True
            End If
        Next
        Return False

    End Function

End Class
