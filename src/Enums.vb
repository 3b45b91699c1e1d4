''' <summary>
''' Holds the program's shared constants: fixed record IDs, format strings passed to String.Format
''' for notes, SMS and email, URL templates, KPI thresholds, and integer-backed enums for statuses,
''' permissions, modes and completion results. Nested classes group the defaults used when creating
''' jobs and the message templates for reallocation, payments, SMS and email. Every member is a
''' Const or an enum, so each value is copied into callers at compile time. Several enums reuse a
''' name with a different number (WIP, Registered, Cancelled), so an integer taken from one enum
''' does not carry its meaning into another. Functions reads the URL templates and PasswordStrength
''' from here.
''' </summary>
Public Class Enums

	' *****************************************************************************************
	' LEGACY ENUMS SHOULD GO HERE

	' *****************************************************************************************

	Public Const ZaldenixCompanyID As Integer = 66

	''' <summary>
	''' Literal record IDs. Because each is a Const, its value is copied into callers at compile
	''' time, so changing one requires rebuilding every assembly that uses it.
	''' </summary>
	Public Const JALREBEX_Client As Integer = 314
	Public Const JALREBEX_GeneralClient As Integer = 44

	Public Const SYNOTIA_GeneralClient As Integer = 41

	Public Const DALDEFENDirect_Client As Integer = 278

	Public Const Zaldenix_VendorID As Integer = 12171

	Public Const EasyServiceiPadUserID As Integer = 1753

#Region "Users and Shop Details"
	Public Const SystemUserName As String = "System"
#End Region

#Region "Audit Notes"
	''' <summary>
	''' Literal text for a missing value in the audit formats. For example,
	''' String.Format(VendorAuditNote, "Status", NoValue, "Held") gives "Status Changed From no
	''' value To Held".
	''' </summary>
	Public Const NoValue As String = "no value"
	Public Const VendorAuditNote As String = "{0} Changed From {1} To {2}"
#End Region

#Region "Job Notes"
	''' <summary>
	''' Takes four placeholders, for example String.Format(JobDetailsNoteText, "Admin", "ETA",
	''' "9am", "11am") gives "Admin changed ETA from 9am to 11am." The template already ends with
	''' its own full stop.
	''' </summary>
	Public Const JobDetailsNoteText As String = "{0} changed {1} from {2} to {3}."
	''' <summary>
	''' Takes two placeholders and has no closing full stop, unlike the job details note above.
	''' </summary>
	Public Const DeleteAttachmentNoteTest As String = "{0} deleted attachment {1}"
#End Region

#Region "Job types"
	''' <summary>
	''' Job-page templates for three environments, where {0} takes the job ID.
	''' Functions.GetEasyBuildURL chooses between the test and live templates using its debugging
	''' flag.
	''' </summary>
	Public Const EasyBuildDevURL As String = "http://easybuilddev.example/Job/JobDetails.aspx?ID={0}"
	Public Const EasyBuildTestURL As String = "http://easybuildtest.example/Job/JobDetails.aspx?ID={0}"
	Public Const EasyBuildJobURL As String = "http://easybuild.example/Job/JobDetails.aspx?ID={0}"

	Public Const CancelJcCode As String = "CANCEL"
#End Region

	''' <summary>
	''' Raw HTML with doubled quotes, which is VB's escape for a quote inside a string literal. It
	''' only renders as red bold text where it is written out without HTML encoding.
	''' </summary>
	Public Const NoAccessMessage As String = "<font color=""red""><b>You do not have access to view this page! Please see IT.</b></font>"

#Region "KPI Constants"
	Public Const VendorKPITrendBuffer As Integer = 10

	''' <summary>
	''' The 60 and 90 values here line up with the Arrival60Mins and Arrival90Mins members of KPIs
	''' further down.
	''' </summary>
	Public Const VendorArrivalTimeKPI As Integer = 60

	Public Const GHRArrivalTimeKPI As Integer = 60
	Public Const GHRSecondArrivalTimeKPI As Integer = 90

	Public Const GHRDispatchTimeKPI As Integer = 2

	Public Const VendorCompletionCodeKPI As String = "EHFR"
#End Region

#Region "Glass Items"
       ''' <summary>
       ''' Text names for the three call-out fee items. The after-hours and public-holiday variants
       ''' also have numeric members in GlassItemType.
       ''' </summary>
       Public Const ZaldenixCalloutFeeName As String = "Zaldenix Call Out Fee"
       Public Const ZaldenixCalloutAfterHoursFeeName As String = "Zaldenix Call Out Fee After Hours"
       Public Const ZaldenixCalloutPublicHolidaysFeeName As String = "Zaldenix Call Out Fee Public Holidays"
#End Region

