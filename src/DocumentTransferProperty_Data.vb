''' <summary>
''' Values of DocumentTypeFromTransferGroup_Data.AutoDROTypeWhenApproveTransfer. None (0) means no
''' DRO is created when a transfer is approved; any other value is the document type ID of the
''' DRO created (GetDocumentTransferGroupProperty turns the stored 1 into 39, the direct RO).
''' </summary>
Public Class DocumentTransferProperty_Data
    Public Enum AutoDroTypeValue
        None = 0
    End Enum
End Class
