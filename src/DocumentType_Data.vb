''' <summary>
''' Holds serializable data for inventory documents: settings per document type, price totals, alert
''' lists, material units, search results and inventory list entries. NewDocumentTypeProperty builds
''' the settings for a document type. It reads the first row of a DataTable column by column, or its
''' overload first fetches that table with InventorySQL.GetDocumentTypeProperty on a given MySQL
''' connection. The other classes are public fields that callers fill. Three of them add static
''' factories that copy their arguments into a new instance, and the material unit factory also
''' turns zero ratios into 1. CopySearchDocumentResult is built on NewSearchDocumentResult, so both
''' depend on that factory's parameter order.
''' </summary>
<Serializable()> Public Class DocumentTypeProperty_Data
    Public DocumentTypeID As Integer = 0
    Public IsUseCompareForm As Boolean = False
    ''' <summary>
    ''' Starts at DEFAULTPRICE_MATERIALDEFAULTPRICE (1), which is also the fallback when the
    ''' DefaultPriceType column cannot be read.
    ''' </summary>
    Public UseDefaultPriceType As Integer = DEFAULTPRICE_MATERIALDEFAULTPRICE
    Public DefaultPriceFromToInvID As Integer = 0
    Public CanEditDocDetailOnlyAmount As Integer = 0
    Public NewDocumentOnlyFromTemplate As Integer = 0
    Public DisplayLastOrderAmount As Boolean = False
    ''' <summary>
    ''' Has no initializer, so as a Decimal it starts at 0, the same value the reader falls back to.
    ''' </summary>
    Public CanReceiveAmountUpToPercent As Decimal
    ''' <summary>
    ''' Stays 0 when the table is empty. When a row exists it ends as 1, 64 or 0, by the
    ''' normalization in NewDocumentTypeProperty.
    ''' </summary>
    Public YieldDocumentTypeIDWhenApprove As Integer = 0
    Public CheckStockWhenApprovePrfinish As Boolean = False
    Public HasOrderAmountDocumentForPrefinish As Boolean = False
    Public DocumentDateAsCurrentDateWhenApproveDate As Boolean = False
    Public RefreshCurrentStockWhenLoaDocument As Boolean = False

    ''' <summary>
    ''' Codes for UseDefaultPriceType. Within this code only DEFAULTPRICE_MATERIALDEFAULTPRICE is
    ''' referenced, and the reader stores whatever integer the DefaultPriceType column holds without
    ''' checking it against this set.
    ''' </summary>
    Public Const DEFAULTPRICE_MATERIALDEFAULTPRICE As Integer = 1
    Public Const DEFAULTPRICE_MATERIALCOSTTABLE As Integer = 2
    Public Const DEFAULTPRICE_MATERIALTRANSFERPRICE As Integer = 3
    Public Const DEFAULTPRICE_AVERAGEPRICE As Integer = 4
    Public Const DEFAULTPRICE_MATERIALDEFAULTTRANSFERPRICE As Integer = 5
    Public Const DEFAULTPRICE_MATERIALDEFAULTTRANSFERPRICE_EACHTOINVENTORY As Integer = 6


    ''' <summary>
    ''' Builds settings for one document type from the first row of dtDocTypeProperty and ignores
    ''' any further rows. An empty table returns an object holding only DocumentTypeID plus the
    ''' field defaults. Most columns are read inside their own Try, so a missing column or an
    ''' unconvertible value falls back to a default and the rest still load. IsUseCompareForm and
    ''' the two Columns.Contains-guarded flags have no Try, so a failure there propagates to the
    ''' caller.
    ''' </summary>
    Public Shared Function NewDocumentTypeProperty(ByVal docTypeID As Integer, ByVal dtDocTypeProperty As DataTable) As DocumentTypeProperty_Data
        Dim docTypeProperty As New DocumentTypeProperty_Data

        ' Set before the row check, so it is filled even when the table is empty.
        docTypeProperty.DocumentTypeID = docTypeID

        If (dtDocTypeProperty.Rows.Count > 0) Then
            ' Read outside any Try, so a missing IsUseCompareForm column, or a value that the
            ' late-bound compare with 1 cannot handle, throws out of the method. Only exactly 1
            ' gives True; 0, 2 or -1 give False.
            If dtDocTypeProperty.Rows(0).Item("IsUseCompareForm") = 1 Then
                docTypeProperty.IsUseCompareForm = True
            Else
                docTypeProperty.IsUseCompareForm = False
            End If
            Try
                ' Assigned through implicit conversion. DBNull, a missing column or a non-numeric
                ' value lands in the Catch and restores 1, while an unlisted code such as 9 is
                ' kept as is.
                docTypeProperty.UseDefaultPriceType = dtDocTypeProperty.Rows(0).Item("DefaultPriceType")
            Catch ex As Exception
                docTypeProperty.UseDefaultPriceType = DocumentTypeProperty_Data.DEFAULTPRICE_MATERIALDEFAULTPRICE
            End Try
            Try
                docTypeProperty.DefaultPriceFromToInvID = dtDocTypeProperty.Rows(0).Item("DefaultPriceFromToInvID")
            Catch ex As Exception
                docTypeProperty.DefaultPriceFromToInvID = 0
            End Try
            Try
                ' The column name differs from the field: CanEditOnlyAmount feeds
                ' CanEditDocDetailOnlyAmount, stored as the raw integer rather than a Boolean.
                docTypeProperty.CanEditDocDetailOnlyAmount = dtDocTypeProperty.Rows(0).Item("CanEditOnlyAmount")
            Catch ex As Exception
                docTypeProperty.CanEditDocDetailOnlyAmount = 0
            End Try
            Try
                docTypeProperty.NewDocumentOnlyFromTemplate = dtDocTypeProperty.Rows(0).Item("NewDocumentOnlyFromTemplate")
            Catch ex As Exception
                docTypeProperty.NewDocumentOnlyFromTemplate = 0
            End Try
            Try
                ' Reads column DisplayLastOrderAmountInDocDetail. Only a value of 1 sets True, and
                ' any read or compare failure leaves False.
                If dtDocTypeProperty.Rows(0).Item("DisplayLastOrderAmountInDocDetail") = 1 Then
                    docTypeProperty.DisplayLastOrderAmount = True
                Else
                    docTypeProperty.DisplayLastOrderAmount = False
                End If
            Catch ex As Exception
                docTypeProperty.DisplayLastOrderAmount = False
            End Try
            Try
                ' Any conversion failure, including DBNull, gives 0.
                docTypeProperty.CanReceiveAmountUpToPercent = dtDocTypeProperty.Rows(0).Item("CanReceiveAmountUpToPercent")
            Catch ex As Exception
                docTypeProperty.CanReceiveAmountUpToPercent = 0
            End Try

            Try
                ' Normalizes the raw column value: 1 stays 1 and any other number becomes 64, so a
                ' stored 0 or 5 both end as 64. Only a read or conversion failure, such as DBNull
                ' or a missing column, yields 0, the same as for an empty table.
                docTypeProperty.YieldDocumentTypeIDWhenApprove = dtDocTypeProperty.Rows(0).Item("YieldDocumentTypeWhenApproveRODocument")
                If docTypeProperty.YieldDocumentTypeIDWhenApprove <> 1 Then
                    docTypeProperty.YieldDocumentTypeIDWhenApprove = 64
                End If
            Catch ex As Exception
                docTypeProperty.YieldDocumentTypeIDWhenApprove = 0
            End Try

            Try
                ' The column is spelled Prefinish while the field is
                ' CheckStockWhenApprovePrfinish. A value of 1 gives True; anything else or a
                ' failed read gives False.
                If dtDocTypeProperty.Rows(0).Item("CheckStockWhenApprovePrefinish") = 1 Then
                    docTypeProperty.CheckStockWhenApprovePrfinish = True
                Else
                    docTypeProperty.CheckStockWhenApprovePrfinish = False
                End If
            Catch ex As Exception
                docTypeProperty.CheckStockWhenApprovePrfinish = False
            End Try
            Try
                If dtDocTypeProperty.Rows(0).Item("HasOrderAmountDocumentForPrefinish") = 1 Then
                    docTypeProperty.HasOrderAmountDocumentForPrefinish = True
                Else
                    docTypeProperty.HasOrderAmountDocumentForPrefinish = False
                End If
            Catch ex As Exception
                docTypeProperty.HasOrderAmountDocumentForPrefinish = False
            End Try
            ' Guarded with Columns.Contains rather than Try, so a table lacking the column yields
            ' False. A present column whose value cannot be compared with 1 raises an exception to
            ' the caller.
            If dtDocTypeProperty.Columns.Contains("DocumentDateAsCurrentDateWhenApprove") = True Then
                If dtDocTypeProperty.Rows(0).Item("DocumentDateAsCurrentDateWhenApprove") = 1 Then
                    docTypeProperty.DocumentDateAsCurrentDateWhenApproveDate = True
                Else
                    docTypeProperty.DocumentDateAsCurrentDateWhenApproveDate = False
                End If
            Else
                docTypeProperty.DocumentDateAsCurrentDateWhenApproveDate = False
            End If

            ' Column RefreshCurrentStockWhenLoadDocument sets the field spelled
            ' RefreshCurrentStockWhenLoaDocument, with the same missing-column rule as above.
            If dtDocTypeProperty.Columns.Contains("RefreshCurrentStockWhenLoadDocument") = True Then
                If dtDocTypeProperty.Rows(0).Item("RefreshCurrentStockWhenLoadDocument") = 1 Then
                    docTypeProperty.RefreshCurrentStockWhenLoaDocument = True
                Else
                    docTypeProperty.RefreshCurrentStockWhenLoaDocument = False
                End If
            Else
                docTypeProperty.RefreshCurrentStockWhenLoaDocument = False
            End If

        End If

        Return docTypeProperty
    End Function

    ''' <summary>
    ''' Fetches the property table with InventorySQL.GetDocumentTypeProperty using the caller's
    ''' utility object and connection, then applies the row-reading rules of the DataTable overload.
    ''' </summary>
    Public Shared Function NewDocumentTypeProperty(dbUtil As POSMySQL.POSControl.CDBUtil, docConn As MySql.Data.MySqlClient.MySqlConnection, docTypeID As Integer) As DocumentTypeProperty_Data

        Dim dtDocTypeProperty As DataTable = InventorySQL.GetDocumentTypeProperty(dbUtil, docConn, docTypeID)
        Return NewDocumentTypeProperty(docTypeID, dtDocTypeProperty)

    End Function
