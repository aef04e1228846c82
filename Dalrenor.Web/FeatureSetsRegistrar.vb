''' <summary>
''' Registers eight action types with the shared Configuration.Current, each built the same way.
''' Each feature set is created with a Nothing argument and given a group keyed "general" and titled
''' "General" with a new MicroEditorAssembler. It then gets one feature type that matches the action
''' by name. Every registration is a single fluent chain, so each call works on the object returned
''' by the call before it.
''' </summary>
Public Class FeatureSetsRegistrar
    Inherits FeatureSetRegistrar

    ''' <summary>
    ''' Runs the eight chains in turn, and none reads another's result. To add an action, copy one
    ''' chain and change its two type arguments.
    ''' </summary>
    Public Overrides Sub Register()
        ' Each chain builds its own MicroEditorAssembler rather than sharing one across the
        ' groups.
        Configuration.Current.RegisterFeatureSet(Of Actions.CopyInstanceAction)(Nothing) _
            .RegisterGroup("general", "General", New MicroEditorAssembler) _
            .RegisterFeature(Of Features.CopyInstanceFeature)()

        Configuration.Current.RegisterFeatureSet(Of Actions.DeleteInstanceAction)(Nothing) _
            .RegisterGroup("general", "General", New MicroEditorAssembler) _
            .RegisterFeature(Of Features.DeleteInstanceFeature)()

        Configuration.Current.RegisterFeatureSet(Of Actions.DeletePluginPackageAction)(Nothing) _
            .RegisterGroup("general", "General", New MicroEditorAssembler) _
            .RegisterFeature(Of Features.DeletePluginPackageFeature)()

        Configuration.Current.RegisterFeatureSet(Of Actions.InstallInstanceAction)(Nothing) _
            .RegisterGroup("general", "General", New MicroEditorAssembler) _
            .RegisterFeature(Of Features.InstallInstanceFeature)()

        Configuration.Current.RegisterFeatureSet(Of Actions.InstallPluginAction)(Nothing) _
            .RegisterGroup("general", "General", New MicroEditorAssembler) _
            .RegisterFeature(Of Features.InstallPluginFeature)()

        Configuration.Current.RegisterFeatureSet(Of Actions.UpgradeInstanceAction)(Nothing) _
            .RegisterGroup("general", "General", New MicroEditorAssembler) _
            .RegisterFeature(Of Features.UpgradeInstanceFeature)()

        Configuration.Current.RegisterFeatureSet(Of Actions.UploadPlatformAction)(Nothing) _
            .RegisterGroup("general", "General", New MicroEditorAssembler) _
            .RegisterFeature(Of Features.UploadPlatformFeature)()

        Configuration.Current.RegisterFeatureSet(Of Actions.UploadPluginPackageAction)(Nothing) _
            .RegisterGroup("general", "General", New MicroEditorAssembler) _
            .RegisterFeature(Of Features.UploadPluginPackageFeature)()
    End Sub
End Class
