' Gives callers one object for inventory document work: reading staff rights and document
' settings, counting and listing pending alert documents, resuming a staff member's unfinished
' document, and adding, updating or deleting document detail rows. The constructor builds a
' ClassGlobalVariable holding the database helper, connection, staff, language and default
' document shop. Later calls read that state or hand it on to InventorySQL, DocumentModule,
' CompareDocumentModule, MaterialModule and the other SQL helpers. Most public methods are thin
' overloads. They fill unused pricing or extra fields with fixed defaults and funnel into
' DocumentModule.AddOrUpdateDocDetail or DocumentModule.AddMaterialInDocDetail. The only
' constructor builds this shared state, so it is in place before any method runs.
Imports pRoMiSeUtil
Imports pRoMiSeUtil.pRoMiSeAppGlobalString
Imports pRoMiSeUtil.pRoMiSeStringUtility
Imports pRoMiSeProgramProperty.clsProgramProperty
Imports pRoMiSeProgramProperty.clsProgramProperty.ProgramUtil
Imports pRoMiSeProgramProperty.MaterialUnitProgramProperty
Imports pRoMiSeProgramProperty.MaterialPackageProgramProperty
Imports pRoMiSeProgramProperty.clsProgramProperty.TransportUtil
Imports pRoMiSeProgramProperty.DocumentProgramProperty
Imports pRoMiSeProgramProperty.StringValidationProgramProperty
Imports pRoMiSeProgramProperty.ReturnFunctionData
Imports POSDBSQLFront.POSUtilSQL
Imports POSDBSQLFront.POSDocumentSQL
Imports POSDBSQLFront.POSShopProgramProperty
Imports POSMySQL.POSControl
Imports POSMySQL.POSDocumentData
Imports POSMySQL.POSDocumentBatchData
Imports CostingClass.CostingControl
Imports CostingClass.CostData
Imports POSTypeClass.POSInventoryLanguage
Imports System.Collections.Generic
Imports POSInventoryLangModule.POSInventoryConstantVariable
Imports System.Data


