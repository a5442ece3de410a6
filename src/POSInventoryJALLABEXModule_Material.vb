' Exposes public instance methods for inventory materials and document batches, and most of them
' hand off to shared helpers together with this instance's clsVariable. The shared
' GetNewDocumentID is the exception: it works only with the connection it is given. The areas
' covered are material unit conversion, material lookup and search, listing materials of a group
' in a chosen order, updating MaterialWithDocDetail_Data records in memory and saving them,
' transfer-group document types, and batch handling (load, add or remove documents, search, save,
' cancel, approve). Many pairs of overloads differ only in one fixed argument, or in a shorter
' form that fills default values and calls the full form. The two batch loaders check staff access
' before loading, and Batch_ExitBatch is the call that later releases the staff's hold on that
' batch.
Option Strict Off
Imports MySql.Data.MySqlClient
Imports POSMySQL.POSControl
Imports pRoMiSeProgramProperty.clsProgramProperty
Imports POSInventoryLangModule.InventoryLanguageModule

Partial Public Class POSInventoryJALLABEXModule


#Region "Material Public function"

#Region "Convert amount from small to large amount"
    ''' <summary>
    ''' convert amount from small to large amount.
    ''' </summary>
    Public Function Material_ConvertSmallAmountToLargeAmount(smallAmount As Decimal, unitSmallID As Integer, displayUnitLargeID As Integer) As Decimal

        ' Passes clsVariable as the shared context, so the conversion works against whatever
        ' connection and settings this module instance holds; the three arguments are forwarded
        ' unchanged.
        Return ConvertAmountFromSmallToLargeAmount(clsVariable, smallAmount, unitSmallID, displayUnitLargeID)
    End Function
#End Region

#Region "Read Material Code And Insert Into Material List Function"
    ''' <summary>
    ''' This function for call from m-machine only
    ''' </summary>
    Public Function Material_GetPrefinishMaterialByCode(ByVal materialCode As String, ByVal docTempData As DocumentTemplate_Data, ByRef materialList As List(Of ListMaterialDetail_Data), ByRef resultText As String) As Boolean
        ' Fixes the group type to Material and the BOM type to Prefinish, and takes the listing
        ' rules and allowed material groups from the template. materialList is ByRef so the helper
        ' can fill it, and resultText carries the helper's message when the Boolean result is
        ' False.
        Return ReadMaterialCodeAndInsertIntoMaterialList(clsVariable, materialCode, docTempData.ListMaterialBy, POSMaterial_Data.MaterialGroupType.Material, docTempData.GroupOfMaterialUseInThisDocument, docTempData.MaterialGroupType, POSMaterial_Data.MaterialBomType.Prefinish, materialList, resultText)
    End Function

    ''' <summary>
    ''' Identical to Material_GetPrefinishMaterialByCode except that -1 goes in the BOM type slot
    ''' instead of MaterialBomType.Prefinish, so any change to one of the two calls should be
    ''' mirrored in the other.
    ''' </summary>
    Public Function Material_GetMaterialByCode(ByVal materialCode As String, ByVal docTempData As DocumentTemplate_Data, ByRef materialList As List(Of ListMaterialDetail_Data), ByRef resultText As String) As Boolean
        Return ReadMaterialCodeAndInsertIntoMaterialList(clsVariable, materialCode, docTempData.ListMaterialBy, POSMaterial_Data.MaterialGroupType.Material, docTempData.GroupOfMaterialUseInThisDocument, docTempData.MaterialGroupType, -1, materialList, resultText)
    End Function
#End Region

#Region "Search Material By Code Or Name Function"
    ''' <summary>
    ''' In every search overload the third argument picks the search column: True searches by code
    ''' and False by name. The Document_Data overloads pass docData.DocumentInventoryID as the
    ''' inventory, and the prefinish forms pass MaterialBomType.Prefinish as the BOM type.
    ''' </summary>
    Public Function Material_SearchPrefinishMaterialByCode(ByVal searchCode As String, _
                                                            ByVal docData As Document_Data, ByRef materialList As List(Of ListMaterialDetail_Data), ByRef resultText As String) As Boolean
        Return SearchMaterialByCodeOrName(clsVariable, searchCode, True, docData.ListMaterialBy, docData.DocumentInventoryID, docData.GroupOfMaterialUseInThisDocument, docData.MaterialGroupType, POSMaterial_Data.MaterialBomType.Prefinish, materialList, resultText)
    End Function
    ''' <summary>
    ''' Same call as the prefinish code search on a Document_Data, with False so searchCode is
    ''' matched against material names.
    ''' </summary>
    Public Function Material_SearchPrefinishMaterialByName(ByVal searchCode As String, _
                                                            ByVal docData As Document_Data, ByRef materialList As List(Of ListMaterialDetail_Data), ByRef resultText As String) As Boolean
        Return SearchMaterialByCodeOrName(clsVariable, searchCode, False, docData.ListMaterialBy, docData.DocumentInventoryID, docData.GroupOfMaterialUseInThisDocument, docData.MaterialGroupType, POSMaterial_Data.MaterialBomType.Prefinish, materialList, resultText)
    End Function
    ''' <summary>
    ''' Code search on a Document_Data without the prefinish restriction: -1 takes the place of
    ''' MaterialBomType.Prefinish in the BOM type slot.
    ''' </summary>
    Public Function Material_SearchMaterialByCode(ByVal searchCode As String, _
                                                    ByVal docData As Document_Data, ByRef materialList As List(Of ListMaterialDetail_Data), ByRef resultText As String) As Boolean
        Return SearchMaterialByCodeOrName(clsVariable, searchCode, True, docData.ListMaterialBy, docData.DocumentInventoryID, docData.GroupOfMaterialUseInThisDocument, docData.MaterialGroupType, -1, materialList, resultText)
    End Function
    ''' <summary>
    ''' Name search (False) on a Document_Data, with -1 in the BOM type slot like
    ''' Material_SearchMaterialByCode.
    ''' </summary>
    Public Function Material_SearchMaterialByName(ByVal searchCode As String, _
                                                    ByVal docData As Document_Data, ByRef materialList As List(Of ListMaterialDetail_Data), ByRef resultText As String) As Boolean
        Return SearchMaterialByCodeOrName(clsVariable, searchCode, False, docData.ListMaterialBy, docData.DocumentInventoryID, docData.GroupOfMaterialUseInThisDocument, docData.MaterialGroupType, -1, materialList, resultText)
    End Function

    ''' <summary>
    ''' The DocumentTemplate_Data overloads mirror the Document_Data ones, but pass the literal 1 in
    ''' the inventory slot where those pass docData.DocumentInventoryID. So every template search
    ''' runs against inventory 1 whatever the template holds.
    ''' </summary>
    Public Function Material_SearchPrefinishMaterialByCode(ByVal searchCode As String, _
                                                             ByVal docTempData As DocumentTemplate_Data, ByRef materialList As List(Of ListMaterialDetail_Data), ByRef resultText As String) As Boolean
        Return SearchMaterialByCodeOrName(clsVariable, searchCode, True, docTempData.ListMaterialBy, 1, docTempData.GroupOfMaterialUseInThisDocument, docTempData.MaterialGroupType, POSMaterial_Data.MaterialBomType.Prefinish, materialList, resultText)
    End Function
    ''' <summary>
    ''' Template name search (False) restricted to prefinish BOM type, using inventory 1.
    ''' </summary>
    Public Function Material_SearchPrefinishMaterialByName(ByVal searchCode As String, _
                                                             ByVal docTempData As DocumentTemplate_Data, ByRef materialList As List(Of ListMaterialDetail_Data), ByRef resultText As String) As Boolean
        Return SearchMaterialByCodeOrName(clsVariable, searchCode, False, docTempData.ListMaterialBy, 1, docTempData.GroupOfMaterialUseInThisDocument, docTempData.MaterialGroupType, POSMaterial_Data.MaterialBomType.Prefinish, materialList, resultText)
    End Function
    ''' <summary>
    ''' Template code search (True) with -1 as BOM type and inventory 1.
    ''' </summary>
    Public Function Material_SearchMaterialByCode(ByVal searchCode As String, _
                                                     ByVal docTempData As DocumentTemplate_Data, ByRef materialList As List(Of ListMaterialDetail_Data), ByRef resultText As String) As Boolean
        Return SearchMaterialByCodeOrName(clsVariable, searchCode, True, docTempData.ListMaterialBy, 1, docTempData.GroupOfMaterialUseInThisDocument, docTempData.MaterialGroupType, -1, materialList, resultText)
    End Function
    ''' <summary>
    ''' Template name search (False) with -1 as BOM type and inventory 1.
    ''' </summary>
    Public Function Material_SearchMaterialByName(ByVal searchCode As String, _
                                                     ByVal docTempData As DocumentTemplate_Data, ByRef materialList As List(Of ListMaterialDetail_Data), ByRef resultText As String) As Boolean
        Return SearchMaterialByCodeOrName(clsVariable, searchCode, False, docTempData.ListMaterialBy, 1, docTempData.GroupOfMaterialUseInThisDocument, docTempData.MaterialGroupType, -1, materialList, resultText)
    End Function
