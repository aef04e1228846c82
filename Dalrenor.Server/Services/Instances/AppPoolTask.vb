' Starts or stops an instance's application pool as a background task. Run builds the task, hands
' Execute(state) to RunTask and returns the task Id. That callback opens a DB session and
' transaction, then queues and runs the actions in order: load the instance, start or stop the
' pool, update the instance. Any failure sets Failed, and only errors not already raised as
' TaskException are logged.
Imports Jade.Data

Namespace Services.Instances
	Friend NotInheritable Class AppPoolTask
		Inherits InstanceTask

		Private ReadOnly InstanceID As Integer
		Private ReadOnly Start As Boolean

		Private Sub New(instanceID As Integer, start As Boolean)
			Me.InstanceID = instanceID
			Me.Start = start
		End Sub

#Region "Methods"
		Friend Shared Function Run(instanceID As Integer, start As Boolean) As Guid?
			Dim task As New AppPoolTask(instanceID, start)

			task.RunTask(AddressOf task.Execute, Nothing)

			Return task.Id
		End Function
#End Region

#Region "Support Methods"
		Private Sub Execute(state As Object)
			Try
				'Execute task in new DB session and transaction.
				Using dbSession As New CoreSession
					Using cmdTxn As New CoreTransaction
						Execute()
					End Using
				End Using
			Catch ex As TaskException
				'Task has already aborted.
				Me.Failed = True
			Catch ex As Exception
				'Task has not yet aborted.
				Me.Failed = True

				Log.Error("Task failed!", ex)
			End Try
		End Sub

		Private Sub Execute()
			' InitInstance is queued first so the instance is loaded and its ID checked before the
			' pool is touched.
			AddAction(AddressOf InitInstance)
			If Start Then
				AddAction(AddressOf StartAppPool)
			Else
				AddAction(AddressOf StopAppPool)
			End If
			AddAction(AddressOf UpdateInstance)

			ExecuteActions()
		End Sub

		Private Sub InitInstance()
			LoadInstance(InstanceID)

			If String.IsNullOrWhiteSpace(InstanceData.ID) Then
				Fail("Instance ID not assigned.")
			End If

			Log.InfoFormat("Instance ID = {0}", InstanceData.ID)
		End Sub

		Private Sub UpdateInstance()
		End Sub
#End Region

	End Class
End Namespace
