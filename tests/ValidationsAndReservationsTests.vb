Imports CVPSnet.CVPS_Objects

Public Class ValidationsAndReservationsTests

    <Fact>
    Public Sub RetrieveSubmittedValidations_GivesTheClientsUncompletedValidations()
        ' A fresh client ID keeps rows from other tests and runs out of the answer.
        Dim clientID As String = NewName()
        Dim first As Long = Scalar("INSERT INTO SubmittedValidations (ClientID) VALUES (@p0) RETURNING SubmittedValidationID", clientID)
        Dim second As Long = Scalar("INSERT INTO SubmittedValidations (ClientID) VALUES (@p0) RETURNING SubmittedValidationID", clientID)
        ' A completed validation for the same client must be left out.
        Scalar("INSERT INTO SubmittedValidations (ClientID, Completed) VALUES (@p0, true)", clientID)
        ' An uncompleted validation for another client must be left out too.
        Scalar("INSERT INTO SubmittedValidations (ClientID) VALUES (@p0)", NewName())

        Dim validations As List(Of SubmittedValidation) = Client.RetrieveSubmittedValidations(clientID)

        ' Assert.Equal compares sequences in order, so the validations must come back in insertion
        ' order.
        Assert.Equal({first, second}, validations.Select(Function(v) v.SubmittedValidationID))
        Assert.All(validations, Sub(v) Assert.Equal(clientID, v.ClientID))
    End Sub

    <Fact>
    Public Sub CompleteSubmittedValidation_StoresTheEndResultAndFailsForAnUnknownID()
        Dim clientID As String = NewName()
        Dim id As Long = Scalar("INSERT INTO SubmittedValidations (ClientID) VALUES (@p0) RETURNING SubmittedValidationID", clientID)

        ' The operation takes the ID as a string and answers True when it found the row.
        Assert.True(Client.CompleteSubmittedValidation(id.ToString(), "Validated"))

        Assert.Equal("Validated", Scalar("SELECT EndResult FROM SubmittedValidations WHERE SubmittedValidationID = @p0", id))
        ' After completion the row no longer counts as uncompleted, so the client has none left.
        Assert.Empty(Client.RetrieveSubmittedValidations(clientID))
        ' An ID a million above the new one is expected to be unused, and the answer is False
        ' rather than an exception.
        Assert.False(Client.CompleteSubmittedValidation((id + 1000000).ToString(), "Validated"))
    End Sub

    <Fact>
    Public Sub RetrieveReservationsByLotID_GivesTheLotsUnsyncedReservations()
        Dim lotID As String = NewName()
        Dim first As Long = Scalar("INSERT INTO Reservations (LotID) VALUES (@p0) RETURNING ReservationsID", lotID)
        Scalar("INSERT INTO Reservations (LotID, Synced) VALUES (@p0, true)", lotID)
        Scalar("INSERT INTO Reservations (LotID) VALUES (@p0)", NewName())

        ' The second argument is passed empty; the lot ID alone must select the rows.
        Dim rows As DataRowCollection = ToDataSet(Client.RetrieveReservationsByLotID(lotID, String.Empty)).Tables("Reservations").Rows

        Assert.Equal(1, rows.Count)
        ' Of the lot's two rows, only the one not marked Synced is returned.
        Assert.Equal(first, rows(0)("ReservationsID"))
    End Sub

    <Fact>
    Public Sub UpdateReservationsWithSync_TakesTheReservationOutOfTheLotsAnswer()
        Dim lotID As String = NewName()
        Dim id As Long = Scalar("INSERT INTO Reservations (LotID) VALUES (@p0) RETURNING ReservationsID", lotID)

        ' Marking the reservation synced takes it out of the unsynced set that
        ' RetrieveReservationsByLotID returns.
        Assert.True(Client.UpdateReservationsWithSync(id, "Synced"))

        Assert.Equal(0, ToDataSet(Client.RetrieveReservationsByLotID(lotID, String.Empty)).Tables("Reservations").Rows.Count)
        ' An unknown reservation ID answers False.
        Assert.False(Client.UpdateReservationsWithSync(id + 1000000, "Synced"))
    End Sub

    <Fact>
    Public Sub RetrieveCompaniesAndUpdateCompanyWithLotID_GiveEachCompanyOnceToALot()
        Dim lotID As String = NewName()
        Dim otherLotID As String = NewName()
        ' The new company is not tied to any lot yet.
        Dim id As Long = Scalar("INSERT INTO Companies (CompanyName) VALUES (@p0) RETURNING CompanyID", "Acme")
        ' Reads the CompanyID of each company that RetrieveCompanies offers the given lot.
        Dim CompanyIDs = Function(lot As String) ToDataSet(Client.RetrieveCompanies(lot)).Tables("Companies").Rows.Cast(Of DataRow).Select(Function(r) CLng(r("CompanyID")))

        Assert.Contains(id, CompanyIDs(lotID))
        Assert.True(Client.UpdateCompanyWithLotID(id, lotID))

        ' Once given to lotID, the company is no longer offered to that lot, but other lots still
        ' see it.
        Assert.DoesNotContain(id, CompanyIDs(lotID))
        Assert.Contains(id, CompanyIDs(otherLotID))
        ' An unknown company ID answers False.
        Assert.False(Client.UpdateCompanyWithLotID(id + 1000000, lotID))
    End Sub

End Class
