' Turns stock-document query results into the in-memory lists used for document-type choices and
' alert boxes. Each alert getter runs one InventorySQL search for an inventory, the current staff
' role and the language, then passes the DataTable to one of two private builders. Both builders
' first drop rows whose DocumentTypeID appears in clsVariable.DocumentTypeNotDisplayInAlertBox.
' They then map each remaining row to a data object, turning DBNull text into empty strings and
' DBNull audit dates into Nothing, and group the objects by type ID in order of first appearance.
' The builders edit the DataTable they receive, removing rows and writing into null cells.
Imports pRoMiSeUtil.pRoMiSeUtil
Imports clsGenerateSQLStatment
Imports POSInventoryJALLABEXModule.POSInventoryLangModule
Imports POSTypeClass
Imports pRoMiSeProgramProperty
Imports POSInventoryJALLABEXModule.DocumentCategoryModule

Partial Module DocumentModule

#Region "Add/Reduce Document Type"

    ''' <summary>
    ''' Loads the document types for the given movementInStock value, default shop and language into
    ''' addReduceDocList. It returns True with an empty resultText on success, and on any exception
    ''' returns False with the exception text in resultText. If the query itself throws,
    ''' addReduceDocList keeps the caller's value; if a later row fails, the list holds only the
    ''' rows converted before it.
    ''' </summary>
    Friend Function ListAddReduceDocumentType(ByVal clsVariable As ClassGlobalVariable, ByVal movementInStock As Integer, ByRef addReduceDocList As List(Of AddReduceDocumentType_Data), ByRef resultText As String) As Boolean

        Try
            Dim dtAddReduceDocType As DataTable = InventorySQL.GetAddReduceDocumentType(clsVariable.DocDBUtil, clsVariable.DocConn, movementInStock, clsVariable.DocLangID, clsVariable.DefaultDocShopID)

            addReduceDocList = New List(Of AddReduceDocumentType_Data)
            For i As Integer = 0 To dtAddReduceDocType.Rows.Count - 1
                ' Null header and name cells are overwritten with empty strings in the table
                ' itself, so NewAddReduceDocData always receives strings for them; DocumentTypeID
                ' and MovementInStock are passed as read, with no null check.
                If IsDBNull(dtAddReduceDocType.Rows(i)("DocumentTypeHeader")) Then dtAddReduceDocType.Rows(i)("DocumentTypeHeader") = ""
                If IsDBNull(dtAddReduceDocType.Rows(i)("DocumentTypeName")) Then dtAddReduceDocType.Rows(i)("DocumentTypeName") = ""
                addReduceDocList.Add(AddReduceDocumentType_Data.NewAddReduceDocData(dtAddReduceDocType.Rows(i)("DocumentTypeID"), dtAddReduceDocType.Rows(i)("DocumentTypeHeader"), dtAddReduceDocType.Rows(i)("DocumentTypeName"), dtAddReduceDocType.Rows(i)("MovementInStock")))
            Next
        Catch ex As Exception
            resultText = ex.ToString
            Return False
        End Try
        resultText = ""
        Return True
    End Function

#End Region

#Region "Query alert data"

#Region "Query GroupOfAlertDocument"

#Region "Document Batch"

    ''' <summary>
    ''' Runs the same search as GetAlertNotApproveDocument except that the second boolean flag is
    ''' True. The rows are grouped by batch type through InsertGroupOfAlertDocumentBatch rather than
    ''' by document type.
    ''' </summary>
    Friend Function GetAlertNotApproveDocumentBatch(ByVal clsVariable As ClassGlobalVariable, ByVal invID As Integer) As List(Of GroupOfAlertDocumentBatch_Data)
        Dim dtAlert As DataTable = InventorySQL.SearchNotApproveDocumentForAlertBox(clsVariable.DocDBUtil, clsVariable.DocConn, invID, clsVariable.DocCurrentStaffData.iStaffRoleID, clsVariable.DocLangID, False, True, False, False)
        Return InsertGroupOfAlertDocumentBatch(clsVariable, dtAlert)
    End Function

#End Region

