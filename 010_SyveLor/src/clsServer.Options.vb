Option Compare Text

Imports System.Collections.Generic
Imports System.Web
Imports System.Timers
Imports Newtonsoft
Imports System.Text.RegularExpressions.Regex
Imports System.Security.Cryptography.X509Certificates
Imports System.Net.Security

Imports nsoftware.IPWorks
Imports nsoftware.IPWorksWS
Imports System.ComponentModel

Namespace SyveLor
Partial Public Class clsServer

#Region " Properties "

    ' Holds a collection of WhosOn sites which have been received and parsed from the server

    ' Holds a collection of missed chats

    ' Holds the licence information returned by the server

    ' Represents my own user account

    ' Stores the correct text for the users language selection

    ' The protocol packet to handle the connection logic

    ' If true the server object and all clients will receive events from the WhosOn
    ' server, if false they will not.
    Public Property VisitorEventsEnabled() As Boolean
        Get
            Return blnVisitorEventsEnabled
        End Get
        Set(ByVal value As Boolean)
            ' The flag is stored even while disconnected, but @STARTEVENTS or @STOPEVENTS is sent
            ' only when connected and the value actually changes. Setting the same value twice
            ' sends nothing.
            If Me.IsConnected Then
                If value Then
                    If Not blnVisitorEventsEnabled Then
                        SendMessage("@STARTEVENTS")
                    End If
                Else ' Disable events - only if they are already activated
                    If blnVisitorEventsEnabled Then
                        SendMessage("@STOPEVENTS")
                    End If
                End If
            End If
            blnVisitorEventsEnabled = value
        End Set
    End Property

    ' When TRUE the operator canned responses are retreived for the response panel
    ' when in chats 
    Public Property GetCannedResponsesAfterLoginEnabled As Boolean
        Get
            Return blnGetCannedResponses
        End Get
        Set(value As Boolean)
            blnGetCannedResponses = value
        End Set
    End Property

    ' When TRUE, user photos are requested after they are parsed out of the
    ' user list and copied to the global user list
    Public Property GetUserPhotosAfterLoginEnabled As Boolean
        Get
            Return blnGetUserPhotos
        End Get
        Set(value As Boolean)
            blnGetUserPhotos = value
        End Set
    End Property

    ' Used to determine of the internal events should try to call back to whatever
    ' control is hosting this client.  Normally the host will call back to this object
    ' so setting this to true would clear any events that are heading to the host 
    Public Property UseSynchronizationContext As Boolean
        Get
            Return blnSyncEvents
        End Get
        Set(value As Boolean)
            blnSyncEvents = value
        End Set
    End Property

    ' When true, the events from the WhosOn protocol component will NOT be treated
    ' to automtically merge duplicate chatlines into one.  This is only used in the 
    ' case of showing or storing absolute chat transcripts
    Public Property DisableChatLineAutoMerge As Boolean
        Get
            Return blnDisableChatLineMerge
        End Get
        Set(ByVal value As Boolean)
            blnDisableChatLineMerge = value
        End Set
    End Property

    Public Property ClientCommandDebugLogEnabled As Boolean
        Get
            If (IPPort IsNot Nothing) Then
                Return IPPort.DebugLogEnabled
            End If
            ' Returning Nothing from a Boolean property yields False. Without IPPort the setter
            ' does nothing.
            Return Nothing
        End Get
        Set(value As Boolean)
            If (IPPort IsNot Nothing) Then
                IPPort.DebugLogEnabled = value
            End If
        End Set
    End Property

#Region " Properties returning credentials "

    ' Login user name and password

#End Region

#End Region

#Region " Public Methods "

#Region " Operator Account Management "

    ' Queued
    ' Logged
    Public Function OperatorChangePassword(ByVal OldPassword As String, ByVal NewPassword As String) As Boolean
        Try
            ' Option Compare Text is on for this file, so this check ignores case. On a mismatch
            ' nothing is sent and the result is False.
            If Not (OldPassword = VelraRioServerPassword) Then
                Return False
            End If
            ' The server message is "@CHANGEPASSWORD:user:old:new", with the fields joined by
            ' colons.
            Return Me.SendMessage("@CHANGEPASSWORD:" & Me.VelraRioServerUserName & ":" & OldPassword & ":" & NewPassword)

        Catch ex As Exception
            SystemError("clsServer.OperatorChangePassword", "")
            Return False
        End Try
    End Function

    ' Queued
    ' Logged
    Public Function OperatorSetOptions(ByVal Data As String) As Boolean
        Try
            ' If ServerLicence is Nothing, this throws, is logged, and returns False. False is
            ' also returned when the licence lacks SendClientOptions.
            If (Me.ServerLicence.Capabilities.SendClientOptions) Then
                Return Me.SendMessage("@CLIENTOPTIONS:" & Data)
            End If
            Return False
        Catch ex As Exception
            SystemError("clsServer.OperatorSetOptions", "")
            Return False
        End Try
    End Function

#End Region

#Region " Extend String methods to each language "

    ' Simply returns the language name for the passed two letter code
    Default Public ReadOnly Property LanguageName(ByVal Code As String) As String
        Get
            Return LanguageNameFromCode(Code)
        End Get
    End Property

#End Region

#End Region

