Imports Npgsql
Imports CommonUtilities
Imports CVPSnet.CVPS_Objects

Namespace CVPS_DAL

    ''' <summary>What the DAL classes share: PostgreSQL commands on the connection and transaction they are given,
    ''' or on a connection of their own (connection string "CVPS") when given Nothing.</summary>
    Public MustInherit Class BaseDAL
        Protected m_log As LogHandler = New LogHandler("CVPS_DAL")

        ''' <summary>
        ''' Nothing becomes DBNull.Value, so a property left Nothing is written as SQL NULL, while a
        ''' Long left at 0 is not Nothing and is written as 0.
        ''' </summary>
        Protected Shared Function Parameter(ByVal Name As String, ByVal Value As Object) As NpgsqlParameter
            Return New NpgsqlParameter(Name, If(Value, DBNull.Value))
        End Function

        ''' <summary>
        ''' A connection this call opens from connection string CVPS is also disposed here, but a
        ''' connection passed in stays open for its caller. trans goes to the command as given, so
        ''' calls that pass Nothing each get a separate connection and share no transaction.
        ''' </summary>
        Private Function Run(Of TResult)(ByVal sql As String, ByVal conn As NpgsqlConnection, ByVal trans As NpgsqlTransaction, ByVal Parameters() As NpgsqlParameter, ByVal Work As Func(Of NpgsqlCommand, TResult)) As TResult
            Dim ownConnection As Boolean = conn Is Nothing

            Try
                If ownConnection Then
                    conn = New NpgsqlConnection(ConfigurationManager.ConnectionStrings("CVPS").ConnectionString)
                    conn.Open()
                End If

                Using cmd As New NpgsqlCommand(sql, conn, trans)
                    cmd.Parameters.AddRange(Parameters)
                    Return Work(cmd)
                End Using
            Catch ex As Exception
                ' Logs the concrete DAL type and the SQL text, but not the parameter values, then
                ' rethrows the same exception to the caller.
                m_log.Error(String.Format("{0} - {1}", Me.GetType().FullName, sql), ex)
                Throw
            Finally
                ' conn stays Nothing when opening fails before the assignment, for example when
                ' connection string CVPS is missing, so this check avoids a second exception here.
                If ownConnection AndAlso conn IsNot Nothing Then
                    conn.Dispose()
                End If
            End Try
        End Function

        Protected Function ExecuteNonQuery(ByVal sql As String, ByVal conn As NpgsqlConnection, ByVal trans As NpgsqlTransaction, ByVal ParamArray Parameters() As NpgsqlParameter) As Integer
            Return Run(sql, conn, trans, Parameters, Function(cmd) cmd.ExecuteNonQuery())
        End Function

        ''' <summary>
        ''' Returns the first column of the first row; the inserts below use it with RETURNING to
        ''' get the new key.
        ''' </summary>
        Protected Function ExecuteScalar(ByVal sql As String, ByVal conn As NpgsqlConnection, ByVal trans As NpgsqlTransaction, ByVal ParamArray Parameters() As NpgsqlParameter) As Object
            Return Run(sql, conn, trans, Parameters, Function(cmd) cmd.ExecuteScalar())
        End Function

        Protected Function FillTable(ByVal TableName As String, ByVal sql As String, ByVal conn As NpgsqlConnection, ByVal trans As NpgsqlTransaction, ByVal ParamArray Parameters() As NpgsqlParameter) As DataTable
            Return Run(sql, conn, trans, Parameters,
                       Function(cmd)
                           Dim dt As New DataTable(TableName)
                           Using da As New NpgsqlDataAdapter(cmd)
                               da.Fill(dt)
                           End Using
                           Return dt
                       End Function)
        End Function

        ''' <summary>Inserts, updates or deletes the row of TableName that stands for Item, keyed by its property KeyName.
        ''' Columns names the properties stored; LotColumn, where given, stores LotValue too. An insert puts the new key into Item.</summary>
        Protected Function AddUpdateOrDeleteRow(ByVal Item As Object, ByVal Action As Enums.Actions, ByVal TableName As String, ByVal KeyName As String, ByVal Columns() As String, ByVal LotColumn As String, ByVal LotValue As String, ByVal conn As NpgsqlConnection, ByVal trans As NpgsqlTransaction) As Boolean
            Dim names As New List(Of String)(Columns)
            Dim values As New List(Of NpgsqlParameter)

            For Each name As String In Columns
                ' Each column name must be a readable property of Item, and the parameter takes
                ' that same name, so @name in the SQL finds it.
                values.Add(Parameter(name, CallByName(Item, name, CallType.Get)))
            Next
            If LotColumn IsNot Nothing Then
                names.Add(LotColumn)
                values.Add(Parameter(LotColumn, LotValue))
            End If

            Select Case Action
                Case Enums.Actions.INSERT
                    ' For MasterDrivers with columns DriverID, License, FirstName, LastName and
                    ' lot column LotID, this runs INSERT INTO MasterDrivers (DriverID, License,
                    ' FirstName, LastName, LotID) VALUES (@DriverID, @License, @FirstName,
                    ' @LastName, @LotID) RETURNING MasterDriverID, then sets Item.MasterDriverID
                    ' to the returned key.
                    CallByName(Item, KeyName, CallType.Let, ExecuteScalar(String.Format("INSERT INTO {0} ({1}) VALUES (@{2}) RETURNING {3}", TableName, String.Join(", ", names), String.Join(", @", names), KeyName), conn, trans, values.ToArray()))
                    Return True
                Case Enums.Actions.UPDATE
                    values.Add(Parameter(KeyName, CallByName(Item, KeyName, CallType.Get)))
                    ' The lot column is rewritten too; the result is False when no row has the
                    ' key, for example when the key is still 0.
                    Return ExecuteNonQuery(String.Format("UPDATE {0} SET {1} WHERE {2} = @{2}", TableName, String.Join(", ", names.Select(Function(n) String.Format("{0} = @{0}", n))), KeyName), conn, trans, values.ToArray()) > 0
                Case Else
                    ' Any action other than INSERT or UPDATE deletes, binding only the key.
                    Return ExecuteNonQuery(String.Format("DELETE FROM {0} WHERE {1} = @{1}", TableName, KeyName), conn, trans, Parameter(KeyName, CallByName(Item, KeyName, CallType.Get))) > 0
            End Select
        End Function

    End Class

End Namespace
