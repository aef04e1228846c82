Imports System.IO
Imports Jade.Logging
Imports Jade.Services.Tasks
Imports ProspectDirector.Core

''' <summary>
''' Base of every task: a queue of steps run in order, where a failing step stops the rest, and
''' the instance, platform, plugin and settings the steps share.
''' </summary>
Friend MustInherit Class DalrenorTask
	Inherits TaskBase

	''' <summary>
	''' Thrown by Fail once the failure is logged.
	''' </summary>
	Friend Class TaskException
		Inherits Exception

		Friend Sub New(message As String)
			MyBase.New(message)
		End Sub
	End Class

	Protected ReadOnly Log As ILog = LogManager.GetLogger(Of DalrenorTask)()

	Private ReadOnly Actions As New List(Of Action)

	Protected Property Settings As Settings
	Protected Property InstanceEntity As EntityBase
	Protected Property InstanceData As Instance
	Protected Property PlatformEntity As EntityBase
	Protected Property PlatformData As Platform
	Protected Property PluginEntity As EntityBase
	Protected Property PluginData As Plugin

	Protected ReadOnly Property DalrenorID As Integer
		Get
			Return DalrenorServer.GetPlugin(True).Value
		End Get
	End Property

#Region "Steps"
	Protected Sub AddAction(action As Action)
		Actions.Add(action)
	End Sub

	Protected Sub ExecuteActions()
		For Each action As Action In Actions
			action()
		Next
	End Sub

	Protected Sub Fail(message As String)
		Log.Error(message, Nothing)
		Throw New TaskException(message)
	End Sub

	Protected Sub LogInfo(format As String, ParamArray args() As Object)
		Log.InfoFormat(format, args)
	End Sub

	Protected Sub LogWarn(format As String, ParamArray args() As Object)
		Log.Warn(String.Format(format, args))
	End Sub

	Protected Sub SetAction(format As String, ParamArray args() As Object)
		CurrentAction = String.Format(format, args)
		Log.Info(CurrentAction)
	End Sub
#End Region

#Region "Data"
	Protected Sub LoadSettings()
		Settings = Settings.Load()
		If Settings Is Nothing Then Fail("Settings not found.")
	End Sub

	Protected Sub LoadInstance(entityID As Integer)
		InstanceEntity = LoadEntity(entityID, "Instance")
		InstanceData = Instance.Load(entityID)
		If InstanceData Is Nothing Then Fail("Instance data not found.")
	End Sub

	Protected Sub SaveInstance(entityID As Integer)
		InstanceData.Save(entityID)
	End Sub

	Protected Sub LoadPlatform(entityID As Integer)
		PlatformEntity = LoadEntity(entityID, "Platform")
		PlatformData = Platform.Load(entityID)
		If PlatformData Is Nothing Then Fail("Platform data not found.")
	End Sub

	Protected Sub SavePlatform(entityID As Integer)
		PlatformData.Save(entityID)
	End Sub

	Protected Sub LoadPlugin(entityID As Integer)
		PluginEntity = LoadEntity(entityID, "Plugin")
		PluginData = Plugin.Load(entityID)
		If PluginData Is Nothing Then Fail("Plugin data not found.")
	End Sub

	Protected Sub SavePlugin(entityID As Integer)
		PluginData.Save(entityID)
	End Sub

	Private Function LoadEntity(entityID As Integer, kind As String) As EntityBase
		Dim entity As EntityBase = EntityBase.Load(entityID)
		If entity Is Nothing Then Fail($"{kind} entity not found.")
		Return entity
	End Function
#End Region

#Region "Files"
	''' <summary>
	''' A folder under the work root for files of one kind, such as an extracted platform version.
	''' </summary>
	Protected Function GetWorkDirectory(kind As String, name As String) As String
		Return Path.Combine(Settings.Load().WorkDirectoriesRootPath, kind, name)
	End Function

	''' <summary>
	''' Adds the licence file at an app-relative path of the instance's application folder, as the
	''' platform or plugin package put it there, to the instance's licence store.
	''' </summary>
	Protected Sub AddLicense(licensePath As String)
		Dim file As String = Path.Combine(Settings.WebSitePath, InstanceData.ID, licensePath.TrimStart("/"c))
		Database.AddLicense(InstanceData.ID, Path.GetFileName(file), IO.File.ReadAllText(file))
	End Sub
#End Region

End Class
