' Exposes the module's prefinish-document, document-setting, CSV import, prefinish report and
' standard PAR operations as public wrappers that pass the shared clsVariable state on to helper
' modules and SQL classes. The shorter overloads fill in default arguments and forward to the
' fullest signature, so each family has a single real entry point. Lists, messages and result IDs
' come back through ByRef parameters, and the Boolean return tells whether the call worked. Adding
' material is the only place with its own logic: it writes to the order-amount document when one
' exists, then to the prefinish document, and it stops at the first failure. Report queries turn
' Date values into MySQL date strings before querying through clsVariable's document connection.
Imports pRoMiSeProgramProperty
Imports pRoMiSeProgramProperty.pRoMiSeProgramProperty
Imports pRoMiSeUtil.pRoMiSeUtil
Imports clsGenerateSQLStatment.clsGenerateSQLStatment
Imports POSMySQL.POSMySQL
Imports POSInventoryLangModule.POSInventoryLangModule
Imports POSDBSQLFront
Imports POSDBSQLFront.DocumentData_prm
Imports POSDBSQLFront.InventorySQL_prm
Imports POSDBSQLFront.MasterSQL_prm
Imports POSDBSQLFront.MaterialSQL_prm
Imports POSTypeClass.POSTypeClass
Imports CostingClass.Costing_calculate
Imports MySql.Data.MySqlClient
Imports POSDBSQLFront.BarcodeFixLenData_prm
Imports POSDBSQLFront.CheckingData_prm
Imports POSDBSQLFront.MerchandiseSQL_prm
Imports POSDBSQLFront.StockCountData_prm
Partial Public Class POSInventoryJALLABEXModule

