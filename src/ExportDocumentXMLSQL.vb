Imports MySql.Data.MySqlClient

''' <summary>
''' Copies one document to another inventory's own database (DocumentUtil.SendDocumentOnline): the
''' Document row and its DocDetail rows are read into a DataSet, one table each, and written to the
''' destination as they are, so the copy keeps its IDs, status and NewSend flag.
''' </summary>
Friend Class ExportDocumentXMLSQL
    Friend Const DOCUMENT_TABLE As String = "Document"
    Friend Const DOCDETAIL_TABLE As String = "DocDetail"

    ''' <summary>
    ''' Reads the Document row and the DocDetail rows of docID/docShopID from objCnn into the tables
    ''' DOCUMENT_TABLE and DOCDETAIL_TABLE. A document that does not exist gives empty tables.
    ''' sendStaffID (the staff sending it) is not needed for the copy.
    ''' </summary>
    Public Function GenerateDocumentXML(ByVal objCnn As MySqlConnection, ByVal docID As Integer, ByVal docShopID As Integer, ByVal sendStaffID As Integer) As DataSet
        Dim ds As New DataSet("DocumentXML")
        FillDocumentTable(objCnn, ds, DOCUMENT_TABLE, "Select * From Document Where DocumentID = @docID AND ShopID = @docShopID", docID, docShopID)
        FillDocumentTable(objCnn, ds, DOCDETAIL_TABLE, "Select * From DocDetail Where DocumentID = @docID AND ShopID = @docShopID Order By DocDetailID", docID, docShopID)
        Return ds
    End Function

    ''' <summary>
    ''' Writes the document of ds into the destination inside toTrans: its old copy there (Document
    ''' row and DocDetail rows) is deleted first, so sending the same document again replaces it.
    ''' False with resultText when ds holds no document or a statement fails; the caller rolls back.
    ''' </summary>
    Public Function SaveDocumentXMLToDatabase(ByVal toCnn As MySqlConnection, ByVal toTrans As MySqlTransaction, ByVal ds As DataSet, ByRef resultText As String) As Boolean
        If ds Is Nothing OrElse ds.Tables.Contains(DOCUMENT_TABLE) = False OrElse ds.Tables(DOCUMENT_TABLE).Rows.Count = 0 Then
            resultText = "ไม่พบเอกสารที่จะส่ง"
            Return False
        End If
        Try
            For Each docRow As DataRow In ds.Tables(DOCUMENT_TABLE).Rows
                Dim cmd As New MySqlCommand("Delete From DocDetail Where DocumentID = @docID AND ShopID = @docShopID; " & _
                                            "Delete From Document Where DocumentID = @docID AND ShopID = @docShopID", toCnn, toTrans)
                cmd.Parameters.AddWithValue("@docID", docRow("DocumentID"))
                cmd.Parameters.AddWithValue("@docShopID", docRow("ShopID"))
                cmd.ExecuteNonQuery()
                InsertRow(toCnn, toTrans, DOCUMENT_TABLE, docRow)
            Next
            If ds.Tables.Contains(DOCDETAIL_TABLE) Then
                For Each detailRow As DataRow In ds.Tables(DOCDETAIL_TABLE).Rows
                    InsertRow(toCnn, toTrans, DOCDETAIL_TABLE, detailRow)
                Next
            End If
        Catch ex As Exception
            resultText = ex.ToString
            Return False
        End Try
        resultText = ""
        Return True
    End Function

    Private Sub FillDocumentTable(ByVal objCnn As MySqlConnection, ByVal ds As DataSet, ByVal tableName As String, ByVal sql As String, ByVal docID As Integer, ByVal docShopID As Integer)
        Dim dt As DataTable = InventorySQL.ListWithParameters(sql, objCnn, New MySqlParameter("@docID", docID), New MySqlParameter("@docShopID", docShopID))
        dt.TableName = tableName
        ds.Tables.Add(dt)
    End Sub

    ''' <summary>
    ''' Inserts one row with every column of its table; the column names come from the source
    ''' table's own Select *, the values go as parameters.
    ''' </summary>
    Private Sub InsertRow(ByVal toCnn As MySqlConnection, ByVal toTrans As MySqlTransaction, ByVal tableName As String, ByVal row As DataRow)
        Dim columnNames As New List(Of String)
        Dim parameterNames As New List(Of String)
        Dim cmd As New MySqlCommand()
        For i As Integer = 0 To row.Table.Columns.Count - 1
            columnNames.Add("`" & row.Table.Columns(i).ColumnName & "`")
            parameterNames.Add("@p" & i)
            cmd.Parameters.AddWithValue("@p" & i, row(i))
        Next
        cmd.CommandText = "Insert INTO " & tableName & "(" & String.Join(", ", columnNames) & ") VALUES (" & String.Join(", ", parameterNames) & ")"
        cmd.Connection = toCnn
        cmd.Transaction = toTrans
        cmd.ExecuteNonQuery()
    End Sub
End Class
