' Turns material-related database rows (groups, departments, materials, unit ratios, default
' prices, last-order amounts) into typed lists for document forms, converts amounts between a
' material's small unit and its large units, and saves standard PAR settings. Every query runs
' through MaterialSQL or DocumentBatchSQL on the DocDBUtil and DocConn carried by the
' ClassGlobalVariable argument, except DisplayMaterialAmountInEachUnitLevel, which takes them
' directly. The list builders return True with an empty resultText on success, or False with the
' exception text. Conversion helpers return a number directly and do not catch errors. The search
' and barcode functions share InsertMaterialFromDataTableToList to build their result lists.
Imports POSInventoryLangModule.InventoryLanguage
Imports System.Data
Imports MySql.Data.MySqlClient
Imports System.Text
Imports POSMySQL.SQLStatement
Imports POSMySQL.POSControl
Imports pRoMiSeUtil.pRoMiSeUtil
Imports pRoMiSeProgramProperty.POSGlobleVariable.DocumentModuleGlobalVariable
Imports CostingClass.InventoryImportExcel
Imports POSTypeClass.MaterialClass

Module MaterialModule

#Region "Material Group,Dept and Material Document Command"

    ''' <summary>
    ''' List Material Group
    ''' </summary>
    ''' <param name="listMaterialBy">ตรวจสอบว่าอยาก List วัตถุดิบของหมวดอะไร</param>
    ''' <param name="docInvID">EnumDocumentFormType เพื่อบอกว่ารายการนี้เป็นหมวดอะไร</param>
    Friend Function ListMaterialGroup(ByVal clsVariable As ClassGlobalVariable, ByVal listMaterialBy As Integer, ByVal docInvID As String, ByVal groupOfMaterialUseInThisDocument As String, ByVal materialGroupType As String, ByVal materialType As Integer, ByRef materialGroupList As List(Of ListMaterialGroup_Data), ByRef resultText As String) As Boolean
        ' The Try covers both the query and the row loop, so a failed query or a missing column
        ' returns False. When the query itself throws, materialGroupList is never reassigned and
        ' keeps whatever the caller passed in. When a row fails, the list holds only the rows
        ' added before it.
        Try
            Dim dtMaterialGroup As DataTable = MaterialSQL.ListMaterialGroup(clsVariable.DocDBUtil, clsVariable.DocConn, listMaterialBy, docInvID, groupOfMaterialUseInThisDocument, materialGroupType, materialType)
            materialGroupList = New List(Of ListMaterialGroup_Data)
            For Num As Integer = 0 To dtMaterialGroup.Rows.Count - 1
                ' Only the code and name columns get DBNull replaced by "". The replacement is
                ' written into the DataTable row itself, and the ID and type columns are passed on
                ' exactly as read.
                If IsDBNull(dtMaterialGroup.Rows(Num)("MaterialGroupCode")) = True Then dtMaterialGroup.Rows(Num)("MaterialGroupCode") = ""
                If IsDBNull(dtMaterialGroup.Rows(Num)("MaterialGroupName")) = True Then dtMaterialGroup.Rows(Num)("MaterialGroupName") = ""
                materialGroupList.Add(ListMaterialGroup_Data.NewListMaterialGroup(dtMaterialGroup.Rows(Num)("MaterialGroupID"), dtMaterialGroup.Rows(Num)("MaterialGroupType"), dtMaterialGroup.Rows(Num)("MaterialGroupCode"), dtMaterialGroup.Rows(Num)("MaterialGroupName")))
            Next
        Catch ex As Exception
            resultText = ex.ToString
            Return False
        End Try
        ' A query that returns no rows still reaches this point, so success can mean an empty
        ' list.
        resultText = ""
        Return True
    End Function

    ''' <summary>
    ''' List Material Dept ตาม Material Group ที่เลือก
    ''' </summary>
    ''' <param name="listMaterialBy">ตรวจสอบว่าอยาก List วัตถุดิบของหมวดอะไร</param>
    ''' <param name="docInvID">EnumDocumentFormType เพื่อบอกว่ารายการนี้เป็นหมวดอะไร</param>
    Friend Function ListMaterialDept(ByVal clsVariable As ClassGlobalVariable, ByVal materialGroupID As Integer, ByVal listMaterialBy As Integer, ByVal docInvID As String, ByVal groupOfMaterialUseInThisDocument As String, ByVal materialType As Integer, ByRef materialDeptList As List(Of ListMaterialDept_Data), ByRef resultText As String) As Boolean
        ' Same shape as ListMaterialGroup, with materialGroupID added to the query filter. Each
        ' resulting item takes its MaterialGroupID from its own row, not from the argument.
        Try
            Dim dtMaterialDept As DataTable = MaterialSQL.ListMaterialDept(clsVariable.DocDBUtil, clsVariable.DocConn, materialGroupID, listMaterialBy, docInvID, groupOfMaterialUseInThisDocument, materialType)
            materialDeptList = New List(Of ListMaterialDept_Data)
            For Num As Integer = 0 To dtMaterialDept.Rows.Count - 1
                If IsDBNull(dtMaterialDept.Rows(Num)("MaterialDeptCode")) = True Then dtMaterialDept.Rows(Num)("MaterialDeptCode") = ""
                If IsDBNull(dtMaterialDept.Rows(Num)("MaterialDeptName")) = True Then dtMaterialDept.Rows(Num)("MaterialDeptName") = ""
                materialDeptList.Add(ListMaterialDept_Data.NewListMaterialDept(dtMaterialDept.Rows(Num)("MaterialDeptID"), dtMaterialDept.Rows(Num)("MaterialGroupID"), dtMaterialDept.Rows(Num)("MaterialDeptCode"), dtMaterialDept.Rows(Num)("MaterialDeptName")))
            Next
        Catch ex As Exception
            resultText = ex.ToString
            Return False
        End Try
        resultText = ""
        Return True
    End Function