#Region "Prefinish Document Data Interface"

    'Get Standard Material For Prefinish Document Data (Use in Open Data)
    Public Function PrefinishDocument_StandardMaterialForPrefinishDocument(prefinishDocData As PrefinishDocument_Data, viewMaterialForEachPrefinish As Boolean, viewSummaryAllMaterial As Boolean, displayMaterialPrice As Boolean, ByRef standardMaterialAmountList As List(Of PrefinishStandardMaterial_Data), ByRef resultText As String) As Boolean
        ' The module takes displayMaterialPrice before the two view flags, which is the reverse of
        ' this signature, so keep that order if either parameter list changes.
        Return PrefinishDocumentModule.StandardMaterialUseForCreatePrefinishMaterialFromPreFinish(clsVariable, prefinishDocData, displayMaterialPrice, viewMaterialForEachPrefinish, viewSummaryAllMaterial, standardMaterialAmountList, resultText)
    End Function
    Public Function PrefinishDocument_StandardMaterialForPrefinishDocument(prefinishDocData As PrefinishDocument_Data, viewMaterialForEachPrefinish As Boolean, viewSummaryAllMaterial As Boolean, ByRef standardMaterialAmountList As List(Of PrefinishStandardMaterial_Data), ByRef resultText As String) As Boolean
        ' Callers without a price flag get False, so material prices are not displayed.
        Return PrefinishDocumentModule.StandardMaterialUseForCreatePrefinishMaterialFromPreFinish(clsVariable, prefinishDocData, False, viewMaterialForEachPrefinish, viewSummaryAllMaterial, standardMaterialAmountList, resultText)
    End Function
    Public Function PrefinishDocument_StandardMaterialForPrefinishDocument(prefinishDocData As PrefinishDocument_Data, ByRef standardMaterialAmountList As List(Of PrefinishStandardMaterial_Data), ByRef resultText As String) As Boolean
        ' Shows both the per-prefinish material and the overall summary, and goes through the
        ' no-price overload, so prices stay hidden.
        Return PrefinishDocument_StandardMaterialForPrefinishDocument(prefinishDocData, True, True, standardMaterialAmountList, resultText)
    End Function

    'Get Standard Material For Prefinish Document From Document 
    Public Function PrefinishDocument_StandardMaterialFromDocument(docData As Document_Data, viewMaterialForEachPrefinish As Boolean, viewSummaryAllMaterial As Boolean, displayMaterialPrice As Boolean, ByRef standardMaterialAmountList As List(Of PrefinishStandardMaterial_Data), ByRef resultText As String) As Boolean
        ' Works from a general document instead of a prefinish document, and moves
        ' displayMaterialPrice ahead of the view flags in the same way.
        Return PrefinishDocumentModule.StandardMaterialUseForCreatePrefinishMaterialFromDocument(clsVariable, docData, displayMaterialPrice, viewMaterialForEachPrefinish, viewSummaryAllMaterial, standardMaterialAmountList, resultText)
    End Function
    Public Function PrefinishDocument_StandardMaterialFromDocument(docData As Document_Data, viewMaterialForEachPrefinish As Boolean, viewSummaryAllMaterial As Boolean, ByRef standardMaterialAmountList As List(Of PrefinishStandardMaterial_Data), ByRef resultText As String) As Boolean
        ' The overload without a price flag passes False for displayMaterialPrice.
        Return PrefinishDocumentModule.StandardMaterialUseForCreatePrefinishMaterialFromDocument(clsVariable, docData, False, viewMaterialForEachPrefinish, viewSummaryAllMaterial, standardMaterialAmountList, resultText)
    End Function
    'Get Standard Material For Prefinish Document From Document Batch
    Public Function PrefinishDocument_StandardMaterialFromDocumentBatch(docBatchData As DocumentBatch_Data, viewMaterialForEachPrefinish As Boolean, viewSummaryAllMaterial As Boolean, displayMaterialPrice As Boolean, ByRef standardMaterialAmountList As List(Of PrefinishStandardMaterial_Data), ByRef resultText As String) As Boolean
        ' Same as the document version, but the material is worked out from a document batch.
        Return PrefinishDocumentModule.StandardMaterialUseForCreatePrefinishMaterialFromDocumentBatch(clsVariable, docBatchData, displayMaterialPrice, viewMaterialForEachPrefinish, viewSummaryAllMaterial, standardMaterialAmountList, resultText)
    End Function
    Public Function PrefinishDocument_StandardMaterialFromDocumentBatch(docBatchData As DocumentBatch_Data, viewMaterialForEachPrefinish As Boolean, viewSummaryAllMaterial As Boolean, ByRef standardMaterialAmountList As List(Of PrefinishStandardMaterial_Data), ByRef resultText As String) As Boolean
        ' The price display defaults to False here as well.
        Return PrefinishDocumentModule.StandardMaterialUseForCreatePrefinishMaterialFromDocumentBatch(clsVariable, docBatchData, False, viewMaterialForEachPrefinish, viewSummaryAllMaterial, standardMaterialAmountList, resultText)
    End Function

    'Get Standard Material For Prefinish Document From Multiple Document Batch
    Public Function PrefinishDocument_StandardMaterialFromMultipleDocumentBatch(docBatchID() As Integer, docBatchShopID() As Integer, viewMaterialForEachPrefinish As Boolean, viewSummaryAllMaterial As Boolean, displayMaterialPrice As Boolean, ByRef standardMaterialAmountList As List(Of PrefinishStandardMaterial_Data), ByRef resultText As String) As Boolean
        ' Both arrays are passed on unchanged, and the module matches batch IDs with shop IDs.
        ' There is no overload without a price flag for the multiple-batch case.
        Return PrefinishDocumentModule.StandardMaterialUseForCreatePrefinishMaterialFromMultipleDocumentBatch(clsVariable, docBatchID, docBatchShopID, displayMaterialPrice, viewMaterialForEachPrefinish, viewSummaryAllMaterial, standardMaterialAmountList, resultText)
    End Function

    'Add Material to Prefinish Document
    Public Function PrefinishDocument_AddMaterialInDocDetail(ByRef prefinishDocData As PrefinishDocument_Data, materialID As Integer, orderPrefinishAmount As Decimal, addAmount As Decimal, materialUnitLargeID As Integer, supplierMaterialCode As String, deliveryCost As Decimal, deliveryCost2 As Decimal, extraValue1 As Decimal, extraValue2 As Decimal, extraValue3 As Decimal, extraValue4 As Decimal, extraValue5 As Decimal, extraText1 As String, extraText2 As String, extraText3 As String, extraText4 As String, extraText5 As String, ByRef returnIndexInList As Integer, ByRef isAddNewData As Boolean, ByRef resultText As String) As Boolean
        ' Starts as True so that, when there is no order-amount document, the prefinish add below
        ' still runs.
        Dim isSuccess As Boolean = True
        ' The order-amount document gets orderPrefinishAmount, and the prefinish document below
        ' gets addAmount. The six zeros are passed the same way in both calls.
        If prefinishDocData.HasOrderAmountPrefinishDocument = True Then
            ' returnIndexInList, isAddNewData and resultText are shared ByRef with the second
            ' call. After both calls succeed they describe the prefinish document, not the
            ' order-amount one.
            isSuccess = DocumentModule.AddMaterialInDocDetail(clsVariable, prefinishDocData.OrderAmountForPrefinishDocument, materialID, orderPrefinishAmount, materialUnitLargeID, 0, 0, 0, 0, 0, 0, supplierMaterialCode, deliveryCost, deliveryCost2, extraValue1, extraValue2, extraValue3, extraValue4, extraValue5, extraText1, extraText2, extraText3, extraText4, extraText5, returnIndexInList, isAddNewData, resultText)
        End If
        ' On failure the prefinish document is not touched, and resultText and returnIndexInList
        ' hold what the order-amount call returned.
        If isSuccess = False Then
            Return isSuccess
        End If
        ' The result of this second call is the method's result whenever the first step succeeded
        ' or was skipped.
        Return DocumentModule.AddMaterialInDocDetail(clsVariable, prefinishDocData.PrefinishDocument, materialID, addAmount, materialUnitLargeID, 0, 0, 0, 0, 0, 0, supplierMaterialCode, deliveryCost, deliveryCost2, extraValue1, extraValue2, extraValue3, extraValue4, extraValue5, extraText1, extraText2, extraText3, extraText4, extraText5, returnIndexInList, isAddNewData, resultText)
    End Function
    Public Function PrefinishDocument_AddMaterialInDocDetail(ByRef prefinishDocData As PrefinishDocument_Data, materialID As Integer, addAmount As Decimal, materialUnitLargeID As Integer, ByRef returnIndexInList As Integer, ByRef isAddNewData As Boolean, ByRef resultText As String) As Boolean
        ' addAmount is used for both the order and the prefinish amount. For example, adding 5
        ' records 5 in the order-amount document, if there is one, and 5 in the prefinish
        ' document. deliveryCost is -1, and the other extra values and texts are zero or empty.
        Return PrefinishDocument_AddMaterialInDocDetail(prefinishDocData, materialID, addAmount, addAmount, materialUnitLargeID, "", -1, 0, 0, 0, 0, 0, 0, "", "", "", "", "", returnIndexInList, isAddNewData, resultText)
    End Function
    Public Function PrefinishDocument_AddMaterialInDocDetail(ByRef prefinishDocData As PrefinishDocument_Data, materialID As Integer, orderPrefinishAmount As Decimal, addAmount As Decimal, materialUnitLargeID As Integer, ByRef returnIndexInList As Integer, ByRef isAddNewData As Boolean, ByRef resultText As String) As Boolean
        ' Keeps the two amounts separate but uses the same defaults as the overload above,
        ' including deliveryCost -1.
        Return PrefinishDocument_AddMaterialInDocDetail(prefinishDocData, materialID, orderPrefinishAmount, addAmount, materialUnitLargeID, "", -1, 0, 0, 0, 0, 0, 0, "", "", "", "", "", returnIndexInList, isAddNewData, resultText)
    End Function

