' Stand-in for the Windows startup task (Windows.ApplicationModel.StartupTask), an operating-system
' service that is not served here. Each task's state is kept in a file under the user's application
' data, so a later start reads what was set; a task never set is Disabled.
Imports System.IO

Namespace Windows.ApplicationModel

    Public Enum StartupTaskState
        Disabled = 0
        DisabledByUser = 1
        Enabled = 2
        DisabledByPolicy = 3
        EnabledByPolicy = 4
    End Enum

    ''' <summary>
    ''' The asynchronous answer of the startup task calls; AsTask gives it as a Task.
    ''' </summary>
    Public NotInheritable Class AsyncOperation(Of TResult)
        Private ReadOnly _task As Task(Of TResult)

        Friend Sub New(task As Task(Of TResult))
            _task = task
        End Sub

        Public Function AsTask() As Task(Of TResult)
            Return _task
        End Function
    End Class

    Public NotInheritable Class StartupTask

        Private ReadOnly _stateFile As String

        Private Sub New(taskId As String)
            _stateFile = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "StartupTasks", taskId)
        End Sub

        Public ReadOnly Property State As StartupTaskState
            Get
                If Not File.Exists(_stateFile) Then Return StartupTaskState.Disabled
                Return CType([Enum].Parse(GetType(StartupTaskState), File.ReadAllText(_stateFile).Trim()), StartupTaskState)
            End Get
        End Property

        Public Shared Function GetAsync(taskId As String) As AsyncOperation(Of StartupTask)
            Return New AsyncOperation(Of StartupTask)(Task.FromResult(New StartupTask(taskId)))
        End Function

        ''' <summary>
        ''' Enables a task the user may change; one disabled by the user or a policy keeps its state.
        ''' </summary>
        Public Function RequestEnableAsync() As AsyncOperation(Of StartupTaskState)
            If Me.State = StartupTaskState.Disabled Then SetState(StartupTaskState.Enabled)
            Return New AsyncOperation(Of StartupTaskState)(Task.FromResult(Me.State))
        End Function

        Public Sub Disable()
            If Me.State = StartupTaskState.Enabled Then SetState(StartupTaskState.Disabled)
        End Sub

        Private Sub SetState(state As StartupTaskState)
            Directory.CreateDirectory(Path.GetDirectoryName(_stateFile))
            File.WriteAllText(_stateFile, state.ToString())
        End Sub

    End Class

End Namespace
