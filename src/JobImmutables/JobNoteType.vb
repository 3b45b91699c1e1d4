Imports System.Data.SqlClient

Namespace JobImmutables
''' <summary>
''' Drop-down list source for job note types.
''' </summary>
Public Class JobNoteType

    Public Shared Function GetJobNoteTypesForDDL(ByVal getActiveOnly As Boolean) As List(Of EasyLinkListItem)
        Dim listItems As New List(Of EasyLinkListItem)
        ' This item sits at index 0, ahead of every row, so list index i holds result row i - 1;
        ' for example, the third row read ends up at index 3.
        listItems.Add(New EasyLinkListItem("", ""))

        ' Each call opens and closes its own connection, and nothing is cached between calls, so
        ' every drop-down fill costs one database round trip.
        Using cn As New SqlConnection(DatabaseCore.EasyServiceConn)
            Using cmd As New SqlCommand("prSEL_MenuDALDEFENJobNoteType", cn)
                cmd.Connection.Open()
                cmd.CommandType = CommandType.StoredProcedure

                If getActiveOnly = True Then
                    cmd.Parameters.AddWithValue("@Status", True)
                End If

                ' CloseConnection closes the connection as soon as the reader is disposed; the
                ' outer Using on cn then disposes the already closed connection.
                Using reader As SqlDataReader = cmd.ExecuteReader(CommandBehavior.CloseConnection)
                    Do While reader.Read
                        ' ToString on a DBNull gives an empty string, so a null ID or Name yields
                        ' empty text rather than an exception; a column name the procedure does
                        ' not return would throw here.
                        listItems.Add(New EasyLinkListItem(reader("ID").ToString, reader("Name").ToString))
                    Loop
                End Using
            End Using
        End Using
        Return listItems
    End Function

End Class

''' <summary>
''' One lost reason. Only ID is set until Load runs.
''' </summary>
Public Class LostReason
    Private mID As Integer
    ''' <summary>
    ''' Nothing until Load copies a row; only a row whose Name is null turns it into String.Empty,
    ''' so a Load that finds no row leaves it Nothing.
    ''' </summary>
    Private mName As String
    Private mStatus As Boolean
    Private mListOrder As Integer
    Private mInsertedBy As Integer
    ''' <summary>
    ''' Date.MinValue both before Load and when the column is null, so this value cannot tell the
    ''' two cases apart.
    ''' </summary>
    Private mInsertedDate As Date

#Region "Construction and Load"

    Public ReadOnly Property ID() As Integer
        Get
            Return Me.mID
        End Get
    End Property

    Public ReadOnly Property Name() As String
        Get
            Return Me.mName
        End Get
    End Property

    Public ReadOnly Property Status() As Boolean
        Get
            Return Me.mStatus
        End Get
    End Property

    Public ReadOnly Property ListOrder() As Integer
        Get
            Return Me.mListOrder
        End Get
    End Property

    ''' <summary>
    ''' Stores the key only and makes no database call, so the other properties read as their type
    ''' defaults (Nothing, False, 0) until Load runs.
    ''' </summary>
    Public Sub New(ByVal lostReasonID As Integer)
        Me.mID = lostReasonID
    End Sub

    Public Sub Load()
        Using cn As New SqlConnection(DatabaseCore.EasyServiceConn)
            Using cmd As New SqlCommand("prSEL_MenuDALDEFENLostReason", cn)
                cmd.Connection.Open()
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.AddWithValue("@ID", Me.mID)

                Using reader As SqlDataReader = cmd.ExecuteReader(CommandBehavior.CloseConnection)
                    Do While reader.Read
                        ' IIf evaluates both branches before choosing, so the column is read even
                        ' when it is null; that does not throw, because reading a DBNull value is
                        ' allowed, and the Object result is narrowed to String by implicit
                        ' conversion.
                        mName = IIf(IsDBNull(reader("Name")), String.Empty, reader("Name"))
                        ' A non-null Status must convert to Boolean, and the numeric columns below
                        ' must convert to Integer or Date; a value that cannot convert throws at
                        ' the assignment.
                        mStatus = IIf(IsDBNull(reader("Status")), False, reader("Status"))
                        mListOrder = IIf(IsDBNull(reader("ListOrder")), 0, reader("ListOrder"))
                        mInsertedBy = IIf(IsDBNull(reader("InsertedByID")), 0, reader("InsertedByID"))
                        mInsertedDate = IIf(IsDBNull(reader("InsertedDate")), Date.MinValue, reader("InsertedDate"))
                    Loop
                End Using
            End Using
        End Using
    End Sub