#Region "Enumerations"
	''' <summary>
	''' These IDs are fixed, run from 1 to 80 without gaps and are grouped loosely by screen. Add new
	''' permissions at the end rather than renumbering.
	''' </summary>
	Public Enum UserPermissions As Integer
		Access_Job_List_Screen = 1
		View_Management_On_Call = 2
		Search = 3
		Allocate_Contractor = 4
		Ability_View_Job_EasyBuild = 5
		Ability_View_Job_Details = 6
		Send_SMS = 7
		Progress_Job = 8
		Complete_Job = 9
		View_Completed_Jobs = 10
		Invoice_Job = 11
		Create_New_Invoice = 12
		View_Invoiced_Jobs = 13
		View_Lost_Jobs = 14
		Change_Lost_Job_To_Complete = 15
		Enable_Disable_Auto_Refresh = 16
		Access_Job_Details_Screen = 17
		Update_ETA = 18
		Update_Comments = 19
		Access_Notes_Tab = 20
		Send_Email = 21
		Add_Note = 22
		Edit_Note = 23
		Access_Attachments_Tab = 24
		Add_New_Attachment = 25
		Download_Attachment = 26
		Access_Quotes_Tab = 27
		Change_Contractor_Allocation = 28
		Edit_Quote = 29
		Access_Price_Tab = 30
		Change_Job_Amount = 31
		Resolve_Job = 32
		Access_Invoice_List = 33
		Open_Invoice = 34
		Edit_Invoice = 35
		Export_Invoice = 36
		Print_Invoice = 37
		Remove_Job_From_Invoice = 38
		Access_Job_Export_Screen = 39
		Access_Reports_Screen = 40
		Access_Admin_Dashboard = 41
		Access_User_Admin = 42
		Add_New_User = 43
		Edit_User = 44
		Alter_User_Permissions = 45
		View_User_Permission_Audit = 46
		Access_Contractor_Admin = 47
		Edit_Vendor_Availability = 48
		Edit_Employee_Availabilty = 49
		Access_JobType_Admin = 50
		Edit_JobTypes = 51
		Add_New_JobTypes = 52
		Access_Contractor_Allocation_Admin = 53
		Add_New_Contractor_Alloc = 54
		ReOrder_Contractor_Alloc = 55
		Remove_Contractor_Alloc = 56
		Access_User_Script_Admin = 57
		Add_New_Script = 58
		Edit_Script = 59
		Edit_Script_Steps = 60
		Delete_Attachment = 61
		Internal_Notes = 62
		Override_ETA_Selection_Defaults = 63
		Access_ETA_Admin = 64
		Edit_ETA_Admin = 65

		''' <summary>
		''' The blank lines only group later additions; the numbering continues unbroken from 65.
		''' </summary>
		Create_Job_Type_Group = 66

		Create_New_Job = 67
		Edit_Job_Details = 68
		Change_Notes_External = 69
		Access_Contractor_Tab = 70
		View_Contractor_Price = 71
		Take_Payments = 72
		Toggle_Quote_Acceptance = 73
		Access_CreditCardTransactions = 74

		Access_TimeslotAdmin = 75
		Access_SetPriceAdmin = 76
		Access_QuoteInclusionsAdmin = 77

		Access_KPIAdmin = 78
		Access_KPIDashboard = 79

		''' <summary>
		''' The highest ID, so under the rule in the summary a new permission would take 81.
		''' </summary>
		View_Scheduled_Jobs = 80

	End Enum

	''' <summary>
	''' Six section headings numbered 1-6. No member of UserPermissions refers to them, so this enum
	''' does not say which header a permission falls under.
	''' </summary>
	Public Enum UserPermissionHeaders As Integer
		JobList = 1
		JobDetails = 2
		Invoice = 3
		JobExport = 4
		Reports = 5
		Administration = 6
	End Enum

       Public Enum Application As Integer
           EasyLink = 1
           EasyBuild = 2
           EasyBuildContractor = 3
           CustomerWebInterface = 4
           EasyService = 5
       End Enum

	''' <summary>
	''' Starts at 0, so an unassigned UserDetailsMode variable or field reads as User.
	''' </summary>
	Public Enum UserDetailsMode As Integer
		User = 0
		Admin = 1
		NewUser = 2
           ForgottenPassword = 3
       End Enum

	Public Enum JobStatus As Integer '  *** ADD NEW STATUS ID TO BASIC CODE ** IMPORTANT  -  ScheduledJobListColumns, JobListColumns, ScheduledJobs.aspx
		''' <summary>
		''' Contiguous 1-21. JobListModes reuses most of these numbers, so a status can be cast to a
		''' list mode for the statuses both define; for example, Held is 13 in each.
		''' </summary>
		WIP = 1
		Completed = 2
		Invoiced = 3
		Lost = 4
		Registered = 5
		AwaitingQuote = 6
		ReceivedQuote = 7
		ProvidedQuote = 8
		Scheduled = 9
		Arrived = 10
		''' <summary>
		''' Has the same number as JobListModes.ScheduledWIP under a different name. Likewise, 12
		''' below matches JobListModes.Calendar.
		''' </summary>
		WIPScheduled = 11
		ByDayTimeslot = 12
		Held = 13
		Enroute = 14
		AwaitingTest = 15
		''' <summary>
		''' Shares the number 16 with JobListModes.ConfirmInvoice.
		''' </summary>
		InvoiceConfirmed = 16
		ApprovalRequired = 17
		QuoteRequired = 18
		CallOutFeeOwed = 19
		DangersFound = 20
		QuoteNeededDecision = 21
	End Enum

	''' <summary>
	''' Numbered separately from JobStatus: Registered is 1 here but 5 there, and WIP is 6 here but
	''' 1 there. An integer from one enum therefore reads as a different status in the other.
	''' </summary>
	Public Enum EasyBuildJobStatus As Integer
		Registered = 1
		TenderWithEstimator = 2
		QuoteSubmitted = 3
		Lost = 4
		Held = 5
		WIP = 6
		OnGoingHire = 7
		Completed = 8
		Invoiced = 9
		ReadyToQuote = 10
	End Enum

	Public Enum JobListControls As Integer
		Emergency = 1
		Scheduled = 2
		Calendar = 3
	End Enum

	''' <summary>
	''' Search is 0, so a default JobListModes value means search. The other low values copy
	''' JobStatus numbers, and 14, 15 and 17 have no mode.
	''' </summary>
	Public Enum JobListModes
		Search = 0
		WIP = 1
		Completed = 2
		Invoiced = 3
		Lost = 4
		Registered = 5
		AwaitingQuote = 6
		ReceivedQuote = 7
		ProvidedQuote = 8
		Scheduled = 9
		Arrived = 10
		ScheduledWIP = 11
		Calendar = 12
		Held = 13
           ConfirmInvoice = 16
           QuoteRequired = 18

           ''' <summary>
           ''' Set to 103 and 104, well above the status range, so these calendar views never share
           ''' a number with a JobStatus member.
           ''' </summary>
           CalendarByTimeslot = 103
		CalendarByDay = 104

           ''' <summary>
           ''' Declared after the calendar modes but valued 19, matching JobStatus.CallOutFeeOwed.
           ''' Declaration order has no effect on enum values.
           ''' </summary>
           CallOutFeeOwed = 19
	End Enum

	''' <summary>
	''' Sparse IDs: 1-9, 17, 30, 31, 33, 39, 42, 43 and 45-49. Every member has an explicit value,
	''' so inserting one never shifts another.
	''' </summary>
	Public Enum JobNoteTypes
		ETA_Change = 1
		Price_Change = 2
		Call_Script = 3
		General_Internal = 4
		Document = 5
		Internal_Email_Sent = 6
		Note_Access_Change = 7
		Cost_Change = 8
		Lost_Reason = 9
		Email_Sent = 17
		Data_Change = 30
           General = 31

           Status_Change = 33
           SMS_Sent = 39

           Dangers_On_Site = 42
           Recommendations = 43

		Additional_Comments = 45

		Task_Items = 46

           Excess_Payment_Type = 47

		OHS_Note = 48

		Asbestos_Note = 49
	End Enum

	''' <summary>
	''' Has a single member, 77, a number that none of the JobNoteTypes members use.
	''' </summary>
	Public Enum EasyBuildJobNoteType
           GlassDetails = 77
       End Enum

       Public Enum MenuItemType As Integer
		HyperLink = 1
		ActionButton = 2
	End Enum

	''' <summary>
	''' Sparse, with 1, 4, 11 and 12 absent. The ByID and ByClient members are separate entries from
	''' their plain counterparts, for example Salutation is 10 and SalutationByID is 20.
	''' </summary>
	Public Enum DropdownType As Integer
		ExistingInvoice = 2
		JobNotes = 3
		StreetType = 5
		Country = 6
		CountryState = 7
		CountryStateCity = 8
		CountryStateCitySuburb = 9
		Salutation = 10
		User = 13
		JobType = 14
		SuburbPostcodeByState = 15
		ClientCompany = 16
           JobTypeByClient = 17
           JobTypeGroup = 18
		CountryStateCitySuburbByState = 19
		SalutationByID = 20
           StreetTypeByID = 21
           JobTypeGroupByClient = 22
           AttachmentType = 23
           GlassItem = 24
           GlassRecommendation = 25
           GlassRepairType = 26
           GlassTaskType = 27
           PaymentType = 28
       End Enum

	Public Enum PageTypes As Integer
		JobList = 1
		InvoiceList = 2
		InvoiceJobList = 3
		JobExport = 4
		JobDocs = 5
		Admin = 6
		AdminDetails = 7
		JobReport = 8
		SMS = 9
		UserDetails = 10
		ScriptStep = 11
		Dashboard = 12
		MyDetails = 13
	End Enum

	Public Enum ContactType As Integer
		City = 1
		Suburb = 2
	End Enum

	''' <summary>
	''' Numbered differently from ARPaymentPayMethod further down: credit card is 4 here but CCard
	''' is 1 there, while cheque is 2 in both.
	''' </summary>
	Public Enum PaymentType As Integer
		Cash = 1
		Cheque = 2
		DirectDebit = 3
		CreditCard = 4
	End Enum

       ''' <summary>
       ''' Starts at 5; only these three item numbers have names.
       ''' </summary>
       Public Enum GlassItemType As Integer
           AfterHours = 5

           PublicHolidays = 6

           MultiplesDiscount = 7
       End Enum

	''' <summary>
	''' These are the values returned by Functions.RatePassword. Anything under four characters gets
	''' 0; otherwise the score is 1 plus one for each criterion met, reaching 6 when all five apply.
	''' </summary>
	Public Enum PasswordStrength As Integer
		ReallyAwful = 0
		Bad = 1
		GettingThere = 2
		OK = 3
		Good = 4
		Great = 5
		AsGoodAsItGets = 6
	End Enum

	Public Enum PriceTypes As Integer
		InHours = 1
		OutHours = 2
		PublicHoliday = 3
	End Enum

	''' <summary>
	''' Eight members numbered 1-8, one per state or territory.
	''' </summary>
	Public Enum States As Integer
		Vic = 1
		NSW = 2
		Qld = 3
		WA = 4
		SA = 5
		NT = 6
		ACT = 7
		Tas = 8
	End Enum
#End Region

#Region "Enumerations - New Job Creatoin"
	''' <summary>
	''' Default field values for a new job record. Most are literal IDs, while the status members
	''' are taken from the enums above, so they follow those enums' numbering.
	''' </summary>
	Public Class NewJobConsts

#Region "JobTable Constants"
		Public Const DivisionID As Integer = 23

           ''' <summary>
           ''' This is EasyBuildJobStatus.WIP, which is 6, not JobStatus.WIP, which is 1. An enum
           ''' member widens to Integer, so it is a valid constant expression here.
           ''' </summary>
           Public Const StatusID As Integer = EasyBuildJobStatus.WIP

		Public Const ScopeID As Integer = 39

		Public Const ProductTypeID As Integer = 3                      ' 1 = Building, 2 = Contents, 3 = Mixed

		Public Const CoverTypeID As Integer = 3                        ' 1 = Underinsured, 2 = Uninsured, 3 = Insured 

		Public Const BuildingTypeID As Integer = 4

		Public Const ExcessStatusID As Integer = 2

		Public Const ExcessAmount As Integer = 0

		Public Const OriginatorID As Integer = 6                       '   resolve is originator 6

		Public Const ManagerID As Integer = 58

		Public Const ScheduledCoodinator As Integer = 0

		Public Const CountryID As Integer = 1

		Public Const CoOrdinatorID As Integer = 0

		Public Const EstimatorID As Integer = 0

           Public Const EstimatorAdminID As Integer = 0

           Public Const OpportunityOwnerID As Integer = 0

           ''' <summary>
           ''' Supervisor IDs, one per client prefix. The value 1077 also appears as AddedByDefault
           ''' below.
           ''' </summary>
           Public Const SupervisorID_JALREBEX As Integer = 494

		Public Const SupervisorID_DALDEFENDirect As Integer = 515

           Public Const SupervisorID_GHR As Integer = 1077

           Public Const InheritedFromID As Integer = 0

           Public Const AddedByDefault As Integer = 1077

           Public Const InsuranceContactID As Integer = 842

		Public Const QuotedRange As Integer = 0

		Public Const TurnoverDay As Integer = 0

		Public Const KeyContact As Integer = 1

		Public Const TypeID As Integer = 13
#End Region

		''' <summary>
		''' Takes JobStatus.WIP, which is 1, whereas StatusID above is 6 from EasyBuildJobStatus, so
		''' the two WIP constants are not interchangeable.
		''' </summary>
		Public Const Status_DALDEFEN_WIP As Integer = JobStatus.WIP  '01/07/2012 - DALDEFEN Direct job - status = WIP, UI-Support, ClientName / models / make / VIN / registration
		''' <summary>
		''' Takes EasyBuildJobStatus.Registered, which is 1.
		''' </summary>
		Public Const StatusID_Registered As Integer = EasyBuildJobStatus.Registered          '  quoted range and all that other stuff
		''' <summary>
		''' Four placeholders filled in order: date, time, user, then description.
		''' </summary>
		Public Const NoteText As String = "Job created on {0} at {1} by {2}. Description: {3}"
		Public Const DirectWorksClientContact As Integer = 1163
	End Class
#End Region

#Region "Scheduled Job Creation"
	Public Class ScheduledJobConsts
		' ******* THINK CAREFULLY ABOUT CHANGING THESE AS OTHER SYSTEMS MAY RELY ON THEM SUCH AS GHR JOB COMPLETION NOTE
		Public Const CompleteOriginalJobNote As String = "A new scheduled works job, {0}, has been created for this job to manage the indicated recommendations"
           Public Const CreateNewBasedOnJobNote As String = "Scheduled Direct Works job based upon {0}"
           ''' <summary>
           ''' Like the note above, it takes a single placeholder for the originating job.
           ''' </summary>
           Public Const CreateNewCopyJobNote As String = "Scheduled job to manage recommendations from job {0}"

		Public Const RequestQuoteEmailSubject As String = "QUOTE - {0} - {1} - {2}"    '       "QUOTE - CompanyName - Address - Description"
           ''' <summary>
           ''' A one-placeholder fallback for the subject above that carries only the description.
           ''' </summary>
           Public Const RequestQuoteEmailSubjectFailover As String = "QUOTE - {0}"    '       "QUOTE - Description"

		' *** CHANGES MUST BE REFLECTED IN ScheduledJobManager.cs SENDQUOTE TO SUPPLIER
		Public Const RequestQuoteEmailTemplate As String = "Hi {0}," + vbCrLf + _
														vbCrLf + _
														"Please provide quotation for follow on work at {1}" + vbCrLf + _
														vbCrLf + _
														"Job: {2}" + vbCrLf + _
														"Job Type: {3}" + vbCrLf + _
														"Recommendations: {4}" + vbCrLf + _
														vbCrLf + _
														"Thanks"

           ''' <summary>
           ''' Two placeholders joined by a spaced hyphen.
           ''' </summary>
           Public Const CustomerEmailSubject As String = "{0} - {1}"
	End Class
