#Region " Imports "

Imports System.IO
Imports Jade.Data
Imports Jade.Data.Entities
Imports ProspectDirector.Core.Plugins

#End Region

Namespace Services.Platforms

    ''' <summary>
    ''' Removes a platform's stored package and saves the platform data with Exists set to False,
    ''' while the platform entity and its data are kept.
    ''' </summary>
    Friend NotInheritable Class DeleteTask : Inherits PlatformTask

        Private ReadOnly PlatformID As Integer

        Private Sub New(entID As Integer)
            Me.PlatformID = entID
        End Sub

        ''' <summary>
        ''' Starts the task with DeleteInternal as its body and returns the task's Id so the caller
        ''' can follow it.
        ''' </summary>
        Friend Shared Function Run(platformID As Integer) As Guid?
            Dim task As New DeleteTask(platformID)
            task.RunTask(AddressOf task.DeleteInternal, Nothing)
            Return task.Id
        End Function

        ''' <summary>
        ''' All steps share the one session and transaction opened here, and a throwing step ends
        ''' both and marks the task failed.
        ''' </summary>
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
        ''' Loading comes first because UpdatePlatform needs PlatformData, and a missing entity or
        ''' data throws in Fail, which stops the later steps.
        ''' </summary>
        Private Sub Delete()
            AddAction(AddressOf InitPlatform)
            AddAction(AddressOf RemovePackage)
            AddAction(AddressOf UpdatePlatform)
            ExecuteActions()
        End Sub

        Private Sub InitPlatform()
            LoadPlatform(PlatformID)
        End Sub

        Private Sub RemovePackage()
            LogInfo("Deleting package ...")
            ' The package is looked up by the same platform ID, "platform" kind and registration
            ' the upload task stores it under. When none is found, nothing is removed, but the
            ' platform is still marked as not existing.
            Dim package As EntityFile = EntityFile.Load(PlatformID, "platform", DalrenorID)
            If package IsNot Nothing Then
                File.Delete(package.RepositoryPath)
                package.Delete()
            End If
        End Sub

        Private Sub UpdatePlatform()
            PlatformData.Exists = False
            SavePlatform(PlatformID)
        End Sub

    End Class

End Namespace
