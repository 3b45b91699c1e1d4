' Reads a client's fixed price or hourly rate for a job type group, with the company fixed to
' Enums.ZaldenixCompanyID. Both lookups pick one of three columns by an Enums.PriceTypes band,
' such as the one ClientHours.GetClientPriceType produces, and each opens and closes its own
' connection.
Imports System.Data.SqlClient

Namespace ClientData
    Public Class ClientPricing

#Region "Business Logic"

        ''' <summary>
        ''' Returns 0 when no row comes back or the chosen column is null; with several rows the
        ''' last row's value wins.
        ''' </summary>
        Public Shared Function GetPrice(ByVal clientID As Integer, ByVal jobTypeGroupID As Integer, ByVal priceType As Enums.PriceTypes) As Double
            Dim returnPrice As Double = 0

            Using myConn As New SqlConnection(DatabaseCore.EasyServiceConn)

                Using myCmd As New SqlCommand("prSEL_ClientCompanyPrice", myConn)

                    myCmd.CommandType = CommandType.StoredProcedure
                    myCmd.Parameters.AddWithValue("@ClientCompanyID", clientID)
                    myCmd.Parameters.AddWithValue("@CompanyID", Enums.ZaldenixCompanyID)
                    myCmd.Parameters.AddWithValue("@GroupID", jobTypeGroupID)

                    myCmd.Connection.Open()

                    Using tmpReader As SqlDataReader = myCmd.ExecuteReader(CommandBehavior.CloseConnection)
                        While tmpReader.Read
                            ' The band only selects the column: InHours reads InHoursPrice,
                            ' OutHours reads OutHoursPrice, PublicHoliday reads
                            ' PublicHolidayPrice, and any other band value leaves the price at 0.
                            Select Case priceType

                                Case Enums.PriceTypes.InHours
                                    ' IIf returns Object, which is converted implicitly to Double,
                                    ' so the column value must be convertible to a number.
                                    returnPrice = IIf(IsDBNull(tmpReader("InHoursPrice")), 0, tmpReader("InHoursPrice"))

                                Case Enums.PriceTypes.OutHours
                                    returnPrice = IIf(IsDBNull(tmpReader("OutHoursPrice")), 0, tmpReader("OutHoursPrice"))

                                Case Enums.PriceTypes.PublicHoliday
                                    returnPrice = IIf(IsDBNull(tmpReader("PublicHolidayPrice")), 0, tmpReader("PublicHolidayPrice"))

                            End Select
                        End While
                    End Using

                End Using

            End Using

            Return returnPrice

        End Function

        ''' <summary>
        ''' Same lookup pattern as GetPrice against prSEL_ClientCompanyHourlyRate, with the same 0
        ''' defaults and last-row-wins rule.
        ''' </summary>
        Public Shared Function GetHourlyRate(ByVal clientID As Integer, ByVal jobTypeGroupID As Integer, ByVal jobPriceType As Enums.PriceTypes) As Decimal
            ' Held as Double while reading and converted to Decimal on return, so the rate passes
            ' through binary floating point before it reaches the caller.
            Dim hourlyRate As Double = 0

            Using myConn As New SqlConnection(DatabaseCore.EasyServiceConn)

                Using myCmd As New SqlCommand("prSEL_ClientCompanyHourlyRate", myConn)

                    myCmd.CommandType = CommandType.StoredProcedure

                    myCmd.Parameters.AddWithValue("@ClientCompanyID", clientID)
                    myCmd.Parameters.AddWithValue("@CompanyID", Enums.ZaldenixCompanyID)
                    myCmd.Parameters.AddWithValue("@GroupID", jobTypeGroupID)

                    myCmd.Connection.Open()

                    Using tmpReader As SqlDataReader = myCmd.ExecuteReader(CommandBehavior.CloseConnection)
                        While tmpReader.Read
                            ' Picks InHoursHourlyRate, OutHoursHourlyRate or
                            ' PublicHolidayHourlyRate by band; a band outside those three leaves
                            ' the rate at 0.
                            Select Case jobPriceType

                                Case Enums.PriceTypes.InHours
                                    hourlyRate = IIf(IsDBNull(tmpReader("InHoursHourlyRate")), 0, tmpReader("InHoursHourlyRate"))

                                Case Enums.PriceTypes.OutHours
                                    hourlyRate = IIf(IsDBNull(tmpReader("OutHoursHourlyRate")), 0, tmpReader("OutHoursHourlyRate"))

                                Case Enums.PriceTypes.PublicHoliday
                                    hourlyRate = IIf(IsDBNull(tmpReader("PublicHolidayHourlyRate")), 0, tmpReader("PublicHolidayHourlyRate"))

                            End Select
                        End While
                    End Using

                End Using

            End Using

            Return hourlyRate

        End Function

        Public Shared Function GetMarkup(ByVal clientID As Integer, ByVal price As Double) As Double

            Return 0
        End Function

#End Region

    End Class
End Namespace
