Imports System.IO
Imports Dalrenor.Services.Instances
Imports Dalrenor.Services.Platforms
Imports Dalrenor.Services.Plugins
Imports Jade.Services
Imports Jade.Services.Tasks

''' <summary>
''' Does the hosts' part on the command line. Data lasts between runs: the database the PG*
''' settings name, and the folders under DALRENOR_DATA (default: example-data).
''' </summary>
Public Module Program

	Private Const USAGE As String = "commands:
  setup                                              entity types, inventory with settings, web site
  platform NAME VERSION MIN-UPGRADE-VERSION [no-upgrade]
  plugin-type LABEL CODE
  plugin NAME TYPE-ID VERSION MIN-PLATFORM-VERSION MAX-PLATFORM-VERSION
  instance NAME PLATFORM-ID PLATFORM-VERSION
  mail SERVER PORT FROM
  platform-package FILE VERSION MIN-DATABASE-VERSION make a platform package to upload
  plugin-package FILE CODE                           make a plugin package to upload
  run ACTION ENTITY-ID [FIELD=VALUE ...]             ACTION: CopyInstance, DeleteInstance, InstallInstance
                                                     (AdminEmail, AdminUsername, AdminPassword), InstallPlugin
                                                     (PluginID), UpgradeInstance (PlatformID), UploadPlatform,
                                                     UploadPluginPackage (FileName, FilePath), DeletePluginPackage
  delete-platform | start-pool | stop-pool ID
  list-upgrades | list-plugins INSTANCE-ID"

	''' <summary>
	''' Runs one command; a request that a service or an action's editor refuses prints the reason.
	''' </summary>
	Public Function Main(args As String()) As Integer
		Try
			' RunCommand's result is the process exit code: 0 on success, and 1 for a usage
			' message, an unknown command, a failed task or a task that was not started.
			Return RunCommand(args)
		Catch ex As ServiceException
			Console.WriteLine($"Refused ({ex.Code}): {ex.Message}")
		Catch ex As ArgumentException
			Console.WriteLine($"Refused: {ex.Message}")
		End Try
		Return 1
	End Function

	Private Function RunCommand(args As String()) As Integer
		If args.Length = 0 Then
			Console.WriteLine(USAGE)
			Return 1
		End If

		' Without DALRENOR_DATA, the relative "example-data" is resolved against the current
		' directory. The same full path is handed to StartHosts and Setup, so the host's folders
		' and the settings' folders share one root.
		Dim dataRoot As String = Path.GetFullPath(If(Environment.GetEnvironmentVariable("DALRENOR_DATA"), "example-data"))
		' The hosts are started before the command is dispatched, so every command except an empty
		' argument list needs the database reachable, including the package commands that never
		' use it.
		StartHosts(dataRoot)

		Select Case args(0)
			Case "setup"
				Setup(dataRoot)
				Console.WriteLine($"Set up in {dataRoot}.")
			Case "platform"
				' Upgradeable is true only when there is no fifth argument. Any fifth word turns
				' it off, not only "no-upgrade". For example, "platform P 2.0 1.5" gives True,
				' while "platform P 2.0 1.5 x" gives False.
				Console.WriteLine(CreatePlatform(args(1), args(2), args(3), args.Length < 5))
			Case "plugin-type"
				Console.WriteLine(CreatePluginType(args(1), args(2)))
			Case "plugin"
				Console.WriteLine(CreatePlugin(args(1), CInt(args(2)), args(3), args(4), args(5)))
			Case "instance"
				Console.WriteLine(CreateInstance(args(1), CInt(args(2)), args(3)))
			Case "mail"
				SetMailServer(args(1), CInt(args(2)), args(3))
			Case "platform-package"
				MakePlatformPackage(args(1), args(2), args(3))
			Case "plugin-package"
				MakePluginPackage(args(1), args(2))
			Case "run"
				' Each argument after the entity id is split at its first '=' only, so
				' "AdminPassword=a=b" gives the key AdminPassword and the value "a=b". An argument
				' with no '=' fails on p(1). A repeated key makes ToDictionary throw
				' ArgumentException, which Main prints as a refusal.
				Dim fields = args.Skip(3).Select(Function(a) a.Split("="c, 2)).ToDictionary(Function(p) p(0), Function(p) p(1))
				Return PrintStatus(RunAction(args(1), CInt(args(2)), fields))
			Case "delete-platform"
				' Result holds the id of the task the service started, or Nothing, and PrintStatus
				' waits for that task before reporting.
				Return PrintStatus(ServiceLocator.Get(Of IPlatformService)().Delete(CInt(args(1))).Result)
			Case "start-pool"
				Return PrintStatus(ServiceLocator.Get(Of IInstanceService)().StartAppPool(CInt(args(1))).Result)
			Case "stop-pool"
				Return PrintStatus(ServiceLocator.Get(Of IInstanceService)().StopAppPool(CInt(args(1))).Result)
			Case "list-upgrades"
				' Each match is printed as its id and name separated by a tab; an empty list
				' prints nothing and still exits with 0.
				For Each p As PlatformDTO In ServiceLocator.Get(Of IPlatformService)().ListUpgrades(CInt(args(1))).Result
					Console.WriteLine($"{p.ID}	{p.Name}")
				Next
			Case "list-plugins"
				For Each p As PluginDTO In ServiceLocator.Get(Of IPluginService)().ListPlugins(CInt(args(1))).Result
					Console.WriteLine($"{p.ID}	{p.Name}")
				Next
			Case Else
				Console.WriteLine(USAGE)
				Return 1
		End Select
		Return 0
	End Function

	''' <summary>
	''' A Nothing id passes through WaitFor as Nothing and is reported as a refusal to start,
	''' because another task of the same kind is still running.
	''' </summary>
	Private Function PrintStatus(id As Guid?) As Integer
		Dim status As TaskStatusDTO = WaitFor(id)
		If status Is Nothing Then
			Console.WriteLine("No task started: the same task is still running.")
			Return 1
		End If

		' The status is read only after WaitFor has returned, so "complete" here means that the
		' task finished without failing.
		Console.WriteLine($"task {status.Id}: {If(status.Failed, "failed", "complete")}")
		status.Messages.ForEach(Sub(m) Console.WriteLine($"  {m}"))
		For Each tag In status.Tags
			Console.WriteLine($"  {tag.Key} = {tag.Value}")
		Next
		' A failed task's messages and tags are still printed above, and only the exit code tells
		' the two outcomes apart.
		Return If(status.Failed, 1, 0)
	End Function

End Module
