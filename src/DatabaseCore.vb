Imports EasyServiceBusiness.ApplicationServices

Public Class DatabaseCore
    ''' <summary>
    ''' Set this before any data call, because the data classes connect with it.
    ''' </summary>
    Public Shared EasyServiceConn As String
    Public Shared EasyBuildReportConn As String

End Class
