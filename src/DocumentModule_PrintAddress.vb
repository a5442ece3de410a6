' Builds the one-row company header table that a printed document shows. The function picks a shop
' ID from the document data according to the configured source type. It then loads either account
' data or company profile data for that shop in the document's language. Finally it copies the
' first row of that result into five fixed string columns, or blanks when nothing is found,
' joining the address parts into a single trimmed line.
Imports System.Data.SqlClient
Imports POSMySQL
Imports POSInventoryLangModule
Imports POSTypeClass
Imports POSDBSQLFront
Imports clsGenerateSQLStatment

Partial Module DocumentModule

    ''' <summary>
    ''' Returns a new table with exactly one row on every path, so callers can read Rows(0) without
    ''' checking the count. All five columns are String, and every path fills each of them with
    ''' text, never DBNull.
    ''' </summary>
    Friend Function GetCompanyAddressDataTableForPrintDocument(ByVal clsVariable As ClassGlobalVariable, ByVal docData As Document_Data) As DataTable
        Dim dtCompanyAddress As New DataTable
        dtCompanyAddress.Columns.Add("CompanyName", GetType(String))
        dtCompanyAddress.Columns.Add("CompanyAddress", GetType(String))
        dtCompanyAddress.Columns.Add("CompanyTelephone", GetType(String))
        dtCompanyAddress.Columns.Add("CompanyFax", GetType(String))
        dtCompanyAddress.Columns.Add("CompanyTaxId", GetType(String))

        Dim tmpShopID As Integer
        ' The source type is cast to Integer and compared with the raw values 0 and 3, which take
        ' the document's own shop ID. Every other value takes the vendor group shop ID, which is
        ' also the ID the company/delivery choice further down tests.
        Select Case CInt(clsVariable.UseSourceTypeForPrintCompanyAddress)
            Case 0, 3
                tmpShopID = docData.DocumentShopID
            Case Else
                tmpShopID = docData.VendorGroupShopID
        End Select


        Dim dtSource As DataTable
        ' Only the FromAccountData source reads account columns such as AccountName and
        ' AccountAddress1. Every other source type reads the company profile query, whose row
        ' carries both the Company and the Delivery columns used below.
        If clsVariable.UseSourceTypeForPrintCompanyAddress = AccountForPrintCompanyAddress_Data.SourceTypeForPrintCompanyAddress.FromAccountData Then
            dtSource = InventorySQL.GetAccountDataDetailAndProvince(clsVariable.DocDBUtil, clsVariable.DocConn, tmpShopID, clsVariable.DocLangID)
        Else
            dtSource = InventorySQL.GetCompanyProfileAndAddress(clsVariable.DocDBUtil, clsVariable.DocConn, tmpShopID, clsVariable.DocLangID)
        End If
        Dim drDestination As DataRow = dtCompanyAddress.NewRow
        ' When no row matches, the result is still one row of empty strings rather than an empty
        ' table.
        If dtSource.Rows.Count = 0 Then
            drDestination.Item("CompanyName") = ""
            drDestination.Item("CompanyAddress") = ""
            drDestination.Item("CompanyTelephone") = ""
            drDestination.Item("CompanyFax") = ""
            drDestination.Item("CompanyTaxId") = ""

        Else

            Dim tmpCheckSourceType2 As Boolean
            Select Case clsVariable.UseSourceTypeForPrintCompanyAddress
                Case AccountForPrintCompanyAddress_Data.SourceTypeForPrintCompanyAddress.FromAccountData
                    ' Nulls are replaced in the fetched source row itself before the
                    ' concatenation, so the & joins and the copies into the String columns see
                    ' text instead of DBNull. Only Rows(0) is read, and any extra rows are
                    ' ignored.
                    If IsDBNull(dtSource.Rows(0).Item("AccountName")) Then dtSource.Rows(0).Item("AccountName") = "" 'Account Name
                    If IsDBNull(dtSource.Rows(0).Item("AccountAddress1")) Then dtSource.Rows(0).Item("AccountAddress1") = "" 'AccountName Address1
                    If IsDBNull(dtSource.Rows(0).Item("AccountAddress2")) Then dtSource.Rows(0).Item("AccountAddress2") = "" 'AccountName Address2
                    If IsDBNull(dtSource.Rows(0).Item("AccountCity")) Then dtSource.Rows(0).Item("AccountCity") = "" 'AccountName City
                    If IsDBNull(dtSource.Rows(0).Item("ProvinceName")) Then dtSource.Rows(0).Item("ProvinceName") = "" 'AccountName Province
                    If IsDBNull(dtSource.Rows(0).Item("AccountZipCode")) Then dtSource.Rows(0).Item("AccountZipCode") = "" 'AccountName Zipcode
                    If IsDBNull(dtSource.Rows(0).Item("AccountTelephone")) Then dtSource.Rows(0).Item("AccountTelephone") = "" 'AccountName Telephone
                    If IsDBNull(dtSource.Rows(0).Item("AccountFax")) Then dtSource.Rows(0).Item("AccountFax") = "" 'AccountName Fax
                    If IsDBNull(dtSource.Rows(0).Item("AccountTaxID")) Then dtSource.Rows(0).Item("AccountTaxID") = "" 'Tax ID

                    ' The parts are joined with one space each and only the ends are trimmed, so
                    ' empty middle parts leave double spaces. For example, Address1 "12 Main",
                    ' Address2 "", City "Town", Province "" and Zip "10110" give "12 Main  Town
                    ' 10110".
                    Dim tmpAddress As String = dtSource.Rows(0).Item("AccountAddress1") & " " & dtSource.Rows(0).Item("AccountAddress2") & " " & dtSource.Rows(0).Item("AccountCity") & " " & dtSource.Rows(0).Item("ProvinceName") & " " & dtSource.Rows(0).Item("AccountZipCode")
                    drDestination.Item("CompanyName") = dtSource.Rows(0).Item("AccountName")
                    drDestination.Item("CompanyAddress") = Trim(tmpAddress)
                    drDestination.Item("CompanyTelephone") = dtSource.Rows(0).Item("AccountTelephone")
                    drDestination.Item("CompanyFax") = dtSource.Rows(0).Item("AccountFax")
                    drDestination.Item("CompanyTaxId") = dtSource.Rows(0).Item("AccountTaxID")
                Case Else
                    ' Chooses between the company and delivery columns of the profile row. For
                    ' FromSelectAddressFromOwnInventory, the delivery set is used only when the
                    ' document's VendorGroupShopID is 2. For every other source type, the global
                    ' UseDeliveryAddressForPrintCompanyAddress setting decides.
                    Select Case clsVariable.UseSourceTypeForPrintCompanyAddress
                        Case AccountForPrintCompanyAddress_Data.SourceTypeForPrintCompanyAddress.FromSelectAddressFromOwnInventory
                            If docData.VendorGroupShopID = 2 Then
                                tmpCheckSourceType2 = True
                            Else
                                tmpCheckSourceType2 = False
                            End If
                        Case Else
                            tmpCheckSourceType2 = clsVariable.UseDeliveryAddressForPrintCompanyAddress
                    End Select

                    ' False means the company's own name, address and contact details are printed.
                    If tmpCheckSourceType2 = False Then
                        If IsDBNull(dtSource.Rows(0).Item("CompanyName")) Then dtSource.Rows(0).Item("CompanyName") = "" 'Company Name
                        If IsDBNull(dtSource.Rows(0).Item("CompanyAddress1")) Then dtSource.Rows(0).Item("CompanyAddress1") = "" 'Company Address1
                        If IsDBNull(dtSource.Rows(0).Item("CompanyAddress2")) Then dtSource.Rows(0).Item("CompanyAddress2") = "" 'Company Address2
                        If IsDBNull(dtSource.Rows(0).Item("CompanyCity")) Then dtSource.Rows(0).Item("CompanyCity") = "" 'Company City
                        If IsDBNull(dtSource.Rows(0).Item("ProvinceName")) Then dtSource.Rows(0).Item("ProvinceName") = "" 'Company Province
                        If IsDBNull(dtSource.Rows(0).Item("CompanyZipCode")) Then dtSource.Rows(0).Item("CompanyZipCode") = "" 'Company Zipcode
                        If IsDBNull(dtSource.Rows(0).Item("CompanyTelephone")) Then dtSource.Rows(0).Item("CompanyTelephone") = "" 'Company Telephone
                        If IsDBNull(dtSource.Rows(0).Item("CompanyFax")) Then dtSource.Rows(0).Item("CompanyFax") = "" 'Company Fax
                        If IsDBNull(dtSource.Rows(0).Item("CompanyTaxID")) Then dtSource.Rows(0).Item("CompanyTaxID") = "" 'Tax ID

                        ' Same space-join and end-trim as the account branch, so the same
                        ' double-space pattern appears when middle parts are empty.
                        Dim tmpAddress As String = dtSource.Rows(0).Item("CompanyAddress1") & " " & dtSource.Rows(0).Item("CompanyAddress2") & " " & dtSource.Rows(0).Item("CompanyCity") & " " & dtSource.Rows(0).Item("ProvinceName") & " " & dtSource.Rows(0).Item("CompanyZipCode")
                        drDestination.Item("CompanyName") = dtSource.Rows(0).Item("CompanyName")
                        drDestination.Item("CompanyAddress") = Trim(tmpAddress)
                        drDestination.Item("CompanyTelephone") = dtSource.Rows(0).Item("CompanyTelephone")
                        drDestination.Item("CompanyFax") = dtSource.Rows(0).Item("CompanyFax")
                        drDestination.Item("CompanyTaxId") = dtSource.Rows(0).Item("CompanyTaxID")
                    Else
                        ' Delivery set: the name, address, phone and fax come from the Delivery
                        ' columns, but the tax ID still comes from CompanyTaxID.
                        If IsDBNull(dtSource.Rows(0).Item("DeliveryName")) Then dtSource.Rows(0).Item("DeliveryName") = "" 'Delivery Name
                        If IsDBNull(dtSource.Rows(0).Item("DeliveryAddress1")) Then dtSource.Rows(0).Item("DeliveryAddress1") = "" 'Delivery Address1
                        If IsDBNull(dtSource.Rows(0).Item("DeliveryAddress2")) Then dtSource.Rows(0).Item("DeliveryAddress2") = "" 'Delivery Address2
                        If IsDBNull(dtSource.Rows(0).Item("DeliveryCity")) Then dtSource.Rows(0).Item("DeliveryCity") = "" 'Delivery City

                        ' DeliveryProvince holds a number, converted with CInt and looked up
                        ' through POSUtilSQL.GetProvince in the document language. The result
                        ' overwrites the company's ProvinceName column so the address join below
                        ' picks up the delivery province, and a null gives an empty province.
                        If IsDBNull(dtSource.Rows(0).Item("DeliveryProvince")) Then dtSource.Rows(0).Item("ProvinceName") = "" Else dtSource.Rows(0).Item("ProvinceName") = POSUtilSQL.GetProvince(clsVariable.DocDBUtil, clsVariable.DocConn, CInt(dtSource.Rows(0).Item("DeliveryProvince")), clsVariable.DocLangID) 'Delivery Province
                        If IsDBNull(dtSource.Rows(0).Item("DeliveryZipCode")) Then dtSource.Rows(0).Item("DeliveryZipCode") = "" 'Delivery Zipcode
                        If IsDBNull(dtSource.Rows(0).Item("DeliveryTelephone")) Then dtSource.Rows(0).Item("DeliveryTelephone") = "" 'Delivery Telephone
                        If IsDBNull(dtSource.Rows(0).Item("DeliveryFax")) Then dtSource.Rows(0).Item("DeliveryFax") = "" 'Delivery Fax
                        If IsDBNull(dtSource.Rows(0).Item("CompanyTaxID")) Then dtSource.Rows(0).Item("CompanyTaxID") = "" 'Tax ID

                        ' Builds the delivery address line with the looked-up province name in the
                        ' fourth position, then trims it as in the other branches.
                        Dim tmpAddress As String = dtSource.Rows(0).Item("DeliveryAddress1") & " " & dtSource.Rows(0).Item("DeliveryAddress2") & " " & dtSource.Rows(0).Item("DeliveryCity") & " " & dtSource.Rows(0).Item("ProvinceName") & " " & dtSource.Rows(0).Item("DeliveryZipCode")
                        drDestination.Item("CompanyName") = dtSource.Rows(0).Item("DeliveryName")
                        drDestination.Item("CompanyAddress") = Trim(tmpAddress)
                        drDestination.Item("CompanyTelephone") = dtSource.Rows(0).Item("DeliveryTelephone")
                        drDestination.Item("CompanyFax") = dtSource.Rows(0).Item("DeliveryFax")
                        drDestination.Item("CompanyTaxId") = dtSource.Rows(0).Item("CompanyTaxID")
                    End If
            End Select

        End If
        ' The row is added once here, after whichever branch filled it, so the table never holds
        ' more than one row.
        dtCompanyAddress.Rows.Add(drDestination)

        Return dtCompanyAddress
    End Function

End Module
