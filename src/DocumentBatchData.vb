' Holds in-memory data for document batches: a batch header (DocumentBatch_Data) owning a list of
' per-document entries (DocumentInBatchDetail_Data), each of which owns its own detail lines.
' Batch search rows and material, material-department and material-with-pricing records sit
' alongside them, each built through a shared factory so that copies run through that same
' factory. A batch is typically reset with ClearAllDocumentBatchData, typed with
' SetBatchTypeAndProperty, and then filled through AddOrUpdateDocumentInBatchDetailData.
' Conversion helpers move entries to and from Document_Data. The only database access here goes
' through the connection and CDBUtil passed in, to load type properties and to stamp the update
' date.
Option Explicit On
Imports MySql.Data.MySqlClient
Imports pRoMiSeUtil.pRoMiSeUtil
Imports POSMySQL.POSControl
Imports pRoMiSeProgramProperty.ProgramPropertyFunction
Imports POSInventoryJALLABEXModule.Document_Data
Imports POSDBSQLFront.POSUtilSQL
''' <summary>
''' Header of one document batch, with its type settings, reference batch, staff and time stamps,
''' and the documents it contains; it is Serializable, so every field is part of its serialized
''' form.
''' </summary>
<Serializable()> _
Public Class DocumentBatch_Data
    Public BatchType As Integer
    Public BatchTypeName As String
    Public ComeFromBatchType As Integer
    Public GotoBatchType As Integer
    ''' <summary>
    ''' Filled by SetBatchTypeAndProperty; its value decides whether BatchTransferProperty is
    ''' loaded.
    ''' </summary>
    Public BatchForm As DocumentFormType
    Public BatchTransferProperty As DocumentTypeFromTransferGroup_Data
    Public BatchDocumentTypeProperty As DocumentTypeProperty_Data

    Public BatchStatus As Integer
    Public DocumentBatchID As Integer
    Public DocumentShopID As Integer
    Public DocumentBatchRefID As Integer
    Public DocumentBatchRefShopID As Integer
    Public BatchRefStatus As Integer
    Public BatchInventoryID As Integer
    Public BatchDate As Date
    Public BatchDeliveryDate As Date
    Public BatchNumber As String
    Public BatchRefNumber As String
    Public BatchName As String
    Public BatchNote As String

    ''' <summary>
    ''' Kept as is by every method here apart from ClearAllDocumentBatchData, which sets it to
    ''' False.
    ''' </summary>
    Public thisBatchInTemp As Boolean
    ''' <summary>
    ''' Created with the object and cleared rather than replaced, so outside references to this list
    ''' stay attached to the same batch.
    ''' </summary>
    Public DocumentInBatchList As New List(Of DocumentInBatchDetail_Data)
    Public TotalMaterialAmountInBatch As Decimal

    Public InsertBatchStaffID As Integer
    Public ApproveBatchStaffID As Integer
    Public UpdateBatchStaffID As Integer
    Public CancelBatchStaffID As Integer

    Public AlreadyProcessBatch As Integer
    Public InsertBatchDate As DateTime
    Public UpdateBatchDate As DateTime
    Public ApproveBatchDate As DateTime
    Public CancelBatchDate As DateTime

    ''' <summary>
    ''' Flag read by SetUpdateDateForThisDocumentBatch; set it to True after changing the batch so
    ''' that the next call writes a new update date.
    ''' </summary>
    Public ChangeUpdateDate As Boolean

    ''' <summary>
    ''' Resets the batch to an empty state so the object can be reused. Staff IDs become -1 instead
    ''' of 0, the dates become Nothing (Date.MinValue), and BatchDate becomes the local clock time.
    ''' Both property objects are replaced with new empty instances, so a later
    ''' SetBatchTypeAndProperty for a non-transfer form leaves an empty transfer property rather
    ''' than one left over from the previous batch.
    ''' </summary>
    Public Sub ClearAllDocumentBatchData()
        Me.BatchStatus = 0
        Me.BatchType = 0
        Me.BatchTypeName = ""
        Me.DocumentBatchID = 0
        Me.DocumentShopID = 0
        Me.DocumentBatchRefID = 0
        Me.DocumentBatchRefShopID = 0
        Me.BatchRefStatus = 0
        Me.BatchInventoryID = 0
        ' A fresh instance is assigned instead of clearing the old one, so any other holder of the
        ' previous property object is not affected.
        Me.BatchTransferProperty = New DocumentTypeFromTransferGroup_Data
        Me.BatchDocumentTypeProperty = New DocumentTypeProperty_Data
        Me.BatchDate = Now()
        Me.BatchName = ""
        Me.BatchNote = ""
        Me.DocumentInBatchList.Clear()
        Me.thisBatchInTemp = False
        Me.InsertBatchStaffID = -1
        Me.ApproveBatchStaffID = -1
        Me.CancelBatchStaffID = -1
        Me.InsertBatchDate = Nothing
        Me.ApproveBatchDate = Nothing
        Me.CancelBatchDate = Nothing
        Me.ChangeUpdateDate = False
    End Sub
    ''' <summary>
    ''' Records the batch type, then has GetComeFromAndGoToDocumentTypeIDAndDocumentForm resolve,
    ''' from the database, the type this batch goes to, the type it comes from, its form and its
    ''' document-type property. The results go into this object's own fields. Transfer group
    ''' properties are loaded only afterwards, because the choice depends on the form resolved in
    ''' that first call.
    ''' </summary>
    Public Sub SetBatchTypeAndProperty(ByVal dbUtil As CDBUtil, ByVal docConn As MySqlConnection, ByVal programPropertyList As List(Of ProgramProperty_Data), ByVal batchTypeID As Integer)
        Me.BatchType = batchTypeID
        GetComeFromAndGoToDocumentTypeIDAndDocumentForm(dbUtil, docConn, batchTypeID, Me.GotoBatchType, Me.ComeFromBatchType, Me.BatchForm, Me.BatchDocumentTypeProperty)
        ' Only the four transfer forms load a transfer property; for any other form
        ' BatchTransferProperty keeps whatever value it held before this call.
        Select Case Me.BatchForm
            Case DocumentFormType.TransferRequest, _
            DocumentFormType.TransferOrder, _
            DocumentFormType.TransferWithCost, _
            DocumentFormType.TransferComplete
                ' Uses the program property list together with the batch type and form just set,
                ' so BatchType and BatchForm must already be assigned before this line runs.
                Me.BatchTransferProperty = DocumentTypeFromTransferGroup_Data.GetDocumentTransferGroupProperty(dbUtil, docConn, Me.BatchType, Me.BatchForm, programPropertyList)
        End Select
    End Sub
    ''' <summary>
    ''' Writes a new update date and staff ID for this batch, but only when ChangeUpdateDate is True
    ''' and the batch already has an ID above zero. An unsaved batch with ID 0 is skipped, and the
    ''' flag stays set so a later call can stamp it.
    ''' </summary>
    Friend Sub SetUpdateDateForThisDocumentBatch(ByVal dbUtil As CDBUtil, ByVal DocConn As MySqlConnection, ByVal uStaffID As Integer)
        If Me.ChangeUpdateDate = True And Me.DocumentBatchID > 0 Then
            ' The time comes from GetServerCurrentDateTime on the document connection, not from
            ' the local clock used in ClearAllDocumentBatchData.
            Dim newUpdateDate As Date = GetServerCurrentDateTime(dbUtil, DocConn)
            ' FormatDateTimeForMySQL turns the date into the string form the SQL update expects.
            Dim newUpdateDateStr As String = FormatDateTimeForMySQL(newUpdateDate)
            DocumentBatchSQL.UpdateDocumentBatchUpdateDate(dbUtil, DocConn, Me.DocumentBatchID, Me.DocumentShopID, newUpdateDateStr, uStaffID)
            ' Clearing the flag makes repeated calls a no-op until the batch is changed again and
            ' the flag is set.
            Me.ChangeUpdateDate = False
        End If
    End Sub
    ''' <summary>
    ''' Returns the first entry whose destination inventory equals toInvID. The object returned is
    ''' the list element itself, so changes to it change the batch. When nothing matches, a new
    ''' detached entry with DocumentID -1 is returned instead of Nothing, so callers test DocumentID
    ''' rather than checking for Nothing.
    ''' </summary>
    Public Function GetDocumentInBatchListFromToInvID(ByVal toInvID As Integer) As DocumentInBatchDetail_Data
        For Each dIBData As DocumentInBatchDetail_Data In Me.DocumentInBatchList
            If dIBData.DocumentToInventoryID = toInvID Then
                Return dIBData
            End If
        Next
        ' The sentinel is not added to DocumentInBatchList, so editing it has no effect on the
        ' batch.
        Dim nullDIBData As New DocumentInBatchDetail_Data
        nullDIBData.DocumentID = -1
        Return nullDIBData
    End Function
    ''' <summary>
    ''' Same search as GetDocumentInBatchListFromToInvID but on the source inventory ID. The first
    ''' match wins, and a detached entry with DocumentID -1 is returned when there is none.
    ''' </summary>
    Public Function GetDocumentInBatchListFromInvID(ByVal invID As Integer) As DocumentInBatchDetail_Data
        For Each dIBData As DocumentInBatchDetail_Data In Me.DocumentInBatchList
            If dIBData.DocumentInventoryID = invID Then
                Return dIBData
            End If
        Next
        Dim nullDIBData As New DocumentInBatchDetail_Data
        nullDIBData.DocumentID = -1
        Return nullDIBData
    End Function
