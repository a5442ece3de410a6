' Approves a chosen group of transfer documents in one serializable transaction, and provides
' listing helpers that turn query DataTables into typed lists of inventories, vendor groups,
' vendors and materials, plus a private material summary report. The approval first writes average
' cost into the document details and fills a matching temp table keyed by the approving staff ID.
' It then checks which referred documents still have material left, and finishes, approves and
' flags each selected document before committing. Methods with their own Try block turn a caught
' exception into False with the exception text in resultText, and clear resultText on success; the
' others return a module helper's result directly. Most material helpers differ only in fixed
' arguments: 2 for the Prefinish variants, -1 for the others, and 1 for templates where a document
' passes its own inventory ID.
Imports POSMySQL.POSControl
Imports MySql.Data.MySqlClient
Imports POSMySQL.POSControl.CommandFactory
Imports MySql.Data
Imports POSDBSQLFront

Partial Public Class POSInventoryJALLABEXModule

#Region "Document_ApproveDocument"
    ''' <summary>
    ''' selectIndexInList holds positions in searchTransferList, not document IDs, so each index
    ''' must be a valid position in that list. Server time is read once, so every FinishDocument and
    ''' ApproveDocument call in one run gets the same timestamp string. Each selected document is
    ''' approved and has its last order amount and NewSend flag updated. All of this shares one
    ''' transaction: one exception rolls back every document in the group.
    ''' </summary>
    Public Function MultipleDocument_ApproveTransferDocument(ByVal selectIndexInList As Integer(), ByVal searchTransferList As List(Of SearchDocumentResult_Data), ByVal approveStaffID As Integer, ByRef resultText As String) As Boolean
        ' The Or operator evaluates both sides. An empty selection or an empty list returns False
        ' without setting resultText, so the caller sees whatever resultText held before.
        If selectIndexInList.Length = 0 Or searchTransferList.Count = 0 Then
            Return False
        End If

        ' Both arrays start empty (upper bound -1) and grow in step, so slot k of docIDList and
        ' slot k of docTypeList describe the same selected document. Example: selection {2, 0}
        ' gives docIDList {list(2).DocumentID, list(0).DocumentID}.
        Dim docIDList(-1) As Integer
        Dim docTypeList(-1) As Integer
        Dim i As Integer
        Dim docData As SearchDocumentResult_Data
        For i = 0 To selectIndexInList.Length - 1
            docData = searchTransferList(selectIndexInList(i))
            ' ReDim Preserve to an upper bound equal to the current Length grows the array by one
            ' slot and keeps its contents. Example: Length 2 becomes 3, and the new value goes
            ' into index 2.
            ReDim Preserve docIDList(docIDList.Length)
            docIDList(docIDList.Length - 1) = docData.DocumentID
            ReDim Preserve docTypeList(docTypeList.Length)
            docTypeList(docTypeList.Length - 1) = docData.DocumentType
        Next
        ' Shop, date and inventory come from searchTransferList(0), the first entry of the list
        ' rather than the first selected one, and are passed for the whole group. This runs before
        ' BeginTransaction and does not take SQLTrans. A False here returns before the temp table
        ' exists, so nothing needs dropping.
        If DocumentModule.UpdateAvgCostIntoDocDetailWhenApproveDocument(clsVariable, docIDList, searchTransferList(0).DocumentShopID, docTypeList, searchTransferList(0).DocumentDate, searchTransferList(0).DocumentInventoryID, False, resultText) = False Then Return False
        ' The temp table is keyed by approveStaffID. The DRO-failure path, the catch path and the
        ' success path each drop it with the same key.
        InventorySQL.CreateMatchingSelectDocumentTempTable(clsVariable.DocDBUtil, clsVariable.DocConn, approveStaffID)
        Dim curDateTime As String = pRoMiSeUtil.pRoMiSeUtil.FormatDateTimeForMySQL(POSUtilSQL.GetServerCurrentDateTime(clsVariable.DocDBUtil, clsVariable.DocConn))
        ' Serializable isolation; every write below goes through SQLTrans, so the group commits or
        ' rolls back as a whole.
        Dim SQLTrans As MySqlTransaction = clsVariable.DocConn.BeginTransaction(IsolationLevel.Serializable)
        Try
            Dim j As Integer

            '114  Determine automatic create DRO when approve Transfer Document
            'Automatic do Delivery.DRO
            If pRoMiSeProgramProperty.ProgramPropertyFunction.GetProgramPropertyValue(clsVariable.ProgramPropertyList, 1, 0) = 1 Then
                ' With program property 1 set to 1, the DRO helper receives only the selected
                ' indexes, and a False from it rolls back, drops the temp table and returns.
                If DocumentUtil.MultipleDocument_AutoCreateDROForGroupOfTransferDocument(clsVariable, SQLTrans, selectIndexInList, searchTransferList, curDateTime, resultText) = False Then
                    SQLTrans.Rollback()
                    InventorySQL.DropMatchingSelectDocumentTempTable(clsVariable.DocDBUtil, clsVariable.DocConn, approveStaffID)
                    Return False
                End If
            Else
                ' Without automatic DRO, every selected entry of searchTransferList is inserted
                ' into the matching table, with 0 and 0 in the two numeric
                ' slots.
                For i = 0 To selectIndexInList.Length - 1
                    docData = searchTransferList(selectIndexInList(i))
                    ' The document date is formatted with FormatDateForMySQL, the same format
                    ' later passed to ApproveDocument and UpdateMaterialLastOrderAmount.
                    InventorySQL.InsertDataIntoMatchingSelectDocumentTempTable(clsVariable.DocDBUtil, clsVariable.DocConn, SQLTrans, approveStaffID, docData.DocumentID, docData.DocumentShopID, docData.DocumentRefID, docData.DocumentRefShopID, 0, 0, pRoMiSeUtil.pRoMiSeUtil.FormatDateForMySQL(docData.DocumentDate))
                Next
            End If

            InventorySQL.DropTempTableForCalculatePriceForTransfer(clsVariable.DocDBUtil, clsVariable.DocConn, SQLTrans, approveStaffID) '135 Drop Temp Table
            ' This query takes approveStaffID, the key of the matching temp table filled above, so
            ' it has to run after that fill. Its rows are read below by their DocumentID and
            ' DocShopID columns.
            Dim docThatMaterialAmountLeftList As DataTable = InventorySQL.GetDocumentHasMaterialAmountLeftFromGroupOfReferDocument(clsVariable.DocDBUtil, clsVariable.DocConn, SQLTrans, approveStaffID) '260 Get cur left of Qty in Doc that refer to

            Dim docDateStr As String
            For i = 0 To selectIndexInList.Length - 1
                docData = searchTransferList(selectIndexInList(i))
                docDateStr = pRoMiSeUtil.pRoMiSeUtil.FormatDateForMySQL(docData.DocumentDate)
                ' Only a document that refers to another document (DocumentRefID > 0) can cause
                ' that referred document to be finished.
                If docData.DocumentRefID > 0 Then '260 check Material Amount from Doc that refer to
                    Dim isReferToThisDocInMultipleDoc As Boolean = False
                    ' Linear scan of the returned rows. A hit means the referred document is
                    ' listed as still having material left, so FinishDocument is not called for
                    ' it.
                    For j = 0 To docThatMaterialAmountLeftList.Rows.Count - 1
                        ' ID and shop must both match. Example: reference (15, 3) against rows
                        ' holding (15, 3) is a hit, but against rows holding only (15, 4) it is
                        ' not, so document 15 of shop 3 is finished.
                        If docData.DocumentRefID = docThatMaterialAmountLeftList.Rows(j)("DocumentID") And docData.DocumentRefShopID = docThatMaterialAmountLeftList.Rows(j)("DocShopID") Then
                            isReferToThisDocInMultipleDoc = True
                            Exit For
                        End If
                    Next

                    ' Two selected documents referring to the same unlisted document each call
                    ' FinishDocument on it, once per selected document.
                    If isReferToThisDocInMultipleDoc = False Then
                        '106  Update Doc Status when Cur Date = ApproveDoc
                        InventorySQL.FinishDocument(clsVariable.DocDBUtil, clsVariable.DocConn, SQLTrans, docData.DocumentRefID, docData.DocumentRefShopID, curDateTime, clsVariable.HasIsUpdateDocDetailField) '106
                    End If

                End If
                ' Approval runs for every selected document, whether or not it refers to another
                ' one and whether or not that document was finished.
                InventorySQL.ApproveDocument(clsVariable.DocDBUtil, clsVariable.DocConn, SQLTrans, docData.DocumentID, docData.DocumentShopID, docDateStr, approveStaffID, curDateTime, clsVariable.HasIsUpdateDocDetailField) '120 Insert into Action_Log

                '240 Update Material.LastOrderAmount
                InventorySQL.UpdateMaterialLastOrderAmount(clsVariable.DocDBUtil, clsVariable.DocConn, SQLTrans, docData.DocumentID, docData.DocumentShopID, DocumentModule.ReturnDocumentTypeForLastOrderAmount(Document_Data.DocumentFormType.Form_Transfer, docData.DocumentType), MaterialModule.GetInventoryIDForDocumentLastAmount(Document_Data.DocumentFormType.Form_Transfer, docData.DocumentInventoryID, docData.DocumentToInventoryID), docDateStr)
                InventorySQL.UpdateNewSendStatus(clsVariable.DocDBUtil, clsVariable.DocConn, SQLTrans, docData.DocumentID, docData.DocumentShopID, 1) '226 Update Doc.NewSend = 1
            Next

            ' Commit happens only after the loop has handled every selected document. Any
            ' exception before this point goes to the catch block and undoes the whole group.
            SQLTrans.Commit()

        Catch ex As Exception
            ' ex.ToString includes the exception type and stack trace, not just the message.
            resultText = ex.ToString
            SQLTrans.Rollback()

            '46 Insert Error Log
            Dim errMsg As String = "Error Approve Group Of Document " & vbLf & ex.ToString
            ' The error log is written after the rollback and without SQLTrans, so it goes
            ' directly through DocConn.
            POSUtilSQL.InsertErrorDetail(clsVariable.DocDBUtil, clsVariable.DocConn, errMsg) '46 Insert Error Log 

            ' The same program property that chose the DRO branch decides this cleanup. For each
            ' selected document it calls DeleteDocumentThatReferFromThisDocument with the fixed
            ' value 39, outside any transaction.
            If pRoMiSeProgramProperty.ProgramPropertyFunction.GetProgramPropertyValue(clsVariable.ProgramPropertyList, 1, 0) = 1 Then
                For j As Integer = 0 To selectIndexInList.Length - 1
                    docData = searchTransferList(selectIndexInList(j))
                    InventorySQL.DeleteDocumentThatReferFromThisDocument(clsVariable.DocDBUtil, clsVariable.DocConn, docData.DocumentID, docData.DocumentShopID, 39)
                Next
            End If

            InventorySQL.DropMatchingSelectDocumentTempTable(clsVariable.DocDBUtil, clsVariable.DocConn, approveStaffID)
            Return False
        End Try

        ' Reached only after a successful commit. The temp table is dropped here, and resultText
        ' is cleared so callers get an empty text on success.
        InventorySQL.DropMatchingSelectDocumentTempTable(clsVariable.DocDBUtil, clsVariable.DocConn, approveStaffID)
        resultText = ""
        Return True
    End Function
#End Region
#Region "List Document_UpdateAvgCostIntoDocDetail"
    ''' <summary>
    ''' Average cost is written for a single document through the scalar overload, with True where
    ''' the group approval passes False. Any exception becomes False with the exception text in
    ''' resultText.
    ''' </summary>
    Public Function UpdateAvgCostIntoDocDetailForStockOnlyPayment(ByVal docID As Integer, ByVal docShopID As Integer, ByVal docTypeID As Integer, ByVal docDate As Date, ByVal invID As Integer, ByRef resultText As String) As Boolean
        Try
            If DocumentModule.UpdateAvgCostIntoDocDetailWhenApproveDocument(clsVariable, docID, docShopID, docTypeID, docDate, invID, True, resultText) = False Then Return False
        Catch ex As Exception
            resultText = ex.ToString
            Return False
        End Try
        resultText = ""
        Return True
    End Function
