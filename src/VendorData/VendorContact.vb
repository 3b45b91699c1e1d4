' Loads contact details for one vendor, and for a user linked to it, through a stored procedure
' keyed by the vendor ID passed to the constructor. The constructor only stores that ID and clears
' the loaded flag. No data is read until Load is called, so until then every property except
' VendorID returns Nothing or zero. Load opens its own connection and copies the returned columns
' into private fields, turning database nulls into empty strings or zero. UserIsLoaded then
' reports whether a nonzero user ID was seen.
Imports EasyServiceBusiness.UserData
Imports System.Data
Imports System.Data.SqlClient

Namespace VendorData
    Public Class VendorContact
#Region "Constructors"
        Public Sub New(ByVal VendorID As Integer)
            mLoaded = False
            mVendorID = VendorID
        End Sub
#End Region
#Region "Variables"
        Private mVendorID As Integer
        Private mVendorName As String
        Private mVendorPhone As String
        Private mVendorAfterHoursPhone As String
        Private mUserID As Integer
        Private mUserFirstName As String
        Private mUserLastName As String
        Private mUserPhone As String
        Private mUserMobile As String
        Private mUserEmail As String
        Private mLoaded As Boolean
#End Region
#Region "Properties"
        Public ReadOnly Property VendorID As Integer
            Get
                Return mVendorID
            End Get
        End Property
        Public ReadOnly Property VendorName As String
            Get
                Return mVendorName
            End Get
        End Property
        Public ReadOnly Property VendorPhone As String
            Get
                Return mVendorPhone
            End Get
        End Property
        Public ReadOnly Property VendorAfterHoursPhone As String
            Get
                Return mVendorAfterHoursPhone
            End Get
        End Property
        Public ReadOnly Property UserID As Integer
            Get
                Return mUserID
            End Get
        End Property
        ''' <summary>
        ''' Joins first and last name with one space, so a missing part leaves a stray space: first
        ''' name "Ann" with a null last name gives "Ann ", and before Load the result is just " ".
        ''' </summary>
        Public ReadOnly Property UserName As String
            Get
                Return mUserFirstName + " " + mUserLastName
            End Get
        End Property
        Public ReadOnly Property UserPhone As String
            Get
                Return mUserPhone
            End Get
        End Property
        Public ReadOnly Property UserMobile As String
            Get
                Return mUserMobile
            End Get
        End Property
        Public ReadOnly Property UserEmail As String
            Get
                Return mUserEmail
            End Get
        End Property
        ''' <summary>
        ''' True only when at least one row read by the latest Load had a nonzero UserID.
        ''' </summary>
        Public ReadOnly Property UserIsLoaded As Boolean
            Get
                Return mLoaded
            End Get
        End Property
#End Region
#Region "Methods"
        Public Sub Load()
            ' Cleared first so that a reload returning no rows, or only rows with user ID zero,
            ' reports False.
            mLoaded = False
            Using conn As New SqlConnection(DatabaseCore.EasyServiceConn)
                Using cmd As New SqlCommand("prSEL_DALDEFENUserVendorByContact", conn)
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.Connection.Open()
                    cmd.Parameters.AddWithValue("@VendorID", mVendorID)
                    ' CloseConnection closes the connection when the reader is disposed, while the
                    ' outer Using blocks dispose it as well.
                    Using reader As SqlDataReader = cmd.ExecuteReader(CommandBehavior.CloseConnection)
                        ' Each row overwrites every field, so several rows leave the last row's
                        ' values, and no rows leave the fields as they were before this call.
                        While reader.Read
                            ' IIf evaluates both branches and returns Object, so the column is
                            ' read even when null and the result is converted on assignment. A
                            ' null becomes String.Empty.
                            mVendorName = IIf(IsDBNull(reader("VendorName")), String.Empty, reader("VendorName"))
                            mVendorPhone = IIf(IsDBNull(reader("VendorPhone")), String.Empty, reader("VendorPhone"))
                            mVendorAfterHoursPhone = IIf(IsDBNull(reader("VendorAfterHoursPhone")), String.Empty, reader("VendorAfterHoursPhone"))
                            ' A null UserID becomes 0, which the check below treats as no linked
                            ' user.
                            mUserID = IIf(IsDBNull(reader("UserID")), 0, reader("UserID"))
                            mUserFirstName = IIf(IsDBNull(reader("FirstName")), String.Empty, reader("FirstName"))
                            mUserLastName = IIf(IsDBNull(reader("LastName")), String.Empty, reader("LastName"))
                            mUserPhone = IIf(IsDBNull(reader("UserPhone")), String.Empty, reader("UserPhone"))
                            mUserMobile = IIf(IsDBNull(reader("UserMobile")), String.Empty, reader("UserMobile"))
                            mUserEmail = IIf(IsDBNull(reader("Email")), String.Empty, reader("Email"))
                            ' Once set, the flag stays True for the rest of the loop. For example,
                            ' rows with UserID 7 and then 0 leave it True.
                            If mUserID <> 0 Then mLoaded = True
                        End While
                    End Using
                End Using
            End Using
        End Sub
#End Region
    End Class
End Namespace
