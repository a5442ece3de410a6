' Turns an already sorted material report table into a flat list of display lines for a material
' summary, in two layouts. InsertSummaryMaterialByShopIntoList nests the rows under product,
' material group and material department header lines, with one material line per row.
' InsertSummaryMaterialByShopColumnIntoList drops the product headers and instead gives each
' material and large unit one line, with an amount slot for each inventory row. Both find group
' boundaries by comparing each row's IDs with the previous row's, so equal keys must sit next to
' each other in the input. Both return True with an empty resultText, or False with the exception
' text and whatever lines were already built.
Imports pRoMiSe

Module ViewSummaryMaterialReport
    ''' <summary>
    ''' Builds the nested layout: a product header, then group and department headers, then one
    ''' material line per report row, with a blank line before every product header except the
    ''' first.
    ''' </summary>
    Friend Function InsertSummaryMaterialByShopIntoList(ByVal dtReport As DataTable, _
                                                        ByRef reportList As List(Of MaterialSummaryForMultipleDocument_Data), _
                                                        ByRef resultText As String) As Boolean
        Try
            ' A new list is always created, so any list the caller passed in is replaced, not
            ' appended to.
            reportList = New List(Of MaterialSummaryForMultipleDocument_Data)

            ' The trackers start at 0, which also means no product yet. A first row whose
            ' ProductLevelID is 0 therefore gets no product header, and no blank line is written
            ' before the first product.
            Dim currentProductID As Integer = 0
            Dim currentMaterialGroupID As Integer = 0
            Dim currentMaterialDeptID As Integer = 0

            For index = 0 To dtReport.Rows.Count - 1

                '--------------------DISPLAY PRODUCT HEADER LINE-----------------------------
                If currentProductID <> dtReport.Rows(index)("ProductLevelID") Then
                    ' This skips the separator only for the first product, because
                    ' currentProductID is still 0 until a product header has been written.
                    If currentProductID <> 0 Then
                        '--ADD BLANK LINE
                        reportList.Add(MaterialSummaryForMultipleDocument_Data.NewMaterialSummaryData(0, "", "", _
                                                                                                    0, "", "", _
                                                                                                    0, "", "", _
                                                                                                    0, "", "", _
                                                                                                    0, 0, "", _
                                                                                                    MaterialSummaryForMultipleDocument_Data.DisplayLineType.BlankLine))
                    End If
                    '--ADD PRODUCT NAME LINE
                    reportList.Add(MaterialSummaryForMultipleDocument_Data.NewMaterialSummaryData(dtReport.Rows(index)("ProductLevelID"), dtReport.Rows(index)("InventoryCode"), dtReport.Rows(index)("InventoryName"), _
                                                                                                  0, "", "", _
                                                                                                  0, "", "", _
                                                                                                  0, "", "", _
                                                                                                  0, 0, "", _
                                                                                                  MaterialSummaryForMultipleDocument_Data.DisplayLineType.DisplayInventoryName))
                    currentProductID = dtReport.Rows(index)("ProductLevelID")
                    ' Setting both trackers to -1 forces new group and department headers under
                    ' each new product. For example, if product 1 ends in group 4 and product 2
                    ' starts in group 4, the group header is still repeated.
                    currentMaterialGroupID = -1
                    currentMaterialDeptID = -1
                End If


                '------------------------DISPLAY MATERIAL GROUP HEADER LINE----------------------------------
                If currentMaterialGroupID <> dtReport.Rows(index)("MaterialGroupID") Then
                    reportList.Add(MaterialSummaryForMultipleDocument_Data.NewMaterialSummaryData(dtReport.Rows(index)("ProductLevelID"), dtReport.Rows(index)("InventoryCode"), dtReport.Rows(index)("InventoryName"), _
                                                                                                      dtReport.Rows(index)("MaterialGroupID"), dtReport.Rows(index)("MaterialGroupCode"), dtReport.Rows(index)("MaterialGroupName"), _
                                                                                                      0, "", "", _
                                                                                                      0, "", "", _
                                                                                                      0, 0, "", _
                                                                                                      MaterialSummaryForMultipleDocument_Data.DisplayLineType.DisplayMaterialGroup))
                    currentMaterialGroupID = dtReport.Rows(index)("MaterialGroupID")
                    ' A new group always gets its department header, even if the department ID
                    ' matches the one that ended the previous group.
                    currentMaterialDeptID = -1
                End If

                '------------------------DISPLAY MATERIAL DEPARTMENT HEADER LINE----------------------------------
                If currentMaterialDeptID <> dtReport.Rows(index)("MaterialDeptID") Then
                    reportList.Add(MaterialSummaryForMultipleDocument_Data.NewMaterialSummaryData(dtReport.Rows(index)("ProductLevelID"), dtReport.Rows(index)("InventoryCode"), dtReport.Rows(index)("InventoryName"), _
                                                                                                      dtReport.Rows(index)("MaterialGroupID"), dtReport.Rows(index)("MaterialGroupCode"), dtReport.Rows(index)("MaterialGroupName"), _
                                                                                                      dtReport.Rows(index)("MaterialDeptID"), dtReport.Rows(index)("MaterialDeptCode"), dtReport.Rows(index)("MaterialDeptName"), _
                                                                                                      0, "", "", _
                                                                                                      0, 0, "", _
                                                                                                      MaterialSummaryForMultipleDocument_Data.DisplayLineType.DisplayMaterialDept))
                    ' Rows are assumed to be ordered by product, group and department; if they are
                    ' not, the same header reappears each time its key comes back.
                    currentMaterialDeptID = dtReport.Rows(index)("MaterialDeptID")
                End If

                '------------------------DISPLAY MATERIAL AMOUNT LINE----------------------------------------------
                Dim materialUnitName As String
                ' A null unit name is shown as an empty string rather than making the conversion
                ' throw.
                If Not IsDBNull(dtReport.Rows(index)("MaterialUnitName")) Then
                    materialUnitName = dtReport.Rows(index)("MaterialUnitName")
                Else
                    materialUnitName = ""
                End If

                Dim materialAmount As Decimal
                ' Null amounts become 0, so the line still shows a figure instead of failing the
                ' whole report.
                If Not IsDBNull(dtReport.Rows(index)("MaterialAmount")) Then
                    materialAmount = dtReport.Rows(index)("MaterialAmount")
                Else
                    materialAmount = 0
                End If

                Dim materialUnitSmallAmount As Decimal
                If Not IsDBNull(dtReport.Rows(index)("MaterialSmallAmount")) Then
                    materialUnitSmallAmount = dtReport.Rows(index)("MaterialSmallAmount")
                Else
                    materialUnitSmallAmount = 0
                End If

                ' Each row produces exactly one material line, even when two rows carry the same
                ' material, so duplicates are not merged here.
                reportList.Add(MaterialSummaryForMultipleDocument_Data.NewMaterialSummaryData(dtReport.Rows(index)("ProductLevelID"), dtReport.Rows(index)("InventoryCode"), dtReport.Rows(index)("InventoryName"), _
                                                                                                  dtReport.Rows(index)("MaterialGroupID"), dtReport.Rows(index)("MaterialGroupCode"), dtReport.Rows(index)("MaterialGroupName"), _
                                                                                                  dtReport.Rows(index)("MaterialDeptID"), dtReport.Rows(index)("MaterialDeptCode"), dtReport.Rows(index)("MaterialDeptName"), _
                                                                                                  dtReport.Rows(index)("MaterialID"), dtReport.Rows(index)("MaterialCode"), dtReport.Rows(index)("MaterialName"), _
                                                                                                  materialAmount, materialUnitSmallAmount, materialUnitName, _
                                                                                                  MaterialSummaryForMultipleDocument_Data.DisplayLineType.DisplayMaterialAndAmount))
                '------------------------DISPLAY MATERIAL AMOUNT LINE----------------------------------------------
            Next

        Catch ex As Exception
            ' On any failure the partly filled reportList stays with the caller, and only the
            ' False result marks it as incomplete.
            resultText = ex.ToString
            Return False
        End Try
        ' Reached only when every row was processed without an exception.
        resultText = ""
        Return True
    End Function

    ''' <summary>
    ''' Builds the column layout: group and department headers as before, then one line per material
    ''' and large unit, whose AmountInEachShopList holds one amount slot per dtInventory row.
    ''' </summary>
    Friend Function InsertSummaryMaterialByShopColumnIntoList(ByVal dtReport As DataTable, ByVal dtInventory As DataTable, _
                                                      ByRef reportList As List(Of MaterialSummaryForMultipleDocument_Data), _
                                                      ByRef resultText As String) As Boolean
        Try
            reportList = New List(Of MaterialSummaryForMultipleDocument_Data)

            ' These trackers work like those above, but a line boundary is now a change in either
            ' MaterialID or MaterialUnitLargeID.
            Dim currentMaterialGroupID As Integer = 0
            Dim currentMaterialDeptID As Integer = 0
            Dim currentMaterialID As Integer
            Dim currentMaterialUnitLargeID As Integer
            Dim materialAmount As Decimal
            Dim materialUnitSmallAmount As Decimal

            ' summaryLine always points at the material line most recently created, so that later
            ' rows for the same material can fill its slots.
            Dim summaryLine As New MaterialSummaryForMultipleDocument_Data

            For index = 0 To dtReport.Rows.Count - 1

                '--------------------DISPLAY MATERIAL GROUP-----------------------------
                If currentMaterialGroupID <> dtReport.Rows(index)("MaterialGroupID") Then
                    ' Product fields stay empty (0 and "") because products appear as slots on
                    ' each material line, not as headers.
                    reportList.Add(MaterialSummaryForMultipleDocument_Data.NewMaterialSummaryData(0, "", "", _
                                                                                                    dtReport.Rows(index)("MaterialGroupID"), dtReport.Rows(index)("MaterialGroupCode"), dtReport.Rows(index)("MaterialGroupName"), _
                                                                                                    0, "", "", _
                                                                                                    0, "", "", _
                                                                                                    0, 0, "", _
                                                                                                    MaterialSummaryForMultipleDocument_Data.DisplayLineType.DisplayMaterialGroup))

                    currentMaterialGroupID = dtReport.Rows(index)("MaterialGroupID")
                    ' Resetting to -1 forces the department header to be written again under each
                    ' new group.
                    currentMaterialDeptID = -1
                End If


                '------------------------DISPLAY MATERIAL DEPARTMENT HEADER LINE----------------------------------
                If currentMaterialDeptID <> dtReport.Rows(index)("MaterialDeptID") Then
                    reportList.Add(MaterialSummaryForMultipleDocument_Data.NewMaterialSummaryData(0, "", "", _
                                                                                                      dtReport.Rows(index)("MaterialGroupID"), dtReport.Rows(index)("MaterialGroupCode"), dtReport.Rows(index)("MaterialGroupName"), _
                                                                                                      dtReport.Rows(index)("MaterialDeptID"), dtReport.Rows(index)("MaterialDeptCode"), dtReport.Rows(index)("MaterialDeptName"), _
                                                                                                      0, "", "", _
                                                                                                      0, 0, "", _
                                                                                                      MaterialSummaryForMultipleDocument_Data.DisplayLineType.DisplayMaterialDept))
                    currentMaterialDeptID = dtReport.Rows(index)("MaterialDeptID")
                End If

                '------------------------DISPLAY MATERIAL AMOUNT LINE----------------------------------------------
                If currentMaterialID <> dtReport.Rows(index)("MaterialID") Or currentMaterialUnitLargeID <> dtReport.Rows(index)("MaterialUnitLargeID") Then

                    ' Reached when the material or its large unit differs from the previous row.
                    ' The same material with two large units therefore gets two separate lines.
                    Dim materialUnitName As String
                    If Not IsDBNull(dtReport.Rows(index)("MaterialUnitName")) Then
                        materialUnitName = dtReport.Rows(index)("MaterialUnitName")
                    Else
                        materialUnitName = ""
                    End If

                    ' Amounts start at 0 here; the loop further down fills them in, for this row
                    ' and for the rows that follow it.
                    summaryLine = MaterialSummaryForMultipleDocument_Data.NewMaterialSummaryData(0, "", "", _
                                                                                                      dtReport.Rows(index)("MaterialGroupID"), dtReport.Rows(index)("MaterialGroupCode"), dtReport.Rows(index)("MaterialGroupName"), _
                                                                                                      dtReport.Rows(index)("MaterialDeptID"), dtReport.Rows(index)("MaterialDeptCode"), dtReport.Rows(index)("MaterialDeptName"), _
                                                                                                      dtReport.Rows(index)("MaterialID"), dtReport.Rows(index)("MaterialCode"), dtReport.Rows(index)("MaterialName"), _
                                                                                                      0, 0, materialUnitName, _
                                                                                                      MaterialSummaryForMultipleDocument_Data.DisplayLineType.DisplayMaterialAndAmount)
                    ' Every material line gets the same slots, in dtInventory order and zeroed, so
                    ' a shop with no data for this material still shows 0.
                    For j = 0 To dtInventory.Rows.Count - 1
                        summaryLine.AmountInEachShopList.Add(MaterialSummaryEachShop_Data.NewMaterialSummaryEachShop(dtInventory.Rows(j)("InventoryID"), dtInventory.Rows(j)("InventoryCode"), dtInventory.Rows(j)("InventoryName"), 0, 0))
                    Next
                    'create row column+

                    currentMaterialID = dtReport.Rows(index)("MaterialID")
                    currentMaterialUnitLargeID = dtReport.Rows(index)("MaterialUnitLargeID")

                    ' The line is added as soon as it is created, and the slot loop below keeps
                    ' updating summaryLine for the rows that belong to this material and unit.
                    reportList.Add(summaryLine)
                End If

                ' Runs for every report row, including the one that just created the line, so each
                ' row's amount reaches the current material line.
                For Each line As MaterialSummaryEachShop_Data In summaryLine.AmountInEachShopList
                    ' The row's ProductLevelID is matched against the slot's InventoryID. A row
                    ' that matches no slot is skipped entirely, and its amount is not counted in
                    ' the line totals either.
                    If line.InventoryID = dtReport.Rows(index)("ProductLevelID") Then
                        '------------------------edit row column-----------------------
                        If Not IsDBNull(dtReport.Rows(index)("MaterialAmount")) Then
                            materialAmount = dtReport.Rows(index)("MaterialAmount")
                        Else
                            materialAmount = 0
                        End If

                        If Not IsDBNull(dtReport.Rows(index)("MaterialSmallAmount")) Then
                            materialUnitSmallAmount = dtReport.Rows(index)("MaterialSmallAmount")
                        Else
                            materialUnitSmallAmount = 0
                        End If
                        ' The slot takes the row's value, but the line totals add it. For example,
                        ' with inventory rows 10, 11 and 12, and report rows giving 3 for shop 10
                        ' and 4 for shop 11, the slots read 3, 4 and 0 and TotalAmount is 7. If
                        ' two rows name the same shop, the slot shows only the second one, while
                        ' the total includes both.
                        line.TotalAmount = materialAmount
                        line.TotalUnitSmallAmount = materialUnitSmallAmount
                        summaryLine.TotalAmount += materialAmount
                        summaryLine.TotalUnitSmallAmount += materialUnitSmallAmount
                    End If
                Next
            Next

        Catch ex As Exception
            ' As in the first function, the caller receives the exception text and the lines built
            ' up to the failing row.
            resultText = ex.ToString
            Return False
        End Try
        ' Success clears resultText, so callers can rely on it being empty whenever True is
        ' returned.
        resultText = ""
        Return True
    End Function

End Module
