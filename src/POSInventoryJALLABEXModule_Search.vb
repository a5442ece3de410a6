' Searches inventory documents (purchase orders, received orders, transfers, requests, and
' add/reduce or prefinish documents) and turns each result table into a List(Of
' SearchDocumentResult_Data). Every search follows the same path: unset dates become empty strings
' and set ones are formatted for MySQL, an InventorySQL query runs on the shared connection and
' language held in clsVariable, and the rows are mapped to result objects. Some methods hand the
' table to a shared Insert...IntoList helper. Others map the rows inline: they replace DBNull with
' defaults and build display document numbers with GetDocumentHeader, adding the template code
' when that setting is on. The reference-document searches are thin wrappers that fix the form
' type, status and the last two numeric arguments.
Imports MySql.Data.MySqlClient
Imports POSMySQL
Imports POSTypeClass
Imports pRoMiSeUtil.pRoMiSeUtil
Imports pRoMiSeProgramProperty.pRoMiSeProgramProperty
Imports CostingClass
Imports POSDBSQLFront
Imports clsGenerateSQLStatment

Partial Public Class POSInventoryJALLABEXModule

#Region ". Search Purchase Document ."

    ''' <summary>
    ''' Searches received-order documents entered directly. The adjustment document type is resolved
    ''' once from searchDocumentType, and the same value goes to both the query and the list
    ''' builder, so the two always agree on which adjustment type applies.
    ''' </summary>
    Public Function SearchDirectRODocument(ByVal searchDocumentType As Integer, ByVal documentStatus As Integer, _
                                            ByVal startDate As Date, ByVal endDate As Date, ByVal searchInvID As String, _
                                            ByVal vendorID As Integer, ByVal vendorGroupID As Integer, ByVal vendorGroupShopID As Integer) As List(Of SearchDocumentResult_Data)
        ' Resolved before any filtering, so each call costs one extra database lookup even when
        ' the query returns no rows.
        Dim iAdjustDocType As Integer = InventorySQL.GetAdjustDocumentTypeID(clsVariable.DocDBUtil, clsVariable.DocConn, searchDocumentType)

        Dim SearchTable As DataTable
        Dim sStartDate, sEndDate As String

        ' A Date parameter left unset holds the default Date value, which compares equal to
        ' Nothing, so it is sent as an empty string instead of a formatted date. The end date is
        ' checked separately, so either bound can be absent on its own.
        If startDate = Nothing Then
            sStartDate = ""
        Else
            sStartDate = FormatDateForMySQL(startDate)
        End If
        If endDate = Nothing Then
            sEndDate = ""
        Else
            sEndDate = FormatDateForMySQL(endDate)
        End If

        ' The argument order differs from the other InventorySQL searches: the dates come before
        ' documentStatus and searchDocumentType here. Keep this order when editing the call,
        ' because mixing up the integer arguments would still compile.
        SearchTable = InventorySQL.SearchRODocumentFromDirect(clsVariable.DocDBUtil, clsVariable.DocConn, sStartDate, sEndDate, documentStatus, searchDocumentType, searchInvID, vendorID, vendorGroupID, vendorGroupShopID, clsVariable.DocLangID, clsVariable.DocCurrentStaffData.iStaffID, iAdjustDocType)

        ' Row conversion is shared with SearchPODocument. Only the adjustment type argument
        ' differs between the two callers.
        Return InsertPOOrDROSearchResultIntoList(clsVariable, searchDocumentType, iAdjustDocType, SearchTable)
    End Function

    ''' <summary>
    ''' Uses the same date handling and vendor filters as SearchDirectRODocument but looks up no
    ''' adjustment document type.
    ''' </summary>
    Public Function SearchPODocument(ByVal searchDocumentType As Integer, ByVal documentStatus As Integer, _
                                            ByVal startDate As Date, ByVal endDate As Date, ByVal searchInvID As String, _
                                            ByVal vendorID As Integer, ByVal vendorGroupID As Integer, ByVal vendorGroupShopID As Integer) As List(Of SearchDocumentResult_Data)
        Dim SearchTable As DataTable
        Dim sStartDate, sEndDate As String

        If startDate = Nothing Then
            sStartDate = ""
        Else
            sStartDate = FormatDateForMySQL(startDate)
        End If
        If endDate = Nothing Then
            sEndDate = ""
        Else
            sEndDate = FormatDateForMySQL(endDate)
        End If

        SearchTable = InventorySQL.SearchPODocument(clsVariable.DocDBUtil, clsVariable.DocConn, searchDocumentType, sStartDate, sEndDate, documentStatus, searchInvID, vendorID, vendorGroupID, vendorGroupShopID, clsVariable.DocLangID)

        ' Passes 0 as the adjustment type. The same value is used in SearchROFromPODocument to
        ' mean that no adjustment counts are read.
        Return InsertPOOrDROSearchResultIntoList(clsVariable, searchDocumentType, 0, SearchTable)
    End Function

    ''' <summary>
    ''' Finds received-order documents that can be used to create a purchase order. No vendor filter
    ''' is passed to the query. The vendor IDs in each result come from the row itself, and the rows
    ''' are mapped inline instead of through a shared helper.
    ''' </summary>
    Public Function SearchROForCreatePODocument(ByVal searchDocumentType As Integer, ByVal documentStatus As Integer, _
                                    ByVal startDate As Date, ByVal endDate As Date, ByVal searchInvID As String) As List(Of SearchDocumentResult_Data)
        Dim SearchTable As DataTable
        Dim i As Integer
        Dim sDocHeader As String
        Dim tmpDueDate As Date
        Dim oDocumentList As New List(Of SearchDocumentResult_Data)
        Dim sStartDate, sEndDate As String

        If startDate = Nothing Then
            sStartDate = ""
        Else
            sStartDate = FormatDateForMySQL(startDate)
        End If
        If endDate = Nothing Then
            sEndDate = ""
        Else
            sEndDate = FormatDateForMySQL(endDate)
        End If

        SearchTable = InventorySQL.SearchROForCreatePODocument(clsVariable.DocDBUtil, clsVariable.DocConn, searchDocumentType, sStartDate, sEndDate, documentStatus, searchInvID, clsVariable.DocLangID)

        oDocumentList = New List(Of SearchDocumentResult_Data)
        ' Runs once per row. An empty table gives an empty list, never Nothing.
        For i = 0 To SearchTable.Rows.Count - 1
            ' Null text columns are overwritten with "" in the DataTable itself, so the
            ' constructor call below reads a string rather than DBNull. The table is local, so
            ' these edits go no further than this method.
            If IsDBNull(SearchTable.Rows(i)("DocumentTypeName")) Then
                SearchTable.Rows(i)("DocumentTypeName") = ""
            End If

            If Not IsDBNull(SearchTable.Rows(i)("DocumentTypeHeader")) Then
                sDocHeader = SearchTable.Rows(i)("DocumentTypeHeader")
            Else
                sDocHeader = ""
            End If

            ' The display number is built from the type header, year, month and document number,
            ' using the shared year setting. A null type header becomes "" so the number is still
            ' built. DocumentYear, DocumentMonth and DocumentNumber are not null-checked, so the
            ' query must always fill them.
            sDocHeader = GetDocumentHeader(sDocHeader, SearchTable.Rows(i)("DocumentYear"), SearchTable.Rows(i)("DocumentMonth"), SearchTable.Rows(i)("DocumentNumber"), clsVariable.DocYearSettingType)
            ' The template code is added only when the shared display setting is on. A null
            ' template code is first turned into "".
            If clsVariable.IsDisplayTemplateCodeInDocumentNumber Then
                If IsDBNull(SearchTable.Rows(i)("TemplateCode")) Then
                    SearchTable.Rows(i)("TemplateCode") = ""
                End If
                sDocHeader = SetTemplateCodeToDocumentNumber(sDocHeader, SearchTable.Rows(i)("TemplateCode"))
            End If

            If IsDBNull(SearchTable.Rows(i)("Remark")) Then
                SearchTable.Rows(i)("Remark") = ""
            End If
            If IsDBNull(SearchTable.Rows(i)("InvoiceRef")) Then
                SearchTable.Rows(i)("InvoiceRef") = ""
            End If
            ' A null due date becomes the default Date value, which the other searches here pass
            ' as Nothing.
            If Not IsDBNull(SearchTable.Rows(i)("DueDate")) Then
                tmpDueDate = SearchTable.Rows(i)("DueDate")
            Else
                tmpDueDate = Nothing
            End If

            ' Slots this query has no data for are filled with 0 or "": reference document fields,
            ' from-inventory, vendor code and name, and the two adjustment counts. The result type
            ' stays uniform across all searches in this file.
            oDocumentList.Add(SearchDocumentResult_Data.NewSearchDocumentResult(SearchTable.Rows(i)("DocumentID"), SearchTable.Rows(i)("ShopID"), SearchTable.Rows(i)("DocumentStatus"), 0, _
                                         searchDocumentType, SearchTable.Rows(i)("DocumentTypeName"), 0, 0, 0, 0, _
                                         "", SearchTable.Rows(i)("DocumentDate"), tmpDueDate, sDocHeader, "", _
                                         SearchTable.Rows(i)("ProductLevelID"), SearchTable.Rows(i)("ProductLevelName"), 0, "", 0, _
                                         "", SearchTable.Rows(i)("Remark"), SearchTable.Rows(i)("InvoiceRef"), SearchTable.Rows(i)("VendorID"), SearchTable.Rows(i)("VendorGroupID"), SearchTable.Rows(i)("VendorShopID"), "", "", 0, 0))
        Next

        Return oDocumentList
    End Function

    ''' <summary>
    ''' Finds received orders created from purchase orders, together with the referenced PO's number
    ''' and the adjustment counts. Unlike the other searches, the document type arrives as a String.
    ''' It is passed both to the adjustment lookup and to the result constructor.
    ''' </summary>
    Public Function SearchROFromPODocument(ByVal searchDocumentType As String, ByVal documentStatus As Integer, _
                            ByVal startDate As Date, ByVal endDate As Date, ByVal searchInvID As String, _
                            ByVal vendorID As Integer, ByVal vendorGroupID As Integer, ByVal vendorGroupShopID As Integer) As List(Of SearchDocumentResult_Data)
        Dim iAdjustDocType As Integer = InventorySQL.GetAdjustDocumentTypeID(clsVariable.DocDBUtil, clsVariable.DocConn, searchDocumentType)
        Dim SearchTable As DataTable
        Dim i As Integer
        Dim sDocHeader, sRefDocHeader As String
        Dim iAllAdjDoc, iWorkingAdjDoc As Integer
        Dim oDocumentList As New List(Of SearchDocumentResult_Data)
        Dim sStartDate, sEndDate As String

        If startDate = Nothing Then
            sStartDate = ""
        Else
            sStartDate = FormatDateForMySQL(startDate)
        End If
        If endDate = Nothing Then
            sEndDate = ""
        Else
            sEndDate = FormatDateForMySQL(endDate)
        End If

        ' Watch the order here: vendorGroupID, vendorGroupShopID and vendorID follow the language
        ' ID, which differs from the order in SearchRODocumentFromDirect. The staff ID and
        ' adjustment type are also passed to the query.
        SearchTable = InventorySQL.SearchRODocumentFromPO(clsVariable.DocDBUtil, clsVariable.DocConn, searchDocumentType, sStartDate, sEndDate, documentStatus, searchInvID, _
                                    clsVariable.DocLangID, vendorGroupID, vendorGroupShopID, vendorID, clsVariable.DocCurrentStaffData.iStaffID, iAdjustDocType)

        oDocumentList = New List(Of SearchDocumentResult_Data)
        ' Each row yields two display numbers, one for the received order and one for the purchase
        ' order it references.
        For i = 0 To SearchTable.Rows.Count - 1
            If IsDBNull(SearchTable.Rows(i)("DocumentTypeName")) Then
                SearchTable.Rows(i)("DocumentTypeName") = ""
            End If

            If Not IsDBNull(SearchTable.Rows(i)("DocumentTypeHeader")) Then
                sDocHeader = SearchTable.Rows(i)("DocumentTypeHeader")
            Else
                sDocHeader = ""
            End If

            sDocHeader = GetDocumentHeader(sDocHeader, SearchTable.Rows(i)("DocumentYear"), SearchTable.Rows(i)("DocumentMonth"), SearchTable.Rows(i)("DocumentNumber"), clsVariable.DocYearSettingType)
            If clsVariable.IsDisplayTemplateCodeInDocumentNumber Then
                If IsDBNull(SearchTable.Rows(i)("TemplateCode")) Then
                    SearchTable.Rows(i)("TemplateCode") = ""
                End If
                sDocHeader = SetTemplateCodeToDocumentNumber(sDocHeader, SearchTable.Rows(i)("TemplateCode"))
            End If

            ' The referenced document's number is built the same way as the document's own, but
            ' from the Ref columns. RefDocumentYear, RefDocumentMonth and RefDocumentNumber must
            ' therefore be non-null for every row.
            If Not IsDBNull(SearchTable.Rows(i)("RefDocumentTypeHeader")) Then
                sRefDocHeader = SearchTable.Rows(i)("RefDocumentTypeHeader")
            Else
                sRefDocHeader = ""
            End If

            sRefDocHeader = GetDocumentHeader(sRefDocHeader, SearchTable.Rows(i)("RefDocumentYear"), SearchTable.Rows(i)("RefDocumentMonth"), SearchTable.Rows(i)("RefDocumentNumber"), clsVariable.DocYearSettingType)
            If clsVariable.IsDisplayTemplateCodeInDocumentNumber Then
                If IsDBNull(SearchTable.Rows(i)("RefTemplateCode")) Then
                    SearchTable.Rows(i)("RefTemplateCode") = ""
                End If
                sRefDocHeader = SetTemplateCodeToDocumentNumber(sRefDocHeader, SearchTable.Rows(i)("RefTemplateCode"))
            End If

            ' The vendor code and name are defaulted to "" because this search, unlike the others,
            ' fills them into the result.
            If IsDBNull(SearchTable.Rows(i)("VendorCode")) Then
                SearchTable.Rows(i)("VendorCode") = ""
            End If
            If IsDBNull(SearchTable.Rows(i)("VendorName")) Then
                SearchTable.Rows(i)("VendorName") = ""
            End If
            If IsDBNull(SearchTable.Rows(i)("Remark")) Then
                SearchTable.Rows(i)("Remark") = ""
            End If
            If IsDBNull(SearchTable.Rows(i)("InvoiceRef")) Then
                SearchTable.Rows(i)("InvoiceRef") = ""
            End If

            If IsDBNull(SearchTable.Rows(i)("RefDocumentTypeName")) Then
                SearchTable.Rows(i)("RefDocumentTypeName") = ""
            End If

            '' Must consider adjustment document for RO from PO
            '' getting the amount that can be adjusted, so will not adjust more than this amount.
            If iAdjustDocType <> 0 Then
                ' A null count is treated as 0. For example, AllAdjustDoc = 3 with
                ' WorkingAdjustDoc null gives iAllAdjDoc = 3 and iWorkingAdjDoc = 0.
                If Not IsDBNull(SearchTable.Rows(i)("AllAdjustDoc")) Then
                    iAllAdjDoc = SearchTable.Rows(i)("AllAdjustDoc")
                Else
                    iAllAdjDoc = 0
                End If
                If Not IsDBNull(SearchTable.Rows(i)("WorkingAdjustDoc")) Then
                    iWorkingAdjDoc = SearchTable.Rows(i)("WorkingAdjustDoc")
                Else
                    iWorkingAdjDoc = 0
                End If
            Else
                ' When no adjustment type exists for this document type, both counts are forced to
                ' 0, even if the row carries values.
                iAllAdjDoc = 0
                iWorkingAdjDoc = 0
            End If

            ' The due date is passed as Nothing. The reference IDs, reference status and type,
            ' vendor code and name, and the two adjustment counts are filled from the row, and the
            ' counts go last.
            oDocumentList.Add(SearchDocumentResult_Data.NewSearchDocumentResult(SearchTable.Rows(i)("DocumentID"), SearchTable.Rows(i)("ShopID"), SearchTable.Rows(i)("DocumentStatus"), 0, _
                                                                                searchDocumentType, SearchTable.Rows(i)("DocumentTypeName"), SearchTable.Rows(i)("DocumentIDRef"), SearchTable.Rows(i)("DocIDRefShopID"), SearchTable.Rows(i)("DocRefStatus"), SearchTable.Rows(i)("RefDocumentType"), SearchTable.Rows(i)("RefDocumentTypeName"), SearchTable.Rows(i)("DocumentDate"), Nothing, sDocHeader, sRefDocHeader, _
                                                                                SearchTable.Rows(i)("ProductLevelID"), SearchTable.Rows(i)("ProductLevelName"), 0, "", 0, "", _
                                                                                SearchTable.Rows(i)("Remark"), SearchTable.Rows(i)("InvoiceRef"), SearchTable.Rows(i)("VendorID"), SearchTable.Rows(i)("VendorGroupID"), SearchTable.Rows(i)("VendorShopID"), SearchTable.Rows(i)("VendorCode"), SearchTable.Rows(i)("VendorName"), iAllAdjDoc, iWorkingAdjDoc))
        Next

        Return oDocumentList
    End Function

#End Region

#Region ". Transfer or Request Document ."

    ''' <summary>
    ''' Convenience overload that searches with no reference document type ("") and -1 for both
    ''' batch arguments.
    ''' </summary>
    Public Function SearchTransferOrRequestDocument(ByVal searchDocumentType As Integer, ByVal documentStatus As Integer, _
                                   ByVal startDate As Date, ByVal endDate As Date, _
                                   ByVal searchInvID As String, ByVal searchToInvID As String, _
                                   ByVal isSearchByDeliveryDate As Boolean, ByVal includeNoDeliveryDate As Boolean) As List(Of SearchDocumentResult_Data)
        Return SearchTransferOrRequestDocument(searchDocumentType, documentStatus, startDate, endDate, searchInvID, searchToInvID, isSearchByDeliveryDate, includeNoDeliveryDate, "", -1, -1)
    End Function

    ''' <summary>
    ''' The full transfer/request search. The document type is resolved to its form type first, and
    ''' both the form type and the numeric type go to the query, along with the delivery-date flags,
    ''' the reference type and the batch identifiers.
    ''' </summary>
    Public Function SearchTransferOrRequestDocument(ByVal searchDocumentType As Integer, ByVal documentStatus As Integer, _
                           ByVal startDate As Date, ByVal endDate As Date, _
                           ByVal searchInvID As String, ByVal searchToInvID As String, _
                           ByVal isSearchByDeliveryDate As Boolean, ByVal includeNoDeliveryDate As Boolean, _
                           ByVal searchFromReferenceDocumentType As String, ByVal searchForBatchID As Integer, ByVal searchForBatchShopID As Integer) As List(Of SearchDocumentResult_Data)

        Dim SearchTable As DataTable
        Dim sStartDate, sEndDate As String
        Dim stmpDocumentType As Document_Data.DocumentFormType
        Dim tmpDocumentTypeProperty As New DocumentTypeProperty_Data

        If startDate = Nothing Then
            sStartDate = ""
        Else
            sStartDate = FormatDateForMySQL(startDate)
        End If
        If endDate = Nothing Then
            sEndDate = ""
        Else
            If Not isSearchByDeliveryDate Then
                '2013-02-04
                'problem that search on specific date, same date on Request and Transfer or RO, transfer that be transfer or RO search will not display
                sEndDate = FormatDateForMySQL(endDate)
            Else
                ' Only delivery-date searches move the end date one day later, so an end day D is
                ' sent as D+1. Document-date searches use endDate as given, as the comment above
                ' explains.
                sEndDate = FormatDateForMySQL(endDate.AddDays(1))
            End If
        End If

        ' Looks up the form type of the requested document type. The query needs it to choose
        ' between transfer and request handling.
        stmpDocumentType = Document_Data.GetDocumentFrom(clsVariable.DocDBUtil, clsVariable.DocConn, searchDocumentType, tmpDocumentTypeProperty)

        ' The literal True and the batch arguments are passed through unchanged. Callers that
        ' don't filter by batch use -1 for both.
        SearchTable = InventorySQL.SearchTransferOrRequestDocument(clsVariable.DocDBUtil, clsVariable.DocConn, stmpDocumentType, searchDocumentType, _
                                                                      sStartDate, sEndDate, documentStatus, searchInvID, searchToInvID, clsVariable.DocLangID, isSearchByDeliveryDate, includeNoDeliveryDate, True, searchFromReferenceDocumentType, searchForBatchID, searchForBatchShopID)

        ' Row conversion happens in the shared helper, so this method doesn't touch any row
        ' columns itself.
        Return InsertTransferOrRequestSearchResultIntoList(clsVariable, SearchTable)

    End Function

