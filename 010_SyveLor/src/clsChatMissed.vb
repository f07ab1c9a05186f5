' Holds one missed chat request as received from the server: visitor details, contact fields,
' callback request and any agent response. It also holds a linked clsPreviousChat, which the
' ChatUID and Site setters keep in step with this object. Most display properties compute their
' text on each read from the raw fields, using the site's current time when Site is set and the
' local clock otherwise, so results change as time passes without any refresh call. Location packs
' country, city and organisation into one string, and its setter splits such a string back into
' the three fields. Site must be assigned before the wait, callback, site name and CRM properties
' give results; until then they return empty, zero or False.
Namespace SyveLor
Public Class clsChatMissed
    Inherits Object
    ''' <summary>
    ''' Created in the constructor and kept in step with ChatUID and Site by their setters; CRMURL
    ''' reads its chat visit detail for the company name.
    ''' </summary>
    Public PreviousChat As clsPreviousChat
    Public SiteKey As Integer
    Public VisitorName As String = ""
    Public VisitorIPAddress As String = ""
    Public VisitorUserName As String = ""
    Public VisitorVisitNo As Integer
    Public VisitorDNS As String = ""
    Public Domain As String = ""
    Public Department As String = ""
    Public Language As String = ""
    Public Translation As Boolean
    Public WantsSkills As String = ""
    ''' <summary>
    ''' When the chat was requested; WaitingForSeconds, WaitingForDuration, DateHeading and
    ''' RequestedTime all measure from this value.
    ''' </summary>
    Public Dated As Date
    ''' <summary>
    ''' Taken as received from the server, unlike WaitingForSeconds, which is recalculated from
    ''' Dated on each read.
    ''' </summary>
    Public WaitedForSeconds As Integer
    Public EmailAddress As String = ""
    Public PhoneNumber As String = ""
    Public MessageDigest As String = ""
    Public MessageText As String = ""
    ''' <summary>
    ''' When True the chat counts as handled: the collection's waiting counts skip it, and its
    ''' Update marks it notified.
    ''' </summary>
    Public ResponseStarted As Boolean
    ''' <summary>
    ''' Username of the agent who began responding; the display name is kept separately and falls
    ''' back to this value.
    ''' </summary>
    Private strResponseStartedBy As String = ""
    Private strResponseStartedByName As String = ""
    ''' <summary>
    ''' Lines typed in response; ResponseLinesForServer serialises the non-local ones.
    ''' </summary>
    Public ResponseLines As List(Of clsChatLine)
    ''' <summary>
    ''' False means a notification about this chat is still due; the missed-chat collection sets and
    ''' clears it as responses and callbacks change.
    ''' </summary>
    Public NotificationSent As Boolean

    Public CountryName As String = ""
    Public City As String = ""
    Public OrganisationName As String = ""
    Public SurveyFields As List(Of clsSurveyResult)

    Private strChatUID As String = ""
    Private cSite As clsSite

    ''' <summary>
    ''' Creates the lists and PreviousChat up front, so the ChatUID and Site setters, which write
    ''' through to PreviousChat, can run straight after construction.
    ''' </summary>
    Public Sub New()
        On Error Resume Next
        SurveyFields = New List(Of clsSurveyResult)
        PreviousChat = New clsPreviousChat
        ResponseLines = New List(Of clsChatLine)
    End Sub

    Public Property ResponseStartedBy As String
        Get
            Return strResponseStartedBy
        End Get
        Set(value As String)
            ' An empty value also clears the display name, so a name cannot outlive the username
            ' it belonged to.
            If value.Length > 0 Then
                strResponseStartedBy = value
            Else
                strResponseStartedBy = ""
                strResponseStartedByName = ""
            End If
        End Set
    End Property

    Public Property ResponseStartedByName As String
        Get
            ' Falls back to the username when no full name has been resolved.
            If strResponseStartedByName.Length > 0 Then
                Return strResponseStartedByName
            Else
                Return strResponseStartedBy
            End If
        End Get
        Set(value As String)
            strResponseStartedByName = value
        End Set
    End Property

    ''' <summary>
    ''' Builds the reply text for the server. Each non-local line is appended with an Esc separator:
    ''' links as a link element carrying URL and name, and plain lines only when their text is
    ''' non-empty.
    ''' </summary>
    Public ReadOnly Property ResponseLinesForServer As String
        Get
            Try
                Dim strReply As String = ""
                For Each ThisChatLine As clsChatLine In ResponseLines
                    If Not ThisChatLine.IsLocal Then
                        If ThisChatLine.IsLink Then
                            strReply &= "<link><url>" & ThisChatLine.FileURL & "</url><name>" & ThisChatLine.Text & "</name></link>" & vbEsc
                        Else
                            If ThisChatLine.Text.Length > 0 Then
                                strReply &= ThisChatLine.Text & vbEsc
                            End If
                        End If
                    End If
                Next
                ' Drops the trailing Esc, so lines Hi and Bye give Hi<Esc>Bye<Esc>, which becomes
                ' Hi<Esc>Bye. Any error yields an empty string.
                If strReply.Length > 0 Then
                    strReply = Mid(strReply, 1, strReply.Length - 1)
                End If
                Return strReply
            Catch
                Return ""
            End Try
        End Get
    End Property

    Public Property ChatUID As String
        Get
            Return strChatUID
        End Get
        Set(value As String)
            ' Mirrors the UID into PreviousChat so both objects identify the same chat.
            strChatUID = value
            PreviousChat.ChatUID = value
        End Set
    End Property

    Public Property Site As clsSite
        Get
            Return cSite
        End Get
        Set(value As clsSite)
            ' Mirrors the site into PreviousChat for the same reason as ChatUID.
            cSite = value
            PreviousChat.Site = value
        End Set
    End Property

    ''' <summary>
    ''' Joins department and skills with a dash, so Sales and French give Sales - French; either one
    ''' alone is returned unchanged.
    ''' </summary>
    Public ReadOnly Property DepartmentAndSkills() As String
        Get
            Try
                Dim strReply As String = Department
                If WantsSkills.Length > 0 Then
                    If strReply.Length > 0 Then
                        strReply &= " - "
                    End If
                    strReply &= WantsSkills
                End If
                Return strReply
            Catch
                Return Department
            End Try
        End Get
    End Property

    Public ReadOnly Property CountryAndCity As String
        Get
            If CountryName.Length > 0 Then
                Return CountryName & IIf(City.Length > 0, " (" & City & ")", "").ToString
            Else
                Return ""
            End If
        End Get
    End Property

    Public Property Location As String
        Get
            ' Country with the city in brackets, then the organisation after a dash, e.g. France
            ' (Paris) - Org; empty when no country is known, whatever the city or organisation.
            If CountryName.Length > 0 Then
                Dim strReply As String = CountryName & IIf(City.Length > 0, " (" & City & ")", "").ToString
                If OrganisationName.Length > 0 Then
                    strReply &= " - " & OrganisationName
                End If
                Return strReply
            Else
                Return ""
            End If
        End Get
        Set(ByVal value As String)
            ' Three or more dash-separated parts set country, city and organisation, cutting the
            ' city before any bracket. For example, France - Paris (Centre) - Org gives city
            ' Paris, since the substring also drops the space before the bracket. Two parts set
            ' country and organisation and leave City unchanged. With no dash, or a dash only at
            ' the very start, the whole value becomes the country and the other two are cleared.
            ' Empty input changes nothing, and errors are swallowed.
            Try
                If value.Length > 0 Then
                    If value.IndexOf(" - ") > 0 Then
                        Dim myArray() As String = Split(value, " - ")
                        CountryName = myArray(0).Trim
                        If myArray.GetUpperBound(0) > 1 Then
                            City = myArray(1).Trim
                            OrganisationName = myArray(2).Trim
                            Dim intCharPos As Integer = City.IndexOf("(")
                            If intCharPos > 0 Then City = City.Substring(0, intCharPos - 1)
                        Else
                            OrganisationName = myArray(1).Trim
                        End If
                    Else
                        CountryName = value
                        City = ""
                        OrganisationName = ""
                    End If
                End If
            Catch
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Site name followed by department and skills in brackets, e.g. Shop (Sales - French); empty
    ''' until Site is set.
    ''' </summary>
    Public ReadOnly Property SiteName() As String
        Get
            If Not Site Is Nothing Then
                Return Site.SiteName & IIf(DepartmentAndSkills.Length > 0, " (" & DepartmentAndSkills & ")", "").ToString
            Else
                Return ""
            End If
        End Get
    End Property

    ''' <summary>
    ''' Time from the request until now on the site's clock, formatted by DurationFromSeconds.
    ''' </summary>
    Public ReadOnly Property WaitingForDuration() As String
        Get
            If Not Site Is Nothing Then
                Return DurationFromSeconds(DateDiff(DateInterval.Second, Dated, Site.SiteCurrentTime))
            Else
                Return ""
            End If
        End Get
    End Property

    ''' <summary>
    ''' For callbacks, shows the callback time in one of three forms. Today gives the time only. A
    ''' date after the one six days back, which includes later dates, gives weekday and time, so on
    ''' a Wednesday a Tuesday 14:30 callback shows Tue 14:30. Anything older gives day and month.
    ''' Without a callback it shows the request time.
    ''' </summary>
    Public ReadOnly Property RequestedTime() As String
        Get
            If WantsCallback Then
                Dim dteNow As Date
                If Not Site Is Nothing Then
                    dteNow = Site.SiteCurrentTime
                Else
                    dteNow = Now()
                End If
                If WantsCallbackOn.Date = dteNow.Date Then
                    Return WantsCallbackOn.ToLongTimeString
                ElseIf WantsCallbackOn.Date > dteNow.Date.AddDays(-6) Then
                    Return WantsCallbackOn.ToString("ddd HH:mm")
                Else
                    Return WantsCallbackOn.ToString("d, MMMM")
                End If
            Else
                Return Dated.ToShortTimeString
            End If
        End Get
    End Property

    Public ReadOnly Property WaitingForSeconds() As Integer
        Get
            If Not Site Is Nothing Then
                ' DateDiff's Long result is narrowed to Integer, and it is negative if Dated lies
                ' ahead of the site time.
                Return DateDiff(DateInterval.Second, Dated, Site.SiteCurrentTime)
            Else
                Return 0
            End If
        End Get
    End Property

    Public ReadOnly Property CallbackInMinutes() As Integer
        Get
            If Not Site Is Nothing Then
                ' Minutes from the site's current time to the callback time; negative once the
                ' callback is overdue.
                Return DateDiff(DateInterval.Minute, Site.SiteCurrentTime, WantsCallbackOn)
            Else
                Return 0
            End If
        End Get
    End Property

    ''' <summary>
    ''' Heading for grouping by request date: Today, Yesterday, or otherwise weekday and date,
    ''' adding the year only when it differs from the current one.
    ''' </summary>
    Public ReadOnly Property DateHeading() As String
        Get
            Dim dteNow As Date
            If Not Site Is Nothing Then
                dteNow = Site.SiteCurrentTime
            Else
                dteNow = Now()
            End If
            If Dated.Date = dteNow.Date Then
                Return TextStrings.Today
            ElseIf Dated.Date = dteNow.Date.AddDays(-1) Then
                Return TextStrings.Yesterday
            Else
                If Dated.Year = dteNow.Year Then
                    Return Dated.ToString("dddd, d MMMM")
                Else
                    Return Dated.ToString("dddd, d MMMM, yyyy")
                End If
            End If
        End Get
    End Property

    ''' <summary>
    ''' Same rules as DateHeading, applied to the callback date; a future date such as tomorrow gets
    ''' the full weekday-and-date form.
    ''' </summary>
    Public ReadOnly Property CallbackOnHeading() As String
        Get
            Dim dteNow As Date
            If Not Site Is Nothing Then
                dteNow = Site.SiteCurrentTime
            Else
                dteNow = Now()
            End If
            If WantsCallbackOn.Date = dteNow.Date Then
                Return TextStrings.Today
            ElseIf WantsCallbackOn.Date = dteNow.Date.AddDays(-1) Then
                Return TextStrings.Yesterday
            Else
                If WantsCallbackOn.Year = dteNow.Year Then
                    Return WantsCallbackOn.ToString("dddd, d MMMM")
                Else
                    Return WantsCallbackOn.ToString("dddd, d MMMM, yyyy")
                End If
            End If
        End Get
    End Property

    ''' <summary>
    ''' A callback is ready once the site clock reaches WantsCallbackOn; with no Site it is never
    ''' ready.
    ''' </summary>
    Public ReadOnly Property CallbackReady As Boolean
        Get
            If Not Site Is Nothing Then
                If WantsCallback And Site.SiteCurrentTime >= WantsCallbackOn Then
                    Return True
                Else
                    Return False
                End If
            Else
                Return False
            End If
        End Get
    End Property

    ''' <summary>
    ''' Case-insensitive match on visitor name, phone, email, country, city, site name (which
    ''' includes department and skills) and domain. An empty search text always matches, since
    ''' IndexOf of an empty string returns 0.
    ''' </summary>
    Public ReadOnly Property Contains(ByVal SearchText As String) As Boolean
        Get
            Try
                If VisitorName.IndexOf(SearchText, StringComparison.OrdinalIgnoreCase) <> -1 Then Return True
                If PhoneNumber.IndexOf(SearchText, StringComparison.OrdinalIgnoreCase) <> -1 Then Return True

                If EmailAddress.IndexOf(SearchText, StringComparison.OrdinalIgnoreCase) <> -1 Then Return True
                If CountryName.IndexOf(SearchText, StringComparison.OrdinalIgnoreCase) <> -1 Then Return True
                If City.IndexOf(SearchText, StringComparison.OrdinalIgnoreCase) <> -1 Then Return True
                If SiteName.IndexOf(SearchText, StringComparison.OrdinalIgnoreCase) <> -1 Then Return True
                If Domain.IndexOf(SearchText, StringComparison.OrdinalIgnoreCase) <> -1 Then Return True
                Return False
            Catch ex As Exception
                SystemError("clsChatMissed.Contains", "")
                Return False
            End Try
        End Get
    End Property

    ''' <summary>
    ''' The company comes from the previous chat's visit detail when that has been loaded and is
    ''' empty otherwise; Site.CrmUrl builds the URL itself. No Site, or an error, gives an empty
    ''' string.
    ''' </summary>
    Public ReadOnly Property CRMURL As String
        Get
            Try
                If Site Is Nothing Then
                    Return ""
                Else
                    Dim ContactCompany As String = ""
                    If Not PreviousChat.Chat.ChatVisitDetail Is Nothing Then
                        ContactCompany = PreviousChat.Chat.ChatVisitDetail.ContactCompany
                    End If
                    Return Site.CrmUrl(ChatUID, VisitorName, EmailAddress, ContactCompany, PhoneNumber)
                End If
            Catch ex As Exception
                SystemError("clsChatMissed.CrmURL", "")
                Return ""
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Callback request fields, which the collection's Update fills only when the server has the
    ''' Version19 capability; CallbackReady, RequestedTime and the callback headings read them.
    ''' </summary>
    Public WantsCallback As Boolean
    Public WantsCallbackOn As Date
    Public CallbackStarted As Boolean
    Public CallbackStartedAt As Date

End Class
End Namespace
