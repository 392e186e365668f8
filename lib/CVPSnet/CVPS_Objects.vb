Namespace CVPS_Objects

    ''' <summary>A DataSet as its XML schema and its XML.</summary>
    Public Class DataSetXML
        ''' <summary>
        ''' Kept beside XML so that the receiver can read the schema first and keep the column
        ''' types.
        ''' </summary>
        Public Property XMLSchema As String
        Public Property XML As String
    End Class

    Public Class AuthenticatedUserInformation
        Public Property Username As String
        Public Property UserID As Integer
    End Class

    Public Class Enums
        ''' <summary>
        ''' AddUpdateOrDeleteRow runs an INSERT or an UPDATE for the first two; DELETE and any other
        ''' value take its delete branch.
        ''' </summary>
        Public Enum Actions
            INSERT
            UPDATE
            DELETE
        End Enum
    End Class

    ''' <summary>
    ''' ConnectionHelper.ConvertToList fills these by column name, ignoring case, so the other
    ''' columns of SubmittedValidations are dropped.
    ''' </summary>
    Public Class SubmittedValidation
        Public Property SubmittedValidationID As Long
        Public Property ClientID As String
    End Class

    ''' <summary>
    ''' Property names double as column and parameter names in AddUpdateOrDeleteRow, so renaming one
    ''' breaks the SQL. MasterDriverID is the key of MasterDrivers and DriverSyncID the key of
    ''' TPDrivers, and each is written back on insert.
    ''' </summary>
    Public Class Driver
        Public Property MasterDriverID As Long
        Public Property DriverSyncID As Long
        Public Property DriverID As Long
        Public Property License As String
        Public Property FirstName As String
        Public Property LastName As String
    End Class

    ''' <summary>
    ''' Same pattern as Driver: MasterVehicleID keys MasterVehicles and VehicleSyncID keys
    ''' TPVehicles.
    ''' </summary>
    Public Class Vehicle
        Public Property MasterVehicleID As Long
        Public Property VehicleSyncID As Long
        Public Property VehicleID As Long
        Public Property License As String
        Public Property LicenseStateAbbrev As String
        Public Property FirstName As String
        Public Property LastName As String
    End Class

    ''' <summary>
    ''' LotId is stored as an ordinary column, since FrequentParkerDAL passes no separate lot
    ''' column.
    ''' </summary>
    Public Class FrequentParkerActivity
        Public Property MasterFrequentParkerActivityID As Long
        Public Property FrequentParkerActivityID As Long
        Public Property CheckIn_DateTime As DateTime
        Public Property LotId As String
        Public Property MasterDriverID As Long
        Public Property MasterVehicleID As Long
        Public Property PaidDateTime As DateTime
        Public Property ParkingTransID As Long
        Public Property Points As Integer
        Public Property Status As String
        Public Property TicketNumber As String
        Public Property TotalFee As Decimal
    End Class

    ''' <summary>
    ''' RateSyncID is the TPRates key returned on insert; RateID and RateDesc are the stored
    ''' columns.
    ''' </summary>
    Public Class Rate
        Public Property RateSyncID As Long
        Public Property RateID As Long
        Public Property RateDesc As String
    End Class

    Public Class Posting
        Public Property PostingSyncID As Long
        Public Property PostingID As Long
        Public Property TicketNumber As String
    End Class

    Public Class TicketInformation
        Public Property ParkingSyncID As Long
        Public Property DriverID As Long
        Public Property License As String
    End Class

    ''' <summary>
    ''' For TPGuestTypes only GuestTypeID and DefaultRateID are stored, under key GuestTypeSyncID.
    ''' </summary>
    Public Class GuestType
        Public Property GuestTypeSyncID As Long
        Public Property GuestTypeID As Long
        Public Property DefaultRateID As Long
    End Class

    Public Class Rating
        Public Property RatingSyncID As Long
        Public Property RatingID As Long
        Public Property Rating As Integer
        Public Property Comments As String
    End Class

    Public Class Employee
        Public Property EmployeeSyncID As Long
        Public Property EmployeeID As Long
        Public Property EmployeeNumber As String
    End Class

    ''' <summary>
    ''' TransactionSyncID is the key of TPMobilePaymentTransactions.
    ''' </summary>
    Public Class MobilePaymentTransactionHandler
        Public Property TransactionSyncID As Long
        Public Property TransactionID As Long
        Public Property ParkingTransID As Long
    End Class

End Namespace
