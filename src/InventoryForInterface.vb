' Creates inventory documents in the MySQL tables Document, DocDetail or DocDetailTemp. It takes
' their IDs and per-month numbers from the counter tables MaxDocumentID and MaxDocumentNumber.
' CreateAndApproveNewDocument gets the next ID from GetNewDocumentIDFromMaxDocumentID and inserts
' the header row. It then calls InsertDocumentHeader, which gets a number from
' GetAndUpdateDocumentNumber and writes year, month and number onto that row. Detail lines are
' built one tuple at a time by StringForAddNewDocumentDetail and written in a single statement by
' InsertGroupOfDocumentDetail. Every statement runs through the caller's CDBUtil, connection and
' transaction, so each counter read and its write-back belong to that transaction.
Imports MySql.Data.MySqlClient
Imports POSMySQL.POSControl

Public Class InventoryForInterface

    ''Add New Document with Header but have not Detail
    ''It also Update to New Document Header

    Public Shared Function CreateAndApproveNewDocument(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, _
                                                       ByRef newDocID As Integer, ByVal docShopID As Integer, ByVal productLevelID As Integer, ByVal toInvID As Integer, ByVal fromInvID As Integer, _
                                                       ByVal docTypeID As Integer, ByVal docStatus As Integer, ByVal docDate As String, ByVal docRefID As Integer, ByVal docRefShopID As Integer, _
                                                       ByVal docBatchID As Integer, ByVal docBatchShopID As Integer, ByVal documentNote As String, ByVal createDate As String, ByVal createBy As Integer, _
                                                       ByVal approveDate As String, ByVal approveStaffID As Integer, ByVal addAtHeadOrBranch As Integer) As Integer

        ''Get New DocumentID
        newDocID = GetNewDocumentIDFromMaxDocumentID(dbUtil, objCnn, objTrans, docShopID, addAtHeadOrBranch, 0)

        ''Add New  Document Header .
        Dim strSQL As String
        ' docDate, createDate and approveDate are concatenated without quotes, so the caller must
        ' pass ready SQL literals such as a quoted date string. Only the note is escaped and
        ' quoted here. The status is whatever docStatus holds, and the approver and approve date
        ' are written in this same insert.
        strSQL = "Insert INTO Document(DocumentID, ShopID, DocumentTypeID, DocumentStatus, DocumentDate, " & _
                   " ProductLevelID, ToInvID, FromInvID, " & _
                   " DocumentIDRef, DocIDRefShopID, DocumentBatchID, DocumentBatchShopID, Remark, InputBy, InsertDate, " & _
                   " ApproveBy, ApproveDate) VALUES (" & newDocID & ", " & docShopID & ", " _
                   & docTypeID & ", " & docStatus & "," & docDate & ", " & productLevelID & ", " _
                   & toInvID & ", " & fromInvID & ", " _
                   & docRefID & ", " & docRefShopID & ", " & docBatchID & ", " & docBatchShopID & ", '" & MySqlHelper.EscapeString(documentNote) & "', " _
                   & createBy & ", " & createDate & ", " & approveStaffID & ", " & approveDate & " ) "
        ' The row must exist before InsertDocumentHeader runs, because that method only updates
        ' Document by DocumentID and ShopID. The quotes are trimmed from docDate there so the text
        ' can be converted to a Date.
        dbUtil.sqlExecute(strSQL, objCnn, objTrans)

        ''Insert DocumentYear, DocumentMonth and DocumentNumber to Document
        InsertDocumentHeader(dbUtil, objCnn, objTrans, newDocID, docShopID, docTypeID, docDate.Trim("'"c), 1, 2)

        ' newDocID also reaches the caller through the ByRef argument, so either can be used.
        Return newDocID
    End Function

    ''' <summary>
    ''' Builds one parenthesised VALUES tuple for InsertGroupOfDocumentDetail, in the same order as
    ''' that method's 22-column list: IDs, product and unit, amount, discounts, prices, tax, chosen
    ''' unit, then the small-unit amounts and the compare flag. Nothing is written to the database
    ''' here.
    ''' </summary>
    Public Shared Function StringForAddNewDocumentDetail(docID As Integer, docShopID As Integer, docDetailID As Integer, materialID As Integer, _
                                                         materialAmount As Decimal, percentDiscount As Decimal, amountDiscount As Decimal, pricePerUnit As Decimal, _
                                                         markup As Decimal, pricePerUnitBeforeMark As Decimal, materialTax As Decimal, taxType As Integer, _
                                                         materialUnitSmallID As Integer, selectUnitID As Integer, selectUnitName As String, _
                                                         unitSmallAmount As Decimal, materialNetPrice As Decimal, requestSmallAmount As Decimal, _
                                                         prepareSmallAmount As Decimal, transferSmallAmount As Decimal, roSmallAmount As Decimal, _
                                                         defaultForCompare As Integer) As String
        ' selectUnitName is the only quoted value; the numbers are written as text in the
        ' invariant culture.
        Dim myCIFormatCheck As System.Globalization.CultureInfo
        myCIFormatCheck = System.Globalization.CultureInfo.InvariantCulture
        ' Invariant formatting keeps the decimal point a dot, so 1234.5 is written as 1234.5. A
        ' culture that uses a comma would give 1234,5, which SQL reads as two values, shifting
        ' every later column.
        Return "(" & docDetailID & ", " & docID & ", " & docShopID & ", " & materialID & ", " & materialUnitSmallID & ", " & materialAmount.ToString(myCIFormatCheck) & ", " & percentDiscount.ToString(myCIFormatCheck) & ", " & _
                    amountDiscount.ToString(myCIFormatCheck) & "," & pricePerUnit.ToString(myCIFormatCheck) & "," & markup.ToString(myCIFormatCheck) & ", " & pricePerUnitBeforeMark.ToString(myCIFormatCheck) & ", " & materialTax.ToString(myCIFormatCheck) & ", " & taxType & ", " & _
                    selectUnitID & ", '" & MySqlHelper.EscapeString(selectUnitName) & "', " & _
                    unitSmallAmount.ToString(myCIFormatCheck) & ", " & materialNetPrice.ToString(myCIFormatCheck) & ", " & requestSmallAmount.ToString(myCIFormatCheck) & ", " & prepareSmallAmount.ToString(myCIFormatCheck) & ", " & transferSmallAmount.ToString(myCIFormatCheck) & ", " & roSmallAmount.ToString(myCIFormatCheck) & ", " & defaultForCompare & " )"
    End Function

    ''' <summary>
    ''' Writes any number of detail lines in one INSERT. groupOfDocDetail is appended after VALUES
    ''' as it stands, so several tuples must already be joined with commas, as in "(1, ...),(2,
    ''' ...)". Returns whatever dbUtil.sqlExecute returns.
    ''' </summary>
    Public Shared Function InsertGroupOfDocumentDetail(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, _
                                                       ByVal groupOfDocDetail As String, ByVal IsInTempTable As Boolean) As Integer
        Dim strInserDoc As String
        Dim strDetailName As String

        ' The flag only picks the target table; both tables receive the same column list.
        If IsInTempTable = True Then
            strDetailName = " DocDetailTemp "
        Else
            strDetailName = " DocDetail "
        End If

        strInserDoc = "Insert INTO " & strDetailName & "(DocDetailID, DocumentID, ShopID, ProductID, ProductUnit, ProductAmount, " & _
                " ProductDiscount, ProductDiscountAmount, ProductPricePerUnit, MarkUp, PricePerUnitBeforeMark, " & _
                " ProductTax, ProductTaxType, UnitID, UnitName, UnitSmallAmount, ProductNetPrice, RequestSmallAmount, PrepareSmallAmount, " & _
                " TransferSmallAmount, ROSmallAmount, DefaultInCompare) VALUES"

        strInserDoc = strInserDoc & groupOfDocDetail

        Return dbUtil.sqlExecute(strInserDoc, objCnn, objTrans)

    End Function

    ''' <summary>
    ''' Marks an existing header as status 2 and records the approver. approveDate is concatenated
    ''' unquoted, so it must already be an SQL literal. Only the row matching both DocumentID and
    ''' ShopID changes; if none matches, nothing is updated.
    ''' </summary>
    Public Shared Function ApproveDocument(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, _
                                           ByVal docID As Integer, ByVal docShopID As Integer, ByVal approveDate As String, ByVal approveStaffID As Integer) As Integer
        Dim newMaxDocID As Integer
        Dim strSQL As String

        strSQL = "Update Document Set DocumentStatus = 2, ApproveBy = " & approveStaffID & ", ApproveDate = " & approveDate & _
                " Where DocumentID = " & docID & " AND ShopID = " & docShopID
        dbUtil.sqlExecute(strSQL, objCnn, objTrans)

        Return newMaxDocID

    End Function

    ''' <summary>
    ''' Numbers a header that is already inserted. The counter call returns the number and, through
    ''' ByRef, the year and month it was counted under. All three are written to the row matched by
    ''' DocumentID and ShopID. isDocOrBatch is passed as 0, so Document rather than DocumentBatch is
    ''' used when the counter has to be seeded.
    ''' </summary>
    Public Shared Function InsertDocumentHeader(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, _
                                           ByVal docID As Integer, ByVal docShopID As Integer, ByVal docType As Integer, ByVal docDate As Date, _
                                           ByVal yearType As Integer, ByVal langID As Integer) As Integer


        Dim DocMonth, DocYear As Integer
        Dim newDocNumber As Integer
        Dim strSQL As String
        Dim myCIFormatCheck As System.Globalization.CultureInfo
        myCIFormatCheck = System.Globalization.CultureInfo.InvariantCulture

        ''Get new Document Number
        newDocNumber = GetAndUpdateDocumentNumber(dbUtil, objCnn, objTrans, docShopID, docType, docDate, 0, DocYear, DocMonth)

        ' DocYear and DocMonth are set by GetAndUpdateDocumentNumber, so they match the counter
        ' row that was just advanced.
        strSQL = "Update Document Set DocumentYear = " & DocYear & ", DocumentMonth = " & _
                    DocMonth & ", DocumentNumber = " & newDocNumber & " Where DocumentID = " & docID & " AND ShopID = " & docShopID
        Return dbUtil.sqlExecute(strSQL, objCnn, objTrans)

    End Function


    ''' <summary>
    ''' Returns the next number for a shop, document type and month, and saves it in
    ''' MaxDocumentNumber. isDocOrBatch 0 counts Document rows, and any other value counts
    ''' DocumentBatch rows. docYear and docMonth are set only on the way out, to the year and month
    ''' taken from docDate.
    ''' </summary>
    Public Shared Function GetAndUpdateDocumentNumber(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, _
                                                      ByVal docShopID As Integer, ByVal docType As Integer, ByVal docDate As Date, _
                                                      ByVal isDocOrBatch As Integer, ByRef docYear As Integer, ByRef docMonth As Integer) As Integer
        Dim dtbData As DataTable
        Dim curYear, curMonth As Integer
        Dim maxDocNumber, newDocNumber As Integer
        Dim strSQL As String
        Dim myCIFormatCheck As System.Globalization.CultureInfo
        myCIFormatCheck = System.Globalization.CultureInfo.InvariantCulture

        ' The invariant culture gives the four-digit Gregorian year as text, which is converted
        ' implicitly to Integer.
        curYear = docDate.ToString("yyyy", myCIFormatCheck)
        curMonth = docDate.Month

        ''Get Document Go Next
        maxDocNumber = 0
        ' Counters are kept per year, month, type, shop and document-or-batch flag, so a new month
        ' has no counter row and numbering starts again from that month's rows.
        strSQL = "Select MaxDocumentNumber From MaxDocumentNumber Where DocumentYear = " & curYear & _
                    " AND DocumentMonth = " & curMonth & " AND  DocType = " & docType & " AND ShopID = " & docShopID & " AND IsDocumentOrBatch = " & isDocOrBatch

        dtbData = dbUtil.List(strSQL, objCnn, objTrans)

        ''If this is the first time Doucment or Batch is inserted then
        If dtbData.Rows.Count = 0 Then
            ' No counter row exists yet, so it is seeded from the table itself using Max + 1 of
            ' that month's numbers for this shop and type.
            If isDocOrBatch = 0 Then
                ''There isn't this Doc or Batch then will get max Document ID to add
                strSQL = "Select Count(*) as NumRow, Max(DocumentNumber) + 1 as NewID From Document" & _
                                " Where DocumentYear = " & curYear & " AND DocumentMonth = " & curMonth & " AND  ShopID = " & docShopID & _
                             " AND DocumentTypeID = " & docType
            Else
                strSQL = "Select Count(*) as NumRow, Max(BatchNumber) + 1 as NewID From DocumentBatch" & _
                                " Where BatchYear = " & curYear & " AND BatchMonth = " & curMonth & " AND  ShopID = " & docShopID & _
                             " AND BatchTypeID = " & docType

            End If
            dtbData = dbUtil.List(strSQL, objCnn, objTrans)

            ' NumRow 0 means there are no rows that month, so numbering starts at 1. Otherwise,
            ' with numbers 1 to 3 already used, NewID gives 4.
            If dtbData.Rows(0).Item("NumRow") = 0 Then
                newDocNumber = 1
            Else
                newDocNumber = CInt(dtbData.Rows(0).Item("NewID"))
            End If

            ' addNew True inserts the counter row holding the number just issued, so the next call
            ' for the same month takes the Else branch.
            InsertOrUpdateMaxDocumentNumber(dbUtil, objCnn, objTrans, docShopID, docType, curYear, curMonth, newDocNumber, isDocOrBatch, True)
        Else
            ' A stored counter of 7 yields 8, which is written back as the new counter value.
            newDocNumber = CInt(dtbData.Rows(0).Item("MaxDocumentNumber") + 1)
            ''Update Table MaxDocumentNumber by NewDocumentNumber
            InsertOrUpdateMaxDocumentNumber(dbUtil, objCnn, objTrans, docShopID, docType, curYear, curMonth, newDocNumber, isDocOrBatch, False)
        End If

        docYear = curYear
        docMonth = curMonth
        Return newDocNumber
    End Function

    ''' <summary>
    ''' Writes the counter. With addNew, a new row is inserted; otherwise the existing row for the
    ''' same shop, type, year, month and flag gets the new value. The caller chooses by whether its
    ''' select found a row.
    ''' </summary>
    Private Shared Function InsertOrUpdateMaxDocumentNumber(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, _
                                                            ByVal docShopID As Integer, ByVal docType As Integer, ByVal docYear As Integer, _
                                                            ByVal docMonth As Integer, ByVal maxDocumentNumber As Integer, ByVal isDocOrBatch As Integer, ByVal addNew As Boolean) As Integer
        Dim strSQL As String
        If addNew Then
            strSQL = "Insert INTO MaxDocumentNumber(ShopID, DocType, IsDocumentOrBatch, DocumentYear, DocumentMonth, MaxDocumentNumber) VALUES(" & _
                            docShopID & ", " & docType & ", " & isDocOrBatch & ", " & docYear & "," & docMonth & "," & maxDocumentNumber & ")"

        Else
            strSQL = "Update MaxDocumentNumber Set MaxDocumentNumber = " & maxDocumentNumber & _
                " Where ShopID = " & docShopID & " AND DocType = " & docType & " AND  DocumentYear = " & docYear & _
                " AND DocumentMonth = " & docMonth & " AND IsDocumentOrBatch = " & isDocOrBatch
        End If
        dbUtil.sqlExecute(strSQL, objCnn, objTrans)
    End Function


    ''Get Document ID from Max Document ID or From Document by checking IsDocumentOrBatch
    ''IsDocumentOrBatch = 0 => Document, =1 => Batch
    Friend Shared Function GetNewDocumentIDFromMaxDocumentID(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, _
                                                              ByVal docShopID As Integer, ByVal headOrBranch As Integer, ByVal isDocOrBatch As Integer) As Integer
        ' Returns the next ID for a shop and stores it as the shop's MaxDocumentID counter, for
        ' documents (isDocOrBatch 0) or batches (other values). A stored counter is used only when
        ' stored+1 lies in the allowed range. Otherwise the counter is rebuilt from the Document
        ' or DocumentBatch table.
        Dim maxDocID, newMaxDocID As Integer
        Dim dtbData As DataTable
        Dim strSQL As String
        Dim isSelectMaxDocumentID As Boolean
        ' avgMaxDocID splits the ID space for branches. With headOrBranch 0 the IDs are kept above
        ' it; otherwise they are kept at or below it. Shop 1 has no such split.
        Dim avgMaxDocID As Integer = 500000

        ''Get Max Document ID
        strSQL = "Select MaxDocumentID as MaxDocID From MaxDocumentID Where ShopID = " & docShopID & " AND IsDocumentOrBatch = " & isDocOrBatch

        dtbData = dbUtil.List(strSQL, objCnn, objTrans)

        ''After get MaxDocumentID ==============================
        ''If there is Postive Number then get newMaxDocID = MaxDocumentID+1
        ''If it is -1 => that mean is waiting for select Max(DocumentID) in Document
        ''If it is -2 => it means thier is not any doc in Document Table is selecting by set newMaxDocID = 1
        If dtbData.Rows.Count <> 0 Then
            ' The stored counter is the last ID handed out, so +1 is the candidate. Shop 1 accepts
            ' it without range checks.
            newMaxDocID = CInt(dtbData.Rows(0).Item("MaxDocID") + 1)
            ''If it is Branch then
            If docShopID <> 1 Then
                ' For headOrBranch 0, a candidate of 500000 or less is out of range. For example,
                ' stored 120 gives 121, which forces a rebuild.
                If headOrBranch = 0 Then ''Doc => 500000<DocID<999999
                    If newMaxDocID > avgMaxDocID Then
                        isSelectMaxDocumentID = False
                    Else
                        isSelectMaxDocumentID = True
                    End If
                Else ''Order=> 1<DocID<500000
                    ' For other headOrBranch values the candidate must be from 1 to 500000. A
                    ' stored 500010 gives 500011, which forces a rebuild.
                    If newMaxDocID > 0 And newMaxDocID <= avgMaxDocID Then
                        isSelectMaxDocumentID = False
                    Else
                        isSelectMaxDocumentID = True
                    End If
                End If

                ''Wat for select Document ID in Document Table
                If isSelectMaxDocumentID = True Then
                    ' The old row is removed so the insert at the end of the rebuild does not add
                    ' a second counter row for this shop and flag.
                    strSQL = " Delete From MaxDocumentID Where ShopID = " & docShopID & " AND IsDocumentOrBatch = " & isDocOrBatch
                    dbUtil.sqlExecute(strSQL, objCnn, objTrans)
                End If
            Else
                isSelectMaxDocumentID = False
            End If
        Else
            ' A missing counter row also leads to a rebuild.
            isSelectMaxDocumentID = True
        End If

        If isSelectMaxDocumentID = True Then
            If isDocOrBatch = 0 Then
                strSQL = "Select Max(DocumentID) as MaxDocID, Count(DocumentID) as RowCount From Document Where ShopID = " & docShopID
            Else
                strSQL = "Select Max(DocumentBatchID) as MaxDocID, Count(DocumentBatchID) as RowCount From DocumentBatch Where ShopID = " & docShopID
            End If

            dtbData = dbUtil.List(strSQL, objCnn, objTrans)

            ' RowCount, not MaxDocID, tells whether the shop has any rows, because Max over no
            ' rows is null.
            If dtbData.Rows(0).Item("RowCount") <> 0 Then
                newMaxDocID = CInt(dtbData.Rows(0).Item("MaxDocID") + 1)
            Else ''There is not any doc in the Document Table
                ''If it is Branch then
                If docShopID <> 1 Then
                    If headOrBranch = 0 Then
                        ' An empty branch with headOrBranch 0 starts at 500000; every other empty
                        ' case starts at 1.
                        newMaxDocID = avgMaxDocID
                    Else
                        newMaxDocID = 1
                    End If
                Else ''Head Office ID = 1
                    newMaxDocID = 1
                End If
            End If

            ''Insert Temp
            If docShopID <> 1 Then
                ''If it is Branch then
                If headOrBranch = 0 Then
                    ''Doc => 500000<DocID<999999
                    If newMaxDocID < avgMaxDocID Then
                        ' Lifts a branch candidate into its upper range. For example, a table max
                        ' of 499 gives 500, which is raised to 500000; the next call then reads
                        ' 500000, gets 500001 and keeps the counter.
                        newMaxDocID = avgMaxDocID
                    End If
                Else ''Order=> 1<DocID<500000
                    ' A candidate above 500000 for the lower range means the shop's highest ID is
                    ' in the upper range. The highest ID below 500000 is looked up instead, so a
                    ' max of 42 gives 43.
                    If newMaxDocID > avgMaxDocID Then
                        ''If it is DocumentID then
                        If isDocOrBatch = 0 Then
                            strSQL = "Select Max(DocumentID) as MaxDocID, Count(DocumentID) as RowCount From Document Where ShopID = " & docShopID & _
                                        " AND DocumentID < " & avgMaxDocID
                        Else
                            strSQL = "Select Max(DocumentBatchID) as MaxDocID, Count(DocumentBatchID) as RowCount From DocumentBatch Where ShopID = " & docShopID & _
                                        " AND DocumentBatchID < " & avgMaxDocID
                        End If
                        dtbData = dbUtil.List(strSQL, objCnn, objTrans)

                        If dtbData.Rows(0).Item("RowCount") <> 0 Then
                            ' If that lower max plus one is not below 500000, the earlier
                            ' candidate is kept unchanged.
                            If dtbData.Rows(0).Item("MaxDocID") + 1 < avgMaxDocID Then
                                newMaxDocID = dtbData.Rows(0).Item("MaxDocID") + 1
                            End If
                        Else ''There is not any doc in the Document Table
                            ' There are no IDs below 500000 yet, so the lower range starts at 1.
                            newMaxDocID = 1
                        End If
                    End If
                End If
            End If

            ' A rebuild only happens when no row existed or the branch row was deleted above, so
            ' this insert leaves one counter row per shop and flag.
            strSQL = "Insert INTO MaxDocumentID(MaxDocumentID, ShopID, IsDocumentOrBatch) VALUES(" & newMaxDocID & ", " & docShopID & ", " & isDocOrBatch & ")"
            dbUtil.sqlExecute(strSQL, objCnn, objTrans)
        Else
            ' The accepted candidate becomes the stored counter, so the following call returns one
            ' more.
            strSQL = " Update MaxDocumentID Set MaxDocumentID = " & newMaxDocID & _
                    " Where ShopID = " & docShopID & " AND IsDocumentOrBatch = " & isDocOrBatch

            dbUtil.sqlExecute(strSQL, objCnn, objTrans)
        End If

        Return newMaxDocID
    End Function


    ''' <summary>
    ''' Sets a shop's document or batch counter to a value chosen by the caller. A later
    ''' GetNewDocumentIDFromMaxDocumentID call returns nextMaxDocID + 1 if that passes its range
    ''' check. If no counter row matches, the update changes nothing.
    ''' </summary>
    Public Shared Function UpdateNextMaxDocumentIDInMaxDocumentID(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, _
                                                                  ByVal nextMaxDocID As Integer, ByVal docShopID As Integer, ByVal isDocOrBatch As Integer) As Integer
        Dim strSQL As String
        Dim newDocumentID As Integer

        strSQL = " Update MaxDocumentID Set MaxDocumentID = " & nextMaxDocID & _
                    " Where ShopID = " & docShopID & " AND IsDocumentOrBatch = " & isDocOrBatch

        dbUtil.sqlExecute(strSQL, objCnn, objTrans)

        Return newDocumentID
    End Function

End Class
