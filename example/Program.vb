Imports EasyServiceBusiness

' The library's caller: point it at the database, then look up a suburb, its zone, the ETA and the
' price of a job there. Each look-up returns "" or a message; the message is printed when there is one.
' Usage: dotnet run --project example -- "<connection string>" [suburb] [postcode] [job type code] [client ID]
Module Program
    Function Main(args As String()) As Integer
        If args.Length < 1 Then
            Console.WriteLine("Usage: dotnet run --project example -- ""<connection string>"" [suburb] [postcode] [job type code] [client ID]")
            Return 1
        End If
        DatabaseCore.EasyServiceConn = args(0)
        Dim suburb = If(args.Length > 1, args(1), "Richmond")
        Dim postcode = If(args.Length > 2, args(2), "3121")
        Dim jobTypeCode = If(args.Length > 3, args(3), "PLUMB")
        Dim clientID = If(args.Length > 4, CInt(args(4)), 1)
        Dim companyID = Enums.ZaldenixCompanyID

        Dim suburbID, stateID, zoneID, jobTypeID, eta As Integer
        Dim price As Double
        Show("Suburb", ApplicationServices.Zone.GetSuburbID(suburb, suburbID, postcode, stateID), $"{suburb} {postcode} is suburb {suburbID} in state {stateID}")
        Show("Zone", ApplicationServices.Zone.GetZoneBySuburbID(suburbID, zoneID), $"zone {zoneID}")
        Show("Job type", ApplicationServices.JobType.GetJobTypeID(jobTypeCode, companyID, jobTypeID), $"{jobTypeCode} is job type {jobTypeID}")
        Show("ETA", ApplicationServices.ETA.GetETA(suburbID, jobTypeID, eta), $"{eta} seconds")
        Show("Price", ApplicationServices.Pricing.GetJobPrice(clientID, jobTypeID, Date.Now, price, stateID), $"{price:0.00} for client {clientID} now")
        Return 0
    End Function

    Private Sub Show(lookup As String, message As String, result As String)
        Console.WriteLine($"{lookup}: {If(message = "", result, message)}")
    End Sub
End Module
