' Decides a job's price band from a client's normal hours for the company in
' Enums.ZaldenixCompanyID. The client-ID overload of GetClientPriceType fills the hours through
' GetNormalHours, throws when no complete hours are found, then passes them to the overload that
' applies holiday, weekend and time-of-day rules in that order.
Imports System.Data.SqlClient

Namespace ClientData
    Public Class ClientHours
        ''' <summary>
        ''' Hands the hours back through the ByRef arguments; the Boolean tells the caller whether
        ''' they are usable, and it stays False when the procedure returns no rows.
        ''' </summary>
        Public Shared Function GetNormalHours(ByVal clientCompanyID As Integer, ByRef startTime As TimeSpan, ByRef endTime As TimeSpan) As Boolean
            Dim retVal As Boolean = False

            Using myConn As New SqlConnection(DatabaseCore.EasyServiceConn)

                Using myCmd As New SqlCommand("prSEL_ClientCompanyInternalCompanyByClientID", myConn)

                    myCmd.CommandType = CommandType.StoredProcedure

                    myCmd.Parameters.AddWithValue("@ClientID", clientCompanyID)
                    myCmd.Parameters.AddWithValue("@CompanyID", Enums.ZaldenixCompanyID)

                    myCmd.Connection.Open()

                    Using tmpReader As SqlDataReader = myCmd.ExecuteReader(CommandBehavior.CloseConnection)
                        ' Each row overwrites both times and the flag, so with several rows the
                        ' last one decides; a null tick column becomes zero and makes the result
                        ' False.
                        While tmpReader.Read
                            retVal = True
                            startTime = TimeSpan.FromTicks(CLng(IIf(IsDBNull(tmpReader("StartTimeTicks")), 0, tmpReader("StartTimeTicks"))))
                            endTime = TimeSpan.FromTicks(CLng(IIf(IsDBNull(tmpReader("FinishTimeTicks")), 0, tmpReader("FinishTimeTicks"))))

                            If IsDBNull(tmpReader("StartTimeTicks")) Or IsDBNull(tmpReader("FinishTimeTicks")) Then
                                retVal = False
                            End If

                        End While
                    End Using

                End Using

            End Using


            Return retVal

        End Function


        Public Shared Function GetClientPriceType(ByVal jobCreated As Date, ByVal stateID As Integer, ByVal startTime As TimeSpan, ByVal endTime As TimeSpan) As Enums.PriceTypes

            Dim jobCreatedTimeSpan As TimeSpan = jobCreated.TimeOfDay

            If ApplicationServices.PublicHoliday.IsDatePublicHoliday(jobCreated, stateID) Then
                Return Enums.PriceTypes.PublicHoliday

            ElseIf jobCreated.DayOfWeek = DayOfWeek.Saturday Or jobCreated.DayOfWeek = DayOfWeek.Sunday Then
                Return Enums.PriceTypes.OutHours

            ElseIf jobCreatedTimeSpan > startTime And jobCreatedTimeSpan < endTime Then
                Return Enums.PriceTypes.InHours

            Else
                Return Enums.PriceTypes.OutHours

            End If

        End Function


        Public Shared Function GetClientPriceType(ByVal clientID As Integer, ByVal jobCreated As Date, ByVal stateID As Integer) As Enums.PriceTypes
            Dim startTime As TimeSpan
            Dim endTime As TimeSpan

            If GetNormalHours(clientID, startTime, endTime) = False Then
                Throw New Exception("No Client Hours Data")
            End If

            Return GetClientPriceType(jobCreated, stateID, startTime, endTime)

        End Function

    End Class
End Namespace
