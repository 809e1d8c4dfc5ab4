' Stand-in for the host program's interface library: only what the TCP plug-in implements or calls.

Public Interface IInput
    ReadOnly Property HasOptionWindow() As Boolean
    ReadOnly Property PluginID() As Integer
    ReadOnly Property PluginName() As String
    ReadOnly Property PluginType() As EnumPluginType
    Sub LoadPlugin(ByRef mHost As IHost)
    Sub ShowOptions()
    Sub UnloadPlugin()
    Function CatchAddinfo(ByRef TheEvent As StrucEvent, ByVal IsEdit As Boolean) As Boolean
    Function GetEventList() As String()
    Sub DefinitionListCleared()
    Sub EventLoadedToDefinitionList(ByRef TheEvent As StrucEvent)
End Interface

Public Interface IOutput
    ReadOnly Property HasOptionWindow() As Boolean
    ReadOnly Property PluginID() As Integer
    ReadOnly Property PluginName() As String
    ReadOnly Property PluginType() As EnumPluginType
    Sub LoadPlugin(ByRef mHost As IHost)
    Sub ShowOptions()
    Sub UnloadPlugin()
    Function CatchAddinfo(ByRef TheAction As StrucAction, ByVal IsEdit As Boolean) As Boolean
    Sub ExecuteAction(ByRef ActionID As Integer, ByRef AdditionalInformation As String)
    Function GetActionList() As String()
End Interface

Public Interface IHost
    Sub EventRaised(ByVal TheEvent As StrucEvent)
End Interface