#End Region

#Region "Report_SummaryMaterial"
    ''' <summary>
    ''' resultList is passed ByVal, but the converters fill the same List object, so the caller sees
    ''' the added rows. Both branches run the same query and differ in the last Boolean flag and the
    ''' converter. The by-column branch also hands dt, passed to the query, on to
    ''' InsertSummaryMaterialByShopColumnIntoList.
    ''' </summary>
    Private Function SummaryMaterialFromDocumentReport(ByVal viewDocumentTypeID As Integer, ByVal viewDocumentStatus As Integer, ByVal viewGroupOfInventoryID As String, ByVal viewByShopDisplayInColumn As Boolean, ByVal startDate As Date, ByVal endDate As Date, ByVal resultList As List(Of MaterialSummaryForMultipleDocument_Data), ByRef resultText As String) As Boolean
        Dim startDateStr As String
        ' Date.MinValue, the default value of Date, becomes an empty string in place of a
        ' formatted date. Example: a report with no start date sends startDateStr "" while
        ' endDateStr stays formatted.
        If startDate = Date.MinValue Then startDateStr = "" Else startDateStr = pRoMiSeUtil.pRoMiSeUtil.FormatDateForMySQL(startDate)
        Dim endDateStr As String
        If endDate = Date.MinValue Then endDateStr = "" Else endDateStr = pRoMiSeUtil.pRoMiSeUtil.FormatDateForMySQL(endDate)


        Dim dt As New DataTable
        Dim dtList As DataTable
        ' This lookup is outside the Try, so an exception here goes to the caller instead of
        ' coming back as False.
        Dim docFType As Document_Data.DocumentFormType = Document_Data.GetDocumentFrom(clsVariable.DocDBUtil, clsVariable.DocConn, viewDocumentTypeID, New DocumentTypeProperty_Data)
        Try
            If viewByShopDisplayInColumn = False Then
                dtList = InventorySQL.SummaryMaterialReportInEachUnitForRequestDocument(clsVariable.DocDBUtil, clsVariable.DocConn, docFType, viewDocumentTypeID, startDateStr, endDateStr, _
                        viewDocumentStatus, clsVariable.DocCurrentStaffData.iStaffID, True, False, dt)
                If ViewSummaryMaterialReport.InsertSummaryMaterialByShopIntoList(dtList, resultList, resultText) = False Then
                    Return False
                End If
            Else
                dtList = InventorySQL.SummaryMaterialReportInEachUnitForRequestDocument(clsVariable.DocDBUtil, clsVariable.DocConn, docFType, viewDocumentTypeID, startDateStr, endDateStr, _
                             viewDocumentStatus, clsVariable.DocCurrentStaffData.iStaffID, True, True, dt)
                If ViewSummaryMaterialReport.InsertSummaryMaterialByShopColumnIntoList(dtList, dt, resultList, resultText) = False Then
                    Return False
                End If
            End If
        Catch ex As Exception
            resultText = ex.ToString
            Return False
        End Try

        resultText = ""
        Return True
    End Function