#Region "Not approve document"

    ''' <summary>
    ''' Passes all four search flags as False. The batch and PO getters each set one of these flags
    ''' to True and share the same builders.
    ''' </summary>
    Friend Function GetAlertNotApproveDocument(ByVal clsVariable As ClassGlobalVariable, ByVal invID As Integer) As List(Of GroupOfAlertDocumentFromOtherInventory_Data)
        Dim dtAlert As DataTable = InventorySQL.SearchNotApproveDocumentForAlertBox(clsVariable.DocDBUtil, clsVariable.DocConn, invID, clsVariable.DocCurrentStaffData.iStaffRoleID, clsVariable.DocLangID, False, False, False, False)
        Return InsertGroupOfAlertDocument(clsVariable, dtAlert)
    End Function

#End Region

#Region "Receive PO"

    ''' <summary>
    ''' Runs the same search as GetAlertNotApproveDocument except that the first boolean flag is
    ''' True, then groups the rows by document type.
    ''' </summary>
    Friend Function GetAlertNotReceivePODocument(ByVal clsVariable As ClassGlobalVariable, ByVal invID As Integer) As List(Of GroupOfAlertDocumentFromOtherInventory_Data)
        Dim dtAlert As DataTable = InventorySQL.SearchNotApproveDocumentForAlertBox(clsVariable.DocDBUtil, clsVariable.DocConn, invID, clsVariable.DocCurrentStaffData.iStaffRoleID, clsVariable.DocLangID, True, False, False, False)
        Return InsertGroupOfAlertDocument(clsVariable, dtAlert)
    End Function

#End Region

#Region "Document from other inventory"

    ''' <summary>
    ''' Uses a separate search keyed on the receiving inventory (toInvID) with its one flag False,
    ''' then groups the rows by document type like the other document getters.
    ''' </summary>
    Friend Function GetAlertDocumentFromOtherInventory(ByVal clsVariable As ClassGlobalVariable, ByVal toInvID As Integer) As List(Of GroupOfAlertDocumentFromOtherInventory_Data)
        Dim dtAlert As DataTable = InventorySQL.SearchDocumentFromOtherInventoryForAlertBox(clsVariable.DocDBUtil, clsVariable.DocConn, toInvID, clsVariable.DocCurrentStaffData.iStaffRoleID, clsVariable.DocLangID, False)
        Return InsertGroupOfAlertDocument(clsVariable, dtAlert)
    End Function

#End Region

#End Region