#End Region

#Region ". AddReducePrefinish Document ."

    ''' <summary>
    ''' Searches add/reduce or prefinish documents by type, status, date range and inventory. Unlike
    ''' the transfer search, it has no destination inventory or delivery-date options.
    ''' </summary>
    Public Function SearchAddReduceOrPrefinishDocument(ByVal searchDocumentType As Integer, ByVal documentStatus As Integer, _
                                                ByVal startDate As Date, ByVal endDate As Date, ByVal searchInvID As String) As List(Of SearchDocumentResult_Data)
        Dim SearchTable As DataTable
        Dim sStartDate, sEndDate As String
        Dim stmpDocumentType As Document_Data.DocumentFormType
        Dim tmpDocumentTypeProperty As New DocumentTypeProperty_Data

        If startDate = Nothing Then
            sStartDate = ""
        Else
            sStartDate = FormatDateForMySQL(startDate)
        End If
        If endDate = Nothing Then
            sEndDate = ""
        Else
            sEndDate = FormatDateForMySQL(endDate)
        End If

        stmpDocumentType = Document_Data.GetDocumentFrom(clsVariable.DocDBUtil, clsVariable.DocConn, searchDocumentType, tmpDocumentTypeProperty)

        ' Passes fixed -1, -1 as the last two arguments, the same values the transfer search uses
        ' when no batch filter is given.
        SearchTable = InventorySQL.SearchAddReduceOrPrefinishDocument(clsVariable.DocDBUtil, clsVariable.DocConn, searchDocumentType, sStartDate, sEndDate, documentStatus, searchInvID, clsVariable.DocLangID, -1, -1)

        ' All null handling and document-number building for these rows happens inside the shared
        ' helper.
        Return InsertAddReduceOrPrefinishSearchResultIntoList(clsVariable, SearchTable)
    End Function

