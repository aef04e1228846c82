#Region " Imports "

Imports Jade.Data
Imports Jade.Server.Services
Imports Jade.Services
Imports Dalrenor.Services.Plugins
Imports NHibernate.Transform
Imports ProspectDirector.Core

#End Region

Namespace Services.Plugins

    ''' <summary>
    ''' Mirrors PlatformService's shape but keeps its own copies of the helpers, which serve
    ''' ListPlugins only.
    ''' </summary>
    Friend NotInheritable Class PluginService
        Inherits ServiceHost(Of IPluginService, PluginService)
        Implements IPluginService

        ''' <summary>
        ''' Upload a new plugin.
        ''' </summary>
        ''' <param name="req"></param>
        ''' <returns></returns>
        <ServiceOperation()>
        Friend Function Upload(req As UploadRequest) As ServiceResponse(Of Guid?) Implements IPluginService.Upload
            ' Whitespace-only values fail as well; req itself must be non-Nothing since only its
            ' fields are checked.
            If String.IsNullOrWhiteSpace(req.FileName) Then Throw New ServiceException(ErrorCodes.InvalidRequest, "File name is required.")
            If String.IsNullOrWhiteSpace(req.FilePath) Then Throw New ServiceException(ErrorCodes.InvalidRequest, "File path is required.")
            Return New ServiceResponse(Of Guid?)(UploadTask.Run(req))
        End Function

        ''' <summary>
        ''' Delete an uploaded plugin.
        ''' </summary>
        ''' <param name="pluginID"></param>
        ''' <returns></returns>
        <ServiceOperation()>
        Friend Function Delete(pluginID As Integer) As ServiceResponse(Of Guid?) Implements IPluginService.Delete
            ' The ID is passed straight to DeleteTask.Run without checks; its result is wrapped
            ' unchanged.
            Return New ServiceResponse(Of Guid?)(DeleteTask.Run(pluginID))
        End Function

        ''' <summary>
        ''' List plugins available to the given instance platform.
        ''' </summary>
        ''' <param name="instanceID"></param>
        ''' <returns></returns>
        <ServiceOperation()>
        Friend Function ListPlugins(instanceID As Integer) As ServiceResponse(Of PluginCollection) Implements IPluginService.ListPlugins
            DalrenorServer.GetPlugin(True)
            ' Both helpers rely on the open session, through entity loads and CurrentSession, so
            ' they must be called inside these Using blocks.
            Using session As New CoreSession
                Using trans As New CoreTransaction
                    ' A failing GetVersion check throws before the plugin query runs.
                    Dim col As PluginCollection = FindPlugins(GetVersion(instanceID))
                    Return New ServiceResponse(Of PluginCollection)(col)
                End Using
            End Using
        End Function

        ''' <summary>
        ''' Lists plugins whose platform range includes the version, both bounds inclusive. Example:
        ''' for "2.1", a plugin with MinPlatformVersion "2.0" and MaxPlatformVersion "2.1" is
        ''' listed; one with max "2.0" is not.
        ''' </summary>
        Private Shared Function FindPlugins(version As String) As PluginCollection
            ' Results group by plugin type label, newest version first within each; the type join
            ' is outer and unfiltered, so plugins whose type has no list item stay in, with a Null
            ' label that SQL Server sorts first.
            Dim sql As String = <![CDATA[
SELECT e.[EntityID], e.[Name]
FROM [dbo].[Entity] AS e
INNER JOIN [dbo].[Entity_Type] AS et ON et.[EntityTypeID] = e.[EntityTypeID]
LEFT JOIN [ext].[Plugin] AS p ON p.[EntityID] = e.[EntityID]
LEFT JOIN [dbo].[Selection_List_Item] AS item ON item.[ListItemID] = p.[PluginType]
WHERE et.[CustomID] = 'plugin'
AND p.[Exists] = 1
AND p.[MinPlatformVersion] <= :version
AND p.[MaxPlatformVersion] >= :version
ORDER BY item.[Label], p.[Version] DESC
]]>.Value.Trim()
            Dim query = CurrentSession.CreateSQLQuery(sql, False)
            ' One binding fills both :version placeholders.
            query.SetString("version", version)
            Dim col As New PluginCollection
            ' Only EntityID and Name are copied into each DTO.
            For Each row In query.List(Of Object())
                Dim p As New PluginDTO
                p.ID = CInt(row(0))
                p.Name = CStr(row(1))
                col.Add(p)
            Next
            Return col
        End Function

        ''' <summary>
        ''' Unlike the platform version lookup, this one has no upgradeable check: any installed
        ''' instance with an assigned platform yields its PlatformVersion.
        ''' </summary>
        Private Shared Function GetVersion(instanceID As Integer) As String
            If EntityBase.Load(instanceID) Is Nothing Then _
                Throw New ServiceException(ErrorCodes.EntityNotFound, "Instance entity not found.")
            Dim inst As Instance = Instance.Load(instanceID)
            If inst Is Nothing Then _
                Throw New ServiceException(ErrorCodes.EntityNotFound, "Instance data not found.")
            If Not inst.Installed Then _
                Throw New ServiceException(ErrorCodes.InstanceNotInstalled, "Instance not installed.")
            If Not inst.PlatformID.HasValue Then _
                Throw New ServiceException(ErrorCodes.PlatformNotAssigned, "Platform not assigned.")
            Return inst.PlatformVersion
        End Function

    End Class

End Namespace
