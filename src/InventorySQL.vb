' Shared query helpers read inventory settings, staff details, document type settings and
' permissions over a caller-supplied MySqlConnection. Each helper builds its SQL by string
' concatenation and passes it to the CDBUtil instance, through List for reads and sqlExecute for
' the update. The alert-box search first collects the staff role's visible inventories. It then
' calls GetValidDocumentTypeStaffCanAccessForAlertBox to get a comma-separated list of permitted
' document type IDs. Both results are embedded as IN filters in its final query.
Imports POSMySQL.POSControl
Imports MySql.Data.MySqlClient

Partial Friend Class InventorySQL

    Public Shared Function GetProperty(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection) As DataTable
        Dim sSQL As String = "Select * From Property "

        Return dbUtil.List(sSQL, objCnn)
    End Function

    ''' <summary>
    ''' Looks up CompanyVAT for the given company ID and falls back to 7 when no CompanyProfile row
    ''' matches. The returned column value is converted implicitly to Decimal.
    ''' </summary>
    Public Shared Function GetShopVAT(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal invID As Integer) As Decimal
        Dim sSQL As String

        sSQL = "Select CompanyVAT From CompanyProfile Where CompanyID = " & invID
        Dim dt As DataTable = dbUtil.List(sSQL, objCnn)
        If dt.Rows.Count = 0 Then Return CDec(7)
        Return dt.Rows(0).Item("CompanyVAT")
    End Function

    Public Shared Function GetStaffDetail(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal staffID As Integer) As DataTable
        Dim sSQL As String

        sSQL = "Select StaffID, StaffRoleID, StaffCode, StaffFirstName, StaffLastName From Staffs Where StaffID = " & staffID

        Return dbUtil.List(sSQL, objCnn)
    End Function

    ''' <summary>
    ''' Returns True only when a ProgramPropertyValue row exists for ProgramTypeID 1, PropertyID
    ''' 1049 and this KeyID, and its PropertyValue is non-zero. A missing row and a zero value both
    ''' give False.
    ''' </summary>
    Public Shared Function IsShopOpen24Hour(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal invID As Integer) As Boolean
        Dim sSQL As String

        sSQL = "Select * From ProgramPropertyValue Where ProgramTypeID = 1 AND PropertyID = 1049 AND KeyID = " & invID
        Dim dt As DataTable = dbUtil.List(sSQL, objCnn)
        If dt.Rows.Count = 0 Then Return False
        If dt.Rows(0).Item("PropertyValue") = 0 Then Return False

        Return True
    End Function

    ''' <summary>
    ''' Any exception from the query is swallowed and an empty DataTable is returned, so callers see
    ''' "no settings" rather than an error. The next two helpers handle failures the same way.
    ''' </summary>
    Public Shared Function GetDocumentTypeProperty(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal docTypeID As Integer) As DataTable
        Dim sSQL As String

        sSQL = "Select * From DocumentTypeProperty Where DocumentTypeID = " & docTypeID
        Try
            Return dbUtil.List(sSQL, objCnn)
        Catch ex As Exception
            Return New DataTable
        End Try
    End Function

    Public Shared Function GetPOFromBatchProperty(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal poID As Integer) As DataTable
        Dim sSQL As String

        sSQL = "Select * From DocumentCreatePOFromBatchSetting Where POID = " & poID
        Try
            Return dbUtil.List(sSQL, objCnn)
        Catch ex As Exception
            Return New DataTable
        End Try
    End Function

    Public Shared Function GetStockCountRequestProperty(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal srID As Integer) As DataTable
        Dim sSQL As String

        sSQL = "Select * From DocumentStockCountRequestSetting Where StockRequestID = " & srID
        Try
            Return dbUtil.List(sSQL, objCnn)
        Catch ex As Exception
            Return New DataTable
        End Try
    End Function

    Public Shared Function ListDocumentTypeTransferGroup(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection) As DataTable
        Dim sSQL As String = "Select * From DocumentTypeTransferGroupProperty Where Activated = 1 "

        Return dbUtil.List(sSQL, objCnn)
    End Function

    Public Shared Function ListAllDocumentTypeName(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal langID As Integer) As DataTable
        Dim sSQL As String

        sSQL = "Select Distinct DocumentTypeID, DocumentTypeName From DocumentType Where LangID = " & langID

        Return dbUtil.List(sSQL, objCnn)
    End Function

    ''' <summary>
    ''' Returns the first matching AdjustDocumentTypeID, or 0 when the document type has no adjust
    ''' reference row.
    ''' </summary>
    Public Shared Function GetAdjustDocumentTypeID(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal docTypeID As Integer) As Integer
        Dim sSQL As String

        sSQL = "Select AdjustDocumentTypeID From AdjustDocumentTypeReference Where DocumentTypeID = " & docTypeID
        Dim dt As DataTable = dbUtil.List(sSQL, objCnn)
        If dt.Rows.Count > 0 Then
            Return CInt(dt.Rows(0).Item("AdjustDocumentTypeID"))
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' updateDate is inserted into the SQL without quotes, so the caller must pass a complete SQL
    ''' expression, either a quoted literal or a function call. Both AlreadyExportTo flags are
    ''' cleared alongside the update stamp.
    ''' </summary>
    Public Shared Function UpdateDocumentUpdateDate(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal docID As Integer, ByVal docShopID As Integer, ByVal updateDate As String, ByVal updateBy As Integer) As Integer
        Dim sSQL As String

        sSQL = "Update Document Set UpdateBy = " & updateBy & ", UpdateDate = " & updateDate & _
               ", AlreadyExportToHQ = 0, AlreadyExportToBranch = 0 Where DocumentID = " & docID & " AND ShopID = " & docShopID

        Return dbUtil.sqlExecute(sSQL, objCnn)
    End Function

