''' <summary>
''' Connection states for the hub connection's State property and StateChanged event.
''' </summary>
Public Enum SignalRConnectionState
    Disconnected = 0
    Connected = 1
    Connecting = 2
    Reconnecting = 3
End Enum
