''' <summary>
''' Checks that the service's two sync operations write a client's DataSet only into tables that the
''' Sync table lists. xUnit builds a new instance for each test, so the constructor runs once per
''' test. It lists SyncTestTickets in Sync, inserts one row to be changed, and reserves the next ID
''' for a row that the client adds. ClientData builds the client's DataSet around those two IDs, and
''' AssertWritten reads the rows back. Both tests therefore share one setup and one set of checks,
''' and differ only in what the operation answers.
''' </summary>
Public Class SyncTests
    Private m_changedID As Long
    Private m_newID As Long

    ''' <summary>A server table listed in Sync with a row to change, and a table that Sync does not list.</summary>
    Public Sub New()
        Scalar("CREATE TABLE IF NOT EXISTS SyncTestTickets (TicketID bigint PRIMARY KEY, Plate varchar)")
        Scalar("CREATE TABLE IF NOT EXISTS SyncTestUnlisted (ID bigint PRIMARY KEY)")
        ' ON CONFLICT DO NOTHING lets a later test's constructor run again without failing when
        ' the listing row conflicts with an existing one.
        Scalar("INSERT INTO Sync (TableName) VALUES (@p0) ON CONFLICT DO NOTHING", "SyncTestTickets")
        ' coalesce makes the first ID 1 on an empty table; with a highest TicketID of 7, the
        ' changed row gets 8 and the new row 9.
        m_changedID = Scalar("INSERT INTO SyncTestTickets (TicketID, Plate) SELECT coalesce(max(TicketID), 0) + 1, @p0 FROM SyncTestTickets RETURNING TicketID", "OLD")
        ' This is one above the row just inserted as the highest, so no server row has this ID
        ' yet.
        m_newID = m_changedID + 1
    End Sub

    ''' <summary>The client's DataSet: the listed table with a new and a changed row and a column the server lacks, and the unlisted table.</summary>
    Private Function ClientData() As CVPSnet.CVPS_Objects.DataSetXML
        ' ClientOnly has no server column, so the sync must pass over extra client columns instead
        ' of failing.
        Return ToDataSetXML(NewTable("SyncTestTickets", "TicketID,Plate,ClientOnly", {m_newID, "NEW", "x"}, {m_changedID, "CHANGED", "x"}), NewTable("SyncTestUnlisted", "ID", {m_newID}))
    End Function

    Private Sub AssertWritten()
        Assert.Equal("NEW", Scalar("SELECT Plate FROM SyncTestTickets WHERE TicketID = @p0", m_newID))
        Assert.Equal("CHANGED", Scalar("SELECT Plate FROM SyncTestTickets WHERE TicketID = @p0", m_changedID))
        ' The unlisted table's row must not reach the server even though it is in the same
        ' DataSet.
        Assert.Equal(0L, Scalar("SELECT count(*) FROM SyncTestUnlisted WHERE ID = @p0", m_newID))
    End Sub

    <Fact>
    Public Sub SyncData_WritesTheListedTablesOnlyAndNamesThem()
        Dim data As CVPSnet.CVPS_Objects.DataSetXML = ClientData()

        Assert.Equal("SyncTestTickets", Client.SyncData(NewName(), data.XMLSchema, data.XML))

        AssertWritten()
    End Sub

    <Fact>
    Public Sub SyncDataMining_WritesTheListedTablesAndAnswersTheirNewTimeStamps()
        Dim data As CVPSnet.CVPS_Objects.DataSetXML = ClientData()
        ' The start time is taken from the database clock, so the later comparison does not depend
        ' on the test machine's clock.
        Dim before As DateTime = Scalar("SELECT LOCALTIMESTAMP")

        Dim rows As DataRowCollection = ToDataSet(Client.SyncDataMining(NewName(), data.XMLSchema, data.XML)).Tables("Sync").Rows

        AssertWritten()
        Assert.Equal(1, rows.Count)
        Assert.Equal("SyncTestTickets", rows(0)("TableName"))
        Assert.True(rows(0)("TimeStamp") >= before)
        ' The answered timestamp must be the one now stored in Sync for the table, not only some
        ' recent time.
        Assert.Equal(rows(0)("TimeStamp"), Scalar("SELECT TimeStamp FROM Sync WHERE TableName = @p0", "SyncTestTickets"))
    End Sub

End Class