#End Region

#Region "List Material Full Detail Of Group Function"


    ''' <summary>
    ''' list material data of a selected group of material. (order by group code)
    ''' </summary>
    Public Function Material_ListMaterialFullDetailOrderByGroupCode(ByVal groupOfMaterialID As String, ByRef materialFullDetailList As List(Of MaterialFullDetail_Data), ByRef resultText As String) As Boolean
        ' The six ListMaterialFullDetail wrappers differ only in the MaterialOrderBy value they
        ' pass. groupOfMaterialID is a String and is forwarded without parsing, and the list comes
        ' back through the ByRef materialFullDetailList.
        Return ListMaterialFullDetail(clsVariable, groupOfMaterialID, POSMaterial_Data.MaterialOrderBy.GroupCode, materialFullDetailList, resultText)
    End Function
    ''' <summary>
    ''' list material data of a selected group of material. (order by group name)
    ''' </summary>
    Public Function Material_ListMaterialFullDetailOrderByGroupName(ByVal groupOfMaterialID As String, ByRef materialFullDetailList As List(Of MaterialFullDetail_Data), ByRef resultText As String) As Boolean
        ' Orders the group's materials by group name.
        Return ListMaterialFullDetail(clsVariable, groupOfMaterialID, POSMaterial_Data.MaterialOrderBy.GroupName, materialFullDetailList, resultText)
    End Function
    ''' <summary>
    ''' list material data of a selected group of material. (order by group id)
    ''' </summary>
    Public Function Material_ListMaterialFullDetailOrderByGroupID(ByVal groupOfMaterialID As String, ByRef materialFullDetailList As List(Of MaterialFullDetail_Data), ByRef resultText As String) As Boolean
        ' Orders the group's materials by group ID.
        Return ListMaterialFullDetail(clsVariable, groupOfMaterialID, POSMaterial_Data.MaterialOrderBy.GroupID, materialFullDetailList, resultText)
    End Function
    ''' <summary>
    ''' list material data of a selected group of material. (order by material code)
    ''' </summary>
    Public Function Material_ListMaterialFullDetailOrderByMaterialCode(ByVal groupOfMaterialID As String, ByRef materialFullDetailList As List(Of MaterialFullDetail_Data), ByRef resultText As String) As Boolean
        ' Orders the group's materials by material code.
        Return ListMaterialFullDetail(clsVariable, groupOfMaterialID, POSMaterial_Data.MaterialOrderBy.MaterialCode, materialFullDetailList, resultText)
    End Function
    ''' <summary>
    ''' list material data of a selected group of material. (order by material name)
    ''' </summary>
    Public Function Material_ListMaterialFullDetailOrderByMaterialName(ByVal groupOfMaterialID As String, ByRef materialFullDetailList As List(Of MaterialFullDetail_Data), ByRef resultText As String) As Boolean
        ' Orders the group's materials by material name.
        Return ListMaterialFullDetail(clsVariable, groupOfMaterialID, POSMaterial_Data.MaterialOrderBy.MaterialName, materialFullDetailList, resultText)
    End Function
    ''' <summary>
    ''' list material data of a selected group of material. (order by material id)
    ''' </summary>
    Public Function Material_ListMaterialFullDetailOrderByMaterialID(ByVal groupOfMaterialID As String, ByRef materialFullDetailList As List(Of MaterialFullDetail_Data), ByRef resultText As String) As Boolean
        ' Orders the group's materials by material ID.
        Return ListMaterialFullDetail(clsVariable, groupOfMaterialID, POSMaterial_Data.MaterialOrderBy.MaterialID, materialFullDetailList, resultText)
    End Function