#End Region

#Region "Scheduled Job Enumerations"
	Public Enum ScheduledJobPriceType As Integer
		VendorQuote = 1
		TimeAndMaterials = 2
		SetPrice = 3
	End Enum

	''' <summary>
	''' Zero-based and contiguous 0-12, unlike most enums here, which start at 1.
	''' </summary>
	Public Enum ScheduledJobListColumns As Integer
		JobID = 0
		Job_No = 1
		Appointment = 2
		Registered = 3
		QuoteRequested = 4
		QuoteReceived = 5
		QuoteProvided = 6
		Caller = 7
		Status = 8
		Contractor = 9
		Quote = 10
		Scope = 11
           NextStatus = 12
       End Enum
#End Region

#Region "Easy Link Enumerations"
	Public Enum JobCreationSource As Integer
		JALREBEX_Pump = 1
		EasyLinkWizard = 2
		ReallocateTradeWizard = 3
		EasyLinkWizardCopy = 4
		EasyLinkCompleteAutoCreate = 5
		EasyLinkPlusCompleteAutoCreate = 6
		JobDetailsCopyJob = 7
           EasyServiceIAGEmailImporter = 8
	End Enum

	Public Enum AllocationCompletionState As Integer
		Allocated = 1
		Cancelled = 2
		NoAvailableVendors = 3
		IsError = 4
	End Enum


	''' <summary>
	''' Zero is ExactMatchAddress9, so an unassigned value reads as a full address match.
	''' UnableToDetermine, at 12, is the last code.
	''' </summary>
	Public Enum PaymentGatewayAVSCode As Integer
		ExactMatchAddress9 = 0
		ExactMatchAddress5 = 1
		ServiceNotSupported = 2
		IssuerDoesNotParticipate = 3
		AddressMatchOnly = 4
		Postcode9MatchOnly = 5
		Postcode5MatchOnly = 6
		IssuerSystemUnavailable = 7
		AddressUnavailable = 8
		AddressNotProvided = 9
		AddressNotMatched = 10
		AVSNotRequested = 11
		UnableToDetermine = 12
	End Enum

	''' <summary>
	''' Follows the same pattern: 0 is ExactCodeMatch, and UnableToDetermine closes the list at 5.
	''' </summary>
	Public Enum PaymentGatewayCSCCode As Integer
		ExactCodeMatch = 0
		MerchantCSCNotPresent = 1
		CodeNotProcessed = 2
		CardIssuerNotRegistered = 3
		CodeInvalid = 4
		UnableToDetermine = 5
	End Enum

	''' <summary>
	''' TransactionSuccessful is 0, so a variable that was never given a gateway code reads as
	''' success. The codes run without gaps up to UnableToDetermine at 24.
	''' </summary>
	Public Enum PaymentGatewayResponseCode As Integer
		TransactionSuccessful = 0
		TransactionDeclined = 1
		BankDeclined = 2
		NoBankReply = 3
		ExpiredCard = 4
		InsufficientFunds = 5
		ErrorCommunicatingBank = 6
		PaymentServerError = 7
		TransactionTypeNotSupported = 8
		BankDeclinedDoNotContact = 9
		TransactionAborted = 10
		TransactionDeclinedContactBank = 11
		TransactionCancelled = 12
		DeferredTransactionWaiting = 13
		ThreeDSecureAuthFailed = 14
		CSCVerificationFail = 15
		ShoppingTransactionLocked = 16
		CardholderNotEnrolledAuthScheme = 17
		TransactionBeingProcessed = 18
		TransactionNotProcessedRetryLimit = 19
		DuplicateSessionID = 20
		AddressVerificationFail = 21
		CSCFail = 22
		AddressAndCSCFail = 23
		UnableToDetermine = 24
	End Enum

	Public Enum QuoteGridMode As Integer
		Accepted = 1
		Declined = 2
	End Enum

	Public Enum QuoteItemType As Integer
		OriginalCallout = 1
		Labour = 2
           Materials = 3
           SetPriceProduct = 4
           ContractorQuotedPrice = 5
           Admin = 6
           GlassQuotedPrice = 7
       End Enum

	Public Enum QuoteIntegrationMode As Integer
		Add = 1
		Revert = 2
	End Enum

