' Holds the data classes used around inventory documents: settings for each document type in a
' transfer group, working state for building a PO from batches, prefinish material pairs,
' add/reduce document types, rows parsed from text-file imports, summary rows, amounts spread over
' several units, and edit-lock flags. GetDocumentTransferGroupProperty queries the settings for
' one document type, builds the object through the DataRow overload of
' NewDocumentTypeFromTransferGroup, then rewrites some integer codes according to the document
' form. The other classes are mostly plain holders filled by shared factory functions. Two of
' them, PODocumentFromSelectBatch_Data and DisplayAmountInEachUnitRatio_Data, keep derived values
' that the caller must refresh after editing their lists.
Imports POSTypeClass.DatabaseConfig_Data
Imports MySql.Data.MySqlClient
Imports POSInventoryLang.ProgramLanguage
Imports POSMySQL.POSControl
Imports POSMySQL.POSSQL_Form
Imports POSMySQL.POSSQL_FormSub
Imports POSMySQL.POSSQL_FormMain
Imports POSMySQL.POSExceptionControl
Imports pRoMiSeUtil.FileUtil
Imports pRoMiSeUtil.DateTimeUtil

#Region "Property of DocumentTypeFromTransferGroup_Data "
''' <summary>
''' Settings of one document type inside a transfer group. The integer fields are codes rather than
''' flags, and GetDocumentTransferGroupProperty can replace their raw values after loading.
''' </summary>
<Serializable()> _
Public Class DocumentTypeFromTransferGroup_Data
  Public DocumentTypeID As Integer
  Public DocumentTypeName As String
  ''' <summary>
  ''' GetDocumentTransferGroupProperty treats 0 here as off, stores 39 in place of a raw 1, and
  ''' keeps any other value unchanged.
  ''' </summary>
  Public AutoDROTypeWhenApproveTransfer As Integer
  Public ConvertDROToOnePOWhenApproveTransferBatch As Integer
  ''' <summary>
  ''' For the PrepareGroup form a raw value of 1 is replaced by 3 after loading, and other values
  ''' stay as read.
  ''' </summary>
  Public AutoCreateTransferBatchWhenApprovePrepareBatch As Integer
  Public PrinterNameForAutoCreateRequestBatch As String
  Public RemoveZeroAmountWhenApproveBatch As Boolean
  Public DefaultDeliveryDayForRequestDocument As Integer
  Public GroupMaterialToOneUnitWhenCreatePrepareDocument As Boolean
  Public OrderSearchDocumentToBatchBy As String
  Public RemoveMaterialInPrepareWhenRemoveDocumentFromBatch As Boolean
  Public DisplayCurrentStockInMatrix As Boolean
  Public SetMaterialCostTableWhenApproveBatch As Integer

  ''' <summary>
  ''' Copies each argument straight into a new instance with no validation or conversion. The
  ''' DataRow overload calls this at its end after it has worked out every value.
  ''' </summary>
  Public Shared Function NewDocumentTypeFromTransferGroup(ByVal docType As Integer, docTypeName As String, ByVal autoDROType As Integer, ByVal convertDROToOnePO As Integer, ByVal autoCreateTransferWhenApprovePrepareBatch As Integer, printerNameForAutoCreateRequestBatch As String, removeZeroAmount As Boolean, defaultDeliveryDay As Integer, groupMaterialToOneUnit As Boolean, orderSearchToBatchBy As String, removeMaterialInPrepareWhenRemoveDocInBatch As Boolean, displayCurrentStockInMatrix As Boolean, setMaterialCostTableWhenApproveBatch As Integer) As DocumentTypeFromTransferGroup_Data
    Dim pDocType As New DocumentTypeFromTransferGroup_Data
    pDocType.DocumentTypeID = docType
    pDocType.DocumentTypeName = docTypeName
    pDocType.AutoDROTypeWhenApproveTransfer = autoDROType
    pDocType.ConvertDROToOnePOWhenApproveTransferBatch = convertDROToOnePO
    pDocType.AutoCreateTransferBatchWhenApprovePrepareBatch = autoCreateTransferWhenApprovePrepareBatch
    pDocType.PrinterNameForAutoCreateRequestBatch = printerNameForAutoCreateRequestBatch
    pDocType.RemoveZeroAmountWhenApproveBatch = removeZeroAmount
    pDocType.DefaultDeliveryDayForRequestDocument = defaultDeliveryDay
    pDocType.GroupMaterialToOneUnitWhenCreatePrepareDocument = groupMaterialToOneUnit
    pDocType.OrderSearchDocumentToBatchBy = orderSearchToBatchBy
    pDocType.RemoveMaterialInPrepareWhenRemoveDocumentFromBatch = removeMaterialInPrepareWhenRemoveDocInBatch
    pDocType.DisplayCurrentStockInMatrix = displayCurrentStockInMatrix
    pDocType.SetMaterialCostTableWhenApproveBatch = setMaterialCostTableWhenApproveBatch
    Return pDocType
  End Function

  ''' <summary>
  ''' Builds the settings from one database row. The type ID column is chosen by docForm and the
  ''' type name is looked up in dtAllDocType. Each optional column sits in its own Try, so a missing
  ''' column, a null, or a value that cannot be converted falls back to a default. The three integer
  ''' columns read in the final return have no such fallback, so a missing column or null there
  ''' throws out of this method.
  ''' </summary>
  Public Shared Function NewDocumentTypeFromTransferGroup(rTransferData As DataRow, ByVal docForm As Document_Data.DocumentFormType, dtAllDocType As DataTable) As DocumentTypeFromTransferGroup_Data
    Dim docTypeID As Integer = 0
    Dim docTypeName As String = ""
    ' An empty dtAllDocType skips the ID as well as the name, so DocumentTypeID stays 0 even when
    ' the row has a value. The same happens for any docForm outside the four cases below.
    If dtAllDocType.Rows.Count > 0 Then
      Select Case docForm
        Case Document_Data.DocumentFormType.RequestGroup
          ' CInt on a null cell throws, so the chosen type column must hold a value.
          docTypeID = CInt(rTransferData("RequestDocumentTypeID"))
          ' The filter is built by joining the raw cell value onto the text, so ID 12 gives
          ' "DocumentTypeID = 12". Only the first match is used, and no match leaves the name
          ' empty.
          Dim requestDocTypeRow() As DataRow = dtAllDocType.Select("DocumentTypeID = " & rTransferData("RequestDocumentTypeID"))
          If requestDocTypeRow.Length > 0 Then
            docTypeName = requestDocTypeRow(0)("DocumentTypeName")
          End If
        Case Document_Data.DocumentFormType.PrepareGroup
          docTypeID = CInt(rTransferData("PrepareDocumentTypeID"))
          Dim prepareDocTypeRow() As DataRow = dtAllDocType.Select("DocumentTypeID = " & rTransferData("PrepareDocumentTypeID"))
          If prepareDocTypeRow.Length > 0 Then
            docTypeName = prepareDocTypeRow(0)("DocumentTypeName")
          End If
        Case Document_Data.DocumentFormType.TransferGroup
          docTypeID = CInt(rTransferData("TransferDocumentTypeID"))
          Dim transferDocTypeRow() As DataRow = dtAllDocType.Select("DocumentTypeID = " & rTransferData("TransferDocumentTypeID"))
          If transferDocTypeRow.Length > 0 Then
            docTypeName = transferDocTypeRow(0)("DocumentTypeName")
          End If
        Case Document_Data.DocumentFormType.ReduceTransferGroup
          docTypeID = CInt(rTransferData("ROTransferDocumentTypeID"))
          Dim roTransferDocTypeRow() As DataRow = dtAllDocType.Select("DocumentTypeID = " & rTransferData("ROTransferDocumentTypeID"))
          If roTransferDocTypeRow.Length > 0 Then
            docTypeName = roTransferDocTypeRow(0)("DocumentTypeName")
          End If
      End Select
    End If
    '---set printer name if is null---
    Dim printerNameForAutoCreateBatch As String
    ' The Catch covers a row without this column, and IsDBNull covers a null, so both give an
    ' empty printer name.
    Try
      If Not IsDBNull(rTransferData("PrinterNameForAutoCreateRequestBatch")) Then
        printerNameForAutoCreateBatch = rTransferData("PrinterNameForAutoCreateRequestBatch")
      Else
        printerNameForAutoCreateBatch = ""
      End If
    Catch ex As Exception
      printerNameForAutoCreateBatch = ""
    End Try

    Dim removeZeroAmount As Boolean
    Try
      ' Only a value equal to 1 turns this on. Other values give False, and so does any read or
      ' comparison that throws.
      If rTransferData("RemoveZeroAmountMaterialWhenApproveBatch") = 1 Then
        removeZeroAmount = True
      Else : removeZeroAmount = False
      End If
    Catch ex As Exception
      removeZeroAmount = False
    End Try
    Dim defaultDeliveryDay As Integer
    Try
      ' Falls back to 0 days when the column is missing, null or not convertible.
      defaultDeliveryDay = CInt(rTransferData("DefaultDeliveryDayForRequestDocument"))
    Catch ex As Exception
      defaultDeliveryDay = 0
    End Try
    Dim groupMaterialToOneUnit As Boolean
    Try
      ' This flag is tested the other way round: only an explicit 0 turns it off. Any other value,
      ' and any failure in the Catch, gives True, unlike the other Boolean settings here, which
      ' default to False.
      If rTransferData("GroupMaterialToOneUnitWhenCreatePrepareDocument") = 0 Then
        groupMaterialToOneUnit = False
      Else
        groupMaterialToOneUnit = True
      End If
    Catch ex As Exception
      groupMaterialToOneUnit = True
    End Try

    Dim orderSearchToBatchBy As String
    Try
      ' The column name is read exactly as OrderSearchDocumentToBachBy. A null or a missing column
      ' gives an empty string.
      If Not IsDBNull(rTransferData("OrderSearchDocumentToBachBy")) Then
        orderSearchToBatchBy = rTransferData("OrderSearchDocumentToBachBy")
      Else
        orderSearchToBatchBy = ""
      End If
    Catch ex As Exception
      orderSearchToBatchBy = ""
    End Try
    Dim removeMaterialFromPrepareWhenRemoveFromBatch As Boolean
    Try
      ' Same pattern as the other flags: 1 gives True, and anything else or any failure gives
      ' False.
      If rTransferData("RemoveMaterialFromPrepareWhenRemoveDocumentFromBatch") = 1 Then
        removeMaterialFromPrepareWhenRemoveFromBatch = True
      Else
        removeMaterialFromPrepareWhenRemoveFromBatch = False
      End If
    Catch ex As Exception
      removeMaterialFromPrepareWhenRemoveFromBatch = False
    End Try
    Dim displayCurrentStockInMatrix As Boolean
    Try
      If rTransferData("DisplayCurrentStockInMatrix") = 1 Then
        displayCurrentStockInMatrix = True
      Else
        displayCurrentStockInMatrix = False
      End If
    Catch ex As Exception
      displayCurrentStockInMatrix = False
    End Try
    Dim setMaterialCostTableWhenApproveBatch As Integer
    Try
      ' Falls back to 0 when the column is missing, null or not convertible.
      setMaterialCostTableWhenApproveBatch = CInt(rTransferData("SetMaterialCostTableWhenApproveBatch"))
    Catch ex As Exception
      setMaterialCostTableWhenApproveBatch = 0
    End Try
    ' AutoDROWhenApproveTransfer, ConvertDROToOnePOWhenApproveTransferBatch and
    ' AutoCreateTransferBatchWhenApprovePrepareBatch are converted here without a Try, so these
    ' columns must exist and be non-null.
    Return NewDocumentTypeFromTransferGroup(docTypeID, docTypeName, CInt(rTransferData("AutoDROWhenApproveTransfer")), CInt(rTransferData("ConvertDROToOnePOWhenApproveTransferBatch")), CInt(rTransferData("AutoCreateTransferBatchWhenApprovePrepareBatch")), printerNameForAutoCreateBatch, removeZeroAmount, defaultDeliveryDay, groupMaterialToOneUnit, orderSearchToBatchBy, removeMaterialFromPrepareWhenRemoveFromBatch, displayCurrentStockInMatrix, setMaterialCostTableWhenApproveBatch)
  End Function

  ''' <summary>
  ''' Loads the settings of docTypeID for docForm and returns them with some codes normalized. Only
  ''' the TransferGroup/TransferBatch and PrepareGroup forms are changed, and every other form is
  ''' returned as built from the row. For the transfer forms, any nonzero final AutoDRO code is also
  ''' written to the document log.
  ''' </summary>
  Public Shared Function GetDocumentTransferGroupProperty(ByVal dbUtil As CDBUtil, docConn As MySqlConnection, ByVal docTypeID As Integer, docForm As Document_Data.DocumentFormType, programPropertyList As Generic.List(Of pRoMiSeProgramProperty.ProgramPropertyFunction.ProgramProperty_Data)) As DocumentTypeFromTransferGroup_Data
    Dim dt As DataTable = InventorySQL.GetDocumentTypeTransferGroupProperty(dbUtil, docConn, docTypeID, docForm)
    If dt.Rows.Count = 0 Then
      ' No row gives a fresh instance: integer fields are 0, Booleans are False, strings are
      ' Nothing rather than empty, and DocumentTypeID is 0 rather than the requested ID.
      Return New DocumentTypeFromTransferGroup_Data
    End If

    ' An empty table is passed, so the type lookup is skipped: DocumentTypeName is empty and
    ' DocumentTypeID is set from the requested docTypeID afterwards.
    Dim docType As DocumentTypeFromTransferGroup_Data = NewDocumentTypeFromTransferGroup(dt.Rows(0), docForm, New DataTable)
    docType.DocumentTypeID = docTypeID

    Select Case docForm
      Case Document_Data.DocumentFormType.TransferGroup, Document_Data.DocumentFormType.TransferBatch
        Dim typeNo As Integer = docType.AutoDROTypeWhenApproveTransfer
        Dim isTransferBeDODeliverTo As Boolean
        ' Worked cases: raw 0 leaves the flag False for the program-property check below, raw 1
        ' stores 39 and sets the flag, and raw 5 keeps 5 and sets the flag.
        Select Case typeNo
          Case 0
            isTransferBeDODeliverTo = False
          Case 1
            docType.AutoDROTypeWhenApproveTransfer = 39
            isTransferBeDODeliverTo = True
          Case Else
            isTransferBeDODeliverTo = True
        End Select

        ' When the stored code is 0, program property 1 can still turn it on. Its text is a
        ' comma-separated ID list, so with "12,15" and docTypeID 15 the code becomes 39. Entries
        ' that are not numeric, such as the empty piece in "12,,15", are skipped.
        If isTransferBeDODeliverTo = False Then
          Dim xvalue As String = pRoMiSeProgramProperty.ProgramPropertyFunction.GetProgramPropertyTextValue(programPropertyList, 1, "")
          If xvalue <> "" Then
            Dim docTypeIDs() As String
            docTypeIDs = Split(xvalue, ",")
            isTransferBeDODeliverTo = False
            For i As Integer = 0 To docTypeIDs.Length - 1
              If IsNumeric(docTypeIDs(i)) = True Then
                If docType.DocumentTypeID = CInt(docTypeIDs(i)) Then
                  isTransferBeDODeliverTo = True
                  docType.AutoDROTypeWhenApproveTransfer = 39 'open depend on TransferDocTypeProperty
                End If
              End If
            Next
          End If
        End If
        ' The log message carries the final code, so it reflects both the raw-1 rewrite and a code
        ' set from the program-property list.
        If docType.AutoDROTypeWhenApproveTransfer <> 0 Then
          Dim s As String = "DocumentTypeFromTransferGroup --> AutoDROTypeWhenApproveTransfer = " & docType.AutoDROTypeWhenApproveTransfer
          InventorySQL.InsertDocumentDBLog(dbUtil, docConn, s)
        End If
      Case Document_Data.DocumentFormType.PrepareGroup
        ' Only a raw 1 is rewritten, to 3, and all other values are left as loaded.
        Select Case docType.AutoCreateTransferBatchWhenApprovePrepareBatch
          Case 1
            docType.AutoCreateTransferBatchWhenApprovePrepareBatch = 3
        End Select
    End Select

    Return docType
  End Function
End Class

#End Region

#Region "Class PODocumentFromSelectBatch_Data"
''' <summary>
''' Working state for building a PO document and a request document from selected batches. Every
''' list and document field is created on construction, so a new instance never holds Nothing in
''' them.
''' </summary>
<Serializable()> _
Public Class PODocumentFromSelectBatch_Data
  Public POBatchData As New DocumentBatch_Data
  Public SelectReferFromBatch As New List(Of DocumentBatch_Data)
  Public InventoryListInBatch As New List(Of ListInventory_Data)
  Public MaterialInMatrixList As New List(Of MaterialInBatchMatrix_Data)
  ''' <summary>
  ''' Runs parallel to MaterialInMatrixList: entry i is the position of matrix row i's material in
  ''' PODocumentData.DocDetailList, or -1 when that material is absent. The request list below
  ''' follows the same rule for RequestDocumentData.
  ''' </summary>
  Public IndexOfDocDetailInPODocument As New List(Of Integer)
  Public IndexOfDocDetailInRequestDocument As New List(Of Integer)
  Public PODocumentData As New Document_Data
  Public RequestDocumentData As New Document_Data
  Public PODisplayName As String
  Public PODocumentTypeID As Integer
  Public POFromBatchType As Integer
  Public RequestDocumentTypeID As Integer
  Public RequestInvID As Integer
  Public RequestToInvID As Integer

  ''' <summary>
  ''' Loads the PO-from-batch setup for POID. With a row, every field is copied from it, and only
  ''' PODisplayName has a null guard, so a null in any other column makes the assignment fail. With
  ''' no row, fixed fallback values are used.
  ''' </summary>
  Public Sub SetPOBatchTypeAndProperty(ByVal dbUtil As CDBUtil, ByVal docConn As MySqlConnection, POID As Integer)

    Dim dt As DataTable = InventorySQL.GetPOFromBatchProperty(dbUtil, docConn, POID)
    If dt.Rows.Count <> 0 Then
      If IsDBNull(dt.Rows(0)("PODisplayName")) Then
        ' The empty string is written back into the returned DataTable row itself before it is
        ' read.
        dt.Rows(0)("PODisplayName") = ""
      End If
      PODisplayName = dt.Rows(0)("PODisplayName")
      PODocumentTypeID = dt.Rows(0)("PODocumentTypeID")
      POFromBatchType = dt.Rows(0)("POFromBatchTYpeID")
      RequestDocumentTypeID = dt.Rows(0)("RequestDocumentTypeID")
      RequestInvID = dt.Rows(0)("RequestDocumentInventoryID")
      RequestToInvID = dt.Rows(0)("RequestDocumentToInventoryID")
    Else
      ' Fallback values used when no setup row exists for POID.
      PODisplayName = "PO From Batch"
      PODocumentTypeID = 1
      POFromBatchType = 55
      RequestDocumentTypeID = 17
      RequestInvID = 1
      RequestToInvID = 1
    End If

  End Sub

  ''' <summary>
  ''' Rebuilds both index lists from scratch. For each matrix row, in order, it searches linearly
  ''' for the first detail with the same MaterialID. For example, PO details with materials [7, 9,
  ''' 7] and matrix rows [9, 4, 7] give [1, -1, 0]. The indexes are positional, so this must be
  ''' called again after details or matrix rows are added, removed or reordered.
  ''' </summary>
  Public Sub RefreshIndexInPOAndRequestDocument()
    Dim docDetail As DocumentDetail_Data
    IndexOfDocDetailInPODocument = New List(Of Integer)
    IndexOfDocDetailInRequestDocument = New List(Of Integer)
    For Each matrixRow As MaterialInBatchMatrix_Data In MaterialInMatrixList

      ' Exit For stops at the first match, so index then equals that detail's position. Later
      ' duplicates of the same material are never indexed.
      Dim index As Integer = 0
      Dim matchMaterial As Boolean = False
      For Each docDetail In PODocumentData.DocDetailList
        If matrixRow.MaterialData.MaterialID = docDetail.MaterialID Then
          IndexOfDocDetailInPODocument.Add(index)
          matchMaterial = True
          Exit For
        Else
          index = index + 1
        End If
      Next
      If matchMaterial = False Then
        IndexOfDocDetailInPODocument.Add(-1)
      End If

      ' Both counters are reset before the request search so that it does not continue counting
      ' from the PO search.
      index = 0
      matchMaterial = False
      For Each docDetail In RequestDocumentData.DocDetailList
        If matrixRow.MaterialData.MaterialID = docDetail.MaterialID Then
          IndexOfDocDetailInRequestDocument.Add(index)
          matchMaterial = True
          Exit For
        Else
          index = index + 1
        End If
      Next
      If matchMaterial = False Then
        IndexOfDocDetailInRequestDocument.Add(-1)
      End If

    Next
  End Sub
