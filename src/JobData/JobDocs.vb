' Reads, stores, deletes and reopens a job's file attachments through stored procedures on
' EasyServiceConn. The shared functions need no instance, but the instance methods use state set
' by one of two constructors. The (Integer, String, Integer) overload fills DocID, User and
' JobViewID for DeleteDoc. The (Integer, Integer, Integer) overload fills JobViewID, userID and
' AttachmentTypeID for SaveDoc. Fields the chosen constructor leaves unset stay 0 or Nothing and
' are still sent to the database.
Imports System.Data.SqlClient
Namespace JobData
Public Class JobDocs

#Region "Variables"
    ''' <summary>
    ''' Job the attachment belongs to; DeleteDoc replaces it with the job ID returned by the delete
    ''' procedure.
    ''' </summary>
    Private JobViewID As Integer
    Private DocID As Integer
    Private User As String
    Private userID As Integer
    Private AttachmentTypeID As Integer
#End Region

#Region "Constructors"
    ''' <summary>
    ''' Overload resolution picks this one when the second argument is a String; it prepares an
    ''' instance for DeleteDoc.
    ''' </summary>
    Public Sub New(ByVal gDocID As Integer, ByVal gUser As String, ByVal gJobID As Integer)
        DocID = gDocID
        User = gUser
        JobViewID = gJobID
    End Sub

    Public Sub New(ByVal gJobViewID As Integer, ByVal gUserID As Integer, ByVal attachmentTypeID As Integer)
        JobViewID = gJobViewID
        userID = gUserID
        Me.AttachmentTypeID = attachmentTypeID
    End Sub
#End Region

#Region "Shared Functions"
    Public Shared Function GetDocGridDT(ByVal jobID As Integer) As DataTable
        Dim ds As New DataSet
        Using cn As New SqlConnection(EasyServiceConn)
            Using cmd As New SqlCommand("prSEL_DALDEFENJobViewDoc", cn)
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.AddWithValue("@JobID", jobID)
                cmd.Connection.Open()
                Using da As New SqlClient.SqlDataAdapter(cmd)
                    da.Fill(ds)
                End Using
            End Using
        End Using
        Return ds.Tables(0)
    End Function

    Public Shared Function GetDocComments(ByVal DocID As Integer, jobID As Integer) As String
        Dim ds As New DataSet
        Using cn As New SqlConnection(EasyServiceConn)
            Using cmd As New SqlCommand("prSEL_DALDEFENJobViewDoc", cn)
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.AddWithValue("@ID", DocID)
                cmd.Parameters.AddWithValue("@JobID", jobID)
                cmd.Connection.Open()
                Using da As New SqlClient.SqlDataAdapter(cmd)
                    da.Fill(ds)
                    ' Returns the Comments of attachment DocID. An empty result set throws here.
                    ' Returning inside the Using blocks still disposes the adapter, command and
                    ' connection.
                    Return ds.Tables(0).Rows(0)("Comments")
                End Using
            End Using
        End Using
    End Function
#End Region

