Imports POSMySQL.POSControl
Imports MySql.Data.MySqlClient
Imports pRoMiSeUtil.pRoMiSeUtil

Partial Friend Class InventorySQL
#Region "Return document in transfer domain with search condition"
	Public Shared Function SearchStockCountAndRequestDocument(ByVal dbUtil As CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, ByVal stockCountDocType As Integer, ByVal requestDocType As Integer, ByVal dateFrom As String, ByVal dateTo As String, ByVal status As Integer, ByVal productLevelID As String, ByVal toInvID As String, ByVal langID As Integer, ByVal isForDeliveryDate As Boolean, ByVal isIncludeNoDeliveryDate As Boolean) As DataTable
		Dim sSQL As String
		Dim sConditionDate As String
		Dim sConditionProductLevel As String
		Dim sConditionStatus As String
		Dim sConditionToInv As String

		' When isForDeliveryDate is False the bounds apply to the request document's DocumentDate.
		' Each bound is added on its own with its own leading AND, so an empty dateFrom or dateTo
		' leaves that side of the range open. Both values are pasted in as given, so they must
		' already be SQL date literals.
		If isForDeliveryDate = False Then
			'for get Document Date by reference
			sConditionDate = " "
			If dateFrom <> "" Then
				sConditionDate = " AND d2.DocumentDate >= " & dateFrom
			End If
			If dateTo <> "" Then
				sConditionDate &= " AND d2.DocumentDate <= " & dateTo
			End If
		Else
			'for get due date condition
			sConditionDate = ""

			If dateFrom <> "" Then
				sConditionDate &= " d2.DueDate >= " & dateFrom
			End If
			If dateTo <> "" Then
				' AND is inserted only when a lower bound already exists. With dateTo alone the
				' result is " d2.DueDate <= x", with no AND left dangling.
				If sConditionDate <> "" Then
					sConditionDate &= " AND "
				End If
				sConditionDate &= " d2.DueDate <= " & dateTo
			End If

			If sConditionDate <> "" Then
				' Example: with only dateFrom given and isIncludeNoDeliveryDate True, the fragment
				' becomes " AND (( d2.DueDate >= x) OR (d2.DueDate IS NULL)) ". Request documents
				' without a due date then still match.
				If isIncludeNoDeliveryDate = True Then
					sConditionDate = " AND ((" & sConditionDate & ") OR (d2.DueDate IS NULL)) "
				Else
					sConditionDate = " AND " & sConditionDate & " "
				End If
			Else
				' With neither bound given, isIncludeNoDeliveryDate has no effect, because no
				' DueDate condition is added at all.
				sConditionDate = " "
			End If
		End If

		' productLevelID and toInvID are comma-separated ID lists placed inside IN (...), for
		' example "1,3". An empty string drops the filter. Both filters test the request document
		' d2, not the stock-count document.
		If productLevelID = "" Then
			sConditionProductLevel = " "
		Else
			sConditionProductLevel = " AND d2.ProductLevelID In (" & productLevelID & ") "
		End If

		If toInvID = "" Then
			sConditionToInv = " "
		Else
			sConditionToInv = " AND d2.ToInvID IN (" & toInvID & ") "
		End If

		' A status of -1 means any status above zero, so documents with status 0 or less are
		' excluded. Any other value selects exactly that status on the stock-count document d.
		If status = -1 Then
			sConditionStatus = " AND d.DocumentStatus > 0 "
		Else
			sConditionStatus = " AND d.DocumentStatus = " & status & " "
		End If

		' Each stock-count document d is paired with every request document d2 that
		' DocumentMultipleLink records as referencing it, matched on DocumentID, ShopID and
		' DocumentTypeID on both sides. The comma-joined tables act as inner joins, so a pair is
		' dropped unless d's type has a DocumentType row for langID with ComputerID 0, d has a
		' ProductLevel row, and d2's ToInvID has an InventoryView row at d2's product level.
		' Template codes come from outer joins and are NULL when a document has no template.
		' RefDocumentTypeName and RefDocumentTypeHeader are always empty strings. Each filter
		' fragment is either a single space or starts with AND, so the fragments can follow the
		' fixed WHERE clause directly.
		sSQL = "Select d.DocumentID, d.ShopID, dt.DocumentTypeName, dt.DocumentTypeHeader, d.DocumentYear, d.DocumentMonth, " & _
		" d.DocumentNumber, d2.DocumentStatus as DocRefStatus, " & _
		  "'' as RefDocumentTypeName, '' as RefDocumentTypeHeader, " & _
		 " d2.DocumentYear as RefDocumentYear, d2.DocumentMonth as RefDocumentMonth, " & _
		 " d2.DocumentNumber as RefDocumentNumber, d.Remark, d.InvoiceRef, " & _
		 " d.DocumentDate, d.DocumentStatus, p.ProductLevelName as ProductLevelName, " & _
		 	" inv.InventoryName as ToInventoryName, d.ReceiveBy, d.DocumentTypeID, d.ProductLevelID, d2.ToInvID, " & _
		  " d.DocumentIDRef, d.DocIDRefShopID, d2.DocumentStatus as DocRefStatus, d2.DueDate, d2.VendorID, d2.VendorGroupID, d2.VendorShopID, " & _
		  		" dp.TemplateCode, dpRef.TemplateCode as RefTemplateCode" & _
		 " From (Document d, DocumentType dt, ProductLevel p, DocumentMultipleLink dm, Document d2, InventoryView inv) " & _
				" LEFT OUTER JOIN DocumentTemplate dp ON d.FromTemplateID = dp.TemplateID AND d.FromTemplateShopID = dp.TemplateShopID " & _
				" LEFT OUTER JOIN DocumentTemplate dpRef ON d2.FromTemplateID = dpRef.TemplateID AND d2.FromTemplateShopID = dpRef.TemplateShopID" & _
		 " Where d.DocumentTypeID = " & stockCountDocType & _
		  " AND d.DocumentTypeID = dt.DocumentTypeID AND " & _
		  " dt.ComputerID = 0 AND dt.LangID = " & langID & _
		  " AND d.ShopID = dt.ShopID AND " & _
		  " d.ProductLevelID = p.ProductLevelID AND " & _
		  "d2.DocumentTypeID = " & requestDocType & _
		  " AND d2.ToInvID = inv.InventoryID AND " & _
		  " d2.ProductLevelID = inv.ViewFromProductLevelID AND " & _
		  " dm.DocumentID = d2.DocumentID AND dm.ShopID = d2.ShopID AND dm.DocumentTypeID = d2.DocumentTypeID AND " & _
		  " dm.ReferenceFromDocumentID = d.DocumentID AND dm.ReferenceFromShopID = d.ShopID AND dm.ReferenceDocumentTypeID = d.DocumentTypeID  " & _
		  sConditionStatus & sConditionDate & sConditionToInv & sConditionProductLevel & _
		  "Order by DocumentDate, ProductLevelName, DocumentNumber, ToInventoryName "

		' The rows are sorted by date, product level name, document number and then destination
		' inventory name. The table is returned exactly as dbUtil.List returns it.
		Return dbUtil.List(sSQL, objCnn)
	End Function
	''' <summary>
	''' Lists documents of roDocType together with the document each one names in
	''' DocumentIDRef/DocIDRefShopID. Unlike the stock-count search, every filter here tests the
	''' listed document d itself. Date, status and product-level arguments follow the same rules as
	''' in SearchStockCountAndRequestDocument.
	''' </summary>
	Public Shared Function SearchRODocumentFromTransfer(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal dateFrom As String, ByVal dateTo As String, ByVal status As Integer, ByVal roDocType As Integer, ByVal productLevelID As String, ByVal langID As Integer) As DataTable
		Dim sSQL As String
		' The date condition starts as a single space, so the WHERE clause stays valid when both
		' bounds are empty.
		Dim sConditionDate As String = " "
		Dim sConditionProductLevel As String
		Dim sConditionStatus As String
		If dateFrom <> "" Then
			sConditionDate = " AND d.DocumentDate >= " & dateFrom
		End If
		If dateTo <> "" Then
			sConditionDate &= " AND d.DocumentDate <= " & dateTo
		End If

		If productLevelID = "" Then
			sConditionProductLevel = " "
		Else
			sConditionProductLevel = " AND d.ProductLevelID In (" & productLevelID & ") "
		End If

		If status = -1 Then
			sConditionStatus = " AND d.DocumentStatus > 0 "
		Else
			sConditionStatus = " AND d.DocumentStatus = " & status & " "
		End If

		' The referenced document and its type are inner joined, so a document without a matching
		' reference, or whose reference type has no DocumentType row in langID with ComputerID 0,
		' is left out. The source inventory and both templates are outer joins, so
		' FromInventoryName and the template codes may be NULL.
		sSQL = "Select d.DocumentID, d.ShopID, dt.DocumentTypeName, dt.DocumentTypeHeader, d.DocumentYear, d.DocumentMonth, d.DocumentNumber, " & _
		 " d.DocumentDate, d.DocumentStatus, p.ProductLevelName, dtRef.DocumentTypeHeader as RefDocumentTypeHeader,  " & _
		  " dRef.DocumentYear as RefDocumentYear, dRef.DocumentMonth as RefDocumentMonth, dRef.DocumentNumber as RefDocumentNumber, " & _
		  " dtRef.DocumentTypeID as RefDocumentType, dtRef.DocumentTypeName as RefDocumentTypeName, " & _
		  " d.Remark, d.InvoiceRef, dRef.DocumentStatus as DocRefStatus, d.ProductLevelID, d.FromInvID, inv.InventoryName as FromInventoryName, " & _
		   " d.DocumentIDRef, d.DocIDRefShopID, d.VendorID, d.VendorGroupID, d.VendorShopID, " & _
		   "dp.TemplateCode, dpref.TemplateCode as RefTemplateCode" & _
		 " From Document d JOIN DocumentType dt ON d.DocumentTypeID = dt.DocumentTypeID AND " & _
		  " dt.ComputerID = 0 AND dt.LangID = " & langID & _
		  " AND d.ShopID = dt.ShopID " & _
		  " JOIN ProductLevel p ON d.ProductLevelID = p.ProductLevelID " & _
		  " JOIN Document dRef ON d.DocumentIDRef = dRef.DocumentID AND d.DocIDRefShopID = dRef.ShopID " & _
		  " JOIN DocumentType dtRef ON dRef.DocumentTypeID = dtRef.DocumentTypeID AND dRef.ShopID = dtRef.ShopID AND " & _
		  " dtRef.LangID = " & langID & _
		  " AND dtRef.ComputerID = 0 " & _
		  " LEFT OUTER JOIN InventoryView inv ON d.FromInvID = inv.InventoryID AND d.ProductLevelID = inv.ViewFromProductLevelID " & _
			" LEFT OUTER JOIN DocumentTemplate dp ON d.FromTemplateID = dp.TemplateID AND d.FromTemplateShopID = dp.TemplateShopID " & _
			" LEFT OUTER JOIN DocumentTemplate dpRef ON dRef.FromTemplateID = dpRef.TemplateID AND dRef.FromTemplateShopID = dpRef.TemplateShopID" & _
		  " Where d.DocumentTypeID IN (" & roDocType & ") " & _
		  sConditionStatus & sConditionDate & sConditionProductLevel & _
		  "Order by d.DocumentDate, p.ProductLevelName, d.DocumentNumber "

		Return dbUtil.List(sSQL, objCnn)
	End Function
	''' <summary>
	''' Sets CompareAmountFromType on the single Document row keyed by docID and docShopID. No
	''' transaction is passed, so the statement runs on the connection alone.
	''' </summary>
	Public Shared Function UpdateCompareAmountFromTypeInDocument(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal docID As Integer, ByVal docShopID As Integer, ByVal compareFromType As Integer) As Integer
		Dim sSQL As String
		Dim intResult As Integer
		sSQL = "Update Document Set CompareAmountFromType = " & compareFromType & _
		 " Where DocumentID = " & docID & " AND ShopID = " & docShopID
		dbUtil.sqlExecute(sSQL, objCnn)
		Return intResult
	End Function