#Region "Insert GroupOfAlertDocument"

    ''' <summary>
    ''' Builds one group per DocumentTypeID from the alert rows. Example: rows of types 3, 1, 3
    ''' (documents a, b, c) give two groups, type 3 holding a then c and type 1 holding b. Groups
    ''' are created in order of first appearance, and documents keep their row order. The passed
    ''' DataTable is changed: hidden rows are removed and null cells are overwritten.
    ''' </summary>
    Private Function InsertGroupOfAlertDocument(ByVal clsVariable As ClassGlobalVariable, ByVal dtAlertDocument As DataTable) As List(Of GroupOfAlertDocumentFromOtherInventory_Data)
        Dim resultList As List(Of GroupOfAlertDocumentFromOtherInventory_Data) = New List(Of GroupOfAlertDocumentFromOtherInventory_Data)

        ' The setting is a comma-separated list of type IDs and non-numeric entries are skipped,
        ' so a value such as "4,x,9" hides types 4 and 9 only.
        If clsVariable.DocumentTypeNotDisplayInAlertBox <> "" Then
            Dim arrDocumentType As String() = Split(clsVariable.DocumentTypeNotDisplayInAlertBox, ",")
            For i As Integer = 0 To arrDocumentType.Count - 1
                If IsNumeric(arrDocumentType(i)) Then
                    Dim removeDocumentTypeID As Integer = CInt(arrDocumentType(i))
                    ' The upper bound is fixed when the loop starts, so after rows are removed the
                    ' index can reach the reduced Rows.Count. The check below exits at that point
                    ' instead of reading past the last row.
                    For docRowIndex As Integer = 0 To dtAlertDocument.Rows.Count - 1
                        If docRowIndex = dtAlertDocument.Rows.Count Then
                            Exit For
                        End If

                        If removeDocumentTypeID = dtAlertDocument.Rows(docRowIndex)("DocumentTypeID") Then
                            dtAlertDocument.Rows.RemoveAt(docRowIndex)
                            ' Stepping the index back makes the next pass revisit the same
                            ' position, which now holds the row that followed the removed one.
                            ' Example: with types 5, 5, 7 and type 5 hidden, index 0 removes a row
                            ' twice, leaving 7 at index 0. Then index 1 equals Count 1 and the
                            ' loop exits.
                            docRowIndex = docRowIndex - 1
                        End If
                    Next
                End If
            Next
        End If

        For i As Integer = 0 To dtAlertDocument.Rows.Count - 1
            Dim alertDoc As AlertDocumentFromOtherInventory_Data = New AlertDocumentFromOtherInventory_Data

            ' DocumentID, ShopID, DocumentTypeID, DocumentStatus, both inventory IDs,
            ' DocumentDate, StaffID and the two batch IDs are read without null checks, so the
            ' query must return values for them. Only the text, vendor, due-date and audit-date
            ' columns are guarded against DBNull.
            alertDoc.DocumentID = CInt(dtAlertDocument.Rows(i)("DocumentID"))
            alertDoc.ShopID = dtAlertDocument.Rows(i)("ShopID")
            alertDoc.DocumentTypeID = dtAlertDocument.Rows(i)("DocumentTypeID")

            If Not IsDBNull(dtAlertDocument.Rows(i)("DocumentTypeName")) Then
                alertDoc.DocumentTypeName = dtAlertDocument.Rows(i)("DocumentTypeName")
            Else
                alertDoc.DocumentTypeName = ""
            End If

            alertDoc.DocumentStatus = dtAlertDocument.Rows(i)("DocumentStatus")
            ' The source inventory is read from the ProductLevelID and ProductLevelName columns,
            ' and the destination from ToInvID and ToInventoryName.
            alertDoc.FromInventoryID = dtAlertDocument.Rows(i)("ProductLevelID")    'return from store procedure
            If IsDBNull(dtAlertDocument.Rows(i)("ProductLevelName")) Then
                dtAlertDocument.Rows(i)("ProductLevelName") = ""
            End If

            alertDoc.FromInventoryName = dtAlertDocument.Rows(i)("ProductLevelName")
            alertDoc.ToInventoryID = dtAlertDocument.Rows(i)("ToInvID")
            If IsDBNull(dtAlertDocument.Rows(i)("ToInventoryName")) Then
                dtAlertDocument.Rows(i)("ToInventoryName") = ""
            End If

            alertDoc.ToInventoryName = dtAlertDocument.Rows(i)("ToInventoryName")
            alertDoc.DocumentDate = dtAlertDocument.Rows(i)("DocumentDate")
            If IsDBNull(dtAlertDocument.Rows(i)("DueDate")) Then dtAlertDocument.Rows(i)("DueDate") = dtAlertDocument.Rows(i)("DocumentDate") 'replace null value with document date!
            alertDoc.DocumentDueDate = dtAlertDocument.Rows(i)("DueDate")

            ' GetDocumentHeader composes the displayed number from the type header, year, month
            ' and running number using the year-setting type. When the template-code option is on,
            ' SetTemplateCodeToDocumentNumber then combines it with the row's TemplateCode, and a
            ' null code is passed as an empty string.
            alertDoc.DocumentNumber = GetDocumentHeader(dtAlertDocument.Rows(i)("DocumentTypeHeader"), dtAlertDocument.Rows(i)("DocumentYear"), dtAlertDocument.Rows(i)("DocumentMonth"), dtAlertDocument.Rows(i)("DocumentNumber"), clsVariable.DocYearSettingType)
            If clsVariable.IsDisplayTemplateCodeInDocumentNumber = True Then
                If IsDBNull(dtAlertDocument.Rows(i)("TemplateCode")) Then dtAlertDocument.Rows(i)("TemplateCode") = ""
                alertDoc.DocumentNumber = SetTemplateCodeToDocumentNumber(alertDoc.DocumentNumber, dtAlertDocument.Rows(i)("TemplateCode"))
            End If

            alertDoc.StaffID = dtAlertDocument.Rows(i)("StaffID")
            If Not IsDBNull(dtAlertDocument.Rows(i)("StaffCode")) Then
                alertDoc.StaffCode = dtAlertDocument.Rows(i)("StaffCode")
            Else
                alertDoc.StaffCode = ""
            End If

            If Not IsDBNull(dtAlertDocument.Rows(i)("StaffFirstName")) Then
                alertDoc.StaffFirstName = dtAlertDocument.Rows(i)("StaffFirstName")
            Else
                alertDoc.StaffFirstName = ""
            End If

            If Not IsDBNull(dtAlertDocument.Rows(i)("StaffLastName")) Then
                alertDoc.StaffLastName = dtAlertDocument.Rows(i)("StaffLastName")
            Else
                alertDoc.StaffLastName = ""
            End If

            alertDoc.DocumentBatchID = dtAlertDocument.Rows(i)("DocumentBatchID")
            alertDoc.DocumentBatchShopID = dtAlertDocument.Rows(i)("DocumentBatchShopID")
            ' A document without a vendor gets vendor ID 0 and an empty code and name, written
            ' into the row before they are copied.
            If IsDBNull(dtAlertDocument.Rows(i)("VendorID")) Then dtAlertDocument.Rows(i)("VendorID") = 0
            If IsDBNull(dtAlertDocument.Rows(i)("VendorCode")) Then dtAlertDocument.Rows(i)("VendorCode") = ""
            If IsDBNull(dtAlertDocument.Rows(i)("VendorName")) Then dtAlertDocument.Rows(i)("VendorName") = ""
            alertDoc.VendorID = dtAlertDocument.Rows(i)("VendorID")
            alertDoc.VendorCode = dtAlertDocument.Rows(i)("VendorCode")
            alertDoc.VendorName = dtAlertDocument.Rows(i)("VendorName")

            If Not IsDBNull(dtAlertDocument.Rows(i)("Remark")) Then
                alertDoc.DocumentNote = dtAlertDocument.Rows(i)("Remark")
            Else
                alertDoc.DocumentNote = ""
            End If

            If Not IsDBNull(dtAlertDocument.Rows(i)("InvoiceRef")) Then
                alertDoc.InvoiceRef = dtAlertDocument.Rows(i)("InvoiceRef")
            Else
                alertDoc.InvoiceRef = ""
            End If

            ' Only a value equal to 1 sets the flag True. Any exception while reading or comparing
            ' the column, for instance when the result set has no IsAddReduceDoc column, leaves
            ' the flag False.
            Try
                If dtAlertDocument.Rows(i)("IsAddReduceDoc") = 1 Then
                    alertDoc.IsAddReduceDoc = True
                Else
                    alertDoc.IsAddReduceDoc = False
                End If
            Catch ex As Exception
                alertDoc.IsAddReduceDoc = False
            End Try

            ' Null audit dates become Nothing in the data object rather than DBNull.
            If IsDBNull(dtAlertDocument.Rows(i)("InsertDate")) Then
                alertDoc.InsertDateTime = Nothing
            Else
                alertDoc.InsertDateTime = dtAlertDocument.Rows(i)("InsertDate")
            End If

            If IsDBNull(dtAlertDocument.Rows(i)("UpdateDate")) Then
                alertDoc.UpdateDate = Nothing
            Else
                alertDoc.UpdateDate = dtAlertDocument.Rows(i)("UpdateDate")
            End If

            If IsDBNull(dtAlertDocument.Rows(i)("ApproveDate")) Then
                alertDoc.ApproveDateTime = Nothing
            Else
                alertDoc.ApproveDateTime = dtAlertDocument.Rows(i)("ApproveDate")
            End If

            If IsDBNull(dtAlertDocument.Rows(i)("CancelDate")) Then
                alertDoc.VoidDateTime = Nothing
            Else
                alertDoc.VoidDateTime = dtAlertDocument.Rows(i)("CancelDate")
            End If

            'Group by document type ID
            Dim isFoundInGroup As Boolean = False
            ' Searches the groups built so far one by one; the first matching group takes the
            ' document.
            For Each groupDoc As GroupOfAlertDocumentFromOtherInventory_Data In resultList
                If groupDoc.DocumentTypeID = alertDoc.DocumentTypeID Then
                    isFoundInGroup = True   'Found
                    groupDoc.AlertDocumentList.Add(alertDoc)
                    Exit For
                End If
            Next

            'Add new group
            If Not isFoundInGroup Then
                ' The group's type name is copied from the first document of that type found in
                ' the table.
                Dim newAlertGrpDoc As GroupOfAlertDocumentFromOtherInventory_Data = New GroupOfAlertDocumentFromOtherInventory_Data

                newAlertGrpDoc.DocumentTypeID = alertDoc.DocumentTypeID
                newAlertGrpDoc.DocumentTypeName = alertDoc.DocumentTypeName

                newAlertGrpDoc.AlertDocumentList.Add(alertDoc)
                resultList.Add(newAlertGrpDoc)

            End If
        Next

        Return resultList
    End Function

