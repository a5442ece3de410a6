' Tracks which staff member holds a document, document batch or template, formats material
' quantities in large and small units, sends a document to another inventory's database, creates
' type-39 documents for a group of transfers, and reads CSV files. The lock helpers work as a set:
' an Is... function reads CurrentAccessStaff from the database, a Check... function writes the
' current staff ID into it, and a Release... function writes 0 back. Database work goes through
' the DocDBUtil and DocConn held in the ClassGlobalVariable passed in. SendDocumentOnline also
' opens its own MySQL connection to the target inventory. CSV reading relies on
' ConvertCommaToPipeString to keep quoted commas inside their field.
Imports System.Data.SqlClient
Imports POSMySQL.POSControl
Imports CostingClass
Imports POSTypeClass
Imports POSInventoryLangModule.POSInventoryLangModule
Imports POSInventoryJALLABEXModule.DocumentConst
Imports POSInventoryJALLABEXModule.DocumentModule
Imports POSDBSQLFront
Imports pRoMiSeProgramProperty.ProgramPropertyFunction
Imports pRoMiSeUtil.pRoMiSeUtil
Imports MySql.Data.MySqlClient
Imports System.IO

Module DocumentUtil

    ''' <summary>
    ''' Takes the edit lock on a document for staffID unless currentAccessStaffFromDocument, a value
    ''' the caller already read, shows another staff member holding it. A value of 0 or the same
    ''' staffID counts as free, so re-entering one's own document writes the same ID again. On
    ''' refusal resultText gets language text 14 with the Thai fallback and nothing is written; on
    ''' success resultText is cleared.
    ''' </summary>
    Friend Function CheckStaffCanAccessDocument(ByVal clsVariable As ClassGlobalVariable, ByVal currentAccessStaffFromDocument As Integer, ByVal staffID As Integer, ByVal docID As Integer, ByVal docShopID As Integer, ByRef resultText As String) As Boolean
        '~~> ตรวจสอบว่า CurrentAccessStaff เป็นพนักงานคนไหน
        If currentAccessStaffFromDocument <> 0 And currentAccessStaffFromDocument <> staffID Then
            '~~> ถ้า CurrentAccessStaff เป็นพนักงานคนอื่นอยู่ แจ้งให้ทราบ
            resultText = GetLanguageText(clsVariable.dtLangData, _
                                        clsVariable.DocLangID, _
                                        14, _
                                        "เอกสารดังกล่าวกำลังถูกแก้ไขโดยพนักงานคนอื่นอยู่ ทำให้ไม่สามารถดูเอกสารนี้ได้")
            Return False
        Else
            '~~> ตั้งให้ CurrentAccessStaff ของเอกสารนี้ เป็นพนักงานที่กำลังทำรายการนี้
            InventorySQL.SetDocumentAccessStaff(clsVariable.DocDBUtil, clsVariable.DocConn, docID, docShopID, staffID)

            resultText = ""
            Return True
        End If
    End Function

    ''' <summary>
    ''' Writes staffID as the batch's current access staff with no check of its own and returns True
    ''' on every call; refusing a batch held by someone else happens in
    ''' IsStaffCanAccessDocumentBatch.
    ''' </summary>
    Public Function CheckStaffCanAccessDocumentBatch(ByVal clsVariable As ClassGlobalVariable, ByVal currentAccessStaffFromBatch As Integer, ByVal staffID As Integer, ByVal docBatchID As Integer, ByVal docShopID As Integer) As Boolean
        '~~> ตั้งให้ CurrentAccessStaff ของเอกสารนี้ เป็นพนักงานที่กำลังทำรายการนี้
        DocumentBatchSQL.SetDocumentBatchAccessStaff(clsVariable.DocDBUtil, clsVariable.DocConn, docBatchID, docShopID, staffID)
        Return True
    End Function

    ''' <summary>
    ''' Clears the batch lock by writing 0 as its access staff. It returns False without touching
    ''' the database only when both IDs are -1; if only one of them is -1, the write still runs.
    ''' </summary>
    Public Function ReleaseCurrentAccessStaffForDocumentBatch(ByVal clsVariable As ClassGlobalVariable, ByVal docBatchID As Integer, ByVal docShopID As Integer) As Boolean
        If docBatchID = -1 And docShopID = -1 Then
            Return False
        End If

        DocumentBatchSQL.SetDocumentBatchAccessStaff(clsVariable.DocDBUtil, clsVariable.DocConn, docBatchID, docShopID, 0)
        Return True
    End Function

    ''' <summary>
    ''' Works out the operating day for the given inventory from its shop open and close hours and
    ''' the database server's clock. A missing row or a null hour column falls back to 08:00 open
    ''' and 05:00 close on the local machine's current date. The hours and the server time are then
    ''' handed to GetOperateDay.
    ''' </summary>
    Friend Function CurrentDocumentDate(ByVal clsVariable As ClassGlobalVariable, ByVal invID As Integer) As Date
        Dim dtHour As DataTable = InventorySQL.GetShopOpenAndCloseTime(clsVariable.DocDBUtil, _
                                                                        clsVariable.DocConn, invID)

        Dim oh, ch, curTime As Date
        If dtHour.Rows.Count = 0 Then
            oh = New Date(Now.Year, Now.Month, Now.Day, 8, 0, 0)
            ch = New Date(Now.Year, Now.Month, Now.Day, 5, 0, 0)
        Else
            If IsDBNull(dtHour.Rows(0)("OpenHour")) = False Then
                oh = dtHour.Rows(0)("OpenHour")
            Else
                oh = New Date(Now.Year, Now.Month, Now.Day, 8, 0, 0)
            End If
            If IsDBNull(dtHour.Rows(0)("CloseHour")) = False Then
                ch = dtHour.Rows(0)("CloseHour")
            Else
                ch = New Date(Now.Year, Now.Month, Now.Day, 5, 0, 0)
            End If
        End If
        ' The current time comes from the server rather than from Now, so the result follows the
        ' server clock even when the local clock differs; Now only builds the fallback hours.
        curTime = POSUtilSQL.GetServerCurrentDateTime(clsVariable.DocDBUtil, _
                                                      clsVariable.DocConn)
        Return GetOperateDay(curTime, oh, ch)
    End Function

    ''' <summary>
    ''' Read-only lock check for a document. It returns True when no access row exists, when
    ''' DocumentStatus is anything but 0 or 1, or when CurrentAccessStaff is 0 or staffID itself.
    ''' Only a status of 0 or 1 held by another staff member returns False, with language text 14 in
    ''' resultText. Unlike CheckStaffCanAccessDocument, it never writes the lock.
    ''' </summary>
    Friend Function IsStaffCanAccessDocument(ByVal clsVariable As ClassGlobalVariable, ByVal staffID As Integer, ByVal docID As Integer, ByVal docShopID As Integer, ByRef resultText As String) As Boolean
        '~~> ตรวจสอบว่าเอกสารนี้ถูกพนักงานคนไหน access อยู่
        Dim dt As DataTable = InventorySQL.GetDocumentCurrentAccessStaff(clsVariable.DocDBUtil, clsVariable.DocConn, docID, docShopID)
        resultText = ""
        If dt.Rows.Count = 0 Then
            Return True
        End If

        '~~> ตรวจสอบว่า DocumentStatus ของเอกสารนี้
        Dim docStatus = dt.Rows(0)("DocumentStatus")
        ' For example, a status of 2 passes here no matter who holds the document, so the lock
        ' only matters for status 0 or 1.
        If docStatus <> 1 And docStatus <> 0 Then
            Return True
        End If

        '~~> ถ้าเอกสารนี้ถูก access โดย staff คนไหนอยู่
        If dt.Rows(0)("CurrentAccessStaff") <> 0 And _
                dt.Rows(0)("CurrentAccessStaff") <> staffID Then
            '~~> ถ้าเป็น staff คนอื่น ให้ return false เพื่อไม่ให้ทำรายการต่อ แล้วแสดง warning ว่าเอกสารนี้ถูกพนักงานคนอื่นแก้ไขอยู่
            resultText = GetLanguageText(clsVariable.dtLangData, _
                                        clsVariable.DocLangID, _
                                        14, _
                                        "เอกสารดังกล่าวกำลังถูกแก้ไขโดยพนักงานคนอื่นอยู่ ทำให้ไม่สามารถดูเอกสารนี้ได้")
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Same check as IsStaffCanAccessDocument, applied to a document batch and its BatchStatus
    ''' column. resultText is assigned only on refusal, so on the True paths the caller's value is
    ''' left as it was.
    ''' </summary>
    Public Function IsStaffCanAccessDocumentBatch(ByVal clsVariable As ClassGlobalVariable, ByVal staffID As Integer, ByVal docBatchID As Integer, ByVal docShopID As Integer, ByRef resultText As String) As Boolean
        '~~> ตรวจสอบว่าเอกสารนี้ถูกพนักงานคนไหน access อยู่
        Dim dt As DataTable = DocumentBatchSQL.GetDocumentBatchCurrentAccessStaff(clsVariable.DocDBUtil, clsVariable.DocConn, docBatchID, docShopID)
        If dt.Rows.Count = 0 Then
            Return True
        End If

        '~~> ตรวจสอบว่า DocumentBatchStatus ของเอกสารนี้
        Dim docStatus = dt.Rows(0)("BatchStatus")
        If docStatus <> 1 And docStatus <> 0 Then
            Return True
        End If

        '~~> ถ้าเอกสารนี้ถูก access โดย staff คนไหนอยู่
        If dt.Rows(0)("CurrentAccessStaff") <> 0 And _
                dt.Rows(0)("CurrentAccessStaff") <> staffID Then
            '~~> ถ้าเป็น staff คนอื่น ให้ return false เพื่อไม่ให้ทำรายการต่อ แล้วแสดง warning ว่าเอกสารนี้ถูกพนักงานคนอื่นแก้ไขอยู่
            resultText = GetLanguageText(clsVariable.dtLangData, _
                                        clsVariable.DocLangID, _
                                        14, _
                                        "เอกสารดังกล่าวกำลังถูกแก้ไขโดยพนักงานคนอื่นอยู่ ทำให้ไม่สามารถดูเอกสารนี้ได้")
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Clears the document lock by writing 0 as the access staff, which the Is and Check functions
    ''' then treat as free. It returns False with no write only when both docID and docShopID are
    ''' -1.
    ''' </summary>
    Friend Function ReleaseCurrentAccessStaff(ByVal clsVariable As ClassGlobalVariable, ByVal docID As Integer, ByVal docShopID As Integer) As Boolean
        If docID = -1 And docShopID = -1 Then
            Return False
        End If

        '~~> ใส่ค่่า NULL ไว้ใน CurrentAccessStaff ของเอกสารนี้
        InventorySQL.SetDocumentAccessStaff(clsVariable.DocDBUtil, clsVariable.DocConn, docID, docShopID, 0)
        Return True
    End Function

    ''' <summary>
    ''' Writes staffID as the template's access staff with no check of its own and returns True on
    ''' every call; refusing a template held by someone else happens in IsStaffCanAccessTemplate.
    ''' </summary>
    Friend Function CheckStaffCanAccessTemplate(ByVal clsVariable As ClassGlobalVariable, _
                                                ByVal currentAccessStaffFromTemplate As Integer, _
                                                ByVal staffID As Integer, _
                                                ByVal tempID As Integer, _
                                                ByVal tempShopID As Integer, _
                                                ByRef resultText As String) As Boolean

        TemplateSQL.SetTemplateAccessStaff(clsVariable.DocDBUtil, clsVariable.DocConn, tempID, tempShopID, staffID)

        resultText = ""
        Return True
    End Function

    ''' <summary>
    ''' Template version of the read-only lock check. No row, a TemplateStatus other than 0 or 1, or
    ''' a holder of 0 or staffID all return True. A template held by another staff member while its
    ''' status is 0 or 1 returns False with language text 15.
    ''' </summary>
    Friend Function IsStaffCanAccessTemplate(ByVal clsVariable As ClassGlobalVariable, ByVal staffID As Integer, ByVal tempID As Integer, ByVal tempShopID As Integer, ByRef resultText As String) As Boolean
        '~~> ตรวจสอบว่า Template นี้ถูกพนักงานคนไหน access อยู่
        Dim dt As DataTable = TemplateSQL.GetTemplateCurrentAccessStaff(clsVariable.DocDBUtil, clsVariable.DocConn, tempID, tempShopID)
        resultText = ""
        If dt.Rows.Count = 0 Then
            Return True
        End If

        '~~> ตรวจสอบว่า TemplateStatus ของ Template นี้
        Dim tempStatus = dt.Rows(0)("TemplateStatus")
        If tempStatus <> 1 And tempStatus <> 0 Then
            Return True
        End If

        '~~> ถ้า Template นี้ถูก access โดย staff คนไหนอยู่
        If dt.Rows(0)("CurrentAccessStaff") <> 0 And _
                dt.Rows(0)("CurrentAccessStaff") <> staffID Then
            resultText = GetLanguageText(clsVariable.dtLangData, _
                                        clsVariable.DocLangID, _
                                        15, _
                                        "Template ดังกล่าวกำลังถูกแก้ไขโดยพนักงานคนอื่นอยู่ ทำให้ไม่สามารถดู Template นี้ได้")
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Clears the template lock by writing 0. When both IDs equal -1, it skips the write and
    ''' returns False.
    ''' </summary>
    Friend Function ReleaseTemplateCurrentAccessStaff(ByVal clsVariable As ClassGlobalVariable, ByVal tempID As Integer, ByVal tempShopID As Integer) As Boolean
        If tempID = -1 And tempShopID = -1 Then
            Return False
        End If

        '~~> ใส่ค่่า NULL ไว้ใน CurrentAccessStaff ของ Template นี้
        TemplateSQL.SetTemplateAccessStaff(clsVariable.DocDBUtil, clsVariable.DocConn, tempID, tempShopID, 0)
        Return True
    End Function

    ''' <summary>
    ''' Renders a material amount as large units followed by a small-unit remainder, using each unit
    ''' row in dtDetail for materialID in the order Select returns them. Each row's ratio is
    ''' UnitSmallRatio divided by UnitLargeRatio, the number of small units in one of that row's
    ''' large units. The sign is removed first and put back as a leading minus at the end. Example:
    ''' ratio 12 and amount -30 give 2 large units with 6 left over, "-2 Box 6 pcs".
    ''' </summary>
    Friend Function MaterialAmountInLargeUnit(ByVal dtDetail As DataTable, ByVal materialID As Integer, ByVal materialAmount As Decimal, ByVal unitSmallName As String) As String
        ' Zero returns "0" with the small unit name and skips the lookup.
        If materialAmount = 0 Then
            Return Format(materialAmount, "#,##0.##") & " " & unitSmallName
        End If

        Dim amount As Decimal
        If materialAmount < 0 Then
            amount = materialAmount * -1
        Else
            amount = materialAmount
        End If

        Dim result As String = ""
        Dim ratio, largeAmount As Decimal
        ' materialID is an Integer, so the filter is a plain numeric comparison on the MaterialID
        ' column.
        Dim rowFound As DataRow() = dtDetail.Select("MaterialID = " & materialID)

        For i = 0 To rowFound.Length - 1
            ratio = rowFound(i)("UnitSmallRatio") / rowFound(i)("UnitLargeRatio")
            ' A ratio of 0, which comes from a small ratio of 0, is treated as 1.
            If ratio = 0 Then
                ratio = 1
            End If
            ' With a ratio of 1, the whole remaining amount goes under the large name with no
            ' decimals and the conversion ends. Otherwise Math.Floor takes the whole large units
            ' and Mod keeps the rest as small units for the next row.
            If ratio <> 1 Then
                largeAmount = Math.Floor(amount / ratio)
                amount = amount Mod ratio
                ' A large count of 0 adds nothing for this row. For example, amount 5 with ratio
                ' 12 leaves all 5 for the following rows.
                If largeAmount > 0 Then
                    result += Format(largeAmount, "#,##0") & " " & rowFound(i)("UnitLargeName") & " "
                End If
            Else
                result += Format(amount, "#,##0") & " " & rowFound(i)("UnitLargeName") & " "
                amount = 0
            End If
            ' Returns as soon as nothing is left, so later rows and the small-unit tail are
            ' skipped. The minus is added here too, because this path bypasses the one below.
            If amount = 0 Then
                If materialAmount < 0 Then
                    result = "-" & result
                End If
                Return Trim(result)
            End If
        Next

        ' Whatever the rows could not cover, fractions included, is shown in the small unit with
        ' up to two decimals, for example "6.5 pcs".
        If amount <> 0 Then
            result += Format(amount, "#,##0.##") & " " & unitSmallName
        End If

        If materialAmount < 0 Then
            result = "-" & result
        End If

        Return Trim(result)
    End Function

    ''' <summary>
    ''' Single-unit variant that takes the ratios as arguments instead of looking them up. It
    ''' follows the DataTable overload for one row: ratio = unitSmallRatio / unitLargeRatio, whole
    ''' large units by Math.Floor, and the remainder by Mod in the small unit. Example:
    ''' unitLargeRatio 1, unitSmallRatio 24 and amount 50 give ratio 24 and "2 Case 2 Bottle".
    ''' </summary>
    Friend Function MaterialAmountInLargeUnit(ByVal materialAmount As Decimal, ByVal unitLargeName As String, ByVal unitSmallName As String, ByVal unitLargeRatio As Decimal, ByVal unitSmallRatio As Decimal) As String
        If materialAmount = 0 Then
            Return Format(materialAmount, "#,##0.##") & " " & unitSmallName
        End If

        Dim amount As Decimal
        If materialAmount < 0 Then
            amount = materialAmount * -1
        Else
            amount = materialAmount
        End If

        Dim result As String = ""
        Dim ratio, largeAmount As Decimal

        ' A unitLargeRatio of 0 raises DivideByZeroException in this Decimal division. A
        ' unitSmallRatio of 0 gives ratio 0, which is then treated as 1.
        ratio = unitSmallRatio / unitLargeRatio
        If ratio = 0 Then
            ratio = 1
        End If
        If ratio <> 1 Then
            largeAmount = Math.Floor(amount / ratio)
            amount = amount Mod ratio
            If largeAmount > 0 Then
                result += Format(largeAmount, "#,##0") & " " & unitLargeName & " "
            End If
        Else
            result += Format(amount, "#,##0") & " " & unitLargeName & " "
            amount = 0
        End If

        If amount <> 0 Then
            result += Format(amount, "#,##0.##") & " " & unitSmallName
        End If

        If materialAmount < 0 Then
            result = "-" & result
        End If

        Return Trim(result)
    End Function

    ''' <summary>
    ''' Copies the current document into the database of inventory toInvID. When approveReferDoc is
    ''' True, it also updates the referenced document there. It then sets the local document's send
    ''' status to 0. The target write and the local status update run in separate transactions on
    ''' separate connections, so the two databases are not committed together.
    ''' </summary>
    Friend Function SendDocumentOnline(ByVal clsVariable As ClassGlobalVariable, _
                                       ByVal approveReferDoc As Boolean, _
                                       ByVal curDocID As Integer, ByVal curDocShopID As Integer, _
                                       ByVal docType As Integer, _
                                       ByVal refDocID As Integer, ByVal refDocShopID As Integer, _
                                       ByVal fromProductLevelID As Integer, _
                                       ByVal toInvID As Integer, ByVal refStatusUpdate As Integer, _
                                       ByRef resultText As String) As Boolean
        ' A non-positive target inventory means there is nothing to send, which counts as success
        ' with an empty resultText.
        If toInvID <= 0 Then
            resultText = ""
            Return True
        End If
        ' The target's DatabaseName and IPAddress are looked up for fromProductLevelID and
        ' toInvID. A missing row fails with a Thai message, and null columns become empty strings
        ' so the next check rejects them.
        Dim dtInv As DataTable = InventorySQL.GetInventoryDBNameIPAddress(clsVariable.DocDBUtil, clsVariable.DocConn, fromProductLevelID, toInvID)
        If dtInv.Rows.Count = 0 Then
            resultText = "ไม่พบคลังสินค้าที่เลือกในฐานข้อมูล"
            Return False
        End If
        Dim dbName As String, ipAd As String
        If IsDBNull(dtInv.Rows(0)("DatabaseName")) = False Then
            dbName = dtInv.Rows(0)("DatabaseName")
        Else
            dbName = ""
        End If
        If IsDBNull(dtInv.Rows(0)("IPAddress")) = False Then
            ipAd = dtInv.Rows(0)("IPAddress")
        Else
            ipAd = ""
        End If

        If ipAd = "" Or dbName = "" Then
            resultText = "ไม่สามารถสร้าง connection ไปยัง " & dtInv.Rows(0)("InventoryName") & "เพราะไม่ได้กำหนด IP Address และ/หรือฐานข้อมูลปลายทาง"
            Return False
        End If

        Dim toDBUtil As New CDBUtil
        Dim toDBConn As MySqlConnection
        Try
            ' A connection failure is caught and reported with the inventory name and the
            ' exception text, returning False before any export data is built.
            toDBConn = toDBUtil.EstablishConnection(ipAd, dbName)
        Catch ex As Exception
            resultText = "ไม่สามารถสร้าง connection ไปยัง " & dtInv.Rows(0)("InventoryName") & vbLf & ex.ToString
            Return False
        End Try

        Dim exportXML As New ExportDocumentXMLSQL
        ' The timestamp is taken from the local server clock and is used for the referenced
        ' document's update on the target.
        Dim curDate As String = FormatDateTimeForMySQL(POSUtilSQL.GetServerCurrentDateTime(clsVariable.DocDBUtil, clsVariable.DocConn))
        Dim ds As DataSet = exportXML.GenerateDocumentXML(clsVariable.DocConn, curDocID, curDocShopID, clsVariable.DocCurrentStaffData.iStaffID)
        Dim toDBTrans As MySqlTransaction
        ' The saved document and the referenced-document update both run in this one transaction,
        ' so a failure in either rolls both back. The Finally block closes the target connection
        ' on every path, including the early Return False after a failed save.
        toDBTrans = toDBConn.BeginTransaction(IsolationLevel.Serializable)
        Try
            If exportXML.SaveDocumentXMLToDatabase(toDBConn, toDBTrans, ds, resultText) = False Then
                toDBTrans.Rollback()
                Return False
            End If

            If approveReferDoc = True Then
                ' Only document types 3 and 25 update the referenced document; other types send
                ' the document alone. Type 25 passes refStatusUpdate twice, once as the status and
                ' again as a later argument.
                Select Case docType
                    Case 3
                        InventorySQL.UpdateDocumentStatus(toDBUtil, toDBConn, toDBTrans, refDocID, refDocShopID, refStatusUpdate, curDate, clsVariable.DocCurrentStaffData.iStaffID)

                    Case 25
                        InventorySQL.UpdateTransferDocReceiveBy(toDBUtil, toDBConn, toDBTrans, refDocID, refDocShopID, refStatusUpdate, curDate, refStatusUpdate, clsVariable.HasIsUpdateDocDetailField)

                End Select
            End If
            toDBTrans.Commit()
        Catch ex As Exception
            toDBTrans.Rollback()
            resultText = ex.ToString
            Return False
        Finally
            toDBConn.Close()
        End Try

        ' Runs only after the target commit. An exception here is rolled back and swallowed, so
        ' the method still returns True with the document already on the target.
        Dim dbTrans As MySqlTransaction
        dbTrans = clsVariable.DocConn.BeginTransaction
        Try
            InventorySQL.UpdateNewSendStatus(clsVariable.DocDBUtil, clsVariable.DocConn, dbTrans, curDocID, curDocShopID, 0)
            dbTrans.Commit()
        Catch ex As Exception
            dbTrans.Rollback()
        End Try

        resultText = ""
        Return True
    End Function

    ''' <summary>
    ''' Handles a selected group of transfer documents in one of two ways. If their type is not
    ''' listed in program property 1, it queues them into the matching temp table unchanged.
    ''' Otherwise it creates and approves a type-39 document for each transfer whose
    ''' DocumentInventoryID is 1. All writes use the caller's dbTrans, which this method never
    ''' commits or rolls back; an exception returns False with its text in resultText.
    ''' </summary>
    Friend Function MultipleDocument_AutoCreateDROForGroupOfTransferDocument(ByVal clsVariable As ClassGlobalVariable, _
                                                                                ByVal dbTrans As MySqlTransaction, _
                                                                                ByVal selectIndexInList() As Integer, _
                                                                                ByVal searchTransferList As List(Of SearchDocumentResult_Data), _
                                                                                ByVal updateDate As String, _
                                                                                ByRef resultText As String) As Boolean
        Try
            ' The property is a comma-separated list of document types, with "0" as the default.
            ' Non-numeric entries are skipped by the check below.
            Dim autoCreateDRO As String = GetProgramPropertyTextValue(clsVariable.ProgramPropertyList, _
                                                            1, _
                                                            "0")

            If autoCreateDRO <> "" Then
                Dim docTypeList() As String
                docTypeList = Split(autoCreateDRO, ",")

                Dim selectedTransfer As SearchDocumentResult_Data, found As Boolean, i As Integer
                ' The type check looks only at the first entry of searchTransferList, so that one
                ' document's type decides the path for the whole group. Example: with setting
                ' "3,7" and a first entry of type 7, every selected index takes the create path.
                selectedTransfer = searchTransferList(0)
                found = False

                For i = 0 To docTypeList.Length - 1
                    If IsNumeric(docTypeList(i)) Then
                        If selectedTransfer.DocumentType = CInt(docTypeList(i)) Then
                            found = True
                            Exit For
                        End If
                    End If
                Next
                If found = False Then '~~> Not found Document Type in Autocreate Document Type Setting
                    ' Each selected transfer is recorded with 0, 0 in place of a new document ID
                    ' and shop.
                    For i = 0 To selectIndexInList.Length - 1
                        selectedTransfer = searchTransferList(selectIndexInList(i))
                        InventorySQL.InsertDataIntoMatchingSelectDocumentTempTable(clsVariable.DocDBUtil, clsVariable.DocConn, dbTrans, _
                                clsVariable.DocCurrentStaffData.iStaffID, _
                                selectedTransfer.DocumentID, selectedTransfer.DocumentShopID, _
                                selectedTransfer.DocumentRefID, selectedTransfer.DocumentRefShopID, _
                                0, 0, _
                                FormatDateForMySQL(selectedTransfer.DocumentDate))
                    Next
                    ' The caller approves them as it does with automatic receipts off. An empty
                    ' setting returns False and leaves resultText as the caller passed it.
                    Return True
                End If
                Dim currentDate As Date
                Dim curRefDate As String
                Dim newDocID, docInv As Integer
                ' found is reused here to record whether any new document was created. That
                ' decides whether the group-wide detail and price steps run.
                found = False

                For i = 0 To selectIndexInList.Length - 1
                    selectedTransfer = searchTransferList(selectIndexInList(i))
                    curRefDate = FormatDateForMySQL(selectedTransfer.DocumentDate)
                    ' Only transfers with DocumentInventoryID 1 get a new document. On this path
                    ' the others are skipped and are not added to the temp table.
                    If selectedTransfer.DocumentInventoryID = 1 Then
                        ' currentDate keeps the date of the last transfer processed, and the price
                        ' update below uses it for the whole group.
                        currentDate = selectedTransfer.DocumentDate


                        ' The deletion of type-39 documents referring to this transfer runs before
                        ' the new document is created.
                        InventorySQL.DeleteDocumentThatReferFromThisDocument(clsVariable.DocDBUtil, clsVariable.DocConn, dbTrans, _
                                                                selectedTransfer.DocumentID, _
                                                                selectedTransfer.DocumentShopID, _
                                                                39)
                        docInv = selectedTransfer.DocumentInventoryID
                        ' The new ID is drawn inside dbTrans for the transfer's inventory, and
                        ' that inventory is also used as the new document's shop ID.
                        newDocID = POSDocumentIDSQL.GetNewDocumentID(clsVariable.DocDBUtil, clsVariable.DocConn, dbTrans, clsVariable.HeadOrBranch, docInv)

                        InventorySQL.CreateNewDocument(clsVariable.DocDBUtil, clsVariable.DocConn, dbTrans, _
                                                        clsVariable.dtDocumentField, _
                                                        newDocID, docInv, _
                                                        selectedTransfer.DocumentInventoryID, _
                                                        selectedTransfer.DocumentInventoryID, _
                                                        selectedTransfer.DocumentFromInventoryID, _
                                                        39, _
                                                        1, _
                                                        FormatDateForMySQL(selectedTransfer.DocumentDate), _
                                                        selectedTransfer.DocumentID, selectedTransfer.DocumentShopID, _
                                                        0, 0, 0, 0, _
                                                        "NULL", "", updateDate, clsVariable.DocCurrentStaffData.iStaffID)

                        InventorySQL.InsertDocumentHeader(clsVariable.DocDBUtil, clsVariable.DocConn, dbTrans, _
                                                            newDocID, docInv, _
                                                            39, _
                                                            selectedTransfer.DocumentDate, _
                                                            clsVariable.DocYearSettingType, _
                                                            clsVariable.DocLangID, _
                                                            False)

                        ' This row links the transfer to its new document. Rows are keyed by the
                        ' current staff ID, the same ID passed to
                        ' CreateDocDetailBaseOnGroupOfDocument after the loop.
                        InventorySQL.InsertDataIntoMatchingSelectDocumentTempTable(clsVariable.DocDBUtil, clsVariable.DocConn, dbTrans, _
                                clsVariable.DocCurrentStaffData.iStaffID, _
                                selectedTransfer.DocumentID, selectedTransfer.DocumentShopID, _
                                selectedTransfer.DocumentRefID, selectedTransfer.DocumentRefShopID, _
                                newDocID, docInv, _
                                curRefDate)


                        ' The new document is approved with the transfer's date as its reference
                        ' date and updateDate as the time of the change.
                        InventorySQL.ApproveDocument(clsVariable.DocDBUtil, clsVariable.DocConn, dbTrans, _
                                            newDocID, docInv, _
                                            curRefDate, _
                                            clsVariable.DocCurrentStaffData.iStaffID, _
                                            updateDate, _
                                            clsVariable.HasIsUpdateDocDetailField)

                        InventorySQL.UpdateMaterialLastOrderAmount(clsVariable.DocDBUtil, clsVariable.DocConn, dbTrans, _
                                                            newDocID, docInv, 39, _
                                                            selectedTransfer.DocumentInventoryID, _
                                                            curRefDate)

                        found = True
                    End If
                Next

                ' Detail rows and material prices are built once for the whole group after the
                ' loop, not once per document.
                If found = True Then
                    InventorySQL.CreateDocDetailBaseOnGroupOfDocument(clsVariable.DocDBUtil, clsVariable.DocConn, dbTrans, clsVariable.DocCurrentStaffData.iStaffID, False, False)

                    UpdateMaterialPriceByMaterialCostTableForGroupOfDocument(clsVariable, _
                                                                            dbTrans, _
                                                                            clsVariable.DocCurrentStaffData.iStaffID, False, False, currentDate, 1)
                End If

            Else
                Exit Function
            End If
        Catch ex As Exception
            resultText = ex.ToString
            Return False
        End Try

        resultText = ""
        Return True
    End Function

    ''' <summary>
    ''' Tells whether dtField has a row whose Field column equals fieldName, which is matched as a
    ''' quoted string in a DataTable.Select filter.
    ''' </summary>
    Friend Function HasFieldInDataTable(ByVal dtField As DataTable, ByVal fieldName As String) As Boolean
        Dim rowfound() As DataRow = dtField.Select("Field = '" & fieldName & "'")
        If rowfound.Length > 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Reads a CSV file into arrayData as one String array per line, skipping the first line as a
    ''' header. Each line goes through ConvertCommaToPipeString and is then split on "|", so commas
    ''' inside quotes stay in their field and the quotes are dropped. Example: a,"b,c",d becomes the
    ''' three fields a, b,c and d.
    ''' </summary>
    Friend Function ReadDataFromCSVFileToArrayList(ByVal filePath As String, ByRef arrayData As ArrayList, ByVal minimumLenColumnInArray As Integer, ByRef resultText As String) As Boolean
        resultText = ""
        Dim data() As String
        Dim fs As FileStream = Nothing
        Dim sr As StreamReader = Nothing
        Dim strData As String = ""
        Dim firstLine As Boolean
        Try
            ' The file is opened read-only and shared for reading. If opening fails, arrayData
            ' keeps whatever the caller passed, because it is replaced only after the streams
            ' exist.
            fs = New FileStream(filePath, FileMode.Open, FileAccess.Read, FileShare.Read)
            ' Encoding.Default is the system's ANSI code page, so the file must be in that
            ' encoding to read correctly.
            sr = New StreamReader(fs, System.Text.Encoding.Default)
            arrayData = New ArrayList
            firstLine = True
            ' Peek returns -1 at the end of the stream, which ends the loop. An empty file returns
            ' True with an empty list.
            While sr.Peek <> -1
                strData += sr.ReadLine
                If firstLine = True Then
                    firstLine = False
                    strData = ""
                Else
                    data = Split(ConvertCommaToPipeString(strData), "|")
                    arrayData.Add(data)
                    strData = ""
                End If
            End While
            Return True
        Catch ex As Exception
            resultText = ex.ToString
            Return False
        Finally
            ' The reader and the stream are closed in Finally on both success and failure.
            If sr IsNot Nothing Then sr.Close()
            If fs IsNot Nothing Then fs.Close()
        End Try
    End Function

    ''' <summary>
    ''' Walks the line one character at a time, turning commas outside quotes into "|" and tracking
    ''' whether a quoted section is open. Quote characters are not copied to the result, except one
    ''' for each doubled quote inside a quoted section. Example: "x""y",z becomes x"y|z.
    ''' </summary>
    Friend Function ConvertCommaToPipeString(ByVal strData As String) As String
        Dim result As String = ""
        Dim insideQuotes As Boolean = False
        For i As Integer = 0 To Len(strData) - 1
            Select Case strData.Chars(i)
                Case ","
                    If insideQuotes = False Then
                        result += "|"
                    Else
                        result += strData.Chars(i)
                    End If

                ' Inside quotes, a doubled quote adds one quote character.
                Case """"
                    If insideQuotes = True AndAlso i + 1 < Len(strData) AndAlso strData.Chars(i + 1) = """"c Then
                        result += """"
                        ' Advancing i skips the second quote of the pair, so it is not read again
                        ' as a closing quote.
                        i += 1
                    ElseIf insideQuotes = True Then
                        ' A lone quote inside a quoted section closes it, and one outside opens a
                        ' section. So "" outside a section opens and closes at once and adds
                        ' nothing.
                        insideQuotes = False
                    Else
                        insideQuotes = True
                    End If

                Case Else
                    result += strData.Chars(i)

            End Select
        Next

        Return result
    End Function

    ''' <summary>
    ''' Passes docNumber and the template's TemplateCode to SetTemplateCodeToDocumentNumber and
    ''' returns its result. When the template is not found, docNumber comes back unchanged. A null
    ''' TemplateCode is replaced with an empty string in the fetched row before the call.
    ''' </summary>
    Friend Function SetTemplateCodeFromDocumentTemplateToDocumentNumber(ByVal clsVariable As ClassGlobalVariable, _
                                                                        ByVal docNumber As String, _
                                                                        ByVal templateID As Integer, _
                                                                        ByVal templateShopID As Integer) As String
        Dim dt As DataTable = TemplateSQL.GetTemplateData(clsVariable.DocDBUtil, clsVariable.DocConn, templateID, templateShopID, clsVariable.DocLangID)
        If dt.Rows.Count = 0 Then
            Return docNumber
        End If

        If IsDBNull(dt.Rows(0)("TemplateCode")) = True Then
            dt.Rows(0)("TemplateCode") = ""
        End If
        Return SetTemplateCodeToDocumentNumber(docNumber, dt.Rows(0)("TemplateCode"))
    End Function

End Module