#End Region

#Region "Job List Enumerations"
	Public Enum JobListAutoRefresh As Integer
		StopIt = 1
		ResumeIt = 2
		StartIt = 3
	End Enum

	''' <summary>
	''' Zero-based 0-11. Selector takes 0 and JobID takes 1, one place later than
	''' ScheduledJobListColumns, where JobID is 0.
	''' </summary>
	Public Enum JobListColumns As Integer
		Selector = 0
		JobID = 1
		JobNo = 2
		CreateTime = 3
		Caller = 4
		JobData = 5
		Contractor = 6
		Documents = 7
		SMS = 8
           NextStatus = 9
           Status = 10
           StatusType = 11
       End Enum

	''' <summary>
	''' Sparse IDs 20, 22 and 36-40, each set explicitly so that no value shifts.
	''' </summary>
	Public Enum LostJobReasons As Integer
		UsedOwnContractor = 20
		JobCancelled = 22
           UnsuccessfulPrice = 36
           UnsuccessfulTimeframe = 37
           UnsuccessfulQuality = 38
           UnableToMeetRequirements = 39
           CallOutOnly = 40
       End Enum

	''' <summary>
	''' Zero-based, so an unset value reads as Scheduled.
	''' </summary>
	Public Enum KPIWorkType As Integer
		Scheduled = 0
		Emergency = 1
		Both = 2
	End Enum

	''' <summary>
	''' Declaration order differs from value order: the JobCount_ members, 71-74, sit between 8 and
	''' 9. [Enum].GetValues returns members sorted by value, so 1-11 come before 71-74.
	''' </summary>
	Public Enum KPIs As Integer
		FullRepairRate = 1
		Arrival60Mins = 2
		Arrival90Mins = 3
		DirectWorksRatio = 4
		EmergencyDirectWorks = 5
		NonEmergencyDirectWorks = 6
		JobCount_All = 7
		DispatchTime = 8
		JobCount_Emerg_Arrived = 71
		JobCount_Emerg_Dispatched = 72
		JobCount_Emerg_All = 73
		JobCount_Sched_All = 74
		EmergencyFirstVisitJobs = 9
		PlannedFirstVisitJobs = 10
		SpendFacilities = 11
	End Enum

