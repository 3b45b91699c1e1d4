' Reads and writes invoice records, and the job-view rows linked to them, through SQL Server
' stored procedures and parameterized SQL over the EasyServiceConn connection string. An instance
' holds one invoice's state. The chosen constructor decides which of JobViewID and InvoiceID are
' set, and the instance methods read those fields. Shared methods work only from their arguments:
' they create invoices, recalculate totals, fetch grid data and set invoice state. Most write
' methods catch exceptions and return an error string that is empty on success, while the read
' methods let exceptions propagate.
Imports System.Data
Imports System.Data.SqlClient
Imports EasyBuildFinanceBusinessServices

Namespace JobData
Public Class JobInvoice

    ''' <summary>
    ''' Set only by the two-argument constructor and used as the row ID by SaveJobInvoiceDetails and
    ''' RemoveJob; with any other constructor it stays 0.
    ''' </summary>
    Private JobViewID As Integer
    Private InvoiceID As Integer
    ''' <summary>
    ''' Filled either by the four-argument constructor or by LoadInvoiceDetails, and written back by
    ''' UpdateInvoiceDetails.
    ''' </summary>
    Public InvoiceNumber As String
    Public InvoiceDate As String
    Public InvoiceNotes As String
    ''' <summary>
    ''' Set only by LoadInvoiceDetails, which falls back to True when the column is null.
    ''' </summary>
    Public InvoiceStatus As Boolean

    ''' <summary>
    ''' Returned by SaveInvoiceDetails: an empty ErrorMessage means success, and InvoiceID is
    ''' meaningful only then.
    ''' </summary>
    Public Structure InvoiceOutput
        Public InvoiceID As Integer
        Public ErrorMessage As String
    End Structure

    ''' <summary>
    ''' Use before UpdateInvoiceDetails; JobViewID is left at 0.
    ''' </summary>
    Sub New(ByVal gInvoiceID As Integer, ByVal gInvoiceNumber As String, gInvoiceDate As String, gNotes As String)
        Me.InvoiceID = gInvoiceID
        Me.InvoiceNumber = gInvoiceNumber
        Me.InvoiceDate = gInvoiceDate
        Me.InvoiceNotes = gNotes
    End Sub

    ''' <summary>
    ''' CInt converts the job view ID text, so a non-numeric value throws here, before any database
    ''' call.
    ''' </summary>
    Sub New(ByVal gJobViewID As String, ByVal gInvoiceID As Integer)
        Me.JobViewID = CInt(gJobViewID)
        Me.InvoiceID = gInvoiceID
    End Sub

    ''' <summary>
    ''' Sets only the key that LoadInvoiceDetails queries by.
    ''' </summary>
    Sub New(ByVal gInvoiceID As Integer)
        Me.InvoiceID = gInvoiceID
    End Sub

    Public Sub LoadInvoiceDetails()

        Using cn As New SqlConnection(EasyServiceConn)
            Using cmd As New SqlCommand("prSEL_DALDEFENJobViewInvoice", cn)

                With cmd
                    .CommandType = CommandType.StoredProcedure
                    .Connection.Open()

                    .Parameters.AddWithValue("@InvoiceID", Me.InvoiceID)

                    ' CloseConnection makes disposing the reader also close the connection.
                    Using dr As SqlDataReader = .ExecuteReader(CommandBehavior.CloseConnection)
                        While dr.Read
                            ' IIf evaluates both branches, which is harmless here because both
                            ' only read the same column; DBNull becomes an empty string.
                            Me.InvoiceNumber = IIf(IsDBNull(dr.Item("InvoiceNumber")), String.Empty, dr.Item("InvoiceNumber"))
                            Me.InvoiceDate = IIf(IsDBNull(dr.Item("InvoiceDate")), String.Empty, dr.Item("InvoiceDate"))
                            Me.InvoiceNotes = IIf(IsDBNull(dr.Item("Notes")), String.Empty, dr.Item("Notes"))
                            Me.InvoiceStatus = IIf(IsDBNull(dr.Item("InvoiceStatus")), True, dr.Item("InvoiceStatus"))

                        End While
                    End Using

                End With

            End Using
        End Using
    End Sub

    Public Shared Function SaveInvoiceDetails(InvoiceNumber As String, User As String) As InvoiceOutput
        Dim result As New InvoiceOutput

        Try
            Using cn As New SqlConnection(EasyServiceConn)
                Using cmd As New SqlCommand("prINS_DALDEFENJobInvoice", cn)

                    With cmd
                        .Connection.Open()
                        .CommandType = CommandType.StoredProcedure
                        ' The declared size of 20 means longer invoice numbers or user names are
                        ' cut to 20 characters when sent.
                        .Parameters.Add("@InvoiceNumber", SqlDbType.VarChar, 20)
                        .Parameters("@InvoiceNumber").Value = InvoiceNumber

                        .Parameters.Add("@AddedBy", SqlDbType.VarChar, 20)
                        .Parameters("@AddedBy").Value = User

                        .Parameters.Add("@InvoiceID", SqlDbType.VarChar, 50).Direction = ParameterDirection.Output
                        .ExecuteNonQuery()

                        ' The VarChar output value is converted to Integer here, so a null or
                        ' non-numeric value throws and is reported through ErrorMessage.
                        result.InvoiceID = .Parameters("@InvoiceID").Value
                        result.ErrorMessage = ""

                    End With
                End Using

            End Using
        Catch ex As Exception
            ' On failure InvoiceID keeps its default of 0.
            result.ErrorMessage = "An error occurred while saving! Description:" & ex.Message
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Attaches the job-view row JobViewID to invoice InvoiceID, so it needs the two-argument
    ''' constructor. RemoveJob reverses this by clearing InvoiceID and setting Status to 2. The
    ''' invoice total is not recalculated here.
    ''' </summary>
    Public Function SaveJobInvoiceDetails() As String
        Dim result As String = ""
        Try
            Dim sqlUpdate As String = "UPDATE DALDEFENJobView SET Status = 3, InvoiceID = @InvoiceID WHERE ID = @JobViewID"
            Using cnUpdate As New SqlConnection(EasyServiceConn)
                Using cmdUpdate As New SqlCommand(sqlUpdate, cnUpdate)
                    With cmdUpdate
                        .Parameters.AddWithValue("@InvoiceID", InvoiceID)
                        .Parameters.AddWithValue("@JobViewID", JobViewID)

                        cmdUpdate.Connection.Open()
                        cmdUpdate.ExecuteNonQuery()
                    End With
                End Using
            End Using
        Catch ex As Exception
            result = "An error occurred while updating Invoice status! Description: " & ex.Message
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Writes the public fields back by InvoiceID. The affected-row count is ignored, so an unknown
    ''' ID still returns an empty string.
    ''' </summary>
    Public Function UpdateInvoiceDetails() As String
        Dim result As String = ""
        Try
            Dim sqlUpdate As String = "UPDATE DALDEFENJobViewInvoice SET InvoiceNumber = @InvoiceNumber, InvoiceDate = @InvoiceDate, Notes = @InvoiceNotes WHERE ID = @InvoiceID"
            Using cnUpdate As New SqlConnection(EasyServiceConn)
                Using cmdUpdate As New SqlCommand(sqlUpdate, cnUpdate)
                    With cmdUpdate
                        .Parameters.AddWithValue("@InvoiceNumber", InvoiceNumber)
                        .Parameters.AddWithValue("@InvoiceDate", InvoiceDate)
                        .Parameters.AddWithValue("@InvoiceNotes", InvoiceNotes)
                        .Parameters.AddWithValue("@InvoiceID", InvoiceID)

                        cmdUpdate.Connection.Open()
                        cmdUpdate.ExecuteNonQuery()
                    End With
                End Using
            End Using
        Catch ex As Exception
            result = "An error occurred while updating Invoice details! Description: " & ex.Message
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Opens a dedicated connection with no transaction and turns any exception into a message; an
    ''' empty string means the total was saved.
    ''' </summary>
    Public Shared Function SaveInvoiceTotal(InvoiceID As Integer) As String

        Dim result As String = String.Empty

        Try
            Using cn As New SqlConnection(EasyServiceConn)
                SaveInvoiceTotal(cn, Nothing, InvoiceID)
            End Using
        Catch ex As Exception
            result = "An error occurred while updating Invoice status! Description: " & ex.Message
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Works on a connection and transaction owned by the caller. It opens the connection only if
    ''' it is not already open and never closes it, so several calls can share one transaction.
    ''' </summary>
    Protected Friend Shared Sub SaveInvoiceTotal(cn As SqlConnection, tr As SqlTransaction, invoiceID As Integer)
        Using cmd As SqlCommand = cn.CreateCommand
            If cmd.Connection.State <> ConnectionState.Open Then
                cmd.Connection.Open()
            End If
            ' A command on a connection with an active transaction must be enlisted in it, so tr
            ' is attached whenever one is given.
            If tr IsNot Nothing Then
                cmd.Transaction = tr
            End If

            cmd.CommandText = "prUPD_DALDEFENJobViewInvoice"
            cmd.CommandType = CommandType.StoredProcedure

            cmd.Parameters.AddWithValue("@InvoiceID", invoiceID)

            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Returns GST as a fraction of the invoiced total, not an amount. For example, TotalGST 10 and
    ''' TotalInvoiced 110 give about 0.0909. The ID is sent as a string parameter.
    ''' </summary>
    Public Shared Function GetInvoicedGSTValue(InvoiceID As String) As Decimal
        Dim gstRatio As Decimal
        Dim invoicedGST As Decimal
        Dim invoicedTotal As Decimal

        Dim SQL As String = "SELECT TotalGST, TotalInvoiced FROM DALDEFENJobViewInvoice WHERE ID = @InvoiceID"
        Using cn As New SqlConnection(EasyServiceConn)
            Using cmd = New SqlCommand(SQL, cn)
                With cmd
                    .Parameters.AddWithValue("@InvoiceID", InvoiceID)

                    cmd.Connection.Open()
                    Using dr As SqlDataReader = cmd.ExecuteReader(CommandBehavior.CloseConnection)
                        While dr.Read()
                            If Not IsDBNull(dr.Item("TotalGST")) Then
                                invoicedGST = dr.Item("TotalGST")
                            Else
                                invoicedGST = 0
                            End If
                            If Not IsDBNull(dr.Item("TotalInvoiced")) Then
                                invoicedTotal = dr.Item("TotalInvoiced")
                            Else
                                invoicedTotal = 0
                            End If
                        End While
                    End Using
                End With
            End Using
        End Using

        ' A missing row or a null or zero total gives 0 instead of dividing by zero.
        If invoicedTotal = 0 Then
            gstRatio = 0
        Else
            gstRatio = invoicedGST / invoicedTotal
        End If

        Return gstRatio
    End Function

    ''' <summary>
    ''' A filter is sent only when its argument is nonzero, so 0 means no filter by vendor or client
    ''' company. Only the first result table is returned.
    ''' </summary>
    Public Shared Function GetInvoiceGridData(Optional ByVal vendorID As Integer = 0, Optional clientCompanyID As Integer = 0) As DataTable

        Dim ds As New DataSet

        Using cn As New SqlConnection(EasyServiceConn)
            Using cmd As New SqlCommand("prSEL_DALDEFENJobViewInvoice", cn)
                With cmd
                    .CommandType = CommandType.StoredProcedure
                    If vendorID <> 0 Then
                        .Parameters.AddWithValue("@VendorID", vendorID)
                    End If
                    If clientCompanyID <> 0 Then
                        .Parameters.AddWithValue("@ClientCompanyID", clientCompanyID)
                    End If
                    ' Because the connection is opened beforehand, Fill leaves it open, and it is
                    ' closed explicitly below.
                    .Connection.Open()

                    Using da As New SqlDataAdapter(cmd)
                        da.Fill(ds)
                    End Using

                    .Connection.Close()
                End With
            End Using
        End Using

        Return ds.Tables(0)
    End Function

    ''' <summary>
    ''' Lists the jobs on one invoice. Vendor and client filters come from the user's permissions
    ''' rather than from the caller.
    ''' </summary>
    Public Shared Function GetInvoiceJobGridData(invoiceID As Integer, userID As Integer) As DataTable

        Dim ds As New DataSet

        Using cn As New SqlConnection(EasyServiceConn)
            Using cmd As New SqlCommand("prSEL_DALDEFENInvoiceJob", cn)
                With cmd
                    .CommandType = CommandType.StoredProcedure
                    .Parameters.AddWithValue("@InvoiceID", invoiceID)

                    Dim vendorID As Integer = 0
                    Dim clientCompanyID As Integer = 0

                    ' The filters use whatever values vendorID and clientCompanyID hold after
                    ' GetUserVendorClient returns True; a zero, or a False result, leaves that
                    ' filter off.
                    If ApplicationServices.Permission.GetUserVendorClient(userID, vendorID, clientCompanyID) Then
                        If vendorID <> 0 Then
                            .Parameters.AddWithValue("@VendorID", vendorID)
                        End If
                        If clientCompanyID <> 0 Then
                            .Parameters.AddWithValue("@ClientCompanyID", clientCompanyID)
                        End If
                    End If

                    .Connection.Open()

                    Using da As New SqlDataAdapter(cmd)
                        da.Fill(ds)
                    End Using

                    .Connection.Close()
                End With
            End Using
        End Using

        Return ds.Tables(0)
    End Function

    ''' <summary>
    ''' Returns only the procedure name; executing it is left to the caller.
    ''' </summary>
    Public Shared Function GetInvoiceJobExportSelect() As String
        Return "prSEL_DALDEFENInvoiceJobExport"
    End Function

    ''' <summary>
    ''' Reads one job's status as the invoice status. TOP 1 has no ORDER BY, so when the jobs'
    ''' statuses differ, which one is returned is not fixed.
    ''' </summary>
    Public Shared Function GetInvoiceStatus(InvoiceID As Integer) As Integer
        Dim status As Integer
        Dim SQL As String = "SELECT TOP 1 status FROM DALDEFENJobView WHERE invoiceid = @InvoiceID"
        Using cn As New SqlConnection(EasyServiceConn)
            Using cmd = New SqlCommand(SQL, cn)
                cmd.Parameters.AddWithValue("@InvoiceID", InvoiceID)

                cmd.Connection.Open()

                Dim objStatus As Object = cmd.ExecuteScalar

                ' When no job references the invoice, ExecuteScalar returns Nothing rather than
                ' DBNull; that also converts to 0 in the Else branch.
                If IsDBNull(objStatus) Then
                    status = 0
                Else
                    status = objStatus
                End If

                cmd.Connection.Close()
            End Using
        End Using
        Return status
    End Function

    ''' <summary>
    ''' Detaches the job from the invoice, then recalculates the invoice total only if the detach
    ''' succeeded, so the first error message is the one returned.
    ''' </summary>
    Public Function RemoveJob() As String
        Dim result As String = ""

        Try
            Dim sqlUpdate As String = "UPDATE DALDEFENJobView SET InvoiceID = NULL, Status = 2 WHERE ID = @JobViewID"
            Using cnUpdate As New SqlConnection(EasyServiceConn)
                Using cmdUpdate As New SqlCommand(sqlUpdate, cnUpdate)
                    cmdUpdate.Parameters.AddWithValue("@JobViewID", JobViewID)
                    cmdUpdate.Connection.Open()
                    cmdUpdate.ExecuteNonQuery()
                End Using
            End Using
        Catch ex As Exception
            result = "An error occurred while removing a job from an invoice! Description: " & ex.Message
        End Try

        If result = "" Then
            result = SaveInvoiceTotal(InvoiceID)
        End If

        Return result
    End Function

    ''' <summary>
    ''' Unlike the other write methods, this one has no error handling, so database exceptions reach
    ''' the caller.
    ''' </summary>
    Public Shared Sub SetInvoiceStatus(invoiceID As Integer, invoiceStatus As Boolean)
        Using cn As New SqlConnection(EasyServiceConn)
            Using cmd As New SqlCommand("prUPD_DALDEFENJobViewInvoiceState", cn)

                With cmd
                    .CommandType = CommandType.StoredProcedure
                    .Connection.Open()

                    .Parameters.AddWithValue("@InvoiceID", invoiceID)
                    .Parameters.AddWithValue("@InvoiceStatus", invoiceStatus)

                    .ExecuteNonQuery()

                End With

            End Using
        End Using

    End Sub

End Class
End Namespace
