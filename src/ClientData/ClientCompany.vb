' Holds a client company's name and portal URL, loaded by ID through the prSEL_ClientCompanyByID
' stored procedure. The ID is fixed at construction, and Load must run before Name or
' ClientPortalURL carry data.
Imports System.Data.SqlClient
Namespace ClientData
Public Class ClientCompany

    Private mID As Integer
    Private mName As String
    Private mClientPortalURL As String
    Public ReadOnly Property ID() As Integer
        Get
            Return mID
        End Get
    End Property
    Public Property Name() As String
        Get
            Return mName
        End Get
        Set(ByVal value As String)
            mName = value
        End Set
    End Property
    Public Property ClientPortalURL() As String
        Get
            Return mClientPortalURL
        End Get
        Set(ByVal value As String)
            mClientPortalURL = value
        End Set
    End Property

    Public Sub New(ByVal id As Integer)
        Me.mID = id
    End Sub

    ''' <summary>
    ''' Null columns become empty strings. If no row matches, Name and ClientPortalURL keep their
    ''' previous values, which are Nothing on a fresh instance. With several rows, the last one
    ''' wins.
    ''' </summary>
    Public Sub Load()
        Using conn As New SqlConnection(EasyServiceConn)
            Using com As New SqlCommand("prSEL_ClientCompanyByID", conn)
                com.CommandType = CommandType.StoredProcedure
                com.Parameters.AddWithValue("@ID", ID)
                com.Connection.Open()

                Using dr As SqlDataReader = com.ExecuteReader(CommandBehavior.CloseConnection)
                    Do While dr.Read
                        Name = IIf(IsDBNull(dr("Name")), "", dr("Name"))
                        ClientPortalURL = IIf(IsDBNull(dr("ClientPortalURL")), "", dr("ClientPortalURL"))
                    Loop
                End Using
            End Using
        End Using
    End Sub

End Class
End Namespace
