Imports System.Data.SqlClient

Partial Public Module ACTFMFunctions

    ''' <summary>
    ''' The connection string of the database ACTFM has open on ACT!'s SQL Server: server and login
    ''' from the ACT_SQL_CONNECTION setting (see GetSAPass.ServerSetting), catalog
    ''' ACTFM.CurrentDatabase.
    ''' </summary>
    Friend Function GetConnectionString() As String
        Dim Builder As New SqlConnectionStringBuilder(ACTDatabaseFunctions.GetSAPass.ServerSetting())
        Builder.InitialCatalog = ACTFM.CurrentDatabase
        Return Builder.ConnectionString
    End Function

End Module

Namespace Global.ACTDatabaseFunctions

    ''' <summary>
    ''' Connections to ACT!'s SQL Server.
    ''' </summary>
    Friend Module GetSAPass

        ''' <summary>
        ''' Server and login of ACT!'s SQL Server as a SqlClient connection string: the environment
        ''' variable ACT_SQL_CONNECTION (e.g. "Data Source=server\instance;User ID=...;Password=..."), or
        ''' this machine with Windows login when it is not set.
        ''' </summary>
        Friend Function ServerSetting() As String
            Return If(Environment.GetEnvironmentVariable("ACT_SQL_CONNECTION"), "Data Source=localhost;Integrated Security=True")
        End Function

        ''' <summary>
        ''' An open connection to the SQL Server on Host (the setting's server when Host is blank)
        ''' with the setting's login, giving up after Timeout seconds.
        ''' </summary>
        Friend Function GetConn(ByVal Host As String, ByVal Timeout As Integer) As SqlConnection
            Dim Builder As New SqlConnectionStringBuilder(ServerSetting())
            If Host <> "" Then Builder.DataSource = Host
            Builder.ConnectTimeout = Timeout
            Dim Connection As New SqlConnection(Builder.ConnectionString)
            Connection.Open()
            Return Connection
        End Function

    End Module

    Friend Module SQL

        ''' <summary>
        ''' The names of the tables of the connection's current database, with its views too when
        ''' IncludeViews is set.
        ''' </summary>
        Friend Function SQLGetTables(ByVal Connection As SqlConnection, ByVal IncludeViews As Boolean) As String()
            Dim Tables As New List(Of String)
            Using Command As New SqlCommand("SELECT TABLE_NAME FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_TYPE = 'BASE TABLE' OR @IncludeViews = 1", Connection)
                Command.Parameters.AddWithValue("@IncludeViews", IncludeViews)
                Using Reader As SqlDataReader = Command.ExecuteReader()
                    While Reader.Read()
                        Tables.Add(Reader.GetString(0))
                    End While
                End Using
            End Using
            Return Tables.ToArray()
        End Function

    End Module

End Namespace
