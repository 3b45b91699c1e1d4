' Holds one job's price fields, loads them from the job row and writes the amount back, optionally
' adding a price-change note. The constructor chosen decides whether UpdateJobAmount also writes
' MaterialSpend. After a successful update with auditing on, it saves a Price_Change note through
' JobNotes.SaveNotes. It returns the first error message, or an empty string.
Imports EasyServiceBusiness.EHADB
Imports System.Data.SqlClient

Namespace JobData
    Public Class JobPricing
        Private JobViewID As Integer
        Public JobAmount As Decimal
        Public JobStatus As Integer
        Public MaterialSpend As Decimal
        Private user As String
        ''' <summary>
        ''' Used only as the "from" value in the audit note; when omitted it defaults to 0, so the
        ''' note reports a change from zero.
        ''' </summary>
        Private origJobAmount As Decimal
        ''' <summary>
        ''' Only the five-argument constructor sets this to True; the other constructors leave it
        ''' False.
        ''' </summary>
        Private updateMaterialSpend As Boolean

        Public Sub New(ByVal gJobViewID As Integer)
            JobViewID = gJobViewID
        End Sub

        ''' <summary>
        ''' The Double arguments are converted implicitly to the Decimal fields.
        ''' </summary>
        Public Sub New(ByVal gJobViewID As Integer, ByVal gJobAmount As Double, ByVal gUser As String, Optional ByVal gOrigJobAmount As Double = 0)
            JobViewID = gJobViewID
            JobAmount = gJobAmount
            origJobAmount = gOrigJobAmount
            user = gUser

            updateMaterialSpend = False
        End Sub

        Public Sub New(ByVal gJobViewID As Integer, ByVal gJobAmount As Double, ByVal gMaterialSpend As Double, ByVal gUser As String, Optional ByVal gOrigJobAmount As Double = 0)
            JobViewID = gJobViewID
            JobAmount = gJobAmount
            origJobAmount = gOrigJobAmount
            MaterialSpend = gMaterialSpend
            user = gUser

            updateMaterialSpend = True
        End Sub

        ''' <summary>
        ''' Null columns load as 0. If no row matches, the fields keep their previous values.
        ''' </summary>
        Public Sub Load()
            Using cn As New SqlConnection(EasyServiceConn)
                Using cmd As New SqlCommand("prSEL_DALDEFENJobViewByID", cn)
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.Parameters.AddWithValue("@ID", JobViewID)
                    cmd.Connection.Open()
                    Using dr As SqlDataReader = cmd.ExecuteReader(CommandBehavior.CloseConnection)
                        While dr.Read
                            JobAmount = IIf(IsDBNull(dr("JobAmount")), 0, dr("JobAmount"))
                            MaterialSpend = IIf(IsDBNull(dr("materialspend")), 0, dr("materialspend"))
                            JobStatus = IIf(IsDBNull(dr("StatusID")), 0, dr("StatusID"))
                        End While
                    End Using
                End Using
            End Using
        End Sub

        Public Function UpdateJobAmount(Optional ByVal createAuditNote As Boolean = True) As String

            Dim sErr As String = ""
            Dim note As String = ""

            ' Decimal.Round defaults to rounding half to even, so 10.125 becomes 10.12 and 10.135
            ' becomes 10.14.
            JobAmount = Decimal.Round(JobAmount, 2)

            Dim sqlSaveAmount As String
            If updateMaterialSpend Then
                sqlSaveAmount = "UPDATE DALDEFENJobView SET JobAmount = @JobAmount, MaterialSpend = @MaterialSpend WHERE ID = @JobViewID"
            Else
                sqlSaveAmount = "UPDATE DALDEFENJobView SET JobAmount = @JobAmount WHERE ID = @JobViewID"
            End If

            Try
                Using cn As New SqlConnection(EasyServiceConn)
                    Using cmd As New SqlCommand(sqlSaveAmount, cn)
                        cmd.Parameters.AddWithValue("@JobAmount", JobAmount)
                        If updateMaterialSpend Then
                            cmd.Parameters.AddWithValue("@MaterialSpend", MaterialSpend)
                        End If
                        cmd.Parameters.AddWithValue("@JobViewID", JobViewID)
                        cmd.Connection.Open()
                        cmd.ExecuteNonQuery()
                    End Using
                End Using
            Catch ex As Exception
                sErr = "An error occurred while updating the Job Amount! Description: " & ex.Message
            End Try

            ' A note is written only when the update succeeded. With an empty or Nothing user,
            ' which VB compares equal to an empty string, the amount stays saved but an error
            ' message is returned.
            If createAuditNote Then
                If sErr = "" Then
                    ' With an original of 100 and a new amount of 125.5, the text reads "...
                    ' updated job amount from 100.00 to 125.50", with the current culture's
                    ' currency symbol.
                    note = user & " updated job amount from " & FormatCurrency(origJobAmount, 2) & " to " & FormatCurrency(JobAmount, 2)
                    If user <> String.Empty Then
                        Dim priceNote As JobNotes = New JobNotes(JobViewID, note, user, Enums.JobNoteTypes.Price_Change)
                        sErr = priceNote.SaveNotes()
                    Else
                        sErr = "No username supplied."
                    End If
                End If
            End If

            Return sErr

        End Function

    End Class
End Namespace
