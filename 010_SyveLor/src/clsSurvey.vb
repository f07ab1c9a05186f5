' Holds the answers a visitor gave in a chat survey and spreads them into other objects. Each
' answer is a name/value pair with an optional built-in field tag. The ClientXML setter is the
' entry point: it parses each field from XML, stores or replaces it, copies contact details onto a
' chatting visitor, and then looks for an email address if none was found. Add and AddOrUpdate
' also push the first email and phone answers onto the parent chat. Any method that changes the
' list sets Changed, and nothing in this class clears that flag.
Imports System.Globalization

Namespace SyveLor
Public Class clsSurvey
  Public Fields As List(Of clsSurveyResult)
  Public IsPostChat As Boolean
  Public Changed As Boolean
  ''' <summary>
  ''' The chat this survey belongs to, so that email and phone answers can be copied onto it as they
  ''' arrive.
  ''' </summary>
  Private ReadOnly ThisChat As clsChat
  Public Sub New(ParentChat As clsChat, Optional PostChat As Boolean = False)
    ThisChat = ParentChat
    Fields = New List(Of clsSurveyResult)
    IsPostChat = PostChat
  End Sub
  Public Sub Add(ThisResult As clsSurveyResult)
    Try
      Fields.Add(ThisResult)
      ' The chat's email is only filled while it is still empty, so the first email answer added
      ' is the one kept.
      If ThisChat.LastEmailFromSurvey.Length = 0 Then
        If ThisResult.IsEmail = True Then ThisChat.LastEmailFromSurvey = ThisResult.FieldValue
      End If
      ' The phone answer is written to LastPhoneFromSurvey, but the test is whether
      ' LastPhoneExtracted is empty.
      If ThisChat.LastPhoneExtracted.Length = 0 Then
        If ThisResult.IsPhone = True Then ThisChat.LastPhoneFromSurvey = ThisResult.FieldValue
      End If
      Changed = True
    Catch
      SystemError("clsSurvey.Add", "")
    End Try
  End Sub
  Public Sub AddOrUpdate(ThisResult As clsSurveyResult)
    Try
      ' The name match ignores case, so a new "EMAIL" answer replaces an older "Email" answer. The
      ' replacement goes to the end of the list rather than taking the old position.
      Fields.RemoveAll(Function(SurveyField) SurveyField.FieldName.ToLower.Equals(ThisResult.FieldName.ToLower))
      Fields.Add(ThisResult)
      If ThisChat.LastEmailFromSurvey.Length = 0 Then
        If ThisResult.IsEmail = True Then ThisChat.LastEmailFromSurvey = ThisResult.FieldValue
      End If
      If ThisChat.LastPhoneExtracted.Length = 0 Then
        If ThisResult.IsPhone = True Then ThisChat.LastPhoneFromSurvey = ThisResult.FieldValue
      End If
      Changed = True
    Catch
      SystemError("clsSurvey.Add", "")
    End Try
  End Sub
  ''' <summary>
  ''' This is the default property, so Me(name) in ExtractSurveyFieldXML calls it. Unlike
  ''' AddOrUpdate, it matches names exactly and with case. It returns the first match, or Nothing if
  ''' there is no match.
  ''' </summary>
  Default Public ReadOnly Property SurveyResultForFieldName(FieldName As String) As clsSurveyResult
    Get
      Try
        For Each SurveyResult In Fields
          If SurveyResult.FieldName = FieldName Then Return SurveyResult
        Next
        Return Nothing
      Catch
        Return Nothing
      End Try
    End Get
  End Property
  Public ReadOnly Property Contains(SearchText As String) As Boolean
    Get
      Try
        For Each SurveyResult In Fields
          ' The search is an ordinal, case-insensitive substring test on values only. An empty
          ' SearchText matches as soon as any field exists, because IndexOf of "" returns 0. A
          ' Nothing SearchText throws, which reports an error and returns False.
          If SurveyResult.FieldValue.IndexOf(SearchText, StringComparison.OrdinalIgnoreCase) >= 0 Then Return True
        Next
        Return False
      Catch
        SystemError("clsSurvey.Contains", "")
        Return False
      End Try
    End Get
  End Property
  Public ReadOnly Property Count As Integer
    Get
      Return Fields.Count
    End Get
  End Property
  Public Sub Clear()
    ' Errors are ignored here, so Changed is still set even if Clear fails.
    On Error Resume Next
    Fields.Clear()
    Changed = True
  End Sub
  Public ReadOnly Property FieldReplacements(Text As String) As String
    Get
      Try
        Dim strName As String, strValue As String
        For Each Field In Fields
          strName = Field.FieldName
          strValue = Field.FieldValue
          ' Replacement ignores case, so the placeholder %CITY% is filled by a field named City.
          ' For example, "Hi from %city%" becomes "Hi from Paris". Fields are applied in list
          ' order, so a value that itself contains %Other% can be filled by a later field.
          Text = Replace(Text, "%" & strName & "%", strValue, , , vbTextCompare)
        Next
        Return Text
      Catch
        SystemError("clsSurvey.FieldReplacements", "")
        Return Text
      End Try
    End Get
  End Property
  Public Sub MatchSurveyToContact(ThisChattingVisitor As clsChattingVisitor)
    'Loop through each survey field and:
    '- Check its Builtin field, and if none set, copy its FieldName
    '- Is it a special field type?
    '- Do we need to copy this special field's value to the ChattingVisitor object?
    Try
      For Each SurveyResult In Fields
        ' The built-in tag takes priority over the visitor-facing name when choosing a case below.
        Dim FieldName As String = SurveyResult.BuiltinField.ToLower
        If FieldName.Length = 0 Then FieldName = SurveyResult.FieldName.ToLower
        ' Every branch fills only an empty property, so when two answers map to the same property
        ' the earlier one in the list wins.
        Select Case FieldName
          Case "company", "company name"
            If ThisChattingVisitor.ContactCompany.Length = 0 Then ThisChattingVisitor.ContactCompany = SurveyResult.FieldValue
          Case "telephone", "phone", "telephone number"
            If ThisChattingVisitor.ContactTelephone.Length = 0 Then ThisChattingVisitor.ContactTelephone = SurveyResult.FieldValue
          Case "email", "email address"
            If ThisChattingVisitor.ContactEmail.Length = 0 Then ThisChattingVisitor.ContactEmail = SurveyResult.FieldValue
          Case "department"
            If ThisChattingVisitor.Department.Length = 0 Then ThisChattingVisitor.Department = SurveyResult.FieldValue
          Case "street"
            If ThisChattingVisitor.ContactStreet.Length = 0 Then ThisChattingVisitor.ContactStreet = SurveyResult.FieldValue
          Case "city"
            If ThisChattingVisitor.ContactCity.Length = 0 Then ThisChattingVisitor.ContactCity = SurveyResult.FieldValue
          Case "zip/post code"
            If ThisChattingVisitor.ContactPostCode.Length = 0 Then ThisChattingVisitor.ContactPostCode = SurveyResult.FieldValue
          Case "country"
            If ThisChattingVisitor.ContactCountry.Length = 0 Then ThisChattingVisitor.ContactCountry = SurveyResult.FieldValue
          Case "web address"
            If ThisChattingVisitor.ContactWeb.Length = 0 Then ThisChattingVisitor.ContactWeb = SurveyResult.FieldValue
        End Select
        'Do the common fields we're looking for:
        If SurveyResult.FieldName.ToLower.Contains("company") And ThisChattingVisitor.ContactCompany.Length = 0 Then ThisChattingVisitor.ContactCompany = SurveyResult.FieldValue
        If SurveyResult.FieldName.ToLower.Contains("phone") And ThisChattingVisitor.ContactTelephone.Length = 0 Then ThisChattingVisitor.ContactTelephone = SurveyResult.FieldValue
        If SurveyResult.FieldName.ToLower.Contains("email") And ThisChattingVisitor.ContactEmail.Length = 0 Then ThisChattingVisitor.ContactEmail = SurveyResult.FieldValue
        If SurveyResult.FieldName.ToLower.Contains("department") And ThisChattingVisitor.Department.Length = 0 Then ThisChattingVisitor.Department = SurveyResult.FieldValue
      Next
    Catch
      SystemError("clsSurvey.MatchSurveyToContact", "")
    End Try
  End Sub
  Public Sub MatchPreviousChatToContact(ThisPreviousChat As clsPreviousChat)
    'Loop through each survey field and:
    '- Copy its value into any fields in the PreviousChat object if they're empty
    'What are we looking for?  CompanyName, Telephone, Email, Street, Country, Web
    Try
      For Each SurveyResult In Fields
        ' Uses the same mapping as MatchSurveyToContact, but fills a previous-chat record.
        ' Department goes to TakenByDept, and there is no city or post code case.
        Dim FieldName As String = SurveyResult.BuiltinField.ToLower
        If FieldName.Length = 0 Then FieldName = SurveyResult.FieldName.ToLower
        Select Case FieldName
          Case "company", "company name"
            If ThisPreviousChat.ContactCompany.Length = 0 Then ThisPreviousChat.ContactCompany = SurveyResult.FieldValue
          Case "telephone", "phone", "telephone number"
            If ThisPreviousChat.ContactTelephone.Length = 0 Then ThisPreviousChat.ContactTelephone = SurveyResult.FieldValue
          Case "email", "email address"
            If ThisPreviousChat.ContactEmail.Length = 0 Then ThisPreviousChat.ContactEmail = SurveyResult.FieldValue
          Case "department"
            If ThisPreviousChat.TakenByDept.Length = 0 Then ThisPreviousChat.TakenByDept = SurveyResult.FieldValue
          Case "street"
            If ThisPreviousChat.ContactStreet.Length = 0 Then ThisPreviousChat.ContactStreet = SurveyResult.FieldValue
          Case "country"
            If ThisPreviousChat.ContactCountry.Length = 0 Then ThisPreviousChat.ContactCountry = SurveyResult.FieldValue
          Case "web address"
            If ThisPreviousChat.ContactWeb.Length = 0 Then ThisPreviousChat.ContactWeb = SurveyResult.FieldValue
        End Select
        'Do the common fields we're looking for:
        If SurveyResult.FieldName.ToLower.Contains("company") And ThisPreviousChat.ContactCompany.Length = 0 Then ThisPreviousChat.ContactCompany = SurveyResult.FieldValue
        If SurveyResult.FieldName.ToLower.Contains("phone") And ThisPreviousChat.ContactTelephone.Length = 0 Then ThisPreviousChat.ContactTelephone = SurveyResult.FieldValue
        If SurveyResult.FieldName.ToLower.Contains("email") And ThisPreviousChat.ContactEmail.Length = 0 Then ThisPreviousChat.ContactEmail = SurveyResult.FieldValue
        If SurveyResult.FieldName.ToLower.Contains("department") And ThisPreviousChat.TakenByDept.Length = 0 Then ThisPreviousChat.TakenByDept = SurveyResult.FieldValue
      Next
    Catch
      SystemError("clsSurvey.MatchPreviousChatToContact", "")
    End Try
  End Sub
  Public WriteOnly Property ClientXML(ThisChattingVisitor As clsChattingVisitor) As String
    Set(value As String)
      Try
        Dim SurveyXML As New clsXML, strFieldXML As String = ""
        SurveyXML.XML = value
        ' Each Extract call fills strFieldXML with one field block. The loop below keeps going
        ' while that text is non-empty, because the Integer Length converts to True when it is
        ' non-zero.
        SurveyXML.Extract(strFieldXML, "field", True, False)
        If strFieldXML.Length > 0 Then
          Do
            ExtractSurveyFieldXML(strFieldXML)
            SurveyXML.Extract(strFieldXML, "field", True, False)
          Loop While strFieldXML.Length
        End If
        ' Contact matching has to come after every field has been parsed, so that all answers are
        ' available to it.
        MatchSurveyToContact(ThisChattingVisitor)
        If ThisChattingVisitor.ContactEmail.Length = 0 Then
          Dim strEmail As String = "", SurveyResult As clsSurveyResult
          For Each SurveyResult In Fields
            If SurveyResult.FieldValue.Length > 8 Then
              If SurveyResult.FieldValue.IndexOf("@") > 1 And SurveyResult.FieldValue.IndexOf(".") > 1 Then
                'We can safely assume it's an email - but let's try to extract it (if email address is embedded in the text somehow):
                strEmail = ExtractFirstEmailAddress(SurveyResult.FieldValue)
                If strEmail.Length > 0 Then
                  ThisChattingVisitor.ContactEmail = strEmail
                  ' The first answer that yields an address wins; later answers are not looked at.
                  Exit For
                End If
              End If
            End If
          Next
        End If
      Catch
        SystemError("clsSurvey.ClientXML", "")
      End Try
    End Set
  End Property
  Private Sub ExtractSurveyFieldXML(XMLLine As String)
    'Extract the XML for one survey field (either form or visitor-info fields)
    Try
      Dim FieldXML As New clsXML
      Dim strName As String = "", strValue As String = "", strBuiltinField As String = ""
      Dim SurveyResult As clsSurveyResult = Nothing
      FieldXML.XML = XMLLine
      FieldXML.Extract(strName, "name")
      FieldXML.Extract(strValue, "value")
      FieldXML.Extract(strBuiltinField, "builtinfield")
      ' A field with both name and value empty is dropped. An existing answer with the same exact
      ' name is reused and changed in place instead of a new one being built.
      If strName.Length > 0 Or strValue.Length > 0 Then
        SurveyResult = Me(strName)

        If SurveyResult Is Nothing Then
          SurveyResult = New clsSurveyResult
          SurveyResult.FieldName = strName
        End If
        SurveyResult.FieldValue = strValue
        SurveyResult.BuiltinField = strBuiltinField
        'Is the value a date-string?:
        If strValue.Length > 0 And strValue.Contains("-") Then
          Dim DateValue As DateTime
          ' Only the exact yyyy-MM-dd form, parsed with the invariant culture, is turned into a
          ' long date string in the current culture. Other text containing "-" is kept as it is.
          If DateTime.TryParseExact(strValue, "yyyy-MM-dd", CultureInfo.InvariantCulture, DateTimeStyles.None, DateValue) Then
            SurveyResult.FieldValue = DateValue.ToLongDateString
          End If
        End If
        'Add/Update if appropriate:
        If SurveyResult.BuiltinField.ToLower = "visitor name" Or SurveyResult.FieldName.ToLower = "transemail" Then
          'Do not add to collection
        Else
          AddOrUpdate(SurveyResult)
        End If
      End If
    Catch
      SystemError("colChattingVisitors.ExtractSurveyFieldXML")
    End Try
  End Sub
End Class
''' <summary>
''' One survey answer. Its Is* properties classify the raw value, and URL and LineAsHTML use those
''' checks to render it.
''' </summary>
<DebuggerDisplay("{FieldName} = {FieldValue}")>
Public Class clsSurveyResult
  Public FieldName As String = ""
  Public BuiltinField As String = ""
  Private blnIsEmail As Boolean, blnIsPhone As Boolean, blnIsURL As Boolean
  Private strFieldValue As String = ""

  Public Sub New()

  End Sub

  Public Property FieldValue() As String
    Get
      Try
        ' Dashed date values are shown as a short date. Values that fail the date check, or
        ' contain no "-", come back unchanged. Any error also falls back to the raw stored text.
        If IsDate = True AndAlso strFieldValue.Contains("-") Then
          Dim dtDateValue As DateTime = DateFromString(strFieldValue)
          ' Time is added only when the time of day is non-zero, so 00:00:00.000 shows the
          ' date alone.
          Return dtDateValue.ToShortDateString & IIf(dtDateValue.TimeOfDay.Ticks > 0,
           " " & dtDateValue.ToLongTimeString(), "").ToString
        Else
          Return strFieldValue
        End If
      Catch
        Return strFieldValue
      End Try
    End Get
    Set(value As String)
      strFieldValue = value
    End Set
  End Property
  Public ReadOnly Property LineAsHTML(Optional UseDivs As Boolean = False) As String
    Get
      ' Inline zero padding and margin are added only in the table-row form. The div form relies
      ' on the surveyheader and surveyvalue classes.
      Dim strSpanStyles As String = IIf(UseDivs = False, " style='padding-top:0;padding-bottom:0;margin:0;'", "").ToString
      ' Builds either a tr with two td cells or a div with two spans. The name is HTML-encoded and
      ' followed by a colon, and the value goes through HTMLLineInlineLinks.
      Return " <" & IIf(UseDivs, "div", "tr").ToString & " class='surveyline'>" & vbCrLf &
        "  <" & IIf(UseDivs, "span", "td").ToString & " class='surveyheader'" & strSpanStyles & ">" & HTMLEncode(FieldName) & ":</" & IIf(UseDivs, "span", "td").ToString & ">" & vbCrLf &
        "  <" & IIf(UseDivs, "span", "td").ToString & " class='surveyvalue'" & strSpanStyles & ">" & HTMLLineInlineLinks(FieldValue) & "</" & IIf(UseDivs, "span", "td").ToString & ">" & vbCrLf &
        " </" & IIf(UseDivs, "div", "tr").ToString & ">" & vbCrLf
    End Get
  End Property
  Public ReadOnly Property IsEmail As Boolean
    Get
      Try
        'Is this field's value an email address?
        If strFieldValue.Length > 0 Then
          ' A positive result is cached in blnIsEmail, so later reads skip the extraction.
          If blnIsEmail = True Then Return True
          Dim Addresses As List(Of String) = ExtractEmailAddresses(strFieldValue, True)
          ' The value counts as an email only when the first address extracted from it equals the
          ' whole stored value, so any surrounding text makes the check fail.
          If Addresses.Count > 0 AndAlso Addresses(0) = strFieldValue Then
            blnIsEmail = True
            Return True
          Else
            Return False
          End If
        Else
          Return False
        End If
      Catch
        Return False
      End Try
    End Get
  End Property
  Public ReadOnly Property IsPhone As Boolean
    Get
      Try
        If strFieldValue.Length > 0 Then
          If blnIsPhone = True Then Return True
          ' The value is a phone number only when the first phone number extracted from it is
          ' exactly the whole value. A positive result is cached in blnIsPhone.
          If ExtractFirstPhoneNumber(strFieldValue) = strFieldValue Then
            blnIsPhone = True
          End If
          Return blnIsPhone
        Else
          Return False
        End If
      Catch
        Return False
      End Try
    End Get
  End Property
  Public ReadOnly Property IsDate As Boolean
    Get
      Try
        If strFieldValue.Length > 0 Then
          ' A date is recognised whenever DateFromString returns something other than the default
          ' DateTime value.
          If Not (DateFromString(strFieldValue) = Nothing) Then Return True
          Return False
        Else
          Return False
        End If
      Catch
        Return False
      End Try
    End Get
  End Property
  Public ReadOnly Property IsURL As Boolean
    Get
      Try
        'Is this field's value a URL?
        If blnIsURL = True Then Return True
        If strFieldValue.Length > 0 Then
          Dim strTestURL As String = strFieldValue.ToLower.Trim
          If (Mid(strTestURL, 1, 8) = "https://") Then blnIsURL = True
          If (Mid(strTestURL, 1, 7) = "http://") Then blnIsURL = True
          If (Mid(strTestURL, 1, 4) = "www.") Then blnIsURL = True
          If (Mid(strTestURL, 1, 7) = "mailto:") Then blnIsURL = True
        End If
        Return blnIsURL
      Catch
        Return False
      End Try
    End Get
  End Property
  Public ReadOnly Property URL As String
    Get
      'Just returns the appropriate URL for an HREF:
      Try
        If IsURL = True Then
          If (Mid(strFieldValue.ToLower, 1, 4) <> "http") Then Return "http://" & strFieldValue
          Return strFieldValue
        ElseIf IsEmail = True Then
          ' Non-URL emails become a mailto link. Any other value gives an empty string, which
          ' callers can treat as "no link".
          Return "mailto:" & strFieldValue
        Else
          Return ""
        End If
      Catch
        Return ""
      End Try
    End Get
  End Property
  Public ReadOnly Property IsInternal As Boolean
    Get
      Try
        ' Only these four names, compared without case, are flagged as internal.
        Select Case FieldName.ToLower
          Case "transemail", "videochatstarted", "videochatfinished", "queuedseconds"
            Return True
          Case Else
            Return False
        End Select
      Catch
        Return False
      End Try
    End Get
  End Property
End Class
Public Class clsTransferQueue
  Public RegisterTime As DateTime 'Time the operator sent the transfer request
  Public CN As Integer 'Client Number to transfer
  Public OP As Integer 'Operator Number to transfer
  Public Message As String = "" 'message sent with transfer invite
  Public Text As String = ""
  ''' <summary>
  ''' The registration time is taken from the local clock when the item is built, not when a request
  ''' is sent.
  ''' </summary>
  Public Sub New(ByVal T As String)
    Text = T
    RegisterTime = Now
  End Sub
End Class
End Namespace
