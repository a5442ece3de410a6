' Holds an editable document template (header fields, detail lines and a price summary) together
' with a light record used for template search results. SetDocumentTypeAndProperty loads the
' document type, its form and its material group type from the database.
' SetSelectMaterialFromThisDocument decides which materials may be chosen. After the detail lines
' are loaded, SetMaxDocDetailID must run before GetMaxDocDetailID hands out new detail IDs.
' CalculateSummaryDocDetailPrice rebuilds DocSummary from TemplateDetailList, and
' SetUpdateDateForThisTemplate writes the update stamp only when ChangeUpdateDate has been raised.
Option Strict On
Imports POSInventoryJALLABEXModule.POSInventoryJALLABEX_Initial_Class
Imports pRoMiSeUtil.pRoMiSeUtil
Imports pRoMiSeProgramProperty.ProgramPropertyFunction
Imports POSDBSQLFront.POSUtilSQL
Imports POSTypeClass.POSTypeClassModule
Imports POSTypeClass
Imports POSMySQL.POSControl
<Serializable()> _
Public Class DocumentTemplate_Data
    Public DocumentType As Integer
    Public DocumentTypeName As String
    Public DocumentForm As Document_Data.DocumentFormType
    Public ComeFromDocumentType As Integer
    Public GoToDocumentType As Integer
    Public DocumentTypeProperty As DocumentTypeProperty_Data


    ''' <summary>
    ''' ClearAllTemplateDataData sets this to -1 as its cleared value.
    ''' </summary>
    Public TemplateStatus As Integer
    Public TemplateID As Integer
    Public TemplateShopID As Integer
    Public TemplateDefaultShopID As Integer
    Public TemplateCode As String
    Public TemplateName As String
    Public TemplateNote As String
    Public FromDate As Date
    Public ToDate As Date

    Public VendorID As Integer
    Public VendorGroupID As Integer
    Public VendorShopID As Integer
    Public DefaultTaxType As Integer

    ''' <summary>
    ''' These lines are the single source for the price summary, the next detail ID and the next
    ''' ordering value.
    ''' </summary>
    Public TemplateDetailList As New List(Of DocumentDetail_Data)
    Public DocSummary As New DocumentPriceSummary_Data

    ''' <summary>
    ''' Counter of the last detail ID handed out; it is seeded by SetMaxDocDetailID and advanced by
    ''' GetMaxDocDetailID.
    ''' </summary>
    Public MaxDocDetailID As Integer

    Public MaterialGroupType As String
    Public GroupOfMaterialUseInThisDocument As String
    Public ListMaterialBy As Integer

    Public TemplateLockProperty As DocumentLockEditProperty_Data
    ''' <summary>
    ''' Dirty flag read by SetUpdateDateForThisTemplate, which lowers it again after writing.
    ''' </summary>
    Public ChangeUpdateDate As Boolean
    Public InsertStaffID As Integer
    Public UpdateStaffID As Integer
    Public CancelStaffID As Integer
    Public InsertDate As Date
    Public UpdateDate As Date
    Public CancelDate As Date
    ''' <summary>
    ''' Resets only the fields set below; code, name, dates, vendor, lock data and DocSummary keep
    ''' their current values.
    ''' </summary>
    Public Sub ClearAllTemplateDataData()
        TemplateStatus = -1

        TemplateID = 0
        TemplateShopID = 0

        TemplateDetailList.Clear()

        ' A new instance is assigned rather than clearing the existing one, so any other holder of
        ' the old object is not affected.
        DocumentTypeProperty = New DocumentTypeProperty_Data
        GroupOfMaterialUseInThisDocument = ""
        ListMaterialBy = 0

        ChangeUpdateDate = False
    End Sub

    Public Sub SetDocumentTypeAndProperty(ByVal dbUtil As CDBUtil, ByVal docConn As MySql.Data.MySqlClient.MySqlConnection, ByVal progrmaPropertyList As List(Of ProgramProperty_Data), ByVal docTypeID As Integer)
        DocumentType = docTypeID

        Dim docTypeDT As DataTable = Document_Data.GetComeFromAndGoToDocumentTypeIDAndDocumentForm(dbUtil, docConn, docTypeID, GoToDocumentType, ComeFromDocumentType, DocumentForm, DocumentTypeProperty)

        ' If there is no row, or MaterialGroupTypeAvailable is DB null, MaterialGroupType becomes
        ' an empty string, never Nothing.
        If docTypeDT.Rows.Count = 0 Then
            MaterialGroupType = ""
        Else
            If IsDBNull(docTypeDT.Rows(0)("MaterialGroupTypeAvailable")) = False Then
                MaterialGroupType = CStr(docTypeDT.Rows(0)("MaterialGroupTypeAvailable"))
            Else
                MaterialGroupType = ""
            End If
        End If

    End Sub
    ''' <summary>
    ''' The group filter is looked up only when the check flag is True and is otherwise empty.
    ''' ListMaterialBy is refreshed either way, with the inventory ID passed as a string.
    ''' </summary>
    Friend Sub SetSelectMaterialFromThisDocument(ByVal dbUtil As CDBUtil, ByVal DocConn As MySql.Data.MySqlClient.MySqlConnection, ByVal invID As Integer, ByVal docTypeID As Integer, ByVal CheckMaterialDataInMaterialDocumentTypeSettingTable As Boolean)
        If CheckMaterialDataInMaterialDocumentTypeSettingTable = True Then
            GroupOfMaterialUseInThisDocument = MaterialSQL.GetGroupOfMaterialIDFromMaterialSelectSetting(dbUtil, DocConn, invID, docTypeID)
        Else
            GroupOfMaterialUseInThisDocument = ""
        End If

        ListMaterialBy = MaterialSQL.ListMaterialFromStockMaterialType(dbUtil, DocConn, docTypeID, CStr(invID))
    End Sub
    Friend Sub SetUpdateDateForThisTemplate(ByVal dbUtil As CDBUtil, ByVal DocConn As MySql.Data.MySqlClient.MySqlConnection, ByVal uStaffID As Integer)
        ' Nothing is written unless the flag is set and the template already has an ID above zero.
        If ChangeUpdateDate = True And TemplateID > 0 Then
            ' The stamp comes from the database server clock, so it does not depend on the
            ' client's local time.
            UpdateDate = GetServerCurrentDateTime(dbUtil, DocConn)
            UpdateStaffID = uStaffID

            Dim dateString As String = FormatDateTimeForMySQL(UpdateDate)
            TemplateSQL.UpdateTemplateUpdateDate(dbUtil, DocConn, TemplateID, TemplateShopID, dateString, UpdateStaffID)

            ' Lowering the flag keeps repeated calls from rewriting the same stamp.
            ChangeUpdateDate = False
        End If
    End Sub
    ''' <summary>
    ''' Scans every loaded line for the highest DocDetailID; an empty list leaves 0, so the first
    ''' new ID will be 1.
    ''' </summary>
    Friend Sub SetMaxDocDetailID()
        MaxDocDetailID = 0
        For Each dDetail As DocumentDetail_Data In TemplateDetailList
            If dDetail.DocDetailID > MaxDocDetailID Then
                MaxDocDetailID = dDetail.DocDetailID
            End If
        Next
    End Sub
    ''' <summary>
    ''' Increments and then returns, so each call yields a new value: with a highest loaded ID of 7,
    ''' successive calls give 8, then 9.
    ''' </summary>
    Friend Function GetMaxDocDetailID() As Integer
        MaxDocDetailID += 1
        Return MaxDocDetailID
    End Function

    ''' <summary>
    ''' Recomputed from the lines on each call and not stored; orderings 1 and 3 give 4, an empty
    ''' list gives 1, and two calls without adding a line return the same number.
    ''' </summary>
    Friend Function GetMaxTemplateOrdering() As Integer
        Dim MaxOrdering As Integer = 0
        For Each tempDetail As DocumentDetail_Data In TemplateDetailList
            If tempDetail.DocDetailOrdering > MaxOrdering Then
                MaxOrdering = tempDetail.DocDetailOrdering
            End If
        Next

        Return MaxOrdering + 1
    End Function

    Friend Sub CalculateSummaryDocDetailPrice(ByVal docDetailTotalPriceRoundType As RoundType)

        ' Totals are zeroed first so that running the calculation again does not double the sums.
        DocSummary.SubTotal = 0
        DocSummary.Discount = 0
        DocSummary.TotalVAT = 0
        DocSummary.NetPrice = 0
        DocSummary.SubTotal_MaterialNoVAT = 0
        DocSummary.SubTotal_MaterialHasVAT = 0
        DocSummary.NetPrice_MaterialNoVAT = 0
        DocSummary.NetPrice_MaterialHasVAT = 0

        For Each summaryDocDetail As DocumentDetail_Data In TemplateDetailList
            With DocSummary
                .SubTotal += summaryDocDetail.MaterialTotalPriceBeforeDiscount
                .Discount += summaryDocDetail.MaterialDiscount
                .TotalVAT += summaryDocDetail.MaterialVAT
                .NetPrice += summaryDocDetail.MaterialNetPrice

                ' A MaterialVATType of 0 counts as non-VAT; any other value, negative ones
                ' included, counts as VAT-bearing.
                Select Case summaryDocDetail.MaterialVATType
                    Case 0
                        .SubTotal_MaterialNoVAT += summaryDocDetail.MaterialTotalPriceBeforeDiscount
                        .NetPrice_MaterialNoVAT += summaryDocDetail.MaterialNetPrice
                    Case Else
                        .SubTotal_MaterialHasVAT += summaryDocDetail.MaterialTotalPriceBeforeDiscount
                        .NetPrice_MaterialHasVAT += summaryDocDetail.MaterialNetPrice
                End Select
            End With
        Next

        ' The grand total is net price plus VAT; for example, a net of 100 with 7 VAT gives 107.
        DocSummary.GrandTotal = DocSummary.NetPrice + DocSummary.TotalVAT

        ' Only vendor and customer forms round the grand total using the supplied round type.
        ' Other forms keep the exact sum, and the other totals are never rounded here.
        Select Case DocumentForm
            Case Document_Data.DocumentFormType.WithVendorForm, Document_Data.DocumentFormType.WithCustomerForm
                DocSummary.GrandTotal = RoundingPrice(DocSummary.GrandTotal, docDetailTotalPriceRoundType, CType(0, RoundTo), 0)
            Case Else

        End Select
    End Sub