#End Region

#Region "Easy Link Approval Wizard Enumerations"
	''' <summary>
	''' Cancelled is 3 here and in NewJobWizardCompletionState and DispatchedWizardCompletionState,
	''' but 4 in the approval and change-status enums. A completion code is therefore only
	''' comparable within its own enum.
	''' </summary>
	Public Enum GenericWizardCompletionState
		FinishedSuccessfully = 1
		FinishedWithError = 2
		Cancelled = 3
		FatalError = 4
	End Enum

	Public Enum ApprovalWizardCompletionState
		FinishedSuccessfullyApproved = 1
		FinishedSuccessfullyNotApproved = 2
		FinishedWithError = 3
		Cancelled = 4
		FatalError = 5
	End Enum

	Public Enum ChangeStatusWizardCompletionState
		FinishedSuccessfullyStatus1 = 1
		FinishedSuccessfullyStatus2 = 2
		FinishedWithError = 3
		Cancelled = 4
		FatalError = 5
	End Enum
#End Region

#Region "Easy Link EasyBuild Connect Wizard Enumerations"
	Public Enum NewJobWizardCompletionState
		FinishJobCreated = 1
		FinishWithError = 2
		Cancelled = 3
	End Enum
#End Region

#Region "Easy Link Dispatched Job Wizard Enumerations"
	Public Enum DispatchedWizardCompletionState
		FinishedSuccessfully = 1
		FinishedWithError = 2
		Cancelled = 3
		FatalError = 4
	End Enum
#End Region

#Region "Easy Link Digital Reciept Enumerations"
	''' <summary>
	''' Successful is 0 and FatalError is 13, while 1-12 name the individual failure cases.
	''' </summary>
	Public Enum DigitalReceiptCompletionState
		Successful = 0
		UnSuccessful = 1
		DRAlreadyProcessed = 2
		InSecure = 3
		InValidCommand = 4
		InValidMerchant = 5
		InValidOrderRef = 6
		InValidAmount = 7
		InValidTransRef = 8
		InValidVersion = 9
		WrongJob = 10
		QueryDRLookupFail = 11
		QueryDRMultipleFail = 12

		FatalError = 13
	End Enum

	Public Enum AdditionalPaymentCompleteState
		''' <summary>
		''' Here zero is IsError, the reverse of VPCTransactionDetailCompleteState, where 0 is OK.
		''' An unset value therefore means error in one enum and success in the other.
		''' </summary>
		IsError = 0
		Cancel = 1
		Accept = 2
		Decline = 3
	End Enum

	Public Enum VPCTransactionDetailCompleteState
		OK = 0
		Accept = 1
		Retry = 2
		CancelJob = 3
		IsError = 4
		CompleteJob = 5
	End Enum

	Public Enum TransactionGridMode
		Job = 1
		Search = 2
		DateRange = 3
	End Enum

