' Finds and caches the ID of the entity whose type has the custom ID 'inventory'. GetID runs the
' SQL lookup at most once per process, under a lock, and Load and Settings.Load build on that
' cached ID.
Imports Jade.Data
Imports ProspectDirector.Core

Friend NotInheritable Class Inventory

	Private Shared EntityID As Integer?
	Private Shared ReadOnly Lock As New Object

#Region "Methods"
	Friend Shared Function GetID() As Integer
		SyncLock Lock
			If Not EntityID.HasValue Then
				' If QueryID throws, EntityID stays empty, so the next call tries the query again.
				EntityID = QueryID()
			End If

			Return EntityID.Value
		End SyncLock
	End Function

	Friend Shared Function Load() As EntityBase
		Return EntityBase.Load(GetID)
	End Function
#End Region

#Region "Support Methods"
	Private Shared Function QueryID() As Integer
		Dim sql As String = <![CDATA[
SELECT TOP 1 e.[EntityID]
FROM [dbo].[Entity] AS e
INNER JOIN [dbo].[Entity_Type] AS et ON et.[EntityTypeID] = e.[EntityTypeID]
WHERE et.[CustomID] = 'inventory';
]]>.Value.Trim()

		Return CurrentSession.CreateSQLQuery(sql, False).UniqueResult(Of Integer)()
	End Function
#End Region

End Class
