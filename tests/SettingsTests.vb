''' <summary>J34: the rights and settings the host reads to shape its screens.</summary>
Public Class SettingsTests
    ''' <summary>
    ''' Permissions are stored against the role, not the staff, so every staff sharing roleID gets
    ''' them. The staff code is "S" plus the ID, so staff 5 gets "S5".
    ''' </summary>
    Private Shared Sub AddStaff(conn As MySqlConnection, staffID As Integer, roleID As Integer, ParamArray permissions As Integer())
        Exec(conn, "INSERT INTO Staffs (StaffID, StaffRoleID, StaffCode, StaffFirstName, StaffLastName) VALUES (" & staffID & "," & roleID & ",'S" & staffID & "','First','Last')")
        For Each p As Integer In permissions
            Exec(conn, "INSERT INTO StaffPermission (StaffRoleID, PermissionItemID) VALUES (" & roleID & "," & p & ")")
        Next
    End Sub

    ''' <summary>
    ''' Every row is written for program type 3 and key 1. Text defaults to an empty string when a
    ''' test gives only a number.
    ''' </summary>
    Private Shared Sub SetProperty(conn As MySqlConnection, propertyID As Integer, value As Integer, Optional text As String = "")
        Exec(conn, "INSERT INTO ProgramPropertyValue (ProgramTypeID, PropertyID, KeyID, PropertyValue, PropertyTextValue) VALUES (3," & propertyID & ",1," & value & ",'" & text & "')")
    End Sub

    <Fact>
    Public Sub RightsAndSettingsComeFromTheStaffRoleAndProgramProperties()
        ' This uses Reset rather than Seed.Basic, so role 3 below is the only role holding any
        ' permission.
        Using conn = Reset()
            ' PO (15127), direct RO (15062) and approve (15141); no transfer, request or cancel.
            AddStaff(conn, 5, 3, 15127, 15062, 15141)
            SetProperty(conn, 103, 1)
            SetProperty(conn, 106, 2)
            SetProperty(conn, 112, 1)
            SetProperty(conn, 115, 2)
            SetProperty(conn, 116, 1)
            ' Staff 5 reaches the three permissions through role 3. Each right the role has no row
            ' for reads as False below.
            Dim m = NewModule(conn, 5, 1)
            Assert.True(m.StaffCanPODocument)
            Assert.True(m.StaffCanRODocument)
            Assert.True(m.StaffCanApproveDocument)
            Assert.False(m.StaffCanTransferDocument)
            Assert.False(m.StaffCanRequestDocument)
            Assert.False(m.StaffCanCancelDocument)
            Assert.True(m.DocumentApproveOnline)
            Assert.False(m.DocumentTransferWhenNoStock)
            Assert.False(m.DocumentHasTemplateFeature)
            Assert.True(m.DocumentHasPreFinishFeature)
            Assert.Equal(2, m.DocumentHasPreFinishFeatureType)
            Assert.True(m.CanEditMultipleDocDetail)
            Assert.False(m.AuthorizeWindowWhenApproveDocument)
            Assert.Equal(2, CInt(m.UseSourceTypeForPrintCompanyAddress))
            Assert.True(m.UseDeliveryAddressForPrintDocument)
        End Using
    End Sub

    <Fact>
    Public Sub StaffWithNoRowGetsNoRights()
        Using conn = Reset()
            AddStaff(conn, 5, 3, 15047, 15048, 15142)
            ' Staff 99 has no Staffs row, so the permissions added to role 3 for staff 5 are never
            ' reached and all three rights read False.
            Dim m = NewModule(conn, 99, 1)
            Assert.False(m.StaffCanTransferDocument)
            Assert.False(m.StaffCanRequestDocument)
            Assert.False(m.StaffCanCancelDocument)
        End Using
    End Sub
End Class