#End Region

#Region ". Search Document for Create New Document ."

    ''' <summary>
    ''' Finds transfer documents for creating a received order. Each result carries the transfer's
    ''' own number, the number of the document it references, and the source inventory.
    ''' </summary>
    Public Function SearchROFromTransferDocument(ByVal searchDocumentType As Integer, ByVal documentStatus As Integer, _
                                          ByVal startDate As Date, ByVal endDate As Date, ByVal searchInvID As String) As List(Of SearchDocumentResult_Data)
        Dim SearchTable As DataTable
        Dim i As Integer
        Dim sDocHeader, sRefDocHeader, sFromInventoryName As String
        Dim oDocumentList As New List(Of SearchDocumentResult_Data)
        Dim sStartDate, sEndDate As String

        If startDate = Nothing Then
            sStartDate = ""
        Else
            sStartDate = FormatDateForMySQL(startDate)
        End If
        If endDate = Nothing Then
            sEndDate = ""
        Else
            sEndDate = FormatDateForMySQL(endDate)
        End If

        SearchTable = InventorySQL.SearchRODocumentFromTransfer(clsVariable.DocDBUtil, clsVariable.DocConn, sStartDate, sEndDate, documentStatus, _
                                    searchDocumentType, searchInvID, clsVariable.DocLangID)

        oDocumentList = New List(Of SearchDocumentResult_Data)
        For i = 0 To SearchTable.Rows.Count - 1
            If IsDBNull(SearchTable.Rows(i)("DocumentTypeName")) Then
                SearchTable.Rows(i)("DocumentTypeName") = ""
            End If

            If Not IsDBNull(SearchTable.Rows(i)("DocumentTypeHeader")) Then
                sDocHeader = SearchTable.Rows(i)("DocumentTypeHeader")
            Else
                sDocHeader = ""
            End If

            sDocHeader = GetDocumentHeader(sDocHeader, SearchTable.Rows(i)("DocumentYear"), SearchTable.Rows(i)("DocumentMonth"), SearchTable.Rows(i)("DocumentNumber"), clsVariable.DocYearSettingType)
            If clsVariable.IsDisplayTemplateCodeInDocumentNumber Then
                If IsDBNull(SearchTable.Rows(i)("TemplateCode")) Then
                    SearchTable.Rows(i)("TemplateCode") = ""
                End If
                sDocHeader = SetTemplateCodeToDocumentNumber(sDocHeader, SearchTable.Rows(i)("TemplateCode"))
            End If

            If Not IsDBNull(SearchTable.Rows(i)("RefDocumentTypeHeader")) Then
                sRefDocHeader = SearchTable.Rows(i)("RefDocumentTypeHeader")
            Else
                sRefDocHeader = ""
            End If

            sRefDocHeader = GetDocumentHeader(sRefDocHeader, SearchTable.Rows(i)("RefDocumentYear"), SearchTable.Rows(i)("RefDocumentMonth"), SearchTable.Rows(i)("RefDocumentNumber"), clsVariable.DocYearSettingType)
            If clsVariable.IsDisplayTemplateCodeInDocumentNumber Then
                If IsDBNull(SearchTable.Rows(i)("RefTemplateCode")) Then
                    SearchTable.Rows(i)("RefTemplateCode") = ""
                End If
                sRefDocHeader = SetTemplateCodeToDocumentNumber(sRefDocHeader, SearchTable.Rows(i)("RefTemplateCode"))
            End If

            If IsDBNull(SearchTable.Rows(i)("RefDocumentTypeName")) Then
                SearchTable.Rows(i)("RefDocumentTypeName") = ""
            End If
            ' A missing source inventory name is shown as "-", not "". This is the only column in
            ' this file with that default.
            If Not IsDBNull(SearchTable.Rows(i)("FromInventoryName")) Then
                sFromInventoryName = SearchTable.Rows(i)("FromInventoryName")
            Else
                sFromInventoryName = "-"
            End If
            If IsDBNull(SearchTable.Rows(i)("Remark")) Then
                SearchTable.Rows(i)("Remark") = ""
            End If
            If IsDBNull(SearchTable.Rows(i)("InvoiceRef")) Then
                SearchTable.Rows(i)("InvoiceRef") = ""
            End If

            ' FromInvID goes into the from-inventory slot, where the other inline searches pass 0.
            ' The vendor code, vendor name and adjustment counts are left empty or 0.
            oDocumentList.Add(SearchDocumentResult_Data.NewSearchDocumentResult(SearchTable.Rows(i)("DocumentID"), SearchTable.Rows(i)("ShopID"), SearchTable.Rows(i)("DocumentStatus"), 0, _
                                                                                searchDocumentType, SearchTable.Rows(i)("DocumentTypeName"), SearchTable.Rows(i)("DocumentIDRef"), SearchTable.Rows(i)("DocIDRefShopID"), SearchTable.Rows(i)("DocRefStatus"), SearchTable.Rows(i)("RefDocumentType"), SearchTable.Rows(i)("RefDocumentTypeName"), SearchTable.Rows(i)("DocumentDate"), Nothing, sDocHeader, sRefDocHeader, _
                                                                                SearchTable.Rows(i)("ProductLevelID"), SearchTable.Rows(i)("ProductLevelName"), 0, "", SearchTable.Rows(i)("FromInvID"), sFromInventoryName, _
                                                                                SearchTable.Rows(i)("Remark"), SearchTable.Rows(i)("InvoiceRef"), SearchTable.Rows(i)("VendorID"), SearchTable.Rows(i)("VendorGroupID"), SearchTable.Rows(i)("VendorShopID"), "", "", 0, 0))
        Next

        Return oDocumentList
    End Function

    ''' <summary>
    ''' Finds request documents for building a new transfer. It passes 0, 0 as the last two
    ''' arguments, where SearchRequestDocumentToCreateNewTransferDocument passes -1, -1, and that is
    ''' the only difference between the two methods.
    ''' </summary>
    Public Function SearchRequestDocumentToCreateNewTransferDocumentNotInBatch(ByVal searchFromRequestDocumentType As String, ByVal selectDocumentStatus As String, _
                                       ByVal startDate As Date, ByVal endDate As Date, _
                               ByVal fromInventoryID As String, ByVal toInventoryID As String, ByVal isForDeliveryDate As Boolean, ByVal isIncludeNoDeliveryDate As Boolean) As List(Of SearchDocumentResult_Data)

        Return SearchReferenceDocumentToCreateNewDocument(clsVariable, searchFromRequestDocumentType, Document_Data.DocumentFormType.Form_Request, selectDocumentStatus, _
                                                            startDate, endDate, fromInventoryID, toInventoryID, isForDeliveryDate, isIncludeNoDeliveryDate, _
                                                            0, 0)

    End Function

    Public Function SearchRequestDocumentToCreateNewTransferDocument(ByVal searchFromRequestDocumentType As String, ByVal selectDocumentStatus As String, _
                                       ByVal startDate As Date, ByVal endDate As Date, _
                               ByVal fromInventoryID As String, ByVal toInventoryID As String, ByVal isForDeliveryDate As Boolean, ByVal isIncludeNoDeliveryDate As Boolean) As List(Of SearchDocumentResult_Data)

        ' The -1, -1 arguments match the no-batch default used by the transfer/request overload
        ' above.
        Return SearchReferenceDocumentToCreateNewDocument(clsVariable, searchFromRequestDocumentType, Document_Data.DocumentFormType.Form_Request, selectDocumentStatus, _
                                                            startDate, endDate, fromInventoryID, toInventoryID, isForDeliveryDate, isIncludeNoDeliveryDate, _
                                                            -1, -1)

    End Function

    ''' <summary>
    ''' Finds transfer documents for building a new received order. The status is fixed to the
    ''' string "2" and both delivery-date flags are False, so callers can choose only the type, the
    ''' dates and the inventories.
    ''' </summary>
    Public Function SearchTransferDocumentToCreateNewRODocument(ByVal searchFromTransferDocumentType As String, _
                                      ByVal startDate As Date, ByVal endDate As Date, _
                              ByVal fromInventoryID As String, ByVal toInventoryID As String) As List(Of SearchDocumentResult_Data)

        Return SearchReferenceDocumentToCreateNewDocument(clsVariable, searchFromTransferDocumentType, Document_Data.DocumentFormType.Form_Transfer, _
                                                          "2", _
                                                            startDate, endDate, fromInventoryID, toInventoryID, False, False, _
                                                            -1, -1)

    End Function

#End Region

End Class