#End Region

#Region "Easy Link Contractor Admin Enumerations"
	Public Enum VendorPerformanceTrend As Integer
		Upwards = 1
		Downwards = 2
		NoChange = 3
	End Enum

	Public Enum JobTypeAdminObject As Integer
		JobType = 1
		Group = 2
	End Enum

	Public Enum VendorKPIs As Integer
		ArrivalTime = 1
		RepairRate = 2
	End Enum

#End Region

#Region "General Tables Enumerations"
	Public Enum ARPaymentPayMethod As Integer
		CCard = 1
		Chq = 2
		Eft = 3
	End Enum

	Public Enum JobAttachmentTypes As Integer
		JobSheet = 1
		Other = 2
		Quote = 3
		Scope = 4
		Photos = 5
		Diagrams = 6
		JobRiskManagementPlan = 7
		Warranty = 8
		OriginatingEmailText = 9
	End Enum

#End Region

#Region "Calendar View Enums"
	Public Enum JobCalendarDisplayMode As Integer
		Calendar = 1
		JobList = 2
	End Enum
#End Region

#Region "Easy Service App Enumerations"
	''' <summary>
	''' By name, 1-3 are outcomes, 4-8 are errors and 9 is cancellation; any range check such as 4
	''' to 8 for errors depends on that grouping.
	''' </summary>
	Public Enum JobCompletionState As Integer
		Completed = 1
		CompletedWithMaterials = 2
		ReAllocated = 3
		ErrorExternalInterface = 4
		ErrorSaveComplete = 5
		ErrorSaveOther = 6
		ErrorGeneral = 7
		ErrorScheduledSaveComplete = 8
		Cancelled = 9
	End Enum

	Public Enum ReAllocateWizardCompletionState
		ReAllocated = 1
		Cancelled = 2
		IsError = 3
	End Enum

	Public Enum JobRelationshipTypes As Integer
		ReAllocatedTrade = 1
		FollowOnScheduledWork = 2
	End Enum
