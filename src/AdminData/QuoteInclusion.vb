' Represents one quote inclusion row and moves it to and from the database through stored
' procedures. An instance built from an ID is filled by Load. One built from a description, type
' and user has ID 0, so Save inserts it, while any other ID makes Save update the existing row.
' Two shared functions return many rows at once: one gives a raw DataTable, optionally filtered by
' status, and the other gives objects for a set of IDs passed as a table parameter.
Imports System.Data.SqlClient

Namespace AdminData
    Public Class QuoteInclusion
        Private mID As Integer
        Private mDesc As String
        ''' <summary>
        ''' Status starts False on new instances; the insert does not send it, while Update does.
        ''' </summary>
        Private mStatus As Boolean
        Private mType As String
        Private mInsertedBy As Integer
        Private mInsertedDate As Date

        Public Property ID As Integer
            Get
                Return Me.mID
            End Get
            Set(value As Integer)
                Me.mID = value
            End Set
        End Property
        Public Property ItemDescription As String
            Get
                Return Me.mDesc
            End Get
            Set(value As String)
                Me.mDesc = value
            End Set
        End Property
        Public Property Status As Boolean
            Get
                Return Me.mStatus
            End Get
            Set(value As Boolean)
                Me.mStatus = value
            End Set
        End Property
        Public Property Type As String
            Get
                Return Me.mType
            End Get
            Set(value As String)
                Me.mType = value
            End Set
        End Property
        Public Property InsertedByID As Integer
            Get
                Return Me.mInsertedBy
            End Get
            Set(value As Integer)
                Me.mInsertedBy = value
            End Set
        End Property
        Public Property InsertedDate As Date
            Get
                Return Me.mInsertedDate
            End Get
            Set(value As Date)
                Me.mInsertedDate = value
            End Set
        End Property
        Public Sub New(ByVal inclusionID As Integer)
            mID = inclusionID
        End Sub
        ''' <summary>
        ''' Builds an unsaved inclusion; an mID of 0 is the marker Save uses to choose the insert
        ''' path.
        ''' </summary>
        Public Sub New(ByVal desc As String, ByVal type As String, ByVal userID As Integer)
            mID = 0
            mDesc = desc
            mType = type
            Me.InsertedByID = userID
        End Sub
        ''' <summary>
        ''' Used only by the ID-list overload of GetQuoteInclusions, which sets the properties
        ''' itself.
        ''' </summary>
        Private Sub New()

        End Sub
        ''' <summary>
        ''' Reads the row for mID. If several rows come back, the last one wins; if none do, the
        ''' fields keep their current values. A null InsertedDate becomes Nothing, which for a Date
        ''' is its default value.
        ''' </summary>
        Public Sub Load()
            Using cn As New SqlConnection(DatabaseCore.EasyServiceConn)
                Using cm As New SqlCommand("prSEL_DALDEFENQuoteInclusion", cn)
                    cm.CommandType = CommandType.StoredProcedure
                    cm.Connection.Open()
                    cm.Parameters.AddWithValue("@ID", mID)
                    Using dr As SqlDataReader = cm.ExecuteReader(CommandBehavior.CloseConnection)
                        While dr.Read
                            Me.mID = IIf(IsDBNull(dr("ID")), 0, dr("ID"))
                            Me.mDesc = IIf(IsDBNull(dr("ItemDescription")), String.Empty, dr("ItemDescription"))
                            Me.mStatus = IIf(IsDBNull(dr("Status")), False, dr("Status"))
                            Me.mType = IIf(IsDBNull(dr("Type")), String.Empty, dr("Type"))
                            Me.mInsertedBy = IIf(IsDBNull(dr("InsertedByID")), 0, dr("InsertedByID"))
                            Me.mInsertedDate = IIf(IsDBNull(dr("InsertedDate")), Nothing, dr("InsertedDate"))
                        End While
                    End Using
                End Using
            End Using
        End Sub
        ''' <summary>
        ''' Chooses insert or update from mID and gives both the same connection, without a
        ''' transaction; the Using block closes the connection that AddNew or Update opened.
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
        Public Shared Function GetQuoteInclusions(ByVal status As Nullable(Of Boolean)) As DataTable
            Dim ds As New DataSet
            Using cn As New SqlConnection(DatabaseCore.EasyServiceConn)
                Using cm As New SqlCommand("prSEL_DALDEFENQuoteInclusion", cn)
                    cm.CommandType = CommandType.StoredProcedure
                    cm.Connection.Open()
                    If status.HasValue Then cm.Parameters.AddWithValue("@Status", status.Value)
                    Using da As New SqlDataAdapter(cm)
                        da.Fill(ds)
                    End Using
                End Using
            End Using
            Return ds.Tables(0)
        End Function
        ''' <summary>
        ''' Sends inclusionNotes as a table-valued parameter, so its columns must fit the table type
        ''' the procedure expects. Type and InsertedDate are not read here and stay at their
        ''' defaults on the returned objects.
        ''' </summary>
        Public Shared Function GetQuoteInclusions(ByVal inclusionNotes As DataTable) As List(Of QuoteInclusion)
            Dim list As New List(Of QuoteInclusion)
            Using cn As New SqlConnection(DatabaseCore.EasyServiceConn)
                Using cm As New SqlCommand("prSEL_DALDEFENQuoteInclusionsByIDList", cn)
                    cm.CommandType = CommandType.StoredProcedure
                    cm.Connection.Open()
                    Dim p As New SqlParameter("@InclusionList", SqlDbType.Structured)
                    p.Value = inclusionNotes
                    cm.Parameters.Add(p)
                    Using dr As SqlDataReader = cm.ExecuteReader(CommandBehavior.CloseConnection)
                        While dr.Read
                            Dim qi As New QuoteInclusion
                            qi.ID = IIf(IsDBNull(dr("ID")), 0, dr("ID"))
                            qi.ItemDescription = IIf(IsDBNull(dr("ItemDescription")), String.Empty, dr("ItemDescription"))
                            qi.Status = IIf(IsDBNull(dr("Status")), False, dr("Status"))
                            qi.InsertedByID = IIf(IsDBNull(dr("InsertedByID")), 0, dr("InsertedByID"))
                            list.Add(qi)
                        End While
                    End Using
                End Using
            End Using
            Return list
        End Function
        ''' <summary>
        ''' Opens the connection only if the caller has not already done so, and joins tr when one
        ''' is given. The new row's ID is not read back, so mID stays 0 after the call.
        ''' </summary>
        Private Sub AddNew(ByVal cn As SqlConnection, ByVal tr As SqlTransaction)
            Using cm As New SqlCommand("prINS_DALDEFENQuoteInclusion", cn)
                If cm.Connection.State <> ConnectionState.Open Then cm.Connection.Open()
                If Not tr Is Nothing Then cm.Transaction = tr

                cm.CommandType = CommandType.StoredProcedure
                cm.Parameters.AddWithValue("@ItemDescription", mDesc)
                cm.Parameters.AddWithValue("@Type", mType)
                cm.Parameters.AddWithValue("@InsertedByID", mInsertedBy)
                cm.ExecuteNonQuery()

            End Using
        End Sub
        ''' <summary>
        ''' Handles the connection and transaction the same way as AddNew; the row is matched by
        ''' mID, and InsertedByID is not sent.
        ''' </summary>
        Private Sub Update(ByVal cn As SqlConnection, ByVal tr As SqlTransaction)
            Using cm As New SqlCommand("prUPD_DALDEFENQuoteInclusion", cn)
                If cm.Connection.State <> ConnectionState.Open Then cm.Connection.Open()
                If Not tr Is Nothing Then cm.Transaction = tr

                cm.CommandType = CommandType.StoredProcedure
                cm.Parameters.AddWithValue("@ItemDescription", mDesc)
                cm.Parameters.AddWithValue("@Type", mType)
                cm.Parameters.AddWithValue("@Status", mStatus)
                cm.Parameters.AddWithValue("@ID", mID)
                cm.ExecuteNonQuery()

            End Using
        End Sub
    End Class
End Namespace
