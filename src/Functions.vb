' Stateless shared helpers that turn values into SQL literals, integer-ID DataTables, password
' scores, validation results, and formatted times, dates or URLs, drawing on the templates and
' enums in Enums. The Create functions define the table shapes that the Build functions fill, so
' the column names in each pair must stay in step.
Imports System.Text.RegularExpressions
Imports System.Net.Mail

Public Class Functions

    ''' <summary>
    ''' Returns Object because there is no As clause. With returnNull set, empty or Nothing input
    ''' gives the bare word NULL, since VB's = treats Nothing as empty; otherwise single quotes are
    ''' doubled and the value is wrapped, for example it's becomes 'it''s'.
    ''' </summary>
    Public Shared Function SafeStr(ByVal field As String, Optional ByVal returnNull As Boolean = True)
        If field = "" And returnNull Then
            Return "NULL"
        Else
            Return "'" & Replace(field, "'", "''") & "'"
        End If
    End Function

    Public Shared Function CreateKeyList() As DataTable
        Dim dtReturn As New DataTable
        Dim dc As DataColumn

        dc = New DataColumn("ID", Type.GetType("System.Int32"))
        dtReturn.Columns.Add(dc)

        Return dtReturn
    End Function

    ''' <summary>
    ''' Nothing yields the empty one-column table. Duplicates become separate rows, and
    ''' AcceptChanges marks every row Unchanged rather than Added.
    ''' </summary>
    Public Shared Function BuildKeyList(items As List(Of Integer)) As DataTable
        Dim dtReturn As DataTable = CreateKeyList()

        If Not items Is Nothing Then
            For Each item In items

                Dim drNew As DataRow = dtReturn.NewRow()

                drNew("ID") = item

                dtReturn.Rows.Add(drNew)
            Next

            dtReturn.AcceptChanges()
        End If

        Return dtReturn
    End Function

    Public Shared Function CreateForeignKeyList() As DataTable
        Dim dtReturn As New DataTable
        Dim dc As DataColumn

        dc = New DataColumn("ID", Type.GetType("System.Int32"))
        dtReturn.Columns.Add(dc)

        dc = New DataColumn("ForeignID", Type.GetType("System.Int32"))
        dtReturn.Columns.Add(dc)

        Return dtReturn
    End Function

    ''' <summary>
    ''' Creates one row per pair, with Key going to ID and Value to ForeignID. Nothing and
    ''' AcceptChanges are handled as in BuildKeyList.
    ''' </summary>
    Public Shared Function BuildForeignKeyList(items As Dictionary(Of Integer, Integer)) As DataTable
        Dim dtReturn As DataTable = CreateForeignKeyList()

        If Not items Is Nothing Then
            For Each item In items

                Dim drNew As DataRow = dtReturn.NewRow()

                drNew("ID") = item.Key
                drNew("ForeignID") = item.Value

                dtReturn.Rows.Add(drNew)
            Next

            dtReturn.AcceptChanges()
        End If

        Return dtReturn
    End Function

    ''' <summary>
    ''' The password must not be Nothing. For example, "Abcdefg1" scores 1, plus 1 for eight
    ''' characters, 1 for a digit and 1 for mixed case, giving 4 (Good).
    ''' </summary>
    Public Shared Function RatePassword(password As String) As Enums.PasswordStrength
        Dim strength As Integer = 1

        If password.Length < 4 Then
            Return Enums.PasswordStrength.ReallyAwful
        End If

        If password.Length >= 8 Then strength += 1 '//Longer is always better
        If password.Length >= 15 Then strength += 1 '//Longer is always better
        If Regex.IsMatch(password, "\d+", RegexOptions.ECMAScript) Then strength += 1 '//Numbers
        If Regex.IsMatch(password, "[a-z]", RegexOptions.ECMAScript) AndAlso Regex.IsMatch(password, "[A-Z]", RegexOptions.ECMAScript) Then strength += 1 '//Both upper and lower case
        If Regex.IsMatch(password, "[!,@,#,$,%,^,&,*,?,_,~,\-,£,(,)]", RegexOptions.ECMAScript) Then strength += 1 '//Special characters

        Return strength
    End Function

    Public Shared Function IsEmailAddress(ByVal emailAddress As String) As Boolean
        Dim bReturn As Boolean = False

        ' Whitespace-only input returns False without parsing. Only FormatException is caught, so
        ' any other exception from MailAddress reaches the caller.
        If Not Trim(emailAddress) = String.Empty Then
            Try

                ' Attempt creation of the MailAddress object
                Dim oAddress As New MailAddress(emailAddress)

                bReturn = True

            Catch ex As FormatException

                ' Error in email address 
                bReturn = False
            End Try
        End If

        Return bReturn
    End Function

    ''' <summary>
    ''' Adds ts to a default DateTime (midnight on DateTime.MinValue), so the format reads it as a
    ''' time of day. For example, 1h30m with "HH:mm" gives 01:30, and a negative span throws.
    ''' </summary>
    Public Shared Function FormatTimespan(ByVal ts As TimeSpan, ByVal format As String) As String
        Dim dt As New DateTime

        dt = dt.Add(ts)

        Return dt.ToString(format)
    End Function

    ''' <summary>
    ''' Monday-based: DayOfWeek numbers Sunday as 0, so a Wednesday (3) moves back 2 days and a
    ''' Sunday moves back 6. The time of day is kept.
    ''' </summary>
    Public Shared Function GetStartOfWeek(ByVal now As DateTime) As DateTime
        If now.DayOfWeek <> DayOfWeek.Sunday Then
            Return now.AddDays(0 - (now.DayOfWeek - 1))
        Else
            Return now.AddDays(-6)
        End If
    End Function

    Public Shared Function GetEasyBuildURL(debugging As Boolean, easyBuildJobID As Integer) As String
        If debugging Then
            Return String.Format(EasyServiceBusiness.Enums.EasyBuildTestURL, easyBuildJobID)
        Else
            Return String.Format(EasyServiceBusiness.Enums.EasyBuildJobURL, easyBuildJobID)
        End If
    End Function
End Class

Public Class GenericErrorEventArgs
    Inherits EventArgs

    Public ErrorMessage As String

    Public Sub New(ByVal errorMessage As String)
        Me.ErrorMessage = errorMessage
    End Sub
End Class