#Region "Staff Permission"
    ''' <summary>
    ''' Get staff permission for document
    ''' </summary>
    Public Shared Function GetStaffDocumentPremission(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal staffRoleID As Integer) As DataTable
        ' Returns every permission item of the role with no group filter, unlike the alert-box
        ' helper below, which restricts to permission groups 24 and 25.
        Dim sSQL As String
        sSQL = " Select PermissionItemID From StaffPermission " & _
               " Where StaffRoleID = " & staffRoleID

        Return dbUtil.List(sSQL, objCnn)
    End Function
    ''' <summary>
    ''' Get Valid Document Type Id for search document from other inventory
    ''' </summary>
    Private Shared Function GetValidDocumentTypeStaffCanAccessForAlertBox(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal staffRoleID As Integer, _
                                                                          ByVal isForDocumentFromOtherInventory As Boolean, ByVal isSearchForNotRecivePO As Boolean, _
                                                                          ByVal isOnlyStockCount As Boolean) As String
        ' Builds a comma-separated list of DocumentTypeIDs for use inside an SQL IN clause, and
        ' returns "-1" when the list would be empty so the clause is never left blank. It collects
        ' two lists side by side: document form IDs, later expanded to their type IDs through
        ' DocumentTypeProperty, and type IDs added directly.
        Dim sSQL As String
        '14/06/2018 Stock Request - 15096	 ตั้งค่าใบขอราคาซื้อ (Draft PO)
        sSQL = "Select s.* From PermissionItem p, StaffPermission s " & _
               "Where p.PermissionItemID = s.PermissionItemID AND s.StaffRoleID = " & staffRoleID & " AND p.PermissionGroupID IN (24,25) "
        ' Only permissions in groups 24 and 25 are loaded. Every later dtPermission.Select check,
        ' including 15056, 15050 and 1565, can therefore match only if that item belongs to one of
        ' these groups.
        Dim dtPermission As DataTable = dbUtil.List(sSQL, objCnn)
        Dim sDocFormID As String = ""
        Dim sDocPermissionID As String = ""
        If dtPermission.Rows.Count <> 0 Then
            ' When isForDocumentFromOtherInventory is True, only 15048, 15047 and 15119 add
            ' entries. For example, a role holding 15047 and 15062 then yields form "3, " and type
            ' "3, ", while 15062 is ignored.
            If isSearchForNotRecivePO = False Then '====== In case find document other inventory or document to receive ======
                Dim i As Integer
                For i = 0 To dtPermission.Rows.Count - 1
                    Select Case dtPermission.Rows(i).Item("PermissionItemID")
                        Case 15045, 15127 '15045 ตั้งค่าใบโอนย้ายภายใน (Transfer), 15127 ตั้งค่าใบเบิกวัตทุดิบ (Requisition)
                            If isForDocumentFromOtherInventory = False Then
                                sDocFormID = sDocFormID & "1, "
                                ' 01 is an integer literal, so it is appended as "1".
                                sDocPermissionID = sDocPermissionID & 01 & ", "
                            End If
                        Case 15061, 15128 '15061 ตั้งค่าใบโอนย้ายภายนอก (Transfer_Out)
                            If isForDocumentFromOtherInventory = False Then
                                sDocFormID = sDocFormID & "2, "
                                sDocPermissionID = sDocPermissionID & 2 & ", "
                            End If
                        Case 15062 '15062 ตั้งค่าใบรับเข้า (Receive_Transfer)
                            If isForDocumentFromOtherInventory = False Then
                                sDocFormID = sDocFormID & "8, "
                                sDocPermissionID = sDocPermissionID & 39 & ", "
                            End If
                        Case 15096 ' 15096	 ตั้งค่าใบขอราคาซื้อ (Draft PO) 
                        Case 15140 ' 02/02/2017 15140	 ตั้งค่าใบฝากขาย (Consignment)
                            If isForDocumentFromOtherInventory = False Then
                                sDocPermissionID = sDocPermissionID & 63 & ", "
                            End If
                        Case 15048 '15048 ตั้งค่าใบตั้งหนี้ (Invoice)
                            sDocFormID = sDocFormID & "4, "
                            sDocPermissionID = sDocPermissionID & 17 & ", "
                        Case 15047 '15047 ตั้งค่าใบสั่งซื้อสินค้า (PO)
                            sDocFormID = sDocFormID & "3, "
                            sDocPermissionID = sDocPermissionID & 3 & ", "
                        Case 15119 '15119 ตั้งค่าใบตัดหนี้ (Debit Revocation)
                            sDocFormID = sDocFormID & "6, "
                            sDocPermissionID = sDocPermissionID & 46 & ", "
                        Case 15079 '15079 ตั้งค่าใบลดหนี้ (Receive_Other)
                            If isForDocumentFromOtherInventory = False Then
                                sDocFormID = sDocFormID & "5, "
                                sDocPermissionID = sDocPermissionID & 25 & ", "
                            End If
                        Case 15120 '15120	ตั้งค่าใบแจ้งลดค่าเช่าอาคาร (Adjust Rental)
                            If isForDocumentFromOtherInventory = False Then
                                sDocFormID = sDocFormID & "7, "
                                sDocPermissionID = sDocPermissionID & 47 & ", "
                            End If
                    End Select
                Next
            Else '  In case find document to receive only ===========================================================================================
                ' In the receive-only search, holding either 15045 or 15127 gives just form 1 and
                ' type 1. Every other permission is ignored.
                If dtPermission.Select("PermissionItemID IN (" & 15045 & ", " & 15127 & ") ").Count > 0 Then
                    sDocFormID = "1, "
                    sDocPermissionID = "1, "
                End If
            End If
        End If
        If sDocFormID <> "" Then
            ' Strips the trailing ", " left by the loop, so "4, 3, " becomes "4, 3".
            sDocFormID = Mid(sDocFormID, 1, Len(sDocFormID) - 2)
        Else
            sDocFormID = "-1"
        End If

        sSQL = "Select DocumentTypeID From DocumentTypeProperty Where DocumentFormID IN (" & sDocFormID & ") "
        Dim dtDocType As DataTable = dbUtil.List(sSQL, objCnn)
        ' Each type ID whose document form was permitted is appended to the type list. This can
        ' repeat IDs already added directly, which an IN clause tolerates.
        For i As Integer = 0 To dtDocType.Rows.Count - 1
            sDocPermissionID = sDocPermissionID & dtDocType.Rows(i).Item("DocumentTypeID") & ", "
        Next
        ' Both special searches return here. For them, the fixed types, the add/reduce types and
        ' the stock count types below are never added, and isOnlyStockCount has no effect.
        If isSearchForNotRecivePO = True Or isForDocumentFromOtherInventory = True Then '---- in case find document to receive from other inventory ----
            If sDocPermissionID <> "" Then
                Return Mid(sDocPermissionID, 1, Len(sDocPermissionID) - 2)
            Else
                Return "-1"
            End If
        End If

        sDocPermissionID = sDocPermissionID & 50 & ", " & 40 & ", " 'Nasty Code 50 = Draft Setl, 40 = Stock Count Request

        ' With permission 15056, every document type flagged IsAddReduceDoc is added. DISTINCT
        ' prevents the same type from being added once per shop or language row.
        If dtPermission.Select("PermissionItemID = " & 15056).Count > 0 Then '15056 Add/Reduce Document
            sSQL = "Select Distinct DocumentTypeID From DocumentType Where IsAddReduceDoc = 1 "
            dtDocType = dbUtil.List(sSQL, objCnn)
            For i As Integer = 0 To dtDocType.Rows.Count - 1
                sDocPermissionID = sDocPermissionID & dtDocType.Rows(i).Item("DocumentTypeID") & ", "
            Next
        End If

        ' Stock Count Setting
        Dim sStockCountType As String = ""
        ' The other stock count types are added ahead of type 24. A separator is inserted only
        ' when that helper returned something, because it returns an unterminated list.
        If dtPermission.Select("PermissionItemID = " & 15050).Count > 0 Then ' Other Stock Count 
            sStockCountType &= GetOtherStockCountDocumentType(dbUtil, objCnn)
            If sStockCountType <> "" Then sStockCountType &= ", "
            sStockCountType &= 24 & ", " 'Stock Count
        End If
        If dtPermission.Select("PermissionItemID = " & 1565).Count > 0 Then ' 1565 Desposal Count 
            sStockCountType = sStockCountType & 30 & ", " 'Despasal Stock Count
        End If
        If dtPermission.Select("PermissionItemID = " & 15051).Count > 0 Then ' 15051 Polishing
            sStockCountType = sStockCountType & 7 & ", " 'Polish
        End If
        ' With isOnlyStockCount, everything gathered so far, including 50 and 40, is discarded and
        ' only the stock count types remain. If the role has none of 15050, 1565 or 15051, the
        ' result is "-1".
        If isOnlyStockCount = True Then '--- Only find stock count ----
            sDocPermissionID = sStockCountType
        Else
            sDocPermissionID &= sStockCountType
        End If

        If sDocPermissionID <> "" Then
            Return Mid(sDocPermissionID, 1, Len(sDocPermissionID) - 2)
        Else
            Return "-1"
        End If
    End Function

    ''' <summary>
    ''' Lists the stock count document types other than 24, 30 and 7. Those three are appended
    ''' separately by the caller, which keeps them from appearing twice. The result has no trailing
    ''' separator and is "" when no rows are found.
    ''' </summary>
    Public Shared Function GetOtherStockCountDocumentType(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection) As String
        Dim sSQL As String
        Dim dt As DataTable
        Dim sValues As String
        Dim i As Integer
        sSQL = "Select Distinct DocumentTypeID From StockCountMaterialSetting " & _
               "Where DocumentTypeID NOT IN (" & 24 & ", " & 30 & ", " & 7 & ") "
        dt = dbUtil.List(sSQL, objCnn)
        sValues = ""
        For i = 0 To dt.Rows.Count - 1
            sValues = sValues & dt.Rows(i).Item("DocumentTypeID") & ", "
        Next
        If sValues <> "" Then sValues = Mid(sValues, 1, Len(sValues) - 2)
        Return sValues
    End Function

    Public Shared Function SearchDocumentFromOtherInventoryForAlertBox(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal toInvID As Integer, ByVal staffRoleID As Integer, ByVal langID As Integer, _
                                                                       ByVal onlyCountRow As Boolean) As DataTable
        Dim sSQL As String
        Dim dt As DataTable
        Dim i As Integer
        Dim sProductLevelID As String
        Dim sWhere As String
        Dim sPermissionDocument As String
        Dim sPermissionStatus As String
        ' Find Where Condition With ProductLevelID
        sSQL = "Select ProductLevelID From StaffRoleViewInventory Where StaffRoleID = " & staffRoleID & " AND ViewType = " & 3
        dt = dbUtil.List(sSQL, objCnn)
        sProductLevelID = ""
        For i = 0 To dt.Rows.Count - 1
            If toInvID = -1 Then
                sProductLevelID = sProductLevelID & dt.Rows(i).Item("ProductLevelID") & ", "
            ElseIf toInvID = dt.Rows(i).Item("ProductLevelID") Then
                sProductLevelID = sProductLevelID & dt.Rows(i).Item("ProductLevelID") & ", "
            End If
        Next
        If sProductLevelID = "" Then Return New DataTable
        ' The kept IDs filter on inv.ViewFromProductLevelID, which both queries join to d.ToInvID.
        ' Documents are therefore selected by their destination inventory.
        sProductLevelID = " AND inv.ViewFromProductLevelID IN (" & Mid(sProductLevelID, 1, Len(sProductLevelID) - 2) & ") "

        ' Find Condition Filter By DocumentType Can Permission  
        sWhere = " " ' DocumentType End
        ' The helper is called with isForDocumentFromOtherInventory set, so only types reached
        ' through permissions 15048, 15047 and 15119 can match, or none at all through "-1".
        sPermissionDocument = " AND d.DocumentTypeID IN (" & GetValidDocumentTypeStaffCanAccessForAlertBox(dbUtil, objCnn, staffRoleID, True, False, False) & ") "
        ' Only documents that are not yet received, have status 2 and carry NewSend = 1 are
        ' listed.
        sPermissionStatus = " AND d.ReceiveBy = 0 AND d.DocumentStatus = " & 2 & " "
        If onlyCountRow = False Then
            ' The DocumentType join is restricted to ComputerID 0, the requested language and the
            ' document's own shop, so a document without such a DocumentType row is dropped.
            ' Templates, staff and vendors are outer joins and may be null.
            sSQL = "Select d.DocumentID, d.ShopID, dt.DocumentTypeHeader, d.DocumentYear, d.DocumentMonth, " & _
                           " d.DocumentNumber, d.DocumentDate, inv.InventoryName as ProductLevelName, d.ProductLevelID, " & _
                           " pl.ProductLevelName as ToInventoryName, d.ToInvID, d.DueDate, d.DocumentStatus, s.StaffFirstName, " & _
                           " s.StaffLastName, s.StaffCode, d.InputBy as StaffID, dt.DocumentTypeName, d.DocumentTypeID, d.DocumentBatchID, " & _
                           " d.DocumentBatchShopID, d.VendorID, v.VendorCode, v.VendorName, d.Remark, d.InvoiceRef, dt.IsAddReduceDoc, " & _
                           " d.InsertDate, d.UpdateDate, d.ApproveDate, d.CancelDate, dp.TemplateCode" & _
                           " From Document d INNER JOIN DocumentType dt ON d.DocumentTypeID = dt.DocumentTypeID AND " & _
                           " dt.ComputerID = 0 AND dt.LangID = " & langID & " AND d.ShopID = dt.ShopID " & _
                           " INNER JOIN InventoryView inv ON d.ToInvID = inv.ViewFromProductLevelID AND d.ProductLevelID = inv.InventoryID " & _
                           " INNER JOIN ProductLevel pl ON d.ToInvID = pl.ProductLevelID " & _
                           " LEFT OUTER JOIN Staffs s ON s.StaffID = d.InputBy " & _
                           " LEFT OUTER JOIN Vendors v ON v.VendorID = d.VendorID " & _
                           " LEFT OUTER JOIN DocumentTemplate dp ON d.FromTemplateID = dp.TemplateID AND d.FromTemplateShopID = dp.TemplateShopID" & _
                           " Where d.NewSend = 1 " & sProductLevelID & sWhere & sPermissionDocument & sPermissionStatus & _
                           "Order by d.DocumentDate, inv.InventoryName, d.DocumentTypeID, d.DocumentYear, " & _
                           " d.DocumentMonth, d.DocumentNumber "
        Else
            ' The count form joins only InventoryView and applies the same filters. Because it
            ' skips the DocumentType and ProductLevel joins, its row count can include documents
            ' the full query drops.
            sSQL = "Select d.DocumentID, d.ShopID From Document d, InventoryView inv " & _
               "Where d.ProductLevelID = inv.InventoryID AND " & _
               " d.ToInvID = inv.ViewFromProductLevelID AND d.NewSend = 1 " & sProductLevelID & sWhere & sPermissionDocument & sPermissionStatus
        End If
        Return dbUtil.List(sSQL, objCnn)
    End Function
#End Region

End Class
