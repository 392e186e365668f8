Imports Npgsql
Imports CVPS_WCF
Imports CVPSnet.CVPS_Objects

' The test classes share one client channel, whose first call opens it, and some change a table's rules for a while: they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>SyncService as its clients reach it: in the console host's ServiceHost at setting ServiceUri, called through
''' a ChannelFactory; and the database behind it, for putting rows in and reading them back.</summary>
Friend Module TestService
    Private ReadOnly m_host As ServiceHost = Host.Program.StartHost(ConfigurationManager.AppSettings("ServiceUri"))
    Public ReadOnly Client As ISyncService = New ChannelFactory(Of ISyncService)(Host.Program.CreateBinding(), ConfigurationManager.AppSettings("ServiceUri")).CreateChannel()

    ''' <summary>A lot, client or location name that no other test or run uses.</summary>
    Public Function NewName() As String
        Return Guid.NewGuid().ToString("N")
    End Function

    ''' <summary>Runs sql with Values as @p0, @p1 ... and returns the first column of the first row.</summary>
    Public Function Scalar(ByVal sql As String, ByVal ParamArray Values() As Object) As Object
        Using conn As New NpgsqlConnection(ConfigurationManager.ConnectionStrings("CVPS").ConnectionString)
            conn.Open()
            Using cmd As New NpgsqlCommand(sql, conn)
                For i As Integer = 0 To Values.Length - 1
                    cmd.Parameters.AddWithValue("p" & i, Values(i))
                Next
                Return cmd.ExecuteScalar()
            End Using
        End Using
    End Function

    ''' <summary>Answers Work's result, run while TableName refuses rows whose Column is below 0, as a database refuses a row that it can't take.</summary>
    Public Function WhileRefusing(Of T)(ByVal TableName As String, ByVal Column As String, ByVal Work As Func(Of T)) As T
        Scalar(String.Format("ALTER TABLE {0} ADD CONSTRAINT refused CHECK ({1} >= 0) NOT VALID", TableName, Column))
        Try
            Return Work()
        Finally
            Scalar(String.Format("ALTER TABLE {0} DROP CONSTRAINT refused", TableName))
        End Try
    End Function

    ''' <summary>A DataTable named TableName with the comma-separated Columns, typed after the first row's values.</summary>
    Public Function NewTable(ByVal TableName As String, ByVal Columns As String, ByVal ParamArray Rows()() As Object) As DataTable
        Dim dt As New DataTable(TableName)
        Dim names() As String = Columns.Split(","c)

        For i As Integer = 0 To names.Length - 1
            dt.Columns.Add(names(i), Rows(0)(i).GetType())
        Next
        For Each row() As Object In Rows
            dt.Rows.Add(row)
        Next

        Return dt
    End Function

    Public Function ToDataSetXML(ByVal ParamArray Tables() As DataTable) As DataSetXML
        Dim ds As New DataSet
        ds.Tables.AddRange(Tables)
        Return New DataSetXML With {.XMLSchema = ds.GetXmlSchema(), .XML = ds.GetXml()}
    End Function

    Public Function ToDataSet(ByVal dsXML As DataSetXML) As DataSet
        Dim ds As New DataSet
        ds.ReadXmlSchema(New System.IO.StringReader(dsXML.XMLSchema))
        ds.ReadXml(New System.IO.StringReader(dsXML.XML))
        Return ds
    End Function
End Module
