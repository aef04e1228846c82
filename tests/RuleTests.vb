Imports System.IO.Compression
Imports Dalrenor.Services.Instances
Imports Dalrenor.Services.Platforms
Imports Dalrenor.Services.Plugins
Imports Jade.Services
Imports Microsoft.Web.Administration

''' <summary>
''' The rules, gates and error paths the jobs rest on.
''' </summary>
<Collection("hosts")>
Public Class RuleTests
	''' <summary>
	''' Tests in the "hosts" collection share one HostFixture, which xUnit passes to each test
	''' class's constructor, so the fixture's platforms, root folder and IIS state persist from test
	''' to test.
	''' </summary>
	Private ReadOnly Hosts As HostFixture

	Public Sub New(hosts As HostFixture)
		Me.Hosts = hosts
	End Sub

	''' <summary>
	''' Assert.Throws matches only the exact ServiceException type, not a subclass, and then the
	''' error code it carries must equal the expected one.
	''' </summary>
	Private Shared Sub AssertCode(code As Integer, operation As Action)
		Assert.Equal(code, Assert.Throws(Of ServiceException)(operation).Code)
	End Sub

	''' <summary>
	''' A substring match, so a fragment such as "reports.xml" is enough to identify the failure
	''' among all the status messages.
	''' </summary>
	Private Shared Sub AssertFailed(status As Jade.Services.Tasks.TaskStatusDTO, message As String)
		Assert.True(status.Failed)
		Assert.Contains(status.Messages, Function(m) m.Contains(message))
	End Sub

	<Fact>
	Public Sub ServicesRejectBadRequestsWithTheirCodes()
		Dim instances = ServiceLocator.Get(Of IInstanceService)()
		Dim platforms = ServiceLocator.Get(Of IPlatformService)()
		Dim plugins = ServiceLocator.Get(Of IPluginService)()

		' An email of a single space is rejected like a missing one, and the next request leaves
		' out only the password.
		AssertCode(ServiceError.BadRequest, Sub() instances.Install(New InstallRequest With {.AdminEmail = " ", .AdminUsername = "a", .AdminPassword = "p"}))
		AssertCode(ServiceError.BadRequest, Sub() instances.Install(New InstallRequest With {.AdminEmail = "e", .AdminUsername = "a"}))
		AssertCode(ErrorCodes.InvalidRequest, Sub() platforms.Upload(New Services.Platforms.UploadRequest With {.FilePath = "p"}))
		AssertCode(ErrorCodes.InvalidRequest, Sub() plugins.Upload(New Services.Plugins.UploadRequest With {.FileName = "n"}))
		' 999999 serves as an ID that no entity has, so the lookup fails before any upgrade rule
		' is checked.
		AssertCode(ErrorCodes.EntityNotFound, Sub() platforms.ListUpgrades(999999))
		' CreateInstance only records the instance without installing it, so the installed check
		' refuses the plugin listing.
		AssertCode(ErrorCodes.InstanceNotInstalled, Sub() plugins.ListPlugins(CreateInstance("New", Hosts.Platform62, "6.2.0.60")))

		Dim fixed As Integer = CreatePlatform("Fixed", "6.2.1.0", "6.0.0.0", False)
		Dim onFixed As Integer = CreateInstance("On fixed", fixed, "6.2.1.0")
		' The Installed flag is set straight in the stored data so the instance passes the
		' installed check and reaches the upgradable check. The lambda returns 0 only because
		' InSession takes a Function.
		HostFixture.InSession(Function()
								  Using New CoreTransaction
									  Dim data As Instance = Instance.Load(onFixed)
									  data.Installed = True
									  data.Save(onFixed)
								  End Using
								  Return 0
							  End Function)
		AssertCode(ErrorCodes.PlatformNotUpgradable, Sub() platforms.ListUpgrades(onFixed))
	End Sub

	<Fact>
	Public Sub ListUpgradesLeavesOutPlatformsWithoutPackageOrAboveTheUpgradeRange()
		Dim instance As Integer = Hosts.InstallInstance(Hosts.Platform62, "6.2.0.60")
		Dim tooFar As Integer = Hosts.UploadPlatform("6.6.0.0", "6.3.0.0")
		Dim noPackage As Integer = CreatePlatform("No package", "6.7.0.0", "6.0.0.0", True)

		Dim ids = ServiceLocator.Get(Of IPlatformService)().ListUpgrades(instance).Result.Select(Function(p) p.ID)
		Assert.DoesNotContain(tooFar, ids)
		Assert.DoesNotContain(noPackage, ids)
	End Sub

	<Fact>
	Public Sub UploadsRefusePackagesThatAreNotPlatformOrPluginZips()
		' A plugin-shaped zip uploaded as a platform fails the required-files check, and the
		' platform must not be left marked as existing.
		Dim incompletePlatform As Integer = CreatePlatform("Incomplete", "6.2.2.0", "6.0.0.0", True)
		Dim incomplete As String = Path.Combine(Hosts.Root, "incomplete.zip")
		MakePluginPackage(incomplete, "incomplete")
		AssertFailed(Hosts.Run("UploadPlatform", incompletePlatform, "FileName", "incomplete.zip", "FilePath", incomplete), "Package does not contain the required files.")
		Assert.False(HostFixture.InSession(Function() Platform.Load(incompletePlatform)).Exists)

		' The text file is given the name plugin.zip, so only its content can show that it is not
		' a zip.
		Dim notZip As Integer = CreatePlugin("Not a zip", Hosts.InstallerType, "1.0", "6.0.0.0", "6.9.9.9")
		Dim text As String = Path.Combine(Hosts.Root, "plugin.txt")
		IO.File.WriteAllText(text, "not a zip")
		Assert.True(Hosts.Run("UploadPluginPackage", notZip, "FileName", "plugin.zip", "FilePath", text).Failed)
		Assert.False(HostFixture.InSession(Function() Plugin.Load(notZip)).Exists)
	End Sub

	<Fact>
	Public Sub InstallOnAnInstalledInstanceLeavesItWorking()
		Dim instance As Integer = Hosts.InstallInstance(Hosts.Platform62, "6.2.0.60")
		Dim id As String = Hosts.LoadInstance(instance).ID

		' A second install on an installed instance must fail without undoing the first: the flag,
		' database, app folder and application pool all remain.
		AssertFailed(Hosts.Run("InstallInstance", instance, "AdminEmail", "e@example.com", "AdminUsername", "other", "AdminPassword", "p"), "Platform already installed.")
		Assert.True(Hosts.LoadInstance(instance).Installed)
		Assert.True(HostFixture.DatabaseExists(id))
		Assert.True(Directory.Exists(Hosts.AppPath(id)))
		Assert.NotNull(HostFixture.PoolState(id))
	End Sub

	<Fact>
	Public Sub FailedInstallIsCleanedUp()
		' The uploaded package in the root folder is edited in place: its VeldemexPlatform.zip
		' entry is swapped for an empty entry of the same name. Update mode writes the change when
		' the archive is disposed. The upload still succeeds, so the fault surfaces only during
		' install.
		Dim platform As Integer = Hosts.UploadPlatform("6.2.3.0", "6.0.0.0")
		Dim broken As String = Path.Combine(Hosts.Root, "platform-6.2.3.0.zip")
		Using package As ZipArchive = ZipFile.Open(broken, ZipArchiveMode.Update)
			package.GetEntry("VeldemexPlatform.zip").Delete()
			package.CreateEntry("VeldemexPlatform.zip")
		End Using
		Assert.False(Hosts.Run("UploadPlatform", platform, "FileName", "broken.zip", "FilePath", broken).Failed)
		Dim instance As Integer = CreateInstance("Broken", platform, "6.2.3.0")

		Assert.True(Hosts.Run("InstallInstance", instance, "AdminEmail", "e@example.com", "AdminUsername", "a", "AdminPassword", "p").Failed)
		Dim data As Instance = Hosts.LoadInstance(instance)
		' After the failed install, no database or application pool may be left behind for the
		' instance's ID.
		Assert.False(data.Installed)
		Assert.False(HostFixture.DatabaseExists(data.ID))
		Assert.Null(HostFixture.PoolState(data.ID))
	End Sub

	<Fact>
	Public Sub InstallWorksAfterAPlatformExtractionThatStoppedPartway()
		Dim platform As Integer = Hosts.UploadPlatform("6.2.4.0", "6.0.0.0")
		Dim broken As String = Path.Combine(Hosts.Root, "stops-partway.zip")
		IO.File.Copy(Path.Combine(Hosts.Root, "platform-6.2.4.0.zip"), broken)
		' Its extraction stops partway, at PDDBX.ZIP, which comes after a folder of that name.
		Using package As ZipArchive = ZipFile.Open(broken, ZipArchiveMode.Update)
			package.GetEntry("PDDBX.ZIP").Delete()
			package.CreateEntry("PDDBX.ZIP/readme.txt")
			package.CreateEntry("PDDBX.ZIP")
		End Using
		Assert.False(Hosts.Run("UploadPlatform", platform, "FileName", "broken.zip", "FilePath", broken).Failed)
		Assert.True(Hosts.Run("InstallInstance", CreateInstance("Stopped partway", platform, "6.2.4.0"), "AdminEmail", "e@example.com", "AdminUsername", "a", "AdminPassword", "p").Failed)

		' Once the intact package is uploaded again, a fresh install on the same platform must
		' complete, so whatever the stopped extraction left on disk must not block it.
		Assert.False(Hosts.Run("UploadPlatform", platform, "FileName", "platform.zip", "FilePath", Path.Combine(Hosts.Root, "platform-6.2.4.0.zip")).Failed)
		Hosts.InstallInstance(platform, "6.2.4.0")
	End Sub

	<Fact>
	Public Sub CopyOfAnInstanceWithoutPluginsWorks()
		Dim status = Hosts.Run("CopyInstance", Hosts.InstallInstance(Hosts.Platform62, "6.2.0.60"))

		Assert.False(status.Failed)
		' The new instance's entity ID comes back as the "id" tag on the job status.
		Assert.Empty(Hosts.LoadInstance(CInt(status.Tags("id"))).Plugins)
	End Sub

	<Fact>
	Public Sub FailedCopyIsRolledBack()
		Dim sourceEntity As Integer = Hosts.InstallInstance(Hosts.Platform62, "6.2.0.60")
		Dim source As String = Hosts.LoadInstance(sourceEntity).ID
		' Deleting the source's repository folder makes the copy fail after it has started.
		' Database and application counts taken beforehand show whether anything created in
		' between was removed. PGDATABASE names the database the count query connects to.
		Directory.Delete(Path.Combine(Hosts.Root, "repositories", source), True)
		Dim databases As Object = HostFixture.Scalar(Environment.GetEnvironmentVariable("PGDATABASE"), "SELECT count(*) FROM pg_database")
		Dim applications As Integer = Hosts.Applications()

		Dim status = Hosts.Run("CopyInstance", sourceEntity)
		Assert.True(status.Failed)
		' A rolled-back copy reports no tags, so no ID of a half-made instance is returned.
		Assert.Empty(status.Tags)
		Assert.Equal(databases, HostFixture.Scalar(Environment.GetEnvironmentVariable("PGDATABASE"), "SELECT count(*) FROM pg_database"))
		Assert.Equal(applications, Hosts.Applications())
	End Sub

	<Fact>
	Public Sub UpgradeGatesOnTheMinimumUpgradeVersion()
		Dim instance As Integer = Hosts.InstallInstance(Hosts.Platform62, "6.2.0.60")
		Dim target As Integer = Hosts.UploadPlatform("6.9.0.0", "6.2.5.0")

		Dim service = ServiceLocator.Get(Of IInstanceService)()
		Dim status = WaitFor(service.Upgrade(instance, target).Result)
		AssertFailed(status, "Upgrade to target platform not supported.")
		Assert.DoesNotContain("Stopping application pool ...", status.Messages)
		Assert.Equal(Hosts.Platform62, Hosts.LoadInstance(instance).PlatformID)
		Assert.Equal({"Instance entity not found."}, WaitFor(service.Upgrade(999999, target).Result).Messages)
	End Sub

	<Fact>
	Public Sub UpgradeRefusedByTheDatabaseToolIsRolledBack()
		Dim instance As Integer = Hosts.InstallInstance(Hosts.Platform62, "6.2.0.60")
		Dim id As String = Hosts.LoadInstance(instance).ID
		' The database tool refuses this upgrade. The stored version setting, the app's
		' default.htm and a started pool all show that the instance was put back on 6.2.0.60.
		Dim target As Integer = Hosts.UploadPlatform("7.0.0.0", "6.0.0.0", "6.9.0.0")

		AssertFailed(WaitFor(ServiceLocator.Get(Of IInstanceService)().Upgrade(instance, target).Result), "This version cannot be upgraded.")
		Assert.Equal(Hosts.Platform62, Hosts.LoadInstance(instance).PlatformID)
		Assert.Equal("6.2.0.60", CStr(HostFixture.Scalar(id, "SELECT ""Value"" FROM ""Setting"" WHERE ""Name"" = 'version'")))
		Assert.Contains("Platform 6.2.0.60", IO.File.ReadAllText(Path.Combine(Hosts.AppPath(id), "default.htm")))
		Assert.Equal(ObjectState.Started, HostFixture.PoolState(id))
	End Sub

	<Fact>
	Public Sub InstallPluginGatesOnThePlatformRange()
		Dim instance As Integer = Hosts.InstallInstance(Hosts.Platform63, "6.3.0.0")

		AssertFailed(WaitFor(ServiceLocator.Get(Of IInstanceService)().InstallPlugin(instance, Hosts.Installer).Result), "Plugin not supported by target platform.")
		' A refused plugin install leaves Plugins as Nothing, not as an empty list.
		Assert.Null(Hosts.LoadInstance(instance).Plugins)
	End Sub

	<Fact>
	Public Sub LicenceFilesBeforeVersion62060AndTheKeyFromThen()
		Dim old As Integer = Hosts.UploadPlatform("5.5.0.0", "5.0.0.0")
		Dim oldPlugin As Integer = Hosts.UploadPlugin("5.0.0.0", "5.9.0.0")
		Dim instance As Integer = Hosts.InstallInstance(old, "5.5.0.0")
		Assert.False(Hosts.Run("InstallPlugin", instance, "PluginID", CStr(oldPlugin)).Failed)

		Dim id As String = Hosts.LoadInstance(instance).ID
		Assert.Equal(2L, HostFixture.Scalar(id, "SELECT count(*) FROM ""License"" WHERE ""Name"" IN ('platform.xml', 'installer.xml')"))
		' The Reports plugin reuses the installer package but has no licence file, so its install
		' names reports.xml, the pool keeps running and no license-key setting is written.
		Dim unlicensed As Integer = CreatePlugin("Reports", CreatePluginType("Reports", "reports"), "1.0", "5.0.0.0", "5.9.0.0")
		Assert.False(Hosts.Run("UploadPluginPackage", unlicensed, "FileName", "installer.zip", "FilePath", Path.Combine(Hosts.Root, "installer.zip")).Failed)
		AssertFailed(Hosts.Run("InstallPlugin", instance, "PluginID", CStr(unlicensed)), "reports.xml")
		Assert.Equal(ObjectState.Started, HostFixture.PoolState(id))
		Assert.Null(HostFixture.Scalar(id, "SELECT ""Value"" FROM ""Setting"" WHERE ""Name"" = 'license-key'"))
		Dim current As String = Hosts.LoadInstance(Hosts.InstallInstance(Hosts.Platform62, "6.2.0.60")).ID
		Assert.Equal(0L, HostFixture.Scalar(current, "SELECT count(*) FROM ""License"""))
	End Sub

	<Fact>
	Public Sub SecurityToolArgumentsArriveIntact()
		' The VB literal yields a\"b c\: a space, an escaped quote and a trailing backslash, which
		' Windows argument quoting treats specially. The port and the display-name sender test the
		' same path for the mail settings.
		Dim name As String = "a\""b c\"
		SetMailServer("mail.example.com", 2525, "Dalrenor <noreply@example.com>")
		Dim id As String = Hosts.LoadInstance(Hosts.InstallInstance(Hosts.Platform62, "6.2.0.60", name)).ID

		Assert.Equal(True, HostFixture.Scalar(id, "SELECT ""Sysadmin"" FROM ""User"" WHERE ""Name"" = @v", name))
		Assert.Equal("2525", CStr(HostFixture.Scalar(id, "SELECT ""Value"" FROM ""Setting"" WHERE ""Name"" = 'mail.port'")))
		Assert.Equal("Dalrenor <noreply@example.com>", CStr(HostFixture.Scalar(id, "SELECT ""Value"" FROM ""Setting"" WHERE ""Name"" = 'mail.from'")))
	End Sub
End Class
