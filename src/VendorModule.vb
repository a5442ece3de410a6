' Vendor lookups that turn InventorySQL result tables into either short ListVendorDetail_Data
' lists or VendorFullDetail_Data records. Both search functions pick an optional shop filter from
' program property 6, query by code or by name, and hand the table to a row converter. The
' converters replace DBNull columns with "" or 0 by writing those defaults back into the source
' DataRow, so the caller's table is changed as a side effect. Results come back through ByRef
' lists and resultText, with the Boolean return reporting success.
Imports pRoMiSeUtil

Friend Module VendorModule
    ''' <summary>
    ''' Builds a fresh list, so anything the caller's variable held before is dropped. Any
    ''' exception, such as a missing column or a DBNull in an unchecked column, is turned into
    ''' resultText and False, leaving vendorList holding only the rows added so far.
    ''' </summary>
    Friend Function InsertVendorFromDataTableToList(ByVal dtVendor As DataTable, ByRef vendorList As List(Of ListVendorDetail_Data), ByRef resultText As String) As Boolean
        Try
            vendorList = New List(Of ListVendorDetail_Data)
            For i As Integer = 0 To dtVendor.Rows.Count - 1
                ' Only VendorCode and VendorName are defaulted, and the "" is written into
                ' dtVendor itself. VendorID, VendorGroupID, ShopID, VendorTermOfPayment and
                ' VendorCreditDay are passed on as they are.
                If IsDBNull(dtVendor.Rows(i)("VendorCode")) Then dtVendor.Rows(i)("VendorCode") = ""
                If IsDBNull(dtVendor.Rows(i)("VendorName")) Then dtVendor.Rows(i)("VendorName") = ""
                vendorList.Add(ListVendorDetail_Data.NewListVendor(dtVendor.Rows(i)("VendorID"), dtVendor.Rows(i)("VendorGroupID"), dtVendor.Rows(i)("ShopID"), dtVendor.Rows(i)("VendorCode"), dtVendor.Rows(i)("VendorName"), dtVendor.Rows(i)("VendorTermOfPayment"), dtVendor.Rows(i)("VendorCreditDay")))
            Next
        Catch ex As Exception
            resultText = ex.ToString
            Return False
        End Try
        resultText = ""
        Return True
    End Function
    Friend Function SearchVendorByCodeOrName(ByVal clsVariable As ClassGlobalVariable, ByVal searchCode As String, ByVal isSearchCode As Boolean, ByRef vendorList As List(Of ListVendorDetail_Data), ByRef resultText As String) As Boolean
        Dim dtVendor As DataTable
        Dim queryShopID As String
        ' The shop filter is used only when property 6 has value 1 and the document shop is not
        ' shop 1. For example, with value 1 and DefaultDocShopID 3, the text of property 6 is
        ' passed; with DefaultDocShopID 1, or any value other than 1, an empty string is passed.
        If pRoMiSeProgramProperty.ProgramPropertyFunction.GetProgramPropertyValue(clsVariable.ProgramPropertyList, 6, 0) = 1 Then
            If clsVariable.DefaultDocShopID <> 1 Then queryShopID = pRoMiSeProgramProperty.ProgramPropertyFunction.GetProgramPropertyTextValue(clsVariable.ProgramPropertyList, 6, "") Else queryShopID = ""
        Else
            queryShopID = ""
        End If
        ' isSearchCode False searches by name and True searches by code, both in the document
        ' language.
        If isSearchCode = False Then
            dtVendor = InventorySQL.SearchVendorByName(clsVariable.DocDBUtil, clsVariable.DocConn, searchCode, queryShopID, clsVariable.DocLangID)
        Else
            dtVendor = InventorySQL.SearchVendorByCode(clsVariable.DocDBUtil, clsVariable.DocConn, searchCode, queryShopID, clsVariable.DocLangID)
        End If
        Return InsertVendorFromDataTableToList(dtVendor, vendorList, resultText)
    End Function
    ''' <summary>
    ''' Same contract as the short converter, but each row goes through InsertVendorForFullDetail,
    ''' which reads many more columns and so has more ways to throw into the Catch.
    ''' </summary>
    Friend Function InsertVendorFromDataTableToList_FullDetail(ByVal clsVariable As ClassGlobalVariable, ByVal dtVendor As DataTable, ByRef vendorFullDetailList As List(Of VendorFullDetail_Data), ByRef resultText As String) As Boolean
        Try
            vendorFullDetailList = New List(Of VendorFullDetail_Data)
            For i As Integer = 0 To dtVendor.Rows.Count - 1
                vendorFullDetailList.Add(InsertVendorForFullDetail(clsVariable, dtVendor, dtVendor.Rows(i)))
            Next
        Catch ex As Exception
            resultText = ex.ToString
            Return False
        End Try
        resultText = ""
        Return True
    End Function
    ''' <summary>
    ''' Uses the same shop filter rule as SearchVendorByCodeOrName.
    ''' </summary>
    Friend Function SearchVendorByCodeOrName_FullDetail(ByVal clsVariable As ClassGlobalVariable, ByVal searchCode As String, ByVal isSearchCode As Boolean, ByRef vendorFullDetailList As List(Of VendorFullDetail_Data), ByRef resultText As String) As Boolean
        Dim dtVendor As DataTable
        Dim queryShopID As String
        If pRoMiSeProgramProperty.ProgramPropertyFunction.GetProgramPropertyValue(clsVariable.ProgramPropertyList, 6, 0) = 1 Then
            If clsVariable.DefaultDocShopID <> 1 Then queryShopID = pRoMiSeProgramProperty.ProgramPropertyFunction.GetProgramPropertyTextValue(clsVariable.ProgramPropertyList, 6, "") Else queryShopID = ""
        Else
            queryShopID = ""
        End If
        If isSearchCode = False Then
            dtVendor = InventorySQL.SearchVendorByName(clsVariable.DocDBUtil, clsVariable.DocConn, searchCode, queryShopID, clsVariable.DocLangID)
        Else
            dtVendor = InventorySQL.SearchVendorByCode(clsVariable.DocDBUtil, clsVariable.DocConn, searchCode, queryShopID, clsVariable.DocLangID)
        End If
        ' Rows are appended to the caller's list without creating it first, so the caller must
        ' pass an existing list. Nothing here is wrapped in Try, so conversion errors reach the
        ' caller and the function otherwise always returns True.
        For i As Integer = 0 To dtVendor.Rows.Count - 1
            vendorFullDetailList.Add(InsertVendorForFullDetail(clsVariable, dtVendor, dtVendor.Rows(i)))
        Next
        resultText = ""
        Return True
    End Function
    Friend Function GetVendorFullDetail(ByVal clsVariable As ClassGlobalVariable, ByVal vendorID As Integer) As VendorFullDetail_Data
        Dim row As VendorFullDetail_Data = New VendorFullDetail_Data()
        Dim dtVendor As DataTable = InventorySQL.GetVendorDetail(clsVariable.DocDBUtil, clsVariable.DocConn, vendorID, clsVariable.DocLangID)
        ' Only the first row is used. When the query returns no rows, a blank record with VendorID
        ' -1 is returned, so callers test VendorID instead of expecting Nothing.
        If dtVendor.Rows.Count > 0 Then row = InsertVendorForFullDetail(clsVariable, dtVendor, dtVendor.Rows(0)) Else row.VendorID = -1
        Return row
    End Function
    ''' <summary>
    ''' dtVendor is used only to check which columns exist. All values come from rVendor, which gets
    ''' its DBNull defaults written back in place.
    ''' </summary>
    Friend Function InsertVendorForFullDetail(ByVal clsVariable As ClassGlobalVariable, ByVal dtVendor As DataTable, ByVal rVendor As DataRow) As VendorFullDetail_Data
        Dim row As VendorFullDetail_Data = New VendorFullDetail_Data
        ' VendorID, VendorGroupID, ShopID, VendorCode, VendorName, VendorGroupCode,
        ' VendorGroupName and DefaultTaxType have no DBNull check, so these columns must be
        ' non-null in every row.
        row.VendorID = rVendor("VendorID")
        row.VendorGroupID = rVendor("VendorGroupID")
        row.VendorShopID = rVendor("ShopID")
        If IsDBNull(rVendor("VendorShopName")) Then rVendor("VendorShopName") = ""
        row.VendorShopName = rVendor("VendorShopName")
        row.VendorCode = rVendor("VendorCode")
        row.VendorName = rVendor("VendorName")
        row.VendorGroupCode = rVendor("VendorGroupCode")
        row.VendorGroupName = rVendor("VendorGroupName")
        If IsDBNull(rVendor("VendorFirstName")) Then rVendor("VendorFirstName") = ""
        row.VendorFirstName = rVendor("VendorFirstName")
        If IsDBNull(rVendor("VendorLastName")) Then rVendor("VendorLastName") = ""
        row.VendorLastName = rVendor("VendorLastName")
        If IsDBNull(rVendor("VendorAddress1")) Then rVendor("VendorAddress1") = ""
        row.VendorAddress1 = rVendor("VendorAddress1")
        If IsDBNull(rVendor("VendorAddress2")) Then rVendor("VendorAddress2") = ""
        row.VendorAddress2 = rVendor("VendorAddress2")
        If IsDBNull(rVendor("VendorCity")) Then rVendor("VendorCity") = ""
        row.VendorCity = rVendor("VendorCity")
        If IsDBNull(rVendor("ProvinceName")) Then rVendor("ProvinceName") = ""
        ' A null province ID becomes 0 and a null province name becomes "", so the two stay usable
        ' together.
        If IsDBNull(rVendor("VendorProvince")) Then rVendor("VendorProvince") = 0
        row.VendorProvinceID = rVendor("VendorProvince")
        row.VendorProvinceName = rVendor("ProvinceName")
        If IsDBNull(rVendor("VendorZipCode")) Then rVendor("VendorZipCode") = ""
        row.VendorZipCode = rVendor("VendorZipCode")
        If IsDBNull(rVendor("VendorTelephone")) Then rVendor("VendorTelephone") = ""
        row.VendorTelephone = rVendor("VendorTelephone")
        If IsDBNull(rVendor("VendorFax")) Then rVendor("VendorFax") = ""
        row.VendorFax = rVendor("VendorFax")
        If IsDBNull(rVendor("VendorMobile")) Then rVendor("VendorMobile") = ""
        row.VendorMobile = rVendor("VendorMobile")
        If IsDBNull(rVendor("VendorEmail")) Then rVendor("VendorEmail") = ""
        row.VendorEMail = rVendor("VendorEmail")
        If IsDBNull(rVendor("VendorAdditional")) Then rVendor("VendorAdditional") = ""
        row.VendorAddtional = rVendor("VendorAdditional")
        If IsDBNull(rVendor("VendorTermOfPayment")) Then rVendor("VendorTermOfPayment") = 0
        row.TermOfPayment = rVendor("VendorTermOfPayment")
        If IsDBNull(rVendor("VendorCreditDay")) Then rVendor("VendorCreditDay") = 0
        row.CreditDay = rVendor("VendorCreditDay")

        row.DefaultTaxType = rVendor("DefaultTaxType")

        ' Defaults are set first so that tables without the tax columns still produce "", 0 and
        ' "".
        row.VendorTaxID = ""
        row.VendorCompanyType = 0
        row.VendorCompanyBranchNo = ""
        ' Only VendorTaxID is checked for. When it is present, VendorCompanyType and
        ' VendorCompanyBranchNo are assumed to be present as well.
        If dtVendor.Columns.Contains("VendorTaxID") = True Then
            If IsDBNull(rVendor("VendorTaxID")) Then rVendor("VendorTaxID") = ""
            row.VendorTaxID = rVendor("VendorTaxID")
            If IsDBNull(rVendor("VendorCompanyType")) Then rVendor("VendorCompanyType") = 0
            row.VendorCompanyType = rVendor("VendorCompanyType")
            If IsDBNull(rVendor("VendorCompanyBranchNo")) Then rVendor("VendorCompanyBranchNo") = ""
            row.VendorCompanyBranchNo = rVendor("VendorCompanyBranchNo")
        End If
        Return row
    End Function
End Module
