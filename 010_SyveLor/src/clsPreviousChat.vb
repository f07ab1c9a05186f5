' Keeps one past chat record as public fields, plus a clsChat that the constructor creates empty
' and that UpdateChatDetail and UpdateVisitDetail fill in later. Derived properties combine the
' record's own fields with the attached chat to give contact details, missed-chat status, display
' strings and a search match. ToText and ChatHTML build a transcript from the attached chat and
' the Site, so Site must be set and chat detail loaded before they give a full result. Records
' sort by StartDate through IComparable, and clsPreviousChatTicket holds ticket fields alongside.
Option Strict Off
Option Explicit On
Namespace SyveLor
''' <summary>
''' Implements IComparable, so List(Of clsPreviousChat).Sort orders records through CompareTo.
''' </summary>
Public Class clsPreviousChat
    Implements System.IComparable(Of clsPreviousChat)

    Public RowKey As String = ""
    Public DNS As String = ""
    Public CountryName As String = ""
    Public City As String = ""
    Public OrganisationName As String = ""
    Public VisitorName As String = ""
    Public VisitorVisitNumber As Integer
    Public ChatUID As String = ""
    Public WantsDept As String = ""
    Public TakenByUser As String = ""
    Public TakenByDept As String = ""
    ''' <summary>
    ''' CompareTo sorts on StartDate, and FromAndToDate treats Date.MinValue as not taken;
    ''' UpdateChatDetail overwrites both dates from the chat.
    ''' </summary>
    Public StartDate As Date
    Public EndDate As Date
    Public IsActive As Boolean
    Public WaitedForSeconds As Integer
    Public ChattedForSeconds As Integer
    Public Invited As Boolean
    Public Rating As Integer
    Public SentimentScore As Integer
    Public Language As String = ""
    Public MessageEmail As String = ""
    Public MessagePhone As String = ""
    Public MessageText As String = ""
    Public Skills As String = ""
    Public WrapUpValue As String = ""
    Public ChatDetailRequested As Boolean
    Public ChatDetailReceived As Boolean
    ''' <summary>
    ''' The constructor creates this, and ContactEmail, ContactTelephone, ToText and ChatHTML read
    ''' through it directly.
    ''' </summary>
    Public Chat As clsChat
    ''' <summary>
    ''' Must be set before TranscriptSubject, ToText or ChatHTML are read, because they use its name
    ''' and URL; CRMURL alone returns an empty string when it is missing.
    ''' </summary>
    Public Site As clsSite
    Public Ticket As clsPreviousChatTicket
    Public TranscriptURL As String = ""
    Public Summary As String = ""
    Public TagsValue As String = ""
    Public Tags As List(Of String)
    Public Channel As String = ""
    Public State As clsChattingVisitor.ChatState
    Public IndexNumber As Integer
    Public ContactCompany As String = ""
    Public ContactStreet As String = ""
    Public ContactCountry As String = ""
    Public ContactWeb As String = ""
    Public ContactName As String = ""
    Public Missed As Boolean
    Public MissedSeen As Boolean
    Public MissedWantsCallback As Boolean
    Public MissedWantsCallbackOn As Date
    Public MissedSeenByUserName As String = ""
    Public MissedChatResponse As String = ""
    Public MissedSeenByName As String = ""
    Public IsFromSearch As Boolean
    Public IsFromSearchTerm As String = ""

    ''' <summary>
    ''' Backing store for Data; nothing else in this class reads it.
    ''' </summary>
    Private strData As String = ""
    ''' <summary>
    ''' MissedChatHandled reads this only when neither TakenByUser nor MissedSeenByUserName is set.
    ''' </summary>
    Private blnMissedChatHandled As Boolean
    ''' <summary>
    ''' Explicit overrides set through ContactEmail and ContactTelephone; while they are empty, the
    ''' getters fall back to message and chat values.
    ''' </summary>
    Private strContactEmail As String = ""
    Private strContactPhone As String = ""

    Public PossiblePreviousChat As Boolean

    ''' <summary>
    ''' Returns the first non-empty value of the override, MessageEmail and the attached chat's
    ''' EmailAddress, so a MessageEmail wins over the chat's address. Setting an empty string
    ''' restores the fallback chain.
    ''' </summary>
    Public Property ContactEmail As String
        Get

            If strContactEmail.Length > 0 Then
                Return strContactEmail
            ElseIf Me.MessageEmail.Length > 0 Then
                Return Me.MessageEmail
            Else
                Return Me.Chat.EmailAddress
            End If

        End Get
        Set(value As String)
            strContactEmail = value
        End Set
    End Property

    ''' <summary>
    ''' Same fallback order as ContactEmail: the override, then MessagePhone, then the chat's
    ''' PhoneNumber.
    ''' </summary>
    Public Property ContactTelephone As String
        Get

            If strContactPhone.Length > 0 Then
                Return strContactPhone
            ElseIf Me.MessagePhone.Length > 0 Then
                Return Me.MessagePhone
            Else
                Return Me.Chat.PhoneNumber
            End If

        End Get
        Set(value As String)
            strContactPhone = value
        End Set
    End Property

    ''' <summary>
    ''' Prefers the resolved email; only an empty email falls through to the resolved phone, which
    ''' may itself be empty.
    ''' </summary>
    Public ReadOnly Property ContactEmailOrPhone As String
        Get

            Dim strEmailOrPhone As String

            strEmailOrPhone = ContactEmail
            If strEmailOrPhone.Length = 0 Then strEmailOrPhone = ContactTelephone

            Return strEmailOrPhone

        End Get
    End Property

    ''' <summary>
    ''' Reports handled once an operator took the chat or a seen-by user name is recorded. The
    ''' stored flag matters only when both are empty, and setting it to False cannot override those
    ''' names.
    ''' </summary>
    Public Property MissedChatHandled As Boolean
        Get

            If Me.TakenByUser.Length > 0 Or MissedSeenByUserName.Length > 0 Then
                Return True
            Else
                Return blnMissedChatHandled
            End If

        End Get
        Set(value As Boolean)
            blnMissedChatHandled = value
        End Set
    End Property

    ''' <summary>
    ''' True when nobody took the chat or it is flagged Missed, unless it was marked seen; e.g.
    ''' Missed=True with a non-empty TakenByUser and MissedSeen=False still gives True.
    ''' </summary>
    Public ReadOnly Property MissedChat As Boolean
        Get
            Return (Me.TakenByUser.Length = 0 Or Me.Missed) AndAlso Not Me.MissedSeen
        End Get
    End Property

    ''' <summary>
    ''' Each record starts with an empty clsChat flagged as a previous chat, which UpdateChatDetail
    ''' and UpdateVisitDetail fill in later.
    ''' </summary>
    Public Sub New()
        'This may reference a chat message, in which case we don't want to break stuff
        On Error Resume Next
        Me.Chat = New clsChat(Nothing, Nothing)
        Me.Chat.IsPrevious = True
    End Sub

    Public Property Data As String
        Get
            Return strData
        End Get
        Set(value As String)
            strData = value
        End Set
    End Property

    ''' <summary>
    ''' Default property, so record(name) tests, ignoring case, whether name is among the operators
    ''' in TakenByUser. It matches the whole field or any comma-separated entry compared without
    ''' trimming, so "a,b" matches "b" but "a, b" matches only " b".
    ''' </summary>
    Default Public ReadOnly Property ContainsTakenByName(Name As String) As Boolean
        Get

            Try

                ' An empty name returns False; a null one throws inside the Try and also ends as
                ' False.
                If Name.Length = 0 Then Return False
                Name = Name.ToLower

                If Me.TakenByUser.Length > 0 Then

                    If Me.TakenByUser.ToLower = Name Then Return True

                    If Me.TakenByUser.Contains(",") Then

                        Dim lstNames As List(Of String) = Me.TakenByUser.Split(",").ToList

                        For Each strName As String In lstNames
                            If strName.Length > 0 Then
                                If strName.ToLower = Name Then Return True
                            End If
                        Next

                    End If

                End If

                Return False

            Catch

                Return False

            End Try

        End Get
    End Property

    ''' <summary>
    ''' Case-insensitive prefix match of EnteredText against nine fields in turn, returning on the
    ''' first hit; e.g. "lon" matches a Summary starting "London" but not one that has it later. An
    ''' empty EnteredText matches every record.
    ''' </summary>
    Public ReadOnly Property Contains(EnteredText As String) As Boolean
        Get
            Dim intLength As Integer
            intLength = EnteredText.Length
            If intLength > 0 Then
                ' Fields shorter than the text are skipped because they cannot match; Mid(field,
                ' 1, n) is the field's first n characters.
                If VisitorName.Length >= intLength Then
                    If String.Equals(Mid(VisitorName, 1, intLength), EnteredText, StringComparison.OrdinalIgnoreCase) Then Return True
                End If
                If TakenByUser.Length >= intLength Then
                    If String.Equals(Mid(TakenByUser, 1, intLength), EnteredText, StringComparison.OrdinalIgnoreCase) Then Return True
                End If
                If TakenByDept.Length >= intLength Then
                    If String.Equals(Mid(TakenByDept, 1, intLength), EnteredText, StringComparison.OrdinalIgnoreCase) Then Return True
                End If
                If Skills.Length >= intLength Then
                    If String.Equals(Mid(Skills, 1, intLength), EnteredText, StringComparison.OrdinalIgnoreCase) Then Return True
                End If
                If CountryName.Length >= intLength Then
                    If String.Equals(Mid(CountryName, 1, intLength), EnteredText, StringComparison.OrdinalIgnoreCase) Then Return True
                End If
                ' These are the resolved properties, so values coming from MessageEmail,
                ' MessagePhone or the chat also match.
                If ContactEmail.Length >= intLength Then
                    If String.Equals(Mid(ContactEmail, 1, intLength), EnteredText, StringComparison.OrdinalIgnoreCase) Then Return True
                End If
                If ContactTelephone.Length >= intLength Then
                    If String.Equals(Mid(ContactTelephone, 1, intLength), EnteredText, StringComparison.OrdinalIgnoreCase) Then Return True
                End If
                If Summary.Length >= intLength Then
                    If String.Equals(Mid(Summary, 1, intLength), EnteredText, StringComparison.OrdinalIgnoreCase) Then Return True
                End If
                If WrapUpValue.Length >= intLength Then
                    If String.Equals(Mid(WrapUpValue, 1, intLength), EnteredText, StringComparison.OrdinalIgnoreCase) Then Return True
                End If
            Else
                Return True
            End If
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Fills the localized ChatWith template with the visitor name, then adds the operator when one
    ''' took the chat and the site name in both cases. A missed, unseen chat uses the MissedChatWith
    ''' template with visitor and site instead.
    ''' </summary>
    Public ReadOnly Property TranscriptSubject As String
        Get

            If Not Me.MissedChat Then

                If Me.TakenByUser.Length > 0 Then

                    Return Globals.TextStrings.ReplaceValues(Globals.TextStrings.ChatWith, Me.VisitorName, "", "") + " " + Globals.TextStrings.AndS + " " + Me.TakenByUser + " " + Globals.TextStrings.OnS + " " + Me.Site.SiteName

                Else

                    Return Globals.TextStrings.ReplaceValues(Globals.TextStrings.ChatWith, Me.VisitorName, "", "") + " " + Globals.TextStrings.OnS + " " + Me.Site.SiteName

                End If

            Else

                'Was a missed chat, but taken

                Return Globals.TextStrings.ReplaceValues(Globals.TextStrings.MissedChatWith, Me.VisitorName, Me.Site.SiteName, "")

            End If

        End Get
    End Property

    ''' <summary>
    ''' TranscriptSubject with the characters that file names cannot hold removed, so the result can
    ''' be used directly as a file name.
    ''' </summary>
    Public ReadOnly Property TranscriptFileName As String
        Get
            Return ExtensionMethods.RemoveInvalidFileNameChars(TranscriptSubject)
        End Get
    End Property

    ''' <summary>
    ''' Country with the city in brackets, e.g. "France (Paris)"; empty when there is no country,
    ''' even if City is set.
    ''' </summary>
    Public ReadOnly Property CountryAndCity As String
        Get
            If CountryName.Length > 0 Then
                Return CountryName & IIf(City.Length > 0, " (" & City & ")", "").ToString
            Else
                Return ""
            End If
        End Get
    End Property

    ''' <summary>
    ''' The getter extends the country-and-city text with " - Organisation", e.g. "France (Paris) -
    ''' Acme", and is empty without a country.
    ''' </summary>
    Public Property Location As String
        Get
            If CountryName.Length > 0 Then
                Dim strLocation As String = CountryName & IIf(City.Length > 0, " (" & City & ")", "").ToString
                If OrganisationName.Length > 0 Then strLocation = strLocation & " - " & OrganisationName
                Return strLocation
            Else
                Return ""
            End If
        End Get
        Set(value As String)
            ' Any parse exception is swallowed, leaving whichever fields had already been
            ' assigned.
            Try
                If value.Length > 0 Then
                    ' Parsing needs " - " after position 0. Text without it becomes CountryName
                    ' alone and clears City and OrganisationName, and an empty value changes
                    ' nothing.
                    If value.IndexOf(" - ") > 0 Then
                        Dim arrLocation() As String = Split(value, " - ")
                        CountryName = arrLocation(0).Trim
                        ' An upper bound above 1 means three or more parts: country, city,
                        ' organisation, with any bracketed suffix cut from the city. "France -
                        ' Paris (Centre) - Acme" gives City "Paris". Two parts set only country
                        ' and organisation and leave City as it was.
                        If arrLocation.GetUpperBound(0) > 1 Then
                            City = arrLocation(1).Trim
                            OrganisationName = arrLocation(2).Trim
                            Dim intBracket As Integer = City.IndexOf("(")
                            If intBracket > 0 Then City = City.Substring(0, intBracket - 1)
                        Else
                            OrganisationName = arrLocation(1).Trim
                        End If
                    Else
                        Me.CountryName = value
                        Me.City = ""
                        Me.OrganisationName = ""
                    End If
                End If
            Catch
                'Hmmm, something went wrong
            End Try
        End Set
    End Property

    ''' <summary>
    ''' e.g. "Sales (French)"; with no department it returns Skills alone, which may be empty.
    ''' </summary>
    Public ReadOnly Property DepartmentAndSkills As String
        Get
            If Me.TakenByDept.Length > 0 Then
                Return Me.TakenByDept & IIf(Me.Skills.Length > 0, " (" & Me.Skills & ")", "").ToString
            Else
                Return Me.Skills
            End If
        End Get
    End Property

    ''' <summary>
    ''' Zero or negative seconds give an empty string rather than a zero duration;
    ''' Globals.DurationFromSeconds does the formatting.
    ''' </summary>
    Public ReadOnly Property WaitedForDuration As String
        Get
            If Me.WaitedForSeconds > 0 Then
                Return Globals.DurationFromSeconds(Me.WaitedForSeconds)
            Else
                Return ""
            End If
        End Get
    End Property

    Public ReadOnly Property ChattedForDuration As String
        Get
            If Me.ChattedForSeconds > 0 Then
                Return Globals.DurationFromSeconds(Me.ChattedForSeconds)
            Else
                Return ""
            End If
        End Get
    End Property

    ''' <summary>
    ''' The value is assigned to the property name and returned when the getter ends. 09:15 to 09:40
    ''' gives "09:15 - 09:40" and an unset EndDate gives "09:15 - ". Equal dates, a missed chat or a
    ''' seen one give only the start time.
    ''' </summary>
    Public ReadOnly Property FromAndToDate As String
        Get
            If StartDate <> Date.MinValue Then
                If Not Me.MissedChat And Not Me.MissedSeen Then
                    If StartDate <> EndDate Then
                        FromAndToDate = StartDate.ToString("HH:mm") & " - "
                        If EndDate <> Date.MinValue Then
                            FromAndToDate = FromAndToDate & EndDate.ToString("HH:mm")
                        End If
                    Else
                        FromAndToDate = StartDate.ToString("HH:mm")
                    End If
                Else
                    FromAndToDate = StartDate.ToString("HH:mm")
                End If
            Else
                ' An unset StartDate shows the localized not-taken text instead of a time.
                Return Globals.TextStrings.NotTaken
            End If
        End Get
    End Property

    ''' <summary>
    ''' Builds the plain-text transcript: header lines labelled in the chat's language, non-internal
    ''' pre- and post-chat survey fields, notes, every chat line, then the wrap-up value. Email and
    ''' phone come from the chat itself, not from the resolved Contact properties.
    ''' </summary>
    Public ReadOnly Property ToText As String
        Get
            Try

                Dim txt As New Text.StringBuilder
                Dim strs As New clsChatHeaderTextStrings(Me.Chat.Language)
                txt.AppendLine(strs.Site & ": " & Me.Site.SiteName)
                txt.AppendLine(strs.Name & ": " & Me.VisitorName)
                If Me.Chat.EmailAddress.Length > 0 Then txt.AppendLine(strs.EmailAddress & ": " & Me.Chat.EmailAddress)
                If Me.Chat.PhoneNumber.Length > 0 Then txt.AppendLine(strs.PhoneNumber & ": " & Me.Chat.PhoneNumber)
                txt.AppendLine(strs.Location & ": " & Me.Location)
                txt.AppendLine(strs.ChattedTo & ": " & Me.TakenByUser)
                If Me.DepartmentAndSkills.Length > 0 Then txt.AppendLine(strs.Skill & ": " & Me.DepartmentAndSkills)
                txt.AppendLine(strs.Started & ": " & Me.StartDate.ToString("dddd") & ", " & Me.StartDate.ToLongDateString & " " & Me.StartDate.ToLongTimeString)
                txt.AppendLine(strs.Finished & ": " & Me.EndDate.ToString("dddd") & ", " & Me.EndDate.ToLongDateString & " " & Me.EndDate.ToLongTimeString)

                If Me.Chat.PreChatSurvey.Count > 0 Then
                    txt.AppendLine("")
                    For Each FieldResult As clsSurveyResult In Me.Chat.PreChatSurvey.Fields
                        If Not FieldResult.IsInternal Then
                            txt.AppendLine(FieldResult.FieldName & ": " & FieldResult.FieldValue)
                        End If
                    Next
                End If

                If Me.Chat.PostChatSurvey.Count > 0 Then
                    txt.AppendLine("")
                    For Each FieldResult As clsSurveyResult In Me.Chat.PostChatSurvey.Fields
                        If Not FieldResult.IsInternal Then
                            txt.AppendLine(FieldResult.FieldName & ": " & FieldResult.FieldValue)
                        End If
                    Next
                End If

                ' Notes that are the same as the left-message text are left out.
                If Me.Chat.Notes.Length > 0 And Not Me.Chat.Notes = Me.Chat.LeftMessageText Then
                    txt.AppendLine(Me.Chat.Notes)
                End If

                txt.AppendLine("")

                Dim intLengthForLines As Integer

                ' The longest of the visitor, operator and site names becomes the width passed to
                ' each LineAsText; lengths 5, 9 and 12 give 12.
                intLengthForLines = Me.VisitorName.Length
                If Me.TakenByUser.Length > intLengthForLines Then intLengthForLines = Me.TakenByUser.Length
                If Me.Site.SiteName.Length > intLengthForLines Then intLengthForLines = Me.Site.SiteName.Length

                For Each Chatline As clsChatLine In Me.Chat.ChatLines
                    txt.AppendLine(Chatline.LineAsText(strs, intLengthForLines))
                Next

                txt.AppendLine(Me.Chat.WrapUp.Value)

                Return txt.ToString

            Catch

                ' Any failure, including a missing Site, is logged under clsPreviousChat.ChatText
                ' and yields an empty string.
                Globals.SystemError("clsPreviousChat.ChatText", "")
                Return ""

            End Try
        End Get
    End Property

    ''' <summary>
    ''' Fills a template in which the header, surveys, notes and chat lines each replace a comment
    ''' placeholder. UseDivs switches every container between div and table markup, UseWebChartsURL
    ''' overrides the base URL for the logo and survey script, and HighlightWords marks words across
    ''' the finished page.
    ''' </summary>
    Public ReadOnly Property ChatHTML(Optional UseDivs As Boolean = False, Optional UseWebChartsURL As String = "", Optional CustomHTMLTemplate As String = "", Optional HighlightWords As String = "") As String
        Get

            Try

                Dim txt As New Text.StringBuilder

                Dim strTemplate, strURL As String
                Dim intStartTemplateSection As Integer
                Dim intEndTemplateSection As Integer

                Dim strs As New clsChatHeaderTextStrings(Me.Chat.Language)

                ' The template comes from the CustomHTMLTemplate argument first, then the site's
                ' own template, then Globals.ChatHTMLTemplate.
                If CustomHTMLTemplate.Length = 0 Then
                    If Me.Site.ChatTranscriptTemplate.Length > 0 Then
                        strTemplate = Me.Site.ChatTranscriptTemplate
                    Else
                        strTemplate = Globals.ChatHTMLTemplate
                    End If
                Else
                    strTemplate = CustomHTMLTemplate
                End If

                ' This runs on the template alone, before any placeholder is filled, so % tokens
                ' inside inserted chat text or notes stay as typed.
                If strTemplate.IndexOf("%") <> -1 Then
                    strTemplate = Me.Chat.ChatTextReplacements(strTemplate)
                End If

                'Replace any repeated/looped elements of the template with placeholders
                intStartTemplateSection = strTemplate.IndexOf("<!-- start surveys -->", StringComparison.OrdinalIgnoreCase)
                ' Replaces the whole marked block, markers included, with one placeholder. The end
                ' marker is 20 characters, so Mid from 1-based position end+21 resumes right after
                ' it; with start 100 and end 300 the result keeps indices 0-99, adds the
                ' placeholder, then continues from index 320.
                intEndTemplateSection = strTemplate.IndexOf("<!-- end surveys -->", StringComparison.OrdinalIgnoreCase)
                If intStartTemplateSection > 0 And intEndTemplateSection > intStartTemplateSection Then
                    strTemplate = Mid(strTemplate, 1, intStartTemplateSection) & "<!-- surveys -->" & Mid(strTemplate, intEndTemplateSection + 21)
                End If

                intStartTemplateSection = strTemplate.IndexOf("<!-- start chat -->", StringComparison.OrdinalIgnoreCase)
                ' Same replacement for the chat block; its end marker is 17 characters, hence +18.
                intEndTemplateSection = strTemplate.IndexOf("<!-- end chat -->", StringComparison.OrdinalIgnoreCase)
                If intStartTemplateSection > 0 And intEndTemplateSection > intStartTemplateSection Then
                    strTemplate = Mid(strTemplate, 1, intStartTemplateSection) & "<!-- chat -->" & Mid(strTemplate, intEndTemplateSection + 18)
                End If

                intStartTemplateSection = strTemplate.IndexOf("<!-- start notes -->", StringComparison.OrdinalIgnoreCase)
                ' Same for notes; this end marker is 18 characters, hence +19.
                intEndTemplateSection = strTemplate.IndexOf("<!-- end notes -->", StringComparison.OrdinalIgnoreCase)
                If intStartTemplateSection > 0 And intEndTemplateSection > intStartTemplateSection Then
                    strTemplate = Mid(strTemplate, 1, intStartTemplateSection) & "<!-- notes -->" & Mid(strTemplate, intEndTemplateSection + 19)
                End If

                'Remove the tags we were using to mark out the part for replacing
                strTemplate = strTemplate.Replace("<!-- start surveys -->", "<!-- surveys -->")
                ' Where a start marker had no matching end marker the block was not replaced, so
                ' the marker itself becomes the placeholder and the content after it stays in the
                ' page.
                strTemplate = strTemplate.Replace("<!-- start chat -->", "<!-- chat -->")
                strTemplate = strTemplate.Replace("<!-- start notes -->", "<!-- notes -->")

                ' An empty argument falls back to Globals.WebChartsURL; if that is empty too, the
                ' logo placeholder stays in the page.
                If UseWebChartsURL.Length = 0 Then UseWebChartsURL = Globals.WebChartsURL

                If UseWebChartsURL.Length > 0 Then

                    ' Adds a trailing slash so that siteimage.aspx joins as a path segment.
                    If Mid(UseWebChartsURL, UseWebChartsURL.Length, 1) <> "/" Then UseWebChartsURL = UseWebChartsURL & "/"

                    ' The logo links to the site URL and loads image type 5 for this site key from
                    ' siteimage.aspx.
                    strURL = " <a href='" & Me.Site.URL & "' target='_blank'>" & vbCrLf & "   <img src='" & UseWebChartsURL & "siteimage.aspx?sitekey=" & Me.Site.SiteKey & "&imagetype=5' alt='" & Me.Site.SiteName & "'>" & vbCrLf & " </a>"

                    strTemplate = strTemplate.Replace("<!-- logo -->", strURL)

                End If

                '<table> or <div> to start chat info
                txt.Append("<" & IIf(UseDivs, "div", "table style='width:100%;'").ToString & " class='container'>" & Chr(13) & Chr(10))

                ' Header rows go into txt, which later fills the surveys placeholder together with
                ' the survey containers; only this first row passes True as the last argument.
                txt.Append(Globals.ChatHTMLSurveyTableRow(strs.Site, "<a href='" & Me.Site.URL & "' target='blank'>" & Me.Site.SiteName & "</a>", UseDivs, True))
                txt.Append(Globals.ChatHTMLSurveyTableRow(strs.Name, Me.VisitorName, UseDivs, False))
                ' Email and phone come straight from the chat, so a contact value found only in
                ' MessageEmail or the ContactEmail override is not shown.
                txt.Append(Globals.ChatHTMLSurveyTableRow(strs.EmailAddress, Me.Chat.EmailAddress, UseDivs, False))
                txt.Append(Globals.ChatHTMLSurveyTableRow(strs.PhoneNumber, Me.Chat.PhoneNumber, UseDivs, False))
                txt.Append(Globals.ChatHTMLSurveyTableRow(strs.Location, Me.Location, UseDivs, False))
                txt.Append(Globals.ChatHTMLSurveyTableRow(strs.ChattedTo, Me.TakenByUser, UseDivs, False))
                txt.Append(Globals.ChatHTMLSurveyTableRow(strs.Skill, Me.DepartmentAndSkills, UseDivs, False))
                txt.Append(Globals.ChatHTMLSurveyTableRow(strs.Started, Me.StartDate.ToString("dddd") & ", " & Me.StartDate.ToLongDateString & " " & Me.StartDate.ToLongTimeString, UseDivs, False))
                txt.Append(Globals.ChatHTMLSurveyTableRow(strs.Finished, Me.EndDate.ToString("dddd") & ", " & Me.EndDate.ToLongDateString & " " & Me.EndDate.ToLongTimeString, UseDivs, False))

                '</table> or </div> to end chat info
                txt.Append("</" & IIf(UseDivs, "div", "table").ToString & ">" & Chr(13) & Chr(10))

                ' Each survey gets its own container, and fields flagged IsInternal are left out,
                ' as in ToText.
                If Me.Chat.PreChatSurvey.Count > 0 Then

                    'This is a look used to repeat the surveys
                    txt.Append("<" & IIf(UseDivs, "div", "table style='width:100%;'").ToString & " class='container'>" & Chr(13) & Chr(10))

                    For Each FieldResult As clsSurveyResult In Me.Chat.PreChatSurvey.Fields
                        If Not FieldResult.IsInternal Then
                            txt.Append(FieldResult.LineAsHTML(UseDivs))
                        End If
                    Next

                    'Can reuse these variables here
                    txt.Append(IIf(UseDivs, "</div>", "</table>").ToString & Chr(13) & Chr(10))

                End If

                If Me.Chat.PostChatSurvey.Count > 0 Then
                    'This is a look used to repeat the surveys
                    txt.Append("<" & IIf(UseDivs, "div", "table style='width:100%;'").ToString & " class='container'>" & Chr(13) & Chr(10))
                    For Each FieldResult As clsSurveyResult In Me.Chat.PostChatSurvey.Fields
                        If Not FieldResult.IsInternal Then
                            txt.Append(FieldResult.LineAsHTML(UseDivs))
                        End If
                    Next
                    txt.Append(IIf(UseDivs, "</div>", "</table>").ToString & Chr(13) & Chr(10))
                End If

                ' At this point txt holds the header plus both survey containers.
                strTemplate = strTemplate.Replace("<!-- surveys -->", txt.ToString)

                If Me.Chat.Notes.Length > 0 And Not Me.Chat.Notes = Me.Chat.LeftMessageText Then
                    txt.Clear()
                    ' Notes are HTML-encoded before CRLF becomes <br/>, so the inserted tags
                    ' survive while any markup typed in the notes shows as text.
                    Dim strNotes As String = Me.Chat.Notes.HTMLEncode
                    strNotes = strNotes.Replace(vbCrLf, "<br/>")
                    If UseDivs Then
                        txt.Append("<div class='container notescontainer'>" & Chr(13) & Chr(10))
                        txt.Append(" <div class='notes'>" & strNotes & "</div>" & Chr(13) & Chr(10))
                        txt.Append("</div>" & Chr(13) & Chr(10))
                    Else
                        txt.Append("<table style='width:100%;' class='container notescontainer'>" & Chr(13) & Chr(10))
                        txt.Append(" <tr><td class='notes'>" & strNotes & "</td></tr>" & Chr(13) & Chr(10))
                        txt.Append("</table>" & Chr(13) & Chr(10))
                    End If
                    strTemplate = strTemplate.Replace("<!-- notes -->", txt.ToString)
                Else
                    ' With no notes the placeholder is removed, so no marker is left behind.
                    strTemplate = strTemplate.Replace("<!-- notes -->", "")
                End If

                ' Cleared again because the notes branch may not have run, and the chat block must
                ' not carry the header and surveys.
                txt.Clear()

                ' Only the table layout gets a spacer paragraph before the chat box.
                If Not UseDivs Then txt.Append("<p>&nbsp;</p>" & Chr(13) & Chr(10))

                txt.Append("<" & IIf(UseDivs, "div", "table style='width:100%;'").ToString & " id='chatbox' class='container'>" & Chr(13) & Chr(10))

                For Each ChatLine As clsChatLine In Me.Chat.ChatLines
                    ' Each line is rendered relative to the chat's start time, with labels from
                    ' strs.
                    txt.Append(ChatLine.LineAsHTML(Me.Chat.DateStarted, strs, UseDivs))
                Next

                txt.Append(IIf(UseDivs, "</div>", "</table>").ToString & Chr(13) & Chr(10))

                ' The wrap-up HTML follows the chat box inside the same placeholder.
                txt.Append(Me.Chat.WrapUpHTML(strs))

                strTemplate = strTemplate.Replace("<!-- chat -->", txt.ToString)

                '*sigh* well, we'd better get that javascrip created too!
                Dim strSurveysJavascript As String = Me.Chat.SurveysJavascriptArray(UseWebChartsURL)

                ' Only an exact match of this default title element is replaced by the encoded
                ' transcript subject; a template with any other title keeps its own.
                strTemplate = strTemplate.Replace("<title>WhosOn Chat</title>", "<title>" & Me.TranscriptSubject.HTMLEncode & "</title>")

                ' Marks the page with the chat UID in a comment just before </body>; a template
                ' without </body> gets no marker.
                strTemplate = strTemplate.Replace("</body>", "<!-- uid " & Me.ChatUID & " -->" & Chr(13) & Chr(10) & "</body>")

                ' Highlighting runs last so it covers the header, surveys, notes and chat lines
                ' alike.
                If HighlightWords.Length > 0 Then
                    strTemplate = Globals.HTMLReplaceHighlighted(strTemplate, HighlightWords)
                End If

                Return strTemplate

            Catch

                ' Errors are logged and produce an empty string, so callers should treat an empty
                ' result as failure.
                Globals.SystemError("clsPreviousChat.ChatHTML", "")
                Return ""

            End Try

        End Get
    End Property

    ''' <summary>
    ''' Hands the server, raw data and UID to the attached clsChat, copies its start and end dates,
    ''' fills in missing contact details, then lets the pre-chat survey match this record to a
    ''' contact. Errors are logged, and anything set before the failure stays.
    ''' </summary>
    Public Sub UpdateChatDetail(ForServer As clsServer, Data As String, ChatUID As String)
        Try

            ' Set first, so the record counts as received even if a later step throws.
            Me.ChatDetailReceived = True

            'Now load the detail into the other arrays/variables
            Me.Chat.MyServer = ForServer
            Me.Chat.ChatData = Data
            Me.Chat.ChatUID = ChatUID

            Me.StartDate = Me.Chat.DateStarted
            Me.EndDate = Me.Chat.DateFinished

            ' Tests the resolved ContactEmail, so this runs only when the override, MessageEmail
            ' and the chat address are all empty. It then tries the left-message email, then the
            ' last email from a survey, then the last email extracted from the chat; an empty
            ' result leaves the chain unchanged.
            If Me.ContactEmail.Length = 0 Then
                Me.ContactEmail = Me.Chat.LeftMessageEmail
                If Me.ContactEmail.Length = 0 Then
                    If Me.Chat.LastEmailFromSurvey.Length > 0 Then
                        Me.ContactEmail = Me.Chat.LastEmailFromSurvey
                    Else
                        Me.ContactEmail = Me.Chat.LastEmailExtracted
                    End If
                End If
            End If
            ' Same order for the phone: left-message phone, then survey phone, then extracted
            ' phone.
            If Me.ContactTelephone.Length = 0 Then
                Me.ContactTelephone = Me.Chat.LeftMessagePhone
                If Me.ContactTelephone.Length = 0 Then
                    If Me.Chat.LastPhoneFromSurvey.Length > 0 Then
                        Me.ContactTelephone = Me.Chat.LastPhoneFromSurvey
                    Else
                        Me.ContactTelephone = Me.Chat.LastPhoneExtracted
                    End If
                End If
            End If

            ' Runs last, once this record's contact fields have been filled in.
            Me.Chat.PreChatSurvey.MatchPreviousChatToContact(Me)

        Catch

            Globals.SystemError("clsPreviousChat.UpdateChatDetail", "")

        End Try
    End Sub

    ''' <summary>
    ''' Replaces any earlier visit detail with a fresh clsVisitDetail for the site, IP and user and
    ''' updates it from Data. Contact fields are then copied only into blanks, so values already on
    ''' the record take priority.
    ''' </summary>
    Public Sub UpdateVisitDetail(SiteKey As String, IP As String, UserName As String, Data As String)
        Try

            Me.Chat.VisitDetailReceived = True

            Me.Chat.ChatVisitDetail = New clsVisitDetail(SiteKey, IP, UserName)

            Me.Chat.ChatVisitDetail.Update(Data, True)

            ' ContactEmail and ContactTelephone are tested through their fallback chains, so visit
            ' detail fills them only when every other source is empty.
            If Me.ContactEmail.Length = 0 Then Me.ContactEmail = Me.Chat.ChatVisitDetail.ContactEmail
            If Me.ContactCompany.Length = 0 Then Me.ContactCompany = Me.Chat.ChatVisitDetail.ContactCompany
            If Me.CountryName.Length = 0 Then Me.CountryName = Me.Chat.ChatVisitDetail.ContactCountry
            If Me.City.Length = 0 Then Me.City = Me.Chat.ChatVisitDetail.ContactCity
            If Me.ContactStreet.Length = 0 Then Me.ContactStreet = Me.Chat.ChatVisitDetail.ContactStreet
            If Me.ContactTelephone.Length = 0 Then Me.ContactTelephone = Me.Chat.ChatVisitDetail.ContactTelephone
            If Me.ContactWeb.Length = 0 Then Me.ContactWeb = Me.Chat.ChatVisitDetail.ContactWebSite

        Catch

            Globals.SystemError("clsPreviousChat.UpdateVisitDetail", "")

        End Try
    End Sub

    ''' <summary>
    ''' Site's default indexed property builds the link from the chat UID, visitor name, email,
    ''' company and phone; a missing Site gives an empty string without logging.
    ''' </summary>
    Public ReadOnly Property CRMURL() As String
        Get
            Try

                If Me.Site Is Nothing Then Return ""
                Return Me.Site(Me.ChatUID, Me.VisitorName, Me.ContactEmail, Me.ContactCompany, Me.ContactTelephone)

            Catch

                Globals.SystemError("clsPreviousChat.CrmURL", "")
                Return ""

            End Try
        End Get
    End Property

    ''' <summary>
    ''' Orders by StartDate ascending, so a sort puts the oldest first, and equal start times
    ''' compare as 0. Any exception, such as a null other, is logged and treated as equal.
    ''' </summary>
    Public Function CompareTo(other As clsPreviousChat) As Integer Implements System.IComparable(Of clsPreviousChat).CompareTo
        Try

            If Me.StartDate = other.StartDate Then
                Return 0
            ElseIf Me.StartDate > other.StartDate Then
                Return 1
            Else
                Return -1
            End If

        Catch

            Globals.SystemError("clsPreviousChat.CompareTo", "")
            Return 0

        End Try
    End Function

End Class

''' <summary>
''' Plain holder for ticket details, reached through clsPreviousChat.Ticket; it has no logic of its
''' own.
''' </summary>
Public Class clsPreviousChatTicket

    Public Subject As String = ""
    Public Topic As String = ""
    Public Dept As String = ""
    Public Category As String = ""
    Public CategoryNumber As Integer
    Public Important As Boolean
    Public VisitorName As String = ""
    Public VisitorIP As String = ""
    Public VisitorUsername As String = ""
    Public VisitorVisitNumber As Integer

End Class

End Namespace
