''' <summary>
''' Registers one feature set for each instance or plugin admin action. Each set holds only a
''' "general" group with a compact editor and a single matching feature.
''' </summary>
Public Class FeatureSetsRegistrar
    Inherits ProspectDirector.Web.UI.FeatureSets.FeatureSetRegistrar

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Every set is built by one chained call on Configuration.Current. RegisterFeature is called
    ''' on what RegisterGroup returns, so keep the group step before the feature step. A new action
    ''' needs the same three-step chain with its own action and feature types.
    ''' </summary>
    Public Overrides Sub Register()
        ' Each set gets its own new MicroEditorAssembler, so no assembler instance is shared
        ' between sets.
        ProspectDirector.Web.UI.FeatureSets.Configuration.Current.RegisterFeatureSet(Of Actions.CopyInstanceAction)(Nothing) _
            .RegisterGroup("general", "General", New ProspectDirector.Web.UI.FeatureSets.MicroEditorAssembler) _
            .RegisterFeature(Of Features.CopyInstanceFeature)()

        ProspectDirector.Web.UI.FeatureSets.Configuration.Current.RegisterFeatureSet(Of Actions.DeleteInstanceAction)(Nothing) _
            .RegisterGroup("general", "General", New ProspectDirector.Web.UI.FeatureSets.MicroEditorAssembler) _
            .RegisterFeature(Of Features.DeleteInstanceFeature)()

        ProspectDirector.Web.UI.FeatureSets.Configuration.Current.RegisterFeatureSet(Of Actions.DeletePluginPackageAction)(Nothing) _
            .RegisterGroup("general", "General", New ProspectDirector.Web.UI.FeatureSets.MicroEditorAssembler) _
            .RegisterFeature(Of Features.DeletePluginPackageFeature)()

        ProspectDirector.Web.UI.FeatureSets.Configuration.Current.RegisterFeatureSet(Of Actions.InstallInstanceAction)(Nothing) _
            .RegisterGroup("general", "General", New ProspectDirector.Web.UI.FeatureSets.MicroEditorAssembler) _
            .RegisterFeature(Of Features.InstallInstanceFeature)()

        ProspectDirector.Web.UI.FeatureSets.Configuration.Current.RegisterFeatureSet(Of Actions.InstallPluginAction)(Nothing) _
            .RegisterGroup("general", "General", New ProspectDirector.Web.UI.FeatureSets.MicroEditorAssembler) _
            .RegisterFeature(Of Features.InstallPluginFeature)()

        ProspectDirector.Web.UI.FeatureSets.Configuration.Current.RegisterFeatureSet(Of Actions.UpgradeInstanceAction)(Nothing) _
            .RegisterGroup("general", "General", New ProspectDirector.Web.UI.FeatureSets.MicroEditorAssembler) _
            .RegisterFeature(Of Features.UpgradeInstanceFeature)()

        ProspectDirector.Web.UI.FeatureSets.Configuration.Current.RegisterFeatureSet(Of Actions.UploadPlatformAction)(Nothing) _
            .RegisterGroup("general", "General", New ProspectDirector.Web.UI.FeatureSets.MicroEditorAssembler) _
            .RegisterFeature(Of Features.UploadPlatformFeature)()

        ProspectDirector.Web.UI.FeatureSets.Configuration.Current.RegisterFeatureSet(Of Actions.UploadPluginPackageAction)(Nothing) _
            .RegisterGroup("general", "General", New ProspectDirector.Web.UI.FeatureSets.MicroEditorAssembler) _
            .RegisterFeature(Of Features.UploadPluginPackageFeature)()
    End Sub
End Class
