' Stand-in for the application framework's background tasks: a task runs its work on a thread of
' its own, records steps, an action and messages, and the host reads its status by id.
Imports System.Threading
Imports Jade.Core
Imports Jade.Logging
Imports Jade.Services.Tasks

Namespace Jade.Services.Tasks

    Public Class TaskDTO
        Public Property ID As Guid

        Public Sub New()
        End Sub

        Public Sub New(id As Guid)
            Me.ID = id
        End Sub
    End Class

    Public Class TaskMessageDTO
        Public Property Level As String
        Public Property Title As String
        Public Property Text As String
        Public Property Info As New List(Of String)

        Public Sub AddInfo(fmt As String, ParamArray args() As Object)
            Info.Add(CoreException.FormatMessage(fmt, args))
        End Sub
    End Class

    Public Class TaskStatusDTO
        Public Property ID As Guid
        Public Property Complete As Boolean
        Public Property Failed As Boolean
        Public Property Action As String
        Public Property [Step] As Integer
        Public Property Steps As Integer
        Public Property Messages As New List(Of TaskMessageDTO)
        Public Property Tags As New Dictionary(Of String, String)
    End Class

End Namespace

Namespace Jade.Server.Services.Tasks

    Public MustInherit Class ServiceTask
        Private Shared ReadOnly Tasks As New Dictionary(Of Guid, ServiceTask)
        Private Shared ReadOnly SyncRoots As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        Private ReadOnly Gate As New Object
        Private ReadOnly Messages As New List(Of TaskMessageDTO)
        Private _Action As String
        Private _Step, _Steps As Integer
        Private _Complete, _Failed As Boolean

        Public ReadOnly Property Id As Guid = Guid.NewGuid()

        Protected ReadOnly Property Log As ILog

        Protected Sub New()
            Log = LogManager.GetLogger(Me.GetType())
        End Sub

        ''' <summary>Tasks with the same key run one at a time.</summary>
        Protected Overridable ReadOnly Property SyncTaskID As String
            Get
                Return TaskType.FullName
            End Get
        End Property

        Protected Overridable ReadOnly Property TaskType As Type
            Get
                Return Me.GetType()
            End Get
        End Property

        Protected Property Failed As Boolean
            Get
                SyncLock Gate
                    Return _Failed
                End SyncLock
            End Get
            Set(value As Boolean)
                SyncLock Gate
                    _Failed = value
                End SyncLock
            End Set
        End Property

        ''' <summary>Lets a task add to each status that the host reads.</summary>
        Protected Overridable Sub OnTaskStatus(status As TaskStatusDTO)
        End Sub

        ''' <summary>Starts the work on a background thread and returns at once.</summary>
        Protected Sub RunTask(work As Action(Of Object), state As Object)
            SyncLock Tasks
                Tasks(Id) = Me
            End SyncLock
            Dim worker As New Thread(Sub() Execute(work, state)) With {.IsBackground = True}
            worker.Start()
        End Sub

        Private Sub Execute(work As Action(Of Object), state As Object)
            Dim root As Object = Nothing
            SyncLock SyncRoots
                If Not SyncRoots.TryGetValue(SyncTaskID, root) Then
                    root = New Object
                    SyncRoots(SyncTaskID) = root
                End If
            End SyncLock
            SyncLock root
                Try
                    work(state)
                Catch ex As Exception
                    AddError(ex.Message)
                    Failed = True
                Finally
                    SyncLock Gate
                        _Complete = True
                    End SyncLock
                End Try
            End SyncLock
        End Sub

        Public Shared Function GetStatus(id As Guid) As TaskStatusDTO
            Dim task As ServiceTask = Nothing
            SyncLock Tasks
                If Not Tasks.TryGetValue(id, task) Then Return Nothing
            End SyncLock
            Dim status As TaskStatusDTO
            SyncLock task.Gate
                status = New TaskStatusDTO With {.ID = id, .Complete = task._Complete, .Failed = task._Failed,
                    .Action = task._Action, .Step = task._Step, .Steps = task._Steps,
                    .Messages = New List(Of TaskMessageDTO)(task.Messages)}
            End SyncLock
            task.OnTaskStatus(status)
            Return status
        End Function

        ''' <summary>Waits for the task to end and answers its final status.</summary>
        Public Shared Function Wait(id As Guid, Optional timeoutSeconds As Integer = 120) As TaskStatusDTO
            Dim until = Date.UtcNow.AddSeconds(timeoutSeconds)
            Do
                Dim status = GetStatus(id)
                If status Is Nothing OrElse status.Complete Then Return status
                If Date.UtcNow > until Then Throw New TimeoutException("The task did not end in time.")
                Thread.Sleep(10)
            Loop
        End Function

        Protected Sub AddSteps(count As Integer)
            SyncLock Gate
                _Steps += count
            End SyncLock
        End Sub

        Protected Sub NextStep(Optional count As Integer = 1)
            SyncLock Gate
                _Step += count
            End SyncLock
        End Sub

        Protected Sub SetAction(fmt As String, ParamArray args() As Object)
            SyncLock Gate
                _Action = CoreException.FormatMessage(fmt, args)
            End SyncLock
        End Sub

        Protected Function CreateError(title As String, text As String) As TaskMessageDTO
            Return New TaskMessageDTO With {.Level = "Error", .Title = title, .Text = text}
        End Function

        Protected Function CreateWarn(title As String, text As String) As TaskMessageDTO
            Return New TaskMessageDTO With {.Level = "Warning", .Title = title, .Text = text}
        End Function

        Protected Sub AddMessage(msg As TaskMessageDTO)
            SyncLock Gate
                Messages.Add(msg)
            End SyncLock
        End Sub

        Protected Sub AddInfo(fmt As String, ParamArray args() As Object)
            AddMessage(New TaskMessageDTO With {.Level = "Info", .Text = CoreException.FormatMessage(fmt, args)})
        End Sub

        Protected Sub AddWarn(fmt As String, ParamArray args() As Object)
            AddMessage(CreateWarn(Nothing, CoreException.FormatMessage(fmt, args)))
        End Sub

        Protected Sub AddError(fmt As String, ParamArray args() As Object)
            AddMessage(CreateError(Nothing, CoreException.FormatMessage(fmt, args)))
        End Sub

        Protected Function ToJSON(value As Object) As String
            Return JsonSerializer.Serialize(value, If(value?.GetType(), GetType(Object)))
        End Function

    End Class

End Namespace
