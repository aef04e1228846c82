' Exposes the instance operations as a service. Each operation starts a background task and
' returns its Guid? id wrapped in a ServiceResponse, so callers follow progress by task id instead
' of waiting. Only Install checks its request before starting a task.
Imports Jade.Data
Imports Jade.Server.Services
Imports Jade.Services
Imports Jade.Services.Tasks
Imports Dalrenor.Server.Services.Instances
Imports Dalrenor.Services.Instances

Namespace Services.Instances
Friend NotInheritable Class InstanceService
    Inherits ServiceHost(Of IInstanceService, InstanceService)
    Implements IInstanceService

    <ServiceOperation>
    Friend Function Install(req As InstallRequest) As ServiceResponse(Of Guid?) Implements IInstanceService.Install
        ' Each blank admin field stops the request with a BadRequest ServiceException before any
        ' task is started.
        If String.IsNullOrWhiteSpace(req.AdminEmail) Then _
            Throw New ServiceException(ServiceError.BadRequest, "Admin Email is required.")
        If String.IsNullOrWhiteSpace(req.AdminUsername) Then _
            Throw New ServiceException(ServiceError.BadRequest, "Admin Username is required.")
        If String.IsNullOrWhiteSpace(req.AdminPassword) Then _
            Throw New ServiceException(ServiceError.BadRequest, "Admin Password is required.")
        Return New ServiceResponse(Of Guid?)(InstallTask.Run(req))
    End Function

    <ServiceOperation>
    Friend Function InstallPlugin(instanceID As Integer, pluginID As Integer) As ServiceResponse(Of Guid?) Implements IInstanceService.InstallPlugin
        Return New ServiceResponse(Of Guid?)(InstallPluginTask.Run(instanceID, pluginID))
    End Function

    <ServiceOperation>
    Friend Function Copy(instanceID As Integer) As ServiceResponse(Of Guid?) Implements IInstanceService.Copy
        Return New ServiceResponse(Of Guid?)(CopyTask.Run(instanceID))
    End Function

    <ServiceOperation>
    Friend Function Delete(instanceID As Integer) As ServiceResponse(Of Guid?) Implements IInstanceService.Delete
        Return New ServiceResponse(Of Guid?)(DeleteTask.Run(instanceID))
    End Function

    <ServiceOperation>
    Friend Function Upgrade(instanceID As Integer, platformID As Integer) As ServiceResponse(Of Guid?) Implements IInstanceService.Upgrade
        Return New ServiceResponse(Of Guid?)(UpgradeTask.Run(instanceID, platformID))
    End Function

    <ServiceOperation>
    Friend Function StartAppPool(instanceID As Integer) As ServiceResponse(Of Guid?) Implements IInstanceService.StartAppPool
        Return New ServiceResponse(Of Guid?)(AppPoolTask.Run(instanceID, True))
    End Function

    <ServiceOperation>
    Friend Function StopAppPool(instanceID As Integer) As ServiceResponse(Of Guid?) Implements IInstanceService.StopAppPool
        Return New ServiceResponse(Of Guid?)(AppPoolTask.Run(instanceID, False))
    End Function
End Class
End Namespace
