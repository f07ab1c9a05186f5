' Declares the events clsServer publishes about chats, visitors, previous chats, bot feedback,
' uploaded files, searches and reports. Only code inside clsServer, including its other partial
' files, can raise them with RaiseEvent, and handlers run on the raising thread.
Option Strict On

Imports Newtonsoft.Json.Linq
Imports Newtonsoft.Json

Imports System.Web.Script.Serialization

Namespace SyveLor
Partial Public Class clsServer

#Region "User & Visitor Events"

    ''' <summary>
    ''' Most chat events pass the affected clsChattingVisitor as the argument, so handlers read
    ''' state from that object.
    ''' </summary>
    Public Event ChatLineReceived As EventHandler(Of SyveLor.clsChattingVisitor)
    Public Event ChatOperatorPreviousLinesReceived As EventHandler(Of SyveLor.clsChattingVisitor)
    Public Event ChatUpdated As EventHandler(Of SyveLor.clsChattingVisitor)
    ''' <summary>
    ''' These two pass only a String, not a visitor object.
    ''' </summary>
    Public Event ChatUIDUpdated As EventHandler(Of String)
    Public Event ChatUIDDeleted As EventHandler(Of String)

    Public Event ChatSurveyUpdated As EventHandler(Of SyveLor.clsChattingVisitor)
    Public Event ChatVisitDetailUpdated As EventHandler(Of SyveLor.clsChattingVisitor)

    Public Event ChatAccepted As EventHandler(Of SyveLor.clsChattingVisitor)
    Public Event ChatMonitorAccepted As EventHandler(Of SyveLor.clsChattingVisitor)
    Public Event ChatPreviewUpdated As EventHandler(Of SyveLor.clsChattingVisitor)
    Public Event ChatUploadComplete As EventHandler(Of SyveLor.clsChattingVisitor)
    Public Event ChattingVisitorListeningUpdated As EventHandler(Of SyveLor.clsChattingVisitor)

    Public Event ChattingVisitorUpdated As EventHandler(Of SyveLor.clsChattingVisitor)

    ''' <summary>
    ''' Removal passes an Integer instead of the visitor object.
    ''' </summary>
    Public Event ChattingVisitorRemoved As EventHandler(Of Integer)

    ''' <summary>
    ''' Plain EventHandler, so handlers receive only the sender and EventArgs.
    ''' </summary>
    Public Event ChatCannedResponsesReceived As EventHandler

    Public Event ChatPreviousListReceived As EventHandler(Of SyveLor.clsSite)
    Public Event ChatPreviousListSingleReceived As EventHandler(Of SyveLor.clsPreviousChat)
    Public Event ChatPreviousReceived As EventHandler(Of SyveLor.clsPreviousChat)

    Public Event BotFeedback As EventHandler(Of SyveLor.clsBotFeedback)


    Public Event DocumentDownloaded As EventHandler(Of SyveLor.clsUserUploadedFile)
    Public Event DocumentUploaded As EventHandler(Of SyveLor.clsUserUploadedFile)

    Public Event ChatSearchReceived As EventHandler(Of SyveLor.clsSite)
    Public Event VisitListReceived As EventHandler(Of SyveLor.clsSite)

    Public Event ReportReceived As EventHandler(Of clsUserReportResultSet)

    Public Event ReadRecieved As EventHandler(Of String)

#End Region

End Class
End Namespace
