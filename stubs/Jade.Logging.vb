' Stand-in for the Jade server host's logging (Jade.Logging). Writes to standard error and, on the
' thread of a running task, into that task's status messages.
Imports Jade.Services.Tasks

Namespace Jade.Logging

    Public Interface ILog
        ReadOnly Property IsDebugEnabled As Boolean
        Sub DebugFormat(format As String, ParamArray args() As Object)
        Sub InfoFormat(format As String, ParamArray args() As Object)
        Sub Info(message As Object)
        Sub Warn(message As Object)
        Sub [Error](message As Object, ex As Exception)
    End Interface

    Public NotInheritable Class LogManager

        Public Shared Function GetLogger(Of T)() As ILog
            Return New Logger(GetType(T).Name)
        End Function

        Private NotInheritable Class Logger
            Implements ILog

            Private ReadOnly Name As String

            Friend Sub New(name As String)
                Me.Name = name
            End Sub

            Public ReadOnly Property IsDebugEnabled As Boolean Implements ILog.IsDebugEnabled
                Get
                    Return Environment.GetEnvironmentVariable("JADE_DEBUG") = "1"
                End Get
            End Property

            Public Sub DebugFormat(format As String, ParamArray args() As Object) Implements ILog.DebugFormat
                If IsDebugEnabled Then Write("DEBUG", String.Format(format, args), False)
            End Sub

            Public Sub InfoFormat(format As String, ParamArray args() As Object) Implements ILog.InfoFormat
                Write("INFO", String.Format(format, args), True)
            End Sub

            Public Sub Info(message As Object) Implements ILog.Info
                Write("INFO", CStr(message), True)
            End Sub

            Public Sub Warn(message As Object) Implements ILog.Warn
                Write("WARN", CStr(message), True)
            End Sub

            Public Sub [Error](message As Object, ex As Exception) Implements ILog.Error
                Write("ERROR", If(ex Is Nothing, CStr(message), $"{message} {ex.Message}"), True)
                If ex IsNot Nothing AndAlso IsDebugEnabled Then Console.Error.WriteLine(ex)
            End Sub

            Private Sub Write(level As String, text As String, toTask As Boolean)
                Console.Error.WriteLine($"{level} {Name}: {text}")
                If toTask Then TaskBase.Current?.AddMessage(text)
            End Sub

        End Class

    End Class

End Namespace