Partial Public Class POSInventoryJALLABEXModule
    ''' <summary>
    ''' A public field rather than a Const or ReadOnly member, so any caller can reassign it.
    ''' </summary>
    Public ClassVersion As String = "7.0.0.0"
    ''' <summary>
    ''' Shared state for the whole object: database helper, connection, current staff data, language
    ''' and defaults. It is created once in the constructor and handed to the helper modules. Its
    ''' DocDBUtil and DocConn members feed each SQL call in this class.
    ''' </summary>
    Private clsVariable As ClassGlobalVariable

    ''' <summary>
    ''' The staff ID and language ID go into ClassGlobalVariable, which holds the permission flags
    ''' and settings the properties below return. defaultInvID is stored afterwards as
    ''' DefaultDocShopID.
    ''' </summary>
    Sub New(ByVal dbUtil As CDBUtil, ByVal conn As MySql.Data.MySqlClient.MySqlConnection, ByVal staffID As Integer, ByVal defaultInvID As Integer, ByVal langID As Integer)
        clsVariable = New ClassGlobalVariable(dbUtil, conn, staffID, langID)
        clsVariable.DefaultDocShopID = defaultInvID
    End Sub


    ''' <summary>
    ''' This and the following properties are read-only pass-throughs to clsVariable members. Each
    ''' returns whatever value clsVariable holds at the time of the call and reads nothing from the
    ''' database itself.
    ''' </summary>
    Public ReadOnly Property StaffCanCancelDocument() As Boolean
        Get
            Return clsVariable.staffCanCancel
        End Get
    End Property
    Public ReadOnly Property StaffCanApproveDocument() As Boolean
        Get
            Return clsVariable.staffCanApprove
        End Get
    End Property
    Public ReadOnly Property StaffCanRequestDocument() As Boolean
        Get
            Return clsVariable.staffCanRequest
        End Get
    End Property
    Public ReadOnly Property StaffCanTransferDocument() As Boolean
        Get
            Return clsVariable.staffCanTransfer
        End Get
    End Property

    Public ReadOnly Property StaffCanPODocument() As Boolean
        Get
            Return clsVariable.staffCanPO
        End Get
    End Property
    Public ReadOnly Property StaffCanRODocument() As Boolean
        Get
            Return clsVariable.staffCanRO
        End Get
    End Property
    Public ReadOnly Property DocumentApproveOnline() As Boolean
        Get
            Return clsVariable.DocumentApproveOnline
        End Get
    End Property
    Public ReadOnly Property DocumentTransferWhenNoStock() As Boolean
        Get
            Return clsVariable.DocumentTransferWhenNoStock
        End Get
    End Property
    Public ReadOnly Property DocumentHasTemplateFeature() As Boolean
        Get
            Return clsVariable.DocumentHasTemplateFeature
        End Get
    End Property
    Public ReadOnly Property DocumentHasPreFinishFeature() As Boolean
        Get
            Return clsVariable.DocumentHasPreFinishFeature
        End Get
    End Property
    ''' <summary>
    ''' Returns the Integer member DocumentHasPreFinishType. The Boolean property above reads a
    ''' separate member, DocumentHasPreFinishFeature.
    ''' </summary>
    Public ReadOnly Property DocumentHasPreFinishFeatureType() As Integer
        Get
            Return clsVariable.DocumentHasPreFinishType
        End Get
    End Property
    Public ReadOnly Property StockcardMovementInOutDisplaySaleReceipt() As Boolean
        Get
            Return clsVariable.StockcardMovementInOutDisplaySaleReceipt
        End Get
    End Property
    ''' <summary>
    ''' Returns an enum value of
    ''' AccountForPrintCompanyAddress_Data.SourceTypeForPrintCompanyAddress, so callers compare it
    ''' against that enum's members, not against a Boolean.
    ''' </summary>
    Public ReadOnly Property UseSourceTypeForPrintCompanyAddress() As AccountForPrintCompanyAddress_Data.SourceTypeForPrintCompanyAddress
        Get
            Return clsVariable.UseSourceTypeForPrintCompanyAddress
        End Get
    End Property
    ''' <summary>
    ''' Backed by the member UseDeliveryAddressForPrintCompanyAddress, which has a different name
    ''' from this property; search for that name when tracing where the value is set.
    ''' </summary>
    Public ReadOnly Property UseDeliveryAddressForPrintDocument() As Boolean
        Get
            Return clsVariable.UseDeliveryAddressForPrintCompanyAddress
        End Get
    End Property
    Public ReadOnly Property CanEditMultipleDocDetail() As Boolean
        Get
            Return clsVariable.CanEditMultipleDocDetail
        End Get
    End Property
    ''' <summary>
    ''' The backing member is AuthorizeWindowWhenApproveOrCancel, so this one flag answers for both
    ''' approving and cancelling even though the property name mentions only approving.
    ''' </summary>
    Public ReadOnly Property AuthorizeWindowWhenApproveDocument() As Boolean
        Get
            Return clsVariable.AuthorizeWindowWhenApproveOrCancel
        End Get
    End Property


    ''' <summary>
    ''' Counts pending items by fetching the whole result table from
    ''' SearchNotApproveDocumentForAlertBox and returning its row count. The four counters built on
    ''' this query differ only in the four trailing Boolean flags; here they are False, False, True,
    ''' True. Each counter passes -1 as the third argument, plus the current staff role and language
    ''' from clsVariable. There is no Try block, so a query exception reaches the caller.
    ''' </summary>
    Public Function GetNumberAlertNotApproveStockCountDocument() As Integer
        Dim dt As DataTable = InventorySQL.SearchNotApproveDocumentForAlertBox(clsVariable.DocDBUtil, clsVariable.DocConn, -1, clsVariable.DocCurrentStaffData.iStaffRoleID, clsVariable.DocLangID, False, False, True, True)
        Return dt.Rows.Count
    End Function

    ''' <summary>
    ''' Same query as the stock-count counter, except that the third flag is False: False, False,
    ''' False, True.
    ''' </summary>
    Public Function GetNumberAlertNotApproveDocument() As Integer
        Dim dt As DataTable = InventorySQL.SearchNotApproveDocumentForAlertBox(clsVariable.DocDBUtil, clsVariable.DocConn, -1, clsVariable.DocCurrentStaffData.iStaffRoleID, clsVariable.DocLangID, False, False, False, True)
        Return dt.Rows.Count
    End Function

    ''' <summary>
    ''' Sets only the second of the first three flags: False, True, False, True. The matching list
    ''' method below delegates to DocumentModule.GetAlertNotApproveDocumentBatch instead of counting
    ''' rows.
    ''' </summary>
    Public Function GetNumberAlertNotApproveDocumentBatch() As Integer
        Dim dt As DataTable = InventorySQL.SearchNotApproveDocumentForAlertBox(clsVariable.DocDBUtil, clsVariable.DocConn, -1, clsVariable.DocCurrentStaffData.iStaffRoleID, clsVariable.DocLangID, False, True, False, True)
        Return dt.Rows.Count
    End Function

    ''' <summary>
    ''' The list methods take an inventory ID from the caller, while the counters always pass -1.
    ''' They leave all querying to DocumentModule, passing clsVariable along with the ID.
    ''' </summary>
    Public Function ListAlertNotApproveDocumentBatch(ByVal invID As Integer) As List(Of GroupOfAlertDocumentBatch_Data)
        Return DocumentModule.GetAlertNotApproveDocumentBatch(clsVariable, invID)
    End Function

    Public Function ListAlertNotApproveDocument(ByVal invID As Integer) As List(Of GroupOfAlertDocumentFromOtherInventory_Data)
        Return DocumentModule.GetAlertNotApproveDocument(clsVariable, invID)
    End Function

    ''' <summary>
    ''' Sets the first flag: True, False, False, True. It pairs with ListAlertNotReceivePODocument
    ''' below.
    ''' </summary>
    Public Function GetNumberAlertNotReceivePODocument() As Integer
        Dim dt As DataTable = InventorySQL.SearchNotApproveDocumentForAlertBox(clsVariable.DocDBUtil, clsVariable.DocConn, -1, clsVariable.DocCurrentStaffData.iStaffRoleID, clsVariable.DocLangID, True, False, False, True)
        Return dt.Rows.Count
    End Function

    Public Function ListAlertNotReceivePODocument(ByVal invID As Integer) As List(Of GroupOfAlertDocumentFromOtherInventory_Data)
        Return DocumentModule.GetAlertNotReceivePODocument(clsVariable, invID)
    End Function

    ''' <summary>
    ''' Uses a different query, SearchDocumentFromOtherInventoryForAlertBox, with one trailing flag
    ''' set to True. Like the other counters it passes -1. ListAlertDocumentFromOtherInventory
    ''' instead takes the inventory ID from the caller as toInvID.
    ''' </summary>
    Public Function GetNumberAlertDocumentFromOtherInventory() As Integer
        Dim dt As DataTable = InventorySQL.SearchDocumentFromOtherInventoryForAlertBox(clsVariable.DocDBUtil, clsVariable.DocConn, -1, clsVariable.DocCurrentStaffData.iStaffRoleID, clsVariable.DocLangID, True)
        Return dt.Rows.Count
    End Function

    Public Function ListAlertDocumentFromOtherInventory(ByVal toInvID As Integer) As List(Of GroupOfAlertDocumentFromOtherInventory_Data)
        Return DocumentModule.GetAlertDocumentFromOtherInventory(clsVariable, toInvID)
    End Function

    ''' <summary>
    ''' Looks for an unfinished temp document of documentTypeID owned by staffID and, if one exists,
    ''' loads it together with its comparison data. compareDocData is replaced with a new instance
    ''' before the row check, so a caller's earlier data is dropped even when nothing is found. If
    ''' several temp rows exist, only the first is loaded. Returns False with resultText set when
    ''' loading fails or anything throws. resultText is cleared only on the success path.
    ''' </summary>
    Public Function CompareDocument_SearchWorkingDocumentForThisStaff(ByVal staffID As Integer, ByVal documentTypeID As Integer, _
                                                             ByRef foundDocument As Boolean, ByRef compareDocData As DocumentWithCompareMaterial_Data, ByRef resultText As String) As Boolean
        Try
            ' staffID comes from the argument, not from the staff stored in clsVariable, so this
            ' lookup can target any staff member's temp documents.
            Dim dt As DataTable = InventorySQL.SearchTempDocumentForThisStaff(clsVariable.DocDBUtil, clsVariable.DocConn, documentTypeID, staffID)

            compareDocData = New DocumentWithCompareMaterial_Data

            ' With no temp row, callers see -1 as both the status and the ID of MainDocument, and
            ' foundDocument is False.
            If dt.Rows.Count = 0 Then
                compareDocData.MainDocument.DocumentStatus = -1
                compareDocData.MainDocument.DocumentID = -1
                foundDocument = False
            Else
                ' Set before LoadCompareDocument runs, so the object handed to it already carries
                ' the temp marker.
                compareDocData.MainDocument.thisDocumentInTemp = True
                ' DocumentID and ShopID come from the first temp row; False, 0, 0, True are fixed
                ' arguments for this lookup. On a False return, the message LoadCompareDocument
                ' wrote to resultText is passed back as is.
                If CompareDocumentModule.LoadCompareDocument(clsVariable, CInt(dt.Rows(0)("DocumentID")), CInt(dt.Rows(0)("ShopID")), _
                                                                        False, 0, 0, True, compareDocData, resultText) = False Then

                    Return False
                End If
                foundDocument = True
            End If

        Catch ex As Exception
            ' The full exception text becomes resultText. If the exception came before
            ' foundDocument was assigned, foundDocument keeps the value the caller passed in.
            resultText = ex.ToString
            Return False
        End Try

        ' Reached only when neither failure return was taken, so every successful call ends with
        ' an empty resultText.
        resultText = ""

        Return True
    End Function

    ''' <summary>
    ''' Same lookup as the compare variant, but for a plain Document_Data loaded through
    ''' LoadDocumentDetail. docData is filled as passed in rather than replaced with a new instance.
    ''' When no temp row exists, only DocumentStatus and DocumentID change, both to -1, and the rest
    ''' of docData keeps its previous values.
    ''' </summary>
    Public Function SearchWorkingDocumentForThisStaff(ByVal staffID As Integer, ByVal documentTypeID As Integer, _
                                                      ByRef foundDocument As Boolean, ByRef docData As Document_Data, ByRef resultText As String) As Boolean

        Try
            Dim dt As DataTable = InventorySQL.SearchTempDocumentForThisStaff(clsVariable.DocDBUtil, clsVariable.DocConn, documentTypeID, staffID)



            If dt.Rows.Count = 0 Then
                docData.DocumentStatus = -1
                docData.DocumentID = -1
                foundDocument = False
            Else
                docData.thisDocumentInTemp = True
                ' Passes the just-set thisDocumentInTemp value (True) as fromTempTable. It passes
                ' -1 for both the old document ID and the old shop ID. A False result returns at
                ' once, leaving LoadDocumentAndItDetail's message in resultText.
                If LoadDocumentDetail(CInt(dt.Rows(0)("DocumentID")), CInt(dt.Rows(0)("ShopID")), docData.thisDocumentInTemp, -1, -1, docData, resultText) = False Then
                    Return False
                End If
                foundDocument = True
            End If

        Catch ex As Exception
            ' As in the compare variant, any exception ends the call with False and the exception
            ' text in resultText.
            resultText = ex.ToString
            Return False
        End Try

        resultText = ""

        Return True
    End Function

    ''' <summary>
    ''' Builds a fresh DocumentTypeProperty_Data on every call through its NewDocumentTypeProperty
    ''' factory. Nothing is cached on this object.
    ''' </summary>
    Public Function GetDocumentTypePropertyData(ByVal docTypeID As Integer) As DocumentTypeProperty_Data
        Return DocumentTypeProperty_Data.NewDocumentTypeProperty(clsVariable.DocDBUtil, clsVariable.DocConn, docTypeID)
    End Function

    ''' <summary>
    ''' Thin wrapper over DocumentModule.LoadDocumentAndItDetail that adds clsVariable and a fixed
    ''' True argument ahead of docData. SearchWorkingDocumentForThisStaff calls it with -1 for both
    ''' old IDs.
    ''' </summary>
    Public Function LoadDocumentDetail(ByVal docID As Integer, ByVal docShopID As Integer, _
                                       ByVal fromTempTable As Boolean, ByVal oldDocID As Integer, _
                                       ByVal oldDocShopID As Integer, ByRef docData As Document_Data, ByRef resultText As String) As Boolean
        Return DocumentModule.LoadDocumentAndItDetail(clsVariable, docID, docShopID, fromTempTable, _
                                                      oldDocID, oldDocShopID, True, docData, resultText)
    End Function

    ''' <summary>
    ''' Passes the array of detail IDs straight through. DocumentModule.DeleteDocDetail receives
    ''' docData by reference and reports failures in resultText.
    ''' </summary>
    Public Function DeleteDocDetail(ByVal delDocDetailID() As Integer, ByRef docData As Document_Data, ByRef resultText As String) As Boolean
        Return DocumentModule.DeleteDocDetail(clsVariable, delDocDetailID, docData, resultText)
    End Function

    ''' <summary>
    ''' Adds a material for a transfer request through DocumentModule.AddMaterialInDocDetail, which
    ''' hands back returnIndexInList and isAddNewData. The six pricing slots are sent as 0: price
    ''' before markup, markup, price per unit, discount amount, discount percent and VAT type. Only
    ''' quantity, unit, supplier code, delivery costs and the extra values and texts come from the
    ''' caller.
    ''' </summary>
    Public Function AddMaterialInDocDetailForTransferRequest(ByRef docData As Document_Data, _
                                ByVal materialID As Integer, ByVal addAmount As Decimal, ByVal materialUnitLargeID As Integer, _
                                ByVal supplierMaterialCode As String, _
                                ByVal deliveryCost As Decimal, ByVal deliveryCost2 As Decimal, _
                                ByVal extraValue1 As Decimal, ByVal extraValue2 As Decimal, _
                                ByVal extraValue3 As Decimal, ByVal extraValue4 As Decimal, ByVal extraValue5 As Decimal, _
                                ByVal extraText1 As String, ByVal extraText2 As String, _
                                ByVal extraText3 As String, ByVal extraText4 As String, ByVal extraText5 As String, _
                                ByRef returnIndexInList As Integer, ByRef isAddNewData As Boolean, ByRef resultText As String) As Boolean
        Return DocumentModule.AddMaterialInDocDetail(clsVariable, _
                                                         docData, materialID, addAmount, materialUnitLargeID, _
                                                         0, 0, 0, 0, 0, 0, supplierMaterialCode, _
                                                         deliveryCost, deliveryCost2, _
                                                         extraValue1, _
                                                         extraValue2, _
                                                         extraValue3, _
                                                         extraValue4, _
                                                         extraValue5, _
                                                         extraText1, _
                                                         extraText2, _
                                                         extraText3, _
                                                         extraText4, _
                                                         extraText5, returnIndexInList, isAddNewData, resultText)
    End Function

    ''' <summary>
    ''' Its body is identical to the transfer-request version above, with the same zero pricing
    ''' slots and the same pass-through of every other argument, so the two names behave alike.
    ''' </summary>
    Public Function AddMaterialInDocDetailForROCreatePO(ByRef docData As Document_Data, _
                                ByVal materialID As Integer, ByVal addAmount As Decimal, ByVal materialUnitLargeID As Integer, _
                                ByVal supplierMaterialCode As String, _
                                ByVal deliveryCost As Decimal, ByVal deliveryCost2 As Decimal, _
                                ByVal extraValue1 As Decimal, ByVal extraValue2 As Decimal, _
                                ByVal extraValue3 As Decimal, ByVal extraValue4 As Decimal, ByVal extraValue5 As Decimal, _
                                ByVal extraText1 As String, ByVal extraText2 As String, _
                                ByVal extraText3 As String, ByVal extraText4 As String, ByVal extraText5 As String, _
                                ByRef returnIndexInList As Integer, ByRef isAddNewData As Boolean, ByRef resultText As String) As Boolean


        Return DocumentModule.AddMaterialInDocDetail(clsVariable, _
                                                         docData, materialID, addAmount, materialUnitLargeID, _
                                                         0, 0, 0, 0, 0, 0, supplierMaterialCode, _
                                                         deliveryCost, deliveryCost2, _
                                                         extraValue1, _
                                                         extraValue2, _
                                                         extraValue3, _
                                                         extraValue4, _
                                                         extraValue5, _
                                                         extraText1, _
                                                         extraText2, _
                                                         extraText3, _
                                                         extraText4, _
                                                         extraText5, returnIndexInList, isAddNewData, resultText)
    End Function


    ''' <summary>
    ''' Short overload that fills the optional fields and then calls the full transfer-request
    ''' overload. supplierMaterialCode becomes an empty string and deliveryCost becomes -1.
    ''' deliveryCost2 and all five extra values become 0, and all five extra texts become empty
    ''' strings. Note that the two delivery costs get different defaults.
    ''' </summary>
    Public Function AddMaterialInDocDetailForTransferRequest(ByRef docData As Document_Data, _
                              ByVal materialID As Integer, ByVal addAmount As Decimal, ByVal materialUnitLargeID As Integer, _
                              ByRef returnIndexInList As Integer, ByRef isAddNewData As Boolean, ByRef resultText As String) As Boolean

        Return AddMaterialInDocDetailForTransferRequest(docData, materialID, addAmount, materialUnitLargeID, _
                                                        "", -1, 0, 0, 0, _
                                                        0, 0, 0, "", "", "", "", "", returnIndexInList, isAddNewData, resultText)

    End Function

    ''' <summary>
    ''' Applies the same default fill as the transfer-request short overload ("", -1, then zeros and
    ''' empty texts) and calls the full RO-create-PO overload.
    ''' </summary>
    Public Function AddMaterialInDocDetailForROCreatePO(ByRef docData As Document_Data, _
                              ByVal materialID As Integer, ByVal addAmount As Decimal, ByVal materialUnitLargeID As Integer, _
                              ByRef returnIndexInList As Integer, ByRef isAddNewData As Boolean, ByRef resultText As String) As Boolean

        Return AddMaterialInDocDetailForROCreatePO(docData, materialID, addAmount, materialUnitLargeID, _
                                                        "", -1, 0, 0, 0, _
                                                        0, 0, 0, "", "", "", "", "", returnIndexInList, isAddNewData, resultText)

    End Function


    ''' <summary>
    ''' Adds a row by calling the update method with -1 as indexInList. The Add and Update pairs
    ''' below follow this pattern: each Add differs from its Update only in passing -1 instead of a
    ''' caller-supplied index.
    ''' </summary>
    Public Function AddDocDetailForTransferRequest(ByRef docData As Document_Data, _
                                            ByVal materialID As Integer, ByVal addAmount As Decimal, _
                                            ByVal materialUnitLargeID As Integer, ByRef resultText As String) As Boolean
        Return UpdateDocDetailForTransferRequest(docData, -1, materialID, addAmount, materialUnitLargeID, resultText)
    End Function

    ''' <summary>
    ''' Calls the short DocumentModule.AddOrUpdateDocDetail overload with all six pricing slots set
    ''' to 0. Supplier code, delivery costs and extra fields are not passed at all.
    ''' </summary>
    Public Function UpdateDocDetailForTransferRequest(ByRef docData As Document_Data, ByVal indexInList As Integer, _
                                           ByVal materialID As Integer, ByVal addAmount As Decimal, _
                                           ByVal materialUnitLargeID As Integer, ByRef resultText As String) As Boolean
        Return DocumentModule.AddOrUpdateDocDetail(clsVariable, docData, indexInList, materialID, addAmount, materialUnitLargeID, 0, 0, 0, 0, 0, 0, resultText)
    End Function

    ''' <summary>
    ''' Full-field add for a transfer request; it forwards every argument to the full update
    ''' overload with indexInList -1.
    ''' </summary>
    Public Function AddDocDetailForTransferRequest(ByRef docData As Document_Data, _
                                    ByVal materialID As Integer, ByVal addAmount As Decimal, ByVal materialUnitLargeID As Integer, _
                                    ByVal supplierMaterialCode As String, _
                                    ByVal deliveryCost As Decimal, ByVal deliveryCost2 As Decimal, _
                                    ByVal extraValue1 As Decimal, ByVal extraValue2 As Decimal, _
                                    ByVal extraValue3 As Decimal, ByVal extraValue4 As Decimal, ByVal extraValue5 As Decimal, _
                                    ByVal extraText1 As String, ByVal extraText2 As String, _
                                    ByVal extraText3 As String, ByVal extraText4 As String, ByVal extraText5 As String, _
                                    ByRef resultText As String) As Boolean

        Return UpdateDocDetailForTransferRequest(docData, -1, materialID, addAmount, materialUnitLargeID, _
                                                 supplierMaterialCode, deliveryCost, deliveryCost2, _
                                                 extraValue1, extraValue2, extraValue3, extraValue4, extraValue5, _
                                                 extraText1, extraText2, extraText3, extraText4, extraText5, resultText)
    End Function

    ''' <summary>
    ''' Full AddOrUpdateDocDetail overload with zero pricing slots. The caller's supplier code,
    ''' delivery costs and extra values and texts are passed on unchanged.
    ''' </summary>
    Public Function UpdateDocDetailForTransferRequest(ByRef docData As Document_Data, ByVal indexInList As Integer, _
                                                      ByVal materialID As Integer, ByVal addAmount As Decimal, ByVal materialUnitLargeID As Integer, _
                                                      ByVal supplierMaterialCode As String, _
                                                      ByVal deliveryCost As Decimal, ByVal deliveryCost2 As Decimal, _
                                                      ByVal extraValue1 As Decimal, ByVal extraValue2 As Decimal, _
                                                      ByVal extraValue3 As Decimal, ByVal extraValue4 As Decimal, ByVal extraValue5 As Decimal, _
                                                      ByVal extraText1 As String, ByVal extraText2 As String, _
                                                      ByVal extraText3 As String, ByVal extraText4 As String, ByVal extraText5 As String, _
                                                      ByRef resultText As String) As Boolean

        Return DocumentModule.AddOrUpdateDocDetail(clsVariable, docData, indexInList, materialID, addAmount, materialUnitLargeID, 0, 0, 0, 0, 0, 0, supplierMaterialCode, _
                                                    deliveryCost, deliveryCost2, _
                                                    extraValue1, extraValue2, extraValue3, extraValue4, extraValue5, _
                                                    extraText1, extraText2, extraText3, extraText4, extraText5, resultText)
    End Function


    ''' <summary>
    ''' Routes through UpdateDocDetailForTransferRequest rather than UpdateDocDetailForROCreatePO.
    ''' Both send the same zero pricing slots and the same remaining arguments to
    ''' AddOrUpdateDocDetail, so the outcome is the same either way.
    ''' </summary>
    Public Function AddDocDetailForROCreatePO(ByRef docData As Document_Data, _
                                   ByVal materialID As Integer, ByVal addAmount As Decimal, ByVal materialUnitLargeID As Integer, _
                                   ByVal supplierMaterialCode As String, _
                                   ByVal deliveryCost As Decimal, ByVal deliveryCost2 As Decimal, _
                                   ByVal extraValue1 As Decimal, ByVal extraValue2 As Decimal, _
                                   ByVal extraValue3 As Decimal, ByVal extraValue4 As Decimal, ByVal extraValue5 As Decimal, _
                                   ByVal extraText1 As String, ByVal extraText2 As String, _
                                   ByVal extraText3 As String, ByVal extraText4 As String, ByVal extraText5 As String, _
                                   ByRef resultText As String) As Boolean

        Return UpdateDocDetailForTransferRequest(docData, -1, materialID, addAmount, materialUnitLargeID, _
                                                 supplierMaterialCode, deliveryCost, deliveryCost2, _
                                                 extraValue1, extraValue2, extraValue3, extraValue4, extraValue5, _
                                                 extraText1, extraText2, extraText3, extraText4, extraText5, resultText)
    End Function


    ''' <summary>
    ''' Same call as the full transfer-request update: zero pricing slots, the caller's supplier,
    ''' delivery and extra fields, and the caller's indexInList.
    ''' </summary>
    Public Function UpdateDocDetailForROCreatePO(ByRef docData As Document_Data, ByVal indexInList As Integer, _
                                          ByVal materialID As Integer, ByVal addAmount As Decimal, ByVal materialUnitLargeID As Integer, _
                                          ByVal supplierMaterialCode As String, _
                                          ByVal deliveryCost As Decimal, ByVal deliveryCost2 As Decimal, _
                                          ByVal extraValue1 As Decimal, ByVal extraValue2 As Decimal, _
                                          ByVal extraValue3 As Decimal, ByVal extraValue4 As Decimal, ByVal extraValue5 As Decimal, _
                                          ByVal extraText1 As String, ByVal extraText2 As String, _
                                          ByVal extraText3 As String, ByVal extraText4 As String, ByVal extraText5 As String, _
                                          ByRef resultText As String) As Boolean

        Return DocumentModule.AddOrUpdateDocDetail(clsVariable, docData, indexInList, materialID, addAmount, materialUnitLargeID, 0, 0, 0, 0, 0, 0, supplierMaterialCode, _
                                                    deliveryCost, deliveryCost2, _
                                                    extraValue1, extraValue2, extraValue3, extraValue4, extraValue5, _
                                                    extraText1, extraText2, extraText3, extraText4, extraText5, resultText)
    End Function

    ''' <summary>
    ''' Also goes through the short transfer-request update with indexInList -1. That makes the same
    ''' zero-priced AddOrUpdateDocDetail call as UpdateDocDetailForROCreatePO.
    ''' </summary>
    Public Function AddDocDetailForROCreatePO(ByRef docData As Document_Data, _
                                             ByVal materialID As Integer, ByVal addAmount As Decimal, _
                                             ByVal materialUnitLargeID As Integer, ByRef resultText As String) As Boolean
        Return UpdateDocDetailForTransferRequest(docData, -1, materialID, addAmount, materialUnitLargeID, resultText)
    End Function


    ''' <summary>
    ''' The call is identical to the short transfer-request update: all six pricing slots are 0 and
    ''' no supplier, delivery or extra fields are passed.
    ''' </summary>
    Public Function UpdateDocDetailForROCreatePO(ByRef docData As Document_Data, ByVal indexInList As Integer, _
                                         ByVal materialID As Integer, ByVal addAmount As Decimal, _
                                         ByVal materialUnitLargeID As Integer, ByRef resultText As String) As Boolean
        Return DocumentModule.AddOrUpdateDocDetail(clsVariable, docData, indexInList, materialID, addAmount, materialUnitLargeID, 0, 0, 0, 0, 0, 0, resultText)
    End Function

    ''' <summary>
    ''' Add for RO documents in which the caller supplies price per unit, discount amount, discount
    ''' percent and VAT type. It forwards to the full RO update with indexInList -1.
    ''' </summary>
    Public Function AddDocDetailForRODocument(ByRef docData As Document_Data, _
                                    ByVal materialID As Integer, ByVal addAmount As Decimal, ByVal materialUnitLargeID As Integer, _
                                    ByVal pricePerUnit As Decimal, ByVal discountAmount As Decimal, ByVal discountPercent As Decimal, _
                                    ByVal materialVATType As Integer, ByVal supplierMaterialCode As String, _
                                    ByVal deliveryCost As Decimal, ByVal deliveryCost2 As Decimal, _
                                    ByVal extraValue1 As Decimal, ByVal extraValue2 As Decimal, _
                                    ByVal extraValue3 As Decimal, ByVal extraValue4 As Decimal, ByVal extraValue5 As Decimal, _
                                    ByVal extraText1 As String, ByVal extraText2 As String, _
                                    ByVal extraText3 As String, ByVal extraText4 As String, ByVal extraText5 As String, _
                                    ByRef resultText As String) As Boolean

        Return UpdateDocDetailForRODocument(docData, -1, materialID, addAmount, materialUnitLargeID, pricePerUnit, discountAmount, discountPercent, materialVATType, _
                                           supplierMaterialCode, deliveryCost, deliveryCost2, _
                                           extraValue1, extraValue2, extraValue3, extraValue4, extraValue5, _
                                           extraText1, extraText2, extraText3, extraText4, extraText5, resultText)
    End Function


    ''' <summary>
    ''' Unlike the transfer-request paths, the caller's pricePerUnit, discounts and VAT type fill
    ''' the last four pricing slots. The first two slots, price before markup and markup, stay 0, so
    ''' the given price goes through as the unit price.
    ''' </summary>
    Public Function UpdateDocDetailForRODocument(ByRef docData As Document_Data, ByVal indexInList As Integer, _
                                          ByVal materialID As Integer, ByVal addAmount As Decimal, _
                                          ByVal materialUnitLargeID As Integer, ByVal pricePerUnit As Decimal, _
                                          ByVal discountAmount As Decimal, ByVal discountPercent As Decimal, _
                                          ByVal materialVATType As Integer, ByVal supplierMaterialCode As String, _
                                          ByVal deliveryCost As Decimal, ByVal deliveryCost2 As Decimal, _
                                          ByVal extraValue1 As Decimal, ByVal extraValue2 As Decimal, _
                                          ByVal extraValue3 As Decimal, ByVal extraValue4 As Decimal, ByVal extraValue5 As Decimal, _
                                          ByVal extraText1 As String, ByVal extraText2 As String, _
                                          ByVal extraText3 As String, ByVal extraText4 As String, ByVal extraText5 As String, _
                                          ByRef resultText As String) As Boolean

        Return DocumentModule.AddOrUpdateDocDetail(clsVariable, docData, indexInList, materialID, addAmount, materialUnitLargeID, 0, 0, pricePerUnit, discountAmount, discountPercent, materialVATType, supplierMaterialCode, _
                                                    deliveryCost, deliveryCost2, _
                                                    extraValue1, extraValue2, extraValue3, extraValue4, extraValue5, _
                                                    extraText1, extraText2, extraText3, extraText4, extraText5, resultText)
    End Function

    Public Function AddDocDetailForRODocument(ByRef docData As Document_Data, _
                                            ByVal materialID As Integer, ByVal addAmount As Decimal, ByVal materialUnitLargeID As Integer, _
                                            ByVal pricePerUnit As Decimal, ByVal discountAmount As Decimal, ByVal discountPercent As Decimal, _
                                            ByVal materialVATType As Integer, ByRef resultText As String) As Boolean
        ' Short RO add: forwards the pricing fields to the short RO update with indexInList -1 and
        ' passes no supplier, delivery or extra fields.
        Return UpdateDocDetailForRODocument(docData, -1, materialID, addAmount, materialUnitLargeID, pricePerUnit, discountAmount, discountPercent, materialVATType, resultText)
    End Function


    Public Function UpdateDocDetailForRODocument(ByRef docData As Document_Data, ByVal indexInList As Integer, _
                                                  ByVal materialID As Integer, ByVal addAmount As Decimal, _
                                                  ByVal materialUnitLargeID As Integer, ByVal pricePerUnit As Decimal, _
                                                  ByVal discountAmount As Decimal, ByVal discountPercent As Decimal, _
                                                  ByVal materialVATType As Integer, ByRef resultText As String) As Boolean

        ' Short AddOrUpdateDocDetail overload with the RO slot layout: 0, 0, then the caller's
        ' price, discounts and VAT type.
        Return DocumentModule.AddOrUpdateDocDetail(clsVariable, docData, indexInList, materialID, addAmount, materialUnitLargeID, 0, 0, pricePerUnit, discountAmount, discountPercent, materialVATType, resultText)
    End Function

    Public Function AddMaterialInDocDetailForRODocument(ByRef docData As Document_Data, _
                                   ByVal materialID As Integer, ByVal addAmount As Decimal, ByVal materialUnitLargeID As Integer, _
                                    ByVal pricePerUnit As Decimal, ByVal discountAmount As Decimal, ByVal discountPercent As Decimal, _
                                    ByVal materialVATType As Integer, ByVal supplierMaterialCode As String, _
                                    ByVal deliveryCost As Decimal, ByVal deliveryCost2 As Decimal, _
                                   ByVal extraValue1 As Decimal, ByVal extraValue2 As Decimal, _
                                   ByVal extraValue3 As Decimal, ByVal extraValue4 As Decimal, ByVal extraValue5 As Decimal, _
                                   ByVal extraText1 As String, ByVal extraText2 As String, _
                                   ByVal extraText3 As String, ByVal extraText4 As String, ByVal extraText5 As String, _
                                   ByRef returnIndexInList As Integer, ByRef isAddNewData As Boolean, ByRef resultText As String) As Boolean

        ' AddMaterialInDocDetail counterpart of the RO update. It uses the same slot layout (0, 0,
        ' then price, discounts and VAT type) and also reports the row index and whether the row
        ' was new.
        Return DocumentModule.AddMaterialInDocDetail(clsVariable, _
                                                          docData, materialID, addAmount, materialUnitLargeID, _
                                                          0, 0, pricePerUnit, discountAmount, discountPercent, materialVATType, supplierMaterialCode, _
                                                   deliveryCost, deliveryCost2, _
                                                   extraValue1, _
                                                   extraValue2, _
                                                   extraValue3, _
                                                   extraValue4, _
                                                   extraValue5, _
                                                   extraText1, _
                                                   extraText2, _
                                                   extraText3, _
                                                   extraText4, _
                                                   extraText5, returnIndexInList, isAddNewData, resultText)
    End Function

    Public Function AddMaterialInDocDetailForRODocument(ByRef docData As Document_Data, _
                                  ByVal materialID As Integer, ByVal addAmount As Decimal, ByVal materialUnitLargeID As Integer, _
                                  ByVal pricePerUnit As Decimal, ByVal discountAmount As Decimal, ByVal discountPercent As Decimal, _
                                  ByVal materialVATType As Integer, _
                                  ByRef returnIndexInList As Integer, ByRef isAddNewData As Boolean, ByRef resultText As String) As Boolean

        ' Fills the supplier, delivery and extra fields with the same defaults as the other short
        ' overloads ("", -1, then zeros and empty texts) before making the full call.
        Return AddMaterialInDocDetailForRODocument(docData, materialID, addAmount, materialUnitLargeID, _
                                                        pricePerUnit, discountAmount, discountPercent, materialVATType, _
                                                        "", -1, 0, 0, 0, _
                                                        0, 0, 0, "", "", "", "", "", returnIndexInList, isAddNewData, resultText)

    End Function

    ''' <summary>
    ''' Transfer with cost: the caller gives a price before markup and a markup percentage, and the
    ''' full update below derives the unit price from them.
    ''' </summary>
    Public Function AddDocDetailForTransferWithCost(ByRef docData As Document_Data, _
                                                    ByVal materialID As Integer, ByVal addAmount As Decimal, ByVal materialUnitLargeID As Integer, _
                                                    ByVal pricePerUnitBeforeMark As Decimal, ByVal markUp As Decimal, _
                                                    ByVal discountAmount As Decimal,
                                                    ByVal discountPercent As Decimal, _
                                                    ByVal materialVATType As Integer, ByVal supplierMaterialCode As String, _
                                                    ByVal deliveryCost As Decimal, ByVal deliveryCost2 As Decimal, _
                                                    ByVal extraValue1 As Decimal, ByVal extraValue2 As Decimal, _
                                                    ByVal extraValue3 As Decimal, ByVal extraValue4 As Decimal, ByVal extraValue5 As Decimal, _
                                                    ByVal extraText1 As String, ByVal extraText2 As String, _
                                                    ByVal extraText3 As String, ByVal extraText4 As String, ByVal extraText5 As String, _
                                                    ByRef resultText As String) As Boolean

        Return UpdateDocDetailForTransferWithCost(docData, -1, materialID, addAmount, materialUnitLargeID, _
                                                  pricePerUnitBeforeMark, markUp, _
                                                  discountAmount, discountPercent, _
                                                  materialVATType, supplierMaterialCode, _
                                                  deliveryCost, deliveryCost2, _
                                                  extraValue1, extraValue2, extraValue3, extraValue4, extraValue5, _
                                                  extraText1, extraText2, extraText3, extraText4, extraText5, resultText)
    End Function


    ''' <summary>
    ''' Computes the marked-up unit price and sends three values to AddOrUpdateDocDetail: the base
    ''' price, the markup and the result. The caller's discounts, VAT type, supplier code, delivery
    ''' costs and extra fields follow.
    ''' </summary>
    Public Function UpdateDocDetailForTransferWithCost(ByRef docData As Document_Data, ByVal indexInList As Integer, _
                                           ByVal materialID As Integer, ByVal addAmount As Decimal, _
                                           ByVal materialUnitLargeID As Integer, _
                                           ByVal pricePerUnitBeforeMark As Decimal, ByVal markUp As Decimal, _
                                                    ByVal discountAmount As Decimal, _
                                                    ByVal discountPercent As Decimal, _
                                                    ByVal materialVATType As Integer, ByVal supplierMaterialCode As String, _
                                                    ByVal deliveryCost As Decimal, ByVal deliveryCost2 As Decimal, _
                                                    ByVal extraValue1 As Decimal, ByVal extraValue2 As Decimal, _
                                                    ByVal extraValue3 As Decimal, ByVal extraValue4 As Decimal, ByVal extraValue5 As Decimal, _
                                                    ByVal extraText1 As String, ByVal extraText2 As String, _
                                                    ByVal extraText3 As String, ByVal extraText4 As String, ByVal extraText5 As String, ByRef resultText As String) As Boolean
        Dim materialPricePerUnit As Decimal

        ' markUp is a percentage. A price of 200 with markUp 10 gives 200 * 110 / 100 = 220;
        ' markUp -25 gives 150, and -100 gives 0. The zero branch returns the base price
        ' unchanged, which the formula would also give.
        If markUp = 0 Then
            materialPricePerUnit = pricePerUnitBeforeMark
        Else
            materialPricePerUnit = (pricePerUnitBeforeMark * (100 + markUp)) / 100
        End If

        Return DocumentModule.AddOrUpdateDocDetail(clsVariable, docData, indexInList, materialID, addAmount, _
                                                   materialUnitLargeID, pricePerUnitBeforeMark, markUp, _
                                                   materialPricePerUnit, discountAmount, discountPercent, materialVATType, supplierMaterialCode, _
                                                   deliveryCost, deliveryCost2, _
                                                   extraValue1, extraValue2, extraValue3, extraValue4, extraValue5, _
                                                   extraText1, extraText2, extraText3, extraText4, extraText5, _
                                                   resultText)
    End Function

    Public Function AddDocDetailForTransferWithCost(ByRef docData As Document_Data, _
                                                            ByVal materialID As Integer, ByVal addAmount As Decimal, _
                                                            ByVal materialUnitLargeID As Integer, _
                                                            ByVal pricePerUnitBeforeMark As Decimal, _
                                                            ByVal markUp As Decimal, _
                                                            ByVal discountAmount As Decimal, _
                                                            ByVal discountPercent As Decimal, _
                                                            ByVal materialVATType As Integer, _
                                                            ByRef resultText As String) As Boolean
        ' Short transfer-with-cost add: forwards to the short update with indexInList -1.
        ' Supplier, delivery and extra fields are left out.
        Return UpdateDocDetailForTransferWithCost(docData, -1, materialID, addAmount, materialUnitLargeID, _
                                                  pricePerUnitBeforeMark, markUp, _
                                                  discountAmount, discountPercent, _
                                                  materialVATType, resultText)
    End Function


    Public Function UpdateDocDetailForTransferWithCost(ByRef docData As Document_Data, ByVal indexInList As Integer, _
                                          ByVal materialID As Integer, ByVal addAmount As Decimal, _
                                          ByVal materialUnitLargeID As Integer, _
                                          ByVal pricePerUnitBeforeMark As Decimal, ByVal markUp As Decimal, _
                                         ByVal discountAmount As Decimal, ByVal discountPercent As Decimal, _
                                         ByVal materialVATType As Integer, ByRef resultText As String) As Boolean
        Dim materialPricePerUnit As Decimal

        ' Same markup rule as the full update overload, repeated here and in the
        ' AddMaterialInDocDetail version. A change to the formula has to be made in all three
        ' places.
        If markUp = 0 Then
            materialPricePerUnit = pricePerUnitBeforeMark
        Else
            materialPricePerUnit = (pricePerUnitBeforeMark * (100 + markUp)) / 100
        End If

        ' Short AddOrUpdateDocDetail overload carrying the base price, markup and computed price.
        ' Supplier, delivery and extra fields are not passed.
        Return DocumentModule.AddOrUpdateDocDetail(clsVariable, docData, indexInList, materialID, addAmount,
                                                   materialUnitLargeID, pricePerUnitBeforeMark, markUp, _
                                                   materialPricePerUnit, _
                                                   discountAmount, discountPercent, _
                                                   materialVATType, resultText)
    End Function


    ''' <summary>
    ''' AddMaterialInDocDetail version of transfer with cost. It computes the same marked-up price
    ''' and also returns the row index and whether a new row was added.
    ''' </summary>
    Public Function AddMaterialInDocDetailForTransferWithCost(ByRef docData As Document_Data, _
                                                   ByVal materialID As Integer, ByVal addAmount As Decimal, ByVal materialUnitLargeID As Integer, _
                                    ByVal pricePerUnitBeforeMark As Decimal, ByVal markUp As Decimal, _
                                    ByVal discountAmount As Decimal, ByVal discountPercent As Decimal, _
                                    ByVal materialVATType As Integer, ByVal supplierMaterialCode As String, _
                                    ByVal deliveryCost As Decimal, ByVal deliveryCost2 As Decimal, _
                                    ByVal extraValue1 As Decimal, ByVal extraValue2 As Decimal, _
                                    ByVal extraValue3 As Decimal, ByVal extraValue4 As Decimal, ByVal extraValue5 As Decimal, _
                                    ByVal extraText1 As String, ByVal extraText2 As String, _
                                    ByVal extraText3 As String, ByVal extraText4 As String, ByVal extraText5 As String, _
                                    ByRef returnIndexInList As Integer, ByRef isAddNewData As Boolean, ByRef resultText As String) As Boolean
        Dim materialPricePerUnit As Decimal

        ' Third copy of the markup rule; keep it in step with the two update overloads above.
        If markUp = 0 Then
            materialPricePerUnit = pricePerUnitBeforeMark
        Else
            materialPricePerUnit = (pricePerUnitBeforeMark * (100 + markUp)) / 100
        End If

        Return DocumentModule.AddMaterialInDocDetail(clsVariable, _
                                               docData, materialID, addAmount, materialUnitLargeID, _
                                                         pricePerUnitBeforeMark, markUp, materialPricePerUnit, _
                                                         discountAmount, discountPercent, materialVATType, supplierMaterialCode, _
                                                   deliveryCost, deliveryCost2, _
                                                   extraValue1, _
                                                   extraValue2, _
                                                   extraValue3, _
                                                   extraValue4, _
                                                   extraValue5, _
                                                   extraText1, _
                                                   extraText2, _
                                                   extraText3, _
                                                   extraText4, _
                                                   extraText5, returnIndexInList, isAddNewData, resultText)
    End Function

    Public Function AddMaterialInDocDetailForTransferWithCost(ByRef docData As Document_Data, _
                                   ByVal materialID As Integer, ByVal addAmount As Decimal, ByVal materialUnitLargeID As Integer, _
                                   ByVal pricePerUnitBeforeMark As Decimal, ByVal markUp As Decimal, _
                                   ByVal discountAmount As Decimal, ByVal discountPercent As Decimal, _
                                   ByVal materialVATType As Integer, _
                                   ByRef returnIndexInList As Integer, ByRef isAddNewData As Boolean, ByRef resultText As String) As Boolean

        ' Fills the supplier, delivery and extra fields with the shared defaults ("", -1, zeros,
        ' empty texts), keeping the caller's pricing and markup.
        Return AddMaterialInDocDetailForTransferWithCost(docData, materialID, addAmount, materialUnitLargeID, _
                                                         pricePerUnitBeforeMark, markUp, discountAmount, discountPercent, _
                                                         materialVATType, _
                                                         "", -1, 0, 0, 0, _
                                                         0, 0, 0, "", "", "", "", "", returnIndexInList, isAddNewData, resultText)

    End Function


    ''' <summary>
    ''' Computes a line total from amount, unit price, discount and VAT type without touching any
    ''' document or the database. The discount is either a percentage capped at 100 or a fixed
    ''' amount that cannot push the total below 0. Only materialVATType 2 changes the discounted
    ''' total, stripping the VAT it contains by using clsVariable.DefaultShopVAT. Any other value
    ''' leaves the total as it is.
    ''' </summary>
    Public Function CalculateMaterialTotalPrice(ByVal materialAmount As Decimal, ByVal materialPricePerUnit As Decimal, _
                                                    ByVal materialDiscount As Decimal, ByVal isDiscountPercent As Boolean, ByVal materialVATType As Integer) As Decimal
        Dim materialTotalPrice As Decimal = materialAmount * materialPricePerUnit

        If isDiscountPercent = True Then
            ' Only the upper end is capped: a 120 percent discount on 150 becomes 100 percent and
            ' yields 0. A negative percentage passes through and raises the total; for example,
            ' -10 percent turns 150 into 165.
            If materialDiscount > 100 Then
                materialDiscount = 100
            End If
            ' Example: amount 3 at price 50 gives 150, and a 10 percent discount takes off 15,
            ' leaving 135.
            materialTotalPrice = materialTotalPrice - ((materialTotalPrice * materialDiscount) / 100)
        Else
            ' A fixed discount equal to or larger than the total gives 0 rather than a negative
            ' amount. 150 with 200 off becomes 0, and 150 with 40 off becomes 110.
            If materialTotalPrice > materialDiscount Then
                materialTotalPrice = materialTotalPrice - materialDiscount
            Else
                materialTotalPrice = 0
            End If
        End If


        ' Treats the total as VAT-inclusive and removes the VAT part. With DefaultShopVAT 7, a
        ' total of 107 becomes 107 - 107 * 7 / 107 = 100. The rate is read from clsVariable at
        ' call time.
        If materialVATType = 2 Then
            materialTotalPrice = materialTotalPrice - ((materialTotalPrice * clsVariable.DefaultShopVAT) / (100 + clsVariable.DefaultShopVAT))
        End If

        Return materialTotalPrice
    End Function

    ''' <summary>
    ''' Looks up the material with the chosen large unit and builds the result from the first
    ''' returned row. It takes the small-unit ID, name and ratio plus SelectUnitID and the
    ''' large-unit name and ratio. When the query returns no rows, it returns a placeholder instead
    ''' of Nothing: IDs -1, empty names and ratios 1. Callers should therefore check the IDs.
    ''' </summary>
    Public Function GetMaterialUnitNameDetail(ByVal materialID As Integer, ByVal unitLargeID As Integer) As MaterialUnitForDocDetail_Data
        Dim dt As DataTable = MaterialSQL.GetMaterialDetailAndUnitRatio(clsVariable.DocDBUtil, clsVariable.DocConn, materialID, unitLargeID, True)

        If dt.Rows.Count = 0 Then
            Return MaterialUnitForDocDetail_Data.NewMaterialUnit(-1, "", 1, -1, "", 1, 1, 0, 0, 0, 0, Nothing)
        Else
            ' The large-unit ID in the result is the SelectUnitID column from the query, not the
            ' unitLargeID argument.
            Return MaterialUnitForDocDetail_Data.NewMaterialUnit(CInt(dt.Rows(0)("UnitSmallID")), CStr(dt.Rows(0)("UnitSmallName")), CDec(dt.Rows(0)("UnitSmallRatio")), _
                                                            CInt(dt.Rows(0)("SelectUnitID")), CStr(dt.Rows(0)("UnitLargeName")), CDec(dt.Rows(0)("UnitLargeRatio")), 1, _
                                                            0, 0, 0, 0, Nothing)
        End If
    End Function

    ''' <summary>
    ''' Builds the unit choices for adding or editing a row of an existing document. It passes the
    ''' document's detail list, form, type, date and target inventory, plus the type property's
    ''' UseDefaultPriceType, so MaterialModule has the full document context. editDocDetailID and
    ''' notIncludeUnitAlreadyAdd are passed through unchanged.
    ''' </summary>
    Public Function GetMaterialUnitNameForAddUpdateDocDetail(ByVal docData As Document_Data, _
                                                                 ByVal editDocDetailID As Integer _
                                                                 , ByVal materialID As Integer, ByVal notIncludeUnitAlreadyAdd As Boolean, ByVal invID As Integer) As List(Of MaterialUnitForDocDetail_Data)

        Return MaterialModule.Material_MaterialUnitNameForAddUpdateDocDetail(clsVariable, _
                                                             docData.DocDetailList, _
                                                             editDocDetailID, _
                                                             docData.DocumentForm, _
                                                             docData.DocumentType, _
                                                             docData.DocumentDate, _
                                                             materialID, _
                                                             notIncludeUnitAlreadyAdd, _
                                                             invID, _
                                                             docData.DocumentToInventoryID, _
                                                             docData.DocumentTypeProperty.UseDefaultPriceType)

    End Function

    ''' <summary>
    ''' Template counterpart of the document version. It uses today's date from the server in place
    ''' of a document date. invID fills both the inventory argument and the target-inventory
    ''' argument, which the document version takes from DocumentToInventoryID.
    ''' </summary>
    Public Function GetMaterialUnitNameForAddUpdateDocDetail(ByVal docTempData As DocumentTemplate_Data, _
                                                                 ByVal editDocDetailID As Integer _
                                                                 , ByVal materialID As Integer, ByVal notIncludeUnitAlreadyAdd As Boolean, ByVal invID As Integer) As List(Of MaterialUnitForDocDetail_Data)
        ' The time comes from the database connection rather than the local clock, and .Date drops
        ' the time part so only the calendar day is passed on.
        Dim currentDate As Date = GetServerCurrentDateTime(clsVariable.DocDBUtil, clsVariable.DocConn).Date

        Return MaterialModule.Material_MaterialUnitNameForAddUpdateDocDetail(clsVariable, _
                                                             docTempData.TemplateDetailList, _
                                                             editDocDetailID, _
                                                             docTempData.DocumentForm, _
                                                             docTempData.DocumentType, _
                                                             currentDate, _
                                                             materialID, _
                                                             notIncludeUnitAlreadyAdd, _
                                                             invID, _
                                                             invID, _
                                                             docTempData.DocumentTypeProperty.UseDefaultPriceType)

    End Function

    ''' <summary>
    ''' groupOfMaterialID is a String passed to the SQL layer unchanged. The form and type ID are
    ''' first mapped to a unit-setting type by DocumentModule.ReturnDocumentTypeForUnitSetting. The
    ''' current staff ID from clsVariable is passed as text through CStr.
    ''' </summary>
    Public Function GetMaterialDisplayUnitDataTable(ByVal groupOfMaterialID As String, ByVal docForm As Document_Data.DocumentFormType, _
                                                    ByVal docTypeID As Integer, ByVal isGroupMaterialToOneUnit As Boolean, _
                                                    ByVal isGetMaterialDetail As Boolean) As DataTable
        Dim documentTypeForUnitSetting As Integer = DocumentModule.ReturnDocumentTypeForUnitSetting(docForm, docTypeID)

        Return DocumentBatchSQL.GetMaterialDisplayUnit(clsVariable.DocDBUtil, clsVariable.DocConn, groupOfMaterialID, documentTypeForUnitSetting, _
                                     isGroupMaterialToOneUnit, isGetMaterialDetail, CStr(clsVariable.DocCurrentStaffData.iStaffID))
    End Function


End Class
