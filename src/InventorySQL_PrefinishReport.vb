Option Strict Off
Option Explicit On

Imports POSInventoryLangModule.LanguageLib
Imports POSMySQL.POSControl
Imports pRoMiSe.VB.Common
Imports InventoryClass
Imports POSTypeClass
Imports POSMySQL
Imports CostingClass

Partial Class InventorySQL


#Region "Prefinish Material Report"
    ''' <summary>
    ''' Prefinish_ByMaterialReportData: lay du lieu bao cao tinh hinh nho may, thong tin mat hang
    ''' Created: 08/03/08
    ''' </summary>
    Public Shared Function Prefinish_ByMaterialReportData(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, _
                                                      ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, _
                                                      ByVal invID As Integer, _
                                                      ByVal materialGroupID As String, _
                                                      ByVal materialDeptID As String, _
                                                      ByVal groupOfMaterialCode As String, _
                                                      ByVal startDate As String, _
                                                      ByVal endDate As String, _
                                                      ByVal displayOrderAmountPrefinish As Boolean, _
                                                      ByVal isDisplayByDate As Boolean) _
                                                                As DataTable


        Dim codeArr() As String
        Dim i As Integer

        'Creating table in Database to save temporary data
        Dim TempTimeString As String = "_" & Format(Now, "ddMMyyHHmmss") & "_" & System.Guid.NewGuid().ToString("N").Substring(0, 12)
        ' strDocType is the IN list of document types read into the staging table. It always holds
        ' type 12, and becomes "12, 26" when order amounts are to be shown.
        Dim strDocType As String = CStr(12)

        ' Type 26 rows are needed only by the second branch below, which reports them as
        ' TotalOrderSmallAmount. The first branch keeps only type 12 rows anyway.
        If displayOrderAmountPrefinish Then
            strDocType = strDocType & ", " & CStr(26)
        End If

        ' materialCodeCondi collects extra AND clauses for the staging INSERT. It stays empty when
        ' no filter is given, so every material of the inventory is read.
        Dim materialCodeCondi As String = ""

        ' Both an empty string and "0" mean no group filter. The ID lists are pasted into IN (...)
        ' as they stand, so they must already be comma-separated numbers such as "3,5".
        If materialGroupID <> "" And materialGroupID <> "0" Then
            materialCodeCondi = materialCodeCondi & " AND md.MaterialGroupID IN (" & materialGroupID & ") "
        End If

        If materialDeptID <> "" And materialDeptID <> "0" Then
            materialCodeCondi = materialCodeCondi & " AND md.MaterialDeptID IN (" & materialDeptID & ") "
        End If

        ' Each code is trimmed, passed through ReplaceSuitableStringForSQL and quoted. For
        ' example, "A1, B2" builds "'A1', 'B2', ", and Mid then drops the trailing comma and
        ' space.
        If groupOfMaterialCode <> "" Then
            codeArr = Split(groupOfMaterialCode, ",")
            Dim subStr As String = ""
            For i = 0 To codeArr.Length - 1
                subStr = subStr & "'" & pRoMiSeUtil.pRoMiSeUtil.ReplaceSuitableStringForSQL(Trim(codeArr(i))) & "', "
            Next
            materialCodeCondi = materialCodeCondi & " AND m.MaterialCode IN (" & Mid(subStr, 1, Len(subStr) - 2) & ") "
        End If

        'Step 2: Tao table chua cac mat hang
        Dim strSQL As String = ""
        Dim dt As DataTable = Nothing
        ' Every step after this runs inside Try, so the Finally block drops all three work tables
        ' even when a query throws.
        Try
        ' The selected-material table is built first from the same filters. Both final queries
        ' inner-join it as pm for unit names and ratios, so a material missing from it is left out
        ' of the report.
        Call MaterialSQL.Prefinish_StandardPAR_CreateSelectMaterialTempTable(dbUtil, objCnn, materialGroupID, materialDeptID, groupOfMaterialCode, "PrefinishSelectMaterial" & TempTimeString)
        Dim SelectValue As String
        Dim GroupByValue As String
        Dim OrderByValue As String
        Dim Join1Condi As String
        Dim Join2Condi As String

        ' TempTimeString adds the time and 12 hex characters of a new GUID, so each call works on
        ' its own table names. This drop only clears a leftover table with the same name.
        strSQL = "Drop Table If Exists PrefinishByMaterial" & TempTimeString & ";"
        dbUtil.sqlExecute(strSQL, objCnn)

        ' The staging table holds one summed small-unit amount per inventory, document type and
        ' material. When the report is split by date, it holds one per date as well.
        strSQL = "Create Table If Not Exists PrefinishByMaterial" & TempTimeString & " (ShopID int NOT NULL, DocumentDate date NULL, DocumentTypeID int NOT NULL, MaterialID int NOT NULL, " & _
                " TotalSmallAmount decimal(18,4) NOT NULL DEFAULT '0'); "
        dbUtil.sqlExecute(strSQL, objCnn)

        strSQL = "ALTER TABLE PrefinishByMaterial" & TempTimeString & " ADD INDEX InvIndex (ShopID, DocumentDate, DocumentTypeID, MaterialID);"
        dbUtil.sqlExecute(strSQL, objCnn)

        ' Without per-date output, rows group by inventory, type and material, and store the
        ' latest document date in the period. With per-date output each date gets its own row, so
        ' two receipts of one material on two days give two rows.
        If Not isDisplayByDate Then
            SelectValue = ", Max(d.DocumentDate) as DocumentDate "
            GroupByValue = " "
        Else
            SelectValue = ", d.DocumentDate "
            GroupByValue = ", d.DocumentDate "
        End If

        ' Only documents with status 2 and a DocumentDate on or after startDate and before endDate
        ' are counted. Both dates are pasted in unquoted, so they must arrive as quoted literals
        ' or SQL expressions. The document's ProductLevelID is matched to invID and stored as
        ' ShopID.
        strSQL = "INSERT INTO PrefinishByMaterial" & TempTimeString & "(ShopID, DocumentDate, DocumentTypeID, MaterialID, TotalSmallAmount) " & _
                    "Select d.ProductLevelID" & SelectValue & ", d.DocumentTypeID, m.MaterialID, SUM(dd.UnitSmallAmount) as TotalSmallAmount " & _
                    "From Document d, DocDetail dd, Materials m, MaterialDept md " & _
                    "Where d.DocumentID = dd.DocumentID AND d.ShopID = dd.ShopID AND dd.ProductID = m.MaterialID AND m.MaterialDeptID = md.MaterialDeptID AND " & _
                    " d.ProductLevelID = " & invID & " AND d.DocumentDate >= " & startDate & " AND d.DocumentDate < " & endDate & " AND  " & _
                    "d.DocumentTypeID IN (" & strDocType & ") AND  d.DocumentStatus = " & CStr(2) & " " & materialCodeCondi & " " & _
                    "Group By d.ProductLevelID, d.DocumentTypeID, m.MaterialID " & GroupByValue
        dbUtil.sqlExecute(strSQL, objCnn)

        ' The plain branch reports only type 12 amounts. The other branch reports type 12 and type
        ' 26 side by side.
        If Not displayOrderAmountPrefinish Then
            ' When split by date, the date is added to the select, group and order lists.
            ' Otherwise each material gets one sum covering the whole period.
            If isDisplayByDate Then
                SelectValue = ", p.DocumentDate "
                GroupByValue = ", p.DocumentDate "
                OrderByValue = ", DocumentDate "
            Else
                SelectValue = ""
                GroupByValue = ""
                OrderByValue = ""
            End If

            ' The joins are inner, so a material with no type 12 rows in the period does not
            ' appear, even if it is in the selected-material table.
            strSQL = "Select m.MaterialID, m.MaterialCode, m.MaterialName, md.MaterialDeptID, md.MaterialDeptCode, md.MaterialDeptName, " & _
                        " mg.MaterialGroupID, mg.MaterialGroupCode, mg.MaterialGroupName, pm.UnitLargeName, pm.UnitSmallName, pm.UnitLargeRatio, pm.UnitSmallRatio, " & _
                        " Sum(p.TotalSmallAmount) as TotalSmallAmount " & SelectValue & "From PrefinishByMaterial" & TempTimeString & " p, Materials m, " & _
                        "MaterialDept md, MaterialGroup mg, PrefinishSelectMaterial" & TempTimeString & " pm Where p.MaterialID = m.MaterialID AND m.MaterialDeptID = md.MaterialDeptID AND md.MaterialGroupID = mg.MaterialGroupID AND " & _
                        " p.MaterialID = pm.MaterialID AND p.DocumentTypeID = " & CStr(12) & " " & _
                        "Group By m.MaterialID, m.MaterialCode, m.MaterialName, md.MaterialDeptID, md.MaterialDeptCode, md.MaterialDeptName, " & _
                        " mg.MaterialGroupID, mg.MaterialGroupCode, mg.MaterialGroupName, pm.UnitLargeName, pm.UnitSmallName, pm.UnitLargeRatio, pm.UnitSmallRatio " & GroupByValue & _
                        " Order By MaterialGroupCode, MaterialGroupName, MaterialDeptCode, MaterialDeptName, MaterialCode, MaterialName " & OrderByValue
        Else

            ' This branch first lists every material, or every material and date, that has a row
            ' of either type in the staging table. A material with only type 26 rows therefore
            ' still shows, with a null TotalSmallAmount.
            strSQL = "Drop Table If Exists PrefinishAllMaterial" & TempTimeString & ";"
            dbUtil.sqlExecute(strSQL, objCnn)

            ' The table layout follows the report's grain: material only, or material plus date.
            ' Select Distinct collapses the type 12 and type 26 rows into one entry.
            If Not isDisplayByDate Then
                strSQL = "Create Table If Not Exists PrefinishAllMaterial" & TempTimeString & " (MaterialID int NOT NULL); "
                dbUtil.sqlExecute(strSQL, objCnn)

                strSQL = "ALTER TABLE PrefinishAllMaterial" & TempTimeString & " ADD INDEX MaterialIndex(MaterialID);"
                dbUtil.sqlExecute(strSQL, objCnn)

                strSQL = "INSERT INTO PrefinishAllMaterial" & TempTimeString & "(MaterialID) " & _
                         "Select Distinct MaterialID From PrefinishByMaterial" & TempTimeString
                dbUtil.sqlExecute(strSQL, objCnn)
            Else
                strSQL = "Create Table If Not Exists PrefinishAllMaterial" & TempTimeString & " (MaterialID int NOT NULL, DocumentDate date); "
                dbUtil.sqlExecute(strSQL, objCnn)

                strSQL = "ALTER TABLE PrefinishAllMaterial" & TempTimeString & " ADD INDEX MaterialIndex(MaterialID,DocumentDate);"
                dbUtil.sqlExecute(strSQL, objCnn)

                strSQL = "INSERT INTO PrefinishAllMaterial" & TempTimeString & "(MaterialID, DocumentDate) " & _
                         "Select Distinct MaterialID, DocumentDate From PrefinishByMaterial" & TempTimeString
                dbUtil.sqlExecute(strSQL, objCnn)
            End If

            ' The date join conditions match each per-date row of pa only to that date's amounts.
            ' Without them, one date row would collect sums from every date of the material.
            If isDisplayByDate Then
                SelectValue = ", pa.DocumentDate "
                GroupByValue = ", pa.DocumentDate "
                OrderByValue = ", DocumentDate "
                Join1Condi = " AND pa.DocumentDate = pp1.DocumentDate "
                Join2Condi = " AND pa.DocumentDate = pp2.DocumentDate "
            Else
                SelectValue = ""
                GroupByValue = ""
                OrderByValue = ""
                Join1Condi = ""
                Join2Condi = ""
            End If

            ' The two LEFT JOINs attach type 12 and type 26 amounts separately, and either sum is
            ' null when that type has no row. pa holds one row per material (or material and
            ' date), and each join matches at most one staging row, so the sums are not
            ' multiplied.
            strSQL = "Select m.MaterialID, m.MaterialCode, m.MaterialName, md.MaterialDeptID, md.MaterialDeptCode, md.MaterialDeptName, " & _
                         " mg.MaterialGroupID, mg.MaterialGroupCode, mg.MaterialGroupName, pm.UnitLargeName, pm.UnitSmallName, pm.UnitLargeRatio, pm.UnitSmallRatio, " & _
                         " Sum(pp1.TotalSmallAmount) as TotalSmallAmount, Sum(pp2.TotalSmallAmount) as TotalOrderSmallAmount " & SelectValue & "From PrefinishAllMaterial" & TempTimeString & " pa INNER JOIN Materials m ON pa.MaterialID = m.MaterialID " & _
                         " INNER JOIN MaterialDept md ON m.MaterialDeptID = md.MaterialDeptID  INNER JOIN MaterialGroup mg ON md.MaterialGroupID = mg.MaterialGroupID " & _
                         " INNER JOIN PrefinishSelectMaterial" & TempTimeString & " pm ON pa.MaterialID = pm.MaterialID " & _
                        " LEFT OUTER JOIN PrefinishByMaterial" & TempTimeString & " pp1 ON pp1.MaterialID = pa.MaterialID AND " & _
                        " pp1.DocumentTypeID = " & CStr(12) & Join1Condi & _
                        " LEFT OUTER JOIN PrefinishByMaterial" & TempTimeString & " pp2 ON pp2.MaterialID = pa.MaterialID AND " & _
                        " pp2.DocumentTypeID = " & CStr(26) & Join2Condi & _
                        " Where 1=1" & _
                        " Group By m.MaterialID, m.MaterialCode, m.MaterialName, md.MaterialDeptID, md.MaterialDeptCode, md.MaterialDeptName, " & _
                         " mg.MaterialGroupID, mg.MaterialGroupCode, mg.MaterialGroupName, pm.UnitLargeName, pm.UnitSmallName, pm.UnitLargeRatio, pm.UnitSmallRatio " & GroupByValue & _
                         " Order By MaterialGroupCode, MaterialGroupName, MaterialDeptCode, MaterialDeptName, MaterialCode, MaterialName " & OrderByValue
        End If

        ' If any earlier step throws, dt is never assigned and the exception reaches the caller
        ' after the Finally block runs.
        dt = dbUtil.List(strSQL, objCnn)
        Finally

        ' The drops run on the same connection and use If Exists, so they do not fail when an
        ' earlier error stopped a table from being created.
        strSQL = "Drop Table If Exists PrefinishSelectMaterial" & TempTimeString & ";"
        dbUtil.sqlExecute(strSQL, objCnn)

        strSQL = "Drop Table If Exists PrefinishByMaterial" & TempTimeString & ";"
        dbUtil.sqlExecute(strSQL, objCnn)

        strSQL = "Drop Table If Exists PrefinishAllMaterial" & TempTimeString & ";"
        dbUtil.sqlExecute(strSQL, objCnn)
        End Try

        ' dt holds the report rows sorted by group, department and material, and by date when
        ' split by date.
        Return dt
    End Function
#End Region


End Class
