Imports Npgsql
Imports CVPSnet.CVPS_Objects

Namespace CVPS_DAL.MelbeLixHandler

    ''' <summary>The rows that third-party locations upload, each stored with its LocationNumber under its ...SyncID.</summary>
    Public Class MelbeLixDAL
        Inherits BaseDAL

        ''' <summary>
        ''' Each method here names one TP table, its SyncID key and the properties stored, and adds
        ''' LocationNumber; conn and trans go through unchanged, and an insert writes the new SyncID
        ''' back into Item.
        ''' </summary>
        Public Function AddUpdateOrDeleteRate(ByVal Item As Rate, ByVal Action As Enums.Actions, ByVal UserName As String, ByVal UserID As Integer, ByVal conn As NpgsqlConnection, ByVal trans As NpgsqlTransaction, ByVal LocationNumber As String) As Boolean
            ' An insert runs INSERT INTO TPRates (RateID, RateDesc, LocationNumber) VALUES
            ' (@RateID, @RateDesc, @LocationNumber) RETURNING RateSyncID. Update and delete match
            ' on RateSyncID, so an Item whose RateSyncID is still 0 changes no row and returns
            ' False.
            Return AddUpdateOrDeleteRow(Item, Action, "TPRates", "RateSyncID", {"RateID", "RateDesc"}, "LocationNumber", LocationNumber, conn, trans)
        End Function

        ''' <summary>
        ''' TPDrivers gets neither MasterDriverID nor DriverSyncID as a stored column; DriverSyncID
        ''' serves only as the key.
        ''' </summary>
        Public Function AddUpdateOrDeleteDriver(ByVal Item As Driver, ByVal Action As Enums.Actions, ByVal UserName As String, ByVal UserID As Integer, ByVal conn As NpgsqlConnection, ByVal trans As NpgsqlTransaction, ByVal LocationNumber As String) As Boolean
            Return AddUpdateOrDeleteRow(Item, Action, "TPDrivers", "DriverSyncID", {"DriverID", "License", "FirstName", "LastName"}, "LocationNumber", LocationNumber, conn, trans)
        End Function

        ''' <summary>
        ''' PostingID and TicketNumber are stored, and the insert reads back PostingSyncID.
        ''' </summary>
        Public Function AddUpdateOrDeletePosting(ByVal Item As Posting, ByVal Action As Enums.Actions, ByVal UserName As String, ByVal UserID As Integer, ByVal conn As NpgsqlConnection, ByVal trans As NpgsqlTransaction, ByVal LocationNumber As String) As Boolean
            Return AddUpdateOrDeleteRow(Item, Action, "TPPostings", "PostingSyncID", {"PostingID", "TicketNumber"}, "LocationNumber", LocationNumber, conn, trans)
        End Function

        ''' <summary>
        ''' Only DriverID and License of the TicketInformation are stored, keyed by ParkingSyncID.
        ''' </summary>
        Public Function AddUpdateOrDeleteParking(ByVal Item As TicketInformation, ByVal Action As Enums.Actions, ByVal UserName As String, ByVal UserID As Integer, ByVal conn As NpgsqlConnection, ByVal trans As NpgsqlTransaction, ByVal LocationNumber As String) As Boolean
            Return AddUpdateOrDeleteRow(Item, Action, "TPParkings", "ParkingSyncID", {"DriverID", "License"}, "LocationNumber", LocationNumber, conn, trans)
        End Function

        ''' <summary>
        ''' Uses the same columns that MasterVehicleDAL writes to MasterVehicles, here with
        ''' LocationNumber in place of LotID.
        ''' </summary>
        Public Function AddUpdateOrDeleteVehicle(ByVal Item As Vehicle, ByVal Action As Enums.Actions, ByVal UserName As String, ByVal UserID As Integer, ByVal conn As NpgsqlConnection, ByVal trans As NpgsqlTransaction, ByVal LocationNumber As String) As Boolean
            Return AddUpdateOrDeleteRow(Item, Action, "TPVehicles", "VehicleSyncID", {"VehicleID", "License", "LicenseStateAbbrev", "FirstName", "LastName"}, "LocationNumber", LocationNumber, conn, trans)
        End Function

        ''' <summary>
        ''' GuestTypeID and DefaultRateID are stored, keyed by GuestTypeSyncID.
        ''' </summary>
        Public Function AddUpdateOrDeleteGuestType(ByVal Item As GuestType, ByVal Action As Enums.Actions, ByVal UserName As String, ByVal UserID As Integer, ByVal conn As NpgsqlConnection, ByVal trans As NpgsqlTransaction, ByVal LocationNumber As String) As Boolean
            Return AddUpdateOrDeleteRow(Item, Action, "TPGuestTypes", "GuestTypeSyncID", {"GuestTypeID", "DefaultRateID"}, "LocationNumber", LocationNumber, conn, trans)
        End Function

        ''' <summary>
        ''' The property Rating gives both the column name and the parameter name Rating.
        ''' </summary>
        Public Function AddUpdateOrDeleteRatings(ByVal Item As Rating, ByVal Action As Enums.Actions, ByVal UserName As String, ByVal UserID As Integer, ByVal conn As NpgsqlConnection, ByVal trans As NpgsqlTransaction, ByVal LocationNumber As String) As Boolean
            Return AddUpdateOrDeleteRow(Item, Action, "TPRatings", "RatingSyncID", {"RatingID", "Rating", "Comments"}, "LocationNumber", LocationNumber, conn, trans)
        End Function

        ''' <summary>
        ''' EmployeeID and EmployeeNumber are stored under key EmployeeSyncID.
        ''' </summary>
        Public Function AddUpdateOrDeleteEmployees(ByVal Item As Employee, ByVal Action As Enums.Actions, ByVal UserName As String, ByVal UserID As Integer, ByVal conn As NpgsqlConnection, ByVal trans As NpgsqlTransaction, ByVal LocationNumber As String) As Boolean
            Return AddUpdateOrDeleteRow(Item, Action, "TPEmployees", "EmployeeSyncID", {"EmployeeID", "EmployeeNumber"}, "LocationNumber", LocationNumber, conn, trans)
        End Function

        ''' <summary>
        ''' TransactionID and ParkingTransID are stored under key TransactionSyncID in
        ''' TPMobilePaymentTransactions.
        ''' </summary>
        Public Function AddUpdateOrDeleteMobilePaymentTransaction(ByVal Item As MobilePaymentTransactionHandler, ByVal Action As Enums.Actions, ByVal UserName As String, ByVal UserID As Integer, ByVal conn As NpgsqlConnection, ByVal trans As NpgsqlTransaction, ByVal LocationNumber As String) As Boolean
            Return AddUpdateOrDeleteRow(Item, Action, "TPMobilePaymentTransactions", "TransactionSyncID", {"TransactionID", "ParkingTransID"}, "LocationNumber", LocationNumber, conn, trans)
        End Function

    End Class

End Namespace
