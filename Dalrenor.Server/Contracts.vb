Namespace Global.Dalrenor.Services.Instances

    ''' <summary>
    ''' Each operation's Guid? result is what the web actions return from Execute as the response's
    ''' Result.
    ''' </summary>
    Public Interface IInstanceService
        Function Install(req As InstallRequest) As Jade.Services.ServiceResponse(Of Guid?)
        Function InstallPlugin(instanceID As Integer, pluginID As Integer) As Jade.Services.ServiceResponse(Of Guid?)
        Function Copy(instanceID As Integer) As Jade.Services.ServiceResponse(Of Guid?)
        Function Delete(instanceID As Integer) As Jade.Services.ServiceResponse(Of Guid?)
        Function Upgrade(instanceID As Integer, platformID As Integer) As Jade.Services.ServiceResponse(Of Guid?)
        Function StartAppPool(instanceID As Integer) As Jade.Services.ServiceResponse(Of Guid?)
        Function StopAppPool(instanceID As Integer) As Jade.Services.ServiceResponse(Of Guid?)
    End Interface

    ''' <summary>
    ''' InstallInstanceAction fills this request. InstanceID comes from the selected entity, and the
    ''' three admin fields come from the values named by InstallInstanceFeature.
    ''' </summary>
    Public Class InstallRequest
        Public Property InstanceID As Integer
        Public Property AdminEmail As String
        Public Property AdminUsername As String
        Public Property AdminPassword As String
    End Class

End Namespace

Namespace Global.Dalrenor.Services.Platforms

    Public Interface IPlatformService
        Function Upload(req As UploadRequest) As Jade.Services.ServiceResponse(Of Guid?)
        Function Delete(platformID As Integer) As Jade.Services.ServiceResponse(Of Guid?)
        Function ListUpgrades(instanceID As Integer) As Jade.Services.ServiceResponse(Of PlatformCollection)
    End Interface

    ''' <summary>
    ''' The upload task loads the platform entity given by PlatformID and stores the package against
    ''' it. FilePath must point to a readable zip, and FileName is the name the stored file gets.
    ''' </summary>
    Public Class UploadRequest
        Public Property PlatformID As Integer
        Public Property FileName As String
        Public Property FilePath As String
    End Class

    Public Class PlatformDTO
        Public Property ID As Integer
        Public Property Name As String
    End Class

    ''' <summary>
    ''' UpgradeInstanceFeature turns this list into options keyed by CStr(ID) with Name as the text,
    ''' so two entries with the same ID would make ToDictionary throw.
    ''' </summary>
    Public Class PlatformCollection
        Inherits List(Of PlatformDTO)
    End Class

End Namespace

Namespace Global.Dalrenor.Services.Plugins

    Public Interface IPluginService
        Function Upload(req As UploadRequest) As Jade.Services.ServiceResponse(Of Guid?)
        Function Delete(pluginID As Integer) As Jade.Services.ServiceResponse(Of Guid?)
        Function ListPlugins(instanceID As Integer) As Jade.Services.ServiceResponse(Of PluginCollection)
    End Interface

    ''' <summary>
    ''' This has the same shape as the platform request but is a separate type, and the plugin
    ''' upload task names it in full.
    ''' </summary>
    Public Class UploadRequest
        Public Property PluginID As Integer
        Public Property FileName As String
        Public Property FilePath As String
    End Class

    Public Class PluginDTO
        Public Property ID As Integer
        Public Property Name As String
    End Class

    Public Class PluginCollection
        Inherits List(Of PluginDTO)
    End Class

End Namespace

Namespace Global.Dalrenor.Server

    ''' <summary>
    ''' The service error codes of this plug-in, beside the host's ServiceError codes.
    ''' </summary>
    Public Enum ErrorCodes
        ''' <summary>
        ''' The codes start at 1001 and are fixed numbers, so renumbering one changes the code that
        ''' callers receive.
        ''' </summary>
        InvalidRequest = 1001
        EntityNotFound = 1002
        InstanceNotInstalled = 1003
        PlatformNotAssigned = 1004
        PlatformNotUpgradable = 1005
    End Enum

End Namespace
