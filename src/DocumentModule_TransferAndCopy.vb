' Creates transfer documents from a request, clones a whole document into a new one, copies detail
' lines between documents (optionally merged with a template), and turns a not-enough-stock table
' into a display list. Each write runs inside a Serializable MySqlTransaction on
' clsVariable.DocConn and is committed or rolled back. Each public entry point ends by reloading
' the affected document into docData through LoadDocumentAndItDetail.
' CloneDocumentFromOtherDocument chains CreateNewDocument, SaveDocumentDataIntoDB and
' CopyDocDetailFromOtherDocument, and every step commits on its own. Failures return False with
' the message in the ByRef resultText.
Imports System.Text
Imports pRoMiSeUtil.pRoMiSeUtil
Imports MySql.Data.MySqlClient
Imports POSDBSQLFront.POSDocumentIDSQL
Imports POSDBSQLFront.POSUtilSQL

Partial Module DocumentModule

    ''' <summary>
    ''' Returns True once docData holds the transfer document. That document is either an existing
    ''' one already linked to the request or one newly built from it. With no reference, or when
    ''' createFromTemplate is set, it delegates to CreateNewDocument. Otherwise it first tries to
    ''' reuse a transfer that already refers to refDocID. Only when none exists does it fall through
    ''' to build a new document from the reference's rows.
    ''' </summary>
    Friend Function CreateNewTransferDocument(ByVal clsVariable As ClassGlobalVariable, ByVal documentTypeID As Integer, _
                                              ByVal invID As Integer, _
                                              ByVal refDocID As Integer, ByVal refDocShopID As Integer, _
                                              ByVal docBatchID As Integer, ByVal docBatchShopID As Integer, _
                                              ByVal refDocStatus As Integer, ByVal refDocProductLevelID As Integer, _
                                              ByVal createFromTemplate As Boolean, ByVal createFromDocType As Integer, _
                                              ByVal copyOnlyMaterialDataFromRef As Boolean, _
                                              ByRef docData As Document_Data, ByRef resultText As String) As Boolean
        Dim tx As MySqlTransaction
        Dim newDocID As Integer
        Dim docFormType As Document_Data.DocumentFormType
        Dim docTypePropertyData As DocumentTypeProperty_Data

        Dim vatDocTypeNeedToCreateNextID As Integer
        Dim dueDateStr, dueDateStrForAddDoc, remark As String
        Dim vNowTemp As String
        Dim prodLevelID As Integer
        Dim vDocFormType As Document_Data.DocumentFormType
        Dim refToDocDT As DataTable
        Dim productMatUnitDT, productMatDefaultPriceInSmallUnitDT As DataTable
        Dim vLastMatChange As String

        ' เอกสารใบโอน จะทำการ Refer เอกสาร โอนย้าย ไม่ได้แล้ว บังคับใช้ New From Request เพื่อเอา Option ที่กำหนด
        If refDocProductLevelID = 0 Then refDocProductLevelID = -1

        ' Reaching the code after this If/Else requires a real reference, no template, and no
        ' earlier transfer found for it. Every other route returns inside the block.
        If refDocID <> -1 And createFromTemplate = False Then
            ' ถ้าเป็นการสร้างเอกสาร จากใบร้องขอไปยังใบโอน
            Dim oDocStt As String
            ' Document status values accepted when searching for an existing transfer of this
            ' request. A value of 2 is added only when the request is already being delivered.
            oDocStt = "0, 1"

            refToDocDT = InventorySQL.GetDocument(clsVariable.DocDBUtil, clsVariable.DocConn, refDocID, refDocShopID, clsVariable.DocLangID)
            If refToDocDT.Rows.Count > 0 Then
                ' A cancelled request stops the whole operation. The message comes from the
                ' language table, entry 8, with the Thai text as the fallback.
                Select Case refToDocDT.Rows(0)("DocumentStatus")
                    Case Document_Data.DocumentStatusType.Order_Delivering
                        oDocStt = oDocStt & ", 2"
                    Case Document_Data.DocumentStatusType.Order_Cancelled
                        resultText = POSInventoryLangModule.POSInventoryLangModule.GetLanguageText(clsVariable.dtLangData, clsVariable.DocLangID, 8, "เอกสารขอถูกยกเลิกไปแล้ว ไม่สามารถอนุญาตให้ทำการโอนสินค้าได้")
                        Return False
                End Select
            End If

            ' Looks for documents of documentTypeID that were created from this request and whose
            ' status is in oDocStt. Only the first returned row is used.
            refToDocDT = InventorySQL.GetDocumentFromReference(clsVariable.DocDBUtil, clsVariable.DocConn, refDocID, refDocShopID, documentTypeID, oDocStt)

            If refToDocDT.Rows.Count > 0 Then
                ' The fourth argument of LoadDocumentAndItDetail is the slot that
                ' CopyDocDetailFromOtherDocument fills with thisDocumentInTemp. Here it is True
                ' only while the found transfer is still a new document.
                If refToDocDT.Rows(0)("DocumentStatus") = Document_Data.DocumentStatusType.Order_NewDocument Then
                    Return LoadDocumentAndItDetail(clsVariable, refToDocDT.Rows(0)("DocumentID"), refToDocDT.Rows(0)("ShopID"), True, -1, -1, True, docData, resultText)
                Else
                    Return LoadDocumentAndItDetail(clsVariable, refToDocDT.Rows(0)("DocumentID"), refToDocDT.Rows(0)("ShopID"), False, -1, -1, True, docData, resultText)
                End If
            End If
        Else
            ' No usable reference, or a template was requested: creates a plain document of the
            ' target type. The reference is still passed along, and no rows are taken from it
            ' here.
            Return CreateNewDocument(clsVariable, documentTypeID, invID, 0, refDocID, refDocShopID, False, 0, 0, docBatchID, docBatchShopID, Nothing, docData, resultText)
        End If

        ' The same property object is handed to both GetDocumentFrom calls below and then to
        ' SetMaterialUnitAndDefaultPriceDataTable.
        docTypePropertyData = New DocumentTypeProperty_Data

        ' Create Request From Reference
        ' if found the Request
        refToDocDT = InventorySQL.GetDocument(clsVariable.DocDBUtil, clsVariable.DocConn, refDocID, refDocShopID, clsVariable.DocLangID)
        ' docFormType describes the source document and later tells the detail builder how to read
        ' its rows. A missing reference is treated as a request form.
        If refToDocDT.Rows.Count = 0 Then
            docFormType = Document_Data.DocumentFormType.Form_Request
        Else
            docFormType = Document_Data.GetDocumentFrom(clsVariable.DocDBUtil, clsVariable.DocConn, refToDocDT.Rows(0)("DocumentTypeID"), docTypePropertyData)
        End If
        ' vDocFormType is the form of the document being created. It picks which of the two
        ' creation paths below runs.
        vDocFormType = Document_Data.GetDocumentFrom(clsVariable.DocDBUtil, clsVariable.DocConn, documentTypeID, docTypePropertyData)

        ' The reference's remark is copied to the new header. A missing row or a NULL value
        ' becomes an empty string.
        If refToDocDT.Rows.Count = 0 OrElse IsDBNull(refToDocDT.Rows(0)("Remark")) Then
            remark = ""
        Else
            remark = refToDocDT.Rows(0)("Remark")
        End If

        ' Forms with or without unit price build their detail rows in memory and insert them
        ' through the template module. Every other form copies rows with a single SQL routine
        ' inside the transaction.
        Select Case vDocFormType
            Case Document_Data.DocumentFormType.Form_NoUnitPrice, Document_Data.DocumentFormType.Form_UnitPrice
                ' For Finished Issue
                refToDocDT = InventorySQL.GetDocument(clsVariable.DocDBUtil, clsVariable.DocConn, refDocID, refDocShopID, clsVariable.DocLangID)

                Dim tempDate As DateTime = DateTime.Now

                ' dueDateStr keeps the reference's DueDate as a MySQL literal, or the text NULL
                ' when there is none. It is inserted into the SQL as is.
                dueDateStr = "NULL"

                ' Port from Fast Service
                If refToDocDT.Rows.Count = 0 Then
                    dueDateStrForAddDoc = "NULL"
                    ' Without a reference row, the product level used for prices falls back to
                    ' invID.
                    prodLevelID = invID
                Else
                    If IsDBNull(refToDocDT.Rows(0)("DueDate")) = False Then
                        tempDate = refToDocDT.Rows(0)("DueDate")
                        dueDateStrForAddDoc = FormatDateForMySQL(refToDocDT.Rows(0)("DueDate"))
                        dueDateStr = FormatDateForMySQL(refToDocDT.Rows(0)("DueDate"))
                    Else
                        dueDateStrForAddDoc = "NULL"
                    End If

                    prodLevelID = refToDocDT.Rows(0)("ProductLevelID")
                End If

                ' Whatever the reference's DueDate was, dueDateStrForAddDoc and tempDate end up as
                ' today's date with the time removed. That date is used both for the header and
                ' for the default-price lookup.
                Dim MyDateAndTime As Date = Now
                tempDate = MyDateAndTime.Date

                dueDateStrForAddDoc = FormatDateForMySQL(tempDate)

                ' Status 2 takes every detail row of the reference. Any other status takes only
                ' the amounts not yet covered by documents referring to it, for the current staff
                ' member.
                If refDocStatus = 2 Then
                    refToDocDT = InventorySQL.GetDocumentDetail(clsVariable.DocDBUtil, clsVariable.DocConn, refDocID, refDocShopID, False)
                Else
                    ' ใบโอน ใบขาย POS หรือ Assembly 
                    refToDocDT = InventorySQL.GetDocumentDetailAmountLeftFromReferedDocument(clsVariable.DocDBUtil, clsVariable.DocConn, refDocID, refDocShopID, clsVariable.DocCurrentStaffData.iStaffID)
                End If

                ' Adds the extra columns that the later unit, price and insert steps read from
                ' these rows.
                SetAdditionalColumnInDocDetailDataTable(clsVariable, False, refToDocDT)
                'For Add Doc Detail
                vLastMatChange = ""
                productMatDefaultPriceInSmallUnitDT = New DataTable
                productMatUnitDT = New DataTable
                ' Fills productMatUnitDT and productMatDefaultPriceInSmallUnitDT for the materials
                ' in refToDocDT. An empty table stands in for the template rows. On failure
                ' resultText is already set, and nothing has been written yet.
                If SetMaterialUnitAndDefaultPriceDataTable(clsVariable, New DataTable, refToDocDT, vDocFormType, documentTypeID, docTypePropertyData, tempDate, invID, prodLevelID, vLastMatChange, productMatUnitDT, productMatDefaultPriceInSmallUnitDT, resultText) = False Then
                    Return False
                End If

                ' The timestamp is taken from the database server, not the local clock, so all
                ' clients stamp documents consistently.
                vNowTemp = FormatDateTimeForMySQL(GetServerCurrentDateTime(clsVariable.DocDBUtil, clsVariable.DocConn))

                ' The transaction opens only after all reads are done. That keeps the Serializable
                ' lock span limited to ID allocation and the inserts.
                tx = clsVariable.DocConn.BeginTransaction(IsolationLevel.Serializable)
                Try
                    vatDocTypeNeedToCreateNextID = invID
                    ' The new document ID is allocated inside the transaction, so a rollback also
                    ' discards the allocation. vatDocTypeNeedToCreateNextID starts as invID and is
                    ' later used as the new document's shop key.
                    newDocID = GetNewDocumentID(clsVariable.DocDBUtil, clsVariable.DocConn, tx, clsVariable.HeadOrBranch, vatDocTypeNeedToCreateNextID)

                    ' Writes the header. It links to refDocID/refDocShopID and to the batch, and
                    ' uses refDocProductLevelID, already normalised from 0 to -1.
                    InventorySQL.CreateNewDocument(clsVariable.DocDBUtil, clsVariable.DocConn, tx, clsVariable.dtDocumentField, newDocID, vatDocTypeNeedToCreateNextID, invID, refDocProductLevelID, 0, documentTypeID, _
                    0, dueDateStrForAddDoc, refDocID, refDocShopID, docBatchID, docBatchShopID, 0, 0, dueDateStr, remark, vNowTemp, clsVariable.DocCurrentStaffData.iStaffID)

                    ' Port from Fast Service
                    TemplateModule.AddDocDetailBaseOnTemplateData(clsVariable, tx, newDocID, clsVariable.DefaultDocShopID, vDocFormType, documentTypeID, False, refToDocDT, productMatUnitDT,
                                                   productMatDefaultPriceInSmallUnitDT, New DataTable, copyOnlyMaterialDataFromRef, True, docFormType)
                    ' Port from Fast Service
                    InventorySQL.UpdateCreateTransferDocumentFromDocumentType(clsVariable.DocDBUtil, clsVariable.DocConn, tx, newDocID, vatDocTypeNeedToCreateNextID, createFromDocType)


                    ' Header, detail rows and the createFromDocType update become visible
                    ' together. If any of them throws, the catch rolls all of them back.
                    tx.Commit()
                Catch ex As Exception
                    resultText = ex.ToString
                    ' Besides rolling back, this branch writes the full exception text into the
                    ' document database log.
                    tx.Rollback()
                    InventorySQL.InsertDocumentDBLog(clsVariable.DocDBUtil, clsVariable.DocConn, "Error For Create New Transfer : " & ex.ToString)
                    Return False
                End Try
            ' For other forms the rows are copied server-side from the reference. The
            ' create-from-doc-type update then runs in the same transaction.
            Case Else
                vNowTemp = FormatDateTimeForMySQL(GetServerCurrentDateTime(clsVariable.DocDBUtil, clsVariable.DocConn))

                tx = clsVariable.DocConn.BeginTransaction(IsolationLevel.Serializable)
                Try
                    vatDocTypeNeedToCreateNextID = invID
                    newDocID = GetNewDocumentID(clsVariable.DocDBUtil, clsVariable.DocConn, tx, clsVariable.HeadOrBranch, vatDocTypeNeedToCreateNextID)

                    ' Status 2 copies the reference document's rows in full. Any other status
                    ' builds the details from what is left on the referred document.
                    If refDocStatus = 2 Then
                        InventorySQL.CreateNewDocumentBaseOnWholeDocument(clsVariable.DocDBUtil, clsVariable.DocConn, tx, clsVariable.dtDocumentField, clsVariable.dtDocDetailField, newDocID, vatDocTypeNeedToCreateNextID, invID, refDocProductLevelID, 0, vDocFormType, _
                                                            documentTypeID, 0, remark, vNowTemp, clsVariable.DocCurrentStaffData.iStaffID, refDocID, refDocShopID, docBatchID, docBatchShopID, True, False, copyOnlyMaterialDataFromRef, True)
                    Else
                        InventorySQL.CreateNewDocumentFromReferedDocument(clsVariable.DocDBUtil, clsVariable.DocConn, tx, clsVariable.dtDocumentField, clsVariable.dtDocDetailField, newDocID, vatDocTypeNeedToCreateNextID, invID, refDocProductLevelID, 0, documentTypeID, 0, remark, vNowTemp, clsVariable.DocCurrentStaffData.iStaffID, refDocID, refDocShopID, docFormType, docBatchID, docBatchShopID, clsVariable.DefaultShopVAT)
                    End If

                    ' Port from Fast Service
                    ' 2012-09-05: Add doc number to Create Doc
                    InventorySQL.UpdateCreateTransferDocumentFromDocumentType(clsVariable.DocDBUtil, clsVariable.DocConn, tx, newDocID, vatDocTypeNeedToCreateNextID, createFromDocType)

                    tx.Commit()
                Catch ex As Exception
                    resultText = ex.ToString
                    tx.Rollback()
                    Return False
                End Try
        End Select

        ' The new document is reloaded with the allocated ID and the same shop value used when
        ' creating it.
        Return LoadDocumentAndItDetail(clsVariable, newDocID, vatDocTypeNeedToCreateNextID, True, -1, -1, True, docData, resultText)
    End Function

    ''' <summary>
    ''' Replaces all detail rows of docData's document with rows taken from another document. When
    ''' template IDs are given, it merges them with that template's rows first. Then docData is
    ''' reloaded. Both template IDs must be non-zero to take the merge path.
    ''' </summary>
    Friend Function CopyDocDetailFromOtherDocument(ByVal clsVariable As ClassGlobalVariable, ByVal cloneFromDocumentID As Integer, ByVal cloneFromDocumentShopID As Integer, ByVal cloneFromTemplateID As Integer, ByVal cloneFromTemplateShopID As Integer, ByVal copyOnlyMaterialData As Boolean, ByRef docData As Document_Data, ByRef resultText As String) As Boolean
        Dim tx As MySqlTransaction
        Dim k As Integer
        Dim referDocDetailDT As DataTable = Nothing
        Dim templateDocDetailDT As DataTable
        Dim newDocDetailID As Integer
        Dim templateDetailRow As DataRow()
        Dim allTemplateDocDetailDT As DataTable
        Dim proc As Integer
        Dim allTemplateDocDetailStr As StringBuilder
        Dim vInsertString As String
        Dim x As Integer
        Dim lastMatChange As String
        Dim productMatDefaultPriceInSmallUnitDT As DataTable
        Dim productMatUnitDT As DataTable

        ' Template merge path: rows are combined in memory and inserted in one batch. The other
        ' path copies rows entirely in SQL.
        If (cloneFromTemplateID <> 0 And cloneFromTemplateShopID <> 0) Then

            ' If Create New from Template
            referDocDetailDT = InventorySQL.GetDocumentDetail(clsVariable.DocDBUtil, clsVariable.DocConn, cloneFromDocumentID, cloneFromDocumentShopID, False)
            ' AlreadyProcess marks reference rows that have been matched to a template row. This
            ' stops one reference row from being matched twice.
            referDocDetailDT.Columns.Add("AlreadyProcess", Type.GetType("System.Int32"))
            For k = 0 To referDocDetailDT.Rows.Count - 1 Step 1
                referDocDetailDT.Rows(k)("AlreadyProcess") = 0
            Next

            ' Template rows set the line order of the result. Matched reference rows take over the
            ' position of the template row they match.
            templateDocDetailDT = TemplateSQL.GetTemplateDocDetail(clsVariable.DocDBUtil, clsVariable.DocConn, cloneFromTemplateID, cloneFromTemplateShopID)

            '---------------------
            'Step 1: Change Template Value to Doc Value in Doc Detail 
            'when that template row have same product and same unit
            '---------------------

            SetAdditionalColumnInDocDetailDataTable(clsVariable, False, referDocDetailDT)
            ' The True flag marks this table as template rows, unlike the reference table above.
            SetAdditionalColumnInDocDetailDataTable(clsVariable, True, templateDocDetailDT)

            'For Add Doc Detail
            lastMatChange = ""
            productMatUnitDT = New DataTable
            productMatDefaultPriceInSmallUnitDT = New DataTable
            ' Unit and default-price tables are built for both the template and reference
            ' materials. The document's own form, type, date and inventories are used for this.
            If SetMaterialUnitAndDefaultPriceDataTable(clsVariable, templateDocDetailDT, referDocDetailDT, docData.DocumentForm, docData.DocumentType, docData.DocumentTypeProperty, docData.DocumentDate, _
                                                       docData.DocumentInventoryID, docData.DocumentToInventoryID, lastMatChange, productMatUnitDT, productMatDefaultPriceInSmallUnitDT, resultText) = False Then
                Return False
            End If

            ' Fills the template rows' amounts and prices from the tables just built. When
            ' copyOnlyMaterialData is set, this happens under that flag.
            TemplateModule.PrepareDetailInTempalteDetailForAddDocDetail(clsVariable, docData.DocumentForm, docData.DocumentType, False, templateDocDetailDT, productMatUnitDT,
                                                                        productMatDefaultPriceInSmallUnitDT, New DataTable, copyOnlyMaterialData, False)

            ' Line numbers start at 1 and advance once per template row, matched or not. This
            ' keeps each line in its template position.
            newDocDetailID = 1
            For k = 0 To templateDocDetailDT.Rows.Count - 1 Step 1

                ' The For bound was fixed before rows started being removed. This exits once k
                ' passes the shrinking row count.
                If k >= templateDocDetailDT.Rows.Count Then Exit For
                ' Matches the first unprocessed reference row with the same ProductID and UnitID.
                ' Example: for template rows A, B, C with only B in the reference, A gets 1, the
                ' reference B row gets 2, and C gets 3.
                templateDetailRow = referDocDetailDT.Select("ProductID = " & templateDocDetailDT.Rows(k)("ProductID") & " AND " & _
                                                            " UnitID = " & templateDocDetailDT.Rows(k)("UnitID") & " AND AlreadyProcess = 0")
                ' A matched template row is deleted and k is stepped back. The next iteration then
                ' sees the row that moved into its index.
                If templateDetailRow.Length > 0 Then
                    ' ถ้าเจอสินค้าที่ตรง Refer to ให้ Update Amount ใน Template Detail
                    templateDetailRow(0)("DocDetailID") = newDocDetailID
                    templateDetailRow(0)("AlreadyProcess") = 1

                    ' ลบออกจาก templateDocDetailDT
                    templateDocDetailDT.Rows.RemoveAt(k)
                    ' Back k 
                    k = k - 1
                Else
                    ' Unmatched template rows carry their line number in TemplateDetailID, which
                    ' the insert loop reads for them.
                    templateDocDetailDT.Rows(k)("TemplateDetailID") = newDocDetailID
                    ' เก็บสถานะ เพิ่ม Row 

                End If
                ' This increment also runs after a match. A removed template row's number
                ' therefore stays with the reference row that replaced it.
                newDocDetailID += 1
            Next
            '---------------------------------------------
            'End Process Step 1
            '---------------------------------------------

            '---------------------------------------------
            '2012-01-21 : Not Compare Template with Reference Document
            'Loop for Add or Change Position for detail that server didn't sent data
            '---------------------------------------------
            For k = 0 To referDocDetailDT.Rows.Count - 1 Step 1
                ' Reference rows left unmatched are numbered after all template positions. In the
                ' A, B, C example, a further reference row D would get 4.
                If referDocDetailDT.Rows(k)("AlreadyProcess") = 0 Then
                    referDocDetailDT.Rows(k)("DocDetailID") = newDocDetailID
                    newDocDetailID += 1
                End If

                ' Material-only copies keep the product and unit but zero both the entered amount
                ' and the small-unit amount.
                If copyOnlyMaterialData Then
                    referDocDetailDT.Rows(k)("ProductAmount") = 0
                    referDocDetailDT.Rows(k)("UnitSmallAmount") = 0
                End If
            Next

            ' Deleting the old lines and inserting the new ones share one transaction. A failure
            ' therefore leaves the previous details in place.
            tx = clsVariable.DocConn.BeginTransaction(IsolationLevel.Serializable)
            Try
                ' Every existing detail row of the target is deleted before the merged rows are
                ' inserted.
                InventorySQL.DeleteAllDocumentDetail(clsVariable.DocDBUtil, clsVariable.DocConn, tx, docData.DocumentID, docData.DocumentShopID, docData.thisDocumentInTemp)

                allTemplateDocDetailStr = New StringBuilder
                ' Pass 0 writes the remaining template rows, numbered by TemplateDetailID. Pass 1
                ' writes all reference rows, numbered by DocDetailID.
                For proc = 0 To 1 Step 1
                    If (proc = 0) Then
                        allTemplateDocDetailDT = templateDocDetailDT
                    Else
                        allTemplateDocDetailDT = referDocDetailDT
                    End If
                    For x = 0 To allTemplateDocDetailDT.Rows.Count - 1 Step 1
                        If (proc = 0) Then
                            newDocDetailID = allTemplateDocDetailDT.Rows(x)("TemplateDetailID")
                        Else
                            newDocDetailID = allTemplateDocDetailDT.Rows(x)("DocDetailID")
                        End If

                        ' Builds one value tuple for a multi-row insert. The zero arguments are
                        ' written as fixed values and are not taken from the source rows.
                        vInsertString = InventorySQL.StringForAddNewDocumentDetail(clsVariable.dtDocDetailField, docData.DocumentID, _
                                                                                      docData.DocumentShopID, newDocDetailID, _
                                                                                  allTemplateDocDetailDT.Rows(x)("ProductID"), allTemplateDocDetailDT.Rows(x)("ProductAmount"), _
                                                                                  allTemplateDocDetailDT.Rows(x)("ProductDiscount"), allTemplateDocDetailDT.Rows(x)("ProductDiscountAmount"), _
                                                                                  allTemplateDocDetailDT.Rows(x)("ProductPricePerUnit"), allTemplateDocDetailDT.Rows(x)("MarkUp"), _
                                                                                  allTemplateDocDetailDT.Rows(x)("PricePerUnitBeforeMark"), _
                                                                                  allTemplateDocDetailDT.Rows(x)("ProductTax"), allTemplateDocDetailDT.Rows(x)("ProductTaxType"), _
                                                                                    allTemplateDocDetailDT.Rows(x)("UnitSmallID"), _
                                                                                  allTemplateDocDetailDT.Rows(x)("UnitID"), allTemplateDocDetailDT.Rows(x)("UnitName"), allTemplateDocDetailDT.Rows(x)("UnitSmallAmount"), allTemplateDocDetailDT.Rows(x)("ProductNetPrice"),
                                                                                  0, 0, 0, 0, 0, allTemplateDocDetailDT.Rows(x)("SupplierMaterialCode"), allTemplateDocDetailDT.Rows(x)("DeliveryCost"), allTemplateDocDetailDT.Rows(x)("DeliveryCost2"),
                                                                                    allTemplateDocDetailDT.Rows(x)("ExtraValue1"),
                                                                                    allTemplateDocDetailDT.Rows(x)("ExtraValue2"), allTemplateDocDetailDT.Rows(x)("ExtraValue3"), allTemplateDocDetailDT.Rows(x)("ExtraValue4"), allTemplateDocDetailDT.Rows(x)("ExtraValue5"), allTemplateDocDetailDT.Rows(x)("ExtraText1"),
                                                                                    allTemplateDocDetailDT.Rows(x)("ExtraText2"), allTemplateDocDetailDT.Rows(x)("ExtraText3"), allTemplateDocDetailDT.Rows(x)("ExtraText4"), allTemplateDocDetailDT.Rows(x)("ExtraText5"), 0, 0)

                        ' Each tuple is followed by a comma and a space, so the joined text ends
                        ' with one extra separator.
                        allTemplateDocDetailStr.Append(vInsertString & ", ")
                    Next
                Next

                vInsertString = allTemplateDocDetailStr.ToString

                ' Removes the final ", " so the text is a valid list of value tuples.
                vInsertString = Mid(vInsertString, 1, Len(vInsertString) - 2)

                ' All rows go to the database in a single insert statement. The target table
                ' depends on thisDocumentInTemp.
                InventorySQL.InsertGroupOfDocumentDetail(clsVariable.DocDBUtil, clsVariable.DocConn, tx, clsVariable.dtDocDetailField, vInsertString, docData.thisDocumentInTemp)

                tx.Commit()
            Catch ex As Exception
                resultText = ex.ToString
                tx.Rollback()
                Return False
            End Try

        Else
            ' Without a template, the routine copies the rows straight across from the source
            ' document. copyOnlyMaterialData is passed through to it.
            tx = clsVariable.DocConn.BeginTransaction(IsolationLevel.Serializable)
            Try
                '---------------------
                'Move Data From Doc Detail
                '---------------------
                InventorySQL.CopyDocumentDetailToOtherDocument(clsVariable.DocDBUtil, clsVariable.DocConn, tx, clsVariable.dtDocDetailField, cloneFromDocumentID, cloneFromDocumentShopID, docData.DocumentID, docData.DocumentShopID, docData.thisDocumentInTemp, True, copyOnlyMaterialData, True, True)
                '---------------------
                'End Move Data From Doc Detail
                '---------------------
                tx.Commit()
            Catch ex As Exception
                resultText = ex.ToString
                tx.Rollback()
                Return False
            End Try
        End If

        ' The thisDocumentInTemp flag is passed back, so the reload reads from the same place that
        ' was just written.
        Return LoadDocumentAndItDetail(clsVariable, docData.DocumentID, docData.DocumentShopID, docData.thisDocumentInTemp, -1, -1, True, docData, resultText)

    End Function

    Friend Function CloneDocumentFromOtherDocument(ByVal clsVariable As ClassGlobalVariable, ByVal cloneFromDocumentID As Integer, ByVal cloneFromDocumentShopID As Integer, ByVal toDocType As Integer, ByVal toDocDate As Date, ByVal copyOnlyMaterialData As Boolean, ByRef docData As Document_Data, ByRef resultText As String) As Boolean
        Dim referDocDT As DataTable

        Dim tx As MySqlTransaction

        Dim docDueDate As Date

        Dim FromTemplateID, FromTemplateShopID As Integer

        ' Only the source header row is read here. The details are copied later by
        ' CopyDocDetailFromOtherDocument.
        referDocDT = InventorySQL.GetDocument(clsVariable.DocDBUtil, clsVariable.DocConn, cloneFromDocumentID, cloneFromDocumentShopID, clsVariable.DocLangID)
        If (referDocDT.Rows.Count = 0) Then
            resultText = "Document Not Found."
            Return False
        End If

        ' The new document takes the source's ProductLevelID and ToInvID. No reference, batch or
        ' extra IDs are set.
        If CreateNewDocument(clsVariable, toDocType, referDocDT.Rows(0)("ProductLevelID"), referDocDT.Rows(0)("ToInvID"), _
                             -1, -1, False, 0, 0, 0, 0, toDocDate, docData, resultText) = False Then
            Return False
        End If

        ' The source's template link is read only when the document table has the FromTemplateID
        ' column. Without that column, 0/0 sends the detail copy down the plain-copy path.
        If (clsVariable.HasFieldInDocument("FromTemplateID")) Then
            FromTemplateID = referDocDT.Rows(0)("FromTemplateID")
            FromTemplateShopID = referDocDT.Rows(0)("FromTemplateShopID")
        Else
            FromTemplateID = 0
            FromTemplateShopID = 0
        End If

        ' A NULL DueDate becomes Nothing, which is the default Date value, before it is passed to
        ' SaveDocumentDataIntoDB.
        If (IsDBNull(referDocDT.Rows(0)("DueDate"))) Then
            docDueDate = Nothing
        Else
            docDueDate = CDate(referDocDT.Rows(0)("DueDate"))   'ใบขาย
        End If

        ' NULL Remark and InvoiceRef are replaced with empty strings in the in-memory row only.
        ' This lets them pass as string arguments to the save call.
        If IsDBNull(referDocDT.Rows(0)("Remark")) Then
            referDocDT.Rows(0)("Remark") = ""
        End If
        If IsDBNull(referDocDT.Rows(0)("InvoiceRef")) Then
            referDocDT.Rows(0)("InvoiceRef") = ""
        End If


        ' Saves the header fields taken from the source, including payment terms, credit days and
        ' vendor, into the document that CreateNewDocument just made.
        If SaveDocumentDataIntoDB(clsVariable, docData, referDocDT.Rows(0)("ProductLevelID"), referDocDT.Rows(0)("ToInvID"), toDocDate, referDocDT.Rows(0)("TermOfPayment"), referDocDT.Rows(0)("CreditDay"), _
                                  docDueDate, referDocDT.Rows(0)("VendorID"), referDocDT.Rows(0)("VendorGroupID"), referDocDT.Rows(0)("VendorShopID"), _
                                  referDocDT.Rows(0)("Remark"), referDocDT.Rows(0)("InvoiceRef"), True, resultText) = False Then
            Return False
        End If

        ' The template link is stored on the new document only when both template IDs are
        ' non-zero. That is the same condition the detail copy uses.
        If (FromTemplateID <> 0 And FromTemplateShopID <> 0) Then

            tx = clsVariable.DocConn.BeginTransaction(IsolationLevel.Serializable)
            Try
                InventorySQL.UpdateFromTemplateIDInDocument(clsVariable.DocDBUtil, clsVariable.DocConn, tx, clsVariable.dtDocumentField, docData.DocumentID, docData.DocumentShopID, FromTemplateID, FromTemplateShopID)
                tx.Commit()
            Catch ex As Exception
                tx.Rollback()
                resultText = ex.ToString
                Return False
            End Try

        End If

        ' Passing the template IDs makes the detail copy merge the source rows into the template
        ' layout, when a template exists.
        If CopyDocDetailFromOtherDocument(clsVariable, cloneFromDocumentID, cloneFromDocumentShopID, FromTemplateID, FromTemplateShopID, copyOnlyMaterialData, docData, resultText) = False Then
            Return False
        End If

        ' On success the caller receives an empty resultText.
        resultText = ""
        Return True
    End Function

    ''' <summary>
    ''' Turns rows of a not-enough-stock result into MaterialTransferAndCurrentAmount_Data items.
    ''' Each item holds the numeric transfer and current amounts plus their large-unit text form.
    ''' </summary>
    Friend Function InsertNotEnoughStockMaterialIntoList(ByVal dtNotEnoughStock As DataTable) As List(Of MaterialTransferAndCurrentAmount_Data)
        Dim newMaterialTransferAndCurrentAmount As MaterialTransferAndCurrentAmount_Data
        Dim materialTransferAndCurrentAmount As New List(Of MaterialTransferAndCurrentAmount_Data)

        Dim i, MatID As Integer
        Dim matTransferAmount, matCurrentAmount As Decimal
        Dim sMatTrf As String
        Dim sMatCrt As String


        For i = 0 To dtNotEnoughStock.Rows.Count - 1 Step 1

            ' Only rows whose MaterialID equals the previous row's are skipped. Duplicates are
            ' collapsed only when they are adjacent. MatID starts at 0, so a first row with
            ' MaterialID 0 is also skipped.
            If MatID = dtNotEnoughStock.Rows(i)("MaterialID") Then Continue For

            MatID = dtNotEnoughStock.Rows(i)("MaterialID")

            ' A NULL TransferAmount counts as 0 for both the number and its text.
            If IsDBNull(dtNotEnoughStock.Rows(i)("TransferAmount")) = False Then
                matTransferAmount = dtNotEnoughStock.Rows(i)("TransferAmount")
            Else
                matTransferAmount = 0D
            End If
            ' Formats the amount in the material's large unit, using the rows in the same table
            ' and the small-unit name as the base.
            sMatTrf = DocumentUtil.MaterialAmountInLargeUnit(dtNotEnoughStock, MatID, matTransferAmount, dtNotEnoughStock.Rows(i)("UnitSmallName"))

            If IsDBNull(dtNotEnoughStock.Rows(i)("CurrentAmount")) = False Then
                matCurrentAmount = dtNotEnoughStock.Rows(i)("CurrentAmount")
            Else
                matCurrentAmount = 0D
            End If
            sMatCrt = DocumentUtil.MaterialAmountInLargeUnit(dtNotEnoughStock, MatID, matCurrentAmount, dtNotEnoughStock.Rows(i)("UnitSmallName"))

            ' Each kept row adds one item. The first row of a run of equal MaterialIDs supplies
            ' the code, name and small unit ID.
            newMaterialTransferAndCurrentAmount = MaterialTransferAndCurrentAmount_Data.NewMaterialTransferAndCurrentAmount(MatID, dtNotEnoughStock.Rows(i)("MaterialCode"), dtNotEnoughStock.Rows(i)("MaterialName"), _
                matTransferAmount, sMatTrf, matCurrentAmount, sMatCrt, dtNotEnoughStock.Rows(i)("UnitSmallID"))

            materialTransferAndCurrentAmount.Add(newMaterialTransferAndCurrentAmount)
        Next

        Return materialTransferAndCurrentAmount
    End Function

End Module
