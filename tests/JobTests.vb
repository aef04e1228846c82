Imports Dalrenor.Services.Instances
Imports Dalrenor.Services.Platforms
Imports Dalrenor.Services.Plugins
Imports Jade.Services
Imports Microsoft.Web.Administration
Imports ProspectDirector.Core.Plugins

''' <summary>
''' One test a job, through the services as DalrenorServer registers them and the web actions.
''' </summary>
<Collection("hosts")>
Public Class JobTests
	''' <summary>
	''' The fixture shared by the "hosts" collection: the one test database, the started hosts,
	''' platforms 6.2 and 6.3 and the Installer plugin. Tests here add their own entities and leave
	''' the fixture's ones as they were.
	''' </summary>
	Private ReadOnly Hosts As HostFixture

	Public Sub New(hosts As HostFixture)
		Me.Hosts = hosts
	End Sub

	''' <summary>
	''' Looks up the Entity_File row of an entity by its file type, "platform" or "plugin", owned by
	''' DalrenorServer.GetPlugin(False).Value. It gives Nothing when no row matches.
	''' </summary>
	Private Shared Function StoredPackage(entityID As Integer, type As String) As EntityFile
		Return HostFixture.InSession(Function() EntityFile.Load(entityID, type, DalrenorServer.GetPlugin(False).Value))
	End Function

	<Fact>
	Public Sub UploadPlatformStoresThePackageAndMarksItPresent()
		Dim id As Integer = Hosts.UploadPlatform("6.4.0.0", "6.0.0.0")

		Assert.True(HostFixture.InSession(Function() Platform.Load(id)).Exists)
		Assert.True(IO.File.Exists(StoredPackage(id, "platform").RepositoryPath))
	End Sub

	<Fact>
	Public Sub DeletePlatformRemovesThePackage()
		Dim id As Integer = Hosts.UploadPlatform("6.5.0.0", "6.0.0.0")
		Dim stored As String = StoredPackage(id, "platform").RepositoryPath

		' Result blocks until the service hands back its task, and WaitFor then waits for that
		' task to finish.
		Assert.False(WaitFor(ServiceLocator.Get(Of IPlatformService)().Delete(id).Result).Failed)
		Assert.False(HostFixture.InSession(Function() Platform.Load(id)).Exists)
		Assert.False(IO.File.Exists(stored))
		' The Entity_File row goes along with the file, so the lookup now finds nothing.
		Assert.Null(StoredPackage(id, "platform"))
	End Sub

	<Fact>
	Public Sub ListUpgradesGivesNewerPlatforms()
		Dim instance As Integer = Hosts.InstallInstance(Hosts.Platform62, "6.2.0.60")

		Dim ids = ServiceLocator.Get(Of IPlatformService)().ListUpgrades(instance).Result.Select(Function(p) p.ID)
		Assert.Contains(Hosts.Platform63, ids)
		Assert.DoesNotContain(Hosts.Platform62, ids)
	End Sub

	<Fact>
	Public Sub UploadPluginStoresThePackageAndMarksItPresent()
		Dim id As Integer = Hosts.UploadPlugin("6.0.0.0", "6.9.0.0")

		Assert.True(HostFixture.InSession(Function() Plugin.Load(id)).Exists)
		Assert.True(IO.File.Exists(StoredPackage(id, "plugin").RepositoryPath))
	End Sub

	<Fact>
	Public Sub DeletePluginPackageRemovesIt()
		Dim id As Integer = Hosts.UploadPlugin("6.0.0.0", "6.8.0.0")
		Dim stored As String = StoredPackage(id, "plugin").RepositoryPath

		' No field pairs are passed; the action works on the entity id alone.
		Assert.False(Hosts.Run("DeletePluginPackage", id).Failed)
		Assert.False(HostFixture.InSession(Function() Plugin.Load(id)).Exists)
		Assert.False(IO.File.Exists(stored))
	End Sub

	<Fact>
	Public Sub ListPluginsGivesThoseThatFitThePlatformVersion()
		Dim instance As Integer = Hosts.InstallInstance(Hosts.Platform62, "6.2.0.60")
		Dim later As Integer = Hosts.UploadPlugin("6.3.0.0", "6.7.0.0")

		Dim ids = ServiceLocator.Get(Of IPluginService)().ListPlugins(instance).Result.Select(Function(p) p.ID)
		Assert.Contains(Hosts.Installer, ids)
		Assert.DoesNotContain(later, ids)
	End Sub

	<Fact>
	Public Sub InstallCreatesDatabaseApplicationAndAdministrator()
		Dim data As Instance = Hosts.LoadInstance(Hosts.InstallInstance(Hosts.Platform62, "6.2.0.60"))

		Assert.True(data.Installed)
		' Scalar connects to the database named by the instance's ID. "admin" is InstallInstance's
		' default username, and the boxed Boolean from the query is compared to True.
		Assert.Equal(True, HostFixture.Scalar(data.ID, "SELECT ""Sysadmin"" FROM ""User"" WHERE ""Name"" = 'admin'"))
		Assert.Equal("YOUR-LICENSE-KEY", CStr(HostFixture.Scalar(data.ID, "SELECT ""Value"" FROM ""Setting"" WHERE ""Name"" = 'license-key'")))
		' The web.config in the instance's site folder must point at the instance's own database.
		Assert.Contains($"Database={data.ID}", IO.File.ReadAllText(Path.Combine(Hosts.AppPath(data.ID), "web.config")))
		Assert.Equal(ObjectState.Started, HostFixture.PoolState(data.ID))
	End Sub

	<Fact>
	Public Sub InstallPluginExtractsItAndRecordsItsType()
		Dim instance As Integer = Hosts.InstallInstance(Hosts.Platform62, "6.2.0.60")

		Assert.False(Hosts.Run("InstallPlugin", instance, "PluginID", CStr(Hosts.Installer)).Failed)
		Dim data As Instance = Hosts.LoadInstance(instance)
		' Plugins holds plugin type ids, not plugin entity ids, so it equals the fixture's
		' InstallerType.
		Assert.Equal({Hosts.InstallerType}, data.Plugins)
		Assert.True(IO.File.Exists(Path.Combine(Hosts.AppPath(data.ID), "bin", "installer.dll")))
	End Sub

	<Fact>
	Public Sub CopyMakesAnInstalledInstanceWithItsPlugins()
		Dim source As Integer = Hosts.InstallInstance(Hosts.Platform62, "6.2.0.60")
		Assert.False(Hosts.Run("InstallPlugin", source, "PluginID", CStr(Hosts.Installer)).Failed)

		' CopyInstance needs no fields; the copy's entity id comes back as the task's "id" tag.
		Dim status = Hosts.Run("CopyInstance", source)
		Assert.False(status.Failed)
		Dim copy As Instance = Hosts.LoadInstance(CInt(status.Tags("id")))
		Assert.True(copy.Installed)
		Assert.Equal({Hosts.InstallerType}, copy.Plugins)
		Assert.NotEqual(Hosts.LoadInstance(source).ID, copy.ID)
		' The copy must carry no application-id setting of its own, and its application name
		' starts with "Copy of ".
		Assert.Null(HostFixture.Scalar(copy.ID, "SELECT ""Value"" FROM ""Setting"" WHERE ""Name"" = 'application-id'"))
		Assert.StartsWith("Copy of ", CStr(HostFixture.Scalar(copy.ID, "SELECT ""Value"" FROM ""Setting"" WHERE ""Name"" = 'application-name'")))
		Assert.True(IO.File.Exists(Path.Combine(Hosts.AppPath(copy.ID), "bin", "installer.dll")))
	End Sub

	<Fact>
	Public Sub DeleteRemovesApplicationPoolFoldersAndDatabase()
		Dim instance As Integer = Hosts.InstallInstance(Hosts.Platform62, "6.2.0.60")
		' The ID is read before the delete so that the database, folder and pool can still be
		' checked by name afterwards.
		Dim id As String = Hosts.LoadInstance(instance).ID

		Assert.False(Hosts.Run("DeleteInstance", instance).Failed)
		' The entity itself stays loadable after the delete; only its Installed flag is cleared.
		Assert.False(Hosts.LoadInstance(instance).Installed)
		Assert.False(HostFixture.DatabaseExists(id))
		Assert.False(Directory.Exists(Hosts.AppPath(id)))
		' PoolState gives Nothing when IIS has no pool of that name.
		Assert.Null(HostFixture.PoolState(id))
	End Sub

	<Fact>
	Public Sub UpgradeMovesTheInstanceToTheNewPlatform()
		Dim instance As Integer = Hosts.InstallInstance(Hosts.Platform62, "6.2.0.60")

		Assert.False(Hosts.Run("UpgradeInstance", instance, "PlatformID", CStr(Hosts.Platform63)).Failed)
		Dim data As Instance = Hosts.LoadInstance(instance)
		Assert.Equal(Hosts.Platform63, data.PlatformID)
		Assert.Equal("6.3.0.0", data.PlatformVersion)
		' The instance database's version setting must follow the platform change, not just the
		' entity.
		Assert.Equal("6.3.0.0", CStr(HostFixture.Scalar(data.ID, "SELECT ""Value"" FROM ""Setting"" WHERE ""Name"" = 'version'")))
		' The site's default.htm must name the new platform, which shows the site files were
		' replaced.
		Assert.Contains("Platform 6.3.0.0", IO.File.ReadAllText(Path.Combine(Hosts.AppPath(data.ID), "default.htm")))
	End Sub

	<Fact>
	Public Sub StopAndStartAppPoolChangeItsState()
		Dim instance As Integer = Hosts.InstallInstance(Hosts.Platform62, "6.2.0.60")
		Dim service = ServiceLocator.Get(Of IInstanceService)()

		Dim id As String = Hosts.LoadInstance(instance).ID

		' Each service call is awaited through Result and WaitFor before its pool state is read.
		Assert.False(WaitFor(service.StopAppPool(instance).Result).Failed)
		Assert.Equal(ObjectState.Stopped, HostFixture.PoolState(id))
		Assert.False(WaitFor(service.StartAppPool(instance).Result).Failed)
		Assert.Equal(ObjectState.Started, HostFixture.PoolState(id))
	End Sub
End Class
