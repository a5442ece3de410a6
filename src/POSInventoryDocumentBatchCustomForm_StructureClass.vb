' Holds serializable data for batch inventory documents: a per-inventory document paired with
' compare rows and surplus rows, plus containers for transfer batches and request/prepare batches.
' The core logic takes one material's amounts from a document's detail lines and spreads them over
' that material's compare rows. Each row is filled up to its own UnitSmallAmount, and whatever
' remains goes into the surplus list. A new surplus row takes its unit data from the compare list
' first, then a database lookup, then the detail line. The index out-parameters tell the caller
' which rows changed, and -99 means a surplus row was removed. The two batch classes set the batch
' type first, then read transfer-group property rows to choose prepare document types, using 55
' when no rows come back.
Imports POSTypeClass

#Region "Batch Document With CompareMaterial"
<Serializable()> _
Public Class DocumentWithCompareMaterial_Data
    Public MainDocument As New Document_Data
    Public CompareWithMaterialList As New List(Of MaterialInventoryCompareAmount_Data)
    Public SurplusMaterialList As New List(Of MaterialAmountPerInventory_Data)
    Public HasDocument As Boolean
    Public InventoryID As Integer
    Public InventoryCode As String
    Public InventoryName As String
    Public FromBatchID As Integer
    Public FromBatchShopID As Integer

    ''' <summary>
    ''' Stores the code passed to NewDocumentWithCompareMaterial. The caller normally gets it from
    ''' GetCompareAmountFromType.
    ''' </summary>
    Public CompareFromDocumentType As Integer
    Public NoOfReferenceDocument As Integer

    ''' <summary>
    ''' These four codes are the only values GetCompareAmountFromType returns, and they are used
    ''' exactly as given.
    ''' </summary>
    Public Const COMPARETYPE_REQUEST As Integer = 17
    Public Const COMPARETYPE_TRANSFER As Integer = 3
    Public Const COMPARETYPE_PREPARE As Integer = 55
    Public Const COMPARETYPE_ROTRANSFER As Integer = 25

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Only DocumentID and DocumentShopID are set on MainDocument. Both lists start empty, so
    ''' compare rows must be added before any comparison method gives a match.
    ''' </summary>
    Public Shared Function NewDocumentWithCompareMaterial(ByVal invID As Integer, ByVal invCode As String, ByVal invName As String, ByVal hasDoc As Boolean, ByVal docID As Integer, ByVal docShopID As Integer, ByVal batchID As Integer, ByVal batchShopID As Integer, ByVal compareFromDocType As Integer, ByVal noOfRefDocument As Integer) As DocumentWithCompareMaterial_Data
        Dim newDocWithCompareMaterial As New DocumentWithCompareMaterial_Data
        newDocWithCompareMaterial.InventoryID = invID
        newDocWithCompareMaterial.InventoryCode = invCode
        newDocWithCompareMaterial.InventoryName = invName
        newDocWithCompareMaterial.HasDocument = hasDoc
        newDocWithCompareMaterial.MainDocument.DocumentID = docID
        newDocWithCompareMaterial.MainDocument.DocumentShopID = docShopID
        newDocWithCompareMaterial.FromBatchID = batchID
        newDocWithCompareMaterial.FromBatchShopID = batchShopID
        newDocWithCompareMaterial.CompareFromDocumentType = compareFromDocType
        newDocWithCompareMaterial.NoOfReferenceDocument = noOfRefDocument
        Return newDocWithCompareMaterial
    End Function

    ''' <summary>
    ''' PREPARE, REQUEST/REORDER and SOTI/CONSOIGN each have their own code. Every other form,
    ''' including one added to the enum later, returns COMPARETYPE_ROTRANSFER.
    ''' </summary>
    Public Shared Function GetCompareAmountFromType(ByVal referFromDocumentForm As Document_Data.DocumentFormType) As Integer
        Select Case referFromDocumentForm
            Case Document_Data.DocumentFormType.PREPARE
                Return COMPARETYPE_PREPARE
            Case Document_Data.DocumentFormType.REQUEST, Document_Data.DocumentFormType.REORDER
                Return COMPARETYPE_REQUEST
            Case Document_Data.DocumentFormType.SOTI, Document_Data.DocumentFormType.CONSOIGN
                Return COMPARETYPE_TRANSFER
            Case Else
                Return COMPARETYPE_ROTRANSFER
        End Select
    End Function

    Public Sub SetInventoryData(ByVal invID As Integer, ByVal invCode As String, ByVal invName As String)
        InventoryID = invID
        InventoryCode = invCode
        InventoryName = invName
    End Sub

    ''' <summary>
    ''' Sets every compare row back to zero and leaves SurplusMaterialList unchanged.
    ''' </summary>
    Friend Sub ClearCompareAmountInList()
        For Each compareMat As MaterialInventoryCompareAmount_Data In CompareWithMaterialList
            compareMat.CompareSmallAmount = 0
            compareMat.CompareDisplayAmount = 0
        Next
    End Sub

    ''' <summary>
    ''' Recomputes one material from scratch. indexInCompareList receives the position of every
    ''' compare row with that material, whatever its unit. indexInSurplusList ends as -1 when the
    ''' surplus list is unchanged, the index of an updated or added row, or -99 when a surplus row
    ''' was removed.
    ''' </summary>
    Friend Sub CompareMaterialFromDocDetail(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal docConn As MySql.Data.MySqlClient.MySqlConnection, ByVal materialID As Integer, ByVal docDetailList As List(Of DocumentDetail_Data), ByRef indexInCompareList() As Integer, ByRef indexInSurplusList As Integer)
        indexInCompareList = New Integer() {}
        indexInSurplusList = -1
        Dim matchCompareMaterial As Boolean = False
        Dim addMaterial As Boolean
        Dim compareMaterial As MaterialInventoryCompareAmount_Data
        Dim amount As Decimal
        Dim rightAmount As Decimal
        Dim addAmount As Decimal
        Dim totalDetailSmallAmount As Decimal = 0
        For i As Integer = 0 To CompareWithMaterialList.Count - 1
            compareMaterial = CompareWithMaterialList(i)
            If materialID = compareMaterial.MainMaterialData.MaterialID Then
                ' The array grows by one slot for each match, so it stays empty when the material
                ' has no compare row.
                ReDim Preserve indexInCompareList(indexInCompareList.Length)
                indexInCompareList(indexInCompareList.Length - 1) = i
                compareMaterial.CompareSmallAmount = 0
                compareMaterial.CompareDisplayAmount = 0
            End If
        Next
        ' First pass. Each detail line's small amount goes into compare rows whose UnitLargeID
        ' equals the line's UnitID, in list order. A row can take at most UnitSmallAmount minus
        ' its CompareSmallAmount.
        If indexInCompareList.Length <> 0 Then
            For Each docDetail As DocumentDetail_Data In docDetailList
                If docDetail.MaterialID = materialID Then
                    rightAmount = docDetail.UnitSmallAmount

                    For i As Integer = 0 To indexInCompareList.Length - 1
                        compareMaterial = CompareWithMaterialList(indexInCompareList(i))
                        If docDetail.UnitID = compareMaterial.MainMaterialData.UnitLargeID Then
                            amount = compareMaterial.MainMaterialData.UnitSmallAmount - compareMaterial.CompareSmallAmount
                            ' Example: two rows with room for 10 and 5 and a detail line of 12
                            ' give 10 and 2 with nothing left. A line of 20 gives 10 and 5, and 5
                            ' is left over.
                            If rightAmount > amount Then
                                addAmount = amount
                                rightAmount = rightAmount - amount
                            Else
                                addAmount = rightAmount
                                rightAmount = 0
                            End If
                            compareMaterial.CompareSmallAmount += addAmount
                            compareMaterial.CompareDisplayAmount = compareMaterial.CompareSmallAmount * compareMaterial.MainMaterialData.UnitRatio

                            If rightAmount = 0 Then
                                Exit For
                            End If
                        End If
                    Next
                    ' The leftover also includes the full amount of any detail line whose unit
                    ' matched none of the rows.
                    totalDetailSmallAmount += rightAmount
                End If
            Next

            ' Second pass. The leftover goes to rows of any unit that still have room. Example: a
            ' row with room for 10 in unit X and a detail line of 4 in unit Y gets nothing in the
            ' first pass but 4 here, so no surplus is left.
            If totalDetailSmallAmount > 0 Then
                For i As Integer = 0 To indexInCompareList.Length - 1
                    compareMaterial = CompareWithMaterialList(indexInCompareList(i))
                    If compareMaterial.CompareSmallAmount = compareMaterial.MainMaterialData.UnitSmallAmount Then
                        Continue For
                    Else
                        amount = compareMaterial.MainMaterialData.UnitSmallAmount - compareMaterial.CompareSmallAmount
                        If totalDetailSmallAmount > amount Then
                            rightAmount = amount
                            totalDetailSmallAmount -= amount
                        Else
                            rightAmount = totalDetailSmallAmount
                            totalDetailSmallAmount = 0
                        End If
                        compareMaterial.CompareSmallAmount += rightAmount
                        compareMaterial.CompareDisplayAmount = compareMaterial.CompareSmallAmount * compareMaterial.MainMaterialData.UnitRatio

                        If totalDetailSmallAmount = 0 Then
                            Exit For
                        End If
                    End If
                Next
            End If
        Else
            ' With no compare row for the material, the whole summed detail amount becomes
            ' surplus.
            For Each docDetail As DocumentDetail_Data In docDetailList
                If docDetail.MaterialID = materialID Then
                    totalDetailSmallAmount += docDetail.UnitSmallAmount
                End If
            Next
        End If

        ' A surplus row is written only when something is left over after both passes.
        If totalDetailSmallAmount = 0 Then
            addMaterial = False
            rightAmount = 0
        Else
            addMaterial = True
            rightAmount = totalDetailSmallAmount
        End If

        If indexInCompareList.Length > 0 Then
            matchCompareMaterial = True
        Else
            matchCompareMaterial = False
        End If

        ' For a material not in the compare list, the surplus row is written even when the total
        ' is 0, so a zero-amount surplus row can appear.
        If matchCompareMaterial = False Then
            addMaterial = True
            rightAmount = totalDetailSmallAmount
        End If

        ' From here addMaterial is reused to mean that an existing surplus row was found.
        If addMaterial = True Then
            addMaterial = False

            For i As Integer = 0 To SurplusMaterialList.Count - 1
                If SurplusMaterialList(i).MaterialID = materialID Then
                    indexInSurplusList = i
                    ' The existing row's amount is replaced, not added to, so the surplus reflects
                    ' only this call's leftover.
                    SurplusMaterialList(i).UnitSmallAmount = rightAmount
                    SurplusMaterialList(i).DisplayAmount = rightAmount * SurplusMaterialList(i).UnitRatio
                    addMaterial = True
                    Exit For
                End If
            Next

            If addMaterial = False Then
                '==Find The Unit,etc.
                Dim displayDocDetail As New DocumentDetail_Data
                ' displayDocDetail holds the first matching detail line, or stays empty when
                ' none matches. Its code, name, VAT type and fallback unit are taken from it.
                For Each detailLine As DocumentDetail_Data In docDetailList
                    If detailLine.MaterialID = materialID Then
                        displayDocDetail = detailLine
                        Exit For
                    End If
                Next

                Dim unitName As String = ""
                Dim unitSmallID As Integer
                Dim unitLargeID As Integer
                Dim unitLargeRatio As Decimal = 0
                ' The unit data comes from the first compare row with this material, whatever its
                ' unit, before any database query is made.
                For i As Integer = 0 To CompareWithMaterialList.Count - 1
                    compareMaterial = CompareWithMaterialList(i)
                    If materialID = compareMaterial.MainMaterialData.MaterialID Then
                        unitLargeRatio = compareMaterial.MainMaterialData.UnitRatio
                        unitSmallID = compareMaterial.MainMaterialData.UnitSmallID
                        unitLargeID = compareMaterial.MainMaterialData.UnitLargeID
                        unitName = compareMaterial.MainMaterialData.UnitName
                        Exit For
                    End If
                Next
                If unitName = "" Then
                    ' The database is queried only when the compare list has no row for the
                    ' material.
                    Dim dtUnit As DataTable = DocumentBatchSQL.GetMaterialDisplayUnit(dbUtil, docConn, materialID, ReturnDocumentTypeForUnitSetting(MainDocument.DocumentForm, MainDocument.DocumentType), True, False, MainDocument.DocumentID)

                    If dtUnit.Rows.Count <> 0 Then
                        ' A zero UnitSmallRatio is set to 1 in the row before dividing, so the
                        ' ratio becomes UnitLargeRatio itself. For example, 12 and 0 give 12,
                        ' while 12 and 3 give 4.
                        If dtUnit.Rows(0)("UnitSmallRatio") = 0 Then
                            dtUnit.Rows(0)("UnitSmallRatio") = 1
                            unitLargeRatio = dtUnit.Rows(0)("UnitLargeRatio") / dtUnit.Rows(0)("UnitSmallRatio")
                            unitSmallID = dtUnit.Rows(0)("UnitSmallID")
                            unitLargeID = dtUnit.Rows(0)("UnitLargeID")
                            unitName = dtUnit.Rows(0)("UnitLargeName")
                        Else
                            unitLargeRatio = dtUnit.Rows(0)("UnitLargeRatio") / dtUnit.Rows(0)("UnitSmallRatio")
                            unitSmallID = dtUnit.Rows(0)("UnitSmallID")
                            unitLargeID = dtUnit.Rows(0)("UnitLargeID")
                            unitName = dtUnit.Rows(0)("UnitLargeName")
                        End If
                    End If
                End If

                If unitName = "" Then
                    ' Last fallback, taken from the detail line. The ratio is Amount /
                    ' UnitSmallAmount, so 2 large units over 24 small units give 1/12. A zero
                    ' small amount gives a ratio of 1.
                    If displayDocDetail.UnitSmallAmount = 0 Then
                        unitLargeRatio = 1
                    Else
                        unitLargeRatio = displayDocDetail.Amount / displayDocDetail.UnitSmallAmount
                    End If
                    unitSmallID = displayDocDetail.UnitSmallID
                    unitLargeID = displayDocDetail.UnitID
                    unitName = displayDocDetail.UnitName
                End If

                ' The display amount is the small amount times the ratio. The code, name and VAT
                ' type come from the first matching detail line.
                SurplusMaterialList.Add(MaterialAmountPerInventory_Data.NewMaterialAmountPerInventory(InventoryID, InventoryCode, InventoryName, materialID, displayDocDetail.MaterialCode, displayDocDetail.MaterialName, rightAmount * unitLargeRatio, rightAmount, unitSmallID, unitLargeID, unitName, unitLargeRatio, displayDocDetail.MaterialVATType))
                indexInSurplusList = SurplusMaterialList.Count - 1
            End If
        Else
            ' Nothing is left over and the material has compare rows, so only the first surplus
            ' row for the material is removed and -99 is reported.
            For i As Integer = 0 To SurplusMaterialList.Count - 1
                If i >= SurplusMaterialList.Count Then
                    Exit For
                End If
                If SurplusMaterialList(i).MaterialID = materialID Then
                    indexInSurplusList = -99
                    SurplusMaterialList.RemoveAt(i)
                    i -= 1
                    Exit For
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Single-line variant. It uses only the first compare row with the same material and the same
    ''' large unit, and it gives indexInCompareList as one index or -1. It does not reset other rows
    ''' and has no second pass over other units.
    ''' </summary>
    Friend Sub CompareMaterialFromDocDetail1(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal docConn As MySql.Data.MySqlClient.MySqlConnection, ByVal docDetailData As DocumentDetail_Data, ByRef indexInCompareList As Integer, ByRef indexInSurplusList As Integer)
        indexInCompareList = -1
        indexInSurplusList = -1
        Dim matchCompareMaterial As Boolean = False
        Dim addMaterial As Boolean
        Dim compareMaterial As MaterialInventoryCompareAmount_Data
        Dim amount As Decimal
        Dim rightAmount As Decimal
        For i As Integer = 0 To CompareWithMaterialList.Count - 1
            compareMaterial = CompareWithMaterialList(i)
            If docDetailData.MaterialID = compareMaterial.MainMaterialData.MaterialID And docDetailData.UnitID = compareMaterial.MainMaterialData.UnitLargeID Then
                matchCompareMaterial = True
                addMaterial = False
                indexInCompareList = i
                ' CompareSmallAmount is overwritten with the smaller of the row's UnitSmallAmount
                ' and the line's amount. Example: room for 10 and a line of 14 give 10 with 4
                ' surplus, and a line of 6 gives 6 with no surplus.
                If compareMaterial.MainMaterialData.UnitSmallAmount >= docDetailData.UnitSmallAmount Then
                    amount = docDetailData.UnitSmallAmount
                    rightAmount = 0
                    addMaterial = False
                Else
                    amount = compareMaterial.MainMaterialData.UnitSmallAmount
                    rightAmount = docDetailData.UnitSmallAmount - amount
                    addMaterial = True
                End If
                compareMaterial.CompareSmallAmount = amount
                compareMaterial.CompareDisplayAmount = amount * compareMaterial.MainMaterialData.UnitRatio
                Exit For
            End If
        Next

        ' When no row has both this material and this unit, the whole line amount becomes surplus.
        If matchCompareMaterial = False Then
            addMaterial = True
            rightAmount = docDetailData.UnitSmallAmount
        End If

        If addMaterial = True Then
            addMaterial = False

            For i As Integer = 0 To SurplusMaterialList.Count - 1
                If SurplusMaterialList(i).MaterialID = docDetailData.MaterialID Then
                    indexInSurplusList = i
                    ' The existing surplus row's amount is replaced with this line's leftover.
                    SurplusMaterialList(i).UnitSmallAmount = rightAmount
                    SurplusMaterialList(i).DisplayAmount = rightAmount * SurplusMaterialList(i).UnitRatio
                    addMaterial = True
                    Exit For
                End If
            Next

            If addMaterial = False Then
                '==Find The Unit,etc.
                Dim unitName As String = ""
                Dim unitSmallID As Integer
                Dim unitLargeID As Integer
                Dim unitLargeRatio As Decimal = 0
                ' Same lookup order as CompareMaterialFromDocDetail: a compare row with the same
                ' material and any unit first, then the database, then the detail line itself.
                For i As Integer = 0 To CompareWithMaterialList.Count - 1
                    compareMaterial = CompareWithMaterialList(i)
                    If docDetailData.MaterialID = compareMaterial.MainMaterialData.MaterialID Then
                        unitLargeRatio = compareMaterial.MainMaterialData.UnitRatio
                        unitSmallID = compareMaterial.MainMaterialData.UnitSmallID
                        unitLargeID = compareMaterial.MainMaterialData.UnitLargeID
                        unitName = compareMaterial.MainMaterialData.UnitName
                        Exit For
                    End If
                Next
                If unitName = "" Then
                    Dim dtUnit As DataTable = DocumentBatchSQL.GetMaterialDisplayUnit(dbUtil, docConn, docDetailData.MaterialID, ReturnDocumentTypeForUnitSetting(MainDocument.DocumentForm, MainDocument.DocumentType), True, False, MainDocument.DocumentID)

                    If dtUnit.Rows.Count <> 0 Then
                        ' A zero small ratio is set to 1 first so the division cannot fail.
                        If dtUnit.Rows(0)("UnitSmallRatio") = 0 Then
                            dtUnit.Rows(0)("UnitSmallRatio") = 1
                            unitLargeRatio = dtUnit.Rows(0)("UnitLargeRatio") / dtUnit.Rows(0)("UnitSmallRatio")
                            unitSmallID = dtUnit.Rows(0)("UnitSmallID")
                            unitLargeID = dtUnit.Rows(0)("UnitLargeID")
                            unitName = dtUnit.Rows(0)("UnitLargeName")
                        Else
                            unitLargeRatio = dtUnit.Rows(0)("UnitLargeRatio") / dtUnit.Rows(0)("UnitSmallRatio")
                            unitSmallID = dtUnit.Rows(0)("UnitSmallID")
                            unitLargeID = dtUnit.Rows(0)("UnitLargeID")
                            unitName = dtUnit.Rows(0)("UnitLargeName")
                        End If
                    End If
                End If

                If unitName = "" Then
                    ' Fallback ratio is Amount / UnitSmallAmount, or 1 when the small amount is
                    ' zero.
                    If docDetailData.UnitSmallAmount = 0 Then
                        unitLargeRatio = 1
                    Else
                        unitLargeRatio = docDetailData.Amount / docDetailData.UnitSmallAmount
                    End If
                    unitSmallID = docDetailData.UnitSmallID
                    unitLargeID = docDetailData.UnitID
                    unitName = docDetailData.UnitName
                End If

                SurplusMaterialList.Add(MaterialAmountPerInventory_Data.NewMaterialAmountPerInventory(InventoryID, InventoryCode, InventoryName, docDetailData.MaterialID, docDetailData.MaterialCode, docDetailData.MaterialName, rightAmount * unitLargeRatio, rightAmount, unitSmallID, unitLargeID, unitName, unitLargeRatio, docDetailData.MaterialVATType))
                indexInSurplusList = SurplusMaterialList.Count - 1
            End If
        Else
            ' The line fit fully into its compare row, so the first surplus row for the material
            ' is removed and -99 is reported.
            For i As Integer = 0 To SurplusMaterialList.Count - 1
                If i >= SurplusMaterialList.Count Then
                    Exit For
                End If
                If SurplusMaterialList(i).MaterialID = docDetailData.MaterialID Then
                    indexInSurplusList = -99
                    SurplusMaterialList.RemoveAt(i)
                    i -= 1
                    Exit For
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Clears one material. Every compare row for it is zeroed, and the first surplus row for it is
    ''' removed. The indexes are reported in the same form as CompareMaterialFromDocDetail.
    ''' </summary>
    Friend Sub ResetCompareAmountInCompareList(ByVal materialID As Integer, ByRef indexInCompareList() As Integer, ByRef indexInSurplusList As Integer)
        indexInCompareList = New Integer() {}
        indexInSurplusList = -1
        Dim compareMaterial As MaterialInventoryCompareAmount_Data

        For i As Integer = 0 To CompareWithMaterialList.Count - 1
            compareMaterial = CompareWithMaterialList(i)
            If materialID = compareMaterial.MainMaterialData.MaterialID Then
                ReDim Preserve indexInCompareList(indexInCompareList.Length)
                indexInCompareList(indexInCompareList.Length - 1) = i
                compareMaterial.CompareSmallAmount = 0
                compareMaterial.CompareDisplayAmount = 0
            End If
        Next

        For i As Integer = 0 To SurplusMaterialList.Count - 1
            If i >= SurplusMaterialList.Count Then
                Exit For
            End If
            If materialID = SurplusMaterialList(i).MaterialID Then
                indexInSurplusList = -99
                SurplusMaterialList.RemoveAt(i)
                i -= 1
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Prefers a row matching both material and large unit, then any row with that material. On a
    ''' miss it returns a new object with MaterialID -1 instead of Nothing, so callers should check
    ''' the ID.
    ''' </summary>
    Public Function GetMaterialDataFromCompareList(ByVal materialID As Integer, ByVal unitID As Integer) As MaterialInventoryCompareAmount_Data
        Dim returnMaterialInventory As MaterialInventoryCompareAmount_Data

        For Each CompareMaterialInventory As MaterialInventoryCompareAmount_Data In CompareWithMaterialList
            If CompareMaterialInventory.MainMaterialData.MaterialID = materialID And CompareMaterialInventory.MainMaterialData.UnitLargeID = unitID Then
                Return CompareMaterialInventory
            End If
        Next

        For Each CompareMaterialInventory As MaterialInventoryCompareAmount_Data In CompareWithMaterialList
            If CompareMaterialInventory.MainMaterialData.MaterialID = materialID Then
                Return CompareMaterialInventory
            End If
        Next

        returnMaterialInventory = New MaterialInventoryCompareAmount_Data
        returnMaterialInventory.MainMaterialData.MaterialID = -1

        Return returnMaterialInventory
    End Function

    ''' <summary>
    ''' Returns the first surplus row for the material. On a miss it returns a new object with
    ''' MaterialID -1 instead of Nothing.
    ''' </summary>
    Public Function GetMaterialDataFromSurplusList(ByVal materialID As Integer) As MaterialAmountPerInventory_Data
        Dim returnMaterialInventory As MaterialAmountPerInventory_Data

        For Each materialInventory As MaterialAmountPerInventory_Data In SurplusMaterialList
            If materialInventory.MaterialID = materialID Then
                Return materialInventory
            End If
        Next

        returnMaterialInventory = New MaterialAmountPerInventory_Data
        returnMaterialInventory.MaterialID = -1

        Return returnMaterialInventory
    End Function
End Class

''' <summary>
''' Holds a transfer batch, the batches it refers to, one DocumentWithCompareMaterial_Data per
''' referred document, and the materials in the prepare list.
''' </summary>
<Serializable()> _
Public Class TransferDocumentFromBatch_Data
    Public TransferBatch As New DocumentBatch_Data
    Public SelectReferFromBatch As New List(Of DocumentBatch_Data)
    Public TransferFromReferDocumentList As New List(Of DocumentWithCompareMaterial_Data)
    Public MaterialInPrepareList As New List(Of MaterialDisplayDetail_Data)

    ''' <summary>
    ''' A comma-separated list of prepare document type IDs built by SetBatchTypeAndProperty, for
    ''' example "55, 56".
    ''' </summary>
    Public ReferFromBatchType As String
    Public InventoryListInBatch As New List(Of ListInventory_Data)

    Public Sub New()

    End Sub

    ''' <summary>
    ''' The transfer-group query reads TransferBatch.BatchType and BatchForm, so it runs after
    ''' TransferBatch's own SetBatchTypeAndProperty.
    ''' </summary>
    Public Sub SetBatchTypeAndProperty(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal docConn As MySql.Data.MySqlClient.MySqlConnection, ByVal programPropertyList As List(Of pRoMiSeProgramProperty.ProgramPropertyFunction.ProgramProperty_Data), ByVal batchTypeID As Integer)
        TransferBatch.SetBatchTypeAndProperty(dbUtil, docConn, programPropertyList, batchTypeID)

        Dim dt As DataTable = InventorySQL.GetDocumentTypeTransferGroupProperty(dbUtil, docConn, TransferBatch.BatchType, TransferBatch.BatchForm)
        If dt.Rows.Count <> 0 Then
            ReferFromBatchType = ""
            For i As Integer = 0 To dt.Rows.Count - 1
                ReferFromBatchType &= dt.Rows(i)("PrepareDocumentTypeID") & ", "
            Next
            ' Cuts the trailing ", " added after the last ID.
            ReferFromBatchType = Mid(ReferFromBatchType, 1, Len(ReferFromBatchType) - 2)
        Else
            ' With no property rows the list is the single ID 55, turned into a string when it is
            ' assigned.
            ReferFromBatchType = 55
        End If
    End Sub
End Class

''' <summary>
''' Holds a request batch together with the matrix batch of its prepare documents.
''' </summary>
<Serializable()> _
Public Class RequestAndPrepareBatch_Data
    Public RequestBatchData As New DocumentBatch_Data
    Public PrepareMatrixBatchData As New DocumentBatchMatrixForm_Data

    Public Sub New()

    End Sub

    ''' <summary>
    ''' The request batch type is set first because the property query reads
    ''' RequestBatchData.BatchType and BatchForm.
    ''' </summary>
    Public Sub SetBatchTypeAndProperty(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal docConn As MySql.Data.MySqlClient.MySqlConnection, ByVal programPropertyList As List(Of pRoMiSeProgramProperty.ProgramPropertyFunction.ProgramProperty_Data), ByVal requestBatchTypeID As Integer)
        RequestBatchData.SetBatchTypeAndProperty(dbUtil, docConn, programPropertyList, requestBatchTypeID)

        Dim dt As DataTable = InventorySQL.GetDocumentTypeTransferGroupProperty(dbUtil, docConn, RequestBatchData.BatchType, RequestBatchData.BatchForm)
        Dim prepareDocTypeID As Integer
        If dt.Rows.Count <> 0 Then
            ' Only the first row's PrepareDocumentTypeID is used, and 55 is used when there are no
            ' rows.
            prepareDocTypeID = dt.Rows(0)("PrepareDocumentTypeID")
        Else
            prepareDocTypeID = 55
        End If
        ' The prepare batch gets its type from the request batch's transfer-group property, so it
        ' depends on the request batch type set above.
        PrepareMatrixBatchData.BatchData.SetBatchTypeAndProperty(dbUtil, docConn, programPropertyList, prepareDocTypeID)
    End Sub
End Class
#End Region
