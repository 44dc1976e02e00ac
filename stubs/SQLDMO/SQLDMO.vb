' Stand-in for SQL-DMO, the COM library that drives Microsoft SQL Server, which can't be had here.
' It holds only the members that LoadStoredProcedures calls and hands them on to a PostgreSQL
' server through Npgsql: the server name is PostgreSQL's host (a host name or a socket folder).
Imports Npgsql

Public Class SQLServer

    ''' <summary> Log in as the operating-system user, with no password (peer authentication). </summary>
    Public LoginSecure As Boolean

    Private connection As NpgsqlConnection

    Public Sub Connect(ByVal serverName As String, Optional ByVal login As String = Nothing, Optional ByVal password As String = Nothing)
        Dim builder As New NpgsqlConnectionStringBuilder()
        builder.Host = serverName
        builder.Database = "postgres"
        ' Kept so that Databases.Item can open the named database with the same login.
        builder.PersistSecurityInfo = True
        If LoginSecure Then
            builder.Username = Environment.UserName
        Else
            builder.Username = login
            builder.Password = password
        End If
        connection = New NpgsqlConnection(builder.ConnectionString)
        Try
            connection.Open()
        Catch ex As PostgresException When ex.SqlState.StartsWith("28")
            Throw New Exception("Login failed for user '" & builder.Username & "'.", ex)
        End Try
    End Sub

    Public Sub DisConnect()
        connection.Close()
    End Sub

    Public ReadOnly Property Databases() As Databases
        Get
            Return New Databases(connection)
        End Get
    End Property

End Class

''' <summary> The class that a program creates; SQLServer is the type it declares. </summary>
Public Class SQLServerClass
    Inherits SQLServer
End Class

Public Class Databases

    Private connection As NpgsqlConnection

    Friend Sub New(ByVal connection As NpgsqlConnection)
        Me.connection = connection
    End Sub

    ''' <summary> The database of that name, or Nothing where the server has none. </summary>
    Public Function Item(ByVal name As String) As Database
        Using command As New NpgsqlCommand("SELECT 1 FROM pg_database WHERE datname = @name", connection)
            command.Parameters.AddWithValue("name", name)
            If command.ExecuteScalar() Is Nothing Then
                Return Nothing
            End If
        End Using
        Dim builder As New NpgsqlConnectionStringBuilder(connection.ConnectionString)
        builder.Database = name
        Return New Database(builder.ConnectionString)
    End Function

End Class

Public Class Database

    Private connectionString As String

    Friend Sub New(ByVal connectionString As String)
        Me.connectionString = connectionString
    End Sub

    ''' <summary> Runs the whole script on this database in one call. </summary>
    Public Sub ExecuteImmediate(ByVal script As String)
        Using connection As New NpgsqlConnection(connectionString)
            connection.Open()
            Using command As New NpgsqlCommand(script, connection)
                command.ExecuteNonQuery()
            End Using
        End Using
    End Sub

End Class
