Imports Npgsql

Friend NotInheritable Class DAL

	''' <summary>
	''' The connection string of an instance database: the database named by the instance ID on the
	''' host's server (the PGHOST, PGPORT, PGUSER and PGPASSWORD settings).
	''' </summary>
	Friend Shared Function GetConnectionString(instanceID As String) As String
		Dim builder As New NpgsqlConnectionStringBuilder With {
			.Host = Environment.GetEnvironmentVariable("PGHOST"),
			.Port = CInt(Environment.GetEnvironmentVariable("PGPORT")),
			.Username = Environment.GetEnvironmentVariable("PGUSER"),
			.Password = Environment.GetEnvironmentVariable("PGPASSWORD"),
			.Database = instanceID
		}

		Return builder.ConnectionString
	End Function

End Class
