' Reads suburb, postcode, zone and street-type lookups from the database, each opening its own
' connection from EasyServiceConn and closing it through CommandBehavior.CloseConnection and the
' Using blocks. GetSuburbsAJAX packs its rows into a SuburbDTO of OptionItem entries and reports
' failures in the DTO's Message. The other lookups return plain values with a blank or zero
' default and let database exceptions reach the caller. The nested DTO classes can only be
' constructed inside the assembly or by subclasses, so PostcodeDTO exposes Factory for other
' callers.
Imports System.Data.SqlClient
Namespace AdminData
Public Class Zones

    ''' <summary>
    ''' Builds the suburb list for one state. appendPostcodes only selects which of two stored
    ''' procedures runs, and both are read back through the same ID and name columns.
    ''' </summary>
    Public Shared Function GetSuburbsAJAX(ByVal stateID As Integer, ByVal appendPostcodes As Boolean) As SuburbDTO
        Dim DTOReturn As New SuburbDTO
        Try

            ' The list always starts with a blank entry, with empty value and text, ahead of any
            ' database rows, so a state with no suburbs still yields one item.
            Dim item As New OptionItem
            item.Value = String.Empty
            item.Text = String.Empty
            DTOReturn.Suburbs.Add(item)

            Dim procName As String
            If appendPostcodes = True Then
                procName = "prSEL_MenuCountryStateCitySuburbByStateID"
            Else
                procName = "prSEL_MenuCountryStateCitySuburbByStateIDDS"
            End If
            Using conn As New SqlConnection(EasyServiceConn)
                Using com As New SqlCommand(procName, conn)
                    com.CommandType = CommandType.StoredProcedure
                    com.Connection.Open()
                    com.Parameters.AddWithValue("@StateID", stateID)

                    Using dr As SqlDataReader = com.ExecuteReader(CommandBehavior.CloseConnection)
                        Do While dr.Read
                            item = New OptionItem
                            ' A null ID becomes 0, which the String Value property holds as "0"; a
                            ' null name becomes an empty string.
                            item.Value = IIf(IsDBNull(dr("ID")), 0, dr("ID"))
                            item.Text = IIf(IsDBNull(dr("name")), "", dr("name"))

                            DTOReturn.Suburbs.Add(item)
                        Loop
                    End Using
                End Using
            End Using
        Catch ex As Exception
            ' Errors are not rethrown. The caller gets the DTO with Message set, and Suburbs still
            ' holds the blank entry plus any rows read before the failure.
            DTOReturn.Message = "There was an error retrieving the suburb listing : " & ex.Message
        End Try

        Return DTOReturn
    End Function

    ''' <summary>
    ''' Returns the PostCode column for a suburb ID, or an empty string when no row matches or the
    ''' column is null. If several rows come back, the last one wins. Exceptions propagate.
    ''' </summary>
    Public Shared Function GetPostcode(ByVal suburbID As Integer) As String
        Dim ret As String = ""
        Using conn As New SqlConnection(EasyServiceConn)
            Using com As New SqlCommand("prSEL_MenuCountryStateCitySuburbByID", conn)
                com.CommandType = CommandType.StoredProcedure
                com.Parameters.AddWithValue("@ID", suburbID)
                com.Connection.Open()

                Using dr As SqlDataReader = com.ExecuteReader(CommandBehavior.CloseConnection)
                    Do While dr.Read
                        ret = IIf(IsDBNull(dr("PostCode")), "", dr("PostCode"))

                    Loop
                End Using
            End Using
        End Using
        Return ret
    End Function

    ''' <summary>
    ''' Looks up a suburb by name and postcode together. The ID of the last matching row is
    ''' returned, and stateID is overwritten from that row, becoming 0 when its StateID is null.
    ''' With no match the result is 0 and stateID keeps the caller's value.
    ''' </summary>
    Public Shared Function GetSuburbID(ByVal suburb As String, ByVal postCode As String, ByRef stateID As Integer) As Integer
        Dim retID As Integer = 0
        Using conn As New SqlConnection(EasyServiceConn)
            Using com As New SqlCommand("prSEL_MenuCountryStateCitySuburbByName", conn)
                com.CommandType = CommandType.StoredProcedure
                com.Connection.Open()
                com.Parameters.AddWithValue("@Name", suburb)
                com.Parameters.AddWithValue("@PostCode", postCode)
                Using dr As SqlDataReader = com.ExecuteReader(CommandBehavior.CloseConnection)
                    Do While dr.Read
                        retID = dr("ID")
                        stateID = IIf(IsDBNull(dr("StateID")), 0, dr("StateID"))

                    Loop
                End Using
            End Using
        End Using
        Return retID
    End Function

    ''' <summary>
    ''' Uses the same stored procedure as GetPostcode but reads ZoneID. 0 means no row, or a row
    ''' with a null zone; ApplicationServices.Zone reports that as an unzoned suburb.
    ''' </summary>
    Public Shared Function GetZoneIDBySuburbID(ByVal suburbID As Integer) As Integer
        Dim ret As Integer = 0
        Using conn As New SqlConnection(EasyServiceConn)
            Using com As New SqlCommand("prSEL_MenuCountryStateCitySuburbByID", conn)
                com.CommandType = CommandType.StoredProcedure
                com.Parameters.AddWithValue("@ID", suburbID)
                com.Connection.Open()

                Using dr As SqlDataReader = com.ExecuteReader(CommandBehavior.CloseConnection)
                    Do While dr.Read
                        ret = IIf(IsDBNull(dr("ZoneID")), 0, dr("ZoneID"))

                    Loop
                End Using
            End Using
        End Using
        Return ret
    End Function

    ''' <summary>
    ''' Copies every zone ID returned by prSEL_MenuZone into the ID column of a new row of the
    ''' CreateKeyList table, one row per zone.
    ''' </summary>
    Public Shared Function GetZoneIDList() As DataTable
        Dim dt As DataTable = CreateKeyList()
        Using conn As New SqlConnection(EasyServiceConn)
            Using com As New SqlCommand("prSEL_MenuZone", conn)
                com.CommandType = CommandType.StoredProcedure
                com.Connection.Open()

                Using dr As SqlDataReader = com.ExecuteReader(CommandBehavior.CloseConnection)
                    Do While dr.Read
                        Dim dro As DataRow
                        dro = dt.NewRow
                        dro("ID") = dr("ID")
                        dt.Rows.Add(dro)
                    Loop
                End Using
            End Using
        End Using
        Return dt
    End Function
    Public Shared Function GetStreetTypeCode(ByVal streetTypeID As Integer) As String
        Dim ret As String = String.Empty
        Using conn As New SqlConnection(EasyServiceConn)
            ' Only street types with Status = 1 match, and the ID is passed as a parameter rather
            ' than built into the SQL text.
            Dim sql As String = "SELECT Code FROM AttachMenuStreetType WHERE Status = 1 AND ID = @ID"
            Using com As New SqlCommand(sql, conn)
                com.CommandType = CommandType.Text
                com.Parameters.AddWithValue("@ID", streetTypeID)
                Dim codeValue As Object
                com.Connection.Open()
                codeValue = com.ExecuteScalar
                ' ExecuteScalar gives Nothing when no row matches and DBNull when Code is null;
                ' both leave the result as an empty string.
                If IsDBNull(codeValue) = False And codeValue Is Nothing = False Then
                    ret = codeValue.ToString
                End If
            End Using
        End Using
        Return ret
    End Function


    ''' <summary>
    ''' Result of GetSuburbsAJAX: an empty Message means the lookup succeeded, otherwise it holds
    ''' the error text.
    ''' </summary>
    Public Class SuburbDTO

        Private mSuburbs As New List(Of OptionItem)
        Private mMessage As String = String.Empty

        Public Property Suburbs() As List(Of OptionItem)
            Get
                Return mSuburbs
            End Get
            Set(ByVal value As List(Of OptionItem))
                mSuburbs = value
            End Set
        End Property

        Public Property Message() As String
            Get
                Return mMessage
            End Get
            Set(ByVal value As String)
                mMessage = value
            End Set
        End Property

        Protected Friend Sub New()

        End Sub

    End Class

    Public Class OptionItem

        Private mValue As String
        Private mText As String

        Public Property Value() As String
            Get
                Return mValue
            End Get
            Set(ByVal value As String)
                mValue = value
            End Set
        End Property
        Public Property Text() As String
            Get
                Return mText
            End Get
            Set(ByVal value As String)
                mText = value
            End Set
        End Property

        Protected Friend Sub New()

        End Sub

    End Class
    ''' <summary>
    ''' Postcode result for GetPostcodeAJAX; Message starts empty and that method never sets it.
    ''' </summary>
    Public Class PostcodeDTO
        Private mPostcode As String
        Private mMessage As String = String.Empty

        Public Property Postcode() As String
            Get
                Return mPostcode
            End Get
            Set(ByVal value As String)
                mPostcode = value
            End Set
        End Property

        Public Property Message() As String
            Get
                Return mMessage
            End Get
            Set(ByVal value As String)
                mMessage = value
            End Set
        End Property

        Protected Friend Sub New()

        End Sub
        ''' <summary>
        ''' Public creation path, since the constructor is limited to the assembly and subclasses.
        ''' </summary>
        Public Shared Function Factory() As PostcodeDTO
            Return New PostcodeDTO
        End Function
    End Class
End Class
End Namespace