End Class

#End Region

#Region "Class DocumentCanEditAddReduceWhenApproveFromPrepareGroup_Data "
''' <summary>
''' Groups the documents used by the prefinish feature, with constants for that feature's setting
''' codes. Unlike most classes here, it carries no Serializable attribute.
''' </summary>
Public Class PrefinishDocument_Data
  Public PrefinishDocument As New Document_Data
  Public ReduceMaterialForPrefinishDocument As New Document_Data
  Public HasOrderAmountPrefinishDocument As Boolean = False
  Public OrderAmountForPrefinishDocument As New Document_Data
  Public Const PREFINISHFEATURE_NONE As Integer = 0
  Public Const PREFINISHFEATURE_YES As Integer = 1
  Public Const PREFINISHFEATURE_TRANSFERTOINVENTORY As Integer = 2
End Class
#End Region

#Region "SaleOrder Prefinish"

''' <summary>
''' Pairs a prefinish material with its standard material. Each side keeps its amount in the display
''' unit and in the small unit, plus a display price.
''' </summary>
<Serializable()> _
Public Class PrefinishStandardMaterial_Data
  Public PrefinishMaterialData As MaterialDisplayDetail_Data
  Public PrefinishDisplayAmount As Decimal
  Public PrefinishUnitSmallAmount As Decimal
  Public PrefinishDisplayPricePerUnit As Decimal
  Public MaterialData As MaterialDisplayDetail_Data
  Public StandardDisplayAmount As Decimal
  Public StandardUnitSmallAmount As Decimal
  Public StandardDisplayPricePerUnit As Decimal
  ''' <summary>
  ''' Builds both material descriptions through the same NewMaterialDisplayDetail factory with the
  ''' matching argument order. Both prices are set to 0 and must be filled afterwards. The display
  ''' and small amounts are stored as given and are not derived from the unit ratios.
  ''' </summary>
  Public Shared Function NewMaterialStandardMaterial(ByVal prefinishMaterialID As Integer,
                                                     ByVal prefinishMaterialCode As String,
                                                     ByVal prefinishMaterialName As String,
                                                     ByVal prefinishUnitSmallID As Integer,
                                                     ByVal prefinishUnitLargeID As Integer,
                                                     ByVal prefinishUnitSmallName As String,
                                                     ByVal prefinishUnitLargeName As String,
                                                     ByVal prefinishUnitSmallRatio As Decimal,
                                                     ByVal prefinishUnitLargeRatio As Decimal,
                                                     ByVal prefinishTaxType As Integer,
                                                     ByVal prefinishDisplayAmount As Decimal,
                                                     ByVal prefinishSmallAmount As Decimal,
                                                     ByVal materialID As Integer,
                                                     ByVal materialCode As String,
                                                     ByVal materialName As String,
                                                     ByVal unitSmallID As Integer,
                                                     ByVal unitLargeID As Integer,
                                                     ByVal unitSmallName As String,
                                                     ByVal unitLargeName As String,
                                                     ByVal unitSmallRatio As Decimal,
                                                     ByVal unitLargeRatio As Decimal,
                                                     ByVal taxType As Integer,
                                                     ByVal stdDisplayAmount As Decimal,
                                                     ByVal stdSmallAmount As Decimal) As PrefinishStandardMaterial_Data

    Dim pMtrl As New PrefinishStandardMaterial_Data
    pMtrl.PrefinishMaterialData = MaterialDisplayDetail_Data.NewMaterialDisplayDetail(prefinishMaterialID, prefinishMaterialCode, prefinishMaterialName, prefinishUnitSmallID, prefinishUnitLargeID, prefinishUnitSmallName, prefinishUnitLargeName, prefinishUnitSmallRatio, prefinishUnitLargeRatio, prefinishTaxType)
    pMtrl.PrefinishDisplayAmount = prefinishDisplayAmount
    pMtrl.PrefinishUnitSmallAmount = prefinishSmallAmount
    pMtrl.PrefinishDisplayPricePerUnit = 0
    pMtrl.MaterialData = MaterialDisplayDetail_Data.NewMaterialDisplayDetail(materialID, materialCode, materialName, unitSmallID, unitLargeID, unitSmallName, unitLargeName, unitSmallRatio, unitLargeRatio, taxType)
    pMtrl.StandardDisplayAmount = stdDisplayAmount
    pMtrl.StandardUnitSmallAmount = stdSmallAmount
    pMtrl.StandardDisplayPricePerUnit = 0

    Return pMtrl
  End Function
End Class
#End Region

#Region "Property of Add Reduce Doc Type for Check in DocumentMe"
''' <summary>
''' A document type and the direction in which it moves stock, compared against MOVEMENT_ADD and
''' MOVEMENT_REDUCE.
''' </summary>
<Serializable()> _
Public Class AddReduceDocumentType_Data
  Public DocumentTypeID As Integer
  Public DocumentTypeHeader As String
  Public DocumentTypeName As String
  Public MovementInStock As Integer  'doc type that move material in stock
  Public Const MOVEMENT_ADD As Integer = 1
  Public Const MOVEMENT_REDUCE As Integer = -1

  ''' <summary>
  ''' Copies the arguments as given, without checking that movementInStock is one of the two
  ''' movement constants.
  ''' </summary>
  Public Shared Function NewAddReduceDocData(ByVal docTypeID As Integer, docTypeHeader As String, ByVal docTypeName As String, ByVal movementInStock As Integer) As AddReduceDocumentType_Data
    Dim newDocData As New AddReduceDocumentType_Data
    newDocData.DocumentTypeID = docTypeID
    newDocData.DocumentTypeHeader = docTypeHeader
    newDocData.DocumentTypeName = docTypeName
    newDocData.MovementInStock = movementInStock
    Return newDocData
  End Function

End Class
#End Region

#Region "Property MAC5 Invoice From TextFile"
''' <summary>
''' One line of an imported invoice text file. The raw date text and the parsed Date are kept side
''' by side, and the quantity is an Integer while the prices are Decimal.
''' </summary>
<Serializable()> _
Public Class ImportMAC5FromTextFile_Data
  Public InvoiceNo As String
  Public VendorCode As String
  Public DocumentDateString As String
  Public DocumentDate As Date
  Public ShopID As Integer    'Document's InventoryID
  Public MaterialCode As String
  Public Amount As Integer
  Public PricePerUnit As Decimal
  Public ItemDiscount As Decimal
  Public VATType As Integer
  ''' <summary>
  ''' Stores every value without parsing, so the caller must supply docDate already converted and
  ''' consistent with docDateString.
  ''' </summary>
  Public Shared Function NewImportFromTextFile(ByVal invoiceNo As String, vendorCode As String, docDateString As String, ByVal docDate As Date, ByVal shopID As Integer, ByVal materialCode As String, amount As Integer, pricePerUnit As Decimal, itemDiscount As Decimal, VATType As Integer) As ImportMAC5FromTextFile_Data
    Dim pNewImportDataFromTextFile As New ImportMAC5FromTextFile_Data
    pNewImportDataFromTextFile.InvoiceNo = invoiceNo
    pNewImportDataFromTextFile.VendorCode = vendorCode
    pNewImportDataFromTextFile.DocumentDateString = docDateString
    pNewImportDataFromTextFile.DocumentDate = docDate
    pNewImportDataFromTextFile.ShopID = shopID
    pNewImportDataFromTextFile.MaterialCode = materialCode
    pNewImportDataFromTextFile.Amount = amount
    pNewImportDataFromTextFile.PricePerUnit = pricePerUnit
    pNewImportDataFromTextFile.ItemDiscount = itemDiscount
    pNewImportDataFromTextFile.VATType = VATType
    Return pNewImportDataFromTextFile
  End Function
End Class

''' <summary>
''' A material group and department header paired with one material's amounts per inventory.
''' </summary>
<Serializable()> _
Public Class SummaryMaterialInDocumentByShop_Data

  Public MaterialGroupID As Integer
  Public MaterialGroupCode As String
  Public MaterialGroupName As String
  Public MaterialDeptID As Integer
  Public MaterialDeptCode As String
  Public MaterialDeptName As String
  Public MaterialDisplayData As New MaterialAmountPerInventory_Data

