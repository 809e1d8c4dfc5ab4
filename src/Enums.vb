''' <summary>
''' Triggers of the plugin. The values index EventIsNeeded and the list from GetEventList.
''' </summary>
Public Enum EnumEvent
    ClientAccepted = 0
    ConnectionNotEstablished = 1
    ConnectionEstablished = 2
    ConnectionClosed = 3
    MessageReceived = 4
End Enum

''' <summary>
''' Actions of the plugin. The values index the list from GetActionList.
''' </summary>
Public Enum EnumAction
    StartListening = 0
    ConnectToServer = 1
    SendMessage = 2
    CloseConnection = 3
End Enum