End Class

''' <summary>
''' Holds a document's totals as public Decimal fields. No code here computes them or checks that
''' GrandTotal agrees with NetPrice and TotalVAT, so consistency rests with whoever fills them.
''' </summary>
<Serializable()> Public Class DocumentPriceSummary_Data
    Public SubTotal As Decimal
    Public Discount As Decimal
    Public NetPrice As Decimal
    Public TotalVAT As Decimal
    Public GrandTotal As Decimal

    ''' <summary>
    ''' A second set of subtotals and net prices split by material VAT status. Like the main totals
    ''' they default to 0, and nothing here links the two sets.
    ''' </summary>
    Public SubTotal_MaterialNoVAT As Decimal
    Public SubTotal_MaterialHasVAT As Decimal
    Public NetPrice_MaterialNoVAT As Decimal
    Public NetPrice_MaterialHasVAT As Decimal

End Class
''' <summary>
''' Groups alerts of one document type. The list is created with the object, so it starts empty
''' rather than Nothing.
''' </summary>
<Serializable()> Public Class GroupOfAlertDocumentFromOtherInventory_Data
    Public DocumentTypeID As Integer
    Public DocumentTypeName As String
    Public AlertDocumentList As New List(Of AlertDocumentFromOtherInventory_Data)
End Class
''' <summary>
''' Flat record for one alert. Date fields the filler does not assign stay at Date.MinValue, and
''' String fields stay Nothing.
''' </summary>
<Serializable()> Public Class AlertDocumentFromOtherInventory_Data
    Public DocumentID As Integer
    Public ShopID As Integer
    Public DocumentTypeID As Integer
    Public DocumentTypeName As String
    Public IsAddReduceDoc As Boolean
    Public DocumentStatus As Integer
    Public DocumentDate As Date
    Public DocumentDueDate As Date
    Public DocumentBatchID As Integer
    Public DocumentBatchShopID As Integer
    Public FromInventoryName As String
    Public ToInventoryName As String
    Public FromInventoryID As Integer
    Public ToInventoryID As Integer
    Public DocumentNumber As String
    Public DocumentNote As String
    Public InvoiceRef As String
    Public StaffID As String
    Public StaffCode As String
    Public StaffFirstName As String
    Public StaffLastName As String
    Public InsertDateTime As Date
    Public ApproveDateTime As Date
    Public VoidDateTime As Date
    Public UpdateDate As Date
    Public VendorID As Integer
    Public VendorCode As String
    Public VendorName As String
