''' <summary>
''' One vendor row for a vendor list or search result (VendorModule.InsertVendorFromDataTableToList).
''' </summary>
<Serializable()> _
Public Class ListVendorDetail_Data
    ''' <summary>
    ''' Because the class is marked Serializable, every public field is serialized with it, so any
    ''' field added here must also be of a serializable type.
    ''' </summary>
    Public VendorID As Integer
    Public VendorGroupID As Integer
    Public VendorShopID As Integer
    Public VendorCode As String
    Public VendorName As String
    Public TermOfPayment As Integer
    Public CreditDay As Integer

    ''' <summary>
    ''' Builds a new instance on each call by copying each argument into the field of the same name;
    ''' nothing is validated, so Nothing strings and any integer values are stored as given.
    ''' </summary>
    Public Shared Function NewListVendor(ByVal vendorID As Integer, ByVal vendorGroupID As Integer, ByVal vendorShopID As Integer, ByVal vendorCode As String, ByVal vendorName As String, ByVal termOfPayment As Integer, ByVal creditDay As Integer) As ListVendorDetail_Data
        Dim newListVendorData As New ListVendorDetail_Data
        newListVendorData.VendorID = vendorID
        newListVendorData.VendorGroupID = vendorGroupID
        newListVendorData.VendorShopID = vendorShopID
        newListVendorData.VendorCode = vendorCode
        newListVendorData.VendorName = vendorName
        newListVendorData.TermOfPayment = termOfPayment
        newListVendorData.CreditDay = creditDay
        Return newListVendorData
    End Function
End Class

''' <summary>
''' One vendor group row for the vendor group list (Vendor_ListVendorGroup).
''' </summary>
<Serializable()> _
Public Class ListVendorGroup_Data
    Public VendorGroupID As Integer
    Public VendorGroupShopID As Integer
    Public VendorGroupCode As String
    Public VendorGroupName As String

    ''' <summary>
    ''' Works like NewListVendor: a new object on each call, with the four arguments copied
    ''' unchecked into their matching fields.
    ''' </summary>
    Public Shared Function NewListVendorGroup(ByVal vendorGroupID As Integer, ByVal vendorGroupShopID As Integer, ByVal vendorGroupCode As String, ByVal vendorGroupName As String) As ListVendorGroup_Data
        Dim newListVendorGroupData As New ListVendorGroup_Data
        newListVendorGroupData.VendorGroupID = vendorGroupID
        newListVendorGroupData.VendorGroupShopID = vendorGroupShopID
        newListVendorGroupData.VendorGroupCode = vendorGroupCode
        newListVendorGroupData.VendorGroupName = vendorGroupName
        Return newListVendorGroupData
    End Function
End Class

''' <summary>
''' Every detail of one vendor, filled by VendorModule.InsertVendorForFullDetail. VendorID -1 marks
''' "no vendor found" (VendorModule.GetVendorFullDetail).
''' </summary>
<Serializable()> _
Public Class VendorFullDetail_Data
    ''' <summary>
    ''' Has no factory method, so fields are set one by one; a field the filler skips keeps its
    ''' default, 0 for Integer and Nothing for String.
    ''' </summary>
    Public VendorID As Integer
    ''' <summary>
    ''' The group is held both as this ID and as VendorGroupCode and VendorGroupName, and nothing in
    ''' the class keeps them in step.
    ''' </summary>
    Public VendorGroupID As Integer
    Public VendorShopID As Integer
    Public VendorShopName As String
    Public VendorCode As String
    Public VendorName As String
    Public VendorGroupCode As String
    Public VendorGroupName As String
    Public VendorFirstName As String
    Public VendorLastName As String
    Public VendorAddress1 As String
    Public VendorAddress2 As String
    Public VendorCity As String
    ''' <summary>
    ''' Province is likewise held twice, as this ID and as VendorProvinceName, each set separately.
    ''' </summary>
    Public VendorProvinceID As Integer
    Public VendorProvinceName As String
    Public VendorZipCode As String
    Public VendorTelephone As String
    Public VendorFax As String
    Public VendorMobile As String
    Public VendorEMail As String
    Public VendorAddtional As String
    Public TermOfPayment As Integer
    Public CreditDay As Integer
    Public DefaultTaxType As Integer
    Public VendorTaxID As String
    Public VendorCompanyType As Integer
    Public VendorCompanyBranchNo As String
End Class
