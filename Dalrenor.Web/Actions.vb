Namespace Actions

	''' <summary>
	''' Copies the selected instance.
	''' </summary>
	Public Class CopyInstanceAction
		Inherits ActionBase

		Public Overrides Function Execute() As Guid?
			Return ServiceLocator.Get(Of IInstanceService)().Copy(EntityID).Result
		End Function
	End Class

	''' <summary>
	''' Deletes the selected instance's application, pool, folders and database.
	''' </summary>
	Public Class DeleteInstanceAction
		Inherits ActionBase

		Public Overrides Function Execute() As Guid?
			Return ServiceLocator.Get(Of IInstanceService)().Delete(EntityID).Result
		End Function
	End Class

	''' <summary>
	''' Installs the selected instance's platform with its first administrator.
	''' </summary>
	Public Class InstallInstanceAction
		Inherits ActionBase

		Public Property AdminEmail As String
		Public Property AdminUsername As String
		Public Property AdminPassword As String

		Public Overrides Function Execute() As Guid?
			Dim req As New InstallRequest With {.InstanceID = EntityID, .AdminEmail = AdminEmail, .AdminUsername = AdminUsername, .AdminPassword = AdminPassword}
			Return ServiceLocator.Get(Of IInstanceService)().Install(req).Result
		End Function
	End Class

	''' <summary>
	''' Installs a plugin into the selected instance.
	''' </summary>
	Public Class InstallPluginAction
		Inherits ActionBase

		Public Property PluginID As Integer

		Public Overrides Function Execute() As Guid?
			Return ServiceLocator.Get(Of IInstanceService)().InstallPlugin(EntityID, PluginID).Result
		End Function
	End Class

	''' <summary>
	''' Upgrades the selected instance to another platform.
	''' </summary>
	Public Class UpgradeInstanceAction
		Inherits ActionBase

		Public Property PlatformID As Integer

		Public Overrides Function Execute() As Guid?
			Return ServiceLocator.Get(Of IInstanceService)().Upgrade(EntityID, PlatformID).Result
		End Function
	End Class

	''' <summary>
	''' Uploads the package of the selected platform.
	''' </summary>
	Public Class UploadPlatformAction
		Inherits ActionBase

		Public Property FileName As String
		Public Property FilePath As String

		Public Overrides Function Execute() As Guid?
			Dim req As New Services.Platforms.UploadRequest With {.PlatformID = EntityID, .FileName = FileName, .FilePath = FilePath}
			Return ServiceLocator.Get(Of IPlatformService)().Upload(req).Result
		End Function
	End Class

	''' <summary>
	''' Uploads the package of the selected plugin.
	''' </summary>
	Public Class UploadPluginPackageAction
		Inherits ActionBase

		Public Property FileName As String
		Public Property FilePath As String

		Public Overrides Function Execute() As Guid?
			Dim req As New Services.Plugins.UploadRequest With {.PluginID = EntityID, .FileName = FileName, .FilePath = FilePath}
			Return ServiceLocator.Get(Of IPluginService)().Upload(req).Result
		End Function
	End Class

	''' <summary>
	''' Deletes the package of the selected plugin.
	''' </summary>
	Public Class DeletePluginPackageAction
		Inherits ActionBase

		Public Overrides Function Execute() As Guid?
			Return ServiceLocator.Get(Of IPluginService)().Delete(EntityID).Result
		End Function
	End Class

End Namespace
