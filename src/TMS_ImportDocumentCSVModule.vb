Imports MySql.Data.MySqlClient
Imports pRoMiSeUtil.pRoMiSeUtil

''' <summary>
''' Writes a document read from an Ixtebex (TMS) CSV file into the database. Everything runs in the
''' transaction the caller passes; nothing here commits it or rolls it back.
''' </summary>
Module TMS_ImportDocumentCSVModule

    ''' <summary>
    ''' Creates one saved document (status 1, numbered for its type, shop and month) with all its
    ''' lines from importDocData, under the shop of its inventory, and returns its ID and shop ID.
    ''' Nothing is written when the data is marked as not insertable, has no lines, is dated on or
    ''' before the inventory's last stock count, or names a material that does not exist; the answer
    ''' is then False with resultText set. updateDate is a MySQL date-time expression (quoted), as
    ''' the other document writers take it, and importStaffID is recorded as creator and updater.
    ''' </summary>
    Friend Function TMSImportDocumentDataToDB(ByVal clsVariable As ClassGlobalVariable, ByVal dbTrans As MySqlTransaction, _
                                              ByVal importDocData As Ixtebex_ImportCSVFile_Document_Data, _
                                              ByVal importStaffID As Integer, ByVal updateDate As String, _
                                              ByRef resultDocID As Integer, ByRef resultDocShopID As Integer, _
                                              ByRef resultText As String) As Boolean
        resultDocID = 0
        resultDocShopID = 0
        If importDocData.CanInsertData = False Then
            resultText = "This document cannot be imported."
            Return False
        End If
        If importDocData.ImportDocDetailList.Count = 0 Then
            resultText = "This document has no material to import."
            Return False
        End If
        If DocumentModule.CheckValidDocumentDateForSaveNewDocument(clsVariable, Nothing, importDocData.InventoryID, importDocData.DocumentDate, resultText) = False Then
            Return False
        End If

        ' Every material must exist; a line without its small unit takes the material's.
        Dim unitSmallIDs As New List(Of Integer)
        For Each iDetail As Ixtebex_ImportCSVFile_DocumentDetail_Data In importDocData.ImportDocDetailList
            Dim dtMaterial As DataTable = MaterialSQL.GetMaterialDetail(clsVariable.DocDBUtil, clsVariable.DocConn, iDetail.MaterialID)
            If dtMaterial.Rows.Count = 0 Then
                resultText = "MaterialID = " & iDetail.MaterialID & " is not found."
                Return False
            End If
            If iDetail.UnitSmallID <> 0 Then
                unitSmallIDs.Add(iDetail.UnitSmallID)
            Else
                unitSmallIDs.Add(CInt(dtMaterial.Rows(0)("UnitSmallID")))
            End If
        Next

        Dim docDate As String = FormatDateForMySQL(importDocData.DocumentDate)
        Dim dueDate As String
        If importDocData.DocumentDueDate = Date.MinValue Then
            dueDate = "NULL"
        Else
            dueDate = FormatDateTimeForMySQL(importDocData.DocumentDueDate)
        End If
        Dim docShopID As Integer = importDocData.InventoryID
        Dim newDocID As Integer
        Try
            newDocID = POSDBSQLFront.POSDocumentIDSQL.GetNewDocumentID(clsVariable.DocDBUtil, clsVariable.DocConn, dbTrans, clsVariable.HeadOrBranch, docShopID)
            InventorySQL.CreateNewDocument(clsVariable.DocDBUtil, clsVariable.DocConn, dbTrans, clsVariable.dtDocumentField, newDocID, docShopID, _
                                           importDocData.InventoryID, importDocData.ToInventoryID, 0, importDocData.DocumentTypeID, 1, docDate, _
                                           0, 0, 0, 0, 0, 0, dueDate, Trim(importDocData.Remark), updateDate, importStaffID)
            InventorySQL.InsertDocumentHeader(clsVariable.DocDBUtil, clsVariable.DocConn, dbTrans, newDocID, docShopID, importDocData.DocumentTypeID, _
                                              importDocData.DocumentDate, clsVariable.DocYearSettingType, clsVariable.DocLangID, False)
            ' Header fields are written by form, as SaveDocumentDataIntoDB does.
            Select Case importDocData.DocumentForm
                Case 0, 7, 8
                    InventorySQL.UpdatePODocument(clsVariable.DocDBUtil, clsVariable.DocConn, dbTrans, newDocID, docShopID, importDocData.InventoryID, _
                                                  importDocData.VendorID, importDocData.VendorGroupID, importDocData.VendorShopID, docDate, Trim(importDocData.Remark), _
                                                  Trim(importDocData.InvoiceRef), 0, 0, dueDate, clsVariable.DefaultShopVAT, updateDate, importStaffID)
                Case Else
                    Dim invoiceBeforeVAT As Integer = 0
                    Select Case importDocData.DocumentForm
                        Case 2, 3, 5
                            invoiceBeforeVAT = 1
                    End Select
                    InventorySQL.UpdateRequestOrTransferOrRODocument(clsVariable.DocDBUtil, clsVariable.DocConn, dbTrans, newDocID, docShopID, docDate, _
                                                                     Trim(importDocData.Remark), importDocData.InventoryID, importDocData.ToInventoryID, _
                                                                     Trim(importDocData.InvoiceRef), invoiceBeforeVAT, clsVariable.DefaultShopVAT, dueDate, updateDate, importStaffID)
            End Select

            ' All lines go in one insert. OriginalUnitSmallAmount is kept as the line's request
            ' (first ordered) amount for comparing.
            Dim sbDetail As New System.Text.StringBuilder
            Dim productTax, productNetPrice As Decimal
            For i As Integer = 0 To importDocData.ImportDocDetailList.Count - 1
                Dim iDetail As Ixtebex_ImportCSVFile_DocumentDetail_Data = importDocData.ImportDocDetailList(i)
                DocumentModule.CalculateMaterialNetPriceAndTax(clsVariable, iDetail.Amount * iDetail.PricePerUnit, iDetail.MaterialTaxType, productTax, productNetPrice)
                If i > 0 Then sbDetail.Append(", ")
                sbDetail.Append(InventorySQL.StringForAddNewDocumentDetail(clsVariable.dtDocDetailField, newDocID, docShopID, i + 1, iDetail.MaterialID, iDetail.Amount, _
                                                                           0, 0, iDetail.PricePerUnit, 0, iDetail.PricePerUnit, productTax, iDetail.MaterialTaxType, _
                                                                           unitSmallIDs(i), iDetail.UnitLargeID, iDetail.UnitName, iDetail.UnitSmallAmount, productNetPrice, _
                                                                           iDetail.OriginalUnitSmallAmount, 0, 0, 0, 1, "", 0, 0, 0, 0, 0, 0, 0, "", "", "", "", "", 0, 0))
            Next
            InventorySQL.InsertGroupOfDocumentDetail(clsVariable.DocDBUtil, clsVariable.DocConn, dbTrans, clsVariable.dtDocDetailField, sbDetail.ToString, False)
        Catch ex As Exception
            resultText = ex.ToString
            Return False
        End Try

        importDocData.ResultDocumentID = newDocID
        importDocData.ResultDocumentShopID = docShopID
        resultDocID = newDocID
        resultDocShopID = docShopID
        resultText = ""
        Return True
    End Function

End Module
