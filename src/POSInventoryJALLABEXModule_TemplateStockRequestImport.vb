' Exposes this module's public entry points for document templates, combined
' stock-count-and-request documents, supplier-material imports, document copying and prefinish
' documents. Most members only forward to a shared routine and pass the class's clsVariable, which
' carries the database utility, the connection and the current staff data that every call shares.
' Shorter overloads fill the fields they do not take with empty strings, zeros, Nothing or -1, and
' chain into the fullest overload of the same name. The exit methods stamp the update date and
' release the current-access staff record of a saved template or document. Option Strict Off lets
' implicit narrowing conversions and late binding compile in this file.
Option Strict Off
Imports POSInventoryLangModule.ClassLanguage
Imports POSInventoryJALLABEXModule.LanguageModule

Partial Public Class POSInventoryJALLABEXModule

#Region "template document data"

    ''' <summary>
    ''' Chains to the fuller transfer-request update overload with an empty supplier code, zero
    ''' delivery costs, zero extra values and empty extra texts, so a caller that changes only
    ''' amount, unit and ordering need not supply those fields.
    ''' </summary>
    Public Function Template_UpdateDocDetailForTransferRequest(ByRef docTempData As DocumentTemplate_Data, ByVal indexInList As Integer, ByVal materialID As Integer, ByVal addAmount As Decimal, ByVal materialUnitLargeID As Integer, ByVal updateTemplateOrdering As Integer, ByRef resultText As String) As Boolean
        Return Template_UpdateDocDetailForTransferRequest(docTempData, indexInList, materialID, addAmount, materialUnitLargeID, updateTemplateOrdering, "", Decimal.Zero, Decimal.Zero, Decimal.Zero, Decimal.Zero, Decimal.Zero, Decimal.Zero, Decimal.Zero, "", "", "", "", "", resultText)
    End Function

    ''' <summary>
    ''' The material is added through AddMaterialInTemplateDocDetail, and returnIndexInList,
    ''' isAddNewData and resultText are ByRef outputs that this shared routine fills for the caller.
    ''' </summary>
    Public Function Template_AddMaterialInTemplateDocDetailForTransferRequest(ByRef docTempData As DocumentTemplate_Data, ByVal materialID As Integer, ByVal addAmount As Decimal, ByVal materialUnitLargeID As Integer, ByVal supplierMaterialCode As String, ByVal deliveryCost As Decimal, ByVal deliveryCost2 As Decimal, ByVal extraValue1 As Decimal, ByVal extraValue2 As Decimal, ByVal extraValue3 As Decimal, ByVal extraValue4 As Decimal, ByVal extraValue5 As Decimal, ByVal extraText1 As String, ByVal extraText2 As String, ByVal extraText3 As String, ByVal extraText4 As String, ByVal extraText5 As String, ByRef returnIndexInList As Integer, ByRef isAddNewData As Boolean, ByRef resultText As String) As Boolean
        ' A transfer request carries no pricing, so the price per unit, discount amount and
        ' discount percent positions get Decimal.Zero and the VAT type gets 0. The RO overload
        ' passes its own values into these same positions of the same routine.
        Return AddMaterialInTemplateDocDetail(clsVariable, docTempData, materialID, addAmount, materialUnitLargeID, Decimal.Zero, Decimal.Zero, Decimal.Zero, Decimal.Zero, Decimal.Zero, 0, supplierMaterialCode, deliveryCost, deliveryCost2, extraValue1, extraValue2, extraValue3, extraValue4, extraValue5, extraText1, extraText2, extraText3, extraText4, extraText5, returnIndexInList, isAddNewData, resultText)
    End Function

    Public Function Template_AddMaterialInTemplateDocDetailForTransferRequest(ByRef docTempData As DocumentTemplate_Data, ByVal materialID As Integer, ByVal addAmount As Decimal, ByVal materialUnitLargeID As Integer, ByRef returnIndexInList As Integer, ByRef isAddNewData As Boolean, ByRef resultText As String) As Boolean
        ' Chains into the overload above with empty texts and zero decimals, so both
        ' transfer-request add overloads end in the same AddMaterialInTemplateDocDetail call.
        Return Template_AddMaterialInTemplateDocDetailForTransferRequest(docTempData, materialID, addAmount, materialUnitLargeID, "", Decimal.Zero, Decimal.Zero, Decimal.Zero, Decimal.Zero, Decimal.Zero, Decimal.Zero, Decimal.Zero, "", "", "", "", "", returnIndexInList, isAddNewData, resultText)
    End Function


    ''' <summary>
    ''' Adds a priced row to a template used for RO documents and keeps price, both discounts, VAT
    ''' type and ordering, unlike the transfer-request path, which zeroes them.
    ''' </summary>
    Public Function Template_AddDocDetailForRODocument(ByRef docTempData As DocumentTemplate_Data, ByVal materialID As Integer, ByVal addAmount As Decimal, ByVal materialUnitLargeID As Integer, ByVal pricePerUnit As Decimal, ByVal discountAmount As Decimal, ByVal discountPercent As Decimal, ByVal materialVATType As Integer, ByVal addTemplateOrdering As Integer, ByVal supplierMaterialCode As String, ByVal deliveryCost As Decimal, ByVal deliveryCost2 As Decimal, ByVal extraValue1 As Decimal, ByVal extraValue2 As Decimal, ByVal extraValue3 As Decimal, ByVal extraValue4 As Decimal, ByVal extraValue5 As Decimal, ByVal extraText1 As String, ByVal extraText2 As String, ByVal extraText3 As String, ByVal extraText4 As String, ByVal extraText5 As String, ByRef resultText As String) As Boolean
        ' The -1 in the index position is what separates this call from
        ' Template_UpdateDocDetailForRODocument, which passes the caller's indexInList in the same
        ' place. AddOrUpdateTemplateDocDetail therefore tells an add from an update by that
        ' argument.
        Return AddOrUpdateTemplateDocDetail(clsVariable, docTempData, -1, materialID, addAmount, materialUnitLargeID, Decimal.Zero, Decimal.Zero, pricePerUnit, discountAmount, discountPercent, materialVATType, addTemplateOrdering, supplierMaterialCode, deliveryCost, deliveryCost2, extraValue1, extraValue2, extraValue3, extraValue4, extraValue5, extraText1, extraText2, extraText3, extraText4, extraText5, resultText)
    End Function

    ''' <summary>
    ''' The two Decimal.Zero values that follow materialUnitLargeID are zero on every template path
    ''' in this file, for RO and transfer-request templates alike.
    ''' </summary>
    Public Function Template_UpdateDocDetailForRODocument(ByRef docTempData As DocumentTemplate_Data, ByVal indexInList As Integer, ByVal materialID As Integer, ByVal addAmount As Decimal, ByVal materialUnitLargeID As Integer, ByVal pricePerUnit As Decimal, ByVal discountAmount As Decimal, ByVal discountPercent As Decimal, ByVal materialVATType As Integer, ByVal updateTemplateOrdering As Integer, ByVal supplierMaterialCode As String, ByVal deliveryCost As Decimal, ByVal deliveryCost2 As Decimal, ByVal extraValue1 As Decimal, ByVal extraValue2 As Decimal, ByVal extraValue3 As Decimal, ByVal extraValue4 As Decimal, ByVal extraValue5 As Decimal, ByVal extraText1 As String, ByVal extraText2 As String, ByVal extraText3 As String, ByVal extraText4 As String, ByVal extraText5 As String, ByRef resultText As String) As Boolean
        Return AddOrUpdateTemplateDocDetail(clsVariable, docTempData, indexInList, materialID, addAmount, materialUnitLargeID, Decimal.Zero, Decimal.Zero, pricePerUnit, discountAmount, discountPercent, materialVATType, updateTemplateOrdering, supplierMaterialCode, deliveryCost, deliveryCost2, extraValue1, extraValue2, extraValue3, extraValue4, extraValue5, extraText1, extraText2, extraText3, extraText4, extraText5, resultText)
    End Function

    Public Function Template_AddDocDetailForRODocument(ByRef docTempData As DocumentTemplate_Data, ByVal materialID As Integer, ByVal addAmount As Decimal, ByVal materialUnitLargeID As Integer, ByVal pricePerUnit As Decimal, ByVal discountAmount As Decimal, ByVal discountPercent As Decimal, ByVal materialVATType As Integer, ByVal addTemplateOrdering As Integer, ByRef resultText As String) As Boolean
        ' Chains to the full add overload with an empty supplier code, zero costs and extra
        ' values, and empty extra texts.
        Return Template_AddDocDetailForRODocument(docTempData, materialID, addAmount, materialUnitLargeID, pricePerUnit, discountAmount, discountPercent, materialVATType, addTemplateOrdering, "", Decimal.Zero, Decimal.Zero, Decimal.Zero, Decimal.Zero, Decimal.Zero, Decimal.Zero, Decimal.Zero, "", "", "", "", "", resultText)
    End Function

    Public Function Template_UpdateDocDetailForRODocument(ByRef docTempData As DocumentTemplate_Data, ByVal indexInList As Integer, ByVal materialID As Integer, ByVal addAmount As Decimal, ByVal materialUnitLargeID As Integer, ByVal pricePerUnit As Decimal, ByVal discountAmount As Decimal, ByVal discountPercent As Decimal, ByVal materialVATType As Integer, ByVal updateTemplateOrdering As Integer, ByRef resultText As String) As Boolean
        ' Chains to the full update overload with the same empty and zero defaults as the add
        ' overload above.
        Return Template_UpdateDocDetailForRODocument(docTempData, indexInList, materialID, addAmount, materialUnitLargeID, pricePerUnit, discountAmount, discountPercent, materialVATType, updateTemplateOrdering, "", Decimal.Zero, Decimal.Zero, Decimal.Zero, Decimal.Zero, Decimal.Zero, Decimal.Zero, Decimal.Zero, "", "", "", "", "", resultText)
    End Function

    Public Function Template_AddMaterialInTemplateDocDetailForRODocument(ByRef docTempData As DocumentTemplate_Data, ByVal materialID As Integer, ByVal addAmount As Decimal, ByVal materialUnitLargeID As Integer, ByVal pricePerUnit As Decimal, ByVal discountAmount As Decimal, ByVal discountPercent As Decimal, ByVal materialVATType As Integer, ByVal supplierMaterialCode As String, ByVal deliveryCost As Decimal, ByVal deliveryCost2 As Decimal, ByVal extraValue1 As Decimal, ByVal extraValue2 As Decimal, ByVal extraValue3 As Decimal, ByVal extraValue4 As Decimal, ByVal extraValue5 As Decimal, ByVal extraText1 As String, ByVal extraText2 As String, ByVal extraText3 As String, ByVal extraText4 As String, ByVal extraText5 As String, ByRef returnIndexInList As Integer, ByRef isAddNewData As Boolean, ByRef resultText As String) As Boolean
        ' Unlike the transfer-request variant, this passes pricePerUnit, discountAmount,
        ' discountPercent and materialVATType through, so the added row carries pricing.
        Return AddMaterialInTemplateDocDetail(clsVariable, docTempData, materialID, addAmount, materialUnitLargeID, Decimal.Zero, Decimal.Zero, pricePerUnit, discountAmount, discountPercent, materialVATType, supplierMaterialCode, deliveryCost, deliveryCost2, extraValue1, extraValue2, extraValue3, extraValue4, extraValue5, extraText1, extraText2, extraText3, extraText4, extraText5, returnIndexInList, isAddNewData, resultText)
    End Function

    Public Function Template_AddMaterialInTemplateDocDetailForRODocument(ByRef docTempData As DocumentTemplate_Data, ByVal materialID As Integer, ByVal addAmount As Decimal, ByVal materialUnitLargeID As Integer, ByVal pricePerUnit As Decimal, ByVal discountAmount As Decimal, ByVal discountPercent As Decimal, ByVal materialVATType As Integer, ByRef returnIndexInList As Integer, ByRef isAddNewData As Boolean, ByRef resultText As String) As Boolean
        ' Chains into the full RO add overload. returnIndexInList and isAddNewData are handed
        ' straight through, so the caller receives what AddMaterialInTemplateDocDetail writes.
        Return Template_AddMaterialInTemplateDocDetailForRODocument(docTempData, materialID, addAmount, materialUnitLargeID, pricePerUnit, discountAmount, discountPercent, materialVATType, "", Decimal.Zero, Decimal.Zero, Decimal.Zero, Decimal.Zero, Decimal.Zero, Decimal.Zero, Decimal.Zero, "", "", "", "", "", returnIndexInList, isAddNewData, resultText)
    End Function



    Public Function Template_SearchTemplate(ByVal searchDocumentType As Integer, ByVal templateStatus As Integer) As List(Of SearchTemplateResult_Data)
        ' Searches with no date window. Nothing for a Date parameter arrives as Date's default
        ' value, and -1 is passed as the inventory argument. Only the document type and the
        ' template status come from the caller.
        Return Template_SearchTemplate(searchDocumentType, Nothing, Nothing, -1, templateStatus)
    End Function

    Public Function Template_SearchTemplate(ByVal searchDocumentType As Integer, ByVal templateFromDate As Date, ByVal templateToDate As Date, ByVal searchForInventoryID As Integer, ByVal templateStatus As Integer) As List(Of SearchTemplateResult_Data)
        ' All search overloads end here. SearchTemplate builds the list, and this method returns
        ' it without changing it.
        Return SearchTemplate(clsVariable, searchDocumentType, templateFromDate, templateToDate, searchForInventoryID, templateStatus)
    End Function

    Public Function Template_SearchTemplateForNewDocument(ByVal searchDocumentType As Integer, ByVal documentDate As Date, ByVal inventoryID As Integer, ByVal templateStatus As Integer) As List(Of SearchTemplateResult_Data)
        ' documentDate is given as both the from date and the to date, so templates are matched
        ' against that one day for inventoryID. This differs from the general search, which takes
        ' a range.
        Return SearchTemplate(clsVariable, searchDocumentType, documentDate, documentDate, inventoryID, templateStatus)
    End Function

    Public Function Template_NewTemplateDocument(ByVal documentTypeID As Integer, ByRef docTempData As DocumentTemplate_Data, ByRef resultText As String) As Boolean
        ' docTempData is ByRef, so the new template object produced by CreateNewTemplate replaces
        ' whatever the caller held.
        Return CreateNewTemplate(clsVariable, documentTypeID, docTempData, resultText)
    End Function

    Public Function Template_SaveTemplateAsNewTemplate(ByVal documentTypeID As Integer, ByVal baseOnTemplateID As Integer, ByVal baseOnTemplateShopID As Integer, ByVal newTemplateCode As String, ByVal newTemplateName As String, ByVal newTemplateNote As String, ByRef docTempData As DocumentTemplate_Data, ByRef resultText As String) As Boolean
        ' Templates here, like documents, are keyed by an ID plus a shop ID. The pair
        ' baseOnTemplateID and baseOnTemplateShopID names the source template that the new code,
        ' name and note are applied to.
        Return CreateNewTemplateBaseOnExistTemplate(clsVariable, documentTypeID, baseOnTemplateID, baseOnTemplateShopID, newTemplateCode, newTemplateName, newTemplateNote, docTempData, resultText)
    End Function

    Public Function Template_SaveTemplateDataIntoDB(ByRef docTempData As DocumentTemplate_Data, ByVal templateCode As String, ByVal templateName As String, ByVal templateNote As String, ByRef resultText As String) As Boolean
        ' Saves without a vendor by passing 0 as vendorID, then chains to the overload that also
        ' takes a vendor.
        Return Template_SaveTemplateDataIntoDB(docTempData, templateCode, templateName, templateNote, 0, resultText)
    End Function

    Public Function Template_SaveTemplateDataIntoDB(ByRef docTempData As DocumentTemplate_Data, ByVal templateCode As String, ByVal templateName As String, ByVal templateNote As String, ByVal vendorID As Integer, ByRef resultText As String) As Boolean
        ' Fills the remaining defaults: tax type 0, and Nothing for both template dates, which
        ' arrive as Date's default value.
        Return Template_SaveTemplateDataIntoDB(docTempData, templateCode, templateName, templateNote, vendorID, 0, Nothing, Nothing, resultText)
    End Function

    Public Function Template_SaveTemplateDataIntoDB(ByRef docTempData As DocumentTemplate_Data, ByVal templateCode As String, ByVal templateName As String, ByVal templateNote As String, ByVal vendorID As Integer, ByVal defaultTaxType As Integer, ByVal templateFromDate As Date, ByVal templateToDate As Date, ByRef resultText As String) As Boolean
        ' All save overloads end in SaveTemplateDataIntoDB with clsVariable. The code, name, note,
        ' vendor, tax type and date range are applied to docTempData there.
        Return SaveTemplateDataIntoDB(clsVariable, docTempData, templateCode, templateName, templateNote, vendorID, defaultTaxType, templateFromDate, templateToDate, resultText)
    End Function

    Public Function Template_SaveTemplateLockEditPropertyIntoDB(ByRef docTempData As DocumentTemplate_Data, ByVal lockEditAmount As Integer, ByVal lockEditPrice As Integer, ByVal lockEditVATType As Integer, ByVal lockAddNewNewDocDetail As Integer, ByRef resultText As String) As Boolean
        ' The four lock flags are Integers and are passed unchanged. Their meaning is decided by
        ' UpdateTemplateLockProperty.
        Return UpdateTemplateLockProperty(clsVariable, docTempData, lockEditAmount, lockEditPrice, lockEditVATType, lockAddNewNewDocDetail, resultText)
    End Function

    Public Function Template_ChangeCancelTemplateBackToEditStatus(ByRef docTempData As DocumentTemplate_Data, ByVal changeStaffID As Integer, ByRef resultText As String) As Boolean
        ' The staff ID recorded for the change is the one the caller supplies, not the current
        ' staff.
        Return ChangeCancelTemplateToEditStatus(clsVariable, docTempData, changeStaffID, resultText)
    End Function

    Public Function Template_CancelTemplate(ByRef docTempData As DocumentTemplate_Data, ByRef resultText As String) As Boolean
        ' Cancels on behalf of the current staff by reading the ID from
        ' clsVariable.DocCurrentStaffData.
        Return Template_CancelTemplate(docTempData, clsVariable.DocCurrentStaffData.iStaffID, resultText)
    End Function

    Public Function Template_CancelTemplate(ByRef docTempData As DocumentTemplate_Data, ByVal cancelStaffID As Integer, ByRef resultText As String) As Boolean
        ' Both cancel overloads end in CancelTemplate, which receives docTempData ByRef and can
        ' update the caller's template object.
        Return CancelTemplate(clsVariable, docTempData, cancelStaffID, resultText)
    End Function

    Public Function Template_UpdateTemplateShopLink(ByVal templateID As Integer, ByVal templateShopID As Integer, ByVal groupOfInventoryID As String, ByRef resultText As String) As Boolean
        ' groupOfInventoryID is a String and is passed as is, so any list format inside it is the
        ' format UpdateTemplateShopLink expects.
        Return UpdateTemplateShopLink(clsVariable, templateID, templateShopID, groupOfInventoryID, resultText)
    End Function

    ''' <summary>
    ''' Ends an editing session on a template and returns without touching the database when the
    ''' template was never saved.
    ''' </summary>
    Public Function Template_ExitTemplate(ByRef docTempData As DocumentTemplate_Data) As Boolean
        ' Both IDs must be positive. A new template whose ID or shop ID is still 0 skips the stamp
        ' and the release. And evaluates both sides here, since it does not short-circuit.
        If docTempData.TemplateID > 0 And docTempData.TemplateShopID > 0 Then
            ' Records the update date under the current staff before the access record is
            ' released, so the stamp is written while this session still holds the template.
            docTempData.SetUpdateDateForThisTemplate(clsVariable.DocDBUtil, clsVariable.DocConn, clsVariable.DocCurrentStaffData.iStaffID)
            ReleaseTemplateCurrentAccessStaff(clsVariable, docTempData.TemplateID, docTempData.TemplateShopID)
        End If

        ' Returns True in every case, so callers cannot learn from the result whether the stamp or
        ' the release worked.
        Return True
    End Function

#End Region

#Region "StockCount and Request Document"

    Public Function StockCountAndRequest_LoadDocument(ByVal stockRequestID As Integer, ByVal stockCountDocID As Integer, ByVal stockCountDocShopID As Integer, ByVal oldStockCountDocID As Integer, ByVal oldStockCountDocShopID As Integer, ByVal oldRequestDocID As Integer, ByVal oldRequestDocShopID As Integer, ByRef stockRequestDocData As StockCountAndRequestDocument_Data, ByRef resultText As String) As Boolean
        ' Takes the stock-count document as an ID and shop ID pair, plus separate "old" pairs for
        ' a stock-count and a request document, and passes them all unchanged to
        ' LoadStockCountAndRequestDocument, which fills stockRequestDocData.
        Return LoadStockCountAndRequestDocument(clsVariable, stockRequestID, stockCountDocID, stockCountDocShopID, oldStockCountDocID, oldStockCountDocShopID, oldRequestDocID, oldRequestDocShopID, stockRequestDocData, resultText)
    End Function

    Public Function StockCountAndRequest_SearchDocument(ByVal stockRequestID As Integer, ByVal documentStatus As Integer, ByVal startDate As Date, ByVal endDate As Date, ByVal searchInvID As String, ByVal searchToInvID As String, ByVal isSearchByDeliveryDate As Boolean, ByVal includeNoDeliveryDate As Boolean) As List(Of SearchDocumentResult_Data)
        ' Inventory filters arrive as Strings, and the two Boolean flags select how the date range
        ' applies. All arguments reach SearchStockCountAndRequestDocument unchanged.
        Return SearchStockCountAndRequestDocument(clsVariable, stockRequestID, documentStatus, startDate, endDate, searchInvID, searchToInvID, isSearchByDeliveryDate, includeNoDeliveryDate)
    End Function

    Public Function StockCountAndRequest_NewDocument(ByVal stockRequestID As Integer, ByVal invID As Integer, ByRef stockCountRequestDocData As StockCountAndRequestDocument_Data, ByRef resultText As String) As Boolean
        ' Creates the combined document for invID under stockRequestID and returns it through the
        ' ByRef stockCountRequestDocData.
        Return CreateNewStockCountAndRequestDocument(clsVariable, stockRequestID, invID, stockCountRequestDocData, resultText)
    End Function

    Public Function StockCountAndRequest_SaveDataIntoDB(ByRef stockCountRequestDocData As StockCountAndRequestDocument_Data, ByVal inventoryID As Integer, ByVal toInventoryID As Integer, ByVal documentDate As Date, ByVal stockCountNote As String, ByVal requestDeliveryDate As Date, ByVal requestNote As String, ByRef resultText As String) As Boolean
        ' One save call covers both halves. stockCountNote belongs to the count, while
        ' requestDeliveryDate and requestNote belong to the request, and toInventoryID is the
        ' inventory the request is addressed to.
        Return SaveStockCountAndRequestDataIntoDB(clsVariable, stockCountRequestDocData, inventoryID, toInventoryID, documentDate, stockCountNote, requestDeliveryDate, requestNote, resultText)
    End Function

    Public Function StockCountAndRequest_UpdateDocDetailForRequest(ByRef stockCountRequestDocData As StockCountAndRequestDocument_Data, ByVal indexInList As Integer, ByVal materialID As Integer, ByVal addAmount As Decimal, ByVal materialUnitLargeID As Integer, ByRef resultText As String) As Boolean
        ' Edits only the request half (RequestDocumentData). Every price, cost and extra field is
        ' zero or empty, and the stock-count half is not touched.
        Return AddOrUpdateDocDetail(clsVariable, stockCountRequestDocData.RequestDocumentData, indexInList, materialID, addAmount, materialUnitLargeID, Decimal.Zero, Decimal.Zero, Decimal.Zero, Decimal.Zero, Decimal.Zero, 0, "", Decimal.Zero, Decimal.Zero, Decimal.Zero, Decimal.Zero, Decimal.Zero, Decimal.Zero, Decimal.Zero, "", "", "", "", "", resultText)
    End Function

    Public Function StockCountAndRequest_UpdateDocDetailForStockCount(ByRef stockCountRequestDocData As StockCountAndRequestDocument_Data, ByVal indexInList As Integer, ByVal materialID As Integer, ByVal addAmount As Decimal, ByVal materialUnitLargeID As Integer, ByRef resultText As String) As Boolean
        ' Same call as the request variant, but aimed at StockCountDocumentData, so counted
        ' amounts and requested amounts live in separate detail lists.
        Return AddOrUpdateDocDetail(clsVariable, stockCountRequestDocData.StockCountDocumentData, indexInList, materialID, addAmount, materialUnitLargeID, Decimal.Zero, Decimal.Zero, Decimal.Zero, Decimal.Zero, Decimal.Zero, 0, "", Decimal.Zero, Decimal.Zero, Decimal.Zero, Decimal.Zero, Decimal.Zero, Decimal.Zero, Decimal.Zero, "", "", "", "", "", resultText)
    End Function

    Public Function StockCountAndRequest_CancelDocument(ByVal cancelStaffID As Integer, ByRef stockCountRequestDocData As StockCountAndRequestDocument_Data, ByRef resultText As String) As Boolean
        ' cancelStaffID comes from the caller. The template cancel overload, by contrast, can fall
        ' back to the current staff.
        Return CancelStockCountAndRequest(clsVariable, cancelStaffID, stockCountRequestDocData, resultText)
    End Function

    Public Function StockCountAndRequest_ApproveDocument(ByVal approveStaffID As Integer, ByVal documentBatchDate As Date, ByRef stockCountRequestDocData As StockCountAndRequestDocument_Data, ByRef resultText As String) As Boolean
        ' documentBatchDate is passed alongside the approving staff. ApproveStockCountAndRequest
        ' receives the whole combined document ByRef.
        Return ApproveStockCountAndRequest(clsVariable, approveStaffID, documentBatchDate, stockCountRequestDocData, resultText)
    End Function

    ''' <summary>
    ''' Releases each half of the combined document on its own, because either half may have been
    ''' saved while the other was not.
    ''' </summary>
    Public Function StockCountAndRequest_ExitDocument(ByRef stockCountRequestDocData As StockCountAndRequestDocument_Data) As Boolean
        ' The stock-count half is stamped and released only when it has a positive ID and shop ID.
        If stockCountRequestDocData.StockCountDocumentData.DocumentID > 0 And stockCountRequestDocData.StockCountDocumentData.DocumentShopID > 0 Then
            ' The update date is stamped before the release, matching the order used by
            ' Template_ExitTemplate.
            stockCountRequestDocData.StockCountDocumentData.SetUpdateDateForThisDocument(clsVariable.DocDBUtil, clsVariable.DocConn, clsVariable.DocCurrentStaffData.iStaffID)
            ReleaseCurrentAccessStaff(clsVariable, stockCountRequestDocData.StockCountDocumentData.DocumentID, stockCountRequestDocData.StockCountDocumentData.DocumentShopID)
        End If
        ' The request half is checked separately. If only one half has been saved, for example a
        ' count with ID 0 and a request with ID 15, only the request is stamped and released.
        If stockCountRequestDocData.RequestDocumentData.DocumentID > 0 And stockCountRequestDocData.RequestDocumentData.DocumentShopID > 0 Then
            stockCountRequestDocData.RequestDocumentData.SetUpdateDateForThisDocument(clsVariable.DocDBUtil, clsVariable.DocConn, clsVariable.DocCurrentStaffData.iStaffID)
            ReleaseCurrentAccessStaff(clsVariable, stockCountRequestDocData.RequestDocumentData.DocumentID, stockCountRequestDocData.RequestDocumentData.DocumentShopID)
        End If
        ' Always True, whichever halves were processed.
        Return True
    End Function

    Public Function StockCountAndRequest_ImportMaterialTextFileToStockCountDocument(ByRef importTextFileList As List(Of ImportDocDetailFromTextFile_Data), ByRef stockRequestDocData As StockCountAndRequestDocument_Data, ByRef notFoundMaterialIndex() As Integer, ByRef resultText As String) As Boolean
        ' The True argument makes the shared importer write the file's amounts into the
        ' stock-count half. Indexes of rows whose material was not found come back in
        ' notFoundMaterialIndex.
        Return ImportStockOrRequestAmountToFromTextFile(clsVariable, True, importTextFileList, stockRequestDocData, notFoundMaterialIndex, resultText)
    End Function

    Public Function StockCountAndRequest_ImportMaterialTextFileToRequestDocument(ByRef importTextFileList As List(Of ImportDocDetailFromTextFile_Data), ByRef stockRequestDocData As StockCountAndRequestDocument_Data, ByRef notFoundMaterialIndex() As Integer, ByRef resultText As String) As Boolean
        ' The same importer with False, which targets the request half of the same combined
        ' document.
        Return ImportStockOrRequestAmountToFromTextFile(clsVariable, False, importTextFileList, stockRequestDocData, notFoundMaterialIndex, resultText)
    End Function

#End Region

#Region "import supplier material"

    ''' <summary>
    ''' First step of the supplier-material import: rows already split into string arrays are parsed
    ''' into supplierMaterialList. The next method writes that list.
    ''' </summary>
    Public Function ImportSupplierMaterial_LoadSupplierMaterialListFromArray(ByVal arraySupplierMaterialString As List(Of String()), ByRef supplierMaterialList As List(Of ImportMappingSupplierMaterial_Data), ByRef resultText As String) As Boolean
        Return LoadSupplierMaterialCodeDataFromTextFile(clsVariable, arraySupplierMaterialString, supplierMaterialList, resultText)
    End Function

    Public Function ImportSupplierMaterial_ImportSupplierMaterialListToDatabase(ByRef supplierMaterialList As List(Of ImportMappingSupplierMaterial_Data), ByRef resultText As String) As Boolean
        ' Second step, which inserts the list built by the loader above. The list is ByRef, so
        ' InsertSupplierMaterialCodeListIntoDB can change it while inserting.
        Return InsertSupplierMaterialCodeListIntoDB(clsVariable, supplierMaterialList, resultText)
    End Function

    Public Function ImportSupplierMaterial_LoadSupplierMaterialToTemplateListFromArray(ByVal forTemplateID As Integer, ByVal forTemplateShopID As Integer, ByVal defaultMaterialTaxType As Integer, ByVal arraySupplierMaterialToTemplateString As List(Of String()), ByRef supplierMaterialToTemplateList As List(Of ImportSupplierMaterialToTemplate_Data), ByRef resultText As String) As Boolean
        ' Parses rows for one template, given by forTemplateID and forTemplateShopID.
        ' defaultMaterialTaxType is handed to the loader for the tax type it uses on the rows.
        Return LoadSupplierMaterialToTemplateDataFromTextFile(clsVariable, forTemplateID, forTemplateShopID, defaultMaterialTaxType, arraySupplierMaterialToTemplateString, supplierMaterialToTemplateList, resultText)
    End Function

    Public Function ImportSupplierMaterial_ImportSupplierMaterialToTemplateListToDatabase(ByVal templateID As Integer, ByVal templateShopID As Integer, ByVal importStaffID As Integer, ByRef supplierMaterialToTemplateList As List(Of ImportSupplierMaterialToTemplate_Data), ByRef resultText As String) As Boolean
        ' Writes the parsed template list for the given template and records importStaffID as the
        ' importing staff.
        Return InsertSupplierMaterialToTemplateListIntoDB(clsVariable, templateID, templateShopID, importStaffID, supplierMaterialToTemplateList, resultText)
    End Function

#End Region

#Region "copy or clone document"

    Public Function CopyDocDetailFromOtherDocument(ByVal cloneFromDocumentID As Integer, ByVal cloneFromDocumentShopID As Integer, ByVal copyOnlyMaterialData As Boolean, ByRef docData As Document_Data, ByRef resultText As String) As Boolean
        ' Copies detail rows from the source document into docData. The two 0 arguments after the
        ' source shop ID are fixed here, and copyOnlyMaterialData is passed through unchanged.
        Return DocumentModule.CopyDocDetailFromOtherDocument(clsVariable, cloneFromDocumentID, cloneFromDocumentShopID, 0, 0, copyOnlyMaterialData, docData, resultText)
    End Function

    Public Function CloneDocument(ByVal cloneFromDocumentID As Integer, ByVal cloneFromDocumentShopID As Integer, ByVal cloneToDocumentTypeID As Integer, ByVal cloneToDocumentDate As Date, ByVal copyOnlyMaterialData As Boolean, ByRef docData As Document_Data, ByRef resultText As String) As Boolean
        ' Unlike the copy above, this produces a document of cloneToDocumentTypeID dated
        ' cloneToDocumentDate and returns it through docData.
        Return CloneDocumentFromOtherDocument(clsVariable, cloneFromDocumentID, cloneFromDocumentShopID, cloneToDocumentTypeID, cloneToDocumentDate, copyOnlyMaterialData, docData, resultText)
    End Function

#End Region

#Region "Prefinish document"

    Public Function PrefinishDocument_NewDocument(ByVal invID As Integer, ByVal docDate As Date, ByVal oldDocID As Integer, ByVal oldDocShopID As Integer, ByRef prefinishDocData As PrefinishDocument_Data, ByRef resultText As String) As Boolean
        ' The -1, -1 in the template positions is what separates this call from
        ' PrefinishDocument_NewDocumentFromTemplate, which passes real template IDs to the same
        ' routine.
        Return CreateNewPrefinishDocument(clsVariable, invID, docDate, -1, -1, prefinishDocData, resultText)
    End Function

    Public Function PrefinishDocument_NewDocumentFromTemplate(ByVal invID As Integer, ByVal docDate As Date, ByVal oldDocID As Integer, ByVal oldDocShopID As Integer, ByVal templateID As Integer, ByVal templateShopID As Integer, ByRef prefinishDocData As PrefinishDocument_Data, ByRef resultText As String) As Boolean
        ' Builds the new prefinish document from the template keyed by templateID and
        ' templateShopID.
        Return CreateNewPrefinishDocument(clsVariable, invID, docDate, templateID, templateShopID, prefinishDocData, resultText)
    End Function

    Public Function PrefinishDocument_LoadPrefinishDocument(ByVal docID As Integer, ByVal docShopID As Integer, ByVal oldDocID As Integer, ByVal oldDocShopID As Integer, ByRef prefinishDocData As PrefinishDocument_Data, ByRef resultText As String) As Boolean
        ' Loads by ID and shop ID together with an old document pair, and fills the ByRef
        ' prefinishDocData.
        Return LoadPrefinishDocument(clsVariable, docID, docShopID, oldDocID, oldDocShopID, prefinishDocData, resultText)
    End Function

    Public Function PrefinishDocument_SearchDocument(ByVal documentStatus As String, ByVal startDate As Date, ByVal endDate As Date, ByVal searchInvID As String) As List(Of SearchDocumentResult_Data)
        ' The fixed 12 is the document type handed to the shared add/reduce/prefinish search.
        ' documentStatus arrives as a String and CInt converts it, so "2" becomes 2 while
        ' non-numeric text raises InvalidCastException.
        Return SearchAddReduceOrPrefinishDocument(12, CInt(documentStatus), startDate, endDate, searchInvID)
    End Function

    Public Function PrefinishDocument_AddDocDetail(ByRef prefinishDocData As PrefinishDocument_Data, ByVal materialID As Integer, ByVal addAmount As Decimal, ByVal materialUnitLargeID As Integer, ByRef resultText As String) As Boolean
        ' A single-amount add: addAmount fills both the order amount and the prefinish amount, and
        ' -1 marks the add. For addAmount 5, both the order-amount row and the prefinish row
        ' receive 5.
        Return PrefinishDocument_UpdateDocDetail(prefinishDocData, -1, materialID, addAmount, addAmount, materialUnitLargeID, resultText)
    End Function

    Public Function PrefinishDocument_AddDocDetail(ByRef prefinishDocData As PrefinishDocument_Data, ByVal materialID As Integer, ByVal orderPrefinishAmount As Decimal, ByVal addAmount As Decimal, ByVal materialUnitLargeID As Integer, ByRef resultText As String) As Boolean
        ' Routes through the seven-argument update overload, so the CheckIsMaterialPrefinish guard
        ' runs on this add path.
        Return PrefinishDocument_UpdateDocDetail(prefinishDocData, -1, materialID, orderPrefinishAmount, addAmount, materialUnitLargeID, resultText)
    End Function

    Public Function PrefinishDocument_AddDocDetail(ByRef prefinishDocData As PrefinishDocument_Data, ByVal materialID As Integer, ByVal orderPrefinishAmount As Decimal, ByVal addAmount As Decimal, ByVal materialUnitLargeID As Integer, ByVal supplierMaterialCode As String, ByVal deliveryCost As Decimal, ByVal deliveryCost2 As Decimal, ByVal extraValue1 As Decimal, ByVal extraValue2 As Decimal, ByVal extraValue3 As Decimal, ByVal extraValue4 As Decimal, ByVal extraValue5 As Decimal, ByVal extraText1 As String, ByVal extraText2 As String, ByVal extraText3 As String, ByVal extraText4 As String, ByVal extraText5 As String, ByRef resultText As String) As Boolean
        ' Routes straight to the full overload, which contains no CheckIsMaterialPrefinish call,
        ' so this path does not run that guard.
        Return PrefinishDocument_UpdateDocDetail(prefinishDocData, -1, materialID, orderPrefinishAmount, addAmount, materialUnitLargeID, supplierMaterialCode, deliveryCost, deliveryCost2, extraValue1, extraValue2, extraValue3, extraValue4, extraValue5, extraText1, extraText2, extraText3, extraText4, extraText5, resultText)
    End Function

    Public Function PrefinishDocument_UpdateDocDetail(ByRef prefinishDocData As PrefinishDocument_Data, ByVal indexInList As Integer, ByVal materialID As Integer, ByVal addAmount As Decimal, ByVal materialUnitLargeID As Integer, ByRef resultText As String) As Boolean
        ' A material that fails CheckIsMaterialPrefinish is rejected before any row changes, and
        ' the message that check writes stays in resultText.
        If Not CheckIsMaterialPrefinish(clsVariable, materialID, resultText) Then Return False

        ' Calls the full overload directly, so the guard runs once. The single addAmount is used
        ' as both the order amount and the prefinish amount.
        Return PrefinishDocument_UpdateDocDetail(prefinishDocData, indexInList, materialID, addAmount, addAmount, materialUnitLargeID, "", Decimal.Zero, Decimal.Zero, Decimal.Zero, Decimal.Zero, Decimal.Zero, Decimal.Zero, Decimal.Zero, "", "", "", "", "", resultText)
    End Function

    Public Function PrefinishDocument_UpdateDocDetail(ByRef prefinishDocData As PrefinishDocument_Data, ByVal indexInList As Integer, ByVal materialID As Integer, ByVal orderPrefinishAmount As Decimal, ByVal addAmount As Decimal, ByVal materialUnitLargeID As Integer, ByRef resultText As String) As Boolean
        ' The same guard, for callers that give separate order and prefinish amounts.
        If Not CheckIsMaterialPrefinish(clsVariable, materialID, resultText) Then Return False

        Return PrefinishDocument_UpdateDocDetail(prefinishDocData, indexInList, materialID, orderPrefinishAmount, addAmount, materialUnitLargeID, "", Decimal.Zero, Decimal.Zero, Decimal.Zero, Decimal.Zero, Decimal.Zero, Decimal.Zero, Decimal.Zero, "", "", "", "", "", resultText)
    End Function

    ''' <summary>
    ''' Keeps the optional order-amount document and the prefinish document in step by writing the
    ''' same row to each.
    ''' </summary>
    Public Function PrefinishDocument_UpdateDocDetail(ByRef prefinishDocData As PrefinishDocument_Data, ByVal indexInList As Integer, ByVal materialID As Integer, ByVal orderPrefinishAmount As Decimal, ByVal addAmount As Decimal, ByVal materialUnitLargeID As Integer, ByVal supplierMaterialCode As String, ByVal deliveryCost As Decimal, ByVal deliveryCost2 As Decimal, ByVal extraValue1 As Decimal, ByVal extraValue2 As Decimal, ByVal extraValue3 As Decimal, ByVal extraValue4 As Decimal, ByVal extraValue5 As Decimal, ByVal extraText1 As String, ByVal extraText2 As String, ByVal extraText3 As String, ByVal extraText4 As String, ByVal extraText5 As String, ByRef resultText As String) As Boolean
        If prefinishDocData.HasOrderAmountPrefinishDocument Then
            ' The order-amount row is written first, and a failure returns before the prefinish
            ' document is touched. Both calls use the same indexInList, so position n in one
            ' detail list is treated as position n in the other, and a -1 from the add overloads
            ' reaches both.
            If Not AddOrUpdateDocDetail(clsVariable, prefinishDocData.OrderAmountForPrefinishDocument, indexInList, materialID, orderPrefinishAmount, materialUnitLargeID, Decimal.Zero, Decimal.Zero, Decimal.Zero, Decimal.Zero, Decimal.Zero, 0, supplierMaterialCode, deliveryCost, deliveryCost2, extraValue1, extraValue2, extraValue3, extraValue4, extraValue5, extraText1, extraText2, extraText3, extraText4, extraText5, resultText) Then Return False
        End If

        ' The prefinish document gets addAmount while the order document gets
        ' orderPrefinishAmount. With an order amount of 10 and an add amount of 8, the order row
        ' holds 10 and the prefinish row holds 8.
        Return AddOrUpdateDocDetail(clsVariable, prefinishDocData.PrefinishDocument, indexInList, materialID, addAmount, materialUnitLargeID, Decimal.Zero, Decimal.Zero, Decimal.Zero, Decimal.Zero, Decimal.Zero, 0, supplierMaterialCode, deliveryCost, deliveryCost2, extraValue1, extraValue2, extraValue3, extraValue4, extraValue5, extraText1, extraText2, extraText3, extraText4, extraText5, resultText)
    End Function

    ''' <summary>
    ''' Deletes the same detail IDs from both sub-documents, so the IDs must be meaningful to each
    ''' list.
    ''' </summary>
    Public Function PrefinishDocument_DeleteDocDetail(ByVal delDocDetailID() As Integer, ByRef prefinishDocData As PrefinishDocument_Data, ByRef resultText As String) As Boolean
        If prefinishDocData.HasOrderAmountPrefinishDocument Then
            ' The order-amount document goes first. If that delete fails, the prefinish document
            ' keeps its rows.
            If Not DocumentModule.DeleteDocDetail(clsVariable, delDocDetailID, prefinishDocData.OrderAmountForPrefinishDocument, resultText) Then Return False
        End If

        Return DocumentModule.DeleteDocDetail(clsVariable, delDocDetailID, prefinishDocData.PrefinishDocument, resultText)
    End Function

    Public Function PrefinishDocument_SaveDocumentDataIntoDB(ByRef prefinishDocData As PrefinishDocument_Data, ByVal inventoryID As Integer, ByVal documentDate As Date, ByVal documentNote As String, ByVal invoiceReference As String, ByRef resultText As String) As Boolean
        ' A non-transfer save: transferToInventoryID 0 and Nothing for the delivery date, which
        ' arrives as Date's default value.
        Return PrefinishDocument_SaveDocumentDataIntoDB(prefinishDocData, inventoryID, 0, documentDate, Nothing, documentNote, invoiceReference, resultText)
    End Function

    ''' <summary>
    ''' Saves up to three documents in order: prefinish, reduce-material, then order-amount. Each
    ''' failure returns False at once, and this method does not undo documents already saved.
    ''' </summary>
    Public Function PrefinishDocument_SaveDocumentDataIntoDB(ByRef prefinishDocData As PrefinishDocument_Data, ByVal inventoryID As Integer, ByVal transferToInventoryID As Integer, ByVal documentDate As Date, ByVal transferDeliveryDate As Date, ByVal documentNote As String, ByVal invoiceReference As String, ByRef resultText As String) As Boolean
        ' Only the prefinish document receives the transfer target and delivery date. The other
        ' two are saved with 0 and Nothing in those positions.
        If Not SaveDocumentDataIntoDB(clsVariable, prefinishDocData.PrefinishDocument, inventoryID, transferToInventoryID, documentDate, 0, 0, transferDeliveryDate, 0, 0, 0, documentNote, invoiceReference, False, resultText) Then Return False

        ' The reduce-material document is saved only when it already has a positive DocumentID.
        If prefinishDocData.ReduceMaterialForPrefinishDocument.DocumentID > 0 Then
            If Not SaveDocumentDataIntoDB(clsVariable, prefinishDocData.ReduceMaterialForPrefinishDocument, inventoryID, 0, documentDate, 0, 0, Nothing, 0, 0, 0, documentNote, invoiceReference, False, resultText) Then Return False
        End If

        If prefinishDocData.HasOrderAmountPrefinishDocument Then
            ' The order-amount document is saved only when the prefinish data carries one, with
            ' the same inventory, date, note and invoice reference.
            If Not SaveDocumentDataIntoDB(clsVariable, prefinishDocData.OrderAmountForPrefinishDocument, inventoryID, 0, documentDate, 0, 0, Nothing, 0, 0, 0, documentNote, invoiceReference, False, resultText) Then Return False
        End If

        ' Cleared on success so that text left by any of the saves does not reach the caller.
        resultText = ""
        Return True
    End Function

    Public Function PrefinishDocument_CheckMaterialInStockEnoughForReduceMaterialForCreatePrefinishDocument(prefinishDocData As PrefinishDocument_Data, ByRef notEnoughStockDetail As List(Of MaterialTransferAndCurrentAmount_Data)) As Boolean
        ' Returns the result of CheckMaterialInStockEnoughForReduceMaterialForPrefinishDocument,
        ' which fills notEnoughStockDetail with the shortages it finds.
        Return CheckMaterialInStockEnoughForReduceMaterialForPrefinishDocument(clsVariable, prefinishDocData, notEnoughStockDetail)
    End Function

    Public Function PrefinishDocument_ApproveDocumentData(ByRef prefinishDocData As PrefinishDocument_Data, ByVal documentDate As Date, ByVal approveStaffID As Integer, ByRef resultText As String) As Boolean
        ' Approval uses documentDate and approveStaffID. prefinishDocData is ByRef, so the
        ' approved state can be written back to the caller.
        Return ApprovePrefinishDocumentData(clsVariable, prefinishDocData, documentDate, approveStaffID, resultText)
    End Function

    Public Function PrefinishDocument_CancelDocument(ByRef prefinishDocData As PrefinishDocument_Data, ByVal cancelStaffID As Integer, ByRef resultText As String) As Boolean
        ' Cancels the whole prefinish data through CancelPrefinishDocument, with cancelStaffID
        ' supplied by the caller.
        Return CancelPrefinishDocument(clsVariable, prefinishDocData, cancelStaffID, resultText)
    End Function

#End Region

End Class
