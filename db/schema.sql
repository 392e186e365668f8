-- The sync service's tables. PostgreSQL stands in for SQL Server: names are unquoted, so PostgreSQL folds
-- them to lower case and the DAL's SQL finds them whatever their case. Loading it again changes nothing.

-- Validations submitted for a client, until the client completes them.
CREATE TABLE IF NOT EXISTS SubmittedValidations (
    SubmittedValidationID bigserial PRIMARY KEY,
    ClientID varchar NOT NULL,
    EndResult varchar,
    Completed boolean NOT NULL DEFAULT false
);

-- A lot's reservations, until the lot has synced them.
CREATE TABLE IF NOT EXISTS Reservations (
    ReservationsID bigserial PRIMARY KEY,
    LotID varchar NOT NULL,
    Synced boolean NOT NULL DEFAULT false
);

-- Companies, and the lots that each has been given.
CREATE TABLE IF NOT EXISTS Companies (
    CompanyID bigserial PRIMARY KEY,
    CompanyName varchar
);

CREATE TABLE IF NOT EXISTS CompanyLots (
    CompanyID bigint NOT NULL REFERENCES Companies,
    LotID varchar NOT NULL,
    PRIMARY KEY (CompanyID, LotID)
);

-- Express pay's master rows, each with the lot that uploaded it.
CREATE TABLE IF NOT EXISTS MasterDrivers (
    MasterDriverID bigserial PRIMARY KEY,
    LotID varchar,
    DriverID bigint,
    License varchar,
    FirstName varchar,
    LastName varchar
);

CREATE TABLE IF NOT EXISTS MasterVehicles (
    MasterVehicleID bigserial PRIMARY KEY,
    LotID varchar,
    VehicleID bigint,
    License varchar,
    LicenseStateAbbrev varchar,
    FirstName varchar,
    LastName varchar
);

CREATE TABLE IF NOT EXISTS MasterVehicleDrivers (
    MasterVehicleDriverID bigserial PRIMARY KEY,
    LotID varchar,
    MasterVehicleID bigint NOT NULL,
    MasterDriverID bigint NOT NULL
);

CREATE TABLE IF NOT EXISTS MasterFrequentParkerActivities (
    MasterFrequentParkerActivityID bigserial PRIMARY KEY,
    FrequentParkerActivityID bigint,
    CheckIn_DateTime timestamp,
    LotId varchar,
    MasterDriverID bigint,
    MasterVehicleID bigint,
    PaidDateTime timestamp,
    ParkingTransID bigint,
    Points integer,
    Status varchar,
    TicketNumber varchar,
    TotalFee numeric
);

-- The master rows (TableName, MasterID) that each lot has taken.
CREATE TABLE IF NOT EXISTS LotSyncs (
    LotID varchar NOT NULL,
    TableName varchar NOT NULL,
    MasterID bigint NOT NULL,
    PRIMARY KEY (LotID, TableName, MasterID)
);

-- The rows of third-party locations.
CREATE TABLE IF NOT EXISTS TPRates (
    RateSyncID bigserial PRIMARY KEY,
    LocationNumber varchar,
    RateID bigint,
    RateDesc varchar
);

CREATE TABLE IF NOT EXISTS TPDrivers (
    DriverSyncID bigserial PRIMARY KEY,
    LocationNumber varchar,
    DriverID bigint,
    License varchar,
    FirstName varchar,
    LastName varchar
);

CREATE TABLE IF NOT EXISTS TPPostings (
    PostingSyncID bigserial PRIMARY KEY,
    LocationNumber varchar,
    PostingID bigint,
    TicketNumber varchar
);

CREATE TABLE IF NOT EXISTS TPParkings (
    ParkingSyncID bigserial PRIMARY KEY,
    LocationNumber varchar,
    DriverID bigint,
    License varchar
);

CREATE TABLE IF NOT EXISTS TPVehicles (
    VehicleSyncID bigserial PRIMARY KEY,
    LocationNumber varchar,
    VehicleID bigint,
    License varchar,
    LicenseStateAbbrev varchar,
    FirstName varchar,
    LastName varchar
);

CREATE TABLE IF NOT EXISTS TPGuestTypes (
    GuestTypeSyncID bigserial PRIMARY KEY,
    LocationNumber varchar,
    GuestTypeID bigint,
    DefaultRateID bigint
);

CREATE TABLE IF NOT EXISTS TPRatings (
    RatingSyncID bigserial PRIMARY KEY,
    LocationNumber varchar,
    RatingID bigint,
    Rating integer,
    Comments varchar
);

CREATE TABLE IF NOT EXISTS TPEmployees (
    EmployeeSyncID bigserial PRIMARY KEY,
    LocationNumber varchar,
    EmployeeID bigint,
    EmployeeNumber varchar
);

CREATE TABLE IF NOT EXISTS TPMobilePaymentTransactions (
    TransactionSyncID bigserial PRIMARY KEY,
    LocationNumber varchar,
    TransactionID bigint,
    ParkingTransID bigint
);

-- The tables that clients may send, and when each was last written.
CREATE TABLE IF NOT EXISTS Sync (
    TableName varchar PRIMARY KEY,
    TimeStamp timestamp
);