End Class
''' <summary>
''' Same group and department header as the class above, paired with a batch-matrix row instead.
''' </summary>
<Serializable()> _
Public Class SummaryMaterialInDocumentMatrixForm_Data

  Public MaterialGroupID As Integer
  Public MaterialGroupCode As String
  Public MaterialGroupName As String
  Public MaterialDeptID As Integer
  Public MaterialDeptCode As String
  Public MaterialDeptName As String
  Public MaterialDisplayData As New MaterialInBatchMatrix_Data

End Class
''' <summary>
''' One parsed line of a document-detail text import. The unit is held by name only, not by ID.
''' </summary>
<Serializable()> _
Public Class ImportDocDetailFromTextFile_Data
  Public MaterialID As Integer
  Public MaterialCode As String
  Public MaterialName As String
  Public Amount As Decimal
  Public UnitName As String

  Public Shared Function NewImportFromTextFile(ByVal materialID As Integer, materialCode As String, materialName As String, ByVal amount As Decimal, ByVal unitName As String) As ImportDocDetailFromTextFile_Data
    Dim pNewImportDataFromTextFile As New ImportDocDetailFromTextFile_Data
    pNewImportDataFromTextFile.MaterialID = materialID
    pNewImportDataFromTextFile.MaterialCode = materialCode
    pNewImportDataFromTextFile.MaterialName = materialName
    pNewImportDataFromTextFile.Amount = amount
    pNewImportDataFromTextFile.UnitName = unitName
    Return pNewImportDataFromTextFile
  End Function
