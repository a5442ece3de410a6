Imports POSMySQL
Imports MySql.Data.MySqlClient
Imports POSTypeClass

Partial Friend Class InventorySQL
    ''' <summary>
    ''' Writes smallAmount into the DocDetail column that SetColunmNameForComapreAmount chooses for
    ''' the given form type. When no column name comes back, it returns 0 without touching the
    ''' database. This method only ever writes to DocDetail, never to DocDetailTemp.
    ''' </summary>
    Public Shared Function UpdateCompareSmallAmountInDocDetail(ByVal dbUtil As POSControl.CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, _
                                                                ByVal docID As Integer, ByVal docShopID As Integer, ByVal docDetailID As Integer, _
                                                                ByVal updateUnitSmallAmountTo As Document_Data.DocumentFormType, _
                                                                ByVal smallAmount As Decimal) As Integer

        Dim compareStr As String = SetColunmNameForComapreAmount(updateUnitSmallAmountTo)
        If (compareStr = "") Then
            Return 0
        End If
        Dim sql = "Update DocDetail Set " & compareStr & " = " & smallAmount & " Where DocumentID = " & docID & " AND ShopID = " & docShopID & _
            " AND DocDetailID = " & docDetailID
        Return dbUtil.sqlExecute(sql, objCnn, objTrans)
    End Function
    ''' <summary>
    ''' Inserts one detail line by joining the column header from
    ''' StringForGenerateInsertDocumentDetail with a value tuple from StringForAddNewDocumentDetail.
    ''' The request, prepare, transfer and RO amounts, DefaultInCompare, reference net price and
    ''' reference tax are all written as 0.
    ''' </summary>
    Public Shared Function InsertDocumentDetail(ByVal dbUtil As POSControl.CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal dtDocDetailField As DataTable, _
                                                ByVal docID As Integer, ByVal docShopID As Integer, ByVal docDetailID As Integer, _
                                                ByVal materialID As Integer, ByVal materialAmount As Decimal, ByVal percentDiscount As Decimal, _
                                                ByVal amountDiscount As Decimal, ByVal pricePerUnit As Decimal, ByVal markup As Decimal, ByVal pricePerUnitBeforeMark As Decimal, ByVal materialTax As Decimal, ByVal taxType As Integer, ByVal materialUnitSmallID As Integer, _
                                                ByVal selectUnitID As Integer, ByVal selectUnitName As String, _
                                                ByVal unitSmallAmount As Decimal, ByVal materialNetPrice As Decimal, ByVal IsInTempTable As Boolean, _
                                                ByVal supplierMaterialCode As String, ByVal deliveryCost As Decimal, ByVal deliveryCost2 As Decimal, _
                                                ByVal extraValue1 As Decimal, ByVal extraValue2 As Decimal, ByVal extraValue3 As Decimal, ByVal extraValue4 As Decimal, ByVal extraValue5 As Decimal, _
                                                ByVal extraText1 As String, ByVal extraText2 As String, ByVal extraText3 As String, ByVal extraText4 As String, ByVal extraText5 As String) As Integer

        ' Both builders receive the same dtDocDetailField, so the optional column groups they add
        ' match. Otherwise the insert would have a different number of columns than values.
        Dim sql As String = StringForGenerateInsertDocumentDetail(dtDocDetailField, IsInTempTable) & "VALUES" & _
            StringForAddNewDocumentDetail(dtDocDetailField, docID, docShopID, docDetailID, materialID, materialAmount, percentDiscount, amountDiscount, pricePerUnit, markup, pricePerUnitBeforeMark, materialTax, taxType, materialUnitSmallID, selectUnitID, selectUnitName, unitSmallAmount, materialNetPrice, 0, 0, 0, 0, 0, supplierMaterialCode, deliveryCost, deliveryCost2, extraValue1, extraValue2, extraValue3, extraValue4, extraValue5, extraText1, extraText2, extraText3, extraText4, extraText5, 0, 0)

        Return dbUtil.sqlExecute(sql, objCnn, objTrans)
    End Function
    ''' <summary>
    ''' Multi-row insert inside the caller's transaction. groupOfDocDetail must be comma-separated
    ''' tuples from StringForAddNewDocumentDetail, built with the same dtDocDetailField and target
    ''' table flag.
    ''' </summary>
    Public Shared Function InsertGroupOfDocumentDetail(ByVal dbUtil As POSControl.CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, _
                                               ByVal dtDocDetailField As DataTable, _
                                               ByVal groupOfDocDetail As String, ByVal IsInTempTable As Boolean) As Integer

        Dim sql As String = StringForGenerateInsertDocumentDetail(dtDocDetailField, IsInTempTable) & "VALUES" & groupOfDocDetail

        Return dbUtil.sqlExecute(sql, objCnn, objTrans)
    End Function
    ''' <summary>
    ''' Same multi-row insert, but run on the connection alone without a transaction.
    ''' </summary>
    Public Shared Function InsertGroupOfDocumentDetail(ByVal dbUtil As POSControl.CDBUtil, ByVal objCnn As MySqlConnection, _
                                               ByVal dtDocDetailField As DataTable, _
                                               ByVal groupOfDocDetail As String, ByVal IsInTempTable As Boolean) As Integer

        Dim sql As String = StringForGenerateInsertDocumentDetail(dtDocDetailField, IsInTempTable) & "VALUES" & groupOfDocDetail

        Return dbUtil.sqlExecute(sql, objCnn)
    End Function
    ''' <summary>
    ''' Builds the "Insert INTO table (columns) " header shared by the detail inserts.
    ''' StringForAddNewDocumentDetail emits values in exactly this column order, which differs from
    ''' the order used by CopyDocumentDetailToOtherDocument (here MarkUp comes before ProductTax).
    ''' ProductTaxIn is not listed.
    ''' </summary>
    Public Shared Function StringForGenerateInsertDocumentDetail(ByVal dtDocDetailField As DataTable, ByVal isInTempTable As Boolean) As String
        Dim tableName As String
        If isInTempTable Then
            tableName = " DocDetailTemp "
        Else
            tableName = " DocDetail "
        End If
        Dim pprStr As String = ""
        ' Each optional group hangs on one marker column in dtDocDetailField. SupplierMaterialCode
        ' adds four columns and ExtraValue1 adds eleven; the value builder tests the same two
        ' markers.
        If DocumentUtil.HasFieldInDataTable(dtDocDetailField, "SupplierMaterialCode") Then pprStr += ", SupplierMaterialCode, DeliveryCost, ReferenceNetPrice, ReferenceProductTax "
        If DocumentUtil.HasFieldInDataTable(dtDocDetailField, "ExtraValue1") Then pprStr += ", DeliveryCost2, ExtraValue1, ExtraValue2, ExtraValue3, ExtraValue4, ExtraValue5, ExtraText1, ExtraText2, ExtraText3, ExtraText4, ExtraText5 "

        Dim sql As String = "Insert INTO " & tableName & "(DocDetailID, DocumentID, ShopID, ProductID, ProductUnit, ProductAmount, " & _
                 " ProductDiscount, ProductDiscountAmount, ProductPricePerUnit, MarkUp, PricePerUnitBeforeMark, " & _
                 " ProductTax, ProductTaxType, UnitID, UnitName, UnitSmallAmount, ProductNetPrice, RequestSmallAmount, PrepareSmallAmount, " & _
                 " TransferSmallAmount, ROSmallAmount, DefaultInCompare" & pprStr & ") "
        Return sql
    End Function
    Public Shared Function StringForAddNewDocumentDetail(ByVal dtDocDetailField As DataTable, _
   ByVal docID As Integer, ByVal docShopID As Integer, ByVal docDetailID As Integer, _
   ByVal materialID As Integer, ByVal materialAmount As Decimal, ByVal percentDiscount As Decimal, _
   ByVal amountDiscount As Decimal, ByVal pricePerUnit As Decimal, ByVal markup As Decimal, ByVal pricePerUnitBeforeMark As Decimal, ByVal materialTax As Decimal, ByVal taxType As Integer, ByVal materialUnitSmallID As Integer, _
   ByVal selectUnitID As Integer, ByVal selectUnitName As String, ByVal unitSmallAmount As Decimal, ByVal materialNetPrice As Decimal, _
   ByVal requestSmallAmount As Decimal, ByVal prepareSmallAmount As Decimal, ByVal transferSmallAmount As Decimal, ByVal roSmallAmount As Decimal, ByVal defaultForCompare As Integer, _
   ByVal supplierMaterialCode As String, ByVal deliveryCost As Decimal, ByVal deliveryCost2 As Decimal, _
                                               ByVal extraValue1 As Decimal, ByVal extraValue2 As Decimal, ByVal extraValue3 As Decimal, ByVal extraValue4 As Decimal, ByVal extraValue5 As Decimal, _
                                               ByVal extraText1 As String, ByVal extraText2 As String, ByVal extraText3 As String, ByVal extraText4 As String, ByVal extraText5 As String, _
                                               ByVal refNetPrice As Decimal, ByVal refProductTax As Decimal) As String

        Dim pprStr As String = ""

        If DocumentUtil.HasFieldInDataTable(dtDocDetailField, "SupplierMaterialCode") Then
            ' The values follow the header order: supplier code, delivery cost, reference net
            ' price, then reference tax.
            pprStr &= ", '" & pRoMiSeUtil.ReplaceSuitableStringForSQL(supplierMaterialCode) & "', " & deliveryCost & ", " & refNetPrice & ", " & refProductTax
        End If
        If DocumentUtil.HasFieldInDataTable(dtDocDetailField, "ExtraValue1") Then
            pprStr &= ", " & deliveryCost2 & ", " & extraValue1 & ", " & extraValue2 & ", " & extraValue3 & ", " & extraValue4 & ", " & extraValue5 & ", '" & pRoMiSeUtil.ReplaceSuitableStringForSQL(extraText1) & "', '" & pRoMiSeUtil.ReplaceSuitableStringForSQL(extraText2) & "', '" & pRoMiSeUtil.ReplaceSuitableStringForSQL(extraText3) & "', '" & pRoMiSeUtil.ReplaceSuitableStringForSQL(extraText4) & "', '" & pRoMiSeUtil.ReplaceSuitableStringForSQL(extraText5) & "' "
        End If
        ' materialUnitSmallID fills ProductUnit and selectUnitID fills UnitID. The text unit name
        ' is quoted, while numbers are concatenated unquoted. The optional groups go last,
        ' matching their place at the end of the header.
        Dim sql As String = "(" & docDetailID & ", " & docID & ", " & docShopID & ", " & _
            materialID & ", " & materialUnitSmallID & ", " & materialAmount & ", " & percentDiscount & ", " & _
            amountDiscount & "," & pricePerUnit & "," & markup & ", " & pricePerUnitBeforeMark & ", " & materialTax & ", " & _
            taxType & ", " & selectUnitID & ", '" & pRoMiSeUtil.ReplaceSuitableStringForSQL(selectUnitName) & "', " & unitSmallAmount & ", " & _
            materialNetPrice & ", " & requestSmallAmount & ", " & prepareSmallAmount & ", " & _
            transferSmallAmount & ", " & roSmallAmount & ", " & defaultForCompare & pprStr & " )"

        Return sql
    End Function
    ''' <summary>
    ''' Updates one line in place, keyed by DocDetailID, DocumentID and ShopID. The request,
    ''' prepare, transfer and RO amounts are not changed. When SupplierMaterialCode exists, only the
    ''' code and DeliveryCost are set, and the reference price and tax are left as they are;
    ''' UpdateReferenceNetPriceInDocDetail writes those.
    ''' </summary>
    Public Shared Function UpdateDocumentDetail(ByVal dbUtil As POSControl.CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, _
                       ByVal dtDocDetailField As DataTable, _
                       ByVal docID As Integer, ByVal docShopID As Integer, ByVal docDetailID As Integer, _
                       ByVal materialID As Integer, ByVal materialAmount As Decimal, ByVal percentDiscount As Decimal, _
                       ByVal amountDiscount As Decimal, ByVal pricePerUnit As Decimal, ByVal markup As Decimal, ByVal pricePerUnitBeforeMark As Decimal, ByVal materialTax As Decimal, ByVal taxType As Integer, ByVal materialUnitSmallID As Integer, _
                       ByVal selectUnitID As Integer, ByVal selectUnitName As String, ByVal unitSmallAmount As Decimal, ByVal materialNetPrice As Decimal, _
                    ByVal supplierMaterialCode As String, ByVal deliveryCost As Decimal, ByVal deliveryCost2 As Decimal, _
                                               ByVal extraValue1 As Decimal, ByVal extraValue2 As Decimal, ByVal extraValue3 As Decimal, ByVal extraValue4 As Decimal, ByVal extraValue5 As Decimal, _
                                               ByVal extraText1 As String, ByVal extraText2 As String, ByVal extraText3 As String, ByVal extraText4 As String, ByVal extraText5 As String, _
                                                               ByVal IsInTempTable As Boolean) As Integer
        Dim tableName As String
        If IsInTempTable Then
            tableName = " DocDetailTemp "
        Else
            tableName = " DocDetail "
        End If
        Dim pprStr As String = ""

        If DocumentUtil.HasFieldInDataTable(dtDocDetailField, "SupplierMaterialCode") Then
            pprStr &= ", SupplierMaterialCode = '" & pRoMiSeUtil.ReplaceSuitableStringForSQL(supplierMaterialCode) & "', DeliveryCost = " & deliveryCost & " "
        End If
        If DocumentUtil.HasFieldInDataTable(dtDocDetailField, "ExtraValue1") Then
            pprStr &= ", DeliveryCost2 = " & deliveryCost2 & ", ExtraValue1 = " & extraValue1 & ", ExtraValue2 = " & extraValue2 & ", ExtraValue3 = " & extraValue3 & ", ExtraValue4 = " & extraValue4 & ", ExtraValue5 = " & extraValue5 & ", ExtraText1 = '" & pRoMiSeUtil.ReplaceSuitableStringForSQL(extraText1) & "', ExtraText2 = '" & pRoMiSeUtil.ReplaceSuitableStringForSQL(extraText2) & "', ExtraText3 = '" & pRoMiSeUtil.ReplaceSuitableStringForSQL(extraText3) & "', ExtraText4 = '" & pRoMiSeUtil.ReplaceSuitableStringForSQL(extraText4) & "', ExtraText5 = '" & pRoMiSeUtil.ReplaceSuitableStringForSQL(extraText5) & "' "
        End If

        ' tableName ends with a space, so "Set" concatenates directly after it.
        Dim sql As String = "Update " & tableName & "Set ProductID = " & materialID & ", ProductUnit = " & materialUnitSmallID & ", " & _
  "ProductAmount = " & materialAmount & ", ProductDiscount = " & percentDiscount & ", ProductDiscountAmount = " & amountDiscount & _
  ", ProductPricePerUnit = " & pricePerUnit & ", MarkUp = " & markUp & ", PricePerUnitBeforeMark = " & pricePerUnitBeforeMark & ", ProductTax = " & materialTax & ", ProductTaxType = " & taxType & _
                  ", UnitID = " & selectUnitID & ", UnitName = '" & pRoMiSeUtil.ReplaceSuitableStringForSQL(selectUnitName) & "',UnitSmallAmount = " & unitSmallAmount & _
   ", ProductNetPrice = " & materialNetPrice & pprStr & " Where DocDetailID = " & docDetailID & " AND DocumentID = " & docID & " AND ShopID = " & docShopID
        Return dbUtil.sqlExecute(sql, objCnn, objTrans)
    End Function
    ''' <summary>
    ''' Updates only the five ExtraText columns of one line. When dtDocDetailField has no
    ''' ExtraValue1 column, no statement runs and the function returns Integer's default, 0.
    ''' </summary>
    Public Shared Function UpdateExtraTextInDocumentDetail(ByVal dbUtil As POSControl.CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, _
                        ByVal dtDocDetailField As DataTable, _
                        ByVal docID As Integer, ByVal docShopID As Integer, ByVal docDetailID As Integer, _
                        ByVal extraText1 As String, _
                        ByVal extraText2 As String, _
                        ByVal extraText3 As String, _
                        ByVal extraText4 As String, _
                        ByVal extraText5 As String, _
                        ByVal IsInTempTable As Boolean) As Integer
        Dim tableName As String
        If IsInTempTable Then
            tableName = " DocDetailTemp "
        Else
            tableName = " DocDetail "
        End If
        Dim pprStr As String = ""

        ' ExtraValue1 is the same marker column the insert and update builders use for the whole
        ' extra-field group.
        If DocumentUtil.HasFieldInDataTable(dtDocDetailField, "ExtraValue1") Then
            Dim sql As String = "Update " & tableName & "Set ExtraText1 = '" & pRoMiSeUtil.ReplaceSuitableStringForSQL(extraText1) & "', ExtraText2 = '" & pRoMiSeUtil.ReplaceSuitableStringForSQL(extraText2) & "', ExtraText3 = '" & pRoMiSeUtil.ReplaceSuitableStringForSQL(extraText3) & "', ExtraText4 = '" & pRoMiSeUtil.ReplaceSuitableStringForSQL(extraText4) & "', ExtraText5 = '" & pRoMiSeUtil.ReplaceSuitableStringForSQL(extraText5) & "' Where DocDetailID = " & docDetailID & " AND DocumentID = " & docID & " AND ShopID = " & docShopID
            Return dbUtil.sqlExecute(sql, objCnn, objTrans)
        End If
    End Function
    ''' <summary>
    ''' Sets ReferenceNetPrice and ReferenceProductTax on one line in DocDetail or DocDetailTemp. It
    ''' does not check dtDocDetailField for those columns first.
    ''' </summary>
    Public Shared Function UpdateReferenceNetPriceInDocDetail(ByVal dbUtil As POSControl.CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, _
                                                                   ByVal docID As Integer, ByVal docShopID As Integer, ByVal docDetailID As Integer, _
                                                                   ByVal refNetPrice As Decimal, ByVal refProductTax As Decimal, ByVal IsInTempTable As Boolean) As Integer
        Dim tableName As String
        If IsInTempTable Then
            tableName = " DocDetailTemp "
        Else
            tableName = " DocDetail "
        End If
        Dim sql As String = "Update " & tableName & "Set ReferenceNetPrice = " & refNetPrice & ", ReferenceProductTax = " & refProductTax & " Where DocDetailID = " & docDetailID & " AND DocumentID = " & docID & " AND ShopID = " & docShopID
        Return dbUtil.sqlExecute(sql, objCnn, objTrans)
    End Function
    ''' <summary>
    ''' Points a document at its reference document and stamps UpdateDate, which is pasted in raw
    ''' and must be a SQL literal. It also sets AlreadyExportToHQ and AlreadyExportToBranch to 0.
    ''' IsUpdateDocDetail is set to 0 only when the caller says that column exists.
    ''' </summary>
    Public Shared Function SetDocumentReference(ByVal dbUtil As POSControl.CDBUtil, _
                         ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, _
                             ByVal docID As Integer, ByVal docShopID As Integer, ByVal docRefID As Integer, ByVal docRefShopID As Integer, ByVal updateDate As String, _
                             ByVal hasIsUpdateDocDetail As Boolean) As Integer
        Dim IsUpdateDocDetailStr As String
        If hasIsUpdateDocDetail Then
            ' The fragment starts with a comma and ends with a space, so it sits between the
            ' export flags and "Where". When the column is absent, the empty string leaves "... =
            ' 0 Where".
            IsUpdateDocDetailStr = ", IsUpdateDocDetail = 0 "
        Else
            IsUpdateDocDetailStr = ""
        End If
        Dim sql As String = "Update Document Set DocumentIDRef = " & docRefID & ", DocIDRefShopID = " & docRefShopID & ", UpdateDate = " & _
            updateDate & ", AlreadyExportToHQ = 0, AlreadyExportToBranch = 0 " & IsUpdateDocDetailStr & "Where DocumentID = " & docID & _
            " AND ShopID = " & docShopID
        Return dbUtil.sqlExecute(sql, objCnn, objTrans)
    End Function
End Class
