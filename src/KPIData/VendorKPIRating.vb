' Holds one vendor KPI rating (its name, list position, colour, enabled flag and last editor) and
' moves it to and from the database through stored procedures. An instance built from an ID is
' filled by Load. One built from name, order and colour has ID 0, so Save sends it to the insert
' procedure instead of the update. Shared helpers read the rating list into a DataTable and build
' on it: a suggested next list order, a count of enabled ratings, and entries for a drop-down
' list.
Imports System.Data
Imports System.Data.SqlClient
Imports EasyBuildFinanceBusinessServices

Namespace KPIData
Public Class VendorKPIRating

    Private mID As Integer
    Private mName As String
    Private mStatus As Boolean
    Private mListOrder As Integer
    ''' <summary>
    ''' Stored as an HTML colour string. Colour converts it through ColorTranslator on every get and
    ''' set, while ColourHexValue reads and writes the string unchanged.
    ''' </summary>
    Private mColour As String
    Private mUserID As Integer
    Private mModified As Date

    Public Property ID() As Integer
        Get
            Return mID
        End Get
        Set(ByVal value As Integer)
            mID = value
        End Set
    End Property

    Public Property Name() As String
        Get
            Return mName
        End Get
        Set(ByVal value As String)
            mName = value
        End Set
    End Property

    Public Property Status() As Boolean
        Get
            Return mStatus
        End Get
        Set(ByVal value As Boolean)
            mStatus = value
        End Set
    End Property

    Public Property ListOrder() As Integer
        Get
            Return mListOrder
        End Get
        Set(ByVal value As Integer)
            mListOrder = value
        End Set
    End Property

    Public Property Colour() As System.Drawing.Color
        Get
            Return System.Drawing.ColorTranslator.FromHtml(mColour)
        End Get
        Set(ByVal value As System.Drawing.Color)
            mColour = System.Drawing.ColorTranslator.ToHtml(value)
        End Set
    End Property

    Public Property ColourHexValue() As String
        Get
            Return mColour
        End Get
        Set(ByVal value As String)
            mColour = value
        End Set
    End Property

    Public Property ModifiedByID() As Integer
        Get
            Return mUserID
        End Get
        Set(ByVal value As Integer)
            mUserID = value
        End Set
    End Property

    Public Property ModifiedDate() As Date
        Get
            Return mModified
        End Get
        Set(ByVal value As Date)
            mModified = value
        End Set
    End Property

    ''' <summary>
    ''' Sets only the ID. Call Load to fill the other fields; with a non-zero ID, Save then takes
    ''' the update path.
    ''' </summary>
    Public Sub New(ByVal ratingID As Integer)
        mID = ratingID
    End Sub

    ''' <summary>
    ''' Leaves the ID at 0 and Status at False, so Save inserts this rating and userID is sent as
    ''' the inserting user.
    ''' </summary>
    Public Sub New(ByVal ratingName As String, ByVal order As Integer, ByVal colourHex As String, ByVal userID As Integer)
        mID = 0
        mName = ratingName
        mListOrder = order
        mColour = colourHex
        mUserID = userID
    End Sub

    Public Sub Load()

        Using cn As New SqlConnection(DatabaseCore.EasyServiceConn)
            Using cmSEL As SqlCommand = New SqlCommand("prSEL_MenuDALDEFENVendorKPIRating", cn)
                cmSEL.CommandType = CommandType.StoredProcedure

                cmSEL.Connection.Open()
                cmSEL.Parameters.AddWithValue("@ID", mID)

                Using reader As SqlDataReader = cmSEL.ExecuteReader(CommandBehavior.CloseConnection)
                    While reader.Read()
                        mID = IIf(IsDBNull(reader.Item("ID")), 0, reader.Item("ID"))
                        mName = IIf(IsDBNull(reader.Item("Name")), String.Empty, reader.Item("Name"))
                        mColour = IIf(IsDBNull(reader.Item("Colour")), String.Empty, reader.Item("Colour"))
                        mStatus = IIf(IsDBNull(reader.Item("Status")), False, reader.Item("Status"))
                        mListOrder = IIf(IsDBNull(reader.Item("ListOrder")), 0, reader.Item("ListOrder"))
                        mUserID = IIf(IsDBNull(reader.Item("ModifiedByID")), 0, reader.Item("ModifiedByID"))
                        mModified = IIf(IsDBNull(reader.Item("ModifiedDate")), Date.MinValue, reader.Item("ModifiedDate"))
                    End While
                End Using

            End Using

        End Using

    End Sub

    ''' <summary>
    ''' An ID of 0 means the rating has not been stored yet, so it is inserted; any other ID updates
    ''' that row. No transaction is passed, and the connection is opened by AddNew or Update and
    ''' disposed when this Using ends.
    ''' </summary>
    Public Sub Save()
        Using cn As New SqlConnection(DatabaseCore.EasyServiceConn)
            If mID = 0 Then
                AddNew(cn, Nothing)
            Else
                Update(cn, Nothing)
            End If
        End Using
    End Sub

    Public Shared Function GetRatingList(getActiveOnly As Boolean) As DataTable
        Dim ds As New DataSet

        Using cn As New SqlConnection(DatabaseCore.EasyServiceConn)
            Using cm As New SqlCommand("prSEL_MenuDALDEFENVendorKPIRating", cn)
                cm.CommandType = CommandType.StoredProcedure
                cm.Connection.Open()

                If getActiveOnly = True Then
                    cm.Parameters.AddWithValue("@Status", True)
                End If

                Using da As New SqlDataAdapter(cm)
                    da.Fill(ds)
                End Using
            End Using
        End Using

        Return ds.Tables(0)
    End Function

    ''' <summary>
    ''' Suggests an order above the highest ListOrder among enabled ratings only, on a step of ten.
    ''' maxOrder / 10 is a Double, and its conversion to Integer rounds to the nearest whole number
    ''' with halves going to the even one: 34 gives 3.4, then 3, then 40; 35 gives 3.5, then 4, then
    ''' 50; 25 gives 2.5, then 2, then 30. With no enabled ratings it returns 10.
    ''' </summary>
    Public Shared Function GetNextListOrder() As Integer
        Dim dt As DataTable = GetRatingList(True)

        If dt.Rows.Count > 0 Then
            'Get highest current list order
            Dim maxOrder As Integer = dt.AsEnumerable().Max(Function(row As DataRow) row.Field(Of Integer)("ListOrder"))

            'Number of tens, rounded to the nearest whole number
            Dim roundedTens As Integer = maxOrder / 10

            'New suggested order (add 10)
            Return (roundedTens * 10) + 10
        Else
            Return 10
        End If

    End Function

    ''' <summary>
    ''' Counts rows whose Status is True. Fewer than three returns the warning text, otherwise an
    ''' empty string. The table comes from the caller, so the check covers whatever rows the caller
    ''' holds rather than what is stored.
    ''' </summary>
    Public Shared Function ValidateRatings(ratings As DataTable) As String
        Dim warning As String = String.Empty

        'Check if Enabled
        Dim activeCount As Integer = 0

        For Each row As DataRow In ratings.Rows
            If CBool(row("Status")) = True Then
                activeCount += 1
            End If
        Next

        If activeCount < 3 Then
            warning = "Warning. At least 3 vendor ratings need to be enabled in order for the Vendor KPI engine to work as intended."
        End If

        Return warning
    End Function

    ''' <summary>
    ''' The first entry has an empty value and text, so the list starts with no choice. Then comes
    ''' one entry per enabled rating, with ID as value and Name as text, in the order the procedure
    ''' returns them.
    ''' </summary>
    Public Shared Function GetRatingsForDDL() As List(Of EasyLinkListItem)
        Dim items As New List(Of EasyLinkListItem)
        items.Add(New EasyLinkListItem("", ""))

        'Get rating DT
        Dim dt As DataTable = GetRatingList(True)

        'Add them to the DDL
        For Each r As DataRow In dt.Rows
            items.Add(New EasyLinkListItem(r("ID").ToString(), r("Name").ToString()))
        Next

        Return items
    End Function

    ''' <summary>
    ''' Status is not sent on insert. tr is attached only when given; Save always passes Nothing.
    ''' </summary>
    Private Sub AddNew(ByVal cn As SqlConnection, ByVal tr As SqlTransaction)
        Using cm As New SqlCommand("prINS_MenuDALDEFENVendorKPIRating", cn)
            ' Opens the connection only if it is not already open, so one open connection can
            ' serve several commands.
            If cm.Connection.State <> ConnectionState.Open Then
                cm.Connection.Open()
            End If

            If tr IsNot Nothing Then
                cm.Transaction = tr
            End If

            cm.CommandType = CommandType.StoredProcedure

            '' Add Parameters to SPROC
            cm.Parameters.AddWithValue("@Name", mName)
            cm.Parameters.AddWithValue("@ListOrder", mListOrder)
            cm.Parameters.AddWithValue("@Colour", mColour)
            cm.Parameters.AddWithValue("@InsertedByID", mUserID)

            cm.ExecuteNonQuery()

        End Using
    End Sub

    Private Sub Update(ByVal cn As SqlConnection, ByVal tr As SqlTransaction)
        Using cm As New SqlCommand("prUPD_MenuDALDEFENVendorKPIRating", cn)
            If cm.Connection.State <> ConnectionState.Open Then
                cm.Connection.Open()
            End If

            If tr IsNot Nothing Then
                cm.Transaction = tr
            End If

            cm.CommandType = CommandType.StoredProcedure

            '' Add Parameters to SPROC
            cm.Parameters.AddWithValue("@ID", mID)
            cm.Parameters.AddWithValue("@Name", mName)
            cm.Parameters.AddWithValue("@ListOrder", mListOrder)
            cm.Parameters.AddWithValue("@Colour", mColour)
            cm.Parameters.AddWithValue("@Status", mStatus)
            cm.Parameters.AddWithValue("@ModifiedByID", mUserID)

            cm.ExecuteNonQuery()

        End Using
    End Sub

End Class
End Namespace