End Class

''' <summary>
''' One material's quantity split across several large units, with the total kept in small units.
''' </summary>
<Serializable()> _
Public Class DisplayAmountInEachUnitRatio_Data
  Public MaterialID As Integer
  Public MaterialCode As String
  Public MaterialName As String
  Public UnitSmallID As Integer
  Public UnitSmallName As String
  Public TotalUnitSmallAmount As Decimal
  Public DisplayInLargeUnit As New List(Of AmountInUnitLarge_Data)

  ''' <summary>
  ''' DisplayInLargeUnit starts empty and the total is taken as given, so the two can disagree until
  ''' RefreshTotalUnitSmallAmount runs.
  ''' </summary>
  Public Shared Function NewMaterialUnit(ByVal materialID As Integer, ByVal materialCode As String, ByVal materialName As String, ByVal unitSmallID As Integer, ByVal unitSmallName As String, ByVal unitSmallAmount As Decimal) As DisplayAmountInEachUnitRatio_Data
    Dim pmaterialUnit As New DisplayAmountInEachUnitRatio_Data
    pmaterialUnit.MaterialID = materialID
    pmaterialUnit.MaterialCode = materialCode
    pmaterialUnit.MaterialName = materialName
    pmaterialUnit.UnitSmallID = unitSmallID
    pmaterialUnit.UnitSmallName = unitSmallName
    pmaterialUnit.TotalUnitSmallAmount = unitSmallAmount

    Return pmaterialUnit
  End Function

  ''' <summary>
  ''' Recomputes each entry's small-unit amount as DisplayAmount times UnitSmallRatioForLargeUnit
  ''' and sums them. For example, 2 at ratio 12 plus 3 at ratio 6 gives 24 + 18 = 42. It overwrites
  ''' each entry's UnitSmallAmount and the previous total, and an empty list gives 0.
  ''' </summary>
  Public Sub RefreshTotalUnitSmallAmount()
    TotalUnitSmallAmount = 0
    For Each pAmoutUnit As AmountInUnitLarge_Data In DisplayInLargeUnit
      pAmoutUnit.UnitSmallAmount = pAmoutUnit.DisplayAmount * pAmoutUnit.UnitSmallRatioForLargeUnit
      TotalUnitSmallAmount = TotalUnitSmallAmount + pAmoutUnit.UnitSmallAmount
    Next
  End Sub