#End Region
#End Region

#Region "MaterialWithDocDetail data"

#Region "List selected group of material data include document detail"
    ''' <summary>
    ''' Forwards the whole docData so the helper can pair each material of the group with that
    ''' document's detail rows; the combined records come back in materialWithDocDetailList.
    ''' </summary>
    Public Function MaterialWithDocDetail_ListSelectMaterialDetail(ByVal groupOfMaterialID As String, ByVal docData As Document_Data, ByRef materialWithDocDetailList As List(Of MaterialWithDocDetail_Data), ByRef resultText As String) As Boolean
        Return ListGroupOfMaterialDataWithDocDetail(clsVariable, groupOfMaterialID, docData, materialWithDocDetailList, resultText)
    End Function
#End Region

#Region "Update ConvertMaterialWithDocDetail data"

#Region "Update Material with document detail data for JALLABEX create po function"
    ''' <summary>
    ''' Full form: every price, discount, VAT, delivery, extra and reference value goes straight to
    ''' the shared updater on MaterialWithDocDetail_Data. mData is ByRef, so whatever the updater
    ''' assigns to it is visible in the caller's variable.
    ''' </summary>
    Public Sub MaterialWithDocDetail_UpdateMaterialWithDocDetailForJALLABEX(ByRef mData As MaterialWithDocDetail_Data, _
                                                                                ByVal amount As Decimal, ByVal pricePerUnit As Decimal, ByVal totalPriceBeforeDiscount As Decimal, ByVal materialDiscount As Decimal, ByVal discountPercent As Decimal, ByVal discountAmount As Decimal, ByVal materialVAT As Decimal, ByVal materialVATType As Integer, ByVal materialNetPrice As Decimal, _
                                                                                ByVal supplierMaterialCode As String, _
                                                                                ByVal deliveryCost As Decimal, ByVal deliveryCost2 As Decimal, ByVal extraValue1 As Decimal, ByVal extraValue2 As Decimal, ByVal extraValue3 As Decimal, ByVal extraValue4 As Decimal, ByVal extraValue5 As Decimal, ByVal extraText1 As String, ByVal extraText2 As String, ByVal extraText3 As String, ByVal extraText4 As String, ByVal extraText5 As String, ByVal referenceNetPrice As Decimal, ByVal referenceProductTax As Decimal)

        MaterialWithDocDetail_Data.UpdateJALLABEXMaterialDocDetailData(mData, amount, pricePerUnit, totalPriceBeforeDiscount, materialDiscount, discountPercent, discountAmount, materialVAT, materialVATType, materialNetPrice, supplierMaterialCode, deliveryCost, deliveryCost2, extraValue1, extraValue2, extraValue3, extraValue4, extraValue5, extraText1, extraText2, extraText3, extraText4, extraText5, referenceNetPrice, referenceProductTax)
    End Sub
    ''' <summary>
    ''' Short form for callers that have only price fields. It fills supplierMaterialCode and the
    ''' five extra texts with "", and the two delivery costs, five extra values and both reference
    ''' values with 0. Changing these defaults changes the result for every caller of the short
    ''' form.
    ''' </summary>
    Public Sub MaterialWithDocDetail_UpdateMaterialWithDocDetailForJALLABEX(ByRef mData As MaterialWithDocDetail_Data, _
                                                                                ByVal amount As Decimal, ByVal pricePerUnit As Decimal, ByVal totalPriceBeforeDiscount As Decimal, ByVal materialDiscount As Decimal, ByVal discountPercent As Decimal, ByVal discountAmount As Decimal, ByVal materialVAT As Decimal, ByVal materialVATType As Integer, ByVal materialNetPrice As Decimal)
        MaterialWithDocDetail_UpdateMaterialWithDocDetailForJALLABEX(mData, _
                                                                amount, pricePerUnit, totalPriceBeforeDiscount, materialDiscount, discountPercent, discountAmount, _
                                                                 materialVAT, materialVATType, materialNetPrice, "", _
                                                                 0, 0, 0, 0, 0, 0, 0, "", "", "", "", "", 0, 0)

    End Sub
#End Region
#Region "Update Material with document detail data for Transfer request function"

    ''' <summary>
    ''' Transfer request records take only an amount plus supplier code, delivery, extra and
    ''' reference fields, so no price, discount or VAT value is passed here.
    ''' </summary>
    Public Sub MaterialWithDocDetail_UpdateMaterialWithDocDetailForTransferRequest(ByRef mData As MaterialWithDocDetail_Data, _
                                                               ByVal amount As Decimal, _
                                                               ByVal supplierMaterialCode As String, _
                                                               ByVal deliveryCost As Decimal, ByVal deliveryCost2 As Decimal, ByVal extraValue1 As Decimal, ByVal extraValue2 As Decimal, ByVal extraValue3 As Decimal, ByVal extraValue4 As Decimal, ByVal extraValue5 As Decimal, ByVal extraText1 As String, ByVal extraText2 As String, ByVal extraText3 As String, ByVal extraText4 As String, ByVal extraText5 As String, ByVal referenceNetPrice As Decimal, ByVal referenceProductTax As Decimal)
        MaterialWithDocDetail_Data.UpdateTransferRequestMaterialDocDetailData(mData, amount, supplierMaterialCode, deliveryCost, deliveryCost2, extraValue1, extraValue2, extraValue3, extraValue4, extraValue5, extraText1, extraText2, extraText3, extraText4, extraText5, referenceNetPrice, referenceProductTax)
    End Sub
    ''' <summary>
    ''' Amount-only form: all other fields get "" or 0, in the same order as the full form's
    ''' parameters.
    ''' </summary>
    Public Sub MaterialWithDocDetail_UpdateMaterialWithDocDetailForTransferRequest(ByRef mData As MaterialWithDocDetail_Data, ByVal amount As Decimal)
        MaterialWithDocDetail_UpdateMaterialWithDocDetailForTransferRequest(mData, amount, "", 0, 0, 0, 0, 0, 0, 0, "", "", "", "", "", 0, 0)
    End Sub
#End Region

#Region "Update Material with document detail data for Transfer request create po function"

    ''' <summary>
    ''' Calls the same UpdateTransferRequestMaterialDocDetailData as the transfer request wrapper,
    ''' so the RO create-PO update and the transfer request update currently have the same effect on
    ''' mData.
    ''' </summary>
    Public Sub MaterialWithDocDetail_UpdateMaterialWithDocDetailForROCreatePO(ByRef mData As MaterialWithDocDetail_Data, _
                                                               ByVal amount As Decimal, _
                                                               ByVal supplierMaterialCode As String, _
                                                               ByVal deliveryCost As Decimal, ByVal deliveryCost2 As Decimal, ByVal extraValue1 As Decimal, ByVal extraValue2 As Decimal, ByVal extraValue3 As Decimal, ByVal extraValue4 As Decimal, ByVal extraValue5 As Decimal, ByVal extraText1 As String, ByVal extraText2 As String, ByVal extraText3 As String, ByVal extraText4 As String, ByVal extraText5 As String, ByVal referenceNetPrice As Decimal, ByVal referenceProductTax As Decimal)
        MaterialWithDocDetail_Data.UpdateTransferRequestMaterialDocDetailData(mData, amount, supplierMaterialCode, deliveryCost, deliveryCost2, extraValue1, extraValue2, extraValue3, extraValue4, extraValue5, extraText1, extraText2, extraText3, extraText4, extraText5, referenceNetPrice, referenceProductTax)
    End Sub
    ''' <summary>
    ''' Amount-only form of the RO create-PO update, with the same "" and 0 defaults as the transfer
    ''' request short form.
    ''' </summary>
    Public Sub MaterialWithDocDetail_UpdateMaterialWithDocDetailForROCreatePO(ByRef mData As MaterialWithDocDetail_Data, ByVal amount As Decimal)
        MaterialWithDocDetail_UpdateMaterialWithDocDetailForROCreatePO(mData, amount, "", 0, 0, 0, 0, 0, 0, 0, "", "", "", "", "", 0, 0)
    End Sub
