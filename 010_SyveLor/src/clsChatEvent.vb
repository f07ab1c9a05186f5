' Maps each chat event to the command string sent to the server. The lookup table is built on
' first use and then shared.
Namespace SyveLor

    Public Class clsChatEvent

        Public Enum ChatEvent
            CobrowseSessionStart
            CobrowseSessionFinish
        End Enum

        Private Shared _ChatCommands As Dictionary(Of ChatEvent, String) = Nothing
        Private Shared ReadOnly Property ChatCommands() As Dictionary(Of ChatEvent, String)
            Get
                ' Once the table has been built, later reads return the same instance.
                If _ChatCommands IsNot Nothing Then
                    Return _ChatCommands
                End If
                _ChatCommands = New Dictionary(Of ChatEvent, String) From {
            {ChatEvent.CobrowseSessionStart, "COBROWSESTARTEVENT"},
            {ChatEvent.CobrowseSessionFinish, "COBROWSEENDEVENT"}
        }
                Return _ChatCommands
            End Get
        End Property

        Public Shared Function ServerCommand(ByVal ChatEvent As ChatEvent) As String
            Dim strRet As String = String.Empty
            ' If an event has no entry, TryGetValue overwrites strRet with Nothing, so the caller
            ' gets Nothing rather than the empty string.
            ChatCommands.TryGetValue(ChatEvent, strRet)
            Return strRet
        End Function
    End Class

End Namespace