End Class

<Serializable()> _
Public Class AmountInUnitLarge_Data

  Public UnitLargeID As Integer
  Public UnitLargeName As String
  ''' <summary>
  ''' Number of small units in one of this large unit, used as the multiplier in
  ''' RefreshTotalUnitSmallAmount.
  ''' </summary>
  Public UnitSmallRatioForLargeUnit As Decimal
  Public DisplayAmount As Decimal
  Public UnitSmallAmount As Decimal
  Public IsDefault As Boolean

  ''' <summary>
  ''' Stores unitSmallAmount as given, without checking that it equals displayAmount times the
  ''' ratio.
  ''' </summary>
  Public Shared Function NewAmountInUnitLarge(ByVal unitLargeID As Integer, ByVal unitLargeName As String, ByVal unitRatioForLargeUnit As Decimal, ByVal displayAmount As Decimal, ByVal unitSmallAmount As Decimal, ByVal isDefault As Boolean) As AmountInUnitLarge_Data
    Dim pAmountLarge As New AmountInUnitLarge_Data
    pAmountLarge.UnitLargeID = unitLargeID
    pAmountLarge.UnitLargeName = unitLargeName
    pAmountLarge.UnitSmallRatioForLargeUnit = unitRatioForLargeUnit
    pAmountLarge.DisplayAmount = displayAmount
    pAmountLarge.UnitSmallAmount = unitSmallAmount
    pAmountLarge.IsDefault = isDefault
    Return pAmountLarge
  End Function

