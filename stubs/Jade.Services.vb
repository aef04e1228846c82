' Stand-in for the Jade server host's service and task runtime (Jade.Services, Jade.Services.Tasks,
' Jade.Server.Services). Services are registered in-process and reached by their contract; tasks run
' on threads of their own and report their status on request.
Imports System.Threading
Imports Jade.Logging

Namespace Jade.Services

    Public Enum ServiceError
        BadRequest = 400
        NotFound = 404
    End Enum

    Public Class ServiceException
        Inherits Exception

        Public ReadOnly Property Code As Integer

        Public Sub New(code As Integer, message As String)
            MyBase.New(message)
            Me.Code = code
        End Sub
    End Class

    Public Class ServiceResponse(Of T)
        Public ReadOnly Property Result As T

        Public Sub New(result As T)
            Me.Result = result
        End Sub
    End Class

    ''' <summary>
    ''' The host's service directory: a caller reaches a registered service by its contract.
    ''' </summary>
    Public NotInheritable Class ServiceLocator
        Private Shared ReadOnly Services As New Dictionary(Of Type, Object)

        Public Shared Sub Register(contract As Type, service As Object)
            SyncLock Services
                Services(contract) = service
            End SyncLock
        End Sub

        Public Shared Function [Get](Of TContract)() As TContract
            SyncLock Services
                Dim service As Object = Nothing
                If Not Services.TryGetValue(GetType(TContract), service) Then Throw New ServiceException(ServiceError.NotFound, $"Service {GetType(TContract).Name} is not registered.")
                Return DirectCast(service, TContract)
            End SyncLock
        End Function
    End Class

End Namespace

Namespace Jade.Server.Services

    <AttributeUsage(AttributeTargets.Method)>
    Public NotInheritable Class ServiceOperationAttribute
        Inherits Attribute
    End Class

    Public MustInherit Class ServiceHost(Of TContract, TService As TContract)
        ''' <summary>
        ''' Registers one instance of the service with the host under its contract.
        ''' </summary>
        Public Shared Sub Register()
            Jade.Services.ServiceLocator.Register(GetType(TContract), Activator.CreateInstance(GetType(TService), True))
        End Sub
    End Class

End Namespace

Namespace Jade.Services.Tasks

    Public Class TaskStatusDTO
        Public Property Id As Guid
        Public Property Complete As Boolean
        Public Property Failed As Boolean
        Public Property Action As String
        Public Property Messages As New List(Of String)
        Public Property Tags As IDictionary(Of String, Object) = New Dictionary(Of String, Object)
    End Class

    ''' <summary>
    ''' The host's task runner. A task gets no Id while another with the same SyncTaskID runs.
    ''' </summary>
    Public MustInherit Class TaskBase
        Private Shared ReadOnly Tasks As New Dictionary(Of Guid, TaskBase)
        Private Shared ReadOnly Log As ILog = LogManager.GetLogger(Of TaskBase)()

        <ThreadStatic> Private Shared CurrentTask As TaskBase

        Private ReadOnly Messages As New List(Of String)
        Private Worker As Thread
        Private Done As Boolean

        Public Property Id As Guid?
        Protected Property Failed As Boolean
        Protected Property CurrentAction As String

        Protected Overridable ReadOnly Property SyncTaskID As String
            Get
                Return Me.GetType().FullName
            End Get
        End Property

        Friend Shared ReadOnly Property Current As TaskBase
            Get
                Return CurrentTask
            End Get
        End Property

        Friend Sub AddMessage(text As String)
            SyncLock Messages
                Messages.Add(text)
            End SyncLock
        End Sub

        Protected Overridable Sub OnTaskStatus(status As TaskStatusDTO)
        End Sub

        Protected Sub RunTask(callback As WaitCallback, state As Object)
            SyncLock Tasks
                If Tasks.Values.Any(Function(t) Not t.Done AndAlso t.SyncTaskID IsNot Nothing AndAlso t.SyncTaskID = SyncTaskID) Then Return
                Id = Guid.NewGuid()
                Tasks(Id.Value) = Me
            End SyncLock

            Worker = New Thread(Sub() Execute(callback, state))
            Worker.Start()
        End Sub

        Private Sub Execute(callback As WaitCallback, state As Object)
            CurrentTask = Me
            Try
                callback(state)
            Catch ex As Exception
                Failed = True
                Log.Error("Task failed!", ex)
            Finally
                CurrentTask = Nothing
                SyncLock Tasks
                    Done = True
                End SyncLock
            End Try
        End Sub

        Public Shared Function GetStatus(id As Guid) As TaskStatusDTO
            Dim task As TaskBase
            SyncLock Tasks
                task = Tasks(id)
            End SyncLock

            Dim status As New TaskStatusDTO With {.Id = id, .Complete = task.Done, .Failed = task.Failed, .Action = task.CurrentAction}
            SyncLock task.Messages
                status.Messages.AddRange(task.Messages)
            End SyncLock
            task.OnTaskStatus(status)
            Return status
        End Function

        ''' <summary>
        ''' Waits for a task, and for the tasks it started, to finish, then gives its status.
        ''' </summary>
        Public Shared Function Wait(id As Guid) As TaskStatusDTO
            Do
                Dim running As TaskBase()
                SyncLock Tasks
                    running = Tasks.Values.Where(Function(t) Not t.Done).ToArray()
                End SyncLock
                If running.Length = 0 Then Return GetStatus(id)
                running(0).Worker.Join()
            Loop
        End Function
    End Class

End Namespace
