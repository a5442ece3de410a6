' Refreshes per-material default purchase and transfer prices, last-order totals and the status of
' one stored document, using the lines in DocDetail for a given DocumentID and ShopID. Each shared
' function reads those lines through the given CDBUtil, connection and transaction, then deletes
' and reinserts or updates matching rows in MaterialDefaultPrice, MaterialDefaultTransferPrice or
' MaterialLastOrderAmount. The price of one small unit is derived as line price times amount
' divided by the line's UnitSmallAmount. MaterialDefaultPrice's layout is read at run time: a
' missing UnitSmallAmount column is added, and its primary key decides whether rows are kept per
' large unit and per inventory. Statements are built by string concatenation, so ids and dates go
' into the SQL exactly as passed.
Imports POSMySQL

Partial Class InventorySQL
#Region "POR SQL Statement"
    ''' <summary>
    ''' Refreshes MaterialDefaultPrice from the document's lines for materials flagged
    ''' AutoUpdateMaterialPrice = 1, choosing one of two write strategies from the table's primary
    ''' key; defaultForInvID is written or matched only when InventoryID is part of that key.
    ''' </summary>
    Public Shared Function UpdateMaterialDefaultPrice(ByVal dbUtil As POSControl.CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, ByVal objTrans As MySql.Data.MySqlClient.MySqlTransaction, _
                                                      ByVal docID As Integer, ByVal docShopID As Integer, ByVal defaultForInvID As Integer) As Integer
        Dim strSQL As String
        Dim rsData As DataTable
        Dim i As Integer
        Dim matID As Integer
        Dim unitSmallPrice As Decimal
        Dim hasField As Boolean
        Dim updateWithInvID As Boolean
        Dim otherFields As String
        Dim fullList As String
        'UnitSmallAmount
        strSQL = "Show Fields From MaterialDefaultPrice "
        rsData = dbUtil.List(strSQL, objCnn, objTrans)
        hasField = False
        For i = 0 To rsData.Rows.Count - 1
            If UCase(rsData.Rows(i).Item("Field")) = UCase("UnitSmallAmount") Then
                hasField = True
                Exit For
            End If
        Next
        If hasField = False Then
            strSQL = "ALTER TABLE MaterialDefaultPrice ADD UnitSmallAmount decimal(18,4) NOT NULL DEFAULT '0' After DefaultPrice;"
            dbUtil.sqlExecute(strSQL, objCnn, objTrans)
        End If
        ' Show Keys returns one row per indexed column and only PRIMARY rows are used: a key
        ' column SelectUnitLargeID selects the per-unit branch, and a key column InventoryID makes
        ' every delete, insert and update also carry defaultForInvID.
        strSQL = "Show Keys From MaterialDefaultPrice "
        rsData = dbUtil.List(strSQL, objCnn, objTrans)
        otherFields = ""
        hasField = False
        updateWithInvID = False
        For i = 0 To rsData.Rows.Count - 1
            If rsData.Rows(i).Item("Key_name") = "PRIMARY" Then
                Select Case UCase(rsData.Rows(i).Item("Column_Name"))
                    Case UCase("SelectUnitLargeID")
                        hasField = True
                    Case UCase("InventoryID")
                        updateWithInvID = True
                        otherFields = ", InventoryID"
                End Select
            End If


        Next
        If hasField = False Then
            ' Without SelectUnitLargeID in the key a material has a single row, so this branch
            ' deletes and rewrites it; lines come sorted by material, then large unit, then ratio.
            strSQL = "Select m.MaterialID, dd.ProductPricePerUnit, dd.UnitSmallAmount, dd.ProductAmount, ur.UnitSmallRatio, " & _
             " ur.UnitSmallID, ur.UnitLargeID From DocDetail dd, Materials m, UnitRatio ur " & _
             "Where dd.ProductID = m.MaterialID AND m.AutoUpdateMaterialPrice = 1 AND dd.UnitSmallAmount <> 0 AND " & _
             " dd.UnitID = ur.UnitLargeID AND dd.ProductUnit = ur.UnitSmallID AND " & _
             " dd.DocumentID = " & docID & " AND dd.ShopID = " & docShopID & " Order by MaterialID, ur.UnitLargeID, UnitSmallRatio "
            rsData = dbUtil.List(strSQL, objCnn, objTrans)
            ' The list repeats a material that has several lines, which IN accepts; it stays empty
            ' only when no line qualifies, and the delete is then skipped because IN () is not
            ' valid SQL.
            fullList = ""
            For i = 0 To rsData.Rows.Count - 1
                fullList &= rsData.Rows(i)("MaterialID") & ", "
            Next
            If fullList <> "" Then
                fullList = Mid(fullList, 1, Len(fullList) - 2)
                strSQL = "Delete From MaterialDefaultPrice Where MaterialID IN (" & fullList & ")"
                If updateWithInvID = True Then
                    strSQL = strSQL & " AND InventoryID = " & defaultForInvID
                End If
                dbUtil.sqlExecute(strSQL, objCnn, objTrans)
            End If
            For i = 0 To rsData.Rows.Count - 1
                If rsData.Rows(i)("UnitSmallAmount") = 0 Then
                    unitSmallPrice = 0
                Else
                    ' Example: ProductPricePerUnit 120, ProductAmount 2 and UnitSmallAmount 24
                    ' give 240 / 24 = 10 as DefaultPrice, the price of one small unit.
                    unitSmallPrice = (rsData.Rows(i)("ProductPricePerUnit") * rsData.Rows(i)("ProductAmount")) / rsData.Rows(i)("UnitSmallAmount")
                End If
                ' matID starts at 0 and holds the last inserted material, so the first line of
                ' each material inserts and its later lines update; with the sort order the row
                ' ends with the values of the line having the highest UnitLargeID, then
                ' UnitSmallRatio.
                If matID <> rsData.Rows(i)("MaterialID") Then
                    strSQL = "Insert INTO MaterialDefaultPrice(MaterialID, SelectUnitLargeID, DefaultPrice, UnitSmallAmount, UnitSmallID, UnitSmallRatio" & _
                              otherFields & ") " & _
                              "VALUES(" & rsData.Rows(i)("MaterialID") & ", " & rsData.Rows(i)("UnitLargeID") & ", " & unitSmallPrice & ", " & rsData.Rows(i)("UnitSmallAmount") & ", " & rsData.Rows(i)("UnitSmallID") & ", " & rsData.Rows(i)("UnitSmallRatio")
                    If updateWithInvID = True Then
                        strSQL = strSQL & ", " & defaultForInvID
                    End If
                    strSQL = strSQL & ")"
                    matID = rsData.Rows(i)("MaterialID")
                Else
                    ' The update also rewrites SelectUnitLargeID, because here it is a plain
                    ' column that follows whichever line was processed last.
                    strSQL = "Update MaterialDefaultPrice Set SelectUnitLargeID = " & rsData.Rows(i)("UnitLargeID") & ", DefaultPrice = " & unitSmallPrice & ", UnitSmallAmount = " & rsData.Rows(i)("UnitSmallAmount") & ", UnitSmallID = " & rsData.Rows(i)("UnitSmallID") & ", UnitSmallRatio = " & rsData.Rows(i)("UnitSmallRatio") & " Where MaterialID = " & rsData.Rows(i)("MaterialID")
                    If updateWithInvID = True Then
                        strSQL = strSQL & " AND InventoryID = " & defaultForInvID
                    End If
                End If
                dbUtil.sqlExecute(strSQL, objCnn, objTrans)
            Next
        Else
            ' With SelectUnitLargeID keyed, each material keeps one row per large unit. The LEFT
            ' JOIN shows whether that row already exists. A null DefaultPrice is read as no row,
            ' so the code inserts unless the previous line wrote the same key; otherwise it updates.
            strSQL = "Select m.MaterialID, dd.ProductPricePerUnit, dd.UnitSmallAmount, dd.ProductAmount, ur.UnitSmallRatio, " & _
             " ur.UnitSmallID, ur.UnitLargeID, mp.DefaultPrice From DocDetail dd JOIN Materials m ON dd.ProductID = m.MaterialID " & _
             " JOIN UnitRatio ur ON dd.UnitID = ur.UnitLargeID AND dd.ProductUnit = ur.UnitSmallID " & _
             " LEFT OUTER JOIN MaterialDefaultPrice mp  ON mp.MaterialID = dd.ProductID AND mp.SelectUnitLargeID = dd.UnitID " & _
             If(updateWithInvID, " AND mp.InventoryID = " & defaultForInvID & " ", "") & _
             "Where  m.AutoUpdateMaterialPrice = 1 AND dd.DocumentID = " & docID & " AND dd.ShopID = " & docShopID & " AND dd.UnitSmallAmount <> 0 " & _
             "Order by MaterialID, ur.UnitLargeID, UnitSmallRatio "
            ' No delete runs in this branch, so stored prices for large units that this document
            ' does not use are kept.
            rsData = dbUtil.List(strSQL, objCnn, objTrans)
            For i = 0 To rsData.Rows.Count - 1
                If rsData.Rows(i)("UnitSmallAmount") <> 0 Then
                    ' Because the update below matches MaterialID and SelectUnitLargeID, each
                    ' large unit keeps its own price, and several lines with the same large unit
                    ' leave the one with the highest UnitSmallRatio.
                    unitSmallPrice = (rsData.Rows(i)("ProductPricePerUnit") * rsData.Rows(i)("ProductAmount")) / rsData.Rows(i)("UnitSmallAmount")
                    If IsDBNull(rsData.Rows(i)("DefaultPrice")) = False OrElse (i > 0 AndAlso CInt(rsData.Rows(i - 1)("MaterialID")) = CInt(rsData.Rows(i)("MaterialID")) AndAlso CInt(rsData.Rows(i - 1)("UnitLargeID")) = CInt(rsData.Rows(i)("UnitLargeID"))) Then
                        strSQL = "Update MaterialDefaultPrice Set DefaultPrice = " & unitSmallPrice & ", UnitSmallID = " & rsData.Rows(i)("UnitSmallID") & ", UnitSmallAmount = " & rsData.Rows(i)("UnitSmallAmount") & ", UnitSmallRatio = " & rsData.Rows(i)("UnitSmallRatio") & " Where MaterialID = " & rsData.Rows(i)("MaterialID") & " AND SelectUnitLargeID = " & rsData.Rows(i)("UnitLargeID")
                        If updateWithInvID = True Then
                            strSQL = strSQL & " AND InventoryID = " & defaultForInvID
                        End If
                    Else
                        strSQL = "Insert INTO MaterialDefaultPrice(MaterialID, SelectUnitLargeID, DefaultPrice, UnitSmallAmount, UnitSmallID, UnitSmallRatio" & _
                        otherFields & ") " & _
                                  "VALUES(" & rsData.Rows(i)("MaterialID") & ", " & rsData.Rows(i)("UnitLargeID") & ", " & unitSmallPrice & ", " & rsData.Rows(i)("UnitSmallAmount") & ", " & rsData.Rows(i)("UnitSmallID") & ", " & rsData.Rows(i)("UnitSmallRatio")
                        If updateWithInvID = True Then
                            strSQL = strSQL & ", " & defaultForInvID
                        End If
                        strSQL = strSQL & ")"
                    End If
                    dbUtil.sqlExecute(strSQL, objCnn, objTrans)
                End If
            Next
        End If
    End Function
    ''' <summary>
    ''' Writes transfer default prices from inventory invID for materials on the document; each
    ''' material gets a row for toInvID and a second row with ToInventoryID 0, both holding the same
    ''' values.
    ''' </summary>
    Public Shared Function UpdateMaterialDefaultTransferPrice(ByVal dbUtil As POSControl.CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, ByVal objTrans As MySql.Data.MySqlClient.MySqlTransaction, _
                                                      ByVal docID As Integer, ByVal docShopID As Integer, ByVal invID As Integer, ByVal toInvID As Integer) As Integer
        Dim strSQL As String
        Dim rsData As DataTable
        Dim i As Integer
        Dim matID As Integer
        Dim unitSmallPrice As Decimal
        Dim fullList As String

        strSQL = "Select m.MaterialID, dd.ProductPricePerUnit, dd.UnitSmallAmount, dd.ProductAmount, ur.UnitSmallRatio, " & _
         " ur.UnitSmallID, ur.UnitLargeID From DocDetail dd, Materials m, UnitRatio ur " & _
         "Where dd.ProductID = m.MaterialID AND m.AutoUpdateMaterialPrice = 1 AND dd.UnitSmallAmount <> 0 AND " & _
         " dd.UnitID = ur.UnitLargeID AND dd.ProductUnit = ur.UnitSmallID AND " & _
         " dd.DocumentID = " & docID & " AND dd.ShopID = " & docShopID & " Order by MaterialID, ur.UnitLargeID, UnitSmallRatio "
        rsData = dbUtil.List(strSQL, objCnn, objTrans)
        fullList = ""
        For i = 0 To rsData.Rows.Count - 1
            fullList &= rsData.Rows(i)("MaterialID") & ", "
        Next
        If fullList <> "" Then
            fullList = Mid(fullList, 1, Len(fullList) - 2)
            ' Clears both the toInvID rows and the ToInventoryID 0 rows for invID, so the two-row
            ' insert below starts with none of these materials present.
            strSQL = "Delete From MaterialDefaultTransferPrice Where MaterialID IN (" & fullList & ")" & _
                                                     " AND InventoryID = " & invID & " AND ToInventoryID IN (" & toInvID & ", 0) "
            dbUtil.sqlExecute(strSQL, objCnn, objTrans)
        End If
        For i = 0 To rsData.Rows.Count - 1
            If rsData.Rows(i)("UnitSmallAmount") = 0 Then
                unitSmallPrice = 0
            Else
                unitSmallPrice = (rsData.Rows(i)("ProductPricePerUnit") * rsData.Rows(i)("ProductAmount")) / rsData.Rows(i)("UnitSmallAmount")
            End If
            ' The first line of a material inserts and later lines update, as in
            ' UpdateMaterialDefaultPrice; the update matches both ToInventoryID values, so the
            ' pair stays identical and ends with the last line's values.
            If matID <> rsData.Rows(i)("MaterialID") Then
                ' One INSERT with two value tuples writes the toInvID row and the ToInventoryID 0
                ' row in a single statement.
                strSQL = "Insert INTO MaterialDefaultTransferPrice(MaterialID, SelectUnitLargeID, DefaultPrice, UnitSmallAmount, UnitSmallID, UnitSmallRatio, InventoryID, ToInventoryID) " & _
                          "VALUES(" & rsData.Rows(i)("MaterialID") & ", " & rsData.Rows(i)("UnitLargeID") & ", " & unitSmallPrice & ", " & rsData.Rows(i)("UnitSmallAmount") & ", " & rsData.Rows(i)("UnitSmallID") & ", " & rsData.Rows(i)("UnitSmallRatio") & ", " & invID & ", " & toInvID & "), " & _
                                "(" & rsData.Rows(i)("MaterialID") & ", " & rsData.Rows(i)("UnitLargeID") & ", " & unitSmallPrice & ", " & rsData.Rows(i)("UnitSmallAmount") & ", " & rsData.Rows(i)("UnitSmallID") & ", " & rsData.Rows(i)("UnitSmallRatio") & ", " & invID & ", 0); "
                matID = rsData.Rows(i)("MaterialID")
            Else
                strSQL = "Update MaterialDefaultTransferPrice Set SelectUnitLargeID = " & rsData.Rows(i)("UnitLargeID") & ", DefaultPrice = " & unitSmallPrice & ", UnitSmallAmount = " & rsData.Rows(i)("UnitSmallAmount") & ", UnitSmallID = " & rsData.Rows(i)("UnitSmallID") & ", UnitSmallRatio = " & rsData.Rows(i)("UnitSmallRatio") & _
                         " Where MaterialID = " & rsData.Rows(i)("MaterialID") & " AND InventoryID = " & invID & " AND ToInventoryID IN (" & toInvID & ", 0) "
            End If
            dbUtil.sqlExecute(strSQL, objCnn, objTrans)
        Next

    End Function
    ''' <summary>
    ''' Replaces the last-order totals of each product on the document, for this document type and
    ''' inventory, with per-product sums of the document's lines.
    ''' </summary>
    Public Shared Function UpdateMaterialLastOrderAmount(ByVal dbUtil As POSControl.CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, ByVal objTrans As MySql.Data.MySqlClient.MySqlTransaction, _
                                                      ByVal docID As Integer, ByVal docShopID As Integer, ByVal docTypeID As Integer, ByVal invID As Integer, ByVal docDate As String) As Integer
        Dim strSQL As String
        Dim rsData As DataTable
        Dim i As Integer
        Dim allProductID As String

        strSQL = "Select Distinct ProductID From DocDetail Where DocumentID = " & docID & " AND ShopID = " & docShopID
        rsData = dbUtil.List(strSQL, objCnn, objTrans)
        allProductID = ""
        For i = 0 To rsData.Rows.Count - 1
            allProductID = allProductID & rsData.Rows(i)("ProductID") & ", "
        Next
        ' When the document has no lines, -1 keeps the IN clause valid SQL, and the INSERT ...
        ' SELECT below adds nothing because the same DocDetail filter returns no rows.
        If allProductID <> "" Then
            allProductID = Mid(allProductID, 1, Len(allProductID) - 2)
        Else
            allProductID = "-1"
        End If
        strSQL = "Delete From MaterialLastOrderAmount Where DocumentTypeID = " & docTypeID & " AND InventoryID = " & invID & " AND MaterialID IN (" & allProductID & ") "
        dbUtil.sqlExecute(strSQL, objCnn, objTrans)
        ' Group By folds lines of one product into one row, e.g. lines of 10 and 5 small units
        ' store UnitSmallAmount 15; docDate is concatenated as is, so it must arrive written as an
        ' SQL literal or expression, and every inserted row gets that same date.
        strSQL = "Insert INTO MaterialLastOrderAmount(MaterialID, InventoryID, DocumentTypeID, UnitSmallAmount, MaterialNetPrice, " & _
          " MaterialVAT, MaterialLastDate) " & _
          "Select ProductID, " & invID & ", " & docTypeID & ", Sum(UnitSmallAmount), Sum(ProductNetPrice), Sum(ProductTax), " & _
          docDate & " From DocDetail Where DocumentID = " & docID & " AND ShopID = " & docShopID & " Group By ProductID "
        dbUtil.sqlExecute(strSQL, objCnn, objTrans)
    End Function
    ''' <summary>
    ''' Overwrites price, tax, tax type and net price on every line of the document whose ProductID
    ''' is materialID, all with the given values and without recomputing any of them.
    ''' </summary>
    Public Shared Function UpdateDocDetailPricePerUnitFromPrefinishMaterial(ByVal dbUtil As POSControl.CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, ByVal objTrans As MySql.Data.MySqlClient.MySqlTransaction, _
                                                  ByVal docID As Integer, ByVal docShopID As Integer, ByVal materialID As Integer, _
                                                      ByVal pricePerUnit As Decimal, ByVal taxType As Integer, ByVal productTax As Decimal, ByVal netPrice As Decimal) As Integer
        Dim strSQL As String
        strSQL = "Update DocDetail Set ProductPricePerUnit = " & pricePerUnit & ", ProductTax = " & productTax & ", ProductTaxType = " & taxType & ", ProductNetPrice = " & netPrice & " Where DocumentID = " & docID & " AND ShopID = " & _
                        docShopID & " AND ProductID = " & materialID
        dbUtil.sqlExecute(strSQL, objCnn, objTrans)

    End Function
    ''' <summary>
    ''' Sets the document's DocumentStatus to 4 and its UpdateDate and clears both export flags to
    ''' 0; updateDate is concatenated unquoted, so the caller must pass a ready SQL value.
    ''' </summary>
    Public Shared Function FinishDocument(ByVal dbUtil As POSControl.CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, ByVal objTrans As MySql.Data.MySqlClient.MySqlTransaction, _
                                                      ByVal docID As Integer, ByVal docShopID As Integer, ByVal updateDate As String, _
                                                      ByVal hasIsUpdateDocDetail As Boolean) As Integer
        Dim strSQL As String
        Dim updateString As String
        ' IsUpdateDocDetail is reset to 0 only when hasIsUpdateDocDetail is True; otherwise the
        ' statement does not name that column at all.
        If hasIsUpdateDocDetail = True Then
            updateString = ", IsUpdateDocDetail = 0 "
        Else
            updateString = ""
        End If
        strSQL = "Update Document Set DocumentStatus = 4, UpdateDate = " & updateDate & ", " & _
               "AlreadyExportToHQ = 0, AlreadyExportToBranch = 0 " & updateString & "Where DocumentID = " & docID & " AND ShopID = " & docShopID
        dbUtil.sqlExecute(strSQL, objCnn, objTrans)
    End Function
#End Region
End Class
