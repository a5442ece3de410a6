' Works out per-unit material cost, tax and markup for document detail rows, fills yield documents
' from an approved document, and looks up print form file names and company address choices for
' printing. UpdateAvgCostIntoDocDetailWhenApproveDocument picks which document IDs need costing,
' fetches their cost rows, and passes them to UpdateMaterialPriceByMaterialCostTable. That method
' prices each row through CalculateMaterialNetPriceAndTax and writes it inside one serializable
' transaction on clsVariable.DocConn. CreateYieldDocumentWhenApproveDocument finds or creates the
' linked yield document, then clears and rebuilds its details in its own transaction. The
' remaining functions read template settings, print form names and address sources through the
' shared clsVariable connection.
Imports POSInventoryLangModule.POSInventoryLangModule

Partial Module DocumentModule

    ''' <summary>
    ''' Prices every row of dtMaterialPrice and writes tax, per-unit price, markup price and net
    ''' price back to its document detail through dbTrans. The caller owns the transaction, so a
    ''' failure on any row propagates out uncommitted. docFromTempTable is passed straight through
    ''' to the update call.
    ''' </summary>
    Private Sub UpdateMaterialPriceByMaterialCostTable(ByVal clsVariable As ClassGlobalVariable, ByVal dbTrans As MySql.Data.MySqlClient.MySqlTransaction, ByVal dtMaterialPrice As DataTable, ByVal docFromTempTable As Boolean, ByVal updateFromMaterialCostTable As Boolean)
        Dim rowIndex As Integer
        Dim materialNetCost, materialMarkUpPrice, materialPricePerUnit As Decimal
        Dim productTax, productNetPrice As Decimal
        ' All four output values are assigned on every path inside the loop, so nothing carries
        ' over from the previous row.
        For rowIndex = 0 To dtMaterialPrice.Rows.Count - 1
            'Find material net cost before calculate tax.
            If updateFromMaterialCostTable = False Then
                ' A zero TotalAmount is overwritten with 1 in the DataTable itself to avoid
                ' dividing by zero, so the caller's table is changed.
                If dtMaterialPrice.Rows(rowIndex)("TotalAmount") = 0 Then
                    dtMaterialPrice.Rows(rowIndex)("TotalAmount") = 1
                End If
                ' Example: UnitSmallAmount 10, TotalPrice 50, TotalAmount 5 gives a net cost of 10
                ' * 50 / 5 = 100.
                materialNetCost = (dtMaterialPrice.Rows(rowIndex)("UnitSmallAmount") * dtMaterialPrice.Rows(rowIndex)("TotalPrice")) / dtMaterialPrice.Rows(rowIndex)("TotalAmount")
            Else
                ' As above, a zero UnitSmallRatio is replaced by 1 in the row before dividing.
                If dtMaterialPrice.Rows(rowIndex)("UnitSmallRatio") = 0 Then
                    dtMaterialPrice.Rows(rowIndex)("UnitSmallRatio") = 1
                End If
                ' Example: UnitSmallAmount 12, MaterialPrice 30, UnitSmallRatio 4 gives a net cost
                ' of 12 * 30 / 4 = 90.
                materialNetCost = CDec((dtMaterialPrice.Rows(rowIndex)("UnitSmallAmount") * dtMaterialPrice.Rows(rowIndex)("MaterialPrice")) / dtMaterialPrice.Rows(rowIndex)("UnitSmallRatio"))
            End If

            ' A zero net cost skips the tax and markup work and writes zeros for all four stored
            ' values.
            If materialNetCost = 0 Then
                productTax = 0
                productNetPrice = 0
                materialPricePerUnit = 0
                materialMarkUpPrice = 0
            Else
                'Calculate Tax
                CalculateMaterialNetPriceAndTax(clsVariable, materialNetCost, dtMaterialPrice.Rows(rowIndex)("ProductTaxType"), productTax, productNetPrice)

                'Calculate PricePerUnit and MarkUpPrice
                If dtMaterialPrice.Rows(rowIndex)("ProductAmount") <> 0 Then
                    ' With ProductAmount 4 and net cost 100, the per-unit price is 25. A zero
                    ' ProductAmount leaves it at 0 instead of dividing.
                    materialPricePerUnit = materialNetCost / dtMaterialPrice.Rows(rowIndex)("ProductAmount")
                Else
                    materialPricePerUnit = 0
                End If
                If dtMaterialPrice.Rows(rowIndex)("MarkUp") = 0 Then
                    materialMarkUpPrice = materialPricePerUnit
                Else
                    ' Removes the markup from the per-unit price rather than adding it. Example:
                    ' per-unit 110 with MarkUp 10 gives 110 * 100 / 110 = 100.
                    materialMarkUpPrice = (materialPricePerUnit * 100) / (100 + dtMaterialPrice.Rows(rowIndex)("MarkUp"))
                End If
            End If

            'Update MaterialPrice
            InventorySQL.UpdateDocumentDetailMaterialPrice(clsVariable.DocDBUtil, clsVariable.DocConn, dbTrans, _
                                                           dtMaterialPrice.Rows(rowIndex)("DocumentID"), dtMaterialPrice.Rows(rowIndex)("ShopID"), _
                                                           dtMaterialPrice.Rows(rowIndex)("DocDetailID"), productTax, materialPricePerUnit, _
                                                           materialMarkUpPrice, productNetPrice, docFromTempTable)
        Next rowIndex
    End Sub

    ''' <summary>
    ''' Splits a total price into tax and net price using the shop-wide DefaultShopVAT percentage.
    ''' Results come back through the two ByRef arguments, and every branch sets both of them.
    ''' </summary>
    Friend Sub CalculateMaterialNetPriceAndTax(ByVal clsVariable As ClassGlobalVariable, ByVal productTotalPrice As Decimal, _
                                               ByVal taxType As Integer, ByRef productTax As Decimal, ByRef productNetPrice As Decimal)
        Select Case taxType
            ' Type 0 and any unrecognised type are both treated as untaxed: no tax, and net equals
            ' the total.
            Case 0
                'None Tax
                productTax = 0
                productNetPrice = productTotalPrice
            ' Tax is extracted from a tax-inclusive total. With VAT 7 and total 107, tax = 107 * 7
            ' / 107 = 7 and net = 100.
            Case 2
                'Price Included Tax
                productTax = (productTotalPrice * clsVariable.DefaultShopVAT) / (100 + clsVariable.DefaultShopVAT)
                productNetPrice = productTotalPrice - productTax
            ' Tax is added on top, so net stays equal to the total. With VAT 7 and total 100, tax
            ' = 7 and net = 100.
            Case 1
                'Price Not Include Tax
                productTax = (productTotalPrice * clsVariable.DefaultShopVAT) / 100
                productNetPrice = productTotalPrice
            Case Else
                productTax = 0
                productNetPrice = productTotalPrice
        End Select
    End Sub

    ''' <summary>
    ''' Single-document overload. It wraps the ID and type into one-element arrays and defers to the
    ''' array version.
    ''' </summary>
    Friend Function UpdateAvgCostIntoDocDetailWhenApproveDocument(ByVal clsVariable As ClassGlobalVariable, ByVal docID As Integer, ByVal docShopID As Integer, ByVal docType As Integer, _
                                                                  ByVal docDate As Date, ByVal invID As Integer, ByVal alwayUpdateCost As Boolean, _
                                                                  ByRef resultText As String) As Boolean
        Dim arrDocID(0) As Integer
        arrDocID(0) = docID
        Dim arrDocType(0) As Integer
        arrDocType(0) = docType
        Return UpdateAvgCostIntoDocDetailWhenApproveDocument(clsVariable, arrDocID, docShopID, arrDocType, docDate, _
                                                             invID, alwayUpdateCost, resultText)
    End Function

    ''' <summary>
    ''' docID and docType are parallel arrays indexed together, so docID must have at least as many
    ''' entries as docType. Returns True with an empty resultText when nothing needs costing or all
    ''' updates commit. Returns False with the exception text after a rollback.
    ''' </summary>
    Friend Function UpdateAvgCostIntoDocDetailWhenApproveDocument(ByVal clsVariable As ClassGlobalVariable, ByVal docID() As Integer, ByVal docShopID As Integer, ByVal docType() As Integer, _
                                                                  ByVal docDate As Date, ByVal invID As Integer, ByVal alwayUpdateCost As Boolean, _
                                                                  ByRef resultText As String) As Boolean
        Dim checkMaterialUsePerUnitPrice As Boolean = False
        Dim docIDString As String = ""

        Dim docDetailCostData As DataTable
        For i As Integer = 0 To docType.Length - 1
            Select Case docType(i)
                ' These types are skipped even if they also appear in
                ' DocumentTypeForUsingAvgPrice.
                Case ENUM_DOCUMENT_TYPE.PO_PR, ENUM_DOCUMENT_TYPE.PO_SO, ENUM_DOCUMENT_TYPE.AR_CN, ENUM_DOCUMENT_TYPE.PO_DN, _
                     ENUM_DOCUMENT_TYPE.SO_VD, ENUM_DOCUMENT_TYPE.AP_DN
                    'Not Use Per Unit Price
                Case Else
                    For DocTypeIndex As Integer = 0 To clsVariable.DocumentTypeForUsingAvgPrice.Length - 1
                        If docType(i) = clsVariable.DocumentTypeForUsingAvgPrice(DocTypeIndex) Then
                            checkMaterialUsePerUnitPrice = True
                            ' Builds a comma list such as "12, 15, ". The trailing ", " is cut off
                            ' with Mid before the list is passed to the cost query.
                            docIDString &= docID(i) & ", "
                            Exit For
                        End If
                    Next DocTypeIndex
            End Select
        Next i
        ' When alwayUpdateCost is set, the type filter is ignored. The list is rebuilt from every
        ' docID, discarding the filtered one.
        If alwayUpdateCost = True Then
            checkMaterialUsePerUnitPrice = True 'And Pass To Check

            docIDString = ""
            For i As Integer = 0 To docID.Length - 1
                docIDString &= docID(i) & ", "
            Next i
        End If
        ' If no document qualifies, the function succeeds without touching the database.
        If checkMaterialUsePerUnitPrice = False Then
            'no Update Cost
            resultText = ""
            Return True
        End If

        'Get Avg Cost
        docDetailCostData = InventorySQL.GetMaterialStandardPricePerUnit(clsVariable.DocDBUtil, clsVariable.DocConn, Mid(docIDString, 1, Len(docIDString) - 2), docShopID, docDate, invID, clsVariable.DocCurrentStaffData.iStaffID)

        ' One serializable transaction covers the updates for all listed documents, so any row
        ' failure rolls back the whole batch.
        Dim dbTrans As MySql.Data.MySqlClient.MySqlTransaction = clsVariable.DocConn.BeginTransaction(IsolationLevel.Serializable)
        Try
            ' False, False sends updates to the non-temp path and takes net cost from TotalPrice /
            ' TotalAmount rather than MaterialPrice / UnitSmallRatio.
            UpdateMaterialPriceByMaterialCostTable(clsVariable, dbTrans, docDetailCostData, False, False)
            dbTrans.Commit()
        Catch ex As Exception
            resultText = ex.ToString
            dbTrans.Rollback()
            Return False
        End Try

        resultText = ""
        Return True
    End Function

    ''' <summary>
    ''' Creates or refreshes the yield document tied to docData, whose type comes from
    ''' YieldDocumentTypeIDWhenApprove. Its ID and shop are returned ByRef. Returns True when
    ''' nothing is needed or the details commit.
    ''' </summary>
    Friend Function CreateYieldDocumentWhenApproveDocument(ByVal clsVariable As ClassGlobalVariable, ByVal docData As Document_Data, ByVal documentDate As Date, _
                                                           ByRef yieldDocID As Integer, ByRef yieldDocShopID As Integer, _
                                                           ByRef resultText As String) As Boolean
        ' The outputs are zeroed first so callers see 0 whenever no yield document is involved.
        yieldDocID = 0
        yieldDocShopID = 0

        ' A document type with no configured yield type needs no yield document.
        If docData.DocumentTypeProperty.YieldDocumentTypeIDWhenApprove = 0 Then
            resultText = ""
            Return True
        End If

        Dim errorSource As String = "Get Material For Yiled Stock"
        Dim materialForYieldStock As DataTable = InventorySQL.GetMaterialAmountForYieldStock(clsVariable.DocDBUtil, clsVariable.DocConn, docData.DocumentID, docData.DocumentShopID)
        ' With no material rows to yield, no yield document is created or changed.
        If materialForYieldStock.Rows.Count = 0 Then
            resultText = ""
            Return True
        End If
        Dim yielDocRef As DataTable = InventorySQL.GetDocumentFromReference(clsVariable.DocDBUtil, clsVariable.DocConn, docData.DocumentID, docData.DocumentShopID, docData.DocumentTypeProperty.YieldDocumentTypeIDWhenApprove, "")

        Dim checkDeleteAllMaterialInYieldDoc As Boolean
        ' An existing referenced yield document is reused (first row only) and its details are
        ' cleared. Otherwise a new one is created and saved.
        If yielDocRef.Rows.Count = 0 Then
            'Create Document
            Dim yieldDocData As New Document_Data
            ' The create and save calls run before dbTrans is started, so they are not covered by
            ' the rollback below.
            If CreateNewDocument(clsVariable, docData.DocumentTypeProperty.YieldDocumentTypeIDWhenApprove, docData.DocumentInventoryID, 0, -1, -1, _
                                 False, docData.DocumentID, docData.DocumentShopID, 0, 0, documentDate, yieldDocData, resultText) = False Then
                Return False
            End If
            yieldDocID = yieldDocData.DocumentID
            yieldDocShopID = yieldDocData.DocumentShopID
            If SaveDocumentDataIntoDB(clsVariable, yieldDocData, yieldDocData.DocumentInventoryID, 0, documentDate, 0, 0, Nothing, 0, 0, _
                                      0, yieldDocData.DocumentNote, yieldDocData.InvoiceRef, False, resultText) = False Then
                Return False
            End If
            checkDeleteAllMaterialInYieldDoc = False
        Else
            yieldDocID = yielDocRef.Rows(0)("DocumentID")
            yieldDocShopID = yielDocRef.Rows(0)("ShopID")
            checkDeleteAllMaterialInYieldDoc = True
        End If

        Dim dbTrans As MySql.Data.MySqlClient.MySqlTransaction = clsVariable.DocConn.BeginTransaction(IsolationLevel.Serializable)
        Try
            'Delete all data in yield document
            errorSource = "Delete All Data In Yield Material Document : "
            ' Only a reused document has old details to delete; a freshly created one starts
            ' empty.
            If checkDeleteAllMaterialInYieldDoc = True Then
                InventorySQL.DeleteAllDocumentDetail(clsVariable.DocDBUtil, clsVariable.DocConn, dbTrans, yieldDocID, yieldDocShopID, False)
            End If

            'Create Detail
            errorSource = "Create Yield Material DocDetail : "
            Dim docDetailStringBuilder As New System.Text.StringBuilder

            Dim docDetailString As String
            Dim changeRate As Decimal
            Dim amountForReceive, yieldAmount As Decimal
            Dim materialNetPrice, productNetPrice, productTax As Decimal

            For i As Integer = 0 To materialForYieldStock.Rows.Count - 1
                ' changeRate is the yield-to-receive ratio. Example: YieldLargeAmount 8 over
                ' ReceiveLargeAmount 10 gives 0.8. A zero receive amount gives 0 instead of
                ' dividing.
                If materialForYieldStock.Rows(i)("ReceiveLargeAmount") = 0 Then
                    changeRate = 0
                Else
                    changeRate = materialForYieldStock.Rows(i)("YieldLargeAmount") / materialForYieldStock.Rows(i)("ReceiveLargeAmount")
                End If


                If changeRate <> 0 Then
                    ' With rate 0.8, UnitSmallAmount 50 gives a yieldAmount of 40, and
                    ' ProductAmount 5 gives an amountForReceive of 4.
                    yieldAmount = materialForYieldStock.Rows(i)("UnitSmallAmount") * changeRate
                    amountForReceive = materialForYieldStock.Rows(i)("ProductAmount") * changeRate
                Else
                    amountForReceive = 0
                    yieldAmount = 0
                End If
                ' Rows whose yield works out to zero get no detail line.
                If yieldAmount <> 0 Then
                    ' Yield lines carry no price or tax; only quantities and unit data come from
                    ' the source row.
                    materialNetPrice = 0
                    productTax = 0
                    productNetPrice = 0
                    ' The source row's DocDetailID is reused as the detail ID inside the yield
                    ' document.
                    docDetailString = InventorySQL.StringForAddNewDocumentDetail(clsVariable.dtDocDetailField, _
                                                                      yieldDocID, yieldDocShopID, materialForYieldStock.Rows(i)("DocDetailID"), _
                                                                      materialForYieldStock.Rows(i)("MaterialID"), amountForReceive, 0, 0, _
                                                                      productTax, 0, 0, _
                                                                      materialNetPrice, _
                                                                      materialForYieldStock.Rows(i)("ProductTaxType"), _
                                                                      materialForYieldStock.Rows(i)("ProductUnit"), materialForYieldStock.Rows(i)("UnitID"), _
                                                                      materialForYieldStock.Rows(i)("UnitName"), yieldAmount, _
                                                                      productNetPrice, 0, 0, 0, _
                                                                      0, 0, "", _
                                                                      0, _
                                                                      0, 0, 0, 0, 0, _
                                                                      0, "", "", "", "", "", 0, _
                                                                      0)


                    ' Row strings are joined with ", " so they can go into a single grouped
                    ' insert.
                    docDetailStringBuilder.Append(docDetailString & ", ")
                End If
            Next i

            'Insert Detail
            docDetailString = docDetailStringBuilder.ToString
            ' If no row produced a line, the insert is skipped but the commit still runs, so any
            ' deletion above stays in effect.
            If docDetailString <> "" Then
                docDetailString = Mid(docDetailString, 1, Len(docDetailString) - 2)
                InventorySQL.InsertGroupOfDocumentDetail(clsVariable.DocDBUtil, clsVariable.DocConn, dbTrans, _
                                                              clsVariable.dtDocDetailField, _
                                                              docDetailString, False)
            End If


            dbTrans.Commit()
        Catch ex As Exception
            dbTrans.Rollback()
            ' errorSource records which step was running when the exception occurred.
            resultText = errorSource & " : " & ex.ToString
            Return False
        End Try

        resultText = ""
        Return True
    End Function

    ''' <summary>
    ''' Returns False without querying when the template feature is off. Otherwise returns True if
    ''' any template setting row exists for docType.
    ''' </summary>
    Friend Function HasDocumentTemplateForThisDocumentType(ByVal clsVariable As ClassGlobalVariable, ByVal docType As Integer) As Boolean
        If clsVariable.DocumentHasTemplateFeature = False Then
            Return False
        End If

        Dim docTemplateType As DataTable = TemplateSQL.GetDocumentTemplateSetting(clsVariable.DocDBUtil, clsVariable.DocConn, docType)
        If docTemplateType.Rows.Count = 0 Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Same check as above, but for the add/reduce document template setting.
    ''' </summary>
    Friend Function HasDocumentTemplateForAddReduceDocumentType(ByVal clsVariable As ClassGlobalVariable) As Boolean
        If clsVariable.DocumentHasTemplateFeature = False Then
            Return False
        End If

        Dim docTemplateType As DataTable = TemplateSQL.GetDocumentTemplateSettingForAddReduceDocument(clsVariable.DocDBUtil, clsVariable.DocConn)
        If docTemplateType.Rows.Count = 0 Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Returns the print form file name for a document type and language. Returns "" when the type
    ''' is unknown, the language column does not exist, or the value is null.
    ''' </summary>
    Friend Function GetDocumentPrintFormFileName(ByVal clsVariable As ClassGlobalVariable, ByVal docTypeID As Integer, ByVal langID As Integer) As String
        Dim documentPrintFormData As DataTable = InventorySQL.GetDocumentTypeProperty(clsVariable.DocDBUtil, clsVariable.DocConn, docTypeID)

        If documentPrintFormData.Rows.Count = 0 Then
            Return ""
        End If

        ' A non-positive language falls back to language 2.
        If langID <= 0 Then
            langID = 2
        End If

        Dim formFieldName As String
        ' Example: IsUseCompareForm 1 with langID 1 reads the column
        ' "PrintCompareFormFileName_Lang1".
        If documentPrintFormData.Rows(0)("IsUseCompareForm") = 1 Then
            formFieldName = "PrintCompareFormFileName_Lang" & langID
        Else
            formFieldName = "PrintFormFileName_Lang" & langID
        End If

        If documentPrintFormData.Columns.Contains(formFieldName) = False Then
            Return ""
        End If
        ' A null value is replaced with "" in the row before it is returned as a String.
        If IsDBNull(documentPrintFormData.Rows(0)(formFieldName)) Then
            documentPrintFormData.Rows(0)(formFieldName) = ""
        End If
        Return documentPrintFormData.Rows(0)(formFieldName)
    End Function


    ''' <summary>
    ''' Builds the selectable address entries for printing. The source is chosen by
    ''' UseSourceTypeForPrintCompanyAddress, and each entry pairs an ID with its display text.
    ''' </summary>
    Friend Function GetAccountDataListForPrintCompanyAddressInDocument(ByVal clsVariable As ClassGlobalVariable) As List(Of AccountForPrintCompanyAddress_Data)
        Dim result As New List(Of AccountForPrintCompanyAddress_Data)
        Dim dt As DataTable
        Select Case clsVariable.UseSourceTypeForPrintCompanyAddress
            Case AccountForPrintCompanyAddress_Data.SourceTypeForPrintCompanyAddress.CompanyProfile
                dt = InventorySQL.GetCompanyProfileForPrintAddressInPO(clsVariable.DocDBUtil, clsVariable.DocConn)
            Case AccountForPrintCompanyAddress_Data.SourceTypeForPrintCompanyAddress.Account
                dt = InventorySQL.GetAccountDataForPrintAddressInPO(clsVariable.DocDBUtil, clsVariable.DocConn)
            ' The account query here only supplies the column layout. Its rows are cleared and
            ' replaced by two fixed entries, IDs 1 and 2, with localized labels (text IDs 17 and
            ' 18, with English fallbacks).
            Case AccountForPrintCompanyAddress_Data.SourceTypeForPrintCompanyAddress.AccountTwoAddress
                dt = InventorySQL.GetAccountDataForPrintAddressInPO(clsVariable.DocDBUtil, clsVariable.DocConn)
                dt.Rows.Clear()
                Dim tmpRow As DataRow
                tmpRow = dt.NewRow()
                tmpRow("AccountID") = 1
                tmpRow("AccountCode") = ""
                tmpRow("AccountName") = GetLanguageText(clsVariable.dtLangData, clsVariable.DocLangID, 17, "Address 1")
                dt.Rows.Add(tmpRow)

                tmpRow = dt.NewRow()
                tmpRow("AccountID") = 2
                tmpRow("AccountCode") = ""
                tmpRow("AccountName") = GetLanguageText(clsVariable.dtLangData, clsVariable.DocLangID, 18, "Address 2 (Delivery)")
                dt.Rows.Add(tmpRow)
            ' An unknown source type yields an empty table, so the returned list is empty.
            Case Else
                dt = New DataTable
        End Select

        Dim wording As String
        For i As Integer = 0 To dt.Rows.Count - 1
            If IsDBNull(dt.Rows(i)("AccountCode")) Then
                dt.Rows(i)("AccountCode") = ""
            End If
            If IsDBNull(dt.Rows(i)("AccountName")) Then
                dt.Rows(i)("AccountName") = ""
            End If
            wording = dt.Rows(i)("AccountName")
            ' Example: code "A01" and name "Main" give "A01 : Main". An empty code shows the name
            ' alone.
            If dt.Rows(i)("AccountCode") <> "" Then
                wording = dt.Rows(i)("AccountCode") & " : " & wording
            End If

            result.Add(AccountForPrintCompanyAddress_Data.NewAccountForPrintCompanyAddress(dt.Rows(i)("AccountID"), wording))

        Next i
        Return result
    End Function

End Module