End Class
''' <summary>
''' Flat snapshot of one template's header, used to list search matches without loading detail
''' lines.
''' </summary>
<Serializable()> _
Public Class SearchTemplateResult_Data
    Public TemplateID As Integer
    Public TemplateShopID As Integer
    Public TemplateStatus As Integer
    Public DocumentType As Integer
    Public DocumentTypeName As String

    Public TemplateCode As String
    Public TemplateName As String
    Public TemplateNote As String
    Public FromDate As Date
    Public ToDate As Date
    Public VendorID As Integer
    ''' <summary>
    ''' Note that tempNote is the last parameter even though TemplateNote is stored before the
    ''' dates.
    ''' </summary>
    Public Shared Function NewSearchTemplateResult(ByVal tempID As Integer, ByVal tempShopID As Integer, ByVal tempStatus As Integer, ByVal docType As Integer _
                                                   , ByVal docTypeName As String, ByVal tempCode As String, ByVal tempName As String _
                                                   , ByVal fromDate As Date, ByVal toDate As Date, ByVal vendorID As Integer, ByVal tempNote As String) As SearchTemplateResult_Data
        Dim str As New SearchTemplateResult_Data

        str.TemplateID = tempID
        str.TemplateShopID = tempShopID
        str.TemplateStatus = tempStatus
        str.DocumentType = docType
        str.DocumentTypeName = docTypeName
        str.TemplateCode = tempCode
        str.TemplateName = tempName
        str.TemplateNote = tempNote
        str.FromDate = fromDate
        str.ToDate = toDate
        str.VendorID = vendorID

        Return str
    End Function

    ''' <summary>
    ''' Builds a new instance field by field through NewSearchTemplateResult. Since the string
    ''' fields are immutable, changing the copy's fields does not touch the original.
    ''' </summary>
    Public Shared Function CopySearchTemplateResult(ByVal originalTemplateResult As SearchTemplateResult_Data) As SearchTemplateResult_Data
        Return NewSearchTemplateResult(originalTemplateResult.TemplateID, originalTemplateResult.TemplateShopID, originalTemplateResult.TemplateStatus, originalTemplateResult.DocumentType _
                                       , originalTemplateResult.DocumentTypeName, originalTemplateResult.TemplateCode, originalTemplateResult.TemplateName _
                                       , originalTemplateResult.FromDate, originalTemplateResult.ToDate, originalTemplateResult.VendorID, originalTemplateResult.TemplateNote)
    End Function
End Class
