Option Compare Text

Imports System.Timers

Namespace SyveLor
Partial Public Class clsServer

    ' Requests sent to the server, and handlers that the other pieces of clsServer call.
    ' @GETCANNEDRESPONSES and @GETDS are answered by @CANNEDRESPONSES and @DS (read in
    ' HandleMessage), and RequestReport's @RUNREPORT, with the XML that clsUserReport.ExecuteXML
    ' builds, by @REPORTRESULTS.

    ''' <summary>
    ''' Asks the server for the canned responses; they arrive as @CANNEDRESPONSES.
    ''' </summary>
    Public Sub GetCannedResponses()
        Try
            SendMessage("@GETCANNEDRESPONSES")
        Catch ex As Exception
            SystemError("clsServer.GetCannedResponses", "")
        End Try
    End Sub

    ''' <summary>
    ''' The server refused a chat this operator tried to take, because another operator already
    ''' talks to the visitor. It is told as an error, not as an ordinary message.
    ''' </summary>
    Private Sub ChattingAlreadyError(Message As String)
        Try
            SystemErrorLast = Message
            PostErrorMessage(Message)
        Catch ex As Exception
            SystemError("clsServer.ChattingAlreadyError", "")
        End Try
    End Sub

    ''' <summary>
    ''' Once a site's details are in, asks for its totals of today unless they came with the
    ''' details (the XML form carries them). They arrive as @DS.
    ''' </summary>
    Private Sub GetDaySummary(ThisSite As clsSite)
        Try
            If ThisSite.DaySummaryReceived Then Exit Sub
            SendMessage("@GETDS:" & ThisSite.SiteKey)
        Catch ex As Exception
            SystemError("clsServer.GetDaySummary", "")
        End Try
    End Sub

    ''' <summary>
    ''' @CHATSEARCH, the server's own answer to a chat search (the web service's
    ''' ChatSearchCompressed answers the same search). Header starts with the site key; Text holds
    ''' the chats found as previous-chat rows separated by Chr(27), as @CHATS does, or "Error:" and
    ''' the reason. The rows replace the site's ChatSearchResults, numbered in the order they came.
    ''' </summary>
    Private Sub UpdateChatSearchResults(Header As String, Text As String)
        Try
            Dim ThisSite As clsSite = Sites(Header.Split(":"c)(0))
            If ThisSite Is Nothing Then Exit Sub
            ThisSite.ChatSearchResults.Clear()
            ThisSite.ChatSearchLastError = ""
            If Mid(Text, 1, 6) = "Error:" Then
                ThisSite.ChatSearchLastError = Mid(Text, 7)
            Else
                ' A list of its own parses the rows, so the site's previous chats are left alone.
                Dim Found As New dctPreviousChats
                For Each Row As String In Text.Split(vbEsc)
                    Dim FoundChat As clsPreviousChat = Found.UpdateSingle(ThisSite, Row)
                    If FoundChat IsNot Nothing Then
                        FoundChat.IsFromSearch = True
                        FoundChat.IsFromSearchTerm = ThisSite.ChatSearchLastSearchTerm
                        FoundChat.IndexNumber = ThisSite.ChatSearchResults.Count + 1
                        ThisSite.ChatSearchResults.Add(FoundChat)
                    End If
                Next
            End If
            ThisSite.ChatSearchRunning = False
            PostChatSearchReceived(ThisSite)
        Catch ex As Exception
            SystemError("clsServer.UpdateChatSearchResults", "")
        End Try
    End Sub

    ''' <summary>
    ''' The user images timer, started by a user list from a server before 1.9: fetches the
    ''' operators' photos once, through the web service where the server has one (1.8).
    ''' </summary>
    Private Sub GetuserImagesThreadStart(sender As Object, e As ElapsedEventArgs)
        Try
            GetUserImagesTimer.Stop()
            UpdateUserImagesViaWebServices()
        Catch ex As Exception
            SystemError("clsServer.GetuserImagesThreadStart", "")
        End Try
    End Sub

    ''' <summary>
    ''' Asks the server to run a report for the site, dates and text set in its Execute* fields
    ''' (ExecuteXML, @RUNREPORT); the results arrive as @REPORTRESULTS, whose header repeats that
    ''' XML, and are raised as ReportReceived.
    ''' </summary>
    Public Function RequestReport(ThisReport As clsUserReport) As Boolean
        Try
            If ThisReport Is Nothing Then Return False
            ThisReport.RequestingData = True
            Return SendMessage("@RUNREPORT:" & ThisReport.ExecuteXML)
        Catch ex As Exception
            SystemError("clsServer.RequestReport", "")
            Return False
        End Try
    End Function

End Class
End Namespace
