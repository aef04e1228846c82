' Manages the IIS objects for one instance through Microsoft.Web.Administration: the application
' pool named after the instance ID, the application at /instanceID under the configured site, and
' that application's connection strings. Every method takes the shared lock and opens its own
' ServerManager, so edits from concurrent callers in this process are committed one at a time.
' CreateAppPool must run before CreateApplication, which points the application at the pool of the
' same name, and SetConnectionString needs that application to exist. Delete, start and stop skip
' a missing pool or application, while any lookup of the site throws if the site is absent.
Imports System.IO
Imports System.Threading
Imports Jade.Logging
Imports Microsoft.Web.Administration

Friend NotInheritable Class WebApp
	Private Shared ReadOnly Lock As New Object

	Private Shared ReadOnly Log As ILog = LogManager.GetLogger(Of WebApp)

#Region "Methods"
	Friend Shared Sub CreateAppPool(instanceID As String, settings As Settings)
		SyncLock Lock
			Using server As New ServerManager
				Dim appPool As ApplicationPool = server.ApplicationPools.Add(instanceID)

				appPool.AutoStart = True
				appPool.ManagedRuntimeVersion = "v4.0"
				appPool.ProcessModel.IdentityType = ProcessModelIdentityType.SpecificUser
				appPool.ProcessModel.UserName = settings.AppPoolUsername
				appPool.ProcessModel.Password = settings.AppPoolPassword

				Dim schedule As RecycleTimeCollection = appPool.Recycling.PeriodicRestart.Schedule
				Dim time As New TimeSpan(2, 0, 0)	'Daily at 02:00
				schedule.Add(time)

				appPool.Recycling.PeriodicRestart.Time = TimeSpan.FromMinutes(0)	'Disable default periodic restart; otherwise an initial restart occurs when the pool first starts.

				server.CommitChanges()
			End Using
		End SyncLock
	End Sub

	Friend Shared Sub DeleteAppPool(instanceID As String)
		SyncLock Lock
			Using server As New ServerManager
				Dim appPool As ApplicationPool = server.ApplicationPools(instanceID)

				If appPool IsNot Nothing Then server.ApplicationPools.Remove(appPool)

				server.CommitChanges()
			End Using
		End SyncLock
	End Sub

	Friend Shared Sub StartAppPool(instanceID As String)
		SyncLock Lock
			Using server As New ServerManager
				Dim appPool As ApplicationPool = server.ApplicationPools(instanceID)

				If appPool IsNot Nothing Then
					' Returning inside SyncLock and Using still releases the lock and disposes the
					' ServerManager.
					If appPool.State = ObjectState.Started Then Return

					Dim state As ObjectState = appPool.Start()
					Dim expire As DateTime = DateTime.Now.Add(New TimeSpan(0, 2, 0))

					' Start may return an intermediate state, so the state is polled every 500 ms
					' for up to 2 minutes, after which the method throws.
					While state <> ObjectState.Started
						If DateTime.Now > expire Then Throw New Exception("Failed to start application pool.")

						Thread.Sleep(500)

						state = appPool.State
					End While
				End If
			End Using
		End SyncLock
	End Sub

	Friend Shared Sub StopAppPool(instanceID As String)
		SyncLock Lock
			Using server As New ServerManager
				Dim appPool As ApplicationPool = server.ApplicationPools(instanceID)

				If appPool IsNot Nothing Then
					' Mirrors StartAppPool: an already stopped pool returns at once; otherwise the
					' state is polled every 500 ms for up to 2 minutes.
					If appPool.State = ObjectState.Stopped Then Return

					Dim state As ObjectState = appPool.Stop()
					Dim expire As DateTime = DateTime.Now.Add(New TimeSpan(0, 2, 0))

					While state <> ObjectState.Stopped
						If DateTime.Now > expire Then Throw New Exception("Failed to stop application pool.")

						Thread.Sleep(500)

						state = appPool.State
					End While
				End If
			End Using
		End SyncLock
	End Sub

	Friend Shared Sub CreateApplication(instanceID As String, settings As Settings)
		SyncLock Lock
			Using server As New ServerManager
				Dim site As Site = GetSite(server, settings.WebSiteName)
				' For instance acme with web-site-path D:\Sites, this gives physical path
				' D:\Sites\acme and virtual path /acme.
				Dim physicalPath As String = Path.Combine(settings.WebSitePath, instanceID)

				Dim app As Application = site.Applications.Add($"/{instanceID}", physicalPath)
				app.ApplicationPoolName = instanceID

				server.CommitChanges()
			End Using
		End SyncLock
	End Sub

	Friend Shared Sub DeleteApplication(instanceID As String, settings As Settings)
		SyncLock Lock
			Using server As New ServerManager
				Dim site As Site = GetSite(server, settings.WebSiteName)
				Dim app As Application = site.Applications($"/{instanceID}")

				If app IsNot Nothing Then site.Applications.Remove(app)

				server.CommitChanges()
			End Using
		End SyncLock
	End Sub

	Friend Shared Sub SetConnectionString(instanceID As String, settings As Settings)
		SyncLock Lock
			Using server As New ServerManager
				Dim config As Configuration = GetSite(server, settings.WebSiteName).Applications($"/{instanceID}").GetWebConfiguration
				Dim section As ConfigurationElement = config.GetSection("connectionStrings")

				' Only entries named exactly visiv or pddb (case-sensitive) are changed, and both
				' get the same connection string for the instance. Other entries keep their
				' values.
				For Each setting As ConfigurationElement In section.GetCollection
					Dim name As String = CStr(setting.GetAttributeValue("name"))

					If String.Equals(name, "visiv") Then
						setting.SetAttributeValue("connectionString", DAL.GetConnectionString(instanceID))
					End If

					If String.Equals(name, "pddb") Then
						setting.SetAttributeValue("connectionString", DAL.GetConnectionString(instanceID))
					End If
				Next

				server.CommitChanges()
			End Using
		End SyncLock
	End Sub

	Friend Shared Sub ValidateConfiguration(settings As Settings)
		SyncLock Lock
			Using server As New ServerManager
				' Called only for its side effect: GetSite throws when the configured site does
				' not exist.
				GetSite(server, settings.WebSiteName)
			End Using
		End SyncLock
	End Sub
#End Region

#Region "Web Server Methods"
	''' <summary>
	''' Turns a missing site into an InvalidOperationException that names it, instead of handing
	''' Nothing to the caller.
	''' </summary>
	Private Shared Function GetSite(server As ServerManager, siteName As String) As Site
		Dim site As Site = server.Sites(siteName)

		If site Is Nothing Then Throw New InvalidOperationException($"Web Site '{siteName}' not found.")

		Return site
	End Function
#End Region

End Class
