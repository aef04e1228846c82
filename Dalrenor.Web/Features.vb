Namespace Features

	''' <summary>
	''' A copy takes nothing beyond the selected instance.
	''' </summary>
	Public Class CopyInstanceFeature
		Inherits Feature
	End Class

	Public Class DeleteInstanceFeature
		Inherits Feature
	End Class

	Public Class DeletePluginPackageFeature
		Inherits Feature
	End Class

	Public Class InstallInstanceFeature
		Inherits Feature

		Public Sub New()
			MyBase.New("AdminEmail", "AdminUsername", "AdminPassword")
		End Sub
	End Class

	''' <summary>
	''' The plugin is chosen from those that fit the instance's platform.
	''' </summary>
	Public Class InstallPluginFeature
		Inherits Feature

		Public Sub New()
			MyBase.New("PluginID")
		End Sub

		Public Overrides Function Options(field As String) As IDictionary(Of String, String)
			Return ServiceLocator.Get(Of IPluginService)().ListPlugins(Action.EntityID).Result.ToDictionary(Function(p) CStr(p.ID), Function(p) p.Name)
		End Function
	End Class

	''' <summary>
	''' The target platform is chosen from those the instance may upgrade to.
	''' </summary>
	Public Class UpgradeInstanceFeature
		Inherits Feature

		Public Sub New()
			MyBase.New("PlatformID")
		End Sub

		Public Overrides Function Options(field As String) As IDictionary(Of String, String)
			Return ServiceLocator.Get(Of IPlatformService)().ListUpgrades(Action.EntityID).Result.ToDictionary(Function(p) CStr(p.ID), Function(p) p.Name)
		End Function
	End Class

	''' <summary>
	''' The uploaded file's name and the path where it was saved.
	''' </summary>
	Public Class UploadPlatformFeature
		Inherits Feature

		Public Sub New()
			MyBase.New("FileName", "FilePath")
		End Sub
	End Class

	Public Class UploadPluginPackageFeature
		Inherits Feature

		Public Sub New()
			MyBase.New("FileName", "FilePath")
		End Sub
	End Class

End Namespace
