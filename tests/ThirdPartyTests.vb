Imports CVPS_WCF

''' <summary>
''' Runs the same insert, update and partial-failure checks against every third-party upload
''' operation, driven by the Uploads rows.
''' </summary>
Public Class ThirdPartyTests

    ''' <summary>Each of the nine uploads: its operation, table, ...SyncID, the row's own ID, and a field with a value and a changed value.</summary>
    Public Shared ReadOnly Property Uploads As IEnumerable(Of Object())
        Get
            ' Each array's order must match the parameters of the theory method: operation, table,
            ' SyncID column, ID column, field, first value, changed value.
            Return {New Object() {"UploadRatesTP", "TPRates", "RateSyncID", "RateID", "RateDesc", "Daily", "Weekly"},
                    New Object() {"UploadDriversTP", "TPDrivers", "DriverSyncID", "DriverID", "License", "ABC123", "XYZ789"},
                    New Object() {"UploadPostingsTP", "TPPostings", "PostingSyncID", "PostingID", "TicketNumber", "T-1", "T-2"},
                    New Object() {"UploadParkingsTP", "TPParkings", "ParkingSyncID", "DriverID", "License", "ABC123", "XYZ789"},
                    New Object() {"UploadVehiclesTP", "TPVehicles", "VehicleSyncID", "VehicleID", "License", "ABC123", "XYZ789"},
                    New Object() {"UploadGuestTypesTP", "TPGuestTypes", "GuestTypeSyncID", "GuestTypeID", "DefaultRateID", 1L, 2L},
                    New Object() {"UploadRatingTP", "TPRatings", "RatingSyncID", "RatingID", "Comments", "Good", "Better"},
                    New Object() {"UploadEmployeeTP", "TPEmployees", "EmployeeSyncID", "EmployeeID", "EmployeeNumber", "E-1", "E-2"},
                    New Object() {"UploadMobilePaymentTransTP", "TPMobilePaymentTransactions", "TransactionSyncID", "TransactionID", "ParkingTransID", 1L, 2L}}
        End Get
    End Property

    ''' <summary>Calls the upload with the rows (SyncID, ID, field) and answers the SyncIDs that it hands back.</summary>
    Private Function Upload(ByVal Operation As String, ByVal LocationNumber As String, ByVal Columns As String, ByVal ParamArray Rows()() As Object) As List(Of Long)
        ' The operation is found by name through reflection, because all nine take a location
        ' number and a DataSetXML; the answer is treated as an untyped list.
        Dim answer As IList = GetType(ISyncService).GetMethod(Operation).Invoke(Client, {LocationNumber, ToDataSetXML(NewTable("Rows", Columns, Rows))})
        ' The first column name is the SyncID column, so each answered item's property of that
        ' name gives the SyncID, for example RateSyncID for UploadRatesTP.
        Return answer.Cast(Of Object).Select(Function(item) CLng(CallByName(item, Columns.Split(","c)(0), CallType.Get))).ToList()
    End Function

    <Theory>
    <MemberData(NameOf(Uploads))>
    Public Sub Upload_InsertsRowsWithTheLocationAndUpdatesThoseWithASyncID(ByVal Operation As String, ByVal TableName As String, ByVal SyncIDName As String, ByVal IDName As String, ByVal FieldName As String, ByVal Value As Object, ByVal ChangedValue As Object)
        Dim location As String = NewName()
        Dim columns As String = String.Join(",", SyncIDName, IDName, FieldName)

        ' A SyncID of 0 marks a row as new, so both rows are inserted under the fresh location.
        Dim ids As List(Of Long) = Upload(Operation, location, columns, {0L, 1L, Value}, {0L, 2L, Value})

        ' The new rows must get positive SyncIDs in upload order.
        Assert.True(ids(0) > 0 AndAlso ids(1) > ids(0))
        ' Sending an existing SyncID must update that row and answer only its SyncID.
        Assert.Equal({ids(0)}, Upload(Operation, location, columns, {ids(0), 1L, ChangedValue}))
        ' The count staying at 2 shows that the update did not insert a third row.
        Assert.Equal(2L, Scalar(String.Format("SELECT count(*) FROM {0} WHERE LocationNumber = @p0", TableName), location))
        Assert.Equal(ChangedValue, Scalar(String.Format("SELECT {0} FROM {1} WHERE {2} = @p0 AND LocationNumber = @p1", FieldName, TableName, SyncIDName), ids(0), location))

        ' WhileRefusing makes the table reject negative IDs, so the row with ID -3 fails while the
        ' row with ID 3 can be saved.
        Dim saved As List(Of Long) = WhileRefusing(TableName, IDName, Function() Upload(Operation, location, columns, {0L, 3L, Value}, {0L, -3L, Value}))
        ' Only the saved row's SyncID is answered, and it is newer than both earlier ones; the
        ' refused row neither stops the batch nor appears in the answer.
        Assert.True(Assert.Single(saved) > ids(1))
    End Sub

End Class
