Imports System.Text.RegularExpressions

''' <summary>
''' Tells the browser, its version, the operating system, and whether the visitor is a spider or
''' on a mobile device, from a user-agent string. User-defined agents are tried first.
''' </summary>
Public Class clsBrowserCaps

    Private lstUserDefined As New List(Of String())

    ' Browsers in the order they must be tried (Edge and Opera also name Chrome and Safari)
    Private Shared ReadOnly BrowserTokens As String(,) = {
        {"Edg", "Edge"}, {"Edge", "Edge"}, {"EdgA", "Edge"}, {"EdgiOS", "Edge"},
        {"OPR", "Opera"}, {"Opera", "Opera"}, {"SamsungBrowser", "Samsung Internet"},
        {"Firefox", "Firefox"}, {"FxiOS", "Firefox"}, {"CriOS", "Chrome"}, {"Chrome", "Chrome"},
        {"Version", "Safari"}, {"MSIE", "IE"}, {"rv", "IE"}}

    Private Shared ReadOnly OSNames As String(,) = {
        {"Windows Phone", "Windows Phone"}, {"Windows NT 10.0", "Windows 10"}, {"Windows NT 6.3", "Windows 8.1"},
        {"Windows NT 6.2", "Windows 8"}, {"Windows NT 6.1", "Windows 7"}, {"Windows NT 6.0", "Windows Vista"},
        {"Windows NT 5.1", "Windows XP"}, {"Windows", "Windows"}, {"iPhone", "iOS"}, {"iPad", "iOS"}, {"iPod", "iOS"},
        {"Android", "Android"}, {"CrOS", "Chrome OS"}, {"Mac OS X", "Mac OS X"}, {"Linux", "Linux"}}

    Private Shared ReadOnly MobileTokens As String() = {"Mobi", "iPhone", "iPad", "iPod", "Android", "Windows Phone", "BlackBerry", "Opera Mini"}
    Private Shared ReadOnly SpiderTokens As String() = {"bot", "spider", "crawl", "slurp", "facebookexternalhit", "mediapartners"}

    ''' <summary>
    ''' Data holds one agent a line: the text to find in the user agent, the browser name, and
    ''' optionally the spider and mobile flags (y/yes/true), separated by commas.
    ''' </summary>
    Public Sub AddUserDefinedUserAgents(Data As String)
        For Each strLine As String In Data.Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries)
            Dim strFields() As String = strLine.Split(","c)
            If strFields.Length >= 2 AndAlso strFields(0).Trim.Length > 0 Then lstUserDefined.Add(strFields)
        Next
    End Sub

    ''' <summary>
    ''' Returns Nothing when the agent is empty or names no known browser, spider or user-defined
    ''' agent.
    ''' </summary>
    Public Function SelectBrowser(UserAgent As String) As clsBrowserCapsResult
        If UserAgent Is Nothing OrElse UserAgent.Trim.Length = 0 Then Return Nothing
        Dim Result As New clsBrowserCapsResult
        Result.OperatingSystem = FindOS(UserAgent)
        Result.Mobile = MobileTokens.Any(Function(t) UserAgent.IndexOf(t, StringComparison.OrdinalIgnoreCase) >= 0)

        'User defined agents first
        For Each strFields As String() In lstUserDefined
            If UserAgent.IndexOf(strFields(0).Trim, StringComparison.OrdinalIgnoreCase) >= 0 Then
                Result.Browser = strFields(1).Trim
                Result.Version = TokenVersion(UserAgent, strFields(0).Trim)
                If strFields.Length > 2 Then Result.Spider = strFields(2).BoolFromString
                If strFields.Length > 3 Then Result.Mobile = strFields(3).BoolFromString
                Return Result
            End If
        Next

        'Spiders name themselves in a product token such as "Googlebot/2.1"
        For Each strToken As String In Regex.Split(UserAgent, "[\s;()+]+")
            If SpiderTokens.Any(Function(t) strToken.IndexOf(t, StringComparison.OrdinalIgnoreCase) >= 0) Then
                Dim intI As Integer = strToken.IndexOf("/")
                Result.Browser = If(intI > 0, strToken.Substring(0, intI), strToken)
                Result.Version = If(intI > 0, TokenVersion(strToken, Result.Browser), "")
                Result.Spider = True
                Result.Mobile = False
                Return Result
            End If
        Next

        For i As Integer = 0 To BrowserTokens.GetUpperBound(0)
            Dim strVersion As String = TokenVersion(UserAgent, BrowserTokens(i, 0))
            If strVersion.Length > 0 Then
                'Version/ alone is Safari's; rv: alone is Internet Explorer 11's
                If BrowserTokens(i, 0) = "Version" AndAlso UserAgent.IndexOf("Safari/", StringComparison.Ordinal) < 0 Then Continue For
                If BrowserTokens(i, 0) = "rv" AndAlso UserAgent.IndexOf("Trident/", StringComparison.Ordinal) < 0 Then Continue For
                Result.Browser = BrowserTokens(i, 1)
                Result.Version = strVersion
                Return Result
            End If
        Next
        Return Nothing
    End Function

    Private Function FindOS(UserAgent As String) As String
        For i As Integer = 0 To OSNames.GetUpperBound(0)
            If UserAgent.IndexOf(OSNames(i, 0), StringComparison.OrdinalIgnoreCase) >= 0 Then Return OSNames(i, 1)
        Next
        Return "Unknown"
    End Function

    ' The version that follows a token as "Token/1.2", "Token 1.2" or "Token:1.2"; "" when absent
    Private Function TokenVersion(UserAgent As String, Token As String) As String
        Dim m As Match = Regex.Match(UserAgent, "(?<![A-Za-z])" & Regex.Escape(Token) & "[/ :]([0-9][0-9.]*)", RegexOptions.IgnoreCase)
        If m.Success Then Return m.Groups(1).Value.TrimEnd("."c)
        Return ""
    End Function

End Class

Public Class clsBrowserCapsResult

    Public Browser As String = ""
    Public OperatingSystem As String = ""
    Public Version As String = ""
    Public Spider As Boolean
    Public Mobile As Boolean

End Class
