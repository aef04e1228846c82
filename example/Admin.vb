Imports System.IO
Imports Dalrenor.Web
Imports Jade.Services.Tasks
Imports Microsoft.Web.Administration
Imports ProspectDirector.Core.Notifications
Imports ProspectDirector.Web.UI.FeatureSets

''' <summary>
''' The hosts' part: starts them, creates what an administrator creates in the host, and runs an
''' admin action through its feature set.
''' </summary>
Public Module Admin

	Public Const SITE_NAME As String = "Default Web Site"

	''' <summary>
	''' Starts the server host on the database the PG* settings name, with its folders under
	''' dataRoot, starts the plug-in and registers the web feature sets.
	''' </summary>
	Public Sub StartHosts(dataRoot As String)
		Jade.Server.Host.Start(dataRoot)
		DalrenorServer.Start()
		Call New FeatureSetsRegistrar().Register()
	End Sub

	''' <summary>
	''' The entity types, the inventory with settings for folders under dataRoot, and the web site.
	''' </summary>
	Public Sub Setup(dataRoot As String)
		Dim existing As Integer? = Nothing
		Save(Sub()
				 For Each type As String In {"inventory", "platform", "plugin", "instance"}
					 Dim query = CurrentSession.CreateSQLQuery("INSERT INTO [dbo].[Entity_Type] ([CustomID]) VALUES (:id) ON CONFLICT DO NOTHING", False)
					 query.SetString("id", type)
					 query.ExecuteUpdate()
				 Next
				 existing = CurrentSession.CreateSQLQuery("SELECT e.[EntityID] FROM [dbo].[Entity] AS e JOIN [dbo].[Entity_Type] AS t ON t.[EntityTypeID] = e.[EntityTypeID] WHERE t.[CustomID] = 'inventory'", False).List(Of Integer?)().FirstOrDefault()
			 End Sub)
		Dim inventoryID As Integer = If(existing, CreateEntity("inventory", "Inventory", False))

		Dim root As String = Path.GetFullPath(dataRoot)
		Dim settings As New Settings With {
			.AppPoolUsername = "dalrenor_app", .AppPoolPassword = "dalrenor_app",
			.DatabaseBackupPath = Path.Combine(root, "backups"), .DatabaseDataPath = Path.Combine(root, "db"), .DatabaseLogsPath = Path.Combine(root, "db"),
			.WebSiteName = SITE_NAME, .WebSitePath = Path.Combine(root, "sites"), .WebSiteURL = "http://localhost:8080",
			.RepositoriesRootPath = Path.Combine(root, "repositories"), .WorkDirectoriesRootPath = Path.Combine(root, "work")}
		Save(Sub() settings.Save(inventoryID))

		Using server As New ServerManager
			If server.Sites(SITE_NAME) Is Nothing Then server.Sites.Add(SITE_NAME, settings.WebSitePath, 8080)
			server.CommitChanges()
		End Using
	End Sub

	Public Function CreatePlatform(name As String, version As String, minUpgradeVersion As String, upgradeable As Boolean) As Integer
		Dim id As Integer = CreateEntity("platform", name, True)
		Save(Sub() Call New Platform With {.Installable = True, .Upgradeable = upgradeable, .Version = version, .MinUpgradeVersion = minUpgradeVersion}.Save(id))
		Return id
	End Function

	Public Function CreatePluginType(label As String, code As String) As Integer
		Using New CoreSession
			Using New CoreTransaction
				Dim query = CurrentSession.CreateSQLQuery("INSERT INTO [dbo].[Selection_List_Item] ([Label], [CustomID]) VALUES (:label, :code) RETURNING [ListItemID]", False)
				query.SetString("label", label)
				query.SetString("code", code)
				Return query.UniqueResult(Of Integer)()
			End Using
		End Using
	End Function

	Public Function CreatePlugin(name As String, type As Integer, version As String, minPlatformVersion As String, maxPlatformVersion As String) As Integer
		Dim id As Integer = CreateEntity("plugin", name, True)
		Save(Sub() Call New Plugin With {.Type = type, .Version = version, .MinPlatformVersion = minPlatformVersion, .MaxPlatformVersion = maxPlatformVersion}.Save(id))
		Return id
	End Function

	Public Function CreateInstance(name As String, platformID As Integer, platformVersion As String) As Integer
		Dim id As Integer = CreateEntity("instance", name, True)
		Save(Sub() Call New Instance With {.Client = name, .PlatformID = platformID, .PlatformVersion = platformVersion}.Save(id))
		Return id
	End Function

	Public Sub SetMailServer(server As String, port As Integer, from As String)
		Save(Sub() Call New MailServerSettings With {.Server = server, .Port = port, .From = from, .ReplyTo = from}.Save())
	End Sub

	''' <summary>
	''' Runs an admin action (such as "UpgradeInstance") on an entity through its feature set's
	''' compact editor, filled with the given field values; gives the task id.
	''' </summary>
	Public Function RunAction(name As String, entityID As Integer, fields As IDictionary(Of String, String)) As Guid?
		Dim type As Type = GetType(FeatureSetsRegistrar).Assembly.GetType($"Dalrenor.Web.Actions.{name}Action", True, True)
		Dim action As ActionBase = DirectCast(Activator.CreateInstance(type), ActionBase)
		action.EntityID = entityID

		Dim group As FeatureGroup = ProspectDirector.Web.UI.FeatureSets.Configuration.Current.FindFeatureSet(type).Groups(0)
		Dim editor As MicroEditor = group.Assembler.Assemble(group, action)
		For Each field In fields
			editor.SetValue(field.Key, field.Value)
		Next
		Return editor.Submit()
	End Function

	''' <summary>
	''' Waits for a task and the tasks it started; Nothing (no task started) gives Nothing.
	''' </summary>
	Public Function WaitFor(id As Guid?) As TaskStatusDTO
		Return If(id.HasValue, TaskBase.Wait(id.Value), Nothing)
	End Function

	Private Function CreateEntity(type As String, name As String, inInventory As Boolean) As Integer
		Using New CoreSession
			Using New CoreTransaction
				Dim entity As EntityBase = EntityType.Load(type).CreateEntity(name)
				If inInventory Then Inventory.Load().Components.Add(entity)
				entity.Persist()
				Return entity.Id
			End Using
		End Using
	End Function

	Private Sub Save(write As Action)
		Using New CoreSession
			Using New CoreTransaction
				write()
			End Using
		End Using
	End Sub

End Module
