''' <summary>
''' Serializable exception type for the program. It has the three usual constructors, which pass
''' straight to Exception, and a protected one that rebuilds the exception from serialized data.
''' </summary>
<Serializable()> _
Public Class EasyLinkException
    Inherits Exception

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub

    Public Sub New(ByVal message As String, ByVal innerException As Exception)
        MyBase.New(message, innerException)
    End Sub

    Protected Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        MyBase.New(info, context)

    End Sub
End Class