End Class

''' <summary>
''' Follows the same grouping pattern as GroupOfAlertDocumentFromOtherInventory_Data, keyed by batch
''' type, with an AlertDocumentBatchList that starts empty.
''' </summary>
<Serializable()> Public Class GroupOfAlertDocumentBatch_Data
    Public BatchTypeID As Integer
    Public BatchTypeName As String
    Public AlertDocumentBatchList As New List(Of AlertDocumentBatch_Data)
End Class

''' <summary>
''' Flat record for one alert batch. Unset Date fields keep Date.MinValue and unset strings stay
''' Nothing.
''' </summary>
<Serializable()> Public Class AlertDocumentBatch_Data
    Public DocumentBatchID As Integer
    Public ShopID As Integer
    Public BatchTypeID As Integer
    Public BatchTypeName As String
    Public BatchStatus As Integer
    Public BatchDate As Date
    Public BatchNumber As String
    Public BatchName As String
    Public BatchNote As String
    Public InventoryID As Integer
    Public InventoryName As String
    Public StaffID As String
    Public StaffCode As String
    Public StaffFirstName As String
    Public StaffLastName As String
    Public InsertDateTime As Date
    Public ApproveDateTime As Date
    Public VoidDateTime As Date
    Public UpdateDate As Date
End Class