End Class
''' <summary>
''' One document inside a batch: its header values, its inventory names and its own detail lines.
''' MaxDocDetailID hands out new detail IDs for those lines.
''' </summary>
<Serializable()> _
Public Class DocumentInBatchDetail_Data
    Public DocumentID As Integer
    Public DocumentShopID As Integer
    Public DocumentTypeID As Integer
    Public DocumentRefID As Integer
    Public DocumentRefShopID As Integer
    Public DocumentDate As Date
    Public DocumentDeliveryDate As Date
    Public DocumentStatus As Integer
    Public DocumentReceiveBy As Integer
    Public DocumentNote As String
    Public DocumentInventoryID As Integer
    Public DocumentInventoryName As String
    Public DocumentToInventoryID As Integer
    Public DocumentToInventoryName As String
    Public DocumentNumber As String

    ''' <summary>
    ''' Detail lines of this document; ConvertDocumentInBatchToDocumentData and
    ''' UpdateDocumentInBatchFromDocumentData fill the copy or this list through
    ''' DocumentDetail_Data.CopyDocDetailData.
    ''' </summary>
    Public DocDetailList As New List(Of DocumentDetail_Data)
    ''' <summary>
    ''' Highest detail ID handed out so far; only meaningful after SetMaxDocDetailID has scanned
    ''' DocDetailList.
    ''' </summary>
    Public MaxDocDetailID As Integer = 0
    ''' <summary>
    ''' Writes every header field of the entry from the arguments in one place, so both AddOrUpdate
    ''' variants assign the same set of fields.
    ''' </summary>
    Private Shared Sub SetDocumentInBatchData(ByRef docInBatchData As DocumentInBatchDetail_Data, ByVal docID As Integer, ByVal docShopID As Integer, ByVal docRefID As Integer, ByVal docRefShopID As Integer, ByVal docType As Integer, ByVal docDate As Date, ByVal docDueDate As Date, ByVal docStatus As Integer, ByVal docReceiveBy As Integer, ByVal docNote As String, ByVal docInvID As Integer, ByVal docInvName As String, ByVal docToInvID As Integer, ByVal docToInvName As String, ByVal docNumber As String)
        With docInBatchData
            .DocumentID = docID
            .DocumentShopID = docShopID
            .DocumentRefID = docRefID
            .DocumentRefShopID = docRefShopID
            .DocumentTypeID = docType
            .DocumentDate = docDate
            .DocumentDeliveryDate = docDueDate
            .DocumentStatus = docStatus
            .DocumentReceiveBy = docReceiveBy
            .DocumentNote = docNote
            .DocumentInventoryID = docInvID
            .DocumentInventoryName = docInvName
            .DocumentToInventoryID = docToInvID
            .DocumentToInventoryName = docToInvName
            .DocumentNumber = docNumber

        End With
    End Sub
    ''' <summary>
    ''' When docIndex is -1, a new entry is appended to the list and then filled. Otherwise the
    ''' entry already at docIndex is overwritten in place, and an index outside the list makes
    ''' List.Item throw ArgumentOutOfRangeException.
    ''' </summary>
    Public Shared Sub AddOrUpdateDocumentInBatchDetailData(ByVal docInBatchList As List(Of DocumentInBatchDetail_Data), ByVal docIndex As Integer, ByVal docID As Integer, ByVal docShopID As Integer, ByVal docRefID As Integer, ByVal docRefShopID As Integer, ByVal docType As Integer, ByVal docDate As Date, ByVal docDueDate As Date, ByVal docStatus As Integer, ByVal docReceiveBy As Integer, ByVal docNote As String, ByVal docInvID As Integer, ByVal docInvName As String, ByVal docToInvID As Integer, ByVal docToInvName As String, ByVal docNumber As String)
        Dim docInBatchData As DocumentInBatchDetail_Data
        If docIndex = -1 Then
            docInBatchData = New DocumentInBatchDetail_Data
            ' The entry is added before its fields are set; this works because the list holds the
            ' same reference that SetDocumentInBatchData fills next.
            docInBatchList.Add(docInBatchData)
        Else
            docInBatchData = docInBatchList.Item(docIndex)
        End If
        SetDocumentInBatchData(docInBatchData, docID, docShopID, docRefID, docRefShopID, docType, docDate, docDueDate, docStatus, docReceiveBy, docNote, docInvID, docInvName, docToInvID, docToInvName, _
        docNumber)
    End Sub
    ''' <summary>
    ''' Shorter variant with the same index rule as AddOrUpdateDocumentInBatchDetailData. It takes
    ''' no delivery date and no source inventory name, so those become Nothing (Date.MinValue) and
    ''' "" on the entry, overwriting any earlier values when updating in place.
    ''' </summary>
    Public Shared Sub AddOrUpdateDocumentInBatchDetailData1(ByVal docInBatchList As List(Of DocumentInBatchDetail_Data), ByVal docIndex As Integer, ByVal docID As Integer, ByVal docShopID As Integer, ByVal docRefID As Integer, ByVal docRefShopID As Integer, ByVal docType As Integer, ByVal docDate As Date, ByVal docStatus As Integer, ByVal docReceiveBy As Integer, ByVal docNote As String, ByVal docInvID As Integer, ByVal docToInvID As Integer, ByVal docToInvName As String, ByVal docNumber As String)
        Dim docInBatchData As DocumentInBatchDetail_Data
        If docIndex = -1 Then
            docInBatchData = New DocumentInBatchDetail_Data
            docInBatchList.Add(docInBatchData)
        Else
            docInBatchData = docInBatchList.Item(docIndex)
        End If
        SetDocumentInBatchData(docInBatchData, docID, docShopID, docRefID, docRefShopID, docType, docDate, Nothing, docStatus, docReceiveBy, docNote, docInvID, "", docToInvID, docToInvName, docNumber)
    End Sub
    ''' <summary>
    ''' Matches on both document ID and shop ID, so document 5 from shop 1 and document 5 from shop
    ''' 2 count as different documents. An empty list returns False.
    ''' </summary>
    Public Shared Function IsDocumentExistInBatch(ByVal docInBatchList As List(Of DocumentInBatchDetail_Data), ByVal docID As Integer, ByVal docShopID As Integer) As Boolean
        For Each dIBData As DocumentInBatchDetail_Data In docInBatchList
            If dIBData.DocumentID = docID And dIBData.DocumentShopID = docShopID Then
                Return True
            End If
        Next
        Return False
    End Function
    ''' <summary>
    ''' Builds a new Document_Data from the entry's header and detail lines. Reference IDs and
    ''' inventory names have no field set here, and DocumentReceiveBy goes to
    ''' TransferReceiveByStaffID.
    ''' </summary>
    Public Shared Function ConvertDocumentInBatchToDocumentData(ByVal dInBatch As DocumentInBatchDetail_Data) As Document_Data
        Dim newDocData As New Document_Data
        newDocData.DocumentID = dInBatch.DocumentID
        newDocData.DocumentShopID = dInBatch.DocumentShopID
        newDocData.DocumentType = dInBatch.DocumentTypeID
        newDocData.DocumentDate = dInBatch.DocumentDate
        newDocData.DueDate = dInBatch.DocumentDeliveryDate
        newDocData.DocumentStatus = dInBatch.DocumentStatus
        newDocData.DocumentInventoryID = dInBatch.DocumentInventoryID
        newDocData.DocumentToInventoryID = dInBatch.DocumentToInventoryID
        newDocData.DocumentNote = dInBatch.DocumentNote
        newDocData.DocumentNumber = dInBatch.DocumentNumber
        newDocData.TransferReceiveByStaffID = dInBatch.DocumentReceiveBy
        ' The new document's detail list is cleared before the copies are added, so only this
        ' entry's lines end up in it.
        newDocData.DocDetailList.Clear()
        ' Each line passes through CopyDocDetailData before being added, so the returned document
        ' does not share its detail list with the entry.
        For Each dDetail In dInBatch.DocDetailList
            newDocData.DocDetailList.Add(DocumentDetail_Data.CopyDocDetailData(dDetail))
        Next
        Return newDocData
    End Function
    ''' <summary>
    ''' The two flags work independently: updateDocumentData copies header values from docData, and
    ''' updateDocDetailData replaces the whole detail list. The header update leaves delivery date,
    ''' reference IDs and inventory names unchanged, even though
    ''' ConvertDocumentInBatchToDocumentData copies the delivery date out as DueDate.
    ''' </summary>
    Public Shared Sub UpdateDocumentInBatchFromDocumentData(ByRef dInBatch As DocumentInBatchDetail_Data, ByVal docData As Document_Data, ByVal updateDocumentData As Boolean, ByVal updateDocDetailData As Boolean)
        If updateDocumentData = True Then
            dInBatch.DocumentID = docData.DocumentID
            dInBatch.DocumentShopID = docData.DocumentShopID
            dInBatch.DocumentTypeID = docData.DocumentType
            dInBatch.DocumentDate = docData.DocumentDate
            dInBatch.DocumentStatus = docData.DocumentStatus
            dInBatch.DocumentInventoryID = docData.DocumentInventoryID
            dInBatch.DocumentToInventoryID = docData.DocumentToInventoryID
            dInBatch.DocumentNote = docData.DocumentNote
            dInBatch.DocumentNumber = docData.DocumentNumber
            dInBatch.DocumentReceiveBy = docData.TransferReceiveByStaffID
        End If
        If updateDocDetailData = True Then
            ' The list is cleared first, so lines removed from docData also disappear from the
            ' entry instead of building up across calls.
            dInBatch.DocDetailList.Clear()
            For Each dDetail In docData.DocDetailList
                dInBatch.DocDetailList.Add(DocumentDetail_Data.CopyDocDetailData(dDetail))
            Next
        End If
    End Sub
    ''' <summary>
    ''' Scans DocDetailList for the highest detail ID and must be run after the lines are loaded,
    ''' before GetMaxDocDetailID is called. For example, IDs 3, 7 and 5 give 7. Because the scan
    ''' starts from 0, an empty list or one with only zero or negative IDs leaves it at 0.
    ''' </summary>
    Friend Sub SetMaxDocDetailID()
        MaxDocDetailID = 0
        For Each dd In Me.DocDetailList
            If dd.DocDetailID > MaxDocDetailID Then
                MaxDocDetailID = dd.DocDetailID
            End If
        Next
    End Sub
    ''' <summary>
    ''' Increments before returning, so each call yields a new ID one higher than the last. After
    ''' SetMaxDocDetailID found 7, the calls return 8, then 9; on an empty list the first call
    ''' returns 1.
    ''' </summary>
    Friend Function GetMaxDocDetailID() As Integer
        MaxDocDetailID += 1
        Return MaxDocDetailID
    End Function
