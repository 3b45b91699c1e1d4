' Maps one row of set-price product data between SQL Server stored procedures and an in-memory
' object that holds description, price, cost, status and the inserting user. A caller either
' builds a new object from values or builds one from an ID and calls Load, then calls Save, which
' inserts when the ID is 0 and updates otherwise. Both Save paths open a single connection and
' pass it to the private AddNew or Update. Two shared overloads named GetSetPriceProducts read
' many rows: one returns a raw DataTable, optionally filtered by status, and one returns objects
' for a supplied table of IDs.
Option Explicit On
Option Strict On
Imports Microsoft.VisualBasic
Imports System
Imports System.Collections.Generic
Imports System.Data
Imports System.Data.SqlClient

Namespace AdminData
    Public Class SetPriceProduct

#Region " Instance Fields "
        ''' <summary>
        ''' Zero means the record has not been stored yet; Save uses this value to choose between
        ''' insert and update.
        ''' </summary>
        Private mID As Integer
        Private mDesc As String
        Private mStatus As Boolean
        Private mPrice As Decimal
        Private mCost As Decimal
        Private mInsertedBy As Integer
        Private mInsertedDate As DateTime
#End Region

#Region " Public Properties "
        Public Property ID() As Integer
            Get
                Return mID
            End Get
            Set(ByVal Value As Integer)
                mID = Value
            End Set
        End Property
        Public Property ItemDescription() As String
            Get
                Return mDesc
            End Get
            Set(ByVal Value As String)
                mDesc = Value
            End Set
        End Property
        Public Property Status() As Boolean
            Get
                Return mStatus
            End Get
            Set(ByVal Value As Boolean)
                mStatus = Value
            End Set
        End Property
        Public Property Price() As Decimal
            Get
                Return mPrice
            End Get
            Set(ByVal Value As Decimal)
                mPrice = Value
            End Set
        End Property
        Public Property Cost() As Decimal
            Get
                Return mCost
            End Get
            Set(ByVal Value As Decimal)
                mCost = Value
            End Set
        End Property
        Public Property InsertedByID() As Integer
            Get
                Return mInsertedBy
            End Get
            Set(ByVal Value As Integer)
                mInsertedBy = Value
            End Set
        End Property

#End Region ' Public Properties

#Region " Constructors "
        ''' <summary>
        ''' Use this for an existing record: only the ID is set, so call Load before reading the
        ''' other properties.
        ''' </summary>
        Public Sub New(ByVal setPriceID As Integer)
            Me.mID = setPriceID
        End Sub

        ''' <summary>
        ''' The ID is forced to 0 so that Save inserts. Status is not set here and stays False, and
        ''' AddNew does not send it anyway.
        ''' </summary>
        Public Sub New(ByVal desc As String, ByVal price As Decimal, ByVal cost As Decimal, ByVal userID As Integer)
            Me.mID = 0
            mDesc = desc
            mPrice = price
            mCost = cost
            mInsertedBy = userID
        End Sub

        ''' <summary>
        ''' Left private so outside code must supply an ID or values; the list overload of
        ''' GetSetPriceProducts uses it and then fills the object through the property setters.
        ''' </summary>
        Private Sub New()
        End Sub

#End Region ' Constructors

