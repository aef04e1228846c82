#Region " Imports "

Imports System.IO
Imports System.IO.Compression
Imports Jade.Data
Imports Jade.Data.Entities
Imports Dalrenor.Services.Platforms
Imports ProspectDirector.Core.Plugins

#End Region

Namespace Services.Platforms

    Friend NotInheritable Class UploadTask : Inherits PlatformTask

        ''' <summary>
        ''' A package passes when its entry names include every name of this set or every name of
        ''' RequiredFilesOld. Names are compared ignoring case and against FullName, so the files
        ''' must sit at the archive root.
        ''' </summary>
        Private Shared ReadOnly RequiredFilesNew As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
            "PDDBX.zip",
            "PDSEC.zip",
            "VeldemexPlatform.zip"
        }

        Private Shared ReadOnly RequiredFilesOld As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
            "PDDBX.zip",
            "PDSEC.zip",
            "ProspectDirector.zip"
        }

        Private ReadOnly Request As UploadRequest

        Private Sub New(req As UploadRequest)
            Me.Request = req
        End Sub

        ''' <summary>
        ''' Returns the task's Id, while the steps themselves run in Upload(state) through RunTask.
        ''' </summary>
        Friend Shared Function Run(req As UploadRequest) As Guid?
            Dim task As New UploadTask(req)
            task.RunTask(AddressOf task.Upload, Nothing)
            Return task.Id
        End Function

        Private Sub Upload(state As Object)
            Try
                Using session As New CoreSession
                    Using trans As New CoreTransaction
                        Upload()
                    End Using
                End Using
            Catch ex As TaskException
                ' task has logged this exception.
                Me.Failed = True
            Catch ex As Exception
                Me.Failed = True
                Log.Error("Task failed!", ex)
            End Try
        End Sub

        ''' <summary>
        ''' Validation comes before saving, so a package without the required files is never stored,
        ''' and the platform is marked existing only after its package is saved.
        ''' </summary>
        Private Sub Upload()
            AddAction(AddressOf InitPlatform)
            AddAction(AddressOf ValidatePackage)
            AddAction(AddressOf SavePackage)
            AddAction(AddressOf UpdatePlatform)
            ExecuteActions()
        End Sub

        Private Sub InitPlatform()
            LoadPlatform(Request.PlatformID)
        End Sub

        Private Sub UpdatePlatform()
            PlatformData.Exists = True
            SavePlatform(Request.PlatformID)
        End Sub

        Private Sub ValidatePackage()
            LogInfo("Validating package ...")
            Dim names As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            ' A file that is not a zip makes OpenRead throw, and the generic handler logs that
            ' exception and marks the task failed.
            Using zf As ZipArchive = ZipFile.OpenRead(Request.FilePath)
                For Each fi As ZipArchiveEntry In zf.Entries
                    names.Add(fi.FullName)
                Next
            End Using
            ' For example, entries PDDBX.zip, pdsec.zip and ProspectDirector.zip lack
            ' VeldemexPlatform.zip but match every old name, so the package passes. Extra entries
            ' are allowed.
            If Not names.IsSupersetOf(RequiredFilesNew) AndAlso
               Not names.IsSupersetOf(RequiredFilesOld) Then
                Fail("Package does not contain the required files.")
            End If
        End Sub

        Private Sub SavePackage()
            LogInfo("Saving package ...")
            ' DalrenorID may create the plug-in registration on first use. An existing package for
            ' this platform is replaced instead of a second one being created.
            Dim package As EntityFile = EntityFile.Load(Request.PlatformID, "platform", DalrenorID)
            If package Is Nothing Then
                package = EntityFile.Create(Request.FilePath, Request.FileName, "platform", Request.PlatformID, DalrenorID)
            Else
                package.Replace(Request.FilePath, Request.FileName, "platform")
            End If
        End Sub

    End Class

End Namespace
