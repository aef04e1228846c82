Imports ProspectDirector.Core.Extensions.Objects

''' <summary>
''' Instance details are kept as "instance" columns on entity entID. ID names the instance's
''' database, application pool, application path and folders; Plugins holds plugin types.
''' </summary>
Friend Class Instance

	<Column("instance", "id")>
	Friend Property ID As String
	<Column("instance", "client")>
	Friend Property Client As String
	<Column("instance", "platform-id")>
	Friend Property PlatformID As Integer?
	<Column("instance", "platform-version")>
	Friend Property PlatformVersion As String
	<Column("instance", "installed")>
	Friend Property Installed As Boolean
	<Column("instance", "plugins")>
	Friend Property Plugins As List(Of Integer)

#Region "Methods"
	''' <summary>
	''' A new ID: a letter and lowercase hex digits, usable as database, pool, URL path and folder
	''' name.
	''' </summary>
	Friend Shared Function GenerateID() As String
		Return "i" & Guid.NewGuid().ToString("N").Substring(0, 15)
	End Function

	Friend Shared Function Load(entID As Integer) As Instance
		Dim session As New ObjectSession

		Return session.Load(Of Instance)(entID, 0)
	End Function

	Friend Sub Save(entID As Integer)
		Dim session As New ObjectSession

		session.Save(Me, entID, 0)
		session.Flush()
	End Sub
#End Region

End Class
