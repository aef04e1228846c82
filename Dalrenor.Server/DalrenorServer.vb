Imports System.IO
Imports Jade.Data
Imports Dalrenor.Server.Services.Instances
Imports Dalrenor.Server.Services.Platforms
Imports Dalrenor.Server.Services.Plugins

''' <summary>
''' The plug-in class the Jade host starts. Its registration in the host owns the entity files
''' the tasks store; the [ext] schema is installed when the registration is created.
''' </summary>
Public NotInheritable Class DalrenorServer

	Private Const PLUGIN_NAME As String = "Dalrenor"

	Private Shared ReadOnly Lock As New Object
	Private Shared PluginID As Integer?

#Region "Methods"
	Public Shared Sub Start()
		InstanceService.Register()
		PlatformService.Register()
		PluginService.Register()
	End Sub

	''' <summary>
	''' The plug-in's registration ID, or Nothing when it is not registered and create is False.
	''' </summary>
	Friend Shared Function GetPlugin(create As Boolean) As Integer?
		SyncLock Lock
			If Not PluginID.HasValue Then
				Using New CoreSession
					Using New CoreTransaction
						Dim query = CurrentSession.CreateSQLQuery("SELECT [PluginID] FROM [dbo].[Plugin] WHERE [Name] = :name", False)
						query.SetString("name", PLUGIN_NAME)
						PluginID = query.UniqueResult(Of Integer?)()

						If Not PluginID.HasValue AndAlso create Then
							InstallSchema()
							query = CurrentSession.CreateSQLQuery("INSERT INTO [dbo].[Plugin] ([Name]) VALUES (:name) RETURNING [PluginID]", False)
							query.SetString("name", PLUGIN_NAME)
							PluginID = query.UniqueResult(Of Integer)()
						End If
					End Using
				End Using
			End If

			Return PluginID
		End SyncLock
	End Function
#End Region

#Region "Support Methods"
	Private Shared Sub InstallSchema()
		Using reader As New StreamReader(GetType(DalrenorServer).Assembly.GetManifestResourceStream("Dalrenor.Server.Schema.sql"))
			CurrentSession.CreateSQLQuery(reader.ReadToEnd(), False).ExecuteUpdate()
		End Using
	End Sub
#End Region

End Class
