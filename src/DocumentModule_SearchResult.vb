' Turns document search results into lists of SearchDocumentResult_Data.
' SearchReferenceDocumentToCreateNewDocument runs its own query through InventorySQL and converts
' the rows. The two Insert...SearchResultIntoList functions convert a DataTable the caller already
' fetched: one for the transfer or request layout, one for the PO or DRO layout with vendor and
' adjustment data. All three handle each row the same way: they replace DBNull cells with "" or 0
' in the table itself, build the display document number with GetDocumentHeader and, optionally,
' SetTemplateCodeToDocumentNumber, and pass thirty positional values to NewSearchDocumentResult.
' Because the cleanup writes into the rows, the DataTable changes after any of these calls.
Imports System.Data.SqlClient
Imports pRoMiSeUtil.pRoMiSeUtil
Imports POSTypeClass.TypeClass
Imports POSInventoryLangModule.LanguageModule

Partial Module DocumentModule

    ''' <summary>
    ''' Queries the reference documents that a new document can be built from and returns one result
    ''' per row, in the order the query returns them. A default start or end date means that bound
    ''' is not set and is sent as an empty string. Fields this query does not supply are filled with
    ''' 0 or "" in each result: ReceiveBy, the reference-document fields, the vendor code and name,
    ''' and the adjustment counts.
    ''' </summary>
    Friend Function SearchReferenceDocumentToCreateNewDocument(ByVal clsVariable As ClassGlobalVariable, ByVal searchFromDocumentType As String, ByVal docForm As Document_Data.DocumentFormType, ByVal selectDocumentStatus As String, ByVal startDate As Date, ByVal endDate As Date, ByVal fromInventoryID As String, ByVal toInventoryID As String, ByVal isForDeliveryDate As Boolean, ByVal isIncludeNoDeliveryDate As Boolean, ByVal fromBatchID As Integer, ByVal fromBatchShopID As Integer) As List(Of SearchDocumentResult_Data)
        Dim dt As DataTable
        Dim documentNumberText As String
        Dim docList As New List(Of SearchDocumentResult_Data)
        Dim dueDate As Date
        Dim strStartDate As String
        Dim strEndDate As String

        ' #12:00:00 AM# is the default Date value, so a caller that leaves startDate unset sends
        ' an empty string instead of a formatted year-one date.
        If (startDate = #12:00:00 AM#) Then
            strStartDate = ""
        Else
            strStartDate = FormatDateForMySQL(startDate)
        End If

        If (endDate = #12:00:00 AM#) Then
            strEndDate = ""
        Else
            ' For delivery-date searches the upper bound moves one day later, so an end date on
            ' day 15 is formatted as day 16. Plain searches send the end date unchanged.
            If (isForDeliveryDate = False) Then
                strEndDate = FormatDateForMySQL(endDate)
            Else
                strEndDate = FormatDateForMySQL(endDate.AddDays(1))
            End If
        End If

        ' The date strings, language ID, status filter and batch filters all go to the SQL layer.
        ' The loop below keeps every row that comes back.
        dt = InventorySQL.SearchReferenceDocumentForNewDocument(clsVariable.DocDBUtil, clsVariable.DocConn, strStartDate, strEndDate, docForm, searchFromDocumentType, fromInventoryID, toInventoryID, clsVariable.DocLangID, isForDeliveryDate, isIncludeNoDeliveryDate, selectDocumentStatus, fromBatchID, fromBatchShopID)

        docList = New List(Of SearchDocumentResult_Data)

        ' An empty table skips the loop, and an empty list is returned.
        For i As Integer = 0 To dt.Rows.Count - 1
            ' DBNull text cells are overwritten in the table itself so they can be passed straight
            ' into the result object.
            If IsDBNull(dt.Rows(i).Item("DocumentTypeName")) Then
                dt.Rows(i).Item("DocumentTypeName") = ""
            End If
            If (IsDBNull(dt.Rows(i).Item("DocumentTypeHeader")) = False) Then
                documentNumberText = CType(dt.Rows(i).Item("DocumentTypeHeader"), String)
            Else
                documentNumberText = ""
            End If
            ' DocumentYear, DocumentMonth and DocumentNumber are converted without a DBNull check,
            ' so each row must carry all three. GetDocumentHeader combines them with the type
            ' header according to DocYearSettingType.
            documentNumberText = GetDocumentHeader(documentNumberText, CInt(dt.Rows(i).Item("DocumentYear")), CInt(dt.Rows(i).Item("DocumentMonth")), CType(dt.Rows(i).Item("DocumentNumber"), String), clsVariable.DocYearSettingType)
            ' The template code is added only when the display setting is on. A null code is first
            ' stored in the row as "".
            If clsVariable.IsDisplayTemplateCodeInDocumentNumber = True Then
                If IsDBNull(dt.Rows(i).Item("TemplateCode")) Then
                    dt.Rows(i).Item("TemplateCode") = ""
                End If
                documentNumberText = SetTemplateCodeToDocumentNumber(documentNumberText, dt.Rows(i).Item("TemplateCode"))
            End If

            If IsDBNull(dt.Rows(i).Item("Remark")) Then
                dt.Rows(i).Item("Remark") = ""
            End If
            If IsDBNull(dt.Rows(i).Item("InvoiceRef")) Then
                dt.Rows(i).Item("InvoiceRef") = ""
            End If

            ' A missing due date becomes the default Date value, the same marker used above for an
            ' unset start or end date.
            If (IsDBNull(dt.Rows(i).Item("DueDate")) = False) Then
                dueDate = dt.Rows(i).Item("DueDate")
            Else
                dueDate = #12:00:00 AM#
            End If

            ' Arguments are positional. The fourth slot (0) is where the transfer converter passes
            ' ReceiveBy. The seventh to tenth zeros, the eleventh "" and the empty reference
            ' number fill the slots the other converters use for the linked reference document.
            docList.Add(SearchDocumentResult_Data.NewSearchDocumentResult(dt.Rows(i).Item("DocumentID"), dt.Rows(i).Item("ShopID"), dt.Rows(i).Item("DocumentStatus"), 0, dt.Rows(i).Item("DocumentTypeID"), dt.Rows(i).Item("DocumentTypeName"), 0, 0, 0, 0, "", dt.Rows(i).Item("DocumentDate"), dueDate, documentNumberText, "", dt.Rows(i).Item("ProductLevelID"), dt.Rows(i).Item("ProductLevelName"), dt.Rows(i).Item("ToInvID"), dt.Rows(i).Item("ToInventoryName"), 0, "", dt.Rows(i).Item("Remark"), dt.Rows(i).Item("InvoiceRef"), dt.Rows(i).Item("VendorID"), dt.Rows(i).Item("VendorGroupID"), dt.Rows(i).Item("VendorShopID"), "", "", 0, 0))
        Next

        Return docList
    End Function

    ''' <summary>
    ''' Converts rows whose layout includes ReceiveBy, ToInventoryName and a linked reference
    ''' document, producing one result per row in table order. Unlike the PO or DRO converter, it
    ''' keeps the row's own DocumentTypeID and passes no vendor code, vendor name or adjustment
    ''' counts.
    ''' </summary>
    Friend Function InsertTransferOrRequestSearchResultIntoList(ByVal clsVariable As ClassGlobalVariable, ByVal dtSearchResult As DataTable) As List(Of SearchDocumentResult_Data)
        Dim dueDate As Date
        Dim docList As New List(Of SearchDocumentResult_Data)
        Dim docNumHeader As String
        Dim refDocNumHeader As String
        Dim toInventoryName As String
        Dim i As Integer

        For i = 0 To dtSearchResult.Rows.Count - 1
            If IsDBNull(dtSearchResult.Rows(i).Item("DocumentTypeName")) Then
                dtSearchResult.Rows(i).Item("DocumentTypeName") = ""
            End If
            If (IsDBNull(dtSearchResult.Rows(i).Item("DocumentTypeHeader"))) = False Then
                docNumHeader = CType(dtSearchResult.Rows(i).Item("DocumentTypeHeader"), String)
            Else
                docNumHeader = ""
            End If
            docNumHeader = GetDocumentHeader(docNumHeader, CInt(dtSearchResult.Rows(i).Item("DocumentYear")), CInt(dtSearchResult.Rows(i).Item("DocumentMonth")), CType(dtSearchResult.Rows(i).Item("DocumentNumber"), String), clsVariable.DocYearSettingType)
            If clsVariable.IsDisplayTemplateCodeInDocumentNumber = True Then
                If IsDBNull(dtSearchResult.Rows(i).Item("TemplateCode")) Then
                    dtSearchResult.Rows(i).Item("TemplateCode") = ""
                End If
                docNumHeader = SetTemplateCodeToDocumentNumber(docNumHeader, dtSearchResult.Rows(i).Item("TemplateCode"))
            End If

            ' A missing destination inventory name is shown as "-". The PO or DRO converter always
            ' passes "" here instead.
            If (IsDBNull(dtSearchResult.Rows(i).Item("ToInventoryName")) = False) Then
                toInventoryName = CType(dtSearchResult.Rows(i).Item("ToInventoryName"), String)
            Else
                toInventoryName = "-"
            End If

            If IsDBNull(dtSearchResult.Rows(i).Item("Remark")) Then
                dtSearchResult.Rows(i).Item("Remark") = ""
            End If
            If IsDBNull(dtSearchResult.Rows(i).Item("InvoiceRef")) Then
                dtSearchResult.Rows(i).Item("InvoiceRef") = ""
            End If
            If (IsDBNull(dtSearchResult.Rows(i).Item("DueDate"))) = False Then
                dueDate = CType(dtSearchResult.Rows(i).Item("DueDate"), Date)
            Else
                dueDate = #12:00:00 AM#
            End If

            ' Null reference fields are set to 0 or "" before use. A row with no linked document
            ' therefore still produces a result, with reference type and status 0 and an empty
            ' reference type name.
            If IsDBNull(dtSearchResult.Rows(i).Item("RefDocumentType")) Then
                dtSearchResult.Rows(i).Item("RefDocumentType") = 0
            End If
            If IsDBNull(dtSearchResult.Rows(i).Item("RefDocumentTypeName")) Then
                dtSearchResult.Rows(i).Item("RefDocumentTypeName") = ""
            End If
            If IsDBNull(dtSearchResult.Rows(i).Item("RefDocumentTypeHeader")) Then
                dtSearchResult.Rows(i).Item("RefDocumentTypeHeader") = ""
            End If
            If IsDBNull(dtSearchResult.Rows(i).Item("DocRefStatus")) Then
                dtSearchResult.Rows(i).Item("DocRefStatus") = 0
            End If
            If IsDBNull(dtSearchResult.Rows(i).Item("RefDocumentYear")) Then
                dtSearchResult.Rows(i).Item("RefDocumentYear") = 0
            End If
            If IsDBNull(dtSearchResult.Rows(i).Item("RefDocumentMonth")) Then
                dtSearchResult.Rows(i).Item("RefDocumentMonth") = 0
            End If
            If IsDBNull(dtSearchResult.Rows(i).Item("RefDocumentNumber")) Then
                dtSearchResult.Rows(i).Item("RefDocumentNumber") = 0
            End If

            ' A reference number of 0 means there is no linked document, and this includes a
            ' number that was DBNull and set to 0 just above. In that case the reference number
            ' text stays empty and GetDocumentHeader is not called for it.
            If (dtSearchResult.Rows(i).Item("RefDocumentNumber")) = 0 Then
                refDocNumHeader = ""

            Else
                refDocNumHeader = GetDocumentHeader(CType(dtSearchResult.Rows(i).Item("RefDocumentTypeHeader"), String), CInt(dtSearchResult.Rows(i).Item("RefDocumentYear")), CInt(dtSearchResult.Rows(i).Item("RefDocumentMonth")), CType(dtSearchResult.Rows(i).Item("RefDocumentNumber"), String), clsVariable.DocYearSettingType)
                If clsVariable.IsDisplayTemplateCodeInDocumentNumber = True Then
                    If IsDBNull(dtSearchResult.Rows(i).Item("RefTemplateCode")) Then
                        dtSearchResult.Rows(i).Item("RefTemplateCode") = ""
                    End If
                    refDocNumHeader = SetTemplateCodeToDocumentNumber(refDocNumHeader, dtSearchResult.Rows(i).Item("RefTemplateCode"))
                End If
            End If
            ' A billed document with a non-zero ReceiveBy is reported as
            ' Delivery_Confirmed_by_Destination. The new status is written into the row before the
            ' row is read for the result. And does not short-circuit, so both comparisons are
            ' always evaluated.
            If (dtSearchResult.Rows(i).Item("DocumentStatus") = DocumentStatus.Bill_Issued And dtSearchResult.Rows(i).Item("ReceiveBy") <> 0) Then
                dtSearchResult.Rows(i).Item("DocumentStatus") = DocumentStatus.Delivery_Confirmed_by_Destination
            End If
            ' Uses the same thirty-argument order as the other converters. Here the fourth slot
            ' carries ReceiveBy, and slots seven to eleven carry the reference document's ID,
            ' shop, status, type and type name.
            docList.Add(SearchDocumentResult_Data.NewSearchDocumentResult(dtSearchResult.Rows(i).Item("DocumentID"), dtSearchResult.Rows(i).Item("ShopID"), dtSearchResult.Rows(i).Item("DocumentStatus"), dtSearchResult.Rows(i).Item("ReceiveBy"), dtSearchResult.Rows(i).Item("DocumentTypeID"), dtSearchResult.Rows(i).Item("DocumentTypeName"), dtSearchResult.Rows(i).Item("DocumentIDRef"), dtSearchResult.Rows(i).Item("DocIDRefShopID"), dtSearchResult.Rows(i).Item("DocRefStatus"), dtSearchResult.Rows(i).Item("RefDocumentType"), dtSearchResult.Rows(i).Item("RefDocumentTypeName"), dtSearchResult.Rows(i).Item("DocumentDate"), dueDate, docNumHeader, refDocNumHeader, dtSearchResult.Rows(i).Item("ProductLevelID"), dtSearchResult.Rows(i).Item("ProductLevelName"), dtSearchResult.Rows(i).Item("ToInvID"), toInventoryName, 0, "", dtSearchResult.Rows(i).Item("Remark"), dtSearchResult.Rows(i).Item("InvoiceRef"), dtSearchResult.Rows(i).Item("VendorID"), dtSearchResult.Rows(i).Item("VendorGroupID"), dtSearchResult.Rows(i).Item("VendorShopID"), "", "", 0, 0))

        Next
        Return docList
    End Function

    ''' <summary>
    ''' Converts PO or DRO rows, which carry a vendor code and name and, when requested, adjustment
    ''' document counts. Each result takes its document type ID from searchDocType, not from the
    ''' row, and the destination inventory fields are set to "0" and "". adjustDocType only decides
    ''' whether the adjustment count columns are read.
    ''' </summary>
    Friend Function InsertPOOrDROSearchResultIntoList(ByVal clsVariable As ClassGlobalVariable, ByVal searchDocType As Integer, ByVal adjustDocType As Integer, ByVal dtSearchResult As DataTable) As List(Of SearchDocumentResult_Data)
        Dim dueDate As Date
        Dim docList As New List(Of SearchDocumentResult_Data)
        Dim docNumHeader As String
        Dim refDocNumHeader As String
        Dim totalAdjustDoc As Integer
        Dim totalWorkingAdjustDoc As Integer
        Dim i As Integer

        docList = New List(Of SearchDocumentResult_Data)

        For i = 0 To dtSearchResult.Rows.Count - 1
            If IsDBNull(dtSearchResult.Rows(i).Item("DocumentTypeName")) Then
                dtSearchResult.Rows(i).Item("DocumentTypeName") = ""
            End If
            If (IsDBNull(dtSearchResult.Rows(i).Item("DocumentTypeHeader")) = False) Then
                docNumHeader = CType(dtSearchResult.Rows(i).Item("DocumentTypeHeader"), String)
            Else
                docNumHeader = ""
            End If
            docNumHeader = GetDocumentHeader(docNumHeader, CInt(dtSearchResult.Rows(i).Item("DocumentYear")), CInt(dtSearchResult.Rows(i).Item("DocumentMonth")), CType(dtSearchResult.Rows(i).Item("DocumentNumber"), String), clsVariable.DocYearSettingType)
            If clsVariable.IsDisplayTemplateCodeInDocumentNumber = True Then
                If IsDBNull(dtSearchResult.Rows(i).Item("TemplateCode")) Then
                    dtSearchResult.Rows(i).Item("TemplateCode") = ""
                End If
                docNumHeader = SetTemplateCodeToDocumentNumber(docNumHeader, dtSearchResult.Rows(i).Item("TemplateCode"))
            End If

            ' This is the only converter that reads VendorCode and VendorName, so only its query
            ' layout has to provide them.
            If IsDBNull(dtSearchResult.Rows(i).Item("VendorCode")) Then
                dtSearchResult.Rows(i).Item("VendorCode") = ""
            End If
            If IsDBNull(dtSearchResult.Rows(i).Item("VendorName")) Then
                dtSearchResult.Rows(i).Item("VendorName") = ""
            End If

            If IsDBNull(dtSearchResult.Rows(i).Item("Remark")) Then
                dtSearchResult.Rows(i).Item("Remark") = ""
            End If
            If IsDBNull(dtSearchResult.Rows(i).Item("InvoiceRef")) Then
                dtSearchResult.Rows(i).Item("InvoiceRef") = ""
            End If
            If IsDBNull(dtSearchResult.Rows(i).Item("RefDocumentType")) Then
                dtSearchResult.Rows(i).Item("RefDocumentType") = 0
            End If
            If IsDBNull(dtSearchResult.Rows(i).Item("RefDocumentTypeName")) Then
                dtSearchResult.Rows(i).Item("RefDocumentTypeName") = ""
            End If
            If IsDBNull(dtSearchResult.Rows(i).Item("RefDocumentTypeHeader")) Then
                dtSearchResult.Rows(i).Item("RefDocumentTypeHeader") = ""
            End If
            ' This layout names the reference status column RefDocumentStatus, while the transfer
            ' or request layout uses DocRefStatus. A table passed to the wrong converter fails on
            ' the column lookup.
            If IsDBNull(dtSearchResult.Rows(i).Item("RefDocumentStatus")) Then
                dtSearchResult.Rows(i).Item("RefDocumentStatus") = 0
            End If
            If IsDBNull(dtSearchResult.Rows(i).Item("RefDocumentYear")) Then
                dtSearchResult.Rows(i).Item("RefDocumentYear") = 0
            End If
            If IsDBNull(dtSearchResult.Rows(i).Item("RefDocumentMonth")) Then
                dtSearchResult.Rows(i).Item("RefDocumentMonth") = 0
            End If
            If IsDBNull(dtSearchResult.Rows(i).Item("RefDocumentNumber")) Then
                dtSearchResult.Rows(i).Item("RefDocumentNumber") = 0
            End If
            If (dtSearchResult.Rows(i).Item("RefDocumentNumber")) = 0 Then
                refDocNumHeader = ""

            Else
                refDocNumHeader = GetDocumentHeader(CType(dtSearchResult.Rows(i).Item("RefDocumentTypeHeader"), String), CInt(dtSearchResult.Rows(i).Item("RefDocumentYear")), CInt(dtSearchResult.Rows(i).Item("RefDocumentMonth")), CType(dtSearchResult.Rows(i).Item("RefDocumentNumber"), String), clsVariable.DocYearSettingType)
                If clsVariable.IsDisplayTemplateCodeInDocumentNumber = True Then
                    If IsDBNull(dtSearchResult.Rows(i).Item("RefTemplateCode")) Then
                        dtSearchResult.Rows(i).Item("RefTemplateCode") = ""
                    End If
                    refDocNumHeader = SetTemplateCodeToDocumentNumber(refDocNumHeader, dtSearchResult.Rows(i).Item("RefTemplateCode"))
                End If
            End If

            If (IsDBNull(dtSearchResult.Rows(i).Item("DueDate")) = False) Then
                dueDate = dtSearchResult.Rows(i).Item("DueDate")
            Else
                dueDate = #12:00:00 AM#
            End If
            ' When adjustDocType is DocumentType.All_Document, AllAdjustDoc and WorkingAdjustDoc
            ' are never touched, so the table need not contain them. Any other value requires both
            ' columns, and a null in either counts as 0.
            If adjustDocType <> DocumentType.All_Document Then
                If (IsDBNull(dtSearchResult.Rows(i).Item("AllAdjustDoc")) = False) Then
                    totalAdjustDoc = CInt(dtSearchResult.Rows(i).Item("AllAdjustDoc"))
                Else
                    totalAdjustDoc = 0
                End If
                If (IsDBNull(dtSearchResult.Rows(i).Item("WorkingAdjustDoc")) = False) Then
                    totalWorkingAdjustDoc = CInt(dtSearchResult.Rows(i).Item("WorkingAdjustDoc"))
                Else
                    totalWorkingAdjustDoc = 0
                End If
            Else
                totalAdjustDoc = 0
                totalWorkingAdjustDoc = 0
            End If
            ' searchDocType fills the DocumentTypeID slot, CStr(0) and "" fill ToInvID and
            ' ToInventoryName, and the last two slots receive the adjustment totals worked out
            ' above.
            docList.Add(SearchDocumentResult_Data.NewSearchDocumentResult(dtSearchResult.Rows(i).Item("DocumentID"), dtSearchResult.Rows(i).Item("ShopID"), dtSearchResult.Rows(i).Item("DocumentStatus"), 0, searchDocType, dtSearchResult.Rows(i).Item("DocumentTypeName"), dtSearchResult.Rows(i).Item("DocumentIDRef"), dtSearchResult.Rows(i).Item("DocIDRefShopID"), dtSearchResult.Rows(i).Item("RefDocumentStatus"), dtSearchResult.Rows(i).Item("RefDocumentType"), dtSearchResult.Rows(i).Item("RefDocumentTypeName"), dtSearchResult.Rows(i).Item("DocumentDate"), dueDate, docNumHeader, refDocNumHeader, dtSearchResult.Rows(i).Item("ProductLevelID"), dtSearchResult.Rows(i).Item("ProductLevelName"), CStr(0), "", 0, "", dtSearchResult.Rows(i).Item("Remark"), dtSearchResult.Rows(i).Item("InvoiceRef"), dtSearchResult.Rows(i).Item("VendorID"), dtSearchResult.Rows(i).Item("VendorGroupID"), dtSearchResult.Rows(i).Item("VendorShopID"), dtSearchResult.Rows(i).Item("VendorCode"), dtSearchResult.Rows(i).Item("VendorName"), totalAdjustDoc, totalWorkingAdjustDoc))

        Next
        Return docList
    End Function

End Module
