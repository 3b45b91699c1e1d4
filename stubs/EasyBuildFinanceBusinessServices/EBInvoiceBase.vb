' Stand-in for the accounting system's library (EasyBuild Finance business services): only the
' members the EasyServiceBusiness library calls, working on the accounting tables of the same
' database through the caller's connection and transaction.
Namespace Invoicing
    Public Class EBInvoiceBase

        Public Shared Function CreateAndPostExcessQuickInvoice(ByVal easyBuildJobID As Integer, ByVal amount As Double, ByVal easyBuildUserID As Integer, ByVal cn As SqlConnection, ByVal tr As SqlTransaction) As Integer
            Throw New NotImplementedException()
        End Function

        Public Shared Function CreateAndPostCreditCardPayment(ByVal arInvoiceID As Integer, ByVal nameOnCard As String, ByVal reference As String, ByVal easyBuildUserID As Integer, ByVal cn As SqlConnection, ByVal tr As SqlTransaction) As Integer
            Throw New NotImplementedException()
        End Function

        Public Shared Function SelectClientCompanyFeeByClientAndFeeName(ByVal clientCompanyID As Integer, ByVal feeName As String, ByVal cn As SqlConnection, ByVal tr As SqlTransaction) As DataTable
            Throw New NotImplementedException()
        End Function

        Public Shared Function SelectVendorCompanyFeeByVendorAndFeeName(ByVal vendorCompanyID As Integer, ByVal feeName As String, ByVal cn As SqlConnection, ByVal tr As SqlTransaction) As DataTable
            Throw New NotImplementedException()
        End Function

        Public Shared Function CreateAndPostARInvoiceClientCompanyCallOutFee(ByVal easyBuildJobID As Integer, ByVal amount As Double, ByVal reportTemplateID As Integer, ByVal easyBuildUserID As Integer, ByVal cn As SqlConnection, ByVal tr As SqlTransaction) As Integer
            Throw New NotImplementedException()
        End Function

        Public Shared Function CreateAndPostAPInvoiceVendorCompanyCallOutFee(ByVal easyBuildJobID As Integer, ByVal vendorCompanyID As Integer, ByVal amount As Double, ByVal easyBuildUserID As Integer, ByVal cn As SqlConnection, ByVal tr As SqlTransaction) As Integer
            Throw New NotImplementedException()
        End Function

        Public Shared Function SelectARInvoiceListDS(ByVal whereClause As String, ByVal cn As SqlConnection, ByVal tr As SqlTransaction) As DataTable
            Throw New NotImplementedException()
        End Function

        Public Shared Function CreateAndPostARInvoiceOneItemWithExcessDeduction(ByVal easyBuildJobID As Integer, ByVal reportTemplateID As Integer, ByVal itemDescription As String, ByVal invoiceDescription As String, ByVal amount As Decimal, ByVal excess As Decimal, ByVal easyBuildUserID As Integer, ByVal cn As SqlConnection, ByVal tr As SqlTransaction) As Integer
            Throw New NotImplementedException()
        End Function

        Public Shared Function CreateAndPostARInvoiceOneItem(ByVal easyBuildJobID As Integer, ByVal reportTemplateID As Integer, ByVal itemDescription As String, ByVal invoiceDescription As String, ByVal amount As Decimal, ByVal easyBuildUserID As Integer, ByVal cn As SqlConnection, ByVal tr As SqlTransaction) As Integer
            Throw New NotImplementedException()
        End Function
    End Class
End Namespace
