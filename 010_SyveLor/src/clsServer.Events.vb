Imports SyveLor.DataObjects
Imports SyveLor.Data
Imports SyveLor.Utilities

Namespace SyveLor
    Partial Public Class clsServer

        ''' <summary>
        ''' Server log history received when first connected - may contain markup
        ''' received from server is already HTML encoded (XML encoded on server to allow passage through XML packet for initial event)
        ''' </summary>
        Public Event ServerLogInitialReceived As EventHandler(Of String)

        Public Event ServerCustomCommandResponse As EventHandler(Of String)

        ''' <summary>
        ''' Event to indicate News items have been updated force full reload
        ''' </summary>
        Public Event NewsUpdated As EventHandler

        ''' <summary>
        ''' Event to indicate a Site has been updated
        ''' </summary>
        Public Event SiteUpdated As EventHandler(Of clsSite)

        ''' <summary>
        ''' Event to indicate there have been changes to the connected user list - force full reload
        ''' </summary>
        Public Event ConnectedUsersUpdated As EventHandler
        ''' <summary>
        ''' Carries only the changed connected user, unlike ConnectedUsersUpdated, which passes no
        ''' data and asks for a full reload.
        ''' </summary>
        Public Event ConnectedUserUpdated As EventHandler(Of clsConnectedUser)
        ''' <summary>
        ''' Removal passes only a String, not the connected user object, so handlers must find the
        ''' entry in their own list.
        ''' </summary>
        Public Event ConnectedUserRemoved As EventHandler(Of String)

        ''' <summary>
        ''' Event to indicate there have been changes to the list of chatting visitors - force full reload
        ''' </summary>
        Public Event ChattingVisitorsUpdated As EventHandler

        ''' <summary>
        ''' Event to indicate there is have been MissedChats updates - invoke full reload
        ''' </summary>
        Public Event MissedChatsUpdated As EventHandler
        ''' <summary>
        ''' Carries one missed chat, unlike MissedChatsUpdated, which asks for a full reload.
        ''' </summary>
        Public Event MissedChatUpdated As EventHandler(Of clsChatMissed)
        Public Event MissedChatRemoved As EventHandler(Of String)

        ''' <summary>
        ''' Event to indicate there have been changes to the current user list - invoke full reload
        ''' </summary>
        Public Event UsersUpdated As EventHandler
        Public Event UserUpdated As EventHandler(Of clsUser)

        ''' <summary>
        ''' Passes no data, so handlers must read the current user's details again themselves.
        ''' </summary>
        Public Event MyUserUpdated As EventHandler

        Public Event AllSitesUpdated As EventHandler

        Public Event VisitorInitialListUpdated As EventHandler
        Public Event VisitorUpdated As EventHandler(Of clsVisitor)
        ''' <summary>
        ''' Delivers several visitors in one raise instead of one VisitorUpdated per visitor.
        ''' </summary>
        Public Event VisitorBatchUpdated As EventHandler(Of List(Of clsVisitor))
        Public Event VisitorDetailUpdated As EventHandler(Of clsVisitor) 'Raised by Visitor detail request
        Public Event VisitListDetailUpdated As EventHandler(Of clsVisitList) 'Raised by VisitorTrail request

        Public Event VisitorRemoved As EventHandler(Of clsVisitorRemovedInfo)
        ''' <summary>
        ''' Batch form of VisitorRemoved, with one removal info per visitor.
        ''' </summary>
        Public Event VisitorBatchRemoved As EventHandler(Of List(Of clsVisitorRemovedInfo))

        ''' <summary>
        ''' The user's own new status arrives as an Integer.
        ''' </summary>
        Public Event MyStatusChanged As EventHandler(Of Integer)
        Public Event Notification As EventHandler(Of clsEventNotification)
        Public Event ChatRequest As EventHandler(Of clsEventChatRequest)
        Public Event ChatTypingStatusChanged As EventHandler(Of clsChattingVisitor)
    End Class
End Namespace