#End Region
#Region "Create and update document line and copy document in document"
	''' <summary>
	''' Inserts several Document rows in one statement. groupOfNewDoc must be one or more
	''' parenthesised value tuples separated by commas, in the column order listed here, as
	''' StringForAddNewGroupOfDocument builds them. The statement runs inside the caller's
	''' transaction.
	''' </summary>
	Public Shared Function AddGroupOfNewDocument(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal groupOfNewDoc As String) As Integer

		Dim sSQL As String
		Dim intResult As Integer
		sSQL = "Insert INTO Document(DocumentID, ShopID, DocumentTypeID, VendorID, VendorGroupID, VendorShopID, " & _
		 " DocumentYear, DocumentMonth, DocumentNumber, DocumentStatus, DocumentDate, " & _
		 " ProductLevelID, ToInvID, FromInvID, " & _
		 " DocumentIDRef, DocIDRefShopID, DueDate, Remark, InvoiceRef, NewSend, InputBy, InsertDate, " & _
		 " UpdateBy, UpdateDate, DocumentBatchID, DocumentBatchShopID) VALUES " & groupOfNewDoc
		intResult = dbUtil.sqlExecute(sSQL, objCnn, objTrans)
		Return intResult
	End Function

	''' <summary>
	''' Builds one "(...)" value tuple for AddGroupOfNewDocument. The order of values follows the
	''' insert's column list, not this method's parameter order: the vendor fields come right after
	''' docTypeID, and vendorGroupShopID fills VendorShopID. createBy fills both InputBy and
	''' UpdateBy, and createDate fills both InsertDate and UpdateDate. docDate, dueDate and
	''' createDate are pasted in raw, so each must be a SQL literal or NULL. Example: joining two
	''' results with "," gives "(...),(...)", a two-row insert.
	''' </summary>
	Public Shared Function StringForAddNewGroupOfDocument(ByVal newDocID As Integer, ByVal docShopID As Integer, ByVal productLevelID As Integer, ByVal toInvID As Integer, ByVal fromInvID As Integer, ByVal docTypeID As Integer, ByVal docYear As Integer, ByVal docMonth As Integer, ByVal docNumber As Integer, ByVal docStatus As Integer, ByVal docDate As String, ByVal docRefID As Integer, ByVal docRefShopID As Integer, ByVal docBatchID As Integer, ByVal docBatchShopID As Integer, ByVal documentNote As String, invoiceRef As String, ByVal vendorID As Integer, ByVal vendorGroupID As Integer, ByVal vendorGroupShopID As Integer, ByVal dueDate As String, ByVal newSend As Integer, ByVal createDate As String, ByVal createBy As Integer) As String
		Dim sSQL As String
		sSQL = "(" & _
				newDocID & ", " & _
				docShopID & ", " & _
				docTypeID & ", " & _
				vendorID & ", " & _
				vendorGroupID & ", " & _
				vendorGroupShopID & ", " & _
				docYear & ", " & _
				docMonth & ", " & _
				docNumber & ", " & _
				docStatus & "," & _
				docDate & ", " & _
				productLevelID & ", " & _
				toInvID & ", " & _
				fromInvID & ", " & _
				docRefID & ", " & _
				docRefShopID & ", " & _
				dueDate & ", " & _
				"'" & ReplaceSuitableStringForSQL(documentNote) & "', " & _
				"'" & ReplaceSuitableStringForSQL(invoiceRef) & "', " & _
				newSend & ", " & _
				createBy & ", " & _
				createDate & ", " & _
				createBy & ", " & _
				createDate & "," & _
				docBatchID & ", " & _
				docBatchShopID & ")"
		Return sSQL
	End Function

	''' <summary>
	''' Forwards to the full overload with DocumentDate and DueDate both set to the SQL keyword
	''' NULL, and with both template IDs 0.
	''' </summary>
	Public Shared Function CreateNewDocument(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal dtDocumentField As DataTable, ByVal newDocID As Integer, ByVal docShopID As Integer, ByVal productLevelID As Integer, ByVal toInvID As Integer, ByVal fromInvID As Integer, ByVal docTypeID As Integer, ByVal docStatus As Integer, ByVal docRefID As Integer, ByVal docRefShopID As Integer, ByVal docBatchID As Integer, ByVal docBatchShopID As Integer, ByVal documentNote As String, ByVal createDate As String, ByVal createBy As Integer) As Integer

		Return CreateNewDocument(dbUtil, objCnn, objTrans, dtDocumentField, newDocID, docShopID, productLevelID, toInvID, fromInvID, docTypeID, docStatus, "NULL", docRefID, docRefShopID, docBatchID, docBatchShopID, 0, 0, "NULL", documentNote, createDate, createBy)

	End Function

	''' <summary>
	''' Inserts one Document row. The FromTemplateID and FromTemplateShopID columns are written only
	''' when dtDocumenField has a FromTemplateID column, so this insert also works against Document
	''' tables that lack those columns.
	''' </summary>
	Public Shared Function CreateNewDocument(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal dtDocumenField As DataTable, ByVal newDocID As Integer, ByVal docShopID As Integer, ByVal productLevelID As Integer, ByVal toInvID As Integer, ByVal fromInvID As Integer, ByVal docTypeID As Integer, ByVal docStatus As Integer, ByVal docDate As String, ByVal docRefID As Integer, ByVal docRefShopID As Integer, ByVal docBatchID As Integer, ByVal docBatchShopID As Integer, ByVal fromTemplateID As Integer, ByVal fromTemplateShopID As Integer, dueDate As String, ByVal documentNote As String, ByVal createDate As String, ByVal createBy As Integer) As Integer
		'Create New Document
		Dim sSQL As String
		Dim sFieldNames As String = ""
		Dim sFieldValues As String = ""
		Dim intResult As Integer
		If DocumentUtil.HasFieldInDataTable(dtDocumenField, "FromTemplateID") = True Then
			sFieldNames &= ",FromTemplateID, FromTemplateShopID"
			' -1 arrives to mean "no template" and is stored as 0.
			If fromTemplateID = -1 Then
				fromTemplateID = 0
			End If
			If fromTemplateShopID = -1 Then
				fromTemplateShopID = 0
			End If
			' sFieldNames and sFieldValues grow in step. Each starts with a comma, so it appends
			' straight after UpdateDate and its value; the two must stay the same length.
			sFieldValues &= ", " & fromTemplateID & ", " & fromTemplateShopID
		End If

		sSQL = "Insert INTO Document(DocumentID, ShopID, DocumentTypeID, DocumentStatus, DocumentDate, " & _
		 " ProductLevelID, ToInvID, FromInvID, " & _
		 " DocumentIDRef, DocIDRefShopID, DocumentBatchID, DocumentBatchShopID, DueDate, " & _
		 " Remark, InputBy, InsertDate, UpdateBy, UpdateDate" & sFieldNames & ") VALUES (" & _
		 newDocID & ", " & _
		 docShopID & ", " & _
		 docTypeID & ", " & _
		 docStatus & "," & _
		 docDate & ", " & _
		 productLevelID & ", " & _
		 toInvID & ", " & _
		 fromInvID & ", " & _
		 docRefID & ", " & _
		 docRefShopID & ", " & _
		 docBatchID & ", " & _
		 docBatchShopID & ", " & _
		 dueDate & ", " & _
		 "'" & ReplaceSuitableStringForSQL(documentNote) & "', " & _
		 createBy & ", " & _
		 createDate & "," & _
		  createBy & ", " & _
		 createDate & _
		 sFieldValues & " ) "
		intResult = dbUtil.sqlExecute(sSQL, objCnn, objTrans)
		Return intResult

	End Function

	''' <summary>
	''' Creates document newDocID from reference document docRefID, or rewrites the existing header
	''' when notCreateDocument is True. It then copies the reference document's detail lines into it
	''' through CopyDocumentDetailToOtherDocument. Every statement runs on objTrans, so the caller
	''' decides on commit or rollback.
	''' </summary>
	Public Shared Function CreateNewDocumentBaseOnWholeDocument(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection,
											  ByVal objTrans As MySqlTransaction, ByVal dtDocumentField As DataTable,
											  ByVal dtDocDetailField As DataTable,
											  ByVal newDocID As Integer, ByVal docShopID As Integer,
											  ByVal productLevelID As Integer,
											  ByVal toInvID As Integer, ByVal fromInvID As Integer,
											  ByVal docForm As Document_Data.DocumentFormType, ByVal docTypeID As Integer,
											  ByVal docStatus As Integer, ByVal documentNote As String,
											  ByVal createDate As String, ByVal createBy As Integer,
											  ByVal docRefID As Integer, ByVal docRefShopID As Integer,
											  ByVal docBatchID As Integer, ByVal docBatchShopID As Integer,
											  ByVal toDocDetailTempTable As Boolean,
											  ByVal notCreateDocument As Boolean,
											  ByVal copyOnlyMaterialData As Boolean, ByVal isIncludeZeroAmountMaterial As Boolean) As Integer

		'Create New Document
		Dim sSQL As String
		Dim intResult As Integer
		Dim dtTemp As DataTable
		' DocumentDate is written as NULL on both the insert path and the update path.
		Dim sDocDate As String = "NULL"
		Dim sDueDate As String = "NULL"
		' The due date is inherited only for dfPR and dfTI forms, only with a positive docRefID,
		' and only when the reference document's DueDate is not NULL. In every other case DueDate
		' stays NULL.
		If docRefID > 0 Then
			Select Case docForm
				Case Document_Data.DocumentFormType.dfPR, Document_Data.DocumentFormType.dfTI
					sSQL = "Select DueDate From Document Where DocumentID = " & docRefID & " AND ShopID = " & docRefShopID
					dtTemp = dbUtil.List(sSQL, objCnn, objTrans)
					If dtTemp.Rows.Count > 0 Then
						If IsDBNull(dtTemp.Rows(0).Item("DueDate")) = False Then
							sDueDate = FormatDateForMySQL(CDate(dtTemp.Rows(0).Item("DueDate")))
						End If
					End If
			End Select
		End If
		' An empty note is replaced by the reference document's Remark. This lookup runs even when
		' docRefID is not positive; when no row is found, the note stays empty.
		If documentNote = "" Then
			sSQL = "Select Remark From Document Where DocumentID = " & docRefID & " AND ShopID = " & docRefShopID
			dtTemp = dbUtil.List(sSQL, objCnn, objTrans)
			If dtTemp.Rows.Count > 0 Then
				If IsDBNull(dtTemp.Rows(0).Item("Remark")) = False Then
					documentNote = CStr(dtTemp.Rows(0).Item("Remark"))
				End If
			End If
		End If
		' On the insert path both template IDs are passed as 0.
		If notCreateDocument = False Then
			Call CreateNewDocument(dbUtil, objCnn, objTrans,
										   dtDocumentField,
										   newDocID, docShopID, productLevelID,
										   toInvID, fromInvID,
										   docTypeID,
										   docStatus, sDocDate, docRefID, docRefShopID,
										   docBatchID, docBatchShopID,
														0, 0,
														sDueDate,
										   documentNote, createDate, createBy)
		Else
			' The update path overwrites the existing row's header fields, including InputBy and
			' InsertDate. It leaves DueDate, UpdateBy and UpdateDate unchanged.
			sSQL = "Update Document Set DocumentStatus = " & docStatus & ", DocumentDate = " & sDocDate & ", " & _
							"ProductLevelID = " & productLevelID & ", " & _
							"ToInvID = " & toInvID & ", " & _
							"FromInvID = " & fromInvID & ", " & _
							"DocumentIDRef = " & docRefID & ", " & _
							"DocIDRefShopID = " & docRefShopID & ", " & _
							"DocumentBatchID = " & docBatchID & ", " & _
							"DocumentBatchShopID = " & docBatchShopID & ", " & _
							"Remark = '" & ReplaceSuitableStringForSQL(documentNote) & "', " & _
							"InputBy = " & createBy & ", " & _
							"InsertDate = " & createDate & _
							" Where DocumentID = " & newDocID & _
							" AND ShopID = " & docShopID
			dbUtil.sqlExecute(sSQL, objCnn, objTrans)
		End If
		'copy from item in request
		CopyDocumentDetailToOtherDocument(dbUtil, objCnn, objTrans, dtDocDetailField, docRefID, docRefShopID, newDocID, docShopID, toDocDetailTempTable, notCreateDocument, copyOnlyMaterialData, isIncludeZeroAmountMaterial, False)
		Return intResult
	End Function

	Public Shared Function CopyDocumentDetailToOtherDocument(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal dtDocDetailField As DataTable, ByVal copyFromDocumentID As Integer, ByVal copyFromDocumentShopID As Integer, ByVal copyToDocumentID As Integer, ByVal copyToDocumentShopID As Integer, toDocDetailTempTable As Boolean, notCreateNewDocument As Boolean, copyOnlyMaterialData As Boolean, isIncludeZeroAmountMaterial As Boolean, isForCloneDocument As Boolean) As Integer
		'copy from item in request
		Dim sDocDetailTableName As String
		Dim sProductAmount As String
		Dim sSmallUnitAmount As String
		Dim sSQL As String
		Dim sFirstFieldList As String
		Dim sSecondFieldList As String
		Dim intResult As Integer

		If toDocDetailTempTable = True Then
			sDocDetailTableName = " DocDetailTemp "
		Else
			sDocDetailTableName = " DocDetail "
		End If

		' With copyOnlyMaterialData, the copies keep product, unit and price columns but get 0 for
		' ProductAmount and UnitSmallAmount.
		If copyOnlyMaterialData = True Then
			sProductAmount = "0"
			sSmallUnitAmount = "0"
		Else
			sProductAmount = "ProductAmount"
			sSmallUnitAmount = "UnitSmallAmount"
		End If

		' When the target document already exists, its lines are first deleted from both detail
		' tables. The copy then replaces them instead of adding to them or clashing on
		' DocDetailID.
		If notCreateNewDocument = True Then
			sSQL = "Delete From DocDetailTemp Where DocumentID = " & copyToDocumentID & " AND ShopID = " & copyToDocumentShopID
			dbUtil.sqlExecute(sSQL, objCnn, objTrans)
			sSQL = "Delete From DocDetail Where DocumentID = " & copyToDocumentID & " AND ShopID = " & copyToDocumentShopID
			dbUtil.sqlExecute(sSQL, objCnn, objTrans)
		End If

		sFirstFieldList = " "
		sSecondFieldList = " "
		' sFirstFieldList names the target columns and sSecondFieldList gives the matching source
		' expressions, so both must keep the same count and order. For a clone, the reference
		' price and tax are copied as they are. Otherwise the source's ProductNetPrice and
		' ProductTax become the new line's ReferenceNetPrice and ReferenceProductTax.
		If DocumentUtil.HasFieldInDataTable(dtDocDetailField, "SupplierMaterialCode") Then
			sFirstFieldList &= ", SupplierMaterialCode, DeliveryCost, ReferenceNetPrice, ReferenceProductTax "
			If isForCloneDocument = True Then
				sSecondFieldList &= ", SupplierMaterialCode, DeliveryCost, ReferenceNetPrice, ReferenceProductTax "
			Else
				sSecondFieldList &= ", SupplierMaterialCode, DeliveryCost, ProductNetPrice, ProductTax "
			End If

		End If
		If DocumentUtil.HasFieldInDataTable(dtDocDetailField, "ExtraValue1") Then

			sFirstFieldList &= ", DeliveryCost2, ExtraValue1, ExtraValue2," &
				" ExtraValue3, ExtraValue4, ExtraValue5, ExtraText1, " &
				"ExtraText2, ExtraText3, ExtraText4, ExtraText5 "
			sSecondFieldList &= ", DeliveryCost2, ExtraValue1, ExtraValue2," &
				" ExtraValue3, ExtraValue4, ExtraValue5, ExtraText1, " &
				"ExtraText2, ExtraText3, ExtraText4, ExtraText5 "

		End If
		' DefaultInCompare is set to 1 on every copied line, whatever its value in the source.
		sSQL = "Insert INTO " & sDocDetailTableName & " (DocDetailID, DocumentID, ShopID, ProductID, ProductUnit, ProductAmount, " & _
			" ProductDiscount, ProductDiscountAmount, ProductPricePerUnit, ProductTax, ProductTaxType, " & _
			" ProductTaxIn, MarkUp, PricePerUnitBeforeMark, UnitName, UnitSmallAmount, UnitID, ProductNetPrice, DefaultInCompare, " & _
			" RequestSmallAmount, PrepareSmallAmount, TransferSmallAmount, ROSmallAmount" & sFirstFieldList & ") Select DocDetailID, " & _
			copyToDocumentID & ", " & copyToDocumentShopID & ", ProductID, ProductUnit, " & sProductAmount & ", " & _
			" ProductDiscount, ProductDiscountAmount, ProductPricePerUnit, ProductTax, ProductTaxType, " & _
			" ProductTaxIn, MarkUp, PricePerUnitBeforeMark, UnitName, " & sSmallUnitAmount & ", UnitID, ProductNetPrice, 1, " & _
			" RequestSmallAmount, PrepareSmallAmount, TransferSmallAmount, ROSmallAmount " & sSecondFieldList & _
			"From DocDetail Where DocumentID = " & copyFromDocumentID & _
			" AND ShopID = " & copyFromDocumentShopID

		' This filter tests the source row's UnitSmallAmount, so it still applies when
		' copyOnlyMaterialData writes 0. With both options set, only lines with a nonzero source
		' amount are copied, and each copy gets amount 0.
		If isIncludeZeroAmountMaterial = False Then
			'without zero amount
			sSQL &= " AND UnitSmallAmount <> 0 "
		End If
		dbUtil.sqlExecute(sSQL, objCnn, objTrans)
		Return intResult
	End Function

#End Region

End Class
