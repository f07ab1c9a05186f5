' Keeps the chat lines sent so far for each site key and offers them as completions for text being
' typed. AddSentText filters and normalizes a line, then passes it and any e-mail addresses and
' URLs found in it to Update, which either bumps an existing entry or inserts a new one at the
' front and trims the list. Suggestions and SuggestionsAvailable search the list by site and
' prefix. Storage turns the list into an encrypted delimited string and back, and Changed reports
' whether Update has run since the last save or load.
Namespace SyveLor
Public Class clsChatLineSuggestions
    Public RecentlySent As List(Of clsChatLineSuggestion)
    ''' <summary>
    ''' Update sets this flag, and both reading Storage and a successful Storage load clear it.
    ''' </summary>
    Private blnChanged As Boolean
    Public ReadOnly Property Changed As Boolean
        Get
            Return blnChanged
        End Get
    End Property
    Public Sub Clear()
        If RecentlySent IsNot Nothing Then RecentlySent.Clear()
    End Sub

    Public Property Storage As String
        Get
            Try
                ' Reading Storage counts as saving, so the flag is cleared first. Each record
                ' holds the site key, encoded text, send count and time, separated by tabs and
                ' ended by a line feed. An empty list gives an empty string, not an encrypted one.
                blnChanged = False
                Dim sb As New Text.StringBuilder
                For Each sentText As clsChatLineSuggestion In RecentlySent
                    sb.Append(sentText.SiteKey & vbTab & sentText.TextEncoded & vbTab & sentText.SentCount.ToString & vbTab & sentText.LastSent.ToString("yyyy-MM-dd HH:mm:ss") & vbLf)
                Next
                If sb.Length > 0 Then Return Globals.StringEncryptor.EncryptString(sb.ToString) Else Return ""
            Catch
                Globals.SystemError("clsChatLineSuggestions.Storage.Get", "")
                Return ""
            End Try
        End Get
        Set(value As String)
            Try
                ' Loading replaces the list. Values of five characters or fewer, lines of five or
                ' fewer and records with blank text are skipped. If a record fails to parse, the
                ' error is logged, the entries read before it stay loaded and Changed keeps its
                ' old value.
                RecentlySent = New List(Of clsChatLineSuggestion)
                If value.Length > 5 Then
                    Dim DecodedString As String = Globals.StringEncryptor.DecryptString(value)
                    Dim StringLines() As String = DecodedString.Split(CChar(vbLf))
                    For Each StringLine As String In StringLines
                        If StringLine.Length > 5 Then
                            Dim stringvalues() As String = StringLine.Split(CChar(vbTab))
                            If stringvalues(1).Trim.Length > 0 Then
                                Dim sentText As New clsChatLineSuggestion
                                sentText.SiteKey = stringvalues(0)
                                sentText.TextEncoded = stringvalues(1).Trim
                                sentText.SentCount = CInt(stringvalues(2))
                                sentText.LastSent = Date.Parse(stringvalues(3))
                                RecentlySent.Add(sentText)
                            End If
                        End If
                    Next
                End If
                blnChanged = False
            Catch
                Globals.SystemError("clsChatLineSuggestions.Storage.Set", "")
            End Try
        End Set
    End Property


    Public Sub New()
        RecentlySent = New List(Of clsChatLineSuggestion)
        ' The trimming in Update keeps the list at 497 entries or fewer, because inserting a 498th
        ' entry removes one at once.
        RecentlySent.Capacity = 500
    End Sub
    ''' <summary>
    ''' Returns True when the line was stored, and False when it is rejected or an error is logged.
    ''' </summary>
    Public Function AddSentText(ThisChattingVisitor As clsChattingVisitor, Text As String) As Boolean
        Try
            ' The visitor's name becomes a placeholder, so the stored line does not carry this
            ' visitor's name.
            If Not String.IsNullOrEmpty(ThisChattingVisitor.VisitorName) Then Text = Text.Replace(ThisChattingVisitor.VisitorName, "%NAME%")
            If Not String.IsNullOrEmpty(ThisChattingVisitor.MyServer.MyConnectedUser.MyName) Then Text = Text.Replace(ThisChattingVisitor.MyServer.MyConnectedUser.MyName, "%MYNAME%")
            If Not String.IsNullOrEmpty(ThisChattingVisitor.MyServer.MyConnectedUser.MyName) Then Text = Text.Replace(ThisChattingVisitor.MyServer.MyConnectedUser.MyName, "Visitor")
            Text = Text.Replace(vbTab, " ")
            Text = Text.Trim
            ' After trimming, a line must be 10 to 500 characters long and contain a space, "@" or
            ' ".". For example, "Thankyou!!" has 10 characters but none of those, so it is
            ' dropped.
            If Text.Length < 10 Or Text.Length > 500 Then Return False
            If Text.IndexOf(" ") = -1 And Text.IndexOf("@") = -1 And Text.IndexOf(".") = -1 Then Return False
            ' Each e-mail address and URL found is also stored as its own entry under the same
            ' site, so it can be suggested from its own prefix.
            Dim EmailAddresses As List(Of String) = Globals.ExtractEmailAddresses(Text, True)
            Dim URLs As List(Of String) = Globals.ExtractURLs(Text, True)
            Dim SiteKey As String = If(ThisChattingVisitor.Site IsNot Nothing, ThisChattingVisitor.Site.SiteKey, "")
            Update(SiteKey, Text)
            If EmailAddresses IsNot Nothing Then
                For Each EmailAddress As String In EmailAddresses
                    Update(SiteKey, EmailAddress)
                Next
            End If
            If URLs IsNot Nothing Then
                For Each URL As String In URLs
                    Update(SiteKey, URL)
                Next
            End If
            Return True
        Catch
            Globals.SystemError("clsChatLineSuggestion.AddSentText", "")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Matching ignores case within the site key. A new entry starts with a send count of 1 and
    ''' goes to index 0. A repeated line has its count raised and LastSent set to now. Returns the
    ''' entry, or Nothing if an error was logged.
    ''' </summary>
    Public Function Update(SiteKey As String, Text As String) As clsChatLineSuggestion
        Try
            Dim LineExists As clsChatLineSuggestion = Exists(SiteKey, Text)
            If LineExists Is Nothing Then
                LineExists = New clsChatLineSuggestion
                LineExists.SiteKey = SiteKey
                LineExists.Text = Text.Replace(vbTab, " ")
                RecentlySent.Insert(0, LineExists)
                If RecentlySent.Count >= 498 Then
                    Dim Oldest As Integer = FindOldestIndex(SiteKey)
                    ' The oldest entry of the same site is dropped. If that site has no entry
                    ' older than now besides the new one, the last list entry is dropped, whatever its site.
                    If Oldest > 0 Then RecentlySent.RemoveAt(Oldest) Else RecentlySent.RemoveAt(RecentlySent.Count - 1)
                End If
            Else
                LineExists.SentCount += 1
                LineExists.LastSent = Now
            End If
            blnChanged = True
            Return LineExists
        Catch
            Globals.SystemError("clsChatLineSuggestion.Update", "")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the index of the entry for this site with the earliest LastSent strictly before now,
    ''' or -1. When two entries tie, the first index found is kept.
    ''' </summary>
    Private Function FindOldestIndex(SiteKey As String) As Integer
        Try
            Dim Oldest As Date = Now
            Dim OldestIndex As Integer = -1
            For X As Integer = 0 To RecentlySent.Count - 1
                With RecentlySent(X)
                    If .SiteKey = SiteKey AndAlso .LastSent < Oldest Then
                        Oldest = .LastSent
                        OldestIndex = X
                    End If
                End With
            Next
            Return OldestIndex
        Catch
            Globals.SystemError("clsChatLineSuggestions.FindOldestIndex", "")
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Returns Nothing when SuggestionsAvailable is False, so callers must check for it. Matching
    ''' entries are copied with their text, count and time, sorted by CompareTo and returned as text
    ''' only.
    ''' </summary>
    Default Public ReadOnly Property Suggestions(SiteKey As String, ForText As String) As List(Of String)
        Get
            If SuggestionsAvailable(SiteKey, ForText) Then
                Dim l As New List(Of String)
                Dim r As clsChatLineSuggestion, l1 As New List(Of clsChatLineSuggestion), r1 As clsChatLineSuggestion, c As Integer
                For Each r In RecentlySent
                    If r.SiteKey = SiteKey AndAlso r.StartsWith(ForText) AndAlso l.Count < 100 Then
                        r1 = New clsChatLineSuggestion
                        r1.Text = r.Text
                        r1.SentCount = r.SentCount
                        r1.LastSent = r.LastSent
                        l1.Add(r1)
                    End If
                Next
                If l1.Count > 0 Then
                    l1.Sort()
                    For Each r1 In l1
                        l.Add(r1.Text)
                        c += 1
                        ' c is checked after each text is added, so at most 21 texts are returned.
                        If c > 20 Then Exit For
                    Next
                End If
                Return l
            Else
                Return Nothing
            End If
        End Get
    End Property
    Public ReadOnly Property SuggestionsAvailable(SiteKey As String, ForText As String) As Boolean
        Get
            If RecentlySent.Count > 0 Then
                Dim l As Integer = ForText.Length
                ' Typed text shorter than 2 characters or longer than 50 never yields suggestions.
                If l < 2 Or l > 50 Then Return False
                For Each sentText As clsChatLineSuggestion In RecentlySent
                    If sentText.SiteKey = SiteKey AndAlso sentText.StartsWith(ForText) Then
                        Return True
                    End If
                Next
            End If
            Return False
        End Get
    End Property


    ''' <summary>
    ''' Returns the first entry for the site whose text equals the given text, ignoring case, or
    ''' Nothing if there is none.
    ''' </summary>
    Public ReadOnly Property Exists(SiteKey As String, Text As String) As clsChatLineSuggestion
        Get
            Try
                For Each LineSent As clsChatLineSuggestion In RecentlySent
                    If LineSent.SiteKey = SiteKey AndAlso String.Equals(LineSent.Text, Text, StringComparison.OrdinalIgnoreCase) Then Return LineSent
                Next
                Return Nothing
            Catch
                Globals.SystemError("clsChatLineSuggestions.ChatLineSentExists", "")
                Return Nothing
            End Try
        End Get
    End Property

End Class
End Namespace
