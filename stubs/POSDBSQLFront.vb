' Stands in for the outside assembly POSDBSQLFront (SQL helpers of the front database: server time, error log, document IDs, staff, and the document/batch enums).
Imports MySql.Data.MySqlClient
Imports POSMySQL.POSControl

Namespace POSDBSQLFront

    ''' <summary>Document type IDs (DocumentType.DocumentTypeID, Document_Data.DOCUMENTTYPE_*).</summary>
    Public Enum DocType
        ''' <summary>No document type of the schema stands for it: no stored document has type 0.</summary>
        ShiftChangeSummary = 0
        ReceivedOrder = 2           'DOCUMENTTYPE_ROPO
        StockTransfer = 3           'DOCUMENTTYPE_TRANSFER
        SaleDaily = 20              'DOCUMENTTYPE_SALE
        ReceivedStock = 39          'DOCUMENTTYPE_DIRECTRO
        CFStockRequest = 1002       'DOCUMENTTYPE_REQUESTBAKERY_DORO
    End Enum

    ''' <summary>Batch types (DocumentBatch.BatchTypeID, the document type of the batch's documents).</summary>
    Public Enum BatchType
        StockRequestBatch = 17      'DOCUMENTTYPE_REQUEST
        CFStockRequestBatch = 1002  'DOCUMENTTYPE_REQUESTBAKERY_DORO
    End Enum

    ''' <summary>DocumentBatch.BatchStatus (1 working, 2 approved).</summary>
    Public Enum BatchStatus
        NotYetApprove = 1
        Complete = 2
    End Enum

    ''' <summary>DocumentBatch.BatchStatus of an approved batch.</summary>
    Public Enum DocumentBatchStatus
        Approve = 2
    End Enum

    ''' <summary>Document.DocumentStatus of an approved document (DOCUMENTSTATUS_APPROVE).</summary>
    Public Enum ApproveStatus
        Approved = 2
    End Enum

    ''' <summary>VAT type of an imported line, the same numbers as DocDetail.ProductTaxType.</summary>
    Public Enum VatType
        Novat = 0
        VatOutsideInPrice = 1       'VAT added on top of the price (TAXTYPE_EXCLUDEVAT)
        VatInsideInPrice = 2        'price includes VAT (TAXTYPE_INCLUDEVAT)
    End Enum

    Public Module POSUtilSQL

        ''' <summary>The database server's clock.</summary>
        Public Function GetServerCurrentDateTime(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection) As Date
            Dim dt As DataTable = dbUtil.List("SELECT NOW() AS ServerDateTime", objCnn)
            Return CDate(dt.Rows(0)("ServerDateTime"))
        End Function

        ''' <summary>Writes the text into the error log, stamped with the server's time.</summary>
        Public Sub InsertErrorDetail(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal errorDetail As String)
            ExecuteWithParameters("INSERT INTO ErrorLog (ErrorDate, ErrorDetail) VALUES (NOW(), @detail)", objCnn, Nothing, _
                                  New MySqlParameter("@detail", errorDetail))
        End Sub

        ''' <summary>True when the current database has a table of that name.</summary>
        Public Function IsTableExist(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal tableName As String) As Boolean
            Dim dt As DataTable = ListWithParameters("SELECT COUNT(*) AS NumTable FROM information_schema.TABLES " & _
                                                     "WHERE TABLE_SCHEMA = DATABASE() AND LOWER(TABLE_NAME) = LOWER(@name)", objCnn, Nothing, _
                                                     New MySqlParameter("@name", tableName))
            Return CInt(dt.Rows(0)("NumTable")) > 0
        End Function

        ''' <summary>Name of the province in the language, or "" when it has no row.</summary>
        Public Function GetProvince(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal provinceID As Integer, ByVal langID As Integer) As String
            Dim dt As DataTable = ListWithParameters("SELECT ProvinceName FROM Provinces WHERE ProvinceID = @province AND LangID = @lang", objCnn, Nothing, _
                                                     New MySqlParameter("@province", provinceID), New MySqlParameter("@lang", langID))
            If dt.Rows.Count = 0 OrElse IsDBNull(dt.Rows(0)("ProvinceName")) Then Return ""
            Return CStr(dt.Rows(0)("ProvinceName"))
        End Function
    End Module

    Public Class POSDocumentIDSQL

        ''' <summary>
        ''' Hands out the next DocumentID of the shop from its MaxDocumentID counter
        ''' (IsDocumentOrBatch 0), by the rules of InventoryForInterface.GetNewDocumentIDFromMaxDocumentID:
        ''' the head office (shop 1) counts from 1; another shop uses IDs from 500000 up when
        ''' headOrBranch is 0 (head) and IDs below 500000 otherwise. A counter outside the range
        ''' asked for is rebuilt from the highest DocumentID of the shop in Document.
        ''' </summary>
        Public Shared Function GetNewDocumentID(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, _
                                                ByVal headOrBranch As Integer, ByVal docShopID As Integer) As Integer
            Const rangeBoundary As Integer = 500000
            Dim shop As New MySqlParameter("@shop", docShopID)
            Dim newID As Integer
            Dim isRebuild As Boolean = True

            Dim dt As DataTable = ListWithParameters("SELECT MaxDocumentID FROM MaxDocumentID WHERE ShopID = @shop AND IsDocumentOrBatch = 0", objCnn, objTrans, shop.Clone())
            If dt.Rows.Count <> 0 Then
                newID = CInt(dt.Rows(0)("MaxDocumentID")) + 1
                If docShopID <> 1 Then
                    If headOrBranch = 0 Then
                        isRebuild = newID <= rangeBoundary
                    Else
                        isRebuild = Not (newID > 0 And newID <= rangeBoundary)
                    End If
                    If isRebuild Then
                        ExecuteWithParameters("DELETE FROM MaxDocumentID WHERE ShopID = @shop AND IsDocumentOrBatch = 0", objCnn, objTrans, shop.Clone())
                    End If
                Else
                    isRebuild = False
                End If
            End If

            If isRebuild Then
                dt = ListWithParameters("SELECT MAX(DocumentID) AS MaxDocID, COUNT(DocumentID) AS NumRow FROM Document WHERE ShopID = @shop", objCnn, objTrans, shop.Clone())
                If CInt(dt.Rows(0)("NumRow")) <> 0 Then
                    newID = CInt(dt.Rows(0)("MaxDocID")) + 1
                ElseIf docShopID <> 1 And headOrBranch = 0 Then
                    newID = rangeBoundary
                Else
                    newID = 1
                End If

                If docShopID <> 1 Then
                    If headOrBranch = 0 Then
                        If newID < rangeBoundary Then newID = rangeBoundary
                    ElseIf newID > rangeBoundary Then
                        ' The shop's highest ID is in the upper range: continue the lower range.
                        dt = ListWithParameters("SELECT MAX(DocumentID) AS MaxDocID, COUNT(DocumentID) AS NumRow FROM Document " & _
                                                "WHERE ShopID = @shop AND DocumentID < @boundary", objCnn, objTrans, _
                                                shop.Clone(), New MySqlParameter("@boundary", rangeBoundary))
                        If CInt(dt.Rows(0)("NumRow")) = 0 Then
                            newID = 1
                        ElseIf CInt(dt.Rows(0)("MaxDocID")) + 1 < rangeBoundary Then
                            newID = CInt(dt.Rows(0)("MaxDocID")) + 1
                        End If
                    End If
                End If

                ExecuteWithParameters("INSERT INTO MaxDocumentID (MaxDocumentID, ShopID, IsDocumentOrBatch) VALUES (@newID, @shop, 0)", objCnn, objTrans, _
                                      New MySqlParameter("@newID", newID), shop.Clone())
            Else
                ExecuteWithParameters("UPDATE MaxDocumentID SET MaxDocumentID = @newID WHERE ShopID = @shop AND IsDocumentOrBatch = 0", objCnn, objTrans, _
                                      New MySqlParameter("@newID", newID), shop.Clone())
            End If
            Return newID
        End Function
    End Class

    Public Class POSMemberStaff

        ''' <summary>The Staffs row of the staff ID (no row when the ID is unknown).</summary>
        Public Shared Function GetStaffDetail(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal staffID As Integer) As DataTable
            Return ListWithParameters("SELECT StaffID, StaffRoleID, StaffCode, StaffFirstName, StaffLastName FROM Staffs WHERE StaffID = @staff", objCnn, Nothing, _
                                      New MySqlParameter("@staff", staffID))
        End Function
    End Class

End Namespace
