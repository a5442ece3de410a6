Imports POSMySQL.POSControl.CDBUtil
Imports MySql.Data.MySqlClient
Imports pRoMiSeUtil.pRoMiSeUtil
Imports System.Text
Imports System.Data.DataTable


''' <summary>
''' Builds and runs MySQL statements for the MappingSupplierMaterialCode table, which links a
''' material code to a supplier's material code, five supplier codes, a unit name, a purchase pack
''' size and a description. Every method takes a CDBUtil helper and a connection, and writes also
''' take a transaction, so callers can group several writes under one commit. Text values are
''' escaped with ReplaceSuitableStringForSQL and quoted straight into the SQL. For bulk inserts a
''' caller builds one row tuple per record with StringForAddSupplierMaterialCodeDetail, joins the
''' tuples with commas and passes them to InsertGroupOfSupplierMaterialCode. Reads join the mapping
''' with Materials, UnitLarge and UnitRatio and skip rows flagged Deleted.
''' </summary>
Public Class MappingSuppilerCodeSQL

    ''' <summary>
    ''' The argument is appended verbatim after VALUES, so it must already hold one or more escaped
    ''' tuples in the column order listed here, separated by commas; the result is whatever
    ''' sqlExecute returns.
    ''' </summary>
    Public Shared Function InsertGroupOfSupplierMaterialCode(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal groupOfSupplierCode As String) As Integer
        Dim strSQL As String
        strSQL = "Insert INTO MappingSupplierMaterialCode" & _
        "(MaterialCode, SupplierMaterialCode, Supplier1Code, Supplier2Code, Supplier3Code, Supplier4Code, Supplier5Code, UnitName, PackSizeForPurchase, Description) " & _
        "VALUES " & groupOfSupplierCode

        Return dbUtil.sqlExecute(strSQL, objCnn, objTrans)
    End Function

    ''' <summary>
    ''' Every field is escaped and then wrapped in single quotes, so even the pack size goes in as a
    ''' string literal; the order must match the insert column list, giving for example ('M1', 'S1',
    ''' 'A', 'B', 'C', 'D', 'E', 'Box', '12', 'Note').
    ''' </summary>
    Public Shared Function StringForAddSupplierMaterialCodeDetail(ByVal materialCode As String, ByVal supplierMaterialCode As String, ByVal sup1Code As String _
        , ByVal sup2Code As String, ByVal sup3Code As String, ByVal sup4Code As String, ByVal sup5Code As String, ByVal unitName As String _
        , ByVal packSizeForPurchase As String, ByVal description As String) As String

        Return "('" & ReplaceSuitableStringForSQL(materialCode) & "', '" & _
                ReplaceSuitableStringForSQL(supplierMaterialCode) & "', '" & _
                ReplaceSuitableStringForSQL(sup1Code) & "', '" & _
                ReplaceSuitableStringForSQL(sup2Code) & "', '" & _
                ReplaceSuitableStringForSQL(sup3Code) & "', '" & _
                ReplaceSuitableStringForSQL(sup4Code) & "', '" & _
                ReplaceSuitableStringForSQL(sup5Code) & "', '" & _
                ReplaceSuitableStringForSQL(unitName) & "', '" & _
                ReplaceSuitableStringForSQL(packSizeForPurchase) & "', '" & _
                ReplaceSuitableStringForSQL(description) & "')"
    End Function

    ''' <summary>
    ''' Wraps the single code in a one-element array and reuses the batch overload.
    ''' </summary>
    Public Shared Function DeleteSupplierMaterialCode(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal supplierMaterialCode As String) As Integer
        Dim supplierMaterialCodeArray(0) As String
        supplierMaterialCodeArray(0) = supplierMaterialCode
        Return DeleteSupplierMaterialCode(dbUtil, objCnn, objTrans, supplierMaterialCodeArray)
    End Function

    ''' <summary>
    ''' Deletes by SupplierMaterialCode in batches of at most 500 codes per IN list; an empty array
    ''' returns 0 without touching the database.
    ''' </summary>
    Public Shared Function DeleteSupplierMaterialCode(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal supplierMaterialCode() As String) As Integer
        If supplierMaterialCode.Length = 0 Then
            Return 0
        End If
        Dim i As Integer
        Dim isExecuteSQLCommand As Boolean
        Dim strSQL As String = ""
        Dim strMaterial As String

        ' The loop runs to Length inclusive, so one extra pass flushes the final batch; with 1200
        ' codes, deletes fire at i = 500 (codes 0 to 499), i = 1000 (500 to 999) and i = 1200
        ' (1000 to 1199).
        For i = 0 To supplierMaterialCode.Length
            ' The flush test runs before code i is appended, so code i becomes the first entry of
            ' the next batch.
            If i Mod 500 = 0 And i <> 0 Then
                isExecuteSQLCommand = True
            ElseIf i = supplierMaterialCode.Length Then
                isExecuteSQLCommand = True
            Else
                isExecuteSQLCommand = False
            End If

            If isExecuteSQLCommand = True Then
                If strSQL <> "" Then
                    ' Mid drops the trailing ", " left after the last quoted code.
                    strMaterial = "Delete From MappingSupplierMaterialCode" & _
                                   " Where SupplierMaterialCode IN (" & Mid(strSQL, 1, Len(strSQL) - 2) & ")"
                    ' Row counts from sqlExecute are not collected; the method returns 0 whatever
                    ' was deleted.
                    dbUtil.sqlExecute(strMaterial, objCnn, objTrans)
                End If
                strSQL = ""
            End If

            ' On the extra pass i equals Length, so leaving here avoids indexing past the end of
            ' the array.
            If i = supplierMaterialCode.Length Then
                Exit For
            End If

            strSQL &= "'" & ReplaceSuitableStringForSQL(supplierMaterialCode(i)) & "', "
        Next
        Return 0
    End Function
    'Update Supplier Material Code by SupplierMaterialCode and Supplier1Code, because of we don;t know what supplier code is changed, but we have supplierMaterialCode and supplier1Code 
    Public Shared Function UpdateSupplierMaterialCodeDetail(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal materialCode As String, ByVal supplierMaterialCode As String, ByVal sup1Code As String _
        , ByVal sup2Code As String, ByVal sup3Code As String, ByVal sup4Code As String, ByVal sup5Code As String, ByVal unitName As String _
        , ByVal packSizeForPurchase As String, ByVal description As String) As String
        ' SupplierMaterialCode and Supplier1Code are only matched in the Where clause and never
        ' set, so they stay unchanged while every other column is overwritten with the given
        ' values.
        Dim strSQL As String
        strSQL = "Update MappingSupplierMaterialCode " & _
                            "Set MaterialCode = '" & ReplaceSuitableStringForSQL(materialCode) & "', " & _
                                " Supplier2Code = '" & ReplaceSuitableStringForSQL(sup2Code) & "', " & _
                                " Supplier3Code = '" & ReplaceSuitableStringForSQL(sup3Code) & "', " & _
                                " Supplier4Code = '" & ReplaceSuitableStringForSQL(sup4Code) & "', " & _
                                " Supplier5Code = '" & ReplaceSuitableStringForSQL(sup5Code) & "', " & _
                                "UnitName = '" & ReplaceSuitableStringForSQL(unitName) & "', " & _
                                " PackSizeForPurchase = '" & ReplaceSuitableStringForSQL(packSizeForPurchase) & "', " & _
                                " Description = '" & ReplaceSuitableStringForSQL(description) & "'" & _
                " Where SupplierMaterialCode = '" & ReplaceSuitableStringForSQL(supplierMaterialCode) & "'" & _
                " AND  Supplier1Code = '" & ReplaceSuitableStringForSQL(sup1Code) & "' "

        Return dbUtil.sqlExecute(strSQL, objCnn, objTrans)
    End Function

    Public Shared Function ListAllMappingSupplierMaterialCode(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySqlConnection) As DataTable
        ' Returns every mapping row and column with no filter or ordering.
        Dim strSQL As String = "Select * From MappingSupplierMaterialCode "

        Return dbUtil.List(strSQL, objCnn)

    End Function

    Public Shared Function ListMappingSupplierMaterial(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySqlConnection, ByVal supplierMaterialCode() As String) As DataTable
        Dim strSQL As New StringBuilder

        Dim i As Integer
        For i = 0 To supplierMaterialCode.Length - 1
            strSQL.Append("'" & ReplaceSuitableStringForSQL(supplierMaterialCode(i)) & "', ")
        Next

        Dim material = strSQL.ToString()

        ' An empty array would give "IN ()", which is invalid SQL, so "-1" keeps the statement
        ' well formed.
        If material = "" Then
            material = "-1"
        Else
            material = Mid(material, 1, Len(material) - 2)
        End If

        ' Each mapping row appears once for every large unit whose active ratio points at the
        ' material's small unit, and rows come grouped by supplier code and then by large unit.
        material = "Select *, ul.UnitLargeID as SupplierUnitLargeID From MappingSupplierMaterialCode ms, Materials m, UnitLarge ul, UnitRatio ur" & _
                  " Where ms.MaterialCode = m.MaterialCode" & _
                  " AND ms.SupplierMaterialCode IN (" & material & ") AND  m.Deleted = 0 AND ul.UnitLargeID = ur.UnitLargeID AND ur.Deleted = 0" & _
                  " AND ur.UnitSmallID = m.UnitSmallID Order by ms.SupplierMaterialCode, ul.UnitLargeID "


        Return dbUtil.List(material, objCnn)
    End Function

    Public Shared Function ListAllMaterialAndUnitNameForImportSupplierMaterial(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySqlConnection) As DataTable
        ' Gives one row per non-deleted material for each active large-unit ratio on its small
        ' unit; aliasing UnitLargeID as SupplierUnitLargeID yields the same column name that
        ' ListMappingSupplierMaterial returns.
        Dim strSQL As String = "Select m.*, ul.UnitLargeName" & _
              ", ur.UnitLargeRatio" & _
              ", ur.UnitSmallRatio" & _
              ", ul.UnitLargeID as SupplierUnitLargeID" & _
              ", ur.UnitSmallID From Materials m, UnitLarge ul, UnitRatio ur " & _
             "Where m.Deleted = 0 AND m.UnitSmallID = ur.UnitSmallID AND ur.Deleted = 0 " & _
             "AND ur.UnitLargeID = ul.UnitLargeID "
        Return dbUtil.List(strSQL, objCnn)
    End Function

End Class
