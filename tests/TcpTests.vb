Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports X10Interfaces
Imports X10TCP
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The jobs of the plugin through clsTCP as the host joins it. clsTCP keeps shared state, so the
''' tests run one at a time, each on its own port.
''' </summary>
Public Class TcpTests
    Implements IHost, IDisposable

    Private ReadOnly Events As New Concurrent.BlockingCollection(Of StrucEvent)
    Private ReadOnly Plugin As New clsTCP

    Public Sub New()
        Plugin.LoadPlugin(Me)
        Plugin.DefinitionListCleared()
        For Each EventID As EnumEvent In [Enum].GetValues(GetType(EnumEvent))
            Plugin.EventLoadedToDefinitionList(New StrucEvent(Plugin.PluginID, EventID, "", "", True))
        Next
    End Sub

    Public Sub EventRaised(ByVal TheEvent As StrucEvent) Implements IHost.EventRaised
        Events.Add(TheEvent)
    End Sub

    Private Function NextEvent() As StrucEvent
        Dim TheEvent As StrucEvent = Nothing
        Assert.True(Events.TryTake(TheEvent, 5000), "no event within 5 s")
        Return TheEvent
    End Function

    Private Sub Execute(ByVal ActionID As EnumAction, ByVal AdditionalInformation As String)
        CType(Plugin, IOutput).ExecuteAction(ActionID, AdditionalInformation)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Plugin.UnloadPlugin()
    End Sub

    <Fact>
    Public Sub ListenAcceptsTheFirstClientAndReceivesItsText()
        Execute(EnumAction.StartListening, "5101")
        Using Client As New TcpClient("localhost", 5101)
            Assert.Equal(EnumEvent.ClientAccepted, CType(NextEvent.EventID, EnumEvent))
            Client.GetStream.Write(Encoding.ASCII.GetBytes("hello"), 0, 5)
            Dim Received As StrucEvent = NextEvent()
            Assert.Equal(EnumEvent.MessageReceived, CType(Received.EventID, EnumEvent))
            Assert.Equal("hello", Received.AdditionalInformation)
            Assert.False(Received.DontCompareAddInfo)
        End Using
    End Sub
End Class
