''' <summary>
''' Start and stop request kinds, numbered from 1, so zero matches neither.
''' </summary>
Public Enum ServerPanelRequest
    StartServer = 1
    StopServer = 2
End Enum
