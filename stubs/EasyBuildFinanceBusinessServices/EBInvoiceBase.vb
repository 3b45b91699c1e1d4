' Stand-in for the accounting system's library (EasyBuild Finance business services): only the
' members the EasyServiceBusiness library calls. They post to the accounting tables of the same
' database (db/70_accounting.sql) through the caller's connection and transaction.
Namespace Invoicing
    Public Class EBInvoiceBase

        Private Const ExcessReportTemplateID As Integer = 3
        Private Const CreditCardPayMethodID As Integer = 1

        ''' <summary>
        ''' Posts an AR invoice for the excess on the job's project (report template 3) and returns its ID.
        ''' </summary>
        Public Shared Function CreateAndPostExcessQuickInvoice(ByVal easyBuildJobID As Integer, ByVal amount As Double, ByVal easyBuildUserID As Integer, ByVal cn As SqlConnection, ByVal tr As SqlTransaction) As Integer
            Return PostARInvoice(easyBuildJobID, ExcessReportTemplateID, "Excess", "Excess", CDec(amount), 0, easyBuildUserID, cn, tr)
        End Function

        ''' <summary>
        ''' Posts a card receipt for what is still owed on the invoice and returns its ID.
        ''' </summary>
        Public Shared Function CreateAndPostCreditCardPayment(ByVal arInvoiceID As Integer, ByVal nameOnCard As String, ByVal reference As String, ByVal easyBuildUserID As Integer, ByVal cn As SqlConnection, ByVal tr As SqlTransaction) As Integer
            Dim outstanding = Run("SELECT Outstanding FROM Attachvw_ARInvoiceList WHERE ID = @ID", cn, tr, "@ID", arInvoiceID)
            Return CInt(Run("INSERT INTO AttachARReceipt (ARInvoiceID, PayMethodID, NameOnCard, Reference, Amount, ReceiptDate, AddedBy) " &
                            "VALUES (@ARInvoiceID, @PayMethodID, @NameOnCard, @Reference, @Amount, GETDATE(), @AddedBy); SELECT SCOPE_IDENTITY()", cn, tr,
                            "@ARInvoiceID", arInvoiceID, "@PayMethodID", CreditCardPayMethodID, "@NameOnCard", nameOnCard, "@Reference", reference, "@Amount", outstanding, "@AddedBy", easyBuildUserID))
        End Function

        Public Shared Function SelectClientCompanyFeeByClientAndFeeName(ByVal clientCompanyID As Integer, ByVal feeName As String, ByVal cn As SqlConnection, ByVal tr As SqlTransaction) As DataTable
            Return Fill("SELECT ID, ClientCompanyID, FeeName, Amount FROM AttachClientCompanyFee WHERE ClientCompanyID = @ID AND FeeName = @FeeName", cn, tr, "@ID", clientCompanyID, "@FeeName", feeName)
        End Function

        Public Shared Function SelectVendorCompanyFeeByVendorAndFeeName(ByVal vendorCompanyID As Integer, ByVal feeName As String, ByVal cn As SqlConnection, ByVal tr As SqlTransaction) As DataTable
            Return Fill("SELECT ID, VendorCompanyID, FeeName, Amount FROM AttachVendorCompanyFee WHERE VendorCompanyID = @ID AND FeeName = @FeeName", cn, tr, "@ID", vendorCompanyID, "@FeeName", feeName)
        End Function

        Public Shared Function CreateAndPostARInvoiceClientCompanyCallOutFee(ByVal easyBuildJobID As Integer, ByVal amount As Double, ByVal reportTemplateID As Integer, ByVal easyBuildUserID As Integer, ByVal cn As SqlConnection, ByVal tr As SqlTransaction) As Integer
            Return PostARInvoice(easyBuildJobID, reportTemplateID, "Call Out Fee", "Call Out Fee", CDec(amount), 0, easyBuildUserID, cn, tr)
        End Function

        ''' <summary>
        ''' Posts the vendor's AP invoice for a call-out fee on the job's project and returns its ID.
        ''' </summary>
        Public Shared Function CreateAndPostAPInvoiceVendorCompanyCallOutFee(ByVal easyBuildJobID As Integer, ByVal vendorCompanyID As Integer, ByVal amount As Double, ByVal easyBuildUserID As Integer, ByVal cn As SqlConnection, ByVal tr As SqlTransaction) As Integer
            Return CInt(Run("INSERT INTO AttachAPDocumentHeader (JobID, ProjectID, VendorCompanyID, Description, Amount, DocumentDate, AddedBy, Posted) " &
                            "VALUES (@JobID, @ProjectID, @VendorCompanyID, 'Call Out Fee', @Amount, GETDATE(), @AddedBy, 1); SELECT SCOPE_IDENTITY()", cn, tr,
                            "@JobID", easyBuildJobID, "@ProjectID", ProjectOf(easyBuildJobID, cn, tr), "@VendorCompanyID", vendorCompanyID, "@Amount", CDec(amount), "@AddedBy", easyBuildUserID))
        End Function

        ''' <summary>
        ''' The AR invoice list with the caller's WHERE clause appended.
        ''' </summary>
        Public Shared Function SelectARInvoiceListDS(ByVal whereClause As String, ByVal cn As SqlConnection, ByVal tr As SqlTransaction) As DataTable
            Return Fill("SELECT * FROM Attachvw_ARInvoiceList " & whereClause, cn, tr)
        End Function

        Public Shared Function CreateAndPostARInvoiceOneItemWithExcessDeduction(ByVal easyBuildJobID As Integer, ByVal reportTemplateID As Integer, ByVal itemDescription As String, ByVal invoiceDescription As String, ByVal amount As Decimal, ByVal excess As Decimal, ByVal easyBuildUserID As Integer, ByVal cn As SqlConnection, ByVal tr As SqlTransaction) As Integer
            Return PostARInvoice(easyBuildJobID, reportTemplateID, itemDescription, invoiceDescription, amount, excess, easyBuildUserID, cn, tr)
        End Function

        Public Shared Function CreateAndPostARInvoiceOneItem(ByVal easyBuildJobID As Integer, ByVal reportTemplateID As Integer, ByVal itemDescription As String, ByVal invoiceDescription As String, ByVal amount As Decimal, ByVal easyBuildUserID As Integer, ByVal cn As SqlConnection, ByVal tr As SqlTransaction) As Integer
            Return PostARInvoice(easyBuildJobID, reportTemplateID, itemDescription, invoiceDescription, amount, 0, easyBuildUserID, cn, tr)
        End Function

        ''' <summary>
        ''' Posts a one-line AR invoice on the job's project; the invoice total is the line less the excess.
        ''' </summary>
        Private Shared Function PostARInvoice(ByVal easyBuildJobID As Integer, ByVal reportTemplateID As Integer, ByVal itemDescription As String, ByVal invoiceDescription As String, ByVal amount As Decimal, ByVal excess As Decimal, ByVal easyBuildUserID As Integer, ByVal cn As SqlConnection, ByVal tr As SqlTransaction) As Integer
            Dim invoiceID = CInt(Run("INSERT INTO AttachARInvoice (JobID, ProjectID, ReportTemplateID, Description, Amount, ExcessDeduction, InvoiceDate, AddedBy, Posted) " &
                                     "VALUES (@JobID, @ProjectID, @ReportTemplateID, @Description, @Total, @Excess, GETDATE(), @AddedBy, 1); SELECT SCOPE_IDENTITY()", cn, tr,
                                     "@JobID", easyBuildJobID, "@ProjectID", ProjectOf(easyBuildJobID, cn, tr), "@ReportTemplateID", reportTemplateID, "@Description", invoiceDescription,
                                     "@Total", amount - excess, "@Excess", excess, "@AddedBy", easyBuildUserID))
            Run("INSERT INTO AttachARInvoiceItem (ARInvoiceID, Description, Amount) VALUES (@ARInvoiceID, @Description, @Amount); SELECT SCOPE_IDENTITY()", cn, tr,
                "@ARInvoiceID", invoiceID, "@Description", itemDescription, "@Amount", amount)
            Return invoiceID
        End Function

        Private Shared Function ProjectOf(ByVal easyBuildJobID As Integer, ByVal cn As SqlConnection, ByVal tr As SqlTransaction) As Object
            Return Run("SELECT ISNULL(ProjectID, '') FROM AttachJobDetails WHERE ID = @ID", cn, tr, "@ID", easyBuildJobID)
        End Function

        Private Shared Function Command(ByVal sql As String, ByVal cn As SqlConnection, ByVal tr As SqlTransaction, ByVal nameValues() As Object) As SqlCommand
            Dim cm As New SqlCommand(sql, cn, tr)
            For i = 0 To nameValues.Length - 1 Step 2
                cm.Parameters.AddWithValue(CStr(nameValues(i)), nameValues(i + 1))
            Next
            Return cm
        End Function

        Private Shared Function Run(ByVal sql As String, ByVal cn As SqlConnection, ByVal tr As SqlTransaction, ByVal ParamArray nameValues() As Object) As Object
            Using cm = Command(sql, cn, tr, nameValues)
                Dim result = cm.ExecuteScalar()
                If result Is Nothing OrElse IsDBNull(result) Then Throw New InvalidOperationException("No row for: " & sql)
                Return result
            End Using
        End Function

        Private Shared Function Fill(ByVal sql As String, ByVal cn As SqlConnection, ByVal tr As SqlTransaction, ByVal ParamArray nameValues() As Object) As DataTable
            Dim dt As New DataTable
            Using cm = Command(sql, cn, tr, nameValues), da As New SqlDataAdapter(cm)
                da.Fill(dt)
            End Using
            Return dt
        End Function
    End Class
End Namespace
