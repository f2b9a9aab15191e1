' Stand-in for TORTERIO.XMLStructure.TORTERIODataSource, the maker's data access to SQL Server,
' which can't be had here. It hands the SQL, unchanged, to a PostgreSQL server through Npgsql.
Public Class TORTERIODataSource
    Private ReadOnly connectionString As String

    ''' <summary>
    ''' Supplies on the database the one SQL Server built-in that the library's SQL uses and
    ''' PostgreSQL lacks: isnull(value, replacement).
    ''' </summary>
    Public Sub New(connectionString As String)
        Me.connectionString = connectionString
        RunQuery("CREATE OR REPLACE FUNCTION isnull(value text, replacement text) RETURNS text " &
                 "LANGUAGE sql IMMUTABLE AS 'SELECT coalesce(value, replacement)'")
    End Sub

    Public Function RunQuery(query As String, ParamArray parameters() As DbParameter) As DataTable
        Using connection As New NpgsqlConnection(connectionString), command As New NpgsqlCommand(query, connection)
            command.Parameters.AddRange(parameters)
            connection.Open()
            Dim table As New DataTable()
            Using adapter As New NpgsqlDataAdapter(command)
                adapter.Fill(table)
            End Using
            Return table
        End Using
    End Function

    Public Function GetNewParameter(name As String, value As Object) As DbParameter
        Return New NpgsqlParameter(name, If(value, DBNull.Value))
    End Function
End Class
