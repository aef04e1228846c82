' Holds the platform's stored state: whether it exists, whether it can be installed or upgraded,
' its version and its minimum upgrade version. These values are mapped by Column attributes and
' read or written for a given entity ID through a new ObjectSession on each call.
Imports ProspectDirector.Core.Extensions.Objects

Friend Class Platform

	<Column("platform", "exists")>
	Friend Property Exists As Boolean
	<Column("platform", "installable")>
	Friend Property Installable As Boolean
	<Column("platform", "upgradeable")>
	Friend Property Upgradeable As Boolean
	<Column("platform", "version")>
	Friend Property Version As String
	<Column("platform", "min-upgrade-version")>
	Friend Property MinUpgradeVersion As String

#Region "Methods"
	Friend Shared Function Load(entID As Integer) As Platform
		Dim session As New ObjectSession

		Return session.Load(Of Platform)(entID, 0)
	End Function

	Friend Sub Save(entID As Integer)
		Dim session As New ObjectSession

		session.Save(Me, entID, 0)
		session.Flush()
	End Sub
#End Region

End Class
