' Copies an installed instance into a new one as a background task: Run hands StartCopy to RunTask
' and returns the task Id, and StartCopy wraps Copy in a CoreSession and CoreTransaction. Copy
' registers the steps in a fixed order, then calls ExecuteActions. The steps share the Source
' fields set by InitSource with the target data set by InitTarget. Operations records which
' resources were created, so RollbackCopy removes only those after a failure. OnTaskStatus reports
' the new entity id once the copy succeeds.
Imports Microsoft.Web.Administration
Imports Jade.Data
Imports Jade.Data.Entities
Imports Jade.Server.Services
Imports Jade.Services.Tasks
Imports ProspectDirector.Core
Imports ProspectDirector.Core.Extensions

Namespace Services.Instances
Friend NotInheritable Class CopyTask : Inherits InstanceTask

    Private Sub New(instanceID As Integer)
        SourceID = instanceID
    End Sub

    ''' <summary>
    ''' TargetID is assigned only by UpdateInstance, the last registered step, so the 'id' tag is
    ''' added only when that step ran and Failed was never set.
    ''' </summary>
    Protected Overrides Sub OnTaskStatus(status As TaskStatusDTO)
        If status.Complete AndAlso Not Failed AndAlso TargetID.HasValue Then
            DirectCast(status.Tags, Dictionary(Of String, Object))("id") = TargetID.Value
        End If
    End Sub

    Friend Shared Function Run(instanceID As Integer) As Guid?
        With New CopyTask(instanceID)
            .RunTask(AddressOf .StartCopy, Nothing)
            Return .Id
        End With
    End Function

    ''' <summary>
    ''' SourceID is fixed at construction, TargetID stays empty until UpdateInstance, and the three
    ''' Source fields are filled by InitSource for later steps.
    ''' </summary>
    Private ReadOnly SourceID As Integer
    Private TargetID As Integer?
    Private SourceInstanceData As Instance
    Private SourceInstanceEntity As EntityBase
    Private SourcePlatformData As Platform

    ''' <summary>
    ''' Holds one flag per resource that a step finished creating; RollbackCopy reads it to decide
    ''' what to undo.
    ''' </summary>
    Private ReadOnly Operations As New HashSet(Of Operation)

    Private Enum Operation
        CopyDatabase
        CreateAppPool
        CreateApplication
    End Enum

    ''' <summary>
    ''' RollbackCopy runs after the session and transaction have been left. A TaskException only
    ''' marks the task failed, while any other exception is also logged.
    ''' </summary>
    Private Sub StartCopy(state As Object)
        Try
            Using New CoreSession
                Using New CoreTransaction
                    Copy()
                End Using
            End Using
        Catch ex As TaskException
            Failed = True
        Catch ex As Exception
            Failed = True
            Log.Error("Task failed!", ex)
        End Try

        If Failed Then RollbackCopy()
    End Sub

    ''' <summary>
    ''' InitTarget reads the Source fields and InstallPlugins reads PlatformData, so the Init steps
    ''' must stay ahead of the steps that use them; UpdateInstance stays last.
    ''' </summary>
    Private Sub Copy()
        AddAction(AddressOf InitSource)
        AddAction(AddressOf InitTarget)
        AddAction(AddressOf InitPlatform)
        AddAction(AddressOf InitSettings)
        AddAction(AddressOf CopyDatabase)
        AddAction(AddressOf ExtractAppFiles)
        AddAction(AddressOf InstallPlugins)
        AddAction(AddressOf CreateAppPool)
        AddAction(AddressOf CreateApplication)
        AddAction(AddressOf ConfigureLocalAuth)
        AddAction(AddressOf ConfigureApplication)
        AddAction(AddressOf ConfigureWorkDirectory)
        AddAction(AddressOf ConfigureRepository)
        AddAction(AddressOf CopyRepositoryFiles)
        AddAction(AddressOf SetConnectionString)
        AddAction(AddressOf UpdateInstance)
        ExecuteActions()
    End Sub

    Private Sub RollbackCopy()
        ' Each step is undone on its own flag. The app folders, named by the new instance ID, are
        ' made only after the database copy, so they go with the database.
        If Operations.Contains(Operation.CreateApplication) Then
            DeleteApplication()
        End If
        If Operations.Contains(Operation.CreateAppPool) Then
            DeleteAppPool()
        End If
        If Operations.Contains(Operation.CopyDatabase) Then
            DeleteAppFolders()
            DeleteDatabase()
        End If
    End Sub

    Private Sub InitSource()
        LogInfo("Loading source instance data ...")
        SourceInstanceEntity = EntityBase.Load(SourceID)
        If SourceInstanceEntity Is Nothing Then Fail("Source instance entity not found.")

        SourceInstanceData = Instance.Load(SourceID)
        If SourceInstanceData Is Nothing Then Fail("Source instance data not found.")
        If Not SourceInstanceData.Installed Then Fail("Source instance not installed.")
        If String.IsNullOrWhiteSpace(SourceInstanceData.ID) Then Fail("Source Instance ID not assigned.")
        Log.InfoFormat("Source Instance ID = {0}", SourceInstanceData.ID)

        If Not SourceInstanceData.PlatformID.HasValue Then Fail("Source platform not assigned.")

        SourcePlatformData = Platform.Load(SourceInstanceData.PlatformID.Value)
        If SourcePlatformData Is Nothing Then Fail("Source platform data not found.")
        If Not SourcePlatformData.Installable Then Fail("Source platform is not installable.")
    End Sub

    Private Sub InitTarget()
        Dim inv = Inventory.Load()
        If inv Is Nothing Then Fail("Inventory entity not found.")
        Log.InfoFormat("Inventory ID = {0}", inv.Id)

        Dim type = EntityType.Load("instance")
        If type Is Nothing Then Fail("Instance entity type Not found.")

        ' 'Copy of ' adds 8 characters, so a 245-character source name gives 253 characters and is
        ' cut to its first 250.
        Dim name = $"Copy of {SourceInstanceEntity.Name}"
        If name.Length > 250 Then name = name.Substring(0, 250)

        InstanceEntity = type.CreateEntity(name)
        InstanceEntity.Description = SourceInstanceEntity.Description
        inv.Components.Add(InstanceEntity)

        ' The fresh ID names the copy's database and repository folder apart from the source's;
        ' Plugins starts empty and is filled by InstallPlugins.
        InstanceData = New Instance
        InstanceData.Plugins = New List(Of Integer)
        InstanceData.ID = Instance.GenerateID
        InstanceData.Client = SourceInstanceData.Client
        InstanceData.PlatformID = SourceInstanceData.PlatformID.Value
        InstanceData.PlatformVersion = SourceInstanceData.PlatformVersion
    End Sub

    Private Sub UpdateInstance()
        ' The entity is persisted first, so SaveInstance and TargetID both use InstanceEntity.Id
        ' as it stands after Persist.
        InstanceEntity.Persist()

        InstanceData.Installed = True
        SaveInstance(InstanceEntity.Id)
        TargetID = InstanceEntity.Id
    End Sub

    Private Overloads Sub InitPlatform()
        InitPlatform(InstanceData.PlatformID.Value)
        ExtractPlatformFiles()
    End Sub

    ''' <summary>
    ''' A source plugin type with no match on PlatformData is left out of the copy with a warning,
    ''' so the copy can carry fewer plugins than its source.
    ''' </summary>
    Private Sub InstallPlugins()
        If SourceInstanceData.Plugins Is Nothing OrElse SourceInstanceData.Plugins.Count = 0 Then Exit Sub

        LogInfo("Installing plugins ...")

        For Each pluginType In SourceInstanceData.Plugins.ToList
            Dim id = FindPlugin(PlatformData, pluginType)
            If id.HasValue Then
                LoadPlugin(id.Value)
                ExtractPluginFiles()
                InstanceData.Plugins.Add(pluginType)
            Else
                InstanceData.Plugins.Remove(pluginType)
                Dim plugin = SelectionListItem.Load(pluginType)
                LogWarn("Unable to find a suitable '{0}' plugin.", plugin.Label)
            End If
        Next
    End Sub

    Private Sub CopyDatabase()
        LogInfo("Copying database ...")
        ' The flag is set right after the restore, so a failure in AddOwner or ClearApplicationID
        ' still gets the restored database deleted.
        Database.Backup(SourceInstanceData.ID, Settings)
        Database.RestoreCopy(SourceInstanceData.ID, InstanceData.ID, Settings)
        Operations.Add(Operation.CopyDatabase)
        Database.AddOwner(InstanceData.ID, Settings)
        Database.ClearApplicationID(InstanceData.ID)
    End Sub

    Protected Overrides Sub CreateAppPool()
        ' The flag is set only after the base call returns.
        MyBase.CreateAppPool()
        Operations.Add(Operation.CreateAppPool)
    End Sub

    Protected Overrides Sub CreateApplication()
        MyBase.CreateApplication()
        Operations.Add(Operation.CreateApplication)
    End Sub

    Private Sub ConfigureApplication()
        LogInfo("Configuring application ...")
        Database.SetApplicationName(InstanceData.ID, InstanceEntity.Name)
        Database.SetApplicationURL(InstanceData.ID, Settings)
    End Sub

    Private Sub CopyRepositoryFiles()
        LogInfo("Copying repository files ...")
        Dim root = Settings.RepositoriesRootPath
        CopyDirectory(IO.Path.Combine(root, SourceInstanceData.ID), IO.Path.Combine(root, InstanceData.ID))
    End Sub

    ''' <summary>
    ''' Copies the files at this level, then recurses into each subfolder. File.Copy is called
    ''' without overwrite, so a file already in the target raises an IOException.
    ''' </summary>
    Private Sub CopyDirectory(srcPath As String, dstPath As String)
        IO.Directory.CreateDirectory(dstPath)

        For Each src In IO.Directory.EnumerateFiles(srcPath)
            Dim name = IO.Path.GetFileName(src)
            SetAction("Copying {0} ...", name)
            IO.File.Copy(src, IO.Path.Combine(dstPath, name))
        Next

        For Each src In IO.Directory.EnumerateDirectories(srcPath)
            CopyDirectory(src, IO.Path.Combine(dstPath, IO.Path.GetFileName(src)))
        Next
    End Sub

End Class
End Namespace
