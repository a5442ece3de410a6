' Reads supplier-to-material mapping rows and template rows from text files that have already been
' split into columns, checks them against the database, and writes the accepted rows. Each import
' has two steps: a Load function and an InsertIntoDB function. The Load function builds one data
' object per row, with a CanInsertData flag, an error text and, for mappings, an import type. The
' matching InsertIntoDB function takes that list back and writes only the rows the Load step
' accepted. Each write runs inside one serializable transaction and sends new rows in batches of
' at most 500 values.
Imports System.Text
Imports MySql.Data.MySqlClient
Imports POSDBSQLFront
Imports POSInventoryJALLABEXModule.MappingSuppilerCodeSQL
Imports POSInventoryJALLABEXModule.DocumentModule
Imports pRoMiSeUtil
Module SupplierMaterialModule
    ''' <summary>
    ''' Builds supplierMaterialList from the split file rows, one entry for each row that has at
    ''' least 9 columns and a non-empty material code. Each entry is checked against two in-memory
    ''' tables that are loaded once at the start, so rows are not queried one by one. It always
    ''' returns True with an empty resultText; problems with a row are stored on that row, not
    ''' returned.
    ''' </summary>
    Public Function LoadSupplierMaterialCodeDataFromTextFile(ByVal clsVariable As ClassGlobalVariable, ByVal arraySupplierMaterialString As List(Of String()), ByRef supplierMaterialList As List(Of ImportMappingSupplierMaterial_Data), _
                                                             ByRef resultText As String) As Boolean
        ' Keys are SupplierMaterialCode|Supplier1Code for rows already accepted in this file. It
        ' is used to reject later duplicates within the same file.
        Dim alreadyForInsertData As New Hashtable


        supplierMaterialList = New List(Of ImportMappingSupplierMaterial_Data)

        ' Both tables are read once. Every lookup below is a DataTable.Select filter on these
        ' copies. The filter values are passed through ReplaceSuitableStringForSQL, because the
        ' filter text is built by joining strings.
        Dim dtMaterial As DataTable = ListAllMaterialAndUnitNameForImportSupplierMaterial(clsVariable.DocDBUtil, clsVariable.DocConn)
        Dim dtMappingSupplierMaterialCode As DataTable = ListAllMappingSupplierMaterialCode(clsVariable.DocDBUtil, clsVariable.DocConn)

        For Each tmpMapping In arraySupplierMaterialString
            Dim dr As DataRow()
            ' Shorter rows are skipped and do not appear in the result list. Column layout: 0
            ' material code, 1 supplier material code, 2 name, 3 pack size, 4 description, 5-8
            ' supplier codes 1-4, 9 supplier 5 (optional), 10 unit name (optional).
            If tmpMapping.Length >= 9 Then 'ต้อง 9 คอลัมภ์ตามโปรแกรมเก่า
                Dim newMapping As New ImportMappingSupplierMaterial_Data

                newMapping.MaterialCode = Trim(tmpMapping(0))
                newMapping.MaterialName = Trim(tmpMapping(2))
                ' Columns 9 and 10 are optional. A 9-column row gets empty Supplier5Code and
                ' UnitName, and a 10-column row gets an empty UnitName.
                newMapping.UnitName = If(tmpMapping.Length > 10, Trim(tmpMapping(10)), "")
                newMapping.SupplierMaterialCode = Trim(tmpMapping(1))
                newMapping.Supplier1Code = Trim(tmpMapping(5))
                newMapping.Supplier2Code = Trim(tmpMapping(6))
                newMapping.Supplier3Code = Trim(tmpMapping(7))
                newMapping.Supplier4Code = Trim(tmpMapping(8))
                newMapping.Supplier5Code = If(tmpMapping.Length > 9, Trim(tmpMapping(9)), "")
                newMapping.PackSizeForPurchase = Trim(tmpMapping(3))
                newMapping.Description = Trim(tmpMapping(4))

                ' A row with an empty material code is dropped from the list entirely, not
                ' reported as an error.
                If newMapping.MaterialCode <> "" Then


                    ' When the material exists, the name from the database replaces the name given
                    ' in column 2.
                    dr = dtMaterial.Select("MaterialCode = '" & pRoMiSeUtil.ReplaceSuitableStringForSQL(newMapping.MaterialCode) & "'")
                    If dr.Length > 0 Then
                        newMapping.MaterialName = dr(0).Item("MaterialName")


                        ' The unit must be one of the material's UnitLargeName values. Matching
                        ' the material code alone is not enough to accept the row.
                        dr = dtMaterial.Select("MaterialCode = '" & pRoMiSeUtil.ReplaceSuitableStringForSQL(newMapping.MaterialCode) & "' AND UnitLargeName = '" & pRoMiSeUtil.ReplaceSuitableStringForSQL(newMapping.UnitName) & "'")
                        If dr.Length > 0 Then
                            newMapping.CanInsertData = True
                            newMapping.ErrorText = ""
                        Else
                            newMapping.ErrorText = "Unit Name For This Material Not Found In Database."
                            newMapping.CanInsertData = False
                        End If

                    Else
                        newMapping.ErrorText = "Material Not Found In Database"
                        newMapping.CanInsertData = False
                    End If
                    'check other Error
                    If newMapping.SupplierMaterialCode = "" Then
                        ' These checks run after the material checks and overwrite their
                        ' ErrorText. So when several checks fail, only the last failing check's
                        ' message is kept.
                        newMapping.ErrorText = "Supplier Material Code = ''"
                        newMapping.CanInsertData = False
                    End If

                    ' The duplicate key uses only the supplier material code and the first
                    ' supplier code. Two rows that differ only in other columns still count as
                    ' duplicates. The first such row is kept and later ones are rejected.
                    Dim checkKey As String = newMapping.SupplierMaterialCode & "|" & newMapping.Supplier1Code
                    If newMapping.CanInsertData = True Then
                        If alreadyForInsertData.Contains(checkKey) = True Then
                            newMapping.ErrorText = "Supplier Material Code + Supplier1Code exist more than 1 in array."
                            newMapping.CanInsertData = False
                        End If
                    End If


                    'Check Import Type
                    If newMapping.CanInsertData = True Then
                        ''check if in db
                        dr = dtMappingSupplierMaterialCode.Select("SupplierMaterialCode = '" & pRoMiSeUtil.ReplaceSuitableStringForSQL(newMapping.SupplierMaterialCode) & "' AND Supplier1Code = '" & pRoMiSeUtil.ReplaceSuitableStringForSQL(newMapping.Supplier1Code) & "'")
                        If dr.Length > 0 Then
                            ' DBNull values in the cached row are replaced with empty strings in
                            ' memory. This lets the comparison below test them against the trimmed
                            ' file values, which are empty strings when blank.
                            If IsDBNull(dr(0).Item("UnitName")) = True Then
                                dr(0).Item("UnitName") = ""
                            End If
                            If IsDBNull(dr(0).Item("PackSizeForPurchase")) = True Then
                                dr(0).Item("PackSizeForPurchase") = ""
                            End If
                            If IsDBNull(dr(0).Item("Description")) = True Then
                                dr(0).Item("Description") = ""
                            End If

                            Dim boolCheckTmp As Boolean
                            ' Every column other than the lookup key is compared. Any difference,
                            ' including unit, pack size or description, makes the row an update,
                            ' not a no-op.
                            boolCheckTmp = (dr(0).Item("MaterialCode") = newMapping.MaterialCode) And (dr(0).Item("Supplier2Code") = newMapping.Supplier2Code) And _
                                    (dr(0).Item("Supplier3Code") = newMapping.Supplier3Code) And (dr(0).Item("Supplier4Code") = newMapping.Supplier4Code) And _
                                     (dr(0).Item("Supplier5Code") = newMapping.Supplier5Code) And (dr(0).Item("UnitName") = newMapping.UnitName) And (dr(0).Item("PackSizeForPurchase") = newMapping.PackSizeForPurchase) And (dr(0).Item("Description") = newMapping.Description)

                            ' Example: the database has ABC|S1 with pack size "12" and the file
                            ' has "24" → UpdateDataToDB. If every column matches → SameDataInDB.
                            ' If ABC|S1 is absent → AddNewData.
                            If boolCheckTmp = True Then
                                newMapping.MappginImportType = ImportMappingSupplierMaterial_Data.ImportProcessType.SameDataInDB
                            Else
                                newMapping.MappginImportType = ImportMappingSupplierMaterial_Data.ImportProcessType.UpdateDataToDB
                            End If

                        Else
                            newMapping.MappginImportType = ImportMappingSupplierMaterial_Data.ImportProcessType.AddNewData
                        End If

                        alreadyForInsertData.Add(checkKey, newMapping)
                    Else
                        newMapping.MappginImportType = ImportMappingSupplierMaterial_Data.ImportProcessType.CanNotImport
                    End If


                    ' Rejected rows are still added with CanNotImport, so the caller can show
                    ' their ErrorText.
                    supplierMaterialList.Add(newMapping)
                Else

                    'Don`t add Empty Material
                End If
            End If
        Next

        ' The return value does not report row errors; callers must read CanInsertData and
        ' ErrorText on each entry.
        resultText = ""
        Return True
    End Function

    ''' <summary>
    ''' Writes the list produced by LoadSupplierMaterialCodeDataFromTextFile. AddNewData rows are
    ''' collected into multi-row insert value strings. UpdateDataToDB rows are updated one at a time
    ''' as they are reached. SameDataInDB and CanNotImport rows are skipped. Any exception rolls
    ''' back all work and returns False with the exception text.
    ''' </summary>
    Public Function InsertSupplierMaterialCodeListIntoDB(ByVal clsVariable As ClassGlobalVariable, ByRef supplierMaterialList As List(Of ImportMappingSupplierMaterial_Data), ByRef resultText As String) As Boolean
        Dim strSQLsup As New StringBuilder
        ' Holds supplier material codes that are passed to DeleteSupplierMaterialCode before each
        ' batch insert. It is emptied after every flush.
        Dim updateSupplierMaterialCodeForDeleteArray() As String = {}
        Dim insertGroupOfSupplierMaterialCode As Integer = 0

        Dim sqlTrans As MySqlTransaction
        ' All deletes, inserts and updates share this transaction, so either the whole list is
        ' written or none of it is.
        sqlTrans = clsVariable.DocConn.BeginTransaction(IsolationLevel.Serializable)
        Try

            For i As Integer = 0 To supplierMaterialList.Count

                Dim boolInsert As Boolean
                ' A flush happens before processing item i once 500 values are pending, or on the
                ' extra final step. Example with 1200 AddNewData rows: flushes at i=500 (rows
                ' 0-499), at i=1000 (rows 500-999) and at i=1200 (the last 200).
                If insertGroupOfSupplierMaterialCode = 500 Then
                    boolInsert = True
                ElseIf i = supplierMaterialList.Count Then
                    boolInsert = True
                Else
                    boolInsert = False
                End If

                If boolInsert = True Then
                    If updateSupplierMaterialCodeForDeleteArray.Length > 0 Then
                        ' Deletes for the pending codes run before the batch insert, inside the
                        ' same transaction.
                        DeleteSupplierMaterialCode(clsVariable.DocDBUtil, clsVariable.DocConn, sqlTrans, updateSupplierMaterialCodeForDeleteArray)
                    End If

                    Dim mySQLsup As String = strSQLsup.ToString
                    If mySQLsup <> "" Then
                        ' Each appended value string ends with ", ". The Mid call removes the last
                        ' two characters so the batch ends on a value and not on a separator.
                        MappingSuppilerCodeSQL.InsertGroupOfSupplierMaterialCode(clsVariable.DocDBUtil, clsVariable.DocConn, sqlTrans, Mid(mySQLsup, 1, Len(mySQLsup) - 2))
                    End If

                    strSQLsup = New StringBuilder
                    insertGroupOfSupplierMaterialCode = 0
                    updateSupplierMaterialCodeForDeleteArray = {}
                End If

                ' On the extra final step there is no item at index i, so the loop must stop here
                ' after flushing.
                If i = supplierMaterialList.Count Then Exit For

                Dim currentValue As ImportMappingSupplierMaterial_Data = supplierMaterialList(i)
                ' Only AddNewData adds to the batch counter. Update rows are written straight away
                ' and do not count toward the 500 limit.
                Select Case currentValue.MappginImportType
                    Case ImportMappingSupplierMaterial_Data.ImportProcessType.AddNewData
                        If currentValue.MappginImportType = ImportMappingSupplierMaterial_Data.ImportProcessType.UpdateDataToDB Then
                            ReDim Preserve updateSupplierMaterialCodeForDeleteArray(updateSupplierMaterialCodeForDeleteArray.Length)
                            updateSupplierMaterialCodeForDeleteArray(updateSupplierMaterialCodeForDeleteArray.Length - 1) = currentValue.SupplierMaterialCode
                        End If

                        strSQLsup.Append(StringForAddSupplierMaterialCodeDetail(currentValue.MaterialCode, _
                                                                                        currentValue.SupplierMaterialCode, _
                                                                                        currentValue.Supplier1Code, _
                                                                                        currentValue.Supplier2Code, _
                                                                                        currentValue.Supplier3Code, _
                                                                                        currentValue.Supplier4Code, _
                                                                                        currentValue.Supplier5Code, _
                                                                                        currentValue.UnitName, _
                                                                                        currentValue.PackSizeForPurchase, _
                                                                                        currentValue.Description) & ", ")
                        insertGroupOfSupplierMaterialCode += 1

                    ' The update is sent immediately inside the transaction. It can run before
                    ' earlier add rows that are still waiting in an unflushed batch.
                    Case ImportMappingSupplierMaterial_Data.ImportProcessType.UpdateDataToDB
                        UpdateSupplierMaterialCodeDetail(clsVariable.DocDBUtil, clsVariable.DocConn, sqlTrans, _
                                                                                        currentValue.MaterialCode, _
                                                                                        currentValue.SupplierMaterialCode, _
                                                                                        currentValue.Supplier1Code, _
                                                                                        currentValue.Supplier2Code, _
                                                                                        currentValue.Supplier3Code, _
                                                                                        currentValue.Supplier4Code, _
                                                                                        currentValue.Supplier5Code, _
                                                                                        currentValue.UnitName, _
                                                                                        currentValue.PackSizeForPurchase, _
                                                                                        currentValue.Description)

                    Case ImportMappingSupplierMaterial_Data.ImportProcessType.SameDataInDB
                        'ไม่ต้องทำอะไรกับ Data
                    Case ImportMappingSupplierMaterial_Data.ImportProcessType.CanNotImport
                        'ไม่ต้องทำอะไร
                End Select
            Next

            ' Commit is reached only if every batch and update succeeded. Otherwise the Catch
            ' block rolls back everything done since BeginTransaction.
            sqlTrans.Commit()
        Catch ex As Exception
            ' On failure, the returned text is the full exception, including its stack trace.
            sqlTrans.Rollback()
            resultText = ex.ToString
            Return False
        End Try


        resultText = ""
        Return True

    End Function

#Region " Import Supplier Material To Template POR "
    ''' <summary>
    ''' Builds supplierMaterialToTemplateList from the split file rows, turning each accepted row
    ''' into a template detail line. The code in column 0 is resolved first as a supplier material
    ''' code, then as a material code. Units for rows resolved by material code are filled in by two
    ''' batch passes after the main loop. The row indexes for these passes are recorded during the
    ''' loop. Any exception returns False, with the name of the current stage plus the exception
    ''' text.
    ''' </summary>
    Public Function LoadSupplierMaterialToTemplateDataFromTextFile(ByVal clsVariable As ClassGlobalVariable, ByVal templateID As Integer, ByVal templateShopID As Integer, ByVal defaultVATType As Integer, ByVal arraySupplierMaterialToTemplateString As List(Of String()), ByRef supplierMaterialToTemplateList As List(Of ImportSupplierMaterialToTemplate_Data), _
                                                             ByRef resultText As String) As Boolean
        supplierMaterialToTemplateList = New List(Of ImportSupplierMaterialToTemplate_Data)

        Dim strCurrentProgress As String = ""
        Try

            strCurrentProgress = "Get SupplierCode From arraySupplierMaterialToTemplateString"
            ' Column 0 of every input row is collected, whatever the row's length, and is used to
            ' load only the mapping rows for those codes.
            Dim arrSupplierCode() As String = {}
            For Each tmpMapping In arraySupplierMaterialToTemplateString
                ReDim Preserve arrSupplierCode(arrSupplierCode.Length)
                arrSupplierCode(arrSupplierCode.Length - 1) = Trim(tmpMapping(0))
            Next
            Dim dtSupplierMaterialCode As DataTable = ListMappingSupplierMaterial(clsVariable.DocDBUtil, clsVariable.DocConn, arrSupplierCode)

            Dim dtMaterialID As DataTable = MaterialSQL.ListMaterial(clsVariable.DocDBUtil, clsVariable.DocConn, -1, -1, 0, "1", "", -1)

            Dim updateUnitIDForMaterialInTemplateArray() As Integer = {}
            Dim updateUnitIDForSpecificUnitNameArray() As Integer = {}
            Dim strMaterialIDForGetUnitName As String = ""
            Dim strMaterialIDForGetSpecificUnitName As String = ""
            Dim docDetailID As Integer = 0 'จำลอง Doc Detail ID
            strCurrentProgress = "Insert Unit/ MaterialID Into List"
            For Each tmpMapping In arraySupplierMaterialToTemplateString
                ' Rows with fewer than 4 columns are skipped and not added to the list.
                If tmpMapping.Length >= 4 Then 'อย่างน้อย ต้อง 4 column

                    Dim newMapping As New ImportSupplierMaterialToTemplate_Data

                    'Must Can Insert
                    newMapping.CanInsertData = True

                    'Base Value
                    newMapping.SupplierMaterialCode = Trim(tmpMapping(0))

                    Dim strPrice As String = Trim(tmpMapping(1))
                    ' A blank price counts as 0. A non-numeric price keeps the row but marks it
                    ' not insertable. When several of the three values are bad, the last error
                    ' message wins.
                    If strPrice = "" Then strPrice = "0"
                    If IsNumeric(strPrice) = False Then
                        newMapping.ErrorText = "Invalid Price Per Unit"
                        newMapping.CanInsertData = False
                    Else
                        newMapping.PricePerUnit = CDec(strPrice)
                    End If

                    'Delivery Charge
                    strPrice = Trim(tmpMapping(2))
                    If strPrice = "" Then strPrice = "0"
                    If IsNumeric(strPrice) = False Then
                        newMapping.ErrorText = "Invalid Delivery Cost"
                        newMapping.CanInsertData = False
                    Else
                        newMapping.DeliveryCost = CDec(strPrice)
                    End If

                    'Delivery Charge2
                    strPrice = Trim(tmpMapping(3))
                    If strPrice = "" Then strPrice = "0"
                    If IsNumeric(strPrice) = False Then
                        newMapping.ErrorText = "Invalid Delivery Cost2"
                        newMapping.CanInsertData = False
                    Else
                        newMapping.DeliveryCost2 = CDec(strPrice)
                    End If


                    ' Only column 4 is optional; columns 0-3 are required by the length check
                    ' above.
                    If tmpMapping.Length >= 5 Then
                        ' The fifth column is optional and is trimmed. It is compared with
                        ' UnitLargeName in the specific-unit pass.
                        newMapping.UnitName = Trim(tmpMapping(4))
                    Else
                        newMapping.UnitName = ""
                    End If

                    ' The database lookup is skipped when parsing already failed, so the row keeps
                    ' its parse error text.
                    If newMapping.CanInsertData = True Then
                        Dim chkErrorCode As Integer = 0
                        Dim boolImportByMaterialCode As Boolean
                        Dim dr As DataRow()
                        ' A match in the supplier mapping data comes first. Only when no mapping
                        ' row exists is the code tried as a plain MaterialCode in the material
                        ' list.
                        dr = dtSupplierMaterialCode.Select("SupplierMaterialCode = '" & pRoMiSeUtil.ReplaceSuitableStringForSQL(newMapping.SupplierMaterialCode) & "'")
                        If dr.Length = 0 Then
                            ' Fallback path: the file's code is treated as an internal material
                            ' code. The unit is settled later, so chkErrorCode 1 means it matched
                            ' neither table.
                            dr = dtMaterialID.Select("MaterialCode = '" & pRoMiSeUtil.ReplaceSuitableStringForSQL(newMapping.SupplierMaterialCode) & "'")
                            boolImportByMaterialCode = True
                            If dr.Length = 0 Then
                                chkErrorCode = 1
                            End If
                        Else
                            boolImportByMaterialCode = False
                            ' The mapping exists, but the filter keeps only rows whose UnitName
                            ' column equals their UnitLargeName column. If no such row exists,
                            ' chkErrorCode is 2.
                            dr = dtSupplierMaterialCode.Select("SupplierMaterialCode = '" & pRoMiSeUtil.ReplaceSuitableStringForSQL(newMapping.SupplierMaterialCode) & "' AND  UnitName = UnitLargeName")
                            If dr.Length = 0 Then
                                chkErrorCode = 2
                            End If
                        End If

                        ' From here, dr holds rows from the mapping table or from the material
                        ' table, depending on boolImportByMaterialCode. The fields read from dr(0)
                        ' below come from whichever table matched.
                        If chkErrorCode = 0 Then 'Supplier Material ได้

                            'MaterialID
                            newMapping.MaterialCode = dr(0).Item("MaterialCode")
                            newMapping.MaterialName = dr(0).Item("MaterialName")

                            newMapping.DocDetailForAddTemplate.MaterialID = dr(0).Item("MaterialID")
                            newMapping.DocDetailForAddTemplate.MaterialCode = newMapping.MaterialCode
                            newMapping.DocDetailForAddTemplate.MaterialName = newMapping.MaterialName

                            newMapping.DocDetailForAddTemplate.DocumentID = templateID
                            newMapping.DocDetailForAddTemplate.DocumentShopID = templateShopID
                            ' Only resolved rows advance the counter. Rows rejected at this stage
                            ' take no DocDetailID.
                            docDetailID += 1
                            newMapping.DocDetailForAddTemplate.DocDetailID = docDetailID
                            newMapping.DocDetailForAddTemplate.DocDetailOrdering = docDetailID
                            newMapping.DocDetailForAddTemplate.PricePerUnit = newMapping.PricePerUnit
                            newMapping.DocDetailForAddTemplate.SupplierMaterialCode = newMapping.SupplierMaterialCode

                            newMapping.DocDetailForAddTemplate.DeliveryCost = newMapping.DeliveryCost
                            newMapping.DocDetailForAddTemplate.DeliveryCost2 = newMapping.DeliveryCost2

                            'Get Display Unit Name, ID
                            If boolImportByMaterialCode = False Then
                                ' On the mapping path the unit comes straight from the mapping
                                ' row, so this row is not part of either unit pass below.
                                newMapping.DocDetailForAddTemplate.UnitName = dr(0).Item("UnitLargeName")
                                newMapping.DocDetailForAddTemplate.UnitID = dr(0).Item("SupplierUnitLargeID")
                                newMapping.DocDetailForAddTemplate.UnitSmallID = dr(0).Item("UnitSmallID")
                            Else
                                If newMapping.UnitName = "" Then 'ถ้าไม่กำหนด Unit มา จะต้อง Setting Unit Dispplay จาก Setting ที่เคยตั้งไว้หลัง Import เข้ามาแล้ว
                                    ReDim Preserve updateUnitIDForMaterialInTemplateArray(updateUnitIDForMaterialInTemplateArray.Length)
                                    updateUnitIDForMaterialInTemplateArray(updateUnitIDForMaterialInTemplateArray.Length - 1) = supplierMaterialToTemplateList.Count
                                    newMapping.DocDetailForAddTemplate.UnitName = "" 'ไม่รับค่านี้ เพราะ Supplier Unit มันเป็นชื่อย่อและใหญ่ แต่ Inventory Unit ใน Template มันเป็น FullName และ S
                                    strMaterialIDForGetUnitName &= newMapping.DocDetailForAddTemplate.MaterialID & ", "
                                Else 'ถ้ากำหนด Unit มา จะต้อง Setting Unit Dispplay จาก Unit Name ที่กำหนดใน Mapping ที่ Import มา
                                    ReDim Preserve updateUnitIDForSpecificUnitNameArray(updateUnitIDForSpecificUnitNameArray.Length)
                                    updateUnitIDForSpecificUnitNameArray(updateUnitIDForSpecificUnitNameArray.Length - 1) = supplierMaterialToTemplateList.Count
                                    newMapping.DocDetailForAddTemplate.UnitName = newMapping.UnitName
                                    strMaterialIDForGetSpecificUnitName &= newMapping.DocDetailForAddTemplate.MaterialID & ", "
                                End If
                                ' UnitID and UnitSmallID stay 0 until a unit pass below fills them
                                ' in or rejects the row.
                                newMapping.DocDetailForAddTemplate.UnitID = 0
                                newMapping.DocDetailForAddTemplate.UnitSmallID = 0
                            End If


                            newMapping.DocDetailForAddTemplate.Amount = 0
                            newMapping.DocDetailForAddTemplate.UnitSmallAmount = 0
                            newMapping.DocDetailForAddTemplate.DiscountAmount = 0
                            newMapping.DocDetailForAddTemplate.DiscountPercent = 0
                            newMapping.DocDetailForAddTemplate.MaterialDiscount = 0
                            newMapping.DocDetailForAddTemplate.MaterialNetPrice = 0

                            'VAT Type
                            Select Case defaultVATType
                                ' VAT types 0, 1 and 2 are taken from the caller's setting. Any
                                ' other value, for example -1, uses MaterialTaxType from the
                                ' matched row.
                                Case 0, 1, 2 'Use Radio Button VAT Type มาใส่เลย
                                    newMapping.DocDetailForAddTemplate.MaterialVATType = defaultVATType
                                Case Else 'Use Old User VAT TYpe
                                    newMapping.DocDetailForAddTemplate.MaterialVATType = dr(0).Item("MaterialTaxType")
                            End Select

                            newMapping.DocDetailForAddTemplate.MaterialVAT = 0

                        Else
                            Select Case chkErrorCode
                                ' chkErrorCode 2 means the mapping code exists but has no row
                                ' where UnitName equals UnitLargeName. Code 1 falls to Case Else.
                                Case 2 'ถ้า Mapping Code เจอ แต่ Unit นั้นไม่เจอ
                                    newMapping.ErrorText = "Mapping UnitName of Supplier Material Code is not found in Database."
                                Case Else ' ถ้า ไม่เจอเลย
                                    newMapping.ErrorText = "Supplier Material Code is not found in Database."
                            End Select

                            newMapping.CanInsertData = False
                        End If
                    End If

                    ' Every row that has at least 4 columns is added, including rejected ones, so
                    ' the indexes recorded above stay in line with this list.
                    supplierMaterialToTemplateList.Add(newMapping)
                Else

                    'Don`t add Empty Material
                End If
            Next

            'Update UnitID from Material Table
            strCurrentProgress = "Update UnitID For Material From Materials Table (Not From SupplierMaterialCode)"
            ' First unit pass: rows resolved by material code with no unit given get the display
            ' unit of the template's document type, fetched for all their material IDs in one
            ' query.
            If updateUnitIDForMaterialInTemplateArray.Length > 0 Then
                Dim dtMaterialUnit As DataTable
                Dim dptForTemplate As New DocumentTypeProperty_Data
                Dim IntDocumentTypeForUnitSetting As Integer
                ' The template's document type is read first and then passed through
                ' ReturnDocumentTypeForUnitSetting. That result picks which unit setting applies.
                IntDocumentTypeForUnitSetting = TemplateSQL.GetTemplateDocumentType(clsVariable.DocDBUtil, clsVariable.DocConn, templateID, templateShopID)
                IntDocumentTypeForUnitSetting = ReturnDocumentTypeForUnitSetting(Document_Data.GetDocumentFrom(clsVariable.DocDBUtil, clsVariable.DocConn, IntDocumentTypeForUnitSetting, dptForTemplate), IntDocumentTypeForUnitSetting)

                strMaterialIDForGetUnitName = Mid(strMaterialIDForGetUnitName, 1, Len(strMaterialIDForGetUnitName) - 2)
                dtMaterialUnit = DocumentBatchSQL.GetMaterialDisplayUnit(clsVariable.DocDBUtil, clsVariable.DocConn, strMaterialIDForGetUnitName, IntDocumentTypeForUnitSetting, False, False, clsVariable.DocCurrentStaffData.iStaffID)

                ' For each recorded index, the first row with the same MaterialID sets UnitName,
                ' UnitID and UnitSmallID. Without a match the row becomes not insertable.
                For i As Integer = 0 To updateUnitIDForMaterialInTemplateArray.Length - 1
                    Dim newTemplate As ImportSupplierMaterialToTemplate_Data = supplierMaterialToTemplateList(updateUnitIDForMaterialInTemplateArray(i))
                    Dim dr As DataRow() = dtMaterialUnit.Select("MaterialID = " & newTemplate.DocDetailForAddTemplate.MaterialID)
                    If dr.Length <> 0 Then
                        newTemplate.DocDetailForAddTemplate.UnitName = dr(0).Item("UnitLargeName")
                        newTemplate.DocDetailForAddTemplate.UnitID = dr(0).Item("UnitLargeID")
                        newTemplate.DocDetailForAddTemplate.UnitSmallID = dr(0).Item("UnitSmallID")
                    Else
                        newTemplate.CanInsertData = False
                        newTemplate.ErrorText = "No Setting Unit for This Material"
                    End If
                Next
            End If

            'Update UnitID from Material Table (For Specific Unit Name)
            strCurrentProgress = "Update UnitID For Material From Materials Table (For Specific Unit Name)"
            ' Second unit pass: rows resolved by material code that name a unit in column 4 must
            ' match one of that material's units by UnitLargeName.
            If updateUnitIDForSpecificUnitNameArray.Length > 0 Then
                Dim dtMaterialUnit As DataTable
                strMaterialIDForGetSpecificUnitName = Mid(strMaterialIDForGetSpecificUnitName, 1, Len(strMaterialIDForGetSpecificUnitName) - 2)
                dtMaterialUnit = MaterialSQL.ListAllUnitForGroupOfMaterial(clsVariable.DocDBUtil, clsVariable.DocConn, strMaterialIDForGetSpecificUnitName)

                For i As Integer = 0 To updateUnitIDForSpecificUnitNameArray.Length - 1
                    Dim newTemplate As ImportSupplierMaterialToTemplate_Data = supplierMaterialToTemplateList(updateUnitIDForSpecificUnitNameArray(i))
                    ' The material ID is used in the filter as a number without quotes, while the
                    ' unit name is escaped and quoted.
                    Dim dr As DataRow() = dtMaterialUnit.Select("MaterialID = " & newTemplate.DocDetailForAddTemplate.MaterialID & " AND UnitLargeName = '" & pRoMiSeUtil.ReplaceSuitableStringForSQL(newTemplate.DocDetailForAddTemplate.UnitName) & "'")
                    If dr.Length <> 0 Then
                        newTemplate.DocDetailForAddTemplate.UnitName = dr(0).Item("UnitLargeName")
                        newTemplate.DocDetailForAddTemplate.UnitID = dr(0).Item("UnitLargeID")
                        newTemplate.DocDetailForAddTemplate.UnitSmallID = dr(0).Item("UnitSmallID")
                    Else
                        ' The unit name is cleared only here, on failure. The first pass has no
                        ' given name to clear.
                        newTemplate.DocDetailForAddTemplate.UnitName = ""
                        newTemplate.CanInsertData = False
                        newTemplate.ErrorText = "No Setting Unit for This Material"
                    End If
                Next
            End If

        Catch ex As Exception
            ' strCurrentProgress tells which stage failed: collecting codes, building rows, or one
            ' of the two unit passes.
            resultText = strCurrentProgress & vbLf & ex.ToString
            Return False
        End Try

        resultText = ""
        Return True
    End Function

    ''' <summary>
    ''' Replaces all detail lines of the given template with the insertable rows from
    ''' LoadSupplierMaterialToTemplateDataFromTextFile. It then stamps the template with the server
    ''' time and the staff ID. Any exception rolls back and returns False with the exception text.
    ''' </summary>
    Public Function InsertSupplierMaterialToTemplateListIntoDB(ByVal clsVariable As ClassGlobalVariable, ByVal templateID As Integer, ByVal templateShopID As Integer, ByVal insertStaffID As Integer, ByRef supplierMaterialToTemplateList As List(Of ImportSupplierMaterialToTemplate_Data), ByRef resultText As String) As Boolean
        Dim strSQL As New StringBuilder
        Dim insertGroupOfData As Integer = 0

        ' The server clock is read once before the transaction, and that value is the one written
        ' as the template's update time.
        Dim currentDateTimeForMySQL As String = FormatDateTimeForMySQL(GetServerCurrentDateTime(clsVariable.DocDBUtil, clsVariable.DocConn))

        Dim sqlTrans As MySqlTransaction
        ' The delete and all batch inserts share this transaction. A failure part way through
        ' leaves the old template lines in place.
        sqlTrans = clsVariable.DocConn.BeginTransaction(IsolationLevel.Serializable)
        Try

            ' 2009-03-28
            ' Delete All This Template Detail
            TemplateSQL.DeleteTemplateDetail(clsVariable.DocDBUtil, clsVariable.DocConn, sqlTrans, templateID, templateShopID, -1)
            ' Same batching pattern as the mapping insert: the loop runs one step past the end to
            ' flush the last batch, and up to 500 values are sent per insert.
            For i As Integer = 0 To supplierMaterialToTemplateList.Count

                Dim boolInsert As Boolean
                If insertGroupOfData = 500 Then
                    boolInsert = True
                ElseIf i = supplierMaterialToTemplateList.Count Then
                    boolInsert = True
                Else
                    boolInsert = False
                End If
                If boolInsert = True Then
                    Dim mySQL As String = strSQL.ToString
                    If mySQL <> "" Then
                        ' The trailing ", " from the last appended value is removed before the
                        ' batch is sent.
                        TemplateSQL.InsertGroupOfTemplateDetail(clsVariable.DocDBUtil, clsVariable.DocConn, sqlTrans, clsVariable.dtTemplateDetailField, Mid(mySQL, 1, Len(mySQL) - 2))
                    End If
                    strSQL = New StringBuilder
                    insertGroupOfData = 0
                End If
                If i = supplierMaterialToTemplateList.Count Then Exit For

                Dim currentValue As ImportSupplierMaterialToTemplate_Data = supplierMaterialToTemplateList(i)

                ' Rows rejected during loading are skipped here, so only rows with CanInsertData
                ' True reach the template.
                If currentValue.CanInsertData = True Then

                    ' DocDetailID and ordering come from the load step. Zeros and empty strings
                    ' fill the remaining trailing arguments.
                    strSQL.Append(TemplateSQL.StringForAddTemplateDetail(clsVariable.dtTemplateDetailField, templateID, templateShopID, currentValue.DocDetailForAddTemplate.DocDetailID, currentValue.DocDetailForAddTemplate.DocDetailOrdering, currentValue.DocDetailForAddTemplate.MaterialID, currentValue.DocDetailForAddTemplate.Amount, currentValue.DocDetailForAddTemplate.DiscountPercent, currentValue.DocDetailForAddTemplate.DiscountAmount, currentValue.DocDetailForAddTemplate.PricePerUnit, currentValue.DocDetailForAddTemplate.MarkUpPercent, currentValue.DocDetailForAddTemplate.PricePerUnitBeforeMark, currentValue.DocDetailForAddTemplate.MaterialVAT, currentValue.DocDetailForAddTemplate.MaterialVATType, currentValue.DocDetailForAddTemplate.UnitSmallID, currentValue.DocDetailForAddTemplate.UnitID, currentValue.DocDetailForAddTemplate.UnitName, currentValue.DocDetailForAddTemplate.UnitSmallAmount, currentValue.DocDetailForAddTemplate.MaterialNetPrice, currentValue.DocDetailForAddTemplate.SupplierMaterialCode, currentValue.DocDetailForAddTemplate.DeliveryCost, currentValue.DocDetailForAddTemplate.DeliveryCost2, 0, 0, 0, 0, 0, "", "", "", "", "") & ", ")
                    insertGroupOfData += 1
                End If

            Next

            'Update Template Detail Last Update
            TemplateSQL.UpdateTemplateUpdateDate(clsVariable.DocDBUtil, clsVariable.DocConn, templateID, templateShopID, currentDateTimeForMySQL, insertStaffID)

            ' The template update date is set just before the commit, so it is written on the same
            ' success path as the detail lines.
            sqlTrans.Commit()
        Catch ex As Exception
            sqlTrans.Rollback()
            resultText = ex.ToString
            Return False
        End Try


        resultText = ""
        Return True

    End Function
#End Region
End Module
