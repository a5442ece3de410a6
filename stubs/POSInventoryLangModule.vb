' Stands in for the outside assembly POSInventoryLangModule (texts per language and the document type constants of the inventory screens).

Namespace POSInventoryLangModule

    ''' <summary>Document type IDs of the stock counts and prefinish (Document_Data.DOCUMENTTYPE_*).</summary>
    Public Class DocumentTypeConstant
        Public Const DOCUMENT_TYPE_MONTHLY_STOCK As Integer = 7
        Public Const DOCUMENT_TYPE_INVENTORY_PreFinish As Integer = 12
        Public Const DOCUMENT_TYPE_DAILY_STOCK As Integer = 24
        Public Const DOCUMENT_TYPE_WEEKLY_STOCK As Integer = 30
    End Class

    Public Module POSInventoryLangModule

        ''' <summary>
        ''' Document types of the accounting side that never take the average cost. PO_PR is the
        ''' purchase request (DOCUMENTTYPE_PURCHASE_REQUEST); the others have no document type in
        ''' this database and are numbered after its highest type (64), so they match no stored type.
        ''' </summary>
        Public Enum ENUM_DOCUMENT_TYPE
            PO_PR = 63
            PO_SO = 65
            AR_CN = 66
            PO_DN = 67
            SO_VD = 68
            AP_DN = 69
        End Enum

        ''' <summary>
        ''' The LangText of the row of dtLangData (columns LangID, TextID, LangText, as read from
        ''' LanguageText) for this language and text ID; defaultText when there is none.
        ''' </summary>
        Public Function GetLanguageText(ByVal dtLangData As DataTable, ByVal langID As Integer, ByVal textID As Integer, ByVal defaultText As String) As String
            If dtLangData Is Nothing Then Return defaultText
            For Each row As DataRow In dtLangData.Rows
                If CInt(row("LangID")) = langID AndAlso CInt(row("TextID")) = textID AndAlso Not IsDBNull(row("LangText")) Then
                    Return CStr(row("LangText"))
                End If
            Next
            Return defaultText
        End Function

    End Module

End Namespace
