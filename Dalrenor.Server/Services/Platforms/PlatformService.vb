Imports Jade.Data
Imports Jade.Server.Services
Imports Jade.Services
Imports Dalrenor.Services.Platforms
Imports NHibernate.Transform
Imports ProspectDirector.Core

Namespace Services.Platforms

    ''' <summary>
    ''' Each ServiceOperation implements its IPlatformService member; the Shared helpers below serve
    ''' ListUpgrades only.
    ''' </summary>
    Friend NotInheritable Class PlatformService
        Inherits ServiceHost(Of IPlatformService, PlatformService)
        Implements IPlatformService

        ''' <summary>
        ''' Upload a new platform.
        ''' </summary>
        ''' <param name="req"></param>
        ''' <returns></returns>
        <ServiceOperation()>
        Friend Function Upload(req As UploadRequest) As ServiceResponse(Of Guid?) Implements IPlatformService.Upload
            ' Nothing, empty and whitespace-only names all fail here; req itself is assumed
            ' non-Nothing, as only its fields are read.
            If String.IsNullOrWhiteSpace(req.FileName) Then Throw New ServiceException(ErrorCodes.InvalidRequest, "File name is required.")
            If String.IsNullOrWhiteSpace(req.FilePath) Then Throw New ServiceException(ErrorCodes.InvalidRequest, "File path is required.")
            ' UploadTask.Run sees only requests passing both checks; its result is returned
            ' unchanged.
            Return New ServiceResponse(Of Guid?)(UploadTask.Run(req))
        End Function

        ''' <summary>
        ''' Delete an uploaded platform.
        ''' </summary>
        ''' <param name="platformID"></param>
        ''' <returns></returns>
        <ServiceOperation()>
        Friend Function Delete(platformID As Integer) As ServiceResponse(Of Guid?) Implements IPlatformService.Delete
            Return New ServiceResponse(Of Guid?)(DeleteTask.Run(platformID))
        End Function

        ''' <summary>
        ''' List platforms supporting upgrade for the given instance version.
        ''' </summary>
        ''' <param name="instanceID"></param>
        ''' <returns></returns>
        <ServiceOperation()>
        Friend Function ListUpgrades(instanceID As Integer) As ServiceResponse(Of PlatformCollection) Implements IPlatformService.ListUpgrades
            DalrenorServer.GetPlugin(True)
            ' GetVersion loads entities and FindUpgrades queries CurrentSession, so both must run
            ' inside this session and transaction; returning here disposes both.
            Using session As New CoreSession
                Using trans As New CoreTransaction
                    ' GetVersion runs first, so its ServiceExceptions stop the call before any
                    ' query.
                    Dim col As PlatformCollection = FindUpgrades(GetVersion(instanceID))
                    Return New ServiceResponse(Of PlatformCollection)(col)
                End Using
            End Using
        End Function

        ''' <summary>
        ''' Lists installable platforms newest first. Example: for version "2.1", a platform at
        ''' "3.0" with MinUpgradeVersion "2.0" is listed; one at "2.1", or one requiring "2.5", is
        ''' not.
        ''' </summary>
        Private Shared Function FindUpgrades(version As String) As PlatformCollection
            ' Trim strips the CDATA's outer line breaks; the conditions on p drop entities without
            ' a Platform row.
            Dim sql As String = <![CDATA[
SELECT e.[EntityID], e.[Name], p.[Changes]
FROM [dbo].[Entity] AS e
INNER JOIN [dbo].[Entity_Type] AS et ON et.[EntityTypeID] = e.[EntityTypeID]
LEFT JOIN [ext].[Platform] AS p ON p.[EntityID] = e.[EntityID]
WHERE et.[CustomID] = 'platform'
AND p.[Exists] = 1
AND p.[Installable] = 1
AND p.[Version] > :version
AND p.[MinUpgradeVersion] <= :version
ORDER BY p.[Version] DESC;
]]>.Value.Trim()
            Dim query = CurrentSession.CreateSQLQuery(sql, False)
            ' This one binding fills both :version placeholders.
            query.SetString("version", version)
            Dim col As New PlatformCollection
            ' Only EntityID and Name are mapped; a Null Name becomes Nothing.
            For Each row In query.List(Of Object())
                Dim p As New PlatformDTO
                p.ID = CInt(row(0))
                p.Name = CStr(row(1))
                col.Add(p)
            Next
            Return col
        End Function

        ''' <summary>
        ''' Checks run in order and the first failing one picks the error code the caller receives.
        ''' </summary>
        Private Shared Function GetVersion(instanceID As Integer) As String
            ' Loading the bare entity first tells an unknown ID apart from missing instance data.
            If EntityBase.Load(instanceID) Is Nothing Then _
                Throw New ServiceException(ErrorCodes.EntityNotFound, "Instance entity not found.")
            Dim inst As Instance = Instance.Load(instanceID)
            If inst Is Nothing Then _
                Throw New ServiceException(ErrorCodes.EntityNotFound, "Instance data not found.")
            If Not inst.Installed Then _
                Throw New ServiceException(ErrorCodes.InstanceNotInstalled, "Instance not installed.")
            If Not inst.PlatformID.HasValue Then _
                Throw New ServiceException(ErrorCodes.PlatformNotAssigned, "Platform not assigned.")
            Dim pv As Platform = Platform.Load(inst.PlatformID.Value)
            If Not pv.Upgradeable Then _
                Throw New ServiceException(ErrorCodes.PlatformNotUpgradable, "Platform not upgradeable.")
            ' The instance's own PlatformVersion is returned; the loaded platform is used only for
            ' the upgradeable check.
            Return inst.PlatformVersion
        End Function

    End Class

End Namespace
