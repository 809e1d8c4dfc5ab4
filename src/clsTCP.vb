' Connects the host program to a single TCP peer, either by listening on a local port for one
' incoming client or by connecting out to a server, and turns traffic and connection changes into
' host events. The host first collects settings through the two CatchAddinfo functions, which pack
' them into AdditionalInformation strings, and later hands those strings back to ExecuteAction.
' ExecuteAction moves the connection state through ChangeState, which switches a 100 ms polling
' timer on or off. Each timer tick accepts a pending client, detects a dropped link or reads
' waiting bytes, raising to InputHost only the events flagged in EventIsNeeded.
Imports System.Net
Imports System.Net.Sockets
Imports X10Interfaces
Imports System.Text
Imports System.Timers

Public Class clsTCP
    Implements IInput
    Implements IOutput

    ''' <summary>
    ''' Set only from StartListening until the first client is accepted, or until ConnectToServer or
    ''' CloseConnection runs.
    ''' </summary>
    Private Listener As TcpListener
    ''' <summary>
    ''' Connection and TheStream are set and cleared together; the timer's Connected branch reads
    ''' TheStream without a null check, so both must be set before that state is entered.
    ''' </summary>
    Private Connection As TcpClient
    ''' <summary>
    ''' System.Timers.Timer raises Elapsed on a pool thread, so the handler runs apart from the
    ''' thread calling ExecuteAction.
    ''' </summary>
    Private WithEvents CheckTimer As New Timer(100)
    Private ConnectionState As EnumConnectionState
    Private TheStream As NetworkStream

    Private Enum EnumConnectionState
        Disconnected = 0
        Listening = 1
        Connected = 4
    End Enum

    ''' <summary>
    ''' Shared by every instance and indexed by event ID, with room for IDs 0 through 4, matching
    ''' the list built by GetEventList. An event is raised to the host only when its flag is set.
    ''' </summary>
    Private Shared EventIsNeeded(4) As Boolean
    ''' <summary>
    ''' Shared, so a LoadPlugin call on any instance sets the host that all instances raise events
    ''' to.
    ''' </summary>
    Private Shared InputHost As IHost
    ''' <summary>
    ''' Returned as PluginID and stamped on every event this class raises.
    ''' </summary>
    Private Const MyPluginID As Integer = 22


#Region "Shared Eigenschaften und Methoden"
    ''' <summary>
    ''' The timer runs only while listening or connected; when disconnected there is nothing to
    ''' poll.
    ''' </summary>
    Private Sub SetTimerActivation()
        Select Case ConnectionState
            Case EnumConnectionState.Disconnected
                CheckTimer.Enabled = False
            Case EnumConnectionState.Listening
                CheckTimer.Enabled = True
            Case EnumConnectionState.Connected
                CheckTimer.Enabled = True
        End Select
    End Sub
    ''' <summary>
    ''' Every state change goes through here so the timer always follows the state.
    ''' </summary>
    Private Sub ChangeState(ByVal NewState As EnumConnectionState)
        ConnectionState = NewState
        SetTimerActivation()
    End Sub

    Private Sub CheckTimer_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles CheckTimer.Elapsed
        Select Case ConnectionState
            Case EnumConnectionState.Listening
                ' Checking Pending first keeps AcceptTcpClient from blocking the tick, since it
                ' only runs once a client is waiting.
                If Listener.Pending Then
                    'Spricht irgendwer drumrum?
                    Connection = Listener.AcceptTcpClient
                    TheStream = Connection.GetStream
                    ChangeState(EnumConnectionState.Connected)
                    If EventIsNeeded(EnumEvent.ClientAccepted) Then InputHost.EventRaised(New StrucEvent(MyPluginID, EnumEvent.ClientAccepted, "", "", True))
                    Call modInfo.Info.Show(EnumInfowichtigkeit.LowImportance, "Client angenommen: " & Connection.Client.RemoteEndPoint.ToString)
                    ' After one client is accepted the listener is stopped and dropped, so a
                    ' further client needs another StartListening action.
                    Listener.Stop()
                    Listener = Nothing
                End If
            Case EnumConnectionState.Connected
                ' Or evaluates both sides; if the stream can no longer write or the client reports
                ' it is not connected, the link is treated as closed and the timer stops.
                If TheStream.CanWrite = False Or Connection.Connected = False Then
                    ChangeState(EnumConnectionState.Disconnected)
                    Connection = Nothing
                    TheStream = Nothing
                    If EventIsNeeded(EnumEvent.ConnectionClosed) Then InputHost.EventRaised(New StrucEvent(MyPluginID, EnumEvent.ConnectionClosed, "", "", True))
                    Call modInfo.Info.Show(EnumInfowichtigkeit.LowImportance, "Die Verbindung wurde getrennt")
                ElseIf TheStream.DataAvailable Then
                    'Datenemfangservice
                    Dim ByteString() As Byte
                    Dim Message As String
                    Dim Count As Integer
                    Try
                        ' The buffer is sized to exactly the bytes waiting now; bytes arriving
                        ' later are read on a following tick, so one sent message may be split
                        ' across several events.
                        Count = Connection.Available
                        ReDim ByteString(Count - 1)
                        TheStream.Read(ByteString, 0, Count)
                        ' A single trailing zero byte is dropped, e.g. the bytes for "ON" plus a
                        ' zero give a two-byte array and the message "ON". A lone zero byte
                        ' becomes an empty array and an empty message.
                        If ByteString(ByteString.GetUpperBound(0)) = 0 Then
                            ReDim Preserve ByteString(ByteString.GetUpperBound(0) - 1)
                        End If
                        Message = Encoding.ASCII.GetString(ByteString)
                        If EventIsNeeded(EnumEvent.MessageReceived) Then InputHost.EventRaised(New StrucEvent(MyPluginID, EnumEvent.MessageReceived, Message, "", False))
                        Call modInfo.Info.Show(EnumInfowichtigkeit.LowImportance, "Tcp empfangen: " & Message)
                    Catch ex As Exception
                        Call modInfo.Info.Show(EnumInfowichtigkeit.HighImportance, "Tcp Lesefehler: " & ex.Message)
                    End Try
                End If
        End Select

    End Sub

