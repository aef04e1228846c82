' Upgrades an installed instance to another platform in a background task. The queued steps stop
' the pool, back up and upgrade the database, move the site folder aside, unpack the new platform
' and plugins, reapply configuration and licensing, restart the pool, and record the new platform.
' The backup and upgrade steps add to Operations as they complete. If the task fails after
' StopAppPool, Run(state) calls RollbackUpgrade, which reads Operations so it restores only what
' was changed. InitInstance loads SourcePlatform, which InitPlatform and both license overrides
' compare against, so InitInstance must run first.
Imports System.IO
Imports System.IO.Compression
Imports Jade.Data
Imports Jade.Data.Entities
Imports Jade.Logging
Imports ProspectDirector.Core.Extensions

Namespace Services.Instances
    Friend NotInheritable Class UpgradeTask
        Inherits InstanceTask

        ''' <summary>
        ''' Records the backup and upgrade steps that have been reached. RestoreDatabase and
        ''' RestoreAppFolder consult it during rollback.
        ''' </summary>
        Private ReadOnly Operations As New HashSet(Of Operation)

        Private ReadOnly InstanceID As Integer
        Private ReadOnly PlatformID As Integer
        Private SourcePlatform As Platform

        Protected Overrides ReadOnly Property SyncTaskID As String
            Get
                ' Appends the instance ID to the base key, so a base key K with instance 7 gives
                ' "K/7" and upgrades of different instances get different keys.
                Return String.Format("{0}/{1}", MyBase.SyncTaskID, InstanceID)
            End Get
        End Property

        Private Sub New(instanceID As Integer, platformID As Integer)
            Me.InstanceID = instanceID
            Me.PlatformID = platformID
        End Sub

        Friend Shared Function Run(instanceID As Integer, platformID As Integer) As Guid?
            Dim task = New UpgradeTask(instanceID, platformID)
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
                Me.Failed = True
            Catch ex As Exception
                Me.Failed = True
                Log.Error("Task failed!", ex)
            End Try

            ' Runs after the session and transaction are disposed, for both failure kinds, once the
            ' pool was stopped, as the steps before that leave nothing to undo. Exceptions raised
            ' during rollback are not caught here.
            If Me.Failed AndAlso PoolStopped Then
                RollbackUpgrade()
            End If
        End Sub

        Private Sub Run()
            AddAction(AddressOf InitInstance)
            AddAction(AddressOf InitPlatform)
            AddAction(AddressOf InitSettings)
            ' StopAppPool sets PoolStopped, so a failure in this step or any later one triggers
            ' RollbackUpgrade in Run(state).
            AddAction(AddressOf StopAppPool)
            AddAction(AddressOf BackupDatabase)
            AddAction(AddressOf UpgradeDatabase)
            AddAction(AddressOf BackupAppFolder)
            AddAction(AddressOf ExtractAppFiles)
            AddAction(AddressOf InstallPlugins)
            AddAction(AddressOf ConfigureLocalAuth)
            AddAction(AddressOf AddPlatformLicense)
            AddAction(AddressOf SetLicenseKey)
            AddAction(AddressOf SetConnectionString)
            AddAction(AddressOf StartAppPool)
            AddAction(AddressOf UpdateInstance)

            ExecuteActions()
        End Sub

        Private Sub RollbackUpgrade()
            ' If only UpdateInstance failed, the pool is already running again, so it is stopped
            ' before anything is restored.
            StopAppPool()
            ' Each restore checks Operations itself, so both are called without conditions here.
            RestoreDatabase()
            RestoreAppFolder()
            StartAppPool()
        End Sub

        Private Sub InitInstance()
            LoadInstance(InstanceID)

            If Not InstanceData.Installed Then
                Fail("Instance not installed.")
            End If

            If String.IsNullOrWhiteSpace(InstanceData.ID) Then
                Fail("Instance ID not assigned.")
            End If

            Log.InfoFormat("Instance ID = {0}", InstanceData.ID)

            ' This check comes before PlatformID.Value is read below.
            If Not InstanceData.PlatformID.HasValue Then
                Fail("Instance platform not assigned.")
            End If

            ' load instance platform info
            SourcePlatform = Platform.Load(InstanceData.PlatformID.Value)

            If SourcePlatform Is Nothing Then
                Fail("Instance platform data not found.")
            End If

            If Not SourcePlatform.Upgradeable Then
                Fail("Instance platform is not upgradeable.")
            End If
        End Sub

        Private Sub UpdateInstance()
            ' This is the target PlatformID field, replacing the instance's previous platform.
            InstanceData.PlatformID = PlatformID
            InstanceData.PlatformVersion = PlatformData.Version

            SaveInstance(InstanceID)
        End Sub

        ''' <summary>
        ''' Overloads with no parameters lets this be queued as an action. It calls the base version
        ''' with the target PlatformID.
        ''' </summary>
        Private Overloads Sub InitPlatform()
            ' load target platform info
            InitPlatform(PlatformID)

            ' is the target version an upgrade from instance version?
            Dim currentVersion As New Version(SourcePlatform.Version)
            Dim oldestVersion As New Version(PlatformData.MinUpgradeVersion)

            If currentVersion < oldestVersion Then
                Fail("Upgrade to target platform not supported.")
            End If

            ' extract target platform files
            ExtractPlatformFiles()
        End Sub

        Private Sub InstallPlugins()
            If InstanceData.Plugins Is Nothing OrElse InstanceData.Plugins.Count = 0 Then
                Exit Sub
            End If

            LogInfo("Installing plugins ...")

            ' ToList takes a copy, so removing a type from InstanceData.Plugins inside the loop
            ' does not break the enumeration.
            For Each type In InstanceData.Plugins.ToList()
                ' PlatformData holds the target platform, so each plugin is matched to the new
                ' version.
                Dim pluginID = FindPlugin(PlatformData, type)

                If pluginID IsNot Nothing Then
                    ' we have (or need to find) a suitable plugin version for the (target) instance platform version.
                    ' note: the plugin version will be older than the instance platform version (since the installed
                    '       instances will have been updated to the latest plugin versions for their current version).
                    LoadPlugin(pluginID.Value)
                    ' LoadPlugin replaces the current plugin on each pass, so this call extracts
                    ' the plugin just found.
                    ExtractPluginFiles()
                Else
                    ' no suitable plugin found in repository for the given platform version
                    InstanceData.Plugins.Remove(type)

                    Dim pluginType = SelectionListItem.Load(type)
                    LogWarn("Unable to find a suitable '{0}' plugin.", pluginType.Label)
                End If
            Next
        End Sub

        Private Sub BackupDatabase()
            LogInfo("Creating database backup ...")
            Database.Backup(InstanceData.ID, Me.Settings)
            ' The flag is recorded only after the backup returns, so a restore never runs without
            ' a backup.
            Operations.Add(Operation.BackupDatabase)
        End Sub

        Private Sub UpgradeDatabase()
            LogInfo("Upgrading database ...")
            ' The marker is set before the upgrade, so a failure part way through still restores
            ' the database. A failure earlier than this leaves the database untouched and skips
            ' the restore.
            Operations.Add(Operation.UpgradeDatabaseStarted)
            PDDBX.Upgrade(InstanceData.ID, PlatformPath)
            Operations.Add(Operation.UpgradeDatabase)
        End Sub

        Private Sub RestoreDatabase()
            ' only restore the database in case of an error after the upgrade has started
            If Operations.Contains(Operation.BackupDatabase) AndAlso Operations.Contains(Operation.UpgradeDatabaseStarted) Then
                LogInfo("Restoring database backup ...")
                Database.Restore(InstanceData.ID, Me.Settings)
            End If
        End Sub

        Private Sub BackupAppFolder()
            LogInfo("Backing up application folder ...")

            Dim appPath As String = Path.Combine(Settings.WebSitePath, InstanceData.ID)

            ' Moving the folder leaves the site path empty for ExtractAppFiles. MoveFolder
            ' replaces any older .bak folder.
            MoveFolder(appPath, appPath + ".bak")
            Operations.Add(Operation.BackupAppFolder)
        End Sub

        Private Sub RestoreAppFolder()
            ' Without a recorded backup, the current folder is left as it is.
            If Operations.Contains(Operation.BackupAppFolder) Then
                Dim appPath As String = Path.Combine(Settings.WebSitePath, InstanceData.ID)

                LogInfo("Restoring application folder ...")
                ' MoveFolder deletes the partly rebuilt site folder before moving the backup back
                ' into place.
                MoveFolder(appPath + ".bak", appPath)
            End If
        End Sub

        ''' <summary>
        ''' Replaces dstPath with srcPath by deleting dstPath if present and then moving srcPath
        ''' there. Failures are rethrown as a plain Exception, so Run(state) logs them.
        ''' </summary>
        Private Sub MoveFolder(srcPath As String, dstPath As String)
            Try
                If Directory.Exists(dstPath) Then
                    Directory.Delete(dstPath, True)
                End If
            Catch ex As Exception
                Throw New Exception("Failed to delete folder.", ex)
            End Try

            Try
                Directory.Move(srcPath, dstPath)
            Catch ex As Exception
                Throw New Exception("Failed to move folder.", ex)
            End Try
        End Sub

        Protected Overrides Sub AddPlatformLicense()
            Dim version As New Version(SourcePlatform.Version)

            If version < LICENSE_MIN_VER Then
                MyBase.AddPlatformLicense()
            End If
        End Sub

        Protected Overrides Sub SetLicenseKey()
            Dim version As New Version(SourcePlatform.Version)

            If version < LICENSE_KEY_MIN_VER Then
                MyBase.SetLicenseKey()
            End If
        End Sub

        Private Enum Operation
            BackupAppFolder
            BackupDatabase
            UpgradeDatabase
            UpgradeDatabaseStarted
        End Enum

    End Class

End Namespace
