Imports Npgsql

Namespace CVPS_DAL.SystemHandler

    ''' <summary>Writes the tables that clients send into the server tables of the same names; table Sync lists those that may be sent.</summary>
    Public Class SyncDAL
        Inherits BaseDAL

        ' SQL Server's [quoted] names are PostgreSQL's plain ones: the schema's names are unquoted.
        Private Shared Function ToPostgreSQL(ByVal sql As String) As String
            Return sql.Replace("[", "").Replace("]", "")
        End Function

        ''' <summary>TablesName holds the table first, then the columns to read.</summary>
        Public Function RetrieveTable(ByVal TablesName() As String, ByVal conn As NpgsqlConnection, ByVal trans As NpgsqlTransaction) As DataTable
            Return FillTable(ToPostgreSQL(TablesName(0)), ToPostgreSQL(String.Format("SELECT {0} FROM {1}", String.Join(", ", TablesName.Skip(1)), TablesName(0))), conn, trans)
        End Function

        ''' <summary>Sets the TimeStamp of TableName's Sync row to now, and returns it.</summary>
        Public Function UpdateTimeStamp(ByVal TableName As String, ByVal conn As NpgsqlConnection, ByVal trans As NpgsqlTransaction) As DateTime
            Return ExecuteScalar("UPDATE Sync SET TimeStamp = LOCALTIMESTAMP WHERE TableName = @TableName RETURNING TimeStamp", conn, trans, Parameter("TableName", TableName))
        End Function

        ''' <summary>Writes every row of dt into server table TableName: updated where its first column matches a row, else inserted;
        ''' only the columns that the server table has.</summary>
        Public Function SaveTable(ByVal TableName As String, ByVal dt As DataTable, ByVal conn As NpgsqlConnection, ByVal trans As NpgsqlTransaction) As Integer
            Dim serverColumns As DataColumnCollection = FillTable(TableName, String.Format("SELECT * FROM {0} LIMIT 0", TableName), conn, trans).Columns
            Dim columns As New List(Of String)

            For Each dc As DataColumn In dt.Columns
                If serverColumns.Contains(dc.ColumnName) Then
                    columns.Add(serverColumns(dc.ColumnName).ColumnName)
                End If
            Next

            Dim updateSql As String = String.Format("UPDATE {0} SET {1} WHERE ""{2}"" = @p0", TableName, String.Join(", ", columns.Select(Function(c, i) String.Format("""{0}"" = @p{1}", c, i))), columns(0))
            Dim insertSql As String = String.Format("INSERT INTO {0} (""{1}"") VALUES ({2})", TableName, String.Join(""", """, columns), String.Join(", ", columns.Select(Function(c, i) "@p" & i)))

            ' New parameters for each command: a parameter belongs to one command only.
            Dim RowValues = Function(row As DataRow) columns.Select(Function(c, i) Parameter("p" & i, row(c))).ToArray()

            For Each dr As DataRow In dt.Rows
                If ExecuteNonQuery(updateSql, conn, trans, RowValues(dr)) = 0 Then
                    ExecuteNonQuery(insertSql, conn, trans, RowValues(dr))
                End If
            Next

            Return dt.Rows.Count
        End Function

    End Class

End Namespace
