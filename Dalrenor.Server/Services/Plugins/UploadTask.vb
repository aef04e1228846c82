' Uploads a plugin package as a background task. Run wraps the request in a new task, starts
' Process(state) through RunTask and returns the task's Id. Process(state) opens a core session
' and transaction, then queues four actions and runs them with ExecuteActions. Any exception sets
' Failed; only exceptions other than TaskException are also logged.
Imports ProspectDirector.Core.Plugins
Imports System.IO.Compression
Imports System.Threading

Namespace Services.Plugins

    NotInheritable Class UploadTask
        Inherits PluginTask

        Private Sub New(req As Dalrenor.Services.Plugins.UploadRequest)
            Me.Request = req
        End Sub

        ''' <summary>
        ''' Set once in the constructor and read by every queued action for the plugin id and the
        ''' uploaded file's path and name.
        ''' </summary>
        Private ReadOnly Request As Dalrenor.Services.Plugins.UploadRequest

#Region " Create Task "

        Friend Shared Function Run(req As Dalrenor.Services.Plugins.UploadRequest) As Guid?
            Dim task As New UploadTask(req)
            task.RunTask(AddressOf task.Process, Nothing)

            Return task.Id
        End Function

        Private Sub Process(state As Object)
            Try

                ' The session and transaction enclose the whole action run, so every action runs
                ' inside the same transaction scope.
                Using New Jade.Data.CoreSession
                    Using New Jade.Data.CoreTransaction
                        Me.Process()
                    End Using
                End Using

            Catch t As DalrenorTask.TaskException

                Me.Failed = True

            Catch ex As Exception

                Me.Failed = True

                Me.Log.Error("Task failed!", ex)

            End Try
        End Sub

        Private Sub Process()

            'Pre load tasks

            Me.AddAction(AddressOf Me.InitPlugin)

            ' The actions are queued in this order: load the plugin, check the package is a zip,
            ' store it, then mark the plugin present and save it.
            Me.AddAction(AddressOf Me.ValidatePackage)
            Me.AddAction(AddressOf Me.SavePackage)

            'Post load task

            Me.AddAction(AddressOf Me.UpdatePlugin)

            'Execute

            Me.ExecuteActions()


        End Sub

        Private Sub InitPlugin()

            Me.LoadPlugin(Me.Request.PluginID)

        End Sub


        Private Sub UpdatePlugin()

            ' This action is queued last, so Exists is set only after the earlier actions have
            ' run.
            Me.PluginData.Exists = True

            Me.SavePlugin(Me.Request.PluginID)

        End Sub


        Private Sub ValidatePackage()

            Me.LogInfo("Validating package ...")

            ' Entries are only logged here; the check relies on OpenRead throwing when the file is
            ' not a readable zip archive.
            Using archive As ZipArchive = ZipFile.OpenRead(Me.Request.FilePath)

                For Each entry As ZipArchiveEntry In archive.Entries
                    Me.Log.Info(entry.FullName)

                Next

            End Using
        End Sub

        Private Sub SavePackage()

            Me.LogInfo("Saving package ...")

            ' The lookup decides between the two branches: when a "plugin" file already exists for
            ' this plugin, a re-upload replaces its contents instead of creating another file.
            Dim file As EntityFile = EntityFile.Load(Me.Request.PluginID, "plugin", Me.DalrenorID)

            If file Is Nothing Then

                file = EntityFile.Create(Me.Request.FilePath, Me.Request.FileName, "plugin", Me.Request.PluginID, Me.DalrenorID)

            Else

                file.Replace(Me.Request.FilePath, Me.Request.FileName, "plugin")

            End If

        End Sub

#End Region

    End Class

End Namespace
