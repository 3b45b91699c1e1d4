' Bills the call-out fee for a job and can mark the job lost, all in one database transaction. The
' caller creates the object, then calls AddCalloutInvoicing with the client and vendor companies,
' AddLostStatus, or both, and then calls Save. Save picks one fee name from when the call came in.
' It posts a client invoice and a vendor invoice under that same name, and sets the job's budget
' markup from the two amounts. Any thrown error, including a missing fee, rolls back every posting
' and is rethrown.
Imports EasyBuildFinanceBusinessServices.Invoicing
Imports System.Data.SqlClient
Imports EasyServiceBusiness.Enums
Imports EasyServiceBusiness.JobData


Namespace JobBusiness
Public Class InvoiceCallOutFeeUoW
    ''' <summary>
    ''' Holds the ID returned for the vendor invoice. It stays 0 on a new object until the call-out
    ''' invoicing step has run.
    ''' </summary>
    Public newAPDocumentHeaderID As Integer
    Dim mJobViewID As Integer
    Dim mClientCompanyID As Integer
    Dim mVendorCompanyID As Integer
    Dim mUserID As Integer

    Dim mAddLostStatus As Boolean
    Dim mAddCalloutInvoicing As Boolean


    Public Sub New(ByVal jobViewID As Integer, ByVal UserID As Integer)
        mJobViewID = jobViewID
        mUserID = UserID
    End Sub


    Public Sub AddCalloutInvoicing(ByVal ClientCompanyID As Integer, ByVal VendorCompanyID As Integer)
        mAddCalloutInvoicing = True
        mClientCompanyID = ClientCompanyID
        mVendorCompanyID = VendorCompanyID
    End Sub

    Public Sub AddLostStatus()
        mAddLostStatus = True
    End Sub


    Public Function Save() As Boolean
        Dim easyBuildID, easyBuildUserID As Integer
        Dim ok As Boolean = False

        Dim ErrMsg As String = String.Empty

        easyBuildUserID = ApplicationServices.Permission.GetEasyBuildUserID(mUserID)
        easyBuildID = JobDetails.GetEasyBuildJobID(mJobViewID)
        Dim user As New UserData.AdminUser(mUserID)
        user.LoadUser()
        Dim job As New JobDetails(mJobViewID)
        job.Load()

        Using conn As New SqlConnection(DatabaseCore.EasyServiceConn)
            conn.Open()
            Using trans As SqlTransaction = conn.BeginTransaction()
                Try

                    If mAddCalloutInvoicing Then
                        Dim ClientFeeName As String = "Zaldenix Call Out Fee"
                        Dim ClientAmount As Double
                        Dim clientFees As DataTable

                        Dim vendorFees As DataTable
                        Dim VendorAmount As Double

                        ' The call time is the job's JREF value. Weekends count as after hours
                        ' straight away, and holidays are looked up for the job's state. Only a
                        ' weekday call that is not a holiday needs the client's normal hours.
                        Dim callDate As DateTime = job.JREF
                        Dim IsAfterHours As Boolean = callDate.DayOfWeek = DayOfWeek.Saturday Or callDate.DayOfWeek = DayOfWeek.Sunday
                        Dim IsHoliday As Boolean = ApplicationServices.PublicHoliday.IsDatePublicHoliday(callDate, job.StateID)

                        If (Not IsAfterHours) And (Not IsHoliday) Then
                            Dim NormalHoursStart As New TimeSpan
                            Dim NormalHoursEnd As New TimeSpan
                            ' GetNormalHours returns an error text, and any non-empty text is
                            ' thrown, which rolls back the transaction.
                            ErrMsg = ApplicationServices.ClientCompany.GetNormalHours(mClientCompanyID, NormalHoursStart, NormalHoursEnd)

                            If ErrMsg <> String.Empty Then
                                Throw New Exception(ErrMsg)
                            End If

                            Dim callTimeOfDay As TimeSpan = callDate.TimeOfDay

                            ' A call exactly at the start or end of normal hours counts as normal.
                            ' An out-of-hours weekday sets the after-hours flag, so it gets the
                            ' after-hours fee.
                            If callTimeOfDay < NormalHoursStart Or callTimeOfDay > NormalHoursEnd Then
                                IsAfterHours = True
                            End If

                        End If

                        ' The after-hours test comes first, so a holiday that falls on a weekend takes
                        ' the after-hours fee.
                        If IsAfterHours Then
                            ClientFeeName = "Zaldenix Call Out Fee After Hours"
                        ElseIf IsHoliday Then
                            ClientFeeName = "Zaldenix Call Out Fee Public Holidays"
                        End If

                        ' A fee is found by client and fee name. When several rows match, the
                        ' first row's Amount is used.
                        clientFees = EBInvoiceBase.SelectClientCompanyFeeByClientAndFeeName(mClientCompanyID, ClientFeeName, conn, trans)

                        If clientFees.Rows.Count = 0 Then
                            Throw New Exception("Client company does not have a call out fee set up")
                        End If


                        ClientAmount = CDbl(clientFees.Rows(0)("Amount"))

                        ' The client invoice is posted before the vendor fee is checked. A missing
                        ' vendor fee still undoes it, since both share the transaction. The
                        ' practical completion date is set to today.
                        EBInvoiceBase.CreateAndPostARInvoiceClientCompanyCallOutFee(easyBuildID, ClientAmount, 5, easyBuildUserID, conn, trans)
                        JobDetails.UpdateEasyBuildJobDetailsImportantDatesPracticalCompletionDate(conn, trans, easyBuildID, Today)

                        ' The vendor fee is looked up under the client fee name, so the client and
                        ' the vendor must each have a fee of that same name.
                        vendorFees = EBInvoiceBase.SelectVendorCompanyFeeByVendorAndFeeName(mVendorCompanyID, ClientFeeName, conn, trans)

                        If vendorFees.Rows.Count = 0 Then
                            Throw New Exception("Vendor company does not have a call out fee set up")
                        End If


                        VendorAmount = CDbl(vendorFees.Rows(0)("Amount"))

                        newAPDocumentHeaderID = EBInvoiceBase.CreateAndPostAPInvoiceVendorCompanyCallOutFee(easyBuildID, mVendorCompanyID, VendorAmount, easyBuildUserID, conn, trans)
                        ' Markup is the client margin over vendor cost, rounded to four places. A
                        ' client fee of 150 and a vendor fee of 120 give (150 - 120) / 120 = 0.25.
                        ' A zero vendor fee leaves the markup unset.
                        If VendorAmount <> 0 Then JobDetails.UpdateEasyBuildJobDetailsBudgetMarkup(conn, trans, easyBuildID, CDec(Math.Round((ClientAmount - VendorAmount) / VendorAmount, 4)))

                    End If

                    If mAddLostStatus Then
                        JobDetails.UpdateToLost(conn, trans, mJobViewID, job.EasyBuildID, LostJobReasons.CallOutOnly, easyBuildUserID, mUserID)
                    End If

                    trans.Commit()
                    ok = True
                Catch ex As Exception
                    trans.Rollback()
                    Throw ex
                End Try
            End Using
        End Using
        Return ok
    End Function

End Class
End Namespace