End Class
''' <summary>
''' One row of a batch search result, holding header values plus the inventory name, so that result
''' lists can be shown without loading the full batch.
''' </summary>
<Serializable()> _
Public Class SearchDocumentBatchResult_Data
    Public DocumentBatchID As Integer
    Public DocumentShopID As Integer
    Public BatchStatus As Integer
    Public DocumentBatchRefID As Integer
    Public DocumentRefShopID As Integer
    Public BatchRefStatus As Integer
    Public BatchType As Integer
    Public BatchTypeName As String
    Public BatchAlreadyProcess As Integer
    Public BatchInventoryID As Integer
    Public BatchDate As Date
    Public BatchDeliveryDate As Date
    Public BatchNumber As String
    Public BatchRefNumber As String
    Public BatchInvetoryName As String
    Public BatchName As String
    Public BatchNote As String
    ''' <summary>
    ''' Factory that sets every field. The argument order differs from the field order:
    ''' batchAlreadyProcess comes before batchType, and the inventory ID and name come after the
    ''' reference number, so positional callers must follow the signature.
    ''' </summary>
    Public Shared Function NewSearchDocumentBatchResult(ByVal docBatchID As Integer, ByVal docShopID As Integer, ByVal batchStatus As Integer, ByVal docBatchRefID As Integer, ByVal docRefShopID As Integer, ByVal batchRefStatus As Integer, ByVal batchAlreadyProcess As Integer, ByVal batchType As Integer, ByVal batchTypeName As String, ByVal batchDate As Date, ByVal batchDeliveryDate As Date, ByVal batchNumber As String, ByVal batchRefNumber As String, ByVal batchInvID As Integer, ByVal batchInvName As String, ByVal batchName As String, ByVal batchNote As String) As SearchDocumentBatchResult_Data
        Dim newSearchDBResult As New SearchDocumentBatchResult_Data
        With newSearchDBResult
            .DocumentBatchID = docBatchID
            .DocumentShopID = docShopID
            .BatchStatus = batchStatus
            .BatchRefStatus = batchRefStatus
            .DocumentBatchRefID = docBatchRefID
            .DocumentRefShopID = docRefShopID
            .BatchAlreadyProcess = batchAlreadyProcess
            .BatchType = batchType
            .BatchTypeName = batchTypeName
            .BatchDate = batchDate
            .BatchDeliveryDate = batchDeliveryDate
            .BatchNumber = batchNumber
            .BatchRefNumber = batchRefNumber
            .BatchInventoryID = batchInvID
            .BatchInvetoryName = batchInvName
            .BatchName = batchName
            .BatchNote = batchNote
        End With
        Return newSearchDBResult
    End Function
    ''' <summary>
    ''' Copies the row by sending every field back through NewSearchDocumentBatchResult; a field
    ''' added to the class must be added to both the factory and this call, or the copy will drop
    ''' it.
    ''' </summary>
    Public Shared Function CopySearchDocumentBatchResult(ByVal originalSearchBatchResult As SearchDocumentBatchResult_Data) As SearchDocumentBatchResult_Data
        Return NewSearchDocumentBatchResult(originalSearchBatchResult.DocumentBatchID, originalSearchBatchResult.DocumentShopID, originalSearchBatchResult.BatchStatus, originalSearchBatchResult.DocumentBatchRefID, originalSearchBatchResult.DocumentRefShopID, originalSearchBatchResult.BatchRefStatus, originalSearchBatchResult.BatchAlreadyProcess, originalSearchBatchResult.BatchType, originalSearchBatchResult.BatchTypeName, originalSearchBatchResult.BatchDate, originalSearchBatchResult.BatchDeliveryDate, originalSearchBatchResult.BatchNumber, originalSearchBatchResult.BatchRefNumber, originalSearchBatchResult.BatchInventoryID, originalSearchBatchResult.BatchInvetoryName, originalSearchBatchResult.BatchName, originalSearchBatchResult.BatchNote)
    End Function
