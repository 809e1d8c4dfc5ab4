' Stand-in for the host program, the home-automation control program: it loads the TCP plug-in,
' defines triggers and actions through the plug-in's own dialogs, runs actions and prints the
' events that the plug-in raises.
Imports X10Interfaces

Module modHost

    Private ReadOnly Plugin As New X10TCP.clsTCP
    Private ReadOnly Triggers As New List(Of StrucEvent)

    Private Class Host
        Implements IHost

        Public Sub EventRaised(ByVal TheEvent As StrucEvent) Implements IHost.EventRaised
            Console.WriteLine("Event: " & Plugin.GetEventList()(TheEvent.EventID) & " " & TheEvent.AdditionalInformation)
            SyncLock Triggers
                For Each Trigger As StrucEvent In Triggers
                    If Trigger.EventID = TheEvent.EventID AndAlso (Trigger.DontCompareAddInfo OrElse Trigger.AdditionalInformation = TheEvent.AdditionalInformation) Then
                        Console.WriteLine("Trigger matches: " & Trigger.Description)
                    End If
                Next
            End SyncLock
        End Sub
    End Class

    <STAThread>
    Sub Main()
        Dim Input As IInput = Plugin
        Dim Output As IOutput = Plugin
        Input.LoadPlugin(New Host)
        Console.WriteLine(Input.PluginName & " (ID " & Input.PluginID & ", " & Input.PluginType.ToString & ")")
        Console.WriteLine("Triggers:")
        Dim Events As String() = Input.GetEventList()
        For Index As Integer = 0 To Events.GetUpperBound(0)
            Console.WriteLine("  " & Index & " " & Events(Index))
        Next
        Console.WriteLine("Actions:")
        Dim Actions As String() = Output.GetActionList()
        For Index As Integer = 0 To Actions.GetUpperBound(0)
            Console.WriteLine("  " & Index & " " & Actions(Index))
        Next
        Console.WriteLine("Commands: trigger N, action N, clear, quit")

        Do
            Dim Line As String = Console.ReadLine()
            If Line Is Nothing Then Line = "quit"
            Dim Words As String() = Split(Trim(Line), " ")
            Select Case Words(0)
                Case "trigger"
                    Dim TheEvent As New StrucEvent(Input.PluginID, CInt(Words(1)), "", "", False)
                    If Input.CatchAddinfo(TheEvent, False) Then
                        SyncLock Triggers
                            Triggers.Add(TheEvent)
                        End SyncLock
                        Input.EventLoadedToDefinitionList(TheEvent)
                        Console.WriteLine("Trigger defined: " & TheEvent.Description)
                    Else
                        Console.WriteLine("Trigger definition aborted")
                    End If
                Case "action"
                    Dim TheAction As New StrucAction With {.ActionID = CInt(Words(1))}
                    If Output.CatchAddinfo(TheAction, False) Then
                        Console.WriteLine("Action: " & TheAction.Description)
                        Try
                            Output.ExecuteAction(TheAction.ActionID, TheAction.AdditionalInformation)
                        Catch ex As Exception
                            Console.WriteLine("The action failed: " & ex.Message)
                        End Try
                    Else
                        Console.WriteLine("Action definition aborted")
                    End If
                Case "clear"
                    SyncLock Triggers
                        Triggers.Clear()
                    End SyncLock
                    Input.DefinitionListCleared()
                Case "quit"
                    Input.UnloadPlugin()
                    Exit Do
            End Select
        Loop
    End Sub

End Module
