' Holds a plugin's stored record: whether it exists, its type, its version and the platform
' version range it supports. These values are mapped by Column attributes under the 'plugin' group
' and loaded or saved for a given entity ID through a fresh ObjectSession.
Imports ProspectDirector.Core.Extensions.Objects

Friend Class Plugin

	<Column("plugin", "exists")>
	Friend Property Exists As Boolean
	<Column("plugin", "type")>
	Friend Property Type As Integer
	<Column("plugin", "version")>
	Friend Property Version As String
	<Column("plugin", "min-platform-version")>
	Friend Property MinPlatformVersion As String
	<Column("plugin", "max-platform-version")>
	Friend Property MaxPlatformVersion As String

#Region "Methods"
	Friend Shared Function Load(entID As Integer) As Plugin
		Dim session As New ObjectSession

		Return session.Load(Of Plugin)(entID, 0)
	End Function

	Friend Sub Save(entID As Integer)
		Dim session As New ObjectSession

		session.Save(Me, entID, 0)
		session.Flush()
	End Sub
#End Region

End Class