#End Region
  
#Region "Document Data Interface"
   
    'Check Template Document form setting Property
    Public Function HasTemplateForThisDocumentType(documentTypeID As Integer) As Boolean
        ' Tells whether the program properties define a document template for this document type.
        Return DocumentModule.HasDocumentTemplateForThisDocumentType(clsVariable, documentTypeID)
    End Function

    Public Function HasTemplateForAddReduceDocumentType() As Boolean
        ' The add/reduce document types have their own template check, which takes no type ID.
        Return DocumentModule.HasDocumentTemplateForAddReduceDocumentType(clsVariable)
    End Function

    'Get print document Form File name Format
    Public Function GetPrintDocumentFormFileNameFromDocumentTypeProperty(docTypeID As Integer, langID As Integer) As String
        ' The print form file name depends on both the document type and the language.
        Return DocumentModule.GetDocumentPrintFormFileName(clsVariable, docTypeID, langID)
    End Function

    'Get All Account for Print Company Address
    Public Function ListAccountDataForPrintCompanyAddressInDocument() As List(Of AccountForPrintCompanyAddress_Data)
        ' Lists the accounts whose company address can be printed on documents.
        Return DocumentModule.GetAccountDataListForPrintCompanyAddressInDocument(clsVariable)
    End Function

    Public Function PrintDocument_GetCompanyAddressDataTable(docData As Document_Data) As DataTable
        ' Builds the company address table for printing the given document.
        Return DocumentModule.GetCompanyAddressDataTableForPrintDocument(clsVariable, docData)
    End Function

    Public Function ApproveDocument_GetExportDocumentTypeWhenApprove() As Document_Data.ExportDocumentDataWhenApproveType
        ' Reads program property 28 as an integer. Only 1 and 2 choose an export target.
        Dim propLogValue As Integer = ProgramPropertyFunction.GetProgramPropertyValue(clsVariable.ProgramPropertyList, 28, 0)
        Select Case propLogValue
            Case 1
                Return Document_Data.ExportDocumentDataWhenApproveType.ForSysaria
            Case 2
                Return Document_Data.ExportDocumentDataWhenApproveType.ForZenvovex
        End Select
        ' Any other value, including 0, means no export when a document is approved.
        Return Document_Data.ExportDocumentDataWhenApproveType.None
    End Function