#Region "New Document Search"
    ''' <summary>
    ''' Shared row-to-list step for the search and barcode paths. Per-row values come from the
    ''' columns, while unitLargeID, addAmount, addPricePerUnit and canUpdate are applied unchanged
    ''' to every row. An empty DataTable yields an empty list and True.
    ''' </summary>
    Friend Function InsertMaterialFromDataTableToList(ByVal clsVariable As ClassGlobalVariable, ByVal dtMaterial As DataTable, ByVal unitLargeID As Integer, ByVal addAmount As Decimal, ByVal addPricePerUnit As Decimal, ByVal canUpdate As Boolean, ByRef materialList As List(Of ListMaterialDetail_Data), ByRef resultText As String) As Boolean
        Try
            ' The ByRef list is replaced before the loop, so anything the caller had in it is
            ' discarded even when no rows follow.
            materialList = New List(Of ListMaterialDetail_Data)
            For j As Integer = 0 To dtMaterial.Rows.Count - 1
                If IsDBNull(dtMaterial.Rows(j)("MaterialCode")) = True Then dtMaterial.Rows(j)("MaterialCode") = ""
                If IsDBNull(dtMaterial.Rows(j)("MaterialName")) = True Then dtMaterial.Rows(j)("MaterialName") = ""
                materialList.Add(ListMaterialDetail_Data.NewListMaterial(dtMaterial.Rows(j)("MaterialID"), dtMaterial.Rows(j)("MaterialDeptID"), dtMaterial.Rows(j)("MaterialCode"), dtMaterial.Rows(j)("MaterialName"), dtMaterial.Rows(j)("MaterialTypeID"), dtMaterial.Rows(j)("MaterialTaxType"), dtMaterial.Rows(j)("UnitSmallID"), unitLargeID, addAmount, addPricePerUnit, canUpdate))
            Next
        Catch ex As Exception
            resultText = ex.ToString
            Return False
        End Try
        resultText = ""
        Return True
    End Function

    ''' <summary>
    ''' Search Material จาก Code หรือ Name ที่ User กรอก
    ''' </summary>
    ''' <param name="searchCode">เป็น Code หรือ Name ที่อยากหา</param>
    ''' <param name="isSearchCode">True คือ Code, False Name</param>
    ''' <param name="listMaterialBy">ใช้ Enum คือ EnumListMaterialBy</param>
    ''' <param name="docInvID">วัตถุดิบเป็นหมวดเอกสารอะไร</param>
    ''' <param name="materialGroupType">รายหมวดเอกสารเหล่านี้ ให้ Search Material จาก Group of material</param>
    Friend Function SearchMaterialByCodeOrName(ByVal clsVariable As ClassGlobalVariable, ByVal searchCode As String, ByVal isSearchCode As Boolean, ByVal listMaterialBy As Integer, ByVal docInvID As Integer, ByVal groupOfMaterialUseInThisDocument As String, ByVal materialGroupType As String, ByVal forMaterialType As Integer, ByRef materialList As List(Of ListMaterialDetail_Data), ByRef resultText As String) As Boolean
        Dim dtMaterial As DataTable
        ' isSearchCode only chooses between the name query and the code query; both receive the
        ' same filter arguments.
        If isSearchCode = False Then
            dtMaterial = MaterialSQL.SearchMaterialByName(clsVariable.DocDBUtil, clsVariable.DocConn, searchCode, listMaterialBy, docInvID, groupOfMaterialUseInThisDocument, materialGroupType, forMaterialType)
        Else
            dtMaterial = MaterialSQL.SearchMaterialByCode(clsVariable.DocDBUtil, clsVariable.DocConn, searchCode, listMaterialBy, docInvID, groupOfMaterialUseInThisDocument, materialGroupType, forMaterialType)
        End If
        ' Search results are built with large unit 0, amount 0, price 0 and canUpdate False.
        ' Unlike the barcode path, no selected large unit or parsed quantity is ever attached
        ' here.
        Return InsertMaterialFromDataTableToList(clsVariable, dtMaterial, 0, 0, 0, False, materialList, resultText)
    End Function

    ''' <summary>
    ''' Read Material Code ที่ยิง Barcode หรือพิมพ์เอง และ Insert ลง DataGridView
    ''' </summary>
    ''' <param name="inputCode">inputCode ที่ยิง Barcode เข้ามา หรือ พิมพ์เอง</param>
    ''' <param name="listMaterialBy">ใช้ Enum คือ EnumListMaterialBy</param>
    ''' <param name="docInvID">วัตถุดิบเป็นหมวดเอกสารอะไร</param>
    ''' <param name="groupOfMaterialUseInThisDocument">รายการ Group ในเอกสารนี้</param>
    ''' <param name="materialGroupType">รายหมวดเอกสารเหล่านี้ ให้ Search Material จาก Group of material</param>
    ''' <param name="resultText">Error Message</param>
    Friend Function ReadMaterialCodeAndInsertIntoMaterialList(ByVal clsVariable As ClassGlobalVariable, ByVal inputCode As String, ByVal listMaterialBy As Integer, ByVal docInvID As String, ByVal groupOfMaterialUseInThisDocument As String, ByVal materialGroupType As String, ByVal forMaterialType As Integer, ByRef materialList As List(Of ListMaterialDetail_Data), ByRef resultText As String) As Boolean
        Dim inputMaterialCode As String = ""
        Dim amount As Decimal
        Dim pricePerUnit As Decimal
        ' Splits the raw input according to clsVariable.BarCodeReadingSetting into a material
        ' code, an amount and a price per unit. Only the parsed code drives the first round of
        ' lookups below.
        MaterialParsingToCodeAmountAndPrice(clsVariable.BarCodeReadingSetting, inputCode, inputMaterialCode, amount, pricePerUnit)
        ' An empty parsed code skips the first round entirely and goes straight to the fallback
        ' that compares it with the trimmed input.
        If inputMaterialCode <> "" Then
            ' The query is tried first with its last argument True, and again with False only if
            ' that finds nothing. A True hit passes the row's SelectUnitLargeID with canUpdate
            ' True. A hit found only with False passes unit 0 with canUpdate False.
            Dim dtMaterial As DataTable = MaterialSQL.GetMaterialDetailFromCode(clsVariable.DocDBUtil, clsVariable.DocConn, inputMaterialCode, listMaterialBy, CInt(docInvID), groupOfMaterialUseInThisDocument, materialGroupType, forMaterialType, True)
            If dtMaterial.Rows.Count = 0 Then
                dtMaterial = MaterialSQL.GetMaterialDetailFromCode(clsVariable.DocDBUtil, clsVariable.DocConn, inputMaterialCode, listMaterialBy, CInt(docInvID), groupOfMaterialUseInThisDocument, materialGroupType, forMaterialType, False)
                ' If neither query finds the parsed code, nothing is returned here and control
                ' falls through to the fallback below.
                If dtMaterial.Rows.Count <> 0 Then
                    Return InsertMaterialFromDataTableToList(clsVariable, dtMaterial, 0, amount, pricePerUnit, False, materialList, resultText)
                End If
            Else
                Return InsertMaterialFromDataTableToList(clsVariable, dtMaterial, dtMaterial.Rows(0)("SelectUnitLargeID"), amount, pricePerUnit, True, materialList, resultText)
            End If
        End If

        ' When the parsed code already equals the trimmed input, parsing stripped nothing, and a
        ' retry would repeat the same lookups. An empty DataTable is passed instead, which gives
        ' an empty list and True.
        If inputMaterialCode = Trim(inputCode) Then
            Return InsertMaterialFromDataTableToList(clsVariable, New DataTable, 0, 0, 0, False, materialList, resultText)
        Else
            ' Otherwise the whole untrimmed input is tried as a code, and the parsed amount and
            ' price are reset to 0. Any quantity read from the input is therefore dropped on this
            ' path.
            inputMaterialCode = inputCode
            amount = 0
            pricePerUnit = 0
            Dim dtMaterial As DataTable = MaterialSQL.GetMaterialDetailFromCode(clsVariable.DocDBUtil, clsVariable.DocConn, inputMaterialCode, listMaterialBy, CInt(docInvID), groupOfMaterialUseInThisDocument, materialGroupType, forMaterialType, True)
            If dtMaterial.Rows.Count = 0 Then
                dtMaterial = MaterialSQL.GetMaterialDetailFromCode(clsVariable.DocDBUtil, clsVariable.DocConn, inputMaterialCode, listMaterialBy, CInt(docInvID), groupOfMaterialUseInThisDocument, materialGroupType, forMaterialType, False)
                ' Unlike the first round, the second query's result is passed on even when it has
                ' no rows, which yields an empty list and True.
                Return InsertMaterialFromDataTableToList(clsVariable, dtMaterial, 0, amount, pricePerUnit, False, materialList, resultText)
            Else
                Return InsertMaterialFromDataTableToList(clsVariable, dtMaterial, dtMaterial.Rows(0)("SelectUnitLargeID"), amount, pricePerUnit, True, materialList, resultText)
            End If
        End If
    End Function