#Region " Private Methods "

    ' Property is used to allow for Teleworker mode and Flash Window calculations
    Public ReadOnly Property WindowTitle As String
        Get
            Try
                ' If IPPort is Nothing, this throws and the catch returns the plain AppTitle.
                If Me.IPPort.IsConnected Then
                    If Me.MyConnectedUser IsNot Nothing Then
                        ' IIf evaluates both branches, so TextStrings.Invisible is read even for a
                        ' visible user. A Nothing there falls to the catch and returns the plain
                        ' AppTitle. Example: "Ann (Online) (Invisible) | AppTitle". When visible,
                        ' two spaces come before the "|".
                        Return Me.MyConnectedUser.MyName & " (" & Me.MyConnectedUser.MyStatusText & ") " & IIf(Me.MyConnectedUser.Rights.Invisible, "(" & Me.TextStrings.Invisible & ")", "").ToString & " | " & AppTitle
                    Else
                        Return Globals.AppTitle
                    End If
                Else
                    ' If TextStrings is Nothing, this also ends in the catch, which drops the
                    ' not-connected suffix.
                    Return Globals.AppTitle & " (" & Me.TextStrings.NotConnected & ")"
                End If
            Catch
                Return Globals.AppTitle
            End Try
        End Get
    End Property

    Public Sub MarkAsProspect(ByRef ForVisitor As clsVisitor, ByVal ProspectIndex As Integer)
        Try
            If ForVisitor IsNot Nothing Then
                ' The message format is "@SETPROSPECT:sitekey:ip:username:index:0". A Nothing
                ' ForVisitor sends nothing.
                SendMessage("@SETPROSPECT:" & ForVisitor.Site.SiteKey & ":" & ForVisitor.IP & ":" & ForVisitor.UserName & ":" & ProspectIndex.ToString & ":0")
            End If
        Catch
            SystemError("clsServer.MarkAsProspect", "")
        End Try
    End Sub

    Private Sub SendDirtySites()
        Try
            '-------------------------------------------------------------------------------
            'Scan and broadcast CHANGED site objects to listening clients
            '-------------------------------------------------------------------------------
            Dim blnStillReceiving As Boolean
            ' Dirty sites whose detail has not arrived are not posted, and they hold back startup.
            ' With an empty Sites dictionary, blnStillReceiving stays False and startup proceeds
            ' at once.
            For Each KeyVal As KeyValuePair(Of String, clsSite) In Me.Sites.Dictionary
                If KeyVal.Value.ISDirty Then
                    If Not KeyVal.Value.DetailReceived Then
                        blnStillReceiving = True
                    Else ' if sitedetail has been received, so post the site details
                        Me.PostSiteUpdated(KeyVal.Value)
                    End If
                End If
            Next KeyVal
            '---------------------------------------------------------------------------------
            ' If we are finished receiving the sites and this is the first time to run
            ' this, then see to it that we get the visitors and the operator list.
            '---------------------------------------------------------------------------------
            If blnStillReceiving = False Then
                ' The startup requests are sent once, on the first call where no dirty site is
                ' still waiting for its detail.
                If blnStartupComplete = False Then
                    '-----------------------------------------------------------------------------
                    ' This is the first time, so we need to get all current visitors
                    ' we have all the sites, so now get all the current visitors
                    '------------------------------------------------------------------------------
                    If Not FocusOnChats Then
                        If blnVisitorEventsEnabled Then
                            SendMessage("@GET")
                        End If
                    Else
                        '------------------------------------------------------------------------------
                        ' We do not wish to get visitor info, so just turn on events here
                        ' and continue on without waiting for a GET.
                        '------------------------------------------------------------------------------
                        If Not blnNoEvents Then
                            ' Start sending me events 
                            If blnVisitorEventsEnabled Then
                                SendMessage("@STARTEVENTS")
                            End If
                            ' Get the user list if allowed to do that, otherwise get an abbreviated list
                            If Me.MyConnectedUser.Rights.SuperAdmin Or Me.MyConnectedUser.IsBot Then
                                SendMessage("@GETUSERS")
                            Else
                                ' Servers without Version18 get no user list request from this
                                ' branch.
                                If Me.Capabilities.Version18 Then
                                    SendMessage("@GETUSERSLIST")
                                End If
                            End If
                        Else ' No events
                            If Me.MyConnectedUser.IsBot Then
                                SendMessage("@GETUSERS")
                            End If
                        End If
                    End If
                    '--------------------------------------------------------------------------------
                    ' Finished startup only happens once
                    '--------------------------------------------------------------------------------
                    blnStartupComplete = True
                    ' fire client updated which is a signal to do the last gui operations before displaying
                    Me.PostAllSitesUpdated()
                    ' This runs after blnStartupComplete is set, so a failure here does not repeat
                    ' startup.
                    If MissedChats.Count > 0 Then PostMissedChatsUpdated(True) ' redisplay missed chats
                End If
            End If
        Catch
            Globals.SystemError("clsServer.SendDirtySites", "")
        End Try
    End Sub

    ' Request Site details for all sites for which we have not received it yet
    Private Sub GetSiteDetails()
        Try
            ' Every site still lacking detail is requested again on each call, so repeated calls
            ' resend requests for the same sites.
            For Each KeyVal As KeyValuePair(Of String, clsSite) In Me.Sites.Dictionary
                If Not KeyVal.Value.DetailReceived Then
                    ' Servers with Version19 get the XML form of the site detail request.
                    If Me.Capabilities.Version19 Then
                        SendMessage("@GETSDXML:" + KeyVal.Value.SiteKey)
                    Else
                        SendMessage("@GETSD:" + KeyVal.Value.SiteKey)
                    End If
                End If
            Next KeyVal
        Catch
            SystemError("clsServer.GetSiteDetails", "")
        End Try
    End Sub

#End Region

End Class
End Namespace