#End Region

#Region "Document_ListInventoryName"
    ''' <summary>
    ''' Turns docTypeID into a permission level for ListInventoryStaffCanView: 1 when docTypeID is
    ''' 0, 3 for receipt-like and return forms, 2 for the others. On a branch install, inventories
    ''' with ProductLevelID 1 are then dropped. invList is reset first, so a caller still gets an
    ''' empty list when the query throws.
    ''' </summary>
    Public Function ListInventoryName(ByVal staffRoleID As Integer, ByVal docTypeID As Integer, ByRef invList As List(Of ListInventory_Data), ByRef resultText As String) As Boolean
        invList = New List(Of ListInventory_Data)
        Dim permissionForInv As Integer
        If docTypeID <> 0 Then
            ' As in the report, a failure in this lookup is outside the Try and reaches the
            ' caller.
            Dim docType As Document_Data.DocumentFormType = Document_Data.GetDocumentFrom(clsVariable.DocDBUtil, clsVariable.DocConn, docTypeID, New DocumentTypeProperty_Data)
            Select Case docType
                Case Document_Data.DocumentFormType.Form_DeliveryReceipt, _
                            Document_Data.DocumentFormType.Form_Payment, _
                            Document_Data.DocumentFormType.Form_Transfer, _
                            Document_Data.DocumentFormType.Form_StockOnlyTransfer
                    permissionForInv = 2
                Case Document_Data.DocumentFormType.Form_Receipt, _
                                Document_Data.DocumentFormType.Form_ReturnInvoice, _
                                Document_Data.DocumentFormType.Form_ReturnReceiptFromCustomer, _
                                Document_Data.DocumentFormType.Form_ReturnReceiptFromVendor
                    permissionForInv = 3
                ' Transfer receipts map to 3 like the case above. Example:
                ' Form_StockOnlyTransferReceipt gives 3, while Form_Request matches no listed case
                ' and gets 2 from Case Else.
                Case Document_Data.DocumentFormType.Form_TransferReceipt, Document_Data.DocumentFormType.Form_StockOnlyTransferReceipt
                    permissionForInv = 3
                Case Else
                    permissionForInv = 2
            End Select
        Else
            permissionForInv = 1
        End If

        Dim dt As DataTable
        Dim i As Integer
        Try
            dt = InventorySQL.ListInventoryStaffCanView(clsVariable.DocDBUtil, clsVariable.DocConn, staffRoleID, permissionForInv, clsVariable.OrderInventoryBy)
            ' The list is replaced again here, so rows from a previous call are never mixed in.
            invList = New List(Of ListInventory_Data)
            Dim insertBoolean As Boolean
            For i = 0 To dt.Rows.Count - 1
                'check condition for branch
                If clsVariable.HeadOrBranch = 0 Then
                    insertBoolean = True
                ElseIf dt.Rows(i)("ProductLevelID") = 1 Then
                    insertBoolean = False
                Else
                    insertBoolean = True
                End If
                If insertBoolean = True Then
                    ' DataRow values are passed as Object and converted at the call, so a DBNull
                    ' in these three columns would raise an exception and end in the catch.
                    invList.Add(ListInventory_Data.NewListInventory(dt.Rows(i)("ProductLevelID"), dt.Rows(i)("ProductLevelCode"), dt.Rows(i)("ProductLevelName")))
                End If
            Next
        Catch ex As Exception
            resultText = ex.ToString
            Return False
        End Try

        resultText = ""
        Return True
    End Function
