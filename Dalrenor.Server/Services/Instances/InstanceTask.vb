' Holds the shared steps that instance tasks queue as actions, all working on common state:
' InstanceData, PlatformData, PluginEntity, Settings, PlatformPath and PoolStopped. A platform
' package is unpacked into a work directory that is chosen by version. ExtractAppFiles then
' unpacks the web application from PlatformPath into the site folder, and ExtractPluginFiles lays
' plugin files over it. The license steps use the platform version to choose between adding a
' license file and setting a license key. Each per-instance resource (pool, application, folders,
' database) is addressed by InstanceData.ID.
Imports System.IO
Imports System.IO.Compression
Imports Jade.Data
Imports Jade.Data.Entities
Imports Jade.Logging
Imports Microsoft.Web.Administration
Imports NHibernate
Imports ProspectDirector.Core.Plugins

Namespace Services.Instances
    Friend MustInherit Class InstanceTask
        Inherits DalrenorTask

        Protected Shared ReadOnly LICENSE_MIN_VER As New Version("5.4.1.0")
        Protected Shared ReadOnly LICENSE_KEY_MIN_VER As New Version("6.2.0.60")

        ''' <summary>
        ''' Set by ExtractPlatformFiles and read by ExtractAppFiles, ConfigureLocalAuth,
        ''' ConfigureRepository and SetLicenseKey, so the extraction must run before any of them.
        ''' </summary>
        Protected PlatformPath As String

        ''' <summary>
        ''' Set by StopAppPool, so a task that fails afterwards knows the pool needs starting again.
        ''' </summary>
        Protected PoolStopped As Boolean

        ''' <summary>
        ''' Shared by every task in the process, so two tasks extracting into the same platform
        ''' folder do not write it at the same time.
        ''' </summary>
        Private Shared ReadOnly ExtractLock As New Object

        Protected Sub InitSettings()
            LoadSettings()
            WebApp.ValidateConfiguration(Settings)
        End Sub

        Protected Sub InitPlatform(platformID As Integer)
            LoadPlatform(platformID)

            ' Both checks read PlatformData, which LoadPlatform must have set.
            If Not PlatformData.Installable Then
                Fail("Platform is not installable.")
            End If

            If Not PlatformData.Exists Then
                Fail("Platform package does not exist.")
            End If
        End Sub

        Protected Sub ExtractPlatformFiles()
            Dim file = EntityFile.Load(PlatformEntity.Id, "platform", DalrenorID)

            If file Is Nothing Then
                Fail("Platform package not found.")
            End If

            ' The path is derived from the kind "platform" and the version only, with no instance
            ' value passed in.
            PlatformPath = GetWorkDirectory("platform", PlatformData.Version)

            ' Extraction runs only when the folder is absent. It goes into a temporary folder that is
            ' moved into place once complete, under a lock, so an existing folder is always whole.
            SyncLock ExtractLock
                If Not Directory.Exists(PlatformPath) Then
                    LogInfo("Extracting platform files ...")
                    Dim tempPath As String = PlatformPath & ".tmp"
                    ' A .tmp folder left by an interrupted extraction is removed first, because
                    ' ExtractToDirectory fails when a file it writes already exists.
                    If Directory.Exists(tempPath) Then Directory.Delete(tempPath, True)
                    ZipFile.ExtractToDirectory(file.RepositoryPath, tempPath)
                    Directory.Move(tempPath, PlatformPath)
                End If
            End SyncLock
        End Sub

        ''' <summary>
        ''' Returns the entity ID of the highest-version existing plugin of the given type whose
        ''' platform range covers platform.Version, or Nothing when none matches. For example, with
        ''' plugin 2.0 covering 6.0 to 6.5 and plugin 3.0 covering 6.3 to 7.0, version 6.4 gives 3.0
        ''' and version 6.1 gives 2.0.
        ''' </summary>
        Protected Function FindPlugin(platform As Platform, pluginType As Integer) As Integer?
            Dim sql As String = <![CDATA[
SELECT TOP 1 e.[EntityID]
FROM [dbo].[Entity] AS e
INNER JOIN [dbo].[Entity_Type] AS et ON et.[EntityTypeID] = e.[EntityTypeID]
INNER JOIN [ext].[Plugin] AS p ON p.[EntityID] = e.[EntityID]
WHERE et.[CustomID] = 'plugin'
AND p.[PluginType] = :type
AND p.[Exists] = 1
AND p.[MinPlatformVersion] <= :version
AND p.[MaxPlatformVersion] >= :version
ORDER BY p.[Version] DESC
]]>.Value.Trim()
            Dim query = CurrentSession.CreateSQLQuery(sql, False)
            query.SetInt32("type", pluginType)
            query.SetString("version", platform.Version)

            ' TOP 1 keeps the result to at most one row, as UniqueResult requires. When no row
            ' matches, the result is Nothing.
            Return query.UniqueResult(Of Integer?)()
        End Function

        Protected Sub ExtractPluginFiles()
            ' we have (or need to find) a suitable plugin version for the (target) instance platform version.
            ' note: the plugin version will be older than the instance platform version (since the installed 
            ' instances will have been updated to the latest plugin versions for their current version).
            LogInfo("Installing {0} ...", PluginEntity.Name)
            ' Reads PluginEntity, so LoadPlugin must have run before this step.
            Dim file = EntityFile.Load(PluginEntity.Id, "plugin", DalrenorID)

            If file Is Nothing Then
                Fail("Plugin package not found.")
            End If

            ' Creates the instance folder if it is absent. FullName gives the absolute path that
            ' each resolved entry path is compared against below.
            Dim pluginPath = Directory.CreateDirectory(Path.Combine(Settings.WebSitePath, InstanceData.ID)).FullName

            ' extract plugin files and overwrite any existing files from platform
            Using zip = ZipFile.Open(file.RepositoryPath, ZipArchiveMode.Read)
                For Each entry As ZipArchiveEntry In zip.Entries
                    Dim dst As String = Path.GetFullPath(Path.Combine(pluginPath, entry.FullName))

                    ' Entries whose resolved path does not start with the instance folder are
                    ' skipped. For example, an entry named "../web.config" resolves into the
                    ' parent folder and is not written.
                    If dst.StartsWith(pluginPath, StringComparison.OrdinalIgnoreCase) Then

                        ' An entry name ending in a slash has an empty file name and stands for a
                        ' folder.
                        If Path.GetFileName(dst).Length = 0 Then
                            Directory.CreateDirectory(dst)
                        Else
                            Directory.CreateDirectory(Path.GetDirectoryName(dst))
                            ' Passing True replaces files already placed there by the platform
                            ' package.
                            entry.ExtractToFile(dst, True)
                        End If
                    End If
                Next
            End Using
        End Sub

        Protected Sub DeleteDatabase()
            LogInfo("Deleting database ...")
            Database.Delete(InstanceData.ID)
        End Sub

        Protected Overridable Sub CreateAppPool()
            LogInfo("Creating application pool ...")
            WebApp.CreateAppPool(InstanceData.ID, Settings)
        End Sub

        Protected Sub DeleteAppPool()
            LogInfo("Deleting application pool ...")
            WebApp.DeleteAppPool(InstanceData.ID)
        End Sub

        Protected Sub StartAppPool()
            LogInfo("Starting application pool ...")
            WebApp.StartAppPool(InstanceData.ID)
        End Sub

        Protected Sub StopAppPool()
            LogInfo("Stopping application pool ...")
            ' The flag is set before the call, so a stop that throws still counts as stopped and
            ' the caller's restart or rollback runs.
            PoolStopped = True
            WebApp.StopAppPool(InstanceData.ID)
        End Sub

        Protected Overridable Sub CreateApplication()
            LogInfo("Creating application ...")
            WebApp.CreateApplication(InstanceData.ID, Settings)
        End Sub

        Protected Sub DeleteApplication()
            LogInfo("Deleting application ...")
            WebApp.DeleteApplication(InstanceData.ID, Settings)
        End Sub

        Protected Sub ExtractAppFiles()
            LogInfo("Extracting application files ...")

            ' A single package for all versions.
            Dim packagePath As String = Path.Combine(PlatformPath, "VeldemexPlatform.zip")

            ' VeldemexPlatform.zip is preferred. ProspectDirector.zip is used only when it is
            ' absent.
            If Not File.Exists(packagePath) Then
                packagePath = Path.Combine(PlatformPath, "ProspectDirector.zip")
            End If

            Dim appPath = Path.Combine(Settings.WebSitePath, InstanceData.ID)

            Directory.CreateDirectory(appPath)
            ' ExtractToDirectory throws if a file it writes already exists, so the site folder
            ' must be empty or new. The upgrade moves the folder to .bak before this step.
            ZipFile.ExtractToDirectory(packagePath, appPath)
        End Sub

        Protected Sub DeleteAppFolders()
            LogInfo("Deleting application folders ...")

            Dim appPath As String = Path.Combine(Settings.WebSitePath, InstanceData.ID)

            DeleteFolder(appPath)
            ' The .bak folder is the one left behind by the upgrade's application folder backup.
            DeleteFolder(appPath + ".bak")

            DeleteFolder(Path.Combine(Settings.RepositoriesRootPath, InstanceData.ID))
            DeleteFolder(Path.Combine(Settings.WorkDirectoriesRootPath, InstanceData.ID))
        End Sub

        Private Sub DeleteFolder(dstPath As String)
            ' A missing folder is skipped, so the step does not fail for folders that were never
            ' created.
            If Directory.Exists(dstPath) Then
                Directory.Delete(dstPath, True)
            End If
        End Sub

        Protected Sub ConfigureLocalAuth()
            LogInfo("Configuring local authentication ...")
            PDSEC.SetLocalAuth(InstanceData.ID, PlatformPath, Settings)
        End Sub

        Protected Sub ConfigureRepository()
            LogInfo("Configuring file repository ...")
            PDSEC.SetRepositoryPath(InstanceData.ID, PlatformPath, Settings)
        End Sub

        Protected Sub ConfigureWorkDirectory()
            LogInfo("Configuring work directory ...")
            Database.SetWorkDirectory(InstanceData.ID, Settings)
        End Sub

        Protected Sub SetConnectionString()
            LogInfo("Setting database connection string ...")
            WebApp.SetConnectionString(InstanceData.ID, Settings)
        End Sub

        Protected Overridable Sub AddPlatformLicense()
            Dim version As New Version(PlatformData.Version)

            If version >= LICENSE_MIN_VER AndAlso version < LICENSE_KEY_MIN_VER Then
                LogInfo("Adding platform license ...")
                AddLicense("/licenses/platform.xml")
            End If
        End Sub

        Protected Overridable Sub SetLicenseKey()
            Dim version As New Version(PlatformData.Version)

            If version >= LICENSE_KEY_MIN_VER Then
                LogInfo("Setting license key ...")
                PDSEC.SetLicenseKey(InstanceData.ID, PlatformPath, Settings)
            End If
        End Sub

    End Class

End Namespace
