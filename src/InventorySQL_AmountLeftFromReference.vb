' Builds the detail lines of a new document from what is still left on a referenced document, and
' also reports that remaining quantity for display. Both public functions stage rows in per-user
' work tables whose names end with createBy. The referenced document's detail quantities go in as
' positive rows, and the summed quantities of the other referencing documents (statuses 0 and 99
' excluded) go in negated. Grouping then keeps only materials whose total stays above zero. The
' transactional builder splits each material's remainder into packages, largest unit ratio first,
' and writes every line through InsertDocDetailFromReferenceDocument into DocDetailTemp; the
' lookup function instead rewrites the referenced document's own detail table to the remaining
' amounts and returns it.
Imports System.Data.SqlClient
Imports System.Globalization
Imports pRoMiSeUtil.pRoMiSeUtil
Imports POSTypeClass
Imports POSDBSQLFront.POSSQLFront
Imports POSTypeClass.POSTypeUtility
Imports POSTypeClass.docDetailClass
Imports POSDBSQLFront.POSSQLFront.posData
Imports POSTypeClass.nonDocEntity
Imports POSMySQL.POSControl
Imports MySql.Data.MySqlClient
Imports POSInventoryLangModule
Imports clsGenerateSQLStatment
Imports POSMySQL.POSSQLCommand
Imports POSMySQL.POSMySQLFront.posData
Imports POSMySQL.POSMySQLFront
Imports POSInventoryJALLABEXModule.docDetailClass

Partial Class InventorySQL