End Class
''' <summary>
''' Edit-lock switches for a document, each held as 1 for locked and 0 for open.
''' </summary>
<Serializable()> _
Public Class DocumentLockEditProperty_Data
  Public LockEditAmount As Integer  '1 = YES , 0 = NO 
  Public LockEditPrice As Integer  '1 = YES , 0 = NO 
  Public LockEditVATType As Integer  '1 = YES , 0 = NO 
  Public LockAddNewDocDetail As Integer  '1 = YES , 0 = NO 

  ''' <summary>
  ''' Every lock starts at 0, so a new instance leaves all editing open.
  ''' </summary>
  Public Sub New()
    LockEditAmount = 0
    LockEditPrice = 0
    LockEditVATType = 0
    LockAddNewDocDetail = 0
  End Sub

  ''' <summary>
  ''' Reads only the first row of the template table. A flag is copied only when its column exists,
  ''' so an empty table or a missing column leaves that flag at 0. A null cell in an existing column
  ''' is not handled here, so its conversion to Integer fails.
  ''' </summary>
  Public Shared Function NewLockEditPropertyFromDataTable(dtDocumentTemplateData As DataTable) As DocumentLockEditProperty_Data
    Dim pNewLockEditProperty As New DocumentLockEditProperty_Data
    If dtDocumentTemplateData.Rows.Count > 0 Then
      If dtDocumentTemplateData.Columns.Contains("LockEditAmount") Then
        pNewLockEditProperty.LockEditAmount = dtDocumentTemplateData.Rows(0)("LockEditAmount")
      End If
      If dtDocumentTemplateData.Columns.Contains("LockEditPrice") Then
        pNewLockEditProperty.LockEditPrice = dtDocumentTemplateData.Rows(0)("LockEditPrice")
      End If
      If dtDocumentTemplateData.Columns.Contains("LockEditVATType") Then
        pNewLockEditProperty.LockEditVATType = dtDocumentTemplateData.Rows(0)("LockEditVATType")
      End If
      If dtDocumentTemplateData.Columns.Contains("LockAddNewDocDetail") Then
        pNewLockEditProperty.LockAddNewDocDetail = dtDocumentTemplateData.Rows(0)("LockAddNewDocDetail")
      End If

    End If

    Return pNewLockEditProperty
  End Function
End Class

#End Region
