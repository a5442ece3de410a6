Imports System.Text
Imports MySql.Data.MySqlClient
Imports pRoMiSeUtil
Imports POSInventoryLangModule.POSMaterialMgt.Language
Imports POSMySQL.POSControl
Imports pRoMiSeProgramProperty.ProgramSharedFunction
Imports POSTypeClass.DateConvert
Imports POSTypeClass.MaterialConstant
Imports POSInventoryLangModule.DocumentTypeConstant
Imports POSInventoryLangModule.DocumentTypeLanguageMgt.DocumentTypeLanguage
''' <summary>
''' Builds and runs MySQL statements for inventory material lookups: which materials a shop may pick
''' for a document type, unit conversions, default prices, group, department and material listings,
''' stock-count membership and prefinish PAR settings. Every method is Shared and works on the
''' CDBUtil helper and open MySqlConnection the caller passes in. Reads go through dbUtil.List and
''' return a DataTable or a value taken from one; writes go through dbUtil.sqlExecute, some inside a
''' caller-supplied transaction. Many methods take comma-separated ID lists, such as those from
''' GetGroupOfMaterialIDFromMaterialSelectSetting and ListAllStockMaterialID, and place them
''' directly in IN clauses, so where a method does not test for an empty list the caller must.
''' ListMaterialFromStockMaterialType yields the listMaterialBy value the listing and search methods
''' use to choose between reading all Materials and reading only materials in MonthlyStockMaterial.
''' </summary>
Class MaterialSQL
    ''' <summary>
    ''' Outcome of a material search by name or code. NONE (no search) is also passed as the
    ''' listMaterialBy of ListMaterial, where 0 lists from Materials, not from monthly stock.
    ''' </summary>
    Public Enum NameCodeSearchResult
        NONE = 0
    End Enum
    ''' <summary>
    ''' Gathers the material IDs set as selectable for one inventory and document type, plus every
    ''' non-deleted material with a nonzero AddingFromBranch, into one comma-separated string for IN
    ''' clauses. A material found by both queries appears twice, and no match at all gives "".
    ''' </summary>
    Public Shared Function GetGroupOfMaterialIDFromMaterialSelectSetting(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal invID As Integer, _
                                                                         ByVal docTypeID As Integer) As String
        Dim dtbl As DataTable
        Dim i As Integer
        Dim groupOfMaterialID As String
        ' The settings reach the shop through SettingGroupID and reach Materials so that deleted
        ' materials are left out.
        Dim strList As String = "Select mts.MaterialID From MaterialDocumentTypeSelectSetting mts, MaterialDocumentTypeSelectSettingShop mss, " _
                                & "Materials m Where mts.SettingGroupID = mss.SettingGroupID AND mss.ProductLevelID = " & invID & " AND  mts.DocumentTypeID = " _
                                & docTypeID & " AND mts.MaterialID = m.MaterialID AND m.Deleted = 0 "

        dtbl = dbUtil.List(strList, objCnn)
        groupOfMaterialID = ""
        ' Each ID is followed by ", " so IDs can simply be appended; the trailing separator is
        ' removed before returning.
        For i = 0 To dtbl.Rows.Count - 1
            groupOfMaterialID = groupOfMaterialID & dtbl.Rows(i).Item("MaterialID") & ", "
        Next

        ' The second query has its own Try, so if it throws, the IDs already gathered from the
        ' first query are still returned.
        Try
            strList = "Select MaterialID From Materials Where Deleted = 0 AND AddingFromBranch <> 0 "
            dtbl = dbUtil.List(strList, objCnn)
            For i = 0 To dtbl.Rows.Count - 1
                groupOfMaterialID = groupOfMaterialID & dtbl.Rows(i).Item("MaterialID") & ", "
            Next
        Catch ex As Exception

        End Try

        If groupOfMaterialID = "" Then
            Return ""
        Else
            ' Mid keeps all but the last two characters, so "3, 7, " becomes "3, 7".
            Return Mid(groupOfMaterialID, 1, Len(groupOfMaterialID) - 2)
        End If
    End Function
    ''' <summary>
    ''' Decides whether materials for the given inventories are listed through monthly stock or
    ''' through the department tree, using ProductLevel.ListMaterialSetByMonthlyStock for those
    ''' inventories.
    ''' </summary>
    Public Shared Function ListMaterialFromStockMaterialType(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal docType As Integer, ByVal groupOfInvID As String) As Integer
        Dim dtbl As DataTable
        Dim strMaterialBy As String = "ListMaterialSetByMonthlyStock"
        ' groupOfInvID goes into IN as it is, so it must be a non-empty comma list of inventory
        ' IDs.
        Dim strList As String = "Select ProductLevelID, " & strMaterialBy & " as ListMaterialBy From ProductLevel " _
                                & "Where ProductLevelID IN (" & groupOfInvID & ") Order by ListMaterialBy DESC "
        Try
            dtbl = dbUtil.List(strList, objCnn)
            ' No matching inventory falls back to the department listing, as does any exception in
            ' the block.
            If dtbl.Rows.Count = 0 Then
                Return MATERIAL_LIST_BY_MATERIAL_DEPT
            End If

            ' Rows are sorted by the flag descending, so the last row holds the smallest value and
            ' monthly stock is chosen only when every listed inventory has a nonzero flag.
            ' Example: flags 1 and 0 put 0 last, giving the department listing.
            If dtbl.Rows(dtbl.Rows.Count - 1).Item("ListMaterialBy") <> 0 Then
                Return MATERIAL_LIST_BY_MONTHLY_STOCK
            Else
                Return MATERIAL_LIST_BY_MATERIAL_DEPT
            End If
        Catch ex As Exception
            Return MATERIAL_LIST_BY_MATERIAL_DEPT
        End Try
    End Function
    ''' <summary>
    ''' Probes for MaterialDocumentTypeUnitSetting by selecting from it and discarding the rows; any
    ''' exception gives False, so a failure of the query for another reason also reads as the table
    ''' not existing.
    ''' </summary>
    Public Shared Function IsMaterialUnitSettingTableExist(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection) As Boolean
        Dim strList As String = "Select SettingGroupID From MaterialDocumentTypeUnitSetting "
        Try
            dbUtil.List(strList, objCnn)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Returns the larger units that a material's small unit converts to, ordered by
    ''' UnitSmallRatio, with IsDefault and IsLockPrice taken from the shop's document-type unit
    ''' settings when they apply. NotIncludeUnitLargeID is an optional comma list of large unit IDs
    ''' to leave out.
    ''' </summary>
    Public Shared Function GetMaterialUnitRatio(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal materialID As Integer, ByVal _
                                              unitSmallID As Integer, ByVal currentSelectUnitLargeID As Integer, ByVal NotIncludeUnitLargeID As String, _
                                              ByVal docTypeID As Integer, ByVal invID As Integer, ByVal checkInUnitSettingTable As Boolean) As DataTable
        Dim dtblUnitSetting As DataTable
        Dim dtblUnit As DataTable
        Dim settingGroup As Integer
        Dim i As Integer
        Dim j As Integer
        Dim arrayUnitLargeID As String = ""
        Dim strList As String
        ' With checkInUnitSettingTable True the shop's setting group limits which large units may
        ' be offered for this material and document type; otherwise every live ratio of the small
        ' unit is listed.
        If checkInUnitSettingTable = True Then
            settingGroup = GetMaterialUnitSettingGroup(dbUtil, objCnn, invID)
            ' A group of -1 turns the setting check off. GetMaterialUnitSettingGroup returns 0
            ' when the shop has no setting row, which takes the Else branch and reads settings for
            ' group 0.
            If settingGroup = -1 Then
                checkInUnitSettingTable = False
                dtblUnitSetting = New DataTable
            Else
                dtblUnitSetting = ListSelectUnitInMaterailDocumentTypeUnitSetting(dbUtil, objCnn, settingGroup, _
                                                                                      docTypeID, materialID)
                ' Builds "id, id, " from SelectUnitLargeID; the trailing separator is completed by
                ' currentSelectUnitLargeID further down.
                For i = 0 To dtblUnitSetting.Rows.Count - 1
                    arrayUnitLargeID = arrayUnitLargeID & dtblUnitSetting.Rows(i).Item("SelectUnitLargeID") & ", "
                Next
            End If
        Else
            dtblUnitSetting = New DataTable
        End If

        ' IsDefault and IsLockPrice start as constant 0 columns so the loop at the end can
        ' overwrite them row by row.
        strList = " Select ul.UnitLargeID, ur.UnitSmallID, ul.UnitLargeName, us.UnitSmallName, ur.UnitLargeRatio, " _
                & "ur.UnitSmallRatio,  0 as IsDefault, 0 as IsLockPrice  From UnitLarge ul, " _
                & "UnitRatio ur, UnitSmall us  Where ur.Deleted = 0 AND ur.UnitSmallID = " & unitSmallID _
                & " AND ur.UnitLargeID = ul.UnitLargeID AND  ur.UnitSmallID = us.UnitSmallID "
        If NotIncludeUnitLargeID <> "" Then
            strList = strList & " AND ul.UnitLargeID NOT IN (" & NotIncludeUnitLargeID & ") "
        End If

        ' The currently chosen unit is added to the allowed list, so it stays listed even when the
        ' settings do not name it. Example: settings allow 2 and 5 and the current unit is 9,
        ' giving IN (2, 5, 9).
        If arrayUnitLargeID <> "" Then
            strList = strList & " AND ul.UnitLargeID IN (" _
                    & arrayUnitLargeID & currentSelectUnitLargeID & ") "
        End If

        strList = strList & " Order by ur.UnitSmallRatio "
        dtblUnit = dbUtil.List(strList, objCnn)

        ' Each unit takes the flags of the first setting row with the same SelectUnitLargeID;
        ' units with no matching setting keep 0.
        If dtblUnitSetting.Rows.Count > 0 Then
            For i = 0 To dtblUnit.Rows.Count - 1
                For j = 0 To dtblUnitSetting.Rows.Count - 1
                    If dtblUnit.Rows(i).Item("UnitLargeID") = dtblUnitSetting.Rows(j).Item("SelectUnitLargeID") Then
                        dtblUnit.Rows(i).Item("IsDefault") = dtblUnitSetting.Rows(j).Item("IsDefault")
                        dtblUnit.Rows(i).Item("IsLockPrice") = dtblUnitSetting.Rows(j).Item("IsLockPrice")
                        Exit For
                    End If
                Next
            Next
        End If


        Return dtblUnit
    End Function
    ''' <summary>
    ''' Returns all columns of the non-deleted UnitRatio rows for one small and large unit pair, or
    ''' an empty table when the pair has no live ratio.
    ''' </summary>
    Public Shared Function GetUnitRatioForUnitLarge(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal unitSmallID As Integer, _
                                                    ByVal unitLargeID As Integer) As DataTable
        Dim dtblUnit As DataTable

        Dim strList = " Select *  From UnitRatio ur  Where ur.Deleted = 0 AND ur.UnitSmallID = " & unitSmallID _
                & " AND ur.UnitLargeID = " & unitLargeID

        dtblUnit = dbUtil.List(strList, objCnn)

        Return dtblUnit
    End Function
    ''' <summary>
    ''' Lists every live unit ratio of each listed material with IsDefault and IsLockPrice fixed at
    ''' 0 and no setting lookup, sorted by material and then UnitSmallRatio so each material's units
    ''' are contiguous. groupOfMaterialID must be non-empty.
    ''' </summary>
    Public Shared Function GetAllMaterialUnitRatioForGroupOfMaterial(ByVal dbUtil As CDBUtil, _
                                                                     ByVal objCnn As MySqlConnection, ByVal groupOfMaterialID As String) As DataTable
        Dim strList As String

        strList = " Select m.MaterialID, ul.UnitLargeID, ur.UnitSmallID, ul.UnitLargeName, us.UnitSmallName, " _
                & "ur.UnitLargeRatio, ur.UnitSmallRatio,  0 as IsDefault, " _
                & "0 as IsLockPrice  From Materials m, UnitLarge ul, " _
                & "UnitRatio ur, UnitSmall us  Where ur.Deleted = 0 " _
                & "AND ur.UnitSmallID = m.UnitSmallID And ur.UnitLargeID = ul.UnitLargeID " _
                & "And  ur.UnitSmallID = us.UnitSmallID AND m.MaterialID IN (" & groupOfMaterialID & ") " _
                & " Order by m.MaterialID, ur.UnitSmallRatio "

        Return dbUtil.List(strList, objCnn)
    End Function
    ''' <summary>
    ''' Returns the SettingGroupID linked to an inventory in MaterialDocumentTypeUnitSettingShop,
    ''' from the first row the query returns, or 0 when there is none.
    ''' </summary>
    Public Shared Function GetMaterialUnitSettingGroup(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal invID As Integer) As Integer
        Dim dtblUnitSettingShop As DataTable
        Dim strList As String = " Select *  From MaterialDocumentTypeUnitSettingShop  Where ProductLevelID = " & invID

        dtblUnitSettingShop = dbUtil.List(strList, objCnn)

        If dtblUnitSettingShop.Rows.Count = 0 Then
            Return 0
        End If

        Return dtblUnitSettingShop.Rows(0).Item("SettingGroupID")
    End Function
    ''' <summary>
    ''' Returns the unit setting rows for one setting group, document type and material;
    ''' GetMaterialUnitRatio reads SelectUnitLargeID, IsDefault and IsLockPrice from them.
    ''' </summary>
    Public Shared Function ListSelectUnitInMaterailDocumentTypeUnitSetting(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal settingGroupID As Integer, _
                                                ByVal docTypeID As Integer, ByVal materialID As Integer) As DataTable
        Dim strList As String
        strList = " Select *  From MaterialDocumentTypeUnitSetting  Where SettingGroupID = " & settingGroupID _
                & " AND DocumentTypeID = " & docTypeID & " AND  MaterialID = " & materialID
        Return dbUtil.List(strList, objCnn)
    End Function
    ''' <summary>
    ''' Returns the material's full row joined to one chosen large unit, exposing it as SelectUnitID
    ''' with its ratios; there is no row when the material's small unit has no ratio to unitLargeID.
    ''' The flag adds the small unit name through one more join.
    ''' </summary>
    Public Shared Function GetMaterialDetailAndUnitRatio(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal materialID As Integer, _
                                             ByVal unitLargeID As Integer, ByVal isIncludeUnitSmallName As Boolean) As DataTable
        Dim strList As String
        If isIncludeUnitSmallName = False Then
            strList = "Select m.*, ul.UnitLargeName, ul.UnitLargeID as SelectUnitID, ur.UnitLargeRatio, ur.UnitSmallRatio " _
                        & "From Materials m, UnitRatio ur, UnitLarge ul Where m.MaterialID = " & materialID _
                        & " AND m.UnitSmallID = ur.UnitSmallID AND  ul.UnitLargeID = " & unitLargeID & " AND ur.UnitLargeID = ul.UnitLargeID "
        Else
            strList = "Select m.*, us.UnitSmallName, ul.UnitLargeName, ul.UnitLargeID as SelectUnitID, ur.UnitLargeRatio, ur.UnitSmallRatio " _
                        & "From Materials m, UnitSmall us, UnitRatio ur, UnitLarge ul Where m.MaterialID = " & materialID _
                        & " AND m.UnitSmallID = ur.UnitSmallID AND  ul.UnitLargeID = " & unitLargeID _
                        & " AND ur.UnitLargeID = ul.UnitLargeID AND us.UnitSmallID = m.UnitSmallID "
        End If
        Return dbUtil.List(strList, objCnn)
    End Function
    ''' <summary>
    ''' Works like GetMaterialDetailAndUnitRatio for a list of materials but without a unit filter,
    ''' so each material gives one row per large unit of its small unit, ordered by material and
    ''' then unit ID.
    ''' </summary>
    Public Shared Function GetMaterialDetailAndUnitRatioForGroupOfMaterial(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                                                            ByVal groupOfMaterialID As String, ByVal isIncludeUnitSmallName As Boolean) As DataTable
        Dim strList As String
        If isIncludeUnitSmallName = False Then
            strList = "Select m.*, ul.UnitLargeName, ul.UnitLargeID as SelectUnitID, ur.UnitLargeRatio, ur.UnitSmallRatio " _
                        & "From Materials m, UnitRatio ur, UnitLarge ul Where m.MaterialID IN (" & groupOfMaterialID _
                        & ") AND m.UnitSmallID = ur.UnitSmallID AND  ur.UnitLargeID = ul.UnitLargeID "
        Else
            strList = "Select m.*, us.UnitSmallName, ul.UnitLargeName, ul.UnitLargeID as SelectUnitID, ur.UnitLargeRatio, ur.UnitSmallRatio " _
                        & "From Materials m, UnitSmall us, UnitRatio ur, UnitLarge ul Where m.MaterialID IN (" & groupOfMaterialID _
                        & ") AND m.UnitSmallID = ur.UnitSmallID AND  ur.UnitLargeID = ul.UnitLargeID AND us.UnitSmallID = m.UnitSmallID "
        End If
        strList = strList & " Order By MaterialID, MaterialName, SelectUnitID "
        Return dbUtil.List(strList, objCnn)
    End Function
    ''' <summary>
    ''' The two overloads differ by parameter type: this one lists the ratios of one small unit, and
    ''' the String overload takes a comma list and adds UnitSmallID to each row so rows can be
    ''' grouped. Neither query filters on Deleted.
    ''' </summary>
    Public Shared Function GetAllUnitRatio(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal unitSmallID As Integer) As DataTable
        Dim strList As String
        strList = "Select ur.UnitLargeID, ur.UnitLargeRatio, ur.UnitSmallRatio From UnitRatio ur Where ur.UnitSmallID = " & unitSmallID
        Return dbUtil.List(strList, objCnn)
    End Function
    ''' <summary>
    ''' groupOfUnitSmallID goes into IN as is and must not be empty.
    ''' </summary>
    Public Shared Function GetAllUnitRatio(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal groupOfUnitSmallID As String) As DataTable
        Dim strList As String
        strList = "Select ur.UnitSmallID, ur.UnitLargeID, ur.UnitLargeRatio, ur.UnitSmallRatio From UnitRatio ur Where ur.UnitSmallID IN (" & groupOfUnitSmallID & ") "
        Return dbUtil.List(strList, objCnn)
    End Function
    ''' <summary>
    ''' Returns the material's UnitSmallID, or 0 when no row has that material ID.
    ''' </summary>
    Public Shared Function GetMaterialUnitSmallID(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal materialID As Integer) As Integer
        Dim dtblMaterialUnit As DataTable
        Dim strList As String = "Select UnitSmallID From Materials Where MaterialID = " & materialID
        dtblMaterialUnit = dbUtil.List(strList, objCnn)
        If dtblMaterialUnit.Rows.Count = 0 Then
            Return 0
        End If
        Return dtblMaterialUnit.Rows(0).Item("UnitSmallID")
    End Function
    ''' <summary>
    ''' Picks the cost group, or the transfer price group when useDefaultPriceType is
    ''' PRICE_BY_MATERIAL_TRANSFER_PRICE, that is valid on materialDate for an inventory. A group
    ''' linked to the inventory itself comes first, then one linked to GENERAL_ROOT_INVENTORY_ID;
    ''' with neither the result is 0.
    ''' </summary>
    Public Shared Function GetMaterialCostGroupID(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal materialDate As String, ByVal inventoryID As Integer, ByVal useDefaultPriceType As Integer) As Integer
        Dim dtbl As DataTable
        Dim rowCost() As DataRow
        Dim groupCostTableName As String
        Dim groupOfInvID As String
        Dim strList As String
        If useDefaultPriceType = PRICE_BY_MATERIAL_TRANSFER_PRICE Then
            groupCostTableName = "MaterialTransferPriceGroup mg, MaterialTransferPriceGroupLinkInventory ml "
        Else
            groupCostTableName = "MaterialCostGroup mg, MaterialCostGroupLinkInventory ml "
        End If
        groupOfInvID = GENERAL_ROOT_INVENTORY_ID & ", " & inventoryID
        ' materialDate is placed without quotes, so the caller passes it already in a form the
        ' StartDate and EndDate comparisons accept. Both table pairs use the same aliases and the
        ' MaterialCostGroupID column, so one query text serves both.
        strList = "Select mg.*, ml.InventoryID From " & groupCostTableName & "Where mg.MaterialCostGroupID = ml.MaterialCostGroupID " _
                  & "AND mg.StartDate <= " & materialDate & " AND  mg.EndDate >= " & materialDate _
                  & " AND ml.InventoryID IN (" & groupOfInvID & ") Order By ml.InventoryID, mg.MaterialCostGroupID, mg.StartDate, mg.EndDate "

        dtbl = dbUtil.List(strList, objCnn)

        ' Looks for the inventory's own groups in the rows already read and takes the first
        ' matching row, before falling back to the root inventory.
        rowCost = dtbl.Select("InventoryID = " & inventoryID)
        If rowCost.Length <> 0 Then
            Return rowCost(0).Item("MaterialCostGroupID")
        End If
        rowCost = dtbl.Select("InventoryID = " & GENERAL_ROOT_INVENTORY_ID)
        If rowCost.Length <> 0 Then
            Return rowCost(0).Item("MaterialCostGroupID")
        End If
        Return 0
    End Function
    ''' <summary>
    ''' Returns default prices for the materials according to useDefaultPriceType; materialID is a
    ''' comma list of IDs despite its name. Each price type returns a table of its own shape.
    ''' </summary>
    Public Shared Function GetMaterialDefaultPrice(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal materialID As String, _
                ByVal inventoryID As Integer, ByVal toInventoryID As Integer, ByVal materialDate As String, _
                ByVal docMonth As Integer, ByVal docYear As Integer, ByVal useDefaultPriceType As Integer, ByVal reportID As String) As DataTable
        Dim dtbl As DataTable, dtblAGVPrice As DataTable
        Dim strList As String
        Dim materialGroupCostID As Integer
        Dim groupCostTableName As String
        Dim inventoryCostCentreID As Integer
        Dim objResetCost As CostingClass.pRoMiSeCosting.CostClass
        Dim i As Integer
        Select Case useDefaultPriceType
            Case PRICE_BY_MATERIAL_COST, PRICE_BY_MATERIAL_TRANSFER_PRICE
                materialGroupCostID = GetMaterialCostGroupID(dbUtil, objCnn, materialDate, inventoryID, useDefaultPriceType)
                If useDefaultPriceType = PRICE_BY_MATERIAL_TRANSFER_PRICE Then
                    groupCostTableName = "MaterialTransferPriceTable"
                Else
                    groupCostTableName = "MaterialCostTable"
                End If
                ' DefaultPrice is the stored price per small unit: a MaterialPrice of 120 at
                ' UnitSmallRatio 12 gives 10. When GetMaterialCostGroupID finds no group, rows for
                ' group 0 are read.
                strList = "Select *, (MaterialPrice / UnitSmallRatio) as DefaultPrice From " & groupCostTableName & " Where MaterialID IN (" _
                        & materialID & ") AND MaterialCostGroupID = " & materialGroupCostID & " Order By MaterialID, UnitSmallRatio "
                dtbl = dbUtil.List(strList, objCnn)
                Return dtbl
            Case PRICE_BY_MATERIAL_AGV_MONTHLY
                ' MaterialStdCost is given the table name MaterialAGVPricePerUnit plus reportID,
                ' which the next query reads and this branch drops afterwards, so each reportID
                ' works on its own table.
                objResetCost = New CostingClass.pRoMiSeCosting.CostClass
                objResetCost.MaterialStdCost("MaterialAGVPricePerUnit" & reportID, docMonth, docYear, inventoryID, objCnn)

                ' Joining UnitRatio on a 1:1 ratio supplies the material's base unit as
                ' SelectUnitLargeID, and 0.0000 provides a decimal DefaultPrice column to fill
                ' below. A material whose small unit has no 1:1 ratio does not appear.
                strList = "Select s.*, ur.UnitSmallID, ur.UnitLargeID as SelectUnitLargeID, 0.0000 as DefaultPrice " _
                       & "From MaterialAGVPricePerUnit" & reportID & " s, Materials m, UnitRatio ur " _
                       & "Where s.MaterialID IN (" _
                       & materialID & ") ANd s.MaterialID = m.MaterialID AND m.UnitSmallID = ur.UnitSmallID AND " _
                       & " ur.UnitLargeRatio = 1 AND ur.UnitSmallRatio = 1 "

                dtblAGVPrice = dbUtil.List(strList, objCnn)
                For i = 0 To dtblAGVPrice.Rows.Count - 1
                    ' A zero TotalAmount is set to 1 so the division cannot fail, which makes the
                    ' price equal TotalPrice: TotalPrice 50 with TotalAmount 0 gives 50, and with
                    ' TotalAmount 4 gives 12.5. The returned table keeps the changed TotalAmount.
                    If dtblAGVPrice.Rows(i).Item("TotalAmount") = 0 Then
                        dtblAGVPrice.Rows(i).Item("TotalAmount") = 1
                    End If
                    dtblAGVPrice.Rows(i).Item("DefaultPrice") = dtblAGVPrice.Rows(i).Item("TotalPrice") / dtblAGVPrice.Rows(i).Item("TotalAmount")
                Next

                ' The working table is dropped once its rows are held in memory.
                strList = "Drop Table If Exists MaterialAGVPricePerUnit" & reportID & ";"
                dbUtil.sqlExecute(strList, objCnn)

                Return dtblAGVPrice
            Case PRICE_BY_DEFAULT_TRANSFER_PRICE, PRICE_BY_DEFAULT_TRANSFER_PRICE_BY_CUSTOMER
                ' A type value of 5 reads transfer prices stored with ToInventoryID 0; the other
                ' type uses the destination inventory toInventoryID.
                If useDefaultPriceType = 5 Then
                    inventoryCostCentreID = 0
                Else
                    inventoryCostCentreID = toInventoryID
                End If
                strList = " Select * From MaterialDefaultTransferPrice  Where MaterialID IN (" & materialID & ") AND InventoryID = " & inventoryID _
                          & " AND ToInventoryID = " & inventoryCostCentreID _
                          & "  Order by MaterialID, UnitSmallRatio "
                ' If the transfer price query throws, prices come from MaterialDefaultPrice for
                ' the same materials with no inventory filter.
                Try
                    dtbl = dbUtil.List(strList, objCnn)
                Catch ex As Exception
                    strList = " Select * From MaterialDefaultPrice  Where MaterialID IN (" & materialID & ") " _
                          & " Order by MaterialID, UnitSmallRatio "
                    dtbl = dbUtil.List(strList, objCnn)
                End Try

                Return dtbl
            Case Else
                ' Any other price type reads prices stored for the source inventory, with the same
                ' unfiltered MaterialDefaultPrice fallback when the filtered query throws.
                strList = " Select * From MaterialDefaultPrice  Where MaterialID IN (" & materialID & ") AND InventoryID = " & inventoryID _
                          & "  Order by MaterialID, UnitSmallRatio "
                Try
                    dtbl = dbUtil.List(strList, objCnn)
                Catch ex As Exception
                    strList = " Select * From MaterialDefaultPrice  Where MaterialID IN (" & materialID & ")  Order by MaterialID, UnitSmallRatio "
                    dtbl = dbUtil.List(strList, objCnn)
                End Try

                Return dtbl
        End Select
    End Function
    ''' <summary>
    ''' Returns the last ordered amounts of the materials across the listed inventories for one
    ''' document type; both lists must be non-empty.
    ''' </summary>
    Public Shared Function GetMaterialLastOrderAmount(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal materialID As String, _
                                                       ByVal groupOfInventoryID As String, ByVal docType As Integer) As DataTable
        Dim strList As String
        strList = "Select * From MaterialLastOrderAmount Where InventoryID IN (" & groupOfInventoryID _
                & ") AND DocumentTypeID = " & docType & " AND MaterialID IN (" & materialID & ") " _
                & "Order By MaterialID "
        Return dbUtil.List(strList, objCnn)
    End Function
    ''' <summary>
    ''' Lists the material groups that hold at least one non-deleted material in a non-deleted
    ''' department, optionally limited by group types, material type and a material ID list.
    ''' MATERIAL_LIST_BY_MATERIAL_DEPT reads the whole catalogue; any other value also needs the
    ''' material to be in MonthlyStockMaterial for one of groupOfInvID.
    ''' </summary>
    Public Shared Function ListMaterialGroup(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal listMaterialBy As Integer, _
                                ByVal groupOfInvID As String, ByVal groupOfSelectMaterialID As String, _
                                ByVal groupOfmaterialGroupType As String, ByVal materialType As Integer) As DataTable
        Dim strAdd As String
        Dim strList As String
        strAdd = " "
        If groupOfmaterialGroupType <> "" Then
            strAdd = strAdd & " AND MaterialGroupType IN (" & groupOfmaterialGroupType & ") "
        Else
        End If
        ' A negative materialType means no type filter.
        If materialType >= 0 Then
            strAdd = strAdd & " AND m.MaterialTypeID = " & materialType & " "
        End If

        Select Case listMaterialBy
            Case MATERIAL_LIST_BY_MATERIAL_DEPT
                ' Distinct folds the one-row-per-material join into one row per group.
                strList = " Select Distinct mg.MaterialGroupID, mg.MaterialGroupType, mg.MaterialGroupCode, mg.MaterialGroupName " _
                        & " From MaterialGroup mg, MaterialDept md, Materials m " _
                        & " Where mg.Deleted = 0 AND mg.MaterialGroupID = md.MaterialGroupID AND md.Deleted = 0 AND m.Deleted = 0 AND  " _
                        & " md.MaterialDeptID = m.MaterialDeptID " & strAdd
                If groupOfSelectMaterialID <> "" Then
                    strList = strList & " AND m.MaterialID IN (" & groupOfSelectMaterialID & ") "
                End If
                strList = strList & " Order by mg.MaterialGroupID "
            Case Else
                strList = " Select Distinct mg.MaterialGroupID, mg.MaterialGroupType, mg.MaterialGroupCode, mg.MaterialGroupName " _
                        & " From MaterialGroup mg, MaterialDept md, Materials m, MonthlyStockMaterial msm " _
                        & " Where mg.Deleted = 0 AND mg.MaterialGroupID = md.MaterialGroupID AND  " _
                        & " md.MaterialDeptID = m.MaterialDeptID AND msm.MaterialID = m.MaterialID AND md.Deleted = 0 AND m.Deleted = 0 AND  " _
                        & " msm.ProductLevelID IN (" & groupOfInvID & ") " & strAdd
                If groupOfSelectMaterialID <> "" Then
                    strList = strList & " AND m.MaterialID IN (" & groupOfSelectMaterialID & ") "
                End If
                strList = strList & " Order by mg.MaterialGroupID "
        End Select

        Return dbUtil.List(strList, objCnn)
    End Function
    ''' <summary>
    ''' Lists departments on the same pattern as ListMaterialGroup: groupID -1 means every group, a
    ''' negative materialType means every type, and listMaterialBy decides whether
    ''' MonthlyStockMaterial must hold the material for one of groupOfInvID.
    ''' </summary>
    Public Shared Function ListMaterialDept(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal groupID As Integer, _
                                ByVal listMaterialBy As Integer, _
                                ByVal groupOfInvID As String, ByVal groupOfSelectMaterialID As String, ByVal materialType As Integer) As DataTable
        Dim strAdd As String = " "
        Dim strList As String
        If groupID <> -1 Then
            strAdd = strAdd & " AND MaterialGroupID = " & groupID & " "
        End If
        If materialType >= 0 Then
            strAdd = strAdd & " AND m.MaterialTypeID = " & materialType & " "
        End If

        Select Case listMaterialBy
            Case MATERIAL_LIST_BY_MATERIAL_DEPT
                strList = " Select Distinct md.MaterialDeptID, md.MaterialGroupID, md.MaterialDeptCode, md.MaterialDeptName   " _
                        & "From MaterialDept md, Materials m " _
                        & " Where md.Deleted = 0 " & strAdd & " AND md.MaterialDeptID = m.MaterialDeptID AND m.Deleted = 0 "
                If groupOfSelectMaterialID <> "" Then
                    strList = strList & " AND m.MaterialID IN (" & groupOfSelectMaterialID & ") "
                End If
                strList = strList & " Order by md.MaterialDeptID "
            Case Else
                strList = " Select Distinct md.MaterialDeptID, md.MaterialGroupID, md.MaterialDeptCode, md.MaterialDeptName   " _
                        & "From MaterialDept md, Materials m, MonthlyStockMaterial msm " _
                        & " Where md.Deleted = 0 " & strAdd & " AND m.Deleted = 0 AND   " _
                        & "md.MaterialDeptID = m.MaterialDeptID AND msm.MaterialID = m.MaterialID AND   " _
                        & "msm.ProductLevelID In (" & groupOfInvID & ") "
                If groupOfSelectMaterialID <> "" Then
                    strList = strList & " AND m.MaterialID IN (" & groupOfSelectMaterialID & ") "
                End If
                strList = strList & " Order by md.MaterialDeptID "
        End Select

        Return dbUtil.List(strList, objCnn)
    End Function
    ''' <summary>
    ''' Lists materials for picking, filtered by group or department, material type and an optional
    ''' ID list, ordered by code and then name. invID is compared with =, so it must hold a single
    ''' inventory ID even though it is a String.
    ''' </summary>
    Public Shared Function ListMaterial(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal groupID As Integer, ByVal deptID As Integer, _
                                        ByVal listMaterialBy As Integer, ByVal invID As String, ByVal groupOfSelectMaterialID As String, ByVal materialType As Integer) As DataTable
        Dim strTableAdd As String, strTypeAdd As String, strSearchMaterial As String
        If materialType >= 0 Then
            strTypeAdd = " AND MaterialTypeID = " & materialType & " "
        Else
            strTypeAdd = " "
        End If

        If deptID <> -1 Then
            strTableAdd = " AND MaterialDeptID = " & deptID & " "
        Else
            strTableAdd = " "
        End If
        ' The group filter needs the MaterialDept join and applies only when no department is
        ' given; a given deptID alone decides the filter and groupID is not used. With both at -1
        ' every non-deleted material, or every one in the inventory's monthly stock, is listed.
        If deptID = -1 And groupID <> -1 Then
            Select Case listMaterialBy
                Case MATERIAL_LIST_BY_MATERIAL_DEPT
                    strSearchMaterial = " Select m.MaterialID, m.MaterialCode, m.MaterialName, m.MaterialDeptID, " _
                                        & "m.MaterialTaxType, m.MaterialTypeID, m.UnitSmallID  From Materials m, MaterialDept md  " _
                                        & "Where m.Deleted = 0 AND m.MaterialDeptID = md.MaterialDeptID AND md.MaterialGroupID = " _
                                        & groupID & strTableAdd & strTypeAdd
                    If groupOfSelectMaterialID <> "" Then
                        strSearchMaterial = strSearchMaterial & " AND m.MaterialID IN (" & groupOfSelectMaterialID & ") "
                    End If
                    strSearchMaterial = strSearchMaterial & " Order by MaterialCode, MaterialName "
                Case Else
                    strSearchMaterial = " Select m.MaterialID, m.MaterialCode, m.MaterialName, m.MaterialDeptID, " _
                                        & "m.MaterialTaxType, m.MaterialTypeID, m.UnitSmallID   From Materials m, MonthlyStockMaterial msm, " _
                                        & "MaterialDept md  Where m.Deleted = 0 AND msm.MaterialID = m.MaterialID AND " _
                                        & "m.MaterialDeptID = md.MaterialDeptID AND  md.MaterialGroupID = " _
                                        & groupID & " AND msm.ProductLevelID = " & invID & strTypeAdd & strTableAdd
                    If groupOfSelectMaterialID <> "" Then
                        strSearchMaterial = strSearchMaterial & " AND m.MaterialID IN (" & groupOfSelectMaterialID & ") "
                    End If
                    strSearchMaterial = strSearchMaterial & " Order by MaterialCode, MaterialName "
            End Select
        Else
            Select Case listMaterialBy
                Case MATERIAL_LIST_BY_MATERIAL_DEPT
                    strSearchMaterial = " Select MaterialID, MaterialCode, MaterialName, MaterialDeptID, " _
                                        & "MaterialTaxType, MaterialTypeID, UnitSmallID  From Materials " _
                                        & " Where Deleted = 0 " & strTableAdd & strTypeAdd
                    If groupOfSelectMaterialID <> "" Then
                        strSearchMaterial = strSearchMaterial & " AND MaterialID IN (" & groupOfSelectMaterialID & ") "
                    End If
                    strSearchMaterial = strSearchMaterial & " Order by MaterialCode, MaterialName "
                Case Else
                    strSearchMaterial = " Select m.MaterialID, m.MaterialCode, m.MaterialName, m.MaterialDeptID, " _
                                        & "m.MaterialTaxType, m.MaterialTypeID, m.UnitSmallID   From Materials m, " _
                                        & "MonthlyStockMaterial msm  Where m.Deleted = 0 AND msm.MaterialID = m.MaterialID AND " _
                                        & "msm.ProductLevelID = " & invID & strTypeAdd & strTableAdd
                    If groupOfSelectMaterialID <> "" Then
                        strSearchMaterial = strSearchMaterial & " AND m.MaterialID IN (" & groupOfSelectMaterialID & ") "
                    End If
                    strSearchMaterial = strSearchMaterial & " Order by MaterialCode, MaterialName "
            End Select
        End If

        Return dbUtil.List(strSearchMaterial, objCnn)
    End Function
    ''' <summary>
    ''' Finds materials whose name contains keyWord, with the same optional group type, material
    ''' type and ID filters and the same listMaterialBy split as the listing methods, ordered by
    ''' name and then code.
    ''' </summary>
    Public Shared Function SearchMaterialByName(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal keyWord As String, ByVal listMaterialBy As Integer, _
                                ByVal invID As Integer, ByVal groupOfSelectMaterialID As String, _
                                ByVal groupOfmaterialGroupType As String, ByVal materialType As Integer) As DataTable
        Dim strTable As String, strTypeAdd As String, strAdd As String
        Dim strList As String
        strAdd = " "
        ' Filtering by group type needs the department and group tables, so their join conditions
        ' are added only together with that filter.
        If groupOfmaterialGroupType <> "" Then
            strTable = ", MaterialDept md, MaterialGroup mg "
            strAdd = strAdd & " AND m.MaterialDeptID = md.MaterialDeptID AND md.MaterialGroupID = mg.MaterialGroupID AND " _
                        & " mg.MaterialGroupType IN (" & groupOfmaterialGroupType & ") "
        Else
            strTable = " "
        End If
        If materialType >= 0 Then
            strAdd = strAdd & " AND m.MaterialTypeID = " & materialType & " "
        End If

        Select Case listMaterialBy
            Case MATERIAL_LIST_BY_MATERIAL_DEPT
                ' keyWord & "" turns Nothing into an empty string before escaping, and an empty
                ' keyword gives LIKE '%%', which matches every name.
                strList = " Select m.MaterialID, m.MaterialCode, m.MaterialName, m.MaterialDeptID, " _
                            & "m.MaterialTaxType, m.MaterialTypeID, m.UnitSmallID  From Materials m " _
                            & strTable & " Where m.MaterialName Like '%" & MySqlHelper.EscapeString(keyWord & "") & "%' AND m.Deleted = 0 " & strAdd
                If groupOfSelectMaterialID <> "" Then
                    strList = strList & " AND MaterialID IN (" & groupOfSelectMaterialID & ") "
                End If
                strList = strList & " Order by m.MaterialName, m.MaterialCode "
            Case Else
                strList = " Select m.MaterialID, m.MaterialCode, m.MaterialName, m.MaterialDeptID, " _
                            & "m.MaterialTaxType, m.MaterialTypeID, m.UnitSmallID  From Materials m, MonthlyStockMaterial msm " _
                            & strTable & " Where m.MaterialName Like '%" & MySqlHelper.EscapeString(keyWord & "") & "%' AND m.Deleted = 0 AND  m.MaterialID = msm.MaterialID " _
                            & "AND msm.ProductLevelID = " & invID & strAdd
                If groupOfSelectMaterialID <> "" Then
                    strList = strList & " AND m.MaterialID IN (" & groupOfSelectMaterialID & ") "
                End If
                strList = strList & " Order by m.MaterialName, m.MaterialCode "
        End Select

        Return dbUtil.List(strList, objCnn)
    End Function
    ''' <summary>
    ''' Works like SearchMaterialByName but matches a part of MaterialCode and orders by code first.
    ''' </summary>
    Public Shared Function SearchMaterialByCode(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal keyWord As String, ByVal listMaterialBy As Integer, _
                                ByVal invID As Integer, ByVal groupOfSelectMaterialID As String, _
                                ByVal groupOfmaterialGroupType As String, ByVal materialType As Integer) As DataTable
        Dim strTable As String, strTypeAdd As String, strAdd As String
        Dim strList As String
        strAdd = " "
        If groupOfmaterialGroupType <> "" Then
            strTable = ", MaterialDept md, MaterialGroup mg "
            strAdd = strAdd & " AND m.MaterialDeptID = md.MaterialDeptID AND md.MaterialGroupID = mg.MaterialGroupID AND " _
                        & " mg.MaterialGroupType IN (" & groupOfmaterialGroupType & ") "
        Else
            strTable = " "
        End If
        If materialType >= 0 Then
            strAdd = strAdd & " AND m.MaterialTypeID = " & materialType & " "
        End If

        Select Case listMaterialBy
            Case MATERIAL_LIST_BY_MATERIAL_DEPT
                strList = " Select m.MaterialID, m.MaterialCode, m.MaterialName, m.MaterialDeptID, " _
                            & "m.MaterialTaxType, m.MaterialTypeID, m.UnitSmallID  From Materials m " _
                            & strTable & " Where m.MaterialCode Like '%" & MySqlHelper.EscapeString(keyWord & "") & "%' AND m.Deleted = 0 " & strAdd
                If groupOfSelectMaterialID <> "" Then
                    strList = strList & " AND MaterialID IN (" & groupOfSelectMaterialID & ") "
                End If
                strList = strList & " Order by m.MaterialCode, m.MaterialName "
            Case Else
                strList = " Select m.MaterialID, m.MaterialCode, m.MaterialName, m.MaterialDeptID, " _
                            & "m.MaterialTaxType, m.MaterialTypeID, m.UnitSmallID  From Materials m, MonthlyStockMaterial msm " _
                            & strTable & " Where m.MaterialCode Like '%" & MySqlHelper.EscapeString(keyWord & "") & "%' AND m.Deleted = 0 AND  m.MaterialID = msm.MaterialID " _
                            & "AND msm.ProductLevelID = " & invID & strAdd
                If groupOfSelectMaterialID <> "" Then
                    strList = strList & " AND m.MaterialID IN (" & groupOfSelectMaterialID & ") "
                End If
                strList = strList & " Order by m.MaterialCode, m.MaterialName "
        End Select

        Return dbUtil.List(strList, objCnn)
    End Function
    ''' <summary>
    ''' Finds materials by exact code. With isSearchInUnitRatio the code is looked up in
    ''' UnitRatio.MaterialUnitRatioCode, and each match returns the material row plus the matched
    ''' unit as SelectUnitLargeID with its ratios, so a code tied to a pack size yields that pack's
    ''' unit.
    ''' </summary>
    Public Shared Function GetMaterialDetailFromCode(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal materialCode As String, ByVal listMaterialBy As Integer, _
                                ByVal invID As Integer, ByVal groupOfSelectMaterialID As String, _
                                ByVal groupOfmaterialGroupType As String, ByVal materialType As Integer, ByVal isSearchInUnitRatio As Boolean) As DataTable
        Dim strTable As String, strTypeAdd As String, strAdd As String
        Dim strList As String
        strAdd = " "
        If groupOfmaterialGroupType <> "" Then
            strTable = ", MaterialDept md, MaterialGroup mg "
            strAdd = strAdd & " AND m.MaterialDeptID = md.MaterialDeptID AND md.MaterialGroupID = mg.MaterialGroupID AND " _
                        & " mg.MaterialGroupType IN (" & groupOfmaterialGroupType & ") "
        Else
            strTable = " "
        End If
        If materialType >= 0 Then
            strAdd = strAdd & " AND m.MaterialTypeID = " & materialType & " "
        End If

        Select Case listMaterialBy
            Case MATERIAL_LIST_BY_MATERIAL_DEPT
                If isSearchInUnitRatio = False Then
                    strList = " Select m.*  From Materials m " _
                                & strTable & " Where m.MaterialCode = '" & MySqlHelper.EscapeString(materialCode & "") & "' AND m.Deleted = 0 " & strAdd
                Else
                    ' The ratio row is linked to materials by UnitSmallID alone, so every
                    ' non-deleted material on that small unit matches the same code.
                    strList = " Select m.*, ur.UnitLargeID as SelectUnitLargeID, ur.UnitLargeRatio, ur.UnitSmallRatio " _
                                & " From UnitRatio ur, Materials m " & strTable & " Where ur.MaterialUnitRatioCode = '" & MySqlHelper.EscapeString(materialCode & "") & "' AND " _
                                & "ur.UnitSmallID = m.UnitSmallID AND  ur.Deleted = 0 AND m.Deleted = 0 " & strAdd
                End If

                If groupOfSelectMaterialID <> "" Then
                    strList = strList & " AND m.MaterialID IN (" & groupOfSelectMaterialID & ") "
                End If
            Case Else
                If isSearchInUnitRatio = False Then
                    strList = " Select m.*  From Materials m, MonthlyStockMaterial msm " _
                                & strTable & " Where m.MaterialCode = '" & MySqlHelper.EscapeString(materialCode & "") & "' AND m.Deleted = 0 AND  m.MaterialID = msm.MaterialID " _
                                & "AND msm.ProductLevelID = " & invID & strAdd
                Else
                    strList = " Select m.*, ur.UnitLargeID as SelectUnitLargeID, ur.UnitLargeRatio, ur.UnitSmallRatio " _
                                & " From UnitRatio ur, Materials m, MonthlyStockMaterial msm " & strTable & " Where ur.MaterialUnitRatioCode = '" & MySqlHelper.EscapeString(materialCode & "") _
                                & "' AND ur.UnitSmallID = m.UnitSmallID AND ur.Deleted = 0 AND  m.Deleted = 0 AND " _
                                & "m.MaterialID = msm.MaterialID AND msm.ProductLevelID = " & invID & strAdd
                End If

                If groupOfSelectMaterialID <> "" Then
                    strList = strList & " AND m.MaterialID IN (" & groupOfSelectMaterialID & ") "
                End If
        End Select
        ' ORDER BY is added after both branches so it follows any ID filter.
        strList = strList & " Order By m.MaterialCode, m.MaterialName "
        Return dbUtil.List(strList, objCnn)
    End Function
    ''' <summary>
    ''' Returns all columns of one material by ID, including a deleted one.
    ''' </summary>
    Public Shared Function GetMaterialDetail(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal materialID As Integer) As DataTable
        Dim strList As String
        strList = " Select *  From Materials  Where MaterialID = " & materialID
        Return dbUtil.List(strList, objCnn)
    End Function
    ''' <summary>
    ''' Lists materials with their group and department codes and names in the order orderBy
    ''' chooses.
    ''' </summary>
    Public Shared Function ListMaterialFullDetail(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal groupOfMaterialID As String, ByVal orderBy As Integer) As DataTable
        Dim strList As String
        strList = " Select mg.MaterialGroupID, mg.MaterialGroupCode, mg.MaterialGroupName, md.MaterialDeptCode, md.MaterialDeptName, " _
                        & "m.*  From MaterialGroup mg, MaterialDept md, Materials m " _
                        & " Where mg.MaterialGroupID = md.MaterialGroupID AND md.MaterialDeptID = m.MaterialDeptID "
        ' An explicit ID list returns those materials whether or not they, their group or their
        ' department are marked deleted; only an empty list applies the Deleted filters.
        If groupOfMaterialID <> "" Then
            strList = strList & " AND m.MaterialID IN (" & groupOfMaterialID & ") "
        Else
            strList = strList & " AND mg.Deleted = 0 AND md.Deleted = 0 AND m.Deleted = 0 "
        End If

        Select Case orderBy
            Case MATERIAL_ORDER_BY_CODE
                strList = strList & "Order By mg.MaterialGroupCode, md.MaterialDeptCode, m.MaterialCode "
            Case MATERIAL_ORDER_BY_NAME
                strList = strList & "Order By mg.MaterialGroupName, md.MaterialDeptName, m.MaterialName "
            Case MATERIAL_ORDER_BY_ID
                strList = strList & "Order By mg.MaterialGroupID, md.MaterialDeptID, m.MaterialID "
            Case MATERIAL_ORDER_BY_MATERIAL_CODE
                strList = strList & "Order By m.MaterialCode, md.MaterialDeptCode, mg.MaterialGroupCode "
            Case MATERIAL_ORDER_BY_MATERIAL_NAME
                strList = strList & "Order By m.MaterialName, mg.MaterialGroupName, md.MaterialDeptName "
            Case MATERIAL_ORDER_BY_MATERIAL_ID
                strList = strList & "Order By m.MaterialID, mg.MaterialGroupID, md.MaterialDeptID "
            ' Unknown orderBy values use group code, department code and material code.
            Case Else
                strList = strList & "Order By mg.MaterialGroupCode, md.MaterialDeptCode, m.MaterialCode "
        End Select

        Return dbUtil.List(strList, objCnn)
    End Function
    ''' <summary>
    ''' Returns full material rows for the ID list ordered by code and then name; an empty list
    ''' returns every material, deleted ones included.
    ''' </summary>
    Public Shared Function GetGroupOfMaterialDetailOrderByMaterialCode(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                                                                       ByVal groupOfMaterialID As String) As DataTable
        Dim strAdd As String
        Dim strList As String
        If groupOfMaterialID <> "" Then
            strAdd = "Where MaterialID IN (" & groupOfMaterialID & ") "
        Else
            strAdd = " "
        End If
        strList = " Select *  From Materials " & strAdd & "Order By MaterialCode, MaterialName "
        Return dbUtil.List(strList, objCnn)
    End Function
    ''' <summary>
    ''' Returns the comma-separated IDs of materials on an inventory's count list for a document
    ''' type, or "" when there are none.
    ''' </summary>
    Public Shared Function ListAllStockMaterialID(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal invID As Integer, ByVal docTypeID As Integer) As String
        Dim dtblStockMaterial As DataTable
        Dim i, inventoryID As Integer
        Dim addString As String = " "
        Dim strList, stockMaterialTable As String
        ' Daily, weekly and monthly types have their own tables; any other document type is taken
        ' as a stock-count type and filters StockCountMaterial by StockCountTypeID = docTypeID.
        Select Case docTypeID
            Case DOCUMENT_TYPE_DAILY_STOCK
                stockMaterialTable = " DailyStockMaterial "
            Case DOCUMENT_TYPE_WEEKLY_STOCK
                stockMaterialTable = " WeeklyStockMaterial "
            Case DOCUMENT_TYPE_MONTHLY_STOCK
                stockMaterialTable = " MonthlyStockMaterial "
            Case Else
                stockMaterialTable = " StockCountMaterial "
                addString = " AND StockCountTypeID = " & docTypeID & " "
        End Select
        dtblStockMaterial = New DataTable
        ' The first pass reads the inventory's own list; only if that is empty, the second reads
        ' the list of the inventory whose MasterShop equals this one's MasterShopLink. With no
        ' such inventory the second pass reads invID again.
        For i = 0 To 1
            If i = 0 Then
                inventoryID = invID
            Else
                strList = "Select pl2.ProductLevelID From ProductLevel pl1, ProductLevel pl2 Where pl1.ProductLevelID = " _
                          & invID & " AND pl1.MasterShopLink = pl2.MasterShop "
                dtblStockMaterial = dbUtil.List(strList, objCnn)
                If dtblStockMaterial.Rows.Count = 0 Then
                    inventoryID = invID
                Else
                    inventoryID = dtblStockMaterial.Rows(0).Item("ProductLevelID")
                End If
            End If
            ' Only rows whose ProductLevelID equals their ShopID are counted.
            strList = "Select MaterialID From " & stockMaterialTable _
                  & " Where ProductLevelID = ShopID AND ProductLevelID = " & inventoryID & addString

            dtblStockMaterial = dbUtil.List(strList, objCnn)
            ' The loop stops at the first pass that returns rows; dtblStockMaterial holds the last
            ' query result, so two empty passes give "".
            If dtblStockMaterial.Rows.Count <> 0 Then
                Exit For
            End If
        Next

        ' addString is cleared of the type filter and reused to build the list; Mid removes the
        ' trailing ", ".
        addString = ""
        For i = 0 To dtblStockMaterial.Rows.Count - 1
            addString = addString & dtblStockMaterial.Rows(i).Item("MaterialID") & ", "
        Next
        If addString <> "" Then
            addString = Mid(addString, 1, Len(addString) - 2)
        End If

        Return addString
    End Function
    ''' <summary>
    ''' UNION joins overrides from MaterialDataOverWrite for the inventory, flagged IsOverWrite 1,
    ''' with base values from Materials, flagged 0. Column names come from the first SELECT, so
    ''' Materials.MinimumStock appears as MinimumForRefillStock, and a material with an override
    ''' gives two rows told apart by the flag.
    ''' </summary>
    Public Shared Function GetMinMaxRefillStock(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal invID As Integer, ByVal groupOfMaterialID As String) As DataTable
        Dim strList As String
        strList = "Select MaterialID, MinimumForRefillStock, MaximumForRefillStock, 1 as IsOverWrite From MaterialDataOverWrite " _
                    & "Where MaterialID IN (" & groupOfMaterialID & ") AND ProductLevelID = " & invID _
                    & " UNION Select MaterialID, MinimumStock, MaximumForRefillStock, 0 as IsOverWrite From Materials " _
                    & "Where MaterialID IN (" & groupOfMaterialID & ") "
        Return dbUtil.List(strList, objCnn)
    End Function
    ''' <summary>
    ''' Replaces a shop's count-list rows for the given materials with batched DELETE and multi-row
    ''' INSERT statements on objTrans. The StockCountTable value picks the table; an unknown value,
    ''' or POStock with no count types, returns 0 without writing.
    ''' </summary>
    Public Shared Function DeleteAndInsertMaterialIntoStockCount(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, _
                                        ByVal materialID() As Integer, ByVal shopID As Integer, ByVal stockTable As StockCountTable) As Integer
        Dim dtblStockCountType As DataTable
        Dim strList As String
        Dim strStockTable As String
        Dim stockCountTypeID() As Integer = New Integer() {}
        Dim k, i, totalRecord As Integer
        If stockTable = StockCountTable.DailyStock Then
            strStockTable = "DailyStockMaterial"
        ElseIf stockTable = StockCountTable.WeeklyStock Then
            strStockTable = "WeeklyStockMaterial"
        ElseIf stockTable = StockCountTable.MonthlyStock Then
            strStockTable = "MonthlyStockMaterial"
        ElseIf stockTable = StockCountTable.POStock Then
            strStockTable = "StockCountMaterial"
            ' For POStock each distinct StockCountTypeID above 3 in StockCountMaterialSetting gets
            ' its own row per material. Example: types 4 and 6 with materials 10 and 11 give the
            ' tuples (4, s, s, 10), (6, s, s, 10), (4, s, s, 11) and (6, s, s, 11).
            strList = "Select Distinct StockCountTypeID From StockCountMaterialSetting Where StockCountTypeID > 3"
            dtblStockCountType = dbUtil.List(strList, objCnn, objTrans)
            If dtblStockCountType.Rows.Count = 0 Then
                Return 0
            End If
            For i = 0 To dtblStockCountType.Rows.Count - 1
                ' ReDim Preserve grows the array by one so the new last slot takes the type ID.
                ReDim Preserve stockCountTypeID(stockCountTypeID.Length)
                stockCountTypeID(stockCountTypeID.Length - 1) = dtblStockCountType.Rows(i).Item("StockCountTypeID")
            Next
        Else
            strStockTable = ""
            Return 0
        End If

        Dim strDelete As New StringBuilder, strInsert As New StringBuilder
        Dim isDeleteAndInsert As Boolean
        Dim arrayMaterialID, arrayProductLevelID As String
        Dim row As Integer
        ' The loop runs one step past the last index; that extra pass has no material and only
        ' writes what was collected.
        For row = 0 To materialID.Length

            ' totalRecord counts value tuples, and more than 3000 triggers a write; the test runs
            ' before the current material is appended.
            If totalRecord > 3000 Then
                isDeleteAndInsert = True
            ElseIf row = materialID.Length Then
                isDeleteAndInsert = True
            Else
                isDeleteAndInsert = False
            End If

            If isDeleteAndInsert = True Then
                arrayMaterialID = strDelete.ToString
                ' Mid removes the trailing ", " from the collected IDs and tuples before they go
                ' into IN and VALUES.
                arrayMaterialID = Mid(arrayMaterialID, 1, Len(arrayMaterialID) - 2)

                ' Deleting first keeps the insert from adding a second row for the same shop and
                ' material.
                strList = "Delete From " & strStockTable & " Where ProductLevelID = " & shopID & " AND MaterialID IN (" _
                                        & arrayMaterialID & ")"
                dbUtil.sqlExecute(strList, objCnn, objTrans)

                arrayMaterialID = strInsert.ToString
                arrayMaterialID = Mid(arrayMaterialID, 1, Len(arrayMaterialID) - 2)

                If stockTable = StockCountTable.POStock Then
                    strList = "Insert INTO " & strStockTable & "(StockCountTypeID, ProductLevelID, ShopID, MaterialID) VALUES" & arrayMaterialID
                Else
                    strList = "Insert INTO " & strStockTable & "(ProductLevelID, ShopID, MaterialID) VALUES" & arrayMaterialID
                End If
                dbUtil.sqlExecute(strList, objCnn, objTrans)
            End If


            If row = materialID.Length Then
                Exit For
            End If

            strDelete.Append(materialID(row) & ", ")
            If stockTable = StockCountTable.POStock Then
                For i = 0 To stockCountTypeID.Length - 1
                    ' ProductLevelID and ShopID both get shopID, matching the ProductLevelID =
                    ' ShopID rows that ListAllStockMaterialID reads.
                    strInsert.Append("(" & stockCountTypeID(i) & ", " & shopID & ", " & shopID & ", " & materialID(row) & "), ")
                    totalRecord = totalRecord + 1
                Next
            Else
                strInsert.Append("(" & shopID & ", " & shopID & ", " & materialID(row) & "), ")
                totalRecord = totalRecord + 1
            End If

        Next
    End Function
    ''' <summary>
    ''' Returns the DailyCount, WeeklyCount, MonthlyCount and POCount flags of the listed materials,
    ''' reading on the caller's transaction.
    ''' </summary>
    Public Shared Function GetMaterialStockCountProperty(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal groupOfMaterialID As String) As DataTable
        Dim strList As String
        strList = "Select MaterialID, DailyCount, WeeklyCount, MonthlyCount, POCount From Materials Where MaterialID IN (" & groupOfMaterialID & ") "
        Return dbUtil.List(strList, objCnn, objTrans)
    End Function
    ''' <summary>
    ''' Lists every live unit ratio of the non-deleted materials with material and unit names and
    ''' all UnitRatio columns, ordered by material; an empty list covers all materials.
    ''' </summary>
    Public Shared Function ListAllUnitForGroupOfMaterial(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal groupOfMaterialID As String) As DataTable
        Dim strList As String
        strList = "Select m.MaterialID, m.MaterialName, ul.UnitLargeName, us.UnitSmallName, ur.* From Materials m, UnitRatio ur, UnitLarge ul, UnitSmall us " _
                & "Where m.UnitSmallID = us.UnitSmallID AND us.UnitSmallID = ur.UnitSmallID AND ur.UnitLargeID = ul.UnitLargeID AND " _
                & " m.Deleted = 0 AND ur.Deleted = 0 "
        If groupOfMaterialID <> "" Then
            strList = strList & " AND m.MaterialID IN (" & groupOfMaterialID & ") "
        End If
        strList = strList & "Order By m.MaterialID, ur.UnitSmallID "
        Return dbUtil.List(strList, objCnn)
    End Function
    ''' <summary>
    ''' Deletes the stored PAR rows of the listed materials on objTrans; running it before
    ''' Prefinish_StandardPAR_AddPARSetting in one transaction replaces a material's PAR rows.
    ''' </summary>
    Public Shared Function Prefinish_StandardPAR_DeletePARSetting(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal groupOfMaterialID As String) As Integer
        Dim strList As String
        strList = "Delete From MaterialPrefinishStandardPAR Where MaterialID IN (" & groupOfMaterialID & ") "
        Return dbUtil.sqlExecute(strList, objCnn, objTrans)
    End Function
    ''' <summary>
    ''' Formats one value tuple in the column order of Prefinish_StandardPAR_AddPARSetting:
    ''' MaterialID, PARSmallAmount, SelectUnitLargeID, UnitSmallID, UnitSmallRatio. Example: 12,
    ''' 2.5, 3, 1 and 6 give "(12, 2.5, 3, 1, 6)".
    ''' </summary>
    Public Shared Function Prefinish_StandardPAR_StringForAddPARSetting(ByVal materialID As Integer, ByVal PARSmallAmount As Decimal, _
                                        ByVal unitLargeID As Integer, ByVal unitSmallID As Integer, _
                                        ByVal unitSmallRatio As Decimal) As String
        Return "(" & materialID & ", " & PARSmallAmount & ", " & unitLargeID & ", " _
                    & unitSmallID & ", " & unitSmallRatio & ")"
    End Function
    ''' <summary>
    ''' Inserts all tuples in one statement, so groupOfPARSetting must be a non-empty list such as
    ''' "(12, 2.5, 3, 1, 6), (13, 1, 4, 1, 12)".
    ''' </summary>
    Public Shared Function Prefinish_StandardPAR_AddPARSetting(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal groupOfPARSetting As String) As Integer
        Dim strList As String
        strList = "INSERT INTO MaterialPrefinishStandardPAR(MaterialID, PARSmallAmount, SelectUnitLargeID, UnitSmallID, UnitSmallRatio) VALUES" & groupOfPARSetting
        Return dbUtil.sqlExecute(strList, objCnn, objTrans)
    End Function
    ''' <summary>
    ''' Rebuilds resultTableName with a prefinish PAR unit per material: the default unit set in
    ''' setting group 1 for the prefinish document type, or else the material's 1:1 base unit. The
    ''' statements run on objCnn with no transaction.
    ''' </summary>
    Public Shared Function Prefinish_StandardPAR_CreateSelectMaterialTempTable(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                           ByVal materialGroupID As String, ByVal materialDeptID As String, _
                            ByVal groupOfMaterialCode As String, _
                        ByVal resultTableName As String) As Integer

        Dim strAdd As String = ""
        Dim strList As String
        ' "" and "0" mean no group or department filter; other values are comma lists for IN.
        If materialGroupID <> "" And materialGroupID <> "0" Then
            strAdd = strAdd & " AND md.MaterialGroupID IN (" & materialGroupID & ") "
        End If
        If materialDeptID <> "" And materialDeptID <> "0" Then
            strAdd = strAdd & " AND md.MaterialDeptID IN (" & materialDeptID & ") "
        End If

        ' Dropping first replaces any table left under the same name.
        strList = "Drop Table If Exists " & resultTableName & ";"
        dbUtil.sqlExecute(strList, objCnn)
        strList = "Create Table If Not Exists " & resultTableName & " (MaterialID int NOT NULL, " _
                    & "UnitLargeID int, UnitSmallID int, UnitLargeName varchar(100), UnitSmallName varchar(100),  UnitLargeRatio decimal(18,4), UnitSmallRatio decimal(18,4)); "
        dbUtil.sqlExecute(strList, objCnn)

        ' The MaterialID index serves the LEFT JOIN lookup in the second insert.
        strList = "ALTER TABLE " & resultTableName & " ADD INDEX MaterialIndex(MaterialID);"
        dbUtil.sqlExecute(strList, objCnn)

        ' First pass: units marked IsDefault in setting group 1 for
        ' DOCUMENT_TYPE_INVENTORY_PreFinish. Deleted materials are not excluded here;
        ' Prefinish_StandardPAR_GetPARSetting leaves them out when reading.
        strList = "INSERT INTO " & resultTableName & "(MaterialID, UnitLargeID, UnitSmallID, UnitLargeName, " _
                        & "UnitSmallName, UnitLargeRatio, UnitSmallRatio) " _
                        & "Select m.MaterialID, ul.UnitLargeID, us.UnitSmallID, ul.UnitLargeName, us.UnitSmallName, " _
                        & "ur.UnitLargeRatio, ur.UnitSmallRatio From Materials m, MaterialDept md, MaterialDocumentTypeUnitSetting mu, UnitSmall us, " _
                         & "UnitLarge ul, UnitRatio ur Where m.MaterialDeptID = md.MaterialDeptID AND mu.MaterialID = m.MaterialID AND " _
                         & "mu.SettingGroupID = 1 AND  mu.DocumentTypeID = " & DOCUMENT_TYPE_INVENTORY_PreFinish & " AND mu.SelectUnitLargeID = ul.UnitLargeID AND  " _
                         & "mu.UnitSmallID = us.UnitSmallID AND ur.Deleted = 0 AND ur.UnitSmallID = us.UnitSmallID AND ur.UnitLargeID = ul.UnitLargeID AND " _
                         & " mu.IsDefault = 1 " & strAdd
        dbUtil.sqlExecute(strList, objCnn)


        'Them vao danh sach nhung vat tu co don vi nho la don vi co ty le la 1 vav 1
        strList = "INSERT INTO " & resultTableName & "(MaterialID, UnitLargeID, UnitSmallID, UnitLargeName, " _
                         & "UnitSmallName, UnitLargeRatio, UnitSmallRatio) " _
                        & "Select m.MaterialID, ul.UnitLargeID, us.UnitSmallID, ul.UnitLargeName, us.UnitSmallName, " _
                        & "ur.UnitLargeRatio, ur.UnitSmallRatio From Materials m INNER JOIN MaterialDept md ON m.MaterialDeptID = md.MaterialDeptID  " _
                        & "INNER JOIN UnitSmall us ON m.UnitSmallID = us.UnitSmallID  " _
                        & "INNER JOIN UnitRatio ur ON ur.UnitSmallID = us.UnitSmallID  " _
                        & "INNER JOIN UnitLarge ul ON ur.UnitLargeID = ul.UnitLargeID  " _
                        & "LEFT OUTER JOIN " & resultTableName & " ps ON m.MaterialID = ps.MaterialID " _
                        & "Where ur.Deleted = 0 AND ur.UnitSmallRatio = 1 AND ur.UnitLargeRatio =1 AND ps.MaterialID IS NULL " & strAdd

        ' Runs the second pass, where only materials still missing from the table (LEFT JOIN with
        ' IS NULL) get their 1:1 unit; only this statement's result is returned.
        Return dbUtil.sqlExecute(strList, objCnn)
    End Function
    ''' <summary>
    ''' Lists non-deleted materials with their prefinish PAR unit and stored PARSmallAmount, which
    ''' is NULL when no PAR row exists, ordered by group, department and material.
    ''' </summary>
    Public Shared Function Prefinish_StandardPAR_GetPARSetting(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal materialGroupID As String, _
                                                               ByVal materialDeptID As String) As DataTable
        Dim strList As String

        ' The suffix is the current time to the second in ddMMyyHHmmss form, giving each call its
        ' own working table; two calls in the same second share one name.
        Dim tableNameSuffix As String = "_" & Format(Now, "ddMMyyHHmmss")
        Dim dtblPARSetting As DataTable
        ' No material code filter is passed, so only group and department limit the working table.
        Prefinish_StandardPAR_CreateSelectMaterialTempTable(dbUtil, objCnn, materialGroupID, materialDeptID, "", "PrefinishSelectMaterialPAR" & tableNameSuffix)

        strList = "Select m.MaterialID, m.MaterialCode, m.MaterialName, md.MaterialDeptID, md.MaterialDeptCode, md.MaterialDeptName, " _
                    & " mg.MaterialGroupID, mg.MaterialGroupCode, mg.MaterialGroupName, pm.UnitLargeName, pm.UnitSmallName, " _
                    & "pm.UnitLargeRatio, pm.UnitSmallRatio, " _
                    & " pm.UnitLargeID, pm.UnitSmallID, sp.PARSmallAmount From PrefinishSelectMaterialPAR" & tableNameSuffix _
                    & " pm INNER JOIN Materials m ON pm.MaterialID = m.MaterialID " _
                    & " INNER JOIN MaterialDept md ON m.MaterialDeptID = md.MaterialDeptID " _
                     & " INNER JOIN MaterialGroup mg ON md.MaterialGroupID = mg.MaterialGroupID " _
                     & " LEFT OUTER JOIN MaterialPrefinishStandardPAR sp ON m.MaterialID = sp.MaterialID Where m.Deleted = 0 " _
                    & " Order By MaterialGroupCode, MaterialGroupName, MaterialDeptCode, MaterialDeptName, MaterialCode, MaterialName "

        dtblPARSetting = dbUtil.List(strList, objCnn)

        ' The working table is dropped once its rows are read into memory.
        strList = "Drop Table If Exists PrefinishSelectMaterialPAR" & tableNameSuffix & ";"
        dbUtil.sqlExecute(strList, objCnn)

        Return dtblPARSetting
    End Function
    ''' <summary>
    ''' Returns the stored PAR rows for the listed materials; the list must be non-empty.
    ''' </summary>
    Public Shared Function Prefinish_StandardPAR_ListMaterialPARSettingDataTable(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal selectGroupOfMaterialID As String) As DataTable
        Dim strList As String
        strList = "Select * From MaterialPrefinishStandardPAR Where MaterialID IN (" & selectGroupOfMaterialID & ") "
        Return dbUtil.List(strList, objCnn)
    End Function
End Class