#End Region
#Region "Document_ListInventoryNameForSelectProduction"
    ''' <summary>
    ''' Converts the ID to text and delegates to the String overload. Example: 12 becomes "12".
    ''' </summary>
    Public Function ListInventoryViewForSelectInventory(ByVal viewFromInvID As Integer, ByVal docTypeID As Integer, ByRef invList As List(Of ListInventory_Data), ByRef resultText As String) As Boolean
        Return ListInventoryViewForSelectInventory(CStr(viewFromInvID), docTypeID, invList, resultText)
    End Function

    ''' <summary>
    ''' Only a Form_Request document with program property 5 set to 1 passes that property's text
    ''' value as invListStr; every other case passes an empty string. The String type lets a caller
    ''' pass viewFromInvID as text straight to ListInventoryViewForSelectShop.
    ''' </summary>
    Public Function ListInventoryViewForSelectInventory(ByVal viewFromInvID As String, ByVal docTypeID As Integer, ByRef invList As List(Of ListInventory_Data), ByRef resultText As String) As Boolean
        'Get Permission to View Other Inventory Cost
        Dim docFType As Document_Data.DocumentFormType = Document_Data.GetDocumentFrom(clsVariable.DocDBUtil, clsVariable.DocConn, docTypeID, New DocumentTypeProperty_Data)
        Dim invListStr As String
        Select Case docFType
            Case Document_Data.DocumentFormType.Form_Request
                '17 Determine Program Pty Allow user to view other branch cost
                '0	Not allow User to see other branch inventory when request material 
                '1	Allow User to See other branch inventory when request material 
                If pRoMiSeProgramProperty.ProgramPropertyFunction.GetProgramPropertyValue(clsVariable.ProgramPropertyList, 5, 0) = 1 Then
                    '18 Determine summary Inventory list that not Allow User to see default price when Request Material 
                    '(Not allow to see Default Price When Request Material
                    invListStr = pRoMiSeProgramProperty.ProgramPropertyFunction.GetProgramPropertyTextValue(clsVariable.ProgramPropertyList, 5, "")
                Else
                    invListStr = ""
                End If
            Case Else
                invListStr = ""
        End Select


        Dim dt As DataTable
        Dim i As Integer
        Try
            dt = InventorySQL.ListInventoryViewForSelectShop(clsVariable.DocDBUtil, clsVariable.DocConn, viewFromInvID, invListStr, clsVariable.OrderInventoryBy)
            invList = New List(Of ListInventory_Data)
            For i = 0 To dt.Rows.Count - 1
                ' This list carries only InventoryID and InventoryName; the code is always an
                ' empty string here, unlike ListInventoryName, which fills ProductLevelCode.
                invList.Add(ListInventory_Data.NewListInventory(dt.Rows(i)("InventoryID"), "", dt.Rows(i)("InventoryName")))
            Next
        Catch ex As Exception
            resultText = ex.ToString
            Return False
        End Try

        resultText = ""
        Return True
    End Function
