Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports System.Windows.Forms
Imports X10Interfaces
Imports X10TCP
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' What the plugin does, through clsTCP as the host joins it. clsTCP keeps shared state, so the
''' tests run one at a time, each on its own port. The dialog tests need a display (Xvfb).
''' </summary>
Public Class TcpTests
    Implements IHost, IDisposable

    ''' <summary>
    ''' EventRaised fills this and NextEvent drains it, so an event that the plugin raises on
    ''' another thread waits here until the test thread takes it. Events are taken in the order they
    ''' arrived.
    ''' </summary>
    Private ReadOnly Events As New Concurrent.BlockingCollection(Of StrucEvent)
    ''' <summary>
    ''' xUnit builds a new TcpTests for each Fact, so every test gets its own clsTCP, and Dispose
    ''' unloads it afterwards.
    ''' </summary>
    Private ReadOnly Plugin As New clsTCP

    Public Sub New()
        Plugin.LoadPlugin(Me)
        ' The plugin's state is shared between instances, so the definition list is cleared first.
        ' Then every EnumEvent is registered with DontCompareAddInfo True, so any event, whatever
        ' its text, reaches EventRaised. OnlyRegisteredTriggersReachTheHost narrows this list
        ' again.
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
        ' If no event arrives within 5000 ms, the test fails here instead of hanging. On success
        ' TryTake has filled TheEvent through its ByRef argument.
        Assert.True(Events.TryTake(TheEvent, 5000), "no event within 5 s")
        Return TheEvent
    End Function

    Private Sub Execute(ByVal ActionID As EnumAction, ByVal AdditionalInformation As String)
        ' The enum value goes in as its integer. For example, SendMessage becomes action 2.
        Plugin.ExecuteAction(ActionID, AdditionalInformation)
    End Sub

    ''' <summary>
    ''' Answers the plugin's next dialogs from another thread, one answer each: the text is typed
    ''' and OK pressed, or Cancel where the answer is Nothing.
    ''' </summary>
    Private Shared Sub AnswerDialogs(ByVal ParamArray Answers As String())
        ' One background thread handles all the answers in order. It waits until a form is open
        ' and visible, answers it on the form's own thread through Invoke, and then waits until no
        ' form is open before taking the next answer. It only ever looks at OpenForms(0), so it
        ' expects one dialog at a time. IsBackground keeps a dialog that never appears from
        ' holding the process open.
        Dim Answering As New Thread(
            Sub()
                For Each Answer As String In Answers
                    Do While Application.OpenForms.Count = 0 OrElse Not Application.OpenForms(0).Visible
                        Thread.Sleep(50)
                    Loop
                    Dim Dialog As Form = Application.OpenForms(0)
                    Dialog.Invoke(
                        Sub()
                            If Answer Is Nothing Then
                                Dialog.CancelButton.PerformClick()
                            Else
                                ' Only the form's top-level controls are searched, and the answer
                                ' goes into the first TextBox found there.
                                Dialog.Controls.OfType(Of TextBox).First.Text = Answer
                                Dialog.AcceptButton.PerformClick()
                            End If
                        End Sub)
                    Do While Application.OpenForms.Count > 0
                        Thread.Sleep(50)
                    Loop
                Next
            End Sub)
        Answering.IsBackground = True
        Answering.Start()
    End Sub

    Private Function DefineTrigger(ByVal EventID As EnumEvent, ByVal ParamArray Answers As String()) As StrucEvent?
        Dim TheEvent As New StrucEvent(Plugin.PluginID, EventID, "", "", False)
        ' The answering thread has to start before CatchAddinfo, because that call shows the
        ' dialogs and does not return until they are closed. A False result, from Cancel or a
        ' refused value, becomes Nothing. Otherwise TheEvent holds what the plugin wrote into it.
        AnswerDialogs(Answers)
        If Not Plugin.CatchAddinfo(TheEvent, False) Then Return Nothing
        Return TheEvent
    End Function

    Private Function DefineAction(ByVal ActionID As EnumAction, ByVal ParamArray Answers As String()) As StrucAction?
        Dim TheAction As New StrucAction With {.ActionID = ActionID}
        AnswerDialogs(Answers)
        ' The call goes through IOutput to reach the action version of CatchAddinfo.
        If Not CType(Plugin, IOutput).CatchAddinfo(TheAction, False) Then Return Nothing
        Return TheAction
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Plugin.UnloadPlugin()
    End Sub

    <Fact>
    Public Sub ListenAcceptsTheFirstClientAndReceivesItsText()
        Execute(EnumAction.StartListening, "5101")
        ' Asking a second time to listen on the same port is expected to go through without an
        ' exception.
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

    <Fact>
    Public Sub ASingleTrailingZeroByteIsDropped()
        Execute(EnumAction.StartListening, "5102")
        Using Client As New TcpClient("localhost", 5102)
            ' This takes the ClientAccepted event so that the next event is the message.
            NextEvent()
            ' The bytes are 97, 0, 98, 0, that is "a", zero, "b", zero. The expected text "a" &
            ' Chr(0) & "b" drops only the last zero and keeps the inner one.
            Client.GetStream.Write({97, 0, 98, 0}, 0, 4)
            Assert.Equal("a" & Chr(0) & "b", NextEvent.AdditionalInformation)
        End Using
    End Sub

    <Fact>
    Public Sub ConnectSendAndClose()
        Dim Server As New TcpListener(IPAddress.Loopback, 5103)
        Server.Start()
        Try
            ' The format is the port padded to five digits, followed by the host. So
            ' "05103localhost" means port 5103 on localhost.
            Execute(EnumAction.ConnectToServer, "05103localhost")
            Assert.Equal(EnumEvent.ConnectionEstablished, CType(NextEvent.EventID, EnumEvent))
            Using Peer As TcpClient = Server.AcceptTcpClient
                Peer.ReceiveTimeout = 5000
                Execute(EnumAction.SendMessage, "hi there")
                Dim Buffer(7) As Byte
                Dim Count As Integer = 0
                ' "hi there" is 8 ASCII bytes. Read may return fewer bytes than asked for, so the
                ' loop continues until all 8 have arrived. ReceiveTimeout limits each wait.
                Do While Count < 8
                    Count += Peer.GetStream.Read(Buffer, Count, 8 - Count)
                Loop
                Assert.Equal("hi there", Encoding.ASCII.GetString(Buffer))
                Execute(EnumAction.CloseConnection, "")
                Assert.Equal(EnumEvent.ConnectionClosed, CType(NextEvent.EventID, EnumEvent))
                ' A socket that polls readable while 0 bytes are available means the plugin's side
                ' has closed the connection.
                Assert.True(Peer.Client.Poll(0, SelectMode.SelectRead) AndAlso Peer.Available = 0, "not closed")
            End Using
        Finally
            Server.Stop()
        End Try
        ' With the connection closed, sending and closing again are expected not to throw.
        Execute(EnumAction.SendMessage, "nobody to send to")
        Execute(EnumAction.CloseConnection, "")
        ' CloseConnection is also expected to stop a listener, so the connection attempt to 5108
        ' must be refused.
        Execute(EnumAction.StartListening, "5108")
        Execute(EnumAction.CloseConnection, "")
        Assert.Throws(Of SocketException)(Function() New TcpClient("localhost", 5108))
    End Sub

    <Fact>
    Public Sub ConnectWhereNobodyListensIsReportedToHostAndInfoDisplay()
        ' Info.Show writes "Importance: text" to the console, so redirecting Console.Out captures
        ' it.
        Dim Display As New StringWriter
        Dim Before As TextWriter = Console.Out
        Execute(EnumAction.StartListening, "5107")
        Console.SetOut(Display)
        Try
            ' Nobody listens on 5104. The failed attempt is expected to raise
            ' ConnectionNotEstablished and also to end the listener started on 5107.
            Execute(EnumAction.ConnectToServer, "05104localhost")
        Finally
            Console.SetOut(Before)
        End Try
        Assert.Throws(Of SocketException)(Function() New TcpClient("localhost", 5107))
        Assert.Equal(EnumEvent.ConnectionNotEstablished, CType(NextEvent.EventID, EnumEvent))
        Assert.Contains("MostImportance: Die Verbindung konnte nicht hergestellt werden", Display.ToString)
    End Sub

    <Fact>
    Public Sub ALostConnectionIsFoundByThePollTimer()
        Execute(EnumAction.StartListening, "5105")
        Dim Client As New TcpClient("localhost", 5105)
        NextEvent()
        ' With a linger time of 0, Close resets the connection instead of ending it normally. Then
        ' a send to the lost peer should end in ConnectionClosed.
        Client.LingerState = New LingerOption(True, 0)
        Client.Close()
        Execute(EnumAction.SendMessage, "lost")
        Assert.Equal(EnumEvent.ConnectionClosed, CType(NextEvent.EventID, EnumEvent))
    End Sub

    <Fact>
    Public Sub OnlyRegisteredTriggersReachTheHost()
        ' Only ConnectionEstablished stays registered. A connect to 5106, where nobody listens,
        ' raises ConnectionNotEstablished, which must not reach the host. The count is checked
        ' right after the call, without waiting.
        Plugin.DefinitionListCleared()
        Plugin.EventLoadedToDefinitionList(New StrucEvent(Plugin.PluginID, EnumEvent.ConnectionEstablished, "", "", True))
        Execute(EnumAction.ConnectToServer, "05106localhost")
        Assert.Equal(0, Events.Count)
        Plugin.EventLoadedToDefinitionList(New StrucEvent(Plugin.PluginID, EnumEvent.ConnectionNotEstablished, "", "", True))
        Execute(EnumAction.ConnectToServer, "05106localhost")
        Assert.Equal(EnumEvent.ConnectionNotEstablished, CType(NextEvent.EventID, EnumEvent))
    End Sub

    <Fact>
    Public Sub DefiningTriggers()
        ' For MessageReceived the typed text becomes AdditionalInformation and is compared. The
        ' description is "Tcp: Empfange: " followed by that text.
        Dim Message As StrucEvent = DefineTrigger(EnumEvent.MessageReceived, "hello").Value
        Assert.Equal("hello", Message.AdditionalInformation)
        Assert.False(Message.DontCompareAddInfo)
        Assert.Equal("Tcp: Empfange: hello", Message.Description)
        ' Answering Nothing presses Cancel, so CatchAddinfo returns False.
        Assert.Null(DefineTrigger(EnumEvent.MessageReceived, CType(Nothing, String)))
        ' No answers are given because ConnectionClosed is expected to show no dialog. It keeps an
        ' empty text and sets DontCompareAddInfo True.
        Dim Closed As StrucEvent = DefineTrigger(EnumEvent.ConnectionClosed).Value
        Assert.Equal("", Closed.AdditionalInformation)
        Assert.True(Closed.DontCompareAddInfo)
        Assert.Equal("Tcp: Verbindung getrennt", Closed.Description)
    End Sub

    <Fact>
    Public Sub DefiningTheListenPort()
        Assert.Equal("5000", DefineAction(EnumAction.StartListening, "5000").Value.AdditionalInformation)
        ' The plugin must refuse each of these port entries: the non-numeric "abc", "6", and
        ' 65536, which is one past the largest TCP port.
        For Each Refused As String In {"abc", "6", "65536"}
            Assert.Null(DefineAction(EnumAction.StartListening, Refused))
        Next
    End Sub

    <Fact>
    Public Sub DefiningConnectSendAndClose()
        ' Two dialogs are answered, the host first and then the port. Port 80 is padded to "00080"
        ' and placed before the host.
        Assert.Equal("00080localhost", DefineAction(EnumAction.ConnectToServer, "localhost", "80").Value.AdditionalInformation)
        Assert.Equal("hi there", DefineAction(EnumAction.SendMessage, "hi there").Value.AdditionalInformation)
        ' CloseConnection takes no answer, and its description is fixed.
        Assert.Equal("Verbindung trennen", DefineAction(EnumAction.CloseConnection).Value.Description)
    End Sub
End Class