#Region "Functions"
    ''' <summary>
    ''' Looks up the name, deletes by DocID, then adds an audit note to the job ID that the delete
    ''' procedure returns. Returns the SaveNotes result, or an error text when no job ID came back.
    ''' </summary>
    Public Function DeleteDoc() As String
        Dim result As String = String.Empty
        ' Read before the delete runs, so the audit note can still name the attachment.
        Dim docName As String = GetDocName(DocID, JobViewID)
        'Delete the doc with the given id
        Using cn As New SqlConnection(EasyServiceConn)
            Using cmd As New SqlCommand("prDEL_DALDEFENJobViewDoc", cn)
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.AddWithValue("@AttachmentID", DocID)
                cmd.Connection.Open()
                ' ExecuteScalar gives the first column of the first row, or Nothing when no rows
                ' come back; Nothing becomes job 0, which skips the note below.
                Dim res = cmd.ExecuteScalar
                If res Is Nothing Then
                    JobViewID = 0
                Else
                    JobViewID = res
                End If
            End Using
        End Using

        ' For user U and document name report this gives "U deleted attachment report".
        Dim auditNote = String.Format("{0} deleted attachment {1}", User, docName)
        If JobViewID <> 0 Then
            'Add an audit note with description 'User +deleted attachment+attachment name'
            Dim jobNote As New JobNotes(JobViewID, auditNote, User, Enums.JobNoteTypes.Document)
            result = jobNote.SaveNotes
        Else
            result = "Job Audit note failed. Couldn't find job ID."
        End If
        Return result
    End Function

    Private Function GetDocName(ByVal DocID As Integer, ByVal jobID As Integer) As String
        Dim docName As String
        Using cn As New SqlConnection(EasyServiceConn)
            Using cmd As New SqlCommand("prSEL_DALDEFENJobViewDoc", cn)
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.AddWithValue("@ID", DocID)
                cmd.Parameters.AddWithValue("@JobID", jobID)
                cmd.Connection.Open()
                docName = cmd.ExecuteScalar
            End Using
        End Using
        Return docName
    End Function

    ''' <summary>
    ''' Opens and disposes its own connection and passes no transaction, so the insert commits on
    ''' its own.
    ''' </summary>
    Public Sub SaveDoc(ByVal filePath As String, ByVal fileLength As Integer, ByVal fileStream As System.IO.Stream, Optional ByVal Comments As String = Nothing)
        Using cn As New SqlConnection(EasyServiceConn)
            SaveDoc(cn, Nothing, filePath, fileLength, fileStream, Comments)
        End Using
    End Sub

    ''' <summary>
    ''' Runs on the caller's connection and opens it only if it is closed. It joins tr when one is
    ''' given, so the insert commits or rolls back with the caller's other work. The connection is
    ''' left open for the caller.
    ''' </summary>
    Public Sub SaveDoc(ByVal cn As SqlConnection, ByVal tr As SqlTransaction, ByVal filePath As String, ByVal fileLength As String, ByVal fileStream As System.IO.Stream, Optional ByVal Comments As String = Nothing)
        Dim fileType As String
        Dim filename As String
        ' For "C:\docs\report.pdf" the extension is ".pdf", sent as @FileType (VarChar 5, dot
        ' included). The name is "report", sent as @FileName (VarChar 100).
        fileType = System.IO.Path.GetExtension(filePath)
        filename = System.IO.Path.GetFileNameWithoutExtension(filePath)

        ' VB declares the upper bound, not the count, so the bound is fileLength - 1.
        Dim fileAtt(fileLength - 1) As Byte
        ' A stream may hand out fewer bytes a read than asked, so reading goes on to fileLength.
        fileStream.ReadAtLeast(fileAtt, fileLength, False)

        ' fileAtt holds fileLength bytes, and a fileLength of 0 gives an empty array. ReadAtLeast
        ' is told not to throw at end of stream, so a stream shorter than fileLength leaves the
        ' remaining bytes zero.
        Using cmd = cn.CreateCommand
            If cmd.Connection.State <> ConnectionState.Open Then
                cmd.Connection.Open()
            End If
            If Not tr Is Nothing Then
                cmd.Transaction = tr
            End If
            cmd.CommandType = CommandType.StoredProcedure
            cmd.CommandText = "prINS_DALDEFENJobDoc"
            cmd.Parameters.Add("@JobViewID", SqlDbType.Int)
            cmd.Parameters("@JobViewID").Value = JobViewID
            cmd.Parameters.Add("@FileName", SqlDbType.VarChar, 100)
            cmd.Parameters("@FileName").Value = filename
            cmd.Parameters.Add("@FileAttachment", SqlDbType.Image)
            cmd.Parameters("@FileAttachment").Value = fileAtt
            cmd.Parameters.Add("@FileType", SqlDbType.VarChar, 5)
            cmd.Parameters("@FileType").Value = fileType
            cmd.Parameters.Add("@FileLength", SqlDbType.Int)
            cmd.Parameters("@FileLength").Value = fileLength
            cmd.Parameters.AddWithValue("@AttachmentTypeID", AttachmentTypeID)
            cmd.Parameters.Add("@Comments", SqlDbType.VarChar)
            ' Nothing or an empty string is stored as NULL rather than as text.
            cmd.Parameters("@Comments").Value = IIf(String.IsNullOrEmpty(Comments), DBNull.Value, Comments)
            cmd.Parameters.AddWithValue("@InsertedByID", userID)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Carries one attachment back from OpenFile, which never sets ErrorDesc, so it stays Nothing.
    ''' </summary>
    Public Structure FileDetails
        Public FileAtt() As Byte
        Public FileType As String
        Public FileLength As Integer
        Public FileName As String
        Public ErrorDesc As String
    End Structure

    ''' <summary>
    ''' With no matching row every member keeps its default, Nothing or 0. With several rows the
    ''' last row read wins.
    ''' </summary>
    Public Shared Function OpenFile(ByVal docID As Integer) As FileDetails
        Dim details As New FileDetails
        Using cn As New SqlConnection(EasyServiceConn)
            Using cmd As New SqlCommand("prSEL_DALDEFENJobViewDocAttachment", cn)
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Connection.Open()
                cmd.Parameters.AddWithValue("@DocID", docID)
                ' CloseConnection ties the connection to the reader, so sdr.Close also closes cn
                ' before the Using blocks dispose it.
                Using sdr As SqlDataReader = cmd.ExecuteReader(CommandBehavior.CloseConnection)
                    While sdr.Read
                        'While the database table has only 1 row returned this will only execute once
                        details.FileAtt = CType(sdr("FileAttachment"), Byte())
                        details.FileType = sdr("FileType")
                        details.FileLength = sdr("FileLength")
                        details.FileName = sdr("FileName").ToString
                    End While
                    sdr.Close()
                End Using
            End Using
        End Using
        Return details
    End Function

#End Region

End Class
End Namespace