#End Region

    Public Shared Function GetLostReasonsForDDL(ByVal getActiveOnly As Boolean) As List(Of EasyLinkListItem)
        Dim listItems As New List(Of EasyLinkListItem)
        listItems.Add(New EasyLinkListItem("", ""))

        Using cn As New SqlConnection(DatabaseCore.EasyServiceConn)
            Using cmd As New SqlCommand("prSEL_MenuDALDEFENLostReason", cn)
                cmd.Connection.Open()
                cmd.CommandType = CommandType.StoredProcedure

                If getActiveOnly = True Then
                    cmd.Parameters.AddWithValue("@Status", True)
                End If

                Using reader As SqlDataReader = cmd.ExecuteReader(CommandBehavior.CloseConnection)
                    Do While reader.Read
                        listItems.Add(New EasyLinkListItem(reader("ID").ToString, reader("Name").ToString))
                    Loop
                End Using
            End Using
        End Using
        Return listItems
    End Function

End Class

''' <summary>
''' One payment type. Only ID is set until Load runs.
''' </summary>
Public Class PaymentType
    ''' <summary>
    ''' Before Load, and after a Load that finds no row, this is the only field with a value taken
    ''' from outside the type defaults.
    ''' </summary>
    Private mID As Integer
    Private mName As String
    Private mStatus As Boolean
    Private mListOrder As Integer
    ''' <summary>
    ''' False both when the column is null and when no row matched, so False alone does not show
    ''' that the payment type exists.
    ''' </summary>
    Private mUsesPaymentGateway As Boolean

#Region "Construction and Load"

    Public ReadOnly Property ID() As Integer
        Get
            Return Me.mID
        End Get
    End Property

    Public ReadOnly Property Name() As String
        Get
            Return Me.mName
        End Get
    End Property

    Public ReadOnly Property Status() As Boolean
        Get
            Return Me.mStatus
        End Get
    End Property

    Public ReadOnly Property ListOrder() As Integer
        Get
            Return Me.mListOrder
        End Get
    End Property

    Public ReadOnly Property UsesPaymentGateway() As Boolean
        Get
            Return Me.mUsesPaymentGateway
        End Get
    End Property

    Public Sub New(ByVal paymentTypeID As Integer)
        Me.mID = paymentTypeID
    End Sub

    ''' <summary>
    ''' Same rules as LostReason.Load: the last row wins, no row leaves the defaults, and null
    ''' columns become String.Empty, False or 0.
    ''' </summary>
    Public Sub Load()
        Using cn As New SqlConnection(DatabaseCore.EasyServiceConn)
            Using cmd As New SqlCommand("prSEL_MenuDALDEFENPaymentType", cn)
                ' CommandType is set before the connection opens here, the reverse of the list
                ' methods; either order works because nothing is sent until ExecuteReader.
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Connection.Open()
                cmd.Parameters.AddWithValue("@ID", Me.mID)

                Using reader As SqlDataReader = cmd.ExecuteReader(CommandBehavior.CloseConnection)
                    Do While reader.Read
                        mName = IIf(IsDBNull(reader("Name")), String.Empty, reader("Name"))
                        mStatus = IIf(IsDBNull(reader("Status")), False, reader("Status"))
                        mListOrder = IIf(IsDBNull(reader("ListOrder")), 0, reader("ListOrder"))
                        mUsesPaymentGateway = IIf(IsDBNull(reader("UsesPaymentGateway")), False, reader("UsesPaymentGateway"))
                    Loop
                End Using
            End Using
        End Using
    End Sub

#End Region

    ''' <summary>
    ''' Filled from the same procedure Load uses; each item's value string is that row's ID as text,
    ''' and its text is the Name.
    ''' </summary>
    Public Shared Function GetPaymentTypesForDDL(ByVal getActiveOnly As Boolean) As List(Of EasyLinkListItem)
        Dim listItems As New List(Of EasyLinkListItem)
        listItems.Add(New EasyLinkListItem("", ""))

        Using cn As New SqlConnection(DatabaseCore.EasyServiceConn)
            Using cmd As New SqlCommand("prSEL_MenuDALDEFENPaymentType", cn)
                cmd.Connection.Open()
                cmd.CommandType = CommandType.StoredProcedure

                If getActiveOnly = True Then
                    cmd.Parameters.AddWithValue("@Status", True)
                End If

                Using reader As SqlDataReader = cmd.ExecuteReader(CommandBehavior.CloseConnection)
                    Do While reader.Read
                        listItems.Add(New EasyLinkListItem(reader("ID").ToString, reader("Name").ToString))
                    Loop
                End Using
            End Using
        End Using
        Return listItems
    End Function


    ''' <summary>
    ''' Builds and loads a full PaymentType, so each call costs one database round trip. An unknown
    ''' ID yields False.
    ''' </summary>
    Public Shared Function GetUsesPaymentGateway(ByVal paymentTypeID As Integer) As Boolean

        Dim pt As New PaymentType(paymentTypeID)
        pt.Load()
        ' With several rows for one ID, the flag comes from the last row read.
        Return pt.UsesPaymentGateway

    End Function

End Class

''' <summary>
''' One priority. Only ID is set until Load runs.
''' </summary>
Public Class Priority
    Private mID As Integer
    Private mName As String
    ''' <summary>
    ''' Filled from the ETA column; it stays 0 before Load, for an unknown ID and for a null column,
    ''' so 0 cannot tell those cases apart.
    ''' </summary>
    Private mETA As Decimal
    Private mStatus As Boolean
    Private mListOrder As Integer

