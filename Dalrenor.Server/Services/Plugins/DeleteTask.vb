#Region " Imports "

Imports System.IO
Imports Jade.Data
Imports Jade.Data.Entities
Imports ProspectDirector.Core.Plugins

#End Region

Namespace Services.Plugins

    ''' <summary>
    ''' This is the plugin counterpart of the platform delete: it removes the stored package and
    ''' saves the plugin data with Exists set to False.
    ''' </summary>
    Friend NotInheritable Class DeleteTask : Inherits PluginTask

        Private ReadOnly PluginID As Integer

        Private Sub New(pluginID As Integer)
            Me.PluginID = pluginID
        End Sub

        ''' <summary>
        ''' Returns the Id of the task whose body is DeleteInternal.
        ''' </summary>
        Friend Shared Function Run(pluginID As Integer) As Guid?
            Dim task As New DeleteTask(pluginID)
            task.RunTask(AddressOf task.DeleteInternal, Nothing)
            Return task.Id
        End Function

        Private Sub DeleteInternal(state As Object)
            Try
                Using session As New CoreSession
                    Using trans As New CoreTransaction
                        Delete()
                    End Using
                End Using
            Catch ex As TaskException
                ' task has logged this exception.
                Me.Failed = True
            Catch ex As Exception
                Me.Failed = True
                Log.Error("Task failed!", ex)
            End Try
        End Sub

        ''' <summary>
        ''' InitPlugin must run first, because Fail throws when the plugin entity or data is
        ''' missing, and that skips both the package removal and the save.
        ''' </summary>
        Private Sub Delete()
            AddAction(AddressOf InitPlugin)
            AddAction(AddressOf RemovePackage)
            AddAction(AddressOf UpdatePlugin)
            ExecuteActions()
        End Sub

        Private Sub InitPlugin()
            LoadPlugin(PluginID)
        End Sub

        Private Sub RemovePackage()
            LogInfo("Deleting package ...")
            ' The file is found by plugin ID, the "plugin" kind and this plug-in's registration.
            ' The disk file is deleted first, so if that delete throws, the record stays and
            ' UpdatePlugin does not run.
            Dim package As EntityFile = EntityFile.Load(PluginID, "plugin", DalrenorID)
            If package IsNot Nothing Then
                File.Delete(package.RepositoryPath)
                package.Delete()
            End If
        End Sub

        Private Sub UpdatePlugin()
            PluginData.Exists = False
            SavePlugin(PluginID)
        End Sub

    End Class

End Namespace
