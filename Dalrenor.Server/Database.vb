Imports System.IO
Imports Npgsql

''' <summary>
''' Steps on an instance database, which is named by the instance ID. Backups are files named by
''' the instance ID in the backup folder.
''' </summary>
Friend NotInheritable Class Database

#Region "Methods"
	Friend Shared Sub Backup(instanceID As String, settings As Settings)
		Directory.CreateDirectory(settings.DatabaseBackupPath)
		RunTool("pg_dump", "--format=custom", "--file", BackupFile(instanceID, settings), "--dbname", instanceID)
	End Sub

	Friend Shared Sub Restore(instanceID As String, settings As Settings)
		RestoreCopy(instanceID, instanceID, settings)
	End Sub

	''' <summary>
	''' Replaces the target database with the source's last backup.
	''' </summary>
	Friend Shared Sub RestoreCopy(sourceID As String, targetID As String, settings As Settings)
		Delete(targetID)
		ExecuteStatement(Nothing, "CREATE DATABASE %I", targetID)
		RunTool("pg_restore", "--no-owner", "--exit-on-error", "--dbname", targetID, BackupFile(sourceID, settings))
	End Sub

	Friend Shared Sub Delete(instanceID As String)
		ExecuteStatement(Nothing, "DROP DATABASE IF EXISTS %I WITH (FORCE)", instanceID)
	End Sub

	''' <summary>
	''' The application pool account gets a login that may use the database and its tables.
	''' </summary>
	Friend Shared Sub AddOwner(instanceID As String, settings As Settings)
		Using conn As NpgsqlConnection = Open(Nothing)
			Using cmd As New NpgsqlCommand("SELECT 1 FROM pg_roles WHERE rolname = @name", conn)
				cmd.Parameters.AddWithValue("name", settings.AppPoolUsername)
				If cmd.ExecuteScalar() Is Nothing Then ExecuteStatement(conn, "CREATE ROLE %I LOGIN PASSWORD %L", settings.AppPoolUsername, If(settings.AppPoolPassword, ""))
			End Using
			ExecuteStatement(conn, "GRANT ALL ON DATABASE %I TO %I", instanceID, settings.AppPoolUsername)
		End Using
		Using conn As NpgsqlConnection = Open(instanceID)
			ExecuteStatement(conn, "GRANT ALL ON ALL TABLES IN SCHEMA public TO %I", settings.AppPoolUsername)
		End Using
	End Sub

	''' <summary>
	''' A copied database gets a new application ID when the application first starts.
	''' </summary>
	Friend Shared Sub ClearApplicationID(instanceID As String)
		Execute(instanceID, "DELETE FROM ""Setting"" WHERE ""Name"" = 'application-id'")
	End Sub

	Friend Shared Sub SetApplicationName(instanceID As String, name As String)
		SetValue(instanceID, "application-name", name)
	End Sub

	Friend Shared Sub SetApplicationURL(instanceID As String, settings As Settings)
		SetValue(instanceID, "application-url", $"{settings.WebSiteURL.TrimEnd("/"c)}/{instanceID}")
	End Sub

	''' <summary>
	''' Allows the domain of the application URL.
	''' </summary>
	Friend Shared Sub SetDomainWhitelist(instanceID As String)
		Execute(instanceID, "INSERT INTO ""Setting"" SELECT 'domain-whitelist', substring(""Value"" FROM '://([^/:]+)') FROM ""Setting"" WHERE ""Name"" = 'application-url'
ON CONFLICT (""Name"") DO UPDATE SET ""Value"" = EXCLUDED.""Value""")
	End Sub

	Friend Shared Sub SetWorkDirectory(instanceID As String, settings As Settings)
		SetValue(instanceID, "work-directory", Path.Combine(settings.WorkDirectoriesRootPath, instanceID))
	End Sub

	Friend Shared Sub AddLicense(instanceID As String, name As String, content As String)
		Execute(instanceID, "INSERT INTO ""License"" (""Name"", ""Content"") VALUES (@p0, @p1) ON CONFLICT (""Name"") DO UPDATE SET ""Content"" = EXCLUDED.""Content""", name, content)
	End Sub
#End Region

#Region "Support Methods"
	Private Shared Function BackupFile(instanceID As String, settings As Settings) As String
		Return Path.Combine(settings.DatabaseBackupPath, $"{instanceID}.bak")
	End Function

	Private Shared Sub SetValue(instanceID As String, name As String, value As String)
		Execute(instanceID, "INSERT INTO ""Setting"" (""Name"", ""Value"") VALUES (@p0, @p1) ON CONFLICT (""Name"") DO UPDATE SET ""Value"" = EXCLUDED.""Value""", name, value)
	End Sub

	Private Shared Function Open(instanceID As String) As NpgsqlConnection
		' No pooling: a dropped database must leave no pooled connection behind.
		Dim builder As New NpgsqlConnectionStringBuilder(DAL.GetConnectionString(If(instanceID, Environment.GetEnvironmentVariable("PGDATABASE")))) With {.Pooling = False}
		Dim conn As New NpgsqlConnection(builder.ConnectionString)
		conn.Open()
		Return conn
	End Function

	''' <summary>
	''' Runs SQL with the values as parameters @p0, @p1, ... on the instance database.
	''' </summary>
	Private Shared Sub Execute(instanceID As String, sql As String, ParamArray values() As String)
		Using conn As NpgsqlConnection = Open(instanceID)
			Using cmd As New NpgsqlCommand(sql, conn)
				For i As Integer = 0 To values.Length - 1
					cmd.Parameters.AddWithValue($"p{i}", values(i))
				Next
				cmd.ExecuteNonQuery()
			End Using
		End Using
	End Sub

	''' <summary>
	''' Runs a statement that takes names, such as CREATE DATABASE, with the names quoted from
	''' parameters by format(): %I for a name, %L for a literal. Nothing for conn uses the server.
	''' </summary>
	Private Shared Sub ExecuteStatement(conn As NpgsqlConnection, template As String, ParamArray values() As String)
		Dim own As NpgsqlConnection = If(conn, Open(Nothing))
		Try
			Dim args As String = String.Concat(values.Select(Function(v, i) $", @p{i}"))
			Dim statement As String
			Using cmd As New NpgsqlCommand($"SELECT format(@template{args})", own)
				cmd.Parameters.AddWithValue("template", template)
				For i As Integer = 0 To values.Length - 1
					cmd.Parameters.AddWithValue($"p{i}", values(i))
				Next
				statement = CStr(cmd.ExecuteScalar())
			End Using
			Using cmd As New NpgsqlCommand(statement, own)
				cmd.ExecuteNonQuery()
			End Using
		Finally
			If conn Is Nothing Then own.Dispose()
		End Try
	End Sub

	Private Shared Sub RunTool(fileName As String, ParamArray args() As String)
		Dim info As New ProcessStartInfo(fileName) With {.UseShellExecute = False, .RedirectStandardError = True}
		For Each arg As String In args
			info.ArgumentList.Add(arg)
		Next

		Using proc As Process = Process.Start(info)
			Dim errors As String = proc.StandardError.ReadToEnd()
			proc.WaitForExit()
			If proc.ExitCode <> 0 Then Throw New Exception($"{fileName} failed: {errors.Trim()}")
		End Using
	End Sub
#End Region

End Class