#Region "Construction and Load"

    Public ReadOnly Property ID() As Integer
        Get
            Return Me.mID
        End Get
    End Property

    Public ReadOnly Property Name() As String
        Get
            Return Me.mName
        End Get
    End Property

    Public ReadOnly Property ETA() As Decimal
        Get
            Return Me.mETA
        End Get
    End Property

    Public ReadOnly Property Status() As Boolean
        Get
            Return Me.mStatus
        End Get
    End Property

    Public ReadOnly Property ListOrder() As Integer
        Get
            Return Me.mListOrder
        End Get
    End Property

    ''' <summary>
    ''' Stores the key only; Name stays Nothing and ETA stays 0 until Load finds a row.
    ''' </summary>
    Public Sub New(ByVal priorityID As Integer)
        Me.mID = priorityID
    End Sub

    ''' <summary>
    ''' Same rules as LostReason.Load: the last row wins, no row leaves the defaults, and null
    ''' columns become String.Empty, False or 0.
    ''' </summary>
    Public Sub Load()
        Using cn As New SqlConnection(DatabaseCore.EasyServiceConn)
            Using cmd As New SqlCommand("prSEL_MenuDALDEFENPriority", cn)
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Connection.Open()
                cmd.Parameters.AddWithValue("@ID", Me.mID)

                Using reader As SqlDataReader = cmd.ExecuteReader(CommandBehavior.CloseConnection)
                    Do While reader.Read
                        mName = IIf(IsDBNull(reader("Name")), String.Empty, reader("Name"))
                        ' IIf returns Object, so either the 0 or the column value is converted to
                        ' Decimal on assignment.
                        mETA = IIf(IsDBNull(reader("ETA")), 0, reader("ETA"))
                        mStatus = IIf(IsDBNull(reader("Status")), False, reader("Status"))
                        mListOrder = IIf(IsDBNull(reader("ListOrder")), 0, reader("ListOrder"))
                    Loop
                End Using
            End Using
        End Using
    End Sub

#End Region


    ''' <summary>
    ''' Loads the whole priority for one value. An unknown ID or a null ETA yields 0.
    ''' </summary>
    Public Shared Function GetPriorityETA(ByVal priorityID As Integer) As Decimal
        Dim loadedPriority As New Priority(priorityID)
        loadedPriority.Load()
        Return loadedPriority.ETA
    End Function