#End Region


#Region "IOptions"
    Public ReadOnly Property HasOptionWindow() As Boolean Implements X10Interfaces.IOutput.HasOptionWindow, X10Interfaces.IInput.HasOptionWindow
        Get
            Return False
        End Get
    End Property


#End Region

#Region "IPlugin"
    Public ReadOnly Property PluginID() As Integer Implements X10Interfaces.IOutput.PluginID, X10Interfaces.IInput.PluginID
        Get
            Return MyPluginID
        End Get
    End Property

    Public ReadOnly Property PluginName() As String Implements X10Interfaces.IOutput.PluginName, X10Interfaces.IInput.PluginName
        Get
            Return "TCP-Connection"
        End Get
    End Property
    Public ReadOnly Property PluginType() As EnumPluginType Implements X10Interfaces.IOutput.PluginType, X10Interfaces.IInput.PluginType
        Get
            Return EnumPluginType.Bidirekctional
        End Get
    End Property

    Public Sub LoadPlugin(ByRef mHost As IHost) Implements X10Interfaces.IOutput.LoadPlugin, X10Interfaces.IInput.LoadPlugin
        InputHost = mHost
    End Sub


    Public Sub ShowOptions() Implements X10Interfaces.IInput.ShowOptions, X10Interfaces.IOutput.ShowOptions

    End Sub
    Public Sub UnloadPlugin() Implements X10Interfaces.IOutput.UnloadPlugin, X10Interfaces.IInput.UnloadPlugin
        InputHost = Nothing
    End Sub
#End Region

