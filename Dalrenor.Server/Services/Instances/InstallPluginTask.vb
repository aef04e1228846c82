Imports Jade.Data
Imports Jade.Data.Entities
Imports Jade.Logging
Imports ProspectDirector.Core
Imports ProspectDirector.Core.Extensions

Namespace Services.Instances
    Friend NotInheritable Class InstallPluginTask
        Inherits InstanceTask

        Private ReadOnly InstanceID As Integer
        Private ReadOnly PluginID As Integer
        Private SourcePlatform As Platform

        Private Sub New(instanceID As Integer, pluginID As Integer)
            Me.InstanceID = instanceID
            Me.PluginID = pluginID
        End Sub

        Friend Shared Function Run(instanceID As Integer, pluginID As Integer) As Guid?
            Dim task = New InstallPluginTask(instanceID, pluginID)
            task.RunTask(AddressOf task.Run, Nothing)
            Return task.Id
        End Function

        Private Sub Run(state As Object)
            Try
                Using New CoreSession()
                    Using New CoreTransaction()
                        Run()
                    End Using
                End Using
            Catch ex As TaskException
                Me.Failed = True
            Catch ex As Exception
                Me.Failed = True
                Log.Error("Task failed!", ex)
            End Try

            ' A step that fails once the pool is stopped leaves it to be started here.
            If Me.Failed AndAlso PoolStopped Then StartAppPool()
        End Sub

        ''' <summary>
        ''' The pool is stopped before plugin files are overwritten and restarted after the licence
        ''' is added, or by Run(state) once a step fails. UpdateInstance is last, so the plugin is
        ''' recorded only when every step before it completes.
        ''' </summary>
        Private Sub Run()
            AddAction(AddressOf InitInstance)
            ' Must follow InitInstance, because the compatibility check reads SourcePlatform.
            AddAction(AddressOf InitPlugin)
            AddAction(AddressOf InitSettings)
            AddAction(AddressOf StopAppPool)
            AddAction(AddressOf ExtractPluginFiles)
            AddAction(AddressOf AddPluginLicense)
            AddAction(AddressOf StartAppPool)
            AddAction(AddressOf UpdateInstance)
            ExecuteActions()
        End Sub

        Private Sub InitInstance()
            LoadInstance(InstanceID)

            If Not InstanceData.Installed Then
                Fail("Instance not installed.")
            End If

            Log.InfoFormat("Instance ID = {0}", InstanceData.ID)

            ' load instance platform info
            SourcePlatform = Platform.Load(InstanceData.PlatformID.Value)

            If SourcePlatform Is Nothing Then
                Fail("Instance platform data not found.")
            End If
        End Sub

        Private Sub UpdateInstance()
            If InstanceData.Plugins Is Nothing Then
                InstanceData.Plugins = New List(Of Integer)
            End If

            ' Plugins stores plugin types, not plugin IDs. UpgradeTask finds a matching plugin per
            ' type. Reinstalling a type keeps a single entry.
            If Not InstanceData.Plugins.Contains(Me.PluginData.Type) Then
                InstanceData.Plugins.Add(Me.PluginData.Type)
            End If

            SaveInstance(InstanceID)
        End Sub

        Private Sub InitPlugin()
            ' load plugin info
            LoadPlugin(PluginID)

            If Not PluginData.Exists Then
                Fail("Plugin package does not exist.")
            End If

            ' is plugin compatible with this instance platform?
            Dim platVersion As New Version(SourcePlatform.Version)
            Dim minVersion As New Version(PluginData.MinPlatformVersion)
            Dim maxVersion As New Version(PluginData.MaxPlatformVersion)

            If platVersion < minVersion OrElse platVersion > maxVersion Then
                Fail("Plugin not supported by target platform.")
            End If
        End Sub

        Private Sub AddPluginLicense()
            Dim platformVersion As New Version(SourcePlatform.Version)

            ' Gated on the instance's current platform, since the plugin is installed onto that
            ' version.
            If platformVersion < LICENSE_KEY_MIN_VER Then
                ' Note:
                ' prior to version 6.2.0.60 the installer plugin setup did not provide a license key.
                ' as a work-around, the server worker adds the plugin license so that pd10 will find
                ' it on startup. this is no longer necessary in version 6.2.0.60 or later. in fact
                ' trying to add the license for pd10.6.2 or later installer plugin will result in a
                ' license conflict error as the pd10 license manager now requires an explicit key.
                Dim pluginType = SelectionListItem.Load(Me.PluginData.Type)

                ' License file name follows the plugin code format. ex: "installer.xml" for the PD installer plugin.
                LogInfo("Adding plugin license ...")
                AddLicense(String.Format("/licenses/{0}.xml", pluginType.CustomId))
            End If
        End Sub
    End Class
End Namespace