End Class

''' <summary>
''' One scope type. Only ID is set until Load runs.
''' </summary>
Public Class ScopeType
    Private mID As Integer
    Private mName As String
    Private mStatus As Boolean
    Private mListOrder As Integer
    ''' <summary>
    ''' Kept as a plain Integer and turned into Enums.ScheduledJobPriceType only when PriceTypeID is
    ''' read.
    ''' </summary>
    Private mPriceTypeID As Integer

#Region "Construction and Load"

    Public ReadOnly Property ID() As Integer
        Get
            Return Me.mID
        End Get
    End Property

    Public ReadOnly Property Name() As String
        Get
            Return Me.mName
        End Get
    End Property

    Public ReadOnly Property Status() As Boolean
        Get
            Return Me.mStatus
        End Get
    End Property

    Public ReadOnly Property ListOrder() As Integer
        Get
            Return Me.mListOrder
        End Get
    End Property

    ''' <summary>
    ''' The stored Integer is converted to the enum without a range check, so a value with no
    ''' matching member passes through unchanged. A missing row or a null column gives 0.
    ''' </summary>
    Public ReadOnly Property PriceTypeID() As Enums.ScheduledJobPriceType
        Get
            Return Me.mPriceTypeID
        End Get
    End Property

    Public Sub New(ByVal scopeTypeID As Integer)
        Me.mID = scopeTypeID
    End Sub

    ''' <summary>
    ''' Same rules as LostReason.Load: the last row wins, no row leaves the defaults, and null
    ''' columns become String.Empty, False or 0.
    ''' </summary>
    Public Sub Load()
        Using cn As New SqlConnection(DatabaseCore.EasyServiceConn)
            Using cmd As New SqlCommand("prSEL_MenuDALDEFENScopeType", cn)
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Connection.Open()
                cmd.Parameters.AddWithValue("@ID", Me.mID)

                Using reader As SqlDataReader = cmd.ExecuteReader(CommandBehavior.CloseConnection)
                    Do While reader.Read
                        mName = IIf(IsDBNull(reader("Name")), String.Empty, reader("Name"))
                        mStatus = IIf(IsDBNull(reader("Status")), False, reader("Status"))
                        mListOrder = IIf(IsDBNull(reader("ListOrder")), 0, reader("ListOrder"))
                        ' A non-null column must convert to Integer; for example, a stored 2
                        ' becomes mPriceTypeID = 2, and PriceTypeID then returns the enum value
                        ' whose underlying number is 2.
                        mPriceTypeID = IIf(IsDBNull(reader("PriceTypeID")), 0, reader("PriceTypeID"))
                    Loop
                End Using
            End Using
        End Using
    End Sub

#End Region

    Public Shared Function GetScopeTypesForDDL(ByVal getActiveOnly As Boolean) As List(Of EasyLinkListItem)
        Dim listItems As New List(Of EasyLinkListItem)
        listItems.Add(New EasyLinkListItem("", ""))

        Using cn As New SqlConnection(DatabaseCore.EasyServiceConn)
            Using cmd As New SqlCommand("prSEL_MenuDALDEFENScopeType", cn)
                cmd.Connection.Open()
                cmd.CommandType = CommandType.StoredProcedure

                If getActiveOnly = True Then
                    cmd.Parameters.AddWithValue("@Status", True)
                End If

                Using reader As SqlDataReader = cmd.ExecuteReader(CommandBehavior.CloseConnection)
                    Do While reader.Read
                        listItems.Add(New EasyLinkListItem(reader("ID").ToString, reader("Name").ToString))
                    Loop
                End Using
            End Using
        End Using
        Return listItems
    End Function

    ''' <summary>
    ''' Loads the whole scope type for one value. An unknown ID returns the enum value 0.
    ''' </summary>
    Public Shared Function GetSchedulePriceType(ByVal scopeTypeID As Integer) As Enums.ScheduledJobPriceType
        Dim st As New ScopeType(scopeTypeID)
        st.Load()
        ' With several rows for one ID, the value comes from the last row read, as in the other
        ' single-value helpers.
        Return st.PriceTypeID
    End Function

End Class
End Namespace