#End Region

       ''' <summary>
       ''' Lower numbers are more critical, running from Critical at 1 to NonCritical at 3.
       ''' </summary>
       Public Enum MenuDALDEFENPriority As Integer
           Critical = 1
           SemiCritical = 2
           NonCritical = 3
       End Enum

       ''' <summary>
       ''' Starts at 4 and runs to 6.
       ''' </summary>
       Public Enum JobPriority As Integer
           Estimated = 4
           Urgent = 5
           Arrange = 6
       End Enum

       ''' <summary>
       ''' DALDEFENJobView.WorkTypeID: 1 is the default emergency work type and 2 is scheduled.
       ''' </summary>
       Public Enum WorkType As Integer
           WaitAndSee = 3
           CallOutOnly = 4
       End Enum

       Public Enum ExcessStatusTypeID As Integer
           ExcessCollected = 1
           ''' <summary>
           ''' Bound to NewJobConsts.ExcessStatusID, which is 2, so changing that constant changes
           ''' this member as well.
           ''' </summary>
           NotRequired = NewJobConsts.ExcessStatusID
       End Enum

       Public Enum DivisionTypeID As Integer
           ''' <summary>
           ''' Takes its value from NewJobConsts.DivisionID, which is 23, so the two always agree.
           ''' </summary>
           ServiceAndMultiTrade = NewJobConsts.DivisionID
       End Enum

       Public Enum UserPermissionAction As Integer
           Add = 1
           Remove = 2
       End Enum

       Public Class ReallocateTradeConsts
           ''' <summary>
           ''' Each reallocation note takes one placeholder, a job reference.
           ''' </summary>
           Public Const ReallocateTradeNoteText As String = "Job created via re-allocate trade process. Parent job: {0}"
           Public Const ReallocateJC_Code As String = "Reallocate"

           Public Const ReallocationNoteText As String = "Job re-allocated to a different trade. Re-allocation Job: {0}"

           Public Const CompleteOriginalJobNote As String = "Re-allocated trade job. This job was automatically completed when the re-allocation job {0} was completed."

           ''' <summary>
           ''' Two placeholders: {0} is the completion code and {1} is the parent job.
           ''' </summary>
           Public Const CompleteReallocationJobNote As String = "Re-allocation job. This job was completed with the code of {0} which was applied to the parent job {1}."
       End Class

       Public Class PaymentsConsts
           ''' <summary>
           ''' One placeholder, which takes the receipt number.
           ''' </summary>
           Public Const PaymentReceivedNote As String = "Credit Card Payment accepted. Receipt No: {0}"
       End Class

       Public Class SMSConsts
           ''' <summary>
           ''' Five placeholders over four lines separated by CR-LF, with {3} after "Job No". Phone
           ''' and ETA below end with their own CR-LF so they can be joined as whole lines, while
           ''' CallerName starts with " - " so it sits after other text on the same line.
           ''' </summary>
           Public Const Notification As String = "{0}" + vbCrLf + "{1}." + vbCrLf + "{2} - Job No {3}" + vbCrLf + "{4}"
           ''' <summary>
           ''' Each customer message takes {0}, the appointing party, and {1}, a reference.
           ''' </summary>
           Public Const CustomerNotification As String = "Zaldenix Glass - appointed by {0} has a technician enroute. Please return our call on: 1300555000. Ref: {1}"

           Public Const CustomerContactNotification As String = "Zaldenix Glass - appointed by {0} has attempted to contact you. Please return our call on: 1300555000. Ref: {1}"

           Public Const CallerName As String = " - {0}"
           Public Const Phone As String = "PH - {0}" + vbCrLf
           Public Const ETA As String = "Due - {0}" + vbCrLf
           Public Const ZaldenixContact As String = "Zaldenix Contact - 03 5550 0100"

           Public Const DoNotReply As String = "-DO NOT REPLY-"
       End Class

       Public Class EmailConsts
           ''' <summary>
           ''' Seven placeholders: {0} is the job number, {1}-{3} are the credit total and its
           ''' job-amount and material parts, and {4}-{6} are the new invoice total and its parts.
           ''' For example, String.Format(PriceEmailText, 101, 100, 80, 20, 120, 90, 30).
           ''' </summary>
           Public Const PriceEmailText As String = "A Zaldenix Job price has been modified.  Please follow these steps to update EasyBuild" + vbCrLf + vbCrLf + "Job Number " + vbTab + "{0}" + vbCrLf + vbCrLf + _
                           "Step 1" + vbCrLf + "Credit Invoice in EasyBuild for {1} (excl GST) - (comprised of Job Amount: {2}, Material Spend: {3} )" + vbCrLf + vbCrLf + _
                           "Step 2" + vbCrLf + "Raise new invoice for {4} (excl GST) - (comprised of Job Amount: {5}, Material Spend: {6} )" + vbCrLf

           ''' <summary>
           ''' The HTML twin of PriceEmailText, with the same seven placeholders in the same order
           ''' and &lt;br /&gt; for line breaks. The tab before {0} renders as plain whitespace in
           ''' HTML.
           ''' </summary>
           Public Const PriceEmailHTML As String = "A Zaldenix Job price has been modified.  Please follow these steps to update EasyBuild <br /><br />Job Number " + vbTab + "{0}<br /><br />" + _
                           "Step 1 <br />Credit Invoice in EasyBuild for {1} (excl GST) - (comprised of Job Amount: {2}, Material Spend: {3} )<br /><br />" + _
                           "Step 2 <br />Raise new invoice for {4} (excl GST) - (comprised of Job Amount: {5}, Material Spend: {6})<br />"
       End Class
   End Class
