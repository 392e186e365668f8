Imports Npgsql
Imports CommonUtilities
Imports CVPSnet.CVPS_Objects

Namespace CVPS_DAL.FingerPrinterHandler

    ''' <summary>
    ''' Reads a client's open submitted validations and closes them out one at a time.
    ''' </summary>
    Public Class OnlineValidationsDAL
        Inherits BaseDAL

        ''' <summary>
        ''' Returns only rows not yet Completed, lowest ID first, read on a connection of its own;
        ''' ConvertToList keeps just the columns for which SubmittedValidation has a property.
        ''' </summary>
        Public Function RetrieveSubmittedValidations(ByVal ClientID As String) As List(Of SubmittedValidation)
            Return ConnectionHelper.ConvertToList(Of SubmittedValidation)(FillTable("SubmittedValidations", "SELECT * FROM SubmittedValidations WHERE ClientID = @ClientID AND NOT Completed ORDER BY SubmittedValidationID", Nothing, Nothing, Parameter("ClientID", ClientID)))
        End Function

        Public Function CompleteSubmittedValidation(ByVal SubmittedValidationID As String, ByVal EndResult As String) As Boolean
            ' The ID arrives as a string, and CLng throws on non-numeric text. Returns False when
            ' no row has the ID. A completed row drops out of RetrieveSubmittedValidations.
            Return ExecuteNonQuery("UPDATE SubmittedValidations SET EndResult = @EndResult, Completed = true WHERE SubmittedValidationID = @SubmittedValidationID", Nothing, Nothing, Parameter("EndResult", EndResult), Parameter("SubmittedValidationID", CLng(SubmittedValidationID))) > 0
        End Function

    End Class

End Namespace

Namespace CVPS_DAL.ValetHandler

    Public Class ReservationsDAL
        Inherits BaseDAL

        Public Function RetrieveReservationsByLotID(ByVal LotID As String, ByVal conn As NpgsqlConnection) As DataSet
            Dim ds As New DataSet
            ' Returns only reservations not yet Synced; conn may be Nothing, which gives a
            ' connection of its own.
            ds.Tables.Add(FillTable("Reservations", "SELECT * FROM Reservations WHERE LotID = @LotID AND NOT Synced ORDER BY ReservationsID", conn, Nothing, Parameter("LotID", LotID)))
            Return ds
        End Function

        Public Function UpdateReservationsWithSync(ByVal ReservationsID As Long, ByVal UserID As Integer, ByVal conn As NpgsqlConnection, ByVal trans As NpgsqlTransaction) As Boolean
            ' Setting Synced drops the reservation from later RetrieveReservationsByLotID answers.
            Return ExecuteNonQuery("UPDATE Reservations SET Synced = true WHERE ReservationsID = @ReservationsID", conn, trans, Parameter("ReservationsID", ReservationsID)) > 0
        End Function

    End Class

End Namespace

Namespace CVPS_DAL.ReservationsHandler

    Public Class CompaniesDAL
        Inherits BaseDAL

        ''' <summary>The companies not yet given LotID.</summary>
        Public Function RetrieveCompaniesWithoutLotID(ByVal LotID As String) As DataSet
            Dim ds As New DataSet
            ' A company drops out once CompanyLots pairs it with this lot.
            ds.Tables.Add(FillTable("Companies", "SELECT * FROM Companies c WHERE NOT EXISTS (SELECT 1 FROM CompanyLots cl WHERE cl.CompanyID = c.CompanyID AND cl.LotID = @LotID) ORDER BY CompanyID", Nothing, Nothing, Parameter("LotID", LotID)))
            Return ds
        End Function

        Public Function UpdateCompanyWithLotID(ByVal CompanyID As Long, ByVal LotID As String) As Boolean
            ' Inserting through a SELECT from Companies adds nothing, and returns False, for an
            ' unknown CompanyID; a pair that breaks a unique constraint is skipped and also
            ' returns False.
            Return ExecuteNonQuery("INSERT INTO CompanyLots (CompanyID, LotID) SELECT CompanyID, @LotID FROM Companies WHERE CompanyID = @CompanyID ON CONFLICT DO NOTHING", Nothing, Nothing, Parameter("LotID", LotID), Parameter("CompanyID", CompanyID)) > 0
        End Function

    End Class

End Namespace