End Class
''' <summary>
''' Material master values as used on a document line: the material's code, name, type and tax type,
''' its small unit, and the large unit, amount and price used when adding it. CanAutoUpdate is
''' stored only.
''' </summary>
<Serializable()> _
Public Class ListMaterialDetail_Data
    Public MaterialID As Integer
    Public MaterialDeptID As Integer
    Public MaterialCode As String
    Public MaterialName As String
    Public MaterialTypeID As Integer
    Public MaterialTaxType As Integer
    Public UnitSmallID As Integer
    Public AddUnitLargeID As Integer
    Public AddAmount As Decimal
    Public AddPricePerUnit As Decimal
    Public CanAutoUpdate As Boolean

    ''' <summary>
    ''' Factory that assigns each argument to the matching field; deptID fills MaterialDeptID and
    ''' taxType fills MaterialTaxType.
    ''' </summary>
    Public Shared Function NewListMaterial(ByVal materialID As Integer, ByVal deptID As Integer, ByVal materialCode As String, ByVal materialName As String, ByVal materialTypeID As Integer, ByVal taxType As Integer, ByVal unitSmallID As Integer, ByVal addUnitLargeID As Integer, ByVal addAmount As Decimal, ByVal addPricePerUnit As Decimal, ByVal canAutoUpdate As Boolean) As ListMaterialDetail_Data
        Dim newListMaterialData As New ListMaterialDetail_Data
        newListMaterialData.MaterialID = materialID
        newListMaterialData.MaterialDeptID = deptID
        newListMaterialData.MaterialCode = materialCode
        newListMaterialData.MaterialName = materialName
        newListMaterialData.MaterialTypeID = materialTypeID
        newListMaterialData.MaterialTaxType = taxType
        newListMaterialData.UnitSmallID = unitSmallID
        newListMaterialData.AddUnitLargeID = addUnitLargeID
        newListMaterialData.AddAmount = addAmount
        newListMaterialData.AddPricePerUnit = addPricePerUnit
        newListMaterialData.CanAutoUpdate = canAutoUpdate
        Return newListMaterialData
    End Function
    ''' <summary>
    ''' Copies by sending every field back through NewListMaterial, so the two must be kept in step
    ''' when fields are added.
    ''' </summary>
    Public Shared Function CopyMaterialData(ByVal originalMaterial As ListMaterialDetail_Data) As ListMaterialDetail_Data
        Return NewListMaterial(originalMaterial.MaterialID, originalMaterial.MaterialDeptID, originalMaterial.MaterialCode, originalMaterial.MaterialName, originalMaterial.MaterialTypeID, originalMaterial.MaterialTaxType, originalMaterial.UnitSmallID, originalMaterial.AddUnitLargeID, originalMaterial.AddAmount, originalMaterial.AddPricePerUnit, originalMaterial.CanAutoUpdate)
    End Function
End Class
''' <summary>
''' A material together with its unit options and the pricing, discount, VAT, delivery cost and
''' extra values entered for one document line. The Update methods below fill these values according
''' to the kind of document.
''' </summary>
<Serializable()> _
Public Class MaterialWithDocDetail_Data
    Public MaterialData As New ListMaterialDetail_Data
    Public UnitData As New MaterialUnitForDocDetail_Data
    Public Amount As Decimal
    Public PricePerUnit As Decimal
    Public MaterialDiscount As Decimal
    Public MaterialVAT As Decimal
    Public MaterialTotalPriceBeforeDiscount As Decimal
    Public MaterialNetPrice As Decimal
    Public PricePerUnitBeforeMark As Decimal
    Public MarkUpPercent As Decimal
    Public MaterialVATType As Integer
    Public DiscountPercent As Decimal
    Public DiscountAmount As Decimal
    Public SupplierMaterialCode As String
    Public DeliveryCost As Decimal
    Public DeliveryCost2 As Decimal
    Public ReferenceNetPrice As Decimal
    Public ReferenceProductTax As Decimal
    Public ExtraValue1 As Decimal
    Public ExtraValue2 As Decimal
    Public ExtraValue3 As Decimal
    Public ExtraValue4 As Decimal
    Public ExtraValue5 As Decimal
    Public ExtraText1 As String
    Public ExtraText2 As String
    Public ExtraText3 As String
    Public ExtraText4 As String
    Public ExtraText5 As String

    ''' <summary>
    ''' Builds a line with zero quantity and pricing and empty texts. The material part gets
    ''' unitLargeID as its add unit, add amount and price of zero, and CanAutoUpdate False. The unit
    ''' options, default price and last-order figures go into UnitData through
    ''' MaterialUnitForDocDetail_Data.NewMaterialUnit.
    ''' </summary>
    Public Shared Function NewMaterialData(ByVal materialID As Integer, ByVal deptID As Integer, ByVal materialCode As String, ByVal materialName As String, ByVal materialTypeID As Integer, ByVal taxType As Integer, ByVal unitSmallID As Integer, ByVal unitSmallName As String, ByVal unitSmallRatio As Decimal, ByVal unitLargeID As Integer, ByVal unitLargeName As String, ByVal unitLargeRatio As Decimal, ByVal isDefault As Integer, ByVal defaultPrice As Decimal, ByVal lastAmount As Decimal, ByVal lastNetPrice As Decimal, ByVal lastTax As Decimal, ByVal lastOrderDate As Date) As MaterialWithDocDetail_Data
        Dim newMWithUnitData As New MaterialWithDocDetail_Data
        newMWithUnitData.MaterialData = ListMaterialDetail_Data.NewListMaterial(materialID, deptID, materialCode, materialName, materialTypeID, taxType, unitSmallID, unitLargeID, Decimal.Zero, Decimal.Zero, False)
        ' MaterialVATType is not set in this block and keeps the Integer default of 0.
        With newMWithUnitData
            .Amount = 0
            .PricePerUnit = 0
            .MaterialDiscount = 0
            .MaterialVAT = 0
            .MaterialTotalPriceBeforeDiscount = 0
            .MaterialNetPrice = 0
            .PricePerUnitBeforeMark = 0
            .MarkUpPercent = 0
            .DiscountPercent = 0
            .DiscountAmount = 0
            .SupplierMaterialCode = ""
            .DeliveryCost = 0
            .DeliveryCost2 = 0
            .ReferenceNetPrice = 0
            .ReferenceProductTax = 0
            .ExtraValue1 = 0
            .ExtraValue2 = 0
            .ExtraValue3 = 0
            .ExtraValue4 = 0
            .ExtraValue5 = 0
            .ExtraText1 = ""
            .ExtraText2 = ""
            .ExtraText3 = ""
            .ExtraText4 = ""
            .ExtraText5 = ""

            .UnitData = MaterialUnitForDocDetail_Data.NewMaterialUnit(unitSmallID, unitSmallName, unitSmallRatio, unitLargeID, unitLargeName, unitLargeRatio, isDefault, defaultPrice, lastAmount, lastNetPrice, lastTax, lastOrderDate)
        End With
        Return newMWithUnitData
    End Function
    ''' <summary>
    ''' Single place where all line values are written; the public Update methods differ only in
    ''' which arguments they pass through and which they force to zero. Note the order:
    ''' totalPriceBeforeDiscount comes before materialDiscount here, while the fields are assigned
    ''' in a different order.
    ''' </summary>
    Private Shared Sub SetMaterialDocDetailData(ByRef mData As MaterialWithDocDetail_Data, ByVal amount As Decimal, ByVal pricePerUnitBeforeMark As Decimal, ByVal markUpPercent As Decimal, ByVal pricePerUnit As Decimal, ByVal totalPriceBeforeDiscount As Decimal, ByVal materialDiscount As Decimal, ByVal discountPercent As Decimal, ByVal discountAmount As Decimal, ByVal materialVAT As Decimal, ByVal materialVATType As Integer, ByVal materialNetPrice As Decimal, ByVal supplierMaterialCode As String, ByVal deliveryCost As Decimal, ByVal deliveryCost2 As Decimal, ByVal extraValue1 As Decimal, ByVal extraValue2 As Decimal, ByVal extraValue3 As Decimal, ByVal extraValue4 As Decimal, ByVal extraValue5 As Decimal, ByVal extraText1 As String, ByVal extraText2 As String, ByVal extraText3 As String, ByVal extraText4 As String, ByVal extraText5 As String, ByVal refNetPrice As Decimal, ByVal refProductTax As Decimal)
        With mData
            .Amount = amount
            .PricePerUnitBeforeMark = pricePerUnitBeforeMark
            .MarkUpPercent = markUpPercent
            .PricePerUnit = pricePerUnit
            .MaterialDiscount = materialDiscount
            .DiscountPercent = discountPercent
            .DiscountAmount = discountAmount
            .MaterialVAT = materialVAT
            .MaterialVATType = materialVATType
            .MaterialNetPrice = materialNetPrice
            .MaterialTotalPriceBeforeDiscount = totalPriceBeforeDiscount
            .SupplierMaterialCode = supplierMaterialCode
            .DeliveryCost = deliveryCost
            .DeliveryCost2 = deliveryCost2
            .ExtraValue1 = extraValue1
            .ExtraValue2 = extraValue2
            .ExtraValue3 = extraValue3
            .ExtraValue4 = extraValue4
            .ExtraValue5 = extraValue5
            .ExtraText1 = extraText1
            .ExtraText2 = extraText2
            .ExtraText3 = extraText3
            .ExtraText4 = extraText4
            .ExtraText5 = extraText5
            .ReferenceNetPrice = refNetPrice
            .ReferenceProductTax = refProductTax
        End With
    End Sub

    ''' <summary>
    ''' Uses pricePerUnit both as the price before markup and as the final price, with a markup of
    ''' zero. A price of 12.50 therefore gives PricePerUnitBeforeMark 12.50, MarkUpPercent 0 and
    ''' PricePerUnit 12.50.
    ''' </summary>
    Public Shared Sub UpdateJALLABEXMaterialDocDetailData(ByRef mData As MaterialWithDocDetail_Data, ByVal amount As Decimal, ByVal pricePerUnit As Decimal, ByVal totalPriceBeforeDiscount As Decimal, ByVal materialDiscount As Decimal, ByVal discountPercent As Decimal, ByVal discountAmount As Decimal, ByVal materialVAT As Decimal, ByVal materialVATType As Integer, ByVal materialNetPrice As Decimal, ByVal supplierMaterialCode As String, ByVal deliveryCost As Decimal, ByVal deliveryCost2 As Decimal, ByVal extraValue1 As Decimal, ByVal extraValue2 As Decimal, ByVal extraValue3 As Decimal, ByVal extraValue4 As Decimal, ByVal extraValue5 As Decimal, ByVal extraText1 As String, ByVal extraText2 As String, ByVal extraText3 As String, ByVal extraText4 As String, ByVal extraText5 As String, ByVal refNetPrice As Decimal, ByVal refProductTax As Decimal)
        SetMaterialDocDetailData(mData, amount, pricePerUnit, Decimal.Zero, pricePerUnit, totalPriceBeforeDiscount, materialDiscount, discountPercent, discountAmount, materialVAT, materialVATType, materialNetPrice, supplierMaterialCode, deliveryCost, deliveryCost2, extraValue1, extraValue2, extraValue3, extraValue4, extraValue5, extraText1, extraText2, extraText3, extraText4, extraText5, refNetPrice, refProductTax)
    End Sub
    ''' <summary>
    ''' For transfer requests, only the quantity, supplier code, delivery costs, extra fields and
    ''' reference values are kept. Every price, discount and VAT value is set to zero and the VAT
    ''' type to 0, overwriting any earlier pricing on the line.
    ''' </summary>
    Public Shared Sub UpdateTransferRequestMaterialDocDetailData(ByRef mData As MaterialWithDocDetail_Data, ByVal amount As Decimal, ByVal supplierMaterialCode As String, ByVal deliveryCost As Decimal, ByVal deliveryCost2 As Decimal, ByVal extraValue1 As Decimal, ByVal extraValue2 As Decimal, ByVal extraValue3 As Decimal, ByVal extraValue4 As Decimal, ByVal extraValue5 As Decimal, ByVal extraText1 As String, ByVal extraText2 As String, ByVal extraText3 As String, ByVal extraText4 As String, ByVal extraText5 As String, ByVal refNetPrice As Decimal, ByVal refProductTax As Decimal)
        SetMaterialDocDetailData(mData, amount, Decimal.Zero, Decimal.Zero, Decimal.Zero, Decimal.Zero, Decimal.Zero, Decimal.Zero, Decimal.Zero, Decimal.Zero, 0, Decimal.Zero, supplierMaterialCode, deliveryCost, deliveryCost2, extraValue1, extraValue2, extraValue3, extraValue4, extraValue5, extraText1, extraText2, extraText3, extraText4, extraText5, refNetPrice, refProductTax)
    End Sub
    ''' <summary>
    ''' Passes every pricing argument straight through, including markup and the price before
    ''' markup, so the caller supplies the whole set of values.
    ''' </summary>
    Public Shared Sub UpdateTransferWithCostMaterialDocDetailData(ByRef mData As MaterialWithDocDetail_Data, ByVal amount As Decimal, ByVal pricePerUnitBeforeMark As Decimal, ByVal markUpPercent As Decimal, ByVal pricePerUnit As Decimal, ByVal totalPriceBeforeDiscount As Decimal, ByVal materialDiscount As Decimal, ByVal discountPercent As Decimal, ByVal discountAmount As Decimal, ByVal materialVAT As Decimal, ByVal materialVATType As Integer, ByVal materialNetPrice As Decimal, ByVal supplierMaterialCode As String, ByVal deliveryCost As Decimal, ByVal deliveryCost2 As Decimal, ByVal extraValue1 As Decimal, ByVal extraValue2 As Decimal, ByVal extraValue3 As Decimal, ByVal extraValue4 As Decimal, ByVal extraValue5 As Decimal, ByVal extraText1 As String, ByVal extraText2 As String, ByVal extraText3 As String, ByVal extraText4 As String, ByVal extraText5 As String, ByVal refNetPrice As Decimal, ByVal refProductTax As Decimal)
        SetMaterialDocDetailData(mData, amount, pricePerUnitBeforeMark, markUpPercent, pricePerUnit, totalPriceBeforeDiscount, materialDiscount, discountPercent, discountAmount, materialVAT, materialVATType, materialNetPrice, supplierMaterialCode, deliveryCost, deliveryCost2, extraValue1, extraValue2, extraValue3, extraValue4, extraValue5, extraText1, extraText2, extraText3, extraText4, extraText5, refNetPrice, refProductTax)
    End Sub
End Class
''' <summary>
''' Material department row linking a department ID to its group, code and name.
''' </summary>
<Serializable()> _
Public Class ListMaterialDept_Data
    Public MaterialDeptID As Integer
    Public MaterialGroupID As Integer
    Public MaterialDeptCode As String
    Public MaterialDeptName As String

    ''' <summary>
    ''' Factory that sets the four fields from its arguments in the same order as they are declared.
    ''' </summary>
    Public Shared Function NewListMaterialDept(ByVal deptID As Integer, ByVal groupID As Integer, ByVal deptCode As String, ByVal deptName As String) As ListMaterialDept_Data
        Dim newListMaterialDeptData As New ListMaterialDept_Data
        newListMaterialDeptData.MaterialDeptID = deptID
        newListMaterialDeptData.MaterialGroupID = groupID
        newListMaterialDeptData.MaterialDeptCode = deptCode
        newListMaterialDeptData.MaterialDeptName = deptName
        Return newListMaterialDeptData
    End Function

End Class
