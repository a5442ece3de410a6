-- Example business data for the example host program: one staff member whose role may
-- transfer, and two inventories that role sees. REPLACE keeps the file safe to load again.
REPLACE INTO Property (PropertyID, HeadOrBranch) VALUES (1, 0);
REPLACE INTO Staffs (StaffID, StaffRoleID, StaffCode, StaffFirstName, StaffLastName) VALUES (1, 1, 'S001', 'Example', 'Staff');
REPLACE INTO StaffPermission (StaffRoleID, PermissionItemID) VALUES (1, 15047);
REPLACE INTO ProductLevel (ProductLevelID, ProductLevelCode, ProductLevelName, IsInv) VALUES (1, 'HQ', 'Head office store', 1), (2, 'BR1', 'Branch one', 1);
REPLACE INTO StaffRoleViewInventory (StaffRoleID, ProductLevelID, ViewType) VALUES (1, 1, 2), (1, 2, 2);
