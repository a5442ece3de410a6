''' <summary>
''' Business rows most tests share: three inventories (1 head-office warehouse, 2 and 3 shops)
''' that each see the others, the document types of shop 1 copied to the shops, staff 1 whose
''' role 1 has every document right, and two materials (101 flour, 102 sugar) counted in pieces
''' with a box of 12. Tests add what else their job needs.
''' </summary>
Public Module Seed
    ''' <summary>
    ''' These match the IDs that Basic inserts into ProductLevel and Materials, so tests can name
    ''' rows instead of repeating bare numbers.
    ''' </summary>
    Public Const Warehouse As Integer = 1
    Public Const ShopA As Integer = 2
    Public Const ShopB As Integer = 3
    Public Const Flour As Integer = 101
    Public Const Sugar As Integer = 102

    ''' <summary>
    ''' Starts from the connection Reset returns and runs every insert as one batch on it. The
    ''' caller owns the returned connection and disposes it, as the tests do with Using.
    ''' </summary>
    Public Function Basic() As MySqlConnection
        Dim conn As MySqlConnection = Reset()
        ' The InventoryView and StaffRoleViewInventory inserts are cross joins: 3 viewers by 3
        ' inventories gives 9 view rows, and 3 inventories by view types 1 to 3 gives 9 role rows.
        ' The DocumentType insert has no column list, so its SELECT must yield every column in
        ' table order. It copies shop 1's rows to levels 2 and 3, and copies nothing if shop 1 has
        ' none. UnitRatio (1,2,1,12) makes one box equal 12 pieces.
        Exec(conn, "INSERT INTO Property (PropertyID, HeadOrBranch) VALUES (1, 0);" &
            "INSERT INTO ProductLevel (ProductLevelID, ProductLevelCode, ProductLevelName, ProductLevelOrder, IsInv) VALUES (1,'WH','Warehouse',1,1),(2,'SA','Shop A',2,1),(3,'SB','Shop B',3,1);" &
            "INSERT INTO InventoryView (ViewFromProductLevelID, InventoryID, InventoryCode, InventoryName) SELECT v.ProductLevelID, i.ProductLevelID, i.ProductLevelCode, i.ProductLevelName FROM ProductLevel v, ProductLevel i;" &
            "INSERT INTO DocumentType SELECT t.DocumentTypeID, s.ProductLevelID, t.ComputerID, t.LangID" & DocumentTypeOtherColumns(conn) & " FROM DocumentType t, ProductLevel s WHERE t.ShopID = 1 AND s.ProductLevelID <> 1;" &
            "INSERT INTO Staffs (StaffID, StaffRoleID, StaffCode, StaffFirstName, StaffLastName) VALUES (1, 1, 'S1', 'Staff', 'One');" &
            "INSERT INTO StaffPermission (StaffRoleID, PermissionItemID) VALUES (1,15045),(1,15047),(1,15048),(1,15061),(1,15062),(1,15079),(1,15096),(1,15119),(1,15120),(1,15141),(1,15142);" &
            "INSERT INTO StaffRoleViewInventory (StaffRoleID, ProductLevelID, ViewType) SELECT 1, ProductLevelID, v FROM ProductLevel, (SELECT 1 v UNION SELECT 2 UNION SELECT 3) t;" &
            "INSERT INTO UnitSmall (UnitSmallID, UnitSmallName) VALUES (1, 'piece');" &
            "INSERT INTO UnitLarge (UnitLargeID, UnitLargeName) VALUES (1, 'piece'), (2, 'box');" &
            "INSERT INTO UnitRatio (UnitSmallID, UnitLargeID, UnitLargeRatio, UnitSmallRatio) VALUES (1,1,1,1),(1,2,1,12);" &
            "INSERT INTO Materials (MaterialID, MaterialCode, MaterialName, UnitSmallID) VALUES (101,'M001','Flour',1),(102,'M002','Sugar',1);")
        Return conn
    End Function

    ''' <summary>
    ''' Builds ", t.X" for each DocumentType column other than the four Basic lists itself, in
    ''' ORDINAL_POSITION order. One extra column X gives ", t.X", and none gives an empty string.
    ''' The positional insert lines up only if those four are the table's first four columns, in
    ''' that order.
    ''' </summary>
    Private Function DocumentTypeOtherColumns(conn As MySqlConnection) As String
        Dim cols As String = ""
        ' DATABASE() limits the lookup to the schema the connection is using.
        For Each r As DataRow In Rows(conn, "SELECT COLUMN_NAME FROM information_schema.COLUMNS WHERE TABLE_SCHEMA = DATABASE() AND TABLE_NAME = 'DocumentType' ORDER BY ORDINAL_POSITION").Rows
            Dim c As String = r(0).ToString()
            If c <> "DocumentTypeID" AndAlso c <> "ShopID" AndAlso c <> "ComputerID" AndAlso c <> "LangID" Then cols &= ", t." & c
        Next
        Return cols
    End Function
End Module