#End Region

#Region "Update Search"

    ''' <summary>
    ''' Converts an amount given in a large unit into small units as amount * UnitSmallRatio /
    ''' UnitLargeRatio. Example: ratio 30 small to 1 large, amount 2 gives 2 * 30 / 1 = 60. With no
    ''' ratio row the amount comes back unchanged, as if it were already in small units.
    ''' </summary>
    Friend Function ConvertAmountToSmallAmount(ByVal clsVariable As ClassGlobalVariable, ByVal materialID As Integer, ByVal amount As Decimal, ByVal unitLargeID As Integer) As Decimal
        Dim dtUnitRatio As DataTable = MaterialSQL.GetMaterialDetailAndUnitRatio(clsVariable.DocDBUtil, clsVariable.DocConn, materialID, unitLargeID, False)
        If dtUnitRatio.Rows.Count = 0 Then Return amount
        ' A zero UnitLargeRatio is overwritten with 1 in the fetched row before dividing. This
        ' affects only this local DataTable.
        If dtUnitRatio.Rows(0)("UnitLargeRatio") = 0 Then dtUnitRatio.Rows(0)("UnitLargeRatio") = 1
        Return (amount * dtUnitRatio.Rows(0)("UnitSmallRatio")) / dtUnitRatio.Rows(0)("UnitLargeRatio")
    End Function
    
#End Region
 
#End Region

#Region "Convert Amount For DB"

    ''' <summary>
    ''' ใน Form Add Document Detail จะนำเลข 1 กล่อง จาก UnitLarge1 ไปคิด ตัวเลขที่เป็น Small Amount จะเอา from * เลข 1 กล่องจาก UnitLarg1 / UnitLarge2
    ''' </summary>
    ''' <returns>จำทำการคืนค่า เป็นยอดเป็น Large จะ return เป็น เนื้อไก่ 1 โหล = 1 ลัง</returns>
    Friend Function ConvertAmountFromOneUnitLargeToOtherUnitLarge(ByVal clsVariable As ClassGlobalVariable, ByVal amount As Decimal, ByVal unitSmallID As Integer, ByVal fromUnitLargeID As Integer, ByVal toUnitLargeID As Integer) As Decimal
        ' Converts through small units. Each large unit's ratio is its UnitSmallRatio /
        ' UnitLargeRatio, and the result is amount * fromRatio / toRatio. Example: from ratio 12/1
        ' and to ratio 30/1, amount 5 gives 60 small, then 60 / 30 = 2.0000. A unit ID with no
        ' matching row keeps ratio 1, meaning it is treated as the small unit.
        Dim allUnitDT As DataTable = MaterialSQL.GetAllUnitRatio(clsVariable.DocDBUtil, clsVariable.DocConn, unitSmallID)

        Dim fromLargeRatio As Decimal = 1
        Dim toLargeRatio As Decimal = 1

        For Num As Integer = 0 To allUnitDT.Rows.Count - 1
            ' Zero UnitLargeRatio is replaced by 1 in the row so the per-unit ratio below can be
            ' computed.
            If allUnitDT.Rows(Num)("UnitLargeRatio") = 0 Then allUnitDT.Rows(Num)("UnitLargeRatio") = 1
            ' Select Case runs only the first matching Case. When fromUnitLargeID equals
            ' toUnitLargeID, only fromLargeRatio gets set, which is why the line after the loop
            ' copies it across.
            Select Case allUnitDT.Rows(Num)("UnitLargeID")
                Case fromUnitLargeID
                    fromLargeRatio = allUnitDT.Rows(Num)("UnitSmallRatio") / allUnitDT.Rows(Num)("UnitLargeRatio")
                Case toUnitLargeID
                    toLargeRatio = allUnitDT.Rows(Num)("UnitSmallRatio") / allUnitDT.Rows(Num)("UnitLargeRatio")
            End Select
        Next
        ' Without this copy, converting a unit to itself would divide by the default 1 and return
        ' amount * fromRatio instead of the amount.
        If fromUnitLargeID = toUnitLargeID Then toLargeRatio = fromLargeRatio

        Dim smallAmount As Decimal = amount * fromLargeRatio
        ' A ratio row whose UnitSmallRatio is 0 makes toLargeRatio 0, so it is forced to 1 to keep
        ' the division defined.
        If toLargeRatio = 0 Then toLargeRatio = 1
        ' Format rounds to four decimal places and produces a string, which is converted back to
        ' Decimal on return. Example: 1 / 30 returns 0.0333.
        Return Format(smallAmount / toLargeRatio, "0.0000")

    End Function

    ''' <summary>
    ''' ใน Form Update Document Detail ของสาขา จะนำ UnitSmallAmount จากผลรวมของ Amount Unit ทุก Unit เช่น เนื้อไก่ 1 โหล 2 RENTCO มา Convert เป็น UnitLarge ที่เลือก เช่น ต้องการโชว์เป็น ลัง จะเอา 2 RENCO / 30 จะได้ 0.0666 ลัง
    ''' </summary>
    ''' <param name="smallAmount">UnitSmallAmount ของวัตถุดิบ เช่น เนื้อไก่ 1 โหล 2 RENTCO เป็น 1.0666 ลัง</param>
    ''' <param name="unitSmallID">UnitSmallID ของเอกสารนั้นๆ เพื่อใ้ช Filter ข้อมูล</param>
    ''' <param name="toUnitLargeID">UnitLargeID ที่ระบุเพื่อ Convert Unit Small Amount Config ใน Table Material Unit Ratio ของแต่ละ Branch</param>
    Friend Function ConvertAmountFromSmallToLargeAmount(ByVal clsVariable As ClassGlobalVariable, ByVal smallAmount As Decimal, ByVal dtAllRatio As DataTable, ByVal unitSmallID As Integer, ByVal toUnitLargeID As Integer) As Decimal
        ' Overload that works on a ratio table the caller already holds. Only the first row
        ' matching both the small and large unit IDs is used.
        Dim allUnitDR As DataRow() = dtAllRatio.Select("UnitSmallID = " & unitSmallID & " AND UnitLargeID = " & toUnitLargeID)
        ' With no matching ratio row, the small amount is returned unchanged.
        If allUnitDR.Length = 0 Then Return smallAmount
        ' A zero UnitSmallRatio is replaced by 1 in the caller's DataTable row, so the caller's
        ' table is changed as well.
        If allUnitDR(0)("UnitSmallRatio") = 0 Then allUnitDR(0)("UnitSmallRatio") = 1
        ' Inverse of ConvertAmountToSmallAmount: small * UnitLargeRatio / UnitSmallRatio, rounded
        ' to four places. Example: 2 small units with ratio 30 to 1 gives 2 / 30 = 0.066666…,
        ' returned as 0.0667.
        Return Format((smallAmount * allUnitDR(0)("UnitLargeRatio")) / allUnitDR(0)("UnitSmallRatio"), "0.0000")
    End Function

    ''' <summary>
    ''' ใน Form Update Document Detail ของสาขา จะนำ UnitSmallAmount จากผลรวมของ Amount Unit ทุก Unit เช่น เนื้อไก่ 1 โหล 2 RENTCO มา Convert เป็น UnitLarge ที่เลือก เช่น ต้องการโชว์เป็น ลัง จะเอา 2 RENCO / 30 จะได้ 0.0666 ลัง
    ''' </summary>
    ''' <param name="smallAmount">UnitSmallAmount ของวัตถุดิบ เช่น เนื้อไก่ 1 โหล 2 RENTCO เป็น 1.0666 ลัง</param>
    ''' <param name="unitSmallID">UnitSmallID ของเอกสารนั้นๆ เพื่อใ้ช Filter ข้อมูล</param>
    ''' <param name="toUnitLargeID">UnitLargeID ที่ระบุเพื่อ Convert Unit Small Amount Config ใน Table Material Unit Ratio ของแต่ละ Branch</param>
    Friend Function ConvertAmountFromSmallToLargeAmount(ByVal clsVariable As ClassGlobalVariable, ByVal smallAmount As Decimal, ByVal unitSmallID As Integer, ByVal toUnitLargeID As Integer) As Decimal
        ' Loads the ratio rows for just this small and large pair, then delegates, and the
        ' overload filters on the same IDs again. Any ratio fix made there stays in this temporary
        ' table.
        Dim allUnitDT As DataTable = MaterialSQL.GetUnitRatioForUnitLarge(clsVariable.DocDBUtil, clsVariable.DocConn, unitSmallID, toUnitLargeID)
        Return ConvertAmountFromSmallToLargeAmount(clsVariable, smallAmount, allUnitDT, unitSmallID, toUnitLargeID)
    End Function

#End Region

#Region "Material Full Detail"

    ''' <summary>
    ''' Purpose    : List Material Full Detail
    ''' Date       : 22 Dec 09
    ''' Modify Date: 22 Dec 09
    ''' </summary>
    ''' <param name="groupOfMaterialID">group_of_material_id ที่ต้องการ List เป็น String เช่น 5,4,5,33,55</param>
    ''' <param name="orderBy">Order By List ex. MATERIAL_CODE, MATERIAL_NAME, MATERIAL_TYPE, MATERIAL_DEPT_CODE, MATERIAL_DEPT_NAME, MATERIAL_GROUP_CODE, MATERIAL_GROUP_NAME</param>
    Friend Function ListMaterialFullDetail(ByVal clsVariable As ClassGlobalVariable, ByVal groupOfMaterialID As String, ByVal orderBy As Integer, ByRef materialDetailList As List(Of MaterialFullDetail_Data), ByRef resultText As String) As Boolean
        Try
            ' Unlike the group and dept lists, no DBNull replacement is done here; every column is
            ' handed to NewMaterialFullDetail as read.
            Dim dtMaterialDetail As DataTable = MaterialSQL.ListMaterialFullDetail(clsVariable.DocDBUtil, clsVariable.DocConn, groupOfMaterialID, orderBy)
            materialDetailList = New List(Of MaterialFullDetail_Data)
            For Num As Integer = 0 To dtMaterialDetail.Rows.Count - 1
                materialDetailList.Add(MaterialFullDetail_Data.NewMaterialFullDetail(dtMaterialDetail.Rows(Num)("MaterialID"), dtMaterialDetail.Rows(Num)("MaterialCode"), dtMaterialDetail.Rows(Num)("MaterialName"), dtMaterialDetail.Rows(Num)("UnitSmallID"), dtMaterialDetail.Rows(Num)("MaterialTaxType"), dtMaterialDetail.Rows(Num)("MinimumStock"), dtMaterialDetail.Rows(Num)("MaterialDeptID"), dtMaterialDetail.Rows(Num)("MaterialDeptCode"), dtMaterialDetail.Rows(Num)("MaterialDeptName"), dtMaterialDetail.Rows(Num)("MaterialGroupID"), dtMaterialDetail.Rows(Num)("MaterialGroupCode"), dtMaterialDetail.Rows(Num)("MaterialGroupName")))
            Next
        Catch ex As Exception
            resultText = ex.ToString
            Return False
        End Try
        resultText = ""
        Return True
    End Function

