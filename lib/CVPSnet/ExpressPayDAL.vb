Imports Npgsql
Imports CVPSnet.CVPS_Objects

Namespace CVPS_DAL.ExpressPayReservationHandler

    ''' <summary>
    ''' Writes master drivers, lists the master rows that a lot has not taken, and records in
    ''' LotSyncs what a lot took.
    ''' </summary>
    Public Class MasterDriversDAL
        Inherits BaseDAL

        ' The master tables that lots take, each with its key; LotSyncs records what each lot has taken.
        Private Shared ReadOnly m_MasterTables(,) As String = {{"MasterDrivers", "MasterDriverID"}, {"MasterVehicles", "MasterVehicleID"}, {"MasterVehicleDrivers", "MasterVehicleDriverID"}, {"MasterFrequentParkerActivities", "MasterFrequentParkerActivityID"}}

        ''' <summary>
        ''' Stores DriverID, License, FirstName and LastName with LotID under key MasterDriverID; an
        ''' insert writes the new key back into dr.
        ''' </summary>
        Public Function AddUpdateOrDeleteDriverWithoutCC(ByVal dr As Driver, ByVal Action As Enums.Actions, ByVal UserName As String, ByVal UserID As Integer, ByVal conn As NpgsqlConnection, ByVal trans As NpgsqlTransaction, ByVal LotID As String) As Boolean
            Return AddUpdateOrDeleteRow(dr, Action, "MasterDrivers", "MasterDriverID", {"DriverID", "License", "FirstName", "LastName"}, "LotID", LotID, conn, trans)
        End Function

        ''' <summary>The master drivers, vehicles, vehicle-driver links and frequent parker activities that LotID has not yet taken.</summary>
        Public Function RetrieveVehiclesAndDrivers(ByVal LotID As String) As DataSet
            ' Holds one DataTable per row of m_MasterTables, in that order and named after its
            ' table, so callers can look the tables up by name.
            Dim ds As New DataSet

            For i As Integer = 0 To m_MasterTables.GetUpperBound(0)
                ' A row is left out only when LotSyncs holds this lot, this table name and the
                ' row's key. Each table is read on its own connection, since Nothing is passed.
                ds.Tables.Add(FillTable(m_MasterTables(i, 0), String.Format("SELECT * FROM {0} m WHERE NOT EXISTS (SELECT 1 FROM LotSyncs s WHERE s.LotID = @LotID AND s.TableName = @TableName AND s.MasterID = m.{1}) ORDER BY {1}", m_MasterTables(i, 0), m_MasterTables(i, 1)), Nothing, Nothing, Parameter("LotID", LotID), Parameter("TableName", m_MasterTables(i, 0))))
            Next

            Return ds
        End Function

        ''' <summary>Records that LotID took the given items; -1 or an empty MasterVehicleDriverID stands for none.</summary>
        Public Function UpdateVehiclesDriversWithSync(ByVal LotID As String, ByVal MasterDriverID As Long, ByVal MasterVehicleID As Long, ByVal MasterVehicleDriverID As String, ByVal MasterFrequentParkerActivityID As Long, ByVal conn As NpgsqlConnection, ByVal trans As NpgsqlTransaction) As Boolean
            ' The order must match the rows of m_MasterTables, because position i picks the
            ' TableName. For example, 5, -1, an empty string and 0 give {5, -1, -1, 0}, so only
            ' MasterDrivers key 5 is recorded. A non-numeric MasterVehicleDriverID makes CLng
            ' throw.
            Dim ids() As Long = {MasterDriverID, MasterVehicleID, If(String.IsNullOrEmpty(MasterVehicleDriverID), -1, CLng(MasterVehicleDriverID)), MasterFrequentParkerActivityID}

            For i As Integer = 0 To ids.Length - 1
                ' Zero and negative IDs both mean nothing was taken.
                If ids(i) > 0 Then
                    ' ON CONFLICT DO NOTHING skips a row that breaks a unique constraint of
                    ' LotSyncs instead of failing the call.
                    ExecuteNonQuery("INSERT INTO LotSyncs (LotID, TableName, MasterID) VALUES (@LotID, @TableName, @MasterID) ON CONFLICT DO NOTHING", conn, trans, Parameter("LotID", LotID), Parameter("TableName", m_MasterTables(i, 0)), Parameter("MasterID", ids(i)))
                End If
            Next

            ' Always True; a failed insert comes back as an exception from Run instead.
            Return True
        End Function

    End Class

    Public Class MasterVehicleDAL
        Inherits BaseDAL

        ''' <summary>
        ''' Stores VehicleID, License, LicenseStateAbbrev, FirstName and LastName with LotID under
        ''' key MasterVehicleID, which is written back into v on insert.
        ''' </summary>
        Public Function AddUpdateOrDeleteVehicle(ByVal v As Vehicle, ByVal Action As Enums.Actions, ByVal UserName As String, ByVal UserID As Integer, ByVal User As AuthenticatedUserInformation, ByVal conn As NpgsqlConnection, ByVal trans As NpgsqlTransaction, ByVal LotID As String) As Boolean
            Return AddUpdateOrDeleteRow(v, Action, "MasterVehicles", "MasterVehicleID", {"VehicleID", "License", "LicenseStateAbbrev", "FirstName", "LastName"}, "LotID", LotID, conn, trans)
        End Function

        ''' <summary>Links a master vehicle and driver; an insert hands the new link's ID back through MasterVehicleDriverID.</summary>
        Public Function AddUpdateOrDeleteMasterVehicleDriver(ByVal MasterVehicleID As Long, ByVal MasterDriverID As Long, ByRef MasterVehicleDriverID As String, ByVal Action As Enums.Actions, ByVal User As AuthenticatedUserInformation, ByVal UserID As Integer, ByVal UserName As String, ByVal conn As NpgsqlConnection, ByVal trans As NpgsqlTransaction, ByVal LotID As String) As Boolean
            Select Case Action
                Case Enums.Actions.INSERT
                    ' The new key is turned into a string and handed back through the ByRef
                    ' argument.
                    MasterVehicleDriverID = CStr(ExecuteScalar("INSERT INTO MasterVehicleDrivers (MasterVehicleID, MasterDriverID, LotID) VALUES (@MasterVehicleID, @MasterDriverID, @LotID) RETURNING MasterVehicleDriverID", conn, trans, Parameter("MasterVehicleID", MasterVehicleID), Parameter("MasterDriverID", MasterDriverID), Parameter("LotID", LotID)))
                    Return True
                Case Enums.Actions.UPDATE
                    ' UPDATE and DELETE need a numeric MasterVehicleDriverID, since an empty
                    ' string makes CLng throw; both return False when no row has that ID.
                    Return ExecuteNonQuery("UPDATE MasterVehicleDrivers SET MasterVehicleID = @MasterVehicleID, MasterDriverID = @MasterDriverID, LotID = @LotID WHERE MasterVehicleDriverID = @MasterVehicleDriverID", conn, trans, Parameter("MasterVehicleID", MasterVehicleID), Parameter("MasterDriverID", MasterDriverID), Parameter("LotID", LotID), Parameter("MasterVehicleDriverID", CLng(MasterVehicleDriverID))) > 0
                Case Else
                    Return ExecuteNonQuery("DELETE FROM MasterVehicleDrivers WHERE MasterVehicleDriverID = @MasterVehicleDriverID", conn, trans, Parameter("MasterVehicleDriverID", CLng(MasterVehicleDriverID))) > 0
            End Select
        End Function

    End Class

End Namespace

Namespace CVPS_DAL.ParkingHandler

    Public Class FrequentParkerDAL
        Inherits BaseDAL

        ''' <summary>
        ''' No lot column is passed, so the lot is stored from fpa.LotId. The command runs on conn
        ''' with no transaction, or on a connection of its own when conn is Nothing.
        ''' </summary>
        Public Function AddUpdateOrDeleteFrequentParkerActivityAtMaster(ByVal fpa As FrequentParkerActivity, ByVal Action As Enums.Actions, ByVal User As AuthenticatedUserInformation, ByVal conn As NpgsqlConnection) As Boolean
            Return AddUpdateOrDeleteRow(fpa, Action, "MasterFrequentParkerActivities", "MasterFrequentParkerActivityID", {"FrequentParkerActivityID", "CheckIn_DateTime", "LotId", "MasterDriverID", "MasterVehicleID", "PaidDateTime", "ParkingTransID", "Points", "Status", "TicketNumber", "TotalFee"}, Nothing, Nothing, conn, Nothing)
        End Function

    End Class

End Namespace
