' Builds and runs the SQL for document templates: a header row in DocumentTemplate, ordered item
' rows in DocumentTemplateDetail joined to Materials, and inventory links in
' DocumentTemplateShopLink. Most methods concatenate one statement and hand it to the CDBUtil,
' using List for reads and sqlExecute for writes, and pass objTrans when the caller wants the
' write inside its transaction. A template is always addressed by the pair TemplateID and
' TemplateShopID. Its lifecycle is kept in TemplateStatus: CreateNewTemplate and SaveAsNewTemplate
' write 1, ApproveTemplate writes 2, CancelTemplate writes 99, and
' ChangeCancelTemplateToEditStatus returns it to 1. Optional detail columns are written only when
' the caller's field table reports them, so the insert, update and copy statements all follow the
' same schema checks.
Imports System.Text
Imports MySql.Data.MySqlClient
Imports POSMySQL.POSControl
Imports pRoMiSeUtil.pRoMiSeUtil

''' <summary>
''' Holds only shared functions and no state; callers pass the CDBUtil and an open MySqlConnection
''' on every call.
''' </summary>
Friend Class TemplateSQL
#Region "For Template Begin"

    ''' <summary>
    ''' Reads one template header with its DocumentTypeName. The type row is matched by shop as well
    ''' as by type, and LangID plus ComputerID = 0 narrow it to one name row. An unknown template
    ''' key yields an empty table.
    ''' </summary>
    Public Shared Function GetTemplateData(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                                    ByVal tempID As Integer, ByVal tempShopID As Integer, _
                                    ByVal langID As Integer) As DataTable
        Dim sqlStatement As String

        sqlStatement = "Select t.*, dt.DocumentTypeName From DocumentTemplate t, DocumentType dt Where " & _
                       "t.TemplateID = " & tempID & " AND t.TemplateShopID = " & tempShopID & " AND  " & _
                       "t.TemplateShopID = dt.ShopID ANd t.DocumentTypeID = dt.DocumentTypeId AND  " & _
                       "dt.LangID = " & langID & " AND dt.ComputerID = 0 "

        Return dbUtil.List(sqlStatement, objCnn)

    End Function

    ''' <summary>
    ''' Returns the item rows with their material code and name, sorted by TemplateDetailOrdering
    ''' and then TemplateDetailID. Only items whose material has Deleted = 0 are returned; items
    ''' pointing at a deleted material are removed by RemoveDeletedMaterialInTemplateDocDetail.
    ''' </summary>
    Public Shared Function GetTemplateDocDetail(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                                         ByVal tempID As Integer, ByVal tempShopID As Integer) As DataTable

        Dim sqlStatement As String

        sqlStatement = "Select dd.*, m.MaterialID, m.MaterialCode, m.MaterialName From DocumentTemplateDetail dd, Materials m Where " & _
                       "dd.TemplateID = " & tempID & " AND dd.TemplateShopID = " & tempShopID & " AND  " & _
                       "dd.ProductID = m.MaterialID AND m.Deleted = 0 Order by dd.TemplateID, dd.TemplateShopID, " & _
                       "dd.TemplateDetailOrdering, dd.TemplateDetailID "

        Return dbUtil.List(sqlStatement, objCnn)

    End Function

    ''' <summary>
    ''' Deletes the detail rows whose material is flagged Deleted = 1, without a transaction. It
    ''' first lists the matching TemplateDetailIDs and then sends a single Delete with an IN list.
    ''' When nothing matches, no Delete is sent.
    ''' </summary>
    Public Shared Function RemoveDeletedMaterialInTemplateDocDetail(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                                                             ByVal tempID As Integer, ByVal tempShopID As Integer) As Integer
        Dim sqlStatement As String
        Dim TemplateDett As DataTable
        Dim i As Integer

        sqlStatement = "Select dd.TemplateDetailID From DocumentTemplateDetail dd, Materials m Where " & _
                       "dd.TemplateID = " & tempID & " AND dd.TemplateShopID = " & tempShopID & " AND  " & _
                       "dd.ProductID = m.MaterialID AND m.Deleted = 1 "

        TemplateDett = dbUtil.List(sqlStatement, objCnn)

        If TemplateDett.Rows.Count > 0 Then
            sqlStatement = ""
            For i = 0 To TemplateDett.Rows.Count - 1
                ' Each ID is followed by ", ", so IDs 3 and 7 build "3, 7, ". The Mid call below
                ' drops the last two characters, leaving "3, 7" for the IN list.
                sqlStatement = sqlStatement & TemplateDett.Rows(i).Item("TemplateDetailID") & ", "
            Next i
            ' The template keys stay in the condition because SaveAsNewTemplate copies
            ' TemplateDetailID values unchanged, so the same detail ID can exist under other
            ' templates.
            sqlStatement = "Delete From DocumentTemplateDetail Where TemplateID = " & tempID & _
                           " AND TemplateShopID = " & tempShopID & " AND  TemplateDetailID IN (" & _
                           Mid(sqlStatement, 1, Len(sqlStatement) - 2) & ")"

            dbUtil.sqlExecute(sqlStatement, objCnn)
        End If

    End Function


    ''' <summary>
    ''' Inserts one detail row inside objTrans. It joins the column list from
    ''' StringForGenerateInsertTemplateDetail with the value tuple from StringForAddTemplateDetail.
    ''' Both read the same dtTemplateDetailField, which keeps the count and order of columns and
    ''' values equal.
    ''' </summary>
    Public Shared Function InsertTemplateDetail(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                                         ByVal objTrans As MySqlTransaction, _
                                         ByVal dtTemplateDetailField As DataTable, _
                                         ByVal tempID As Integer, ByVal tempShopID As Integer, _
                                         ByVal tempDetailID As Integer, ByVal templateOrdering As Integer, _
                                         ByVal materialID As Integer, ByVal materialAmount As Decimal, _
                                         ByVal percentDiscount As Decimal, ByVal amountDiscount As Decimal, _
                                         ByVal pricePerUnit As Decimal, ByVal markup As Decimal, _
                                         ByVal pricePerUnitBeforeMark As Decimal, _
                                         ByVal materialTax As Decimal, _
                                         ByVal taxType As Integer, _
                                         ByVal materialUnitSmallID As Integer, ByVal selectUnitID As Integer, _
                                         ByVal selectUnitName As String, ByVal unitSmallAmount As Decimal, _
                                         ByVal materialNetPrice As Decimal, _
                                         ByVal supplierMaterialCode As String, ByVal deliveryCost As Decimal, _
                                         ByVal deliveryCost2 As Decimal, _
                                         ByVal extraValue1 As Decimal, ByVal extraValue2 As Decimal, ByVal extraValue3 As Decimal, _
                                         ByVal extraValue4 As Decimal, ByVal extraValue5 As Decimal, _
                                         ByVal extraText1 As String, ByVal extraText2 As String, ByVal extraText3 As String, _
                                         ByVal extraText4 As String, ByVal extraText5 As String, _
                                         ByRef insertSQLStatement As String) As Integer

        Dim sqlStatement As String

        sqlStatement = StringForGenerateInsertTemplateDetail(dtTemplateDetailField) & " VALUES" & _
                       StringForAddTemplateDetail(dtTemplateDetailField, tempID, tempShopID, tempDetailID, templateOrdering, _
                                                  materialID, materialAmount, percentDiscount, amountDiscount, _
                                                  pricePerUnit, markup, pricePerUnitBeforeMark, _
                                                  materialTax, taxType, materialUnitSmallID, selectUnitID, _
                                                  selectUnitName, unitSmallAmount, materialNetPrice, _
                                                  supplierMaterialCode, deliveryCost, deliveryCost2, _
                                                  extraValue1, extraValue2, extraValue3, extraValue4, extraValue5, _
                                                  extraText1, extraText2, extraText3, _
                                                  extraText4, extraText5)
        ' The statement is handed back through insertSQLStatement before it runs, so the caller
        ' holds the exact text whatever the execution does.
        insertSQLStatement = sqlStatement

        Return dbUtil.sqlExecute(sqlStatement, objCnn, objTrans)
    End Function

    ''' <summary>
    ''' Inserts many detail rows in one statement. groupOfTemplateDetail must be tuples from
    ''' StringForAddTemplateDetail, joined with commas and built with the same
    ''' dtTemplateDetailField; otherwise the value count will not match the column list.
    ''' </summary>
    Public Shared Function InsertGroupOfTemplateDetail(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                                         ByVal objTrans As MySqlTransaction, _
                                         ByVal dtTemplateDetailField As DataTable, _
                                         ByVal groupOfTemplateDetail As String) As Integer

        Dim sqlStatement As String

        ' Uses the same column head as the single-row insert, so one field table governs both
        ' paths.
        sqlStatement = StringForGenerateInsertTemplateDetail(dtTemplateDetailField) & " VALUES " & _
                        groupOfTemplateDetail

        Return dbUtil.sqlExecute(sqlStatement, objCnn, objTrans)

    End Function

    ''' <summary>
    ''' Builds only the "Insert INTO DocumentTemplateDetail(...)" head, ending in ") " without
    ''' VALUES. The eighteen fixed columns always appear. Two optional groups follow in a fixed
    ''' order, first the supplier pair and then eleven extra columns, and each group is gated on one
    ''' marker column in the field table.
    ''' </summary>
    Public Shared Function StringForGenerateInsertTemplateDetail(ByVal dtTemplateDetailField As DataTable) As String
        Dim sqlStatement As String
        Dim hasField As Boolean

        sqlStatement = ""

        ' SupplierMaterialCode stands for its group: when it is present, both SupplierMaterialCode
        ' and DeliveryCost are added.
        hasField = DocumentUtil.HasFieldInDataTable(dtTemplateDetailField, "SupplierMaterialCode")
        If hasField = True Then
            sqlStatement = sqlStatement & ", SupplierMaterialCode, DeliveryCost "
        End If

        ' ExtraValue1 gates DeliveryCost2, ExtraValue1 to 5 and ExtraText1 to 5. The two groups
        ' are tested independently, so a table may carry either group, both or neither.
        hasField = DocumentUtil.HasFieldInDataTable(dtTemplateDetailField, "ExtraValue1")
        If hasField = True Then
            sqlStatement = sqlStatement & ", DeliveryCost2, ExtraValue1, ExtraValue2, ExtraValue3, ExtraValue4, ExtraValue5, " & _
                           "ExtraText1, ExtraText2, " & _
                           " ExtraText3, ExtraText4, ExtraText5 "
        End If


        ' This order must match the value order in StringForAddTemplateDetail position by
        ' position. For example, the tenth column MarkUp takes the tenth value markup, and the
        ' fourteenth column UnitID takes selectUnitID.
        Return "Insert INTO DocumentTemplateDetail(TemplateDetailID, TemplateID, TemplateShopID, " & _
                        "TemplateDetailOrdering, ProductID, " & _
                        " ProductAmount, ProductDiscount, ProductDiscountAmount, ProductPricePerUnit, MarkUp, " & _
                        " PricePerUnitBeforeMark, ProductTax, ProductTaxType, " & _
                        "UnitID, " & _
                        " UnitName, UnitSmallID, UnitSmallAmount, ProductNetPrice" & _
                        sqlStatement & ") "

    End Function


    ''' <summary>
    ''' Builds one parenthesised value tuple without a leading VALUES, so several tuples can be
    ''' comma-joined for InsertGroupOfTemplateDetail. Numbers are concatenated as they convert to
    ''' text. Text values pass through ReplaceSuitableStringForSQL and are wrapped in single quotes.
    ''' Parameters for optional columns are ignored when the field table lacks those columns.
    ''' </summary>
    Public Shared Function StringForAddTemplateDetail(ByVal dtTemplateDetailField As DataTable, _
                                               ByVal tempID As Integer, ByVal tempShopID As Integer, _
                                               ByVal tempDetailID As Integer, ByVal templateOrdering As Integer, _
                                               ByVal materialID As Integer, ByVal materialAmount As Decimal, _
                                               ByVal percentDiscount As Decimal, ByVal amountDiscount As Decimal, _
                                               ByVal pricePerUnit As Decimal, ByVal markup As Decimal, _
                                               ByVal pricePerUnitBeforeMark As Decimal, _
                                               ByVal materialTax As Decimal, _
                                               ByVal taxType As Integer, _
                                               ByVal materialUnitSmallID As Integer, ByVal selectUnitID As Integer, _
                                               ByVal selectUnitName As String, ByVal unitSmallAmount As Decimal, _
                                               ByVal materialNetPrice As Decimal, _
                                               ByVal supplierMaterialCode As String, ByVal deliveryCost As Decimal, _
                                               ByVal deliveryCost2 As Decimal, _
                                               ByVal extraValue1 As Decimal, ByVal extraValue2 As Decimal, ByVal extraValue3 As Decimal, _
                                               ByVal extraValue4 As Decimal, ByVal extraValue5 As Decimal, _
                                               ByVal extraText1 As String, ByVal extraText2 As String, ByVal extraText3 As String, _
                                               ByVal extraText4 As String, ByVal extraText5 As String) As String
        Dim hasField As Boolean
        Dim sqlStatement As String

        sqlStatement = ""

        ' Repeats the column test of StringForGenerateInsertTemplateDetail, so the supplier code
        ' and delivery cost values appear exactly when their columns do.
        hasField = DocumentUtil.HasFieldInDataTable(dtTemplateDetailField, "SupplierMaterialCode")
        If hasField = True Then
            sqlStatement = sqlStatement & ", '" & ReplaceSuitableStringForSQL(supplierMaterialCode) & _
                           "', " & deliveryCost & " "
        End If

        ' The same gate covers the eleven extra values: deliveryCost2, extraValue1 to 5, then
        ' extraText1 to 5, in the head's column order.
        hasField = DocumentUtil.HasFieldInDataTable(dtTemplateDetailField, "ExtraValue1")
        If hasField = True Then
            sqlStatement = sqlStatement & ", " & deliveryCost2 & ", " & extraValue1 & ", " & extraValue2 & ", " & extraValue3 & ", " & _
                           extraValue4 & ", " & extraValue5 & _
                           ", '" & ReplaceSuitableStringForSQL(extraText1) & "', " & _
                           "'" & ReplaceSuitableStringForSQL(extraText2) & "', " & _
                           "'" & ReplaceSuitableStringForSQL(extraText3) & "', " & _
                           "'" & ReplaceSuitableStringForSQL(extraText4) & "', " & _
                           "'" & ReplaceSuitableStringForSQL(extraText5) & "' "
        End If

        ' selectUnitID comes before the unit name and materialUnitSmallID after it, matching
        ' UnitID, UnitName and UnitSmallID in the head. Swapping them would store the small unit
        ' as the chosen unit.
        Return "(" & tempDetailID & ", " & tempID & ", " & tempShopID & ", " & templateOrdering & _
               ", " & materialID & ", " & materialAmount & _
               ", " & percentDiscount & ", " & amountDiscount & "," & pricePerUnit & "," & markup & ", " & _
               pricePerUnitBeforeMark & ", " & materialTax & ", " & taxType & _
               ", " & selectUnitID & ", '" & ReplaceSuitableStringForSQL(selectUnitName) & "', " & materialUnitSmallID & ", " & _
               unitSmallAmount & ", " & _
               materialNetPrice & sqlStatement & " )"

    End Function

    ''' <summary>
    ''' Rewrites every editable field of one detail row, including its ordering, inside objTrans.
    ''' TemplateDetailID, TemplateID and TemplateShopID only select the row and are never changed. A
    ''' key that matches no row updates nothing.
    ''' </summary>
    Public Shared Function UpdateTemplateDetail(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                                         ByVal objTrans As MySqlTransaction, _
                                         ByVal dtTemplateDetailField As DataTable, _
                                         ByVal tempID As Integer, ByVal tempShopID As Integer, _
                                         ByVal tempDetailID As Integer, ByVal templateOrdering As Integer, _
                                         ByVal materialID As Integer, ByVal materialAmount As Decimal, _
                                         ByVal percentDiscount As Decimal, ByVal amountDiscount As Decimal, _
                                         ByVal pricePerUnit As Decimal, ByVal markup As Decimal, _
                                         ByVal pricePerUnitBeforeMark As Decimal, _
                                         ByVal materialTax As Decimal, _
                                         ByVal taxType As Integer, _
                                         ByVal materialUnitSmallID As Integer, ByVal selectUnitID As Integer, _
                                         ByVal selectUnitName As String, ByVal unitSmallAmount As Decimal, _
                                         ByVal materialNetPrice As Decimal, _
                                         ByVal supplierMaterialCode As String, ByVal deliveryCost As Decimal, _
                                         ByVal deliveryCost2 As Decimal, _
                                         ByVal extraValue1 As Decimal, ByVal extraValue2 As Decimal, ByVal extraValue3 As Decimal, _
                                         ByVal extraValue4 As Decimal, ByVal extraValue5 As Decimal, _
                                         ByVal extraText1 As String, ByVal extraText2 As String, ByVal extraText3 As String, _
                                         ByVal extraText4 As String, ByVal extraText5 As String) As Integer

        Dim sqlStatement As String
        Dim hasField As Boolean
        Dim updateSQLForCostField As String

        updateSQLForCostField = ""
        ' The optional SET pairs use the same two marker columns as the insert path, so a schema
        ' without the extra columns still gets a statement that names only existing columns.
        hasField = DocumentUtil.HasFieldInDataTable(dtTemplateDetailField, "SupplierMaterialCode")
        If hasField = True Then
            updateSQLForCostField = updateSQLForCostField & ", SupplierMaterialCode = '" & ReplaceSuitableStringForSQL(supplierMaterialCode) & _
                           "', DeliveryCost = " & deliveryCost & " "
        End If

        hasField = DocumentUtil.HasFieldInDataTable(dtTemplateDetailField, "ExtraValue1")
        If hasField = True Then
            updateSQLForCostField = updateSQLForCostField & ", DeliveryCost2 = " & deliveryCost2 & ", ExtraValue1 = " & extraValue1 & _
                                    ", ExtraValue2 = " & extraValue2 & ", ExtraValue3 = " & extraValue3 & _
                                    ", ExtraValue4 = " & extraValue4 & ", ExtraValue5 = " & extraValue5 & _
                                    ", ExtraText1 = '" & ReplaceSuitableStringForSQL(extraText1) & "', " & _
           "ExtraText2 = '" & ReplaceSuitableStringForSQL(extraText2) & "', " & _
           "ExtraText3 = '" & ReplaceSuitableStringForSQL(extraText3) & "', " & _
           "ExtraText4 = '" & ReplaceSuitableStringForSQL(extraText4) & "', " & _
           "ExtraText5 = '" & ReplaceSuitableStringForSQL(extraText5) & "' "
        End If

        ' Assignments here are by name, so unlike the insert their order does not matter. The cost
        ' fragment begins with its own comma and is appended after TemplateDetailOrdering.
        sqlStatement = "Update DocumentTemplateDetail Set ProductID = " & materialID & _
                       ", ProductAmount = " & materialAmount & _
                       ", ProductDiscount = " & percentDiscount & ", ProductDiscountAmount = " & amountDiscount & _
                       ", ProductPricePerUnit = " & pricePerUnit & ", MarkUp = " & markup & _
                       ", PricePerUnitBeforeMark = " & pricePerUnitBeforeMark & _
                       ", ProductTax = " & materialTax & ", ProductTaxType = " & taxType & _
                       ", UnitID = " & selectUnitID & _
                       ", UnitName = '" & ReplaceSuitableStringForSQL(selectUnitName) & "', UnitSmallID = " & materialUnitSmallID & _
                       ", UnitSmallAmount = " & unitSmallAmount & _
                       ", ProductNetPrice = " & materialNetPrice & _
                       ", TemplateDetailOrdering = " & templateOrdering & _
                       updateSQLForCostField & _
                       " Where TemplateDetailID = " & tempDetailID & " AND TemplateID = " & tempID & _
                       " AND  TemplateShopID = " & tempShopID

        Return dbUtil.sqlExecute(sqlStatement, objCnn, objTrans)

    End Function

    ''' <summary>
    ''' Deletes detail rows of one template inside objTrans. A tempDetailID above 0 limits the
    ''' delete to that row. With 0 or a negative ID only the template keys remain in the condition,
    ''' so every detail row of the template is removed.
    ''' </summary>
    Public Shared Function DeleteTemplateDetail(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                                         ByVal objTrans As MySqlTransaction, _
                                         ByVal tempID As Integer, ByVal tempShopID As Integer, _
                                         ByVal tempDetailID As Integer) As Integer

        Dim sqlStatement As String

        sqlStatement = "Delete From DocumentTemplateDetail Where TemplateID = " & tempID & _
                       " AND TemplateShopID = " & tempShopID
        If tempDetailID > 0 Then
            sqlStatement = sqlStatement & " AND TemplateDetailID = " & tempDetailID
        End If

        Return dbUtil.sqlExecute(sqlStatement, objCnn, objTrans)

    End Function

    ''' <summary>
    ''' Overload that deletes a set of rows. groupOfTempDetailID is placed inside IN (...) as given,
    ''' so it must be a non-empty, comma-separated list of IDs with no trailing comma.
    ''' </summary>
    Public Shared Function DeleteTemplateDetail(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                                 ByVal objTrans As MySqlTransaction, _
                                 ByVal tempID As Integer, ByVal tempShopID As Integer, _
                                 ByVal groupOfTempDetailID As String) As Integer

        Dim sqlStatement As String


        sqlStatement = "Delete From DocumentTemplateDetail Where " & _
                        "TemplateDetailID In (" & groupOfTempDetailID & ") AND TemplateID = " & tempID & _
                        " AND  TemplateShopID = " & tempShopID

        Return dbUtil.sqlExecute(sqlStatement, objCnn, objTrans)


    End Function

    ''' <summary>
    ''' Marks the template cancelled with status 99 and records the staff member and the delete
    ''' date; the row itself stays, and ChangeCancelTemplateToEditStatus can reverse this.
    ''' updateDate is concatenated without quotes, so the caller passes text that is already a valid
    ''' SQL date expression. That same text fills both DeleteDate and UpdateDate.
    ''' </summary>
    Public Shared Function CancelTemplate(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                                   ByVal objTrans As MySqlTransaction, _
                                   ByVal tempID As Integer, ByVal tempShopID As Integer, _
                                   ByVal cancelBy As Integer, ByVal updateDate As String) As Integer

        Dim sqlStatement As String

        sqlStatement = "Update DocumentTemplate Set TemplateStatus = 99, " & _
                       "DeleteStaffID = " & cancelBy & ", DeleteDate = " & updateDate & _
                       ", UpdateDate = " & updateDate & _
                       " Where TemplateID = " & tempID & " AND TemplateShopID = " & tempShopID

        dbUtil.sqlExecute(sqlStatement, objCnn, objTrans)

    End Function

    ''' <summary>
    ''' Sets status 2 and stamps UpdateStaffID and UpdateDate. The current status is not checked
    ''' here, so the caller decides whether approving is allowed.
    ''' </summary>
    Public Shared Function ApproveTemplate(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                                    ByVal objTrans As MySqlTransaction, _
                                    ByVal tempID As Integer, ByVal tempShopID As Integer, _
                                    ByVal approveBy As Integer, ByVal updateDate As String) As Integer

        Dim sqlStatement As String

        sqlStatement = "Update DocumentTemplate Set TemplateStatus = 2, " & _
                       "UpdateStaffID = " & approveBy & ", UpdateDate = " & updateDate & _
                       " Where TemplateID = " & tempID & " AND TemplateShopID = " & tempShopID

        dbUtil.sqlExecute(sqlStatement, objCnn, objTrans)

    End Function

    ''' <summary>
    ''' Reverses a cancel: the status returns to 1, DeleteStaffID is reset to 0, DeleteDate becomes
    ''' NULL, and the caller is recorded as the last updater.
    ''' </summary>
    Public Shared Function ChangeCancelTemplateToEditStatus(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                                                     ByVal objTrans As MySqlTransaction, _
                                                     ByVal tempID As Integer, ByVal tempShopID As Integer, _
                                                     ByVal updateBy As Integer, ByVal updateDate As String) As Integer


        Dim sqlStatement As String

        sqlStatement = "Update DocumentTemplate Set TemplateStatus = 1, " & _
                       "DeleteStaffID = 0, DeleteDate = NULL, UpdateStaffID = " & updateBy & _
                       ", UpdateDate = " & updateDate & _
                       " Where TemplateID = " & tempID & " AND TemplateShopID = " & tempShopID

        dbUtil.sqlExecute(sqlStatement, objCnn, objTrans)

    End Function

    ''' <summary>
    ''' Removes the template permanently, header first and then every detail row of it. Both deletes
    ''' run in objTrans, so they commit or roll back together with the caller's transaction.
    ''' </summary>
    Public Shared Function DeleteTemplateFromDatabase(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                                  ByVal objTrans As MySqlTransaction, _
                                  ByVal tempID As Integer, ByVal tempShopID As Integer) As Integer


        Dim sqlStatement As String

        sqlStatement = "Delete From DocumentTemplate Where " & _
                       "TemplateID = " & tempID & " AND TemplateShopID = " & tempShopID
        dbUtil.sqlExecute(sqlStatement, objCnn, objTrans)

        sqlStatement = "Delete From DocumentTemplateDetail Where " & _
                         "TemplateID = " & tempID & " AND TemplateShopID = " & tempShopID
        dbUtil.sqlExecute(sqlStatement, objCnn, objTrans)

    End Function

    ''' <summary>
    ''' Stamps who last changed the template and when. It runs on the connection without objTrans,
    ''' and updateDate again goes in unquoted.
    ''' </summary>
    Public Shared Function UpdateTemplateUpdateDate(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                                          ByVal tempID As Integer, ByVal tempShopID As Integer, _
                                          ByVal updateDate As String, ByVal updateStaffID As Integer) As Integer
        Dim sqlStatement As String

        sqlStatement = "Update DocumentTemplate Set UpdateStaffID = " & updateStaffID & _
                       ", UpdateDate = " & updateDate & " Where TemplateID = " & tempID & _
                       " AND TemplateShopID = " & tempShopID

        Return dbUtil.sqlExecute(sqlStatement, objCnn)

    End Function

    ''' <summary>
    ''' Writes whatever status value the caller passes, such as 0, 1, 2 or 99 as used elsewhere
    ''' here, together with the updater and date, inside objTrans.
    ''' </summary>
    Public Shared Function UpdateTemplateStatus(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                                         ByVal objTrans As MySqlTransaction, _
                                         ByVal tempID As Integer, ByVal tempShopID As Integer, _
                                         ByVal tempStatus As Integer, _
                                         ByVal updateDate As String, ByVal updateStaffID As Integer) As Integer
        Dim sqlStatement As String

        sqlStatement = "Update DocumentTemplate Set TemplateStatus = " & tempStatus & _
                       ", UpdateStaffID = " & updateStaffID & _
                       ", UpdateDate = " & updateDate & " Where TemplateID = " & tempID & _
                       " AND TemplateShopID = " & tempShopID

        Return dbUtil.sqlExecute(sqlStatement, objCnn, objTrans)

    End Function

    ''' <summary>
    ''' Saves the editable header fields and the validity range of one template inside objTrans.
    ''' </summary>
    Public Shared Function UpdateTemplate(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                                    ByVal objTrans As MySqlTransaction, _
                                    ByVal tempID As Integer, ByVal tempShopID As Integer, _
                                   ByVal tempCode As String, ByVal tempName As String, _
                                   ByVal tempVendorID As Integer, ByVal tempDefaultTaxType As Integer, _
                                   ByVal fromDate As Date, ByVal toDate As Date, _
                                   ByVal tempNote As String, _
                                   ByVal updateDate As String, ByVal updatestaffID As Integer) As Integer
        Dim sqlStatement As String
        Dim dateStr As String = ", FromDate = "

        ' A Date left unset equals Nothing, which is its default value, 1 January of year 1. An
        ' empty start therefore becomes 1 January 2000, and an empty end below becomes 1 January
        ' 9999. This leaves the range open on that side for the date filter in
        ' SearchDocumentTemplate.
        If fromDate = Nothing Then
            dateStr = dateStr & FormatDateForMySQL(New Date(2000, 1, 1))
        Else
            dateStr = dateStr & FormatDateForMySQL(fromDate)
        End If

        dateStr = dateStr & ", ToDate = "
        If toDate = Nothing Then
            dateStr = dateStr & FormatDateForMySQL(New Date(9999, 1, 1))
        Else
            dateStr = dateStr & FormatDateForMySQL(toDate)
        End If

        ' Code, name and note are quoted text, while VendorID and DefaultTaxType are numbers.
        ' dateStr supplies its own leading comma after UpdateDate.
        sqlStatement = "Update DocumentTemplate Set TemplateCode = '" & ReplaceSuitableStringForSQL(tempCode) & _
                       "', TemplateName = '" & ReplaceSuitableStringForSQL(tempName) & _
                       "', TemplateNote = '" & ReplaceSuitableStringForSQL(tempNote) & _
                       "', VendorID = " & tempVendorID & ", DefaultTaxType = " & tempDefaultTaxType & _
                       ", UpdateStaffID = " & updatestaffID & _
                       ", UpdateDate = " & updateDate & dateStr & " Where TemplateID = " & tempID & _
                       " AND TemplateShopID = " & tempShopID

        Return dbUtil.sqlExecute(sqlStatement, objCnn, objTrans)

    End Function

    ''' <summary>
    ''' Writes the four lock flags of a template inside objTrans. UpdateStaffID is changed, but
    ''' UpdateDate is not.
    ''' </summary>
    Public Shared Function UpdateTemplateLockEditProperty(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                                   ByVal objTrans As MySqlTransaction, ByVal dtTemplateField As DataTable, _
                                   ByVal tempID As Integer, ByVal tempShopID As Integer, _
                                   ByVal lockEditAmount As Integer, ByVal lockEditPrice As Integer, _
                                   ByVal lockEditVATType As Integer, ByVal lockAddNewDocDetail As Integer, _
                                   ByVal updateStaffID As Integer) As Integer
        Dim sqlStatement As String

        ' The test runs against the header field table, not the detail one; LockEditAmount stands
        ' for all four lock columns. Without it the method returns 0 and sends nothing.
        If DocumentUtil.HasFieldInDataTable(dtTemplateField, "LockEditAmount") = False Then Return 0

        sqlStatement = "Update DocumentTemplate Set LockEditAmount = " & lockEditAmount & _
                       ", LockEditPrice = " & lockEditPrice & ", LockEditVATType = " & lockEditVATType & _
                       ", LockAddNewDocDetail = " & lockAddNewDocDetail & _
                       ", UpdateStaffID = " & updateStaffID & " Where TemplateID = " & tempID & _
                       " AND TemplateShopID = " & tempShopID

        Return dbUtil.sqlExecute(sqlStatement, objCnn, objTrans)

    End Function

    ''' <summary>
    ''' Creates an empty header in status 1 with blank code, name and note, and records the creator
    ''' as both inserting and updating staff. newTempID is supplied by the caller and written
    ''' explicitly. No detail rows are written.
    ''' </summary>
    Public Shared Function CreateNewTemplate(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                                      ByVal objTrans As MySqlTransaction, ByVal newTempID As Integer, _
                                      ByVal tempShopID As Integer, ByVal docTypeID As Integer, _
                                      ByVal createDate As String, ByVal createBy As Integer) As Integer
        Dim sqlStatement As String

        sqlStatement = "Insert INTO DocumentTemplate(TemplateID, TemplateShopID, DocumentTypeID, " & _
                       "TemplateStatus, TemplateCode, TemplateName, TemplateNote, InsertStaffID, " & _
                       "InsertDate, UpdateStaffID, UpdateDate) " & _
                       "VALUES (" & newTempID & ", " & tempShopID & ", " & docTypeID & _
                       ", 1, '', '', '', " & createBy & ", " & _
                       createDate & ", " & createBy & ", " & createDate & ") "

        Return dbUtil.sqlExecute(sqlStatement, objCnn, objTrans)

    End Function

    ''' <summary>
    ''' Copies an existing template under a new key with two INSERT ... SELECT statements inside
    ''' objTrans, first the header and then its detail rows.
    ''' </summary>
    Public Shared Function SaveAsNewTemplate(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                                      ByVal objTrans As MySqlTransaction, ByVal dtTemplateDetailField As DataTable, _
                                      ByVal newTempID As Integer, _
                                      ByVal newTempShopID As Integer, ByVal docTypeID As Integer, _
                                      ByVal newTempCode As String, ByVal newTempName As String, _
                                      ByVal newTempNote As String, _
                                       ByVal originalTempID As Integer, ByVal originalTempShopID As Integer, _
                                       ByVal createDate As String, ByVal createBy As Integer) As Integer
        Dim sqlStatement, sqlStatement2, fieldForTempDetail As String
        Dim hasField As Boolean

        ' The header copy keeps VendorID, DefaultTaxType, FromDate and ToDate from the original.
        ' It takes the new code, name, note and document type from the parameters and resets the
        ' status to 1. If the original key does not exist, the select returns nothing and no
        ' header is inserted.
        sqlStatement = "Insert INTO DocumentTemplate(TemplateID, TemplateShopID, DocumentTypeID, " & _
                       " TemplateStatus, TemplateCode, TemplateName, TemplateNote, VendorID, DefaultTaxType, " & _
                       "FromDate, ToDate, " & _
                       " UpdateStaffID, UpdateDate, InsertStaffID, InsertDate) " & _
                       "Select " & newTempID & ", " & newTempShopID & ", " & docTypeID & _
                       ", 1, '" & ReplaceSuitableStringForSQL(newTempCode) & "', '" & ReplaceSuitableStringForSQL(newTempName) & _
                       "', '" & ReplaceSuitableStringForSQL(newTempNote) & "', VendorID, DefaultTaxType, " & _
                       "FromDate, ToDate, " & _
                       createBy & ", " & createDate & "," & _
                       createBy & ", " & createDate & _
                       "From DocumentTemplate Where TemplateID = " & originalTempID & _
                       " AND TemplateShopID = " & originalTempShopID


        dbUtil.sqlExecute(sqlStatement, objCnn, objTrans)


        ' The optional column list is built as in StringForGenerateInsertTemplateDetail and reused
        ' on both sides of the INSERT ... SELECT, because the column names are identical in source
        ' and target.
        fieldForTempDetail = ""
        hasField = DocumentUtil.HasFieldInDataTable(dtTemplateDetailField, "SupplierMaterialCode")
        If hasField = True Then
            fieldForTempDetail = fieldForTempDetail & ", SupplierMaterialCode, DeliveryCost "
        End If
        hasField = DocumentUtil.HasFieldInDataTable(dtTemplateDetailField, "ExtraValue1")
        If hasField = True Then
            fieldForTempDetail = fieldForTempDetail & ", DeliveryCost2, ExtraValue1, ExtraValue2, ExtraValue3, ExtraValue4, ExtraValue5, " & _
                                 "ExtraText1, ExtraText2, " & _
                                 " ExtraText3, ExtraText4, ExtraText5 "
        End If

        ' Detail rows keep their TemplateDetailID and ordering, and only items whose material has
        ' Deleted = 0 are copied. UnitSmallID is qualified with dt, which here is the detail table
        ' and not DocumentType, so the value comes from the detail row. The column list and select
        ' list share one order, which differs from the insert head elsewhere but is consistent
        ' within this statement.
        sqlStatement2 = "Insert INTO DocumentTemplateDetail (TemplateDetailID, " & _
                        "TemplateID, TemplateShopID, TemplateDetailOrdering, ProductID, " & _
                        " ProductAmount, ProductDiscount, ProductDiscountAmount, ProductPricePerUnit, ProductTax, " & _
                        " ProductTaxType, MarkUp, PricePerUnitBeforeMark, " & _
                        " UnitName, UnitID, UnitSmallID, UnitSmallAmount, ProductNetPrice" & fieldForTempDetail & _
                        ") " & _
                        "Select TemplateDetailID, " & newTempID & ", " & newTempShopID & ", TemplateDetailOrdering, " & _
                        "ProductID, ProductAmount, " & _
                        " ProductDiscount, ProductDiscountAmount, ProductPricePerUnit, ProductTax, ProductTaxType, " & _
                        " MarkUp, PricePerUnitBeforeMark, " & _
                        " UnitName, UnitID, dt.UnitSmallID, UnitSmallAmount, ProductNetPrice " & fieldForTempDetail & _
                        "From DocumentTemplateDetail dt, Materials m Where dt.TemplateID = " & originalTempID & _
                        " AND dt.TemplateShopID = " & originalTempShopID & _
                        " AND  dt.ProductID = m.MaterialID AND m.Deleted = 0 "

        dbUtil.sqlExecute(sqlStatement2, objCnn, objTrans)

    End Function


    ''' <summary>
    ''' Returns the stored TemplateStatus, or 0 when the key is not found. A missing template
    ''' therefore gives the same result as one stored with status 0.
    ''' </summary>
    Public Shared Function GetTemplateCurrentStatus(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                                          ByVal tempID As Integer, ByVal tempShopID As Integer) As Integer

        Dim sqlStatement As String
        Dim tempStatus As DataTable

        sqlStatement = "Select TemplateStatus From DocumentTemplate Where " & _
                       "TemplateID = " & tempID & " AND TemplateShopID = " & tempShopID

        tempStatus = dbUtil.List(sqlStatement, objCnn)

        If tempStatus.Rows.Count = 0 Then
            Return 0
        Else
            ' Item returns an Object, which is converted implicitly to the Integer return type.
            Return tempStatus.Rows(0).Item("TemplateStatus")
        End If

    End Function

    ''' <summary>
    ''' Lists the templates this staff member inserted that are still in status 0 and have a
    ''' TemplateShopID other than 0, ordered by key. SearchDocumentTemplate's default listing leaves
    ''' these status 0 rows out.
    ''' </summary>
    Public Shared Function SearchTempTemplateDocumentForThisStaff(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                                                           ByVal staffID As Integer) As DataTable
        Dim sqlStatement As String
        Dim dt As DataTable

        sqlStatement = "Select TemplateID, TemplateShopID From DocumentTemplate Where InsertStaffID = " & staffID & _
                       " AND TemplateStatus = 0 AND TemplateShopID <> 0 Order by TemplateID, TemplateShopID "

        dt = dbUtil.List(sqlStatement, objCnn)

        Return dt

    End Function

    ''' <summary>
    ''' Searches template headers with optional filters. A value of -1 for docType or templateStatus
    ''' turns that filter off, and a Date left as Nothing skips its bound.
    ''' </summary>
    Public Shared Function SearchDocumentTemplate(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                                           ByVal docType As Integer, ByVal fromDate As Date, _
                                           ByVal toDate As Date, _
                                           ByVal searchForInvID As Integer, _
                                           ByVal templateStatus As Integer, _
                                           ByVal langID As Integer) As DataTable

        Dim sqlStatement As String
        Dim tempCondi, dateCondi, statusCondi As String

        ' Any value other than -1, including 0, filters on that exact DocumentTypeID.
        If docType = -1 Then
            tempCondi = ""
        Else
            tempCondi = " AND d.DocumentTypeID = " & docType
        End If
        ' With no status given, only rows above 0 are listed. This hides status 0 rows, while
        ' cancelled rows at 99 still appear.
        If templateStatus = -1 Then
            statusCondi = " AND d.TemplateStatus > 0 "
        Else
            statusCondi = " AND d.TemplateStatus = " & templateStatus & " "
        End If

        ' The two bounds test whether the ranges overlap, not whether one contains the other. For
        ' example, a template valid from 15 February to 5 March matches a search from 1 to 31
        ' March, because 15 February <= 31 March and 5 March >= 1 March.
        dateCondi = ""
        If toDate <> Nothing Then
            dateCondi = dateCondi & " AND d.FromDate <= " & FormatDateForMySQL(toDate) & " "
        End If
        If fromDate <> Nothing Then
            dateCondi = dateCondi & " AND d.ToDate >= " & FormatDateForMySQL(fromDate) & " "
        End If

        ' An inventory ID above 1 restricts the results; 0 or 1 takes the Else branch and lists
        ' templates without looking at any link.
        If searchForInvID > 1 Then
            sqlStatement = "Select d.*, dt.DocumentTypeName From DocumentTemplate d, DocumentType dt, ( " & _
                            "Select Distinct d.TemplateID as TemplateID, d.TemplateShopID as TemplateShopID   " & _
                            "From DocumentTemplate d LEFT OUTER JOIN DocumentTemplateShopLink ds       " & _
                            "ON d.TemplateID = ds.TemplateID AND d.TemplateShopID = ds.TemplateShopID   " & _
                            "Where ds.TemplateID IS NULL   " & _
                            "UNION   " & _
                            "Select Distinct TemplateID as TemplateID, TemplateShopID as TemplateShopID   " & _
                            "From DocumentTemplateShopLink Where InventoryID = " & searchForInvID & _
                            ") ds Where  d.DocumentTypeID = dt.DocumentTypeID " & _
                           tempCondi & _
                           " AND  d.TemplateID = ds.TemplateID AND d.TemplateShopID = ds.TemplateShopID AND  " & _
                           "d.TemplateShopID = dt.ShopID AND dt.LangID = " & langID & " AND dt.ComputerID = 0 " & _
                           dateCondi & statusCondi & _
                           "Order by d.FromDate, d.ToDate, d.DocumentTypeID, d.TemplateCode, d.TemplateName "
            ' The statement sent for this branch keeps only templates that have a
            ' DocumentTemplateShopLink row for that InventoryID, joined on both template keys. The
            ' type name comes from the DocumentType row of the template's shop in the requested
            ' language.
            sqlStatement = "Select d.*, dt.DocumentTypeName From DocumentTemplate d, DocumentType dt, DocumentTemplateShopLink ds " & _
                           "Where  d.DocumentTypeID = dt.DocumentTypeID " & tempCondi & _
                           " AND ds.InventoryID = " & searchForInvID & _
                           " AND  d.TemplateID = ds.TemplateID AND d.TemplateShopID = ds.TemplateShopID AND  " & _
                           "d.TemplateShopID = dt.ShopID AND dt.LangID = " & langID & " AND dt.ComputerID = 0 " & _
                           dateCondi & statusCondi & _
                           "Order by d.FromDate, d.ToDate, d.DocumentTypeID, d.TemplateCode, d.TemplateName "

        Else

            ' Without an inventory filter, the link table is not joined at all.
            sqlStatement = "Select d.*, dt.DocumentTypeName From DocumentTemplate d, DocumentType dt " & _
                           "Where  d.DocumentTypeID = dt.DocumentTypeID " & tempCondi & _
                           " AND  d.TemplateShopID = dt.ShopID AND dt.LangID = " & langID & " AND dt.ComputerID = 0 " & _
                           dateCondi & statusCondi & _
                           "Order by d.FromDate, d.ToDate, d.DocumentTypeID, d.TemplateCode, d.TemplateName "
        End If
        ' Every branch orders by FromDate and ToDate, then by type, code and name.
        Return dbUtil.List(sqlStatement, objCnn)

    End Function

    ''' <summary>
    ''' Returns the template's DocumentTypeID, or 0 when the key is not found.
    ''' </summary>
    Public Shared Function GetTemplateDocumentType(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                                         ByVal templateID As Integer, ByVal templateShopID As Integer) As Integer

        Dim sqlStatement As String
        Dim dt As DataTable

        sqlStatement = "Select DocumentTypeID From DocumentTemplate Where TemplateID = " & templateID & _
                       " AND TemplateShopID = " & templateShopID
        dt = dbUtil.List(sqlStatement, objCnn)

        If dt.Rows.Count = 0 Then
            Return 0
        Else
            Return dt.Rows(0).Item("DocumentTypeID")
        End If


    End Function


    ''' <summary>
    ''' Records which staff member currently holds the template, outside any transaction.
    ''' GetTemplateCurrentAccessStaff reads it back together with the status.
    ''' </summary>
    Public Shared Function SetTemplateAccessStaff(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                                           ByVal tempID As Integer, ByVal tempShopID As Integer, _
                                           ByVal staffID As Integer) As Integer
        Dim sqlStatement As String

        sqlStatement = " Update DocumentTemplate Set CurrentAccessStaff = " & staffID & _
                       " Where TemplateID = " & tempID & " AND TemplateShopID = " & tempShopID

        Return dbUtil.sqlExecute(sqlStatement, objCnn)

    End Function

    ''' <summary>
    ''' Returns TemplateStatus and CurrentAccessStaff as one row for a known key, or an empty table
    ''' otherwise.
    ''' </summary>
    Public Shared Function GetTemplateCurrentAccessStaff(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                                           ByVal tempID As Integer, ByVal tempShopID As Integer) As DataTable
        Dim sqlStatement As String

        sqlStatement = " Select TemplateStatus, CurrentAccessStaff From DocumentTemplate " & _
                        " Where TemplateID = " & tempID & " AND TemplateShopID = " & tempShopID

        Return dbUtil.List(sqlStatement, objCnn)

    End Function

    ''' <summary>
    ''' Reports whether another template already uses this code. Cancelled templates with status 99
    ''' are not counted, and neither is the template given by tempID and tempShopID. For example,
    ''' saving template 5 of shop 1 with its own unchanged code finds no row and returns False.
    ''' </summary>
    Public Shared Function IsTemplateCodeExist(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                                        ByVal tempCode As String, _
                                        ByVal tempID As Integer, ByVal tempShopID As Integer) As Boolean
        Dim dt As DataTable
        Dim sqlStatement As String

        sqlStatement = " Select TemplateID, TemplateShopID From DocumentTemplate " & _
                       " Where TemplateCode = '" & ReplaceSuitableStringForSQL(tempCode) & "'" & _
                       "AND  TemplateStatus NOT IN (99) AND  NOT (TemplateID = " & tempID & " AND TemplateShopID = " & tempShopID & ") "

        dt = dbUtil.List(sqlStatement, objCnn)

        If dt.Rows.Count > 0 Then Return True

        Return False

    End Function

    ''' <summary>
    ''' Returns every column of each detail row and its material, excluding deleted materials,
    ''' sorted by ordering and then by detail ID.
    ''' </summary>
    Public Shared Function GetMaterialDetailFromTemplate(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                                                  ByVal templateID As Integer, ByVal templateShopID As Integer) As DataTable
        Dim sqlStatement As String

        sqlStatement = "Select * From DocumentTemplateDetail dd, Materials m Where dd.TemplateID = " & _
                       templateID & " AND dd.TemplateShopID = " & templateShopID & _
                       " AND  dd.ProductID = m.MaterialID AND m.Deleted = 0 Order By dd.TemplateDetailOrdering, dd.TemplateDetailID "

        Return dbUtil.List(sqlStatement, objCnn)

    End Function


    ''' <summary>
    ''' Replaces the inventory links of a template inside objTrans. All existing links are deleted,
    ''' and then the array is written as one multi-row insert.
    ''' </summary>
    Public Shared Function DeleteAndInsertTemplateShopLink(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                                                    ByVal objTrans As MySqlTransaction, _
                                                     ByVal templateID As Integer, ByVal templateShopID As Integer, _
                                                     ByVal invID() As Integer) As Integer
        Dim sqlStatement As String
        Dim i As Integer
        Dim sb As StringBuilder

        sqlStatement = "Delete From DocumentTemplateShopLink Where TemplateID = " & templateID & _
                       " AND TemplateShopID = " & templateShopID

        dbUtil.sqlExecute(sqlStatement, objCnn, objTrans)

        ' An empty array leaves the template with no links after the delete, so an
        ' inventory-filtered SearchDocumentTemplate no longer returns it.
        If invID.Length > 0 Then
            sb = New StringBuilder

            For i = 0 To invID.Length - 1
                ' Each ID adds one tuple plus ", ". For template 10, shop 1 and IDs 5 and 9 this
                ' gives "(10, 1, 5), (10, 1, 9), ", and the Mid call below trims the final two
                ' characters. Duplicate IDs in the array produce duplicate tuples.
                sb.Append("(" & templateID & ", " & templateShopID & ", " & invID(i) & "), ")
            Next i

            sqlStatement = sb.ToString

            sqlStatement = "Insert INTO DocumentTemplateShopLink(TemplateID, TemplateShopID, " & _
                "InventoryID) VALUES " & _
                Mid(sqlStatement, 1, Len(sqlStatement) - 2)

            Return dbUtil.sqlExecute(sqlStatement, objCnn, objTrans)
        Else

        End If

    End Function


    ''' <summary>
    ''' Returns all setting rows for one document type.
    ''' </summary>
    Public Shared Function GetDocumentTemplateSetting(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                                           ByVal docType As Integer) As DataTable

        Dim sqlStatement As String

        sqlStatement = "Select * From DocumentTemplateSetting Where DocumentTypeID = " & docType

        Return dbUtil.List(sqlStatement, objCnn)

    End Function

    ''' <summary>
    ''' Returns the settings of document types flagged IsAddReduceDoc &lt;&gt; 0 and not deleted.
    ''' DocumentType can hold several rows for one DocumentTypeID (other queries here narrow it by
    ''' ShopID, LangID and ComputerID), so the join can repeat a setting row; Distinct collapses
    ''' those copies.
    ''' </summary>
    Public Shared Function GetDocumentTemplateSettingForAddReduceDocument(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection) As DataTable

        Dim sqlStatement As String


        sqlStatement = "Select Distinct dts.* From DocumentTemplateSetting dts, DocumentType dt " & _
                       "Where dts.DocumentTypeID = dt.DocumentTypeID AND dt.IsAddReduceDoc <> 0 " & _
                       "AND dt.Deleted = 0 Order By DocumentTypeID "

        Return dbUtil.List(sqlStatement, objCnn)

    End Function

#End Region

End Class