#End Region

#Region "TSM Document Import Module"

    Public Function Ixtebex_ImportDocumentToDB(dbTrans As MySqlTransaction, importDocData As Ixtebex_ImportCSVFile_Document_Data, importStaffID As Integer, updateDate As String, ByRef resultDocID As Integer, ByRef resultDocShopID As Integer, ByRef resultText As String) As Boolean
        ' Runs inside the caller's transaction. This wrapper neither commits nor rolls back, so
        ' the caller must do that based on the Boolean result. The new document's ID and shop ID
        ' are returned ByRef.
        Return TMS_ImportDocumentCSVModule.TMSImportDocumentDataToDB(clsVariable, dbTrans, importDocData, importStaffID, updateDate, resultDocID, resultDocShopID, resultText)
    End Function

#End Region

#Region "Prefinish Document Report"

    Public Function PrefinishDocument_GetReportByMaterial(startDate As Date, endDate As Date, invID As Integer, materialGroupID As String, materialDeptID As String, materialCode As String, isCompareWithOrderAmountPrefinish As Boolean, isDisplayDetailByDate As Boolean) As DataTable
        Dim startDateStr As String = FormatDateForMySQL(startDate)
        ' The end bound is moved one day past endDate, so the range covers all of endDate instead
        ' of stopping at its start. startDate is passed unchanged.
        Dim endDateStr As String = FormatDateForMySQL(endDate.AddDays(1))
        ' The two flags choose whether the report compares against order amounts and whether it
        ' breaks detail down by date. The group, department and code filters are passed through as
        ' strings.
        Return InventorySQL.Prefinish_ByMaterialReportData(clsVariable.DocDBUtil, clsVariable.DocConn, invID, materialGroupID, materialDeptID, materialCode, startDateStr, endDateStr, isCompareWithOrderAmountPrefinish, isDisplayDetailByDate)
    End Function

#End Region

#Region "Prefinish Standard PAR Setting"

    Public Function PrefinishDocument_GetStandardPARSettingDataTable(materialGroupID As String, materialDeptID As String) As DataTable
        ' Reads the current standard PAR setting for the given material group and department.
        Return MaterialSQL.Prefinish_StandardPAR_GetPARSetting(clsVariable.DocDBUtil, clsVariable.DocConn, materialGroupID, materialDeptID)
    End Function

    Public Function PrefinishDocument_UpdateStandardPARSetting(updatePrefinishPARList As List(Of PrefinishMaterialForUpdateStandardPAR_Data), ByRef resultText As String) As Integer
        ' Whatever the module returns is converted with CInt, so callers get an Integer. Error
        ' details come back through resultText.
        Return CInt(MaterialModule.PrefinishMaterial_UpdateStandardPARSetting(clsVariable, updatePrefinishPARList, resultText))
    End Function

    ''' <summary>
    ''' Lists the material PAR settings for a group of materials.
    ''' </summary>
    Public Function PrefinishDocument_ListMaterialStandardPARDataTable(groupOfMaterialID As String) As DataTable
        Return MaterialSQL.Prefinish_StandardPAR_ListMaterialPARSettingDataTable(clsVariable.DocDBUtil, clsVariable.DocConn, groupOfMaterialID)
    End Function

#End Region

End Class