#End Region

#Region "Find Material in recipe"

    ''' <summary>
    ''' List จำนวนวัตถุดิบในชิ้น Document แบ่งเป็น แสดงเป็น UnitSmall, 1 หน่วยโดยพิมพ์ชื่อหน่วยก่อนเว็น, หน่วยถัดไป พิมพ์ชื่อหน่วยก่อนเว็น....
    ''' </summary>
    ''' <param name="materialID">ส่ง MaterialID ที่ต้องการหาเ เข้าไป</param>
    Friend Function DisplayMaterialAmountInEachUnitLevel(ByVal docDBUtil As CDBUtil, ByVal docConn As MySqlConnection, ByVal materialID As Integer, ByVal docTypeForUnitSetting As Integer, ByVal unitSmallAmount As Decimal, ByVal reportID As String, ByRef displayAmountInEachUnit As DisplayAmountInEachUnitRatio_Data, ByRef resultText As String) As Boolean
        Try
            Dim materialDT As DataTable = DocumentBatchSQL.GetMaterialDisplayUnit(docDBUtil, docConn, materialID, docTypeForUnitSetting, False, True, reportID)  'ใช้ทั้ง Display และ Search
            ' A material with no display-unit rows is not an error. The result is an empty object
            ' with MaterialID -1 and a True return, so callers must test for -1 to tell it apart
            ' from a real material.
            If materialDT.Rows.Count = 0 Then
                displayAmountInEachUnit = New DisplayAmountInEachUnitRatio_Data
                displayAmountInEachUnit.MaterialID = -1
                Return True
            Else
                Dim isDefault As Boolean
                ' The header keeps the full unitSmallAmount. The loop then splits that same amount
                ' across the large units and appends one entry per unit row.
                displayAmountInEachUnit = DisplayAmountInEachUnitRatio_Data.NewMaterialUnit(materialDT.Rows(0)("MaterialID"), materialDT.Rows(0)("MaterialCode"), materialDT.Rows(0)("MaterialName"), materialDT.Rows(0)("UnitSmallID"), materialDT.Rows(0)("UnitSmallName"), unitSmallAmount)
                Dim remainder As Decimal = unitSmallAmount
                Dim amountInLargeMaterial, unitLargeRatio, displayAmount As Decimal

                Dim materialDV As DataView = materialDT.DefaultView
                ' Largest units come first so they take their whole-unit share before smaller
                ' ones. The order follows the stored UnitSmallRatio column, not the ratio computed
                ' in the loop.
                materialDV.Sort = "UnitSmallRatio DESC "

                For Num As Integer = 0 To materialDV.Count - 1
                    ' The zero guard writes 1 back into the view's row, so the underlying
                    ' materialDT row changes too.
                    If materialDV(Num)("UnitLargeRatio") = 0 Then materialDV(Num)("UnitLargeRatio") = 1
                    unitLargeRatio = materialDV(Num)("UnitSmallRatio") / materialDV(Num)("UnitLargeRatio")
                    ' Only a stored value of 1 counts as default; every other value gives False.
                    If materialDV(Num)("IsDefault") = 1 Then
                        isDefault = True
                    Else
                        isDefault = False
                    End If

                    ' A computed ratio of exactly 1 is the small unit itself, so it takes the
                    ' whole remainder wherever it sits in the order. Rows after it then get 0.
                    If unitLargeRatio <> 1 Then
                        If Num < materialDV.Count - 1 Then
                            ' Whole units only, the fraction dropped. Example with ratios 30, 12
                            ' and 1 and 65 small units: 65 / 30 gives 2 crates, shown as 60,
                            ' leaving 5; then 5 / 12 gives 0 dozens; the last row takes the 5.
                            amountInLargeMaterial = Math.Floor(remainder / unitLargeRatio)
                            displayAmount = amountInLargeMaterial * unitLargeRatio
                        Else
                            ' The last row keeps the fraction instead of flooring. Because it
                            ' always takes what is left, the displayAmount values of all rows add
                            ' up to unitSmallAmount. Example: remainder 5 with ratio 12 gives
                            ' 0.41666… units, displayed as 5.
                            amountInLargeMaterial = remainder / unitLargeRatio
                            displayAmount = remainder
                        End If
                    Else
                        amountInLargeMaterial = remainder
                        displayAmount = remainder
                    End If

                    displayAmountInEachUnit.DisplayInLargeUnit.Add(AmountInUnitLarge_Data.NewAmountInUnitLarge(materialDV(Num)("UnitLargeID"), materialDV(Num)("UnitLargeName"), unitLargeRatio, amountInLargeMaterial, displayAmount, isDefault))
                    ' displayAmount is expressed in small units, so subtracting it carries the
                    ' leftover small units down to the next, smaller unit.
                    remainder -= displayAmount
                Next
            End If
        Catch ex As Exception
            resultText = ex.ToString
            Return False
        End Try

        resultText = ""
        Return True
    End Function

