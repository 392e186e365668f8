Imports CVPSnet.CVPS_Objects

''' <summary>
''' Each test works through Client on a new lot name from NewName, and the count and Untaken
''' assertions hold only if that lot has no rows from anywhere else.
''' </summary>
Public Class ExpressPayTests

    ''' <summary>
    ''' As the first test checks, a MasterDriverID of 0 asks for a new driver and any other value
    ''' updates that row; the answer's first item carries the key.
    ''' </summary>
    Private Function UploadDriver(ByVal LotID As String, ByVal MasterDriverID As Long, ByVal FirstName As String) As Long
        Return Client.UploadDrivers(LotID, ToDataSetXML(NewTable("Drivers", "MasterDriverID,DriverID,License,FirstName,LastName", {MasterDriverID, 7L, "ABC123", FirstName, "Driver"})))(0).MasterDriverID
    End Function

    Private Function UploadVehicle(ByVal LotID As String, ByVal MasterVehicleID As Long, ByVal License As String) As Long
        Return Client.UploadVehicles(LotID, ToDataSetXML(NewTable("Vehicles", "MasterVehicleID,VehicleID,License,LicenseStateAbbrev,FirstName,LastName", {MasterVehicleID, 8L, License, "TX", "First", "Driver"})))(0).MasterVehicleID
    End Function

    ''' <summary>Links the vehicle and driver; answers the "VehicleDriverID,MasterVehicleDriverID" line.</summary>
    Private Function UploadLink(ByVal LotID As String, ByVal MasterDriverID As Long, ByVal MasterVehicleID As Long) As String
        ' String.Empty as MasterVehicleDriverID stands for a new link, and VehicleDriverID 9 is
        ' echoed back as the answer's first field.
        Return Client.UploadVehiclesDrivers(LotID, ToDataSetXML(NewTable("VehiclesDrivers", "VehicleDriverID,MasterDriverID,MasterVehicleID,MasterVehicleDriverID", {9L, MasterDriverID, MasterVehicleID, String.Empty})))(0)
    End Function

    Private Function UploadActivity(ByVal LotID As String, ByVal MasterDriverID As Long, ByVal MasterVehicleID As Long) As Long
        ' Master ID 0 makes a new activity, stored with the lot as its LotId.
        Return Client.UploadFrequentParkerActivities(LotID, ToDataSetXML(NewTable("Activities", "MasterFrequentParkerActivityID,FrequentParkerActivityID,CheckIn_DateTime,LotId,MasterDriverID,MasterVehicleID,PaidDateTime,ParkingTransID,Points,Status,TicketNumber,TotalFee",
                                                                                {0L, 10L, New DateTime(2026, 12, 1, 8, 0, 0), LotID, MasterDriverID, MasterVehicleID, New DateTime(2026, 12, 1, 17, 0, 0), 11L, 5, "Paid", "T-1", 12.5D})))(0).MasterFrequentParkerActivityID
    End Function

    ''' <summary>The master IDs in each table of the lot's RetrieveVehiclesAndDriversByLotID answer.</summary>
    Private Function Untaken(ByVal LotID As String, ByVal TableName As String) As IEnumerable(Of Long)
        ' Must match the table and key pairs of m_MasterTables in MasterDriversDAL, since the
        ' answer's tables are looked up by those names.
        Dim keys As New Dictionary(Of String, String) From {{"MasterDrivers", "MasterDriverID"}, {"MasterVehicles", "MasterVehicleID"}, {"MasterVehicleDrivers", "MasterVehicleDriverID"}, {"MasterFrequentParkerActivities", "MasterFrequentParkerActivityID"}}
        ' Each key is read as a Long so that Contains can compare it with the IDs the tests hold.
        Return ToDataSet(Client.RetrieveVehiclesAndDriversByLotID(LotID)).Tables(TableName).Rows.Cast(Of DataRow).Select(Function(r) CLng(r(keys(TableName))))
    End Function

    <Fact>
    Public Sub UploadDrivers_InsertsNewDriversAndUpdatesThoseWithAMasterID()
        Dim lotID As String = NewName()
        Dim id As Long = UploadDriver(lotID, 0, "First")

        Assert.True(id > 0)
        ' Sending the key back must update the same row: the ID stays the same, and below the lot
        ' still holds a single driver.
        Assert.Equal(id, UploadDriver(lotID, id, "Changed"))
        Assert.Equal("Changed", Scalar("SELECT FirstName FROM MasterDrivers WHERE MasterDriverID = @p0", id))
        Assert.Equal(1L, Scalar("SELECT count(*) FROM MasterDrivers WHERE LotID = @p0", lotID))
        ' A Nothing dsXML is expected to give Nothing, not an empty list.
        Assert.Null(Client.UploadDrivers(lotID, Nothing))

        ' The list sent holds a driver with DriverID 7 and one with -7; only the first may come
        ' back, so the answer lists what was stored, not what was sent.
        Dim saved As List(Of Driver) = WhileRefusing("MasterDrivers", "DriverID", Function() Client.UploadDrivers(lotID, ToDataSetXML(NewTable("Drivers", "MasterDriverID,DriverID,License,FirstName,LastName", {0L, 7L, "ABC123", "Saved", "Driver"}, {0L, -7L, "ABC123", "Refused", "Driver"}))))
        Assert.Equal("Saved", Assert.Single(saved).FirstName)
    End Sub

    <Fact>
    Public Sub UploadVehicles_InsertsNewVehiclesAndUpdatesThoseWithAMasterID()
        Dim lotID As String = NewName()
        Dim id As Long = UploadVehicle(lotID, 0, "OLD-1")

        Assert.True(id > 0)
        Assert.Equal(id, UploadVehicle(lotID, id, "NEW-1"))
        Assert.Equal("NEW-1", Scalar("SELECT License FROM MasterVehicles WHERE MasterVehicleID = @p0", id))
        Assert.Equal(1L, Scalar("SELECT count(*) FROM MasterVehicles WHERE LotID = @p0", lotID))

        ' As for drivers, the answer must hold only the vehicle with VehicleID 8, the row that was
        ' saved.
        Dim saved As List(Of Vehicle) = WhileRefusing("MasterVehicles", "VehicleID", Function() Client.UploadVehicles(lotID, ToDataSetXML(NewTable("Vehicles", "MasterVehicleID,VehicleID,License", {0L, 8L, "SAVED-1"}, {0L, -8L, "REFUSED-1"}))))
        Assert.Equal("SAVED-1", Assert.Single(saved).License)
    End Sub

    <Fact>
    Public Sub UploadVehiclesDrivers_InsertsTheLinkAndHandsBackItsID()
        Dim lotID As String = NewName()
        Dim driverID As Long = UploadDriver(lotID, 0, "First")
        Dim vehicleID As Long = UploadVehicle(lotID, 0, "OLD-1")

        Dim answer() As String = UploadLink(lotID, driverID, vehicleID).Split(","c)

        ' The first field is the client's own VehicleDriverID, 9, as sent.
        Assert.Equal("9", answer(0))
        ' The second field must be the new link's key, joining exactly this driver and this
        ' vehicle.
        Assert.Equal(vehicleID, Scalar("SELECT MasterVehicleID FROM MasterVehicleDrivers WHERE MasterVehicleDriverID = @p0 AND MasterDriverID = @p1", CLng(answer(1)), driverID))
    End Sub

    <Fact>
    Public Sub DeleteVehiclesDrivers_DeletesTheLinkOnce()
        Dim lotID As String = NewName()
        Dim linkID As String = UploadLink(lotID, UploadDriver(lotID, 0, "First"), UploadVehicle(lotID, 0, "OLD-1")).Split(","c)(1)
        Dim request As DataSetXML = ToDataSetXML(NewTable("VehiclesDrivers", "MasterVehicleDriverID", {linkID}))

        Assert.True(Client.DeleteVehiclesDrivers(lotID, request))
        Assert.Equal(0L, Scalar("SELECT count(*) FROM MasterVehicleDrivers WHERE MasterVehicleDriverID = @p0", CLng(linkID)))
        ' Once the row is gone, the same request deletes nothing and must give False.
        Assert.False(Client.DeleteVehiclesDrivers(lotID, request))
    End Sub

    <Fact>
    Public Sub UploadFrequentParkerActivities_InsertsTheActivityWithItsLot()
        Dim lotID As String = NewName()
        ' Master driver 1 and vehicle 2 are plain values here; no upload of them comes first.
        Dim id As Long = UploadActivity(lotID, 1, 2)

        Assert.True(id > 0)
        ' The fee and the paid time must survive the round trip along with the lot.
        Assert.Equal(lotID, Scalar("SELECT LotId FROM MasterFrequentParkerActivities WHERE MasterFrequentParkerActivityID = @p0 AND TotalFee = 12.5 AND PaidDateTime = '2026-12-01 17:00'", id))

        ' Only the activity with FrequentParkerActivityID 10 may come back, not the -10 one.
        Dim saved As List(Of FrequentParkerActivity) = WhileRefusing("MasterFrequentParkerActivities", "FrequentParkerActivityID", Function() Client.UploadFrequentParkerActivities(lotID, ToDataSetXML(NewTable("Activities", "MasterFrequentParkerActivityID,FrequentParkerActivityID,LotId", {0L, 10L, lotID}, {0L, -10L, lotID}))))
        Assert.Equal(10L, Assert.Single(saved).FrequentParkerActivityID)
    End Sub

    <Fact>
    Public Sub RetrieveVehiclesAndDriversByLotID_GivesAnotherLotWhatWasUploaded()
        Dim lotID As String = NewName()
        Dim driverID As Long = UploadDriver(lotID, 0, "First")
        Dim vehicleID As Long = UploadVehicle(lotID, 0, "OLD-1")
        Dim linkID As Long = CLng(UploadLink(lotID, driverID, vehicleID).Split(","c)(1))
        Dim activityID As Long = UploadActivity(lotID, driverID, vehicleID)
        ' A lot that has taken nothing must still see all four rows that lotID uploaded.
        Dim otherLotID As String = NewName()

        Assert.Contains(driverID, Untaken(otherLotID, "MasterDrivers"))
        Assert.Contains(vehicleID, Untaken(otherLotID, "MasterVehicles"))
        Assert.Contains(linkID, Untaken(otherLotID, "MasterVehicleDrivers"))
        Assert.Contains(activityID, Untaken(otherLotID, "MasterFrequentParkerActivities"))
    End Sub

    <Fact>
    Public Sub UpdateVehicleDriverWithSync_HidesTheTakenItemsFromThatLotOnly()
        Dim lotID As String = NewName()
        Dim driverID As Long = UploadDriver(lotID, 0, "First")
        Dim vehicleID As Long = UploadVehicle(lotID, 0, "OLD-1")
        Dim linkID As String = UploadLink(lotID, driverID, vehicleID).Split(","c)(1)
        Dim takingLotID As String = NewName()

        ' -1 and String.Empty stand for none, so the first call takes only the driver and the
        ' second takes only the vehicle and the link.
        Assert.True(Client.UpdateVehicleDriverWithSync(takingLotID, driverID, -1, String.Empty))
        Assert.True(Client.UpdateVehicleDriverWithSync(takingLotID, -1, vehicleID, linkID))

        Assert.DoesNotContain(driverID, Untaken(takingLotID, "MasterDrivers"))
        Assert.DoesNotContain(vehicleID, Untaken(takingLotID, "MasterVehicles"))
        Assert.DoesNotContain(CLng(linkID), Untaken(takingLotID, "MasterVehicleDrivers"))
        ' Uploading does not count as taking, so the uploading lot still sees its own driver.
        Assert.Contains(driverID, Untaken(lotID, "MasterDrivers"))
        ' A third lot still sees the link, so taking hides a row from the taking lot only.
        Assert.Contains(CLng(linkID), Untaken(NewName(), "MasterVehicleDrivers"))
    End Sub

    <Fact>
    Public Sub UpdateFrequentParkerActivityWithSync_HidesTheActivityFromThatLotOnly()
        Dim lotID As String = NewName()
        Dim activityID As Long = UploadActivity(lotID, 1, 2)
        Dim takingLotID As String = NewName()

        ' The activity is taken with no driver, vehicle or link given.
        Assert.True(Client.UpdateFrequentParkerActivityWithSync(takingLotID, activityID))

        Assert.DoesNotContain(activityID, Untaken(takingLotID, "MasterFrequentParkerActivities"))
        Assert.Contains(activityID, Untaken(NewName(), "MasterFrequentParkerActivities"))
    End Sub

End Class
