' Provides the purchase-order, receive-order, transfer and request document operations of
' POSInventoryJALLABEXModule, all running against the connection, database utility, language ID,
' settings and current staff held in the shared clsVariable. The two search functions turn
' InventorySQL query rows into SearchDocumentResult_Data lists. While doing so they blank DBNull
' text columns and build the display document number from header, year, month and number. Every
' create, save, approve, cancel and finish method forwards to DocumentModule and fills its
' positional arguments with fixed patterns: -1 for no template or target, 0 for no reference, the
' same inventory as source and destination for PO and direct RO, and a trailing flag that picks
' the temp table. Overloads without a staff ID use clsVariable's current staff, and results return
' through a Boolean with resultText, or through the ByRef docData.
Option Strict Off
Imports System.Data
Imports System.Data.SqlClient
Imports MySql.Data.MySqlClient
Imports POSDBSQLFront


Partial Public Class POSInventoryJALLABEXModule

#Region "Private Variable"
    
#End Region


#Region "All purchase order and Receive Order Zone"
    ''' <summary>
    ''' Search document base property. 
    ''' </summary>
    ''' <param name="searchFromPODocumentType">
    ''' 0 : Search all new request document (not send to transfer document yet.<br></br>
    ''' 1 : Search new request document that not send to purchase order document yet.<br></br>
    ''' 2 : Search new request document that not send to transfer order document yet.
    ''' </param>
    ''' <param name="selectDocumentStatus">
    ''' 0 : select all document status. <br></br>
    ''' 1 : 0 = working document<vbTab></vbTab>,
    ''' 2 : 1 = wait for approve document<vbTab></vbTab>,
    ''' 3 : 9 = cancel document<vbTab></vbTab>,
    ''' 4 : 2 = approved document
    ''' </param>
    Public Function SearchPODocumentToCreateNewRODocument(ByVal searchFromPODocumentType As Integer, ByVal selectDocumentStatus As String, ByVal startDate As Date, ByVal endDate As Date, ByVal inventoryID As String) As List(Of SearchDocumentResult_Data)
        Dim dt As DataTable
        Dim listOfResultData As New List(Of SearchDocumentResult_Data)

        Dim documentType As String

        Dim i As Integer
        Dim txtStartSearchDate As String
        Dim txtEndSearchDate As String
        Dim dueDate As Date


        ' A Date argument left at Nothing equals Date.MinValue, so this comparison detects an
        ' omitted bound. The query then receives an empty string for that bound instead of a
        ' MySQL-formatted date.
        If startDate = Nothing Then
            txtStartSearchDate = ""
        Else
            txtStartSearchDate = pRoMiSeUtil.pRoMiSeUtil.FormatDateForMySQL(startDate)
        End If

        If endDate = Nothing Then
            txtEndSearchDate = ""
        Else
            txtEndSearchDate = pRoMiSeUtil.pRoMiSeUtil.FormatDateForMySQL(endDate)
        End If


        ' The status arrives as a String and is passed unchanged. In the call it comes after
        ' inventoryID, not in parameter order. The search type selects which kind of pending
        ' request document is returned.
        dt = InventorySQL.SearchPODocumentForNewRODocument(clsVariable.DocDBUtil, clsVariable.DocConn, searchFromPODocumentType, txtStartSearchDate, txtEndSearchDate, inventoryID, selectDocumentStatus, clsVariable.DocLangID)
        ' This replaces the list created at declaration. When the query returns no rows, the
        ' caller gets an empty list rather than Nothing.
        listOfResultData = New List(Of SearchDocumentResult_Data)
        For i = 0 To dt.Rows.Count - 1
            ' Nulls are overwritten in the DataTable row itself so that the later CStr calls in
            ' the factory call read a String. CStr on DBNull.Value throws InvalidCastException.
            If IsDBNull(dt.Rows(i).Item("DocumentTypeName")) = True Then
                dt.Rows(i).Item("DocumentTypeName") = ""
            End If

            ' Option Strict Off lets the Object cell be assigned to a String here without an
            ' explicit cast.
            If IsDBNull(dt.Rows(i).Item("DocumentTypeHeader")) = False Then
                documentType = dt.Rows(i).Item("DocumentTypeHeader")
            Else
                documentType = ""
            End If

            ' The display number is built from the type header plus the row's year, month and
            ' number, shaped by the configured year setting type. These three columns are not
            ' null-checked, so every row must carry them.
            documentType = pRoMiSeUtil.pRoMiSeUtil.GetDocumentHeader(documentType, CInt(dt.Rows(i).Item("DocumentYear")), CInt(dt.Rows(i).Item("DocumentMonth")), dt.Rows(i).Item("DocumentNumber"), clsVariable.DocYearSettingType)
            ' The template code is merged into the number only when the setting is on. A null code
            ' is first blanked so the helper receives a String.
            If clsVariable.IsDisplayTemplateCodeInDocumentNumber = True Then
                If IsDBNull(dt.Rows(i).Item("TemplateCode")) = True Then
                    dt.Rows(i).Item("TemplateCode") = ""
                End If
                documentType = pRoMiSeUtil.pRoMiSeUtil.SetTemplateCodeToDocumentNumber(documentType, dt.Rows(i).Item("TemplateCode"))
            End If

            If IsDBNull(dt.Rows(i).Item("VendorCode")) = True Then
                dt.Rows(i).Item("VendorCode") = ""
            End If

            If IsDBNull(dt.Rows(i).Item("VendorName")) = True Then
                dt.Rows(i).Item("VendorName") = ""
            End If

            If IsDBNull(dt.Rows(i).Item("Remark")) = True Then
                dt.Rows(i).Item("Remark") = ""
            End If

            If IsDBNull(dt.Rows(i).Item("InvoiceRef")) = True Then
                dt.Rows(i).Item("InvoiceRef") = ""
            End If

            ' A missing due date becomes Nothing (Date.MinValue) in the result, so consumers can
            ' test it with = Nothing, the same way this method tests its own date arguments.
            If IsDBNull(dt.Rows(i).Item("DueDate")) = False Then
                dueDate = CDate(dt.Rows(i).Item("DueDate"))
            Else
                dueDate = Nothing
            End If


            ' The factory is positional. The search type fills the fifth slot, the formatted
            ' number the fourteenth and the due date the thirteenth. Slots this search does not
            ' supply get 0, "" or CStr(0), which is the text "0". VendorID, VendorGroupID,
            ' VendorShopID, ProductLevelID and ProductLevelName are converted without null checks,
            ' so rows must carry them.
            listOfResultData.Add(SearchDocumentResult_Data.NewSearchDocumentResult( _
                                 CInt(dt.Rows(i).Item("DocumentID")), _
                                 CInt(dt.Rows(i).Item("ShopID")), _
                                 CInt(dt.Rows(i).Item("DocumentStatus")), _
                                 0, _
                                 searchFromPODocumentType, _
                                 CStr(dt.Rows(i).Item("DocumentTypeName")), _
                                 0, _
                                 0, _
                                 0, _
                                 0, _
                                 "", _
                                 CDate(dt.Rows(i).Item("DocumentDate")), _
                                 dueDate, _
                                 documentType, _
                                 "", _
                                 CInt(dt.Rows(i).Item("ProductLevelID")), _
                                 CStr(dt.Rows(i).Item("ProductLevelName")), _
                                 CStr(0), _
                                 "", _
                                 0, _
                                 "", _
                                 CStr(dt.Rows(i).Item("Remark")), _
                                 CStr(dt.Rows(i).Item("InvoiceRef")), _
                                 CInt(dt.Rows(i).Item("VendorID")), _
                                 CInt(dt.Rows(i).Item("VendorGroupID")), _
                                 CInt(dt.Rows(i).Item("VendorShopID")), _
                                 CStr(dt.Rows(i).Item("VendorCode")), _
                                 CStr(dt.Rows(i).Item("VendorName")), _
                                 0, _
                                 0))
        Next

        Return listOfResultData

    End Function

    ''' <summary>
    ''' Search document base property. 
    ''' </summary>
    ''' <param name="searchDocumentType">
    ''' Const_Document_Type_Value_All = -1<br></br>
    ''' Const_Document_Type_Value_Request = 0<br></br>
    ''' Const_Document_Type_Value_Transfer = 1<br></br>
    ''' Const_Document_Type_Value_DamageOut = 4<br></br>
    ''' Const_Document_Type_Value_PO = 5<br></br>
    ''' Const_Document_Type_Value_RO = 6
    ''' </param>
    Public Function SearchTransferDocumenToCreateRODocument(ByVal searchDocumentType As Integer, ByVal documentStatus As Integer, ByVal startDate As Date, ByVal endDate As Date, ByVal searchInvID As String, ByVal searchToInvID As String) As List(Of SearchDocumentResult_Data)
        ' This holds the form family (PO, RO, Transfer and so on) resolved from the numeric search
        ' type. The query needs the form alongside the raw type.
        Dim documentForm As Document_Data.DocumentFormType
        Dim dt As DataTable

        Dim listOfResultData As New List(Of SearchDocumentResult_Data)

        Dim documentType As String
        Dim toInvName As String

        Dim i As Integer
        Dim txtStartSearchDate As String
        Dim txtEndSearchDate As String


        If startDate = Nothing Then
            txtStartSearchDate = ""
        Else
            txtStartSearchDate = pRoMiSeUtil.pRoMiSeUtil.FormatDateForMySQL(startDate)
        End If

        If endDate = Nothing Then
            txtEndSearchDate = ""
        Else
            txtEndSearchDate = pRoMiSeUtil.pRoMiSeUtil.FormatDateForMySQL(endDate)
        End If

        'searchDocumentType as document type text such as "1,2,3"
        documentForm = Document_Data.GetDocumentFrom(clsVariable.DocDBUtil, clsVariable.DocConn, searchDocumentType, New DocumentTypeProperty_Data)

        ' The numeric type is sent both as the resolved form and as text, for example -1 becomes
        ' "-1". The trailing False, False, False, "", -1, -1 are fixed for this search. The status
        ' here is an Integer, unlike the String status of the PO search.
        dt = InventorySQL.SearchTransferOrRequestDocument(clsVariable.DocDBUtil, clsVariable.DocConn, documentForm, CStr(searchDocumentType), txtStartSearchDate, txtEndSearchDate, documentStatus, searchInvID, searchToInvID, clsVariable.DocLangID, False, False, False, "", -1, -1)
        listOfResultData = New List(Of SearchDocumentResult_Data)
        For i = 0 To dt.Rows.Count - 1
            If IsDBNull(dt.Rows(i).Item("DocumentTypeName")) = True Then
                dt.Rows(i).Item("DocumentTypeName") = ""
            End If

            If IsDBNull(dt.Rows(i).Item("DocumentTypeHeader")) = False Then
                documentType = dt.Rows(i).Item("DocumentTypeHeader")
            Else
                documentType = ""
            End If

            documentType = pRoMiSeUtil.pRoMiSeUtil.GetDocumentHeader(documentType, CInt(dt.Rows(i).Item("DocumentYear")), CInt(dt.Rows(i).Item("DocumentMonth")), dt.Rows(i).Item("DocumentNumber"), clsVariable.DocYearSettingType)
            If clsVariable.IsDisplayTemplateCodeInDocumentNumber = True Then
                If IsDBNull(dt.Rows(i).Item("TemplateCode")) = True Then
                    dt.Rows(i).Item("TemplateCode") = ""
                End If
                documentType = pRoMiSeUtil.pRoMiSeUtil.SetTemplateCodeToDocumentNumber(documentType, dt.Rows(i).Item("TemplateCode"))
            End If

            ' A missing target inventory name is shown as "-" rather than an empty string, so list
            ' displays show a visible placeholder for documents without a destination.
            If IsDBNull(dt.Rows(i).Item("ToInventoryName")) = False Then
                toInvName = CStr(dt.Rows(i).Item("ToInventoryName"))
            Else
                toInvName = "-"
            End If

            If IsDBNull(dt.Rows(i).Item("Remark")) = True Then
                dt.Rows(i).Item("Remark") = ""
            End If

            If IsDBNull(dt.Rows(i).Item("InvoiceRef")) = True Then
                dt.Rows(i).Item("InvoiceRef") = ""
            End If


            ' This mirrors the PO search mapping with these differences. ReceiveBy fills the
            ' fourth slot, the due-date slot is Nothing, ToInvID and its name fill slots eighteen
            ' and nineteen, and vendor code and name stay empty even though the vendor IDs are
            ' read.
            listOfResultData.Add(SearchDocumentResult_Data.NewSearchDocumentResult( _
                                 CInt(dt.Rows(i).Item("DocumentID")), _
                                 CInt(dt.Rows(i).Item("ShopID")), _
                                 CInt(dt.Rows(i).Item("DocumentStatus")), _
                                 CInt(dt.Rows(i).Item("ReceiveBy")), _
                                 searchDocumentType, _
                                 CStr(dt.Rows(i).Item("DocumentTypeName")), _
                                 0, _
                                 0, _
                                 0, _
                                 0, _
                                 "", _
                                 CDate(dt.Rows(i).Item("DocumentDate")), _
                                 Nothing, _
                                 documentType, _
                                 "", _
                                 CInt(dt.Rows(i).Item("ProductLevelID")), _
                                 CStr(dt.Rows(i).Item("ProductLevelName")), _
                                 CStr(dt.Rows(i).Item("ToInvID")), _
                                 toInvName, _
                                 0, _
                                 "", _
                                 CStr(dt.Rows(i).Item("Remark")), _
                                 CStr(dt.Rows(i).Item("InvoiceRef")), _
                                 CInt(dt.Rows(i).Item("VendorID")), _
                                 CInt(dt.Rows(i).Item("VendorGroupID")), _
                                 CInt(dt.Rows(i).Item("VendorShopID")), _
                                 "", _
                                 "", _
                                 0, _
                                 0))
        Next

        Return listOfResultData

    End Function

    ''' <summary>
    ''' The code and name come back through the ByRef arguments filled by InventorySQL. The integer
    ''' ID is converted to text for that call.
    ''' </summary>
    Public Sub GetInventoryCodeAndName(ByVal inventoryID As Integer, ByRef inventoryCode As String, ByRef inventoryName As String)
        InventorySQL.GetInventoryCodeAndName(clsVariable.DocDBUtil, clsVariable.DocConn, CStr(inventoryID), inventoryCode, inventoryName)
    End Sub

    ''' <summary>
    ''' Result is 
    ''' 0 column = Name
    ''' 1 column = Address
    ''' 2 column = Telephone
    ''' 3 column = Receipt recommend text (If receipt text for ProductLevel mode in shop_company table. If receipt text for InventoryMode is in inventory table.)
    ''' </summary>
    Public Function GetCompanyNameAndAddress(ByVal inventoryID As Integer) As DataTable
        ' The lookup is localized with clsVariable.DocLangID. Callers index the returned table by
        ' the column order given in the summary.
        Return InventorySQL.GetCompanyProfileAndAddress(clsVariable.DocDBUtil, clsVariable.DocConn, inventoryID, clsVariable.DocLangID)
    End Function

    ''' <summary>
    ''' Positions four to six of CreateNewDocument take the target inventory, template ID and
    ''' template shop, as the template overload shows. Here all three are -1, so the new request has
    ''' no target or template. A Nothing date leaves the document date to CreateNewDocument.
    ''' </summary>
    Public Function NewRequestDocument(ByVal documentTypeID As Integer, ByVal inventoryID As Integer, ByRef docData As Document_Data, ByRef resultText As String) As Boolean
        Return DocumentModule.CreateNewDocument(clsVariable, documentTypeID, inventoryID, -1, -1, -1, False, 0, 0, 0, 0, Nothing, docData, resultText)
    End Function

    ''' <summary>
    ''' This fills the target, template, refill flag and date slots that NewRequestDocument leaves
    ''' at -1, False or Nothing.
    ''' </summary>
    Public Function NewRequestDocumentFromTemplate(ByVal documentTypeID As Integer, ByVal inventoryID As Integer, ByVal toInventoryID As Integer, ByVal documentDate As Date, ByVal templateID As Integer, ByVal templateShopID As Integer, ByVal useForRefillStock As Boolean, ByRef docData As Document_Data, ByRef resultText As String) As Boolean
        Return DocumentModule.CreateNewDocument(clsVariable, documentTypeID, inventoryID, toInventoryID, templateID, templateShopID, useForRefillStock, 0, 0, 0, 0, documentDate, docData, resultText)
    End Function

    ''' <summary>
    ''' PO and direct RO documents use the same inventory as both source and destination, with no
    ''' template and no reference document.
    ''' </summary>
    Public Function NewPODirectRODocument(ByVal documentTypeID As Integer, ByVal inventoryID As Integer, ByRef docData As Document_Data, ByRef resultText As String) As Boolean
        Return DocumentModule.CreateNewDocument(clsVariable, documentTypeID, inventoryID, inventoryID, -1, -1, False, 0, 0, 0, 0, Nothing, docData, resultText)
    End Function

    Public Function NewPODirectRODocumentFromTemplate(ByVal documentTypeID As Integer, ByVal inventoryID As Integer, ByVal documentDate As Date, ByVal templateID As Integer, ByVal templateShopID As Integer, ByRef docData As Document_Data, ByRef resultText As String) As Boolean
        ' This is the template variant of NewPODirectRODocument. The inventory is still duplicated
        ' into the target slot, and the caller's date is used.
        Return DocumentModule.CreateNewDocument(clsVariable, documentTypeID, inventoryID, inventoryID, templateID, templateShopID, False, 0, 0, 0, 0, documentDate, docData, resultText)
    End Function

    Public Function NewOtherDocument(ByVal documentTypeID As Integer, ByVal invID As Integer, ByVal toInvID As Integer, ByVal referFromDocID As Integer, ByVal referFromDocShopID As Integer, ByVal docDate As Date, _
                                     ByRef docData As Document_Data, ByRef resultText As String) As Boolean
        ' Positions eight and nine carry the referring document's ID and shop, which every other
        ' creator leaves at 0. Template slots stay -1, and the remaining two numbers are fixed at
        ' 0.
        Return DocumentModule.CreateNewDocument(clsVariable, documentTypeID, invID, toInvID, -1, -1, False, referFromDocID, referFromDocShopID, 0, 0, docDate, docData, resultText)
    End Function

    ''' <summary>
    ''' Use to create New Document with blank item (New blank document)
    ''' </summary>
    Public Function NewTransferDocument(ByVal documentTypeID As Integer, ByVal inventoryID As Integer, ByRef docData As Document_Data, ByRef resultText As String) As Boolean
        'Use for new document to new refill document.
        Return NewTransferDocument(documentTypeID, inventoryID, 0, docData, resultText)
    End Function

    ''' <summary>
    ''' Reference slots four and five are -1 and reference status and inventory are 0, so the
    ''' transfer starts blank. Only createFromDocType reaches DocumentModule; the short overload
    ''' passes 0.
    ''' </summary>
    Public Function NewTransferDocument(ByVal documentTypeID As Integer, ByVal inventoryID As Integer, ByVal createFromDocType As Integer, ByRef docData As Document_Data, ByRef resultText As String) As Boolean
        'Use to create New Document from blank item
        Return DocumentModule.CreateNewTransferDocument(clsVariable, documentTypeID, inventoryID, -1, -1, 0, 0, 0, 0, False, createFromDocType, False, docData, resultText)
    End Function

    Public Function NewTransferDocument(ByVal documentTypeID As Integer, ByVal inventoryID As Integer, ByVal refDocumentID As Integer, ByVal refDocumentShopID As Integer, ByVal refDocumentStatus As Integer, ByVal refInventoryID As Integer, ByRef docData As Document_Data, ByRef resultText As String) As Boolean
        'Create document from PO or RO with auto difference product from Inventory GL_Code. (Ex. PO 2 > Stock 1 = RO 1)
        Dim createFromDocType As Integer
        Dim dt As DataTable

        ' The reference document is read only to learn its type. Rows(0) is accessed without a
        ' count check, so refDocumentID and refDocumentShopID must identify an existing document.
        dt = InventorySQL.GetDocument(clsVariable.DocDBUtil, clsVariable.DocConn, refDocumentID, refDocumentShopID, clsVariable.DocLangID)

        ' The reference form is mapped to a creation code: PO gives 17, RO gives 55, and any other
        ' form gives 0. The code goes in the createFromDocType slot of CreateNewTransferDocument.
        Select Case Document_Data.GetDocumentFrom(clsVariable.DocDBUtil, clsVariable.DocConn, CInt(dt.Rows(0).Item("DocumentTypeID")), New DocumentTypeProperty_Data)
            Case Document_Data.DocumentFormType.Form_PO
                createFromDocType = 17
            Case Document_Data.DocumentFormType.Form_RO
                createFromDocType = 55
            Case Else
                createFromDocType = 0
        End Select

        ' Here slots four and five carry the reference document, and the template flag is False.
        ' The same two slots hold the template IDs when NewTransferDocumentFromTemplate passes
        ' True.
        Return DocumentModule.CreateNewTransferDocument(clsVariable, documentTypeID, inventoryID, refDocumentID, refDocumentShopID, 0, 0, refDocumentStatus, refInventoryID, False, createFromDocType, False, docData, resultText)
    End Function

    Public Function NewTransferDocumentFromTemplate(ByVal documentTypeID As Integer, ByVal inventoryID As Integer, ByVal templateID As Integer, ByVal templateShopID As Integer, ByRef docData As Document_Data, ByRef resultText As String) As Boolean
        ' The True argument makes slots four and five mean template ID and template shop instead
        ' of a reference document. Reference status, reference inventory and createFromDocType
        ' stay 0.
        Return DocumentModule.CreateNewTransferDocument(clsVariable, documentTypeID, inventoryID, templateID, templateShopID, 0, 0, 0, 0, True, 0, False, docData, resultText)
    End Function

    Public Function NewRODocumentFromPO(ByVal roDocumentTypeID As Integer, ByVal refDocumentID As Integer, ByVal refDocumentShopID As Integer, ByVal refDocumentStatus As Integer, ByVal inventoryID As Integer, ByRef docData As Document_Data, ByRef resultText As String) As Boolean
        ' The source form is fixed to Form_PO, so callers only supply the PO's identity and
        ' status. The False flag is fixed for this path.
        Return DocumentModule.CreateNewRODocumentFromPO(clsVariable, roDocumentTypeID, refDocumentID, refDocumentShopID, refDocumentStatus, Document_Data.DocumentFormType.Form_PO, inventoryID, False, docData, resultText)
    End Function

    Public Function NewRODocumentFromTransfer(ByVal roDocumentTypeID As Integer, ByVal refDocumentID As Integer, ByVal refDocumentShopID As Integer, ByVal refDocumentStatus As Integer, ByVal inventoryID As Integer, ByVal fromInventoryID As Integer, ByRef docData As Document_Data, ByRef resultText As String) As Boolean
        ' Unlike the PO path, the source inventory of the transfer is passed, so the RO knows both
        ' the receiving and the sending inventory.
        Return DocumentModule.CreateNewRODocumentFromTransfer(clsVariable, roDocumentTypeID, refDocumentID, refDocumentShopID, refDocumentStatus, inventoryID, fromInventoryID, docData, resultText)
    End Function


    ''' <summary>
    ''' Call from Purchase Order Document (PO) Form.
    ''' </summary>
    Public Function SavePODocumentDataIntoDB(ByRef docData As Document_Data, ByVal inventoryID As Integer, ByVal documentDate As Date, ByVal termOfPayment As Integer, ByVal creditDay As Integer, ByVal dueDate As Date, ByVal vendorID As Integer _
                                             , ByVal vendorGroupID As Integer, ByVal vendorGroupShopID As Integer, ByVal documentNote As String, ByVal invoiceReference As String, ByRef resultText As String) As Boolean
        ' The PO's inventory is passed as both source and destination. Payment term, credit days
        ' and due date are forwarded as given. The final False writes to the regular document
        ' tables; the TempDocument_ variants differ only by passing True.
        Return DocumentModule.SaveDocumentDataIntoDB(clsVariable, docData, inventoryID, inventoryID, documentDate, termOfPayment, creditDay, dueDate, vendorID, vendorGroupID, vendorGroupShopID, documentNote, invoiceReference, False, resultText)
    End Function

    Public Function SaveDirectRODocumentDataIntoDB(ByRef docData As Document_Data, ByVal inventoryID As Integer, ByVal documentDate As Date, _
                                         ByVal vendorID As Integer, ByVal vendorGroupID As Integer, ByVal vendorGroupShopID As Integer, ByVal documentNote As String, ByVal invoiceReference As String, ByRef resultText As String) As Boolean
        ' Direct RO has no payment terms. Term and credit are 0 and the due date is Nothing, while
        ' the vendor fields are kept.
        Return DocumentModule.SaveDocumentDataIntoDB(clsVariable, docData, inventoryID, inventoryID, documentDate, 0, 0, Nothing, vendorID, vendorGroupID, vendorGroupShopID, documentNote, invoiceReference, False, resultText)
    End Function


    ''' <summary>
    ''' Save into Temp document table.
    ''' Call from Purchase Order Document (PO) Form.
    ''' </summary>
    Public Function TempDocument_SavePODocumentDataIntoDB(ByRef docData As Document_Data, ByVal inventoryID As Integer, ByVal documentDate As Date, ByVal termOfPayment As Integer, ByVal creditDay As Integer, ByVal dueDate As Date, ByVal vendorID As Integer _
                                             , ByVal vendorGroupID As Integer, ByVal vendorGroupShopID As Integer, ByVal documentNote As String, ByVal invoiceReference As String, ByRef resultText As String) As Boolean
        ' This is identical to SavePODocumentDataIntoDB except for the True flag, which directs
        ' the save to the temp document table.
        Return DocumentModule.SaveDocumentDataIntoDB(clsVariable, docData, inventoryID, inventoryID, documentDate, termOfPayment, creditDay, dueDate, vendorID, vendorGroupID, vendorGroupShopID, documentNote, invoiceReference, True, resultText)
    End Function

    ''' <summary>
    ''' Save into Temp document table.
    ''' Call from Direct Receive Order Document Form.
    ''' </summary>
    Public Function TempDocument_SaveDirectRODocumentDataIntoDB(ByRef docData As Document_Data, ByVal inventoryID As Integer, ByVal documentDate As Date, _
                                         ByVal vendorID As Integer, ByVal vendorGroupID As Integer, ByVal vendorGroupShopID As Integer, ByVal documentNote As String, ByVal invoiceReference As String, ByRef resultText As String) As Boolean
        ' This is identical to SaveDirectRODocumentDataIntoDB except for the True flag selecting
        ' the temp table.
        Return DocumentModule.SaveDocumentDataIntoDB(clsVariable, docData, inventoryID, inventoryID, documentDate, 0, 0, Nothing, vendorID, vendorGroupID, vendorGroupShopID, documentNote, invoiceReference, True, resultText)
    End Function

    ''' <summary>
    ''' call from Transfer Document Form and Request Document Form.
    ''' </summary>
    ''' <remarks>
    ''' Record Inventory ID from value of template inventory. 
    ''' If template inventory is 0, inventory header text box is blank so inventory id = 0.
    ''' If template inventory is 1, inventory header textbox is blank so inventory id = 0;
    ''' </remarks>
    Public Function SaveTransferOrRequestDocumentDataIntoDB(ByRef docData As Document_Data, ByVal inventoryID As Integer, ByVal toInventoryID As Integer, ByVal documentDate As Date, ByVal documentNote As String, ByVal deliveryDate As Date, ByVal invoiceReference As String, ByRef resultText As String) As Boolean

        ' Source and destination must differ, and the check runs before any database work. For
        ' example, 3 and 3 return False with this message. Per the remarks, two blank inventories
        ' are both 0 and are rejected the same way.
        If inventoryID = toInventoryID Then
            resultText = "Can not select same inventory."
            Return False
        Else
            ' For transfers and requests, the delivery date occupies the due-date slot. Vendor,
            ' term and credit are all 0.
            Return DocumentModule.SaveDocumentDataIntoDB(clsVariable, docData, inventoryID, toInventoryID, documentDate, 0, 0, deliveryDate, 0, 0, 0, documentNote, invoiceReference, False, resultText)
        End If
    End Function

    ''' <summary>
    ''' Inventory comes from docData, not from the caller, so the RO keeps the inventory set when it
    ''' was created from the transfer. Vendor slots are passed as 0.
    ''' </summary>
    Public Function SaveROFromTransferDocumentDataIntoDB(ByRef docData As Document_Data, ByVal documentDate As Date, ByVal documentNote As String, ByVal invoiceReference As String, ByRef resultText As String) As Boolean
        'If document type is photo copy (PhotoCopy = 1) Then Change vendor to Zero (This document type is not use vendor).
        'Auto change vendor to zero by Document_Data.
        Return DocumentModule.SaveDocumentDataIntoDB(clsVariable, docData, docData.DocumentInventoryID, docData.DocumentInventoryID, documentDate, 0, 0, Nothing, 0, 0, 0, documentNote, invoiceReference, False, resultText)
    End Function

    ''' <summary>
    ''' Unlike the transfer path, vendor ID, group and group shop are taken from docData, so the
    ''' vendor carried over from the PO is saved with the RO.
    ''' </summary>
    Public Function SaveROFromPODocumentDataIntoDB(ByRef docData As Document_Data, ByVal documentDate As Date, ByVal documentNote As String, ByVal invoiceReference As String, ByRef resultText As String) As Boolean
        'If document type is photo copy (PhotoCopy = 1) Then Change vendor to Zero (This document type is not use vendor).
        'Auto change vendor to zero by Document_Data.
        Return DocumentModule.SaveDocumentDataIntoDB(clsVariable, docData, docData.DocumentInventoryID, docData.DocumentInventoryID, documentDate, 0, 0, Nothing, docData.VendorID, docData.VendorGroupID, docData.VendorGroupShopID, documentNote, invoiceReference, False, resultText)
    End Function

    Public Function SaveInvoicePODataForRODocumentIntoDB(ByRef docData As Document_Data, ByVal PODate As Date, ByVal POTotalPriceBeforeVAT As Decimal, ByVal POTotalPriceIncludeVAT As Decimal, ByRef resultText As String) As Boolean
        ' This records the PO's date and its totals before and including VAT against the RO held
        ' in docData.
        Return DocumentModule.SaveInvoicePODataForRODocumentIntoDB(clsVariable, docData, PODate, POTotalPriceBeforeVAT, POTotalPriceIncludeVAT, resultText)
    End Function

    Public Function ChangeApproveToWorkingDocument(ByRef docData As Document_Data, ByRef resultText As String) As Boolean
        ' Without an explicit staff ID, the current staff in clsVariable is recorded as the one
        ' who reverted the approval.
        Return ChangeApproveToWorkingDocument(docData, clsVariable.DocCurrentStaffData.iStaffID, resultText)
    End Function

    Public Function ChangeApproveToWorkingDocument(ByRef docData As Document_Data, ByVal changeStaffID As Integer, ByRef resultText As String) As Boolean
        ' Reverting approval reuses DocumentModule.CancelDocument with True. CancelDocument passes
        ' False, so this flag alone separates a revert to working from a cancel.
        Return DocumentModule.CancelDocument(clsVariable, True, docData, changeStaffID, resultText)
    End Function

    Public Function CancelDocument(ByRef docData As Document_Data, ByRef resultText As String) As Boolean
        ' The current staff in clsVariable is recorded as the canceller.
        Return CancelDocument(docData, clsVariable.DocCurrentStaffData.iStaffID, resultText)
    End Function

    Public Function CancelDocument(ByRef docData As Document_Data, ByVal cancelStaffID As Integer, ByRef resultText As String) As Boolean
        Return DocumentModule.CancelDocument(clsVariable, False, docData, cancelStaffID, resultText)
    End Function

    Public Function ApprovePODocumentData(ByRef docData As Document_Data, ByRef resultText As String) As Boolean
        Return ApprovePODocumentData(docData, clsVariable.DocCurrentStaffData.iStaffID, resultText)
    End Function

    Public Function ApprovePODocumentData(ByRef docData As Document_Data, ByVal approveStaffID As Integer, ByRef resultText As String) As Boolean
        ' Direct RO documents go through the direct RO approval and use the document's own date as
        ' the approval date. All other forms use the PO approval.
        If docData.DocumentForm = Document_Data.DocumentFormType.Form_DirectRO Then
            Return ApproveDirectRODocumentData(docData, docData.DocumentDate, approveStaffID, resultText)
        Else
            Return DocumentModule.ApprovePODocumentData(clsVariable, docData, approveStaffID, resultText)
        End If
    End Function

    Public Function Document_ClearTempDocumentFromDatabase(ByRef docData As Document_Data) As Boolean
        ' Only documents with status 0 are deleted from the temp table, and other statuses are
        ' left untouched. The function returns True in every case, so callers cannot detect a
        ' failed delete from the result.
        If docData.DocumentStatus = 0 Then
            'Document in temp table only (Document status = 0).
            InventorySQL.ClearTempDoucmentFromDatabase(clsVariable.DocDBUtil, clsVariable.DocConn, docData.DocumentID, docData.DocumentShopID)
        End If
        Return True
    End Function

    Public Function Document_ExitDocument(ByRef docData As Document_Data) As Boolean
        ' Both IDs must be positive, so a document never saved with IDs is skipped. The update
        ' stamp is written with the current staff before that staff's access hold on the document
        ' is released.
        If docData.DocumentID > 0 And docData.DocumentShopID > 0 Then
            docData.SetUpdateDateForThisDocument(clsVariable.DocDBUtil, clsVariable.DocConn, clsVariable.DocCurrentStaffData.iStaffID)
            Call DocumentUtil.ReleaseCurrentAccessStaff(clsVariable, docData.DocumentID, docData.DocumentShopID)
        End If
        Return True
    End Function

    Public Function Document_CheckValidDateForApproveDocument(ByRef docData As Document_Data, ByRef newDocumentDate As Date, ByRef resultText As String) As Boolean
        ' newDocumentDate is ByRef, so DocumentModule may return an adjusted date along with the
        ' validity result and message.
        Return DocumentModule.CheckValidDocumentDateForSaveAndApprove(clsVariable, docData, newDocumentDate, resultText)
    End Function

    ''' <summary>
    ''' Get Last stock count document and return value as Last Approve Stock date.
    ''' </summary>
    Public Sub Document_GetLastStockCountDateAndApproveDate(ByVal inventoryID As Integer, ByRef lastStockDate As Date, ByRef lastApproveStockDate As Date)
        ' The last end-day document date is the return value, while the last approve date comes
        ' back through the ByRef argument filled inside the same query call.
        lastStockDate = InventorySQL.GetLastEndDayDocumentDate(clsVariable.DocDBUtil, clsVariable.DocConn, inventoryID, lastApproveStockDate)
    End Sub

    Public Function Document_GetDocumentTypeForm(ByVal docTypeID As Integer) As Document_Data.DocumentFormType
        ' A fresh DocumentTypeProperty_Data is passed only to satisfy the call. Any properties it
        ' collects are discarded, and only the form is returned.
        Return Document_Data.GetDocumentFrom(clsVariable.DocDBUtil, clsVariable.DocConn, docTypeID, New DocumentTypeProperty_Data)
    End Function

    Public Function Document_IsUseCompareForm(ByVal docTypeID As Integer) As Boolean
        Return Document_Data.IsDocumentUseCompareForm(clsVariable.DocDBUtil, clsVariable.DocConn, docTypeID)
    End Function

