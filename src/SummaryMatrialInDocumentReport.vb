''' <summary>
''' Turns selected document batches into material summary lists for reports. One routine expands
''' request batches into the prepare batches that reference them. It looks up the prepare document
''' type from each request batch's type and appends the found IDs to arrays supplied by the caller.
''' The other two routines run the same summary query over a set of batch and shop IDs, which yields
''' material rows tagged with an InventoryID plus a table of inventories. They shape these either as
''' a flat list grouped by inventory, or as a matrix with one entry per material and large unit that
''' holds an amount cell for every inventory; both report failure through their Boolean result and
''' resultText rather than by throwing.
''' </summary>
Friend Module SummaryMatrialInDocumentReport

    ''' <summary>
    ''' Walks requestBatchID and requestBatchShopID as pairs by index, so the shop array must be at
    ''' least as long as the ID array. The two prepare arrays are grown, not reset, so results are
    ''' appended after whatever the caller passed in. They must not be Nothing, because their Length
    ''' is read first. prepareBatchTypeID ends up holding the prepare type from the last lookup.
    ''' Exceptions from the queries are not caught; when the function returns, the result is True.
    ''' </summary>
    Friend Function RetreiveAllPrepareBatchFromRequestBatch(ByVal clsVariable As ClassGlobalVariable, ByVal requestBatchID() As Integer, ByVal requestBatchShopID() As Integer, ByRef prepareBatchID() As Integer, _
    ByRef prepareBatchShopID() As Integer, ByRef prepareBatchTypeID As Integer) As Boolean

        Dim dt As DataTable
        Dim dt_batch As DataTable
        Dim k As Integer
        ' Caches the batch type of the last request batch whose type was looked up; -1 forces a
        ' lookup on the first pass.
        Dim batchTypeID As Integer = -1
        Dim l As Integer

        'Retreive all prepare batch 8-)
        For k = 0 To requestBatchID.Length - 1

            'Find batch type id from request batch id to find prepare form
            dt_batch = DocumentBatchSQL.GetDocumentBatch(clsVariable.DocDBUtil, clsVariable.DocConn _
                                                         , requestBatchID(k), requestBatchShopID(k), clsVariable.DocLangID)

            ' Only the previous batch's type is remembered, so the type lookup reruns whenever the
            ' type changes. Request types 3, 3, 7 cause two lookups, while 3, 7, 3 cause three.
            ' Rows(0) assumes the request batch was found.
            If batchTypeID <> dt_batch.Rows(0).Item("BatchTypeID") Then

                dt = InventorySQL.GetDocumentTypeTransferGroupProperty(clsVariable.DocDBUtil, clsVariable.DocConn _
                                                             , dt_batch.Rows(0).Item("BatchTypeID"), Document_Data.DocumentFormType.Form_Request)

                If dt.Rows.Count <> 0 Then
                    prepareBatchTypeID = dt.Rows(0).Item("PrepareDocumentTypeID")
                Else
                    ' When no transfer-group row exists for this request type, prepare type 55 is
                    ' used instead.
                    prepareBatchTypeID = 55
                End If
                batchTypeID = dt_batch.Rows(0).Item("BatchTypeID")
            End If

            ' The arguments read the request batch row before dt_batch is replaced by the batches
            ' that reference it with the chosen prepare type. If none are found, nothing is
            ' appended for this request.
            dt_batch = DocumentBatchSQL.GetDocumentBatchFromReference(clsVariable.DocDBUtil, clsVariable.DocConn, dt_batch.Rows(0).Item("DocumentBatchID") _
                                                        , dt_batch.Rows(0).Item("ShopID"), prepareBatchTypeID, clsVariable.DocLangID)

            'Find all prepare batch and store in list
            For l = 0 To dt_batch.Rows.Count - 1

                ' ReDim Preserve with the old Length as the new upper bound grows each array by
                ' exactly one slot and keeps the existing values. For example, Length 2 becomes 3
                ' and the new item is written at index 2.
                ReDim Preserve prepareBatchID(prepareBatchID.Length)
                ReDim Preserve prepareBatchShopID(prepareBatchShopID.Length)
                prepareBatchID(prepareBatchID.Length - 1) = dt_batch.Rows(l).Item("DocumentBatchID")
                prepareBatchShopID(prepareBatchShopID.Length - 1) = dt_batch.Rows(l).Item("ShopID")
            Next l
        Next k

        Return True
    End Function

    ''' <summary>
    ''' Both output parameters are reassigned. summaryReportList starts as a new empty list, so on
    ''' failure it holds only the entries added before the exception.
    ''' </summary>
    Friend Function CreateSummaryMaterialFromSelectBatchReportOrderByShop(ByVal clsVariable As ClassGlobalVariable, ByVal docBatchID() As Integer, ByVal docBatchShopID() As Integer _
    , ByVal batchType As Integer, ByVal docForm As Document_Data.DocumentFormType, ByRef summaryReportList As List(Of SummaryMaterialInDocumentByShop_Data) _
    , ByRef resultText As String) As Boolean
        Try
            summaryReportList = New List(Of SummaryMaterialInDocumentByShop_Data)
            Dim displaySummaryMaterialOrderByShop As SummaryMaterialInDocumentByShop_Data

            Dim dtDisplaySummary As New DataTable
            ' The returned table holds the material rows, each carrying an InventoryID.
            ' dtDisplaySummary, handed in empty, is read afterwards as the list of inventories
            ' that orders the output.
            Dim shopListByMaterial As DataTable = InventorySQL.SummaryMaterialReportForSelectBatch(clsVariable.DocDBUtil, clsVariable.DocConn _
                                                                         , docBatchID, docBatchShopID, batchType, docForm, clsVariable.DocCurrentStaffData.iStaffID, dtDisplaySummary)
            Dim tmpMaterialUnitRatio As Decimal
            Dim i As Integer
            Dim j As Integer

            ' Inventories drive the outer loop, so the result is grouped by inventory in
            ' dtDisplaySummary order and keeps the material rows' order within one inventory.
            ' Every material row is scanned once per inventory, so the work grows as inventories
            ' times rows. Rows whose InventoryID matches no inventory are dropped.
            For i = 0 To dtDisplaySummary.Rows.Count - 1
                For j = 0 To shopListByMaterial.Rows.Count - 1

                    If dtDisplaySummary.Rows(i).Item("InventoryID") = shopListByMaterial.Rows(j).Item("InventoryID") Then

                        ' Each matching row becomes its own entry; nothing is summed across rows
                        ' here.
                        displaySummaryMaterialOrderByShop = New SummaryMaterialInDocumentByShop_Data
                        displaySummaryMaterialOrderByShop.MaterialDisplayData.InventoryID = dtDisplaySummary.Rows(i).Item("InventoryID")
                        displaySummaryMaterialOrderByShop.MaterialDisplayData.InventoryCode = dtDisplaySummary.Rows(i).Item("InventoryCode")
                        displaySummaryMaterialOrderByShop.MaterialDisplayData.InventoryName = dtDisplaySummary.Rows(i).Item("InventoryName")

                        displaySummaryMaterialOrderByShop.MaterialGroupID = shopListByMaterial.Rows(j).Item("MaterialGroupID")
                        displaySummaryMaterialOrderByShop.MaterialGroupCode = shopListByMaterial.Rows(j).Item("MaterialGroupCode")
                        displaySummaryMaterialOrderByShop.MaterialGroupName = shopListByMaterial.Rows(j).Item("MaterialGroupName")
                        displaySummaryMaterialOrderByShop.MaterialDeptID = shopListByMaterial.Rows(j).Item("MaterialDeptID")
                        displaySummaryMaterialOrderByShop.MaterialDeptCode = shopListByMaterial.Rows(j).Item("MaterialDeptCode")
                        displaySummaryMaterialOrderByShop.MaterialDeptName = shopListByMaterial.Rows(j).Item("MaterialDeptName")

                        displaySummaryMaterialOrderByShop.MaterialDisplayData.MaterialID = shopListByMaterial.Rows(j).Item("MaterialID")
                        displaySummaryMaterialOrderByShop.MaterialDisplayData.MaterialCode = shopListByMaterial.Rows(j).Item("MaterialCode")
                        displaySummaryMaterialOrderByShop.MaterialDisplayData.MaterialName = shopListByMaterial.Rows(j).Item("MaterialName")
                        displaySummaryMaterialOrderByShop.MaterialDisplayData.DisplayAmount = shopListByMaterial.Rows(j).Item("MaterialAmount")
                        displaySummaryMaterialOrderByShop.MaterialDisplayData.UnitSmallAmount = shopListByMaterial.Rows(j).Item("MaterialSmallAmount")

                        displaySummaryMaterialOrderByShop.MaterialDisplayData.UnitLargeID = shopListByMaterial.Rows(j).Item("MaterialUnitLargeID")
                        displaySummaryMaterialOrderByShop.MaterialDisplayData.UnitSmallID = shopListByMaterial.Rows(j).Item("MaterialUnitSmallID")
                        displaySummaryMaterialOrderByShop.MaterialDisplayData.UnitName = shopListByMaterial.Rows(j).Item("MaterialUnitName")

                        ' A zero small ratio falls back to 1 so no division by zero happens;
                        ' otherwise the ratio is large over small. For example, UnitLargeRatio 12
                        ' with UnitSmallRatio 1 gives 12, and 6 with 2 gives 3.
                        If shopListByMaterial.Rows(j).Item("UnitSmallRatio") = 0 Then
                            tmpMaterialUnitRatio = 1
                        Else
                            tmpMaterialUnitRatio = shopListByMaterial.Rows(j).Item("UnitLargeRatio") / shopListByMaterial.Rows(j).Item("UnitSmallRatio")
                        End If
                        displaySummaryMaterialOrderByShop.MaterialDisplayData.UnitRatio = tmpMaterialUnitRatio


                        summaryReportList.Add(displaySummaryMaterialOrderByShop)
                    End If
                Next
            Next

        Catch ex As Exception
            ' The full exception text, stack trace included, is returned and nothing is rethrown.
            resultText = ex.ToString
            Return False
        End Try

        ' An empty resultText marks success.
        resultText = ""
        Return True
    End Function

    ''' <summary>
    ''' Produces two parallel outputs. inventoryList gives the matrix columns, and each
    ''' summaryReportList entry is a row for one material in one large unit, with its cell list in
    ''' inventoryList order. Both lists are recreated on entry, so after a failure they hold only
    ''' what was built before the exception.
    ''' </summary>
    Friend Function CreateSummaryMaterialFromSelectBatchReportMatrixForm(ByVal clsVariable As ClassGlobalVariable, ByVal docBatchID() As Integer, ByVal docBatchShopID() As Integer _
    , ByVal batchType As Integer, ByVal docForm As Document_Data.DocumentFormType, ByRef inventoryList As List(Of ListInventory_Data) _
                                                                  , ByRef summaryReportList As List(Of SummaryMaterialInDocumentMatrixForm_Data) _
                                                                  , ByRef resultText As String) As Boolean
        Try
            summaryReportList = New List(Of SummaryMaterialInDocumentMatrixForm_Data)
            inventoryList = New List(Of ListInventory_Data)
            Dim DisplayTotalMaterialData As SummaryMaterialInDocumentMatrixForm_Data

            Dim dtDisplaySummary As New DataTable
            Dim dtMaterialList As DataTable = InventorySQL.SummaryMaterialReportForSelectBatch(clsVariable.DocDBUtil, clsVariable.DocConn _
                                                                         , docBatchID, docBatchShopID, batchType, docForm, clsVariable.DocCurrentStaffData.iStaffID, dtDisplaySummary)
            Dim tmpMaterialUnitRatio As Decimal
            Dim i As Integer
            Dim j As Integer
            Dim FindRow As System.Data.DataRow()
            Dim temp_amount As Decimal
            Dim temp_smallamount As Decimal

            ' The column order for every row is fixed here from dtDisplaySummary. CInt and CStr
            ' throw on a DBNull value, which ends in the failure path.
            For i = 0 To dtDisplaySummary.Rows.Count - 1
                inventoryList.Add(ListInventory_Data.NewListInventory(CInt(dtDisplaySummary.Rows(i).Item("InventoryID")) _
                                                                      , CStr(dtDisplaySummary.Rows(i).Item("InventoryCode")) _
                                                                      , CStr(dtDisplaySummary.Rows(i).Item("InventoryName"))))
            Next

            ' Remembers the material and large unit of the row that started the current entry;
            ' starting at -1 makes the first row start an entry.
            Dim CurrentMaterialID As Integer = -1
            Dim CurrentMaterialUnitLargeID As Integer = -1
            For j = 0 To dtMaterialList.Rows.Count - 1
                ' A new entry starts only when the material or large unit differs from the
                ' previous row's, so the query rows must come grouped by both. A material that
                ' reappears after another one gets a second entry. The remaining rows of a group
                ' are skipped here, because their amounts are gathered by the Select below.
                If CurrentMaterialID <> dtMaterialList.Rows(j).Item("MaterialID") Or CurrentMaterialUnitLargeID <> dtMaterialList.Rows(j).Item("MaterialUnitLargeID") Then

                    DisplayTotalMaterialData = New SummaryMaterialInDocumentMatrixForm_Data

                    DisplayTotalMaterialData.MaterialGroupID = dtMaterialList.Rows(j).Item("MaterialGroupID")
                    DisplayTotalMaterialData.MaterialGroupCode = dtMaterialList.Rows(j).Item("MaterialGroupCode")
                    DisplayTotalMaterialData.MaterialGroupName = dtMaterialList.Rows(j).Item("MaterialGroupName")
                    DisplayTotalMaterialData.MaterialDeptID = dtMaterialList.Rows(j).Item("MaterialDeptID")
                    DisplayTotalMaterialData.MaterialDeptCode = dtMaterialList.Rows(j).Item("MaterialDeptCode")
                    DisplayTotalMaterialData.MaterialDeptName = dtMaterialList.Rows(j).Item("MaterialDeptName")

                    DisplayTotalMaterialData.MaterialDisplayData = MaterialInBatchMatrix_Data.NewMaterialBatchInMatrix(dtMaterialList.Rows(j).Item("MaterialID") _
                                                                                                                       , dtMaterialList.Rows(j).Item("MaterialCode") _
                                                                                                                       , dtMaterialList.Rows(j).Item("MaterialName") _
                                                                                                                       , dtMaterialList.Rows(j).Item("MaterialUnitSmallID") _
                                                                                                                       , dtMaterialList.Rows(j).Item("MaterialUnitLargeID") _
                                                                                                                       , dtMaterialList.Rows(j).Item("UnitSmallName") _
                                                                                                                       , dtMaterialList.Rows(j).Item("MaterialUnitName") _
                                                                                                                       , dtMaterialList.Rows(j).Item("UnitSmallRatio") _
                                                                                                                       , dtMaterialList.Rows(j).Item("UnitLargeRatio") _
                                                                                                                       , dtMaterialList.Rows(j).Item("MaterialTaxType"))

                    ' As in the shop-ordered report, a zero small ratio gives 1; otherwise the
                    ' ratio is large over small.
                    If dtMaterialList.Rows(j).Item("UnitSmallRatio") = 0 Then
                        tmpMaterialUnitRatio = 1
                    Else
                        tmpMaterialUnitRatio = dtMaterialList.Rows(j).Item("UnitLargeRatio") / dtMaterialList.Rows(j).Item("UnitSmallRatio")
                    End If

                    'Find amount (large,small) from dataset and store in data (matrix)
                    For Each inventory_Person As ListInventory_Data In inventoryList

                        ' The filter uses the IDs held in the new entry's MaterialData. It
                        ' searches the whole table once per inventory, so the cost grows as groups
                        ' times inventories times rows.
                        FindRow = dtMaterialList.Select("MaterialID = " & DisplayTotalMaterialData.MaterialDisplayData.MaterialData.MaterialID _
                                                        & " AND InventoryID = " & inventory_Person.InventoryID _
                                                        & " AND MaterialUnitLargeID = " & DisplayTotalMaterialData.MaterialDisplayData.MaterialData.UnitLargeID)

                        ' An inventory with no row for this material and unit gets a zero cell and
                        ' leaves the totals unchanged. When several rows match, only the first is
                        ' used.
                        If FindRow.Length = 0 Then
                            temp_smallamount = 0
                            temp_amount = 0
                        Else
                            temp_smallamount = FindRow(0).Item("MaterialSmallAmount")
                            temp_amount = FindRow(0).Item("MaterialAmount")
                            ' The totals add each inventory's amounts. For example, amounts 5,
                            ' none and 3 across three inventories add 8 to TotalDisplayAmount,
                            ' with cells 5, 0 and 3.
                            DisplayTotalMaterialData.MaterialDisplayData.TotalSmallAmount += temp_smallamount
                            DisplayTotalMaterialData.MaterialDisplayData.TotalDisplayAmount += temp_amount
                        End If

                        DisplayTotalMaterialData.MaterialDisplayData.MaterialInInventoryList.Add(MaterialAmountPerInventory_Data.NewMaterialAmountPerInventory(inventory_Person.InventoryID _
                                                                                                                                , inventory_Person.InventoryCode _
                                                                                                                                , inventory_Person.InventoryName _
                                                                                                                                , DisplayTotalMaterialData.MaterialDisplayData.MaterialData.MaterialID _
                                                                                                                                , DisplayTotalMaterialData.MaterialDisplayData.MaterialData.MaterialCode _
                                                                                                                                , DisplayTotalMaterialData.MaterialDisplayData.MaterialData.MaterialName _
                                                                                                                                , temp_amount _
                                                                                                                                , temp_smallamount _
                                                                                                                                , DisplayTotalMaterialData.MaterialDisplayData.MaterialData.UnitSmallID _
                                                                                                                                , DisplayTotalMaterialData.MaterialDisplayData.MaterialData.UnitLargeID _
                                                                                                                                , DisplayTotalMaterialData.MaterialDisplayData.MaterialData.UnitLargeName _
                                                                                                                                , tmpMaterialUnitRatio _
                                                                                                                                , DisplayTotalMaterialData.MaterialDisplayData.MaterialData.MaterialTaxType))

                    Next
                    ' The group keys are taken from the current row only after its cells are
                    ' built, and the entry is added once all its cells are filled.
                    CurrentMaterialID = dtMaterialList.Rows(j).Item("MaterialID")
                    CurrentMaterialUnitLargeID = dtMaterialList.Rows(j).Item("MaterialUnitLargeID")
                    summaryReportList.Add(DisplayTotalMaterialData)
                End If

            Next

        Catch ex As Exception
            ' As in the shop-ordered report, failure returns the exception text instead of
            ' throwing.
            resultText = ex.ToString
            Return False
        End Try

        resultText = ""
        Return True
    End Function

End Module