#End Region

#Region "Update Material with document detail data for Transfer with cost material function"
    ''' <summary>
    ''' Unlike the JALLABEX update, this one also takes pricePerUnitBeforeMark and markUpPercent,
    ''' and passes them ahead of pricePerUnit to the cost-material updater.
    ''' </summary>
    Public Sub MaterialWithDocDetail_UpdateMaterialWithDocDetailForTransferWithCostMaterial(ByRef mData As MaterialWithDocDetail_Data, _
                                                               ByVal amount As Decimal, ByVal pricePerUnitBeforeMark As Decimal, ByVal markUpPercent As Decimal, ByVal pricePerUnit As Decimal, ByVal totalPriceBeforeDiscount As Decimal, ByVal materialDiscount As Decimal, ByVal discountPercent As Decimal, ByVal discountAmount As Decimal, ByVal materialVAT As Decimal, ByVal materialVATType As Integer, ByVal materialNetPrice As Decimal, _
                                                               ByVal supplierMaterialCode As String, _
                                                               ByVal deliveryCost As Decimal, ByVal deliveryCost2 As Decimal, ByVal extraValue1 As Decimal, ByVal extraValue2 As Decimal, ByVal extraValue3 As Decimal, ByVal extraValue4 As Decimal, ByVal extraValue5 As Decimal, ByVal extraText1 As String, ByVal extraText2 As String, ByVal extraText3 As String, ByVal extraText4 As String, ByVal extraText5 As String, ByVal referenceNetPrice As Decimal, ByVal referenceProductTax As Decimal)
        MaterialWithDocDetail_Data.UpdateTransferWithCostMaterialDocDetailData(mData, amount, pricePerUnitBeforeMark, markUpPercent, pricePerUnit, totalPriceBeforeDiscount, materialDiscount, discountPercent, discountAmount, materialVAT, materialVATType, materialNetPrice, supplierMaterialCode, deliveryCost, deliveryCost2, extraValue1, extraValue2, extraValue3, extraValue4, extraValue5, extraText1, extraText2, extraText3, extraText4, extraText5, referenceNetPrice, referenceProductTax)
    End Sub
    ''' <summary>
    ''' Price-only form: it keeps the markup fields supplied by the caller and fills supplier code,
    ''' delivery, extra and reference fields with "" or 0.
    ''' </summary>
    Public Sub MaterialWithDocDetail_UpdateMaterialWithDocDetailForTransferWithCostMaterial(ByRef mData As MaterialWithDocDetail_Data, _
                                                               ByVal amount As Decimal, ByVal pricePerUnitBeforeMark As Decimal, ByVal markUpPercent As Decimal, ByVal pricePerUnit As Decimal, ByVal totalPriceBeforeDiscount As Decimal, ByVal materialDiscount As Decimal, ByVal discountPercent As Decimal, ByVal discountAmount As Decimal, ByVal materialVAT As Decimal, ByVal materialVATType As Integer, ByVal materialNetPrice As Decimal)
        MaterialWithDocDetail_UpdateMaterialWithDocDetailForTransferWithCostMaterial(mData, amount, pricePerUnitBeforeMark, markUpPercent, pricePerUnit, totalPriceBeforeDiscount, materialDiscount, discountPercent, discountAmount, materialVAT, materialVATType, materialNetPrice, "", 0, 0, 0, 0, 0, 0, 0, "", "", "", "", "", 0, 0)
    End Sub
#End Region

#End Region

#End Region