#Region "Approve PO Invoice"
    Public Function ApproveDirectRODocumentData(ByRef docData As Document_Data, ByVal documentDate As Date, ByRef resultText As String) As Boolean
        ' This defaults the approving staff to the current staff in clsVariable.
        Return ApproveDirectRODocumentData(docData, documentDate, clsVariable.DocCurrentStaffData.iStaffID, resultText)
    End Function

    Public Function ApproveDirectRODocumentData(ByRef docData As Document_Data, ByVal documentDate As Date, ByVal approveStaffID As Integer, ByRef resultText As String) As Boolean
        ' Approval uses the caller's documentDate rather than docData.DocumentDate.
        ' ApprovePODocumentData supplies the document's own date when it routes here.
        Return DocumentModule.ApproveDirectRODocumentData(clsVariable, docData, documentDate, approveStaffID, resultText)
    End Function

    Public Function ApproveROFromPODocumentData(ByRef docData As Document_Data, ByVal documentDate As Date, ByRef resultText As String) As Boolean
        Return ApproveROFromPODocumentData(docData, documentDate, clsVariable.DocCurrentStaffData.iStaffID, resultText)
    End Function

    Public Function ApproveROFromPODocumentData(ByRef docData As Document_Data, ByVal documentDate As Date, ByVal approveStaffID As Integer, ByRef resultText As String) As Boolean
        ' The caller's date becomes the approval date of an RO that was created from a PO.
        Return DocumentModule.ApproveROFromPODocumentData(clsVariable, docData, documentDate, approveStaffID, resultText)
    End Function

    Public Function ApproveROCreatePODocumentData(ByRef docData As Document_Data, ByVal documentDate As Date, ByRef resultText As String) As Boolean
        Return ApproveROCreatePODocumentData(docData, documentDate, clsVariable.DocCurrentStaffData.iStaffID, resultText)
    End Function

    Public Function ApproveROCreatePODocumentData(ByRef docData As Document_Data, ByVal documentDate As Date, ByVal approveStaffID As Integer, ByRef resultText As String) As Boolean
        ' This RO approval path is a separate DocumentModule routine from
        ' ApproveROFromPODocumentData, though it takes the same arguments.
        Return DocumentModule.ApproveROCreatePODocumentData(clsVariable, docData, documentDate, approveStaffID, resultText)
    End Function

    Public Function ApproveROFromTransferDocumentData(ByRef docData As Document_Data, ByVal documentDate As Date, ByRef resultText As String) As Boolean
        Return ApproveROFromTransferDocumentData(docData, documentDate, clsVariable.DocCurrentStaffData.iStaffID, resultText)
    End Function

    Public Function ApproveROFromTransferDocumentData(ByRef docData As Document_Data, ByVal documentDate As Date, ByVal approveStaffID As Integer, ByRef resultText As String) As Boolean
        ' The caller's date becomes the approval date of an RO that was created from a transfer.
        Return DocumentModule.ApproveROFromTransferDocumentData(clsVariable, docData, documentDate, approveStaffID, resultText)
    End Function

    Public Function ApproveRequestDocumentData(ByRef docData As Document_Data, ByRef resultText As String) As Boolean
        Return ApproveRequestDocumentData(docData, clsVariable.DocCurrentStaffData.iStaffID, resultText)
    End Function

    Public Function ApproveRequestDocumentData(ByRef docData As Document_Data, ByVal approveStaffID As Integer, ByRef resultText As String) As Boolean
        ' Requests and transfers share ApproveRequestTransferDocumentData with the same False
        ' flag. A request always uses its stored DocumentDate, while a transfer uses the date
        ' supplied by the caller.
        Return DocumentModule.ApproveRequestTransferDocumentData(clsVariable, docData, docData.DocumentDate, approveStaffID, False, resultText)
    End Function

    Public Function ApproveTransferDocumentData(ByRef docData As Document_Data, ByVal documentDate As Date, ByRef resultText As String) As Boolean
        Return ApproveTransferDocumentData(docData, documentDate, clsVariable.DocCurrentStaffData.iStaffID, resultText)
    End Function

    Public Function ApproveTransferDocumentData(ByRef docData As Document_Data, ByVal documentDate As Date, ByVal approveStaffID As Integer, ByRef resultText As String) As Boolean
        ' The caller-supplied date becomes the approval date, unlike the request path, which uses
        ' the stored date.
        Return DocumentModule.ApproveRequestTransferDocumentData(clsVariable, docData, documentDate, approveStaffID, False, resultText)
    End Function

    Public Function FinishPODocumentDataFromRO(ByRef docData As Document_Data, ByRef resultText As String) As Boolean
        ' Finishing a PO from its RO and finishing a request from its transfer both call the same
        ' DocumentModule routine. docData alone determines which reference is finished.
        Return DocumentModule.FinishDocumentFromReferenceDocument(clsVariable, docData, resultText)
    End Function

    Public Function FinishRequestDocumentDataFromTransfer(ByRef docData As Document_Data, ByRef resultText As String) As Boolean
        Return DocumentModule.FinishDocumentFromReferenceDocument(clsVariable, docData, resultText)
    End Function

    ''' <summary>
    ''' Check material stock amount with document date before, by use current material stock amount (Current amount in database).
    ''' </summary>
    ''' <returns>True = Material have enough for transfer. False = Material not enough for transfer</returns>
    Public Function CheckMaterialInStockEnoughForTransferDocument(ByVal docData As Document_Data, ByRef notEnoughStockDetail As List(Of MaterialTransferAndCurrentAmount_Data)) As Boolean
        Dim checkStockDate As Date

        ' When the document type dates itself at approval, stock is checked at the server's
        ' current date, with the time dropped, rather than the client clock. Otherwise the stored
        ' document date is used. For example, a transfer dated three days ago with this flag is
        ' checked against today's stock.
        If docData.DocumentTypeProperty.DocumentDateAsCurrentDateWhenApproveDate = True Then
            checkStockDate = POSUtilSQL.GetServerCurrentDateTime(clsVariable.DocDBUtil, clsVariable.DocConn).Date
        Else
            checkStockDate = docData.DocumentDate
        End If

        'Call Check stock too! (Get average price in this function too)
        Return CheckMaterialInStockEnoughForTransferDocument(docData, checkStockDate, notEnoughStockDetail)

    End Function

    Public Function CheckMaterialInStockEnoughForTransferDocument(ByVal docData As Document_Data, ByVal checkStockDate As Date, ByRef notEnoughStockDetail As List(Of MaterialTransferAndCurrentAmount_Data)) As Boolean
        Dim isAutoCreateDRO As Boolean
        Dim dt As New DataTable

        ' The list is always replaced with a new empty one, so callers receive an empty list,
        ' never Nothing, when True is returned.
        notEnoughStockDetail = New List(Of MaterialTransferAndCurrentAmount_Data)

        ' Auto-creating a direct RO applies only to Transfer and Request forms whose transfer
        ' property names an auto type other than None. Every other form checks stock without it.
        Select Case docData.DocumentForm
            Case Document_Data.DocumentFormType.Form_Transfer, Document_Data.DocumentFormType.Form_Request
                If docData.DocumentTransferProperty.AutoDROTypeWhenApproveTransfer <> DocumentTransferProperty_Data.AutoDroTypeValue.None Then
                    isAutoCreateDRO = True
                Else
                    isAutoCreateDRO = False
                End If
            Case Else
                isAutoCreateDRO = False
        End Select

        ' The check date is formatted for MySQL, and the current staff is passed for the
        ' calculation. On failure, dt comes back filled with the shortage rows; the surrounding
        ' Boolean flags are fixed for this path.
        If InventorySQL.CheckMaterialInStockAndCalculateAveragePricePerUnitForTransfer(clsVariable.DocDBUtil, clsVariable.DocConn, docData.DocumentID, docData.DocumentShopID, pRoMiSeUtil.pRoMiSeUtil.FormatDateForMySQL(checkStockDate), docData.DocumentInventoryID, clsVariable.DocCurrentStaffData.iStaffID, False, isAutoCreateDRO, True, dt) = True Then
            Return True
        Else
            ' DocumentModule converts the shortage rows into the ByRef list so the caller can show
            ' which materials lack stock.
            notEnoughStockDetail = DocumentModule.InsertNotEnoughStockMaterialIntoList(dt)
            Return False
        End If
    End Function

#End Region


#End Region


End Class