#Region " Public Methods "
        Public Sub Load()
            Using cn As New SqlConnection(DatabaseCore.EasyServiceConn)
                Using cmd As New SqlCommand("prSEL_DALDEFENSetPriceProduct", cn)
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.Connection.Open()
                    cmd.Parameters.AddWithValue("@ID", mID)
                    Using dr As SqlDataReader = cmd.ExecuteReader(CommandBehavior.CloseConnection)
                        While dr.Read
                            ' Each DBNull column falls back to a default (0, empty string, False
                            ' or DateTime.MinValue) instead of throwing in the conversion.
                            mID = CInt(IIf(IsDBNull(dr.Item("ID")), 0, dr.Item("ID")))
                            mDesc = CStr(IIf(IsDBNull(dr.Item("ItemDescription")), String.Empty, dr.Item("ItemDescription")))
                            mStatus = CBool(IIf(IsDBNull(dr.Item("Status")), False, dr.Item("Status")))
                            mPrice = CDec(IIf(IsDBNull(dr.Item("Price")), 0, dr.Item("Price")))
                            mCost = CDec(IIf(IsDBNull(dr.Item("Cost")), 0, dr.Item("Cost")))
                            mInsertedBy = CInt(IIf(IsDBNull(dr.Item("InsertedByID")), 0, dr.Item("InsertedByID")))
                            mInsertedDate = CDate(IIf(IsDBNull(dr.Item("InsertedDate")), New DateTime, dr.Item("InsertedDate")))
                        End While
                    End Using
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' The transaction argument is always Nothing here, so each insert or update runs on its
        ''' own. AddNew does not change mID, so the object still reads as new afterwards.
        ''' </summary>
        Public Sub Save()
            Using cn As New SqlConnection(DatabaseCore.EasyServiceConn)
                cn.Open()
                If Me.mID = 0 Then
                    AddNew(cn, Nothing)
                Else
                    Update(cn, Nothing)
                End If
            End Using
        End Sub

        Public Shared Function GetSetPriceProducts(ByVal status As Nullable(Of Boolean)) As DataTable
            Dim ds As New DataSet
            Using cn As New SqlConnection(DatabaseCore.EasyServiceConn)
                Using cmd As New SqlCommand("prSEL_DALDEFENSetPriceProduct", cn)
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.Connection.Open()

                    If status.HasValue Then
                        cmd.Parameters.AddWithValue("@Status", status.Value)
                    End If

                    Using da As New SqlDataAdapter(cmd)
                        da.Fill(ds)
                    End Using
                End Using
            End Using

            ' Only the first result set is returned; DataSet.Tables(0) throws if the procedure
            ' returns none.
            Return ds.Tables(0)
        End Function

        Public Shared Function GetSetPriceProducts(ByVal setPriceProducts As DataTable) As List(Of SetPriceProduct)
            Dim products As New List(Of SetPriceProduct)

            Using cn As New SqlConnection(DatabaseCore.EasyServiceConn)
                Using cmd As New SqlCommand("prSEL_DALDEFENSetPriceProductsByIDList", cn)
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.Connection.Open()

                    Dim param As New SqlParameter("@ProductList", SqlDbType.Structured)
                    param.Value = setPriceProducts
                    cmd.Parameters.Add(param)

                    Using dr As SqlDataReader = cmd.ExecuteReader(CommandBehavior.CloseConnection)
                        Dim product As SetPriceProduct
                        While dr.Read
                            ' InsertedDate is not read on this path and keeps its default value.
                            product = New SetPriceProduct
                            product.ID = CInt(IIf(IsDBNull(dr.Item("ID")), 0, dr.Item("ID")))
                            product.ItemDescription = CStr(IIf(IsDBNull(dr.Item("ItemDescription")), String.Empty, dr.Item("ItemDescription")))
                            product.Cost = CDec(IIf(IsDBNull(dr.Item("Cost")), 0, dr.Item("Cost")))
                            product.Price = CDec(IIf(IsDBNull(dr.Item("Price")), 0, dr.Item("Price")))
                            product.Status = CBool(IIf(IsDBNull(dr.Item("Status")), False, dr.Item("Status")))
                            product.InsertedByID = CInt(IIf(IsDBNull(dr.Item("InsertedByID")), 0, dr.Item("InsertedByID")))
                            products.Add(product)
                        End While
                    End Using
                End Using
            End Using

            Return products
        End Function
#End Region

#Region " Private Methods "
        ''' <summary>
        ''' Sends description, price, cost and inserting user, but not status. The connection is
        ''' opened only if the caller has not already opened it.
        ''' </summary>
        Private Sub AddNew(ByVal cn As SqlConnection, ByVal tr As SqlTransaction)
            Using cmd As New SqlCommand("prINS_DALDEFENSetPriceProduct", cn)
                If Not cmd.Connection.State = ConnectionState.Open Then cmd.Connection.Open()
                If Not tr Is Nothing Then cmd.Transaction = tr
                cmd.CommandType = CommandType.StoredProcedure

                cmd.Parameters.AddWithValue("@ItemDescription", mDesc)
                cmd.Parameters.AddWithValue("@Price", mPrice)
                cmd.Parameters.AddWithValue("@Cost", mCost)
                cmd.Parameters.AddWithValue("@InsertedByID", mInsertedBy)

                cmd.ExecuteNonQuery()
            End Using
        End Sub
        ''' <summary>
        ''' Unlike AddNew, this sends Status and ID but not InsertedByID, so the inserting user
        ''' can't be changed after the insert.
        ''' </summary>
        Private Sub Update(ByVal cn As SqlConnection, ByVal tr As SqlTransaction)
            Using cmd As New SqlCommand("prUPD_DALDEFENSetPriceProduct", cn)
                If Not cmd.Connection.State = ConnectionState.Open Then cmd.Connection.Open()
                If Not tr Is Nothing Then cmd.Transaction = tr
                cmd.CommandType = CommandType.StoredProcedure

                cmd.Parameters.AddWithValue("@ItemDescription", mDesc)
                cmd.Parameters.AddWithValue("@Price", mPrice)
                cmd.Parameters.AddWithValue("@Cost", mCost)
                cmd.Parameters.AddWithValue("@Status", mStatus)
                cmd.Parameters.AddWithValue("@ID", mID)
                cmd.ExecuteNonQuery()
            End Using
        End Sub
#End Region

    End Class
End Namespace
