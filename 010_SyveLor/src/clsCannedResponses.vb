' Holds the full set of canned responses and rebuilds it from server payloads: tab-separated text
' (plain or compressed base64), XML, or encrypted XML. Each setter stores the payload and reparses
' it. Each full parse clears Responses and adds the parsed entries, and a parse that finishes then
' calls FinalizeCannedResponses. That call ensures a root with ID "0", appends a fresh "9999"
' personal root, sorts, and links entries to parents by ParentID. Lookups, searches, deletion,
' path building and XML export all walk the flat Responses list, while the tree itself lives in
' each entry's Parent and Children. CannedXML depends on the NodeAdded flags that ClearTree
' resets.
Imports System.Text

Namespace SyveLor
Public Class clsCannedResponses

    ''' <summary>
    ''' Flat list of every entry, including the "0" root and the "9999" personal root; the hierarchy
    ''' is kept only in each entry's Parent and Children.
    ''' </summary>
    Public Responses As List(Of clsCannedResponse)
    Public Root As clsCannedResponse
    Public MyRoot As clsCannedResponse
    ''' <summary>
    ''' DeleteForID adds only the ID it was given, not the IDs of the descendants it also removes,
    ''' and nothing in this class ever empties the list.
    ''' </summary>
    Public IDsToDelete As New List(Of String)
    ''' <summary>
    ''' Set true by a parse or single update that keeps a response with SkillID "-1" created by the
    ''' connected user; reset to False at the start of each full parse.
    ''' </summary>
    Public HasMyCannnedResponses As Boolean


    Public SentCountsChanged As Boolean

    Private blnReceived As Boolean    'Set true on the first receive
    Private dteLastReceived As Date
    Private blnIsGetting As Boolean
    Private intGetRequests As Integer

    Private strXML As String = ""
    Private strCompressed As String = ""
    Private strData As String = ""
    Private blnChanged As Boolean
    Private blnXMLChanged As Boolean

    Public Sub New()
        ' On Error Resume Next lets construction carry on past any failing step instead of raising
        ' from New.
        On Error Resume Next

        Responses = New List(Of clsCannedResponse)

        ' Placeholder roots give lookups a "0" and a "9999" entry before any data arrives; each
        ' full parse replaces both objects.
        Root = New clsCannedResponse
        Root.ID = "0"
        Root.IsRoot = True
        Root.Subject = "Canned Responses"
        Responses.Add(Root)

        MyRoot = New clsCannedResponse
        MyRoot.ID = "9999"
        MyRoot.Subject = "My Canned Responses"
        MyRoot.IsMyCanned = True
        Responses.Add(MyRoot)

        ' LastReceived starts an hour back, but MinutesSinceLastReceived still reports -1 until
        ' Received becomes true.
        dteLastReceived = Now.AddMinutes(-60)

    End Sub

    Public Sub Clear()

        On Error Resume Next

        ' The new list holds no roots, so Root and MyRoot keep pointing at the old objects until
        ' the next parse re-creates them.
        Responses = New List(Of clsCannedResponse)

        blnIsGetting = False
        blnReceived = False
        intGetRequests = 0

    End Sub

    Public Property LastReceived() As Date
        Get
            Return dteLastReceived
        End Get
        Set(ByVal value As Date)
            dteLastReceived = value
        End Set
    End Property

    ''' <summary>
    ''' Whole minutes from the last receive to now, via DateDiff; -1 before the first receive or on
    ''' any error.
    ''' </summary>
    Public ReadOnly Property MinutesSinceLastReceived() As Integer
        Get
            Try
                If blnReceived Then
                    Return DateDiff(DateInterval.Minute, dteLastReceived, Now)
                Else
                    Return -1
                End If
            Catch
                Return -1
            End Try
        End Get
    End Property

    Public Property Received() As Boolean
        Get
            Return blnReceived
        End Get
        Set(ByVal value As Boolean)
            blnReceived = value
        End Set
    End Property

    Public Property Changed() As Boolean
        Get
            Return blnChanged
        End Get
        Set(ByVal value As Boolean)
            blnChanged = value
        End Set
    End Property

    Public Property XMLChanged() As Boolean
        Get
            Return blnXMLChanged
        End Get
        Set(ByVal value As Boolean)
            blnXMLChanged = value
        End Set
    End Property

    Public Property IsGetting() As Boolean
        Get
            Return blnIsGetting
        End Get
        Set(ByVal value As Boolean)
            blnIsGetting = value
        End Set
    End Property

    Public Property GetRequestCount() As Integer
        Get
            Return intGetRequests
        End Get
        Set(ByVal value As Integer)
            intGetRequests = value
        End Set
    End Property

    ''' <summary>
    ''' Scans every ordinary entry for the largest numeric ID and returns one more. For example, IDs
    ''' "0", "3", "17" and "9999" give "18", because roots and "9999" are skipped. With no ordinary
    ''' entries, the result is "1".
    ''' </summary>
    Public ReadOnly Property [NextID]() As String
        Get
            Dim I As Integer, intHighest As Integer
            Try
                If Responses Is Nothing Then Return "0"
                For I = 0 To Responses.Count - 1
                    If Not Responses(I).IsRoot And Not Responses(I).ID = "9999" Then
                        If Responses(I).ID.IntFromString > intHighest Then intHighest = Responses(I).ID.IntFromString
                    End If
                Next
                intHighest += 1
                Return intHighest.ToString
            Catch
                SystemError("clsCannedResponses.NextID")
                Return "0"
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Default property, so collection(word) calls it; true as soon as any entry's own ContainsWord
    ''' is true.
    ''' </summary>
    Default Public ReadOnly Property ContainsWord(ByVal Word As String) As Boolean
        Get
            Dim I As Integer
            Try
                For I = 0 To Responses.Count - 1
                    If Responses(I).ContainsWord(Word) Then Return True
                Next
                Return False
            Catch
                SystemError("clsCannedResponses.ContainsWord")
                Return False
            End Try
        End Get
    End Property
    Public ReadOnly Property ContainsKeyWord(ByVal KeyWord As String) As Boolean
        Get
            Dim I As Integer
            Try
                If Responses Is Nothing Then Return False
                For I = 0 To Responses.Count - 1
                    If Responses(I).ContainsKeyword(KeyWord) Then Return True
                Next
                Return False
            Catch
                SystemError("clsCannedResponses.ContainsKeyWord")
                Return False
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Words is comma-separated. An entry is returned only when every non-empty word starts one of
    ''' its keywords and its response text is not empty. For example, "ref,ship" keeps entries that
    ''' have a keyword beginning with "ref" and another beginning with "ship". An empty Words
    ''' returns Nothing, not an empty list.
    ''' </summary>
    Public ReadOnly Property ListContainingKeywordsBeginningWith(ByVal Words As String) As List(Of clsCannedResponse)
        Get
            Dim ThisList As List(Of clsCannedResponse)
            Dim WordList As List(Of String)
            Dim J As Integer
            Dim blnAnyDidNotMatch As Boolean
            Try
                If Words.Length = 0 Then Return Nothing
                If Responses Is Nothing Then Return Nothing
                ' Empty items from doubled commas are skipped below, so "ref,,ship" acts like
                ' "ref,ship". If every item is empty, every entry with response text matches.
                WordList = Words.Split(",").ToList
                ThisList = New List(Of clsCannedResponse)
                For J = 0 To Responses.Count - 1
                    blnAnyDidNotMatch = False
                    For Each strWord As String In WordList
                        If strWord.Length > 0 Then
                            If Not Responses(J).ContainsKeywordBeginningWith(strWord) Then
                                blnAnyDidNotMatch = True
                                Exit For
                            End If
                        End If
                    Next
                    If Not blnAnyDidNotMatch Then

                        If Responses(J).Response.Length > 0 Then
                            ThisList.Add(Responses(J))
                        End If
                    End If
                Next
                Return ThisList
            Catch
                SystemError("clsCannedResponses.ListContaingKeywords")
                Return Nothing
            End Try
        End Get
    End Property
    ''' <summary>
    ''' First tries a case-insensitive prefix match on Subject or Response. Failing that, if either
    ''' one starts with StartTag, it retries the match from the second character. For example, with
    ''' StartTag "#" and Word "Ref", the subject "#refund policy" matches through the second branch,
    ''' since Mid(subject, 2, 3) gives "ref". Entries with an empty Subject or Response are never
    ''' returned.
    ''' </summary>
    Public ReadOnly Property ListStartingWith(ByVal StartTag As String, ByVal Word As String) As List(Of clsCannedResponse)
        Get
            Dim List As List(Of clsCannedResponse)
            Dim I As Integer, intLen As Integer
            Try
                If Word.Length = 0 Then Return Nothing
                Word = Word.ToLower
                If Responses Is Nothing Then Return Nothing

                List = New List(Of clsCannedResponse)
                intLen = Word.Length
                For I = 0 To Responses.Count - 1
                    If Responses(I).Subject.Length > 0 Then
                        ' Mid returns only what is left when the length runs past the end, so a
                        ' subject shorter than Word just fails the comparison.
                        If Mid(Responses(I).Subject, 1, intLen).ToLower = Word Or Mid(Responses(I).Response, 1, intLen).ToLower = Word Then
                            If Responses(I).Response.Length > 0 Then
                                List.Add(Responses(I))
                            End If
                        Else
                            ' The StartTag test is case-sensitive, while the text after it is
                            ' compared in lower case.
                            If Mid(Responses(I).Subject, 1, 1) = StartTag Or Mid(Responses(I).Response, 1, 1) = StartTag Then
                                If Mid(Responses(I).Subject, 2, intLen).ToLower = Word Or Mid(Responses(I).Response, 2, intLen).ToLower = Word Then
                                    If Responses(I).Response.Length > 0 Then
                                        List.Add(Responses(I))
                                    End If
                                End If
                            End If
                        End If
                    End If
                Next
                Return List
            Catch
                SystemError("clsCannedResponses.ListStartingWith")
                Return Nothing
            End Try
        End Get
    End Property


    ''' <summary>
    ''' Appends to the current list rather than replacing it. Records are tab-separated, and each is
    ''' split at its first "|" into subject and response text. For example, "Hi|Hello there"
    ''' followed by a tab and "Bye|See you" adds two entries. Records with no "|" are dropped. The
    ''' added entries get no ID or ParentID here.
    ''' </summary>
    Public Sub Update(ByRef Data As String)
        Dim S() As String
        Dim I As Integer, J As Integer
        Dim Res As clsCannedResponse
        Try
            If Data.Length = 0 Then Exit Sub
            S = Data.Split(vbTab)
            If Responses Is Nothing Then Responses = New List(Of clsCannedResponse)
            For I = 0 To S.Count - 1
                If S(I).Length > 0 Then
                    J = InStr(S(I), "|")
                    If J > 0 Then
                        Res = New clsCannedResponse
                        Res.Subject = Mid(S(I), 1, J - 1)
                        Res.Response = Mid(S(I), J + 1)
                        Responses.Add(Res)
                    End If
                End If
            Next
        Catch
            SystemError("clsCannedResponse.Update")
        End Try
    End Sub

    ''' <summary>
    ''' Only a change in length flags XMLChanged, so a new payload of the same length is not
    ''' flagged; every set reparses the whole list.
    ''' </summary>
    Public Property XML() As String
        Get
            Return strXML
        End Get
        Set(ByVal value As String)
            If value.Length <> strXML.Length Then blnXMLChanged = True
            strXML = value
            UpdateFromXML()
        End Set
    End Property

    ''' <summary>
    ''' The stored value is decompressed from base64 and then parsed with line feeds as the record
    ''' separator.
    ''' </summary>
    Public Property CompressedData() As String
        Get
            Return strCompressed
        End Get
        Set(ByVal value As String)
            strCompressed = value
            UpdateFromCompressedString()
        End Set
    End Property

    ''' <summary>
    ''' Plain text uses vbEsc between records, whereas the compressed form uses line feeds.
    ''' </summary>
    Public Property UncompressedData() As String
        Get
            Return strData
        End Get
        Set(ByVal value As String)
            strData = value
            UpdateFromString(strData, vbEsc)
        End Set
    End Property

    ''' <summary>
    ''' The getter encrypts the current XML on each read. The setter decrypts into strXML and
    ''' reparses without touching XMLChanged.
    ''' </summary>
    Public Property XMLEncrypted() As String
        Get
            Return StringEncryptor.EncryptString(strXML)
        End Get
        Set(ByVal value As String)
            strXML = StringEncryptor.DecryptString(value)
            UpdateFromXML()
        End Set
    End Property

    ''' <summary>
    ''' The getter writes one line per entry whose SentCount is above zero, as "ID,count,date" with
    ''' the date formatted yyyy-MM-dd HH:mm:ss. The setter reads the same layout back: IDs that
    ''' match no entry are ignored, and any error ends the loop silently, leaving the earlier lines
    ''' applied.
    ''' </summary>
    Public Property SentCountData As String
        Get
            Try
                Dim ThisBuilder As New StringBuilder
                For Each objCanned As clsCannedResponse In Responses
                    If objCanned.SentCount > 0 Then
                        ThisBuilder.Append(objCanned.ID + "," + objCanned.SentCount.ToString + "," + objCanned.SentLast.ToString("yyyy-MM-dd HH:mm:ss") + vbLf)
                    End If
                Next
                Return ThisBuilder.ToString
            Catch
                Return ""
            End Try
        End Get
        Set(ByVal Value As String)
            Try
                If Value.Length > 0 Then
                    Dim S = Value.Split(vbLf).ToList
                    Dim Parts As List(Of String)
                    Dim R As clsCannedResponse
                    For Each strSentCountInfo In S
                        If strSentCountInfo.Length > 0 Then
                            ' A line with fewer than three comma fields raises at Parts(1) or
                            ' Parts(2), which abandons that line and all the lines after it.
                            Parts = strSentCountInfo.Split(",").ToList
                            R = ResponseFromID(Parts(0))
                            If R IsNot Nothing Then
                                R.SentCount = Parts(1).IntFromString
                                R.SentLast = Parts(2).DateFromString
                            End If
                        End If
                    Next
                End If


            Catch
            End Try
        End Set
    End Property

    Private Sub UpdateFromCompressedString()
        UpdateFromString(strCompressed.DecompressFromBase64String(), "")
    End Sub

    ''' <summary>
    ''' Each record needs at least ten tab fields, in this order: ID, ParentID, SiteKeys, SkillID,
    ''' Dated, Subject, content, attachments, keywords, creator. A shorter record raises. The catch
    ''' logs it and skips FinalizeCannedResponses, so the list keeps only the records parsed up to
    ''' that point, with no roots.
    ''' </summary>
    Private Sub UpdateFromString(ByVal Data As String, Optional ByVal Separator As String = "")
        Dim List As List(Of String), Parts As List(Of String)
        Dim Res As clsCannedResponse
        Dim strContent As String, strKeywords As String

        Try
            ' An empty separator falls back to a line feed, which is how the compressed path calls
            ' this.
            If Separator.Length = 0 Then Separator = vbLf
            List = Data.Split(Separator).ToList

            If Responses Is Nothing Then Responses = New List(Of clsCannedResponse)

            ' Received and LastReceived are set before parsing, so even a parse that fails
            ' part-way counts as a receive.
            Received = True
            LastReceived = Now
            ' Clearing also drops the placeholder roots; FinalizeCannedResponses adds a root and
            ' MyRoot again.
            Responses.Clear()
            HasMyCannnedResponses = False

            ' The flag stays true for the whole rebuild; the Finally block resets it even when
            ' parsing raises.
            Tokenizer.PreparingCannedResponses = True

            For Each strLine As String In List
                If strLine.Length > 0 Then
                    Res = New clsCannedResponse
                    Parts = strLine.Split(vbTab).ToList
                    strContent = (Parts(6).DecodeTabsAndLf).TrimBlanks
                    strKeywords = Parts(8).DecodeTabsAndLf

                    Res.ID = Parts(0)
                    ' Records with ID "-1" are skipped entirely.
                    If Res.ID = "-1" Then Continue For
                    Res.ParentID = Parts(1)
                    Res.SiteKeys = Parts(2)
                    Res.SkillID = Parts(3)
                    Res.Dated = Parts(4).DateFromString
                    Res.Subject = Parts(5).DecodeTabsAndLf
                    Res.Keywords = strKeywords
                    Res.Response = strContent
                    Res.Attachments = Parts(7).DecodeTabsAndLf
                    Res.CreatedByUser = Parts(9).DecodeTabsAndLf
                    ' SkillID "-1" marks a personal response. It is kept only when its creator
                    ' matches the connected user, ignoring case, and it is then reparented under
                    ' "9999". Other users' personal responses are dropped, while entries with any
                    ' other SkillID are always kept.
                    If Res.SkillID = "-1" And Res.CreatedByUser.Equals(ThisServer.MyConnectedUser.UserName, StringComparison.OrdinalIgnoreCase) Then
                        Res.IsMyCanned = True
                        Res.ParentID = "9999"
                        HasMyCannnedResponses = True
                        Responses.Add(Res)
                    ElseIf Res.SkillID <> "-1" Then
                        Responses.Add(Res)
                    End If
                    ' The record with ID "0" becomes Root, and the server subject "Root" is
                    ' replaced with the localized canned-responses text.
                    If Res.ID = "0" Then
                        Root = Res
                        If Res.Subject = "Root" Then Res.Subject = TextStrings.CannedResponses
                        Res.IsRoot = True
                    End If
                End If
            Next
            FinalizeCannedResponses()
            Exit Sub
        Catch
            SystemError("clsCannedResponses.UpdateFromCompressedString")
        Finally
            Tokenizer.PreparingCannedResponses = False
        End Try
    End Sub
    ''' <summary>
    ''' X walks the whole document and yields one record section per Extract call, and X2 parses
    ''' that one section. Payloads that contain "&lt;clsCannedInfo&gt;" use that section name and a
    ''' SiteKeys tag. Other payloads use "CannedResponse" sections with a SiteIDs tag.
    ''' </summary>
    Private Sub UpdateFromXML()

        Dim X As clsXML, X2 As clsXML
        Dim xmlResponse As String, xmlSubject As String, xmlText As String, xmlKeywords As String
        Dim xmlAttachments As String, xmlCreatedByUser As String
        Dim xmlDate As Date
        Dim xmlSkillID As String, xmlCannedID As String, xmlParentCannedID As String
        Dim xmlSiteKeys As String
        Dim strRootSection As String
        Dim blnHasSiteKeys As Boolean

        Try
            X = New clsXML
            X2 = New clsXML
            X.LineTerminator = vbCrLf
            X.XML = strXML
            X2.LineTerminator = vbCrLf

            ' The outputs are filled through Extract's arguments, so they start as empty strings
            ' rather than Nothing.
            xmlResponse = ""
            xmlSubject = ""
            xmlText = ""
            xmlKeywords = ""
            xmlAttachments = ""
            xmlCreatedByUser = ""
            xmlSkillID = ""
            xmlCannedID = ""
            xmlParentCannedID = ""
            xmlSiteKeys = ""
            strRootSection = "CannedResponse"

            If Responses Is Nothing Then Responses = New List(Of clsCannedResponse)

            ' Unlike the text path, this one leaves LastReceived unchanged.
            Received = True
            Responses.Clear()
            HasMyCannnedResponses = False

            Tokenizer.PreparingCannedResponses = True

            If strXML.IndexOf("<clsCannedInfo>") <> -1 Then
                strRootSection = "clsCannedInfo"
                blnHasSiteKeys = True
            End If
            ' The loop relies on each X.Extract call returning the next section, and stops when it
            ' returns an empty string.
            X.Extract(xmlResponse, strRootSection)

            If xmlResponse.Length > 0 Then
                Do
                    X2.XML = xmlResponse
                    X2.Extract(xmlCannedID, "CannedID", False)
                    If blnHasSiteKeys Then
                        X2.Extract(xmlSiteKeys, "SiteKeys", False)
                    End If

                    X2.Extract(xmlParentCannedID, "ParentCannedID", False)
                    X2.Extract(xmlText, "Content", False)
                    X2.Extract(xmlAttachments, "Attachments", False)
                    X2.Extract(xmlCreatedByUser, "CreatedByUser", False)
                    X2.Extract(xmlDate, "Dated")
                    X2.Extract(xmlKeywords, "Keywords", False)
                    X2.Extract(xmlSkillID, "SkillID", False)
                    X2.Extract(xmlSubject, "Subject", False)
                    If Not blnHasSiteKeys Then
                        X2.Extract(xmlSiteKeys, "SiteIDs", False)
                    End If
                    If xmlCannedID <> "-1" Then
                        ' Line feeds are widened to CRLF in the text and keywords before trimming,
                        ' matching the CRLF terminator set on both parsers.
                        xmlText = xmlText.Replace(vbLf, vbCrLf)
                        xmlKeywords = xmlKeywords.Replace(vbLf, vbCrLf)
                        xmlText = xmlText.TrimBlanks

                        Dim Res As New clsCannedResponse
                        Res.Subject = xmlSubject.Trim
                        Res.Keywords = xmlKeywords.Trim
                        Res.Response = xmlText.Trim
                        Res.SkillID = xmlSkillID
                        Res.ParentID = xmlParentCannedID
                        Res.ID = xmlCannedID
                        Res.CreatedByUser = xmlCreatedByUser
                        Res.Dated = xmlDate
                        Res.SiteKeys = xmlSiteKeys
                        Res.Attachments = xmlAttachments
                        ' Same ownership rule as the text parser: a personal response is kept only
                        ' if the connected user created it, and it is moved under "9999".
                        If Res.SkillID = "-1" And Res.CreatedByUser.Equals(ThisServer.MyConnectedUser.UserName, StringComparison.OrdinalIgnoreCase) Then
                            Res.IsMyCanned = True
                            Res.ParentID = "9999"
                            HasMyCannnedResponses = True
                            Responses.Add(Res)
                        ElseIf Res.SkillID <> "-1" Then
                            Responses.Add(Res)
                        End If
                        If xmlCannedID = "0" Then
                            Root = Res
                            If Res.Subject = "Root" Then Res.Subject = TextStrings.CannedResponses
                            Res.IsRoot = True
                        End If
                    End If
                    X.Extract(xmlResponse, strRootSection)
                Loop Until xmlResponse.Length = 0
            End If

            FinalizeCannedResponses()
            Exit Sub
        Catch
            SystemError("clsCannedResponses.UpdateFromXML")
        Finally
            Tokenizer.PreparingCannedResponses = False
        End Try

    End Sub

    ''' <summary>
    ''' Applies one add or edit. It looks up the entry by CannedID first. Failing that, it adopts
    ''' the last entry when that entry is flagged IsNewWaitingUpdate, clearing the flag. Otherwise
    ''' it appends a new entry with that ID. The entry's fields are then overwritten from the
    ''' update, and its tree links are rebuilt.
    ''' </summary>
    Public WriteOnly Property UpdateSingleFromXML() As String
        Set(ByVal value As String)
            Dim Res As clsCannedResponse

            Try
                Tokenizer.PreparingCannedResponses = True

                Dim objUpdate As New clsCannedUpdateInfo
                objUpdate.XML = value
                Res = ResponseFromID(objUpdate.CannedID)
                If Res Is Nothing Then
                    If Responses.Any Then
                        If Responses.Last.IsNewWaitingUpdate Then
                            Res = Responses.Last
                            Res.IsNewWaitingUpdate = False
                        End If
                    End If
                End If
                If Res Is Nothing Then
                    Res = New clsCannedResponse
                    Res.ID = objUpdate.CannedID
                    Responses.Add(Res)
                End If
                ' The entry is detached from its old parent's Children before ParentID changes, so
                ' a move does not leave it listed under both parents.
                If Res.Parent IsNot Nothing Then
                    Res.Parent.Children.Remove(Res)
                    Res.Parent.HasChildren = Res.Parent.Children.Count > 0
                End If
                Res.ParentID = objUpdate.ParentCannedID
                Res.Response = objUpdate.Content
                Res.Subject = objUpdate.Subject
                Res.Keywords = objUpdate.Keywords
                Res.SkillID = objUpdate.SkillID.ToString
                Res.CreatedByUser = objUpdate.CreatedByUser
                Res.Attachments = objUpdate.Attachments
                Res.SiteKeys = objUpdate.SiteKeys

                If Res.SkillID = "-1" And Res.CreatedByUser.Equals(ThisServer.MyConnectedUser.UserName, StringComparison.OrdinalIgnoreCase) Then
                    Res.IsMyCanned = True
                    Res.ParentID = "9999"
                    HasMyCannnedResponses = True
                End If
                ' For non-personal entries, Children is rebuilt from scratch and the parent is
                ' resolved from the new ParentID. An entry whose parent cannot be found goes under
                ' Root. When a parent is found, that parent's Children list is rebuilt as well, so
                ' it now includes this entry. Personal entries only get ParentID "9999" here;
                ' their Parent is not set.
                If Not Res.IsMyCanned Then
                    Res.Children.Clear()
                    Res.HasChildren = HasChildren(Res)
                    Res.Parent = Parent(Res)
                    If Res.Parent Is Nothing Then
                        If Res.IsMyCanned Then
                            If MyRoot IsNot Nothing Then
                                Res.Parent = MyRoot
                                Res.ParentID = MyRoot.ID
                            End If

                        Else
                            If Root IsNot Nothing Then
                                Res.Parent = Root
                                Res.ParentID = Root.ID
                            End If
                        End If
                    Else
                        Res.Parent.Children.Clear()
                        Res.Parent.HasChildren = HasChildren(Res.Parent)
                    End If
                End If
                Tokenizer.PreparingCannedResponses = False
            Catch
                SystemError("clsCannedResponses.UpdateSingleFromXML")
            Finally
                Tokenizer.PreparingCannedResponses = False
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Runs after every successful full parse to add missing roots, sort, and link entries into a
    ''' tree.
    ''' </summary>
    Private Sub FinalizeCannedResponses()
        Dim Res As clsCannedResponse
        Dim I As Integer

        Try
            ' When no "0" entry was parsed, a root is created whose ParentID is "0", its own ID.
            If Responses.Count = 0 Or ResponseFromID("0") Is Nothing Then
                Res = New clsCannedResponse
                Res.Subject = TextStrings.CannedResponses
                Res.ID = "0"
                Res.ParentID = "0"
                Res.IsRoot = True
                Responses.Add(Res)
                Root = Res
            End If

            ' A fresh MyRoot is added on every run, with localized text. Sorting then uses the
            ' ordering defined by clsCannedResponse.
            MyRoot = New clsCannedResponse
            MyRoot.ID = "9999"
            MyRoot.Subject = TextStrings.MyCannedResponses
            MyRoot.IsMyCanned = True
            Responses.Add(MyRoot)

            Responses.Sort()

            ' Calling HasChildren fills each entry's Children as a side effect; these are newly
            ' parsed objects, so their lists start empty. Entries flagged IsMyCanned, MyRoot
            ' included, are skipped, so their Parent and Children are not set here.
            For I = 0 To Responses.Count - 1
                Res = Responses(I)
                If Not Res.IsMyCanned Then
                    Res.HasChildren = HasChildren(Res)
                    Res.Parent = Parent(Res)
                    ' An entry whose ParentID matches no ID is attached to Root, and its ParentID
                    ' is rewritten to Root's ID. For example, an entry with ParentID "42" and no
                    ' entry "42" ends up with ParentID "0".
                    If Res.Parent Is Nothing Then

                        If Res.IsMyCanned Then
                            If MyRoot IsNot Nothing Then
                                Res.Parent = MyRoot
                                Res.ParentID = MyRoot.ID
                            End If

                        Else
                            If Root IsNot Nothing Then
                                Res.Parent = Root
                                Res.ParentID = Root.ID
                            End If
                        End If
                    End If
                End If
            Next

            Tokenizer.PreparingCannedResponses = False

            blnReceived = True

        Catch
            SystemError("clsCannedResponses.FinalizeCannedResponses")
        End Try
    End Sub

    ''' <summary>
    ''' Not a pure query: it appends every entry whose ParentID equals this ID to the entry's
    ''' Children. Calling it twice without clearing therefore lists children twice, which is why
    ''' callers clear Children first. A root whose ParentID is its own ID ends up in its own
    ''' Children.
    ''' </summary>
    Public ReadOnly Property HasChildren(ByVal ThisResponse As clsCannedResponse) As Boolean
        Get
            Dim I As Integer
            Dim intChildCount As Integer
            Dim Res As clsCannedResponse
            If Responses Is Nothing Then Return False
            For I = 0 To Responses.Count - 1
                Res = Responses(I)
                If Res.ParentID = ThisResponse.ID Then
                    ThisResponse.Children.Add(Res)
                    intChildCount += 1
                End If
            Next
            If intChildCount > 0 Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property
    ''' <summary>
    ''' Linear scan; returns the first entry whose ID equals the given entry's ParentID, or Nothing
    ''' if there is none.
    ''' </summary>
    Public ReadOnly Property Parent(ByVal ThisResponse As clsCannedResponse) As clsCannedResponse
        Get
            Dim I As Integer
            Dim Res As clsCannedResponse
            If Responses Is Nothing Then Return Nothing
            For I = 0 To Responses.Count - 1
                Res = Responses(I)
                If Res.ID = ThisResponse.ParentID Then Return Res
            Next
            Return Nothing
        End Get
    End Property
    ''' <summary>
    ''' Exact, case-sensitive comparison, returning the first match; it is used throughout for
    ''' parent, delete and sent-count lookups.
    ''' </summary>
    Public ReadOnly Property ResponseFromID(ByVal ID As String) As clsCannedResponse
        Get
            Dim I As Integer

            Try
                If Responses Is Nothing Then Return Nothing
                For I = 0 To Responses.Count - 1
                    If Responses(I).ID = ID Then Return Responses(I)
                Next
                Return Nothing
            Catch
                Return Nothing
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Only entries flagged HasAttachments are checked, and their Attachments must equal the name
    ''' exactly.
    ''' </summary>
    Public ReadOnly Property ResponseForFileName(ByVal HashedFileName As String) As clsCannedResponse
        Get
            Dim I As Integer

            Try
                If Responses Is Nothing Then Return Nothing
                If HashedFileName.Length = 0 Then Return Nothing
                For I = 0 To Responses.Count - 1
                    If Responses(I).HasAttachments Then
                        If Responses(I).Attachments = HashedFileName Then Return Responses(I)
                    End If
                Next
                Return Nothing
            Catch
                Return Nothing
            End Try
        End Get
    End Property

    ''' <summary>
    ''' The search text is lower-cased and trimmed, but stored text is only lower-cased. Passing
    ''' MyCannedResponsesOnly restricts the search to entries flagged IsMyCanned.
    ''' </summary>
    Public ReadOnly Property ResponseForText(ByVal ResponseText As String, Optional ByVal MyCannedResponsesOnly As Boolean = False) As clsCannedResponse
        Get
            Dim I As Integer
            If Responses Is Nothing Then Return Nothing
            ResponseText = ResponseText.ToLower.Trim
            For I = 0 To Responses.Count - 1
                If MyCannedResponsesOnly = False Or Responses(I).IsMyCanned Then
                    If Responses(I).Response.ToLower = ResponseText Then Return Responses(I)
                End If
            Next
            Return Nothing
        End Get
    End Property
    ''' <summary>
    ''' With a site, only entries whose default indexer accepts the site key are scored; with no
    ''' site, every entry is scored. A score above 9 returns that entry at once. Scores from 1 to 9
    ''' keep the highest, with the first one winning ties, and scores of 0 or below are ignored. For
    ''' example, scores 4, 7, 7 return the first 7, and scores 4, 12 return the 12 immediately.
    ''' </summary>
    Public ReadOnly Property ResponseMatchingSubjectForChatLine(ByVal ThisChatLine As clsChatLine,
                                                                ByVal ThisSite As clsSite) As clsCannedResponse
        Get
            Try
                If Responses Is Nothing Then Return Nothing
                Dim I As Integer
                Dim CR As clsCannedResponse
                Dim CRMatch As clsCannedResponse = Nothing
                Dim intMatchLevel As Integer
                Dim intHighestLevel As Integer
                Dim strSiteKey As String = ""
                If ThisSite IsNot Nothing Then strSiteKey = ThisSite.SiteKey
                For I = 0 To Responses.Count - 1
                    CR = Responses(I)
                    If CR(strSiteKey) Or (strSiteKey).Length = 0 Then
                        intMatchLevel = CR.SubjectMatchesChatLine(ThisChatLine)
                        Select Case intMatchLevel
                            Case Is > 9
                                Return CR
                            Case 1 To 9
                                If intMatchLevel > intHighestLevel Then
                                    intHighestLevel = intMatchLevel
                                    CRMatch = CR
                                End If

                        End Select
                    End If
                Next

                Return CRMatch
            Catch
                Return Nothing
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Queues the ID, removes its descendants through the Children lists, and then removes the
    ''' entry itself. An unknown ID returns False and changes nothing.
    ''' </summary>
    Public Function DeleteForID(ByVal ID As String) As Boolean

        Dim Res As clsCannedResponse
        Try
            Res = ResponseFromID(ID)
            If Res Is Nothing Then Return False
            IDsToDelete.Add(ID)
            DeleteChildren(Res)
            Responses.Remove(Res)
            Return True
        Catch
            SystemError("clsCannedResponse.DeleteForID")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Walks backward so that RemoveAt does not shift children not yet visited, and recurses before
    ''' removing each child. This relies on the HasChildren flag and Children lists filled during
    ''' linking, not on the ParentIDs themselves.
    ''' </summary>
    Private Sub DeleteChildren(ByVal ForResponse As clsCannedResponse)
        Dim I As Integer, CR As clsCannedResponse

        Try
            For I = ForResponse.Children.Count - 1 To 0 Step -1
                CR = ForResponse.Children(I)
                If CR.HasChildren Then DeleteChildren(CR)
                ForResponse.Children.RemoveAt(I)
                Responses.Remove(CR)
            Next
        Catch
            SystemError("clsCannedResponse.DeleteChildren")
        End Try
    End Sub

    ''' <summary>
    ''' Joins subjects from the root down to the entry with " &gt; ". For example, "Refunds" under
    ''' "Billing" under the root gives "Canned Responses &gt; Billing &gt; Refunds". The walk stops
    ''' at a root, a missing parent or an empty ParentID. It also stops after 21 steps, which keeps
    ''' a ParentID cycle from looping forever.
    ''' </summary>
    Public ReadOnly Property PathForID(ByVal ID As String) As String
        Get
            Dim Levels As List(Of String)
            Dim CR As clsCannedResponse
            Dim I As Integer
            Dim blnHitRoot As Boolean
            Dim sTemp As String
            Try
                If Responses Is Nothing Then Return ""
                Levels = New List(Of String)
                CR = ResponseFromID(ID)
                If CR Is Nothing Then Return ""
                Levels.Add(CR.Subject)
                ' An entry whose ParentID is empty or equal to its own ID yields just its own
                ' subject.
                If CR.ParentID.Length > 0 And Not CR.ID = CR.ParentID Then
                    Do
                        CR = ResponseFromID(CR.ParentID)
                        If CR IsNot Nothing Then
                            Levels.Add(CR.Subject)
                            ' An empty ParentID ends the walk after that ancestor's subject has
                            ' been added.
                            If CR.ParentID.Length = 0 Then CR = Nothing
                            If CR IsNot Nothing Then
                                If CR.IsRoot Then
                                    blnHitRoot = True
                                End If
                            End If
                        End If
                        I += 1
                    Loop Until CR Is Nothing Or blnHitRoot Or I > 20
                End If
                sTemp = ""
                For I = Levels.Count - 1 To 0 Step -1
                    sTemp &= Levels(I) & " > "
                Next
                If sTemp.Length > 0 Then
                    ' Drops the trailing " > " separator, which is three characters.
                    sTemp = Mid(sTemp, 1, sTemp.Length - 3).Trim
                End If
                Return sTemp

            Catch
                SystemError("clsCannedResponses.PathForID")
                Return ""
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Resets NodeAdded on every entry so that CannedXML can write each one exactly once; both
    ''' roots are also marked expanded.
    ''' </summary>
    Public Sub ClearTree()
        Dim I As Integer
        Try
            If Responses Is Nothing Then Exit Sub
            If Root IsNot Nothing Then Root.IsTreeExpanded = True
            If MyRoot IsNot Nothing Then MyRoot.IsTreeExpanded = True
            For I = 0 To Responses.Count - 1
                Responses(I).NodeAdded = False
            Next
        Catch
            SystemError("clsCannedResponses.ClearTree")
        End Try
    End Sub

    ''' <summary>
    ''' Writes non-root, non-personal entries under GeneralResponses, and every IsMyCanned entry
    ''' under MyResponses. Entries flagged HasChildren are written with their descendants nested by
    ''' AddChildren, and NodeAdded then stops those descendants from being written again at the top
    ''' level. A child reached in the list before its parent is written flat first and later skipped
    ''' inside the parent. ForExport leaves out ID and ParentID.
    ''' </summary>
    Public ReadOnly Property CannedXML(Optional ByVal ForExport As Boolean = False) As String
        Get
            Dim X As clsXML
            Dim I As Integer
            Dim ThisResponse As clsCannedResponse

            Try

                ' Must run first; otherwise NodeAdded flags left by an earlier export would
                ' silently drop entries.
                ClearTree()
                X = New clsXML
                X.LineTerminator = vbCrLf
                X.DontEncode = True
                X.EmitBlankTags = False
                X.XMLAddHeader()
                X.XMLSectionStart("CannedResponses")
                X.XMLSectionStart("GeneralResponses")
                X.XMLSectionStart("Responses")
                For I = 0 To Responses.Count - 1
                    ThisResponse = Responses(I)
                    If Not ThisResponse.IsRoot AndAlso Not ThisResponse.IsMyCanned AndAlso Not ThisResponse.NodeAdded Then
                        If ThisResponse.HasChildren Then
                            AddChildren(X, ThisResponse, ForExport)
                        Else
                            X.XMLSectionStart("Response")
                            If Not ForExport Then
                                X.Append(ThisResponse.ID, "ID")
                                X.Append(ThisResponse.ParentID, "ParentID")
                            End If


                            X.Append(ThisResponse.Subject, "Subject")
                            X.Append(ThisResponse.Response, "Text")
                            X.Append(ThisResponse.Keywords, "Keywords")
                            X.XMLSectionEnd("Response")
                            ThisResponse.NodeAdded = True
                        End If
                    End If
                Next
                X.XMLSectionEnd("Responses")
                X.XMLSectionEnd("GeneralResponses")
                X.XMLSectionStart("MyResponses")
                X.XMLSectionStart("Responses")
                For I = 0 To Responses.Count - 1
                    ThisResponse = Responses(I)
                    If ThisResponse.IsMyCanned AndAlso Not ThisResponse.NodeAdded Then
                        If ThisResponse.HasChildren Then
                            AddChildren(X, ThisResponse, ForExport)
                        Else
                            X.XMLSectionStart("Response")
                            If Not ForExport Then
                                X.Append(ThisResponse.ID, "ID")
                                X.Append(ThisResponse.ParentID, "ParentID")
                            End If

                            X.Append(ThisResponse.Subject, "Subject")
                            X.Append(ThisResponse.Response, "Text")
                            X.Append(ThisResponse.Keywords, "Keywords")
                            X.XMLSectionEnd("Response")
                            ThisResponse.NodeAdded = True
                        End If
                    End If
                Next
                X.XMLSectionEnd("Responses")
                X.XMLSectionEnd("MyResponses")
                X.XMLSectionEnd("CannedResponses")
                Return X.GetXML()
            Catch
                SystemError("clsCannedResponses.CannedXML")
                Return ""
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Writes one Response element. If the entry has children, it then writes a nested Responses
    ''' block holding each child not yet written, recursing for children that have their own
    ''' children. The NodeAdded check at the top returns at once for entries already written, which
    ''' also stops an entry listed in its own Children from recursing. Any error is swallowed here.
    ''' </summary>
    Private Sub AddChildren(ByVal X As clsXML, ByVal ThisResponse As clsCannedResponse, Optional ByVal ForExport As Boolean = False)
        Dim I As Integer
        Dim CR As clsCannedResponse
        Try
            If ThisResponse.NodeAdded Then Exit Sub
            X.XMLSectionStart("Response")
            If Not ForExport Then
                X.Append(ThisResponse.ID, "ID")
                X.Append(ThisResponse.ParentID, "ParentID")
            End If

            X.Append(ThisResponse.Subject, "Subject")
            X.Append(ThisResponse.Response, "Text")
            X.Append(ThisResponse.Keywords, "Keywords")
            ' The entry is marked before its children are visited, so a descendant that lists it
            ' again is skipped.
            ThisResponse.NodeAdded = True
            If ThisResponse.HasChildren Then
                X.XMLSectionStart("Responses")
                For I = 0 To ThisResponse.Children.Count - 1
                    CR = ThisResponse.Children(I)
                    If Not CR.NodeAdded Then
                        If CR.HasChildren Then
                            AddChildren(X, CR, ForExport)
                        Else
                            X.XMLSectionStart("Response")
                            If Not ForExport Then
                                X.Append(CR.ID, "ID")
                                X.Append(CR.ParentID, "ParentID")
                            End If

                            X.Append(CR.Subject, "Subject")
                            X.Append(CR.Response, "Text")
                            X.Append(CR.Keywords, "Keywords")
                            X.XMLSectionEnd("Response")
                            CR.NodeAdded = True
                        End If
                    End If
                Next
                X.XMLSectionEnd("Responses")
            End If
            X.XMLSectionEnd("Response")
        Catch

        End Try
    End Sub


End Class
End Namespace
