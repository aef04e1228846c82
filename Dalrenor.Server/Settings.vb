' Holds server-wide settings mapped by Column attributes under the 'setting' group. Load always
' reads them from the inventory entity found by Inventory.GetID, while Save writes to whichever
' entity ID the caller passes.
Imports ProspectDirector.Core.Extensions.Objects

Friend Class Settings

	<Column("setting", "app-pool-username")>
	Friend Property AppPoolUsername As String
	<Column("setting", "app-pool-password")>
	Friend Property AppPoolPassword As String
	<Column("setting", "db-backup-path")>
	Friend Property DatabaseBackupPath As String
	<Column("setting", "db-data-path")>
	Friend Property DatabaseDataPath As String
	<Column("setting", "db-logs-path")>
	Friend Property DatabaseLogsPath As String
	''' <summary>
	''' This is the IIS site that holds the instance applications. WebApp.GetSite throws if the site
	''' is missing, and PDSEC passes the name as /site.
	''' </summary>
	<Column("setting", "web-site-name")>
	Friend Property WebSiteName As String
	<Column("setting", "web-site-path")>
	Friend Property WebSitePath As String
	<Column("setting", "web-site-url")>
	Friend Property WebSiteURL As String
	<Column("setting", "repo-root")>
	Friend Property RepositoriesRootPath As String
	<Column("setting", "work-root")>
	Friend Property WorkDirectoriesRootPath As String

#Region "Methods"
	Friend Shared Function Load() As Settings
		Dim session As New ObjectSession

		Dim entID As Integer = Inventory.GetID()

		Return session.Load(Of Settings)(entID, 0)
	End Function

	Friend Sub Save(entID As Integer)
		Dim session As New ObjectSession

		session.Save(Me, entID, 0)
		session.Flush()
	End Sub
#End Region

End Class