''' <summary>
''' Holds one small/large unit pairing for a material in a document detail line, with its default
''' price and the last recorded amount, net price, tax and date.
''' </summary>
<Serializable()> Public Class MaterialUnitForDocDetail_Data
    Public UnitSmallID As Integer
    Public UnitSmallName As String
    Public UnitSmallRatio As Decimal
    Public UnitLargeID As Integer
    Public UnitLargeName As String
    Public UnitLargeRatio As Decimal
    Public IsDefault As Boolean
    Public DefaultPrice As Decimal
    Public LastAmount As Decimal
    Public LastNetPrice As Decimal
    Public LastTax As Decimal
    Public LastDate As Date

    ''' <summary>
    ''' Copies its arguments into a new instance and turns isDefault into a Boolean, where only 1 is
    ''' True. It also replaces a zero ratio with 1: small ratio 0 and large ratio 12 become 1 and
    ''' 12, while a negative ratio is kept unchanged. Prices and the date pass through unchecked.
    ''' </summary>
    Public Shared Function NewMaterialUnit(ByVal unitSmallID As Integer, ByVal unitSmallName As String, ByVal unitSmallRatio As Decimal, ByVal unitLargeID As Integer, ByVal unitLargeName As String, ByVal unitLargeRatio As Decimal, isDefault As Integer, ByVal defaultPrice As Decimal, ByVal lastAmount As Decimal, ByVal lastNetPrice As Decimal, ByVal lastTax As Decimal, ByVal lastDate As Date) As MaterialUnitForDocDetail_Data
        Dim unitObj As New MaterialUnitForDocDetail_Data
        unitObj.UnitSmallID = unitSmallID
        unitObj.UnitSmallName = unitSmallName
        unitObj.UnitSmallRatio = unitSmallRatio
        unitObj.UnitLargeID = unitLargeID
        unitObj.UnitLargeName = unitLargeName
        unitObj.UnitLargeRatio = unitLargeRatio
        If isDefault = 1 Then
            unitObj.IsDefault = True
        Else
            unitObj.IsDefault = False
        End If
        unitObj.DefaultPrice = defaultPrice
        ' Runs after the raw ratios are stored, so it corrects the stored copy. Each ratio is
        ' checked on its own.
        If unitObj.UnitLargeRatio = 0 Then
            unitObj.UnitLargeRatio = 1
        End If
        If unitObj.UnitSmallRatio = 0 Then
            unitObj.UnitSmallRatio = 1
        End If
        unitObj.LastAmount = lastAmount
        unitObj.LastNetPrice = lastNetPrice
        unitObj.LastTax = lastTax
        unitObj.LastDate = lastDate
        Return unitObj
    End Function

End Class


''' <summary>
''' One row of a document search result, covering the document, its referenced document,
''' inventories, vendor and adjust-document counts.
''' </summary>
<Serializable()> Public Class SearchDocumentResult_Data
    Public DocumentID As Integer
    Public DocumentShopID As Integer
    Public DocumentStatus As Integer
    Public DocumentType As Integer
    Public DocumentTypeName As String
    Public DocumentRefID As Integer
    Public DocumentRefShopID As Integer
    Public DocumentRefStatus As Integer
    Public DocumentRefDocumentType As Integer
    Public DocumentRefDocumentTypeName As String
    Public DocumentDate As Date
    Public DueDate As Date
    Public DocumentNumber As String
    Public DocumentRefNumber As String
    ''' <summary>
    ''' Not a parameter of NewSearchDocumentResult, so it stays Nothing unless set after
    ''' construction, as CopySearchDocumentResult does.
    ''' </summary>
    Public ToDocumentNumber As String

    Public DocumentInventoryID As Integer
    Public DocumentInvetoryName As String
    Public DocumentToInventoryID As Integer
    Public DocumentToInventoryName As String
    Public DocumentFromInventoryID As Integer
    Public DocumentFromInventoryName As String

    Public DocumentNote As String
    Public InvoiceRef As String
    Public DocumentReceiveBy As Integer

    Public VendorID As Integer
    Public VendorGroupID As Integer
    Public VendorShopID As Integer
    Public VendorCode As String
    Public VendorName As String

    Public NoOfAllAdjustDocument As Integer
    Public NoOfWorkingAdjustDocument As Integer

    Public Shared Function NewSearchDocumentResult(ByVal docID As Integer, ByVal docShopID As Integer, docStatus As Integer, docReceiveBy As Integer, ByVal docType As Integer, ByVal docTypeName As String, ByVal docRefID As Integer, ByVal docRefShopID As Integer, ByVal docRefStatus As Integer, ByVal docRefDocType As Integer, ByVal docRefDocTypeName As String, ByVal docDate As Date, ByVal dueDate As Date, ByVal docNumber As String, ByVal docRefNumber As String, ByVal docInvID As Integer, ByVal docInvName As String, ByVal docToInvID As String, ByVal docToInvName As String, ByVal docFromInvID As Integer, ByVal docFromInvName As String, ByVal docNote As String, ByVal invoiceRef As String, ByVal vendorID As Integer, ByVal vendorGroupID As Integer, ByVal vendorShopID As Integer, ByVal vendorCode As String, ByVal vendorName As String, ByVal noAllAdjustDoc As Integer, ByVal noWorkingAdjustDoc As Integer) As SearchDocumentResult_Data
        Dim docObj As New SearchDocumentResult_Data

        docObj.DocumentID = docID
        docObj.DocumentShopID = docShopID
        docObj.DocumentStatus = docStatus
        docObj.DocumentReceiveBy = docReceiveBy
        docObj.DocumentType = docType
        docObj.DocumentTypeName = docTypeName
        docObj.DocumentRefID = docRefID
        docObj.DocumentRefShopID = docRefShopID
        docObj.DocumentRefStatus = docRefStatus
        docObj.DocumentRefDocumentType = docRefDocType
        docObj.DocumentRefDocumentTypeName = docRefDocTypeName
        docObj.DocumentDate = docDate
        docObj.DueDate = dueDate
        docObj.DocumentNumber = docNumber
        docObj.DocumentRefNumber = docRefNumber
        docObj.DocumentInventoryID = docInvID
        docObj.DocumentInvetoryName = docInvName
        ' docToInvID is declared As String while the field is Integer, so the value is converted
        ' on assignment. A string such as "12" stores 12, and a non-numeric string throws
        ' InvalidCastException.
        docObj.DocumentToInventoryID = docToInvID
        docObj.DocumentToInventoryName = docToInvName
        docObj.DocumentFromInventoryID = docFromInvID
        docObj.DocumentFromInventoryName = docFromInvName
        docObj.DocumentNote = docNote
        docObj.InvoiceRef = invoiceRef

        docObj.VendorID = vendorID
        docObj.VendorGroupID = vendorGroupID
        docObj.VendorShopID = vendorShopID
        docObj.VendorCode = vendorCode
        docObj.VendorName = vendorName

        ' Both adjust-document counts are stored as given, with no check that the working count
        ' stays within the total.
        docObj.NoOfAllAdjustDocument = noAllAdjustDoc
        docObj.NoOfWorkingAdjustDocument = noWorkingAdjustDoc
        Return docObj
    End Function

    ''' <summary>
    ''' Builds a new instance by passing every field except ToDocumentNumber, in parameter order, to
    ''' NewSearchDocumentResult, then sets ToDocumentNumber on the result. A field added to the class
    ''' must be added to both methods, or the copy leaves it at its default. The copy is
    ''' shallow: String fields refer to the same
    ''' immutable strings.
    ''' </summary>
    Public Shared Function CopySearchDocumentResult(originalDocumentResult As SearchDocumentResult_Data) As SearchDocumentResult_Data
        Dim copyResult As SearchDocumentResult_Data = SearchDocumentResult_Data.NewSearchDocumentResult(originalDocumentResult.DocumentID,
                                                                 originalDocumentResult.DocumentShopID,
                                                                 originalDocumentResult.DocumentStatus,
                                                                 originalDocumentResult.DocumentReceiveBy,
                                                                 originalDocumentResult.DocumentType,
                                                                 originalDocumentResult.DocumentTypeName,
                                                                 originalDocumentResult.DocumentRefID,
                                                                 originalDocumentResult.DocumentRefShopID,
                                                                 originalDocumentResult.DocumentRefStatus,
                                                                 originalDocumentResult.DocumentRefDocumentType,
                                                                 originalDocumentResult.DocumentRefDocumentTypeName,
                                                                 originalDocumentResult.DocumentDate,
                                                                 originalDocumentResult.DueDate,
                                                                 originalDocumentResult.DocumentNumber,
                                                                 originalDocumentResult.DocumentRefNumber,
                                                                 originalDocumentResult.DocumentInventoryID,
                                                                 originalDocumentResult.DocumentInvetoryName,
                                                                 originalDocumentResult.DocumentToInventoryID,
                                                                 originalDocumentResult.DocumentToInventoryName,
                                                                 originalDocumentResult.DocumentFromInventoryID,
                                                                 originalDocumentResult.DocumentFromInventoryName,
                                                                 originalDocumentResult.DocumentNote,
                                                                 originalDocumentResult.InvoiceRef,
                                                                 originalDocumentResult.VendorID,
                                                                 originalDocumentResult.VendorGroupID,
                                                                 originalDocumentResult.VendorShopID,
                                                                 originalDocumentResult.VendorCode,
                                                                 originalDocumentResult.VendorName,
                                                                 originalDocumentResult.NoOfAllAdjustDocument,
                                                                 originalDocumentResult.NoOfWorkingAdjustDocument
                                                                 )
        copyResult.ToDocumentNumber = originalDocumentResult.ToDocumentNumber
        Return copyResult
    End Function
End Class
''' <summary>
''' Minimal inventory entry for lists. NewListInventory copies the three values as given, with no
''' check on the ID or on blank names.
''' </summary>
<Serializable()> Public Class ListInventory_Data
    Public InventoryID As Integer
    Public InventoryCode As String
    Public InventoryName As String
    Public Shared Function NewListInventory(ByVal invID As Integer, ByVal invCode As String, ByVal invName As String) As ListInventory_Data
        Dim invObj As New ListInventory_Data
        invObj.InventoryID = invID
        invObj.InventoryCode = invCode
        invObj.InventoryName = invName
        Return invObj
    End Function
End Class
