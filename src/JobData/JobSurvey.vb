' Wraps three stored procedures for surveys attached to jobs: one reads the question set for a
' survey type and company, one inserts a survey-job record and returns its scalar result, and one
' stores an answer per question against that result. The two insert methods never open or close
' the connection they are given, so it must already be open. A caller can insert the survey job
' first and pass its returned value as SurveyJobID to each answer insert, all under one
' transaction.
Namespace JobData
Public Class JobSurvey

    ''' <summary>
    ''' The parameters are untyped and are assigned as they stand to the Int parameters. Only the
    ''' first result set is returned; if the procedure yields no result set, Tables(0) throws.
    ''' </summary>
    Public Shared Function SelectSurveyQuestionsBySurveyTypeAndCompany(SurveyTypeID, CompanyID) As DataTable
        Dim ds As New DataSet
        Using cn As New Data.SqlClient.SqlConnection(EasyServiceConn),
              cmd As New Data.SqlClient.SqlCommand("prSEL_SurveyQuestionsBySurveyTypeAndCompany", cn)
            cmd.CommandType = CommandType.StoredProcedure

            cmd.Connection.Open()
            Dim paramSurveyTypeID = New Data.SqlClient.SqlParameter("@SurveyTypeID", SqlDbType.Int)
            paramSurveyTypeID.Value = SurveyTypeID
            cmd.Parameters.Add(paramSurveyTypeID)

            Dim paramCompanyID = New Data.SqlClient.SqlParameter("@CompanyID", SqlDbType.Int)
            paramCompanyID.Value = CompanyID
            cmd.Parameters.Add(paramCompanyID)


            Using da As New SqlClient.SqlDataAdapter(cmd)
                da.Fill(ds)
            End Using
        End Using
        Return ds.Tables(0)
    End Function

    Public Shared Function InsertSurveyJob(JobID As Integer, SurveyID As Integer, Comments As String, InsertedByID As Integer, cn As SqlClient.SqlConnection, trans As SqlClient.SqlTransaction) As Integer

        Using cmd As New SqlClient.SqlCommand("prINS_SurveyJob", cn)
            If Not trans Is Nothing Then cmd.Transaction = trans

            cmd.CommandType = CommandType.StoredProcedure
            cmd.Parameters.AddWithValue("JobID", JobID)
            cmd.Parameters.AddWithValue("SurveyID", SurveyID)
            ' In Visual Basic a String compared with Nothing is also equal when it is empty, so
            ' both Nothing and "" are sent as NULL.
            cmd.Parameters.AddWithValue("comments", IIf(Comments = Nothing, DBNull.Value, Comments))
            cmd.Parameters.AddWithValue("insertedByID", InsertedByID)

            ' ExecuteScalar gives the first column of the first row the procedure returns,
            ' converted to Integer on return.
            Return cmd.ExecuteScalar
        End Using

    End Function

    ''' <summary>
    ''' SurveyJobID is expected to be the value returned by InsertSurveyJob.
    ''' </summary>
    Public Shared Sub InsertSurveyJobQuestionAnswer(SurveyJobID As Integer, QuestionID As Integer, Answer As Integer, cn As SqlClient.SqlConnection, trans As SqlClient.SqlTransaction)

        Using cmd As New SqlClient.SqlCommand("prINS_SurveyJobQuestionAnswer", cn)
            If Not trans Is Nothing Then cmd.Transaction = trans

            cmd.CommandType = CommandType.StoredProcedure
            cmd.Parameters.AddWithValue("questionID", QuestionID)
            cmd.Parameters.AddWithValue("answer", Answer)
            cmd.Parameters.AddWithValue("SurveyJobID", SurveyJobID)

            cmd.ExecuteNonQuery()
        End Using

    End Sub

End Class
End Namespace
