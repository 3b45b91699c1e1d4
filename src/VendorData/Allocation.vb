' Builds the list of vendors that can take a given job, together with each vendor's employees, for
' binding to a selection screen. The constructor only stores the job number, user and company;
' GetVendorList then runs the private steps in a fixed order. Those steps are loading the job
' record, resolving missing job type and suburb IDs, querying and filtering vendors, and building
' the DataSet. Each step reads the fields the earlier steps filled. Every step returns an empty
' string on success or a message on failure, and the first message stops the chain.
Imports EasyServiceBusiness.UserData
Imports System.Data.SqlClient
Imports EasyBuildFinanceBusinessServices
Imports EasyServiceBusiness.JobData

Namespace VendorData
Public Class Allocation
    ''' <summary>
    ''' Suburb, job type code and post code are copied from the job record by GetJobRecord and are
    ''' only read by the ID lookups.
    ''' </summary>
    Private suburb As String
    Private jobType As String
    Private postCode As String
    Private mUserID As String
    ''' <summary>
    ''' Rebuilt by GetVendors on each run and read by GetEmployees, so it holds only vendors that
    ''' passed CheckVendorCertsOHS.
    ''' </summary>
    Private Vendors As List(Of Vendor)
    Private mID As Integer
    Public ReadOnly Property JobID() As Integer
        Get
            Return mID
        End Get
    End Property
    Private mJobTypeID As Integer
    Public ReadOnly Property JobTypeID() As Integer
        Get
            Return mJobTypeID
        End Get
    End Property

    Private mClientID As Integer
    Public ReadOnly Property ClientCompanyID() As Integer
        Get
            Return mClientID
        End Get
    End Property

    Private mCreated As Date
    Public ReadOnly Property CreatedDT() As Date
        Get
            Return mCreated
        End Get
    End Property
    Private mStateID As Integer
    Public ReadOnly Property StateID() As Integer
        Get
            Return mStateID
        End Get
    End Property
    ''' <summary>
    ''' Zero means unresolved; GetVendorList uses that to decide whether GetSuburbID must run.
    ''' </summary>
    Private mSuburbID As Integer
    Public ReadOnly Property SuburbID() As Integer
        Get
            Return mSuburbID
        End Get
    End Property
    Private mCompanyID As Integer
    Public Property CompanyID() As Integer
        Get
            Return mCompanyID
        End Get
        Set(ByVal value As Integer)
            mCompanyID = value
        End Set
    End Property

    ''' <summary>
    ''' Nothing is read from the database here; every job-derived property stays at its default
    ''' until GetVendorList has run.
    ''' </summary>
    Public Sub New(ByVal jobNumber As Integer, ByVal userID As String, ByVal companyID As Integer)
        mID = jobNumber
        mUserID = userID
        mCompanyID = companyID
    End Sub

    Public Function GetVendorList(ByRef bindingData As DataSet) As String
        Dim returnLog As String = ""

        Try
            ' Cleared first so a caller that gets a message back also gets Nothing rather than a
            ' stale DataSet.
            bindingData = Nothing
            returnLog = GetJobRecord()
            ' The job type lookup by code runs only when the job record loaded cleanly but carried
            ' no job type ID; a nonzero ID from the record is kept as is.
            If returnLog = "" And mJobTypeID = 0 Then returnLog = GetJobTypeID()
            If returnLog = "" And mSuburbID = 0 Then returnLog = GetSuburbID()
            ' Vendors are queried only once both IDs are known, since either lookup returns a
            ' message when its ID stays zero.
            If returnLog = "" Then returnLog = GetVendors()
            If returnLog = "" Then returnLog = GetEmployees(bindingData)
            Return returnLog
        Catch ex As Exception
            Return "Allocate Contractor: Error occurred getting the vendor list : " & ex.Message
        End Try
    End Function
    Private Function GetJobRecord() As String
        Try
            ' Any failure in loading the job is turned into a message, which stops the chain in
            ' GetVendorList.
            Dim eJ As New JobDetails(mID)
            eJ.Load()
            suburb = eJ.Suburb
            jobType = eJ.JobType
            postCode = eJ.PostCode

            mSuburbID = eJ.SuburbID
            mJobTypeID = eJ.JobTypeID
            mStateID = eJ.StateID
            mClientID = eJ.ClientCompanyID
            mCreated = eJ.JRCVD
            Return ""
        Catch ex As Exception
            Return "Allocate Contractor: Error occurred getting the job record! : " & ex.Message
        End Try
    End Function
    Private Function GetJobTypeID() As String
        Dim returnLog As String = ""

        Try
            ' Reset so that a failed or empty lookup leaves zero rather than an ID from an earlier
            ' call.
            mJobTypeID = 0
            Using eCN As New SqlConnection(DatabaseCore.EasyServiceConn)
                Using eCM As New SqlCommand("prSEL_MenuDALDEFENJobTypeByJobCode", eCN)
                    With eCM
                        .Connection.Open()
                        .CommandType = CommandType.StoredProcedure
                        .Parameters.AddWithValue("@JobCode", jobType)
                        ' ExecuteScalar gives Nothing when the procedure returns no rows, and
                        ' CInt(Nothing) is 0, so that case reaches the unknown job type message; a
                        ' DBNull value instead throws and is caught below.
                        mJobTypeID = CInt(.ExecuteScalar())
                        If (mJobTypeID = 0) Then returnLog = "Allocate Contractor: Unknown job type! Please allocate job manually"
                        Return returnLog
                    End With
                End Using
            End Using
        Catch ex As Exception
            Return "Allocate Contractor: Error occurred getting the Job Type ID! : " & ex.Message
        End Try
    End Function
    Private Function GetSuburbID() As String
        Dim returnLog As String = ""

        Try
            mSuburbID = 0
            Using eCN As New SqlConnection(DatabaseCore.EasyServiceConn)
                Using eCM As New SqlCommand("prSEL_MenuCountryStateCitySuburbByName", eCN)
                    With eCM
                        .CommandType = CommandType.StoredProcedure
                        .Connection.Open()
                        .Parameters.AddWithValue("@Name", suburb)
                        .Parameters.AddWithValue("@PostCode", postCode)
                        ' CloseConnection makes disposing the reader also close the connection.
                        Using eDR As SqlDataReader = .ExecuteReader(CommandBehavior.CloseConnection)
                            ' Each row overwrites the ID, so with several matches the last row
                            ' wins; rows with IDs 5 then 9 leave 9, and no rows leave 0.
                            While eDR.Read
                                mSuburbID = CInt(eDR("ID"))
                            End While
                            If (mSuburbID = 0) Then
                                returnLog = "Allocate Contractor: Unknown Suburb! This suburb needs to be added to EasyBuild. Please Allocate Job Manually."
                            End If
                            Return returnLog
                        End Using
                    End With
                End Using
            End Using
        Catch ex As Exception
            Return "Allocate Contractor: Error occurred getting the suburb ID! : " & ex.Message
        End Try
    End Function
    Private Function GetVendors() As String
        Dim returnLog As String = ""
        Dim vendorOK As Boolean

        Try
            ' A fresh list is made on each call so vendors from a previous run are never carried
            ' over.
            Vendors = New List(Of Vendor)
            Using eCN As New SqlConnection(DatabaseCore.EasyServiceConn)
                Using eCM As New SqlCommand("prSEL_DALDEFENVendorByJobTypeAndSuburb", eCN)
                    With eCM
                        .CommandType = CommandType.StoredProcedure
                        .Parameters.AddWithValue("@SuburbID", mSuburbID)
                        .Parameters.AddWithValue("@JobTypeID", mJobTypeID)
                        .Parameters.AddWithValue("@CompanyID", mCompanyID)
                        .Connection.Open()
                        Using eDR As SqlDataReader = .ExecuteReader(CommandBehavior.CloseConnection)
                            While eDR.Read
                                ' Each row triggers two further queries on separate connections
                                ' while this reader stays open; an exception from the check lands
                                ' in the Catch below and becomes a message.
                                vendorOK = Allocation.CheckVendorCertsOHS(CInt(eDR("VendorID")), CBool(eDR("BypassOHSCheck")))
                                If vendorOK Then
                                    Dim eV As New Vendor
                                    eV.ID = CInt(eDR("VendorID"))
                                    ' Null name or phone columns become empty strings, which
                                    ' GetEmployees relies on through BuildContactString.
                                    eV.Name = CStr(IIf(IsDBNull(eDR("Name")), String.Empty, eDR("Name")))
                                    eV.PhoneAfterHrs = CStr(IIf(IsDBNull(eDR("PhoneAfterHrs")), String.Empty, eDR("PhoneAfterHrs")))
                                    eV.Phone = CStr(IIf(IsDBNull(eDR("Phone")), String.Empty, eDR("Phone")))
                                    eV.Mobile = CStr(IIf(IsDBNull(eDR("Mobile")), String.Empty, eDR("Mobile")))
                                    Vendors.Add(eV)
                                End If
                            End While
                            Return returnLog
                        End Using
                    End With
                End Using
            End Using
        Catch ex As Exception
            Return "Allocate Contractor: Error occurred getting the contractors for this suburb and job type! : " & ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Returns True only when certificates have not expired and either bypassOHS is True or the
    ''' vendor has an inducted employee. For example, bypass True and not expired gives True, while
    ''' no bypass and no inducted employee gives False.
    ''' </summary>
    Public Shared Function CheckVendorCertsOHS(ByVal vendorID As Integer, ByVal bypassOHS As Boolean) As Boolean
        Dim oKInducted As Boolean = False
        Dim hasExpired As Boolean = False

        Try
            Using eCN As New SqlConnection(DatabaseCore.EasyServiceConn)
                Using eCM As New SqlCommand("prSEL_VendorCertExpired", eCN)
                    With eCM
                        .Connection.Open()
                        .CommandType = CommandType.StoredProcedure
                        .Parameters.AddWithValue("@VendorID", vendorID)
                        ' The expiry check is asked not to add a month, so the result compares
                        ' against expiry as it stands.
                        .Parameters.AddWithValue("@CheckExpiryAddMonth", False)
                        hasExpired = CBool(.ExecuteScalar)

                        ' Vendors flagged to bypass OHS skip the induction query and count as
                        ' inducted, leaving only the expiry result to decide.
                        If bypassOHS = False Then
                            ' The same command and open connection are reused, so the old
                            ' parameters must be cleared or the induction procedure would receive
                            ' @CheckExpiryAddMonth too.
                            .Parameters.Clear()
                            .CommandText = "prSEL_VendorCompanyInductedEmployeeExists"
                            .Parameters.AddWithValue("@VendorID", vendorID)
                            ' No row from the procedure gives Nothing, and CBool(Nothing) is
                            ' False, so the vendor is treated as having no inducted employee.
                            oKInducted = CBool(.ExecuteScalar)
                        Else
                            oKInducted = True
                        End If

                        Return (oKInducted And Not hasExpired)
                    End With
                End Using
            End Using

        Catch ex As Exception
            ' Errors go back to the caller rather than becoming a message; inside GetVendors they
            ' become the contractor lookup message.
            Throw ex
        End Try

    End Function

    Private Function GetEmployees(ByRef dataSource As DataSet) As String
        Dim vendorEmployeeSet As New DataSet
        Dim retVendors As DataTable = New DataTable
        Dim retEmployees As DataTable = New DataTable
        Dim dC As DataColumn
        Dim dR As DataRow

        Dim returnLog As String = ""

        Try
            ' Both tables are built by hand with fixed column names; the relation below depends on
            ' Vendors.ID and Employees.VendorID being Int32.
            dC = New DataColumn("ID", Type.GetType("System.Int32"))
            retVendors.Columns.Add(dC)
            dC = New DataColumn("Vendor", Type.GetType("System.String"))
            retVendors.Columns.Add(dC)

            dC = New DataColumn("ID", Type.GetType("System.Int32"))
            retEmployees.Columns.Add(dC)
            dC = New DataColumn("VendorID", Type.GetType("System.Int32"))
            retEmployees.Columns.Add(dC)
            dC = New DataColumn("Employee", Type.GetType("System.String"))
            retEmployees.Columns.Add(dC)

            retVendors.TableName = "Vendors"
            retEmployees.TableName = "Employees"

            ' With no vendors the result still has both tables and the relation, just with no
            ' rows.
            For Each eV As Vendor In Vendors
                dR = retVendors.NewRow
                dR("ID") = eV.ID
                dR("Vendor") = eV.BuildContactString()
                retVendors.Rows.Add(dR)
                ' Employees are fetched per vendor, one lookup per vendor in the list.
                Dim eVU As New VendorUsers(eV.ID)
                For Each eEU As AdminUser In eVU.GetEmployeeList()
                    dR = retEmployees.NewRow()
                    dR("ID") = eEU.ID
                    dR("VendorID") = eV.ID
                    ' Mobile is preferred over phone: first name "A", last name "B", empty mobile
                    ' and phone "1" gives "A B (1)"; with both empty it is just "A B".
                    If eEU.Mobile = String.Empty And eEU.Phone = String.Empty Then
                        dR("Employee") = eEU.FirstName & " " & eEU.LastName
                    ElseIf eEU.Mobile = String.Empty Then
                        dR("Employee") = eEU.FirstName & " " & eEU.LastName & " (" & eEU.Phone & ")"
                    Else
                        dR("Employee") = eEU.FirstName & " " & eEU.LastName & " (" & eEU.Mobile & ")"
                    End If
                    retEmployees.Rows.Add(dR)
                Next
            Next

            vendorEmployeeSet.Tables.Add(retVendors)
            vendorEmployeeSet.Tables.Add(retEmployees)

            ' Adding the relation also puts a unique constraint on Vendors.ID, so a vendor listed
            ' twice makes this throw and the method returns the compile error message.
            vendorEmployeeSet.Relations.Add("VendorEmployees", _
                                 vendorEmployeeSet.Tables("Vendors").Columns("ID"), _
                                 vendorEmployeeSet.Tables("Employees").Columns("VendorID"))

            ' The DataSet is handed back only after the relation is in place, so the caller never
            ' sees a half-built set.
            dataSource = vendorEmployeeSet

            Return returnLog
        Catch ex As Exception
            Return "Allocate Contractor: Error occurred compiling the Vendor and Employee data set : " & ex.Message
        End Try
    End Function
End Class
End Namespace