#Region "IInput"
    ''' <summary>
    ''' Called when the user defines a trigger on one of this plugin's events; returning False
    ''' discards the definition.
    ''' </summary>
    Public Function CatchAddinfo(ByRef TheEvent As X10Interfaces.StrucEvent, ByVal IsEdit As Boolean) As Boolean Implements X10Interfaces.IInput.CatchAddinfo
        Select Case TheEvent.EventID
            Case EnumEvent.MessageReceived
                'Nachricht
                Dim Message As String = InputBox("Bitte geben Sie die Nachricht ein, auf die reagiert werden soll", "Incomingmessage")
                If Message = "" Then Return False
                ' Only a received message carries text: the typed message is stored and
                ' DontCompareAddInfo is cleared so the text counts, while every other event stores
                ' an empty string and sets the flag.
                TheEvent.AdditionalInformation = Message
                TheEvent.DontCompareAddInfo = False
                TheEvent.Description = "Tcp: Empfange: " & Message
                Return True

            Case Else
                TheEvent.AdditionalInformation = ""
                TheEvent.DontCompareAddInfo = True
                ' The list from GetEventList is indexed by EventID, so the ID must lie within its
                ' bounds.
                TheEvent.Description = "Tcp: " & GetEventList()(TheEvent.EventID)
                Return True
        End Select
    End Function

    Public Function GetEventList() As String() Implements X10Interfaces.IInput.GetEventList
        Dim Erg(4) As String
        Erg(EnumEvent.ClientAccepted) = "Client angenommen"
        Erg(EnumEvent.ConnectionNotEstablished) = "Verbindung kann nicht hergestellt werden"
        Erg(EnumEvent.ConnectionEstablished) = "Verbindung erfolgreich hergestellt"
        Erg(EnumEvent.ConnectionClosed) = "Verbindung getrennt"
        Erg(EnumEvent.MessageReceived) = "Bestimmte Nachricht erhalten"
        Return Erg
    End Function

    ''' <summary>
    ''' Clears every flag, so no event is raised until EventLoadedToDefinitionList marks the needed
    ''' ones again.
    ''' </summary>
    Public Sub DefinitionListCleared() Implements X10Interfaces.IInput.DefinitionListCleared
        For Index As Integer = 0 To EventIsNeeded.GetUpperBound(0)
            EventIsNeeded(Index) = False
        Next
        SetTimerActivation()
    End Sub

    ''' <summary>
    ''' The event ID indexes EventIsNeeded directly, so it must lie between 0 and 4.
    ''' </summary>
    Public Sub EventLoadedToDefinitionList(ByRef TheEvent As X10Interfaces.StrucEvent) Implements X10Interfaces.IInput.EventLoadedToDefinitionList
        EventIsNeeded(TheEvent.EventID) = True
    End Sub

#End Region

#Region "IOutput"

    ''' <summary>
    ''' Prompts for the settings an action needs and packs them into AdditionalInformation in the
    ''' format ExecuteAction parses; an empty, non-numeric or out-of-range entry returns False.
    ''' </summary>
    Private Function CatchAddinfo(ByRef TheAction As X10Interfaces.StrucAction, ByVal IsEdit As Boolean) As Boolean Implements X10Interfaces.IOutput.CatchAddinfo
        Select Case TheAction.ActionID
            Case EnumAction.StartListening
                'Portnummer eingeben
                Dim InputString As String = InputBox("Bitte geben Sie die Portnummer des Ports ein, an den das Listensock gebunden werden soll.", "Portnummer", "80")
                If InputString = "" Then Return False
                If IsNumeric(InputString) = False Then Return False
                Dim PortNummer As Integer = CInt(InputString)
                ' Ports below 7 or above 65535 are rejected; the upper limit also keeps the number
                ' within the five digits used by ConnectToServer.
                If PortNummer < 7 Or PortNummer > 65535 Then Return False
                TheAction.AdditionalInformation = PortNummer
                TheAction.Description = "Tcp: Auf Port " & PortNummer & " hören"
                Return True

            Case EnumAction.ConnectToServer
                'PortNummer und IP/DNS
                'Eingabe für Host in Form von IP/dns
                Dim InputString As String = InputBox("Bitte geben Sie die IPAdresse oder den DNSNamen des Hosts an", "HostIP/DNS", "localhost")
                If InputString = "" Then Return False
                Dim HostIP As String = InputString
                'Eingabe Port
                InputString = InputBox("Bitte geben Sie den Remoteport an, zu dem Sie verbinden möchten", "Remoteport", "80")
                If InputString = "" Then Return False
                If IsNumeric(InputString) = False Then Return False
                Dim PortNummer As Integer = CInt(InputString)
                If PortNummer < 7 Or PortNummer > 65535 Then Return False
                ' The port is padded to five digits ahead of the host, e.g. port 80 and host
                ' "localhost" give "00080localhost", which ExecuteAction splits back at fixed
                ' positions.
                TheAction.AdditionalInformation = Format(PortNummer, "00000") & HostIP
                TheAction.Description = "Tcp: Verbinden zu (" & PortNummer & "): " & HostIP
                Return True

            Case EnumAction.SendMessage
                'send message
                Dim Message As String = InputBox("Bitte geben Sie die zu sendende Nachricht ein. Bitte beachten Sie dabei, dass diese Casesensitive ist, also auf Großkleinschreibung geachtet wird.", "Nachricht senden")
                If Message = "" Then Return False
                TheAction.AdditionalInformation = Message
                TheAction.Description = "Tcp: Senden: " & Message
                Return True

            Case Else
                TheAction.AdditionalInformation = ""
                ' Like GetEventList, GetActionList is indexed by ID, so the ActionID must lie
                ' within its four entries.
                TheAction.Description = GetActionList()(TheAction.ActionID)
                Return True
        End Select
    End Function

    ''' <summary>
    ''' Runs a configured action with the AdditionalInformation built by the output CatchAddinfo.
    ''' </summary>
    Public Sub ExecuteAction(ByRef ActionID As Integer, ByRef AdditionalInformation As String) Implements X10Interfaces.IOutput.ExecuteAction
        Select Case ActionID
            Case EnumAction.StartListening
                'Start listening
                If Listener IsNot Nothing Then Listener.Stop()
                ' Binds to the first address that DNS resolution of "Localhost" returns, on the
                ' port stored by CatchAddinfo.
                Listener = New TcpListener(Dns.GetHostEntry("Localhost").AddressList(0), CInt(AdditionalInformation))
                Listener.Start()
                ' Closing any earlier connection is wrapped in Try because Connection may be
                ' Nothing here, and the resulting exception is ignored.
                Try : Connection.Close() : Catch ex As Exception : End Try
                Connection = Nothing
                TheStream = Nothing
                ChangeState(EnumConnectionState.Listening)
                Call modInfo.Info.Show(EnumInfowichtigkeit.LowImportance, "Höre auf Port " & AdditionalInformation)

            Case EnumAction.ConnectToServer
                'Stop listening
                If Listener IsNot Nothing Then Listener.Stop()
                Listener = Nothing
                'Zu Server verbinden
                Try : Connection.Close() : Catch ex As Exception : End Try
                Connection = New TcpClient
                Dim HostIP As String
                Dim Port As Integer
                ' Mid is 1-based: characters 1 to 5 hold the padded port and the host starts at
                ' character 6, so "00080localhost" yields host "localhost" and port 80.
                HostIP = Mid(AdditionalInformation, 6)
                Port = CInt(Mid(AdditionalInformation, 1, 5))
                Call modInfo.Info.Show(EnumInfowichtigkeit.LowImportance, "Verbinde zu " & HostIP & " auf Port " & Port)
                Try
                    'verbinden und Stream holen
                    Connection.Connect(HostIP, Port)
                    TheStream = Connection.GetStream
                    ' A stream that cannot both read and write is treated like a failed connect by
                    ' throwing into the Catch below.
                    If TheStream.CanRead = False Or TheStream.CanWrite = False Then Throw New Exception("Kein Zugriff auf den Stream")
                    ChangeState(EnumConnectionState.Connected)
                    If EventIsNeeded(EnumEvent.ConnectionEstablished) Then InputHost.EventRaised(New StrucEvent(MyPluginID, EnumEvent.ConnectionEstablished, "", "", True))
                    Call modInfo.Info.Show(EnumInfowichtigkeit.LowImportance, "Verbindung erfolgreich hergestellt")
                Catch ex As Exception
                    ' Any failure, whether in name resolution, the connect itself or the stream
                    ' check, ends in the Disconnected state with both references cleared.
                    ChangeState(EnumConnectionState.Disconnected)
                    Connection = Nothing
                    TheStream = Nothing
                    If EventIsNeeded(EnumEvent.ConnectionNotEstablished) Then InputHost.EventRaised(New StrucEvent(MyPluginID, EnumEvent.ConnectionNotEstablished, "", "", True))
                    Call modInfo.Info.Show(EnumInfowichtigkeit.MostImportance, "Die Verbindung konnte nicht hergestellt werden")
                End Try

            Case EnumAction.SendMessage
                'Message senden
                'connected?
                If Connection Is Nothing Then
                    Call modInfo.Info.Show(EnumInfowichtigkeit.HighImportance, "Keine Verbindung, die Nachricht wurde nicht gesendet")
                ElseIf Not Connection.Connected Then
                    'Nein
                    ChangeState(EnumConnectionState.Disconnected)
                    If EventIsNeeded(EnumEvent.ConnectionClosed) Then InputHost.EventRaised(New StrucEvent(MyPluginID, EnumEvent.ConnectionClosed, "", "", True))
                    Connection = Nothing
                    TheStream = Nothing
                    Call modInfo.Info.Show(EnumInfowichtigkeit.HighImportance, "Die Verbindung wurde unerwartet getrennt")
                Else
                    Try
                        ' The text is sent as ASCII with no terminator added, and a write failure
                        ' is reported without changing the state.
                        TheStream.Write(Encoding.ASCII.GetBytes(AdditionalInformation), 0, Len(AdditionalInformation))
                        Call modInfo.Info.Show(EnumInfowichtigkeit.LowImportance, "Tcp gesendet: " & AdditionalInformation)
                    Catch ex As Exception
                        Call modInfo.Info.Show(EnumInfowichtigkeit.HighestImportance, "Fehler: " & ex.Message)
                    End Try
                End If


            Case EnumAction.CloseConnection
                'Verbindung trennen
                ChangeState(EnumConnectionState.Disconnected)
                If Listener IsNot Nothing Then Listener.Stop()
                Listener = Nothing
                If Connection IsNot Nothing Then Connection.Close()
                Connection = Nothing
                TheStream = Nothing
                ' ConnectionClosed is raised even when there was no listener or connection to
                ' close.
                If EventIsNeeded(EnumEvent.ConnectionClosed) Then InputHost.EventRaised(New StrucEvent(MyPluginID, EnumEvent.ConnectionClosed, "", "", True))
                Call modInfo.Info.Show(EnumInfowichtigkeit.LowImportance, "Die Verbindung wurde erfolgreich getrennt")

        End Select
    End Sub

    ''' <summary>
    ''' Indexed by action ID with room for four actions, 0 through 3; the output CatchAddinfo uses
    ''' it for default descriptions.
    ''' </summary>
    Public Function GetActionList() As String() Implements X10Interfaces.IOutput.GetActionList
        Dim Erg(3) As String
        Erg(EnumAction.StartListening) = "Höre auf lokalem Port"
        Erg(EnumAction.ConnectToServer) = "Verbindung herstellen zu"
        Erg(EnumAction.SendMessage) = "Nachricht senden"
        Erg(EnumAction.CloseConnection) = "Verbindung trennen"
        Return Erg
    End Function
#End Region

End Class