#End Region

#Region "Vendor"
    ''' <summary>
    ''' invListStr is the program property 6 text only when property 6 is 1 and DefaultDocShopID is
    ''' not 1; otherwise it is empty. vendorGroupList is created only inside the Try, so an
    ''' exception from ListVendorGroup leaves the caller's list as it was.
    ''' </summary>
    Public Function Vendor_ListVendorGroup(ByRef vendorGroupList As List(Of ListVendorGroup_Data), ByRef resultText As String) As Boolean
        Dim vendorGroupDT As DataTable
        Dim i As Integer
        Dim invListStr As String

        '9 Determine Program Pty Allow user to order item from other branch
        '0	Not allow User to Order Material from other branch
        '1	Allow User to Order Material from other branch
        If pRoMiSeProgramProperty.ProgramPropertyFunction.GetProgramPropertyValue(clsVariable.ProgramPropertyList, 6, 0) = 1 Then
            '10 Determine Inventory List that program permit to Order
            If clsVariable.DefaultDocShopID <> 1 Then
                ' Shop 1 never gets the restricted list, even with property 6 enabled.
                invListStr = pRoMiSeProgramProperty.ProgramPropertyFunction.GetProgramPropertyTextValue(clsVariable.ProgramPropertyList, 6, "")
            Else
                invListStr = ""
            End If
        Else
            invListStr = ""
        End If

        Try
            vendorGroupDT = InventorySQL.ListVendorGroup(clsVariable.DocDBUtil, clsVariable.DocConn, invListStr)
            vendorGroupList = New List(Of ListVendorGroup_Data)
            For i = 0 To vendorGroupDT.Rows.Count - 1
                ' DBNull in code or name is overwritten with "" in the DataTable row itself, so
                ' NewListVendorGroup gets strings for these two columns. VendorGroupID and ShopID
                ' are passed without a DBNull check.
                If IsDBNull(vendorGroupDT.Rows(i)("VendorGroupCode")) Then vendorGroupDT.Rows(i)("VendorGroupCode") = ""
                If IsDBNull(vendorGroupDT.Rows(i)("VendorGroupName")) Then vendorGroupDT.Rows(i)("VendorGroupName") = ""
                vendorGroupList.Add(ListVendorGroup_Data.NewListVendorGroup(vendorGroupDT.Rows(i)("VendorGroupID"), vendorGroupDT.Rows(i)("ShopID"), vendorGroupDT.Rows(i)("VendorGroupCode"), vendorGroupDT.Rows(i)("VendorGroupName")))
            Next
        Catch ex As Exception
            resultText = ex.ToString
            Return False
        End Try

        resultText = ""
        Return True
    End Function

    Public Function Vendor_ListVendor(ByVal vendorGroupID As Integer, ByVal vendorShopID As Integer, ByRef vendorList As List(Of ListVendorDetail_Data), ByRef resultText As String) As Boolean
        ' The vendor query uses the current document language ID, and the DataTable goes straight
        ' to VendorModule for conversion into the list.
        Return VendorModule.InsertVendorFromDataTableToList(InventorySQL.ListVendors(clsVariable.DocDBUtil, clsVariable.DocConn, vendorGroupID, vendorShopID, clsVariable.DocLangID), vendorList, resultText)
    End Function

    Public Function Vendor_SearchVendorByCode(ByVal searchCode As String, ByRef vendorList As List(Of ListVendorDetail_Data), ByRef resultText As String) As Boolean
        ' Code and name searches share one helper; True selects the code search and False the name
        ' search.
        Return VendorModule.SearchVendorByCodeOrName(clsVariable, searchCode, True, vendorList, resultText)
    End Function

    Public Function Vendor_SearchVendorByName(ByVal searchCode As String, ByRef vendorList As List(Of ListVendorDetail_Data), ByRef resultText As String) As Boolean
        Return VendorModule.SearchVendorByCodeOrName(clsVariable, searchCode, False, vendorList, resultText)
    End Function

    Public Function Vendor_ListVendor_FullDetail(ByVal vendorGroupID As Integer, ByVal vendorShopID As Integer, ByRef vendorList As List(Of VendorFullDetail_Data), ByRef resultText As String) As Boolean
        Return VendorModule.InsertVendorFromDataTableToList_FullDetail(clsVariable, InventorySQL.ListVendors(clsVariable.DocDBUtil, clsVariable.DocConn, vendorGroupID, vendorShopID, clsVariable.DocLangID), vendorList, resultText)
    End Function

    Public Function Vendor_SearchVendorByCode_FullDetail(ByVal searchCode As String, ByRef vendorList As List(Of VendorFullDetail_Data), ByRef resultText As String) As Boolean
        ' Same code/name switch as the short-detail search, but filling full vendor details.
        Return VendorModule.SearchVendorByCodeOrName_FullDetail(clsVariable, searchCode, True, vendorList, resultText)
    End Function

    Public Function Vendor_SearchVendorByName_FullDetail(ByVal searchCode As String, ByRef vendorList As List(Of VendorFullDetail_Data), ByRef resultText As String) As Boolean
        Return VendorModule.SearchVendorByCodeOrName_FullDetail(clsVariable, searchCode, False, vendorList, resultText)
    End Function

    Public Function Vendor_GetVendorDetail(ByVal vendorID As Integer, ByVal vendorGroupID As Integer, ByVal vendorShopID As Integer) As VendorFullDetail_Data
        Return VendorModule.GetVendorFullDetail(clsVariable, vendorID)
    End Function

    Public Function Vendor_GetVendorDetail(ByVal vendorID As Integer) As VendorFullDetail_Data
        Return VendorModule.GetVendorFullDetail(clsVariable, vendorID)
    End Function
#End Region

#Region "Material_Prefinish"
    ''' <summary>
    ''' Passes the document's own list mode, inventory, material set and group type, with 2 as the
    ''' fixed last filter. Material_ListMaterialGroup is the same call with -1.
    ''' </summary>
    Public Function Material_ListPrefinishMaterialGroup(ByVal docData As Document_Data, _
       ByRef materialGroupList As List(Of ListMaterialGroup_Data), ByRef resultText As String) As Boolean
        Return MaterialModule.ListMaterialGroup(clsVariable, docData.ListMaterialBy, docData.DocumentInventoryID, _
                                    docData.GroupOfMaterialUseInThisDocument, docData.MaterialGroupType, 2, _
                                    materialGroupList, resultText)
    End Function

    Public Function Material_ListMaterialGroup(ByVal docData As Document_Data, _
       ByRef materialGroupList As List(Of ListMaterialGroup_Data), ByRef resultText As String) As Boolean
        Return MaterialModule.ListMaterialGroup(clsVariable, docData.ListMaterialBy, docData.DocumentInventoryID, _
                                    docData.GroupOfMaterialUseInThisDocument, docData.MaterialGroupType, -1, _
                                    materialGroupList, resultText)
    End Function

    Public Function Material_ListPrefinishMaterialGroup(ByVal docTempData As DocumentTemplate_Data, _
       ByRef materialGroupList As List(Of ListMaterialGroup_Data), ByRef resultText As String) As Boolean
        ' Templates carry no inventory, so 1 is passed in the inventory slot where document
        ' overloads pass DocumentInventoryID.
        Return MaterialModule.ListMaterialGroup(clsVariable, docTempData.ListMaterialBy, 1, _
                                    docTempData.GroupOfMaterialUseInThisDocument, docTempData.MaterialGroupType, 2, _
                                    materialGroupList, resultText)
    End Function

    Public Function Material_ListMaterialGroup(ByVal docTempData As DocumentTemplate_Data, _
       ByRef materialGroupList As List(Of ListMaterialGroup_Data), ByRef resultText As String) As Boolean
        Return MaterialModule.ListMaterialGroup(clsVariable, docTempData.ListMaterialBy, 1, _
                                    docTempData.GroupOfMaterialUseInThisDocument, docTempData.MaterialGroupType, -1, _
                                    materialGroupList, resultText)
    End Function

    Public Function Material_ListPrefinishMaterialDept(ByVal materialGroupID As Integer, ByVal docData As Document_Data, _
        ByRef materialDeptList As List(Of ListMaterialDept_Data), ByRef resultText As String) As Boolean
        ' Same pattern as the group lists, filtered by materialGroupID: 2 here, -1 in
        ' Material_ListMaterialDept.
        Return MaterialModule.ListMaterialDept(clsVariable, materialGroupID, docData.ListMaterialBy, _
                                    docData.DocumentInventoryID, docData.GroupOfMaterialUseInThisDocument, _
                                    2, materialDeptList, resultText)
    End Function

    Public Function Material_ListMaterialDept(ByVal materialGroupID As Integer, ByVal docData As Document_Data, _
        ByRef materialDeptList As List(Of ListMaterialDept_Data), ByRef resultText As String) As Boolean
        Return MaterialModule.ListMaterialDept(clsVariable, materialGroupID, docData.ListMaterialBy, _
                                    docData.DocumentInventoryID, docData.GroupOfMaterialUseInThisDocument, _
                                    -1, materialDeptList, resultText)
    End Function

    Public Function Material_ListPrefinishMaterialDept(ByVal materialGroupID As Integer, ByVal docTempData As DocumentTemplate_Data, _
        ByRef materialDeptList As List(Of ListMaterialDept_Data), ByRef resultText As String) As Boolean
        ' Template version: inventory 1 in place of the document inventory, with the Prefinish
        ' filter 2.
        Return MaterialModule.ListMaterialDept(clsVariable, materialGroupID, docTempData.ListMaterialBy, _
                                    1, docTempData.GroupOfMaterialUseInThisDocument, _
                                    2, materialDeptList, resultText)
    End Function

    Public Function Material_ListMaterialDept(ByVal materialGroupID As Integer, ByVal docTempData As DocumentTemplate_Data, _
        ByRef materialDeptList As List(Of ListMaterialDept_Data), ByRef resultText As String) As Boolean
        Return MaterialModule.ListMaterialDept(clsVariable, materialGroupID, docTempData.ListMaterialBy, _
                                    1, docTempData.GroupOfMaterialUseInThisDocument, _
                                    -1, materialDeptList, resultText)
    End Function

    Public Function Material_ListPrefinishMaterial(ByVal materialGroupID As Integer, ByVal materialDeptID As Integer, ByVal docData As Document_Data, _
                ByRef materialList As List(Of ListMaterialDetail_Data), ByRef resultText As String) As Boolean
        ' Every material listing in this region calls InsertMaterialFromDataTableToList with the
        ' same trailing constants: 0, Decimal.Zero, Decimal.Zero and False.
        Return MaterialModule.InsertMaterialFromDataTableToList(clsVariable, MaterialSQL.ListMaterial(clsVariable.DocDBUtil, clsVariable.DocConn, materialGroupID, materialDeptID, docData.ListMaterialBy, docData.DocumentInventoryID, docData.GroupOfMaterialUseInThisDocument, 2), 0, Decimal.Zero, Decimal.Zero, False, materialList, resultText)
    End Function

    Public Function Material_ListAllPrefinishMaterial(ByRef materialList As List(Of ListMaterialDetail_Data), ByRef resultText As String) As Boolean
        ' Lists Prefinish materials with no group or department (-1, -1),
        ' NameCodeSearchResult.NONE, inventory 1 and an empty material set, independent of any
        ' document.
        Return MaterialModule.InsertMaterialFromDataTableToList(clsVariable, MaterialSQL.ListMaterial(clsVariable.DocDBUtil, clsVariable.DocConn, -1, -1, MaterialSQL.NameCodeSearchResult.NONE, 1, "", 2), 0, Decimal.Zero, Decimal.Zero, False, materialList, resultText)
    End Function

    Public Function Material_ListPrefinishMaterial(ByVal materialDeptID As Integer, ByVal docData As Document_Data, _
                ByRef materialList As List(Of ListMaterialDetail_Data), ByRef resultText As String) As Boolean
        ' Group -1 is passed so only the department narrows the list. Example: department 8 lists
        ' Prefinish materials of department 8 from every group.
        Return Material_ListPrefinishMaterial(-1, materialDeptID, docData, materialList, resultText)
    End Function

    Public Function Material_ListPrefinishMaterial(ByVal materialGroupID As Integer, ByVal materialDeptID As Integer, ByVal docTempData As DocumentTemplate_Data, _
                ByRef materialList As List(Of ListMaterialDetail_Data), ByRef resultText As String) As Boolean
        Return MaterialModule.InsertMaterialFromDataTableToList(clsVariable, MaterialSQL.ListMaterial(clsVariable.DocDBUtil, clsVariable.DocConn, materialGroupID, materialDeptID, docTempData.ListMaterialBy, 1, docTempData.GroupOfMaterialUseInThisDocument, 2), 0, Decimal.Zero, Decimal.Zero, False, materialList, resultText)
    End Function

    Public Function Material_ListPrefinishMaterial(ByVal materialDeptID As Integer, ByVal docTempData As DocumentTemplate_Data, _
                ByRef materialList As List(Of ListMaterialDetail_Data), ByRef resultText As String) As Boolean
        Return Material_ListPrefinishMaterial(-1, materialDeptID, docTempData, materialList, resultText)
    End Function

    Public Function Material_ListMaterial(ByVal materialGroupID As Integer, ByVal materialDeptID As Integer, ByVal docData As Document_Data, _
                    ByRef materialList As List(Of ListMaterialDetail_Data), ByRef resultText As String) As Boolean
        ' Same query as the Prefinish version, but with -1 as the last argument.
        Return MaterialModule.InsertMaterialFromDataTableToList(clsVariable, MaterialSQL.ListMaterial(clsVariable.DocDBUtil, clsVariable.DocConn, materialGroupID, materialDeptID, docData.ListMaterialBy, docData.DocumentInventoryID, docData.GroupOfMaterialUseInThisDocument, -1), 0, Decimal.Zero, Decimal.Zero, False, materialList, resultText)
    End Function

    Public Function Material_ListMaterial(ByVal materialDeptID As Integer, ByVal docData As Document_Data, _
                    ByRef materialList As List(Of ListMaterialDetail_Data), ByRef resultText As String) As Boolean
        ' Department-only overload; delegates with group -1 like its Prefinish counterpart.
        Return Material_ListMaterial(-1, materialDeptID, docData, materialList, resultText)
    End Function

    Public Function Material_ListMaterial(ByVal materialGroupID As Integer, ByVal materialDeptID As Integer, ByVal docTempData As DocumentTemplate_Data, _
                    ByRef materialList As List(Of ListMaterialDetail_Data), ByRef resultText As String) As Boolean
        Return MaterialModule.InsertMaterialFromDataTableToList(clsVariable, MaterialSQL.ListMaterial(clsVariable.DocDBUtil, clsVariable.DocConn, materialGroupID, materialDeptID, docTempData.ListMaterialBy, 1, docTempData.GroupOfMaterialUseInThisDocument, -1), 0, Decimal.Zero, Decimal.Zero, False, materialList, resultText)
    End Function

    Public Function Material_ListMaterial(ByVal materialDeptID As Integer, ByVal docTempData As DocumentTemplate_Data, _
                    ByRef materialList As List(Of ListMaterialDetail_Data), ByRef resultText As String) As Boolean
        Return Material_ListMaterial(-1, materialDeptID, docTempData, materialList, resultText)
    End Function

    Public Function Material_GetMaterialByID(ByVal materialID As String, ByRef materialList As List(Of ListMaterialDetail_Data), ByRef resultText As String) As Boolean
        ' CInt on the string throws InvalidCastException for non-numeric text such as "A1" before
        ' any query runs, so the exception reaches the caller instead of coming back as False.
        Return MaterialModule.InsertMaterialFromDataTableToList(clsVariable, MaterialSQL.GetMaterialDetail(clsVariable.DocDBUtil, clsVariable.DocConn, CInt(materialID)), 0, Decimal.Zero, Decimal.Zero, False, materialList, resultText)
    End Function

    Public Function Material_GetPrefinishMaterialByCode(ByVal materialCode As String, ByVal docData As Document_Data, _
                        ByRef materialList As List(Of ListMaterialDetail_Data), ByRef resultText As String) As Boolean
        ' A scanned or typed code is resolved with the document's filters and the Prefinish value
        ' 2; Material_GetMaterialByCode passes -1 instead.
        Return MaterialModule.ReadMaterialCodeAndInsertIntoMaterialList(clsVariable, materialCode, docData.ListMaterialBy, _
                                        docData.DocumentInventoryID, docData.GroupOfMaterialUseInThisDocument, docData.MaterialGroupType, 2, _
                                        materialList, resultText)
    End Function

    Public Function Material_GetMaterialByCode(ByVal materialCode As String, ByVal docData As Document_Data, _
                        ByRef materialList As List(Of ListMaterialDetail_Data), ByRef resultText As String) As Boolean
        Return MaterialModule.ReadMaterialCodeAndInsertIntoMaterialList(clsVariable, materialCode, docData.ListMaterialBy, _
                                        docData.DocumentInventoryID, docData.GroupOfMaterialUseInThisDocument, docData.MaterialGroupType, -1, _
                                        materialList, resultText)
    End Function
#End Region
End Class
