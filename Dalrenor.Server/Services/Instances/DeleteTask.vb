' Removes an installed instance in a background task. Run(instanceID) starts the task and returns
' its Id, Run(state) wraps the work in a session and transaction, and the parameterless Run queues
' the steps in order. Those steps remove the web application, application pool, folders and
' database, then UpdateInstance marks the instance uninstalled and saves it.
Imports Jade.Data

Namespace Services.Instances
    Friend NotInheritable Class DeleteTask
        Inherits InstanceTask

        Private ReadOnly InstanceID As Integer

        Private Sub New(instanceID As Integer)
            Me.InstanceID = instanceID
        End Sub

        Friend Shared Function Run(instanceID As Integer) As Guid?
            Dim task = New DeleteTask(instanceID)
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
                ' A TaskException only marks the task failed, while any other exception is also
                ' logged. Nothing is rolled back here.
                Me.Failed = True
            Catch ex As Exception
                Me.Failed = True
                Log.Error("Task failed!", ex)
            End Try
        End Sub

        Private Sub Run()
            AddAction(AddressOf InitInstance)
            AddAction(AddressOf InitSettings)
            AddAction(AddressOf DeleteApplication)
            AddAction(AddressOf DeleteAppPool)
            AddAction(AddressOf DeleteAppFolders)
            AddAction(AddressOf DeleteDatabase)
            AddAction(AddressOf UpdateInstance)

            ExecuteActions()
        End Sub

        Private Sub InitInstance()
            LoadInstance(InstanceID)

            ' Only a blank ID is rejected. The Installed flag is not checked here.
            If String.IsNullOrWhiteSpace(InstanceData.ID) Then
                Fail("Instance ID not assigned.")
            End If

            Log.InfoFormat("Instance ID = {0}", InstanceData.ID)
        End Sub

        Private Sub UpdateInstance()
            ' The instance record itself is kept. Only its installed flag and plugin list are
            ' reset before saving.
            InstanceData.Installed = False
            If InstanceData.Plugins IsNot Nothing Then
                InstanceData.Plugins.Clear()
            End If
            SaveInstance(InstanceID)
        End Sub

    End Class

End Namespace
