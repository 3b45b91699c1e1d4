''' <summary>
''' Turns date and time strings into display text. Every method parses its input with CDate, so what
''' it accepts follows the current culture, and the combined methods are built by joining a date
''' format and a time format with a space.
''' </summary>
Public Class DateTimeFunctions

#Region "Business Logic"
    ''' <summary>
    ''' Short form: unpadded day, first three letters of the month name and two-digit year; an empty
    ''' string comes back unchanged.
    ''' </summary>
    Public Shared Function GetSmallDate(ByVal strDate As String) As String
        If strDate <> "" Then
            Return CStr(Day(CDate(strDate))) & " " & Left(MonthName(Month(CDate(strDate)), False), 3) & " " & Right(CStr(Year(CDate(strDate))), 2)
        Else
            Return strDate
        End If
    End Function

    Public Shared Function GetDate(ByVal strDate As String) As String
        If strDate <> "" Then
            Return CStr(Day(CDate(strDate))) & " " & MonthName(Month(CDate(strDate)), False) & " " & CStr(Year(CDate(strDate)))
        Else
            Return strDate
        End If
    End Function

    ''' <summary>
    ''' Joins GetDate with GetTime, so the result is the long date followed by 24-hour time with
    ''' seconds forced.
    ''' </summary>
    Public Shared Function GetDateTime(ByVal strDateTime As String) As String
        If strDateTime <> "" Then
            Dim strReturn As String = GetDate(strDateTime)
            strReturn = strReturn & " " & GetTime(strDateTime)
            Return strReturn
        Else
            Return strDateTime
        End If
    End Function

    ''' <summary>
    ''' Two-digit 24-hour hours and minutes with the seconds always written as 00, so 9:07:45
    ''' becomes "09:07:00".
    ''' </summary>
    Public Shared Function GetTime(ByVal strDateTime As String) As String
        If strDateTime <> "" Then
            Dim strHours As String = CStr(DateAndTime.Hour(CDate(strDateTime)))
            Dim strMinutes As String = CStr(DateAndTime.Minute(CDate(strDateTime)))

            If Len(strHours) = 1 Then strHours = "0" & strHours
            If Len(strMinutes) = 1 Then strMinutes = "0" & strMinutes

            Return strHours & ":" & strMinutes & ":00"
        Else
            Return strDateTime
        End If
    End Function

    ''' <summary>
    ''' Numeric day/month/year followed by the 12-hour GetCalendarTime; an empty input gives "".
    ''' </summary>
    Public Shared Function GetDisplayDateTime(ByVal strDateTime As String) As String
        Dim strReturn = ""

        If strDateTime <> "" Then
            strReturn = GetDisplayDate(strDateTime)
            strReturn = strReturn & " " & GetCalendarTime(strDateTime)
        End If

        Return strReturn
    End Function

    Public Shared Function GetDisplayDate(ByVal strDateTime As String) As String
        Dim strReturn As String = ""

        If strDateTime <> "" Then
            Dim strDay As String = CStr(DateAndTime.Day(CDate(strDateTime)))
            Dim strMonth As String = CStr(DateAndTime.Month(CDate(strDateTime)))

            ' Day and month are padded to two digits, so day 5 of month 3 gives "05/03/" followed
            ' by the four-digit year.
            If Len(strDay) = 1 Then strDay = "0" & strDay
            If Len(strMonth) = 1 Then strMonth = "0" & strMonth

            Return strDay & "/" & strMonth & "/" & CStr(DateAndTime.Year(CDate(strDateTime)))
        Else
            Return strReturn
        End If
    End Function

    Public Shared Function GetCalendarDateTime(ByVal strDateTime As String) As String
        Dim strReturn As String = ""

        If strDateTime <> "" Then
            strReturn = GetCalendarDate(strDateTime)
            strReturn = strReturn & " " & GetCalendarTime(strDateTime)
        End If

        Return strReturn
    End Function

    ''' <summary>
    ''' Unlike the other date methods it has no empty-string check, so an empty input reaches CDate,
    ''' which throws; GetCalendarDateTime checks for that before calling it.
    ''' </summary>
    Public Shared Function GetCalendarDate(ByVal strDate As String) As String
        Return CStr(Day(CDate(strDate))) & "/" & Left(MonthName(Month(CDate(strDate)), False), 3) & "/" & CStr(Year(CDate(strDate)))
    End Function

    Public Shared Function GetCalendarTime(ByVal strDateTime As String) As String
        Dim intHour As Integer = Hour(CDate(strDateTime))
        Dim strHour As String
        Dim strMin As String = CStr(Minute(CDate(strDateTime)))
        Dim strAM As String

        ' Hours 13 to 23 drop by 12 and noon stays 12: 13:05 gives "01:05 PM" and 12:30 gives
        ' "12:30 PM".
        If intHour < 12 Then
            strHour = CStr(intHour)
            strAM = "AM"
        Else
            If intHour = 12 Then
                strHour = CStr(intHour)
            Else
                strHour = CStr(intHour - 12)
            End If
            strAM = "PM"
        End If

        If Len(strHour) = 1 Then strHour = "0" & strHour
        If Len(strMin) = 1 Then strMin = "0" & strMin

        Return strHour & ":" & strMin & " " & strAM
    End Function

#End Region
End Class