#End Region

#Region "Insert GroupOfAlertDocumentBatch"

    ''' <summary>
    ''' Hides and groups rows the same way as InsertGroupOfAlertDocument, but produces batch objects
    ''' grouped by BatchTypeID. The hide list is still matched against each row's DocumentTypeID
    ''' column, not BatchTypeID, and matching rows are removed from the passed DataTable.
    ''' </summary>
    Private Function InsertGroupOfAlertDocumentBatch(ByVal clsVariable As ClassGlobalVariable, ByVal dtAlertDocument As DataTable) As List(Of GroupOfAlertDocumentBatch_Data)
        Dim resultList As List(Of GroupOfAlertDocumentBatch_Data) = New List(Of GroupOfAlertDocumentBatch_Data)

        If clsVariable.DocumentTypeNotDisplayInAlertBox <> "" Then
            Dim arrDocumentType As String() = Split(clsVariable.DocumentTypeNotDisplayInAlertBox, ",")
            For i As Integer = 0 To arrDocumentType.Count - 1
                If IsNumeric(arrDocumentType(i)) Then
                    Dim removeDocumentTypeID As Integer = CInt(arrDocumentType(i))
                    ' This loop uses the same fixed bound as the document builder. The index is
                    ' stepped back after each RemoveAt, and the loop exits once the index equals
                    ' the reduced row count.
                    For docRowIndex As Integer = 0 To dtAlertDocument.Rows.Count - 1
                        If docRowIndex = dtAlertDocument.Rows.Count Then
                            Exit For
                        End If

                        If removeDocumentTypeID = dtAlertDocument.Rows(docRowIndex)("DocumentTypeID") Then
                            dtAlertDocument.Rows.RemoveAt(docRowIndex)
                            docRowIndex = docRowIndex - 1
                        End If
                    Next
                End If
            Next
        End If

        For i As Integer = 0 To dtAlertDocument.Rows.Count - 1
            Dim alertDoc As AlertDocumentBatch_Data = New AlertDocumentBatch_Data

            alertDoc.DocumentBatchID = dtAlertDocument.Rows(i)("DocumentBatchID")
            alertDoc.ShopID = dtAlertDocument.Rows(i)("ShopID")
            alertDoc.BatchTypeID = dtAlertDocument.Rows(i)("BatchTypeID")

            If Not IsDBNull(dtAlertDocument.Rows(i)("DocumentTypeName")) Then
                ' The batch type name is taken from the DocumentTypeName column.
                alertDoc.BatchTypeName = dtAlertDocument.Rows(i)("DocumentTypeName")
            Else
                alertDoc.BatchTypeName = ""
            End If

            alertDoc.BatchStatus = dtAlertDocument.Rows(i)("BatchStatus")
            alertDoc.InventoryID = dtAlertDocument.Rows(i)("BatchInvID") 'Return from getNotApproveDocument store procedure
            If IsDBNull(dtAlertDocument.Rows(i)("ProductLevelName")) Then
                dtAlertDocument.Rows(i)("ProductLevelName") = ""
            End If
            alertDoc.InventoryName = dtAlertDocument.Rows(i)("ProductLevelName")
            alertDoc.BatchDate = dtAlertDocument.Rows(i)("BatchDate")

            ' Batch numbers are built by GetBatchDocumentHeader, which receives the whole
            ' clsVariable along with the batch type, year, month and number. No template code is
            ' applied here, unlike document numbers.
            alertDoc.BatchNumber = GetBatchDocumentHeader(clsVariable, dtAlertDocument.Rows(i)("BatchTypeID"), dtAlertDocument.Rows(i)("BatchYear"), dtAlertDocument.Rows(i)("BatchMonth"), dtAlertDocument.Rows(i)("BatchNumber"))

            alertDoc.StaffID = dtAlertDocument.Rows(i)("StaffID")
            If Not IsDBNull(dtAlertDocument.Rows(i)("StaffCode")) Then
                alertDoc.StaffCode = dtAlertDocument.Rows(i)("StaffCode")
            Else
                alertDoc.StaffCode = ""
            End If

            If Not IsDBNull(dtAlertDocument.Rows(i)("StaffFirstName")) Then
                alertDoc.StaffFirstName = dtAlertDocument.Rows(i)("StaffFirstName")
            Else
                alertDoc.StaffFirstName = ""
            End If

            If Not IsDBNull(dtAlertDocument.Rows(i)("StaffLastName")) Then
                alertDoc.StaffLastName = dtAlertDocument.Rows(i)("StaffLastName")
            Else
                alertDoc.StaffLastName = ""
            End If

            If Not IsDBNull(dtAlertDocument.Rows(i)("BatchName")) Then
                alertDoc.BatchName = dtAlertDocument.Rows(i)("BatchName")
            Else
                alertDoc.BatchName = ""
            End If

            If Not IsDBNull(dtAlertDocument.Rows(i)("Remark")) Then
                alertDoc.BatchNote = dtAlertDocument.Rows(i)("Remark")
            Else
                alertDoc.BatchNote = ""
            End If

            If IsDBNull(dtAlertDocument.Rows(i)("InsertDate")) Then
                alertDoc.InsertDateTime = Nothing
            Else
                alertDoc.InsertDateTime = dtAlertDocument.Rows(i)("InsertDate")
            End If

            If IsDBNull(dtAlertDocument.Rows(i)("UpdateDate")) Then
                alertDoc.UpdateDate = Nothing
            Else
                alertDoc.UpdateDate = dtAlertDocument.Rows(i)("UpdateDate")
            End If

            If IsDBNull(dtAlertDocument.Rows(i)("ApproveDate")) Then
                alertDoc.ApproveDateTime = Nothing
            Else
                alertDoc.ApproveDateTime = dtAlertDocument.Rows(i)("ApproveDate")
            End If

            If IsDBNull(dtAlertDocument.Rows(i)("CancelDate")) Then
                alertDoc.VoidDateTime = Nothing
            Else
                alertDoc.VoidDateTime = dtAlertDocument.Rows(i)("CancelDate")
            End If

            'Group by document batch type ID
            Dim isFoundInGroup As Boolean = False
            ' Batches are grouped by BatchTypeID in order of first appearance, and each group
            ' takes its BatchTypeName from its first batch. Example: batch types 2, 2, 6 give
            ' group 2 with two batches, then group 6 with one.
            For Each grpDocBatch As GroupOfAlertDocumentBatch_Data In resultList
                If grpDocBatch.BatchTypeID = alertDoc.BatchTypeID Then
                    isFoundInGroup = True   'Found
                    grpDocBatch.AlertDocumentBatchList.Add(alertDoc)
                    Exit For
                End If
            Next

            'Add new group
            If Not isFoundInGroup Then
                Dim newGrpDocBatch As GroupOfAlertDocumentBatch_Data = New GroupOfAlertDocumentBatch_Data

                newGrpDocBatch.BatchTypeID = alertDoc.BatchTypeID
                newGrpDocBatch.BatchTypeName = alertDoc.BatchTypeName

                newGrpDocBatch.AlertDocumentBatchList.Add(alertDoc)
                resultList.Add(newGrpDocBatch)

            End If
        Next

        Return resultList
    End Function

#End Region

#End Region

End Module
