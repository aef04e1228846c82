' Installs the platform onto an existing instance as a background task: Run starts StartInstall
' and returns the task Id. StartInstall runs InitInstance and then Install, each in its own
' CoreTransaction inside one CoreSession. Install registers the install steps in order before
' calling ExecuteActions. On failure, a DeleteTask is started for the instance to clean up.
Imports Microsoft.Web.Administration
Imports Jade.Data
Imports Jade.Server.Services
Imports Dalrenor.Services.Instances

Namespace Services.Instances
Friend NotInheritable Class InstallTask : Inherits InstanceTask

    Private Sub New(req As InstallRequest)
        Request = req
    End Sub

    Friend Shared Function Run(req As InstallRequest) As Guid?
        With New InstallTask(req)
            .RunTask(AddressOf .StartInstall, Nothing)
            Return .Id
        End With
    End Function

    Private ReadOnly Request As InstallRequest

    Private Sub StartInstall(state As Object)
        Try
            Using New CoreSession
                Using New CoreTransaction
                    ' InitInstance may generate and save a new ID before the install steps run in
                    ' the second transaction.
                    InitInstance()     ' initialize the instance
                End Using
                Using New CoreTransaction
                    Install()           ' install the platform
                End Using
            End Using
        Catch ex As TaskException
            Failed = True
        Catch ex As Exception
            Failed = True
            Log.Error("Task failed!", ex)
        End Try

        ' An instance that is already installed, or was not found, is left as it is.
        If Failed AndAlso InstanceData IsNot Nothing AndAlso Not InstanceData.Installed Then
            LogWarn("Cleaning up failed install ...")
            DeleteTask.Run(Request.InstanceID)
        End If
    End Sub

    ''' <summary>
    ''' ConfigureAdministrator uses the request's admin fields, which InstanceService.Install checks
    ''' are not blank; UpdateInstance comes last, so Installed is set only after every other step.
    ''' </summary>
    Private Sub Install()
        AddAction(AddressOf InitPlatform)
        AddAction(AddressOf InitSettings)
        AddAction(AddressOf InstallDatabase)
        AddAction(AddressOf ExtractAppFiles)
        AddAction(AddressOf CreateAppPool)
        AddAction(AddressOf CreateApplication)
        AddAction(AddressOf ConfigureLocalAuth)
        AddAction(AddressOf ConfigureAdministrator)
        AddAction(AddressOf ConfigureApplication)
        AddAction(AddressOf ConfigureMailSettings)
        AddAction(AddressOf ConfigureWorkDirectory)
        AddAction(AddressOf ConfigureRepository)
        AddAction(AddressOf AddPlatformLicense)
        AddAction(AddressOf SetLicenseKey)
        AddAction(AddressOf SetConnectionString)
        AddAction(AddressOf UpdateInstance)
        ExecuteActions()
    End Sub

    ''' <summary>
    ''' An instance that already has an ID keeps it; a blank one gets a generated ID that is saved
    ''' at once, and the later steps use it.
    ''' </summary>
    Private Sub InitInstance()
        LoadInstance(Request.InstanceID)
        If InstanceData.Installed Then Fail("Platform already installed.")
        If Not InstanceData.PlatformID.HasValue Then Fail("Instance platform not assigned.")
        If String.IsNullOrWhiteSpace(InstanceData.ID) Then
            InstanceData.ID = Instance.GenerateID
            SaveInstance(Request.InstanceID)
        End If
        Log.InfoFormat("Instance ID = {0}", InstanceData.ID)
    End Sub

    ''' <summary>
    ''' Once Installed is set, the failure cleanup in StartInstall no longer deletes the instance,
    ''' even if the save that follows fails.
    ''' </summary>
    Private Sub UpdateInstance()
        InstanceData.Installed = True
        SaveInstance(Request.InstanceID)
    End Sub

    Private Overloads Sub InitPlatform()
        InitPlatform(InstanceData.PlatformID.Value)
        ExtractPlatformFiles()
    End Sub

    Private Sub InstallDatabase()
        LogInfo("Installing database ...")
        PDDBX.Install(InstanceData.ID, PlatformPath)
        Database.AddOwner(InstanceData.ID, Settings)
    End Sub

    Private Sub ConfigureAdministrator()
        LogInfo("Creating administrative account ...")
        PDSEC.AddLocalUser(InstanceData.ID, PlatformPath,
                           Request.AdminEmail,
                           Request.AdminUsername,
                           Request.AdminPassword)
    End Sub

    ''' <summary>
    ''' Unlike a copy, a fresh install also sets the domain whitelist.
    ''' </summary>
    Private Sub ConfigureApplication()
        LogInfo("Configuring application ...")
        Database.SetApplicationName(InstanceData.ID, InstanceEntity.Name)
        Database.SetApplicationURL(InstanceData.ID, Settings)
        Database.SetDomainWhitelist(InstanceData.ID)
    End Sub

    Private Sub ConfigureMailSettings()
        LogInfo("Configuring mail settings ...")
        PDSEC.SetMailSettings(InstanceData.ID, PlatformPath)
    End Sub

End Class
End Namespace
