''' <summary>
''' Wraps the main document and all its adjust documents, so several adjust documents can be held
''' and saved together.
''' </summary>
Public Class AdjustDocumentDisplay_Data
    'This class act as the outer data class for the display of the adjust document
    'When save, this can be used for save more than 1 document at a time with multiple formula for PO
    Public MainDocumentID As Integer
    Public MainDocumentShopID As Integer
    Public MainDocumentType As Integer
    Public MainDocumentStatus As Integer
    Public MainDocumentNumber As String
    Public MainDocumentDate As Date
    Public MainDocumentInventoryID As Integer
    Public CanAddEditAdjustDocument As Boolean 'Mark as the document can orNot Add/Edit the Adjust, this was marked and checked from the property of Main DocumentTypeID
    Public AdjustDocumentType As Integer
    Public AdjustDocumentDataList As List(Of AdjustDocument_Data)           'The list of the Adjust document
    Public AdjustDocDetailList As List(Of AdjustDocumentDetail_Data)        'This list is the overall list (or create with the property List Multiple by No), this list use for the next / later use in ListByStockLeft

    ''' <summary>
    ''' Both lists start empty rather than Nothing, so callers can add to them without a check.
    ''' </summary>
    Public Sub New()
        AdjustDocumentDataList = New List(Of AdjustDocument_Data)
        AdjustDocDetailList = New List(Of AdjustDocumentDetail_Data)
    End Sub
End Class