#Region "Save MaterialWithDocDetail data to database"
    ''' <summary>
    ''' updateMaterialOnlyIndex is forwarded as given to the helper, which uses it together with
    ''' materialDataList. isRefreshData is ByRef so the helper can report back through it, and
    ''' docData is ByRef so the helper can change the caller's document.
    ''' </summary>
    Public Function MaterialWithDocDetail_UpdateMaterialWithDocDetailToDatabase(ByVal materialDataList As List(Of MaterialWithDocDetail_Data), ByVal updateMaterialOnlyIndex() As Integer, ByRef docData As Document_Data, ByRef isRefreshData As Boolean, ByRef resultText As String) As Boolean
        Return UpdateMaterialDataWithDocDetailListInDocDetail(clsVariable, materialDataList, updateMaterialOnlyIndex, docData, isRefreshData, resultText)
    End Function
    Public Function MaterialWithDocDetail_PrefinishWithOrderAmountDocument_UpdateMaterialWithDocDetailToDatabase(ByVal materialDataList As List(Of MaterialWithDocDetail_Data), ByVal updateMaterialOnlyIndex() As Integer, ByVal materialDataForOrderAmountList As List(Of MaterialWithDocDetail_Data), ByVal updateMaterialOnlyIndexForOrderAmount() As Integer, ByRef prefinishDocData As PrefinishDocument_Data, ByRef isRefreshData As Boolean, ByRef resultText As String) As Boolean
        ' When the prefinish document has no order-amount document, materialDataForOrderAmountList
        ' and updateMaterialOnlyIndexForOrderAmount are ignored, and only
        ' prefinishDocData.PrefinishDocument is saved through the common path.
        If prefinishDocData.HasOrderAmountPrefinishDocument = False Then
            Return UpdateMaterialDataWithDocDetailListInDocDetail(clsVariable, materialDataList, updateMaterialOnlyIndex, prefinishDocData.PrefinishDocument, isRefreshData, resultText)
        Else
            ' With an order-amount document, both material lists and both index arrays go to the
            ' prefinish-specific helper together with the whole prefinishDocData.
            Return UpdateMaterialDataWithDocDetailListInDocDetailForPrefinishDocument(clsVariable, materialDataList, updateMaterialOnlyIndex, materialDataForOrderAmountList, updateMaterialOnlyIndexForOrderAmount, prefinishDocData, isRefreshData, resultText)
        End If

    End Function
    Public Function MaterialWithDocDetail_UpdateMaterialWithDocDetailToDatabase(ByVal materialDataList As List(Of MaterialWithDocDetail_Data), ByRef docData As Document_Data, ByRef isRefreshData As Boolean, ByRef resultText As String) As Boolean
        ' Declaring an array with upper bound -1 creates a zero-length array, so the helper gets
        ' an empty index set rather than Nothing.
        Dim updateMaterialOnlyIndex(-1) As Integer
        Return MaterialWithDocDetail_UpdateMaterialWithDocDetailToDatabase(materialDataList, updateMaterialOnlyIndex, docData, isRefreshData, resultText)

    End Function
    Public Function MaterialWithDocDetail_UpdateMaterialWithDocDetailToDatabase(ByVal mData As MaterialWithDocDetail_Data, ByRef docData As Document_Data, ByRef isRefreshData As Boolean, ByRef resultText As String) As Boolean
        ' Wraps the single record in a new list so it goes through the list overload and then the
        ' empty-index overload.
        Dim materialList As New List(Of MaterialWithDocDetail_Data)
        materialList.Add(mData)
        Return MaterialWithDocDetail_UpdateMaterialWithDocDetailToDatabase(materialList, docData, isRefreshData, resultText)
    End Function
#End Region

#Region "Get new document id function"
    ''' <summary>
    ''' Shared, so it uses only the dbUtil and conn passed in and never clsVariable. It reads
    ''' HeadOrBranch from the property table and then asks POSDocumentIDSQL for a new ID for
    ''' docShopID inside its own transaction. It returns True with an empty resultText, or False
    ''' with newDocumentID 0 and the exception text.
    ''' </summary>
    Public Shared Function GetNewDocumentID(ByVal dbUtil As CDBUtil, ByVal conn As MySqlConnection, ByVal docShopID As Integer, ByRef newDocumentID As Integer, ByRef resultText As String) As Boolean
        Dim dr As DataTable = InventorySQL.GetProperty(dbUtil, conn)
        Dim isHeadOrBranch As Integer
        ' An empty property table gives HeadOrBranch.Unknown instead of failing. When a row
        ' exists, CInt runs outside the Try, so a value that cannot convert throws to the caller
        ' instead of returning False.
        If dr.Rows.Count = 0 Then
            isHeadOrBranch = GlobalEnumVariable.HeadOrBranch.Unknown
        Else
            isHeadOrBranch = CInt(dr.Rows(0)("HeadOrBranch"))
        End If

        ' BeginTransaction needs conn to be already open. Serializable is the strictest isolation
        ' level, and it covers the ID queries that run on trans1.
        Dim trans1 As MySqlTransaction = conn.BeginTransaction(IsolationLevel.Serializable)
        Try
            newDocumentID = POSDBSQLFront.POSDocumentIDSQL.GetNewDocumentID(dbUtil, conn, trans1, isHeadOrBranch, docShopID)

            ' The new ID is only kept once the commit succeeds. A failure in GetNewDocumentID or
            ' in Commit lands in the Catch, which rolls back and resets newDocumentID to 0.
            trans1.Commit()

        Catch ex As Exception
            resultText = ex.ToString
            trans1.Rollback()
            newDocumentID = 0
            Return False
        End Try
        ' Cleared only on the success path, so a stale message from an earlier call is not left in
        ' resultText.
        resultText = ""

        Return True
    End Function

#End Region

#Region "Document Type From Transfer Group Function"
    ''' <summary>
    ''' Fills four separate ByRef lists (request, prepare, transfer and RO transfer document types)
    ''' in one helper call; the Boolean and resultText report the outcome.
    ''' </summary>
    Public Function TransferGroup_ListAllTransferGroupDocument(ByRef requestDocumentTypeList As List(Of DocumentTypeFromTransferGroup_Data), ByRef prepareDocumentTypeList As List(Of DocumentTypeFromTransferGroup_Data), ByRef transferDocumentTypeList As List(Of DocumentTypeFromTransferGroup_Data), ByRef roTransferDocumentTypeList As List(Of DocumentTypeFromTransferGroup_Data), ByRef resultText As String) As Boolean
        Return ListAllDocumentTypeTransferGroup(clsVariable, requestDocumentTypeList, prepareDocumentTypeList, transferDocumentTypeList, roTransferDocumentTypeList, resultText)
    End Function
    Public Function TransferGroup_GetDocumentTypeFor(ByVal fromDocForm As Document_Data.DocumentFormType, ByVal fromDocType As Integer, ByVal viewForDocForm As Document_Data.DocumentFormType) As List(Of DocumentTypeFromTransferGroup_Data)
        ' The wrapper takes fromDocForm first but the helper expects fromDocType first, so the
        ' order is swapped here on purpose; keep the swap if either signature changes.
        Return GetDocumentTypeFromDocumentTypeTransferGroup(clsVariable, fromDocType, fromDocForm, viewForDocForm)
    End Function
#End Region

#Region "Document batch function"

    Public Function Batch_LoadDocumentBatchDetailByMatrix(ByVal docBatchID As Integer, _
                                                                ByVal docShopID As Integer, _
                                                                ByVal oldDocBatchID As Integer, ByVal oldDocShopID As Integer, ByRef docBatchDataMatrixForm As DocumentBatchMatrixForm_Data, ByRef resultText As String) As Boolean
        ' The access check uses the current staff ID from clsVariable. If it fails, False is
        ' returned with resultText as the check left it, and the matrix form is not loaded.
        If DocumentUtil.IsStaffCanAccessDocumentBatch(clsVariable, clsVariable.DocCurrentStaffData.iStaffID, docBatchID, docShopID, resultText) = False Then
            Return False
        End If

        ' oldDocBatchID and oldDocShopID are forwarded unchanged together with the requested batch
        ' and shop IDs.
        Return DocumentBatchModule.LoadDocumentBatchDetailMatrixForm(clsVariable, docBatchID, docShopID, oldDocBatchID, oldDocShopID, docBatchDataMatrixForm, resultText)
    End Function
    Public Function Batch_LoadDocumentBatchDetail(ByVal docBatchID As Integer, _
                                                                ByVal docShopID As Integer, _
                                                                ByVal oldDocBatchID As Integer, ByVal oldDocShopID As Integer, ByRef docBatchData As DocumentBatch_Data, ByRef resultText As String) As Boolean
        ' Same access check as the matrix loader, done before any batch detail is read.
        If DocumentUtil.IsStaffCanAccessDocumentBatch(clsVariable, clsVariable.DocCurrentStaffData.iStaffID, docBatchID, docShopID, resultText) = False Then
            Return False
        End If
        ' The two literal flags passed here, True then False, are fixed for every caller of this
        ' wrapper.
        Return DocumentBatchModule.LoadDocumentBatchDetail(clsVariable, docBatchID, docShopID, oldDocBatchID, oldDocShopID, True, False, docBatchData, resultText)
    End Function

    ''' <summary>
    ''' Returns True in every path: the date update and the release are called without checking
    ''' their results, and a batch with a non-positive ID or shop ID is simply skipped.
    ''' </summary>
    Public Function Batch_ExitBatch(ByRef docBatchData As DocumentBatch_Data) As Boolean
        ' And evaluates both comparisons; both IDs must be above 0, so an unsaved batch (ID 0)
        ' never reaches the date update or the release.
        If docBatchData.DocumentBatchID > 0 And docBatchData.DocumentShopID > 0 Then
            'Update batch date to database
            docBatchData.SetUpdateDateForThisDocumentBatch(clsVariable.DocDBUtil, clsVariable.DocConn, clsVariable.DocCurrentStaffData.iStaffID)

            'and release batch
            ReleaseCurrentAccessStaffForDocumentBatch(clsVariable, docBatchData.DocumentBatchID, docBatchData.DocumentShopID)
        End If


        Return True
    End Function
    Public Function Batch_AddDocumentDataInToBatch(ByVal searchDocData As SearchDocumentResult_Data, ByRef docBatchData As DocumentBatch_Data, ByRef resultText As String) As Boolean
        ' Each Batch_AddDocumentDataInToBatch overload ends in AddDocumentDataInToBatch with an
        ' empty issueNewDocForPrefinishIndex array. This one wraps the single search result in a
        ' one-item list first.
        Dim searchDocDataList As New List(Of SearchDocumentResult_Data)
        searchDocDataList.Add(searchDocData)
        Dim issueNewDocForPrefinishIndex(-1) As Integer
        Return AddDocumentDataInToBatch(clsVariable, searchDocDataList, docBatchData, issueNewDocForPrefinishIndex, resultText)
    End Function
    Public Function Batch_AddDocumentDataInToBatch(ByVal searchDocDataList As List(Of SearchDocumentResult_Data), ByRef docBatchData As DocumentBatch_Data, ByRef resultText As String) As Boolean

        ' Zero-length index array (upper bound -1); the search-result list is passed as given.
        Dim issueNewDocForPrefinishIndex(-1) As Integer
        Return AddDocumentDataInToBatch(clsVariable, searchDocDataList, docBatchData, issueNewDocForPrefinishIndex, resultText)
    End Function

    Public Function Batch_AddDocumentDataInToBatch(ByVal docDataList As List(Of Document_Data), ByRef docBatchData As DocumentBatch_Data, ByRef resultText As String) As Boolean

        ' Document_Data list form: same empty index array, different list type for the helper.
        Dim issueNewDocForPrefinishIndex(-1) As Integer
        Return AddDocumentDataInToBatch(clsVariable, docDataList, docBatchData, issueNewDocForPrefinishIndex, resultText)
    End Function
    Public Function Batch_AddDocumentDataInToBatch(ByVal docData As Document_Data, ByRef docBatchData As DocumentBatch_Data, ByRef resultText As String) As Boolean
        ' Single Document_Data is wrapped in a one-item list and sent to the list form of the
        ' helper.
        Dim issueNewDocForPrefinishIndex(-1) As Integer
        Dim dataList As New List(Of Document_Data)
        dataList.Add(docData)
        Return AddDocumentDataInToBatch(clsVariable, dataList, docBatchData, issueNewDocForPrefinishIndex, resultText)
    End Function
    Public Function Batch_AddDocumentDataInToBatch(ByVal docID As Integer, ByVal docShopID As Integer, ByRef docBatchData As DocumentBatch_Data, ByRef resultText As String) As Boolean
        Dim newDoc As New Document_Data
        ' Loads the document and its detail by ID and shop, with the literal flags and zeros
        ' shown. On failure, resultText comes from the loader and nothing is added to the batch.
        If LoadDocumentAndItDetail(clsVariable, docID, docShopID, _
                                   False, 0, 0, _
                                   False, newDoc, resultText) = False Then
            Return False
        End If

        ' Goes through the single Document_Data overload, which wraps newDoc in a list and passes
        ' the empty index array.
        Return Batch_AddDocumentDataInToBatch(newDoc, docBatchData, resultText)
    End Function
    Public Function Batch_RemoveDocumentDataFromToBatch(ByVal docID As Integer, ByVal docShopID As Integer, ByRef docBatchData As DocumentBatch_Data, ByRef resultText As String) As Boolean
        ' An array declared with upper bound 0 holds one element at index 0. The ID and shop
        ' arrays are parallel, so element i of each names the same document.
        Dim removeDocIDArray(0) As Integer
        removeDocIDArray(0) = docID
        Dim removeDocShopIDArray(0) As Integer
        removeDocShopIDArray(0) = docShopID
        Return DocumentBatchModule.RemoveDocumentDataFromBatch(clsVariable, removeDocIDArray, removeDocShopIDArray, docBatchData, resultText)
    End Function
    Public Function Batch_RemoveDocumentDataFromToBatch(ByVal docID() As Integer, ByVal docShopID() As Integer, ByRef docBatchData As DocumentBatch_Data, ByRef resultText As String) As Boolean
        ' docID and docShopID are passed unchanged as parallel arrays; pairing them by index is
        ' left to the caller.
        Return DocumentBatchModule.RemoveDocumentDataFromBatch(clsVariable, docID, docShopID, docBatchData, resultText)

    End Function
    Public Function Batch_RemoveDocumentDataFromToBatch(ByVal removeDocInBatch As DocumentInBatchDetail_Data, ByRef docBatchData As DocumentBatch_Data, ByRef resultText As String) As Boolean
        ' Wraps the single DocumentInBatchDetail_Data in a list for the list form of
        ' RemoveDocumentDataFromBatch.
        Dim removeDocInBatchList As New List(Of DocumentInBatchDetail_Data)
        removeDocInBatchList.Add(removeDocInBatch)
        Return DocumentBatchModule.RemoveDocumentDataFromBatch(clsVariable, removeDocInBatchList, docBatchData, resultText)
    End Function
    Public Function Batch_RemoveDocumentDataFromToBatch(ByVal removeDocInBatchList As List(Of DocumentInBatchDetail_Data), ByRef docBatchData As DocumentBatch_Data, ByRef resultText As String) As Boolean
        ' List form, passed straight through; it uses the overload of RemoveDocumentDataFromBatch
        ' that takes detail records instead of ID arrays.
        Return DocumentBatchModule.RemoveDocumentDataFromBatch(clsVariable, removeDocInBatchList, docBatchData, resultText)
    End Function
    Public Function Batch_SearchRequestDocumentForAddToBatch(ByVal searchFromRequestDocumentType As String, ByVal startDate As Date, ByVal endDate As Date, ByVal toInventoryID As Integer, ByVal isForDeliveryDate As Boolean, ByVal isIncludeNoDeliveryDate As Boolean) As List(Of SearchDocumentResult_Data)
        ' toInventoryID becomes a string with CStr because the helper takes the inventory as text;
        ' the other filters pass through as given.
        Return SearchRequestDocumentForAddToBatch(clsVariable, searchFromRequestDocumentType, startDate, endDate, CStr(toInventoryID), isForDeliveryDate, isIncludeNoDeliveryDate)
    End Function

    ''' <summary>
    ''' Create document batch of selected request document with batch type such as prepare batch or transfer batch etc.
    ''' </summary>
    Public Function Batch_NewDocumentBatch(ByVal batchTypeID As Integer, ByVal invID As Integer, ByRef docBatchData As DocumentBatch_Data, ByRef resultText As String) As Boolean
        ' Passes 0, 0 and "" for the helper's remaining inputs, so only the batch type and
        ' inventory come from the caller.
        Return CreateNewDocumentBatch(clsVariable, batchTypeID, invID, 0, 0, "", docBatchData, resultText)
    End Function

    Public Function Batch_GetCurrentBatchStatus(ByVal docBatchID As Integer, _
                                              ByVal docShopID As Integer) As Integer
        ' Returns the status integer from the SQL layer directly, with no resultText, so a caller
        ' cannot tell a lookup problem from a status value by this call.
        Return DocumentBatchSQL.GetDocumentBatchCurrentStatus(clsVariable.DocDBUtil, clsVariable.DocConn, docBatchID, docShopID)
    End Function

    Public Function Batch_SearchRequestBatch(ByVal searchRequestBatchType As Integer, ByVal batchStatus As String, ByVal startDate As Date, ByVal endDate As Date, ByVal searchInvID As String, ByVal isSearchByDeliveryDate As Boolean, ByVal includeNoDeliveryDate As Boolean) As List(Of SearchDocumentBatchResult_Data)
        ' Batch type is converted to a string for the helper. -1 and 0 are fixed, and the ninth
        ' argument is False here but True in Batch_SearchPrepareOrTransfreBatch, which is the only
        ' difference between the two searches.
        Dim prepareBatch As List(Of SearchDocumentBatchResult_Data) = SearchDocumentBatch(clsVariable, CStr(searchRequestBatchType), batchStatus, startDate, endDate, searchInvID, -1, 0, False, isSearchByDeliveryDate, includeNoDeliveryDate)
        Return prepareBatch
    End Function
    Public Function Batch_SearchPrepareOrTransfreBatch(ByVal searchPrepareBatchType As Integer, ByVal batchStatus As String, ByVal startDate As Date, ByVal endDate As Date, ByVal searchInvID As String, ByVal isSearchByDeliveryDate As Boolean, ByVal includeNoDeliveryDate As Boolean) As List(Of SearchDocumentBatchResult_Data)
        ' Same search as Batch_SearchRequestBatch with True as the ninth argument.
        Dim prepareBatch As List(Of SearchDocumentBatchResult_Data) = SearchDocumentBatch(clsVariable, CStr(searchPrepareBatchType), batchStatus, startDate, endDate, searchInvID, -1, 0, True, isSearchByDeliveryDate, includeNoDeliveryDate)
        Return prepareBatch
    End Function

    Public Function Batch_SaveDocumentBatch(ByRef docBatchData As DocumentBatch_Data, ByVal invID As Integer, ByVal batchDate As Date, ByVal batchDeliveryDate As Date, ByVal batchName As String, ByVal batchNote As String, ByRef resultText As String) As Boolean
        ' The literal False is fixed for every save made through this wrapper; the batch date,
        ' delivery date, name and note come from the caller.
        Return SaveDocumentBatchDataIntoDB(clsVariable, docBatchData, invID, batchDate, batchDeliveryDate, batchName, batchNote, False, resultText)
    End Function

    Public Function Batch_CancelDocumentBatch(ByVal cancelStaffID As Integer, ByRef docBatchData As DocumentBatch_Data, ByRef resultText As String) As Boolean
        ' Cancels the batch and the documents in it in one helper call, recorded against
        ' cancelStaffID.
        Return DocumentBatchModule.CancelBatchAndAllDocumentInBatch(clsVariable, cancelStaffID, docBatchData, resultText)
    End Function
    Public Function Batch_SearchWorkingBatchForThisStaff(ByVal staffID As Integer, ByVal batchTypeID As Integer, ByRef foundDocumentBatch As Boolean, ByRef docBatchData As DocumentBatch_Data, ByRef resultText As String) As Boolean
        ' foundDocumentBatch tells the caller whether a working batch exists, separately from the
        ' Boolean success result; docBatchData is filled only by the helper.
        Return SearchWorkingBatchForThisStaff(clsVariable, staffID, batchTypeID, foundDocumentBatch, docBatchData, resultText)
    End Function
    Public Function Batch_SearchWorkingBatchFromDueDate(ByVal dueDate As Date, _
                                                        ByVal batchTypeID As Integer, _
                                                        ByVal batchInvID As Integer, ByRef foundDocumentBatch As Boolean, ByRef docBatchData As DocumentBatch_Data, ByRef resultText As String) As Boolean
        ' Looks up a working batch by due date, batch type and inventory instead of by staff,
        ' reporting through foundDocumentBatch and docBatchData.
        Return SearchWorkingDocumentBatchFromDueDate(clsVariable, dueDate, batchTypeID, batchInvID, foundDocumentBatch, docBatchData, resultText)
    End Function

    Public Function Batch_SearchWorkingBatchForThisStaffMatrixForm(ByVal staffID As Integer, ByVal batchTypeID As Integer, ByRef foundDocumentBatch As Boolean, ByRef docBatchDataMatrixForm As DocumentBatchMatrixForm_Data, ByRef resultText As String) As Boolean
        ' Matrix-form counterpart of Batch_SearchWorkingBatchForThisStaff, filling a
        ' DocumentBatchMatrixForm_Data instead.
        Return SearchWorkingBatchForThisStaffMatrixForm(clsVariable, staffID, batchTypeID, foundDocumentBatch, docBatchDataMatrixForm, resultText)
    End Function
    Public Function Batch_SearchWorkingBatchFromDueDateMatrixForm(ByVal dueDate As Date, _
                                                       ByVal batchTypeID As Integer, _
                                                       ByVal batchInvID As Integer, ByRef foundDocumentBatch As Boolean, ByRef docBatchDataMatrixForm As DocumentBatchMatrixForm_Data, ByRef resultText As String) As Boolean
        ' Matrix-form counterpart of Batch_SearchWorkingBatchFromDueDate.
        Return SearchWorkingDocumentBatchMatrixFormFromDueDate(clsVariable, dueDate, batchTypeID, batchInvID, foundDocumentBatch, docBatchDataMatrixForm, resultText)
    End Function
    ''' <summary>
    ''' Approve request batch and convert to prepare batch for tranfer batch.
    ''' </summary>
    Public Function Batch_ApproveAndConvertRequestBatchToPrepareBatch(ByVal approveStaffID As Integer, ByRef requestDocBatchData As DocumentBatch_Data, ByRef prepareDocBatchData As DocumentBatch_Data, ByRef resultText As String) As Boolean
        ' Both batches are ByRef: the request batch goes in and the prepare batch is filled by the
        ' helper.
        Return ApproveAndConvertRequestBatchToPrepareBatch(clsVariable, approveStaffID, requestDocBatchData, prepareDocBatchData, resultText)
    End Function
    ''' <summary>
    ''' Approve prepare batch and convert to transfer document(s)
    ''' </summary>
    Public Function Batch_ApprovePrepareBatchMatrixForm(ByVal approveStaffID As Integer, ByRef prepareDocBatchDataMatrixForm As DocumentBatchMatrixForm_Data, ByRef resultText As String) As Boolean
        ' The approval date depends on the batch document type's
        ' DocumentDateAsCurrentDateWhenApproveDate. When it is set, the database server's current
        ' time is used instead of the local clock. Otherwise the batch's own BatchDate is kept, so
        ' a batch approved days after its date still gets its original date.
        Dim approveDate As Date
        Dim isDocumentDateAsCurrentDateWhenApproveDate As Boolean = prepareDocBatchDataMatrixForm.BatchData.BatchDocumentTypeProperty.DocumentDateAsCurrentDateWhenApproveDate
        If isDocumentDateAsCurrentDateWhenApproveDate Then
            approveDate = POSDBSQLFront.POSUtilSQL.GetServerCurrentDateTime(clsVariable.DocDBUtil, clsVariable.DocConn)
        Else
            approveDate = prepareDocBatchDataMatrixForm.BatchData.BatchDate
        End If

        ' Approval runs first and the zero-amount cleanup runs only if it succeeds. A False from
        ' the cleanup therefore comes after the batch has already been approved, and resultText
        ' then holds the cleanup message.
        If ApproveBatchMatrixForm(clsVariable, approveStaffID, approveDate, prepareDocBatchDataMatrixForm.BatchData, resultText) = False Then
            Return False
        End If

        'remove zero amount material data in doc detail of all document in this batch.
        If RemoveZeroAmountMaterialInDocDetailBatchMatrix(clsVariable, prepareDocBatchDataMatrixForm, resultText) = False Then
            Return False
        End If

        Return True
    End Function


    Public Function Batch_ApproveTransferFromPrepareBatch(ByVal approveStaffID As Integer, ByVal documentBatchDate As Date, ByRef transferDocBatchData As DocumentBatch_Data, ByRef resultText As String) As Boolean
        ' documentBatchDate is passed straight through as the approval date, with no server-time
        ' option like the matrix approval has.
        Return ApproveTransferBatch(clsVariable, approveStaffID, documentBatchDate, transferDocBatchData, resultText)
    End Function

#End Region

End Class
