''' <summary>
''' Defines a disposable hub connection. Callers subscribe to lifecycle events, read the connection
''' id and SignalRConnectionState, and call Start. They register handlers for named calls carrying
''' one or two typed arguments with On, and call remote methods with Invoke, optionally awaiting a
''' typed result. The nested delegates give the event signatures, and StateChanged passes a state.
''' </summary>
Public Interface IWebApiHubConnection
    Inherits IDisposable

    Event Closed As ClosedEventHandler
    Event ConnectionSlow As ConnectionSlowEventHandler
    Event [Error] As ErrorEventHandler
    Event Reconnecting As ReconnectingEventHandler
    Event Reconnected As ReconnectedEventHandler
    Event StateChanged As StateChangedEventHandler

    ReadOnly Property ConnectionId As String
    ReadOnly Property State As SignalRConnectionState
    Function Start() As Task

    Sub [On](Of T1)(funcName As String, callback As Action(Of T1))
    Sub [On](Of T1, T2)(funcName As String, callback As Action(Of T1, T2))

    Function Invoke(method As String, ParamArray args As Object()) As Task
    Function Invoke(Of T)(method As String, ParamArray args As Object()) As Task(Of T)

    Delegate Sub StateChangedEventHandler(state As SignalRConnectionState)
    Delegate Sub ClosedEventHandler()
    Delegate Sub ErrorEventHandler(exp As Exception)
    Delegate Sub ConnectionSlowEventHandler()
    Delegate Sub ReconnectingEventHandler()
    Delegate Sub ReconnectedEventHandler()
End Interface
