' Stand-in for the host program's interface library: the structures, enums and info display that
' the TCP plug-in uses.

Public Structure StrucEvent
    Public PluginID As Integer
    Public EventID As Integer
    Public AdditionalInformation As String
    Public Description As String
    Public DontCompareAddInfo As Boolean

    Public Sub New(ByVal PluginID As Integer, ByVal EventID As Integer, ByVal AdditionalInformation As String, ByVal Description As String, ByVal DontCompareAddInfo As Boolean)
        Me.PluginID = PluginID
        Me.EventID = EventID
        Me.AdditionalInformation = AdditionalInformation
        Me.Description = Description
        Me.DontCompareAddInfo = DontCompareAddInfo
    End Sub
End Structure

Public Structure StrucAction
    Public ActionID As Integer
    Public AdditionalInformation As String
    Public Description As String
End Structure

Public Enum EnumPluginType
    Bidirekctional
End Enum

Public Enum EnumInfowichtigkeit
    LowImportance
    HighImportance
    MostImportance
    HighestImportance
End Enum

Public Module modInfo
    ''' <summary>
    ''' The host's info display: each line goes to the console.
    ''' </summary>
    Public Class Info
        Public Shared Sub Show(ByVal Importance As EnumInfowichtigkeit, ByVal Text As String)
            Console.WriteLine(Importance.ToString & ": " & Text)
        End Sub
    End Class
End Module
