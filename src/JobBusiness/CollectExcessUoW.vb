' Either settles the excess on a job or cancels the job, as one database transaction. The
' constructor takes every input at once, and Save then takes a method name that picks the path.
' EXCESSCOLLECTED posts invoicing by payment method and records it, while CANCEL marks the job
' cancelled and lost. Every path, including an unknown name, then stores the caller email, so the
' email is saved even when no other step runs. Any exception rolls back all steps and is rethrown.
Imports EasyBuildFinanceBusinessServices.Invoicing
Imports EasyServiceBusiness.JobImmutables
Imports EasyServiceBusiness.JobData
Imports EasyServiceBusiness.Enums
Imports System.Data.SqlClient

Namespace JobBusiness
Public Class CollectExcessUoW

    Dim mJobViewID As Integer
    Dim mPaymentMethodID As Integer
    Dim mExcessAmount As Double
    Dim mNameOnCard As String
    Dim mCallerEmail As String
    Dim mUserID As Integer
    Dim mUserName As String

    Public newEasyBuildJobID As Integer

    Public Sub New(ByVal jobViewID As Integer, ByVal PaymentMethodID As Integer, ByVal ExcessAmount As Double, ByVal NameOnCard As String, ByVal CallerEmail As String, ByVal userId As Integer, ByVal Username As String)
        mJobViewID = jobViewID
        mUserID = userId
        mExcessAmount = ExcessAmount
        mPaymentMethodID = PaymentMethodID
        mNameOnCard = NameOnCard
        mCallerEmail = CallerEmail
        mUserName = Username
    End Sub

    Public Function Save(ByVal MethodName As String) As Boolean
        Dim easyBuildID, easyBuildUserID As Integer
        Dim ok As Boolean = False

        easyBuildUserID = ApplicationServices.Permission.GetEasyBuildUserID(mUserID)
        easyBuildID = JobDetails.GetEasyBuildJobID(mJobViewID)

        Using conn As New SqlConnection(DatabaseCore.EasyServiceConn)
            Dim job As New JobData.JobDetails(mJobViewID)
            job.Load()

            Dim pt As New JobImmutables.PaymentType(mPaymentMethodID)
            pt.Load()

            conn.Open()
            Using trans As SqlTransaction = conn.BeginTransaction()
                Try

                    Select Case MethodName

                        Case "EXCESSCOLLECTED"

                            Dim ARPaymentMethodID As Integer
                            ARPaymentMethodID = Me.GetARPaymentMethodID

                            ' Cash posts nothing to finance. A credit card gets a quick excess
                            ' invoice plus a card payment against that invoice. Any other method
                            ' gets the invoice alone, with no payment posted.
                            Select Case mPaymentMethodID
                                Case Enums.PaymentType.Cash

                                Case Enums.PaymentType.CreditCard
                                    ' The card number argument gets a generated reference: CC
                                    ' followed by the two-digit year, month and day. Taking six
                                    ' characters from zero-based position 2 of yyyyMMdd drops the
                                    ' century.
                                    Dim cardNumber As String = "CC" + Now.ToString("yyyyMMdd").Substring(2, 6)
                                    Dim invoiceID As Integer = EBInvoiceBase.CreateAndPostExcessQuickInvoice(easyBuildID, mExcessAmount, easyBuildUserID, conn, trans)
                                    EBInvoiceBase.CreateAndPostCreditCardPayment(invoiceID, mNameOnCard, cardNumber, easyBuildUserID, conn, trans)
                                Case Else
                                    EBInvoiceBase.CreateAndPostExcessQuickInvoice(easyBuildID, mExcessAmount, easyBuildUserID, conn, trans)

                            End Select

                            ' The payment type's Name, loaded before the transaction, is written
                            ' as the payment note. The excess collection time is stamped for every
                            ' method, cash included.
                            Dim Note As New JobNotes(mJobViewID, pt.Name, mUserName, JobNoteTypes.Excess_Payment_Type)
                            Note.Save(conn, trans)
                            JobData.JobDetails.UpdateExcessCollectionTime(mJobViewID, conn, trans)

                        Case "CANCEL"
                            JobData.JobDetails.UpdateToCancelled(mJobViewID, conn, trans)
                            JobData.JobDetails.UpdateToLost(conn, trans, mJobViewID, easyBuildID, LostJobReasons.JobCancelled, easyBuildUserID, mUserID)
                            Dim NoteText As String = "Customer decided not to proceed with the job"
                            Dim Note As New JobData.JobNotes(mJobViewID, NoteText, mUserName, JobNoteTypes.Lost_Reason)
                            Note.Save(conn, trans)

                        Case Else

                    End Select

                    JobDetails.UpdateCallerEmail(conn, trans, mJobViewID, mCallerEmail)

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

    ''' <summary>
    ''' Maps payment method ID 2 to 1 and 3 to 3; any other ID, such as 7, gives 2.
    ''' </summary>
    Protected Function GetARPaymentMethodID() As Integer

        Select Case mPaymentMethodID

            Case 2
                Return 1

            Case 3
                Return 3

            Case Else
                Return 2

        End Select
    End Function

End Class
End Namespace