#Region "Document"
    ''' <summary>
    ''' Creates the header through CreateNewDocument, then writes one DocDetailTemp line per package
    ''' of remaining quantity, all on the caller's connection and transaction. The work tables
    ''' DocDetailReferFrom and DocDetailAmountLeft carry createBy as a suffix, so different users
    ''' get separate tables. They are dropped before use to clear any left by an interrupted call,
    ''' and dropped again before UpdateCompareSmallAmountInDocDetailWhenApproveDocument runs on the
    ''' new document.
    ''' </summary>
    Public Shared Function CreateNewDocumentFromReferedDocumentOld(ByVal dbUtil As CDBUtil, _
                                                                ByVal objCnn As MySqlConnection, _
                                                                ByVal objTrans As MySqlTransaction, _
                                                                ByVal dtDocumentField As DataTable, _
                                                                ByVal dtDocDetailField As DataTable, _
                                                                ByVal newDocID As Integer, _
                                                                ByVal docShopID As Integer, _
                                                                ByVal productLevelID As Integer, _
                                                                ByVal toInvID As Integer, _
                                                                ByVal fromInvID As Integer, _
                                                                ByVal docTypeID As Integer, _
                                                                ByVal docStatus As Integer, _
                                                                ByVal documentNote As String, _
                                                                ByVal createDate As String, _
                                                                ByVal createBy As Integer, _
                                                                ByVal docRefID As Integer, _
                                                                ByVal docRefShopID As Integer, _
                                                                ByVal docRefForm As Document_Data.DocumentFormType, _
                                                                ByVal docBatchID As Integer, _
                                                                ByVal docBatchShopID As Integer, _
                                                                ByVal hasTocalculatePrice As Boolean) As Integer

        ' Whether the detail field table has SupplierMaterialCode decides if SupplierMaterialCode
        ' and DeliveryCost travel through the work tables; InsertDocDetailFromReferenceDocument
        ' repeats the same check, so the columns it writes match the values read here.
        Dim hasSupplierMaterialCode As Boolean = DocumentUtil.HasFieldInDataTable(dtDocDetailField, "SupplierMaterialCode")
        Dim hasDeliveryCost As Boolean
        If hasSupplierMaterialCode = True Then
            hasDeliveryCost = True
        Else
            hasDeliveryCost = False
        End If

        ' ExtraValue1 likewise gates the whole DeliveryCost2, ExtraValue and ExtraText group at
        ' once.
        Dim hasExtraValue1 As Boolean = DocumentUtil.HasFieldInDataTable(dtDocDetailField, "ExtraValue1")
        Dim hasDeliveryCost2 As Boolean
        If hasExtraValue1 = True Then
            hasDeliveryCost2 = True
        Else
            hasDeliveryCost2 = False
        End If

        ' The header is written with the reference and batch IDs before any detail line; every
        ' line inserted below is keyed to the same newDocID and docShopID.
        CreateNewDocument(dbUtil, objCnn, objTrans, dtDocumentField, newDocID, docShopID, productLevelID, toInvID, fromInvID, docTypeID, docStatus, docRefID, docRefShopID, docBatchID, docBatchShopID, documentNote, createDate, createBy)

        ' Clears a table of the same name that an earlier call by this user may have left behind.
        Dim strSql As String = "Drop Table If Exists DocDetailReferFrom" & createBy & ";"
        dbUtil.sqlExecute(strSql, objCnn, objTrans)

        ' Two lists grow in step: strDocDetailAllColumn holds column definitions for the CREATE
        ' statements, and strDocDetailInsertColumn holds the same names for INSERT and SELECT
        ' lists. Both start with a space, and every added part begins with a comma, so they append
        ' straight after the fixed columns.
        Dim strDocDetailAllColumn As String = " "
        Dim strDocDetailInsertColumn As String = " "
        If hasDeliveryCost = True Then
            strDocDetailAllColumn = strDocDetailAllColumn & ", SupplierMaterialCode varchar(50) NULL, DeliveryCost decimal(18,4) "
            strDocDetailInsertColumn = strDocDetailInsertColumn & ", SupplierMaterialCode, DeliveryCost "
        End If
        If hasDeliveryCost2 = True Then
            strDocDetailAllColumn = strDocDetailAllColumn & ", DeliveryCost2 decimal(18,4), ExtraValue1 decimal(18,4), ExtraValue2 decimal(18,4), ExtraValue3 decimal(18,4), ExtraValue4 decimal(18,4), ExtraValue5 decimal(18,4), ExtraText1 varchar(200), ExtraText2 varchar(200), ExtraText3 varchar(200), ExtraText4 varchar(200), ExtraText5 varchar(200) "
            strDocDetailInsertColumn = strDocDetailInsertColumn & ", DeliveryCost2, ExtraValue1, ExtraValue2, ExtraValue3, ExtraValue4, ExtraValue5, ExtraText1, ExtraText2, ExtraText3, ExtraText4, ExtraText5 "
        End If

        strSql = "Create Table If Not Exists DocDetailReferFrom" & createBy & " (MaterialID int NOT NULL, MaterialSmallAmount decimal(18,4), MaterialNetPrice decimal(18,4), " & _
                    " OriginalSmallAmount decimal(18,4), MaterialTax decimal(18,4), MaterialTaxType tinyint NOT NULL, " & _
                    " UnitSmallID int NOT NULL" & strDocDetailAllColumn & "); "
        dbUtil.sqlExecute(strSql, objCnn, objTrans)

        ' Copies the referenced document's lines as positive quantities. UnitSmallAmount fills
        ' both MaterialSmallAmount and OriginalSmallAmount, so the original quantity survives
        ' after consumed quantities are subtracted.
        strSql = "Insert INTO DocDetailReferFrom" & createBy & "(MaterialID, MaterialSmallAmount, MaterialNetPrice, OriginalSmallAmount, " & _
                    " MaterialTax, MaterialTaxType, UnitSmallID" & strDocDetailInsertColumn & ") " & _
                    "Select ProductID, UnitSmallAmount, ProductNetPrice, UnitSmallAmount, ProductTax, ProductTaxType, ProductUnit " & strDocDetailInsertColumn & _
                    "From DocDetail Where DocumentID = " & docRefID & " AND ShopID = " & docRefShopID
        dbUtil.sqlExecute(strSql, objCnn, objTrans)

        'sau do lay tong so da refer tu cac document trai phieu nay 
        strSql = "Insert INTO DocDetailReferFrom" & createBy & "(MaterialID, MaterialSmallAmount, MaterialNetPrice, OriginalSmallAmount, " &
                             " MaterialTax, MaterialTaxType, UnitSmallID" & strDocDetailInsertColumn & ") " &
                             "Select dd.ProductID, - Sum(dd.UnitSmallAmount), - Sum(dd.ProductNetPrice), 0, - Sum(ProductTax), " &
                             " ProductTaxType, ProductUnit " & strDocDetailInsertColumn &
                             "From Document d, DocDetail dd Where d.DocumentIDRef = " & docRefID & " AND d.DocIDRefShopID = " & docRefShopID &
                             " AND  d.DocumentID = dd.DocumentID AND dd.ShopID = d.ShopID AND d.DocumentStatus NOT IN (0,99) " &
                             "Group by dd.ProductID, dd.ProductTaxType, dd.ProductUnit "
        ' The INSERT above adds, per product, tax type and unit, the negated sums of amount, net
        ' price and tax over every document that references the same document, skipping
        ' DocumentStatus 0 and 99. OriginalSmallAmount is 0 on these rows, so its sum stays the
        ' referenced quantity. Example: 100 ordered and 30 taken by another document give rows
        ' +100 and -30.
        dbUtil.sqlExecute(strSql, objCnn, objTrans)

        ' Second per-user work table, holding one aggregated row per material, tax type and unit.
        strSql = "Drop Table If Exists DocDetailAmountLeft" & createBy & ";"
        dbUtil.sqlExecute(strSql, objCnn, objTrans)

        ' Same column layout as DocDetailReferFrom, so the grouped SELECT below can insert by
        ' position without a column list.
        strSql = "Create Table If Not Exists DocDetailAmountLeft" & createBy & " (MaterialID int NOT NULL, MaterialSmallAmount decimal(18,4), MaterialNetPrice decimal(18,4), " & _
                    "OriginalSmallAmount decimal(18,4),  MaterialTax decimal(18,4), MaterialTaxType tinyint NOT NULL, UnitSmallID int NOT NULL" & strDocDetailAllColumn & "); "
        dbUtil.sqlExecute(strSql, objCnn, objTrans)

        ' The list is rebuilt as Max() aggregates because the next SELECT groups rows; Max picks
        ' one value per group for these columns, which are not summed.
        strDocDetailInsertColumn = " "
        If hasDeliveryCost = True Then
            strDocDetailInsertColumn = strDocDetailInsertColumn & ", Max(SupplierMaterialCode), Max(DeliveryCost) "
        End If
        If hasDeliveryCost2 = True Then
            strDocDetailInsertColumn = strDocDetailInsertColumn & ", Max(DeliveryCost2), Max(ExtraValue1), Max(ExtraValue2), Max(ExtraValue3), Max(ExtraValue4), " & _
                            " Max(ExtraValue5), Max(ExtraText1), Max(ExtraText2), Max(ExtraText3), Max(ExtraText4), Max(ExtraText5) "
        End If
        ' Sums the positive and negated rows per material, tax type and unit, and Having drops
        ' materials that are fully used or overdrawn. In the example, 100 - 30 leaves 70, with
        ' OriginalSmallAmount still 100.
        strSql = "Insert INTO DocDetailAmountLeft" & createBy & " Select MaterialID, Sum(MaterialSmallAmount), Sum(MaterialNetPrice), " & _
                    "Sum(OriginalSmallAmount), Sum(MaterialTax), MaterialTaxType, " & _
                    " UnitSmallID " & strDocDetailInsertColumn & "From DocDetailReferFrom" & createBy & " Group by MaterialID, MaterialTaxType, UnitSmallID Having Sum(MaterialSmallAmount) > 0 "

        dbUtil.sqlExecute(strSql, objCnn, objTrans)

        ' Rebuilt again with the dal alias so the optional columns are qualified in the join
        ' below.
        strDocDetailAllColumn = " "
        If hasDeliveryCost = True Then
            strDocDetailAllColumn = strDocDetailAllColumn & ", dal.SupplierMaterialCode, dal.DeliveryCost "
        End If
        If hasDeliveryCost2 = True Then
            strDocDetailAllColumn = strDocDetailAllColumn & ", dal.DeliveryCost2, dal.ExtraValue1, dal.ExtraValue2, dal.ExtraValue3, dal.ExtraValue4, dal.ExtraValue5, " & _
                            " dal.ExtraText1, dal.ExtraText2, dal.ExtraText3, dal.ExtraText4, dal.ExtraText5 "
        End If
        ' Joins every unit ratio defined for a material's small unit, giving one row per available
        ' large unit. Sorting by UnitSmallRatio descending puts each material's largest package
        ' first, which the greedy split below depends on; MaterialID leads the sort, so the rows
        ' of one material stay together.
        strSql = "Select dal.MaterialID, MaterialSmallAmount, MaterialNetPrice, dal.OriginalSmallAmount, MaterialTax, MaterialTaxType, " & _
                    " dal.UnitSmallID, ur.UnitSmallRatio, ur.UnitLargeRatio, ul.UnitLargeID, ul.UnitLargeName " & strDocDetailAllColumn & _
                    "From DocDetailAmountLeft" & createBy & " dal, UnitRatio ur, UnitLarge ul Where dal.UnitSmallID = ur.UnitSmallID " & _
                    "AND ur.UnitLargeID = ul.UnitLargeID Order by dal.MaterialID, dal.MaterialTaxType, ur.UnitSmallRatio DESC "
        Dim dtbCurrentAmount As DataTable = dbUtil.List(strSql, objCnn, objTrans)

        Dim materialID, j As Integer
        Dim materialTaxType As Integer
        Dim docDetailID As Integer
        Dim amountSmallQuantity, roundAmountSmallQuantity As Decimal
        Dim currentSmallAmount, smallAmount, pricePerUnit As Decimal
        Dim convertRatio, materialAmount, largeNetPrice, largeTax, smallNetPrice, smallProductTax, originalQuantity As Decimal
        Dim unitSmallID, unitLargeID As Integer
        Dim unitLargeName As String

        Dim supplierMaterialCode As String
        Dim deliveryCost As Decimal
        Dim deliveryCost2 As Decimal
        Dim extraValue1, extraValue2, extraValue3, extraValue4, extraValue5 As Decimal
        Dim extraText1, extraText2, extraText3, extraText4, extraText5 As String

        ' j is also moved inside the Do loop: it walks every row of one material, and the group
        ' flush steps it back by one so that Next lands on the next material's first row.
        For j = 0 To dtbCurrentAmount.Rows.Count - 1
            ' Amount, price, tax and unit values are read once from the group's first row and
            ' apply to the whole material; later rows only supply their ratio and large unit.
            materialID = CType(dtbCurrentAmount.Rows(j)("MaterialID"), Integer)
            materialTaxType = CType(dtbCurrentAmount.Rows(j)("MaterialTaxType"), Integer)
            currentSmallAmount = CType(dtbCurrentAmount.Rows(j)("MaterialSmallAmount"), Decimal)
            ' roundAmountSmallQuantity is the part not yet packed and shrinks as each unit takes
            ' its whole packages, while currentSmallAmount stays the full remainder for sharing
            ' out price and tax.
            roundAmountSmallQuantity = currentSmallAmount
            smallNetPrice = CType(dtbCurrentAmount.Rows(j)("MaterialNetPrice"), Decimal)
            smallProductTax = CType(dtbCurrentAmount.Rows(j)("MaterialTax"), Decimal)
            originalQuantity = CType(dtbCurrentAmount.Rows(j)("OriginalSmallAmount"), Decimal)
            unitSmallID = CType(dtbCurrentAmount.Rows(j)("UnitSmallID"), Integer)
            ' Per-material resets; unitLargeID 0 means no line has been inserted yet for this
            ' material.
            unitLargeID = 0
            largeNetPrice = 0
            largeTax = 0
            unitLargeName = ""
            pricePerUnit = 0

            ' A NULL SupplierMaterialCode becomes an empty string, and without the column both
            ' values are blank.
            If hasDeliveryCost = False Then
                deliveryCost = 0
                supplierMaterialCode = ""
            Else
                deliveryCost = CType(dtbCurrentAmount.Rows(j)("DeliveryCost"), Decimal)
                If IsDBNull(dtbCurrentAmount.Rows(j)("SupplierMaterialCode")) = False Then
                    supplierMaterialCode = CType(dtbCurrentAmount.Rows(j)("SupplierMaterialCode"), String)
                Else
                    supplierMaterialCode = ""
                End If
            End If

            ' Texts are cleared per material so that a NULL does not keep the previous material's
            ' text.
            extraText1 = ""
            extraText2 = ""
            extraText3 = ""
            extraText4 = ""
            extraText5 = ""
            If hasDeliveryCost2 = False Then
                deliveryCost2 = 0
                extraValue1 = 0
                extraValue2 = 0
                extraValue3 = 0
                extraValue4 = 0
                extraValue5 = 0
            Else
                deliveryCost2 = CType(dtbCurrentAmount.Rows(j)("DeliveryCost2"), Decimal)
                extraValue1 = CType(dtbCurrentAmount.Rows(j)("ExtraValue1"), Decimal)
                extraValue2 = CType(dtbCurrentAmount.Rows(j)("ExtraValue2"), Decimal)
                extraValue3 = CType(dtbCurrentAmount.Rows(j)("ExtraValue3"), Decimal)
                extraValue4 = CType(dtbCurrentAmount.Rows(j)("ExtraValue4"), Decimal)
                extraValue5 = CType(dtbCurrentAmount.Rows(j)("ExtraValue5"), Decimal)
                If IsDBNull(dtbCurrentAmount.Rows(j)("ExtraText1")) = False Then
                    extraText1 = CType(dtbCurrentAmount.Rows(j)("ExtraText1"), String)
                End If
                If IsDBNull(dtbCurrentAmount.Rows(j)("ExtraText2")) = False Then
                    extraText2 = CType(dtbCurrentAmount.Rows(j)("ExtraText2"), String)
                End If
                If IsDBNull(dtbCurrentAmount.Rows(j)("ExtraText3")) = False Then
                    extraText3 = CType(dtbCurrentAmount.Rows(j)("ExtraText3"), String)
                End If
                If IsDBNull(dtbCurrentAmount.Rows(j)("ExtraText4")) = False Then
                    extraText4 = CType(dtbCurrentAmount.Rows(j)("ExtraText4"), String)
                End If
                If IsDBNull(dtbCurrentAmount.Rows(j)("ExtraText5")) = False Then
                    extraText5 = CType(dtbCurrentAmount.Rows(j)("ExtraText5"), String)
                End If
            End If

            ' The condition holds until the flush, and the loop leaves through Exit Do. When j
            ' reaches Rows.Count, nextMaterialID -1 forces the last material to be flushed.
            Do While dtbCurrentAmount.Rows.Count >= j
                Dim nextMaterialID As Integer
                If j = dtbCurrentAmount.Rows.Count Then
                    nextMaterialID = -1
                Else
                    nextMaterialID = CType(dtbCurrentAmount.Rows(j)("MaterialID"), Integer)
                End If
                ' At a group boundary, any quantity left after the whole-package split is handled
                ' using row j - 1, which holds the material's smallest ratio.
                If nextMaterialID <> materialID Then
                    'Day la vat tu khac, insert vat tu quy doi trong so luong da lay la nhiu nhat
                    If roundAmountSmallQuantity > 0 Then
                        ' If the last row's large unit differs from the last inserted line's unit,
                        ' or nothing was inserted, the leftover becomes a new fractional line in
                        ' the smallest unit. Example: 50 left with ratios 24 and 6 gives 2
                        ' packages of 24, none of 6, then a line of 2 / 6 = 0.3333… packages with
                        ' small amount 2. With 10 left and ratio 24 only, the line is 10 / 24.
                        If unitLargeID <> dtbCurrentAmount.Rows(j - 1)("UnitLargeID") Then
                            convertRatio = CType(dtbCurrentAmount.Rows(j - 1)("UnitSmallRatio") / dtbCurrentAmount.Rows(j - 1)("UnitLargeRatio"), Decimal)
                            amountSmallQuantity = CType(roundAmountSmallQuantity / convertRatio, Decimal)
                            If amountSmallQuantity > 0 Then
                                materialAmount = amountSmallQuantity
                                smallAmount = roundAmountSmallQuantity
                                unitLargeID = CType(dtbCurrentAmount.Rows(j - 1)("UnitLargeID"), Integer)
                                unitLargeName = CType(dtbCurrentAmount.Rows(j - 1)("UnitLargeName"), String)
                                If hasTocalculatePrice = True Then
                                    ' Net price and tax are shares of the material's remaining
                                    ' totals in proportion to smallAmount over currentSmallAmount.
                                    ' Example: remaining net 700 for 70 small units gives a
                                    ' 48-unit line a net price of 480.
                                    largeNetPrice = (smallAmount * smallNetPrice) / currentSmallAmount
                                    largeTax = (smallAmount * smallProductTax) / currentSmallAmount
                                    ' Tax types 0 and 2 put tax into the per-unit price, and type
                                    ' 1 uses net only; any other type leaves pricePerUnit as it
                                    ' was, which is 0 at the start of each material.
                                    Select Case materialTaxType
                                        Case 0, 2
                                            pricePerUnit = (largeNetPrice + largeTax) / materialAmount
                                        Case 1
                                            pricePerUnit = largeNetPrice / materialAmount
                                    End Select
                                End If
                                docDetailID = docDetailID + 1
                                InsertDocDetailFromReferenceDocument(dbUtil, objCnn, objTrans, dtDocDetailField, docRefForm, newDocID, docShopID, _
                                                                     docDetailID, materialID, unitSmallID, unitLargeID, unitLargeName, pricePerUnit, largeTax, _
                                                                     materialTaxType, materialAmount, smallAmount, originalQuantity, largeNetPrice, _
                                                                     supplierMaterialCode, deliveryCost, deliveryCost2, extraValue1, extraValue2, extraValue3, _
                                                                     extraValue4, extraValue5, extraText1, extraText2, extraText3, extraText4, extraText5)

                            End If
                        Else
                            'Trung voi don vi trong bang, cap nhat truc tiep khong can insert
                            smallAmount = amountSmallQuantity * convertRatio + roundAmountSmallQuantity
                            ' Same unit as the last inserted line: amountSmallQuantity and
                            ' convertRatio still hold that line's package count and ratio, so the
                            ' leftover is merged into it. Example: 50 left with only ratio 24
                            ' gives 2 packages and 2 over, and the line becomes 2 × 24 + 2 = 50
                            ' small units, or 50 / 24 = 2.0833… packages.
                            materialAmount = smallAmount / convertRatio
                            If hasTocalculatePrice = True Then
                                largeNetPrice = (smallAmount * smallNetPrice) / currentSmallAmount
                                largeTax = (smallAmount * smallProductTax) / currentSmallAmount
                            End If
                            ' docDetailID still numbers the last line inserted, which is the one
                            ' rewritten here.
                            UpdateDocDetailFromReferenceDocument(dbUtil, objCnn, objTrans, newDocID, docShopID, docDetailID, largeTax, materialAmount, smallAmount, largeNetPrice)
                        End If
                    End If
                    ' Steps back so that Next advances to the row the Do loop just found to be a
                    ' new material.
                    j = j - 1
                    Exit Do
                End If

                ' Whole-package step for the current unit row. Once the remainder reaches 0, later
                ' rows of the material insert nothing until the boundary.
                If roundAmountSmallQuantity > 0 Then
                    convertRatio = CType(dtbCurrentAmount.Rows(j)("UnitSmallRatio") / dtbCurrentAmount.Rows(j)("UnitLargeRatio"), Decimal)
                    ' The quotient is truncated to whole units, and Mod keeps any fraction in the
                    ' remainder. For example, 50 left at ratio 24 gives 2
                    ' units (48 small) with 2 carried.
                    amountSmallQuantity = Decimal.Truncate(roundAmountSmallQuantity / convertRatio)
                    roundAmountSmallQuantity = CType(roundAmountSmallQuantity Mod convertRatio, Decimal)
                    If amountSmallQuantity > 0 Then
                        materialAmount = amountSmallQuantity
                        ' smallAmount counts only the small units covered by whole packages (48 in
                        ' the existing example), not the full remainder.
                        smallAmount = CType(amountSmallQuantity * convertRatio, Decimal)
                        unitLargeID = CType(dtbCurrentAmount.Rows(j)("UnitLargeID"), Integer)
                        unitLargeName = CType(dtbCurrentAmount.Rows(j)("UnitLargeName"), String)
                        If hasTocalculatePrice = True Then
                            largeNetPrice = (smallAmount * smallNetPrice) / currentSmallAmount
                            largeTax = (smallAmount * smallProductTax) / currentSmallAmount
                            Select Case materialTaxType
                                Case 0, 2
                                    pricePerUnit = (largeNetPrice + largeTax) / materialAmount
                                Case 1
                                    pricePerUnit = largeNetPrice / materialAmount
                            End Select
                        End If
                        docDetailID = docDetailID + 1
                        InsertDocDetailFromReferenceDocument(dbUtil, objCnn, objTrans, dtDocDetailField, docRefForm, newDocID, docShopID, _
                                                             docDetailID, materialID, unitSmallID, unitLargeID, unitLargeName, pricePerUnit, largeTax, _
                                                             materialTaxType, materialAmount, smallAmount, originalQuantity, largeNetPrice, _
                                                             supplierMaterialCode, deliveryCost, deliveryCost2, extraValue1, extraValue2, extraValue3, _
                                                             extraValue4, extraValue5, extraText1, extraText2, extraText3, extraText4, extraText5)
                    End If
                End If
                j = j + 1
            Loop
        Next

        ' Work tables are removed before the final step, so nothing of them outlives the call when
        ' it completes.
        strSql = "Drop Table If Exists DocDetailReferFrom" & createBy & ";"
        dbUtil.sqlExecute(strSql, objCnn, objTrans)

        strSql = "Drop Table If Exists DocDetailAmountLeft" & createBy & ";"
        dbUtil.sqlExecute(strSql, objCnn, objTrans)

        ' Runs on the new document after all its lines exist, inside the same transaction.
        UpdateCompareSmallAmountInDocDetailWhenApproveDocument(dbUtil, objCnn, objTrans, newDocID, docShopID, True, docRefForm)
    End Function

    ''' <summary>
    ''' Returns the referenced document's detail rows rewritten to what is still unconsumed, one row
    ''' per product, without creating a document. It uses the same per-user work table name as the
    ''' builder but runs on objCnn without a transaction, and it tracks only quantity per product
    ''' and small unit.
    ''' </summary>
    Public Shared Function GetDocumentDetailAmountLeftFromReferedDocument(ByVal dbUtil As CDBUtil, _
                                                                          ByVal objCnn As MySqlConnection, _
                                                                          ByVal docRefID As Integer, _
                                                                          ByVal docRefShopID As Integer, _
                                                                          ByVal createBy As Integer) As DataTable
        'thuc hien copy trruc tiep du lieu tu bao gia sang va sau do lay tong so da refer tu cac document trai phieu nay


        Dim strSql As String = "Drop Table If Exists DocDetailReferFrom" & createBy & ";"
        dbUtil.sqlExecute(strSql, objCnn)

        ' Reduced layout: only product, quantity and small unit are needed here.
        strSql = "Create Table If Not Exists DocDetailReferFrom" & createBy & " (MaterialID int NOT NULL, MaterialSmallAmount decimal(18,4), UnitSmallID int NOT NULL); "
        dbUtil.sqlExecute(strSql, objCnn)

        strSql = "Insert INTO DocDetailReferFrom" & createBy & "(MaterialID, MaterialSmallAmount, UnitSmallID) " & _
                             "Select ProductID, UnitSmallAmount, ProductUnit " & _
                             "From DocDetail Where DocumentID = " & docRefID & " AND ShopID = " & docRefShopID
        dbUtil.sqlExecute(strSql, objCnn)

        ' Negated sums from the referencing documents, excluding statuses 0 and 99, as in the
        ' builder. No column list is given, so the SELECT order must match the table's three
        ' columns.
        strSql = "Insert INTO DocDetailReferFrom" & createBy & " Select dd.ProductID, - Sum(dd.UnitSmallAmount), ProductUnit " & _
                             "From Document d, DocDetail dd Where d.DocumentIDRef = " & docRefID & " AND d.DocIDRefShopID = " & docRefShopID & _
                             " AND  d.DocumentID = dd.DocumentID AND dd.ShopID = d.ShopID AND d.DocumentStatus NOT IN (0,99) " & _
                             "Group by dd.ProductID, dd.ProductUnit "
        dbUtil.sqlExecute(strSql, objCnn)

        ' Remaining small amount per product and unit; fully consumed products do not appear.
        strSql = "Select MaterialID, Sum(MaterialSmallAmount) as CurrentUnitSmallAmount, UnitSmallID " & _
                    "From DocDetailReferFrom" & createBy & " Group by MaterialID, UnitSmallID Having Sum(MaterialSmallAmount) > 0 "
        Dim dtbAmountLeft As DataTable = dbUtil.List(strSql, objCnn)

        ' The referenced document's own detail rows serve as the template: their columns are kept
        ' and only the amounts are overwritten.
        Dim dtbDocuDetail As DataTable = GetDocumentDetail(dbUtil, objCnn, docRefID, docRefShopID, False)

        Dim intJ As Integer

        Dim rowcontaint() As DataRow
        Dim dcRatio As Decimal

        ' The For bound is evaluated once, but rows are removed inside the loop. The guard below
        ' therefore stops the loop once intJ passes the shrinking row count, and each removal
        ' steps intJ back to revisit the row that shifted into its place.
        For intJ = 0 To dtbDocuDetail.Rows.Count - 1
            If intJ >= dtbDocuDetail.Rows.Count Then Exit For
            ' Matches on ProductID only; when a product has remainders under more than one small
            ' unit, the first returned row is used.
            rowcontaint = dtbAmountLeft.Select("MaterialID = " & dtbDocuDetail.Rows(intJ)("ProductID"))
            ' Products with nothing left are dropped from the result.
            If rowcontaint.Length = 0 Then
                dtbDocuDetail.Rows.RemoveAt(intJ)
                intJ = intJ - 1
            Else
                ' A zero ProductAmount is replaced by 1 before it is used as a divisor.
                If dtbDocuDetail.Rows(intJ)("ProductAmount") = 0 Then dtbDocuDetail.Rows(intJ)("ProductAmount") = 1
                ' dcRatio is the original row's UnitSmallAmount divided by its ProductAmount;
                ' ProductAmount then becomes the remaining small amount multiplied by dcRatio.
                dcRatio = CType(dtbDocuDetail.Rows(intJ)("UnitSmallAmount") / dtbDocuDetail.Rows(intJ)("ProductAmount"), Decimal)
                dtbDocuDetail.Rows(intJ)("UnitSmallAmount") = rowcontaint(0)("CurrentUnitSmallAmount")
                dtbDocuDetail.Rows(intJ)("ProductAmount") = rowcontaint(0)("CurrentUnitSmallAmount") * dcRatio
                Dim k As Integer
                ' Later rows of the same product are removed, so the product keeps one row
                ' carrying its whole remainder; k is stepped back after each removal and stopped
                ' at the new row count.
                For k = intJ + 1 To dtbDocuDetail.Rows.Count - 1
                    If k = dtbDocuDetail.Rows.Count Then Exit For
                    If dtbDocuDetail.Rows(k)("ProductID") = dtbDocuDetail.Rows(intJ)("ProductID") Then
                        dtbDocuDetail.Rows.RemoveAt(k)
                        k = k - 1
                    End If
                Next
            End If
        Next

        ' The work table is dropped before the modified detail table is returned.
        strSql = "Drop Table If Exists DocDetailReferFrom" & createBy & ";"
        dbUtil.sqlExecute(strSql, objCnn)
        Return dtbDocuDetail
    End Function

    ''' <summary>
    ''' Writes one detail line into DocDetailTemp with a single string-built INSERT on the given
    ''' transaction. Decimals are formatted with InvariantCulture so the SQL gets a period as the
    ''' decimal separator whatever the thread culture. Strings pass through
    ''' ReplaceSuitableStringForSQL and are wrapped in single quotes.
    ''' </summary>
    Private Shared Function InsertDocDetailFromReferenceDocument(ByVal dbUtil As CDBUtil, _
                                            ByVal objCnn As MySqlConnection, _
                                            ByVal objTrans As MySqlTransaction, _
                                            ByVal dtDocDetailField As DataTable, _
                                            ByVal docRefForm As Document_Data.DocumentFormType, _
                                            ByVal docID As Integer, _
                                            ByVal docShopID As Integer, _
                                            ByVal newDocDetailID As Integer, _
                                            ByVal materialID As Integer, _
                                            ByVal unitSmallID As Integer, _
                                            ByVal unitLargeID As Integer, _
                                            ByVal unitName As String, _
                                            ByVal pricePerUnit As Decimal, _
                                            ByVal materialTax As Decimal, _
                                            ByVal materialTaxType As Integer, _
                                            ByVal materialAmount As Decimal, _
                                            ByVal materialSmallAmount As Decimal, _
                                            ByVal originalSmallAmount As Decimal, _
                                            ByVal materialNetPrice As Decimal, _
                                            ByVal supplierMaterialCode As String, _
                                            ByVal deliveryCost As Decimal, _
                                            ByVal deliveryCost2 As Decimal, _
                                            ByVal extraValue1 As Decimal, _
                                            ByVal extraValue2 As Decimal, _
                                            ByVal extraValue3 As Decimal, _
                                            ByVal extraValue4 As Decimal, _
                                            ByVal extraValue5 As Decimal, _
                                            ByVal extraText1 As String, _
                                            ByVal extraText2 As String, _
                                            ByVal extraText3 As String, _
                                            ByVal extraText4 As String, _
                                            ByVal extraText5 As String) As Integer
        ' The same two field checks as in the caller decide the optional columns.
        ' strDocDetailAllColumn and insertValue3 grow in step, so names and values stay aligned.
        ' With SupplierMaterialCode present, materialNetPrice and materialTax are also stored as
        ' ReferenceNetPrice and ReferenceProductTax.
        Dim hasSupplierMaterialCode As Boolean = DocumentUtil.HasFieldInDataTable(dtDocDetailField, "SupplierMaterialCode")
        Dim strDocDetailAllColumn As String = ""
        Dim insertValue3 As String = ""

        If hasSupplierMaterialCode = True Then
            strDocDetailAllColumn = strDocDetailAllColumn & ", SupplierMaterialCode, DeliveryCost, ReferenceNetPrice, ReferenceProductTax "
            insertValue3 = ", '" & ReplaceSuitableStringForSQL(supplierMaterialCode) & "', " & deliveryCost.ToString(CultureInfo.InvariantCulture) & ", " & materialNetPrice.ToString(CultureInfo.InvariantCulture) & ", " & materialTax.ToString(CultureInfo.InvariantCulture) & " "
        End If

        Dim hasExtraValue1 As Boolean = DocumentUtil.HasFieldInDataTable(dtDocDetailField, "ExtraValue1")
        If hasExtraValue1 = True Then
            strDocDetailAllColumn = strDocDetailAllColumn & ", DeliveryCost2, ExtraValue1, ExtraValue2, ExtraValue3, ExtraValue4, ExtraValue5, ExtraText1, ExtraText2, ExtraText3, ExtraText4, ExtraText5 "
            insertValue3 = insertValue3 & _
                ", " & deliveryCost2.ToString(CultureInfo.InvariantCulture) & ", " & extraValue1.ToString(CultureInfo.InvariantCulture) & ", " & extraValue2.ToString(CultureInfo.InvariantCulture) & ", " & extraValue3.ToString(CultureInfo.InvariantCulture) & ", " & extraValue4.ToString(CultureInfo.InvariantCulture) & ", " & extraValue5.ToString(CultureInfo.InvariantCulture) & ", " & _
                "'" & ReplaceSuitableStringForSQL(extraText1) & "', '" & ReplaceSuitableStringForSQL(extraText2) & "', '" & ReplaceSuitableStringForSQL(extraText3) & "', '" & ReplaceSuitableStringForSQL(extraText4) & "', '" & ReplaceSuitableStringForSQL(extraText5) & "' "
        End If
        Dim strAmountColumn As String
        ' docRefForm picks the column that receives originalSmallAmount, the quantity on the
        ' referenced document: PrepareSmallAmount for adjustment debit, ROSmallAmount for return
        ' order, and RequestSmallAmount for every other form.
        Select Case docRefForm
            Case Document_Data.DocumentFormType.AdjustmentDebitDoc
                strAmountColumn = "PrepareSmallAmount"
            Case Document_Data.DocumentFormType.DeliveryRequestDoc, Document_Data.DocumentFormType.GoodsReceiptReturnDoc
                strAmountColumn = "RequestSmallAmount"
            Case Document_Data.DocumentFormType.ReturnOrderDoc
                strAmountColumn = "ROSmallAmount"
            Case Else
                strAmountColumn = "RequestSmallAmount"
        End Select

        ' ProductUnit receives the small unit ID and UnitID the large unit ID; DefaultInCompare is
        ' always written as 1.
        Dim strSQL As String = "Insert INTO DocDetailTemp (DocDetailID, DocumentID, ShopID, ProductID, ProductUnit, ProductAmount, " & _
                                        " ProductPricePerUnit, ProductTax, ProductTaxType, UnitName, UnitSmallAmount, UnitID, ProductNetPrice, " & _
                                        strAmountColumn & ", DefaultInCompare" & strDocDetailAllColumn & ") " & _
                                        "VALUES (" & newDocDetailID & ", " & docID & ", " & _
                                        docShopID & ", " & materialID & ", " & _
                                        unitSmallID & ", " & materialAmount.ToString(CultureInfo.InvariantCulture) & ", " & pricePerUnit.ToString(CultureInfo.InvariantCulture) & ", " & _
                                         materialTax.ToString(CultureInfo.InvariantCulture) & ", " & materialTaxType & ", '" & ReplaceSuitableStringForSQL(unitName) & "', " & materialSmallAmount.ToString(CultureInfo.InvariantCulture) & ", " & unitLargeID & ", " & materialNetPrice.ToString(CultureInfo.InvariantCulture) & ", " & _
                                        originalSmallAmount.ToString(CultureInfo.InvariantCulture) & ", 1" & insertValue3 & ")"
        dbUtil.sqlExecute(strSQL, objCnn, objTrans)
    End Function

#End Region
End Class
