Imports Npgsql

''' <summary>
''' Starts the hosts once on a new test database, always dalrenor_test, with folders in a new
''' temporary directory, sets up the inventory and uploads two platforms and a plugin.
''' </summary>
Public Class HostFixture
	Implements IDisposable

	Public ReadOnly Root As String = Directory.CreateTempSubdirectory("dalrenor").FullName
	Public ReadOnly Platform62 As Integer
	Public ReadOnly Platform63 As Integer
	Public ReadOnly InstallerType As Integer
	Public ReadOnly Installer As Integer

	Public Sub New()
		Const name As String = "dalrenor_test"
		Environment.SetEnvironmentVariable("PGDATABASE", name)
		Dim server As New NpgsqlConnectionStringBuilder With {
			.Host = If(Environment.GetEnvironmentVariable("PGHOST"), "localhost"), .Port = CInt(If(Environment.GetEnvironmentVariable("PGPORT"), "5432")),
			.Username = If(Environment.GetEnvironmentVariable("PGUSER"), "dalrenor"), .Password = If(Environment.GetEnvironmentVariable("PGPASSWORD"), "dalrenor"),
			.Database = "postgres", .Pooling = False}
		Using conn As New NpgsqlConnection(server.ConnectionString)
			conn.Open()
			Call New NpgsqlCommand($"DROP DATABASE IF EXISTS ""{name}"" WITH (FORCE)", conn).ExecuteNonQuery()
			Call New NpgsqlCommand($"CREATE DATABASE ""{name}""", conn).ExecuteNonQuery()
		End Using

		StartHosts(Root)
		Setup(Root)
		Platform62 = UploadPlatform("6.2.0.60", "6.0.0.0")
		Platform63 = UploadPlatform("6.3.0.0", "6.0.0.0")
		InstallerType = CreatePluginType("Installer", "installer")
		Installer = UploadPlugin("6.0.0.0", "6.2.9.9")
	End Sub

	''' <summary>
	''' Drops the instance databases the tests made.
	''' </summary>
	Public Sub Dispose() Implements IDisposable.Dispose
		Dim ids = InSession(Function() CurrentSession.CreateSQLQuery("SELECT [Value] FROM [dbo].[Object_Value] WHERE [Object] = 'instance' AND [Column] = 'id' AND [Value] IS NOT NULL", False).List(Of String)())
		For Each id As String In ids
			Database.Delete(id)
		Next
	End Sub

	''' <summary>
	''' A platform entity with its package uploaded; the package's PDDBX upgrades databases from
	''' minDatabaseVersion on.
	''' </summary>
	Public Function UploadPlatform(version As String, minUpgradeVersion As String, Optional minDatabaseVersion As String = "6.0.0.0") As Integer
		Dim id As Integer = CreatePlatform($"Platform {version}", version, minUpgradeVersion, True)
		Dim file As String = Path.Combine(Root, $"platform-{version}.zip")
		MakePlatformPackage(file, version, minDatabaseVersion)
		Assert.False(Run("UploadPlatform", id, "FileName", "platform.zip", "FilePath", file).Failed)
		Return id
	End Function

	Public Function UploadPlugin(minPlatformVersion As String, maxPlatformVersion As String) As Integer
		Dim id As Integer = CreatePlugin($"Installer {maxPlatformVersion}", InstallerType, "1.0", minPlatformVersion, maxPlatformVersion)
		Dim file As String = Path.Combine(Root, "installer.zip")
		If Not IO.File.Exists(file) Then MakePluginPackage(file, "installer")
		Assert.False(Run("UploadPluginPackage", id, "FileName", "installer.zip", "FilePath", file).Failed)
		Return id
	End Function

	''' <summary>
	''' A new instance of the platform, installed through the install action.
	''' </summary>
	Public Function InstallInstance(platformID As Integer, version As String, Optional username As String = "admin") As Integer
		Dim id As Integer = CreateInstance($"Instance {Guid.NewGuid()}", platformID, version)
		Assert.False(Run("InstallInstance", id, "AdminEmail", "admin@example.com", "AdminUsername", username, "AdminPassword", "secret").Failed)
		Return id
	End Function

	''' <summary>
	''' Runs an admin action with field/value pairs through its feature set and waits for it.
	''' </summary>
	Public Function Run(action As String, entityID As Integer, ParamArray fields() As String) As Jade.Services.Tasks.TaskStatusDTO
		Dim values As New Dictionary(Of String, String)
		For i As Integer = 0 To fields.Length - 1 Step 2
			values(fields(i)) = fields(i + 1)
		Next
		Return WaitFor(RunAction(action, entityID, values))
	End Function

	Friend Function LoadInstance(entityID As Integer) As Instance
		Return InSession(Function() Instance.Load(entityID))
	End Function

	Public Shared Function InSession(Of T)(read As Func(Of T)) As T
		Using New CoreSession
			Return read()
		End Using
	End Function

	''' <summary>
	''' The first column of the first row of a query on a database, with @v as the value, or Nothing.
	''' </summary>
	Public Shared Function Scalar(database As String, sql As String, Optional value As String = "") As Object
		Using conn As New NpgsqlConnection(New NpgsqlConnectionStringBuilder(DAL.GetConnectionString(database)) With {.Pooling = False}.ConnectionString)
			conn.Open()
			Dim cmd As New NpgsqlCommand(sql, conn)
			cmd.Parameters.AddWithValue("v", value)
			Return cmd.ExecuteScalar()
		End Using
	End Function

	Public Shared Function DatabaseExists(instanceID As String) As Boolean
		Return CLng(Scalar(Environment.GetEnvironmentVariable("PGDATABASE"), "SELECT count(*) FROM pg_database WHERE datname = @v", instanceID)) = 1
	End Function

	Public Shared Function PoolState(instanceID As String) As Microsoft.Web.Administration.ObjectState?
		Using server As New Microsoft.Web.Administration.ServerManager
			Return server.ApplicationPools(instanceID)?.State
		End Using
	End Function

	Public Function Applications() As Integer
		Using server As New Microsoft.Web.Administration.ServerManager
			Return server.Sites(SITE_NAME).Applications.Count()
		End Using
	End Function

	Public Function AppPath(instanceID As String) As String
		Return Path.Combine(Root, "sites", instanceID)
	End Function
End Class

<CollectionDefinition("hosts")>
Public Class HostCollection
	Implements ICollectionFixture(Of HostFixture)
End Class