#End Region

#Region "Document Detail Command"

#Region "Get Material Unit Name For Document Detail For Add And Update"

    ''' <summary>
    ''' Get Inventory ID ในกรณี Search Last Amount
    ''' </summary>
    ''' <param name="docForm">ตัวระบุ Document Form ที่ต้องการ Add</param>
    ''' <param name="invID">InventoryID หลักของ Document Form นั้นๆ</param>
    ''' <param name="toInvID">Inventory ID ที่ให้ User เลือก</param>
    Friend Function GetInventoryIDForDocumentLastAmount(ByVal docForm As Document_Data.DocumentFormType, ByVal invID As Integer, ByVal toInvID As Integer) As Integer
        ' Inbound forms (AddDocDetailIn, EditDocDetailIn, AddDocDetailBe) use the user-chosen
        ' toInvID, and every other form uses the document's own invID. The same split is repeated
        ' inline for the default-price inventory below.
        Select Case docForm
            Case Document_Data.DocumentFormType.AddDocDetailIn, _
                  Document_Data.DocumentFormType.EditDocDetailIn, _
                  Document_Data.DocumentFormType.AddDocDetailBe
                Return toInvID
            Case Else
                Return invID
        End Select
    End Function

    ''' <summary>
    ''' Get Inventory Master of Stock ID for Stock Making ex. Return รายการที่ UnitSmallID เป็น กก.
    ''' </summary>
    ''' <param name="docDetailList">ส่ง DocumentDetailList เข้าไปเพื่อ Filter Material Unit ออก ถือว่าส่งไม่ผิด</param>
    ''' <param name="editDocDetailID">ในกรณีที่เป็นการ Update ส่ง DocumentDetailID ของเอกสารนั้นๆ เข้าไป</param>
    ''' <param name="docForm">ตัวระบุ Document Form ที่ต้องการ Add</param>
    ''' <param name="docType">รองรับ IN และ BE ว่า Unit Type ไหนต้องใช้ UnitType ไหน</param>
    ''' <param name="docDate">ส่ง Document Date เข้าไปผ่าน ex. 17 November 09, 6.25 pm</param>
    ''' <param name="materialID">MaterialID</param>
    ''' <param name="notIncludeUnitAlreadyAdd">
    ''' True : จะ Filter ตัดหน่วยที่เพิ่มไปแล้วออก
    ''' False : Filter เอา Unit ทั้งหมด
    ''' </param>
    ''' <param name="invID">InventoryID ของเอกสารนั้นๆ เช่น สต๊อค พนักงาน ข้าว สาขา ก็ได้ (ใส่เพื่อ Filter เวลา User Setting Uni Name But Material)</param>
    Public Function Material_MaterialUnitNameForAddUpdateDocDetail(ByVal clsVariable As ClassGlobalVariable, ByVal docDetailList As List(Of DocumentDetail_Data), ByVal editDocDetailID As Integer, ByVal docForm As Document_Data.DocumentFormType, ByVal docType As Integer, ByVal docDate As Date, ByVal materialID As Integer, ByVal notIncludeUnitAlreadyAdd As Boolean, ByVal invID As Integer, ByVal toInvID As Integer, ByVal useDefaultPriceType As Integer) As List(Of MaterialUnitForDocDetail_Data)
        ' The date is passed to the price query both as a MySQL-formatted string and as separate
        ' month and year values.
        Dim date1 As String = FormatDateForMySQL(docDate)
        Dim materialBaseUnitID As Integer = MaterialSQL.GetMaterialUnitSmallID(clsVariable.DocDBUtil, clsVariable.DocConn, materialID)

        Dim notIncludeMaterialUnitID As String = ""
        Dim includeMaterialUnitID As Integer = -1
        ' Scans the other detail lines for the same material. Their units are collected for
        ' exclusion when notIncludeUnitAlreadyAdd is True, while the unit of the line being edited
        ' is kept selectable. Example: lines using units 3 and 5, editing the line with unit 5,
        ' gives exclude "3" and include 5. includeMaterialUnitID stays -1 when no line matches
        ' editDocDetailID.
        For Num As Integer = 0 To docDetailList.Count - 1
            If docDetailList(Num).MaterialID = materialID Then
                If notIncludeUnitAlreadyAdd = True And docDetailList(Num).DocDetailID <> editDocDetailID Then notIncludeMaterialUnitID &= docDetailList(Num).UnitID & ", "
                If docDetailList(Num).DocDetailID = editDocDetailID Then includeMaterialUnitID = docDetailList(Num).UnitID
            End If
        Next
        ' Drops the trailing ", " so the ID list can go straight into the query text.
        If notIncludeMaterialUnitID <> "" Then notIncludeMaterialUnitID = Mid(notIncludeMaterialUnitID, 1, Len(notIncludeMaterialUnitID) - 2)

        Dim useInDocType As Integer = ReturnDocumentTypeForUnitSetting(docForm, docType)
        ' Ratio rows are filtered by the document type worked out from the form and docType, and
        ' by invID. Whether the material document type setting table is consulted depends on a
        ' flag in clsVariable.
        Dim materialUnitRatioDT As DataTable = MaterialSQL.GetMaterialUnitRatio(clsVariable.DocDBUtil, clsVariable.DocConn, materialID, materialBaseUnitID, includeMaterialUnitID, notIncludeMaterialUnitID, useInDocType, invID, clsVariable.CheckMaterialDataInMaterialDocumentTypeSettingTable)
        Dim hasDefaultUnit As Boolean
        ' Records whether the query already marked a default unit. The loop below only assigns a
        ' default when none exists.
        If materialUnitRatioDT.Select("IsDefault = 1").Length > 0 Then
            hasDefaultUnit = True
        Else
            hasDefaultUnit = False
        End If

        'Get Default Price
        Dim defaultPriceInvID As Integer
        Select Case docForm
            Case Document_Data.DocumentFormType.EditDocDetailIn, _
                 Document_Data.DocumentFormType.AddDocDetailIn, _
                 Document_Data.DocumentFormType.AddDocDetailBe
                defaultPriceInvID = toInvID
            Case Else
                defaultPriceInvID = invID
        End Select
        Dim materialPriceDefaultDT As DataTable = MaterialSQL.GetMaterialDefaultPrice(clsVariable.DocDBUtil, clsVariable.DocConn, materialID, defaultPriceInvID, toInvID, date1, docDate.Month, docDate.Year, useDefaultPriceType, clsVariable.DocCurrentStaffData.iStaffID)

        'Get Last Order Amount
        Dim getLastOrderAmountInvID As Integer = GetInventoryIDForDocumentLastAmount(docForm, invID, toInvID)
        Dim materialLastAmountDT As DataTable = MaterialSQL.GetMaterialLastOrderAmount(clsVariable.DocDBUtil, clsVariable.DocConn, materialID, getLastOrderAmountInvID, ReturnDocumentTypeForLastOrderAmount(docForm, docType))
        Dim pricePerUnit As Decimal
        ' The first default-price row supplies a fallback price per small unit. It is used for any
        ' unit that has no price row of its own.
        If materialPriceDefaultDT.Rows.Count = 0 Then
            pricePerUnit = 0
        Else
            pricePerUnit = materialPriceDefaultDT.Rows(0)("DefaultPrice")
        End If

        Dim unitSmallAmount, netPrice, vatPrice As Decimal
        Dim materialLastOrderDate As Date
        ' With no earlier order, the last amount, prices and date stay at 0 and Nothing, so every
        ' unit shows a zero last amount.
        If materialLastAmountDT.Rows.Count = 0 Then
            unitSmallAmount = 0
            netPrice = 0
            vatPrice = 0
            materialLastOrderDate = Nothing
        Else
            unitSmallAmount = materialLastAmountDT.Rows(0)("UnitSmallAmount")
            netPrice = materialLastAmountDT.Rows(0)("MaterialNetPrice")
            vatPrice = materialLastAmountDT.Rows(0)("MaterialVAT")
            If IsDBNull(materialLastAmountDT.Rows(0)("MaterialLastDate")) = False Then
                materialLastOrderDate = CDate(materialLastAmountDT.Rows(0)("MaterialLastDate"))
            Else
                materialLastOrderDate = Nothing
            End If
        End If

        Dim materialUnitForDocDetailList As New List(Of MaterialUnitForDocDetail_Data)
        For Num As Integer = 0 To materialUnitRatioDT.Rows.Count - 1
            Dim unitLargePricePerUnit As Decimal = 0
            Dim unitSmallLastAmount As Decimal = 0
            ' netPrice is reset for each unit and nothing in the loop sets it again. Every item is
            ' therefore built with net price 0, while vatPrice and the last-order date come from
            ' the last-order row.
            netPrice = 0

            For Num1 As Integer = 0 To materialPriceDefaultDT.Rows.Count - 1

                'Default Price
                If materialUnitRatioDT.Rows(Num)("UnitLargeID") = materialPriceDefaultDT.Rows(Num1)("SelectUnitLargeID") Then

                    ' A price row whose SelectUnitLargeID matches this unit is scaled as
                    ' DefaultPrice * UnitSmallRatio / UnitLargeRatio. Example: DefaultPrice 2 with
                    ' ratio 12 to 1 gives 24 for this unit. The first matching price row wins.
                    unitLargePricePerUnit = (materialPriceDefaultDT.Rows(Num1)("DefaultPrice") * materialUnitRatioDT.Rows(Num)("UnitSmallRatio")) / materialUnitRatioDT.Rows(Num)("UnitLargeRatio")

                    'Check IsDefault
                    If hasDefaultUnit = False Then
                        ' The default flag is written into the ratio row, so it appears in this
                        ' item's IsDefault value when the item is built below.
                        materialUnitRatioDT.Rows(Num)("IsDefault") = 1
                        hasDefaultUnit = True
                    End If
                    Exit For
                End If
            Next

            ' This check runs on the first pass (Num 0). Whenever the query marked no default, row
            ' 0 therefore becomes the default, whether or not it matched a price row, and later
            ' rows are never promoted.
            If hasDefaultUnit = False And materialUnitRatioDT.Rows.Count > 0 Then
                materialUnitRatioDT.Rows(0)("IsDefault") = 1
                hasDefaultUnit = True
            End If

            'Last Order
            If unitLargePricePerUnit = 0 Then
                If materialUnitRatioDT.Rows(Num)("UnitLargeRatio") = 0 Then materialUnitRatioDT.Rows(Num)("UnitLargeRatio") = 1
                ' Without a unit-specific price, the fallback small-unit price is scaled by this
                ' unit's ratio, after forcing a zero UnitLargeRatio to 1.
                unitLargePricePerUnit = (pricePerUnit * materialUnitRatioDT.Rows(Num)("UnitSmallRatio")) / materialUnitRatioDT.Rows(Num)("UnitLargeRatio")
            End If

            ' Converts the last-order small amount into this unit as small * UnitLargeRatio /
            ' UnitSmallRatio. Example: 60 small units with ratio 12 to 1 gives 5.
            unitSmallLastAmount = (unitSmallAmount * materialUnitRatioDT.Rows(Num)("UnitLargeRatio")) / materialUnitRatioDT.Rows(Num)("UnitSmallRatio")
            If unitSmallLastAmount = 0 Then
                If materialUnitRatioDT.Rows(Num)("UnitLargeRatio") = 0 Then materialUnitRatioDT.Rows(Num)("UnitLargeRatio") = 1
            End If

            materialUnitForDocDetailList.Add(MaterialUnitForDocDetail_Data.NewMaterialUnit(materialUnitRatioDT.Rows(Num)("UnitSmallID"), materialUnitRatioDT.Rows(Num)("UnitSmallName"), materialUnitRatioDT.Rows(Num)("UnitSmallRatio"), materialUnitRatioDT.Rows(Num)("UnitLargeID"), materialUnitRatioDT.Rows(Num)("UnitLargeName"), materialUnitRatioDT.Rows(Num)("UnitLargeRatio"), materialUnitRatioDT.Rows(Num)("IsDefault"), unitLargePricePerUnit, unitSmallLastAmount, netPrice, vatPrice, materialLastOrderDate))
        Next

        ' The list keeps the order of the ratio query rows; an empty ratio result returns an empty
        ' list.
        Return materialUnitForDocDetailList

    End Function

