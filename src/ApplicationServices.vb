' Groups business lookups into nested classes that mostly hand off to the data-layer types in
' AdminData, ClientData, UserData and VendorData. Many String-returning methods follow one
' convention: an empty string means success, any other text is an error or warning, and the real
' result comes back through a ByRef argument. ETA and Pricing chain these calls and run each step
' only when the previous one returned an empty string, so the caller sees the first failure's
' text. Zone and JobType turn a zero ID from the data layer into such a message instead of passing
' it on silently.
Imports System.Data.SqlClient
Imports EasyServiceBusiness.AdminData
Imports EasyServiceBusiness.ClientData

Public Class ApplicationServices
    Public Class ETA
        ''' <summary>
        ''' Resolves the job type code for the company to an ID first, then runs the ID-based
        ''' overload. If the code does not resolve, its error text is returned and ETA is left as
        ''' the caller passed it.
        ''' </summary>
        Public Shared Function GetETA(ByVal suburbID As Integer, ByVal jobType As String, ByVal companyID As Integer, ByRef ETA As Integer) As String
            Dim ret As String = ""
            Try
                Dim jobTypeID, tradeID, tradeRegionID As Integer
                jobTypeID = 0
                tradeID = 0
                tradeRegionID = 0

                ret = ApplicationServices.JobType.GetJobTypeID(jobType, companyID, jobTypeID)
                If ret = "" Then
                    ret = GetETA(suburbID, jobTypeID, ETA)
                End If

            Catch ex As Exception
                ret = "Error getting ETA : " & ex.Message
            End Try
            Return ret
        End Function

        ''' <summary>
        ''' Maps the suburb to its zone and the job type to its group, then asks ETAAdmin for the
        ''' value for that group and zone. A suburb without a zone, or a job type without a group,
        ''' returns the warning text and skips the final lookup, so ETA keeps its incoming value.
        ''' </summary>
        Public Shared Function GetETA(ByVal suburbID As Integer, ByVal jobTypeID As Integer, ByRef ETA As Integer) As String
            Dim ret As String = ""
            Try
                Dim zoneID, tradeID As Integer
                zoneID = 0
                tradeID = 0
                ret = Zone.GetZoneBySuburbID(suburbID, zoneID)
                If ret = "" Then
                    ' The group ID lands in tradeID and is passed as the first argument of
                    ' GetETAValue.
                    ret = JobType.GetGroupIDByJobtypeID(jobTypeID, tradeID)
                    If ret = "" Then
                        ret = AdminData.ETAAdmin.GetETAValue(tradeID, zoneID, ETA)
                    End If

                End If

            Catch ex As Exception
                ret = "Error getting ETA : " & ex.Message
            End Try
            Return ret
        End Function

    End Class



    Public Class Pricing

        ''' <summary>
        ''' The price depends on when the job was created relative to the client's normal hours. The
        ''' hours are loaded first, the price type is chosen from the creation time, the state and
        ''' those hours, and the price is then read for the job type's group under that type. price
        ''' is reset to 0 at the start, so any failure leaves it at 0 alongside the message.
        ''' </summary>
        Public Shared Function GetJobPrice(ByVal clientID As Integer, ByVal jobTypeID As Integer, ByVal jobCreated As Date, ByRef price As Double, ByVal stateID As Integer) As String
            Dim ret As String = ""
            Try
                Dim groupID As Integer = 0
                Dim startTime, endTime As TimeSpan
                startTime = New TimeSpan
                endTime = New TimeSpan
                price = 0

                ret = ClientCompany.GetNormalHours(clientID, startTime, endTime)
                If ret = String.Empty Then
                    Dim priceType As Enums.PriceTypes = ClientHours.GetClientPriceType(jobCreated, stateID, startTime, endTime)
                    ret = JobType.GetGroupIDByJobtypeID(jobTypeID, groupID)
                    If ret = String.Empty Then
                        price = ClientPricing.GetPrice(clientID, groupID, priceType)

                    End If
                End If
            Catch ex As Exception
                ret = "Error getting job price : " & ex.Message
            End Try
            Return ret
        End Function

        ''' <summary>
        ''' Unlike GetJobPrice, this calls GetClientPriceType with the client ID and receipt time
        ''' directly. A job type without a group is raised as an exception carrying the message
        ''' instead of being returned.
        ''' </summary>
        Public Shared Function GetJobHourlyRate(ByVal clientID As Integer, ByVal jobTypeID As Integer, ByVal jrcvd As DateTime, stateID As Integer) As Decimal
            Dim priceType As Enums.PriceTypes = ClientHours.GetClientPriceType(clientID, jrcvd, stateID)
            Dim groupID As Integer = 0
            Dim ret As String = JobType.GetGroupIDByJobtypeID(jobTypeID, groupID)
            If ret.Equals(String.Empty) = False Then
                Throw New Exception(ret)
            End If
            Return ClientPricing.GetHourlyRate(clientID, groupID, priceType)
        End Function

        ''' <summary>
        ''' Always returns an empty string. markup is whatever ClientPricing.GetMarkup gives for
        ''' this client and price, and exceptions from it are not caught.
        ''' </summary>
        Public Shared Function GetJobMarkup(ByVal clientID As Integer, ByVal price As Double, ByRef markup As Double) As String
            markup = ClientPricing.GetMarkup(clientID, price)
            Return ""
        End Function
    End Class

    Public Class PublicHoliday

        Public Shared Function IsDatePublicHoliday(ByVal jobCreated As Date, ByVal stateID As Integer) As Boolean
            Return AdminData.PublicHoliday.IsDatePublicHoliday(jobCreated, stateID)
        End Function

        Public Shared Function IsTodayPublicHoliday(ByVal stateID As Integer) As Boolean
            ' Today is taken from the server's local clock.
            Return IsDatePublicHoliday(Date.Now, stateID)
        End Function

    End Class

    Public Class Zone

        ''' <summary>
        ''' Resolves a suburb from its name plus postcode. A result of 0 is reported as an error and
        ''' still written to suburbID. stateID changes only when a matching row is found.
        ''' </summary>
        Public Shared Function GetSuburbID(ByVal suburbName As String, ByRef suburbID As Integer, ByVal postcode As String, ByRef stateID As Integer) As String
            Dim ret As String = ""
            Try
                Dim val As Integer
                val = Zones.GetSuburbID(suburbName, postcode, stateID)
                suburbID = val
                If val = 0 Then
                    ret = "Error. Could not resolve suburb."
                End If
            Catch ex As Exception
                ret = "Error getting Suburb ID : " & ex.Message
            End Try
            Return ret
        End Function

        ''' <summary>
        ''' A zone ID of 0 is returned as a warning, which GetETA treats like any other failure, so
        ''' it stops before the ETA lookup.
        ''' </summary>
        Public Shared Function GetZoneBySuburbID(ByVal suburbID As Integer, ByRef zoneID As Integer) As String
            Dim ret As String = ""
            Try
                Dim val As Integer
                val = Zones.GetZoneIDBySuburbID(suburbID)
                zoneID = val
                If val = 0 Then
                    ret = "Warning. This suburb is not assigned to any zone."
                End If
            Catch ex As Exception
                ret = "Error getting zone : " & ex.Message
            End Try
            Return ret
        End Function
        ''' <summary>
        ''' Database errors from GetPostcode are not caught here, so they reach the caller instead
        ''' of being placed in the DTO's Message.
        ''' </summary>
        Public Shared Function GetPostcodeAJAX(ByVal suburbid As Integer) As Zones.PostcodeDTO
            Dim dto As Zones.PostcodeDTO = Zones.PostcodeDTO.Factory
            dto.Postcode = Zones.GetPostcode(suburbid)
            Return dto
        End Function

        Public Shared Function GetStreetTypeCode(ByVal streetTypeID As Integer) As String
            Return Zones.GetStreetTypeCode(streetTypeID)
        End Function
    End Class

    Public Class JobType

        ''' <summary>
        ''' The code is looked up together with companyID. A 0 from AdminData means unresolved and
        ''' becomes an error message, with jobTypeID still set to 0.
        ''' </summary>
        Public Shared Function GetJobTypeID(ByVal jobTypeCode As String, ByVal companyID As Integer, ByRef jobTypeID As Integer) As String
            Dim ret As String = String.Empty
            Try
                Dim val As Integer
                val = Admindata.JobTypeAdmin.JobType.GetJobTypeID(jobTypeCode, companyID)
                jobTypeID = val
                If val = 0 Then
                    ret = "Error. Could not resolve Job Type code."
                End If
            Catch ex As Exception
                ret = "Error getting Job Type : " & ex.Message
            End Try
            Return ret
        End Function

        ''' <summary>
        ''' The ByRef argument is named tradeID but receives the job type group ID. A 0 is reported
        ''' as a warning while still being written out.
        ''' </summary>
        Public Shared Function GetGroupIDByJobtypeID(ByVal jobTypeID As Integer, ByRef tradeID As Integer) As String
            Dim ret As String = String.Empty
            Try
                Dim val As Integer
                val = Admindata.JobTypeAdmin.JobTypeGroup.GetGroupIDByJobTypeID(jobTypeID)
                tradeID = val
                If val = 0 Then
                    ret = "Warning. This Job Type is not assigned a Job Type Group."
                End If
            Catch ex As Exception
                ret = "Error getting Job Type Group ID : " & ex.Message
            End Try
            Return ret
        End Function

        ''' <summary>
        ''' The comparison with String.Empty follows VB string rules, so a Nothing group is also
        ''' reported as unassigned.
        ''' </summary>
        Public Shared Function GetGroupByJobTypeID(ByVal jobTypeID As Integer, ByRef group As String) As String
            Dim ret As String = String.Empty
            Try
                Dim val As String
                val = Admindata.JobTypeAdmin.JobTypeGroup.GetGroupByJobTypeID(jobTypeID)
                group = val
                If val = String.Empty Then
                    ret = "Warning. This Job Type is not assigned a Job Type Group."
                End If
            Catch ex As Exception
                ret = "Error getting Job Type Group : " & ex.Message
            End Try
            Return ret
        End Function

        Public Shared Function IsMaterialSpend(ByVal jobType As String, ByVal companyID As Integer) As Boolean
            Return AdminData.JobTypeAdmin.JobType.IsMaterialSpend(jobType, companyID)
        End Function

        Public Shared Function TryResolveJobType(ByVal clientID As Integer, ByVal oldJobType As String, ByVal companyID As Integer, ByRef newJobTypeID As Integer, ByRef newJobTypeCode As String) As Boolean
            Return AdminData.JobTypeAdmin.JobType.TryResolveJobType(clientID, oldJobType, companyID, newJobTypeID, newJobTypeCode)
        End Function

    End Class

    Public Class Permission
        ''' <summary>
        ''' Returns True when the user is linked to a vendor or a client company, or both. Both IDs
        ''' come back through the ByRef arguments either way.
        ''' </summary>
        Public Shared Function GetUserVendorClient(ByVal userID As Integer, ByRef vendorID As Integer, ByRef clientID As Integer) As Boolean
            Dim u As New UserData.AdminUser(userID)
            u.LoadUser()
            vendorID = u.VendorID
            ' Zaldenix's own vendor ID is handled exactly as if the user had no vendor.
            If vendorID = Enums.Zaldenix_VendorID Then
                vendorID = 0
            End If
            clientID = u.ClientCompanyID
            If vendorID = 0 And clientID = 0 Then
                Return False
            Else
                Return True
            End If
        End Function
        ''' <summary>
        ''' Builds a key list with one row for each of the seven permissions added below, each
        ''' holding the enum value in its ID column.
        ''' </summary>
        Public Shared Function CreateMainMenuPermissionsKeyList() As DataTable
            Dim dt As DataTable = CreateKeyList()
            AddPermissionToList(dt, Enums.UserPermissions.Access_Job_List_Screen)
            AddPermissionToList(dt, Enums.UserPermissions.Access_Invoice_List)
            AddPermissionToList(dt, Enums.UserPermissions.Access_Job_Export_Screen)
            AddPermissionToList(dt, Enums.UserPermissions.Access_Reports_Screen)
            AddPermissionToList(dt, Enums.UserPermissions.Access_Admin_Dashboard)
            AddPermissionToList(dt, Enums.UserPermissions.Create_New_Job)
            AddPermissionToList(dt, Enums.UserPermissions.Access_KPIDashboard)
            Return dt
        End Function

        Private Shared Sub AddPermissionToList(ByVal dt As DataTable, ByVal permission As Enums.UserPermissions)
            Dim newRow As DataRow
            newRow = dt.NewRow
            newRow("ID") = permission
            dt.Rows.Add(newRow)
        End Sub

        ''' <summary>
        ''' List.Find returns the matching element, or the enum's default of 0 when none matches. A
        ''' non-zero result therefore means the permission is in the list.
        ''' </summary>
        Public Shared Function HasPermission(ByVal permissionList As List(Of Enums.UserPermissions), ByVal permission As Enums.UserPermissions) As Boolean
            Dim ret As Integer = permissionList.Find(Function(x) x = permission)
            Return ret <> 0
        End Function

        Public Shared Function GetEasyBuildUserID(ByVal userID As Integer) As Integer
            Return UserData.AdminUser.GetEasyBuildUserID(userID)
        End Function

        ''' <summary>
        ''' A user counts as existing only if LoadUser produced a non-empty login name. A Nothing
        ''' name also compares equal to String.Empty in VB and returns False.
        ''' </summary>
        Public Shared Function CheckUserExists(ByVal userID As Integer) As Boolean
            Dim u As New UserData.AdminUser(userID)
            u.LoadUser()
            If u.LoginName = String.Empty Then
                Return False
            Else
                Return True
            End If
        End Function

    End Class


    Public Class ClientCompany

        ''' <summary>
        ''' Turns the Boolean from ClientHours into this file's message convention; startTime and
        ''' endTime are filled in by ClientHours.
        ''' </summary>
        Public Shared Function GetNormalHours(ByVal clientCompanyID As Integer, ByRef startTime As TimeSpan, ByRef endTime As TimeSpan) As String
            If ClientHours.GetNormalHours(clientCompanyID, startTime, endTime) = True Then
                Return String.Empty
            Else
                Return "No normal hours of business operation have been entered for this client"
            End If
        End Function

        Public Shared Function GetName(ByVal clientID As Integer) As String
            ' Each call constructs and loads a fresh ClientCompany, so the name is read from the
            ' database every time.
            Dim client As New ClientData.ClientCompany(clientID)
            client.Load()
            Return client.Name
        End Function

        Public Shared Function GetClientPortalURL(ByVal clientID As Integer) As String
            Dim c As New ClientData.ClientCompany(clientID)
            c.Load()
            Return c.ClientPortalURL
        End Function

        Public Shared Function GetNominatedZaldenixClientContact(ByVal ClientID As Integer) As Integer
            Return ClientContact.GetNominatedZaldenixContact(ClientID)
        End Function

        Public Shared Function DoesClientOperateJobType(ByVal clientID As Integer, ByVal companyID As Integer, ByVal jobTypeID As Integer) As Boolean
            Return ClientJobType.DoesClientOperateJobType(clientID, companyID, jobTypeID)
        End Function

        Public Shared Function GetMappedScheduledWorksClient(ByVal emergencyWorksClientID As Integer) As Integer
            Return ClientWorkTypeMapping.GetMappedScheduledWorksClient(emergencyWorksClientID)
        End Function

        Public Shared Function GetClientJobTypeByJobTypeGroup(ByVal clientID As Integer, ByVal companyID As Integer, ByVal groupID As Integer) As Integer
            Return ClientJobType.GetClientJobTypeByJobTypeGroup(clientID, companyID, groupID)
        End Function

    End Class

    Public Class Vendor
        Public Shared Function GetName(ByVal vendorID As Integer) As String
            Dim v As New VendorData.Vendor
            v.ID = vendorID
            v.Load()
            Return v.Name
        End Function

        ''' <summary>
        ''' Any exception, including one raised while working out the price type, is swallowed and
        ''' yields 0. A 0 therefore does not distinguish a missing price from a failure.
        ''' </summary>
        Public Shared Function GetVendorPrice(ByVal vendorID As Integer, ByVal clientID As Integer, ByVal jrcvd As Date, stateID As Integer) As Decimal
            Dim amount As Decimal = 0
            Try
                Dim priceType As Enums.PriceTypes = ClientHours.GetClientPriceType(clientID, jrcvd, stateID)
                amount = VendorData.Vendor.GetVendorJobPrice(vendorID, clientID, priceType)
            Catch ex As Exception
                amount = 0
            End Try
            Return amount
        End Function

        ''' <summary>
        ''' Same error handling as GetVendorPrice: any failure returns 0.
        ''' </summary>
        Public Shared Function GetVendorHourlyRate(ByVal vendorID As Integer, ByVal clientID As Integer, ByVal jrcvd As Date, stateID As Integer) As Decimal
            Dim amount As Decimal = 0
            Try
                Dim priceType As Enums.PriceTypes = ClientHours.GetClientPriceType(clientID, jrcvd, stateID)
                amount = VendorData.Vendor.GetVendorHourlyRate(vendorID, clientID, priceType)
            Catch ex As Exception
                amount = 0
            End Try
            Return amount
        End Function
    End Class
    Public Class User
        Public Shared Function GetEmployeeHourlyRate(ByVal userID As Integer) As Decimal?
            Return UserData.AdminUser.GetEmployeeHourlyRate(userID)
        End Function

        Public Shared Function GetEmailAddress(ByVal userID As Integer) As String
            Return UserData.AdminUser.GetEmailAddress(userID)
        End Function
    End Class

End Class
