''' <summary>J26: supplier material codes, into the mapping table and into a template.</summary>
Public Class SupplierMaterialTests
    ''' <summary>A mapping file row: material code, supplier material code, name, pack size, description, supplier codes 1-5, unit name.</summary>
    Private Shared Function Mapping(materialCode As String, supplierCode As String, supplier1 As String, unitName As String, Optional packSize As String = "1 bag") As String()
        ' The array has eleven entries in the order the summary gives, and supplier codes 2 to 5
        ' are always blank. Rows built here can therefore differ only in material code, supplier
        ' code, first supplier, unit name and pack size.
        Return {materialCode, supplierCode, "name in file", packSize, "desc", supplier1, "", "", "", "", unitName}
    End Function

    ''' <summary>
    ''' Runs one file of eight rows through checking and then import. The two seeded mappings give
    ''' one case that needs an update (S-FL, whose pack size changes) and one that is unchanged
    ''' (S-SAME). The other rows cover a new code, a repeated code, an unknown material, an unknown
    ''' unit, an empty material code and an empty supplier code.
    ''' </summary>
    <Fact>
    Public Sub SupplierCodesAreCheckedAndImportedIntoTheMappingTable()
        Using conn = Seed.Basic()
            ' Both seeded rows have pack size "1 bag". The file's S-FL row asks for "2 bags", so
            ' that row must be updated, while the file's S-SAME row matches its seeded row field
            ' for field.
            Exec(conn, "INSERT INTO MappingSupplierMaterialCode (SupplierMaterialCode, Supplier1Code, MaterialCode, UnitName, PackSizeForPurchase, Description) VALUES " &
                       "('S-FL', 'V1', 'M001', 'piece', '1 bag', 'desc'), ('S-SAME', 'V1', 'M002', 'box', '1 bag', 'desc')")
            Dim m = NewModule(conn, 1, Seed.Warehouse)
            ' The two S-SU rows share the supplier code and first supplier (V1) and differ only in
            ' unit. They count as the same key, so the unit does not tell them apart.
            Dim file As New List(Of String()) From {
                Mapping("M001", "S-FL", "V1", "piece", "2 bags"),
                Mapping("M002", "S-SU", "V1", "box"),
                Mapping("M002", "S-SU", "V1", "piece"),
                Mapping("M009", "S-NO", "V1", "piece"),
                Mapping("M001", "S-X", "V1", "crate"),
                Mapping("", "S-EMPTY", "V1", "piece"),
                Mapping("M002", "", "V1", "box"),
                Mapping("M002", "S-SAME", "V1", "box")}
            Dim list As List(Of ImportMappingSupplierMaterial_Data) = Nothing
            Dim r As String = Nothing
            ' The loader returns True and leaves r empty even though several rows are bad.
            ' Problems found in a row are reported in that row's ErrorText, not as a failure of
            ' the whole load.
            Assert.True(m.ImportSupplierMaterial_LoadSupplierMaterialListFromArray(file, list, r), r)
            Assert.Equal("", r)
            ' Eight file rows give seven list entries. The row with an empty material code
            ' (S-EMPTY) is left out of the list altogether, while the row with an empty supplier
            ' code stays in with an empty code.
            Assert.Equal({"S-FL", "S-SU", "S-SU", "S-NO", "S-X", "", "S-SAME"}, list.Select(Function(d) d.SupplierMaterialCode))
            ' Of the two S-SU rows, only the second is refused, so the first one seen is kept as
            ' new data. S-FL becomes an update because its pack size differs from the stored one,
            ' and S-SAME matches the database exactly.
            Assert.Equal({ImportMappingSupplierMaterial_Data.ImportProcessType.UpdateDataToDB, ImportMappingSupplierMaterial_Data.ImportProcessType.AddNewData,
                          ImportMappingSupplierMaterial_Data.ImportProcessType.CanNotImport, ImportMappingSupplierMaterial_Data.ImportProcessType.CanNotImport,
                          ImportMappingSupplierMaterial_Data.ImportProcessType.CanNotImport, ImportMappingSupplierMaterial_Data.ImportProcessType.CanNotImport,
                          ImportMappingSupplierMaterial_Data.ImportProcessType.SameDataInDB}, list.Select(Function(d) d.MappginImportType))
            Assert.Equal({"", "", "Supplier Material Code + Supplier1Code exist more than 1 in array.", "Material Not Found In Database",
                          "Unit Name For This Material Not Found In Database.", "Supplier Material Code = ''", ""}, list.Select(Function(d) d.ErrorText))
            ' The name comes from the material in the database ("Sugar"), not from the file's own
            ' name column ("name in file").
            Assert.Equal("Sugar", list(1).MaterialName)

            ' Only the rows marked as new or as an update are meant to change the table. The
            ' seeded S-SAME row stays as it was, and no CanNotImport row reaches the table.
            Assert.True(m.ImportSupplierMaterial_ImportSupplierMaterialListToDatabase(list, r), r)
            ' The table ends up with three rows. S-FL now carries the file's "2 bags", S-SU is
            ' added with the unit of its first row (box), and S-SAME is untouched.
            Assert.Equal("S-FL:M001:piece:2 bags,S-SAME:M002:box:1 bag,S-SU:M002:box:1 bag",
                         TemplateTests.Str(conn, "SELECT Group_Concat(SupplierMaterialCode, ':', MaterialCode, ':', UnitName, ':', PackSizeForPurchase ORDER BY SupplierMaterialCode) FROM MappingSupplierMaterialCode"))

            ' A row of nine columns has no fifth supplier code and no unit name.
            Assert.True(m.ImportSupplierMaterial_LoadSupplierMaterialListFromArray({New String() {"M001", "S-9", "name", "1 bag", "desc", "V1", "", "", ""}}.ToList(), list, r), r)
            ' A short row still loads, with r empty. The missing unit turns into a per-row error
            ' instead of an exception.
            Assert.Equal("Unit Name For This Material Not Found In Database.", list(0).ErrorText)
        End Using
    End Sub

    ''' <summary>
    ''' Checks that a large list is written completely across batch boundaries. It also checks that,
    ''' when a later statement in the import fails, changes the same import already made are taken
    ''' back.
    ''' </summary>
    <Fact>
    Public Sub ImportsGoInBatchesAndAFailureUndoesTheWholeImport()
        Using conn = Seed.Basic()
            ' A template of document type 39 is needed as the target for the supplier-price import
            ' further down.
            Exec(conn, "INSERT INTO DocumentTemplate (TemplateID, TemplateShopID, DocumentTypeID, TemplateStatus) VALUES (1, 1, 39, 1)")
            Dim m = NewModule(conn, 1, Seed.Warehouse)
            Dim r As String = Nothing
            ' 1001 new codes go in as batches of 500, 500 and 1.
            Dim file = Enumerable.Range(1, 1001).Select(Function(i) Mapping("M001", "S" & i, "V1", "piece")).ToList()
            Dim list As List(Of ImportMappingSupplierMaterial_Data) = Nothing
            Assert.True(m.ImportSupplierMaterial_LoadSupplierMaterialListFromArray(file, list, r), r)
            Assert.True(m.ImportSupplierMaterial_ImportSupplierMaterialListToDatabase(list, r), r)
            ' All 1001 rows arrive, so splitting into batches of 500 neither drops nor repeats a
            ' row.
            Assert.Equal(1001L, CLng(Scalar(conn, "SELECT Count(*) FROM MappingSupplierMaterialCode")))
            ' Each price row is the supplier code S1 to S501, then a price equal to its number,
            ' then two zero columns. The largest price stored should therefore be 501.
            Dim prices = Enumerable.Range(1, 501).Select(Function(i) New String() {"S" & i, CStr(i), "0", "0"}).ToList()
            Dim toTemplate As List(Of ImportSupplierMaterialToTemplate_Data) = Nothing
            Assert.True(m.ImportSupplierMaterial_LoadSupplierMaterialToTemplateListFromArray(1, 1, 0, prices, toTemplate, r), r)
            Assert.True(m.ImportSupplierMaterial_ImportSupplierMaterialToTemplateListToDatabase(1, 1, 1, toTemplate, r), r)
            ' There are 501 template lines and the highest price is 501: every loaded price row
            ' became a line, and the price was taken from the second column.
            Assert.Equal({CObj(501L), 501D}, Rows(conn, "SELECT Count(*), Max(ProductPricePerUnit) FROM DocumentTemplateDetail").Rows(0).ItemArray)

            ' A list gone stale (S2 changed, S2000 added meanwhile by someone else) fails as a
            ' whole: the update of S2 is undone too.
            file = {Mapping("M001", "S2", "V1", "piece", "9 bags"), Mapping("M001", "S2000", "V1", "piece")}.ToList()
            ' The list is checked before the S2000 row exists. So S2 is marked as an update (pack
            ' size "9 bags") and S2000 as a new code.
            Assert.True(m.ImportSupplierMaterial_LoadSupplierMaterialListFromArray(file, list, r), r)
            ' This insert stands for a concurrent writer. The list now tries to insert a key that
            ' is already present.
            Exec(conn, "INSERT INTO MappingSupplierMaterialCode (SupplierMaterialCode, Supplier1Code, MaterialCode) VALUES ('S2000', 'V1', 'M001')")
            Assert.False(m.ImportSupplierMaterial_ImportSupplierMaterialListToDatabase(list, r))
            ' r carries the database's duplicate-key message instead of a text of the module's
            ' own.
            Assert.Contains("Duplicate entry", r)
            ' S2 still reads "1 bag". The update of S2, applied in the same import, was undone
            ' when the S2000 insert failed.
            Assert.Equal("1 bag", TemplateTests.Str(conn, "SELECT PackSizeForPurchase FROM MappingSupplierMaterialCode WHERE SupplierMaterialCode = 'S2'"))
        End Using
    End Sub

    ''' <summary>
    ''' Loads supplier price rows for template 1. Rows are given either as a mapping code or as a
    ''' material code, with an optional fifth column naming a unit. Then the rows that can be
    ''' inserted replace the template's existing lines.
    ''' </summary>
    <Fact>
    Public Sub SupplierPricesAreLoadedAndImportedIntoATemplate()
        Using conn = Seed.Basic()
            ' Template 1 is seeded with a line for product 101 so the test can show it gets
            ' replaced. Material 102 is given VAT type 2 so that keeping a material's own type can
            ' be seen.
            Exec(conn, "INSERT INTO MappingSupplierMaterialCode (SupplierMaterialCode, Supplier1Code, MaterialCode, UnitName) VALUES ('S-FL', 'V1', 'M001', 'box'), ('S-SU', 'V1', 'M002', 'crate');" &
                       "UPDATE Materials SET MaterialTaxType = 2 WHERE MaterialID = 102;" &
                       "INSERT INTO DocumentTemplate (TemplateID, TemplateShopID, DocumentTypeID, TemplateStatus) VALUES (1, 1, 39, 1);" &
                       "INSERT INTO DocumentTemplateDetail (TemplateDetailID, TemplateID, TemplateShopID, ProductID, ProductAmount, UnitID, UnitSmallID, UnitSmallAmount) VALUES (1, 1, 1, 101, 9, 1, 1, 9)")
            Dim m = NewModule(conn, 1, Seed.Warehouse)
            ' The columns are code, price per unit, delivery cost, an unused fourth column in
            ' these rows, and an optional unit name. The seventh row has only three columns, and
            ' "crate" is a unit that M001 does not have.
            Dim file As New List(Of String()) From {
                New String() {"S-FL", "12.5", "1", ""},
                New String() {"M002", "30", "", "", "box"},
                New String() {"M001", "5", "0", "0"},
                New String() {"S-NO", "1", "0", "0"},
                New String() {"S-SU", "1", "0", "0"},
                New String() {"M002", "abc", "0", "0"},
                New String() {"M002", "1", "0"},
                New String() {"M001", "1", "0", "0", "crate"}}
            Dim list As List(Of ImportSupplierMaterialToTemplate_Data) = Nothing
            Dim r As String = Nothing
            Assert.True(m.ImportSupplierMaterial_LoadSupplierMaterialToTemplateListFromArray(1, 1, 3, file, list, r), r)
            ' A mapping code gives the mapping's unit; a material code the unit named in the file,
            ' or else the material's display unit. Type 3 keeps each material's own VAT type.
            Assert.Equal({"S-FL", "M002", "M001", "S-NO", "S-SU", "M002", "M001"}, list.Select(Function(d) d.SupplierMaterialCode))
            ' The row with only three columns is missing from the list. So a row shorter than four
            ' columns is dropped, not reported.
            Assert.Equal({True, True, True, False, False, False, False}, list.Select(Function(d) d.CanInsertData))
            Assert.Equal({"", "", "", "Supplier Material Code is not found in Database.", "Mapping UnitName of Supplier Material Code is not found in Database.",
                          "Invalid Price Per Unit", "No Setting Unit for This Material"}, list.Select(Function(d) d.ErrorText))
            ' S-FL resolves to material 101 with the mapping's box unit (ID 2) and delivery cost
            ' 1. M002 gets the box unit named in its fifth column and its own VAT type 2. M001 has
            ' no unit column, so it falls back to piece (ID 1).
            Assert.Equal({"101:2:box:12.5:1:0", "102:2:box:30:0:2", "101:1:piece:5:0:0"}, list.Take(3).Select(Function(d) String.Join(":", d.DocDetailForAddTemplate.MaterialID, d.DocDetailForAddTemplate.UnitID, d.DocDetailForAddTemplate.UnitName, d.DocDetailForAddTemplate.PricePerUnit, d.DocDetailForAddTemplate.DeliveryCost, d.DocDetailForAddTemplate.MaterialVATType)))
            Dim forced As List(Of ImportSupplierMaterialToTemplate_Data) = Nothing
            ' Called with VAT type 1, the loader puts type 1 on every line, whatever each
            ' material's own setting is.
            Assert.True(m.ImportSupplierMaterial_LoadSupplierMaterialToTemplateListFromArray(1, 1, 1, file, forced, r), r)
            Assert.Equal({1, 1, 1}, forced.Take(3).Select(Function(d) d.DocDetailForAddTemplate.MaterialVATType))

            ' The import replaces the template's lines with the rows that can be inserted.
            Exec(conn, "UPDATE DocumentTemplate SET UpdateStaffID = 0")
            ' The list still holds four rows that cannot be inserted. Only the three insertable
            ' rows become template lines.
            Assert.True(m.ImportSupplierMaterial_ImportSupplierMaterialToTemplateListToDatabase(1, 1, 1, list, r), r)
            ' The seeded line for product 101 is gone. New detail IDs and orderings run 1 to 3 in
            ' list order, each line stores the code exactly as it appeared in the file, and each
            ' line's tax type is the one chosen at load time.
            Assert.Equal("1:1:101:2:12.5:1:S-FL:0,2:2:102:2:30:0:M002:2,3:3:101:1:5:0:M001:0",
                         TemplateTests.Str(conn, "SELECT Group_Concat(TemplateDetailID, ':', TemplateDetailOrdering, ':', ProductID, ':', UnitID, ':', ProductPricePerUnit+0e0, ':', DeliveryCost+0e0, ':', SupplierMaterialCode, ':', ProductTaxType ORDER BY TemplateDetailID) FROM DocumentTemplateDetail"))
            ' The import stamps the template as changed by staff 1 and sets its update date.
            Assert.Equal({CObj(1), 0}, Rows(conn, "SELECT UpdateStaffID, UpdateDate IS NULL FROM DocumentTemplate").Rows(0).ItemArray)
        End Using
    End Sub
End Class
