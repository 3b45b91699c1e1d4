' Holds the details of a job being created as public fields: caller, site contact, site address,
' client, job type, vendor and similar values. OverrideJobData merges a second instance into this
' one field by field, so values from another source can be laid over existing ones. A field is
' replaced only when the incoming value is set, meaning a non-empty string or a non-zero number.
' The vendor is copied into a new object rather than shared.
Namespace JobData
Public Class NewJobData

    Public FullCallerName As String
    Public CallerSalutationID As Integer
    Public CallerFirstName As String
    Public CallerLastName As String
    Public CallerPhone As String
    Public CallerMobile As String
    Public CallerEmail As String
    Public FullSiteContactName As String
    Public SiteContactSalutationID As Integer
    Public SiteContactFirstName As String
    Public SiteContactLastName As String
    Public SiteContactPhone As String
    Public SiteContactMobile As String
    Public SiteContactEmail As String
    Public ClientID As Integer
    Public MemberNo As String
    Public JobTypeID As Integer
    Public JobType As String
    Public Address As String
    Public StreetNo As String
    Public StreetName As String
    Public StreetTypeID As Integer
    Public SuburbID As Integer
    Public Suburb As String
    Public Postcode As String
    Public FullSiteAddress As String
    Public Description As String
    Public ETA As Integer
    Public StateID As Integer
    Public StateName As String
    Public UserID As Integer
    Public UserName As String
    Public WorkTypeID As Integer
    ''' <summary>
    ''' Stays Nothing until it is set directly or filled by OverrideJobData.
    ''' </summary>
    Public Vendor As JobVendor = Nothing
    ''' <summary>
    ''' Starts at a default from Enums rather than 0, so an override whose CompanyID is 0 keeps this
    ''' default.
    ''' </summary>
    Public CompanyID As Integer = Enums.ZaldenixCompanyID 'Default CompanyID
    Public ExcessAmount As Decimal
    Public FlashNotes As String
    Public CallerStreetNo As String
    Public CallerStreetName As String
    Public CallerStreetTypeID As Integer
    Public CallerSuburbID As Integer
    Public CallerStateID As Integer
    Public CallerPostcode As String
    Public JobDescription As String
    Public PriorityID As Integer

    ''' <summary>
    ''' Each field keeps its value when the override holds Nothing, an empty string or 0, and takes
    ''' the override's value otherwise. For example, ClientID 12 stays 12 with an override of 0 and
    ''' becomes 7 with an override of 7. A CallerPhone that is already set keeps its value when the
    ''' override gives "". A field therefore cannot be cleared to empty or 0 through this method.
    ''' </summary>
    Public Sub OverrideJobData(ByVal OverrideInfo As NewJobData)
        ' IIf evaluates both branches and returns Object, which is converted back to each field's
        ' type on assignment.
        FullCallerName = IIf(String.IsNullOrEmpty(OverrideInfo.FullCallerName), FullCallerName, OverrideInfo.FullCallerName)
        CallerSalutationID = IIf(OverrideInfo.CallerSalutationID = 0, CallerSalutationID, OverrideInfo.CallerSalutationID)
        CallerFirstName = IIf(String.IsNullOrEmpty(OverrideInfo.CallerFirstName), CallerFirstName, OverrideInfo.CallerFirstName)
        CallerLastName = IIf(String.IsNullOrEmpty(OverrideInfo.CallerLastName), CallerLastName, OverrideInfo.CallerLastName)
        CallerPhone = IIf(String.IsNullOrEmpty(OverrideInfo.CallerPhone), CallerPhone, OverrideInfo.CallerPhone)
        CallerMobile = IIf(String.IsNullOrEmpty(OverrideInfo.CallerMobile), CallerMobile, OverrideInfo.CallerMobile)
        CallerEmail = IIf(String.IsNullOrEmpty(OverrideInfo.CallerEmail), CallerEmail, OverrideInfo.CallerEmail)
        FullSiteContactName = IIf(String.IsNullOrEmpty(OverrideInfo.FullSiteContactName), FullSiteContactName, OverrideInfo.FullSiteContactName)
        SiteContactSalutationID = IIf(OverrideInfo.SiteContactSalutationID = 0, SiteContactSalutationID, OverrideInfo.SiteContactSalutationID)
        SiteContactFirstName = IIf(String.IsNullOrEmpty(OverrideInfo.SiteContactFirstName), SiteContactFirstName, OverrideInfo.SiteContactFirstName)
        SiteContactLastName = IIf(String.IsNullOrEmpty(OverrideInfo.SiteContactLastName), SiteContactLastName, OverrideInfo.SiteContactLastName)
        SiteContactPhone = IIf(String.IsNullOrEmpty(OverrideInfo.SiteContactPhone), SiteContactPhone, OverrideInfo.SiteContactPhone)
        SiteContactMobile = IIf(String.IsNullOrEmpty(OverrideInfo.SiteContactMobile), SiteContactMobile, OverrideInfo.SiteContactMobile)
        SiteContactEmail = IIf(String.IsNullOrEmpty(OverrideInfo.SiteContactEmail), SiteContactEmail, OverrideInfo.SiteContactEmail)
        JobDescription = IIf(String.IsNullOrEmpty(OverrideInfo.JobDescription), JobDescription, OverrideInfo.JobDescription)
        ClientID = IIf(OverrideInfo.ClientID = 0, ClientID, OverrideInfo.ClientID)
        MemberNo = IIf(String.IsNullOrEmpty(OverrideInfo.MemberNo), MemberNo, OverrideInfo.MemberNo)
        JobTypeID = IIf(OverrideInfo.JobTypeID = 0, JobTypeID, OverrideInfo.JobTypeID)
        JobType = IIf(String.IsNullOrEmpty(OverrideInfo.JobType), JobType, OverrideInfo.JobType)
        Address = IIf(String.IsNullOrEmpty(OverrideInfo.Address), Address, OverrideInfo.Address)
        StreetNo = IIf(String.IsNullOrEmpty(OverrideInfo.StreetNo), StreetNo, OverrideInfo.StreetNo)
        StreetName = IIf(String.IsNullOrEmpty(OverrideInfo.StreetName), StreetName, OverrideInfo.StreetName)
        StreetTypeID = IIf(OverrideInfo.StreetTypeID = 0, StreetTypeID, OverrideInfo.StreetTypeID)
        SuburbID = IIf(OverrideInfo.SuburbID = 0, SuburbID, OverrideInfo.SuburbID)
        Suburb = IIf(String.IsNullOrEmpty(OverrideInfo.Suburb), Suburb, OverrideInfo.Suburb)
        Postcode = IIf(String.IsNullOrEmpty(OverrideInfo.Postcode), Postcode, OverrideInfo.Postcode)
        FullSiteAddress = IIf(String.IsNullOrEmpty(OverrideInfo.FullSiteAddress), FullSiteAddress, OverrideInfo.FullSiteAddress)
        FlashNotes = IIf(String.IsNullOrEmpty(OverrideInfo.FlashNotes), FlashNotes, OverrideInfo.FlashNotes)
        Description = IIf(String.IsNullOrEmpty(OverrideInfo.Description), Description, OverrideInfo.Description)
        ETA = IIf(OverrideInfo.ETA = 0, ETA, OverrideInfo.ETA)
        StateID = IIf(OverrideInfo.StateID = 0, StateID, OverrideInfo.StateID)
        StateName = IIf(String.IsNullOrEmpty(OverrideInfo.StateName), StateName, OverrideInfo.StateName)
        UserID = IIf(OverrideInfo.UserID = 0, UserID, OverrideInfo.UserID)
        UserName = IIf(String.IsNullOrEmpty(OverrideInfo.UserName), UserName, OverrideInfo.UserName)
        WorkTypeID = IIf(OverrideInfo.WorkTypeID = 0, WorkTypeID, OverrideInfo.WorkTypeID)
        PriorityID = IIf(OverrideInfo.PriorityID = 0, PriorityID, OverrideInfo.PriorityID)
        ' A new JobVendor is built and only UserID, VendorID and VendorName are copied, so later
        ' changes to the override's vendor object do not reach this one. Without an override
        ' vendor, the current one is kept.
        If Not OverrideInfo.Vendor Is Nothing Then
            Vendor = New JobVendor(0)
            Vendor.UserID = OverrideInfo.Vendor.UserID
            Vendor.VendorID = OverrideInfo.Vendor.VendorID
            Vendor.VendorName = OverrideInfo.Vendor.VendorName
        End If
        ' These two use the short-circuit If operator, but the keep-or-replace rule is the same as
        ' above.
        CompanyID = If(OverrideInfo.CompanyID = 0, CompanyID, OverrideInfo.CompanyID)
        ExcessAmount = If(OverrideInfo.ExcessAmount = 0, ExcessAmount, OverrideInfo.ExcessAmount)
        ' Runs after the merge, so an override JobTypeID of -1, being non-zero, first replaces the
        ' current value and then ends as 0. For example, JobTypeID 5 becomes 0 with an override of
        ' -1 and stays 5 with an override of 0.
        If JobTypeID = -1 Then
            JobTypeID = 0
        End If
    End Sub
End Class
End Namespace
