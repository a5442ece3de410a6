' Builds a new document from a referenced one, then cuts each copied detail line by the quantities
' already taken by other live documents of the same type that refer to the same source, so only
' the outstanding remainder is carried over. The header and details are created first and then
' read back from DocDetailTemp. They are matched in memory against the sibling documents' details,
' first on product, unit, price and supplier code, then on product and unit alone. The remainders
' are turned back into units, priced, taxed and written back, rows with nothing left are deleted,
' and the compare amounts are refreshed last, after the remainders are final.
Imports MySql.Data.MySqlClient
Partial Class InventorySQL
    'Create a new document from the referred document
    Public Shared Function CreateNewDocumentFromReferedDocument(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, _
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
                                                ByVal defaultVAT As Decimal _
                                            ) As Integer

        ' Supplier code matching is only used when the detail field table has a
        ' SupplierMaterialCode column, so the in-memory filter never names a column that may be
        ' absent.
        Dim isSupplierMaterialCode As Boolean = False
        If DocumentUtil.HasFieldInDataTable(dtDocDetailField, "SupplierMaterialCode") = True Then
            isSupplierMaterialCode = True
        Else
            isSupplierMaterialCode = False
        End If
        ' An empty note falls back to the referenced document's Remark; a missing document or a
        ' NULL remark leaves the note empty.
        If documentNote = "" Then
            Dim dtDoc As DataTable = Nothing
            Dim strSQL As String = "Select Remark From Document Where DocumentID = " & docRefID & " AND ShopID = " & docRefShopID
            dtDoc = dbUtil.List(strSQL, objCnn, objTrans)
            If dtDoc.Rows.Count > 0 Then
                If Not IsDBNull(dtDoc.Rows(0)("Remark")) Then
                    documentNote = dtDoc.Rows(0)("Remark")
                End If
            End If
        End If
        'tao doc
        CreateNewDocument(dbUtil, objCnn, objTrans, dtDocumentField, newDocID, docShopID, productLevelID, toInvID, fromInvID, _
                          docTypeID, docStatus, docRefID, docRefShopID, docBatchID, docBatchShopID, documentNote, _
                          createDate, createBy)

        'copy chi tiet
        CopyDocumentDetailToOtherDocument(dbUtil, objCnn, objTrans, dtDocDetailField, docRefID, docRefShopID, newDocID, docShopID, _
                                          True, True, False, False, False)
        '' ta dang co phieu can tao, no ref toi pro req -> pro use. luc nay ta sinh ra 1 detail giong 1 detail trong pro use tuong ung da bi tru nham chi lay ra
        '' chu a tru hoac them vao table. ta chi copy qua thoy. so luong ben trong
        Dim strSQL1 As String = ""
        Dim strSQL2 As String = ""
        Dim strSQL3 As String = ""

        ' UnitRatio is a placeholder filled in below, and OriginalSmallAmount keeps the copied
        ' small amount before any subtraction so the form-specific column can still store the full
        ' referenced quantity.
        strSQL1 = "Select dd.*, 0.00 as UnitRatio, dd.UnitSmallAmount as OriginalSmallAmount From DocDetailTemp dd Where DocumentID = " & _
                    newDocID & " AND ShopID = " & docShopID & " Order By DocDetailID "

        Dim dtDetail As DataTable = Nothing
        dtDetail = dbUtil.List(strSQL1, objCnn, objTrans)
        strSQL1 = ""
        For i As Integer = 0 To dtDetail.Rows.Count - 1
            strSQL1 = strSQL1 & dtDetail.Rows(i)("ProductID") & ", "
        Next
        ' The trailing ", " is cut off; with no detail rows, -1 keeps the IN list valid so the
        ' sibling query simply matches nothing.
        If strSQL1 <> "" Then
            strSQL1 = Mid(strSQL1, 1, Len(strSQL1) - 2)
        Else
            strSQL1 = "-1"
        End If
        ' Sibling documents are those of the same type that refer to the same source and whose
        ' status is not 0 or 99; AlreadyProcess marks each of their rows so it is only subtracted
        ' once across both passes.
        strSQL1 = " Select dd.*, 0 as AlreadyProcess From Document d, DocDetail dd Where d.DocumentIDRef = " & docRefID & _
                    " AND d.DocIDRefShopID = " & docRefShopID & _
                    " AND  d.DocumentID = dd.DocumentID AND dd.ShopID = d.ShopID AND d.DocumentStatus NOT IN (0,99) AND " & _
                    " dd.ProductID IN (" & strSQL1 & ")" & " AND d.DocumentTypeID = " & docTypeID & " Order By dd.ShopID, dd.DocumentID, dd.DocDetailID "
        Dim dtRefDoc As DataTable = Nothing
        dtRefDoc = dbUtil.List(strSQL1, objCnn, objTrans)
        For i As Integer = 0 To dtDetail.Rows.Count - 1
            ' The ratio is small units per unit, for example 10 small for 2 units gives 5; a zero
            ' amount takes the small amount itself, and a zero ratio is forced to 1 so the later
            ' division back into units cannot divide by zero.
            If dtDetail.Rows(i)("ProductAmount") = 0 Then
                dtDetail.Rows(i)("UnitRatio") = dtDetail.Rows(i)("UnitSmallAmount")
            Else
                dtDetail.Rows(i)("UnitRatio") = dtDetail.Rows(i)("UnitSmallAmount") / dtDetail.Rows(i)("ProductAmount")
                If dtDetail.Rows(i)("UnitRatio") = 0 Then
                    dtDetail.Rows(i)("UnitRatio") = 1
                End If
            End If
            strSQL1 = "ProductID = " & dtDetail.Rows(i)("ProductID") & " AND UnitID = " & dtDetail.Rows(i)("UnitID") & " AND " & _
                        "ProductPricePerUnit = " & dtDetail.Rows(i)("ProductPricePerUnit")
            ' A NULL supplier code is set to an empty string, and only a non-empty code narrows
            ' the match.
            If isSupplierMaterialCode = True Then
                If IsDBNull(dtDetail.Rows(i)("SupplierMaterialCode")) = True Then
                    dtDetail.Rows(i)("SupplierMaterialCode") = ""
                End If
                If dtDetail.Rows(i)("SupplierMaterialCode") <> "" Then
                    strSQL1 = strSQL1 & " AND SupplierMaterialCode = '" & pRoMiSeUtil.pRoMiSeUtil.ReplaceSuitableStringForSQL(dtDetail.Rows(i)("SupplierMaterialCode")) & "' "
                End If
            End If

            ' Exact matches are subtracted in full and marked, even if this drives the remainder
            ' below zero; such rows are deleted later.
            Dim drRefDoc() As DataRow = dtRefDoc.Select(strSQL1 & " AND AlreadyProcess = 0")
            For j As Integer = 0 To drRefDoc.Length - 1
                dtDetail.Rows(i)("UnitSmallAmount") -= drRefDoc(j)("UnitSmallAmount") ''tru số lượng nhỏ rối. ok  
                drRefDoc(j)("AlreadyProcess") = 1
            Next
        Next
        Dim tempSmallAmount As Decimal = 0
        ' Sibling rows left unmatched, for example at another price or supplier code, are spread
        ' greedily over detail rows of the same product and unit that still have a positive
        ' amount. Leftover 8 against rows of 5 and 10 gives 0 and 7. Any excess that finds no row
        ' is dropped.
        For i As Integer = 0 To dtRefDoc.Rows.Count - 1
            If dtRefDoc.Rows(i)("AlreadyProcess") = 0 Then
                tempSmallAmount = dtRefDoc.Rows(i)("UnitSmallAmount")
                strSQL1 = "ProductID = " & dtRefDoc.Rows(i)("ProductID") & " AND UnitID = " & dtRefDoc.Rows(i)("UnitID") & " AND UnitSmallAmount > 0 "
                Dim drDetail() As DataRow = dtDetail.Select(strSQL1)
                For j As Integer = 0 To drDetail.Length - 1
                    If drDetail(j)("UnitSmallAmount") >= tempSmallAmount Then
                        drDetail(j)("UnitSmallAmount") -= tempSmallAmount
                        tempSmallAmount = 0
                    Else
                        tempSmallAmount = tempSmallAmount - drDetail(j)("UnitSmallAmount")
                        drDetail(j)("UnitSmallAmount") = 0
                    End If
                    If tempSmallAmount = 0 Then Exit For
                Next
                dtRefDoc.Rows(i)("AlreadyProcess") = 1
            End If
        Next
        strSQL1 = ""
        ' Rows with nothing left are collected for deletion, reusing strSQL1 as the ID list; the
        ' rest get their unit amount back from the remainder, for example 7 small at ratio 5 gives
        ' 1.4 units.
        For i As Integer = 0 To dtDetail.Rows.Count - 1
            If dtDetail.Rows(i)("UnitSmallAmount") <= 0 Then
                strSQL1 = strSQL1 & dtDetail.Rows(i)("DocDetailID") & ", "
            Else
                dtDetail.Rows(i)("ProductAmount") = dtDetail.Rows(i)("UnitSmallAmount") / dtDetail.Rows(i)("UnitRatio")

                dtDetail.Rows(i)("ProductNetPrice") = dtDetail.Rows(i)("ProductAmount") * dtDetail.Rows(i)("ProductPricePerUnit")
                ' Type 2 treats the price as tax-inclusive, so a net of 110 at 10 VAT gives tax 10
                ' and net 100. Type 1 adds tax on top, giving 11 on 110 with the net unchanged.
                ' Any other type keeps the tax value as read.
                Select Case dtDetail.Rows(i)("ProductTaxType")
                    Case 2
                        dtDetail.Rows(i)("ProductTax") = dtDetail.Rows(i)("ProductNetPrice") * defaultVAT / (100 + defaultVAT)
                        dtDetail.Rows(i)("ProductNetPrice") -= dtDetail.Rows(i)("ProductTax")
                    Case 1
                        dtDetail.Rows(i)("ProductTax") = dtDetail.Rows(i)("ProductNetPrice") * defaultVAT / 100
                    Case 0
                        dtDetail.Rows(i)("ProductTax") = 0
                End Select
                ' Only the prepare, request, request-return and return-order forms record the
                ' original copied amount, each in its own column; other forms add nothing to the
                ' update.
                Select Case docRefForm
                    Case Document_Data.DocumentFormType.Prepare_Material_Form
                        strSQL2 = ", PrepareSmallAmount = " & dtDetail.Rows(i)("OriginalSmallAmount")
                    Case Document_Data.DocumentFormType.Request_Material_Form, Document_Data.DocumentFormType.Request_Reuturn_Form
                        strSQL2 = ", RequestSmallAmount = " & dtDetail.Rows(i)("OriginalSmallAmount")
                    Case Document_Data.DocumentFormType.Return_Order_Form
                        strSQL2 = ", ROSmallAmount = " & dtDetail.Rows(i)("OriginalSmallAmount")
                    Case Else
                        strSQL2 = " "
                End Select
                ' DefaultInCompare is set to 1 on every row that is kept.
                strSQL3 = "Update DocDetailTemp Set ProductAmount = " & dtDetail.Rows(i)("ProductAmount") & _
                            ", ProductTax = " & dtDetail.Rows(i)("ProductTax") & ", UnitSmallAmount = " & dtDetail.Rows(i)("UnitSmallAmount") & _
                            ", ProductNetPrice = " & dtDetail.Rows(i)("ProductNetPrice") & _
                            ", DefaultInCompare = 1 " & strSQL2 & _
                            " Where DocumentID = " & dtDetail.Rows(i)("DocumentID") & _
                            " AND ShopID = " & dtDetail.Rows(i)("ShopID") & " AND " & _
                            " DocDetailID = " & dtDetail.Rows(i)("DocDetailID")
                dbUtil.sqlExecute(strSQL3, objCnn, objTrans)
            End If
        Next
        ' The deletion is limited to the new document, and the trailing ", " of the collected ID
        ' list is cut off.
        If strSQL1 <> "" Then
            strSQL2 = "Delete From DocDetailTemp Where DocumentID = " & newDocID & _
                        " AND ShopID = " & docShopID & " AND DocDetailID IN " & _
                        "(" & Mid(strSQL1, 1, Len(strSQL1) - 2) & ") "
            dbUtil.sqlExecute(strSQL2, objCnn, objTrans)
        End If

        'update detail
        UpdateCompareSmallAmountInDocDetailWhenApproveDocument(dbUtil, objCnn, objTrans, newDocID, docShopID, True, docRefForm)
    End Function
End Class
