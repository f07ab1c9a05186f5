Namespace SyveLor

    ''' <summary>
    ''' All fields are public and writable so that a loaded language file can overwrite any of them.
    ''' Fields that are not overwritten keep the English text.
    ''' </summary>
    Public Class clsGlobalTextStrings

        '' This class contains all the translatable strings that may be used in WhosOn Agent.
        '' Where the word %VALUE% is shown this will be replaced with a specific name, as appropriate.
        '' Initially this constructor fills the strings with an English translation, but if a language file is 
        '' loaded then the locale specific version will be loaded over the top, leaving default as appropraite

        '' Core globals (used by the assembly)
        Public AppName As String = "WhosOn"
        Public TransferredTo As String = "Transferred to"
        Public TransferredToAll As String = "Transferred to all"
        Public TransferredUnable As String = "Unable to transfer"
        Public RequestedMonitor As String = "Requested moderator montoring of this chat session."
        Public UnableToSendUserNotConnected As String = "Unable to send message. The user is no longer connected."
        Public ErrorNoServer As String = "No server specified"
        Public ErrorNoUserName As String = "No username specified"
        Public ErrorNoAuthString As String = "No authentication string specified"
        Public ErrorNoDisplayName As String = "No display name specified"
        Public ErrorInvalidServerAddress As String = "Invalid server address"

        '' CoreApp globals (used by the application not assembly))
        '' Interface terms
        Public Invisible As String = "Invisible"
        Public Connected As String = "Connected"
        Public NotConnected As String = "Not connected"
        Public UploadedFile As String = "Uploaded file"
        ''' <summary>
        ''' This text needs all three values. ReplaceValues leaves %VALUE2% or %VALUE3% in the text
        ''' if that value is passed empty.
        ''' </summary>
        Public MonitorRequest As String = "%VALUE% requests that you monitor %VALUE2% on %VALUE3%"
        Public MissedChatWith As String = "Missed chat with %VALUE% on %VALUE2%"
        Public CallBackWith As String = "%VALUE% On %VALUE2% has requested a call back"

        '' Elapsed time
        Public Seconds As String = "Seconds"
        Public Sec As String = "Sec"
        Public Secs As String = "Secs"
        Public Mins As String = "Mins"
        Public Min As String = "Min"
        Public Days As String = "Days"
        Public Day As String = "Day"
        Public Hours As String = "Hours"
        Public Hour As String = "Hour"
        Public AndS As String = "And"
        Public OnS As String = "On"

        '' Chat status
        Public ChatWith As String = "Chat with %VALUE%"
        Public ChattingTo As String = "Chatting to %VALUE%"
        Public Monitoring As String = "Monitoring"
        Public MonitoredBy As String = "Monitored by %VALUE%"
        Public Closed As String = "Closed"
        Public ClosedAt As String = "Closed at"
        Public ChattedFor As String = "Chatted for"
        Public Chatting As String = "Chatting"
        Public Waiting As String = "Waiting"
        Public Missed As String = "Missed"
        Public Invited As String = "Invited"
        Public Prospect As String = "Prospect"
        Public Customer As String = "Customer"
        Public MissedAt As String = "Missed at"
        Public Typing As String = "Typing"
        Public AutoAccept As String = "Auto accept"
        Public Queued As String = "Queued"
        Public NotTaken As String = "Not taken"

        ''User status 'Returning' is replaced with "Returning for x visits"
        Public NewVisitor As String = "New"
        Public Visitors As String = "Visitors"
        Public Visitor As String = "Visitor"
        ''' <summary>
        ''' The code here shows no visit count. The text is only the word itself.
        ''' </summary>
        Public Returning As String = "Returning"

        ''Other
        Public HasLeftTheConversation As String = "%VALUE% has left the conversation"
        Public ChatAquiredFrom As String = "Chat aquired from %VALUE%"
        Public Today As String = "Today"
        Public Yesterday As String = "Yesterday"

        '' Canned Responses
        Public CannedResponses As String = "Canned Responses"
        Public MyCannedResponses As String = "My Canned Responses"

        '' F-Mail
        Public PleaseFindAttached As String = "Please find attached"

        '' Status
        Public WaitingForWrapUp As String = "Waiting For Wrap Up"
        Public StatusOnline As String = "Online"
        Public StatusBusy As String = "Busy"
        Public StatusBRB As String = "Be Right Back"
        Public StatusAway As String = "Away"
        Public StatusOffline As String = "Offline"
        Public AvgWait As String = "Avg Wait"
        Public PendingMissed As String = "There are %VALUE% pending missed chats"

        '' Call How Can I Help
        Public CallWaiting As String = "Waiting For Callback"
        Public CallStarted As String = "Call started"
        Public CallAnswered As String = "Call answered"
        Public CallFailed As String = "Call failed"
        Public CallCompleted As String = "Call completed"
        Public CallBack As String = "Call Back"

        ' File Review
        Public Item As String = "Item"
        Public Items As String = "Items"

        ''' <summary>
        ''' Matching is case-insensitive (CompareMethod.Text), so %value% is replaced too. %VALUE%
        ''' never matches inside %VALUE2% or %VALUE3%, because the digit sits before the closing %.
        ''' So the order of the three replacements does not matter. For example, MissedChatWith with
        ''' ("Visitor 1", "Today") gives "Missed chat with Visitor 1 on Today".
        ''' </summary>
        Public Function ReplaceValues(ByVal Text As String, ByVal Value1 As String, Optional ByVal Value2 As String = "", Optional ByVal Value3 As String = "") As String
            Try
                '' Replace with the current language strings
                Dim NewString As String = Replace(Text, "%VALUE%", Value1, , , CompareMethod.Text)
                ' An empty Value2 or Value3 leaves its placeholder in the text. A Nothing value
                ' throws on .Length and reaches the Catch.
                If Value2.Length > 0 Then NewString = Replace(NewString, "%VALUE2%", Value2, , , CompareMethod.Text)
                If Value3.Length > 0 Then NewString = Replace(NewString, "%VALUE3%", Value3, , , CompareMethod.Text)
                Return NewString
            Catch ex As Exception
                ' On any failure the untouched template is returned, with no partial
                ' substitutions.
                Return Text
            End Try
        End Function

    End Class

End Namespace