#End Region

#End Region

#Region "Update Standard PAR Setting"
    ''' <summary>
    ''' User สามารถเลือก Unit อะไรก็ได้ที่มีใน Material Unit Ratio เป็น Unit Large เข้ามา
    ''' </summary>
    ''' <param name="updateStandardPARList">ส่ง Object ไปเก็บข้อมูลแบบ LargeUnit เท่านั้น</param>
    Public Function PrefinishMaterial_UpdateStandardPARSetting(ByVal clsVariable As ClassGlobalVariable, ByVal updateStandardPARList As List(Of PrefinishMaterialForUpdateStandardPAR_Data), ByRef resultText As String) As Boolean
        ' Builds two comma-separated texts before touching the database. One lists every material
        ' ID whose PAR rows are deleted, and the other holds one value string per item for the
        ' insert.
        Dim sbUpdateStandardPAR As New StringBuilder
        Dim sbDeleteStandardPARList As New StringBuilder
        For Each updateStandardPARRow In updateStandardPARList
            sbDeleteStandardPARList.Append(updateStandardPARRow.MaterialID.ToString & ", ")
            ' PAR is stored in small units: PARLargeAmount * UnitSmallRatio, with UnitLargeRatio
            ' not applied. Example: 2 large units at ratio 30 is stored as 60.
            Dim parSmallAmount As Decimal = updateStandardPARRow.PARLargeAmount * updateStandardPARRow.UnitSmallRatio
            Dim updateStringValue As String = MaterialSQL.Prefinish_StandardPAR_StringForAddPARSetting(updateStandardPARRow.MaterialID, parSmallAmount, updateStandardPARRow.UnitLargeID, updateStandardPARRow.UnitSmallID, updateStandardPARRow.UnitSmallRatio)
            sbUpdateStandardPAR.Append(updateStringValue & ", ")
        Next

        ' BeginTransaction needs DocConn to be open. Both the delete and the insert below run
        ' inside this one serializable transaction.
        Dim stdMaterialDBTransaction As MySqlTransaction = clsVariable.DocConn.BeginTransaction(IsolationLevel.Serializable)
        Try
            Dim deleteStandardPARSetting As String = sbDeleteStandardPARList.ToString
            ' An empty input list skips both statements, commits an empty transaction and returns
            ' True.
            If deleteStandardPARSetting <> "" Then
                ' Mid removes the trailing ", " from the ID list. The value list is trimmed the
                ' same way just below.
                MaterialSQL.Prefinish_StandardPAR_DeletePARSetting(clsVariable.DocDBUtil, clsVariable.DocConn, stdMaterialDBTransaction, Mid(deleteStandardPARSetting, 1, Len(deleteStandardPARSetting) - 2))
            End If

            Dim changePARSetting As String = sbUpdateStandardPAR.ToString
            If changePARSetting <> "" Then
                MaterialSQL.Prefinish_StandardPAR_AddPARSetting(clsVariable.DocDBUtil, clsVariable.DocConn, stdMaterialDBTransaction, Mid(changePARSetting, 1, Len(changePARSetting) - 2))
            End If

            ' The commit comes only after both the delete and the insert, so the old PAR rows are
            ' never removed without their replacements being added.
            stdMaterialDBTransaction.Commit()
        Catch ex As Exception
            ' Rolling back restores the deleted PAR rows if the insert fails. The exception text
            ' is returned with a fixed prefix.
            stdMaterialDBTransaction.Rollback()
            resultText = "Update Standard PAR Setting Failed : " & ex.ToString
            Return False
        End Try

        resultText = ""
        Return True
    End Function
#End Region

End Module
